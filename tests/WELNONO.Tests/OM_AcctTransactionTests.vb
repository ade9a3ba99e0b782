Imports WELNONO.INTACCTS.OM

''' <summary>
''' Runs the shared cases against OM_AcctTransaction and adds three of its own: the message ids on
''' approval, an operation with no product, and approval by the "VA" tag.
''' </summary>
Public Class OM_AcctTransactionTests
    Inherits AcctTransactionScreenTests

    Protected Overrides Function Screen() As Object
        Return New OM_AcctTransaction()
    End Function

    <Fact>
    Public Sub Approve_ReportsTheVoucherNumber()
        ' Approval is switched on for the menu, so SaveNew queues group 1 instead of posting it.
        TestDb.RequireApproval(Menu)
        SaveNew()
        Dim arrRet() As String = Screen().FnSetToDB(Req("A", "CHECKER", 1), False)
        ' On this screen, approval answers exactly these two message ids in this order.
        Assert.Equal("P003,P042", TestDb.MsgIds(arrRet(1)))
        ' DISTINCT collapses the group's rows to the single FASTxnID they share after approval.
        Assert.Equal("1", CStr(TestDb.Query("SELECT DISTINCT FASTxnID FROM INT_tInstLdgr WHERE InsGrpID = 1").Rows(0)(0)))
    End Sub

    <Fact>
    Public Sub NewEntry_OperationWithoutAProductLeavesTheProductEmpty()
        TestDb.Execute("INSERT INTO SAM_tMnuOprtn (MnuID, BrID, OprID) VALUES (@M, '001', 'OP2')", "@M", Menu)
        Dim arrRet() As String = Screen().FnFetchFrmDB(Req("N", strOpr:="OP2"), False)
        Assert.Equal("-1", arrRet(0))
        Assert.Equal("", TestDb.Field(arrRet(1), "PrdID"))
    End Sub

    <Fact>
    Public Sub VerifyApprove_ApprovesTheGroup()
        TestDb.RequireApproval(Menu)
        SaveNew()
        ' "VA" is a second approval tag; it gives the same result as "A": the call answers "-1"
        ' and the group ends in 'A'.
        Dim arrRet() As String = Screen().FnSetToDB(Req("VA", "CHECKER", 1), False)
        Assert.Equal("-1", arrRet(0))
        Assert.Equal("A", Status(1))
    End Sub

End Class

