' Server-side logic for an indent screen. Each public entry point takes the screen's XML message
' and parses it into the shared DataSet dsRtn and the entity-variable collection ColnEntVar. It
' then works on the database through the data-access, unauthorized-queue and sequence components,
' and returns a string array with a status in slot 0 and, in slot 1, the rebuilt screen XML with
' any appended messages. FnAssgnEvToStr normally runs first and fills the fields later steps read,
' above all strUnqID, the key under which a connection is opened, committed or rolled back, and
' closed. The operation tag in strOPRTN picks the branch: FnFetchFrmDB loads (M, N, U, V) and
' FnSetToDB saves, modifies, approves or rejects (NC, GC, MC, A, R), while Fntask, FntaskMember
' and FnTaskGroup fill a TBLOMTASK table of per-control flags for the client. All state lives in
' instance fields, so values one call leaves, such as StrBrId or StrRet, are visible to the next
' call on the same object.
Imports WELNONO.INTACCTS.BL
Imports System.Xml
Imports WELNONOFRW.FRW
Imports WELNONOFRW.FRW.TTXMLMessage

Namespace OM_INTACCTS

Public Class OM_TRANIND
    ''' <summary>
    ''' Component instances are created with this object and live as long as it does. Several fields
    ''' hold separate instances of one type (three StrManip, two CBS_Config, two TTUnAuthorized, two
    ''' DAL_TRANIND, three clsWELNONOGEN), and each method uses the instance it names.
    ''' </summary>
    Private objBbkConfig As New WELNONOFRW.FRW.CBS_Config.CBS_Config
    Private objBL As New WELNONO.INTACCTS.BL.BL_CLEAREGPRO
    Private objdraft As New WELNONOFRW.FRW.TTDraft.DAL_Draft
    Private objDAL As New WELNONO.DAL_INTACCTS.DAL_TRANIND
    Private ObjWELNONO As New WELNONO.DAL_WELNONO.clsWELNONO
    Private objTDll As New WELNONOFRW.FRW.TTDeveloper.StrManip
    Private objTheDll As New WELNONOFRW.FRW.TTDeveloper.StrManip
    Private objWELNONOGEN As New WELNONO.WELNONOGEN.clsWELNONOGEN
    Private objXMLMsg As New WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage
    ''' <summary>
    ''' Connection and transaction manager. Everything it opens is looked up by the strUnqID string,
    ''' so create, begin, commit, rollback and close must all receive the same key within one
    ''' request.
    ''' </summary>
    Private objtxn As New TTDataAccess.FRW.TTDataAccess.DAComCon
    Private objsys As New WELNONO.DAL_WELNONO.clsWELNONO
    Private objseq As New WELNONOFRW.FRW.TTSeqCreator.DAComCon_SeqCreator
    Private objuna As New WELNONOFRW.FRW.TTUnAuthorized.TTUnAuthorized
    Private objBSGen As New WELNONO.WELNONOGEN.clsWELNONOGEN
    Private objadd As New WELNONO.DAL_INTACCTS.DAL_TRANIND
    Private objBSyGen As New WELNONO.WELNONOGEN.clsWELNONOGEN
    Private objUnAuth As New WELNONOFRW.FRW.TTUnAuthorized.TTUnAuthorized
    Private objBConfg As New WELNONOFRW.FRW.CBS_Config.CBS_Config
    Private objTTDepr As New WELNONOFRW.FRW.TTDeveloper.StrManip

#Region "Declarations"
    ''' <summary>
    ''' Entity variables of the incoming message, filled by FuncGetXMLString and read with
    ''' FnRtnEntColValue using keys such as "evUsrId" or "evOprtnTag"; they are handed back to
    ''' FuncSetXMLString so the reply carries them.
    ''' </summary>
    Private ColnEntVar() As Collection
    Private _ParentMnuId As String
    Private _ScrXmlSchema As String
    Private _ParentXML As String
    Private strScrChangXML As String
    Private _ScrXmlCaption As String
    Private _ParentScrId As String
    Private strCrtdBy As String
    Private StrMnuId As String
    Private strerrmsg1 As String
    Private SelectedItems As String
    Private StrChrgId As String
    Private strapprove As String
    Private strPKID As String
    Private StrBrId As String
    Private strSlNo As String
    Private strchecksum As String
    ''' <summary>
    ''' Commit flag read by the Finally block of FnSetToDB: "-1" at the start of each call, "0" only
    ''' when an exception is caught.
    ''' </summary>
    Private StrCommitFld As String
    Private stradd As String
    Private strCrtdDtTime As String
    Private strerrmsg As String
    Private strlang As String
    Private strTblName As String
    ''' <summary>
    ''' Operation tag from "evOprtnTag"; FnSetToDB branches on NC, GC, MC, A and R, and FnFetchFrmDB
    ''' on M, N, U and V.
    ''' </summary>
    Private strOPRTN As String
    ''' <summary>
    ''' Connection key. FnAssgnEvToStr builds it as user + menu + date-time with spaces removed, and
    ''' FnDeleteFrmDB builds its own without removing spaces.
    ''' </summary>
    Private strUnqID As String
    Private strScrMnVal As String
    Private strMsgID As String
    Private StrFldNm As String
    Private StrtblNm As String
    Private mode As String
    Private strconn As String
    Private strPrdId As String
    Private StrDispFld As String
    Private strSellerCode As String
    Private StrMsgParam As String
    Private strscreenxml As String
    Private StrOprBrId As String
    Private strtxnflag As String
    Private strScrID As String
    ''' <summary>
    ''' Hold the Boolean results of FuncCreateConnection and FuncBeginTransaction respectively.
    ''' </summary>
    Private tranmode1 As Boolean
    Private tranmode2 As Boolean
    Private XMLSchema As String
    ''' <summary>
    ''' Working DataSet for the screen. Each entry point refills it from its XML, and
    ''' FuncSetXMLString turns it back into the reply.
    ''' </summary>
    Private dsRtn As New DataSet
    Private dsBy As New DataSet
    Private ds As New DataSet
    Private DsSel As New DataSet
    Private dss As New DataSet
    Private dsdraft As New DataSet
    Private dsChrgTmp As New DataSet
    Private dsnew As New DataSet
    Private DsObj As New DataSet
    Private dsAddRef As New DataSet
    Private dsAdd As New DataSet
    Private dsDesc As New DataSet
    Private dssnew As New DataSet
    Private dssupd As New DataSet
    Private dsreturn As New DataSet
    Private DRW As DataRow
    Private dradd As DataRow
    ''' <summary>
    ''' Status array used by FnSetToDB, which declares no local of this name, so its slots keep
    ''' their values from one call to the next.
    ''' </summary>
    Private StrRet(2) As String
    Private StrUnRet(2) As String
    Private StrAddRet(2) As String
    Private StrRetLcl(2) As String
    Private strChargeID(2) As String
    Private Ret(2) As String
    Private RetDesc(2) As String
    ''' <summary>
    ''' Shared result slot for data-access calls; slot 0 holds the status and slot 1 an XML payload
    ''' or message text.
    ''' </summary>
    Private strLclRet(2) As String
    Private strAppRet(2) As String
    Private StrSelChkLstItems As String()
    ''' <summary>
    ''' Loop counter for the charge rows in FnCallFrmUIEvent; FnAssignToDS also reads it as the row
    ''' index when the column already exists.
    ''' </summary>
    Private inti As Integer
    Private IntVald As Integer
    Private strScrMVal As String
    Private stropbrid As String
    Private strScripCode As String
    Private strScripName As String
#End Region

#Region "Non Module Specific Functions"

#Region "FormLoadFN"


    Public Function FnInitPage(ByVal strXml As String, Optional ByVal AllowOverride As Boolean = False) As String()
        ' Builds the first screen reply: the shared fields are filled, the message is parsed into
        ' dsRtn, the operator's branch is copied into the control table, and "-1" is returned with
        ' the serialized screen.
        Try
            'Assign the Xml data to MsgString and extract Entity columns into EntCol Collection.
            ' Call Sub going to load all the data which are needed for displaying the Login Form.
            'Set the ReturnStr to string array and assign the Return Values with Error Status & error Message.
            Dim dsRef As New DataSet
            Dim StrRet(2) As String
            dsRef.DataSetName = "DETAIL"
            ' The first parse fills the shared fields and ColnEntVar into a throwaway DataSet; the
            ' next line parses again into dsRtn, which becomes the reply.
            FnAssgnEvToStr(strXml, ColnEntVar, dsRef)
            objXMLMsg.FuncGetXMLString(strXml, ColnEntVar, dsRtn, strerrmsg, _ScrXmlSchema)
            ' TBLCONTROL must have a row 0 with a Branch_Id column, otherwise the exception is
            ' rethrown to the caller.
            dsRtn.Tables("TBLCONTROL").Rows(0)("Branch_Id") = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evBrId")
            StrRet(0) = "-1"
            StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg)
            Return StrRet
        Catch ex As Exception
            Throw
        End Try
    End Function
#End Region

#Region "Properties"

    Public Property ParentScrId() As String
        Get
            Return _ParentScrId
        End Get
        Set(ByVal value As String)
            _ParentScrId = value
        End Set
    End Property

    ''' <summary>
    ''' FnSetToDB overwrites the backing field with "evScrId" from the message, so a value set here
    ''' lasts only until the next save.
    ''' </summary>
    Public Property ParentMnuId() As String
        Get
            Return _ParentMnuId
        End Get
        Set(ByVal value As String)
            _ParentMnuId = value
        End Set
    End Property

    Public Property ParentXML() As String
        Get
            Return _ParentXML
        End Get
        Set(ByVal value As String)
            _ParentXML = value
        End Set
    End Property

#End Region

#End Region

#Region "Module Specific Functions"


