Imports WELNONO.INTACCTS.OM

''' <summary>
''' Runs the shared tests of AcctTransactionScreenTests against OM_GOIAccuredInterest, whose
''' instance and menu id GOIACC come from the Screen and Menu overrides.
''' </summary>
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
        ' The expected 2458.74 equals 80 units × 1000 × 7.1% × 158/365, where 158 is the number of
        ' days from 2026-10-01 to the 2027-03-08 business date swapped into the request.
        Dim arrRet() As String = Screen().FnCallFrmUIEvent(Req("N").Replace("<evBusnsDt>2026-12-14<", "<evBusnsDt>2027-03-08<"), "TXTAcctID", "LostFocus", False)
        Assert.Equal("-1", arrRet(0))
        Assert.Equal("2458.74", TestDb.Field(arrRet(1), "SoldUnt"))
    End Sub

    <Fact>
    Public Sub NewEntry_OperationWithoutProductLeavesTheProductBlank()
        TestDb.Execute("INSERT INTO SAM_tMnuOprtn (MnuID, BrID, OprID) VALUES (@M, '001', 'OP5')", "@M", Menu)
        Dim arrRet() As String = Screen().FnFetchFrmDB(Req("N", strOpr:="OP5"), False)
        Assert.Equal("-1", arrRet(0))
        Assert.Equal("", TestDb.Field(arrRet(1), "PrdID"))
    End Sub

    <Fact>
    Public Sub Unapproved_EntryWithoutItsLedgerRowsIsRefused()
        TestDb.RequireApproval(Menu)
        SaveNew()
        ' Deleting the ledger rows after a queued save leaves a queue entry without its postings,
        ' and fetching that entry answers V017.
        TestDb.Execute("DELETE FROM INT_tInstLdgr")
        Dim strPK As String = CStr(TestDb.Query("SELECT UNAUTHID FROM FRW_tUnAuth").Rows(0)(0))
        Dim arrRet() As String = Screen().FnFetchFrmDB(Req("U", "CHECKER", strPK:=strPK), False)
        Assert.Equal("0", arrRet(0))
        Assert.Equal("V017", TestDb.MsgIds(arrRet(1)))
    End Sub

End Class
