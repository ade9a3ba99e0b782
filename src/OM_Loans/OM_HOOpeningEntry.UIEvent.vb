' Handles UI events for this loan entry screen. The incoming XML is parsed into dsLon and
' ColnEntVar, and a connection is opened. The control that raised the event then picks which
' account checks, lookups and task settings run. Results go back into dsLon, mostly as TBLOMTASK
' rows that tell the client which control to enable, hide, clear or focus, and as evTaskName
' values in ColnEntVar. Everything is then serialized back to XML together with any messages.
' FnGetParentDetls separately rebuilds a parent screen's pending record for a few LS42 products
' and runs business validation on it.
Imports WELNONOFRW.FRW
Imports System.Data.SqlClient
Imports TTDataAccess.FRW
Imports TTDataAccess
Imports WELNONO.WELNONOGEN
Imports WELNONO.DAL_Loans

Namespace OM_Loans

Partial Public Class OM_HOOpeningEntry

#Region "Variable Declaration"

#End Region

#Region "Validation Script Calls"

    ''' <summary>
    ''' Element 0 is "-1" when the screen and product need no parent check. Otherwise the array
    ''' returned is the last one produced by the parent menu lookup, the pending record fetch or
    ''' FnBrValidation. A lookup that does not answer "-1" stops the chain, and its result goes back
    ''' unchanged.
    ''' </summary>
    Private Function FnGetParentDetls() As String()
        Dim dsPrntEnt As New DataTable
        Dim strPrntVal As String
        Dim strPrntARr(2) As String
        Dim strPrdID As String

        ' PrdID is read before the Try, so a missing header row or column throws straight to the
        ' caller.
        strPrdID = dsLon.Tables("LON_tInstLdgrHdr").Rows(0)("PrdID")
        Try
            If strScrID = "LS42" And (strPrdID = "14" Or strPrdID = "15" Or strPrdID = "16" Or strPrdID = "73") Then

                StrPrntBrID = dsLon.Tables("LON_tInstLdgrHdr").Rows(0)("BrID")
                StrPrntPrdId = dsLon.Tables("LON_tInstLdgrHdr").Rows(0)("PrdID")
                StrPrntAcctID = dsLon.Tables("LON_tInstLdgrHdr").Rows(0)("AcctID")
                ' For example BrID "001", PrdID "14" and AcctID "5" give "001|14|5". This string
                ' is the key for the pending record fetch and is also written into the rebuilt
                ' record's ScrMVal.
                strPrntScrMVal = StrPrntBrID & "|" & StrPrntPrdId & "|" & StrPrntAcctID
                strPrntARr = objDalTxn.Fn_SAM_sGetParentMnuID(strUniqueID, StrPrntPrdId)
                If strPrntARr(0) = "-1" Then
                    strParentMnuId = strPrntARr(1)
                    Me.ParentMnuId = strPrntARr(1)
                    strPrntARr = objApprval.FnFetchFrmUnAuth(strUniqueID, strParentMnuId, strPrntScrMVal, StrPrntBrID)
                    If strPrntARr(0) = "-1" Then
                        Dim NewDs As DataSet
                        NewDs = New DataSet
                        ' The fetched XML is unwrapped twice. The first cell of the outer
                        ' document's first table holds the record's own XML as text, and that text
                        ' is parsed again to reach TBLCONTROL.
                        NewDs = objTdll.FnXMLToDS(strPrntARr(1), "")
                        strPrntVal = NewDs.Tables(0).Rows(0).Item(0)
                        NewDs = objTdll.FnXMLToDS(strPrntVal, "")
                        ' MnuID and ScrMVal are overwritten so that validation runs under the
                        ' parent menu and this account's key, not the values the stored record
                        ' carried.
                        NewDs.Tables("TBLCONTROL").Rows(0)("MnuID") = strParentMnuId
                        NewDs.Tables("TBLCONTROL").Rows(0)("ScrMVal") = strPrntScrMVal

                        strPrntVal = NewDs.GetXml
                        ' GetXml escapes the nested markup, so "&lt;" and "&gt;" are turned back
                        ' into angle brackets. Doubly escaped forms such as "&amp;lt;" are also
                        ' reduced to "<". Other "&amp;" sequences are left as they are.
                        strPrntVal = strPrntVal.Replace("&lt;", "<")
                        strPrntVal = strPrntVal.Replace("&gt;", ">")
                        strPrntVal = strPrntVal.Replace("&amp;gt;", ">")
                        Me.ParentXML = strPrntVal.Replace("&amp;lt;", "<")
                        ' The validation result replaces the array and becomes the return value.
                        strPrntARr = ObjBRVal.FnBrValidation(strParentMnuId, Me.ParentXML, strOperation, strUniqueID, strLang, False, "", "", "", "", "")
                    End If
                End If
            Else
                ' strPrntARr was declared with three elements, so this index is always in range.
                strPrntARr(0) = "-1"
            End If
            Return strPrntARr
        Catch ex As Exception
            Throw
        End Try
    End Function

