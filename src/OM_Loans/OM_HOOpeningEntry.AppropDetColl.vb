' Rebuilds the appropriation XML kept in the TBLCONTROL row of dsLon for the loan account in the
' LON_tInstLdgrHdr row. It looks up the operation type for the header's operation, fetches pending
' amounts through ObjApprptn.FnGetODAmt_Colln, and reduces each returned ApprRec row by the
' OptnAmt already stored for the same branch, product, account and operation type, found by
' FnFindApprRow. When ActualApp already holds XML, that account's old rows are removed first and
' the new rows are spliced in, so other accounts' rows are kept. The method writes PendingApp and
' ActualApp back before returning.
Imports WELNONO.DAL_Loans
Imports WELNONO.DALAppropriation
Imports WELNONO.IDGenerator
Imports WELNONO.DALIDGenerator
Imports WELNONO.DAL_ComServices
Imports WELNONO.ApplnInfrastructure


Namespace OM_Loans
Partial Public Class OM_HOOpeningEntry


    ''' <summary>
    ''' Needs dsLon to hold at least one row in TBLCONTROL and in LON_tInstLdgrHdr, with
    ''' strUniqueID, strScrID and strBusnDt already set. Returns "-1" after rebuilding ActualApp.
    ''' Returns the first cell of a one-column result after clearing both fields. When ActualApp is
    ''' empty and the fetch gives no tables or no rows, no Return is reached, so the caller gets
    ''' Nothing.
    ''' </summary>
    Private Function FnFetchAppropDetColl() As String
        Try
            Dim dsPend As New DataSet()
            Dim dsAcc As New DataSet()
            Dim dsAcc1 As New DataSet
            Dim dvActualApp As DataView
            Dim i As Int32
            Dim AppropDesc(2) As String
            Dim rowIdx As Integer
            Dim rowMaxIdx As Integer
            Dim deletedValue As Double
            Dim deletedValue1 As String
            Dim drAcc1 As DataRow
            ' PendingApp is written back unchanged on every rebuilding path. Only the one-column
            ' path clears it.
            strPendingApp = dsLon.Tables("TBLCONTROL").Rows(0).Item("PendingApp")
            strActualApp = dsLon.Tables("TBLCONTROL").Rows(0).Item("ActualApp")

            stroprID = dsLon.Tables("LON_tInstLdgrHdr").Rows(0).Item("OprID")
            ' Element 1 of the returned array is XML. Its first row supplies the OprtnType passed
            ' to the fetch below.
            AppropDesc = objDalTxn.FnSelOprtnType(strUniqueID, stroprID)
            dsOprtn = objTdll.FnXMLToDS(AppropDesc(1), "")
            OprtnType = dsOprtn.Tables(0).Rows(0).Item("OprtnType")
            strPrdID = dsOprtn.Tables(0).Rows(0).Item("PrdID")
            If strActualApp <> "" Then
                dsAcc = objTdll.FnXMLToDS(strActualApp, "")
                dvActualApp = New DataView(dsAcc.Tables(0))
                ' The filter counts stored rows for the header's account, product and branch. The
                ' removal loop below runs only when at least one exists.
                dvActualApp.Table.DefaultView.RowFilter = ("AcctID='" & dsLon.Tables("LON_tInstLdgrHdr").Rows(0).Item("AcctID") & "' and PrdID='" & dsLon.Tables("LON_tInstLdgrHdr").Rows(0).Item("PrdID") & "' and BrID='" & dsLon.Tables("LON_tInstLdgrHdr").Rows(0).Item("BrID") & "'")
                If dvActualApp.Table.DefaultView.Count > 0 Then
                    rowMaxIdx = dsAcc.Tables(0).Rows.Count - 1
                    For rowIdx = 0 To rowMaxIdx
                        ' VB evaluates the For upper bound once, so lowering rowMaxIdx does not
                        ' shorten the loop. This guard stops it instead. Example: with rows A, B,
                        ' C where A matches, A is removed, rowIdx drops to -1 and rowMaxIdx to 1.
                        ' Next rechecks index 0, which is now B, and the guard exits after index
                        ' 1.
                        If rowIdx > rowMaxIdx Then Exit For
                        If dsAcc.Tables(0).Rows(rowIdx).Item("BrID") = dsLon.Tables("LON_tInstLdgrHdr").Rows(0).Item("BrID") And dsAcc.Tables(0).Rows(rowIdx).Item("PrdID") = dsLon.Tables("LON_tInstLdgrHdr").Rows(0).Item("PrdID") And dsAcc.Tables(0).Rows(rowIdx).Item("AcctID") = dsLon.Tables("LON_tInstLdgrHdr").Rows(0).Item("AcctID") And rowIdx < rowMaxIdx Then
                            dsAcc.Tables(0).Rows.RemoveAt(rowIdx)
                            rowIdx = rowIdx - 1
                            rowMaxIdx = rowMaxIdx - 1
                        ElseIf dsAcc.Tables(0).Rows(rowIdx).Item("BrID") = dsLon.Tables("LON_tInstLdgrHdr").Rows(0).Item("BrID") And dsAcc.Tables(0).Rows(rowIdx).Item("PrdID") = dsLon.Tables("LON_tInstLdgrHdr").Rows(0).Item("PrdID") And dsAcc.Tables(0).Rows(rowIdx).Item("AcctID") = dsLon.Tables("LON_tInstLdgrHdr").Rows(0).Item("AcctID") And rowIdx = rowMaxIdx Then
                            dsAcc.Tables(0).Rows.RemoveAt(rowIdx)
                            Exit For
                        End If
                    Next
                    ' dsAcc1 is parsed from the unmodified XML, so it still holds the removed rows
                    ' whose OptnAmt is subtracted below. ActualApp becomes the remaining rows, or
                    ' "" when none remain.
                    If dsAcc.Tables(0).Rows.Count > 0 Then
                        dsAcc1 = objTdll.FnXMLToDS(strActualApp, "")
                        strActualApp = objTdll.FnDSToXML(dsAcc)
                    Else
                        dsAcc1 = objTdll.FnXMLToDS(strActualApp, "")
                        strActualApp = ""
                    End If
                End If

                ' Screens LS12 and LS25 pass the header's ValueDt as the second date. Every other
                ' screen passes strBusnDt for both dates.
                If strScrID = "LS12" Or strScrID = "LS25" Then
                    dsPend = objTdll.FnXMLToDS(ObjApprptn.FnGetODAmt_Colln(strUniqueID, dsLon.Tables("LON_tInstLdgrHdr").Rows(0).Item("AcctID"), dsLon.Tables("LON_tInstLdgrHdr").Rows(0).Item("PrdID"), dsLon.Tables("LON_tInstLdgrHdr").Rows(0).Item("BrID"), dsLon.Tables("LON_tInstLdgrHdr").Rows(0).Item("OprID"), strBusnDt, dsLon.Tables("LON_tInstLdgrHdr").Rows(0).Item("ValueDt"), OprtnType, dsLon.Tables("TBLCONTROL").Rows(0).Item("RepayAmt")), "")
                Else
                    dsPend = objTdll.FnXMLToDS(ObjApprptn.FnGetODAmt_Colln(strUniqueID, dsLon.Tables("LON_tInstLdgrHdr").Rows(0).Item("AcctID"), dsLon.Tables("LON_tInstLdgrHdr").Rows(0).Item("PrdID"), dsLon.Tables("LON_tInstLdgrHdr").Rows(0).Item("BrID"), dsLon.Tables("LON_tInstLdgrHdr").Rows(0).Item("OprID"), strBusnDt, strBusnDt, OprtnType, dsLon.Tables("TBLCONTROL").Rows(0).Item("RepayAmt")), "")
                End If

                ' On LS85 the fetched rows go through Fn_SAM_sFrameChrgs_chl before being reduced.
                If strScrID = "LS85" Then
                    Fn_SAM_sFrameChrgs_chl(strUniqueID, dsLon, "BCSH", dsPend)
                End If

                For i = 0 To dsPend.Tables("ApprRec").Rows.Count - 1
                    ' A row is reduced only when the stored rows hold one with the same branch,
                    ' product, account and operation type.
                    drAcc1 = FnFindApprRow(dsAcc1, dsPend.Tables("ApprRec").Rows(i))
                    If Not drAcc1 Is Nothing Then
                        ' The stored amount is taken from PrevPendingAmt first, and any remainder
                        ' from CurrPendingAmt. Example: OptnAmt 150, PrevPendingAmt 100,
                        ' CurrPendingAmt 80 gives Prev 0 and remainder 50, then Curr 30, so
                        ' PendAmt is 30.
                        deletedValue = Math.Round(CDbl(drAcc1.Item("OptnAmt")), 2)
                        dsPend.Tables("ApprRec").Rows(i).Item("OptnAmt") = Math.Round(CDbl(drAcc1.Item("OptnAmt")), 2)
                        If deletedValue <= Math.Round(dsPend.Tables("ApprRec").Rows(i).Item("PrevPendingAmt"), 2) Then
                            dsPend.Tables("ApprRec").Rows(i).Item("PrevPendingAmt") = Math.Round(dsPend.Tables("ApprRec").Rows(i).Item("PrevPendingAmt"), 2) - deletedValue
                            deletedValue = 0.0
                        Else : deletedValue = deletedValue - Math.Round(dsPend.Tables("ApprRec").Rows(i).Item("PrevPendingAmt"), 2)
                            dsPend.Tables("ApprRec").Rows(i).Item("PrevPendingAmt") = 0
                        End If
                        ' When the remainder also exceeds CurrPendingAmt, both become 0 and the
                        ' excess is dropped.
                        If deletedValue <= Math.Round(dsPend.Tables("ApprRec").Rows(i).Item("CurrPendingAmt"), 2) Then
                            dsPend.Tables("ApprRec").Rows(i).Item("CurrPendingAmt") = Math.Round(dsPend.Tables("ApprRec").Rows(i).Item("CurrPendingAmt"), 2) - deletedValue
                            deletedValue = 0.0
                        Else : dsPend.Tables("ApprRec").Rows(i).Item("CurrPendingAmt") = 0
                        End If
                    End If
                    ' PendAmt is recomputed for every row, matched or not, from the two rounded
                    ' parts.
                    dsPend.Tables("ApprRec").Rows(i).Item("PendAmt") = Math.Round(dsPend.Tables("ApprRec").Rows(i).Item("PrevPendingAmt"), 2) + Math.Round(dsPend.Tables("ApprRec").Rows(i).Item("CurrPendingAmt"), 2)
                Next
                ' ActualApp is empty here only when every stored row belonged to this account. The
                ' new rows then replace it whole.
                If strActualApp = "" Then
                    strActualApp = strActualApp + objTdll.FnXMLInAttrFrmt(dsPend)
                    dsLon.Tables("TBLCONTROL").Rows(0).Item("PendingApp") = strPendingApp
                    dsLon.Tables("TBLCONTROL").Rows(0).Item("ActualApp") = strActualApp
                    Return "-1"
                Else
                    If dsAcc.Tables(0).Rows.Count = 0 Then
                        strActualApp = objTdll.FnXMLInAttrFrmt(dsPend)
                    Else

                        ' Appends the new rows by removing the opening tag from the new XML and
                        ' putting it where the existing closing tag was. The result keeps one root
                        ' closed by the new fragment's own "</Apprptn>". This works only if
                        ' "</Apprptn>" occurs once in ActualApp and the new XML opens with exactly
                        ' "<Apprptn>".
                        deletedValue1 = objTdll.FnXMLInAttrFrmt(dsPend)
                        deletedValue1 = deletedValue1.Replace("<Apprptn>", "")
                        strActualApp = strActualApp.Replace("</Apprptn>", deletedValue1)
                    End If
                    dsLon.Tables("TBLCONTROL").Rows(0).Item("PendingApp") = strPendingApp
                    dsLon.Tables("TBLCONTROL").Rows(0).Item("ActualApp") = strActualApp
                    Return "-1"
                End If
            Else
                ' No XML is stored yet, so the rows are fetched with the same date rule as above.
                If strScrID = "LS12" Or strScrID = "LS25" Then
                    dsPend = objTdll.FnXMLToDS(ObjApprptn.FnGetODAmt_Colln(strUniqueID, dsLon.Tables("LON_tInstLdgrHdr").Rows(0).Item("AcctID"), dsLon.Tables("LON_tInstLdgrHdr").Rows(0).Item("PrdID"), dsLon.Tables("LON_tInstLdgrHdr").Rows(0).Item("BrID"), dsLon.Tables("LON_tInstLdgrHdr").Rows(0).Item("OprID"), strBusnDt, dsLon.Tables("LON_tInstLdgrHdr").Rows(0).Item("ValueDt"), OprtnType, dsLon.Tables("TBLCONTROL").Rows(0).Item("RepayAmt")), "")
                Else
                    dsPend = objTdll.FnXMLToDS(ObjApprptn.FnGetODAmt_Colln(strUniqueID, dsLon.Tables("LON_tInstLdgrHdr").Rows(0).Item("AcctID"), dsLon.Tables("LON_tInstLdgrHdr").Rows(0).Item("PrdID"), dsLon.Tables("LON_tInstLdgrHdr").Rows(0).Item("BrID"), dsLon.Tables("LON_tInstLdgrHdr").Rows(0).Item("OprID"), strBusnDt, strBusnDt, OprtnType, dsLon.Tables("TBLCONTROL").Rows(0).Item("RepayAmt")), "")
                End If
                If dsPend.Tables.Count <> 0 Then
                    If dsPend.Tables(0).Rows.Count <> 0 Then
                        ' A result with a single column is not processed as ApprRec rows. Its
                        ' first cell is returned instead.
                        If dsPend.Tables(0).Columns.Count <> 1 Then
                            If strScrID = "LS85" Then
                                Fn_SAM_sFrameChrgs_chl(strUniqueID, dsLon, "BCSH", dsPend)
                            End If
                            For i = 0 To dsPend.Tables("ApprRec").Rows.Count - 1
                                ' dsAcc1 is still the empty DataSet created at the top, so
                                ' FnFindApprRow returns Nothing here. The loop then only
                                ' recomputes PendAmt.
                                drAcc1 = FnFindApprRow(dsAcc1, dsPend.Tables("ApprRec").Rows(i))
                                If Not drAcc1 Is Nothing Then
                                    deletedValue = Math.Round(drAcc1.Item("OptnAmt"), 2)
                                    dsPend.Tables("ApprRec").Rows(i).Item("OptnAmt") = Math.Round(drAcc1.Item("OptnAmt"), 2)
                                    If deletedValue <= Math.Round(dsPend.Tables("ApprRec").Rows(i).Item("PrevPendingAmt"), 2) Then
                                        dsPend.Tables("ApprRec").Rows(i).Item("PrevPendingAmt") = Math.Round(dsPend.Tables("ApprRec").Rows(i).Item("PrevPendingAmt"), 2) - deletedValue
                                        deletedValue = 0.0
                                    Else
                                        dsPend.Tables("ApprRec").Rows(i).Item("PrevPendingAmt") = 0
                                    End If
                                    If deletedValue <= Math.Round(dsPend.Tables("ApprRec").Rows(i).Item("CurrPendingAmt"), 2) Then
                                        dsPend.Tables("ApprRec").Rows(i).Item("CurrPendingAmt") = Math.Round(dsPend.Tables("ApprRec").Rows(i).Item("CurrPendingAmt"), 2) - deletedValue
                                        deletedValue = 0.0
                                    Else
                                        dsPend.Tables("ApprRec").Rows(i).Item("CurrPendingAmt") = 0
                                    End If
                                End If
                                dsPend.Tables("ApprRec").Rows(i).Item("PendAmt") = Math.Round(dsPend.Tables("ApprRec").Rows(i).Item("PrevPendingAmt"), 2) + Math.Round(dsPend.Tables("ApprRec").Rows(i).Item("CurrPendingAmt"), 2)
                            Next
                            ' With nothing stored before, the new XML becomes ActualApp as a
                            ' whole.
                            strActualApp = objTdll.FnXMLInAttrFrmt(dsPend)
                            dsLon.Tables("TBLCONTROL").Rows(0).Item("PendingApp") = strPendingApp
                            dsLon.Tables("TBLCONTROL").Rows(0).Item("ActualApp") = strActualApp
                            Return "-1"
                        Else
                            dsLon.Tables("TBLCONTROL").Rows(0).Item("PendingApp") = ""
                            dsLon.Tables("TBLCONTROL").Rows(0).Item("ActualApp") = ""
                            Return dsPend.Tables(0).Rows(0).Item(0)
                        End If
                    End If
                End If
            End If

        Catch Ex As Exception
            ' Rethrows with the original stack trace. This method's own writes to PendingApp and
            ' ActualApp come just before each Return, so a failure before them leaves those fields
            ' unchanged.
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Returns the ApprRec row of dsAppr with the same branch, product, account and operation
    ''' type as drPend, or Nothing when there is none.
    ''' </summary>
    Private Function FnFindApprRow(ByVal dsAppr As DataSet, ByVal drPend As DataRow) As DataRow
        ' A DataSet without an ApprRec table, such as the empty one used when no XML was stored,
        ' matches nothing.
        If Not dsAppr.Tables.Contains("ApprRec") Then Return Nothing
        For Each drAppr As DataRow In dsAppr.Tables("ApprRec").Rows
            ' The first matching row is returned, so any later duplicate with the same four keys
            ' is ignored. With And, all four comparisons are evaluated every time.
            If drAppr.Item("BrID") = drPend.Item("BrID") And drAppr.Item("PrdID") = drPend.Item("PrdID") And drAppr.Item("AcctID") = drPend.Item("AcctID") And drAppr.Item("OptnTypeID") = drPend.Item("OptnTypeID") Then
                Return drAppr
            End If
        Next
        Return Nothing
    End Function

End Class
End Namespace
