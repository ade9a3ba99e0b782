''' <summary>Business operation component of the transaction screens; the screens create it but call none of its members.</summary>
Public Class clsBusnsOprtnComp
End Class
