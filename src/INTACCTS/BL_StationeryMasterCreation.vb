Namespace INTACCTS
    ''' <summary>Screen schema and captions the screen hands over before each DAL call.</summary>
    Public Class BL_StationeryMasterCreation
        Public Property ScrXmlSchema As String
        Public Property ScrXmlCaption As String
    End Class
End Namespace
