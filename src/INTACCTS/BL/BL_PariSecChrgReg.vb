Namespace INTACCTS.BL
    ''' <summary>
    ''' Declares no members; the inherited ScrXmlSchema property carries the screen's schema.
    ''' </summary>
    Public Class BL_PariSecChrgReg
        Inherits BL_ScreenSchema
    End Class
End Namespace
