Imports WELNONO.OM_INTACCTS

''' <summary>Top scores register: the tests of WelfareRegisterTests (OM_EducationAidTests.vb) with the messages of its screen.</summary>
Public Class OM_TopscoresTests
    Inherits WelfareRegisterTests

    Public Sub New()
        ' The table name, the space-separated field list and the space-separated message string go
        ' to the shared welfare tests as they stand.
        MyBase.New(Function() New OM_Topscores, "INT_tTopScores",
            "StudName RepBy MarksObtain Percentge Rank YrPass InstitName Board AwardGiven AmountSaction Branch PaymentDt VouchrNo WheReject Remarks State", "P020 P020 E001 E001 1")
    End Sub

    <Fact> Public Sub ModifyOfUnknownRecordIsRefused()
        ' Key 9 is never saved, so modifying it must answer status 0 with E001.
        Dim arrRet() As String = Run("FnSetToDB", TestDb.Request("MC", "maker", Tables("9")), False)
        Assert.Equal("0", arrRet(0))
        Assert.Equal("E001", TestDb.MsgIds(arrRet(1)))
    End Sub
End Class
