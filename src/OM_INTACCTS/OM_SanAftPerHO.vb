' Serves one screen's requests that arrive as XML. The request-handling entry points (FnInitPage,
' FnSetToDB, FnFetchFrmDB, FnDeleteFrmDB, FnRtnListItem and FnCallFrmUIEvent) first call
' FnAssgnEvToStr, which parses the XML into ColnEntVar and a DataSet and loads the user, menu,
' language and operation tag into class fields. Each then branches on the operation tag in
' strOPRTN. FnSetToDB writes through DAL_SanAftPerHo and the unauthorized-record queue for the
' new, modify, approve and reject tags, FnFetchFrmDB fills the screen row for the modify, new,
' queue and view tags, and FnDeleteFrmDB removes queued entries. Database work runs on a DAComCon
' connection keyed by strUnqID and is closed in the Finally block of the method that opened it.
' Results come back as a two-element string array: a status code, then the screen DataSet
' serialized with the messages gathered in strerrmsg and, for UI events, with TBLOMTASK rows that
' describe control states.
Imports System.Xml
Imports System.Data.SqlClient
Imports System.Data.Sql
Imports System.Data
Imports TTDataAccess.FRW.TTDataAccess
Imports WELNONOFRW.FRW.TTUnAuthorized
Imports WELNONOFRW.FRW.TTStaticData
Imports WELNONOFRW.FRW.TTSeqCreator
Imports WELNONOFRW.FRW.CBS_Config
Imports WELNONOFRW.FRW.TTDraft
Imports WELNONOFRW.FRW.TTXMLMessage
Imports WELNONOFRW.FRW.TTDeveloper
Imports WELNONO.INTACCTS
Imports WELNONO.INTACCTS.BL
Imports WELNONO.DAL_WELNONO
Imports WELNONO.DAL_INTACCTS
Imports WELNONO.WELNONOGEN


Namespace OM_INTACCTS
''' <summary>
''' All request state lives in instance fields that the entry points overwrite. Values such as
''' strUnqID, strOPRTN and the shared DataSets therefore carry over from one call to the next on the
''' same instance, and calls running at once on one instance would share them.
''' </summary>
Public Class OM_SanAftPerHO

#Region "Global Constants"
    Dim objBbkConfig As New CBS_Config
    ''' <summary>
    ''' Business-layer object used by FnFetchFrmDB for key validation and existence checks; its
    ''' ScrXmlSchema is copied from this class before those calls.
    ''' </summary>
    Dim objBL As New BL_SanAftPerHO
    Dim objdraft As New DAL_Draft
    Dim objDAL As New DAL_SanAftPerHo
    ''' <summary>
    ''' objUnAuth and objuna are two TTUnAuthorized instances that work the unauthorized-record
    ''' queue; both are passed strUnqID as the connection key.
    ''' </summary>
    Dim objUnAuth As New TTUnAuthorized
    Dim ObjWELNONO As New clsWELNONO
    ''' <summary>
    ''' objTDll, objTheDll and objTTDepr are separate StrManip instances used the same way:
    ''' converting between DataSets and XML strings and reading message text from resources by key
    ''' and language.
    ''' </summary>
    Dim objTDll As New StrManip
    Dim objTheDll As New StrManip
    ''' <summary>
    ''' FnRtnEntColValue on this object reads one event value, such as evUsrId, by key from
    ''' ColnEntVar.
    ''' </summary>
    Dim objWELNONOGEN As New clsWELNONOGEN
    Dim objXMLMsg As New clsXMLMessage
    ''' <summary>
    ''' Opens, commits, rolls back and closes connections identified by strUnqID; that key is passed
    ''' to every DAL, business-layer and queue call below.
    ''' </summary>
    Dim objtxn As New DAComCon
    Dim objsys As New clsWELNONO
    ''' <summary>
    ''' Sequence generator behind FnSeqNoGen, FnSetAutoNum and FnGetAutoNum.
    ''' </summary>
    Dim objseq As New DAComCon_SeqCreator
    Dim objuna As New TTUnAuthorized
    Dim objBSGen As New clsWELNONOGEN
    ''' <summary>
    ''' A second DAL_SanAftPerHo instance, used only for the view query in FnFetchFrmDB.
    ''' </summary>
    Dim objadd As New DAL_SanAftPerHo
    Dim objTTDepr As New StrManip

    Dim _ParentMnuId As String
    Dim _ScrXmlSchema As String
    Dim _ParentXML As String
    Dim strScrChangXML As String
    Dim _ScrXmlCaption As String
    Dim _ParentScrId As String
    Dim strCrtdBy As String
    Dim StrMnuId As String
    Dim strerrmsg1 As String
    Dim SelectedItems As String
    Dim StrChrgId As String
    Dim strapprove As String
    Dim strPKID As String
    Dim StrBrId As String
    Dim strSlNo As String
    Dim strchecksum As String
    ''' <summary>
    ''' Holds "-1" while the current save or delete may still commit and "0" once it must roll back;
    ''' FnSetToDB and FnDeleteFrmDB set it to "-1" at the start.
    ''' </summary>
    Dim StrCommitFld As String
    Dim stradd As String
    Dim strCrtdDtTime As String
    Dim strerrmsg As String
    ''' <summary>
    ''' Browser language from evUsrBrwLang; every FNReadResource call passes it to pick the message
    ''' text.
    ''' </summary>
    Dim strlang As String
    Dim strTblName As String
    ''' <summary>
    ''' Operation tag from evOprtnTag. FnSetToDB acts on NC, GC, MC, A and R, and FnFetchFrmDB acts
    ''' on M, N, U and V.
    ''' </summary>
    Dim strOPRTN As String
    ''' <summary>
    ''' Connection key built by FnAssgnEvToStr from the user ID, menu ID and event time, with spaces
    ''' removed.
    ''' </summary>
    Dim strUnqID As String
    ''' <summary>
    ''' Record key given to the unauthorized queue: the SI_No value in save and fetch, and
    ''' BrId|CusID in delete.
    ''' </summary>
    Dim strScrMnVal As String
    Dim strMsgID As String
    Dim StrFldNm As String
    Dim StrtblNm As String
    Dim mode As String
    Dim strconn As String
    Dim strPrdId As String
    Dim StrDispFld As String
    Dim strSellerCode As String
    Dim StrMsgParam As String
    Dim strscreenxml As String
    Dim StrOprBrId As String
    Dim strtxnflag As String
    Dim strScrID As String

    Dim tranmode1 As Boolean
    Dim tranmode2 As Boolean
    Dim XMLSchema As String

    ''' <summary>
    ''' Screen DataSet parsed from the request XML; the save, fetch and event methods write into it
    ''' and serialize it as the second element of their return array.
    ''' </summary>
    Dim dsRtn As New DataSet
    Dim dsBy As New DataSet
    Dim ds As New DataSet
    Dim DsSel As New DataSet
    Dim dss As New DataSet
    Dim dsdraft As New DataSet
    Dim dsChrgTmp As New DataSet
    Dim dsnew As New DataSet
    Dim DsObj As New DataSet
    Dim dsAddRef As New DataSet
    Dim dsAdd As New DataSet
    Dim dsDesc As New DataSet
    Dim dssnew As New DataSet
    Dim dssupd As New DataSet
    Dim dsreturn As New DataSet

    Dim DRW As DataRow
    Dim dradd As DataRow
    ''' <summary>
    ''' Return array of FnSetToDB's NC, GC, MC and A branches; FnInitPage declares a local of the
    ''' same name that hides it.
    ''' </summary>
    Dim StrRet(2) As String
    Dim StrUnRet(2) As String
    Dim StrAddRet(2) As String
    Dim StrRetLcl(2) As String
    Dim strChargeID(2) As String
    Dim Ret(2), RetDesc(2) As String
    ''' <summary>
    ''' Shared result array. DAL calls in FnSetToDB and FnFetchFrmDB assign to it, and
    ''' FnCallFrmUIEvent returns it, so its contents outlive each call.
    ''' </summary>
    Dim strLclRet(2) As String
    Dim strAppRet(2) As String
    Dim StrSelChkLstItems() As String

    Dim inti As Integer
    Dim IntVald As Integer
    Dim strScrMVal As String
    Dim stropbrid As String
    Dim strScripCode As String
    Dim strScripName As String
#End Region

    ''' <summary>
    ''' Parses the opening XML twice: once through FnAssgnEvToStr into a local DataSet named DETAIL,
    ''' to load the event fields, and once into dsRtn. It returns "-1" with dsRtn serialized and
    ''' makes no database call.
    ''' </summary>
    Public Function FnInitPage(ByVal strXml As String, Optional ByVal AllowOverride As Boolean = False) As String()
        Try
            Dim DS As DataSet = New DataSet
            Dim StrRet(2) As String

            DS.DataSetName = "DETAIL"

            FnAssgnEvToStr(strXml, ColnEntVar, DS)
            objXMLMsg.FuncGetXMLString(strXml, ColnEntVar, dsRtn, strerrmsg, _ScrXmlSchema)

            StrRet(0) = "-1"
            StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg)
            Return StrRet
        Catch
            Throw
        End Try
    End Function

#Region "Get Set"


    Property ParentScrId() As String
        Get
            ParentScrId = _ParentScrId
        End Get
        Set(ByVal value As String)
            _ParentScrId = value
        End Set
    End Property

    Property ParentMnuId() As String
        Get
            ParentMnuId = _ParentMnuId
        End Get
        Set(ByVal value As String)
            _ParentMnuId = value
        End Set
    End Property

    Property ParentXML() As String
        Get
            ParentXML = _ParentXML
        End Get
        Set(ByVal value As String)
            _ParentXML = value
        End Set
    End Property

#End Region

#Region "Assigning Values to Local Variables"

    ''' <summary>
    ''' Event values parsed from the request XML; they are read by key through FnRtnEntColValue once
    ''' FuncGetXMLString has filled the array.
    ''' </summary>
    Dim ColnEntVar() As Collection
    ''' <summary>
    ''' Must run before any other step of an entry point. It fills ColnEntVar and DS from the XML
    ''' and copies the connection string and event values into the fields that the rest of the class
    ''' reads.
    ''' </summary>
    Private Function FnAssgnEvToStr(ByVal strXML As String, ByRef Coln() As Collection, ByRef DS As DataSet)
        Try

            objXMLMsg.FuncGetXMLString(strXML, ColnEntVar, DS, strerrmsg, _ScrXmlSchema)

            ' The connection string comes from CBS_Config, not from the request.
            strconn = objBbkConfig.GetCnStr
            StrMnuId = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evMnuId")
            strCrtdBy = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evUsrId")
            strCrtdDtTime = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evDateTime")
            strlang = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evUsrBrwLang")
            strOPRTN = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evOprtnTag")
            StrOprBrId = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evBrId")
            strScrID = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evScrId")
            ' Example: user U1, menu M10 and time 01/02 10:00 give U1M1001/02 10:00, and removing
            ' spaces yields U1M1001/0210:00. Requests from the same user and menu with the same
            ' time value therefore get the same key.
            strUnqID = strCrtdBy & StrMnuId & strCrtdDtTime
            strUnqID = Replace(strUnqID, " ", "")

        Catch ex As Exception
            Throw
        End Try
    End Function

#End Region


#Region "Saving into Database"
    ''' <summary>
    ''' Writes the screen record and its queue entry for the operation tag on the connection opened
    ''' here, and returns the status and the rebuilt XML. The first row of
    ''' CRT_tSanctionafterPermissionFromHO is read before branching, so that table must be present
    ''' with a row; otherwise the method throws and rolls back.
    ''' </summary>
    Function FnSetToDB(ByVal strXml As String, ByVal AllowOverride As String) As String()
        Dim DSLcl, DSRD, DTR, UnauthDS As New DataSet
        Dim strbrid, strchecksum, strchargsxml As String
        Dim struser As String
        Dim strScrID As String
        Dim strCrtdDtTime As String
        Dim StrFldVal As String
        Dim stropbrid As String
        Dim strSlNo As String
        Dim stringxml As String

        Try

            Dim strErrMsgArr(2) As String
            Dim strKeyFldVal As String = "0"

            ' StrCommitFld is set to "-1" here and only an exception changes it. The Finally
            ' block therefore calls commit after whatever commit or rollback the chosen branch has
            ' already issued, and rolls back after an exception.
            StrCommitFld = "-1"
            ' ds receives the parsed screen here and is serialized later as the checksum. dsRtn
            ' gets a second parse of the same XML on the next line and is what the branches write
            ' out.
            FnAssgnEvToStr(strXml, ColnEntVar, ds)
            objXMLMsg.FuncGetXMLString(strXml, ColnEntVar, dsRtn, strerrmsg, _ScrXmlSchema) 'Get the values from XML TO dsRtn
            struser = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evUsrId")
            strbrid = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evBrID")
            strScrID = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evScrId")
            ' This local hides the field of the same name and comes from evLogDt. The time handed
            ' to FnInsertUnAuth is therefore the log date, while strUnqID was built from
            ' evDateTime.
            strCrtdDtTime = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evLogDt")
            StrFldVal = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evLogDt")
            ' The first row's SI_No keys the queue entry for FnInsertUnAuth, FnFetchFrmUnAuth,
            ' FnUpdateUnAuth and FnApprove.
            strScrMnVal = dsRtn.Tables(0).Rows(0).Item("SI_No")
            strScrMnVal = dsRtn.Tables(0).Rows(0).Item("SI_No")
            strSlNo = dsRtn.Tables("CRT_tSanctionafterPermissionFromHO").Rows(0).Item("SI_No")

            ' Branch is the operating branch checked by FunCRT_sBranchval in the NC, GC and MC
            ' branches.
            stropbrid = dsRtn.Tables("CRT_tSanctionafterPermissionFromHO").Rows(0).Item("Branch")

            strTblName = dsRtn.Tables(0).TableName
            StrDispFld = dsRtn.Tables("CRT_tSanctionafterPermissionFromHO").Rows(0).Item("SI_No")
            ' The serialized ds is stored with the queue entry as FnInsertUnAuth's checksum
            ' argument.
            strchecksum = objTDll.FnDSToXML(ds)

            ' Opens the connection keyed by strUnqID; the commit and rollback calls in the
            ' branches and in Finally all address it by that key.
            tranmode1 = objtxn.FuncCreateConnection(strUnqID, strconn)


            ' NC and GC add a record. A tag outside NC, GC, MC, A and R matches no branch, so the
            ' function ends without a Return and yields Nothing after Finally commits.
            If strOPRTN = "NC" Or strOPRTN = "GC" Then
                strchargsxml = objTDll.FnDSToXML(dsRtn)

                ' When the branch check returns "0", the V012 message is returned at once and no
                ' insert runs.
                strLclRet = objDAL.FunCRT_sBranchval(strUnqID, stropbrid)
                If strLclRet(0) = "0" Then
                    StrRet(0) = "-1"
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "V012", "Process", objTDll.FNReadResource("V012", strlang, "MSG"), "")
                    objtxn.FuncCommitTransaction(strUnqID)
                    StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg)
                    Return (StrRet)
                End If
                ' The insert result is overwritten by the queue insert, so only FnInsertUnAuth
                ' decides the outcome. "-1" commits with status "-1" and anything else rolls back with
                ' status "0"; both report P006.
                strLclRet = objDAL.FunCRT_sInsSanPerFromHO(strchargsxml, strUnqID)
                ' The queue entry is keyed by screen ID, SI_No and the evBrID branch, and carries
                ' the creating user and the log date.
                strLclRet = objuna.FnInsertUnAuth(strUnqID, strScrID, strScrMnVal, strbrid, "", strCrtdBy, strCrtdDtTime, strchecksum)
                If strLclRet(0) = "-1" Then
                    StrRet(0) = "-1"
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P006", "Process", objTDll.FNReadResource("P006", strlang, "MSG"), "")
                    objtxn.FuncCommitTransaction(strUnqID)
                Else
                    StrRet(0) = "0"
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P006", "Process", objTDll.FNReadResource("P006", strlang, "MSG"), "")
                    objtxn.FuncRollbackTransaction(strUnqID)
                End If
                StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg)

                Return StrRet

            ElseIf strOPRTN = "MC" Then
                ' MC modifies the record. It issues no commit or rollback of its own, so unless an
                ' exception occurs, the Finally block commits whatever the modify and queue-update
                ' calls wrote.
                Dim strchargsxml1 As String
                strchargsxml1 = objTDll.FnDSToXML(dsRtn)

                ' The same branch check as in NC and GC; a "0" returns a validation message at
                ' once, before any modify call.
                strLclRet = objDAL.FunCRT_sBranchval(strUnqID, stropbrid)
                If strLclRet(0) = "0" Then
                    StrRet(0) = "-1"
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "VO12", "Process", objTDll.FNReadResource("VO12", strlang, "MSG"), "")
                    objtxn.FuncCommitTransaction(strUnqID)
                    StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg)
                    Return (StrRet)
                End If
                strLclRet = objDAL.FuncCRT_smodSanctionafterPermissionFromHO(strchargsxml1, strUnqID)
                ' The queue entry is updated with the new XML only when FnFetchFrmUnAuth finds it
                ' (status "-1"). The queue results held in StrRet do not affect the status this
                ' branch returns.
                StrRet = objUnAuth.FnFetchFrmUnAuth(strUnqID, strScrID, strScrMnVal, strbrid)
                If StrRet(0) = "-1" Then
                    StrRet = objUnAuth.FnUpdateUnAuth(strUnqID, strScrID, strScrMnVal, strbrid, StrDispFld, strchargsxml1, strCrtdBy, strCrtdDtTime)
                End If
                If strLclRet(0) = "-1" Then
                    strMsgID = "E001"
                    strLclRet(0) = "0"
                Else
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P001", "PROCESS", objTheDll.FNReadResource("P001", strlang, "MSG"), "")
                    strLclRet(0) = "-1"
                End If
                strLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg)
                Return (strLclRet)
            ElseIf strOPRTN = "A" Then

                ' A approves a queued record. FnApprove answers with a code: "1" applies the
                ' approval through FnApproveEduAid, and each of "2" to "5" maps to a message key
                ' that is returned with status "0" without touching the record.
                Dim Procstr As String
                stringxml = objTDll.FnDSToXML(dsRtn)

                Dim objUnAuth1 As New TTUnAuthorized
                Dim DsApprove As New DataSet
                Dim objTheDll As New StrManip
                Dim theMsgId As String
                Dim ApproveSet() As String

                ' Called with the menu ID, SI_No, the operating branch from evBrId, the approving
                ' user and the log date.
                ApproveSet = objUnAuth1.FnApprove(strUnqID, StrMnuId, strScrMnVal, StrOprBrId, struser, StrFldVal)
                If ApproveSet(0) = "1" Then
                    strLclRet = objDAL.FnApproveEduAid(strUnqID, StrDispFld, stringxml)
                    If strLclRet(0) = "-1" Then
                        StrRet(0) = "0"
                        strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "E001", "Error", objTDll.FNReadResource("E001", strlang, "MSG"), "")
                        objtxn.FuncRollbackTransaction(strUnqID)
                    Else
                        StrRet(0) = "-1"
                        strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P003", "Process", objTDll.FNReadResource("P003", strlang, "MSG"), "")
                        objtxn.FuncCommitTransaction(strUnqID)
                    End If
                ElseIf ApproveSet(0) = "2" Then
                    theMsgId = "P014"
                ElseIf ApproveSet(0) = "3" Then
                    theMsgId = "P007"
                ElseIf ApproveSet(0) = "4" Then
                    theMsgId = "V040"
                ElseIf ApproveSet(0) = "5" Then
                    theMsgId = "P008"
                End If
                ' theMsgId is Nothing when the code is "1" or unmatched, and VB treats Nothing as
                ' equal to "", so no message is added then. Example: code "3" sets P007, the
                ' status becomes "0" and the P007 text in strlang is appended.
                If theMsgId <> "" Then
                    StrRet(0) = "0"
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, theMsgId, "Process", objTheDll.FNReadResource(theMsgId, strlang, "MSG"), "")
                End If

                StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg)
                Return StrRet

            ElseIf strOPRTN = "R" Then

                ' R rejects the queued record; strRejwith and strAppRev are both passed as "y" to
                ' the reject call.
                Dim strchargsxml1 As String
                Dim strRejwith, strAppRev As String
                Dim Pr As String
                Dim ApprChk As String
                Dim rejSet() As String
                strRejwith = "y"
                strAppRev = "y"

                Pr = dsRtn.Tables("CRT_tSanctionafterPermissionFromHO").Rows(0).Item("SI_No")

                ApprChk = FnIsHistory(strUnqID, StrMnuId, StrMnuId)
                ' The result of this first FnReject call is replaced by the second call's. Only
                ' the second call, which receives the screen XML and the two flags, decides commit
                ' or rollback.
                rejSet = objuna.FnReject(strUnqID, StrMnuId, Pr, StrOprBrId)
                rejSet = objuna.FnReject(strUnqID, objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg), strRejwith, strAppRev)

                ' Status "-1" from FnReject commits and reports P004; anything else rolls back and
                ' reports E002. In both cases rejSet(0) is returned unchanged as the status.
                If rejSet(0) = "-1" Then
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P004", "Process", objTDll.FNReadResource("P004", strlang, "MSG"), "")
                    objtxn.FuncCommitTransaction(strUnqID)

                Else
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "E002", "Process", objTDll.FNReadResource("E002", strlang, "MSG"), "")
                    objtxn.FuncRollbackTransaction(strUnqID)
                End If
                rejSet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg)
                Return rejSet
            End If

        Catch ex As Exception

            StrCommitFld = "0"
            Throw
        Finally
            If StrCommitFld = "-1" Then
                objtxn.FuncCommitTransaction(strUnqID)
            Else
                objtxn.FuncRollbackTransaction(strUnqID)
            End If
            ' The connection is closed on every path, after the commit or rollback above.
            objtxn.FuncCloseConnection(strUnqID)
        End Try
    End Function

    ''' <summary>
    ''' Loads the business date from evBusnsDt and the branch, product and account ID from the first
    ''' rows of CUS_tCusMst and CUS_tShrAcctMst, which must exist. When the passed status is "0",
    ''' its message is copied into strerrmsg.
    ''' </summary>
    Public Function FnChkChildApproval(ByVal strUnqID As String, ByVal ds As DataSet, ByRef strLclRet() As String) As String()
        Dim dsErr As DataSet
        Dim intCnt, Inti As Integer
        Dim MeetId, StdDate As String
        Dim strRtn(2) As String
        Dim strmsg As String
        Try
            StdDate = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evBusnsDt")
            ' StrBrId set here is the branch that FnGetAutoNum later passes to the sequence
            ' generator.
            StrBrId = ds.Tables("CUS_tCusMst").Rows(0).Item("BrID")

            strPrdId = ds.Tables("CUS_tShrAcctMst").Rows(0).Item("PrdID")
            MeetId = ds.Tables("CUS_tShrAcctMst").Rows(0).Item("AcctID")

            If strLclRet(0) = "0" Then
                strerrmsg = strLclRet(1)
            End If
            dsErr = New DataSet
            If strRtn(0) = "0" Then
                dsErr = objTDll.FnXMLToDS(strRtn(1), "")
                intCnt = dsErr.Tables(0).Rows.Count - 1
                ' Each row of the error XML carries ERRORNO, the resource key of the message text,
                ' and VALUE, the parameters FnAssgnMsgParam fills into that text. Every row is
                ' appended as an ERROR message, and strLclRet(1) ends with all of them.
                For Inti = 0 To intCnt
                    strLclRet(0) = strRtn(0)
                    strerrmsg1 = objTDll.FNReadResource(dsErr.Tables(0).Rows(Inti).Item("ERRORNO"), strlang, "MSG")
                    strmsg = clsXMLMessage.FnAssgnMsgParam(dsErr.Tables(0).Rows(Inti).Item("VALUE"), strerrmsg1)
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, dsErr.Tables(0).Rows(Inti).Item("ERRORNO"), "ERROR", strmsg, "")
                    strLclRet(1) = strerrmsg
                Next
            End If
        Catch ex As Exception
            Throw
        End Try
    End Function

#End Region

#Region "Fetching From DataBase"

    ''' <summary>
    ''' Fills the screen for the operation tag and returns the status plus dsRtn as XML. This method
    ''' issues no commit or rollback; Finally only closes the connection.
    ''' </summary>
    Public Function FnFetchFrmDB(ByVal strXml As String, ByVal AllowOverride As Boolean) As String()

        Try

            Dim StrRetAry(2) As String
            Dim StrUnAuthArr() As String
            Dim strPkVal As String
            Dim struserid As String

            FnAssgnEvToStr(strXml, ColnEntVar, ds)
            objXMLMsg.FuncGetXMLString(strXml, ColnEntVar, dsRtn, strerrmsg, _ScrXmlSchema)

            ' SI_No is read before branching, so CRT_tSanctionafterPermissionFromHO needs a first
            ' row even for N, which then overwrites the value.
            strScrMnVal = dsRtn.Tables(0).Rows(0).Item("SI_No")

            Dim strSlNo As String = dsRtn.Tables("CRT_tSanctionafterPermissionFromHO").Rows(0).Item("SI_No")
            strTblName = dsRtn.Tables(0).TableName
            StrDispFld = dsRtn.Tables("CRT_tSanctionafterPermissionFromHO").Rows(0).Item("SI_No")

            struserid = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evUsrId")

            tranmode1 = objtxn.FuncCreateConnection(strUnqID, strconn)

            If strOPRTN = "M" Then

                objBL.ScrXmlSchema = _ScrXmlSchema
                ' M first runs FuncSAM_sCleaRegProposal_Chk on SI_No. A "0" stops with V015 and
                ' status "0"; any other value loads the stored record.
                StrRetAry = objDAL.FuncSAM_sCleaRegProposal_Chk(strUnqID, StrDispFld)

                If StrRetAry(0) = "0" Then
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "V015", "PROCESS", objTTDepr.FNReadResource("V015", strlang, "MSG"), "")
                    StrRetAry(0) = "0"
                Else


                    ' The record comes back as XML whose table named "table" must hold at least
                    ' one row. Its nine columns overwrite the screen row one by one, and any other
                    ' column of the screen row keeps its request value.
                    StrRetAry = objDAL.FuncCRT_sModViewSanPerFromHO(strUnqID, strSlNo, AllowOverride)
                    dsAdd = New DataSet

                    dsAdd = objTDll.FnXMLToDS(StrRetAry(1), "")

                    dsRtn.Tables("CRT_tSanctionafterPermissionFromHO").Rows(0).Item("SI_No") = dsAdd.Tables("table").Rows(0).Item("SI_No")
                    dsRtn.Tables("CRT_tSanctionafterPermissionFromHO").Rows(0).Item("Date_Of_Receipt") = dsAdd.Tables("table").Rows(0).Item("Date_Of_Receipt")
                    dsRtn.Tables("CRT_tSanctionafterPermissionFromHO").Rows(0).Item("Branch") = dsAdd.Tables("table").Rows(0).Item("Branch")
                    dsRtn.Tables("CRT_tSanctionafterPermissionFromHO").Rows(0).Item("Name_Of_The_Party") = dsAdd.Tables("table").Rows(0).Item("Name_Of_The_Party")
                    dsRtn.Tables("CRT_tSanctionafterPermissionFromHO").Rows(0).Item("Name_Of_Product") = dsAdd.Tables("table").Rows(0).Item("Name_Of_Product")
                    dsRtn.Tables("CRT_tSanctionafterPermissionFromHO").Rows(0).Item("Loan_Amount_Requested") = dsAdd.Tables("table").Rows(0).Item("Loan_Amount_Requested")
                    dsRtn.Tables("CRT_tSanctionafterPermissionFromHO").Rows(0).Item("Amount_Sanctioned") = dsAdd.Tables("table").Rows(0).Item("Amount_Sanctioned")
                    dsRtn.Tables("CRT_tSanctionafterPermissionFromHO").Rows(0).Item("Date_Of_Sanction") = dsAdd.Tables("table").Rows(0).Item("Date_Of_Sanction")
                    dsRtn.Tables("CRT_tSanctionafterPermissionFromHO").Rows(0).Item("Remarks") = dsAdd.Tables("table").Rows(0).Item("Remarks")
                    StrRetAry(0) = "-1"
                End If

            ElseIf strOPRTN = "N" Then

                objBL.ScrXmlSchema = _ScrXmlSchema

                ' N takes the next number of the SlNoSap sequence as the new SI_No. The branch
                ' passed to the sequence is the field StrBrId, which this method does not set, so
                ' it holds whatever an earlier call on this instance left there.
                dsRtn.Tables("CRT_tSanctionafterPermissionFromHO").Rows(0).Item("SI_No") = FnGetAutoNum(strUnqID, "SlNoSap")

                StrRetAry(0) = "-1"
            ElseIf strOPRTN = "U" Then
                ' U reloads a queued entry by the HDU_PK_ID in TBLCONTROLDEF.
                strPkVal = dsRtn.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID")

                StrUnAuthArr = objUnAuth.FnGETUnAuth(strUnqID, strPkVal)
                If StrUnAuthArr(0) = "-1" Then
                    dsRtn = objTDll.FnXMLToDS(StrUnAuthArr(1), "")
                    ' The queue answer is parsed twice because the first cell of its first table
                    ' holds the stored screen XML itself. That inner XML then replaces dsRtn
                    ' entirely.
                    dsRtn = objTDll.FnXMLToDS(dsRtn.Tables(0).Rows(0).Item(0), "")
                    StrRetAry(0) = "-1"
                Else
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "V017", "PROCESS", objTTDepr.FNReadResource("V017", strlang, "MSG"), "")
                    StrRetAry(0) = "0"
                End If
            ElseIf strOPRTN = "V" Then
                objBL.ScrXmlSchema = _ScrXmlSchema

                ' V first validates the key using the ds copy of the request. A "0" returns that
                ' call's array as it is, so the screen XML is not rebuilt in this case.
                strLclRet = objBL.FnKeyvaldtn(strUnqID, objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg))

                If strLclRet(0) = "0" Then
                    StrRetAry(0) = strLclRet(0)
                    StrRetAry(1) = strLclRet(1)
                    Return StrRetAry
                End If

                If strLclRet(0) = "-1" Then
                    ' FnChkExists is given dsRtn; a "0" from it returns status "1" with its
                    ' message.
                    strLclRet = objBL.FnChkExists(strUnqID, objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg))

                    If strLclRet(0) = "0" Then
                        StrRetAry(1) = strLclRet(1)
                        StrRetAry(0) = "1"
                        Return StrRetAry
                    Else

                        ' The view query result replaces StrRetAry. If its table "Table" exists
                        ' but has no rows, the returned status is whatever that query reported.
                        StrRetAry = objadd.FuncCRT_sViewSSanPerFromHO(strUnqID, strSlNo, AllowOverride)
                        DsSel = objTDll.FnXMLToDS(StrRetAry(1), "")

                        If DsSel.Tables.Contains("Table") Then
                            If DsSel.Tables("Table").Rows.Count > 0 Then

                                dsRtn.Tables("CRT_tSanctionafterPermissionFromHO").Rows(0).Item("SI_No") = DsSel.Tables(0).Rows(0).Item("SI_No")
                                dsRtn.Tables("CRT_tSanctionafterPermissionFromHO").Rows(0).Item("Date_Of_Receipt") = DsSel.Tables(0).Rows(0).Item("Date_Of_Receipt")
                                dsRtn.Tables("CRT_tSanctionafterPermissionFromHO").Rows(0).Item("Branch") = DsSel.Tables(0).Rows(0).Item("Branch")
                                dsRtn.Tables("CRT_tSanctionafterPermissionFromHO").Rows(0).Item("Name_Of_The_Party") = DsSel.Tables(0).Rows(0).Item("Name_Of_The_Party")
                                dsRtn.Tables("CRT_tSanctionafterPermissionFromHO").Rows(0).Item("Name_Of_Product") = DsSel.Tables(0).Rows(0).Item("Name_Of_Product")
                                dsRtn.Tables("CRT_tSanctionafterPermissionFromHO").Rows(0).Item("Loan_Amount_Requested") = DsSel.Tables(0).Rows(0).Item("Loan_Amount_Requested")
                                dsRtn.Tables("CRT_tSanctionafterPermissionFromHO").Rows(0).Item("Amount_Sanctioned") = DsSel.Tables(0).Rows(0).Item("Amount_Sanctioned")
                                dsRtn.Tables("CRT_tSanctionafterPermissionFromHO").Rows(0).Item("Date_Of_Sanction") = DsSel.Tables(0).Rows(0).Item("Date_Of_Sanction")
                                dsRtn.Tables("CRT_tSanctionafterPermissionFromHO").Rows(0).Item("Remarks") = DsSel.Tables(0).Rows(0).Item("Remarks")


                                ObjWELNONO.FnReturnRecStatusEnt(strUnqID, strlang, StrMnuId, strScrMnVal, ColnEntVar, strOPRTN, StrOprBrId, "Y", "N")
                                If StrRetLcl(0) = "-1" Then
                                    dsRtn = objTDll.FnXMLToDS(StrRetLcl(1), "")
                                End If
                                StrRetAry(0) = "-1"
                            End If
                        Else
                            ' When the result has no "Table", P019 is returned with status "0".
                            StrRetAry(0) = "0"
                            strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P019", "PROCESS", objTDll.FNReadResource("P019", strlang, "MSG"), "")
                        End If

                    End If
                End If
            End If
            ' For U this serializes the dsRtn loaded from the queue, not the request.
            StrRetAry(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg)
            Return StrRetAry

        Catch
            Throw
        Finally
            ' Closes the connection on every path, including the early Returns in V.
            objtxn.FuncCloseConnection(strUnqID)

        End Try

    End Function
#End Region



#Region "DeleteFromDB"

    ''' <summary>
    ''' Deletes the queued entries for this menu and record key inside a ReadCommitted transaction.
    ''' It returns "-1" when committed or "0" when rolled back, with the screen XML and its message.
    ''' </summary>
    Public Function FnDeleteFrmDB(ByVal strXml As String, Optional ByVal AllowOverride As Boolean = False) As String()

        Dim tranmode As Boolean
        Dim StrRetAry(2), StrHisRet(2) As String

        Dim stradd As String

        Dim strKeyFldVal As String
        Dim strMsgPrm As String


        Try

            StrRetAry(0) = "-1"
            StrHisRet(0) = "-1"
            Dim DS1 As New DataSet()

            strKeyFldVal = "-1"

            StrCommitFld = "-1"
            FnAssgnEvToStr(strXml, ColnEntVar, ds)
            ' The first table of ds must hold BrId and CusID, and TBLCONTROLDEF, TBLCONTROL and
            ' CUS_tCusMst must each have a first row; otherwise the method throws before any
            ' connection opens.
            StrBrId = ds.Tables(0).Rows(0).Item("BrId")
            strPKID = ds.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID")
            ' With string values BrId 01 and CusID 500, the record key is 01|500, which is also
            ' written into TBLCONTROL.ScrMVal.
            strScrMnVal = ds.Tables(0).Rows(0).Item("BrId") + "|" + ds.Tables(0).Rows(0).Item("CusID")

            strTblName = ds.Tables(0).TableName
            ds.Tables("TBLCONTROL").Rows(0).Item("ScrMVal") = strScrMnVal
            ds.Tables("TBLCONTROL").Rows(0).Item("MnuID") = StrMnuId
            StrDispFld = ds.Tables("CUS_tCusMst").Rows(0).Item("MemLName")

            objXMLMsg.FuncGetXMLString(strXml, ColnEntVar, ds, strerrmsg, _ScrXmlSchema)
            strXml = objTDll.FnDSToXML(ds)

            objtxn.FuncCreateConnection(strUnqID, strconn)
            ' tranmode marks an open transaction, so Finally rolls it back if an exception occurs
            ' before the commit or rollback below.
            objtxn.FuncBeginTransaction(strUnqID, DAComCon.UdtTransactionLevel.ReadCommitted)
            tranmode = True


            ' strKeyFldVal and StrRetAry(0) were both set to "-1" above, so control reaches the
            ' FnDelUnAuthRecs call in the inner Else.
            If strKeyFldVal = "-1" Then
                If Not StrRetAry(0) = "-1" Then StrCommitFld = "0"

                If Not StrRetAry(0) = "-1" Then
                    DS1 = objTDll.FnXMLToDS(StrRetAry(1), "")
                    For IntVald = 0 To DS1.Tables(0).Rows.Count - 1
                        stradd = objTDll.FNReadResource(DS1.Tables(0).Rows(IntVald).Item("ERRORNO"), strlang, "MSG")
                        strMsgPrm = clsXMLMessage.FnAssgnMsgParam(DS1.Tables(0).Rows(IntVald).Item("VALUE"), stradd)
                        strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, DS1.Tables(0).Rows(IntVald).Item("ERRORNO"), "VALIDATION", strMsgPrm, "")
                        StrRetAry(0) = "0"
                        StrRetAry(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                    Next

                Else
                    ' When FnDelUnAuthRecs returns "-1", P002 is reported and StrCommitFld stays
                    ' "-1". Any other value sets StrCommitFld to "0" and reports E001 with status
                    ' "1".
                    StrRetAry = objuna.FnDelUnAuthRecs(strUnqID, StrMnuId, strScrMnVal, strlang)

                    If Not StrRetAry(0) = "-1" Then StrCommitFld = "0"
                    If StrRetAry(0) = "-1" Then
                        If Not StrRetAry(0) = "-1" Then StrCommitFld = "0"
                        If StrRetAry(0) = "-1" Then
                            strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P002", "PROCESS", objTDll.FNReadResource("P002", strlang, "MSG"), "")
                            StrRetAry(0) = "-1"
                            StrRetAry(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                        Else
                            strerrmsg = StrRetAry(1)
                            StrRetAry(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                        End If
                    Else
                        strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "E001", "validation", objTDll.FNReadResource("E001", strlang, "MSG"), "")
                        StrRetAry(0) = "1"
                        StrRetAry(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                    End If

                End If

            Else

                StrRetAry = objuna.FnDelUnAuthRecs(strUnqID, StrMnuId, strScrMnVal, strlang)

                If Not StrRetAry(0) = "-1" Then StrCommitFld = "0"
                If StrRetAry(0) = "-1" Then
                    If Not StrRetAry(0) = "-1" Then StrCommitFld = "0"
                    If StrRetAry(0) = "-1" Then
                        strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P002", "PROCESS", objTDll.FNReadResource("P002", strlang, "MSG"), "")
                        StrRetAry(0) = "-1"
                        StrRetAry(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                    Else
                        strerrmsg = StrRetAry(1)
                        StrRetAry(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                    End If
                Else
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "E001", "validation", objTDll.FNReadResource("E001", strlang, "MSG"), "")
                    StrRetAry(0) = "1"
                    StrRetAry(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                End If
            End If

            ' The returned status follows StrCommitFld rather than StrRetAry(0). Example:
            ' FnDelUnAuthRecs returns "0", so StrRetAry(0) becomes "1", the transaction rolls back
            ' and the caller receives "0" with E001.
            If StrCommitFld = "-1" Then
                objtxn.FuncCommitTransaction(strUnqID)
                tranmode = False
                StrHisRet(0) = "-1"
            Else
                objtxn.FuncRollbackTransaction(strUnqID)
                tranmode = False
                StrHisRet(0) = "0"
            End If
            StrHisRet(1) = StrRetAry(1)
            Return StrHisRet
        Catch
            Throw
        Finally
            ' tranmode is already False after the explicit commit or rollback, so this rollback
            ' happens only when an exception left the transaction open.
            If tranmode = True Then objtxn.FuncRollbackTransaction(strUnqID)
            objtxn.FuncCloseConnection(strUnqID)
        End Try
    End Function
#End Region

#Region "Assigning Descriptive Flds"
    Private Function FnAssignDescrFlds(ByVal ds As DataSet)

        Dim StrRetAry() As String
        Dim dsTmp As DataSet

        Try
            dsTmp = New DataSet
            If StrRetAry(0) = "-1" Then
                dsTmp = objTheDll.FnXMLToDS(StrRetAry(1), "")
                If Not ds.Tables("FAM_tMasterCreation").Columns.Contains("DBrID") Then
                    ds.Tables("FAM_tMasterCreation").Columns.Add("DBrID")
                    ds.Tables("FAM_tMasterCreation").Columns.Add("DSellerCode")
                End If
                ds.Tables("LON_tInstEnt").Rows(0).Item("DBrID") = dsTmp.Tables(0).Rows(0).Item("BrName")
                ds.Tables("LON_tInstEnt").Rows(0).Item("DSellerCode") = dsTmp.Tables(0).Rows(0).Item("SellerCode")
            End If
        Catch ex As Exception
            Throw
        End Try
    End Function
#End Region

#Region "Services"

    Public Function FnRtnListItem(ByVal strPurpose As String, ByVal strxml As String) As String
        Try

            Dim ColmWhColnName, ColmWhColnVal As New Collection
            Dim DsReturn As New DataSet
            Dim strRtnXm As String

            FnAssgnEvToStr(strxml, ColnEntVar, ds)
            objtxn.FuncCreateConnection(strUnqID, strconn)

            If strPurpose = "LCharge" Then

                ' The CUS_tShrAcctMst table must exist. A null PrdID or an empty table gives
                ' Manual, and a table without a PrdID column leaves strPrdId holding the value the
                ' field already had.
                If ds.Tables("CUS_tShrAcctMst").Columns.Contains("PrdID") Then
                    If ds.Tables("CUS_tShrAcctMst").Rows.Count > 0 Then
                        If IsDBNull(ds.Tables("CUS_tShrAcctMst").Rows(0).Item("PrdID")) Then
                            strPrdId = "Manual"

                        Else
                            strPrdId = ds.Tables("CUS_tShrAcctMst").Rows(0).Item("PrdID")
                        End If

                    Else
                        strPrdId = "Manual"
                    End If

                End If
                ColmWhColnName.Add("@P_PrdID")
                ColmWhColnVal.Add(strPrdId)
            End If

            ObjWELNONO.FuncInitComp()
            DsObj = ObjWELNONO.FnRtnListItem(strUnqID, strPurpose, ColmWhColnVal, ColmWhColnName)
            strRtnXm = objTDll.FnDSToXML(DsObj)
            Return strRtnXm
        Catch ex As Exception
            Throw
        Finally


            objtxn.FuncCloseConnection(strUnqID)

        End Try

    End Function

#End Region

#Region "Function to return the count "


    ''' <summary>
    ''' Reacts to a change in TXTConstCode, CBOCustomerType or TXTPrdID by rebuilding the TBLOMTASK
    ''' rows of dsRtn, and returns strLclRet with the status and dsRtn as XML. dsRtn must contain
    ''' CUS_tCusMst with BrID, ConstCode and CustomerType and CUS_tShrAcctMst with PrdID, because
    ''' these are read before any control is checked.
    ''' </summary>
    Public Function FnCallFrmUIEvent(ByVal xmlstr As String, ByVal ctrlname As String, ByVal Eventname As String, Optional ByVal AllowOverride As Boolean = False)

        Dim dsbhavnam As DataSet
        Dim StrValiFromXML, strConstMsg, strPrdMsg As String
        Dim DrChrgTmp As DataRow
        Try

            Dim StrRetEvnt(2) As String
            dsbhavnam = New DataSet
            ' Resets the shared status to "-1" before any check reads it.
            strLclRet(0) = "-1"

            FnAssgnEvToStr(xmlstr, ColnEntVar, ds)
            objXMLMsg.FuncGetXMLString(xmlstr, ColnEntVar, dsRtn, strerrmsg, _ScrXmlSchema)

            StrBrId = dsRtn.Tables("CUS_tCusMst").Rows(0).Item("BrID")
            strPrdId = dsRtn.Tables("CUS_tShrAcctMst").Rows(0).Item("PrdID")

            Dim ConstCode As Object = dsRtn.Tables("CUS_tCusMst").Rows(0).Item("ConstCode")

            tranmode1 = objtxn.FuncCreateConnection(strUnqID, strconn)


            If ConstCode <> "" And ctrlname = "TXTConstCode" Then

                If strLclRet(0) = "-1" Then

                    dsbhavnam = objTDll.FnXMLToDS(strLclRet(1), "")

                    If dsbhavnam.Tables(0).Rows(0).Item("ConstType") = "Individual" Then

                        StrValiFromXML = "I"
                    Else
                        StrValiFromXML = "O"
                    End If
                    dsRtn.Tables("TBLCONTROL").Rows(0).Item("ConstypeHdn") = dsbhavnam.Tables(0).Rows(0).Item("ConstType")


                    ' FntaskMember must run before Fntask, because it recreates TBLOMTASK and
                    ' would discard rows that Fntask had already appended.
                    If dsRtn.Tables("CUS_tCusMst").Rows(0).Item("CustomerType") = ("Member") Then

                        FntaskMember(dsRtn, "Mem")
                    ElseIf dsRtn.Tables("CUS_tCusMst").Rows(0).Item("CustomerType") = ("Non Member") Then

                        FntaskMember(dsRtn, "NonMem")
                    End If

                    'Fn to turn OFF/ON the fields based on the Accont Type 
                    Fntask(dsRtn, , StrValiFromXML)
                Else
                    StrtblNm = "CUS_tCusMst"
                    StrFldNm = "ConstCode"
                    StrMsgParam = clsXMLMessage.FnReadCaption(_ScrXmlCaption, StrtblNm, StrFldNm)
                    strerrmsg1 = objTDll.FNReadResource("V002", strlang, "MSG")
                    strConstMsg = clsXMLMessage.FnAssgnMsgParam(StrMsgParam, strerrmsg1)
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "V002", "VALIDATION", strConstMsg, "")
                    strLclRet(1) = strerrmsg
                    strLclRet(0) = "0"

                End If

            End If

            ' A customer type other than Member or Non Member skips FntaskMember, so Fntask
            ' appends to the TBLOMTASK already in dsRtn.
            If ctrlname = ("CBOCustomerType") Then
                If dsRtn.Tables("CUS_tCusMst").Rows(0).Item("CustomerType") = ("Member") Then
                    FntaskMember(dsRtn, "Mem")
                ElseIf dsRtn.Tables("CUS_tCusMst").Rows(0).Item("CustomerType") = ("Non Member") Then
                    FntaskMember(dsRtn, "NonMem")
                End If
                ' The customer-type event applies the individual layout, I, whatever the
                ' constitution type.
                Fntask(dsRtn, , "I")
            End If

            If Not strPrdId = "" And ctrlname = "TXTPrdID" Then


                If strLclRet(0) = "-1" Then
                    Dim dsbhav As New DataSet

                    If dsbhav.Tables.Count > 0 Then
                        dsRtn.Tables("CUS_tShrAcctMst").Rows(0).Item("WhetherRepatriate") = dsbhav.Tables(0).Rows(0).Item("HasRepatriate")

                        dsRtn.Tables("TBLCONTROL").Rows(0).Item("ShrType") = dsbhav.Tables(0).Rows(0).Item("PrdShrtDesc")

                        If dsRtn.Tables("TBLCONTROL").Rows(0).Item("ConstypeHdn") = ("Individual") Then

                            StrValiFromXML = "I"
                        Else
                            StrValiFromXML = "O"
                        End If

                        If dsRtn.Tables("CUS_tCusMst").Rows(0).Item("CustomerType") = ("Member") Then

                            FntaskMember(dsRtn, "Mem")

                        ElseIf dsRtn.Tables("CUS_tCusMst").Rows(0).Item("CustomerType") = ("Non Member") Then

                            FntaskMember(dsRtn, "NonMem")

                        End If

                        Fntask(dsRtn, , StrValiFromXML)

                    End If


                    If strChargeID(0) = -1 Then
                        'Converting DBSTr to Dataset
                        dsChrgTmp = objTDll.FnXMLToDS(strChargeID(1), "")

                        'Populating the values to the gridcontrols

                        For inti = 0 To dsChrgTmp.Tables(0).Rows.Count - 1
                            If dsChrgTmp.Tables(0).Rows.Count - 1 = inti Or dsChrgTmp.Tables(0).Rows.Count = 1 Then
                                DrChrgTmp = dsRtn.Tables("CUS_tAcctCharges").Rows(0)
                                DrChrgTmp.Item("ChargeId") = DrChrgTmp.Item("ChargeId") + dsChrgTmp.Tables(0).Rows(inti).Item("ChargeID")
                            Else
                                DrChrgTmp = dsRtn.Tables("CUS_tAcctCharges").Rows(0)
                                DrChrgTmp.Item("ChargeId") = DrChrgTmp.Item("ChargeId") + (dsChrgTmp.Tables(0).Rows(inti).Item("ChargeID") + "|")
                            End If
                        Next

                    End If
                    strLclRet(0) = "-1"
                Else
                    StrtblNm = "CUS_tShrAcctMst"
                    StrFldNm = "PrdID"
                    StrMsgParam = clsXMLMessage.FnReadCaption(_ScrXmlCaption, StrtblNm, StrFldNm)
                    strerrmsg1 = objTDll.FNReadResource("V002", strlang, "MSG")
                    strPrdMsg = clsXMLMessage.FnAssgnMsgParam(StrMsgParam, strerrmsg1)
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "V002", "VALIDATION", strPrdMsg, "")
                    strLclRet(1) = strerrmsg
                    strLclRet(0) = "0"
                End If

            End If

            ' Whichever branch ran, the returned XML is dsRtn with any TBLOMTASK rows written
            ' above.
            strLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg)
            Return strLclRet


        Catch
            Throw

        Finally
            objtxn.FuncCloseConnection(strUnqID)
        End Try
    End Function

#End Region

#Region "UI_Task"
    ''' <summary>
    ''' Appends one TBLOMTASK row per control through FnTaskGroup. Because DataSet is a reference
    ''' type, the caller sees the added rows, and the function itself returns no value.
    ''' </summary>
    Public Function Fntask(ByVal ds As DataSet, Optional ByVal strmode As String = "", Optional ByVal strCons As String = "I") As DataSet
        Dim flg As Boolean = False
        Try

            flg = False


            ' U and H both become ReadOnly. Any other mode, including empty, counts as editable,
            ' and AM also first makes TXTConstCode and TXTPrdID enabled, visible and read-only.
            If strmode = "U" Then
                strmode = "ReadOnly"
            End If

            If strmode = "H" Then
                strmode = "ReadOnly"
            End If

            If strmode = "AM" Then


                FnTaskGroup(ds, "TXTConstCode", "y", "y", "y", "n", "n", , True)
                FnTaskGroup(ds, "TXTPrdID", "y", "y", "y", "n", "n", , True)
            End If

            ' The flags are enable, visible, read-only, row-hide and clear. Editable with I:
            ' enabled and visible; editable otherwise: disabled, hidden and row hidden. Read-only
            ' with I: visible and read-only; read-only otherwise: read-only and row hidden. The
            ' same 17 controls are set in each case.
            If Not strmode = "ReadOnly" Then
                If strCons = "I" Then

                    FnTaskGroup(ds, "CBOEducation", "y", "y", "n", "n", "n", , True)
                    FnTaskGroup(ds, "CBOOccupation", "y", "y", "n", "n", "n", , True)
                    FnTaskGroup(ds, "CBOProffession", "y", "y", "n", "n", "n", , True)
                    FnTaskGroup(ds, "CBOEmployedIn", "y", "y", "n", "n", "n", , True)
                    FnTaskGroup(ds, "CBOGrade", "y", "y", "n", "n", "n", , True)
                    FnTaskGroup(ds, "TXTEmployersName", "y", "y", "n", "n", "n", , True)
                    FnTaskGroup(ds, "CBOHeadofthefamily", "y", "y", "n", "n", "n", , True)

                    FnTaskGroup(ds, "CBOMaritalStatus", "y", "y", "n", "n", "n", , True)
                    FnTaskGroup(ds, "CBOSurType", "y", "y", "n", "n", "n", , True)
                    FnTaskGroup(ds, "TXTMemFatHusLName", "y", "y", "n", "n", "n", , True)
                    FnTaskGroup(ds, "CBOTitle", "y", "y", "n", "n", "n", , True)
                    FnTaskGroup(ds, "TXTInitial_CUS_tDependentDetl", "y", "y", "n", "n", "n", , True)
                    FnTaskGroup(ds, "TXTDepndLName", "y", "y", "n", "n", "n", , True)
                    FnTaskGroup(ds, "CBODepndReln", "y", "y", "n", "n", "n", , True)
                    FnTaskGroup(ds, "TTDDepndDOB_TEXT", "y", "y", "n", "n", "n", , True)
                    FnTaskGroup(ds, "DivGRDDetail", "y", "y", "n", "n", "n", , True)
                    FnTaskGroup(ds, "btnAddToGRDDetail", "y", "y", "n", "n", "n", , True)
                Else

                    FnTaskGroup(ds, "CBOEducation", "n", "n", "n", "y", "n", , True)
                    FnTaskGroup(ds, "CBOOccupation", "n", "n", "n", "y", "n", , True)
                    FnTaskGroup(ds, "CBOProffession", "n", "n", "n", "y", "n", , True)
                    FnTaskGroup(ds, "CBOEmployedIn", "n", "n", "n", "y", "n", , True)
                    FnTaskGroup(ds, "CBOGrade", "n", "n", "n", "y", "n", , True)
                    FnTaskGroup(ds, "TXTEmployersName", "n", "n", "n", "y", "n", , True)
                    FnTaskGroup(ds, "CBOHeadofthefamily", "n", "n", "n", "y", "n", , True)

                    FnTaskGroup(ds, "CBOMaritalStatus", "n", "n", "n", "y", "n", , True)
                    FnTaskGroup(ds, "CBOSurType", "n", "n", "n", "y", "n", , True)
                    FnTaskGroup(ds, "TXTMemFatHusLName", "n", "n", "n", "y", "n", , True)
                    FnTaskGroup(ds, "CBOTitle", "n", "n", "n", "y", "n", , True)
                    FnTaskGroup(ds, "TXTInitial_CUS_tDependentDetl", "n", "n", "n", "y", "n", , True)
                    FnTaskGroup(ds, "TXTDepndLName", "n", "n", "n", "y", "n", , True)
                    FnTaskGroup(ds, "CBODepndReln", "n", "n", "n", "y", "n", , True)
                    FnTaskGroup(ds, "TTDDepndDOB_TEXT", "n", "n", "n", "y", "n", , True)
                    FnTaskGroup(ds, "DivGRDDetail", "n", "n", "n", "y", "n", , True)
                    FnTaskGroup(ds, "btnAddToGRDDetail", "n", "n", "n", "y", "n", , True)

                End If


            Else
                If strCons = "I" Then
                    FnTaskGroup(ds, "CBOEducation", "n", "y", "y", "n", "n", , True)
                    FnTaskGroup(ds, "CBOOccupation", "n", "y", "y", "n", "n", , True)
                    FnTaskGroup(ds, "CBOProffession", "n", "y", "y", "n", "n", , True)
                    FnTaskGroup(ds, "CBOEmployedIn", "n", "y", "y", "n", "n", , True)
                    FnTaskGroup(ds, "CBOGrade", "n", "y", "y", "n", "n", , True)
                    FnTaskGroup(ds, "TXTEmployersName", "n", "y", "y", "n", "n", , True)
                    FnTaskGroup(ds, "CBOHeadofthefamily", "n", "y", "y", "n", "n", , True)

                    FnTaskGroup(ds, "CBOMaritalStatus", "n", "y", "y", "n", "n", , True)
                    FnTaskGroup(ds, "CBOSurType", "n", "y", "y", "n", "n", , True)
                    FnTaskGroup(ds, "TXTMemFatHusLName", "n", "y", "y", "n", "n", , True)
                    FnTaskGroup(ds, "CBOTitle", "n", "y", "y", "n", "n", , True)
                    FnTaskGroup(ds, "TXTInitial_CUS_tDependentDetl", "n", "y", "y", "n", "n", , True)
                    FnTaskGroup(ds, "TXTDepndLName", "n", "y", "y", "n", "n", , True)
                    FnTaskGroup(ds, "CBODepndReln", "n", "y", "y", "n", "n", , True)
                    FnTaskGroup(ds, "TTDDepndDOB_TEXT", "n", "y", "y", "n", "n", , True)
                    FnTaskGroup(ds, "DivGRDDetail", "n", "y", "y", "n", "n", , True)
                    FnTaskGroup(ds, "btnAddToGRDDetail", "n", "y", "y", "n", "n", , True)
                Else

                    FnTaskGroup(ds, "CBOEducation", "n", "n", "y", "y", "n", , True)
                    FnTaskGroup(ds, "CBOOccupation", "n", "n", "y", "y", "n", , True)
                    FnTaskGroup(ds, "CBOProffession", "n", "n", "y", "y", "n", , True)
                    FnTaskGroup(ds, "CBOEmployedIn", "n", "n", "y", "y", "n", , True)
                    FnTaskGroup(ds, "CBOGrade", "n", "n", "y", "y", "n", , True)
                    FnTaskGroup(ds, "TXTEmployersName", "n", "n", "y", "y", "n", , True)
                    FnTaskGroup(ds, "CBOHeadofthefamily", "n", "n", "y", "y", "n", , True)

                    FnTaskGroup(ds, "CBOMaritalStatus", "n", "n", "y", "y", "n", , True)
                    FnTaskGroup(ds, "CBOSurType", "n", "n", "y", "y", "n", , True)
                    FnTaskGroup(ds, "TXTMemFatHusLName", "n", "n", "y", "y", "n", , True)
                    FnTaskGroup(ds, "CBOTitle", "n", "n", "y", "y", "n", , True)
                    FnTaskGroup(ds, "TXTInitial_CUS_tDependentDetl", "n", "n", "y", "y", "n", , True)
                    FnTaskGroup(ds, "TXTDepndLName", "n", "n", "y", "y", "n", , True)
                    FnTaskGroup(ds, "CBODepndReln", "n", "n", "y", "y", "n", , True)
                    FnTaskGroup(ds, "TTDDepndDOB_TEXT", "n", "n", "y", "y", "n", , True)
                    FnTaskGroup(ds, "DivGRDDetail", "n", "n", "y", "y", "n", , True) 'Added For HideGrid
                    FnTaskGroup(ds, "btnAddToGRDDetail", "n", "n", "y", "y", "n", , True)
                End If

            End If

        Catch
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Replaces TBLOMTASK in ds with a table of seven string columns and one blank first row, then
    ''' appends member-control rows. Mem shows the member fields, NonMem hides them, and any other
    ''' type leaves only the blank row.
    ''' </summary>
    Public Function FntaskMember(ByVal ds As DataSet, Optional ByVal strCusType As String = "", Optional ByVal strmode As String = "") As DataSet

        Dim flg As Boolean = False
        Dim Cols As DataColumnCollection
        Dim dr As DataRow

        Try
            flg = False

            ' DataTableCollection.Remove throws ArgumentException when the table is absent, so ds
            ' must already contain TBLOMTASK.
            ds.Tables.Remove("TBLOMTASK")
            ds.Tables.Add("TBLOMTASK")
            ' This blank row stays at index 0, since FnTaskGroup with IsNewDataRow True writes
            ' into a newly added row. Example: with one row present, the first FnTaskGroup call
            ' adds and fills row 1.
            dr = ds.Tables("TBLOMTASK").NewRow()
            ds.Tables("TBLOMTASK").Rows.Add(dr)
            Cols = ds.Tables("TBLOMTASK").Columns
            With Cols
                .Add("CTLID", System.Type.GetType("System.String"))
                .Add("ENABLE", System.Type.GetType("System.String"))
                .Add("VISIBLE", System.Type.GetType("System.String"))
                .Add("READONLY", System.Type.GetType("System.String"))
                .Add("ROWHIDE", System.Type.GetType("System.String"))
                .Add("CLEARCTL", System.Type.GetType("System.String"))
                .Add("FOCUSTOCTRL", System.Type.GetType("System.String"))
            End With
            Dim ModeTsk As String

            ModeTsk = ""
            If strCusType = "Mem" Then
                ModeTsk = "ShowMemDet"
            ElseIf strCusType = "NonMem" Then
                ModeTsk = "HideMemDet"
            Else
                ModeTsk = ""
            End If

            ' Only the ShowMemDet case looks at the mode; U and H make it read-only.
            If strmode = "U" Then
                strmode = "ReadOnly"
            End If

            If strmode = "H" Then
                strmode = "ReadOnly"
            End If


            If ModeTsk = "ShowMemDet" Then

                If strmode = "ReadOnly" Then

                    FnTaskGroup(ds, "TXTAltID", "n", "y", "n", "n", "n", , True)
                    FnTaskGroup(ds, "TXTPrdID", "n", "y", "n", "n", "n", , True)
                    FnTaskGroup(ds, "LBLAcctID", "n", "y", "y", "n", "n", , True)
                    FnTaskGroup(ds, "CBOWhetherRepatriate", "n", "y", "y", "n", "n", , True)
                    FnTaskGroup(ds, "CBOAcctCyID", "n", "y", "n", "n", "n", , True)
                    FnTaskGroup(ds, "CKLChargeId", "n", "y", "n", "n", "n", , True)

                    ' For Mem, a WhetherRepatriate of Yes in the first CUS_tShrAcctMst row shows
                    ' the six repatriation controls; any other value hides them and their rows. In
                    ' read-only mode all the member controls set here are disabled.
                    If ds.Tables("CUS_tShrAcctMst").Rows(0).Item("WhetherRepatriate") = "Yes" Then
                        FnTaskGroup(ds, "TXTPlaceOfLanding", "n", "y", "n", "n", "n", , True)

                        FnTaskGroup(ds, "TTDDtOfLandingIndia_TEXT", "n", "y", "n", "n", "n", , True)
                        FnTaskGroup(ds, "TTDDtOfLeaving_TEXT", "n", "y", "n", "n", "n", , True)
                        FnTaskGroup(ds, "TXTRepatriateCountry", "n", "y", "n", "n", "n", , True)
                        FnTaskGroup(ds, "TXTConstituent", "n", "y", "n", "n", "n", , True)
                        FnTaskGroup(ds, "TTFTXTConstituent", "n", "y", "n", "n", "n", , True)



                    Else

                        FnTaskGroup(ds, "TXTRepatriateCountry", "n", "n", "n", "y", "n", , True)
                        FnTaskGroup(ds, "TTDDtOfLeaving_TEXT", "n", "n", "n", "y", "n", , True)
                        FnTaskGroup(ds, "TTDDtOfLandingIndia_TEXT", "n", "n", "n", "y", "n", , True)
                        FnTaskGroup(ds, "TXTPlaceOfLanding", "n", "n", "n", "y", "n", , True)
                        FnTaskGroup(ds, "TXTConstituent", "n", "n", "n", "y", "n", , True)
                        FnTaskGroup(ds, "TTFTXTConstituent", "n", "n", "n", "y", "n", , True)



                    End If

                Else

                    FnTaskGroup(ds, "TXTAltID", "y", "y", "n", "n", "n", , True)
                    FnTaskGroup(ds, "TXTPrdID", "y", "y", "n", "n", "n", , True)
                    FnTaskGroup(ds, "LBLAcctID", "y", "y", "y", "n", "n", , True)
                    FnTaskGroup(ds, "CBOWhetherRepatriate", "y", "y", "y", "n", "n", , True)
                    FnTaskGroup(ds, "CBOAcctCyID", "y", "y", "n", "n", "n", , True)
                    FnTaskGroup(ds, "CKLChargeId", "y", "y", "n", "n", "n", , True)

                    If ds.Tables("CUS_tShrAcctMst").Rows(0).Item("WhetherRepatriate") = "Yes" Then
                        FnTaskGroup(ds, "TXTPlaceOfLanding", "y", "y", "n", "n", "n", , True)

                        FnTaskGroup(ds, "TTDDtOfLandingIndia_TEXT", "y", "y", "n", "n", "n", , True)
                        FnTaskGroup(ds, "TTDDtOfLeaving_TEXT", "y", "y", "n", "n", "n", , True)
                        FnTaskGroup(ds, "TXTRepatriateCountry", "y", "y", "n", "n", "n", , True)
                        FnTaskGroup(ds, "TXTConstituent", "y", "y", "n", "n", "n", , True)
                        FnTaskGroup(ds, "TTFTXTConstituent", "y", "y", "n", "n", "n", , True)

                    Else

                        FnTaskGroup(ds, "TXTRepatriateCountry", "y", "n", "n", "y", "n", , True)
                        FnTaskGroup(ds, "TTDDtOfLeaving_TEXT", "y", "n", "n", "y", "n", , True)
                        FnTaskGroup(ds, "TTDDtOfLandingIndia_TEXT", "y", "n", "n", "y", "n", , True)
                        FnTaskGroup(ds, "TXTPlaceOfLanding", "y", "n", "n", "y", "n", , True)
                        FnTaskGroup(ds, "TXTConstituent", "y", "n", "n", "y", "n", , True)
                        FnTaskGroup(ds, "TTFTXTConstituent", "y", "n", "n", "y", "n", , True)


                    End If

                End If

            ElseIf ModeTsk = "HideMemDet" Then

                ' NonMem ignores the mode and WhetherRepatriate: eleven controls are left enabled
                ' but are hidden, and their rows are hidden.
                FnTaskGroup(ds, "TXTAltID", "y", "n", "n", "y", "n", , True)
                FnTaskGroup(ds, "TXTPrdID", "y", "n", "n", "y", "n", , True)
                FnTaskGroup(ds, "LBLAcctID", "y", "n", "y", "y", "n", , True)
                FnTaskGroup(ds, "CBOWhetherRepatriate", "y", "n", "y", "y", "n", , True)
                FnTaskGroup(ds, "TXTRepatriateCountry", "y", "n", "n", "y", "n", , True)
                FnTaskGroup(ds, "TTDDtOfLeaving_TEXT", "y", "n", "n", "y", "n", , True)
                FnTaskGroup(ds, "TTDDtOfLandingIndia_TEXT", "y", "n", "n", "y", "n", , True)
                FnTaskGroup(ds, "TXTPlaceOfLanding", "y", "n", "n", "y", "n", , True)
                FnTaskGroup(ds, "CBOAcctCyID", "y", "n", "n", "y", "n", , True)
                FnTaskGroup(ds, "TXTConstituent", "y", "n", "n", "y", "n", , True)
                FnTaskGroup(ds, "CKLChargeId", "y", "n", "n", "y", "n", , True)
            End If

        Catch
            Throw

        End Try
    End Function

    ''' <summary>
    ''' Schema passed to every FuncGetXMLString call; it must be set before the entry points run,
    ''' and FnFetchFrmDB copies it to objBL for M, N and V.
    ''' </summary>
    Property ScrXmlSchema() As String
        Get
            ScrXmlSchema = _ScrXmlSchema
        End Get
        Set(ByVal value As String)
            _ScrXmlSchema = value
        End Set
    End Property

    ''' <summary>
    ''' Caption XML from which FnReadCaption takes a field's label for validation messages.
    ''' </summary>
    Property ScrXmlCaption() As String
        Get
            ScrXmlCaption = _ScrXmlCaption
        End Get
        Set(ByVal value As String)
            _ScrXmlCaption = value
        End Set
    End Property

    ''' <summary>
    ''' Returns the next value of the sequence named by Purpose. When GetCurrentValue returns an
    ''' empty string, the sequence is first initialized and the next value is taken with the prefix
    ''' and suffix; otherwise the next value is taken with strlocation. Either way the result is the
    ''' Value column of the first row of the returned XML.
    ''' </summary>
    Public Function FnSeqNoGen(ByVal strUnqID As String, ByVal Purpose As String, ByVal strlocation As String, Optional ByVal strPrefx As String = "", Optional ByVal strSuffx As String = "") As String
        Try

            Dim strRetSq, strRetSq1 As String
            With objseq
                strRetSq = .GetCurrentValue(strUnqID, Purpose, "")
                If strRetSq = "" Then 'If No Next Value exists then

                    .InitializeSeqProperties(strUnqID, Purpose, 1, 1, "", "", 1, "", "", "", "", 0)

                    strRetSq1 = .GetNextValue(strUnqID, Purpose, strPrefx, strSuffx, "")
                    Return objTDll.FnXMLToDS(strRetSq1, "").Tables(0).Rows(0).Item("Value")


                Else


                    'If Exists Call GET method
                    strRetSq1 = .GetNextValue(strUnqID, Purpose, strlocation)
                    Return objTDll.FnXMLToDS(strRetSq1, "").Tables(0).Rows(0).Item("Value")


                End If
            End With

        Catch
            Throw

        End Try
    End Function

    ''' <summary>
    ''' Writes one control state into TBLOMTASK. With IsNewDataRow True it adds a row and fills it;
    ''' otherwise it overwrites the last row, which must exist. A flag that is not passed equals
    ''' Nothing and is stored as an empty string.
    ''' </summary>
    Public Function FnTaskGroup(ByRef dsTask As DataSet, ByVal CtlID As String, Optional ByVal yRnEnable As Char = Nothing, Optional ByVal yRnVisible As Char = Nothing, Optional ByVal yRnReadOnly As Char = Nothing, Optional ByVal yRnRowHide As Char = Nothing, Optional ByVal yRnClearCtl As Char = Nothing, Optional ByVal FocusToCtlID As String = Nothing, Optional ByVal IsNewDataRow As Boolean = False)
        Dim intLastRowPos As Integer
        Dim dr As DataRow
        Try

            intLastRowPos = dsTask.Tables("TBLOMTASK").Rows.Count - 1

            If IsNewDataRow Then
                ' intLastRowPos is now one past the last index, so the count test below holds and
                ' a row is added every time. Example: with 3 rows, row index 3 is added and
                ' filled.
                intLastRowPos += 1

                If dsTask.Tables("TBLOMTASK").Rows.Count <= intLastRowPos Then
                    dr = dsTask.Tables("TBLOMTASK").NewRow
                    dsTask.Tables("TBLOMTASK").Rows.Add(dr)
                End If

            End If
            dsTask.Tables("TBLOMTASK").Rows(intLastRowPos).Item("CTLID") = CtlID
            ' A Char compared with Nothing is compared with Chr(0), so only a flag that was
            ' actually passed is written.
            If Not yRnEnable = Nothing Then
                dsTask.Tables("TBLOMTASK").Rows(intLastRowPos).Item("ENABLE") = yRnEnable
            Else
                dsTask.Tables("TBLOMTASK").Rows(intLastRowPos).Item("ENABLE") = ""
            End If

            If Not yRnVisible = Nothing Then
                dsTask.Tables("TBLOMTASK").Rows(intLastRowPos).Item("VISIBLE") = yRnVisible
            Else
                dsTask.Tables("TBLOMTASK").Rows(intLastRowPos).Item("VISIBLE") = ""
            End If

            If Not yRnReadOnly = Nothing Then
                dsTask.Tables("TBLOMTASK").Rows(intLastRowPos).Item("READONLY") = yRnReadOnly
            Else
                dsTask.Tables("TBLOMTASK").Rows(intLastRowPos).Item("READONLY") = ""
            End If


            If Not yRnRowHide = Nothing Then
                dsTask.Tables("TBLOMTASK").Rows(intLastRowPos).Item("ROWHIDE") = yRnRowHide
            Else
                dsTask.Tables("TBLOMTASK").Rows(intLastRowPos).Item("ROWHIDE") = ""
            End If

            If Not yRnClearCtl = Nothing Then
                dsTask.Tables("TBLOMTASK").Rows(intLastRowPos).Item("CLEARCTL") = yRnClearCtl
            Else
                dsTask.Tables("TBLOMTASK").Rows(intLastRowPos).Item("CLEARCTL") = ""
            End If

            ' For the String focus target, VB treats Nothing and "" as equal, so either one writes
            ' an empty cell.
            If Not FocusToCtlID = Nothing Then
                dsTask.Tables("TBLOMTASK").Rows(intLastRowPos).Item("FOCUSTOCTRL") = FocusToCtlID
            Else
                dsTask.Tables("TBLOMTASK").Rows(intLastRowPos).Item("FOCUSTOCTRL") = ""
            End If



        Catch
            Throw
        End Try
    End Function

