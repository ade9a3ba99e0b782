Imports WELNONO.OM_INTACCTS

''' <summary>Solatium register: the tests of WelfareRegisterTests (OM_EducationAidTests.vb) with the messages of its screen.</summary>
Public Class OM_SolatiumTests
    Inherits WelfareRegisterTests

    Public Sub New()
        MyBase.New(Function() New OM_Solatium, "INT_tSolatium",
            "DelName ExpDate NatDeath SancAmount Branch PaymentDt VouchrNo WheReject Remarks", "P020 P020 P020 P007 0")
    End Sub

    <Fact> Public Sub NumberUsedTwiceIsRefused()
        SaveApproved()
        Assert.Equal("0", SetToDB("NC", "other", "second")(0))
    End Sub
End Class
