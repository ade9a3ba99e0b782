' Loads loan partial-closure entries, saves them, and builds the appropriation XML that splits
' entered amounts across overdue records. FnFetchFrmDB parses the incoming XML into dsLon and the
' shared string fields, then branches on strOperation. For a new entry it opens a connection,
' checks for a parked operation and fills the product and branch defaults. For other operations it
' hands off to FnSelect. FnSetToDB parses the XML the same way and sends the work to confirm,
' draft or print routines. FnFetchAppropDetEdit reads and writes the PendingApp and ActualApp
' columns of the TBLCONTROL row in dsLon, so dsLon must already be loaded when it is called.
Imports TTDataAccess.FRW
Imports TTDataAccess.FRW.TTDataAccess
Imports WELNONOFRW.FRW.TTDeveloper
Imports WELNONOFRW.FRW.TTXMLMessage
Imports WELNONOFRW.FRW.CBS_Config
Imports WELNONO.DAL_Loans.DAL_PartialClosure
Imports WELNONO.DAL_Loans.DAL_OprLoanBsdProcessing
Imports WELNONO.DAL_Loans.DAL_OprLoanSchedule
Imports WELNONO.DALAppropriation
Imports WELNONO.DAL_Reports.DAL_AcctInqryLoan
Imports TTSharedItems
Imports WELNONO.WELNONOGEN
Imports WELNONO.OM_Reports.OM_AcctInqryLoan
Imports WELNONO.DAL_LOANS.DAL_OprtnLvlChrgs
Namespace OM_Loans
Partial Public Class OM_PartialClosure
#Region "Variable Declaration"
#Region "Form Level"


#End Region

#End Region


