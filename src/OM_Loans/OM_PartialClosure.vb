' Builds the appropriation and business-operation data for a loan operation and keeps it in the
' control row of the loan dataset. That row is table TBLCONTROL, row 0 of dsLon, and it holds
' BOXML, PendingApp, ActualApp, HdrCnt and GetGridRowsCnt. FnFetchAppropDet first removes auto
' rows for other accounts from BOXML. It then looks up the operation type and product, and fetches
' amounts for the header account unless ActualApp already lists that account. For closure
' operations it appends reversal entries built by FnBOforXsIntRev. That function uses FnInitBODS
' to shape an ITEMDET table, and part of that table's columns come from the operation's GL head
' options. These steps share class fields (dsLon, stroprID, strBsnsXML, strActualApp, DsOprDet),
' so FnFetchAppropDet must set stroprID before FnInitBODS reads it.
Imports System.Configuration
Imports WELNONO.OM_Reports
Imports WELNONO.CommonReports
Imports WELNONO.DAL_Reports
Imports WELNONO.FAS
Imports WELNONOFRW.FRW.TTXMLMessage

Namespace OM_Loans
Partial Public Class OM_PartialClosure
    ''' <summary>
    ''' Each name gets its own New DataSet. dsOprtn receives the operation lookup in
    ''' FnFetchAppropDet, and only table 0, row 0 is read from it.
    ''' </summary>
    Dim dsOprtn, dsPrd, dsDetl As New DataSet
    Dim dt As New DataTable
    ''' <summary>
    ''' Replaced on every FnInitBODS call. Its rows' GLHeadName values become column names of the
    ''' ITEMDET table.
    ''' </summary>
    Dim DsOprDet As New DataSet
    Dim intl As Int32
    Dim strIRXml As String
    Dim cul As New System.Globalization.CultureInfo("hi-IN", True)
    '------- TRACK VARIABLES -------------
    Dim strMnuId, strPKID As String
    Dim strScrMnVal As String
    Dim strScrKeyVal As String
    Dim strOprBrID, strAcctID As String
    Dim intInsGrp As Integer
    ''' <summary>
    ''' Copy of TBLCONTROL HdrCnt, taken just before closure reversal rows are appended. The stored
    ''' value is then written back one lower.
    ''' </summary>
    Dim IntHdrCnt As Integer
    Dim strScrChangXML As String
    Dim strMode As String
    Dim strCrtdBy, strCrtdDt, strBusnDt As String
    '------- TRACK VARIABLES -------------
    '--------- Declaring the form variables ---------
    Dim strVchEntry, strIDHFetch As String
    Dim inti, intj As Integer
    Dim strCyID, strVchNo, strVchType, strTxnID, strFASTxnID As String
    Dim strFASID() As String
    ''' <summary>
    ''' Working copy of TBLCONTROL BOXML. FnFetchAppropDet writes it back after pruning auto rows
    ''' and again after appending reversal rows.
    ''' </summary>
    Dim strBsnsXML, strGLHeadXML As String
    '--------- ------------------------------ ---------
    Dim stroprID As String
    Dim strPrdID As String
    Dim strAcctNo As String
    Dim strsetlmntID As String
    Dim strHdrPK As String
    Dim strJVNo As String
    Dim XMLSchema As String
    Private _ScrXmlCaption As String
    Dim StrErrMsg As String
    Dim strResult() As String
    'SAM variable Declaration---------------
    Dim strUserID, strLogDt, strUniqueID As String
    Dim strConn, strLinkID As String
    Dim strScrID As String
    Dim strMsgID As String
    Dim strLang As String
    Dim strLogDate As String
    Dim strTxnFlg, strSendToEdit, strAppTag As String
    Dim strDelXml As String
    ''' <summary>
    ''' Snapshots of TBLCONTROL PendingApp and ActualApp taken at the start of FnFetchAppropDet.
    ''' They are written back on every return path except the one-column result, which clears both.
    ''' </summary>
    Dim strPendingApp, strActualApp As String
    Dim strMsgs As String
    Dim StrtblNm, StrFldNm, StrMsgParam As String
    Dim strerrmsg1 As String

    Dim Strapprove As String
    Dim StrReject As String
    ''' <summary>
    ''' Compared after UCase, so any letter case of "closure" starts the charge-reversal step.
    ''' </summary>
    Dim OprtnType As String
    Dim StrRtn(2) As String
    Private dsGLHd As DataSet
    Private dsDum As DataSet
    ''' <summary>
    ''' Read and written by FnFetchAppropDet. It must hold LON_tInstLdgrHdr and TBLCONTROL with at
    ''' least one row each, because only Rows(0) is ever indexed.
    ''' </summary>
    Private dsLon As DataSet
    Private dsApproval As DataSet
    Private dsHdrUnqDet As DataSet
    Private dsResult As DataSet
    Private dsHdrDet As DataSet
    Private ColnEntVar() As Collection
    Private strOperation As String
    Private colParam As Collection
    Private colParamName As Collection
    Private objVchEntry As New clsDAL_VoucherEntry
    Dim objReports As New DAL_ViewReport

#Region "Declaration"

    Dim HeaderCol() As Collection
    'Report parameter Posting
    Dim strParentMnuId, StrPrntBrID, StrPrntPrdId, StrPrntAcctID As String
    Dim strPrntScrMVal As String

    'NCR
    Dim objViewReport As New WELNONO.OM_Reports.Report
    Private strNCDomainName As String = ""
    Private strNCUserName As String = ""
    Private strNCPassword As String = ""

    Dim objparam As New clsintparam
    Dim objDalTxn As New DAL_Loans.DAL_PartialClosure
    Dim objXMLMsg As New WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage
    Dim objTdll As New WELNONOFRW.FRW.TTDeveloper.StrManip
    Dim objBnkSysGen As New WELNONO.WELNONOGEN.clsWELNONOGEN
    Dim objBnkSys As New WELNONO.DAL_WELNONO.clsWELNONO
    Dim objDraft As New WELNONOFRW.FRW.TTDraft.DAL_Draft
    Dim objBsnscmp As New clsBusnsOprtnComp
    Dim objseq As New WELNONOFRW.FRW.TTSeqCreator.DAComCon_SeqCreator
    Dim objTxn As New TTDataAccess.FRW.TTDataAccess.DAComCon
    Dim objBL As New BL_Loans.BL_PartialClosure
    Dim objBLCom As New clsBLBusnValidation
    Dim objBConfg As New WELNONOFRW.FRW.CBS_Config.CBS_Config
    Dim ObjIntCalc As New clsIRC_IntRoutine
    Dim objDmdChrg As New clsDmdChrgCalc
    Dim objApprval As New WELNONOFRW.FRW.TTUnAuthorized.TTUnAuthorized
    Dim ObjILP As New clsInstLdgrPosting
    Dim ObjSchld As New DAL_Loans.LnRephasement
    Dim ObjApprptn As New WELNONO.DALAppropriation.clsDALAppropriation
    Dim ObjBRVal As New WELNONO.BRValidation.ClsBRValidation
    Dim ObjDalBusnValdn As New clsDALBusnValidation
    Dim objEncodr As New WELNONOFRW.FRW.TTDeveloper.Encoder
    Dim ObjRepay As New WELNONO.DALCommon.ClsDAL_RepayCalc
    Dim ObjChrgCal As New clsDmdChrgCalc
    Dim objCS As ConfigurationSettings
    Dim ObjIMP As New WELNONO.SAM.ClsSecurity
#End Region

#Region "Property"
    Private _ParentScrId As String
    Public Property ParentScrId() As String
        Get
            Return _ParentScrId
        End Get
        Set(ByVal value As String)
            _ParentScrId = value
        End Set
    End Property

    Private _ParentMnuId As String
    Public Property ParentMnuId() As String
        Get
            Return _ParentMnuId
        End Get
        Set(ByVal value As String)
            _ParentMnuId = value
        End Set
    End Property

    Private _ParentXML As String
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
    ''' Shares its storage with the XMLSchema field, so setting the property or the field changes
    ''' both.
    ''' </summary>
    Public Property ScrXmlSchema() As String
        Get
            Return XMLSchema
        End Get
        Set(ByVal value As String)
            XMLSchema = value
        End Set
    End Property

