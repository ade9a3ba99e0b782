Namespace OM_Reports
    ''' <summary>Opens a report: the address the front end shows it at.</summary>
    Public Class Report

        ''' <summary>Reports/&lt;code&gt;.aspx?User=&lt;user&gt; followed by each "name=value" parameter, values URL-encoded.</summary>
        Public Function ViewReport(ByVal strUnqID As String, ByVal strRptCode As Object, ByVal strUserID As String, ByVal arrParams() As String,
                                   Optional ByVal objExtra1 As Object = Nothing, Optional ByVal objExtra2 As Object = Nothing) As String
            ' The user id always comes first in the query and is escaped so that characters such
            ' as "&" cannot start a new parameter.
            Dim lstQuery As New List(Of String) From {"User=" & Uri.EscapeDataString(strUserID)}
            ' A Nothing parameter array is treated as empty, so the address then carries only
            ' User.
            For Each strParam As String In If(arrParams, New String() {})
                Dim intEq As Integer = strParam.IndexOf("="c)
                ' The parameter is split at its first "=" only, so "From=a=b" becomes
                ' "From=a%3Db". A parameter without "=" is escaped whole as a bare name.
                lstQuery.Add(If(intEq < 0, Uri.EscapeDataString(strParam), Uri.EscapeDataString(strParam.Substring(0, intEq)) & "=" & Uri.EscapeDataString(strParam.Substring(intEq + 1))))
            Next
            Return "Reports/" & Uri.EscapeDataString(Convert.ToString(strRptCode)) & ".aspx?" & String.Join("&", lstQuery)
        End Function

    End Class
End Namespace
