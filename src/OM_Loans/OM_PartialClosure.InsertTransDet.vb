' Saves a loan installment-ledger transaction from screen XML. When FnChkApprvTXN does not return
' "0", the entry is recorded and passed to FnInsertUnauthTxn. When it does return "0", the entry
' is applied directly, along with loan, disbursement and schedule rows. FnInsertTransDet parses
' the request into the shared dsLon, runs business and branch validation, and looks up the
' operation type and product. It depends on class-level state such as strBsnsXML, strScrID and
' strUniqueID, and it writes strAppTag, strTxnFlg and intInsGrp. In the result arrays, "-1" in
' element 0 means success and "0" means failure; the final status decides between commit and
' rollback.
Imports WELNONO.COMMON.log4net
Imports TTDataAccess.FRW.TTDataAccess.DAComCon
Imports TTDataAccess.FRW.TTDataAccess.DAComProCon
Imports TTDataAccess.FRW.TTDataAccess
Imports TTCommToolFrw.FRW.TTCommToolAndLg.ComToolAndLogger
Imports WELNONOFRW.FRW.TTXMLMessage
Imports WELNONO.FRW.WELNONOPROC

Imports System.Data.SqlClient

Namespace OM_Loans
'''Class Name   : OM_PartialClosure.vb
'''Description  :This class file contains the definition for the function which deals with the operations concerned with OM_PartialClosure


