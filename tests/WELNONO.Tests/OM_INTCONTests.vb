Imports WELNONO.OM_INTACCTS

Public Class OM_INTCONTests

    Private Const Tables As String = "<CRT_tInterest_Concession><SI_No>{0}</SI_No><Date_Of_Receipt>2026-12-01</Date_Of_Receipt><LA_NO>LA3</LA_NO><Branch>{3}</Branch>" &
        "<Account_No>ML-8</Account_No><Name_Of_The_Party>{1}</Name_Of_The_Party><Name_Of_The_Gurantor>V. Shah</Name_Of_The_Gurantor><Loan_Amount>400000</Loan_Amount>" &
        "<Amount_Waived>15000</Amount_Waived><Interest_Consession_Yield>0.5</Interest_Consession_Yield><Date_Of_Sanction>2026-12-03</Date_Of_Sanction>" &
        "<Total_Amount_Collected>385000</Total_Amount_Collected><Remarks></Remarks></CRT_tInterest_Concession>" &
        "<TBLCONTROL><OprBrID></OprBrID></TBLCONTROL><TBLCONTROLDEF><HDU_PK_ID>{2}</HDU_PK_ID></TBLCONTROLDEF>"

    Public Sub New()
        TestDb.Fresh()
        TestDb.Execute("INSERT INTO GEN_tBranch (BrID, BrName) VALUES ('001', 'Main branch')")
    End Sub

    Private Shared Function Req(ByVal strTag As String, ByVal strUser As String, Optional ByVal strSlNo As String = "1", Optional ByVal strName As String = "J. Kurian",
                                Optional ByVal strPK As String = "0", Optional ByVal strBranch As String = "001") As String
        Return TestDb.Request(strTag, strUser, String.Format(Tables, strSlNo, strName, strPK, strBranch), "INTCON", "INTCON")
    End Function

    Private Shared Function Save(ByVal strTag As String, ByVal strUser As String, Optional ByVal strSlNo As String = "1", Optional ByVal strName As String = "J. Kurian",
                                 Optional ByVal strBranch As String = "001") As String()
        Return New OM_INTCON().FnSetToDB(Req(strTag, strUser, strSlNo, strName, "0", strBranch), "")
    End Function

    Private Shared Function Stored(ByVal strCol As String) As String
        Return CStr(TestDb.Query("SELECT " & strCol & " FROM CRT_tInterest_Concession WHERE SI_No = '1'").Rows(0)(0))
    End Function

    <Fact>
    Public Sub InitPage_ReturnsTheScreen()
        Dim arrRet() As String = New OM_INTCON().FnInitPage(Req("N", "MAKER"))
        Assert.Equal("-1", arrRet(0))
        Assert.Equal("J. Kurian", TestDb.Field(arrRet(1), "Name_Of_The_Party"))
    End Sub

    <Fact>
    Public Sub NewRecord_ShowsTheNextSerialNumber()
        Dim arrRet() As String = New OM_INTCON().FnFetchFrmDB(Req("N", "MAKER", ""), False)
        Assert.Equal("-1", arrRet(0))
        Assert.Equal("1", TestDb.Field(arrRet(1), "SI_No"))
    End Sub

    <Fact>
    Public Sub SaveNew_StoresTheRecordAndQueuesItForApproval()
        Assert.Equal("P006", TestDb.MsgIds(Save("NC", "MAKER")(1)))
        Assert.Equal("N", Stored("Approve"))
        Assert.Equal(1, TestDb.Query("SELECT * FROM FRW_tUnAuth WHERE MNUID = 'INTCON' AND SCRMNVAL = '1' AND STATUS = 'U'").Rows.Count)
    End Sub

    <Fact>
    Public Sub SaveNew_UnknownBranchIsRefused()
        Assert.Equal("V012", TestDb.MsgIds(Save("NC", "MAKER", "1", "J. Kurian", "999")(1)))
        Assert.Equal(0, TestDb.Query("SELECT * FROM CRT_tInterest_Concession").Rows.Count)
    End Sub

    <Fact>
    Public Sub View_ShowsTheSavedRecord()
        Save("NC", "MAKER")
        Dim arrRet() As String = New OM_INTCON().FnFetchFrmDB(Req("V", "CHECKER", "1", ""), False)
        Assert.Equal("-1", arrRet(0))
        Assert.Equal("J. Kurian", TestDb.Field(arrRet(1), "Name_Of_The_Party"))
        Assert.Equal("U", TestDb.Field(arrRet(1), "evRecStatus"))
    End Sub

    <Fact>
    Public Sub View_UnknownSerialNumberIsRefused()
        Dim arrRet() As String = New OM_INTCON().FnFetchFrmDB(Req("V", "CHECKER", "9"), False)
        Assert.Equal("1", arrRet(0))
        Assert.Equal("P019", TestDb.MsgIds(arrRet(1)))
    End Sub

    <Fact>
    Public Sub FetchForModify_LoadsTheRecord()
        Save("NC", "MAKER")
        Dim arrRet() As String = New OM_INTCON().FnFetchFrmDB(Req("M", "MAKER", "1", ""), False)
        Assert.Equal("-1", arrRet(0))
        Assert.Equal("J. Kurian", TestDb.Field(arrRet(1), "Name_Of_The_Party"))
    End Sub

    <Fact>
    Public Sub FetchForModify_UnknownSerialNumberIsRefused()
        Dim arrRet() As String = New OM_INTCON().FnFetchFrmDB(Req("M", "MAKER", "9"), False)
        Assert.Equal("0", arrRet(0))
        Assert.Equal("V015", TestDb.MsgIds(arrRet(1)))
    End Sub

    <Fact>
    Public Sub Modify_ChangesTheRecordAndTheQueuedCopy()
        Save("NC", "MAKER")
        Assert.Equal("P001", TestDb.MsgIds(Save("MC", "MAKER", "1", "S. Iyer")(1)))
        Assert.Equal("S. Iyer", Stored("Name_Of_The_Party"))
        Assert.Contains("S. Iyer", CStr(TestDb.Query("SELECT SCRXML FROM FRW_tUnAuth WHERE STATUS = 'U'").Rows(0)(0)))
    End Sub

    <Fact>
    Public Sub Modify_UnknownSerialNumberIsNotReportedAsModified()
        Assert.Equal("", TestDb.MsgIds(Save("MC", "MAKER", "9")(1)))
    End Sub

    <Fact>
    Public Sub Approve_ByAnotherUserApprovesTheRecord()
        Save("NC", "MAKER")
        Assert.StartsWith("P003", TestDb.MsgIds(Save("A", "CHECKER")(1)))
        Assert.Equal("Y", Stored("Approve"))
        Assert.Equal(0, TestDb.Query("SELECT * FROM FRW_tUnAuth WHERE STATUS = 'U'").Rows.Count)
    End Sub

    <Fact>
    Public Sub Approve_ByTheMakerIsRefused()
        Save("NC", "MAKER")
        Assert.Equal("P014", TestDb.MsgIds(Save("A", "MAKER")(1)))
        Assert.Equal("N", Stored("Approve"))
    End Sub

    <Fact>
    Public Sub Reject_MarksTheQueuedEntryRejected()
        Save("NC", "MAKER")
        Assert.Equal("P004", TestDb.MsgIds(Save("R", "CHECKER")(1)))
        Assert.Equal(1, TestDb.Query("SELECT * FROM FRW_tUnAuth WHERE STATUS = 'R'").Rows.Count)
    End Sub

    <Fact>
    Public Sub Reject_WithNothingPendingAnswersWithError()
        Assert.Equal("E002", TestDb.MsgIds(Save("R", "CHECKER", "9")(1)))
    End Sub

    <Fact>
    Public Sub Delete_RemovesTheQueuedEntriesOfTheCustomer()
        RegisterCases.QueueCustomerEntry("INTCON")
        Dim arrRet() As String = New OM_INTCON().FnDeleteFrmDB(RegisterCases.CustomerDeleteRequest("INTCON"))
        Assert.Equal("-1", arrRet(0))
        Assert.Equal("P002", TestDb.MsgIds(arrRet(1)))
        Assert.Equal(0, TestDb.Query("SELECT * FROM FRW_tUnAuth").Rows.Count)
    End Sub

    <Fact>
    Public Sub FetchQueued_ShowsTheQueuedCopy()
        Save("NC", "MAKER")
        Dim strPK As String = CStr(TestDb.Query("SELECT UNAUTHID FROM FRW_tUnAuth").Rows(0)(0))
        Dim arrRet() As String = New OM_INTCON().FnFetchFrmDB(Req("U", "CHECKER", "1", "", strPK), False)
        Assert.Equal("-1", arrRet(0))
        Assert.Equal("J. Kurian", TestDb.Field(arrRet(1), "Name_Of_The_Party"))
    End Sub

    <Fact>
    Public Sub ListItem_ListsTheBranches()
        Assert.Equal("Main branch", TestDb.Field(New OM_INTCON().FnRtnListItem("Branch", Req("V", "MAKER")), "BrName"))
    End Sub

    <Fact>
    Public Sub CustomerTypeEvent_LaysOutTheMemberFields()
        Dim lstCtl As List(Of String) = RegisterCases.CustomerTypeEvent(New OM_INTCON())
        Assert.Contains("TXTPrdID", lstCtl)
        Assert.Contains("CBOEducation", lstCtl)
    End Sub

    <Fact>
    Public Sub SeqNoGen_StartsANewSequenceAtOne()
        Assert.Equal("1", New OM_INTCON().FnSeqNoGen("TESTSEQ", "SINOINTC", ""))
    End Sub

    <Fact>
    Public Sub TaskGroup_AppendsOrOverwritesTheLastRow()
        Dim dt As DataTable = RegisterCases.TaskGroupRows(New OM_INTCON())
        Assert.Equal(1, dt.Rows.Count)
        Assert.Equal("TXTB", CStr(dt.Rows(0)("CTLID")))
    End Sub

    <Fact>
    Public Sub ChkChildApproval_KeepsTheRefusalPassedIn()
        Assert.Equal("0", RegisterCases.ChildApproval(New OM_INTCON()))
    End Sub

End Class
