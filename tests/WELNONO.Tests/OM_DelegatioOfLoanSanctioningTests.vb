Imports WELNONO.OM_INTACCTS

Public Class OM_DelegatioOfLoanSanctioningTests

    Private Const Tables As String = "<TBLCONTROL><SlNo>{0}</SlNo><OprBrID></OprBrID><BrID>001</BrID><BranchManagerName>{1}</BranchManagerName>" &
        "<BranchHeadCadre>Scale III</BranchHeadCadre><DateOfJoing>2019-06-01</DateOfJoing><SanctionPowersDelegated>1000000</SanctionPowersDelegated>" &
        "<SanctionReference>HO/CR/114</SanctionReference><WithEffectFrom>2026-12-01</WithEffectFrom><Remarks></Remarks></TBLCONTROL>" &
        "<TBLCONTROLDEF><HDU_PK_ID>{2}</HDU_PK_ID></TBLCONTROLDEF>"

    Public Sub New()
        TestDb.Fresh()
    End Sub

    Private Shared Function Req(ByVal strTag As String, ByVal strUser As String, Optional ByVal strSlNo As String = "1", Optional ByVal strName As String = "A. Pillai", Optional ByVal strPK As String = "0") As String
        Return TestDb.Request(strTag, strUser, String.Format(Tables, strSlNo, strName, strPK), "DELEG", "DELEG")
    End Function

    Private Shared Function Save(ByVal strTag As String, ByVal strUser As String, Optional ByVal strSlNo As String = "1", Optional ByVal strName As String = "A. Pillai") As String()
        Return New OM_DelegatioOfLoanSanctioning().FnSetToDB(Req(strTag, strUser, strSlNo, strName), "")
    End Function

    Private Shared Function Stored(ByVal strCol As String) As String
        Return CStr(TestDb.Query("SELECT " & strCol & " FROM INT_tDelegationOfLoanSanctioning WHERE SlNo = '1'").Rows(0)(0))
    End Function

    <Fact>
    Public Sub InitPage_TakesTheSessionBranch()
        Dim arrRet() As String = New OM_DelegatioOfLoanSanctioning().FnInitPage(Req("N", "MAKER"))
        Assert.Equal("-1", arrRet(0))
        Assert.Equal("001", TestDb.Field(arrRet(1), "OprBrID"))
    End Sub

    <Fact>
    Public Sub NewRecord_ShowsTheNextSerialNumber()
        Dim arrRet() As String = New OM_DelegatioOfLoanSanctioning().FnFetchFrmDB(Req("N", "MAKER", ""))
        Assert.Equal("-1", arrRet(0))
        Assert.Equal("1", TestDb.Field(arrRet(1), "SlNo"))
    End Sub

    <Fact>
    Public Sub SaveNew_StoresTheRecordAndQueuesItForApproval()
        Assert.Equal("P020", TestDb.MsgIds(Save("NC", "MAKER")(1)))
        Assert.Equal("N", Stored("Approve"))
        Assert.Equal("1000000", Stored("SanctionPowersDelegated"))
        Assert.Equal(1, TestDb.Query("SELECT * FROM FRW_tUnAuth WHERE MNUID = 'DELEG' AND SCRMNVAL = '1' AND STATUS = 'U'").Rows.Count)
    End Sub

    <Fact>
    Public Sub SaveNew_TakenSerialNumberIsNotSaved()
        Save("NC", "MAKER")
        Dim arrRet() As String = Save("NC", "MAKER", "1", "Other")
        Assert.Equal(New WELNONOFRW.FRW.TTDeveloper.StrManip().FNReadResource("P006"), TestDb.Field(arrRet(1), "MSGTEXT"))
        Assert.Equal("A. Pillai", Stored("BranchManagerName"))
    End Sub

    <Fact>
    Public Sub View_ShowsTheSavedRecord()
        Save("NC", "MAKER")
        Dim arrRet() As String = New OM_DelegatioOfLoanSanctioning().FnFetchFrmDB(Req("V", "CHECKER", "1", ""))
        Assert.Equal("-1", arrRet(0))
        Assert.Equal("A. Pillai", TestDb.Field(arrRet(1), "BranchManagerName"))
        Assert.Equal("U", TestDb.Field(arrRet(1), "evRecStatus"))
    End Sub

    <Fact>
    Public Sub View_UnknownSerialNumberIsRefused()
        Dim arrRet() As String = New OM_DelegatioOfLoanSanctioning().FnFetchFrmDB(Req("V", "CHECKER", "9"))
        Assert.Equal("1", arrRet(0))
        Assert.Equal("P019", TestDb.MsgIds(arrRet(1)))
    End Sub

    <Fact>
    Public Sub FetchForModify_LoadsTheRecord()
        Save("NC", "MAKER")
        Dim arrRet() As String = New OM_DelegatioOfLoanSanctioning().FnFetchFrmDB(Req("M", "MAKER", "1", ""))
        Assert.Equal("-1", arrRet(0))
        Assert.Equal("A. Pillai", TestDb.Field(arrRet(1), "BranchManagerName"))
    End Sub

    <Fact>
    Public Sub Modify_ChangesTheRecordAndQueuesIt()
        Save("NC", "MAKER")
        Dim arrRet() As String = Save("MC", "MAKER", "1", "S. Iyer")
        Assert.Equal(New WELNONOFRW.FRW.TTDeveloper.StrManip().FNReadResource("P001"), TestDb.Field(arrRet(1), "MSGTEXT"))
        Assert.Equal("S. Iyer", Stored("BranchManagerName"))
        Assert.Contains("S. Iyer", CStr(TestDb.Query("SELECT SCRXML FROM FRW_tUnAuth WHERE STATUS = 'U'").Rows(0)(0)))
    End Sub

    <Fact>
    Public Sub Approve_ByAnotherUserApprovesTheRecord()
        Save("NC", "MAKER")
        Assert.StartsWith("P003", TestDb.MsgIds(Save("A", "CHECKER")(1)))
        Assert.Equal("Y", Stored("Approve"))
    End Sub

    <Fact>
    Public Sub Approve_ByTheMakerIsRefused()
        Save("NC", "MAKER")
        Assert.Equal("P014", TestDb.MsgIds(Save("A", "MAKER")(1)))
        Assert.Equal("N", Stored("Approve"))
    End Sub

    <Fact>
    Public Sub Reject_MarksTheRecord()
        Save("NC", "MAKER")
        Assert.Equal("P004", TestDb.MsgIds(Save("R", "CHECKER")(1)))
        Assert.Equal("R", Stored("Approve"))
    End Sub

    <Fact>
    Public Sub Reject_UnknownSerialNumberAnswersWithError()
        Assert.Equal("E001", TestDb.MsgIds(Save("R", "CHECKER", "9")(1)))
    End Sub

    <Fact>
    Public Sub Delete_RemovesTheRecord()
        Save("NC", "MAKER")
        Assert.Equal("P002", TestDb.MsgIds(New OM_DelegatioOfLoanSanctioning().FnDeleteFrmDB(Req("D", "MAKER"))(1)))
        Assert.Equal(0, TestDb.Query("SELECT * FROM INT_tDelegationOfLoanSanctioning").Rows.Count)
        Assert.Equal("E001", TestDb.MsgIds(New OM_DelegatioOfLoanSanctioning().FnDeleteFrmDB(Req("D", "MAKER"))(1)))
    End Sub

    <Fact>
    Public Sub FetchQueued_ShowsTheQueuedCopy()
        Save("NC", "MAKER")
        Dim strPK As String = CStr(TestDb.Query("SELECT UNAUTHID FROM FRW_tUnAuth").Rows(0)(0))
        Dim arrRet() As String = New OM_DelegatioOfLoanSanctioning().FnFetchFrmDB(Req("U", "CHECKER", "1", "", strPK))
        Assert.Equal("-1", arrRet(0))
        Assert.Equal("A. Pillai", TestDb.Field(arrRet(1), "BranchManagerName"))
        Assert.Equal(strPK, TestDb.Field(arrRet(1), "HDU_PK_ID"))
    End Sub

    <Fact>
    Public Sub BranchEvent_ShowsTheBranchHead()
        TestDb.Execute("INSERT INTO INT_tBrHead (BrID, EmpLName, Desgn, DOJ) VALUES ('001', 'R. Varma', 'Scale IV', '2015-04-01')")
        Dim arrRet() As String = New OM_DelegatioOfLoanSanctioning().FnCallFrmUIEvent(Req("N", "MAKER", "1", ""), "TXTBrID", "Change")
        Assert.Equal("R. Varma", TestDb.Field(arrRet(1), "BranchManagerName"))
        Assert.Equal("Scale IV", TestDb.Field(arrRet(1), "BranchHeadCadre"))
        Assert.Equal("2015-04-01", TestDb.Field(arrRet(1), "DateOfJoing"))
    End Sub

    <Fact>
    Public Sub ListItem_ListsTheBranches()
        Assert.Equal("Main branch", RegisterCases.BranchList(New OM_DelegatioOfLoanSanctioning(), Req("V", "MAKER")))
    End Sub

    <Fact>
    Public Sub TaskAndTaskMember_LayOutTheMemberFieldsReadOnly()
        Dim dt As DataTable = RegisterCases.MemberLayout(New OM_DelegatioOfLoanSanctioning())
        Assert.Equal("y", CStr(dt.Select("CTLID = 'CBOEducation'")(0)("READONLY")))
        Assert.Equal("n", CStr(dt.Select("CTLID = 'TXTPrdID'")(0)("ENABLE")))
    End Sub

    <Fact>
    Public Sub SeqNoGen_StartsANewSequenceAtOne()
        Assert.Equal("1", New OM_DelegatioOfLoanSanctioning().FnSeqNoGen("TESTSEQ", "SINODEL", ""))
    End Sub

    <Fact>
    Public Sub TaskGroup_AppendsOrOverwritesTheLastRow()
        Dim dt As DataTable = RegisterCases.TaskGroupRows(New OM_DelegatioOfLoanSanctioning())
        Assert.Equal(1, dt.Rows.Count)
        Assert.Equal("TXTB", CStr(dt.Rows(0)("CTLID")))
    End Sub

    <Fact>
    Public Sub ChkChildApproval_KeepsTheRefusalPassedIn()
        Assert.Equal("0", RegisterCases.ChildApproval(New OM_DelegatioOfLoanSanctioning()))
    End Sub

End Class
