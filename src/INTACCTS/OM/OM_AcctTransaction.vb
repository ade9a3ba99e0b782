' Serves one ledger-entry screen. Each public entry point turns the incoming screen XML into the
' shared DataSet dsDep and the environment collection ColnEntVar. It then routes on the operation
' tag to fetch, draft, post, update, approve, reject, delete or print work. It hands dsDep and the
' collected message XML back as the second element of a string array; the first element is "-1" on
' success and "0" on failure. FnAsgnXMLToStrVar copies branch, user, menu, date, group and key
' values into class fields that later routines read instead of the XML, so it (or FnFetchFrmDB's
' own parse) must run first. Write paths open a connection named by strUniqueID, begin a
' transaction, call ObjILP, objDal or objApprval, commit on "-1", otherwise roll back, and close
' it in a Finally block; strTxnFlg marks an open transaction so a Catch block rolls back before
' rethrowing.
Imports System.Xml
Imports System.EventArgs
Imports System.Object
Imports System.Globalization
Imports WELNONO.Utility.DBConFetch

Imports WELNONOFRW
Imports WELNONOFRW.FRW.TTDraft
Imports WELNONOFRW.FRW.TTDeveloper
Imports TTDataAccess
Imports TTDataAccess.FRW
Imports TTDataAccess.FRW.TTDataAccess
Imports TTDataAccess.FRW.TTDataAccess.DAComCon
Imports WELNONOFRW.FRW.TTXMLMessage
Imports WELNONOFRW.FRW.TTSeqCreator
Imports WELNONOFRW.FRW.CBS_Config
Imports WELNONOFRW.FRW.TTUnAuthorized
Imports WELNONO.BRValidation
Imports WELNONO.INTACCTS.BL
Imports WELNONO.DAL_WELNONO
Imports WELNONO.WELNONOGEN
Imports WELNONO.CBSEventLog
Imports WELNONO.FAS
Imports WELNONO.INTACCTS.DAL
Imports WELNONO.DALAppropriation
Imports WELNONO.DAL_Reports
Imports WELNONO.OM_Reports


Namespace INTACCTS.OM


Public Class OM_AcctTransaction

#Region "Variable Declaration"

    ''' <summary>
    ''' Culture used by FnGetTxnDetForEdit to turn the instrument, value and availability dates of
    ''' each fetched ledger row into strings for the grid.
    ''' </summary>
    Dim cul As CultureInfo = New CultureInfo("hi-IN", True)
    ''' <summary>
    ''' Filled by FnGetTxnDetForEdit from the Approve and Reject columns of the fetched rows, or
    ''' forced to fixed "Y" or "N" values for some outcomes. FnSelect passes them to
    ''' FnReturnRecStatusTxn, so a fetch must set them before that call.
    ''' </summary>
    Dim strApprove, strReject As String
    ''' <summary>
    ''' Holds the rows of a failed account-status or business validation. Each row gives ERRORNO,
    ''' CTRL and VALUE, which become one screen message per row.
    ''' </summary>
    Dim DsVald As DataSet
    Dim dsGLHd As DataSet
    Dim dsDum As DataSet
    Dim dsDep As DataSet
    Dim dsApproval As DataSet
    Dim dsHdrUnqDet As DataSet
    ''' <summary>
    ''' Grid built by FnGetTxnDetForEdit: one ITEMDET row per instrument serial number, with a
    ''' column for each GL head returned by the operation options query.
    ''' </summary>
    Dim dsResult As DataSet
    Dim dsHdrDet As DataSet
    ''' <summary>
    ''' Environment values of the request (user, menu, branch, business date, language, operation
    ''' tag and others). FuncGetXMLString fills them, FnRtnEntColValue reads them,
    ''' FnChngEntColValues changes them, and FuncSetXMLString writes them back together with dsDep.
    ''' </summary>
    Dim ColnEntVar() As Collection
    Dim colParam As Collection
    ''' <summary>
    ''' strOperation carries the evOprtnTag value and picks the branch in FnFetchFrmDB, FnSetToDB,
    ''' FnConfirm, FnSelect and FnGetTxnDetForEdit. strScrMnVal holds the key values joined by "|"
    ''' in the order given by strScrKeyVal and serves as the draft key.
    ''' </summary>
    Dim strOperation, strMnuId, strPKID, strScrMnVal, strScrKeyVal, strOprBrID, strScrChangXML, strMode, strCrtdBy, strCrtdDt As String
    ''' <summary>
    ''' strIDHFetch copies TBLCONTROL.CHKForIDH. With "Y", FnFetchFrmDB handles an "N" request as
    ''' "M", and an insert keeps the incoming InsGrpID instead of resetting it to 0.
    ''' </summary>
    Dim strBusnDt, strVchEntry, strCyID, strVchNo, strVchType, strTxnID, strIDHFetch, strFASTxnID As String
    Dim inti, intj As Integer
    Dim strFASID(), strBsnsXML, strDelXml, strBrID, strGLHeadXML, stroprID, strPrdID, strAcctID, strsetlmntID, StrPrdType As String
    Dim strHdrPK, strJVNo, XMLSchema, ScrCaptnSchema, StrErrMsg As String, strResult() As String
    ''' <summary>
    ''' strUniqueID is menu ID, user ID and log time joined together, and names the connection and
    ''' transaction in every objTxn call. strTxnFlg is "Y" only while a transaction this class began
    ''' is still open; the Catch blocks test it before rolling back.
    ''' </summary>
    Dim strUserID, strLogDt, strUniqueID, strConn, strLinkID, strScrID, strMsgID, strLang, strTxnFlg, strSendToEdit, strAppTag As String
    ''' <summary>
    ''' Carry the appropriation XML between FnFetchAppropDetEdit and the PendingApp and ActualApp
    ''' fields of TBLCONTROL.
    ''' </summary>
    Dim strOprtnType, strMsgs, strTName, strPendingApp, strActualApp As String
    Dim _ParentMnuId, _ParentScrId, _ParentXML As String
    Dim StrtblNm, StrFldNm, strerrmsg1, StrMsgParam, StrRptCode As String
#End Region

#Region "Object Creation"

    ''' <summary>
    ''' Posts, updates, approves and deletes ledger entry groups. The posting calls return an array
    ''' whose first element is the status and whose second is the group number.
    ''' </summary>
    Dim ObjILP As New clsInstLdgrPosting
    Dim objBL As New BL_AcctTransaction
    Dim objDal As New DAL_AcctTransaction
    Dim objDraft As New DAL_Draft
    Dim objTdll As New StrManip
    Dim objTxn As New DAComCon
    Dim objXMLMsg As New clsXMLMessage
    Dim objseq As New DAComCon_SeqCreator
    Dim objBConfg As New CBS_Config
    ''' <summary>
    ''' Approval queue. It checks whether a transaction needs approval, records it as unauthorised,
    ''' and approves, rejects or deletes it, keyed each time by the XML from FnRtnXMLForApprvl.
    ''' </summary>
    Dim objApprval As New TTUnAuthorized
    Dim objDmdChrg As New clsDmdChrgCalc
    Dim ObjIntCalc As New clsIRC_IntRoutine
    Dim objBRVld As New ClsBRValidation
    Dim objBLCom As New clsBLBusnValidation
    Dim objDALCom As New clsDALBusnValidation
    Dim objBsnscmp As New clsBusnsOprtnComp
    Dim objBnkSys As New DAL_WELNONO.clsWELNONO
    Dim objBnkSysGen As New WELNONOGEN.clsWELNONOGEN
    Dim objVchEntry As New clsDAL_VoucherEntry
    Dim ObjApprptn As New DALAppropriation.clsDALAppropriation
    Dim objReports As New DAL_Reports.DAL_Report
    Dim objViewReport As New OM_Reports.Report
#End Region

    ''' <summary>
    ''' Schema passed to every FuncGetXMLString call, so the caller must set it before any public
    ''' method runs.
    ''' </summary>
    Public Property ScrXmlSchema() As String
        Get
            Return XMLSchema
        End Get
        Set(ByVal Value As String)
            XMLSchema = Value
        End Set
    End Property

    ''' <summary>
    ''' Captions used to name fields inside validation messages; it is also copied to ObjILP before
    ''' each posting call.
    ''' </summary>
    Public Property ScrXmlCaption() As String
        Get
            Return ScrCaptnSchema
        End Get
        Set(ByVal Value As String)
            ScrCaptnSchema = Value
        End Set
    End Property
    Public Property ParentScrId() As String
        Get
            Return _ParentScrId
        End Get
        Set(ByVal Value As String)
            _ParentScrId = Value
        End Set
    End Property
    Public Property ParentMnuId() As String
        Get
            Return _ParentMnuId
        End Get
        Set(ByVal Value As String)
            _ParentMnuId = Value
        End Set
    End Property
    Public Property ParentXML() As String
        Get
            Return _ParentXML
        End Get
        Set(ByVal Value As String)
            _ParentXML = Value
        End Set
    End Property

#Region "Database Fetch"

    ''' <summary>
    ''' Loads the screen for the operation tag. For "N" it checks that the operation is allowed,
    ''' then fills default header values and the product of the operation. For "V", "U", "M", "H"
    ''' and "G" it delegates to FnSelect. Any other tag leaves strErr(0) as Nothing.
    ''' </summary>
    Public Function FnFetchFrmDB(ByVal strXml As String, ByVal AllowOverride As Boolean) As String()
        Try
            Dim strErr(2), strOprtn As String
            dsDep = New DataSet
            strTxnFlg = ""
            ' This first parse gives FnAsgnXMLToStrVar a ColnEntVar to read. FnAsgnXMLToStrVar
            ' then replaces dsDep with a fresh parse whose TBLCONTROL.TxnSrc is "M", and loads the
            ' class fields tested next.
            objXMLMsg.FuncGetXMLString(strXml, ColnEntVar, dsDep, StrErrMsg, XMLSchema)
            FnAsgnXMLToStrVar(strXml, ColnEntVar, dsDep)
            ' Example: with CHKForIDH "Y" and evOprtnTag "N", strOperation becomes "M". The
            ' request then skips the new-entry defaults and is fetched through FnSelect like an
            ' existing group.
            Select Case strIDHFetch = "Y" And strOperation = "N"
                Case True
                    strOperation = "M"
            End Select
            Select Case strOperation
                Case "N"
                    strConn = objBConfg.GetCnStr
                    objTxn.FuncCreateConnection(strUniqueID, strConn)
                    strTxnFlg = "Y"
                    objBnkSysGen.FnChngEntColValues(ColnEntVar, "evTaskName", "HideKeyFlds")
                    ' Operation check for this menu, branch and operation. "-1" allows the new
                    ' entry; any other value produces message V031, naming the OprID caption,
                    ' instead of the defaults.
                    strResult = objDALCom.Fn_SAM_sCHKOperation(strUniqueID, strMnuId, strOprBrID, stroprID)
                    If strResult(0) = "-1" Then
                        ' A fresh empty DataSet means that if the product lookup fails, dsDum has
                        ' no tables and the product and appropriation flag are blanked below, not
                        ' taken from an earlier lookup.
                        dsDum = New DataSet
                        strResult = objDal.Fn_SAM_sSelOprtnPrdID(strUniqueID, dsDep.Tables("INT_tInstLdgrHdr").Rows(0).Item("OprID"), strMnuId)
                        If strResult(0) = "-1" Then
                            dsDum = objTdll.FnXMLToDS(strResult(1), "")
                        End If
                        ' A new entry starts with group 1; FnInsertTransDet resets it to 0 before
                        ' posting unless IDH fetch is on.
                        dsDep.Tables(strTName).Rows(0).Item("InsGrpID") = 1
                        objBnkSysGen.FnChngEntColValues(ColnEntVar, "EVRECSTATUS", "")
                        dsDep.Tables("TBLCONTROL").Rows(0).Item("Oprtn") = strOperation
                        dsDep.Tables("INT_tInstLdgrHdr").Rows(0).Item("BusnDt") = strBusnDt
                        dsDep.Tables("INT_tInstLdgrHdr").Rows(0).Item("BrID") = strOprBrID
                        dsDep.Tables("INT_tInstLdgrHdr").Rows(0).Item("CyID") = strCyID
                        ' Writes a task row that moves focus to the account field and leaves every
                        ' other flag empty.
                        FnTaskGroup(dsDep, "TXTAcctID", , , , , , "TXTAcctID")
                        ' A product row for the operation fixes PrdID and the AppropReq flag,
                        ' taken from ShowApprop. A table with no rows leaves both as they came in.
                        If dsDum.Tables.Count <> 0 Then
                            If dsDum.Tables(0).Rows.Count <> 0 Then
                                dsDep.Tables(strTName).Rows(0).Item("PrdID") = dsDum.Tables(0).Rows(0).Item("PrdID")
                                dsDep.Tables("TBLCONTROL").Rows(0).Item("AppropReq") = dsDum.Tables(0).Rows(0).Item("ShowApprop")
                                dsDep.Tables(strTName).Rows(0).Item("BrID") = strOprBrID
                            End If
                        Else
                            dsDep.Tables(strTName).Rows(0).Item("PrdID") = ""
                            dsDep.Tables("TBLCONTROL").Rows(0).Item("AppropReq") = ""
                        End If
                        strErr(0) = "-1"
                    Else
                        strErr(0) = "0"
                        strOprtn = objXMLMsg.FnGetMsg("V031", strLang, "OprID", "DEP_tInstLdgrHdr", ScrXmlCaption)
                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "V031", "VALIDATION", strOprtn, "")
                    End If
                Case "V", "U", "M", "H", "G"
                    ' A "0" from FnSelect is passed on unchanged. Any other value is normalised to
                    ' "-1", and DynTlBrChange in TBLCONTROLDEF is set to "P|Y".
                    strErr = FnSelect(strXml)
                    If strErr(0) <> "0" Then
                        dsDep.Tables("TBLCONTROLDEF").Rows(0).Item("DynTlBrChange") = "P|Y"
                        strErr(0) = "-1"
                    End If
            End Select
            ' The returned XML carries dsDep and the message list even when the operation check
            ' failed.
            strErr(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsDep, StrErrMsg)
            Return strErr
        Catch
            Throw
        Finally
            ' Closes the connection named by strUniqueID on every exit, including an exception
            ' that Catch rethrows unchanged.
            objTxn.FuncCloseConnection(strUniqueID)
        End Try
    End Function

    ''' <summary>
    ''' Writes one row of screen control instructions into TBLOMTASK: the control ID, the enable,
    ''' visible, read-only, row-hide and clear flags, and the control to focus. A flag left at its
    ''' default is written as an empty string. Example: FnTaskGroup(ds, "TXTAcctID", , , , , "Y"c,
    ''' "TXTAcctID") gives CLEARCTL "Y", FOCUSTOCTRL "TXTAcctID", and empty ENABLE, VISIBLE,
    ''' READONLY and ROWHIDE.
    ''' </summary>
    Public Function FnTaskGroup(ByRef dsTask As DataSet, ByVal CtlID As String, Optional ByVal yRnEnable As Char = Nothing, Optional ByVal yRnVisible As Char = Nothing, Optional ByVal yRnReadOnly As Char = Nothing, Optional ByVal yRnRowHide As Char = Nothing, Optional ByVal yRnClearCtl As Char = Nothing, Optional ByVal FocusToCtlID As String = Nothing, Optional ByVal IsNewDataRow As Boolean = False)
        Dim i As Integer
        Dim drEach As DataRow
        Try
            ' Without IsNewDataRow the last existing row is overwritten, so TBLOMTASK must already
            ' hold a row. With zero rows, i is -1 and the row access throws.
            i = dsTask.Tables("TBLOMTASK").Rows.Count - 1
            If IsNewDataRow Then
                ' i now equals the row count, so the test below is true and a row is appended for
                ' every new instruction.
                i = i + 1
                If dsTask.Tables("TBLOMTASK").Rows.Count <= i Then
                    drEach = dsTask.Tables("TBLOMTASK").NewRow()
                    dsTask.Tables("TBLOMTASK").Rows.Add(drEach)
                End If
            End If

            dsTask.Tables("TBLOMTASK").Rows(i).Item("CTLID") = CtlID

            ' An omitted Char optional holds Nothing, which for Char is the zero character, so
            ' only a flag the caller passes is written.
            If Not yRnEnable = Nothing Then
                dsTask.Tables("TBLOMTASK").Rows(i).Item("ENABLE") = yRnEnable
            Else
                dsTask.Tables("TBLOMTASK").Rows(i).Item("ENABLE") = ""
            End If
            If Not yRnVisible = Nothing Then
                dsTask.Tables("TBLOMTASK").Rows(i).Item("VISIBLE") = yRnVisible
            Else
                dsTask.Tables("TBLOMTASK").Rows(i).Item("VISIBLE") = ""
            End If
            If Not yRnReadOnly = Nothing Then
                dsTask.Tables("TBLOMTASK").Rows(i).Item("READONLY") = yRnReadOnly
            Else
                dsTask.Tables("TBLOMTASK").Rows(i).Item("READONLY") = ""
            End If
            If Not yRnRowHide = Nothing Then
                dsTask.Tables("TBLOMTASK").Rows(i).Item("ROWHIDE") = yRnRowHide
            Else
                dsTask.Tables("TBLOMTASK").Rows(i).Item("ROWHIDE") = ""
            End If
            If Not yRnClearCtl = Nothing Then
                dsTask.Tables("TBLOMTASK").Rows(i).Item("CLEARCTL") = yRnClearCtl
            Else
                dsTask.Tables("TBLOMTASK").Rows(i).Item("CLEARCTL") = ""
            End If
            If Not FocusToCtlID = Nothing Then
                dsTask.Tables("TBLOMTASK").Rows(i).Item("FOCUSTOCTRL") = FocusToCtlID
            Else
                dsTask.Tables("TBLOMTASK").Rows(i).Item("FOCUSTOCTRL") = ""
            End If
        Catch
            Throw
        End Try
    End Function

