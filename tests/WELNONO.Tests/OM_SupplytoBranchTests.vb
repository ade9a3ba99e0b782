Imports Screen = WELNONO.OM_INT.OM_SupplytoBranch

Public Class OM_SupplytoBranchTests

    ''' <summary>
    ''' Supply builds one item row (transaction, RCB, quantity 5) and a TBLCONTROL header with the
    ''' transaction, indent and branch. It leaves empty SupplyDt, OprBrID and GrIDSupply_GrdXml
    ''' slots for the screen to fill, and strPK becomes HDU_PK_ID.
    ''' </summary>
    Private Shared Function Supply(ByVal strTxn As String, Optional ByVal strRCB As String = "R1", Optional ByVal strIndent As String = "IND1", Optional ByVal strPK As String = "") As String
        Return "<INT_tSupplytoBranch><TxnID>" & strTxn & "</TxnID><RCB>" & strRCB & "</RCB><suppliedqty>5</suppliedqty></INT_tSupplytoBranch>" &
            "<TBLCONTROL><TxnID>" & strTxn & "</TxnID><TxtDt>2026-12-14</TxtDt><BrdIDno>002</BrdIDno><BranchIndent>" & strIndent & "</BranchIndent>" &
            "<SupplyDt /><OprBrID /><GrIDSupply_GrdXml /></TBLCONTROL><TBLCONTROLDEF><HDU_PK_ID>" & strPK & "</HDU_PK_ID></TBLCONTROLDEF>"
    End Function

    Private Shared Function Save(ByVal strTag As String, ByVal strUser As String, ByVal strTables As String) As String()
        ' Every save first seeds stationery item R1. INSERT OR IGNORE skips the row instead of
        ' failing when it would break a uniqueness rule, so repeated saves in one test work. The
        ' unknown-item test relies on R9 never being seeded.
        TestDb.Execute("INSERT OR IGNORE INTO INT_tStationeryMst (Product, RCB, ItemName) VALUES ('P1', 'R1', 'Pen')")
        Return New Screen().FnSetToDB(TestDb.Request(strTag, strUser, strTables), "")
    End Function

    Private Shared Function Fetch(ByVal strTag As String, ByVal strTables As String) As String()
        Return New Screen().FnFetchFrmDB(TestDb.Request(strTag, "U1", strTables))
    End Function

    ''' <summary>
    ''' Approval status lives on the header table INT_tSupplyHdr, not on the item rows.
    ''' </summary>
    Private Shared Function Approve(ByVal strTxn As String) As String
        Return CStr(TestDb.Query("SELECT Approve FROM INT_tSupplyHdr WHERE TxnID = @T", "@T", strTxn).Rows(0)(0))
    End Function

    <Fact>
    Public Sub InitPageStampsBranchAndSupplyDate()
        TestDb.Fresh()
        ' InitPage fills OprBrID from strBr. The SupplyDt it must produce equals the TxtDt value
        ' that Supply puts in TBLCONTROL.
        Dim arrRet() As String = New Screen().FnInitPage(TestDb.Request("", "U1", Supply("T1"), strBr:="003"))
        Assert.Equal("003", TestDb.Field(arrRet(1), "TBLCONTROL/OprBrID"))
        Assert.Equal("2026-12-14", TestDb.Field(arrRet(1), "TBLCONTROL/SupplyDt"))
    End Sub

    <Fact>
    Public Sub NewSupplyIsSavedWithItsItemsAndQueued()
        TestDb.Fresh()
        ' One NC save writes the header (IND1, Approve "N"), the item row (R1, quantity 5) and one
        ' queue entry keyed by T1.
        Dim arrRet() As String = Save("NC", "U1", Supply("T1"))
        Assert.Equal("-1", arrRet(0))
        Assert.Equal("P006", TestDb.MsgIds(arrRet(1)))
        Assert.Equal("IND1|N", String.Join("|", TestDb.Query("SELECT BranchIndent, Approve FROM INT_tSupplyHdr WHERE TxnID = 'T1'").Rows(0).ItemArray))
        Assert.Equal("R1|5", String.Join("|", TestDb.Query("SELECT RCB, suppliedqty FROM INT_tSupplytoBranch WHERE TxnID = 'T1'").Rows(0).ItemArray))
        Assert.Equal(1, TestDb.Query("SELECT * FROM FRW_tUnAuth WHERE SCRMNVAL = 'T1'").Rows.Count)
    End Sub

    <Fact>
    Public Sub SupplyOfAnUnknownItemIsRefused()
        TestDb.Fresh()
        ' R9 has no INT_tStationeryMst row. The save answers "0" with a message naming the missing
        ' RCB, and no header is kept.
        Dim arrRet() As String = Save("NC", "U1", Supply("T1", "R9"))
        Assert.Equal("0", arrRet(0))
        Assert.Equal("Some Supply Items are Missing RCB No:R9", TestDb.MsgIds(arrRet(1)))
        Assert.Equal(0, TestDb.Query("SELECT * FROM INT_tSupplyHdr").Rows.Count)
    End Sub

    <Fact>
    Public Sub NewSupplyWithATakenNumberIsAnError()
        TestDb.Fresh()
        Save("NC", "U1", Supply("T1"))
        ' Reusing T1 with another indent answers E001, and the header keeps IND1.
        Assert.Equal("E001", TestDb.MsgIds(Save("NC", "U1", Supply("T1", "R1", "IND2"))(1)))
        Assert.Equal("IND1", CStr(TestDb.Query("SELECT BranchIndent FROM INT_tSupplyHdr").Rows(0)(0)))
    End Sub

    <Fact>
    Public Sub NewSupplyWithTheNumberOfAnApprovedOneIsRefusedAndNotQueued()
        TestDb.Fresh()
        Save("NC", "U1", Supply("T1"))
        ' Once T1 is approved, a new NC with that number is refused. The approval cleared the
        ' earlier entry, so a zero count of STATUS 'U' rows shows the refused save queued nothing.
        Save("A", "U2", Supply("T1"))
        Dim arrRet() As String = Save("NC", "U1", Supply("T1", "R1", "IND2"))
        Assert.Equal("0", arrRet(0))
        Assert.Equal("E001", TestDb.MsgIds(arrRet(1)))
        Assert.Equal(0, TestDb.Query("SELECT * FROM FRW_tUnAuth WHERE STATUS = 'U'").Rows.Count)
    End Sub

    <Fact>
    Public Sub NewNumberIsTheNextSupplyValue()
        TestDb.Fresh()
        ' On an empty database, tag N proposes TxnID "1".
        Assert.Equal("1", TestDb.Field(Fetch("N", Supply(""))(1), "TBLCONTROL/TxnID"))
    End Sub

    <Fact>
    Public Sub FetchForModifyFillsHeaderAndItemGrid()
        TestDb.Fresh()
        Save("NC", "U1", Supply("T1", "R1", "IND7"))
        ' The indent in the request is empty, so the reply's IND7 comes from storage. The items
        ' come back as XML text inside GrIDSupply_GrdXml, with the item as an RCB attribute.
        Dim arrRet() As String = Fetch("M", Supply("T1", "R1", ""))
        Assert.Equal("-1", arrRet(0))
        Assert.Equal("IND7", TestDb.Field(arrRet(1), "TBLCONTROL/BranchIndent"))
        Assert.Contains("RCB=""R1""", TestDb.Field(arrRet(1), "TBLCONTROL/GrIDSupply_GrdXml"))
    End Sub

    <Fact>
    Public Sub FetchForModifyOfAnUnknownSupplyIsRefused()
        TestDb.Fresh()
        ' A modify fetch of an unknown transaction answers "0" with V194.
        Dim arrRet() As String = Fetch("M", Supply("T404"))
        Assert.Equal("0", arrRet(0))
        Assert.Equal("V194", TestDb.MsgIds(arrRet(1)))
    End Sub

    <Fact>
    Public Sub ModifyReplacesHeaderAndItems()
        TestDb.Fresh()
        Save("NC", "U1", Supply("T1"))
        ' Modify replaces the header and the items. Exactly one item row remains afterwards, so
        ' the old row is not kept beside the new one.
        Assert.Equal("P001", TestDb.MsgIds(Save("MC", "U1", Supply("T1", "R1", "IND2"))(1)))
        Assert.Equal("IND2", CStr(TestDb.Query("SELECT BranchIndent FROM INT_tSupplyHdr").Rows(0)(0)))
        Assert.Equal(1, TestDb.Query("SELECT * FROM INT_tSupplytoBranch").Rows.Count)
    End Sub

    <Fact>
    Public Sub ModifyOfAnUnknownSupplyIsAnError()
        TestDb.Fresh()
        ' Modifying a transaction that was never saved answers E001.
        Assert.Equal("E001", TestDb.MsgIds(Save("MC", "U1", Supply("T404"))(1)))
    End Sub

    <Fact>
    Public Sub ApproveAndReject()
        TestDb.Fresh()
        ' Two supplies are made so one can be approved and the other rejected on its own.
        Save("NC", "U1", Supply("T1"))
        Save("NC", "U1", Supply("T2"))
        Assert.Equal("P003", TestDb.MsgIds(Save("A", "U2", Supply("T1"))(1)))
        Assert.Equal("Y", Approve("T1"))
        ' Rejection answers P004 and sets Approve to "R". After both actions, no entry remains in
        ' status 'U'.
        Assert.Equal("P004", TestDb.MsgIds(Save("R", "U2", Supply("T2"))(1)))
        Assert.Equal("R", Approve("T2"))
        Assert.Equal(0, TestDb.Query("SELECT * FROM FRW_tUnAuth WHERE STATUS = 'U'").Rows.Count)
    End Sub

    <Fact>
    Public Sub RejectOfAnUnknownSupplyAnswersStatus0()
        TestDb.Fresh()
        ' Rejecting an unknown transaction answers "0" with E001.
        Dim arrRet() As String = Save("R", "U2", Supply("T404"))
        Assert.Equal("0", arrRet(0))
        Assert.Equal("E001", TestDb.MsgIds(arrRet(1)))
    End Sub

    <Fact>
    Public Sub ApprovalOfARejectedSupplyAnswersStatus0WithE001()
        TestDb.Fresh()
        Save("NC", "U1", Supply("T1"))
        Save("R", "U2", Supply("T1"))
        ' The modify after a rejection does not reopen the supply: the next approval answers "0"
        ' with E001, and Approve stays "R".
        Save("MC", "U1", Supply("T1", "R1", "IND2"))
        Dim arrRet() As String = Save("A", "U2", Supply("T1"))
        Assert.Equal("0", arrRet(0))
        Assert.Equal("E001", TestDb.MsgIds(arrRet(1)))
        Assert.Equal("R", Approve("T1"))
    End Sub

    <Fact>
    Public Sub ApprovalByTheMakerAnswersStatus0WithP014()
        TestDb.Fresh()
        Save("NC", "U1", Supply("T1"))
        ' The maker approving their own supply answers "0" with P014.
        Dim arrRet() As String = Save("A", "U1", Supply("T1"))
        Assert.Equal("0", arrRet(0))
        Assert.Equal("P014", TestDb.MsgIds(arrRet(1)))
    End Sub

    <Fact>
    Public Sub ViewShowsTheSupplyAndUnknownIsRefused()
        TestDb.Fresh()
        Save("NC", "U1", Supply("T1", "R1", "IND5"))
        ' The indent in the request is empty, so IND5 comes from storage. An unknown transaction
        ' answers P019.
        Assert.Equal("IND5", TestDb.Field(Fetch("V", Supply("T1", "R1", ""))(1), "TBLCONTROL/BranchIndent"))
        Assert.Equal("P019", TestDb.MsgIds(Fetch("V", Supply("T404"))(1)))
    End Sub

    <Fact>
    Public Sub PendingEntryIsLoadedFromTheQueue()
        TestDb.Fresh()
        Save("NC", "U1", Supply("T1", "R1", "QUEUED"))
        ' Transaction, RCB and indent are all empty, so the indent QUEUED can only come from the
        ' entry reached by its UNAUTHID.
        Dim arrRet() As String = Fetch("U", Supply("", "", "", CStr(TestDb.Query("SELECT UNAUTHID FROM FRW_tUnAuth").Rows(0)(0))))
        Assert.Equal("QUEUED", TestDb.Field(arrRet(1), "TBLCONTROL/BranchIndent"))
    End Sub

    <Fact>
    Public Sub DeleteRemovesTheSupplyAndUnknownIsAnError()
        TestDb.Fresh()
        Save("NC", "U1", Supply("T1"))
        Assert.Equal("P002", TestDb.MsgIds(New Screen().FnDeleteFrmDB(TestDb.Request("D", "U1", Supply("T1")))(1)))
        ' Delete must remove both header and items, so the sum of both counts is zero. A second
        ' delete of T1 answers E001.
        Assert.Equal(0, TestDb.Query("SELECT * FROM INT_tSupplyHdr").Rows.Count + TestDb.Query("SELECT * FROM INT_tSupplytoBranch").Rows.Count)
        Assert.Equal("E001", TestDb.MsgIds(New Screen().FnDeleteFrmDB(TestDb.Request("D", "U1", Supply("T1")))(1)))
    End Sub

    <Fact>
    Public Sub ListOfStationeryItems()
        TestDb.Fresh()
        ' The list SQL is seeded for purpose 'StationeryItem'. The RCB R1 found in the reply comes
        ' from the stationery row that Save inserted.
        TestDb.Execute("INSERT INTO GEN_tListItem (Purpose, ListSQL) VALUES ('StationeryItem', 'SELECT Product, ItemName, RCB FROM INT_tStationeryMst')")
        Save("NC", "U1", Supply("T1"))
        Assert.Equal("R1", TestDb.Field(New Screen().FnRtnListItem("StationeryItem", TestDb.Request("", "U1", Supply(""))), "RCB"))
    End Sub

    <Fact>
    Public Sub SequenceStartsAtOneOnFirstUse()
        TestDb.Fresh()
        ' FnSeqNoGen answers "1" for a purpose it has not seen on a fresh database.
        Assert.Equal("1", New Screen().FnSeqNoGen("SEQTEST", "SupplySeq", ""))
    End Sub

    <Fact>
    Public Sub TaskRowsForAMember()
        Dim ds As New DataSet
        ' The DataSet holds a CUS_tShrAcctMst row with WhetherRepatriate "Yes" beside the one
        ' seeded TBLOMTASK row.
        ds.ReadXml(New IO.StringReader("<DETAIL><CUS_tShrAcctMst><WhetherRepatriate>Yes</WhetherRepatriate></CUS_tShrAcctMst><TBLOMTASK><CTLID /></TBLOMTASK></DETAIL>"))
        Dim objScr As New Screen()
        objScr.FntaskMember(ds, "Mem", "U")
        ' With "Mem" and mode "U", row index 7, the eighth row, must be TXTPlaceOfLanding with
        ' flags n, y, n, n, n.
        Assert.Equal("TXTPlaceOfLanding|n|y|n|n|n|", String.Join("|", ds.Tables("TBLOMTASK").Rows(7).ItemArray))
        ' Fntask runs with its optional arguments left out. Its rows are not checked, only that
        ' FnTaskGroup still appends the last row after them.
        objScr.Fntask(ds)
        ' The arguments TXTLast, n, (none), (none), y, (none), (none), True yield the seven fields
        ' "TXTLast|n|||y||". The eighth argument, True, adds no column.
        objScr.FnTaskGroup(ds, "TXTLast", "n", , , "y", , , True)
        Assert.Equal("TXTLast|n|||y||", String.Join("|", ds.Tables("TBLOMTASK").Rows(ds.Tables("TBLOMTASK").Rows.Count - 1).ItemArray))
    End Sub

    <Fact>
    Public Sub ChildApprovalKeepsTheCallersResult()
        Dim ds As New DataSet
        ds.ReadXml(New IO.StringReader("<DETAIL><CUS_tCusMst><BrID>001</BrID></CUS_tCusMst><CUS_tShrAcctMst><PrdID>P</PrdID><AcctID>A</AcctID></CUS_tShrAcctMst></DETAIL>"))
        Dim arrRet() As String = {"-1", "", ""}
        ' Only the side effect is checked here. The return value is dropped, and the caller's "-1"
        ' must survive.
        Call New Screen().FnChkChildApproval("ID", ds, arrRet)
        Assert.Equal("-1", arrRet(0))
    End Sub

End Class