#End Region

#Region "Fetch Appropriation Detail"

    ''' <summary>
    ''' Returns "-1" on every path except one. When the amount lookup yields a single-column table,
    ''' the method returns that table's first cell instead and blanks PendingApp and ActualApp.
    ''' </summary>
    Private Function FnFetchAppropDet() As String
        Try
            Dim dsAppProp As New DataSet, dsactlApprp As New DataSet
            Dim dsVchEnt As New DataSet
            Dim strResult As String
            Dim ArrData(2) As String
            Dim dsTranode As New DataSet

            ' These Item values are assigned straight into String fields. A DBNull in TBLCONTROL
            ' would raise an invalid-cast error here rather than read as empty.
            strPendingApp = dsLon.Tables("TBLCONTROL").Rows(0).Item("PendingApp")
            strActualApp = dsLon.Tables("TBLCONTROL").Rows(0).Item("ActualApp")

#Region "Removal of Autogenerated Rows"
            ' An auto row is pruned when it has the header's BrID, an AcctID other than the
            ' header's, and Purpose "Auto". One more condition applies to a row that is not last:
            ' the next row must have a different AcctID.
            strBsnsXML = dsLon.Tables("TBLCONTROL").Rows(0).Item("BOXML")
            If strBsnsXML <> "" Then

                Dim m As Integer
                dsTranode = objTdll.FnXMLToDS(strBsnsXML, "")
                intj = dsTranode.Tables(0).Rows.Count - 1

                ' A VB For loop evaluates its limit once. Rows are removed inside this loop, so
                ' intj is reduced by hand and the check below stops the loop once m passes the
                ' shrinking bound.
                For m = 0 To intj
                    If m > intj Then
                        Exit For
                    End If
                    ' VB And does not short-circuit, so every comparison runs for each row. The
                    ' trailing "m < intj" test keeps the Rows(m + 1) lookup below within range.
                    If dsTranode.Tables(0).Rows(m).Item("BrID") = dsLon.Tables("LON_tInstLdgrHdr").Rows(0).Item("BrID") And dsTranode.Tables(0).Rows(m).Item("AcctID") <> dsLon.Tables("LON_tInstLdgrHdr").Rows(0).Item("AcctID") And dsTranode.Tables(0).Rows(m).Item("Purpose") = "Auto" And m < intj Then
                        ' Example: rows for accounts A, A, B, all matching. Row 0 is kept because
                        ' row 1 is also A. Row 1 is removed because the next row is B. Row 2 is
                        ' the last row and is handled by the ElseIf.
                        If dsTranode.Tables(0).Rows(m).Item("AcctID") <> dsTranode.Tables(0).Rows(m + 1).Item("AcctID") Then
                            dsTranode.Tables(0).Rows.Remove(dsTranode.Tables(0).Rows(m))
                            ' Stepping m back re-examines slot m, which now holds the row that
                            ' followed the removed one.
                            m = m - 1
                            intj = intj - 1
                        End If
                    ElseIf dsTranode.Tables(0).Rows(m).Item("BrID") = dsLon.Tables("LON_tInstLdgrHdr").Rows(0).Item("BrID") And dsTranode.Tables(0).Rows(m).Item("AcctID") <> dsLon.Tables("LON_tInstLdgrHdr").Rows(0).Item("AcctID") And dsTranode.Tables(0).Rows(m).Item("Purpose") = "Auto" And m = intj Then
                        ' The last row has no successor to compare with, so it is removed on the
                        ' other three conditions alone.
                        dsTranode.Tables(0).Rows.Remove(dsTranode.Tables(0).Rows(m))
                    End If

                Next

                ' An emptied table is stored as an empty string rather than as empty XML.
                If dsTranode.Tables(0).Rows.Count = 0 Then
                    strBsnsXML = ""
                Else
                    strBsnsXML = objTdll.FnXMLInAttrFrmt(dsTranode)
                End If
            End If
            dsLon.Tables("TBLCONTROL").Rows(0).Item("BOXML") = strBsnsXML
