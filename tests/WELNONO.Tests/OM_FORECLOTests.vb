Imports WELNONO.OM_INTACCTS

Public Class OM_FORECLOTests

    Private Const Tables As String = "<CRT_tForeclosure><SI_No>{0}</SI_No><LANo>LA7</LANo><Branch_ID>001</Branch_ID><Nam_Of_Product>Housing</Nam_Of_Product>" &
        "<AccNo>HL-44</AccNo><Nam_Of_Borrower>{1}</Nam_Of_Borrower><Amt_Sanctioned>500000</Amt_Sanctioned><Amt_OutStanding>120000</Amt_OutStanding>" &
        "<As_On_Date>2026-12-01</As_On_Date><Tot_OverDues>0</Tot_OverDues><Pri_Int_Penalty>0</Pri_Int_Penalty><Others>0</Others>" &
        "<Per_Given_On>2026-12-02</Per_Given_On></CRT_tForeclosure>" &
        "<TBLCONTROL><OprBrID></OprBrID></TBLCONTROL><TBLCONTROLDEF><HDU_PK_ID>{2}</HDU_PK_ID></TBLCONTROLDEF>"

    Public Sub New()
        TestDb.Fresh()
    End Sub

    Private Shared Function Req(ByVal strTag As String, ByVal strUser As String, Optional ByVal strSlNo As String = "1", Optional ByVal strName As String = "K. Rao", Optional ByVal strPK As String = "0") As String
        Return TestDb.Request(strTag, strUser, String.Format(Tables, strSlNo, strName, strPK), "FORECLO", "FORECLO")
    End Function

    Private Shared Function Save(ByVal strTag As String, ByVal strUser As String, Optional ByVal strSlNo As String = "1", Optional ByVal strName As String = "K. Rao") As String()
        Return New OM_FORECLO().FnSetToDB(Req(strTag, strUser, strSlNo, strName), "")
    End Function

    Private Shared Function Stored(ByVal strCol As String) As String
        Return CStr(TestDb.Query("SELECT " & strCol & " FROM CRT_tForeclosure WHERE SI_No = '1'").Rows(0)(0))
    End Function

    <Fact>
    Public Sub InitPage_TakesTheSessionBranch()
        Dim arrRet() As String = New OM_FORECLO().FnInitPage(Req("N", "MAKER"))
        Assert.Equal("-1", arrRet(0))
        Assert.Equal("001", TestDb.Field(arrRet(1), "OprBrID"))
    End Sub

    <Fact>
    Public Sub NewRecord_ShowsTheNextSerialNumber()
        Dim arrRet() As String = New OM_FORECLO().FnFetchFrmDB(Req("N", "MAKER", ""), False)
        Assert.Equal("-1", arrRet(0))
        Assert.Equal("1", TestDb.Field(arrRet(1), "SI_No"))
    End Sub

    <Fact>
    Public Sub SaveNew_StoresTheRecordAndQueuesItForApproval()
        Assert.Equal("P020", TestDb.MsgIds(Save("NC", "MAKER")(1)))
        Assert.Equal("N", Stored("Approve"))
        Assert.Equal(1, TestDb.Query("SELECT * FROM FRW_tUnAuth WHERE MNUID = 'FORECLO' AND SCRMNVAL = '1' AND STATUS = 'U'").Rows.Count)
    End Sub

    <Fact>
    Public Sub SaveNew_TakenSerialNumberIsNotSaved()
        Save("NC", "MAKER")
        Dim arrRet() As String = Save("NC", "MAKER", "1", "Other")
        Assert.Equal(New WELNONOFRW.FRW.TTDeveloper.StrManip().FNReadResource("P006"), TestDb.Field(arrRet(1), "MSGTEXT"))
        Assert.Equal("K. Rao", Stored("Nam_Of_Borrower"))
    End Sub

    <Fact>
    Public Sub View_ShowsTheSavedRecord()
        Save("NC", "MAKER")
        Dim arrRet() As String = New OM_FORECLO().FnFetchFrmDB(Req("V", "CHECKER", "1", ""), False)
        Assert.Equal("-1", arrRet(0))
        Assert.Equal("K. Rao", TestDb.Field(arrRet(1), "Nam_Of_Borrower"))
        Assert.Equal("U", TestDb.Field(arrRet(1), "evRecStatus"))
    End Sub

    <Fact>
    Public Sub View_UnknownSerialNumberIsRefused()
        Dim arrRet() As String = New OM_FORECLO().FnFetchFrmDB(Req("V", "CHECKER", "9"), False)
        Assert.Equal("0", arrRet(0))
        Assert.Equal("P019", TestDb.MsgIds(arrRet(1)))
    End Sub

    <Fact>
    Public Sub FetchForModify_LoadsTheRecord()
        Save("NC", "MAKER")
        Dim arrRet() As String = New OM_FORECLO().FnFetchFrmDB(Req("M", "MAKER", "1", ""), False)
        Assert.Equal("-1", arrRet(0))
        Assert.Equal("K. Rao", TestDb.Field(arrRet(1), "Nam_Of_Borrower"))
    End Sub

    <Fact>
    Public Sub FetchForModify_UnknownSerialNumberIsRefused()
        Dim arrRet() As String = New OM_FORECLO().FnFetchFrmDB(Req("M", "MAKER", "9"), False)
        Assert.Equal("0", arrRet(0))
        Assert.Equal("V194", TestDb.MsgIds(arrRet(1)))
    End Sub

    <Fact>
    Public Sub Modify_ChangesTheRecordAndQueuesIt()
        Save("NC", "MAKER")
        Save("MC", "MAKER", "1", "S. Iyer")
        Assert.Equal("S. Iyer", Stored("Nam_Of_Borrower"))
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
    Public Sub Approve_ByTheMakerIsRefused()
        Save("NC", "MAKER")
        Assert.Equal("P014", TestDb.MsgIds(Save("A", "MAKER")(1)))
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
        Assert.Equal("P002", TestDb.MsgIds(New OM_FORECLO().FnDeleteFrmDB(Req("D", "MAKER"))(1)))
        Assert.Equal(0, TestDb.Query("SELECT * FROM CRT_tForeclosure").Rows.Count)
        Assert.Equal("E001", TestDb.MsgIds(New OM_FORECLO().FnDeleteFrmDB(Req("D", "MAKER"))(1)))
    End Sub

    <Fact>
    Public Sub FetchQueued_ShowsTheQueuedCopy()
        Save("NC", "MAKER")
        Dim strPK As String = CStr(TestDb.Query("SELECT UNAUTHID FROM FRW_tUnAuth").Rows(0)(0))
        Dim arrRet() As String = New OM_FORECLO().FnFetchFrmDB(Req("U", "CHECKER", "1", "", strPK), False)
        Assert.Equal("-1", arrRet(0))
        Assert.Equal("K. Rao", TestDb.Field(arrRet(1), "Nam_Of_Borrower"))
    End Sub

    <Fact>
    Public Sub ListItem_ListsTheBranches()
        Assert.Equal("Main branch", RegisterCases.BranchList(New OM_FORECLO(), Req("V", "MAKER")))
    End Sub

    <Fact>
    Public Sub CustomerTypeEvent_LaysOutTheMemberFields()
        Dim lstCtl As List(Of String) = RegisterCases.CustomerTypeEvent(New OM_FORECLO())
        Assert.Contains("TXTPrdID", lstCtl)
        Assert.Contains("CBOEducation", lstCtl)
    End Sub

    <Fact>
    Public Sub SeqNoGen_StartsANewSequenceAtOne()
        Assert.Equal("1", New OM_FORECLO().FnSeqNoGen("TESTSEQ", "SINOFC", ""))
    End Sub

    <Fact>
    Public Sub TaskGroup_AppendsOrOverwritesTheLastRow()
        Dim dt As DataTable = RegisterCases.TaskGroupRows(New OM_FORECLO())
        Assert.Equal(1, dt.Rows.Count)
        Assert.Equal("TXTB", CStr(dt.Rows(0)("CTLID")))
    End Sub

    <Fact>
    Public Sub ChkChildApproval_KeepsTheRefusalPassedIn()
        Assert.Equal("0", RegisterCases.ChildApproval(New OM_FORECLO()))
    End Sub

