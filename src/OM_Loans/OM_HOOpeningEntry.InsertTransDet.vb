' Posts a loan instalment-ledger transaction from screen XML inside one database transaction. The
' XML is loaded into dsLon and checked by business validation, plus branch validation for some
' screens. For a Closure operation its business rows are rewritten before posting. Outside
' approval mode it inserts the ledger entry and an unauthorised-transaction record. In approval
' mode it runs approval-side updates, writes repayment schedule rows per account for LS42 and
' LS90, then inserts the ledger entry and header. ArrFnRetVal, strMsg and the class field
' StrErrMsg carry each step's outcome to the closing block, which commits or rolls back and builds
' the returned XML.
Imports DAL_LOANS.BL_LOANS.Loans
Imports BL_INTACCTS.BL_INTACCTS
Imports OM_Reports.OM_Rpts
Imports DAL_INTACCTS.DAL_INTACCTS.SavingsProducts
Imports DAL_LOANS.DAL_LOANS
Imports OM_INTACCTS.OM_INTACCTS
Imports DAL_Reports.DAL_Reports
Imports WELNONOFRW.FRW.TTXMLMessage
Imports TTDataAccess.FRW.TTDataAccess

Namespace OM_Loans
    Partial Public Class OM_HOOpeningEntry

#Region "Add Mode"

