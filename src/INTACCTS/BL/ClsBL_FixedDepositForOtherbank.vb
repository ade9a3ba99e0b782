Namespace INTACCTS.BL
    ''' <summary>Business layer of OM_FixedDepositForOtherbank; the screen only hands it its schema.</summary>
    Public Class ClsBL_FixedDepositForOtherbank
        Public Property ScrXmlSchema As String
    End Class
End Namespace
