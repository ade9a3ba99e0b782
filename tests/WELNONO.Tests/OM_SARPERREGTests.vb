Imports WELNONO.OM_INTACCTS

Public Class OM_SARPERREGTests

    Private Const Tables As String = "<CRT_tSARFPERREG><SI_No>{0}</SI_No><BDPSanRef>BDP4</BDPSanRef><Branch_ID>{1}</Branch_ID><Nam_Of_Product>{4}</Nam_Of_Product>" &
        "<AccNo>6020</AccNo><Nam_Of_Borrower>S. Pillai</Nam_Of_Borrower><Loan_Amt_Sanctioned>{3}</Loan_Amt_Sanctioned><As_On_Date>2026-11-30</As_On_Date>" &
        "<Pre_Dues>150000</Pre_Dues><Int_Pen_Total>21000</Int_Pen_Total><Dat_Of_Ho_Per>2026-12-01</Dat_Of_Ho_Per><Dat_Of_Handle_LAD>2026-12-04</Dat_Of_Handle_LAD>" &
        "<Dat_Of_ForClosure></Dat_Of_ForClosure><OriginalFile>Yes</OriginalFile><Remarks>Notice issued</Remarks></CRT_tSARFPERREG>" &
        "<TBLCONTROL><OprBrID></OprBrID></TBLCONTROL><TBLCONTROLDEF><HDU_PK_ID>{2}</HDU_PK_ID></TBLCONTROLDEF>"

    Public Sub New()
        TestDb.Fresh()
        TestDb.Execute("INSERT INTO GEN_tBranch (BrID, BrName) VALUES ('001', 'Main Road')")
        TestDb.Execute("INSERT INTO GEN_tProduct (PrdID, PrdDesc) VALUES ('HL', 'Housing')")
    End Sub

    Private Shared Function Req(ByVal strTag As String, ByVal strUser As String, Optional ByVal strSlNo As String = "1", Optional ByVal strBranch As String = "001", Optional ByVal strPK As String = "0", Optional ByVal strCount As String = "700000", Optional ByVal strProduct As String = "Housing") As String
        Return TestDb.Request(strTag, strUser, String.Format(Tables, strSlNo, strBranch, strPK, strCount, strProduct), "SARREG", "SARREG")
    End Function

    Private Shared Function Save(ByVal strTag As String, ByVal strUser As String, Optional ByVal strSlNo As String = "1", Optional ByVal strCount As String = "700000") As String()
        Return New OM_SARPERREG().FnSetToDB(Req(strTag, strUser, strSlNo, "001", "0", strCount), "")
    End Function

    Private Shared Function Stored(ByVal strColumn As String) As String
        Return CStr(TestDb.Query("SELECT " & strColumn & " FROM CRT_tSARFPERREG WHERE SI_No = '1'").Rows(0)(0))
    End Function

    <Fact>
    Public Sub InitPage_AnswersWithTheScreen()
        Dim arrRet() As String = New OM_SARPERREG().FnInitPage(Req("N", "MAKER"))
        Assert.Equal("-1", arrRet(0))
        Assert.Equal("001", TestDb.Field(arrRet(1), "Branch_ID"))
    End Sub

    <Fact>
    Public Sub NewRecord_ShowsTheNextSerialNumber()
        Dim arrRet() As String = New OM_SARPERREG().FnFetchFrmDB(Req("N", "MAKER", ""), False)
        Assert.Equal("-1", arrRet(0))
        Assert.Equal("1", TestDb.Field(arrRet(1), "CRT_tSARFPERREG/SI_No"))
    End Sub

    <Fact>
    Public Sub SaveNew_StoresTheRecordAndQueuesIt()
        Assert.Equal("P006", TestDb.MsgIds(Save("NC", "MAKER")(1)))
        Assert.Equal("N", Stored("Approve"))
        Assert.Equal("700000", Stored("Loan_Amt_Sanctioned"))
        Assert.Equal(1, TestDb.Query("SELECT * FROM FRW_tUnAuth WHERE MNUID = 'SARREG' AND SCRMNVAL = '1' AND STATUS = 'U'").Rows.Count)
    End Sub

    <Fact>
    Public Sub SaveNew_UnknownBranchIsRefused()
        Dim arrRet() As String = New OM_SARPERREG().FnSetToDB(Req("NC", "MAKER", "1", "999"), "")
        Assert.Equal("V012", TestDb.MsgIds(arrRet(1)))
        Assert.Equal(0, TestDb.Query("SELECT * FROM CRT_tSARFPERREG").Rows.Count)
    End Sub

    <Fact>
    Public Sub SaveNew_UnknownProductIsRefused()
        Dim arrRet() As String = New OM_SARPERREG().FnSetToDB(Req("NC", "MAKER", "1", "001", "0", "700000", "Gold"), "")
        Assert.Equal("0", arrRet(0))
        Assert.Equal("V009", TestDb.MsgIds(arrRet(1)))
        Assert.Equal(0, TestDb.Query("SELECT * FROM CRT_tSARFPERREG").Rows.Count)
    End Sub

    <Fact>
    Public Sub View_PendingRecordIsRefusedUntilApproved()
        Save("NC", "MAKER")
        Dim arrRet() As String = New OM_SARPERREG().FnFetchFrmDB(Req("V", "CHECKER", "1", ""), False)
        Assert.Equal("1", arrRet(0))
        Assert.Equal("V017", TestDb.MsgIds(arrRet(1)))
        Save("A", "CHECKER")
        arrRet = New OM_SARPERREG().FnFetchFrmDB(Req("V", "CHECKER", "1", ""), False)
        Assert.Equal("-1", arrRet(0))
        Assert.Equal("S. Pillai", TestDb.Field(arrRet(1), "Nam_Of_Borrower"))
        Assert.Equal("A", TestDb.Field(arrRet(1), "evRecStatus"))
    End Sub

    <Fact>
    Public Sub View_UnknownSerialNumberIsRefused()
        Dim arrRet() As String = New OM_SARPERREG().FnFetchFrmDB(Req("V", "CHECKER", "9"), False)
        Assert.Equal("0", arrRet(0))
        Assert.Equal("P019", TestDb.MsgIds(arrRet(1)))
    End Sub

    <Fact>
    Public Sub FetchForModify_LoadsTheRecordOrRefusesAnUnknownOne()
        Save("NC", "MAKER")
        Dim arrRet() As String = New OM_SARPERREG().FnFetchFrmDB(Req("M", "MAKER", "1", "", "0", ""), False)
        Assert.Equal("-1", arrRet(0))
        Assert.Equal("700000", TestDb.Field(arrRet(1), "Loan_Amt_Sanctioned"))
        arrRet = New OM_SARPERREG().FnFetchFrmDB(Req("M", "MAKER", "9"), False)
        Assert.Equal("0", arrRet(0))
        Assert.Equal("V015", TestDb.MsgIds(arrRet(1)))
    End Sub

    <Fact>
    Public Sub Modify_ChangesTheRecordAndItsQueuedCopy()
        Save("NC", "MAKER")
        Assert.Equal("P001", TestDb.MsgIds(Save("MC", "MAKER", "1", "650000")(1)))
        Assert.Equal("650000", Stored("Loan_Amt_Sanctioned"))
        Assert.Contains("<Loan_Amt_Sanctioned>650000<", CStr(TestDb.Query("SELECT SCRXML FROM FRW_tUnAuth WHERE STATUS = 'U'").Rows(0)(0)))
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
    Public Sub Reject_RejectsTheQueuedEntry()
        Save("NC", "MAKER")
        Assert.Equal("P004", TestDb.MsgIds(Save("R", "CHECKER")(1)))
        Assert.Equal("R", CStr(TestDb.Query("SELECT STATUS FROM FRW_tUnAuth WHERE SCRMNVAL = '1'").Rows(0)(0)))
    End Sub

    <Fact>
    Public Sub Delete_ClearsTheQueueEntriesOfTheCustomerKey()
        TestDb.Execute("INSERT INTO FRW_tUnAuth (SCRXML, MNUID, SCRMNVAL) VALUES ('<D/>', 'SARREG', '001|C9')")
        Dim strTables As String = "<CUS_tCusMst><BrId>001</BrId><CusID>C9</CusID><MemLName>Rao</MemLName></CUS_tCusMst>" &
            "<TBLCONTROL><ScrMVal></ScrMVal><MnuID></MnuID></TBLCONTROL><TBLCONTROLDEF><HDU_PK_ID>0</HDU_PK_ID></TBLCONTROLDEF>"
        Dim arrRet() As String = New OM_SARPERREG().FnDeleteFrmDB(TestDb.Request("D", "MAKER", strTables, "SARREG", "SARREG"))
        Assert.Equal("-1", arrRet(0))
        Assert.Equal("P002", TestDb.MsgIds(arrRet(1)))
        Assert.Equal(0, TestDb.Query("SELECT * FROM FRW_tUnAuth").Rows.Count)
    End Sub

    <Fact>
    Public Sub FetchQueued_ShowsTheQueuedCopy()
        Save("NC", "MAKER")
        Dim strPK As String = CStr(TestDb.Query("SELECT UNAUTHID FROM FRW_tUnAuth").Rows(0)(0))
        Dim arrRet() As String = New OM_SARPERREG().FnFetchFrmDB(Req("U", "CHECKER", "1", "", strPK, ""), False)
        Assert.Equal("-1", arrRet(0))
        Assert.Equal("700000", TestDb.Field(arrRet(1), "Loan_Amt_Sanctioned"))
    End Sub

    <Fact>
    Public Sub ListItem_ListsTheBranches()
        Dim strRet As String = New OM_SARPERREG().FnRtnListItem("Branch", Req("V", "MAKER"))
        Assert.Equal("Main Road", TestDb.Field(strRet, "BrName"))
    End Sub

    <Fact>
    Public Sub CustomerTypeEvent_LaysOutTheMemberFields()
        Dim strTables As String = "<CUS_tCusMst><BrID>001</BrID><ConstCode></ConstCode><CustomerType>Member</CustomerType></CUS_tCusMst>" &
            "<CUS_tShrAcctMst><PrdID>SH1</PrdID><WhetherRepatriate>No</WhetherRepatriate></CUS_tShrAcctMst><TBLOMTASK><CTLID>x</CTLID></TBLOMTASK>"
        Dim arrRet() As String = New OM_SARPERREG().FnCallFrmUIEvent(TestDb.Request("N", "MAKER", strTables), "CBOCustomerType", "Change")
        Dim lstCtl = XElement.Parse(arrRet(1)).Descendants("CTLID").Select(Function(x) x.Value).ToList()
        Assert.Contains("TXTPrdID", lstCtl)
        Assert.Contains("CBOEducation", lstCtl)
    End Sub

    <Fact>
    Public Sub Task_ReadOnlyNonIndividualHidesTheRows()
        Dim ds As DataSet = TaskTable()
        Call New OM_SARPERREG().Fntask(ds, "U", "O")
        Dim dr As DataRow = ds.Tables(0).Select("CTLID = 'CBOGrade'")(0)
        Assert.Equal("n", CStr(dr("ENABLE")))
        Assert.Equal("y", CStr(dr("ROWHIDE")))
    End Sub

    <Fact>
    Public Sub TaskMember_NonMemberRebuildsTheTaskTable()
        Dim ds As DataSet = TaskTable()
        ds.Tables(0).Rows.Add("OLD")
        Call New OM_SARPERREG().FntaskMember(ds, "NonMem")
        Assert.Empty(ds.Tables("TBLOMTASK").Select("CTLID = 'OLD'"))
        Assert.Equal("y", CStr(ds.Tables("TBLOMTASK").Select("CTLID = 'TXTPrdID'")(0)("ROWHIDE")))
    End Sub

    <Fact>
    Public Sub SeqNoGen_StartsANewSequenceAtOne()
        Assert.Equal("1", New OM_SARPERREG().FnSeqNoGen("TESTSEQ", "SARSEQ", ""))
    End Sub

    <Fact>
    Public Sub TaskGroup_AppendsOrOverwritesTheLastRow()
        Dim ds As DataSet = TaskTable()
        Dim objScreen As New OM_SARPERREG
        objScreen.FnTaskGroup(ds, "TXTA", "y"c, "y"c, , , , , True)
        objScreen.FnTaskGroup(ds, "TXTB", "n"c)
        Assert.Equal(1, ds.Tables(0).Rows.Count)
        Assert.Equal("TXTB", CStr(ds.Tables(0).Rows(0)("CTLID")))
    End Sub

    <Fact>
    Public Sub ChkChildApproval_KeepsTheRefusalPassedIn()
        Dim ds As New DataSet
        ds.ReadXml(New IO.StringReader("<D><CUS_tCusMst><BrID>001</BrID></CUS_tCusMst><CUS_tShrAcctMst><PrdID>SH1</PrdID><AcctID>7</AcctID></CUS_tShrAcctMst></D>"))
        Dim arrFlag() As String = {"0", "<MESSAGE/>", ""}
        Call New OM_SARPERREG().FnChkChildApproval("TESTCHK", ds, arrFlag)
        Assert.Equal("0", arrFlag(0))
    End Sub

    Private Shared Function TaskTable() As DataSet
        Dim ds As New DataSet
        ds.Tables.Add("TBLOMTASK")
        For Each strCol As String In {"CTLID", "ENABLE", "VISIBLE", "READONLY", "ROWHIDE", "CLEARCTL", "FOCUSTOCTRL"}
            ds.Tables(0).Columns.Add(strCol)
        Next
        Return ds
    End Function

End Class
