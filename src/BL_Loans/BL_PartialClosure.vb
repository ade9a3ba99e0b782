Namespace BL_Loans
    ''' <summary>Business layer of the partial closure screen; the screen calls none of its members.</summary>
    Public Class BL_PartialClosure
    End Class
End Namespace
