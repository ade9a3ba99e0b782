Namespace INTACCTS.BL
    ''' <summary>Key checks for the staff loan application screen (CRT_tStaff_Loan_App_Master).</summary>
    Public Class BL_STALAPPMAS
        Inherits BL_Register

        Public Sub New()
            MyBase.New("CRT_tStaff_Loan_App_Master", "SI_No")
        End Sub
    End Class
End Namespace
