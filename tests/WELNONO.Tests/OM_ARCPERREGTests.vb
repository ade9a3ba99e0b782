Imports WELNONO.OM_INTACCTS

''' <summary>
''' The tests shared by the credit register screens, driven as the front end drives them: a new component
''' for each call, a request string, then the reply and the rows are checked. Each test gets a fresh
''' database with branch 001 and product HL. Record "1" is saved by MAKER; CHECKER approves. A screen's
''' tests inherit these with its tables and the field whose value they follow.
''' </summary>
Public MustInherit Class CreditRegisterScreenTests
    ''' <summary>
    ''' This is called once per Run, so each call gets a new component and screen state never
    ''' carries between calls.
    ''' </summary>
    Private ReadOnly fnNew As Func(Of Object)
    Protected ReadOnly Menu, Table, Key, Field, Value1, Value2, KeyPath, SaveMsg, ModifyRefusal As String

    ''' <summary>
    ''' strNames: menu, table, key column, followed field, its saved and modified values, the reply path of a
    ''' new number, the message of a save and the one of a refused fetch for modification.
    ''' </summary>
    Protected Sub New(ByVal fnComponent As Func(Of Object), ByVal strNames As String)
        fnNew = fnComponent
        ' The names must split into at least nine parts in this fixed order, or the indexing below
        ' throws.
        Dim arrNames() As String = strNames.Split("|"c)
        Menu = arrNames(0) : Table = arrNames(1) : Key = arrNames(2) : Field = arrNames(3) : Value1 = arrNames(4)
        Value2 = arrNames(5) : KeyPath = arrNames(6) : SaveMsg = arrNames(7) : ModifyRefusal = arrNames(8)
        ' xUnit builds a new test class instance for each test, so this reset and the two seed
        ' rows come before every test.
        TestDb.Fresh()
        TestDb.Execute("INSERT INTO GEN_tBranch (BrID, BrName) VALUES ('001', 'Main Road')")
        TestDb.Execute("INSERT INTO GEN_tProduct (PrdID, PrdDesc) VALUES ('HL', 'Housing')")
    End Sub

    ''' <summary>The screen's tables for the record of that key, the followed field holding strValue.</summary>
    Protected MustOverride Function Tables(ByVal strKey As String, ByVal strValue As String, ByVal strPK As String) As String

    ''' <summary>
    ''' CallByName binds late, so a wrong entry name or argument type fails only when the test runs,
    ''' not when it compiles.
    ''' </summary>
    Protected Function Run(ByVal strEntry As String, ByVal ParamArray arrArgs() As Object) As Object
        Return CallByName(fnNew(), strEntry, CallType.Method, arrArgs)
    End Function

    ''' <summary>
    ''' A value of Nothing means Value1, but an empty string is kept, because If only replaces
    ''' Nothing. The key id defaults to "0" and the menu is passed to the request twice.
    ''' </summary>
    Protected Function Req(ByVal strTag As String, ByVal strUser As String, Optional ByVal strKey As String = "1", Optional ByVal strValue As String = Nothing, Optional ByVal strPK As String = "0") As String
        Return TestDb.Request(strTag, strUser, Tables(strKey, If(strValue, Value1), strPK), Menu, Menu)
    End Function

    Protected Function Save(ByVal strTag As String, ByVal strUser As String, Optional ByVal strKey As String = "1", Optional ByVal strValue As String = Nothing) As String()
        ' The empty string is passed as the second argument, as the other screens' tests do.
        Return Run("FnSetToDB", Req(strTag, strUser, strKey, strValue), "")
    End Function

    Protected Function Fetch(ByVal strTag As String, Optional ByVal strKey As String = "1", Optional ByVal strPK As String = "0") As String()
        ' Fetches go out as CHECKER with the followed field empty, so a followed value in the
        ' reply must come from the database.
        Return Run("FnFetchFrmDB", Req(strTag, "CHECKER", strKey, "", strPK), False)
    End Function

    Protected Function Stored(ByVal strColumn As String) As String
        ' Table and Key come from the constructor and the key value is fixed at '1', so this reads
        ' only record 1.
        Return CStr(TestDb.Query("SELECT " & strColumn & " FROM " & Table & " WHERE " & Key & " = '1'").Rows(0)(0))
    End Function

    ''' <summary>The stored value of the followed field of record 1.</summary>
    Protected Overridable Function StoredValue() As String
        ' Overridable for screens that keep the followed value somewhere other than the Field
        ' column.
        Return Stored(Field)
    End Function

    <Fact>
    Public Overridable Sub InitPage_TakesTheSessionBranch()
        ' The request's OprBrID is empty, so "001" in the reply is the branch seeded in the
        ' constructor.
        Dim arrRet() As String = Run("FnInitPage", Req("N", "MAKER"), False)
        Assert.Equal("-1", arrRet(0))
        Assert.Equal("001", TestDb.Field(arrRet(1), "OprBrID"))
    End Sub

    <Fact>
    Public Sub NewRecord_ShowsTheNextNumber()
        ' The key is sent empty; on an empty table the reply's key path holds "1".
        Dim arrRet() As String = Fetch("N", "")
        Assert.Equal("-1", arrRet(0))
        Assert.Equal("1", TestDb.Field(arrRet(1), KeyPath))
    End Sub

    <Fact>
    Public Sub SaveNew_StoresTheRecordAndQueuesIt()
        Assert.Equal(SaveMsg, TestDb.MsgIds(Save("NC", "MAKER")(1)))
        Assert.Equal("N", Stored("Approve"))
        Assert.Equal(Value1, StoredValue())
        ' The queue entry must match this menu, key "1" and pending status "U".
        Assert.Equal(1, TestDb.Query("SELECT * FROM FRW_tUnAuth WHERE MNUID = @M AND SCRMNVAL = '1' AND STATUS = 'U'", "@M", Menu).Rows.Count)
    End Sub

    <Fact>
    Public Sub FetchForModify_LoadsTheRecordOrRefusesAnUnknownOne()
        Save("NC", "MAKER")
        Dim arrRet() As String = Fetch("M")
        Assert.Equal("-1", arrRet(0))
        ' Contains is used because each screen places the followed value at its own path.
        Assert.Contains(Value1, arrRet(1))
        ' Record 9 is never saved, so the screen's own refusal message is expected.
        arrRet = Fetch("M", "9")
        Assert.Equal("0", arrRet(0))
        Assert.Equal(ModifyRefusal, TestDb.MsgIds(arrRet(1)))
    End Sub

    <Fact>
    Public Sub Modify_ChangesTheRecordAndItsQueuedCopy()
        Save("NC", "MAKER")
        Assert.Equal("P001", TestDb.MsgIds(Save("MC", "MAKER", "1", Value2)(1)))
        Assert.Equal(Value2, StoredValue())
        ' The modification also rewrites the pending queue copy's XML, not only the stored row.
        Assert.Contains(Value2, CStr(TestDb.Query("SELECT SCRXML FROM FRW_tUnAuth WHERE STATUS = 'U'").Rows(0)(0)))
    End Sub

    <Fact>
    Public Sub Approve_ByAnotherUserApprovesTheRecord()
        Save("NC", "MAKER")
        ' StartsWith allows further message ids after P003.
        Assert.StartsWith("P003", TestDb.MsgIds(Save("A", "CHECKER")(1)))
        Assert.Equal("Y", Stored("Approve"))
    End Sub

    <Fact>
    Public Sub Approve_ByTheMakerIsRefused()
        Save("NC", "MAKER")
        Assert.Equal("P014", TestDb.MsgIds(Save("A", "MAKER")(1)))
        ' The refused self-approval leaves the record unapproved.
        Assert.Equal("N", Stored("Approve"))
    End Sub

    <Fact>
    Public Sub FetchQueued_ShowsTheQueuedCopy()
        Save("NC", "MAKER")
        ' The queue id of the single saved entry is sent as the key id, so the reply is read from
        ' the queued copy.
        Dim arrRet() As String = Fetch("U", "1", CStr(TestDb.Query("SELECT UNAUTHID FROM FRW_tUnAuth").Rows(0)(0)))
        Assert.Equal("-1", arrRet(0))
        Assert.Contains(Value1, arrRet(1))
    End Sub

    <Fact>
    Public Sub ListItem_ListsTheBranches()
        ' The branch list is answered from the branch row seeded in the constructor.
        Assert.Equal("Main Road", TestDb.Field(Run("FnRtnListItem", "Branch", Req("V", "MAKER")), "BrName"))
    End Sub

    <Fact>
    Public Overridable Sub UIEvent_CustomerTypeLaysOutTheMemberFields()
        Dim strTables As String = "<CUS_tCusMst><BrID>001</BrID><ConstCode></ConstCode><CustomerType>Member</CustomerType></CUS_tCusMst>" &
            "<CUS_tShrAcctMst><PrdID>SH1</PrdID><WhetherRepatriate>No</WhetherRepatriate></CUS_tShrAcctMst><TBLOMTASK><CTLID>x</CTLID></TBLOMTASK>"
        ' A change of the customer type to Member must lay out fields the reply lists by CTLID,
        ' including the product and education controls.
        Dim arrRet() As String = Run("FnCallFrmUIEvent", TestDb.Request("N", "MAKER", strTables), "CBOCustomerType", "Change", False)
        Dim lstCtl = XElement.Parse(arrRet(1)).Descendants("CTLID").Select(Function(x) x.Value).ToList()
        Assert.Contains("TXTPrdID", lstCtl)
        Assert.Contains("CBOEducation", lstCtl)
    End Sub

    <Fact>
    Public Sub Task_ReadOnlyNonIndividualHidesTheRows()
        Dim ds As DataSet = TaskTable()
        ' The task table starts empty, so Fntask itself must add the CBOGrade row, or the
        ' Select(...)(0) below throws.
        Run("Fntask", ds, "U", "O")
        Dim dr As DataRow = ds.Tables(0).Select("CTLID = 'CBOGrade'")(0)
        Assert.Equal("n", CStr(dr("ENABLE")))
        Assert.Equal("y", CStr(dr("ROWHIDE")))
    End Sub

    <Fact>
    Public Sub TaskMember_NonMemberRebuildsTheTaskTable()
        Dim ds As DataSet = TaskTable()
        ' Rows.Add with one value fills the first column, CTLID.
        ds.Tables(0).Rows.Add("OLD")
        Run("FntaskMember", ds, "NonMem", "")
        ' The non-member call rebuilds the table, so the old row is gone and TXTPrdID is hidden.
        Assert.Empty(ds.Tables("TBLOMTASK").Select("CTLID = 'OLD'"))
        Assert.Equal("y", CStr(ds.Tables("TBLOMTASK").Select("CTLID = 'TXTPrdID'")(0)("ROWHIDE")))
    End Sub

    <Fact>
    Public Sub SeqNoGen_StartsANewSequenceAtOne()
        ' Each screen numbers its own sequence under its menu with "SEQ".
        Assert.Equal("1", CStr(Run("FnSeqNoGen", "TESTSEQ", Menu & "SEQ", "")))
    End Sub

    <Fact>
    Public Sub TaskGroup_AppendsOrOverwritesTheLastRow()
        Dim ds As DataSet = TaskTable()
        ' One instance serves both calls, because the second call must act on the row the first
        ' one left.
        Dim objScreen As Object = fnNew()
        objScreen.FnTaskGroup(ds, "TXTA", "y"c, "y"c, vbNullChar, vbNullChar, vbNullChar, Nothing, True)
        ' The first call adds a row; this one, with the remaining arguments left at their
        ' defaults, overwrites that row, so one row holding TXTB remains.
        objScreen.FnTaskGroup(ds, "TXTB", "n"c)
        Assert.Equal(1, ds.Tables(0).Rows.Count)
        Assert.Equal("TXTB", CStr(ds.Tables(0).Rows(0)("CTLID")))
    End Sub

    <Fact>
    Public Sub ChkChildApproval_KeepsTheRefusalPassedIn()
        Dim ds As New DataSet
        ds.ReadXml(New IO.StringReader("<D><CUS_tCusMst><BrID>001</BrID></CUS_tCusMst><CUS_tShrAcctMst><PrdID>SH1</PrdID><AcctID>7</AcctID></CUS_tShrAcctMst></D>"))
        ' Slot 0 starts as a refusal ("0"), and the check must keep it.
        Dim arrFlag() As String = {"0", "<MESSAGE/>", ""}
        Run("FnChkChildApproval", "TESTCHK", ds, arrFlag)
        Assert.Equal("0", arrFlag(0))
    End Sub

    ''' <summary>
    ''' TaskTable builds an empty TBLOMTASK with seven text columns. CTLID comes first, so a
    ''' single-value Rows.Add lands in it.
    ''' </summary>
    Private Shared Function TaskTable() As DataSet
        Dim ds As New DataSet
        ds.Tables.Add("TBLOMTASK")
        For Each strCol As String In {"CTLID", "ENABLE", "VISIBLE", "READONLY", "ROWHIDE", "CLEARCTL", "FOCUSTOCTRL"}
            ds.Tables(0).Columns.Add(strCol)
        Next
        Return ds
    End Function