#End Region

            stroprID = dsLon.Tables("LON_tInstLdgrHdr").Rows(0).Item("OprID")
            ' Element 1 of the result carries the operation XML. Its first row supplies both
            ' OprtnType and the product ID.
            ArrData = objDalTxn.FnSelOprtnType(strUniqueID, stroprID)
            dsOprtn = objTdll.FnXMLToDS(ArrData(1), "")
            OprtnType = dsOprtn.Tables(0).Rows(0)("OprtnType")
            strPrdID = dsOprtn.Tables(0).Rows(0)("PrdID")


            If strActualApp <> "" Then

                dsactlApprp = objTdll.FnXMLToDS(strActualApp, "")
                Dim dvActu As DataView
                dvActu = New DataView(dsactlApprp.Tables(0))
                ' The filter is set on the underlying table's DefaultView, and the count below is
                ' read from that same DefaultView. It matches rows for the header's account,
                ' product and branch.
                dvActu.Table.DefaultView.RowFilter = "AcctID='" & dsLon.Tables("LON_tInstLdgrHdr").Rows(0).Item("AcctID") & "' and PrdID='" & dsLon.Tables("LON_tInstLdgrHdr").Rows(0).Item("PrdID") & "' and BrID='" & dsLon.Tables("LON_tInstLdgrHdr").Rows(0).Item("BrID") & "'"

                ' No match means ActualApp does not yet list the header account, so its amounts
                ' are fetched and merged. Otherwise the method returns "-1" and leaves TBLCONTROL
                ' unchanged.
                If dvActu.Table.DefaultView.Count = 0 Then
                    ' Screens LS25 and LS12 pass the header's ValueDt as the second date. All
                    ' other screens pass the business date twice.
                    If strScrID = "LS25" Or strScrID = "LS12" Then

                        dsAppProp = objTdll.FnXMLToDS(ObjApprptn.FnGetODAmt(strUniqueID, dsLon.Tables("LON_tInstLdgrHdr").Rows(0).Item("AcctID"), dsLon.Tables("LON_tInstLdgrHdr").Rows(0).Item("PrdID"), dsLon.Tables("LON_tInstLdgrHdr").Rows(0).Item("BrID"), dsLon.Tables("LON_tInstLdgrHdr").Rows(0).Item("OprID"), strBusnDt, dsLon.Tables("LON_tInstLdgrHdr").Rows(0).Item("ValueDt"), OprtnType), "")
                    Else
                        dsAppProp = objTdll.FnXMLToDS(ObjApprptn.FnGetODAmt(strUniqueID, dsLon.Tables("LON_tInstLdgrHdr").Rows(0).Item("AcctID"), dsLon.Tables("LON_tInstLdgrHdr").Rows(0).Item("PrdID"), dsLon.Tables("LON_tInstLdgrHdr").Rows(0).Item("BrID"), dsLon.Tables("LON_tInstLdgrHdr").Rows(0).Item("OprID"), strBusnDt, strBusnDt, OprtnType), "")
                    End If

                    ' For LS85 the charges are framed into dsAppProp with code "BCSH" before
                    ' serialization.
                    If strScrID = "LS85" Then
                        Fn_SAM_sFrameChrgs_chl(strUniqueID, dsLon, "BCSH", dsAppProp)
                    End If

                    If strActualApp = "" Then
                        strActualApp += objTdll.FnXMLInAttrFrmt(dsAppProp)
                    Else
                        Dim AppCharges As String
                        ' The merge inserts new rows before the existing closing tag. Example:
                        ' "<Apprptn><R a='1'/></Apprptn>" plus "<Apprptn><R a='2'/></Apprptn>"
                        ' becomes "<Apprptn><R a='1'/><R a='2'/></Apprptn>".
                        AppCharges = objTdll.FnXMLInAttrFrmt(dsAppProp).Replace("<Apprptn>", "")
                        strActualApp = strActualApp.Replace("</Apprptn>", AppCharges)
                    End If
                    ''Condition added for Charge Reversal based on process code specified in LN_mChrgs while doing Close A/c operation

                    If UCase(OprtnType) = "CLOSURE" Then
                        ' HdrCnt is read only when a closure is being processed.
                        IntHdrCnt = dsLon.Tables("TBLCONTROL").Rows(0).Item("HdrCnt")
                        Dim strChRevOpr As String
                        ' strActualApp is passed ByRef, so it comes back reserialized from the
                        ' dataset used to build the reversal rows.
                        strChRevOpr = FnBOforXsIntRev(strUniqueID, dsLon, strActualApp)
                        If strChRevOpr <> "" Then
                            If strBsnsXML <> "" Then
                                ' The existing BOXML is unwrapped to its inner content so the
                                ' reversal rows can be appended inside a single NewDataSet
                                ' element.
                                strBsnsXML = clsXMLMessage.GetTagValue(strBsnsXML, "NewDataSet")
                            End If
                            ' Example: "<NewDataSet><X/></NewDataSet>" plus reversal
                            ' "<NewDataSet><Y/></NewDataSet>" gives
                            ' "<NewDataSet><X/><Y/></NewDataSet>". An empty BOXML gives just the
                            ' reversal rows, wrapped.
                            strBsnsXML = "<NewDataSet>" & strBsnsXML & clsXMLMessage.GetTagValue(strChRevOpr, "NewDataSet") & "</NewDataSet>"
                            dsLon.Tables("TBLCONTROL").Rows(0).Item("BOXML") = strBsnsXML
                            ' Appending reversal rows lowers HdrCnt by one and raises
                            ' GetGridRowsCnt by one. Both counters move together.
                            dsLon.Tables("TBLCONTROL").Rows(0).Item("HdrCnt") = IntHdrCnt - 1
                            dsLon.Tables("TBLCONTROL").Rows(0).Item("GetGridRowsCnt") = dsLon.Tables("TBLCONTROL").Rows(0).Item("GetGridRowsCnt") + 1
                        End If
                    End If

                    dsLon.Tables("TBLCONTROL").Rows(0).Item("PendingApp") = strPendingApp
                    dsLon.Tables("TBLCONTROL").Rows(0).Item("ActualApp") = strActualApp

                    Return "-1"
                Else
                    Return "-1"
                End If
            End If


            ' Reached only when ActualApp was empty. The date choice per screen matches the merge
            ' branch above.
            If strScrID = "LS25" Or strScrID = "LS12" Then
                dsAppProp = objTdll.FnXMLToDS(ObjApprptn.FnGetODAmt(strUniqueID, dsLon.Tables("LON_tInstLdgrHdr").Rows(0).Item("AcctID"), dsLon.Tables("LON_tInstLdgrHdr").Rows(0).Item("PrdID"), dsLon.Tables("LON_tInstLdgrHdr").Rows(0).Item("BrID"), dsLon.Tables("LON_tInstLdgrHdr").Rows(0).Item("OprID"), strBusnDt, dsLon.Tables("LON_tInstLdgrHdr").Rows(0).Item("ValueDt"), OprtnType), "")
            Else
                dsAppProp = objTdll.FnXMLToDS(ObjApprptn.FnGetODAmt(strUniqueID, dsLon.Tables("LON_tInstLdgrHdr").Rows(0).Item("AcctID"), dsLon.Tables("LON_tInstLdgrHdr").Rows(0).Item("PrdID"), dsLon.Tables("LON_tInstLdgrHdr").Rows(0).Item("BrID"), dsLon.Tables("LON_tInstLdgrHdr").Rows(0).Item("OprID"), strBusnDt, strBusnDt, OprtnType), "")
            End If
            If dsAppProp.Tables.Count <> 0 Then
                If dsAppProp.Tables(0).Rows.Count <> 0 Then
                    ' A table with more than one column is taken as appropriation rows. A single
                    ' column is treated as a value to hand back to the caller.
                    If dsAppProp.Tables(0).Columns.Count <> 1 Then
                        If strScrID = "LS85" Then
                            Fn_SAM_sFrameChrgs_chl(strUniqueID, dsLon, "BCSH", dsAppProp)
                        End If
                        ' No prior ActualApp exists on this path, so the fetched set replaces it
                        ' instead of being merged.
                        strActualApp = objTdll.FnXMLInAttrFrmt(dsAppProp)

                        ''Condition added for Charge Reversal based on process code specified in LN_mChrgs while doing Close A/c operation
                        If UCase(OprtnType) = "CLOSURE" Then
                            IntHdrCnt = dsLon.Tables("TBLCONTROL").Rows(0).Item("HdrCnt")
                            Dim strChRevOpr As String
                            strChRevOpr = FnBOforXsIntRev(strUniqueID, dsLon, strActualApp)
                            If strChRevOpr <> "" Then
                                If strBsnsXML <> "" Then
                                    strBsnsXML = clsXMLMessage.GetTagValue(strBsnsXML, "NewDataSet")
                                End If
                                strBsnsXML = "<NewDataSet>" & strBsnsXML & clsXMLMessage.GetTagValue(strChRevOpr, "NewDataSet") & "</NewDataSet>"
                                dsLon.Tables("TBLCONTROL").Rows(0).Item("BOXML") = strBsnsXML
                                dsLon.Tables("TBLCONTROL").Rows(0).Item("HdrCnt") = IntHdrCnt - 1
                                dsLon.Tables("TBLCONTROL").Rows(0).Item("GetGridRowsCnt") = dsLon.Tables("TBLCONTROL").Rows(0).Item("GetGridRowsCnt") + 1
                            End If
                        End If

                        dsLon.Tables("TBLCONTROL").Rows(0).Item("PendingApp") = strPendingApp
                        dsLon.Tables("TBLCONTROL").Rows(0).Item("ActualApp") = strActualApp

                        Return "-1"
                    Else
                        ' Both appropriation strings are blanked before the first cell is
                        ' returned.
                        dsLon.Tables("TBLCONTROL").Rows(0).Item("PendingApp") = ""
                        dsLon.Tables("TBLCONTROL").Rows(0).Item("ActualApp") = ""
                        Return dsAppProp.Tables(0).Rows(0)(0)
                    End If

                Else
                    ' An empty lookup stores the snapshot values back. ActualApp is empty on this
                    ' path.
                    dsLon.Tables("TBLCONTROL").Rows(0).Item("PendingApp") = strPendingApp
                    dsLon.Tables("TBLCONTROL").Rows(0).Item("ActualApp") = strActualApp
                    Return "-1"
                End If
            Else
                dsLon.Tables("TBLCONTROL").Rows(0).Item("PendingApp") = strPendingApp
                dsLon.Tables("TBLCONTROL").Rows(0).Item("ActualApp") = strActualApp
                Return "-1"

            End If


        Catch
            ' A bare Throw rethrows the original exception with its stack trace intact.
            Throw
        End Try
    End Function

