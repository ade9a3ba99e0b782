Imports WELNONO.OM_INTACCTS

''' <summary>
''' The tests of the registers that show a record only once no entry of it waits for approval, reject only
''' the queued entry and delete the queued entries of a customer key.
''' </summary>
Public MustInherit Class QueueCheckedRegisterTests
    Inherits CreditRegisterScreenTests

    ''' <summary>
    ''' Hands a factory for the screen component and a pipe-separated settings string straight to
    ''' the base tests, so each derived register decides which screen is driven and with which
    ''' table, key and values.
    ''' </summary>
    Protected Sub New(ByVal fnComponent As Func(Of Object), ByVal strNames As String)
        MyBase.New(fnComponent, strNames)
    End Sub

    ''' <summary>
    ''' A new ("N") request by MAKER must succeed with status "-1" and must fill the field named by
    ''' Field with Value1, both supplied by the base class.
    ''' </summary>
    <Fact>
    Public Overrides Sub InitPage_TakesTheSessionBranch()
        Dim arrRet() As String = Run("FnInitPage", Req("N", "MAKER"), False)
        Assert.Equal("-1", arrRet(0))
        Assert.Equal(Value1, TestDb.Field(arrRet(1), Field))
    End Sub

    ''' <summary>
    ''' A record saved as new ("NC") cannot be viewed while it is unapproved: view answers status
    ''' "1" with V017. After CHECKER approves, view answers "-1", shows Value1 and reports
    ''' evRecStatus "A".
    ''' </summary>
    <Fact>
    Public Sub View_PendingRecordIsRefusedUntilApproved()
        Save("NC", "MAKER")
        Dim arrRet() As String = Fetch("V")
        Assert.Equal("1", arrRet(0))
        Assert.Equal("V017", TestDb.MsgIds(arrRet(1)))
        Save("A", "CHECKER")
        arrRet = Fetch("V")
        Assert.Equal("-1", arrRet(0))
        Assert.Equal(Value1, TestDb.Field(arrRet(1), Field))
        Assert.Equal("A", TestDb.Field(arrRet(1), "evRecStatus"))
    End Sub

    ''' <summary>
    ''' Key "9" is never saved here, so the view answers status "0" with P019.
    ''' </summary>
    <Fact>
    Public Sub View_UnknownKeyIsRefused()
        Dim arrRet() As String = Fetch("V", "9")
        Assert.Equal("0", arrRet(0))
        Assert.Equal("P019", TestDb.MsgIds(arrRet(1)))
    End Sub

    <Fact>
    Public Sub View_WithoutAKeyIsRefused()
        Dim arrRet() As String = Fetch("V", "")
        ' Joining the status and the message ids into one string lets a single assertion check
        ' both values.
        Assert.Equal("0 V002", arrRet(0) & " " & TestDb.MsgIds(arrRet(1)))
    End Sub

    ''' <summary>
    ''' Rejecting does not remove the queue row. The FRW_tUnAuth row with SCRMNVAL '1' is left with
    ''' STATUS 'R', and the answer carries P004.
    ''' </summary>
    <Fact>
    Public Sub Reject_RejectsTheQueuedEntry()
        Save("NC", "MAKER")
        Assert.Equal("P004", TestDb.MsgIds(Save("R", "CHECKER")(1)))
        Assert.Equal("R", CStr(TestDb.Query("SELECT STATUS FROM FRW_tUnAuth WHERE SCRMNVAL = '1'").Rows(0)(0)))
    End Sub

    <Fact>
    Public Sub Delete_ClearsTheQueueEntriesOfTheCustomerKey()
        ' The queue row is written directly with SCRMNVAL '001|C9', which is the BrId and CusID of
        ' the customer block in the request joined by '|'.
        TestDb.Execute("INSERT INTO FRW_tUnAuth (SCRXML, MNUID, SCRMNVAL) VALUES ('<D/>', @M, '001|C9')", "@M", Menu)
        ' ScrMVal and MnuID are left blank and HDU_PK_ID is 0, so the only key the request gives
        ' for the queued row is branch 001 with customer C9.
        Dim strTables As String = "<CUS_tCusMst><BrId>001</BrId><CusID>C9</CusID><MemLName>Rao</MemLName></CUS_tCusMst>" &
            "<TBLCONTROL><ScrMVal></ScrMVal><MnuID></MnuID></TBLCONTROL><TBLCONTROLDEF><HDU_PK_ID>0</HDU_PK_ID></TBLCONTROLDEF>"
        Dim arrRet() As String = Run("FnDeleteFrmDB", TestDb.Request("D", "MAKER", strTables, Menu, Menu), False)
        Assert.Equal("-1", arrRet(0))
        Assert.Equal("P002", TestDb.MsgIds(arrRet(1)))
        ' The whole FRW_tUnAuth table must be empty afterwards, not only the row for C9.
        Assert.Equal(0, TestDb.Query("SELECT * FROM FRW_tUnAuth").Rows.Count)
    End Sub
End Class

''' <summary>BDP sanction register: the tests of QueueCheckedRegisterTests, and the branch named on the screen must exist.</summary>
Public Class OM_BDPSANCTests
    Inherits QueueCheckedRegisterTests

    Public Sub New()
        ' The table CRT_tBDPSanction and the key SI_No in these settings match the XML that Tables
        ' builds below.
        MyBase.New(Function() New OM_BDPSANC, "BDPS|CRT_tBDPSanction|SI_No|Remarks|Checked by AGM|Rechecked by DGM|CRT_tBDPSanction/SI_No|P006|V015")
    End Sub

    ''' <summary>
    ''' Puts strKey into SI_No, strValue into Remarks and strPK into HDU_PK_ID. The other columns
    ''' are fixed, and Branch_Name "Main Road" is the value the unknown-branch test replaces.
    ''' </summary>
    Protected Overrides Function Tables(ByVal strKey As String, ByVal strValue As String, ByVal strPK As String) As String
        Return "<CRT_tBDPSanction><SI_No>" & strKey & "</SI_No><Branch_Name>Main Road</Branch_Name><Date_Of_Receipt>2026-12-03</Date_Of_Receipt>" &
            "<No_Of_Ac_Sanctioned>14</No_Of_Ac_Sanctioned><Amount>1250000</Amount><Monthname>November</Monthname><Yearname>2026</Yearname>" &
            "<Verified_On>2026-12-05</Verified_On><Remarks>" & strValue & "</Remarks></CRT_tBDPSanction><TBLCONTROL><OprBrID></OprBrID></TBLCONTROL>" &
            "<TBLCONTROLDEF><HDU_PK_ID>" & strPK & "</HDU_PK_ID></TBLCONTROLDEF>"
    End Function

    <Fact>
    Public Sub SaveNew_UnknownBranchIsRefused()
        ' Replace changes "Main Road" anywhere in the request to "Nowhere". The save must then
        ' answer V012 and leave CRT_tBDPSanction without rows.
        Dim arrRet() As String = Run("FnSetToDB", Req("NC", "MAKER").Replace("Main Road", "Nowhere"), "")
        Assert.Equal("V012", TestDb.MsgIds(arrRet(1)))
        Assert.Equal(0, TestDb.Query("SELECT * FROM CRT_tBDPSanction").Rows.Count)
    End Sub
End Class