#Region "Core Logic Functions"

    Private Function FnAssgnEvToStr(ByVal strXML As String, ByRef Coln() As Collection, ByRef DS As DataSet)
        ' Reads the message into the shared ColnEntVar and the given DataSet, then caches
        ' connection string, menu, user, time, language, operation tag, branch and screen in
        ' fields for the calling method.
        Try
            objXMLMsg.FuncGetXMLString(strXML, ColnEntVar, DS, strerrmsg, _ScrXmlSchema)
            ' strconn is only read later by FuncCreateConnection, so this method must run before a
            ' connection is opened under strUnqID.
            strconn = objBbkConfig.GetCnStr
            StrMnuId = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evMnuId")
            strCrtdBy = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evUsrId")
            strCrtdDtTime = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evDateTime")
            strlang = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evUsrBrwLang")
            strOPRTN = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evOprtnTag")
            StrOprBrId = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evBrId")
            strScrID = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evScrId")
            ' Example: user "U1", menu "M5" and time "10 30" join to "U1M510 30"; the Replace
            ' below gives "U1M51030".
            strUnqID = strCrtdBy & StrMnuId & strCrtdDtTime
            strUnqID = Replace(strUnqID, " ", "")
        Catch ex As Exception
            Throw
        End Try
    End Function

    Public Function FnSetToDB(ByVal strXml As String, ByVal AllowOverride As String) As String()
        ' Saves the screen according to strOPRTN. NC/GC insert the indent, MC stores a
        ' modification, A approves and R rejects; each branch appends one message, commits or
        ' rolls back, and returns early. A tag matching none of them falls through to the end,
        ' where no status is set in this method.
        Try
            Dim strArrRCName(2) As String
            Dim dssupd As New DataSet
            Dim dsnew As New DataSet
            Dim dss As New DataSet
            Dim DsSel As New DataSet
            Dim strtxnmode As String = "0"
            Dim stradd As String
            Dim strScrMVal As String
            Dim strSlNo As String
            Dim strBusnsDt As String
            Dim strUsrId As String
            Dim strActionType As String
            Dim strMsgXml As String
            Dim strUnAuthRet As String

            'Error Handling
            ' Set the Connection string from BankConfig.xml through CBS_Config DLL
            ' Based on the Transaction Mode do the Processing
            ' If Transaction Mode is Set then value=Set, If Transaction Mode is Approve then value=A, If Transaction Mode is Reject value=R
            ' And dispose the DB Object Memory, Return Collection and Array List.
            ' To Maintain Audit trial Call Add Audit Trial function.
            ' Function Setting data in the Database
            ' 1. Based on the transaction Mode, Data will be inserted/Updated in the Database.
            ' 2. This funtion returns the Errorstatus,DBStatus,Error Message
            StrCommitFld = "-1"
            ' Shared fields, including strUnqID and strOPRTN, must be set before dsRtn is parsed
            ' and the connection opened.
            FnAssgnEvToStr(strXml, ColnEntVar, ds)
            objXMLMsg.FuncGetXMLString(strXml, ColnEntVar, dsRtn, strerrmsg, _ScrXmlSchema)
            ' Every branch needs TBLCONTROLDEF and CUS_tTranIndentMas with a row 0, and table 0
            ' must carry Indent_No; the indent number is used as the record key for the queue and
            ' data-access calls.
            strPKID = dsRtn.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID")
            strScrMnVal = dsRtn.Tables(0).Rows(0)("Indent_No")
            strSlNo = dsRtn.Tables("CUS_tTranIndentMas").Rows(0)("Indent_No")
            strTblName = dsRtn.Tables(0).TableName
            StrDispFld = dsRtn.Tables("CUS_tTranIndentMas").Rows(0)("Indent_No")
            stradd = dsRtn.Tables("CUS_tTranIndentMas").Rows(0)("Indent_No")
            ' The screen ID becomes the parent menu here; a non-empty value turns on the
            ' parent-level unauthorized steps in the NC/GC and MC branches.
            _ParentMnuId = objBSyGen.FnRtnEntColValue(ColnEntVar, "evScrId")
            strScrMVal = dsRtn.Tables(0).Rows(0)("Indent_No")
            strBusnsDt = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBusnsDt")
            strUsrId = objBSyGen.FnRtnEntColValue(ColnEntVar, "evUsrId")
            strCrtdBy = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evUsrId")
            ' The connection opened here is closed by the Finally block on every exit, including
            ' the early returns.
            tranmode1 = objtxn.FuncCreateConnection(strUnqID, strconn)
            ' Only NC and GC begin a transaction in this method. StrRet(0) is -1 on success with
            ' P006 and 0 on failure with E001.
            If strOPRTN = "NC" Or strOPRTN = "GC" Then
                tranmode2 = objtxn.FuncBeginTransaction(strUnqID, TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.ReadCommitted)
                ' The whole screen is serialized once and used both as the queued unauthorized
                ' payload and as the input to the insert.
                strMsgXml = objTDll.FnDSToXML(dsRtn)
                If _ParentMnuId <> "" Then
                    ' A record is queued under the parent menu only when the fetch returns status
                    ' "0"; any other status leaves the queue as it is.
                    Ret = objuna.FnFetchFrmUnAuth(strUnqID, _ParentMnuId, strScrMnVal, StrOprBrId)
                    If Ret(0) = "0" Then
                        Ret = objuna.FnInsertUnAuth(strUnqID, _ParentMnuId, strScrMnVal, StrOprBrId, StrDispFld, strUsrId, strBusnsDt, strMsgXml)
                    End If
                End If
                strActionType = "Y"
                ' For this insert, a "-1" status means success: P006 is appended and the
                ' transaction committed; anything else appends E001 and rolls back.
                strLclRet = objDAL.FunCRT_sInsTranIndent(strUnqID, strMsgXml, stradd)
                If strLclRet(0) = "-1" Then
                    StrRet(0) = "-1"
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P006", "Process", objTDll.FNReadResource("P006", strlang, "MSG"))
                    objtxn.FuncCommitTransaction(strUnqID)
                Else
                    StrRet(0) = "0"
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "E001", "Error", objTDll.FNReadResource("E001", strlang, "MSG"))
                    objtxn.FuncRollbackTransaction(strUnqID)
                End If
                StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg)
                Return StrRet
            End If

            ' Modification: pending records for this menu and indent are replaced with the new
            ' screen XML, then the modification is stored and its status decides commit or
            ' rollback.
            If strOPRTN = "MC" Then
                Dim strmodify As String
                Dim strMctXml As String

                strmodify = objTDll.FnDSToXML(dsRtn)
                strMctXml = objTDll.FnDSToXML(dsRtn)
                If _ParentMnuId <> "" Then
                    ' Existing pending records for this menu and indent are deleted before
                    ' re-inserting, so at most the fresh copy stays queued under StrMnuId from
                    ' this step.
                    strLclRet = objuna.FnDelUnAuthRecs(strUnqID, StrMnuId, strScrMnVal, strlang)
                    strLclRet = objUnAuth.FnFetchFrmUnAuth(strUnqID, _ParentMnuId, strScrMnVal, StrOprBrId)
                    ' When the parent fetch returns "0", the record is queued under the parent
                    ' menu and, if that insert returns "-1", again under the own menu; any other
                    ' fetch status queues only under the own menu.
                    If strLclRet(0) = "0" Then
                        strLclRet = objUnAuth.FnInsertUnAuth(strUnqID, _ParentMnuId, strScrMnVal, StrOprBrId, strScrMVal, strCrtdBy, strBusnsDt, strmodify)
                        If strLclRet(0) = "-1" Then
                            strLclRet = objUnAuth.FnInsertUnAuth(strUnqID, StrMnuId, strScrMnVal, StrOprBrId, strScrMVal, strCrtdBy, strBusnsDt, strmodify)
                            If strLclRet(0) <> "-1" Then
                                strUnAuthRet = "0"
                            End If
                        Else
                            strUnAuthRet = "0"
                        End If
                    Else
                        strLclRet = objUnAuth.FnInsertUnAuth(strUnqID, StrMnuId, strScrMnVal, StrOprBrId, strScrMVal, strCrtdBy, strBusnsDt, strmodify)
                        If strLclRet(0) <> "-1" Then
                            strUnAuthRet = "0"
                        End If
                    End If


                Else
                    ' With no parent menu the record is queued only under the own menu StrMnuId.
                    strLclRet = objUnAuth.FnInsertUnAuth(strUnqID, StrMnuId, strScrMnVal, StrOprBrId, strScrMVal, strCrtdBy, strBusnsDt, strmodify)
                    If strLclRet(0) <> "-1" Then
                        strUnAuthRet = "0"
                    End If


                End If
                ' A "-1" from the modification means success: P001 and commit; anything else gives
                ' E001 and rollback.
                strLclRet = objDAL.FuncINS_sIndentModify(strMctXml, stradd, strUnqID)
                If strLclRet(0) = "-1" Then
                    StrRet(0) = "-1"
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P001", "Process", objTDll.FNReadResource("P001", strlang, "MSG"))

                    objtxn.FuncCommitTransaction(strUnqID)
                Else

                    StrRet(0) = "0"
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "E001", "Error", objTDll.FNReadResource("E001", strlang, "MSG"))
                    objtxn.FuncRollbackTransaction(strUnqID)
                End If
                StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg)
                Return StrRet
            End If

            If strOPRTN = "A" Then
                Dim strmsgstring As String
                Dim strAppRet() As String
                Dim strMsgID As String
                strmsgstring = objTDll.FnDSToXML(dsRtn)
                ' This local instance hides the objUnAuth field for the rest of the branch.
                Dim objUnAuth As New WELNONOFRW.FRW.TTUnAuthorized.TTUnAuthorized
                Dim dsappr As New DataSet
                Dim objStrManip As New WELNONOFRW.FRW.TTDeveloper.StrManip

                ' Only status 1 runs ApproveIndent; statuses 2 to 5 then add their message before the return.
                strAppRet = objUnAuth.FnApprove(strUnqID, StrMnuId, strScrMnVal, StrOprBrId, strCrtdBy, strBusnsDt)
                If strAppRet(0) = "1" Then
                    ' Here, unlike the insert and modify calls, a "-1" from ApproveIndent is taken
                    ' as failure (E001, rollback); any other value clears the pending records,
                    ' reports P003 and commits.
                    strLclRet = objDAL.ApproveIndent(strUnqID, strScrMnVal, strmsgstring)
                    If strLclRet(0) = "-1" Then
                        StrRet(0) = "0"
                        strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "E001", "Error", objTDll.FNReadResource("E001", strlang, "MSG"))
                        objtxn.FuncRollbackTransaction(strUnqID)
                    Else
                        ' The pending records are deleted before the commit, so the delete is part
                        ' of the same committed work.
                        strLclRet = objUnAuth.FnDelUnAuthRecs(strUnqID, StrMnuId, strScrMnVal, strlang)
                        StrRet(0) = "-1"
                        strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P003", "Process", objTDll.FNReadResource("P003", strlang, "MSG"))
                        objtxn.FuncCommitTransaction(strUnqID)
                    End If

                ElseIf strAppRet(0) = "2" Then
                    strMsgID = "P014"
                ElseIf strAppRet(0) = "3" Then
                    strMsgID = "P007"
                ElseIf strAppRet(0) = "4" Then
                    strMsgID = "V040"
                ElseIf strAppRet(0) = "5" Then
                    strMsgID = "P008"
                End If
                ' For status 1 and for statuses outside 1 to 5, strMsgID stays Nothing, which VB
                ' compares equal to "", so no extra message is added and StrRet(0) keeps the value
                ' set above or from an earlier call.
                If strMsgID <> "" Then
                    StrRet(0) = "0"
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, strMsgID, "Process", objStrManip.FNReadResource(strMsgID, strlang, "MSG"))
                End If
                StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg)
                Return StrRet
            End If

            If strOPRTN = "R" Then
                Dim strdisam As String

                strdisam = objTDll.FnDSToXML(dsRtn)


                ' As with approval, a "-1" from FnRejectIndent is taken as failure (E001,
                ' rollback); any other value reports P004 and commits.
                strLclRet = objDAL.FnRejectIndent(strUnqID, strScrMnVal, strdisam)
                If strLclRet(0) = "-1" Then
                    StrRet(0) = "0"
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "E001", "Error", objTDll.FNReadResource("E001", strlang, "MSG"))
                    objtxn.FuncRollbackTransaction(strUnqID)
                Else
                    StrRet(0) = "-1"
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P004", "Process", objTDll.FNReadResource("P004", strlang, "MSG"))
                    objtxn.FuncCommitTransaction(strUnqID)
                End If

                StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg)
                Return StrRet
            End If

            ' Tags matching no branch only keep the serialized screen in strScrChangXML and return
            ' the reply, with StrRet(0) still holding its previous value.
            strScrChangXML = objTDll.FnDSToXML(dsRtn)
            StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg)
            Return StrRet
        Catch ex As Exception
            ' Marking the flag "0" sends the Finally block to rollback before the exception
            ' propagates.
            StrCommitFld = "0"
            Throw
        Finally
            ' StrCommitFld is set to -1 at the start of this method and only an exception changes
            ' it. So this block takes the commit branch on every exit path but an exception, after
            ' any commit or rollback already done inside a branch, and then closes the connection.
            If StrCommitFld = "-1" Then
                objtxn.FuncCommitTransaction(strUnqID)
            Else
                objtxn.FuncRollbackTransaction(strUnqID)
            End If
            objtxn.FuncCloseConnection(strUnqID)
        End Try
    End Function

    Public Function FnChkChildApproval(ByVal strUnqID As String, ByVal ds As DataSet, ByRef strLclRet() As String) As String()
        ' Gathers messages for a child approval step. It reads branch, product and account from
        ' the customer tables, takes an error text from strLclRet when its status is "0", and can
        ' merge a list of error rows into strerrmsg and strLclRet(1).
        Try
            Dim intcount As Integer
            Dim strBusnsDT As String
            Dim strchncod As String
            Dim StrMsgParam1 As String
            Dim StrRet(2) As String
            strBusnsDT = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evBusnsDt")
            ' ds must contain CUS_tCusMst and CUS_tShrAcctMst, each with a row 0; the shared
            ' StrBrId and strPrdId are overwritten here.
            StrBrId = ds.Tables("CUS_tCusMst").Rows(0).Item("BrID")
            strPrdId = ds.Tables("CUS_tShrAcctMst").Rows(0).Item("PrdID")
            strchncod = ds.Tables("CUS_tShrAcctMst").Rows(0).Item("AcctID")
            Dim intcnt As Integer
            If strLclRet(0) = "0" Then
                strerrmsg = strLclRet(1)
            End If
            Dim selds As New DataSet
            ' Each error row carries an ERRORNO resource key and a VALUE parameter. The resource
            ' text gets the parameter filled in and is appended as an ERROR message, and the
            ' running text is copied to strLclRet(1) after every row.
            If StrRet(0) = "0" Then
                selds = objTDll.FnXMLToDS(StrRet(1))
                intcount = selds.Tables(0).Rows.Count - 1
                For intcnt = 0 To intcount
                    strLclRet(0) = StrRet(0)
                    strerrmsg1 = objTDll.FNReadResource(selds.Tables(0).Rows(intcnt).Item("ERRORNO"), strlang, "MSG")
                    StrMsgParam1 = clsXMLMessage.FnAssgnMsgParam(selds.Tables(0).Rows(intcnt).Item("VALUE"), strerrmsg1)
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, selds.Tables(0).Rows(intcnt).Item("ERRORNO"), "ERROR", StrMsgParam1)
                    strLclRet(1) = strerrmsg
                Next
            End If
        Catch ex As Exception
            Throw
        End Try
    End Function


