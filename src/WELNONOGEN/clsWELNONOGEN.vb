Namespace WELNONOGEN
    ''' <summary>
    ''' Reads and changes the session values (ENTVAR) that clsXMLMessage.FuncGetXMLString puts into the first
    ''' Collection of the array, each item {name, value} keyed by its name.
    ''' </summary>
    Public Class clsWELNONOGEN

        ''' <summary>The value of the named session value; "" when the request has none.</summary>
        Public Function FnRtnEntColValue(ByVal ColnEntVar() As Collection, ByVal strName As String) As String
            If ColnEntVar Is Nothing OrElse ColnEntVar(0) Is Nothing OrElse Not ColnEntVar(0).Contains(strName) Then Return ""
            Return ColnEntVar(0)(strName)(1)
        End Function

        ''' <summary>Sets the named session value, adding it when the request has none.</summary>
        Public Sub FnChngEntColValues(ByVal ColnEntVar() As Collection, ByVal strName As String, Optional ByVal strValue As String = "")
            If ColnEntVar(0).Contains(strName) Then
                Dim arrItem() As String = ColnEntVar(0)(strName)
                arrItem(1) = strValue
            Else
                ColnEntVar(0).Add(New String() {strName, strValue}, strName)
            End If
        End Sub

    End Class
End Namespace