#Region "Ins Trans Details"

        ''' <summary>
        ''' Returns an array whose element 0 is the status the closing block acted on. "-1" means
        ''' the transaction was committed, and "0" or any other value means it was rolled back.
        ''' Element 1 is the screen XML rebuilt from dsLon with StrErrMsg folded in. The one early
        ''' return, after FnGetSplInfo answers "0", hands back that call's array instead, with
        ''' element 1 replaced by the same kind of XML and no transaction begun.
        ''' </summary>
        Private Function FnInsertTransDet(ByVal strXML As String, ByVal AllowOverride As Boolean) As String()

            Dim strBrID As String
            Dim strAcctID As String
            Dim strIstRpyMnt As String
            Dim strIstRpyMnt1 As String
            Dim strIstRpyMntPrn1 As String
            Dim strIstRpyMntInt1 As String
            Dim strOthRpyMnt As String
            Dim strOthRpyMntPrn As String
            Dim strOthRpyMNtInt As String
            Dim strIstSchDt As String

            Try

                Dim strErrCd As String
                Dim strMsg As String
                Dim strErr As String

                ' Its elements start empty. If strBsnsXML is empty nothing assigns element 0, so
                ' it matches neither "-1" nor "0" at the end and the final Else of the closing
                ' block runs.
                Dim ArrFnRetVal(2) As String
                Dim strArrAppCode(2) As String
                Dim strArrStageCode(4) As String
                Dim arrFnUpdVal(2) As String

                Dim dsFTSch As New DataSet
                Dim dsLnDet As New DataSet
                Dim dtTran As New DataTable
                Dim dsTrns1 As New DataSet
                ' strMsg turns "Y" once a message explaining the outcome has been set. With a
                ' status of "0" it keeps the closing block from adding the generic E001 error.
                strMsg = "N"
                Dim dsSplit As New DataSet
                Dim dsAcctDt As New DataSet
                Dim dsApplvl As New DataSet
                Dim dsSchd As New DataSet
                Dim IsRetVal As Boolean
                ' IsRetVal is cleared in the approval branch when an update or a schedule step
                ' fails. It gates the approval-branch ledger insert and the draft deletion.
                IsRetVal = True
                Dim dsRepy As New DataSet
                Dim dsTrans As New DataSet
                Dim dsIntDet As New DataSet
                Dim dsAccts As New DataSet
                Dim dvView As DataView

                Dim strArrSplCode(2) As String
                ' Fills dsLon from the incoming screen XML. Every later read of LON_tInstLdgrHdr,
                ' TBLCONTROL and TBLCONTROLDEF uses row 0 of these tables, so they must each hold
                ' a row.
                objXMLMsg.FuncGetXMLString(strXML, ColnEntVar, dsLon, StrErrMsg, XMLSchema)

                ' All processing, including opening the connection, is skipped when the business
                ' XML held by the class is empty.
                If strBsnsXML <> "" Then

                    'Get the JV Transactions from the Main XML
                    Dim strTempXml As String = strXML.Replace("&lt;", "<")
                    ' The single-escaped forms are replaced before the double-escaped ones. So
                    ' "&lt;Row&gt;" becomes "<Row>" through the first two steps, and "&amp;lt;"
                    ' becomes "<" through the last one. The result is only passed to
                    ' FnBrValidation.
                    strTempXml = strTempXml.Replace("&gt;", ">")
                    strTempXml = strTempXml.Replace("&amp;gt;", ">")
                    strTempXml = strTempXml.Replace("&amp;lt;", "<")
                    ' Wrapping the text in MAINTAG gives it one root element, so several top-level
                    ' elements can be read as a single XML document.
                    strTempXml = "<MAINTAG>" + strTempXml + "</MAINTAG>"

                    'Create the Connection
                    strConn = objBConfg.GetCnStr
                    ' Every data call below receives strUniqueID and so runs on this connection.
                    ' The Finally block closes it on every exit.
                    objTxn.FuncCreateConnection(strUniqueID, strConn)

                    'Do the ApprovalLevel Validation
                    arrFnUpdVal = objApprval.FnChkApprvTXN(strUniqueID, FnRtnXMLForApprvl())
                    ' A "0" from the approval check switches on approval mode through strAppTag.
                    ' Nothing in this method sets it back to another value.
                    If arrFnUpdVal(0) = "0" Then
                        strAppTag = "Y"
                    End If

                    'Do the Actual Validation based on the XML and the respective business Rules
                    StrtblNm = "LON_tInstLdgrHdr"
                    If strIDHFetch <> "Y" Then
                        ' Unless strIDHFetch is "Y", the group ID is reset to 0. strXML is then
                        ' rebuilt from dsLon, so both ledger inserts below see that value.
                        dsLon.Tables(StrtblNm).Rows(0)("InsGrpID") = 0
                    End If
                    strXML = objXMLMsg.FuncSetXMLString(ColnEntVar, dsLon, StrErrMsg)
                    ScrXmlCaption = _ScrXmlCaption
                    StrFldNm = "AcctID"
                    ' Business validation returns "0" with an error XML on failure. Any other
                    ' status counts as a pass.
                    ArrFnRetVal = ObjDalBusnValdn.Fn_SAM_sBusnsValdn(strUniqueID, strBsnsXML, strMnuId, strOprBrID)
                    If ArrFnRetVal(0) <> "0" Then
                        ' After a pass, only these five screens run branch validation on the
                        ' unescaped XML, and that validation receives AllowOverride. All other
                        ' screens are forced to "-1" and go on to posting.
                        If strScrID = "LS42" Or strScrID = "LS25" Or strScrID = "LS92" Or strScrID = "LS90" Or strScrID = "LS12" Then
                            ArrFnRetVal = ObjBRVal.FnBrValidation(strMnuId, strTempXml, strOperation, strUniqueID, strLang, AllowOverride, _ScrXmlCaption, strLogDt, strUserID, "", "")
                        Else
                            ArrFnRetVal(0) = "-1"
                        End If
                        ' A "0" from branch validation stops the posting. Its message text
                        ' replaces StrErrMsg rather than being appended.
                        If ArrFnRetVal(0) = "0" Then
                            ArrFnRetVal(0) = "0"
                            StrErrMsg = ArrFnRetVal(1)
                            strMsg = "Y"
                        End If
                    Else
                        ' Each error row supplies ERRORNO, CTRL and VALUE. Each row becomes a
                        ' localised message with its value appended, and all of them are added to
                        ' StrErrMsg. ArrFnRetVal(0) stays "0", so neither posting branch runs and
                        ' the closing Else rolls back.
                        dsTrns1 = objTdll.FnXMLToDS(ArrFnRetVal(1), "")
                        For i As Integer = 0 To dsTrns1.Tables(0).Rows.Count - 1
                            strErr = objXMLMsg.FnGetMsg(dsTrns1.Tables(0).Rows(i)("ERRORNO"), strLang, dsTrns1.Tables(0).Rows(i)("CTRL"), StrtblNm, _ScrXmlCaption)
                            strErr = strErr + " " + dsTrns1.Tables(0).Rows(i)("VALUE")
                            StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, dsTrns1.Tables(0).Rows(i)("ERRORNO"), "VALIDATION", strErr, "")
                        Next
                        strMsg = "Y"
                    End If
                    ' These header values are read whatever the validation outcome, so the header
                    ' row must exist even when posting is refused.
                    stroprID = dsLon.Tables("LON_tInstLdgrHdr").Rows(0)("OprID")
                    strBrID = dsLon.Tables("LON_tInstLdgrHdr").Rows(0)("BrID")
                    strAcctID = dsLon.Tables("LON_tInstLdgrHdr").Rows(0)("AcctID")

                    '-----------------------Check For Operation Type----------------------------'
                    arrFnUpdVal = objDalTxn.FnSelOprtnType(strUniqueID, stroprID)
                    dsOprtn = objTdll.FnXMLToDS(arrFnUpdVal(1), "")
                    OprtnType = dsOprtn.Tables(0).Rows(0)("OprtnType")
                    strPrdID = dsOprtn.Tables(0).Rows(0)("PrdID")
                    ' For a Closure operation the rewritten rows are stored back in strBsnsXML and
                    ' in TBLCONTROL.BOXML, and strXML is rebuilt. The ledger inserts and the
                    ' approval-side calls therefore all see the changed AutoCr values.
                    If OprtnType = "Closure" Then
                        dsAccts = objTdll.FnXMLToDS(strBsnsXML, "")
                        For i As Integer = 0 To dsAccts.Tables(0).Rows.Count - 1
                            If dsAccts.Tables(0).Rows(i)("Purpose") = "Auto" Then
                                ' An "Auto" row takes its AutoCr from the row after it, when there
                                ' is one. An "Auto" row in last position keeps its own AutoCr.
                                If i + 1 < dsAccts.Tables(0).Rows.Count Then
                                    dsAccts.Tables(0).Rows(i)("AutoCr") = dsAccts.Tables(0).Rows(i + 1)("AutoCr")
                                End If
                            End If
                        Next
                        strBsnsXML = objTdll.FnDSToXML(dsAccts)
                        dsLon.Tables("TBLCONTROL").Rows(0)("BOXML") = strBsnsXML
                        strXML = objXMLMsg.FuncSetXMLString(ColnEntVar, dsLon, StrErrMsg)
                    End If
                    '------------------------------------------------------------------------------------------'

                    If ArrFnRetVal(0) <> "0" And strAppTag <> "Y" Then
                        If AllowOverride = False Then
                            ' Without override, FnGetSplInfo can return "0" with a message, and
                            ' that halts the posting before any transaction starts. With override
                            ' the check is skipped by forcing "-1".
                            strArrSplCode = objDalTxn.FnGetSplInfo(strUniqueID, strBrID, strPrdID, _
                                                                           strAcctID)
                        Else
                            strArrSplCode(0) = "-1"
                        End If
                        If strArrSplCode(0) = "0" Then
                            StrErrMsg = strArrSplCode(1)
                            ' Element 1 is reused to carry the screen XML, now holding the
                            ' special-information message, back to the caller.
                            strArrSplCode(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsLon, StrErrMsg)
                            Return strArrSplCode
                        End If
                        ' strTxnFlg marks an open transaction, so the Catch block knows it must
                        ' roll back.
                        objTxn.FuncBeginTransaction(strUniqueID, DAComCon.UdtTransactionLevel.ReadCommitted)
                        strTxnFlg = "Y"
                        ObjILP.ScrXmlCaption = ScrXmlCaption
                        ' Inserts the ledger entry from strXML, which already carries the group ID
                        ' reset and any Closure rewrite. On "-1", element 1 holds the new group ID
                        ' and element 4 the message. On any other status, element 1 holds the
                        ' message.
                        strArrStageCode = ObjILP.FnInsertInstLdgrEntry(strUniqueID, strXML, "LON", "", AllowOverride, 0)

                        If strArrStageCode(0) = "-1" Then
                            ArrFnRetVal(0) = "-1"
                            StrErrMsg = strArrStageCode(4)
                            intInsGrp = strArrStageCode(1)
                            If (strScrID = "LS42" Or strScrID = "LS92" Or strScrID = "LS90") And strAppTag <> "Y" Then
                                ' Detail rows are written for LS42, LS92 and LS90 with the new
                                ' group ID. Their status replaces the ledger status, so a "0" here
                                ' ends in a rollback with E001.
                                ArrFnRetVal = objDalTxn.Fn_LON_sDmdDet_INS(strUniqueID, strMnuId, intInsGrp.ToString, strOprBrID, strBsnsXML)
                            End If
                        Else
                            ' A ledger result other than "-1" is treated as a refusal with its own
                            ' message, so the closing block rolls back without adding E001.
                            ArrFnRetVal(0) = "0"
                            StrErrMsg = strArrStageCode(1)
                            strMsg = "Y"
                        End If

                        If ArrFnRetVal(0) <> "0" Then
                            ' The unauthorised-transaction record is written only when every
                            ' earlier step succeeded. Its status then decides commit or rollback.
                            ArrFnRetVal = objApprval.FnInsertUnauthTxn(strUniqueID, FnRtnXMLForApprvl())
                        End If

                        'In Suspense Posting the pkid for the Draft Table is the TxnID
                        '----------Record Deletion From The Draft Table -----------------'
                        If strOperation = "GC" And IsRetVal = True And ArrFnRetVal(0) <> "0" Then
                            ' IsRetVal is never cleared in this branch, so only the GC operation
                            ' and a non-"0" status gate the deletion. A deletion result of "0" is
                            ' reported with P027 and sets strMsg to "Y", which leads to a rollback
                            ' without E001.
                            ArrFnRetVal = objDraft.FnDeleteDraft(strUniqueID, strPKID)
                            If ArrFnRetVal(0) = "0" Then
                                ArrFnRetVal(0) = "0"
                                StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P027", "ERROR", objTdll.FNReadResource("P027", strLang, "MSG"), "")
                                strMsg = "Y"
                            End If
                        End If
                        '-----------------------------------------------------------'
                    ElseIf ArrFnRetVal(0) <> "0" And strAppTag = "Y" Then
                        ' Approval branch. It opens the same kind of transaction and clears
                        ' IsRetVal on any failed step. That blocks the ledger insert, the header
                        ' insert and the draft deletion further down.
                        objTxn.FuncBeginTransaction(strUniqueID, DAComCon.UdtTransactionLevel.ReadCommitted)
                        strTxnFlg = "Y"
                        ObjILP.ScrXmlCaption = ScrXmlCaption
                        If (strScrID = "LS42" Or strScrID = "LS92" Or strScrID = "LS90") And strAppTag <> "Y" Then
                            ArrFnRetVal = objDalTxn.Fn_LON_sDmdDet_INS(strUniqueID, strMnuId, intInsGrp.ToString, strOprBrID, strBsnsXML)
                        End If
                        If strScrID = "LS42" Then
                            ' Only LS42 runs this update. Its result overwrites ArrFnRetVal, which
                            ' is set again before the closing decision whether or not IsRetVal
                            ' stays True.
                            ArrFnRetVal = objDalTxn.Fn_LON_sLnAmtUPD_App(strUniqueID, strMnuId, strBsnsXML)
                            If ArrFnRetVal(0) = "0" Then
                                IsRetVal = False
                                StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "E001", "ERROR", objTdll.FNReadResource("E001", strLang, "MSG"), "")
                            End If
                        End If
                        ' Returns the distinct accounts in the business XML. Any status other than
                        ' "-1" skips all schedule work and leaves IsRetVal as it is.
                        arrFnUpdVal = objDalTxn.Fn_SAM_sGetDistAcct(strUniqueID, strBsnsXML)
                        If arrFnUpdVal(0) = "-1" Then
                            dsSplit = objTdll.FnXMLToDS(arrFnUpdVal(1), "")
                            If strScrID = "LS42" Or strScrID = "LS90" Then
                                ' LS42 and LS90 fetch schedule details. dsSchd is parsed before
                                ' the status is checked, and its rows are later read by the same
                                ' index as the distinct accounts.
                                arrFnUpdVal = objDalTxn.Fn_LON_sGetSchldDet(strUniqueID, strBsnsXML)
                                dsSchd = objTdll.FnXMLToDS(arrFnUpdVal(1), "")
                                If arrFnUpdVal(0) = "-1" Then
                                    ' Fetches interest details for the product, currency and
                                    ' business date with the "DBT" code. This call signals success
                                    ' with "1" rather than "-1", and its result overwrites
                                    ' ArrFnRetVal for now.
                                    ArrFnRetVal = objparam.FnFetchIntDetl(strUniqueID, strPrdID, strCyID, "DBT", strBusnDt)
                                    If ArrFnRetVal(0) = "1" Then
                                        dsPrd = objTdll.FnXMLToDS(ArrFnRetVal(1), "")

                                        ' The two returned tables are renamed IRHDR and IRDET, so
                                        ' the XML built below carries those names.
                                        dsPrd.Tables(0).TableName = "IRHDR"
                                        dsPrd.Tables(1).TableName = "IRDET"
                                        ' A DataTable can belong to only one DataSet, so the
                                        ' header is copied before being added to dsDetl. The
                                        ' original is removed from dsPrd so that the stamped copy
                                        ' can be added back under the same name without a
                                        ' duplicate-name error.
                                        dt = dsPrd.Tables(0).Copy
                                        dsPrd.Tables.Remove("IRHDR")
                                        dsDetl.Tables.Add(dt)
                                        ' Stamps the header copy with the current user and log
                                        ' date as creator and approver, sets Approve "Y", Reject
                                        ' "N" and SendToEdit "N", and blanks the last-modified
                                        ' fields.
                                        FnAssignToDS(dsDetl, "LSTMODBY", "")
                                        FnAssignToDS(dsDetl, "LSTMODDT", "")
                                        FnAssignToDS(dsDetl, "LSTAPPRVDBY", strUserID)
                                        FnAssignToDS(dsDetl, "LSTAPPRVDDT", strLogDt)
                                        FnAssignToDS(dsDetl, "Approve", "Y")
                                        FnAssignToDS(dsDetl, "Reject", "N")
                                        FnAssignToDS(dsDetl, "SendToEdit", "N")
                                        FnAssignToDS(dsDetl, "CrtdBy", strUserID)
                                        FnAssignToDS(dsDetl, "CrtdDt", strLogDt)
                                        ' The stamped header is read back as dsDetl's first table
                                        ' and copied into dsPrd. strIRXml then holds IRDET plus
                                        ' the stamped IRHDR.
                                        dt = dsDetl.Tables(0).Copy

                                        dsPrd.Tables.Add(dt)
                                        strIRXml = objTdll.FnDSToXML(dsPrd)
                                    Else
                                        ' Without interest details an empty IR XML is sent, and
                                        ' the first-disbursement update still runs.
                                        strIRXml = ""
                                    End If
                                    ' A "0" from the first-disbursement date update clears
                                    ' IsRetVal and adds E001, while the remaining steps still run.
                                    arrFnUpdVal = objDalTxn.Fn_LON_sFirstDisbDt_UPD(strUniqueID, strBsnsXML, strIRXml, strUserID, strBusnDt)
                                    If arrFnUpdVal(0) = "0" Then
                                        IsRetVal = False
                                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "E001", "ERROR", objTdll.FNReadResource("E001", strLang, "MSG"), "")
                                    End If
                                End If
                                ' Repayment details are loaded for LS42 and LS90 whatever the
                                ' schedule status. Their rows are read by the same index as
                                ' dsSplit.
                                arrFnUpdVal = objDalTxn.Fn_LON_sGetRepayDet(strUniqueID, strBsnsXML)
                                dsRepy = objTdll.FnXMLToDS(arrFnUpdVal(1), "")
                            End If
                            ' dsAcctDt holds the business rows, after any Closure rewrite, and it
                            ' is filtered once per distinct account.
                            dsAcctDt = objTdll.FnXMLToDS(strBsnsXML, "")
                            ' Each distinct account gets its own schedule result. Rows of dsSplit,
                            ' dsRepy and dsSchd are matched only by position iLoop, so the three
                            ' queries must list accounts in the same order.
                            For iLoop As Integer = 0 To dsSplit.Tables(0).Rows.Count - 1
                                dvView = New DataView(dsAcctDt.Tables(0))
                                ' arrSchFail keeps a failed schedule insert that is not the last
                                ' one for the account. A later failure overwrites it.
                                Dim arrSchFail() As String = Nothing
                                arrFnUpdVal(0) = "-1"
                                ' The filter is set on the table's DefaultView, not on dvView, and
                                ' every read below uses DefaultView(0), the first matching row.
                                ' With no match that indexer throws, which reaches the Catch and
                                ' rolls back.
                                dvView.Table.DefaultView.RowFilter = "AcctID='" & dsSplit.Tables(0).Rows(iLoop).Item("AcctID") & "' and PrdID='" & dsSplit.Tables(0).Rows(iLoop).Item("PrdID") & "' and BrID='" & dsSplit.Tables(0).Rows(iLoop).Item("BrID") & "'"
                                If strScrID = "LS42" Or strScrID = "LS90" Then
                                    ' Only LS42 and LS90 read DmdStarted. Other screens leave
                                    ' strErrCd empty, so their loop passes run no calls and count
                                    ' as successes.
                                    strErrCd = dvView.Table.DefaultView(0).Item("DmdStarted")
                                Else
                                    strErrCd = ""
                                End If
                                ' When DmdStarted is "Y", the repayment is recalculated from the
                                ' matching dsRepy row, and schedule rows are written according to
                                ' its RepayMethod.
                                If (strScrID = "LS42" Or strScrID = "LS90") And strErrCd = "Y" Then
                                    arrFnUpdVal = ObjRepay.FnCalcRepayments(dsRepy.Tables(0).Rows(iLoop).Item("RepayMethod"), _
                                                                       dsRepy.Tables(0).Rows(iLoop).Item("Amount"), _
                                                                       dsRepy.Tables(0).Rows(iLoop).Item("TenureYears"), _
                                                                       dsRepy.Tables(0).Rows(iLoop).Item("TenureMonths"), _
                                                                       dsRepy.Tables(0).Rows(iLoop).Item("TenureDays"), _
                                                                       dsRepy.Tables(0).Rows(iLoop).Item("ROI"), _
                                                                       dsRepy.Tables(0).Rows(iLoop).Item("IntRepayFreq"))
                                    ' A "0" clears IsRetVal. Because no later call runs for this
                                    ' account, that same "0" is then reported with the account
                                    ' key.
                                    If arrFnUpdVal(0) = "0" Then
                                        IsRetVal = False
                                    End If
                                    ' Row 0 of the calculation result supplies the instalment
                                    ' figures used below.
                                    If arrFnUpdVal(0) = "-1" Then
                                        dsTrans = objTdll.FnXMLToDS(arrFnUpdVal(1), "")
                                        If dsRepy.Tables(0).Rows(iLoop).Item("RepayMethod") = "EFIFR" Then
                                            ' EFIFR uses separate first-instalment and
                                            ' remaining-instalment figures, each split into
                                            ' amount, principal and interest.
                                            strIstRpyMnt1 = dsTrans.Tables(0).Rows(0).Item("IstRpyMntAmt")
                                            strIstRpyMntPrn1 = dsTrans.Tables(0).Rows(0).Item("IstRpyMntPrin")
                                            strIstRpyMntInt1 = dsTrans.Tables(0).Rows(0).Item("IstRpyMntInt")

                                            strOthRpyMnt = dsTrans.Tables(0).Rows(0).Item("RestRpyMntAmt")
                                            strOthRpyMntPrn = dsTrans.Tables(0).Rows(0).Item("RestRpyMntPrin")
                                            strOthRpyMNtInt = dsTrans.Tables(0).Rows(0).Item("RestRpyMntInt")
                                            Dim dt As Date
                                            ' The next instalment date is EffectDt plus one month,
                                            ' then plus one day. 15 Jan gives 15 Feb, then 16 Feb;
                                            ' 31 Jan in a non-leap year gives 28 Feb, then 1 Mar.
                                            ' The date passes through ToString and CDate, so it
                                            ' round-trips in the current culture.
                                            dt = DateAdd(DateInterval.Month, 1, dsSchd.Tables(0).Rows(iLoop).Item("EffectDt"))
                                            strIstSchDt = dt.ToString
                                            dt = DateAdd(DateInterval.Day, 1, CDate(strIstSchDt))
                                            strIstSchDt = dt.ToString
                                            ' Compares the business date text with the schedule
                                            ' row's EffectDt. When they match, two rows are
                                            ' written. Otherwise a zero row at the business date
                                            ' comes first and the same two rows follow.
                                            If strBusnDt = dsSchd.Tables(0).Rows(iLoop).Item("EffectDt") Then
                                                ' First-instalment row dated EffectDt. It passes the
                                                ' schedule's tenure with the first-instalment
                                                ' principal, interest and amount.
                                                arrFnUpdVal = ObjSchld.FnInsertSchDetls(strUniqueID, _
                                                                              dvView.Table.DefaultView(0).Item("BrID"),
                                                                              dvView.Table.DefaultView(0).Item("PrdID"),
                                                                              dvView.Table.DefaultView(0).Item("AcctID"),
                                                                              dsSchd.Tables(0).Rows(iLoop).Item("LnAmt"),
                                                                              dsSchd.Tables(0).Rows(iLoop).Item("TenureDays"),
                                                                              dsSchd.Tables(0).Rows(iLoop).Item("TenureMonths"),
                                                                              dsSchd.Tables(0).Rows(iLoop).Item("TenureYears"),
                                                                              strBusnDt,
                                                                              dsSchd.Tables(0).Rows(iLoop).Item("EffectDt"),
                                                                              strIstRpyMntPrn1,
                                                                              strIstRpyMntInt1,
                                                                              strIstRpyMnt1,
                                                                              strLogDt,
                                                                              strUserID, "", "")
                                                ' A failure here is kept in arrSchFail because the
                                                ' next call overwrites arrFnUpdVal.
                                                If arrFnUpdVal(0) = "0" Then arrSchFail = arrFnUpdVal
                                                ' Remaining-instalment row dated strIstSchDt, with
                                                ' the remaining principal, interest and amount. Its
                                                ' result is the one tested for this account unless
                                                ' an earlier insert failed.
                                                arrFnUpdVal = ObjSchld.FnInsertSchDetls(strUniqueID, _
                                                                             dvView.Table.DefaultView(0).Item("BrID"),
                                                                             dvView.Table.DefaultView(0).Item("PrdID"),
                                                                             dvView.Table.DefaultView(0).Item("AcctID"),
                                                                             dsSchd.Tables(0).Rows(iLoop).Item("LnAmt"),
                                                                             dsSchd.Tables(0).Rows(iLoop).Item("TenureDays"),
                                                                             dsSchd.Tables(0).Rows(iLoop).Item("TenureMonths"),
                                                                             dsSchd.Tables(0).Rows(iLoop).Item("TenureYears"),
                                                                             strBusnDt,
                                                                             strIstSchDt,
                                                                             strOthRpyMntPrn,
                                                                             strOthRpyMNtInt,
                                                                             strOthRpyMnt,
                                                                             strLogDt,
                                                                             strUserID, "", "")
                                            Else
                                                ' Zero row dated the business date. It keeps the
                                                ' schedule's tenure and passes all three amounts as
                                                ' "0".
                                                arrFnUpdVal = ObjSchld.FnInsertSchDetls(strUniqueID, _
                                                                             dvView.Table.DefaultView(0).Item("BrID"),
                                                                             dvView.Table.DefaultView(0).Item("PrdID"),
                                                                             dvView.Table.DefaultView(0).Item("AcctID"),
                                                                             dsSchd.Tables(0).Rows(iLoop).Item("LnAmt"),
                                                                             dsSchd.Tables(0).Rows(iLoop).Item("TenureDays"),
                                                                             dsSchd.Tables(0).Rows(iLoop).Item("TenureMonths"),
                                                                             dsSchd.Tables(0).Rows(iLoop).Item("TenureYears"),
                                                                             strBusnDt,
                                                                             strBusnDt,
                                                                             "0",
                                                                             "0",
                                                                             "0",
                                                                             strLogDt,
                                                                             strUserID, "", "")
                                                ' Kept as a failure so the following inserts cannot
                                                ' hide it.
                                                If arrFnUpdVal(0) = "0" Then arrSchFail = arrFnUpdVal
                                                ' Same first-instalment row as when the dates match.
                                                arrFnUpdVal = ObjSchld.FnInsertSchDetls(strUniqueID, _
                                                                              dvView.Table.DefaultView(0).Item("BrID"),
                                                                              dvView.Table.DefaultView(0).Item("PrdID"),
                                                                              dvView.Table.DefaultView(0).Item("AcctID"),
                                                                              dsSchd.Tables(0).Rows(iLoop).Item("LnAmt"),
                                                                              dsSchd.Tables(0).Rows(iLoop).Item("TenureDays"),
                                                                              dsSchd.Tables(0).Rows(iLoop).Item("TenureMonths"),
                                                                              dsSchd.Tables(0).Rows(iLoop).Item("TenureYears"),
                                                                              strBusnDt,
                                                                              dsSchd.Tables(0).Rows(iLoop).Item("EffectDt"),
                                                                              strIstRpyMntPrn1,
                                                                              strIstRpyMntInt1,
                                                                              strIstRpyMnt1,
                                                                              strLogDt,
                                                                              strUserID, "", "")
                                                ' Kept as a failure so the last insert cannot hide
                                                ' it.
                                                If arrFnUpdVal(0) = "0" Then arrSchFail = arrFnUpdVal
                                                ' Same remaining-instalment row as when the dates
                                                ' match. Its result is tested unless an earlier
                                                ' insert failed.
                                                arrFnUpdVal = ObjSchld.FnInsertSchDetls(strUniqueID, _
                                                                             dvView.Table.DefaultView(0).Item("BrID"),
                                                                             dvView.Table.DefaultView(0).Item("PrdID"),
                                                                             dvView.Table.DefaultView(0).Item("AcctID"),
                                                                             dsSchd.Tables(0).Rows(iLoop).Item("LnAmt"),
                                                                             dsSchd.Tables(0).Rows(iLoop).Item("TenureDays"),
                                                                             dsSchd.Tables(0).Rows(iLoop).Item("TenureMonths"),
                                                                             dsSchd.Tables(0).Rows(iLoop).Item("TenureYears"),
                                                                             strBusnDt,
                                                                             strIstSchDt,
                                                                             strOthRpyMntPrn,
                                                                             strOthRpyMNtInt,
                                                                             strOthRpyMnt,
                                                                             strLogDt,
                                                                             strUserID, "", "")

                                            End If
                                        ElseIf dsRepy.Tables(0).Rows(iLoop).Item("RepayMethod") = "EFI" Then
                                            ' EFI uses only the first-instalment amount, passed in
                                            ' the third amount slot with the other two as "0".
                                            strIstRpyMnt1 = dsTrans.Tables(0).Rows(0).Item("IstRpyMntAmt")
                                            ' When the dates match, a single row dated EffectDt is
                                            ' written.
                                            If strBusnDt = dsSchd.Tables(0).Rows(iLoop).Item("EffectDt") Then
                                                arrFnUpdVal = ObjSchld.FnInsertSchDetls(strUniqueID, _
                                                                                  dvView.Table.DefaultView(0).Item("BrID"),
                                                                                  dvView.Table.DefaultView(0).Item("PrdID"),
                                                                                  dvView.Table.DefaultView(0).Item("AcctID"),
                                                                                  dsSchd.Tables(0).Rows(iLoop).Item("LnAmt"),
                                                                                  dsSchd.Tables(0).Rows(iLoop).Item("TenureDays"),
                                                                                  dsSchd.Tables(0).Rows(iLoop).Item("TenureMonths"),
                                                                                  dsSchd.Tables(0).Rows(iLoop).Item("TenureYears"),
                                                                                  strBusnDt,
                                                                                  dsSchd.Tables(0).Rows(iLoop).Item("EffectDt"),
                                                                                  "0",
                                                                                  "0",
                                                                                  strIstRpyMnt1,
                                                                                  strLogDt,
                                                                                  strUserID, "", "")
                                            Else
                                                ' Otherwise a zero row at the business date is
                                                ' written first. Its tenure and amounts are all "0",
                                                ' unlike the EFIFR zero row, which keeps the tenure.
                                                arrFnUpdVal = ObjSchld.FnInsertSchDetls(strUniqueID, _
                                                                                  dvView.Table.DefaultView(0).Item("BrID"),
                                                                                  dvView.Table.DefaultView(0).Item("PrdID"),
                                                                                  dvView.Table.DefaultView(0).Item("AcctID"),
                                                                                  dsSchd.Tables(0).Rows(iLoop).Item("LnAmt"),
                                                                                  "0",
                                                                                  "0",
                                                                                  "0",
                                                                                  strBusnDt,
                                                                                  strBusnDt,
                                                                                  "0",
                                                                                  "0",
                                                                                  "0",
                                                                                  strLogDt,
                                                                                  strUserID, "", "")
                                                If arrFnUpdVal(0) = "0" Then arrSchFail = arrFnUpdVal
                                                ' Then comes the EffectDt row with the same figures
                                                ' as when the dates match. Its result is tested
                                                ' unless the zero row failed.
                                                arrFnUpdVal = ObjSchld.FnInsertSchDetls(strUniqueID, _
                                                                                  dvView.Table.DefaultView(0).Item("BrID"),
                                                                                  dvView.Table.DefaultView(0).Item("PrdID"),
                                                                                  dvView.Table.DefaultView(0).Item("AcctID"),
                                                                                  dsSchd.Tables(0).Rows(iLoop).Item("LnAmt"),
                                                                                  dsSchd.Tables(0).Rows(iLoop).Item("TenureDays"),
                                                                                  dsSchd.Tables(0).Rows(iLoop).Item("TenureMonths"),
                                                                                  dsSchd.Tables(0).Rows(iLoop).Item("TenureYears"),
                                                                                  strBusnDt,
                                                                                  dsSchd.Tables(0).Rows(iLoop).Item("EffectDt"),
                                                                                  "0",
                                                                                  "0",
                                                                                  strIstRpyMnt1,
                                                                                  strLogDt,
                                                                                  strUserID, "", "")
                                            End If
                                        ElseIf dsRepy.Tables(0).Rows(iLoop).Item("RepayMethod") = "DBM" Then
                                            ' DBM passes the first-instalment amount in both the
                                            ' first and third amount slots, with "0" in the
                                            ' second.
                                            strIstRpyMnt = dsTrans.Tables(0).Rows(0).Item("IstRpyMntAmt")
                                            strIstRpyMnt1 = dsTrans.Tables(0).Rows(0).Item("IstRpyMntAmt")
                                            ' When the dates match, only the EffectDt row is
                                            ' written. Otherwise a zero row with zero tenure at
                                            ' the business date precedes it.
                                            If strBusnDt = dsSchd.Tables(0).Rows(iLoop).Item("EffectDt") Then
                                                arrFnUpdVal = ObjSchld.FnInsertSchDetls(strUniqueID, _
                                                                                  dvView.Table.DefaultView(0).Item("BrID"),
                                                                                  dvView.Table.DefaultView(0).Item("PrdID"),
                                                                                  dvView.Table.DefaultView(0).Item("AcctID"),
                                                                                  dsSchd.Tables(0).Rows(iLoop).Item("LnAmt"),
                                                                                  dsSchd.Tables(0).Rows(iLoop).Item("TenureDays"),
                                                                                  dsSchd.Tables(0).Rows(iLoop).Item("TenureMonths"),
                                                                                  dsSchd.Tables(0).Rows(iLoop).Item("TenureYears"),
                                                                                  strBusnDt,
                                                                                  dsSchd.Tables(0).Rows(iLoop).Item("EffectDt"),
                                                                                  strIstRpyMnt,
                                                                                  "0",
                                                                                  strIstRpyMnt1,
                                                                                  strLogDt,
                                                                                  strUserID, "", "")
                                            Else
                                                ' Zero row at the business date with tenure and
                                                ' amounts all "0". A failure is kept in arrSchFail.
                                                arrFnUpdVal = ObjSchld.FnInsertSchDetls(strUniqueID, _
                                                                                    dvView.Table.DefaultView(0).Item("BrID"),
                                                                                    dvView.Table.DefaultView(0).Item("PrdID"),
                                                                                    dvView.Table.DefaultView(0).Item("AcctID"),
                                                                                    dsSchd.Tables(0).Rows(iLoop).Item("LnAmt"),
                                                                                    "0",
                                                                                    "0",
                                                                                    "0",
                                                                                    strBusnDt,
                                                                                    strBusnDt,
                                                                                    "0",
                                                                                    "0",
                                                                                    "0",
                                                                                    strLogDt,
                                                                                    strUserID, "", "")
                                                If arrFnUpdVal(0) = "0" Then arrSchFail = arrFnUpdVal
                                                ' EffectDt row with the DBM figures. Its result is
                                                ' tested unless the zero row failed.
                                                arrFnUpdVal = ObjSchld.FnInsertSchDetls(strUniqueID, _
                                                                                 dvView.Table.DefaultView(0).Item("BrID"),
                                                                                 dvView.Table.DefaultView(0).Item("PrdID"),
                                                                                 dvView.Table.DefaultView(0).Item("AcctID"),
                                                                                 dsSchd.Tables(0).Rows(iLoop).Item("LnAmt"),
                                                                                 dsSchd.Tables(0).Rows(iLoop).Item("TenureDays"),
                                                                                 dsSchd.Tables(0).Rows(iLoop).Item("TenureMonths"),
                                                                                 dsSchd.Tables(0).Rows(iLoop).Item("TenureYears"),
                                                                                 strBusnDt,
                                                                                 dsSchd.Tables(0).Rows(iLoop).Item("EffectDt"),
                                                                                 strIstRpyMnt,
                                                                                 "0",
                                                                                 strIstRpyMnt1,
                                                                                 strLogDt,
                                                                                 strUserID, "", "")
                                            End If
                                        Else
                                            ' Any other RepayMethod gets only a zero row at the
                                            ' business date, with zero tenure and zero amounts.
                                            arrFnUpdVal = ObjSchld.FnInsertSchDetls(strUniqueID, _
                                                                               dvView.Table.DefaultView(0).Item("BrID"),
                                                                               dvView.Table.DefaultView(0).Item("PrdID"),
                                                                               dvView.Table.DefaultView(0).Item("AcctID"),
                                                                               dsSchd.Tables(0).Rows(iLoop).Item("LnAmt"),
                                                                               "0",
                                                                               "0",
                                                                               "0",
                                                                               strBusnDt,
                                                                               strBusnDt,
                                                                               "0",
                                                                               "0",
                                                                               "0",
                                                                               strLogDt,
                                                                               strUserID, "", "")
                                        End If
                                    End If

                                End If
                                ' When DmdStarted is "N", only a schedule row flagged IsFirstDisb
                                ' "Y" gets one zero row, dated EffectDt with zero tenure.
                                ' DmdStarted values other than "Y" and "N" write nothing for the
                                ' account.
                                If (strScrID = "LS42" Or strScrID = "LS90") And strErrCd = "N" Then
                                    If dsSchd.Tables(0).Rows(iLoop).Item("IsFirstDisb") = "Y" Then
                                        arrFnUpdVal = ObjSchld.FnInsertSchDetls(strUniqueID, _
                                                                   dvView.Table.DefaultView(0).Item("BrID"),
                                                                   dvView.Table.DefaultView(0).Item("PrdID"),
                                                                   dvView.Table.DefaultView(0).Item("AcctID"),
                                                                   dsSchd.Tables(0).Rows(iLoop).Item("LnAmt"),
                                                                   "0",
                                                                   "0",
                                                                   "0",
                                                                   strBusnDt,
                                                                   dsSchd.Tables(0).Rows(iLoop).Item("EffectDt"),
                                                                   "0",
                                                                   "0",
                                                                   "0",
                                                                   strLogDt,
                                                                   strUserID, "", "")
                                    End If

                                End If
                                ' arrFnUpdVal holds the result of the call that ran last for
                                ' this account. That is the final schedule insert, or
                                ' FnCalcRepayments when it returned "0". A failed earlier insert
                                ' in the same branch takes its place. If nothing ran for this
                                ' account, the "-1" set at its start is tested.
                                If arrSchFail IsNot Nothing Then arrFnUpdVal = arrSchFail
                                ' The failure code becomes a localised message followed by the
                                ' account key as BrID|PrdID|AcctID. IsRetVal is cleared so no
                                ' ledger entry is written, but the remaining accounts are still
                                ' processed.
                                If arrFnUpdVal(0) = "0" Then
                                    strErr = objXMLMsg.FnGetMsg(arrFnUpdVal(1), strLang, "", "", _ScrXmlCaption)
                                    strErr = strErr + " " + dvView.Table.DefaultView(0).Item("BrID") + "|" + dvView.Table.DefaultView(0).Item("PrdID") + "|" + dvView.Table.DefaultView(0).Item("AcctID")
                                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, arrFnUpdVal(1), "ERROR", strErr, "")
                                    IsRetVal = False
                                End If
                            Next
                        End If
                        ' In approval mode the ledger entry is inserted only when every earlier
                        ' approval step and every account schedule succeeded.
                        If IsRetVal = True Then
                            ' Uses strXML, so the group ID reset and any Closure rewrite apply
                            ' here as well. The result elements mean the same as in the
                            ' non-approval insert.
                            strArrStageCode = ObjILP.FnInsertInstLdgrEntry(strUniqueID, strXML, "LON", "", AllowOverride, 0)

                            If strArrStageCode(0) = "-1" Then
                                ArrFnRetVal(0) = "-1"
                                StrErrMsg = strArrStageCode(4)
                                intInsGrp = strArrStageCode(1)
                                ' Unlike the non-approval branch, these screens call
                                ' Fn_LON_sDmdDetl_App here, with no approval-mode check. Its
                                ' status replaces the ledger status.
                                If (strScrID = "LS42" Or strScrID = "LS92" Or strScrID = "LS90") Then
                                    ArrFnRetVal = objDalTxn.Fn_LON_sDmdDetl_App(strUniqueID, strMnuId, intInsGrp.ToString, strOprBrID, strBsnsXML)
                                End If
                            Else
                                ArrFnRetVal(0) = "0"
                                StrErrMsg = strArrStageCode(1)
                                strMsg = "Y"
                            End If
                        End If
                        If ArrFnRetVal(0) <> "0" And IsRetVal = True Then
                            ' When the status is not "0" and IsRetVal is True, the result of this
                            ' call replaces ArrFnRetVal and decides commit or rollback.
                            ArrFnRetVal = objDalTxn.Fn_LON_sINSInstLdgr_H(strOprBrID, intInsGrp, strBusnDt, strUniqueID)
                        Else
                            ' Reached when IsRetVal is False or a step returned "0". The status
                            ' becomes "0" with strMsg "Y", so the closing block rolls back without
                            ' adding E001.
                            ArrFnRetVal(0) = "0"
                            strMsg = "Y"
                        End If
                        'In Suspense Posting the pkid for the Draft Table is the TxnID
                        '----------Record Deletion From The Draft Table -----------------'
                        If strOperation = "GC" And IsRetVal = True And ArrFnRetVal(0) <> "0" Then
                            ' Same draft deletion as in the non-approval branch, keyed by strPKID.
                            ' It is skipped once IsRetVal has been cleared.
                            ArrFnRetVal = objDraft.FnDeleteDraft(strUniqueID, strPKID)
                            If ArrFnRetVal(0) = "0" Then
                                ArrFnRetVal(0) = "0"
                                StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P027", "ERROR", objTdll.FNReadResource("P027", strLang, "MSG"), "")
                                strMsg = "Y"
                            End If
                        End If
                    End If

                End If

                ' Commit happens only on "-1". The group ID from the ledger insert is written back
                ' to the header and reported through P023, with that ID as the message parameter.
                If ArrFnRetVal(0) = "-1" Then

                    objTxn.FuncCommitTransaction(strUniqueID)

                    dsLon.Tables("LON_tInstLdgrHdr").Rows(0)("InsGrpID") = intInsGrp
                    strMsgs = clsXMLMessage.FnAssgnMsgParam(intInsGrp.ToString, objTdll.FNReadResource("P023", strLang, "MSG"))

                    ' P020 is added in approval mode and P006 otherwise. Either one comes before
                    ' the P023 message.
                    If strAppTag = "Y" Then
                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P020", "Process", objTdll.FNReadResource("P020", strLang, "MSG"), "")
                    Else
                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P006", "Process", objTdll.FNReadResource("P006", strLang, "MSG"), "")
                    End If

                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P023", "Process", strMsgs, "")

                ElseIf ArrFnRetVal(0) = "0" And strMsg = "N" Then
                    ' A "0" with no outcome message rolls back and adds the generic E001 error.
                    objTxn.FuncRollbackTransaction(strUniqueID)
                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "E001", "ERROR", objTdll.FNReadResource("E001", strLang, "MSG"), "")
                Else
                    ' Every other outcome rolls back, including a refusal with its own message and
                    ' a status that was never set. A header group ID of 0 is first changed to 1.
                    If dsLon.Tables("LON_tInstLdgrHdr").Rows(0)("InsGrpID") = 0 Then
                        dsLon.Tables("LON_tInstLdgrHdr").Rows(0)("InsGrpID") = 1
                    End If
                    objTxn.FuncRollbackTransaction(strUniqueID)
                End If
                ' LS90 gets DynTlBrChange set to "P|Y" whether the posting committed or rolled
                ' back.
                If strScrID = "LS90" Then
                    dsLon.Tables("TBLCONTROLDEF").Rows(0)("DynTlBrChange") = "P|Y"
                End If
                ' The returned XML is rebuilt from dsLon after the closing block, so it carries
                ' the final group ID and all messages.
                ArrFnRetVal(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsLon, StrErrMsg)

                Return ArrFnRetVal

            Catch ex As Exception
                ' Rolls back only when a transaction was begun. The bare Throw then rethrows with
                ' the original stack trace.
                If strTxnFlg = "Y" Then
                    objTxn.FuncRollbackTransaction(strUniqueID)
                End If
                Throw
            Finally
                ' Runs on every exit, including the early return and exceptions, so the connection
                ' opened for strUniqueID is always closed.
                objTxn.FuncCloseConnection(strUniqueID)
            End Try

        End Function

#End Region

#End Region

    End Class
End Namespace
