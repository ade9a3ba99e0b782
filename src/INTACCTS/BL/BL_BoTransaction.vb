Namespace INTACCTS.BL
    ''' <summary>Business layer of the screen OM_BoTransaction; the screen creates it but calls none of its members.</summary>
    Public Class BL_BoTransaction
    End Class
End Namespace
