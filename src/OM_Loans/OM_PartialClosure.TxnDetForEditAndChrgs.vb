' Loads the saved transaction lines of a loan operation for editing and frames service charges for
' appropriation. FnGetTxnDetForEdit first refreshes product and approval settings on dsLon, then
' checks the record status. Only when a status row comes back does it fetch the ledger and turn
' each installment group's detail lines into one result row. Screen codes in strScrID decide which
' extra fields are copied into dsLon and the result. It leaves shared fields such as strJVNo,
' Strapprove, StrReject and the dsLon header holding values from the last group processed. The two
' charge functions ask objBnkSys for the applicable charges and store the framed appropriation as
' XML in the ActualApp column of a TBLCONTROL table.
#Region "Imports"
Imports System.Data.SqlClient
Imports WELNONO.DAL_Loans
Imports WELNONO.DAL_LOANS.DAL_TermDeposit
Imports WELNONO.DAL_WELNONO
Imports WELNONO.WELNONOGEN
Imports OM_Reports.OM_ReportDesign
#End Region

Namespace OM_Loans
Partial Public Class OM_PartialClosure

#Region "Fetch Details"
    ''' <summary>
    ''' Returns the XML of dsResult when groups were read. It returns "0" when there is no status
    ''' record or the data layer answers with a message, and "2" for operation M or "3" for
    ''' operation V when the ledger fetch yields nothing. Strapprove and StrReject are set to match
    ''' each outcome.
    ''' </summary>
    Private Function FnGetTxnDetForEdit() As String
        Try
            Dim drInst As DataRow
            Dim dvDetLon As DataView
            ' intHdrUnqID numbers transaction groups from 1, and HdrcnT counts result rows added
            ' by the loop, starting at 0. In the ledger data, table 0 (intDtlTbl) holds detail
            ' lines and table 1 (intTxnTbl) holds one row per installment group.
            Dim intHdrUnqID As Integer = 1
            Dim intDtlTbl As Integer = 0
            Dim intTxnTbl As Integer = 1
            Dim HdrcnT As Integer
            Dim strRslt(2) As String
            dsDum = New DataSet
            dsHdrDet = New DataSet
            dsResult = New DataSet
            dsHdrUnqDet = New DataSet
            Dim intTxnID As Double

            ' Only modify, U and view operations refresh product and approval settings; other
            ' operations keep whatever dsLon already holds.
            If strOperation = "M" Or strOperation = "U" Or strOperation = "V" Then
                ' strResult(0) of "-1" means the XML in strResult(1) is usable. Otherwise dsDum
                ' stays the empty DataSet created above, has no tables, and the Else branch below
                ' blanks PrdID and AppropReq.
                strResult = objDalTxn.Fn_SAM_sSelOprtnPrdID(strUniqueID, dsLon.Tables("LON_tInstLdgrHdr").Rows(0).Item("OprID"), strMnuId)
                If strResult(0) = "-1" Then dsDum = objTdll.FnXMLToDS(strResult(1), "")
                ' EVRECSTATUS is cleared whether or not the lookup returned data.
                objBnkSysGen.FnChngEntColValues(ColnEntVar, "EVRECSTATUS", "")
                ' A parsed result with tables but no rows changes nothing in dsLon.
                If dsDum.Tables.Count <> 0 Then
                    If dsDum.Tables(0).Rows.Count <> 0 Then
                        dsLon.Tables("LON_tInstLdgrHdr").Rows(0).Item("PrdID") = dsDum.Tables(0).Rows(0).Item("PrdID")
                        dsLon.Tables("TBLCONTROL").Rows(0).Item("AppropReq") = dsDum.Tables(0).Rows(0).Item("ShowApprop")
                        dsLon.Tables("LON_tInstLdgrHdr").Rows(0).Item("BrID") = strOprBrID
                        dsLon.Tables("LON_tInstLdgrHdr").Rows(0).Item("CyID") = strCyID
                        ' The operation code itself is kept as the account status in the control
                        ' row.
                        dsLon.Tables("TBLCONTROL").Rows(0).Item("AcctStsID") = strOperation
                    End If
                Else
                    ' Without lookup data, the product and the appropriation flag are reset to
                    ' empty strings rather than left at earlier values.
                    dsLon.Tables("LON_tInstLdgrHdr").Rows(0).Item("PrdID") = ""
                    dsLon.Tables("TBLCONTROL").Rows(0).Item("AppropReq") = ""
                End If
            End If

            ' OprID and InsGrpID must already be present in the header row; they feed both data
            ' layer calls below.
            With dsLon.Tables("LON_tInstLdgrHdr").Rows(0)
                stroprID = .Item("OprID")
                intInsGrp = .Item("InsGrpID")
            End With
            Dim REquest As String
            ' Maps the operation to the request flag passed to the ledger fetch: H sends "Y", V
            ' sends "V", any other operation sends "N".
            If strOperation = "H" Then
                REquest = "Y"
            ElseIf strOperation = "V" Then
                REquest = "V"
            Else
                REquest = "N"
            End If

            'REM this code is implemented to stop Sel SP from excuting in LS85 screen
            If strScrID = "LS85" Then
                strIDHFetch = "Y"
            End If
            ' Asks for the record status of this unique ID, branch, group and business date.
            ' strIDHFetch travels with it and is "Y" at least for screen LS85.
            strRslt = objDalTxn.Func_LON_sFetchRecdStat(strUniqueID, strOprBrID, intInsGrp, strBusnDt, strIDHFetch)
            ' Any first element other than "0" is treated as data to parse. The element is then
            ' normalized to "-1" or "0", so the gate below passes only when a status row really
            ' exists. For example, "1" with XML holding no tables becomes "0", and the method
            ' returns "0".
            If strRslt(0) <> "0" Then
                dsDum = objTdll.FnXMLToDS(strRslt(1), "")
                If dsDum.Tables.Count > 0 Then
                    If dsDum.Tables(0).Rows.Count > 0 Then
                        objBnkSysGen.FnChngEntColValues(ColnEntVar, "evRecModifiedStatus", dsDum.Tables(0).Rows(0).Item("SendToEdit"))
                        objBnkSysGen.FnChngEntColValues(ColnEntVar, "evModifiedBy", dsDum.Tables(0).Rows(0).Item("LstModBy"))
                        objBnkSysGen.FnChngEntColValues(ColnEntVar, "evModifiedDate", dsDum.Tables(0).Rows(0).Item("LstModDt"))
                        strRslt(0) = "-1"
                    Else
                        strRslt(0) = "0"
                    End If
                Else
                    strRslt(0) = "0"
                End If
            End If

            ' LS85 forces the modified status to "Y" after the copy above, even when no status row
            ' was found.
            If strScrID = "LS85" Then
                objBnkSysGen.FnChngEntColValues(ColnEntVar, "evRecModifiedStatus", "Y")
            End If

            ' The result table is prepared before the ledger call, so each group becomes a new row
            ' of dsResult.Tables(0).
            If strRslt(0) <> "0" Then
                FnInitResultDS()
                ' The current strJVNo is sent with the request. The loop below overwrites it with
                ' each group's TxnJVNo.
                strRslt = objDalTxn.Fn_LON_sInstLdgr_SEL(strUniqueID, strOprBrID, strMnuId, stroprID, strBusnDt, intInsGrp, REquest, strJVNo, strIDHFetch)
                If strRslt(0) <> "0" Then
                    dsDum = objTdll.FnXMLToDS(strRslt(1), "")
                    If dsDum.Tables.Count <> 0 Then
                        ' A "Msg" column on the first table marks a message reply instead of
                        ' ledger data.
                        If Not dsDum.Tables(0).Columns.Contains("Msg") Then
                            Dim j As Integer = 1
                            Dim i As Integer = 0

                            ' One pass per group row. The header fields come from the first detail
                            ' line of that group, and the amounts come from all of its lines.
                            For intRow As Integer = 0 To dsDum.Tables(intTxnTbl).Rows.Count - 1
                                dvDetLon = New DataView(dsDum.Tables(intDtlTbl))
                                ' The filter is placed on the table's DefaultView, and every read
                                ' below goes through DefaultView, so Item(0) is the first detail
                                ' line whose InsGrpSlNo matches, compared as a string. A group
                                ' with no matching line makes Item(0) raise, and the Catch
                                ' rethrows it.
                                dvDetLon.Table.DefaultView.RowFilter = "InsGrpSlNo ='" & dsDum.Tables(intTxnTbl).Rows(intRow).Item("insgrpSlno") & "'"
                                dvDetLon.RowStateFilter = DataViewRowState.ModifiedCurrent

                                Dim drHdr As DataRow
                                ' The new row is appended before it is filled, so HdrcnT equals
                                ' its index when the result table begins the loop empty.
                                drInst = dsResult.Tables(0).NewRow
                                dsResult.Tables(0).Rows.Add(drInst)
                                drHdr = dsResult.Tables(0).Rows(HdrcnT)
                                drHdr.Item("HeadName") = dvDetLon.Table.DefaultView.Item(0).Item("SetlmntName")
                                drHdr.Item("BrID") = dvDetLon.Table.DefaultView.Item(0).Item("BrID")
                                drHdr.Item("PrdID") = dvDetLon.Table.DefaultView.Item(0).Item("PrdID")
                                drHdr.Item("AcctID") = dvDetLon.Table.DefaultView.Item(0).Item("AcctID")

                                ' The dsLon header is overwritten on every pass, so after the loop
                                ' it describes the last group.
                                dsLon.Tables("LON_tInstLdgrHdr").Rows(0).Item("AcctID") = dvDetLon.Table.DefaultView.Item(0).Item("AcctID")
                                dsLon.Tables("LON_tInstLdgrHdr").Rows(0).Item("BrID") = dvDetLon.Table.DefaultView.Item(0).Item("BrID")
                                dsLon.Tables("LON_tInstLdgrHdr").Rows(0).Item("PrdID") = dvDetLon.Table.DefaultView.Item(0).Item("PrdID")
                                dsLon.Tables("LON_tInstLdgrHdr").Rows(0).Item("CyID") = dvDetLon.Table.DefaultView.Item(0).Item("CyID")
                                dsLon.Tables("LON_tInstLdgrHdr").Rows(0).Item("DAcctID") = dvDetLon.Table.DefaultView.Item(0).Item("AcctName")

                                ' LS12 copies the expiry date only if LON_tInstEnt and its
                                ' ExpiryDt column exist. The LS42, LS92 and LS90 branch writes
                                ' LON_tInstEnt without such checks.
                                If strScrID = "LS12" Then
                                    If dsLon.Tables.Contains("LON_tInstEnt") Then
                                        If dsLon.Tables("LON_tInstEnt").Columns.Contains("ExpiryDt") Then
                                            dsLon.Tables("LON_tInstEnt").Rows(0).Item("ExpiryDt") = dvDetLon.Table.DefaultView.Item(0).Item("ExpiryDt")
                                            drHdr.Item("ExpiryDt") = dvDetLon.Table.DefaultView.Item(0).Item("ExpiryDt")
                                        End If
                                    End If
                                ElseIf strScrID = "LS42" Or strScrID = "LS92" Or strScrID = "LS90" Then
                                    ' Demand start, expiry and loan amount go both into the entry
                                    ' row of dsLon and into the result row, so the edit screen and
                                    ' the saved data agree.
                                    dsLon.Tables("LON_tInstEnt").Rows(0).Item("DmdStarted") = dvDetLon.Table.DefaultView.Item(0).Item("DmdStarted")
                                    dsLon.Tables("LON_tInstEnt").Rows(0).Item("DmdStrtMnth") = dvDetLon.Table.DefaultView.Item(0).Item("DmdStrtMnth")
                                    dsLon.Tables("LON_tInstEnt").Rows(0).Item("DmdStrtYr") = dvDetLon.Table.DefaultView.Item(0).Item("DmdStrtYr")
                                    dsLon.Tables("LON_tInstEnt").Rows(0).Item("ExpiryDt") = dvDetLon.Table.DefaultView.Item(0).Item("ExpiryDt")
                                    dsLon.Tables("LON_tInstEnt").Rows(0).Item("LnAmt") = dvDetLon.Table.DefaultView.Item(0).Item("LnAmt")
                                    drHdr.Item("LnAmt") = dvDetLon.Table.DefaultView.Item(0).Item("LnAmt")
                                    drHdr.Item("BusnDt") = objBnkSysGen.FnRtnEntColValue(ColnEntVar, "evBusnsDt")
                                    drHdr.Item("InsGrpID") = intInsGrp
                                    drHdr.Item("IsRepayDt") = dvDetLon.Table.DefaultView.Item(0).Item("IsRepayDt")
                                    drHdr.Item("ChargeID") = dvDetLon.Table.DefaultView.Item(0).Item("ChargeID")
                                    drHdr.Item("DmdStarted") = dvDetLon.Table.DefaultView.Item(0).Item("DmdStarted")
                                    drHdr.Item("DmdStrtMnth") = dvDetLon.Table.DefaultView.Item(0).Item("DmdStrtMnth")
                                    drHdr.Item("DmdStrtYr") = dvDetLon.Table.DefaultView.Item(0).Item("DmdStrtYr")
                                    drHdr.Item("ExpiryDt") = dvDetLon.Table.DefaultView.Item(0).Item("ExpiryDt")

                                    ' The repayment-date flag is mirrored into the control row
                                    ' before it is tested.
                                    dsLon.Tables("TBLCONTROL").Rows(0).Item("IsRepayDt") = drHdr.Item("IsRepayDt")
                                    ' When the flag is "N", both demand-start tasks are named,
                                    ' pipe-separated. For any other value only the month task is
                                    ' set.
                                    If dsLon.Tables("TBLCONTROL").Rows(0).Item("IsRepayDt") = "N" Then
                                        objBnkSysGen.FnChngEntColValues(ColnEntVar, "evTaskName", "TskDmdStrt|TskDmdStrtMnth")
                                    Else
                                        objBnkSysGen.FnChngEntColValues(ColnEntVar, "evTaskName", "TskDmdStrtMnth")
                                    End If

                                ElseIf strScrID = "LS25" Then 'Single loan Repay/Renew/close
                                    ' For LS25, TskGrpPurp becomes "0" when a repayment date
                                    ' applies and an empty string otherwise, in both the control
                                    ' row and the result row.
                                    If dvDetLon.Table.DefaultView.Item(0).Item("IsRepayDt") = "Y" Then
                                        dsLon.Tables("TBLCONTROL").Rows(0).Item("TskGrpPurp") = "0"
                                        drHdr.Item("TskGrpPurp") = "0"
                                    Else
                                        dsLon.Tables("TBLCONTROL").Rows(0).Item("TskGrpPurp") = ""
                                        drHdr.Item("TskGrpPurp") = ""
                                    End If
                                    drHdr.Item("BusnDt") = objBnkSysGen.FnRtnEntColValue(ColnEntVar, "evBusnsDt")
                                    drHdr.Item("InsGrpID") = intInsGrp

                                ElseIf strScrID = "LS85" Then
                                    drHdr.Item("BusnDt") = objBnkSysGen.FnRtnEntColValue(ColnEntVar, "evBusnsDt")
                                    drHdr.Item("InsGrpID") = intInsGrp
                                End If

                                ' The fields from here on are filled for every screen code.
                                drHdr.Item("TxnBranch") = dvDetLon.Table.DefaultView.Item(0).Item("TxnBrID")
                                drHdr.Item("TxnProduct") = dvDetLon.Table.DefaultView.Item(0).Item("TxnPrdID")
                                drHdr.Item("TxnACNo") = dvDetLon.Table.DefaultView.Item(0).Item("TxnAcctNo")
                                drHdr.Item("TxnJVNo") = dvDetLon.Table.DefaultView.Item(0).Item("TxnJVNo")
                                ' After the loop, strJVNo holds the voucher number of the last
                                ' group read.
                                strJVNo = dvDetLon.Table.DefaultView.Item(0).Item("TxnJVNo")
                                drHdr.Item("TxnChqNo") = dvDetLon.Table.DefaultView.Item(0).Item("InstrNo")
                                ' A database null is DBNull rather than Nothing, so it also takes
                                ' this branch; Convert.ToString then yields an empty string. The
                                ' same holds for ValueDt and AvailDt below.
                                If Not IsNothing(dvDetLon.Table.DefaultView.Item(0).Item("InstrDt")) Then
                                    drHdr.Item("TxnChqDt") = Convert.ToString(dvDetLon.Table.DefaultView.Item(0).Item("InstrDt"), cul)
                                Else
                                    drHdr.Item("TxnChqDt") = dvDetLon.Table.DefaultView.Item(0).Item("InstrDt")
                                End If
                                drHdr.Item("TxnDraweeBnk") = dvDetLon.Table.DefaultView.Item(0).Item("DrawnBnk")
                                drHdr.Item("TxnDraweeBrn") = dvDetLon.Table.DefaultView.Item(0).Item("DrawnBr")
                                drHdr.Item("TxnInFavour") = dvDetLon.Table.DefaultView.Item(0).Item("TxnInFavourOf")
                                drHdr.Item("GLType") = dvDetLon.Table.DefaultView.Item(0).Item("GLHeadIdCD")
                                drHdr.Item("GLHead") = dvDetLon.Table.DefaultView.Item(0).Item("GLHead")
                                If Not IsNothing(dvDetLon.Table.DefaultView.Item(0).Item("ValueDt")) Then
                                    drHdr.Item("ValueDt") = Convert.ToString(dvDetLon.Table.DefaultView.Item(0).Item("ValueDt"), cul)
                                Else
                                    drHdr.Item("ValueDt") = dvDetLon.Table.DefaultView.Item(0).Item("ValueDt")
                                End If

                                'Value date wasn't able to display in the screen LS25
                                If strScrID = "LS25" Or strScrID = "LS12" Then
                                    ' LS25 and LS12 also copy the formatted value date into the
                                    ' dsLon header so the screen can show it.
                                    dsLon.Tables("Lon_tInstLdgrHdr").Rows(0).Item("ValueDt") = drHdr.Item("ValueDt")
                                End If

                                If Not IsNothing(dvDetLon.Table.DefaultView.Item(0).Item("AvailDt")) Then
                                    drHdr.Item("AvailDt") = Convert.ToString(dvDetLon.Table.DefaultView.Item(0).Item("AvailDt"), cul)
                                Else
                                    drHdr.Item("AvailDt") = dvDetLon.Table.DefaultView.Item(0).Item("AvailDt")
                                End If

                                drHdr.Item("Narration") = dvDetLon.Table.DefaultView.Item(0).Item("Narration")
                                drHdr.Item("Option") = dvDetLon.Table.DefaultView.Item(0).Item("SetGLHeadID")
                                drHdr.Item("PKID") = dvDetLon.Table.DefaultView.Item(0).Item("PK_ID")
                                drHdr.Item("IDHID") = dvDetLon.Table.DefaultView.Item(0).Item("IDHID")
                                drHdr.Item("AutoCr") = dvDetLon.Table.DefaultView.Item(0).Item("AutoCr")
                                drHdr.Item("GLHeadGrp") = dvDetLon.Table.DefaultView.Item(0).Item("GLHeadGrp")
                                drHdr.Item("VchType") = dvDetLon.Table.DefaultView.Item(0).Item("VchType")
                                drHdr.Item("InsGrpSlNo") = dvDetLon.Table.DefaultView.Item(0).Item("InsGrpSlNo")
                                drHdr.Item("AOprtnID") = dvDetLon.Table.DefaultView.Item(0).Item("AOprtnID")
                                drHdr.Item("DTXTAOprtnID") = dvDetLon.Table.DefaultView.Item(0).Item("DTXTAOprtnID")
                                drHdr.Item("DLTXTTrnProduct") = dvDetLon.Table.DefaultView.Item(0).Item("DLTXTTrnProduct")
                                drHdr.Item("DLTXTTrnACNo") = dvDetLon.Table.DefaultView.Item(0).Item("DLTXTTrnACNo")
                                drHdr.Item("DLTXTTrnBranchName") = dvDetLon.Table.DefaultView.Item(0).Item("DLTXTTrnBranchName")
                                drHdr.Item("BRSID") = dvDetLon.Table.DefaultView.Item(0).Item("BRDID")
                                drHdr.Item("IsIDH") = dvDetLon.Table.DefaultView.Item(0).Item("IsIDH")
                                drHdr.Item("GrdRecStatus") = dvDetLon.Table.DefaultView.Item(0).Item("GrdRecStatus")
                                drHdr.Item("TokenNo") = dvDetLon.Table.DefaultView.Item(0).Item("TokenNo")
                                ' Consecutive groups sharing a TxnID share one HdrUnqID, and a new
                                ' TxnID takes the next number. TxnIDs 10, 10, 11 get 1, 1, 2,
                                ' while 10, 11, 10 get 1, 2, 3, because only the previous row is
                                ' compared.
                                If HdrcnT = 0 Then
                                    drHdr.Item("HdrUnqID") = intHdrUnqID
                                ElseIf dvDetLon.Table.DefaultView.Item(0).Item("TxnID") = dsResult.Tables(0).Rows(HdrcnT - 1).Item("TxnID") Then
                                    drHdr.Item("HdrUnqID") = dsResult.Tables(0).Rows(HdrcnT - 1).Item("HdrUnqID")
                                Else
                                    ' The comparison reads TxnID from the previous result row,
                                    ' which was set on its own pass; the current row's TxnID is
                                    ' written just after this block.
                                    intHdrUnqID = intHdrUnqID + 1
                                    drHdr.Item("HdrUnqID") = intHdrUnqID
                                End If
                                drHdr.Item("TxnID") = dvDetLon.Table.DefaultView.Item(0).Item("TxnID")
                                drHdr.Item("FASTxnID") = dvDetLon.Table.DefaultView.Item(0).Item("FASTxnID")
                                drHdr.Item("CyID") = dvDetLon.Table.DefaultView.Item(0).Item("CyID")
                                drHdr.Item("TmpVch") = dvDetLon.Table.DefaultView.Item(0).Item("TmpVch")
                                drHdr.Item("OprID") = dvDetLon.Table.DefaultView.Item(0).Item("OprID")

                                drHdr.Item("Purpose") = dvDetLon.Table.DefaultView.Item(0).Item("Purpose")
                                drHdr.Item("AcctName") = dvDetLon.Table.DefaultView.Item(0).Item("AcctName")
                                ' intTxnID accumulates the group's amounts, so TxnAmount ends as
                                ' the group total. For lines of 100 and 25 it reads 125 after the
                                ' loop.
                                For inti = 0 To dvDetLon.Table.DefaultView.Count - 1
                                    intTxnID = intTxnID + CDbl(dvDetLon.Table.DefaultView.Item(inti).Item("TxnAmt"))
                                    drHdr.Item("TxnAmount") = intTxnID
                                    ' Each line's amount is also stored in a column named by its
                                    ' GLHeadName. The result table must have that column, or the
                                    ' assignment raises. Two lines with the same head name leave
                                    ' the later amount.
                                    drHdr.Item(dvDetLon.Table.DefaultView.Item(inti).Item("GLHeadName")) = dvDetLon.Table.DefaultView.Item(inti).Item("TxnAmt")

                                Next
                                ' Only LS25 and LS85 carry a repayment amount, taken from the
                                ' group's first line and also stored in the control row.
                                If strScrID = "LS25" Or strScrID = "LS85" Then
                                    drHdr.Item("RepayAmt") = dvDetLon.Table.DefaultView.Item(0).Item("RepayAmt")
                                    dsLon.Tables("TBLCONTROL").Rows(0).Item("RepayAmt") = dvDetLon.Table.DefaultView.Item(0).Item("RepayAmt")
                                End If
                                drHdr = Nothing
                                ' The total must start at zero for the next group. For the first
                                ' group the undeclared-value default of 0 applies.
                                intTxnID = 0
                                HdrcnT = HdrcnT + 1
                                ' Approve and reject flags are overwritten per group, so after the
                                ' loop they reflect the last group.
                                Strapprove = dvDetLon.Table.DefaultView.Item(0).Item("Approve")
                                StrReject = dvDetLon.Table.DefaultView.Item(0).Item("Reject")
                                ' FnFetchAppropDetEdit receives the view with the current group's
                                ' filter still applied to the table's DefaultView.
                                FnFetchAppropDetEdit(dvDetLon)
                            Next
                            ' Serializes the whole result dataset with FnXMLInAttrFrmt as the
                            ' method's result.
                            FnGetTxnDetForEdit = objTdll.FnXMLInAttrFrmt(dsResult)
                        Else
                            ' For a message reply, nothing is returned for editing, and both
                            ' approve and reject are off.
                            FnGetTxnDetForEdit = "0"
                            Strapprove = "N"
                            StrReject = "N"
                        End If
                    Else
                        ' An empty ledger reply (no tables) gives "2" for M and "3" for V, with
                        ' approve on. Other operations leave the result and flags unassigned here
                        ' and in the branch below.
                        If strOperation = "M" Then
                            FnGetTxnDetForEdit = "2"
                            Strapprove = "Y"
                            StrReject = "N"
                        ElseIf strOperation = "V" Then
                            FnGetTxnDetForEdit = "3"
                            Strapprove = "Y"
                            StrReject = "N"
                        End If
                    End If
                Else
                    ' Same codes as above when the ledger call itself answers "0".
                    If strOperation = "M" Then
                        FnGetTxnDetForEdit = "2"
                        Strapprove = "Y"
                        StrReject = "N"
                    ElseIf strOperation = "V" Then
                        FnGetTxnDetForEdit = "3"
                        Strapprove = "Y"
                        StrReject = "N"
                    End If
                End If
            Else
                ' No status row means there is nothing to edit.
                FnGetTxnDetForEdit = "0"
                Strapprove = "N"
                StrReject = "N"
            End If
        Catch ex As Exception
            ' Throw without an argument rethrows with the original stack trace, so callers see the
            ' failing call.
            Throw
        End Try


    End Function
