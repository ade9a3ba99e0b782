Imports WELNONO.OM_INTACCTS

''' <summary>Clearance register of proposals: the tests of QueueCheckedRegisterTests (OM_BDPSANCTests.vb).</summary>
Public Class OM_CLEARPROTests
    Inherits QueueCheckedRegisterTests

    Public Sub New()
        ' The table CRT_tCleaRegProposal and the key SI_No in these settings match the XML built
        ' below.
        MyBase.New(Function() New OM_CLEARPRO, "CLRPRO|CRT_tCleaRegProposal|SI_No|Name_Of_Party|Lakshmi Mills|Kaveri Textiles|CRT_tCleaRegProposal/SI_No|P006|V015")
    End Sub

    ''' <summary>
    ''' strKey fills SI_No, strValue fills Name_Of_Party and strPK fills HDU_PK_ID. BrId is fixed at
    ''' 001, and the other columns keep fixed values.
    ''' </summary>
    Protected Overrides Function Tables(ByVal strKey As String, ByVal strValue As String, ByVal strPK As String) As String
        Return "<CRT_tCleaRegProposal><SI_No>" & strKey & "</SI_No><BrId>001</BrId><Name_Of_Party>" & strValue & "</Name_Of_Party><Type_Of_Loan>Term loan</Type_Of_Loan>" &
            "<Amount>1000000</Amount><Amount_Recommended>900000</Amount_Recommended><Date>2026-12-08</Date><InPrincipleGivenBy>Regional office</InPrincipleGivenBy>" &
            "</CRT_tCleaRegProposal><TBLCONTROL><OprBrID></OprBrID></TBLCONTROL><TBLCONTROLDEF><HDU_PK_ID>" & strPK & "</HDU_PK_ID></TBLCONTROLDEF>"
    End Function

    <Fact>
    Public Sub Modify_UnknownKeyAnswersStatus0WithE001AndKeepsTheQueuedCopy()
        ' Only a queue row is written for key "9"; the register table gets no row for it.
        TestDb.Execute("INSERT INTO FRW_tUnAuth (SCRXML, MNUID, SCRMNVAL) VALUES ('<D/>', @M, '9')", "@M", Menu)
        Dim arrRet() As String = Save("MC", "MAKER", "9")
        Assert.Equal("0 E001", arrRet(0) & " " & TestDb.MsgIds(arrRet(1)))
        ' The refused modify must not overwrite the queued copy, so SCRXML still reads '<D/>'.
        Assert.Equal("<D/>", CStr(TestDb.Query("SELECT SCRXML FROM FRW_tUnAuth").Rows(0)(0)))
    End Sub
End Class
