Namespace SAM
    ''' <summary>Security services of the loan screens; they create it and call none of its members.</summary>
    Public Class ClsSecurity
    End Class
End Namespace