#Region "Fetch Function"

    'Fetch Function retrieving the data from Database and loading the controls in the screen based on the fetched data.
    ' 1. Initialise the Collection & Dataset.
    ' 2. Fetch the data from the database based on the key field.
    ' 3. If data retrieved from DB, set All Entity Column Data's to Dataset. 
    Public Function FnFetchFrmDB(ByVal strXml As String, ByVal AllowOverride As Boolean) As String()
        ' Loads the screen for the operation in strOPRTN. M checks that the indent may be modified
        ' and loads it; N assigns a new indent number; U replaces dsRtn with the queued copy; V
        ' checks the ID and loads it; any other tag reports P019. M returns from inside its
        ' branch; the other tags reach the common reply below.
        Try
            Dim strds As String
            Dim StrRet(2) As String
            Dim strelmt As String
            Dim strtxnflag As String
            Dim strValidation As String
            Dim Ret() As String
            FnAssgnEvToStr(strXml, ColnEntVar, ds)

            objXMLMsg.FuncGetXMLString(strXml, ColnEntVar, dsRtn, strerrmsg, _ScrXmlSchema)
            strPKID = dsRtn.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID")
            strScrMnVal = dsRtn.Tables(0).Rows(0)("Indent_No")
            strds = dsRtn.Tables("CUS_tTranIndentMas").Rows(0)("Indent_No")
            strTblName = dsRtn.Tables(0).TableName
            strSlNo = dsRtn.Tables("CUS_tTranIndentMas").Rows(0)("Indent_No")
            StrDispFld = dsRtn.Tables("CUS_tTranIndentMas").Rows(0)("Indent_No")
            ' Only a connection is opened for reading; no transaction is begun, and the Finally
            ' block closes it.
            tranmode1 = objtxn.FuncCreateConnection(strUnqID, strconn)
            If strOPRTN = "M" Then
                objBL.ScrXmlSchema = _ScrXmlSchema
                ' The indent is loaded only when this check returns "-1"; any other value returns
                ' status "0" with message V194.
                strtxnflag = objDAL.FnWhterFrModIndent(strUnqID, strSlNo)
                If strtxnflag = "-1" Then
                    ' The returned XML holds the header in table 0 and the item lines in table 1.
                    strLclRet = objDAL.FuncHO_sTranIndentView(strUnqID, strSlNo, AllowOverride)
                    If strLclRet(0) = "-1" Then
                        Dim dsApprv, dsFinl, dsCancl As New DataSet
                        dsApprv = objTDll.FnXMLToDS(strLclRet(1))
                        Dim dstemp1 As DataTable
                        Dim drOut As DataRow
                        dstemp1 = New DataTable("TBLCONTROL")
                        dstemp1 = New DataTable
                        ' A one-row table holding the item-grid XML in IndentDet_GrdXml is built
                        ' and later added to dsRtn as an extra table.
                        dstemp1.Columns.Add("IndentDet_GrdXml", System.Type.GetType("System.String"))
                        drOut = dstemp1.NewRow()
                        dstemp1.Rows.Add(drOut)
                        Dim dtsem1 As DataTable
                        Dim ds2 As DataSet
                        dtsem1 = New DataTable
                        ' A copy is taken because a DataTable can belong to only one DataSet, and
                        ' the item table still belongs to dsApprv.
                        dtsem1 = dsApprv.Tables(1).Copy()
                        ds2 = New DataSet
                        ds2.Tables.Add(dtsem1)
                        ' Naming the table ITEMDET and the DataSet NewDataSet fixes the element
                        ' names that appear in the grid XML.
                        ds2.Tables(0).TableName = "ITEMDET"
                        ds2.DataSetName = "NewDataSet"
                        dstemp1.Rows(0)("IndentDet_GrdXml") = objTDll.FnXMLInAttrFrmt(ds2)
                        ' TBLCONTROL must already have an IndentDet_GrdXml column, or this
                        ' assignment throws.
                        dsRtn.Tables("TBLCONTROL").Rows(0)("IndentDet_GrdXml") = objTDll.FnXMLInAttrFrmt(ds2)
                        dsRtn.Tables.Add(dstemp1)
                        Dim DRDemo As DataRow
                        DRDemo = dsRtn.Tables("TBLCONTROL").Rows(0)
                        ' Indent number, date and branch are taken from the loaded header so the
                        ' screen shows the stored values.
                        dsRtn.Tables("CUS_tTranIndentMas").Rows(0)("Indent_No") = dsApprv.Tables(0).Rows(0)("Indent_No")
                        dsRtn.Tables("CUS_tTranIndentMas").Rows(0)("Indent_Date") = dsApprv.Tables(0).Rows(0)("Indent_Date")
                        dsRtn.Tables("TBLCONTROL").Rows(0)("Branch_Id") = dsApprv.Tables(0).Rows(0)("Branch_Id")
                        StrRet(0) = "-1"
                        DRDemo = Nothing
                    End If
                    ' When the load returns "0", V017 is appended and the method returns status
                    ' "1", a value no other branch uses; any other load status returns "-1".
                    If strLclRet(0) = "0" Then

                        strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "V017", "VALIDATION", objTDll.FNReadResource("V017", strlang, "MSG"))
                        strLclRet(0) = "1"
                        strLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg)
                        Return strLclRet

                    Else
                        strLclRet(0) = "-1"
                        strLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg)
                        Return strLclRet

                    End If
                Else
                    ' The message is appended under id V194, and its text is read from resource
                    ' V194 in the user's language.
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "V194", "VALIDATION", objTTDepr.FNReadResource("V194", strlang, "MSG"))
                    StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg)
                    StrRet(0) = "0"
                    Return StrRet
                End If
            ElseIf strOPRTN = "N" Then
                objBL.ScrXmlSchema = _ScrXmlSchema
                ' The number comes from sequence purpose "INOTRAI" under the shared StrBrId, which
                ' FnAssgnEvToStr does not set, so it holds whatever an earlier call on this object
                ' left.
                dsRtn.Tables("CUS_tTranIndentMas").Rows(0)("Indent_No") = FnGetAutoNum(strUnqID, "INOTRAI")
                StrRet(0) = "-1"
            ElseIf strOPRTN = "U" Then
                strelmt = dsRtn.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID")
                ' The pending record is fetched by the HDU_PK_ID key; on "-1" its XML is a table
                ' whose first cell holds the saved screen XML.
                Ret = objUnAuth.FnGETUnAuth(strUnqID, strelmt)
                If Ret(0) = "-1" Then

                    dsRtn = objTTDepr.FnXMLToDS(Ret(1))
                    ' The second parse unwraps that inner XML, so dsRtn is replaced by the screen
                    ' exactly as it was queued.
                    dsRtn = objTTDepr.FnXMLToDS(dsRtn.Tables(0).Rows(0)(0))
                    StrRet(0) = "-1"
                Else
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "V017", "PROCESS", objTTDepr.FNReadResource("V017", strlang, "MSG"))
                    StrRet(0) = "0"
                End If
            ElseIf strOPRTN = "V" Then
                Dim dsScrid As New DataSet
                Dim dsScrId1 As New DataSet
                Dim dsScrId2 As New DataSet
                Dim dsScrId3 As New DataSet
                Dim dsScrId4 As New DataSet
                ' "0" from the ID check only marks strLclRet(0); "-1" loads the indent the same
                ' way as the M branch and sets status "-1".
                strValidation = objDAL.FnIDCheckIndent(strUnqID, strScrMnVal)
                If strValidation = "0" Then
                    strLclRet(0) = "0"
                End If
                If strValidation = "-1" Then
                    strLclRet = objDAL.FuncHO_sTranIndentView(strUnqID, strSlNo, AllowOverride)
                    If strLclRet(0) = "-1" Then
                        Dim dsApprv, dsFinl, dsCancl As New DataSet
                        dsApprv = objTDll.FnXMLToDS(strLclRet(1))

                        Dim dstemp1 As DataTable
                        Dim drOut As DataRow
                        dstemp1 = New DataTable("TBLCONTROL")
                        dstemp1 = New DataTable
                        dstemp1.Columns.Add("IndentDet_GrdXml", System.Type.GetType("System.String"))
                        drOut = dstemp1.NewRow()
                        dstemp1.Rows.Add(drOut)
                        Dim dtsem1 As DataTable
                        Dim ds2 As DataSet
                        dtsem1 = New DataTable
                        dtsem1 = dsApprv.Tables(1).Copy()
                        ds2 = New DataSet
                        ds2.Tables.Add(dtsem1)
                        ds2.Tables(0).TableName = "ITEMDET"
                        ds2.DataSetName = "NewDataSet"
                        dstemp1.Rows(0)("IndentDet_GrdXml") = objTDll.FnXMLInAttrFrmt(ds2)
                        dsRtn.Tables("TBLCONTROL").Rows(0)("IndentDet_GrdXml") = objTDll.FnXMLInAttrFrmt(ds2)
                        dsRtn.Tables.Add(dstemp1)

                        Dim DRDemo As DataRow
                        DRDemo = dsRtn.Tables("TBLCONTROL").Rows(0)
                        dsRtn.Tables("CUS_tTranIndentMas").Rows(0)("Indent_No") = dsApprv.Tables(0).Rows(0)("Indent_No")
                        dsRtn.Tables("CUS_tTranIndentMas").Rows(0)("Indent_Date") = dsApprv.Tables(0).Rows(0)("Indent_Date")
                        dsRtn.Tables("TBLCONTROL").Rows(0)("Branch_Id") = dsApprv.Tables(0).Rows(0)("Branch_Id")
                        StrRet(0) = "-1"
                        DRDemo = Nothing


                    End If
                End If
            Else
                StrRet(0) = "0"
                strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P019", "PROCESS", objTDll.FNReadResource("P019", strlang, "MSG"))

            End If


            ' The task name is changed before serialization so the reply tells the client to load
            ' its checklist controls.
            objWELNONOGEN.FnChngEntColValues(ColnEntVar, "evTaskName", "ChkLstBoxLoad")


            StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg)
            Return StrRet
        Catch ex As Exception
            Throw
        Finally
            objtxn.FuncCloseConnection(strUnqID)
        End Try
    End Function
