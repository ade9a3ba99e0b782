Imports WELNONO.INTACCTS.OM

Public Class OM_RelaxationLSOTests

    ''' <summary>
    ''' strSlNo fills SlNo, strNature the nature (Margin by default, empty to leave it to the fetch)
    ''' and strKey the HDU_PK_ID; OprBrID is left empty for the screen to fill.
    ''' </summary>
    Private Shared Function Relax(ByVal strSlNo As String, Optional ByVal strNature As String = "Margin", Optional ByVal strKey As String = "0") As String
        Return "<TBLCONTROL><SlNo>" & strSlNo & "</SlNo><BrID>001</BrID><SanctionReference>LSO/7</SanctionReference><Name>Ravi</Name><AmountSanction>50000</AmountSanction>" &
            "<PrdType>HL</PrdType><Natureofrelaxation>" & strNature & "</Natureofrelaxation><DetailofRelaxation>Margin 10%</DetailofRelaxation><Dateofrelaxation>2026-12-01</Dateofrelaxation>" &
            "<Remarks>Agreed</Remarks><OprBrID></OprBrID></TBLCONTROL><TBLCONTROLDEF><HDU_PK_ID>" & strKey & "</HDU_PK_ID></TBLCONTROLDEF>"
    End Function

    ''' <summary>
    ''' Adds a customer of the given type whose share account has product HL, plus one empty
    ''' TBLOMTASK row for the layout methods to work on.
    ''' </summary>
    Private Shared Function Customer(ByVal strCusType As String) As String
        Return "<CUS_tCusMst><BrID>001</BrID><ConstCode></ConstCode><CustomerType>" & strCusType & "</CustomerType></CUS_tCusMst>" &
            "<CUS_tShrAcctMst><PrdID>HL</PrdID><AcctID>9</AcctID><WhetherRepatriate>No</WhetherRepatriate></CUS_tShrAcctMst><TBLOMTASK><CTLID></CTLID></TBLOMTASK>"
    End Function

    ''' <summary>
    ''' Every save goes in as maker with the new-confirm tag NC; the flag is passed as the text
    ''' False.
    ''' </summary>
    Private Shared Function Save(ByVal strSlNo As String) As String()
        Return New OM_RelaxationLSO().FnSetToDB(TestDb.Request("NC", "maker", Relax(strSlNo)), "False")
    End Function

    Private Shared Function Tasks() As DataSet
        Dim ds As New DataSet
        ' The fragments are wrapped in one DETAIL root so ReadXml accepts them and builds the
        ' CUS_tCusMst, CUS_tShrAcctMst and TBLOMTASK tables.
        ds.ReadXml(New IO.StringReader("<DETAIL>" & Customer("Member") & "</DETAIL>"))
        Return ds
    End Function

    <Fact>
    Public Sub InitPage_SetsOperatingBranch()
        TestDb.Fresh()
        ' The branch given through strBr is what init writes into OprBrID.
        Dim arrRet() As String = New OM_RelaxationLSO().FnInitPage(TestDb.Request("N", "u1", Relax(""), strBr:="007"))
        Assert.Equal("-1", arrRet(0))
        Assert.Equal("007", TestDb.Field(arrRet(1), "OprBrID"))
    End Sub

    <Fact>
    Public Sub New_GivesNextSerialNumber()
        TestDb.Fresh()
        ' A new fetch takes the next serial number, which is 1 on a fresh database.
        Dim arrRet() As String = New OM_RelaxationLSO().FnFetchFrmDB(TestDb.Request("N", "u1", Relax("")))
        Assert.Equal("-1", arrRet(0))
        Assert.Equal("1", TestDb.Field(arrRet(1), "SlNo"))
    End Sub

    <Fact>
    Public Sub Save_StoresRelaxationAndQueuesIt()
        TestDb.Fresh()
        Dim arrRet() As String = Save("1")
        Assert.Equal("-1", arrRet(0))
        ' A new save answers P020, stores the row with Approve N and queues one FRW_tUnAuth row
        ' under menu M1 with the serial number as SCRMNVAL.
        Assert.Equal("P020", TestDb.MsgIds(arrRet(1)))
        Dim dt As DataTable = TestDb.Query("SELECT Name, Natureofrelaxation, Approve FROM HO_tRelaxationLSO WHERE SlNo = '1'")
        Assert.Equal("Margin", CStr(dt.Rows(0)("Natureofrelaxation")))
        Assert.Equal("N", CStr(dt.Rows(0)("Approve")))
        Assert.Equal(1, TestDb.Query("SELECT * FROM FRW_tUnAuth WHERE MNUID = 'M1' AND SCRMNVAL = '1'").Rows.Count)
    End Sub

    <Fact>
    Public Sub Modify_FetchesStoredRelaxation()
        TestDb.Fresh()
        Save("1")
        ' The nature is sent empty, so Margin in the answer can only come from the stored row.
        Dim strReq As String = TestDb.Request("M", "u1", Relax("1", ""))
        Dim arrRet() As String = New OM_RelaxationLSO().FnFetchFrmDB(strReq)
        Assert.Equal("-1", arrRet(0))
        Assert.Equal("Margin", TestDb.Field(arrRet(1), "Natureofrelaxation"))
        Assert.Equal("LSO/7", TestDb.Field(arrRet(1), "SanctionReference"))
    End Sub

    <Fact>
    Public Sub ModifyConfirm_UpdatesRelaxation()
        TestDb.Fresh()
        Save("1")
        ' Modify-confirm also answers P020, and the table must hold Tenure afterward.
        Dim arrRet() As String = New OM_RelaxationLSO().FnSetToDB(TestDb.Request("MC", "u1", Relax("1", "Tenure")), "False")
        Assert.Equal("-1", arrRet(0))
        Assert.Equal("P020", TestDb.MsgIds(arrRet(1)))
        Assert.Equal("Tenure", CStr(TestDb.Query("SELECT Natureofrelaxation FROM HO_tRelaxationLSO").Rows(0)(0)))
    End Sub

    <Fact>
    Public Sub QueueView_ReadsQueuedScreen()
        TestDb.Fresh()
        Save("1")
        Dim strID As String = TestDb.Query("SELECT UNAUTHID FROM FRW_tUnAuth").Rows(0)(0).ToString()
        ' The queue entry's UNAUTHID is sent as HDU_PK_ID; the U fetch returns the queued data and
        ' echoes that ID.
        Dim arrRet() As String = New OM_RelaxationLSO().FnFetchFrmDB(TestDb.Request("U", "checker", Relax("1", "", strID)))
        Assert.Equal("-1", arrRet(0))
        Assert.Equal("Margin", TestDb.Field(arrRet(1), "Natureofrelaxation"))
        Assert.Equal(strID, TestDb.Field(arrRet(1), "HDU_PK_ID"))
    End Sub

    <Fact>
    Public Sub Approve_MarksApproved()
        TestDb.Fresh()
        Save("1")
        Dim arrRet() As String = New OM_RelaxationLSO().FnSetToDB(TestDb.Request("A", "checker", Relax("1")), "False")
        Assert.Equal("-1", arrRet(0))
        Assert.Equal("P003", TestDb.MsgIds(arrRet(1)))
        ' Approval turns Approve from N to Y.
        Assert.Equal("Y", CStr(TestDb.Query("SELECT Approve FROM HO_tRelaxationLSO").Rows(0)(0)))
    End Sub

    <Fact>
    Public Sub Approve_ByTheMaker_AnswersStatus0WithP014()
        TestDb.Fresh()
        Save("1")
        ' Approval by the user who saved the entry answers status 0 with P014.
        Dim arrRet() As String = New OM_RelaxationLSO().FnSetToDB(TestDb.Request("A", "maker", Relax("1")), "False")
        Assert.Equal("0", arrRet(0))
        Assert.Equal("P014", TestDb.MsgIds(arrRet(1)))
    End Sub

    <Fact>
    Public Sub Approve_NothingPending_AnswersP007()
        TestDb.Fresh()
        ' Serial 5 was never saved, so there is nothing to approve: any status but -1 passes, with
        ' P007.
        Dim arrRet() As String = New OM_RelaxationLSO().FnSetToDB(TestDb.Request("A", "checker", Relax("5")), "False")
        Assert.NotEqual("-1", arrRet(0))
        Assert.Equal("P007", TestDb.MsgIds(arrRet(1)))
    End Sub

    <Fact>
    Public Sub Reject_MarksRejected()
        TestDb.Fresh()
        Save("1")
        Dim arrRet() As String = New OM_RelaxationLSO().FnSetToDB(TestDb.Request("R", "checker", Relax("1")), "False")
        Assert.Equal("P004", TestDb.MsgIds(arrRet(1)))
        Assert.Equal("R", CStr(TestDb.Query("SELECT Approve FROM HO_tRelaxationLSO").Rows(0)(0)))
    End Sub

    <Fact>
    Public Sub Approve_AfterReject_IsRefused()
        TestDb.Fresh()
        Save("1")
        Call New OM_RelaxationLSO().FnSetToDB(TestDb.Request("R", "checker", Relax("1")), "False")
        ' A rejected entry cannot be approved: status 0, no P003, and Approve stays R.
        Dim arrRet() As String = New OM_RelaxationLSO().FnSetToDB(TestDb.Request("A", "checker", Relax("1")), "False")
        Assert.Equal("0", arrRet(0))
        Assert.DoesNotContain("P003", TestDb.MsgIds(arrRet(1)))
        Assert.Equal("R", CStr(TestDb.Query("SELECT Approve FROM HO_tRelaxationLSO").Rows(0)(0)))
    End Sub

    <Fact>
    Public Sub Reject_Unknown_AnswersStatus0WithE001()
        TestDb.Fresh()
        ' Rejecting serial 9, which was never saved, answers status 0 with E001.
        Dim arrRet() As String = New OM_RelaxationLSO().FnSetToDB(TestDb.Request("R", "checker", Relax("9")), "False")
        Assert.Equal("0", arrRet(0))
        Assert.Equal("E001", TestDb.MsgIds(arrRet(1)))
    End Sub

    <Fact>
    Public Sub Delete_RemovesRelaxation()
        TestDb.Fresh()
        Save("1")
        Dim arrRet() As String = New OM_RelaxationLSO().FnDeleteFrmDB(TestDb.Request("D", "u1", Relax("1")))
        Assert.Equal("P002", TestDb.MsgIds(arrRet(1)))
        ' Delete answers P002 and leaves HO_tRelaxationLSO empty.
        Assert.Equal(0, TestDb.Query("SELECT * FROM HO_tRelaxationLSO").Rows.Count)
    End Sub

    <Fact>
    Public Sub Delete_Unknown_AnswersE001()
        TestDb.Fresh()
        Dim arrRet() As String = New OM_RelaxationLSO().FnDeleteFrmDB(TestDb.Request("D", "u1", Relax("9")))
        Assert.Equal("E001", TestDb.MsgIds(arrRet(1)))
    End Sub

    <Fact>
    Public Sub ListItem_ChargesOfProduct()
        TestDb.Fresh()
        ' Two charges on different products are inserted; only C1 comes back, matching the HL
        ' product of the customer's share account in the request.
        TestDb.Execute("INSERT INTO GEN_tPrdCharge (PrdID, ChargeID, ChargeDesc) VALUES ('HL', 'C1', 'Processing'), ('PL', 'C2', 'Other')")
        Dim strList As String = New OM_RelaxationLSO().FnRtnListItem("LCharge", TestDb.Request("N", "u1", Relax("") & Customer("Member")))
        Assert.Equal({"C1"}, XElement.Parse(strList).Descendants("ChargeID").Select(Function(x) x.Value).ToArray())
    End Sub

    <Fact>
    Public Sub UIEvent_CustomerType_LaysOutMemberControls()
        TestDb.Fresh()
        ' FnCallFrmUIEvent returns Object here, so the answer is cast to a string array; a Member
        ' customer's layout must name both TXTAltID and CBOEducation.
        Dim arrRet() As String = CType(New OM_RelaxationLSO().FnCallFrmUIEvent(TestDb.Request("N", "u1", Relax("") & Customer("Member")), "CBOCustomerType", "onchange"), String())
        Assert.Equal("-1", arrRet(0))
        Dim arrCtl() As String = XElement.Parse(arrRet(1)).Descendants("CTLID").Select(Function(x) x.Value).ToArray()
        Assert.Contains("TXTAltID", arrCtl)
        Assert.Contains("CBOEducation", arrCtl)
    End Sub

    <Fact>
    Public Sub ChkChildApproval_KeepsCallersMessages()
        Dim arrLcl() As String = {"0", "<MESSAGE><MSGID>V002</MSGID></MESSAGE>"}
        ' The status and message already in the array passed in must come back unchanged.
        Call New OM_RelaxationLSO().FnChkChildApproval("u1", Tasks(), arrLcl)
        Assert.Equal("0", arrLcl(0))
        Assert.Equal("<MESSAGE><MSGID>V002</MSGID></MESSAGE>", arrLcl(1))
    End Sub

    <Fact>
    Public Sub Task_ReadOnlyMode_MakesControlsReadOnly()
        Dim ds As DataSet = Tasks()
        Call New OM_RelaxationLSO().FntaskMember(ds, "NonMem")
        Call New OM_RelaxationLSO().Fntask(ds, "U", "I")
        Dim dr As DataRow = ds.Tables("TBLOMTASK").Select("CTLID = 'CBOEducation'")(0)
        Assert.Equal("n", CStr(dr("ENABLE")))
        Assert.Equal("y", CStr(dr("READONLY")))
    End Sub

    <Fact>
    Public Sub TaskMember_NonMember_HidesMemberRows()
        Dim ds As DataSet = Tasks()
        ' For a non-member the TXTAltID row is added but hidden with ROWHIDE y.
        Call New OM_RelaxationLSO().FntaskMember(ds, "NonMem")
        Dim dr As DataRow = ds.Tables("TBLOMTASK").Select("CTLID = 'TXTAltID'")(0)
        Assert.Equal("y", CStr(dr("ROWHIDE")))
    End Sub

    <Fact>
    Public Sub TaskGroup_AddsLayoutRow()
        Dim ds As DataSet = Tasks()
        Call New OM_RelaxationLSO().FntaskMember(ds)
        ' Here FnTaskGroup appends its row at the end of TBLOMTASK, carrying the given control,
        ' clear flag and focus control.
        Call New OM_RelaxationLSO().FnTaskGroup(ds, "TXTName", "y"c, "n"c, "y"c, "n"c, "y"c, "TXTRemarks", True)
        Dim dr As DataRow = ds.Tables("TBLOMTASK").Rows(ds.Tables("TBLOMTASK").Rows.Count - 1)
        Assert.Equal("TXTName", CStr(dr("CTLID")))
        Assert.Equal("y", CStr(dr("CLEARCTL")))
        Assert.Equal("TXTRemarks", CStr(dr("FOCUSTOCTRL")))
    End Sub

    <Fact>
    Public Sub SeqNoGen_StartsAndContinuesSequence()
        TestDb.Fresh()
        ' The first call for RLSOSLNO gives 1; after CurVal is set to 4 the next call gives 5, one
        ' past the stored value.
        Assert.Equal("1", New OM_RelaxationLSO().FnSeqNoGen("u1", "RLSOSLNO", ""))
        TestDb.Execute("UPDATE FRW_tSeq SET CurVal = 4 WHERE Purpose = 'RLSOSLNO'")
        Assert.Equal("5", New OM_RelaxationLSO().FnSeqNoGen("u1", "RLSOSLNO", ""))
    End Sub

End Class
