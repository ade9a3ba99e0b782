Namespace INTACCTS.BL
    ''' <summary>Key checks for the delegation of loan sanctioning screen (INT_tDelegationOfLoanSanctioning, fields in TBLCONTROL).</summary>
    Public Class BL_DelegatioOfLoanSanctioning
        Inherits BL_Register

        Public Sub New()
            MyBase.New("INT_tDelegationOfLoanSanctioning", "SlNo", "TBLCONTROL")
        End Sub
    End Class
End Namespace
