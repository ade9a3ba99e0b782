Imports WELNONO.OM_INTACCTS

''' <summary>
''' Each test builds a request with Req, runs one entry point of OM_FixedDepositForOtherbank and
''' checks the reply array. Element 0 is expected as "-1" on success and "0" on refusal, and element
''' 1 is the reply XML, read through TestDb.MsgIds and TestDb.Field. The database tests begin with
''' TestDb.Fresh, so no row carries over from one test to the next.
''' </summary>
Public Class OM_FixedDepositForOtherbankTests

    ''' <summary>
    ''' Req hands these 19 control fields to CtlRequest for every request, alongside Name=Value
    ''' settings such as "Roi=7.25".
    ''' </summary>
    Private Shared ReadOnly Fields() As String = {"AcctNo", "NameOfBank", "BranchName", "DepRecNo", "RTGSNo", "DepositAmt", "DtOfDeposit", "DtOfMaturity",
        "PeriodInDays", "PeriodInMonths", "PeriodInYears", "Roi", "TransDt", "JVNo", "LienProvision", "ADDRESS", "intparameters", "IsODReq", "OprBrID"}

    ''' <summary>
    ''' Goes through the shared request builder of OM_FileReviewAbove15lakhsTests, naming
    ''' INT_tFixedDepOtrBanks as the table and AcctNo as its key. The new-page and list requests
    ''' pass an empty strAcctNo.
    ''' </summary>
    Private Shared Function Req(ByVal strTag As String, ByVal strUser As String, ByVal strAcctNo As String, ByVal ParamArray arrSet() As String) As String
        Return OM_FileReviewAbove15lakhsTests.CtlRequest(strTag, strUser, "INT_tFixedDepOtrBanks", "AcctNo", strAcctNo, Fields, arrSet)
    End Function

    ''' <summary>
    ''' Reads the stored row directly, so the tests check what was persisted and not only what the
    ''' reply says. An account that was never saved gives a table with no rows.
    ''' </summary>
    Private Shared Function Deposit(ByVal strAcctNo As String) As DataTable
        Return TestDb.Query("SELECT * FROM INT_tFixedDepOtrBanks WHERE AcctNo = @A", "@A", strAcctNo)
    End Function

    ''' <summary>
    ''' Seeds deposit FD1 through a real new-confirm save by U1. It stores the 500000 amount and the
    ''' 7.25 rate that the fetch tests later expect back. The second argument is passed as the
    ''' string "False".
    ''' </summary>
    Private Shared Sub Saved(ByVal strAcctNo As String)
        Call New OM_FixedDepositForOtherbank().FnSetToDB(Req("NC", "U1", strAcctNo, "NameOfBank=Canara Bank", "DepositAmt=500000", "Roi=7.25"), "False")
    End Sub

    <Fact>
    Public Sub InitPage_StampsTheOperatorBranch()
        TestDb.Fresh()
        Dim arrRet() As String = New OM_FixedDepositForOtherbank().FnInitPage(Req("N", "U1", ""))
        Assert.Equal("-1", arrRet(0))
        ' Page init is expected to stamp OprBrID as 001 for this request.
        Assert.Equal("001", TestDb.Field(arrRet(1), "OprBrID"))
    End Sub

    <Fact>
    Public Sub SaveNew_StoresTheDepositWithItsMaker()
        TestDb.Fresh()
        Dim arrRet() As String = New OM_FixedDepositForOtherbank().FnSetToDB(Req("NC", "U1", "FD1", "NameOfBank=Canara Bank", "DepositAmt=500000"), "False")
        ' Saved by U1, the deposit is expected to carry U1 in CrtdBy. It should also leave exactly
        ' one FRW_tUnAuth row in status 'U', keyed by the account number in SCRMNVAL.
        Assert.Equal("P020", TestDb.MsgIds(arrRet(1)))
        Assert.Equal("Canara Bank", CStr(Deposit("FD1").Rows(0)("NameOfBank")))
        Assert.Equal("U1", CStr(Deposit("FD1").Rows(0)("CrtdBy")))
        Assert.Equal(1, TestDb.Query("SELECT * FROM FRW_tUnAuth WHERE SCRMNVAL = 'FD1' AND STATUS = 'U'").Rows.Count)
    End Sub

    <Fact>
    Public Sub Modify_ChangesTheDeposit()
        TestDb.Fresh()
        Saved("FD1")
        ' U3 modifies a deposit that U1 created. Afterwards CrtdBy is expected to read U3, so the
        ' last modifier replaces the creator, and Roi reads back as "7.50".
        Dim arrRet() As String = New OM_FixedDepositForOtherbank().FnSetToDB(Req("MC", "U3", "FD1", "NameOfBank=Canara Bank", "Roi=7.50"), "False")
        Assert.Contains("The record has been modified.", arrRet(1))
        Assert.Equal("7.50", CStr(Deposit("FD1").Rows(0)("Roi")))
        Assert.Equal("U3", CStr(Deposit("FD1").Rows(0)("CrtdBy")))
    End Sub

    <Fact>
    Public Sub Modify_OfAnUnknownDeposit_IsRefusedWithE001()
        TestDb.Fresh()
        Dim arrRet() As String = New OM_FixedDepositForOtherbank().FnSetToDB(Req("MC", "U1", "FD9", "NameOfBank=Canara Bank"), "False")
        ' Status and message id are joined into one string, so a single assertion checks both the
        ' "0" of element 0 and the E001 of the reply.
        Assert.Equal("0 E001", arrRet(0) & " " & TestDb.MsgIds(arrRet(1)))
    End Sub

    <Fact>
    Public Sub Approve_ByAnotherUser_ApprovesAndClearsTheQueue()
        TestDb.Fresh()
        Saved("FD1")
        ' U2 is not the maker U1. Approval is expected to set Approve to Y and remove every queue
        ' row for FD1, whatever its status, since the count below has no STATUS filter.
        Dim arrRet() As String = New OM_FixedDepositForOtherbank().FnSetToDB(Req("A", "U2", "FD1"), "False")
        Assert.Equal("-1", arrRet(0))
        Assert.Equal("P003", TestDb.MsgIds(arrRet(1)))
        Assert.Equal("Y", CStr(Deposit("FD1").Rows(0)("Approve")))
        Assert.Equal(0, TestDb.Query("SELECT * FROM FRW_tUnAuth WHERE SCRMNVAL = 'FD1'").Rows.Count)
    End Sub

    <Fact>
    Public Sub Approve_WithNothingPending_IsRefusedWithP007()
        TestDb.Fresh()
        ' FD9 was never saved, so nothing is queued, and approval answers P007 rather than the
        ' E001 that modify and reject give.
        Dim arrRet() As String = New OM_FixedDepositForOtherbank().FnSetToDB(Req("A", "U2", "FD9"), "False")
        Assert.Equal("P007", TestDb.MsgIds(arrRet(1)))
    End Sub

    <Fact>
    Public Sub Approve_ThatFails_LeavesTheChangeQueued()
        TestDb.Fresh()
        Saved("FD1")
        ' The sequence is: U2 rejects the saved deposit, U1 modifies it again, then U2 approves.
        ' The approval is expected to answer "0 E001" while the modify's queue row stays in status
        ' 'U'.
        Call New OM_FixedDepositForOtherbank().FnSetToDB(Req("R", "U2", "FD1"), "False")
        Call New OM_FixedDepositForOtherbank().FnSetToDB(Req("MC", "U1", "FD1", "NameOfBank=Canara Bank", "Roi=7.50"), "False")
        Dim arrRet() As String = New OM_FixedDepositForOtherbank().FnSetToDB(Req("A", "U2", "FD1"), "False")
        Assert.Equal("0 E001", arrRet(0) & " " & TestDb.MsgIds(arrRet(1)))
        Assert.Equal(1, TestDb.Query("SELECT * FROM FRW_tUnAuth WHERE SCRMNVAL = 'FD1' AND STATUS = 'U'").Rows.Count)
    End Sub

    <Fact>
    Public Sub Reject_MarksTheDepositRejected()
        TestDb.Fresh()
        Saved("FD1")
        ' Rejection is expected to answer P004 and keep the stored row, with Approve set to R.
        Dim arrRet() As String = New OM_FixedDepositForOtherbank().FnSetToDB(Req("R", "U2", "FD1"), "False")
        Assert.Equal("-1", arrRet(0))
        Assert.Equal("P004", TestDb.MsgIds(arrRet(1)))
        Assert.Equal("R", CStr(Deposit("FD1").Rows(0)("Approve")))
    End Sub

    <Fact>
    Public Sub Reject_OfAnUnknownDeposit_IsRefusedWithE001()
        TestDb.Fresh()
        Dim arrRet() As String = New OM_FixedDepositForOtherbank().FnSetToDB(Req("R", "U2", "FD9"), "False")
        Assert.Equal("0", arrRet(0))
        Assert.Equal("E001", TestDb.MsgIds(arrRet(1)))
    End Sub

    <Fact>
    Public Sub FetchNew_GivesTheNextAccountNumberAndTheProductsInterestFlags()
        TestDb.Fresh()
        ' This product row has every override flag 'False' except IRTAllowOverride and
        ' PDCTAllowOverride. The assertion below expects those two back as 1, and ICTAllowOverride
        ' as 0, inside intparameters.
        TestDb.Execute("INSERT INTO INT_tPrdIntParam (PrdID, CyID, IntType, EffDt, IRTAllowOverride, IRepTAllowOverride, IRFAllowOverride, IRFTAllowOverride, ICTAllowOverride, " &
            "ICmpFAllowOverride, ICmpFTAllowOverride, ICFAllowOverride, ICFTAllowOverride, ICapFAllowOverride, ICapFTAllowOverride, IAFAllowOverride, IAFTAllowOverride, " &
            "IDFAllowOverride, IDFTAllowOverride, PDCTAllowOverride) VALUES ('1220', 'INR', 'CRT', '2026-01-01', 'True', 'False', 'False', 'False', 'False', 'False', " &
            "'False', 'False', 'False', 'False', 'False', 'False', 'False', 'False', 'False', 'True')")
        Dim arrRet() As String = New OM_FixedDepositForOtherbank().FnFetchFrmDB(Req("N", "U1", ""))
        Assert.Equal("-1", arrRet(0))
        ' On an empty table the next account number is expected to be 1, read straight from the
        ' reply's TBLCONTROL element.
        Assert.Equal("1", XElement.Parse(arrRet(1)).Element("TBLCONTROL").Element("AcctNo").Value)
        ' The intparameters field holds a whole XML document as its value, so it is parsed a
        ' second time and its Table element is read.
        Dim xParam As XElement = XElement.Parse(TestDb.Field(arrRet(1), "intparameters")).Element("Table")
        Assert.Equal("1|0|1", xParam.Element("IRTAllowOverride").Value & "|" & xParam.Element("ICTAllowOverride").Value & "|" & xParam.Element("PDCTAllowOverride").Value)
    End Sub

    <Fact>
    Public Sub FetchForModify_FillsTheDepositAndItsAddress()
        TestDb.Fresh()
        Saved("FD1")
        ' The address row is keyed by Purpose 'AcctNo' and the account id, with the address held
        ' as attributes inside AddrXML. A modify fetch is expected to place it in ADDRESS.
        TestDb.Execute("INSERT INTO GEN_tAddress (Purpose, ID, AddrXML) VALUES ('AcctNo', 'FD1', '<NewDataSet><ITEMDET AddrLine1=""MG Road"" /></NewDataSet>')")
        Dim arrRet() As String = New OM_FixedDepositForOtherbank().FnFetchFrmDB(Req("M", "U1", "FD1"))
        Assert.Equal("-1", arrRet(0))
        Assert.Equal("500000", TestDb.Field(arrRet(1), "DepositAmt"))
        Assert.Contains("MG Road", TestDb.Field(arrRet(1), "ADDRESS"))
    End Sub

    <Fact>
    Public Sub FetchForModify_OfAnUnknownDeposit_IsRefusedWithV194()
        TestDb.Fresh()
        ' Unknown accounts get a different message per mode: V194 for a modify fetch here, P019
        ' for a view below.
        Dim arrRet() As String = New OM_FixedDepositForOtherbank().FnFetchFrmDB(Req("M", "U1", "FD9"))
        Assert.Equal("0", arrRet(0))
        Assert.Equal("V194", TestDb.MsgIds(arrRet(1)))
    End Sub

    <Fact>
    Public Sub FetchForView_FillsTheDeposit()
        TestDb.Fresh()
        Saved("FD1")
        Dim arrRet() As String = New OM_FixedDepositForOtherbank().FnFetchFrmDB(Req("V", "U1", "FD1"))
        Assert.Equal("-1", arrRet(0))
        Assert.Equal("7.25", TestDb.Field(arrRet(1), "Roi"))
    End Sub

    <Fact>
    Public Sub FetchForView_OfAnUnknownDeposit_IsRefusedWithP019()
        TestDb.Fresh()
        Dim arrRet() As String = New OM_FixedDepositForOtherbank().FnFetchFrmDB(Req("V", "U1", "FD9"))
        Assert.Equal("0", arrRet(0))
        Assert.Equal("P019", TestDb.MsgIds(arrRet(1)))
    End Sub

    <Fact>
    Public Sub FetchPending_ReturnsTheQueuedScreen()
        TestDb.Fresh()
        Saved("FD1")
        ' The queue row's UNAUTHID is sent as HDU_PK_ID, which selects the queued screen that
        ' checker U2 fetches.
        Dim strID As String = CStr(TestDb.Query("SELECT UNAUTHID FROM FRW_tUnAuth WHERE SCRMNVAL = 'FD1'").Rows(0)(0))
        Dim arrRet() As String = New OM_FixedDepositForOtherbank().FnFetchFrmDB(Req("U", "U2", "FD1", "HDU_PK_ID=" & strID))
        Assert.Equal("-1", arrRet(0))
        Assert.Equal("Canara Bank", TestDb.Field(arrRet(1), "NameOfBank"))
    End Sub

    <Fact>
    Public Sub Delete_RemovesTheDeposit()
        TestDb.Fresh()
        Saved("FD1")
        ' The maker deletes the deposit directly. P002 is expected, and the stored row is gone.
        Dim arrRet() As String = New OM_FixedDepositForOtherbank().FnDeleteFrmDB(Req("D", "U1", "FD1"))
        Assert.Equal("P002", TestDb.MsgIds(arrRet(1)))
        Assert.Equal(0, Deposit("FD1").Rows.Count)
    End Sub

    <Fact>
    Public Sub ListItem_ListsTheDeposits()
        TestDb.Fresh()
        ' The list SQL is stored under purpose FixedDepOtrBanks, the same purpose passed to
        ' FnRtnListItem. The result is expected to contain the saved bank name.
        TestDb.Execute("INSERT INTO GEN_tListItem (Purpose, ListSQL) VALUES ('FixedDepOtrBanks', 'SELECT AcctNo, NameOfBank FROM INT_tFixedDepOtrBanks')")
        Saved("FD1")
        Assert.Contains("Canara Bank", New OM_FixedDepositForOtherbank().FnRtnListItem("FixedDepOtrBanks", Req("N", "U1", "")))
    End Sub

    <Fact>
    Public Sub UIEvent_SendsTheInterestParameterScript()
        TestDb.Fresh()
        ' A Click on BTNIntParam is expected to answer with a value in evOMSplValue that names
        ' IntParam.aspx.
        Dim arrRet() As String = New OM_FixedDepositForOtherbank().FnCallFrmUIEvent(Req("N", "U1", "FD1"), "BTNIntParam", "Click")
        Assert.Equal("-1", arrRet(0))
        Assert.Contains("IntParam.aspx", TestDb.Field(arrRet(1), "evOMSplValue"))
    End Sub

    <Fact>
    Public Sub TaskGroupPB_ShowsTheOverdueInterestLabelWhenAsked()
        ' Works on an in-memory DataSet without the database. FntaskMember runs first on the empty
        ' TBLOMTASK and leaves one row there, as the TaskGroup test below shows, so the group's
        ' row is read at index 1.
        Dim ds As New DataSet
        ds.ReadXml(New IO.StringReader("<R><TBLCONTROL><IsODReq>Y</IsODReq></TBLCONTROL></R>"))
        ds.Tables.Add("TBLOMTASK")
        Dim objOM As New OM_FixedDepositForOtherbank()
        objOM.FntaskMember(ds, "", "")
        objOM.FntaskgroupPB(ds)
        Assert.Equal("LBLODInterest", CStr(ds.Tables("TBLOMTASK").Rows(1)("CTLID")))
        Assert.Equal("n", CStr(ds.Tables("TBLOMTASK").Rows(1)("ROWHIDE")))
    End Sub

    <Fact>
    Public Sub ChildApproval_LeavesTheCallersResultAsItIs()
        Dim ds As New DataSet
        ' The inputs are status "-1" and an <x/> reply. The method is expected to return Nothing
        ' and leave all three elements as they were, and Assert.Equal compares the arrays element
        ' by element.
        ds.ReadXml(New IO.StringReader("<R><CUS_tCusMst><BrID>001</BrID></CUS_tCusMst><CUS_tShrAcctMst><PrdID>P1</PrdID><AcctID>A1</AcctID></CUS_tShrAcctMst></R>"))
        Dim arrLcl() As String = {"-1", "<x/>", ""}
        Assert.Null(New OM_FixedDepositForOtherbank().FnChkChildApproval("U", ds, arrLcl))
        Assert.Equal({"-1", "<x/>", ""}, arrLcl)
    End Sub

    <Fact>
    Public Sub TaskMember_ShowsTheMemberFieldsReadOnly()
        Dim ds As New DataSet
        ' The TBLOMTASK table read from this XML holds one row with an empty CTLID. With
        ' WhetherRepatriate set to Yes, the repatriation country control is expected to be shown
        ' (VISIBLE y) but not enabled (ENABLE n).
        ds.ReadXml(New IO.StringReader("<R><CUS_tShrAcctMst><WhetherRepatriate>Yes</WhetherRepatriate></CUS_tShrAcctMst><TBLOMTASK><CTLID /></TBLOMTASK></R>"))
        Call New OM_FixedDepositForOtherbank().FntaskMember(ds, "Mem", "U")
        Dim drRows() As DataRow = ds.Tables("TBLOMTASK").Select("CTLID = 'TXTRepatriateCountry'")
        Assert.Equal("y", CStr(drRows(0)("VISIBLE")))
        Assert.Equal("n", CStr(drRows(0)("ENABLE")))
    End Sub

    <Fact>
    Public Sub Task_ForAnIndividual_ShowsTheFieldsReadOnly()
        Dim ds As New DataSet
        ds.Tables.Add("TBLOMTASK")
        Dim objOM As New OM_FixedDepositForOtherbank()
        objOM.FntaskMember(ds, "", "")
        ' With "U" and "I" (the individual case the test name refers to), the row after
        ' FntaskMember's is expected to be both visible and read-only.
        objOM.Fntask(ds, "U", "I")
        Assert.Equal("y", CStr(ds.Tables("TBLOMTASK").Rows(1)("VISIBLE")))
        Assert.Equal("y", CStr(ds.Tables("TBLOMTASK").Rows(1)("READONLY")))
    End Sub

    <Fact>
    Public Sub TaskGroup_WithoutANewRow_OverwritesTheLastRow()
        Dim ds As New DataSet
        ds.Tables.Add("TBLOMTASK")
        Dim objOM As New OM_FixedDepositForOtherbank()
        objOM.FntaskMember(ds, "", "")
        ' The 'n'c flag asks for no new row, so the call rewrites the single row FntaskMember left
        ' instead of appending one, and the count stays 1.
        objOM.FnTaskGroup(ds, "TXTAcctNo", "n"c)
        Assert.Equal(1, ds.Tables("TBLOMTASK").Rows.Count)
        Assert.Equal("TXTAcctNo", CStr(ds.Tables("TBLOMTASK").Rows(0)("CTLID")))
    End Sub

    <Fact>
    Public Sub BrValidation_ReportsTheBrokenRulesUnlessOverriddenOrForAnotherOperation()
        TestDb.Fresh()
        ' Two rules are defined for menu M1. The first, sequence 1 with no operation, fires when
        ' the amount exceeds 1000000 and ends in 'Y'. The second, sequence 2, applies only to NC
        ' and ends in 'N'.
        TestDb.Execute("INSERT INTO GEN_tBRRule VALUES ('M1', '', '1', 'SELECT CAST(@DepositAmt AS REAL) > 1000000', 'V002', 'TBLCONTROL', 'DepositAmt', 'Y')")
        TestDb.Execute("INSERT INTO GEN_tBRRule VALUES ('M1', 'NC', '2', 'SELECT @NameOfBank = ''''', 'V001', 'TBLCONTROL', 'NameOfBank', 'N')")
        ' The request is wrapped in a MAINTAG root, and each reply is wrapped in <M> before MsgIds
        ' reads it, because element 1 here holds a run of messages with no single root.
        Dim strXml As String = "<MAINTAG>" & Req("NC", "U1", "FD1", "DepositAmt=2500000") & "</MAINTAG>"
        Dim objBR As New WELNONO.BRValidation.ClsBRValidation
        ' With the override argument False, both rules fire for the 2500000 amount. They are
        ' reported in sequence order as V002,V001, and the caption map turns DepositAmt into
        ' "Deposit amount is not valid.".
        Dim arrRet() As String = objBR.FnBrValidation("M1", strXml, "NC", "BRV", "en-US", False, "<C><TBLCONTROL><DepositAmt>Deposit amount</DepositAmt></TBLCONTROL></C>", "", "U1", "", "")
        Assert.Equal("0", arrRet(0))
        Assert.Equal("V002,V001", TestDb.MsgIds("<M>" & arrRet(1) & "</M>"))
        Assert.Contains("Deposit amount is not valid.", arrRet(1))
        ' With the override argument True, only the 'Y' rule is dropped, leaving V001. Under MC
        ' the NC-only rule no longer applies either, so the status is "-1".
        Assert.Equal("V001", TestDb.MsgIds("<M>" & objBR.FnBrValidation("M1", strXml, "NC", "BRV", "en-US", True, "", "", "U1", "", "")(1) & "</M>"))
        Assert.Equal("-1", objBR.FnBrValidation("M1", strXml, "MC", "BRV", "en-US", True, "", "", "U1", "", "")(0))
    End Sub

    <Fact>
    Public Sub SeqNoGen_GivesOneOnTheFirstCall()
        TestDb.Fresh()
        ' On a fresh database, the first number of the AcctNo sequence is "1".
        Assert.Equal("1", New OM_FixedDepositForOtherbank().FnSeqNoGen("SEQ", "AcctNo", ""))
    End Sub

End Class
