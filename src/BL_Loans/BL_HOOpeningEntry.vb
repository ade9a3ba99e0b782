Namespace BL_Loans
    ''' <summary>Business layer of the opening entry screen; the screen calls none of its members.</summary>
    Public Class BL_HOOpeningEntry
    End Class
End Namespace
