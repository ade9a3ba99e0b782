Imports Screen = WELNONO.OM_CustInfo.OM_AMCForProductService

Public Class OM_AMCForProductServiceTests

    ''' <summary>
    ''' Service builds the three tables the screen reads from one request: the CUS_tAMCPrdService
    ''' header, the TBLCONTROL screen fields and TBLCONTROLDEF with HDU_PK_ID. Parts, expiry and key
    ''' id are optional so each test changes only the value it checks. The key id stays empty except
    ''' when a queued entry is loaded by its id.
    ''' </summary>
    Private Shared Function Service(ByVal strCode As String, Optional ByVal strParts As String = "Fan", Optional ByVal strExpiry As String = "2028-01-01", Optional ByVal strPK As String = "") As String
        Return "<CUS_tAMCPrdService><ProductCode>" & strCode & "</ProductCode><ProductName>Cooler</ProductName><ExpiryDate>" & strExpiry & "</ExpiryDate></CUS_tAMCPrdService>" &
            "<TBLCONTROL><ProductCode>" & strCode & "</ProductCode><PartyCode>PTY1</PartyCode><PartyName>Acme</PartyName><ProductDesc>Air cooler</ProductDesc><PartsReplaced>" & strParts &
            "</PartsReplaced><DateOfReplacement>2026-12-01</DateOfReplacement><OprBrID /></TBLCONTROL><TBLCONTROLDEF><HDU_PK_ID>" & strPK & "</HDU_PK_ID></TBLCONTROLDEF>"
    End Function

    ''' <summary>
    ''' A new Screen is built for every call, so nothing carries over between calls except the
    ''' database. The tag picks the action as the tests use it: NC saves a new service, MC a
    ''' modification, A an approval and R a rejection.
    ''' </summary>
    Private Shared Function Save(ByVal strTag As String, ByVal strUser As String, ByVal strTables As String) As String()
        Return New Screen().FnSetToDB(TestDb.Request(strTag, strUser, strTables), "")
    End Function

    ''' <summary>
    ''' Every fetch is made as user U1.
    ''' </summary>
    Private Shared Function Fetch(ByVal strTag As String, ByVal strTables As String) As String()
        Return New Screen().FnFetchFrmDB(TestDb.Request(strTag, "U1", strTables))
    End Function

    ''' <summary>
    ''' Rows(0) fails when no row exists for the code, so this is only called after a save of that
    ''' product.
    ''' </summary>
    Private Shared Function Approve(ByVal strCode As String) As String
        Return CStr(TestDb.Query("SELECT Approve FROM CUS_tAMCPrdService WHERE ProductCode = @C", "@C", strCode).Rows(0)(0))
    End Function

    <Fact>
    Public Sub InitPageStampsTheOperatingBranch()
        TestDb.Fresh()
        ' The request's OprBrID is empty, so the "011" in the reply can only come from the branch
        ' passed as strBr.
        Assert.Equal("011", TestDb.Field(New Screen().FnInitPage(TestDb.Request("", "U1", Service("PR1"), strBr:="011"))(1), "TBLCONTROL/OprBrID"))
    End Sub

    <Fact>
    Public Sub NewServiceIsSavedAndQueued()
        TestDb.Fresh()
        Dim arrRet() As String = Save("NC", "U1", Service("PR1"))
        ' In these tests "-1" in slot 0 marks success and "0" a refusal; slot 1 holds the message
        ' reply.
        Assert.Equal("-1", arrRet(0))
        Assert.Equal("P006", TestDb.MsgIds(arrRet(1)))
        ' The row is stored with Approve "N" until a second user approves it.
        Assert.Equal("Cooler|2028-01-01|Fan|N", String.Join("|", TestDb.Query("SELECT ProductName, ExpiryDate, PartsReplaced, Approve FROM CUS_tAMCPrdService WHERE ProductCode = 'PR1'").Rows(0).ItemArray))
        ' Exactly one queue entry is made, found by the product code in SCRMNVAL.
        Assert.Equal(1, TestDb.Query("SELECT * FROM FRW_tUnAuth WHERE SCRMNVAL = 'PR1'").Rows.Count)
    End Sub

    <Fact>
    Public Sub SecondServiceOfAProductIsAnError()
        TestDb.Fresh()
        Save("NC", "U1", Service("PR1"))
        ' While the first service is still pending, a second save of the same product is answered
        ' with E001.
        Assert.Equal("E001", TestDb.MsgIds(Save("NC", "U1", Service("PR1", "Motor"))(1)))
    End Sub

    <Fact>
    Public Sub SecondServiceOfAnApprovedProductIsRefusedAndNotQueued()
        TestDb.Fresh()
        Save("NC", "U1", Service("PR1"))
        ' U2 approves, a user other than the maker U1, so the approval goes through.
        Save("A", "U2", Service("PR1"))
        Dim arrRet() As String = Save("NC", "U1", Service("PR1", "Motor"))
        Assert.Equal("0", arrRet(0))
        Assert.Equal("E001", TestDb.MsgIds(arrRet(1)))
        ' Neither the approval nor the refused save leaves a pending entry in the queue.
        Assert.Equal(0, TestDb.Query("SELECT * FROM FRW_tUnAuth WHERE STATUS = 'U'").Rows.Count)
    End Sub

    <Fact>
    Public Sub NewTakesExpiryAndPartyFromTheContract()
        TestDb.Fresh()
        ' The contract row is written directly, so the new-mode fetch has a contract to copy from.
        TestDb.Execute("INSERT INTO CUS_tAMCForProduct (ProductCode, PartyCode, PartyName, AMCEndDate) VALUES ('PR1', 'PTY9', 'Globex', '2029-06-30')")
        ' Parts and expiry are sent empty, so any expiry in the reply must come from the contract
        ' row.
        Dim strReply As String = Fetch("N", Service("PR1", "", ""))(1)
        Assert.Equal("2029-06-30", XElement.Parse(strReply).Descendants("CUS_tAMCPrdService").First().Element("ExpiryDate").Value)
        ' Party code and name come from the contract, not from the request. The replacement date
        ' in the reply also differs from the one sent.
        Assert.Equal("PTY9|Globex|2026-12-14", TestDb.Field(strReply, "TBLCONTROL/PartyCode") & "|" & TestDb.Field(strReply, "TBLCONTROL/PartyName") & "|" & TestDb.Field(strReply, "TBLCONTROL/DateOfReplacement"))
    End Sub

    <Fact>
    Public Sub FetchForModifyFillsTheScreen()
        TestDb.Fresh()
        Save("NC", "U1", Service("PR1", "Compressor"))
        ' Parts are sent empty, so "Compressor" in the reply can only come from the stored row.
        Dim arrRet() As String = Fetch("M", Service("PR1", ""))
        Assert.Equal("-1", arrRet(0))
        Assert.Equal("Compressor", TestDb.Field(arrRet(1), "TBLCONTROL/PartsReplaced"))
    End Sub

    <Fact>
    Public Sub FetchForModifyOfAnUnknownServiceIsRefused()
        TestDb.Fresh()
        ' PR404 is never saved, so a fetch for modification of it is refused.
        Assert.Equal("V194", TestDb.MsgIds(Fetch("M", Service("PR404"))(1)))
    End Sub

    <Fact>
    Public Sub ModifyChangesTheService()
        TestDb.Fresh()
        Save("NC", "U1", Service("PR1"))
        Assert.Equal("P001", TestDb.MsgIds(Save("MC", "U1", Service("PR1", "Pump"))(1)))
        ' The query has no WHERE clause; this is enough because only one service row exists.
        Assert.Equal("Pump", CStr(TestDb.Query("SELECT PartsReplaced FROM CUS_tAMCPrdService").Rows(0)(0)))
    End Sub

    <Fact>
    Public Sub ModifyOfAnUnknownServiceIsAnError()
        TestDb.Fresh()
        Assert.Equal("E001", TestDb.MsgIds(Save("MC", "U1", Service("PR404"))(1)))
    End Sub

    <Fact>
    Public Sub ApproveAndReject()
        TestDb.Fresh()
        Save("NC", "U1", Service("PR1"))
        ' Two products are saved so that the approval and the rejection each act on their own row.
        Save("NC", "U1", Service("PR2"))
        Assert.Equal("P003", TestDb.MsgIds(Save("A", "U2", Service("PR1"))(1)))
        Assert.Equal("Y", Approve("PR1"))
        Assert.Equal("P004", TestDb.MsgIds(Save("R", "U2", Service("PR2"))(1)))
        Assert.Equal("R", Approve("PR2"))
    End Sub

    <Fact>
    Public Sub RejectOfAnUnknownServiceAnswersStatus0()
        TestDb.Fresh()
        ' Rejecting a product that was never saved gives status "0" and E001.
        Dim arrRet() As String = Save("R", "U2", Service("PR404"))
        Assert.Equal("0", arrRet(0))
        Assert.Equal("E001", TestDb.MsgIds(arrRet(1)))
    End Sub

    <Fact>
    Public Sub ApprovalOfARejectedServiceAnswersStatus0WithE001()
        TestDb.Fresh()
        Save("NC", "U1", Service("PR1"))
        Save("R", "U2", Service("PR1"))
        ' A modification after the rejection does not clear the "R" mark, as the final check
        ' shows.
        Save("MC", "U1", Service("PR1", "Pump"))
        ' Because the row is still marked "R", the approval is refused and the mark stays.
        Dim arrRet() As String = Save("A", "U2", Service("PR1"))
        Assert.Equal("0", arrRet(0))
        Assert.Equal("E001", TestDb.MsgIds(arrRet(1)))
        Assert.Equal("R", Approve("PR1"))
    End Sub

    <Fact>
    Public Sub ApprovalByTheMakerAnswersStatus0WithP014()
        TestDb.Fresh()
        Save("NC", "U1", Service("PR1"))
        ' U1 both saved and now approves, so the approval is refused with P014.
        Dim arrRet() As String = Save("A", "U1", Service("PR1"))
        Assert.Equal("0", arrRet(0))
        Assert.Equal("P014", TestDb.MsgIds(arrRet(1)))
    End Sub

    <Fact>
    Public Sub ViewShowsTheServiceAndUnknownIsRefused()
        TestDb.Fresh()
        Save("NC", "U1", Service("PR1", "Belt"))
        ' The request's parts are empty, so "Belt" comes from the stored row.
        Assert.Equal("Belt", TestDb.Field(Fetch("V", Service("PR1", ""))(1), "TBLCONTROL/PartsReplaced"))
        Dim arrRet() As String = Fetch("V", Service("PR404"))
        Assert.Equal("0", arrRet(0))
        ' An unknown product gives P019 in view mode, where a fetch for modification gives V194.
        Assert.Equal("P019", TestDb.MsgIds(arrRet(1)))
    End Sub

    <Fact>
    Public Sub PendingEntryIsLoadedFromTheQueue()
        TestDb.Fresh()
        Save("NC", "U1", Service("PR1", "Queued"))
        ' The product code is empty and only the queue id goes in HDU_PK_ID, so the parts in the
        ' reply come from the queued copy. The UNAUTHID query has no filter because one save
        ' leaves one queue row.
        Assert.Equal("Queued", TestDb.Field(Fetch("U", Service("", "", "", CStr(TestDb.Query("SELECT UNAUTHID FROM FRW_tUnAuth").Rows(0)(0))))(1), "TBLCONTROL/PartsReplaced"))
    End Sub

    <Fact>
    Public Sub DeleteRemovesTheServiceAndUnknownIsAnError()
        TestDb.Fresh()
        Save("NC", "U1", Service("PR1"))
        ' The first delete finds the saved row and answers P002.
        Assert.Equal("P002", TestDb.MsgIds(New Screen().FnDeleteFrmDB(TestDb.Request("D", "U1", Service("PR1")))(1)))
        Assert.Equal(0, TestDb.Query("SELECT * FROM CUS_tAMCPrdService").Rows.Count)
        ' The same delete again finds no row and answers E001.
        Assert.Equal("E001", TestDb.MsgIds(New Screen().FnDeleteFrmDB(TestDb.Request("D", "U1", Service("PR1")))(1)))
    End Sub

    <Fact>
    Public Sub ListOfContracts()
        TestDb.Fresh()
        ' The list's SQL is registered under the purpose AMCProduct, and the reply holds the
        ' contract row it selects.
        TestDb.Execute("INSERT INTO GEN_tListItem (Purpose, ListSQL) VALUES ('AMCProduct', 'SELECT ProductCode, PartyCode, AMCEndDate FROM CUS_tAMCForProduct')")
        TestDb.Execute("INSERT INTO CUS_tAMCForProduct (ProductCode, PartyCode, AMCEndDate) VALUES ('PR1', 'PTY9', '2029-06-30')")
        Assert.Equal("PR1", TestDb.Field(New Screen().FnRtnListItem("AMCProduct", TestDb.Request("", "U1", Service(""))), "ProductCode"))
    End Sub

    <Fact>
    Public Sub UIEventAnswersTheScreen()
        TestDb.Fresh()
        ' A blur of the product code control is answered with status "-1" and the screen fields,
        ' parts included.
        Dim arrRet() As String = New Screen().FnCallFrmUIEvent(TestDb.Request("", "U1", Service("PR1")), "TXTProductCode", "onblur")
        Assert.Equal("-1", arrRet(0))
        Assert.Equal("Fan", TestDb.Field(arrRet(1), "TBLCONTROL/PartsReplaced"))
    End Sub

    <Fact>
    Public Sub SequenceStartsAtOneOnFirstUse()
        TestDb.Fresh()
        ' On a fresh database the first number of a sequence is "1".
        Assert.Equal("1", New Screen().FnSeqNoGen("SEQTEST", "SrvSeq", ""))
    End Sub

    <Fact>
    Public Sub TaskEntriesLeaveTheTaskTableAsItIs()
        ' No database is used here; the task table starts with a single row whose CTLID is "X".
        Dim ds As New DataSet
        ds.ReadXml(New IO.StringReader("<DETAIL><TBLOMTASK><CTLID>X</CTLID></TBLOMTASK></DETAIL>"))
        Dim objScr As New Screen()
        objScr.FntaskMember(ds, "Mem")
        objScr.Fntask(ds, "AM", "I")
        objScr.FnTaskGroup(ds, "TXTLast", "y", , , , , , True)
        ' After all three task calls the table still holds only that one row, unchanged.
        Assert.Equal("X", String.Join("|", ds.Tables("TBLOMTASK").AsEnumerable().Select(Function(r) r("CTLID"))))
    End Sub

    <Fact>
    Public Sub ChildApprovalKeepsTheCallersResult()
        Dim ds As New DataSet
        ds.ReadXml(New IO.StringReader("<DETAIL><CUS_tCusMst><BrID>001</BrID></CUS_tCusMst><CUS_tShrAcctMst><PrdID>P</PrdID><AcctID>A</AcctID></CUS_tShrAcctMst></DETAIL>"))
        ' The caller's result starts as success ("-1"), and the check must not overwrite it.
        Dim arrRet() As String = {"-1", "", ""}
        Call New Screen().FnChkChildApproval("ID", ds, arrRet)
        Assert.Equal("-1", arrRet(0))
    End Sub

End Class
