''' <summary>Interest routine of the transaction screens; the screens create it but call none of its members.</summary>
Public Class clsIRC_IntRoutine
End Class
