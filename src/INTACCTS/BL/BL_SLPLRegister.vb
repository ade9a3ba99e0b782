Namespace INTACCTS.BL
    ''' <summary>
    ''' Adds no rules; it holds only the inherited screen schema property ScrXmlSchema.
    ''' </summary>
    Public Class BL_SLPLRegister
        Inherits BL_ScreenSchema
    End Class
End Namespace
