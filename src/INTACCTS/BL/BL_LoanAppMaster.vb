Namespace INTACCTS.BL
    ''' <summary>Key checks for the loan application screen (CRT_tLoanAPPMaster).</summary>
    Public Class BL_LoanAppMaster
        Inherits BL_Register

        Public Sub New()
            MyBase.New("CRT_tLoanAPPMaster", "SI_No")
        End Sub
    End Class
End Namespace
