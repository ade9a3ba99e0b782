Namespace DAL_INTACCTS
    ''' <summary>
    ''' Broker master data layer. OM_BankEntry creates one but calls no member of it.
    ''' </summary>
    Public Class DAL_BrokerMaster
    End Class
End Namespace
