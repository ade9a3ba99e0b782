Imports WELNONO.INTACCTS.OM

Public Class OM_DebenAndBondsSellingTests
    Inherits AcctTransactionScreenTests

    Protected Overrides Function Screen() As Object
        Return New OM_DebenAndBondsSelling()
    End Function

    Protected Overrides ReadOnly Property Menu As String
        Get
            Return "DEBON"
        End Get
    End Property

    Private Shared Function Holding() As DataRow
        Return TestDb.Query("SELECT * FROM INV_tBondHolding WHERE AcctID = 'A1'").Rows(0)
    End Function

    Public Sub New()
        ' Holding A1 has 100 units with 20 already sold, so 80 are free, which is the figure
        ' AccountEvent expects. Holding A9 is a second row that the A1 lookups must not pick up.
        TestDb.Execute("INSERT INTO INV_tBondHolding (AcctID, NoOfUnits, FaceValue, UnitsSold, UnitVal) VALUES ('A1', 100, 1000, 20, 990), ('A9', 5, 1000, 0, 0)")
    End Sub

    ''' <summary>
    ''' The units A1 can still sell, read from RemainUts in the reply to TXTAcctID LostFocus.
    ''' </summary>
    Private Function Free() As String
        Return TestDb.Field(Screen().FnCallFrmUIEvent(Req("N"), "TXTAcctID", "LostFocus", False)(1), "RemainUts")
    End Function

    <Fact>
    Public Sub Sale_KeepsEachGroupsUnitsPendingUntilTheCheckerApprovesIt()
        TestDb.RequireApproval(Menu)
        ' Three pending sales of 30, 20 and 5 units are made. Then the maker's approval of the
        ' first is refused, the first is modified to 10, the second is rejected and the third
        ' deleted. Free becomes 70 (100-20-10): the still pending 10 are held back, while rejected
        ' and deleted units are released. Approving the first sale makes UnitsSold 30 and leaves
        ' free at 70.
        For Each intSold As Integer In {30, 20, 5}
            Screen().FnSetToDB(Req("NC", intSold:=intSold), False)
        Next
        Assert.Equal("P014", TestDb.MsgIds(Screen().FnSetToDB(Req("A", "MAKER", 1), False)(1)))
        Screen().FnSetToDB(Req("MC", "MAKER", 1, intSold:=10), False)
        Screen().FnSetToDB(Req("VR", "CHECKER", 2), False)
        Screen().FnDeleteFrmDB(Req("D", "MAKER", 3), True)
        Assert.Equal("70", Free())
        Screen().FnSetToDB(Req("A", "CHECKER", 1), False)
        Assert.Equal(30.0, CDbl(Holding()("UnitsSold")))
        Assert.Equal("70", Free())
    End Sub

    <Fact>
    Public Sub Sale_OfMoreUnitsThanAreFreeIsRefused()
        ' 81 is one more than the 80 free, so the save returns status "0" with V002, echoes
        ' SoldUnt 81 and writes no ledger row.
        Dim arrRet() As String = Screen().FnSetToDB(Req("NC", intSold:=81), False)
        Assert.Equal("0", arrRet(0))
        Assert.Equal("V002", TestDb.MsgIds(arrRet(1)))
        Assert.Equal("81", TestDb.Field(arrRet(1), "SoldUnt"))
        Assert.Equal(0, TestDb.Query("SELECT * FROM INT_tInstLdgr").Rows.Count)
    End Sub

    <Fact>
    Public Sub AccountEvent_ShowsTheUnitsFreeToSell()
        Dim arrRet() As String = Screen().FnCallFrmUIEvent(Req("N"), "TXTAcctID", "LostFocus", False)
        Assert.Equal("80", TestDb.Field(arrRet(1), "RemainUts"))
        Assert.Equal("1000", TestDb.Field(arrRet(1), "FaceVal"))
    End Sub

    <Fact>
    Public Sub NewEntry_OperationWithoutAProductLeavesTheProductEmpty()
        ' OP2 is registered for the menu at branch 001 with no product, so a new entry under it
        ' gets an empty PrdID.
        TestDb.Execute("INSERT INTO SAM_tMnuOprtn (MnuID, BrID, OprID) VALUES (@M, '001', 'OP2')", "@M", Menu)
        Dim arrRet() As String = Screen().FnFetchFrmDB(Req("N", strOpr:="OP2"), False)
        Assert.Equal("-1", arrRet(0))
        Assert.Equal("", TestDb.Field(arrRet(1), "PrdID"))
    End Sub

    <Fact>
    Public Sub VerifyApprove_ApprovesTheGroup()
        ' SaveNew comes from the inherited tests; the checker's VA then brings the first group to
        ' status A.
        TestDb.RequireApproval(Menu)
        SaveNew()
        Dim arrRet() As String = Screen().FnSetToDB(Req("VA", "CHECKER", 1), False)
        Assert.Equal("-1", arrRet(0))
        Assert.Equal("A", Status(1))
    End Sub

End Class
