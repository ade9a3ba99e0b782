Imports WELNONO.OM_INTACCTS

''' <summary>The arbitration screen's cases; OM_SarfaesiTests runs the same cases on the SARFAESI screen.</summary>
Public Class OM_ArbitrationTests

    ''' <summary>
    ''' Overriding this together with the four properties below runs every case on another screen
    ''' with its own table and field names.
    ''' </summary>
    Protected Overridable Function NewScreen() As Object
        Return New OM_Arbitration()
    End Function

    ''' <summary>
    ''' This table holds the cases; the tests query it for the stored values and for the Approve
    ''' flag.
    ''' </summary>
    Protected Overridable ReadOnly Property CaseTable As String = "FAM_tArbitation"
    Protected Overridable ReadOnly Property DateField As String = "HearingDt"
    Protected Overridable ReadOnly Property AmountField As String = "ABJAmount"
    ''' <summary>
    ''' This is the Purpose of the FRW_tSeq row that numbers cases. FnSeqNoGen and the rollback case
    ''' use it.
    ''' </summary>
    Protected Overridable ReadOnly Property SeqPurpose As String = "ARB"

    ''' <summary>
    ''' This space-separated list becomes the children of TBLCONTROL, in this order. A field not set
    ''' through strValues is sent as an empty element.
    ''' </summary>
    Protected Overridable ReadOnly Property Fields As String = "OPNo BrID PrdID AcctID OprBrID BoMno sdwo BroName PayOffice Designation Address LSONo Branch Date ROI PrdName PayAmt DemandNotice AckDetails RegNotice " &
        "AckDetails2 Foreclor AckDetails3 ForeclosExp DoPermission FilingDt StateMentDt OthAmt HearingDt ABJNo ABJDate ABJDetl ABJOrderDt ABJAmount MPNo MPDt MPDetl OrderDt AwardDt AwrdAmount " &
        "RatInterest EPDate EPAmount Asondate EPROI Writtenoff DOWritten WrittenAmt DoD2Notice DOD6Notice DOD7Notice DOD8Notice DOD9Notice D9details DOD10Notice PublicationDate Publicparticular " &
        "SaleDate SaleConfirm HighBid SaleCertificateDt Legalcases ClosureLoan Withdrawal PendingSarfaesi Status NetRate Quantity Stt TotalValue BoBusAdd BoResAdd GrdCoBorrower_GrdXml " &
        "Mortgagor_GrdXml gurantor_GrdXml GrdDisburseDetl_GrdXml GrdDocument_GrdXml GrdMortDetl_GrdXml GrdPropertyDetl_GrdXml"

    ''' <summary>The screen's tables for case strOPNo of account 001/HL/9; strValues "Field=value;..." fills fields.</summary>
    Private Function Screen(ByVal strOPNo As String, Optional ByVal strValues As String = "", Optional ByVal strKey As String = "0") As String
        ' The defaults come first and strValues later, and g.Last keeps the later value, so
        ' "BrID=002" would replace 001. Split with a limit of 2 keeps any '=' inside a value, such
        ' as the grid XML's attribute. Empty parts from a trailing ';' are dropped.
        Dim dicVal As Dictionary(Of String, String) = ("OPNo=" & strOPNo & ";BrID=001;PrdID=HL;AcctID=9;" & strValues).Split(";"c).Where(Function(x) x <> "").
            Select(Function(x) x.Split("="c, 2)).GroupBy(Function(x) x(0)).ToDictionary(Function(g) g.Key, Function(g) g.Last()(1))
        ' XElement escapes the values, so grid XML passed as a field arrives as text inside its
        ' element.
        Dim xCtl As New XElement("TBLCONTROL", Fields.Split(" "c).Select(Function(f) New XElement(f, If(dicVal.ContainsKey(f), dicVal(f), ""))))
        ' HDU_PK_ID defaults to "0"; queue tests pass the UNAUTHID here instead.
        Return xCtl.ToString() & "<TBLCONTROLDEF><HDU_PK_ID>" & strKey & "</HDU_PK_ID></TBLCONTROLDEF><CUS_tShrAcctMst><PrdID>HL</PrdID><AcctID>9</AcctID></CUS_tShrAcctMst>"
    End Function

    Private Function Save(ByVal strOPNo As String, Optional ByVal strUser As String = "maker") As String()
        Dim strGrid As String = "<NewDataSet><ITEMDET CoBorrowerName=""Sita"" /></NewDataSet>"
        ' The date and amount go under DateField and AmountField, so the same save fills the
        ' matching columns of each screen. The flag is passed as the string "False".
        Return NewScreen().FnSetToDB(TestDb.Request("NC", strUser, Screen(strOPNo, "BroName=Ravi;" & DateField & "=2026-11-02;" & AmountField & "=7000;GrdCoBorrower_GrdXml=" & strGrid)), "False")
    End Function

    <Fact>
    Public Sub InitPage_SetsOperatingBranch()
        TestDb.Fresh()
        ' The branch passed as strBr comes back as OprBrID.
        Dim arrRet() As String = NewScreen().FnInitPage(TestDb.Request("N", "u1", Screen(""), strBr:="007"))
        Assert.Equal("-1", arrRet(0))
        Assert.Equal("007", TestDb.Field(arrRet(1), "OprBrID"))
    End Sub

    <Fact>
    Public Sub New_StartsCaseFromLoanAccount()
        TestDb.Fresh()
        ' The loan row, its co-borrower and the business address keyed '001|HL|9' are the sources
        ' a new case copies from.
        TestDb.Execute("INSERT INTO FAM_tLoanAppl (BrID, PrdID, AcctID, LsoNo, Branch, Date, ROI, PrdName, PayAmt, CusID, Snwo, MemberName, ForeclosExp) " &
                       "VALUES ('001', 'HL', '9', 'LSO/7', 'Main', '2024-01-05', '9.5', 'Housing loan', '120000', 'C42', 'S/o Rama', 'Ravi', '3000')")
        TestDb.Execute("INSERT INTO FAM_tLoanAppl_Coborrowers (BrID, PrdID, AcctID, CoBorrowerName, Relation) VALUES ('001', 'HL', '9', 'Sita', 'Wife')")
        TestDb.Execute("INSERT INTO GEN_tAddress (Purpose, ID, AddrXML) VALUES ('BoBusAdd', '001|HL|9', '<NewDataSet><ITEMDET Street=""MG Road"" /></NewDataSet>')")
        Dim arrRet() As String = NewScreen().FnFetchFrmDB(TestDb.Request("N", "u1", Screen("")))
        Assert.Equal("-1", arrRet(0))
        ' OPNo "1" is the first number the sequence hands out on a fresh database.
        Assert.Equal("1", TestDb.Field(arrRet(1), "OPNo"))
        Assert.Equal("LSO/7", TestDb.Field(arrRet(1), "LSONo"))
        Assert.Equal("Ravi", TestDb.Field(arrRet(1), "BroName"))
        Assert.Contains("Sita", TestDb.Field(arrRet(1), "GrdCoBorrower_GrdXml"))
        Assert.Contains("MG Road", TestDb.Field(arrRet(1), "BoBusAdd"))
    End Sub

    <Fact>
    Public Sub Save_StoresCaseAndQueuesIt()
        TestDb.Fresh()
        Dim arrRet() As String = Save("1")
        Assert.Equal("-1", arrRet(0))
        Assert.Equal("P006", TestDb.MsgIds(arrRet(1)))
        Dim dt As DataTable = TestDb.Query("SELECT BroName, Approve FROM " & CaseTable & " WHERE OPNo = '1'")
        Assert.Equal("Ravi", CStr(dt.Rows(0)("BroName")))
        ' A saved case starts with Approve 'N', and its queue row is keyed by the case number
        ' alone.
        Assert.Equal("N", CStr(dt.Rows(0)("Approve")))
        Assert.Equal(1, TestDb.Query("SELECT * FROM FRW_tUnAuth WHERE MNUID = 'M1' AND SCRMNVAL = '1'").Rows.Count)
    End Sub

    <Fact>
    Public Sub Save_TakenNumber_RollsBackWithE001()
        TestDb.Fresh()
        Save("1")
        ' Emptying the queue means the count below only sees rows the failing second save might
        ' leave.
        TestDb.Execute("DELETE FROM FRW_tUnAuth")
        Dim arrRet() As String = Save("1", "other")
        Assert.Equal("0", arrRet(0))
        ' Saving case number 1 a second time answers E001, and the queue stays empty, so the
        ' failed attempt left no queue row.
        Assert.Equal("E001", TestDb.MsgIds(arrRet(1)))
        Assert.Equal(0, TestDb.Query("SELECT * FROM FRW_tUnAuth").Rows.Count)
    End Sub

    <Fact>
    Public Sub Save_ThrowingAfterASaveOnTheSameScreen_RollsBack()
        TestDb.Fresh()
        Dim objScreen As Object = NewScreen()
        Dim arrRet() As String = objScreen.FnSetToDB(TestDb.Request("NC", "maker", Screen("1")), "False")
        Assert.Equal("-1", arrRet(0))
        ' This forces the sequence for SeqPurpose to 1 after case 1 was stored. The next save on
        ' the same object throws instead of answering, and case 2 is not kept.
        TestDb.Execute("UPDATE FRW_tSeq SET MaxVal = 1 WHERE Purpose = @Purpose", "@Purpose", SeqPurpose)
        Assert.ThrowsAny(Of Exception)(Function() objScreen.FnSetToDB(TestDb.Request("NC", "maker", Screen("2")), "False"))
        Assert.Equal(0, TestDb.Query("SELECT * FROM " & CaseTable & " WHERE OPNo = '2'").Rows.Count)
    End Sub

    <Fact>
    Public Sub Modify_ReadsCaseUnderScreenNames()
        TestDb.Fresh()
        Save("1")
        ' The fetch returns the stored values under the screen's field names, including the grid.
        Dim arrRet() As String = NewScreen().FnFetchFrmDB(TestDb.Request("M", "u1", Screen("1")))
        Assert.Equal("-1", arrRet(0))
        Assert.Equal("Ravi", TestDb.Field(arrRet(1), "BroName"))
        Assert.Equal("2026-11-02", TestDb.Field(arrRet(1), DateField))
        Assert.Equal("7000", TestDb.Field(arrRet(1), AmountField))
        Assert.Contains("Sita", TestDb.Field(arrRet(1), "GrdCoBorrower_GrdXml"))
    End Sub

    <Fact>
    Public Sub ModifyConfirm_UpdatesCaseAndRequeues()
        TestDb.Fresh()
        Save("1")
        ' The "MC" save overwrites the stored name and leaves exactly one queue row for case 1.
        Dim arrRet() As String = NewScreen().FnSetToDB(TestDb.Request("MC", "u1", Screen("1", "BroName=Ravi Kumar")), "False")
        Assert.Equal("-1", arrRet(0))
        Assert.Equal("P001", TestDb.MsgIds(arrRet(1)))
        Assert.Equal("Ravi Kumar", CStr(TestDb.Query("SELECT BroName FROM " & CaseTable).Rows(0)(0)))
        Assert.Equal(1, TestDb.Query("SELECT * FROM FRW_tUnAuth WHERE SCRMNVAL = '1'").Rows.Count)
    End Sub

    <Fact>
    Public Sub ModifyConfirm_Unknown_AnswersE001()
        TestDb.Fresh()
        ' Case 9 was never saved, so modifying it answers E001.
        Dim arrRet() As String = NewScreen().FnSetToDB(TestDb.Request("MC", "u1", Screen("9")), "False")
        Assert.Equal("0", arrRet(0))
        Assert.Equal("E001", TestDb.MsgIds(arrRet(1)))
    End Sub

    <Fact>
    Public Sub QueueView_ReadsQueuedScreen()
        TestDb.Fresh()
        Save("1")
        Dim strID As String = TestDb.Query("SELECT UNAUTHID FROM FRW_tUnAuth").Rows(0)(0).ToString()
        ' The queue id travels in HDU_PK_ID; the "U" fetch reports the record status "U".
        Dim arrRet() As String = NewScreen().FnFetchFrmDB(TestDb.Request("U", "checker", Screen("1", strKey:=strID)))
        Assert.Equal("-1", arrRet(0))
        Assert.Equal("Ravi", TestDb.Field(arrRet(1), "BroName"))
        Assert.Equal("U", TestDb.Field(arrRet(1), "evRecStatus"))
    End Sub

    <Fact>
    Public Sub Approve_ApprovesCaseAndClearsQueue()
        TestDb.Fresh()
        Save("1")
        Dim arrRet() As String = NewScreen().FnSetToDB(TestDb.Request("A", "checker", Screen("1")), "False")
        Assert.Equal("-1", arrRet(0))
        Assert.Equal("P003", TestDb.MsgIds(arrRet(1)))
        ' Approval sets Approve to 'Y' and removes the queue row.
        Assert.Equal("Y", CStr(TestDb.Query("SELECT Approve FROM " & CaseTable).Rows(0)(0)))
        Assert.Equal(0, TestDb.Query("SELECT * FROM FRW_tUnAuth").Rows.Count)
    End Sub

    <Fact>
    Public Sub Approve_ByMaker_ChangesNothing()
        TestDb.Fresh()
        Save("1")
        ' The maker cannot approve their own case: P014 is answered, Approve stays 'N' and the
        ' queue row stays 'U'.
        Dim arrRet() As String = NewScreen().FnSetToDB(TestDb.Request("A", "maker", Screen("1")), "False")
        Assert.Equal("P014", TestDb.MsgIds(arrRet(1)))
        Assert.Equal("N", CStr(TestDb.Query("SELECT Approve FROM " & CaseTable).Rows(0)(0)))
        Assert.Equal("U", CStr(TestDb.Query("SELECT STATUS FROM FRW_tUnAuth").Rows(0)(0)))
    End Sub

    <Fact>
    Public Sub Approve_FailingAfterAnApprovalOnTheSameScreen_Answers0AndKeepsQueue()
        Dim objScreen As Object = ScreenAfterAnApproval()
        ' Case 1 is rejected and then resubmitted by its maker through fresh objects, so only the
        ' older object has approved anything.
        NewScreen().FnSetToDB(TestDb.Request("R", "checker", Screen("1")), "False")
        NewScreen().FnSetToDB(TestDb.Request("MC", "maker", Screen("1", "BroName=Ravi Kumar")), "False")
        Dim arrRet() As String = objScreen.FnSetToDB(TestDb.Request("A", "checker", Screen("1")), "False")
        Assert.Equal("0", arrRet(0))
        ' The answer may carry other ids before E014, so only its end is checked; the queue row
        ' for case 1 stays 'U'.
        Assert.EndsWith("E014", TestDb.MsgIds(arrRet(1)))
        Assert.Equal("U", CStr(TestDb.Query("SELECT STATUS FROM FRW_tUnAuth WHERE SCRMNVAL = '1'").Rows(0)(0)))
    End Sub

    <Fact>
    Public Sub Approve_ByMakerAfterAnApprovalOnTheSameScreen_Answers0()
        ' Only "0" is checked here; compare Approve_ByMaker_ChangesNothing, where a fresh object
        ' answers P014.
        Dim arrRet() As String = ScreenAfterAnApproval().FnSetToDB(TestDb.Request("A", "maker", Screen("1")), "False")
        Assert.Equal("0", arrRet(0))
    End Sub

    ''' <summary>A screen object that has just approved case 2, with case 1 still pending.</summary>
    Private Function ScreenAfterAnApproval() As Object
        TestDb.Fresh()
        Save("1")
        Save("2")
        Dim objScreen As Object = NewScreen()
        Dim arrRet() As String = objScreen.FnSetToDB(TestDb.Request("A", "checker", Screen("2")), "False")
        Assert.Equal("-1", arrRet(0))
        Return objScreen
    End Function

    <Fact>
    Public Sub Reject_RejectsCaseAndClearsQueue()
        TestDb.Fresh()
        Save("1")
        ' Rejection sets Approve to 'R' and, like approval, removes the queue row.
        Dim arrRet() As String = NewScreen().FnSetToDB(TestDb.Request("R", "checker", Screen("1")), "False")
        Assert.Equal("-1", arrRet(0))
        Assert.Equal("P004", TestDb.MsgIds(arrRet(1)))
        Assert.Equal("R", CStr(TestDb.Query("SELECT Approve FROM " & CaseTable).Rows(0)(0)))
        Assert.Equal(0, TestDb.Query("SELECT * FROM FRW_tUnAuth").Rows.Count)
    End Sub

    <Fact>
    Public Sub Delete_RemovesCaseAndQueue()
        TestDb.Fresh()
        Save("1")
        ' Deletion removes the case and its queue row in the same call.
        Dim arrRet() As String = NewScreen().FnDeleteFrmDB(TestDb.Request("D", "u1", Screen("1")))
        Assert.Equal("-1", arrRet(0))
        Assert.Equal("P002", TestDb.MsgIds(arrRet(1)))
        Assert.Equal(0, TestDb.Query("SELECT * FROM " & CaseTable).Rows.Count)
        Assert.Equal(0, TestDb.Query("SELECT * FROM FRW_tUnAuth").Rows.Count)
    End Sub

    <Fact>
    Public Sub Delete_Unknown_AnswersE001()
        TestDb.Fresh()
        ' Case 9 was never saved, so deleting it answers E001.
        Dim arrRet() As String = NewScreen().FnDeleteFrmDB(TestDb.Request("D", "u1", Screen("9")))
        Assert.Equal("0", arrRet(0))
        Assert.Equal("E001", TestDb.MsgIds(arrRet(1)))
    End Sub

    <Fact>
    Public Sub UIEvent_ComputesTotalValue()
        TestDb.Fresh()
        ' NetRate 10 times Quantity 3, plus Stt 2, gives a TotalValue of 32.
        Dim arrRet() As String = CType(NewScreen().FnCallFrmUIEvent(TestDb.Request("N", "u1", Screen("", "NetRate=10;Quantity=3;Stt=2")), "TXTQuantity", "onblur"), String())
        Assert.Equal("-1", arrRet(0))
        Assert.Equal(32.0, CDbl(TestDb.Field(arrRet(1), "TotalValue")))
    End Sub

    <Fact>
    Public Sub ListItem_ChargesOfProduct()
        TestDb.Fresh()
        ' The 'Manual' charge belongs to another product, so only C1 is listed for HL.
        TestDb.Execute("INSERT INTO GEN_tPrdCharge (PrdID, ChargeID, ChargeDesc) VALUES ('HL', 'C1', 'Processing'), ('Manual', 'C9', 'Manual charge')")
        Dim strList As String = NewScreen().FnRtnListItem("LCharge", TestDb.Request("N", "u1", Screen("")))
        Assert.Equal({"C1"}, XElement.Parse(strList).Descendants("ChargeID").Select(Function(x) x.Value).ToArray())
    End Sub

    <Fact>
    Public Sub ChkChildApproval_ReportsPendingCase()
        TestDb.Fresh()
        Save("1")
        Dim ds As New DataSet
        ' The test wraps the screen's tables in DETAIL so ReadXml loads them as separate tables.
        ds.ReadXml(New IO.StringReader("<DETAIL>" & Screen("") & "</DETAIL>"))
        Dim arrLcl() As String = {"-1", ""}
        Try
            ' The call runs on the named connection CHILDCHK; the Finally block closes it even if
            ' the call throws.
            Call NewScreen().FnChkChildApproval("CHILDCHK", ds, arrLcl)
        Finally
            Call New TTDataAccess.FRW.TTDataAccess.DAComCon().FuncCloseConnection("CHILDCHK")
        End Try
        ' arrLcl starts as "-1"; the pending case 1 turns it to "0" with V017. The message is
        ' wrapped in an element so MsgIds can read it.
        Assert.Equal("0", arrLcl(0))
        Assert.Equal("V017", TestDb.MsgIds("<M>" & arrLcl(1) & "</M>"))
    End Sub

    <Fact>
    Public Sub TaskGroup_AddsLayoutRow()
        Dim ds As New DataSet
        ds.ReadXml(New IO.StringReader("<DETAIL><TBLOMTASK><CTLID>x</CTLID><ENABLE/><VISIBLE/><READONLY/><ROWHIDE/><CLEARCTL/><FOCUSTOCTRL/></TBLOMTASK></DETAIL>"))
        ' The new row is added after the existing 'x' row and takes the control id and a CLEARCTL
        ' of "y" from the flags passed.
        Call NewScreen().FnTaskGroup(ds, "TXTABJNo", "y"c, "y"c, "n"c, "n"c, "y"c, , True)
        Dim dr As DataRow = ds.Tables("TBLOMTASK").Rows(1)
        Assert.Equal("TXTABJNo", CStr(dr("CTLID")))
        Assert.Equal("y", CStr(dr("CLEARCTL")))
    End Sub

    <Fact>
    Public Sub Task_IndividualLayout()
        Dim ds As New DataSet
        ds.ReadXml(New IO.StringReader("<DETAIL><TBLOMTASK><CTLID>x</CTLID><ENABLE/><VISIBLE/><READONLY/><ROWHIDE/><CLEARCTL/><FOCUSTOCTRL/></TBLOMTASK>" &
                                       "<CUS_tShrAcctMst><WhetherRepatriate>No</WhetherRepatriate></CUS_tShrAcctMst></DETAIL>"))
        Call NewScreen().FntaskMember(ds, "Mem")
        Call NewScreen().Fntask(ds, "", "O")
        Dim dr As DataRow = ds.Tables("TBLOMTASK").Select("CTLID = 'CBOEducation'")(0)
        Assert.Equal("y", CStr(dr("ROWHIDE")))
        ' After FntaskMember and Fntask, TXTAltID appears in exactly one row, and CBOEducation's
        ' row is hidden.
        Assert.Equal(1, ds.Tables("TBLOMTASK").Select("CTLID = 'TXTAltID'").Length)
    End Sub

    <Fact>
    Public Sub SeqNoGen_StartsSequence()
        TestDb.Fresh()
        ' On a fresh database, the first number for the purpose is "1".
        Assert.Equal("1", CStr(NewScreen().FnSeqNoGen("u1", SeqPurpose, "")))
    End Sub

End Class
