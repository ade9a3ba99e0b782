Imports WELNONO.OM_INTACCTS

Public Class OM_TRANINDTests

    Private Const Grid As String = "<NewDataSet><ITEMDET Item_Code=""F12"" Item_Name=""Pay-in slips"" Quantity=""{0}"" /><ITEMDET Item_Code=""F30"" Item_Name=""Cheque books"" Quantity=""40"" /></NewDataSet>"

    Public Sub New()
        TestDb.Fresh()
    End Sub

    Private Shared Function Req(ByVal strTag As String, ByVal strUser As String, Optional ByVal strNo As String = "1", Optional ByVal strQty As String = "500", Optional ByVal strPK As String = "0") As String
        Dim strGrid As String = If(strQty = "", "", String.Format(Grid, strQty))
        Dim strTables As String = "<CUS_tTranIndentMas><Indent_No>" & strNo & "</Indent_No><Indent_Date>2026-12-12</Indent_Date></CUS_tTranIndentMas>" &
            New XElement("TBLCONTROL", New XElement("Branch_Id", "001"), New XElement("IndentDet_GrdXml", strGrid)).ToString() &
            "<TBLCONTROLDEF><HDU_PK_ID>" & strPK & "</HDU_PK_ID></TBLCONTROLDEF>"
        Return TestDb.Request(strTag, strUser, strTables, "TRAIND", "TRAIND")
    End Function

    Private Shared Function Save(ByVal strTag As String, ByVal strUser As String, Optional ByVal strNo As String = "1", Optional ByVal strQty As String = "500") As String()
        Return New OM_TRANIND().FnSetToDB(Req(strTag, strUser, strNo, strQty), "")
    End Function

    Private Shared Function Stored(ByVal strColumn As String) As String
        Return CStr(TestDb.Query("SELECT " & strColumn & " FROM CUS_tTranIndentMas WHERE Indent_No = '1'").Rows(0)(0))
    End Function

    <Fact>
    Public Sub InitPage_TakesTheSessionBranch()
        Dim arrRet() As String = New OM_TRANIND().FnInitPage(Req("N", "MAKER"))
        Assert.Equal("-1", arrRet(0))
        Assert.Equal("001", TestDb.Field(arrRet(1), "TBLCONTROL/Branch_Id"))
    End Sub

    <Fact>
    Public Sub NewRecord_ShowsTheNextIndentNumber()
        Dim arrRet() As String = New OM_TRANIND().FnFetchFrmDB(Req("N", "MAKER", ""), False)
        Assert.Equal("-1", arrRet(0))
        Assert.Equal("1", TestDb.Field(arrRet(1), "Indent_No"))
    End Sub

    <Fact>
    Public Sub SaveNew_StoresTheIndentWithItsItemsAndQueuesIt()
        Assert.Equal("P006", TestDb.MsgIds(Save("NC", "MAKER")(1)))
        Assert.Equal("N", Stored("Approve"))
        Assert.Equal("001", Stored("Branch_Id"))
        Assert.Equal("500", CStr(TestDb.Query("SELECT Quantity FROM CUS_tTranIndentDet WHERE Indent_No = '1' AND Item_Code = 'F12'").Rows(0)(0)))
        Assert.Equal(1, TestDb.Query("SELECT * FROM FRW_tUnAuth WHERE MNUID = 'TRAIND' AND SCRMNVAL = '1' AND STATUS = 'U'").Rows.Count)
    End Sub

    <Fact>
    Public Sub SaveNew_TakenIndentNumberIsRefused()
        Save("NC", "MAKER")
        Assert.Equal("E001", TestDb.MsgIds(Save("NC", "MAKER", "1", "900")(1)))
        Assert.Equal(2, TestDb.Query("SELECT * FROM CUS_tTranIndentDet").Rows.Count)
    End Sub

    <Fact>
    Public Sub View_ShowsTheIndentAndItsItemGrid()
        Save("NC", "MAKER")
        Dim arrRet() As String = New OM_TRANIND().FnFetchFrmDB(Req("V", "CHECKER", "1", ""), False)
        Assert.Equal("-1", arrRet(0))
        Assert.Equal("2026-12-12", TestDb.Field(arrRet(1), "Indent_Date"))
        Assert.Contains("Cheque books", TestDb.Field(arrRet(1), "TBLCONTROL/IndentDet_GrdXml"))
    End Sub

    <Fact>
    Public Sub FetchForModify_LoadsAnIndentWithoutItemsOrRefusesAnUnknownOne()
        Save("NC", "MAKER", "1", "")
        Dim arrRet() As String = New OM_TRANIND().FnFetchFrmDB(Req("M", "MAKER", "1", ""), False)
        Assert.Equal("-1", arrRet(0))
        Assert.Equal("001", TestDb.Field(arrRet(1), "TBLCONTROL/Branch_Id"))
        arrRet = New OM_TRANIND().FnFetchFrmDB(Req("M", "MAKER", "9"), False)
        Assert.Equal("0", arrRet(0))
        Assert.Equal("V194", TestDb.MsgIds(arrRet(1)))
    End Sub

    <Fact>
    Public Sub Modify_ReplacesTheItemsAndQueuesTheIndent()
        Save("NC", "MAKER")
        Assert.Equal("P001", TestDb.MsgIds(Save("MC", "MAKER", "1", "750")(1)))
        Assert.Equal("750", CStr(TestDb.Query("SELECT Quantity FROM CUS_tTranIndentDet WHERE Item_Code = 'F12'").Rows(0)(0)))
        Assert.Equal(2, TestDb.Query("SELECT * FROM CUS_tTranIndentDet").Rows.Count)
        Assert.Contains("750", CStr(TestDb.Query("SELECT SCRXML FROM FRW_tUnAuth WHERE MNUID = 'TRAIND' AND STATUS = 'U'").Rows(0)(0)))
    End Sub

    <Fact>
    Public Sub Approve_ByAnotherUserApprovesTheIndentAndClearsTheQueue()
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
    Public Sub Reject_MarksTheIndent()
        Save("NC", "MAKER")
        Assert.Equal("P004", TestDb.MsgIds(Save("R", "CHECKER")(1)))
        Assert.Equal("R", Stored("Approve"))
    End Sub

    <Fact>
    Public Sub Delete_RemovesTheIndentAndItsItemsOnce()
        Save("NC", "MAKER")
        Assert.Equal("P002", TestDb.MsgIds(New OM_TRANIND().FnDeleteFrmDB(Req("D", "MAKER"))(1)))
        Assert.Equal(0, TestDb.Query("SELECT * FROM CUS_tTranIndentDet").Rows.Count)
        Assert.Equal("E001", TestDb.MsgIds(New OM_TRANIND().FnDeleteFrmDB(Req("D", "MAKER"))(1)))
    End Sub

    <Fact>
    Public Sub FetchQueued_ShowsTheQueuedCopy()
        Save("NC", "MAKER")
        Dim strPK As String = CStr(TestDb.Query("SELECT UNAUTHID FROM FRW_tUnAuth").Rows(0)(0))
        Dim arrRet() As String = New OM_TRANIND().FnFetchFrmDB(Req("U", "CHECKER", "1", "", strPK), False)
        Assert.Equal("-1", arrRet(0))
        Assert.Contains("Pay-in slips", TestDb.Field(arrRet(1), "IndentDet_GrdXml"))
    End Sub

    <Fact>
    Public Sub ListItem_ListsTheBranches()
        TestDb.Execute("INSERT INTO GEN_tBranch (BrID, BrName) VALUES ('001', 'Main Road')")
        Dim strRet As String = New OM_TRANIND().FnRtnListItem("Branch", Req("V", "MAKER"))
        Assert.Equal("Main Road", TestDb.Field(strRet, "BrName"))
    End Sub

    <Fact>
    Public Sub CustomerTypeEvent_LaysOutTheMemberFields()
        Dim strTables As String = "<CUS_tCusMst><BrID>001</BrID><ConstCode></ConstCode><CustomerType>Member</CustomerType></CUS_tCusMst>" &
            "<CUS_tShrAcctMst><PrdID>SH1</PrdID><WhetherRepatriate>No</WhetherRepatriate></CUS_tShrAcctMst><TBLOMTASK><CTLID>x</CTLID></TBLOMTASK>"
        Dim arrRet() As String = New OM_TRANIND().FnCallFrmUIEvent(TestDb.Request("N", "MAKER", strTables), "CBOCustomerType", "Change")
        Dim lstCtl = XElement.Parse(arrRet(1)).Descendants("CTLID").Select(Function(x) x.Value).ToList()
        Assert.Contains("TXTPrdID", lstCtl)
        Assert.Contains("CBOEducation", lstCtl)
    End Sub

    <Fact>
    Public Sub Task_ReadOnlyNonIndividualHidesTheRows()
        Dim ds As DataSet = TaskTable()
        Call New OM_TRANIND().Fntask(ds, "U", "O")
        Dim dr As DataRow = ds.Tables(0).Select("CTLID = 'CBOGrade'")(0)
        Assert.Equal("n", CStr(dr("ENABLE")))
        Assert.Equal("y", CStr(dr("ROWHIDE")))
    End Sub

    <Fact>
    Public Sub TaskMember_NonMemberRebuildsTheTaskTable()
        Dim ds As DataSet = TaskTable()
        ds.Tables(0).Rows.Add("OLD")
        Call New OM_TRANIND().FntaskMember(ds, "NonMem")
        Assert.Empty(ds.Tables("TBLOMTASK").Select("CTLID = 'OLD'"))
        Assert.Equal("y", CStr(ds.Tables("TBLOMTASK").Select("CTLID = 'TXTPrdID'")(0)("ROWHIDE")))
    End Sub

    <Fact>
    Public Sub SeqNoGen_StartsANewSequenceAtOne()
        Assert.Equal("1", New OM_TRANIND().FnSeqNoGen("TESTSEQ", "INDSEQ", ""))
    End Sub

    <Fact>
    Public Sub TaskGroup_AppendsOrOverwritesTheLastRow()
        Dim ds As DataSet = TaskTable()
        Dim objScreen As New OM_TRANIND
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
        Call New OM_TRANIND().FnChkChildApproval("TESTCHK", ds, arrFlag)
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
