Namespace INTACCTS.BL
    ''' <summary>
    ''' Only holds the screen schema, via the ScrXmlSchema property inherited from BL_ScreenSchema.
    ''' </summary>
    Public Class BL_LoanMasterEntry
        Inherits BL_ScreenSchema
    End Class
End Namespace
