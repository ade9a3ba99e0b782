Imports WELNONO.OM_INTACCTS

Public Class OM_CLEARPROTests

    Private Const Tables As String = "<CRT_tCleaRegProposal><SI_No>{0}</SI_No><BrId>001</BrId><Name_Of_Party>{1}</Name_Of_Party><Type_Of_Loan>Term loan</Type_Of_Loan>" &
        "<Amount>{3}</Amount><Amount_Recommended>900000</Amount_Recommended><Date>2026-12-08</Date><InPrincipleGivenBy>Regional office</InPrincipleGivenBy>" &
        "</CRT_tCleaRegProposal><TBLCONTROL><OprBrID></OprBrID></TBLCONTROL><TBLCONTROLDEF><HDU_PK_ID>{2}</HDU_PK_ID></TBLCONTROLDEF>"

    Public Sub New()
        TestDb.Fresh()
    End Sub

    Private Shared Function Req(ByVal strTag As String, ByVal strUser As String, Optional ByVal strSlNo As String = "1", Optional ByVal strParty As String = "Lakshmi Mills", Optional ByVal strPK As String = "0", Optional ByVal strCount As String = "1000000") As String
        Return TestDb.Request(strTag, strUser, String.Format(Tables, strSlNo, strParty, strPK, strCount), "CLRPRO", "CLRPRO")
    End Function

    Private Shared Function Save(ByVal strTag As String, ByVal strUser As String, Optional ByVal strSlNo As String = "1", Optional ByVal strCount As String = "1000000") As String()
        Return New OM_CLEARPRO().FnSetToDB(Req(strTag, strUser, strSlNo, "Lakshmi Mills", "0", strCount), "")
    End Function

    Private Shared Function Stored(ByVal strColumn As String) As String
        Return CStr(TestDb.Query("SELECT " & strColumn & " FROM CRT_tCleaRegProposal WHERE SI_No = '1'").Rows(0)(0))
    End Function

    <Fact>
    Public Sub InitPage_AnswersWithTheScreen()
        Dim arrRet() As String = New OM_CLEARPRO().FnInitPage(Req("N", "MAKER"))
        Assert.Equal("-1", arrRet(0))
        Assert.Equal("Lakshmi Mills", TestDb.Field(arrRet(1), "Name_Of_Party"))
    End Sub

    <Fact>
    Public Sub NewRecord_ShowsTheNextSerialNumber()
        Dim arrRet() As String = New OM_CLEARPRO().FnFetchFrmDB(Req("N", "MAKER", ""), False)
        Assert.Equal("-1", arrRet(0))
        Assert.Equal("1", TestDb.Field(arrRet(1), "CRT_tCleaRegProposal/SI_No"))
    End Sub

    <Fact>
    Public Sub SaveNew_StoresTheRecordAndQueuesIt()
        Assert.Equal("P006", TestDb.MsgIds(Save("NC", "MAKER")(1)))
        Assert.Equal("N", Stored("Approve"))
        Assert.Equal("1000000", Stored("Amount"))
        Assert.Equal(1, TestDb.Query("SELECT * FROM FRW_tUnAuth WHERE MNUID = 'CLRPRO' AND SCRMNVAL = '1' AND STATUS = 'U'").Rows.Count)
    End Sub

    <Fact>
    Public Sub View_PendingRecordIsRefusedUntilApproved()
        Save("NC", "MAKER")
        Dim arrRet() As String = New OM_CLEARPRO().FnFetchFrmDB(Req("V", "CHECKER", "1", ""), False)
        Assert.Equal("1", arrRet(0))
        Assert.Equal("V017", TestDb.MsgIds(arrRet(1)))
        Save("A", "CHECKER")
        arrRet = New OM_CLEARPRO().FnFetchFrmDB(Req("V", "CHECKER", "1", ""), False)
        Assert.Equal("-1", arrRet(0))
        Assert.Equal("Lakshmi Mills", TestDb.Field(arrRet(1), "Name_Of_Party"))
        Assert.Equal("A", TestDb.Field(arrRet(1), "evRecStatus"))
    End Sub

    <Fact>
    Public Sub View_UnknownSerialNumberIsRefused()
        Dim arrRet() As String = New OM_CLEARPRO().FnFetchFrmDB(Req("V", "CHECKER", "9"), False)
        Assert.Equal("0", arrRet(0))
        Assert.Equal("P019", TestDb.MsgIds(arrRet(1)))
    End Sub

    <Fact>
    Public Sub FetchForModify_LoadsTheRecordOrRefusesAnUnknownOne()
        Save("NC", "MAKER")
        Dim arrRet() As String = New OM_CLEARPRO().FnFetchFrmDB(Req("M", "MAKER", "1", "", "0", ""), False)
        Assert.Equal("-1", arrRet(0))
        Assert.Equal("1000000", TestDb.Field(arrRet(1), "Amount"))
        arrRet = New OM_CLEARPRO().FnFetchFrmDB(Req("M", "MAKER", "9"), False)
        Assert.Equal("0", arrRet(0))
        Assert.Equal("V015", TestDb.MsgIds(arrRet(1)))
    End Sub

    <Fact>
    Public Sub Modify_ChangesTheRecordAndItsQueuedCopy()
        Save("NC", "MAKER")
        Assert.Equal("P001", TestDb.MsgIds(Save("MC", "MAKER", "1", "1100000")(1)))
        Assert.Equal("1100000", Stored("Amount"))
        Assert.Contains("<Amount>1100000<", CStr(TestDb.Query("SELECT SCRXML FROM FRW_tUnAuth WHERE STATUS = 'U'").Rows(0)(0)))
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
        TestDb.Execute("INSERT INTO FRW_tUnAuth (SCRXML, MNUID, SCRMNVAL) VALUES ('<D/>', 'CLRPRO', '001|C9')")
        Dim strTables As String = "<CUS_tCusMst><BrId>001</BrId><CusID>C9</CusID><MemLName>Rao</MemLName></CUS_tCusMst>" &
            "<TBLCONTROL><ScrMVal></ScrMVal><MnuID></MnuID></TBLCONTROL><TBLCONTROLDEF><HDU_PK_ID>0</HDU_PK_ID></TBLCONTROLDEF>"
        Dim arrRet() As String = New OM_CLEARPRO().FnDeleteFrmDB(TestDb.Request("D", "MAKER", strTables, "CLRPRO", "CLRPRO"))
        Assert.Equal("-1", arrRet(0))
        Assert.Equal("P002", TestDb.MsgIds(arrRet(1)))
        Assert.Equal(0, TestDb.Query("SELECT * FROM FRW_tUnAuth").Rows.Count)
    End Sub

    <Fact>
    Public Sub FetchQueued_ShowsTheQueuedCopy()
        Save("NC", "MAKER")
        Dim strPK As String = CStr(TestDb.Query("SELECT UNAUTHID FROM FRW_tUnAuth").Rows(0)(0))
        Dim arrRet() As String = New OM_CLEARPRO().FnFetchFrmDB(Req("U", "CHECKER", "1", "", strPK, ""), False)
        Assert.Equal("-1", arrRet(0))
        Assert.Equal("1000000", TestDb.Field(arrRet(1), "Amount"))
    End Sub

    <Fact>
    Public Sub ListItem_ListsTheBranches()
        TestDb.Execute("INSERT INTO GEN_tBranch (BrID, BrName) VALUES ('001', 'Main Road')")
        Dim strRet As String = New OM_CLEARPRO().FnRtnListItem("Branch", Req("V", "MAKER"))
        Assert.Equal("Main Road", TestDb.Field(strRet, "BrName"))
    End Sub

    <Fact>
    Public Sub CustomerTypeEvent_LaysOutTheMemberFields()
        Dim strTables As String = "<CUS_tCusMst><BrID>001</BrID><ConstCode></ConstCode><CustomerType>Member</CustomerType></CUS_tCusMst>" &
            "<CUS_tShrAcctMst><PrdID>SH1</PrdID><WhetherRepatriate>No</WhetherRepatriate></CUS_tShrAcctMst><TBLOMTASK><CTLID>x</CTLID></TBLOMTASK>"
        Dim arrRet() As String = New OM_CLEARPRO().FnCallFrmUIEvent(TestDb.Request("N", "MAKER", strTables), "CBOCustomerType", "Change")
        Dim lstCtl = XElement.Parse(arrRet(1)).Descendants("CTLID").Select(Function(x) x.Value).ToList()
        Assert.Contains("TXTPrdID", lstCtl)
        Assert.Contains("CBOEducation", lstCtl)
    End Sub

    <Fact>
    Public Sub Task_ReadOnlyNonIndividualHidesTheRows()
        Dim ds As DataSet = TaskTable()
        Call New OM_CLEARPRO().Fntask(ds, "U", "O")
        Dim dr As DataRow = ds.Tables(0).Select("CTLID = 'CBOGrade'")(0)
        Assert.Equal("n", CStr(dr("ENABLE")))
        Assert.Equal("y", CStr(dr("ROWHIDE")))
    End Sub

    <Fact>
    Public Sub TaskMember_NonMemberRebuildsTheTaskTable()
        Dim ds As DataSet = TaskTable()
        ds.Tables(0).Rows.Add("OLD")
        Call New OM_CLEARPRO().FntaskMember(ds, "NonMem")
        Assert.Empty(ds.Tables("TBLOMTASK").Select("CTLID = 'OLD'"))
        Assert.Equal("y", CStr(ds.Tables("TBLOMTASK").Select("CTLID = 'TXTPrdID'")(0)("ROWHIDE")))
    End Sub

    <Fact>
    Public Sub SeqNoGen_StartsANewSequenceAtOne()
        Assert.Equal("1", New OM_CLEARPRO().FnSeqNoGen("TESTSEQ", "CLRSEQ", ""))
    End Sub

    <Fact>
    Public Sub TaskGroup_AppendsOrOverwritesTheLastRow()
        Dim ds As DataSet = TaskTable()
        Dim objScreen As New OM_CLEARPRO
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
        Call New OM_CLEARPRO().FnChkChildApproval("TESTCHK", ds, arrFlag)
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
