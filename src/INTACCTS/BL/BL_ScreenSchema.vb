Namespace INTACCTS.BL
    ''' <summary>Holds the screen schema a register screen hands over before it reads or writes.</summary>
    Public Class BL_ScreenSchema
        Public Property ScrXmlSchema As String
    End Class
End Namespace
