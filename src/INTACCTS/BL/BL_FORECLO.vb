Namespace INTACCTS.BL
    ''' <summary>Business rules of the foreclosure register screen; the screen only hands it the screen schema.</summary>
    Public Class BL_FORECLO
        Public ScrXmlSchema As String
    End Class
End Namespace
