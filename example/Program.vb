Imports System.IO
Imports System.Reflection

''' <summary>
''' Does the front end's part: creates a screen component by its full name, sets the public properties given with
''' --set (a value @FILE is that file's text), calls one public entry with the request file's text as its XML
''' parameter (the String parameter whose name holds "xml"; a DataSet parameter is read from the request file) and
''' the words that follow as its other parameters in order, and prints the result and each ByRef argument after it.
''' Usage: example [--set NAME=VALUE ...] COMPONENT ENTRY REQUEST.xml [ARGUMENT ...]
''' </summary>
Public Module Program

    Function Main(ByVal args() As String) As Integer
        Dim lstSets As New List(Of String)
        While args.Length > 1 AndAlso args(0) = "--set"
            lstSets.Add(args(1))
            args = args.Skip(2).ToArray()
        End While
        If args.Length < 3 Then
            Console.Error.WriteLine("usage: example [--set NAME=VALUE ...] COMPONENT ENTRY REQUEST.xml [ARGUMENT ...]")
            Return 2
        End If
        Dim strRequest As String = File.ReadAllText(args(2))
        Dim objComponent As Object = Activator.CreateInstance(GetType(WELNONO.DAL_Address).Assembly.GetType(args(0), True))
        For Each strSet As String In lstSets
            Dim strValue As String = strSet.Substring(strSet.IndexOf("="c) + 1)
            objComponent.GetType().GetProperty(strSet.Split("="c)(0)).SetValue(objComponent, If(strValue.StartsWith("@"), File.ReadAllText(strValue.Substring(1)), strValue))
        Next
        Dim objEntry As MethodInfo = objComponent.GetType().GetMethods().First(Function(m) m.Name.Equals(args(1), StringComparison.OrdinalIgnoreCase))
        Dim arrParams() As ParameterInfo = objEntry.GetParameters()
        Dim objXmlParam As ParameterInfo = arrParams.FirstOrDefault(Function(p) p.ParameterType Is GetType(String) AndAlso p.Name.Contains("xml", StringComparison.OrdinalIgnoreCase))
        Dim lstWords As New Queue(Of String)(args.Skip(3))
        Dim arrArgs(arrParams.Length - 1) As Object
        For intParam As Integer = 0 To arrParams.Length - 1
            Dim objParam As ParameterInfo = arrParams(intParam)
            Dim objType As Type = If(objParam.ParameterType.IsByRef, objParam.ParameterType.GetElementType(), objParam.ParameterType)
            If objParam Is objXmlParam Then
                arrArgs(intParam) = strRequest
            ElseIf objType Is GetType(DataSet) Then
                Dim ds As New DataSet
                ds.ReadXml(New StringReader(strRequest))
                arrArgs(intParam) = ds
            ElseIf lstWords.Count > 0 Then
                Dim strWord As String = lstWords.Dequeue()
                arrArgs(intParam) = If(objType.IsArray, strWord.Split(","c), Convert.ChangeType(strWord, objType))
            ElseIf objParam.IsOptional Then
                arrArgs(intParam) = objParam.DefaultValue
            ElseIf objType.IsArray Then
                arrArgs(intParam) = Array.CreateInstance(objType.GetElementType(), 3)
            End If
        Next
        PrintValue(objEntry.Invoke(objComponent, arrArgs))
        For intParam As Integer = 0 To arrParams.Length - 1
            If arrParams(intParam).ParameterType.IsByRef Then PrintValue(arrArgs(intParam))
        Next
        Return 0
    End Function

    ''' <summary>Prints each element of a String array on its own line, a DataSet as its XML, anything else as its text.</summary>
    Private Sub PrintValue(ByVal objValue As Object)
        If TypeOf objValue Is String() Then
            For Each strLine As String In DirectCast(objValue, String())
                Console.WriteLine(strLine)
            Next
        ElseIf TypeOf objValue Is DataSet Then
            Console.WriteLine(DirectCast(objValue, DataSet).GetXml())
        Else
            Console.WriteLine(objValue)
        End If
    End Sub

End Module
