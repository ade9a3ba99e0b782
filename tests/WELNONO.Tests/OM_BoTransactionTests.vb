Imports WELNONO.INTACCTS.OM

Public Class OM_BoTransactionTests
    Inherits AcctTransactionScreenTests

    Protected Overrides Function Screen() As Object
        ' Each call builds a new OM_BoTransaction, so every base and local test drives an instance
        ' without earlier state.
        Return New OM_BoTransaction()
    End Function

    <Fact>
    Public Sub NewEntry_OperationWithoutProductLeavesTheProductBlank()
        ' Operation OP5 is linked to this menu for branch 001 without a product. The new fetch
        ' succeeds and leaves PrdID empty.
        TestDb.Execute("INSERT INTO SAM_tMnuOprtn (MnuID, BrID, OprID) VALUES (@M, '001', 'OP5')", "@M", Menu)
        Dim arrRet() As String = Screen().FnFetchFrmDB(Req("N", strOpr:="OP5"), False)
        Assert.Equal("-1", arrRet(0))
        Assert.Equal("", TestDb.Field(arrRet(1), "PrdID"))
    End Sub

    <Fact>
    Public Sub Unapproved_EntryWithoutItsLedgerRowsIsRefused()
        TestDb.RequireApproval(Menu)
        SaveNew()
        ' The save queues an entry that needs approval. Once every INT_tInstLdgr row is removed,
        ' the checker's "U" fetch of that queue entry answers "0" with V017.
        TestDb.Execute("DELETE FROM INT_tInstLdgr")
        Dim strPK As String = CStr(TestDb.Query("SELECT UNAUTHID FROM FRW_tUnAuth").Rows(0)(0))
        Dim arrRet() As String = Screen().FnFetchFrmDB(Req("U", "CHECKER", strPK:=strPK), False)
        Assert.Equal("0", arrRet(0))
        Assert.Equal("V017", TestDb.MsgIds(arrRet(1)))
    End Sub

    <Fact>
    Public Sub ApproveFromView_PostsTheVoucher()
        TestDb.RequireApproval(Menu)
        SaveNew()
        ' Approving from view ("VA") as CHECKER posts record 1, and its status becomes "A".
        Dim arrRet() As String = Screen().FnSetToDB(Req("VA", "CHECKER", 1), False)
        Assert.Equal("-1", arrRet(0))
        Assert.Equal("A", Status(1))
    End Sub

End Class
