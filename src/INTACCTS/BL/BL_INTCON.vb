Namespace INTACCTS.BL
    ''' <summary>Key checks for the interest concession screen (CRT_tInterest_Concession).</summary>
    Public Class BL_INTCON
        Inherits BL_Register

        Public Sub New()
            MyBase.New("CRT_tInterest_Concession", "SI_No")
        End Sub
    End Class
End Namespace
