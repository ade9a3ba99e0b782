Imports WELNONO.OM_INTACCTS

Public Class OM_STALAPPMASTests

    Private Const Tables As String = "<CRT_tStaff_Loan_App_Master><SI_No>{0}</SI_No><Loan_Application_No>LA21</Loan_Application_No><Date_Of_Receipt>2026-12-01</Date_Of_Receipt>" &
        "<Employee_No>E9</Employee_No><Employee_Name>N. Bose</Employee_Name><Designation>Officer</Designation><BranchWhereWorking>001</BranchWhereWorking>" &
        "<Branch>{3}</Branch><Type_Of_Loan>Housing</Type_Of_Loan><Purpose>{1}</Purpose><Loan_Amount_Requested>1500000</Loan_Amount_Requested>" &
        "<Amount_Recommended>1400000</Amount_Recommended><Amount_Sanctioned></Amount_Sanctioned><Date_Of_Sanction></Date_Of_Sanction><Remarks></Remarks></CRT_tStaff_Loan_App_Master>" &
        "<TBLCONTROL><HiddBrid></HiddBrid></TBLCONTROL><TBLCONTROLDEF><HDU_PK_ID>{2}</HDU_PK_ID></TBLCONTROLDEF>"

    Public Sub New()
        TestDb.Fresh()
        TestDb.Execute("INSERT INTO GEN_tBranch (BrID, BrName) VALUES ('001', 'Main branch')")
    End Sub

    Private Shared Function Req(ByVal strTag As String, ByVal strUser As String, Optional ByVal strSlNo As String = "1", Optional ByVal strName As String = "New house",
                                Optional ByVal strPK As String = "0", Optional ByVal strBranch As String = "001") As String
        Return TestDb.Request(strTag, strUser, String.Format(Tables, strSlNo, strName, strPK, strBranch), "STALAPP", "STALAPP")
    End Function

    Private Shared Function Save(ByVal strTag As String, ByVal strUser As String, Optional ByVal strSlNo As String = "1", Optional ByVal strName As String = "New house",
                                 Optional ByVal strBranch As String = "001") As String()
        Return New OM_STALAPPMAS().FnSetToDB(Req(strTag, strUser, strSlNo, strName, "0", strBranch), "")
    End Function

    Private Shared Function Stored(ByVal strCol As String) As String
        Return CStr(TestDb.Query("SELECT " & strCol & " FROM CRT_tStaff_Loan_App_Master WHERE SI_No = '1'").Rows(0)(0))
    End Function

    <Fact>
    Public Sub InitPage_TakesTheSessionBranch()
        Dim arrRet() As String = New OM_STALAPPMAS().FnInitPage(Req("N", "MAKER"))
        Assert.Equal("-1", arrRet(0))
        Assert.Equal("001", TestDb.Field(arrRet(1), "HiddBrid"))
    End Sub

    <Fact>
    Public Sub NewRecord_ShowsTheNextSerialNumber()
        Dim arrRet() As String = New OM_STALAPPMAS().FnFetchFrmDB(Req("N", "MAKER", ""), False)
        Assert.Equal("-1", arrRet(0))
        Assert.Equal("1", TestDb.Field(arrRet(1), "SI_No"))
    End Sub

    <Fact>
    Public Sub SaveNew_StoresTheRecordAndQueuesItForApproval()
        Assert.Equal("P006", TestDb.MsgIds(Save("NC", "MAKER")(1)))
        Assert.Equal("N", Stored("Approve"))
        Assert.Equal(1, TestDb.Query("SELECT * FROM FRW_tUnAuth WHERE MNUID = 'STALAPP' AND SCRMNVAL = '1|LA21|N. Bose' AND STATUS = 'U'").Rows.Count)
    End Sub

    <Fact>
    Public Sub SaveNew_UnknownBranchIsRefused()
        Assert.Equal("V012", TestDb.MsgIds(Save("NC", "MAKER", "1", "New house", "999")(1)))
        Assert.Equal(0, TestDb.Query("SELECT * FROM CRT_tStaff_Loan_App_Master").Rows.Count)
    End Sub

    <Fact>
    Public Sub View_ShowsTheSavedRecord()
        Save("NC", "MAKER")
        Dim arrRet() As String = New OM_STALAPPMAS().FnFetchFrmDB(Req("V", "CHECKER", "1", ""), False)
        Assert.Equal("-1", arrRet(0))
        Assert.Equal("New house", TestDb.Field(arrRet(1), "Purpose"))
    End Sub

    <Fact>
    Public Sub View_UnknownSerialNumberIsRefused()
        Dim arrRet() As String = New OM_STALAPPMAS().FnFetchFrmDB(Req("V", "CHECKER", "9"), False)
        Assert.Equal("1", arrRet(0))
        Assert.Equal("P019", TestDb.MsgIds(arrRet(1)))
    End Sub

    <Fact>
    Public Sub FetchForModify_LoadsTheRecord()
        Save("NC", "MAKER")
        Dim arrRet() As String = New OM_STALAPPMAS().FnFetchFrmDB(Req("M", "MAKER", "1", ""), False)
        Assert.Equal("-1", arrRet(0))
        Assert.Equal("New house", TestDb.Field(arrRet(1), "Purpose"))
    End Sub

    <Fact>
    Public Sub FetchForModify_UnknownSerialNumberIsRefused()
        Dim arrRet() As String = New OM_STALAPPMAS().FnFetchFrmDB(Req("M", "MAKER", "9"), False)
        Assert.Equal("0", arrRet(0))
        Assert.Equal("V015", TestDb.MsgIds(arrRet(1)))
    End Sub

    <Fact>
    Public Sub Modify_ChangesTheRecordAndTheQueuedCopy()
        Save("NC", "MAKER")
        Assert.Equal("P001", TestDb.MsgIds(Save("MC", "MAKER", "1", "House repair")(1)))
        Assert.Equal("House repair", Stored("Purpose"))
        Assert.Contains("House repair", CStr(TestDb.Query("SELECT SCRXML FROM FRW_tUnAuth WHERE STATUS = 'U'").Rows(0)(0)))
    End Sub

    <Fact>
    Public Sub Modify_UnknownSerialNumberIsNotReportedAsModified()
        Assert.Equal("", TestDb.MsgIds(Save("MC", "MAKER", "9")(1)))
    End Sub

    <Fact>
    Public Sub Approve_ApprovesTheRecord()
        Save("NC", "MAKER")
        Dim arrRet() As String = Save("A", "CHECKER")
        Assert.StartsWith("P014", TestDb.MsgIds(arrRet(1)))
        Assert.Equal(New WELNONOFRW.FRW.TTDeveloper.StrManip().FNReadResource("P003"), TestDb.Field(arrRet(1), "MSGTEXT"))
        Assert.Equal("Y", Stored("Approve"))
    End Sub

    <Fact>
    Public Sub Approve_UnknownSerialNumberAnswersWithError()
        Assert.StartsWith("E001", TestDb.MsgIds(Save("A", "CHECKER", "9")(1)))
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
        RegisterCases.QueueCustomerEntry("STALAPP")
        Dim arrRet() As String = New OM_STALAPPMAS().FnDeleteFrmDB(RegisterCases.CustomerDeleteRequest("STALAPP"))
        Assert.Equal("-1", arrRet(0))
        Assert.Equal("P002", TestDb.MsgIds(arrRet(1)))
        Assert.Equal(0, TestDb.Query("SELECT * FROM FRW_tUnAuth").Rows.Count)
    End Sub

    <Fact>
    Public Sub FetchQueued_ShowsTheQueuedCopy()
        Save("NC", "MAKER")
        Dim strPK As String = CStr(TestDb.Query("SELECT UNAUTHID FROM FRW_tUnAuth").Rows(0)(0))
        Dim arrRet() As String = New OM_STALAPPMAS().FnFetchFrmDB(Req("U", "CHECKER", "1", "", strPK), False)
        Assert.Equal("-1", arrRet(0))
        Assert.Equal("New house", TestDb.Field(arrRet(1), "Purpose"))
    End Sub

    <Fact>
    Public Sub ListItem_ListsTheBranches()
        Assert.Equal("Main branch", TestDb.Field(New OM_STALAPPMAS().FnRtnListItem("Branch", Req("V", "MAKER")), "BrName"))
    End Sub

    <Fact>
    Public Sub CustomerTypeEvent_LaysOutTheMemberFields()
        Dim lstCtl As List(Of String) = RegisterCases.CustomerTypeEvent(New OM_STALAPPMAS())
        Assert.Contains("TXTPrdID", lstCtl)
        Assert.Contains("CBOEducation", lstCtl)
    End Sub

    <Fact>
    Public Sub SeqNoGen_StartsANewSequenceAtOne()
        Assert.Equal("1", New OM_STALAPPMAS().FnSeqNoGen("TESTSEQ", "SINOSLAM", ""))
    End Sub

    <Fact>
    Public Sub TaskGroup_AppendsOrOverwritesTheLastRow()
        Dim dt As DataTable = RegisterCases.TaskGroupRows(New OM_STALAPPMAS())
        Assert.Equal(1, dt.Rows.Count)
        Assert.Equal("TXTB", CStr(dt.Rows(0)("CTLID")))
    End Sub

    <Fact>
    Public Sub ChkChildApproval_KeepsTheRefusalPassedIn()
        Assert.Equal("0", RegisterCases.ChildApproval(New OM_STALAPPMAS()))
    End Sub

End Class
