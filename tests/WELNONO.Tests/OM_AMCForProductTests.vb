Imports Screen = WELNONO.OM_CustInfo.OM_AMCForProduct

Public Class OM_AMCForProductTests

    ''' <summary>
    ''' Contract builds the header, the TBLCONTROL screen fields and TBLCONTROLDEF for one product.
    ''' Only the amount and the queue id vary, so each test can follow the amount. The start and end
    ''' dates sent are two years apart.
    ''' </summary>
    Private Shared Function Contract(ByVal strCode As String, Optional ByVal strAmount As String = "1200", Optional ByVal strPK As String = "") As String
        Return "<CUS_tAMCForProduct><ProductCode>" & strCode & "</ProductCode><PartyCode>PTY1</PartyCode></CUS_tAMCForProduct><TBLCONTROL><ProductCode>" & strCode &
            "</ProductCode><PartyCode>PTY1</PartyCode><AMCStartDate>2026-01-01</AMCStartDate><AMCEndDate>2028-01-01</AMCEndDate><AMCPeriod /><Comprehensive>Y</Comprehensive>" &
            "<PartsInAMC>Fan</PartsInAMC><Amount>" & strAmount & "</Amount><Remarks>None</Remarks><OprBrID /></TBLCONTROL><TBLCONTROLDEF><HDU_PK_ID>" & strPK & "</HDU_PK_ID></TBLCONTROLDEF>"
    End Function

    Private Shared Function Save(ByVal strTag As String, ByVal strUser As String, ByVal strTables As String) As String()
        Return New Screen().FnSetToDB(TestDb.Request(strTag, strUser, strTables), "")
    End Function

    Private Shared Function Fetch(ByVal strTag As String, ByVal strTables As String) As String()
        ' Every fetch is made as U1.
        Return New Screen().FnFetchFrmDB(TestDb.Request(strTag, "U1", strTables))
    End Function

    Private Shared Function Approve(ByVal strCode As String) As String
        ' This fails with no row for the code, so it is called only after a save.
        Return CStr(TestDb.Query("SELECT Approve FROM CUS_tAMCForProduct WHERE ProductCode = @C", "@C", strCode).Rows(0)(0))
    End Function

    <Fact>
    Public Sub InitPageStampsTheOperatingBranch()
        TestDb.Fresh()
        ' OprBrID is sent empty, so "010" in the reply comes from the branch given to the request.
        Assert.Equal("010", TestDb.Field(New Screen().FnInitPage(TestDb.Request("", "U1", Contract("PR1"), strBr:="010"))(1), "TBLCONTROL/OprBrID"))
    End Sub

    <Fact>
    Public Sub NewContractIsSavedAndQueued()
        TestDb.Fresh()
        Dim arrRet() As String = Save("NC", "U1", Contract("PR1"))
        ' "-1" in slot 0 marks success here; a refusal answers "0".
        Assert.Equal("-1", arrRet(0))
        Assert.Equal("P006", TestDb.MsgIds(arrRet(1)))
        ' The stored row keeps the party, end date and amount sent, with Approve "N".
        Assert.Equal("PTY1|2028-01-01|1200|N", String.Join("|", TestDb.Query("SELECT PartyCode, AMCEndDate, Amount, Approve FROM CUS_tAMCForProduct WHERE ProductCode = 'PR1'").Rows(0).ItemArray))
        ' One queue row is written, keyed by the product code.
        Assert.Equal(1, TestDb.Query("SELECT * FROM FRW_tUnAuth WHERE SCRMNVAL = 'PR1'").Rows.Count)
    End Sub

    <Fact>
    Public Sub SecondContractOfAProductIsAnError()
        TestDb.Fresh()
        Save("NC", "U1", Contract("PR1"))
        ' The second save with amount 99 is refused with E001.
        Assert.Equal("E001", TestDb.MsgIds(Save("NC", "U1", Contract("PR1", "99"))(1)))
        ' The first contract's amount of 1200 is left as it was.
        Assert.Equal("1200", CStr(TestDb.Query("SELECT Amount FROM CUS_tAMCForProduct").Rows(0)(0)))
    End Sub

    <Fact>
    Public Sub SecondContractOfAnApprovedProductIsRefusedAndNotQueued()
        TestDb.Fresh()
        Save("NC", "U1", Contract("PR1"))
        ' U2, not the maker U1, approves the pending contract.
        Save("A", "U2", Contract("PR1"))
        Dim arrRet() As String = Save("NC", "U1", Contract("PR1", "99"))
        Assert.Equal("0", arrRet(0))
        Assert.Equal("E001", TestDb.MsgIds(arrRet(1)))
        ' No pending queue entry remains: the approval cleared it and the refused save added none.
        Assert.Equal(0, TestDb.Query("SELECT * FROM FRW_tUnAuth WHERE STATUS = 'U'").Rows.Count)
    End Sub

    <Fact>
    Public Sub NewGivesThePeriodAndRefusesAProductUnderContract()
        TestDb.Fresh()
        ' With no contract yet, new mode is allowed.
        Dim arrRet() As String = Fetch("N", Contract("PR1"))
        Assert.Equal("-1", arrRet(0))
        ' The period comes back as "2", the two years between the start and end dates sent,
        ' although AMCPeriod was sent empty.
        Assert.Equal("2", TestDb.Field(arrRet(1), "TBLCONTROL/AMCPeriod"))
        Save("NC", "U1", Contract("PR1"))
        arrRet = Fetch("N", Contract("PR1"))
        Assert.Equal("0", arrRet(0))
        ' Once the product has a contract, new mode is refused with V023.
        Assert.Equal("V023", TestDb.MsgIds(arrRet(1)))
    End Sub

    <Fact>
    Public Sub FetchForModifyFillsTheScreen()
        TestDb.Fresh()
        Save("NC", "U1", Contract("PR1", "3400"))
        ' The amount is sent as 0, so "3400" in the reply must come from the stored row.
        Dim arrRet() As String = Fetch("M", Contract("PR1", "0"))
        Assert.Equal("-1", arrRet(0))
        Assert.Equal("3400", TestDb.Field(arrRet(1), "TBLCONTROL/Amount"))
    End Sub

    <Fact>
    Public Sub FetchForModifyOfAnUnknownContractIsRefused()
        TestDb.Fresh()
        ' PR404 was never saved.
        Assert.Equal("V194", TestDb.MsgIds(Fetch("M", Contract("PR404"))(1)))
    End Sub

    <Fact>
    Public Sub ModifyChangesTheContract()
        TestDb.Fresh()
        Save("NC", "U1", Contract("PR1"))
        Assert.Equal("P001", TestDb.MsgIds(Save("MC", "U1", Contract("PR1", "1500"))(1)))
        ' An unfiltered query is enough because only PR1 exists.
        Assert.Equal("1500", CStr(TestDb.Query("SELECT Amount FROM CUS_tAMCForProduct").Rows(0)(0)))
    End Sub

    <Fact>
    Public Sub ModifyOfAnUnknownContractIsAnError()
        TestDb.Fresh()
        ' Modifying a contract that was never saved is an error.
        Assert.Equal("E001", TestDb.MsgIds(Save("MC", "U1", Contract("PR404"))(1)))
    End Sub

    <Fact>
    Public Sub ApproveAndReject()
        TestDb.Fresh()
        Save("NC", "U1", Contract("PR1"))
        ' Two products let the approval and the rejection each change a separate row.
        Save("NC", "U1", Contract("PR2"))
        Assert.Equal("P003", TestDb.MsgIds(Save("A", "U2", Contract("PR1"))(1)))
        Assert.Equal("Y", Approve("PR1"))
        Assert.Equal("P004", TestDb.MsgIds(Save("R", "U2", Contract("PR2"))(1)))
        Assert.Equal("R", Approve("PR2"))
        ' After both decisions no pending queue entry is left.
        Assert.Equal(0, TestDb.Query("SELECT * FROM FRW_tUnAuth WHERE STATUS = 'U'").Rows.Count)
    End Sub

    <Fact>
    Public Sub RejectOfAnUnknownContractAnswersStatus0()
        TestDb.Fresh()
        ' A rejection with no saved row gives status "0" and E001.
        Dim arrRet() As String = Save("R", "U2", Contract("PR404"))
        Assert.Equal("0", arrRet(0))
        Assert.Equal("E001", TestDb.MsgIds(arrRet(1)))
    End Sub

    <Fact>
    Public Sub ApprovalOfARejectedContractAnswersStatus0WithE001()
        TestDb.Fresh()
        Save("NC", "U1", Contract("PR1"))
        Save("R", "U2", Contract("PR1"))
        ' The modification after the rejection leaves the row marked "R".
        Save("MC", "U1", Contract("PR1", "1500"))
        Dim arrRet() As String = Save("A", "U2", Contract("PR1"))
        Assert.Equal("0", arrRet(0))
        Assert.Equal("E001", TestDb.MsgIds(arrRet(1)))
        ' The refused approval does not change the "R" mark.
        Assert.Equal("R", Approve("PR1"))
    End Sub

    <Fact>
    Public Sub ApprovalByTheMakerAnswersStatus0WithP014()
        TestDb.Fresh()
        Save("NC", "U1", Contract("PR1"))
        ' The maker U1 cannot approve its own entry.
        Dim arrRet() As String = Save("A", "U1", Contract("PR1"))
        Assert.Equal("0", arrRet(0))
        Assert.Equal("P014", TestDb.MsgIds(arrRet(1)))
    End Sub

    <Fact>
    Public Sub ViewShowsTheContractAndUnknownIsRefused()
        TestDb.Fresh()
        Save("NC", "U1", Contract("PR1", "777"))
        ' The sent amount is 0, so "777" is read from the stored row.
        Assert.Equal("777", TestDb.Field(Fetch("V", Contract("PR1", "0"))(1), "TBLCONTROL/Amount"))
        Dim arrRet() As String = Fetch("V", Contract("PR404"))
        Assert.Equal("0", arrRet(0))
        ' In view mode an unknown product answers P019, not the V194 of a fetch for modification.
        Assert.Equal("P019", TestDb.MsgIds(arrRet(1)))
    End Sub

    <Fact>
    Public Sub PendingEntryIsLoadedFromTheQueue()
        TestDb.Fresh()
        Save("NC", "U1", Contract("PR1", "555"))
        ' The product code is empty and the queue id is the only key, so "555" comes from the
        ' queued copy. One save leaves one queue row, so the first UNAUTHID is the right one.
        Assert.Equal("555", TestDb.Field(Fetch("U", Contract("", "0", CStr(TestDb.Query("SELECT UNAUTHID FROM FRW_tUnAuth").Rows(0)(0))))(1), "TBLCONTROL/Amount"))
    End Sub

    <Fact>
    Public Sub DeleteRemovesTheContractAndUnknownIsAnError()
        TestDb.Fresh()
        Save("NC", "U1", Contract("PR1"))
        ' The first delete removes the saved contract with P002.
        Assert.Equal("P002", TestDb.MsgIds(New Screen().FnDeleteFrmDB(TestDb.Request("D", "U1", Contract("PR1")))(1)))
        Assert.Equal(0, TestDb.Query("SELECT * FROM CUS_tAMCForProduct").Rows.Count)
        ' Deleting again finds nothing and answers E001.
        Assert.Equal("E001", TestDb.MsgIds(New Screen().FnDeleteFrmDB(TestDb.Request("D", "U1", Contract("PR1")))(1)))
    End Sub

    <Fact>
    Public Sub ListOfContracts()
        TestDb.Fresh()
        ' The list SQL is registered under AMCProduct, and the reply's AMCEndDate comes from the
        ' saved contract.
        TestDb.Execute("INSERT INTO GEN_tListItem (Purpose, ListSQL) VALUES ('AMCProduct', 'SELECT ProductCode, PartyCode, AMCEndDate FROM CUS_tAMCForProduct')")
        Save("NC", "U1", Contract("PR1"))
        Assert.Equal("2028-01-01", TestDb.Field(New Screen().FnRtnListItem("AMCProduct", TestDb.Request("", "U1", Contract(""))), "AMCEndDate"))
    End Sub

    <Fact>
    Public Sub UIEventAnswersTheScreen()
        TestDb.Fresh()
        ' A blur of the amount control returns status "-1" with the screen fields echoed back.
        Dim arrRet() As String = New Screen().FnCallFrmUIEvent(TestDb.Request("", "U1", Contract("PR1")), "TXTAmount", "onblur")
        Assert.Equal("-1", arrRet(0))
        Assert.Equal("1200", TestDb.Field(arrRet(1), "TBLCONTROL/Amount"))
    End Sub

    <Fact>
    Public Sub SequenceStartsAtOneOnFirstUse()
        TestDb.Fresh()
        ' A sequence that has never been used starts at "1".
        Assert.Equal("1", New Screen().FnSeqNoGen("SEQTEST", "AMCSeq", ""))
    End Sub

    <Fact>
    Public Sub TaskEntriesLeaveTheTaskTableAsItIs()
        ' No database is used; the task table holds one row with CTLID "X".
        Dim ds As New DataSet
        ds.ReadXml(New IO.StringReader("<DETAIL><TBLOMTASK><CTLID>X</CTLID></TBLOMTASK></DETAIL>"))
        Dim objScr As New Screen()
        objScr.FntaskMember(ds, "Mem")
        objScr.Fntask(ds, "H", "N")
        objScr.FnTaskGroup(ds, "TXTLast", "y", , , , , , True)
        ' None of the three task calls adds, removes or changes a row.
        Assert.Equal("X", String.Join("|", ds.Tables("TBLOMTASK").AsEnumerable().Select(Function(r) r("CTLID"))))
    End Sub

    <Fact>
    Public Sub ChildApprovalKeepsTheCallersResult()
        Dim ds As New DataSet
        ds.ReadXml(New IO.StringReader("<DETAIL><CUS_tCusMst><BrID>001</BrID></CUS_tCusMst><CUS_tShrAcctMst><PrdID>P</PrdID><AcctID>A</AcctID></CUS_tShrAcctMst></DETAIL>"))
        ' The result starts as success, and the call must leave slot 0 at "-1".
        Dim arrRet() As String = {"-1", "", ""}
        Call New Screen().FnChkChildApproval("ID", ds, arrRet)
        Assert.Equal("-1", arrRet(0))
    End Sub

End Class
