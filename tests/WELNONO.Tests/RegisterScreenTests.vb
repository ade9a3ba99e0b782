''' <summary>
''' Tests of what every loan master register screen supports, run against the screen a derived class
''' names: one entry per request, keyed by a serial number (or account id) in the first table, queued for approval.
''' </summary>
Public MustInherit Class RegisterScreenTests

    ''' <summary>
    ''' The screen is typed Object, so every call on it is late bound by name; each derived class
    ''' supplies its own screen and table layout.
    ''' </summary>
    Protected MustOverride Function NewScreen() As Object
    ''' <summary>
    ''' Builds the request tables for one entry. The default name is the one the save tests read
    ''' back, and Fetch passes an empty name.
    ''' </summary>
    Protected MustOverride Function Tables(ByVal strKey As String, Optional ByVal strName As String = "Ravi Kumar") As String
    Protected MustOverride ReadOnly Property DbTable As String
    Protected MustOverride ReadOnly Property KeyCol As String
    Protected MustOverride ReadOnly Property NameCol As String
    Protected MustOverride ReadOnly Property AmountCol As String
    ''' <summary>
    ''' The value AmountCol must hold in a modify fetch of the saved entry.
    ''' </summary>
    Protected MustOverride ReadOnly Property Amount As String
    Protected MustOverride ReadOnly Property BranchCol As String
    ''' <summary>Whether a change of the customer type lays out the member controls.</summary>
    Protected Overridable ReadOnly Property HasCustomerEvent As Boolean = True

    ''' <summary>
    ''' Every save goes through FnSetToDB with "False" as its second argument.
    ''' </summary>
    Protected Function Save(ByVal strTag As String, ByVal strUser As String, ByVal strTables As String) As String()
        Return NewScreen().FnSetToDB(TestDb.Request(strTag, strUser, strTables), "False")
    End Function

    Protected Function Fetch(ByVal strTag As String, ByVal strSlNo As String) As String()
        Return NewScreen().FnFetchFrmDB(TestDb.Request(strTag, "MAKER", Tables(strSlNo, "")))
    End Function

    ''' <summary>
    ''' Only the key is a parameter; the table and column names come from the derived class and are
    ''' joined into the SQL.
    ''' </summary>
    Protected Function Stored(ByVal strSlNo As String) As DataTable
        Return TestDb.Query("SELECT * FROM " & DbTable & " WHERE " & KeyCol & " = @S", "@S", strSlNo)
    End Function

    <Fact>
    Public Sub InitPageStampsTheSessionBranch()
        TestDb.Fresh()
        ' Branch 007 differs from the request's default 001, so OprBrID must come from the session
        ' values.
        Dim arrRet() As String = NewScreen().FnInitPage(TestDb.Request("N", "MAKER", Tables(""), strBr:="007"))
        Assert.Equal("-1", arrRet(0))
        Assert.Equal("007", TestDb.Field(arrRet(1), "OprBrID"))
    End Sub

    <Fact>
    Public Sub NewFetchProposesTheNumberAfterTheLastSaved()
        TestDb.Fresh()
        Save("NC", "MAKER", Tables("5"))
        Dim arrRet() As String = Fetch("N", "")
        Assert.Equal("-1", arrRet(0))
        ' Worked case: after serial 5 is saved, the next proposed serial is 6.
        Assert.Equal("6", TestDb.Field(arrRet(1), KeyCol))
    End Sub

    <Fact>
    Public Sub SeqNoGenSetsUpANewSequenceAndGivesItsFirstValue()
        TestDb.Fresh()
        Dim objScr As Object = NewScreen()
        ' The screen is given the connection id SEQ, so the test opens that connection first and
        ' closes it in Finally, even when the assertion fails.
        Dim objCon As New TTDataAccess.FRW.TTDataAccess.DAComCon()
        objCon.FuncCreateConnection("SEQ", New WELNONOFRW.FRW.CBS_Config.CBS_Config().GetCnStr())
        Try
            Assert.Equal("1", CStr(objScr.FnSeqNoGen("SEQ", "SEQTEST", "")))
        Finally
            objCon.FuncCloseConnection("SEQ")
        End Try
        ' The new sequence row for purpose SEQTEST is left with Incr 1.
        Assert.Equal("1", TestDb.Query("SELECT Incr FROM FRW_tSeq WHERE Purpose = 'SEQTEST'").Rows(0)(0).ToString())
    End Sub

    <Fact>
    Public Sub SaveStoresTheEntryAndQueuesIt()
        TestDb.Fresh()
        Dim arrRet() As String = Save("NC", "MAKER", Tables("5"))
        Assert.Equal("P006", TestDb.MsgIds(arrRet(1)))
        Assert.Equal("Ravi Kumar", CStr(Stored("5").Rows(0)(NameCol)))
        ' A new entry stays unapproved (N) and is queued in FRW_tUnAuth under its serial with
        ' status U.
        Assert.Equal("N", CStr(Stored("5").Rows(0)("Approve")))
        Assert.Equal(1, TestDb.Query("SELECT * FROM FRW_tUnAuth WHERE SCRMNVAL = '5' AND STATUS = 'U'").Rows.Count)
    End Sub

    <Fact>
    Public Sub ModifyFetchLoadsTheStoredEntry()
        TestDb.Fresh()
        Save("NC", "MAKER", Tables("5"))
        Dim arrRet() As String = Fetch("M", "5")
        Assert.Equal("-1", arrRet(0))
        Assert.Equal("Ravi Kumar", TestDb.Field(arrRet(1), NameCol))
        Assert.Equal(Amount, TestDb.Field(arrRet(1), AmountCol))
    End Sub

    <Fact>
    Public Sub ViewFetchLoadsTheStoredEntry()
        TestDb.Fresh()
        Save("NC", "MAKER", Tables("5"))
        Dim arrRet() As String = Fetch("V", "5")
        Assert.Equal("-1", arrRet(0))
        Assert.Equal("Ravi Kumar", TestDb.Field(arrRet(1), NameCol))
    End Sub

    <Fact>
    Public Sub FetchOfAnUnknownSerialIsRefused()
        TestDb.Fresh()
        Dim arrRet() As String = Fetch("M", "99")
        ' An unknown serial is refused according to the mode: V194 with status 0 for modify, P019
        ' for view.
        Assert.Equal("0", arrRet(0))
        Assert.Equal("V194", TestDb.MsgIds(arrRet(1)))
        Assert.Equal("P019", TestDb.MsgIds(Fetch("V", "99")(1)))
    End Sub

    <Fact>
    Public Sub PendingFetchReturnsTheQueuedScreen()
        TestDb.Fresh()
        Save("NC", "MAKER", Tables("5"))
        Dim strId As String = TestDb.Query("SELECT UNAUTHID FROM FRW_tUnAuth").Rows(0)(0).ToString()
        ' Replace works only if Tables writes an empty HDU_PK_ID as an open and close tag pair. It
        ' then carries the queue id, so the pending entry is loaded through FRW_tUnAuth.
        Dim arrRet() As String = NewScreen().FnFetchFrmDB(TestDb.Request("U", "MAKER", Tables("5", "").Replace("<HDU_PK_ID></HDU_PK_ID>", "<HDU_PK_ID>" & strId & "</HDU_PK_ID>")))
        Assert.Equal("-1", arrRet(0))
        Assert.Equal("Ravi Kumar", TestDb.Field(arrRet(1), NameCol))
    End Sub

    <Fact>
    Public Sub ModifyWritesTheNewValues()
        TestDb.Fresh()
        Save("NC", "MAKER", Tables("5"))
        Dim arrRet() As String = Save("MC", "MAKER", Tables("5", "Ravi K. Nair"))
        ' Modify answers P001 and overwrites the stored name.
        Assert.Equal("P001", TestDb.MsgIds(arrRet(1)))
        Assert.Equal("Ravi K. Nair", CStr(Stored("5").Rows(0)(NameCol)))
    End Sub

    <Fact>
    Public Sub ModifyOfAnUnknownSerialAnswersE001()
        TestDb.Fresh()
        ' Serial 77 was never saved, so the modify answers E001 and creates no row.
        Assert.Equal("E001", TestDb.MsgIds(Save("MC", "MAKER", Tables("77"))(1)))
        Assert.Equal(0, Stored("77").Rows.Count)
    End Sub

    <Fact>
    Public Sub SaveUnderATakenSerialAnswersStatus0WithE001AndQueuesNothing()
        TestDb.Fresh()
        Save("NC", "MAKER", Tables("5"))
        ' Approving first empties the queue, so the count below shows that the refused save queued
        ' nothing.
        Save("A", "CHECKER", Tables("5"))
        Dim arrRet() As String = Save("NC", "MAKER", Tables("5", "Other"))
        Assert.Equal("0", arrRet(0))
        Assert.Equal("E001", TestDb.MsgIds(arrRet(1)))
        ' The refused save under serial 5 leaves the first name in place.
        Assert.Equal("Ravi Kumar", CStr(Stored("5").Rows(0)(NameCol)))
        Assert.Equal(0, TestDb.Query("SELECT * FROM FRW_tUnAuth WHERE STATUS = 'U'").Rows.Count)
    End Sub

    <Fact>
    Public Sub FailedApprovalOrRejectionAnswersStatus0WithE001()
        TestDb.Fresh()
        ' Rejecting a serial that was never saved fails with status 0 and E001.
        Dim arrRet() As String = Save("R", "CHECKER", Tables("9"))
        Assert.Equal("0", arrRet(0))
        Assert.Equal("E001", TestDb.MsgIds(arrRet(1)))
        Save("NC", "MAKER", Tables("5"))
        Save("R", "CHECKER", Tables("5"))
        Save("MC", "MAKER", Tables("5", "Ravi K. Nair"))
        ' An entry rejected and then modified cannot be approved: status 0, E001, and its flag
        ' stays R.
        arrRet = Save("A", "CHECKER", Tables("5"))
        Assert.Equal("0", arrRet(0))
        Assert.Equal("E001", TestDb.MsgIds(arrRet(1)))
        Assert.Equal("R", CStr(Stored("5").Rows(0)("Approve")))
    End Sub

    <Fact>
    Public Sub ApproveByAnotherUserMarksTheEntryApproved()
        TestDb.Fresh()
        Save("NC", "MAKER", Tables("5"))
        Dim arrRet() As String = Save("A", "CHECKER", Tables("5"))
        Assert.Equal("-1", arrRet(0))
        Assert.Equal("P003", TestDb.MsgIds(arrRet(1)))
        Assert.Equal("Y", CStr(Stored("5").Rows(0)("Approve")))
        ' Approval also removes the queue row.
        Assert.Equal(0, TestDb.Query("SELECT * FROM FRW_tUnAuth").Rows.Count)
    End Sub

    <Fact>
    Public Sub MakerMayNotApproveOwnEntry()
        TestDb.Fresh()
        Save("NC", "MAKER", Tables("5"))
        ' The user who saved the entry tries to approve it, which gives P014, status 0, and a flag
        ' still at N.
        Dim arrRet() As String = Save("A", "MAKER", Tables("5"))
        Assert.Equal("0", arrRet(0))
        Assert.Equal("P014", TestDb.MsgIds(arrRet(1)))
        Assert.Equal("N", CStr(Stored("5").Rows(0)("Approve")))
    End Sub

    <Fact>
    Public Sub RejectMarksTheEntryRejected()
        TestDb.Fresh()
        Save("NC", "MAKER", Tables("5"))
        Assert.Equal("P004", TestDb.MsgIds(Save("R", "CHECKER", Tables("5"))(1)))
        Assert.Equal("R", CStr(Stored("5").Rows(0)("Approve")))
    End Sub

    <Fact>
    Public Sub DeleteRemovesTheEntryAndItsQueue()
        TestDb.Fresh()
        Save("NC", "MAKER", Tables("5"))
        Dim arrRet() As String = NewScreen().FnDeleteFrmDB(TestDb.Request("D", "MAKER", Tables("5")))
        Assert.Equal("P002", TestDb.MsgIds(arrRet(1)))
        Assert.Equal(0, Stored("5").Rows.Count)
        ' Delete removes both the entry and its queue row.
        Assert.Equal(0, TestDb.Query("SELECT * FROM FRW_tUnAuth").Rows.Count)
    End Sub

    <Fact>
    Public Sub DeleteOfAnUnknownSerialIsRefused()
        TestDb.Fresh()
        Assert.Equal("E001", TestDb.MsgIds(NewScreen().FnDeleteFrmDB(TestDb.Request("D", "MAKER", Tables("9")))(1)))
    End Sub

    <Fact>
    Public Sub DeleteOfAnUnknownSerialAnswersStatus0()
        TestDb.Fresh()
        Assert.Equal("0", CStr(NewScreen().FnDeleteFrmDB(TestDb.Request("D", "MAKER", Tables("9")))(0)))
    End Sub

    <Fact>
    Public Sub ListItemRunsTheStoredQuery()
        TestDb.Fresh()
        ' The list query is built from the derived class's branch column and table, so the saved
        ' entry's branch 001 is what comes back.
        TestDb.Execute("INSERT INTO GEN_tListItem (Purpose, ListSQL) VALUES ('RegBr', 'SELECT DISTINCT " & BranchCol & " FROM " & DbTable & "')")
        Save("NC", "MAKER", Tables("5"))
        Dim strXml As String = NewScreen().FnRtnListItem("RegBr", TestDb.Request("N", "MAKER", Tables("")))
        Assert.Equal("001", TestDb.Field(strXml, BranchCol))
    End Sub

    ''' <summary>
    ''' Customer context for the task tests: a member of branch 001, a share account that is not
    ''' repatriable, and a TBLOMTASK row with an empty CTLID for the task methods to fill.
    ''' </summary>
    Protected Const Customer As String = "<CUS_tCusMst><BrID>001</BrID><ConstCode>C1</ConstCode><CustomerType>Member</CustomerType></CUS_tCusMst>" &
        "<CUS_tShrAcctMst><PrdID>SH</PrdID><AcctID>1</AcctID><WhetherRepatriate>No</WhetherRepatriate></CUS_tShrAcctMst><TBLOMTASK><CTLID/></TBLOMTASK>"

    <Fact>
    Public Sub CustomerTypeEventLaysOutTheMemberControls()
        ' Screens without this event set HasCustomerEvent to False, and the test then passes
        ' without checking anything.
        If Not HasCustomerEvent Then Return
        TestDb.Fresh()
        Dim arrRet() As String = NewScreen().FnCallFrmUIEvent(TestDb.Request("N", "MAKER", Tables("5") & Customer), "CBOCustomerType", "Change")
        Assert.Equal("-1", arrRet(0))
        ' Rows are read in reply order, so the second row must be TXTAltID; the ?. skips rows
        ' without a CTLID element.
        Dim xRows = XElement.Parse(arrRet(1)).Elements("TBLOMTASK").ToList()
        Assert.Equal("TXTAltID", xRows(1).Element("CTLID").Value)
        Assert.Contains(xRows, Function(x) x.Element("CTLID")?.Value = "CBOEducation" AndAlso x.Element("ENABLE").Value = "y")
    End Sub

    Protected Function TaskSet() As DataSet
        Dim ds As New DataSet
        ' ReadXml turns the whole request, meaning the session values, the entry's tables and the
        ' customer context, into DataTables that the task methods change in place.
        ds.ReadXml(New IO.StringReader(TestDb.Request("N", "MAKER", Tables("5") & Customer)))
        Return ds
    End Function

    <Fact>
    Public Sub TaskMakesTheMemberDetailsReadOnlyInPendingMode()
        Dim ds As DataSet = TaskSet()
        Call NewScreen().FntaskMember(ds, "Mem")
        ' Mode U after the member layout leaves CBOEducation disabled and read-only.
        Call NewScreen().Fntask(ds, "U", "I")
        Dim dr As DataRow = ds.Tables("TBLOMTASK").Select("CTLID = 'CBOEducation'")(0)
        Assert.Equal("n", CStr(dr("ENABLE")))
        Assert.Equal("y", CStr(dr("READONLY")))
    End Sub

    <Fact>
    Public Sub TaskMemberHidesRepatriationFieldsWhenNotRepatriable()
        Dim ds As DataSet = TaskSet()
        Call NewScreen().FntaskMember(ds, "Mem")
        ' The first row keeps its empty CTLID, which reads back as DBNull. The repatriation fields
        ' are hidden because WhetherRepatriate is No.
        Assert.True(IsDBNull(ds.Tables("TBLOMTASK").Rows(0)("CTLID")))
        Assert.Equal("y", CStr(ds.Tables("TBLOMTASK").Select("CTLID = 'TXTPlaceOfLanding'")(0)("ROWHIDE")))
    End Sub

    <Fact>
    Public Sub TaskGroupAppendsOrOverwritesTheLastRow()
        Dim ds As DataSet = TaskSet()
        Call NewScreen().FntaskMember(ds, "")
        Call NewScreen().FnTaskGroup(ds, "TXTA", "y"c, "n"c, , , , "TXTB", True)
        Call NewScreen().FnTaskGroup(ds, "TXTC", "n"c)
        ' Two rows remain, the last being TXTC with no focus target. The second call overwrote the
        ' row the first call wrote with TXTB rather than adding a third row.
        Assert.Equal(2, ds.Tables("TBLOMTASK").Rows.Count)
        Assert.Equal("TXTC", CStr(ds.Tables("TBLOMTASK").Rows(1)("CTLID")))
        Assert.Equal("", CStr(ds.Tables("TBLOMTASK").Rows(1)("FOCUSTOCTRL")))
    End Sub

    <Fact>
    Public Sub ChildApprovalKeepsTheCallersResult()
        Dim arrLcl() As String = {"0", "<MESSAGE/>"}
        ' FnChkChildApproval returns Nothing here and leaves the caller's status 0 as it was.
        Assert.Null(NewScreen().FnChkChildApproval("X", TaskSet(), arrLcl))
        Assert.Equal("0", arrLcl(0))
    End Sub

End Class
