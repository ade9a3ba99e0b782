Imports WELNONO.OM_INTACCTS

''' <summary>Education loan register: the tests of WelfareRegisterTests (OM_EducationAidTests.vb) with the messages of its screen.</summary>
Public Class OM_EducationlonTests
    Inherits BranchCheckedRegisterTests

    Public Sub New()
        MyBase.New(Function() New OM_Educationlon, "INT_tEducationLoan",
            "studname DtReceipt Course OthCourse Institname AcadYear ReqAmount SanctionAmt SancDt Branch WheRejected Remarks", "P006 P001 E001 E001 1")
    End Sub
End Class
