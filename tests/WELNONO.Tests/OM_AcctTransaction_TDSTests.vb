Imports WELNONO.INTACCTS.OM

Public Class OM_AcctTransaction_TDSTests
    Inherits AcctTransactionScreenTests

    Protected Overrides Function Screen() As Object
        Return New OM_AcctTransaction_TDS()
    End Function

    <Fact>
    Public Sub Event_OnAnInvestmentScreenShowsTheUnitsHeld()
        TestDb.Execute("INSERT INTO SAM_tScrGroup (ScrID, GroupID) VALUES (@M, 'INVES')", "@M", Menu)
        TestDb.Execute("INSERT INTO INV_tShareEntry (EntryType, AcctID, InsGrpID, BusnDt, Units, UnitVal, Amount, Status) VALUES ('B', 'A1', 1, '2026-12-01', 100, 12, 1200, 'A'), ('S', 'A1', 2, '2026-12-05', 30, 15, 450, 'A'), ('B', 'A1', 3, '2026-12-06', 50, 20, 1000, 'R')")
        Dim arrRet() As String = Screen().FnCallFrmUIEvent(Req("N"), "TXTNarration", "LostFocus", False)
        Assert.Equal("-1", arrRet(0))
        Assert.Equal("70", TestDb.Field(arrRet(1), "AvilUnit"))
    End Sub

End Class
