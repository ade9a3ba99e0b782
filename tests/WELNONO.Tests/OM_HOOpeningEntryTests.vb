Imports WELNONO.OM_Loans

''' <summary>
''' Tests of OM_HOOpeningEntry on menu LM30. When RequireApproval("LM30") is called, a save waits in
''' FRW_tUnAuth for a checker. Without it, the tests expect the group to be posted at once with
''' status A. LS42 is used for demand start and schedules, and LS85 for challans.
''' </summary>
Public Class OM_HOOpeningEntryTests

    ''' <summary>
    ''' xUnit builds a new instance for every test, so each test starts from a fresh database seeded
    ''' with operation OP1, product LP1 and loan account L100.
    ''' </summary>
    Public Sub New()
        TestDb.Fresh()
        LoanLedger.Seed("Disbursement")
    End Sub

    ''' <summary>
    ''' Shortens LoanLedger.Request. Group 0 is used for a new entry, 50000 is the posted amount,
    ''' and LS30 is the default screen.
    ''' </summary>
    Private Shared Function Req(ByVal strTag As String, ByVal strUser As String, Optional ByVal intGrp As Integer = 0, Optional ByVal strAmt As String = "50000",
                                Optional ByVal strScr As String = "LS30", Optional ByVal strPK As String = "") As String
        Return LoanLedger.Request(strTag, strUser, intGrp, strAmt, strScr, strPK)
    End Function

    ''' <summary>
    ''' A new-confirm save of one 50000 posting as group 0. The first group saved gets id 1, which
    ''' later requests address.
    ''' </summary>
    Private Shared Function Save(Optional ByVal strUser As String = "MAKER", Optional ByVal strScr As String = "LS30") As String()
        Return New OM_HOOpeningEntry().FnSetToDB(Req("NC", strUser, 0, "50000", strScr), False)
    End Function

    <Fact>
    Public Sub InitPage_TakesTheSessionBranchAndDate()
        Dim arrRet() As String = New OM_HOOpeningEntry().FnInitPage(Req("N", "MAKER"))
        Assert.Equal("-1", arrRet(0))
        ' The Table/Column path picks BusnDt from the ledger header and OprBrID from TBLCONTROL.
        Assert.Equal("2026-12-14", TestDb.Field(arrRet(1), "LON_tInstLdgrHdr/BusnDt"))
        Assert.Equal("001", TestDb.Field(arrRet(1), "TBLCONTROL/OprBrID"))
    End Sub

    <Fact>
    Public Sub NewEntry_LoadsTheOperationsProduct()
        Dim arrRet() As String = New OM_HOOpeningEntry().FnFetchFrmDB(Req("N", "MAKER"))
        Assert.Equal("-1", arrRet(0))
        ' Seed gives OP1 product LP1 and ShowApprop 'Y'. A new entry is expected to carry both
        ' into the reply.
        Assert.Equal("LP1", TestDb.Field(arrRet(1), "LON_tInstLdgrHdr/PrdID"))
        Assert.Equal("Y", TestDb.Field(arrRet(1), "AppropReq"))
    End Sub

    <Fact>
    Public Sub NewEntry_OperationNotSetForTheMenuIsRefused()
        ' Without the SAM_tMnuOprtn link between LM30 and OP1, the new entry is refused with V031.
        TestDb.Execute("DELETE FROM SAM_tMnuOprtn")
        Dim arrRet() As String = New OM_HOOpeningEntry().FnFetchFrmDB(Req("N", "MAKER"))
        Assert.Equal("0", arrRet(0))
        Assert.Equal("V031", TestDb.MsgIds(arrRet(1)))
    End Sub

    <Fact>
    Public Sub Save_PostsTheGroupAndQueuesIt()
        TestDb.RequireApproval("LM30")
        Dim arrRet() As String = Save()
        Assert.Equal("-1", arrRet(0))
        ' A queued save answers P006,P023, numbers the group 1 and writes the Principal head's
        ' 50000 to INT_tInstLdgrDtl. Without approval the same save answers P020,P023.
        Assert.Equal("P006,P023", TestDb.MsgIds(arrRet(1)))
        Assert.Equal("1", TestDb.Field(arrRet(1), "LON_tInstLdgrHdr/InsGrpID"))
        Assert.Equal(50000.0, CDbl(TestDb.Query("SELECT TxnAmt FROM INT_tInstLdgrDtl WHERE InsGrpID = 1 AND GLHeadName = 'Principal'").Rows(0)(0)))
        Assert.Equal(1, TestDb.Query("SELECT * FROM FRW_tUnAuth WHERE MNUID = 'LM30' AND STATUS = 'U'").Rows.Count)
    End Sub

    <Fact>
    Public Sub View_ShowsTheGroupWithItsAmounts()
        TestDb.RequireApproval("LM30")
        Save()
        Dim arrRet() As String = New OM_HOOpeningEntry().FnFetchFrmDB(Req("V", "CHECKER", 1))
        Assert.Equal("-1", arrRet(0))
        ' BOXML carries the grid as escaped XML text, so it is read out as a field first and then
        ' turned into a DataSet.
        Dim dsGrid As DataSet = New WELNONOFRW.FRW.TTDeveloper.StrManip().FnXMLToDS(TestDb.Field(arrRet(1), "BOXML"))
        Assert.Equal("50000", CStr(dsGrid.Tables(0).Rows(0)("Principal")))
        ' EVRECSTATUS U marks the viewed group as still pending.
        Assert.Equal("U", TestDb.Field(arrRet(1), "EVRECSTATUS"))
    End Sub

    <Fact>
    Public Sub FetchForModify_UnknownGroupIsRefused()
        ' Fetching unknown group 9 for modify answers V002, whereas confirming a modify of it
        ' answers V017 in the test below.
        Dim arrRet() As String = New OM_HOOpeningEntry().FnFetchFrmDB(Req("M", "MAKER", 9))
        Assert.Equal("0", arrRet(0))
        Assert.Equal("V002", TestDb.MsgIds(arrRet(1)))
    End Sub

    <Fact>
    Public Sub Modify_ReplacesThePendingGroup()
        TestDb.RequireApproval("LM30")
        Save()
        ' The modify keeps group id 1 and its detail now holds 42000 in place of 50000.
        Dim arrRet() As String = New OM_HOOpeningEntry().FnSetToDB(Req("MC", "MAKER", 1, "42000"), False)
        Assert.Equal("P001", TestDb.MsgIds(arrRet(1)))
        Assert.Equal(42000.0, CDbl(TestDb.Query("SELECT TxnAmt FROM INT_tInstLdgrDtl WHERE InsGrpID = 1").Rows(0)(0)))
    End Sub

    <Fact>
    Public Sub Modify_GroupNotPendingIsRefusedWithItsMessage()
        Dim arrRet() As String = New OM_HOOpeningEntry().FnSetToDB(Req("MC", "MAKER", 9), False)
        Assert.Equal("0", arrRet(0))
        Assert.Equal("V017", TestDb.MsgIds(arrRet(1)))
    End Sub

    <Fact>
    Public Sub Approve_ByAnotherUserApprovesTheGroup()
        TestDb.RequireApproval("LM30")
        Save()
        Dim arrRet() As String = New OM_HOOpeningEntry().FnSetToDB(Req("A", "CHECKER", 1), False)
        Assert.Equal("-1", arrRet(0))
        ' Approval is expected to add P042 to P003, set the ledger status to A and leave the queue
        ' empty.
        Assert.Equal("P003,P042", TestDb.MsgIds(arrRet(1)))
        Assert.Equal("A", CStr(TestDb.Query("SELECT Status FROM INT_tInstLdgr WHERE InsGrpID = 1").Rows(0)(0)))
        Assert.Equal(0, TestDb.Query("SELECT * FROM FRW_tUnAuth").Rows.Count)
    End Sub

    <Fact>
    Public Sub Approve_ByTheMakerIsRefused()
        TestDb.RequireApproval("LM30")
        Save()
        Dim arrRet() As String = New OM_HOOpeningEntry().FnSetToDB(Req("A", "MAKER", 1), False)
        ' The maker cannot approve their own group: P014 comes back and the status stays U.
        Assert.Equal("P014", TestDb.MsgIds(arrRet(1)))
        Assert.Equal("U", CStr(TestDb.Query("SELECT Status FROM INT_tInstLdgr WHERE InsGrpID = 1").Rows(0)(0)))
    End Sub

    <Fact>
    Public Sub Reject_MarksTheGroupRejected()
        TestDb.RequireApproval("LM30")
        Save()
        Dim arrRet() As String = New OM_HOOpeningEntry().FnSetToDB(Req("R", "CHECKER", 1), False)
        Assert.Equal("P004", TestDb.MsgIds(arrRet(1)))
        ' Rejection sets the status to R and leaves one row for the group in INT_tInstLdgr_H.
        Assert.Equal("R", CStr(TestDb.Query("SELECT Status FROM INT_tInstLdgr WHERE InsGrpID = 1").Rows(0)(0)))
        Assert.Equal(1, TestDb.Query("SELECT * FROM INT_tInstLdgr_H WHERE InsGrpID = 1").Rows.Count)
    End Sub

    <Fact>
    Public Sub Delete_RemovesThePendingGroup()
        TestDb.RequireApproval("LM30")
        Save()
        Dim arrRet() As String = New OM_HOOpeningEntry().FnDeleteFrmDB(Req("D", "MAKER", 1))
        Assert.Equal("P002", TestDb.MsgIds(arrRet(1)))
        ' Ledger rows and queue rows are counted together, so both must be empty. A second delete
        ' of the same group then answers V017.
        Assert.Equal(0, TestDb.Query("SELECT * FROM INT_tInstLdgr").Rows.Count + TestDb.Query("SELECT * FROM FRW_tUnAuth").Rows.Count)
        Assert.Equal("V017", TestDb.MsgIds(New OM_HOOpeningEntry().FnDeleteFrmDB(Req("D", "MAKER", 1))(1)))
    End Sub

    <Fact>
    Public Sub Draft_IsSavedAndFetchedBack()
        ' NF saves a draft and answers P005. G, with the draft id as strPK, fetches it back. The
        ' fetch request sends amount 1, so the 50000 in BOXML comes from the draft.
        Dim arrRet() As String = New OM_HOOpeningEntry().FnSetToDB(Req("NF", "MAKER"), False)
        Assert.Equal("P005", TestDb.MsgIds(arrRet(1)))
        Dim strDraft As String = CStr(TestDb.Query("SELECT DRAFTID FROM FRW_tDraft").Rows(0)(0))
        arrRet = New OM_HOOpeningEntry().FnFetchFrmDB(Req("G", "MAKER", 0, "1", "LS30", strDraft))
        Assert.Equal("-1", arrRet(0))
        Assert.Contains("<Principal>50000</Principal>", TestDb.Field(arrRet(1), "BOXML"))
    End Sub

    <Fact>
    Public Sub FetchQueued_ShowsTheQueuedGroup()
        TestDb.RequireApproval("LM30")
        Save()
        Dim strPK As String = CStr(TestDb.Query("SELECT UNAUTHID FROM FRW_tUnAuth").Rows(0)(0))
        ' The queue id goes in as strPK while the request's amount is 1. The 50000, group 1 and
        ' account L100 in the reply therefore come from the queued screen.
        Dim arrRet() As String = New OM_HOOpeningEntry().FnFetchFrmDB(Req("U", "CHECKER", 0, "1", "LS30", strPK))
        Assert.Equal("-1", arrRet(0))
        Assert.Equal("1", TestDb.Field(arrRet(1), "LON_tInstLdgrHdr/InsGrpID"))
        Assert.Equal("L100", TestDb.Field(arrRet(1), "LON_tInstLdgrHdr/AcctID"))
        Assert.Contains("50000", TestDb.Field(arrRet(1), "BOXML"))
    End Sub

    <Fact>
    Public Sub ViewAndApproval_CarryTheMakersDemandStart()
        TestDb.RequireApproval("LM30")
        ' These demand-start fields are appended inside the grid row. On LS42 a view is expected
        ' to hand them back under LON_tInstEnt.
        Dim strMore As String = "<DmdStarted>Y</DmdStarted><DmdStrtMnth>5</DmdStrtMnth><DmdStrtYr>2027</DmdStrtYr>"
        Call New OM_HOOpeningEntry().FnSetToDB(LoanLedger.Request("NC", "MAKER", 0, "50000", "LS42", "", strMore), False)
        Dim strView As String = New OM_HOOpeningEntry().FnFetchFrmDB(Req("V", "CHECKER", 1, "0", "LS42"))(1)
        Assert.Equal({"Y", "5", "2027"}, {"DmdStarted", "DmdStrtMnth", "DmdStrtYr"}.Select(Function(c) TestDb.Field(strView, "LON_tInstEnt/" & c)).ToArray())
        ' The view reply is sent back as the approve request by switching its operation tag from V
        ' to A. The approved loan entry then keeps Y and month 5.
        Assert.Equal("P003,P042", TestDb.MsgIds(New OM_HOOpeningEntry().FnSetToDB(strView.Replace(">V</evOprtnTag>", ">A</evOprtnTag>"), False)(1)))
        Assert.Equal({"Y", "5"}, TestDb.Query("SELECT DmdStarted, DmdStrtMnth FROM LON_tInstEnt").Rows(0).ItemArray.Select(Function(o) CStr(o)).ToArray())
    End Sub

    <Fact>
    Public Sub DemandStart_IsKeptForEachDaysGroupUntilItsDelete()
        TestDb.RequireApproval("LM30")
        Dim strMore As String = "<DmdStarted>Y</DmdStarted><DmdStrtMnth>5</DmdStrtMnth><DmdStrtYr>2027</DmdStrtYr>"
        Call New OM_HOOpeningEntry().FnSetToDB(LoanLedger.Request("NC", "MAKER", 0, "50000", "LS42", "", strMore), False)
        ' A second save with month 4. Every 2026-12-14 in the request is replaced by 2026-12-15,
        ' so the save falls on the next business date.
        Call New OM_HOOpeningEntry().FnSetToDB(LoanLedger.Request("NC", "MAKER", 0, "50000", "LS42", "", strMore.Replace(">5<", ">4<")).Replace("2026-12-14", "2026-12-15"), False)
        ' Group 1 on the first date still shows month 5, so the later save did not overwrite it.
        Assert.Equal("5", TestDb.Field(New OM_HOOpeningEntry().FnFetchFrmDB(Req("V", "CHECKER", 1, "0", "LS42"))(1), "LON_tInstEnt/DmdStrtMnth"))
        ' Deleting group 1 under 2026-12-15 is expected to remove only that day's demand row,
        ' leaving the 2026-12-14 row with month 5.
        Assert.Equal("P002", TestDb.MsgIds(New OM_HOOpeningEntry().FnDeleteFrmDB(Req("D", "MAKER", 1, "0", "LS42").Replace("2026-12-14", "2026-12-15"))(1)))
        Assert.Equal({"2026-12-14", "5"}, TestDb.Query("SELECT BusnDt, DmdStrtMnth FROM LON_tDmdDetl").Rows.Cast(Of DataRow)().SelectMany(Function(r) r.ItemArray.Select(Function(o) CStr(o))).ToArray())
    End Sub

    <Fact>
    Public Sub SaveWithoutApproval_PostsTheGroupApprovedWithItsVoucher()
        ' Without RequireApproval the save answers P020,P023, posts the group with status A and
        ' voucher id 1, and queues nothing.
        Assert.Equal("P020,P023", TestDb.MsgIds(Save()(1)))
        Assert.Equal({"A", "1"}, TestDb.Query("SELECT Status, FASTxnID FROM INT_tInstLdgr").Rows(0).ItemArray.Select(Function(o) CStr(o)).ToArray())
        Assert.Equal(0, TestDb.Query("SELECT * FROM FRW_tUnAuth").Rows.Count)
    End Sub

    <Fact>
    Public Sub SaveWithoutApproval_BuildsTheRepaymentSchedule()
        ' The seeded loan lends 50000 at ROI 12 for TenureYears 1 by EFIFR, and demand starts in
        ' month 1 of 2027.
        Dim strReq As String = LoanLedger.Request("NC", "MAKER", 0, "50000", "LS42", "", "<DmdStarted>Y</DmdStarted><DmdStrtMnth>1</DmdStrtMnth><DmdStrtYr>2027</DmdStrtYr>")
        Dim arrRet() As String = New OM_HOOpeningEntry().FnSetToDB(strReq, False)
        Assert.Equal("P020,P023", TestDb.MsgIds(arrRet(1)))
        Dim dtSchd As DataTable = TestDb.Query("SELECT EffectDt, PrinAmt, IntAmt, InstAmt FROM LON_tRepaySchd ORDER BY SchdID")
        Assert.Equal(2, dtSchd.Rows.Count)
        ' The instalment is 4442.44 = 50000 × 0.01 / (1 − 1.01^−12), that is, 1% a month for 12
        ' months. The first row's interest is 50000 × 1% = 500, and its principal is 4442.44 − 500
        ' = 3942.44.
        Assert.Equal({"2026-12-14", "3942.44", "500", "4442.44"}, dtSchd.Rows(0).ItemArray.Select(Function(o) CStr(o)).ToArray())
        ' The balance 50000 − 3942.44 = 46057.56 earns 460.58 at 1%, so the principal rises to
        ' 3981.86. The save also sets LnAmt to 50000 and FirstDisbDt to the business date.
        Assert.Equal({"2027-01-15", "3981.86", "460.58", "4442.44"}, dtSchd.Rows(1).ItemArray.Select(Function(o) CStr(o)).ToArray())
        Dim drLoan As DataRow = TestDb.Query("SELECT LnAmt, FirstDisbDt, DmdStarted, DmdStrtYr FROM LON_tInstEnt").Rows(0)
        Assert.Equal({"50000", "2026-12-14", "Y", "2027"}, drLoan.ItemArray.Select(Function(o) CStr(o)).ToArray())
    End Sub

    <Fact>
    Public Sub SaveWithoutApproval_DiminishingBalanceStartingLaterBeginsWithAZeroRow()
        ' Switches to DBM with an EffectDt later than the 2026-12-14 business date.
        TestDb.Execute("UPDATE LON_tInstEnt SET RepayMethod = 'DBM', EffectDt = '2027-01-01'")
        Dim strReq As String = LoanLedger.Request("NC", "MAKER", 0, "50000", "LS42", "", "<DmdStarted>Y</DmdStarted>")
        Assert.Equal("P020,P023", TestDb.MsgIds(New OM_HOOpeningEntry().FnSetToDB(strReq, False)(1)))
        Dim dtSchd As DataTable = TestDb.Query("SELECT EffectDt, PrinAmt, IntAmt, InstAmt FROM LON_tRepaySchd ORDER BY SchdID")
        ' The first row, dated on the business date, is all zero. The second, dated on EffectDt,
        ' repays 50000 / 12 = 4166.67 with no interest.
        Assert.Equal({"2026-12-14", "0", "0", "0"}, dtSchd.Rows(0).ItemArray.Select(Function(o) CStr(o)).ToArray())
        Assert.Equal({"2027-01-01", "4166.67", "0", "4166.67"}, dtSchd.Rows(1).ItemArray.Select(Function(o) CStr(o)).ToArray())
    End Sub

    <Fact>
    Public Sub SaveWithoutApproval_BadRepaymentTermsPostNothing()
        ' With zero tenure the save answers V002, posts no ledger row and leaves LnAmt at 0.
        TestDb.Execute("UPDATE LON_tInstEnt SET TenureYears = 0")
        Dim strReq As String = LoanLedger.Request("NC", "MAKER", 0, "50000", "LS42", "", "<DmdStarted>Y</DmdStarted>")
        Dim arrRet() As String = New OM_HOOpeningEntry().FnSetToDB(strReq, False)
        Assert.Equal("V002", TestDb.MsgIds(arrRet(1)))
        Assert.Equal(0, TestDb.Query("SELECT * FROM INT_tInstLdgr").Rows.Count)
        Assert.Equal(0.0, CDbl(TestDb.Query("SELECT LnAmt FROM LON_tInstEnt").Rows(0)(0)))
    End Sub

    <Fact>
    Public Sub View_AddsTheOperationsChargesToWhatIsDue()
        TestDb.RequireApproval("LM30")
        ' Sets up a 100000 loan first disbursed on 2025-06-14, with operation type 2 and product
        ' charge PC1 at rate 2 tied to OP1 for CSH settlement. A modify fetch is expected to
        ' report 3000 as the L100 OverDueAmt.
        TestDb.Execute("UPDATE LON_tInstEnt SET LnAmt = 100000, FirstDisbDt = '2025-06-14'")
        TestDb.Execute("UPDATE SAM_tOprtn SET OptnTypeID = 2")
        TestDb.Execute("INSERT INTO SAM_tPrdChrg (PrdID, PrdChrgID, ChrgRate, OptnTypeID) VALUES ('LP1', 'PC1', 2, '2')")
        TestDb.Execute("INSERT INTO LON_tOprChrg (OprID, SetlmntID, PrdChrgID) VALUES ('OP1', 'CSH', 'PC1')")
        Save()
        Dim arrRet() As String = New OM_HOOpeningEntry().FnFetchFrmDB(Req("M", "MAKER", 1))
        Assert.Equal("-1", arrRet(0))
        Dim drAppr As DataRow = New WELNONOFRW.FRW.TTDeveloper.StrManip().FnXMLToDS(TestDb.Field(arrRet(1), "ActualApp")).Tables("ApprRec").Rows(0)
        Assert.Equal("3000", CStr(drAppr("OverDueAmt")))
    End Sub

    <Fact>
    Public Sub ApproveFirstDisbursement_FixesTheProductRateAndSchedulesAtIt()
        TestDb.RequireApproval("LM30")
        ' Interest parameters for LP1 with rate id IR1, plus an IR1 slab at 10.5 covering 0 to 120
        ' months and amounts up to 1000000, which takes in this 50000, one-year loan.
        TestDb.Execute("INSERT INTO INT_tPrdIntParam (PrdID, CyID, IntType, EffDt, Irid, Irsrc) VALUES ('LP1', '', 'DBT', '2026-01-01', 'IR1', 'P')")
        TestDb.Execute("INSERT INTO INT_tIntSlab (Irid, FrmMnths, ToMnths, FrmAmt, ToAmt, NetRoI) VALUES ('IR1', '0', '120', '0', '1000000', '10.5')")
        Dim strMore As String = "<DmdStarted>Y</DmdStarted><DmdStrtMnth>1</DmdStrtMnth><DmdStrtYr>2027</DmdStrtYr>"
        Assert.Equal("P006,P023", TestDb.MsgIds(New OM_HOOpeningEntry().FnSetToDB(LoanLedger.Request("NC", "MAKER", 0, "50000", "LS42", "", strMore), False)(1)))
        ' While the group is queued, it keeps one LON_tDmdDetl row with DmdStarted Y. Approval
        ' removes it.
        Assert.Equal(1, TestDb.Query("SELECT * FROM LON_tDmdDetl WHERE InsGrpID = 1 AND DmdStarted = 'Y'").Rows.Count)
        Dim arrRet() As String = New OM_HOOpeningEntry().FnSetToDB(LoanLedger.Request("A", "CHECKER", 1, "50000", "LS42", "", strMore), False)
        Assert.Equal("P003,P042", TestDb.MsgIds(arrRet(1)))
        ' Approval copies the slab's 10.5 into the account interest parameters of L100.
        Assert.Equal("10.5", CStr(TestDb.Query("SELECT NetRoI FROM INT_tAcctIntParam WHERE AcctID = 'L100'").Rows(0)(0)))
        Dim dtSchd As DataTable = TestDb.Query("SELECT PrinAmt, IntAmt, InstAmt, Irid FROM LON_tRepaySchd ORDER BY SchdID")
        ' At 10.5%, a month's interest on 50000 is 50000 × 10.5 / 1200 = 437.5, and the instalment
        ' falls to 4407.43. The next balance, 46030.07, earns 402.76.
        Assert.Equal({"3969.93", "437.5", "4407.43", "IR1"}, dtSchd.Rows(0).ItemArray.Select(Function(o) CStr(o)).ToArray())
        Assert.Equal({"4004.67", "402.76", "4407.43", "IR1"}, dtSchd.Rows(1).ItemArray.Select(Function(o) CStr(o)).ToArray())
        Assert.Equal(0, TestDb.Query("SELECT * FROM LON_tDmdDetl").Rows.Count)
    End Sub

    <Fact>
    Public Sub NewChallanEntry_OffersPrintWhileItsHeaderWaits()
        ' Before any save, the request's "x" comes back unchanged in DynTlBrChange. After a queued
        ' save, the challan screen answers P|Y.
        Assert.Equal("x", TestDb.Field(New OM_HOOpeningEntry().FnFetchFrmDB(Req("N", "MAKER", 1, "1", "LS85"))(1), "DynTlBrChange"))
        TestDb.RequireApproval("LM30")
        Save()
        Assert.Equal("P|Y", TestDb.Field(New OM_HOOpeningEntry().FnFetchFrmDB(Req("N", "MAKER", 1, "1", "LS85"))(1), "DynTlBrChange"))
    End Sub

    <Fact>
    Public Sub DeleteChallanEntry_RemovesTheGroupAndItsQueueEntry()
        TestDb.RequireApproval("LM30")
        ' The skipped first argument keeps user MAKER, and the group is saved under challan screen
        ' LS85.
        Save(, "LS85")
        Assert.Equal("P002", TestDb.MsgIds(New OM_HOOpeningEntry().FnDeleteFrmDB(Req("D", "MAKER", 1, "1", "LS85"))(1)))
        Assert.Equal(0, TestDb.Query("SELECT * FROM INT_tInstLdgr").Rows.Count + TestDb.Query("SELECT * FROM FRW_tUnAuth").Rows.Count)
    End Sub

    <Fact>
    Public Sub PrintChallan_PostsTheGroupAndGivesTheChallanAddress()
        TestDb.RequireApproval("LM30")
        ' Print (tag P) answers like a save. The reply's URL opens the CHP report for MAKER with
        ' the group in its ITEMDET parameter, and since approval is required the group stays U.
        Dim arrRet() As String = New OM_HOOpeningEntry().FnSetToDB(Req("P", "MAKER", 1, "50000", "LS85"), False)
        Assert.Equal("-1", arrRet(0))
        Assert.Equal("P020,P023", TestDb.MsgIds(arrRet(1)))
        Assert.StartsWith("Reports/CHP.aspx?User=MAKER&ITEMDET=", TestDb.Field(arrRet(1), "URL"))
        ' The ITEMDET parameter is URL-escaped, so it is unescaped before the group id is searched
        ' for.
        Assert.Contains("<InsGrpId>1</InsGrpId>", Uri.UnescapeDataString(TestDb.Field(arrRet(1), "URL")))
        Assert.Equal(1, TestDb.Query("SELECT * FROM INT_tInstLdgr WHERE InsGrpID = 1 AND Status = 'U'").Rows.Count)
    End Sub

    <Fact>
    Public Sub InitPageFromTheLoanMaster_TakesTheDisbursingOperationAndItsPendingGroup()
        ' Links product LP1 under parent menu LM1 to the disbursing operation OP1.
        TestDb.Execute("INSERT INTO LON_tPrdMnu (PrdID, ParentMnuID, DisbOprID) VALUES ('LP1', 'LM1', 'OP1')")
        ' The parent XML names product LP1 and account L100. InitPage is expected to show OP1's
        ' name "Loan posting" and open a new entry.
        Dim objScreen As New OM_HOOpeningEntry With {.ParentMnuId = "LM1", .ParentXML = "<D><LON_tInstEnt><PrdID>LP1</PrdID><AcctID>L100</AcctID></LON_tInstEnt></D>"}
        Dim arrRet() As String = objScreen.FnInitPage(Req("N", "MAKER", 0, "1", "LS42"))
        Assert.Equal("Loan posting", TestDb.Field(arrRet(1), "DOprID"))
        Assert.Equal("N", TestDb.Field(arrRet(1), "evOprtnTag"))
        TestDb.RequireApproval("LM30")
        Save()
        ' A fresh instance, created after the save, is expected to find pending group 1 and load
        ' it.
        objScreen = New OM_HOOpeningEntry With {.ParentMnuId = "LM1", .ParentXML = "<D><LON_tInstEnt><PrdID>LP1</PrdID><AcctID>L100</AcctID></LON_tInstEnt></D>"}
        Assert.Equal("1", TestDb.Field(objScreen.FnInitPage(Req("N", "MAKER", 0, "1", "LS42"))(1), "LON_tInstLdgrHdr/InsGrpID"))
    End Sub

    <Fact>
    Public Sub ListItem_GivesTheMenusOperations()
        Dim strRet As String = New OM_HOOpeningEntry().FnRtnListItem("BSOPR", Req("N", "MAKER"))
        ' BSOPR lists the menu's operations, and OP1 is the only one Seed links.
        Assert.Equal("OP1", TestDb.Field(strRet, "OprID"))
    End Sub

    <Fact>
    Public Sub AccountEvent_FillsTheCustomerAndAppropriation()
        Dim arrRet() As String = New OM_HOOpeningEntry().FnCallFrmUIEvent(Req("N", "MAKER"), "TXTAcctID", "Change")
        Assert.Equal("-1", arrRet(0))
        ' CusID C9 matches the seeded loan entry. The task table sends the focus back to
        ' TXTAcctID.
        Assert.Equal("C9", TestDb.Field(arrRet(1), "CusID"))
        Assert.Contains("ApprRec", TestDb.Field(arrRet(1), "ActualApp"))
        Assert.Equal("TXTAcctID", TestDb.Field(arrRet(1), "TBLOMTASK/FOCUSTOCTRL"))
    End Sub

    <Fact>
    Public Sub AccountEvent_UnknownAccountIsRefused()
        TestDb.Execute("DELETE FROM INT_tAcctMst")
        Dim arrRet() As String = New OM_HOOpeningEntry().FnCallFrmUIEvent(Req("N", "MAKER"), "TXTAcctID", "Change")
        Assert.Equal("0", arrRet(0))
        Assert.Equal("V002", TestDb.MsgIds(arrRet(1)))
        ' With no account master row, the event answers V002 and sets CLEARCTL to Y.
        Assert.Equal("Y", TestDb.Field(arrRet(1), "TBLOMTASK/CLEARCTL"))
    End Sub

    <Fact>
    Public Sub ChallanRepayAmountEvent_ReckonsTheAppropriationTheAccountEventGave()
        Dim strApp As String = TestDb.Field(New OM_HOOpeningEntry().FnCallFrmUIEvent(Req("N", "MAKER", 0, "5000", "LS85"), "TXTAcctID", "Change")(1), "ActualApp")
        ' The account event's appropriation is escaped and placed in the request's empty ActualApp
        ' element. The template always sends that element as <ActualApp></ActualApp>.
        Dim strReq As String = Req("N", "MAKER", 0, "5000", "LS85").Replace("<ActualApp></ActualApp>", "<ActualApp>" & Security.SecurityElement.Escape(strApp) & "</ActualApp>")
        Assert.Equal("-1", New OM_HOOpeningEntry().FnCallFrmUIEvent(strReq, "TTNRepayAmt", "Change")(0))
    End Sub

    <Fact>
    Public Sub RepayAmountEvent_FirstAppropriationIsReckoned()
        ' Here ActualApp is sent empty, and the event is expected to build the appropriation
        ' itself.
        Dim arrRet() As String = New OM_HOOpeningEntry().FnCallFrmUIEvent(Req("N", "MAKER", 0, "5000", "LS85"), "TTNRepayAmt", "Change")
        Assert.Equal("-1", arrRet(0))
        Assert.Contains("ApprRec", TestDb.Field(arrRet(1), "ActualApp"))
    End Sub

    <Fact>
    Public Sub RepayAmountEvent_NetsWhatTheAccountHadAfterOtherAccounts()
        TestDb.RequireApproval("LM30")
        Save()
        ' Appropriation rows for L200 (10) and L100 (3000). After the 50000 save, L100's pending
        ' amount is expected to be 47000, which is 50000 − 3000.
        Dim strApp As String = "<Apprptn><ApprRec AcctID=""L200"" PrdID=""LP1"" BrID=""001"" OptnTypeID=""0"" OptnAmt=""10"" />" &
            "<ApprRec AcctID=""L100"" PrdID=""LP1"" BrID=""001"" OptnTypeID=""0"" OptnAmt=""3000"" /></Apprptn>"
        Dim strReq As String = Req("N", "MAKER", 0, "5000", "LS85").Replace("<ActualApp></ActualApp>", "<ActualApp>" & Security.SecurityElement.Escape(strApp) & "</ActualApp>")
        Dim strRet As String = New OM_HOOpeningEntry().FnCallFrmUIEvent(strReq, "TTNRepayAmt", "Change")(1)
        Dim drAppr As DataRow = New WELNONOFRW.FRW.TTDeveloper.StrManip().FnXMLToDS(TestDb.Field(strRet, "ActualApp")).Tables("ApprRec").Select("AcctID = 'L100'")(0)
        Assert.Equal(47000.0, CDbl(drAppr("PendAmt")))
    End Sub

    <Fact>
    Public Sub Modify_GridEndingInAnAutoRowIsSaved()
        TestDb.RequireApproval("LM30")
        Save()
        ' Changes the grid row's Purpose from Manual to Auto. No other text in the request
        ' contains "Manual".
        Dim arrRet() As String = New OM_HOOpeningEntry().FnSetToDB(Req("MC", "MAKER", 1, "42000").Replace("Manual", "Auto"), False)
        Assert.Equal("P001", TestDb.MsgIds(arrRet(1)))
        Assert.Equal(42000.0, CDbl(TestDb.Query("SELECT TxnAmt FROM INT_tInstLdgrDtl WHERE InsGrpID = 1").Rows(0)(0)))
    End Sub

    <Fact>
    Public Sub DraftConfirmedWithoutRows_IsRefusedAndKeepsTheDraft()
        TestDb.RequireApproval("LM30")
        Call New OM_HOOpeningEntry().FnSetToDB(Req("NF", "MAKER"), False)
        Dim strDraft As String = CStr(TestDb.Query("SELECT DRAFTID FROM FRW_tDraft").Rows(0)(0))
        Dim strReq As String = Req("GC", "MAKER", 0, "50000", "LS30", strDraft)
        ' Cuts the request just after "<BOXML>" (7 characters) and again at "</BOXML>", putting an
        ' escaped empty NewDataSet in between, so the draft is confirmed with no grid rows.
        strReq = strReq.Substring(0, strReq.IndexOf("<BOXML>") + 7) & "&lt;NewDataSet /&gt;" & strReq.Substring(strReq.IndexOf("</BOXML>"))
        Dim arrRet() As String = New OM_HOOpeningEntry().FnSetToDB(strReq, False)
        Assert.Equal("0", arrRet(0))
        ' The confirm is refused with V001, and the draft row remains.
        Assert.Equal("V001", TestDb.MsgIds(arrRet(1)))
        Assert.Equal(1, TestDb.Query("SELECT * FROM FRW_tDraft").Rows.Count)
    End Sub

    <Fact>
    Public Sub TaskGroup_AppendsARowWhenAsked()
        Dim ds As DataSet = New WELNONOFRW.FRW.TTDeveloper.StrManip().FnXMLToDS(Req("N", "MAKER"))
        ' The skipped optionals keep their defaults, and the final True asks for a new row. One
        ' row is therefore added to the single TBLOMTASK row that the template carries.
        Call New OM_HOOpeningEntry().FnTaskGroup(ds, "TTNRepayAmt", "N"c, "N"c, , "Y"c, , "", True)
        Assert.Equal(2, ds.Tables("TBLOMTASK").Rows.Count)
        Assert.Equal("Y", CStr(ds.Tables("TBLOMTASK").Rows(1)("ROWHIDE")))
        Assert.Equal("", CStr(ds.Tables("TBLOMTASK").Rows(1)("READONLY")))
    End Sub

    <Fact>
    Public Sub GetFldValues_GivesNullForABlankField()
        Dim ds As DataSet = New WELNONOFRW.FRW.TTDeveloper.StrManip().FnXMLToDS(Req("N", "MAKER"))
        Dim objScreen As New OM_HOOpeningEntry
        Assert.Equal("L100", objScreen.FnGetFldValues(ds, "LON_tInstLdgrHdr", "AcctID"))
        ' TBLCONTROL's CusID holds a single space in the template and comes back as the text
        ' "Null", while a filled field such as AcctID comes back as its value.
        Assert.Equal("Null", objScreen.FnGetFldValues(ds, "TBLCONTROL", "CusID"))
    End Sub

End Class

''' <summary>A loan operation, product and account, and the loan ledger screens' requests on them.</summary>
Public Module LoanLedger

    ''' <summary>Operation OP1 of the given type on product LP1 (amount head Principal) for menu LM30 at branch 001; loan account L100.</summary>
    Public Sub Seed(ByVal strOprtnType As String)
        ' OP1's name and ShowApprop 'Y' reappear in the InitPage and new-entry assertions. Every
        ' test here passes "Disbursement" as the type.
        TestDb.Execute("INSERT INTO SAM_tOprtn (OprID, OprtnName, PrdID, ShowApprop, OprtnType) VALUES ('OP1', 'Loan posting', 'LP1', 'Y', @Type)", "@Type", strOprtnType)
        ' The V031 test deletes this link.
        TestDb.Execute("INSERT INTO SAM_tMnuOprtn (MnuID, BrID, OprID) VALUES ('LM30', '001', 'OP1')")
        ' GLHeadName 'Principal' is the name the ledger-detail assertions select by.
        TestDb.Execute("INSERT INTO SAM_tOprsOptions (OprID, OptType, SlNo, GLHeadID, GLHeadName) VALUES ('OP1', 'F', 1, 'GL1', 'Principal')")
        ' The account event needs this row; deleting it makes the event answer V002.
        TestDb.Execute("INSERT INTO INT_tAcctMst (BrID, PrdID, AcctID, AcctName, AcctStatus) VALUES ('001', 'LP1', 'L100', 'R. Menon', 'Open')")
        ' LnAmt starts at 0, with EFIFR, one year at ROI 12 from 2026-12-14. The schedule figures
        ' in the tests follow from these terms, and saves without approval are expected to fill in
        ' LnAmt.
        TestDb.Execute("INSERT INTO LON_tInstEnt (BrID, PrdID, AcctID, CusID, LnAmt, RepayMethod, TenureYears, ROI, EffectDt) VALUES ('001', 'LP1', 'L100', 'C9', 0, 'EFIFR', 1, 12, '2026-12-14')")
    End Sub

    ''' <summary>A request of the loan ledger screens for group intGrp, its grid one posting of strAmt to L100.</summary>
    Public Function Request(ByVal strTag As String, ByVal strUser As String, ByVal intGrp As Integer, ByVal strAmt As String, ByVal strScr As String, Optional ByVal strPK As String = "",
                            Optional ByVal strGridMore As String = "") As String
        ' strGridMore lands inside ITEMDET, so extra fields such as DmdStarted join the same grid
        ' row. Purpose is Manual, and the value date is 2026-12-14.
        Dim strGrid As String = "<NewDataSet><ITEMDET><HeadName>Principal</HeadName><BrID>001</BrID><PrdID>LP1</PrdID><AcctID>L100</AcctID><Principal>" & strAmt & "</Principal>" &
            "<TxnAmount>" & strAmt & "</TxnAmount><TxnBranch>001</TxnBranch><TxnProduct>LP1</TxnProduct><TxnACNo>L100</TxnACNo><Option>CSH</Option><AOprtnID>0</AOprtnID><PKID>0</PKID><TokenNo>0</TokenNo>" &
            "<ValueDt>2026-12-14</ValueDt><Purpose>Manual</Purpose><GrdRecStatus>I</GrdRecStatus><InsGrpSlNo>1</InsGrpSlNo><OprID>OP1</OprID><CyID>INR</CyID>" & strGridMore & "</ITEMDET></NewDataSet>"
        ' Builds the header, control, task and loan-entry tables. "x" fills fields the request
        ' leaves unset, BOXML holds the grid escaped as text, and intGrp fills both InsGrpID and
        ' InsHdrLdgrNo.
        Dim strTables As String = "<LON_tInstLdgrHdr><OprID>OP1</OprID><DOprID>x</DOprID><BrID>001</BrID><DBrID>x</DBrID><PrdID>LP1</PrdID><AcctID>L100</AcctID><DAcctID>x</DAcctID>" &
            "<CyID>INR</CyID><InsGrpID>" & intGrp & "</InsGrpID><ValueDt>2026-12-14</ValueDt><BusnDt>2026-12-14</BusnDt><InsHdrLdgrNo>" & intGrp & "</InsHdrLdgrNo></LON_tInstLdgrHdr>" &
            "<TBLCONTROL><TxnSrc>x</TxnSrc><BOXML>" & Security.SecurityElement.Escape(strGrid) & "</BOXML><PendingApp>x</PendingApp><ActualApp></ActualApp><CHKForIDH>N</CHKForIDH><HdrCnt>0</HdrCnt>" &
            "<GetGridRowsCnt>0</GetGridRowsCnt><AppropReq>x</AppropReq><AcctStsID>x</AcctStsID><CusID> </CusID><TskGrpPurp>x</TskGrpPurp><IsRepayDt>x</IsRepayDt><RepayAmt>" & strAmt & "</RepayAmt><OprBrID>001</OprBrID></TBLCONTROL>" &
            "<TBLCONTROLDEF><HDU_PK_ID>" & strPK & "</HDU_PK_ID><DynTlBrChange>x</DynTlBrChange><URL>x</URL></TBLCONTROLDEF>" &
            "<TBLOMTASK><CTLID>x</CTLID><ENABLE>x</ENABLE><VISIBLE>x</VISIBLE><READONLY>x</READONLY><ROWHIDE>x</ROWHIDE><CLEARCTL>x</CLEARCTL><FOCUSTOCTRL>x</FOCUSTOCTRL></TBLOMTASK>" &
            "<LON_tInstEnt><LnAmt>0</LnAmt><ExpiryDt>x</ExpiryDt><DmdStarted>Y</DmdStarted><DmdStrtMnth>1</DmdStrtMnth><DmdStrtYr>2027</DmdStrtYr></LON_tInstEnt>"
        ' Passes the tables to TestDb.Request for menu LM30 and screen strScr.
        Return TestDb.Request(strTag, strUser, strTables, "LM30", strScr)
    End Function

End Module
