Namespace INTACCTS.BL
    ''' <summary>Business layer of the panel valuers screen; it only hands it the screen schema.</summary>
    Public Class ClsBL_PanelValuers
        Public Property ScrXmlSchema As String
    End Class
End Namespace
