Imports WELNONO.OM_INTACCTS

''' <summary>
''' Drives OM_MarkToMarketOfGOI through its entry points against a freshly reset test database, with
''' every valuation keyed by Name.
''' </summary>
Public Class OM_MarkToMarketOfGOITests

    ''' <summary>
    ''' strTag picks the action (N, NC, MC, A, R, V, M, U, D below), strUser the operator, strPrice
    ''' the CurMrktPrice and strPK the HDU_PK_ID used by a U fetch. The fixed amounts agree with a
    ''' price of 98.50: 100 units at 98.50 give 9850, and 10000 minus 9850 gives the 150 loss. Other
    ''' prices leave these amounts unchanged.
    ''' </summary>
    Private Shared Function Req(ByVal strTag As String, ByVal strUser As String, ByVal strName As String, Optional ByVal strPrice As String = "", Optional ByVal strPK As String = "0") As String
        Return TestDb.Request(strTag, strUser, "<INV_tMarkToMarketGOI><Name>" & strName & "</Name><CurMrktPrice>" & strPrice & "</CurMrktPrice><Noofunit>100</Noofunit>" &
            "<CurMrktVal>9850</CurMrktVal><BookVal>10000</BookVal><MrkttoMrktLoss>150</MrkttoMrktLoss><TransDt>2026-12-14</TransDt><JVNo>JV7</JVNo></INV_tMarkToMarketGOI>" &
            "<TBLCONTROL><Name>" & strName & "</Name><OprBrID /></TBLCONTROL><TBLCONTROLDEF><HDU_PK_ID>" & strPK & "</HDU_PK_ID></TBLCONTROLDEF>")
    End Function

    ''' <summary>
    ''' Reads the stored rows for a name straight from the table, so tests check what was persisted
    ''' rather than what the screen replied.
    ''' </summary>
    Private Shared Function Valuation(ByVal strName As String) As DataTable
        Return TestDb.Query("SELECT * FROM INV_tMarkToMarketGOI WHERE Name = @N", "@N", strName)
    End Function

    ''' <summary>
    ''' Sets up the starting state most tests share: the name saved as new by U1 at 98.50 and queued
    ''' for approval.
    ''' </summary>
    Private Shared Sub Saved(ByVal strName As String)
        Call New OM_MarkToMarketOfGOI().FnSetToDB(Req("NC", "U1", strName, "98.50"), "False")
    End Sub

    ''' <summary>A field-event request of the customer tables the screen's events read.</summary>
    Private Shared Function EventReq(ByVal strPrdID As String) As String
        ' The product id goes into CUS_tShrAcctMst, and the empty ChargeId and ShrType elements
        ' are the fields the TXTPrdID event is expected to fill.
        Return TestDb.Request("N", "U1", "<INV_tMarkToMarketGOI><Name>GS2030</Name></INV_tMarkToMarketGOI><CUS_tCusMst><ConstCode /><CustomerType>Member</CustomerType></CUS_tCusMst>" &
            "<CUS_tShrAcctMst><PrdID>" & strPrdID & "</PrdID><WhetherRepatriate /></CUS_tShrAcctMst><CUS_tAcctCharges><ChargeId /></CUS_tAcctCharges>" &
            "<TBLCONTROL><Name>GS2030</Name><ConstypeHdn>Individual</ConstypeHdn><ShrType /></TBLCONTROL><TBLOMTASK><CTLID /></TBLOMTASK>")
    End Function

    <Fact>
    Public Sub InitPage_StampsTheOperatorBranch()
        TestDb.Fresh()
        ' A blank name is enough here. The request body leaves OprBrID empty, so the branch 001
        ' returned must come from the rest of the request that TestDb.Request builds.
        Dim arrRet() As String = New OM_MarkToMarketOfGOI().FnInitPage(Req("N", "U1", ""))
        Assert.Equal("-1", arrRet(0))
        Assert.Equal("001", TestDb.Field(arrRet(1), "OprBrID"))
    End Sub

    <Fact>
    Public Sub SaveNew_StoresTheValuationAndQueuesIt()
        TestDb.Fresh()
        ' NC is a new save; success is status -1 with message P006.
        Dim arrRet() As String = New OM_MarkToMarketOfGOI().FnSetToDB(Req("NC", "U1", "GS2030", "98.50"), "False")
        Assert.Equal("-1", arrRet(0))
        Assert.Equal("P006", TestDb.MsgIds(arrRet(1)))
        Assert.Equal("98.50", CStr(Valuation("GS2030").Rows(0)("CurMrktPrice")))
        ' Exactly one FRW_tUnAuth row with status U is expected, matched on the name in SCRMNVAL.
        Assert.Equal(1, TestDb.Query("SELECT * FROM FRW_tUnAuth WHERE SCRMNVAL = 'GS2030' AND STATUS = 'U'").Rows.Count)
    End Sub

    <Fact>
    Public Sub SaveNew_OfANameAlreadyThere_IsRefusedWithE001()
        TestDb.Fresh()
        Saved("GS2030")
        ' A second NC on the same name at another price must fail with E001, and the stored price
        ' must stay at the first save's 98.50.
        Dim arrRet() As String = New OM_MarkToMarketOfGOI().FnSetToDB(Req("NC", "U1", "GS2030", "97.00"), "False")
        Assert.Equal("E001", TestDb.MsgIds(arrRet(1)))
        Assert.Equal("98.50", CStr(Valuation("GS2030").Rows(0)("CurMrktPrice")))
    End Sub

    <Fact>
    Public Sub Modify_ChangesTheValuation()
        TestDb.Fresh()
        Saved("GS2030")
        ' MC modifies the existing row in place, moving the price from 98.50 to 99.10.
        Dim arrRet() As String = New OM_MarkToMarketOfGOI().FnSetToDB(Req("MC", "U1", "GS2030", "99.10"), "False")
        Assert.Equal("P001", TestDb.MsgIds(arrRet(1)))
        Assert.Equal("99.10", CStr(Valuation("GS2030").Rows(0)("CurMrktPrice")))
    End Sub

    <Fact>
    Public Sub Approve_ByAnotherUser_ApprovesAndClearsTheQueue()
        TestDb.Fresh()
        Saved("GS2030")
        ' U2 differs from the maker U1, so this approval is accepted.
        Dim arrRet() As String = New OM_MarkToMarketOfGOI().FnSetToDB(Req("A", "U2", "GS2030"), "False")
        Assert.Equal("-1", arrRet(0))
        Assert.Equal("P003", TestDb.MsgIds(arrRet(1)))
        Assert.Equal("Y", CStr(Valuation("GS2030").Rows(0)("Approve")))
        ' A successful approval removes every queue row for the name.
        Assert.Equal(0, TestDb.Query("SELECT * FROM FRW_tUnAuth WHERE SCRMNVAL = 'GS2030'").Rows.Count)
    End Sub

    <Fact>
    Public Sub Approve_ByTheMaker_IsRefusedWithP014_AndAViewOnTheSameScreenStillFillsTheValuation()
        TestDb.Fresh()
        Saved("GS2030")
        ' One instance is kept so the view below runs on the same object the refused approval
        ' used, and the view must still succeed.
        Dim objOM As Object = New OM_MarkToMarketOfGOI()
        Dim arrRet() As String = objOM.FnSetToDB(Req("A", "U1", "GS2030"), "False")
        ' Status and message are joined so one assertion shows both on failure.
        Assert.Equal("0 P014", arrRet(0) & " " & TestDb.MsgIds(arrRet(1)))
        arrRet = objOM.FnFetchFrmDB(Req("V", "U1", "GS2030"))
        Assert.Equal("-1", arrRet(0))
    End Sub

    <Fact>
    Public Sub Approve_OfAModifiedRejectedValuation_IsRefusedWithE001()
        TestDb.Fresh()
        Saved("GS2030")
        ' Reject by U2, then modify by U1, then approve by U2: approving that modified, previously
        ' rejected record must fail with E001.
        Call New OM_MarkToMarketOfGOI().FnSetToDB(Req("R", "U2", "GS2030"), "False")
        Call New OM_MarkToMarketOfGOI().FnSetToDB(Req("MC", "U1", "GS2030", "99.10"), "False")
        Dim arrRet() As String = New OM_MarkToMarketOfGOI().FnSetToDB(Req("A", "U2", "GS2030"), "False")
        Assert.Equal("0 E001", arrRet(0) & " " & TestDb.MsgIds(arrRet(1)))
    End Sub

    <Fact>
    Public Sub Reject_MarksTheValuationRejected()
        TestDb.Fresh()
        Saved("GS2030")
        Dim arrRet() As String = New OM_MarkToMarketOfGOI().FnSetToDB(Req("R", "U2", "GS2030"), "False")
        Assert.Equal("P004", TestDb.MsgIds(arrRet(1)))
        ' Rejection writes R into Approve.
        Assert.Equal("R", CStr(Valuation("GS2030").Rows(0)("Approve")))
    End Sub

    <Fact>
    Public Sub FetchNew_AsksTheScreenToLoadItsCheckList()
        TestDb.Fresh()
        ' An N fetch loads no record; its reply tells the screen to run the ChkLstBoxLoad task.
        Dim arrRet() As String = New OM_MarkToMarketOfGOI().FnFetchFrmDB(Req("N", "U1", "GS2030"))
        Assert.Equal("-1", arrRet(0))
        Assert.Equal("ChkLstBoxLoad", TestDb.Field(arrRet(1), "evTaskName"))
    End Sub

    <Fact>
    Public Sub FetchForModify_FillsTheValuation()
        TestDb.Fresh()
        Saved("GS2030")
        Dim arrRet() As String = New OM_MarkToMarketOfGOI().FnFetchFrmDB(Req("M", "U1", "GS2030"))
        Assert.Equal("-1", arrRet(0))
        Assert.Equal("98.50", TestDb.Field(arrRet(1), "CurMrktPrice"))
    End Sub

    <Fact>
    Public Sub FetchForModify_OfAnUnknownName_IsRefusedWithV194()
        TestDb.Fresh()
        ' GS2099 was never saved, so the M fetch returns status 0 with V194.
        Dim arrRet() As String = New OM_MarkToMarketOfGOI().FnFetchFrmDB(Req("M", "U1", "GS2099"))
        Assert.Equal("0", arrRet(0))
        Assert.Equal("V194", TestDb.MsgIds(arrRet(1)))
    End Sub

    <Fact>
    Public Sub FetchForView_FillsTheValuation()
        TestDb.Fresh()
        Saved("GS2030")
        Dim arrRet() As String = New OM_MarkToMarketOfGOI().FnFetchFrmDB(Req("V", "U1", "GS2030"))
        Assert.Equal("-1", arrRet(0))
        Assert.Equal("98.50", TestDb.Field(arrRet(1), "CurMrktPrice"))
    End Sub

    <Fact>
    Public Sub FetchPending_ReturnsTheQueuedScreen()
        TestDb.Fresh()
        Saved("GS2030")
        ' The queue id of the saved entry is read back and sent as HDU_PK_ID, so the U fetch loads
        ' the queued copy.
        Dim strID As String = CStr(TestDb.Query("SELECT UNAUTHID FROM FRW_tUnAuth WHERE SCRMNVAL = 'GS2030'").Rows(0)(0))
        Dim arrRet() As String = New OM_MarkToMarketOfGOI().FnFetchFrmDB(Req("U", "U2", "GS2030", "", strID))
        Assert.Equal("-1", arrRet(0))
        Assert.Equal("98.50", TestDb.Field(arrRet(1), "CurMrktPrice"))
    End Sub

    <Fact>
    Public Sub Delete_RemovesTheValuationAndItsQueueEntry()
        TestDb.Fresh()
        Saved("GS2030")
        ' Delete must remove both the valuation row and its queue entry.
        Dim arrRet() As String = New OM_MarkToMarketOfGOI().FnDeleteFrmDB(Req("D", "U1", "GS2030"))
        Assert.Equal("P002", TestDb.MsgIds(arrRet(1)))
        Assert.Equal(0, Valuation("GS2030").Rows.Count)
        Assert.Equal(0, TestDb.Query("SELECT * FROM FRW_tUnAuth WHERE SCRMNVAL = 'GS2030'").Rows.Count)
    End Sub

    <Fact>
    Public Sub ListItem_ListsTheValuations()
        TestDb.Fresh()
        ' The purpose's SQL is seeded in GEN_tListItem before the call, and the list must then
        ' contain the saved name.
        TestDb.Execute("INSERT INTO GEN_tListItem (Purpose, ListSQL) VALUES ('MarkToMarketGOI', 'SELECT Name, CurMrktVal FROM INV_tMarkToMarketGOI')")
        Saved("GS2030")
        Assert.Contains("GS2030", New OM_MarkToMarketOfGOI().FnRtnListItem("MarkToMarketGOI", Req("N", "U1", "")))
    End Sub

    <Fact>
    Public Sub UIEvent_OnTheProduct_FillsItsTypeAndCharges()
        TestDb.Fresh()
        ' Product S1 is seeded with share type Equity and two charges, C1 and C2.
        TestDb.Execute("INSERT INTO CUS_tShrPrdMst VALUES ('S1', 'Equity', 'Yes')")
        TestDb.Execute("INSERT INTO CUS_tPrdChrgs VALUES ('S1', 'C1'), ('S1', 'C2')")
        Dim arrRet() As String = New OM_MarkToMarketOfGOI().FnCallFrmUIEvent(EventReq("S1"), "TXTPrdID", "Leave")
        Assert.Equal("-1", arrRet(0))
        Assert.Equal("Equity", TestDb.Field(arrRet(1), "ShrType"))
        ' Several charges come back in ChargeId joined with a pipe, here in insert order.
        Assert.Equal("C1|C2", TestDb.Field(arrRet(1), "ChargeId"))
        ' The reply also carries task rows for TXTPlaceOfLanding.
        Assert.Contains("TXTPlaceOfLanding", arrRet(1))
    End Sub

    <Fact>
    Public Sub UIEvent_OnAnUnknownProduct_IsRefusedWithV002()
        TestDb.Fresh()
        ' S9 is not in CUS_tShrPrdMst, so the event returns status 0 with V002.
        Dim arrRet() As String = New OM_MarkToMarketOfGOI().FnCallFrmUIEvent(EventReq("S9"), "TXTPrdID", "Leave")
        Assert.Equal("0", arrRet(0))
        Assert.Equal("V002", TestDb.MsgIds(arrRet(1)))
    End Sub

    <Fact>
    Public Sub ChildApproval_ListsTheEntriesStillWaiting()
        TestDb.Fresh()
        Saved("GS2030")
        Dim ds As New DataSet
        ' AcctID is set to the saved name, which is still awaiting approval.
        ds.ReadXml(New IO.StringReader("<R><CUS_tCusMst><BrID>001</BrID></CUS_tCusMst><CUS_tShrAcctMst><PrdID>P1</PrdID><AcctID>GS2030</AcctID></CUS_tShrAcctMst></R>"))
        ' The result array is passed in at -1 and changed in place; the check must set it to 0 and
        ' add a V038 message.
        Dim arrLcl() As String = {"-1", "", ""}
        Call New OM_MarkToMarketOfGOI().FnChkChildApproval("CHK", ds, arrLcl)
        Assert.Equal("0", arrLcl(0))
        Assert.Contains("<MSGID>V038</MSGID>", arrLcl(1))
    End Sub

    <Fact>
    Public Sub TaskMember_HidesTheRepatriationRowsWhenNotRepatriated()
        Dim ds As New DataSet
        ds.ReadXml(New IO.StringReader("<R><CUS_tShrAcctMst><WhetherRepatriate>No</WhetherRepatriate></CUS_tShrAcctMst><TBLOMTASK><CTLID /></TBLOMTASK></R>"))
        ' With WhetherRepatriate set to No, FntaskMember must mark the TXTPlaceOfLanding row
        ' hidden with ROWHIDE y.
        Call New OM_MarkToMarketOfGOI().FntaskMember(ds, "Mem", "U")
        Dim drRows() As DataRow = ds.Tables("TBLOMTASK").Select("CTLID = 'TXTPlaceOfLanding'")
        Assert.Equal("y", CStr(drRows(0)("ROWHIDE")))
    End Sub

    <Fact>
    Public Sub Task_ForAnotherConstitutionReadOnly_HidesTheRows()
        Dim ds As New DataSet
        ds.Tables.Add("TBLOMTASK")
        Dim objOM As New OM_MarkToMarketOfGOI()
        ' Only an empty TBLOMTASK table is given; FntaskMember with blank arguments fills it, and
        ' Fntask with H and O then sets READONLY and ROWHIDE to y on the second row.
        objOM.FntaskMember(ds, "", "")
        objOM.Fntask(ds, "H", "O")
        Assert.Equal("y", CStr(ds.Tables("TBLOMTASK").Rows(1)("READONLY")))
        Assert.Equal("y", CStr(ds.Tables("TBLOMTASK").Rows(1)("ROWHIDE")))
    End Sub

    <Fact>
    Public Sub TaskGroup_WritesTheFlagsInOrder()
        Dim ds As New DataSet
        ds.Tables.Add("TBLOMTASK")
        Dim objOM As New OM_MarkToMarketOfGOI()
        objOM.FntaskMember(ds, "", "")
        ' The positional flags land in ENABLE, VISIBLE, READONLY, ROWHIDE and CLEARCTL in that
        ' order.
        objOM.FnTaskGroup(ds, "TXTName", "n"c, "y"c, "y"c, "n"c, "y"c, Nothing, True)
        Dim dr As DataRow = ds.Tables("TBLOMTASK").Rows(1)
        ' Joining the five columns checks their order in one assertion: n|y|y|n|y.
        Assert.Equal("n|y|y|n|y", String.Join("|", {dr("ENABLE"), dr("VISIBLE"), dr("READONLY"), dr("ROWHIDE"), dr("CLEARCTL")}))
    End Sub

    <Fact>
    Public Sub SeqNoGen_GivesOneOnTheFirstCall()
        TestDb.Fresh()
        ' On a fresh database the GOINo sequence starts at 1.
        Assert.Equal("1", New OM_MarkToMarketOfGOI().FnSeqNoGen("SEQ", "GOINo", ""))
    End Sub

End Class
