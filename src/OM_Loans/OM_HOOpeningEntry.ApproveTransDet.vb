' Approves a pending loan transaction inside one read-committed database transaction keyed by
' strUniqueID, and returns a two-element string array: element 0 is "-1" when the work was
' committed and "0" when it was rolled back, and element 1 is the dsLon XML with the collected
' messages. Control passes through three status checks in turn: parent details, the approval check
' and the approval itself. Status "1" runs the full approval. For screens LS42, LS92 and LS90 this
' updates demand data, writes repayment schedule rows for each distinct account, approves the
' instalment ledger entry, records ledger history and deletes the unauthorised record. Failures
' along the way are gathered in StrErrMsg and blnTxnSuccess, and the final commit-or-rollback
' depends only on whether arrAppldet(0) is "0". The method reads and writes many shared fields of
' the partial class, such as dsLon, strBsnsXML, strScrID, StrErrMsg, strMsgID, strMsgs and
' intInsGrp, so these must be filled before it is called.
Imports System.Data.SqlClient
Imports BL_INTACCTS.BL.Transaction
Imports DAL_INTACCTS.DAL.Transaction
Imports BL_INTACCTS.BL.GLTransAuth
Imports DAL_INTACCTS.DAL.GLTransAuth
Imports DAL_INTACCTS
Imports DAL_INTACCTS.DAL
Namespace OM_Loans
Partial Public Class OM_HOOpeningEntry