#End Region

    Public Function FnDeleteFrmDB(ByVal strXml As String, Optional ByVal AllowOverride As Boolean = False) As String()
        ' Deletes an indent. It reads the entity variables itself instead of calling
        ' FnAssgnEvToStr, so its connection key keeps any spaces: "U1", "M5" and "10 30" give
        ' "U1M510 30".
        Try
            Dim strScrMnVal As String
            Dim StrRet(2) As String
            Dim strUsrID As String
            Dim strLogDt As String
            Dim strDate As String
            Dim strDelTblNm As String
            Dim strStage As String
            objXMLMsg.FuncGetXMLString(strXml, ColnEntVar, dsRtn, strerrmsg, _ScrXmlSchema)
            strScrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evScrId")
            strUsrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evUsrId")
            strOPRTN = objBSyGen.FnRtnEntColValue(ColnEntVar, "evOprtnTag")
            StrMnuId = objBSyGen.FnRtnEntColValue(ColnEntVar, "evMnuId")
            strLogDt = objBSyGen.FnRtnEntColValue(ColnEntVar, "evLogDt")
            strDate = objBSyGen.FnRtnEntColValue(ColnEntVar, "evDateTime")
            StrOprBrId = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBrID")
            strlang = objBSyGen.FnRtnEntColValue(ColnEntVar, "evUsrBrwLang")
            StrBrId = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBrId")
            strUnqID = strUsrID & StrMnuId & strDate
            ' The connection string comes from the second CBS_Config instance, not from strconn as
            ' left by FnAssgnEvToStr.
            strconn = objBConfg.GetCnStr
            objtxn.FuncCreateConnection(strUnqID, strconn)
            strDelTblNm = "INT_tAcctMst"
            strScrMnVal = dsRtn.Tables(0).Rows(0)("Indent_No")
            ' A "-1" from the delete is taken as failure (E001, rollback); any other value also
            ' clears the pending records, reports P002 and commits.
            strLclRet = objDAL.FnDeleteIndent(strUnqID, strScrMnVal, strStage)
            If strLclRet(0) = "-1" Then
                StrRet(0) = "0"
                strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "E001", "Error", objTDll.FNReadResource("E001", strlang, "MSG"))
                objtxn.FuncRollbackTransaction(strUnqID)
            Else
                strLclRet = objuna.FnDelUnAuthRecs(strUnqID, StrMnuId, strScrMnVal, strlang)
                StrRet(0) = "-1"
                strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P002", "Process", objTDll.FNReadResource("P002", strlang, "MSG"))
                objtxn.FuncCommitTransaction(strUnqID)

            End If
            StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg)
            Return StrRet
        Catch ex As Exception
            Throw
        Finally
            objtxn.FuncCloseConnection(strUnqID)
        End Try
    End Function

#End Region
    ''''''''''''''''''''''''''''''''''''''''''''''''''''''''NOTINUSE Functions''''''''''''

    Private Function FnAssignDescrFlds(ByVal ds As DataSet)
        Dim StrRet() As String
        Dim dsTmp As New DataSet
        Try
            If StrRet(0) = "-1" Then
                dsTmp = objTheDll.FnXMLToDS(StrRet(1), "")
                If Not ds.Tables("FAM_tMasterCreation").Columns.Contains("DBrID") Then
                    ds.Tables("FAM_tMasterCreation").Columns.Add("DBrID")
                    ds.Tables("FAM_tMasterCreation").Columns.Add("DSellerCode")
                End If
                ds.Tables("LON_tInstEnt").Rows(0)("DBrID") = dsTmp.Tables(0).Rows(0)("BrName")
                ds.Tables("LON_tInstEnt").Rows(0)("DSellerCode") = dsTmp.Tables(0).Rows(0)("SellerCode")
            End If
        Catch ex As Exception
            Throw
        End Try
    End Function

    Public Function FnRtnListItem(ByVal strPurpose As String, ByVal strxml As String) As String
        ' Returns list items for strPurpose as XML. For "LCharge" the product ID from
        ' CUS_tShrAcctMst is passed as @P_PrdID, and every other purpose is passed with no
        ' parameters.
        Dim colFld As New Collection
        Dim ColValue1 As New Collection


        Try
            Dim dtl As New DataSet
            FnAssgnEvToStr(strxml, ColnEntVar, ds)
            objtxn.FuncCreateConnection(strUnqID, strconn)
            If strPurpose = "LCharge" Then
                ' A null PrdID or an empty table gives "Manual"; if the column is missing,
                ' strPrdId keeps the value left by an earlier call.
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
                colFld.Add("@P_PrdID")
                ColValue1.Add(strPrdId)
            End If
            ' The component is initialised before the lookup, which runs under the connection key
            ' opened just above.
            ObjWELNONO.FuncInitComp()
            DsObj = ObjWELNONO.FnRtnListItem(strUnqID, strPurpose, ColValue1, colFld)
            Return objTDll.FnDSToXML(DsObj)
        Catch ex As Exception
            Throw
        Finally
            objtxn.FuncCloseConnection(strUnqID)
        End Try
    End Function

#End Region

