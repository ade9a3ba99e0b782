' Serves one data-entry screen: each request-handling method parses the request XML into the
' entity-variable collection and DataSets, acts according to the operation tag, and returns a
' string array holding a status flag and the screen XML rebuilt with accumulated messages. These
' methods call FnAssgnEvToStr first, which fills shared class fields such as the connection
' string, language, operation and the key strUnqID. Methods that touch the database open a
' connection under strUnqID through objtxn and close it in their Finally block. FnSetToDB writes,
' FnFetchFrmDB reads, FnDeleteFrmDB removes queued records, and UI events return a TBLOMTASK
' control-state table.
Imports System.Data.SqlClient
Imports System.Xml
Imports TTDataAccess.FRW.TTDataAccess
Imports WELNONOFRW.FRW.CBS_Config
Imports WELNONOFRW.FRW.TTDeveloper
Imports WELNONOFRW.FRW.TTDraft
Imports WELNONOFRW.FRW.TTSeqCreator
Imports WELNONOFRW.FRW.TTUnAuthorized
Imports WELNONOFRW.FRW.TTXMLMessage
Imports WELNONO.INTACCTS.BL
Imports WELNONO.DAL_INTACCTS
Imports WELNONO.DAL_WELNONO
Imports WELNONO.WELNONOGEN

