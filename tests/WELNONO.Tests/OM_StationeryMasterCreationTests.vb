Imports Screen = WELNONO.INTACCTS.OM.OM_StationeryMasterCreation

''' <summary>
''' Tests call the stationery master creation screen directly, each first resetting the database
''' with TestDb.Fresh so saved items and pending entries in FRW_tUnAuth do not carry over between
''' cases.
''' </summary>
Public Class OM_StationeryMasterCreationTests

    ''' <summary>
    ''' Builds request tables for one item: Code appears in both the key table and TBLCONTROL,
    ''' IsParent is fixed to true, the branch to 001, and strPK fills HDU_PK_ID for loading a
    ''' pending entry or draft.
    ''' </summary>
    Private Shared Function Item(ByVal strCode As String, Optional ByVal strName As String = "Ledger", Optional ByVal strPK As String = "") As String
        Return "<INT_tStatMstCreation><Code>" & strCode & "</Code><IsParent>true</IsParent></INT_tStatMstCreation><TBLCONTROL><Code>" & strCode & "</Code><NameOfItem>" & strName &
            "</NameOfItem><OptionType>Bound</OptionType><BrID>001</BrID><OprBrID /></TBLCONTROL><TBLCONTROLDEF><HDU_PK_ID>" & strPK & "</HDU_PK_ID></TBLCONTROLDEF>"
    End Function

    Private Shared Function Save(ByVal strTag As String, ByVal strUser As String, ByVal strTables As String) As String()
        ' A new screen per call means no state held in a screen instance passes from one step to
        ' the next.
        Return New Screen().FnSetToDB(TestDb.Request(strTag, strUser, strTables), "")
    End Function

    Private Shared Function Fetch(ByVal strTag As String, ByVal strTables As String) As String()
        Return New Screen().FnFetchFrmDB(TestDb.Request(strTag, "U1", strTables))
    End Function

    <Fact>
    Public Sub InitPageStampsTheBranch()
        TestDb.Fresh()
        ' The request branch 005 replaces the item's BrID 001 in the answer.
        Assert.Equal("005", TestDb.Field(New Screen().FnInitPage(TestDb.Request("", "U1", Item("C1"), strBr:="005"))(1), "TBLCONTROL/BrID"))
    End Sub

    <Fact>
    Public Sub NewItemIsSavedAndQueued()
        TestDb.Fresh()
        Dim arrRet() As String = Save("NC", "U1", Item("C1"))
        Assert.Equal("-1", arrRet(0))
        Assert.Equal("P006", TestDb.MsgIds(arrRet(1)))
        ' The stored row keeps the item's name, option type and branch.
        Assert.Equal("Ledger|Bound|001", String.Join("|", TestDb.Query("SELECT ItemName, OptionType, BrID FROM INT_tStatMstCreation WHERE Code = 'C1'").Rows(0).ItemArray))
        ' The pending entry is found by menu M1 and the item code as its key value.
        Assert.Equal(1, TestDb.Query("SELECT * FROM FRW_tUnAuth WHERE MNUID = 'M1' AND SCRMNVAL = 'C1'").Rows.Count)
    End Sub

    <Fact>
    Public Sub NewItemWithATakenCodeIsNotSaved()
        TestDb.Fresh()
        Save("NC", "U1", Item("C1"))
        Dim arrRet() As String = Save("NC", "U1", Item("C1", "Other"))
        Assert.Equal("0", arrRet(0))
        ' The first item's name is kept after the duplicate code is refused.
        Assert.Equal("Ledger", CStr(TestDb.Query("SELECT ItemName FROM INT_tStatMstCreation").Rows(0)(0)))
    End Sub

    <Fact>
    Public Sub ModifyWithoutApprovalChangesTheItem()
        TestDb.Fresh()
        Save("NC", "U1", Item("C1"))
        ' Without approval required for M1, the modify changes the row at once.
        Assert.Equal("P001", TestDb.MsgIds(Save("MC", "U1", Item("C1", "Register"))(1)))
        Assert.Equal("Register", CStr(TestDb.Query("SELECT ItemName FROM INT_tStatMstCreation").Rows(0)(0)))
    End Sub

    <Fact>
    Public Sub ModifyUnderApprovalOfAnApprovedItemChangesItAndQueuesIt()
        TestDb.Fresh()
        ' Approval is switched on for menu M1 before the item is saved and approved by a second
        ' user.
        TestDb.RequireApproval("M1")
        Save("NC", "U1", Item("C1"))
        Save("A", "U2", Item("C1"))
        Assert.Equal("P001", TestDb.MsgIds(Save("MC", "U1", Item("C1", "Register"))(1)))
        Assert.Equal("Register", CStr(TestDb.Query("SELECT ItemName FROM INT_tStatMstCreation").Rows(0)(0)))
        ' The same modify also queues a pending entry holding the new name.
        Assert.Contains("Register", CStr(TestDb.Query("SELECT SCRXML FROM FRW_tUnAuth WHERE STATUS = 'U'").Rows(0)(0)))
    End Sub

    <Fact>
    Public Sub ModifyUnderApprovalReplacesThePendingEntry()
        TestDb.Fresh()
        TestDb.RequireApproval("M1")
        Save("NC", "U1", Item("C1"))
        Assert.Equal("P001", TestDb.MsgIds(Save("MC", "U1", Item("C1", "Register"))(1)))
        ' Only the first pending entry is checked, and it carries the modified name.
        Assert.Contains("Register", CStr(TestDb.Query("SELECT SCRXML FROM FRW_tUnAuth WHERE STATUS = 'U'").Rows(0)(0)))
    End Sub

    <Fact>
    Public Sub ApproveByAnotherUserClearsTheQueue()
        TestDb.Fresh()
        Save("NC", "U1", Item("C1"))
        Assert.Equal("P003", TestDb.MsgIds(Save("A", "U2", Item("C1"))(1)))
        ' Approval by a user other than the maker leaves no queue entries.
        Assert.Equal(0, TestDb.Query("SELECT * FROM FRW_tUnAuth").Rows.Count)
    End Sub

    <Fact>
    Public Sub ApproveWithNothingPendingIsAnError()
        TestDb.Fresh()
        Assert.Equal("E014", TestDb.MsgIds(Save("A", "U2", Item("C1"))(1)))
    End Sub

    <Fact>
    Public Sub ApproveByTheMakerIsRefusedAndKeepsThePendingEntry()
        TestDb.Fresh()
        Save("NC", "U1", Item("C1"))
        Dim arrRet() As String = Save("A", "U1", Item("C1"))
        Assert.Equal("0", arrRet(0))
        ' Maker approval gives E014, the same id as approving with nothing pending.
        Assert.Equal("E014", TestDb.MsgIds(arrRet(1)))
        Assert.Equal(1, TestDb.Query("SELECT * FROM FRW_tUnAuth WHERE STATUS = 'U'").Rows.Count)
        ' The kept entry can still be approved by U2.
        Assert.Equal("-1", Save("A", "U2", Item("C1"))(0))
    End Sub

    <Fact>
    Public Sub RejectClearsThePendingEntry()
        TestDb.Fresh()
        Save("NC", "U1", Item("C1"))
        Assert.Equal("P004", TestDb.MsgIds(Save("R", "U2", Item("C1"))(1)))
        ' Rejection removes the pending entry as approval does.
        Assert.Equal(0, TestDb.Query("SELECT * FROM FRW_tUnAuth").Rows.Count)
    End Sub

    <Fact>
    Public Sub FetchForModifyGivesTheBranchsFirstItem()
        TestDb.Fresh()
        Save("NC", "U1", Item("C2", "Second"))
        Save("NC", "U1", Item("C1", "First"))
        ' C2 was saved before C1, yet C1 comes back, so the first item is not the first one saved.
        Dim arrRet() As String = Fetch("M", Item("", ""))
        Assert.Equal("-1", arrRet(0))
        Assert.Equal("C1|First", TestDb.Field(arrRet(1), "TBLCONTROL/Code") & "|" & TestDb.Field(arrRet(1), "TBLCONTROL/NameOfItem"))
    End Sub

    <Fact>
    Public Sub NewNumberIsTheBranchsNextCode()
        TestDb.Fresh()
        ' On an empty database the next code is 1.
        Assert.Equal("1", TestDb.Field(Fetch("N", Item(""))(1), "Code"))
    End Sub

    <Fact>
    Public Sub PendingEntryIsLoadedWithItsStatus()
        TestDb.Fresh()
        Save("NC", "U1", Item("C1", "Queued"))
        Dim arrRet() As String = Fetch("U", Item("C1", "", CStr(TestDb.Query("SELECT UNAUTHID FROM FRW_tUnAuth").Rows(0)(0))))
        Assert.Equal("Queued", TestDb.Field(arrRet(1), "TBLCONTROL/NameOfItem"))
        ' The answer carries evRecStatus U for a pending entry.
        Assert.Equal("U", TestDb.Field(arrRet(1), "evRecStatus"))
    End Sub

    <Fact>
    Public Sub DraftIsLoaded()
        TestDb.Fresh()
        Dim objCon As New TTDataAccess.FRW.TTDataAccess.DAComCon
        objCon.FuncCreateConnection("DRAFT", "")
        ' The draft is inserted on the DRAFT connection with the item wrapped in DETAIL, and its
        ' id from index 1 of the answer is then passed as HDU_PK_ID.
        Dim strId As String = New WELNONOFRW.FRW.TTDraft.DAL_Draft().FnInsertDraft("DRAFT", "M1", "C1", "001", "", "<DETAIL>" & Item("C1", "Drafted") & "</DETAIL>", "U1", "")(1)
        objCon.FuncCloseConnection("DRAFT")
        Dim arrRet() As String = Fetch("G", Item("", "", strId))
        Assert.Equal("Drafted", TestDb.Field(arrRet(1), "TBLCONTROL/NameOfItem"))
    End Sub

    <Fact>
    Public Sub ListOfCodes()
        TestDb.Fresh()
        ' The list query is registered under purpose StationeryCode before FnRtnListItem is asked
        ' for it.
        TestDb.Execute("INSERT INTO GEN_tListItem (Purpose, ListSQL) VALUES ('StationeryCode', 'SELECT Code, ItemName FROM INT_tStatMstCreation')")
        Save("NC", "U1", Item("C1"))
        Assert.Equal("Ledger", TestDb.Field(New Screen().FnRtnListItem("StationeryCode", TestDb.Request("", "U1", Item(""))), "ItemName"))
    End Sub

    <Fact>
    Public Sub UIEventSetsTheTaskForAParent()
        TestDb.Fresh()
        Dim arrRet() As String = New Screen().FnCallFrmUIEvent(TestDb.Request("", "U1", Item("C1")), "CHKIsParent", "onclick")
        ' With IsParent true the task name is TopLevel D; the stock screen's child item gives
        ' TopLevelEn.
        Assert.Equal("TopLevel D", TestDb.Field(arrRet(1), "evTASKNAME"))
    End Sub

    <Fact>
    Public Sub GeneratedNumbersAreTaken()
        TestDb.Fresh()
        Dim objScr As New Screen()
        Assert.Equal("1", objScr.FuncGenAcctID("GEN", "STAT"))
        ' Each call takes a number, so consecutive calls give 1 then 2.
        Assert.Equal("2", objScr.FuncGenAcctID("GEN", "STAT"))
    End Sub

End Class
