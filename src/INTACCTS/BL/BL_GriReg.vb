Namespace INTACCTS.BL
    ''' <summary>Business rules of the grievance register screen; the screen only hands it the screen schema.</summary>
    Public Class BL_GriReg
        Public ScrXmlSchema As String
    End Class
End Namespace
