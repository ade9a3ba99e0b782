Imports WELNONO.OM_INTACCTS

Public Class OM_FileReviewAbove15lakhsTests

    ''' <summary>
    ''' These are the screen's control names, not the column names. For example, DateOfReivew is
    ''' stored in DateOfReview and LoanAmount in LoanSanctioned. CtlRequest writes the TBLCONTROL
    ''' elements in this order.
    ''' </summary>
    Private Shared ReadOnly Fields() As String = {"SLNo", "DateOfReivew", "LoanReferenceNo", "BrID", "PrdID", "AcctID", "NameOfTheParty", "NameOfGuarantor",
        "LineOfActivity", "LSONo", "LoanAmount", "DateOfAvailment", "AsOnDate", "BalOs", "ToTalDue", "GroupLiability", "RepaymentPerformance",
        "SubmissonBCSEUC", "DateOfSubMission", "ComplianceOfLSOCondition", "DateOfPostSanction", "NameOfMortgagor", "DescriptionOfProperty", "Value",
        "TypeOfMortgage", "CreditRating", "PresentStatusTheProject", "GeneralRemarks", "NewReviewDateOn", "FinYear", "SalesTurnOver", "Purchases",
        "GrossProfit", "NetProfit", "HDNOprBrID"}

    ''' <summary>
    ''' A request whose first table holds only the key and whose TBLCONTROL holds every field of
    ''' arrFields, empty unless given as name=value in arrSet (HDU_PK_ID=n sets the pending entry).
    ''' </summary>
    Friend Shared Function CtlRequest(ByVal strTag As String, ByVal strUser As String, ByVal strTable As String, ByVal strKeyCol As String, ByVal strKey As String,
                                      ByVal arrFields() As String, ByVal arrSet() As String) As String
        ' The key and a pending-entry id of 0 are seeded first, so TBLCONTROLDEF always has a
        ' value. A later arrSet entry with the same name, including the key column, replaces the
        ' seeded one.
        Dim dicVal As New Dictionary(Of String, String) From {{strKeyCol, strKey}, {"HDU_PK_ID", "0"}}
        For Each strSet As String In arrSet
            ' The value is the text between the first and second "=". A value that itself contains
            ' "=" keeps only its first part, and an entry with no "=" throws.
            dicVal(strSet.Split("="c)(0)) = strSet.Split("="c)(1)
        Next
        ' Every field of arrFields is written, either empty or with its set value. Names in arrSet
        ' that are not in arrFields never reach TBLCONTROL. For example, HDU_PK_ID=12 appears only
        ' as <HDU_PK_ID>12</HDU_PK_ID> in TBLCONTROLDEF.
        Dim strCtl As String = String.Concat(arrFields.Select(Function(f) "<" & f & ">" & If(dicVal.ContainsKey(f), dicVal(f), "") & "</" & f & ">"))
        ' The first table is named after the database table and holds only the key element. The
        ' tag and the user are handed to TestDb.Request together with the assembled body.
        Return TestDb.Request(strTag, strUser, "<" & strTable & "><" & strKeyCol & ">" & strKey & "</" & strKeyCol & "></" & strTable & "><TBLCONTROL>" & strCtl &
            "</TBLCONTROL><TBLCONTROLDEF><HDU_PK_ID>" & dicVal("HDU_PK_ID") & "</HDU_PK_ID></TBLCONTROLDEF>")
    End Function

    ''' <summary>
    ''' Fixes the table and key column for this screen. The trailing name=value pairs fill the
    ''' controls that a test cares about.
    ''' </summary>
    Private Shared Function Req(ByVal strTag As String, ByVal strUser As String, ByVal strSlNo As String, ByVal ParamArray arrSet() As String) As String
        Return CtlRequest(strTag, strUser, "INT_tFileReviewAbove15lakhs", "SLNo", strSlNo, Fields, arrSet)
    End Function

    Private Shared Function Review(ByVal strSlNo As String) As DataRow
        ' The inner join means Rows(0) throws unless both the review row and its figures row
        ' exist. FinYear and SalesTurnover come from the figures table.
        Return TestDb.Query("SELECT r.*, f.FinYear, f.SalesTurnover FROM INT_tFileReviewAbove15lakhs r JOIN INT_tFileReviewAbove15lakhsFin f ON f.SLNo = r.SLNo WHERE r.SLNo = @S", "@S", strSlNo).Rows(0)
    End Function

    ''' <summary>
    ''' Saves a new review as user U1, leaving it pending. Later tests then approve or reject it as
    ''' U2, or as U1 to test the maker check.
    ''' </summary>
    Private Shared Sub Saved(ByVal strSlNo As String)
        Call New OM_FileReviewAbove15lakhs().FnSetToDB(Req("NC", "U1", strSlNo, "DateOfReivew=2026-01-10", "LoanAmount=1800000", "NameOfTheParty=Ravi Traders",
            "PresentStatusTheProject=Running", "NewReviewDateOn=2027-01-10", "FinYear=2025-26", "SalesTurnOver=900"), "False")
    End Sub

    <Fact>
    Public Sub InitPage_StampsTheOperatorBranch()
        TestDb.Fresh()
        ' An empty serial number is enough to open a blank screen. The test expects branch 001 for
        ' U1 in the hidden operator-branch field.
        Dim arrRet() As String = New OM_FileReviewAbove15lakhs().FnInitPage(Req("N", "U1", ""))
        Assert.Equal("-1", arrRet(0))
        Assert.Equal("001", TestDb.Field(arrRet(1), "HDNOprBrID"))
    End Sub

    <Fact>
    Public Sub SaveNew_StoresTheReviewAndItsFigures()
        TestDb.Fresh()
        ' The save is expected to report P020, to write Approve as N, and to queue exactly one
        ' entry with status U for serial 7.
        Dim arrRet() As String = New OM_FileReviewAbove15lakhs().FnSetToDB(Req("NC", "U1", "7", "DateOfReivew=2026-01-10", "LoanAmount=1800000", "FinYear=2025-26"), "False")
        Assert.Equal("P020", TestDb.MsgIds(arrRet(1)))
        Dim dr As DataRow = Review("7")
        ' Checks the mapping from screen names to stored columns: DateOfReivew goes to
        ' DateOfReview, and LoanAmount goes to LoanSanctioned.
        Assert.Equal("2026-01-10", CStr(dr("DateOfReview")))
        Assert.Equal("1800000", CStr(dr("LoanSanctioned")))
        Assert.Equal("2025-26", CStr(dr("FinYear")))
        Assert.Equal("N", CStr(dr("Approve")))
        Assert.Equal(1, TestDb.Query("SELECT * FROM FRW_tUnAuth WHERE SCRMNVAL = '7' AND STATUS = 'U'").Rows.Count)
    End Sub

    <Fact>
    Public Sub Modify_ChangesTheReviewAndItsFigures()
        TestDb.Fresh()
        Saved("7")
        ' Only the two changed controls carry values. The other fields go in empty, and only the
        ' changed ones are checked afterwards.
        Dim arrRet() As String = New OM_FileReviewAbove15lakhs().FnSetToDB(Req("MC", "U1", "7", "PresentStatusTheProject=Closed", "SalesTurnOver=950"), "False")
        Assert.Contains("The record has been modified.", arrRet(1))
        ' PresentStatusTheProject is stored in PresentStatusOfTheProject, while SalesTurnOver is
        ' updated in the separate figures table.
        Assert.Equal("Closed", CStr(Review("7")("PresentStatusOfTheProject")))
        Assert.Equal("950", CStr(Review("7")("SalesTurnover")))
    End Sub

    <Fact>
    Public Sub Modify_OfAnUnknownReview_AnswersStatus0WithE001()
        TestDb.Fresh()
        ' Modifying a serial that was never saved answers status 0 with message E001.
        Dim arrRet() As String = New OM_FileReviewAbove15lakhs().FnSetToDB(Req("MC", "U1", "9", "PresentStatusTheProject=Closed"), "False")
        Assert.Equal("0 E001", arrRet(0) & " " & TestDb.MsgIds(arrRet(1)))
    End Sub

    <Fact>
    Public Sub Approve_ByAnotherUser_ApprovesTheReview()
        TestDb.Fresh()
        Saved("7")
        ' U2 is not the maker, so approval succeeds. StartsWith allows further message ids to
        ' follow P003.
        Dim arrRet() As String = New OM_FileReviewAbove15lakhs().FnSetToDB(Req("A", "U2", "7"), "False")
        Assert.StartsWith("P003", TestDb.MsgIds(arrRet(1)))
        Assert.Equal("Y", CStr(Review("7")("Approve")))
    End Sub

    <Fact>
    Public Sub Approve_ByTheMaker_IsRefusedWithP014()
        TestDb.Fresh()
        Saved("7")
        ' The approver U1 is the same user who saved the review in Saved, so the request is
        ' refused and Approve stays N.
        Dim arrRet() As String = New OM_FileReviewAbove15lakhs().FnSetToDB(Req("A", "U1", "7"), "False")
        Assert.Equal("P014", TestDb.MsgIds(arrRet(1)))
        Assert.Equal("N", CStr(Review("7")("Approve")))
    End Sub

    <Fact>
    Public Sub Reject_MarksTheReviewRejected()
        TestDb.Fresh()
        Saved("7")
        ' The rejection is recorded as R in the same Approve column that approval sets to Y.
        Dim arrRet() As String = New OM_FileReviewAbove15lakhs().FnSetToDB(Req("R", "U2", "7"), "False")
        Assert.Equal("P004", TestDb.MsgIds(arrRet(1)))
        Assert.Equal("R", CStr(Review("7")("Approve")))
    End Sub

    <Fact>
    Public Sub FetchNew_GivesTheNextSerialNumber()
        TestDb.Fresh()
        ' On a fresh database, the new screen proposes serial number 1.
        Dim arrRet() As String = New OM_FileReviewAbove15lakhs().FnFetchFrmDB(Req("N", "U1", ""))
        Assert.Equal("-1", arrRet(0))
        Assert.Equal("1", XElement.Parse(arrRet(1)).Element("TBLCONTROL").Element("SLNo").Value)
    End Sub

    <Fact>
    Public Sub FetchForModify_FillsTheScreenFromTheStoredNames()
        TestDb.Fresh()
        Saved("7")
        ' A fetch for modify reads the stored columns and writes them back under the screen names,
        ' including the figures-table value SalesTurnOver.
        Dim arrRet() As String = New OM_FileReviewAbove15lakhs().FnFetchFrmDB(Req("M", "U1", "7"))
        Assert.Equal("-1", arrRet(0))
        Assert.Equal("2026-01-10", TestDb.Field(arrRet(1), "DateOfReivew"))
        Assert.Equal("Running", TestDb.Field(arrRet(1), "PresentStatusTheProject"))
        Assert.Equal("900", TestDb.Field(arrRet(1), "SalesTurnOver"))
    End Sub

    <Fact>
    Public Sub FetchForView_FillsTheScreen()
        TestDb.Fresh()
        Saved("7")
        Dim arrRet() As String = New OM_FileReviewAbove15lakhs().FnFetchFrmDB(Req("V", "U1", "7"))
        Assert.Equal("-1", arrRet(0))
        Assert.Equal("1800000", TestDb.Field(arrRet(1), "LoanAmount"))
        Assert.Equal("2027-01-10", TestDb.Field(arrRet(1), "NewReviewDateOn"))
        ' evRecStatus U shows the record is still pending, because nothing has approved it since
        ' Saved.
        Assert.Equal("U", TestDb.Field(arrRet(1), "evRecStatus"))
    End Sub

    <Fact>
    Public Sub FetchForView_OfAnUnknownReview_IsRefusedWithP019()
        TestDb.Fresh()
        ' A view of a serial that is not stored answers status 1 with P019. This differs from a
        ' missing serial, which answers 0 with V001.
        Dim arrRet() As String = New OM_FileReviewAbove15lakhs().FnFetchFrmDB(Req("V", "U1", "99"))
        Assert.Equal("1", arrRet(0))
        Assert.Equal("P019", TestDb.MsgIds(arrRet(1)))
    End Sub

    <Fact>
    Public Sub FetchForView_WithoutASerialNumber_IsRefusedWithV001()
        TestDb.Fresh()
        Dim arrRet() As String = New OM_FileReviewAbove15lakhs().FnFetchFrmDB(Req("V", "U1", ""))
        Assert.Equal("0 V001", arrRet(0) & " " & TestDb.MsgIds(arrRet(1)))
    End Sub

    <Fact>
    Public Sub FetchPending_ReturnsTheQueuedScreen()
        TestDb.Fresh()
        Saved("7")
        ' The queue id of the pending entry is looked up so that it can be sent as HDU_PK_ID,
        ' which fills TBLCONTROLDEF in the request.
        Dim strID As String = CStr(TestDb.Query("SELECT UNAUTHID FROM FRW_tUnAuth WHERE SCRMNVAL = '7'").Rows(0)(0))
        Dim arrRet() As String = New OM_FileReviewAbove15lakhs().FnFetchFrmDB(Req("U", "U2", "7", "HDU_PK_ID=" & strID))
        Assert.Equal("-1", arrRet(0))
        Assert.Equal("Ravi Traders", TestDb.Field(arrRet(1), "NameOfTheParty"))
    End Sub

    <Fact>
    Public Sub Delete_RemovesTheReviewAndItsFigures()
        TestDb.Fresh()
        Saved("7")
        ' Both tables are checked as wholes. After Fresh and one save, an empty table means both
        ' rows of serial 7 were removed.
        Dim arrRet() As String = New OM_FileReviewAbove15lakhs().FnDeleteFrmDB(Req("D", "U1", "7"))
        Assert.Equal("P002", TestDb.MsgIds(arrRet(1)))
        Assert.Equal(0, TestDb.Query("SELECT * FROM INT_tFileReviewAbove15lakhs").Rows.Count)
        Assert.Equal(0, TestDb.Query("SELECT * FROM INT_tFileReviewAbove15lakhsFin").Rows.Count)
    End Sub

    <Fact>
    Public Sub ListItem_ListsTheReviews()
        TestDb.Fresh()
        ' The list query is seeded under the purpose name before the call. FnRtnListItem is then
        ' expected to return its rows, including the saved party.
        TestDb.Execute("INSERT INTO GEN_tListItem (Purpose, ListSQL) VALUES ('FileReviewAbove15lakhs', 'SELECT SLNo, NameOfTheParty FROM INT_tFileReviewAbove15lakhs')")
        Saved("7")
        Assert.Contains("Ravi Traders", New OM_FileReviewAbove15lakhs().FnRtnListItem("FileReviewAbove15lakhs", Req("N", "U1", "")))
    End Sub

    <Fact>
    Public Sub UIEvent_FillsTheAccountDetails()
        TestDb.Fresh()
        ' The ten values are positional. The test expects the fifth value to surface as
        ' NameOfGuarantor and the ninth as BalOs when TXTAcctID is left.
        TestDb.Execute("INSERT INTO INT_tLoanAcctDesc VALUES ('001', 'L1', 'A9', 'Ravi Traders', 'Mohan', 'LSO/5', '1800000', '2024-04-01', '1200000', '40000')")
        Dim arrRet() As String = New OM_FileReviewAbove15lakhs().FnCallFrmUIEvent(Req("N", "U1", "7", "BrID=001", "PrdID=L1", "AcctID=A9"), "TXTAcctID", "Leave")
        Assert.Equal("-1", arrRet(0))
        Assert.Equal("Mohan", TestDb.Field(arrRet(1), "NameOfGuarantor"))
        Assert.Equal("1200000", TestDb.Field(arrRet(1), "BalOs"))
    End Sub

    <Fact>
    Public Sub UIEvent_OfAnUnknownAccount_SaysSo()
        TestDb.Fresh()
        ' No account A0 was inserted, so the leave event answers 0 with a does-not-exist message.
        Dim arrRet() As String = New OM_FileReviewAbove15lakhs().FnCallFrmUIEvent(Req("N", "U1", "7", "BrID=001", "PrdID=L1", "AcctID=A0"), "TXTAcctID", "Leave")
        Assert.Equal("0", arrRet(0))
        Assert.Contains("The record does not exist", arrRet(1))
    End Sub

    <Fact>
    Public Sub GenInsLdgrDet_GivesTheRequestsDetailRow()
        ' These are the detail-ledger control names with their type prefixes, separated by single
        ' spaces.
        Dim arrCols() As String = ("TXTSlNo TTDDateOfReivew TXTLoanReferenceNo TXTBrID TXTPrdID TXTAcctID TXTNameOfTheParty TXTNameOfGuarantor TXTLineOfActivity TXTLSONo " &
            "TTDDateOfAvailment TXTLoanAmount TTDAsOnDate TXTBalOs TXTToTalDue TXTGroupLiability TXTRepaymentPerformance CBOSubmissonBCSEUC TXTDateOfSubMission " &
            "TXTComplianceOfLSOCondition TTDDateOfPostSanction TXTNameOfMortgagor MULDescriptionOfProperty TXTValue TXTTypeOfMortgage TXTCreditRating " &
            "TXTPresentStatusTheProject TXTGeneralRemarks TXTNewReviewDateOn LTXTFinYear TXTSalesTurnOver TXTPurchases TXTGrossProfit TXTNetProfit").Split(" "c)
        ' Each element holds its own name plus "=7", so any value moved to the wrong element fails
        ' the check below.
        Dim strXml As String = "<D><DetailLdgr>" & String.Concat(arrCols.Select(Function(c) "<" & c & ">" & c & "=7</" & c & ">")) & "</DetailLdgr></D>"
        Dim xRows = XElement.Parse(New OM_FileReviewAbove15lakhs().FnGenInsLdgrDet(strXml, "")).Elements("DetailLdgr").ToList()
        Assert.Single(xRows)
        ' A missing element gives Nothing through ?., which fails the equality instead of
        ' throwing.
        Assert.All(arrCols, Sub(c) Assert.Equal(c & "=7", xRows(0).Element(c)?.Value))
    End Sub

    <Fact>
    Public Sub ChildApproval_LeavesTheCallersResultAsItIs()
        Dim ds As New DataSet
        ' ReadXml infers a CUS_tShrAcctMst table with one row of PrdID and AcctID.
        ds.ReadXml(New IO.StringReader("<R><CUS_tShrAcctMst><PrdID>P1</PrdID><AcctID>A1</AcctID></CUS_tShrAcctMst></R>"))
        Dim arrLcl() As String = {"-1", "<x/>", ""}
        ' The check returns Nothing, and the caller's array keeps all three of its values.
        Assert.Null(New OM_FileReviewAbove15lakhs().FnChkChildApproval("U", ds, arrLcl))
        Assert.Equal({"-1", "<x/>", ""}, arrLcl)
    End Sub

    <Fact>
    Public Sub TaskMember_ShowsTheRepatriationFieldsOfAMember()
        Dim ds As New DataSet
        ' ReadXml infers both tables. TBLOMTASK gets a CTLID column and one empty row, and the
        ' member's WhetherRepatriate is Yes.
        ds.ReadXml(New IO.StringReader("<R><CUS_tShrAcctMst><WhetherRepatriate>Yes</WhetherRepatriate></CUS_tShrAcctMst><TBLOMTASK><CTLID /></TBLOMTASK></R>"))
        Call New OM_FileReviewAbove15lakhs().FntaskMember(ds, "Mem", "")
        ' The row is found by control id, so its position among the rows FntaskMember adds does
        ' not matter.
        Dim drRows() As DataRow = ds.Tables("TBLOMTASK").Select("CTLID = 'TXTPlaceOfLanding'")
        Assert.Equal("y", CStr(drRows(0)("VISIBLE")))
        Assert.Equal("n", CStr(drRows(0)("ROWHIDE")))
    End Sub

    <Fact>
    Public Sub Task_ForAnotherConstitution_HidesTheIndividualFields()
        Dim ds As New DataSet
        ds.Tables.Add("TBLOMTASK")
        Dim objOM As New OM_FileReviewAbove15lakhs()
        ' FntaskMember with empty arguments puts exactly one row into the table, as
        ' TaskGroup_AppendsARowPerControl shows. Fntask's first row is therefore checked at index
        ' 1.
        objOM.FntaskMember(ds, "", "")
        objOM.Fntask(ds, "", "O")
        ' For constitution O, the row at index 1 is expected to be CBOEducation, with its ROWHIDE
        ' set to y.
        Assert.Equal("CBOEducation", CStr(ds.Tables("TBLOMTASK").Rows(1)("CTLID")))
        Assert.Equal("y", CStr(ds.Tables("TBLOMTASK").Rows(1)("ROWHIDE")))
    End Sub

    <Fact>
    Public Sub TaskGroup_AppendsARowPerControl()
        Dim ds As New DataSet
        ds.Tables.Add("TBLOMTASK")
        Dim objOM As New OM_FileReviewAbove15lakhs()
        objOM.FntaskMember(ds, "", "")
        ' The five char flags are followed by the control to focus and IsNewDataRow True. This is
        ' expected to append one row after the one from FntaskMember.
        objOM.FnTaskGroup(ds, "TXTSlNo", "n"c, "y"c, "y"c, "n"c, "n"c, "TXTDateOfReivew", True)
        Assert.Equal(2, ds.Tables("TBLOMTASK").Rows.Count)
        Assert.Equal("TXTDateOfReivew", CStr(ds.Tables("TBLOMTASK").Rows(1)("FOCUSTOCTRL")))
    End Sub

    <Fact>
    Public Sub SeqNoGen_GivesOneOnTheFirstCall()
        TestDb.Fresh()
        ' The first call for a sequence on a fresh database is expected to return 1.
        Assert.Equal("1", New OM_FileReviewAbove15lakhs().FnSeqNoGen("SEQ", "SerNo", ""))
    End Sub

End Class
