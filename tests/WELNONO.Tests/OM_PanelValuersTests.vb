Imports WELNONO.OM_INTACCTS

''' <summary>
''' Runs the same maker/checker flow against OM_PanelValuers, with menu id PNLVAL, serial column
''' SlNo and reply fields read by path.
''' </summary>
Public Class OM_PanelValuersTests

    ''' <summary>
    ''' The {0} placeholder is SlNo, {1} the valuer name and {2} the HDU_PK_ID; TBLCONTROL spells
    ''' panelValuer with a lower-case first letter, as the view test reads it.
    ''' </summary>
    Private Const Tables As String = "<INT_tPanelValuers><SlNo>{0}</SlNo><BrID>001</BrID><PanelValuer>{1}</PanelValuer>" &
        "<DateOfApp>2026-11-20</DateOfApp><Remarks>Property valuation</Remarks></INT_tPanelValuers>" &
        "<TBLCONTROL><SlNo>{0}</SlNo><OprBrID></OprBrID><BrID></BrID><panelValuer></panelValuer><DateOfApp></DateOfApp><Remarks></Remarks></TBLCONTROL>" &
        "<TBLCONTROLDEF><HDU_PK_ID>{2}</HDU_PK_ID></TBLCONTROLDEF>"

    ''' <summary>
    ''' xUnit makes a new instance per test, so each test starts from a reset database.
    ''' </summary>
    Public Sub New()
        TestDb.Fresh()
    End Sub

    Private Shared Function Req(ByVal strTag As String, ByVal strUser As String, Optional ByVal strSlNo As String = "1", Optional ByVal strName As String = "K. Das", Optional ByVal strPK As String = "0") As String
        Return TestDb.Request(strTag, strUser, String.Format(Tables, strSlNo, strName, strPK), "PNLVAL", "PNLVAL")
    End Function

    Private Shared Function Save(ByVal strTag As String, ByVal strUser As String, Optional ByVal strSlNo As String = "1", Optional ByVal strName As String = "K. Das") As String()
        Return New OM_PanelValuers().FnSetToDB(Req(strTag, strUser, strSlNo, strName), "")
    End Function

    Private Shared Function Stored(ByVal strColumn As String) As String
        ' Reads one column of serial 1; the column name is spliced into the query text.
        Return CStr(TestDb.Query("SELECT " & strColumn & " FROM INT_tPanelValuers WHERE SlNo = '1'").Rows(0)(0))
    End Function

    <Fact>
    Public Sub InitPage_TakesTheSessionBranch()
        Assert.Equal("001", TestDb.Field(New OM_PanelValuers().FnInitPage(Req("N", "MAKER"))(1), "TBLCONTROL/OprBrID"))
    End Sub

    <Fact>
    Public Sub NewRecord_ShowsTheNextSerialNumber()
        ' On an empty table the proposed serial is 1.
        Assert.Equal("1", TestDb.Field(New OM_PanelValuers().FnFetchFrmDB(Req("N", "MAKER", ""))(1), "TBLCONTROL/SlNo"))
    End Sub

    <Fact>
    Public Sub SaveNew_ThenModify_StoresTheRecord()
        Assert.Equal("P020", TestDb.MsgIds(Save("NC", "MAKER")(1)))
        Assert.Equal("K. Das", Stored("PanelValuer"))
        Save("MC", "MAKER", "1", "M. Roy")
        Assert.Equal("M. Roy", Stored("PanelValuer"))
        ' The maker's modify after a new save leaves exactly one queued U row under PNLVAL, not
        ' two.
        Assert.Equal(1, TestDb.Query("SELECT * FROM FRW_tUnAuth WHERE MNUID = 'PNLVAL' AND STATUS = 'U'").Rows.Count)
    End Sub

    <Fact>
    Public Sub ViewAndFetchForModify_ShowTheRecord()
        Save("NC", "MAKER")
        Assert.Equal("K. Das", TestDb.Field(New OM_PanelValuers().FnFetchFrmDB(Req("V", "CHECKER"))(1), "TBLCONTROL/panelValuer"))
        Dim arrRet() As String = New OM_PanelValuers().FnFetchFrmDB(Req("M", "MAKER"))
        Assert.Equal("-1", arrRet(0))
        Assert.Equal("2026-11-20", TestDb.Field(arrRet(1), "TBLCONTROL/DateOfApp"))
    End Sub

    <Fact>
    Public Sub FetchForModify_UnknownSerialNumberIsRefused()
        Dim arrRet() As String = New OM_PanelValuers().FnFetchFrmDB(Req("M", "MAKER", "9"))
        Assert.Equal("0", arrRet(0))
        Assert.Equal("V194", TestDb.MsgIds(arrRet(1)))
    End Sub

    <Fact>
    Public Sub FetchQueued_ShowsTheQueuedCopy()
        Save("NC", "MAKER")
        Dim strPK As String = CStr(TestDb.Query("SELECT UNAUTHID FROM FRW_tUnAuth").Rows(0)(0))
        ' The queued copy is read under the INT_tPanelValuers element rather than TBLCONTROL.
        Assert.Equal("K. Das", TestDb.Field(New OM_PanelValuers().FnFetchFrmDB(Req("U", "CHECKER", "1", "", strPK))(1), "INT_tPanelValuers/PanelValuer"))
    End Sub

    <Fact>
    Public Sub Approve_ApprovesTheRecordOnce()
        Save("NC", "MAKER")
        Assert.Equal("P014", TestDb.MsgIds(Save("A", "MAKER")(1)))
        ' StartsWith allows further message ids after P003.
        Assert.StartsWith("P003", TestDb.MsgIds(Save("A", "CHECKER")(1)))
        Assert.Equal("Y", Stored("Approve"))
        ' A second approval finds nothing pending and gives P007.
        Assert.Equal("P007", TestDb.MsgIds(Save("A", "CHECKER")(1)))
    End Sub

    <Fact>
    Public Sub Reject_MarksTheRecordOrAnswersWithError()
        Save("NC", "MAKER")
        Assert.Equal("P004", TestDb.MsgIds(Save("R", "CHECKER")(1)))
        Assert.Equal("R", Stored("Approve"))
        ' Serial 9 was never saved.
        Assert.Equal("E001", TestDb.MsgIds(Save("R", "CHECKER", "9")(1)))
    End Sub

    <Fact>
    Public Sub Delete_RemovesTheRecordOrAnswersWithError()
        Save("NC", "MAKER")
        Assert.Equal("P002", TestDb.MsgIds(New OM_PanelValuers().FnDeleteFrmDB(Req("D", "MAKER"))(1)))
        Assert.Equal(0, TestDb.Query("SELECT * FROM INT_tPanelValuers").Rows.Count)
        ' Deleting again gives E001.
        Assert.Equal("E001", TestDb.MsgIds(New OM_PanelValuers().FnDeleteFrmDB(Req("D", "MAKER"))(1)))
    End Sub

    <Fact>
    Public Sub Modify_OfARecordNoLongerThereIsRefused()
        ' Modifying serial 9, which was never saved, returns status 0 and E001 and queues nothing.
        Dim arrRet() As String = Save("MC", "MAKER", "9")
        Assert.Equal("0", arrRet(0))
        Assert.Equal("E001", TestDb.MsgIds(arrRet(1)))
        Assert.Equal(0, TestDb.Query("SELECT * FROM FRW_tUnAuth").Rows.Count)
    End Sub

    <Fact>
    Public Sub ListItem_RunsTheQueryOfThePurpose()
        Save("NC", "MAKER")
        ' The purpose's SQL is seeded before the list call runs it.
        TestDb.Execute("INSERT INTO GEN_tListItem (Purpose, ListSQL) VALUES ('Valuer', 'SELECT SlNo, PanelValuer FROM INT_tPanelValuers')")
        Assert.Equal("K. Das", TestDb.Field(New OM_PanelValuers().FnRtnListItem("Valuer", Req("V", "MAKER")), "PanelValuer"))
    End Sub

    <Fact>
    Public Sub CustomerTypeEvent_LaysOutTheNonMemberFields()
        Dim strTables As String = "<CUS_tCusMst><BrID>001</BrID><ConstCode></ConstCode><CustomerType>Non Member</CustomerType></CUS_tCusMst>" &
            "<CUS_tShrAcctMst><PrdID>SH1</PrdID><WhetherRepatriate>No</WhetherRepatriate></CUS_tShrAcctMst><TBLOMTASK><CTLID>x</CTLID></TBLOMTASK>"
        ' A Non Member customer still gets CBOEducation in the laid-out task rows.
        Dim arrRet() As String = New OM_PanelValuers().FnCallFrmUIEvent(TestDb.Request("N", "MAKER", strTables), "CBOCustomerType", "Change")
        Assert.Contains("CBOEducation", XElement.Parse(arrRet(1)).Descendants("CTLID").Select(Function(x) x.Value))
    End Sub

    <Fact>
    Public Sub SeqNoGen_StartsANewSequenceAtOne()
        ' A sequence name not used before starts at 1.
        Assert.Equal("1", New OM_PanelValuers().FnSeqNoGen("TESTSEQ", "VALSEQ", ""))
    End Sub

End Class
