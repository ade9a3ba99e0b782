Imports WELNONO.OM_INTACCTS

''' <summary>
''' The tests of a staff welfare register screen, driven as the front end drives it: a new component for
''' each call, a request string, then the reply and the register's rows are checked. Each test gets a
''' fresh database with branch 001. Saves are made by "maker", approvals by "checker". Each register's
''' tests inherit these with the messages its screen gives.
''' </summary>
Public MustInherit Class WelfareRegisterTests
    Private ReadOnly fnNew As Func(Of Object)
    Private ReadOnly strTable As String
    Private ReadOnly arrFields() As String
    Private ReadOnly arrMsgs() As String
    Public Const Grid As String = "<NewDataSet><ITEMDET Particulars=""Fees"" Amount=""500"" /></NewDataSet>"

    ''' <summary>
    ''' strFields: the screen's fields, the first one filled by a fetch. strMsgs: the messages of a save, a
    ''' modification, a save under a used number and an approval after a rejection, then the status of a refused view.
    ''' </summary>
    Protected Sub New(ByVal fnComponent As Func(Of Object), ByVal strTableName As String, ByVal strFields As String, ByVal strMsgs As String)
        fnNew = fnComponent
        strTable = strTableName
        arrFields = strFields.Split(" "c)
        arrMsgs = strMsgs.Split(" "c)
        TestDb.Fresh()
        TestDb.Execute("INSERT INTO GEN_tBranch (BrID, BrName) VALUES ('001', 'Head office')")
    End Sub

    ''' <summary>Calls an entry of a new component.</summary>
    Protected Function Run(ByVal strEntry As String, ByVal ParamArray arrArgs() As Object) As Object
        Return CallByName(fnNew(), strEntry, CallType.Method, arrArgs)
    End Function

    ''' <summary>The screen's tables; each field holds its own name (Branch 001) unless blank.</summary>
    Protected Function Tables(ByVal strSlNo As String, Optional ByVal strRemarks As String = "first", Optional ByVal blnBlank As Boolean = False,
                              Optional ByVal strPkID As String = "", Optional ByVal strBranch As String = "001", Optional ByVal strGrid As String = Grid) As String
        Dim strXml As String = "<TBLCONTROL><Slno>" & strSlNo & "</Slno><OprBrID />"
        For Each strField As String In arrFields
            Dim strValue As String = If(strField = "Branch", strBranch, If(strField = "Remarks", strRemarks, If(strField = "GrdAmount_GrdXml", strGrid, strField)))
            strXml &= "<" & strField & ">" & Security.SecurityElement.Escape(If(blnBlank, "", strValue)) & "</" & strField & ">"
        Next
        Return strXml & "</TBLCONTROL><TBLCONTROLDEF><HDU_PK_ID>" & strPkID & "</HDU_PK_ID></TBLCONTROLDEF>"
    End Function

    Protected Function SetToDB(ByVal strTag As String, ByVal strUser As String, Optional ByVal strRemarks As String = "first", Optional ByVal strBranch As String = "001") As String()
        Return Run("FnSetToDB", TestDb.Request(strTag, strUser, Tables("1", strRemarks, strBranch:=strBranch)), False)
    End Function

    Protected Function Fetch(ByVal strTag As String, Optional ByVal strSlNo As String = "1", Optional ByVal strPkID As String = "") As String()
        Return Run("FnFetchFrmDB", TestDb.Request(strTag, "maker", Tables(strSlNo, blnBlank:=True, strPkID:=strPkID)))
    End Function

    ''' <summary>Record 1 saved by the maker and approved by the checker.</summary>
    Protected Sub SaveApproved()
        SetToDB("NC", "maker")
        SetToDB("A", "checker")
    End Sub

    ''' <summary>The register's record 1, Nothing when there is none.</summary>
    Protected Function Row() As DataRow
        Dim dt As DataTable = TestDb.Query("SELECT * FROM " & strTable & " WHERE Slno = '1'")
        Return If(dt.Rows.Count = 0, Nothing, dt.Rows(0))
    End Function

    Private Function Col(ByVal strName As String) As String
        Return CStr(Row()(strName))
    End Function

    <Fact> Public Sub NewNumber()
        Dim arrRet() As String = Fetch("N", "")
        Assert.Equal("-1", arrRet(0))
        Assert.Equal("1", TestDb.Field(arrRet(1), "Slno"))
    End Sub

    ''' <summary>A save keeps the record waiting for approval, queues it and takes its number.</summary>
    <Fact> Public Sub SaveNew()
        Assert.Equal(arrMsgs(0), TestDb.MsgIds(SetToDB("NC", "maker")(1)))
        Assert.Equal("first", Col("Remarks"))
        Assert.Equal("N", Col("Approve"))
        Assert.Equal(1, TestDb.Query("SELECT * FROM FRW_tUnAuth WHERE MNUID = 'M1' AND SCRMNVAL = '1' AND STATUS = 'U'").Rows.Count)
        Assert.Equal("2", TestDb.Field(Fetch("N", "")(1), "Slno"))
    End Sub

    <Fact> Public Sub Approve()
        SetToDB("NC", "maker")
        Assert.StartsWith("P003", TestDb.MsgIds(SetToDB("A", "checker")(1)))
        Assert.Equal("Y", Col("Approve"))
    End Sub

    <Fact> Public Sub Reject()
        SetToDB("NC", "maker")
        Assert.Equal("P004", TestDb.MsgIds(SetToDB("R", "checker")(1)))
        Assert.Equal("R", Col("Approve"))
    End Sub

    <Fact> Public Sub RejectedStaysRejected()
        SetToDB("NC", "maker")
        SetToDB("R", "checker")
        Assert.StartsWith(arrMsgs(3), TestDb.MsgIds(SetToDB("A", "checker")(1)))
        Assert.Equal("R", Col("Approve"))
    End Sub

    <Fact> Public Sub MakerMayNotApprove()
        SetToDB("NC", "maker")
        Assert.Equal("P014", TestDb.MsgIds(SetToDB("A", "maker")(1)))
        Assert.Equal("N", Col("Approve"))
    End Sub

    ''' <summary>View (V) or modify (M) of an approved record fills the screen; the reply.</summary>
    Private Function FetchApproved(ByVal strTag As String) As String
        SaveApproved()
        Dim arrRet() As String = Fetch(strTag)
        Assert.Equal("-1", arrRet(0))
        Assert.Equal("first", TestDb.Field(arrRet(1), "Remarks"))
        Assert.Equal(arrFields(0), TestDb.Field(arrRet(1), arrFields(0)))
        Return arrRet(1)
    End Function

    <Fact> Public Sub View()
        CheckView(FetchApproved("V"))
    End Sub

    ''' <summary>Further checks of a view's reply.</summary>
    Protected Overridable Sub CheckView(ByVal strReply As String)
    End Sub

    <Fact> Public Sub ModifyFetch()
        FetchApproved("M")
    End Sub

    <Fact> Public Sub ViewRefused()
        Dim arrRet() As String = Fetch("V", "9")
        Assert.Equal(arrMsgs(4), arrRet(0))
        Assert.Equal("P019", TestDb.MsgIds(arrRet(1)))
    End Sub

    <Fact> Public Sub ModifyRefusedWhilePending()
        SetToDB("NC", "maker")
        Dim arrRet() As String = Fetch("M")
        Assert.Equal("0", arrRet(0))
        Assert.Equal("V194", TestDb.MsgIds(arrRet(1)))
    End Sub

    ''' <summary>A modification is written and waits for approval again.</summary>
    <Fact> Public Sub ModifySave()
        SaveApproved()
        Assert.Equal(arrMsgs(1), TestDb.MsgIds(SetToDB("MC", "maker", "second")(1)))
        Assert.Equal("second", Col("Remarks"))
        Assert.Equal("N", Col("Approve"))
    End Sub

    ''' <summary>A free number below the last one taken is saved too; the next number proposed stays above both.</summary>
    <Fact> Public Sub LowerFreeNumber()
        Run("FnSetToDB", TestDb.Request("NC", "maker", Tables("2")), False)
        SetToDB("NC", "maker")
        Assert.Equal("first", Col("Remarks"))
        Assert.Equal("3", TestDb.Field(Fetch("N", "")(1), "Slno"))
    End Sub

    ''' <summary>A second save under a used number leaves the first record as it was and queues nothing.</summary>
    <Fact> Public Sub NumberUsedTwice()
        SaveApproved()
        Assert.Equal(arrMsgs(2), TestDb.MsgIds(SetToDB("NC", "other", "second")(1)))
        Assert.Equal("first", Col("Remarks"))
        Assert.Equal(0, TestDb.Query("SELECT * FROM FRW_tUnAuth WHERE STATUS = 'U'").Rows.Count)
    End Sub

    <Fact> Public Sub Delete()
        SetToDB("NC", "maker")
        Assert.Equal("P002", TestDb.MsgIds(Run("FnDeleteFrmDB", TestDb.Request("D", "maker", Tables("1")))(1)))
        Assert.Null(Row())
        Assert.Equal("E001", TestDb.MsgIds(Run("FnDeleteFrmDB", TestDb.Request("D", "maker", Tables("1")))(1)))
    End Sub

    ''' <summary>The approver opens the queued entry by its id.</summary>
    <Fact> Public Sub FromQueue()
        SetToDB("NC", "maker")
        Dim arrRet() As String = Fetch("U", "", CStr(TestDb.Query("SELECT UNAUTHID FROM FRW_tUnAuth").Rows(0)(0)))
        Assert.Equal("-1", arrRet(0))
        Assert.Equal("first", TestDb.Field(arrRet(1), "Remarks"))
    End Sub

    <Fact> Public Sub UIEvent()
        Dim strReq As String = TestDb.Request("M", "maker", "<INT_tAcctMst><AcctStatus>Open</AcctStatus><Freezed>N</Freezed><AcctOpenDt /></INT_tAcctMst>")
        Dim arrRet() As String = Run("FnCallFrmUIEvent", strReq, "AcctStatus", "OnChange")
        Assert.Equal("SelAccOpen", TestDb.Field(arrRet(1), "evTASKNAME"))
        Assert.Equal("2026-12-14", TestDb.Field(arrRet(1), "AcctOpenDt"))
    End Sub

    <Fact> Public Sub InitPage()
        Dim arrRet() As String = Run("FnInitPage", TestDb.Request("N", "maker", "<TBLCONTROL><Slno /><OprBrID /></TBLCONTROL>"))
        Assert.Equal("001", TestDb.Field(arrRet(1), "OprBrID"))
    End Sub

    <Fact> Public Sub ListItem()
        Dim strList As String = CStr(Run("FnRtnListItem", "Branch", TestDb.Request("N", "lister", "")))
        Assert.Equal("Head office", TestDb.Field(strList, "BrName"))
    End Sub
End Class

''' <summary>The tests of a register whose screen refuses a record of an unknown branch (V012).</summary>
Public MustInherit Class BranchCheckedRegisterTests
    Inherits WelfareRegisterTests

    Protected Sub New(ByVal fnComponent As Func(Of Object), ByVal strTableName As String, ByVal strFields As String, ByVal strMsgs As String)
        MyBase.New(fnComponent, strTableName, strFields, strMsgs)
    End Sub

    <Fact> Public Sub BranchRefused()
        Assert.Equal("V012", TestDb.MsgIds(SetToDB("NC", "maker", strBranch:="999")(1)))
        Assert.Null(Row())
    End Sub
End Class

Public Class OM_EducationAidTests
    Inherits WelfareRegisterTests

    Public Sub New()
        MyBase.New(Function() New OM_EducationAid, "INT_tEducationAid",
            "studname DtReceipt Course OthCourse Institname Disbursement Branch PayDate VouchrNo WheRejected Remarks GrdAmount_GrdXml", "P006 P001 E001 E001 1")
    End Sub

    Protected Overrides Sub CheckView(ByVal strReply As String)
        Assert.Contains("Amount=""500""", TestDb.Field(strReply, "GrdAmount_GrdXml"))
    End Sub

    <Fact> Public Sub RecordWithoutGridCanBeViewed()
        Run("FnSetToDB", TestDb.Request("NC", "maker", Tables("1", strGrid:="")), False)
        SetToDB("A", "checker")
        Assert.Equal("-1", Fetch("V")(0))
    End Sub
End Class
