Imports WELNONO.OM_INTACCTS

''' <summary>Clearance register of proposals: the tests of QueueCheckedRegisterTests (OM_BDPSANCTests.vb).</summary>
Public Class OM_CLEARPROTests
    Inherits QueueCheckedRegisterTests

    Public Sub New()
        MyBase.New(Function() New OM_CLEARPRO, "CLRPRO|CRT_tCleaRegProposal|SI_No|Name_Of_Party|Lakshmi Mills|Kaveri Textiles|CRT_tCleaRegProposal/SI_No|P006|V015")
    End Sub

    Protected Overrides Function Tables(ByVal strKey As String, ByVal strValue As String, ByVal strPK As String) As String
        Return "<CRT_tCleaRegProposal><SI_No>" & strKey & "</SI_No><BrId>001</BrId><Name_Of_Party>" & strValue & "</Name_Of_Party><Type_Of_Loan>Term loan</Type_Of_Loan>" &
            "<Amount>1000000</Amount><Amount_Recommended>900000</Amount_Recommended><Date>2026-12-08</Date><InPrincipleGivenBy>Regional office</InPrincipleGivenBy>" &
            "</CRT_tCleaRegProposal><TBLCONTROL><OprBrID></OprBrID></TBLCONTROL><TBLCONTROLDEF><HDU_PK_ID>" & strPK & "</HDU_PK_ID></TBLCONTROLDEF>"
    End Function
End Class
