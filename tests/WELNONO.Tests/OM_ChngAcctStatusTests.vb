Imports WELNONO.INTACCTS.OM

''' <summary>
''' Each test drives a new OM_ChngAcctStatus entry point directly and starts from TestDb.Fresh(), so
''' it sees only the rows it seeds itself.
''' </summary>
Public Class OM_ChngAcctStatusTests

    ''' <summary>
    ''' Builds the request tables for account 001/IA/1002 with the given status. strKey goes into
    ''' TBLCONTROLDEF/HDU_PK_ID: the history, queue and draft tests pass the id of the row to read
    ''' (HstID, UNAUTHID, DRAFTID), and the rest leave "0".
    ''' </summary>
    Private Shared Function Acct(ByVal strStatus As String, Optional ByVal strKey As String = "0") As String
        Return "<INT_tAcctMst><BrID>001</BrID><PrdID>IA</PrdID><AcctID>1002</AcctID><AcctName>Sundry</AcctName><AcctStatus>" & strStatus &
            "</AcctStatus><AcctOpenDt></AcctOpenDt><AcctCloseDt></AcctCloseDt><Freezed>N</Freezed><FreezedDt></FreezedDt></INT_tAcctMst><TBLCONTROLDEF><HDU_PK_ID>" & strKey & "</HDU_PK_ID></TBLCONTROLDEF>"
    End Function

    ''' <summary>
    ''' Seeds the master row under the same branch, product and account ids that Acct sends, so key
    ''' lookups find it. The branch and product rows are what the view reads back as DBrID "Main
    ''' branch" and DPrdID "Internal account".
    ''' </summary>
    Private Shared Sub SeedAccount(ByVal strStatus As String)
        TestDb.Execute("INSERT INTO INT_tAcctMst (BrID, PrdID, AcctID, AcctName, AcctStatus, Freezed) VALUES ('001', 'IA', '1002', 'Sundry', @St, 'N')", "@St", strStatus)
        TestDb.Execute("INSERT INTO GEN_tBranch (BrID, BrName) VALUES ('001', 'Main branch')")
        TestDb.Execute("INSERT INTO GEN_tProduct (PrdID, PrdDesc) VALUES ('IA', 'Internal account')")
    End Sub

    <Fact>
    Public Sub InitPage_SetsBranches()
        TestDb.Fresh()
        ' The request's branch is "007" while OprBrID is blank, so both BrID and OprBrID in the
        ' reply must come from the request's branch.
        Dim arrRet() As String = New OM_ChngAcctStatus().FnInitPage(TestDb.Request("N", "u1", Acct("") & "<TBLCONTROL><OprBrID></OprBrID></TBLCONTROL>", strBr:="007"))
        Assert.Equal("-1", arrRet(0))
        Assert.Equal("007", TestDb.Field(arrRet(1), "BrID"))
        Assert.Equal("007", TestDb.Field(arrRet(1), "OprBrID"))
    End Sub

    <Fact>
    Public Sub View_ReadsAccountWithDescriptions()
        TestDb.Fresh()
        SeedAccount("Open")
        ' The request carries a blank status, so the "Open" in the reply can only come from the
        ' seeded row. The same reply carries task SelAccOpen and record status A.
        Dim arrRet() As String = New OM_ChngAcctStatus().FnFetchFrmDB(TestDb.Request("V", "u1", Acct("")))
        Assert.Equal("-1", arrRet(0))
        Assert.Equal("Open", TestDb.Field(arrRet(1), "AcctStatus"))
        Assert.Equal("Main branch", TestDb.Field(arrRet(1), "DBrID"))
        Assert.Equal("Internal account", TestDb.Field(arrRet(1), "DPrdID"))
        Assert.Equal("SelAccOpen", TestDb.Field(arrRet(1), "evTASKNAME"))
        Assert.Equal("A", TestDb.Field(arrRet(1), "evRecStatus"))
    End Sub

    <Fact>
    Public Sub View_UnknownAccount_IsRefusedWithP019()
        TestDb.Fresh()
        ' No account row exists, so the view answers status "0" with message P019.
        Dim arrRet() As String = New OM_ChngAcctStatus().FnFetchFrmDB(TestDb.Request("V", "u1", Acct("")))
        Assert.Equal("0", arrRet(0))
        Assert.Equal("P019", TestDb.MsgIds(arrRet(1)))
    End Sub

    <Fact>
    Public Sub Modify_ClosedAccount_IsRefusedWithP009()
        TestDb.Fresh()
        SeedAccount("Closed")
        ' The account exists but is Closed, and a fetch for modification of it is refused with
        ' P009.
        Dim arrRet() As String = New OM_ChngAcctStatus().FnFetchFrmDB(TestDb.Request("M", "u1", Acct("")))
        Assert.Equal("0", arrRet(0))
        Assert.Equal("P009", TestDb.MsgIds(arrRet(1)))
    End Sub

    <Fact>
    Public Sub ModifyConfirm_ChangesStatusAndKeepsHistory()
        TestDb.Fresh()
        SeedAccount("Open")
        ' The request says Closed while the stored row is Open. Afterwards the master holds Closed
        ' with LstModBy u1, and the history table holds the earlier Open state.
        Dim arrRet() As String = New OM_ChngAcctStatus().FnSetToDB(TestDb.Request("MC", "u1", Acct("Closed")), False)
        Assert.Equal("-1", arrRet(0))
        Dim dt As DataTable = TestDb.Query("SELECT AcctStatus, LstModBy FROM INT_tAcctMst WHERE AcctID = '1002'")
        Assert.Equal("Closed", CStr(dt.Rows(0)("AcctStatus")))
        Assert.Equal("u1", CStr(dt.Rows(0)("LstModBy")))
        Assert.Equal("Open", CStr(TestDb.Query("SELECT AcctStatus FROM INT_tAcctMstHst").Rows(0)(0)))
    End Sub

    <Fact>
    Public Sub NewConfirm_ChangesStatusApprovedAutomatically()
        TestDb.Fresh()
        SeedAccount("Open")
        ' Tag NC on an already stored account still changes its status, and it marks the row
        ' approved (Y) with CrtdBy u1, with no checker step in between.
        Dim arrRet() As String = New OM_ChngAcctStatus().FnSetToDB(TestDb.Request("NC", "u1", Acct("Closed")), False)
        Assert.Equal("-1", arrRet(0))
        Dim dt As DataTable = TestDb.Query("SELECT AcctStatus, Approve, CrtdBy FROM INT_tAcctMst WHERE AcctID = '1002'")
        Assert.Equal("Closed", CStr(dt.Rows(0)("AcctStatus")))
        Assert.Equal("Y", CStr(dt.Rows(0)("Approve")))
        Assert.Equal("u1", CStr(dt.Rows(0)("CrtdBy")))
    End Sub

    <Fact>
    Public Sub ModifyConfirm_UnknownAccount_RollsBackWithV017()
        TestDb.Fresh()
        ' With no account to modify, the reply is status "0" with V017, and the history table
        ' stays empty, so nothing written along the way survives.
        Dim arrRet() As String = New OM_ChngAcctStatus().FnSetToDB(TestDb.Request("MC", "u1", Acct("Closed")), False)
        Assert.Equal("0", arrRet(0))
        Assert.Equal("V017", TestDb.MsgIds(arrRet(1)))
        Assert.Equal(0, TestDb.Query("SELECT * FROM INT_tAcctMstHst").Rows.Count)
    End Sub

    <Fact>
    Public Sub History_ReadsEarlierState()
        TestDb.Fresh()
        SeedAccount("Open")
        ' The reply is discarded. The modification leaves one history row, whose HstID is then
        ' sent with tag H; the reply shows Open, the state before the change, not the current
        ' Closed.
        Call New OM_ChngAcctStatus().FnSetToDB(TestDb.Request("MC", "u1", Acct("Closed")), False)
        Dim strHstID As String = TestDb.Query("SELECT HstID FROM INT_tAcctMstHst").Rows(0)(0).ToString()
        Dim arrRet() As String = New OM_ChngAcctStatus().FnFetchFrmDB(TestDb.Request("H", "u1", Acct("", strHstID)))
        Assert.Equal("-1", arrRet(0))
        Assert.Equal("Open", TestDb.Field(arrRet(1), "AcctStatus"))
    End Sub

    <Fact>
    Public Sub QueueView_ReadsPendingEntry()
        TestDb.Fresh()
        ' The queued copy wraps Acct("Closed") in DETAIL, and SCRMNVAL joins the account key with
        ' '|'. Tag U with the UNAUTHID as key shows the queued Closed with record status U.
        TestDb.Execute("INSERT INTO FRW_tUnAuth (SCRXML, MNUID, SCRMNVAL, OPRBRID, CRTDBY) VALUES (@X, 'M1', '001|IA|1002', '001', 'maker')", "@X", "<DETAIL>" & Acct("Closed") & "</DETAIL>")
        Dim strID As String = TestDb.Query("SELECT UNAUTHID FROM FRW_tUnAuth").Rows(0)(0).ToString()
        Dim arrRet() As String = New OM_ChngAcctStatus().FnFetchFrmDB(TestDb.Request("U", "u1", Acct("", strID)))
        Assert.Equal("-1", arrRet(0))
        Assert.Equal("Closed", TestDb.Field(arrRet(1), "AcctStatus"))
        Assert.Equal("U", TestDb.Field(arrRet(1), "evRecStatus"))
    End Sub

    <Fact>
    Public Sub DraftView_ReadsDraft()
        TestDb.Fresh()
        ' Tag G opens the draft by its DRAFTID, and the reply echoes that id back in HDU_PK_ID.
        TestDb.Execute("INSERT INTO FRW_tDraft (SCRXML, MNUID, SCRMNVAL, CRTDBY) VALUES (@X, 'M1', '001|IA|1002', 'u1')", "@X", "<DETAIL>" & Acct("Closed") & "</DETAIL>")
        Dim strID As String = TestDb.Query("SELECT DRAFTID FROM FRW_tDraft").Rows(0)(0).ToString()
        Dim arrRet() As String = New OM_ChngAcctStatus().FnFetchFrmDB(TestDb.Request("G", "u1", Acct("", strID)))
        Assert.Equal("-1", arrRet(0))
        Assert.Equal("Closed", TestDb.Field(arrRet(1), "AcctStatus"))
        Assert.Equal(strID, TestDb.Field(arrRet(1), "HDU_PK_ID"))
    End Sub

    <Fact>
    Public Sub Approve_WritesQueuedStatus()
        TestDb.Fresh()
        SeedAccount("Open")
        ' The queue holds Closed while the approval request says Open, and the master ends up
        ' Closed. So approval writes the queued copy, takes CrtdBy from the entry's CRTDBY
        ' ("maker"), sets LstApprvdBy to the approver, deletes the entry and answers P003.
        TestDb.Execute("INSERT INTO FRW_tUnAuth (SCRXML, MNUID, SCRMNVAL, OPRBRID, CRTDBY) VALUES (@X, 'M1', '001|IA|1002', '001', 'maker')", "@X", "<DETAIL>" & Acct("Closed") & "</DETAIL>")
        Dim arrRet() As String = New OM_ChngAcctStatus().FnSetToDB(TestDb.Request("A", "checker", Acct("Open")), False)
        Assert.Equal("-1", arrRet(0))
        Assert.Equal("P003", TestDb.MsgIds(arrRet(1)))
        Dim dt As DataTable = TestDb.Query("SELECT AcctStatus, CrtdBy, LstApprvdBy FROM INT_tAcctMst")
        Assert.Equal("Closed", CStr(dt.Rows(0)("AcctStatus")))
        Assert.Equal("maker", CStr(dt.Rows(0)("CrtdBy")))
        Assert.Equal("checker", CStr(dt.Rows(0)("LstApprvdBy")))
        Assert.Equal(0, TestDb.Query("SELECT * FROM FRW_tUnAuth").Rows.Count)
    End Sub

    <Fact>
    Public Sub Approve_ByMaker_CommitsNothingWithP014()
        TestDb.Fresh()
        SeedAccount("Open")
        TestDb.Execute("INSERT INTO FRW_tUnAuth (SCRXML, MNUID, SCRMNVAL, OPRBRID, CRTDBY) VALUES (@X, 'M1', '001|IA|1002', '001', 'maker')", "@X", "<DETAIL>" & Acct("Closed") & "</DETAIL>")
        ' The approver is the entry's own CRTDBY, so the reply is P014; the master stays Open and
        ' the queue entry keeps status U.
        Dim arrRet() As String = New OM_ChngAcctStatus().FnSetToDB(TestDb.Request("A", "maker", Acct("Open")), False)
        Assert.Equal("P014", TestDb.MsgIds(arrRet(1)))
        Assert.Equal("Open", CStr(TestDb.Query("SELECT AcctStatus FROM INT_tAcctMst").Rows(0)(0)))
        Assert.Equal("U", CStr(TestDb.Query("SELECT STATUS FROM FRW_tUnAuth").Rows(0)(0)))
    End Sub

    <Fact>
    Public Sub Reject_MarksQueueEntryAndKeepsSubmittedStatus()
        TestDb.Fresh()
        SeedAccount("Closed")
        TestDb.Execute("INSERT INTO FRW_tUnAuth (SCRXML, MNUID, SCRMNVAL, OPRBRID, CRTDBY) VALUES (@X, 'M1', '001|IA|1002', '001', 'maker')", "@X", "<DETAIL>" & Acct("Open") & "</DETAIL>")
        ' Rejection answers P004 and marks the queue entry R. The stored Closed stays, and the
        ' queued Open is never applied.
        Dim arrRet() As String = New OM_ChngAcctStatus().FnSetToDB(TestDb.Request("R", "checker", Acct("Closed")), False)
        Assert.Equal("-1", arrRet(0))
        Assert.Equal("P004", TestDb.MsgIds(arrRet(1)))
        Assert.Equal("R", CStr(TestDb.Query("SELECT STATUS FROM FRW_tUnAuth").Rows(0)(0)))
        Assert.Equal("Closed", CStr(TestDb.Query("SELECT AcctStatus FROM INT_tAcctMst").Rows(0)(0)))
    End Sub

    <Fact>
    Public Sub UIEvent_ClosedStatus_StampsCloseDate()
        TestDb.Fresh()
        ' Choosing Closed in CBOAcctStatus switches the task to SelAccClosed and fills AcctCloseDt
        ' with the date the test expects.
        Dim arrRet() As String = New OM_ChngAcctStatus().FnCallFrmUIEvent(TestDb.Request("M", "u1", Acct("Closed")), "CBOAcctStatus", "onchange")
        Assert.Equal("-1", arrRet(0))
        Assert.Equal("SelAccClosed", TestDb.Field(arrRet(1), "evTASKNAME"))
        Assert.Equal("2026-12-14", TestDb.Field(arrRet(1), "AcctCloseDt"))
    End Sub

    <Fact>
    Public Sub ListItem_AccountStatuses()
        TestDb.Fresh()
        ' Assert.Equal on arrays checks order too, so list ACS must give exactly Open then Closed.
        Dim strList As String = New OM_ChngAcctStatus().FnRtnListItem("ACS", TestDb.Request("N", "u1", Acct("")))
        Assert.Equal({"Open", "Closed"}, XElement.Parse(strList).Descendants("AcctStatus").Select(Function(x) x.Value).ToArray())
    End Sub

End Class
