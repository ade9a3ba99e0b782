Imports WELNONO.OM_INTACCT

Public Class OM_PartPaymentTests

    Private Const Tables As String = "<INT_tPartPayment><LedgerNo>{0}</LedgerNo><LODNo>{1}</LODNo><InterestAmount>1200</InterestAmount>" &
        "<PrincipalAmount>25000</PrincipalAmount><TransactionDate>2026-12-14</TransactionDate><JVNO>JV88</JVNO><ValueDate>2026-12-14</ValueDate></INT_tPartPayment>" &
        "<TBLCONTROL><LedgerNo>{0}</LedgerNo><OprBrID></OprBrID><TransactionDate></TransactionDate></TBLCONTROL><TBLCONTROLDEF><HDU_PK_ID>{2}</HDU_PK_ID></TBLCONTROLDEF>"

    Public Sub New()
        TestDb.Fresh()
    End Sub

    Private Shared Function Req(ByVal strTag As String, ByVal strUser As String, Optional ByVal strSlNo As String = "1", Optional ByVal strName As String = "LOD5", Optional ByVal strPK As String = "0") As String
        Return TestDb.Request(strTag, strUser, String.Format(Tables, strSlNo, strName, strPK), "PARTPAY", "PARTPAY")
    End Function

    Private Shared Function Save(ByVal strTag As String, ByVal strUser As String, Optional ByVal strSlNo As String = "1", Optional ByVal strName As String = "LOD5") As String()
        Return New OM_PartPayment().FnSetToDB(Req(strTag, strUser, strSlNo, strName), "")
    End Function

    Private Shared Function Stored(ByVal strColumn As String) As String
        Return CStr(TestDb.Query("SELECT " & strColumn & " FROM INT_tPartPayment WHERE LedgerNo = '1'").Rows(0)(0))
    End Function

    <Fact>
    Public Sub InitPage_TakesTheSessionBranch()
        Dim arrRet() As String = New OM_PartPayment().FnInitPage(Req("N", "MAKER"))
        Assert.Equal("-1", arrRet(0))
        Assert.Equal("001", TestDb.Field(arrRet(1), "OprBrID"))
        Assert.Equal(Format(Now, "dd-MM-yyyy"), TestDb.Field(arrRet(1), "TBLCONTROL/TransactionDate"))
    End Sub

    <Fact>
    Public Sub NewRecord_ShowsTheNextSerialNumber()
        Dim arrRet() As String = New OM_PartPayment().FnFetchFrmDB(Req("N", "MAKER", ""), False)
        Assert.Equal("-1", arrRet(0))
        Assert.Equal("1", TestDb.Field(arrRet(1), "TBLCONTROL/LedgerNo"))
    End Sub

    <Fact>
    Public Sub SaveNew_StoresTheRecordAndQueuesIt()
        Assert.Equal("P006", TestDb.MsgIds(Save("NC", "MAKER")(1)))
        Assert.Equal("N", Stored("Approve"))
        Assert.Equal("25000", Stored("PrincipalAmount"))
        Assert.Equal(1, TestDb.Query("SELECT * FROM FRW_tUnAuth WHERE MNUID = 'PARTPAY' AND SCRMNVAL = '1' AND STATUS = 'U'").Rows.Count)
    End Sub

    <Fact>
    Public Sub SaveNew_TakenLedgerNumberIsRefused()
        Save("NC", "MAKER")
        Assert.Equal("E001", TestDb.MsgIds(Save("NC", "MAKER", "1", "LOD9")(1)))
        Assert.Equal("LOD5", Stored("LODNo"))
    End Sub

    <Fact>
    Public Sub View_ShowsTheSavedRecord()
        Save("NC", "MAKER")
        Dim arrRet() As String = New OM_PartPayment().FnFetchFrmDB(Req("V", "CHECKER", "1", ""), False)
        Assert.Equal("-1", arrRet(0))
        Assert.Equal("LOD5", TestDb.Field(arrRet(1), "LODNo"))
    End Sub

    <Fact>
    Public Sub View_UnknownSerialNumberIsRefused()
        Dim arrRet() As String = New OM_PartPayment().FnFetchFrmDB(Req("V", "CHECKER", "9"), False)
        Assert.Equal("0", arrRet(0))
        Assert.Equal("P019", TestDb.MsgIds(arrRet(1)))
    End Sub

    <Fact>
    Public Sub FetchForModify_LoadsTheRecordOrRefusesAnUnknownOne()
        Save("NC", "MAKER")
        Dim arrRet() As String = New OM_PartPayment().FnFetchFrmDB(Req("M", "MAKER", "1", ""), False)
        Assert.Equal("-1", arrRet(0))
        Assert.Equal("LOD5", TestDb.Field(arrRet(1), "LODNo"))
        arrRet = New OM_PartPayment().FnFetchFrmDB(Req("M", "MAKER", "9"), False)
        Assert.Equal("0", arrRet(0))
        Assert.Equal("V194", TestDb.MsgIds(arrRet(1)))
    End Sub

    <Fact>
    Public Sub Modify_ChangesTheRecordAndQueuesIt()
        Save("NC", "MAKER")
        Assert.Equal("P001", TestDb.MsgIds(Save("MC", "MAKER", "1", "LOD6")(1)))
        Assert.Equal("LOD6", Stored("LODNo"))
        Assert.Contains("LOD6", CStr(TestDb.Query("SELECT SCRXML FROM FRW_tUnAuth WHERE MNUID = 'PARTPAY' AND STATUS = 'U'").Rows(0)(0)))
    End Sub

    <Fact>
    Public Sub Modify_UnknownSerialNumberAnswersWithError()
        Assert.Equal("E001", TestDb.MsgIds(Save("MC", "MAKER", "9")(1)))
    End Sub

    <Fact>
    Public Sub Approve_ByAnotherUserApprovesTheRecordAndClearsTheQueue()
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
        Assert.Equal("V194", TestDb.MsgIds(New OM_PartPayment().FnFetchFrmDB(Req("M", "MAKER"), False)(1)))
    End Sub

    <Fact>
    Public Sub Delete_RemovesTheRecordOnce()
        Save("NC", "MAKER")
        Assert.Equal("P002", TestDb.MsgIds(New OM_PartPayment().FnDeleteFrmDB(Req("D", "MAKER"))(1)))
        Assert.Equal(0, TestDb.Query("SELECT * FROM INT_tPartPayment").Rows.Count)
        Assert.Equal("E001", TestDb.MsgIds(New OM_PartPayment().FnDeleteFrmDB(Req("D", "MAKER"))(1)))
    End Sub

    <Fact>
    Public Sub FetchQueued_ShowsTheQueuedCopy()
        Save("NC", "MAKER")
        Dim strPK As String = CStr(TestDb.Query("SELECT UNAUTHID FROM FRW_tUnAuth").Rows(0)(0))
        Dim arrRet() As String = New OM_PartPayment().FnFetchFrmDB(Req("U", "CHECKER", "1", "", strPK), False)
        Assert.Equal("-1", arrRet(0))
        Assert.Equal("LOD5", TestDb.Field(arrRet(1), "LODNo"))
    End Sub

    <Fact>
    Public Sub ListItem_ListsTheBranches()
        TestDb.Execute("INSERT INTO GEN_tBranch (BrID, BrName) VALUES ('001', 'Main Road')")
        Dim strRet As String = New OM_PartPayment().FnRtnListItem("Branch", Req("V", "MAKER"))
        Assert.Equal("Main Road", TestDb.Field(strRet, "BrName"))
    End Sub

    <Fact>
    Public Sub UIEvent_AnswersWithTheScreen()
        Dim arrRet() As String = New OM_PartPayment().FnCallFrmUIEvent(Req("N", "MAKER"), "TXTLedgerNo", "Change")
        Assert.Equal("-1", arrRet(0))
        Assert.Equal("JV88", TestDb.Field(arrRet(1), "JVNO"))
    End Sub

    <Fact>
    Public Sub Task_ReadOnlyNonIndividualHidesTheRows()
        Dim ds As DataSet = TaskTable()
        Call New OM_PartPayment().Fntask(ds, "U", "O")
        Dim dr As DataRow = ds.Tables(0).Select("CTLID = 'CBOGrade'")(0)
        Assert.Equal("n", CStr(dr("ENABLE")))
        Assert.Equal("y", CStr(dr("ROWHIDE")))
    End Sub

    <Fact>
    Public Sub TaskMember_NonMemberRebuildsTheTaskTable()
        Dim ds As DataSet = TaskTable()
        ds.Tables(0).Rows.Add("OLD")
        Call New OM_PartPayment().FntaskMember(ds, "NonMem")
        Assert.Empty(ds.Tables("TBLOMTASK").Select("CTLID = 'OLD'"))
        Assert.Equal("y", CStr(ds.Tables("TBLOMTASK").Select("CTLID = 'TXTPrdID'")(0)("ROWHIDE")))
    End Sub

    <Fact>
    Public Sub SeqNoGen_StartsANewSequenceAtOne()
        Assert.Equal("1", New OM_PartPayment().FnSeqNoGen("TESTSEQ", "PPSEQ", ""))
    End Sub

    <Fact>
    Public Sub TaskGroup_AppendsOrOverwritesTheLastRow()
        Dim ds As DataSet = TaskTable()
        Dim objScreen As New OM_PartPayment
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
        Call New OM_PartPayment().FnChkChildApproval("TESTCHK", ds, arrFlag)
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
