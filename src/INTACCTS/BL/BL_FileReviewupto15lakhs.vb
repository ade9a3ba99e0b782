Namespace INTACCTS.BL
    ''' <summary>Business layer of OM_FileReviewupto15lakhs; the screen only hands it its schema.</summary>
    Public Class BL_FileReviewupto15lakhs
        Public Property ScrXmlSchema As String
    End Class
End Namespace
