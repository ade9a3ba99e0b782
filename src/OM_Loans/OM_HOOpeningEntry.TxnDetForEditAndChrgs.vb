' Rebuilds a stored installment ledger transaction so it can be edited or viewed, and frames the
' charges tied to a settlement head. FnGetTxnDetForEdit first refreshes product and approval
' flags. It then checks the record's edit status, and only if that check passes does it fetch the
' ledger detail. Each head row of the detail, with its matching detail rows, becomes one row of
' the dsResult grid, and the latest values are copied into the shared dsLon tables and the
' ColnEntVar entity columns. The function returns the grid as XML or a short status code, and sets
' Strapprove and StrReject. The two charge routines fetch the charges for one head, pass each
' charge row through FnAppendAdjChrgs, and store the serialized result in TBLCONTROL.ActualApp.
Imports System.Data.SqlClient
Imports System.EventArgs
Imports System.Resources
Imports System.Globalization
Imports WELNONO.WELNONOGEN
Imports WELNONOFRW.FRW.TTDeveloper
Imports WELNONO.DAL_Loans
Imports WELNONO.DAL_WELNONO

Namespace OM_Loans
    Partial Public Class OM_HOOpeningEntry

#Region "Functions"

        ''' <summary>
        ''' Returns one of three results: the dsResult grid as attribute-format XML; "0" when the
        ''' status check or the fetch yields nothing usable; or "2" for operation M and "3" for
        ''' operation V when the ledger fetch returns "0" or no tables. It reads the shared fields
        ''' strOperation, strScrID, strUniqueID, strOprBrID, strBusnDt and strMnuId. It expects row
        ''' 0 of dsLon's LON_tInstLdgrHdr and TBLCONTROL to exist.
        ''' </summary>
        Private Function FnGetTxnDetForEdit() As String
            Try
                ' This is a running total of transaction amounts, despite its name. It starts at
                ' 0, is summed per head and is reset after each head.
                Dim strTemp As Double
                Dim intCount As Integer
                Dim intCount1 As Integer
                Dim drRow As DataRow
                Dim DrResultDet As DataRow
                ' The index of the head table in the fetched data set. The detail rows are read
                ' from table intCount, which stays 0.
                Dim ValdHead As Integer
                Dim strarr() As String
                Dim j As Integer

                Dim drLdgr As DataRow
                ' The first transaction group gets HdrUnqID 1, and later groups count up from
                ' here.
                intCount1 = 1
                intCount = 0
                ValdHead = 1
                strarr = New String(2) {}
                ' These data sets are recreated on every call, so nothing from an earlier call is
                ' carried into this one.
                dsDum = New DataSet
                dsHdrDet = New DataSet
                dsResult = New DataSet
                dsHdrUnqDet = New DataSet

                ' Modify (M), update (U) and view (V) reload the product for the header's OprID
                ' before the detail is fetched.
                If (strOperation = "M" Or strOperation = "U" Or strOperation = "V") Then
                    strResult = objDalTxn.Fn_SAM_sSelOprtnPrdID(strUniqueID, dsLon.Tables("LON_tInstLdgrHdr").Rows(0).Item("OprID"), strMnuId)
                    ' "-1" marks success, with the XML in element 1. Any other code leaves dsDum
                    ' as the empty data set created above, which leads to the Else branch that
                    ' clears PrdID and AppropReq.
                    If (strResult(0) = "-1") Then
                        dsDum = objTdll.FnXMLToDS(strResult(1), "")
                    End If
                    ' The record status is cleared here so that later steps set it afresh.
                    objBnkSysGen.FnChngEntColValues(ColnEntVar, "EVRECSTATUS", "")


                    ' If the reply has tables but no rows, the header is left unchanged. Values
                    ' are overwritten only when a row is present, and cleared only when there are
                    ' no tables at all.
                    If dsDum.Tables.Count <> 0 Then
                        If dsDum.Tables(0).Rows.Count <> 0 Then
                            dsLon.Tables("LON_tInstLdgrHdr").Rows(0).Item("PrdID") = dsDum.Tables(0).Rows(0).Item("PrdID")
                            dsLon.Tables("TBLCONTROL").Rows(0).Item("AppropReq") = dsDum.Tables(0).Rows(0).Item("ShowApprop")
                            dsLon.Tables("LON_tInstLdgrHdr").Rows(0).Item("BrID") = strOprBrID
                            dsLon.Tables("LON_tInstLdgrHdr").Rows(0).Item("CyID") = strCyID
                            ' AcctStsID takes the operation letter itself, such as "M" or "V".
                            dsLon.Tables("TBLCONTROL").Rows(0).Item("AcctStsID") = strOperation
                        End If
                    Else
                        dsLon.Tables("LON_tInstLdgrHdr").Rows(0).Item("PrdID") = ""
                        dsLon.Tables("TBLCONTROL").Rows(0).Item("AppropReq") = ""
                    End If
                End If

                ' OprID and InsGrpID are read after the product refresh. They feed both DAL calls
                ' below, and stroprID is also used by the charge routines.
                drLdgr = dsLon.Tables("LON_tInstLdgrHdr").Rows(0)
                stroprID = drLdgr.Item("OprID")
                intInsGrp = drLdgr.Item("InsGrpID")
                drLdgr = Nothing

                Dim strSQLType As String
                ' The fetch type sent to the ledger select is chosen from the operation: H gives
                ' "Y", V gives "V", and every other operation gives "N".
                If strOperation = "H" Then
                    strSQLType = "Y"
                ElseIf strOperation = "V" Then
                    strSQLType = "V"
                Else
                    strSQLType = "N"
                End If
                ' Screen LS85 asks both DAL calls to fetch with strIDHFetch set to "Y".
                If strScrID = "LS85" Then
                    strIDHFetch = "Y"
                End If
                ' The record's edit status is checked. Element 0 is "0" when there is nothing to
                ' show, and element 1 holds XML otherwise.
                strarr = objDalTxn.Func_LON_sFetchRecdStat(strUniqueID, strOprBrID, intInsGrp, strBusnDt, strIDHFetch)
                If strarr(0) <> "0" Then
                    dsDum = objTdll.FnXMLToDS(strarr(1), "")
                    If dsDum.Tables.Count > 0 Then
                        If dsDum.Tables(0).Rows.Count > 0 Then
                            ' The edit-status fields SendToEdit, LstModBy and LstModDt from the
                            ' first row are pushed into the entity collection for the caller to
                            ' read.
                            objBnkSysGen.FnChngEntColValues(ColnEntVar, "evRecModifiedStatus", dsDum.Tables(0).Rows(0).Item("SendToEdit"))
                            objBnkSysGen.FnChngEntColValues(ColnEntVar, "evModifiedBy", dsDum.Tables(0).Rows(0).Item("LstModBy"))
                            objBnkSysGen.FnChngEntColValues(ColnEntVar, "evModifiedDate", dsDum.Tables(0).Rows(0).Item("LstModDt"))
                            ' strarr(0) is rewritten to "-1" or "0" so that the check below
                            ' depends only on whether a status row came back.
                            strarr(0) = "-1"
                        Else
                            strarr(0) = "0"
                        End If
                    Else
                        strarr(0) = "0"
                    End If
                End If

                ' For LS85 the modified status is forced to "Y", which replaces any SendToEdit
                ' value set just above.
                If strScrID = "LS85" Then
                    objBnkSysGen.FnChngEntColValues(ColnEntVar, "evRecModifiedStatus", "Y")
                End If

                ' The ledger detail is fetched only when a status row was found. Otherwise the
                ' function returns "0" and sets both approve and reject to "N".
                If strarr(0) <> "0" Then
                    FnInitResultDS()
                    ' strJVNo is passed in as it stands and is updated again inside the loop, so a
                    ' later call reuses the last JV number read here.
                    strarr = objDalTxn.Fn_LON_sInstLdgr_SEL(strUniqueID, strOprBrID, strMnuId, stroprID, strBusnDt, intInsGrp, strSQLType, strJVNo, strIDHFetch)
                    If strarr(0) <> "0" Then
                        dsDum = objTdll.FnXMLToDS(strarr(1), "")
                        If dsDum.Tables.Count <> 0 Then
                            ' A "Msg" column in the first table means the reply is a message, not
                            ' data, so the function returns "0".
                            If dsDum.Tables(0).Columns.Contains("Msg") = False Then

                                Dim intHdrFilterRows As Integer = 0
                                ' Each row of table 1 is one head, and it becomes one grid row. At
                                ' least one detail row must match each head, because index 0 of
                                ' the filtered view is read without a check.
                                For j = 0 To dsDum.Tables(ValdHead).Rows.Count - 1
                                    Dim dvDet As New DataView(dsDum.Tables(intCount))

                                    ' The serial number is compared as quoted text. For example, a
                                    ' head value of 3 gives the filter InsGrpSlNo ='3'. The reads
                                    ' below go through the table's DefaultView, which carries this
                                    ' filter.
                                    dvDet.Table.DefaultView.RowFilter = "InsGrpSlNo ='" & dsDum.Tables(ValdHead).Rows(j).Item("insgrpSlno") & "'"

                                    dvDet.RowStateFilter = DataViewRowState.ModifiedCurrent
                                    ' A new grid row is appended and then read back by position.
                                    ' This picks up the new row only if the result table is empty
                                    ' when the loop starts.
                                    DrResultDet = dsResult.Tables(0).NewRow()
                                    dsResult.Tables(0).Rows.Add(DrResultDet)
                                    drRow = dsResult.Tables(0).Rows(intHdrFilterRows)

                                    drRow("HeadName") = dvDet.Table.DefaultView(0).Item("SetlmntName")
                                    drRow("BrID") = dvDet.Table.DefaultView(0).Item("BrID")
                                    drRow("PrdID") = dvDet.Table.DefaultView(0).Item("PrdID")
                                    drRow("AcctID") = dvDet.Table.DefaultView(0).Item("AcctID")


                                    ' The dsLon header is overwritten on every pass, so after the
                                    ' loop it holds the values of the last head.
                                    dsLon.Tables("LON_tInstLdgrHdr").Rows(0).Item("AcctID") = dvDet.Table.DefaultView(0).Item("AcctID")

                                    dsLon.Tables("LON_tInstLdgrHdr").Rows(0).Item("BrID") = dvDet.Table.DefaultView(0).Item("BrID")
                                    dsLon.Tables("LON_tInstLdgrHdr").Rows(0).Item("PrdID") = dvDet.Table.DefaultView(0).Item("PrdID")
                                    dsLon.Tables("LON_tInstLdgrHdr").Rows(0).Item("CyID") = dvDet.Table.DefaultView(0).Item("CyID")

                                    ' DAcctID receives the account name, not an ID.
                                    dsLon.Tables("LON_tInstLdgrHdr").Rows(0).Item("DAcctID") = dvDet.Table.DefaultView(0).Item("AcctName")
                                    ' Which extra fields are copied depends on the screen: LS12
                                    ' copies the expiry date, LS42, LS92 and LS90 copy the
                                    ' demand-start and loan fields, and LS25 and LS85 copy the
                                    ' business date and group.
                                    If strScrID = "LS12" Then
                                        ' Both the table and the column are checked first, so LS12
                                        ' forms without ExpiryDt skip this copy.
                                        If dsLon.Tables.Contains("LON_tInstEnt") = True Then
                                            If dsLon.Tables("LON_tInstEnt").Columns.Contains("ExpiryDt") = True Then
                                                dsLon.Tables("LON_tInstEnt").Rows(0).Item("ExpiryDt") = dvDet.Table.DefaultView(0).Item("ExpiryDt")
                                                drRow.Item("ExpiryDt") = dvDet.Table.DefaultView(0).Item("ExpiryDt")
                                            End If
                                        End If
                                    ElseIf strScrID = "LS42" Or strScrID = "LS92" Or strScrID = "LS90" Then
                                        dsLon.Tables("LON_tInstEnt").Rows(0).Item("DmdStarted") = dvDet.Table.DefaultView(0).Item("DmdStarted")
                                        dsLon.Tables("LON_tInstEnt").Rows(0).Item("DmdStrtMnth") = dvDet.Table.DefaultView(0).Item("DmdStrtMnth")
                                        dsLon.Tables("LON_tInstEnt").Rows(0).Item("DmdStrtYr") = dvDet.Table.DefaultView(0).Item("DmdStrtYr")
                                        dsLon.Tables("LON_tInstEnt").Rows(0).Item("ExpiryDt") = dvDet.Table.DefaultView(0).Item("ExpiryDt")
                                        dsLon.Tables("LON_tInstEnt").Rows(0).Item("LnAmt") = dvDet.Table.DefaultView(0).Item("LnAmt")


                                        drRow.Item("LnAmt") = dvDet.Table.DefaultView(0).Item("LnAmt")
                                        drRow.Item("BusnDt") = objBnkSysGen.FnRtnEntColValue(ColnEntVar, "evBusnsDt")
                                        drRow.Item("InsGrpID") = intInsGrp
                                        drRow.Item("IsRepayDt") = dvDet.Table.DefaultView(0).Item("IsRepayDt")
                                        drRow.Item("ChargeID") = dvDet.Table.DefaultView(0).Item("ChargeID")

                                        drRow.Item("DmdStarted") = dvDet.Table.DefaultView(0).Item("DmdStarted")
                                        drRow.Item("DmdStrtMnth") = dvDet.Table.DefaultView(0).Item("DmdStrtMnth")
                                        drRow.Item("DmdStrtYr") = dvDet.Table.DefaultView(0).Item("DmdStrtYr")
                                        drRow.Item("ExpiryDt") = dvDet.Table.DefaultView(0).Item("ExpiryDt")
                                        ' The repay-date flag decides which tasks are set. "N"
                                        ' sets both demand-start tasks, and any other value sets
                                        ' only the month task.
                                        dsLon.Tables("TBLCONTROL").Rows(0).Item("IsRepayDt") = drRow.Item("IsRepayDt")
                                        If dsLon.Tables("TBLCONTROL").Rows(0).Item("IsRepayDt") = "N" Then
                                            objBnkSysGen.FnChngEntColValues(ColnEntVar, "evTaskName", "TskDmdStrt|TskDmdStrtMnth")
                                        Else
                                            objBnkSysGen.FnChngEntColValues(ColnEntVar, "evTaskName", "TskDmdStrtMnth")
                                        End If
                                    ElseIf strScrID = "LS25" Then
                                        ' A repay-date head sets TskGrpPurp to "0" in both the
                                        ' control row and the grid row. Other heads set it to an
                                        ' empty string.
                                        If dvDet.Table.DefaultView(0).Item("IsRepayDt") = "Y" Then
                                            dsLon.Tables("TBLCONTROL").Rows(0).Item("TskGrpPurp") = "0"
                                            drRow.Item("TskGrpPurp") = "0"
                                        Else
                                            dsLon.Tables("TBLCONTROL").Rows(0).Item("TskGrpPurp") = ""
                                            drRow.Item("TskGrpPurp") = ""
                                        End If
                                        drRow.Item("BusnDt") = objBnkSysGen.FnRtnEntColValue(ColnEntVar, "evBusnsDt")
                                        drRow.Item("InsGrpID") = intInsGrp
                                    ElseIf strScrID = "LS85" Then
                                        drRow.Item("BusnDt") = objBnkSysGen.FnRtnEntColValue(ColnEntVar, "evBusnsDt")
                                        drRow.Item("InsGrpID") = intInsGrp
                                    End If
                                    drRow.Item("TxnBranch") = dvDet.Table.DefaultView(0).Item("TxnBrID")
                                    drRow.Item("TxnProduct") = dvDet.Table.DefaultView(0).Item("TxnPrdID")
                                    drRow.Item("TxnACNo") = dvDet.Table.DefaultView(0).Item("TxnAcctNo")
                                    drRow.Item("TxnJVNo") = dvDet.Table.DefaultView(0).Item("TxnJVNo")
                                    ' The last JV number read is kept in the shared field.
                                    strJVNo = dvDet.Table.DefaultView(0).Item("TxnJVNo")
                                    drRow.Item("TxnChqNo") = dvDet.Table.DefaultView(0).Item("InstrNo")

                                    If Not IsNothing(dvDet.Table.DefaultView(0).Item("InstrDt")) Then
                                        ' The instrument date is turned into text with the cul
                                        ' culture, so the grid holds a formatted string.
                                        drRow.Item("TxnChqDt") = Convert.ToString(dvDet.Table.DefaultView(0).Item("InstrDt"), cul)
                                    Else
                                        drRow.Item("TxnChqDt") = dvDet.Table.DefaultView(0).Item("InstrDt")
                                    End If

                                    drRow.Item("TxnDraweeBnk") = dvDet.Table.DefaultView(0).Item("DrawnBnk")
                                    drRow.Item("TxnDraweeBrn") = dvDet.Table.DefaultView(0).Item("DrawnBr")
                                    drRow.Item("TxnInFavour") = dvDet.Table.DefaultView(0).Item("TxnInFavourOf")
                                    drRow.Item("GLType") = dvDet.Table.DefaultView(0).Item("GLHeadIdCD")
                                    drRow.Item("GLHead") = dvDet.Table.DefaultView(0).Item("GLHead")

                                    If Not IsNothing(dvDet.Table.DefaultView(0).Item("ValueDt")) Then
                                        drRow.Item("ValueDt") = Convert.ToString(dvDet.Table.DefaultView(0).Item("ValueDt"), cul)
                                    Else
                                        drRow.Item("ValueDt") = dvDet.Table.DefaultView(0).Item("ValueDt")
                                    End If

                                    ' Only LS25 and LS12 copy the value date back to the header
                                    ' row.
                                    If strScrID = "LS25" Or strScrID = "LS12" Then
                                        dsLon.Tables("Lon_tInstLdgrHdr").Rows(0).Item("ValueDt") = drRow.Item("ValueDt")
                                    End If
                                    If Not IsNothing(dvDet.Table.DefaultView(0).Item("AvailDt")) Then
                                        drRow.Item("AvailDt") = Convert.ToString(dvDet.Table.DefaultView(0).Item("AvailDt"), cul)
                                    Else
                                        drRow.Item("AvailDt") = dvDet.Table.DefaultView(0).Item("AvailDt")
                                    End If
                                    drRow.Item("Narration") = dvDet.Table.DefaultView(0).Item("Narration")

                                    drRow.Item("Option") = dvDet.Table.DefaultView(0).Item("SetGLHeadID")
                                    drRow.Item("PKID") = dvDet.Table.DefaultView(0).Item("PK_ID")
                                    drRow.Item("IDHID") = dvDet.Table.DefaultView(0).Item("IDHID")
                                    drRow.Item("AutoCr") = dvDet.Table.DefaultView(0).Item("AutoCr")
                                    drRow.Item("GLHeadGrp") = dvDet.Table.DefaultView(0).Item("GLHeadGrp")
                                    drRow.Item("VchType") = dvDet.Table.DefaultView(0).Item("VchType")
                                    drRow.Item("InsGrpSlNo") = dvDet.Table.DefaultView(0).Item("InsGrpSlNo")
                                    drRow.Item("AOprtnID") = dvDet.Table.DefaultView(0).Item("AOprtnID")
                                    drRow.Item("DTXTAOprtnID") = dvDet.Table.DefaultView(0).Item("DTXTAOprtnID")
                                    drRow.Item("DLTXTTrnProduct") = dvDet.Table.DefaultView(0).Item("DLTXTTrnProduct")
                                    drRow.Item("DLTXTTrnACNo") = dvDet.Table.DefaultView(0).Item("DLTXTTrnACNo")
                                    drRow.Item("DLTXTTrnBranchName") = dvDet.Table.DefaultView(0).Item("DLTXTTrnBranchName")
                                    drRow.Item("BRSID") = dvDet.Table.DefaultView(0).Item("BRDID")

                                    drRow.Item("IsIDH") = dvDet.Table.DefaultView(0).Item("IsIDH")
                                    drRow.Item("GrdRecStatus") = dvDet.Table.DefaultView(0).Item("GrdRecStatus")

                                    drRow.Item("TokenNo") = dvDet.Table.DefaultView(0).Item("TokenNo")

                                    ' Consecutive heads with the same TxnID share a group number,
                                    ' and a change of TxnID starts the next one. For example,
                                    ' TxnIDs 10, 10, 11 give 1, 1, 2, while 10, 11, 10 give 1, 2,
                                    ' 3, because only the row just before is compared.
                                    If intHdrFilterRows = 0 Then
                                        drRow.Item("HdrUnqID") = intCount1
                                    Else
                                        ' This works because grid rows are created in order: row
                                        ' intHdrFilterRows - 1 is always the previous head.
                                        If dvDet.Table.DefaultView(0).Item("TxnID") = dsResult.Tables(0).Rows(intHdrFilterRows - 1).Item("TxnID") Then
                                            drRow.Item("HdrUnqID") = dsResult.Tables(0).Rows(intHdrFilterRows - 1).Item("HdrUnqID")
                                        Else
                                            intCount1 = intCount1 + 1
                                            drRow.Item("HdrUnqID") = intCount1
                                        End If
                                    End If
                                    drRow.Item("TxnID") = dvDet.Table.DefaultView(0).Item("TxnID")
                                    drRow.Item("FASTxnID") = dvDet.Table.DefaultView(0).Item("FASTxnID")
                                    drRow.Item("CyID") = dvDet.Table.DefaultView(0).Item("CyID")
                                    drRow.Item("TmpVch") = dvDet.Table.DefaultView(0).Item("TmpVch")
                                    drRow.Item("OprID") = dvDet.Table.DefaultView(0).Item("OprID")
                                    drRow.Item("Purpose") = dvDet.Table.DefaultView(0).Item("Purpose")
                                    drRow.Item("AcctName") = dvDet.Table.DefaultView(0).Item("AcctName")
                                    ' All detail rows that match this head are summed into
                                    ' TxnAmount. For example, amounts 100 and 25.5 give 125.5.
                                    ' Each amount is also written into the grid column named by
                                    ' its GLHeadName, so that column must already exist in the
                                    ' result table.
                                    For inti = 0 To dvDet.Table.DefaultView.Count - 1
                                        strTemp = strTemp + CDbl(dvDet.Table.DefaultView(inti).Item("TxnAmt"))
                                        drRow.Item("TxnAmount") = strTemp
                                        drRow.Item(dvDet.Table.DefaultView(inti).Item("GLHeadName")) = dvDet.Table.DefaultView(inti).Item("TxnAmt")
                                    Next

                                    ' The repayment amount is copied only for LS25 and LS85, and
                                    ' it goes to both the grid row and the control row.
                                    If strScrID = "LS25" Or strScrID = "LS85" Then
                                        drRow.Item("RepayAmt") = dvDet.Table.DefaultView(0).Item("RepayAmt")
                                        dsLon.Tables("TBLCONTROL").Rows(0).Item("RepayAmt") = dvDet.Table.DefaultView(0).Item("RepayAmt")
                                    End If
                                    drRow = Nothing

                                    ' The total is reset here so that the next head starts from
                                    ' zero.
                                    strTemp = 0
                                    intHdrFilterRows = intHdrFilterRows + 1

                                    ' The approve and reject flags are overwritten by every head,
                                    ' so the last head decides what the caller sees.
                                    Strapprove = dvDet.Table.DefaultView(0).Item("Approve")
                                    StrReject = dvDet.Table.DefaultView(0).Item("Reject")

                                    ' The filtered view for this head is passed on, still carrying
                                    ' this head's filter.
                                    FnFetchAppropDetEdit(dvDet)
                                Next
                                ' The grid is returned only after every head has been processed.
                                FnGetTxnDetForEdit = objTdll.FnXMLInAttrFrmt(dsResult)
                            Else
                                FnGetTxnDetForEdit = "0"
                                Strapprove = "N"
                                StrReject = "N"
                            End If
                        Else
                            ' An empty reply gives "2" for modify and "3" for view, and in both
                            ' cases approval is allowed and rejection is not.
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
                        ' When the ledger select itself returns "0", the codes and flags are the
                        ' same as for an empty reply.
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
                    FnGetTxnDetForEdit = "0"
                    Strapprove = "N"
                    StrReject = "N"
                End If
            Catch expection As Exception
                ' The exception is rethrown unchanged with its original stack, so the caller
                ' handles it.
                Throw
            End Try
        End Function

        ''' <summary>
        ''' Frames the charges for the head in the given view, using the SetGLHeadID, BrID, PrdID
        ''' and AcctID of its first row. The result goes into dsLon's TBLCONTROL.ActualApp, and
        ''' DsAppr is passed through to FnAppendAdjChrgs for each charge.
        ''' </summary>
        Private Function Fn_SAM_sFrameChrgs(ByVal StrUnqID As String, ByVal Dview As DataView, ByRef DsAppr As DataSet) As String
            Try
                Dim i As Integer
                Dim DsChrgs As New DataSet
                Dim DsAdjChg As New DataSet
                Dim strChrgResult As String


                strChrgResult = objBnkSys.Fn_SAM_sGetChrgs(StrUnqID, strMnuId, stroprID, Dview.Table.DefaultView(0).Item("SetGLHeadID"), Dview.Table.DefaultView(0).Item("BrID"), Dview.Table.DefaultView(0).Item("PrdID"), Dview.Table.DefaultView(0).Item("AcctID"), strBusnDt)
                ' An empty reply leaves DsChrgs as an empty data set, so the loop is skipped and
                ' ActualApp is not touched.
                If strChrgResult <> "" Then
                    DsChrgs = objTdll.FnXMLToDS(strChrgResult, "")
                End If

                If DsChrgs.Tables.Count > 0 Then
                    If DsChrgs.Tables(0).Rows.Count > 0 Then
                        ' Each charge row is adjusted in turn. ActualApp is overwritten on every
                        ' pass, so it ends up holding the XML from the last row.
                        For i = 0 To DsChrgs.Tables(0).Rows.Count - 1
                            ' The row index i tells FnAppendAdjChrgs which charge in DsChrgs to
                            ' work on, and the product comes from the head's first row.
                            DsAdjChg = FnAppendAdjChrgs(StrUnqID, DsChrgs, i, Dview.Table.DefaultView(0).Item("PrdID"), DsAppr)
                            dsLon.Tables("TBLCONTROL").Rows(0).Item("ActualApp") = objTdll.FnDSToXML(DsAdjChg)
                        Next i
                    End If
                End If

            Catch expection As Exception
                ' Errors are passed to the caller unchanged.
                Throw
            End Try
        End Function

        ''' <summary>
        ''' Does the same as Fn_SAM_sFrameChrgs, but takes the settlement head as a string and the
        ''' branch, product and account from the header row of the data set passed in. It writes
        ''' ActualApp to that data set's TBLCONTROL, not to dsLon.
        ''' </summary>
        Private Function Fn_SAM_sFrameChrgs_chl(ByVal StrUnqID As String, ByRef dsLoanData As DataSet, ByVal StrSetlmnt As String, ByVal DsAppr As DataSet) As String
            Try
                Dim i As Integer
                Dim DsChrgs As New DataSet
                Dim DsAdjChg As New DataSet
                Dim strChrgResult As String

                ' dsLoanData must contain LON_tInstLdgrHdr and TBLCONTROL, each with a row 0.
                strChrgResult = objBnkSys.Fn_SAM_sGetChrgs(StrUnqID, strMnuId, stroprID, StrSetlmnt, dsLoanData.Tables("LON_tInstLdgrHdr").Rows(0).Item("BrID"), dsLoanData.Tables("LON_tInstLdgrHdr").Rows(0).Item("PrdID"), dsLoanData.Tables("LON_tInstLdgrHdr").Rows(0).Item("AcctID"), strBusnDt)
                ' As in the view-based routine, an empty charge reply skips the loop.
                If strChrgResult <> "" Then
                    DsChrgs = objTdll.FnXMLToDS(strChrgResult, "")
                End If

                If DsChrgs.Tables.Count > 0 Then
                    If DsChrgs.Tables(0).Rows.Count > 0 Then
                        ' ActualApp is rewritten for each charge row, so the last row's adjusted
                        ' set is the one kept.
                        For i = 0 To DsChrgs.Tables(0).Rows.Count - 1
                            DsAdjChg = FnAppendAdjChrgs(StrUnqID, DsChrgs, i, dsLoanData.Tables("LON_tInstLdgrHdr").Rows(0).Item("PrdID"), DsAppr)
                            dsLoanData.Tables("TBLCONTROL").Rows(0).Item("ActualApp") = objTdll.FnDSToXML(DsAdjChg)
                        Next i
                    End If
                End If
            Catch expection As Exception
                ' Failures are rethrown to the caller without changes.
                Throw
            End Try
        End Function

#End Region

    End Class

End Namespace
