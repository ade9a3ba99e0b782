Imports WELNONO.INTACCTS.OM

''' <summary>
''' Runs the shared cases against OM_AcctTransaction_TDS and adds its investment-unit, appropriation
''' and print cases.
''' </summary>
Public Class OM_AcctTransaction_TDSTests
    Inherits AcctTransactionScreenTests

    Protected Overrides Function Screen() As Object
        Return New OM_AcctTransaction_TDS()
    End Function

    <Fact>
    Public Sub Event_OnAnInvestmentScreenShowsTheUnitsHeld()
        ' Putting the menu in group INVES makes the narration event calculate the units held.
        TestDb.Execute("INSERT INTO SAM_tScrGroup (ScrID, GroupID) VALUES (@M, 'INVES')", "@M", Menu)
        ' 100 units bought and 30 sold are approved; the 50 bought in group 3 are rejected. The
        ' units held are 100 − 30 = 70.
        TestDb.Execute("INSERT INTO INV_tShareEntry (EntryType, AcctID, InsGrpID, BusnDt, Units, UnitVal, Amount, Status) VALUES ('B', 'A1', 1, '2026-12-01', 100, 12, 1200, 'A'), ('S', 'A1', 2, '2026-12-05', 30, 15, 450, 'A'), ('B', 'A1', 3, '2026-12-06', 50, 20, 1000, 'R')")
        Dim arrRet() As String = Screen().FnCallFrmUIEvent(Req("N"), "TXTNarration", "LostFocus", False)
        Assert.Equal("-1", arrRet(0))
        Assert.Equal("70", TestDb.Field(arrRet(1), "AvilUnit"))
    End Sub

    <Fact>
    Public Sub NewEntry_OperationWithoutAProductLeavesTheProductEmpty()
        TestDb.Execute("INSERT INTO SAM_tMnuOprtn (MnuID, BrID, OprID) VALUES (@M, '001', 'OP2')", "@M", Menu)
        Dim arrRet() As String = Screen().FnFetchFrmDB(Req("N", strOpr:="OP2"), False)
        Assert.Equal("-1", arrRet(0))
        Assert.Equal("", TestDb.Field(arrRet(1), "PrdID"))
        ' On this screen an operation without a product also leaves AppropReq empty.
        Assert.Equal("", TestDb.Field(arrRet(1), "AppropReq"))
    End Sub

    <Fact>
    Public Sub EmptyPendingAppropriation_IsFilledWithABlankRecord()
        Dim objTdll As New WELNONOFRW.FRW.TTDeveloper.StrManip()
        Dim arrRet() As String = Screen().FnCallFrmUIEvent(Req("N"), "TXTAcctID", "LostFocus", False)
        ' With nothing pending, PendingApp still holds one ApprRec row with blank fields, both
        ' after the account event and after a modify fetch.
        Assert.Equal("", CStr(objTdll.FnXMLToDS(TestDb.Field(arrRet(1), "PendingApp")).Tables("ApprRec").Rows(0)("OptnType")))
        TestDb.RequireApproval(Menu)
        SaveNew()
        arrRet = Screen().FnFetchFrmDB(Req("M", "MAKER", 1), False)
        Assert.Equal("", CStr(objTdll.FnXMLToDS(TestDb.Field(arrRet(1), "PendingApp")).Tables("ApprRec").Rows(0)("GLHeadName")))
    End Sub

    <Fact>
    Public Sub VerifyApprove_ApprovesTheGroup()
        TestDb.RequireApproval(Menu)
        SaveNew()
        Dim arrRet() As String = Screen().FnSetToDB(Req("VA", "CHECKER", 1), False)
        Assert.Equal("-1", arrRet(0))
        Assert.Equal("A", Status(1))
    End Sub

    <Fact>
    Public Sub Print_CashOptionAfterAVoucherPrintIsRefused()
        ' One screen object serves both prints, so the second print follows the first on the same
        ' instance.
        Dim objScreen As Object = Screen()
        Assert.Equal("-1", CStr(objScreen.FnSetToDB(Req("P", intGrp:=1), False)(0)))
        ' Replacing "TRF" changes the grid's Option to "TCSH". That print, made after the voucher
        ' print, is refused with V245.
        Dim arrRet() As String = objScreen.FnSetToDB(Req("P", intGrp:=1).Replace("TRF", "TCSH"), False)
        Assert.Equal("0", arrRet(0))
        Assert.Equal("V245", TestDb.MsgIds(arrRet(1)))
    End Sub

End Class
