Imports Screen = WELNONO.OM_StationeryMaster.OM_StationeryMaster

''' <summary>
''' Tests call the stationery master screen directly, resetting the database with TestDb.Fresh where
''' stored data matters; the two task and child-approval tests build their own DataSet instead.
''' </summary>
Public Class OM_StationeryMasterTests

    ''' <summary>
    ''' Builds request tables for one product: the same fields go into both INT_tStationeryMst and
    ''' TBLCONTROL, RCB defaults to R1, and strPK fills HDU_PK_ID for loading a pending entry.
    ''' </summary>
    Private Shared Function Item(ByVal strProduct As String, Optional ByVal strRCB As String = "R1", Optional ByVal strName As String = "Pen", Optional ByVal strPK As String = "") As String
        Dim strRow As String = "<Product>" & strProduct & "</Product><RCB>" & strRCB & "</RCB><ItemName>" & strName & "</ItemName><ItemDesc>Blue</ItemDesc>" &
            "<MinimumStock>10</MinimumStock><MaximumStock>100</MaximumStock><ReorderStock>20</ReorderStock>"
        Return "<INT_tStationeryMst>" & strRow & "</INT_tStationeryMst><TBLCONTROL>" & strRow & "<OprBrID /></TBLCONTROL><TBLCONTROLDEF><HDU_PK_ID>" & strPK & "</HDU_PK_ID></TBLCONTROLDEF>"
    End Function

    Private Shared Function Save(ByVal strTag As String, ByVal strUser As String, ByVal strTables As String) As String()
        Return New Screen().FnSetToDB(TestDb.Request(strTag, strUser, strTables), "")
    End Function

    Private Shared Function Fetch(ByVal strTag As String, ByVal strTables As String) As String()
        Return New Screen().FnFetchFrmDB(TestDb.Request(strTag, "U1", strTables))
    End Function

    <Fact>
    Public Sub InitPageStampsTheOperatingBranch()
        TestDb.Fresh()
        Dim arrRet() As String = New Screen().FnInitPage(TestDb.Request("", "U1", Item("P1"), strBr:="007"))
        Assert.Equal("-1", arrRet(0))
        ' The request branch 007 appears as OprBrID, which the item leaves empty.
        Assert.Equal("007", TestDb.Field(arrRet(1), "OprBrID"))
    End Sub

    <Fact>
    Public Sub NewItemIsSavedAndQueued()
        TestDb.Fresh()
        Dim arrRet() As String = Save("NC", "U1", Item("P1"))
        Assert.Equal("-1", arrRet(0))
        Assert.Equal("P006", TestDb.MsgIds(arrRet(1)))
        Dim dt As DataTable = TestDb.Query("SELECT ItemName, RCB, Approve FROM INT_tStationeryMst WHERE Product = 'P1'")
        ' A new item is stored with Approve N until a second user approves or rejects it.
        Assert.Equal("Pen|R1|N", String.Join("|", dt.Rows(0).ItemArray))
        ' One pending entry with status U is queued under menu M1 and the product.
        Assert.Equal(1, TestDb.Query("SELECT * FROM FRW_tUnAuth WHERE MNUID = 'M1' AND SCRMNVAL = 'P1' AND STATUS = 'U'").Rows.Count)
    End Sub

    <Fact>
    Public Sub NewItemWithATakenRCBNumberIsRefused()
        TestDb.Fresh()
        Save("NC", "U1", Item("P1", "R1"))
        Dim arrRet() As String = Save("NC", "U1", Item("P2", "R1"))
        Assert.Equal("0", arrRet(0))
        ' This refusal answer holds plain text where the other refusals hold a message id.
        Assert.Equal("RCB Number Already Exists", TestDb.MsgIds(arrRet(1)))
        ' The second product P2 is not stored.
        Assert.Equal(0, TestDb.Query("SELECT * FROM INT_tStationeryMst WHERE Product = 'P2'").Rows.Count)
    End Sub

    <Fact>
    Public Sub NewItemWithATakenProductAnswersStatus0WithE001AndQueuesNothing()
        TestDb.Fresh()
        Save("NC", "U1", Item("P1"))
        ' Approval clears the first entry, so any pending entry afterwards would come from the
        ' refused save.
        Save("A", "U2", Item("P1"))
        ' This save repeats both product P1 and RCB R1, yet the expected message is E001, not the
        ' RCB text.
        Dim arrRet() As String = Save("NC", "U1", Item("P1", "R1", "Other"))
        Assert.Equal("0", arrRet(0))
        Assert.Equal("E001", TestDb.MsgIds(arrRet(1)))
        Assert.Equal("Pen", CStr(TestDb.Query("SELECT ItemName FROM INT_tStationeryMst WHERE Product = 'P1'").Rows(0)(0)))
        ' The refused save leaves the stored name and the empty queue as they were.
        Assert.Equal(0, TestDb.Query("SELECT * FROM FRW_tUnAuth WHERE STATUS = 'U'").Rows.Count)
    End Sub

    <Fact>
    Public Sub NewNumberIsTheNextProductValue()
        TestDb.Fresh()
        Dim arrRet() As String = Fetch("N", Item(""))
        Assert.Equal("-1", arrRet(0))
        ' On an empty database the next product value is 1.
        Assert.Equal("1", TestDb.Field(arrRet(1), "TBLCONTROL/Product"))
    End Sub

    <Fact>
    Public Sub FetchForModifyFillsTheScreen()
        TestDb.Fresh()
        Save("NC", "U1", Item("P1", "R9", "Stapler"))
        ' Only the product is given; the empty elements are the fields the fetch fills from the
        ' stored row.
        Dim arrRet() As String = Fetch("M", "<INT_tStationeryMst><Product>P1</Product></INT_tStationeryMst><TBLCONTROL><Product>P1</Product><RCB /><ItemName /><ItemDesc />" &
            "<MinimumStock /><MaximumStock /><ReorderStock /></TBLCONTROL><TBLCONTROLDEF><HDU_PK_ID /></TBLCONTROLDEF>")
        Assert.Equal("-1", arrRet(0))
        Assert.Equal("Stapler", TestDb.Field(arrRet(1), "ItemName"))
        Assert.Equal("R9", TestDb.Field(arrRet(1), "RCB"))
    End Sub

    <Fact>
    Public Sub ModifyChangesTheItem()
        TestDb.Fresh()
        Save("NC", "U1", Item("P1"))
        Dim arrRet() As String = Save("MC", "U1", Item("P1", "R1", "Pencil"))
        Assert.Equal("P001", TestDb.MsgIds(arrRet(1)))
        ' The modify changes the stored name at once.
        Assert.Equal("Pencil", CStr(TestDb.Query("SELECT ItemName FROM INT_tStationeryMst WHERE Product = 'P1'").Rows(0)(0)))
    End Sub

    <Fact>
    Public Sub ApproveByAnotherUserApprovesTheItem()
        TestDb.Fresh()
        Save("NC", "U1", Item("P1"))
        Dim arrRet() As String = Save("A", "U2", Item("P1"))
        Assert.Equal("-1", arrRet(0))
        Assert.Equal("P003", TestDb.MsgIds(arrRet(1)))
        ' Approval by a second user sets Approve to Y and removes the product's pending entry.
        Assert.Equal("Y", CStr(TestDb.Query("SELECT Approve FROM INT_tStationeryMst WHERE Product = 'P1'").Rows(0)(0)))
        Assert.Equal(0, TestDb.Query("SELECT * FROM FRW_tUnAuth WHERE SCRMNVAL = 'P1'").Rows.Count)
    End Sub

    <Fact>
    Public Sub ApproveByTheMakerAnswersStatus0()
        TestDb.Fresh()
        Save("NC", "U1", Item("P1"))
        ' U1 both saved and approves here, so the approval is refused with P014.
        Dim arrRet() As String = Save("A", "U1", Item("P1"))
        Assert.Equal("0", arrRet(0))
        Assert.Equal("P014", TestDb.MsgIds(arrRet(1)))
    End Sub

    <Fact>
    Public Sub ApproveWithNothingPendingSaysSo()
        TestDb.Fresh()
        ' This screen answers P007 for nothing pending, where the creation screen answers E014.
        Assert.Equal("P007", TestDb.MsgIds(Save("A", "U2", Item("P1"))(1)))
    End Sub

    <Fact>
    Public Sub RejectMarksTheItemRejected()
        TestDb.Fresh()
        Save("NC", "U1", Item("P1"))
        Dim arrRet() As String = Save("R", "U2", Item("P1"))
        Assert.Equal("P004", TestDb.MsgIds(arrRet(1)))
        ' Rejection keeps the row and sets Approve to R.
        Assert.Equal("R", CStr(TestDb.Query("SELECT Approve FROM INT_tStationeryMst WHERE Product = 'P1'").Rows(0)(0)))
    End Sub

    <Fact>
    Public Sub FailedApprovalOrRejectionAnswersStatus0WithE001()
        TestDb.Fresh()
        ' Rejecting product P9, which was never saved, fails with E001.
        Dim arrRet() As String = Save("R", "U2", Item("P9"))
        Assert.Equal("0", arrRet(0))
        Assert.Equal("E001", TestDb.MsgIds(arrRet(1)))
        Save("NC", "U1", Item("P1"))
        Save("R", "U2", Item("P1"))
        ' The rejected item is modified before a second approval attempt.
        Save("MC", "U1", Item("P1", "R1", "Pencil"))
        arrRet = Save("A", "U2", Item("P1"))
        Assert.Equal("0", arrRet(0))
        Assert.Equal("E001", TestDb.MsgIds(arrRet(1)))
        ' The failed approval leaves Approve at R.
        Assert.Equal("R", CStr(TestDb.Query("SELECT Approve FROM INT_tStationeryMst WHERE Product = 'P1'").Rows(0)(0)))
    End Sub

    <Fact>
    Public Sub ViewOfAnUnknownItemIsRefused()
        TestDb.Fresh()
        Dim arrRet() As String = Fetch("V", Item("P404"))
        Assert.Equal("0", arrRet(0))
        ' Viewing a product that was never saved is refused with P019.
        Assert.Equal("P019", TestDb.MsgIds(arrRet(1)))
    End Sub

    <Fact>
    Public Sub ViewShowsTheItem()
        TestDb.Fresh()
        Save("NC", "U1", Item("P1", "R1", "Ink"))
        ' Empty RCB and name in the request are filled from the stored row.
        Dim arrRet() As String = Fetch("V", Item("P1", "", ""))
        Assert.Equal("-1", arrRet(0))
        Assert.Equal("Ink", TestDb.Field(arrRet(1), "TBLCONTROL/ItemName"))
    End Sub

    <Fact>
    Public Sub PendingEntryIsLoadedFromTheQueue()
        TestDb.Fresh()
        Save("NC", "U1", Item("P1", "R1", "Queued"))
        Dim strId As String = TestDb.Query("SELECT UNAUTHID FROM FRW_tUnAuth").Rows(0)(0)
        ' The queue's UNAUTHID goes in as HDU_PK_ID to load the pending entry.
        Dim arrRet() As String = Fetch("U", Item("", "", "", strId))
        Assert.Equal("-1", arrRet(0))
        Assert.Equal("Queued", TestDb.Field(arrRet(1), "ItemName"))
    End Sub

    <Fact>
    Public Sub DeleteRemovesTheItemAndUnknownIsAnError()
        TestDb.Fresh()
        Save("NC", "U1", Item("P1"))
        Assert.Equal("P002", TestDb.MsgIds(New Screen().FnDeleteFrmDB(TestDb.Request("D", "U1", Item("P1")))(1)))
        ' Delete removes both the item row and its pending entry.
        Assert.Equal(0, TestDb.Query("SELECT * FROM INT_tStationeryMst").Rows.Count)
        Assert.Equal(0, TestDb.Query("SELECT * FROM FRW_tUnAuth").Rows.Count)
        ' Deleting the same product again fails with E001.
        Assert.Equal("E001", TestDb.MsgIds(New Screen().FnDeleteFrmDB(TestDb.Request("D", "U1", Item("P1")))(1)))
    End Sub

    <Fact>
    Public Sub ListOfItems()
        TestDb.Fresh()
        ' Registers the list query under purpose StationeryItem before FnRtnListItem runs it.
        TestDb.Execute("INSERT INTO GEN_tListItem (Purpose, ListSQL) VALUES ('StationeryItem', 'SELECT Product, ItemName, RCB FROM INT_tStationeryMst')")
        Save("NC", "U1", Item("P1", "R1", "Pen"))
        Dim strList As String = New Screen().FnRtnListItem("StationeryItem", TestDb.Request("", "U1", Item("")))
        Assert.Equal("Pen", TestDb.Field(strList, "ItemName"))
    End Sub

    <Fact>
    Public Sub SequenceStartsAtOneOnFirstUse()
        TestDb.Fresh()
        Dim objScr As New Screen()
        Assert.Equal("1", objScr.FnSeqNoGen("SEQTEST", "StatSeq", ""))
        ' A repeated call with the same arguments gives 1 again, unlike FuncGenAcctID on the other
        ' screens, which advances.
        Assert.Equal("1", objScr.FnSeqNoGen("SEQTEST", "StatSeq", ""))
    End Sub

    <Fact>
    Public Sub TaskRowsFollowModeAndCustomerType()
        Dim ds As New DataSet
        ' The DataSet is read from a request holding a WhetherRepatriate value of No and one empty
        ' TBLOMTASK row.
        ds.ReadXml(New IO.StringReader(TestDb.Request("", "U1", "<CUS_tShrAcctMst><WhetherRepatriate>No</WhetherRepatriate></CUS_tShrAcctMst><TBLOMTASK><CTLID /></TBLOMTASK>")))
        Dim objScr As New Screen()
        objScr.FntaskMember(ds, "NonMem")
        ' FntaskMember with NonMem leaves twelve task rows.
        Assert.Equal(12, ds.Tables("TBLOMTASK").Rows.Count)
        ' Each row joins seven values: the control id, five y or n values and a last empty value.
        Assert.Equal("TXTAltID|y|n|n|y|n|", String.Join("|", ds.Tables("TBLOMTASK").Rows(1).ItemArray))
        objScr.Fntask(ds, "U")
        ' Fntask with mode U adds rows, putting CBOEducation at index 12.
        Assert.Equal("CBOEducation|n|y|y|n|n|", String.Join("|", ds.Tables("TBLOMTASK").Rows(12).ItemArray))
        objScr.FnTaskGroup(ds, "TXTLast", "y")
        ' FnTaskGroup appends a row with only the control id and its y value set.
        Assert.Equal("TXTLast|y|||||", String.Join("|", ds.Tables("TBLOMTASK").Rows(ds.Tables("TBLOMTASK").Rows.Count - 1).ItemArray))
    End Sub

    <Fact>
    Public Sub ChildApprovalKeepsTheCallersResult()
        Dim ds As New DataSet
        ds.ReadXml(New IO.StringReader("<DETAIL><CUS_tCusMst><BrID>001</BrID></CUS_tCusMst><CUS_tShrAcctMst><PrdID>P</PrdID><AcctID>A</AcctID></CUS_tShrAcctMst></DETAIL>"))
        Dim arrRet() As String = {"0", "<x/>", ""}
        ' FnChkChildApproval returns Nothing here and leaves the caller's array as given.
        Assert.Null(New Screen().FnChkChildApproval("ID", ds, arrRet))
        Assert.Equal("0|<x/>|", String.Join("|", arrRet))
    End Sub

End Class
