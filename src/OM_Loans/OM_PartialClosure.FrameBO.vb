' Builds automatic posting rows for a loan account's partial closure from its appraisal records in
' ApprRec. Both functions narrow ApprRec to the account named in row 0 of LON_tInstLdgrHdr. For
' the first qualifying record whose OptnTypeID is not 1, they open one new row in the first table
' of DsXsInt, fill its amount, GL head columns and posting setup from the XML returned by
' Fn_SAM_sGetXsIntRev, and zero that record's due and pending amounts. Later qualifying records
' are folded into that same row. FnFrameBO takes negative overdue amounts in "Reversal" mode with
' the sign flipped, while FnFrameBO_Captz takes any nonzero amount in "CAPITALISE" mode with the
' sign kept. Neither assigns a return value, so results come back only through the changed data
' sets, and both read class-level state such as DsOprDet, stroprID, strBusnDt and dsLon.
Imports System.Data.SqlClient
Imports System.Transactions

Imports System.Data

Imports Microsoft.VisualBasic

Imports WELNONOFRW
Imports WELNONOFRW.FRW
Imports WELNONOFRW.THEME_FRW



Namespace OM_Loans
Partial Public Class OM_PartialClosure


    'In This Funtion Recovery Of Arrears and Regular Dues Are Posted
    Private Function FnFrameBO(ByVal StrUnqID As String, ByRef DsXsInt As DataSet, ByRef DsApp As DataSet, ByVal DsOM As DataSet)
        ' The Catch rethrows unchanged, so rows already added to DsXsInt and amounts already
        ' zeroed in ApprRec stay as they are when an error escapes.
        Try
            Dim DrIntPrc As DataRow
            Dim DsIntPrc As DataSet
            Dim DvIntBo As DataView

            ' Status is the only state carried between loop passes. It is 0 until the first
            ' posting row is opened and 2 afterwards, which sends every later qualifying record
            ' into the merge branch; nothing inside the loops sets it back.
            Dim i, Status, j, k, l As Integer
            Dim strCls, strCloumn As String
            Dim strArray, strArray1, strArray2, strArray3 As String()
            Dim IntUnqID As String
            Dim objVal As Object


            Status = 0
            DsIntPrc = New DataSet
            ReDim strArray(2)

            ' The filter goes on the table's DefaultView, not on DvIntBo itself, which is why the
            ' loops read DvIntBo.Table.DefaultView. Because it sits on the shared table, the
            ' filter is still set when the function returns.
            DvIntBo = New DataView(DsApp.Tables("ApprRec")) 'Get All Records Are Captured By Class As Per The Schedle
            DvIntBo.Table.DefaultView.RowFilter = "AcctID='" & DsOM.Tables("LON_tInstLdgrHdr").Rows(0).Item("AcctID") & "' and PrdID='" & DsOM.Tables("LON_tInstLdgrHdr").Rows(0).Item("PrdID") & "' and BrID='" & DsOM.Tables("LON_tInstLdgrHdr").Rows(0).Item("BrID") & "'"

            ' The outer loop walks only the header account's records. The inner loop scans the
            ' whole table to reach the same DataRow through Rows(k), so the work grows as view
            ' rows times table rows.
            For i = 0 To DvIntBo.Table.DefaultView.Count - 1

                For k = 0 To DsApp.Tables("ApprRec").Rows.Count - 1
                    ' Row k must be view row i itself, so each row is posted once and to its
                    ' own head.
                    If DsApp.Tables("ApprRec").Rows(k).Item("BrID") = DsOM.Tables("LON_tInstLdgrHdr").Rows(0).Item("BrID") And DsApp.Tables("ApprRec").Rows(k).Item("PrdID") = DsOM.Tables("LON_tInstLdgrHdr").Rows(0).Item("PrdID") And DsApp.Tables("ApprRec").Rows(k).Item("AcctID") = DsOM.Tables("LON_tInstLdgrHdr").Rows(0).Item("AcctID") And DsApp.Tables("ApprRec").Rows(k).Item("OptnTypeID") = DvIntBo.Table.DefaultView.Item(i).Item("OptnTypeID") And DsApp.Tables("ApprRec").Rows(k) Is DvIntBo.Table.DefaultView.Item(i).Row Then

                        ' Only a record with OptnTypeID other than 1 and a negative OverDueAmt
                        ' qualifies; zero, positive and type 1 records produce nothing here.
                        If Status = 0 And DvIntBo.Table.DefaultView.Item(i).Item("OptnTypeID") <> 1 And DvIntBo.Table.DefaultView.Item(i).Item("OverDueAmt") < 0 Then 'For regular BO. Arrear bo and future so no. Liqudated so, no

                            Status = 2
                            ' The row is added before it is filled, and the With block reaches it
                            ' as the last row, so the first table of DsXsInt must already have a
                            ' column for every name written below.
                            DrIntPrc = DsXsInt.Tables(0).NewRow
                            DsXsInt.Tables(0).Rows.Add(DrIntPrc)
                            With DsXsInt.Tables(0).Rows(DsXsInt.Tables(0).Rows.Count - 1)
                                ' Every GL head column named in DsOprDet starts at 0.0, so heads
                                ' not set later read as zero rather than empty.
                                For j = 0 To DsOprDet.Tables(0).Rows.Count - 1
                                    .Item(DsOprDet.Tables(0).Rows(j).Item("GLHeadName")) = 0.0
                                Next
                                .Item("BrID") = DsApp.Tables("ApprRec").Rows(k).Item("BrID")
                                .Item("PrdID") = DsApp.Tables("ApprRec").Rows(k).Item("PrdID")
                                .Item("AcctID") = DsApp.Tables("ApprRec").Rows(k).Item("AcctID")
                                ' The amount is stored positive. Example: OverDueAmt -150.456
                                ' rounds to -150.46 and becomes TxnAmount 150.46.
                                .Item("TxnAmount") = Math.Round(DvIntBo.Table.DefaultView.Item(i).Item("OverDueAmt"), 2) * -1.0
                                .Item("TxnBranch") = strOprBrID
                                ' Only the first record of the same account flagged MainHead "Y"
                                ' gets the amount in its GL head column, and that head need not be
                                ' row k's own. If no record is flagged, no head column is set
                                ' here.
                                For j = 0 To DsApp.Tables("ApprRec").Rows.Count - 1
                                    If DsApp.Tables("ApprRec").Rows(k).Item("BrID") = DsApp.Tables("ApprRec").Rows(j).Item("BrID") And DsApp.Tables("ApprRec").Rows(k).Item("PrdID") = DsApp.Tables("ApprRec").Rows(j).Item("PrdID") And DsApp.Tables("ApprRec").Rows(k).Item("AcctID") = DsApp.Tables("ApprRec").Rows(j).Item("AcctID") And DsApp.Tables("ApprRec").Rows(j).Item("MainHead") = "Y" Then
                                        .Item(DsApp.Tables("ApprRec").Rows(j).Item("GLHeadName")) = Math.Round(DvIntBo.Table.DefaultView.Item(i).Item("OverDueAmt"), 2) * -1.0
                                        Exit For
                                    End If
                                Next

                                ' A first element of "-1" is taken as success, and the second
                                ' element holds XML that objTdll.FnXMLToDS turns into a data set;
                                ' only its first row is read. On any other result, the row stays
                                ' in DsXsInt with just the fields set above, and row k keeps its
                                ' amounts.
                                strArray = Fn_SAM_sGetXsIntRev(StrUnqID, strMnuId, stroprID, DsApp.Tables("ApprRec").Rows(k).Item("OptnTypeID"), DsApp.Tables("ApprRec").Rows(k).Item("PrdID"), "Reversal")
                                If strArray(0) = "-1" Then
                                    DsIntPrc = objTdll.FnXMLToDS(strArray(1), "")

                                    .Item("AOprtnID") = DsIntPrc.Tables(0).Rows(0).Item("OprID")
                                    ' Product and account number are copied from the appraisal
                                    ' record here, unlike the capitalisation variant.
                                    .Item("TxnProduct") = DsApp.Tables("ApprRec").Rows(k).Item("PrdID")
                                    .Item("TxnACNo") = DsApp.Tables("ApprRec").Rows(k).Item("AcctID")
                                    .Item("Option") = DsIntPrc.Tables(0).Rows(0).Item("SetlmntID")
                                    .Item("HeadName") = DsIntPrc.Tables(0).Rows(0).Item("HeadName")
                                    .Item("GLHeadGrp") = DsIntPrc.Tables(0).Rows(0).Item("GLHeadGrp")
                                    .Item("VchType") = DsIntPrc.Tables(0).Rows(0).Item("VchType")
                                    .Item("GLType") = DsIntPrc.Tables(0).Rows(0).Item("GLType")
                                    .Item("GLHead") = DsIntPrc.Tables(0).Rows(0).Item("GLHead")
                                    .Item("AutoCr") = DsIntPrc.Tables(0).Rows(0).Item("AutoCr")
                                    .Item("IDHID") = DsIntPrc.Tables(0).Rows(0).Item("IDHID")
                                    .Item("OprID") = stroprID
                                    .Item("CyID") = DsOM.Tables("LON_tInstLdgrHdr").Rows(0).Item("CyID")


                                    ' Fields with no use in an automatic posting get a single
                                    ' space, an empty string or zero, so none of these columns is
                                    ' left unset.
                                    .Item("TxnChqNo") = " "
                                    .Item("TxnChqDt") = " "
                                    .Item("TxnDraweeBnk") = " "
                                    .Item("TxnDraweeBrn") = " "
                                    .Item("TxnInFavour") = " "
                                    .Item("PKID") = " "

                                    .Item("IsIDH") = strIDHFetch
                                    .Item("GrdRecStatus") = "NI"
                                    .Item("TokenNo") = 0
                                    .Item("TmpVch") = " "
                                    .Item("TxnJVNo") = ""
                                    .Item("ValueDt") = strBusnDt
                                    .Item("AvailDt") = strBusnDt
                                    .Item("Purpose") = "Auto"
                                    .Item("ChargeID") = ""
                                    .Item("BRSID") = ""
                                    .Item("DTXTAOprtnID") = ""
                                    .Item("DLTXTTrnProduct") = ""
                                    .Item("DLTXTTrnACNo") = ""
                                    .Item("DLTXTTrnBranchName") = ""
                                    .Item("ExpiryDt") = ""
                                    .Item("RepayAmt") = 0.0
                                    .Item("BusnDt") = ""
                                    .Item("InsGrpID") = 0
                                    .Item("AcctName") = " "

                                    .Item("Narration") = "Oprtn. ID " & stroprID & " "
                                    .Item("HdrUnqID") = IntHdrCnt 'Hdr UniqueID
                                    ' The serial number is one more than the grid row count held
                                    ' in row 0 of TBLCONTROL.
                                    .Item("InsGrpSlNo") = dsLon.Tables("TBLCONTROL").Rows(0).Item("GetGridRowsCnt") + 1
                                    ' Row k's amounts are cleared once posted, so a later pass
                                    ' over the same ApprRec finds OverDueAmt 0 and skips it. The
                                    ' view filter uses only ID columns, so these writes do not
                                    ' change which rows the view holds.
                                    DsApp.Tables("ApprRec").Rows(k).Item("OverDueAmt") = 0
                                    DsApp.Tables("ApprRec").Rows(k).Item("PendAmt") = 0
                                    DsApp.Tables("ApprRec").Rows(k).Item("CurrDueAmt") = 0
                                    DsApp.Tables("ApprRec").Rows(k).Item("CurrPendingAmt") = 0
                                    DsApp.Tables("ApprRec").Rows(k).Item("PrevDueAmt") = 0
                                    DsApp.Tables("ApprRec").Rows(k).Item("PrevPendingAmt") = 0
                                End If
                            End With
                        ElseIf Status <> 0 And DvIntBo.Table.DefaultView.Item(i).Item("OptnTypeID") <> 1 And DvIntBo.Table.DefaultView.Item(i).Item("OverDueAmt") < 0 Then 'if any class have more than one 
                            With DsXsInt.Tables(0).Rows(DsXsInt.Tables(0).Rows.Count - 1)
                                .Item("TxnAmount") = .Item("TxnAmount") + Math.Round(DvIntBo.Table.DefaultView.Item(i).Item("OverDueAmt"), 2) * -1.0
                                ' The record's own GL head column is assigned, not added to. If
                                ' two records share a head, that column holds the later amount
                                ' while TxnAmount holds the sum. Records merged here keep their
                                ' amounts in ApprRec.
                                .Item(DsApp.Tables("ApprRec").Rows(k).Item("GLHeadName")) = Math.Round(DvIntBo.Table.DefaultView.Item(i).Item("OverDueAmt"), 2) * -1.0
                            End With
                        End If
                    End If
                Next
            Next
            Status = 0
        Catch
            Throw
        End Try
    End Function

    'In This Funtion Capitalisation Of Arrears and Regular Dues Are Posted
    Private Function FnFrameBO_Captz(ByVal StrUnqID As String, ByRef DsXsInt As DataSet, ByRef DsApp As DataSet, ByVal DsOM As DataSet)
        ' Same flow as FnFrameBO, but the first row is opened for any nonzero OverDueAmt and
        ' posted with its sign kept. Later matches are merged for any nonzero amount.
        Try
            ' The locals mirror FnFrameBO, and Status again marks whether the single output row is
            ' open.
            Dim DrIntPrc As DataRow
            Dim DsIntPrc As DataSet
            Dim DvIntBo As DataView

            Dim i, Status, j, k, l As Integer
            Dim strCls, strCloumn As String
            Dim strArray, strArray1, strArray2, strArray3 As String()
            Dim IntUnqID As String
            Dim objVal As Object


            Status = 0
            DsIntPrc = New DataSet
            ReDim strArray(2)

            ' As in FnFrameBO, the filter is applied to the table's DefaultView and stays set
            ' after return.
            DvIntBo = New DataView(DsApp.Tables("ApprRec")) 'Get All Records Are Captured By Class As Per The Schedle
            DvIntBo.Table.DefaultView.RowFilter = "AcctID='" & DsOM.Tables("LON_tInstLdgrHdr").Rows(0).Item("AcctID") & "' and PrdID='" & DsOM.Tables("LON_tInstLdgrHdr").Rows(0).Item("PrdID") & "' and BrID='" & DsOM.Tables("LON_tInstLdgrHdr").Rows(0).Item("BrID") & "'"

            For i = 0 To DvIntBo.Table.DefaultView.Count - 1

                For k = 0 To DsApp.Tables("ApprRec").Rows.Count - 1
                    If DsApp.Tables("ApprRec").Rows(k).Item("BrID") = DsOM.Tables("LON_tInstLdgrHdr").Rows(0).Item("BrID") And DsApp.Tables("ApprRec").Rows(k).Item("PrdID") = DsOM.Tables("LON_tInstLdgrHdr").Rows(0).Item("PrdID") And DsApp.Tables("ApprRec").Rows(k).Item("AcctID") = DsOM.Tables("LON_tInstLdgrHdr").Rows(0).Item("AcctID") And DsApp.Tables("ApprRec").Rows(k).Item("OptnTypeID") = DvIntBo.Table.DefaultView.Item(i).Item("OptnTypeID") And DsApp.Tables("ApprRec").Rows(k) Is DvIntBo.Table.DefaultView.Item(i).Row Then

                        ' Any nonzero amount qualifies, positive or negative; only zero amounts
                        ' and type 1 records are skipped.
                        If Status = 0 And DvIntBo.Table.DefaultView.Item(i).Item("OptnTypeID") <> 1 And DvIntBo.Table.DefaultView.Item(i).Item("OverDueAmt") <> 0 Then 'For regular BO. Arrear bo and future so no. Liqudated so, no

                            Status = 2
                            DrIntPrc = DsXsInt.Tables(0).NewRow
                            DsXsInt.Tables(0).Rows.Add(DrIntPrc)
                            With DsXsInt.Tables(0).Rows(DsXsInt.Tables(0).Rows.Count - 1)
                                For j = 0 To DsOprDet.Tables(0).Rows.Count - 1
                                    .Item(DsOprDet.Tables(0).Rows(j).Item("GLHeadName")) = 0.0
                                Next
                                .Item("BrID") = DsApp.Tables("ApprRec").Rows(k).Item("BrID")
                                .Item("PrdID") = DsApp.Tables("ApprRec").Rows(k).Item("PrdID")
                                .Item("AcctID") = DsApp.Tables("ApprRec").Rows(k).Item("AcctID")
                                ' The sign is kept. Example: 200.004 gives TxnAmount 200.00, and
                                ' -50 gives -50.
                                .Item("TxnAmount") = Math.Round(DvIntBo.Table.DefaultView.Item(i).Item("OverDueAmt"), 2)
                                .Item("TxnBranch") = strOprBrID
                                For j = 0 To DsApp.Tables("ApprRec").Rows.Count - 1
                                    If DsApp.Tables("ApprRec").Rows(k).Item("BrID") = DsApp.Tables("ApprRec").Rows(j).Item("BrID") And DsApp.Tables("ApprRec").Rows(k).Item("PrdID") = DsApp.Tables("ApprRec").Rows(j).Item("PrdID") And DsApp.Tables("ApprRec").Rows(k).Item("AcctID") = DsApp.Tables("ApprRec").Rows(j).Item("AcctID") And DsApp.Tables("ApprRec").Rows(j).Item("MainHead") = "Y" Then
                                        ' The main head column receives the signed amount, as
                                        ' found on the first record of the account flagged
                                        ' MainHead "Y".
                                        .Item(DsApp.Tables("ApprRec").Rows(j).Item("GLHeadName")) = Math.Round(DvIntBo.Table.DefaultView.Item(i).Item("OverDueAmt"), 2)
                                        Exit For
                                    End If
                                Next

                                ' The request is made in "CAPITALISE" mode and follows the same
                                ' "-1" success convention; on another result, the row keeps only
                                ' the fields set above.
                                strArray = Fn_SAM_sGetXsIntRev(StrUnqID, strMnuId, stroprID, DsApp.Tables("ApprRec").Rows(k).Item("OptnTypeID"), DsApp.Tables("ApprRec").Rows(k).Item("PrdID"), "CAPITALISE")
                                If strArray(0) = "-1" Then
                                    DsIntPrc = objTdll.FnXMLToDS(strArray(1), "")

                                    .Item("AOprtnID") = DsIntPrc.Tables(0).Rows(0).Item("OprID")
                                    ' Product and account number come from the returned XML rather
                                    ' than from ApprRec, so the posting goes to whatever the
                                    ' returned data names.
                                    .Item("TxnProduct") = DsIntPrc.Tables(0).Rows(0).Item("TxnProduct")
                                    .Item("TxnACNo") = DsIntPrc.Tables(0).Rows(0).Item("TxnACNo")
                                    .Item("Option") = DsIntPrc.Tables(0).Rows(0).Item("SetlmntID")
                                    .Item("HeadName") = DsIntPrc.Tables(0).Rows(0).Item("HeadName")
                                    .Item("GLHeadGrp") = DsIntPrc.Tables(0).Rows(0).Item("GLHeadGrp")
                                    .Item("VchType") = DsIntPrc.Tables(0).Rows(0).Item("VchType")
                                    .Item("GLType") = DsIntPrc.Tables(0).Rows(0).Item("GLType")
                                    .Item("GLHead") = DsIntPrc.Tables(0).Rows(0).Item("GLHead")
                                    .Item("AutoCr") = DsIntPrc.Tables(0).Rows(0).Item("AutoCr")
                                    .Item("IDHID") = DsIntPrc.Tables(0).Rows(0).Item("IDHID")
                                    .Item("OprID") = stroprID
                                    .Item("CyID") = DsOM.Tables("LON_tInstLdgrHdr").Rows(0).Item("CyID")


                                    .Item("TxnChqNo") = " "
                                    .Item("TxnChqDt") = " "
                                    .Item("TxnDraweeBnk") = " "
                                    .Item("TxnDraweeBrn") = " "
                                    .Item("TxnInFavour") = " "
                                    .Item("PKID") = " "

                                    .Item("IsIDH") = strIDHFetch
                                    .Item("GrdRecStatus") = "NI"
                                    .Item("TokenNo") = 0
                                    .Item("TmpVch") = " "
                                    .Item("TxnJVNo") = ""
                                    .Item("ValueDt") = strBusnDt
                                    .Item("AvailDt") = strBusnDt
                                    .Item("Purpose") = "Auto"
                                    ' Fewer defaults are written than in FnFrameBO. Columns such
                                    ' as RepayAmt, InsGrpID and AcctName are not assigned and keep
                                    ' the new row's initial values.
                                    .Item("ChargeID") = ""

                                    .Item("Narration") = "Oprtn. ID " & stroprID & " "
                                    .Item("HdrUnqID") = IntHdrCnt 'Hdr UniqueID
                                    .Item("InsGrpSlNo") = dsLon.Tables("TBLCONTROL").Rows(0).Item("GetGridRowsCnt") + 1
                                    ' The posted record's amounts are cleared so it is not
                                    ' capitalised again on a later pass.
                                    DsApp.Tables("ApprRec").Rows(k).Item("OverDueAmt") = 0
                                    DsApp.Tables("ApprRec").Rows(k).Item("PendAmt") = 0
                                    DsApp.Tables("ApprRec").Rows(k).Item("CurrDueAmt") = 0
                                    DsApp.Tables("ApprRec").Rows(k).Item("CurrPendingAmt") = 0
                                    DsApp.Tables("ApprRec").Rows(k).Item("PrevDueAmt") = 0
                                    DsApp.Tables("ApprRec").Rows(k).Item("PrevPendingAmt") = 0
                                End If
                            End With
                        ElseIf Status <> 0 And DvIntBo.Table.DefaultView.Item(i).Item("OptnTypeID") <> 1 And DvIntBo.Table.DefaultView.Item(i).Item("OverDueAmt") <> 0 Then 'if any class have more than one 
                            With DsXsInt.Tables(0).Rows(DsXsInt.Tables(0).Rows.Count - 1)
                                ' Amounts are summed with their signs. Example: the first record
                                ' at 120.00 opens the row, and a second at -30.00 leaves TxnAmount
                                ' at 90.00. The head column is assigned, not added to.
                                .Item("TxnAmount") = .Item("TxnAmount") + Math.Round(DvIntBo.Table.DefaultView.Item(i).Item("OverDueAmt"), 2)
                                .Item(DsApp.Tables("ApprRec").Rows(k).Item("GLHeadName")) = Math.Round(DvIntBo.Table.DefaultView.Item(i).Item("OverDueAmt"), 2)
                            End With
                        End If
                    End If
                Next
            Next
            Status = 0
        Catch
            ' Errors are rethrown unchanged, with no rollback of rows added or amounts cleared.
            Throw
        End Try
    End Function


End Class
End Namespace
