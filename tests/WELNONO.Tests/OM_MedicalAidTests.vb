Imports WELNONO.OM_INTACCTS

''' <summary>Medical aid register: the tests of WelfareRegisterTests (OM_EducationAidTests.vb) with the messages of its screen.</summary>
Public Class OM_MedicalAidTests
    Inherits BranchCheckedRegisterTests

    Public Sub New()
        MyBase.New(Function() New OM_MedicalAid, "INT_tMedicalAid",
            "AppName ReceiptDt DisName SanctionDt SancAmount DisburAmount Branch PaymentDt VochrNo WheRejected Remarks", "P020 P020 E001 P007 0")
    End Sub

    <Fact> Public Sub ModifyOfUnknownRecordIsRefused()
        Dim arrRet() As String = Run("FnSetToDB", TestDb.Request("MC", "maker", Tables("9")), False)
        Assert.Equal("0", arrRet(0))
        Assert.Equal("E001", TestDb.MsgIds(arrRet(1)))
    End Sub
End Class