Namespace OM_INTACCTS
Partial Public Class OM_CLEARPRO
#Region "Declaration"
    'Declaration Part
    Private objBbkConfig As New WELNONOFRW.FRW.CBS_Config.CBS_Config
    ''' <summary>
    ''' Business-layer object; FnFetchFrmDB copies _ScrXmlSchema into its ScrXmlSchema before the
    ''' modify, new and validate paths use it.
    ''' </summary>
    Dim objBL As New BL_CLEAREGPRO
    Dim objUnAuth As New TTUnAuthorized
    Dim objdraft As New DAL_Draft
    Dim objDAL As New DAL_CLEAREGPRO
    Dim ObjWELNONO As New DAL_WELNONO.clsWELNONO
    Private objTDll As New StrManip
    Dim objTheDll As New StrManip
    Dim objWELNONOGEN As New clsWELNONOGEN
    Dim objXMLMsg As New clsXMLMessage
    ''' <summary>
    ''' Connection and transaction helper; every call on it passes strUnqID, so the connection
    ''' opened by FuncCreateConnection is the one that later commit, rollback and close calls act
    ''' on.
    ''' </summary>
    Private objtxn As New TTDataAccess.FRW.TTDataAccess.DAComCon
    Dim objsys As New WELNONO.DAL_WELNONO.clsWELNONO
    Dim objseq As New DAComCon_SeqCreator
    Dim objuna As New TTUnAuthorized
    Dim objBSGen As New WELNONOGEN.clsWELNONOGEN
    Dim objadd As New DAL_CLEAREGPRO
    Private objTTDepr As New StrManip
    ''' <summary>
    ''' Entity variables parsed from the request by FuncGetXMLString; FnRtnEntColValue reads values
    ''' such as evUsrId from it, and FuncSetXMLString writes it back into each reply.
    ''' </summary>
    Dim ColnEntVar() As Collection
    Dim _ParentMnuId As String
    ''' <summary>
    ''' Screen schema passed to each FuncGetXMLString call in this class; it is assigned only
    ''' through the ScrXmlSchema property, so callers set it before the request methods run.
    ''' </summary>
    Dim _ScrXmlSchema As String
    Dim _ParentXML As String
    Dim strScrChangXML As String
    ''' <summary>
    ''' Caption XML that FnReadCaption reads to name a field in V002 messages; it is assigned only
    ''' through the ScrXmlCaption property.
    ''' </summary>
    Dim _ScrXmlCaption As String
    Dim _ParentScrId As String
    ''' <summary>
    ''' dsRtn is the DataSet that the write, read and UI-event methods edit and then serialize back
    ''' as the reply.
    ''' </summary>
    Dim dsRtn, dsBy As New DataSet
    ''' <summary>
    ''' ds is the parse target that the entry points hand to FnAssgnEvToStr; FnDeleteFrmDB and
    ''' FnRtnListItem then read table rows from it directly.
    ''' </summary>
    Dim strCrtdBy, StrMnuId As String, ds, DsSel, dss, dsdraft, dsChrgTmp, dsnew, DsObj, dsAddRef, dsAdd, dsDesc, dssnew, dssupd, dsreturn As New DataSet
    Dim strerrmsg1, SelectedItems As String
    Dim StrChrgId As String
    Dim DRW As DataRow
    Dim dradd As DataRow
    ''' <summary>
    ''' StrBrId is shared between methods: FnChkChildApproval and FnDeleteFrmDB assign it, and
    ''' FnGetAutoNum reads it as the sequence location.
    ''' </summary>
    Dim strapprove, strPKID, StrBrId, strSlNo, strchecksum As String
    ''' <summary>
    ''' StrCommitFld "-1" tells the commit logic of FnSetToDB and FnDeleteFrmDB to commit; any other
    ''' value makes them roll back.
    ''' </summary>
    Dim StrCommitFld, stradd As String
    Dim StrRet(2), StrUnRet(2), StrAddRet(2), StrRetLcl(2) As String
    ''' <summary>
    ''' strerrmsg collects message entries through FuncAppendMessage during a call and is embedded
    ''' in the reply XML.
    ''' </summary>
    Dim strCrtdDtTime, strerrmsg As String
    Dim strChargeID(2) As String
    ''' <summary>
    ''' strUnqID is derived in FnAssgnEvToStr from user, menu and time, then serves as the
    ''' connection key and is passed to each data-layer call.
    ''' </summary>
    Dim strlang, strTblName, strOPRTN, strUnqID As String
    Dim strScrMnVal As String
    Dim strMsgID As String
    Dim Ret(2), RetDesc(2) As String
    Dim strLclRet(2), strAppRet(2) As String
    Dim StrFldNm, StrtblNm As String
    Dim mode As String
    Dim strconn As String
    Dim StrSelChkLstItems() As String
    Dim strPrdId As String
    Dim StrDispFld As String
    Dim strSellerCode As String
    Dim StrMsgParam As String
    Dim inti, IntVald As Integer
    Dim strscreenxml As String
    Dim StrOprBrId As String
    Dim strtxnflag, strScrID As String
    Dim strScrMVal, stropbrid As String
    Dim strScripCode, strScripName As String
    Dim passval As String
    Dim tranmode1, tranmode2 As Boolean
    Dim XMLSchema As String
#End Region

    ''' <summary>
    ''' Parses the request twice and returns it with flag "-1": FnAssgnEvToStr fills the shared
    ''' fields with the parsed data going into the local DsMap, then a second parse into dsRtn is
    ''' serialized back with any messages. No connection is opened.
    ''' </summary>
    Public Function FnInitPage(ByVal strXml As String, Optional ByVal AllowOverride As Boolean = False) As String()
        Try
            Dim DsMap As New DataSet
            Dim Ret(2) As String
            DsMap.DataSetName = "DETAIL"
            FnAssgnEvToStr(strXml, ColnEntVar, DsMap)
            objXMLMsg.FuncGetXMLString(strXml, ColnEntVar, dsRtn, strerrmsg, _ScrXmlSchema)
            Ret(0) = "-1"
            Ret(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg)
            Return Ret
        Catch ex As Exception
            Throw
        End Try

    End Function
    Public Property ParentScrId() As String
        Get
            Return _ParentScrId
        End Get
        Set(ByVal value As String)
            _ParentScrId = value
        End Set
    End Property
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
    ''' <summary>
    ''' Parses the request into ColnEntVar and DS. It copies the menu, user, time, language,
    ''' operation, branch and screen into class fields that every entry point reads afterwards.
    ''' </summary>
    Private Function FnAssgnEvToStr(ByVal strXML As String, ByRef Coln() As Collection, ByRef DS As DataSet)
        Try
            objXMLMsg.FuncGetXMLString(strXML, ColnEntVar, DS, strerrmsg, _ScrXmlSchema)
            ' The connection string is re-read from configuration on each parse; callers pass it
            ' to FuncCreateConnection.
            strconn = objBbkConfig.GetCnStr
            StrMnuId = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evMnuId")
            strCrtdBy = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evUsrId")
            strCrtdDtTime = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evDateTime")
            strlang = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evUsrBrwLang")
            strOPRTN = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evOprtnTag")
            StrOprBrId = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evBrId")
            strScrID = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evScrId")
            ' The key joins user, menu and time and then drops spaces: user "U1", menu "M7" and
            ' time "T 9" give "U1M7T 9" and then "U1M7T9". Two requests from the same user and
            ' menu with the same time string therefore share one key.
            strUnqID = strCrtdBy & StrMnuId & strCrtdDtTime
            strUnqID = Replace(strUnqID, " ", "")
        Catch ex As Exception
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Dispatches a write on strOPRTN: "NC" or "GC" inserts and queues the record for
    ''' authorization, "R" rejects, "MC" modifies the record and its queue entry, and "A" approves.
    ''' The connection is created before the branch. The Finally block runs after each Return,
    ''' commits while StrCommitFld is "-1", rolls back otherwise, and closes the connection. A tag
    ''' that matches no branch reaches the end without a Return, so the caller gets Nothing and the
    ''' Finally block commits.
    ''' </summary>
    Public Function FnSetToDB(ByVal strXml As String, ByVal AllowOverride As String) As String()
        Try
            Dim StrRet(2), Strfetch(2) As String
            Dim dsEduAid, dsEduAidupd, dsEduAiddel, dsEduAidCCY As New DataSet
            Dim StrAcctId, StrMemLNm, strPrdId, strConstCode, strsql, StrPrdNm As String
            Dim BrId As String

            Dim intSINo As String
            StrRet(1) = "0"
            ' The default "-1" lets the Finally block commit unless the MC branch or the Catch
            ' sets "0".
            StrCommitFld = "-1"
            ' FnAssgnEvToStr fills ds and the shared fields; the second parse into dsRtn gives the
            ' copy that is written and returned.
            FnAssgnEvToStr(strXml, ColnEntVar, ds)
            objXMLMsg.FuncGetXMLString(strXml, ColnEntVar, dsRtn, strerrmsg, _ScrXmlSchema)
            Dim strCapColNm, strArrSplitControls, strCtrlNm As String
            Dim strArrNewCntrls() As String
            Dim strUsrId As String
            Dim StrBrId As String
            Dim ScrId As String
            Dim strAccessdDt As String
            Dim strAccessdBy As String
            Dim i As Integer
            Dim start As String
            Dim item As Integer
            Dim strFromQue, stroprid, strodesc, strallowedit As String
            Dim strResukt As String
            strUsrId = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evUsrId")
            StrBrId = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evBrID")
            ScrId = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evScrId")
            strAccessdBy = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evLogDt")
            strAccessdDt = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evLogDt")

            ' The SI_No of the first row keys the authorization-queue calls. A request without the
            ' CRT_tCleaRegProposal table or its row raises an exception, which the Catch turns
            ' into a rollback.
            strScrMnVal = dsRtn.Tables(0).Rows(0)("SI_No")
            Dim strCusid As String = dsRtn.Tables("CRT_tCleaRegProposal").Rows(0)("SI_No")
            strTblName = dsRtn.Tables(0).TableName
            StrDispFld = dsRtn.Tables("CRT_tCleaRegProposal").Rows(0)("SI_No")

            ' The whole parsed request is serialized here and stored with the queue entry in the
            ' insert branch.
            passval = objTDll.FnDSToXML(ds)

            '#Region "Transaction Start"
            tranmode1 = objtxn.FuncCreateConnection(strUnqID, strconn)

            '#End Region
            '#Region "New Add"
            If strOPRTN = "NC" Or strOPRTN = "GC" Then
                Dim StrXML1 As String
                StrXML1 = objTDll.FnDSToXML(dsRtn)
                strLclRet = objDAL.FunCRT_sInsCleaRegProposal(StrXML1, strUnqID)

                ' Queues the record for authorization under screen, SI_No and branch, together
                ' with the serialized request; this call's flag decides the commit or rollback
                ' below.
                strLclRet = objuna.FnInsertUnAuth(strUnqID, ScrId, strScrMnVal, StrBrId, "", strCrtdBy, strAccessdBy, passval)
                ' Flag "-1" commits and returns "-1"; any other value rolls back and returns "0".
                ' Both paths append message P006.
                If strLclRet(0) = "-1" Then
                    StrRet(0) = "-1"
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P006", "Process", objTDll.FNReadResource("P006", strlang, "MSG"))
                    objtxn.FuncCommitTransaction(strUnqID)
                Else
                    StrRet(0) = "0"
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P006", "Process", objTDll.FNReadResource("P006", strlang, "MSG"))
                    objtxn.FuncRollbackTransaction(strUnqID)
                End If
                StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg)

                Return StrRet
                '#End Region

                '#Region "Reject"
            ElseIf strOPRTN = "R" Then
                Dim strApprove, strReject, strRejCusId, strhdate, StrDefer As String
                strApprove = "y"
                strReject = "y"
                strRejCusId = dsRtn.Tables("CRT_tCleaRegProposal").Rows(0)("SI_No")
                strhdate = FnIsHistory(strUnqID, StrMnuId, StrMnuId)

                StrRet = objuna.FnReject(strUnqID, StrMnuId, strRejCusId, StrOprBrId)
                StrRet = objuna.FnReject(strUnqID, objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg), strApprove, strReject)

                ' StrRet holds the result of the second FnReject call, which replaced the first;
                ' "-1" commits with P004, and anything else rolls back with E002.
                If StrRet(0) = "-1" Then
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P004", "Process", objTDll.FNReadResource("P004", strlang, "MSG"))
                    objtxn.FuncCommitTransaction(strUnqID)
                Else
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "E002", "Process", objTDll.FNReadResource("E002", strlang, "MSG"))
                    objtxn.FuncRollbackTransaction(strUnqID)
                End If
                StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg)
                Return StrRet

                '#End Region

            ElseIf strOPRTN = "MC" Then

                Dim StrXML1 As String
                StrXML1 = objTDll.FnDSToXML(dsRtn)
                ' This modify call and FnApproveEduAid in the approve branch use the reverse
                ' convention: "-1" from them means failure, so the branches below translate it.
                strLclRet = objDAL.FuncCRT_smodCleaRegProposal(StrXML1, strUnqID)
                ' The queue entry is looked up by screen, SI_No and branch, and it is updated with
                ' the new XML and display field only when found. A missing entry or a failed
                ' update does not change the commit decision.
                StrRet = objUnAuth.FnFetchFrmUnAuth(strUnqID, ScrId, strScrMnVal, StrBrId)
                If StrRet(0) = "-1" Then
                    StrRet = objUnAuth.FnUpdateUnAuth(strUnqID, ScrId, strScrMnVal, StrBrId, StrDispFld, StrXML1, strCrtdBy, strAccessdBy)
                End If
                ' This branch neither commits nor rolls back. The Finally block commits a done
                ' modify and rolls back a failed one, for which StrCommitFld is set to "0".
                If strLclRet(0) = "-1" Then
                    strMsgID = "E001"
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, strMsgID, "Error", objTheDll.FNReadResource(strMsgID, strlang, "MSG"))
                    ' The reply flag inverts the data-layer flag: a data-layer "-1" returns "0"
                    ' with E001, and anything else returns "-1" with P001.
                    strLclRet(0) = "0"
                    StrCommitFld = "0"
                Else
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P001", "PROCESS", objTheDll.FNReadResource("P001", strlang, "MSG"))
                    strLclRet(0) = "-1"
                End If
                strLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg)
                Return strLclRet

                '#End Region

            ElseIf strOPRTN = "A" Then

                '#Region "Approve"


                Dim StrXml1 As String
                StrXml1 = objTDll.FnDSToXML(dsRtn)
                Dim ObjUnAppr As New TTUnAuthorized
                Dim strApprove(), strappKeyField As String
                Dim Dsdel As New DataSet
                Dim objTXMSg As New StrManip
                Dim ErrMsgID As String
                Dim strAppKeyFlds As String
                Dim strAppKey() As String
                Dim strAppKeyFldId() As String
                ' FnApprove returns a status code. "1" goes on to approve the record in the data
                ' layer, and "2" to "5" map to message ids P014, P007, V040 and P008. For example,
                ' "3" appends P007 and returns flag "0".
                strApprove = ObjUnAppr.FnApprove(strUnqID, StrMnuId, strScrMnVal, StrOprBrId, strUsrId, strAccessdDt)
                If strApprove(0) = "1" Then
                    ' A data-layer "-1" means the approval failed here: the branch rolls back with
                    ' E001. Any other value commits with P003 and returns "-1".
                    strLclRet = objDAL.FnApproveEduAid(strUnqID, StrDispFld, StrXml1)
                    If strLclRet(0) = "-1" Then
                        StrRet(0) = "0"
                        strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "E001", "Error", objTDll.FNReadResource("E001", strlang, "MSG"))
                        objtxn.FuncRollbackTransaction(strUnqID)
                    Else
                        StrRet(0) = "-1"
                        strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P003", "Process", objTDll.FNReadResource("P003", strlang, "MSG"))
                        objtxn.FuncCommitTransaction(strUnqID)
                    End If
                Else
                    If strApprove(0) = "2" Then
                        ErrMsgID = "P014"
                    ElseIf strApprove(0) = "3" Then
                        ErrMsgID = "P007"
                    ElseIf strApprove(0) = "4" Then
                        ErrMsgID = "V040"
                    ElseIf strApprove(0) = "5" Then
                        ErrMsgID = "P008"
                    End If
                End If
                ' ErrMsgID stays Nothing unless a code from "2" to "5" came back, and in Visual
                ' Basic Nothing compares equal to "", so the approve path skips this block. A code
                ' outside "1" to "5" adds no message and leaves StrRet(0) unset.
                If ErrMsgID <> "" Then
                    StrRet(0) = "0"
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, ErrMsgID, "Process", objTXMSg.FNReadResource(ErrMsgID, strlang, "MSG"))
                End If
                StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg)
                Return StrRet
            End If
            '#End Region
        Catch ex As Exception
            ' Setting "0" makes the Finally block roll back before the exception propagates.
            StrCommitFld = "0"
            Throw
        Finally
            ' This runs even after a branch has returned, so commit or rollback is called here
            ' according to StrCommitFld, and then the connection named by strUnqID is closed.
            If StrCommitFld = "-1" Then
                objtxn.FuncCommitTransaction(strUnqID)
            Else
                objtxn.FuncRollbackTransaction(strUnqID)
            End If
            objtxn.FuncCloseConnection(strUnqID)
        End Try

    End Function
    ''' <summary>
    ''' Reads branch, product and account from the first rows of CUS_tCusMst and CUS_tShrAcctMst. It
    ''' stores branch and product in the shared fields StrBrId and strPrdId, which FnGetAutoNum and
    ''' FnRtnListItem also read. Missing tables or rows raise an exception. The function has no
    ''' Return, so the caller receives Nothing.
    ''' </summary>
    Public Function FnChkChildApproval(ByVal strUnqID As String, ByVal ds As DataSet, ByRef strLclRet() As String) As String()

        Try
            Dim DsRef As DataSet
            Dim inti, IntVald As Integer
            Dim strMandDesc As String
            Dim strBusnsDt, strChargeId As String
            Dim strRet(2) As String
            strBusnsDt = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evBusnsDt")
            StrBrId = ds.Tables("CUS_tCusMst").Rows(0)("BrID")
            strPrdId = ds.Tables("CUS_tShrAcctMst").Rows(0)("PrdID")
            strChargeId = ds.Tables("CUS_tShrAcctMst").Rows(0)("AcctID")

            ' A failure flag "0" on entry copies the incoming message into strerrmsg, so later
            ' messages are appended after it.
            If strLclRet(0) = "0" Then
                strerrmsg = strLclRet(1)
            End If
            DsRef = New DataSet
            If strRet(0) = "0" Then
                DsRef = objTDll.FnXMLToDS(strRet(1))
                For inti = 0 To DsRef.Tables(0).Rows.Count - 1
                    strLclRet(0) = strRet(0)
                    strerrmsg1 = objTDll.FNReadResource(DsRef.Tables(0).Rows(inti)("ERRORNO"), strlang, "MSG")
                    strMandDesc = clsXMLMessage.FnAssgnMsgParam(DsRef.Tables(0).Rows(inti)("VALUE"), strerrmsg1)
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, DsRef.Tables(0).Rows(inti)("ERRORNO"), "ERROR", strMandDesc)
                    strLclRet(1) = strerrmsg
                Next
            End If
        Catch ex As Exception
            Throw
        End Try

    End Function
    ''' <summary>
    ''' Reads data for the screen by strOPRTN: "M" checks the record and loads it for editing, "U"
    ''' shows a record from the authorization queue, "N" assigns a new SI_No, and "V" validates the
    ''' key and then loads the record. A connection is opened but no transaction is begun; the
    ''' Finally block only closes it. Paths that do not return early end by rebuilding the reply
    ''' from dsRtn and strerrmsg, with strRet(0) as the flag.
    ''' </summary>
    Public Function FnFetchFrmDB(ByVal strXml As String, ByVal AllowOverride As Boolean) As String()
        Try
            Dim strRet(2) As String
            Dim Dsel, Changedxml As String
            Dim strChkId, StrChkNm As String
            Dim DsBnfry, dsnom, dsSplitAdd, dsSplitAdd2, dsSplAddnom, dsSplAddnom2, DsCte, DsAdd, DsCntct, DsCntct2 As New DataSet
            FnAssgnEvToStr(strXml, ColnEntVar, ds)
            objXMLMsg.FuncGetXMLString(strXml, ColnEntVar, dsRtn, strerrmsg, _ScrXmlSchema)
            strScrMnVal = dsRtn.Tables(0).Rows(0)("SI_No")
            Dim strcusId As String
            strcusId = dsRtn.Tables("CRT_tCleaRegProposal").Rows(0)("SI_No")
            strTblName = dsRtn.Tables(0).TableName
            StrDispFld = dsRtn.Tables("CRT_tCleaRegProposal").Rows(0)("SI_No")
            tranmode1 = objtxn.FuncCreateConnection(strUnqID, strconn)
            If strOPRTN = "M" Then
                objBL.ScrXmlSchema = _ScrXmlSchema
                '#Region "Modify"
                strRet = objDAL.FuncSAM_sCleaRegProposal_Chk(strUnqID, StrDispFld)
                If strRet(0) = "0" Then
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "V015", "PROCESS", objTTDepr.FNReadResource("V015", strlang, "MSG"))
                    strRet(0) = "0"
                Else
                    Dim StrMdId As String
                    ' AllowOverride is passed through unchanged to the view call.
                    strRet = objDAL.FuncCRT_sModViewCleaRegProposal(strUnqID, strcusId, AllowOverride)

                    dsAdd = New DataSet
                    Dim Strfad, Strpadd As String
                    dsAdd = objTDll.FnXMLToDS(strRet(1))
                    ' The view result must hold a table named "table" with at least one row. Eight
                    ' columns of its first row overwrite the same columns of the reply row.
                    dsRtn.Tables("CRT_tCleaRegProposal").Rows(0)("SI_No") = dsAdd.Tables("table").Rows(0)("SI_No")
                    dsRtn.Tables("CRT_tCleaRegProposal").Rows(0)("BrId") = dsAdd.Tables("table").Rows(0)("BrId")
                    dsRtn.Tables("CRT_tCleaRegProposal").Rows(0)("Name_Of_Party") = dsAdd.Tables("table").Rows(0)("Name_Of_Party")
                    dsRtn.Tables("CRT_tCleaRegProposal").Rows(0)("Type_Of_Loan") = dsAdd.Tables("table").Rows(0)("Type_Of_Loan")
                    dsRtn.Tables("CRT_tCleaRegProposal").Rows(0)("Amount_Recommended") = dsAdd.Tables("table").Rows(0)("Amount_Recommended")
                    dsRtn.Tables("CRT_tCleaRegProposal").Rows(0)("InPrincipleGivenBy") = dsAdd.Tables("table").Rows(0)("InPrincipleGivenBy")
                    dsRtn.Tables("CRT_tCleaRegProposal").Rows(0)("Amount") = dsAdd.Tables("table").Rows(0)("Amount")
                    dsRtn.Tables("CRT_tCleaRegProposal").Rows(0)("Date") = dsAdd.Tables("table").Rows(0)("Date")
                    strRet(0) = "-1"
                End If
                '#End Region

            ElseIf strOPRTN = "U" Then

                '#Region "View"


                If strOPRTN = "U" Then
                    Dim StrUnAppPkVal As String
                    ' HDU_PK_ID in the first TBLCONTROLDEF row identifies the queue entry to show.
                    StrUnAppPkVal = dsRtn.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID")
                    strRet = objUnAuth.FnGETUnAuth(strUnqID, StrUnAppPkVal)
                    If strRet(0) = "-1" Then
                        ' The queue result's first cell is itself screen XML, so it is parsed
                        ' twice. dsRtn is replaced wholesale, and the reply shows the stored data
                        ' instead of the request.
                        dsRtn = objTDll.FnXMLToDS(strRet(1))
                        dsRtn = objTDll.FnXMLToDS(dsRtn.Tables(0).Rows(0)(0))
                        strRet(0) = "-1"
                    Else
                        strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "V017", "PROCESS", objTTDepr.FNReadResource("V017", strlang, "MSG"))
                        strRet(0) = "0"
                    End If
                End If
                '#End Region

                '#Region "New"


            ElseIf strOPRTN = "N" Then
                Dim strFinYear, StrReturn As String
                Dim objBSGen As New WELNONOGEN.clsWELNONOGEN

                objBL.ScrXmlSchema = _ScrXmlSchema
                ' FnGetAutoNum reads the next "SINOCRP1" value for the location held in the shared
                ' StrBrId field. This method does not assign that field, so its value is whatever
                ' an earlier call on this instance left there.
                dsRtn.Tables("CRT_tCleaRegProposal").Rows(0)("SI_No") = FnGetAutoNum(strUnqID, "SINOCRP1")
                strRet(0) = "-1"
                '#End Region

                '#Region "Validate"


            ElseIf strOPRTN = "V" Then
                Dim strVal As String
                objBL.ScrXmlSchema = _ScrXmlSchema
                ' Key validation receives the request's ds, not dsRtn. A "0" result is returned as
                ' it stands, carrying the business layer's XML instead of a rebuilt reply.
                strLclRet = objBL.FnKeyvaldtn(strUnqID, objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg))
                If strLclRet(0) = "0" Then
                    strRet(0) = strLclRet(0)
                    strRet(1) = strLclRet(1)
                    Return strRet
                End If
                If strLclRet(0) = "-1" Then
                    ' A failed existence check returns flag "1" with the business layer's message.
                    strLclRet = objBL.FnChkExists(strUnqID, objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg))
                    If strLclRet(0) = "0" Then
                        strRet(1) = strLclRet(1)
                        strRet(0) = "1"
                        Return strRet
                    End If
                    strRet = objadd.FuncCRT_sViewSCleaRegProposal(strUnqID, strcusId, AllowOverride)
                    DsSel = objTDll.FnXMLToDS(strRet(1))
                    Dim StrAdd As String
                    ' If the view result has no "Table", P019 is appended with flag "0". When it
                    ' has rows, its first row fills the same eight columns as the modify path.
                    ' With no rows, strRet keeps the view call's own flag.
                    If (DsSel.Tables.Contains("Table")) Then
                        If DsSel.Tables("Table").Rows.Count > 0 Then
                            dsRtn.Tables("CRT_tCleaRegProposal").Rows(0)("SI_No") = DsSel.Tables(0).Rows(0)("SI_No")
                            dsRtn.Tables("CRT_tCleaRegProposal").Rows(0)("BrId") = DsSel.Tables(0).Rows(0)("BrId")
                            dsRtn.Tables("CRT_tCleaRegProposal").Rows(0)("Name_Of_Party") = DsSel.Tables(0).Rows(0)("Name_Of_Party")
                            dsRtn.Tables("CRT_tCleaRegProposal").Rows(0)("Type_Of_Loan") = DsSel.Tables(0).Rows(0)("Type_Of_Loan")
                            dsRtn.Tables("CRT_tCleaRegProposal").Rows(0)("Amount_Recommended") = DsSel.Tables(0).Rows(0)("Amount_Recommended")
                            dsRtn.Tables("CRT_tCleaRegProposal").Rows(0)("InPrincipleGivenBy") = DsSel.Tables(0).Rows(0)("InPrincipleGivenBy")
                            dsRtn.Tables("CRT_tCleaRegProposal").Rows(0)("Amount") = DsSel.Tables(0).Rows(0)("Amount")
                            dsRtn.Tables("CRT_tCleaRegProposal").Rows(0)("Date") = DsSel.Tables(0).Rows(0)("Date")
                            ObjWELNONO.FnReturnRecStatusEnt(strUnqID, strlang, StrMnuId, strScrMnVal, ColnEntVar, strOPRTN, StrOprBrId, "Y", "N")
                            If StrRetLcl(0) = "-1" Then
                                dsRtn = objTDll.FnXMLToDS(StrRetLcl(1))
                            End If
                            strRet(0) = "-1"
                        End If
                    Else
                        strRet(0) = "0"
                        strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P019", "PROCESS", objTDll.FNReadResource("P019", strlang, "MSG"))
                    End If
                End If
            End If
            '#End Region
            strRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg)
            Return strRet
        Catch ex As Exception
            Throw
        Finally
            objtxn.FuncCloseConnection(strUnqID)
        End Try
    End Function
    ''' <summary>
    ''' Removes a record's authorization-queue entries inside a ReadCommitted transaction. The
    ''' request must carry a first table with BrId and CusID, plus TBLCONTROLDEF, TBLCONTROL and
    ''' CUS_tCusMst. The reply flag is "-1" when the transaction was committed and "0" when it was
    ''' rolled back. blnBeginTran lets the Finally block roll back only when an exception left the
    ''' transaction open.
    ''' </summary>
    Public Function FnDeleteFrmDB(ByVal strXml As String, Optional ByVal AllowOverride As Boolean = False) As String()
        Dim blnBeginTran As Boolean
        Try
            Dim strRet(2), StrReturnval(2) As String
            Dim dsDefinition, dsdata As New DataSet
            StrReturnval(0) = "-1"
            strRet(0) = "-1"
            Dim strReturn, strErr1, StrErrMsg As String
            Dim strchkro As String
            strReturn = "-1"
            StrCommitFld = "-1"
            FnAssgnEvToStr(strXml, ColnEntVar, ds)
            StrBrId = ds.Tables(0).Rows(0)("BrId")
            strPKID = ds.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID")
            ' The queue key is branch, a bar and customer id: BrId "B1" and CusID "C9" give
            ' "B1|C9". It is also written into TBLCONTROL along with the menu id.
            strScrMnVal = ds.Tables(0).Rows(0)("BrId") + "|" + ds.Tables(0).Rows(0)("CusID")
            strTblName = ds.Tables(0).TableName
            ds.Tables("TBLCONTROL").Rows(0)("ScrMVal") = strScrMnVal
            ds.Tables("TBLCONTROL").Rows(0)("MnuID") = StrMnuId
            StrDispFld = ds.Tables("CUS_tCusMst").Rows(0)("MemLName")
            objXMLMsg.FuncGetXMLString(strXml, ColnEntVar, ds, strerrmsg, _ScrXmlSchema)
            strXml = objTDll.FnDSToXML(ds)

            objtxn.FuncCreateConnection(strUnqID, strconn)
            ' The transaction must begin after FuncCreateConnection on the same key, since both
            ' calls address the connection by strUnqID.
            objtxn.FuncBeginTransaction(strUnqID, TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.ReadCommitted)
            '#End Region
            blnBeginTran = True

            '<Validate>
            If strReturn = "-1" Then
                If Not strRet(0) = "-1" Then StrCommitFld = "0"
                If Not strRet(0) = "-1" Then
                    dsdata = objTDll.FnXMLToDS(strRet(1))
                    Dim ErrParam As String
                    For IntVald = 0 To dsdata.Tables(0).Rows.Count - 1
                        strErr1 = objTDll.FNReadResource(dsdata.Tables(0).Rows(IntVald)("ERRORNO"), strlang, "MSG")
                        ErrParam = clsXMLMessage.FnAssgnMsgParam(dsdata.Tables(0).Rows(IntVald)("VALUE"), strErr1)
                        strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, dsdata.Tables(0).Rows(IntVald)("ERRORNO"), "VALIDATION", ErrParam)
                        strRet(0) = "0"
                        strRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                    Next
                Else
                    '<Delete from unathorized>
                    strRet = objuna.FnDelUnAuthRecs(strUnqID, StrMnuId, strScrMnVal, strlang)
                    ' A deletion flag other than "-1" sets StrCommitFld to "0" so the transaction
                    ' is rolled back, and replies flag "1" with E001; "-1" replies with P002.
                    If Not strRet(0) = "-1" Then StrCommitFld = "0"
                    If strRet(0) = "-1" Then
                        If Not strRet(0) = "-1" Then StrCommitFld = "0"
                        If strRet(0) = "-1" Then
                            strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P002", "PROCESS", objTDll.FNReadResource("P002", strlang, "MSG"))
                            strRet(0) = "-1"
                            strRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                        Else
                            strerrmsg = strRet(1)
                            strRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                        End If
                    Else
                        strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "E001", "validation", objTDll.FNReadResource("E001", strlang, "MSG"))
                        strRet(0) = "1"
                        strRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                    End If
                End If
            Else
                strRet = objuna.FnDelUnAuthRecs(strUnqID, StrMnuId, strScrMnVal, strlang)

                If Not strRet(0) = "-1" Then StrCommitFld = "0"
                If strRet(0) = "-1" Then
                    If Not strRet(0) = "-1" Then StrCommitFld = "0"
                    If strRet(0) = "-1" Then
                        strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P002", "PROCESS", objTDll.FNReadResource("P002", strlang, "MSG"))
                        strRet(0) = "-1"
                        strRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                    Else
                        strerrmsg = strRet(1)
                        strRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                    End If
                Else
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "E001", "validation", objTDll.FNReadResource("E001", strlang, "MSG"))
                    strRet(0) = "1"
                    strRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                End If
            End If
            '</Validate>
            If StrCommitFld = "-1" Then
                objtxn.FuncCommitTransaction(strUnqID)
                blnBeginTran = False
                StrReturnval(0) = "-1"
            Else
                objtxn.FuncRollbackTransaction(strUnqID)
                blnBeginTran = False
                StrReturnval(0) = "0"
            End If

            ' Only the commit decision reaches the caller: a failed deletion's "1" comes back as
            ' "0".
            StrReturnval(1) = strRet(1)
            Return StrReturnval
        Catch ex As Exception
            Throw
        Finally
            ' blnBeginTran is still True here only when an exception was thrown after the
            ' transaction began.
            If blnBeginTran = True Then
                objtxn.FuncRollbackTransaction(strUnqID)
            End If
            objtxn.FuncCloseConnection(strUnqID)
        End Try
    End Function
    Private Function FnAssignDescrFlds(ByVal ds As DataSet)
        Try
            Dim dsDrvdFlds As New DataSet
            Dim strRet As String()
            If strRet(0) = "-1" Then
                dsDrvdFlds = objTheDll.FnXMLToDS(strRet(1))

                If Not ds.Tables("FAM_tMasterCreation").Columns.Contains("DBrID") Then
                    ds.Tables("FAM_tMasterCreation").Columns.Add("DBrID")
                    ds.Tables("FAM_tMasterCreation").Columns.Add("DSellerCode")
                End If

                ds.Tables("LON_tInstEnt").Rows(0)("DBrID") = dsDrvdFlds.Tables(0).Rows(0)("BrName")
                ds.Tables("LON_tInstEnt").Rows(0)("DSellerCode") = dsDrvdFlds.Tables(0).Rows(0)("SellerCode")
            End If
        Catch ex As Exception
            Throw
        End Try
    End Function
    Public Function FnRtnListItem(ByVal strPurpose As String, ByVal strxml As String) As String
        Try
            Dim ParamNames, ParamValues As New Collection
            Dim DsMap As New DataSet
            Dim strRet As String
            FnAssgnEvToStr(strxml, ColnEntVar, ds)
            objtxn.FuncCreateConnection(strUnqID, strconn)
            If strPurpose = "LCharge" Then
                ' For this purpose the request must contain CUS_tShrAcctMst; if the table is
                ' absent, the lookup returns Nothing and the column access raises an exception.
                If ds.Tables("CUS_tShrAcctMst").Columns.Contains("PrdID") Then
                    If ds.Tables("CUS_tShrAcctMst").Rows.Count > 0 Then
                        If IsDBNull(ds.Tables("CUS_tShrAcctMst").Rows(0)("PrdID")) Then
                            strPrdId = "Manual"
                        Else
                            strPrdId = ds.Tables("CUS_tShrAcctMst").Rows(0)("PrdID")
                        End If
                    Else
                        strPrdId = "Manual"
                    End If
                End If
                ' Names and values are paired by position, so the two Add calls must stay in the
                ' same order.
                ParamNames.Add("@P_PrdID")
                ParamValues.Add(strPrdId)
            End If
            ObjWELNONO.FuncInitComp()
            ' DsObj is a class field, so the last list result stays on the instance after the
            ' call.
            DsObj = ObjWELNONO.FnRtnListItem(strUnqID, strPurpose, ParamValues, ParamNames)
            strRet = objTDll.FnDSToXML(DsObj)
            Return strRet
        Catch ex As Exception
            Throw
        Finally
            objtxn.FuncCloseConnection(strUnqID)
        End Try
    End Function

    ''' <summary>
    ''' Answers a change on the screen control named by ctrlname with the edited dsRtn. For the
    ''' constitution-code, customer-type and product controls it rebuilds TBLOMTASK through
    ''' FntaskMember and Fntask; when strLclRet flags failure it instead appends V002 with the field
    ''' caption read from _ScrXmlCaption. The request must carry CUS_tCusMst and CUS_tShrAcctMst
    ''' rows, because branch, product and constitution code are read before any control name is
    ''' checked.
    ''' </summary>
    Public Function FnCallFrmUIEvent(ByVal xmlstr As String, ByVal ctrlname As String, ByVal Eventname As String, Optional ByVal AllowOverride As Boolean = False)
        Dim strQry As String
        Dim dsProdDesc As DataSet
        Dim strACurr, strUnAuDs, strScrpID, strScrpName As String
        Dim strPrevVal, strCurrVal As String
        Dim strBrCode, strBrId, strAcctId, strPrdId As String
        Dim stradd, strAccessdBy, strAccessdDt As String
        Dim StrRetLcl(2) As String
        Dim StrRet(2), StrUnRet(2), StrAddRet(2) As String
        Dim DsHOD, dsSplitAdd, dsSplitAdd2, Dss As New DataSet
        Dim strnonCurDat, StrChkNm, stChkName, strEmployersName, stremployerslnamet, strOcptn As String
        Dim strErr, strErr1, StrErrMsg, strCode, strMsgID As String
        Dim strTitle, strlgname, strPrftn, strEmployedIn As String
        Try
            Dim Ret(2), Strfetch(2) As String
            Dim DsAddRef, DsCntct, DsAdd, dscoapp, dsnonmem, dscaddress, dspaddress, dspaddress2, dscaddress2, dsPresCntct2, DsPresCntct, dsnomAddress, dsnomAddress2, dsnomCntct, dsnomCntct2, DsCoAppBnk, DsCoAppIncm, dsacct As New DataSet
            Dim strAddPurp, strLclUnAuLvls, strLvl As String
            ' strLclRet is a class field; setting "-1" here starts each event as a success unless
            ' a branch below sets "0".
            strLclRet(0) = "-1"
            FnAssgnEvToStr(xmlstr, ColnEntVar, ds)
            objXMLMsg.FuncGetXMLString(xmlstr, ColnEntVar, dsRtn, strerrmsg, _ScrXmlSchema)
            StrBrId = dsRtn.Tables("CUS_tCusMst").Rows(0)("BrID")
            strPrdId = dsRtn.Tables("CUS_tShrAcctMst").Rows(0)("PrdID")
            Dim strPresConstCode As Object
            strPresConstCode = dsRtn.Tables("CUS_tCusMst").Rows(0)("ConstCode")

            Dim strConst, ConsCode, strCons As String
            tranmode1 = objtxn.FuncCreateConnection(strUnqID, strconn)

            Dim IntVaild, inti As Integer
            Dim dsChrgTmp As New DataSet
            Dim dr As DataRow
            Dim strColum, strMandDesc As String

            If (strPresConstCode <> "") And ctrlname = "TXTConstCode" Then
                If strLclRet(0) = "-1" Then
                    dss = objTDll.FnXMLToDS(strLclRet(1))
                    ' "Individual" maps to layout "I" and any other constitution type to "O";
                    ' Fntask uses that value to show or hide the group of individual-only
                    ' controls.
                    If dss.Tables(0).Rows(0)("ConstType") = "Individual" Then
                        strConst = "I"
                    Else
                        strConst = "O"
                    End If
                    dsRtn.Tables("TBLCONTROL").Rows(0)("ConstypeHdn") = dss.Tables(0).Rows(0)("ConstType")
                    If dsRtn.Tables("CUS_tCusMst").Rows(0)("CustomerType") = "Member" Then
                        ' FntaskMember drops and recreates TBLOMTASK, so it must run before
                        ' Fntask, whose rows are then appended. If CustomerType is neither value,
                        ' Fntask writes into the TBLOMTASK that came with the request.
                        FntaskMember(dsRtn, "Mem")
                    ElseIf dsRtn.Tables("CUS_tCusMst").Rows(0)("CustomerType") = "Non Member" Then
                        FntaskMember(dsRtn, "NonMem")
                    End If
                    Fntask(dsRtn, "", strConst)
                Else
                    StrtblNm = "CUS_tCusMst"
                    StrFldNm = "ConstCode"
                    ' FnReadCaption looks up the caption of CUS_tCusMst.ConstCode so that the V002
                    ' message names the field.
                    StrMsgParam = clsXMLMessage.FnReadCaption(_ScrXmlCaption, StrtblNm, StrFldNm)
                    strerrmsg1 = objTDll.FNReadResource("V002", strlang, "MSG")
                    strMandDesc = clsXMLMessage.FnAssgnMsgParam(StrMsgParam, strerrmsg1)
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "V002", "VALIDATION", strMandDesc)
                    strLclRet(1) = strerrmsg
                    strLclRet(0) = "0"
                End If
            End If

            If ctrlname = "CBOCustomerType" Then
                If dsRtn.Tables("CUS_tCusMst").Rows(0)("CustomerType") = "Member" Then
                    FntaskMember(dsRtn, "Mem")
                ElseIf dsRtn.Tables("CUS_tCusMst").Rows(0)("CustomerType") = "Non Member" Then
                    FntaskMember(dsRtn, "NonMem")
                End If
                ' A customer-type change uses the individual layout "I" regardless of the
                ' constitution.
                Fntask(dsRtn, "", "I")
            End If


            If (strPrdId <> "") And ctrlname = "TXTPrdID" Then
                If strLclRet(0) = "-1" Then
                    Dim dss2 As New DataSet
                    Dim strAcctCurrency As String
                    Dim ProposedAmount As Double
                    If dss2.Tables.Count > 0 Then
                        dsRtn.Tables("CUS_tShrAcctMst").Rows(0)("WhetherRepatriate") = dss2.Tables(0).Rows(0)("HasRepatriate")
                        dsRtn.Tables("TBLCONTROL").Rows(0)("ShrType") = dss2.Tables(0).Rows(0)("PrdShrtDesc")
                        If dsRtn.Tables("TBLCONTROL").Rows(0)("ConstypeHdn") = "Individual" Then
                            strConst = "I"
                        Else
                            strConst = "O"
                        End If

                        If dsRtn.Tables("CUS_tCusMst").Rows(0)("CustomerType") = "Member" Then
                            FntaskMember(dsRtn, "Mem")
                        ElseIf dsRtn.Tables("CUS_tCusMst").Rows(0)("CustomerType") = "Non Member" Then
                            FntaskMember(dsRtn, "NonMem")
                        End If

                        Fntask(dsRtn, "", strConst)
                    End If
                    If strChargeID(0) = -1 Then
                        dsChrgTmp = objTDll.FnXMLToDS(strChargeID(1))
                        For inti = 0 To dsChrgTmp.Tables(0).Rows.Count - 1
                            If dsChrgTmp.Tables(0).Rows.Count - 1 = inti Or dsChrgTmp.Tables(0).Rows.Count = 1 Then
                                dsRtn.Tables("CUS_tAcctCharges").Rows(0)("ChargeId") += dsChrgTmp.Tables(0).Rows(inti)("ChargeID")
                            Else
                                dsRtn.Tables("CUS_tAcctCharges").Rows(0)("ChargeId") += dsChrgTmp.Tables(0).Rows(inti)("ChargeID") + "|"
                            End If
                        Next
                    End If
                    strLclRet(0) = "-1"
                Else
                    StrtblNm = "CUS_tShrAcctMst"
                    StrFldNm = "PrdID"
                    StrMsgParam = clsXMLMessage.FnReadCaption(_ScrXmlCaption, StrtblNm, StrFldNm)
                    strerrmsg1 = objTDll.FNReadResource("V002", strlang, "MSG")
                    strMandDesc = clsXMLMessage.FnAssgnMsgParam(StrMsgParam, strerrmsg1)
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "V002", "VALIDATION", strMandDesc)
                    strLclRet(1) = strerrmsg
                    strLclRet(0) = "0"
                End If
            End If
            ' The reply is rebuilt from dsRtn for any control name, including names that match no
            ' branch.
            strLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg)
            Return strLclRet
        Catch ex As Exception
            Throw
        Finally
            objtxn.FuncCloseConnection(strUnqID)
        End Try
    End Function
    ''' <summary>
    ''' Adds TBLOMTASK rows for one group of personal, employment and dependent controls, each row
    ''' carrying enable, visible, read-only, row-hide and clear flags in that argument order. Mode
    ''' "U" or "H" means read-only. Mode "AM" first adds enabled, visible, read-only rows for
    ''' TXTConstCode and TXTPrdID and then takes the editable path. strCons "I" shows the group and
    ''' any other value row-hides it: mode "" with "O" gives enable "n", visible "n" and row-hide
    ''' "y". The DataSet is changed in place, and the function returns Nothing.
    ''' </summary>
    Public Function Fntask(ByVal ds As DataSet, Optional ByVal strmode As String = "", Optional ByVal strCons As String = "I") As DataSet
        Try
            Dim Visiable As Boolean = False

            If strmode = "U" Then
                strmode = "ReadOnly"
            End If
            If strmode = "H" Then
                strmode = "ReadOnly"
            End If
            If strmode = "AM" Then
                FnTaskGroup(ds, "TXTConstCode", "y", "y", "y", "n", "n", Nothing, True)
                FnTaskGroup(ds, "TXTPrdID", "y", "y", "y", "n", "n", Nothing, True)
            End If
            ' Editable mode: the individual layout enables and shows the group, and any other
            ' layout disables and row-hides it.
            If strmode <> "ReadOnly" Then
                If strCons = "I" Then
                    FnTaskGroup(ds, "CBOEducation", "y", "y", "n", "n", "n", Nothing, True)
                    FnTaskGroup(ds, "CBOOccupation", "y", "y", "n", "n", "n", Nothing, True)
                    FnTaskGroup(ds, "CBOProffession", "y", "y", "n", "n", "n", Nothing, True)
                    FnTaskGroup(ds, "CBOEmployedIn", "y", "y", "n", "n", "n", Nothing, True)
                    FnTaskGroup(ds, "CBOGrade", "y", "y", "n", "n", "n", Nothing, True)
                    FnTaskGroup(ds, "TXTEmployersName", "y", "y", "n", "n", "n", Nothing, True)
                    FnTaskGroup(ds, "CBOHeadofthefamily", "y", "y", "n", "n", "n", Nothing, True)
                    FnTaskGroup(ds, "CBOMaritalStatus", "y", "y", "n", "n", "n", Nothing, True)
                    FnTaskGroup(ds, "CBOSurType", "y", "y", "n", "n", "n", Nothing, True)
                    FnTaskGroup(ds, "TXTMemFatHusLName", "y", "y", "n", "n", "n", Nothing, True)
                    FnTaskGroup(ds, "CBOTitle", "y", "y", "n", "n", "n", Nothing, True)
                    FnTaskGroup(ds, "TXTInitial_CUS_tDependentDetl", "y", "y", "n", "n", "n", Nothing, True)
                    FnTaskGroup(ds, "TXTDepndLName", "y", "y", "n", "n", "n", Nothing, True)
                    FnTaskGroup(ds, "CBODepndReln", "y", "y", "n", "n", "n", Nothing, True)
                    FnTaskGroup(ds, "TTDDepndDOB_TEXT", "y", "y", "n", "n", "n", Nothing, True)
                    FnTaskGroup(ds, "DivGRDDetail", "y", "y", "n", "n", "n", Nothing, True)
                    FnTaskGroup(ds, "btnAddToGRDDetail", "y", "y", "n", "n", "n", Nothing, True)
                Else
                    FnTaskGroup(ds, "CBOEducation", "n", "n", "n", "y", "n", Nothing, True)
                    FnTaskGroup(ds, "CBOOccupation", "n", "n", "n", "y", "n", Nothing, True)
                    FnTaskGroup(ds, "CBOProffession", "n", "n", "n", "y", "n", Nothing, True)
                    FnTaskGroup(ds, "CBOEmployedIn", "n", "n", "n", "y", "n", Nothing, True)
                    FnTaskGroup(ds, "CBOGrade", "n", "n", "n", "y", "n", Nothing, True)
                    FnTaskGroup(ds, "TXTEmployersName", "n", "n", "n", "y", "n", Nothing, True)
                    FnTaskGroup(ds, "CBOHeadofthefamily", "n", "n", "n", "y", "n", Nothing, True)
                    FnTaskGroup(ds, "CBOMaritalStatus", "n", "n", "n", "y", "n", Nothing, True)
                    FnTaskGroup(ds, "CBOSurType", "n", "n", "n", "y", "n", Nothing, True)
                    FnTaskGroup(ds, "TXTMemFatHusLName", "n", "n", "n", "y", "n", Nothing, True)
                    FnTaskGroup(ds, "CBOTitle", "n", "n", "n", "y", "n", Nothing, True)
                    FnTaskGroup(ds, "TXTInitial_CUS_tDependentDetl", "n", "n", "n", "y", "n", Nothing, True)
                    FnTaskGroup(ds, "TXTDepndLName", "n", "n", "n", "y", "n", Nothing, True)
                    FnTaskGroup(ds, "CBODepndReln", "n", "n", "n", "y", "n", Nothing, True)
                    FnTaskGroup(ds, "TTDDepndDOB_TEXT", "n", "n", "n", "y", "n", Nothing, True)
                    FnTaskGroup(ds, "DivGRDDetail", "n", "n", "n", "y", "n", Nothing, True)
                    FnTaskGroup(ds, "btnAddToGRDDetail", "n", "n", "n", "y", "n", Nothing, True)
                End If
            Else
                ' Read-only mode: the individual layout shows the group read-only, and any other
                ' layout row-hides it read-only.
                If strCons = "I" Then
                    FnTaskGroup(ds, "CBOEducation", "n", "y", "y", "n", "n", Nothing, True)
                    FnTaskGroup(ds, "CBOOccupation", "n", "y", "y", "n", "n", Nothing, True)
                    FnTaskGroup(ds, "CBOProffession", "n", "y", "y", "n", "n", Nothing, True)
                    FnTaskGroup(ds, "CBOEmployedIn", "n", "y", "y", "n", "n", Nothing, True)
                    FnTaskGroup(ds, "CBOGrade", "n", "y", "y", "n", "n", Nothing, True)
                    FnTaskGroup(ds, "TXTEmployersName", "n", "y", "y", "n", "n", Nothing, True)
                    FnTaskGroup(ds, "CBOHeadofthefamily", "n", "y", "y", "n", "n", Nothing, True)
                    FnTaskGroup(ds, "CBOMaritalStatus", "n", "y", "y", "n", "n", Nothing, True)
                    FnTaskGroup(ds, "CBOSurType", "n", "y", "y", "n", "n", Nothing, True)
                    FnTaskGroup(ds, "TXTMemFatHusLName", "n", "y", "y", "n", "n", Nothing, True)
                    FnTaskGroup(ds, "CBOTitle", "n", "y", "y", "n", "n", Nothing, True)
                    FnTaskGroup(ds, "TXTInitial_CUS_tDependentDetl", "n", "y", "y", "n", "n", Nothing, True)
                    FnTaskGroup(ds, "TXTDepndLName", "n", "y", "y", "n", "n", Nothing, True)
                    FnTaskGroup(ds, "CBODepndReln", "n", "y", "y", "n", "n", Nothing, True)
                    FnTaskGroup(ds, "TTDDepndDOB_TEXT", "n", "y", "y", "n", "n", Nothing, True)
                    FnTaskGroup(ds, "DivGRDDetail", "n", "y", "y", "n", "n", Nothing, True)
                    FnTaskGroup(ds, "btnAddToGRDDetail", "n", "y", "y", "n", "n", Nothing, True)

                Else
                    FnTaskGroup(ds, "CBOEducation", "n", "n", "y", "y", "n", Nothing, True)
                    FnTaskGroup(ds, "CBOOccupation", "n", "n", "y", "y", "n", Nothing, True)
                    FnTaskGroup(ds, "CBOProffession", "n", "n", "y", "y", "n", Nothing, True)
                    FnTaskGroup(ds, "CBOEmployedIn", "n", "n", "y", "y", "n", Nothing, True)
                    FnTaskGroup(ds, "CBOGrade", "n", "n", "y", "y", "n", Nothing, True)
                    FnTaskGroup(ds, "TXTEmployersName", "n", "n", "y", "y", "n", Nothing, True)
                    FnTaskGroup(ds, "CBOHeadofthefamily", "n", "n", "y", "y", "n", Nothing, True)
                    FnTaskGroup(ds, "CBOMaritalStatus", "n", "n", "y", "y", "n", Nothing, True)
                    FnTaskGroup(ds, "CBOSurType", "n", "n", "y", "y", "n", Nothing, True)
                    FnTaskGroup(ds, "TXTMemFatHusLName", "n", "n", "y", "y", "n", Nothing, True)
                    FnTaskGroup(ds, "CBOTitle", "n", "n", "y", "y", "n", Nothing, True)
                    FnTaskGroup(ds, "TXTInitial_CUS_tDependentDetl", "n", "n", "y", "y", "n", Nothing, True)
                    FnTaskGroup(ds, "TXTDepndLName", "n", "n", "y", "y", "n", Nothing, True)
                    FnTaskGroup(ds, "CBODepndReln", "n", "n", "y", "y", "n", Nothing, True)
                    FnTaskGroup(ds, "TTDDepndDOB_TEXT", "n", "n", "y", "y", "n", Nothing, True)
                    FnTaskGroup(ds, "DivGRDDetail", "n", "n", "y", "y", "n", Nothing, True)
                    FnTaskGroup(ds, "btnAddToGRDDetail", "n", "n", "y", "y", "n", Nothing, True)

                End If
            End If

        Catch ex As Exception
            Throw
        End Try

    End Function

    ''' <summary>
    ''' Rebuilds TBLOMTASK from scratch with seven string columns and one blank row, then appends
    ''' rows for the account and repatriation controls. "Mem" shows them, editable or read-only
    ''' according to strmode, and shows the repatriation group only when WhetherRepatriate is "Yes",
    ''' row-hiding it otherwise. "NonMem" row-hides the whole group, and any other value leaves just
    ''' the blank row. Callers run it before Fntask.
    ''' </summary>
    Public Function FntaskMember(ByVal ds As DataSet, _
    Optional ByVal strCusType As String = "", _
    Optional ByVal strmode As String = "") As DataSet
        Try
            Dim Visiable As Boolean = False
            Dim dr As DataRow
            Dim dc As DataColumnCollection
            ' DataTableCollection.Remove by name throws ArgumentException when the table is
            ' absent, so the incoming DataSet must already contain TBLOMTASK.
            ds.Tables.Remove("TBLOMTASK")
            ds.Tables.Add("TBLOMTASK")
            ' After this row is added, Count is 1, so the first FnTaskGroup call with IsNewDataRow
            ' True writes index 1 and the blank row stays at index 0.
            dr = ds.Tables("TBLOMTASK").NewRow()
            ds.Tables("TBLOMTASK").Rows.Add(dr)

            dc = ds.Tables("TBLOMTASK").Columns
            ' FnTaskGroup writes these exact column names, so renaming one breaks each of its
            ' calls.
            dc.Add("CTLID", System.Type.GetType("System.String"))
            dc.Add("ENABLE", System.Type.GetType("System.String"))
            dc.Add("VISIBLE", System.Type.GetType("System.String"))
            dc.Add("READONLY", System.Type.GetType("System.String"))
            dc.Add("ROWHIDE", System.Type.GetType("System.String"))
            dc.Add("CLEARCTL", System.Type.GetType("System.String"))
            dc.Add("FOCUSTOCTRL", System.Type.GetType("System.String"))
            dc = Nothing

            Dim Tsk As String
            Tsk = ""
            If strCusType = "Mem" Then
                Tsk = "ShowMemDet"
            ElseIf strCusType = "NonMem" Then
                Tsk = "HideMemDet"
            Else
                Tsk = ""
            End If
            If strmode = "U" Then
                strmode = "ReadOnly"
            End If
            If strmode = "H" Then
                strmode = "ReadOnly"
            End If
            If Tsk = "ShowMemDet" Then

                If strmode = "ReadOnly" Then
                    FnTaskGroup(ds, "TXTAltID", "n", "y", "n", "n", "n", Nothing, True)
                    FnTaskGroup(ds, "TXTPrdID", "n", "y", "n", "n", "n", Nothing, True)
                    FnTaskGroup(ds, "LBLAcctID", "n", "y", "y", "n", "n", Nothing, True)
                    FnTaskGroup(ds, "CBOWhetherRepatriate", "n", "y", "y", "n", "n", Nothing, True)
                    FnTaskGroup(ds, "CBOAcctCyID", "n", "y", "n", "n", "n", Nothing, True)
                    FnTaskGroup(ds, "CKLChargeId", "n", "y", "n", "n", "n", Nothing, True)
                    ' The Mem path needs a CUS_tShrAcctMst row; its WhetherRepatriate value
                    ' decides whether the repatriation controls are shown or row-hidden.
                    If ds.Tables("CUS_tShrAcctMst").Rows(0)("WhetherRepatriate") = "Yes" Then
                        FnTaskGroup(ds, "TXTPlaceOfLanding", "n", "y", "n", "n", "n", Nothing, True)
                        FnTaskGroup(ds, "TTDDtOfLandingIndia_TEXT", "n", "y", "n", "n", "n", Nothing, True)
                        FnTaskGroup(ds, "TTDDtOfLeaving_TEXT", "n", "y", "n", "n", "n", Nothing, True)
                        FnTaskGroup(ds, "TXTRepatriateCountry", "n", "y", "n", "n", "n", Nothing, True)
                        FnTaskGroup(ds, "TXTConstituent", "n", "y", "n", "n", "n", Nothing, True)
                        FnTaskGroup(ds, "TTFTXTConstituent", "n", "y", "n", "n", "n", Nothing, True)
                    Else
                        FnTaskGroup(ds, "TXTRepatriateCountry", "n", "n", "n", "y", "n", Nothing, True)
                        FnTaskGroup(ds, "TTDDtOfLeaving_TEXT", "n", "n", "n", "y", "n", Nothing, True)
                        FnTaskGroup(ds, "TTDDtOfLandingIndia_TEXT", "n", "n", "n", "y", "n", Nothing, True)
                        FnTaskGroup(ds, "TXTPlaceOfLanding", "n", "n", "n", "y", "n", Nothing, True)
                        FnTaskGroup(ds, "TXTConstituent", "n", "n", "n", "y", "n", Nothing, True)
                        FnTaskGroup(ds, "TTFTXTConstituent", "n", "n", "n", "y", "n", Nothing, True)
                    End If
                Else
                    FnTaskGroup(ds, "TXTAltID", "y", "y", "n", "n", "n", Nothing, True)
                    FnTaskGroup(ds, "TXTPrdID", "y", "y", "n", "n", "n", Nothing, True)
                    FnTaskGroup(ds, "LBLAcctID", "y", "y", "y", "n", "n", Nothing, True)
                    FnTaskGroup(ds, "CBOWhetherRepatriate", "y", "y", "y", "n", "n", Nothing, True)
                    FnTaskGroup(ds, "CBOAcctCyID", "y", "y", "n", "n", "n", Nothing, True)
                    FnTaskGroup(ds, "CKLChargeId", "y", "y", "n", "n", "n", Nothing, True)
                    If ds.Tables("CUS_tShrAcctMst").Rows(0)("WhetherRepatriate") = "Yes" Then
                        FnTaskGroup(ds, "TXTPlaceOfLanding", "y", "y", "n", "n", "n", Nothing, True)
                        FnTaskGroup(ds, "TTDDtOfLandingIndia_TEXT", "y", "y", "n", "n", "n", Nothing, True)
                        FnTaskGroup(ds, "TTDDtOfLeaving_TEXT", "y", "y", "n", "n", "n", Nothing, True)
                        FnTaskGroup(ds, "TXTRepatriateCountry", "y", "y", "n", "n", "n", Nothing, True)
                        FnTaskGroup(ds, "TXTConstituent", "y", "y", "n", "n", "n", Nothing, True)
                        FnTaskGroup(ds, "TTFTXTConstituent", "y", "y", "n", "n", "n", Nothing, True)
                    Else
                        FnTaskGroup(ds, "TXTRepatriateCountry", "y", "n", "n", "y", "n", Nothing, True)
                        FnTaskGroup(ds, "TTDDtOfLeaving_TEXT", "y", "n", "n", "y", "n", Nothing, True)
                        FnTaskGroup(ds, "TTDDtOfLandingIndia_TEXT", "y", "n", "n", "y", "n", Nothing, True)
                        FnTaskGroup(ds, "TXTPlaceOfLanding", "y", "n", "n", "y", "n", Nothing, True)
                        FnTaskGroup(ds, "TXTConstituent", "y", "n", "n", "y", "n", Nothing, True)
                        FnTaskGroup(ds, "TTFTXTConstituent", "y", "n", "n", "y", "n", Nothing, True)
                    End If
                End If
            ElseIf Tsk = "HideMemDet" Then
                ' For non-members, the account and repatriation controls are enabled but invisible
                ' and row-hidden, whatever strmode says.
                FnTaskGroup(ds, "TXTAltID", "y", "n", "n", "y", "n", Nothing, True)
                FnTaskGroup(ds, "TXTPrdID", "y", "n", "n", "y", "n", Nothing, True)
                FnTaskGroup(ds, "LBLAcctID", "y", "n", "y", "y", "n", Nothing, True)
                FnTaskGroup(ds, "CBOWhetherRepatriate", "y", "n", "y", "y", "n", Nothing, True)
                FnTaskGroup(ds, "TXTRepatriateCountry", "y", "n", "n", "y", "n", Nothing, True)
                FnTaskGroup(ds, "TTDDtOfLeaving_TEXT", "y", "n", "n", "y", "n", Nothing, True)
                FnTaskGroup(ds, "TTDDtOfLandingIndia_TEXT", "y", "n", "n", "y", "n", Nothing, True)
                FnTaskGroup(ds, "TXTPlaceOfLanding", "y", "n", "n", "y", "n", Nothing, True)
                FnTaskGroup(ds, "CBOAcctCyID", "y", "n", "n", "y", "n", Nothing, True)
                FnTaskGroup(ds, "TXTConstituent", "y", "n", "n", "y", "n", Nothing, True)
                FnTaskGroup(ds, "CKLChargeId", "y", "n", "n", "y", "n", Nothing, True)
            End If
        Catch ex As Exception
            Throw
        End Try
    End Function
#Region "Functions of UIProperty"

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
#End Region

#Region "Sequence"
    ''' <summary>
    ''' Returns the next number for a sequence purpose. An empty current value leads to initializing
    ''' the purpose with fixed settings and taking its first value with the given prefix and suffix;
    ''' otherwise the next value is taken for strlocation. The Value column of the first row of the
    ''' returned XML is the result, and a result without rows raises an exception.
    ''' </summary>
    Public Function FnSeqNoGen(ByVal strUnqID As String, ByVal Purpose As String, ByVal strlocation As String, Optional ByVal strPrefx As String = "", Optional ByVal strSuffx As String = "") As String
        Dim DsSeq As DataSet
        Dim strSeqNo As String
        Dim strBrCode As String
        Dim brchID As String
        Dim RtnVal As String
        Try
            With objseq
                'To get the current sequence no for the Purpose
                strSeqNo = .GetCurrentValue(strUnqID, Purpose)
                If strSeqNo = "" Then
                    'If current value fails then initialize and get the initialized sequence no
                    .InitializeSeqProperties(strUnqID, Purpose, 1, 1, "", "", 1, "", "", "", "", 0)
                    strSeqNo = .GetNextValue(strUnqID, Purpose, strPrefx, strSuffx)
                    DsSeq = objTDll.FnXMLToDS(strSeqNo)
                    Return DsSeq.Tables(0).Rows(0)("Value")
                Else
                    'To get the Next value of the Purpose other than initialization
                    strSeqNo = .GetNextValue(strUnqID, Purpose, strlocation)
                    DsSeq = objTDll.FnXMLToDS(strSeqNo)
                    Return DsSeq.Tables(0).Rows(0)("Value")
                End If
            End With
        Catch ex As Exception
            Throw
        End Try
    End Function

#End Region

    ''' <summary>
    ''' Writes one control's state into TBLOMTASK. With IsNewDataRow True the target index is Count,
    ''' so a row is appended; otherwise the last row is overwritten, for example index 2 when there
    ''' are 3 rows. An empty table with IsNewDataRow False gives index -1 and raises an exception.
    ''' All seven columns must exist, as FntaskMember creates them, and every caller here passes
    ''' True.
    ''' </summary>
    Public Function FnTaskGroup(ByRef dsTask As DataSet, ByVal CtlID As String, Optional ByVal yRnEnable As Char = Nothing, Optional ByVal yRnVisible As Char = Nothing, Optional ByVal yRnReadOnly As Char = Nothing, Optional ByVal yRnRowHide As Char = Nothing, Optional ByVal yRnClearCtl As Char = Nothing, Optional ByVal FocusToCtlID As String = Nothing, Optional ByVal IsNewDataRow As Boolean = False)
        Try
            Dim i As Integer
            Dim dr As DataRow
            i = dsTask.Tables("TBLOMTASK").Rows.Count - 1
            If IsNewDataRow = True Then
                i = i + 1
                If dsTask.Tables("TBLOMTASK").Rows.Count <= i Then
                    dr = dsTask.Tables("TBLOMTASK").NewRow()
                    dsTask.Tables("TBLOMTASK").Rows.Add(dr)
                End If
            End If
            dsTask.Tables("TBLOMTASK").Rows(i)("CTLID") = CtlID
            ' A Char flag left at Nothing is the zero character, so an omitted flag is written as
            ' "" rather than as a character.
            If Not yRnEnable = Nothing Then
                dsTask.Tables("TBLOMTASK").Rows(i)("ENABLE") = yRnEnable
            Else
                dsTask.Tables("TBLOMTASK").Rows(i)("ENABLE") = ""
            End If
            If Not yRnVisible = Nothing Then
                dsTask.Tables("TBLOMTASK").Rows(i)("VISIBLE") = yRnVisible
            Else
                dsTask.Tables("TBLOMTASK").Rows(i)("VISIBLE") = ""
            End If
            If Not yRnReadOnly = Nothing Then
                dsTask.Tables("TBLOMTASK").Rows(i)("READONLY") = yRnReadOnly
            Else
                dsTask.Tables("TBLOMTASK").Rows(i)("READONLY") = ""
            End If
            If Not yRnRowHide = Nothing Then
                dsTask.Tables("TBLOMTASK").Rows(i)("ROWHIDE") = yRnRowHide
            Else
                dsTask.Tables("TBLOMTASK").Rows(i)("ROWHIDE") = ""
            End If
            If Not yRnClearCtl = Nothing Then
                dsTask.Tables("TBLOMTASK").Rows(i)("CLEARCTL") = yRnClearCtl
            Else
                dsTask.Tables("TBLOMTASK").Rows(i)("CLEARCTL") = ""
            End If
            ' Visual Basic compares a Nothing string equal to "", so both an omitted and an empty
            ' focus id are written as "".
            If Not FocusToCtlID = Nothing Then
                dsTask.Tables("TBLOMTASK").Rows(i)("FOCUSTOCTRL") = FocusToCtlID
            Else
                dsTask.Tables("TBLOMTASK").Rows(i)("FOCUSTOCTRL") = ""
            End If
        Catch ex As Exception
            Throw
        Finally
        End Try
    End Function