End Class

''' <summary>The tests of the registers whose approve, reject and delete work on the stored record itself.</summary>
Public MustInherit Class RecordRegisterScreenTests
    Inherits CreditRegisterScreenTests

    Protected Sub New(ByVal fnComponent As Func(Of Object), ByVal strNames As String)
        ' This only passes the component factory and the names up to the base class.
        MyBase.New(fnComponent, strNames)
    End Sub

    <Fact>
    Public Sub View_ShowsTheSavedRecord()
        Save("NC", "MAKER")
        ' The followed field is sent empty, so Value1 in the reply is read from the saved record.
        Dim arrRet() As String = Fetch("V")
        Assert.Equal("-1", arrRet(0))
        Assert.Contains(Value1, arrRet(1))
    End Sub

    <Fact>
    Public Overridable Sub View_UnknownKeyIsRefused()
        ' Overridable for screens that refuse an unknown view differently.
        Dim arrRet() As String = Fetch("V", "9")
        Assert.Equal("0", arrRet(0))
        Assert.Equal("P019", TestDb.MsgIds(arrRet(1)))
    End Sub

    <Fact>
    Public Sub Modify_UnknownKeyAnswersWithError()
        ' Modifying record 9, which was never saved, answers E001.
        Assert.Equal("E001", TestDb.MsgIds(Save("MC", "MAKER", "9")(1)))
    End Sub

    <Fact>
    Public Sub Reject_MarksTheRecordSoItCannotBeModified()
        Save("NC", "MAKER")
        Assert.Equal("P004", TestDb.MsgIds(Save("R", "CHECKER")(1)))
        Assert.Equal("R", Stored("Approve"))
        ' A rejected record can no longer be fetched for modification.
        Assert.Equal("V194", TestDb.MsgIds(Fetch("M")(1)))
    End Sub

    <Fact>
    Public Sub Delete_RemovesTheRecordOnce()
        Save("NC", "MAKER")
        ' The first delete answers P002 and removes the only record.
        Assert.Equal("P002", TestDb.MsgIds(Run("FnDeleteFrmDB", Req("D", "MAKER"), False)(1)))
        Assert.Equal(0, TestDb.Query("SELECT * FROM " & Table).Rows.Count)
        ' The record is already gone, so the same delete answers E001.
        Assert.Equal("E001", TestDb.MsgIds(Run("FnDeleteFrmDB", Req("D", "MAKER"), False)(1)))
    End Sub
End Class

Public Class OM_ARCPERREGTests
    Inherits RecordRegisterScreenTests

    Public Sub New()
        ' The names give menu ARCREG, table CRT_tARCPerReg, key SI_No, the borrower name as
        ' followed field with two different names, the key path, and P006 and V194 as the save and
        ' refusal messages.
        MyBase.New(Function() New OM_ARCPERREG, "ARCREG|CRT_tARCPerReg|SI_No|Nam_Of_Borrower|K. Das|R. Bose|CRT_tARCPerReg/SI_No|P006|V194")
    End Sub

    ''' <summary>
    ''' One CRT_tARCPerReg row with fixed amounts; only the serial number, the borrower name and the
    ''' queue id vary. OprBrID is sent empty.
    ''' </summary>
    Protected Overrides Function Tables(ByVal strKey As String, ByVal strValue As String, ByVal strPK As String) As String
        Return "<CRT_tARCPerReg><SI_No>" & strKey & "</SI_No><LANo>LA7</LANo><Branch_Id>001</Branch_Id><Nam_Of_Product>Housing</Nam_Of_Product>" &
            "<AccNo>4411</AccNo><Nam_Of_Borrower>" & strValue & "</Nam_Of_Borrower><Amt_Sanctioned>500000</Amt_Sanctioned><Amt_Outstanding>320000</Amt_Outstanding>" &
            "<As_On_Date>2026-11-30</As_On_Date><Tot_OverDues>41000</Tot_OverDues><Pri_Int_Penalty>39000</Pri_Int_Penalty><Others>2000</Others>" &
            "<Per_Given_On>2026-12-10</Per_Given_On></CRT_tARCPerReg><TBLCONTROL><OprBrID></OprBrID></TBLCONTROL><TBLCONTROLDEF><HDU_PK_ID>" & strPK & "</HDU_PK_ID></TBLCONTROLDEF>"
    End Function

    <Fact>
    Public Sub Modify_UnknownKeyAnswersStatus0()
        ' Beyond the inherited E001 check, the refused modification also answers status "0".
        Assert.Equal("0", Save("MC", "MAKER", "9")(0))
    End Sub

    <Fact>
    Public Sub SaveNew_UnderATakenNumberAnswersE001AndQueuesNothing()
        Save("NC", "MAKER")
        ' The first record is approved before a second user tries its number.
        Save("A", "CHECKER")
        Dim arrRet() As String = Save("NC", "OTHER", "1", Value2)
        ' A new save under an approved number is refused with status "0" and E001.
        Assert.Equal("0", arrRet(0))
        Assert.Equal("E001", TestDb.MsgIds(arrRet(1)))
        ' The refused save queues nothing, and the approval left no pending entry.
        Assert.Equal(0, TestDb.Query("SELECT * FROM FRW_tUnAuth WHERE STATUS = 'U'").Rows.Count)
        ' The stored borrower is still the first one saved.
        Assert.Equal(Value1, StoredValue())
    End Sub
End Class
