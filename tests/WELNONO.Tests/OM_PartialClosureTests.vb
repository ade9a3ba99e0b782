Imports WELNONO.OM_Loans

''' <summary>
''' Calls OM_PartialClosure directly, with no shared base, on a seeded loan ledger.
''' </summary>
Public Class OM_PartialClosureTests

    ''' <summary>
    ''' xUnit builds a new instance for each test, so every test starts from a fresh database seeded
    ''' with the Collection ledger data.
    ''' </summary>
    Public Sub New()
        TestDb.Fresh()
        LoanLedger.Seed("Collection")
    End Sub

    ''' <summary>
    ''' Every request uses LS25 and, unless told otherwise, group 0 and an amount of 12000, the
    ''' figure the save tests expect in TxnAmt.
    ''' </summary>
    Private Shared Function Req(ByVal strTag As String, ByVal strUser As String, Optional ByVal intGrp As Integer = 0, Optional ByVal strAmt As String = "12000", Optional ByVal strPK As String = "") As String
        Return LoanLedger.Request(strTag, strUser, intGrp, strAmt, "LS25", strPK)
    End Function

    ''' <summary>
    ''' Marks LM30 as needing approval before each save through this helper; with False as the
    ''' second argument a special instruction on the account stops the save, while True lets it
    ''' through, as the special-instruction test shows.
    ''' </summary>
    Private Shared Function Save(Optional ByVal strUser As String = "MAKER") As String()
        TestDb.RequireApproval("LM30")
        Return New OM_PartialClosure().FnSetToDB(Req("NC", strUser), False)
    End Function

    ''' <summary>
    ''' Reads the Status of group 1 from the first matching INT_tInstLdgr row; with no such row,
    ''' Rows(0) throws.
    ''' </summary>
    Private Shared Function Status() As String
        Return CStr(TestDb.Query("SELECT Status FROM INT_tInstLdgr WHERE InsGrpID = 1").Rows(0)(0))
    End Function

    <Fact>
    Public Sub InitPage_TakesTheBusinessDateAsValueDate()
        Dim arrRet() As String = New OM_PartialClosure().FnInitPage(Req("N", "MAKER"))
        Assert.Equal("-1", arrRet(0))
        ' The value date comes from the seeded business date and the value-date control is
        ' disabled; the expected control ID ends in a space and is matched exactly.
        Assert.Equal("2026-12-14", TestDb.Field(arrRet(1), "LON_tInstLdgrHdr/ValueDt"))
        Assert.Equal("TTDValueDt_TEXT ", TestDb.Field(arrRet(1), "TBLOMTASK/CTLID"))
        Assert.Equal("N", TestDb.Field(arrRet(1), "TBLOMTASK/ENABLE"))
    End Sub

    <Fact>
    Public Sub NewEntry_StartsAtGroupOne()
        ' Asking for group 7 on a new entry still yields group 1, so the group number in a
        ' new-entry request is not taken over.
        Dim arrRet() As String = New OM_PartialClosure().FnFetchFrmDB(Req("N", "MAKER", 7))
        Assert.Equal("-1", arrRet(0))
        Assert.Equal("1", TestDb.Field(arrRet(1), "LON_tInstLdgrHdr/InsGrpID"))
        Assert.Equal("LP1", TestDb.Field(arrRet(1), "LON_tInstLdgrHdr/PrdID"))
    End Sub

    <Fact>
    Public Sub Save_PostsTheCollectionAndQueuesIt()
        Dim arrRet() As String = Save()
        Assert.Equal("P006,P023", TestDb.MsgIds(arrRet(1)))
        Assert.Equal("U", Status())
        Assert.Equal(12000.0, CDbl(TestDb.Query("SELECT TxnAmt FROM INT_tInstLdgrDtl WHERE InsGrpID = 1").Rows(0)(0)))
        ' The queue row's SCRMNVAL joins with pipes the operator OP1, 001, the group 1 and the
        ' value date.
        Assert.Equal("OP1|001|1|2026-12-14", CStr(TestDb.Query("SELECT SCRMNVAL FROM FRW_tUnAuth WHERE STATUS = 'U'").Rows(0)(0)))
    End Sub

    <Fact>
    Public Sub Save_AccountWithASpecialInstructionIsStopped()
        TestDb.RequireApproval("LM30")
        ' With a special instruction on every LON_tInstEnt row the save answers status 0 with that
        ' text as MSGTEXT and writes no INT_tInstLdgr row.
        TestDb.Execute("UPDATE LON_tInstEnt SET SplInstr = 'Refer to the branch manager'")
        Dim arrRet() As String = New OM_PartialClosure().FnSetToDB(Req("NC", "MAKER"), False)
        Assert.Equal("0", arrRet(0))
        Assert.Equal("Refer to the branch manager", TestDb.Field(arrRet(1), "MSGTEXT"))
        Assert.Equal(0, TestDb.Query("SELECT * FROM INT_tInstLdgr").Rows.Count)
        Assert.Equal("-1", New OM_PartialClosure().FnSetToDB(Req("NC", "MAKER"), True)(0))
    End Sub

    <Fact>
    Public Sub View_ShowsTheCollectionAndItsRepayment()
        Save()
        ' Viewing with amount 0 still shows 12000, so the view reads the saved collection rather
        ' than the request's amount.
        Dim arrRet() As String = New OM_PartialClosure().FnFetchFrmDB(Req("V", "CHECKER", 1, "0"))
        Assert.Equal("-1", arrRet(0))
        Assert.Equal("12000", TestDb.Field(arrRet(1), "TBLCONTROL/RepayAmt"))
        Assert.Contains("Principal=""12000""", TestDb.Field(arrRet(1), "BOXML"))
        Assert.Equal("P|Y", TestDb.Field(arrRet(1), "DynTlBrChange"))
    End Sub

    <Fact>
    Public Sub View_GivesThePendingGroupsOperationAppropriationAsModifyDoes()
        ' With the operation set to Disbursement, type 1, the view's ActualApp for the pending
        ' group must equal what a modify fetch returns, with the full 12000 as OptnAmt and nothing
        ' overdue or pending; neither fetch moves the status off U.
        TestDb.Execute("UPDATE SAM_tOprtn SET OprtnType = 'Disbursement', OptnTypeID = 1")
        Save()
        Dim strView As String = TestDb.Field(New OM_PartialClosure().FnFetchFrmDB(Req("V", "CHECKER", 1, "0"))(1), "ActualApp")
        Assert.Contains("OptnTypeID=""1"" OptnAmt=""12000"" OverDueAmt=""0"" PendAmt=""0""", strView)
        Assert.Equal(TestDb.Field(New OM_PartialClosure().FnFetchFrmDB(Req("M", "MAKER", 1, "0"))(1), "ActualApp"), strView)
        Assert.Equal("U", Status())
    End Sub

    <Fact>
    Public Sub FetchForModify_UnknownGroupIsRefused()
        ' Group 4 was never saved, so the modify fetch answers status 0 with V002.
        Dim arrRet() As String = New OM_PartialClosure().FnFetchFrmDB(Req("M", "MAKER", 4))
        Assert.Equal("0", arrRet(0))
        Assert.Equal("V002", TestDb.MsgIds(arrRet(1)))
    End Sub

    <Fact>
    Public Sub Modify_ChangesTheAmount()
        Save()
        ' A modify-confirm for group 1 replaces the single detail amount: 12000 becomes 9000 and
        ' the answer is P001.
        Dim arrRet() As String = New OM_PartialClosure().FnSetToDB(Req("MC", "MAKER", 1, "9000"), False)
        Assert.Equal("P001", TestDb.MsgIds(arrRet(1)))
        Assert.Equal(9000.0, CDbl(TestDb.Query("SELECT TxnAmt FROM INT_tInstLdgrDtl WHERE InsGrpID = 1").Rows(0)(0)))
    End Sub

    <Fact>
    Public Sub Approve_ByAnotherUserApprovesAndGivesAVoucher()
        Save()
        ' Approval by a user other than the maker answers P003 and P042 and sets status A;
        ' approving again answers P007, as the group is no longer pending.
        Dim arrRet() As String = New OM_PartialClosure().FnSetToDB(Req("A", "CHECKER", 1), False)
        Assert.Equal("P003,P042", TestDb.MsgIds(arrRet(1)))
        Assert.Equal("A", Status())
        Assert.Equal("P007", TestDb.MsgIds(New OM_PartialClosure().FnSetToDB(Req("A", "CHECKER", 1), False)(1)))
    End Sub

    <Fact>
    Public Sub Reject_MarksTheCollectionRejected()
        Save()
        ' Rejection answers P004 and sets status R; rejecting the same group again is refused with
        ' E001.
        Dim arrRet() As String = New OM_PartialClosure().FnSetToDB(Req("R", "CHECKER", 1), False)
        Assert.Equal("P004", TestDb.MsgIds(arrRet(1)))
        Assert.Equal("R", Status())
        Assert.Equal("E001", TestDb.MsgIds(New OM_PartialClosure().FnSetToDB(Req("R", "CHECKER", 1), False)(1)))
    End Sub

    <Fact>
    Public Sub Delete_RemovesThePendingCollection()
        Save()
        ' Deleting the pending group answers P002 and removes every INT_tInstLdgrDtl row.
        Assert.Equal("P002", TestDb.MsgIds(New OM_PartialClosure().FnDeleteFrmDB(Req("D", "MAKER", 1))(1)))
        Assert.Equal(0, TestDb.Query("SELECT * FROM INT_tInstLdgrDtl").Rows.Count)
    End Sub

    <Fact>
    Public Sub Print_GivesTheVoucherReportAddress()
        ' Print needs no saved entry: the answer's URL opens the voucher report with the user and
        ' group 1, followed by item details.
        Dim arrRet() As String = New OM_PartialClosure().FnSetToDB(Req("P", "MAKER", 1), False)
        Assert.Equal("-1", arrRet(0))
        Assert.StartsWith("Reports/VCH.aspx?User=MAKER&InsGrpID=1&ITEMDET=", TestDb.Field(arrRet(1), "URL"))
    End Sub

    <Fact>
    Public Sub ListItem_GivesTheCurrencies()
        TestDb.Execute("INSERT INTO GEN_tCurrency (CyID, CyName) VALUES ('INR', 'Rupee')")
        Assert.Equal("Rupee", TestDb.Field(New OM_PartialClosure().FnRtnListItem("CY", Req("N", "MAKER")), "CyName"))
    End Sub

    <Fact>
    Public Sub AccountEvent_KeepsTheRepaymentAmountForALoanWithDemands()
        ' On the seeded loan, which has demands, the account change answers TskGrpPurp 0 and the
        ' customer C9.
        Dim arrRet() As String = New OM_PartialClosure().FnCallFrmUIEvent(Req("N", "MAKER"), "TXTAcctID", "Change")
        Assert.Equal("-1", arrRet(0))
        Assert.Equal("0", TestDb.Field(arrRet(1), "TskGrpPurp"))
        Assert.Equal("C9", TestDb.Field(arrRet(1), "CusID"))
    End Sub

    <Fact>
    Public Sub AccountEvent_ClosureGivesTheOperationsOptionType()
        ' With the operation set to Closure, type 2, the account change writes that option type
        ' into the ActualApp grid.
        TestDb.Execute("UPDATE SAM_tOprtn SET OprtnType = 'Closure', OptnTypeID = 2")
        Dim arrRet() As String = New OM_PartialClosure().FnCallFrmUIEvent(Req("N", "MAKER"), "TXTAcctID", "Change")
        Assert.Equal("-1", arrRet(0))
        Assert.Contains("OptnTypeID=""2""", TestDb.Field(arrRet(1), "ActualApp"))
    End Sub

    <Fact>
    Public Sub AccountEvent_LoanWithoutDemandsHidesTheRepaymentAmount()
        ' DmdFrq N gives a loan without demands: the answer carries two TBLOMTASK rows, the second
        ' hiding the repayment-amount control.
        TestDb.Execute("UPDATE LON_tInstEnt SET DmdFrq = 'N'")
        Dim arrRet() As String = New OM_PartialClosure().FnCallFrmUIEvent(Req("N", "MAKER"), "TXTAcctID", "Change")
        Dim lstRows = XElement.Parse(arrRet(1)).Elements("TBLOMTASK").ToList()
        Assert.Equal(2, lstRows.Count)
        Assert.Equal("TTNRepayAmt", lstRows(1).Element("CTLID").Value)
        Assert.Equal("Y", lstRows(1).Element("ROWHIDE").Value)
    End Sub

    <Fact>
    Public Sub RepayAmountEvent_ReckonsWhatIsPendingAndMovesToTheOption()
        Save()
        Dim strApp As String = TestDb.Field(New OM_PartialClosure().FnCallFrmUIEvent(Req("N", "MAKER"), "TXTAcctID", "Change")(1), "ActualApp")
        ' ActualApp travels as escaped XML text inside the request, so the grid from the account
        ' event is escaped before it replaces the empty element.
        Dim strReq As String = Req("N", "MAKER").Replace("<ActualApp></ActualApp>", "<ActualApp>" & Security.SecurityElement.Escape(strApp) & "</ActualApp>")
        Dim arrRet() As String = New OM_PartialClosure().FnCallFrmUIEvent(strReq, "TTNRepayAmt", "Change")
        Assert.Equal("-1", arrRet(0))
        Dim drAppr As DataRow = New WELNONOFRW.FRW.TTDeveloper.StrManip().FnXMLToDS(TestDb.Field(arrRet(1), "ActualApp")).Tables("ApprRec").Rows(0)
        ' With 12000 already saved and pending, the repayment-amount change fills both PendAmt and
        ' CurrPendingAmt with 12000 and moves focus to the option control.
        Assert.Equal({"12000", "12000"}, {CStr(drAppr("PendAmt")), CStr(drAppr("CurrPendingAmt"))})
        Assert.Equal("TTBBusnOprtn_TXTOption", TestDb.Field(arrRet(1), "TBLOMTASK/FOCUSTOCTRL"))
    End Sub

    <Fact>
    Public Sub RepayAmountEvent_ReckonsTheFirstAppropriationAndOneBesideAnotherAccounts()
        Save()
        ' With no grid in the request, the event builds the first appropriation row for account
        ' L100 with 12000 pending.
        Dim arrRet() As String = New OM_PartialClosure().FnCallFrmUIEvent(Req("N", "MAKER"), "TTNRepayAmt", "Change")
        Assert.Equal("-1", arrRet(0))
        Dim strApp As String = TestDb.Field(arrRet(1), "ActualApp")
        Dim drAppr As DataRow = New WELNONOFRW.FRW.TTDeveloper.StrManip().FnXMLToDS(strApp).Tables("ApprRec").Rows(0)
        Assert.Equal({"L100", "12000"}, {CStr(drAppr("AcctID")), CStr(drAppr("PendAmt"))})
        ' Renaming that row's account to L200 and sending the grid back makes the event add an
        ' L100 row after it, again with 12000 pending, keeping the other account's row first.
        Dim strReq As String = Req("N", "MAKER").Replace("<ActualApp></ActualApp>", "<ActualApp>" & Security.SecurityElement.Escape(strApp.Replace("L100", "L200")) & "</ActualApp>")
        strApp = TestDb.Field(New OM_PartialClosure().FnCallFrmUIEvent(strReq, "TTNRepayAmt", "Change")(1), "ActualApp")
        Dim dtAppr As DataTable = New WELNONOFRW.FRW.TTDeveloper.StrManip().FnXMLToDS(strApp).Tables("ApprRec")
        Assert.Equal({"L200", "L100"}, dtAppr.Rows.Cast(Of DataRow)().Select(Function(r) CStr(r("AcctID"))).ToArray())
        Assert.Equal("12000", CStr(dtAppr.Rows(1)("PendAmt")))
    End Sub

    <Fact>
    Public Sub ClosureAndModify_AGridEndingInAnAutoRowIsSaved()
        ' The request carries the purpose as escaped XML, so the escaped Manual purpose is swapped
        ' for Auto; under Closure both the new save and the modify to 9000 must still succeed.
        TestDb.Execute("UPDATE SAM_tOprtn SET OprtnType = 'Closure'")
        TestDb.RequireApproval("LM30")
        Dim strAuto As String = "&lt;Purpose&gt;Auto&lt;/Purpose&gt;"
        Dim arrRet() As String = New OM_PartialClosure().FnSetToDB(Req("NC", "MAKER").Replace("&lt;Purpose&gt;Manual&lt;/Purpose&gt;", strAuto), False)
        Assert.Equal("P006,P023", TestDb.MsgIds(arrRet(1)))
        arrRet = New OM_PartialClosure().FnSetToDB(Req("MC", "MAKER", 1, "9000").Replace("&lt;Purpose&gt;Manual&lt;/Purpose&gt;", strAuto), False)
        Assert.Equal("P001", TestDb.MsgIds(arrRet(1)))
        Assert.Equal(9000.0, CDbl(TestDb.Query("SELECT TxnAmt FROM INT_tInstLdgrDtl WHERE InsGrpID = 1").Rows(0)(0)))
    End Sub

    <Fact>
    Public Sub TaskGroup_OverwritesTheLastRow()
        Dim ds As DataSet = New WELNONOFRW.FRW.TTDeveloper.StrManip().FnXMLToDS(Req("N", "MAKER"))
        ' Only the control ID, clear flag and focus control are passed, and ENABLE comes back
        ' empty; the row count stays at 1 because the request's last TBLOMTASK row is overwritten
        ' instead of a new one being added.
        Call New OM_PartialClosure().FnTaskGroup(ds, "TXTAcctID", , , , , "Y"c, "TXTAcctID")
        Assert.Equal(1, ds.Tables("TBLOMTASK").Rows.Count)
        Assert.Equal({"TXTAcctID", "", "Y", "TXTAcctID"}, {"CTLID", "ENABLE", "CLEARCTL", "FOCUSTOCTRL"}.Select(Function(c) CStr(ds.Tables("TBLOMTASK").Rows(0)(c))).ToArray())
    End Sub

    <Fact>
    Public Sub GetFldValues_ReadsTheFirstRowOfTheTable()
        Dim ds As DataSet = New WELNONOFRW.FRW.TTDeveloper.StrManip().FnXMLToDS(Req("N", "MAKER"))
        ' FnGetFldValues reads the named column of the first row of the named table and returns
        ' Nothing when the table is absent.
        Assert.Equal("OP1", New OM_PartialClosure().FnGetFldValues(ds, "LON_tInstLdgrHdr", "OprID"))
        Assert.Null(New OM_PartialClosure().FnGetFldValues(ds, "NoSuchTable", "OprID"))
    End Sub

End Class