#Region "CallsFromUIEvent"

    Public Function FnCallFrmUIEvent(ByVal xmlstr As String, ByVal ctrlname As String, ByVal Eventname As String, Optional ByVal AllowOverride As Boolean = False)
        ' Reacts to a change on TXTConstCode, CBOCustomerType or TXTPrdID by refreshing hidden
        ' values, the control-flag table and validation messages. It returns strLclRet with status
        ' "-1", or "0" when a lookup result is missing, and the screen XML in slot 1.
        Try
            Dim StrRet(2) As String
            Dim dsTmp As New DataSet
            Dim dsTmp1 As DataSet
            ' The status starts at "-1", so the control branches below take their success path
            ' unless a validation sets "0".
            strLclRet(0) = "-1"
            FnAssgnEvToStr(xmlstr, ColnEntVar, ds)
            objXMLMsg.FuncGetXMLString(xmlstr, ColnEntVar, dsRtn, strerrmsg, _ScrXmlSchema)
            ' dsRtn must contain CUS_tCusMst and CUS_tShrAcctMst with a row 0; the shared StrBrId
            ' and strPrdId are replaced.
            StrBrId = dsRtn.Tables("CUS_tCusMst").Rows(0).Item("BrID")
            strPrdId = dsRtn.Tables("CUS_tShrAcctMst").Rows(0).Item("PrdID")
            Dim strconstcode As Object
            Dim strclidtype As String

            strconstcode = dsRtn.Tables("CUS_tCusMst").Rows(0).Item("ConstCode")
            tranmode1 = objtxn.FuncCreateConnection(strUnqID, strconn)
            ' Only a non-empty constitution code on the TXTConstCode control runs this branch.
            If strconstcode <> "" And ctrlname = "TXTConstCode" Then
                If strLclRet(0) = "-1" Then

                    ' The lookup result is read from strLclRet(1) as XML whose first row carries
                    ' ConstType.
                    dsTmp = objTDll.FnXMLToDS(strLclRet(1))

                    ' "Individual" maps to "I" and every other type to "O"; the letter picks the
                    ' show or hide group in Fntask.
                    If dsTmp.Tables(0).Rows(0).Item("ConstType") = "Individual" Then
                        strclidtype = "I"
                    Else
                        strclidtype = "O"
                    End If

                    ' The type is kept in ConstypeHdn so the product branch below can re-derive
                    ' the letter without a new lookup.
                    dsRtn.Tables("TBLCONTROL").Rows(0)("ConstypeHdn") = dsTmp.Tables(0).Rows(0)("ConstType")
                    ' FntaskMember rebuilds TBLOMTASK before Fntask adds to it; for any other
                    ' customer type the table is not rebuilt and Fntask appends to the existing
                    ' one.
                    If dsRtn.Tables("CUS_tCusMst").Rows(0)("CustomerType") = "Member" Then
                        FntaskMember(dsRtn, "Mem")
                    ElseIf dsRtn.Tables("CUS_tCusMst").Rows(0)("CustomerType") = "Non Member" Then
                        FntaskMember(dsRtn, "NonMem")
                    End If
                    Fntask(dsRtn, , strclidtype)
                Else
                    Dim strMsgParam1 As String
                    StrtblNm = "CUS_tCusMst"
                    StrFldNm = "ConstCode"
                    ' The field caption from the screen caption XML is inserted into the V002
                    ' text, so the message names the control that failed.
                    StrMsgParam = clsXMLMessage.FnReadCaption(_ScrXmlCaption, StrtblNm, StrFldNm)
                    strerrmsg1 = objTDll.FNReadResource("V002", strlang, "MSG")
                    strMsgParam1 = clsXMLMessage.FnAssgnMsgParam(StrMsgParam, strerrmsg1)
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "V002", "VALIDATION", strMsgParam1)
                    strLclRet(1) = strerrmsg
                    strLclRet(0) = "0"
                End If
            End If
            ' A customer-type change always applies the individual layout ("I") to the member
            ' detail controls.
            If ctrlname = "CBOCustomerType" Then
                If dsRtn.Tables("CUS_tCusMst").Rows(0)("CustomerType") = "Member" Then
                    FntaskMember(dsRtn, "Mem")
                ElseIf dsRtn.Tables("CUS_tCusMst").Rows(0)("CustomerType") = "Non Member" Then
                    FntaskMember(dsRtn, "NonMem")
                End If
                Fntask(dsRtn, , "I")
            End If
            ' Only a non-empty product ID on the TXTPrdID control runs this branch.
            If strPrdId <> "" And ctrlname = "TXTPrdID" Then
                If strLclRet(0) = "-1" Then
                    dsTmp1 = New DataSet
                    If dsTmp1.Tables.Count > 0 Then
                        dsRtn.Tables("CUS_tShrAcctMst").Rows(0)("WhetherRepatriate") = dsTmp1.Tables(0).Rows(0)("HasRepatriate")
                        dsRtn.Tables("TBLCONTROL").Rows(0)("ShrType") = dsTmp1.Tables(0).Rows(0)("PrdShrtDesc")
                        If dsRtn.Tables("TBLCONTROL").Rows(0)("ConstypeHdn") = "Individual" Then
                            strclidtype = "I"
                        Else
                            strclidtype = "O"
                        End If
                        If dsRtn.Tables("CUS_tCusMst").Rows(0)("CustomerType") = "Member" Then
                            FntaskMember(dsRtn, "Mem")
                        ElseIf dsRtn.Tables("CUS_tCusMst").Rows(0)("CustomerType") = "Non Member" Then
                            FntaskMember(dsRtn, "NonMem")
                        End If
                        Fntask(dsRtn, , strclidtype)
                    End If
                    ' Charge IDs are appended to the existing ChargeId with "|" between them and
                    ' none after the last: rows A, B, C on an empty value give "A|B|C".
                    If strChargeID(0) = -1 Then
                        dsChrgTmp = objTDll.FnXMLToDS(strChargeID(1))
                        For inti = 0 To dsChrgTmp.Tables(0).Rows.Count - 1
                            If dsChrgTmp.Tables(0).Rows.Count - 1 = inti Or dsChrgTmp.Tables(0).Rows.Count = 1 Then
                                dsRtn.Tables("CUS_tAcctCharges").Rows(0)("ChargeId") += dsChrgTmp.Tables(0).Rows(inti).Item("ChargeID")
                            Else
                                dsRtn.Tables("CUS_tAcctCharges").Rows(0)("ChargeId") += dsChrgTmp.Tables(0).Rows(inti).Item("ChargeID") + "|"
                            End If
                        Next
                    End If
                    strLclRet(0) = "-1"
                Else
                    Dim strMsgParam2 As String
                    StrtblNm = "CUS_tShrAcctMst"
                    StrFldNm = "PrdID"
                    StrMsgParam = clsXMLMessage.FnReadCaption(_ScrXmlCaption, StrtblNm, StrFldNm)
                    strerrmsg1 = objTDll.FNReadResource("V002", strlang, "MSG")
                    strMsgParam2 = clsXMLMessage.FnAssgnMsgParam(StrMsgParam, strerrmsg1)
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "V002", "VALIDATION", strMsgParam2)
                    strLclRet(1) = strerrmsg
                    strLclRet(0) = "0"
                End If

            End If
            ' Whatever happened above, the serialized screen replaces slot 1, and any validation
            ' text is now inside the XML messages.
            strLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg)
            Return strLclRet
        Catch ex As Exception
            Throw
        Finally
            objtxn.FuncCloseConnection(strUnqID)
        End Try

    End Function

    Public Function Fntask(ByVal ds As DataSet, Optional ByVal strmode As String = "", Optional ByVal strCons As String = "I") As DataSet
        ' Writes flag rows for the member detail controls (education, occupation, employer,
        ' family, title and the dependents grid). "U" and "H" count as read-only and "AM" first
        ' adds the constitution and product controls as enabled, visible and read-only. The
        ' DataSet is changed in place; nothing is returned.
        Try
            Dim strOprn As String

            Dim blnAddRow As Boolean = False
            If strmode = "U" Then
                strmode = "ReadOnly"
            End If
            If strmode = "H" Then
                strmode = "ReadOnly"
            End If

            ' "AM" is not a read-only mode, so after these two rows it also takes the editable
            ' branch below.
            If strmode = "AM" Then
                FnTaskGroup(ds, "TXTConstCode", "y"c, "y"c, "y"c, "n"c, "n"c, , True)
                FnTaskGroup(ds, "TXTPrdID", "y"c, "y"c, "y"c, "n"c, "n"c, , True)

            End If

            ' Flag order in each call is enable, visible, read-only, row-hide, clear. Editable
            ' with "I" shows and enables the controls; editable otherwise hides their rows;
            ' read-only with "I" shows them as read-only; read-only otherwise hides them
            ' read-only.
            If (strmode <> "ReadOnly") Then
                If strCons = "I" Then

                    FnTaskGroup(ds, "CBOEducation", "y"c, "y"c, "n"c, "n"c, "n"c, , True)
                    FnTaskGroup(ds, "CBOOccupation", "y"c, "y"c, "n"c, "n"c, "n"c, , True)
                    FnTaskGroup(ds, "CBOProffession", "y"c, "y"c, "n"c, "n"c, "n"c, , True)
                    FnTaskGroup(ds, "CBOEmployedIn", "y"c, "y"c, "n"c, "n"c, "n"c, , True)
                    FnTaskGroup(ds, "CBOGrade", "y"c, "y"c, "n"c, "n"c, "n"c, , True)
                    FnTaskGroup(ds, "TXTEmployersName", "y"c, "y"c, "n"c, "n"c, "n"c, , True)
                    FnTaskGroup(ds, "CBOHeadofthefamily", "y"c, "y"c, "n"c, "n"c, "n"c, , True)
                    FnTaskGroup(ds, "CBOMaritalStatus", "y"c, "y"c, "n"c, "n"c, "n"c, , True)
                    FnTaskGroup(ds, "CBOSurType", "y"c, "y"c, "n"c, "n"c, "n"c, , True)
                    FnTaskGroup(ds, "TXTMemFatHusLName", "y"c, "y"c, "n"c, "n"c, "n"c, , True)
                    FnTaskGroup(ds, "CBOTitle", "y"c, "y"c, "n"c, "n"c, "n"c, , True)
                    FnTaskGroup(ds, "TXTInitial_CUS_tDependentDetl", "y"c, "y"c, "n"c, "n"c, "n"c, , True)
                    FnTaskGroup(ds, "TXTDepndLName", "y"c, "y"c, "n"c, "n"c, "n"c, , True)
                    FnTaskGroup(ds, "CBODepndReln", "y"c, "y"c, "n"c, "n"c, "n"c, , True)
                    FnTaskGroup(ds, "TTDDepndDOB_TEXT", "y"c, "y"c, "n"c, "n"c, "n"c, , True)
                    FnTaskGroup(ds, "DivGRDDetail", "y"c, "y"c, "n"c, "n"c, "n"c, , True)
                    FnTaskGroup(ds, "btnAddToGRDDetail", "y"c, "y"c, "n"c, "n"c, "n"c, , True)
                Else

                    FnTaskGroup(ds, "CBOEducation", "n"c, "n"c, "n"c, "y"c, "n"c, , True)
                    FnTaskGroup(ds, "CBOOccupation", "n"c, "n"c, "n"c, "y"c, "n"c, , True)
                    FnTaskGroup(ds, "CBOProffession", "n"c, "n"c, "n"c, "y"c, "n"c, , True)
                    FnTaskGroup(ds, "CBOEmployedIn", "n"c, "n"c, "n"c, "y"c, "n"c, , True)
                    FnTaskGroup(ds, "CBOGrade", "n"c, "n"c, "n"c, "y"c, "n"c, , True)
                    FnTaskGroup(ds, "TXTEmployersName", "n"c, "n"c, "n"c, "y"c, "n"c, , True)
                    FnTaskGroup(ds, "CBOHeadofthefamily", "n"c, "n"c, "n"c, "y"c, "n"c, , True)
                    FnTaskGroup(ds, "CBOMaritalStatus", "n"c, "n"c, "n"c, "y"c, "n"c, , True)
                    FnTaskGroup(ds, "CBOSurType", "n"c, "n"c, "n"c, "y"c, "n"c, , True)
                    FnTaskGroup(ds, "TXTMemFatHusLName", "n"c, "n"c, "n"c, "y"c, "n"c, , True)
                    FnTaskGroup(ds, "CBOTitle", "n"c, "n"c, "n"c, "y"c, "n"c, , True)
                    FnTaskGroup(ds, "TXTInitial_CUS_tDependentDetl", "n"c, "n"c, "n"c, "y"c, "n"c, , True)
                    FnTaskGroup(ds, "TXTDepndLName", "n"c, "n"c, "n"c, "y"c, "n"c, , True)
                    FnTaskGroup(ds, "CBODepndReln", "n"c, "n"c, "n"c, "y"c, "n"c, , True)
                    FnTaskGroup(ds, "TTDDepndDOB_TEXT", "n"c, "n"c, "n"c, "y"c, "n"c, , True)
                    FnTaskGroup(ds, "DivGRDDetail", "n"c, "n"c, "n"c, "y"c, "n"c, , True)
                    FnTaskGroup(ds, "btnAddToGRDDetail", "n"c, "n"c, "n"c, "y"c, "n"c, , True)

                End If
            Else
                If strCons = "I" Then
                    FnTaskGroup(ds, "CBOEducation", "n"c, "y"c, "y"c, "n"c, "n"c, , True)
                    FnTaskGroup(ds, "CBOOccupation", "n"c, "y"c, "y"c, "n"c, "n"c, , True)
                    FnTaskGroup(ds, "CBOProffession", "n"c, "y"c, "y"c, "n"c, "n"c, , True)
                    FnTaskGroup(ds, "CBOEmployedIn", "n"c, "y"c, "y"c, "n"c, "n"c, , True)
                    FnTaskGroup(ds, "CBOGrade", "n"c, "y"c, "y"c, "n"c, "n"c, , True)
                    FnTaskGroup(ds, "TXTEmployersName", "n"c, "y"c, "y"c, "n"c, "n"c, , True)
                    FnTaskGroup(ds, "CBOHeadofthefamily", "n"c, "y"c, "y"c, "n"c, "n"c, , True)
                    FnTaskGroup(ds, "CBOMaritalStatus", "n"c, "y"c, "y"c, "n"c, "n"c, , True)
                    FnTaskGroup(ds, "CBOSurType", "n"c, "y"c, "y"c, "n"c, "n"c, , True)
                    FnTaskGroup(ds, "TXTMemFatHusLName", "n"c, "y"c, "y"c, "n"c, "n"c, , True)
                    FnTaskGroup(ds, "CBOTitle", "n"c, "y"c, "y"c, "n"c, "n"c, , True)
                    FnTaskGroup(ds, "TXTInitial_CUS_tDependentDetl", "n"c, "y"c, "y"c, "n"c, "n"c, , True)
                    FnTaskGroup(ds, "TXTDepndLName", "n"c, "y"c, "y"c, "n"c, "n"c, , True)
                    FnTaskGroup(ds, "CBODepndReln", "n"c, "y"c, "y"c, "n"c, "n"c, , True)
                    FnTaskGroup(ds, "TTDDepndDOB_TEXT", "n"c, "y"c, "y"c, "n"c, "n"c, , True)
                    FnTaskGroup(ds, "DivGRDDetail", "n"c, "y"c, "y"c, "n"c, "n"c, , True)
                    FnTaskGroup(ds, "btnAddToGRDDetail", "n"c, "y"c, "y"c, "n"c, "n"c, , True)
                Else
                    FnTaskGroup(ds, "CBOEducation", "n"c, "n"c, "y"c, "y"c, "n"c, , True)
                    FnTaskGroup(ds, "CBOOccupation", "n"c, "n"c, "y"c, "y"c, "n"c, , True)
                    FnTaskGroup(ds, "CBOProffession", "n"c, "n"c, "y"c, "y"c, "n"c, , True)
                    FnTaskGroup(ds, "CBOEmployedIn", "n"c, "n"c, "y"c, "y"c, "n"c, , True)
                    FnTaskGroup(ds, "CBOGrade", "n"c, "n"c, "y"c, "y"c, "n"c, , True)
                    FnTaskGroup(ds, "TXTEmployersName", "n"c, "n"c, "y"c, "y"c, "n"c, , True)
                    FnTaskGroup(ds, "CBOHeadofthefamily", "n"c, "n"c, "y"c, "y"c, "n"c, , True)
                    FnTaskGroup(ds, "CBOMaritalStatus", "n"c, "n"c, "y"c, "y"c, "n"c, , True)
                    FnTaskGroup(ds, "CBOSurType", "n"c, "n"c, "y"c, "y"c, "n"c, , True)
                    FnTaskGroup(ds, "TXTMemFatHusLName", "n"c, "n"c, "y"c, "y"c, "n"c, , True)
                    FnTaskGroup(ds, "CBOTitle", "n"c, "n"c, "y"c, "y"c, "n"c, , True)
                    FnTaskGroup(ds, "TXTInitial_CUS_tDependentDetl", "n"c, "n"c, "y"c, "y"c, "n"c, , True)
                    FnTaskGroup(ds, "TXTDepndLName", "n"c, "n"c, "y"c, "y"c, "n"c, , True)
                    FnTaskGroup(ds, "CBODepndReln", "n"c, "n"c, "y"c, "y"c, "n"c, , True)
                    FnTaskGroup(ds, "TTDDepndDOB_TEXT", "n"c, "n"c, "y"c, "y"c, "n"c, , True)
                    FnTaskGroup(ds, "DivGRDDetail", "n"c, "n"c, "y"c, "y"c, "n"c, , True)
                    FnTaskGroup(ds, "btnAddToGRDDetail", "n"c, "n"c, "y"c, "y"c, "n"c, , True)
                End If

            End If


        Catch ex As Exception
            Throw
        End Try
    End Function

    Public Function FntaskMember(ByVal ds As DataSet, Optional ByVal strCusType As String = "", Optional ByVal strmode As String = "") As DataSet
        ' Recreates TBLOMTASK with one blank row and the seven flag columns, then adds rows that
        ' show or hide the member account controls. "Mem" shows them, "NonMem" hides them and any
        ' other value adds no rows. The DataSet is changed in place.
        Try

            Dim dc As DataColumnCollection
            Dim dr As DataRow
            Dim blnAddRow As Boolean = False
            Dim strtask As String
            ' DataTableCollection.Remove throws if ds has no table named TBLOMTASK, so callers
            ' must pass a DataSet that already holds one.
            ds.Tables.Remove("TBLOMTASK")
            ds.Tables.Add("TBLOMTASK")
            ' The blank row stays at index 0; each FnTaskGroup call with IsNewDataRow True writes
            ' at the next index, so the first flag row lands at index 1.
            dr = ds.Tables("TBLOMTASK").NewRow
            ds.Tables("TBLOMTASK").Rows.Add(dr)
            dc = ds.Tables("TBLOMTASK").Columns
            With dc
                .Add("CTLID", System.Type.GetType("System.String"))
                .Add("ENABLE", System.Type.GetType("System.String"))
                .Add("VISIBLE", System.Type.GetType("System.String"))
                .Add("READONLY", System.Type.GetType("System.String"))
                .Add("ROWHIDE", System.Type.GetType("System.String"))
                .Add("CLEARCTL", System.Type.GetType("System.String"))
                .Add("FOCUSTOCTRL", System.Type.GetType("System.String"))
            End With

            strtask = ""
            If strCusType = "Mem" Then
                strtask = "ShowMemDet"
            ElseIf strCusType = "NonMem" Then
                strtask = "HideMemDet"
            Else
                strtask = ""
            End If
            If strmode = "U" Then
                strmode = "ReadOnly"
            End If
            If strmode = "H" Then
                strmode = "ReadOnly"
            End If
            If strtask = "ShowMemDet" Then
                If strmode = "ReadOnly" Then
                    FnTaskGroup(ds, "TXTAltID", "n"c, "y"c, "n"c, "n"c, "n"c, , True)
                    FnTaskGroup(ds, "TXTPrdID", "n"c, "y"c, "n"c, "n"c, "n"c, , True)
                    FnTaskGroup(ds, "LBLAcctID", "n"c, "y"c, "y"c, "n"c, "n"c, , True)
                    FnTaskGroup(ds, "CBOWhetherRepatriate", "n"c, "y"c, "y"c, "n"c, "n"c, , True)
                    FnTaskGroup(ds, "CBOAcctCyID", "n"c, "y"c, "n"c, "n"c, "n"c, , True)
                    FnTaskGroup(ds, "CKLChargeId", "n"c, "y"c, "n"c, "n"c, "n"c, , True)
                    ' "Yes" shows the repatriation fields (landing, leaving, country,
                    ' constituent); any other value hides their rows.
                    If ds.Tables("CUS_tShrAcctMst").Rows(0).Item("WhetherRepatriate") = "Yes" Then
                        FnTaskGroup(ds, "TXTPlaceOfLanding", "n"c, "y"c, "n"c, "n"c, "n"c, , True)
                        FnTaskGroup(ds, "TTDDtOfLandingIndia_TEXT", "n"c, "y"c, "n"c, "n"c, "n"c, , True)
                        FnTaskGroup(ds, "TTDDtOfLeaving_TEXT", "n"c, "y"c, "n"c, "n"c, "n"c, , True)
                        FnTaskGroup(ds, "TXTRepatriateCountry", "n"c, "y"c, "n"c, "n"c, "n"c, , True)
                        FnTaskGroup(ds, "TXTConstituent", "n"c, "y"c, "n"c, "n"c, "n"c, , True)
                        FnTaskGroup(ds, "TTFTXTConstituent", "n"c, "y"c, "n"c, "n"c, "n"c, , True)
                    Else
                        FnTaskGroup(ds, "TXTRepatriateCountry", "n"c, "n"c, "n"c, "y"c, "n"c, , True)
                        FnTaskGroup(ds, "TTDDtOfLeaving_TEXT", "n"c, "n"c, "n"c, "y"c, "n"c, , True)
                        FnTaskGroup(ds, "TTDDtOfLandingIndia_TEXT", "n"c, "n"c, "n"c, "y"c, "n"c, , True)
                        FnTaskGroup(ds, "TXTPlaceOfLanding", "n"c, "n"c, "n"c, "y"c, "n"c, , True)
                        FnTaskGroup(ds, "TXTConstituent", "n"c, "n"c, "n"c, "y"c, "n"c, , True)
                        FnTaskGroup(ds, "TTFTXTConstituent", "n"c, "n"c, "n"c, "y"c, "n"c, , True)
                    End If
                Else
                    ' Editable mode enables the same controls; the repatriation fields stay
                    ' enabled but are shown or row-hidden by the same "Yes" test.
                    FnTaskGroup(ds, "TXTAltID", "y"c, "y"c, "n"c, "n"c, "n"c, , True)
                    FnTaskGroup(ds, "TXTPrdID", "y"c, "y"c, "n"c, "n"c, "n"c, , True)
                    FnTaskGroup(ds, "LBLAcctID", "y"c, "y"c, "y"c, "n"c, "n"c, , True)
                    FnTaskGroup(ds, "CBOWhetherRepatriate", "y"c, "y"c, "y"c, "n"c, "n"c, , True)
                    FnTaskGroup(ds, "CBOAcctCyID", "y"c, "y"c, "n"c, "n"c, "n"c, , True)
                    FnTaskGroup(ds, "CKLChargeId", "y"c, "y"c, "n"c, "n"c, "n"c, , True)

                    If ds.Tables("CUS_tShrAcctMst").Rows(0).Item("WhetherRepatriate") = "Yes" Then
                        FnTaskGroup(ds, "TXTPlaceOfLanding", "y"c, "y"c, "n"c, "n"c, "n"c, , True)
                        FnTaskGroup(ds, "TTDDtOfLandingIndia_TEXT", "y"c, "y"c, "n"c, "n"c, "n"c, , True)
                        FnTaskGroup(ds, "TTDDtOfLeaving_TEXT", "y"c, "y"c, "n"c, "n"c, "n"c, , True)
                        FnTaskGroup(ds, "TXTRepatriateCountry", "y"c, "y"c, "n"c, "n"c, "n"c, , True)
                        FnTaskGroup(ds, "TXTConstituent", "y"c, "y"c, "n"c, "n"c, "n"c, , True)
                        FnTaskGroup(ds, "TTFTXTConstituent", "y"c, "y"c, "n"c, "n"c, "n"c, , True)
                    Else
                        FnTaskGroup(ds, "TXTRepatriateCountry", "y"c, "n"c, "n"c, "y"c, "n"c, , True)
                        FnTaskGroup(ds, "TTDDtOfLeaving_TEXT", "y"c, "n"c, "n"c, "y"c, "n"c, , True)
                        FnTaskGroup(ds, "TTDDtOfLandingIndia_TEXT", "y"c, "n"c, "n"c, "y"c, "n"c, , True)
                        FnTaskGroup(ds, "TXTPlaceOfLanding", "y"c, "n"c, "n"c, "y"c, "n"c, , True)
                        FnTaskGroup(ds, "TXTConstituent", "y"c, "n"c, "n"c, "y"c, "n"c, , True)
                        FnTaskGroup(ds, "TTFTXTConstituent", "y"c, "n"c, "n"c, "y"c, "n"c, , True)
                    End If
                End If
            ElseIf strtask = "HideMemDet" Then

                ' Non-members have all member account controls hidden by row, whatever the mode.
                FnTaskGroup(ds, "TXTAltID", "y"c, "n"c, "n"c, "y"c, "n"c, , True)
                FnTaskGroup(ds, "TXTPrdID", "y"c, "n"c, "n"c, "y"c, "n"c, , True)
                FnTaskGroup(ds, "LBLAcctID", "y"c, "n"c, "y"c, "y"c, "n"c, , True)
                FnTaskGroup(ds, "CBOWhetherRepatriate", "y"c, "n"c, "y"c, "y"c, "n"c, , True)
                FnTaskGroup(ds, "TXTRepatriateCountry", "y"c, "n"c, "n"c, "y"c, "n"c, , True)
                FnTaskGroup(ds, "TTDDtOfLeaving_TEXT", "y"c, "n"c, "n"c, "y"c, "n"c, , True)
                FnTaskGroup(ds, "TTDDtOfLandingIndia_TEXT", "y"c, "n"c, "n"c, "y"c, "n"c, , True)
                FnTaskGroup(ds, "TXTPlaceOfLanding", "y"c, "n"c, "n"c, "y"c, "n"c, , True)
                FnTaskGroup(ds, "CBOAcctCyID", "y"c, "n"c, "n"c, "y"c, "n"c, , True)
                FnTaskGroup(ds, "TXTConstituent", "y"c, "n"c, "n"c, "y"c, "n"c, , True)
                FnTaskGroup(ds, "CKLChargeId", "y"c, "n"c, "n"c, "y"c, "n"c, , True)

            End If

        Catch ex As Exception
            Throw
        End Try
    End Function