#Region "Tilldate Calculations and Base Updation"
    ''' <summary>
    ''' Works from the first row of DView's default view for account, product and branch, so that
    ''' view must have at least one row. Returns "-1" once ActualApp has been stored. If the fetched
    ''' result is a single-column table, it returns that table's first cell and clears both
    ''' appropriation columns. If the result has no tables or no rows, nothing is assigned and the
    ''' function returns Nothing.
    ''' </summary>
    Private Function FnFetchAppropDetEdit(ByVal DView As DataView) As String
        Try
            Dim dsVChk As New DataSet
            Dim dtVChk As DataView
            Dim dsVTds As New DataSet

            Dim dblAmt As Double
            Dim nPending(2) As String
            Dim Strtmp As String

            Dim k As Integer
            Dim i As Integer


            ' Both appropriation strings and the operation ID come from row 0 of dsLon, so
            ' TBLCONTROL and LON_tInstLdgrHdr must each hold a row.
            strPendingApp = dsLon.Tables("TBLCONTROL").Rows(0)("PendingApp")
            strActualApp = dsLon.Tables("TBLCONTROL").Rows(0)("ActualApp")
            stroprID = dsLon.Tables("LON_tInstLdgrHdr").Rows(0)("OprID")
            ' The returned array replaces nPending. Its element 1 is XML whose first row supplies
            ' OprtnType and PrdID, and those two values steer every fetch branch below.
            nPending = objDalTxn.FnSelOprtnType(strUniqueID, stroprID)
            dsOprtn = objTdll.FnXMLToDS(nPending(1), "")
            OprtnType = dsOprtn.Tables(0).Rows(0)("OprtnType")
            strPrdID = dsOprtn.Tables(0).Rows(0)("PrdID")

            ' When ActualApp already holds XML, this path only appends records for an account that
            ' is not yet in it. It returns "-1" either way and never reaches the first-time path
            ' below.
            If strActualApp <> "" Then
                dsVChk = objTdll.FnXMLToDS(strActualApp, "")
                dtVChk = New DataView(dsVChk.Tables(0))
                ' The filter is set on the table's DefaultView, and the count below is read from
                ' that same view.
                dtVChk.Table.DefaultView.RowFilter = "AcctID='" & DView.Table.DefaultView(0)("AcctID") & "' and PrdID='" & DView.Table.DefaultView(0)("PrdID") & "' and BrID='" & DView.Table.DefaultView(0)("BrID") & "'"

                ' A count of zero means this account, product and branch have no appropriation
                ' records yet, so they are fetched and merged in. Otherwise the existing XML is
                ' left unchanged.
                If dtVChk.Table.DefaultView.Count = 0 Then

                    ' View operations V and H fetch by product, business date and intInsGrp only.
                    ' Every other operation fetches overdue amounts for the specific account.
                    If strOperation = "V" Or strOperation = "H" Then
                        dsVTds = objTdll.FnXMLToDS(ObjApprptn.Fn_SAM_sGetODAmt_View(strUniqueID, DView.Table.DefaultView(0).Item("PrdID"), strBusnDt, intInsGrp))
                    Else
                        ' Collection calls pass RepayAmt and one extra empty argument. For screens
                        ' LS12 and LS25 the header's ValueDt is used as the second date; other
                        ' screens pass the business date in both date positions.
                        If OprtnType = "Collection" Then
                            If strScrID = "LS12" Or strScrID = "LS25" Then
                                dsVTds = objTdll.FnXMLToDS(ObjApprptn.FnGetODAmt(strUniqueID, DView.Table.DefaultView(0).Item("AcctID"), DView.Table.DefaultView(0).Item("PrdID"), DView.Table.DefaultView(0).Item("BrID"), DView.Table.DefaultView(0).Item("RepayAmt"), dsLon.Tables("LON_tInstLdgrHdr").Rows(0)("OprID"), strBusnDt, dsLon.Tables("LON_tInstLdgrHdr").Rows(0)("ValueDt"), OprtnType, ""))
                            Else
                                dsVTds = objTdll.FnXMLToDS(ObjApprptn.FnGetODAmt(strUniqueID, DView.Table.DefaultView(0).Item("AcctID"), DView.Table.DefaultView(0).Item("PrdID"), DView.Table.DefaultView(0).Item("BrID"), DView.Table.DefaultView(0).Item("RepayAmt"), dsLon.Tables("LON_tInstLdgrHdr").Rows(0)("OprID"), strBusnDt, strBusnDt, OprtnType, ""))
                            End If
                        Else
                            If strScrID = "LS12" Or strScrID = "LS25" Then
                                dsVTds = objTdll.FnXMLToDS(ObjApprptn.FnGetODAmt(strUniqueID, DView.Table.DefaultView(0).Item("AcctID"), DView.Table.DefaultView(0).Item("PrdID"), DView.Table.DefaultView(0).Item("BrID"), dsLon.Tables("LON_tInstLdgrHdr").Rows(0)("OprID"), strBusnDt, dsLon.Tables("LON_tInstLdgrHdr").Rows(0)("ValueDt"), OprtnType))
                            Else
                                dsVTds = objTdll.FnXMLToDS(ObjApprptn.FnGetODAmt(strUniqueID, DView.Table.DefaultView(0).Item("AcctID"), DView.Table.DefaultView(0).Item("PrdID"), DView.Table.DefaultView(0).Item("BrID"), dsLon.Tables("LON_tInstLdgrHdr").Rows(0)("OprID"), strBusnDt, strBusnDt, OprtnType))
                            End If
                        End If


                    End If

                    ' Rows whose overdue amount is negative have every due and pending column set
                    ' to zero, so the allocation below starts from zero for them.
                    For k = 0 To dsVTds.Tables("ApprRec").Rows.Count - 1
                        If dsVTds.Tables(0).Rows(k)("OverDueAmt") < 0 Then
                            dsVTds.Tables("ApprRec").Rows(k)("OverDueAmt") = 0
                            dsVTds.Tables("ApprRec").Rows(k)("PendAmt") = 0
                            dsVTds.Tables("ApprRec").Rows(k)("PrevDueAmt") = 0
                            dsVTds.Tables("ApprRec").Rows(k)("PrevPendingAmt") = 0
                            dsVTds.Tables("ApprRec").Rows(k)("CurrDueAmt") = 0
                            dsVTds.Tables("ApprRec").Rows(k)("CurrPendingAmt") = 0
                        End If
                    Next

                    ' Charges are framed on dsVTds before any entered amount is applied, so the
                    ' allocation loop works on whatever this call leaves in the table.
                    Fn_SAM_sFrameChrgs(strUniqueID, DView, dsVTds)


                    For k = 0 To dsVTds.Tables("ApprRec").Rows.Count - 1
                        For i = 0 To DView.Table.DefaultView.Count - 1
                            ' A record matches a DView row only when branch, product, account and
                            ' operation type all agree. VB's And evaluates all four comparisons
                            ' even after one fails.
                            If (dsVTds.Tables("ApprRec").Rows(k)("BrID") = DView.Table.DefaultView(i)("BrID") And dsVTds.Tables("ApprRec").Rows(k)("PrdID") = DView.Table.DefaultView(i)("PrdID") And dsVTds.Tables("ApprRec").Rows(k)("AcctID") = DView.Table.DefaultView(i)("AcctID") And dsVTds.Tables("ApprRec").Rows(k)("OptnTypeID") = DView.Table.DefaultView(i)("OptnTypeID")) Then
                                dblAmt = Math.Round(DView.Table.DefaultView(i)("TxnAmt"), 2)

                                ' OptnAmt keeps the full entered amount rounded to two places,
                                ' whatever is subtracted below.
                                dsVTds.Tables("ApprRec").Rows(k)("OptnAmt") = Math.Round(DView.Table.DefaultView(i)("TxnAmt"), 2)
                                ' The entered amount is taken from PrevPendingAmt first, then
                                ' CurrPendingAmt. Example: TxnAmt 30 with Prev 100 and Curr 50
                                ' leaves Prev 70, Curr 50, PendAmt 120. TxnAmt 120 with Prev 100
                                ' and Curr 50 zeroes Prev and leaves Curr 30, so PendAmt is 30.
                                If dblAmt <= dsVTds.Tables("ApprRec").Rows(k)("PrevPendingAmt") Then
                                    dsVTds.Tables("ApprRec").Rows(k)("PrevPendingAmt") = Math.Round(dsVTds.Tables("ApprRec").Rows(k)("PrevPendingAmt"), 2) - dblAmt
                                    dblAmt = 0
                                Else
                                    dblAmt = Math.Round(dblAmt - Math.Round(dsVTds.Tables("ApprRec").Rows(k)("PrevPendingAmt"), 2), 2)
                                    dsVTds.Tables("ApprRec").Rows(k)("PrevPendingAmt") = 0
                                End If
                                If dblAmt <= dsVTds.Tables("ApprRec").Rows(k)("CurrPendingAmt") Then
                                    dsVTds.Tables("ApprRec").Rows(k)("CurrPendingAmt") = Math.Round(dsVTds.Tables("ApprRec").Rows(k)("CurrPendingAmt"), 2) - dblAmt
                                    dblAmt = 0
                                Else
                                    dsVTds.Tables("ApprRec").Rows(k)("CurrPendingAmt") = 0
                                End If
                            End If

                        Next
                        ' PendAmt is recomputed for every record after all DView rows are scanned,
                        ' including records that no row matched.
                        dsVTds.Tables("ApprRec").Rows(k)("PendAmt") = Math.Round(dsVTds.Tables("ApprRec").Rows(k)("CurrPendingAmt"), 2) + Math.Round(dsVTds.Tables("ApprRec").Rows(k)("PrevPendingAmt"), 2)
                    Next


                    If strActualApp = "" Then
                        strActualApp = strActualApp & objTdll.FnXMLInAttrFrmt(dsVTds)
                    Else
                        ' Merges the new records into the existing document. The opening <Apprptn>
                        ' tag is stripped from the new XML, and the old closing tag is replaced
                        ' with the new body, which keeps its own closing tag. Example:
                        ' <Apprptn><A/></Apprptn> plus <Apprptn><B/></Apprptn> gives
                        ' <Apprptn><A/><B/></Apprptn>. This relies on FnXMLInAttrFrmt producing
                        ' Apprptn as the root.
                        Strtmp = objTdll.FnXMLInAttrFrmt(dsVTds)
                        Strtmp = Strtmp.Replace("<Apprptn>", "")
                        strActualApp = strActualApp.Replace("</Apprptn>", Strtmp)
                        ' PendingApp is written back unchanged; only ActualApp gains the new
                        ' records.
                        dsLon.Tables("TBLCONTROL").Rows(0)("PendingApp") = strPendingApp
                        dsLon.Tables("TBLCONTROL").Rows(0)("ActualApp") = strActualApp
                    End If

                    FnFetchAppropDetEdit = "-1"
                    Exit Function
                End If

                FnFetchAppropDetEdit = "-1"
                Exit Function
            End If

            ' First-time path, taken when ActualApp is empty. Its results replace ActualApp
            ' entirely instead of being appended.
            If strOperation = "V" Or strOperation = "H" Then

                dsVTds = objTdll.FnXMLToDS(ObjApprptn.Fn_SAM_sGetODAmt_View(strUniqueID, DView.Table.DefaultView(0).Item("PrdID"), strBusnDt, intInsGrp))

            Else
                If OprtnType = "Collection" Then
                    If strScrID = "LS12" Or strScrID = "LS25" Then
                        ' Collection on LS12 or LS25 uses the collection-specific fetch, with
                        ' RepayAmt passed last and the header ValueDt as the value date.
                        dsVTds = objTdll.FnXMLToDS(ObjApprptn.FnGetODAmt_Colln(strUniqueID, DView.Table.DefaultView(0).Item("AcctID"), DView.Table.DefaultView(0).Item("PrdID"), DView.Table.DefaultView(0).Item("BrID"), dsLon.Tables("LON_tInstLdgrHdr").Rows(0)("OprID"), strBusnDt, dsLon.Tables("LON_tInstLdgrHdr").Rows(0)("ValueDt"), OprtnType, DView.Table.DefaultView(0).Item("RepayAmt")))
                    Else
                        dsVTds = objTdll.FnXMLToDS(ObjApprptn.FnGetODAmt(strUniqueID, DView.Table.DefaultView(0).Item("AcctID"), DView.Table.DefaultView(0).Item("PrdID"), DView.Table.DefaultView(0).Item("BrID"), DView.Table.DefaultView(0).Item("RepayAmt"), dsLon.Tables("LON_tInstLdgrHdr").Rows(0)("OprID"), strBusnDt, strBusnDt, OprtnType, ""))
                    End If
                Else
                    If strScrID = "LS12" Or strScrID = "LS25" Then
                        dsVTds = objTdll.FnXMLToDS(ObjApprptn.FnGetODAmt(strUniqueID, DView.Table.DefaultView(0).Item("AcctID"), DView.Table.DefaultView(0).Item("PrdID"), DView.Table.DefaultView(0).Item("BrID"), dsLon.Tables("LON_tInstLdgrHdr").Rows(0)("OprID"), strBusnDt, dsLon.Tables("LON_tInstLdgrHdr").Rows(0)("ValueDt"), OprtnType))
                    Else
                        dsVTds = objTdll.FnXMLToDS(ObjApprptn.FnGetODAmt(strUniqueID, DView.Table.DefaultView(0).Item("AcctID"), DView.Table.DefaultView(0).Item("PrdID"), DView.Table.DefaultView(0).Item("BrID"), dsLon.Tables("LON_tInstLdgrHdr").Rows(0)("OprID"), strBusnDt, strBusnDt, OprtnType))
                    End If
                End If
            End If


            For k = 0 To dsVTds.Tables("ApprRec").Rows.Count - 1
                If dsVTds.Tables(0).Rows(k)("OverDueAmt") < 0 Then
                    dsVTds.Tables("ApprRec").Rows(k)("OverDueAmt") = 0
                    dsVTds.Tables("ApprRec").Rows(k)("PendAmt") = 0
                    dsVTds.Tables("ApprRec").Rows(k)("PrevDueAmt") = 0
                    dsVTds.Tables("ApprRec").Rows(k)("PrevPendingAmt") = 0
                    dsVTds.Tables("ApprRec").Rows(k)("CurrDueAmt") = 0
                    dsVTds.Tables("ApprRec").Rows(k)("CurrPendingAmt") = 0
                End If
            Next

            ' As in the append path, charges are framed on dsVTds before allocation, and the same
            ' four-key matching and Prev-then-Curr subtraction follow.
            Fn_SAM_sFrameChrgs(strUniqueID, DView, dsVTds)


            For k = 0 To dsVTds.Tables("ApprRec").Rows.Count - 1
                For i = 0 To DView.Table.DefaultView.Count - 1
                    If (dsVTds.Tables("ApprRec").Rows(k)("BrID") = DView.Table.DefaultView(i)("BrID") And dsVTds.Tables("ApprRec").Rows(k)("PrdID") = DView.Table.DefaultView(i)("PrdID") And dsVTds.Tables("ApprRec").Rows(k)("AcctID") = DView.Table.DefaultView(i)("AcctID") And dsVTds.Tables("ApprRec").Rows(k)("OptnTypeID") = DView.Table.DefaultView(i)("OptnTypeID")) Then
                        dblAmt = Math.Round(DView.Table.DefaultView(i)("TxnAmt"), 2)

                        dsVTds.Tables("ApprRec").Rows(k)("OptnAmt") = Math.Round(DView.Table.DefaultView(i)("TxnAmt"), 2)
                        If dblAmt <= dsVTds.Tables("ApprRec").Rows(k)("PrevPendingAmt") Then
                            dsVTds.Tables("ApprRec").Rows(k)("PrevPendingAmt") = Math.Round(dsVTds.Tables("ApprRec").Rows(k)("PrevPendingAmt"), 2) - dblAmt
                            dblAmt = 0
                        Else
                            dblAmt = Math.Round(dblAmt - Math.Round(dsVTds.Tables("ApprRec").Rows(k)("PrevPendingAmt"), 2), 2)
                            dsVTds.Tables("ApprRec").Rows(k)("PrevPendingAmt") = 0
                        End If
                        If dblAmt <= dsVTds.Tables("ApprRec").Rows(k)("CurrPendingAmt") Then
                            dsVTds.Tables("ApprRec").Rows(k)("CurrPendingAmt") = Math.Round(dsVTds.Tables("ApprRec").Rows(k)("CurrPendingAmt"), 2) - dblAmt
                            dblAmt = 0
                        Else
                            dsVTds.Tables("ApprRec").Rows(k)("CurrPendingAmt") = 0
                        End If
                    End If

                Next
                dsVTds.Tables("ApprRec").Rows(k)("PendAmt") = Math.Round(dsVTds.Tables("ApprRec").Rows(k)("CurrPendingAmt"), 2) + Math.Round(dsVTds.Tables("ApprRec").Rows(k)("PrevPendingAmt"), 2)
            Next

            ' A result table with more than one column is treated as appropriation data and
            ' serialised into ActualApp. A single-column table is treated as a message: its first
            ' cell is returned and both control columns are blanked.
            If dsVTds.Tables.Count <> 0 Then
                If dsVTds.Tables(0).Rows.Count <> 0 Then
                    If dsVTds.Tables(0).Columns.Count <> 1 Then
                        strActualApp = objTdll.FnXMLInAttrFrmt(dsVTds)
                        dsLon.Tables("TBLCONTROL").Rows(0)("PendingApp") = strPendingApp
                        dsLon.Tables("TBLCONTROL").Rows(0)("ActualApp") = strActualApp
                        FnFetchAppropDetEdit = "-1"
                        Exit Function
                    Else
                        dsLon.Tables("TBLCONTROL").Rows(0)("PendingApp") = ""
                        dsLon.Tables("TBLCONTROL").Rows(0)("ActualApp") = ""
                        FnFetchAppropDetEdit = dsVTds.Tables(0).Rows(0)(0)
                    End If
                End If
            End If
        Catch
            Throw
        End Try
    End Function

#End Region

#Region "FetchDB"
    ''' <summary>
    ''' Returns a three-slot array: slot 0 is "-1" on success or "0" on a validation stop, and slot
    ''' 1 is the response XML built from dsLon and StrErrMsg. Operations outside the listed cases
    ''' leave every slot as Nothing.
    ''' </summary>
    Public Function FnFetchFrmDB(ByVal strXml As String, Optional ByVal AllowOverride As Boolean = False) As String()
        Try
            Dim strRet() As String
            strRet = New String(2) {}
            ' A fresh dataset is created on every call, so nothing from an earlier request
            ' survives in dsLon before the incoming XML fills it.
            dsLon = New DataSet
            Call objXMLMsg.FuncGetXMLString(strXml, ColnEntVar, dsLon, StrErrMsg, XMLSchema)

            ' This runs before strOperation and strScrID are tested below, and those tests depend
            ' on the values present after it.
            Call FnAsgnXMLToStrVar(strXml, ColnEntVar, dsLon)

            ' A new operation that arrives with the IDH fetch flag set to "Y" is handled as a
            ' modify, so it loads through FnSelect instead of the new-entry path.
            If strIDHFetch = "Y" And strOperation = "N" Then strOperation = "M"

            Select Case strOperation
                Case "N" 'If Operation is New
                    ' The connection is opened under strUniqueID, and the data calls below use
                    ' that same key. It is closed at the end of this branch whichever way the
                    ' check goes.
                    strConn = objBConfg.GetCnStr
                    Call objTxn.FuncCreateConnection(strUniqueID, strConn)

                    ' Screens LS42 and LS90 add the two demand-start tasks in front of
                    ' TskEditKeyFlds in evTaskName.
                    If strScrID = "LS42" Or strScrID = "LS90" Then
                        Call objBnkSysGen.FnChngEntColValues(ColnEntVar, "evTaskName", "TskDmdStrt|TskDmdStrtMnth|TskEditKeyFlds")

                    Else
                        Call objBnkSysGen.FnChngEntColValues(ColnEntVar, "evTaskName", "TskEditKeyFlds")

                    End If

                    strResult = ObjDalBusnValdn.Fn_SAM_sCHKOperation(strUniqueID, strMnuId, strOprBrID, stroprID)
                    If strResult(0) = "-1" Then        'If the control is here then there is no data in db
                        strResult = objDalTxn.Fn_SAM_sSelOprtnPrdID(strUniqueID, dsLon.Tables("LON_tInstLdgrHdr").Rows(0)("OprID"), strMnuId)
                        ' dsDum is refreshed only when the product lookup returns "-1"; otherwise
                        ' it keeps whatever it held before this call.
                        If strResult(0) = "-1" Then dsDum = objTdll.FnXMLToDS(strResult(1))

                        Call objBnkSysGen.FnChngEntColValues(ColnEntVar, "EVRECSTATUS", "")

                        ' Defaults are filled only when the lookup returned a row. AcctStsID
                        ' receives the operation code, which is "N" in this branch, and InsGrpID
                        ' starts at 1. With no tables at all, PrdID and AppropReq are blanked;
                        ' with tables but no rows, nothing is set.
                        If dsDum.Tables.Count <> 0 Then
                            If dsDum.Tables(0).Rows.Count <> 0 Then
                                dsLon.Tables("LON_tInstLdgrHdr").Rows(0)("PrdID") = dsDum.Tables(0).Rows(0)("PrdID")
                                dsLon.Tables("TBLCONTROL").Rows(0)("AppropReq") = dsDum.Tables(0).Rows(0)("ShowApprop")

                                dsLon.Tables("LON_tInstLdgrHdr").Rows(0)("BrID") = strOprBrID
                                dsLon.Tables("LON_tInstLdgrHdr").Rows(0)("CyID") = strCyID
                                dsLon.Tables("TBLCONTROL").Rows(0)("AcctStsID") = strOperation
                                dsLon.Tables("LON_tInstLdgrHdr").Rows(0)("InsGrpID") = 1
                            End If
                        Else
                            dsLon.Tables("LON_tInstLdgrHdr").Rows(0)("PrdID") = ""
                            dsLon.Tables("TBLCONTROL").Rows(0)("AppropReq") = ""

                        End If

                        Call FnTaskGroup(dsLon, "TXTAcctID", Nothing, Nothing, Nothing, Nothing, Nothing, "TXTAcctID", False)
                        ' Only screen LS85 sets DynTlBrChange on a new entry. The fetch path below
                        ' sets it for every screen.
                        If strScrID = "LS85" Then
                            dsLon.Tables("TBLCONTROLDEF").Rows(0)("DynTlBrChange") = "P|Y"
                        End If
                        strRet(0) = "-1"

                    Else
                        ' A "0" status tells the caller that the operation ID is already parked
                        ' for approval. The V031 message is appended to StrErrMsg and travels back
                        ' in the response XML.
                        strRet(0) = "0"
                        'Message    Title Has Been Already Parked for Pending Approval
                        Dim strMsg As String
                        strMsg = objXMLMsg.FnGetMsg("V031", strLang, "OprID", StrtblNm, _ScrXmlCaption)
                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "V031", "VALIDATION", strMsg, "")
                    End If

                    Call objTxn.FuncCloseConnection(strUniqueID)
                    ' The response is built after the connection is closed, so it carries both the
                    ' defaults filled above and any validation message.
                    strRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsLon, StrErrMsg)

                Case "V", "U", "M", "H", "G" 'If operation is View,Update,Modify

                    ' FnSelect's array replaces strRet outright. Any status other than "0" is
                    ' normalised to "-1" and enables DynTlBrChange, while "0" is passed through
                    ' unchanged.
                    strRet = FnSelect(strXml)
                    If strRet(0) <> "0" Then
                        dsLon.Tables("TBLCONTROLDEF").Rows(0)("DynTlBrChange") = "P|Y"
                        strRet(0) = "-1"
                    End If

                    strRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsLon, StrErrMsg)

            End Select
            Return strRet
        Catch ex As Exception
            Throw
        End Try
    End Function
