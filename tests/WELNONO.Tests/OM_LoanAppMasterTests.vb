Imports WELNONO.OM_INTACCTS

Public Class OM_LoanAppMasterTests

    Private Const Tables As String = "<CRT_tLoanAPPMaster><SI_No>{0}</SI_No><Date_Of_Receipt>2026-12-01</Date_Of_Receipt><Branch_ID>{3}</Branch_ID><Product_ID>HL</Product_ID>" &
        "<Customer_ID>{1}</Customer_ID><Member_No>M-55</Member_No><Address>12 Beach Road</Address><Pupose_Of_Loan>House</Pupose_Of_Loan><Sector_Code_No>04</Sector_Code_No>" &
        "<AMOUNT_Applied>900000</AMOUNT_Applied><AMOUNT_Recommended>850000</AMOUNT_Recommended><Query_Raised></Query_Raised><Dat_Of_Query_Raised></Dat_Of_Query_Raised>" &
        "<Reply_Received></Reply_Received><Dat_Of_Reply_Received></Dat_Of_Reply_Received><Amount_Sanctioned></Amount_Sanctioned><Dat_Of_Sanction></Dat_Of_Sanction>" &
        "<Sanction_Authority></Sanction_Authority><EMP_No>E7</EMP_No><EMP_Name>T. Joseph</EMP_Name><Dat_Of_Despatch></Dat_Of_Despatch><LoanAccNo></LoanAccNo>" &
        "<BCSReceivedOn></BCSReceivedOn><EUCReceivedOn></EUCReceivedOn><Dat_Of_RemainderBCS></Dat_Of_RemainderBCS><Dat_Of_RemainderEUC></Dat_Of_RemainderEUC>" &
        "<Remarks></Remarks></CRT_tLoanAPPMaster>" &
        "<TBLCONTROL><HddnBusdt></HddnBusdt></TBLCONTROL><TBLCONTROLDEF><HDU_PK_ID>{2}</HDU_PK_ID></TBLCONTROLDEF>"

    Public Sub New()
        TestDb.Fresh()
    End Sub

    Private Shared Function Req(ByVal strTag As String, ByVal strUser As String, Optional ByVal strSlNo As String = "1", Optional ByVal strName As String = "C-1001",
                                Optional ByVal strPK As String = "0", Optional ByVal strBranch As String = "001") As String
        Return TestDb.Request(strTag, strUser, String.Format(Tables, strSlNo, strName, strPK, strBranch), "LOANAPP", "LOANAPP")
    End Function

    Private Shared Function Save(ByVal strTag As String, ByVal strUser As String, Optional ByVal strSlNo As String = "1", Optional ByVal strName As String = "C-1001",
                                 Optional ByVal strBranch As String = "001") As String()
        Return New OM_LoanAppMaster().FnSetToDB(Req(strTag, strUser, strSlNo, strName, "0", strBranch), "")
    End Function

    Private Shared Function Stored(ByVal strCol As String) As String
        Return CStr(TestDb.Query("SELECT " & strCol & " FROM CRT_tLoanAPPMaster WHERE SI_No = '1'").Rows(0)(0))
    End Function

    <Fact>
    Public Sub InitPage_TakesTheBusinessDate()
        Dim arrRet() As String = New OM_LoanAppMaster().FnInitPage(Req("N", "MAKER"))
        Assert.Equal("-1", arrRet(0))
        Assert.Equal("2026-12-14", TestDb.Field(arrRet(1), "HddnBusdt"))
    End Sub

    <Fact>
    Public Sub NewRecord_ShowsTheNextSerialNumber()
        Dim arrRet() As String = New OM_LoanAppMaster().FnFetchFrmDB(Req("N", "MAKER", ""), False)
        Assert.Equal("-1", arrRet(0))
        Assert.Equal("1", TestDb.Field(arrRet(1), "SI_No"))
    End Sub

    <Fact>
    Public Sub SaveNew_StoresTheRecordAndQueuesItForApproval()
        Assert.Equal("P020", TestDb.MsgIds(Save("NC", "MAKER")(1)))
        Assert.Equal("N", Stored("Approve"))
        Assert.Equal(1, TestDb.Query("SELECT * FROM FRW_tUnAuth WHERE MNUID = 'LOANAPP' AND SCRMNVAL = '1' AND STATUS = 'U'").Rows.Count)
    End Sub

    <Fact>
    Public Sub View_ShowsTheSavedRecord()
        Save("NC", "MAKER")
        Dim arrRet() As String = New OM_LoanAppMaster().FnFetchFrmDB(Req("V", "CHECKER", "1", ""), False)
        Assert.Equal("-1", arrRet(0))
        Assert.Equal("C-1001", TestDb.Field(arrRet(1), "Customer_ID"))
        Assert.Equal("U", TestDb.Field(arrRet(1), "evRecStatus"))
    End Sub

    <Fact>
    Public Sub View_UnknownSerialNumberIsRefused()
        Dim arrRet() As String = New OM_LoanAppMaster().FnFetchFrmDB(Req("V", "CHECKER", "9"), False)
        Assert.Equal("1", arrRet(0))
        Assert.Equal("P019", TestDb.MsgIds(arrRet(1)))
    End Sub

    <Fact>
    Public Sub FetchForModify_LoadsTheRecord()
        Save("NC", "MAKER")
        Dim arrRet() As String = New OM_LoanAppMaster().FnFetchFrmDB(Req("M", "MAKER", "1", ""), False)
        Assert.Equal("-1", arrRet(0))
        Assert.Equal("C-1001", TestDb.Field(arrRet(1), "Customer_ID"))
    End Sub

    <Fact>
    Public Sub Modify_ChangesTheRecordAndTheQueuedCopy()
        Save("NC", "MAKER")
        Assert.Equal("P001", TestDb.MsgIds(Save("MC", "MAKER", "1", "C-2002")(1)))
        Assert.Equal("C-2002", Stored("Customer_ID"))
        Assert.Contains("C-2002", CStr(TestDb.Query("SELECT SCRXML FROM FRW_tUnAuth WHERE STATUS = 'U'").Rows(0)(0)))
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
    Public Sub RejectAfterView_MarksTheQueuedEntryRejected()
        Save("NC", "MAKER")
        Dim objScreen As New OM_LoanAppMaster
        objScreen.FnFetchFrmDB(Req("V", "CHECKER", "1", ""), False)
        Assert.Equal("P004", TestDb.MsgIds(objScreen.FnReject()(1)))
        Assert.Equal(1, TestDb.Query("SELECT * FROM FRW_tUnAuth WHERE STATUS = 'R'").Rows.Count)
    End Sub

    <Fact>
    Public Sub Delete_RemovesTheQueuedEntriesOfTheCustomer()
        RegisterCases.QueueCustomerEntry("LOANAPP")
        Dim arrRet() As String = New OM_LoanAppMaster().FnDeleteFrmDB(RegisterCases.CustomerDeleteRequest("LOANAPP"))
        Assert.Equal("-1", arrRet(0))
        Assert.Equal("P002", TestDb.MsgIds(arrRet(1)))
        Assert.Equal(0, TestDb.Query("SELECT * FROM FRW_tUnAuth").Rows.Count)
    End Sub

    <Fact>
    Public Sub FetchQueued_ShowsTheQueuedCopy()
        Save("NC", "MAKER")
        Dim strPK As String = CStr(TestDb.Query("SELECT UNAUTHID FROM FRW_tUnAuth").Rows(0)(0))
        Dim arrRet() As String = New OM_LoanAppMaster().FnFetchFrmDB(Req("U", "CHECKER", "1", "", strPK), False)
        Assert.Equal("-1", arrRet(0))
        Assert.Equal("C-1001", TestDb.Field(arrRet(1), "Customer_ID"))
    End Sub

    <Fact>
    Public Sub ListItem_ListsTheBranches()
        Assert.Equal("Main branch", RegisterCases.BranchList(New OM_LoanAppMaster(), Req("V", "MAKER")))
    End Sub

    <Fact>
    Public Sub CustomerTypeEvent_LaysOutTheMemberFields()
        Dim lstCtl As List(Of String) = RegisterCases.CustomerTypeEvent(New OM_LoanAppMaster())
        Assert.Contains("TXTPrdID", lstCtl)
        Assert.Contains("CBOEducation", lstCtl)
    End Sub

    <Fact>
    Public Sub SeqNoGen_StartsANewSequenceAtOne()
        Assert.Equal("1", New OM_LoanAppMaster().FnSeqNoGen("TESTSEQ", "SINOLAM", ""))
    End Sub

    <Fact>
    Public Sub TaskGroup_AppendsOrOverwritesTheLastRow()
        Dim dt As DataTable = RegisterCases.TaskGroupRows(New OM_LoanAppMaster())
        Assert.Equal(1, dt.Rows.Count)
        Assert.Equal("TXTB", CStr(dt.Rows(0)("CTLID")))
    End Sub

    <Fact>
    Public Sub ChkChildApproval_KeepsTheRefusalPassedIn()
        Assert.Equal("0", RegisterCases.ChildApproval(New OM_LoanAppMaster()))
    End Sub

End Class