#End Region


#Region "HRA Common Sub_rotines"

    ''' <summary>
    ''' Reserves the next number for strPurpose at branch strBrID. It reads the next value, hands it
    ''' back through SetNextValue, and returns the value SetNextValue reports whenever its Changed
    ''' column is not "0". If the first answer has no table or no row, the function returns Nothing.
    ''' </summary>
    Private Function FnSetAutoNum(ByVal strUnqID As String, ByVal strPurpose As String, ByVal strBrID As String)
        Dim dsAutoNum, dsAutoNumSet As New DataSet
        Try
            Dim strNumNo As String
            With objseq
                dsAutoNum = objTDll.FnXMLToDS(.GetNextValue(strUnqID, strPurpose, strBrID), "")
                If dsAutoNum.Tables.Count > 0 Then
                    If dsAutoNum.Tables(0).Rows.Count > 0 Then
                        strNumNo = dsAutoNum.Tables(0).Rows(0).Item("Value")
                        dsAutoNumSet = objTDll.FnXMLToDS(.SetNextValue(strUnqID, strNumNo, strPurpose, CStr(""), strBrID), "")
                        If dsAutoNumSet.Tables(0).Rows(0).Item("Changed") <> "0" Then
                            strNumNo = dsAutoNumSet.Tables(0).Rows(0).Item("Value")
                        End If
                        Return strNumNo
                    End If
                End If
            End With
        Catch
            Throw
        Finally
        End Try
    End Function

    ''' <summary>
    ''' Reads the next value for strPurpose at the branch in StrBrId without calling SetNextValue.
    ''' An answer with no rows returns Nothing, and one with no table throws.
    ''' </summary>
    Private Function FnGetAutoNum(ByVal strUnqID As String, ByVal strPurpose As String)
        Dim dsAutoNum, dsAutoNumSet As New DataSet
        Try
            Dim strNumNo As String
            With objseq
                dsAutoNum = objTDll.FnXMLToDS(.GetNextValue(strUnqID, strPurpose, StrBrId), "")
                If dsAutoNum.Tables(0).Rows.Count > 0 Then
                    strNumNo = dsAutoNum.Tables(0).Rows(0).Item("Value")
                    Return strNumNo
                End If
            End With
        Catch
            Throw
        Finally
        End Try
    End Function

#End Region


#Region "Methods For Putting Add XML Value to DataSet"


    ''' <summary>
    ''' Adds approval and audit columns to the ITEMDET table of the given XML and returns it in
    ''' attribute format. NC, GC and A ask FnChkApprv whether this is the last approval; a "0" marks
    ''' the record approved by Auto at AccessdDt. Otherwise NC and GC leave it pending with
    ''' SENDTOEDIT Y, while A still sets APPROVE Y. It reads strUnqID and StrMnuId, so
    ''' FnAssgnEvToStr must have run first.
    ''' </summary>
    Private Function FnAssignAddsToDS(ByVal Purp As String, ByVal KeyFldID As String, ByVal SubID As String, ByVal strAddsXml As String, ByVal AccessdDt As String, ByVal AccessdBy As String, ByVal Oprtn As String) As String

        Dim DsAdd As New DataSet
        Dim StrChkNxtAppr() As String
        Dim StrAddXml As String
        Dim Intk As Integer
        Dim errstr As String
        Dim dt As New DataTable
        Try

            DsAdd = objTDll.FnXMLToDS(strAddsXml, "")


            If Oprtn = "NC" Or Oprtn = "GC" Then
                StrChkNxtAppr = objuna.FnChkApprv(strUnqID, StrMnuId)
                If StrChkNxtAppr(0) = "0" Then ' Last Approval
                    FnAssignToDS(DsAdd, "LSTAPPRVDBY", "Auto", "ITEMDET")
                    FnAssignToDS(DsAdd, "LSTAPPRVDDT", AccessdDt, "ITEMDET")
                    FnAssignToDS(DsAdd, "APPROVE", "Y", "ITEMDET")
                    FnAssignToDS(DsAdd, "REJECT", "N", "ITEMDET")
                    FnAssignToDS(DsAdd, "SENDTOEDIT", "N", "ITEMDET")
                Else
                    ' These empty values only add the columns, because FnAssignToDS writes no
                    ' value when ItmVal is empty.
                    FnAssignToDS(DsAdd, "LSTAPPRVDBY", "", "ITEMDET")
                    FnAssignToDS(DsAdd, "LSTAPPRVDDT", "", "ITEMDET")
                    FnAssignToDS(DsAdd, "APPROVE", "N", "ITEMDET")
                    FnAssignToDS(DsAdd, "REJECT", "", "ITEMDET")
                    FnAssignToDS(DsAdd, "SENDTOEDIT", "Y", "ITEMDET")
                End If
                FnAssignToDS(DsAdd, "PURPOSE", Purp, "ITEMDET")
                FnAssignToDS(DsAdd, "ID", KeyFldID, "ITEMDET")
                FnAssignToDS(DsAdd, "SUBID", SubID, "ITEMDET")
            ElseIf Oprtn = "MC" Then
                ' MC records only the modifying user and date, plus the creation fields set below
                ' for every tag.
                FnAssignToDS(DsAdd, "LSTMODBY", AccessdBy, "ITEMDET")
                FnAssignToDS(DsAdd, "LSTMODDT", AccessdDt, "ITEMDET")
            ElseIf Oprtn = "A" Then
                StrChkNxtAppr = objuna.FnChkApprv(strUnqID, StrMnuId)
                If StrChkNxtAppr(0) = "0" Then ' Last Approval
                    FnAssignToDS(DsAdd, "LSTAPPRVDBY", "Auto", "ITEMDET")
                    FnAssignToDS(DsAdd, "LSTAPPRVDDT", AccessdDt, "ITEMDET")
                    FnAssignToDS(DsAdd, "APPROVE", "Y", "ITEMDET")
                    FnAssignToDS(DsAdd, "REJECT", "N", "ITEMDET")
                    FnAssignToDS(DsAdd, "SENDTOEDIT", "N", "ITEMDET")
                Else
                    FnAssignToDS(DsAdd, "APPROVE", "Y", "ITEMDET")
                    FnAssignToDS(DsAdd, "REJECT", "N", "ITEMDET")
                    FnAssignToDS(DsAdd, "SENDTOEDIT", "N", "ITEMDET")
                End If
                FnAssignToDS(DsAdd, "PURPOSE", Purp, "ITEMDET")
                FnAssignToDS(DsAdd, "ID", KeyFldID, "ITEMDET")
                FnAssignToDS(DsAdd, "SUBID", SubID, "ITEMDET")
            End If

            FnAssignToDS(DsAdd, "CRTDBY", AccessdBy, "ITEMDET")
            FnAssignToDS(DsAdd, "CRTDDT", AccessdDt, "ITEMDET")

            StrAddXml = objTDll.FnXMLInAttrFrmt(DsAdd)

            Return StrAddXml

        Catch
            Throw

        End Try
    End Function

    ''' <summary>
    ''' TblNumber is used as a table name, such as ITEMDET. A missing column is added as String and,
    ''' unless ItmVal is empty, set in every row. An existing column is set only in the row indexed
    ''' by the class field inti.
    ''' </summary>
    Private Function FnAssignToDS(ByRef DSet As DataSet, ByVal ItmName As String, ByVal ItmVal As String, Optional ByVal TblNumber As String = "0")
        Dim intm As Integer
        Try

            If Not (DSet.Tables(TblNumber).Columns.Contains(ItmName)) Then

                DSet.Tables(TblNumber).Columns.Add(ItmName, System.Type.GetType("System.String"))

                For intm = 0 To DSet.Tables(TblNumber).Rows.Count - 1


                    If Not ItmVal = "" Then
                        DSet.Tables(TblNumber).Rows(intm).Item(ItmName) = ItmVal.ToString
                    End If

                Next

            Else

                If Not ItmVal = "" Then

                    DSet.Tables(TblNumber).Rows(inti).Item(ItmName) = ItmVal.ToString

                End If

            End If

        Catch ex As Exception
            Throw

        End Try

    End Function

    ''' <summary>
    ''' Adds the column to the first table and sets it in the first row. Adding a column that
    ''' already exists throws DuplicateNameException, and an empty table throws on Rows(0).
    ''' </summary>
    Private Function FnAssignToDSAdd(ByRef DSet As DataSet, ByVal ItmName As String, ByVal ItmVal As String)
        Try


            DSet.Tables(0).Columns.Add(ItmName, System.Type.GetType("System.String"))
            DSet.Tables(0).Rows(0).Item(ItmName) = ItmVal.ToString
        Catch ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Works like FnAssignToDS, except that the value goes into every row whether or not the column
    ''' already existed. The loop compares names with =, and the GoTo leaves it at the first match.
    ''' </summary>
    Private Function FnAssignToDSApp(ByRef DSet As DataSet, ByVal strItmName As String, ByVal strItmVal As String, Optional ByVal StrTblNum As String = "0")
        Dim intm As Integer
        Dim blnExists As Boolean = False
        Try


            For intm = 0 To DSet.Tables(StrTblNum).Columns.Count - 1


                If DSet.Tables(StrTblNum).Columns(intm).ColumnName = strItmName Then
                    blnExists = True
                    GoTo AddFldAndVal
                End If
            Next

AddFldAndVal:

            If blnExists = False Then

                DSet.Tables(StrTblNum).Columns.Add(strItmName, System.Type.GetType("System.String"))


            End If

            ' An empty strItmVal leaves existing cells unchanged, so such a call can only add the
            ' column.
            For intm = 0 To DSet.Tables(StrTblNum).Rows.Count - 1

                If Not strItmVal = "" Then
                    DSet.Tables(StrTblNum).Rows(intm).Item(strItmName) = strItmVal.ToString
                End If
            Next


        Catch
            Throw
        Finally

        End Try

    End Function


#End Region

End Class
End Namespace
