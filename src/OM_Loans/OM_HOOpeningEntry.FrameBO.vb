' Two methods turn the approved-record rows of one loan account into at most one auto voucher row
' each, appended to the first table of DsXsInt. Both pick the ApprRec rows that carry the account,
' product and branch of the first LON_tInstLdgrHdr row and pair them by OptnTypeID. The first
' qualifying overdue amount opens the voucher row, whose remaining fields come from the XML that
' Fn_SAM_sGetXsIntRev returns; the source row's due and pending amounts are then zeroed. FnFrameBO
' takes only negative overdues, books them sign-flipped and fetches with "Reversal";
' FnFrameBO_Captz takes any nonzero overdue with its sign kept and fetches with "CAPITALISE". Both
' read class-level state such as DsOprDet, dsLon, stroprID and strBusnDt, and hand results back
' through the datasets, not a return value.
Imports System.Data
Imports System.Data.SqlClient

Imports Microsoft.Win32

Imports VB = Microsoft.VisualBasic
Imports TTDataAccess
Imports WELNONOFRW.FRW
Imports WELNONO.OM_Reports

Namespace OM_Loans

    Partial Public Class OM_HOOpeningEntry


        ''' <summary>
        ''' Builds the reversal voucher row for the account in DsOM's first LON_tInstLdgrHdr row.
        ''' DsXsInt receives the new row, and DsApp's ApprRec rows are read and, after a successful
        ''' fetch, zeroed; DsOM is only read. Nothing is returned, so callers read the datasets
        ''' afterwards. A missing table or column, or an empty header table, raises an exception
        ''' that the Catch passes on unchanged.
        ''' </summary>
        Private Function FnFrameBO(ByVal StrUnqID As String, ByRef DsXsInt As DataSet, ByRef DsApp As DataSet,
                                   ByVal DsOM As DataSet)
            Try
                Dim intPrevFlag As Integer = 0
                Dim TempDs As New DataSet
                Dim TmpXsIntParams(2) As String
                Dim dvFinancialSummary As DataView
                Dim srGridR As DataRow
                Dim srIntGridRows As Integer
                Dim MainHeaddr As DataRow

                dvFinancialSummary = New DataView(DsApp.Tables("ApprRec"))
                ' The filter is set on the table's shared DefaultView, not on dvFinancialSummary.
                ' Every read below goes through DefaultView, and the filter stays on the table
                ' after the call. Example: header AcctID 1001, PrdID 5, BrID 2 gives
                ' "AcctID='1001' and PrdID='5' and BrID='2'".
                dvFinancialSummary.Table.DefaultView.RowFilter = "AcctID='" & DsOM.Tables("LON_tInstLdgrHdr").Rows(0).Item("AcctID") & "' and PrdID='" & DsOM.Tables("LON_tInstLdgrHdr").Rows(0).Item("PrdID") & "' and BrID='" & DsOM.Tables("LON_tInstLdgrHdr").Rows(0).Item("BrID") & "'"

                ' The outer loop walks the filtered rows, and each is paired with every ApprRec
                ' row in the inner loop, so the work is the filtered count times the full row
                ' count.
                For intDMdDdXsInt As Integer = 0 To dvFinancialSummary.Table.DefaultView.Count - 1

                    For intPrApp As Integer = 0 To DsApp.Tables("ApprRec").Rows.Count - 1

                        ' An inner row qualifies when it carries the header's branch, product and
                        ' account and the same OptnTypeID as the current outer row. The inner loop
                        ' sees the unfiltered table, which is why this test repeats the filter's
                        ' key check.
                        If DsApp.Tables("ApprRec").Rows(intPrApp).Item("BrID") = DsOM.Tables("LON_tInstLdgrHdr").Rows(0).Item("BrID") And DsApp.Tables("ApprRec").Rows(intPrApp).Item("PrdID") = DsOM.Tables("LON_tInstLdgrHdr").Rows(0).Item("PrdID") And DsApp.Tables("ApprRec").Rows(intPrApp).Item("AcctID") = DsOM.Tables("LON_tInstLdgrHdr").Rows(0).Item("AcctID") And DsApp.Tables("ApprRec").Rows(intPrApp).Item("OptnTypeID") = dvFinancialSummary.Table.DefaultView(intDMdDdXsInt).Item("OptnTypeID") Then
                            ' intPrevFlag never goes back to 0 inside the loops, so one call adds
                            ' at most one voucher row. The first row whose OptnTypeID is not 1 and
                            ' whose overdue is negative opens it. Every later qualifying row is
                            ' folded into that same row once, when paired with itself.
                            If intPrevFlag = 0 And dvFinancialSummary.Table.DefaultView(intDMdDdXsInt).Item("OptnTypeID") <> 1 And dvFinancialSummary.Table.DefaultView(intDMdDdXsInt).Item("OverDueAmt") < 0 Then
                                ' The flag is set before the fetch, so a fetch that does not
                                ' return "-1" still stops any further row from being opened in
                                ' this call.
                                intPrevFlag = 2
                                ' The row is added before it is filled, so Rows.Count - 1 is its
                                ' index and the fold-in branch later finds it as the table's last
                                ' row.
                                srGridR = DsXsInt.Tables(0).NewRow
                                DsXsInt.Tables(0).Rows.Add(srGridR)
                                srIntGridRows = DsXsInt.Tables(0).Rows.Count - 1
                                MainHeaddr = DsXsInt.Tables(0).Rows(srIntGridRows)
                                ' Every GL head column named in DsOprDet is first set to 0, so
                                ' heads that receive no amount hold zero rather than null.
                                For intPrDs As Integer = 0 To DsOprDet.Tables(0).Rows.Count - 1
                                    MainHeaddr.Item(DsOprDet.Tables(0).Rows(intPrDs).Item("GLHeadName")) = 0.0
                                Next
                                DsXsInt.Tables(0).Rows(srIntGridRows).Item("BrID") = DsApp.Tables("ApprRec").Rows(intPrApp).Item("BrID")
                                DsXsInt.Tables(0).Rows(srIntGridRows).Item("PrdID") = DsApp.Tables("ApprRec").Rows(intPrApp).Item("PrdID")
                                DsXsInt.Tables(0).Rows(srIntGridRows).Item("AcctID") = DsApp.Tables("ApprRec").Rows(intPrApp).Item("AcctID")
                                ' The amount is rounded, then negated: an overdue of -1234.567
                                ' rounds to -1234.57 and is stored as 1234.57.
                                DsXsInt.Tables(0).Rows(srIntGridRows).Item("TxnAmount") = Math.Round(dvFinancialSummary.Table.DefaultView(intDMdDdXsInt).Item("OverDueAmt"), 2) * -1
                                DsXsInt.Tables(0).Rows(srIntGridRows).Item("TxnBranch") = strOprBrID
                                ' Puts the same amount under the GL head column of the first
                                ' ApprRec row for this account whose MainHead is "Y". The search
                                ' stops at that first hit, and if no row is flagged, no head
                                ' column gets the opening amount.
                                For intPrPrXsIntRows As Integer = 0 To DsApp.Tables("ApprRec").Rows.Count - 1
                                    If DsApp.Tables("ApprRec").Rows(intPrApp).Item("BrID") = DsApp.Tables("ApprRec").Rows(intPrPrXsIntRows).Item("BrID") And DsApp.Tables("ApprRec").Rows(intPrApp).Item("PrdID") = DsApp.Tables("ApprRec").Rows(intPrPrXsIntRows).Item("PrdID") And DsApp.Tables("ApprRec").Rows(intPrApp).Item("AcctID") = DsApp.Tables("ApprRec").Rows(intPrPrXsIntRows).Item("AcctID") And DsApp.Tables("ApprRec").Rows(intPrPrXsIntRows).Item("MainHead") = "Y" Then
                                        MainHeaddr.Item(DsApp.Tables("ApprRec").Rows(intPrPrXsIntRows).Item("GLHeadName")) = Math.Round(dvFinancialSummary.Table.DefaultView(intDMdDdXsInt).Item("OverDueAmt"), 2) * -1
                                        Exit For
                                    End If
                                Next
                                ' Voucher settings are fetched for this OptnTypeID and product in
                                ' "Reversal" mode. Only when element 0 is "-1" is element 1 parsed
                                ' as XML and the row filled from its first row. Otherwise the row
                                ' keeps just its keys, amount and head columns, and ApprRec is
                                ' left as it was.
                                TmpXsIntParams = Fn_SAM_sGetXsIntRev(StrUnqID, strMnuId, stroprID, DsApp.Tables("ApprRec").Rows(intPrApp).Item("OptnTypeID"), DsApp.Tables("ApprRec").Rows(intPrApp).Item("PrdID"), "Reversal")
                                If TmpXsIntParams(0) = "-1" Then
                                    TempDs = objTdll.FnXMLToDS(TmpXsIntParams(1), "")
                                    DsXsInt.Tables(0).Rows(srIntGridRows).Item("AOprtnID") = TempDs.Tables(0).Rows(0).Item("OprID")
                                    DsXsInt.Tables(0).Rows(srIntGridRows).Item("TxnProduct") = DsApp.Tables("ApprRec").Rows(intPrApp).Item("PrdID")
                                    DsXsInt.Tables(0).Rows(srIntGridRows).Item("TxnACNo") = DsApp.Tables("ApprRec").Rows(intPrApp).Item("AcctID")
                                    DsXsInt.Tables(0).Rows(srIntGridRows).Item("Option") = TempDs.Tables(0).Rows(0).Item("SetlmntID")
                                    DsXsInt.Tables(0).Rows(srIntGridRows).Item("HeadName") = TempDs.Tables(0).Rows(0).Item("HeadName")
                                    DsXsInt.Tables(0).Rows(srIntGridRows).Item("GLHeadGrp") = TempDs.Tables(0).Rows(0).Item("GLHeadGrp")
                                    DsXsInt.Tables(0).Rows(srIntGridRows).Item("VchType") = TempDs.Tables(0).Rows(0).Item("VchType")
                                    DsXsInt.Tables(0).Rows(srIntGridRows).Item("GLType") = TempDs.Tables(0).Rows(0).Item("GLType")
                                    DsXsInt.Tables(0).Rows(srIntGridRows).Item("GLHead") = TempDs.Tables(0).Rows(0).Item("GLHead")
                                    DsXsInt.Tables(0).Rows(srIntGridRows).Item("AutoCr") = TempDs.Tables(0).Rows(0).Item("AutoCr")
                                    DsXsInt.Tables(0).Rows(srIntGridRows).Item("IDHID") = TempDs.Tables(0).Rows(0).Item("IDHID")
                                    DsXsInt.Tables(0).Rows(srIntGridRows).Item("OprID") = stroprID
                                    DsXsInt.Tables(0).Rows(srIntGridRows).Item("CyID") = DsOM.Tables("LON_tInstLdgrHdr").Rows(0).Item("CyID")
                                    ' The cheque, drawee, PKID and TmpVch fields get a single
                                    ' space, while TxnJVNo and the later ID and date fields below
                                    ' get an empty string.
                                    DsXsInt.Tables(0).Rows(srIntGridRows).Item("TxnChqNo") = " "
                                    DsXsInt.Tables(0).Rows(srIntGridRows).Item("TxnChqDt") = " "
                                    DsXsInt.Tables(0).Rows(srIntGridRows).Item("TxnDraweeBnk") = " "
                                    DsXsInt.Tables(0).Rows(srIntGridRows).Item("TxnDraweeBrn") = " "
                                    DsXsInt.Tables(0).Rows(srIntGridRows).Item("TxnInFavour") = " "
                                    DsXsInt.Tables(0).Rows(srIntGridRows).Item("PKID") = " "
                                    DsXsInt.Tables(0).Rows(srIntGridRows).Item("IsIDH") = strIDHFetch
                                    DsXsInt.Tables(0).Rows(srIntGridRows).Item("GrdRecStatus") = "NI"
                                    DsXsInt.Tables(0).Rows(srIntGridRows).Item("TokenNo") = 0
                                    DsXsInt.Tables(0).Rows(srIntGridRows).Item("TmpVch") = " "
                                    DsXsInt.Tables(0).Rows(srIntGridRows).Item("TxnJVNo") = ""
                                    ' ValueDt and AvailDt both take the class-level business date
                                    ' strBusnDt, while BusnDt itself is set to an empty string
                                    ' further down.
                                    DsXsInt.Tables(0).Rows(srIntGridRows).Item("ValueDt") = strBusnDt
                                    DsXsInt.Tables(0).Rows(srIntGridRows).Item("AvailDt") = strBusnDt
                                    DsXsInt.Tables(0).Rows(srIntGridRows).Item("Purpose") = "Auto"
                                    DsXsInt.Tables(0).Rows(srIntGridRows).Item("ChargeID") = ""
                                    DsXsInt.Tables(0).Rows(srIntGridRows).Item("BRSID") = ""
                                    DsXsInt.Tables(0).Rows(srIntGridRows).Item("DTXTAOprtnID") = ""
                                    DsXsInt.Tables(0).Rows(srIntGridRows).Item("DLTXTTrnProduct") = ""
                                    DsXsInt.Tables(0).Rows(srIntGridRows).Item("DLTXTTrnACNo") = ""
                                    DsXsInt.Tables(0).Rows(srIntGridRows).Item("DLTXTTrnBranchName") = ""
                                    DsXsInt.Tables(0).Rows(srIntGridRows).Item("ExpiryDt") = ""
                                    DsXsInt.Tables(0).Rows(srIntGridRows).Item("RepayAmt") = 0.0
                                    DsXsInt.Tables(0).Rows(srIntGridRows).Item("BusnDt") = ""
                                    DsXsInt.Tables(0).Rows(srIntGridRows).Item("InsGrpID") = 0
                                    DsXsInt.Tables(0).Rows(srIntGridRows).Item("AcctName") = " "
                                    DsXsInt.Tables(0).Rows(srIntGridRows).Item("Narration") = "Oprtn. ID " & stroprID & " "
                                    ' HdrUnqID and InsGrpSlNo come from class-level state.
                                    ' InsGrpSlNo is one past TBLCONTROL's GetGridRowsCnt (a count
                                    ' of 7 gives 8), and this method does not change that count.
                                    DsXsInt.Tables(0).Rows(srIntGridRows).Item("HdrUnqID") = IntHdrCnt
                                    DsXsInt.Tables(0).Rows(srIntGridRows).Item("InsGrpSlNo") = dsLon.Tables("TBLCONTROL").Rows(0).Item("GetGridRowsCnt") + 1
                                    ' Zeroing the amounts marks the inner row as consumed. Because
                                    ' its OverDueAmt becomes 0, it fails the negative-overdue test
                                    ' if it comes up again as the outer row.
                                    DsApp.Tables("ApprRec").Rows(intPrApp).Item("OverDueAmt") = 0
                                    DsApp.Tables("ApprRec").Rows(intPrApp).Item("PendAmt") = 0
                                    DsApp.Tables("ApprRec").Rows(intPrApp).Item("CurrDueAmt") = 0
                                    DsApp.Tables("ApprRec").Rows(intPrApp).Item("CurrPendingAmt") = 0
                                    DsApp.Tables("ApprRec").Rows(intPrApp).Item("PrevDueAmt") = 0
                                    DsApp.Tables("ApprRec").Rows(intPrApp).Item("PrevPendingAmt") = 0
                                End If
                                ' Clearing this local reference does not remove anything; the row
                                ' stays in DsXsInt.
                                MainHeaddr = Nothing
                            ElseIf intPrevFlag <> 0 And dvFinancialSummary.Table.DefaultView(intDMdDdXsInt).Item("OptnTypeID") <> 1 And dvFinancialSummary.Table.DefaultView(intDMdDdXsInt).Item("OverDueAmt") < 0 And DsApp.Tables("ApprRec").Rows(intPrApp) Is dvFinancialSummary.Table.DefaultView(intDMdDdXsInt).Row Then
                                ' The target is the table's last row, which is the one this call
                                ' opened, since nothing else here adds rows. Example: opened at
                                ' 100.00, a later row with overdue -25.5 brings TxnAmount to
                                ' 125.50.
                                With DsXsInt.Tables(0).Rows(DsXsInt.Tables(0).Rows.Count - 1)
                                    ' The rounded overdue is added sign-flipped, as on opening. The row's GL
                                    ' head column for this entry is overwritten with that amount,
                                    ' not added to.
                                    .Item("TxnAmount") = .Item("TxnAmount") + Math.Round(dvFinancialSummary.Table.DefaultView(intDMdDdXsInt).Item("OverDueAmt"), 2) * -1
                                    .Item(DsApp.Tables("ApprRec").Rows(intPrApp).Item("GLHeadName")) = Math.Round(dvFinancialSummary.Table.DefaultView(intDMdDdXsInt).Item("OverDueAmt"), 2) * -1
                                End With
                            End If
                        End If
                    Next
                Next
                intPrevFlag = 0
            Catch
                Throw
            End Try



        End Function
        ''' <summary>
        ''' Capitalisation counterpart of FnFrameBO, with the same inputs, loops, one-row limit and
        ''' way of passing results back. It differs in four ways: it accepts any nonzero overdue,
        ''' keeps the amount's sign, fetches with "CAPITALISE", and takes product and account number
        ''' from the fetched settings.
        ''' </summary>
        Private Function FnFrameBO_Captz(ByVal StrUnqID As String, ByRef DsXsInt As DataSet, ByRef DsApp As DataSet,
                                            ByVal DsOM As DataSet)
            Try
                Dim intPrevFlag As Integer = 0
                Dim TempDs As New DataSet
                Dim TmpXsIntParams(2) As String
                Dim dvFinancialSummary As DataView
                Dim srGridR As DataRow
                Dim srIntGridRows As Integer
                Dim MainHeaddr As DataRow

                dvFinancialSummary = New DataView(DsApp.Tables("ApprRec"))
                ' This is the same shared DefaultView filter as in FnFrameBO, so whichever method
                ' runs last leaves its filter on ApprRec.
                dvFinancialSummary.Table.DefaultView.RowFilter = "AcctID='" & DsOM.Tables("LON_tInstLdgrHdr").Rows(0).Item("AcctID") & "' and PrdID='" & DsOM.Tables("LON_tInstLdgrHdr").Rows(0).Item("PrdID") & "' and BrID='" & DsOM.Tables("LON_tInstLdgrHdr").Rows(0).Item("BrID") & "'"

                For intDMdDdXsInt As Integer = 0 To dvFinancialSummary.Table.DefaultView.Count - 1

                    For intPrApp As Integer = 0 To DsApp.Tables("ApprRec").Rows.Count - 1

                        If DsApp.Tables("ApprRec").Rows(intPrApp).Item("BrID") = DsOM.Tables("LON_tInstLdgrHdr").Rows(0).Item("BrID") And DsApp.Tables("ApprRec").Rows(intPrApp).Item("PrdID") = DsOM.Tables("LON_tInstLdgrHdr").Rows(0).Item("PrdID") And DsApp.Tables("ApprRec").Rows(intPrApp).Item("AcctID") = DsOM.Tables("LON_tInstLdgrHdr").Rows(0).Item("AcctID") And DsApp.Tables("ApprRec").Rows(intPrApp).Item("OptnTypeID") = dvFinancialSummary.Table.DefaultView(intDMdDdXsInt).Item("OptnTypeID") Then
                            ' Opening the row and folding in below both accept any nonzero
                            ' overdue.
                            If intPrevFlag = 0 And dvFinancialSummary.Table.DefaultView(intDMdDdXsInt).Item("OptnTypeID") <> 1 And dvFinancialSummary.Table.DefaultView(intDMdDdXsInt).Item("OverDueAmt") <> 0 Then
                                ' As in FnFrameBO, the flag is set before the fetch, so only one
                                ' row can be opened per call whatever the fetch returns.
                                intPrevFlag = 2
                                srGridR = DsXsInt.Tables(0).NewRow
                                DsXsInt.Tables(0).Rows.Add(srGridR)
                                srIntGridRows = DsXsInt.Tables(0).Rows.Count - 1
                                MainHeaddr = DsXsInt.Tables(0).Rows(srIntGridRows)
                                For intPrDs As Integer = 0 To DsOprDet.Tables(0).Rows.Count - 1
                                    MainHeaddr.Item(DsOprDet.Tables(0).Rows(intPrDs).Item("GLHeadName")) = 0.0
                                Next
                                DsXsInt.Tables(0).Rows(srIntGridRows).Item("BrID") = DsApp.Tables("ApprRec").Rows(intPrApp).Item("BrID")
                                DsXsInt.Tables(0).Rows(srIntGridRows).Item("PrdID") = DsApp.Tables("ApprRec").Rows(intPrApp).Item("PrdID")
                                DsXsInt.Tables(0).Rows(srIntGridRows).Item("AcctID") = DsApp.Tables("ApprRec").Rows(intPrApp).Item("AcctID")
                                ' There is no sign flip here: an overdue of 250.456 is stored as
                                ' 250.46, and -80.204 is stored as -80.2.
                                DsXsInt.Tables(0).Rows(srIntGridRows).Item("TxnAmount") = Math.Round(dvFinancialSummary.Table.DefaultView(intDMdDdXsInt).Item("OverDueAmt"), 2)
                                DsXsInt.Tables(0).Rows(srIntGridRows).Item("TxnBranch") = strOprBrID
                                For intPrPrXsIntRows As Integer = 0 To DsApp.Tables("ApprRec").Rows.Count - 1
                                    If DsApp.Tables("ApprRec").Rows(intPrApp).Item("BrID") = DsApp.Tables("ApprRec").Rows(intPrPrXsIntRows).Item("BrID") And DsApp.Tables("ApprRec").Rows(intPrApp).Item("PrdID") = DsApp.Tables("ApprRec").Rows(intPrPrXsIntRows).Item("PrdID") And DsApp.Tables("ApprRec").Rows(intPrApp).Item("AcctID") = DsApp.Tables("ApprRec").Rows(intPrPrXsIntRows).Item("AcctID") And DsApp.Tables("ApprRec").Rows(intPrPrXsIntRows).Item("MainHead") = "Y" Then
                                        ' The main head column receives the same signed, rounded
                                        ' amount as TxnAmount.
                                        MainHeaddr.Item(DsApp.Tables("ApprRec").Rows(intPrPrXsIntRows).Item("GLHeadName")) = Math.Round(dvFinancialSummary.Table.DefaultView(intDMdDdXsInt).Item("OverDueAmt"), 2)
                                        Exit For
                                    End If
                                Next
                                ' Only a "-1" from this "CAPITALISE" fetch fills the rest of the
                                ' row and zeroes the ApprRec amounts. Any other result leaves the
                                ' row partly filled.
                                TmpXsIntParams = Fn_SAM_sGetXsIntRev(StrUnqID, strMnuId, stroprID, DsApp.Tables("ApprRec").Rows(intPrApp).Item("OptnTypeID"), DsApp.Tables("ApprRec").Rows(intPrApp).Item("PrdID"), "CAPITALISE")
                                If TmpXsIntParams(0) = "-1" Then
                                    TempDs = objTdll.FnXMLToDS(TmpXsIntParams(1), "")
                                    DsXsInt.Tables(0).Rows(srIntGridRows).Item("AOprtnID") = TempDs.Tables(0).Rows(0).Item("OprID")
                                    ' TxnProduct and TxnACNo are read from the fetched settings
                                    ' row, not from ApprRec as in FnFrameBO.
                                    DsXsInt.Tables(0).Rows(srIntGridRows).Item("TxnProduct") = TempDs.Tables(0).Rows(0).Item("TxnProduct")
                                    DsXsInt.Tables(0).Rows(srIntGridRows).Item("TxnACNo") = TempDs.Tables(0).Rows(0).Item("TxnACNo")
                                    DsXsInt.Tables(0).Rows(srIntGridRows).Item("Option") = TempDs.Tables(0).Rows(0).Item("SetlmntID")
                                    DsXsInt.Tables(0).Rows(srIntGridRows).Item("HeadName") = TempDs.Tables(0).Rows(0).Item("HeadName")
                                    DsXsInt.Tables(0).Rows(srIntGridRows).Item("GLHeadGrp") = TempDs.Tables(0).Rows(0).Item("GLHeadGrp")
                                    DsXsInt.Tables(0).Rows(srIntGridRows).Item("VchType") = TempDs.Tables(0).Rows(0).Item("VchType")
                                    DsXsInt.Tables(0).Rows(srIntGridRows).Item("GLType") = TempDs.Tables(0).Rows(0).Item("GLType")
                                    DsXsInt.Tables(0).Rows(srIntGridRows).Item("GLHead") = TempDs.Tables(0).Rows(0).Item("GLHead")
                                    DsXsInt.Tables(0).Rows(srIntGridRows).Item("AutoCr") = TempDs.Tables(0).Rows(0).Item("AutoCr")
                                    DsXsInt.Tables(0).Rows(srIntGridRows).Item("IDHID") = TempDs.Tables(0).Rows(0).Item("IDHID")
                                    DsXsInt.Tables(0).Rows(srIntGridRows).Item("OprID") = stroprID
                                    DsXsInt.Tables(0).Rows(srIntGridRows).Item("CyID") = DsOM.Tables("LON_tInstLdgrHdr").Rows(0).Item("CyID")
                                    DsXsInt.Tables(0).Rows(srIntGridRows).Item("TxnChqNo") = " "
                                    DsXsInt.Tables(0).Rows(srIntGridRows).Item("TxnChqDt") = " "
                                    DsXsInt.Tables(0).Rows(srIntGridRows).Item("TxnDraweeBnk") = " "
                                    DsXsInt.Tables(0).Rows(srIntGridRows).Item("TxnDraweeBrn") = " "
                                    DsXsInt.Tables(0).Rows(srIntGridRows).Item("TxnInFavour") = " "
                                    DsXsInt.Tables(0).Rows(srIntGridRows).Item("PKID") = " "
                                    DsXsInt.Tables(0).Rows(srIntGridRows).Item("IsIDH") = strIDHFetch
                                    DsXsInt.Tables(0).Rows(srIntGridRows).Item("GrdRecStatus") = "NI"
                                    DsXsInt.Tables(0).Rows(srIntGridRows).Item("TokenNo") = 0
                                    DsXsInt.Tables(0).Rows(srIntGridRows).Item("TmpVch") = " "
                                    DsXsInt.Tables(0).Rows(srIntGridRows).Item("TxnJVNo") = ""
                                    DsXsInt.Tables(0).Rows(srIntGridRows).Item("ValueDt") = strBusnDt
                                    DsXsInt.Tables(0).Rows(srIntGridRows).Item("AvailDt") = strBusnDt
                                    DsXsInt.Tables(0).Rows(srIntGridRows).Item("Purpose") = "Auto"
                                    DsXsInt.Tables(0).Rows(srIntGridRows).Item("ChargeID") = ""
                                    ' Unlike FnFrameBO, this method never assigns BRSID, the DLTXT
                                    ' columns, ExpiryDt, RepayAmt, BusnDt, InsGrpID or AcctName.
                                    ' They keep whatever the table's columns give a new row.
                                    DsXsInt.Tables(0).Rows(srIntGridRows).Item("Narration") = "Oprtn. ID " & stroprID & " "
                                    DsXsInt.Tables(0).Rows(srIntGridRows).Item("HdrUnqID") = IntHdrCnt
                                    DsXsInt.Tables(0).Rows(srIntGridRows).Item("InsGrpSlNo") = dsLon.Tables("TBLCONTROL").Rows(0).Item("GetGridRowsCnt") + 1
                                    ' Once OverDueAmt is 0, this inner row fails the nonzero test
                                    ' if it comes up again as the outer row.
                                    DsApp.Tables("ApprRec").Rows(intPrApp).Item("OverDueAmt") = 0
                                    DsApp.Tables("ApprRec").Rows(intPrApp).Item("PendAmt") = 0
                                    DsApp.Tables("ApprRec").Rows(intPrApp).Item("CurrDueAmt") = 0
                                    DsApp.Tables("ApprRec").Rows(intPrApp).Item("CurrPendingAmt") = 0
                                    DsApp.Tables("ApprRec").Rows(intPrApp).Item("PrevDueAmt") = 0
                                    DsApp.Tables("ApprRec").Rows(intPrApp).Item("PrevPendingAmt") = 0
                                End If
                                MainHeaddr = Nothing
                            ElseIf intPrevFlag <> 0 And dvFinancialSummary.Table.DefaultView(intDMdDdXsInt).Item("OptnTypeID") <> 1 And dvFinancialSummary.Table.DefaultView(intDMdDdXsInt).Item("OverDueAmt") <> 0 And DsApp.Tables("ApprRec").Rows(intPrApp) Is dvFinancialSummary.Table.DefaultView(intDMdDdXsInt).Row Then
                                With DsXsInt.Tables(0).Rows(DsXsInt.Tables(0).Rows.Count - 1)
                                    ' Amounts are added with their signs, so positive and negative
                                    ' overdues can offset each other. Example: an opening of
                                    ' 250.46 and a later -50.00 leave TxnAmount at 200.46, and the
                                    ' later row's head column holds -50.00.
                                    .Item("TxnAmount") = .Item("TxnAmount") + Math.Round(dvFinancialSummary.Table.DefaultView(intDMdDdXsInt).Item("OverDueAmt"), 2)
                                    .Item(DsApp.Tables("ApprRec").Rows(intPrApp).Item("GLHeadName")) = Math.Round(dvFinancialSummary.Table.DefaultView(intDMdDdXsInt).Item("OverDueAmt"), 2)
                                End With
                            End If
                        End If
                    Next
                Next
                intPrevFlag = 0
            Catch
                Throw
            End Try

        End Function
    End Class
End Namespace