#End Region

#Region "Function for charge Reversal based on process code specified in LN_mChrgs while doing Close A/c operation"

    ''' <summary>
    ''' Returns attribute-format XML of the reversal rows, or an empty string when there are none.
    ''' AppropXml is ByRef and is overwritten whenever it holds rows.
    ''' </summary>
    Private Function FnBOforXsIntRev(ByVal strUnqID As String, ByVal DsOM As DataSet, ByRef AppropXml As String) As String
        Try
            Dim dsAppProp As New DataSet
            Dim dsIRevBO As New DataSet
            Dim dsLnMChrgs As New DataSet
            Dim strBusnOpr As String = ""
            dsAppProp = objTdll.FnXMLToDS(AppropXml, "")
            If dsAppProp.Tables.Count <> 0 Then
                If dsAppProp.Tables(0).Rows.Count <> 0 Then
                    ' dsIRevBO is passed ByRef and replaced by a new dataset holding the ITEMDET
                    ' table.
                    FnInitBODS(dsIRevBO)
                    FnFrameBO(strUnqID, dsIRevBO, dsAppProp, DsOM)
                    ' The caller's appropriation XML is rewritten from dsAppProp as it stands
                    ' after FnFrameBO runs.
                    AppropXml = objTdll.FnDSToXML(dsAppProp)
                End If
            End If
            ' If AppropXml had no rows, dsIRevBO is still the original DataSet with no tables, so
            ' the table count is checked before any row access.
            If dsIRevBO.Tables.Count <> 0 Then
                If dsIRevBO.Tables(0).Rows.Count <> 0 Then

                    strBusnOpr = objTdll.FnXMLInAttrFrmt(dsIRevBO)

                End If
            End If

            Return strBusnOpr
        Catch
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Declared without a return type and never assigns a result, so callers rely only on the ByRef
    ''' dataset. It reads stroprID and strUniqueID from the class fields.
    ''' </summary>
    Private Function FnInitBODS(ByRef dsCharge As DataSet)
        Try
            Dim m As Int32
            Dim Col As DataColumnCollection
            DsOprDet = New DataSet
            Dim Stritem(2) As String
            dsCharge = New DataSet
            dsCharge.Tables.Add("ITEMDET")
            Col = dsCharge.Tables(0).Columns
            Stritem = objDalTxn.Func_sSelOprsOptions(strUniqueID, stroprID)
            ' A "0" status exits early. This leaves an ITEMDET table with no columns and a
            ' DsOprDet with no tables.
            If Stritem(0) = "0" Then
                Exit Function
            End If
            DsOprDet = objTdll.FnXMLToDS(Stritem(1), "")
            With Col
                .Add("HeadName", Type.GetType("System.String"))
                .Add("BrID", Type.GetType("System.String"))
                .Add("PrdID", Type.GetType("System.String"))
                .Add("AcctID", Type.GetType("System.String"))
                ' One column is added per GL head option, placed between AcctID and TxnAmount. A
                ' repeated GLHeadName, or one equal to a fixed column name, makes
                ' DataColumnCollection.Add throw a duplicate-name error.
                For m = 0 To DsOprDet.Tables(0).Rows.Count - 1 Step 1
                    .Add(DsOprDet.Tables(0).Rows(m).Item("GLHeadName"), Type.GetType("System.String"))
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
                ' TokenNo, RepayAmt and InsGrpID are the only typed columns (Int32, Decimal,
                ' Int32). Every other column, including the GL head columns, holds strings.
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
                'New Grid columns added for Cust A/c Opr
                .Add("DTXTAOprtnID", Type.GetType("System.String"))
                .Add("DLTXTTrnProduct", Type.GetType("System.String"))
                .Add("DLTXTTrnACNo", Type.GetType("System.String"))
                .Add("DLTXTTrnBranchName", Type.GetType("System.String"))
                '**********************************************************
                .Add("ExpiryDt", Type.GetType("System.String"))
                .Add("RepayAmt", Type.GetType("System.Decimal"))
                .Add("BusnDt", Type.GetType("System.String")) 'Added on 20090209 for RD Milliseconds time seperation
                .Add("InsGrpID", Type.GetType("System.Int32")) 'Added on 20151023 for CLS Isuue in Buyback FD Liquidation
            End With
        Catch
            Throw
        End Try
    End Function

#End Region



End Class
End Namespace
