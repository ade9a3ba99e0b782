Namespace INTACCTS.BL
    ''' <summary>Business layer of the screen OM_DebenAndBondsSelling; the screen creates it but calls none of its members.</summary>
    Public Class BL_DebenAndBondsSelling
    End Class
End Namespace