''' <summary>
''' The tests the account transaction screens share (each screen's test class names the screen): a group of ledger rows
''' posted from the business XML, fetched, modified, approved or rejected through the approval queue, drafted, deleted.
''' </summary>
Public MustInherit Class AcctTransactionScreenTests

    ''' <summary>
    ''' The menu id is used three ways: as the SAM_tMnuOprtn menu set up below, as ScrID, and as the
    ''' menu passed to TestDb.Request. An override changes all three together.
    ''' </summary>
    Protected Overridable ReadOnly Property Menu As String
        Get
            Return "ACTXN"
        End Get
    End Property

    ''' <summary>A new instance of the screen component.</summary>
    Protected MustOverride Function Screen() As Object

    ''' <summary>Further TBLCONTROL fields the screen reads.</summary>
    Protected Overridable ReadOnly Property ControlExtra As String
        Get
            Return ""
        End Get
    End Property

    ''' <summary>
    ''' xUnit creates a new instance for each test, so every test starts from TestDb.Fresh plus this
    ''' fixture. It sets up operation OP1 under product P1 on branch 001, with an open account A1
    ''' and a closed account A9.
    ''' </summary>
    Public Sub New()
        TestDb.Fresh()
        TestDb.Execute("INSERT INTO SAM_tPrdt (PrdID, PrdName, PrdType, AcctType) VALUES ('P1', 'Office accounts', 'INT', 'INT')")
        TestDb.Execute("INSERT INTO SAM_tOprtn (OprID, OprtnName, PrdID, ShowApprop, OprtnType) VALUES ('OP1', 'Transfer', 'P1', 'Y', 'Transfer')")
        ' The menu id is passed as the @M parameter rather than written into the SQL, so
        ' subclasses with another Menu reuse the same statement.
        TestDb.Execute("INSERT INTO SAM_tMnuOprtn (MnuID, BrID, OprID) VALUES (@M, '001', 'OP1')", "@M", Menu)
        TestDb.Execute("INSERT INTO SAM_tOprsOptions (OprID, OptType, SlNo, GLHeadID, GLHeadName) VALUES ('OP1', 'F', 1, 'GL1', 'Debit')")
        TestDb.Execute("INSERT INTO GEN_tBranch (BrID, BrName) VALUES ('001', 'Head office')")
        ' A9 is 'Closed'. The refusal tests post against it and expect V017.
        TestDb.Execute("INSERT INTO INT_tAcctMst (BrID, PrdID, AcctID, AcctName, AcctStatus) VALUES ('001', 'P1', 'A1', 'Office rent', 'Open'), ('001', 'P1', 'A9', 'Old account', 'Closed')")
    End Sub

    ''' <summary>A request of the screen: header, control tables with the business XML (grid rows of account and amount).</summary>
    Protected Function Req(ByVal strTag As String, Optional ByVal strUser As String = "MAKER", Optional ByVal intGrp As Integer = 0, Optional ByVal strAcct As String = "A1",
                                Optional ByVal strAmt As String = "150", Optional ByVal strOpr As String = "OP1", Optional ByVal strPK As String = "", Optional ByVal intSold As Integer = 0) As String
        ' An empty strAmt gives "<NewDataSet />", which has no grid rows; the no-rows and
        ' draft-fetch cases use it. Escape turns the grid XML into text, so it sits inside BOXML
        ' as a string rather than as child elements; for example `Debit="150"` travels as escaped
        ' quotes.
        Dim strBsns As String = Security.SecurityElement.Escape(If(strAmt = "", "<NewDataSet />", "<NewDataSet><ITEMDET HeadName=""Transfer"" BrID=""001"" PrdID=""P1"" AcctID=""" & strAcct &
            """ TxnAmount=""" & strAmt & """ Debit=""" & strAmt & """ Option=""TRF"" Narration=""Rent"" /></NewDataSet>"))
        ' InsGrpID carries intGrp: 0 when saving a new group, or the number of an existing group.
        ' HDU_PK_ID carries a draft or queue id. ControlExtra is appended last, inside TBLCONTROL.
        Return TestDb.Request(strTag, strUser,
            "<INT_tInstLdgrHdr><OprID>" & strOpr & "</OprID><BrID>001</BrID><PrdID>P1</PrdID><AcctID>" & strAcct & "</AcctID><BusnDt>2026-12-14</BusnDt><CyID>INR</CyID>" &
            "<InsGrpID>" & intGrp & "</InsGrpID><DBrID /><DAcctID /><DOprID /></INT_tInstLdgrHdr>" &
            "<TBLCONTROL><Oprtn /><AppropReq /><OprBrID>001</OprBrID><ScrID>" & Menu & "</ScrID><PendingApp /><ActualApp /><TxnSrc /><BOXML>" & strBsns & "</BOXML><CHKForIDH>N</CHKForIDH><HdrCnt /><ShareApp /><AvilUnit /><CstPrc /><NoUnPur /><CostPriUnit /><SoldUnt>" & intSold & "</SoldUnt><UnitVal>40</UnitVal><RemainUts /><FaceVal />" & ControlExtra & "</TBLCONTROL>" &
            "<TBLCONTROLDEF><DynTlBrChange /><HDU_PK_ID>" & strPK & "</HDU_PK_ID><URL /></TBLCONTROLDEF>" &
            "<TBLOMTASK><CTLID /><ENABLE /><VISIBLE /><READONLY /><ROWHIDE /><CLEARCTL /><FOCUSTOCTRL /></TBLOMTASK>", Menu, Menu)
    End Function

    ''' <summary>
    ''' This joins the group's row statuses in InsGrpSlNo order. A one-row group gives "U", two rows
    ''' give "U,U", and an unknown group gives "".
    ''' </summary>
    Protected Shared Function Status(ByVal intGrp As Integer) As String
        Return String.Join(",", TestDb.Query("SELECT Status FROM INT_tInstLdgr WHERE InsGrpID = @G ORDER BY InsGrpSlNo", "@G", intGrp).Rows.Cast(Of DataRow)().Select(Function(r) CStr(r(0))))
    End Function

    ''' <summary>
    ''' This saves a new group as MAKER: 150 posted to A1 under OP1, with group 0 so the screen
    ''' assigns the number.
    ''' </summary>
    Protected Function SaveNew() As String()
        Return Screen().FnSetToDB(Req("NC"), False)
    End Function

    <Fact>
    Public Sub Print_GivesTheVoucherReportAddress()
        ' No group has been saved; printing group 1 still answers "-1" and builds the report URL
        ' from the request's grid.
        Dim arrRet() As String = Screen().FnSetToDB(Req("P", intGrp:=1), False)
        Assert.Equal("-1", arrRet(0))
        Dim strUrl As String = TestDb.Field(arrRet(1), "URL")
        Assert.StartsWith("Reports/VCH_Int.aspx?User=MAKER&InsGrpID=1&ITEMDET=", strUrl)
        ' The grid inside the URL is percent-encoded, so it is unescaped before looking for the
        ' account attribute.
        Assert.Contains("AcctID=""A1""", Uri.UnescapeDataString(strUrl))
    End Sub

    <Fact>
    Public Sub InitPage_TakesTheSessionDateAndBranch()
        Dim arrRet() As String = Screen().FnInitPage(Req("N"), False)
        Assert.Equal("-1", arrRet(0))
        Assert.Equal("2026-12-14", TestDb.Field(arrRet(1), "BusnDt"))
        Assert.Equal(Menu, TestDb.Field(arrRet(1), "ScrID"))
    End Sub

    <Fact>
    Public Sub NewEntry_DefaultsTheOperationsProduct()
        ' On a fresh database the first group number is 1. AppropReq is "Y" for OP1, the operation
        ' the fixture sets up with ShowApprop 'Y'. Focus is sent to TXTAcctID.
        Dim arrRet() As String = Screen().FnFetchFrmDB(Req("N"), False)
        Assert.Equal("-1", arrRet(0))
        Assert.Equal("1", TestDb.Field(arrRet(1), "InsGrpID"))
        Assert.Equal("Y", TestDb.Field(arrRet(1), "AppropReq"))
        Assert.Equal("TXTAcctID", TestDb.Field(arrRet(1), "CTLID"))
    End Sub

    <Fact>
    Public Sub NewEntry_OperationNotSetUpForTheMenuIsRefused()
        ' OP9 has no SAM_tMnuOprtn row for the menu, so a new entry with it is refused with V031.
        Dim arrRet() As String = Screen().FnFetchFrmDB(Req("N", strOpr:="OP9"), False)
        Assert.Equal("0", arrRet(0))
        Assert.Equal("V031", TestDb.MsgIds(arrRet(1)))
    End Sub

    <Fact>
    Public Sub SaveNew_WithoutApprovalPostsTheGroupAndItsHistory()
        ' Without RequireApproval the save posts at once. It writes a detail row of 150 under GL
        ' head Debit and a history row for A1.
        Dim arrRet() As String = SaveNew()
        Assert.Equal("-1", arrRet(0))
        Assert.Equal("P020,P023", TestDb.MsgIds(arrRet(1)))
        Assert.Equal("1", TestDb.Field(arrRet(1), "InsGrpID"))
        Assert.Equal(150.0, CDbl(TestDb.Query("SELECT TxnAmt FROM INT_tInstLdgrDtl WHERE InsGrpID = 1 AND GLHeadName = 'Debit'").Rows(0)(0)))
        Assert.Equal(1, TestDb.Query("SELECT * FROM INT_tInstLdgr_H WHERE InsGrpID = 1 AND AcctID = 'A1'").Rows.Count)
    End Sub

    <Fact>
    Public Sub SaveNew_WithApprovalQueuesTheGroup()
        TestDb.RequireApproval(Menu)
        Dim arrRet() As String = SaveNew()
        Assert.Equal("P006,P023", TestDb.MsgIds(arrRet(1)))
        Assert.Equal("U", Status(1))
        ' SCRMNVAL joins operation, branch, group and business date with '|'. The queued save
        ' writes no history row until approval.
        Assert.Equal(1, TestDb.Query("SELECT * FROM FRW_tUnAuth WHERE MNUID = @M AND SCRMNVAL = 'OP1|001|1|2026-12-14' AND STATUS = 'U'", "@M", Menu).Rows.Count)
        Assert.Equal(0, TestDb.Query("SELECT * FROM INT_tInstLdgr_H").Rows.Count)
    End Sub

    <Fact>
    Public Sub SaveNew_ClosedAccountIsRefusedWithItsMessage()
        Dim arrRet() As String = Screen().FnSetToDB(Req("NC", strAcct:="A9"), False)
        Assert.Equal("0", arrRet(0))
        Assert.Equal("V017", TestDb.MsgIds(arrRet(1)))
        Assert.Equal(0, TestDb.Query("SELECT * FROM INT_tInstLdgr").Rows.Count)
    End Sub

    <Fact>
    Public Sub SaveNew_WithoutRowsIsRefused()
        ' An empty grid is refused with V001 before any ledger row is written.
        Dim arrRet() As String = Screen().FnSetToDB(Req("NC", strAmt:=""), False)
        Assert.Equal("0", arrRet(0))
        Assert.Equal("V001", TestDb.MsgIds(arrRet(1)))
        Assert.Equal(0, TestDb.Query("SELECT * FROM INT_tInstLdgr").Rows.Count)
    End Sub

    <Fact>
    Public Sub View_ShowsTheGroupsRowsInTheGrid()
        TestDb.RequireApproval(Menu)
        SaveNew()
        Dim arrRet() As String = Screen().FnFetchFrmDB(Req("V", "CHECKER", 1), False)
        Assert.Equal("-1", arrRet(0))
        ' BOXML is parsed back into a DataSet so the grid's Debit cell can be read.
        Dim dsGrid As DataSet = New WELNONOFRW.FRW.TTDeveloper.StrManip().FnXMLToDS(TestDb.Field(arrRet(1), "BOXML"))
        Assert.Equal("150", CStr(dsGrid.Tables("ITEMDET").Rows(0)("Debit")))
        Assert.Equal("1", TestDb.Field(arrRet(1), "HdrCnt"))
        Assert.Equal("U", TestDb.Field(arrRet(1), "EVRECSTATUS"))
    End Sub

    <Fact>
    Public Sub View_UnknownGroupIsRefused()
        ' Group 7 was never saved, so viewing it answers V002.
        Dim arrRet() As String = Screen().FnFetchFrmDB(Req("V", "CHECKER", 7), False)
        Assert.Equal("0", arrRet(0))
        Assert.Equal("V002", TestDb.MsgIds(arrRet(1)))
    End Sub

    <Fact>
    Public Sub Modify_FetchesAndReplacesThePendingGroup()
        TestDb.RequireApproval(Menu)
        SaveNew()
        ' "M" fetches the pending group first; "MC" then saves the new amount of 275 over the same
        ' group 1.
        Assert.Equal("-1", CStr(Screen().FnFetchFrmDB(Req("M", "MAKER", 1), False)(0)))
        Dim arrRet() As String = Screen().FnSetToDB(Req("MC", "MAKER", 1, strAmt:="275"), False)
        Assert.Equal("P001", TestDb.MsgIds(arrRet(1)))
        ' The query reads the group's first detail row, which now holds 275 instead of 150.
        Assert.Equal(275.0, CDbl(TestDb.Query("SELECT TxnAmt FROM INT_tInstLdgrDtl WHERE InsGrpID = 1").Rows(0)(0)))
    End Sub

    <Fact>
    Public Sub Modify_ApprovedGroupCannotBeModified()
        TestDb.RequireApproval(Menu)
        SaveNew()
        ' Once CHECKER approves, the group is no longer pending, so the later "M" fetch answers
        ' V038.
        Screen().FnSetToDB(Req("A", "CHECKER", 1), False)
        Dim arrRet() As String = Screen().FnFetchFrmDB(Req("M", "MAKER", 1), False)
        Assert.Equal("V038", TestDb.MsgIds(arrRet(1)))
    End Sub

    <Fact>
    Public Sub Approve_PostsTheVoucherAndClearsTheQueue()
        TestDb.RequireApproval(Menu)
        SaveNew()
        Dim arrRet() As String = Screen().FnSetToDB(Req("A", "CHECKER", 1), False)
        Assert.Equal("-1", arrRet(0))
        Assert.Contains("P003", TestDb.MsgIds(arrRet(1)))
        Assert.Equal("A", Status(1))
        Assert.Equal("A", CStr(TestDb.Query("SELECT Status FROM INT_tInstLdgr_H WHERE InsGrpID = 1").Rows(0)(0)))
        ' Approval removes the queue row instead of marking it.
        Assert.Equal(0, TestDb.Query("SELECT * FROM FRW_tUnAuth").Rows.Count)
    End Sub

    <Fact>
    Public Sub Approve_ByTheMakerIsRefused()
        TestDb.RequireApproval(Menu)
        SaveNew()
        ' MAKER saved the group, so MAKER's own approval is refused with P014 and the rows stay
        ' 'U'.
        Dim arrRet() As String = Screen().FnSetToDB(Req("A", "MAKER", 1), False)
        Assert.Equal("P014", TestDb.MsgIds(arrRet(1)))
        Assert.Equal("U", Status(1))
    End Sub

    <Fact>
    Public Sub Reject_MarksTheGroupRejected()
        TestDb.RequireApproval(Menu)
        SaveNew()
        ' Unlike approval, a "VR" rejection keeps the queue row and sets its STATUS to 'R'.
        Dim arrRet() As String = Screen().FnSetToDB(Req("VR", "CHECKER", 1), False)
        Assert.Equal("P004", TestDb.MsgIds(arrRet(1)))
        Assert.Equal("R", Status(1))
        Assert.Equal("R", CStr(TestDb.Query("SELECT STATUS FROM FRW_tUnAuth").Rows(0)(0)))
    End Sub

    <Fact>
    Public Sub Reject_WithNothingPendingIsRefused()
        ' Nothing was saved, so rejecting group 1 with "R" answers Err006.
        Dim arrRet() As String = Screen().FnSetToDB(Req("R", "CHECKER", 1), False)
        Assert.Equal("0", arrRet(0))
        Assert.Equal("Err006", TestDb.MsgIds(arrRet(1)))
    End Sub

    <Fact>
    Public Sub Unapproved_FetchesTheQueuedGroupByItsEntry()
        TestDb.RequireApproval(Menu)
        SaveNew()
        ' The queue entry's UNAUTHID travels in HDU_PK_ID; the "U" fetch finds the group through
        ' it.
        Dim strPK As String = CStr(TestDb.Query("SELECT UNAUTHID FROM FRW_tUnAuth").Rows(0)(0))
        Dim arrRet() As String = Screen().FnFetchFrmDB(Req("U", "CHECKER", strPK:=strPK), False)
        Assert.Equal("-1", arrRet(0))
        Assert.Equal("1", TestDb.Field(arrRet(1), "InsGrpID"))
        Assert.Contains("Debit", TestDb.Field(arrRet(1), "BOXML"))
    End Sub

    <Fact>
    Public Sub Draft_IsSavedAndFetchedBack()
        ' "NF" stores the request in FRW_tDraft instead of the ledger.
        Dim arrRet() As String = Screen().FnSetToDB(Req("NF"), False)
        Assert.Equal("P005", TestDb.MsgIds(arrRet(1)))
        Dim strPK As String = CStr(TestDb.Query("SELECT DRAFTID FROM FRW_tDraft").Rows(0)(0))
        ' The fetch request has an empty account and no grid rows, so the A1 in the answer can
        ' only come from the stored draft.
        arrRet = Screen().FnFetchFrmDB(Req("G", strAcct:="", strAmt:="", strPK:=strPK), False)
        Assert.Equal("-1", arrRet(0))
        Assert.Equal("A1", TestDb.Field(arrRet(1), "AcctID"))
        Assert.Equal(strPK, TestDb.Field(arrRet(1), "HDU_PK_ID"))
    End Sub

    <Fact>
    Public Sub Draft_UnknownIsRefused()
        ' Draft id 77 does not exist; the fetch answers V017 and creates no draft row.
        Dim arrRet() As String = Screen().FnFetchFrmDB(Req("G", strAcct:="", strAmt:="", strPK:="77"), False)
        Assert.Equal("0", arrRet(0))
        Assert.Equal("V017", TestDb.MsgIds(arrRet(1)))
        Assert.Equal(0, TestDb.Query("SELECT * FROM FRW_tDraft").Rows.Count)
    End Sub

    <Fact>
    Public Sub Delete_RemovesThePendingGroup()
        TestDb.RequireApproval(Menu)
        SaveNew()
        ' Both ledger tables are emptied, so deletion removes the detail rows along with the group
        ' rows.
        Dim arrRet() As String = Screen().FnDeleteFrmDB(Req("D", "MAKER", 1), True)
        Assert.Equal("P002", TestDb.MsgIds(arrRet(1)))
        Assert.Equal(0, TestDb.Query("SELECT * FROM INT_tInstLdgr").Rows.Count)
        Assert.Equal(0, TestDb.Query("SELECT * FROM INT_tInstLdgrDtl").Rows.Count)
    End Sub

    <Fact>
    Public Sub History_ShowsTheApprovedGroup()
        TestDb.RequireApproval(Menu)
        SaveNew()
        Call Screen().FnSetToDB(Req("A", "CHECKER", 1), False)
        ' "H" reads the group after approval and returns its grid with the original amount.
        Dim arrRet() As String = Screen().FnFetchFrmDB(Req("H", "CHECKER", 1), False)
        Assert.Equal("-1", arrRet(0))
        Assert.Contains("Debit=""150""", TestDb.Field(arrRet(1), "BOXML"))
    End Sub

    <Fact>
    Public Sub Delete_UnknownGroupIsRefused()
        ' Group 4 was never saved, so deleting it answers V017.
        Dim arrRet() As String = Screen().FnDeleteFrmDB(Req("D", "MAKER", 4), True)
        Assert.Equal("0", arrRet(0))
        Assert.Equal("V017", TestDb.MsgIds(arrRet(1)))
    End Sub

    <Fact>
    Public Sub ListItem_GivesTheMenusOperations()
        ' List "BSOPR" returns the menu's operations from the fixture.
        Dim strXml As String = Screen().FnRtnListItem("BSOPR", Req("N"))
        Assert.Contains("<OprtnName>Transfer</OprtnName>", strXml)
    End Sub

    <Fact>
    Public Sub AccountEvent_FillsTheNamesAndTheAppropriation()
        ' Leaving TXTAcctID fills DBrID with the branch name and builds an ActualApp grid for the
        ' account.
        Dim arrRet() As String = Screen().FnCallFrmUIEvent(Req("N"), "TXTAcctID", "LostFocus", False)
        Assert.Equal("-1", arrRet(0))
        Assert.Equal("Head office", TestDb.Field(arrRet(1), "DBrID"))
        Assert.Contains("AcctID=""A1""", TestDb.Field(arrRet(1), "ActualApp"))
    End Sub

    <Fact>
    Public Sub AccountEvent_ClosedAccountClearsTheControl()
        ' For closed account A9, the event answers "0" with V017 and asks the page to clear the
        ' control.
        Dim arrRet() As String = Screen().FnCallFrmUIEvent(Req("N", strAcct:="A9"), "TXTAcctID", "LostFocus", False)
        Assert.Equal("0", arrRet(0))
        Assert.Equal("V017", TestDb.MsgIds(arrRet(1)))
        Assert.Equal("Y", TestDb.Field(arrRet(1), "CLEARCTL"))
    End Sub

    <Fact>
    Public Sub TaskGroup_AddsARowWhenAsked()
        ' The request holds one TBLOMTASK row, so the call's row lands at index 1.
        Dim ds As DataSet = New WELNONOFRW.FRW.TTDeveloper.StrManip().FnXMLToDS(Req("N"))
        ' The skipped optional arguments take their defaults. 'N'c sets ENABLE, and True adds a
        ' new row instead of updating the existing one.
        Screen().FnTaskGroup(ds, "TXTAmt", "N"c, , , , , "TXTAcctID", True)
        Assert.Equal(2, ds.Tables("TBLOMTASK").Rows.Count)
        Assert.Equal("N", CStr(ds.Tables("TBLOMTASK").Rows(1)("ENABLE")))
    End Sub

    <Fact>
    Public Sub FieldValue_BlankIsSentAsNull()
        Dim ds As DataSet = New WELNONOFRW.FRW.TTDeveloper.StrManip().FnXMLToDS(Req("N"))
        Assert.Equal("A1", CStr(Screen().FnGetFldValues(ds, "INT_tInstLdgrHdr", "AcctID")))
        ' The empty DAcctID element comes back as the text "Null", not as an empty string.
        Assert.Equal("Null", CStr(Screen().FnGetFldValues(ds, "INT_tInstLdgrHdr", "DAcctID")))
    End Sub

End Class
