Imports WELNONO.INTACCTS.OM

Public Class OM_LoanMasterEntryTests

    ''' <summary>
    ''' Builds the request tables for one loan: a loan of 120000 dated 2026-12-01 at ROI 12 with no
    ''' moratorium, empty instalment and date fields, and empty OprBrID and HDU_PK_ID. Only the loan
    ''' id, name, principal months, account and type vary, and the event tests trace their numbers
    ''' from these fixed values.
    ''' </summary>
    Private Shared Function Loan(ByVal strLonId As String, Optional ByVal strName As String = "Asha Pillai", Optional ByVal strMnths As String = "12",
                                 Optional ByVal strAcctNo As String = "SB100", Optional ByVal strType As String = "VL") As String
        Return "<HO_tLoanMstEnt><LonId>" & strLonId & "</LonId><LonType>" & strType & "</LonType><DLonType>VEHICLE LOAN</DLonType><LonAcctNo>" & strAcctNo & "</LonAcctNo>" &
            "<LSONo>LSO1</LSONo><LSODte>2026-11-30</LSODte><Name>" & strName & "</Name><BrName>Main</BrName><Street>MG Road</Street><City>Kochi</City>" &
            "<State>Kerala</State><Pincode>682001</Pincode><Phone>123</Phone><LonAmt>120000</LonAmt><LonDte>2026-12-01</LonDte><VehType>Car</VehType>" &
            "<RecType>Salary</RecType><RepayPerd>0</RepayPerd><PrinRecPerdMnths>" & strMnths & "</PrinRecPerdMnths><PrinRecPerdYrs>0</PrinRecPerdYrs>" &
            "<PrinRecPerdDays>0</PrinRecPerdDays><IntRecPerd>0</IntRecPerd><ROI>12</ROI><PrinInstAmt></PrinInstAmt><IntInstAmt></IntInstAmt>" &
            "<MoratPrdMnth>0</MoratPrdMnth><MoratPrdDays>0</MoratPrdDays><LonExpyDte></LonExpyDte><PrinRecStrtDte></PrinRecStrtDte>" &
            "<IntRecStrtDte></IntRecStrtDte><Remarks>new</Remarks></HO_tLoanMstEnt><TBLCONTROL><OprBrID></OprBrID></TBLCONTROL>" &
            "<TBLCONTROLDEF><HDU_PK_ID></HDU_PK_ID></TBLCONTROLDEF>"
    End Function

    ''' <summary>
    ''' Every action goes through FnSetToDB; the tag picks it (NC new, MC modify, A approve, R
    ''' reject), the flag is passed as the string "False", and the answer holds a status in element
    ''' 0 ("-1" on success) and the message XML in element 1.
    ''' </summary>
    Private Shared Function Save(ByVal strTag As String, ByVal strUser As String, ByVal strTables As String) As String()
        Return New OM_LoanMasterEntry().FnSetToDB(TestDb.Request(strTag, strUser, strTables), "False")
    End Function

    ''' <summary>
    ''' Fetches always run as MAKER; the tag picks the mode: N proposes a new entry, M loads for
    ''' change, V loads for viewing, U loads the queued screen named by HDU_PK_ID.
    ''' </summary>
    Private Shared Function Fetch(ByVal strTag As String, ByVal strTables As String) As String()
        Return New OM_LoanMasterEntry().FnFetchFrmDB(TestDb.Request(strTag, "MAKER", strTables))
    End Function

    ''' <summary>
    ''' Reads the stored loan rows through a parameter, so an empty result means the loan was never
    ''' saved or was deleted.
    ''' </summary>
    Private Shared Function Stored(ByVal strLonId As String) As DataTable
        Return TestDb.Query("SELECT * FROM HO_tLoanMstEnt WHERE LonId = @I", "@I", strLonId)
    End Function

    ''' <summary>A 12% rate for vehicle loans of up to 60 months and 500000.</summary>
    Private Shared Sub RateSlab()
        ' The parameter row ties product VL in INR, debit interest, to rate id R1 from 2026-01-01.
        TestDb.Execute("INSERT INTO INT_tPrdIntParam (PrdID, CyID, IntType, EffDt, Irid, Irsrc) VALUES ('VL', 'INR', 'DBT', '2026-01-01', 'R1', 'P')")
        ' R1's only slab covers 0 to 60 months and 0 to 500000, so the test loan of 120000 over 12
        ' months falls inside it and gets 12.
        TestDb.Execute("INSERT INTO INT_tIntSlab (Irid, FrmMnths, ToMnths, FrmAmt, ToAmt, NetRoI) VALUES ('R1', '0', '60', '0', '500000', '12')")
    End Sub

    <Fact>
    Public Sub InitPageStampsTheSessionBranch()
        ' Each database test starts from TestDb.Fresh so the counts, ids and sequence values it
        ' checks come only from its own rows.
        TestDb.Fresh()
        ' The request names branch 009 as the session branch while the form's OprBrID is empty, so
        ' a 009 in the answer can only come from the session.
        Dim arrRet() As String = New OM_LoanMasterEntry().FnInitPage(TestDb.Request("N", "MAKER", Loan(""), strBr:="009"))
        Assert.Equal("-1", arrRet(0))
        Assert.Equal("009", TestDb.Field(arrRet(1), "OprBrID"))
    End Sub

    <Fact>
    Public Sub NewFetchProposesTheLoanIdAndTheRate()
        TestDb.Fresh()
        RateSlab()
        ' Loan type VL names VLNO as its sequence purpose; after loan "1" is saved, the new fetch
        ' must propose "2" and leave exactly one VLNO row in FRW_tSeq.
        TestDb.Execute("INSERT INTO HO_tLoanType (LonType, LonTypeDesc, SeqPurpose) VALUES ('VL', 'VEHICLE LOAN', 'VLNO')")
        Save("NC", "MAKER", Loan("1"))
        Dim arrRet() As String = Fetch("N", Loan(""))
        Assert.Equal("-1", arrRet(0))
        Assert.Equal("2", TestDb.Field(arrRet(1), "LonId"))
        ' The rate arrives as a NetRoI attribute on the ROI field, taken from the 12 in the slab.
        Assert.Contains("NetRoI=""12""", TestDb.Field(arrRet(1), "ROI"))
        Assert.Equal(1, TestDb.Query("SELECT * FROM FRW_tSeq WHERE Purpose = 'VLNO'").Rows.Count)
    End Sub

    <Fact>
    Public Sub NewFetchWithoutARateShowsZero()
        TestDb.Fresh()
        ' With no rate parameters at all the new fetch still succeeds and shows the rate as 0.00.
        Assert.Equal("0.00", TestDb.Field(Fetch("N", Loan(""))(1), "ROI"))
    End Sub

    <Fact>
    Public Sub SeqNoGenGivesTheFirstValueOfANewSequence()
        TestDb.Fresh()
        Dim objCon As New TTDataAccess.FRW.TTDataAccess.DAComCon()
        ' FnSeqNoGen works on the connection named by its first argument, so the test opens one
        ' under the name SEQ with the configured connection string first.
        objCon.FuncCreateConnection("SEQ", New WELNONOFRW.FRW.CBS_Config.CBS_Config().GetCnStr())
        Try
            ' On a fresh database the HOLOAN sequence has no row yet, and its first value must be
            ' "1".
            Assert.Equal("1", New OM_LoanMasterEntry().FnSeqNoGen("SEQ", "HOLOAN", ""))
        Finally
            ' Closing in Finally releases the named connection even when the assertion fails.
            objCon.FuncCloseConnection("SEQ")
        End Try
    End Sub

    <Fact>
    Public Sub SaveStoresTheLoanAndQueuesIt()
        TestDb.Fresh()
        Assert.Equal("P006", TestDb.MsgIds(Save("NC", "MAKER", Loan("L1"))(1)))
        Assert.Equal("Asha Pillai", CStr(Stored("L1").Rows(0)("Name")))
        Assert.Equal("N", CStr(Stored("L1").Rows(0)("Approve")))
        ' The queued entry is keyed by loan id and loan type joined with a bar, here L1|VL.
        Assert.Equal(1, TestDb.Query("SELECT * FROM FRW_tUnAuth WHERE SCRMNVAL = 'L1|VL'").Rows.Count)
    End Sub

    <Fact>
    Public Sub SaveKeepsANameWithAmpersandAndBracketsAsTyped()
        TestDb.Fresh()
        ' The name is sent XML-escaped; it must be stored as the plain text A & B <Ltd> and come
        ' back from the pending fetch unchanged, not escaped a second time.
        Assert.Equal("-1", Save("NC", "MAKER", Loan("L1", "A &amp; B &lt;Ltd&gt;"))(0))
        Assert.Equal("A & B <Ltd>", CStr(Stored("L1").Rows(0)("Name")))
        Dim strId As String = TestDb.Query("SELECT UNAUTHID FROM FRW_tUnAuth").Rows(0)(0).ToString()
        ' The only queued entry's UNAUTHID is written into HDU_PK_ID so the U fetch can find it.
        Dim arrRet() As String = Fetch("U", Loan("L1", "").Replace("<HDU_PK_ID></HDU_PK_ID>", "<HDU_PK_ID>" & strId & "</HDU_PK_ID>"))
        Assert.Equal("A & B <Ltd>", TestDb.Field(arrRet(1), "Name"))
    End Sub

    <Fact>
    Public Sub SaveOfATakenLoanIdIsAnsweredV064()
        TestDb.Fresh()
        Save("NC", "MAKER", Loan("L1"))
        ' A second save of L1 is refused with V064 and leaves the first row's name untouched.
        Assert.Equal("V064", TestDb.MsgIds(Save("NC", "MAKER", Loan("L1", "Other"))(1)))
        Assert.Equal("Asha Pillai", CStr(Stored("L1").Rows(0)("Name")))
    End Sub

    <Fact>
    Public Sub SaveOfATakenLoanIdAnswersStatus0()
        TestDb.Fresh()
        Save("NC", "MAKER", Loan("L1"))
        Assert.Equal("0", Save("NC", "MAKER", Loan("L1", "Other"))(0))
    End Sub

    <Fact>
    Public Sub ModifyFetchLoadsTheStoredLoan()
        TestDb.Fresh()
        Save("NC", "MAKER", Loan("L1"))
        ' The request carries a blank name and 0 months, so the name and the 12 months in the
        ' answer can only come from the stored row.
        Dim arrRet() As String = Fetch("M", Loan("L1", "", "0"))
        Assert.Equal("-1", arrRet(0))
        Assert.Equal("Asha Pillai", TestDb.Field(arrRet(1), "Name"))
        Assert.Equal("12", TestDb.Field(arrRet(1), "PrinRecPerdMnths"))
    End Sub

    <Fact>
    Public Sub ModifyFetchOfAnUnknownLoanIsRefusedV017()
        TestDb.Fresh()
        Dim arrRet() As String = Fetch("M", Loan("L9"))
        ' An unknown loan in modify mode answers status "1", while in view mode the same case
        ' answers "0" with P019.
        Assert.Equal("1", arrRet(0))
        Assert.Equal("V017", TestDb.MsgIds(arrRet(1)))
    End Sub

    <Fact>
    Public Sub ViewFetchLoadsTheStoredLoanAndRefusesAnUnknownOne()
        TestDb.Fresh()
        Save("NC", "MAKER", Loan("L1"))
        Assert.Equal("Kochi", TestDb.Field(Fetch("V", Loan("L1", ""))(1), "City"))
        Dim arrRet() As String = Fetch("V", Loan("L9"))
        Assert.Equal("0", arrRet(0))
        Assert.Equal("P019", TestDb.MsgIds(arrRet(1)))
    End Sub

    <Fact>
    Public Sub PendingFetchReturnsTheQueuedScreen()
        TestDb.Fresh()
        Save("NC", "MAKER", Loan("L1"))
        Dim strId As String = TestDb.Query("SELECT UNAUTHID FROM FRW_tUnAuth").Rows(0)(0).ToString()
        Dim arrRet() As String = Fetch("U", Loan("L1", "").Replace("<HDU_PK_ID></HDU_PK_ID>", "<HDU_PK_ID>" & strId & "</HDU_PK_ID>"))
        Assert.Equal("Asha Pillai", TestDb.Field(arrRet(1), "Name"))
    End Sub

    <Fact>
    Public Sub ModifyWritesTheNewValues()
        TestDb.Fresh()
        Save("NC", "MAKER", Loan("L1"))
        ' Modify answers P020 and overwrites the stored term, 12 becoming 24 months.
        Assert.Equal("P020", TestDb.MsgIds(Save("MC", "MAKER", Loan("L1", "Asha P. Nair", "24"))(1)))
        Assert.Equal("24", CStr(Stored("L1").Rows(0)("PrinRecPerdMnths")))
    End Sub

    <Fact>
    Public Sub ApproveByAnotherUserMarksTheLoanApproved()
        TestDb.Fresh()
        Save("NC", "MAKER", Loan("L1"))
        ' An approval by a user other than the maker answers a message beginning with P003 and
        ' sets Approve from N to Y.
        Assert.StartsWith("P003", TestDb.MsgIds(Save("A", "CHECKER", Loan("L1"))(1)))
        Assert.Equal("Y", CStr(Stored("L1").Rows(0)("Approve")))
    End Sub

    <Fact>
    Public Sub RefusedOrFailedApprovalAndRejectionAnswerStatus0()
        TestDb.Fresh()
        Save("NC", "MAKER", Loan("L1"))
        ' The maker approving their own loan is refused with status "0".
        Assert.Equal("0", Save("A", "MAKER", Loan("L1"))(0))
        ' With the loan row gone, a checker's approval fails with E001 and a rejection also
        ' answers status "0".
        TestDb.Execute("DELETE FROM HO_tLoanMstEnt")
        Dim arrRet() As String = Save("A", "CHECKER", Loan("L1"))
        Assert.Equal("0", arrRet(0))
        Assert.Equal("E001", TestDb.MsgIds(arrRet(1)))
        Assert.Equal("0", Save("R", "CHECKER", Loan("L1"))(0))
    End Sub

    <Fact>
    Public Sub RejectMarksTheLoanAndItsQueuedEntryRejected()
        TestDb.Fresh()
        Save("NC", "MAKER", Loan("L1"))
        ' Reject answers P020, the same id as a modify, and marks both the loan and its
        ' FRW_tUnAuth entry with R.
        Assert.Equal("P020", TestDb.MsgIds(Save("R", "CHECKER", Loan("L1"))(1)))
        Assert.Equal("R", CStr(Stored("L1").Rows(0)("Approve")))
        Assert.Equal("R", CStr(TestDb.Query("SELECT STATUS FROM FRW_tUnAuth").Rows(0)(0)))
    End Sub

    <Fact>
    Public Sub DeleteRemovesTheLoanAndRefusesAnUnknownOne()
        TestDb.Fresh()
        Save("NC", "MAKER", Loan("L1"))
        Assert.Equal("P002", TestDb.MsgIds(New OM_LoanMasterEntry().FnDeleteFrmDB(TestDb.Request("D", "MAKER", Loan("L1")))(1)))
        Assert.Equal(0, Stored("L1").Rows.Count)
        ' A second delete of the same loan finds nothing and answers E001.
        Assert.Equal("E001", TestDb.MsgIds(New OM_LoanMasterEntry().FnDeleteFrmDB(TestDb.Request("D", "MAKER", Loan("L1")))(1)))
    End Sub

    <Fact>
    Public Sub ChkDBNullGivesTrimmedTextAndZeroForEmptyNumbers()
        Dim objScr As New OM_LoanMasterEntry()
        ' DBNull gives 0 for a numeric type name and an empty string for String, while real text
        ' comes back with spaces and line breaks trimmed.
        Assert.Equal("0", CStr(objScr.FnChkDBNull(DBNull.Value, "int32")))
        Assert.Equal("", CStr(objScr.FnChkDBNull(DBNull.Value, "String")))
        Assert.Equal("12", CStr(objScr.FnChkDBNull(" 12" & vbCrLf, "String")))
    End Sub

    <Fact>
    Public Sub ListItemGivesTheLoanTypes()
        TestDb.Fresh()
        ' FnRtnListItem looks the purpose up in GEN_tListItem and runs the SQL stored there, so
        ' the loan type list has to be registered before it can be read.
        TestDb.Execute("INSERT INTO GEN_tListItem (Purpose, ListSQL) VALUES ('LoanType', 'SELECT LonType, LonTypeDesc FROM HO_tLoanType')")
        TestDb.Execute("INSERT INTO HO_tLoanType (LonType, LonTypeDesc) VALUES ('VL', 'VEHICLE LOAN')")
        Assert.Equal("VEHICLE LOAN", TestDb.Field(New OM_LoanMasterEntry().FnRtnListItem("LoanType", TestDb.Request("N", "MAKER", Loan(""))), "LonTypeDesc"))
    End Sub

    <Fact>
    Public Sub ChargeListGivesTheChargesOfTheProduct()
        TestDb.Fresh()
        ' Two charges exist, one for product SH and one for Manual; with SH in the request's share
        ' account table the list's ChargeID reads C1.
        TestDb.Execute("INSERT INTO GEN_tPrdCharge (PrdID, ChargeID, ChargeDesc) VALUES ('SH', 'C1', 'Processing'), ('Manual', 'C9', 'Manual charge')")
        Dim strList As String = New OM_LoanMasterEntry().FnRtnListItem("LCharge", TestDb.Request("N", "MAKER", Loan("") & "<CUS_tShrAcctMst><PrdID>SH</PrdID></CUS_tShrAcctMst>"))
        Assert.Equal("C1", TestDb.Field(strList, "ChargeID"))
    End Sub

    ''' <summary>
    ''' Raises a ServerClick on the given control; by default the interest rate button.
    ''' </summary>
    Private Shared Function UIEvent(ByVal strTables As String, Optional ByVal strCtrl As String = "BTNInterestRate") As String()
        Return New OM_LoanMasterEntry().FnCallFrmUIEvent(TestDb.Request("N", "MAKER", strTables), strCtrl, "ServerClick")
    End Function

    <Fact>
    Public Sub InterestRateButtonWorksOutInstalmentsAndDates()
        TestDb.Fresh()
        RateSlab()
        Dim strReply As String = UIEvent(Loan("L1"))(1)
        ' 10661.85 is the level monthly instalment at 1% a month: 120000 × 0.01 × 1.01^12 /
        ' (1.01^12 − 1) = 1200 × 8.8849 ≈ 10661.85.
        Assert.Equal("10661.85", TestDb.Field(strReply, "PrinInstAmt"))
        ' 1200.00 is one month's interest on the full loan, 120000 × 12% / 12.
        Assert.Equal("1200.00", TestDb.Field(strReply, "IntInstAmt"))
        ' The expiry is the loan date 2026-12-01 plus the 12 months; principal recovery starts one
        ' month after the loan date because the moratorium is 0.
        Assert.Equal("2027-12-01", TestDb.Field(strReply, "LonExpyDte"))
        Assert.Equal("2027-01-01", TestDb.Field(strReply, "PrinRecStrtDte"))
        ' The answer also names the UL_ROI.aspx page in evOMSplValue.
        Assert.Contains("UL_ROI.aspx", TestDb.Field(strReply, "evOMSplValue"))
    End Sub

    <Fact>
    Public Sub AccountEventFillsTheSanctionDetailsOrAnswersV189()
        TestDb.Fresh()
        ' The LSO row for account SB100 carries 90000, so the event must replace the request's
        ' 120000 and fill the name from this row.
        TestDb.Execute("INSERT INTO HO_tLSOMst (LSONo, AcctNo, LSODate, Name, BranchName, City, LoanAmount) VALUES ('LSO1', 'SB100', '2026-11-30', 'Asha', 'Main', 'Kochi', '90000')")
        Dim strReply As String = UIEvent(Loan("L1", "", "0"), "TXTLonAcctNo")(1)
        Assert.Equal("90000", TestDb.Field(strReply, "LonAmt"))
        Assert.Equal("Asha", TestDb.Field(strReply, "Name"))
        ' Account SB999 has no LSO row and is answered with V189.
        Assert.Equal("V189", TestDb.MsgIds(UIEvent(Loan("L1", "", "0", "SB999"), "TXTLonAcctNo")(1)))
    End Sub

    <Fact>
    Public Sub PeriodEventWorksOutTheStartDates()
        TestDb.Fresh()
        ' With a 3-month moratorium, interest recovery starts one month after 2026-12-01 and
        ' principal recovery three months after that, on 2027-04-01.
        Dim strReply As String = UIEvent(Loan("L1").Replace("<MoratPrdMnth>0</MoratPrdMnth>", "<MoratPrdMnth>3</MoratPrdMnth>"), "TXTPrinRecPerdMnths")(1)
        Assert.Equal("2027-04-01", TestDb.Field(strReply, "PrinRecStrtDte"))
        Assert.Equal("2027-01-01", TestDb.Field(strReply, "IntRecStrtDte"))
    End Sub

    Private Shared Function TaskSet() As DataSet
        Dim ds As New DataSet
        ' ReadXml infers the tables from the request: the loan, a customer in branch 001, a
        ' repatriable share account of product SH, and a TBLOMTASK with one empty row whose only
        ' column is CTLID.
        ds.ReadXml(New IO.StringReader(TestDb.Request("N", "MAKER", Loan("L1") &
            "<CUS_tCusMst><BrID>001</BrID></CUS_tCusMst><CUS_tShrAcctMst><PrdID>SH</PrdID><AcctID>1</AcctID><WhetherRepatriate>Yes</WhetherRepatriate></CUS_tShrAcctMst><TBLOMTASK><CTLID/></TBLOMTASK>")))
        Return ds
    End Function

    <Fact>
    Public Sub TaskLocksConstitutionAndProductWhenAmending()
        Dim ds As DataSet = TaskSet()
        ' A non-member layout followed by the AM task with O must leave TXTConstCode read-only and
        ' hide the CBOEducation row.
        Call New OM_LoanMasterEntry().FntaskMember(ds, "NonMem")
        Call New OM_LoanMasterEntry().Fntask(ds, "AM", "O")
        Assert.Equal("y", CStr(ds.Tables("TBLOMTASK").Select("CTLID = 'TXTConstCode'")(0)("READONLY")))
        Assert.Equal("y", CStr(ds.Tables("TBLOMTASK").Select("CTLID = 'CBOEducation'")(0)("ROWHIDE")))
    End Sub

    <Fact>
    Public Sub TaskMemberShowsRepatriationFieldsForRepatriableMembers()
        Dim ds As DataSet = TaskSet()
        ' A member with WhetherRepatriate Yes gets TXTPlaceOfLanding shown but not editable.
        Call New OM_LoanMasterEntry().FntaskMember(ds, "Mem", "H")
        Dim dr As DataRow = ds.Tables("TBLOMTASK").Select("CTLID = 'TXTPlaceOfLanding'")(0)
        Assert.Equal("y", CStr(dr("VISIBLE")))
        Assert.Equal("n", CStr(dr("ENABLE")))
    End Sub

    <Fact>
    Public Sub TaskGroupOverwritesTheLastRowUnlessANewOneIsAsked()
        Dim ds As DataSet = TaskSet()
        Call New OM_LoanMasterEntry().FntaskMember(ds, "")
        Call New OM_LoanMasterEntry().FnTaskGroup(ds, "TXTA", "y"c, IsNewDataRow:=True)
        Call New OM_LoanMasterEntry().FnTaskGroup(ds, "TXTB")
        ' Two rows remain and the second holds TXTB with an empty ENABLE, so the call without
        ' IsNewDataRow rewrote the row added for TXTA, its y included.
        Assert.Equal(2, ds.Tables("TBLOMTASK").Rows.Count)
        Assert.Equal("TXTB", CStr(ds.Tables("TBLOMTASK").Rows(1)("CTLID")))
        Assert.Equal("", CStr(ds.Tables("TBLOMTASK").Rows(1)("ENABLE")))
    End Sub

    <Fact>
    Public Sub ChildApprovalPassesOnTheCallersMessages()
        Dim arrLcl() As String = {"0", "<MESSAGE/>"}
        ' FnChkChildApproval answers Nothing and leaves the caller's status "0" in arrLcl
        ' untouched.
        Assert.Null(New OM_LoanMasterEntry().FnChkChildApproval("X", TaskSet(), arrLcl))
        Assert.Equal("0", arrLcl(0))
    End Sub

End Class
