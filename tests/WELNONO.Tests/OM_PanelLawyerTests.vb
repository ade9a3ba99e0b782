Imports WELNONO.OM_INTACCTS

''' <summary>
''' Tests the panel-lawyer screen through the maker/checker flow, keyed by SLNo, with a fresh
''' database for every test.
''' </summary>
Public Class OM_PanelLawyerTests

    ''' <summary>
    ''' The {0} placeholder is SLNo, {1} the lawyer name and {2} the HDU_PK_ID. TBLCONTROL repeats
    ''' SLNo and leaves the other controls empty, including the lower-case panellawyersengaged read
    ''' back by the view test.
    ''' </summary>
    Private Const Tables As String = "<INT_tPanelLawyer><SLNo>{0}</SLNo><BrID>001</BrID><PanelLawyersEngaged>{1}</PanelLawyersEngaged>" &
        "<DateOdAppPanel>2026-12-01</DateOdAppPanel><Remarks>Recovery suits</Remarks></INT_tPanelLawyer>" &
        "<TBLCONTROL><SLNo>{0}</SLNo><OprBrID></OprBrID><BrID></BrID><panellawyersengaged></panellawyersengaged><DateOdAppPanel></DateOdAppPanel><Remarks></Remarks></TBLCONTROL>" &
        "<TBLCONTROLDEF><HDU_PK_ID>{2}</HDU_PK_ID></TBLCONTROLDEF>"

    ''' <summary>
    ''' xUnit creates a new instance for each test, so the database is reset before every test.
    ''' </summary>
    Public Sub New()
        TestDb.Fresh()
    End Sub

    Private Shared Function Req(ByVal strTag As String, ByVal strUser As String, Optional ByVal strSlNo As String = "1", Optional ByVal strName As String = "R. Menon", Optional ByVal strPK As String = "0") As String
        ' The two PNLLAW arguments tie the request to the menu id that queue rows are later
        ' matched on through MNUID.
        Return TestDb.Request(strTag, strUser, String.Format(Tables, strSlNo, strName, strPK), "PNLLAW", "PNLLAW")
    End Function

    Private Shared Function Save(ByVal strTag As String, ByVal strUser As String, Optional ByVal strSlNo As String = "1", Optional ByVal strName As String = "R. Menon") As String()
        Return New OM_PanelLawyer().FnSetToDB(Req(strTag, strUser, strSlNo, strName), "")
    End Function

    Private Shared Function Approval(ByVal strSlNo As String) As String
        ' Reads Approve for one serial; a missing row makes Rows(0) throw.
        Return CStr(TestDb.Query("SELECT Approve FROM INT_tPanelLawyer WHERE SLNo = @SLNo", "@SLNo", strSlNo).Rows(0)(0))
    End Function

    <Fact>
    Public Sub InitPage_TakesTheSessionBranch()
        Dim arrRet() As String = New OM_PanelLawyer().FnInitPage(Req("N", "MAKER"))
        Assert.Equal("-1", arrRet(0))
        Assert.Equal("001", TestDb.Field(arrRet(1), "OprBrID"))
    End Sub

    <Fact>
    Public Sub NewRecord_ShowsTheNumberAfterTheLastSaved()
        Save("NC", "MAKER", "1")
        Save("NC", "MAKER", "2")
        ' After serials 1 and 2 are saved, an N fetch with a blank serial proposes 3.
        Dim arrRet() As String = New OM_PanelLawyer().FnFetchFrmDB(Req("N", "MAKER", ""))
        Assert.Equal("-1", arrRet(0))
        Assert.Equal("3", TestDb.Field(arrRet(1), "TBLCONTROL/SLNo"))
        ' FnSeqNoGen on SLNo also gives 3, one more than the last saved serial.
        Assert.Equal("3", New OM_PanelLawyer().FnSeqNoGen("TESTSEQ", "SLNo", ""))
    End Sub

    <Fact>
    Public Sub SaveNew_StoresTheRecordAndQueuesItForApproval()
        Dim arrRet() As String = Save("NC", "MAKER")
        Assert.Equal("P020", TestDb.MsgIds(arrRet(1)))
        ' A new save leaves Approve at N until a checker acts.
        Assert.Equal("N", Approval("1"))
        Assert.Equal(1, TestDb.Query("SELECT * FROM FRW_tUnAuth WHERE MNUID = 'PNLLAW' AND SCRMNVAL = '1' AND STATUS = 'U'").Rows.Count)
    End Sub

    <Fact>
    Public Sub SaveNew_TakenSerialNumberIsNotSavedNorQueued()
        Save("NC", "MAKER")
        ' Approving serial 1 clears its queue row, so the refused save must not add another one.
        Save("A", "CHECKER")
        Dim arrRet() As String = Save("NC", "MAKER", "1", "Other")
        Assert.Equal("0", arrRet(0))
        Assert.Equal("E001", TestDb.MsgIds(arrRet(1)))
        Assert.Equal("R. Menon", CStr(TestDb.Query("SELECT PanelLawyersEngaged FROM INT_tPanelLawyer").Rows(0)(0)))
        Assert.Equal(0, TestDb.Query("SELECT * FROM FRW_tUnAuth WHERE STATUS = 'U'").Rows.Count)
    End Sub

    <Fact>
    Public Sub View_ShowsTheSavedRecord()
        Save("NC", "MAKER")
        Dim arrRet() As String = New OM_PanelLawyer().FnFetchFrmDB(Req("V", "CHECKER"))
        Assert.Equal("-1", arrRet(0))
        Assert.Equal("R. Menon", TestDb.Field(arrRet(1), "panellawyersengaged"))
        ' evRecStatus reports U while the record still awaits approval.
        Assert.Equal("U", TestDb.Field(arrRet(1), "evRecStatus"))
    End Sub

    <Fact>
    Public Sub FetchForModify_UnknownSerialNumberIsRefused()
        ' Serial 9 was never saved.
        Dim arrRet() As String = New OM_PanelLawyer().FnFetchFrmDB(Req("M", "MAKER", "9"))
        Assert.Equal("0", arrRet(0))
        Assert.Equal("V194", TestDb.MsgIds(arrRet(1)))
    End Sub

    <Fact>
    Public Sub FetchForModify_LoadsTheRecord()
        Save("NC", "MAKER")
        Dim arrRet() As String = New OM_PanelLawyer().FnFetchFrmDB(Req("M", "MAKER"))
        Assert.Equal("-1", arrRet(0))
        Assert.Equal("2026-12-01", TestDb.Field(arrRet(1), "DateOdAppPanel"))
    End Sub

    <Fact>
    Public Sub Modify_ChangesTheRecordAndQueuesIt()
        Save("NC", "MAKER")
        ' The maker's MC changes the stored row at once, and the queued SCRXML carries the new
        ' name.
        Dim arrRet() As String = Save("MC", "MAKER", "1", "S. Iyer")
        Assert.Equal("P020", TestDb.MsgIds(arrRet(1)))
        Assert.Equal("S. Iyer", CStr(TestDb.Query("SELECT PanelLawyersEngaged FROM INT_tPanelLawyer WHERE SLNo = '1'").Rows(0)(0)))
        Assert.Contains("S. Iyer", CStr(TestDb.Query("SELECT SCRXML FROM FRW_tUnAuth WHERE STATUS = 'U'").Rows(0)(0)))
    End Sub

    <Fact>
    Public Sub Approve_ByAnotherUserApprovesTheRecord()
        Save("NC", "MAKER")
        Assert.Equal("P003", TestDb.MsgIds(Save("A", "CHECKER")(1)))
        Assert.Equal("Y", Approval("1"))
    End Sub

    <Fact>
    Public Sub Approve_ByTheMakerOrWithNothingPendingIsRefused()
        Save("NC", "MAKER")
        ' Approval by the maker gives P014 and leaves N; once a checker approves, a repeat
        ' approval finds nothing pending and gives P007.
        Assert.Equal("P014", TestDb.MsgIds(Save("A", "MAKER")(1)))
        Assert.Equal("N", Approval("1"))
        Save("A", "CHECKER")
        Assert.Equal("P007", TestDb.MsgIds(Save("A", "CHECKER")(1)))
    End Sub

    <Fact>
    Public Sub Approve_OfADeletedRecordIsRefusedAndStaysQueued()
        Save("NC", "MAKER")
        ' Deleting before approval makes the checker's approval fail with E001, and the queue row
        ' stays.
        Call New OM_PanelLawyer().FnDeleteFrmDB(Req("D", "MAKER"))
        Assert.Equal("E001", TestDb.MsgIds(Save("A", "CHECKER")(1)))
        Assert.Equal(1, TestDb.Query("SELECT * FROM FRW_tUnAuth WHERE STATUS = 'U'").Rows.Count)
    End Sub

    <Fact>
    Public Sub Reject_MarksTheRecordAndClearsTheQueue()
        Save("NC", "MAKER")
        Assert.Equal("P004", TestDb.MsgIds(Save("R", "CHECKER")(1)))
        Assert.Equal("R", Approval("1"))
        ' Rejection empties FRW_tUnAuth entirely.
        Assert.Equal(0, TestDb.Query("SELECT * FROM FRW_tUnAuth").Rows.Count)
    End Sub

    <Fact>
    Public Sub Reject_UnknownSerialNumberAnswersWithError()
        ' Rejecting a serial that was never saved gives E001.
        Assert.Equal("E001", TestDb.MsgIds(Save("R", "CHECKER", "9")(1)))
    End Sub

    <Fact>
    Public Sub Delete_RemovesTheRecord()
        Save("NC", "MAKER")
        Dim arrRet() As String = New OM_PanelLawyer().FnDeleteFrmDB(Req("D", "MAKER"))
        Assert.Equal("P002", TestDb.MsgIds(arrRet(1)))
        Assert.Equal(0, TestDb.Query("SELECT * FROM INT_tPanelLawyer").Rows.Count)
        ' Deleting the same serial again gives E001.
        Assert.Equal("E001", TestDb.MsgIds(New OM_PanelLawyer().FnDeleteFrmDB(Req("D", "MAKER"))(1)))
    End Sub

    <Fact>
    Public Sub FetchQueued_ShowsTheQueuedCopy()
        Save("NC", "MAKER")
        Dim strPK As String = CStr(TestDb.Query("SELECT UNAUTHID FROM FRW_tUnAuth").Rows(0)(0))
        ' The queue's UNAUTHID goes in as HDU_PK_ID; the U fetch must return the queued values and
        ' echo that id back.
        Dim arrRet() As String = New OM_PanelLawyer().FnFetchFrmDB(Req("U", "CHECKER", "1", "", strPK))
        Assert.Equal("-1", arrRet(0))
        Assert.Equal("R. Menon", TestDb.Field(arrRet(1), "PanelLawyersEngaged"))
        Assert.Equal(strPK, TestDb.Field(arrRet(1), "HDU_PK_ID"))
    End Sub

    <Fact>
    Public Sub ListItem_RunsTheQueryOfThePurpose()
        Save("NC", "MAKER")
        ' The purpose's SQL must be in GEN_tListItem before FnRtnListItem runs it.
        TestDb.Execute("INSERT INTO GEN_tListItem (Purpose, ListSQL) VALUES ('PanelLawyer', 'SELECT SLNo, PanelLawyersEngaged FROM INT_tPanelLawyer')")
        Dim strRet As String = New OM_PanelLawyer().FnRtnListItem("PanelLawyer", Req("V", "MAKER"))
        Assert.Equal("R. Menon", TestDb.Field(strRet, "PanelLawyersEngaged"))
    End Sub

    <Fact>
    Public Sub CustomerTypeEvent_LaysOutTheMemberFields()
        Dim strTables As String = "<CUS_tCusMst><BrID>001</BrID><ConstCode></ConstCode><CustomerType>Member</CustomerType></CUS_tCusMst>" &
            "<CUS_tShrAcctMst><PrdID>SH1</PrdID><WhetherRepatriate>No</WhetherRepatriate></CUS_tShrAcctMst>" &
            "<TBLOMTASK><CTLID>x</CTLID></TBLOMTASK>"
        ' For a Member customer, the CBOCustomerType change event answers with task rows whose
        ' CTLID values must include TXTPrdID and CBOEducation.
        Dim arrRet() As String = New OM_PanelLawyer().FnCallFrmUIEvent(TestDb.Request("N", "MAKER", strTables), "CBOCustomerType", "Change")
        Dim lstCtl = XElement.Parse(arrRet(1)).Descendants("CTLID").Select(Function(x) x.Value).ToList()
        Assert.Contains("TXTPrdID", lstCtl)
        Assert.Contains("CBOEducation", lstCtl)
    End Sub

    <Fact>
    Public Sub HostExample_GivesTheWordAfterTheRequestFileToThePurpose()
        Dim strFile As String = IO.Path.GetTempFileName()
        IO.File.WriteAllText(strFile, Req("V", "MAKER"))
        Dim objOut As New IO.StringWriter, objStdOut As IO.TextWriter = Console.Out
        Console.SetOut(objOut)
        Try
            ' The example host takes the class name, method, request file and a final word; the
            ' word ACS after the file reaches FnRtnListItem as the purpose, and the reply printed
            ' to the console must show AcctStatus Open.
            WELNONO.Example.Program.Main({"WELNONO.OM_INTACCTS.OM_PanelLawyer", "FnRtnListItem", strFile, "ACS"})
        Finally
            ' Console output is restored in Finally, so a failed call cannot leave later tests
            ' writing into the captured writer.
            Console.SetOut(objStdOut)
        End Try
        Assert.Equal("Open", TestDb.Field(objOut.ToString(), "AcctStatus"))
    End Sub

    <Fact>
    Public Sub SeqNoGen_StartsANewSequenceAtOne()
        ' A sequence name not used before starts at 1.
        Assert.Equal("1", New OM_PanelLawyer().FnSeqNoGen("TESTSEQ", "PNLSEQ", ""))
    End Sub

    <Fact>
    Public Sub TaskGroup_AppendsOrOverwritesTheLastRow()
        Dim ds As New DataSet
        ds.Tables.Add("TBLOMTASK")
        ' The columns are created up front because no FntaskMember call runs here to add them.
        For Each strCol As String In {"CTLID", "ENABLE", "VISIBLE", "READONLY", "ROWHIDE", "CLEARCTL", "FOCUSTOCTRL"}
            ds.Tables(0).Columns.Add(strCol)
        Next
        Dim objScreen As New OM_PanelLawyer
        ' After the two calls only one row exists, holding the second call's CTLID with VISIBLE
        ' empty, so the second call rewrote the row the first call added.
        objScreen.FnTaskGroup(ds, "TXTA", "y"c, "y"c, , , , , True)
        objScreen.FnTaskGroup(ds, "TXTB", "n"c)
        Assert.Equal(1, ds.Tables(0).Rows.Count)
        Assert.Equal("TXTB", CStr(ds.Tables(0).Rows(0)("CTLID")))
        Assert.Equal("", CStr(ds.Tables(0).Rows(0)("VISIBLE")))
    End Sub

    <Fact>
    Public Sub ChkChildApproval_KeepsTheRefusalPassedIn()
        Dim ds As New DataSet
        ds.ReadXml(New IO.StringReader("<D><CUS_tCusMst><BrID>001</BrID></CUS_tCusMst><CUS_tShrAcctMst><PrdID>SH1</PrdID><AcctID>7</AcctID></CUS_tShrAcctMst></D>"))
        ' The flags come in already at 0 with a message, and the check must leave that refusal
        ' unchanged.
        Dim arrFlag() As String = {"0", "<MESSAGE/>", ""}
        Call New OM_PanelLawyer().FnChkChildApproval("TESTCHK", ds, arrFlag)
        Assert.Equal("0", arrFlag(0))
    End Sub

End Class
