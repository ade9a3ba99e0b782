' Approves one pending instalment-ledger transaction inside a single ReadCommitted database
' transaction. The parent and approval-status checks decide whether work goes ahead, and each
' later step reports a status string in element 0 of a two-part array. For screens LS42, LS92 and
' LS90, demand, loan-amount, first-disbursement and per-account repayment schedule rows are
' written before the ledger entry is approved. Any sub-step returning "0" clears one shared flag,
' which stops the ledger approval and forces a rollback. Every call shares the connection and
' transaction keyed by strUniqueID, and the outcome is returned as XML built from dsLon and the
' collected messages.
Imports TTDataAccess.FRW
Imports System.Data.SqlClient
Imports System.Math
Imports DAL_INTACCTS.INTACCTS
Imports DAL_LOANS.LOANS
Imports System.Data.Odbc
Imports BL_INTACCTS.INTACCTS
Imports WELNONOFRW.FRW

Namespace OM_Loans
Partial Public Class OM_PartialClosure

#Region "Data Manipulation Section"

    ''' <summary>
    ''' Returns a string array whose element 0 is "-1" when the transaction was committed and "0"
    ''' when it was rolled back, and whose element 1 is the screen XML. AllowOverride is passed only
    ''' to FnApproveInstLdgrEntry. The method reads and writes class-level state such as
    ''' strUniqueID, strScrID, strBsnsXML, strBusnDt, intInsGrp, dsLon, strMsgID and StrErrMsg.
    ''' </summary>
    Private Function FnApproveTransDet(ByVal StrXML As String, ByVal AllowOverride As Boolean) As Object
        Try
            ' StrParentDtl is reused for the result of almost every call, with element 0 as the
            ' status and element 1 as XML or a message. Whatever status it holds at the end
            ' decides between commit and rollback.
            Dim StrParentDtl(2) As String
            Dim StrRetValue(2) As String
            Dim strDistAcct As String
            Dim objRetValue() As String = New String(4) {}
            Dim StrDtls() As String = New String(2) {}
            Dim DSInsGrp As New DataSet
            Dim DSDistAcct As New DataSet
            Dim DsDynamicPartGrid As New DataSet
            Dim DtUserDefCntrl As New DataSet
            Dim dsSchild As New DataSet
            Dim intcnt As Integer
            Dim dv As DataView
            ' Starts True, and any step that returns "0" sets it to False. Once it is False, the
            ' ledger approval is skipped, status becomes "0" and the transaction rolls back, while
            ' later steps still run and can add their own messages.
            Dim intialLimit As Boolean = True
            Dim dsRepayDet As New DataSet
            Dim dsIRxml As New DataSet
            Dim StrSlabROIDtl() As String
            Dim IRID As String
            Dim Irsrc As String
            Dim strMsgDesc As String
            Dim strIstAmt As String
            Dim strIstPrin As String
            Dim strIstInt As String
            Dim strRestAmt As String
            Dim strRestPrin As String
            Dim strRestInt As String

            ' Marks the control row's transaction source before any database work. This change
            ' stays in dsLon even on rollback, so it appears in the returned XML either way.
            dsLon.Tables("TBLCONTROL").Rows(0)("TxnSrc") = "M"
            strConn = objBConfg.GetCnStr
            ' The connection and transaction are registered under strUniqueID, and every data call
            ' below passes the same key so all writes share one transaction. The Finally block
            ' closes the connection whatever the outcome.
            objTxn.FuncCreateConnection(strUniqueID, strConn)
            objTxn.FuncBeginTransaction(strUniqueID, TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.ReadCommitted)
            strTxnFlg = "Y"

            ' A status of "-1" means there are parent details to approve. Any other value goes to
            ' the outer Else, which keeps its message and rolls back.
            StrParentDtl = FnGetParentDetls()

            If StrParentDtl(0) = "-1" Then
                ' FnRtnXMLForApprvl is evaluated again for each approval call. The check must
                ' return "-1" before the actual approval is attempted.
                StrParentDtl = objApprval.FnChkApprvTXN(strUniqueID, FnRtnXMLForApprvl)
                If StrParentDtl(0) = "-1" Then
                    StrParentDtl = objApprval.FnApproveTXN(strUniqueID, FnRtnXMLForApprvl)
                    ' A status of "1" is the full approval path. Statuses "2" to "5" are handled
                    ' in the Else below, where each maps to a message and is committed.
                    If StrParentDtl(0) = "1" Then

                        ' Only the first header row's OprID is used. The operation type and
                        ' product ID it yields feed the interest and slab lookups further down.
                        stroprID = CStr(dsLon.Tables("LON_tInstLdgrHdr").Rows(0)("OprID"))
                        StrParentDtl = objDalTxn.FnSelOprtnType(strUniqueID, stroprID)
                        dsOprtn = objTdll.FnXMLToDS(StrParentDtl(1), "")
                        OprtnType = dsOprtn.Tables(0).Rows(0)("OprtnType")
                        strPrdID = dsOprtn.Tables(0).Rows(0)("PrdID")

                        ' Each of these updates can only clear intialLimit; a "0" here does not
                        ' stop the steps that follow.
                        If strScrID = "LS42" Or strScrID = "LS92" Or strScrID = "LS90" Then
                            StrRetValue = objDalTxn.Fn_LON_sDmdDetl_App(strUniqueID, strMnuId, intInsGrp.ToString(), strOprBrID, strBsnsXML)
                            If StrRetValue(0) = "0" Then
                                intialLimit = False
                            End If
                        End If

                        If strScrID = "LS42" Then
                            StrRetValue = objDalTxn.Fn_LON_sLnAmtUPD_App(strUniqueID, strMnuId, strBsnsXML)
                            If StrRetValue(0) = "0" Then
                                intialLimit = False
                            End If
                        End If

                        ' Only "-1" runs the per-account loop. On any other status, intialLimit
                        ' is left as it is and decides whether ledger approval goes ahead.
                        StrParentDtl = objDalTxn.Fn_SAM_sGetDistAcct(strUniqueID, strBsnsXML)

                        If StrParentDtl(0) = "-1" Then
                            DSDistAcct = objTdll.FnXMLToDS(StrParentDtl(1), "")

                            ' The schedule grid and repayment details are loaded only for LS42 and
                            ' LS90. The loop below reads their rows by the same index as the
                            ' distributed-account rows, so their row order and count must match
                            ' DSDistAcct.
                            If strScrID = "LS42" Or strScrID = "LS90" Then

                                StrParentDtl = objDalTxn.Fn_LON_sGetSchldDet(strUniqueID, strBsnsXML)
                                DsDynamicPartGrid = objTdll.FnXMLToDS(StrParentDtl(1), "")

                                If StrParentDtl(0) = "-1" Then

                                    'check to see First Disbursement Date
                                    StrRetValue = objparam.FnFetchIntDetl(strUniqueID, strPrdID, strCyID, "DBT", strBusnDt)

                                    ' For this call, "1" means interest details were found, unlike
                                    ' the "-1" convention used elsewhere.
                                    If StrRetValue(0) = "1" Then

                                        dsPrd = objTdll.FnXMLToDS(StrRetValue(1), "")

                                        ' The two returned tables are renamed so the XML sent on
                                        ' to the first-disbursement update carries IRHDR and IRDET
                                        ' names.
                                        dsPrd.Tables(0).TableName = "IRHDR"
                                        dsPrd.Tables(1).TableName = "IRDET"

                                        ' The header table is moved out of dsPrd into dsDetl, and
                                        ' the approval audit fields are stamped on dsDetl. The
                                        ' first table of dsDetl is then copied back into dsPrd, so
                                        ' the XML holds IRDET plus that stamped table.
                                        dt = dsPrd.Tables(0).Copy()
                                        dsPrd.Tables.Remove("IRHDR")
                                        dsDetl.Tables.Add(dt)

                                        FnAssignToDS(dsDetl, "LSTMODBY", "")
                                        FnAssignToDS(dsDetl, "LSTMODDT", "")
                                        FnAssignToDS(dsDetl, "LSTAPPRVDBY", strUserID)
                                        FnAssignToDS(dsDetl, "LSTAPPRVDDT", strLogDt)
                                        FnAssignToDS(dsDetl, "Approve", "Y")
                                        FnAssignToDS(dsDetl, "Reject", "N")
                                        FnAssignToDS(dsDetl, "SendToEdit", "N")
                                        FnAssignToDS(dsDetl, "CrtdBy", strUserID)
                                        FnAssignToDS(dsDetl, "CrtdDt", strLogDt)

                                        dt = dsDetl.Tables(0).Copy()
                                        dsPrd.Tables.Add(dt)
                                        strIRXml = objTdll.FnDSToXML(dsPrd)

                                    Else
                                        ' With no interest details, an empty XML string is still
                                        ' passed to the first-disbursement update rather than
                                        ' skipping the call.
                                        strIRXml = ""
                                    End If

                                    StrParentDtl = objDalTxn.Fn_LON_sFirstDisbDt_UPD(strUniqueID, strBsnsXML, strIRXml, strUserID, strBusnDt)
                                    If StrParentDtl(0) = "0" Then
                                        intialLimit = False
                                    End If

                                    'check to see whether it has been recalculated
                                    StrSlabROIDtl = objparam.FNGetAcctREVSlabROI(strUniqueID, strOprBrID, strPrdID, strAcctID, strBusnDt)
                                    If StrSlabROIDtl(0) = "-1" Then
                                        dsIRxml = objTdll.FnXMLToDS(StrSlabROIDtl(1), "")
                                        IRID = dsIRxml.Tables(0).Rows(0)("Irid")
                                        Irsrc = dsIRxml.Tables(0).Rows(0)("Irsrc")
                                    End If

                                End If
                                ' Repayment details are fetched even when the schedule lookup did
                                ' not return "-1", and the status of this call is not checked
                                ' before its XML is parsed.
                                StrParentDtl = objDalTxn.Fn_LON_sGetRepayDet(strUniqueID, strBsnsXML)

                                DtUserDefCntrl = objTdll.FnXMLToDS(StrParentDtl(1), "")

                            End If


                            ' The business XML is parsed once, and its first table is filtered
                            ' once per distributed account inside the loop.
                            DSInsGrp = objTdll.FnXMLToDS(strBsnsXML, "")

                            For intcnt = 0 To DSDistAcct.Tables(0).Rows.Count - 1

                                dv = New DataView(DSInsGrp.Tables(0))
                                ' The filter is set on the table's DefaultView, not on dv itself,
                                ' and all reads below go through dv.Table.DefaultView. Item(0) is
                                ' therefore the first row matching this account's AcctID, PrdID
                                ' and BrID. If no row matches, Item(0) throws, and the Catch rolls
                                ' back and rethrows.
                                dv.Table.DefaultView.RowFilter = "AcctID='" & DSDistAcct.Tables(0).Rows(intcnt).Item("AcctID") & "' and PrdID='" & DSDistAcct.Tables(0).Rows(intcnt).Item("PrdID") & "' and BrID='" & DSDistAcct.Tables(0).Rows(intcnt).Item("BrID") & "'"

                                If strScrID = "LS42" Or strScrID = "LS90" Then

                                    ' DmdStarted "Y" leads to a recalculated repayment schedule,
                                    ' and "N" leads to a first-disbursement row only. For other
                                    ' screens the flag is blank, so no schedule row is written.
                                    strDistAcct = dv.Table.DefaultView.Item(0).Item("DmdStarted")
                                Else
                                    strDistAcct = ""
                                End If

                                If (strScrID = "LS42" Or strScrID = "LS90") And strDistAcct = "Y" Then
                                    ' The repayment is calculated from this account's row of the
                                    ' repayment details. A status of "-1" returns the instalment
                                    ' figures, and "0" clears intialLimit.
                                    StrParentDtl = ObjRepay.FnCalcRepayments(DtUserDefCntrl.Tables(0).Rows(intcnt).Item("RepayMethod"), DtUserDefCntrl.Tables(0).Rows(intcnt).Item("Amount"), DtUserDefCntrl.Tables(0).Rows(intcnt).Item("TenureYears"), DtUserDefCntrl.Tables(0).Rows(intcnt).Item("TenureMonths"), DtUserDefCntrl.Tables(0).Rows(intcnt).Item("TenureDays"), DtUserDefCntrl.Tables(0).Rows(intcnt).Item("ROI"), DtUserDefCntrl.Tables(0).Rows(intcnt).Item("IntRepayFreq"))
                                    If StrParentDtl(0) = "0" Then
                                        intialLimit = False
                                    End If
                                    If StrParentDtl(0) = "-1" Then
                                        dsRepayDet = objTdll.FnXMLToDS(StrParentDtl(1), "")

                                        ' EFIFR keeps separate first-instalment and
                                        ' remaining-instalment amounts, principal and interest, so
                                        ' it writes two dated schedule rows.
                                        If DtUserDefCntrl.Tables(0).Rows(intcnt).Item("RepayMethod") = "EFIFR" Then
                                            strIstAmt = dsRepayDet.Tables(0).Rows(0).Item("IstRpyMntAmt")
                                            strIstPrin = dsRepayDet.Tables(0).Rows(0).Item("IstRpyMntPrin")
                                            strIstInt = dsRepayDet.Tables(0).Rows(0).Item("IstRpyMntInt")
                                            strRestAmt = dsRepayDet.Tables(0).Rows(0).Item("RestRpyMntAmt")
                                            strRestPrin = dsRepayDet.Tables(0).Rows(0).Item("RestRpyMntPrin")
                                            strRestInt = dsRepayDet.Tables(0).Rows(0).Item("RestRpyMntInt")

                                            Dim effdt As Date
                                            Dim strEffectdt As String
                                            'Below piece of code is written to return next installment date once the first is applied in Fixed Equated Fixed Installment
                                            effdt = DateAdd(DateInterval.Month, 1, DsDynamicPartGrid.Tables(0).Rows(intcnt).Item("EffectDt"))
                                            strEffectdt = effdt.ToString()
                                            effdt = DateAdd(DateInterval.Day, 1, CDate(strEffectdt))
                                            strEffectdt = effdt.ToString()

                                            ' When the business date equals the effective date,
                                            ' only the first-instalment row and the rest row are
                                            ' written. Otherwise a zero-amount row dated at the
                                            ' business date goes in first, and then the same two
                                            ' rows follow.
                                            If strBusnDt = DsDynamicPartGrid.Tables(0).Rows(intcnt).Item("EffectDt") Then

                                                StrParentDtl = ObjSchld.FnInsertSchDetls(strUniqueID, dv.Table.DefaultView.Item(0).Item("BrID"), dv.Table.DefaultView.Item(0).Item("PrdID"), dv.Table.DefaultView.Item(0).Item("AcctID"), DsDynamicPartGrid.Tables(0).Rows(intcnt).Item("LnAmt"), DsDynamicPartGrid.Tables(0).Rows(intcnt).Item("TenureDays"), DsDynamicPartGrid.Tables(0).Rows(intcnt).Item("TenureMonths"), DsDynamicPartGrid.Tables(0).Rows(intcnt).Item("TenureYears"), strBusnDt, DsDynamicPartGrid.Tables(0).Rows(intcnt).Item("EffectDt"), strIstPrin, strIstInt, strIstAmt, strLogDt, strUserID, IRID, Irsrc)
                                                If StrParentDtl(0) = "0" Then
                                                    intialLimit = False
                                                End If

                                                StrParentDtl = ObjSchld.FnInsertSchDetls(strUniqueID, dv.Table.DefaultView.Item(0).Item("BrID"), dv.Table.DefaultView.Item(0).Item("PrdID"), dv.Table.DefaultView.Item(0).Item("AcctID"), DsDynamicPartGrid.Tables(0).Rows(intcnt).Item("LnAmt"), DsDynamicPartGrid.Tables(0).Rows(intcnt).Item("TenureDays"), DsDynamicPartGrid.Tables(0).Rows(intcnt).Item("TenureMonths"), DsDynamicPartGrid.Tables(0).Rows(intcnt).Item("TenureYears"), strBusnDt, strEffectdt, strRestPrin, strRestInt, strRestAmt, strLogDt, strUserID, IRID, Irsrc)
                                            Else
                                                StrParentDtl = ObjSchld.FnInsertSchDetls(strUniqueID, dv.Table.DefaultView.Item(0).Item("BrID"), dv.Table.DefaultView.Item(0).Item("PrdID"), dv.Table.DefaultView.Item(0).Item("AcctID"), DsDynamicPartGrid.Tables(0).Rows(intcnt).Item("LnAmt"), DsDynamicPartGrid.Tables(0).Rows(intcnt).Item("TenureDays"), DsDynamicPartGrid.Tables(0).Rows(intcnt).Item("TenureMonths"), DsDynamicPartGrid.Tables(0).Rows(intcnt).Item("TenureYears"), strBusnDt, strBusnDt, "0", "0", "0", strLogDt, strUserID, "", "")
                                                If StrParentDtl(0) = "0" Then
                                                    intialLimit = False
                                                End If

                                                StrParentDtl = ObjSchld.FnInsertSchDetls(strUniqueID, dv.Table.DefaultView.Item(0).Item("BrID"), dv.Table.DefaultView.Item(0).Item("PrdID"), dv.Table.DefaultView.Item(0).Item("AcctID"), DsDynamicPartGrid.Tables(0).Rows(intcnt).Item("LnAmt"), DsDynamicPartGrid.Tables(0).Rows(intcnt).Item("TenureDays"), DsDynamicPartGrid.Tables(0).Rows(intcnt).Item("TenureMonths"), DsDynamicPartGrid.Tables(0).Rows(intcnt).Item("TenureYears"), strBusnDt, DsDynamicPartGrid.Tables(0).Rows(intcnt).Item("EffectDt"), strIstPrin, strIstInt, strIstAmt, strLogDt, strUserID, IRID, Irsrc)
                                                If StrParentDtl(0) = "0" Then
                                                    intialLimit = False
                                                End If

                                                StrParentDtl = ObjSchld.FnInsertSchDetls(strUniqueID, dv.Table.DefaultView.Item(0).Item("BrID"), dv.Table.DefaultView.Item(0).Item("PrdID"), dv.Table.DefaultView.Item(0).Item("AcctID"), DsDynamicPartGrid.Tables(0).Rows(intcnt).Item("LnAmt"), DsDynamicPartGrid.Tables(0).Rows(intcnt).Item("TenureDays"), DsDynamicPartGrid.Tables(0).Rows(intcnt).Item("TenureMonths"), DsDynamicPartGrid.Tables(0).Rows(intcnt).Item("TenureYears"), strBusnDt, strEffectdt, strRestPrin, strRestInt, strRestAmt, strLogDt, strUserID, IRID, Irsrc)

                                            End If

                                        ElseIf DtUserDefCntrl.Tables(0).Rows(intcnt).Item("RepayMethod") = "EFI" Then
                                            ' EFI passes only the instalment amount, with
                                            ' principal and interest sent as "0".
                                            strIstAmt = dsRepayDet.Tables(0).Rows(0).Item("IstRpyMntAmt")

                                            If strBusnDt = DsDynamicPartGrid.Tables(0).Rows(intcnt).Item("EffectDt") Then

                                                StrParentDtl = ObjSchld.FnInsertSchDetls(strUniqueID, dv.Table.DefaultView.Item(0).Item("BrID"), dv.Table.DefaultView.Item(0).Item("PrdID"), dv.Table.DefaultView.Item(0).Item("AcctID"), DsDynamicPartGrid.Tables(0).Rows(intcnt).Item("LnAmt"), DsDynamicPartGrid.Tables(0).Rows(intcnt).Item("TenureDays"), DsDynamicPartGrid.Tables(0).Rows(intcnt).Item("TenureMonths"), DsDynamicPartGrid.Tables(0).Rows(intcnt).Item("TenureYears"), strBusnDt, DsDynamicPartGrid.Tables(0).Rows(intcnt).Item("EffectDt"), "0", "0", strIstAmt, strLogDt, strUserID, IRID, Irsrc)
                                            Else
                                                ' In this zero row, tenure and amounts are "0", and
                                                ' the interest ID and source are empty strings. The
                                                ' DBM branch below passes IRID and Irsrc instead.
                                                StrParentDtl = ObjSchld.FnInsertSchDetls(strUniqueID, dv.Table.DefaultView.Item(0).Item("BrID"), dv.Table.DefaultView.Item(0).Item("PrdID"), dv.Table.DefaultView.Item(0).Item("AcctID"), DsDynamicPartGrid.Tables(0).Rows(intcnt).Item("LnAmt"), "0", "0", "0", strBusnDt, strBusnDt, "0", "0", "0", strLogDt, strUserID, "", "")
                                                If StrParentDtl(0) = "0" Then
                                                    intialLimit = False
                                                End If

                                                StrParentDtl = ObjSchld.FnInsertSchDetls(strUniqueID, dv.Table.DefaultView.Item(0).Item("BrID"), dv.Table.DefaultView.Item(0).Item("PrdID"), dv.Table.DefaultView.Item(0).Item("AcctID"), DsDynamicPartGrid.Tables(0).Rows(intcnt).Item("LnAmt"), DsDynamicPartGrid.Tables(0).Rows(intcnt).Item("TenureDays"), DsDynamicPartGrid.Tables(0).Rows(intcnt).Item("TenureMonths"), DsDynamicPartGrid.Tables(0).Rows(intcnt).Item("TenureYears"), strBusnDt, DsDynamicPartGrid.Tables(0).Rows(intcnt).Item("EffectDt"), "0", "0", strIstAmt, strLogDt, strUserID, IRID, Irsrc)

                                            End If

                                        ElseIf DtUserDefCntrl.Tables(0).Rows(intcnt).Item("RepayMethod") = "DBM" Then
                                            ' DBM uses the first instalment amount as both
                                            ' principal and total amount, with interest "0".
                                            strIstPrin = dsRepayDet.Tables(0).Rows(0).Item("IstRpyMntAmt")
                                            strIstAmt = dsRepayDet.Tables(0).Rows(0).Item("IstRpyMntAmt")

                                            If strBusnDt = DsDynamicPartGrid.Tables(0).Rows(intcnt).Item("EffectDt") Then
                                                StrParentDtl = ObjSchld.FnInsertSchDetls(strUniqueID, dv.Table.DefaultView.Item(0).Item("BrID"), dv.Table.DefaultView.Item(0).Item("PrdID"), dv.Table.DefaultView.Item(0).Item("AcctID"), DsDynamicPartGrid.Tables(0).Rows(intcnt).Item("LnAmt"), DsDynamicPartGrid.Tables(0).Rows(intcnt).Item("TenureDays"), DsDynamicPartGrid.Tables(0).Rows(intcnt).Item("TenureMonths"), DsDynamicPartGrid.Tables(0).Rows(intcnt).Item("TenureYears"), strBusnDt, DsDynamicPartGrid.Tables(0).Rows(intcnt).Item("EffectDt"), strIstPrin, "0", strIstAmt, strLogDt, strUserID, IRID, Irsrc)
                                            Else
                                                StrParentDtl = ObjSchld.FnInsertSchDetls(strUniqueID, dv.Table.DefaultView.Item(0).Item("BrID"), dv.Table.DefaultView.Item(0).Item("PrdID"), dv.Table.DefaultView.Item(0).Item("AcctID"), DsDynamicPartGrid.Tables(0).Rows(intcnt).Item("LnAmt"), "0", "0", "0", strBusnDt, strBusnDt, "0", "0", "0", strLogDt, strUserID, IRID, Irsrc)
                                                If StrParentDtl(0) = "0" Then
                                                    intialLimit = False
                                                End If

                                                StrParentDtl = ObjSchld.FnInsertSchDetls(strUniqueID, dv.Table.DefaultView.Item(0).Item("BrID"), dv.Table.DefaultView.Item(0).Item("PrdID"), dv.Table.DefaultView.Item(0).Item("AcctID"), DsDynamicPartGrid.Tables(0).Rows(intcnt).Item("LnAmt"), DsDynamicPartGrid.Tables(0).Rows(intcnt).Item("TenureDays"), DsDynamicPartGrid.Tables(0).Rows(intcnt).Item("TenureMonths"), DsDynamicPartGrid.Tables(0).Rows(intcnt).Item("TenureYears"), strBusnDt, DsDynamicPartGrid.Tables(0).Rows(intcnt).Item("EffectDt"), strIstPrin, "0", strIstAmt, strLogDt, strUserID, IRID, Irsrc)

                                            End If
                                        Else
                                            ' Any other repayment method gets one zero-amount row
                                            ' dated at the business date.
                                            StrParentDtl = ObjSchld.FnInsertSchDetls(strUniqueID, dv.Table.DefaultView.Item(0).Item("BrID"), dv.Table.DefaultView.Item(0).Item("PrdID"), dv.Table.DefaultView.Item(0).Item("AcctID"), DsDynamicPartGrid.Tables(0).Rows(intcnt).Item("LnAmt"), "0", "0", "0", strBusnDt, strBusnDt, "0", "0", "0", strLogDt, strUserID, IRID, Irsrc)
                                        End If
                                    End If


                                ElseIf (strScrID = "LS42" Or strScrID = "LS90") And strDistAcct = "N" Then
                                    ' When the demand has not started, only a first disbursement
                                    ' writes a row. That row carries the loan amount and zero
                                    ' tenure, with EffectDt as its effective date.
                                    If DsDynamicPartGrid.Tables(0).Rows(intcnt).Item("IsFirstDisb") = "Y" Then
                                        StrParentDtl = ObjSchld.FnInsertSchDetls(strUniqueID, dv.Table.DefaultView.Item(0).Item("BrID"), dv.Table.DefaultView.Item(0).Item("PrdID"), dv.Table.DefaultView.Item(0).Item("AcctID"), DsDynamicPartGrid.Tables(0).Rows(intcnt).Item("LnAmt"), "0", "0", "0", strBusnDt, DsDynamicPartGrid.Tables(0).Rows(intcnt).Item("EffectDt"), "0", "0", "0", strLogDt, strUserID, IRID, Irsrc)
                                    End If
                                End If
                                ' The status checked is that of the last call made for this
                                ' account. On "0", the message is suffixed with
                                ' "BrID|PrdID|AcctID" and appended, intialLimit is cleared, and
                                ' status is reset to "-1". The loop therefore goes on to report
                                ' every failing account, and the rollback is driven by
                                ' intialLimit.
                                If StrParentDtl(0) = "0" Then
                                    strMsgDesc = objXMLMsg.FnGetMsg(StrParentDtl(1), strLang, "", "", _ScrXmlCaption)
                                    strMsgDesc = strMsgDesc + " " + dv.Table.DefaultView.Item(0).Item("BrID") + "|" + dv.Table.DefaultView.Item(0).Item("PrdID") + "|" + dv.Table.DefaultView.Item(0).Item("AcctID")
                                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, StrParentDtl(1), "ERROR", strMsgDesc, "")
                                    intialLimit = False
                                    StrParentDtl(0) = "-1"
                                End If
                            Next
                        End If

                        If intialLimit Then

                            ' The screen caption is handed over before approval so that messages
                            ' built inside the call use it.
                            ObjILP.ScrXmlCaption = ScrXmlCaption

                            ' A "-1" result supplies the new instalment group ID in element 1, and
                            ' element 2 is later used as the parameter for message P042. Any other
                            ' result turns element 1 into the error message and sets status "0".
                            objRetValue = ObjILP.FnApproveInstLdgrEntry(strUniqueID, StrXML, "LON", "", AllowOverride, 0)

                            If objRetValue(0) = "-1" Then
                                intInsGrp = objRetValue(1)
                            Else
                                StrParentDtl(0) = "0"
                                StrErrMsg = objRetValue(1)
                            End If


                            ' On "0" nothing further is done here, and the rollback below handles
                            ' it.
                            If StrParentDtl(0) = "0" Then

                            Else
                                ' Any status other than "0" counts as success here. When deleting
                                ' the pending entry fails, the transaction rolls back; otherwise
                                ' the outcome is committed with P003.
                                StrParentDtl = objDalTxn.Fn_LON_sINSInstLdgr_H(strOprBrID, intInsGrp, strBusnDt, strUniqueID)
                                If StrParentDtl(0) <> "0" Then
                                    StrParentDtl = objApprval.FnDeleteUnAuthTXN(strUniqueID, FnRtnXMLForApprvl)
                                    If StrParentDtl(0) = "0" Then
                                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, StrParentDtl(1), "ERROR", objXMLMsg.FnGetMsg(StrParentDtl(1), strLang, "", "", _ScrXmlCaption), "")
                                    Else
                                        strMsgs = ""
                                        ' P042 is added only when element 2 is not "0". Its value
                                        ' is substituted into the P042 resource text and appended
                                        ' after the P003 message on commit.
                                        If objRetValue(2) <> "0" Then
                                            strMsgs = TTXMLMessage.clsXMLMessage.FnAssgnMsgParam(objRetValue(2).ToString, objTdll.FNReadResource("P042", strLang, "MSG"))
                                        End If
                                        strMsgID = "P003"
                                        StrParentDtl(0) = "-1"

                                        ' For LS42 opened from a parent menu, the parent's pending
                                        ' entry is deleted as well.
                                        If strScrID = "LS42" And _ParentMnuId <> "" Then
                                            FnDelParentFrmUnAuth()
                                        End If
                                    End If

                                Else
                                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, StrParentDtl(1), "ERROR", objXMLMsg.FnGetMsg(StrParentDtl(1), strLang, "", "", _ScrXmlCaption), "")
                                End If
                            End If
                        Else
                            ' Failure in any earlier step ends with status "0", so the rollback
                            ' below runs and StrErrMsg keeps the messages gathered so far.
                            StrParentDtl(0) = "0"
                        End If

                    Else
                        ' These approval statuses are set to "-1" and committed with only their
                        ' mapped message, and no ledger or schedule work is done. Any status
                        ' outside "1" to "5" is left as it is and decides commit or rollback on
                        ' its own.
                        If StrParentDtl(0) = "2" Then
                            strMsgID = "P014"
                            StrParentDtl(0) = "-1"

                        ElseIf StrParentDtl(0) = "3" Then
                            strMsgID = "P007"
                            StrParentDtl(0) = "-1"

                        ElseIf StrParentDtl(0) = "4" Then
                            strMsgID = "P010"
                            StrParentDtl(0) = "-1"
                        ElseIf StrParentDtl(0) = "5" Then
                            strMsgID = "P008"
                            StrParentDtl(0) = "-1"
                        End If
                    End If
                Else
                    ' When the check call does not return "-1", the transaction rolls back with its
                    ' message.
                    StrErrMsg = StrParentDtl(1)
                    StrParentDtl(0) = "0"
                End If

            Else
                StrErrMsg = StrParentDtl(1)
                'No records to Approve
                StrParentDtl(0) = "0"
            End If

            ' Every status other than "0" commits. The message for strMsgID is read from resources
            ' and appended as a PROCESS entry.
            If StrParentDtl(0) <> "0" Then
                StrRetValue(0) = "-1"
                objTxn.FuncCommitTransaction(strUniqueID)
                StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, strMsgID, "PROCESS", objTdll.FNReadResource(strMsgID, strLang, "MSG"), "")
                If strMsgs <> "" Then
                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P042", "Process", strMsgs, "")
                End If
            Else
                ' On rollback, a header group ID of 0 is set to 1 in dsLon before the XML is
                ' built.
                If dsLon.Tables("LON_tInstLdgrHdr").Rows(0)("InsGrpID") = 0 Then
                    dsLon.Tables("LON_tInstLdgrHdr").Rows(0)("InsGrpID") = 1
                End If
                StrRetValue(0) = "0"
                objTxn.FuncRollbackTransaction(strUniqueID)
            End If

            ' For LS42, the control-definition flag is set whatever the outcome.
            If strScrID = "LS42" Then
                dsLon.Tables("TBLCONTROLDEF").Rows(0)("DynTlBrChange") = "P|Y"
            End If

            ' Both outcomes return the same shape: dsLon serialised together with the accumulated
            ' messages.
            StrRetValue(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsLon, StrErrMsg)

            Return StrRetValue
        Catch ex As Exception

            ' A bare Throw rethrows the original exception with its stack after the rollback. The
            ' connection is still closed by the Finally block.
            objTxn.FuncRollbackTransaction(strUniqueID)
            Throw

        Finally
            objTxn.FuncCloseConnection(strUniqueID)
        End Try

    End Function

#End Region

End Class
End Namespace