#End Region

#Region "Common"

    Public Function FnCallFrmUIEvent(ByVal strXml As String, ByVal CtrlID As String, ByVal EventName As String, Optional ByVal AllowOverride As Boolean = False) As String()
        Dim strAcctStatChk() As String
        Dim dsAcctXml As DataSet
        Dim dsDmdExpDtXml As DataSet
        Dim dsFldXml As DataSet
        Dim IntrID As String
        Dim totcnt As Integer
        Dim dsIntrstXml As DataSet
        Dim strBrncodeDflt As String
        Dim dvCust As DataView
        Dim strNarr As String
        Dim blnConnOpen As Boolean = False
        Try
            ' Three elements are allocated so the TTNRepayAmt, btnHidden and fallback branches can
            ' set elements 0 and 1 without any lookup having filled the array.
            strAcctStatChk = New String(2) {}
            dsAcctXml = New DataSet
            dsFldXml = New DataSet
            dsLon = New DataSet
            dsDmdExpDtXml = New DataSet
            dsIntrstXml = New DataSet

            'Parse the Xml assign to the Separate String and datas
            objXMLMsg.FuncGetXMLString(strXml, ColnEntVar, dsLon, StrErrMsg, XMLSchema)
            ' dsLon was just replaced by an empty DataSet and only gains tables from the parse.
            ' Every later read of LON_tInstLdgrHdr or TBLCONTROL depends on both calls having run
            ' first.
            FnAsgnXMLToStrVar(strXml, ColnEntVar, dsLon)

            strAcctID = dsLon.Tables("LON_tInstLdgrHdr").Rows(0)("AcctID")
            strOprBrID = objBnkSysGen.FnRtnEntColValue(ColnEntVar, "EVBRID")
            ' For a new entry the task name starts as TskEditKeyFlds; later branches may overwrite
            ' it.
            If strOperation = "N" Then
                objBnkSysGen.FnChngEntColValues(ColnEntVar, "evTaskName", "TskEditKeyFlds")
            End If

            'Set the Connection String to Local Varaible

            '--------------------------------------------------------------------------'

            'Create the Datas in Temp Table

            strConn = objBConfg.GetCnStr
            ' blnConnOpen is set right after opening, so the Catch closes only a connection that
            ' was actually opened.
            objTxn.FuncCreateConnection(strUniqueID, strConn)
            blnConnOpen = True


            '************************************************************************
            'A/C status validation: Starts 
            '************************************************************************

            If CtrlID = "TXTAcctID" And strAcctID <> "" Then
                'Call Function to fetch the Status Flag
                '--------------------------------------------------------------------------'
                strAcctStatChk = objDalTxn.FnSelOprtnType(strUniqueID, stroprID)
                dsOprtn = objTdll.FnXMLToDS(strAcctStatChk(1), "")
                OprtnType = dsOprtn.Tables(0).Rows(0).Item("OprtnType")

                ' Disbursement operations use their own account status check, and every other
                ' operation type uses the general one. A "0" in element 0 means the account
                ' failed, and element 1 then holds the error rows read further down.
                If OprtnType.ToUpper = "DISBURSEMENT" Then
                    strAcctStatChk = ObjDalBusnValdn.Fn_SAM_sValdnAcctStatus_Disb(strUniqueID, dsLon.Tables("LON_tInstLdgrHdr").Rows(0)("BrID"), dsLon.Tables("LON_tInstLdgrHdr").Rows(0)("PrdID"), dsLon.Tables("LON_tInstLdgrHdr").Rows(0)("AcctID"), strMnuId, strOprBrID)
                Else
                    strAcctStatChk = ObjDalBusnValdn.Fn_SAM_sValdnAcctStatus(strUniqueID, dsLon.Tables("LON_tInstLdgrHdr").Rows(0)("BrID"), dsLon.Tables("LON_tInstLdgrHdr").Rows(0)("PrdID"), dsLon.Tables("LON_tInstLdgrHdr").Rows(0)("AcctID"), strMnuId, strOprBrID)
                End If

                If strAcctStatChk(0) <> "0" Then
                    Dim dsCusXML As New DataSet
                    Dim arrCusDet(2) As String
                    Dim strcusID As String
                    Dim strBrID As String
                    Dim strPrdID1 As String

                    strcusID = dsLon.Tables("LON_tInstLdgrHdr").Rows(0)("AcctID")
                    strBrID = dsLon.Tables("LON_tInstLdgrHdr").Rows(0)("BrID")
                    strPrdID1 = dsLon.Tables("LON_tInstLdgrHdr").Rows(0)("PrdID")

                    ' LS85 skips the customer lookup, so CusID in TBLCONTROL keeps the value from
                    ' the incoming XML.
                    If strScrID <> "LS85" Then
                        arrCusDet = objDalTxn.FnGetCusID(strUniqueID, strBrID, strPrdID1, strcusID)
                        If arrCusDet(0) = "-1" Then
                            dsCusXML = objTdll.FnXMLToDS(arrCusDet(1), "")
                            If dsCusXML.Tables.Count > 0 Then
                                dsLon.Tables("TBLCONTROL").Rows(0)("CusID") = dsCusXML.Tables(0).Rows(0)("CusID")
                            Else
                                ' An empty result blanks CusID. If the lookup itself does not
                                ' return "-1", CusID is left untouched.
                                dsLon.Tables("TBLCONTROL").Rows(0)("CusID") = ""
                            End If
                        End If

                    End If

                    ' A result other than "-1" is used as a resource message key. The account
                    ' control is cleared and refocused, the message is appended, and element 0
                    ' becomes "0", which skips every screen-specific step below.
                    strAcctStatChk(0) = FnFetchAppropDet()
                    If strAcctStatChk(0) <> "-1" Then
                        Call FnTaskGroup(dsLon, "TXTAcctID", , , , , "Y", "TXTAcctID")
                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, strAcctStatChk(0), "VALIDATION", objTdll.FNReadResource(strAcctStatChk(0), strLang, "MSG"), "")
                        strAcctStatChk(0) = "0"
                    Else
                        Call FnTaskGroup(dsLon, "TXTAcctID", , , , , , "TXTAcctID")
                    End If

                    If strScrID = "LS25" Or strScrID = "LS85" Then
                        If strAcctStatChk(0) <> "0" Then
                            ' A closure hides the repay amount row in a newly appended task row
                            ' and sets TskGrpPurp to "1". The TTNRepayAmt event later moves focus
                            ' to that control only when TskGrpPurp is "0".
                            If OprtnType.ToUpper = "CLOSURE" Then
                                objBnkSysGen.FnChngEntColValues(ColnEntVar, "evTaskName", "TskEditKeyFlds")
                                Call FnTaskGroup(dsLon, CtlID:="TTNRepayAmt", yRnEnable:="N", yRnVisible:="N", yRnReadOnly:="N", yRnRowHide:="Y", yRnClearCtl:="N", FocusToCtlID:="", IsNewDataRow:=True)
                                dsLon.Tables("TBLCONTROL").Rows(0)("TskGrpPurp") = "1"
                            Else
                                ' For other operations the interest check decides the outcome.
                                ' DmdFrq "N" hides the repay amount just as a closure does, and
                                ' any other value sets TskGrpPurp "0". If the check returns "0",
                                ' its whole array replaces the result.
                                strAcctStatChk = objDalTxn.Fn_LON_sChkIntrst(strUniqueID, dsLon.Tables("LON_tInstLdgrHdr").Rows(0)("BrID"), dsLon.Tables("LON_tInstLdgrHdr").Rows(0)("PrdID"), dsLon.Tables("LON_tInstLdgrHdr").Rows(0)("AcctID"), strBusnDt)
                                If strAcctStatChk(0) <> "0" Then
                                    dsIntrstXml = objTdll.FnXMLToDS(strAcctStatChk(1), "")
                                    If dsIntrstXml.Tables(0).Rows(0).Item("DmdFrq") = "N" Then
                                        objBnkSysGen.FnChngEntColValues(ColnEntVar, "evTaskName", "TskEditKeyFlds")
                                        Call FnTaskGroup(dsLon, CtlID:="TTNRepayAmt", yRnEnable:="N", yRnVisible:="N", yRnReadOnly:="N", yRnRowHide:="Y", yRnClearCtl:="N", FocusToCtlID:="", IsNewDataRow:=True)
                                    Else
                                        dsLon.Tables("TBLCONTROL").Rows(0)("TskGrpPurp") = "0"
                                    End If
                                End If
                            End If
                        End If
                    ElseIf strScrID = "LS12" Then
                        If strAcctStatChk(0) <> "0" Then
                            If dsLon.Tables.Contains("LON_tInstEnt") Then
                                ' The expiry date is copied only when LON_tInstEnt exists and the
                                ' lookup returns "-1".
                                strAcctStatChk = objDalTxn.Fn_LON_sSelExpDt(strUniqueID, dsLon.Tables("LON_tInstLdgrHdr").Rows(0)("BrID"), dsLon.Tables("LON_tInstLdgrHdr").Rows(0)("PrdID"), dsLon.Tables("LON_tInstLdgrHdr").Rows(0)("AcctID"))
                                If strAcctStatChk(0) = "-1" Then
                                    dsDmdExpDtXml = objTdll.FnXMLToDS(strAcctStatChk(1), "")
                                    dsLon.Tables("LON_tInstEnt").Rows(0)("ExpiryDt") = dsDmdExpDtXml.Tables(0).Rows(0).Item("ExpiryDt")
                                End If
                            End If

                        End If
                    Else
                        If strScrID = "LS42" Or strScrID = "LS90" Then
                            If strAcctStatChk(0) <> "0" Then
                                ' LnAmt and ExpiryDt are copied either way, and DmdFrq chooses
                                ' IsRepayDt and the task list. "N" gives IsRepayDt "N" with
                                ' TskDmdStrt|TskDmdStrtMnth|TskEditKeyFlds. Anything else gives
                                ' "Y" with TskDmdStrtMnth|TskEditKeyFlds. The btnHidden event
                                ' reads IsRepayDt later.
                                strAcctStatChk = objDalTxn.Fn_LON_sChkIntrst(strUniqueID, dsLon.Tables("LON_tInstLdgrHdr").Rows(0)("BrID"), dsLon.Tables("LON_tInstLdgrHdr").Rows(0)("PrdID"), dsLon.Tables("LON_tInstLdgrHdr").Rows(0)("AcctID"), strBusnDt)

                                If strAcctStatChk(0) <> "0" Then
                                    dsIntrstXml = objTdll.FnXMLToDS(strAcctStatChk(1), "")
                                    If dsIntrstXml.Tables(0).Rows(0).Item("DmdFrq") = "N" Then
                                        dsLon.Tables("LON_tInstEnt").Rows(0)("LnAmt") = dsIntrstXml.Tables(0).Rows(0).Item("LnAmt")
                                        dsLon.Tables("LON_tInstEnt").Rows(0)("ExpiryDt") = dsIntrstXml.Tables(0).Rows(0).Item("ExpiryDt")
                                        objBnkSysGen.FnChngEntColValues(ColnEntVar, "evTaskName", "TskDmdStrt|TskDmdStrtMnth|TskEditKeyFlds")
                                        dsLon.Tables("TBLCONTROL").Rows(0)("IsRepayDt") = "N"
                                    Else
                                        dsLon.Tables("LON_tInstEnt").Rows(0)("LnAmt") = dsIntrstXml.Tables(0).Rows(0).Item("LnAmt")
                                        dsLon.Tables("LON_tInstEnt").Rows(0)("ExpiryDt") = dsIntrstXml.Tables(0).Rows(0).Item("ExpiryDt")
                                        dsLon.Tables("TBLCONTROL").Rows(0)("IsRepayDt") = "Y"
                                        objBnkSysGen.FnChngEntColValues(ColnEntVar, "evTaskName", "TskDmdStrtMnth|TskEditKeyFlds")
                                    End If
                                End If

                                ' Element 0 is set to "-1" here whatever the interest check
                                ' returned.
                                strAcctStatChk(0) = "-1"
                            End If
                        End If
                    End If
                Else
                    ' In this branch element 1 still holds the status check's error rows, with
                    ' ERRORNO, CTRL and VALUE columns.
                    strAcctStatChk(0) = "0"
                    If strScrID = "LS42" Or strScrID = "LS90" Then
                        objBnkSysGen.FnChngEntColValues(ColnEntVar, "evTaskName", "TskDmdStrt|TskDmdStrtMnth|TskEditKeyFlds")
                    End If
                    Call FnTaskGroup(dsLon, "TXTAcctID", , , , , "Y", "TXTAcctID")
                    dsFldXml = objTdll.FnXMLToDS(strAcctStatChk(1), "")
                    ' Each error row adds one message: the text looked up from ERRORNO and CTRL,
                    ' then a space, then VALUE. A row whose VALUE is "A12" appends its message
                    ' followed by " A12".
                    For totcnt = 0 To dsFldXml.Tables(0).Rows.Count - 1
                        strNarr = objXMLMsg.FnGetMsg(dsFldXml.Tables(0).Rows(totcnt).Item("ERRORNO"), strLang, dsFldXml.Tables(0).Rows(totcnt).Item("CTRL"), StrtblNm, _ScrXmlCaption)
                        strNarr = strNarr + " " + dsFldXml.Tables(0).Rows(totcnt).Item("VALUE")
                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, dsFldXml.Tables(0).Rows(totcnt).Item("ERRORNO"), "VALIDATION", strNarr, "")
                    Next
                End If
            ElseIf CtrlID = "TTNRepayAmt" Then
                ' The repay amount gets focus only when the account event left TskGrpPurp at "0",
                ' meaning a non-closure whose demand frequency was not "N".
                If dsLon.Tables("TBLCONTROL").Rows(0)("TskGrpPurp") = "0" Then
                    Call FnTaskGroup(dsLon, CtlID:="TTNRepayAmt", FocusToCtlID:="TTNRepayAmt")
                End If
                Call FnFetchAppropDetColl()
                If strScrID = "LS25" Then
                    Call FnTaskGroup(dsLon, CtlID:="TTBBusnOprtn_TXTOption", FocusToCtlID:="TTBBusnOprtn_TXTOption")
                End If
                strAcctStatChk(0) = "-1"
            ElseIf CtrlID = "btnHidden" Then
                If strScrID = "LS42" Then
                    ' LS42 picks the task list from saved state. IsRepayDt "N" gives all three
                    ' tasks. Otherwise DmdStarted "Y" gives only TskEditKeyFlds, and anything else
                    ' gives TskDmdStrtMnth|TskEditKeyFlds.
                    If dsLon.Tables("TBLCONTROL").Rows(0)("IsRepayDt") = "N" Then
                        objBnkSysGen.FnChngEntColValues(ColnEntVar, "evTaskName", "TskDmdStrt|TskDmdStrtMnth|TskEditKeyFlds")
                    ElseIf dsLon.Tables("LON_tInstEnt").Rows(0)("DmdStarted") = "Y" Then
                        objBnkSysGen.FnChngEntColValues(ColnEntVar, "evTaskName", "TskEditKeyFlds")
                    Else
                        objBnkSysGen.FnChngEntColValues(ColnEntVar, "evTaskName", "TskDmdStrtMnth|TskEditKeyFlds")
                    End If
                End If
                Call FnTaskGroup(dsLon, "TXTAcctID", , , , , , "TXTAcctID")
                strAcctStatChk(0) = "-1"
            Else
                ' Any other control lands here, and so does TXTAcctID with a blank AcctID. The
                ' account control is reset and the full task list is set.
                Call FnTaskGroup(dsLon, "TXTAcctID", , , , , , "TXTAcctID")

                objBnkSysGen.FnChngEntColValues(ColnEntVar, "evTaskName", "TskDmdStrt|TskDmdStrtMnth|TskEditKeyFlds")
                strAcctStatChk(0) = "-1"
            End If

            ' Element 1 becomes the response XML built from ColnEntVar, the modified dsLon and the
            ' collected messages.
            strAcctStatChk(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsLon, StrErrMsg)

            'Close the Temp Table Transaction

            objTxn.FuncCloseConnection(strUniqueID)
            blnConnOpen = False
            Return strAcctStatChk

        Catch ex As Exception
            ' The connection is closed only if it was opened, and Throw rethrows with the original
            ' stack trace.
            If blnConnOpen Then objTxn.FuncCloseConnection(strUniqueID)
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Writes one control instruction into TBLOMTASK. Without IsNewDataRow it overwrites the last
    ''' existing row, so the table must hold at least one row. Each flag left unset is written as
    ''' "".
    ''' </summary>
    Public Function FnTaskGroup(ByRef dsTask As DataSet, ByVal CtlID As String, Optional ByVal yRnEnable As Char = Nothing, Optional ByVal yRnVisible As Char = Nothing, Optional ByVal yRnReadOnly As Char = Nothing, Optional ByVal yRnRowHide As Char = Nothing, Optional ByVal yRnClearCtl As Char = Nothing, Optional ByVal FocusToCtlID As String = Nothing, Optional ByVal IsNewDataRow As Boolean = False)
        Try
            Dim CtlTaskCount As Integer
            Dim DrTask As DataRow
            CtlTaskCount = dsTask.Tables("TBLOMTASK").Rows.Count - 1

            ' With IsNewDataRow the index equals the row count, so the test below always holds and
            ' a row is always appended. For example, with 1 row the index becomes 1, 1 <= 1 is
            ' true, a row is added, and row 1 is written.
            If IsNewDataRow Then
                CtlTaskCount = CtlTaskCount + 1
                If dsTask.Tables("TBLOMTASK").Rows.Count <= CtlTaskCount Then
                    DrTask = dsTask.Tables("TBLOMTASK").NewRow()
                    dsTask.Tables("TBLOMTASK").Rows.Add(DrTask)
                End If
            End If
            dsTask.Tables("TBLOMTASK").Rows(CtlTaskCount)("CTLID") = CtlID
            ' An omitted Char parameter is Chr(0), so an explicit Chr(0) argument is also treated
            ' as unset.
            If Not yRnEnable = Nothing Then
                dsTask.Tables("TBLOMTASK").Rows(CtlTaskCount)("ENABLE") = yRnEnable
            Else
                dsTask.Tables("TBLOMTASK").Rows(CtlTaskCount)("ENABLE") = ""
            End If
            If Not yRnVisible = Nothing Then
                dsTask.Tables("TBLOMTASK").Rows(CtlTaskCount)("VISIBLE") = yRnVisible
            Else
                dsTask.Tables("TBLOMTASK").Rows(CtlTaskCount)("VISIBLE") = ""
            End If
            If Not yRnReadOnly = Nothing Then
                dsTask.Tables("TBLOMTASK").Rows(CtlTaskCount)("READONLY") = yRnReadOnly
            Else
                dsTask.Tables("TBLOMTASK").Rows(CtlTaskCount)("READONLY") = ""
            End If
            If Not yRnRowHide = Nothing Then
                dsTask.Tables("TBLOMTASK").Rows(CtlTaskCount)("ROWHIDE") = yRnRowHide
            Else
                dsTask.Tables("TBLOMTASK").Rows(CtlTaskCount)("ROWHIDE") = ""
            End If
            If Not yRnClearCtl = Nothing Then
                dsTask.Tables("TBLOMTASK").Rows(CtlTaskCount)("CLEARCTL") = yRnClearCtl
            Else
                dsTask.Tables("TBLOMTASK").Rows(CtlTaskCount)("CLEARCTL") = ""
            End If
            If Not FocusToCtlID = Nothing Then
                dsTask.Tables("TBLOMTASK").Rows(CtlTaskCount)("FOCUSTOCTRL") = FocusToCtlID
            Else
                dsTask.Tables("TBLOMTASK").Rows(CtlTaskCount)("FOCUSTOCTRL") = ""
            End If
        Catch
            Throw
        End Try

    End Function

    ''' <summary>
    ''' Makes sure the first table has a string column named strItmName, then writes strItmVal into
    ''' every row.
    ''' </summary>
    Private Function FnAssignToDS(ByRef DSet As DataSet, ByVal strItmName As String, ByVal strItmVal As String)
        Dim Blnfound As Boolean
        Dim intCtr As Integer
        Blnfound = False
        Try
            For intCtr = 0 To DSet.Tables(0).Columns.Count - 1

                If DSet.Tables(0).Columns(intCtr).ColumnName = strItmName Then
                    Blnfound = True
                    Exit For
                End If
            Next

            ' The column is added only when no existing column name equals strItmName exactly.
            If Not Blnfound Then
                DSet.Tables(0).Columns.Add(strItmName, Type.GetType("System.String"))
            End If

            For intCtr = 0 To DSet.Tables(0).Rows.Count - 1
                ' An empty strItmVal leaves every row as it was, so a column added just above
                ' stays DBNull. A table with no rows only gains the column.
                If strItmVal <> "" Then DSet.Tables(0).Rows(intCtr).Item(strItmName) = strItmVal.ToString
            Next
        Catch
            Throw
        Finally
        End Try
    End Function

#End Region



End Class
End Namespace