#End Region

#Region "Action Menu"

    ''' <summary>
    ''' Routes an action button by operation tag once FnAsgnXMLToStrVar has loaded the class fields.
    ''' "NC", "MC", "GC", "VA", "A" and "R" go through FnConfirm; "NF" and "GF" save a draft; "VR"
    ''' rejects; "P" prints. Any other tag returns an array whose elements are all Nothing.
    ''' </summary>
    Public Function FnSetToDB(ByVal strXml As String, ByVal AllowOverride As Boolean) As String()
        Try
            Dim strErr(2) As String
            FnAsgnXMLToStrVar(strXml, ColnEntVar, dsDep)
            Select Case strOperation
                Case "NC", "MC", "GC", "VA", "A", "R"
                    strErr = FnConfirm(strXml, AllowOverride)
                Case "NF", "GF"
                    strErr = FnSetDraft(strXml)
                Case "VR"
                    strErr = FnReject(strXml, AllowOverride)
                Case "P"
                    strErr = Fnprint(strXml, AllowOverride)
            End Select
            Return strErr
        Catch
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Deletes entry group intInsGrp for the operating branch and business date inside one
    ''' transaction. The account type of the header account is looked up first because the ledger
    ''' delete call takes it.
    ''' </summary>
    Public Function FnDeleteFrmDB(ByVal strXml As String, ByVal AllowOverride As Boolean) As String()
        Try
            Dim strErr(2) As String, strBrID, strPrdID, strAcctID, strDelErr(2), strPrdTyp As String
            FnAsgnXMLToStrVar(strXml, ColnEntVar, dsDep)
            ' Key values come from the dsDep that FnAsgnXMLToStrVar loaded just above, not from
            ' the raw XML.
            strBrID = dsDep.Tables("INT_tInstLdgrHdr").Rows(0).Item("BrID")
            strPrdID = dsDep.Tables("INT_tInstLdgrHdr").Rows(0).Item("PrdID")
            strAcctID = dsDep.Tables("INT_tInstLdgrHdr").Rows(0).Item("AcctID")
            strConn = objBConfg.GetCnStr
            objTxn.FuncCreateConnection(strUniqueID, strConn)
            objTxn.FuncBeginTransaction(strUniqueID, UdtTransactionLevel.dbxReadCommitted)
            strTxnFlg = "Y"
            ' Takes the first cell of the first table of the account-type lookup. If the account
            ' has no row this throws, and the Catch block rolls back because strTxnFlg is already
            ' "Y".
            strPrdTyp = objTdll.FnXMLToDS(objDal.Fn_INT_sSelAcctType(strUniqueID, strBrID, strPrdID, strAcctID)(1), "").Tables(0).Rows(0).Item(0)
            strDelErr = ObjILP.FnDeleteInstLdgrEntry(strUniqueID, strOprBrID, strBusnDt, intInsGrp, strPrdTyp, "Y")
            ' A "-1" from the ledger delete commits and adds message P002. Otherwise the
            ' transaction rolls back and the message is read from the resource named by
            ' strDelErr(1).
            If strDelErr(0) = "-1" Then
                objTxn.FuncCommitTransaction(strUniqueID)
                strErr(0) = "-1"
                StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P002", "Process", objTdll.FNReadResource("P002", strLang, "MSG"), "")
            Else
                objTxn.FuncRollbackTransaction(strUniqueID)
                strErr(0) = "0"
                StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, strDelErr(1), "Process", objTdll.FNReadResource(strDelErr(1), strLang, "MSG"), "")
            End If
            strErr(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsDep, StrErrMsg)
            Return strErr
        Catch
            If strTxnFlg = "Y" Then objTxn.FuncRollbackTransaction(strUniqueID)
            Throw
        Finally
            objTxn.FuncCloseConnection(strUniqueID)
        End Try
    End Function

    ''' <summary>
    ''' Returns list-box items as XML for the named purpose. Values and names are added in matching
    ''' order, so the Nth value binds to the Nth name. "BSOPR" passes menu, branch and an empty
    ''' operation ID; "CY" and any other purpose pass empty collections.
    ''' </summary>
    Public Function FnRtnListItem(ByVal strPurpose As String, ByVal strxml As String) As String
        Try
            Dim clnParam As Collection
            Dim clnName As Collection = New Collection()
            clnParam = New Collection()

            dsDep = New DataSet
            objXMLMsg.FuncGetXMLString(strxml, ColnEntVar, dsDep, StrErrMsg, XMLSchema)
            strUserID = objBnkSysGen.FnRtnEntColValue(ColnEntVar, "evUsrId")
            strMnuId = objBnkSysGen.FnRtnEntColValue(ColnEntVar, "evMnuId")
            strLogDt = objBnkSysGen.FnRtnEntColValue(ColnEntVar, "evDateTime")
            ' Built the same way as in FnAsgnXMLToStrVar, so the list query uses the same
            ' connection key as the other calls for this request.
            strUniqueID = strMnuId & strUserID & strLogDt

            Select Case strPurpose
                Case "BSOPR"
                    clnParam.Add(objBnkSysGen.FnRtnEntColValue(ColnEntVar, "EVMNUID"), Nothing, Nothing, Nothing)
                    clnParam.Add(objBnkSysGen.FnRtnEntColValue(ColnEntVar, "EVBRID"), Nothing, Nothing, Nothing)
                    clnParam.Add("", Nothing, Nothing, Nothing)
                    clnName.Add("@p_MnuID", Nothing, Nothing, Nothing)
                    clnName.Add("@p_BrID", Nothing, Nothing, Nothing)
                    clnName.Add("@p_OprID", Nothing, Nothing, Nothing)
                Case "CY"
            End Select
            ' objBnkSys is initialised before each list query.
            objBnkSys.FuncInitComp()
            dsDep = objBnkSys.FnRtnListItem(strUniqueID, strPurpose, clnParam, clnName)

            Return objTdll.FnDSToXML(dsDep)

        Catch
            Throw
        End Try

    End Function

    ''' <summary>
    ''' Prepares a blank screen. It clears the record status, copies business date, branch and
    ''' currency from the environment into the header, and copies the operating branch and screen ID
    ''' into TBLCONTROL. Screen "US2" also gets the branch as SunRevBrId. No database call is made.
    ''' </summary>
    Public Function FnInitPage(ByVal strXml As String, ByVal AllowOverride As Boolean) As String()
        Try
            Dim strErrIP(2) As String
            dsDep = New DataSet
            objXMLMsg.FuncGetXMLString(strXml, ColnEntVar, dsDep, StrErrMsg, XMLSchema)
            strMnuId = objBnkSysGen.FnRtnEntColValue(ColnEntVar, "evMnuId")
            objBnkSysGen.FnChngEntColValues(ColnEntVar, "EVRECSTATUS", "")
            dsDep.Tables("INT_tInstLdgrHdr").Rows(0).Item("BusnDt") = objBnkSysGen.FnRtnEntColValue(ColnEntVar, "evBusnsDt")
            dsDep.Tables("INT_tInstLdgrHdr").Rows(0).Item("BrID") = objBnkSysGen.FnRtnEntColValue(ColnEntVar, "evBrId")
            dsDep.Tables("INT_tInstLdgrHdr").Rows(0).Item("CyID") = objBnkSysGen.FnRtnEntColValue(ColnEntVar, "EVBRCYID")
            dsDep.Tables("TBLCONTROL").Rows(0).Item("OprBrID") = objBnkSysGen.FnRtnEntColValue(ColnEntVar, "evBrId")
            dsDep.Tables("TBLCONTROL").Rows(0).Item("ScrID") = objBnkSysGen.FnRtnEntColValue(ColnEntVar, "evScrId")
            If dsDep.Tables("TBLCONTROL").Rows(0).Item("ScrID") = "US2" Then
                dsDep.Tables("INT_tInstLdgrHdr").Rows(0).Item("SunRevBrId") = objBnkSysGen.FnRtnEntColValue(ColnEntVar, "evBrId")
            End If
            strErrIP(0) = "-1"
            strErrIP(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsDep, StrErrMsg)
            Return strErrIP
        Catch
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Handles a screen event. Only a change of TXTAcctID with a non-empty account does work: it
    ''' validates the account for the product type, fills the branch and account names, and loads
    ''' appropriation details. Any other control, or an empty account, only writes a focus
    ''' instruction for the account field.
    ''' </summary>
    Public Function FnCallFrmUIEvent(ByVal strXml As String, ByVal CtrlID As String, ByVal EventName As String, ByVal AllowOverride As Boolean) As String()
        Try
            Dim strErrFrmUi(2), strError(2), strResult(2), strExistflg As String, dsDet As DataSet, dsVld As DataSet, dsAccType As DataSet
            Dim j, J1 As Integer, dvView As DataView, strErr, strAcctTyp As String
            dsDet = New DataSet
            dsVld = New DataSet
            dsAccType = New DataSet
            dsDep = New DataSet
            ' Starts as "-1", so a product type other than "INT" or "BRS" skips the status check
            ' and goes straight to the name and appropriation lookups.
            strErrFrmUi(0) = "-1"
            objXMLMsg.FuncGetXMLString(strXml, ColnEntVar, dsDep, StrErrMsg, XMLSchema)
            FnAsgnXMLToStrVar(strXml, ColnEntVar, dsDep)
            strAcctID = dsDep.Tables("INT_tInstLdgrHdr").Rows(0).Item("AcctID")
            strBrID = dsDep.Tables("INT_tInstLdgrHdr").Rows(0).Item("BrID")
            strPrdID = dsDep.Tables("INT_tInstLdgrHdr").Rows(0).Item("PrdID")
            Select Case (CtrlID = "TXTAcctID" And strAcctID <> "")
                Case True
                    strConn = objBConfg.GetCnStr
                    objTxn.FuncCreateConnection(strUniqueID, strConn)
                    ' strOprtnType is set here and set again inside FnFetchAppropDet, which passes
                    ' it to the overdue-amount lookup.
                    strOprtnType = objDal.Fn_SAM_sSelOprtnType(strUniqueID, dsDep.Tables("INT_tInstLdgrHdr").Rows(0).Item("OprID"))
                    StrPrdType = objDal.Fn_SAM_sSelPrdType(strUniqueID, dsDep.Tables("INT_tInstLdgrHdr").Rows(0).Item("PrdID"))
                    ' "INT" products validate through the INT account-status call, which also
                    ' takes the operation ID; "BRS" products use the common status check without
                    ' it.
                    If StrPrdType = "INT" Then
                        strErrFrmUi = objDal.Fn_INT_sValdAcctStat(strUniqueID, dsDep.Tables("INT_tInstLdgrHdr").Rows(0).Item("OprID"), dsDep.Tables("INT_tInstLdgrHdr").Rows(0).Item("BrID"), dsDep.Tables("INT_tInstLdgrHdr").Rows(0).Item("PrdID"), dsDep.Tables("INT_tInstLdgrHdr").Rows(0).Item("AcctID"), strMnuId, strOprBrID)
                    ElseIf StrPrdType = "BRS" Then
                        strErrFrmUi = objDALCom.Fn_SAM_sValdnAcctStatus(strUniqueID, dsDep.Tables("INT_tInstLdgrHdr").Rows(0).Item("BrID"), dsDep.Tables("INT_tInstLdgrHdr").Rows(0).Item("PrdID"), dsDep.Tables("INT_tInstLdgrHdr").Rows(0).Item("AcctID"), strMnuId, strOprBrID)
                    End If
                    If strErrFrmUi(0) = "-1" Then
                        ' Branch and account names are copied from the first row when the lookup
                        ' returns a table. A failed lookup leaves DBrID and DAcctID unchanged.
                        strError = objDal.FnGetDescFld(strUniqueID, strBrID, strPrdID, strAcctID)
                        If strError(0) = "-1" Then
                            dsDet = objTdll.FnXMLToDS(strError(1), "")
                            If dsDet.Tables.Count > 0 Then
                                dsDep.Tables("INT_tInstLdgrHdr").Rows(0).Item("DBrID") = dsDet.Tables(0).Rows(0).Item("BrName")
                                dsDep.Tables("INT_tInstLdgrHdr").Rows(0).Item("DAcctID") = dsDet.Tables(0).Rows(0).Item("AccountName")
                            End If
                        End If
                        ' FnFetchAppropDet returns "-1", or the value of a one-column
                        ' appropriation result. The caller uses that value as both message ID and
                        ' resource key, then clears and refocuses the account field.
                        strErrFrmUi(0) = FnFetchAppropDet()

                        If strErrFrmUi(0) <> "-1" Then
                            FnTaskGroup(dsDep, "TXTAcctID", , , , , "Y"c, "TXTAcctID")
                            StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, strErrFrmUi(0), "VALIDATION", objTdll.FNReadResource(strErrFrmUi(0), strLang, "MSG"), "")
                            ' After its message is queued, a refused appropriation is reported to
                            ' the caller as "0".
                            strErrFrmUi(0) = "0"
                        Else
                            FnTaskGroup(dsDep, "TXTAcctID", , , , , , "TXTAcctID")
                        End If

                    Else
                        ' A failed status check clears and refocuses the account field. Each
                        ' validation row then becomes a message: the text for ERRORNO with the
                        ' CTRL caption, a space, and the row's VALUE.
                        strErrFrmUi(0) = "0"
                        FnTaskGroup(dsDep, "TXTAcctID", , , , , "Y"c, "TXTAcctID")
                        DsVald = New DataSet
                        DsVald = objTdll.FnXMLToDS(strErrFrmUi(1), "")
                        For inti = 0 To DsVald.Tables(0).Rows.Count - 1
                            strErr = objXMLMsg.FnGetMsg(DsVald.Tables(0).Rows(inti).Item("ERRORNO"), strLang, DsVald.Tables(0).Rows(inti).Item("CTRL"), "INT_tInstLdgrHdr", ScrXmlCaption)
                            strErr = strErr + " " + DsVald.Tables(0).Rows(inti).Item("VALUE")
                            StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, DsVald.Tables(0).Rows(inti).Item("ERRORNO"), "VALIDATION", strErr, "")
                        Next
                    End If
                    ' The connection is closed here on the normal path; the Catch block also
                    ' closes it before rethrowing.
                    objTxn.FuncCloseConnection(strUniqueID)
                Case Else
                    FnTaskGroup(dsDep, "TXTAcctID", , , , , , "TXTAcctID")

            End Select

            ' dsDep, with any names, task row and appropriation XML set above, goes back together
            ' with the message list.
            strErrFrmUi(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsDep, StrErrMsg)
            Return strErrFrmUi
        Catch ex As Exception
            objTxn.FuncCloseConnection(strUniqueID)
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Keeps appropriation XML for the current header account in TBLCONTROL.ActualApp. If a record
    ''' with the same AcctID, PrdID and BrID is already there, nothing is fetched. Otherwise overdue
    ''' amounts are fetched for the business date: a one-column result is returned as is, and any
    ''' other result is stored. Returns "-1" when no such value came back.
    ''' </summary>
    Private Function FnFetchAppropDet() As String
        Try
            Dim strErr(2), strExistflg, strExstAppr, strAcctTyp, strOverdue, strAppDL, strAppDS As String, flag As Integer
            Dim dsAppr As New DataSet, dsDrd As New DataSet, drow As DataRow, dvView As DataView
            strErr(0) = "-1"
            strOprtnType = objDal.Fn_SAM_sSelOprtnType(strUniqueID, stroprID)
            strAppDL = dsDep.Tables("TBLCONTROL").Rows(0).Item("PendingApp")
            strAppDS = dsDep.Tables("TBLCONTROL").Rows(0).Item("ActualApp")
            ' An empty PendingApp gets a placeholder with one empty ApprRec. It is written back
            ' only in the branches that store ActualApp.
            If strAppDL = "" Then strAppDL = "<Apprptn><ApprRec OptnType="""" OverDueAmt="""" PendAmt="""" OSAmt="""" /></Apprptn>"
            If strAppDS <> "" Then
                dsDrd = objTdll.FnXMLToDS(strAppDS, "")
                dvView = New DataView(dsDrd.Tables(0))
                ' The filter is set on the table's DefaultView and the count is read from that
                ' same view, so the test means "this account already has a record in ActualApp".
                dvView.Table.DefaultView.RowFilter = "AcctID='" & dsDep.Tables("INT_tInstLdgrHdr").Rows(0).Item("AcctID") & "' and PrdID='" & dsDep.Tables("INT_tInstLdgrHdr").Rows(0).Item("PrdID") & "' and BrID='" & dsDep.Tables("INT_tInstLdgrHdr").Rows(0).Item("BrID") & "'"
                If dvView.Table.DefaultView.Count = 0 Then
                    dsAppr = objTdll.FnXMLToDS(ObjApprptn.FnGetODAmt(strUniqueID, dsDep.Tables("INT_tInstLdgrHdr").Rows(0).Item("AcctID"), dsDep.Tables("INT_tInstLdgrHdr").Rows(0).Item("PrdID"), dsDep.Tables("INT_tInstLdgrHdr").Rows(0).Item("BrID"), dsDep.Tables("INT_tInstLdgrHdr").Rows(0).Item("OprID"), strBusnDt, strBusnDt, strOprtnType), "")
                    If dsAppr.Tables.Count <> 0 AndAlso dsAppr.Tables(0).Rows.Count <> 0 AndAlso dsAppr.Tables(0).Columns.Count = 1 Then
                        Return dsAppr.Tables(0).Rows(0)(0)
                    End If
                    If strAppDS = "" Then
                        strAppDS = strAppDS & objTdll.FnXMLInAttrFrmt(dsAppr)
                    Else
                        ' New records are merged by removing the opening tag of the new XML and
                        ' putting the rest in place of the old closing tag. Example: old
                        ' "<Apprptn><ApprRec a='1'/></Apprptn>" and new "<Apprptn><ApprRec
                        ' a='2'/></Apprptn>" give "<Apprptn><ApprRec a='1'/><ApprRec
                        ' a='2'/></Apprptn>".
                        strExistflg = objTdll.FnXMLInAttrFrmt(dsAppr).Replace("<Apprptn>", "")
                        strAppDS = strAppDS.Replace("</Apprptn>", strExistflg)
                        dsDep.Tables("TBLCONTROL").Rows(0).Item("PendingApp") = strAppDL
                        dsDep.Tables("TBLCONTROL").Rows(0).Item("ActualApp") = strAppDS
                    End If
                    FnFetchAppropDet = "-1"
                Else
                    FnFetchAppropDet = "-1"
                End If
            Else
                dsAppr = objTdll.FnXMLToDS(ObjApprptn.FnGetODAmt(strUniqueID, dsDep.Tables("INT_tInstLdgrHdr").Rows(0).Item("AcctID"), dsDep.Tables("INT_tInstLdgrHdr").Rows(0).Item("PrdID"), dsDep.Tables("INT_tInstLdgrHdr").Rows(0).Item("BrID"), dsDep.Tables("INT_tInstLdgrHdr").Rows(0).Item("OprID"), strBusnDt, strBusnDt, strOprtnType), "")
                ' With no table or no row, the function returns '-1'.
                If dsAppr.Tables.Count <> 0 Then
                    If dsAppr.Tables(0).Rows.Count <> 0 Then
                        ' More than one column is a set of appropriation records and is stored.
                        ' Exactly one column is an answer value, so both XML fields are cleared
                        ' and that value is returned.
                        If dsAppr.Tables(0).Columns.Count <> 1 Then
                            strAppDS = objTdll.FnXMLInAttrFrmt(dsAppr)
                            dsDep.Tables("TBLCONTROL").Rows(0).Item("PendingApp") = strAppDL
                            dsDep.Tables("TBLCONTROL").Rows(0).Item("ActualApp") = strAppDS
                            FnFetchAppropDet = "-1"
                        Else
                            dsDep.Tables("TBLCONTROL").Rows(0).Item("PendingApp") = ""
                            dsDep.Tables("TBLCONTROL").Rows(0).Item("ActualApp") = ""
                            Return dsAppr.Tables(0).Rows(0)(0)
                        End If
                    End If
                End If

            End If
            ' Every path that does not return a lookup value ends here with "-1".
            Return "-1"

        Catch
            Throw
        End Try
    End Function


