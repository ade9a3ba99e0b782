Imports WELNONO.OM_INTACCTS

Public Class OM_RephaseRegTests

    Private Const Tables As String = "<CRT_tRephaseReg><SI_No>{0}</SI_No><LANo>LA9</LANo><Branch_Id>001</Branch_Id><Product_Name>Agri term loan</Product_Name>" &
        "<Loan_Acc_No>AT-12</Loan_Acc_No><Name_Of_The_Borrower>{1}</Name_Of_The_Borrower><As_On_Date>2026-12-01</As_On_Date><Org_Sanction_Amt>300000</Org_Sanction_Amt>" &
        "<Prin_Bal_OutStanding>210000</Prin_Bal_OutStanding><Org_Repay_Period>60</Org_Repay_Period><Amt_Rephased>90000</Amt_Rephased>" &
        "<Dat_Of_Rephasement>2026-12-05</Dat_Of_Rephasement><Rephase_Period>24</Rephase_Period><Rat_Of_Int_Rephase>11.5</Rat_Of_Int_Rephase>" &
        "<Int_Penalty_Chages_Paid>Yes</Int_Penalty_Chages_Paid><Reason_Rephase>Crop failure</Reason_Rephase><Manager_Provide_Loan>P. Nair</Manager_Provide_Loan></CRT_tRephaseReg>" &
        "<TBLCONTROL><OprBrID></OprBrID></TBLCONTROL><TBLCONTROLDEF><HDU_PK_ID>{2}</HDU_PK_ID></TBLCONTROLDEF>"

    Public Sub New()
        TestDb.Fresh()
    End Sub

    Private Shared Function Req(ByVal strTag As String, ByVal strUser As String, Optional ByVal strSlNo As String = "1", Optional ByVal strName As String = "K. Rao", Optional ByVal strPK As String = "0") As String
        Return TestDb.Request(strTag, strUser, String.Format(Tables, strSlNo, strName, strPK), "REPHASE", "REPHASE")
    End Function

    Private Shared Function Save(ByVal strTag As String, ByVal strUser As String, Optional ByVal strSlNo As String = "1", Optional ByVal strName As String = "K. Rao") As String()
        Return New OM_RephaseReg().FnSetToDB(Req(strTag, strUser, strSlNo, strName), "")
    End Function

    Private Shared Function Stored(ByVal strCol As String) As String
        Return CStr(TestDb.Query("SELECT " & strCol & " FROM CRT_tRephaseReg WHERE SI_No = '1'").Rows(0)(0))
    End Function

    <Fact>
    Public Sub InitPage_TakesTheSessionBranch()
        Dim arrRet() As String = New OM_RephaseReg().FnInitPage(Req("N", "MAKER"))
        Assert.Equal("-1", arrRet(0))
        Assert.Equal("001", TestDb.Field(arrRet(1), "OprBrID"))
    End Sub

    <Fact>
    Public Sub NewRecord_ShowsTheNextSerialNumber()
        Dim arrRet() As String = New OM_RephaseReg().FnFetchFrmDB(Req("N", "MAKER", ""), False)
        Assert.Equal("-1", arrRet(0))
        Assert.Equal("1", TestDb.Field(arrRet(1), "SI_No"))
    End Sub

    <Fact>
    Public Sub SaveNew_StoresTheRecordAndQueuesItForApproval()
        Assert.Equal("P020", TestDb.MsgIds(Save("NC", "MAKER")(1)))
        Assert.Equal("N", Stored("Approve"))
        Assert.Equal(1, TestDb.Query("SELECT * FROM FRW_tUnAuth WHERE MNUID = 'REPHASE' AND SCRMNVAL = '1' AND STATUS = 'U'").Rows.Count)
    End Sub

    <Fact>
    Public Sub SaveNew_TakenSerialNumberIsNotSaved()
        Save("NC", "MAKER")
        Dim arrRet() As String = Save("NC", "MAKER", "1", "Other")
        Assert.Equal(New WELNONOFRW.FRW.TTDeveloper.StrManip().FNReadResource("P006"), TestDb.Field(arrRet(1), "MSGTEXT"))
        Assert.Equal("K. Rao", Stored("Name_Of_The_Borrower"))
    End Sub

    <Fact>
    Public Sub View_ShowsTheSavedRecord()
        Save("NC", "MAKER")
        Dim arrRet() As String = New OM_RephaseReg().FnFetchFrmDB(Req("V", "CHECKER", "1", ""), False)
        Assert.Equal("-1", arrRet(0))
        Assert.Equal("K. Rao", TestDb.Field(arrRet(1), "Name_Of_The_Borrower"))
    End Sub

    <Fact>
    Public Sub View_UnknownSerialNumberIsRefused()
        Dim arrRet() As String = New OM_RephaseReg().FnFetchFrmDB(Req("V", "CHECKER", "9"), False)
        Assert.Equal("1", arrRet(0))
        Assert.Equal("P019", TestDb.MsgIds(arrRet(1)))
    End Sub

    <Fact>
    Public Sub FetchForModify_LoadsTheRecord()
        Save("NC", "MAKER")
        Dim arrRet() As String = New OM_RephaseReg().FnFetchFrmDB(Req("M", "MAKER", "1", ""), False)
        Assert.Equal("-1", arrRet(0))
        Assert.Equal("K. Rao", TestDb.Field(arrRet(1), "Name_Of_The_Borrower"))
    End Sub

    <Fact>
    Public Sub FetchForModify_UnknownSerialNumberIsRefused()
        Dim arrRet() As String = New OM_RephaseReg().FnFetchFrmDB(Req("M", "MAKER", "9"), False)
        Assert.Equal("0", arrRet(0))
        Assert.Equal("V194", TestDb.MsgIds(arrRet(1)))
    End Sub

    <Fact>
    Public Sub Modify_ChangesTheRecordAndQueuesIt()
        Save("NC", "MAKER")
        Assert.Equal("P001", TestDb.MsgIds(Save("MC", "MAKER", "1", "S. Iyer")(1)))
        Assert.Equal("S. Iyer", Stored("Name_Of_The_Borrower"))
        Assert.Contains("S. Iyer", CStr(TestDb.Query("SELECT SCRXML FROM FRW_tUnAuth WHERE STATUS = 'U'").Rows(0)(0)))
    End Sub

    <Fact>
    Public Sub Approve_ByAnotherUserApprovesTheRecord()
        Save("NC", "MAKER")
        Assert.StartsWith("P003", TestDb.MsgIds(Save("A", "CHECKER")(1)))
        Assert.Equal("Y", Stored("Approve"))
        Assert.Equal(0, TestDb.Query("SELECT * FROM FRW_tUnAuth").Rows.Count)
    End Sub

    <Fact>
    Public Sub Approve_ByTheMakerLeavesTheRecordUnapproved()
        Save("NC", "MAKER")
        Assert.Equal("", TestDb.MsgIds(Save("A", "MAKER")(1)))
        Assert.Equal("N", Stored("Approve"))
    End Sub

    <Fact>
    Public Sub Reject_MarksTheRecordAndClearsTheQueue()
        Save("NC", "MAKER")
        Assert.Equal("P004", TestDb.MsgIds(Save("R", "CHECKER")(1)))
        Assert.Equal("R", Stored("Approve"))
        Assert.Equal(0, TestDb.Query("SELECT * FROM FRW_tUnAuth").Rows.Count)
    End Sub

    <Fact>
    Public Sub Reject_UnknownSerialNumberAnswersWithError()
        Assert.Equal("E001", TestDb.MsgIds(Save("R", "CHECKER", "9")(1)))
    End Sub

    <Fact>
    Public Sub Delete_RemovesTheRecord()
        Save("NC", "MAKER")
        Assert.Equal("P002", TestDb.MsgIds(New OM_RephaseReg().FnDeleteFrmDB(Req("D", "MAKER"))(1)))
        Assert.Equal(0, TestDb.Query("SELECT * FROM CRT_tRephaseReg").Rows.Count)
        Assert.Equal("E001", TestDb.MsgIds(New OM_RephaseReg().FnDeleteFrmDB(Req("D", "MAKER"))(1)))
    End Sub

    <Fact>
    Public Sub FetchQueued_ShowsTheQueuedCopy()
        Save("NC", "MAKER")
        Dim strPK As String = CStr(TestDb.Query("SELECT UNAUTHID FROM FRW_tUnAuth").Rows(0)(0))
        Dim arrRet() As String = New OM_RephaseReg().FnFetchFrmDB(Req("U", "CHECKER", "1", "", strPK), False)
        Assert.Equal("-1", arrRet(0))
        Assert.Equal("K. Rao", TestDb.Field(arrRet(1), "Name_Of_The_Borrower"))
    End Sub

    <Fact>
    Public Sub ListItem_ListsTheBranches()
        Assert.Equal("Main branch", RegisterCases.BranchList(New OM_RephaseReg(), Req("V", "MAKER")))
    End Sub

    <Fact>
    Public Sub CustomerTypeEvent_LaysOutTheMemberFields()
        Dim lstCtl As List(Of String) = RegisterCases.CustomerTypeEvent(New OM_RephaseReg())
        Assert.Contains("TXTPrdID", lstCtl)
        Assert.Contains("CBOEducation", lstCtl)
    End Sub

    <Fact>
    Public Sub SeqNoGen_StartsANewSequenceAtOne()
        Assert.Equal("1", New OM_RephaseReg().FnSeqNoGen("TESTSEQ", "SINORREG", ""))
    End Sub

    <Fact>
    Public Sub TaskGroup_AppendsOrOverwritesTheLastRow()
        Dim dt As DataTable = RegisterCases.TaskGroupRows(New OM_RephaseReg())
        Assert.Equal(1, dt.Rows.Count)
        Assert.Equal("TXTB", CStr(dt.Rows(0)("CTLID")))
    End Sub

    <Fact>
    Public Sub ChkChildApproval_KeepsTheRefusalPassedIn()
        Assert.Equal("0", RegisterCases.ChildApproval(New OM_RephaseReg()))
    End Sub

End Class