#Region "Setting Seqence No"
    ''' <summary>
    ''' Reserves a sequence value: GetNextValue proposes one for the branch and SetNextValue stores
    ''' it. When the store reports Changed other than "0", the value it returns is used instead. If
    ''' the first result has no table or no row, the function returns Nothing, and a store result
    ''' without a row raises an exception.
    ''' </summary>
    Private Function FnSetAutoNum(ByVal strUnqID As String, ByVal strPurpose As String, ByVal strBrID As String)
        Try
            Dim DttSetSeq As New DataSet
            Dim DttGetSeq As New DataSet
            Dim SeqVal As String
            With objseq
                DttSetSeq = objTDll.FnXMLToDS(.GetNextValue(strUnqID, strPurpose, strBrID))
                If DttSetSeq.Tables.Count > 0 Then
                    If DttSetSeq.Tables(0).Rows.Count > 0 Then
                        SeqVal = DttSetSeq.Tables(0).Rows(0)("Value")
                        DttGetSeq = objTDll.FnXMLToDS(.SetNextValue(strUnqID, SeqVal, strPurpose, "", strBrID))
                        If Not DttGetSeq.Tables(0).Rows(0)("Changed") = "0" Then
                            SeqVal = DttGetSeq.Tables(0).Rows(0)("Value")
                        End If
                        Return SeqVal
                    End If
                End If
            End With
        Catch ex As Exception
            Throw
        Finally
        End Try
    End Function

    ''' <summary>
    ''' Reads the next sequence value for the location in the shared StrBrId field without storing
    ''' it through SetNextValue. If the result has no rows it returns Nothing, and a result without
    ''' any table raises an exception.
    ''' </summary>
    Private Function FnGetAutoNum(ByVal strUnqID As String, ByVal strPurpose As String)
        Try
            Dim DttSetSeq As New DataSet
            Dim DttGetSeq As New DataSet
            Dim SeqVal As String
            With objseq
                DttSetSeq = objTDll.FnXMLToDS(.GetNextValue(strUnqID, strPurpose, StrBrId))
                If DttSetSeq.Tables(0).Rows.Count > 0 Then
                    SeqVal = DttSetSeq.Tables(0).Rows(0)("Value")
                    Return SeqVal
                End If
            End With
        Catch ex As Exception
            Throw
        Finally
        End Try
    End Function

#End Region

#Region "XMl"
    ''' <summary>
    ''' Stamps audit and approval columns into the ITEMDET table of an address XML according to
    ''' Oprtn and returns the XML in attribute format. For "NC", "GC" and "A", a FnChkApprv result
    ''' of "0" marks the record approved by "Auto". Otherwise "NC" and "GC" mark it for editing, and
    ''' "A" approves it without approver stamps. "MC" adds only modifier stamps, and CRTDBY and
    ''' CRTDDT are stamped for any operation unless they are empty.
    ''' </summary>
    Private Function FnAssignAddsToDS(ByVal Purp As String, ByVal KeyFldID As String, ByVal SubID As String, ByVal strAddsXml As String, ByVal AccessdDt As String, ByVal AccessdBy As String, ByVal Oprtn As String) As String

        Try
            Dim DsAdds As New DataSet
            Dim StrUnchk As String
            Dim TblColn As New DataTable
            DsAdds = objTDll.FnXMLToDS(strAddsXml)
            Dim strtmp() As String
            strtmp = New String(2) {}
            If Oprtn = "NC" Or Oprtn = "GC" Then
                strtmp = objuna.FnChkApprv(strUnqID, StrMnuId)
                If strtmp(0) = "0" Then
                    Call FnAssignToDS(DsAdds, "LSTAPPRVDBY", "Auto", "ITEMDET")
                    Call FnAssignToDS(DsAdds, "LSTAPPRVDDT", AccessdDt, "ITEMDET")
                    Call FnAssignToDS(DsAdds, "APPROVE", "Y", "ITEMDET")
                    Call FnAssignToDS(DsAdds, "REJECT", "N", "ITEMDET")
                    Call FnAssignToDS(DsAdds, "SENDTOEDIT", "N", "ITEMDET")
                Else
                    ' FnAssignToDS skips empty values, so these "" assignments add the column when
                    ' it is missing but leave it null.
                    Call FnAssignToDS(DsAdds, "LSTAPPRVDBY", "", "ITEMDET")
                    Call FnAssignToDS(DsAdds, "LSTAPPRVDDT", "", "ITEMDET")
                    Call FnAssignToDS(DsAdds, "APPROVE", "N", "ITEMDET")
                    Call FnAssignToDS(DsAdds, "REJECT", "", "ITEMDET")
                    Call FnAssignToDS(DsAdds, "SENDTOEDIT", "Y", "ITEMDET")
                End If
                Call FnAssignToDS(DsAdds, "PURPOSE", Purp, "ITEMDET")
                Call FnAssignToDS(DsAdds, "ID", KeyFldID, "ITEMDET")
                Call FnAssignToDS(DsAdds, "SUBID", SubID, "ITEMDET")
            ElseIf Oprtn = "MC" Then
                Call FnAssignToDS(DsAdds, "LSTMODBY", AccessdBy, "ITEMDET")
                Call FnAssignToDS(DsAdds, "LSTMODDT", AccessdDt, "ITEMDET")


            ElseIf Oprtn = "A" Then
                strtmp = objuna.FnChkApprv(strUnqID, StrMnuId)
                If strtmp(0) = "0" Then
                    Call FnAssignToDS(DsAdds, "LSTAPPRVDBY", "Auto", "ITEMDET")
                    Call FnAssignToDS(DsAdds, "LSTAPPRVDDT", AccessdDt, "ITEMDET")
                    Call FnAssignToDS(DsAdds, "APPROVE", "Y", "ITEMDET")
                    Call FnAssignToDS(DsAdds, "REJECT", "N", "ITEMDET")
                    Call FnAssignToDS(DsAdds, "SENDTOEDIT", "N", "ITEMDET")
                Else
                    Call FnAssignToDS(DsAdds, "APPROVE", "Y", "ITEMDET")
                    Call FnAssignToDS(DsAdds, "REJECT", "N", "ITEMDET")
                    Call FnAssignToDS(DsAdds, "SENDTOEDIT", "N", "ITEMDET")
                End If

                Call FnAssignToDS(DsAdds, "PURPOSE", Purp, "ITEMDET")
                Call FnAssignToDS(DsAdds, "ID", KeyFldID, "ITEMDET")
                Call FnAssignToDS(DsAdds, "SUBID", SubID, "ITEMDET")

            End If
            Call FnAssignToDS(DsAdds, "CRTDBY", AccessdBy, "ITEMDET")
            Call FnAssignToDS(DsAdds, "CRTDDT", AccessdDt, "ITEMDET")
            StrUnchk = objTDll.FnXMLInAttrFrmt(DsAdds)
            Return StrUnchk
        Catch ex As Exception
            Throw
        End Try

    End Function
