Imports WELNONO.OM_INTACCTS

Public Class OM_BankEntryTests

    ''' <summary>
    ''' Places the bank code twice, in INT_tBankMst and in TBLCONTROL, while the name appears only
    ''' in TBLCONTROL. strPK goes into HDU_PK_ID and defaults to "0"; for a "U" fetch it carries the
    ''' UNAUTHID of the queued row.
    ''' </summary>
    Private Shared Function Req(ByVal strTag As String, ByVal strUser As String, ByVal strCode As String, Optional ByVal strName As String = "", Optional ByVal strPK As String = "0") As String
        Return TestDb.Request(strTag, strUser, "<INT_tBankMst><BankCode>" & strCode & "</BankCode></INT_tBankMst>" &
            "<TBLCONTROL><BankCode>" & strCode & "</BankCode><BankName>" & strName & "</BankName><OprBrID /></TBLCONTROL>" &
            "<TBLCONTROLDEF><HDU_PK_ID>" & strPK & "</HDU_PK_ID></TBLCONTROLDEF>")
    End Function

    ''' <summary>
    ''' Reads the bank rows through a parameter. Callers index Rows(0), so the bank must already
    ''' exist when they do.
    ''' </summary>
    Private Shared Function Bank(ByVal strCode As String) As DataTable
        Return TestDb.Query("SELECT * FROM INT_tBankMst WHERE BankCode = @C", "@C", strCode)
    End Function

    ''' <summary>
    ''' Saves a new bank as U1 and ignores the answer. As the SaveNew test shows, this leaves
    ''' Approve 'N' and one queued row with STATUS 'U', which is the starting point for the approve,
    ''' reject and fetch tests.
    ''' </summary>
    Private Shared Sub Saved(ByVal strCode As String, ByVal strName As String)
        Call New OM_BankEntry().FnSetToDB(Req("NC", "U1", strCode, strName), "False")
    End Sub

    <Fact>
    Public Sub InitPage_StampsTheOperatorBranch()
        TestDb.Fresh()
        Dim arrRet() As String = New OM_BankEntry().FnInitPage(Req("N", "U1", ""))
        Assert.Equal("-1", arrRet(0))
        ' OprBrID is sent empty, yet the answer carries "001".
        Assert.Equal("001", TestDb.Field(arrRet(1), "OprBrID"))
    End Sub

    <Fact>
    Public Sub SaveNew_WritesTheBankAndQueuesItForApproval()
        TestDb.Fresh()
        Dim arrRet() As String = New OM_BankEntry().FnSetToDB(Req("NC", "U1", "B01", "State Bank"), "False")
        Assert.Equal("-1", arrRet(0))
        Assert.Equal("P020", TestDb.MsgIds(arrRet(1)))
        Assert.Equal("State Bank", CStr(Bank("B01").Rows(0)("BankName")))
        Assert.Equal("N", CStr(Bank("B01").Rows(0)("Approve")))
        ' The queue row is keyed by menu 'M1' and by the bank code itself as SCRMNVAL, and it
        ' starts with STATUS 'U'.
        Assert.Equal(1, TestDb.Query("SELECT * FROM FRW_tUnAuth WHERE MNUID = 'M1' AND SCRMNVAL = 'B01' AND STATUS = 'U'").Rows.Count)
    End Sub

    ''' <summary>
    ''' A second new save of B01 still reports "The record has been saved.", but the stored name
    ''' stays "State Bank", so the first row wins.
    ''' </summary>
    <Fact>
    Public Sub SaveNew_OfACodeAlreadyThere_KeepsTheFirstBank()
        TestDb.Fresh()
        Saved("B01", "State Bank")
        Dim arrRet() As String = New OM_BankEntry().FnSetToDB(Req("NC", "U1", "B01", "Other Bank"), "False")
        Assert.Contains("The record has been saved.", arrRet(1))
        Assert.Equal("State Bank", CStr(Bank("B01").Rows(0)("BankName")))
    End Sub

    ''' <summary>
    ''' Modify both updates the bank row and rewrites the queued screen XML, so the queued copy
    ''' holds the new name. The answer carries P020 together with the text "modified".
    ''' </summary>
    <Fact>
    Public Sub Modify_ChangesTheBankAndQueuesTheChange()
        TestDb.Fresh()
        Saved("B01", "State Bank")
        Dim arrRet() As String = New OM_BankEntry().FnSetToDB(Req("MC", "U1", "B01", "State Bank of India"), "False")
        Assert.Equal("P020", TestDb.MsgIds(arrRet(1)))
        Assert.Contains("The record has been modified.", arrRet(1))
        Assert.Equal("State Bank of India", CStr(Bank("B01").Rows(0)("BankName")))
        Assert.Contains("State Bank of India", CStr(TestDb.Query("SELECT SCRXML FROM FRW_tUnAuth WHERE MNUID = 'M1' AND SCRMNVAL = 'B01' AND STATUS = 'U'").Rows(0)(0)))
    End Sub

    ''' <summary>
    ''' U2 is not U1, the maker. The approval sets Approve to 'Y', removes every queue row of B01
    ''' and answers P003.
    ''' </summary>
    <Fact>
    Public Sub Approve_ByAnotherUser_ApprovesTheBankAndClearsTheQueue()
        TestDb.Fresh()
        Saved("B01", "State Bank")
        Dim arrRet() As String = New OM_BankEntry().FnSetToDB(Req("A", "U2", "B01", "State Bank"), "False")
        Assert.Equal("-1", arrRet(0))
        Assert.Equal("P003", TestDb.MsgIds(arrRet(1)))
        Assert.Equal("Y", CStr(Bank("B01").Rows(0)("Approve")))
        Assert.Equal(0, TestDb.Query("SELECT * FROM FRW_tUnAuth WHERE SCRMNVAL = 'B01'").Rows.Count)
    End Sub

    ''' <summary>
    ''' Approving as U1, the user who saved the bank, answers "0" with P014. Approve stays 'N' and
    ''' the queued row stays.
    ''' </summary>
    <Fact>
    Public Sub Approve_ByTheMaker_IsRefusedWithP014AndChangesNothing()
        TestDb.Fresh()
        Saved("B01", "State Bank")
        Dim arrRet() As String = New OM_BankEntry().FnSetToDB(Req("A", "U1", "B01", "State Bank"), "False")
        Assert.Equal("0", arrRet(0))
        Assert.Equal("P014", TestDb.MsgIds(arrRet(1)))
        Assert.Equal("N", CStr(Bank("B01").Rows(0)("Approve")))
        Assert.Equal(1, TestDb.Query("SELECT * FROM FRW_tUnAuth WHERE SCRMNVAL = 'B01' AND STATUS = 'U'").Rows.Count)
    End Sub

    ''' <summary>
    ''' Order of calls: U1 saves, U2 rejects (which removes the queue rows, as the Reject test
    ''' shows), U1 modifies (which queues one 'U' row again), then U2 approves. The approval answers
    ''' "0" with E001 and leaves that single queued row in place.
    ''' </summary>
    <Fact>
    Public Sub Approve_OfARejectedBankModifiedSince_IsRefusedWithE001()
        TestDb.Fresh()
        Saved("B01", "State Bank")
        Call New OM_BankEntry().FnSetToDB(Req("R", "U2", "B01", "State Bank"), "False")
        Call New OM_BankEntry().FnSetToDB(Req("MC", "U1", "B01", "State Bank of India"), "False")
        Dim arrRet() As String = New OM_BankEntry().FnSetToDB(Req("A", "U2", "B01", "State Bank of India"), "False")
        Assert.Equal("0", arrRet(0))
        Assert.Equal("E001", TestDb.MsgIds(arrRet(1)))
        Assert.Equal(1, TestDb.Query("SELECT * FROM FRW_tUnAuth WHERE SCRMNVAL = 'B01' AND STATUS = 'U'").Rows.Count)
    End Sub

    ''' <summary>
    ''' Rejection marks the bank with Approve 'R' and removes all queue rows of the code, unlike the
    ''' register screens, which keep the row with STATUS 'R'.
    ''' </summary>
    <Fact>
    Public Sub Reject_MarksTheBankRejected()
        TestDb.Fresh()
        Saved("B01", "State Bank")
        Dim arrRet() As String = New OM_BankEntry().FnSetToDB(Req("R", "U2", "B01", "State Bank"), "False")
        Assert.Equal("P004", TestDb.MsgIds(arrRet(1)))
        Assert.Equal("R", CStr(Bank("B01").Rows(0)("Approve")))
        Assert.Equal(0, TestDb.Query("SELECT * FROM FRW_tUnAuth WHERE SCRMNVAL = 'B01'").Rows.Count)
    End Sub

    <Fact>
    Public Sub Reject_OfAnUnknownBank_IsRefusedWithE001()
        TestDb.Fresh()
        ' B99 was never saved, so the reject answers E001.
        Dim arrRet() As String = New OM_BankEntry().FnSetToDB(Req("R", "U2", "B99"), "False")
        Assert.Equal("E001", TestDb.MsgIds(arrRet(1)))
    End Sub

    <Fact>
    Public Sub FetchNew_AsksTheScreenToLoadItsCheckList()
        TestDb.Fresh()
        ' B01 is not saved on a fresh database. The answer still succeeds and asks the screen to
        ' run ChkLstBoxLoad.
        Dim arrRet() As String = New OM_BankEntry().FnFetchFrmDB(Req("N", "U1", "B01"))
        Assert.Equal("-1", arrRet(0))
        Assert.Equal("ChkLstBoxLoad", TestDb.Field(arrRet(1), "evTaskName"))
    End Sub

    <Fact>
    Public Sub FetchForModify_FillsTheBankName()
        TestDb.Fresh()
        Saved("B01", "State Bank")
        Dim arrRet() As String = New OM_BankEntry().FnFetchFrmDB(Req("M", "U1", "B01"))
        Assert.Equal("-1", arrRet(0))
        Assert.Equal("State Bank", TestDb.Field(arrRet(1), "BankName"))
    End Sub

    <Fact>
    Public Sub FetchForModify_OfAnUnknownBank_IsRefusedWithV194()
        TestDb.Fresh()
        ' The modify fetch of a bank that does not exist answers "0" with V194.
        Dim arrRet() As String = New OM_BankEntry().FnFetchFrmDB(Req("M", "U1", "B99"))
        Assert.Equal("0", arrRet(0))
        Assert.Equal("V194", TestDb.MsgIds(arrRet(1)))
    End Sub

    <Fact>
    Public Sub FetchForView_FillsTheBankName()
        TestDb.Fresh()
        ' The view fetch returns the name although the bank is still unapproved (Approve 'N').
        Saved("B01", "State Bank")
        Dim arrRet() As String = New OM_BankEntry().FnFetchFrmDB(Req("V", "U1", "B01"))
        Assert.Equal("-1", arrRet(0))
        Assert.Equal("State Bank", TestDb.Field(arrRet(1), "BankName"))
    End Sub

    <Fact>
    Public Sub FetchPending_ReturnsTheQueuedScreen()
        TestDb.Fresh()
        Saved("B01", "State Bank")
        Dim strID As String = CStr(TestDb.Query("SELECT UNAUTHID FROM FRW_tUnAuth WHERE SCRMNVAL = 'B01'").Rows(0)(0))
        ' The bank code is left blank; the queued row is found only through its UNAUTHID, which is
        ' passed as HDU_PK_ID.
        Dim arrRet() As String = New OM_BankEntry().FnFetchFrmDB(Req("U", "U2", "", "", strID))
        Assert.Equal("-1", arrRet(0))
        Assert.Equal("State Bank", TestDb.Field(arrRet(1), "BankName"))
    End Sub

    <Fact>
    Public Sub Delete_RemovesTheBank()
        TestDb.Fresh()
        Saved("B01", "State Bank")
        ' Deletion removes both the bank row and its queue rows, and answers P002.
        Dim arrRet() As String = New OM_BankEntry().FnDeleteFrmDB(Req("D", "U1", "B01"))
        Assert.Equal("P002", TestDb.MsgIds(arrRet(1)))
        Assert.Equal(0, Bank("B01").Rows.Count)
        Assert.Equal(0, TestDb.Query("SELECT * FROM FRW_tUnAuth WHERE SCRMNVAL = 'B01'").Rows.Count)
    End Sub

    <Fact>
    Public Sub ListItem_ListsTheApprovedBanks()
        TestDb.Fresh()
        ' The doubled quotes inside the SQL literal store the condition Approve = 'Y'. Only banks
        ' approved by a second user therefore appear in the 'BankMst' list.
        TestDb.Execute("INSERT INTO GEN_tListItem (Purpose, ListSQL) VALUES ('BankMst', 'SELECT BankCode, BankName FROM INT_tBankMst WHERE Approve = ''Y''')")
        Saved("B01", "State Bank")
        Saved("B02", "City Bank")
        ' Only B02 is approved, so B01 stays at 'N' and must be missing from the list.
        Call New OM_BankEntry().FnSetToDB(Req("A", "U2", "B02", "City Bank"), "False")
        Dim strList As String = New OM_BankEntry().FnRtnListItem("BankMst", Req("N", "U1", ""))
        Assert.Contains("B02", strList)
        Assert.DoesNotContain("B01", strList)
    End Sub

    <Fact>
    Public Sub UIEvent_SendsTheInterestParameterScript()
        TestDb.Fresh()
        Dim arrRet() As String = New OM_BankEntry().FnCallFrmUIEvent(Req("N", "U1", "B01"), "BTNIntParam", "Click")
        Assert.Equal("-1", arrRet(0))
        ' Clicking BTNIntParam answers with a script in evOMSplValue that names IntParam.aspx.
        Assert.Contains("IntParam.aspx", TestDb.Field(arrRet(1), "evOMSplValue"))
    End Sub

    <Fact>
    Public Sub ChildApproval_LeavesTheCallersResultAsItIs()
        Dim ds As New DataSet
        ds.ReadXml(New IO.StringReader("<R><CUS_tCusMst><BrID>001</BrID></CUS_tCusMst><CUS_tShrAcctMst><PrdID>P1</PrdID><AcctID>A1</AcctID></CUS_tShrAcctMst></R>"))
        Dim arrLcl() As String = {"-1", "<x/>", ""}
        ' With status "U" the child-approval check returns Nothing, and the caller's array keeps
        ' its three values exactly.
        Assert.Null(New OM_BankEntry().FnChkChildApproval("U", ds, arrLcl))
        Assert.Equal({"-1", "<x/>", ""}, arrLcl)
    End Sub

    <Fact>
    Public Sub TaskMember_HidesTheMemberFieldsOfANonMember()
        Dim ds As New DataSet
        ds.Tables.Add("TBLOMTASK")
        ' A "NonMem" type adds 12 rows to TBLOMTASK. Row 1 is TXTAltID with ROWHIDE "y".
        Call New OM_BankEntry().FntaskMember(ds, "NonMem", "")
        Dim dt As DataTable = ds.Tables("TBLOMTASK")
        Assert.Equal(12, dt.Rows.Count)
        Assert.Equal("TXTAltID", CStr(dt.Rows(1)("CTLID")))
        Assert.Equal("y", CStr(dt.Rows(1)("ROWHIDE")))
    End Sub

    <Fact>
    Public Sub Task_InReadOnlyMode_LocksTheIndividualFields()
        Dim ds As New DataSet
        ds.Tables.Add("TBLOMTASK")
        Dim objOM As New OM_BankEntry()
        objOM.FntaskMember(ds, "", "")
        ' The TaskGroup test shows a single row after FntaskMember with empty arguments, so Fntask
        ' adds the rest of the 18. Row 1 is CBOEducation, with ENABLE "n" and READONLY "y".
        objOM.Fntask(ds, "U", "I")
        Dim dt As DataTable = ds.Tables("TBLOMTASK")
        Assert.Equal(18, dt.Rows.Count)
        Assert.Equal("CBOEducation", CStr(dt.Rows(1)("CTLID")))
        Assert.Equal("n", CStr(dt.Rows(1)("ENABLE")))
        Assert.Equal("y", CStr(dt.Rows(1)("READONLY")))
    End Sub

    <Fact>
    Public Sub TaskGroup_WithoutANewRow_OverwritesTheLastRow()
        Dim ds As New DataSet
        ds.Tables.Add("TBLOMTASK")
        Dim objOM As New OM_BankEntry()
        objOM.FntaskMember(ds, "", "")
        ' FnTaskGroup writes TXTBankName into the one existing row instead of adding another.
        ' READONLY stays "" even though 'y' and 'n' are passed.
        objOM.FnTaskGroup(ds, "TXTBankName", "y"c, "n"c)
        Dim dt As DataTable = ds.Tables("TBLOMTASK")
        Assert.Equal(1, dt.Rows.Count)
        Assert.Equal("TXTBankName", CStr(dt.Rows(0)("CTLID")))
        Assert.Equal("", CStr(dt.Rows(0)("READONLY")))
    End Sub

    <Fact>
    Public Sub SeqNoGen_GivesOneOnTheFirstCallAndCountsOn()
        TestDb.Fresh()
        ' Two calls in a row both give "1", so a call does not advance the stored value. Once
        ' FRW_tSeq holds CurVal 1 for 'BankCode', the next call gives "2", which is CurVal + 1.
        Assert.Equal("1", New OM_BankEntry().FnSeqNoGen("SEQ", "BankCode", ""))
        Assert.Equal("1", New OM_BankEntry().FnSeqNoGen("SEQ", "BankCode", ""))
        TestDb.Execute("UPDATE FRW_tSeq SET CurVal = 1 WHERE Purpose = 'BankCode'")
        Assert.Equal("2", New OM_BankEntry().FnSeqNoGen("SEQ", "BankCode", ""))
    End Sub

End Class
