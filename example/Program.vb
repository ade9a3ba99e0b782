Imports System.IO
Imports System.Reflection

''' <summary>
''' Does the front end's part: creates a screen component by its full name, calls one public entry with the
''' request file's text and the words that follow, and prints the result.
''' Usage: example COMPONENT ENTRY REQUEST.xml [ARGUMENT ...]
''' </summary>
Module Program

    Function Main(ByVal args() As String) As Integer
        If args.Length < 3 Then
            Console.Error.WriteLine("usage: example COMPONENT ENTRY REQUEST.xml [ARGUMENT ...]")
            Return 2
        End If
        Dim strRequest As String = File.ReadAllText(args(2))
        Dim objComponent As Object = Activator.CreateInstance(GetType(WELNONO.DAL_Address).Assembly.GetType(args(0), True))
        Dim objEntry As MethodInfo = objComponent.GetType().GetMethods().First(Function(m) m.Name.Equals(args(1), StringComparison.OrdinalIgnoreCase))
        Dim lstWords As New Queue(Of String)({strRequest}.Concat(args.Skip(3)))
        Dim lstArgs As New List(Of Object)
        For Each objParam As ParameterInfo In objEntry.GetParameters()
            Dim objType As Type = If(objParam.ParameterType.IsByRef, objParam.ParameterType.GetElementType(), objParam.ParameterType)
            If objType Is GetType(DataSet) Then
                Dim ds As New DataSet
                ds.ReadXml(New StringReader(strRequest))
                lstArgs.Add(ds)
            ElseIf lstWords.Count > 0 Then
                Dim strWord As String = lstWords.Dequeue()
                lstArgs.Add(If(objType.IsArray, strWord.Split(","c), Convert.ChangeType(strWord, objType)))
            ElseIf objParam.IsOptional Then
                lstArgs.Add(objParam.DefaultValue)
            ElseIf objType.IsArray Then
                lstArgs.Add(Array.CreateInstance(objType.GetElementType(), 3))
            Else
                lstArgs.Add(Nothing)
            End If
        Next
        Dim objResult As Object = objEntry.Invoke(objComponent, lstArgs.ToArray())
        If TypeOf objResult Is String() Then
            For Each strLine As String In DirectCast(objResult, String())
                Console.WriteLine(strLine)
            Next
        ElseIf TypeOf objResult Is DataSet Then
            Console.WriteLine(DirectCast(objResult, DataSet).GetXml())
        Else
            Console.WriteLine(objResult)
        End If
        Return 0
    End Function

End Module
