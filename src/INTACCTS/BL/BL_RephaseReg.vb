Namespace INTACCTS.BL
    ''' <summary>Key checks for the rephasement register screen (CRT_tRephaseReg).</summary>
    Public Class BL_RephaseReg
        Inherits BL_Register

        Public Sub New()
            MyBase.New("CRT_tRephaseReg", "SI_No")
        End Sub
    End Class
End Namespace
