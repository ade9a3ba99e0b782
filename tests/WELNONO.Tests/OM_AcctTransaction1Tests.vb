Imports WELNONO.INTACCTS.OM

''' <summary>
''' Runs the shared account-transaction cases from AcctTransactionScreenTests against
''' OM_AcctTransaction1. It adds share purchase and sale cases, which move the request onto the PSH
''' screen and check the rows in INV_tShareEntry.
''' </summary>
Public Class OM_AcctTransaction1Tests
    Inherits AcctTransactionScreenTests

    ''' <summary>
    ''' Each call builds a new screen object, so consecutive FnSetToDB calls in one test never share
    ''' an instance.
    ''' </summary>
    Protected Overrides Function Screen() As Object
        Return New OM_AcctTransaction1()
    End Function

    ''' <summary>
    ''' Req appends these elements to the end of TBLCONTROL. The share tests expect the Quantity of
    ''' 40 as the stored unit count, and the sale tests widen it by replacing the text
    ''' "&lt;Quantity&gt;40&lt;".
    ''' </summary>
    Protected Overrides ReadOnly Property ControlExtra As String
        Get
            ' Elements such as DividendAmount and VoucherNo are present but empty, so the screen
            ' finds those fields in the control table with no value.
            Return "<Buyid>7</Buyid><BuyDate>2026-12-14</BuyDate><Quantity>40</Quantity><DividendAmount /><NAVPrice>12.5</NAVPrice><Brokerageamt>10</Brokerageamt>" &
                "<NetRate>12.75</NetRate><STT>1</STT><TotalValue>510</TotalValue><BrokerCode>BK1</BrokerCode><IncomeCode /><FundType>EQ</FundType><LockInType /><InvestmentType>Shares</InvestmentType>" &
                "<VoucherDate /><VoucherNo /><BankAccount>SB1</BankAccount>"
        End Get
    End Property

    ''' <summary>
    ''' Deleting with the confirmation argument False still answers P002, but the group saved by
    ''' SaveNew keeps its single ledger row. The call with True in Delete_RemovesThePendingGroup is
    ''' the one that empties the tables.
    ''' </summary>
    <Fact>
    Public Sub Delete_WithoutConfirmationOnlyAsks()
        SaveNew()
        ' The second argument is the confirmation flag; here it is False.
        Dim arrRet() As String = Screen().FnDeleteFrmDB(Req("D", "MAKER", 1), False)
        Assert.Contains("P002", TestDb.MsgIds(arrRet(1)))
        Assert.Equal(1, TestDb.Query("SELECT * FROM INT_tInstLdgr").Rows.Count)
    End Sub

    ''' <summary>
    ''' On the PSH menu with approval required, the save writes a purchase entry 'B' of 40 units
    ''' with status 'U'. Approving group 1 as CHECKER turns that entry to 'A'.
    ''' </summary>
    <Fact>
    Public Sub SharePurchase_IsKeptWithTheGroupAndApprovedWithIt()
        ' PSH needs its own approval switch and its own SAM_tMnuOprtn row, because the request's
        ' menu is rewritten away from the constructor's menu. Without the row, OP1 would not be
        ' set up for PSH, as in NewEntry_OperationNotSetUpForTheMenuIsRefused.
        TestDb.RequireApproval("PSH")
        TestDb.Execute("INSERT INTO SAM_tMnuOprtn (MnuID, BrID, OprID) VALUES ('PSH', '001', 'OP1')")
        ' The Replace matches only element values that are exactly the menu id. That changes ScrID
        ' and every other element holding only that id, including the evMnuId that SaleReq later
        ' matches.
        Dim arrRet() As String = Screen().FnSetToDB(Req("NC").Replace(">" & Menu & "<", ">PSH<"), False)
        Assert.Equal("-1", arrRet(0))
        Dim drEntry As DataRow = TestDb.Query("SELECT * FROM INV_tShareEntry").Rows(0)
        Assert.Equal("B", CStr(drEntry("EntryType")))
        Assert.Equal(40.0, CDbl(drEntry("Units")))
        Assert.Equal("U", CStr(drEntry("Status")))
        ' Group 1 is the group number the first save of a fresh database received.
        Call Screen().FnSetToDB(Req("A", "CHECKER", 1).Replace(">" & Menu & "<", ">PSH<"), False)
        Assert.Equal("A", CStr(TestDb.Query("SELECT Status FROM INV_tShareEntry").Rows(0)(0)))
    End Sub

    ''' <summary>
    ''' Approval is tried twice and each attempt answers "0" with the single queue entry still 'U'.
    ''' The first attempt has no share entry; the second has ledger rows already marked 'R', and it
    ''' answers V017.
    ''' </summary>
    <Fact>
    Public Sub ShareApproval_WhoseShareEntryOrPostingFailsIsRefusedAndStaysQueued()
        TestDb.RequireApproval("PSH")
        TestDb.Execute("INSERT INTO SAM_tMnuOprtn (MnuID, BrID, OprID) VALUES ('PSH', '001', 'OP1')")
        Call Screen().FnSetToDB(Req("NC").Replace(">" & Menu & "<", ">PSH<"), False)
        ' Deleting the share entry leaves the approval without the entry the save created.
        TestDb.Execute("DELETE FROM INV_tShareEntry")
        Dim arrRet() As String = Screen().FnSetToDB(Req("A", "CHECKER", 1).Replace(">" & Menu & "<", ">PSH<"), False)
        Assert.Equal("0", arrRet(0))
        ' "U" means the group's only ledger row was left unapproved by the refused approval.
        Assert.Equal("U", Status(1))
        Assert.Equal(1, TestDb.Query("SELECT * FROM FRW_tUnAuth WHERE STATUS = 'U'").Rows.Count)
        ' Marking the ledger rows 'R' sets up the second refusal, with the share entry still
        ' missing.
        TestDb.Execute("UPDATE INT_tInstLdgr SET Status = 'R'")
        arrRet = Screen().FnSetToDB(Req("A", "CHECKER", 1).Replace(">" & Menu & "<", ">PSH<"), False)
        Assert.Equal("0", arrRet(0))
        Assert.Equal("V017", TestDb.MsgIds(arrRet(1)))
        Assert.Equal(1, TestDb.Query("SELECT * FROM FRW_tUnAuth WHERE STATUS = 'U'").Rows.Count)
    End Sub

    ''' <summary>
    ''' The holding is 120 approved units. A sale of 500 is refused with V002, a sale of 40 is
    ''' accepted, and approving it leaves 120 − 40 = 80.
    ''' </summary>
    <Fact>
    Public Sub ShareSale_AboveTheHoldingIsRefusedAndAnApprovedOneLowersIt()
        SaleSetUp()
        ' The purchase sits in group 9, so it stays apart from group 1, the group the accepted
        ' sale is approved under.
        TestDb.Execute("INSERT INTO INV_tShareEntry (EntryType, AcctID, InsGrpID, BusnDt, Units, Status) VALUES ('B', 'A1', 9, '2026-12-01', 120, 'A')")
        Dim arrRet() As String = Screen().FnSetToDB(SaleReq("NC", "MAKER", 0).Replace("<Quantity>40<", "<Quantity>500<"), False)
        Assert.Equal("0", arrRet(0))
        Assert.Equal("V002", TestDb.MsgIds(arrRet(1)))
        ' The same sale at the default 40 units fits inside the 120 held and is accepted with
        ' "-1".
        Assert.Equal("-1", CStr(Screen().FnSetToDB(SaleReq("NC", "MAKER", 0), False)(0)))
        Call Screen().FnSetToDB(SaleReq("A", "CHECKER", 1), False)
        ' The sum counts 'B' units as positive and every other entry type as negative, over
        ' approved rows only: 120 − 40 = 80.
        Assert.Equal(80.0, CDbl(TestDb.Query("SELECT SUM(CASE EntryType WHEN 'B' THEN Units ELSE -Units END) FROM INV_tShareEntry WHERE Status = 'A'").Rows(0)(0)))
    End Sub

    ''' <summary>
    ''' A holding that counted the pending purchase would be 220 and would allow a sale of 200.
    ''' Counting only the approved 120 refuses it, and no 'S' entry is written.
    ''' </summary>
    <Fact>
    Public Sub ShareSale_PendingPurchaseIsNoPartOfTheHolding()
        SaleSetUp()
        ' This inserts 120 approved units in group 8 and 100 pending units in group 9. The sale of
        ' 200 lies between 120 and 220, so the outcome shows which rows are counted.
        TestDb.Execute("INSERT INTO INV_tShareEntry (EntryType, AcctID, InsGrpID, BusnDt, Units, Status) VALUES ('B', 'A1', 8, '2026-12-01', 120, 'A'), ('B', 'A1', 9, '2026-12-01', 100, 'U')")
        Dim arrRet() As String = Screen().FnSetToDB(SaleReq("NC", "MAKER", 0).Replace("<Quantity>40<", "<Quantity>200<"), False)
        Assert.Equal("V002", TestDb.MsgIds(arrRet(1)))
        Assert.Equal(0, TestDb.Query("SELECT * FROM INV_tShareEntry WHERE EntryType = 'S'").Rows.Count)
    End Sub

    ''' <summary>The sale menu SHCLO, waiting for approval, with the operation OP1.</summary>
    Private Sub SaleSetUp()
        TestDb.RequireApproval("SHCLO")
        TestDb.Execute("INSERT INTO SAM_tMnuOprtn (MnuID, BrID, OprID) VALUES ('SHCLO', '001', 'OP1')")
    End Sub

    ''' <summary>A request of the sale menu SHCLO on the share screen PSH.</summary>
    Private Function SaleReq(ByVal strTag As String, ByVal strUser As String, ByVal intGrp As Integer) As String
        ' Order matters here. The first Replace turns every element whose whole value is the menu
        ' id into PSH, and the second then sets only evMnuId to SHCLO. With the order reversed,
        ' the second Replace would find no "<evMnuId>PSH<" to change.
        Return Req(strTag, strUser, intGrp).Replace(">" & Menu & "<", ">PSH<").Replace("<evMnuId>PSH<", "<evMnuId>SHCLO<")
    End Function

End Class
