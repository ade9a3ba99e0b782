Imports WELNONO.OM_INTACCTS

''' <summary>Uniforms register: the tests of WelfareRegisterTests (OM_EducationAidTests.vb) with the messages of its screen.</summary>
Public Class OM_UniformsTests
    Inherits WelfareRegisterTests

    Public Sub New()
        MyBase.New(Function() New OM_Uniforms, "INT_tUniforms",
            "SchoolName RepBy TotNoStud Branch UnifmAmount NoteAmount OthCharg WheReject Remarks", "P020 P020 P020 E001 1")
    End Sub

    <Fact> Public Sub ApprovalEmptiesTheQueue()
        SaveApproved()
        Assert.Equal(0, TestDb.Query("SELECT * FROM FRW_tUnAuth").Rows.Count)
    End Sub
End Class
