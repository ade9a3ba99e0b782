Imports WELNONO.INTACCTS.OM

Public Class OM_BoTransactionTests
    Inherits AcctTransactionScreenTests

    Protected Overrides Function Screen() As Object
        Return New OM_BoTransaction()
    End Function

End Class
