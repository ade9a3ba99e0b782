Namespace INTACCTS.BL
    ''' <summary>Business layer of the screen OM_AcctTransaction_TDS; the screen creates it but calls none of its members.</summary>
    Public Class BL_AcctTransaction_TDS
    End Class
End Namespace
