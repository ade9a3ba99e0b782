Namespace INTACCTS.BL
    ''' <summary>Business layer of the ARC permission register and part payment screens; the screens only hand it the screen schema.</summary>
    Public Class BL_ARCPERREG
        Public Property ScrXmlSchema As String
    End Class
End Namespace