#End Region

#Region "Public Function and Properties"
    Public Property ScrXmlSchema() As String
        Get
            Return _ScrXmlSchema
        End Get
        Set(ByVal value As String)
            _ScrXmlSchema = value
        End Set
    End Property
    Public Property ScrXmlCaption() As String
        Get
            Return _ScrXmlCaption
        End Get
        Set(ByVal value As String)
            _ScrXmlCaption = value
        End Set
    End Property

    Public Function FnSeqNoGen(ByVal strUnqID As String, ByVal Purpose As String, ByVal strlocation As String, Optional ByVal strPrefx As String = "", _
                               Optional ByVal strSuffx As String = "") As String
        ' Returns the next sequence value for Purpose. When the sequence has no current value it
        ' is initialised first and the value formatted with the prefix and suffix; otherwise the
        ' next value is read by location, and prefix and suffix are not passed. The result is the
        ' Value column of the first row of the returned XML.
        Try
            Dim SeqCurrVal As String
            Dim SeqNextValue As String
            With objseq
                SeqCurrVal = .GetCurrentValue(strUnqID, Purpose)
                If SeqCurrVal = "" Then
                    .InitializeSeqProperties(strUnqID, Purpose, 1, 1, "", "", 1)
                    SeqNextValue = .GetNextValue(strUnqID, Purpose, strPrefx, strSuffx)
                    Return objTDll.FnXMLToDS(SeqNextValue).Tables(0).Rows(0)("Value")
                Else
                    SeqNextValue = .GetNextValue(strUnqID, Purpose, strlocation)
                    Return objTDll.FnXMLToDS(SeqNextValue).Tables(0).Rows(0)("Value")
                End If
            End With
        Catch ex As Exception
            Throw
        End Try
    End Function

    Public Function FnTaskGroup(ByRef dsTask As DataSet, ByVal CtlID As String, Optional ByVal yRnEnable As Char = Nothing, Optional ByVal yRnVisible As Char = Nothing, Optional ByVal yRnReadOnly As Char = Nothing, _
      Optional ByVal yRnRowHide As Char = Nothing, Optional ByVal yRnClearCtl As Char = Nothing, Optional ByVal FocusToCtlID As String = Nothing, Optional ByVal IsNewDataRow As Boolean = False)
        ' Writes one row of control flags. With IsNewDataRow True a row is appended and written;
        ' otherwise the last row is overwritten. Example: with 2 rows, True writes row index 2 (a
        ' third row) and False overwrites index 1.
        Try
            Dim intRwCnt As Integer = dsTask.Tables("TBLOMTASK").Rows.Count - 1
            Dim dr As DataRow
            If IsNewDataRow Then
                intRwCnt = intRwCnt + 1
                If dsTask.Tables("TBLOMTASK").Rows.Count <= intRwCnt Then
                    dr = dsTask.Tables("TBLOMTASK").NewRow()
                    dsTask.Tables("TBLOMTASK").Rows.Add(dr)
                End If
            End If

            dsTask.Tables("TBLOMTASK").Rows(intRwCnt)("CTLID") = CtlID
            ' An omitted Char argument is Chr(0), which equals Nothing, so the column gets ""
            ' instead of a letter; the same holds for the other flags and an empty focus ID.
            If yRnEnable <> Nothing Then
                dsTask.Tables("TBLOMTASK").Rows(intRwCnt)("ENABLE") = yRnEnable
            Else : dsTask.Tables("TBLOMTASK").Rows(intRwCnt)("ENABLE") = ""
            End If
            If yRnVisible <> Nothing Then
                dsTask.Tables("TBLOMTASK").Rows(intRwCnt)("VISIBLE") = yRnVisible
            Else
                dsTask.Tables("TBLOMTASK").Rows(intRwCnt)("VISIBLE") = ""
            End If
            If yRnReadOnly <> Nothing Then
                dsTask.Tables("TBLOMTASK").Rows(intRwCnt)("READONLY") = yRnReadOnly
            Else
                dsTask.Tables("TBLOMTASK").Rows(intRwCnt)("READONLY") = ""
            End If
            If yRnRowHide <> Nothing Then
                dsTask.Tables("TBLOMTASK").Rows(intRwCnt)("ROWHIDE") = yRnRowHide
            Else
                dsTask.Tables("TBLOMTASK").Rows(intRwCnt)("ROWHIDE") = ""
            End If
            If yRnClearCtl <> Nothing Then
                dsTask.Tables("TBLOMTASK").Rows(intRwCnt)("CLEARCTL") = yRnClearCtl
            Else
                dsTask.Tables("TBLOMTASK").Rows(intRwCnt)("CLEARCTL") = ""
            End If
            If FocusToCtlID <> Nothing Then
                dsTask.Tables("TBLOMTASK").Rows(intRwCnt)("FOCUSTOCTRL") = FocusToCtlID
            Else
                dsTask.Tables("TBLOMTASK").Rows(intRwCnt)("FOCUSTOCTRL") = ""

            End If
        Catch ex As Exception
            Throw
        End Try
    End Function