End Class

''' <summary>Calls that every credit register screen answers the same way.</summary>
Friend Module RegisterCases

    ''' <summary>The branch name the "Branch" pick list gives for branch 001.</summary>
    Friend Function BranchList(ByVal objScreen As Object, ByVal strReq As String) As String
        TestDb.Execute("INSERT INTO GEN_tBranch (BrID, BrName) VALUES ('001', 'Main branch')")
        Return TestDb.Field(CStr(objScreen.FnRtnListItem("Branch", strReq)), "BrName")
    End Function

    ''' <summary>The controls laid out when a member customer type is chosen.</summary>
    Friend Function CustomerTypeEvent(ByVal objScreen As Object) As List(Of String)
        Dim strTables As String = "<CUS_tCusMst><BrID>001</BrID><ConstCode></ConstCode><CustomerType>Member</CustomerType></CUS_tCusMst>" &
            "<CUS_tShrAcctMst><PrdID>SH1</PrdID><WhetherRepatriate>No</WhetherRepatriate></CUS_tShrAcctMst><TBLOMTASK><CTLID>x</CTLID></TBLOMTASK>"
        Dim arrRet() As String = objScreen.FnCallFrmUIEvent(TestDb.Request("N", "MAKER", strTables), "CBOCustomerType", "Change")
        Return XElement.Parse(arrRet(1)).Descendants("CTLID").Select(Function(x) x.Value).ToList()
    End Function

    ''' <summary>TBLOMTASK after the member layout and the read-only field layout for an individual.</summary>
    Friend Function MemberLayout(ByVal objScreen As Object) As DataTable
        Dim ds As New DataSet
        ds.ReadXml(New IO.StringReader("<D><CUS_tShrAcctMst><WhetherRepatriate>No</WhetherRepatriate></CUS_tShrAcctMst><TBLOMTASK><CTLID>x</CTLID></TBLOMTASK></D>"))
        objScreen.FntaskMember(ds, "Mem", "U")
        objScreen.Fntask(ds, "U", "I")
        Return ds.Tables("TBLOMTASK")
    End Function

    ''' <summary>Queues an entry for customer C9 of branch 001 (key "001|C9") under the menu.</summary>
    Friend Sub QueueCustomerEntry(ByVal strMenu As String)
        Dim objUnAuth As New WELNONOFRW.FRW.TTUnAuthorized.TTUnAuthorized
        objUnAuth.FnInsertUnAuth("TESTQ", strMenu, "001|C9", "001", "C9", "MAKER", "2026-12-14", "<DETAIL/>")
        Call New TTDataAccess.FRW.TTDataAccess.DAComCon().FuncCloseConnection("TESTQ")
    End Sub

    ''' <summary>A delete request for customer C9 of branch 001.</summary>
    Friend Function CustomerDeleteRequest(ByVal strMenu As String) As String
        Return TestDb.Request("D", "MAKER", "<CUS_tCusMst><BrId>001</BrId><CusID>C9</CusID><MemLName>Rao</MemLName></CUS_tCusMst>" &
            "<TBLCONTROL><ScrMVal></ScrMVal><MnuID></MnuID></TBLCONTROL><TBLCONTROLDEF><HDU_PK_ID>0</HDU_PK_ID></TBLCONTROLDEF>", strMenu, strMenu)
    End Function

    ''' <summary>TBLOMTASK after a new row for TXTA and an overwrite with TXTB.</summary>
    Friend Function TaskGroupRows(ByVal objScreen As Object) As DataTable
        Dim ds As New DataSet
        ds.Tables.Add("TBLOMTASK")
        For Each strCol As String In {"CTLID", "ENABLE", "VISIBLE", "READONLY", "ROWHIDE", "CLEARCTL", "FOCUSTOCTRL"}
            ds.Tables(0).Columns.Add(strCol)
        Next
        objScreen.FnTaskGroup(ds, "TXTA", "y"c, "y"c, ChrW(0), ChrW(0), ChrW(0), Nothing, True)
        objScreen.FnTaskGroup(ds, "TXTB", "n"c)
        Return ds.Tables(0)
    End Function

    ''' <summary>Status left in the flag after a child approval check that was passed a refusal.</summary>
    Friend Function ChildApproval(ByVal objScreen As Object) As String
        Dim ds As New DataSet
        ds.ReadXml(New IO.StringReader("<D><CUS_tCusMst><BrID>001</BrID></CUS_tCusMst><CUS_tShrAcctMst><PrdID>SH1</PrdID><AcctID>7</AcctID></CUS_tShrAcctMst></D>"))
        Dim arrFlag() As String = {"0", "<MESSAGE/>", ""}
        objScreen.FnChkChildApproval("TESTCHK", ds, arrFlag)
        Return arrFlag(0)
    End Function

End Module