#End Region

#Region "Corporate Business Logic"
    ''' <summary>
    ''' Entry group number. FnAsgnXMLToStrVar and FnGetTxnDetForEdit read it from InsGrpID, and the
    ''' posting calls replace it with the group they return. The approval XML and the history,
    ''' reject and delete calls all use it.
    ''' </summary>
    Dim intInsGrp As Integer
#Region "Transaction Insertion"
    ''' <summary>
    ''' Posts a new entry group ("NC" or "GC"). After an optional reversal check it begins a
    ''' transaction, works out the posting type, checks whether approval is needed, runs business
    ''' validation and posts through ObjILP. The group is then written to history or queued as
    ''' unauthorised, and a "GC" request also deletes its draft. The group number and outcome
    ''' messages go back in dsDep.
    ''' </summary>
    Private Function FnInsertTransDet(ByVal strXML As String, ByVal AllowOverride As Boolean) As String()
        Try
            Dim strErr(2), strBsnsErr(2), strExtParam(4), strPrdTyp, strUpd, strBrID, strPrdID, strActyp, strAcctID, strExstFlg, strSetlmntID As String
            Dim strOverdue, strBrnchID, strOpering, strAppDL, strAppDS, strBTCHID, strTokn As String, strOpeID As String
            Dim dsHDTL, dsGLHDTL, dsBltran, dsTranDet, dsSweep, dsDrd As DataSet
            Dim dvView As DataView
            Dim dsAppr, dsInst, dsHDR As DataSet
            strUpd = "N"
            dsHDTL = New DataSet
            dsGLHDTL = New DataSet
            Dim strBusnsVald As Boolean = True
            strTxnFlg = ""
            DsVald = New DataSet
            objXMLMsg.FuncGetXMLString(strXML, ColnEntVar, dsDep, StrErrMsg, XMLSchema)

            ' Unless IDH fetch is on, the group is reset to 0 before posting. The XML is then
            ' rebuilt so ObjILP receives the changed value.
            If strIDHFetch <> "Y" Then
                dsDep.Tables("INT_tInstLdgrHdr").Rows(0).Item("InsGrpID") = 0
            End If
            strXML = objXMLMsg.FuncSetXMLString(ColnEntVar, dsDep, StrErrMsg)

            ' With an empty BOXML no connection is opened and no posting runs.
            If strBsnsXML <> "" Then
                strConn = objBConfg.GetCnStr
                objTxn.FuncCreateConnection(strUniqueID, strConn)
                ' For "NC" on a screen whose header has SunRevTxnId, a non-empty reversal ID is
                ' checked for the account, branch and date. A "0" answer stops with message V002,
                ' naming the field caption, before any transaction begins.
                If strOperation = "NC" And dsDep.Tables("INT_tInstLdgrHdr").Columns.Contains("SunRevTxnId") = True Then
                    Dim strAcctNo, strSunRevBrId, strSunRevBusnsDt As String, strRevTxnID As String
                    Dim strArrTxnId(2) As String, strSunRevTxnId As String
                    strAcctNo = dsDep.Tables("INT_tInstLdgrHdr").Rows(0).Item("AcctID")
                    strSunRevTxnId = dsDep.Tables("INT_tInstLdgrHdr").Rows(0).Item("SunRevTxnId")
                    strSunRevBrId = dsDep.Tables("INT_tInstLdgrHdr").Rows(0).Item("SunRevBrId")
                    strSunRevBusnsDt = dsDep.Tables("INT_tInstLdgrHdr").Rows(0).Item("SunRevBusnsDt")
                    If strSunRevTxnId <> "" Then
                        strArrTxnId = objDal.FunChkStrRevTxnID(strUniqueID, strAcctNo, strSunRevBrId, strSunRevBusnsDt, strSunRevTxnId)
                        If strArrTxnId(0) = "0" Then
                            StrtblNm = "INT_tInstLdgrHdr"
                            StrFldNm = "SunRevTxnId"
                            StrMsgParam = clsXMLMessage.FnReadCaption(ScrXmlCaption, StrtblNm, StrFldNm)
                            strerrmsg1 = objTdll.FNReadResource("V002", strLang, "MSG")
                            strRevTxnID = clsXMLMessage.FnAssgnMsgParam(StrMsgParam, strerrmsg1)
                            StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "V002", "VALIDATION", strRevTxnID, "")
                            strErr(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsDep, StrErrMsg)
                            strErr(0) = "0"
                            Return strErr
                        End If
                    End If
                End If
                objTxn.FuncBeginTransaction(strUniqueID, UdtTransactionLevel.dbxReadCommitted)
                strTxnFlg = "Y"
                Dim strRevBrID, strRevPrdID, strRevAcctID As String
                strRevBrID = dsDep.Tables("INT_tInstLdgrHdr").Rows(0).Item("BrId")
                strRevPrdID = dsDep.Tables("INT_tInstLdgrHdr").Rows(0).Item("PrdID")
                strRevAcctID = dsDep.Tables("INT_tInstLdgrHdr").Rows(0).Item("AcctID")
                ' "INT" products take the account type from the account lookup, which can return
                ' "SUN". Every other product type is given "BRS" as its account type.
                StrPrdType = objDal.Fn_SAM_sSelPrdType(strUniqueID, dsDep.Tables("INT_tInstLdgrHdr").Rows(0).Item("PrdID"))
                If StrPrdType = "INT" Then
                    strPrdTyp = objTdll.FnXMLToDS(objDal.Fn_INT_sSelAcctType(strUniqueID, strRevBrID, strRevPrdID, strRevAcctID)(1), "").Tables(0).Rows(0).Item(0)
                Else
                    strPrdTyp = "BRS"
                End If
                ' A "0" from the approval check sets strAppTag to "Y", which later writes the
                ' group to history straight away. Any other answer sets "N", which queues the
                ' group through FnInsertUnauthTxn.
                strErr = objApprval.FnChkApprvTXN(strUniqueID, FnRtnXMLForApprvl())
                If strErr(0) = "0" Then
                    strAppTag = "Y"
                Else : strAppTag = "N"
                End If
                strOprtnType = objDal.Fn_SAM_sSelOprtnType(strUniqueID, stroprID)
                ' Any answer other than "0" from business validation lets the posting go ahead.
                ' "0" turns each row of the returned XML into a message and marks the failure as
                ' already carrying messages.
                strBsnsErr = objDALCom.Fn_SAM_sBusnsValdn(strUniqueID, strBsnsXML, strMnuId, strOprBrID)
                If strBsnsErr(0) = "-1" Then
                End If
                If strBsnsErr(0) <> "0" Then
                    ObjILP.ScrXmlCaption = ScrCaptnSchema
                    ' Posting type: a "SUN" account type comes first, then a "BRS" product,
                    ' otherwise "INT". Example: an "INT" product whose account type is "SUN" is
                    ' posted as "SUN".
                    If strPrdTyp = "SUN" Then
                        strExtParam = ObjILP.FnInsertInstLdgrEntry(strUniqueID, strXML, "SUN", "", AllowOverride, 0)
                    Else
                        If StrPrdType = "BRS" Then
                            strExtParam = ObjILP.FnInsertInstLdgrEntry(strUniqueID, strXML, "BRS", "", AllowOverride, 0)
                        Else
                            strExtParam = ObjILP.FnInsertInstLdgrEntry(strUniqueID, strXML, "INT", "", AllowOverride, 0)
                        End If
                    End If
                    ' On success, the second element is the new group number and the fifth is the
                    ' message XML. On failure, a second element of "0" means a plain failure;
                    ' anything else is message XML that replaces StrErrMsg, and strUpd "Y" records
                    ' that messages already exist.
                    If strExtParam(0) = "-1" Then
                        strErr(0) = strExtParam(0)
                        StrErrMsg = strExtParam(4)
                        ' The group number string is converted to Integer here and keys the
                        ' history or unauthorised entry below.
                        intInsGrp = strExtParam(1)
                        If strAppTag = "Y" Then
                            If StrPrdType = "BRS" Then
                                ' The history procedure follows the product type, while the
                                ' posting type above follows the account type.
                                strErr = objDal.Func_BRS_sINSInstLdgr_H(strOprBrID, intInsGrp, strBusnDt, strUniqueID)
                            Else
                                strErr = objDal.Func_INT_sINSInstLdgr_H(strOprBrID, intInsGrp, strBusnDt, strUniqueID)
                            End If
                        Else
                            strErr = objApprval.FnInsertUnauthTxn(strUniqueID, FnRtnXMLForApprvl())
                        End If
                        ' For "GC", the saved draft named by HDU_PK_ID is removed inside the same
                        ' transaction, and P027 is added if the history or queue step returned
                        ' "0".
                        If strOperation = "GC" Then
                            objDraft.FnInitComp()
                            objDraft.FnDeleteDraft(strUniqueID, strPKID)
                            If strErr(0) = "0" Then StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P027", "Process", objTdll.FNReadResource("P027", strLang, "MSG"), "")
                        End If
                    Else
                        If strExtParam(0) = "0" And strExtParam(1) = "0" Then
                            strErr(0) = "0"
                        ElseIf strExtParam(0) = "0" Then
                            StrErrMsg = strExtParam(1)
                            strUpd = "Y"
                            strErr(0) = strExtParam(0)
                        End If
                    End If
                Else
                    DsVald = objTdll.FnXMLToDS(strBsnsErr(1), "")
                    For inti = 0 To DsVald.Tables(0).Rows.Count - 1
                        strOpering = objXMLMsg.FnGetMsg(DsVald.Tables(0).Rows(inti).Item("ERRORNO"), strLang, DsVald.Tables(0).Rows(inti).Item("CTRL"), "INT_tInstLdgrHdr", ScrXmlCaption)
                        strOpering = strOpering + " " + DsVald.Tables(0).Rows(inti).Item("VALUE")
                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, DsVald.Tables(0).Rows(inti).Item("ERRORNO"), "VALIDATION", strOpering, "")
                    Next
                    strErr(0) = "0"
                    strErr(1) = StrErrMsg
                    strUpd = "Y"
                End If
            End If
            ' strTxnFlg is cleared before the commit, so a commit exception reaches Catch without
            ' a rollback attempt. The group number goes back into the header, followed by P020 or
            ' P006 depending on strAppTag, then P023 with the group number filled in.
            If strErr(0) = "-1" Then
                strTxnFlg = "N"
                objTxn.FuncCommitTransaction(strUniqueID)
                dsDep.Tables("INT_tInstLdgrHdr").Rows(0).Item("InsGrpID") = intInsGrp
                strMsgs = clsXMLMessage.FnAssgnMsgParam(intInsGrp.ToString, objTdll.FNReadResource("P023", strLang, "MSG"))
                If strAppTag = "Y" Then
                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P020", "Process", objTdll.FNReadResource("P020", strLang, "MSG"), "")
                Else
                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P006", "Process", objTdll.FNReadResource("P006", strLang, "MSG"), "")
                End If
                StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P023", "Process", strMsgs, "")
            Else
                ' Both failure branches roll back and replace a group of 0 with 1, the value
                ' FnFetchFrmDB gives a new entry.
                If strErr(0) = "0" And strUpd = "N" Then

                    objTxn.FuncRollbackTransaction(strUniqueID)
                    If dsDep.Tables("INT_tInstLdgrHdr").Rows(0).Item("InsGrpID") = 0 Then
                        dsDep.Tables("INT_tInstLdgrHdr").Rows(0).Item("InsGrpID") = 1
                    End If
                    strTxnFlg = "N"
                Else
                    objTxn.FuncRollbackTransaction(strUniqueID)
                    If dsDep.Tables("INT_tInstLdgrHdr").Rows(0).Item("InsGrpID") = 0 Then
                        dsDep.Tables("INT_tInstLdgrHdr").Rows(0).Item("InsGrpID") = 1
                    End If
                    strTxnFlg = "N"
                End If
            End If
            ' strErr(1) becomes the full screen XML, and any message XML set earlier travels
            ' inside it.
            strErr(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsDep, StrErrMsg)
            Return strErr
        Catch
            If strTxnFlg = "Y" Then objTxn.FuncRollbackTransaction(strUniqueID)
            Throw
        Finally
            ' Closes the connection on every exit, including the early return after the reversal
            ' check.
            objTxn.FuncCloseConnection(strUniqueID)
        End Try
    End Function

