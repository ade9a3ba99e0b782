Imports WELNONO.OM_INTACCTS

''' <summary>Foreclosure register: the tests of a record register with the messages of its screen.</summary>
Public Class OM_FORECLOTests
    Inherits RecordRegisterTests

    Public Sub New()
        ' The expectations are: save P020, modification P001, approval P003, refused view status
        ' "0", and FnInitPage filling OprBrID with 001. The record lives in CRT_tForeclosure, with
        ' Nam_Of_Borrower as the checked field.
        MyBase.New(Function() New OM_FORECLO, "FORECLO", "CRT_tForeclosure", "SI_No", "Nam_Of_Borrower", "SINOFC", "P020 P001 P003 0 OprBrID 001",
            "<CRT_tForeclosure><SI_No>{0}</SI_No><LANo>LA7</LANo><Branch_ID>{3}</Branch_ID><Nam_Of_Product>Housing</Nam_Of_Product><AccNo>HL-44</AccNo>" &
            "<Nam_Of_Borrower>{1}</Nam_Of_Borrower><Amt_Sanctioned>500000</Amt_Sanctioned><Amt_OutStanding>120000</Amt_OutStanding><As_On_Date>2026-12-01</As_On_Date>" &
            "<Tot_OverDues>0</Tot_OverDues><Pri_Int_Penalty>0</Pri_Int_Penalty><Others>0</Others><Per_Given_On>2026-12-02</Per_Given_On></CRT_tForeclosure>" &
            "<TBLCONTROL><OprBrID></OprBrID></TBLCONTROL><TBLCONTROLDEF><HDU_PK_ID>{2}</HDU_PK_ID></TBLCONTROLDEF>")
    End Sub

    ''' <summary>
    ''' Turns off the inherited V001 check, so a foreclosure view without a serial number is not
    ''' tested.
    ''' </summary>
    Protected Overrides ReadOnly Property ChecksKey As Boolean = False

    <Fact>
    Public Sub FetchForModify_UnknownSerialNumberIsRefused()
        ' A fetch for modification of unknown serial 9 gives status "0" with V194.
        Assert.Equal("0 V194", ModifyRefusal())
    End Sub

    <Fact>
    Public Sub Modify_UnknownSerialNumberAnswersWithError()
        ' Modifying unknown serial 9 answers E001 rather than a success message.
        Assert.Equal("E001", TestDb.MsgIds(Save("MC", "MAKER", "9")(1)))
    End Sub

    <Fact>
    Public Sub Approve_ByTheMakerIsRefused()
        Assert.Equal("P014 N", ApproveByMaker())
    End Sub

    <Fact>
    Public Sub View_ShowsTheAmountOutstanding()
        ' Viewed blanks Amt_OutStanding in the request, so the 120000 in the reply comes from the
        ' stored record.
        Assert.Equal("120000", Viewed("Amt_OutStanding", "120000"))
    End Sub

    <Fact>
    Public Sub Approve_ClearsTheQueue()
        Save("NC", "MAKER")
        ' Once the checker approves, no queue entry remains.
        Save("A", "CHECKER")
        Assert.Equal(0, TestDb.Query("SELECT * FROM FRW_tUnAuth").Rows.Count)
    End Sub

    <Fact>
    Public Sub CustomerTypeEvent_LaysOutTheMemberFields()
        ' Choosing a member customer type lays out controls that include CBOEducation.
        Assert.Contains("CBOEducation", CustomerTypeEvent())
    End Sub

End Class

''' <summary>
''' The tests of a credit register screen, driven as the front end drives it: a new component for each
''' call, a request string, then the reply and the register's rows are checked. Each test gets a fresh
''' database with branch 001. Saves are made by "MAKER", approvals by "CHECKER". The tables XML takes the
''' key {0}, the checked field {1}, the queue entry id {2} and the branch {3}.
''' </summary>
Public MustInherit Class CreditRegisterTests
    Private ReadOnly fnNew As Func(Of Object)
    ''' <summary>
    ''' strMenu doubles as the menu id of each request and the MNUID of queue rows; strField is the
    ''' column the tests compare with "first" and "second".
    ''' </summary>
    Protected ReadOnly strMenu, strField As String
    ''' <summary>
    ''' strTables is a format string filled by Req, and strQueueKey is the SCRMNVAL expected for
    ''' record 1.
    ''' </summary>
    Private ReadOnly strTable, strKey, strSeq, strTables, strQueueKey As String
    ''' <summary>
    ''' The six expected values split from strExpect: save, modification and approval messages,
    ''' refused view status, then an InitPage field name and its value.
    ''' </summary>
    Private ReadOnly arrExpect() As String

    ''' <summary>strExpect: the messages of a save, a modification and an approval, the status of a refused view, then the field FnInitPage fills and its value.</summary>
    Protected Sub New(ByVal fnComponent As Func(Of Object), ByVal strMenuID As String, ByVal strDBTable As String, ByVal strKeyCol As String, ByVal strFieldCol As String,
                      ByVal strSeqPurpose As String, ByVal strExpect As String, ByVal strTablesXml As String, Optional ByVal strQueueKeyOf1 As String = "1")
        fnNew = fnComponent
        strMenu = strMenuID
        strTable = strDBTable
        strKey = strKeyCol
        strField = strFieldCol
        strSeq = strSeqPurpose
        arrExpect = strExpect.Split(" "c)
        strTables = strTablesXml
        strQueueKey = strQueueKeyOf1
        ' Each test gets a fresh database with branch 001 "Main branch", which the list item test
        ' reads back.
        TestDb.Fresh()
        TestDb.Execute("INSERT INTO GEN_tBranch (BrID, BrName) VALUES ('001', 'Main branch')")
    End Sub

    ''' <summary>Whether a view first checks that the serial number is given (V001).</summary>
    Protected Overridable ReadOnly Property ChecksKey As Boolean = True

    ''' <summary>Calls an entry of a new component.</summary>
    Protected Function Run(ByVal strEntry As String, ByVal ParamArray arrArgs() As Object) As Object
        ' A new component per call means no state carries over between calls inside the component;
        ' only the database links one step to the next.
        Return CallByName(fnNew(), strEntry, CallType.Method, arrArgs)
    End Function

    Protected Function Req(ByVal strTag As String, ByVal strUser As String, Optional ByVal strSlNo As String = "1", Optional ByVal strValue As String = "first",
                           Optional ByVal strPK As String = "0", Optional ByVal strBranch As String = "001") As String
        ' Fills {0} serial, {1} checked field value, {2} queue entry id and {3} branch, and passes
        ' strMenu for both menu arguments of the request.
        Return TestDb.Request(strTag, strUser, String.Format(strTables, strSlNo, strValue, strPK, strBranch), strMenu, strMenu)
    End Function

    Protected Function Save(ByVal strTag As String, ByVal strUser As String, Optional ByVal strSlNo As String = "1", Optional ByVal strValue As String = "first",
                            Optional ByVal strBranch As String = "001") As String()
        ' Saves always send queue id "0", so approval and rejection must find the queued entry by
        ' some route other than HDU_PK_ID.
        Return Run("FnSetToDB", Req(strTag, strUser, strSlNo, strValue, "0", strBranch), "")
    End Function

    ''' <summary>A fetch with the checked field blank, so what the reply shows comes from the server.</summary>
    Protected Function Fetch(ByVal strTag As String, Optional ByVal strSlNo As String = "1", Optional ByVal strPK As String = "0") As String()
        ' The fetch runs as CHECKER with the checked field blank, so any value in the reply comes
        ' from the server.
        Return Run("FnFetchFrmDB", Req(strTag, "CHECKER", strSlNo, "", strPK), False)
    End Function

    ''' <summary>A column of record 1.</summary>
    Protected Function Stored(ByVal strCol As String) As String
        ' Reads only the row keyed '1'. Rows(0) throws when that row is missing, so callers must
        ' save record 1 first.
        Return CStr(TestDb.Query("SELECT " & strCol & " FROM " & strTable & " WHERE " & strKey & " = '1'").Rows(0)(0))
    End Function

    ''' <summary>What a view of saved record 1 shows in that column, the request holding the column blank.</summary>
    Protected Function Viewed(ByVal strCol As String, ByVal strSaved As String) As String
        Save("NC", "MAKER")
        ' Removes the saved value from the request: with Amt_OutStanding and 120000,
        ' "<Amt_OutStanding>120000<" becomes "<Amt_OutStanding><". strSaved must match the XML
        ' text exactly for the blanking to happen.
        Dim strReq As String = Req("V", "CHECKER", "1", "").Replace("<" & strCol & ">" & strSaved & "<", "<" & strCol & "><")
        Return TestDb.Field(Run("FnFetchFrmDB", strReq, False)(1), strCol)
    End Function

    ''' <summary>The status and messages of a fetch for modification of an unknown serial number.</summary>
    Protected Function ModifyRefusal() As String
        Dim arrRet() As String = Fetch("M", "9")
        ' Gives status and ids as one string, such as "0 V194".
        Return arrRet(0) & " " & TestDb.MsgIds(arrRet(1))
    End Function

    ''' <summary>The messages of an approval by the maker of record 1, and its Approve column after it.</summary>
    Protected Function ApproveByMaker() As String
        Save("NC", "MAKER")
        ' Gives ids then Approve, such as "P014 N" when the approval is refused and the record
        ' stays unapproved.
        Return TestDb.MsgIds(Save("A", "MAKER")(1)) & " " & Stored("Approve")
    End Function

    ''' <summary>The controls laid out when a member customer type is chosen.</summary>
    Protected Function CustomerTypeEvent() As List(Of String)
        ' A member customer of branch 001 with share product SH1. TBLOMTASK carries one
        ' placeholder row for the screen to lay out controls into.
        Dim strCus As String = "<CUS_tCusMst><BrID>001</BrID><ConstCode></ConstCode><CustomerType>Member</CustomerType></CUS_tCusMst>" &
            "<CUS_tShrAcctMst><PrdID>SH1</PrdID><WhetherRepatriate>No</WhetherRepatriate></CUS_tShrAcctMst><TBLOMTASK><CTLID>x</CTLID></TBLOMTASK>"
        Dim arrRet() As String = Run("FnCallFrmUIEvent", TestDb.Request("N", "MAKER", strCus), "CBOCustomerType", "Change", False)
        ' Returns every CTLID in the reply, so callers can check which controls were laid out.
        Return XElement.Parse(arrRet(1)).Descendants("CTLID").Select(Function(x) x.Value).ToList()
    End Function

    <Fact>
    Public Sub InitPage_FillsTheScreen()
        Dim arrRet() As String = Run("FnInitPage", Req("N", "MAKER"), False)
        Assert.Equal("-1", arrRet(0))
        ' arrExpect(4) names the field and arrExpect(5) holds its value, such as OprBrID filled
        ' with 001.
        Assert.Equal(arrExpect(5), TestDb.Field(arrRet(1), arrExpect(4)))
    End Sub

    <Fact>
    Public Sub NewRecord_ShowsTheNextSerialNumber()
        ' A blank serial on an empty table gives 1 as the next number.
        Dim arrRet() As String = Fetch("N", "")
        Assert.Equal("-1", arrRet(0))
        Assert.Equal("1", TestDb.Field(arrRet(1), strKey))
    End Sub

    <Fact>
    Public Sub SaveNew_StoresTheRecordAndQueuesItForApproval()
        Assert.Equal(arrExpect(0), TestDb.MsgIds(Save("NC", "MAKER")(1)))
        Assert.Equal("first", Stored(strField))
        Assert.Equal("N", Stored("Approve"))
        ' The queue row is matched on menu, SCRMNVAL equal to strQueueKey and status U, and
        ' exactly one must exist.
        Assert.Equal(1, TestDb.Query("SELECT * FROM FRW_tUnAuth WHERE MNUID = @M AND SCRMNVAL = @K AND STATUS = 'U'", "@M", strMenu, "@K", strQueueKey).Rows.Count)
    End Sub

    <Fact>
    Public Sub View_ShowsTheSavedRecord()
        Save("NC", "MAKER")
        Dim arrRet() As String = Fetch("V")
        Assert.Equal("-1", arrRet(0))
        Assert.Equal("first", TestDb.Field(arrRet(1), strField))
    End Sub

    <Fact>
    Public Sub View_UnknownSerialNumberIsRefused()
        ' The refused view's status differs by register: "0" for foreclosure, "1" for delegation.
        ' P019 is common to both.
        Dim arrRet() As String = Fetch("V", "9")
        Assert.Equal(arrExpect(3), arrRet(0))
        Assert.Equal("P019", TestDb.MsgIds(arrRet(1)))
    End Sub

    <Fact>
    Public Sub View_WithoutASerialNumberIsRefused()
        ' Skipped when ChecksKey is False; otherwise a view with no serial must give "0 V001".
        If Not ChecksKey Then Return
        Dim arrRet() As String = Fetch("V", "")
        Assert.Equal("0 V001", arrRet(0) & " " & TestDb.MsgIds(arrRet(1)))
    End Sub

    <Fact>
    Public Sub FetchForModify_LoadsTheRecord()
        Save("NC", "MAKER")
        Dim arrRet() As String = Fetch("M")
        Assert.Equal("-1", arrRet(0))
        Assert.Equal("first", TestDb.Field(arrRet(1), strField))
    End Sub

    <Fact>
    Public Sub Modify_ChangesTheRecordAndTheQueuedCopy()
        Save("NC", "MAKER")
        Assert.Equal(arrExpect(1), TestDb.MsgIds(Save("MC", "MAKER", "1", "second")(1)))
        Assert.Equal("second", Stored(strField))
        ' The modification also rewrites the pending queued copy, so an approver would see
        ' "second".
        Assert.Contains("second", CStr(TestDb.Query("SELECT SCRXML FROM FRW_tUnAuth WHERE STATUS = 'U'").Rows(0)(0)))
    End Sub

    <Fact>
    Public Sub Approve_ByAnotherUserApprovesTheRecord()
        Save("NC", "MAKER")
        Assert.Equal(arrExpect(2), TestDb.MsgIds(Save("A", "CHECKER")(1)))
        Assert.Equal("Y", Stored("Approve"))
    End Sub

    <Fact>
    Public Sub FetchQueued_ShowsTheQueuedCopy()
        Save("NC", "MAKER")
        Dim strPK As String = CStr(TestDb.Query("SELECT UNAUTHID FROM FRW_tUnAuth").Rows(0)(0))
        ' Tag U with the UNAUTHID opens the queued copy rather than the stored record.
        Dim arrRet() As String = Fetch("U", "1", strPK)
        Assert.Equal("-1", arrRet(0))
        Assert.Equal("first", TestDb.Field(arrRet(1), strField))
    End Sub

    <Fact>
    Public Sub ListItem_ListsTheBranches()
        Assert.Equal("Main branch", TestDb.Field(CStr(Run("FnRtnListItem", "Branch", Req("V", "MAKER"))), "BrName"))
    End Sub

    <Fact>
    Public Sub SeqNoGen_StartsANewSequenceAtOne()
        ' Asks for the first number of a new sequence id, TESTSEQ, under this register's sequence
        ' purpose.
        Assert.Equal("1", CStr(Run("FnSeqNoGen", "TESTSEQ", strSeq, "", "", "")))
    End Sub

    <Fact>
    Public Sub TaskGroup_AppendsOrOverwritesTheLastRow()
        Dim ds As New DataSet
        ds.Tables.Add("TBLOMTASK")
        ' Builds TBLOMTASK with the seven columns FnTaskGroup fills.
        For Each strCol As String In {"CTLID", "ENABLE", "VISIBLE", "READONLY", "ROWHIDE", "CLEARCTL", "FOCUSTOCTRL"}
            ds.Tables(0).Columns.Add(strCol)
        Next
        Dim objScreen As Object = fnNew()
        ' The first call appends the TXTA row. The second call, with its defaults, writes TXTB
        ' over that last row instead of adding one, leaving a single row.
        objScreen.FnTaskGroup(ds, "TXTA", "y"c, "y"c, ChrW(0), ChrW(0), ChrW(0), Nothing, True)
        objScreen.FnTaskGroup(ds, "TXTB", "n"c)
        Assert.Equal(1, ds.Tables(0).Rows.Count)
        Assert.Equal("TXTB", CStr(ds.Tables(0).Rows(0)("CTLID")))
    End Sub

    <Fact>
    Public Sub ChkChildApproval_KeepsTheRefusalPassedIn()
        Dim ds As New DataSet
        ds.ReadXml(New IO.StringReader("<D><CUS_tCusMst><BrID>001</BrID></CUS_tCusMst><CUS_tShrAcctMst><PrdID>SH1</PrdID><AcctID>7</AcctID></CUS_tShrAcctMst></D>"))
        ' arrFlag arrives already set to "0" with a message. After the check it is still "0", so a
        ' refusal passed in is not reset.
        Dim arrFlag() As String = {"0", "<MESSAGE/>", ""}
        fnNew().FnChkChildApproval("TESTCHK", ds, arrFlag)
        Assert.Equal("0", arrFlag(0))
    End Sub

