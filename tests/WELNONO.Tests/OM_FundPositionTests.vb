Imports WELNONO.OM_INTACCTS

''' <summary>
''' Tests drive OM_FundPosition with TestDb.Request around the XML that Fund builds. "maker" saves,
''' "checker" approves or rejects, and each database test starts from TestDb.Fresh.
''' </summary>
Public Class OM_FundPositionTests

    ''' <summary>
    ''' Builds TBLCONTROL and TBLCONTROLDEF for one fund position. With the defaults, EduAid 50 +
    ''' MdAid 30 + Others 20 add up to FndAltd 100, which the saves rely on. strKey fills HDU_PK_ID
    ''' for queued fetches.
    ''' </summary>
    Private Shared Function Fund(ByVal strSlNo As String, Optional ByVal strYear As String = "2026", Optional ByVal strAllotted As String = "100", Optional ByVal strOthers As String = "20", Optional ByVal strKey As String = "0") As String
        Return "<TBLCONTROL><Slno>" & strSlNo & "</Slno><FnYr>" & strYear & "</FnYr><FndAltd>" & strAllotted & "</FndAltd><EduAid>50</EduAid><MdAid>30</MdAid><Others>" & strOthers &
            "</Others><Remarks>Year plan</Remarks><OprBrID>001</OprBrID></TBLCONTROL><TBLCONTROLDEF><HDU_PK_ID>" & strKey & "</HDU_PK_ID></TBLCONTROLDEF>"
    End Function

    ''' <summary>
    ''' Saves as "maker" with NC. Passing a different strYear lets a second serial number be stored
    ''' alongside the first.
    ''' </summary>
    Private Shared Function Save(ByVal strSlNo As String, Optional ByVal strYear As String = "2026") As String()
        Return New OM_FundPosition().FnSetToDB(TestDb.Request("NC", "maker", Fund(strSlNo, strYear)), False)
    End Function

    <Fact>
    Public Sub InitPage_SetsOperatingBranch()
        TestDb.Fresh()
        ' Fund sends OprBrID 001, yet the reply is expected to carry 007, the branch given to
        ' TestDb.Request.
        Dim arrRet() As String = New OM_FundPosition().FnInitPage(TestDb.Request("N", "u1", Fund(""), strBr:="007"))
        Assert.Equal("-1", arrRet(0))
        Assert.Equal("007", TestDb.Field(arrRet(1), "OprBrID"))
    End Sub

    <Fact>
    Public Sub New_GivesNextSerialNumber()
        TestDb.Fresh()
        Dim arrRet() As String = New OM_FundPosition().FnFetchFrmDB(TestDb.Request("N", "u1", Fund("")))
        Assert.Equal("-1", arrRet(0))
        Assert.Equal("1", TestDb.Field(arrRet(1), "Slno"))
    End Sub

    <Fact>
    Public Sub Save_StoresFundPositionAndQueuesIt()
        TestDb.Fresh()
        Dim arrRet() As String = Save("1")
        Assert.Equal("-1", arrRet(0))
        Assert.Equal("P006", TestDb.MsgIds(arrRet(1)))
        ' A new save is expected to store Approve as N. It should also queue one row under menu M1
        ' whose SCRMNVAL is the serial number.
        Dim dt As DataTable = TestDb.Query("SELECT FnYr, FndAltd, Approve FROM HO_tFundPosition WHERE SlNo = '1'")
        Assert.Equal("2026", CStr(dt.Rows(0)("FnYr")))
        Assert.Equal("N", CStr(dt.Rows(0)("Approve")))
        Assert.Equal("1", CStr(TestDb.Query("SELECT SCRMNVAL FROM FRW_tUnAuth WHERE MNUID = 'M1'").Rows(0)(0)))
    End Sub

    <Fact>
    Public Sub Save_YearTaken_IsRefused()
        TestDb.Fresh()
        ' A second serial for the same year 2026 is refused with a text message rather than an id,
        ' and no second row is stored.
        Save("1")
        Dim arrRet() As String = Save("2")
        Assert.Equal("0", arrRet(0))
        Assert.Equal("Financial Year Already Exists", TestDb.MsgIds(arrRet(1)))
        Assert.Equal(1, TestDb.Query("SELECT * FROM HO_tFundPosition").Rows.Count)
    End Sub

    <Fact>
    Public Sub Save_NumberTaken_IsRefused()
        TestDb.Fresh()
        ' Reusing serial 1 with year 2027 is refused with E001, and the stored year stays 2026.
        Save("1")
        Dim arrRet() As String = Save("1", "2027")
        Assert.Equal("0", arrRet(0))
        Assert.Equal("E001", TestDb.MsgIds(arrRet(1)))
        Assert.Equal("2026", CStr(TestDb.Query("SELECT FnYr FROM HO_tFundPosition WHERE SlNo = '1'").Rows(0)(0)))
    End Sub

    <Fact>
    Public Sub Save_SplitNotTallying_IsRefused()
        TestDb.Fresh()
        ' Lowering Others to 10 makes the split 50 + 30 + 10 = 90 against FndAltd 100. The save is
        ' refused, and nothing is stored or queued.
        Dim arrRet() As String = New OM_FundPosition().FnSetToDB(TestDb.Request("NC", "maker", Fund("1", strOthers:="10")), False)
        Assert.Equal("0", arrRet(0))
        Assert.Equal("Amount Does not Tally", TestDb.MsgIds(arrRet(1)))
        Assert.Equal(0, TestDb.Query("SELECT * FROM HO_tFundPosition").Rows.Count)
        Assert.Equal(0, TestDb.Query("SELECT * FROM FRW_tUnAuth").Rows.Count)
    End Sub

    <Fact>
    Public Sub View_FillsStoredAmounts()
        TestDb.Fresh()
        Save("1")
        ' Year and allotted amount are sent blank, so the 100 and 2026 in the reply are read back
        ' from the stored row.
        Dim arrRet() As String = New OM_FundPosition().FnFetchFrmDB(TestDb.Request("V", "u1", Fund("1", "", "")))
        Assert.Equal("-1", arrRet(0))
        Assert.Equal("100", TestDb.Field(arrRet(1), "FndAltd"))
        Assert.Equal("2026", TestDb.Field(arrRet(1), "FnYr"))
    End Sub

    <Fact>
    Public Sub View_Unknown_IsRefusedWithP019()
        TestDb.Fresh()
        Dim arrRet() As String = New OM_FundPosition().FnFetchFrmDB(TestDb.Request("V", "u1", Fund("9")))
        ' A view of an unknown serial is expected to answer status "1", not "0", together with
        ' P019.
        Assert.Equal("1", arrRet(0))
        Assert.Equal("P019", TestDb.MsgIds(arrRet(1)))
    End Sub

    <Fact>
    Public Sub Modify_Rejected_IsRefused()
        TestDb.Fresh()
        Save("1")
        ' Once the checker has rejected serial 1, fetching it for modify is refused with V194.
        Call New OM_FundPosition().FnSetToDB(TestDb.Request("R", "checker", Fund("1")), False)
        Dim arrRet() As String = New OM_FundPosition().FnFetchFrmDB(TestDb.Request("M", "u1", Fund("1")))
        Assert.Equal("0", arrRet(0))
        Assert.Equal("V194", TestDb.MsgIds(arrRet(1)))
    End Sub

    <Fact>
    Public Sub ModifyConfirm_UpdatesAmounts()
        TestDb.Fresh()
        Save("1")
        ' 50 + 30 + 30 = 110 matches the new FndAltd, so the modify passes the tally and stores
        ' 110.
        Dim arrRet() As String = New OM_FundPosition().FnSetToDB(TestDb.Request("MC", "u1", Fund("1", strAllotted:="110", strOthers:="30")), False)
        Assert.Equal("-1", arrRet(0))
        Assert.Equal("P001", TestDb.MsgIds(arrRet(1)))
        Assert.Equal("110", CStr(TestDb.Query("SELECT FndAltd FROM HO_tFundPosition WHERE SlNo = '1'").Rows(0)(0)))
    End Sub

    <Fact>
    Public Sub ModifyConfirm_YearOfAnother_IsRefused()
        TestDb.Fresh()
        Save("1")
        Save("2", "2027")
        ' Fund("2") takes the default year 2026, which serial 1 already holds. The modify is
        ' refused, and serial 2 keeps 2027.
        Dim arrRet() As String = New OM_FundPosition().FnSetToDB(TestDb.Request("MC", "u1", Fund("2")), False)
        Assert.Equal("0", arrRet(0))
        Assert.Equal("2027", CStr(TestDb.Query("SELECT FnYr FROM HO_tFundPosition WHERE SlNo = '2'").Rows(0)(0)))
    End Sub

    <Fact>
    Public Sub Approve_MarksApproved()
        TestDb.Fresh()
        Save("1")
        Dim arrRet() As String = New OM_FundPosition().FnSetToDB(TestDb.Request("A", "checker", Fund("1")), False)
        Assert.Equal("-1", arrRet(0))
        Assert.Contains("P003", TestDb.MsgIds(arrRet(1)))
        Assert.Equal("Y", CStr(TestDb.Query("SELECT Approve FROM HO_tFundPosition").Rows(0)(0)))
    End Sub

    <Fact>
    Public Sub Approve_ByMaker_IsRefusedWithP014()
        TestDb.Fresh()
        Save("1")
        ' The maker approving their own save is refused with P014, and Approve stays N.
        Dim arrRet() As String = New OM_FundPosition().FnSetToDB(TestDb.Request("A", "maker", Fund("1")), False)
        Assert.Equal("P014", TestDb.MsgIds(arrRet(1)))
        Assert.Equal("N", CStr(TestDb.Query("SELECT Approve FROM HO_tFundPosition").Rows(0)(0)))
    End Sub

    <Fact>
    Public Sub Reject_MarksRejected()
        TestDb.Fresh()
        Save("1")
        Dim arrRet() As String = New OM_FundPosition().FnSetToDB(TestDb.Request("R", "checker", Fund("1")), False)
        Assert.Equal("-1", arrRet(0))
        Assert.Equal("P004", TestDb.MsgIds(arrRet(1)))
        Assert.Equal("R", CStr(TestDb.Query("SELECT Approve FROM HO_tFundPosition").Rows(0)(0)))
    End Sub

    <Fact>
    Public Sub Delete_RemovesFundPosition()
        TestDb.Fresh()
        Save("1")
        Dim arrRet() As String = New OM_FundPosition().FnDeleteFrmDB(TestDb.Request("D", "u1", Fund("1")))
        Assert.Equal("P002", TestDb.MsgIds(arrRet(1)))
        Assert.Equal(0, TestDb.Query("SELECT * FROM HO_tFundPosition").Rows.Count)
    End Sub

    <Fact>
    Public Sub Delete_Unknown_AnswersE001()
        TestDb.Fresh()
        ' Deleting serial 9, which was never saved, answers E001.
        Dim arrRet() As String = New OM_FundPosition().FnDeleteFrmDB(TestDb.Request("D", "u1", Fund("9")))
        Assert.Equal("E001", TestDb.MsgIds(arrRet(1)))
    End Sub

    <Fact>
    Public Sub QueueView_ReadsQueuedScreen()
        TestDb.Fresh()
        Save("1")
        Dim strID As String = TestDb.Query("SELECT UNAUTHID FROM FRW_tUnAuth").Rows(0)(0).ToString()
        ' The queue row's UNAUTHID goes in as strKey and becomes HDU_PK_ID. Every other field is
        ' blank, yet the stored 100 comes back.
        Dim arrRet() As String = New OM_FundPosition().FnFetchFrmDB(TestDb.Request("U", "checker", Fund("", "", "", "", strID)))
        Assert.Equal("-1", arrRet(0))
        Assert.Equal("100", TestDb.Field(arrRet(1), "FndAltd"))
    End Sub

    <Fact>
    Public Sub UIEvent_OpenStatus_StampsOpenDate()
        TestDb.Fresh()
        ' An INT_tAcctMst table is appended to the request. Setting the status to Open with a
        ' blank AcctOpenDt is expected to run task SelAccOpen and stamp the date 2026-12-14.
        Dim strAcct As String = "<INT_tAcctMst><AcctStatus>Open</AcctStatus><AcctOpenDt></AcctOpenDt><Freezed>N</Freezed></INT_tAcctMst>"
        Dim arrRet() As String = New OM_FundPosition().FnCallFrmUIEvent(TestDb.Request("N", "u1", Fund("") & strAcct), "CBOAcctStatus", "onchange")
        Assert.Equal("SelAccOpen", TestDb.Field(arrRet(1), "evTASKNAME"))
        Assert.Equal("2026-12-14", TestDb.Field(arrRet(1), "AcctOpenDt"))
    End Sub

    <Fact>
    Public Sub ListItem_AccountStatuses()
        TestDb.Fresh()
        Dim strList As String = New OM_FundPosition().FnRtnListItem("ACS", TestDb.Request("N", "u1", Fund("")))
        ' The ACS list is expected to hold exactly two AcctStatus elements.
        Assert.Equal(2, XElement.Parse(strList).Descendants("AcctStatus").Count())
    End Sub

End Class
