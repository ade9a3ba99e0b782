Namespace INTACCTS.BL
    ''' <summary>Business layer of the panel lawyers and bank entry screens; they only hand it the screen schema.</summary>
    Public Class ClsBL_PanelLawyer
        Public Property ScrXmlSchema As String
    End Class
End Namespace
