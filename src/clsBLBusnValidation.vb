''' <summary>Business rules of the transaction screens; the screens create it but call none of its members.</summary>
Public Class clsBLBusnValidation
End Class
