Namespace BL_INTACCTS
    ''' <summary>Business layer of OM_MarkToMarketOfGOI; the screen only hands it its schema and captions.</summary>
    Public Class ClsBL_MarkToMarketOfGOI
        Public Property ScrXmlSchema As String
        Public Property ScrXmlCaption As String
    End Class
End Namespace