#End Region

#Region "SetToDb"
    ''' <summary>
    ''' Reads the operation from strXml and returns the result of the matching routine. It does not
    ''' recreate dsLon, so draft serialisation uses the dataset left by earlier calls. An operation
    ''' code not listed returns three Nothing slots.
    ''' </summary>
    Public Function FnSetToDB(ByVal strXml As String, ByVal AllowOverride As Boolean) As String()
        Try
            FnSetToDB = New String(2) {}

            Call FnAsgnXMLToStrVar(strXml, ColnEntVar, dsLon)
            Select Case strOperation

                ' Select Case takes the first Case that lists a code. Confirm and approval codes
                ' all go to FnConfirm along with the override flag.
                Case "NC", "MC", "GC", "A", "R"
                    FnSetToDB = FnConfirm(strXml, AllowOverride)

                Case "NF", "GF"
                    ' The current dsLon is serialised into strScrChangXML before FnSetDraft runs,
                    ' so the draft step has a snapshot of the screen data.
                    strScrChangXML = objTdll.FnDSToXML(dsLon)
                    FnSetToDB = FnSetDraft(strXml)

                Case "R"
                    FnSetToDB = FnReject(strXml, AllowOverride)

                Case "P"
                    ' Print requests pass the override flag through unchanged.
                    FnSetToDB = Fnprint(strXml, AllowOverride)
            End Select
        Catch ex As Exception
            Throw
        End Try
    End Function
#End Region

End Class
End Namespace