#Region "Approve By Id"
    ''' <summary>
    ''' StrXML and AllowOverride are used only for the instalment ledger approval. The result is
    ''' returned as Object but holds the two-element string array described above. An exception
    ''' never produces a return value, because the Catch block rethrows it.
    ''' </summary>
    Private Function FnApproveTransDet(ByVal StrXML As String, ByVal AllowOverride As Boolean) As Object

        Try
            Dim arrAppldet(2) As String
            Dim arrApprvl(2) As String

            Dim dsApprvDetl As New Data.DataSet
            Dim dtApprvl As DateTime
            Dim arrApprvdet(2) As String
            Dim dsAcct, dsParamAcct, dsLnAcct, dsIR As New DataSet
            Dim dsLnDtls, dsRpDtls As New DataSet
            Dim blnTxnSuccess As Boolean = True
            Dim intcntr As Integer
            Dim strFirstDisb As String
            Dim strMonthBusnDT, strTot, strPrinc, strRejDetl, strAuthID As String
            Dim strIntSrvc, strRestInst, strRestPrin, strRestInt, strScreenText As String

            Dim arrInsGrp(4) As String
            Dim strIrid, strIrsrc, arrDBrped, strRestTenureDt As String
            Dim arrInt() As String
            ' dsLon is serialized into the returned XML at the end, so this marker is part of the
            ' output whether the work commits or rolls back.
            dsLon.Tables("TBLCONTROL").Rows(0)("TxnSrc") = "M"
            strConn = objBConfg.GetCnStr()

            ' Every later data call passes strUniqueID, so they all run on this connection and
            ' inside this transaction, and the final commit or rollback covers all of them
            ' together.
            objTxn.FuncCreateConnection(strUniqueID, strConn)
            objTxn.FuncBeginTransaction(strUniqueID, Global.TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.ReadCommitted)
            strTxnFlg = "Y"
            arrAppldet = FnGetParentDetls()

            ' The code goes on only when each check returns "-1". Any other value sends
            ' arrAppldet(1) back as the error message and rolls back.
            If arrAppldet(0) = "-1" Then
                arrAppldet = objApprval.FnChkApprvTXN(strUniqueID, FnRtnXMLForApprvl)

                If arrAppldet(0) = "-1" Then
                    arrAppldet = objApprval.FnApproveTXN(strUniqueID, FnRtnXMLForApprvl)
                    ' Status "1" is the full approval. Statuses "2" to "5" only choose a message
                    ' and still commit, and any other status leaves arrAppldet(0) as it was for
                    ' the final commit-or-rollback check.
                    If arrAppldet(0) = "1" Then
                        ' The operation type and product ID are read from the first row of the
                        ' parsed result. strPrdID is used later when fetching interest details.
                        stroprID = dsLon.Tables("LON_tInstLdgrHdr").Rows(0).Item("OprID")
                        arrAppldet = objDalTxn.FnSelOprtnType(strUniqueID, stroprID)
                        dsOprtn = objTdll.FnXMLToDS(arrAppldet(1), "")
                        OprtnType = dsOprtn.Tables(0).Rows(0).Item("OprtnType")
                        strPrdID = dsOprtn.Tables(0).Rows(0).Item("PrdID")

                        If strScrID = "LS42" Or strScrID = "LS92" Or strScrID = "LS90" Then
                            ' intInsGrp still holds the value it had on entry. It is only
                            ' reassigned later, after the instalment ledger approval.
                            arrApprvdet = objDalTxn.Fn_LON_sDmdDetl_App(strUniqueID, strMnuId, intInsGrp.ToString, strOprBrID, strBsnsXML)
                            If arrApprvdet(0) = "0" Then
                                StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, arrApprvdet(1), "ERROR", objXMLMsg.FnGetMsg(arrApprvdet(1), strLang, "", "", _ScrXmlCaption), "")
                                ' A failure does not stop the method. The later steps still run,
                                ' but blnTxnSuccess stays False and forces a rollback at the end.
                                blnTxnSuccess = False
                            End If

                        End If
                        If strScrID = "LS42" Then
                            arrApprvdet = objDalTxn.Fn_LON_sLnAmtUPD_App(strUniqueID, strMnuId, strBsnsXML)
                            If arrApprvdet(0) = "0" Then
                                StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, arrApprvdet(1), "ERROR", objXMLMsg.FnGetMsg(arrApprvdet(1), strLang, "", "", _ScrXmlCaption), "")
                                blnTxnSuccess = False
                            End If
                        End If
                        ' If this call does not return "-1", the per-account loop is skipped, and
                        ' arrAppldet keeps this result for the test that guards the history
                        ' insert.
                        arrAppldet = objDalTxn.Fn_SAM_sGetDistAcct(strUniqueID, strBsnsXML)
                        If arrAppldet(0) = "-1" Then
                            dsAcct = objTdll.FnXMLToDS(arrAppldet(1), "")
                            If strScrID = "LS42" Or strScrID = "LS90" Then
                                arrAppldet = objDalTxn.Fn_LON_sGetSchldDet(strUniqueID, strBsnsXML)
                                ' The loop reads dsLnAcct rows by the same counter as dsAcct rows.
                                ' Both result sets must therefore list the accounts in the same
                                ' order.
                                dsLnAcct = objTdll.FnXMLToDS(arrAppldet(1), "")
                                If arrAppldet(0) = "-1" Then

                                    ' When this returns "1", the first table of the result is the
                                    ' rate header and the second is the rate detail.
                                    arrApprvdet = objparam.FnFetchIntDetl(strUniqueID, strPrdID, strCyID, "DBT", strBusnDt)
                                    If arrApprvdet(0) = "1" Then

                                        dsPrd = objTdll.FnXMLToDS(arrApprvdet(1), "")
                                        dsPrd.Tables(0).TableName = "IRHDR"
                                        dsPrd.Tables(1).TableName = "IRDET"
                                        ' A DataTable can belong to only one DataSet, so the
                                        ' header is copied before it is added to dsDetl. Removing
                                        ' IRHDR from dsPrd lets a table with the same name be
                                        ' added back later without a duplicate-name error.
                                        dt = dsPrd.Tables(0).Copy()
                                        dsPrd.Tables.Remove("IRHDR")
                                        dsDetl.Tables.Add(dt)
                                        ' Passes approval values for dsDetl to FnAssignToDS. The
                                        ' last-modified pair is blank, the approver and creator
                                        ' are strUserID with strLogDt, Approve is Y, and Reject
                                        ' and SendToEdit are N.
                                        FnAssignToDS(dsDetl, "LSTMODBY", "")
                                        FnAssignToDS(dsDetl, "LSTMODDT", "")
                                        FnAssignToDS(dsDetl, "LSTAPPRVDBY", strUserID)
                                        FnAssignToDS(dsDetl, "LSTAPPRVDDT", strLogDt)
                                        FnAssignToDS(dsDetl, "Approve", "Y")
                                        FnAssignToDS(dsDetl, "Reject", "N")
                                        FnAssignToDS(dsDetl, "SendToEdit", "N")
                                        FnAssignToDS(dsDetl, "CrtdBy", strUserID)
                                        FnAssignToDS(dsDetl, "CrtdDt", strLogDt)

                                        ' The first table of dsDetl is copied back next to IRDET,
                                        ' and the two are serialized together as the rate XML.
                                        dt = dsDetl.Tables(0).Copy()
                                        dsPrd.Tables.Add(dt)
                                        strIRXml = objTdll.FnDSToXML(dsPrd)
                                    Else
                                        ' With no interest details, the first-disbursement update
                                        ' below still runs, but with empty rate XML.
                                        strIRXml = ""
                                    End If
                                    arrAppldet = objDalTxn.Fn_LON_sFirstDisbDt_UPD(strUniqueID, strBsnsXML, strIRXml, strUserID, strBusnDt)
                                    If arrAppldet(0) = "0" Then
                                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, arrAppldet(1), "ERROR", objXMLMsg.FnGetMsg(arrAppldet(1), strLang, "", "", _ScrXmlCaption), "")
                                        blnTxnSuccess = False
                                    End If
                                    ' strIrid and strIrsrc are set only when this call returns
                                    ' "-1". Otherwise they stay unset and are passed that way into
                                    ' the schedule inserts.
                                    arrInt = objparam.FNGetAcctREVSlabROI(strUniqueID, strOprBrID, strPrdID, strAcctID, strBusnDt)
                                    If arrInt(0) = "-1" Then
                                        dsIR = objTdll.FnXMLToDS(arrInt(1), "")
                                        strIrid = dsIR.Tables(0).Rows(0).Item("Irid")
                                        strIrsrc = dsIR.Tables(0).Rows(0).Item("Irsrc")
                                    End If
                                End If
                                ' Repayment details are fetched for LS42 and LS90 even if the
                                ' schedule fetch failed. Their rows are also read by position, in
                                ' the same order as dsAcct.
                                arrAppldet = objDalTxn.Fn_LON_sGetRepayDet(strUniqueID, strBsnsXML)
                                dsRpDtls = objTdll.FnXMLToDS(arrAppldet(1), "")
                            End If

                            ' The business XML is parsed again so that each account can find its
                            ' own row, with BrID, PrdID, AcctID and DmdStarted, by filtering.
                            dsApprvDetl = objTdll.FnXMLToDS(strBsnsXML, "")
                            For intcntr = 0 To dsAcct.Tables(0).Rows.Count - 1
                                Dim dvLable As New DataView(dsApprvDetl.Tables(0))
                                Dim arrSchFail() As String = Nothing
                                ' Resetting the status means an account that inserts nothing is
                                ' not judged by the previous account's result.
                                arrAppldet(0) = "-1"
                                ' The filter is set on the table's DefaultView, and every later
                                ' read goes through that DefaultView. Each pass replaces the
                                ' previous filter. If no row matches, DefaultView(0) throws, and
                                ' the Catch block rolls back.
                                dvLable.Table.DefaultView.RowFilter = "AcctID='" & dsAcct.Tables(0).Rows(intcntr).Item("AcctID") & "' and PrdID='" & dsAcct.Tables(0).Rows(intcntr).Item("PrdID") & "' and BrID='" & dsAcct.Tables(0).Rows(intcntr).Item("BrID") & "'"

                                If strScrID = "LS42" Or strScrID = "LS90" Then
                                    ' DmdStarted chooses the schedule path for this account. "Y"
                                    ' builds a full schedule, "N" may write only a
                                    ' first-disbursement row, and other values insert nothing.
                                    strFirstDisb = dvLable.Table.DefaultView(0).Item("DmdStarted")
                                Else
                                    strFirstDisb = ""
                                End If

                                If (strScrID = "LS42" Or strScrID = "LS90") And strFirstDisb = "Y" Then
                                    ' A "0" result skips every insert below. The account is then
                                    ' reported by the check after the branches, which also adds
                                    ' its message.
                                    arrAppldet = ObjRepay.FnCalcRepayments(dsRpDtls.Tables(0).Rows(intcntr).Item("RepayMethod"), dsRpDtls.Tables(0).Rows(intcntr).Item("Amount"), dsRpDtls.Tables(0).Rows(intcntr).Item("TenureYears"), dsRpDtls.Tables(0).Rows(intcntr).Item("TenureMonths"), dsRpDtls.Tables(0).Rows(intcntr).Item("TenureDays"), dsRpDtls.Tables(0).Rows(intcntr).Item("ROI"), dsRpDtls.Tables(0).Rows(intcntr).Item("IntRepayFreq"))

                                    If arrAppldet(0) = "0" Then
                                        blnTxnSuccess = False
                                    End If
                                    If arrAppldet(0) = "-1" Then
                                        dsLnDtls = objTdll.FnXMLToDS(arrAppldet(1), "")
                                        If dsRpDtls.Tables(0).Rows(intcntr).Item("RepayMethod") = "EFIFR" Then
                                            strTot = dsLnDtls.Tables(0).Rows(0).Item("IstRpyMntAmt")
                                            strPrinc = dsLnDtls.Tables(0).Rows(0).Item("IstRpyMntPrin")
                                            strIntSrvc = dsLnDtls.Tables(0).Rows(0).Item("IstRpyMntInt")
                                            strRestInst = dsLnDtls.Tables(0).Rows(0).Item("RestRpyMntAmt")
                                            strRestPrin = dsLnDtls.Tables(0).Rows(0).Item("RestRpyMntPrin")
                                            strRestInt = dsLnDtls.Tables(0).Rows(0).Item("RestRpyMntInt")
                                            ' The rest-of-tenure date is EffectDt plus one month,
                                            ' then plus one day. For example, the 15th gives the
                                            ' 15th of the next month and then the 16th. A 31st
                                            ' followed by a 30-day month is clamped to the 30th,
                                            ' and then moves to the 1st of the month after that.
                                            dtApprvl = DateAdd(DateInterval.Month, 1, CDate(dsLnAcct.Tables(0).Rows(intcntr).Item("EffectDt")))
                                            strRestTenureDt = dtApprvl.ToString
                                            dtApprvl = DateAdd(DateInterval.Day, 1, CDate(strRestTenureDt))
                                            strRestTenureDt = dtApprvl.ToString


                                            ' When the business date equals EffectDt, two rows are
                                            ' written: the first instalment at EffectDt and the
                                            ' rest from strRestTenureDt. Otherwise a zero-amount
                                            ' row at the business date comes first. Each insert
                                            ' overwrites arrAppldet; a failed earlier insert is
                                            ' kept in arrSchFail for the check after the branches.
                                            If strBusnDt = dsLnAcct.Tables(0).Rows(intcntr).Item("EffectDt") Then

                                                arrAppldet = objSchld.FnInsertSchDetls(strUniqueID, dvLable.Table.DefaultView(0).Item("BrID"), dvLable.Table.DefaultView(0).Item("PrdID"), dvLable.Table.DefaultView(0).Item("AcctID"), dsLnAcct.Tables(0).Rows(intcntr).Item("LnAmt"), dsLnAcct.Tables(0).Rows(intcntr).Item("TenureDays"), dsLnAcct.Tables(0).Rows(intcntr).Item("TenureMonths"), dsLnAcct.Tables(0).Rows(intcntr).Item("TenureYears"), strBusnDt, dsLnAcct.Tables(0).Rows(intcntr).Item("EffectDt"), strPrinc, strIntSrvc, strTot, strLogDt, strUserID, strIrid, strIrsrc)
                                                If arrAppldet(0) = "0" Then arrSchFail = arrAppldet

                                                arrAppldet = objSchld.FnInsertSchDetls(strUniqueID, dvLable.Table.DefaultView(0).Item("BrID"), dvLable.Table.DefaultView(0).Item("PrdID"), dvLable.Table.DefaultView(0).Item("AcctID"), dsLnAcct.Tables(0).Rows(intcntr).Item("LnAmt"), dsLnAcct.Tables(0).Rows(intcntr).Item("TenureDays"), dsLnAcct.Tables(0).Rows(intcntr).Item("TenureMonths"), dsLnAcct.Tables(0).Rows(intcntr).Item("TenureYears"), strBusnDt, strRestTenureDt, strRestPrin, strRestInt, strRestInst, strLogDt, strUserID, strIrid, strIrsrc)

                                            Else
                                                ' This zero-amount row, dated at the business date,
                                                ' passes blank rate id and rate source, unlike the
                                                ' instalment rows.
                                                arrAppldet = objSchld.FnInsertSchDetls(strUniqueID, dvLable.Table.DefaultView(0).Item("BrID"), dvLable.Table.DefaultView(0).Item("PrdID"), dvLable.Table.DefaultView(0).Item("AcctID"), dsLnAcct.Tables(0).Rows(intcntr).Item("LnAmt"), dsLnAcct.Tables(0).Rows(intcntr).Item("TenureDays"), dsLnAcct.Tables(0).Rows(intcntr).Item("TenureMonths"), dsLnAcct.Tables(0).Rows(intcntr).Item("TenureYears"), strBusnDt, strBusnDt, "0", "0", "0", strLogDt, strUserID, "", "")
                                                If arrAppldet(0) = "0" Then arrSchFail = arrAppldet

                                                arrAppldet = objSchld.FnInsertSchDetls(strUniqueID, dvLable.Table.DefaultView(0).Item("BrID"), dvLable.Table.DefaultView(0).Item("PrdID"), dvLable.Table.DefaultView(0).Item("AcctID"), dsLnAcct.Tables(0).Rows(intcntr).Item("LnAmt"), dsLnAcct.Tables(0).Rows(intcntr).Item("TenureDays"), dsLnAcct.Tables(0).Rows(intcntr).Item("TenureMonths"), dsLnAcct.Tables(0).Rows(intcntr).Item("TenureYears"), strBusnDt, dsLnAcct.Tables(0).Rows(intcntr).Item("EffectDt"), strPrinc, strIntSrvc, strTot, strLogDt, strUserID, strIrid, strIrsrc)
                                                If arrAppldet(0) = "0" Then arrSchFail = arrAppldet

                                                arrAppldet = objSchld.FnInsertSchDetls(strUniqueID, dvLable.Table.DefaultView(0).Item("BrID"), dvLable.Table.DefaultView(0).Item("PrdID"), dvLable.Table.DefaultView(0).Item("AcctID"), dsLnAcct.Tables(0).Rows(intcntr).Item("LnAmt"), dsLnAcct.Tables(0).Rows(intcntr).Item("TenureDays"), dsLnAcct.Tables(0).Rows(intcntr).Item("TenureMonths"), dsLnAcct.Tables(0).Rows(intcntr).Item("TenureYears"), strBusnDt, strRestTenureDt, strRestPrin, strRestInt, strRestInst, strLogDt, strUserID, strIrid, strIrsrc)

                                            End If


                                        ElseIf dsRpDtls.Tables(0).Rows(intcntr).Item("RepayMethod") = "EFI" Then
                                            ' For EFI only the total of the first instalment is
                                            ' used. Principal and interest are passed as "0".
                                            strTot = dsLnDtls.Tables(0).Rows(0).Item("IstRpyMntAmt")
                                            If strBusnDt = dsLnAcct.Tables(0).Rows(intcntr).Item("EffectDt") Then
                                                arrAppldet = objSchld.FnInsertSchDetls(strUniqueID, dvLable.Table.DefaultView(0).Item("BrID"), dvLable.Table.DefaultView(0).Item("PrdID"), dvLable.Table.DefaultView(0).Item("AcctID"), dsLnAcct.Tables(0).Rows(intcntr).Item("LnAmt"), dsLnAcct.Tables(0).Rows(intcntr).Item("TenureDays"), dsLnAcct.Tables(0).Rows(intcntr).Item("TenureMonths"), dsLnAcct.Tables(0).Rows(intcntr).Item("TenureYears"), strBusnDt, dsLnAcct.Tables(0).Rows(intcntr).Item("EffectDt"), "0", "0", strTot, strLogDt, strUserID, strIrid, strIrsrc)
                                            Else
                                                ' In this EFI zero row, the tenure parts are also
                                                ' passed as "0" and the rate id and source are
                                                ' blank.
                                                arrAppldet = objSchld.FnInsertSchDetls(strUniqueID, dvLable.Table.DefaultView(0).Item("BrID"), dvLable.Table.DefaultView(0).Item("PrdID"), dvLable.Table.DefaultView(0).Item("AcctID"), dsLnAcct.Tables(0).Rows(intcntr).Item("LnAmt"), "0", "0", "0", strBusnDt, strBusnDt, "0", "0", "0", strLogDt, strUserID, "", "")
                                                If arrAppldet(0) = "0" Then arrSchFail = arrAppldet

                                                arrAppldet = objSchld.FnInsertSchDetls(strUniqueID, dvLable.Table.DefaultView(0).Item("BrID"), dvLable.Table.DefaultView(0).Item("PrdID"), dvLable.Table.DefaultView(0).Item("AcctID"), dsLnAcct.Tables(0).Rows(intcntr).Item("LnAmt"), dsLnAcct.Tables(0).Rows(intcntr).Item("TenureDays"), dsLnAcct.Tables(0).Rows(intcntr).Item("TenureMonths"), dsLnAcct.Tables(0).Rows(intcntr).Item("TenureYears"), strBusnDt, dsLnAcct.Tables(0).Rows(intcntr).Item("EffectDt"), "0", "0", strTot, strLogDt, strUserID, strIrid, strIrsrc)
                                            End If
                                        ElseIf dsRpDtls.Tables(0).Rows(intcntr).Item("RepayMethod") = "DBM" Then
                                            ' For DBM, the principal and the total both take the
                                            ' first instalment amount, and interest is passed as
                                            ' "0".
                                            strPrinc = dsLnDtls.Tables(0).Rows(0).Item("IstRpyMntAmt")
                                            strTot = dsLnDtls.Tables(0).Rows(0).Item("IstRpyMntAmt")
                                            If strBusnDt = dsLnAcct.Tables(0).Rows(intcntr).Item("EffectDt") Then
                                                arrAppldet = objSchld.FnInsertSchDetls(strUniqueID, dvLable.Table.DefaultView(0).Item("BrID"), dvLable.Table.DefaultView(0).Item("PrdID"), dvLable.Table.DefaultView(0).Item("AcctID"), dsLnAcct.Tables(0).Rows(intcntr).Item("LnAmt"), dsLnAcct.Tables(0).Rows(intcntr).Item("TenureDays"), dsLnAcct.Tables(0).Rows(intcntr).Item("TenureMonths"), dsLnAcct.Tables(0).Rows(intcntr).Item("TenureYears"), strBusnDt, dsLnAcct.Tables(0).Rows(intcntr).Item("EffectDt"), strPrinc, "0", strTot, strLogDt, strUserID, strIrid, strIrsrc)
                                            Else
                                                ' Unlike the EFI zero row, this DBM zero row keeps
                                                ' strIrid and strIrsrc.
                                                arrAppldet = objSchld.FnInsertSchDetls(strUniqueID, dvLable.Table.DefaultView(0).Item("BrID"), dvLable.Table.DefaultView(0).Item("PrdID"), dvLable.Table.DefaultView(0).Item("AcctID"), dsLnAcct.Tables(0).Rows(intcntr).Item("LnAmt"), "0", "0", "0", strBusnDt, strBusnDt, "0", "0", "0", strLogDt, strUserID, strIrid, strIrsrc)
                                                If arrAppldet(0) = "0" Then arrSchFail = arrAppldet

                                                arrAppldet = objSchld.FnInsertSchDetls(strUniqueID, dvLable.Table.DefaultView(0).Item("BrID"), dvLable.Table.DefaultView(0).Item("PrdID"), dvLable.Table.DefaultView(0).Item("AcctID"), dsLnAcct.Tables(0).Rows(intcntr).Item("LnAmt"), dsLnAcct.Tables(0).Rows(intcntr).Item("TenureDays"), dsLnAcct.Tables(0).Rows(intcntr).Item("TenureMonths"), dsLnAcct.Tables(0).Rows(intcntr).Item("TenureYears"), strBusnDt, dsLnAcct.Tables(0).Rows(intcntr).Item("EffectDt"), strPrinc, "0", strTot, strLogDt, strUserID, strIrid, strIrsrc)


                                            End If
                                        Else
                                            ' Any other repayment method gets a single zero row at
                                            ' the business date with zero tenure.
                                            arrAppldet = objSchld.FnInsertSchDetls(strUniqueID, dvLable.Table.DefaultView(0).Item("BrID"), dvLable.Table.DefaultView(0).Item("PrdID"), dvLable.Table.DefaultView(0).Item("AcctID"), dsLnAcct.Tables(0).Rows(intcntr).Item("LnAmt"), "0", "0", "0", strBusnDt, strBusnDt, "0", "0", "0", strLogDt, strUserID, strIrid, strIrsrc)
                                        End If
                                    End If
                                ElseIf (strScrID = "LS42" Or strScrID = "LS90") And strFirstDisb = "N" Then

                                    ' When the demand has not started, only a first disbursement
                                    ' gets a row, a zero-amount row dated EffectDt. Otherwise
                                    ' nothing is inserted and the status stays "-1".
                                    If dsLnAcct.Tables(0).Rows(intcntr).Item("IsFirstDisb") = "Y" Then
                                        arrAppldet = objSchld.FnInsertSchDetls(strUniqueID, dvLable.Table.DefaultView(0).Item("BrID"), dvLable.Table.DefaultView(0).Item("PrdID"), dvLable.Table.DefaultView(0).Item("AcctID"), dsLnAcct.Tables(0).Rows(intcntr).Item("LnAmt"), "0", "0", "0", strBusnDt, dsLnAcct.Tables(0).Rows(intcntr).Item("EffectDt"), "0", "0", "0", strLogDt, strUserID, strIrid, strIrsrc)
                                    End If
                                End If

                                If arrSchFail IsNot Nothing Then arrAppldet = arrSchFail
                                If arrAppldet(0) = "0" Then
                                    strScreenText = objXMLMsg.FnGetMsg(arrAppldet(1), strLang, "", "", _ScrXmlCaption)
                                    ' The account key is added to the message text. For example,
                                    ' branch 001, product PL and account 12 give the message
                                    ' followed by " 001|PL|12".
                                    strScreenText = strScreenText + " " + dvLable.Table.DefaultView(0).Item("BrID") + "|" + dvLable.Table.DefaultView(0).Item("PrdID") + "|" + dvLable.Table.DefaultView(0).Item("AcctID")
                                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, arrAppldet(1), "ERROR", strScreenText, "")
                                    blnTxnSuccess = False
                                End If
                            Next
                        End If

                        ' Any earlier failure skips the ledger approval, and the method then rolls
                        ' back.
                        If blnTxnSuccess Then
                            ObjILP.ScrXmlCaption = ScrXmlCaption
                            ' On "-1", element 1 is the instalment group id. Element 2 is checked
                            ' below and, when it is not "0", becomes the parameter of the P042
                            ' message.
                            arrInsGrp = ObjILP.FnApproveInstLdgrEntry(strUniqueID, StrXML, "LON", "", AllowOverride, 0)
                            If arrInsGrp(0) = "-1" Then
                                intInsGrp = arrInsGrp(1)
                            Else
                                arrAppldet(0) = "0"
                                ' This replaces StrErrMsg completely, so messages gathered earlier
                                ' are dropped.
                                StrErrMsg = arrInsGrp(1)
                            End If

                            ' arrAppldet(0) holds the last account's result, or "0" from the
                            ' failed ledger approval just above. Either way, "0" skips the history
                            ' insert.
                            If arrAppldet(0) <> "0" Then
                                arrAppldet = objDalTxn.Fn_LON_sINSInstLdgr_H(strOprBrID, intInsGrp, strBusnDt, strUniqueID)
                                If arrAppldet(0) <> "0" Then
                                    ' The result of this delete decides between commit and
                                    ' rollback. The parent cleanup below runs whatever that result
                                    ' is.
                                    arrAppldet = objApprval.FnDeleteUnAuthTXN(strUniqueID, FnRtnXMLForApprvl)
                                    strMsgs = ""
                                    ' strMsgs is built here and added as a second message after a
                                    ' commit.
                                    If arrInsGrp(2) <> "0" Then

                                        strMsgs = WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage.FnAssgnMsgParam(arrInsGrp(2).ToString, objTdll.FNReadResource("P042", strLang, "MSG"))


                                    End If

                                    ' P003 becomes the process message added after a commit on
                                    ' this path.
                                    strMsgID = "P003"
                                    ' Forces the commit branch below once the delete has succeeded.
                                    If arrAppldet(0) <> "0" Then
                                        arrAppldet(0) = "-1"
                                    Else
                                        StrErrMsg = arrAppldet(1)
                                    End If

                                    If strScrID = "LS42" And _ParentMnuId <> "" Then
                                        FnDelParentFrmUnAuth()
                                    End If
                                Else
                                    ' A failed history insert leaves arrAppldet(0) at "0", so the
                                    ' method rolls back.
                                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, arrAppldet(1), "ERROR", objXMLMsg.FnGetMsg(arrAppldet(1), strLang, "", "", _ScrXmlCaption), "")
                                End If
                            End If
                        Else
                            arrAppldet(0) = "0"
                        End If


                    ElseIf arrAppldet(0) = "2" Then
                        ' Each status from 2 to 5 picks its own message and is turned into "-1" so
                        ' that the work commits.
                        strMsgID = "P014"
                        arrAppldet(0) = "-1"
                    ElseIf arrAppldet(0) = "3" Then
                        strMsgID = "P007"
                        arrAppldet(0) = "-1"
                    ElseIf arrAppldet(0) = "4" Then
                        strMsgID = "P010"
                        arrAppldet(0) = "-1"
                    ElseIf arrAppldet(0) = "5" Then
                        strMsgID = "P008"
                        arrAppldet(0) = "-1"
                    End If
                Else
                    ' The approval check failed; this rolls back with its message.
                    StrErrMsg = arrAppldet(1)
                    arrAppldet(0) = "0"
                End If
            Else
                StrErrMsg = arrAppldet(1)
                arrAppldet(0) = "0"
            End If

            ' Any value other than "0" commits, including the statuses "2" to "5", which were
            ' turned into "-1" above. Element 0 of the returned array reports the outcome.
            If arrAppldet(0) <> "0" Then
                arrApprvdet(0) = "-1"
                objTxn.FuncCommitTransaction(strUniqueID)
                StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, strMsgID, "PROCESS", objTdll.FNReadResource(strMsgID, strLang, "MSG"), "")
                ' strMsgs is only cleared on the history path. On the other paths it keeps the
                ' value it had before this call.
                If strMsgs <> "" Then
                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P042", "Process", strMsgs, "")

                End If
            Else

                ' This header change happens only on the rollback path. It is still returned to
                ' the caller, because dsLon is serialized after the rollback.
                If dsLon.Tables("LON_tInstLdgrHdr").Rows(0).Item("InsGrpID") = 0 Then
                    dsLon.Tables("LON_tInstLdgrHdr").Rows(0).Item("InsGrpID") = 1
                End If
                arrApprvdet(0) = "0"
                objTxn.FuncRollbackTransaction(strUniqueID)

            End If

            ' This is set after both commit and rollback, so it always appears in the returned
            ' LS42 XML.
            If strScrID = "LS42" Then
                dsLon.Tables("TBLCONTROLDEF").Rows(0).Item("DynTlBrChange") = "P|Y"
            End If
            ' Element 1 combines ColnEntVar, the current dsLon and every message gathered in
            ' StrErrMsg.
            arrApprvdet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsLon, StrErrMsg)
            Return arrApprvdet
        Catch
            ' Any exception rolls back the whole transaction and is rethrown, so the caller gets
            ' no result array.
            objTxn.FuncRollbackTransaction(strUniqueID)
            Throw
        Finally

            ' The connection is closed on every path, after the commit or rollback has run.
            objTxn.FuncCloseConnection(strUniqueID)
        End Try
    End Function

#End Region


End Class
End Namespace
