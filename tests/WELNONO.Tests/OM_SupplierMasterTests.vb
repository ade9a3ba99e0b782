Imports Screen = WELNONO.OM_SupplierMaster.OM_SupplierMaster

Public Class OM_SupplierMasterTests

    ''' <summary>
    ''' Supplier builds the table XML for a request. It puts the same supplier row into both
    ''' INT_tSupplierMst and TBLCONTROL, leaves an empty OprBrID slot in TBLCONTROL for the screen
    ''' to fill, and writes strPK as HDU_PK_ID in TBLCONTROLDEF. strPK defaults to empty, so only
    ''' tests that load a queued entry pass a key.
    ''' </summary>
    Private Shared Function Supplier(ByVal strCode As String, Optional ByVal strName As String = "Acme", Optional ByVal strPK As String = "") As String
        Dim strRow As String = "<SupplierCode>" & strCode & "</SupplierCode><SupplierName>" & strName & "</SupplierName><Address>Main Road</Address><PhoneNo>555</PhoneNo>"
        Return "<INT_tSupplierMst>" & strRow & "</INT_tSupplierMst><TBLCONTROL>" & strRow & "<OprBrID /></TBLCONTROL><TBLCONTROLDEF><HDU_PK_ID>" & strPK & "</HDU_PK_ID></TBLCONTROLDEF>"
    End Function

    ''' <summary>
    ''' The tag alone tells FnSetToDB whether to create, modify, approve or reject, and strUser sets
    ''' who acts, which lets the tests separate maker and checker. A new Screen is built per call,
    ''' so no instance state carries from one save to the next.
    ''' </summary>
    Private Shared Function Save(ByVal strTag As String, ByVal strUser As String, ByVal strTables As String) As String()
        Return New Screen().FnSetToDB(TestDb.Request(strTag, strUser, strTables), "")
    End Function

    ''' <summary>
    ''' Fetch always acts as U1. The tag picks the load, as the tests below show for N, M, V and U.
    ''' </summary>
    Private Shared Function Fetch(ByVal strTag As String, ByVal strTables As String) As String()
        Return New Screen().FnFetchFrmDB(TestDb.Request(strTag, "U1", strTables))
    End Function

    ''' <summary>
    ''' Approve indexes Rows(0), so it throws when the code has no row. Callers use it only after a
    ''' save has created one.
    ''' </summary>
    Private Shared Function Approve(ByVal strCode As String) As String
        Return CStr(TestDb.Query("SELECT Approve FROM INT_tSupplierMst WHERE SupplierCode = @C", "@C", strCode).Rows(0)(0))
    End Function

    ''' <summary>
    ''' FnInitPage returns the screen XML in element 1, and the strBr given to the request must come
    ''' back in the OprBrID slot that Supplier left empty.
    ''' </summary>
    <Fact>
    Public Sub InitPageStampsTheOperatingBranch()
        TestDb.Fresh()
        Assert.Equal("009", TestDb.Field(New Screen().FnInitPage(TestDb.Request("", "U1", Supplier("S1"), strBr:="009"))(1), "TBLCONTROL/OprBrID"))
    End Sub

    <Fact>
    Public Sub NewSupplierIsSavedAndQueued()
        TestDb.Fresh()
        ' An NC save must answer "-1" with P006, store the supplier with Approve "N", and add one
        ' FRW_tUnAuth entry keyed by menu M1 and the code S1.
        Dim arrRet() As String = Save("NC", "U1", Supplier("S1"))
        Assert.Equal("-1", arrRet(0))
        Assert.Equal("P006", TestDb.MsgIds(arrRet(1)))
        Assert.Equal("Acme|555|N", String.Join("|", TestDb.Query("SELECT SupplierName, PhoneNo, Approve FROM INT_tSupplierMst WHERE SupplierCode = 'S1'").Rows(0).ItemArray))
        Assert.Equal(1, TestDb.Query("SELECT * FROM FRW_tUnAuth WHERE MNUID = 'M1' AND SCRMNVAL = 'S1'").Rows.Count)
    End Sub

    <Fact>
    Public Sub NewSupplierWithATakenCodeIsAnError()
        TestDb.Fresh()
        Save("NC", "U1", Supplier("S1"))
        ' A second NC with a taken code but a new name answers "0" with E001, and the first name
        ' survives, so a duplicate neither overwrites the row nor adds one.
        Dim arrRet() As String = Save("NC", "U1", Supplier("S1", "Other"))
        Assert.Equal("0", arrRet(0))
        Assert.Equal("E001", TestDb.MsgIds(arrRet(1)))
        Assert.Equal("Acme", CStr(TestDb.Query("SELECT SupplierName FROM INT_tSupplierMst").Rows(0)(0)))
    End Sub

    <Fact>
    Public Sub NewSupplierThatThrowsKeepsNothing()
        TestDb.Fresh()
        ' The seeded SupplierCode sequence has CurVal 9, Incr 1 and MaxVal 9, so its next value,
        ' 10, passes the maximum. The test only requires some exception, and then checks that
        ' neither the supplier row nor a queue entry was kept.
        TestDb.Execute("INSERT INTO FRW_tSeq (Purpose, Location, CurVal, Incr, MaxVal) VALUES ('SupplierCode', '', 9, 1, 9)")
        Assert.ThrowsAny(Of Exception)(Function() Save("NC", "U1", Supplier("S1")))
        Assert.Equal(0, TestDb.Query("SELECT * FROM INT_tSupplierMst").Rows.Count)
        Assert.Equal(0, TestDb.Query("SELECT * FROM FRW_tUnAuth").Rows.Count)
    End Sub

    <Fact>
    Public Sub NewNumberIsTheNextSupplierCode()
        TestDb.Fresh()
        ' On an empty database, tag N proposes "1" as the next code, the same first value
        ' FnSeqNoGen gives below.
        Assert.Equal("1", TestDb.Field(Fetch("N", Supplier(""))(1), "TBLCONTROL/SupplierCode"))
    End Sub

    <Fact>
    Public Sub FetchForModifyFillsTheScreen()
        TestDb.Fresh()
        Save("NC", "U1", Supplier("S1", "Globex"))
        ' The fetch request carries an empty name, so a name in the reply can only come from the
        ' stored row.
        Dim arrRet() As String = Fetch("M", Supplier("S1", ""))
        Assert.Equal("-1", arrRet(0))
        Assert.Equal("Globex", TestDb.Field(arrRet(1), "TBLCONTROL/SupplierName"))
    End Sub

    <Fact>
    Public Sub FetchForModifyOfARejectedSupplierIsRefused()
        TestDb.Fresh()
        Save("NC", "U1", Supplier("S1"))
        ' Reject by U2 sets Approve to "R", and a modify fetch of that supplier must then answer
        ' "0" with V194.
        Save("R", "U2", Supplier("S1"))
        Dim arrRet() As String = Fetch("M", Supplier("S1"))
        Assert.Equal("0", arrRet(0))
        Assert.Equal("V194", TestDb.MsgIds(arrRet(1)))
    End Sub

    <Fact>
    Public Sub ModifyChangesTheSupplier()
        TestDb.Fresh()
        Save("NC", "U1", Supplier("S1"))
        ' Modify by the maker answers P001, and the stored name changes in place.
        Assert.Equal("P001", TestDb.MsgIds(Save("MC", "U1", Supplier("S1", "Initech"))(1)))
        Assert.Equal("Initech", CStr(TestDb.Query("SELECT SupplierName FROM INT_tSupplierMst").Rows(0)(0)))
    End Sub

    <Fact>
    Public Sub ModifyOfAnUnknownSupplierIsAnError()
        TestDb.Fresh()
        ' Modifying a code that was never saved answers E001 and queues nothing.
        Assert.Equal("E001", TestDb.MsgIds(Save("MC", "U1", Supplier("S404"))(1)))
        Assert.Equal(0, TestDb.Query("SELECT * FROM FRW_tUnAuth").Rows.Count)
    End Sub

    <Fact>
    Public Sub ApproveByAnotherUserApprovesTheSupplier()
        TestDb.Fresh()
        Save("NC", "U1", Supplier("S1"))
        ' The maker is U1 and the checker U2. Approval answers P003, sets Approve to "Y" and
        ' leaves FRW_tUnAuth empty.
        Assert.Equal("P003", TestDb.MsgIds(Save("A", "U2", Supplier("S1"))(1)))
        Assert.Equal("Y", Approve("S1"))
        Assert.Equal(0, TestDb.Query("SELECT * FROM FRW_tUnAuth").Rows.Count)
    End Sub

    <Fact>
    Public Sub ApproveByTheMakerChangesNothing()
        TestDb.Fresh()
        Save("NC", "U1", Supplier("S1"))
        ' Approval by the maker answers "0" with P014 and leaves Approve at "N", so maker and
        ' checker must differ.
        Dim arrRet() As String = Save("A", "U1", Supplier("S1"))
        Assert.Equal("0", arrRet(0))
        Assert.Equal("P014", TestDb.MsgIds(arrRet(1)))
        Assert.Equal("N", Approve("S1"))
    End Sub

    <Fact>
    Public Sub ApproveOfARejectedSupplierAnswersStatusZero()
        TestDb.Fresh()
        Save("NC", "U1", Supplier("S1"))
        ' Reject, then modify by the maker, then approve: the approval answers "0" with E001 and
        ' Approve stays "R", so this modify does not make the supplier approvable again.
        Save("R", "U2", Supplier("S1"))
        Save("MC", "U1", Supplier("S1", "Initech"))
        Dim arrRet() As String = Save("A", "U2", Supplier("S1"))
        Assert.Equal("0", arrRet(0))
        Assert.Equal("E001", TestDb.MsgIds(arrRet(1)))
        Assert.Equal("R", Approve("S1"))
    End Sub

    <Fact>
    Public Sub RejectMarksTheSupplierRejected()
        TestDb.Fresh()
        Save("NC", "U1", Supplier("S1"))
        Assert.Equal("P004", TestDb.MsgIds(Save("R", "U2", Supplier("S1"))(1)))
        Assert.Equal("R", Approve("S1"))
    End Sub

    <Fact>
    Public Sub RejectOfAnUnknownSupplierAnswersStatusZero()
        TestDb.Fresh()
        ' Rejecting a code that was never saved answers "0" with E001.
        Dim arrRet() As String = Save("R", "U2", Supplier("S404"))
        Assert.Equal("0", arrRet(0))
        Assert.Equal("E001", TestDb.MsgIds(arrRet(1)))
    End Sub

    <Fact>
    Public Sub ViewShowsTheSupplierAndUnknownIsRefused()
        TestDb.Fresh()
        Save("NC", "U1", Supplier("S1", "Umbrella"))
        ' A view of an unknown code answers "0" with P019 instead of an empty screen.
        Assert.Equal("Umbrella", TestDb.Field(Fetch("V", Supplier("S1", ""))(1), "TBLCONTROL/SupplierName"))
        Dim arrRet() As String = Fetch("V", Supplier("S404"))
        Assert.Equal("0", arrRet(0))
        Assert.Equal("P019", TestDb.MsgIds(arrRet(1)))
    End Sub

    <Fact>
    Public Sub PendingEntryIsLoadedFromTheQueue()
        TestDb.Fresh()
        Save("NC", "U1", Supplier("S1", "Queued"))
        ' The code and name are empty and only the UNAUTHID is passed as HDU_PK_ID, so tag U can
        ' reach the data only through the queue key.
        Dim arrRet() As String = Fetch("U", Supplier("", "", CStr(TestDb.Query("SELECT UNAUTHID FROM FRW_tUnAuth").Rows(0)(0))))
        Assert.Equal("Queued", TestDb.Field(arrRet(1), "TBLCONTROL/SupplierName"))
    End Sub

    <Fact>
    Public Sub DeleteRemovesTheSupplierAndUnknownIsAnError()
        TestDb.Fresh()
        Save("NC", "U1", Supplier("S1"))
        ' Delete goes through FnDeleteFrmDB. The first call answers P002 and empties the table,
        ' and repeating it on the now missing code answers E001.
        Assert.Equal("P002", TestDb.MsgIds(New Screen().FnDeleteFrmDB(TestDb.Request("D", "U1", Supplier("S1")))(1)))
        Assert.Equal(0, TestDb.Query("SELECT * FROM INT_tSupplierMst").Rows.Count)
        Assert.Equal("E001", TestDb.MsgIds(New Screen().FnDeleteFrmDB(TestDb.Request("D", "U1", Supplier("S1")))(1)))
    End Sub

    <Fact>
    Public Sub ListOfSuppliers()
        TestDb.Fresh()
        ' The test seeds a list SQL for purpose 'Supplier' before asking FnRtnListItem for that
        ' purpose.
        TestDb.Execute("INSERT INTO GEN_tListItem (Purpose, ListSQL) VALUES ('Supplier', 'SELECT SupplierCode, SupplierName FROM INT_tSupplierMst')")
        Save("NC", "U1", Supplier("S1", "Hooli"))
        Assert.Equal("Hooli", TestDb.Field(New Screen().FnRtnListItem("Supplier", TestDb.Request("", "U1", Supplier(""))), "SupplierName"))
    End Sub

    <Fact>
    Public Sub SequenceStartsAtOneOnFirstUse()
        TestDb.Fresh()
        ' FnSeqNoGen answers "1" for a purpose it has not seen on a fresh database.
        Assert.Equal("1", New Screen().FnSeqNoGen("SEQTEST", "SuppSeq", ""))
    End Sub

    <Fact>
    Public Sub TaskRowsForReadOnlyMode()
        ' No TestDb.Fresh here. The DataSet starts with one empty TBLOMTASK row, and the helpers
        ' append to that table.
        Dim ds As New DataSet
        ds.ReadXml(New IO.StringReader("<DETAIL><TBLOMTASK><CTLID /></TBLOMTASK></DETAIL>"))
        Dim objScr As New Screen()
        ' With an empty first argument and mode "H", FntaskMember leaves the table at its one
        ' seeded row.
        objScr.FntaskMember(ds, "", "H")
        Assert.Equal(1, ds.Tables("TBLOMTASK").Rows.Count)
        ' Rows 1 and 3 are fixed positions, so inserting or reordering rows in Fntask breaks these
        ' indexes. Each joined row is a control id, then y/n flags, then an empty last column.
        objScr.Fntask(ds, "AM", "N")
        Assert.Equal("TXTConstCode|y|y|y|n|n|", String.Join("|", ds.Tables("TBLOMTASK").Rows(1).ItemArray))
        Assert.Equal("CBOEducation|n|n|n|y|n|", String.Join("|", ds.Tables("TBLOMTASK").Rows(3).ItemArray))
        ' Skipped optional arguments show up as empty fields. Here the arguments TXTLast, (none),
        ' n, (none), (none), (none), TXTFirst give "TXTLast||n||||TXTFirst" in the appended last
        ' row.
        objScr.FnTaskGroup(ds, "TXTLast", , "n", , , , "TXTFirst")
        Assert.Equal("TXTLast||n||||TXTFirst", String.Join("|", ds.Tables("TBLOMTASK").Rows(ds.Tables("TBLOMTASK").Rows.Count - 1).ItemArray))
    End Sub

    <Fact>
    Public Sub ChildApprovalKeepsTheCallersResult()
        Dim ds As New DataSet
        ' FnChkChildApproval returns Nothing for this branch and share account data, and must
        ' leave the caller's "-1" in arrRet(0).
        ds.ReadXml(New IO.StringReader("<DETAIL><CUS_tCusMst><BrID>001</BrID></CUS_tCusMst><CUS_tShrAcctMst><PrdID>P</PrdID><AcctID>A</AcctID></CUS_tShrAcctMst></DETAIL>"))
        Dim arrRet() As String = {"-1", "", ""}
        Assert.Null(New Screen().FnChkChildApproval("ID", ds, arrRet))
        Assert.Equal("-1", arrRet(0))
    End Sub

End Class
