' Builds the appropriation and business-object data for a loan operation held in the shared dsLon
' dataset. Its TBLCONTROL row carries the pending and actual appropriation XML, the
' business-object XML and grid counters, and row 0 of LON_tInstLdgrHdr names the branch, product,
' account and operation. FnFetchAppropDet prunes the business-object XML, looks up the operation
' type, then merges fetched overdue amounts into the existing appropriation XML or replaces it,
' writing results back into TBLCONTROL. For closure operations it calls FnBOforXsIntRev, which
' shapes an empty ITEMDET table through FnInitBODS and fills it through FnFrameBO; the framed rows
' are then appended to the business-object XML. FnInitBODS reads stroprID, which FnFetchAppropDet
' sets before that call.
Imports System.Globalization
Imports System.Configuration
Imports WELNONOFRW.FRW
Imports TTDataAccess.FRW
Imports WELNONO.Contracts.V1.FAS
Imports WELNONO.Contracts.V1.SAM
Namespace OM_Loans
Partial Public Class OM_HOOpeningEntry
    Dim dsOprtn As New DataSet
    Dim dsPrd As New DataSet
    Dim dsDetl As New DataSet
    Dim dt As New DataTable
    Dim DsOprDet As New DataSet
    Dim intl As Integer
    Dim strIRXml As String
    ''' <summary>
    ''' Indian English culture, created with the second argument true so user overrides of the
    ''' regional settings are honoured.
    ''' </summary>
    Dim cul As New CultureInfo("hi-IN", True)
    ''' <summary>
    ''' A VB array bound of 2 gives three elements, indices 0 to 2.
    ''' </summary>
    Dim StrRtn(2) As String
    Dim dsGLHd As DataSet
    Dim dsDum As DataSet
    ''' <summary>
    ''' Shared working dataset: FnFetchAppropDet expects TBLCONTROL and LON_tInstLdgrHdr to be
    ''' loaded with a row 0 each, and stores its results back into TBLCONTROL row 0.
    ''' </summary>
    Dim dsLon As DataSet
    Dim dsApproval As DataSet
    Dim dsHdrUnqDet As DataSet
    Dim dsResult As DataSet
    Dim dsHdrDet As DataSet
    Dim ColnEntVar() As Collection
    Dim strOperation As String
    Dim colParam As Collection
    Dim colParamName As Collection
    Dim strMnuId As String
    Dim strPKID As String
    Dim strScrMnVal As String
    Dim strScrKeyVal As String
    Dim strOprBrID As String
    Dim strAcctID As String
    Dim intInsGrp As Integer
    ''' <summary>
    ''' Snapshot of TBLCONTROL HdrCnt taken before closure charges are framed; when charge rows come
    ''' back, the stored count is set to this snapshot minus one.
    ''' </summary>
    Dim IntHdrCnt As Integer
    Dim strScrChangXML As String
    Dim strMode As String
    Dim strCrtdBy As String
    Dim strCrtdDt As String
    Dim strBusnDt As String
    Dim strVchEntry As String
    Dim strIDHFetch As String
    Dim inti As Integer
    Dim intj As Integer
    Dim strCyID As String
    Dim strVchNo As String
    Dim strVchType As String
    Dim strTxnID As String
    Dim strFASTxnID As String
    Dim strFASID() As String
    ''' <summary>
    ''' Business-object XML taken from TBLCONTROL BOXML, pruned and possibly extended with closure
    ''' charge rows before it is stored back.
    ''' </summary>
    Dim strBsnsXML As String
    Dim strGLHeadXML As String
    ''' <summary>
    ''' Operation ID from the loan header, set by FnFetchAppropDet and read by FnInitBODS, so
    ''' FnInitBODS gives correct columns only after that assignment.
    ''' </summary>
    Dim stroprID As String
    Dim strPrdID As String
    Dim strAcctNo As String
    Dim strsetlmntID As String
    Dim strHdrPK As String
    Dim strJVNo As String

    Private XMLSchema As String
    Private _ScrXmlCaption As String
    Dim StrErrMsg As String
    Dim strResult() As String
    Dim strUserID As String
    Dim strLogDt As String
    Dim strUniqueID As String
    Dim strConn As String
    Dim strLinkID As String
    ''' <summary>
    ''' Screen code that changes behaviour: LS25 and LS12 pass the header value date as the second
    ''' date when fetching overdue amounts, and LS85 also frames charges.
    ''' </summary>
    Dim strScrID As String
    Dim strMsgID As String
    Dim strLang As String
    Dim strLogDate As String
    Dim strTxnFlg As String
    Dim strSendToEdit As String
    Dim strAppTag As String
    Dim strDelXml As String
    Dim strPendingApp As String
    ''' <summary>
    ''' Appropriation XML with an Apprptn root; FnFetchAppropDet either appends rows inside that
    ''' root or replaces the whole string.
    ''' </summary>
    Dim strActualApp As String
    Dim strMsgs As String
    Dim StrtblNm As String
    Dim StrFldNm As String
    Dim StrMsgParam As String
    Dim strerrmsg1 As String
    Dim Strapprove As String
    Dim StrReject As String
    ''' <summary>
    ''' Operation type looked up from the operation ID and compared upper-cased with CLOSURE, so any
    ''' letter case selects the closure path.
    ''' </summary>
    Dim OprtnType As String
    Dim StrRptCode As Object
    Dim objReports As New WELNONO.DAL_Reports.DAL_ViewReport
    Dim HeaderCol() As Collection
    Dim strParentMnuId As String
    Dim StrPrntBrID As String
    Dim StrPrntPrdId As String
    Dim StrPrntAcctID As String
    Dim strPrntScrMVal As String
    Dim objViewReport As New WELNONO.OM_Reports.Report
    Dim strNCDomainName As String = ""
    Dim strNCUserName As String = ""
    Dim strNCPassword As String = ""
    Dim objparam As New clsintparam
    Dim objDalTxn As New WELNONO.DAL_Loans.DAL_LONInstLdgr
    Dim objXMLMsg As New WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage
    Dim objTdll As New WELNONOFRW.FRW.TTDeveloper.StrManip
    Dim objBnkSysGen As New WELNONO.WELNONOGEN.clsWELNONOGEN
    Dim objBnkSys As New WELNONO.DAL_WELNONO.clsWELNONO
    Dim objDraft As New WELNONOFRW.FRW.TTDraft.DAL_Draft
    Dim objVchEntry As New WELNONO.FAS.clsDAL_VoucherEntry
    Dim objBsnscmp As New clsBusnsOprtnComp
    Dim objseq As New WELNONOFRW.FRW.TTSeqCreator.DAComCon_SeqCreator
    Dim objTxn As New TTDataAccess.FRW.TTDataAccess.DAComCon
    Dim objBL As New WELNONO.BL_Loans.BL_HOOpeningEntry
    Dim objBLCom As New clsBLBusnValidation
    Dim objBConfg As New WELNONOFRW.FRW.CBS_Config.CBS_Config
    Dim ObjIntCalc As New clsIRC_IntRoutine
    Dim objDmdChrg As New clsDmdChrgCalc
    Dim objApprval As New WELNONOFRW.FRW.TTUnAuthorized.TTUnAuthorized
    Dim ObjILP As New clsInstLdgrPosting
    Dim ObjSchld As New WELNONO.DAL_Loans.LnRephasement
    Dim ObjApprptn As New WELNONO.DALAppropriation.clsDALAppropriation
    Dim ObjBRVal As New WELNONO.BRValidation.ClsBRValidation
    Dim ObjDalBusnValdn As New clsDALBusnValidation
    Dim objEncodr As New WELNONOFRW.FRW.TTDeveloper.Encoder
    Dim ObjRepay As New WELNONO.DALCommon.ClsDAL_RepayCalc
    Dim ObjChrgCal As New clsDmdChrgCalc
    Dim objCS As ConfigurationSettings
    Dim ObjIMP As New WELNONO.SAM.ClsSecurity
    Private _ParentMnuId As String
    Private _ParentScrId As String
    Private _ParentXML As String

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

    Public Property ScrXmlCaption() As String
        Get
            Return _ScrXmlCaption
        End Get
        Set(ByVal value As String)
            _ScrXmlCaption = value
        End Set
    End Property

    ''' <summary>
    ''' Exposes the XMLSchema field under a different name; no other logic is attached.
    ''' </summary>
    Public Property ScrXmlSchema() As String
        Get
            Return XMLSchema
        End Get
        Set(ByVal value As String)
            XMLSchema = value
        End Set
    End Property

    ''' <summary>
    ''' Returns "-1" on every path except one: when the overdue-amount result has a single column,
    ''' its first cell is returned and both appropriation fields are cleared.
    ''' </summary>
    Private Function FnFetchAppropDet() As String
        Try
            Dim dsLoanOD As New DataSet
            Dim dvLoanOD As DataView
            Dim dsAppropClquity As New DataSet
            Dim Intcnt1 As Integer
            Dim strRtnVal() As String
            ReDim strRtnVal(2)
            Dim FmlyGrpDs As New DataSet
            ' TBLCONTROL row 0 must exist. The values are copied into fields so the branches below
            ' can rewrite them before storing them back.
            strPendingApp = dsLon.Tables("TBLCONTROL").Rows(0)("PendingApp")
            strActualApp = dsLon.Tables("TBLCONTROL").Rows(0)("ActualApp")
            'Bussiness Object Delete for Interest Reversal in Closure
            strBsnsXML = dsLon.Tables("TBLCONTROL").Rows(0)("BOXML")
            ' Pruning step. A row is dropped when it has the header's branch, a different account
            ' and Purpose "Auto", and it is either the last row or followed by a row with a
            ' different AcctID.
            If strBsnsXML <> "" Then
                FmlyGrpDs = objTdll.FnXMLToDS(strBsnsXML, "")
                intj = FmlyGrpDs.Tables(0).Rows.Count - 1
                ' VB evaluates the For limit once, so shrinking intj does not shorten the loop;
                ' the guard on the next line stops it once removals have passed the real end.
                For Intcnt1 = 0 To intj
                    If Intcnt1 > intj Then Exit For
                    ' Trace with other-account rows A, A, B: row 0 is kept because row 1 is also
                    ' A; row 1 is removed because row 2 is B; B then shifts to index 1, which is
                    ' now intj, and is removed by the ElseIf. Only the first A survives.
                    If FmlyGrpDs.Tables(0).Rows(Intcnt1)("BrID") = dsLon.Tables("LON_tInstLdgrHdr").Rows(0)("BrID") And _
                    FmlyGrpDs.Tables(0).Rows(Intcnt1)("AcctID") <> dsLon.Tables("LON_tInstLdgrHdr").Rows(0)("AcctID") And _
                    FmlyGrpDs.Tables(0).Rows(Intcnt1)("Purpose") = "Auto" And Intcnt1 < intj Then
                        If FmlyGrpDs.Tables(0).Rows(Intcnt1)("AcctID") <> FmlyGrpDs.Tables(0).Rows(Intcnt1 + 1)("AcctID") Then
                            FmlyGrpDs.Tables(0).Rows.Remove(FmlyGrpDs.Tables(0).Rows(Intcnt1))
                            ' Stepping back by one makes the loop re-examine the row that shifted
                            ' into this index, and intj follows the shorter table.
                            Intcnt1 = Intcnt1 - 1
                            intj = intj - 1
                        End If
                    ElseIf FmlyGrpDs.Tables(0).Rows(Intcnt1)("BrID") = dsLon.Tables("LON_tInstLdgrHdr").Rows(0)("BrID") And _
                    FmlyGrpDs.Tables(0).Rows(Intcnt1)("AcctID") <> dsLon.Tables("LON_tInstLdgrHdr").Rows(0)("AcctID") And _
                    FmlyGrpDs.Tables(0).Rows(Intcnt1)("Purpose") = "Auto" And Intcnt1 = intj Then
                        ' The last row needs no look-ahead, so it is removed on the match alone.
                        FmlyGrpDs.Tables(0).Rows.Remove(FmlyGrpDs.Tables(0).Rows(Intcnt1))
                    End If
                Next
                ' An emptied table becomes an empty string rather than an XML document with no
                ' rows.
                If FmlyGrpDs.Tables(0).Rows.Count = 0 Then
                    strBsnsXML = ""
                Else
                    strBsnsXML = objTdll.FnXMLInAttrFrmt(FmlyGrpDs)
                End If
            End If
            ' Stored back whenever execution reaches here, even when BOXML was empty and nothing
            ' changed.
            dsLon.Tables("TBLCONTROL").Rows(0)("BOXML") = strBsnsXML
            'Bussiness Object Delete for Interest Reversal in Closure
            stroprID = dsLon.Tables("LON_tInstLdgrHdr").Rows(0)("OprID")
            ' Element 1 of the returned array holds the XML; its first row must supply OprtnType
            ' and PrdID.
            strRtnVal = objDalTxn.FnSelOprtnType(strUniqueID, stroprID)
            dsOprtn = objTdll.FnXMLToDS(strRtnVal(1), "")
            OprtnType = dsOprtn.Tables(0).Rows(0)("OprtnType")
            strPrdID = dsOprtn.Tables(0).Rows(0)("PrdID")
            ' An existing appropriation means overdue amounts are fetched only if this account is
            ' not yet in it.
            If strActualApp <> "" Then
                dsAppropClquity = objTdll.FnXMLToDS(strActualApp, "")
                dvLoanOD = New DataView(dsAppropClquity.Tables(0))
                ' The filter is set on the table's DefaultView, not on dvLoanOD itself, and the
                ' header values are quoted straight into the expression.
                dvLoanOD.Table.DefaultView.RowFilter = "AcctID='" & dsLon.Tables("LON_tInstLdgrHdr").Rows(0)("AcctID") & "' and PrdID='" & dsLon.Tables("LON_tInstLdgrHdr").Rows(0)("PrdID") & "' and BrID='" & dsLon.Tables("LON_tInstLdgrHdr").Rows(0)("BrID") & "'"
                If dvLoanOD.Table.DefaultView.Count = 0 Then
                    ' LS25 and LS12 use the header value date as the second date. Other screens
                    ' pass the business date twice.
                    If strScrID = "LS25" Or strScrID = "LS12" Then
                        dsLoanOD = objTdll.FnXMLToDS(ObjApprptn.FnGetODAmt(strUniqueID, _
                                                         dsLon.Tables("LON_tInstLdgrHdr").Rows(0)("AcctID"), _
                                                         dsLon.Tables("LON_tInstLdgrHdr").Rows(0)("PrdID"), _
                                                         dsLon.Tables("LON_tInstLdgrHdr").Rows(0)("BrID"), _
                                                         dsLon.Tables("LON_tInstLdgrHdr").Rows(0)("OprID"), _
                                                         strBusnDt, _
                                                          dsLon.Tables("LON_tInstLdgrHdr").Rows(0)("ValueDt"), OprtnType), "")
                    Else
                        dsLoanOD = objTdll.FnXMLToDS(ObjApprptn.FnGetODAmt(strUniqueID, _
                                                        dsLon.Tables("LON_tInstLdgrHdr").Rows(0)("AcctID"), _
                                                        dsLon.Tables("LON_tInstLdgrHdr").Rows(0)("PrdID"), _
                                                        dsLon.Tables("LON_tInstLdgrHdr").Rows(0)("BrID"), _
                                                        dsLon.Tables("LON_tInstLdgrHdr").Rows(0)("OprID"), _
                                                        strBusnDt, _
                                                         strBusnDt, OprtnType), "")
                    End If
                    ' LS85 frames charges into the fetched dataset with the "BCSH" code before it
                    ' is serialised.
                    If strScrID = "LS85" Then
                        Call Fn_SAM_sFrameChrgs_chl(strUniqueID, dsLon, "BCSH", dsLoanOD)
                    End If

                    If strActualApp = "" Then
                        strActualApp = strActualApp & objTdll.FnXMLInAttrFrmt(dsLoanOD)
                    Else
                        Dim strActVal As String
                        ' Merge by string surgery. Existing "<Apprptn><R1/></Apprptn>" and new
                        ' "<Apprptn><R2/></Apprptn>" give strActVal "<R2/></Apprptn>", and the
                        ' replace yields "<Apprptn><R1/><R2/></Apprptn>". This relies on the root
                        ' being Apprptn with a single closing tag.
                        strActVal = objTdll.FnXMLInAttrFrmt(dsLoanOD).Replace("<Apprptn>", "")
                        strActualApp = strActualApp.Replace("</Apprptn>", strActVal)
                    End If

                    ' Closure operations also turn the appropriation into business-object rows.
                    If UCase(OprtnType) = "CLOSURE" Then

                        ''Bussiness Logic Deleting
                        IntHdrCnt = dsLon.Tables("TBLCONTROL").Rows(0)("HdrCnt")
                        Dim strChrgXML As String
                        ' strActualApp is passed ByRef and comes back re-serialised from the
                        ' dataset that FnFrameBO worked on.
                        strChrgXML = FnBOforXsIntRev(strUniqueID, dsLon, strActualApp)
                        If strChrgXML <> "" Then
                            If strBsnsXML <> "" Then
                                ' GetTagValue strips the NewDataSet wrapper, so both row sets sit
                                ' inside one NewDataSet root after the concatenation below.
                                strBsnsXML = WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage.GetTagValue(strBsnsXML, "NewDataSet")
                            End If
                            strBsnsXML = "<NewDataSet>" & strBsnsXML & WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage.GetTagValue(strChrgXML, "NewDataSet") & "</NewDataSet>"
                            dsLon.Tables("TBLCONTROL").Rows(0)("BOXML") = strBsnsXML
                            ' Header count goes down by one and the grid row count up by one
                            ' whenever charge rows were added.
                            dsLon.Tables("TBLCONTROL").Rows(0)("HdrCnt") = IntHdrCnt - 1
                            dsLon.Tables("TBLCONTROL").Rows(0)("GetGridRowsCnt") = dsLon.Tables("TBLCONTROL").Rows(0)("GetGridRowsCnt") + 1
                        End If


                    End If

                    dsLon.Tables("TBLCONTROL").Rows(0)("PendingApp") = strPendingApp
                    dsLon.Tables("TBLCONTROL").Rows(0)("ActualApp") = strActualApp
                    ' TBLCONTROL now holds the merged appropriation; "-1" tells the caller no
                    ' single-value result was produced.
                    Return "-1"
                Else
                    ' The account already has appropriation rows, so nothing is fetched and the
                    ' Pending/ActualApp columns stay as they were.
                    Return "-1"
                End If
            End If
            ' No existing appropriation: the fetched result replaces it entirely, using the same
            ' date rule.
            If strScrID = "LS25" Or strScrID = "LS12" Then
                dsLoanOD = objTdll.FnXMLToDS(ObjApprptn.FnGetODAmt(strUniqueID, _
                                                         dsLon.Tables("LON_tInstLdgrHdr").Rows(0)("AcctID"), _
                                                         dsLon.Tables("LON_tInstLdgrHdr").Rows(0)("PrdID"), _
                                                         dsLon.Tables("LON_tInstLdgrHdr").Rows(0)("BrID"), _
                                                         dsLon.Tables("LON_tInstLdgrHdr").Rows(0)("OprID"), _
                                                         strBusnDt, _
                                                          dsLon.Tables("LON_tInstLdgrHdr").Rows(0)("ValueDt"), OprtnType), "")
            Else


                dsLoanOD = objTdll.FnXMLToDS(ObjApprptn.FnGetODAmt(strUniqueID, _
                                                        dsLon.Tables("LON_tInstLdgrHdr").Rows(0)("AcctID"), _
                                                        dsLon.Tables("LON_tInstLdgrHdr").Rows(0)("PrdID"), _
                                                        dsLon.Tables("LON_tInstLdgrHdr").Rows(0)("BrID"), _
                                                        dsLon.Tables("LON_tInstLdgrHdr").Rows(0)("OprID"), _
                                                        strBusnDt, _
                                                         strBusnDt, OprtnType), "")
            End If
            If dsLoanOD.Tables.Count <> 0 Then
                If dsLoanOD.Tables(0).Rows.Count <> 0 Then
                    ' A multi-column result is treated as appropriation rows; a single-column
                    ' result is taken as one returned value.
                    If dsLoanOD.Tables(0).Columns.Count <> 1 Then
                        If strScrID = "LS85" Then
                            'batching group
                            Call Fn_SAM_sFrameChrgs_chl(strUniqueID, dsLon, "BCSH", dsLoanOD)
                        End If

                        ' Replaces, rather than appends to, the appropriation XML.
                        strActualApp = objTdll.FnXMLInAttrFrmt(dsLoanOD)
                        ''Bussiness Logic Deleting
                        If UCase(OprtnType) = "CLOSURE" Then
                            IntHdrCnt = dsLon.Tables("TBLCONTROL").Rows(0)("HdrCnt")
                            Dim strChrgXML As String
                            strChrgXML = FnBOforXsIntRev(strUniqueID, dsLon, strActualApp)
                            If strChrgXML <> "" Then
                                If strBsnsXML <> "" Then
                                    strBsnsXML = WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage.GetTagValue(strBsnsXML, "NewDataSet")
                                End If
                                strBsnsXML = "<NewDataSet>" & strBsnsXML & WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage.GetTagValue(strChrgXML, "NewDataSet") & "</NewDataSet>"
                                dsLon.Tables("TBLCONTROL").Rows(0)("BOXML") = strBsnsXML
                                dsLon.Tables("TBLCONTROL").Rows(0)("HdrCnt") = IntHdrCnt - 1
                                dsLon.Tables("TBLCONTROL").Rows(0)("GetGridRowsCnt") = dsLon.Tables("TBLCONTROL").Rows(0)("GetGridRowsCnt") + 1
                            End If


                            'Bussiness Logic Deleting
                        End If
                        dsLon.Tables("TBLCONTROL").Rows(0)("PendingApp") = strPendingApp
                        dsLon.Tables("TBLCONTROL").Rows(0)("ActualApp") = strActualApp
                        Return "-1"

                    Else
                        ' Both appropriation columns are cleared and the single value goes to the
                        ' caller in place of "-1".
                        dsLon.Tables("TBLCONTROL").Rows(0)("PendingApp") = ""
                        dsLon.Tables("TBLCONTROL").Rows(0)("ActualApp") = ""
                        Return dsLoanOD.Tables(0).Rows(0).Item(0)
                    End If
                Else
                    ' Empty result: the stored values are rewritten unchanged.
                    dsLon.Tables("TBLCONTROL").Rows(0)("PendingApp") = strPendingApp
                    dsLon.Tables("TBLCONTROL").Rows(0)("ActualApp") = strActualApp
                    Return "-1"
                End If

            Else
                dsLon.Tables("TBLCONTROL").Rows(0)("PendingApp") = strPendingApp
                dsLon.Tables("TBLCONTROL").Rows(0)("ActualApp") = strActualApp
                Return "-1"
            End If


        Catch
            ' A bare Throw rethrows the original exception with its stack trace.
            Throw
        End Try
    End Function
    ''<summary>
    ''Forming Charges Based on the Charges Configuration
    ''</summary>
    ''<remarks></remarks>
    Private Function FnBOforXsIntRev(ByVal strUnqID As String, ByVal DsOM As DataSet, ByRef AppropXml As String) As String
        Try
            Dim dsSIChrg As New DataSet
            Dim dsCharge As DataSet
            Dim dsGLID As New DataSet
            dsCharge = New DataSet
            Dim strRet As String = ""
            dsSIChrg = objTdll.FnXMLToDS(AppropXml, "")
            If dsSIChrg.Tables.Count <> 0 Then
                ' FnInitBODS replaces dsCharge through ByRef; without that, dsCharge would keep no
                ' tables and FnFrameBO would get the empty starting dataset.
                If dsSIChrg.Tables(0).Rows.Count <> 0 Then
                    'InitBO
                    FnInitBODS(dsCharge)
                    'Framing Business Object
                    Call FnFrameBO(strUnqID, dsCharge, dsSIChrg, DsOM)
                    ' Serialises the appropriation dataset after FnFrameBO has used it, so any
                    ' changes it made reach the caller's XML.
                    AppropXml = objTdll.FnDSToXML(dsSIChrg)
                End If
            End If
            ' dsCharge starts with no tables, so skipping the block above leads straight to the
            ' empty-string result.
            If dsCharge.Tables.Count <> 0 Then
                If dsCharge.Tables(0).Rows.Count <> 0 Then
                    strRet = objTdll.FnXMLInAttrFrmt(dsCharge)
                End If
            End If
            Return strRet
        Catch
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Builds an empty ITEMDET table: four key columns, one string column per GL head of the
    ''' current operation, then a fixed tail of transaction, GL, voucher and status columns.
    ''' </summary>
    Private Function FnInitBODS(ByRef dsCharge As DataSet)
        Dim dcColums As DataColumnCollection
        Dim strRtnVal() As String
        Dim inti As Integer
        Try
            ' DsOprDet is reset first, so when the options lookup fails it stays an empty DataSet
            ' rather than keeping an earlier operation's heads.
            DsOprDet = New DataSet
            ReDim strRtnVal(2)
            dsCharge = New DataSet
            'Initiating the BO
            dsCharge.Tables.Add("ITEMDET")
            dcColums = dsCharge.Tables(0).Columns
            ' Uses the stroprID and strUniqueID fields rather than parameters, so both must be set
            ' before the call.
            strRtnVal = objDalTxn.Func_sSelOprsOptions(strUniqueID, stroprID)
            ' A "0" status leaves ITEMDET in place with no columns at all.
            If strRtnVal(0) <> "0" Then
                DsOprDet = objTdll.FnXMLToDS(strRtnVal(1), "")
                With dcColums
                    .Add("HeadName", Type.GetType("System.String"))
                    .Add("BrID", Type.GetType("System.String"))
                    .Add("PrdID", Type.GetType("System.String"))
                    .Add("AcctID", Type.GetType("System.String"))
                    ' Each GLHeadName becomes a column name; a name repeated, or equal to a fixed
                    ' column, makes Add throw DuplicateNameException.
                    For inti = 0 To DsOprDet.Tables(0).Rows.Count - 1
                        .Add(DsOprDet.Tables(0).Rows(inti)("GLHeadName"), Type.GetType("System.String"))
                    Next
                    .Add("TxnAmount", Type.GetType("System.String"))
                    .Add("AOprtnID", Type.GetType("System.String"))
                    .Add("TxnBranch", Type.GetType("System.String"))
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
                    .Add("HdrUnqID", Type.GetType("System.String"))
                    .Add("InsGrpSlNo", Type.GetType("System.String"))
                    .Add("IsIDH", Type.GetType("System.String"))
                    .Add("GrdRecStatus", Type.GetType("System.String"))
                    ' TokenNo and InsGrpID are Int32 and RepayAmt is Decimal; every other column
                    ' is a string.
                    .Add("TokenNo", Type.GetType("System.Int32"))
                    .Add("TmpVch", Type.GetType("System.String"))
                    .Add("Purpose", Type.GetType("System.String"))
                    .Add("ChargeID", Type.GetType("System.String"))
                    .Add("CyID", Type.GetType("System.String"))
                    .Add("TxnID", Type.GetType("System.String"))
                    .Add("FASTxnID", Type.GetType("System.String"))
                    .Add("BRSID", Type.GetType("System.String"))
                    .Add("OprID", Type.GetType("System.String"))
                    .Add("AcctName", Type.GetType("System.String"))
                    .Add("DTXTAOprtnID", Type.GetType("System.String"))
                    .Add("DLTXTTrnProduct", Type.GetType("System.String"))
                    .Add("DLTXTTrnACNo", Type.GetType("System.String"))
                    .Add("DLTXTTrnBranchName", Type.GetType("System.String"))
                    .Add("ExpiryDt", Type.GetType("System.String"))
                    .Add("RepayAmt", Type.GetType("System.Decimal"))
                    .Add("BusnDt", Type.GetType("System.String"))
                    .Add("InsGrpID", Type.GetType("System.Int32"))
                End With
            End If
        Catch
            Throw
        End Try
    End Function
End Class
End Namespace