#End Region

#Region "Dataset and Addition functions"

    Private Function FnSetAutoNum(ByVal strUnqID As String, ByVal strPurpose As String, ByVal strBrID As String)
        ' Takes the next number for the purpose and branch and sets it back with SetNextValue. If
        ' the reply reports Changed other than "0", its Value is returned instead; with no table
        ' or no rows the result is Nothing.
        Dim ds As New DataSet
        Dim ds1 As New DataSet

        Try
            With objseq
                ds = objTDll.FnXMLToDS(.GetNextValue(strUnqID, strPurpose, strBrID))
                If ds.Tables.Count > 0 Then
                    If ds.Tables(0).Rows.Count > 0 Then
                        Dim strVal As String
                        strVal = ds.Tables(0).Rows(0).Item("Value")
                        ds1 = objTDll.FnXMLToDS(.SetNextValue(strUnqID, strVal, strPurpose, "", strBrID))
                        If ds1.Tables(0).Rows(0).Item("Changed") <> "0" Then
                            strVal = ds1.Tables(0).Rows(0).Item("Value")
                        End If
                        Return strVal
                    End If
                End If
            End With
        Catch ex As Exception
            Throw
        Finally
        End Try
    End Function

    Private Function FnGetAutoNum(ByVal strUnqID As String, ByVal strPurpose As String)
        ' Reads the next value for the purpose under the shared StrBrId without calling
        ' SetNextValue; with no rows the result is Nothing.
        Dim ds As New DataSet
        Dim ds1 As New DataSet


        Try
            With objseq
                ds = objTDll.FnXMLToDS(.GetNextValue(strUnqID, strPurpose, StrBrId))
                If ds.Tables(0).Rows.Count > 0 Then
                    Dim strVal As String
                    strVal = ds.Tables(0).Rows(0).Item("Value")
                    Return strVal
                End If
            End With
        Catch ex As Exception
            Throw
        Finally
        End Try
    End Function

    Private Function FnAssignAddsToDS(ByVal Purp As String, ByVal KeyFldID As String, ByVal SubID As String, ByVal strAddsXml As String, ByVal AccessdDt As String, ByVal AccessdBy As String, ByVal Oprtn As String) As String
        ' Adds audit and approval columns to the ITEMDET table of the given XML and returns it in
        ' attribute format. NC/GC and A fill approval fields based on FnChkApprv; MC fills
        ' modifier fields; every operation gets creator and date.
        Dim dsTmp As New DataSet
        Dim intj As Integer
        Dim strAuth As String
        Try
            dsTmp = objTDll.FnXMLToDS(strAddsXml)

            Dim dtblTmp As New DataTable
            Dim strArrayRet(2) As String
            If (Oprtn = "NC" Or Oprtn = "GC") Then
                'Code for This Is For Checking Wheter the Respective Level User is There or Not 
                strArrayRet = objuna.FnChkApprv(strUnqID, StrMnuId)
                ' Status "0" from FnChkApprv marks the record as approved by "Auto"; any other
                ' status leaves it unapproved and sent to edit.
                If strArrayRet(0) = "0" Then
                    FnAssignToDS(dsTmp, "LSTAPPRVDBY", "Auto", "ITEMDET")
                    FnAssignToDS(dsTmp, "LSTAPPRVDDT", AccessdDt, "ITEMDET")
                    FnAssignToDS(dsTmp, "APPROVE", "Y", "ITEMDET")
                    FnAssignToDS(dsTmp, "REJECT", "N", "ITEMDET")
                    FnAssignToDS(dsTmp, "SENDTOEDIT", "N", "ITEMDET")
                Else
                    ' FnAssignToDS skips empty values, so these calls only create the columns,
                    ' which stay null on new columns.
                    FnAssignToDS(dsTmp, "LSTAPPRVDBY", "", "ITEMDET")
                    FnAssignToDS(dsTmp, "LSTAPPRVDDT", "", "ITEMDET")
                    FnAssignToDS(dsTmp, "APPROVE", "N", "ITEMDET")
                    FnAssignToDS(dsTmp, "REJECT", "", "ITEMDET")
                    FnAssignToDS(dsTmp, "SENDTOEDIT", "Y", "ITEMDET")
                End If
                FnAssignToDS(dsTmp, "PURPOSE", Purp, "ITEMDET")
                FnAssignToDS(dsTmp, "ID", KeyFldID, "ITEMDET")
                FnAssignToDS(dsTmp, "SUBID", SubID, "ITEMDET")
            ElseIf (Oprtn = "MC") Then
                FnAssignToDS(dsTmp, "LSTMODBY", AccessdBy, "ITEMDET")
                FnAssignToDS(dsTmp, "LSTMODDT", AccessdDt, "ITEMDET")
            ElseIf Oprtn = "A" Then
                strArrayRet = objuna.FnChkApprv(strUnqID, StrMnuId)
                If strArrayRet(0) = "0" Then
                    FnAssignToDS(dsTmp, "LSTAPPRVDBY", "Auto", "ITEMDET")
                    FnAssignToDS(dsTmp, "LSTAPPRVDDT", AccessdDt, "ITEMDET")
                    FnAssignToDS(dsTmp, "APPROVE", "Y", "ITEMDET")
                    FnAssignToDS(dsTmp, "REJECT", "N", "ITEMDET")
                    FnAssignToDS(dsTmp, "SENDTOEDIT", "N", "ITEMDET")
                Else

                    ' On approval without an "0" check result, the approve flags are set but
                    ' approver and date are not written.
                    FnAssignToDS(dsTmp, "APPROVE", "Y", "ITEMDET")
                    FnAssignToDS(dsTmp, "REJECT", "N", "ITEMDET")
                    FnAssignToDS(dsTmp, "SENDTOEDIT", "N", "ITEMDET")
                End If
                FnAssignToDS(dsTmp, "PURPOSE", Purp, "ITEMDET")
                FnAssignToDS(dsTmp, "ID", KeyFldID, "ITEMDET")
                FnAssignToDS(dsTmp, "SUBID", SubID, "ITEMDET")
            End If
            FnAssignToDS(dsTmp, "CRTDBY", AccessdBy, "ITEMDET")
            FnAssignToDS(dsTmp, "CRTDDT", AccessdDt, "ITEMDET")
            Dim strXmlRet As String
            strXmlRet = objTDll.FnXMLInAttrFrmt(dsTmp)

            Return strXmlRet
        Catch ex As Exception
            Throw
        End Try
    End Function


    ''' <summary>
    ''' TblNumber is a String, so Tables(TblNumber) finds the table by name; callers here pass
    ''' "ITEMDET". A new column gets the value on every row, an existing column only on the row at
    ''' index inti, and an empty value writes nothing.
    ''' </summary>
    Private Function FnAssignToDS(ByRef DSet As DataSet, ByVal ItmName As String, ByVal ItmVal As String, Optional ByVal TblNumber As String = "0")
        Dim intRow As Integer

        Try
            If Not DSet.Tables(TblNumber).Columns.Contains(ItmName) Then
                DSet.Tables(TblNumber).Columns.Add(ItmName, System.Type.GetType("System.String"))
                For intRow = 0 To DSet.Tables(TblNumber).Rows.Count - 1
                    If Not ItmVal = "" Then
                        DSet.Tables(TblNumber).Rows(intRow)(ItmName) = ItmVal.ToString()
                    End If
                Next
            Else
                If Not ItmVal = "" Then
                    DSet.Tables(TblNumber).Rows(inti)(ItmName) = ItmVal.ToString()
                End If
            End If
        Catch ex As Exception
            Throw
        End Try
    End Function

    Private Function FnAssignToDSAdd(ByRef DSet As DataSet, ByVal ItmName As String, ByVal ItmVal As String)
        ' Columns.Add throws if table 0 already has a column of that name, so this is only for a
        ' new column; the value goes to row 0 only.
        Try
            DSet.Tables(0).Columns.Add(ItmName, System.Type.GetType("System.String"))
            DSet.Tables(0).Rows(0)(ItmName) = ItmVal.ToString()
        Catch ex As Exception
            Throw
        End Try
    End Function

    Private Function FnAssignToDSApp(ByRef DSet As DataSet, ByVal strItmName As String, ByVal strItmVal As String, Optional ByVal StrTblNum As String = "0")
        ' Adds the column to the named table if no column has exactly that name, then writes a
        ' non-empty value to every row. Example: 3 rows and "Y" set all 3, while "" leaves them as
        ' they were.
        Dim inta As Integer
        Dim blnColExst As Boolean = False

        Try
            For inta = 0 To DSet.Tables(StrTblNum).Columns.Count - 1
                If DSet.Tables(StrTblNum).Columns(inta).ColumnName = strItmName Then
                    blnColExst = True
                    Exit For
                End If
            Next
            If Not blnColExst Then
                DSet.Tables(StrTblNum).Columns.Add(strItmName, System.Type.GetType("System.String"))
            End If
            For inta = 0 To DSet.Tables(StrTblNum).Rows.Count - 1
                If Not strItmVal = "" Then
                    DSet.Tables(StrTblNum).Rows(inta)(strItmName) = strItmVal.ToString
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
