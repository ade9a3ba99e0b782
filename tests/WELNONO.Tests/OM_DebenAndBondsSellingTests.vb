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
        TestDb.Execute("INSERT INTO INV_tBondHolding (AcctID, NoOfUnits, FaceValue, UnitsSold, UnitVal) VALUES ('A1', 100, 1000, 20, 990), ('A9', 5, 1000, 0, 0)")
    End Sub

    <Fact>
    Public Sub Sale_KeepsTheUnitsPendingUntilApproval()
        TestDb.RequireApproval(Menu)
        Dim arrRet() As String = Screen().FnSetToDB(Req("NC", intSold:=30), False)
        Assert.Equal("-1", arrRet(0))
        Assert.Equal(30.0, CDbl(Holding()("PendUnits")))
        Call Screen().FnSetToDB(Req("A", "CHECKER", 1), False)
        Assert.Equal(50.0, CDbl(Holding()("UnitsSold")))
        Assert.Equal(0.0, CDbl(Holding()("PendUnits")))
    End Sub

    <Fact>
    Public Sub Sale_OfMoreUnitsThanAreFreeIsStopped()
        Dim arrRet() As String = Screen().FnSetToDB(Req("NC", intSold:=81), False)
        Assert.Equal("V002", TestDb.MsgIds(arrRet(1)))
        Assert.Equal(0, TestDb.Query("SELECT * FROM INT_tInstLdgr").Rows.Count)
        Assert.Equal(0.0, CDbl(Holding()("PendUnits")))
    End Sub

    <Fact>
    Public Sub AccountEvent_ShowsTheUnitsFreeToSell()
        Dim arrRet() As String = Screen().FnCallFrmUIEvent(Req("N"), "TXTAcctID", "LostFocus", False)
        Assert.Equal("80", TestDb.Field(arrRet(1), "RemainUts"))
        Assert.Equal("1000", TestDb.Field(arrRet(1), "FaceVal"))
    End Sub

End Class
