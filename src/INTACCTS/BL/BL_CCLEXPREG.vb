Namespace INTACCTS.BL
    ''' <summary>Business layer of the cash credit limit expiry register; the screens only hand it the screen schema.</summary>
    Public Class BL_CCLEXPREG
        Public Property ScrXmlSchema As String
    End Class
End Namespace
