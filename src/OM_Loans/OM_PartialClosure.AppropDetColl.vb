' Rebuilds the appropriation XML kept in the loan DataSet's TBLCONTROL row for the account named
' in the installment ledger header. FnFetchAppropDetColl first removes any entries already stored
' for that account. It then fetches fresh overdue amounts from ObjApprptn and uses FnFindBatchRow
' to pair each fresh row with the removed entry for the same branch, product, account and
' operation type. The earlier OptnAmt is set off against the previous pending amount first, then
' the current one, and the result is merged into ActualApp beside other accounts' entries. Class
' fields such as strActualApp, OprtnType and strPrdID are set here and shared with the rest of the
' class.
Imports WELNONOFRW

Namespace OM_Loans
Partial Public Class OM_PartialClosure
#Region "Appropriation"
    ''' <summary>
    ''' Returns -1 (as the String "-1") after storing new XML, and the first cell of a one-column
    ''' fetch result in that case. When the fetch gives no table or no rows it returns Nothing and
    ''' leaves TBLCONTROL unchanged.
    ''' </summary>
    Private Function FnFetchAppropDetColl() As String
        Dim dsODAmt, dsappr As DataSet, dsApprTBatch As DataSet
        Dim dvAppr As DataView
        Dim iRowCount As Integer
        Dim drBatch As DataRow
        '10/07/2005
        Dim dblCurAmt As Double
        Dim strQuery As String
        Try
            dsODAmt = New DataSet
            dsappr = New DataSet
            dsApprTBatch = New DataSet
            Dim arrStr(2) As String
            ' PendingApp is held in a class field and written back to TBLCONTROL on every exit
            ' that stores ActualApp.
            strPendingApp = CStr(dsLon.Tables("TBLCONTROL").Rows(0).Item("PendingApp"))
            strActualApp = CStr(dsLon.Tables("TBLCONTROL").Rows(0).Item("ActualApp"))

            stroprID = CStr(dsLon.Tables("LON_tInstLdgrHdr").Rows(0).Item("OprID"))

            '17/10/2005
            arrStr = objDalTxn.FnSelOprtnType(strUniqueID, stroprID)
            ' Element 1 of the returned array holds the XML that supplies OprtnType and PrdID for
            ' the ledger header's operation.
            dsOprtn = objTdll.FnXMLToDS(arrStr(1), "")

            '30/06/2004
            OprtnType = CStr(dsOprtn.Tables(0).Rows(0).Item("OprtnType"))

            '04/10/2005
            strPrdID = CStr(dsOprtn.Tables(0).Rows(0).Item("PrdID"))

            If strActualApp <> "" Then '07/07/2004
                dsappr = objTdll.FnXMLToDS(strActualApp, "")
                dvAppr = New DataView(dsappr.Tables(0))
                ' The filter is set on the table's DefaultView, and that view's Count decides
                ' whether the account already has stored entries. When it has none, dsApprTBatch
                ' stays an empty DataSet and no earlier amounts are applied.
                dvAppr.Table.DefaultView.RowFilter = "AcctID='" & dsLon.Tables("LON_tInstLdgrHdr").Rows(0).Item("AcctID") & "' and PrdID='" & dsLon.Tables("LON_tInstLdgrHdr").Rows(0).Item("PrdID") & "' and BrID='" & dsLon.Tables("LON_tInstLdgrHdr").Rows(0).Item("BrID") & "'"
                If dvAppr.Table.DefaultView.Count > 0 Then
                    For iRowCount = 0 To dsappr.Tables(0).Rows.Count - 1
                        If iRowCount > dsappr.Tables(0).Rows.Count - 1 Then Exit For
                        ' Removal matches on branch, product and account only, so entries of every
                        ' operation type for the account are dropped.
                        If dsappr.Tables(0).Rows(iRowCount).Item("BrID") = dsLon.Tables("LON_tInstLdgrHdr").Rows(0).Item("BrID") And dsappr.Tables(0).Rows(iRowCount).Item("PrdID") = dsLon.Tables("LON_tInstLdgrHdr").Rows(0).Item("PrdID") And dsappr.Tables(0).Rows(iRowCount).Item("AcctID") = dsLon.Tables("LON_tInstLdgrHdr").Rows(0).Item("AcctID") And iRowCount < dsappr.Tables(0).Rows.Count - 1 Then
                            dsappr.Tables(0).Rows.RemoveAt(iRowCount)
                            iRowCount = iRowCount - 1
                        ElseIf dsappr.Tables(0).Rows(iRowCount).Item("BrID") = dsLon.Tables("LON_tInstLdgrHdr").Rows(0).Item("BrID") And dsappr.Tables(0).Rows(iRowCount).Item("PrdID") = dsLon.Tables("LON_tInstLdgrHdr").Rows(0).Item("PrdID") And dsappr.Tables(0).Rows(iRowCount).Item("AcctID") = dsLon.Tables("LON_tInstLdgrHdr").Rows(0).Item("AcctID") And iRowCount = dsappr.Tables(0).Rows.Count - 1 Then
                            ' A match at the last index is removed and the loop ends, since no row
                            ' follows it.
                            dsappr.Tables(0).Rows.RemoveAt(iRowCount)
                            Exit For
                        End If
                    Next
                    ' dsApprTBatch gets the full original XML, including the entries just removed,
                    ' because those carry the OptnAmt values applied below. strActualApp keeps
                    ' only other accounts' entries, or becomes empty when none remain.
                    If dsappr.Tables(0).Rows.Count > 0 Then
                        dsApprTBatch = objTdll.FnXMLToDS(strActualApp, "")
                        strActualApp = objTdll.FnDSToXML(dsappr)
                    Else
                        dsApprTBatch = objTdll.FnXMLToDS(strActualApp, "") '08/04/2005
                        strActualApp = ""
                    End If
                End If
                ' LS12 and LS25 pass the ledger header's ValueDt as the second date; every other
                ' screen passes the business date for both.
                If strScrID = "LS12" Or strScrID = "LS25" Then
                    dsODAmt = objTdll.FnXMLToDS(ObjApprptn.FnGetODAmt_Colln(strUniqueID, dsLon.Tables("LON_tInstLdgrHdr").Rows(0).Item("AcctID"), dsLon.Tables("LON_tInstLdgrHdr").Rows(0).Item("PrdID"), dsLon.Tables("LON_tInstLdgrHdr").Rows(0).Item("BrID"), dsLon.Tables("LON_tInstLdgrHdr").Rows(0).Item("OprID"), strBusnDt, dsLon.Tables("LON_tInstLdgrHdr").Rows(0).Item("ValueDt"), OprtnType, dsLon.Tables("TBLCONTROL").Rows(0).Item("RepayAmt")), "")
                Else
                    dsODAmt = objTdll.FnXMLToDS(ObjApprptn.FnGetODAmt_Colln(strUniqueID, dsLon.Tables("LON_tInstLdgrHdr").Rows(0).Item("AcctID"), dsLon.Tables("LON_tInstLdgrHdr").Rows(0).Item("PrdID"), dsLon.Tables("LON_tInstLdgrHdr").Rows(0).Item("BrID"), dsLon.Tables("LON_tInstLdgrHdr").Rows(0).Item("OprID"), strBusnDt, strBusnDt, OprtnType, dsLon.Tables("TBLCONTROL").Rows(0).Item("RepayAmt")), "")
                End If

                ' For LS85, Fn_SAM_sFrameChrgs_chl runs on dsODAmt before the allocation loop, so
                ' any rows it changes or adds are allocated as well.
                If strScrID = "LS85" Then
                    Call Fn_SAM_sFrameChrgs_chl(strUniqueID, dsLon, "BCSH", dsODAmt)
                End If

                ' Rows are matched on branch, product, account and operation type, so the batch
                ' may list its rows in any order.
                For iRowCount = 0 To dsODAmt.Tables("ApprRec").Rows.Count - 1
                    drBatch = FnFindBatchRow(dsApprTBatch, dsODAmt.Tables("ApprRec").Rows(iRowCount))
                    If Not drBatch Is Nothing Then
                        'START - 10/07/2005
                        dblCurAmt = Math.Round(CDbl(drBatch.Item("OptnAmt")), 2)

                        dsODAmt.Tables("ApprRec").Rows(iRowCount).Item("OptnAmt") = Math.Round(CDbl(drBatch.Item("OptnAmt")), 2)

                        If dblCurAmt <= Math.Round(CDbl(dsODAmt.Tables("ApprRec").Rows(iRowCount).Item("PrevPendingAmt")), 2) Then
                            dsODAmt.Tables("ApprRec").Rows(iRowCount).Item("PrevPendingAmt") = Math.Round(CDbl(dsODAmt.Tables("ApprRec").Rows(iRowCount).Item("PrevPendingAmt")), 2) - dblCurAmt
                            dblCurAmt = 0
                        Else
                            dblCurAmt = dblCurAmt - Math.Round(CDbl(dsODAmt.Tables("ApprRec").Rows(iRowCount).Item("PrevPendingAmt")), 2)
                            dsODAmt.Tables("ApprRec").Rows(iRowCount).Item("PrevPendingAmt") = 0
                        End If

                        If dblCurAmt <= Math.Round(CDbl(dsODAmt.Tables("ApprRec").Rows(iRowCount).Item("CurrPendingAmt")), 2) Then
                            dsODAmt.Tables("ApprRec").Rows(iRowCount).Item("CurrPendingAmt") = Math.Round(CDbl(dsODAmt.Tables("ApprRec").Rows(iRowCount).Item("CurrPendingAmt")), 2) - dblCurAmt
                            dblCurAmt = 0
                        Else
                            ' Any amount above both pending values stays in dblCurAmt and is not
                            ' stored. dblCurAmt is reassigned for the next matched row, so it does
                            ' not carry over.
                            dsODAmt.Tables("ApprRec").Rows(iRowCount).Item("CurrPendingAmt") = 0
                        End If
                    End If

                    ' PendAmt is recomputed for every row, matched or not, as the sum of the two
                    ' rounded pending amounts.
                    dsODAmt.Tables("ApprRec").Rows(iRowCount).Item("PendAmt") = Math.Round(CDbl(dsODAmt.Tables("ApprRec").Rows(iRowCount).Item("PrevPendingAmt")), 2) + Math.Round(CDbl(dsODAmt.Tables("ApprRec").Rows(iRowCount).Item("CurrPendingAmt")), 2)
                Next

                ' An empty strActualApp here means every stored entry belonged to this account, so
                ' the fresh XML replaces it outright.
                If strActualApp = "" Then
                    strActualApp = strActualApp & objTdll.FnXMLInAttrFrmt(dsODAmt)
                    dsLon.Tables("TBLCONTROL").Rows(0).Item("PendingApp") = strPendingApp
                    dsLon.Tables("TBLCONTROL").Rows(0).Item("ActualApp") = strActualApp
                    ' The Function's String return type turns -1 into "-1".
                    Return -1
                ElseIf dsappr.Tables(0).Rows.Count = 0 Then
                    ' Reached when the parsed table held no rows at all, so there is nothing to
                    ' merge with.
                    strActualApp = objTdll.FnXMLInAttrFrmt(dsODAmt) '06/07/2004
                Else
                    ' Merging drops the new XML's opening <Apprptn> tag and puts the rest in place
                    ' of the stored closing tag. Example: "<Apprptn><ApprRec A/></Apprptn>" merged
                    ' with "<Apprptn><ApprRec B/></Apprptn>" gives "<Apprptn><ApprRec A/><ApprRec
                    ' B/></Apprptn>". This relies on both strings using exactly those root tags.
                    strQuery = objTdll.FnXMLInAttrFrmt(dsODAmt).Replace("<Apprptn>", "")
                    strActualApp = strActualApp.Replace("</Apprptn>", strQuery)
                End If
                dsLon.Tables("TBLCONTROL").Rows(0).Item("PendingApp") = strPendingApp
                dsLon.Tables("TBLCONTROL").Rows(0).Item("ActualApp") = strActualApp
                Return -1

            Else

                ' With no stored appropriation the same fetch runs, and dsApprTBatch remains an
                ' empty DataSet.
                If strScrID = "LS12" Or strScrID = "LS25" Then
                    dsODAmt = objTdll.FnXMLToDS(ObjApprptn.FnGetODAmt_Colln(strUniqueID, dsLon.Tables("LON_tInstLdgrHdr").Rows(0).Item("AcctID"), dsLon.Tables("LON_tInstLdgrHdr").Rows(0).Item("PrdID"), dsLon.Tables("LON_tInstLdgrHdr").Rows(0).Item("BrID"), dsLon.Tables("LON_tInstLdgrHdr").Rows(0).Item("OprID"), strBusnDt, dsLon.Tables("LON_tInstLdgrHdr").Rows(0).Item("ValueDt"), OprtnType, dsLon.Tables("TBLCONTROL").Rows(0).Item("RepayAmt")), "")
                Else
                    dsODAmt = objTdll.FnXMLToDS(ObjApprptn.FnGetODAmt_Colln(strUniqueID, dsLon.Tables("LON_tInstLdgrHdr").Rows(0).Item("AcctID"), dsLon.Tables("LON_tInstLdgrHdr").Rows(0).Item("PrdID"), dsLon.Tables("LON_tInstLdgrHdr").Rows(0).Item("BrID"), dsLon.Tables("LON_tInstLdgrHdr").Rows(0).Item("OprID"), strBusnDt, strBusnDt, OprtnType, dsLon.Tables("TBLCONTROL").Rows(0).Item("RepayAmt")), "")
                End If
                If dsODAmt.Tables.Count <> 0 Then
                    If dsODAmt.Tables(0).Rows.Count <> 0 Then
                        ' A single-column first table is treated as a value to return rather than
                        ' appropriation rows. When the table or its rows are missing, no branch
                        ' returns and TBLCONTROL is untouched.
                        If dsODAmt.Tables(0).Columns.Count <> 1 Then
                            If strScrID = "LS85" Then
                                Call Fn_SAM_sFrameChrgs_chl(strUniqueID, dsLon, "BCSH", dsODAmt)
                            End If

                            ' dsApprTBatch has no ApprRec table on this path, so FnFindBatchRow
                            ' returns Nothing for every row and the loop only sets PendAmt.
                            For iRowCount = 0 To dsODAmt.Tables("ApprRec").Rows.Count - 1
                                drBatch = FnFindBatchRow(dsApprTBatch, dsODAmt.Tables("ApprRec").Rows(iRowCount))
                                If Not drBatch Is Nothing Then
                                    'START - 10/07/2005
                                    dblCurAmt = Math.Round(CDbl(drBatch.Item("OptnAmt")), 2)

                                    dsODAmt.Tables("ApprRec").Rows(iRowCount).Item("OptnAmt") = Math.Round(CDbl(drBatch.Item("OptnAmt")), 2)

                                    If dblCurAmt <= Math.Round(CDbl(dsODAmt.Tables("ApprRec").Rows(iRowCount).Item("PrevPendingAmt")), 2) Then
                                        dsODAmt.Tables("ApprRec").Rows(iRowCount).Item("PrevPendingAmt") = Math.Round(CDbl(dsODAmt.Tables("ApprRec").Rows(iRowCount).Item("PrevPendingAmt")), 2) - dblCurAmt
                                        dblCurAmt = 0
                                    Else
                                        dblCurAmt = dblCurAmt - Math.Round(CDbl(dsODAmt.Tables("ApprRec").Rows(iRowCount).Item("PrevPendingAmt")), 2)
                                        dsODAmt.Tables("ApprRec").Rows(iRowCount).Item("PrevPendingAmt") = 0
                                    End If

                                    If dblCurAmt <= Math.Round(CDbl(dsODAmt.Tables("ApprRec").Rows(iRowCount).Item("CurrPendingAmt")), 2) Then
                                        dsODAmt.Tables("ApprRec").Rows(iRowCount).Item("CurrPendingAmt") = Math.Round(CDbl(dsODAmt.Tables("ApprRec").Rows(iRowCount).Item("CurrPendingAmt")), 2) - dblCurAmt
                                        dblCurAmt = 0
                                    Else
                                        dsODAmt.Tables("ApprRec").Rows(iRowCount).Item("CurrPendingAmt") = 0
                                    End If
                                End If
                                dsODAmt.Tables("ApprRec").Rows(iRowCount).Item("PendAmt") = Math.Round(CDbl(dsODAmt.Tables("ApprRec").Rows(iRowCount).Item("PrevPendingAmt")), 2) + Math.Round(CDbl(dsODAmt.Tables("ApprRec").Rows(iRowCount).Item("CurrPendingAmt")), 2)
                            Next
                            strActualApp = objTdll.FnXMLInAttrFrmt(dsODAmt) '06/07/2004
                            dsLon.Tables("TBLCONTROL").Rows(0).Item("PendingApp") = strPendingApp
                            dsLon.Tables("TBLCONTROL").Rows(0).Item("ActualApp") = strActualApp
                            Return -1
                        Else
                            ' Both stored strings are cleared and the first cell of that table is
                            ' returned.
                            dsLon.Tables("TBLCONTROL").Rows(0).Item("PendingApp") = ""
                            dsLon.Tables("TBLCONTROL").Rows(0).Item("ActualApp") = ""
                            Return dsODAmt.Tables(0).Rows(0).Item(0)
                        End If
                    End If
                End If
            End If
        Catch
            ' Rethrows with the original stack trace. Nothing is rolled back, so fields set before
            ' the failure keep their new values.
            Throw

        End Try
    End Function

    ''' <summary>
    ''' Returns the batched row with the same branch, product, account and operation type as
    ''' drOD, or Nothing when the batch holds none.
    ''' </summary>
    Private Function FnFindBatchRow(ByVal dsBatch As DataSet, ByVal drOD As DataRow) As DataRow
        ' An empty batch DataSet, as left when the account had no stored entries, yields Nothing.
        If Not dsBatch.Tables.Contains("ApprRec") Then Return Nothing
        For Each drRow As DataRow In dsBatch.Tables("ApprRec").Rows
            ' OptnTypeID is added to the three keys used for removal, and the first matching row
            ' is returned. Object values are compared with late-bound equality, and all four tests
            ' run because And does not short-circuit.
            If drRow.Item("BrID") = drOD.Item("BrID") And drRow.Item("PrdID") = drOD.Item("PrdID") And drRow.Item("AcctID") = drOD.Item("AcctID") And drRow.Item("OptnTypeID") = drOD.Item("OptnTypeID") Then
                Return drRow
            End If
        Next
        Return Nothing
    End Function
#End Region

End Class
End Namespace
