Imports WELNONO.OM_INTACCTS

Public Class OM_GriRegTests

    Private Const Tables As String = "<CRT_tGrireg><SI_No>{0}</SI_No><Name_of_sen_of_comp>{1}</Name_of_sen_of_comp><Dat_of_Receipt>2026-12-01</Dat_of_Receipt>" &
        "<Branch_Id>001</Branch_Id><Nam_of_the_rela_par>K. Rao</Nam_of_the_rela_par><Bri_cont_of_comp>Delay in sanction</Bri_cont_of_comp><Dat_of_disp></Dat_of_disp>" &
        "<Act_taken></Act_taken><Dat_of_clo_rep></Dat_of_clo_rep><Remarks></Remarks></CRT_tGrireg>" &
        "<TBLCONTROL><OprBrID></OprBrID></TBLCONTROL><TBLCONTROLDEF><HDU_PK_ID>{2}</HDU_PK_ID></TBLCONTROLDEF>"

    Public Sub New()
        TestDb.Fresh()
    End Sub

    Private Shared Function Req(ByVal strTag As String, ByVal strUser As String, Optional ByVal strSlNo As String = "1", Optional ByVal strName As String = "M. Das", Optional ByVal strPK As String = "0") As String
        Return TestDb.Request(strTag, strUser, String.Format(Tables, strSlNo, strName, strPK), "GRIREG", "GRIREG")
    End Function

    Private Shared Function Save(ByVal strTag As String, ByVal strUser As String, Optional ByVal strSlNo As String = "1", Optional ByVal strName As String = "M. Das") As String()
        Return New OM_GriReg().FnSetToDB(Req(strTag, strUser, strSlNo, strName), "")
    End Function

    Private Shared Function Stored(ByVal strCol As String) As String
        Return CStr(TestDb.Query("SELECT " & strCol & " FROM CRT_tGrireg WHERE SI_No = '1'").Rows(0)(0))
    End Function

    <Fact>
    Public Sub InitPage_TakesTheSessionBranch()
        Dim arrRet() As String = New OM_GriReg().FnInitPage(Req("N", "MAKER"))
        Assert.Equal("-1", arrRet(0))
        Assert.Equal("001", TestDb.Field(arrRet(1), "OprBrID"))
    End Sub

    <Fact>
    Public Sub NewRecord_ShowsTheNextSerialNumber()
        Dim arrRet() As String = New OM_GriReg().FnFetchFrmDB(Req("N", "MAKER", ""), False)
        Assert.Equal("-1", arrRet(0))
        Assert.Equal("1", TestDb.Field(arrRet(1), "SI_No"))
    End Sub

    <Fact>
    Public Sub SaveNew_StoresTheRecordAndQueuesItForApproval()
        Assert.Equal("P020", TestDb.MsgIds(Save("NC", "MAKER")(1)))
        Assert.Equal("N", Stored("Approve"))
        Assert.Equal(1, TestDb.Query("SELECT * FROM FRW_tUnAuth WHERE MNUID = 'GRIREG' AND SCRMNVAL = '1' AND STATUS = 'U'").Rows.Count)
    End Sub

    <Fact>
    Public Sub SaveNew_TakenSerialNumberIsNotSaved()
        Save("NC", "MAKER")
        Dim arrRet() As String = Save("NC", "MAKER", "1", "Other")
        Assert.Equal(New WELNONOFRW.FRW.TTDeveloper.StrManip().FNReadResource("P006"), TestDb.Field(arrRet(1), "MSGTEXT"))
        Assert.Equal("M. Das", Stored("Name_of_sen_of_comp"))
    End Sub

    <Fact>
    Public Sub View_ShowsTheSavedRecord()
        Save("NC", "MAKER")
        Dim arrRet() As String = New OM_GriReg().FnFetchFrmDB(Req("V", "CHECKER", "1", ""), False)
        Assert.Equal("-1", arrRet(0))
        Assert.Equal("M. Das", TestDb.Field(arrRet(1), "Name_of_sen_of_comp"))
        Assert.Equal("U", TestDb.Field(arrRet(1), "evRecStatus"))
    End Sub

    <Fact>
    Public Sub View_UnknownSerialNumberIsRefused()
        Dim arrRet() As String = New OM_GriReg().FnFetchFrmDB(Req("V", "CHECKER", "9"), False)
        Assert.Equal("0", arrRet(0))
        Assert.Equal("P019", TestDb.MsgIds(arrRet(1)))
    End Sub

    <Fact>
    Public Sub FetchForModify_LoadsTheRecord()
        Save("NC", "MAKER")
        Dim arrRet() As String = New OM_GriReg().FnFetchFrmDB(Req("M", "MAKER", "1", ""), False)
        Assert.Equal("-1", arrRet(0))
        Assert.Equal("M. Das", TestDb.Field(arrRet(1), "Name_of_sen_of_comp"))
    End Sub

    <Fact>
    Public Sub FetchForModify_UnknownSerialNumberIsRefused()
        Dim arrRet() As String = New OM_GriReg().FnFetchFrmDB(Req("M", "MAKER", "9"), False)
        Assert.Equal("0", arrRet(0))
        Assert.Equal("V194", TestDb.MsgIds(arrRet(1)))
    End Sub

    <Fact>
    Public Sub Modify_ChangesTheRecordAndQueuesIt()
        Save("NC", "MAKER")
        Save("MC", "MAKER", "1", "S. Iyer")
        Assert.Equal("S. Iyer", Stored("Name_of_sen_of_comp"))
        Assert.Contains("S. Iyer", CStr(TestDb.Query("SELECT SCRXML FROM FRW_tUnAuth WHERE STATUS = 'U'").Rows(0)(0)))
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
        Assert.Equal("P002", TestDb.MsgIds(New OM_GriReg().FnDeleteFrmDB(Req("D", "MAKER"))(1)))
        Assert.Equal(0, TestDb.Query("SELECT * FROM CRT_tGrireg").Rows.Count)
        Assert.Equal("E001", TestDb.MsgIds(New OM_GriReg().FnDeleteFrmDB(Req("D", "MAKER"))(1)))
    End Sub

    <Fact>
    Public Sub FetchQueued_ShowsTheQueuedCopy()
        Save("NC", "MAKER")
        Dim strPK As String = CStr(TestDb.Query("SELECT UNAUTHID FROM FRW_tUnAuth").Rows(0)(0))
        Dim arrRet() As String = New OM_GriReg().FnFetchFrmDB(Req("U", "CHECKER", "1", "", strPK), False)
        Assert.Equal("-1", arrRet(0))
        Assert.Equal("M. Das", TestDb.Field(arrRet(1), "Name_of_sen_of_comp"))
    End Sub

    <Fact>
    Public Sub ListItem_ListsTheBranches()
        Assert.Equal("Main branch", RegisterCases.BranchList(New OM_GriReg(), Req("V", "MAKER")))
    End Sub

    <Fact>
    Public Sub CustomerTypeEvent_LaysOutTheMemberFields()
        Dim lstCtl As List(Of String) = RegisterCases.CustomerTypeEvent(New OM_GriReg())
        Assert.Contains("TXTPrdID", lstCtl)
        Assert.Contains("CBOEducation", lstCtl)
    End Sub

    <Fact>
    Public Sub SeqNoGen_StartsANewSequenceAtOne()
        Assert.Equal("1", New OM_GriReg().FnSeqNoGen("TESTSEQ", "SINOGR", ""))
    End Sub

    <Fact>
    Public Sub TaskGroup_AppendsOrOverwritesTheLastRow()
        Dim dt As DataTable = RegisterCases.TaskGroupRows(New OM_GriReg())
        Assert.Equal(1, dt.Rows.Count)
        Assert.Equal("TXTB", CStr(dt.Rows(0)("CTLID")))
    End Sub

    <Fact>
    Public Sub ChkChildApproval_KeepsTheRefusalPassedIn()
        Assert.Equal("0", RegisterCases.ChildApproval(New OM_GriReg()))
    End Sub

End Class

