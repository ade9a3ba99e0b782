Namespace INTACCTS.BL
    ''' <summary>Business layer of the screen OM_GOIAccuredInterest; the screen creates it but calls none of its members.</summary>
    Public Class BL_GOIAccuredInterest
    End Class
End Namespace
