Imports WELNONO.Message
Imports WELNONO.INTACCTS.BL
Imports WELNONO.INTACCTS.DAL
Imports WELNONOFRW.FRW.TTXMLMessage
Imports TTDataAccess.FRW.TTDataAccess
Imports System.Globalization

Namespace INTACCTS.OM
Public Class OM_GOIAccuredInterest

    ''' <summary>
    ''' FnGetTxnDetForEdit uses this culture to format instrument, value and available dates into
    ''' grid text. The True argument lets the user's overrides of the culture's settings apply.
    ''' </summary>
    Dim cul As New CultureInfo("hi-IN", True)
    ''' <summary>
    ''' FnGetTxnDetForEdit sets these from each fetched row's Approve and Reject columns. It forces
    ''' them to "N" for the H tag or for a failed fetch. FnSelect then passes them to
    ''' FnReturnRecStatusTxn, so they must be set before that call.
    ''' </summary>
    Dim strApprove, strReject As String
    ''' <summary>
    ''' Holds the error rows (ERRORNO, CTRL, VALUE) parsed from a failed validation. Each row
    ''' becomes one VALIDATION message whose text is the resolved message followed by the VALUE
    ''' column.
    ''' </summary>
    Private DsVald As DataSet
    Private dsGLHd As DataSet
    Private dsDum As DataSet
    ''' <summary>
    ''' dsDep is the working screen dataset: nearly every method reparses the request into it, edits
    ''' its TBLCONTROL, TBLCONTROLDEF, TBLOMTASK and header rows, and rebuilds the reply XML from
    ''' it. dsResult receives the grid rows built by FnGetTxnDetForEdit.
    ''' </summary>
    Private dsDep, dsApproval, dsHdrUnqDet, dsResult As DataSet
    Private dsHdrDet As DataSet
    ''' <summary>
    ''' Entity values carried beside the screen tables; FuncGetXMLString fills them, objBnkSysGen
    ''' reads or changes single entries by name, and FuncSetXMLString writes them back into the
    ''' reply.
    ''' </summary>
    Private ColnEntVar() As Collection
    ''' <summary>
    ''' Operation tag read from evOprtnTag; every Select Case in the class routes on it.
    ''' FnFetchFrmDB rewrites "N" to "M" when the request asks for an IDH fetch.
    ''' </summary>
    Private strOperation As String
    Private colParam As Collection
    ''' <summary>
    ''' strScrMnVal holds the key values joined with "|" in the field order named by strScrKeyVal,
    ''' and FnSetDraft uses it as the draft key. strPKID comes from TBLCONTROLDEF HDU_PK_ID and
    ''' identifies the draft or pending record to load.
    ''' </summary>
    Private strMnuId, strPKID, strScrMnVal, strScrKeyVal, strOprBrID, strScrChangXML, strMode As String
    Private strCrtdBy, strCrtdDt, strBusnDt, strVchEntry As String
    ''' <summary>
    ''' Shared loop counters; the validation loops and the amount loop in FnGetTxnDetForEdit all use
    ''' inti, while FnInitResultDS declares its own local inti.
    ''' </summary>
    Private inti, intj As Integer
    ''' <summary>
    ''' strIDHFetch mirrors TBLCONTROL CHKForIDH. When "Y" it makes FnFetchFrmDB treat "N" as "M",
    ''' keeps the incoming InsGrpID on insert, and makes the update path insert a fresh entry and
    ''' queue an unauthorised record.
    ''' </summary>
    Private strCyID, strVchNo, strVchType, strTxnID, strIDHFetch, strFASTxnID As String
    Private strFASID() As String
    Private strBsnsXML, strDelXml, strBrID, strGLHeadXML, stroprID, strPrdID, strAcctID As String
    ''' <summary>
    ''' Group number of the ledger entry; first read from the header's InsGrpID, then replaced by
    ''' the posting result's second slot or by the pending record, and carried into the approval
    ''' XML, reject and history calls.
    ''' </summary>
    Private intInsGrp As Integer
    ''' <summary>
    ''' strJVNo is cleared before the ledger select in FnGetTxnDetForEdit, passed to it, and then
    ''' takes each fetched row's TxnJVNo.
    ''' </summary>
    Private strsetlmntID, strHdrPK, strJVNo As String
    Private XMLSchema As String
    Private ScrCaptnSchema As String
    Private StrErrMsg As String
    ''' <summary>
    ''' Class-level result array used with the Me. prefix for intermediate DAL calls. Most methods
    ''' declare a local strResult that hides it, so plain strResult there means the local.
    ''' </summary>
    Private strResult() As String
    Private strUserID As String
    Private strLogDt As String
    Private strUniqueID As String
    Private strConn As String
    ''' <summary>
    ''' strScrID comes from evScrId; "US2" enables copying the SunRev reversal fields between the
    ''' screen and the fetched rows.
    ''' </summary>
    Private strLinkID, strScrID, strMsgID, strLang As String
    ''' <summary>
    ''' Set to "Y" once a transaction has begun, back to "N" once it is committed or rolled back.
    ''' The Catch blocks roll back only when it is still "Y".
    ''' </summary>
    Private strTxnFlg, strSendToEdit As String
    ''' <summary>
    ''' "Y" when FnChkApprvTXN returns "0". Posting then writes history rows directly. Otherwise the
    ''' insert path queues an unauthorised transaction through FnInsertUnauthTxn.
    ''' </summary>
    Private strAppTag As String
    Private strOprtnType As String
    ''' <summary>
    ''' StrPrdType holds the product type returned by Fn_SAM_sSelPrdType, and its INT, BRS and LON
    ''' values pick the DAL variant. strTName holds the header table's name as stored in the
    ''' dataset.
    ''' </summary>
    Private StrPrdType, strMsgs, strTName As String
    ''' <summary>
    ''' Used by FnFetchAppropDetEdit to build the appropriation XML written to TBLCONTROL PendingApp
    ''' and ActualApp. FnFetchAppropDet keeps locals of the same names instead.
    ''' </summary>
    Private strPendingApp, strActualApp As String
    Private _ParentMnuId As String
    Private _ParentScrId As String
    Private _ParentXML As String
    ''' <summary>
    ''' StrtblNm, StrFldNm, StrMsgParam and strerrmsg1 build the V002 message for a rejected
    ''' SunRevTxnId: the field caption is substituted into the resource text.
    ''' </summary>
    Private StrtblNm As String
    Private StrFldNm As String
    Private strerrmsg1 As String
    Private StrMsgParam As String
    ''' <summary>
    ''' Set to "VCH_Int" by Fnprint unless the BOXML option is TCSH or BCSH; an empty value makes
    ''' Fnprint report V245 instead of running a report.
    ''' </summary>
    Private StrRptCode As String


    ''' <summary>
    ''' Posts, updates, approves and deletes ledger entries; its ScrXmlCaption is set from this
    ''' class before each call so its messages resolve captions.
    ''' </summary>
    Dim ObjILP As New clsInstLdgrPosting
    Dim objBL As New BL_GOIAccuredInterest
    Dim objDal As New DAL_GOIAccuredInterest
    Dim objDraft As New WELNONOFRW.FRW.TTDraft.DAL_Draft
    Dim objTdll As New WELNONOFRW.FRW.TTDeveloper.StrManip
    ''' <summary>
    ''' Connection and transaction manager whose calls are all keyed by strUniqueID, so begin,
    ''' commit, rollback and close must use the same key as the create.
    ''' </summary>
    Dim objTxn As New TTDataAccess.FRW.TTDataAccess.DAComCon
    Dim objXMLMsg As New WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage
    Dim objseq As New WELNONOFRW.FRW.TTSeqCreator.DAComCon_SeqCreator
    Dim objBConfg As New WELNONOFRW.FRW.CBS_Config.CBS_Config
    ''' <summary>
    ''' Checks, queues, approves, rejects, reads and deletes unauthorised transactions; each call
    ''' takes the header XML built by FnRtnXMLForApprvl.
    ''' </summary>
    Dim objApprval As New WELNONOFRW.FRW.TTUnAuthorized.TTUnAuthorized
    Dim objDmdChrg As New clsDmdChrgCalc
    Dim ObjIntCalc As New clsIRC_IntRoutine
    Dim objBRVld As New BRValidation.ClsBRValidation
    Dim objBLCom As New clsBLBusnValidation
    Dim objDALCom As New clsDALBusnValidation
    Dim objBsnscmp As New clsBusnsOprtnComp
    Dim objBnkSys As New DAL_WELNONO.clsWELNONO
    Dim objBnkSysGen As New WELNONOGEN.clsWELNONOGEN
    Dim objVchEntry As New FAS.clsDAL_VoucherEntry
    ''' <summary>
    ''' Source of overdue and pending appropriation amounts (FnGetODAmt) for the appropriation XML
    ''' in TBLCONTROL.
    ''' </summary>
    Dim ObjApprptn As New DALAppropriation.clsDALAppropriation
    ''' <summary>
    ''' Schema passed to every FuncGetXMLString call; it must be set before any entry point runs or
    ''' parsing has no schema to follow.
    ''' </summary>
    Public Property ScrXmlSchema() As String
        Get
            ScrXmlSchema = Me.XMLSchema
        End Get
        Set(ByVal Value As String)
            Me.XMLSchema = Value
        End Set

    End Property


    ''' <summary>
    ''' Caption schema used to resolve field captions in V031, V002 and validation messages; posting
    ''' methods copy it into ObjILP.
    ''' </summary>
    Public Property ScrXmlCaption() As String
        Get
            ScrXmlCaption = Me.ScrCaptnSchema
        End Get
        Set(ByVal Value As String)
            Me.ScrCaptnSchema = Value
        End Set
    End Property
    ''' <summary>
    ''' Parent screen and menu IDs and the parent XML, held for callers; the code shown here neither
    ''' reads nor writes them.
    ''' </summary>
    Public Property ParentScrId() As String
        Get
            Return Me._ParentScrId
        End Get
        Set(ByVal value As String)
            Me._ParentScrId = value
        End Set
    End Property
    Public Property ParentMnuId() As String
        Get
            Return Me._ParentMnuId
        End Get
        Set(ByVal value As String)
            Me._ParentMnuId = value
        End Set
    End Property
    Public Property ParentXML() As String
        Get
            Return Me._ParentXML
        End Get
        Set(ByVal value As String)
            Me._ParentXML = value
        End Set
    End Property
    ''' <summary>
    ''' Loads the screen for new entry or for an existing group. For "N" it checks that the
    ''' operation is allowed on this menu and branch, seeds the header and product fields, and puts
    ''' focus on the account field. For V, U, M, H and G it delegates to FnSelect. Status is "-1" on
    ''' success, "0" when the operation check fails.
    ''' </summary>
    Public Function FnFetchFrmDB(ByVal strXml As String, ByVal AllowOverride As Boolean) As String()
        Try
            Dim strResult(2) As String
            Dim strHdrOprID, strInsGrpId As String
            dsDep = New DataSet
            strTxnFlg = ""

            ' Parses once to populate ColnEntVar; FnAsgnXMLToStrVar on the next line replaces
            ' dsDep with a fresh parse and fills the class-level fields from it.
            objXMLMsg.FuncGetXMLString(strXml, ColnEntVar, dsDep, StrErrMsg, XMLSchema)
            FnAsgnXMLToStrVar(strXml, ColnEntVar, dsDep)

            ' Read before the operation switch so FnSelect receives the operation and group IDs as
            ' sent by the screen.
            strHdrOprID = dsDep.Tables("INT_tInstLdgrHdr").Rows(0)("OprID")
            strInsGrpId = dsDep.Tables("INT_tInstLdgrHdr").Rows(0)("InsGrpID")

            ' An IDH fetch on a new entry must load the existing group, so it is handled as "M".
            If strIDHFetch = "Y" And strOperation = "N" Then
                strOperation = "M"
            End If

            Select Case strOperation
                Case "N" 'N-New
                    strConn = objBConfg.GetCnStr
                    objTxn.FuncCreateConnection(strUniqueID, strConn)
                    ' Marks the connection as opened here; no transaction is begun in this method,
                    ' and Finally closes the connection.
                    strTxnFlg = "Y"
                    ' Tells the screen to hide its key fields while a new entry is keyed.
                    objBnkSysGen.FnChngEntColValues(ColnEntVar, "evTaskName", "HideKeyFlds")
                    ' Returns "-1" when the operation may run on this menu and branch; any other
                    ' value leads to the V031 message below.
                    Me.strResult = objDALCom.Fn_SAM_sCHKOperation(strUniqueID, strMnuId, strOprBrID, stroprID)
                    If Me.strResult(0) = "-1" Then
                        dsDum = New DataSet
                        ' Fetches the product bound to this operation; on failure dsDum stays the
                        ' empty dataset created above and the Else branch blanks PrdID and
                        ' AppropReq.
                        Me.strResult = objDal.Fn_SAM_sSelOprtnPrdID(strUniqueID, dsDep.Tables("INT_tInstLdgrHdr").Rows(0)("OprID"), strMnuId)
                        If Me.strResult(0) = "-1" Then
                            dsDum = objTdll.FnXMLToDS(Me.strResult(1), "")
                        End If

                        ' A new entry starts at group 1; the insert path resets it to 0 before
                        ' posting and restores 1 if the post fails.
                        dsDep.Tables(strTName).Rows(0)("InsGrpID") = 1
                        objBnkSysGen.FnChngEntColValues(ColnEntVar, "EVRECSTATUS", "")
                        dsDep.Tables("TBLCONTROL").Rows(0)("Oprtn") = strOperation
                        dsDep.Tables("INT_tInstLdgrHdr").Rows(0)("BusnDt") = strBusnDt
                        dsDep.Tables("INT_tInstLdgrHdr").Rows(0)("BrID") = strOprBrID
                        dsDep.Tables("INT_tInstLdgrHdr").Rows(0)("CyID") = strCyID
                        ' Only CTLID and FOCUSTOCTRL get values; every other flag in the task row
                        ' is written as empty text.
                        FnTaskGroup(dsDep, "TXTAcctID", , , , , , "TXTAcctID")

                        If Not (dsDum.Tables.Count = 0) Then
                            If Not (dsDum.Tables(0).Rows.Count = 0) Then
                                dsDep.Tables(strTName).Rows(0)("PrdID") = dsDum.Tables(0).Rows(0)("PrdID")
                                ' ShowApprop from the product lookup decides whether the screen
                                ' shows appropriation details.
                                dsDep.Tables("TBLCONTROL").Rows(0)("AppropReq") = dsDum.Tables(0).Rows(0)("ShowApprop")
                                dsDep.Tables(strTName).Rows(0)("BrID") = strOprBrID
                            End If
                        Else
                            dsDep.Tables(strTName).Rows(0)("PrdID") = ""
                            dsDep.Tables("TBLCONTROL").Rows(0)("AppropReq") = ""
                        End If
                        strResult(0) = "-1"
                    Else
                        strResult(0) = "0"
                        Dim strError As String
                        ' The caption of OprID is substituted into the V031 resource text before
                        ' it is appended as a VALIDATION message.
                        strError = objXMLMsg.FnGetMsg("V031", strLang, "OprID", "DEP_tInstLdgrHdr", ScrXmlCaption)
                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "V031", "VALIDATION", strError, "")
                    End If
                Case "V", "U", "M", "H", "G" 'V-Verify,U-UnVerify
                    ' FnSelect opens and closes its own connection inside its fetch helpers.
                    strResult = FnSelect(strXml, strHdrOprID, strInsGrpId)
                    If strResult(0) <> "0" Then
                        ' Any non-"0" fetch result sets this flag and normalises the status to
                        ' "-1".
                        dsDep.Tables("TBLCONTROLDEF").Rows(0)("DynTlBrChange") = "P|Y"
                        strResult(0) = "-1"
                    End If
            End Select

            strResult(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsDep, StrErrMsg)
            Return strResult
        Catch ex As Exception
            Throw
        Finally
            ' Runs for every branch, closing whichever connection was opened under strUniqueID.
            objTxn.FuncCloseConnection(strUniqueID)
        End Try
    End Function
    ''' <summary>
    ''' Writes one control instruction (enable, visible, read-only, row-hide, clear, focus target)
    ''' into TBLOMTASK for the screen to apply. It overwrites the last row, or adds a row when
    ''' IsNewDataRow is True. An omitted Char flag equals Nothing (Chr(0)) and is written as empty
    ''' text. For example, FnTaskGroup(dsDep, "TXTAcctID", , , , , "Y", "TXTAcctID") sets CLEARCTL
    ''' to "Y", FOCUSTOCTRL to "TXTAcctID" and the other flags to "". Without IsNewDataRow the table
    ''' must already hold a row, since index Count - 1 would be -1.
    ''' </summary>
    Public Function FnTaskGroup(ByRef dsTask As DataSet, ByVal CtlID As String, Optional ByVal yRnEnable As Char = Nothing, Optional ByVal yRnVisible As Char = Nothing, Optional ByVal yRnReadOnly As Char = Nothing, Optional ByVal yRnRowHide As Char = Nothing, Optional ByVal yRnClearCtl As Char = Nothing, Optional ByVal FocusToCtlID As String = Nothing, Optional ByVal IsNewDataRow As Boolean = False)
        Try
            Dim i As Integer
            Dim DR As DataRow
            i = dsTask.Tables("TBLOMTASK").Rows.Count - 1
            If IsNewDataRow = True Then
                ' With a new row requested, i equals Count, so the check below is true and a row
                ' is appended before it is written.
                i += 1
                If dsTask.Tables("TBLOMTASK").Rows.Count <= i Then
                    DR = dsTask.Tables("TBLOMTASK").NewRow
                    dsTask.Tables("TBLOMTASK").Rows.Add(DR)
                End If
            End If
            dsTask.Tables("TBLOMTASK").Rows(i)("CTLID") = CtlID
            If Not (yRnEnable = Nothing) Then
                dsTask.Tables("TBLOMTASK").Rows(i)("ENABLE") = yRnEnable
            Else
                dsTask.Tables("TBLOMTASK").Rows(i)("ENABLE") = ""
            End If

            If Not (yRnVisible = Nothing) Then
                dsTask.Tables("TBLOMTASK").Rows(i)("VISIBLE") = yRnVisible
            Else
                dsTask.Tables("TBLOMTASK").Rows(i)("VISIBLE") = ""
            End If

            If Not (yRnReadOnly = Nothing) Then
                dsTask.Tables("TBLOMTASK").Rows(i)("READONLY") = yRnReadOnly
            Else
                dsTask.Tables("TBLOMTASK").Rows(i)("READONLY") = ""
            End If

            If Not (yRnRowHide = Nothing) Then
                dsTask.Tables("TBLOMTASK").Rows(i)("ROWHIDE") = yRnRowHide
            Else
                dsTask.Tables("TBLOMTASK").Rows(i)("ROWHIDE") = ""
            End If
            If Not (yRnClearCtl = Nothing) Then
                dsTask.Tables("TBLOMTASK").Rows(i)("CLEARCTL") = yRnClearCtl
            Else
                dsTask.Tables("TBLOMTASK").Rows(i)("CLEARCTL") = ""
            End If
            ' A String compared to Nothing with = also matches "", so an empty focus target is
            ' written as "" too.
            If Not (FocusToCtlID = Nothing) Then
                dsTask.Tables("TBLOMTASK").Rows(i)("FOCUSTOCTRL") = FocusToCtlID
            Else
                dsTask.Tables("TBLOMTASK").Rows(i)("FOCUSTOCTRL") = ""
            End If
        Catch
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Save entry point: fills the class fields from the XML, then routes confirmation tags to
    ''' FnConfirm, draft saves (NF, GF) to FnSetDraft, VR to FnReject and P to Fnprint. A tag
    ''' matching no case returns the local array with all slots left as Nothing.
    ''' </summary>
    Public Function FnSetToDB(ByVal strXml As String, ByVal AllowOverride As Boolean) As String()
        Try
            Dim strResult(2) As String
            'Setting String Variables
            FnAsgnXMLToStrVar(strXml, ColnEntVar, dsDep)

            Select Case strOperation
                Case "NC", "MC", "GC", "VA", "A", "R"
                    strResult = FnConfirm(strXml, AllowOverride)
                Case "NF", "GF"
                    strResult = FnSetDraft(strXml)
                Case "VR"
                    strResult = FnReject(strXml, AllowOverride)
                Case "P"
                    strResult = Fnprint(strXml, AllowOverride)
            End Select

            Return strResult
        Catch
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Deletes the entry group intInsGrp for this business date inside one transaction. It commits
    ''' with message P002 when ObjILP reports "-1", and otherwise rolls back and uses the code in
    ''' the result's second slot as both message ID and resource key.
    ''' </summary>
    Public Function FnDeleteFrmDB(ByVal strXml As String, ByVal AllowOverride As Boolean) As String()
        Try
            Dim strResult(2) As String
            Dim strReturn(2) As String
            Dim strBrID, strPrdID, strAcctID, strAcctType As String
            FnAsgnXMLToStrVar(strXml, ColnEntVar, dsDep)

            strBrID = dsDep.Tables("INT_tInstLdgrHdr").Rows(0)("BrID")
            strPrdID = dsDep.Tables("INT_tInstLdgrHdr").Rows(0)("PrdID")
            strAcctID = dsDep.Tables("INT_tInstLdgrHdr").Rows(0)("AcctID")

            strConn = objBConfg.GetCnStr
            objTxn.FuncCreateConnection(strUniqueID, strConn)
            objTxn.FuncBeginTransaction(strUniqueID, DAComCon.UdtTransactionLevel.ReadCommitted)
            strTxnFlg = "Y"

            ' The account type is the first cell of the first table returned by
            ' Fn_INT_sSelAcctType; an empty result throws here and the Catch rolls back.
            strAcctType = objTdll.FnXMLToDS(objDal.Fn_INT_sSelAcctType(strUniqueID, strBrID, strPrdID, strAcctID)(1), "").Tables(0).Rows(0)(0)
            strResult = ObjILP.FnDeleteInstLdgrEntry(strUniqueID, strOprBrID, strBusnDt, intInsGrp, strAcctType, "Y")

            If strResult(0) = "-1" Then
                objTxn.FuncCommitTransaction(strUniqueID)
                strReturn(0) = "-1"
                StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P002", "Process", objTdll.FNReadResource("P002", strLang, "MSG"), "")
            Else
                objTxn.FuncRollbackTransaction(strUniqueID)
                strReturn(0) = "0"
                StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, strResult(1), "Process", objTdll.FNReadResource(strResult(1), strLang, "MSG"), "")
            End If
            strReturn(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsDep, StrErrMsg)

            Return strReturn
        Catch
            ' Only rolls back when the transaction was begun; Finally still closes the connection.
            If strTxnFlg = "Y" Then objTxn.FuncRollbackTransaction(strUniqueID)

            Throw
        Finally
            objTxn.FuncCloseConnection(strUniqueID)
        End Try
    End Function
    ''' <summary>
    ''' Returns list-box data as XML for the named purpose. It builds the unique ID the same way
    ''' FnAsgnXMLToStrVar does and passes parallel collections, so the nth value belongs to the nth
    ''' parameter name.
    ''' </summary>
    Public Function FnRtnListItem(ByVal strPurpose As String, ByVal strxml As String) As String
        Try
            Dim colPurpose, colValues As New Collection
            dsDep = New DataSet
            objXMLMsg.FuncGetXMLString(strxml, ColnEntVar, dsDep, StrErrMsg, XMLSchema)
            strUserID = objBnkSysGen.FnRtnEntColValue(ColnEntVar, "evUsrId")
            strMnuId = objBnkSysGen.FnRtnEntColValue(ColnEntVar, "evMnuId")
            strLogDt = objBnkSysGen.FnRtnEntColValue(ColnEntVar, "evDateTime")
            strUniqueID = strMnuId & strUserID & strLogDt
            Select Case strPurpose
                Case "BSOPR"

                    ' For BSOPR the lists pair menu with @p_MnuID, branch with @p_BrID and an
                    ' empty string with @p_OprID; the order of both lists must match.
                    colValues.Add(objBnkSysGen.FnRtnEntColValue(ColnEntVar, "EVMNUID"))
                    colValues.Add(objBnkSysGen.FnRtnEntColValue(ColnEntVar, "EVBRID"))
                    colValues.Add("")

                    colPurpose.Add("@p_MnuID")
                    colPurpose.Add("@p_BrID")
                    colPurpose.Add("@p_OprID")
                ' CY passes empty collections, so the list query runs without parameters.
                Case "CY"
            End Select

            ' FuncInitComp is called before FnRtnListItem, which builds the list from strUniqueID,
            ' the purpose and the two collections.
            objBnkSys.FuncInitComp()

            dsDep = objBnkSys.FnRtnListItem(strUniqueID, strPurpose, colValues, colPurpose)
            Return objTdll.FnDSToXML(dsDep)
        Catch
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Seeds a fresh page from the entity values: business date, branch and currency on the header,
    ''' and operating branch and screen ID on TBLCONTROL. It opens no connection and returns "-1"
    ''' with the rebuilt XML.
    ''' </summary>
    Public Function FnInitPage(ByVal strXml As String, ByVal AllowOverride As Boolean) As String()
        Try
            Dim strResult(2) As String

            dsDep = New DataSet
            objXMLMsg.FuncGetXMLString(strXml, ColnEntVar, dsDep, StrErrMsg, XMLSchema)
            strMnuId = objBnkSysGen.FnRtnEntColValue(ColnEntVar, "evMnuId")
            objBnkSysGen.FnChngEntColValues(ColnEntVar, "EVRECSTATUS", "")
            dsDep.Tables("INT_tInstLdgrHdr").Rows(0)("BusnDt") = objBnkSysGen.FnRtnEntColValue(ColnEntVar, "evBusnsDt")
            dsDep.Tables("INT_tInstLdgrHdr").Rows(0)("BrID") = objBnkSysGen.FnRtnEntColValue(ColnEntVar, "evBrId")
            dsDep.Tables("INT_tInstLdgrHdr").Rows(0)("CyID") = objBnkSysGen.FnRtnEntColValue(ColnEntVar, "EVBRCYID")
            dsDep.Tables("TBLCONTROL").Rows(0)("OprBrID") = objBnkSysGen.FnRtnEntColValue(ColnEntVar, "evBrId")
            dsDep.Tables("TBLCONTROL").Rows(0)("ScrID") = objBnkSysGen.FnRtnEntColValue(ColnEntVar, "evScrId")

            ' Only screen US2 carries the SunRev reversal fields, so only there the reversal
            ' branch defaults to the user's branch.
            If dsDep.Tables("TBLCONTROL").Rows(0)("ScrID") = "US2" Then
                dsDep.Tables("INT_tInstLdgrHdr").Rows(0)("SunRevBrId") = objBnkSysGen.FnRtnEntColValue(ColnEntVar, "evBrId")
            End If

            strResult(0) = "-1"
            strResult(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsDep, StrErrMsg)
            Return strResult
        Catch
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Account-field event. With an account entered it loads accrued interest (GOIACC only), checks
    ''' account status for INT or BRS products, fills branch and account names and loads
    ''' appropriation data. It clears the account field when a check fails. With no account it only
    ''' sets focus. Status is "-1" or "0".
    ''' </summary>
    Public Function FnCallFrmUIEvent(ByVal strXml As String, ByVal CtrlID As String, ByVal EventName As String, ByVal AllowOverride As Boolean) As String()
        Try

            Dim strResult(2), strValdStr(2), strResult_1(2) As String
            Dim DsResult_1, dsDum, dsDum1 As New DataSet
            Dim dsView1 As DataView
            dsDep = New DataSet

            ' Pre-set to success; for a product type other than INT or BRS no status check runs,
            ' so the value here (or the GOIACC call's result) decides the branch at the status
            ' test.
            strResult(0) = "-1"
            objXMLMsg.FuncGetXMLString(strXml, ColnEntVar, dsDep, StrErrMsg, XMLSchema)
            FnAsgnXMLToStrVar(strXml, ColnEntVar, dsDep)

            strAcctID = dsDep.Tables("INT_tInstLdgrHdr").Rows(0)("AcctID")
            strBrID = dsDep.Tables("INT_tInstLdgrHdr").Rows(0)("BrID")
            strPrdID = dsDep.Tables("INT_tInstLdgrHdr").Rows(0)("PrdID")
            If strAcctID <> "" Then

                strConn = objBConfg.GetCnStr
                objTxn.FuncCreateConnection(strUniqueID, strConn)

                If strMnuId = "GOIACC" Then
                    ' Accrued interest for the account on the business date goes into TBLCONTROL
                    ' SoldUnt from the first row's AccruedInt.
                    strResult = objDal.FnAccrued_int(strUniqueID, strAcctID, strBusnDt)
                    If strResult(0) = "-1" Then
                        dsDum1 = objTdll.FnXMLToDS(strResult(1), "")
                        If dsDum1.Tables.Count > 0 Then
                            dsDep.Tables("TBLCONTROL").Rows(0)("SoldUnt") = dsDum1.Tables(0).Rows(0)("AccruedInt")
                        End If
                    End If
                End If
                strOprtnType = objDal.Fn_SAM_sSelOprtnType(strUniqueID, dsDep.Tables("INT_tInstLdgrHdr").Rows(0)("OprID"))
                StrPrdType = objDal.Fn_SAM_sSelPrdType(strUniqueID, dsDep.Tables("INT_tInstLdgrHdr").Rows(0)("PrdID"))
                If StrPrdType = "INT" Then
                    ' INT accounts are checked with the operation ID included, BRS accounts
                    ' through the shared validation DAL without it; both return "-1" on pass and
                    ' error rows otherwise.
                    strResult = objDal.Fn_INT_sValdAcctStat(strUniqueID, dsDep.Tables("INT_tInstLdgrHdr").Rows(0)("OprID"), dsDep.Tables("INT_tInstLdgrHdr").Rows(0)("BrID"), dsDep.Tables("INT_tInstLdgrHdr").Rows(0)("PrdID"), dsDep.Tables("INT_tInstLdgrHdr").Rows(0)("AcctID"), strMnuId, strOprBrID)
                ElseIf StrPrdType = "BRS" Then

                    strResult = objDALCom.Fn_SAM_sValdnAcctStatus(strUniqueID, dsDep.Tables("INT_tInstLdgrHdr").Rows(0)("BrID"), dsDep.Tables("INT_tInstLdgrHdr").Rows(0)("PrdID"), dsDep.Tables("INT_tInstLdgrHdr").Rows(0)("AcctID"), strMnuId, strOprBrID)
                End If

                If strResult(0) = "-1" Then
                    ' Name lookup is best-effort: a failed or empty result leaves DBrID and
                    ' DAcctID as sent.
                    strResult_1 = objDal.FnGetDescFld(strUniqueID, strBrID, strPrdID, strAcctID)
                    If strResult_1(0) = "-1" Then
                        DsResult_1 = objTdll.FnXMLToDS(strResult_1(1), "")
                        If (DsResult_1.Tables.Count > 0) Then
                            dsDep.Tables("INT_tInstLdgrHdr").Rows(0)("DBrID") = DsResult_1.Tables(0).Rows(0)("BrName")
                            dsDep.Tables("INT_tInstLdgrHdr").Rows(0)("DAcctID") = DsResult_1.Tables(0).Rows(0)("AccountName")
                        End If
                    End If

                    ' FnFetchAppropDet returns "-1" or a message code; the code is used as the
                    ' resource key of a VALIDATION message and the account field is cleared.
                    strResult(0) = FnFetchAppropDet()
                    If Not strResult(0) = "-1" Then
                        FnTaskGroup(dsDep, "TXTAcctID", , , , , "Y", "TXTAcctID")
                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, strResult(0), "VALIDATION", objTdll.FNReadResource(strResult(0), strLang, "MSG"), "")
                        strResult(0) = "0"
                    Else
                        FnTaskGroup(dsDep, "TXTAcctID", , , , , , "TXTAcctID")
                    End If
                Else
                    strResult(0) = "0"
                    FnTaskGroup(dsDep, "TXTAcctID", , , , , "Y", "TXTAcctID")
                    Dim strError As String
                    DsVald = New DataSet
                    DsVald = objTdll.FnXMLToDS(strResult(1), "")
                    ' Each error row yields one message whose text is the resolved ERRORNO message
                    ' for the CTRL caption, followed by the VALUE column.
                    For inti = 0 To DsVald.Tables(0).Rows.Count - 1
                        strError = objXMLMsg.FnGetMsg(DsVald.Tables(0).Rows(inti)("ERRORNO"), strLang, DsVald.Tables(0).Rows(inti)("CTRL"), "INT_tInstLdgrHdr", ScrXmlCaption)
                        strError = strError + " " + DsVald.Tables(0).Rows(inti)("VALUE")
                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, DsVald.Tables(0).Rows(inti)("ERRORNO"), "VALIDATION", strError, "")
                    Next
                End If
                ' Closed here on the normal path and in Catch on failure; this method has no
                ' Finally.
                objTxn.FuncCloseConnection(strUniqueID)
            Else
                FnTaskGroup(dsDep, "TXTAcctID", , , , , , "TXTAcctID")
            End If

            strResult(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsDep, StrErrMsg)
            Return strResult
        Catch
            objTxn.FuncCloseConnection(strUniqueID)
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Loads appropriation amounts for the header account into TBLCONTROL ActualApp, with
    ''' PendingApp defaulted to an empty record. Returns "-1" when nothing blocks the entry, or the
    ''' single cell of a one-column result as a message code.
    ''' </summary>
    Private Function FnFetchAppropDet() As String
        Try
            Dim strResult(2) As String
            Dim strPendingApp, strActualApp As String
            Dim DsResult_1 As New DataSet
            Dim dsDum1 As New DataSet
            Dim dsView As DataView
            Dim intIndex As Integer

            strResult(0) = "-1"
            strOprtnType = objDal.Fn_SAM_sSelOprtnType(strUniqueID, stroprID)
            ' Both fields are XML strings rooted at Apprptn; an empty PendingApp is replaced by a
            ' placeholder record with blank attributes.
            strPendingApp = dsDep.Tables("TBLCONTROL").Rows(0)("PendingApp")
            strActualApp = dsDep.Tables("TBLCONTROL").Rows(0)("ActualApp")
            If strPendingApp = "" Then
                strPendingApp = "<Apprptn><ApprRec OptnType="""" OverDueAmt="""" PendAmt="""" OSAmt="""" /></Apprptn>"
            End If
            If strActualApp <> "" Then
                dsDum1 = objTdll.FnXMLToDS(strActualApp, "")
                dsView = New DataView(dsDum1.Tables(0))
                ' Looks for a record already held for this account, product and branch; the filter
                ' is set on the table's DefaultView and its Count is read from the same view.
                dsView.Table.DefaultView.RowFilter = "AcctID='" & dsDep.Tables("INT_tInstLdgrHdr").Rows(0)("AcctID") & "' and PrdID='" & dsDep.Tables("INT_tInstLdgrHdr").Rows(0)("PrdID") & "' and BrID='" & dsDep.Tables("INT_tInstLdgrHdr").Rows(0)("BrID") & "'"

                ' Only an account not yet present triggers a fetch; an account already present
                ' returns "-1" untouched.
                If dsView.Table.DefaultView.Count = 0 Then
                    ' The business date is passed as both date arguments of FnGetODAmt.
                    DsResult_1 = objTdll.FnXMLToDS(ObjApprptn.FnGetODAmt(strUniqueID, dsDep.Tables("INT_tInstLdgrHdr").Rows(0)("AcctID"), dsDep.Tables("INT_tInstLdgrHdr").Rows(0)("PrdID"), dsDep.Tables("INT_tInstLdgrHdr").Rows(0)("BrID"), dsDep.Tables("INT_tInstLdgrHdr").Rows(0)("OprID"), strBusnDt, strBusnDt, strOprtnType), "")
                    ' A result with one column carries a message code instead of amounts, and that
                    ' code is returned to the caller.
                    If DsResult_1.Tables.Count <> 0 AndAlso DsResult_1.Tables(0).Rows.Count <> 0 AndAlso DsResult_1.Tables(0).Columns.Count = 1 Then
                        Return DsResult_1.Tables(0).Rows(0)(0)
                    End If
                    If strActualApp = "" Then
                        strActualApp = strActualApp + objTdll.FnXMLInAttrFrmt(DsResult_1)
                    Else
                        Dim strAppTemp As String
                        ' Splices new records into the existing list: with existing
                        ' "<Apprptn><ApprRec A/></Apprptn>" and new "<Apprptn><ApprRec
                        ' B/></Apprptn>", stripping the new opening tag gives "<ApprRec
                        ' B/></Apprptn>", which replaces the old closing tag to yield
                        ' "<Apprptn><ApprRec A/><ApprRec B/></Apprptn>".
                        strAppTemp = objTdll.FnXMLInAttrFrmt(DsResult_1).Replace("<Apprptn>", "")
                        strActualApp = strActualApp.Replace("</Apprptn>", strAppTemp)
                        dsDep.Tables("TBLCONTROL").Rows(0)("PendingApp") = strPendingApp
                        dsDep.Tables("TBLCONTROL").Rows(0)("ActualApp") = strActualApp
                    End If
                    Return "-1"
                Else
                    Return ("-1")
                End If
            Else
                ' With no held records, a multi-column result becomes the whole ActualApp, and a
                ' one-column result clears both fields and returns its cell as a message code.
                DsResult_1 = objTdll.FnXMLToDS(ObjApprptn.FnGetODAmt(strUniqueID, dsDep.Tables("INT_tInstLdgrHdr").Rows(0)("AcctID"), dsDep.Tables("INT_tInstLdgrHdr").Rows(0)("PrdID"), dsDep.Tables("INT_tInstLdgrHdr").Rows(0)("BrID"), dsDep.Tables("INT_tInstLdgrHdr").Rows(0)("OprID"), strBusnDt, strBusnDt, strOprtnType), "")
                If Not (DsResult_1.Tables.Count = 0) Then
                    If Not (DsResult_1.Tables(0).Rows.Count = 0) Then
                        If Not DsResult_1.Tables(0).Columns.Count = 1 Then
                            strActualApp = objTdll.FnXMLInAttrFrmt(DsResult_1)
                            dsDep.Tables("TBLCONTROL").Rows(0)("PendingApp") = strPendingApp
                            dsDep.Tables("TBLCONTROL").Rows(0)("ActualApp") = strActualApp
                            Return ("-1")
                        Else
                            dsDep.Tables("TBLCONTROL").Rows(0)("PendingApp") = ""
                            dsDep.Tables("TBLCONTROL").Rows(0)("ActualApp") = ""
                            Return (DsResult_1.Tables(0).Rows(0)(0))
                        End If
                    End If
                End If
            End If
            ' Reached when the fetch returns no table or no rows; both fields then stay as they
            ' were.
            Return "-1"

        Catch
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Posts a new entry (NC, GC). It runs unit and reversal-ID checks first, then opens a
    ''' transaction, runs business validation, posts through ObjILP by account or product type, and
    ''' writes history or queues an unauthorised record. It commits with P020 or P006 plus P023, or
    ''' rolls back. Status "-1" means committed.
    ''' </summary>
    Private Function FnInsertTransDet(ByVal strXML As String, ByVal AllowOverride As Boolean) As String()
        Try
            Dim dsDum, dsDum1 As New DataSet
            Dim strOline As String
            Dim strBrID, strPrdID, strAcctID, strAcctType As String
            Dim strResult(2) As String
            Dim CLSResult(2) As String
            Dim TTResult(4) As String
            Dim strapprvl(2) As String
            Dim strRecStatus As String
            strRecStatus = "N"
            Dim dvView As DataView
            Dim strUnauth As Boolean = True
            strTxnFlg = ""
            DsVald = New DataSet

            objXMLMsg.FuncGetXMLString(strXML, ColnEntVar, dsDep, StrErrMsg, XMLSchema)

            ' Unless an existing IDH group is being posted, group 0 is sent so posting allocates a
            ' new group number.
            If strIDHFetch <> "Y" Then
                dsDep.Tables("INT_tInstLdgrHdr").Rows(0)("InsGrpID") = 0
            End If
            ' The XML is rebuilt so the posting call sees the reset InsGrpID.
            strXML = objXMLMsg.FuncSetXMLString(ColnEntVar, dsDep, StrErrMsg)

            ' With an empty BOXML no connection is opened and nothing is posted.
            If Not strBsnsXML = "" Then
                strConn = objBConfg.GetCnStr
                objTxn.FuncCreateConnection(strUniqueID, strConn)


                ' For menu "deb" the sold units and unit value are updated first, and a "-1"
                ' result is returned immediately, before any transaction or posting.
                If strOperation = "NC" And strMnuId = "deb" Then
                    Dim SoldUnt As Integer
                    Dim unts As Integer
                    strAcctID = dsDep.Tables("INT_tInstLdgrHdr").Rows(0)("AcctID")
                    SoldUnt = dsDep.Tables("Tblcontrol").Rows(0)("SoldUnt")
                    unts = dsDep.Tables("Tblcontrol").Rows(0)("UnitVal")
                    Me.strResult = objDal.Fn_unitshr_update(strUniqueID, strAcctID, SoldUnt, unts)
                    If Me.strResult(0) = "-1" Then
                        Return Me.strResult
                    End If
                End If

                ' On GOIACC the optional reversal transaction ID is checked before any transaction
                ' starts; a "0" result returns "0" with a V002 message naming the SunRevTxnId
                ' caption.
                If strOperation = "NC" And strMnuId = "GOIACC" And dsDep.Tables("INT_tInstLdgrHdr").Columns.Contains("SunRevTxnId") Then

                    Dim dv() As String
                    ReDim dv(2)
                    Dim RevBrID As String
                    Dim RevTxnID As String
                    Dim RevBusnDt As String

                    strAcctID = dsDep.Tables("INT_tInstLdgrHdr").Rows(0)("AcctID")
                    RevTxnID = dsDep.Tables("INT_tInstLdgrHdr").Rows(0)("SunRevTxnId")
                    RevBrID = dsDep.Tables("INT_tInstLdgrHdr").Rows(0)("SunRevBrId")
                    RevBusnDt = dsDep.Tables("INT_tInstLdgrHdr").Rows(0)("SunRevBusnsDt")
                    If RevTxnID <> "" Then
                        dv = objDal.FunChkStrRevTxnID(strUniqueID, strAcctID, RevBrID, RevBusnDt, RevTxnID)
                        If dv(0) = "0" Then
                            StrtblNm = "INT_tInstLdgrHdr"
                            StrFldNm = "SunRevTxnId"
                            StrMsgParam = clsXMLMessage.FnReadCaption(ScrXmlCaption, StrtblNm, StrFldNm)
                            strerrmsg1 = objTdll.FNReadResource("V002", strLang, "MSG")
                            Dim strMsg1 As String
                            strMsg1 = clsXMLMessage.FnAssgnMsgParam(StrMsgParam, strerrmsg1)
                            StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "V002", "VALIDATION", strMsg1, "")
                            strResult(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsDep, StrErrMsg)
                            strResult(0) = "0"
                            Return strResult
                        End If
                    End If
                End If

                ' The transaction starts only after the early-return checks, so those returns need
                ' no rollback; Finally still closes the connection.
                objTxn.FuncBeginTransaction(strUniqueID, DAComCon.UdtTransactionLevel.ReadCommitted)
                strTxnFlg = "Y"
                strBrID = dsDep.Tables("INT_tInstLdgrHdr").Rows(0)("BrID")
                strPrdID = dsDep.Tables("INT_tInstLdgrHdr").Rows(0)("PrdID")
                strAcctID = dsDep.Tables("INT_tInstLdgrHdr").Rows(0)("AcctID")
                StrPrdType = objDal.Fn_SAM_sSelPrdType(strUniqueID, dsDep.Tables("INT_tInstLdgrHdr").Rows(0)("PrdID"))
                ' Only INT products look up an account type (which may be SUN); other products
                ' take "BRS" here and are told apart by StrPrdType at posting.
                If StrPrdType = "INT" Then
                    strAcctType = objTdll.FnXMLToDS(objDal.Fn_INT_sSelAcctType(strUniqueID, strBrID, strPrdID, strAcctID)(1), "").Tables(0).Rows(0)(0)
                Else
                    strAcctType = "BRS"
                End If
                ' The approval check result decides strAppTag; its own status is then replaced by
                ' the posting results below.
                strResult = objApprval.FnChkApprvTXN(strUniqueID, FnRtnXMLForApprvl)

                If strResult(0) = "0" Then
                    strAppTag = "Y"
                Else
                    strAppTag = "N"
                End If
                strOprtnType = objDal.Fn_SAM_sSelOprtnType(strUniqueID, stroprID)
                ' A "0" result carries error rows in its second slot; any other value lets posting
                ' go ahead.
                CLSResult = objDALCom.Fn_SAM_sBusnsValdn(strUniqueID, strBsnsXML, strMnuId, strOprBrID)
                If CLSResult(0) = "-1" Then

                End If
                If Not (CLSResult(0) = "0") Then
                    ObjILP.ScrXmlCaption = ScrCaptnSchema
                    ' SUN accounts are checked first, then BRS and LON products, and anything else
                    ' posts as INT.
                    If strAcctType = "SUN" Then
                        TTResult = ObjILP.FnInsertInstLdgrEntry(strUniqueID, strXML, "SUN", "", AllowOverride, 0)
                    ElseIf StrPrdType = "BRS" Then   'BRS-AIP
                        TTResult = ObjILP.FnInsertInstLdgrEntry(strUniqueID, strXML, "BRS", "", AllowOverride, 0)
                    ElseIf StrPrdType = "LON" Then   'LON-AIP
                        Dim lonxml As String
                        ' LON posting expects its own header table name, so every occurrence of
                        ' the INT header name in the XML text is replaced.
                        lonxml = Replace(strXML, "INT_tInstLdgrHdr", "LON_tInstLdgrHdr")
                        TTResult = ObjILP.FnInsertInstLdgrEntry(strUniqueID, lonxml, "LON", "", AllowOverride, 0)
                    Else
                        TTResult = ObjILP.FnInsertInstLdgrEntry(strUniqueID, strXML, "INT", "", AllowOverride, 0)
                    End If

                    If TTResult(0) = "-1" Then

                        strResult(0) = TTResult(0)
                        ' Posting's own message block replaces StrErrMsg, and its second slot is
                        ' the allocated group number used for history and the P023 text.
                        StrErrMsg = TTResult(4)
                        intInsGrp = TTResult(1)

                        If strAppTag = "Y" Then


                            If StrPrdType = "BRS" Then   'BRS-AIP
                                ' With strAppTag "Y" history rows are written directly for the
                                ' product's ledger; otherwise the entry is queued as unauthorised,
                                ' using approval XML that already carries the new group number.
                                strResult = objDal.Func_BRS_sINSInstLdgr_H(strOprBrID, intInsGrp, strBusnDt, strUniqueID)
                            ElseIf StrPrdType = "LON" Then   'LON-AIP
                                strResult = objDal.Func_LON_sINSInstLdgr_H(strOprBrID, intInsGrp, strBusnDt, strUniqueID)
                            Else
                                strResult = objDal.Func_INT_sINSInstLdgr_H(strOprBrID, intInsGrp, strBusnDt, strUniqueID)
                            End If

                        Else
                            strResult = objApprval.FnInsertUnauthTxn(strUniqueID, FnRtnXMLForApprvl)
                        End If

                        If strOperation = "GC" Then
                            ' Posting from a loaded draft (GC) deletes that draft by strPKID; P027
                            ' is appended when the preceding history or queue call returned "0".
                            objDraft.FnInitComp()
                            objDraft.FnDeleteDraft(strUniqueID, strPKID)
                            If strResult(0) = "0" Then
                                StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P027", "Process", objTdll.FNReadResource("P027", strLang, "MSG"), "")

                            End If

                        End If

                    Else

                        ' Both slots "0" is a plain failure; a "0" status with other text in the
                        ' second slot uses that text as the message block and marks the record
                        ' status.
                        If TTResult(0) = "0" And TTResult(1) = "0" Then
                            strResult(0) = "0"
                        ElseIf TTResult(0) = "0" Then
                            StrErrMsg = TTResult(1)
                            strRecStatus = "Y"
                            strResult(0) = TTResult(0)

                        End If

                    End If

                Else
                    DsVald = objTdll.FnXMLToDS(CLSResult(1), "")
                    ' Each validation error row becomes a message, and the status "0" with
                    ' strRecStatus "Y" leads to rollback below.
                    For inti = 0 To DsVald.Tables(0).Rows.Count - 1
                        Dim strError As String
                        strError = objXMLMsg.FnGetMsg(DsVald.Tables(0).Rows(inti)("ERRORNO"), strLang, DsVald.Tables(0).Rows(inti)("CTRL"), "INT_tInstLdgrHdr", ScrXmlCaption)
                        strError = strError + " " + DsVald.Tables(0).Rows(inti)("VALUE")
                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, DsVald.Tables(0).Rows(inti)("ERRORNO"), "VALIDATION", strError, "")
                    Next
                    strResult(0) = "0"
                    strResult(1) = StrErrMsg
                    strRecStatus = "Y"
                End If


            End If
            If strResult(0) = "-1" Then
                strTxnFlg = "N"
                objTxn.FuncCommitTransaction(strUniqueID)
                ' The allocated group number is written back so the screen shows it; P023 gets
                ' that number substituted into its text.
                dsDep.Tables("INT_tInstLdgrHdr").Rows(0)("InsGrpID") = intInsGrp
                strMsgs = clsXMLMessage.FnAssgnMsgParam(intInsGrp.ToString, objTdll.FNReadResource("P023", strLang, "MSG"))
                If strAppTag = "Y" Then
                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P020", "Process", objTdll.FNReadResource("P020", strLang, "MSG"), "")
                Else
                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P006", "Process", objTdll.FNReadResource("P006", strLang, "MSG"), "")
                End If
                StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P023", "Process", strMsgs, "")
            ElseIf strResult(0) = "0" And strRecStatus = "N" Then

                objTxn.FuncRollbackTransaction(strUniqueID)
                ' The InsGrpID of 0 set for posting is restored to 1, the value a new entry starts
                ' with.
                If dsDep.Tables("INT_tInstLdgrHdr").Rows(0)("InsGrpID") = 0 Then
                    dsDep.Tables("INT_tInstLdgrHdr").Rows(0)("InsGrpID") = 1
                End If
                strTxnFlg = "N"
            Else
                objTxn.FuncRollbackTransaction(strUniqueID)
                If dsDep.Tables("INT_tInstLdgrHdr").Rows(0)("InsGrpID") = 0 Then
                    dsDep.Tables("INT_tInstLdgrHdr").Rows(0)("InsGrpID") = 1
                End If
                strTxnFlg = "N"
            End If


            strResult(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsDep, StrErrMsg)
            Return strResult

        Catch
            ' Only rolls back if the transaction was begun; Finally closes the connection in every
            ' case.
            If strTxnFlg = "Y" Then objTxn.FuncRollbackTransaction(strUniqueID)

            Throw
        Finally
            objTxn.FuncCloseConnection(strUniqueID)
        End Try
    End Function

    ''' <summary>
    ''' Saves an edited entry (MC) in one ReadCommitted transaction. Unlike the insert path, the
    ''' account type is read for every product except BRS, and only the INT, SUN and BRS ledgers
    ''' are used.
    ''' </summary>
    Private Function FnUpdateTransDet(ByVal strXML As String, ByVal AllowOverride As Boolean) As String()
        Try
            Dim strBrID, strPrdID, strAcctID, strAcctType, strOprID, strSetlmntID As String
            Dim strResult(2) As String
            Dim TTResult(4) As String
            Dim CLSResult(2), strapprvl(2) As String
            Dim strRecStatus As String
            strRecStatus = "N"

            DsVald = New DataSet

            ' Reparses into the existing dsDep and ColnEntVar; the class fields were already
            ' filled by FnAsgnXMLToStrVar in FnSetToDB.
            objXMLMsg.FuncGetXMLString(strXML, ColnEntVar, dsDep, StrErrMsg, XMLSchema)

            If Not strBsnsXML = "" Then

                strConn = objBConfg.GetCnStr
                objTxn.FuncCreateConnection(strUniqueID, strConn)

                ' Same reversal-ID check as the insert path, applied only under the NC tag and
                ' returning before any transaction starts.
                If strOperation = "NC" And dsDep.Tables("INT_tInstLdgrHdr").Columns.Contains("SunRevTxnId") Then

                    Dim dv() As String
                    ReDim dv(2)
                    Dim RevBrID As String
                    Dim RevTxnID As String
                    Dim RevBusnDt As String

                    strAcctID = dsDep.Tables("INT_tInstLdgrHdr").Rows(0)("AcctID")
                    RevTxnID = dsDep.Tables("INT_tInstLdgrHdr").Rows(0)("SunRevTxnId")
                    RevBrID = dsDep.Tables("INT_tInstLdgrHdr").Rows(0)("SunRevBrId")
                    RevBusnDt = dsDep.Tables("INT_tInstLdgrHdr").Rows(0)("SunRevBusnsDt")
                    If RevTxnID <> "" Then
                        dv = objDal.FunChkStrRevTxnID(strUniqueID, strAcctID, RevBrID, RevBusnDt, RevTxnID)
                        If dv(0) = "0" Then
                            StrtblNm = "INT_tInstLdgrHdr"
                            StrFldNm = "SunRevTxnId"
                            StrMsgParam = clsXMLMessage.FnReadCaption(ScrXmlCaption, StrtblNm, StrFldNm)
                            strerrmsg1 = objTdll.FNReadResource("V002", strLang, "MSG")
                            Dim strMsg1 As String
                            strMsg1 = clsXMLMessage.FnAssgnMsgParam(StrMsgParam, strerrmsg1)
                            StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "V002", "VALIDATION", strMsg1, "")
                            strResult(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsDep, StrErrMsg)
                            strResult(0) = "0"
                            Return strResult
                        End If
                    End If
                End If

                strBrID = dsDep.Tables("INT_tInstLdgrHdr").Rows(0)("BrID")
                strPrdID = dsDep.Tables("INT_tInstLdgrHdr").Rows(0)("PrdID")
                strAcctID = dsDep.Tables("INT_tInstLdgrHdr").Rows(0)("AcctID")
                StrPrdType = objDal.Fn_SAM_sSelPrdType(strUniqueID, strPrdID)
                If StrPrdType = "BRS" Then
                    strAcctType = "BRS"
                Else
                    strAcctType = objTdll.FnXMLToDS(objDal.Fn_INT_sSelAcctType(strUniqueID, strBrID, strPrdID, strAcctID)(1), "").Tables(0).Rows(0)(0)
                End If
                ' Unlike the insert path, the approval check here runs before the transaction is
                ' begun.
                strResult = objApprval.FnChkApprvTXN(strUniqueID, FnRtnXMLForApprvl)

                If strResult(0) = "0" Then
                    strAppTag = "Y"
                Else
                    strAppTag = "N"
                End If

                objTxn.FuncBeginTransaction(strUniqueID, DAComCon.UdtTransactionLevel.ReadCommitted)
                strTxnFlg = "Y"

                CLSResult = objDALCom.Fn_SAM_sBusnsValdn(strUniqueID, strBsnsXML, strMnuId, strOprBrID)
                If CLSResult(0) = "-1" Then
                    ObjILP.ScrXmlCaption = ScrCaptnSchema
                    ' An entry fetched through IDH is posted as a new entry instead of updated,
                    ' and is then queued as unauthorised below.
                    If strIDHFetch = "Y" Then
                        If strAcctType = "SUN" Then
                            TTResult = ObjILP.FnInsertInstLdgrEntry(strUniqueID, strXML, "SUN", "", AllowOverride, 0)
                        ElseIf strAcctType = "BRS" Then
                            TTResult = ObjILP.FnInsertInstLdgrEntry(strUniqueID, strXML, "BRS", "", AllowOverride, 0)
                        Else
                            TTResult = ObjILP.FnInsertInstLdgrEntry(strUniqueID, strXML, "INT", "", AllowOverride, 0)
                        End If
                    Else
                        If strAcctType = "SUN" Then
                            TTResult = ObjILP.FnUpdateInstLdgrEntry(strUniqueID, strXML, "SUN", "", AllowOverride, 0)
                        ElseIf strAcctType = "BRS" Then
                            TTResult = ObjILP.FnUpdateInstLdgrEntry(strUniqueID, strXML, "BRS", "", AllowOverride, 0)
                        Else
                            TTResult = ObjILP.FnUpdateInstLdgrEntry(strUniqueID, strXML, "INT", "", AllowOverride, 0)
                        End If
                    End If

                    If TTResult(0) = "-1" Then
                        StrErrMsg = TTResult(4)
                        intInsGrp = TTResult(1)
                        strResult(0) = "-1"
                        ' History is written only when strAppTag is "Y"; otherwise the "-1" set
                        ' above stands and the update is committed without a history call.
                        If strAppTag = "Y" And strAcctType = "BRS" Then
                            strResult = objDal.Func_BRS_sINSInstLdgr_H(strOprBrID, intInsGrp, strBusnDt, strUniqueID)
                        ElseIf strAppTag = "Y" Then
                            strResult = objDal.Func_INT_sINSInstLdgr_H(strOprBrID, intInsGrp, strBusnDt, strUniqueID)
                        End If
                        If strIDHFetch = "Y" And strResult(0) = "-1" Then
                            strResult = objApprval.FnInsertUnauthTxn(strUniqueID, FnRtnXMLForApprvl)
                        End If

                    Else

                        If TTResult(0) = "0" And TTResult(1) = "0" Then

                            strResult(0) = "0"

                        ElseIf TTResult(0) = "0" Then
                            StrErrMsg = TTResult(1)
                            strRecStatus = "Y"
                            strResult(0) = TTResult(0)

                        End If
                    End If

                Else
                    DsVald = objTdll.FnXMLToDS(CLSResult(1), "")
                    For inti = 0 To DsVald.Tables(0).Rows.Count - 1
                        Dim strError As String
                        strError = objXMLMsg.FnGetMsg(DsVald.Tables(0).Rows(inti)("ERRORNO"), strLang, DsVald.Tables(0).Rows(inti)("CTRL"), "INT_tInstLdgrHdr", ScrXmlCaption)
                        strError = strError + " " + DsVald.Tables(0).Rows(inti)("VALUE")
                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, DsVald.Tables(0).Rows(inti)("ERRORNO"), "VALIDATION", strError, "")
                    Next
                    strResult(0) = "0"
                    strResult(1) = StrErrMsg
                    strRecStatus = "Y"
                End If

            End If


            If strResult(0) = "-1" Then
                strTxnFlg = "N"
                objTxn.FuncCommitTransaction(strUniqueID)
                ' Success appends P001; a plain failure appends E001; a failure carrying posting
                ' text appends nothing more.
                StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P001", "PROCESS", objTdll.FNReadResource("P001", strLang, "MSG"), "")
            ElseIf strResult(0) = "0" And strRecStatus = "N" Then
                objTxn.FuncRollbackTransaction(strUniqueID)
                strTxnFlg = "N"
                If dsDep.Tables("INT_tInstLdgrHdr").Rows(0)("InsGrpID") = 0 Then
                    dsDep.Tables("INT_tInstLdgrHdr").Rows(0)("InsGrpID") = 1
                End If
                StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "E001", "ERROR", objTdll.FNReadResource("E001", strLang, "MSG"), "")
            Else
                objTxn.FuncRollbackTransaction(strUniqueID)
                If dsDep.Tables("INT_tInstLdgrHdr").Rows(0)("InsGrpID") = 0 Then
                    dsDep.Tables("INT_tInstLdgrHdr").Rows(0)("InsGrpID") = 1
                End If
                strTxnFlg = "N"
            End If
            strResult(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsDep, StrErrMsg)

            Return strResult

        Catch
            If strTxnFlg = "Y" Then objTxn.FuncRollbackTransaction(strUniqueID)

            Throw
        Finally
            objTxn.FuncCloseConnection(strUniqueID)
        End Try
    End Function
    ''' <summary>
    ''' Approves a pending entry (A, VA). It returns an Object holding the status array. After the
    ''' approval check, FnApproveTXN's code decides the path: "1" posts through ObjILP, writes
    ''' history and deletes the unauthorised record; "2" to "5" only pick a message. Only a final
    ''' status of "0" rolls back, and everything else commits as "-1".
    ''' </summary>
    Private Function FnApproveTransDet(ByVal strXML As String, ByVal AllowOverride As Boolean)
        Try
            Dim dsDum, dsDum1 As New DataSet
            Dim dsView As DataView
            Dim strBrID, strPrdID, strAcctID, strAcctType As String
            Dim strResult(2) As String
            Dim TTResult(4) As String
            Dim strUnauth As Boolean = True
            DsVald = New DataSet
            strMsgID = ""


            objXMLMsg.FuncGetXMLString(strXML, ColnEntVar, dsDep, StrErrMsg, XMLSchema)
            strConn = objBConfg.GetCnStr
            objTxn.FuncCreateConnection(strUniqueID, strConn)

            ' On GOIACC the share update runs before the transaction begins, and its result is
            ' replaced by the approval check below.
            If strMnuId = "GOIACC" Then
                strAcctID = dsDep.Tables("INT_tInstLdgrHdr").Rows(0)("AcctID")
                strResult = objDal.Fn_Approve_Upd_share(strUniqueID, strAcctID)
                If strResult(0) = "-1" Then
                End If
            End If
            strBrID = dsDep.Tables("INT_tInstLdgrHdr").Rows(0)("BrID")
            strPrdID = dsDep.Tables("INT_tInstLdgrHdr").Rows(0)("PrdID")
            strAcctID = dsDep.Tables("INT_tInstLdgrHdr").Rows(0)("AcctID")
            StrPrdType = objDal.Fn_SAM_sSelPrdType(strUniqueID, dsDep.Tables("INT_tInstLdgrHdr").Rows(0)("PrdID"))
            ' INT products look up the account type; LON and BRS take their own names, and any
            ' other product leaves it unset, which falls through to INT approval.
            If StrPrdType = "INT" Then
                strAcctType = objTdll.FnXMLToDS(objDal.Fn_INT_sSelAcctType(strUniqueID, strBrID, strPrdID, strAcctID)(1), "").Tables(0).Rows(0)(0)

            ElseIf StrPrdType = "LON" Then
                strAcctType = "LON"
            ElseIf StrPrdType = "BRS" Then
                strAcctType = "BRS"
            End If

            objTxn.FuncBeginTransaction(strUniqueID, DAComCon.UdtTransactionLevel.ReadCommitted)
            strTxnFlg = "Y"

            strOprtnType = objDal.Fn_SAM_sSelOprtnType(strUniqueID, stroprID)
            ' Approval proceeds only when the check returns "-1".
            strResult = objApprval.FnChkApprvTXN(strUniqueID, FnRtnXMLForApprvl)
            If strResult(0) = "-1" Then
                strResult = objApprval.FnApproveTXN(strUniqueID, FnRtnXMLForApprvl)
                If strResult(0) = "1" Then
                    If Not strResult(0) = "0" Then
                        ObjILP.ScrXmlCaption = ScrCaptnSchema
                        If strAcctType = "SUN" Then
                            TTResult = ObjILP.FnApproveInstLdgrEntry(strUniqueID, strXML, "SUN", "", AllowOverride, 0)
                        ElseIf StrPrdType = "BRS" Then
                            TTResult = ObjILP.FnApproveInstLdgrEntry(strUniqueID, strXML, "BRS", "", AllowOverride, 0)
                        ElseIf StrPrdType = "LON" Then
                            Dim lonxml As String
                            ' LON approval expects its own header table name in the XML.
                            lonxml = Replace(strXML, "INT_tInstLdgrHdr", "LON_tInstLdgrHdr")
                            TTResult = ObjILP.FnApproveInstLdgrEntry(strUniqueID, lonxml, "LON", "", AllowOverride, 0)
                        Else
                            TTResult = ObjILP.FnApproveInstLdgrEntry(strUniqueID, strXML, "INT", "", AllowOverride, 0)
                        End If

                        If TTResult(0) = "-1" Then

                            ' The group number returned by approval drives the history insert, and
                            ' a successful history insert deletes the unauthorised record.
                            intInsGrp = TTResult(1)
                            If StrPrdType = "BRS" Then   'BRS-AIP
                                strResult = objDal.Func_BRS_sINSInstLdgr_H(strOprBrID, intInsGrp, strBusnDt, strUniqueID)
                            ElseIf StrPrdType = "LON" Then   'LON-AIP
                                strResult = objDal.Func_LON_sINSInstLdgr_H(strOprBrID, intInsGrp, strBusnDt, strUniqueID)
                            Else
                                strResult = objDal.Func_INT_sINSInstLdgr_H(strOprBrID, intInsGrp, strBusnDt, strUniqueID)
                            End If
                            If strResult(0) = "-1" Then
                                strResult = objApprval.FnDeleteUnAuthTXN(strUniqueID, FnRtnXMLForApprvl)
                            End If
                        Else
                            If TTResult(0) = "0" And TTResult(1) = "0" Then
                                strResult(0) = "0"
                                strMsgID = ""
                            ElseIf TTResult(0) = "0" Then
                                StrErrMsg = TTResult(1)
                                strResult(0) = TTResult(0)

                            End If
                        End If
                    End If

                    If Not strResult(0) = "0" Then
                        strMsgs = ""
                        ' A non-"0" third posting slot is substituted into P042, which is appended
                        ' after P003.
                        If Not TTResult(2) = "0" Then strMsgs = clsXMLMessage.FnAssgnMsgParam(TTResult(2).ToString, objTdll.FNReadResource("P042", strLang, "MSG"))
                        strMsgID = "P003"
                    End If

                ElseIf strResult(0) = "2" Then
                    ' Code "2" is turned into success, and codes "3" to "5" keep their values,
                    ' which are not "0", so all of them commit below.
                    strMsgID = "P014"
                    strResult(0) = "-1"
                ElseIf strResult(0) = "3" Then
                    strMsgID = "P007"
                ElseIf strResult(0) = "4" Then
                    strMsgID = "V040"
                ElseIf strResult(0) = "5" Then
                    strMsgID = "P008"
                End If
            End If

            ' Any status other than "0" commits and is normalised to "-1"; "0" restores InsGrpID 1
            ' if it was 0 and rolls back.
            If Not strResult(0) = "0" Then
                strResult(0) = "-1"
                strTxnFlg = "N"
                objTxn.FuncCommitTransaction(strUniqueID)
            Else
                strResult(0) = "0"
                strTxnFlg = "N"
                If dsDep.Tables("INT_tInstLdgrHdr").Rows(0)("InsGrpID") = 0 Then
                    dsDep.Tables("INT_tInstLdgrHdr").Rows(0)("InsGrpID") = 1
                End If
                objTxn.FuncRollbackTransaction(strUniqueID)
            End If
            If strMsgID <> "" Then
                StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, strMsgID, "Process", objTdll.FNReadResource(strMsgID, strLang, "MSG"), "")
                If strMsgs <> "" Then
                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P042", "Process", strMsgs, "")
                End If
            End If
            strResult(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsDep, StrErrMsg)
            Return strResult

        Catch
            If strTxnFlg = "Y" Then objTxn.FuncRollbackTransaction(strUniqueID)
            Throw
        Finally
            objTxn.FuncCloseConnection(strUniqueID)
        End Try
    End Function

    ''' <summary>
    ''' Builds the grid XML for an existing group. It returns "0" when the record-status fetch fails
    ''' or the ledger select returns a Msg column, "2" (M) or "3" (V) when the select returns no
    ''' table, and the grid XML otherwise. It also sets strApprove and strReject and loads
    ''' appropriation data per row. Its two parameters are read only for the M and V tags.
    ''' </summary>
    Private Function FnGetTxnDetForEdit(oprid As String, insgrpid As String) As String
        Try
            Dim strResult(2) As String
            Dim i As Integer
            Dim dRow As DataRow
            Dim Amt As Double
            Dim SR As Integer
            Dim ind As Integer
            Dim dvView As DataView
            Dim j As Integer
            Dim hdrunqid As Integer = 1
            Dim tindx As Integer = 0
            Dim RowNo As Integer = 1
            dsDum = New DataSet
            dsHdrDet = New DataSet
            dsResult = New DataSet
            dsHdrUnqDet = New DataSet

            ' For M and V, the product, appropriation flag, account ID and share figures are
            ' refreshed before the ledger select.
            If strOperation = "M" Or strOperation = "V" Then
                Me.strResult = objDal.Fn_SAM_sSelOprtnPrdID(strUniqueID, dsDep.Tables("INT_tInstLdgrHdr").Rows(0)("OprID"), strMnuId)
                If Me.strResult(0) = "-1" Then
                    dsDum = objTdll.FnXMLToDS(Me.strResult(1), "")
                End If
                If Not (dsDum.Tables.Count = 0) Then
                    If Not (dsDum.Tables(0).Rows.Count = 0) Then
                        dsDep.Tables("INT_tInstLdgrHdr").Rows(0)("PrdID") = dsDum.Tables(0).Rows(0)("PrdID")
                        dsDep.Tables("TBLCONTROL").Rows(0)("AppropReq") = dsDum.Tables(0).Rows(0)("ShowApprop")
                        dsDep.Tables("INT_tInstLdgrHdr").Rows(0)("BrID") = strOprBrID
                        dsDep.Tables("INT_tInstLdgrHdr").Rows(0)("CyID") = strCyID
                    End If
                Else
                    dsDep.Tables("INT_tInstLdgrHdr").Rows(0)("PrdID") = ""
                    dsDep.Tables("TBLCONTROL").Rows(0)("AppropReq") = ""
                End If
                Me.strResult = objDal.Fngetacctid(strUniqueID, oprid, insgrpid)
                If Me.strResult(0) = "-1" Then
                    dsDum = objTdll.FnXMLToDS(Me.strResult(1), "")
                    ' The account ID is the first cell of the first row from Fngetacctid.
                    strAcctID = dsDum.Tables(0).Rows(0)(0)

                End If
                dsDum = New DataSet
                Me.strResult = objDal.FnShareView(strUniqueID, strAcctID)
                If Me.strResult(0) = "-1" Then
                    dsDum = objTdll.FnXMLToDS(Me.strResult(1), "")
                End If
                If Not (dsDum.Tables.Count = 0) Then
                    If Not (dsDum.Tables(0).Rows.Count = 0) Then
                        ' Share figures are taken by position: columns 0 to 3 become RemainUts,
                        ' FaceVal, SoldUnt and UnitVal.
                        dsDep.Tables("TBLCONTROL").Rows(0)("RemainUts") = dsDum.Tables(0).Rows(0)(0)
                        dsDep.Tables("TBLCONTROL").Rows(0)("FaceVal") = dsDum.Tables(0).Rows(0)(1)
                        dsDep.Tables("TBLCONTROL").Rows(0)("SoldUnt") = dsDum.Tables(0).Rows(0)(2)
                        dsDep.Tables("TBLCONTROL").Rows(0)("UnitVal") = dsDum.Tables(0).Rows(0)(3)
                    End If

                End If

            End If
            'Reset the record status so the toolbar is set for options other than N, G and H
            objBnkSysGen.FnChngEntColValues(ColnEntVar, "EVRECSTATUS", "")
            Dim dsHdr As DataRow
            dsHdr = dsDep.Tables("INT_tInstLdgrHdr").Rows(0)
            stroprID = dsHdr("OprID")
            intInsGrp = dsHdr("InsGrpID")
            strJVNo = ""
            dsHdr = Nothing

            strOprBrID = dsDep.Tables("TBLCONTROL").Rows(0)("OprBrID")
            strIDHFetch = dsDep.Tables("TBLCONTROL").Rows(0)("CHKForIDH")
            strBusnDt = dsDep.Tables("INT_tInstLdgrHdr").Rows(0)("BusnDt")

            ' The check flag passed to the select is "Y" for H, "V" for V and "N" for every other
            ' tag.
            Dim strCheck As String
            If strOperation = "H" Then
                strCheck = "Y"
            ElseIf strOperation = "V" Then
                strCheck = "V"
            Else
                strCheck = "N"
            End If
            StrPrdType = objDal.Fn_SAM_sSelPrdType(strUniqueID, dsDep.Tables("INT_tInstLdgrHdr").Rows(0)("PrdID"))
            If StrPrdType = "BRS" Then    'BRS-AIP
                strResult = objDal.Func_BRS_sFetchRecdStat(strUniqueID, strOprBrID, intInsGrp, strBusnDt, strIDHFetch)
            ElseIf StrPrdType = "LON" Then    'LON-AIP
                strResult = objDal.Func_LON_sFetchRecdStat(strUniqueID, strOprBrID, intInsGrp, strBusnDt, strIDHFetch)
            Else
                strResult = objDal.Func_INT_sFetchRecdStat(strUniqueID, strOprBrID, intInsGrp, strBusnDt, strIDHFetch)
            End If
            ' A non-"0" status with at least one row copies the modified-status, modifier and date
            ' into the entity values and becomes "-1"; no table or no rows becomes "0".
            If Not strResult(0) = "0" Then
                dsDum = objTdll.FnXMLToDS(strResult(1), "")
                If dsDum.Tables.Count > 0 Then
                    If dsDum.Tables(0).Rows.Count > 0 Then
                        objBnkSysGen.FnChngEntColValues(ColnEntVar, "evRecModifiedStatus", dsDum.Tables(0).Rows(0)("SendToEdit"))
                        objBnkSysGen.FnChngEntColValues(ColnEntVar, "evModifiedBy", dsDum.Tables(0).Rows(0)("LstModBy"))
                        objBnkSysGen.FnChngEntColValues(ColnEntVar, "evModifiedDate", dsDum.Tables(0).Rows(0)("LstModDt"))
                        strResult(0) = "-1"
                    Else
                        strResult(0) = "0"
                    End If
                Else
                    strResult(0) = "0"
                End If

            End If
            If Not strResult(0) = "0" Then
                ' Must run before filling rows: it creates the ITEMDET columns, including one per
                ' GL head name.
                FnInitResultDS()

                If StrPrdType = "BRS" Then   'BRS-AIP
                    strResult = objDal.Func_BRS_sInstLdgr_SEL(strUniqueID, strMnuId, strOprBrID, stroprID, strBusnDt, intInsGrp, strCheck, strJVNo, strIDHFetch)
                ElseIf StrPrdType = "LON" Then   'LON-AIP
                    strResult = objDal.Func_LON_sInstLdgr_SEL(strUniqueID, strMnuId, strOprBrID, stroprID, strBusnDt, intInsGrp, strCheck, strJVNo, strIDHFetch)
                Else

                    strResult = objDal.Func_INT_sInstLdgr_SEL(strUniqueID, strMnuId, strOprBrID, stroprID, strBusnDt, intInsGrp, strCheck, strJVNo, strIDHFetch)
                End If

                dsDum = objTdll.FnXMLToDS(strResult(1), "")
                If Not (dsDum.Tables.Count = 0) Then
                    ' A result whose first table has a Msg column carries a message instead of
                    ' rows, and the method returns "0".
                    If Not dsDum.Tables(0).Columns.Contains("Msg") Then
                        ' SR is 1, so the outer loop runs once; table 1 lists the serial numbers
                        ' and table 0 holds the detail rows.
                        SR = 1
                        For ind = 0 To SR - 1
                            For j = 0 To dsDum.Tables(RowNo).Rows.Count - 1
                                dvView = New DataView(dsDum.Tables(tindx))
                                ' Detail rows for one serial number are picked by filtering table
                                ' 0's DefaultView, and item 0 of that view supplies the fixed
                                ' columns.
                                dvView.Table.DefaultView.RowFilter = "InsGrpSlNo ='" & dsDum.Tables(RowNo).Rows(j)("insgrpSlno") & "'"
                                dvView.RowStateFilter = DataViewRowState.ModifiedCurrent

                                dRow = dsResult.Tables(0).NewRow
                                dsResult.Tables(0).Rows.Add(dRow)
                                With dsResult.Tables(0).Rows(i)

                                    strJVNo = dvView.Table.DefaultView.Item(0)("TxnJVNo")
                                    ' The header takes each row's account, branch, product and
                                    ' currency, so after the loop it holds the last row's values.
                                    dsDep.Tables("INT_tInstLdgrHdr").Rows(0)("AcctID") = dvView.Table.DefaultView.Item(0)("AcctID")
                                    dsDep.Tables("INT_tInstLdgrHdr").Rows(0)("BrID") = dvView.Table.DefaultView.Item(0)("BrID")
                                    dsDep.Tables("INT_tInstLdgrHdr").Rows(0)("PrdID") = dvView.Table.DefaultView.Item(0)("PrdID")
                                    dsDep.Tables("INT_tInstLdgrHdr").Rows(0)("CyID") = dvView.Table.DefaultView.Item(0)("CyID")
                                    If strScrID = "US2" Then
                                        dsDep.Tables("INT_tInstLdgrHdr").Rows(0)("SunRevBrId") = dvView.Table.DefaultView.Item(0)("SunRevBrId")
                                        dsDep.Tables("INT_tInstLdgrHdr").Rows(0)("SunRevBusnsDt") = dvView.Table.DefaultView.Item(0)("SunRevBusnsDt")
                                        dsDep.Tables("INT_tInstLdgrHdr").Rows(0)("SunRevTxnId") = dvView.Table.DefaultView.Item(0)("SunRevTxnId")
                                    End If

                                    .Item("HeadName") = dvView.Table.DefaultView.Item(0)("SetlmntName")
                                    .Item("BrID") = dvView.Table.DefaultView.Item(0)("BrID")
                                    .Item("PrdID") = dvView.Table.DefaultView.Item(0)("PrdID")
                                    .Item("AcctID") = dvView.Table.DefaultView.Item(0)("AcctID")
                                    .Item("TxnBranch") = dvView.Table.DefaultView.Item(0)("TxnBrID")
                                    .Item("TxnProduct") = dvView.Table.DefaultView.Item(0)("TxnPrdID")
                                    .Item("TxnACNo") = dvView.Table.DefaultView.Item(0)("TxnAcctNo")
                                    .Item("TxnJVNo") = dvView.Table.DefaultView.Item(0)("TxnJVNo")
                                    .Item("TxnChqNo") = dvView.Table.DefaultView.Item(0)("InstrNo")
                                    .Item("TxnDraweeBnk") = dvView.Table.DefaultView.Item(0)("DrawnBnk")
                                    .Item("TxnDraweeBrn") = dvView.Table.DefaultView.Item(0)("DrawnBr")
                                    .Item("TxnInFavour") = dvView.Table.DefaultView.Item(0)("TxnInFavourof")

                                    .Item("GLType") = dvView.Table.DefaultView.Item(0)("GLHeadIdCD")
                                    .Item("GLHead") = dvView.Table.DefaultView.Item(0)("GLHead")

                                    ' IsNothing is False for DBNull, so DBNull dates reach
                                    ' Convert.ToString, which turns them into empty text.
                                    If Not IsNothing(dvView.Table.DefaultView.Item(0)("InstrDt")) Then

                                        .Item("TxnChqDt") = Convert.ToString(dvView.Table.DefaultView.Item(0)("InstrDt"), cul)
                                    Else
                                        .Item("TxnChqDt") = dvView.Table.DefaultView.Item(0)("InstrDt")
                                    End If
                                    If Not IsNothing(dvView.Table.DefaultView.Item(0)("ValueDt")) Then

                                        .Item("ValueDt") = Convert.ToString(dvView.Table.DefaultView.Item(0)("ValueDt"), cul)
                                    Else
                                        .Item("ValueDt") = dvView.Table.DefaultView.Item(0)("ValueDt")
                                    End If
                                    If Not IsNothing(dvView.Table.DefaultView.Item(0)("AvailDt")) Then
                                        .Item("AvailDt") = Convert.ToString(dvView.Table.DefaultView.Item(0)("AvailDt"), cul)
                                    Else
                                        .Item("AvailDt") = dvView.Table.DefaultView.Item(0)("AvailDt")
                                    End If
                                    .Item("Narration") = dvView.Table.DefaultView.Item(0)("Narration")
                                    .Item("Option") = dvView.Table.DefaultView.Item(0)("SetGLHeadID")
                                    .Item("PKID") = dvView.Table.DefaultView.Item(0)("PK_ID")
                                    .Item("IDHID") = dvView.Table.DefaultView.Item(0)("IDHID")
                                    .Item("AutoCr") = dvView.Table.DefaultView.Item(0)("AutoCr")
                                    .Item("GLHeadGrp") = dvView.Table.DefaultView.Item(0)("GLHeadGrp")
                                    .Item("VchType") = dvView.Table.DefaultView.Item(0)("VchType")
                                    .Item("InsGrpSlNo") = dvView.Table.DefaultView.Item(0)("InsGrpSlNo")

                                    .Item("AOprtnID") = dvView.Table.DefaultView.Item(0)("AOprtnID")
                                    .Item("DTXTAOprtnID") = dvView.Table.DefaultView.Item(0)("DTXTAOprtnID")
                                    .Item("DLTXTTrnProduct") = dvView.Table.DefaultView.Item(0)("DLTXTTrnProduct")
                                    .Item("DLTXTTrnACNo") = dvView.Table.DefaultView.Item(0)("DLTXTTrnACNo")
                                    .Item("DLTXTTrnBranchName") = dvView.Table.DefaultView.Item(0)("DLTXTTrnBranchName")

                                    .Item("IsIDH") = dvView.Table.DefaultView.Item(0)("IsIDH")
                                    .Item("GrdRecStatus") = dvView.Table.DefaultView.Item(0)("GrdRecStatus")


                                    .Item("TokenNo") = dvView.Table.DefaultView.Item(0)("TokenNo")
                                    .Item("OprID") = dvView.Table.DefaultView.Item(0)("OprID")
                                    .Item("InsGrpID") = intInsGrp

                                    ' HdrUnqID groups rows by transaction ID: TxnIDs 10, 10, 11
                                    ' give 1, 1, 2, because each row compares with the previous
                                    ' grid row.
                                    If i = 0 Then
                                        .Item("HdrUnqID") = hdrunqid
                                    Else
                                        If dvView.Table.DefaultView.Item(0)("TxnID") = dsResult.Tables(0).Rows(i - 1)("TxnID") Then
                                            .Item("HdrUnqID") = dsResult.Tables(0).Rows(i - 1)("HdrUnqID")
                                        Else
                                            hdrunqid = hdrunqid + 1
                                            .Item("HdrUnqID") = hdrunqid
                                        End If
                                    End If
                                    .Item("TxnID") = dvView.Table.DefaultView.Item(0)("TxnID")
                                    .Item("FASTxnID") = dvView.Table.DefaultView.Item(0)("FASTxnID")
                                    .Item("CyID") = dvView.Table.DefaultView.Item(0)("CyID")
                                    .Item("TmpVch") = dvView.Table.DefaultView.Item(0)("TmpVch")
                                    If Not (StrPrdType = "BRS") Then 'BRS
                                        If dsResult.Tables(0).Columns.Contains("SunRevBrId") And dvView.Table.Columns.Contains("SunRevBrId") Then
                                            .Item("SunRevBrId") = dvView.Table.DefaultView.Item(0)("SunRevBrId")
                                            .Item("SunRevBusnsDt") = dvView.Table.DefaultView.Item(0)("SunRevBusnsDt")
                                            .Item("SunRevTxnId") = dvView.Table.DefaultView.Item(0)("SunRevTxnId")
                                            .Item("SunReversed") = dvView.Table.DefaultView.Item(0)("SunReversed")
                                        End If
                                    End If
                                    ' Each detail row adds its TxnAmt to the running total in
                                    ' TxnAmount and also writes its own amount into the column
                                    ' named by its GLHeadName.
                                    For inti = 0 To dvView.Table.DefaultView.Count - 1
                                        Amt = Amt + CDbl(dvView.Table.DefaultView.Item(inti)("TxnAmt"))
                                        .Item("TxnAmount") = Amt
                                        .Item(dvView.Table.DefaultView.Item(inti)("GLHeadName")) = dvView.Table.DefaultView.Item(inti)("TxnAmt")
                                    Next
                                End With
                                ' The total restarts for the next grid row, and i moves to the
                                ' next dsResult row index.
                                Amt = 0
                                i += 1
                                strApprove = dvView.Table.DefaultView.Item(0)("Approve")
                                strReject = dvView.Table.DefaultView.Item(0)("Reject")
                                ' Appropriation data is gathered for every grid row's account.
                                FnFetchAppropDetEdit(dvView)
                            Next

                        Next
                        ' Under H the approve and reject options are switched off whatever the
                        ' rows said.
                        If strOperation = "H" Then
                            strApprove = "N"
                            strReject = "N"
                        End If
                        FnGetTxnDetForEdit = objTdll.FnXMLInAttrFrmt(dsResult)
                    Else
                        FnGetTxnDetForEdit = "0"
                        strApprove = "N"
                        strReject = "N"

                    End If
                Else
                    If (strOperation = "M") Then
                        FnGetTxnDetForEdit = "2"
                        strApprove = "Y"
                        strReject = "N"
                    ElseIf (strOperation = "V") Then
                        FnGetTxnDetForEdit = "3"
                        strApprove = "Y"
                        strReject = "N"
                    End If
                End If
            Else
                FnGetTxnDetForEdit = "0"
                strApprove = "N"
                strReject = "N"
            End If

        Catch ex As Exception
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Per-row version of FnFetchAppropDet: it uses the row's account, product and branch and its
    ''' ValueDt as the second date, and appends the records when that account is not yet held. It
    ''' writes PendingApp and ActualApp back every time, through the class-level strings, and
    ''' returns no value.
    ''' </summary>
    Private Function FnFetchAppropDetEdit(DView As DataView) As String
        Try
            Dim DsResult_1, dsDum1 As New DataSet
            Dim dsView As DataView

            Dim tblIndex As Int32

            strOprtnType = objDal.Fn_SAM_sSelOprtnType(strUniqueID, stroprID)
            strPendingApp = dsDep.Tables("TBLCONTROL").Rows(0)("PendingApp")
            strActualApp = dsDep.Tables("TBLCONTROL").Rows(0)("ActualApp")
            If strPendingApp = "" Then
                ' This placeholder has GLHeadName, OverDueAmt and PendAmt attributes, unlike the
                ' one in FnFetchAppropDet.
                strPendingApp = "<Apprptn><ApprRec GLHeadName="""" OverDueAmt="""" PendAmt="""" /></Apprptn>"
            End If
            If strActualApp <> "" Then
                dsDum1 = objTdll.FnXMLToDS(strActualApp, "")
                dsView = New DataView(dsDum1.Tables(0))
                dsView.Table.DefaultView.RowFilter = "AcctID='" & DView.Table.DefaultView.Item(0)("AcctID") & "' and PrdID='" & DView.Table.DefaultView.Item(0)("PrdID") & "' and BrID='" & DView.Table.DefaultView.Item(0)("BrID") & "'"
                If dsView.Table.DefaultView.Count = 0 Then
                    DsResult_1 = objTdll.FnXMLToDS(ObjApprptn.FnGetODAmt(strUniqueID, DView.Table.DefaultView.Item(0)("AcctID"), DView.Table.DefaultView.Item(0)("PrdID"), DView.Table.DefaultView.Item(0)("BrID"), dsDep.Tables("INT_tInstLdgrHdr").Rows(0)("OprID"), strBusnDt, DView.Table.DefaultView.Item(0)("ValueDt"), strOprtnType), "")
                    If strActualApp = "" Then
                        strActualApp = strActualApp + objTdll.FnXMLInAttrFrmt(DsResult_1)
                    Else
                        Dim strAppTemp As String
                        strAppTemp = objTdll.FnXMLInAttrFrmt(DsResult_1).Replace("<Apprptn>", "")
                        ' New records are spliced before the closing Apprptn tag, the same way as
                        ' in FnFetchAppropDet.
                        strActualApp = strActualApp.Replace("</Apprptn>", strAppTemp)
                    End If
                End If
            Else
                ' With nothing held yet, an empty result leaves ActualApp empty.
                DsResult_1 = objTdll.FnXMLToDS(ObjApprptn.FnGetODAmt(strUniqueID, DView.Table.DefaultView.Item(0)("AcctID"), DView.Table.DefaultView.Item(0)("PrdID"), DView.Table.DefaultView.Item(0)("BrID"), dsDep.Tables("INT_tInstLdgrHdr").Rows(0)("OprID"), strBusnDt, DView.Table.DefaultView.Item(0)("ValueDt"), strOprtnType), "")
                If Not (DsResult_1.Tables.Count = 0) Then
                    If Not (DsResult_1.Tables(0).Rows.Count = 0) Then
                        strActualApp = objTdll.FnXMLInAttrFrmt(DsResult_1)
                    End If
                End If
            End If


            dsDep.Tables("TBLCONTROL").Rows(0)("PendingApp") = strPendingApp
            dsDep.Tables("TBLCONTROL").Rows(0)("ActualApp") = strActualApp


        Catch
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Creates dsResult with one ITEMDET table holding fixed text columns, one text column per GL
    ''' head from Func_SAM_sSelOprsOptions ("F"), and Int32 columns for InsGrpSlNo, InsGrpID and
    ''' SunRevTxnId. A head name that repeats or equals another column name makes Columns.Add throw.
    ''' </summary>
    Private Function FnInitResultDS()
        Try
            Dim strResult(2) As String
            dsResult = New DataSet
            dsResult.Tables.Add("ITEMDET")
            Dim Cols As DataColumnCollection
            Dim inti As Integer
            Cols = dsResult.Tables(0).Columns
            strResult = objDal.Func_SAM_sSelOprsOptions(strUniqueID, stroprID, strMnuId, strOprBrID, "F")
            dsHdrDet = New DataSet
            dsHdrDet = objTdll.FnXMLToDS(strResult(1), "")
            With Cols
                .Add("HeadName", System.Type.GetType("System.String"))
                .Add("BrID", System.Type.GetType("System.String"))
                .Add("PrdID", System.Type.GetType("System.String"))
                .Add("AcctID", System.Type.GetType("System.String"))
                .Add("TxnAmount", System.Type.GetType("System.String"))
                ' These dynamic columns receive the per-head amounts in FnGetTxnDetForEdit.
                For inti = 0 To dsHdrDet.Tables(0).Rows.Count - 1
                    .Add(dsHdrDet.Tables(0).Rows(inti)("GLHeadName"), System.Type.GetType("System.String"))
                Next
                .Add("TxnBranch", System.Type.GetType("System.String"))
                .Add("CVNo", System.Type.GetType("System.String"))
                .Add("TxnProduct", System.Type.GetType("System.String"))
                .Add("TxnACNo", System.Type.GetType("System.String"))
                .Add("TxnJVNo", System.Type.GetType("System.String"))
                .Add("TxnChqNo", System.Type.GetType("System.String"))
                .Add("TxnChqDt", System.Type.GetType("System.String"))
                .Add("TxnDraweeBnk", System.Type.GetType("System.String"))
                .Add("TxnDraweeBrn", System.Type.GetType("System.String"))
                .Add("TxnInFavour", System.Type.GetType("System.String"))
                .Add("GLType", System.Type.GetType("System.String"))
                .Add("GLHead", System.Type.GetType("System.String"))
                .Add("ValueDt", System.Type.GetType("System.String"))
                .Add("AvailDt", System.Type.GetType("System.String"))
                .Add("Narration", System.Type.GetType("System.String"))
                .Add("Option", System.Type.GetType("System.String"))
                .Add("PKID", System.Type.GetType("System.String"))
                .Add("IDHID", System.Type.GetType("System.String"))
                .Add("AutoCr", System.Type.GetType("System.String"))
                .Add("GLHeadGrp", System.Type.GetType("System.String"))
                .Add("VchType", System.Type.GetType("System.String"))
                .Add("InsGrpSlNo", System.Type.GetType("System.Int32"))
                .Add("HdrUnqID", System.Type.GetType("System.String"))
                .Add("AOprtnID", System.Type.GetType("System.String"))
                .Add("DTXTAOprtnID", System.Type.GetType("System.String"))
                .Add("DLTXTTrnProduct", System.Type.GetType("System.String"))
                .Add("DLTXTTrnACNo", System.Type.GetType("System.String"))
                .Add("DLTXTTrnBranchName", System.Type.GetType("System.String"))
                .Add("IsIDH", System.Type.GetType("System.String"))
                .Add("GrdRecStatus", System.Type.GetType("System.String"))
                .Add("TokenNo", System.Type.GetType("System.String"))
                .Add("OprID", System.Type.GetType("System.String"))
                .Add("InsGrpID", System.Type.GetType("System.Int32"))
                .Add("TmpVch", System.Type.GetType("System.String"))
                .Add("CyID", System.Type.GetType("System.String"))
                .Add("TxnID", System.Type.GetType("System.String"))
                .Add("FASTxnID", System.Type.GetType("System.String"))
                .Add("SunRevBrId", System.Type.GetType("System.String"))
                .Add("SunRevBusnsDt", System.Type.GetType("System.String"))
                .Add("SunRevTxnId", System.Type.GetType("System.Int32"))
                .Add("SunReversed", System.Type.GetType("System.String"))
            End With
        Catch
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Replaces DS with a fresh parse, marks TBLCONTROL TxnSrc as "M" and rebuilds strXML, which is
    ''' ByRef, so the caller's XML carries that value. It then fills the class fields used by every
    ''' helper, so it must run before them. For OprID "OP1", BrID "001", PrdID "P1" and AcctID "A9",
    ''' strScrMnVal becomes "OP1|001|P1|A9|" followed by the business date.
    ''' </summary>
    Private Function FnAsgnXMLToStrVar(ByRef strXML As String, ByRef Coln() As Collection, ByRef DS As DataSet)
        Try
            DS = New DataSet
            dsHdrDet = New DataSet
            objXMLMsg.FuncGetXMLString(strXML, Coln, DS, StrErrMsg, XMLSchema)
            DS.Tables("TBLCONTROL").Rows(0)("TxnSrc") = "M"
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
            ' Menu, user and log time joined without separators form the connection and
            ' transaction key.
            strUniqueID = strMnuId & strUserID & strLogDt
            ' BOXML holds the business-operation XML; an empty value makes the insert, update and
            ' print paths skip their work.
            strBsnsXML = DS.Tables("TBLCONTROL").Rows(0)("BOXML")

            strScrKeyVal = "OprID|BrID|PrdID|AcctID|BusnDt"
            strScrMnVal = DS.Tables(strTName).Rows(0)("OprID") + "|" + DS.Tables(strTName).Rows(0)("BrID") + "|" + DS.Tables(strTName).Rows(0)("PrdID") + "|" + DS.Tables(strTName).Rows(0)("AcctID") + "|" + strBusnDt
            intInsGrp = DS.Tables(strTName).Rows(0)("InsGrpID")
            stroprID = DS.Tables(strTName).Rows(0)("OprID")
            strIDHFetch = DS.Tables("TBLCONTROL").Rows(0)("CHKForIDH")
            strPKID = DS.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID")
        Catch
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Routes confirmations: NC and GC insert, MC updates, A and VA approve and R rejects.
    ''' </summary>
    Private Function FnConfirm(ByVal XMLStr As String, ByVal AllowOverride As Boolean) As String()
        Try
            Dim strResult(2), strBusnsResult(2) As String
            strBusnsResult(0) = "-1"
            If Not strBusnsResult(0) = "0" Then

                Select Case strOperation

                    Case "NC", "GC"

                        ' NC and GC both insert; GC additionally deletes the draft it came from.
                        strResult = FnInsertTransDet(XMLStr, AllowOverride)
                    Case "MC"
                        strResult = FnUpdateTransDet(XMLStr, AllowOverride)
                    Case "A", "VA"
                        strResult = FnApproveTransDet(XMLStr, AllowOverride)
                    Case "R"
                        strResult = FnReject(XMLStr, AllowOverride)
                End Select

            Else

                strResult(0) = "0"
                strResult(1) = XMLStr

            End If

            FnConfirm = strResult

        Catch
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Saves the screen as a draft: the whole dsDep is serialised as XML. It inserts a new draft
    ''' keyed by menu, strScrMnVal and branch when HDU_PK_ID is empty, and otherwise updates that
    ''' draft. "0" rolls back with P026; anything else commits with P005.
    ''' </summary>
    Private Function FnSetDraft(ByVal strXml As String) As String()
        Try
            Dim strResult(2) As String
            Dim objDraftDAL As WELNONOFRW.FRW.TTDraft.DAL_Draft
            objXMLMsg.FuncGetXMLString(strXml, ColnEntVar, dsDep, StrErrMsg, XMLSchema)

            strConn = objBConfg.GetCnStr
            objTxn.FuncCreateConnection(strUniqueID, strConn)
            objTxn.FuncBeginTransaction(strUniqueID, DAComCon.UdtTransactionLevel.ReadCommitted)
            strTxnFlg = "Y"
            ' The local reference points to the shared objDraft instance; setting it to Nothing
            ' below clears only the local.
            objDraftDAL = objDraft

            If dsDep.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID") = "" Then
                strResult = objDraftDAL.FnInsertDraft(strUniqueID, strMnuId, strScrMnVal, strOprBrID, "", objTdll.FnDSToXML(dsDep), strUserID, strLogDt)
            Else
                strResult = objDraftDAL.FnUpdateDraft(strUniqueID, dsDep.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID"), "", objTdll.FnDSToXML(dsDep), strUserID, strLogDt)
            End If

            objDraftDAL = Nothing

            If strResult(0) = "0" Then
                objTxn.FuncRollbackTransaction(strUniqueID)
                strTxnFlg = "N"
                StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P026", "Process", objTdll.FNReadResource("P026", strLang, "MSG"), "")
            Else
                objTxn.FuncCommitTransaction(strUniqueID)
                strTxnFlg = "N"
                StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P005", "Process", objTdll.FNReadResource("P005", strLang, "MSG"), "")
            End If

            strResult(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsDep, StrErrMsg)

            Return strResult
        Catch
            If strTxnFlg = "Y" Then objTxn.FuncRollbackTransaction(strUniqueID)
            Throw
        Finally
            objTxn.FuncCloseConnection(strUniqueID)
        End Try
    End Function
    ''' <summary>
    ''' Rejects a pending entry in one transaction: the unauthorised record is rejected, then the
    ''' ledger entry, then history is written, each step only after the previous one returned "-1".
    ''' It uses the INT ledger calls for every product and ends with P004 on commit or Err006 on
    ''' rollback.
    ''' </summary>
    Private Function FnReject(ByVal Xmlstr As String, ByVal AllowOverride As Boolean) As String()
        Try

            Dim strResult(2) As String

            strConn = objBConfg.GetCnStr
            objTxn.FuncCreateConnection(strUniqueID, strConn)
            objTxn.FuncBeginTransaction(strUniqueID, DAComCon.UdtTransactionLevel.ReadCommitted)
            strTxnFlg = "Y"
            strResult = objApprval.FnRejectTXN(strUniqueID, FnRtnXMLForApprvl)
            If strResult(0) = "-1" Then
                strResult = objDal.Func_INT_sInstLdgr_RJT(strUniqueID, strOprBrID, intInsGrp, strBusnDt, AllowOverride)
                If strResult(0) = "-1" Then
                    strResult = objDal.Func_INT_sINSInstLdgr_H(strOprBrID, intInsGrp, strBusnDt, strUniqueID)
                End If
            End If

            If strResult(0) = "-1" Then

                StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P004", "Process", objTdll.FNReadResource("P004", strLang, "MSG"), "")
                objTxn.FuncCommitTransaction(strUniqueID)
                strTxnFlg = "N"
            Else
                StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "Err006", "Error", objTdll.FNReadResource("Err006", strLang, "MSG"), "")
                objTxn.FuncRollbackTransaction(strUniqueID)
                strTxnFlg = "N"
            End If

            strResult(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsDep, StrErrMsg)
            Return strResult
        Catch
            If strTxnFlg = "Y" Then objTxn.FuncRollbackTransaction(strUniqueID)
            Throw
        Finally
            objTxn.FuncCloseConnection(strUniqueID)
        End Try
    End Function
    ''' <summary>
    ''' Fetch dispatcher: V, M and H load an existing group, G and U load a draft or pending record.
    ''' Except for G and H it then sets the record-status options from strApprove and strReject,
    ''' which the fetch must already have set.
    ''' </summary>
    Private Function FnSelect(ByVal strXML As String, ByVal oprid As String, ByVal insgrpid As String) As String()
        Try
            'Fetching data based on OprID and InsGrpID
            Dim strResult(2) As String
            objXMLMsg.FuncGetXMLString(strXML, ColnEntVar, dsDep, StrErrMsg, XMLSchema)
            Select Case strOperation
                Case "V", "M", "H"
                    strResult = FnFetchForEdit(strXML, oprid, insgrpid)
                Case "G", "U"
                    strResult = FnFetchForHDU(strXML)
            End Select
            If strOperation <> "G" And strOperation <> "H" Then
                objBnkSys.FnReturnRecStatusTxn(strUniqueID, strLang, FnRtnXMLForApprvl, ColnEntVar, strApprove, strReject)
            End If

            Return strResult

        Catch
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Print path, returning an Object that holds the status array. With BOXML present it runs
    ''' business-rule validation on the unescaped screen XML. It picks a report code, builds
    ''' "Name=value" parameters from the report's parameter list and stores the report viewer's
    ''' result in TBLCONTROLDEF URL. A failed validation returns "0" with the validator's text as
    ''' the message block.
    ''' </summary>
    Private Function Fnprint(ByVal strXML As String, ByVal AllowOverride As Boolean)
        Try
            Dim strResult(2), strbal(3) As String
            Dim strReport(2) As String
            Dim strDisplay As String = ""
            Dim dsView As New DataSet
            Dim DsRes As New DataSet
            Dim StrFParams(), StrFPrpty(), StrTblNm() As String
            Dim intCnt As Integer
            Dim StrVal1 As String
            strResult(0) = "-1"
            objXMLMsg.FuncGetXMLString(strXML, ColnEntVar, dsDep, StrErrMsg, XMLSchema)
            If Not strBsnsXML = "" Then
                Dim DsparamVal As DataSet
                DsparamVal = objTdll.FnXMLToDS(strBsnsXML, "")
                ' The BOXML content in element format; parameters of section X receive this whole
                ' string as their value.
                StrVal1 = objTdll.FnXMLInEltFrmt(DsparamVal)

                strConn = objBConfg.GetCnStr
                objTxn.FuncCreateConnection(strUniqueID, strConn)

                Dim DSSCRXML As New DataSet

                If dsDep.Tables("TBLCONTROL").Rows(0)("BOXML") <> "" Then
                    DSSCRXML = objTdll.FnXMLToDS(dsDep.Tables("TBLCONTROL").Rows(0)("BOXML"), "")
                End If

                ScrXmlCaption = ScrXmlCaption

                Dim StrXMl_tx As String
                ' Entities are undone so the validator sees nested elements. "&amp;lt;" and
                ' "&amp;gt;" cover text escaped twice, and MAINTAG gives the result a single root.
                StrXMl_tx = strXML.Replace("&lt;", "<")
                StrXMl_tx = StrXMl_tx.Replace("&gt;", ">")
                StrXMl_tx = StrXMl_tx.Replace("&amp;gt;", ">")
                StrXMl_tx = StrXMl_tx.Replace("&amp;lt;", "<")
                StrXMl_tx = "<MAINTAG>" & StrXMl_tx & "</MAINTAG>"
                strResult = objBRVld.FnBrValidation(strMnuId, StrXMl_tx, strOperation, strUniqueID, strLang, False, ScrXmlCaption, strLogDt, strUserID, "", "")
                If strResult(0) = "-1" Then
                    StrRptCode = ""
                    If DSSCRXML.Tables.Count > 0 Then

                        Dim stroption As String
                        stroption = DSSCRXML.Tables(0).Rows(0)("Option")

                        ' The comparison is made in upper case, so the option matches in any
                        ' letter case.
                        If UCase(stroption) <> "TCSH" And UCase(stroption) <> "BCSH" Then StrRptCode = "VCH_Int"

                    End If

                    If Not StrRptCode = "" Then
                        strResult = New DAL_Reports.DAL_Report().FnGetParamByOrder(strUniqueID, StrRptCode)
                        If strResult(0) = "-1" Then
                            DsparamVal = objTdll.FnXMLToDS(strResult(1), "")

                            ReDim StrFParams(DsparamVal.Tables(0).Rows.Count - 1)
                            ReDim StrFPrpty(DsparamVal.Tables(0).Rows.Count - 1)
                            ReDim StrTblNm(DsparamVal.Tables(0).Rows.Count - 1)
                            Dim StrPrmSec As String
                            For intCnt = 0 To DsparamVal.Tables(0).Rows.Count - 1
                                StrFParams(intCnt) = DsparamVal.Tables(0).Rows(intCnt)("ParameterName")
                                StrTblNm(intCnt) = DsparamVal.Tables(0).Rows(intCnt)("ParamTblName")
                                StrFPrpty(intCnt) = DsparamVal.Tables(0).Rows(intCnt)("ParameterField")
                                StrPrmSec = DsparamVal.Tables(0).Rows(intCnt)("ParamSection")
                                ' D takes the field from the named dsDep table (blank gives
                                ' "Null"), H takes an entity value, X takes the BOXML string and V
                                ' takes the fixed ParamValue. For example, ParameterName "p_Acct"
                                ' with section D, table INT_tInstLdgrHdr and field AcctID holding
                                ' A9 becomes "p_Acct=A9".
                                If StrPrmSec = "D" Then
                                    StrFParams(intCnt) = StrFParams(intCnt) & "=" & FnGetFldValues(dsDep, StrTblNm(intCnt), StrFPrpty(intCnt))
                                ElseIf StrPrmSec = "H" Then
                                    StrFParams(intCnt) = StrFParams(intCnt) & "=" & objBnkSysGen.FnRtnEntColValue(ColnEntVar, StrFPrpty(intCnt))
                                ElseIf StrPrmSec = "X" Then
                                    StrFParams(intCnt) = StrFParams(intCnt) & "=" & StrVal1
                                ElseIf StrPrmSec = "V" Then
                                    StrFParams(intCnt) = StrFParams(intCnt) + "=" + DsparamVal.Tables(0).Rows(intCnt)("ParamValue")
                                End If
                            Next


                            ' The connection is closed before the report viewer runs; Finally
                            ' closes it again.
                            objTxn.FuncCloseConnection(strUniqueID)
                            strResult(0) = "-1"
                            strDisplay = New OM_Reports.Report().ViewReport(strUniqueID, StrRptCode, strUserID, StrFParams)
                            dsDep.Tables("TBLCONTROLDEF").Rows(0)("URL") = strDisplay
                            strResult(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsDep, StrErrMsg)
                        Else
                            strResult(0) = "0"
                            StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "V002", "Validation", objTdll.FNReadResource("V002", strLang, "MSG"), "")
                            strResult(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsDep, StrErrMsg)
                        End If
                    Else
                        strResult(0) = "0"
                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "V245", "Validation", objTdll.FNReadResource("V245", strLang, "MSG"), "")
                        strResult(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsDep, StrErrMsg)
                    End If

                Else
                    strResult(0) = "0"
                    StrErrMsg = strResult(1)
                End If
            End If

            strResult(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsDep, StrErrMsg)

            Return strResult
        Catch ex As Exception
            Throw
        Finally
            objTxn.FuncCloseConnection(strUniqueID)
        End Try
    End Function

    ''' <summary>
    ''' Returns the named field of the first row of the first table whose name equals TableName, or
    ''' the text "Null" when that value is blank or whitespace. With no matching table the function
    ''' returns Nothing.
    ''' </summary>
    Public Function FnGetFldValues(Ds As DataSet, TableName As String, FieldName As String) As String
        Try
            Dim Obj As Object
            Dim intCnt As Integer
            For intCnt = 0 To Ds.Tables.Count - 1
                If Ds.Tables(intCnt).TableName = TableName Then
                    Obj = Ds.Tables(intCnt).Rows(0)(FieldName)
                    If Len(Trim(CStr(Obj))) = 0 Then
                        Obj = "Null"
                    End If
                    FnGetFldValues = CStr(Obj)
                    Exit For
                End If
            Next
        Catch ex As Exception
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Loads a pending (U) or draft (G) entry into the screen. U reads the unauthorised record by
    ''' strPKID, takes its operation, group and date, loads header count and key fields, and places
    ''' the grid XML from FnGetTxnDetForEdit in BOXML. G reads the draft by strPKID and copies its
    ''' tagged values. Any status other than "-1" adds V017.
    ''' </summary>
    Private Function FnFetchForHDU(ByVal strXml As String) As String()
        Try
            Dim strResult(2) As String
            Dim TTSeqNo As Integer
            Dim strTotalHdr, strResult_1 As String
            Dim strEditOprID, strEditInsGrpID As String
            strResult_1 = "0"

            dsApproval = New DataSet
            dsDep = New DataSet

            strConn = objBConfg.GetCnStr
            objTxn.FuncCreateConnection(strUniqueID, strConn)
            objXMLMsg.FuncGetXMLString(strXml, ColnEntVar, dsDep, StrErrMsg, XMLSchema)


            Select Case strOperation
                Case "U"
                    If strOperation = "M" Or strOperation = "U" Or strOperation = "V" Then
                        Me.strResult = objDal.Fn_SAM_sSelOprtnPrdID(strUniqueID, dsDep.Tables("INT_tInstLdgrHdr").Rows(0)("OprID"), strMnuId)
                        If Me.strResult(0) = "-1" Then
                            dsDum = objTdll.FnXMLToDS(Me.strResult(1), "")
                        End If
                        If Not (dsDum.Tables.Count = 0) Then
                            If Not (dsDum.Tables(0).Rows.Count = 0) Then
                                dsDep.Tables("INT_tInstLdgrHdr").Rows(0)("PrdID") = dsDum.Tables(0).Rows(0)("PrdID")
                                dsDep.Tables("TBLCONTROL").Rows(0)("AppropReq") = dsDum.Tables(0).Rows(0)("ShowApprop")
                                dsDep.Tables("INT_tInstLdgrHdr").Rows(0)("BrID") = strOprBrID
                                dsDep.Tables("INT_tInstLdgrHdr").Rows(0)("CyID") = strCyID
                            End If
                        Else
                            dsDep.Tables("INT_tInstLdgrHdr").Rows(0)("PrdID") = ""
                            dsDep.Tables("TBLCONTROL").Rows(0)("AppropReq") = ""
                        End If
                    End If
                    ' The product type chosen here picks the BRS, LON or INT variant of every
                    ' lookup below.
                    StrPrdType = objDal.Fn_SAM_sSelPrdType(strUniqueID, dsDep.Tables("INT_tInstLdgrHdr").Rows(0)("PrdID"))
                    If StrPrdType = "BRS" Then
                        strResult = objDal.Func_BRS_sSelUNAuthorisedRec(strUniqueID, strPKID)
                    ElseIf StrPrdType = "LON" Then
                        strResult = objDal.Func_LON_sSelUNAuthorisedRec(strUniqueID, strPKID)
                    Else
                        strResult = objDal.Func_INT_sSelUNAuthorisedRec(strUniqueID, strPKID)
                    End If
                    If strResult(0) = "-1" Then
                        dsApproval = objTdll.FnXMLToDS(strResult(1), "")
                        With dsApproval
                            If .Tables(0).Rows.Count <> 0 Then
                                ' The pending ledger row supplies the group and operation IDs
                                ' shown on the screen.
                                dsDep.Tables(strTName).Rows(0)("InsGrpID") = .Tables(0).Rows(0)("InsGrpID")
                                dsDep.Tables(strTName).Rows(0)("OprID") = .Tables(0).Rows(0)("OprID")
                            End If
                        End With
                        With objApprval
                            strResult = .FnGETUnAuthTXN(strUniqueID, strPKID)
                        End With
                        If strResult(0) = "-1" Then

                            dsApproval = New DataSet
                            dsApproval = objTdll.FnXMLToDS(strResult(1), "")
                            With dsApproval
                                If .Tables(0).Rows.Count <> 0 Then

                                    strOprBrID = strOprBrID
                                    stroprID = .Tables(0).Rows(0)("OprtnID")
                                    intInsGrp = .Tables(0).Rows(0)("InsGrpID")
                                    ' The business date is reparsed with CDate and reformatted as
                                    ' dd-MM-yyyy before the header-count lookup.
                                    strBusnDt = Format(CDate(strBusnDt), "dd-MM-yyyy")
                                    If StrPrdType = "BRS" Then   'BRS-AIP
                                        strResult = objDal.Func_BRS_sSelHdrCntForInsGrpID(strUniqueID, strOprBrID, intInsGrp, strBusnDt)
                                    ElseIf StrPrdType = "LON" Then   'LON-AIP
                                        strResult = objDal.Func_LON_sSelHdrCntForInsGrpID(strUniqueID, strOprBrID, intInsGrp, strBusnDt)
                                    Else
                                        strResult = objDal.Func_INT_sSelHdrCntForInsGrpID(strUniqueID, strOprBrID, intInsGrp, strBusnDt)
                                    End If

                                    ' An empty count leaves TTSeqNo at 0, which is written to
                                    ' HdrCnt below.
                                    If Not (strResult(1) = "") Then TTSeqNo = strResult(1)

                                    Dim dsView As New DataSet
                                    Dim strCurDt As String

                                    strCurDt = .Tables(0).Rows(0)("BusnDt")
                                    If StrPrdType = "BRS" Then 'BRS-AIP
                                        strResult = objDal.Fn_BRS_GetKeyRecs(strUniqueID, stroprID, strOprBrID, intInsGrp, strBusnDt)
                                    ElseIf StrPrdType = "LON" Then 'LON-AIP

                                        strResult = objDal.Fn_LON_GetKeyRecs(strUniqueID, stroprID, strOprBrID, intInsGrp, strBusnDt)
                                    Else
                                        ' The INT lookup uses the pending record's own BusnDt,
                                        ' while BRS and LON use the reformatted business date.
                                        strResult = objDal.FnGetKeyRecs(strUniqueID, stroprID, strOprBrID, intInsGrp, strCurDt)
                                    End If
                                    If strResult(0) = "-1" Then
                                        dsView = objTdll.FnXMLToDS(strResult(1), "")
                                        dsDep.Tables(strTName).Rows(0)("BrID") = dsView.Tables(0).Rows(0)("BrId")
                                        dsDep.Tables(strTName).Rows(0)("PrdID") = dsView.Tables(0).Rows(0)("PrdID")
                                        dsDep.Tables(strTName).Rows(0)("AcctID") = dsView.Tables(0).Rows(0)("AcctID")

                                        dsDep.Tables(strTName).Rows(0)("CyID") = strCyID
                                        ' For menu DEBON the unit figures come from the first row
                                        ' of Fn_Approve_units by column name.
                                        If strMnuId = "DEBON" Then
                                            Dim strAcctid As String
                                            strAcctid = dsView.Tables(0).Rows(0)("AcctID")
                                            Me.strResult = objDal.Fn_Approve_units(strUniqueID, strAcctid)
                                            If Me.strResult(0) = "-1" Then
                                                dsDum = objTdll.FnXMLToDS(Me.strResult(1), "")
                                            End If
                                            dsDep.Tables("TBLCONTROL").Rows(0)("RemainUts") = dsDum.Tables(0).Rows(0)("NoOfUnits")
                                            dsDep.Tables("TBLCONTROL").Rows(0)("FaceVal") = dsDum.Tables(0).Rows(0)("FaceValue")
                                            dsDep.Tables("TBLCONTROL").Rows(0)("SoldUnt") = dsDum.Tables(0).Rows(0)("Unitssold")
                                            dsDep.Tables("TBLCONTROL").Rows(0)("UnitVal") = dsDum.Tables(0).Rows(0)("unitval")
                                        End If
                                        If strScrID = "US2" Then
                                            dsDep.Tables(strTName).Rows(0)("SunRevBrId") = dsView.Tables(0).Rows(0)("SunRevBrId")
                                            dsDep.Tables(strTName).Rows(0)("SunRevBusnsDt") = dsView.Tables(0).Rows(0)("SunRevBusnsDt")
                                            dsDep.Tables(strTName).Rows(0)("SunRevTxnId") = dsView.Tables(0).Rows(0)("SunRevTxnId")
                                        End If
                                        dsDep.Tables("TBLCONTROL").Rows(0)("HdrCnt") = TTSeqNo
                                        ' The two locals passed here are not assigned in this
                                        ' method; under U FnGetTxnDetForEdit does not read them.
                                        strResult_1 = FnGetTxnDetForEdit(strEditOprID, strEditInsGrpID)
                                    End If
                                    If Not (strResult_1 = "0") Then
                                        dsDep.Tables("TBLCONTROL").Rows(0)("BOXML") = strResult_1
                                        strResult(0) = "-1"
                                    Else
                                        strResult(0) = "0"
                                    End If
                                End If
                            End With
                        End If
                    End If
                Case "G"
                    strResult = objDraft.FnGetDraft(strUniqueID, strPKID)
                    ' Draft XML is stored escaped, so entities are undone before tag lookup.
                    strResult(1) = strResult(1).Replace("&lt;", "<")
                    strResult(1) = strResult(1).Replace("&gt;", ">")
                    strResult(1) = strResult(1).Replace("&amp;gt;", ">")
                    strResult(1) = strResult(1).Replace("&amp;lt;", "<")

                    ' Each value is the inner XML of the first element with that tag; BOXML
                    ' therefore keeps its nested markup.
                    dsDep.Tables("TBLCONTROL").Rows(0)("BOXML") = GetTagValue(strResult(1), "BOXML")
                    dsDep.Tables("TBLCONTROL").Rows(0)("HdrCnt") = GetTagValue(strResult(1), "HdrCnt")
                    dsDep.Tables(strTName).Rows(0)("OprID") = GetTagValue(strResult(1), "OprID")
                    dsDep.Tables(strTName).Rows(0)("BrID") = GetTagValue(strResult(1), "BrID")
                    dsDep.Tables(strTName).Rows(0)("DBrID") = GetTagValue(strResult(1), "DBrID")
                    dsDep.Tables(strTName).Rows(0)("PrdID") = GetTagValue(strResult(1), "PrdID")
                    dsDep.Tables(strTName).Rows(0)("AcctID") = GetTagValue(strResult(1), "AcctID")
                    dsDep.Tables(strTName).Rows(0)("DAcctID") = GetTagValue(strResult(1), "DAcctID")
                    dsDep.Tables(strTName).Rows(0)("InsGrpID") = GetTagValue(strResult(1), "InsGrpID")
                    dsDep.Tables(strTName).Rows(0)("CyID") = strCyID
                    ' Keeping the draft ID lets a later draft save update this draft instead of
                    ' inserting another.
                    dsDep.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID") = strPKID
            End Select

            If Not (strResult(0) = "-1") Then
                StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "V017", "Process", objTdll.FNReadResource("V017", strLang, "MSG"), "")
            End If
            dsDep.Tables("TBLCONTROL").Rows(0)("Oprtn") = strOperation
            strResult(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsDep, StrErrMsg)
            Return strResult
        Catch
            ' Closed in Catch and again in Finally.
            objTxn.FuncCloseConnection(strUniqueID)
            Throw
        Finally
            objTxn.FuncCloseConnection(strUniqueID)
        End Try
    End Function
    ''' <summary>
    ''' Loads an existing group (V, M, H) through FnGetTxnDetForEdit. The codes map to messages: "2"
    ''' to V038, "0" to V002 naming the InsGrpID caption, "3" to P019, each with status "0".
    ''' Otherwise the grid XML goes into BOXML with the header count and the status is "-1".
    ''' </summary>
    Private Function FnFetchForEdit(ByVal strxml As String, ByVal oprid As String, ByVal insgrpid As String) As String()
        Try

            Dim strResult(2) As String
            Dim dsDum As New DataSet
            Dim intprevhdrcnt As Integer
            strConn = objBConfg.GetCnStr
            objTxn.FuncCreateConnection(strUniqueID, strConn)
            If strOperation = "M" Or strOperation = "H" Or strOperation = "V" Then
                Dim strGrdInfo As String
                strGrdInfo = FnGetTxnDetForEdit(oprid, insgrpid)
                If strGrdInfo = "2" Then
                    strResult(0) = "0"
                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "V038", "Process", objTdll.FNReadResource("V038", strLang, "MSG"), "")
                ElseIf strGrdInfo = "0" Then
                    strResult(0) = "0"
                    Dim strMsgText As String
                    strMsgText = clsXMLMessage.FnAssgnMsgParam(clsXMLMessage.FnReadCaption(ScrXmlCaption, "INT_tInstLdgrHdr", "InsGrpID"), objTdll.FNReadResource("V002", strLang, "MSG"))
                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "V002", "VALIDATION", strMsgText, "")
                ElseIf strGrdInfo = "3" Then
                    strResult(0) = "0"
                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P019", "Process", objTdll.FNReadResource("P019", strLang, "MSG"), "")

                Else


                    If StrPrdType = "BRS" Then   'BRS-AIP
                        strResult = objDal.Func_BRS_sSelHdrCntForInsGrpID(strUniqueID, strOprBrID, intInsGrp, strBusnDt)
                    ElseIf StrPrdType = "LON" Then   'LON-AIP
                        strResult = objDal.Func_LON_sSelHdrCntForInsGrpID(strUniqueID, strOprBrID, intInsGrp, strBusnDt)
                    Else
                        strResult = objDal.Func_INT_sSelHdrCntForInsGrpID(strUniqueID, strOprBrID, intInsGrp, strBusnDt)
                    End If

                    ' An empty count leaves intprevhdrcnt at 0.
                    If Not (strResult(1) = "") Then intprevhdrcnt = strResult(1)

                    dsDep.Tables("INT_tInstLdgrHdr").Rows(0)("OprID") = stroprID
                    dsDep.Tables("TBLCONTROL").Rows(0)("HdrCnt") = intprevhdrcnt
                    ' The business date is reformatted only after the count lookup has used it.
                    strBusnDt = Format(CDate(strBusnDt), "dd-MM-yyyy")
                    dsDep.Tables("TBLCONTROL").Rows(0)("BOXML") = strGrdInfo
                    If strGrdInfo = "0" Then
                        strResult(0) = "0"
                    Else
                        If strGrdInfo = "2" Then
                            strResult(0) = "-1"
                        Else
                            strResult(0) = "-1"
                        End If

                    End If
                End If
            End If
            dsDep.Tables("TBLCONTROL").Rows(0)("Oprtn") = strOperation
            strResult(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsDep, StrErrMsg)
            Return strResult

        Catch
            objTxn.FuncCloseConnection(strUniqueID)
            Throw
        Finally
            objTxn.FuncCloseConnection(strUniqueID)
        End Try
    End Function
    ''' <summary>
    ''' Builds the one-row HeaderDetail XML passed to every approval call from the current class
    ''' fields. It is rebuilt on each call, so it reflects the latest intInsGrp, for example the
    ''' group allocated by posting. TxnSrc is set to "INTACCTS" here, and the dataset name ends up
    ''' as NewDataSet.
    ''' </summary>
    Private Function FnRtnXMLForApprvl() As String
        Try
            Dim strXML As String
            Dim dRow As DataRow
            Dim Cols As DataColumnCollection
            dsApproval = New DataSet
            Dim strResult(2) As String
            With dsApproval
                .DataSetName = "DETAIL"
                .Tables.Add("Table")
                Cols = .Tables(0).Columns
                .Tables(0).TableName = "HeaderDetail"
            End With
            With Cols
                .Add("ScrID", System.Type.GetType("System.String"))
                .Add("OprtnID", System.Type.GetType("System.String"))
                .Add("SetlmntID", System.Type.GetType("System.String"))
                .Add("BrID", System.Type.GetType("System.String"))
                .Add("UIMapID", System.Type.GetType("System.String"))
                .Add("InsGrpID", System.Type.GetType("System.Int32"))
                .Add("BusnDt", System.Type.GetType("System.String"))
                .Add("TxnSrc", System.Type.GetType("System.String"))
                .Add("CrtdDt", System.Type.GetType("System.String"))
                .Add("CrtdBy", System.Type.GetType("System.String"))
            End With
            dRow = dsApproval.Tables(0).NewRow
            dsApproval.Tables(0).Rows.Add(dRow)
            ' This overwrites the DETAIL name set above, so the XML is produced under NewDataSet.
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
            strXML = objTdll.FnDSToXML(dsApproval)
            Return strXML
        Catch ex As Exception
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Returns the inner XML of the first element named TagName, or "" if there is none. Malformed
    ''' input throws from LoadXml. Setting XmlResolver to Nothing keeps LoadXml from resolving any
    ''' external resources the text refers to.
    ''' </summary>
    Private Function GetTagValue(ByVal Str As String, ByVal TagName As String) As String
        Try
            Dim m_XmlDoc As System.Xml.XmlDocument
            Dim m_XmlNodeList As System.Xml.XmlNodeList
            m_XmlDoc = New System.Xml.XmlDocument
            m_XmlDoc.XmlResolver = Nothing
            m_XmlDoc.LoadXml(Str)
            m_XmlNodeList = m_XmlDoc.GetElementsByTagName(TagName)
            If (m_XmlNodeList.Count > 0) Then
                ' InnerXml keeps child markup, so a tag holding nested elements returns them as
                ' XML text.
                GetTagValue = m_XmlNodeList(0).InnerXml
            Else
                GetTagValue = ""
            End If
        Catch
            Throw
        End Try
    End Function

    Private Function FnBusnRuleValdn()
        Try
        Catch
            Throw
        End Try
    End Function

End Class

End Namespace
