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
    Public Sub AccountEvent_ShowsTheInterestAccruedToTheBusinessDate()
        TestDb.Execute("INSERT INTO INV_tBondHolding (AcctID, NoOfUnits, FaceValue, IntRate, LastIntDt) VALUES ('A1', 80, 1000, 7.1, '2026-10-01')")
        Dim arrRet() As String = Screen().FnCallFrmUIEvent(Req("N").Replace("<evBusnsDt>2026-12-14<", "<evBusnsDt>2027-03-08<"), "TXTAcctID", "LostFocus", False)
        Assert.Equal("-1", arrRet(0))
        Assert.Equal("2458.74", TestDb.Field(arrRet(1), "SoldUnt"))
    End Sub

End Class
