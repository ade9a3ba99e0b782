Imports WELNONO.OM_INTACCTS

Public Class OM_FileReviewupto15lakhsTests

    ''' <summary>
    ''' These are the screen control names for this smaller form; its hidden operator-branch field
    ''' is OprBrID. CtlRequest emits them in this order.
    ''' </summary>
    Private Shared ReadOnly Fields() As String = {"SLNo", "DateOfReview", "LoanNoRefereceNo", "BrID", "PrdID", "AcctID", "NameOfTheParty", "NameOfGuarantor",
        "LSONo", "LoanSanctioned", "DateOFAvailment", "AsOnDate", "BalOs", "TotalDue", "SecurityDetails", "Repaymentperformance", "SubmissonBCSEUC",
        "DateofSubmission", "ComplianceOfLSOconditions", "DateOfPostSanctionVisitbyBranch", "GeneralRemarks", "NewReviewDateOn", "OprBrID"}

    ''' <summary>
    ''' Reuses the request builder of the above-15-lakhs tests with this screen's table and field
    ''' list. That builder is Friend Shared, so it is reachable here.
    ''' </summary>
    Private Shared Function Req(ByVal strTag As String, ByVal strUser As String, ByVal strSlNo As String, ByVal ParamArray arrSet() As String) As String
        Return OM_FileReviewAbove15lakhsTests.CtlRequest(strTag, strUser, "INT_tFileReviewupto15lakhs", "SLNo", strSlNo, Fields, arrSet)
    End Function

    ''' <summary>
    ''' Returns the whole result rather than one row. The delete tests can then check for zero rows,
    ''' and the other tests read Rows(0).
    ''' </summary>
    Private Shared Function Review(ByVal strSlNo As String) As DataTable
        Return TestDb.Query("SELECT * FROM INT_tFileReviewupto15lakhs WHERE SLNo = @S", "@S", strSlNo)
    End Function

    Private Shared Sub Saved(ByVal strSlNo As String)
        ' U1 is the maker of every saved review. Approval is then tested as U2, and the maker
        ' check as U1.
        Call New OM_FileReviewupto15lakhs().FnSetToDB(Req("NC", "U1", strSlNo, "DateOfReview=2026-02-01", "NameOfTheParty=Lakshmi Stores", "LoanSanctioned=900000"), "False")
    End Sub

    <Fact>
    Public Sub InitPage_StampsTheOperatorBranch()
        TestDb.Fresh()
        Dim arrRet() As String = New OM_FileReviewupto15lakhs().FnInitPage(Req("N", "U1", ""))
        Assert.Equal("-1", arrRet(0))
        ' Unlike the other screen, the operator branch comes back in OprBrID, expected as 001 for
        ' U1.
        Assert.Equal("001", TestDb.Field(arrRet(1), "OprBrID"))
    End Sub

    <Fact>
    Public Sub SaveNew_StoresTheReviewAndQueuesIt()
        TestDb.Fresh()
        Saved("3")
        Assert.Equal("Lakshmi Stores", CStr(Review("3").Rows(0)("NameOfTheParty")))
        Assert.Equal("N", CStr(Review("3").Rows(0)("Approve")))
        ' The new review is stored unapproved, and exactly one pending entry with status U is
        ' queued for serial 3.
        Assert.Equal(1, TestDb.Query("SELECT * FROM FRW_tUnAuth WHERE SCRMNVAL = '3' AND STATUS = 'U'").Rows.Count)
    End Sub

    <Fact>
    Public Sub Modify_ChangesTheReview()
        TestDb.Fresh()
        Saved("3")
        ' Only GeneralRemarks carries a value, and the test checks only that column after the
        ' modify.
        Dim arrRet() As String = New OM_FileReviewupto15lakhs().FnSetToDB(Req("MC", "U1", "3", "GeneralRemarks=Regular"), "False")
        Assert.Contains("The record has been modified.", arrRet(1))
        Assert.Equal("Regular", CStr(Review("3").Rows(0)("GeneralRemarks")))
    End Sub

    <Fact>
    Public Sub Approve_ByAnotherUser_ApprovesTheReview()
        TestDb.Fresh()
        Saved("3")
        Dim arrRet() As String = New OM_FileReviewupto15lakhs().FnSetToDB(Req("A", "U2", "3"), "False")
        ' Here the whole message-id list must equal P003 exactly, not just begin with it.
        Assert.Equal("P003", TestDb.MsgIds(arrRet(1)))
        Assert.Equal("Y", CStr(Review("3").Rows(0)("Approve")))
    End Sub

    <Fact>
    Public Sub Approve_ByTheMaker_IsRefusedWithP014()
        TestDb.Fresh()
        Saved("3")
        Dim arrRet() As String = New OM_FileReviewupto15lakhs().FnSetToDB(Req("A", "U1", "3"), "False")
        Assert.Equal("P014", TestDb.MsgIds(arrRet(1)))
        Assert.Equal("N", CStr(Review("3").Rows(0)("Approve")))
    End Sub

    <Fact>
    Public Sub Reject_MarksTheReviewRejectedAndClearsTheQueue()
        TestDb.Fresh()
        Saved("3")
        Dim arrRet() As String = New OM_FileReviewupto15lakhs().FnSetToDB(Req("R", "U2", "3"), "False")
        Assert.Equal("P004", TestDb.MsgIds(arrRet(1)))
        Assert.Equal("R", CStr(Review("3").Rows(0)("Approve")))
        Assert.Equal(0, TestDb.Query("SELECT * FROM FRW_tUnAuth WHERE SCRMNVAL = '3'").Rows.Count)
    End Sub

    <Fact>
    Public Sub FetchNew_GivesTheNextSerialNumber()
        TestDb.Fresh()
        Dim arrRet() As String = New OM_FileReviewupto15lakhs().FnFetchFrmDB(Req("N", "U1", ""))
        ' On a fresh database, the new screen proposes serial number 1.
        Assert.Equal("1", XElement.Parse(arrRet(1)).Element("TBLCONTROL").Element("SLNo").Value)
    End Sub

    <Fact>
    Public Sub FetchForModify_FillsTheScreen()
        TestDb.Fresh()
        Saved("3")
        Dim arrRet() As String = New OM_FileReviewupto15lakhs().FnFetchFrmDB(Req("M", "U1", "3"))
        Assert.Equal("-1", arrRet(0))
        Assert.Equal("900000", TestDb.Field(arrRet(1), "LoanSanctioned"))
    End Sub

    <Fact>
    Public Sub FetchForModify_OfAnUnknownReview_IsRefusedWithV194()
        TestDb.Fresh()
        ' A modify fetch of a serial that is not stored answers status 0 with V194.
        Dim arrRet() As String = New OM_FileReviewupto15lakhs().FnFetchFrmDB(Req("M", "U1", "99"))
        Assert.Equal("0", arrRet(0))
        Assert.Equal("V194", TestDb.MsgIds(arrRet(1)))
    End Sub

    <Fact>
    Public Sub FetchForView_FillsTheScreen()
        TestDb.Fresh()
        Saved("3")
        Dim arrRet() As String = New OM_FileReviewupto15lakhs().FnFetchFrmDB(Req("V", "U1", "3"))
        Assert.Equal("-1", arrRet(0))
        Assert.Equal("2026-02-01", TestDb.Field(arrRet(1), "DateOfReview"))
    End Sub

    <Fact>
    Public Sub FetchPending_ReturnsTheQueuedScreen()
        TestDb.Fresh()
        Saved("3")
        Dim strID As String = CStr(TestDb.Query("SELECT UNAUTHID FROM FRW_tUnAuth WHERE SCRMNVAL = '3'").Rows(0)(0))
        ' The queue id read from FRW_tUnAuth goes in as HDU_PK_ID, so the pending screen is
        ' returned with the saved party name.
        Dim arrRet() As String = New OM_FileReviewupto15lakhs().FnFetchFrmDB(Req("U", "U2", "3", "HDU_PK_ID=" & strID))
        Assert.Equal("Lakshmi Stores", TestDb.Field(arrRet(1), "NameOfTheParty"))
    End Sub

    <Fact>
    Public Sub Delete_RemovesTheReview()
        TestDb.Fresh()
        Saved("3")
        ' Deleting a saved review reports P002 and leaves no row for serial 3.
        Dim arrRet() As String = New OM_FileReviewupto15lakhs().FnDeleteFrmDB(Req("D", "U1", "3"))
        Assert.Equal("P002", TestDb.MsgIds(arrRet(1)))
        Assert.Equal(0, Review("3").Rows.Count)
    End Sub

    <Fact>
    Public Sub Delete_OfAnUnknownReview_IsRefusedWithE001()
        TestDb.Fresh()
        ' Deleting a serial that was never saved is refused with E001.
        Dim arrRet() As String = New OM_FileReviewupto15lakhs().FnDeleteFrmDB(Req("D", "U1", "99"))
        Assert.Equal("E001", TestDb.MsgIds(arrRet(1)))
    End Sub

    <Fact>
    Public Sub ListItem_ListsTheReviews()
        TestDb.Fresh()
        ' The list query must be seeded under the purpose name, or the call has nothing to run.
        TestDb.Execute("INSERT INTO GEN_tListItem (Purpose, ListSQL) VALUES ('FileReviewupto15lakhs', 'SELECT SLNo, NameOfTheParty FROM INT_tFileReviewupto15lakhs')")
        Saved("3")
        Assert.Contains("Lakshmi Stores", New OM_FileReviewupto15lakhs().FnRtnListItem("FileReviewupto15lakhs", Req("N", "U1", "")))
    End Sub

    <Fact>
    Public Sub UIEvent_FillsTheAccountDetails()
        TestDb.Fresh()
        ' The values are positional. The test expects the eighth to fill DateOFAvailment and the
        ' tenth TotalDue when TXTAcctID is left.
        TestDb.Execute("INSERT INTO INT_tLoanAcctDesc VALUES ('001', 'L1', 'A9', 'Lakshmi Stores', 'Gopal', 'LSO/9', '900000', '2025-05-01', '700000', '15000')")
        Dim arrRet() As String = New OM_FileReviewupto15lakhs().FnCallFrmUIEvent(Req("N", "U1", "3", "BrID=001", "PrdID=L1", "AcctID=A9"), "TXTAcctID", "Leave")
        Assert.Equal("-1", arrRet(0))
        Assert.Equal("2025-05-01", TestDb.Field(arrRet(1), "DateOFAvailment"))
        Assert.Equal("15000", TestDb.Field(arrRet(1), "TotalDue"))
    End Sub

    <Fact>
    Public Sub ChildApproval_LeavesTheCallersResultAsItIs()
        Dim ds As New DataSet
        ds.ReadXml(New IO.StringReader("<R><CUS_tShrAcctMst><PrdID>P1</PrdID><AcctID>A1</AcctID></CUS_tShrAcctMst></R>"))
        ' Here the caller's status is 0, and the check is expected to leave it unchanged just as
        ' it leaves -1.
        Dim arrLcl() As String = {"0", "<x/>", ""}
        Assert.Null(New OM_FileReviewupto15lakhs().FnChkChildApproval("U", ds, arrLcl))
        Assert.Equal({"0", "<x/>", ""}, arrLcl)
    End Sub

    <Fact>
    Public Sub TaskMember_HidesTheMemberFieldsOfANonMember()
        Dim ds As New DataSet
        ds.Tables.Add("TBLOMTASK")
        ' For a non-member with H, the row at index 1 is expected to be TXTAltID, hidden by
        ' ROWHIDE y.
        Call New OM_FileReviewupto15lakhs().FntaskMember(ds, "NonMem", "H")
        Assert.Equal("TXTAltID", CStr(ds.Tables("TBLOMTASK").Rows(1)("CTLID")))
        Assert.Equal("y", CStr(ds.Tables("TBLOMTASK").Rows(1)("ROWHIDE")))
    End Sub

    <Fact>
    Public Sub Task_ForAnIndividual_EnablesItsFields()
        Dim ds As New DataSet
        ds.Tables.Add("TBLOMTASK")
        Dim objOM As New OM_FileReviewupto15lakhs()
        objOM.FntaskMember(ds, "", "")
        ' For an individual (I), rows 1 and 3 are expected to be TXTConstCode and CBOEducation.
        ' CBOEducation's ENABLE is set to y.
        objOM.Fntask(ds, "AM", "I")
        Assert.Equal("TXTConstCode", CStr(ds.Tables("TBLOMTASK").Rows(1)("CTLID")))
        Assert.Equal("CBOEducation", CStr(ds.Tables("TBLOMTASK").Rows(3)("CTLID")))
        Assert.Equal("y", CStr(ds.Tables("TBLOMTASK").Rows(3)("ENABLE")))
    End Sub

    <Fact>
    Public Sub TaskGroup_LeavesAnOmittedFlagEmpty()
        Dim ds As New DataSet
        ds.Tables.Add("TBLOMTASK")
        Dim objOM As New OM_FileReviewupto15lakhs()
        objOM.FntaskMember(ds, "", "")
        ' Only ENABLE and IsNewDataRow are given. The omitted VISIBLE flag is expected to come out
        ' as an empty string, not as n.
        objOM.FnTaskGroup(ds, "TXTSLNo", "y"c, IsNewDataRow:=True)
        Assert.Equal("y", CStr(ds.Tables("TBLOMTASK").Rows(1)("ENABLE")))
        Assert.Equal("", CStr(ds.Tables("TBLOMTASK").Rows(1)("VISIBLE")))
    End Sub

    <Fact>
    Public Sub SeqNoGen_GivesOneOnTheFirstCall()
        TestDb.Fresh()
        ' The first call for a sequence on a fresh database is expected to return 1.
        Assert.Equal("1", New OM_FileReviewupto15lakhs().FnSeqNoGen("SEQ", "SeirallNumber", ""))
    End Sub

End Class
