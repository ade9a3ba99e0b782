Namespace INTACCTS.BL
    ''' <summary>
    ''' Adds no members; it only carries the screen schema through inherited ScrXmlSchema.
    ''' </summary>
    Public Class BL_DDCJLARegister
        Inherits BL_ScreenSchema
    End Class
End Namespace
