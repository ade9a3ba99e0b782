Namespace INTACCTS.BL
    ''' <summary>
    ''' Adds nothing of its own; ScrXmlSchema comes from BL_ScreenSchema and holds the screen
    ''' schema.
    ''' </summary>
    Public Class BL_FileRevReg
        Inherits BL_ScreenSchema
    End Class
End Namespace
