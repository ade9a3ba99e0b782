Namespace INTACCTS.BL
    ''' <summary>Business layer of the penalty waiver register; the screens only hand it the screen schema.</summary>
    Public Class BL_PENWAIREG
        Public Property ScrXmlSchema As String
    End Class
End Namespace
