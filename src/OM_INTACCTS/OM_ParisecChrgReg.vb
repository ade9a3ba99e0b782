' Serves one data-entry screen, driven by an operation tag read from the incoming screen XML. Each
' public entry point parses the XML into the shared dsRtn dataset and the ColnEntVar environment
' collection. It opens a database connection keyed by strUnqID, calls the data-access layer and
' the unauthorized-record queue, and closes the connection in a Finally block. The result is
' usually a two-slot string array: a status, where "-1" means success, and the screen XML
' re-serialised with any messages. FntaskMember, Fntask and FnTaskGroup fill the TBLOMTASK table,
' which tells the screen which controls to enable, show, lock or hide.
Namespace OM_INTACCTS
Public Class  OM_ParisecChrgReg 
    Dim objBbkConfig As New WELNONOFRW.FRW.CBS_Config.CBS_Config
    Dim objBL As New INTACCTS.BL.BL_PariSecChrgReg
    Dim objdraft As New WELNONOFRW.FRW.TTDraft.DAL_Draft
    Dim objDAL As New INTACCTS.DAL.DAL_PariSecChrgReg
    Dim ObjWELNONO As New DAL_WELNONO.clsWELNONO
    Dim objTDll As New WELNONOFRW.FRW.TTDeveloper.StrManip
    Dim objTheDll As New WELNONOFRW.FRW.TTDeveloper.StrManip
    Dim objWELNONOGEN As New WELNONOGEN.clsWELNONOGEN
    Dim objXMLMsg As New WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage
    Dim objtxn As New TTDataAccess.FRW.TTDataAccess.DAComCon
    Dim strUsrID As String
    Dim strLogDtTime As String
    Dim objsys As New DAL_WELNONO.clsWELNONO
    Dim objseq As New WELNONOFRW.FRW.TTSeqCreator.DAComCon_SeqCreator
    Dim objuna As New WELNONOFRW.FRW.TTUnAuthorized.TTUnAuthorized
    Dim objBSGen As New WELNONOGEN.clsWELNONOGEN
    Dim objadd As New INTACCTS.DAL.DAL_LoanMasterEntry
    Dim objTTDepr As New WELNONOFRW.FRW.TTDeveloper.StrManip
    Dim objBSyGen As New WELNONOGEN.clsWELNONOGEN
    Dim objUnAuth As New WELNONOFRW.FRW.TTUnAuthorized.TTUnAuthorized
    Dim objBConfg As New WELNONOFRW.FRW.CBS_Config.CBS_Config
    ''' <summary>
    ''' Environment entries parsed from the screen XML by FuncGetXMLString. FnRtnEntColValue reads
    ''' "ev..." keys from it and FnChngEntColValues writes them back before the XML is rebuilt. It
    ''' is a class field, so every method on one instance shares the same parse.
    ''' </summary>
    Dim ColnEntVar() As Collection
    Dim _ParentMnuId, _ScrXmlSchema, _ParentXML, strScrChangXML As String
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
    Dim StrCommitFld As String
    Dim stradd As String
    Dim strCrtdDtTime As String
    Dim strerrmsg As String
    Dim strlang As String
    Dim strTblName As String
    Dim strOPRTN As String
    ''' <summary>
    ''' Key that names the connection, and the transaction on it, inside objtxn. FnAssgnEvToStr
    ''' builds it from user, menu and timestamp, and FnDeleteFrmDB rebuilds it from its own
    ''' environment reads. The create, commit, rollback and close calls must all pass the same
    ''' string.
    ''' </summary>
    Dim strUnqID As String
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
    ''' <summary>
    ''' Main screen dataset shared by all entry points. Each call refills it from its own XML, and
    ''' FuncSetXMLString serialises it for the reply, so anything a method writes into it shows up
    ''' on the screen.
    ''' </summary>
    Dim dsRtn As New DataSet
    Dim dsBy As New DataSet
    Dim ds As New DataSet
    Dim DsSel As New DataSet
    Dim dss As New DataSet
    Dim dsdraft As New DataSet
    Dim dsChrgTmp As New Dataset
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
    ''' Shared three-slot reply array: slot 0 holds the status and slot 1 the reply XML. It is a
    ''' field, so a slot a method does not assign keeps whatever the previous call on this instance
    ''' left there.
    ''' </summary>
    Dim StrRet(2) As String
    ''' <summary>
    ''' strLclRet is replaced by whichever array the DAL or queue call returns, so its length and
    ''' contents depend on the last callee. FnSetToDB and FnFetchFrmDB sometimes return it in place
    ''' of StrRet.
    ''' </summary>
    Dim StrUnRet(2), StrAddRet(2), StrRetLcl(2), strChargeID(2), Ret(2), RetDesc(2), strLclRet(2), strAppRet(2), StrSelChkLstItems() As String
    Dim inti As Integer
    Dim IntVald As Integer
    Dim strScrMVal, stropbrid, strBusnOprt As String

    ''' <summary>
    ''' Parses the XML twice: first into a scratch dataset to load the environment fields, then into
    ''' dsRtn. It stamps the user's branch into TBLCONTROL.OprBrID and returns "-1" with the rebuilt
    ''' XML. No database connection is opened.
    ''' </summary>
    Public Function FnInitPage(ByVal strXml As String, Optional ByVal AllowOverride As Boolean = False) As String()
        Dim dsScr As New Dataset
        Dim strScrParams(2) As String
        Try
            dsScr.DataSetName = "DETAIL"
            FnAssgnEvToStr(strXml, ColnEntVar, dsScr)
            objXMLMsg.FuncGetXMLString(strXml, ColnEntVar, dsRtn, strerrmsg, _ScrXmlSchema)
            ' Fails unless the schema yields a TBLCONTROL table with at least one row and an
            ' OprBrID column.
            dsRtn.Tables("TBLCONTROL").Rows(0).Item("OprBrID") = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evBrId")
            strScrParams(0) = "-1"
            strScrParams(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg)
            Return strScrParams
        Catch ex As Exception
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Plain accessor. No method shown here reads _ParentScrId.
    ''' </summary>
    Property ParentScrId() As String
        Get
            Return _ParentScrId
        End Get
        Set(ByVal Value As String)
            _ParentScrId = Value
        End Set
    End Property
    Property ParentMnuId() As String
        Get
            Return _ParentMnuId
        End Get
        Set(ByVal Value As String)
            _ParentMnuId = Value
        End Set
    End Property
    Property ParentXML() As String
        Get
            Return _ParentXML
        End Get
        Set(ByVal Value As String)
            _ParentXML = Value
        End Set
    End Property
    ''' <summary>
    ''' Loads the shared environment fields that the other methods rely on, so it must run before
    ''' any connection call. The Coln argument is not read; results go to ColnEntVar and to the
    ''' string fields directly.
    ''' </summary>
    Private Function FnAssgnEvToStr(ByVal strXML As String, ByRef Coln() As Collection, ByRef DS As DataSet)
        Try
            objXMLMsg.FuncGetXMLString(strXML, ColnEntVar, DS, strerrmsg, _ScrXmlSchema)
            ' The connection string comes from configuration, not from the XML, so every call on
            ' an instance uses the same database.
            strconn = objBbkConfig.GetCnStr
            StrMnuId = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evMnuId")
            strCrtdBy = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evUsrId")
            strCrtdDtTime = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evDateTime")
            strlang = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evUsrBrwLang")
            strOPRTN = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evOprtnTag")
            StrOprBrId = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evBrId")
            strScrID = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evScrId")
            ' Example: user "AB", menu "M7" and timestamp "X Y" give "ABM7X Y", and the Replace
            ' below turns that into "ABM7XY". An empty environment entry simply adds nothing to
            ' the key.
            strUnqID = strCrtdBy & StrMnuId & strCrtdDtTime
            strUnqID = Replace(strUnqID, " ", "")
        Catch ex As Exception
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Write entry point, branching on strOPRTN: "NC"/"GC" create, "MC" modify, "A" approve, "R"
    ''' reject. Each branch queues, updates or clears the unauthorized record for the key in SlNo,
    ''' calls the matching DAL routine and appends one message code. The AllowOverride argument is
    ''' not used in the shown body.
    ''' </summary>
    Public Function FnSetToDB(ByVal strXml As String, ByVal AllowOverride As String) As String()
        Dim dssSet As DataSet
        Dim dsTab As DataSet
        Dim dsNewSet As DataSet
        Dim dsAddSet As DataSet
        Dim strScrParams(), strOpnOpType, retFlag, strLctype As String
        Dim ChkFlg, ChkCls, ChkFls, strbrid, strCustType As String
        Dim BusnDt As String
        Dim Totamt As String
        Dim USRTR, strAllowFrZone As String
        Dim strTxnID As String
        Dim strSellerCode As String
        Dim strUnAuthFlag As String
        Try
            strScrParams = New String(2) {}
            dsNewSet = New DataSet
            dsAddSet = New DataSet
            dssSet = New DataSet
            dsTab = New DataSet

            retFlag = "0"
            ' StrCommitFld stays "-1" in every path shown but an exception. The Finally block
            ' therefore commits on strUnqID, or rolls back after an exception, and then closes
            ' the connection.
            StrCommitFld = "-1"

            ' FnAssgnEvToStr must come first. It sets strconn, strlang, strOPRTN and strUnqID,
            ' which the rest of this method and the Finally block depend on.
            FnAssgnEvToStr(strXml, ColnEntVar, ds)
            objXMLMsg.FuncGetXMLString(strXml, ColnEntVar, dsRtn, strerrmsg, _ScrXmlSchema)

            ' Built exactly as FnAssgnEvToStr builds strUnqID, spaces removed included. So the
            ' connection opened under strTxnID is the one the Finally block commits and closes
            ' under strUnqID.
            strTxnID = strCrtdBy & StrMnuId & strCrtdDtTime
            strTxnID = Replace(strTxnID, " ", "")

            Dim strTranBrId As String
            ' One SlNo value from the first table serves as the record key, the display field, the
            ' seller code and the branch argument. A missing SlNo column or an empty first table
            ' throws here, before any connection exists.
            strTranBrId = dsRtn.Tables(0).Rows(0).Item("SlNo")
            strScrMnVal = dsRtn.Tables(0).Rows(0).Item("SlNo")
            strTblName = dsRtn.Tables(0).TableName
            StrDispFld = dsRtn.Tables(0).Rows(0).Item("SlNo")
            strSellerCode = dsRtn.Tables(0).Rows(0).Item("SlNo")
            ' Taken from evScrId. A non-empty value makes the create and modify paths route the
            ' queue entry through the parent menu id before the screen's own menu id.
            _ParentMnuId = objBSyGen.FnRtnEntColValue(ColnEntVar, "evScrId")
            BusnDt = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBusnsDt")
            strbrid = objBSyGen.FnRtnEntColValue(ColnEntVar, "evUsrId")

            tranmode1 = objtxn.FuncCreateConnection(strTxnID, strconn)

            'Transaction Begin
            If strOPRTN = "NC" Or strOPRTN = "GC" Then
                Dim strNewScrXml As String
                tranmode2 = objtxn.FuncBeginTransaction(strTxnID, TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.ReadCommitted)
                strNewScrXml = objTDll.FnDSToXML(dsRtn)
                If _ParentMnuId <> "" Then
                    ' A "0" from the fetch means no queued entry exists yet for this key and
                    ' branch under the parent menu, so one is inserted holding the screen XML.
                    Ret = objuna.FnFetchFrmUnAuth(strTxnID, _ParentMnuId, strScrMnVal, StrOprBrId)
                    If Ret(0) = "0" Then
                        Ret = objuna.FnInsertUnAuth(strTxnID, _ParentMnuId, strScrMnVal, StrOprBrId, StrDispFld, strbrid, BusnDt, strNewScrXml)
                    End If

                End If
                Totamt = "Y"
                ' The whole dsRtn XML goes to the DAL, with SlNo passed as the branch argument.
                strLclRet = objDAL.FuncCrd_sINTPariSecChrgReg(dsRtn.GetXml, strTranBrId, strTxnID)
                ' A "-1" from the DAL (nothing written) rolls back the queue entry and answers "0"
                ' with E001; otherwise strLclRet(0) is "-1" with P006.
                If strLclRet(0) = "-1" Then
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "E001", "ERROR", objTDll.FNReadResource("E001", strlang, "MSG"), "")
                    strLclRet(0) = "0"
                    objtxn.FuncRollbackTransaction(strTxnID)
                Else
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P006", "Process", objTDll.FNReadResource("P006", strlang, "MSG"), "")
                    strLclRet(0) = "-1"
                End If
            ElseIf strOPRTN = "MC" Then

                ' The screen is serialised twice into two separate strings: one for the
                ' unauthorized queue, one for the DAL update.
                Dim strModScrXml As String
                Dim strdsrtn As String
                strModScrXml = objTDll.FnDSToXML(dsRtn)
                strdsrtn = objTDll.FnDSToXML(dsRtn)
                If _ParentMnuId <> "" Then
                    ' The screen's own queued entries for this key are removed first, so the entry
                    ' inserted below replaces them rather than adding a second one.
                    strLclRet = objuna.FnDelUnAuthRecs(strTxnID, StrMnuId, strScrMnVal, strlang)
                    strLclRet = objUnAuth.FnFetchFrmUnAuth(strTxnID, _ParentMnuId, strScrMnVal, StrOprBrId)
                    If strLclRet(0) = "0" Then
                        ' Tries the parent menu first. If that insert answers "-1", it inserts
                        ' again under the screen's own menu id. When the parent fetch finds an
                        ' existing entry, only the own-menu insert runs.
                        strLclRet = objUnAuth.FnInsertUnAuth(strTxnID, _ParentMnuId, strScrMnVal, StrOprBrId, strSellerCode, strCrtdBy, BusnDt, strModScrXml)
                        If strLclRet(0) = "-1" Then
                            strLclRet = objUnAuth.FnInsertUnAuth(strTxnID, StrMnuId, strScrMnVal, StrOprBrId, strSellerCode, strCrtdBy, BusnDt, strModScrXml)
                            If strLclRet(0) <> "-1" Then
                                strUnAuthFlag = "0"
                            End If
                        Else
                            strUnAuthFlag = "0"
                        End If
                    Else
                        strLclRet = objUnAuth.FnInsertUnAuth(strTxnID, StrMnuId, strScrMnVal, StrOprBrId, strSellerCode, strCrtdBy, BusnDt, strModScrXml)
                        If strLclRet(0) <> "-1" Then
                            strUnAuthFlag = "0"
                        End If
                    End If
                Else
                    strLclRet = objUnAuth.FnInsertUnAuth(strTxnID, StrMnuId, strScrMnVal, StrOprBrId, strSellerCode, strCrtdBy, BusnDt, strModScrXml)
                    If strLclRet(0) <> "-1" Then
                        strUnAuthFlag = "0"
                    End If
                End If

                strLclRet = objDAL.FuncCrd_sUpdPariSecChrgReg(strdsrtn, strTxnID, strTranBrId)
                ' For the update, "-1" from the DAL leads to commit with P001, and any other value
                ' leads to rollback with E001. StrRet(0) is "-1" on commit and "0" on rollback.
                If strLclRet(0) = "-1" Then
                    StrRet(0) = "-1"
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P001", "Process", objTDll.FNReadResource("P001", strlang, "MSG"), "")
                    objtxn.FuncCommitTransaction(strTxnID)
                Else
                    StrRet(0) = "0"
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "E001", "Error", objTDll.FNReadResource("E001", strlang, "MSG"), "")
                    objtxn.FuncRollbackTransaction(strTxnID)
                End If

                StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg)
                Return StrRet
            ElseIf strOPRTN = "A" Then
                ' Approval path. This objUnAuth is a new local instance that hides the class field
                ' of the same name for the rest of the branch.
                Dim strAppOpnOpType As String
                Dim strAprDS As String
                Dim strAprRet() As String
                strAprDS = objTDll.FnDSToXML(dsRtn)
                Dim objUnAuth As New WELNONOFRW.FRW.TTUnAuthorized.TTUnAuthorized
                Dim dsTmp As New DataSet
                Dim objTDllApr As New WELNONOFRW.FRW.TTDeveloper.StrManip
                ' FnApprove answers "1" when the record can be approved now. Codes "2" to "5" map
                ' below to a message and no data change. For "1", strAppOpnOpType stays unset, and
                ' VB treats an unset string as equal to "", so the check at the end adds no second
                ' message.
                strAprRet = objUnAuth.FnApprove(strTxnID, StrMnuId, strScrMnVal, StrOprBrId, strCrtdBy, BusnDt)
                If strAprRet(0) = "1" Then
                    ' A "-1" from ApprovePariPassu counts as failure here and rolls back. Any
                    ' other answer deletes the queued entries and commits with P003.
                    strLclRet = objDAL.ApprovePariPassu(strTxnID, strScrMnVal, strAprDS)
                    If strLclRet(0) = "-1" Then
                        StrRet(0) = "0"
                        strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "E001", "Error", objTDll.FNReadResource("E001", strlang, "MSG"), "")
                        objtxn.FuncRollbackTransaction(strTxnID)
                    Else
                        strLclRet = objUnAuth.FnDelUnAuthRecs(strTxnID, StrMnuId, strScrMnVal, strlang)
                        StrRet(0) = "-1"
                        strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P003", "Process", objTDll.FNReadResource("P003", strlang, "MSG"), "")
                        objtxn.FuncCommitTransaction(strTxnID)
                    End If
                Else
                    ' Example: an answer of "3" selects P007, so the reply carries status "0" and
                    ' that message. An answer outside "1" to "5" appends nothing and leaves
                    ' StrRet(0) as the previous call set it.
                    If strAprRet(0) = "2" Then
                        strAppOpnOpType = "P014"
                    ElseIf strAprRet(0) = "3" Then
                        strAppOpnOpType = "P007"
                    ElseIf strAprRet(0) = "4" Then
                        strAppOpnOpType = "V040"
                    ElseIf strAprRet(0) = "5" Then
                        strAppOpnOpType = "P008"
                    End If
                End If
                If strAppOpnOpType <> "" Then
                    StrRet(0) = "0"
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, strAppOpnOpType, "Process", objTDllApr.FNReadResource(strAppOpnOpType, strlang, "MSG"), "")
                End If
                StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg)
                Return StrRet
            ElseIf strOPRTN = "R" Then
                ' Reject mirrors approve without the FnApprove gate: "-1" from the DAL rolls back
                ' with E001. Otherwise the queued entries are deleted and the change is committed
                ' with P004.
                Dim strRejDS As String
                strRejDS = objTDll.FnDSToXML(dsRtn)
                strLclRet = objDAL.FnRejectPariPassu(strTxnID, strScrMnVal, strRejDS)
                If strLclRet(0) = "-1" Then
                    StrRet(0) = "0"
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "E001", "Error", objTDll.FNReadResource("E001", strlang, "MSG"), "")
                    objtxn.FuncRollbackTransaction(strTxnID)
                Else
                    strLclRet = objuna.FnDelUnAuthRecs(strTxnID, StrMnuId, strScrMnVal, strlang)
                    StrRet(0) = "-1"
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P004", "Process", objTDll.FNReadResource("P004", strlang, "MSG"), "")
                    objtxn.FuncCommitTransaction(strTxnID)
                End If
                StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg)
                Return StrRet
            End If
            ' Only the "NC"/"GC" branch, or an unrecognised tag, reaches here. The array returned
            ' is the DAL's own, with slot 1 overwritten by the reply XML.
            strLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg)
            Return strLclRet
        Catch ex As Exception
            ' Marking the flag "0" makes the Finally block roll back instead of commit before the
            ' exception propagates.
            StrCommitFld = "0"
            Throw
        Finally
            ' Runs on every exit, including the returns inside the branches, so the connection is
            ' always closed. On the "MC", "A" and "R" paths the transaction was already committed
            ' or rolled back before this second call.
            If StrCommitFld = "-1" Then
                objtxn.FuncCommitTransaction(strUnqID)
            Else
                objtxn.FuncRollbackTransaction(strUnqID)
            End If
            objtxn.FuncCloseConnection(strUnqID)
        End Try
    End Function
    ''' <summary>
    ''' Reads the business date and the branch, product and account of the first customer and
    ''' share-account rows. It sets the shared StrBrId and strPrdId fields, which FnGetAutoNum and
    ''' FnRtnListItem read. Both tables must have at least one row.
    ''' </summary>
    Public Function FnChkChildApproval(ByVal strUnqID As String, ByVal ds As DataSet, ByRef strLclRet() As String) As String()
        Dim intRows, inti As Integer
        Dim strAcct, BusnsDt As String
        Dim strRet() As String
        Try
            strRet = New String(2) {}
            BusnsDt = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evBusnsDt")
            StrBrId = ds.Tables("CUS_tCusMst").Rows(0).Item("BrID")
            strPrdId = ds.Tables("CUS_tShrAcctMst").Rows(0).Item("PrdID")
            strAcct = ds.Tables("CUS_tShrAcctMst").Rows(0).Item("AcctID")
            ' A caller's "0" status means slot 1 already holds message text, and that text becomes
            ' the current message string.
            If strLclRet(0) = "0" Then
                strerrmsg = strLclRet(1)
            End If
            Dim dsTmp As New Dataset
            If strRet(0) = "0" Then
                dsTmp = objTDll.FnXMLToDS(strRet(1), "")
                intRows = dsTmp.Tables(0).Rows.Count - 1
                For inti = 0 To intRows
                    strLclRet(0) = strRet(0)
                    strerrmsg1 = objTDll.FNReadResource(dsTmp.Tables(0).Rows(inti).Item("ERRORNO"), strlang, "MSG")
                    Dim sMsgParam As String
                    sMsgParam = WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage.FnAssgnMsgParam(CStr(dsTmp.Tables(0).Rows(inti).Item("VALUE")), strerrmsg1)
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, CStr(dsTmp.Tables(0).Rows(inti).Item("ERRORNO")), "ERROR", sMsgParam, "")
                    strLclRet(1) = strerrmsg
                Next
            End If
        Catch ex As Exception
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Read entry point, branching on strOPRTN: "M" loads for modify, "N" assigns a new number, "G"
    ''' loads a draft, "U" loads a queued record and "V" views. Most branches fill TBLCONTROL in
    ''' dsRtn and end at the common serialisation below. The connection is closed in Finally, and no
    ''' transaction is opened here.
    ''' </summary>
    Public Function FnFetchFrmDB(ByVal strXml As String, Optional ByVal AllowOverride As Boolean = False) As String()
        Dim dtNew As DataTable
        Dim strCustType, strAcctCls As String
        Dim dsTab As DataSet
        Dim strAddrRet() As String
        Dim DRW As DataRow
        Try
            FnAssgnEvToStr(strXml, ColnEntVar, ds)
            objXMLMsg.FuncGetXMLString(strXml, ColnEntVar, dsRtn, strerrmsg, _ScrXmlSchema)
            ' SlNo from the first table is the record key; the control table's SlNo is kept as
            ' display and operation values. Both tables need one row or this throws.
            strSlNo = dsRtn.Tables(0).Rows(0).Item("SlNo")
            strScrMnVal = dsRtn.Tables(0).Rows(0).Item("SlNo")
            strBusnOprt = dsRtn.Tables("TBLCONTROL").Rows(0).Item("SlNo")
            strTblName = dsRtn.Tables(0).TableName
            StrDispFld = dsRtn.Tables("TBLCONTROL").Rows(0).Item("SlNo")
            tranmode1 = objtxn.FuncCreateConnection(strUnqID, strconn)

            If strOPRTN = "M" Then
                objBL.ScrXmlSchema = _ScrXmlSchema
                ' A "-1" from this check means the record may be modified. Any other value returns
                ' status "0" with V194 and does not load the record.
                strAcctCls = objDAL.FnWhetherForModifyPariPassu(strUnqID, strSlNo)
                If strAcctCls = "-1" Then
                    ' On "-1" the first row of the returned "table" supplies nine display fields.
                    ' If that table has no rows, Rows(0) throws.
                    strLclRet = objDAL.FuncCrd_sViewPariSecChrgReg(strUnqID, strSlNo, AllowOverride)
                    If strLclRet(0) = "-1" Then
                        dsTab = New DataSet()
                        dsAdd = New DataSet()
                        dsAdd = objTDll.FnXMLToDS(strLclRet(1), "")
                        DRW = dsRtn.Tables("TBLCONTROL").Rows(0)
                        dsRtn.Tables("TBLCONTROL").Rows(0).Item("Brid") = dsAdd.Tables("table").Rows(0).Item("Brid")
                        dsRtn.Tables("TBLCONTROL").Rows(0).Item("ReffNo") = dsAdd.Tables("table").Rows(0).Item("ReffNo")
                        dsRtn.Tables("TBLCONTROL").Rows(0).Item("Name") = dsAdd.Tables("table").Rows(0).Item("Name")
                        dsRtn.Tables("TBLCONTROL").Rows(0).Item("LnAmtSanc") = dsAdd.Tables("table").Rows(0).Item("LnAmtSanc")
                        dsRtn.Tables("TBLCONTROL").Rows(0).Item("Describe") = dsAdd.Tables("table").Rows(0).Item("Describe")
                        dsRtn.Tables("TBLCONTROL").Rows(0).Item("NatureChrg") = dsAdd.Tables("table").Rows(0).Item("NatureChrg")
                        dsRtn.Tables("TBLCONTROL").Rows(0).Item("NameBank") = dsAdd.Tables("table").Rows(0).Item("NameBank")
                        dsRtn.Tables("TBLCONTROL").Rows(0).Item("NameBrch") = dsAdd.Tables("table").Rows(0).Item("NameBrch")
                        dsRtn.Tables("TBLCONTROL").Rows(0).Item("AmtSanc") = dsAdd.Tables("table").Rows(0).Item("AmtSanc")
                        StrRet(0) = "-1"
                        DRW = Nothing
                    End If


                    ' A "0" view result means no record, returned as status "1" with V017. Any
                    ' other non-"-1" status still falls through to status "-1" below.
                    If strLclRet(0) = "0" Then
                        strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "V017", "VALIDATION", objTDll.FNReadResource("V017", strlang, "MSG"), "")
                        strLclRet(0) = "1"
                        strLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg)
                        Return strLclRet
                    End If

                    strLclRet(0) = "-1"
                    strLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg)
                    Return strLclRet
                Else
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "V194", "VALIDATION", objTTDepr.FNReadResource("V194", strlang, "MSG"), "")
                    StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg)
                    StrRet(0) = "0"
                    Return StrRet
                End If

            ElseIf strOPRTN = "N" Then
                ' The new serial number is the next value of the "PPSNo" sequence. FnGetAutoNum
                ' reads the branch from the StrBrId field, which this method does not set, so it
                ' uses whatever an earlier call on this instance left there.
                objBL.ScrXmlSchema = _ScrXmlSchema
                dsRtn.Tables("TBLCONTROL").Rows(0).Item("SlNo") = FnGetAutoNum(strUnqID, "PPSNo")
                StrRet(0) = "-1"
            ElseIf strOPRTN = "G" Then
                ' The draft comes back as XML whose first row's first cell holds another XML
                ' document. The second FnXMLToDS unwraps that inner document into the full screen
                ' dataset, which then replaces dsRtn.
                strLclRet = objdraft.FnGetDraft(strUnqID, strPKID)
                dsdraft = objTDll.FnXMLToDS(strLclRet(1), "")
                If dsdraft.Tables(0).Rows.Count > 0 Then
                    dsdraft = objTDll.FnXMLToDS(dsdraft.Tables(0).Rows(0)(0), "")
                    dsRtn = dsdraft.Copy
                    dsRtn.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID") = strPKID
                    ' Example: ConstypeHdn "Individual" gives "I". Any other value, including an
                    ' empty one, gives "O", which later hides the personal-detail controls.
                    If dsRtn.Tables("TBLCONTROL").Rows(0).Item("ConstypeHdn") = "Individual" Then
                        strCustType = "I"
                    Else
                        strCustType = "O"
                    End If
                    If dsRtn.Tables("CUS_tCusMst").Rows(0).Item("CustomerType") = "Member" Then
                        ' FntaskMember must run before Fntask: it recreates TBLOMTASK with its
                        ' columns, and Fntask only appends rows to that table.
                        FntaskMember(dsRtn, "Mem")
                    ElseIf dsRtn.Tables("CUS_tCusMst").Rows(0).Item("CustomerType") = "Non Member" Then
                        FntaskMember(dsRtn, "NonMem")
                    End If

                    ' "G" is not "U", "H" or "AM", so Fntask applies the editable layout to the
                    ' draft.
                    Fntask(dsRtn, strOPRTN, strCustType)
                    StrRet(0) = "-1"
                End If
            ElseIf strOPRTN = "U" Then
                Dim strHPKID As String
                Dim strScrParamUnAuth() As String
                strHPKID = dsRtn.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID")
                ' The key is the HDU_PK_ID already on the screen. A "-1" reply holds the queued
                ' screen XML wrapped inside one cell, so it is unwrapped twice, as with drafts.
                strScrParamUnAuth = objUnAuth.FnGETUnAuth(strUnqID, strHPKID)
                If strScrParamUnAuth(0) = "-1" Then
                    dsRtn = objTTDepr.FnXMLToDS(strScrParamUnAuth(1), "")
                    dsRtn = objTTDepr.FnXMLToDS(dsRtn.Tables(0).Rows(0)(0), "")
                    StrRet(0) = "-1"
                Else
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "V017", "PROCESS", objTTDepr.FNReadResource("V017", strlang, "MSG"), "")
                    StrRet(0) = "0" 'No such record
                End If

            ElseIf strOPRTN = "H" Then 'To retrieve a record from approval screen
                If DsSel.Tables(0).TableName = "CUS_tCusMst" Then

                    Dim dsZFishingLine As New DataSet
                    Dim dsKAcctChrgs As New DataSet
                    dtNew = DsSel.Tables(0).Copy
                    dsRtn.Tables.Remove("CUS_tCusMst")
                    dsRtn.Tables.Add(dtNew)
                    dtNew = DsSel.Tables("CUS_tShrAcctMst").Copy
                    dsRtn.Tables.Remove("CUS_tShrAcctMst")
                    dsRtn.Tables.Add(dtNew)
                    If DsSel.Tables.Contains("CUS_tDependentDetl") Then
                        dtNew = DsSel.Tables("CUS_tDependentDetl").Copy
                        dsZFishingLine.Tables.Add(dtNew)
                        dsZFishingLine.Tables(0).TableName = "ITEMDET"
                        dsRtn.Tables("CUS_tGeneral").Rows(0).Item("Detail_GrdXml") = objTDll.FnXMLInAttrFrmt(dsZFishingLine)
                    End If

                    dss = New DataSet
                    dtNew = DsSel.Tables("CUS_tMemSubmittedId").Copy
                    dss.Tables.Add(dtNew)
                    dss.Tables(0).TableName = "ITEMDET"
                    dsRtn.Tables("CUS_tMemTypes").Rows(0).Item("Description_GrdXml") = objTDll.FnXMLInAttrFrmt(dss)
                    Dim dsAddres As New DataSet
                    If strAddrRet(0) = "-1" Then
                        dsAddres = New DataSet
                        dsAddres = objTDll.FnXMLToDS(strAddrRet(1), "")
                        dsRtn.Tables("TBLCONTROL").Rows(0).Item("ADDRESS") = objTDll.FnXMLInAttrFrmt(dsAddres)
                    End If

                    Dim dsCust As New DataSet
                    dsCust = objTDll.FnXMLToDS(strLclRet(1), "")
                    If dsCust.Tables(0).Rows(0).Item("ConstType") = "Individual" Then
                        strCustType = "I"
                    Else
                        strCustType = "O"
                    End If
                    If dsRtn.Tables("CUS_tCusMst").Rows(0).Item("CustomerType") = "Member" Then
                        FntaskMember(dsRtn, "Mem", strOPRTN)
                    ElseIf dsRtn.Tables("CUS_tCusMst").Rows(0).Item("CustomerType") = "Non Member" Then
                        FntaskMember(dsRtn, "NonMem")
                    End If

                    Fntask(dsRtn, strOPRTN, strCustType)
                    ObjWELNONO.FnReturnRecStatusEnt(strUnqID, strlang, StrMnuId, strScrMnVal, ColnEntVar, mode, StrOprBrId, "Y", "N")
                    Dim dsRecStCus As New DataSet
                    If StrRetLcl(0) = "-1" Then
                        dsRecStCus = objTDll.FnXMLToDS(StrRetLcl(1), "")
                        objWELNONOGEN.FnChngEntColValues(ColnEntVar, "evRecModifiedStatus", dsRecStCus.Tables(0).Rows(0).Item("SendToEdit"))
                        objWELNONOGEN.FnChngEntColValues(ColnEntVar, "evModifiedBy", dsRecStCus.Tables(0).Rows(0).Item("LstModBy"))
                        objWELNONOGEN.FnChngEntColValues(ColnEntVar, "evModifiedDate", dsRecStCus.Tables(0).Rows(0).Item("LstModDt"))
                    End If
                    StrRet(0) = "-1"
                End If
            ElseIf strOPRTN = "V" Then
                Dim Part As String
                Dim dsAttached, dsPledged, dsTemp1, dsTemp2, dsTemp As New DataSet
                ' The existence check must answer "-1" before the view runs. Any other answer, "0"
                ' included, takes the P019 branch with status "0".
                Part = objDAL.FnIDCheckPariPassu(strUnqID, strSlNo)

                If Part = "0" Then
                    strLclRet(0) = "0"
                End If
                If Part = "-1" Then
                    StrRet = objDAL.FuncCrd_sViewPariSecChrgReg(strUnqID, strSlNo, AllowOverride)

                    If StrRet(0) = "-1" Then
                        Dim dsTmp1, dsTmp2 As New DataSet
                        dsTemp1 = objTDll.FnXMLToDS(StrRet(1), "")
                        dsTemp = New Dataset
                        dsTemp = objTDll.FnXMLToDS(StrRet(1), "")
                        ' DataSet table lookup by name ignores case when only one table matches,
                        ' so "Table" and "table" here refer to the same DataTable.
                        If dsTemp1.Tables.Contains("Table") Then
                            If dsTemp1.Tables("Table").Rows.Count > 0 Then
                                dsRtn.Tables("TBLCONTROL").Rows(0).Item("Brid") = dsTemp.Tables("table").Rows(0).Item("Brid")
                                dsRtn.Tables("TBLCONTROL").Rows(0).Item("ReffNo") = dsTemp.Tables("table").Rows(0).Item("ReffNo")
                                dsRtn.Tables("TBLCONTROL").Rows(0).Item("Name") = dsTemp.Tables("table").Rows(0).Item("Name")
                                dsRtn.Tables("TBLCONTROL").Rows(0).Item("LnAmtSanc") = dsTemp.Tables("table").Rows(0).Item("LnAmtSanc")
                                dsRtn.Tables("TBLCONTROL").Rows(0).Item("Describe") = dsTemp.Tables("table").Rows(0).Item("Describe")
                                dsRtn.Tables("TBLCONTROL").Rows(0).Item("NatureChrg") = dsTemp.Tables("table").Rows(0).Item("NatureChrg")
                                dsRtn.Tables("TBLCONTROL").Rows(0).Item("NameBank") = dsTemp.Tables("table").Rows(0).Item("NameBank")
                                dsRtn.Tables("TBLCONTROL").Rows(0).Item("NameBrch") = dsTemp.Tables("table").Rows(0).Item("NameBrch")
                                dsRtn.Tables("TBLCONTROL").Rows(0).Item("AmtSanc") = dsTemp.Tables("table").Rows(0).Item("AmtSanc")


                                StrRet(0) = "-1"
                                If StrRetLcl(0) = "-1" Then
                                    dsRtn = objTDll.FnXMLToDS(StrRetLcl(1), "")
                                End If

                                StrRet(0) = "-1"
                            End If
                        End If
                    End If
                Else
                    StrRet(0) = "0"
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P019", "PROCESS", objTDll.FNReadResource("P019", strlang, "MSG"), "")

                End If
            End If

            ' Set on every path that reaches the common return, so the screen reloads its
            ' check-list box after any fetch.
            objWELNONOGEN.FnChngEntColValues(ColnEntVar, "evTaskName", "ChkLstBoxLoad")
            StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg)
            Return StrRet
        Catch ex As Exception
            Throw
        Finally
            ' Closes only the connection; this method never begins or commits a transaction.
            objtxn.FuncCloseConnection(strUnqID)
        End Try
    End Function
    ''' <summary>
    ''' Deletes the record whose key is SlNo in the first table. It reads its environment itself
    ''' instead of calling FnAssgnEvToStr, so strconn comes from the objBConfg instance.
    ''' </summary>
    Public Function FnDeleteFrmDB(ByVal strXml As String, Optional ByVal AllowOverride As Boolean = False) As String()
        Dim dssDel As DataSet
        Dim strScrParams(2) As String
        Dim strtblname As String
        Try

            objXMLMsg.FuncGetXMLString(strXml, ColnEntVar, dsRtn, strerrmsg, _ScrXmlSchema)
            strScrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evScrId")
            strUsrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evUsrId")
            strOPRTN = objBSyGen.FnRtnEntColValue(ColnEntVar, "evOprtnTag")
            StrMnuId = objBSyGen.FnRtnEntColValue(ColnEntVar, "evMnuId")
            Dim strTranDtTime As String
            strTranDtTime = objBSyGen.FnRtnEntColValue(ColnEntVar, "evLogDt")
            strLogDtTime = objBSyGen.FnRtnEntColValue(ColnEntVar, "evDateTime")
            StrOprBrId = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBrID")
            strlang = objBSyGen.FnRtnEntColValue(ColnEntVar, "evUsrBrwLang")
            StrBrId = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBrId")
            ' Unlike FnAssgnEvToStr, this key uses evDateTime without removing spaces. It is the
            ' key for this call's connection, rollback, commit and close.
            strUnqID = strUsrID & StrMnuId & strLogDtTime
            strconn = objBConfg.GetCnStr
            objtxn.FuncCreateConnection(strUnqID, strconn)
            strtblname = "INT_tAcctMst"
            Dim delID As String
            delID = dsRtn.Tables(0).Rows(0).Item("SlNo")
            strSlNo = dsRtn.Tables(0).Rows(0).Item("SlNo")
            Dim Prodchangdate As String
            strLclRet = objDAL.FnDeletePariPassu(strUnqID, strSlNo, Prodchangdate)
            ' As in the other write paths, "-1" from the DAL rolls back with E001. Any other
            ' answer deletes the record's queued entries under the screen's menu id and commits
            ' with P002.
            If strLclRet(0) = "-1" Then
                strScrParams(0) = "0"
                strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "E001", "Error", objTDll.FNReadResource("E001", strlang, "MSG"), "")
                objtxn.FuncRollbackTransaction(strUnqID)
            Else
                strLclRet = objuna.FnDelUnAuthRecs(strUnqID, StrMnuId, delID, strlang)
                strScrParams(0) = "-1"
                strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P002", "Process", objTDll.FNReadResource("P002", strlang, "MSG"), "")
                objtxn.FuncCommitTransaction(strUnqID)
            End If

            strScrParams(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg)
            Return strScrParams
        Catch ex As Exception
            Throw
        Finally
            objtxn.FuncCloseConnection(strUnqID)
        End Try
    End Function
    Private Function FnAssignDescrFlds(ByVal ds As DataSet)
        Dim dsTmp As DataSet
        Dim strPurpose As String
        Dim strScrParams() As String
        Try
            dsTmp = New DataSet
            If strScrParams(0) = "-1" Then


                'Fill the master descriptive fields.Not to be fetched at the time of modification(For that we are
                'providing the separate 'Dependant master' entry screen.
                dsTmp = objTheDll.FnXMLToDS(strScrParams(1), "")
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
    Public Function FnRtnListItem(ByVal strPurpose As String, ByVal strxml As String) As String
        Dim colLstItems, ParamP, ParamV As Collection
        Dim dsTmp As New DataSet
        Try
            ParamP = New Collection
            ParamV = New Collection
            Call FnAssgnEvToStr(strxml, ColnEntVar, ds)
            objtxn.FuncCreateConnection(strUnqID, strconn)
            ' The product id comes from the first share-account row. A DBNull value or no rows
            ' gives "Manual". If the PrdID column is missing, strPrdId keeps the value left by an
            ' earlier call.
            If strPurpose = "LCharge" Then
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

                ParamP.Add("@P_PrdID")
                ParamV.Add(strPrdId)
            End If
            ' FuncInitComp is called on the shared instance just before each list fetch.
            ObjWELNONO.FuncInitComp()
            DsObj = ObjWELNONO.FnRtnListItem(strUnqID, strPurpose, ParamV, ParamP)
            Return objTDll.FnDSToXML(DsObj)
        Catch ex As Exception
            Throw
        Finally
            objtxn.FuncCloseConnection(strUnqID)
        End Try
    End Function
    ''' <summary>
    ''' Handles one UI event, branching on the control name: TXTConstCode, CBOCustomerType or
    ''' TXTPrdID. Each branch recomputes TBLOMTASK for the changed value or appends a V002
    ''' validation message, and the reply is the rebuilt screen XML in slot 1 of strLclRet.
    ''' </summary>
    Public Function FnCallFrmUIEvent(ByVal xmlstr As String, ByVal ctrlname As String, ByVal Eventname As String, Optional ByVal AllowOverride As Boolean = False)
        Dim dsTmp, dsTmp1 As DataSet
        Try
            Dim StrScrParams(2) As String
            dsTmp = New DataSet
            ' Slot 0 starts at "-1", so the branches below take their success path unless an
            ' earlier step sets "0".
            strLclRet(0) = "-1"
            FnAssgnEvToStr(xmlstr, ColnEntVar, ds)
            objXMLMsg.FuncGetXMLString(xmlstr, ColnEntVar, dsRtn, strerrmsg, _ScrXmlSchema)
            ' The branch, product and constitution code come from the first rows of two tables, so
            ' both tables need a row even for events that do not use them.
            StrBrId = dsRtn.Tables("CUS_tCusMst").Rows(0).Item("BrID")
            strPrdId = dsRtn.Tables("CUS_tShrAcctMst").Rows(0).Item("PrdID")
            Dim ConstCode As Object
            ConstCode = dsRtn.Tables("CUS_tCusMst").Rows(0).Item("ConstCode")
            tranmode1 = objtxn.FuncCreateConnection(strUnqID, strconn)
            Dim strCustType As String
            Dim drChrg As DataRow
            If ConstCode <> "" And ctrlname = "TXTConstCode" Then
                If strLclRet(0) = "-1" Then
                    dsTmp = objTDll.FnXMLToDS(strLclRet(1), "")
                    If dsTmp.Tables(0).Rows(0).Item("ConstType") = "Individual" Then
                        strCustType = "I"
                    Else
                        strCustType = "O"
                    End If
                    dsRtn.Tables("TBLCONTROL").Rows(0).Item("ConstypeHdn") = dsTmp.Tables(0).Rows(0).Item("ConstType")
                    If dsRtn.Tables("CUS_tCusMst").Rows(0).Item("CustomerType") = "Member" Then
                        FntaskMember(dsRtn, "Mem")
                    ElseIf dsRtn.Tables("CUS_tCusMst").Rows(0).Item("CustomerType") = "Non Member" Then
                        FntaskMember(dsRtn, "NonMem")
                    End If
                    Fntask(dsRtn, , strCustType)
                Else
                    ' The V002 text is the resource message with the field caption inserted. The
                    ' caption comes from the caption XML in ScrXmlCaption for the given table and
                    ' field.
                    Dim sMsgParam As String
                    StrtblNm = "CUS_tCusMst"
                    StrFldNm = "ConstCode"
                    StrMsgParam = WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage.FnReadCaption(_ScrXmlCaption, StrtblNm, StrFldNm)
                    strerrmsg1 = objTDll.FNReadResource("V002", strlang, "MSG")
                    sMsgParam = WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage.FnAssgnMsgParam(StrMsgParam, strerrmsg1)
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "V002", "VALIDATION", sMsgParam, "")
                    strLclRet(1) = strerrmsg
                    strLclRet(0) = "0"
                End If
            End If

            ' A customer-type change always uses layout "I", without looking at the constitution
            ' type.
            If ctrlname = "CBOCustomerType" Then
                If dsRtn.Tables("CUS_tCusMst").Rows(0).Item("CustomerType") = "Member" Then
                    FntaskMember(dsRtn, "Mem")
                ElseIf dsRtn.Tables("CUS_tCusMst").Rows(0).Item("CustomerType") = "Non Member" Then
                    FntaskMember(dsRtn, "NonMem")
                End If
                Fntask(dsRtn, , "I")
            End If


            If strPrdId <> "" And ctrlname = "TXTPrdID" Then
                If strLclRet(0) = "-1" Then
                    dsTmp1 = New DataSet
                    If dsTmp1.Tables.Count > 0 Then
                        dsRtn.Tables("CUS_tShrAcctMst").Rows(0).Item("WhetherRepatriate") = dsTmp1.Tables(0).Rows(0).Item("HasRepatriate")
                        dsRtn.Tables("TBLCONTROL").Rows(0).Item("ShrType") = dsTmp1.Tables(0).Rows(0).Item("PrdShrtDesc")
                        If dsRtn.Tables("TBLCONTROL").Rows(0).Item("ConstypeHdn") = "Individual" Then
                            strCustType = "I"
                        Else
                            strCustType = "O"
                        End If
                        If dsRtn.Tables("CUS_tCusMst").Rows(0).Item("CustomerType") = "Member" Then
                            FntaskMember(dsRtn, "Mem")
                        ElseIf dsRtn.Tables("CUS_tCusMst").Rows(0).Item("CustomerType") = "Non Member" Then
                            FntaskMember(dsRtn, "NonMem")
                        End If
                        Fntask(dsRtn, , strCustType)
                    End If
                    If CDbl(strChargeID(0)) = -1 Then
                        dsChrgTmp = objTDll.FnXMLToDS(strChargeID(1), "")
                        ' Charge ids are appended to the first charge row's ChargeId, with "|"
                        ' after every row but the last. Example: rows A, B and C append "A|B|C". A
                        ' single row takes the last-row branch, so no trailing separator is added.
                        For inti = 0 To dsChrgTmp.Tables(0).Rows.Count - 1

                            If dsChrgTmp.Tables(0).Rows.Count - 1 = inti Or dsChrgTmp.Tables(0).Rows.Count = 1 Then
                                drChrg = dsRtn.Tables("CUS_tAcctCharges").Rows(0)
                                drChrg("ChargeId") += dsChrgTmp.Tables(0).Rows(inti).Item("ChargeID")
                            Else
                                drChrg = dsRtn.Tables("CUS_tAcctCharges").Rows(0)
                                drChrg("ChargeId") += dsChrgTmp.Tables(0).Rows(inti).Item("ChargeID") + "|"
                            End If

                        Next
                    End If
                    strLclRet(0) = "-1"
                Else
                    Dim sMsgParam As String
                    StrtblNm = "CUS_tShrAcctMst"
                    StrFldNm = "PrdID"
                    StrMsgParam = WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage.FnReadCaption(_ScrXmlCaption, StrtblNm, StrFldNm)
                    strerrmsg1 = objTDll.FNReadResource("V002", strlang, "MSG")
                    sMsgParam = WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage.FnAssgnMsgParam(StrMsgParam, strerrmsg1)
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "V002", "VALIDATION", sMsgParam, "")
                    strLclRet(1) = strerrmsg
                    strLclRet(0) = "0"
                End If
            End If

            strLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg)
            Return strLclRet
        Catch ex As Exception
            Throw
        Finally
            objtxn.FuncCloseConnection(strUnqID)
        End Try
    End Function
    ''' <summary>
    ''' Appends one TBLOMTASK row for each of 17 personal-detail controls. The flag order passed to
    ''' FnTaskGroup is enable, visible, read-only, row-hide, clear. The rows land in the caller's
    ''' dataset, since a DataSet is a reference; the function's own return value is Nothing.
    ''' </summary>
    Public Function Fntask(ByVal ds As DataSet, Optional ByVal strmode As String = "", Optional ByVal strCons As String = "I") As DataSet
        Try
            Dim blnNew As Boolean
            blnNew = False
            ' "U" (queued record) and "H" both map to the read-only layout; any other mode, ""
            ' included, is treated as editable.
            If strmode = "U" Then
                strmode = "ReadOnly"
            End If
            If strmode = "H" Then
                strmode = "ReadOnly"
            End If
            ' "AM" adds enabled, visible and read-only rows for the constitution and product codes
            ' ahead of the main layout.
            If strmode = "AM" Then

                Call FnTaskGroup(ds, "TXTConstCode", "y", "y", "y", "n", "n", , True)
                Call FnTaskGroup(ds, "TXTPrdID", "y", "y", "y", "n", "n", , True)

            End If
            If strmode <> "ReadOnly" Then
                If strCons = "I" Then
                    Call FnTaskGroup(ds, "CBOEducation", "y", "y", "n", "n", "n", , True)
                    Call FnTaskGroup(ds, "CBOOccupation", "y", "y", "n", "n", "n", , True)
                    Call FnTaskGroup(ds, "CBOProffession", "y", "y", "n", "n", "n", , True)
                    Call FnTaskGroup(ds, "CBOEmployedIn", "y", "y", "n", "n", "n", , True)
                    Call FnTaskGroup(ds, "CBOGrade", "y", "y", "n", "n", "n", , True)
                    Call FnTaskGroup(ds, "TXTEmployersName", "y", "y", "n", "n", "n", , True)
                    Call FnTaskGroup(ds, "CBOHeadofthefamily", "y", "y", "n", "n", "n", , True)
                    Call FnTaskGroup(ds, "CBOMaritalStatus", "y", "y", "n", "n", "n", , True)
                    Call FnTaskGroup(ds, "CBOSurType", "y", "y", "n", "n", "n", , True)
                    Call FnTaskGroup(ds, "TXTMemFatHusLName", "y", "y", "n", "n", "n", , True)
                    Call FnTaskGroup(ds, "CBOTitle", "y", "y", "n", "n", "n", , True)
                    Call FnTaskGroup(ds, "TXTInitial_CUS_tDependentDetl", "y", "y", "n", "n", "n", , True)
                    Call FnTaskGroup(ds, "TXTDepndLName", "y", "y", "n", "n", "n", , True)
                    Call FnTaskGroup(ds, "CBODepndReln", "y", "y", "n", "n", "n", , True)
                    Call FnTaskGroup(ds, "TTDDepndDOB_TEXT", "y", "y", "n", "n", "n", , True)
                    Call FnTaskGroup(ds, "DivGRDDetail", "y", "y", "n", "n", "n", , True)
                    Call FnTaskGroup(ds, "btnAddToGRDDetail", "y", "y", "n", "n", "n", , True)
                Else
                    ' A non-individual constitution hides every personal-detail control and its
                    ' row.
                    Call FnTaskGroup(ds, "CBOEducation", "n", "n", "n", "y", "n", , True)
                    Call FnTaskGroup(ds, "CBOOccupation", "n", "n", "n", "y", "n", , True)
                    Call FnTaskGroup(ds, "CBOProffession", "n", "n", "n", "y", "n", , True)
                    Call FnTaskGroup(ds, "CBOEmployedIn", "n", "n", "n", "y", "n", , True)
                    Call FnTaskGroup(ds, "CBOGrade", "n", "n", "n", "y", "n", , True)
                    Call FnTaskGroup(ds, "TXTEmployersName", "n", "n", "n", "y", "n", , True)
                    Call FnTaskGroup(ds, "CBOHeadofthefamily", "n", "n", "n", "y", "n", , True)
                    Call FnTaskGroup(ds, "CBOMaritalStatus", "n", "n", "n", "y", "n", , True)
                    Call FnTaskGroup(ds, "CBOSurType", "n", "n", "n", "y", "n", , True)
                    Call FnTaskGroup(ds, "TXTMemFatHusLName", "n", "n", "n", "y", "n", , True)
                    Call FnTaskGroup(ds, "CBOTitle", "n", "n", "n", "y", "n", , True)
                    Call FnTaskGroup(ds, "TXTInitial_CUS_tDependentDetl", "n", "n", "n", "y", "n", , True)
                    Call FnTaskGroup(ds, "TXTDepndLName", "n", "n", "n", "y", "n", , True)
                    Call FnTaskGroup(ds, "CBODepndReln", "n", "n", "n", "y", "n", , True)
                    Call FnTaskGroup(ds, "TTDDepndDOB_TEXT", "n", "n", "n", "y", "n", , True)
                    Call FnTaskGroup(ds, "DivGRDDetail", "n", "n", "n", "y", "n", , True)
                    Call FnTaskGroup(ds, "btnAddToGRDDetail", "n", "n", "n", "y", "n", , True)
                End If
            Else
                ' Example: Fntask(ds, "H", "I") maps to ReadOnly, so CBOEducation gets ENABLE n,
                ' VISIBLE y, READONLY y, ROWHIDE n, CLEARCTL n.
                If strCons = "I" Then
                    Call FnTaskGroup(ds, "CBOEducation", "n", "y", "y", "n", "n", , True)
                    Call FnTaskGroup(ds, "CBOOccupation", "n", "y", "y", "n", "n", , True)
                    Call FnTaskGroup(ds, "CBOProffession", "n", "y", "y", "n", "n", , True)
                    Call FnTaskGroup(ds, "CBOEmployedIn", "n", "y", "y", "n", "n", , True)
                    Call FnTaskGroup(ds, "CBOGrade", "n", "y", "y", "n", "n", , True)
                    Call FnTaskGroup(ds, "TXTEmployersName", "n", "y", "y", "n", "n", , True)
                    Call FnTaskGroup(ds, "CBOHeadofthefamily", "n", "y", "y", "n", "n", , True)
                    Call FnTaskGroup(ds, "CBOMaritalStatus", "n", "y", "y", "n", "n", , True)
                    Call FnTaskGroup(ds, "CBOSurType", "n", "y", "y", "n", "n", , True)
                    Call FnTaskGroup(ds, "TXTMemFatHusLName", "n", "y", "y", "n", "n", , True)
                    Call FnTaskGroup(ds, "CBOTitle", "n", "y", "y", "n", "n", , True)
                    Call FnTaskGroup(ds, "TXTInitial_CUS_tDependentDetl", "n", "y", "y", "n", "n", , True)
                    Call FnTaskGroup(ds, "TXTDepndLName", "n", "y", "y", "n", "n", , True)
                    Call FnTaskGroup(ds, "CBODepndReln", "n", "y", "y", "n", "n", , True)
                    Call FnTaskGroup(ds, "TTDDepndDOB_TEXT", "n", "y", "y", "n", "n", , True)
                    Call FnTaskGroup(ds, "DivGRDDetail", "n", "y", "y", "n", "n", , True)
                    Call FnTaskGroup(ds, "btnAddToGRDDetail", "n", "y", "y", "n", "n", , True)
                Else
                    ' Read-only and non-individual: the controls are hidden, with their rows, and
                    ' also marked read-only.
                    Call FnTaskGroup(ds, "CBOEducation", "n", "n", "y", "y", "n", , True)
                    Call FnTaskGroup(ds, "CBOOccupation", "n", "n", "y", "y", "n", , True)
                    Call FnTaskGroup(ds, "CBOProffession", "n", "n", "y", "y", "n", , True)
                    Call FnTaskGroup(ds, "CBOEmployedIn", "n", "n", "y", "y", "n", , True)
                    Call FnTaskGroup(ds, "CBOGrade", "n", "n", "y", "y", "n", , True)
                    Call FnTaskGroup(ds, "TXTEmployersName", "n", "n", "y", "y", "n", , True)
                    Call FnTaskGroup(ds, "CBOHeadofthefamily", "n", "n", "y", "y", "n", , True)
                    Call FnTaskGroup(ds, "CBOMaritalStatus", "n", "n", "y", "y", "n", , True)
                    Call FnTaskGroup(ds, "CBOSurType", "n", "n", "y", "y", "n", , True)
                    Call FnTaskGroup(ds, "TXTMemFatHusLName", "n", "n", "y", "y", "n", , True)
                    Call FnTaskGroup(ds, "CBOTitle", "n", "n", "y", "y", "n", , True)
                    Call FnTaskGroup(ds, "TXTInitial_CUS_tDependentDetl", "n", "n", "y", "y", "n", , True)
                    Call FnTaskGroup(ds, "TXTDepndLName", "n", "n", "y", "y", "n", , True)
                    Call FnTaskGroup(ds, "CBODepndReln", "n", "n", "y", "y", "n", , True)
                    Call FnTaskGroup(ds, "TTDDepndDOB_TEXT", "n", "n", "y", "y", "n", , True)
                    Call FnTaskGroup(ds, "DivGRDDetail", "n", "n", "y", "y", "n", , True)
                    Call FnTaskGroup(ds, "btnAddToGRDDetail", "n", "n", "y", "y", "n", , True)
                End If
            End If

            Exit Function

        Catch ex As Exception
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Rebuilds TBLOMTASK from scratch, then adds the member-detail rows for the customer type.
    ''' "Mem" shows the member fields and "NonMem" hides them. Any other type leaves only the
    ''' initial blank row. The third argument sets the mode, and most callers omit it, which gives
    ''' the editable layout.
    ''' </summary>
    Public Function FntaskMember(ByVal ds As DataSet, Optional ByVal strCusType As String = "", Optional ByVal strmode As String = "") As DataSet
        Dim dr As DataRow
        Dim dc As DataColumnCollection
        Dim strScenario As String
        Try
            Dim blnNew As Boolean
            blnNew = False
            ' Remove by name throws if the dataset has no TBLOMTASK table, so the screen schema
            ' must already contain one.
            ds.Tables.Remove("TBLOMTASK")
            ds.Tables.Add("TBLOMTASK")
            ' The blank row is added before any column exists and stays at index 0. Example: the
            ' first FnTaskGroup call sees Count 1, so it computes index 0 + 1 = 1, adds a row and
            ' writes row 1.
            dr = ds.Tables("TBLOMTASK").NewRow
            ds.Tables("TBLOMTASK").Rows.Add(dr)
            dc = ds.Tables("TBLOMTASK").Columns
            With dc
                .Add("CTLID", Type.GetType("System.String"))
                .Add("ENABLE", Type.GetType("System.String"))
                .Add("VISIBLE", Type.GetType("System.String"))
                .Add("READONLY", Type.GetType("System.String"))
                .Add("ROWHIDE", Type.GetType("System.String"))
                .Add("CLEARCTL", Type.GetType("System.String"))
                .Add("FOCUSTOCTRL", Type.GetType("System.String"))
            End With
            strScenario = ""
            If strCusType = "Mem" Then
                strScenario = "ShowMemDet"
            ElseIf strCusType = "NonMem" Then
                strScenario = "HideMemDet"
            Else
                strScenario = ""
            End If
            If strmode = "U" Then
                strmode = "ReadOnly"
            End If
            If strmode = "H" Then
                strmode = "ReadOnly"
            End If
            ' In ShowMemDet the landing and repatriation controls follow the share account's
            ' WhetherRepatriate. "Yes" shows them; any other value, including an empty one, hides
            ' them and their rows.
            If strScenario = "ShowMemDet" Then
                If strmode = "ReadOnly" Then
                    Call FnTaskGroup(ds, "TXTAltID", "n", "y", "n", "n", "n", , True)
                    Call FnTaskGroup(ds, "TXTPrdID", "n", "y", "n", "n", "n", , True)
                    Call FnTaskGroup(ds, "LBLAcctID", "n", "y", "y", "n", "n", , True)
                    Call FnTaskGroup(ds, "CBOWhetherRepatriate", "n", "y", "y", "n", "n", , True)
                    Call FnTaskGroup(ds, "CBOAcctCyID", "n", "y", "n", "n", "n", , True)
                    Call FnTaskGroup(ds, "CKLChargeId", "n", "y", "n", "n", "n", , True)
                    ' Compares the first share-account row, so CUS_tShrAcctMst must have a row
                    ' whenever a member layout is built.
                    If ds.Tables("CUS_tShrAcctMst").Rows(0).Item("WhetherRepatriate") = "Yes" Then
                        Call FnTaskGroup(ds, "TXTPlaceOfLanding", "n", "y", "n", "n", "n", , True)
                        Call FnTaskGroup(ds, "TTDDtOfLandingIndia_TEXT", "n", "y", "n", "n", "n", , True)
                        Call FnTaskGroup(ds, "TTDDtOfLeaving_TEXT", "n", "y", "n", "n", "n", , True)
                        Call FnTaskGroup(ds, "TXTRepatriateCountry", "n", "y", "n", "n", "n", , True)
                        Call FnTaskGroup(ds, "TXTConstituent", "n", "y", "n", "n", "n", , True)
                        Call FnTaskGroup(ds, "TTFTXTConstituent", "n", "y", "n", "n", "n", , True)
                    Else
                        Call FnTaskGroup(ds, "TXTRepatriateCountry", "n", "n", "n", "y", "n", , True)
                        Call FnTaskGroup(ds, "TTDDtOfLeaving_TEXT", "n", "n", "n", "y", "n", , True)
                        Call FnTaskGroup(ds, "TTDDtOfLandingIndia_TEXT", "n", "n", "n", "y", "n", , True)
                        Call FnTaskGroup(ds, "TXTPlaceOfLanding", "n", "n", "n", "y", "n", , True)
                        Call FnTaskGroup(ds, "TXTConstituent", "n", "n", "n", "y", "n", , True)
                        Call FnTaskGroup(ds, "TTFTXTConstituent", "n", "n", "n", "y", "n", , True)
                    End If
                Else

                    Call FnTaskGroup(ds, "TXTAltID", "y", "y", "n", "n", "n", , True)
                    Call FnTaskGroup(ds, "TXTPrdID", "y", "y", "n", "n", "n", , True)
                    Call FnTaskGroup(ds, "LBLAcctID", "y", "y", "y", "n", "n", , True)
                    Call FnTaskGroup(ds, "CBOWhetherRepatriate", "y", "y", "y", "n", "n", , True)
                    Call FnTaskGroup(ds, "CBOAcctCyID", "y", "y", "n", "n", "n", , True)
                    Call FnTaskGroup(ds, "CKLChargeId", "y", "y", "n", "n", "n", , True)
                    If ds.Tables("CUS_tShrAcctMst").Rows(0).Item("WhetherRepatriate") = "Yes" Then

                        Call FnTaskGroup(ds, "TXTPlaceOfLanding", "y", "y", "n", "n", "n", , True)
                        Call FnTaskGroup(ds, "TTDDtOfLandingIndia_TEXT", "y", "y", "n", "n", "n", , True)
                        Call FnTaskGroup(ds, "TTDDtOfLeaving_TEXT", "y", "y", "n", "n", "n", , True)
                        Call FnTaskGroup(ds, "TXTRepatriateCountry", "y", "y", "n", "n", "n", , True)
                        Call FnTaskGroup(ds, "TXTConstituent", "y", "y", "n", "n", "n", , True)
                        Call FnTaskGroup(ds, "TTFTXTConstituent", "y", "y", "n", "n", "n", , True)
                    Else
                        Call FnTaskGroup(ds, "TXTRepatriateCountry", "y", "n", "n", "y", "n", , True)
                        Call FnTaskGroup(ds, "TTDDtOfLeaving_TEXT", "y", "n", "n", "y", "n", , True)
                        Call FnTaskGroup(ds, "TTDDtOfLandingIndia_TEXT", "y", "n", "n", "y", "n", , True)
                        Call FnTaskGroup(ds, "TXTPlaceOfLanding", "y", "n", "n", "y", "n", , True)
                        Call FnTaskGroup(ds, "TXTConstituent", "y", "n", "n", "y", "n", , True)
                        Call FnTaskGroup(ds, "TTFTXTConstituent", "y", "n", "n", "y", "n", , True)
                    End If
                End If
            ElseIf strScenario = "HideMemDet" Then
                ' Non-members get every member-detail control enabled but hidden with its row, and
                ' the account label is also marked read-only.
                Call FnTaskGroup(ds, "TXTAltID", "y", "n", "n", "y", "n", , True)
                Call FnTaskGroup(ds, "TXTPrdID", "y", "n", "n", "y", "n", , True)
                Call FnTaskGroup(ds, "LBLAcctID", "y", "n", "y", "y", "n", , True)
                Call FnTaskGroup(ds, "CBOWhetherRepatriate", "y", "n", "y", "y", "n", , True)
                Call FnTaskGroup(ds, "TXTRepatriateCountry", "y", "n", "n", "y", "n", , True)
                Call FnTaskGroup(ds, "TTDDtOfLeaving_TEXT", "y", "n", "n", "y", "n", , True)
                Call FnTaskGroup(ds, "TTDDtOfLandingIndia_TEXT", "y", "n", "n", "y", "n", , True)
                Call FnTaskGroup(ds, "TXTPlaceOfLanding", "y", "n", "n", "y", "n", , True)
                Call FnTaskGroup(ds, "CBOAcctCyID", "y", "n", "n", "y", "n", , True)
                Call FnTaskGroup(ds, "TXTConstituent", "y", "n", "n", "y", "n", , True)
                Call FnTaskGroup(ds, "CKLChargeId", "y", "n", "n", "y", "n", , True)
            End If
        Catch ex As Exception
            Throw
        End Try
    End Function
    Public Property ScrXmlSchema() As String
        Get
            Return _ScrXmlSchema
        End Get

        Set(ByVal Value As String)
            _ScrXmlSchema = Value
        End Set
    End Property

    Public Property ScrXmlCaption() As String
        Get
            Return _ScrXmlCaption
        End Get

        Set(ByVal Value As String)
            _ScrXmlCaption = Value
        End Set
    End Property
    ''' <summary>
    ''' Returns the next value of the sequence named by Purpose. If the current value comes back "",
    ''' the sequence is first initialised, and the first value takes the prefix and suffix.
    ''' Otherwise only the location argument is passed. Either way the answer is the Value column of
    ''' the first row of the returned XML.
    ''' </summary>
    Public Function FnSeqNoGen(ByVal strUnqID As String, ByVal Purpose As String, ByVal strlocation As String, Optional ByVal strPrefx As String = "", Optional ByVal strSuffx As String = "") As String
        Dim StrCurval As String
        Dim StrNxtVal As String
        Try
            With objseq
                StrCurval = .GetCurrentValue(strUnqID, Purpose, "")

                If StrCurval = "" Then
                    .InitializeSeqProperties(strUnqID, Purpose, 1, 1, "", "", 1, "", "", "", "", 0)
                    StrNxtVal = .GetNextValue(strUnqID, Purpose, strPrefx, strSuffx, "")
                    Dim RetValDs As DataSet
                    RetValDs = objTDll.FnXMLToDS(StrNxtVal, "")
                    Return RetValDs.Tables(0).Rows(0).Item("Value")
                Else
                    StrNxtVal = .GetNextValue(strUnqID, Purpose, strlocation)
                    Dim RetValDs As DataSet
                    RetValDs = objTDll.FnXMLToDS(StrNxtVal, "")
                    Return RetValDs.Tables(0).Rows(0).Item("Value")
                End If
            End With
        Catch ex As Exception
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Writes one control's flags into TBLOMTASK. Each optional flag left out is stored as "", and
    ''' a focus target of Nothing or "" is also stored as "". The table must already have all seven
    ''' columns, which FntaskMember adds.
    ''' </summary>
    Public Function FnTaskGroup(ByRef dsTask As DataSet, ByVal CtlID As String, Optional ByVal yRnEnable As Char = Nothing, Optional ByVal yRnVisible As Char = Nothing, Optional ByVal yRnReadOnly As Char = Nothing, Optional ByVal yRnRowHide As Char = Nothing, Optional ByVal yRnClearCtl As Char = Nothing, Optional ByVal FocusToCtlID As String = Nothing, Optional ByVal IsNewDataRow As Boolean = False)
        Try
            Dim intTaskRow As Integer
            Dim NewRow As DataRow

            ' Without IsNewDataRow the last existing row is overwritten. Every call in this class
            ' passes True, so each call appends a fresh row and writes to it.
            intTaskRow = dsTask.Tables("TBLOMTASK").Rows.Count - 1

            If IsNewDataRow Then
                intTaskRow = intTaskRow + 1
                If dsTask.Tables("TBLOMTASK").Rows.Count <= intTaskRow Then
                    NewRow = dsTask.Tables("TBLOMTASK").NewRow
                    dsTask.Tables("TBLOMTASK").Rows.Add(NewRow)
                End If
            End If

            dsTask.Tables("TBLOMTASK").Rows(intTaskRow)("CTLID") = CtlID
            ' An omitted Char parameter holds Chr(0), so this test separates a passed "y" or "n"
            ' from an omitted flag.
            If yRnEnable <> Nothing Then
                dsTask.Tables("TBLOMTASK").Rows(intTaskRow)("ENABLE") = yRnEnable
            Else
                dsTask.Tables("TBLOMTASK").Rows(intTaskRow)("ENABLE") = ""
            End If

            If yRnVisible <> Nothing Then
                dsTask.Tables("TBLOMTASK").Rows(intTaskRow)("VISIBLE") = yRnVisible
            Else
                dsTask.Tables("TBLOMTASK").Rows(intTaskRow)("VISIBLE") = ""
            End If

            If yRnReadOnly <> Nothing Then
                dsTask.Tables("TBLOMTASK").Rows(intTaskRow)("READONLY") = yRnReadOnly
            Else
                dsTask.Tables("TBLOMTASK").Rows(intTaskRow)("READONLY") = ""
            End If

            If yRnRowHide <> Nothing Then
                dsTask.Tables("TBLOMTASK").Rows(intTaskRow)("ROWHIDE") = yRnRowHide
            Else
                dsTask.Tables("TBLOMTASK").Rows(intTaskRow)("ROWHIDE") = ""
            End If

            If yRnClearCtl <> Nothing Then
                dsTask.Tables("TBLOMTASK").Rows(intTaskRow)("CLEARCTL") = yRnClearCtl
            Else
                dsTask.Tables("TBLOMTASK").Rows(intTaskRow)("CLEARCTL") = ""
            End If

            If FocusToCtlID <> Nothing Then
                dsTask.Tables("TBLOMTASK").Rows(intTaskRow)("FOCUSTOCTRL") = FocusToCtlID
            Else
                dsTask.Tables("TBLOMTASK").Rows(intTaskRow)("FOCUSTOCTRL") = ""
            End If
        Catch ex As Exception
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Gets the next value for the purpose and branch, then passes it back through SetNextValue. If
    ''' the reply's Changed column is not "0", the adjusted Value from that reply is returned
    ''' instead. An empty first reply makes the function return Nothing.
    ''' </summary>
    Private Function FnSetAutoNum(ByVal strUnqID As String, ByVal strPurpose As String, ByVal strBrID As String)
        Dim Retval, NxtVal As DataSet
        Dim IntCurrVal As String
        Try
            Retval = New DataSet
            NxtVal = New DataSet
            With objseq
                Retval = objTDll.FnXMLToDS(.GetNextValue(strUnqID, strPurpose, strBrID), "")
                If Retval.Tables.Count > 0 Then
                    If Retval.Tables(0).Rows.Count > 0 Then
                        IntCurrVal = Retval.Tables(0).Rows(0).Item("Value")
                        NxtVal = objTDll.FnXMLToDS(.SetNextValue(strUnqID, IntCurrVal, strPurpose, "", strBrID), "")
                        If NxtVal.Tables(0).Rows(0).Item("Changed") <> "0" Then
                            IntCurrVal = NxtVal.Tables(0).Rows(0).Item("Value")
                        End If
                        Return IntCurrVal
                    End If
                End If
            End With
        Catch ex As Exception
            Throw
        Finally
        End Try
    End Function

    ''' <summary>
    ''' Only reads the next sequence value and never calls SetNextValue. With no rows it returns
    ''' Nothing; with no tables at all, Tables(0) throws.
    ''' </summary>
    Private Function FnGetAutoNum(ByVal strUnqID As String, ByVal strPurpose As String)
        Dim Retval, NxtVal As DataSet
        Dim IntCurrVal As String
        Try
            Retval = New DataSet
            NxtVal = New DataSet
            With objseq
                Retval = objTDll.FnXMLToDS(.GetNextValue(strUnqID, strPurpose, StrBrId), "")
                If Retval.Tables(0).Rows.Count > 0 Then
                    IntCurrVal = Retval.Tables(0).Rows(0).Item("Value")
                    Return IntCurrVal
                End If
            End With
        Catch ex As Exception
            Throw
        Finally
        End Try
    End Function

    ''' <summary>
    ''' Stamps audit and approval columns onto every row of the ITEMDET table in an address XML,
    ''' then returns it in attribute format. "NC"/"GC" and "A" add approval, purpose and id columns,
    ''' "MC" adds modify columns, and every operation adds created-by and created-date.
    ''' </summary>
    Private Function FnAssignAddsToDS(ByVal Purp As String, ByVal KeyFldID As String, ByVal SubID As String, ByVal strAddsXml As String, ByVal AccessdDt As String, ByVal AccessdBy As String, ByVal Oprtn As String) As String
        Dim Adds As New DataSet
        Dim Idx As Integer
        Dim dtAuthUser As New DataTable
        Dim strRet(2) As String
        Dim Cname As String
        Try
            Adds = objTDll.FnXMLToDS(strAddsXml, "")
            If Oprtn = "NC" Or Oprtn = "GC" Then
                ' FnChkApprv answering "0" marks the rows auto-approved. Otherwise, under
                ' "NC"/"GC" they stay pending with SENDTOEDIT "Y", while under "A" they are still
                ' marked approved.
                strRet = objuna.FnChkApprv(strUnqID, StrMnuId)
                If strRet(0) = "0" Then
                    FnAssignToDS(Adds, "LSTAPPRVDBY", "Auto", "ITEMDET")
                    FnAssignToDS(Adds, "LSTAPPRVDDT", AccessdDt, "ITEMDET")
                    FnAssignToDS(Adds, "APPROVE", "Y", "ITEMDET")
                    FnAssignToDS(Adds, "REJECT", "N", "ITEMDET")
                    FnAssignToDS(Adds, "SENDTOEDIT", "N", "ITEMDET")
                Else
                    FnAssignToDS(Adds, "LSTAPPRVDBY", "", "ITEMDET")
                    FnAssignToDS(Adds, "LSTAPPRVDDT", "", "ITEMDET")
                    FnAssignToDS(Adds, "APPROVE", "N", "ITEMDET")
                    FnAssignToDS(Adds, "REJECT", "", "ITEMDET")
                    FnAssignToDS(Adds, "SENDTOEDIT", "Y", "ITEMDET")
                End If

                FnAssignToDS(Adds, "PURPOSE", Purp, "ITEMDET")
                FnAssignToDS(Adds, "ID", KeyFldID, "ITEMDET")
                FnAssignToDS(Adds, "SUBID", SubID, "ITEMDET")
            ElseIf Oprtn = "MC" Then

                FnAssignToDS(Adds, "LSTMODBY", AccessdBy, "ITEMDET")
                FnAssignToDS(Adds, "LSTMODDT", AccessdDt, "ITEMDET")
            Else
                If Oprtn = "A" Then
                    strRet = objuna.FnChkApprv(strUnqID, StrMnuId)
                    If strRet(0) = "0" Then
                        FnAssignToDS(Adds, "LSTAPPRVDBY", "Auto", "ITEMDET")
                        FnAssignToDS(Adds, "LSTAPPRVDDT", AccessdDt, "ITEMDET")
                        FnAssignToDS(Adds, "APPROVE", "Y", "ITEMDET")
                        FnAssignToDS(Adds, "REJECT", "N", "ITEMDET")
                        FnAssignToDS(Adds, "SENDTOEDIT", "N", "ITEMDET")
                    Else
                        FnAssignToDS(Adds, "APPROVE", "Y", "ITEMDET")
                        FnAssignToDS(Adds, "REJECT", "N", "ITEMDET")
                        FnAssignToDS(Adds, "SENDTOEDIT", "N", "ITEMDET")
                    End If

                    FnAssignToDS(Adds, "PURPOSE", Purp, "ITEMDET")
                    FnAssignToDS(Adds, "ID", KeyFldID, "ITEMDET")
                    FnAssignToDS(Adds, "SUBID", SubID, "ITEMDET")
                End If
            End If
            ' Runs for every operation, so created-by and created-date are set even on a modify.
            FnAssignToDS(Adds, "CRTDBY", AccessdBy, "ITEMDET")
            FnAssignToDS(Adds, "CRTDDT", AccessdDt, "ITEMDET")
            Dim strXML As String
            strXML = objTDll.FnXMLInAttrFrmt(Adds)
            Return strXML
        Catch ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Adds ItmName as a string column when the table lacks it and fills every row. An empty ItmVal
    ''' adds the column but leaves the rows DBNull. Example: REJECT "" on a fresh table gives a
    ''' REJECT column of DBNull values.
    ''' </summary>
    Private Function FnAssignToDS(ByRef DSet As DataSet, ByVal ItmName As String, ByVal ItmVal As String, Optional ByVal TblNumber As String = "0")
        Dim dRow As DataRow
        Dim IntCnt As Integer
        Try
            If Not DSet.Tables(TblNumber).Columns.Contains(ItmName) Then
                DSet.Tables(TblNumber).Columns.Add(ItmName, Type.GetType("System.String"))
                For IntCnt = 0 To DSet.Tables(TblNumber).Rows.Count - 1
                    If Not ItmVal = "" Then
                        DSet.Tables(TblNumber).Rows(IntCnt).Item(ItmName) = ItmVal.ToString
                    End If
                Next
            Else
                ' When the column already exists, only the row indexed by the shared inti field is
                ' written, not every row.
                If Not ItmVal = "" Then
                    DSet.Tables(TblNumber).Rows(inti).Item(ItmName) = ItmVal.ToString
                End If
            End If
        Catch ex As Exception
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Always adds the column, so it throws if ItmName already exists; only row 0 is set, and the
    ''' table needs at least one row.
    ''' </summary>
    Private Function FnAssignToDSAdd(ByRef DSet As DataSet, ByVal ItmName As String, ByVal ItmVal As String)

        Try

            DSet.Tables(0).Columns.Add(ItmName, Type.GetType("System.String"))
            DSet.Tables(0).Rows(0).Item(ItmName) = ItmVal.ToString

        Catch ex As Exception
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Same effect as FnAssignToDS for a new column, but an existing column is found by exact name
    ''' and every row is written. An empty value leaves the rows unchanged.
    ''' </summary>
    Private Function FnAssignToDSApp(ByRef DSet As DataSet, ByVal strItmName As String, ByVal strItmVal As String, Optional ByVal StrTblNum As String = "0")
        Dim dRow As DataRow
        Dim IntCnt As Integer
        Dim blnErrStat As Boolean
        blnErrStat = False
        Try
            ' Looks for the column by scanning column names. blnErrStat becomes True when the
            ' column is found, and only then is adding skipped.
            For IntCnt = 0 To DSet.Tables(StrTblNum).Columns.Count - 1
                If DSet.Tables(StrTblNum).Columns(IntCnt).ColumnName = strItmName Then
                    blnErrStat = True
                    Exit For
                End If
            Next

            If Not blnErrStat Then
                DSet.Tables(StrTblNum).Columns.Add(strItmName, Type.GetType("System.String"))
            End If
            For IntCnt = 0 To DSet.Tables(StrTblNum).Rows.Count - 1
                If Not strItmVal = "" Then
                    DSet.Tables(StrTblNum).Rows(IntCnt).Item(strItmName) = strItmVal.ToString
                End If
            Next
        Catch ex As Exception
            Throw
        Finally
        End Try
    End Function
End Class
End Namespace