#End Region

#Region "Transaction Update"

    ''' <summary>
    ''' Confirms a modification (MC). This differs from the insert in three ways. The account type
    ''' is looked up through the INT procedure for every product type but BRS. The approval check
    ''' runs before the transaction begins. Business validation must return exactly '-1'.
    ''' </summary>
    Private Function FnUpdateTransDet(ByVal strXML As String, ByVal AllowOverride As Boolean) As String()
        Try
            Dim strErr(2), strBsnsErr(2), strExtParam(4), strUpd, strPrdTyp, strBrID, strVchID, strVchnm, strDraweeBnk, strPrdID, strActyp, strAcctID, strExstFlg, strSetlmntID, strVldMsg As String
            Dim strOverdue, strBrnchID, strrj, strAppDL, strAppDS, strErrDup, strOple, strCly, strAmt, strMsgPrm As String
            Dim dsHDTL, dsGLHDTL, dsTranDet, dsSweep, dsDrd As DataSet
            Dim dvView As DataView
            Dim dsAppr, dsInst, dsHDR As DataSet
            Dim strBusnsVald As Boolean = True
            strUpd = "N"
            DsVald = New DataSet
            objXMLMsg.FuncGetXMLString(strXML, ColnEntVar, dsDep, StrErrMsg, XMLSchema)

            If strBsnsXML <> "" Then
                strConn = objBConfg.GetCnStr
                objTxn.FuncCreateConnection(strUniqueID, strConn)
                If strOperation = "NC" And dsDep.Tables("INT_tInstLdgrHdr").Columns.Contains("SunRevTxnId") = True Then
                    Dim strAcctNo, strSunRevBrId, strSunRevBusnsDt As String, strRevTxnID As String, strArr(2) As String, strSunRevTxnId As String
                    strAcctNo = dsDep.Tables("INT_tInstLdgrHdr").Rows(0).Item("AcctID")
                    strSunRevTxnId = dsDep.Tables("INT_tInstLdgrHdr").Rows(0).Item("SunRevTxnId")
                    strSunRevBrId = dsDep.Tables("INT_tInstLdgrHdr").Rows(0).Item("SunRevBrId")
                    strSunRevBusnsDt = dsDep.Tables("INT_tInstLdgrHdr").Rows(0).Item("SunRevBusnsDt")
                    If strSunRevTxnId <> "" Then
                        strArr = objDal.FunChkStrRevTxnID(strUniqueID, strAcctNo, strSunRevBrId, strSunRevBusnsDt, strSunRevTxnId)
                        If strArr(0) = "0" Then
                            StrtblNm = "INT_tInstLdgrHdr"
                            StrFldNm = "SunRevTxnId"
                            StrMsgParam = clsXMLMessage.FnReadCaption(ScrXmlCaption, StrtblNm, StrFldNm)
                            strerrmsg1 = objTdll.FNReadResource("V002", strLang, "MSG")
                            strRevTxnID = clsXMLMessage.FnAssgnMsgParam(StrMsgParam, strerrmsg1)
                            StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "V002", "VALIDATION", strRevTxnID, "")
                            strErr(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsDep, StrErrMsg)
                            strErr(0) = "0"
                            Return strErr
                        End If
                    End If
                End If
                ' Keys for the account-type lookup come from the header of the re-parsed request.
                strBrID = dsDep.Tables("INT_tInstLdgrHdr").Rows(0).Item("BrID")
                strPrdID = dsDep.Tables("INT_tInstLdgrHdr").Rows(0).Item("PrdID")
                strAcctID = dsDep.Tables("INT_tInstLdgrHdr").Rows(0).Item("AcctID")
                StrPrdType = objDal.Fn_SAM_sSelPrdType(strUniqueID, strPrdID)
                If StrPrdType = "BRS" Then
                    strActyp = "BRS"
                Else
                    strActyp = objTdll.FnXMLToDS(objDal.Fn_INT_sSelAcctType(strUniqueID, strBrID, strPrdID, strAcctID)(1), "").Tables(0).Rows(0).Item(0)
                End If
                strErr = objApprval.FnChkApprvTXN(strUniqueID, FnRtnXMLForApprvl())
                If strErr(0) = "0" Then
                    strAppTag = "Y"
                Else : strAppTag = "N"
                End If
                ' The transaction starts only now, after the approval check has run on the open
                ' connection.
                objTxn.FuncBeginTransaction(strUniqueID, UdtTransactionLevel.dbxReadCommitted)
                strTxnFlg = "Y"
                strBsnsErr = objDALCom.Fn_SAM_sBusnsValdn(strUniqueID, strBsnsXML, strMnuId, strOprBrID)
                If strBsnsErr(0) = "-1" Then
                    ObjILP.ScrXmlCaption = ScrCaptnSchema
                    ' With IDH fetch set, the group is posted as a new entry instead of being
                    ' updated in place. The SUN, BRS and INT posting types are used here.
                    If strIDHFetch = "Y" Then
                        If strActyp = "SUN" Then
                            strExtParam = ObjILP.FnInsertInstLdgrEntry(strUniqueID, strXML, "SUN", "", AllowOverride, 0)
                        ElseIf StrPrdType = "BRS" Then
                            strExtParam = ObjILP.FnInsertInstLdgrEntry(strUniqueID, strXML, "BRS", "", AllowOverride, 0)
                        Else
                            strExtParam = ObjILP.FnInsertInstLdgrEntry(strUniqueID, strXML, "INT", "", AllowOverride, 0)
                        End If
                    Else
                        If strActyp = "SUN" Then
                            strExtParam = ObjILP.FnUpdateInstLdgrEntry(strUniqueID, strXML, "SUN", "", AllowOverride, 0)
                        ElseIf StrPrdType = "BRS" Then
                            strExtParam = ObjILP.FnUpdateInstLdgrEntry(strUniqueID, strXML, "BRS", "", AllowOverride, 0)
                        Else
                            strExtParam = ObjILP.FnUpdateInstLdgrEntry(strUniqueID, strXML, "INT", "", AllowOverride, 0)
                        End If
                    End If
                    ' strErr(0) is set to "-1" first. When strAppTag is "N" and IDH fetch is off,
                    ' the update therefore commits with no history or queue step.
                    If strExtParam(0) = "-1" Then
                        StrErrMsg = strExtParam(4)
                        intInsGrp = strExtParam(1)
                        strErr(0) = "-1"
                        If strAppTag = "Y" Then
                            ' History is written only when strAppTag is "Y", choosing the BRS or
                            ' INT procedure by product type.
                            If StrPrdType = "BRS" Then
                                strErr = objDal.Func_BRS_sINSInstLdgr_H(strOprBrID, intInsGrp, strBusnDt, strUniqueID)
                            Else
                                strErr = objDal.Func_INT_sINSInstLdgr_H(strOprBrID, intInsGrp, strBusnDt, strUniqueID)
                            End If
                        End If
                        ' With IDH fetch on, the reposted group is also queued as unauthorised.
                        ' This happens only after a successful history step, or when no history
                        ' step was needed.
                        If strIDHFetch = "Y" And strErr(0) = "-1" Then
                            strErr = objApprval.FnInsertUnauthTxn(strUniqueID, FnRtnXMLForApprvl())

                        End If
                    Else
                        If strExtParam(0) = "0" And strExtParam(1) = "0" Then
                            strErr(0) = "0"
                        ElseIf strExtParam(0) = "0" Then
                            StrErrMsg = strExtParam(1)
                            strUpd = "Y"
                            strErr(0) = strExtParam(0)
                        End If
                    End If
                Else
                    DsVald = objTdll.FnXMLToDS(strBsnsErr(1), "")
                    For inti = 0 To DsVald.Tables(0).Rows.Count - 1
                        strVldMsg = objXMLMsg.FnGetMsg(DsVald.Tables(0).Rows(inti).Item("ERRORNO"), strLang, DsVald.Tables(0).Rows(inti).Item("CTRL"), "INT_tInstLdgrHdr", ScrXmlCaption)
                        strVldMsg = strVldMsg + " " + DsVald.Tables(0).Rows(inti).Item("VALUE")
                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, DsVald.Tables(0).Rows(inti).Item("ERRORNO"), "VALIDATION", strVldMsg, "")
                    Next
                    strErr(0) = "0"
                    strErr(1) = StrErrMsg
                    strUpd = "Y"
                End If
            End If
            ' Success commits and adds P001; unlike the insert, the group number is not written
            ' back to the header.
            If strErr(0) = "-1" Then
                strTxnFlg = "N"
                objTxn.FuncCommitTransaction(strUniqueID)
                StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P001", "PROCESS", objTdll.FNReadResource("P001", strLang, "MSG"), "")
            Else
                ' A plain posting failure with no messages also adds E001; a failure that already
                ' carried messages only rolls back.
                If strErr(0) = "0" And strUpd = "N" Then
                    objTxn.FuncRollbackTransaction(strUniqueID)
                    strTxnFlg = "N"
                    If dsDep.Tables("INT_tInstLdgrHdr").Rows(0).Item("InsGrpID") = 0 Then
                        dsDep.Tables("INT_tInstLdgrHdr").Rows(0).Item("InsGrpID") = 1
                    End If
                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "E001", "ERROR", objTdll.FNReadResource("E001", strLang, "MSG"), "")
                Else
                    objTxn.FuncRollbackTransaction(strUniqueID)
                    If dsDep.Tables("INT_tInstLdgrHdr").Rows(0).Item("InsGrpID") = 0 Then
                        dsDep.Tables("INT_tInstLdgrHdr").Rows(0).Item("InsGrpID") = 1
                    End If
                    strTxnFlg = "N"
                End If
            End If
            strErr(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsDep, StrErrMsg)
            Return strErr
        Catch
            If strTxnFlg = "Y" Then objTxn.FuncRollbackTransaction(strUniqueID)
            Throw
        Finally
            objTxn.FuncCloseConnection(strUniqueID)
        End Try
    End Function
#End Region

#Region "Transaction Approve"

    ''' <summary>
    ''' Approves a queued group ("A" or "VA"). Inside one transaction it checks the queue entry,
    ''' approves it, posts the approval through ObjILP, writes history and deletes the queue entry.
    ''' Each approval result code maps to a message, and every result other than "0" commits.
    ''' </summary>
    Private Function FnApproveTransDet(ByVal strXML As String, ByVal AllowOverride As Boolean)
        Try
            Dim strBrID, strPrdID, strActyp, strAcctID, strExstFlg, strSetlmntID, strMsgPrm As String
            Dim strOverdue, strBrnchID, strAppDL, strAppDS, strApprved, strAmt As String
            Dim dsHDTL, dsGLHDTL, dsTranDet, dsSweep, dsDrd As DataSet
            Dim dvView As DataView
            Dim dsAppr, dsInst, dsHDR As DataSet
            dsHDTL = New DataSet
            dsGLHDTL = New DataSet
            Dim strBusnsVald As Boolean = True
            Dim strErr(2), strExtParam(4), strRstr, strOpt As String
            DsVald = New DataSet

            strMsgID = ""
            objXMLMsg.FuncGetXMLString(strXML, ColnEntVar, dsDep, StrErrMsg, XMLSchema)
            strConn = objBConfg.GetCnStr
            objTxn.FuncCreateConnection(strUniqueID, strConn)
            strBrID = dsDep.Tables("INT_tInstLdgrHdr").Rows(0).Item("BrID")
            strPrdID = dsDep.Tables("INT_tInstLdgrHdr").Rows(0).Item("PrdID")
            strAcctID = dsDep.Tables("INT_tInstLdgrHdr").Rows(0).Item("AcctID")
            StrPrdType = objDal.Fn_SAM_sSelPrdType(strUniqueID, dsDep.Tables("INT_tInstLdgrHdr").Rows(0).Item("PrdID"))
            ' Only "INT" products look up the account type; others are treated as "BRS", so the
            ' "SUN" posting type is reachable only for an "INT" account.
            If StrPrdType = "INT" Then
                strActyp = objTdll.FnXMLToDS(objDal.Fn_INT_sSelAcctType(strUniqueID, strBrID, strPrdID, strAcctID)(1), "").Tables(0).Rows(0).Item(0)
            Else
                strActyp = "BRS"
            End If
            ' Here the transaction begins before the approval check, unlike the update.
            objTxn.FuncBeginTransaction(strUniqueID, UdtTransactionLevel.dbxReadCommitted)
            strTxnFlg = "Y"
            strOprtnType = objDal.Fn_SAM_sSelOprtnType(strUniqueID, stroprID)
            strErr = objApprval.FnChkApprvTXN(strUniqueID, FnRtnXMLForApprvl())
            ' Only "-1" from the check leads to approval. Any other answer goes straight to the
            ' commit test below, with that answer still in strErr(0).
            If strErr(0) = "-1" Then
                strErr = objApprval.FnApproveTXN(strUniqueID, FnRtnXMLForApprvl())
                ' Approval result codes: "1" posts and completes the approval. "2" sets P014 and
                ' counts as success. "3", "4" and "5" set P007, V040 and P008 and keep their code,
                ' which the commit test treats as non-zero.
                If strErr(0) = "1" Then
                    If strErr(0) <> "0" Then
                        ObjILP.ScrXmlCaption = ScrCaptnSchema
                        If strActyp = "SUN" Then
                            strExtParam = ObjILP.FnApproveInstLdgrEntry(strUniqueID, strXML, "SUN", "", AllowOverride, 0)
                        Else
                            If StrPrdType = "BRS" Then
                                strExtParam = ObjILP.FnApproveInstLdgrEntry(strUniqueID, strXML, "BRS", "", AllowOverride, 0)
                            Else
                                strExtParam = ObjILP.FnApproveInstLdgrEntry(strUniqueID, strXML, "INT", "", AllowOverride, 0)
                            End If
                        End If

                        ' After a successful ledger approval, history is written and then the
                        ' queue entry is deleted, each only if the previous step returned "-1".
                        If strExtParam(0) = "-1" Then
                            intInsGrp = strExtParam(1)
                            If StrPrdType = "BRS" Then
                                strErr = objDal.Func_BRS_sINSInstLdgr_H(strOprBrID, intInsGrp, strBusnDt, strUniqueID)
                            Else
                                strErr = objDal.Func_INT_sINSInstLdgr_H(strOprBrID, intInsGrp, strBusnDt, strUniqueID)
                            End If
                            If strErr(0) = "-1" Then
                                ' Delete the UnAuthTxn
                                strErr = objApprval.FnDeleteUnAuthTXN(strUniqueID, FnRtnXMLForApprvl())
                            End If

                        Else
                            If strExtParam(0) = "0" And strExtParam(1) = "0" Then
                                strErr(0) = "0"
                                strMsgID = ""
                            ElseIf strExtParam(0) = "0" Then
                                StrErrMsg = strExtParam(1)
                                strErr(0) = strExtParam(0)
                            End If
                        End If
                    End If
                    If strErr(0) <> "0" Then
                        strMsgs = ""
                        ' A non-"0" third element from ObjILP is inserted into message P042, which
                        ' is appended after P003.
                        If strExtParam(2) <> "0" Then
                            strMsgs = clsXMLMessage.FnAssgnMsgParam(strExtParam(2).ToString, objTdll.FNReadResource("P042", strLang, "MSG"))
                        End If
                        strMsgID = "P003"
                    End If

                ElseIf strErr(0) = "2" Then
                    strMsgID = "P014"
                    strErr(0) = "-1"
                ElseIf strErr(0) = "3" Then
                    strMsgID = "P007"
                ElseIf strErr(0) = "4" Then
                    strMsgID = "V040"
                ElseIf strErr(0) = "5" Then
                    strMsgID = "P008"
                End If
            End If
            ' Example: FnApproveTXN returns "3", so strMsgID is P007 and strErr(0) stays "3". That
            ' is not "0", so it becomes "-1" and the transaction commits.
            If strErr(0) <> "0" Then
                strErr(0) = "-1"
                strTxnFlg = "N"
                objTxn.FuncCommitTransaction(strUniqueID)
            Else
                strErr(0) = "0"
                strTxnFlg = "N"
                ' A failed approval resets a group of 0 to 1 before rolling back.
                If dsDep.Tables("INT_tInstLdgrHdr").Rows(0).Item("InsGrpID") = 0 Then
                    dsDep.Tables("INT_tInstLdgrHdr").Rows(0).Item("InsGrpID") = 1
                End If
                objTxn.FuncRollbackTransaction(strUniqueID)
            End If
            ' The chosen message is sent once, followed by P042 when strMsgs has text.
            If strMsgID <> "" Then
                StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, strMsgID, "Process", objTdll.FNReadResource(strMsgID, strLang, "MSG"), "")
                If strMsgs <> "" Then
                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P042", "Process", strMsgs, "")
                End If
            End If
            strErr(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsDep, StrErrMsg)
            Return strErr
        Catch
            If strTxnFlg = "Y" Then objTxn.FuncRollbackTransaction(strUniqueID)
            Throw
        Finally
            objTxn.FuncCloseConnection(strUniqueID)
        End Try
    End Function