#End Region

#Region "Charges Related Functions"

    ''' <summary>
    ''' Service charges for different operations
    ''' has to be collected from the linked deposit account automatically.
    ''' </summary>
    ''' <param name="StrUnqID">Unique ID</param>
    ''' <param name="Dview">Dataview of values for the respective Operations</param>
    ''' <param name="DsAppr">Dataset containing values of charges and its GL Heads for approriation into DB</param>
    Private Function Fn_SAM_sFrameChrgs(ByVal StrUnqID As String, ByVal Dview As DataView, ByRef DsAppr As DataSet) As String
        ' Leaves the function's return value unassigned; its effect is the ActualApp column of
        ' dsLon's control row and whatever FnAppendAdjChrgs does to DsAppr.
        Dim inti As Integer
        Dim strEstrstExts As String
        Try
            Dim dsInst As New DataSet, DsChrgs As New DataSet
            ' Charge parameters come from the first row of the table's DefaultView, not from Dview
            ' itself. When called after FnGetTxnDetForEdit has set a group filter, this is that
            ' group's first detail line. SetGLHeadID is passed as the settlement head.
            strEstrstExts = objBnkSys.Fn_SAM_sGetChrgs(StrUnqID, strMnuId, stroprID, _
            Dview.Table.DefaultView.Item(0).Item("SetGLHeadID"), _
            Dview.Table.DefaultView.Item(0).Item("BrID"), _
            Dview.Table.DefaultView.Item(0).Item("PrdID"), _
            Dview.Table.DefaultView.Item(0).Item("AcctID"), strBusnDt)

            ' An empty reply leaves dsInst with no tables, so ActualApp keeps its previous value.
            If Not strEstrstExts = "" Then dsInst = objTdll.FnXMLToDS(strEstrstExts, "")
            If dsInst.Tables.Count > 0 Then
                If dsInst.Tables(0).Rows.Count > 0 Then
                    For inti = 0 To dsInst.Tables(0).Rows.Count - 1
                        ' Each charge row is handed over by index together with the whole charge
                        ' set, and the returned dataset replaces DsChrgs.
                        DsChrgs = FnAppendAdjChrgs(StrUnqID, dsInst, inti, Dview.Table.DefaultView.Item(0).Item("PrdID"), DsAppr)
                        ' ActualApp is rewritten on every pass. With three charge rows,
                        ' FnAppendAdjChrgs runs three times and the XML from the pass at index 2
                        ' remains.
                        dsLon.Tables("TBLCONTROL").Rows(0).Item("ActualApp") = objTdll.FnDSToXML(DsChrgs)
                    Next
                End If
            End If

        Catch ex As Exception
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Works like Fn_SAM_sFrameChrgs, but takes branch, product and account from dsLoan's header
    ''' row and the settlement head from StrSetlmnt. It writes to dsLoan's control row instead of
    ''' the dsLon field. DsAppr is passed ByVal, so changes to its tables reach the caller but a
    ''' replaced reference would not.
    ''' </summary>
    Private Function Fn_SAM_sFrameChrgs_chl(ByVal StrUnqID As String, ByRef dsLoan As DataSet, ByVal StrSetlmnt As String, ByVal DsAppr As DataSet) As String
        Dim inti As Integer
        Dim strEstrstExts As String
        Try
            Dim dsInst As New DataSet, DsChrgs As New DataSet
            ' dsLoan must contain LON_tInstLdgrHdr and TBLCONTROL, each with at least one row.
            strEstrstExts = objBnkSys.Fn_SAM_sGetChrgs(StrUnqID, strMnuId, stroprID, _
            StrSetlmnt, _
            dsLoan.Tables("LON_tInstLdgrHdr").Rows(0).Item("BrID"), _
            dsLoan.Tables("LON_tInstLdgrHdr").Rows(0).Item("PrdID"), _
            dsLoan.Tables("LON_tInstLdgrHdr").Rows(0).Item("AcctID"), strBusnDt)

            If Not strEstrstExts = "" Then dsInst = objTdll.FnXMLToDS(strEstrstExts, "")
            If dsInst.Tables.Count > 0 Then
                If dsInst.Tables(0).Rows.Count > 0 Then
                    For inti = 0 To dsInst.Tables(0).Rows.Count - 1
                        ' The product passed for every charge row is the one in dsLoan's header,
                        ' not any value from the charge rows.
                        DsChrgs = FnAppendAdjChrgs(StrUnqID, dsInst, inti, dsLoan.Tables("LON_tInstLdgrHdr").Rows(0).Item("PrdID"), DsAppr)
                        ' As in the function above, only the XML from the last charge row survives
                        ' in ActualApp.
                        dsLoan.Tables("TBLCONTROL").Rows(0).Item("ActualApp") = objTdll.FnDSToXML(DsChrgs)
                    Next
                End If
            End If

        Catch ex As Exception
            Throw
        End Try
    End Function
#End Region

End Class
End Namespace