Partial Public Class OM_PartialClosure
	Inherits ConfigurationLayer
	''' <summary>
	''' Returns the last result array. Element 0 is the status: "-1" commits, and any other value
	''' rolls back. Element 1 is dsLon, serialized with every message appended. AllowOverride is
	''' passed on to branch validation and to the ledger insert. When it is True, the
	''' special-information check is skipped.
	''' </summary>
	Private Function FnInsertTransDet(ByVal strXML As String, ByVal AllowOverride As Boolean) As String()

		Dim strPrinAmt As String
		Dim strOutstdgAmt As String
		Dim strRefChargeCrAcctId As String
		Dim intPeriod As Double
		Dim IntRepayFreq As String
		Dim strOutBrID As String
		Dim strOutAcctID As String
		Dim strTxnXML As String

		Dim dtLdgrHdr As DataTable
		Dim dsScheduleDtls As DataSet
		Dim dvRepayFullDet As DataView

		Dim blnApprovalFlgbB As Boolean
		Dim dsInsttDet As DataSet = New DataSet

		Dim strPrin As String
		Dim blnRepayStarted As String
		Dim strEFIAmt As String
		Dim strInstAmt As String
		Dim strCP As String
		Dim strRestEFIAmt As String
		Dim strRestInstAmt As String
		Dim strRestCP As String
		Dim strNextBusDt As String
		Dim strAccBrIDArr() As String
		Dim strInstls() As String
		Dim strVArr() As String
		Dim strValArr() As String
		Dim strSpclOpr() As String
		Dim strAppStatus() As String
		Dim strOprArr() As String
		Dim intLdgr As Integer
		Dim dsFees As DataSet
		Dim dsDemand As DataSet
		Dim dsRates As DataSet
		Dim dsBrDet As DataSet
		Dim dsAcct As DataSet
		Dim dsCharge As DataSet
		Dim dsRepay As DataSet
		Dim dsAcErr As DataSet
		' Set to "Y" once a path has settled its own outcome. At the end it stops a "0" status
		' from also adding the generic E001 message.
		Dim strApprovedInGrpTmp As String = "N"


		Try

			Dim i As Integer
			Dim strErrDesc As String
			Dim strBusDt As Date

			' These arrays are preallocated so that indexed writes such as strSpclOpr(0) = "-1" or
			' strValArr(1) at the end work even when no call has replaced the array.
			strVArr = New String(2) {}
			strValArr = New String(2) {}
			strInstls = New String(4) {}
			strAccBrIDArr = New String(2) {}

			dsFees = New DataSet
			dsDemand = New DataSet
			dsRates = New DataSet()
			dsBrDet = New DataSet
			dsAcct = New DataSet
			dsScheduleDtls = New DataSet
			dsCharge = New DataSet
			dsRepay = New DataSet
			dtLdgrHdr = New DataTable
			dsAcErr = New DataSet

			' Stays True until an approval-path step returns "0". Once it is False, the second
			' ledger insert and Fn_LON_sINSInstLdgr_H are skipped and the status is forced to "0".
			blnApprovalFlgbB = True
			strSpclOpr = New String(2) {}

			' Loads the request into dsLon. All later reads and writes of header and control
			' fields go through dsLon and are serialized back with FuncSetXMLString.
			objXMLMsg.FuncGetXMLString(strXML, ColnEntVar, dsLon, StrErrMsg, XMLSchema)

			' With no business XML, nothing is validated or saved. strValArr keeps its unset
			' elements, which match neither "-1" nor "0", so the method ends in the final rollback
			' branch.
			If strBsnsXML <> "" Then
				' Unescapes entity-encoded markup, including the double-encoded &amp;gt; and
				' &amp;lt;. The result is wrapped in a single root element so the branch validator
				' receives one XML document.
				strTxnXML = strXML.Replace("&lt;", "<")
				strTxnXML = strTxnXML.Replace("&gt;", ">")
				strTxnXML = strTxnXML.Replace("&amp;gt;", ">")
				strTxnXML = strTxnXML.Replace("&amp;lt;", "<")
				strTxnXML = "<MAINTAG>" & strTxnXML & "</MAINTAG>"

				' The connection is keyed by strUniqueID. Every later data call uses that key, and
				' Finally closes it.
				strConn = objBConfg.GetCnStr
				objTxn.FuncCreateConnection(strUniqueID, strConn)
				' When the approval check returns "0", strAppTag becomes "Y" and the approval
				' branch below runs. This method never resets strAppTag.
				strAppStatus = objApprval.FnChkApprvTXN(strUniqueID, FnRtnXMLForApprvl())
				If strAppStatus(0) = "0" Then
					strAppTag = "Y"
				End If
				StrtblNm = "LON_tInstLdgrHdr"
				' Unless strIDHFetch is "Y", the group ID is zeroed before strXML is
				' re-serialized. The ledger insert therefore sees 0 rather than any ID carried in
				' the request.
				If strIDHFetch <> "Y" Then
					dsLon.Tables(StrtblNm).Rows(0)("InsGrpID") = 0
				End If
				strXML = objXMLMsg.FuncSetXMLString(ColnEntVar, dsLon, StrErrMsg)
				ScrXmlCaption = _ScrXmlCaption

				StrFldNm = "AcctID"

				' Any business-validation result other than "0" counts as passed. Screens LS42,
				' LS25, LS92, LS90 and LS12 then also run branch validation; every other screen is
				' simply given "-1".
				strValArr = ObjDalBusnValdn.Fn_SAM_sBusnsValdn(strUniqueID, strBsnsXML, strMnuId, strOprBrID)

				If strValArr(0) <> "0" Then
					If strScrID = "LS42" Or strScrID = "LS25" Or strScrID = "LS92" Or strScrID = "LS90" Or strScrID = "LS12" Then
						strValArr = ObjBRVal.FnBrValidation(strMnuId, strTxnXML, strOperation, strUniqueID, strLang, AllowOverride, _ScrXmlCaption, strLogDt, strUserID, "", "")
					Else
						strValArr(0) = "-1"
					End If
					' A "0" from branch validation keeps the failure and its text.
					' strApprovedInGrpTmp then suppresses E001 at the end.
					If strValArr(0) = "0" Then
						strValArr(0) = "0"
						StrErrMsg = strValArr(1)
						strApprovedInGrpTmp = "Y"
					End If

				Else
					' On a "0", element 1 is an error list. Each row's ERRORNO and CTRL give
					' localized text, which is suffixed with the row's VALUE and appended to
					' StrErrMsg.
					dsAcErr = objTdll.FnXMLToDS(strValArr(1), "")
					For intLdgr = 0 To (dsAcErr.Tables(0).Rows.Count - 1)
						strErrDesc = objXMLMsg.FnGetMsg(dsAcErr.Tables(0).Rows(intLdgr)("ERRORNO"), strLang, dsAcErr.Tables(0).Rows(intLdgr)("CTRL"), StrtblNm, _ScrXmlCaption)
						strErrDesc = strErrDesc + " " + dsAcErr.Tables(0).Rows(intLdgr)("VALUE")

						StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, dsAcErr.Tables(0).Rows(intLdgr)("ERRORNO"), "VALIDATION", strErrDesc, "")

					Next

					strApprovedInGrpTmp = "Y"
				End If

				' The first header row supplies the operation, branch and account. The operation
				' ID then yields the operation type and product ID from the first row of
				' FnSelOprtnType's result.
				stroprID = dsLon.Tables("LON_tInstLdgrHdr").Rows(0)("OprID")
				strOutBrID = dsLon.Tables("LON_tInstLdgrHdr").Rows(0)("BrID")
				strOutAcctID = dsLon.Tables("LON_tInstLdgrHdr").Rows(0)("AcctID")

				strOprArr = objDalTxn.FnSelOprtnType(strUniqueID, stroprID)
				dsOprtn = objTdll.FnXMLToDS(strOprArr(1), "")
				OprtnType = dsOprtn.Tables(0).Rows(0)("OprtnType")
				strPrdID = dsOprtn.Tables(0).Rows(0)("PrdID")

				' For closures, AutoCr values are rewritten before any save. Both BOXML in
				' TBLCONTROL and the strBsnsXML used later then carry the adjusted rows.
				If OprtnType = "Closure" Then

					dsDemand = objTdll.FnXMLToDS(strBsnsXML, "")

					' Rows are processed top-down, so each Auto row reads the next row's value
					' before that row changes. For example, AutoCr 10, 20, 30 with Purpose Auto,
					' Auto, Manual become 20, 30, 30.
					For i = 0 To dsDemand.Tables(0).Rows.Count - 1
						If dsDemand.Tables(0).Rows(i)("Purpose") = "Auto" And i + 1 < dsDemand.Tables(0).Rows.Count Then
							' Every row whose Purpose is "Auto" takes AutoCr from the row after
							' it. An "Auto" row on the last row keeps its own AutoCr.
							dsDemand.Tables(0).Rows(i)("AutoCr") = dsDemand.Tables(0).Rows(i + 1)("AutoCr")
						End If
					Next

					strBsnsXML = objTdll.FnDSToXML(dsDemand)

					dsLon.Tables("TBLCONTROL").Rows(0)("BOXML") = strBsnsXML
					strXML = objXMLMsg.FuncSetXMLString(ColnEntVar, dsLon, StrErrMsg)

				End If
				If strValArr(0) <> "0" And strAppTag <> "Y" Then
					If AllowOverride = False Then
						' Without override, a "0" from FnGetSplInfo stops the save. Its text
						' becomes the message and the method returns before any transaction
						' starts; Finally still closes the connection.
						strSpclOpr = objDalTxn.FnGetSplInfo(strUniqueID, strOutBrID, strPrdID, strOutAcctID)
					Else
						strSpclOpr(0) = "-1"
					End If
					If strSpclOpr(0) = "0" Then
						StrErrMsg = strSpclOpr(1)
						strSpclOpr(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsLon, StrErrMsg)
						Return strSpclOpr
					End If
					'''Beginning of the transaction
					objTxn.FuncBeginTransaction(strUniqueID, UdtTransactionLevel.ReadCommitted)
					' strTxnFlg marks an open transaction so that the Catch block knows to roll
					' back.
					strTxnFlg = "Y"
					ObjILP.ScrXmlCaption = ScrXmlCaption
					' A "-1" here means the ledger rows were written: element 1 carries the new
					' group ID and element 4 the message. Otherwise, element 1 carries the error
					' text. A non-numeric group ID makes CInt throw, which leads to the rollback
					' in Catch.
					strInstls = ObjILP.FnInsertInstLdgrEntry(strUniqueID, strXML, "LON", "", AllowOverride, 0)
					If strInstls(0) = "-1" Then
						strValArr(0) = "-1"
						StrErrMsg = strInstls(4)
						intInsGrp = CInt(strInstls(1))

						If (strScrID = "LS42" Or strScrID = "LS92" Or strScrID = "LS90") And strAppTag <> "Y" Then
							strValArr = objDalTxn.Fn_LON_sDmdDet_INS(strUniqueID, strMnuId, intInsGrp.ToString, strOprBrID, strBsnsXML)
						End If
					Else
						strValArr(0) = "0"
						StrErrMsg = strInstls(1)
						strApprovedInGrpTmp = "Y"
					End If

					' Only a successful ledger insert, plus the demand-detail insert where it
					' runs, reaches FnInsertUnauthTxn. Its result becomes the status that decides
					' the commit.
					If strValArr(0) <> "0" Then

						strValArr = objApprval.FnInsertUnauthTxn(strUniqueID, FnRtnXMLForApprvl())

					End If

					'- If operation is GC and txn is done then the draft has to be deleted
					If strOperation = "GC" And blnApprovalFlgbB = True And strValArr(0) <> "0" Then
						strValArr = objDraft.FnDeleteDraft(strUniqueID, strPKID)
						If strValArr(0) = "0" Then
							strValArr(0) = "0"
							StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P027", "ERROR", objTdll.FNReadResource("P027", strLang, "MSG"), "")

							strApprovedInGrpTmp = "Y"

						End If
					End If

				Else
					' Approval path. Several steps run in one transaction: the loan-amount update
					' on LS42, first-disbursement and schedule rows on LS42 and LS90, then the
					' ledger insert and Fn_LON_sINSInstLdgr_H.
					If strValArr(0) <> "0" And strAppTag = "Y" Then
						objTxn.FuncBeginTransaction(strUniqueID, UdtTransactionLevel.ReadCommitted)
						strTxnFlg = "Y"
						ObjILP.ScrXmlCaption = ScrXmlCaption

						If (strScrID = "LS42" Or strScrID = "LS92" Or strScrID = "LS90") And strAppTag <> "Y" Then
							strValArr = objDalTxn.Fn_LON_sDmdDet_INS(strUniqueID, strMnuId, intInsGrp.ToString, strOprBrID, strBsnsXML)
						End If

						' A "0" from the loan-amount update only clears blnApprovalFlgbB. Schedule
						' steps still run, but no ledger entry is written.
						If strScrID = "LS42" Then
							strValArr = objDalTxn.Fn_LON_sLnAmtUPD_App(strUniqueID, strMnuId, strBsnsXML)
							If strValArr(0) = "0" Then blnApprovalFlgbB = False
						End If
						' Returns the distinct accounts in the business XML. Any result other than
						' "-1" skips the whole schedule stage.
						strVArr = objDalTxn.Fn_SAM_sGetDistAcct(strUniqueID, strBsnsXML)
						If strVArr(0) = "-1" Then
							dsAcct = objTdll.FnXMLToDS(strVArr(1), "")

							If strScrID = "LS42" Or strScrID = "LS90" Then
								strVArr = objDalTxn.Fn_LON_sGetSchldDet(strUniqueID, strBsnsXML)
								dsScheduleDtls = objTdll.FnXMLToDS(strVArr(1), "")

								If strVArr(0) = "-1" Then

									' Fetches interest details for the product, currency, type DBT
									' and business date. This call signals success with "1", not
									' "-1"; on any other result the disbursement update receives
									' an empty strIRXml.
									strValArr = objparam.FnFetchIntDetl(strUniqueID, strPrdID, strCyID, "DBT", strBusnDt)

									If strValArr(0) = "1" Then
										dsPrd = objTdll.FnXMLToDS(strValArr(1), "")
										dsPrd.Tables(0).TableName = "IRHDR"
										dsPrd.Tables(1).TableName = "IRDET"

										' The header table is copied and removed because a
										' DataTable can belong to only one DataSet. The copy joins
										' dsDetl, where FnAssignToDS sets the approval audit
										' values, and a copy of dsDetl's first table then rejoins
										' dsPrd.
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
										strIRXml = ""
									End If

									strVArr = objDalTxn.Fn_LON_sFirstDisbDt_UPD(strUniqueID, strBsnsXML, strIRXml, strUserID, strBusnDt)
									If strVArr(0) = "0" Then blnApprovalFlgbB = False
								End If
								' The loop below indexes dsAcct, dsRepay and dsScheduleDtls with
								' the same intLdgr, so their rows must list accounts in the same
								' order.
								strVArr = objDalTxn.Fn_LON_sGetRepayDet(strUniqueID, strBsnsXML)
								dsRepay = objTdll.FnXMLToDS(strVArr(1), "")
							End If

							dsDemand = objTdll.FnXMLToDS(strBsnsXML, "")

							For intLdgr = 0 To dsAcct.Tables(0).Rows.Count - 1
								' The filter is set on the table's DefaultView, not on the new
								' DataView. Every DefaultView(0) read below therefore returns the
								' current account's first demand row. An account with no demand
								' row makes those reads throw, which ends in the rollback in
								' Catch.
								dvRepayFullDet = New DataView(dsDemand.Tables(0))
								dvRepayFullDet.Table.DefaultView.RowFilter = "AcctID='" & dsAcct.Tables(0).Rows(intLdgr)("AcctID") & "' and PrdID='" & dsAcct.Tables(0).Rows(intLdgr)("PrdID") & "' and BrID='" & dsAcct.Tables(0).Rows(intLdgr)("BrID") & "'"

								If strScrID = "LS42" Or strScrID = "LS90" Then
									' DmdStarted "Y" builds the schedule from a repayment
									' calculation, while "N" writes only a first-disbursement row.
									' Other screens write no schedule rows.
									blnRepayStarted = dvRepayFullDet.Table.DefaultView(0)("DmdStarted")
								Else
									blnRepayStarted = ""
								End If

								If (strScrID = "LS42" Or strScrID = "LS90") And blnRepayStarted = "Y" Then

									' The repayment method, amount, tenure, rate and interest
									' frequency come from the matching repay row. "0" marks
									' failure, and "-1" returns a table whose first row holds the
									' amounts used below.
									strVArr = ObjRepay.FnCalcRepayments(dsRepay.Tables(0).Rows(intLdgr)("RepayMethod"), dsRepay.Tables(0).Rows(intLdgr)("Amount"), dsRepay.Tables(0).Rows(intLdgr)("TenureYears"), dsRepay.Tables(0).Rows(intLdgr)("TenureMonths"), dsRepay.Tables(0).Rows(intLdgr)("TenureDays"), dsRepay.Tables(0).Rows(intLdgr)("ROI"), dsRepay.Tables(0).Rows(intLdgr)("IntRepayFreq"))

									If strVArr(0) = "0" Then
										blnApprovalFlgbB = False
									End If

									If strVArr(0) = "-1" Then

										dsInsttDet = objTdll.FnXMLToDS(strVArr(1), "")

										If dsRepay.Tables(0).Rows(intLdgr)("RepayMethod") = "EFIFR" Then
											strEFIAmt = dsInsttDet.Tables(0).Rows(0)("IstRpyMntAmt")
											strInstAmt = dsInsttDet.Tables(0).Rows(0)("IstRpyMntPrin")
											strCP = dsInsttDet.Tables(0).Rows(0)("IstRpyMntInt")
											strRestEFIAmt = dsInsttDet.Tables(0).Rows(0)("RestRpyMntAmt")
											strRestInstAmt = dsInsttDet.Tables(0).Rows(0)("RestRpyMntPrin")
											strRestCP = dsInsttDet.Tables(0).Rows(0)("RestRpyMntInt")

											' The rest-of-schedule date is EffectDt plus one month
											' plus one day, computed through a string round trip.
											' For example, 15 Jan gives 15 Feb and then 16 Feb,
											' and 31 Jan gives the last day of February and then 1
											' March.
											strBusDt = DateAdd(DateInterval.Month, 1, dsScheduleDtls.Tables(0).Rows(intLdgr)("EffectDt"))
											strNextBusDt = strBusDt.ToString
											strBusDt = DateAdd(DateInterval.Day, 1, CDate(strNextBusDt))
											strNextBusDt = strBusDt.ToString
											' When the business date equals EffectDt, two rows are
											' written: the first installment at EffectDt and the
											' remainder at the next date. Otherwise a zero row
											' dated the business date comes first, making three
											' rows. The arguments are ordered principal, interest,
											' total.
											If strBusnDt = dsScheduleDtls.Tables(0).Rows(intLdgr)("EffectDt") Then

												strVArr = ObjSchld.FnInsertSchDetls(strUniqueID, dvRepayFullDet.Table.DefaultView(0)("BrID"), dvRepayFullDet.Table.DefaultView(0)("PrdID"), dvRepayFullDet.Table.DefaultView(0)("AcctID"), dsScheduleDtls.Tables(0).Rows(intLdgr)("LnAmt"), dsScheduleDtls.Tables(0).Rows(intLdgr)("TenureDays"), dsScheduleDtls.Tables(0).Rows(intLdgr)("TenureMonths"), dsScheduleDtls.Tables(0).Rows(intLdgr)("TenureYears"), strBusnDt, dsScheduleDtls.Tables(0).Rows(intLdgr)("EffectDt"), strInstAmt, strCP, strEFIAmt, strLogDt, strUserID, "", "")
												If strVArr(0) = "0" Then blnApprovalFlgbB = False

												strVArr = ObjSchld.FnInsertSchDetls(strUniqueID, dvRepayFullDet.Table.DefaultView(0)("BrID"), dvRepayFullDet.Table.DefaultView(0)("PrdID"), dvRepayFullDet.Table.DefaultView(0)("AcctID"), dsScheduleDtls.Tables(0).Rows(intLdgr)("LnAmt"), dsScheduleDtls.Tables(0).Rows(intLdgr)("TenureDays"), dsScheduleDtls.Tables(0).Rows(intLdgr)("TenureMonths"), dsScheduleDtls.Tables(0).Rows(intLdgr)("TenureYears"), strBusnDt, strNextBusDt, strRestInstAmt, strRestCP, strRestEFIAmt, strLogDt, strUserID, "", "")
											Else
												strVArr = ObjSchld.FnInsertSchDetls(strUniqueID, dvRepayFullDet.Table.DefaultView(0)("BrID"), dvRepayFullDet.Table.DefaultView(0)("PrdID"), dvRepayFullDet.Table.DefaultView(0)("AcctID"), dsScheduleDtls.Tables(0).Rows(intLdgr)("LnAmt"), dsScheduleDtls.Tables(0).Rows(intLdgr)("TenureDays"), dsScheduleDtls.Tables(0).Rows(intLdgr)("TenureMonths"), dsScheduleDtls.Tables(0).Rows(intLdgr)("TenureYears"), strBusnDt, strBusnDt, "0", "0", "0", strLogDt, strUserID, "", "")
												If strVArr(0) = "0" Then blnApprovalFlgbB = False
												strVArr = ObjSchld.FnInsertSchDetls(strUniqueID, dvRepayFullDet.Table.DefaultView(0)("BrID"), dvRepayFullDet.Table.DefaultView(0)("PrdID"), dvRepayFullDet.Table.DefaultView(0)("AcctID"), dsScheduleDtls.Tables(0).Rows(intLdgr)("LnAmt"), dsScheduleDtls.Tables(0).Rows(intLdgr)("TenureDays"), dsScheduleDtls.Tables(0).Rows(intLdgr)("TenureMonths"), dsScheduleDtls.Tables(0).Rows(intLdgr)("TenureYears"), strBusnDt, dsScheduleDtls.Tables(0).Rows(intLdgr)("EffectDt"), strInstAmt, strCP, strEFIAmt, strLogDt, strUserID, "", "")
												If strVArr(0) = "0" Then blnApprovalFlgbB = False
												strVArr = ObjSchld.FnInsertSchDetls(strUniqueID, dvRepayFullDet.Table.DefaultView(0)("BrID"), dvRepayFullDet.Table.DefaultView(0)("PrdID"), dvRepayFullDet.Table.DefaultView(0)("AcctID"), dsScheduleDtls.Tables(0).Rows(intLdgr)("LnAmt"), dsScheduleDtls.Tables(0).Rows(intLdgr)("TenureDays"), dsScheduleDtls.Tables(0).Rows(intLdgr)("TenureMonths"), dsScheduleDtls.Tables(0).Rows(intLdgr)("TenureYears"), strBusnDt, strNextBusDt, strRestInstAmt, strRestCP, strRestEFIAmt, strLogDt, strUserID, "", "")
											End If
										Else


											' EFI passes IstRpyMntAmt only as the total, with zero
											' principal and interest. The extra zero row for a
											' different business date also carries zero tenure.
											If dsRepay.Tables(0).Rows(intLdgr)("RepayMethod") = "EFI" Then
												strPrin = dsInsttDet.Tables(0).Rows(0)("IstRpyMntAmt")
												If strBusnDt = dsScheduleDtls.Tables(0).Rows(intLdgr)("EffectDt") Then
													strVArr = ObjSchld.FnInsertSchDetls(strUniqueID, dvRepayFullDet.Table.DefaultView(0)("BrID"), dvRepayFullDet.Table.DefaultView(0)("PrdID"), dvRepayFullDet.Table.DefaultView(0)("AcctID"), dsScheduleDtls.Tables(0).Rows(intLdgr)("LnAmt"), dsScheduleDtls.Tables(0).Rows(intLdgr)("TenureDays"), dsScheduleDtls.Tables(0).Rows(intLdgr)("TenureMonths"), dsScheduleDtls.Tables(0).Rows(intLdgr)("TenureYears"), strBusnDt, dsScheduleDtls.Tables(0).Rows(intLdgr)("EffectDt"), "0", "0", strPrin, strLogDt, strUserID, "", "")
												Else
													strVArr = ObjSchld.FnInsertSchDetls(strUniqueID, dvRepayFullDet.Table.DefaultView(0)("BrID"), dvRepayFullDet.Table.DefaultView(0)("PrdID"), dvRepayFullDet.Table.DefaultView(0)("AcctID"), dsScheduleDtls.Tables(0).Rows(intLdgr)("LnAmt"), "0", "0", "0", strBusnDt, strBusnDt, "0", "0", "0", strLogDt, strUserID, "", "")
													If strVArr(0) = "0" Then blnApprovalFlgbB = False
													strVArr = ObjSchld.FnInsertSchDetls(strUniqueID, dvRepayFullDet.Table.DefaultView(0)("BrID"), dvRepayFullDet.Table.DefaultView(0)("PrdID"), dvRepayFullDet.Table.DefaultView(0)("AcctID"), dsScheduleDtls.Tables(0).Rows(intLdgr)("LnAmt"), dsScheduleDtls.Tables(0).Rows(intLdgr)("TenureDays"), dsScheduleDtls.Tables(0).Rows(intLdgr)("TenureMonths"), dsScheduleDtls.Tables(0).Rows(intLdgr)("TenureYears"), strBusnDt, dsScheduleDtls.Tables(0).Rows(intLdgr)("EffectDt"), "0", "0", strPrin, strLogDt, strUserID, "", "")
												End If
											Else

												' DBM passes the same IstRpyMntAmt in both the
												' principal and total positions, with zero interest.
												If dsRepay.Tables(0).Rows(intLdgr)("RepayMethod") = "DBM" Then
													strCP = dsInsttDet.Tables(0).Rows(0)("IstRpyMntAmt")
													strPrin = dsInsttDet.Tables(0).Rows(0)("IstRpyMntAmt")
													If strBusnDt = dsScheduleDtls.Tables(0).Rows(intLdgr)("EffectDt") Then
														strVArr = ObjSchld.FnInsertSchDetls(strUniqueID, dvRepayFullDet.Table.DefaultView(0)("BrID"), dvRepayFullDet.Table.DefaultView(0)("PrdID"), dvRepayFullDet.Table.DefaultView(0)("AcctID"), dsScheduleDtls.Tables(0).Rows(intLdgr)("LnAmt"), dsScheduleDtls.Tables(0).Rows(intLdgr)("TenureDays"), dsScheduleDtls.Tables(0).Rows(intLdgr)("TenureMonths"), dsScheduleDtls.Tables(0).Rows(intLdgr)("TenureYears"), strBusnDt, dsScheduleDtls.Tables(0).Rows(intLdgr)("EffectDt"), strCP, "0", strPrin, strLogDt, strUserID, "", "")
													Else

														strVArr = ObjSchld.FnInsertSchDetls(strUniqueID, dvRepayFullDet.Table.DefaultView(0)("BrID"), dvRepayFullDet.Table.DefaultView(0)("PrdID"), dvRepayFullDet.Table.DefaultView(0)("AcctID"), dsScheduleDtls.Tables(0).Rows(intLdgr)("LnAmt"), "0", "0", "0", strBusnDt, strBusnDt, "0", "0", "0", strLogDt, strUserID, "", "")
														If strVArr(0) = "0" Then blnApprovalFlgbB = False
														strVArr = ObjSchld.FnInsertSchDetls(strUniqueID, dvRepayFullDet.Table.DefaultView(0)("BrID"), dvRepayFullDet.Table.DefaultView(0)("PrdID"), dvRepayFullDet.Table.DefaultView(0)("AcctID"), dsScheduleDtls.Tables(0).Rows(intLdgr)("LnAmt"), dsScheduleDtls.Tables(0).Rows(intLdgr)("TenureDays"), dsScheduleDtls.Tables(0).Rows(intLdgr)("TenureMonths"), dsScheduleDtls.Tables(0).Rows(intLdgr)("TenureYears"), strBusnDt, dsScheduleDtls.Tables(0).Rows(intLdgr)("EffectDt"), strCP, "0", strPrin, strLogDt, strUserID, "", "")
													End If
												Else
													' Any other repayment method gets only a zero row at
													' the business date.
													strVArr = ObjSchld.FnInsertSchDetls(strUniqueID, dvRepayFullDet.Table.DefaultView(0)("BrID"), dvRepayFullDet.Table.DefaultView(0)("PrdID"), dvRepayFullDet.Table.DefaultView(0)("AcctID"), dsScheduleDtls.Tables(0).Rows(intLdgr)("LnAmt"), "0", "0", "0", strBusnDt, strBusnDt, "0", "0", "0", strLogDt, strUserID, "", "")
												End If
											End If
										End If
									End If
								Else

									If (strScrID = "LS42" Or strScrID = "LS90") And blnRepayStarted = "N" Then
										' Before repayment starts, a schedule row is written only
										' for a first disbursement, with zero amounts and tenure,
										' dated EffectDt.
										If dsScheduleDtls.Tables(0).Rows(intLdgr)("IsFirstDisb") = "Y" Then
											strVArr = ObjSchld.FnInsertSchDetls(strUniqueID, dvRepayFullDet.Table.DefaultView(0)("BrID"), dvRepayFullDet.Table.DefaultView(0)("PrdID"), dvRepayFullDet.Table.DefaultView(0)("AcctID"), dsScheduleDtls.Tables(0).Rows(intLdgr)("LnAmt"), "0", "0", "0", strBusnDt, dsScheduleDtls.Tables(0).Rows(intLdgr)("EffectDt"), "0", "0", "0", strLogDt, strUserID, "", "")
										End If
									End If

								End If

								' Only the last call's result for this account is checked. Where
								' the branch made several inserts, an earlier failure is caught
								' only by the flag checks placed after it. On screens other than
								' LS42 and LS90, strVArr still holds the "-1" from
								' Fn_SAM_sGetDistAcct, so nothing is reported.
								If strVArr(0) = "0" Then
									strErrDesc = objXMLMsg.FnGetMsg(strVArr(1), strLang, "", "", _ScrXmlCaption)
									strErrDesc = strErrDesc + " " + dvRepayFullDet.Table.DefaultView(0)("BrID") + "|" + dvRepayFullDet.Table.DefaultView(0)("PrdID") + "|" + dvRepayFullDet.Table.DefaultView(0)("AcctID")
									StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, strVArr(1), "ERROR", strErrDesc, "")
									blnApprovalFlgbB = False
								End If

							Next

						End If

						' The ledger entry is written only if every earlier approval step
						' succeeded. Its result handling mirrors the non-approval path, but here
						' LS42, LS92 and LS90 call Fn_LON_sDmdDetl_App.
						If blnApprovalFlgbB = True Then

							strInstls = ObjILP.FnInsertInstLdgrEntry(strUniqueID, strXML, "LON", "", AllowOverride, 0)
							If strInstls(0) = "-1" Then
								strValArr(0) = "-1"
								StrErrMsg = strInstls(4)
								intInsGrp = CInt(strInstls(1))

								If strScrID = "LS42" Or strScrID = "LS92" Or strScrID = "LS90" Then
									strValArr = objDalTxn.Fn_LON_sDmdDetl_App(strUniqueID, strMnuId, intInsGrp.ToString, strOprBrID, strBsnsXML)
								End If
							Else
								strValArr(0) = "0"
								StrErrMsg = strInstls(1)
								strApprovedInGrpTmp = "Y"
							End If
						End If
						' If any step cleared blnApprovalFlgbB, the status is forced to "0" and
						' strApprovedInGrpTmp is set, so the rollback adds no E001.
						If strValArr(0) <> "0" And blnApprovalFlgbB = True Then

							strValArr = objDalTxn.Fn_LON_sINSInstLdgr_H(strOprBrID, intInsGrp, strBusnDt, strUniqueID)

						Else
							strValArr(0) = "0"
							strApprovedInGrpTmp = "Y"
						End If
						If strOperation = "GC" And blnApprovalFlgbB = True And strValArr(0) <> "0" Then
							strValArr = objDraft.FnDeleteDraft(strUniqueID, strPKID)
							If strValArr(0) = "0" Then
								strValArr(0) = "0"
								StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P027", "ERROR", objTdll.FNReadResource("P027", strLang, "MSG"), "")

								strApprovedInGrpTmp = "Y"

							End If
						End If
					End If
				End If
			End If

			' Only "-1" commits. The new group ID goes into the header, P020 or P006 is added
			' depending on strAppTag, and P023 is added with the group ID filled in.
			If strValArr(0) = "-1" Then
				objTxn.FuncCommitTransaction(strUniqueID)

				dsLon.Tables("LON_tInstLdgrHdr").Rows(0)("InsGrpID") = intInsGrp
				strMsgs = WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage.FnAssgnMsgParam(intInsGrp.ToString, objTdll.FNReadResource("P023", strLang, "MSG"))
				If strAppTag = "Y" Then
					StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P020", "Process", objTdll.FNReadResource("P020", strLang, "MSG"), "")
				Else
					StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P006", "Process", objTdll.FNReadResource("P006", strLang, "MSG"), "")
				End If
				StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P023", "Process", strMsgs, "")
			Else
				' A "0" that no path has already explained rolls back and adds the generic E001.
				' Otherwise the existing messages stand.
				If strValArr(0) = "0" And strApprovedInGrpTmp = "N" Then
					objTxn.FuncRollbackTransaction(strUniqueID)
					StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "E001", "ERROR", objTdll.FNReadResource("E001", strLang, "MSG"), "")
				Else
					' A group ID still 0 is set to 1 before rollback, so this branch never returns
					' a header with group ID 0.
					If dsLon.Tables("LON_tInstLdgrHdr").Rows(0)("InsGrpID") = 0 Then
						dsLon.Tables("LON_tInstLdgrHdr").Rows(0)("InsGrpID") = 1
					End If
					objTxn.FuncRollbackTransaction(strUniqueID)
				End If
			End If
			' LS90 always gets DynTlBrChange "P|Y" in TBLCONTROLDEF, whatever the outcome.
			If strScrID = "LS90" Then
				dsLon.Tables("TBLCONTROLDEF").Rows(0)("DynTlBrChange") = "P|Y"
			End If

			' Element 1 is replaced with the serialized dsLon; element 0 keeps the status.
			strValArr(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsLon, StrErrMsg)

			Return (strValArr)

		Catch ex As Exception

			' An exception after the transaction began is rolled back. The bare Throw rethrows it
			' with its original stack.
			If strTxnFlg = "Y" Then
				objTxn.FuncRollbackTransaction(strUniqueID)
			End If
			Throw
		Finally

			' Runs on every exit, including the early return for special information and rethrown
			' exceptions.
			objTxn.FuncCloseConnection(strUniqueID)

		End Try

	End Function

End Class
End Namespace
