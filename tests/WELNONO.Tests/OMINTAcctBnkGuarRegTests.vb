Imports WELNONO.INTACCTS.OM

''' <summary>
''' Each test starts from a database reset by Fresh. It calls one OMINTAcctBnkGuarReg method with a
''' request built from Guarantee. It then checks the returned pair (element 0 is "-1" for success or
''' "0" for failure, element 1 is the reply XML) and the rows left in INT_tBnkGuarntReg, its history
''' table, FRW_tUnAuth and FRW_tDraft.
''' </summary>
Public Class OMINTAcctBnkGuarRegTests

    ''' <summary>
    ''' Builds the screen tables. The guarantee row uses branch 001, product BG and the given
    ''' account. TBLCONTROL carries the renewal flag, and TBLCONTROLDEF carries HDU_PK_ID, which the
    ''' fetch tests fill with a history, draft or pending-entry key. An empty strAcctID leaves
    ''' AcctID blank, as the init and new-fetch tests need.
    ''' </summary>
    Private Shared Function Guarantee(ByVal strAcctID As String, Optional ByVal strAmt As String = "250000", Optional ByVal strPKID As String = "",
                                      Optional ByVal strRenewal As String = "N") As String
        Return "<INT_tBnkGuarntReg><BrID>001</BrID><PrdID>BG</PrdID><AcctID>" & strAcctID & "</AcctID><CusID>C9</CusID><BnkGuarntName>Tender guarantee</BnkGuarntName>" &
            "<BeneficiaryName>Port Trust</BeneficiaryName><AmtofGuarnt>" & strAmt & "</AmtofGuarnt><DOIofGuarnt>2026-12-14</DOIofGuarnt><PeriodofGuarnt>12</PeriodofGuarnt>" &
            "<DueDateOfGuarnt>2027-12-14</DueDateOfGuarnt><AmtofGuarntFeePaid>2500</AmtofGuarntFeePaid><CashMargin>25000</CashMargin><CollateralSecurity>FD</CollateralSecurity>" &
            "<Documents>Deed</Documents><ReqReceivedfrmcustDate>2026-12-10</ReqReceivedfrmcustDate><CollectingbackGuarntdeedDate></CollectingbackGuarntdeedDate>" &
            "<issueofletterofGuarntReview></issueofletterofGuarntReview><Status>Live</Status><Remark>ok</Remark><IsParent>False</IsParent></INT_tBnkGuarntReg>" &
            "<TBLCONTROL><OprBrID></OprBrID><BusnsDt></BusnsDt><IsRenewal>" & strRenewal & "</IsRenewal></TBLCONTROL><TBLCONTROLDEF><HDU_PK_ID>" & strPKID & "</HDU_PK_ID></TBLCONTROLDEF>"
    End Function

    Private Shared Function Save(ByVal strTag As String, ByVal strUser As String, ByVal strTables As String) As String()
        ' The second argument is the string "False". The tag picks the operation: NC new, MC
        ' modify, A approve, R reject, NF new draft, GF draft update.
        Return New OMINTAcctBnkGuarReg().FnSetToDB(TestDb.Request(strTag, strUser, strTables), "False")
    End Function

    Private Shared Function Fetch(ByVal strTag As String, ByVal strTables As String) As String()
        ' Every fetch runs as MAKER, so only the tag and the tables change between fetch tests.
        Return New OMINTAcctBnkGuarReg().FnFetchFrmDB(TestDb.Request(strTag, "MAKER", strTables))
    End Function

    Private Shared Function Stored() As DataTable
        ' Reads only account 1, so the test that also saves account 2 queries that row separately.
        Return TestDb.Query("SELECT * FROM INT_tBnkGuarntReg WHERE AcctID = '1'")
    End Function

    ''' <summary>
    ''' Maps menu M1 to product BG. With blnApproval, M1 also needs approval, so saves go into
    ''' FRW_tUnAuth and not straight into the table.
    ''' </summary>
    Private Shared Sub Fresh(Optional ByVal blnApproval As Boolean = False)
        TestDb.Fresh()
        TestDb.Execute("INSERT INTO INT_tMnuPrd (MnuID, PrdID) VALUES ('M1', 'BG')")
        If blnApproval Then TestDb.RequireApproval("M1")
    End Sub

    Private Shared Function UnAuthID() As String
        ' With a single save since Fresh, the highest UNAUTHID is that save's pending entry.
        Return TestDb.Query("SELECT MAX(UNAUTHID) FROM FRW_tUnAuth").Rows(0)(0).ToString()
    End Function

    <Fact>
    Public Sub InitPageFillsBranchProductAndIssueDate()
        Fresh()
        Dim strReply As String = New OMINTAcctBnkGuarReg().FnInitPage(TestDb.Request("N", "MAKER", Guarantee("")))(1)
        Assert.Equal("BG", TestDb.Field(strReply, "PrdID"))
        Assert.Equal("2026-12-14", TestDb.Field(strReply, "DOIofGuarnt"))
    End Sub

    <Fact>
    Public Sub NewFetchProposesTheNextAccountNumber()
        Fresh()
        Dim arrRet() As String = Fetch("N", Guarantee(""))
        Assert.Equal("-1", arrRet(0))
        ' On an empty table the proposed number is 1.
        Assert.Equal("1", TestDb.Field(arrRet(1), "AcctID"))
    End Sub

    <Fact>
    Public Sub SaveWithoutApprovalStoresTheGuarantee()
        Fresh()
        Assert.Equal("P006", TestDb.MsgIds(Save("NC", "MAKER", Guarantee("1"))(1)))
        Assert.Equal("250000", CStr(Stored().Rows(0)("AmtofGuarnt")))
        Assert.Equal("MAKER", CStr(Stored().Rows(0)("LstModBy")))
        ' Without approval nothing is queued, and the row takes the saving user as LstModBy.
        Assert.Equal(0, TestDb.Query("SELECT * FROM FRW_tUnAuth").Rows.Count)
    End Sub

    <Fact>
    Public Sub SaveOfATakenNumberStoresTheNumberTheSequencerGives()
        Fresh()
        Save("NC", "MAKER", Guarantee("1"))
        ' A second new save with the taken number 1 and amount 7 is stored as account 2, as the
        ' reply shows. Row 1 keeps 250000, so the existing guarantee is not overwritten.
        Dim arrRet() As String = Save("NC", "MAKER", Guarantee("1", "7"))
        Assert.Contains("P006", TestDb.MsgIds(arrRet(1)))
        Assert.Equal("2", TestDb.Field(arrRet(1), "AcctID"))
        Assert.Equal("250000", CStr(Stored().Rows(0)("AmtofGuarnt")))
        Assert.Equal("7", CStr(TestDb.Query("SELECT AmtofGuarnt FROM INT_tBnkGuarntReg WHERE AcctID = '2'").Rows(0)(0)))
    End Sub

    <Fact>
    Public Sub SaveWithApprovalQueuesTheGuarantee()
        Fresh(True)
        Save("NC", "MAKER", Guarantee("1"))
        ' Even under approval a row is written at once, while the screen waits in FRW_tUnAuth.
        Assert.Equal(1, Stored().Rows.Count)
        ' The pending entry's key joins branch, product and account with "|": 001, BG, 1 gives
        ' 001|BG|1.
        Assert.Equal("001|BG|1", CStr(TestDb.Query("SELECT SCRMNVAL FROM FRW_tUnAuth WHERE STATUS = 'U'").Rows(0)(0)))
    End Sub

    <Fact>
    Public Sub SaveWithApprovalOfATakenNumberQueuesItUnderItsFullKey()
        Fresh(True)
        Save("NC", "MAKER", Guarantee("1"))
        Save("NC", "MAKER", Guarantee("1", "7"))
        ' The queue key uses the number actually given (2), not the taken 1 sent on the screen.
        Assert.Equal(1, TestDb.Query("SELECT * FROM FRW_tUnAuth WHERE SCRMNVAL = '001|BG|2'").Rows.Count)
    End Sub

    <Fact>
    Public Sub SaveWithoutTheGuaranteeNameIsRefused()
        Fresh()
        ' Blanking the guarantee name makes the save fail with "0" and V002, and no row is
        ' written.
        Dim arrRet() As String = Save("NC", "MAKER", Guarantee("1").Replace("Tender guarantee", ""))
        Assert.Equal("0", arrRet(0))
        Assert.Equal("V002", TestDb.MsgIds(arrRet(1)))
        Assert.Equal(0, Stored().Rows.Count)
    End Sub

    <Fact>
    Public Sub ModifyFetchLoadsTheStoredGuaranteeOrThePendingOne()
        Fresh(True)
        Save("NC", "MAKER", Guarantee("1"))
        ' Makes the stored row differ from the queued screen, so the fetch shows which copy it
        ' returns.
        TestDb.Execute("UPDATE INT_tBnkGuarntReg SET AmtofGuarnt = '1'")
        ' An empty amount in the request means any amount in the reply comes from storage or the
        ' queue. While an entry is pending, the queued 250000 is returned with evRecStatus U. Once
        ' the queue is emptied, the stored 1 is returned.
        Dim arrRet() As String = Fetch("M", Guarantee("1", ""))
        Assert.Equal("250000", TestDb.Field(arrRet(1), "AmtofGuarnt"))
        Assert.Equal("U", TestDb.Field(arrRet(1), "evRecStatus"))
        TestDb.Execute("DELETE FROM FRW_tUnAuth")
        Assert.Equal("1", TestDb.Field(Fetch("M", Guarantee("1", ""))(1), "AmtofGuarnt"))
    End Sub

    <Fact>
    Public Sub ViewLoadsTheGuaranteeAndRefusesAnUnknownOne()
        Fresh()
        Save("NC", "MAKER", Guarantee("1"))
        Assert.Equal("Port Trust", TestDb.Field(Fetch("V", Guarantee("1", ""))(1), "BeneficiaryName"))
        ' Account 7 was never saved, so the view fails with P019.
        Dim arrRet() As String = Fetch("V", Guarantee("7"))
        Assert.Equal("0", arrRet(0))
        Assert.Equal("P019", TestDb.MsgIds(arrRet(1)))
    End Sub

    <Fact>
    Public Sub PendingFetchReturnsTheQueuedScreen()
        Fresh(True)
        Save("NC", "MAKER", Guarantee("1"))
        ' The pending entry's UNAUTHID goes in as HDU_PK_ID so the U fetch returns that queued
        ' screen.
        Assert.Equal("250000", TestDb.Field(Fetch("U", Guarantee("1", "", UnAuthID()))(1), "AmtofGuarnt"))
    End Sub

    <Fact>
    Public Sub ModifyWithoutApprovalWritesTheNewValues()
        Fresh()
        Save("NC", "MAKER", Guarantee("1"))
        Assert.Equal("P001", TestDb.MsgIds(Save("MC", "MAKER", Guarantee("1", "300000"))(1)))
        Assert.Equal("300000", CStr(Stored().Rows(0)("AmtofGuarnt")))
    End Sub

    <Fact>
    Public Sub ModifyOrRejectThatIsRolledBackAnswersE001()
        Fresh(True)
        ' Under approval, a modify of an account never stored fails with E001 and leaves no queued
        ' entry. Without approval, a reject likewise fails with E001 and leaves the stored amount
        ' unchanged.
        Dim arrRet() As String = Save("MC", "MAKER", Guarantee("1", "300000"))
        Assert.Equal("0", arrRet(0))
        Assert.Equal("E001", TestDb.MsgIds(arrRet(1)))
        Assert.Equal(0, TestDb.Query("SELECT * FROM FRW_tUnAuth").Rows.Count)
        Fresh()
        Save("NC", "MAKER", Guarantee("1"))
        arrRet = Save("R", "CHECKER", Guarantee("1", "300000"))
        Assert.Equal("0", arrRet(0))
        Assert.Equal("E001", TestDb.MsgIds(arrRet(1)))
        Assert.Equal("250000", CStr(Stored().Rows(0)("AmtofGuarnt")))
    End Sub

    <Fact>
    Public Sub RenewalKeepsTheOldGuaranteeInTheHistory()
        Fresh(True)
        Save("NC", "MAKER", Guarantee("1"))
        ' Approval by CHECKER makes the guarantee live before it is renewed.
        Save("A", "CHECKER", Guarantee("1"))
        ' With IsRenewal Y the modify answers P001 and writes 300000 to the table, even though M1
        ' needs approval.
        Assert.Equal("P001", TestDb.MsgIds(Save("MC", "MAKER", Guarantee("1", "300000", "", "Y"))(1)))
        Assert.Equal("300000", CStr(Stored().Rows(0)("AmtofGuarnt")))
        ' The replaced row, with 250000, goes to INT_tBnkGuarntReg_H. Its HistID passed as
        ' HDU_PK_ID lets the H fetch return it.
        Dim strHist As String = TestDb.Query("SELECT HistID FROM INT_tBnkGuarntReg_H").Rows(0)(0).ToString()
        Dim arrRet() As String = Fetch("H", Guarantee("1", "", strHist))
        Assert.Equal("250000", TestDb.Field(arrRet(1), "AmtofGuarnt"))
    End Sub

    <Fact>
    Public Sub ApproveByAnotherUserWritesTheApprovedValues()
        Fresh(True)
        Save("NC", "MAKER", Guarantee("1"))
        Dim arrRet() As String = Save("A", "CHECKER", Guarantee("1"))
        Assert.Equal("-1", arrRet(0))
        Assert.Equal("P003", TestDb.MsgIds(arrRet(1)))
        Assert.Equal("CHECKER", CStr(Stored().Rows(0)("LstModBy")))
        Assert.Equal(0, TestDb.Query("SELECT * FROM FRW_tUnAuth").Rows.Count)
    End Sub

    <Fact>
    Public Sub ApproveWaitsForPendingEntriesOfOtherMenus()
        Fresh(True)
        Save("NC", "MAKER", Guarantee("1"))
        ' A pending entry of menu M9 on the same key 001|BG|1 blocks approval under M1. The
        ' approve answers E014, and both entries stay at status U.
        TestDb.Execute("INSERT INTO FRW_tUnAuth (MNUID, SCRMNVAL, CRTDBY) VALUES ('M9', '001|BG|1', 'MAKER')")
        Assert.Equal("E014", TestDb.MsgIds(Save("A", "CHECKER", Guarantee("1"))(1)))
        Assert.Equal(2, TestDb.Query("SELECT * FROM FRW_tUnAuth WHERE STATUS = 'U'").Rows.Count)
    End Sub

    <Fact>
    Public Sub RejectMarksThePendingEntryRejected()
        Fresh(True)
        Save("NC", "MAKER", Guarantee("1"))
        Assert.Equal("P004", TestDb.MsgIds(Save("R", "CHECKER", Guarantee("1"))(1)))
        ' A reject keeps the queue entry but marks it R.
        Assert.Equal("R", CStr(TestDb.Query("SELECT STATUS FROM FRW_tUnAuth").Rows(0)(0)))
    End Sub

    <Fact>
    Public Sub DraftIsSavedUpdatedAndFetched()
        Fresh()
        Assert.Equal("P005", TestDb.MsgIds(Save("NF", "MAKER", Guarantee("1"))(1)))
        Dim strDraft As String = TestDb.Query("SELECT DRAFTID FROM FRW_tDraft").Rows(0)(0).ToString()
        ' GF with the DRAFTID from the first draft updates that draft. The following G fetch
        ' therefore returns amount 99.
        Assert.Equal("P005", TestDb.MsgIds(Save("GF", "MAKER", Guarantee("1", "99", strDraft))(1)))
        Assert.Equal("99", TestDb.Field(Fetch("G", Guarantee("1", "", strDraft))(1), "AmtofGuarnt"))
    End Sub

    <Fact>
    Public Sub DeleteRemovesTheGuarantee()
        Fresh()
        Save("NC", "MAKER", Guarantee("1"))
        Dim arrRet() As String = New OMINTAcctBnkGuarReg().FnDeleteFrmDB(TestDb.Request("D", "MAKER", Guarantee("1")))
        Assert.Equal("P002", TestDb.MsgIds(arrRet(1)))
        Assert.Equal(0, Stored().Rows.Count)
    End Sub

    <Fact>
    Public Sub DeleteOfAnUnknownGuaranteeAnswersFailure()
        Fresh()
        ' With no guarantee stored, the delete answers "0".
        Dim arrRet() As String = New OMINTAcctBnkGuarReg().FnDeleteFrmDB(TestDb.Request("D", "MAKER", Guarantee("1")))
        Assert.Equal("0", arrRet(0))
    End Sub

    <Fact>
    Public Sub ListItemGivesTheBranches()
        Fresh()
        TestDb.Execute("INSERT INTO GEN_tBranch (BrID, BrName) VALUES ('001', 'Main')")
        ' FnRtnListItem returns the reply XML itself, not a pair, so it is read without an index.
        Assert.Equal("Main", TestDb.Field(New OMINTAcctBnkGuarReg().FnRtnListItem("Branch", TestDb.Request("N", "MAKER", Guarantee(""))), "BrName"))
    End Sub

    <Fact>
    Public Sub EventNamesTheTaskByTheParentFlag()
        Fresh()
        ' The Click event on the parent check box names the task from IsParent: False gives
        ' TopLevelEn, and True gives "TopLevel D".
        Dim strReply As String = New OMINTAcctBnkGuarReg().FnCallFrmUIEvent(TestDb.Request("N", "MAKER", Guarantee("1")), "CHKIsParent", "Click")(1)
        Assert.Equal("TopLevelEn", TestDb.Field(strReply, "evTASKNAME"))
        strReply = New OMINTAcctBnkGuarReg().FnCallFrmUIEvent(TestDb.Request("N", "MAKER", Guarantee("1").Replace("<IsParent>False", "<IsParent>True")), "CHKIsParent", "Click")(1)
        Assert.Equal("TopLevel D", TestDb.Field(strReply, "evTASKNAME"))
    End Sub

    <Fact>
    Public Sub GenAcctIDTakesSuccessiveNumbers()
        Fresh()
        Dim objCon As New TTDataAccess.FRW.TTDataAccess.DAComCon()
        ' FuncGenAcctID works on a connection opened under the name passed to it ("SEQ"). The
        ' Finally block closes it even when an assertion fails.
        objCon.FuncCreateConnection("SEQ", New WELNONOFRW.FRW.CBS_Config.CBS_Config().GetCnStr())
        Try
            ' Each call takes the next number: 1, then 2.
            Assert.Equal("1", New OMINTAcctBnkGuarReg().FuncGenAcctID("SEQ", "70"))
            Assert.Equal("2", New OMINTAcctBnkGuarReg().FuncGenAcctID("SEQ", "70"))
        Finally
            objCon.FuncCloseConnection("SEQ")
        End Try
    End Sub

    <Fact>
    Public Sub ChildApprovalListsPendingEntriesOfOtherMenus()
        Fresh()
        TestDb.Execute("INSERT INTO FRW_tUnAuth (MNUID, SCRMNVAL, CRTDBY) VALUES ('M9', '001|BG|1', 'MAKER')")
        Dim ds As New DataSet
        ' The request is loaded into a DataSet, the form FnChkChildApproval takes. arrLcl starts
        ' as success and is changed in place.
        ds.ReadXml(New IO.StringReader(TestDb.Request("A", "CHECKER", Guarantee("1"))))
        Dim arrLcl() As String = {"-1", ""}
        Dim objCon As New TTDataAccess.FRW.TTDataAccess.DAComCon()
        objCon.FuncCreateConnection("CHK", New WELNONOFRW.FRW.CBS_Config.CBS_Config().GetCnStr())
        Try
            Call New OMINTAcctBnkGuarReg().FnChkChildApproval("CHK", ds, arrLcl)
        Finally
            objCon.FuncCloseConnection("CHK")
        End Try
        ' A pending entry of another menu on the same key turns arrLcl into failure, with an E014
        ' message appended.
        Assert.Equal("0", arrLcl(0))
        Assert.Contains("<MSGID>E014</MSGID>", arrLcl(1))
    End Sub

End Class