End Class

''' <summary>Registers whose reject and delete act on the stored record.</summary>
Public MustInherit Class RecordRegisterTests
    Inherits CreditRegisterTests

    Protected Sub New(ByVal fnComponent As Func(Of Object), ByVal strMenuID As String, ByVal strDBTable As String, ByVal strKeyCol As String, ByVal strFieldCol As String,
                      ByVal strSeqPurpose As String, ByVal strExpect As String, ByVal strTablesXml As String)
        MyBase.New(fnComponent, strMenuID, strDBTable, strKeyCol, strFieldCol, strSeqPurpose, strExpect, strTablesXml)
    End Sub

    <Fact>
    Public Sub SaveNew_TakenSerialNumberIsNotSaved()
        Save("NC", "MAKER")
        ' A second NC under serial 1 answers with resource P006's text and leaves the stored
        ' "first" unchanged.
        Dim arrRet() As String = Save("NC", "MAKER", "1", "second")
        Assert.Equal(New WELNONOFRW.FRW.TTDeveloper.StrManip().FNReadResource("P006"), TestDb.Field(arrRet(1), "MSGTEXT"))
        Assert.Equal("first", Stored(strField))
    End Sub

    <Fact>
    Public Sub Reject_MarksTheRecord()
        Save("NC", "MAKER")
        Assert.Equal("P004", TestDb.MsgIds(Save("R", "CHECKER")(1)))
        Assert.Equal("R", Stored("Approve"))
    End Sub

    <Fact>
    Public Sub Reject_UnknownSerialNumberAnswersWithError()
        ' Rejecting unknown serial 9 answers E001.
        Assert.Equal("E001", TestDb.MsgIds(Save("R", "CHECKER", "9")(1)))
    End Sub

    <Fact>
    Public Sub Delete_RemovesTheRecord()
        Save("NC", "MAKER")
        ' The first delete removes record 1 with P002. A second delete finds nothing and answers
        ' E001.
        Assert.Equal("P002", TestDb.MsgIds(Run("FnDeleteFrmDB", Req("D", "MAKER"), False)(1)))
        Assert.Equal("E001", TestDb.MsgIds(Run("FnDeleteFrmDB", Req("D", "MAKER"), False)(1)))
    End Sub

End Class

''' <summary>Registers whose reject acts on the queued entry and whose delete clears a customer's queued entries.</summary>
Public MustInherit Class QueueRegisterTests
    Inherits CreditRegisterTests

    Protected Sub New(ByVal fnComponent As Func(Of Object), ByVal strMenuID As String, ByVal strDBTable As String, ByVal strFieldCol As String,
                      ByVal strSeqPurpose As String, ByVal strExpect As String, ByVal strTablesXml As String, Optional ByVal strQueueKeyOf1 As String = "1")
        ' These registers always key on SI_No, and strQueueKeyOf1 lets a register whose SCRMNVAL
        ' is not plain "1" set what the queue check expects.
        MyBase.New(fnComponent, strMenuID, strDBTable, "SI_No", strFieldCol, strSeqPurpose, strExpect, strTablesXml, strQueueKeyOf1)
    End Sub

    <Fact>
    Public Sub SaveNew_TakenSerialNumberFailsAndKeepsTheQueuedCopy()
        Save("NC", "MAKER")
        ' A second save under a taken serial throws instead of replying. The stored record and the
        ' pending queued copy both still hold "first".
        Assert.ThrowsAny(Of Exception)(Function() Save("NC", "MAKER", "1", "second"))
        Assert.Equal("first", Stored(strField))
        Assert.DoesNotContain("second", CStr(TestDb.Query("SELECT SCRXML FROM FRW_tUnAuth WHERE STATUS = 'U'").Rows(0)(0)))
    End Sub

    <Fact>
    Public Sub Modify_UnknownSerialNumberIsNotReportedAsModified()
        Dim arrRet() As String = Save("MC", "MAKER", "9")
        ' Modifying unknown serial 9 gives status "0" with no message ids at all, hence "0 " with
        ' a trailing space.
        Assert.Equal("0 ", arrRet(0) & " " & TestDb.MsgIds(arrRet(1)))
    End Sub

    <Fact>
    Public Sub Reject_MarksTheQueuedEntryRejected()
        Save("NC", "MAKER")
        Assert.Equal("P004", TestDb.MsgIds(Save("R", "CHECKER")(1)))
        Assert.Equal(1, TestDb.Query("SELECT * FROM FRW_tUnAuth WHERE STATUS = 'R'").Rows.Count)
    End Sub

    <Fact>
    Public Sub Reject_WithNothingPendingAnswersWithErrorAndLeavesOtherEntries()
        Save("NC", "MAKER")
        Save("R", "CHECKER")
        Dim strXml As String = CStr(TestDb.Query("SELECT SCRXML FROM FRW_tUnAuth").Rows(0)(0))
        ' The only entry is already rejected, so rejecting serial 9 finds nothing pending and
        ' answers E002, leaving that entry's SCRXML unchanged.
        Assert.Equal("E002", TestDb.MsgIds(Save("R", "CHECKER", "9")(1)))
        Assert.Equal(strXml, CStr(TestDb.Query("SELECT SCRXML FROM FRW_tUnAuth").Rows(0)(0)))
    End Sub

    <Fact>
    Public Sub Delete_RemovesTheQueuedEntriesOfTheCustomer()
        Dim objUnAuth As New WELNONOFRW.FRW.TTUnAuthorized.TTUnAuthorized
        ' Queues an entry for customer C9 at branch 001 through the framework's queue component on
        ' connection TESTQ, then closes that connection before the screen runs.
        objUnAuth.FnInsertUnAuth("TESTQ", strMenu, "001|C9", "001", "C9", "MAKER", "2026-12-14", "<DETAIL/>")
        Call New TTDataAccess.FRW.TTDataAccess.DAComCon().FuncCloseConnection("TESTQ")
        ' The delete request names customer C9 of branch 001. Afterwards the queue is empty, so
        ' that customer's queued entries are removed.
        Dim arrRet() As String = Run("FnDeleteFrmDB", TestDb.Request("D", "MAKER", "<CUS_tCusMst><BrId>001</BrId><CusID>C9</CusID><MemLName>Rao</MemLName></CUS_tCusMst>" &
            "<TBLCONTROL><ScrMVal></ScrMVal><MnuID></MnuID></TBLCONTROL><TBLCONTROLDEF><HDU_PK_ID>0</HDU_PK_ID></TBLCONTROLDEF>", strMenu, strMenu), False)
        Assert.Equal("-1", arrRet(0))
        Assert.Equal("P002", TestDb.MsgIds(arrRet(1)))
        Assert.Equal(0, TestDb.Query("SELECT * FROM FRW_tUnAuth").Rows.Count)
    End Sub

End Class
