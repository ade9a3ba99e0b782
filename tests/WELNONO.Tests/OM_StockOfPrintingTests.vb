Imports Screen = WELNONO.INTACCTS.OM.OM_StockOfPrinting

''' <summary>
''' Tests call the stock of printing screen directly, each first resetting the database with
''' TestDb.Fresh; stock rows are looked up by code and branch, with pending approvals in
''' FRW_tUnAuth.
''' </summary>
Public Class OM_StockOfPrintingTests

    ''' <summary>
    ''' Builds request tables for one stock entry with IsParent false, branch 001, rate 2.50 and a
    ''' default of 500 items; strPK fills HDU_PK_ID for loading a pending entry.
    ''' </summary>
    Private Shared Function Stock(ByVal strCode As String, Optional ByVal strItems As String = "500", Optional ByVal strPK As String = "") As String
        Return "<INT_tStockOfPrinting><Code>" & strCode & "</Code><IsParent>false</IsParent></INT_tStockOfPrinting><TBLCONTROL><Code>" & strCode & "</Code><BrID>001</BrID>" &
            "<PurchaseRate>2.50</PurchaseRate><NoOfItem>" & strItems & "</NoOfItem><StockDate>2026-12-10</StockDate><OptionType>Bound</OptionType><OprBrID /></TBLCONTROL>" &
            "<TBLCONTROLDEF><HDU_PK_ID>" & strPK & "</HDU_PK_ID></TBLCONTROLDEF>"
    End Function

    Private Shared Function Save(ByVal strTag As String, ByVal strUser As String, ByVal strTables As String) As String()
        Return New Screen().FnSetToDB(TestDb.Request(strTag, strUser, strTables), "")
    End Function

    Private Shared Function Fetch(ByVal strTag As String, ByVal strTables As String) As String()
        Return New Screen().FnFetchFrmDB(TestDb.Request(strTag, "U1", strTables))
    End Function

    <Fact>
    Public Sub InitPageStampsTheBranch()
        TestDb.Fresh()
        ' The request branch 006 replaces the entry's BrID 001 in the answer.
        Assert.Equal("006", TestDb.Field(New Screen().FnInitPage(TestDb.Request("", "U1", Stock("C1"), strBr:="006"))(1), "TBLCONTROL/BrID"))
    End Sub

    <Fact>
    Public Sub NewStockIsSavedAndQueued()
        TestDb.Fresh()
        Dim arrRet() As String = Save("NC", "U1", Stock("C1"))
        Assert.Equal("-1", arrRet(0))
        Assert.Equal("P006", TestDb.MsgIds(arrRet(1)))
        ' The new stock is stored with Approve N beside its item count and rate.
        Assert.Equal("500|2.50|N", String.Join("|", TestDb.Query("SELECT NoOfItem, PurchaseRate, Approve FROM INT_tStockOfPrinting WHERE Code = 'C1' AND BrID = '001'").Rows(0).ItemArray))
        Assert.Equal(1, TestDb.Query("SELECT * FROM FRW_tUnAuth WHERE SCRMNVAL = 'C1'").Rows.Count)
    End Sub

    <Fact>
    Public Sub StockOfACodeAlreadyStockedIsNotSaved()
        TestDb.Fresh()
        Save("NC", "U1", Stock("C1"))
        ' A second entry for C1 with 9 items is refused.
        Assert.Equal("0", Save("NC", "U1", Stock("C1", "9"))(0))
        ' The first entry's 500 items are kept.
        Assert.Equal("500", CStr(TestDb.Query("SELECT NoOfItem FROM INT_tStockOfPrinting").Rows(0)(0)))
    End Sub

    <Fact>
    Public Sub ModifyWithoutApprovalChangesTheStock()
        TestDb.Fresh()
        Save("NC", "U1", Stock("C1"))
        ' Without approval required, the modify changes the count at once.
        Assert.Equal("P001", TestDb.MsgIds(Save("MC", "U1", Stock("C1", "750"))(1)))
        Assert.Equal("750", CStr(TestDb.Query("SELECT NoOfItem FROM INT_tStockOfPrinting").Rows(0)(0)))
    End Sub

    <Fact>
    Public Sub ModifyUnderApprovalOfAnApprovedStockChangesItAndQueuesIt()
        TestDb.Fresh()
        TestDb.RequireApproval("M1")
        Save("NC", "U1", Stock("C1"))
        Save("A", "U2", Stock("C1"))
        Assert.Equal("P001", TestDb.MsgIds(Save("MC", "U1", Stock("C1", "750"))(1)))
        Assert.Equal("750", CStr(TestDb.Query("SELECT NoOfItem FROM INT_tStockOfPrinting").Rows(0)(0)))
        ' With approval on for M1 and the stock already approved, the modify also queues an entry
        ' holding 750.
        Assert.Contains("750", CStr(TestDb.Query("SELECT SCRXML FROM FRW_tUnAuth WHERE STATUS = 'U'").Rows(0)(0)))
    End Sub

    <Fact>
    Public Sub ApproveMarksTheStockApproved()
        TestDb.Fresh()
        Save("NC", "U1", Stock("C1"))
        Dim arrRet() As String = Save("A", "U2", Stock("C1"))
        Assert.Equal("-1", arrRet(0))
        Assert.Equal("P003", TestDb.MsgIds(arrRet(1)))
        ' Approval by a second user sets Approve to Y and empties the queue.
        Assert.Equal("Y", CStr(TestDb.Query("SELECT Approve FROM INT_tStockOfPrinting").Rows(0)(0)))
        Assert.Equal(0, TestDb.Query("SELECT * FROM FRW_tUnAuth").Rows.Count)
    End Sub

    <Fact>
    Public Sub ApproveByTheMakerLeavesTheStockPending()
        TestDb.Fresh()
        Save("NC", "U1", Stock("C1"))
        Assert.Equal("P014", TestDb.MsgIds(Save("A", "U1", Stock("C1"))(1)))
        ' Maker approval leaves Approve at N and the entry still pending.
        Assert.Equal("N", CStr(TestDb.Query("SELECT Approve FROM INT_tStockOfPrinting").Rows(0)(0)))
        Assert.Equal(1, TestDb.Query("SELECT * FROM FRW_tUnAuth WHERE STATUS = 'U'").Rows.Count)
    End Sub

    <Fact>
    Public Sub ApproveOfUnknownStockIsAnError()
        TestDb.Fresh()
        ' Approving code C404, never saved, gives P007.
        Assert.Equal("P007", TestDb.MsgIds(Save("A", "U2", Stock("C404"))(1)))
    End Sub

    <Fact>
    Public Sub RejectClearsThePendingEntry()
        TestDb.Fresh()
        Save("NC", "U1", Stock("C1"))
        Assert.Equal("P004", TestDb.MsgIds(Save("R", "U2", Stock("C1"))(1)))
        Assert.Equal(0, TestDb.Query("SELECT * FROM FRW_tUnAuth").Rows.Count)
    End Sub

    <Fact>
    Public Sub RejectWithNothingPendingAnswersStatus0()
        TestDb.Fresh()
        ' Rejecting stock that was never saved fails with status 0.
        Assert.Equal("0", Save("R", "U2", Stock("C404"))(0))
    End Sub

    <Fact>
    Public Sub FetchForModifyGivesTheBranchsStock()
        TestDb.Fresh()
        Save("NC", "U1", Stock("C1", "42"))
        ' The request's empty item count is filled from the stored 42.
        Dim arrRet() As String = Fetch("M", Stock("C1", ""))
        Assert.Equal("-1", arrRet(0))
        Assert.Equal("42", TestDb.Field(arrRet(1), "TBLCONTROL/NoOfItem"))
    End Sub

    <Fact>
    Public Sub NewAnswersTheScreen()
        TestDb.Fresh()
        ' A new-entry fetch on an empty database still succeeds.
        Assert.Equal("-1", Fetch("N", Stock(""))(0))
    End Sub

    <Fact>
    Public Sub PendingEntryIsLoaded()
        TestDb.Fresh()
        Save("NC", "U1", Stock("C1", "77"))
        ' The queue's UNAUTHID goes in as HDU_PK_ID and the pending count 77 comes back.
        Assert.Equal("77", TestDb.Field(Fetch("U", Stock("C1", "", CStr(TestDb.Query("SELECT UNAUTHID FROM FRW_tUnAuth").Rows(0)(0))))(1), "TBLCONTROL/NoOfItem"))
    End Sub

    <Fact>
    Public Sub ListOfCodes()
        TestDb.Fresh()
        TestDb.Execute("INSERT INTO GEN_tListItem (Purpose, ListSQL) VALUES ('StationeryCode', 'SELECT Code, ItemName FROM INT_tStatMstCreation')")
        ' The code list reads the creation screen's table, so a row is inserted there directly.
        TestDb.Execute("INSERT INTO INT_tStatMstCreation (Code, ItemName) VALUES ('C1', 'Ledger')")
        Assert.Equal("Ledger", TestDb.Field(New Screen().FnRtnListItem("StationeryCode", TestDb.Request("", "U1", Stock(""))), "ItemName"))
    End Sub

    <Fact>
    Public Sub UIEventSetsTheTaskForAChild()
        TestDb.Fresh()
        ' IsParent false gives TopLevelEn, where the creation screen's parent item gives TopLevel
        ' D.
        Assert.Equal("TopLevelEn", TestDb.Field(New Screen().FnCallFrmUIEvent(TestDb.Request("", "U1", Stock("C1")), "CHKIsParent", "onclick")(1), "evTASKNAME"))
    End Sub

    <Fact>
    Public Sub GeneratedNumbersAreTaken()
        TestDb.Fresh()
        Dim objScr As New Screen()
        objScr.FuncGenAcctID("GEN", "STOCK")
        ' The first call takes 1, so the second answers 2.
        Assert.Equal("2", objScr.FuncGenAcctID("GEN", "STOCK"))
    End Sub

End Class
