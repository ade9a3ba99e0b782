''' <summary>
''' Tests of OMIntAcctMaster, the internal account screen, against a database reset by TestDb.Fresh.
''' Each request is built from Account's tables through Req, which also gives the session a business
''' date. The tests check the status and reply pair and the rows left in INT_tAcctMst,
''' INT_tAcctMst_H, FRW_tUnAuth, FRW_tDraft and GEN_tAddress. Queue writes a pending entry directly,
''' so approval, reject and pending-fetch paths can be tested without a queued save. The last tests
''' call FnTaskGroup, FnChkRtnDS, FnChkRtnDSfrmStr and the FnAssignToDS pair on hand-built DataSets,
''' with no database.
''' </summary>
Public Class OMIntAcctMasterTests

    ''' <summary>
    ''' Builds the screen tables for branch 001 and product SUS. strAddress goes into TBLCONTROL as
    ''' escaped XML, and strPKID goes into HDU_PK_ID for history, draft and pending fetches. An
    ''' empty strName blanks AcctName, which the fetch tests use so that any name in the reply comes
    ''' from storage.
    ''' </summary>
    Private Shared Function Account(ByVal strAcctID As String, Optional ByVal strName As String = "Suspense - Clearing", Optional ByVal strPKID As String = "",
                                    Optional ByVal strStatus As String = "Open", Optional ByVal strAddress As String = "") As String
        Return "<INT_tAcctMst><BrID>001</BrID><PrdID>SUS</PrdID><AcctID>" & strAcctID & "</AcctID><AcctName>" & strName & "</AcctName><CusBrId>001</CusBrId>" &
            "<CusID></CusID><IntrodNo></IntrodNo><AcctCy>INR</AcctCy><AcctCyID>INR</AcctCyID><GLHeadId>GL1</GLHeadId><Freezed>N</Freezed><AcctStatus>" & strStatus & "</AcctStatus>" &
            "<AcctOpenDt>2026-12-14</AcctOpenDt><AcctCloseDt></AcctCloseDt><DBrID></DBrID><DPrdID></DPrdID><DGLHeadId></DGLHeadId></INT_tAcctMst>" &
            "<TBLCONTROL><OprBrID></OprBrID><Address>" & strAddress & "</Address><Add_Hidden></Add_Hidden></TBLCONTROL><TBLCONTROLDEF><HDU_PK_ID>" & strPKID & "</HDU_PK_ID></TBLCONTROLDEF>"
    End Function

    Private Shared Function Req(ByVal strTag As String, ByVal strTables As String, Optional ByVal strUser As String = "MAKER") As String
        ' Inserts evLogDt in front of evBrId, so the session carries the business date that the
        ' init page and the close event copy into the account's dates.
        Return TestDb.Request(strTag, strUser, strTables).Replace("<evBrId>", "<evLogDt>2026-12-14</evLogDt><evBrId>")
    End Function

    Private Shared Function Save(ByVal strTag As String, ByVal strTables As String, Optional ByVal strUser As String = "MAKER") As String()
        Return New OMIntAcctMaster().FnSetToDB(Req(strTag, strTables, strUser), False)
    End Function

    Private Shared Function Fetch(ByVal strTag As String, ByVal strTables As String) As String()
        Return New OMIntAcctMaster().FnFetchFrmDB(Req(strTag, strTables))
    End Function

    Private Shared Function Stored() As DataTable
        ' Reads only account A1, the key every save here uses.
        Return TestDb.Query("SELECT * FROM INT_tAcctMst WHERE AcctID = 'A1'")
    End Function

    ''' <summary>Queues the account's screen for approval as a maker would.</summary>
    Private Shared Sub Queue(ByVal strTables As String)
        ' The key 001|SUS|A1 matches what Account("A1") yields. The screen is wrapped in DETAIL,
        ' the root a fetched pending screen is read from.
        TestDb.Execute("INSERT INTO FRW_tUnAuth (SCRXML, MNUID, SCRMNVAL, CRTDBY) VALUES (@X, 'M1', '001|SUS|A1', 'MAKER')", "@X", "<DETAIL>" & strTables & "</DETAIL>")
    End Sub

    <Fact>
    Public Sub InitPageSetsTheNewAccountDefaults()
        TestDb.Fresh()
        Dim strReply As String = New OMIntAcctMaster().FnInitPage(Req("N", Account("")))(1)
        ' A new account opens with status Open and the session date as AcctOpenDt.
        Assert.Equal("Open", TestDb.Field(strReply, "AcctStatus"))
        Assert.Equal("2026-12-14", TestDb.Field(strReply, "AcctOpenDt"))
    End Sub

    <Fact>
    Public Sub NewFetchChecksTheKeyAndFillsDescriptions()
        TestDb.Fresh()
        ' These lookup rows let the new fetch fill DPrdID and DGLHeadId with the product and GL
        ' head names.
        TestDb.Execute("INSERT INTO GEN_tBranch VALUES ('001', 'Main')")
        TestDb.Execute("INSERT INTO GEN_tProduct VALUES ('SUS', 'Suspense')")
        TestDb.Execute("INSERT INTO INT_tGLHead VALUES ('GL1', 'Sundry')")
        Dim arrRet() As String = Fetch("N", Account(""))
        Assert.Equal("-1", arrRet(0))
        Assert.Equal("Suspense", TestDb.Field(arrRet(1), "DPrdID"))
        Assert.Equal("Sundry", TestDb.Field(arrRet(1), "DGLHeadId"))
    End Sub

    <Fact>
    Public Sub NewFetchWithoutAProductIsRefused()
        TestDb.Fresh()
        ' An empty product fails the new fetch with V002.
        Dim arrRet() As String = Fetch("N", Account("").Replace("<PrdID>SUS</PrdID>", "<PrdID></PrdID>"))
        Assert.Equal("0", arrRet(0))
        Assert.Equal("V002", TestDb.MsgIds(arrRet(1)))
    End Sub

    <Fact>
    Public Sub AcctIDTakesSuccessiveNumbersWhenConfirming()
        TestDb.Fresh()
        Dim objCon As New TTDataAccess.FRW.TTDataAccess.DAComCon()
        objCon.FuncCreateConnection("SEQ", New WELNONOFRW.FRW.CBS_Config.CBS_Config().GetCnStr())
        Try
            ' With tag NC each call takes the next number (1, then 2). With N the call only shows
            ' the next number: 3, twice, because nothing is taken.
            Assert.Equal("1", New OMIntAcctMaster().FuncAcctID("SEQ", "IAC", "", "NC"))
            Assert.Equal("2", New OMIntAcctMaster().FuncAcctID("SEQ", "IAC", "", "NC"))
            Assert.Equal("3", New OMIntAcctMaster().FuncAcctID("SEQ", "IAC", "", "N"))
            Assert.Equal("3", New OMIntAcctMaster().FuncAcctID("SEQ", "IAC", "", "N"))
        Finally
            objCon.FuncCloseConnection("SEQ")
        End Try
    End Sub

    <Fact>
    Public Sub SaveStoresTheAccountApprovedAutomaticallyWithItsAddress()
        TestDb.Fresh()
        ' Without approval the account is stored as Approve Y with LstApprvdBy Auto. The address
        ' dataset is stored in GEN_tAddress under purpose IAC and the key 001|SUS|A1.
        Dim arrRet() As String = Save("NC", Account("A1", strAddress:="&lt;NewDataSet&gt;&lt;Table Line1=""MG Road"" STATUS=""I"" /&gt;&lt;/NewDataSet&gt;"))
        Assert.Equal("-1", arrRet(0))
        Assert.Equal("P006", TestDb.MsgIds(arrRet(1)))
        Assert.Equal("Y", CStr(Stored().Rows(0)("Approve")))
        Assert.Equal("Auto", CStr(Stored().Rows(0)("LstApprvdBy")))
        Assert.Contains("MG Road", CStr(TestDb.Query("SELECT AddrXML FROM GEN_tAddress WHERE Purpose = 'IAC' AND ID = '001|SUS|A1'").Rows(0)(0)))
    End Sub

    <Fact>
    Public Sub SaveWithoutANameIsRefused()
        TestDb.Fresh()
        ' A blank name is refused with V002 before anything is written.
        Dim arrRet() As String = Save("NC", Account("A1", ""))
        Assert.Equal("0", arrRet(0))
        Assert.Equal("V002", TestDb.MsgIds(arrRet(1)))
        Assert.Equal(0, Stored().Rows.Count)
    End Sub

    <Fact>
    Public Sub ViewLoadsTheAccountWithItsDescriptionsAndRefusesAnUnknownOne()
        TestDb.Fresh()
        TestDb.Execute("INSERT INTO GEN_tBranch VALUES ('001', 'Main')")
        TestDb.Execute("INSERT INTO GEN_tProduct VALUES ('SUS', 'Suspense')")
        TestDb.Execute("INSERT INTO INT_tGLHead VALUES ('GL1', 'Sundry')")
        Save("NC", Account("A1"))
        ' The request's name is blank, yet the reply carries the stored name and the GL head
        ' description. Account A9 does not exist, so its view answers P019.
        Dim strReply As String = Fetch("V", Account("A1", ""))(1)
        Assert.Equal("Suspense - Clearing", TestDb.Field(strReply, "AcctName"))
        Assert.Equal("Sundry", TestDb.Field(strReply, "DGLHeadId"))
        Dim arrRet() As String = Fetch("V", Account("A9"))
        Assert.Equal("0", arrRet(0))
        Assert.Equal("P019", TestDb.MsgIds(arrRet(1)))
    End Sub

    <Fact>
    Public Sub ModifyFetchPrefersThePendingCopy()
        TestDb.Fresh()
        Save("NC", Account("A1"))
        ' With a queued copy present, the modify fetch returns the queued name, not the stored
        ' one, and sets evRecStatus U.
        Queue(Account("A1", "Suspense - Pending"))
        Dim arrRet() As String = Fetch("M", Account("A1", ""))
        Assert.Equal("Suspense - Pending", TestDb.Field(arrRet(1), "AcctName"))
        Assert.Equal("U", TestDb.Field(arrRet(1), "evRecStatus"))
    End Sub

    <Fact>
    Public Sub ModifyWritesTheNewValuesAndKeepsTheOldInTheHistory()
        TestDb.Fresh()
        Save("NC", Account("A1"))
        ' The modify writes the new name and moves the old row to INT_tAcctMst_H. Its HistID lets
        ' the H fetch return the old name.
        Assert.Equal("P001", TestDb.MsgIds(Save("MC", Account("A1", "Suspense - Renamed"))(1)))
        Assert.Equal("Suspense - Renamed", CStr(Stored().Rows(0)("AcctName")))
        Dim strHist As String = TestDb.Query("SELECT HistID FROM INT_tAcctMst_H").Rows(0)(0).ToString()
        Assert.Equal("Suspense - Clearing", TestDb.Field(Fetch("H", Account("A1", "", strHist))(1), "AcctName"))
    End Sub

    <Fact>
    Public Sub HistoryFetchWithoutAKeyAnswersErr013()
        TestDb.Fresh()
        ' HDU_PK_ID is empty, so the history fetch has no key and answers Err013.
        Dim arrRet() As String = Fetch("H", Account("A1"))
        Assert.Equal("0", arrRet(0))
        Assert.Equal("Err013", TestDb.MsgIds(arrRet(1)))
    End Sub

    <Fact>
    Public Sub SaveNeedingApprovalIsQueuedAndApprovedByAnotherUser()
        TestDb.Fresh()
        ' Under approval the save stores the row with Approve N and queues the screen under the
        ' account key.
        TestDb.RequireApproval("M1")
        Save("NC", Account("A1"))
        Assert.Equal("N", CStr(Stored().Rows(0)("Approve")))
        Assert.Equal(1, TestDb.Query("SELECT * FROM FRW_tUnAuth WHERE SCRMNVAL = '001|SUS|A1'").Rows.Count)
        ' The approval writes the queued values, not the request's. The name stays as queued, the
        ' row becomes Approve Y and the queue is emptied.
        Dim arrRet() As String = Save("A", Account("A1", "Ignored by the approval"), "CHECKER")
        Assert.Equal("P003", TestDb.MsgIds(arrRet(1)))
        Assert.Equal("Y", CStr(Stored().Rows(0)("Approve")))
        Assert.Equal("Suspense - Clearing", CStr(Stored().Rows(0)("AcctName")))
        Assert.Equal(0, TestDb.Query("SELECT * FROM FRW_tUnAuth").Rows.Count)
    End Sub

    <Fact>
    Public Sub ApproveOfAnAccountNoLongerStoredKeepsThePendingCopy()
        TestDb.Fresh()
        ' Only a queued copy exists, with no stored row. The approve fails with "0", the entry
        ' stays at U, and no address is written.
        Queue(Account("A1", strAddress:="&lt;NewDataSet&gt;&lt;Table Line1=""MG Road"" STATUS=""I"" /&gt;&lt;/NewDataSet&gt;"))
        Dim arrRet() As String = Save("A", Account("A1"), "CHECKER")
        Assert.Equal("0", arrRet(0))
        Assert.Equal(1, TestDb.Query("SELECT * FROM FRW_tUnAuth WHERE STATUS = 'U'").Rows.Count)
        Assert.Equal(0, TestDb.Query("SELECT * FROM GEN_tAddress").Rows.Count)
    End Sub

    <Fact>
    Public Sub ApproveWithNothingPendingAnswersP007()
        TestDb.Fresh()
        ' FnApprove with nothing queued answers P007.
        Assert.Equal("P007", TestDb.MsgIds(New OMIntAcctMaster().FnApprove(Req("A", Account("A1"), "CHECKER"), False)(1)))
    End Sub

    <Fact>
    Public Sub RejectKeepsTheScreenValuesAndMarksThePendingCopy()
        TestDb.Fresh()
        Save("NC", Account("A1"))
        Queue(Account("A1", "Suspense - Pending"))
        ' The first reject answers P004 and marks the entry R. A second reject finds no entry
        ' still pending and answers E002.
        Assert.Equal("P004", TestDb.MsgIds(Save("R", Account("A1"), "CHECKER")(1)))
        Assert.Equal("R", CStr(TestDb.Query("SELECT STATUS FROM FRW_tUnAuth").Rows(0)(0)))
        Assert.Equal("E002", TestDb.MsgIds(New OMIntAcctMaster().FnReject(Req("R", Account("A1"), "CHECKER"), False)(1)))
    End Sub

    <Fact>
    Public Sub DraftIsSavedAndFetchedAndPendingCopyFetched()
        TestDb.Fresh()
        ' NF stores a draft (P005). The G fetch by DRAFTID returns it, and the U fetch by UNAUTHID
        ' returns the queued screen.
        Assert.Equal("P005", TestDb.MsgIds(Save("NF", Account("A1", "Draft name"))(1)))
        Dim strDraft As String = TestDb.Query("SELECT DRAFTID FROM FRW_tDraft").Rows(0)(0).ToString()
        Assert.Equal("Draft name", TestDb.Field(Fetch("G", Account("A1", "", strDraft))(1), "AcctName"))
        Queue(Account("A1", "Queued name"))
        Dim strQueued As String = TestDb.Query("SELECT UNAUTHID FROM FRW_tUnAuth").Rows(0)(0).ToString()
        Assert.Equal("Queued name", TestDb.Field(Fetch("U", Account("A1", "", strQueued))(1), "AcctName"))
    End Sub

    <Fact>
    Public Sub SetDraftUpdatesTheDraftItWasFetchedFrom()
        TestDb.Fresh()
        Save("NF", Account("A1", "First"))
        Dim strDraft As String = TestDb.Query("SELECT DRAFTID FROM FRW_tDraft").Rows(0)(0).ToString()
        ' GF with the draft's own ID updates that draft in place, leaving one row whose screen
        ' holds the new name.
        Save("GF", Account("A1", "Second", strDraft))
        Assert.Equal(1, TestDb.Query("SELECT * FROM FRW_tDraft").Rows.Count)
        Assert.Contains("Second", CStr(TestDb.Query("SELECT SCRXML FROM FRW_tDraft").Rows(0)(0)))
    End Sub

    <Fact>
    Public Sub DeleteRemovesAnUnapprovedAccountAndRefusesAnApprovedOne()
        TestDb.Fresh()
        Save("NC", Account("A1"))
        ' An account saved without approval is approved, and its delete is refused with V099. Once
        ' Approve is set to N, the delete answers P002 and removes the row.
        Dim arrRet() As String = New OMIntAcctMaster().FnDeleteFrmDB(Req("D", Account("A1")))
        Assert.Equal("V099", TestDb.MsgIds(arrRet(1)))
        TestDb.Execute("UPDATE INT_tAcctMst SET Approve = 'N'")
        arrRet = New OMIntAcctMaster().FnDeleteFrmDB(Req("D", Account("A1")))
        Assert.Equal("P002", TestDb.MsgIds(arrRet(1)))
        Assert.Equal(0, Stored().Rows.Count)
    End Sub

    <Fact>
    Public Sub ClosingTheAccountDatesItsClosure()
        TestDb.Fresh()
        ' Changing the status to Closed sets AcctCloseDt to the session date.
        Dim strReply As String = New OMIntAcctMaster().FnCallFrmUIEvent(Req("M", Account("A1", strStatus:="Closed")), "CBOAcctStatus", "Change")(1)
        Assert.Equal("2026-12-14", TestDb.Field(strReply, "AcctCloseDt"))
    End Sub

    <Fact>
    Public Sub HistoryAndStatusChangeShowTheStoredAddress()
        TestDb.Fresh()
        Save("NC", Account("A1", strAddress:="&lt;NewDataSet&gt;&lt;Table Line1=""MG Road"" STATUS=""I"" /&gt;&lt;/NewDataSet&gt;"))
        Save("MC", Account("A1", "Suspense - Renamed"))
        Dim strHist As String = TestDb.Query("SELECT HistID FROM INT_tAcctMst_H").Rows(0)(0).ToString()
        ' The address saved with the account is read back into TBLCONTROL/Address, both by the
        ' history fetch and by the status-change event.
        Assert.Contains("MG Road", TestDb.Field(Fetch("H", Account("A1", "", strHist))(1), "TBLCONTROL/Address"))
        Dim strReply As String = New OMIntAcctMaster().FnCallFrmUIEvent(Req("M", Account("A1", strStatus:="Closed")), "CBOAcctStatus", "Change")(1)
        Assert.Contains("MG Road", TestDb.Field(strReply, "TBLCONTROL/Address"))
    End Sub

    <Fact>
    Public Sub ListItemGivesTheProducts()
        TestDb.Fresh()
        TestDb.Execute("INSERT INTO GEN_tProduct VALUES ('SUS', 'Suspense')")
        Assert.Equal("Suspense", TestDb.Field(New OMIntAcctMaster().FnRtnListItem("Product", Req("N", Account(""))), "PrdDesc"))
    End Sub

    <Fact>
    Public Sub TaskGroupAppendsARowWhenAsked()
        Dim ds As New DataSet
        ds.ReadXml(New IO.StringReader("<DETAIL><TBLOMTASK><CTLID>X</CTLID><ENABLE/><VISIBLE/><READONLY/><ROWHIDE/><CLEARCTL/><FOCUSTOCTRL/></TBLOMTASK></DETAIL>"))
        ' With IsNewDataRow True, FnTaskGroup appends a second TBLOMTASK row for the control
        ' instead of changing the first. The new row's ENABLE is n.
        Call New OMIntAcctMaster().FnTaskGroup(ds, "TXTAcctName", "n"c, "y"c, IsNewDataRow:=True)
        Assert.Equal(2, ds.Tables("TBLOMTASK").Rows.Count)
        Assert.Equal("n", CStr(ds.Tables("TBLOMTASK").Rows(1)("ENABLE")))
    End Sub

    <Fact>
    Public Sub ChkRtnDSTakesTheStoredScreenKeepingTheKey()
        Dim dsStored As New DataSet
        ' SCRXML holds the escaped screen, as FRW_tDraft or FRW_tUnAuth would. FnChkRtnDS returns
        ' the stored name but keeps HDU_PK_ID 42 from the request.
        dsStored.ReadXml(New IO.StringReader("<NewDataSet><Table><SCRXML>" & Security.SecurityElement.Escape("<DETAIL>" & Account("A1", "Stored") & "</DETAIL>") & "</SCRXML></Table></NewDataSet>"))
        Dim arrRet() As String = New OMIntAcctMaster().FnChkRtnDS(dsStored, Req("G", Account("A1", "", "42")))
        Assert.Equal("-1", arrRet(0))
        Assert.Equal("Stored", TestDb.Field(arrRet(1), "AcctName"))
        Assert.Equal("42", TestDb.Field(arrRet(1), "HDU_PK_ID"))
    End Sub

    <Fact>
    Public Sub ChkRtnDSfrmStrBuildsNoReplyForAFailedFetch()
        ' A failed fetch result {"0", ""} yields a pair of Nothing, with no reply built.
        Dim arrRet() As String = New OMIntAcctMaster().FnChkRtnDSfrmStr({"0", ""}, Req("V", Account("A1")), "V")
        Assert.Null(arrRet(0))
        Assert.Null(arrRet(1))
    End Sub

    <Fact>
    Public Sub AssignToDSFillsEveryRowAndAssignToDS1OneRow()
        Dim ds As New DataSet
        ds.ReadXml(New IO.StringReader("<D><T><A>1</A></T><T><A>2</A></T></D>"))
        ' FnAssignToDS sets column B in both rows. FnAssignToDS1 sets column C only in the row
        ' whose index is passed, so row 1 ends with z while row 0 keeps y.
        Call New OMIntAcctMaster().FnAssignToDS(ds, "B", "x")
        Call New OMIntAcctMaster().FnAssignToDS1(ds, "C", "y", "0")
        Call New OMIntAcctMaster().FnAssignToDS1(ds, "C", "z", "1")
        Assert.Equal("x", CStr(ds.Tables(0).Rows(1)("B")))
        Assert.Equal("z", CStr(ds.Tables(0).Rows(1)("C")))
    End Sub

End Class
