Imports WELNONO.INTACCTS.OM

Public Class OM_GOIAccuredInterestTests
    Inherits AcctTransactionScreenTests

    Protected Overrides Function Screen() As Object
        Return New OM_GOIAccuredInterest()
    End Function

    Protected Overrides ReadOnly Property Menu As String
        Get
            Return "GOIACC"
        End Get
    End Property

    <Fact>
    Public Sub AccountEvent_ShowsTheInterestAccrued()
        TestDb.Execute("INSERT INTO INV_tBondHolding (AcctID, NoOfUnits, FaceValue, IntRate, LastIntDt) VALUES ('A1', 10, 1000, 7.3, date('now', '-100 days'))")
        Dim arrRet() As String = Screen().FnCallFrmUIEvent(Req("N"), "TXTAcctID", "LostFocus", False)
        Assert.Equal("-1", arrRet(0))
        Assert.Equal("200", TestDb.Field(arrRet(1), "SoldUnt"))
    End Sub

End Class