#End Region

#Region "Assign fields"
    ''' <summary>
    ''' Sets a column in the table named by TblNumber and adds it as a string column when absent.
    ''' The string argument looks the table up by name, so the default "0" finds a table named "0",
    ''' not the first table. An empty ItmVal never overwrites a value.
    ''' </summary>
    Private Function FnAssignToDS(ByRef DSet As DataSet, ByVal ItmName As String, ByVal ItmVal As String, Optional ByVal TblNumber As String = "0")
        Dim intRow As Integer
        Try
            If Not DSet.Tables(TblNumber).Columns.Contains(ItmName) Then
                DSet.Tables(TblNumber).Columns.Add(ItmName, Type.GetType("System.String"))
                ' A newly added column is filled in each row of the table.
                For intRow = 0 To DSet.Tables(TblNumber).Rows.Count - 1
                    If Not ItmVal = "" Then
                        DSet.Tables(TblNumber).Rows(intRow)(ItmName) = ItmVal.ToString
                    End If
                Next
            Else
                If Not ItmVal = "" Then
                    DSet.Tables(TblNumber).Rows(inti)(ItmName) = ItmVal.ToString
                End If
            End If
        Catch ex As Exception
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Adds a string column to the first table and sets it in the first row. Columns.Add throws
    ''' DuplicateNameException when the column already exists, and an empty table raises an
    ''' exception on the row access.
    ''' </summary>
    Private Function FnAssignToDSAdd(ByRef DSet As DataSet, ByVal ItmName As String, ByVal ItmVal As String)
        Try
            DSet.Tables(0).Columns.Add(ItmName, Type.GetType("System.String"))
            DSet.Tables(0).Rows(0)(ItmName) = ItmVal.ToString
        Catch ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Works like FnAssignToDS, but when the column already exists it writes the value into each
    ''' row. The table is also looked up by name, with the same default "0", and empty values are
    ''' skipped.
    ''' </summary>
    Private Function FnAssignToDSApp(ByRef DSet As DataSet, ByVal strItmName As String, ByVal strItmVal As String, Optional ByVal StrTblNum As String = "0")
        Dim anmExistsFlg As Boolean = False
        Try
            Dim intIdx As Integer
            For intIdx = 0 To DSet.Tables(StrTblNum).Columns.Count - 1
                If DSet.Tables(StrTblNum).Columns(intIdx).ColumnName = strItmName Then
                    anmExistsFlg = True
                    Exit For
                End If
            Next
            If Not anmExistsFlg Then
                DSet.Tables(StrTblNum).Columns.Add(strItmName, Type.GetType("System.String"))
            End If
            For intIdx = 0 To DSet.Tables(StrTblNum).Rows.Count - 1
                If Not strItmVal = "" Then
                    DSet.Tables(StrTblNum).Rows(intIdx)(strItmName) = strItmVal.ToString
                End If
            Next
        Catch ex As Exception
            Throw
        Finally
        End Try
    End Function
#End Region

End Class
End Namespace
