' Handles UI events for a loan account screen and tells the UI how to react. FnCallFrmUIEvent
' parses the request XML into the shared dataset dsLon, opens a connection keyed by strUniqueID,
' and runs account, appropriation and interest lookups that vary by strScrID. It then returns
' dsLon and the collected messages as XML. Along the way FnTaskGroup writes rows into TBLOMTASK,
' each naming a control plus enable, visible, read-only, row-hide, clear and focus flags.
' FnGetParentDetls reads dsLon, so dsLon must be loaded first; it rebuilds a pending parent record
' and runs business-rule validation on it.
Imports System.Xml
Imports WELNONO.DAL_Loans
Imports TTDataAccess.FRW.TTDataAccess
Imports WELNONOFRW.FRW.CBS_Config
Imports WELNONOFRW.FRW.TTUnAuthorized
Imports WELNONOFRW.FRW.TTXMLMessage
Imports WELNONOFRW.FRW.TTDeveloper
Imports WELNONO.WELNONOGEN
Imports WELNONO.BRValidation

Namespace OM_Loans
Partial Public Class OM_PartialClosure


    ''' <summary>
    ''' Fetches the parent screen details of the account and validates them against the parent menu's business rules
    ''' </summary>
    ''' <returns>Returns the result array of the parent validation, "-1" in the first item when nothing is to be done</returns>
    ''' <remarks></remarks>
    Private Function FnGetParentDetls() As String()

        Dim dtParentMnuId As New DataTable
        Dim StrParentXml As String
        ' Three slots (indices 0 to 2). Slot 0 carries the status code, and in the calls below
        ' "-1" means go on. Slot 1 carries result XML.
        Dim strarrRes(2) As String
        Dim AccPrdId As String

        ' Requires LON_tInstLdgrHdr to hold at least one row, so dsLon must already be filled.
        AccPrdId = dsLon.Tables("LON_tInstLdgrHdr").Rows(0).Item("PrdID")
        Try
            'If from LS, to diaplay the parent Branch ID,Prd ID and Acct ID along with parent  mnu id is checked, then 
            If ((strScrID = "LS42") And (AccPrdId = "14" Or AccPrdId = "15" Or AccPrdId = "16" Or AccPrdId = "73")) Then
                StrPrntBrID = dsLon.Tables("LON_tInstLdgrHdr").Rows(0).Item("BrID")
                StrPrntPrdId = dsLon.Tables("LON_tInstLdgrHdr").Rows(0).Item("PrdID")
                StrPrntAcctID = dsLon.Tables("LON_tInstLdgrHdr").Rows(0).Item("AcctID")
                ' Builds the parent key as branch, product and account joined by "|". For example,
                ' branch 001, product 14 and account 500 give "001|14|500".
                strPrntScrMVal = StrPrntBrID & "|" & StrPrntPrdId & "|" & StrPrntAcctID
                ' Each call below overwrites strarrRes, so the array returned is the one from the
                ' last step that ran.
                strarrRes = objDalTxn.Fn_SAM_sGetParentMnuID(strUniqueID, StrPrntPrdId)

                If strarrRes(0) = "-1" Then
                    strParentMnuId = strarrRes(1)
                    ' The same menu ID goes into both fields, and only strParentMnuId is passed on
                    ' below.
                    ParentMnuId = strarrRes(1)
                    ' Fetches the pending record stored for the parent menu, keyed by the parent
                    ' key and branch.
                    strarrRes = objApprval.FnFetchFrmUnAuth(strUniqueID, strParentMnuId, strPrntScrMVal, StrPrntBrID)

                    If strarrRes(0) = "-1" Then
                        Dim dsParentXML As New DataSet
                        dsParentXML = objTdll.FnXMLToDS(strarrRes(1), "")
                        ' The fetched XML is a wrapper: the first cell of its first table holds
                        ' another XML document as text, which is parsed again below.
                        StrParentXml = dsParentXML.Tables(0).Rows(0)(0)

                        dsParentXML = objTdll.FnXMLToDS(StrParentXml, "")
                        ' The parent menu and parent key replace the stored control values, so
                        ' that validation runs under the parent's identity.
                        dsParentXML.Tables("TBLCONTROL").Rows(0).Item("MnuID") = strParentMnuId
                        dsParentXML.Tables("TBLCONTROL").Rows(0).Item("ScrMVal") = strPrntScrMVal
                        StrParentXml = dsParentXML.GetXml()
                        ' GetXml escapes the markup held inside parent fields, so these
                        ' replacements turn it back into markup before validation. Single-escaped
                        ' "&lt;" and "&gt;" are handled first, then double-escaped "&amp;gt;" and
                        ' "&amp;lt;", each going straight to one character.
                        StrParentXml = StrParentXml.Replace("&lt;", "<")
                        StrParentXml = StrParentXml.Replace("&gt;", ">")
                        StrParentXml = StrParentXml.Replace("&amp;gt;", ">")
                        ParentXML = StrParentXml.Replace("&amp;lt;", "<")
                        ' The fixed False and empty strings go to the validator as they are. Its
                        ' result array becomes the function's result.
                        strarrRes = ObjBRVal.FnBrValidation(strParentMnuId, ParentXML, strOperation, strUniqueID, strLang, False, "", "", "", "", "")
                    End If
                End If
            Else
                ' Only slot 0 is set here, so slots 1 and 2 remain Nothing for callers outside the
                ' matching screen and product.
                strarrRes(0) = "-1"
            End If
            ' If either lookup above returns something other than "-1", its array comes back
            ' unchanged, and the caller sees that step's code.
            Return strarrRes

        Catch
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Deals for the calling of Class object based on Button event ID
    ''' </summary>
    ''' <param name="strXml"> strXml contains data which is retrived from UI</param>
    ''' <param name="CtrlID"> CtrlID contains UI control id which is coming from UI</param>
    ''' <param name="EventName"> EventName contains UI control event name -  Like clicked,Leave...etc</param>
    ''' <param name="AllowOverride">Aplication level variable value True - Can do over ride  else false</param>
    ''' <returns>Returns the character array W - worning or check box values else XML string</returns>
    ''' <remarks></remarks>
    Function FnCallFrmUIEvent(ByVal strXml As String, ByVal CtrlID As String, ByVal EventName As String, Optional ByVal AllowOverride As Boolean = False) As String()
        Dim dsAuthDet As DataSet
        Dim dsName As DataSet
        Dim dsDate As DataSet
        Dim dsComp As DataSet
        Dim dvTbl As DataView
        Dim intRow As Integer
        Dim strPrdLn, strBrid As String
        Dim arrRes() As String
        Dim strData As String
        ' Records whether the connection was created, so the Catch block only closes a connection
        ' that this call opened.
        Dim blnConnOpen As Boolean = False
        Try
            ' Every branch below sets slot 0. Slot 1 is always replaced at the end by the response
            ' XML.
            arrRes = New String(2) {}
            dsAuthDet = New DataSet

            dsDate = New DataSet
            ' dsLon is a class-level dataset reset on each event; other members, FnGetParentDetls
            ' among them, read it afterwards.
            dsLon = New DataSet
            dsComp = New DataSet
            dsName = New DataSet
            ' Fills dsLon and ColnEntVar from the request against XMLSchema; parsing problems go
            ' into StrErrMsg.
            objXMLMsg.FuncGetXMLString(strXml, ColnEntVar, dsLon, StrErrMsg, XMLSchema)
            ' Runs before the branches below, which read fields such as strScrID and strOperation.
            Call FnAsgnXMLToStrVar(strXml, ColnEntVar, dsLon)
            ' An empty account ID sends any control, even TXTAcctID, to the final Else branch.
            strAcctID = dsLon.Tables("LON_tInstLdgrHdr").Rows(0).Item("AcctID")
            strOprBrID = objBnkSysGen.FnRtnEntColValue(ColnEntVar, "EVBRID")
            ' Later branches may overwrite evTaskName, so this value only lasts when none of them
            ' does.
            If strOperation = "N" Then objBnkSysGen.FnChngEntColValues(ColnEntVar, "evTaskName", "TskEditKeyFlds")
            strConn = objBConfg.GetCnStr
            objTxn.FuncCreateConnection(strUniqueID, strConn)
            blnConnOpen = True
            If CtrlID = "TXTAcctID" And strAcctID <> "" Then

                arrRes = objDalTxn.FnSelOprtnType(strUniqueID, stroprID)

                dsOprtn = objTdll.FnXMLToDS(arrRes(1), "")
                ' Reads the first result row and compares it without regard to case, here and
                ' again for "CLOSURE" below.
                OprtnType = dsOprtn.Tables(0).Rows(0)("OprtnType")
                If OprtnType.ToUpper() = "DISBURSEMENT" Then
                    arrRes = ObjDalBusnValdn.Fn_SAM_sValdnAcctStatus_Disb(strUniqueID, dsLon.Tables("LON_tInstLdgrHdr").Rows(0).Item("BrID"), dsLon.Tables("LON_tInstLdgrHdr").Rows(0).Item("PrdID"), dsLon.Tables("LON_tInstLdgrHdr").Rows(0).Item("AcctID"), strMnuId, strOprBrID)
                Else
                    arrRes = ObjDalBusnValdn.Fn_SAM_sValdnAcctStatus(strUniqueID, dsLon.Tables("LON_tInstLdgrHdr").Rows(0).Item("BrID"), dsLon.Tables("LON_tInstLdgrHdr").Rows(0).Item("PrdID"), dsLon.Tables("LON_tInstLdgrHdr").Rows(0).Item("AcctID"), strMnuId, strOprBrID)
                End If
                ' For these status checks "0" marks a failed account, and its error XML is
                ' reported in the Else branch further down.
                If arrRes(0) <> "0" Then
                    Dim dsUsrAdd As New DataSet
                    Dim arrUsrAdd(2) As String
                    Dim strAcid, strBrCode, strPrdCode As String
                    strAcid = dsLon.Tables("LON_tInstLdgrHdr").Rows(0).Item("AcctID")
                    strBrCode = dsLon.Tables("LON_tInstLdgrHdr").Rows(0).Item("BrID")
                    strPrdCode = dsLon.Tables("LON_tInstLdgrHdr").Rows(0).Item("PrdID")
                    ' On screen LS85 the customer lookup is skipped, so CusID stays as the request
                    ' sent it.
                    If Not strScrID = "LS85" Then
                        arrUsrAdd = objDalTxn.FnGetCusID(strUniqueID, strBrCode, strPrdCode, strAcid)
                        If arrUsrAdd(0) = "-1" Then
                            dsUsrAdd = objTdll.FnXMLToDS(arrUsrAdd(1), "")
                            If dsUsrAdd.Tables.Count > 0 Then
                                dsLon.Tables("TBLCONTROL").Rows(0).Item("CusID") = dsUsrAdd.Tables(0).Rows(0).Item("CusID")
                            Else
                                ' An empty lookup result clears CusID instead of keeping the value
                                ' from the request.
                                dsLon.Tables("TBLCONTROL").Rows(0).Item("CusID") = ""
                            End If
                        End If
                    End If
                    ' "-1" means the appropriation details are fine. Any other code is treated as
                    ' a resource key: its message is appended and slot 0 is forced to "0". For
                    ' example, a code "E12" produces the message and then "0", which makes the
                    ' screen-specific steps below skip their work.
                    arrRes(0) = FnFetchAppropDet()

                    If arrRes(0) <> "-1" Then
                        ' On a failure the account control is cleared ("Y") and focused. On
                        ' success it is only focused.
                        Call FnTaskGroup(dsLon, "TXTAcctID", Nothing, Nothing, Nothing, Nothing, "Y", "TXTAcctID")
                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, arrRes(0), "VALIDATION", objTdll.FNReadResource(arrRes(0), strLang, "MSG"), "")
                        arrRes(0) = "0"
                    Else
                        Call FnTaskGroup(dsLon, "TXTAcctID", Nothing, Nothing, Nothing, Nothing, Nothing, "TXTAcctID")
                    End If

                    If strScrID = "LS25" Or strScrID = "LS85" Then
                        If arrRes(0) <> "0" Then
                            If OprtnType.ToUpper() = "CLOSURE" Then
                                objBnkSysGen.FnChngEntColValues(ColnEntVar, "evTaskName", "TskEditKeyFlds")
                                ' IsNewDataRow True appends a second TBLOMTASK row for TTNRepayAmt
                                ' instead of overwriting the account row; that row is hidden and
                                ' not editable.
                                Call FnTaskGroup(dsLon, "TTNRepayAmt", "N", "N", "N", "Y", "N", "", True)
                                ' TskGrpPurp is read back on the TTNRepayAmt event: "1" means no
                                ' focus row is written there.
                                dsLon.Tables("TBLCONTROL").Rows(0)("TskGrpPurp") = "1"
                            Else
                                arrRes = objDalTxn.Fn_LON_sChkIntrst(strUniqueID, dsLon.Tables("LON_tInstLdgrHdr").Rows(0).Item("BrID"), dsLon.Tables("LON_tInstLdgrHdr").Rows(0).Item("PrdID"), dsLon.Tables("LON_tInstLdgrHdr").Rows(0).Item("AcctID"), strBusnDt)

                                If arrRes(0) <> "0" Then
                                    dsName = objTdll.FnXMLToDS(arrRes(1), "")
                                    If dsName.Tables(0).Rows(0).Item("DmdFrq") = "N" Then
                                        objBnkSysGen.FnChngEntColValues(ColnEntVar, "evTaskName", "TskEditKeyFlds")
                                        Call FnTaskGroup(dsLon, "TTNRepayAmt", "N", "N", "N", "Y", "N", "", True)
                                    Else
                                        ' "0" makes the later TTNRepayAmt event write a focus row
                                        ' for that control.
                                        dsLon.Tables("TBLCONTROL").Rows(0)("TskGrpPurp") = "0"
                                    End If
                                End If
                            End If

                        End If
                    ElseIf strScrID = "LS12" Then
                        If arrRes(0) <> "0" Then
                            ' The expiry date is only copied when the request carried
                            ' LON_tInstEnt.
                            If dsLon.Tables.Contains("LON_tInstEnt") Then
                                arrRes = objDalTxn.Fn_LON_sSelExpDt(strUniqueID, dsLon.Tables("LON_tInstLdgrHdr").Rows(0).Item("BrID"), dsLon.Tables("LON_tInstLdgrHdr").Rows(0).Item("PrdID"), dsLon.Tables("LON_tInstLdgrHdr").Rows(0).Item("AcctID"))
                                If arrRes(0) = "-1" Then
                                    dsDate = objTdll.FnXMLToDS(arrRes(1), "")
                                    dsLon.Tables("LON_tInstEnt").Rows(0)("ExpiryDt") = dsDate.Tables(0).Rows(0).Item("ExpiryDt")
                                End If
                            End If
                        End If
                    ElseIf strScrID = "LS42" Or strScrID = "LS90" Then
                        If arrRes(0) <> "0" Then
                            arrRes = objDalTxn.Fn_LON_sChkIntrst(strUniqueID, dsLon.Tables("LON_tInstLdgrHdr").Rows(0).Item("BrID"), dsLon.Tables("LON_tInstLdgrHdr").Rows(0).Item("PrdID"), dsLon.Tables("LON_tInstLdgrHdr").Rows(0).Item("AcctID"), strBusnDt)

                            If arrRes(0) <> "0" Then
                                dsName = objTdll.FnXMLToDS(arrRes(1), "")
                                ' A DmdFrq of "N" adds TskDmdStrt to the task names and sets
                                ' IsRepayDt to "N". Any other value leaves TskDmdStrt out and sets
                                ' IsRepayDt to "Y". The btnHidden event reads IsRepayDt later.
                                If dsName.Tables(0).Rows(0).Item("DmdFrq") = "N" Then
                                    dsLon.Tables("LON_tInstEnt").Rows(0)("LnAmt") = dsName.Tables(0).Rows(0).Item("LnAmt")
                                    dsLon.Tables("LON_tInstEnt").Rows(0)("ExpiryDt") = dsName.Tables(0).Rows(0).Item("ExpiryDt")
                                    objBnkSysGen.FnChngEntColValues(ColnEntVar, "evTaskName", "TskDmdStrt|TskDmdStrtMnth|TskEditKeyFlds")
                                    dsLon.Tables("TBLCONTROL").Rows(0).Item("IsRepayDt") = "N"
                                Else
                                    dsLon.Tables("LON_tInstEnt").Rows(0)("LnAmt") = dsName.Tables(0).Rows(0).Item("LnAmt")
                                    dsLon.Tables("LON_tInstEnt").Rows(0)("ExpiryDt") = dsName.Tables(0).Rows(0).Item("ExpiryDt")
                                    dsLon.Tables("TBLCONTROL").Rows(0).Item("IsRepayDt") = "Y"
                                    objBnkSysGen.FnChngEntColValues(ColnEntVar, "evTaskName", "TskDmdStrtMnth|TskEditKeyFlds")
                                End If
                            End If
                            ' Forced to "-1" whatever the interest check returned. Its slot 1 is
                            ' replaced at the end anyway.
                            arrRes(0) = "-1"
                        End If
                    End If
                Else
                    ' Slot 1 still holds the error XML from the status check, and that XML is
                    ' parsed below.
                    arrRes(0) = "0"
                    If strScrID = "LS42" Or strScrID = "LS90" Then objBnkSysGen.FnChngEntColValues(ColnEntVar, "evTaskName", "TskDmdStrt|TskDmdStrtMnth|TskEditKeyFlds")

                    Call FnTaskGroup(dsLon, "TXTAcctID", Nothing, Nothing, Nothing, Nothing, "Y", "TXTAcctID")
                    dsComp = objTdll.FnXMLToDS(arrRes(1), "")
                    For intRow = 0 To dsComp.Tables(0).Rows.Count - 1
                        ' Each error row gives a message for its ERRORNO and CTRL, followed by a
                        ' space and the row's VALUE, for example message text plus " 500".
                        strData = objXMLMsg.FnGetMsg(dsComp.Tables(0).Rows(intRow).Item("ERRORNO"), strLang, dsComp.Tables(0).Rows(intRow).Item("CTRL"), StrtblNm, _ScrXmlCaption)
                        strData = strData + " " + dsComp.Tables(0).Rows(intRow).Item("VALUE")
                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, dsComp.Tables(0).Rows(intRow).Item("ERRORNO"), "VALIDATION", strData, "")
                    Next
                End If
            ElseIf CtrlID = "TTNRepayAmt" Then

                ' Writes a focus row only when the account event set TskGrpPurp to "0".
                If dsLon.Tables("TBLCONTROL").Rows(0)("TskGrpPurp") = "0" Then Call FnTaskGroup(dsLon, "TTNRepayAmt", Nothing, Nothing, Nothing, Nothing, Nothing, "TTNRepayAmt")

                Call FnFetchAppropDetColl()
                ' Without IsNewDataRow this overwrites the last TBLOMTASK row, so on LS25 focus
                ' ends on the option control.
                If strScrID = "LS25" Then Call FnTaskGroup(dsLon, "TTBBusnOprtn_TXTOption", Nothing, Nothing, Nothing, Nothing, Nothing, "TTBBusnOprtn_TXTOption")

                arrRes(0) = "-1"

            ElseIf CtrlID = "btnHidden" Then

                If strScrID = "LS42" Then
                    ' IsRepayDt comes from the earlier account event. When it is not "N", the
                    ' DmdStarted flag decides whether TskDmdStrtMnth is included.
                    If dsLon.Tables("TBLCONTROL").Rows(0)("IsRepayDt") = "N" Then
                        objBnkSysGen.FnChngEntColValues(ColnEntVar, "evTaskName", "TskDmdStrt|TskDmdStrtMnth|TskEditKeyFlds")
                    ElseIf dsLon.Tables("LON_tInstEnt").Rows(0)("DmdStarted") = "Y" Then
                        objBnkSysGen.FnChngEntColValues(ColnEntVar, "evTaskName", "TskEditKeyFlds")
                    Else
                        objBnkSysGen.FnChngEntColValues(ColnEntVar, "evTaskName", "TskDmdStrtMnth|TskEditKeyFlds")
                    End If
                End If
                Call FnTaskGroup(dsLon, "TXTAcctID", Nothing, Nothing, Nothing, Nothing, Nothing, "TXTAcctID")
                arrRes(0) = "-1"
            Else
                ' Covers any other control, and the account control with an empty ID: it focuses
                ' the account field and restores the default task names.
                Call FnTaskGroup(dsLon, "TXTAcctID", Nothing, Nothing, Nothing, Nothing, Nothing, "TXTAcctID")
                objBnkSysGen.FnChngEntColValues(ColnEntVar, "evTaskName", "TskDmdStrt|TskDmdStrtMnth|TskEditKeyFlds")
                arrRes(0) = "-1"
            End If
            ' Serializes the entity values, dsLon and the collected messages. The connection is
            ' closed before returning.
            arrRes(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsLon, StrErrMsg)
            objTxn.FuncCloseConnection(strUniqueID)
            blnConnOpen = False
            Return arrRes
        Catch
            ' Closes the connection only if it was opened, then rethrows the original exception.
            If blnConnOpen Then objTxn.FuncCloseConnection(strUniqueID)
            Throw
        End Try

    End Function

    ''' <summary>
    ''' Deals for the Asinging value to dataset of UI control object task group
    ''' </summary>
    ''' <param name="dsTask">dsTask parameter having dataset  with xml tag</param>
    ''' <param name="CtlID">CtlID parameter having UI ID </param>
    ''' <param name="yRnEnable">yRnEnable parameter having custome details based on BR value like C or D</param>
    ''' <param name="yRnVisible"> yRnVisible parameter having visible true/false</param>
    ''' <param name="yRnReadOnly">yRnReadOnly parameter having readonly T - True / F - False</param>
    ''' <param name="yRnRowHide">yRnRowHide parameter having true or False</param>
    ''' <param name="yRnClearCtl">yRnClearCtl parameter having T - Clear Control F - False</param>
    ''' <param name="FocusToCtlID">FocusToCtlID parameter contains focus setting UI control ID</param>
    ''' <returns>Returns the this method done or not</returns>
    ''' <remarks></remarks>
    Function FnTaskGroup(ByRef dsTask As DataSet, ByVal CtlID As String, _
                             Optional ByVal yRnEnable As Char = Nothing, Optional ByVal yRnVisible As Char = Nothing, Optional ByVal yRnReadOnly As Char = Nothing, Optional ByVal yRnRowHide As Char = Nothing, Optional ByVal yRnClearCtl As Char = Nothing, Optional ByVal FocusToCtlID As String = Nothing, Optional ByVal IsNewDataRow As Boolean = False)
        Try
            Dim intRow As Integer
            Dim DataRw As DataRow

            ' By default the last existing row is rewritten, so at least one TBLOMTASK row must
            ' exist. With none, the index is -1.
            intRow = dsTask.Tables("TBLOMTASK").Rows.Count - 1
            If IsNewDataRow Then
                ' The target becomes Rows.Count, which always passes the check below, so a new row
                ' is always appended. For example, 1 row gives index 1 and adds the row at index
                ' 1.
                intRow = intRow + 1
                If dsTask.Tables("TBLOMTASK").Rows.Count <= intRow Then
                    DataRw = dsTask.Tables("TBLOMTASK").NewRow()
                    dsTask.Tables("TBLOMTASK").Rows.Add(DataRw)
                End If
            End If

            dsTask.Tables("TBLOMTASK").Rows(intRow).Item("CTLID") = CtlID
            ' Each omitted Char argument is Nothing, which is Chr(0) for Char. Such flags are
            ' written as empty strings, so older values in the row do not survive.
            If yRnEnable <> Nothing Then
                dsTask.Tables("TBLOMTASK").Rows(intRow).Item("ENABLE") = yRnEnable
            Else
                dsTask.Tables("TBLOMTASK").Rows(intRow).Item("ENABLE") = ""
            End If
            If yRnVisible <> Nothing Then
                dsTask.Tables("TBLOMTASK").Rows(intRow).Item("VISIBLE") = yRnVisible
            Else
                dsTask.Tables("TBLOMTASK").Rows(intRow).Item("VISIBLE") = ""
            End If
            If yRnReadOnly <> Nothing Then
                dsTask.Tables("TBLOMTASK").Rows(intRow).Item("READONLY") = yRnReadOnly
            Else
                dsTask.Tables("TBLOMTASK").Rows(intRow).Item("READONLY") = ""
            End If
            If yRnRowHide <> Nothing Then
                dsTask.Tables("TBLOMTASK").Rows(intRow).Item("ROWHIDE") = yRnRowHide
            Else
                dsTask.Tables("TBLOMTASK").Rows(intRow).Item("ROWHIDE") = ""
            End If
            If yRnClearCtl <> Nothing Then
                dsTask.Tables("TBLOMTASK").Rows(intRow).Item("CLEARCTL") = yRnClearCtl
            Else
                dsTask.Tables("TBLOMTASK").Rows(intRow).Item("CLEARCTL") = ""
            End If
            ' A Nothing or empty FocusToCtlID compares equal to Nothing in VB, so both are written
            ' as "".
            If FocusToCtlID <> Nothing Then
                dsTask.Tables("TBLOMTASK").Rows(intRow).Item("FOCUSTOCTRL") = FocusToCtlID
            Else
                dsTask.Tables("TBLOMTASK").Rows(intRow).Item("FOCUSTOCTRL") = ""
            End If
        Catch
            ' The function returns no value, so callers invoke it with Call.
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Deals for the Asinging value to dataset item 
    ''' </summary>
    ''' <param name="DSet">DSet parameter having dataset  with xml tag</param>
    ''' <param name="strItmName">strItmName parameter having xml tag name</param>
    ''' <param name="strItmVal">strItmVal parameter having value</param>
    ''' <returns>Returns the this method done or not</returns>
    ''' <remarks></remarks>
    Private Function FnAssignToDS(ByRef DSet As DataSet, ByVal strItmName As String, ByVal strItmVal As String)


        Dim intRow As Integer
        Dim Blnadded As Boolean = False
        Try
            ' Searches the first table's columns for the given name.
            For intRow = 0 To DSet.Tables(0).Columns.Count - 1
                If DSet.Tables(0).Columns(intRow).ColumnName = strItmName Then
                    Blnadded = True
                    Exit For
                End If
            Next
            ' A missing column is added as a string column. Existing rows then hold DBNull in it
            ' until a value is written.
            If Blnadded = False Then DSet.Tables(0).Columns.Add(strItmName, System.Type.GetType("System.String"))

            ' A non-empty value is written to every row; for example, 3 rows all receive it. An
            ' empty value leaves the rows unchanged, and a table with no rows only gets the
            ' column.
            For intRow = 0 To DSet.Tables(0).Rows.Count - 1
                If Not strItmVal = "" Then DSet.Tables(0).Rows(intRow).Item(strItmName) = strItmVal.ToString()
            Next
        Catch
            ' Rethrows unchanged. The Finally block does nothing.
            Throw
        Finally
        End Try
    End Function
End Class
End Namespace
