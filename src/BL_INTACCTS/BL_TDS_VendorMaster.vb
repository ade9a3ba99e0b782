Namespace BL_INTACCTS
    ''' <summary>Screen schema and captions the TDS vendor screen hands over before each DAL call.</summary>
    Public Class BL_TDS_VendorMaster
        Public Property ScrXmlSchema As String
        Public Property ScrXmlCaption As String
    End Class
End Namespace