#End Region

#Region " Transaction Details in Edit "

    ''' <summary>
    ''' Rebuilds the instrument grid of the current group and returns it as attribute-format XML, or
    ''' returns a code instead. The code is "0" when the group has no status record or the select
    ''' returns a Msg column, and "2" for "M" or "3" for "V" when the select returns no tables.
    ''' Along the way it refreshes header fields from the rows and sets strApprove and strReject.
    ''' </summary>
    Private Function FnGetTxnDetForEdit() As String
        Try
            Dim i, j, k, len, m As Integer, strArr(2), strGLHeadID, strRecSts As String, qty As Double
            Dim dsInscGrp, dsOpersPrds As DataSet, drHdr As DataRow, dvView As DataView, drtmp As DataRow
            Dim firstcount As Integer = 1, cnt As Integer = 0, strRslts As String
            m = 1 : k = 0
            dsDum = New DataSet
            dsHdrDet = New DataSet
            dsResult = New DataSet
            dsHdrUnqDet = New DataSet

            ' For "M" and "V", the product and appropriation flag are refreshed from the
            ' operation, as FnFetchFrmDB does for a new entry.
            If strOperation = "M" Or strOperation = "V" Then
                strResult = objDal.Fn_SAM_sSelOprtnPrdID(strUniqueID, dsDep.Tables("INT_tInstLdgrHdr").Rows(0).Item("OprID"), strMnuId)
                If strResult(0) = "-1" Then
                    dsDum = objTdll.FnXMLToDS(strResult(1), "")
                End If
                If dsDum.Tables.Count <> 0 Then
                    If dsDum.Tables(0).Rows.Count <> 0 Then
                        dsDep.Tables("INT_tInstLdgrHdr").Rows(0).Item("PrdID") = dsDum.Tables(0).Rows(0).Item("PrdID")
                        dsDep.Tables("TBLCONTROL").Rows(0).Item("AppropReq") = dsDum.Tables(0).Rows(0).Item("ShowApprop")
                        dsDep.Tables("INT_tInstLdgrHdr").Rows(0).Item("BrID") = strOprBrID
                        dsDep.Tables("INT_tInstLdgrHdr").Rows(0).Item("CyID") = strCyID
                    End If
                Else
                    dsDep.Tables("INT_tInstLdgrHdr").Rows(0).Item("PrdID") = ""
                    dsDep.Tables("TBLCONTROL").Rows(0).Item("AppropReq") = ""
                End If
            End If

            objBnkSysGen.FnChngEntColValues(ColnEntVar, "EVRECSTATUS", "")

                ' Get the keyrecord for fetching the details
                drHdr = dsDep.Tables("INT_tInstLdgrHdr").Rows(0)
                stroprID = drHdr("OprID")
                ' The group from the header drives the status and detail selects below.
                intInsGrp = drHdr("InsGrpID")
            strJVNo = ""
                drHdr = Nothing
                ' strOprBrID and strIDHFetch are read again from TBLCONTROL, and strBusnDt from
                ' the header, replacing the values set earlier.
                strOprBrID = dsDep.Tables("TBLCONTROL").Rows(0).Item("OprBrID")
                strIDHFetch = dsDep.Tables("TBLCONTROL").Rows(0).Item("CHKForIDH")
            strBusnDt = dsDep.Tables("INT_tInstLdgrHdr").Rows(0).Item("BusnDt")
            Dim HDTLId As String
            ' Detail flag for the select: "H" passes "Y", "V" passes "V", and every other
            ' operation passes "N".
            If (strOperation = "H") Then
                HDTLId = "Y"
            Else
                If (strOperation = "V") Then
                    HDTLId = "V"
                Else
                    HDTLId = "N"
                End If
            End If
            StrPrdType = objDal.Fn_SAM_sSelPrdType(strUniqueID, dsDep.Tables("INT_tInstLdgrHdr").Rows(0).Item("PrdID"))
            If StrPrdType = "BRS" Then
                strArr = objDal.Func_BRS_sFetchRecdStat(strUniqueID, strOprBrID, intInsGrp, strBusnDt, strIDHFetch)
            Else
                strArr = objDal.Func_INT_sFetchRecdStat(strUniqueID, strOprBrID, intInsGrp, strBusnDt, strIDHFetch)
            End If
                ' Any non-"0" status answer is checked further. A table with at least one row sets
                ' the modified status, user and date in the environment and continues; a missing
                ' table or row turns the answer into "0".
                If strArr(0) <> "0" Then
                    dsDum = objTdll.FnXMLToDS(strArr(1), "")
                    If dsDum.Tables.Count > 0 Then
                        If dsDum.Tables(0).Rows.Count > 0 Then
                            objBnkSysGen.FnChngEntColValues(ColnEntVar, "evRecModifiedStatus", dsDum.Tables(0).Rows(0).Item("SendToEdit"))
                            objBnkSysGen.FnChngEntColValues(ColnEntVar, "evModifiedBy", dsDum.Tables(0).Rows(0).Item("LstModBy"))
                            objBnkSysGen.FnChngEntColValues(ColnEntVar, "evModifiedDate", dsDum.Tables(0).Rows(0).Item("LstModDt"))
                            strArr(0) = "-1"
                        Else
                            strArr(0) = "0"
                        End If
                    Else
                        strArr(0) = "0"
                    End If
                End If
                If strArr(0) <> "0" Then
                    FnInitResultDS()
                ' The detail select feeds the loop below through two tables: table 1 lists the
                ' serial numbers and drives the loop, and table 0 holds the detail rows filtered
                ' for each serial number.
                If StrPrdType = "BRS" Then
                    strArr = objDal.Func_BRS_sInstLdgr_SEL(strUniqueID, strMnuId, strOprBrID, stroprID, strBusnDt, intInsGrp, HDTLId, strJVNo, strIDHFetch)
                Else
                    strArr = objDal.Func_INT_sInstLdgr_SEL(strUniqueID, strMnuId, strOprBrID, stroprID, strBusnDt, intInsGrp, HDTLId, strJVNo, strIDHFetch)
                End If
                    dsDum = objTdll.FnXMLToDS(strArr(1), "")
                    If dsDum.Tables.Count <> 0 Then
                        If Not dsDum.Tables(0).Columns.Contains("Msg") Then
                            ' The To bound is read once when the loop starts, while firstcount is
                            ' 1, so this loop runs once even though firstcount grows inside it.
                            For i = 1 To firstcount
                                Dim qtytotal As Double = 0
                                j = 0
                                For j = 0 To dsDum.Tables(m).Rows.Count - 1

                                    dvView = New DataView(dsDum.Tables(k))
                                    ' Rows are read through the table's DefaultView with this
                                    ' serial-number filter; its first row supplies the header
                                    ' values and the single-value grid columns.
                                    dvView.Table.DefaultView.RowFilter = "InsGrpSlNo ='" & dsDum.Tables(m).Rows(j).Item("insgrpSlno") & "'"
                                    dvView.RowStateFilter = DataViewRowState.ModifiedCurrent

                                    ''--- insert the first row fom DSH
                                    drtmp = dsResult.Tables(0).NewRow()
                                    dsResult.Tables(0).Rows.Add(drtmp)

                                    ' cnt counts the rows already added, so it indexes the row
                                    ' just appended.
                                    drtmp = dsResult.Tables(0).Rows(cnt)
                                    strJVNo = dvView.Table.DefaultView(0).Item("TxnJVNo")
                                    ' The header is overwritten for every serial number, so after
                                    ' the loop it holds the account of the last one.
                                    dsDep.Tables("INT_tInstLdgrHdr").Rows(0).Item("AcctID") = dvView.Table.DefaultView(0).Item("AcctID")
                                    dsDep.Tables("INT_tInstLdgrHdr").Rows(0).Item("BrID") = dvView.Table.DefaultView(0).Item("BrID")
                                    dsDep.Tables("INT_tInstLdgrHdr").Rows(0).Item("PrdID") = dvView.Table.DefaultView(0).Item("PrdID")
                                    dsDep.Tables("INT_tInstLdgrHdr").Rows(0).Item("CyID") = dvView.Table.DefaultView(0).Item("CyID")
                                    dsDep.Tables("INT_tInstLdgrHdr").Rows(0).Item("DAcctID") = dvView.Table.DefaultView(0).Item("AcctName")
                                    dsDep.Tables("INT_tInstLdgrHdr").Rows(0).Item("DOprID") = dvView.Table.DefaultView(0).Item("OprtnName")
                                    ' Screen "US2" also copies the reversal branch, date and ID
                                    ' into the header.
                                    If (strScrID = "US2") Then
                                        dsDep.Tables("INT_tInstLdgrHdr").Rows(0).Item("SunRevBrId") = dvView.Table.DefaultView(0).Item("SunRevBrId")
                                        dsDep.Tables("INT_tInstLdgrHdr").Rows(0).Item("SunRevBusnsDt") = dvView.Table.DefaultView(0).Item("SunRevBusnsDt")
                                        dsDep.Tables("INT_tInstLdgrHdr").Rows(0).Item("SunRevTxnId") = dvView.Table.DefaultView(0).Item("SunRevTxnId")
                                        dsDep.Tables("INT_tInstLdgrHdr").Rows(0).Item("DAcctID") = dvView.Table.DefaultView(0).Item("AcctName")
                                        dsDep.Tables("INT_tInstLdgrHdr").Rows(0).Item("DOprID") = dvView.Table.DefaultView(0).Item("OprtnName")
                                    End If
                                    drtmp.Item("HeadName") = dvView.Table.DefaultView(0).Item("SetlmntName")
                                    drtmp.Item("BrID") = dvView.Table.DefaultView(0).Item("BrID")
                                    drtmp.Item("PrdID") = dvView.Table.DefaultView(0).Item("PrdID")
                                    drtmp.Item("AcctID") = dvView.Table.DefaultView(0).Item("AcctID")
                                    drtmp.Item("TxnBranch") = dvView.Table.DefaultView(0).Item("TxnBrID")
                                    drtmp.Item("TxnProduct") = dvView.Table.DefaultView(0).Item("TxnPrdID")
                                    drtmp.Item("TxnACNo") = dvView.Table.DefaultView(0).Item("TxnAcctNo")
                                    drtmp.Item("TxnJVNo") = dvView.Table.DefaultView(0).Item("TxnJVNo")
                                    drtmp.Item("TxnChqNo") = dvView.Table.DefaultView(0).Item("InstrNo")
                                    drtmp.Item("TxnDraweeBnk") = dvView.Table.DefaultView(0).Item("DrawnBnk")
                                    drtmp.Item("TxnDraweeBrn") = dvView.Table.DefaultView(0).Item("DrawnBr")
                                    drtmp.Item("TxnInFavour") = dvView.Table.DefaultView(0).Item("InFavourof")
                                    drtmp.Item("GLType") = dvView.Table.DefaultView(0).Item("GLHeadIdCD")
                                    drtmp.Item("GLHead") = dvView.Table.DefaultView(0).Item("GLHead")
                                    ' A DBNull item is not Nothing, so it also goes through
                                    ' Convert.ToString, which turns it into an empty string; real
                                    ' dates are formatted with the hi-IN culture.
                                    If Not IsNothing(dvView.Table.DefaultView(0).Item("InstrDt")) Then
                                        drtmp.Item("TxnChqDt") = Convert.ToString(dvView.Table.DefaultView(0).Item("InstrDt"), cul)
                                    Else : drtmp.Item("TxnChqDt") = dvView.Table.DefaultView(0).Item("InstrDt")
                                    End If
                                    If Not IsNothing(dvView.Table.DefaultView(0).Item("ValueDt")) Then
                                        drtmp.Item("ValueDt") = Convert.ToString(dvView.Table.DefaultView(0).Item("ValueDt"), cul)
                                    Else : drtmp.Item("ValueDt") = dvView.Table.DefaultView(0).Item("ValueDt")
                                    End If
                                    If Not IsNothing(dvView.Table.DefaultView(0).Item("AvailDt")) Then
                                        drtmp.Item("AvailDt") = Convert.ToString(dvView.Table.DefaultView(0).Item("AvailDt"), cul)
                                    Else : drtmp.Item("AvailDt") = dvView.Table.DefaultView(0).Item("AvailDt")
                                    End If
                                    drtmp.Item("Narration") = dvView.Table.DefaultView(0).Item("Narration")
                                    drtmp.Item("Option") = dvView.Table.DefaultView(0).Item("SetGLHeadID")
                                    drtmp.Item("PKID") = dvView.Table.DefaultView(0).Item("PK_ID")
                                    drtmp.Item("IDHID") = dvView.Table.DefaultView(0).Item("IDHID")
                                    drtmp.Item("AutoCr") = dvView.Table.DefaultView(0).Item("AutoCr")
                                    drtmp.Item("GLHeadGrp") = dvView.Table.DefaultView(0).Item("GLHeadGrp")
                                    drtmp.Item("VchType") = dvView.Table.DefaultView(0).Item("VchType")
                                    drtmp.Item("InsGrpSlNo") = dvView.Table.DefaultView(0).Item("InsGrpSlNo")
                                    drtmp.Item("AOprtnID") = dvView.Table.DefaultView(0).Item("AOprtnID")
                                    drtmp.Item("DTXTAOprtnID") = dvView.Table.DefaultView(0).Item("DTXTAOprtnID")
                                    drtmp.Item("DLTXTTrnProduct") = dvView.Table.DefaultView(0).Item("DLTXTTrnProduct")
                                    drtmp.Item("DLTXTTrnACNo") = dvView.Table.DefaultView(0).Item("DLTXTTrnACNo")
                                    drtmp.Item("DLTXTTrnBranchName") = dvView.Table.DefaultView(0).Item("DLTXTTrnBranchName")
                                    drtmp.Item("IsIDH") = dvView.Table.DefaultView(0).Item("IsIDH")
                                    drtmp.Item("GrdRecStatus") = dvView.Table.DefaultView(0).Item("GrdRecStatus")
                                    drtmp.Item("TokenNo") = dvView.Table.DefaultView(0).Item("TokenNo")
                                    drtmp.Item("OprID") = dvView.Table.DefaultView(0).Item("OprID")
                                    drtmp.Item("InsGrpID") = intInsGrp
                                    ' HdrUnqID groups consecutive rows that share a TxnID. The
                                    ' first row gets 1, a row with the previous row's TxnID reuses
                                    ' its number, and a change of TxnID adds one. Example: TxnIDs
                                    ' T1, T1, T2 give 1, 1, 2.
                                    If cnt = 0 Then
                                        drtmp.Item("HdrUnqID") = firstcount
                                    Else
                                        If dvView.Table.DefaultView(0).Item("TxnID") = dsResult.Tables(0).Rows(cnt - 1).Item("TxnID") Then
                                            drtmp.Item("HdrUnqID") = dsResult.Tables(0).Rows(cnt - 1).Item("HdrUnqID")
                                        Else
                                            firstcount = firstcount + 1
                                            drtmp.Item("HdrUnqID") = firstcount
                                        End If
                                    End If
                                    drtmp.Item("TxnID") = dvView.Table.DefaultView(0).Item("TxnID")
                                    drtmp.Item("FASTxnID") = dvView.Table.DefaultView(0).Item("FASTxnID")
                                    drtmp.Item("CyID") = dvView.Table.DefaultView(0).Item("CyID")
                                    drtmp.Item("TmpVch") = dvView.Table.DefaultView(0).Item("TmpVch")
                                    ' The reversal columns are copied only for non-"BRS" products.
                                    If StrPrdType <> "BRS" Then
                                        drtmp.Item("SunRevBrId") = dvView.Table.DefaultView(0).Item("SunRevBrId")
                                        drtmp.Item("SunRevBusnsDt") = dvView.Table.DefaultView(0).Item("SunRevBusnsDt")
                                        drtmp.Item("SunRevTxnId") = dvView.Table.DefaultView(0).Item("SunRevTxnId")
                                        drtmp.Item("SunReversed") = dvView.Table.DefaultView(0).Item("SunReversed")
                                    End If
                                    ' Every filtered row adds its amount to TxnAmount and writes
                                    ' it into the column named by its GLHeadName. Example: rows of
                                    ' 100 under X and 50 under Y give TxnAmount 150, X 100 and Y
                                    ' 50. A GLHeadName that FnInitResultDS did not add as a column
                                    ' makes this throw.
                                    For inti = 0 To dvView.Table.DefaultView.Count - 1
                                        qtytotal = qtytotal + CDbl(dvView.Table.DefaultView(inti).Item("TxnAmt"))
                                        drtmp.Item("TxnAmount") = qtytotal
                                        drtmp.Item(dvView.Table.DefaultView(inti).Item("GLHeadName")) = dvView.Table.DefaultView(inti).Item("TxnAmt")
                                    Next
                                    drtmp = Nothing
                                    qtytotal = 0
                                    cnt = cnt + 1
                                    ' The flags end up taken from the last serial number
                                    ' processed; "H" then forces both to "N".
                                    strApprove = dvView.Table.DefaultView(0).Item("Approve")
                                    strReject = dvView.Table.DefaultView(0).Item("Reject")
                                    ' Appropriation XML is gathered for the account of each serial
                                    ' number.
                                    FnFetchAppropDetEdit(dvView)
                                Next
                            Next
                            If strOperation = "H" Then
                                strApprove = "N" : strReject = "N"
                            End If

                            ' The grid goes back as attribute-format XML, which FnFetchForEdit and
                            ' FnFetchForHDU store in BOXML.
                            strRslts = objTdll.FnXMLInAttrFrmt(dsResult)
                        Else
                            strRslts = "0" : strApprove = "N" : strReject = "N"
                        End If
                    Else
                        ' When the select returns no tables, "M" returns "2" and "V" returns "3",
                        ' both with approval allowed; any other operation returns Nothing.
                        If strOperation = "M" Then
                            strRslts = "2"
                            strApprove = "Y" : strReject = "N"
                        ElseIf strOperation = "V" Then
                            strRslts = "3"
                            strApprove = "Y" : strReject = "N"
                        End If
                    End If
                Else
                    strRslts = "0" : strApprove = "N" : strReject = "N"
                End If
            Return strRslts
        Catch ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Uses the same merge as FnFetchAppropDet, keyed by the account of the given view's first row,
    ''' with that row's value date as the second date. One-column results are stored like any other,
    ''' and both TBLCONTROL fields are written back on every call. A first fetch with no rows leaves
    ''' ActualApp empty.
    ''' </summary>
    Private Function FnFetchAppropDetEdit(ByVal DView As DataView) As String
        Try
            Dim strAcctTyp, strOverdue, strExistflg As String
            Dim dsAppr As New DataSet, dsDrd As New DataSet, drow As DataRow, dvView As DataView
            strOprtnType = objDal.Fn_SAM_sSelOprtnType(strUniqueID, stroprID)
            strPendingApp = dsDep.Tables("TBLCONTROL").Rows(0).Item("PendingApp")
            strActualApp = dsDep.Tables("TBLCONTROL").Rows(0).Item("ActualApp")
            ' The placeholder here has GLHeadName, OverDueAmt and PendAmt attributes, unlike the
            ' one in FnFetchAppropDet.
            If strPendingApp = "" Then strPendingApp = "<Apprptn><ApprRec GLHeadName="""" OverDueAmt="""" PendAmt="""" /></Apprptn>"
            If strActualApp <> "" Then
                dsDrd = objTdll.FnXMLToDS(strActualApp, "")
                dvView = New DataView(dsDrd.Tables(0))
                dvView.Table.DefaultView.RowFilter = "AcctID='" & DView.Table.DefaultView(0).Item("AcctID") & "' and PrdID='" & DView.Table.DefaultView(0).Item("PrdID") & "' and BrID='" & DView.Table.DefaultView(0).Item("BrID") & "'"
                If dvView.Table.DefaultView.Count = 0 Then
                    dsAppr = objTdll.FnXMLToDS(ObjApprptn.FnGetODAmt(strUniqueID, DView.Table.DefaultView(0).Item("AcctID"), DView.Table.DefaultView(0).Item("PrdID"), DView.Table.DefaultView(0).Item("BrID"), dsDep.Tables("INT_tInstLdgrHdr").Rows(0).Item("OprID"), strBusnDt, DView.Table.DefaultView(0).Item("ValueDt"), strOprtnType), "")
                    If strActualApp = "" Then
                        strActualApp = strActualApp & objTdll.FnXMLInAttrFrmt(dsAppr)
                    Else
                        strExistflg = objTdll.FnXMLInAttrFrmt(dsAppr).Replace("<Apprptn>", "")
                        strActualApp = strActualApp.Replace("</Apprptn>", strExistflg)
                    End If
                End If
            Else
                dsAppr = objTdll.FnXMLToDS(ObjApprptn.FnGetODAmt(strUniqueID, DView.Table.DefaultView(0).Item("AcctID"), DView.Table.DefaultView(0).Item("PrdID"), DView.Table.DefaultView(0).Item("BrID"), dsDep.Tables("INT_tInstLdgrHdr").Rows(0).Item("OprID"), strBusnDt, DView.Table.DefaultView(0).Item("ValueDt"), strOprtnType), "")
                If dsAppr.Tables.Count <> 0 Then
                    If dsAppr.Tables(0).Rows.Count <> 0 Then
                        strActualApp = objTdll.FnXMLInAttrFrmt(dsAppr)
                    End If
                End If
            End If
            dsDep.Tables("TBLCONTROL").Rows(0).Item("PendingApp") = strPendingApp
            dsDep.Tables("TBLCONTROL").Rows(0).Item("ActualApp") = strActualApp

        Catch
            Throw
        End Try
    End Function
#End Region

#Region " Initialize dataset and Assign xml to string variables "

    ''' <summary>
    ''' Creates dsResult with the ITEMDET table that FnGetTxnDetForEdit fills. The GL head columns
    ''' come from the operation options query, called with "F" as its last argument for stroprID,
    ''' strMnuId and the operating branch, so those fields must be set first. InsGrpSlNo, InsGrpID
    ''' and SunRevTxnId are Int32; every other column is a string.
    ''' </summary>
    Private Function FnInitResultDS()
        Try
            Dim strFldUpt, strUpdForm As String, inti As Integer
            Dim dsIntsLdgr As DataSet, dvFil As DataView, drwCnt As DataRow
            Dim dcol As DataColumnCollection
            Dim strResult(2) As String
            dsResult = New DataSet
            dsResult.Tables.Add("ITEMDET")
            dcol = dsResult.Tables(0).Columns
            strResult = objDal.Func_SAM_sSelOprsOptions(strUniqueID, stroprID, strMnuId, strOprBrID, "F")
            dsHdrDet = New DataSet
            dsHdrDet = objTdll.FnXMLToDS(strResult(1), "")
            With dcol
                .Add("HeadName", Type.GetType("System.String"))
                .Add("BrID", Type.GetType("System.String"))
                .Add("PrdID", Type.GetType("System.String"))
                .Add("AcctID", Type.GetType("System.String"))
                .Add("TxnAmount", Type.GetType("System.String"))
                ' Adds one column per option row, named by its GLHeadName and placed between
                ' TxnAmount and TxnBranch. A repeated name, or one equal to a fixed column, makes
                ' Add throw.
                For inti = 0 To dsHdrDet.Tables(0).Rows.Count - 1
                    .Add(dsHdrDet.Tables(0).Rows(inti).Item("GLHeadName"), Type.GetType("System.String"))
                Next
                .Add("TxnBranch", Type.GetType("System.String"))
                .Add("CVNo", Type.GetType("System.String"))
                .Add("TxnProduct", Type.GetType("System.String"))
                .Add("TxnACNo", Type.GetType("System.String"))
                .Add("TxnJVNo", Type.GetType("System.String"))
                .Add("TxnChqNo", Type.GetType("System.String"))
                .Add("TxnChqDt", Type.GetType("System.String"))
                .Add("TxnDraweeBnk", Type.GetType("System.String"))
                .Add("TxnDraweeBrn", Type.GetType("System.String"))
                .Add("TxnInFavour", Type.GetType("System.String"))
                .Add("GLType", Type.GetType("System.String"))
                .Add("GLHead", Type.GetType("System.String"))
                .Add("ValueDt", Type.GetType("System.String"))
                .Add("AvailDt", Type.GetType("System.String"))
                .Add("Narration", Type.GetType("System.String"))
                .Add("Option", Type.GetType("System.String"))
                .Add("PKID", Type.GetType("System.String"))
                .Add("IDHID", Type.GetType("System.String"))
                .Add("AutoCr", Type.GetType("System.String"))
                .Add("GLHeadGrp", Type.GetType("System.String"))
                .Add("VchType", Type.GetType("System.String"))
                .Add("InsGrpSlNo", Type.GetType("System.Int32"))
                .Add("HdrUnqID", Type.GetType("System.String"))
                .Add("AOprtnID", Type.GetType("System.String"))
                .Add("DTXTAOprtnID", Type.GetType("System.String"))
                .Add("DLTXTTrnProduct", Type.GetType("System.String"))
                .Add("DLTXTTrnACNo", Type.GetType("System.String"))
                .Add("DLTXTTrnBranchName", Type.GetType("System.String"))
                .Add("IsIDH", Type.GetType("System.String"))
                .Add("GrdRecStatus", Type.GetType("System.String"))
                .Add("TokenNo", Type.GetType("System.String"))
                .Add("OprID", Type.GetType("System.String"))
                .Add("InsGrpID", Type.GetType("System.Int32"))
                .Add("TmpVch", Type.GetType("System.String"))
                .Add("CyID", Type.GetType("System.String"))
                .Add("TxnID", Type.GetType("System.String"))
                .Add("FASTxnID", Type.GetType("System.String"))
                .Add("SunRevBrId", Type.GetType("System.String"))
                .Add("SunRevBusnsDt", Type.GetType("System.String"))
                .Add("SunRevTxnId", Type.GetType("System.Int32"))
                .Add("SunReversed", Type.GetType("System.String"))

            End With


        Catch
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Parses the request into DS, stamps TBLCONTROL.TxnSrc with "M" and writes the stamped XML
    ''' back into the caller's strXML. It then loads the environment values and header keys into
    ''' class fields. Later routines read those fields rather than the XML, so this runs at the
    ''' start of each action.
    ''' </summary>
    Private Function FnAsgnXMLToStrVar(ByRef strXML As String, ByRef Coln() As Collection, ByRef DS As DataSet)
        Try
            DS = New DataSet
            dsHdrDet = New DataSet
            objXMLMsg.FuncGetXMLString(strXML, Coln, DS, StrErrMsg, XMLSchema)
            DS.Tables("TBLCONTROL").Rows(0).Item("TxnSrc") = "M"
            strXML = objXMLMsg.FuncSetXMLString(Coln, DS, StrErrMsg)
            With objBnkSysGen
                strOprBrID = .FnRtnEntColValue(Coln, "evBrID")
                strUserID = .FnRtnEntColValue(Coln, "evUsrId")
                strOperation = .FnRtnEntColValue(Coln, "evOprtnTag")
                strMnuId = .FnRtnEntColValue(Coln, "evMnuId")
                strScrID = .FnRtnEntColValue(Coln, "evScrId")
                strLogDt = .FnRtnEntColValue(Coln, "evDateTime")
                strCyID = .FnRtnEntColValue(Coln, "evBrCyID")
                strBusnDt = .FnRtnEntColValue(Coln, "evBusnsDt")
                strLang = .FnRtnEntColValue(Coln, "evUsrBrwLang")
            End With
            strTName = DS.Tables("INT_tInstLdgrHdr").TableName
            ' Connection key; the same three values give the same name for every call made for one
            ' request.
            strUniqueID = strMnuId & strUserID & strLogDt
            strBsnsXML = DS.Tables("TBLCONTROL").Rows(0).Item("BOXML")
            strScrKeyVal = "OprID|BrID|PrdID|AcctID|BusnDt"
            ' Key values in the order of strScrKeyVal. Example: OprID "O1", BrID "B1", PrdID "P1",
            ' AcctID "A1" and business date D give "O1|B1|P1|A1|D", which FnSetDraft stores as the
            ' draft key.
            strScrMnVal = DS.Tables(strTName).Rows(0).Item("OprID") + "|" + DS.Tables(strTName).Rows(0).Item("BrID") + "|" + DS.Tables(strTName).Rows(0).Item("PrdID") + "|" + DS.Tables(strTName).Rows(0).Item("AcctID") + "|" + strBusnDt
            ' The group and operation IDs feed the approval XML and the history, reject and delete
            ' calls.
            intInsGrp = DS.Tables(strTName).Rows(0).Item("InsGrpID")
            stroprID = DS.Tables(strTName).Rows(0).Item("OprID")
            strIDHFetch = DS.Tables("TBLCONTROL").Rows(0).Item("CHKForIDH")
            strPKID = DS.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID")
        Catch
            Throw
        End Try
    End Function

#End Region

#Region " Action Buttons (Confirm,Approve,Reject)"
    ''' <summary>
    ''' Picks the posting routine for a confirm: "NC" and "GC" insert, "MC" updates, "A" and "VA"
    ''' approve, and "R" rejects. strBusnRules is set to "-1" just before the test, so the dispatch
    ''' branch is the one that runs.
    ''' </summary>
    Private Function FnConfirm(ByVal XMLStr As String, ByVal AllowOverride As Boolean) As String()
        Try
            Dim strRslts(2), strBusnRules(2) As String
            strBusnRules(0) = "-1"
            If strBusnRules(0) <> "0" Then
                If strOperation = "NC" Or strOperation = "GC" Then
                    strRslts = FnInsertTransDet(XMLStr, AllowOverride)
                ElseIf strOperation = "MC" Then
                    strRslts = FnUpdateTransDet(XMLStr, AllowOverride)
                ElseIf strOperation = "A" Or strOperation = "VA" Then
                    strRslts = FnApproveTransDet(XMLStr, AllowOverride)
                ElseIf strOperation = "R" Then
                    strRslts = FnReject(XMLStr, AllowOverride)
                End If
            Else
                strRslts(0) = "0" : strRslts(1) = XMLStr
            End If
            Return strRslts
        Catch
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Saves the whole dsDep as a draft in one transaction. An empty HDU_PK_ID inserts a new draft
    ''' keyed by strScrMnVal; otherwise that draft is updated. A "0" answer rolls back with P026,
    ''' and any other answer commits with P005.
    ''' </summary>
    Private Function FnSetDraft(ByVal strXml As String) As String()
        Try
            Dim strErr(2), strRslts(2) As String, DrftTxn As DAL_Draft
            objXMLMsg.FuncGetXMLString(strXml, ColnEntVar, dsDep, StrErrMsg, XMLSchema)
            strConn = objBConfg.GetCnStr
            objTxn.FuncCreateConnection(strUniqueID, strConn)
            objTxn.FuncBeginTransaction(strUniqueID, UdtTransactionLevel.dbxReadCommitted)
            strTxnFlg = "Y"
            DrftTxn = objDraft
            ' strScrMnVal was filled by FnAsgnXMLToStrVar when FnSetToDB started.
            If dsDep.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID") = "" Then
                strErr = DrftTxn.FnInsertDraft(strUniqueID, strMnuId, strScrMnVal, strOprBrID, "", objTdll.FnDSToXML(dsDep), strUserID, strLogDt)
            Else
                strErr = DrftTxn.FnUpdateDraft(strUniqueID, dsDep.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID"), "", objTdll.FnDSToXML(dsDep), strUserID, strLogDt)
            End If
            DrftTxn = Nothing
            If strErr(0) = "0" Then
                objTxn.FuncRollbackTransaction(strUniqueID)
                strTxnFlg = "N"
                StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P026", "Process", objTdll.FNReadResource("P026", strLang, "MSG"), "")
            Else
                objTxn.FuncCommitTransaction(strUniqueID)
                strTxnFlg = "N"
                StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P005", "Process", objTdll.FNReadResource("P005", strLang, "MSG"), "")
            End If
            strErr(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsDep, StrErrMsg)
            Return strErr
        Catch
            If strTxnFlg = "Y" Then objTxn.FuncRollbackTransaction(strUniqueID)
            Throw
        Finally
            objTxn.FuncCloseConnection(strUniqueID)
        End Try
    End Function

    ''' <summary>
    ''' Rejects a queued group: first the queue entry, then the ledger group, then a history write,
    ''' each only after the previous step returns "-1". It uses the INT ledger and history
    ''' procedures, plus the dsDep and intInsGrp loaded by FnAsgnXMLToStrVar; the Xmlstr argument is
    ''' not parsed here. Success commits with P004; anything else rolls back with Err006.
    ''' </summary>
    Private Function FnReject(ByVal Xmlstr As String, ByVal AllowOverride As Boolean) As String()
        Try
            Dim strErr(2), strInsrt As String
            strConn = objBConfg.GetCnStr
            objTxn.FuncCreateConnection(strUniqueID, strConn)
            objTxn.FuncBeginTransaction(strUniqueID, UdtTransactionLevel.dbxReadCommitted)
            strTxnFlg = "Y"
            strErr = objApprval.FnRejectTXN(strUniqueID, FnRtnXMLForApprvl())
            If strErr(0) = "-1" Then
                strErr = objDal.Func_INT_sInstLdgr_RJT(strUniqueID, strOprBrID, intInsGrp, strBusnDt, AllowOverride)
                If strErr(0) = "-1" Then
                    strErr = objDal.Func_INT_sINSInstLdgr_H(strOprBrID, intInsGrp, strBusnDt, strUniqueID)
                End If
            End If
            If strErr(0) = "-1" Then
                StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P004", "Process", objTdll.FNReadResource("P004", strLang, "MSG"), "")
                objTxn.FuncCommitTransaction(strUniqueID)
                strTxnFlg = "N"
            Else
                StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "Err006", "Error", objTdll.FNReadResource("Err006", strLang, "MSG"), "")
                objTxn.FuncRollbackTransaction(strUniqueID)
                strTxnFlg = "N"
            End If
            strErr(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsDep, StrErrMsg)
            Return strErr
        Catch
            If strTxnFlg = "Y" Then objTxn.FuncRollbackTransaction(strUniqueID)
            Throw
        Finally
            objTxn.FuncCloseConnection(strUniqueID)
        End Try
    End Function
#End Region

#Region "Select"

    ''' <summary>
    ''' Fetches existing data: "V", "M" and "H" load the group for editing, while "G" and "U" load a
    ''' draft or an unauthorised entry. Except for "G" and "H", the record status is then set from
    ''' strApprove and strReject, which the fetch filled, so the fetch must come first.
    ''' </summary>
    Private Function FnSelect(ByVal strXML As String) As String()
        Try
            Dim strRslts(2), strChecker, strErr As String
            objXMLMsg.FuncGetXMLString(strXML, ColnEntVar, dsDep, StrErrMsg, XMLSchema)
            Select Case strOperation
                Case "V", "M", "H"
                    strRslts = FnFetchForEdit()
                Case "G", "U"
                    strRslts = FnFetchForHDU(strXML)
            End Select
            If strOperation <> "G" And strOperation <> "H" Then
                objBnkSys.FnReturnRecStatusTxn(strUniqueID, strLang, FnRtnXMLForApprvl(), ColnEntVar, strApprove, strReject)
            End If
            Return strRslts
        Catch
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Prints the voucher. It runs business-rule validation on the unescaped request, picks the
    ''' report from the first BOXML option, builds "name=value" parameters from the report
    ''' definition and asks objViewReport for the report. The returned URL is put in
    ''' TBLCONTROLDEF.URL. Without BOXML nothing is printed and "-1" is returned.
    ''' </summary>
    Private Function Fnprint(ByVal strXML As String, ByVal AllowOverride As Boolean)
        Dim dsXML As DataSet, dsReport As DataSet, i As Integer
        Dim strParam(3), strBsns, fnl, strFname, strVchBrID, strRptID As String
        Dim strrtnval As String = ""
        Dim strRet() As String
        Dim strExtParam(2), strParamArr(), strValues, strFldArr(), strParamViewArr() As String, Ds As DataSet, strSec, strSession, JVsession, strPrintdate, Bnkname As String
        Dim pages As Integer
        Try
            Dim tempString As String, strBrname, EOP, Page1, Page2 As String, strEnt As String
            Dim strRslts(2) As String

            dsReport = New DataSet
            dsXML = New DataSet
            strRslts(0) = "-1"

            objXMLMsg.FuncGetXMLString(strXML, ColnEntVar, dsDep, StrErrMsg, XMLSchema)

            If strBsnsXML <> "" Then
                dsXML = objTdll.FnXMLToDS(strBsnsXML, "")
                ' BOXML in element format is the value used for parameters of section "X".
                fnl = objTdll.FnXMLInEltFrmt(dsXML)
                strConn = objBConfg.GetCnStr
                objTxn.FuncCreateConnection(strUniqueID, strConn)
                Dim strProcType As String
                Ds = New DataSet
                If dsDep.Tables("TBLCONTROL").Rows(0).Item("BOXML") <> "" Then
                    Ds = objTdll.FnXMLToDS(dsDep.Tables("TBLCONTROL").Rows(0).Item("BOXML"), "")
                End If

                strExtParam(0) = "-1"
                ScrXmlCaption = ScrXmlCaption
                ' Escaped markup is turned back into tags, including the double-escaped &amp;lt;
                ' and &amp;gt;. The single escapes are replaced first. &amp;lt; does not contain
                ' &lt;, so the double-escaped forms survive until their own step.
                Dim strXML2 As String = strXML.Replace("&lt;", "<")
                strXML2 = strXML2.Replace("&gt;", ">")
                strXML2 = strXML2.Replace("&amp;gt;", ">")
                strXML2 = strXML2.Replace("&amp;lt;", "<")
                ' The unescaped request is wrapped in a single root element before validation.
                strXML2 = "<MAINTAG>" + strXML2 + "</MAINTAG>"
                ' A failed validation returns its message XML in the second element, which becomes
                ' StrErrMsg.
                strRslts = objBRVld.FnBrValidation(strMnuId, strXML2, strOperation, strUniqueID, strLang, False, ScrXmlCaption, strLogDt, strUserID, "", "")

                If strRslts(0) = "-1" Then
                    StrRptCode = ""
                    If Ds.Tables.Count > 0 Then
                        ' Any option other than TCSH or BCSH selects report VCH_Int. For those two
                        ' options no code is set here, so V245 is reported. Table 0 of BOXML
                        ' must have a row with an Option column.
                        Dim strOpt As String = Ds.Tables(0).Rows(0).Item("Option")
                        If Not UCase(strOpt) = "TCSH" And Not UCase(strOpt) = "BCSH" Then
                            StrRptCode = "VCH_Int"
                        End If
                    End If
                    If StrRptCode <> "" Then
                        ' The report's parameter definitions are fetched for the chosen code; a
                        ' failed lookup reports V002.
                        strRslts = objReports.FnGetParamByOrder(strUniqueID, StrRptCode)
                        If strRslts(0) = "-1" Then
                            dsReport = objTdll.FnXMLToDS(strRslts(1), "")
                            ReDim strParamArr(0 To dsReport.Tables(0).Rows.Count - 1), strParamViewArr(0 To dsReport.Tables(0).Rows.Count - 1), strFldArr(0 To dsReport.Tables(0).Rows.Count - 1)
                            ' Each parameter takes its value according to ParamSection. "D" reads
                            ' field ParameterField of table ParamTblName in dsDep through
                            ' FnGetFldValues; "H" reads that environment value; "X" uses BOXML;
                            ' "V" uses ParamValue. Example: name "p", section "V", value "x" gives
                            ' "p=x". Any other section leaves just the name.
                            For i = 0 To dsReport.Tables(0).Rows.Count - 1
                                strParamArr(i) = dsReport.Tables(0).Rows(i).Item("ParameterName")
                                strFldArr(i) = dsReport.Tables(0).Rows(i).Item("ParamTblName")
                                strParamViewArr(i) = dsReport.Tables(0).Rows(i).Item("ParameterField")
                                strValues = dsReport.Tables(0).Rows(i).Item("ParamSection")
                                If strValues = "D" Then
                                    strParamArr(i) = strParamArr(i) & "=" & FnGetFldValues(dsDep, strFldArr(i), strParamViewArr(i))
                                ElseIf strValues = "H" Then
                                    strParamArr(i) = strParamArr(i) & "=" & objBnkSysGen.FnRtnEntColValue(ColnEntVar, strParamViewArr(i))
                                ElseIf strValues = "X" Then
                                    strParamArr(i) = strParamArr(i) & "=" & fnl
                                ElseIf strValues = "V" Then
                                    strParamArr(i) = strParamArr(i) + "=" + dsReport.Tables(0).Rows(i).Item("ParamValue")
                                End If
                            Next
                            ' The connection is closed before the report is generated; the Finally
                            ' block closes it again.
                            objTxn.FuncCloseConnection(strUniqueID)
                            strrtnval = objViewReport.ViewReport(strUniqueID, StrRptCode, strUserID, strParamArr, Nothing, Nothing)
                            strRslts(0) = "-1"
                            dsDep.Tables("TBLCONTROLDEF").Rows(0).Item("URL") = strrtnval
                            strRslts(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsDep, StrErrMsg)
                        Else
                            strRslts(0) = "0"
                            StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "V002", "Validation", objTdll.FNReadResource("V002", strLang, "MSG"), "")
                            strRslts(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsDep, StrErrMsg)
                        End If
                    Else
                        strRslts(0) = "0"
                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "V245", "Validation", objTdll.FNReadResource("V245", strLang, "MSG"), "")
                        strRslts(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsDep, StrErrMsg)
                    End If
                Else
                    strRslts(0) = "0"
                    StrErrMsg = strRslts(1)
                End If
            End If
            ' The final XML is rebuilt on every path, so the second element carries dsDep and the
            ' messages.
            strRslts(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsDep, StrErrMsg)
            Return strRslts

        Catch ex As Exception
            Throw
        Finally
            objTxn.FuncCloseConnection(strUniqueID)
        End Try
    End Function

    ''' <summary>
    ''' Returns the first-row value of FieldName in the table named TableName. An empty or all-space
    ''' value comes back as the text "Null". If no table has that name, the loop ends and the
    ''' function returns Nothing. Example: a value of "  " gives "Null".
    ''' </summary>
    Public Function FnGetFldValues(ByVal Ds As DataSet, ByVal TableName As String, ByVal FieldName As String) As String
        Dim strtemp As Object
        Dim i As Integer
        Try
            For i = 0 To Ds.Tables.Count - 1
                If Ds.Tables(i).TableName = TableName Then
                    strtemp = Ds.Tables(i).Rows(0).Item(FieldName)
                    If Len(Trim(strtemp)) = 0 Then
                        strtemp = "Null"
                    End If
                    Return strtemp
                End If
            Next
        Catch ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Loads an unauthorised entry ("U") or a draft ("G") into the screen. For "U" it looks up the
    ''' queued group by HDU_PK_ID, takes its operation, group and date, fills the header from the
    ''' key record and rebuilds the grid through FnGetTxnDetForEdit. For "G" it reads the saved
    ''' draft XML and copies its tagged values into the header. A failure adds V017.
    ''' </summary>
    Private Function FnFetchForHDU(ByVal strXml As String) As String()
        Try
            Dim strErr(2), strErr1(2), strGrpId, strGoodRcrd, strErrDup As String, intRowCount As Integer, dsRowCntT As DataSet
            dsApproval = New DataSet
            dsDep = New DataSet
            strConn = objBConfg.GetCnStr
            objTxn.FuncCreateConnection(strUniqueID, strConn)
            objXMLMsg.FuncGetXMLString(strXml, ColnEntVar, dsDep, StrErrMsg, XMLSchema)
            Select Case strOperation
                Case "U" 'Unapproved Txn grid
                    If strOperation = "M" Or strOperation = "U" Or strOperation = "V" Then
                        strResult = objDal.Fn_SAM_sSelOprtnPrdID(strUniqueID, dsDep.Tables("INT_tInstLdgrHdr").Rows(0).Item("OprID"), strMnuId)
                        If strResult(0) = "-1" Then
                            dsDum = objTdll.FnXMLToDS(strResult(1), "")
                        End If
                        If dsDum.Tables.Count <> 0 Then
                            If dsDum.Tables(0).Rows.Count <> 0 Then
                                dsDep.Tables("INT_tInstLdgrHdr").Rows(0).Item("PrdID") = dsDum.Tables(0).Rows(0).Item("PrdID")
                                dsDep.Tables("TBLCONTROL").Rows(0).Item("AppropReq") = dsDum.Tables(0).Rows(0).Item("ShowApprop")
                                dsDep.Tables("INT_tInstLdgrHdr").Rows(0).Item("BrID") = strOprBrID
                                dsDep.Tables("INT_tInstLdgrHdr").Rows(0).Item("CyID") = strCyID
                            End If
                        Else
                            dsDep.Tables("INT_tInstLdgrHdr").Rows(0).Item("PrdID") = ""
                            dsDep.Tables("TBLCONTROL").Rows(0).Item("AppropReq") = ""
                        End If
                    End If
                    StrPrdType = objDal.Fn_SAM_sSelPrdType(strUniqueID, dsDep.Tables("INT_tInstLdgrHdr").Rows(0).Item("PrdID"))
                    If StrPrdType = "BRS" Then
                        ' The unauthorised record supplies the group and operation written into
                        ' the header before the queue lookup by the same key.
                        strErr = objDal.Func_BRS_sSelUNAuthorisedRec(strUniqueID, strPKID)
                    Else
                        strErr = objDal.Func_INT_sSelUNAuthorisedRec(strUniqueID, strPKID)
                    End If
                    If strErr(0) = "-1" Then
                        dsApproval = objTdll.FnXMLToDS(strErr(1), "")
                        With dsApproval
                            If .Tables(0).Rows.Count <> 0 Then
                                dsDep.Tables(strTName).Rows(0).Item("InsGrpID") = .Tables(0).Rows(0).Item("InsGrpID")
                                dsDep.Tables(strTName).Rows(0).Item("OprID") = .Tables(0).Rows(0).Item("OprID")
                            End If
                        End With
                        ' The queue entry under the same key supplies the operation, group and
                        ' business date used by the remaining lookups.
                        strErr = objApprval.FnGETUnAuthTXN(strUniqueID, strPKID)
                        If strErr(0) = "-1" Then
                            dsApproval = New DataSet
                            dsApproval = objTdll.FnXMLToDS(strErr(1), "")
                            With dsApproval
                                If .Tables(0).Rows.Count <> 0 Then
                                    strOprBrID = strOprBrID
                                    stroprID = .Tables(0).Rows(0).Item("OprtnID")
                                    intInsGrp = .Tables(0).Rows(0).Item("InsGrpID")
                                    ' The business date is rewritten as day-month-year with
                                    ' two-digit day and month. The header-count query and the
                                    ' "BRS" key lookup use this form; the "INT" key lookup uses
                                    ' the queue entry's BusnDt instead.
                                    strBusnDt = Format(CDate(strBusnDt), "dd-MM-yyyy")
                                    If StrPrdType = "BRS" Then
                                        strErr = objDal.Func_BRS_sSelHdrCntForInsGrpID(strUniqueID, strOprBrID, intInsGrp, strBusnDt)
                                    Else
                                        strErr = objDal.Func_INT_sSelHdrCntForInsGrpID(strUniqueID, strOprBrID, intInsGrp, strBusnDt)
                                    End If
                                    ' An empty count answer leaves intRowCount at 0.
                                    If strErr(1) <> "" Then
                                        intRowCount = CInt(strErr(1))
                                    End If
                                    dsRowCntT = New DataSet
                                    Dim strCrDt As String = dsApproval.Tables(0).Rows(0).Item("BusnDt")
                                    If StrPrdType = "BRS" Then
                                        strErr = objDal.Fn_BRS_GetKeyRecs(strUniqueID, stroprID, strOprBrID, CStr(intInsGrp), strBusnDt)
                                    Else
                                        strErr = objDal.FnGetKeyRecs(strUniqueID, stroprID, strOprBrID, CStr(intInsGrp), strCrDt)
                                    End If

                                    If strErr(0) = "-1" Then
                                        dsRowCntT = objTdll.FnXMLToDS(strErr(1), "")
                                        ' The key lookup must return a row; its branch, product
                                        ' and account fill the header that FnGetTxnDetForEdit then
                                        ' reads.
                                        dsDep.Tables(strTName).Rows(0).Item("BrID") = dsRowCntT.Tables(0).Rows(0).Item("BrId")
                                        dsDep.Tables(strTName).Rows(0).Item("PrdID") = dsRowCntT.Tables(0).Rows(0).Item("PrdID")
                                        dsDep.Tables(strTName).Rows(0).Item("AcctID") = dsRowCntT.Tables(0).Rows(0).Item("AcctID")
                                        dsDep.Tables(strTName).Rows(0).Item("CyID") = strCyID
                                        If (strScrID = "US2") Then
                                            dsDep.Tables(strTName).Rows(0).Item("SunRevBrId") = dsRowCntT.Tables(0).Rows(0).Item("SunRevBrId")
                                            dsDep.Tables(strTName).Rows(0).Item("SunRevBusnsDt") = dsRowCntT.Tables(0).Rows(0).Item("SunRevBusnsDt")
                                            dsDep.Tables(strTName).Rows(0).Item("SunRevTxnId") = dsRowCntT.Tables(0).Rows(0).Item("SunRevTxnId")

                                        End If
                                        dsDep.Tables("TBLCONTROL").Rows(0).Item("HdrCnt") = intRowCount
                                        ' FnGetTxnDetForEdit with "U" skips the product refresh
                                        ' and passes detail flag "N" to the select; a "0" result
                                        ' counts as a failure below.
                                        strGoodRcrd = FnGetTxnDetForEdit()
                                    End If
                                    If strErr(0) = "-1" AndAlso strGoodRcrd <> "0" Then
                                        dsDep.Tables("TBLCONTROL").Rows(0).Item("BOXML") = strGoodRcrd
                                        strErr(0) = "-1"
                                    Else
                                        strErr(0) = "0"
                                    End If
                                End If
                            End With
                        End If
                    End If
                Case "G"
                    strErr = objDraft.FnGetDraft(strUniqueID, strPKID)
                    ' Same unescaping order as in Fnprint, so that GetTagValue can parse the draft
                    ' as XML.
                    strErr(1) = strErr(1).Replace("&lt;", "<")
                    strErr(1) = strErr(1).Replace("&gt;", ">")
                    strErr(1) = strErr(1).Replace("&amp;gt;", ">")
                    strErr(1) = strErr(1).Replace("&amp;lt;", "<")
                    ' Each value is the inner XML of the first matching tag, or empty if the tag
                    ' is absent; BOXML keeps its nested markup.
                    dsDep.Tables("TBLCONTROL").Rows(0).Item("BOXML") = GetTagValue(strErr(1), "BOXML")
                    dsDep.Tables("TBLCONTROL").Rows(0).Item("HdrCnt") = GetTagValue(strErr(1), "HdrCnt")
                    dsDep.Tables(strTName).Rows(0).Item("OprID") = GetTagValue(strErr(1), "OprID")
                    dsDep.Tables(strTName).Rows(0).Item("BrID") = GetTagValue(strErr(1), "BrID")
                    dsDep.Tables(strTName).Rows(0).Item("DBrID") = GetTagValue(strErr(1), "DBrID")
                    dsDep.Tables(strTName).Rows(0).Item("PrdID") = GetTagValue(strErr(1), "PrdID")
                    dsDep.Tables(strTName).Rows(0).Item("AcctID") = GetTagValue(strErr(1), "AcctID")
                    dsDep.Tables(strTName).Rows(0).Item("DAcctID") = GetTagValue(strErr(1), "DAcctID")
                    dsDep.Tables(strTName).Rows(0).Item("InsGrpID") = GetTagValue(strErr(1), "InsGrpID")
                    dsDep.Tables(strTName).Rows(0).Item("CyID") = strCyID
                    dsDep.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID") = strPKID
            End Select
            If strErr(0) <> "-1" Then
                StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "V017", "Process", objTdll.FNReadResource("V017", strLang, "MSG"), "")
            End If
            ' Oprtn records which operation was served, for both kinds of fetch.
            dsDep.Tables("TBLCONTROL").Rows(0).Item("Oprtn") = strOperation
            strErr(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsDep, StrErrMsg)
            Return strErr
        Catch
            objTxn.FuncCloseConnection(strUniqueID)
            Throw
        Finally
            objTxn.FuncCloseConnection(strUniqueID)
        End Try
    End Function

    ''' <summary>
    ''' Loads a group for "M", "H" or "V" through FnGetTxnDetForEdit and turns a returned code into
    ''' a message: "2" gives V038, "0" gives V002 naming the InsGrpID caption, and "3" gives P019.
    ''' Grid XML instead sets the header OprID and the TBLCONTROL HdrCnt and BOXML, and returns
    ''' "-1".
    ''' </summary>
    Private Function FnFetchForEdit() As String()
        Try
            Dim strErr(2), strErr1, strTxnDet As String, strGrpId As Integer
            strConn = objBConfg.GetCnStr
            objTxn.FuncCreateConnection(strUniqueID, strConn)
            If strOperation = "M" Or strOperation = "H" Or strOperation = "V" Then
                strTxnDet = FnGetTxnDetForEdit()
                Select Case strTxnDet
                    Case "2"
                        strErr(0) = "0"
                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "V038", "Process", objTdll.FNReadResource("V038", strLang, "MSG"), "")
                    Case "0"
                        strErr(0) = "0"
                        strErr1 = clsXMLMessage.FnAssgnMsgParam(clsXMLMessage.FnReadCaption(ScrXmlCaption, "INT_tInstLdgrHdr", "InsGrpID"), objTdll.FNReadResource("V002", strLang, "MSG"))
                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "V002", "VALIDATION", strErr1, "")
                    Case "3"
                        strErr(0) = "0"
                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P019", "Process", objTdll.FNReadResource("P019", strLang, "MSG"), "")
                    Case Else
                        ' Any result other than the three codes is grid XML.
                        With objDal
                            ' HdrCnt comes from the header-count query of the product type for the
                            ' current group. An empty answer leaves it at 0.
                            If StrPrdType = "BRS" Then
                                strErr = .Func_BRS_sSelHdrCntForInsGrpID(strUniqueID, strOprBrID, intInsGrp, strBusnDt)
                            Else
                                strErr = .Func_INT_sSelHdrCntForInsGrpID(strUniqueID, strOprBrID, intInsGrp, strBusnDt)
                            End If
                            If strErr(1) <> "" Then
                                strGrpId = CInt(strErr(1))
                            End If
                            ' OprID is restored from stroprID, which FnGetTxnDetForEdit read from
                            ' the header.
                            dsDep.Tables("INT_tInstLdgrHdr").Rows(0).Item("OprID") = stroprID
                            dsDep.Tables("TBLCONTROL").Rows(0).Item("HdrCnt") = strGrpId
                            strBusnDt = Format(CDate(strBusnDt), "dd-MM-yyyy")
                            dsDep.Tables("TBLCONTROL").Rows(0).Item("BOXML") = strTxnDet

                            If strTxnDet = "0" Then
                                strErr(0) = "0"
                            ElseIf strTxnDet = "2" Then
                                strErr(0) = "-1"
                            Else
                                strErr(0) = "-1"
                            End If
                        End With
                End Select
            End If
            dsDep.Tables("TBLCONTROL").Rows(0).Item("Oprtn") = strOperation
            strErr(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsDep, StrErrMsg)
            Return strErr
        Catch
            objTxn.FuncCloseConnection(strUniqueID)
            Throw
        Finally
            objTxn.FuncCloseConnection(strUniqueID)
        End Try
    End Function

    ''' <summary>
    ''' Builds the one-row XML that keys every approval-queue call from the current class fields:
    ''' menu ID (as ScrID), operation, operating branch, group, business date, source "INTACCTS",
    ''' log time and user, with SetlmntID and UIMapID empty. It reads the fields at call time, so
    ''' the group must be final before each call.
    ''' </summary>
    Private Function FnRtnXMLForApprvl() As String
        Try
            Dim dataRow As DataRow, strRtnXML As String, ColName As DataColumnCollection, strErr(2) As String
            dsApproval = New DataSet
            With dsApproval
                .DataSetName = "DETAIL"
                .Tables.Add("Table")
                ColName = .Tables(0).Columns
                .Tables(0).TableName = "HeaderDetail"
            End With
            With ColName
                .Add("ScrID", Type.GetType("System.String"))
                .Add("OprtnID", Type.GetType("System.String"))
                .Add("SetlmntID", Type.GetType("System.String"))
                .Add("BrID", Type.GetType("System.String"))
                .Add("UIMapID", Type.GetType("System.String"))
                .Add("InsGrpID", Type.GetType("System.Int32"))
                .Add("BusnDt", Type.GetType("System.String"))
                .Add("TxnSrc", Type.GetType("System.String"))
                .Add("CrtdDt", Type.GetType("System.String"))
                .Add("CrtdBy", Type.GetType("System.String"))
            End With
            dataRow = dsApproval.Tables(0).NewRow()
            dsApproval.Tables(0).Rows.Add(dataRow)
            ' The DataSet name set above is replaced here before serialising.
            dsApproval.DataSetName = "NewDataSet"
            With dsApproval.Tables(0).Rows(0)
                .Item("ScrID") = strMnuId
                .Item("OprtnID") = stroprID
                .Item("SetlmntID") = ""
                .Item("BrID") = strOprBrID
                .Item("UIMapID") = ""
                .Item("InsGrpID") = intInsGrp

                .Item("BusnDt") = strBusnDt
                .Item("TxnSrc") = "INTACCTS"
                .Item("CrtdDt") = strLogDt
                .Item("CrtdBy") = strUserID
            End With
            strRtnXML = objTdll.FnDSToXML(dsApproval)
            Return strRtnXML
        Catch
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Returns the inner XML of the first element named TagName in Str, or an empty string if there
    ''' is none; malformed XML makes LoadXml throw. Example:
    ''' "&lt;r&gt;&lt;OprID&gt;X&lt;/OprID&gt;&lt;/r&gt;" with "OprID" gives "X".
    ''' </summary>
    Private Function GetTagValue(ByVal Str As String, ByVal TagName As String) As String
        Try
            Dim objxmldoc As New XmlDocument
            ' With no resolver, LoadXml does not fetch external resources that the document refers
            ' to.
            objxmldoc.XmlResolver = Nothing
            objxmldoc.LoadXml(Str)

            Dim objxmlnodelst As XmlNodeList
            objxmlnodelst = objxmldoc.GetElementsByTagName(TagName)
            If objxmlnodelst.Count > 0 Then
                Return objxmlnodelst(0).InnerXml
            End If
            Return ""
        Catch ex As Exception
            Throw
        End Try
    End Function

#End Region

#End Region

    Private Function FnBusnRuleValdn()
        Try

        Catch
            Throw
        End Try
    End Function


End Class


End Namespace
