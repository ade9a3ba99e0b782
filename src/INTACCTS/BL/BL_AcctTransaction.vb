Namespace INTACCTS.BL
    ''' <summary>Business layer of the account transaction screens; they only hand it the screen schema.</summary>
    Public Class BL_AcctTransaction
        Public Property ScrXmlSchema As String
    End Class
End Namespace
