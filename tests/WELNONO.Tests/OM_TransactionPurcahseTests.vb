Imports Screen = WELNONO.OM_INT.OM_TransactionPurcahse

''' <summary>
''' Tests of the purchase invoice screen, each against a fresh database: save, modify, fetch,
''' approve, reject, delete, list and sequence. It also covers the task-row and child-approval
''' helpers, which work on an in-memory DataSet alone. Status "-1" means success and "0" means
''' refusal throughout.
''' </summary>
Public Class OM_TransactionPurcahseTests

    ''' <summary>
    ''' Request tables for one invoice: a line of item R1 from supplier S1, a header with discount
    ''' 10 and an empty item grid and branch, and strPK in HDU_PK_ID for pending fetches.
    ''' Invoice("I1") means quantity 40 and amount 400.
    ''' </summary>
    Private Shared Function Invoice(ByVal strInv As String, Optional ByVal strQty As String = "40", Optional ByVal strAmt As String = "400", Optional ByVal strPK As String = "") As String
        Return "<INT_tTransactionPurcahse><InvoiceNo>" & strInv & "</InvoiceNo><RCBNO>R1</RCBNO><Suppliercd>S1</Suppliercd><Quantity>" & strQty & "</Quantity></INT_tTransactionPurcahse>" &
            "<TBLCONTROL><InvoiceNo>" & strInv & "</InvoiceNo><InvoiceDate>2026-12-01</InvoiceDate><RCBNO>R1</RCBNO><Suppliercd>S1</Suppliercd><Delivery>Road</Delivery>" &
            "<PurchaseDT>2026-12-02</PurchaseDT><InvoiceAMT>" & strAmt & "</InvoiceAMT><PaymentDET>Cheque</PaymentDET><DisValue>10</DisValue><TxnGridDet_GrdXml /><OprBrID /></TBLCONTROL>" &
            "<TBLCONTROLDEF><HDU_PK_ID>" & strPK & "</HDU_PK_ID></TBLCONTROLDEF>"
    End Function

    Private Shared Function Save(ByVal strTag As String, ByVal strUser As String, ByVal strTables As String) As String()
        ' INSERT OR IGNORE seeds item R1 with a maximum stock of 100, and supplier S1, on every
        ' save without failing on a row an earlier save in the same test already wrote.
        TestDb.Execute("INSERT OR IGNORE INTO INT_tStationeryMst (Product, RCB, ItemName, MaximumStock) VALUES ('P1', 'R1', 'Pen', '100')")
        TestDb.Execute("INSERT OR IGNORE INTO INT_tSupplierMst (SupplierCode, SupplierName) VALUES ('S1', 'Acme')")
        Return New Screen().FnSetToDB(TestDb.Request(strTag, strUser, strTables), "")
    End Function

    Private Shared Function Fetch(ByVal strTag As String, ByVal strTables As String) As String()
        Return New Screen().FnFetchFrmDB(TestDb.Request(strTag, "U1", strTables))
    End Function

    ''' <summary>
    ''' The header's approval flag: N after a save, Y after approval, R after rejection.
    ''' </summary>
    Private Shared Function Approve(ByVal strInv As String) As String
        Return CStr(TestDb.Query("SELECT Approve FROM INT_tPurchaseHdr WHERE InvoiceNo = @I", "@I", strInv).Rows(0)(0))
    End Function

    <Fact>
    Public Sub InitPageStampsTheOperatingBranch()
        TestDb.Fresh()
        ' Branch 004 differs from the request's default 001, and Invoice leaves OprBrID empty, so
        ' the value read back must come from the session.
        Dim arrRet() As String = New Screen().FnInitPage(TestDb.Request("", "U1", Invoice("I1"), strBr:="004"))
        Assert.Equal("-1", arrRet(0))
        Assert.Equal("004", TestDb.Field(arrRet(1), "TBLCONTROL/OprBrID"))
    End Sub

    <Fact>
    Public Sub NewInvoiceIsSavedWithItsItemsAndQueued()
        TestDb.Fresh()
        Dim arrRet() As String = Save("NC", "U1", Invoice("I1"))
        Assert.Equal("-1", arrRet(0))
        Assert.Equal("P006", TestDb.MsgIds(arrRet(1)))
        ' DisValue from the request lands in DiscountAmt.
        Assert.Equal("400|10|N", String.Join("|", TestDb.Query("SELECT InvoiceAMT, DiscountAmt, Approve FROM INT_tPurchaseHdr WHERE InvoiceNo = 'I1'").Rows(0).ItemArray))
        Assert.Equal("R1|40", String.Join("|", TestDb.Query("SELECT RCBNO, Quantity FROM INT_tTransactionPurcahse WHERE InvoiceNo = 'I1'").Rows(0).ItemArray))
        ' The invoice is queued for approval as one FRW_tUnAuth row keyed by the invoice number,
        ' with status U.
        Assert.Equal(1, TestDb.Query("SELECT * FROM FRW_tUnAuth WHERE SCRMNVAL = 'I1' AND STATUS = 'U'").Rows.Count)
    End Sub

    <Fact>
    Public Sub NewInvoiceWithTheNumberOfAnApprovedOneIsRefusedAndNotQueued()
        TestDb.Fresh()
        Save("NC", "U1", Invoice("I1", "10"))
        Save("A", "U2", Invoice("I1"))
        ' I1 was approved by a second user first, so this new I1 meets an existing approved
        ' invoice.
        Dim arrRet() As String = Save("NC", "U1", Invoice("I1", "20"))
        Assert.Equal("0", arrRet(0))
        Assert.Equal("E001", TestDb.MsgIds(arrRet(1)))
        ' No U rows are left: the approval emptied the queue and the refused save queued nothing.
        Assert.Equal(0, TestDb.Query("SELECT * FROM FRW_tUnAuth WHERE STATUS = 'U'").Rows.Count)
    End Sub

    <Fact>
    Public Sub PurchasePastTheMaximumStockIsRefused()
        TestDb.Fresh()
        Save("NC", "U1", Invoice("I1", "70"))
        ' Worked case: I1 already holds 70 of R1's maximum of 100, and 70 + 31 = 101 exceeds it.
        ' I2 is therefore refused, with the message text itself as its MSGID, and no header is
        ' written.
        Dim arrRet() As String = Save("NC", "U1", Invoice("I2", "31"))
        Assert.Equal("0", arrRet(0))
        Assert.Equal("Maximum Stock Level Exceeds RCBNO:R1", TestDb.MsgIds(arrRet(1)))
        Assert.Equal(0, TestDb.Query("SELECT * FROM INT_tPurchaseHdr WHERE InvoiceNo = 'I2'").Rows.Count)
    End Sub

    <Fact>
    Public Sub ModifyDoesNotCountTheInvoicesOwnItems()
        TestDb.Fresh()
        Save("NC", "U1", Invoice("I1", "70"))
        ' Had I1's own 70 been counted, 70 + 90 = 160 would pass 100. Only the new 90 counts, so
        ' the modify succeeds with P001 and overwrites both amount and quantity.
        Assert.Equal("P001", TestDb.MsgIds(Save("MC", "U1", Invoice("I1", "90", "900"))(1)))
        Assert.Equal("900", CStr(TestDb.Query("SELECT InvoiceAMT FROM INT_tPurchaseHdr").Rows(0)(0)))
        Assert.Equal("90", CStr(TestDb.Query("SELECT Quantity FROM INT_tTransactionPurcahse").Rows(0)(0)))
    End Sub

    <Fact>
    Public Sub ModifyOfAnUnknownInvoiceIsAnError()
        TestDb.Fresh()
        Assert.Equal("E001", TestDb.MsgIds(Save("MC", "U1", Invoice("I404"))(1)))
    End Sub

    <Fact>
    Public Sub NewNumberNeedsAKnownItemAndSupplier()
        TestDb.Fresh()
        ' Before any save the seeded item and supplier are missing, so proposing a number fails
        ' with V023. After one save the proposed number is 1.
        Dim arrRet() As String = Fetch("N", Invoice(""))
        Assert.Equal("0", arrRet(0))
        Assert.Equal("V023", TestDb.MsgIds(arrRet(1)))
        Save("NC", "U1", Invoice("I1"))
        Assert.Equal("1", TestDb.Field(Fetch("N", Invoice(""))(1), "TBLCONTROL/InvoiceNo"))
    End Sub

    <Fact>
    Public Sub FetchForModifyFillsHeaderAndItemGrid()
        TestDb.Fresh()
        Save("NC", "U1", Invoice("I1"))
        ' Quantity and amount are blanked in the request, so the values read back can only come
        ' from the stored invoice.
        Dim arrRet() As String = Fetch("M", Invoice("I1", "", ""))
        Assert.Equal("-1", arrRet(0))
        Assert.Equal("400", TestDb.Field(arrRet(1), "TBLCONTROL/InvoiceAMT"))
        Assert.Equal("10", TestDb.Field(arrRet(1), "TBLCONTROL/DisValue"))
        ' The grid comes back as text inside TxnGridDet_GrdXml, so the item's attribute is found
        ' by a string search.
        Assert.Contains("Quantity=""40""", TestDb.Field(arrRet(1), "TBLCONTROL/TxnGridDet_GrdXml"))
    End Sub

    <Fact>
    Public Sub FetchForModifyOfAnUnknownInvoiceIsRefused()
        TestDb.Fresh()
        Assert.Equal("V194", TestDb.MsgIds(Fetch("M", Invoice("I404"))(1)))
    End Sub

    <Fact>
    Public Sub ApproveAndReject()
        TestDb.Fresh()
        Save("NC", "U1", Invoice("I1", "10"))
        Save("NC", "U1", Invoice("I2", "10"))
        ' U2, who did not make them, approves I1 and rejects I2.
        Assert.Equal("P003", TestDb.MsgIds(Save("A", "U2", Invoice("I1"))(1)))
        Assert.Equal("Y", Approve("I1"))
        Assert.Equal("P004", TestDb.MsgIds(Save("R", "U2", Invoice("I2"))(1)))
        Assert.Equal("R", Approve("I2"))
    End Sub

    <Fact>
    Public Sub ApproveOfARejectedInvoiceChangedSinceAnswersStatus0()
        TestDb.Fresh()
        Save("NC", "U1", Invoice("I1"))
        Save("R", "U2", Invoice("I1"))
        ' The maker changes I1 after its rejection; approving it then answers status 0 with E001.
        Save("MC", "U1", Invoice("I1", "20"))
        Dim arrRet() As String = Save("A", "U2", Invoice("I1"))
        Assert.Equal("0 E001", arrRet(0) & " " & TestDb.MsgIds(arrRet(1)))
    End Sub

    <Fact>
    Public Sub ApproveByTheMakerOrWithNothingPendingAnswersStatus0()
        TestDb.Fresh()
        Save("NC", "U1", Invoice("I1"))
        ' U1 made I1, so approving it is refused with P014. I404 was never saved, so nothing is
        ' pending and P007 comes back.
        Dim arrRet() As String = Save("A", "U1", Invoice("I1"))
        Assert.Equal("0", arrRet(0))
        Assert.Equal("P014", TestDb.MsgIds(arrRet(1)))
        arrRet = Save("A", "U2", Invoice("I404"))
        Assert.Equal("0", arrRet(0))
        Assert.Equal("P007", TestDb.MsgIds(arrRet(1)))
    End Sub

    <Fact>
    Public Sub RejectOfAnUnknownInvoiceAnswersStatus0()
        TestDb.Fresh()
        Dim arrRet() As String = Save("R", "U2", Invoice("I404"))
        Assert.Equal("0", arrRet(0))
        Assert.Equal("E001", TestDb.MsgIds(arrRet(1)))
    End Sub

    <Fact>
    Public Sub ViewShowsTheInvoiceAndUnknownIsRefused()
        TestDb.Fresh()
        Save("NC", "U1", Invoice("I1"))
        Assert.Equal("Cheque", TestDb.Field(Fetch("V", Invoice("I1", "", ""))(1), "TBLCONTROL/PaymentDET"))
        Assert.Equal("P019", TestDb.MsgIds(Fetch("V", Invoice("I404"))(1)))
    End Sub

    <Fact>
    Public Sub PendingEntryIsLoadedFromTheQueue()
        TestDb.Fresh()
        Save("NC", "U1", Invoice("I1", "40", "123"))
        ' The invoice number is blank and the queue id goes in HDU_PK_ID, so the entry is found
        ' through FRW_tUnAuth. Amount 123 tells it apart from the default 400.
        Dim arrRet() As String = Fetch("U", Invoice("", "", "", CStr(TestDb.Query("SELECT UNAUTHID FROM FRW_tUnAuth").Rows(0)(0))))
        Assert.Equal("123", TestDb.Field(arrRet(1), "TBLCONTROL/InvoiceAMT"))
    End Sub

    <Fact>
    Public Sub DeleteRemovesTheInvoiceAndUnknownIsAnError()
        TestDb.Fresh()
        Save("NC", "U1", Invoice("I1"))
        Assert.Equal("P002", TestDb.MsgIds(New Screen().FnDeleteFrmDB(TestDb.Request("D", "U1", Invoice("I1")))(1)))
        ' The two counts are summed, so the header and the lines must both be empty.
        Assert.Equal(0, TestDb.Query("SELECT * FROM INT_tPurchaseHdr").Rows.Count + TestDb.Query("SELECT * FROM INT_tTransactionPurcahse").Rows.Count)
        ' A second delete of the same invoice finds nothing and answers E001.
        Assert.Equal("E001", TestDb.MsgIds(New Screen().FnDeleteFrmDB(TestDb.Request("D", "U1", Invoice("I1")))(1)))
    End Sub

    <Fact>
    Public Sub ListOfSuppliers()
        TestDb.Fresh()
        ' FnRtnListItem runs the query stored under purpose Supplier, which lists the supplier S1
        ' that Save seeds.
        TestDb.Execute("INSERT INTO GEN_tListItem (Purpose, ListSQL) VALUES ('Supplier', 'SELECT SupplierCode, SupplierName FROM INT_tSupplierMst')")
        Save("NC", "U1", Invoice("I1"))
        Assert.Equal("S1", TestDb.Field(New Screen().FnRtnListItem("Supplier", TestDb.Request("", "U1", Invoice(""))), "SupplierCode"))
    End Sub

    <Fact>
    Public Sub SequenceStartsAtOneOnFirstUse()
        TestDb.Fresh()
        ' On a fresh database the first number given is 1.
        Assert.Equal("1", New Screen().FnSeqNoGen("SEQTEST", "PurSeq", ""))
    End Sub

    <Fact>
    Public Sub TaskRowsForANonMember()
        Dim ds As New DataSet
        ' One TBLOMTASK row with an empty CTLID; the task methods add further rows to this table.
        ds.ReadXml(New IO.StringReader("<DETAIL><TBLOMTASK><CTLID /></TBLOMTASK></DETAIL>"))
        Dim objScr As New Screen()
        objScr.FntaskMember(ds, "NonMem", "U")
        ' Row 3 is LBLAcctID, with ItemArray giving every column in order; the trailing | means
        ' its last column is empty.
        Assert.Equal("LBLAcctID|y|n|y|y|n|", String.Join("|", ds.Tables("TBLOMTASK").Rows(3).ItemArray))
        objScr.Fntask(ds, "", "I")
        objScr.FnTaskGroup(ds, "TXTLast", "y", "y")
        ' FnTaskGroup leaves TXTLast with y and y in the last row and the remaining four columns
        ' empty.
        Assert.Equal("TXTLast|y|y||||", String.Join("|", ds.Tables("TBLOMTASK").Rows(ds.Tables("TBLOMTASK").Rows.Count - 1).ItemArray))
    End Sub

    <Fact>
    Public Sub ChildApprovalKeepsTheCallersResult()
        Dim ds As New DataSet
        ds.ReadXml(New IO.StringReader("<DETAIL><CUS_tCusMst><BrID>001</BrID></CUS_tCusMst><CUS_tShrAcctMst><PrdID>P</PrdID><AcctID>A</AcctID></CUS_tShrAcctMst></DETAIL>"))
        Dim arrRet() As String = {"-1", "", ""}
        ' The helper leaves untouched the success status the caller passed in.
        Call New Screen().FnChkChildApproval("ID", ds, arrRet)
        Assert.Equal("-1", arrRet(0))
    End Sub

End Class
