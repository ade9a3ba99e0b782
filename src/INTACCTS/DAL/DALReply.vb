Namespace INTACCTS.DAL
    ''' <summary>
    ''' The reply shapes the account-status and recovery DAL classes hand to their screens: slot 0 the status,
    ''' slot 1 the rows as XML (or the message XML the screen carries on).
    ''' </summary>
    Public Module DALReply
        ''' <summary>
        ''' "-1" and the first table as XML when it has a row, else "0" and "". Null cells go out as "" so that every
        ''' column reaches the screen (the XML leaves null cells out, and the screens read columns by name).
        ''' </summary>
        Public Function FnRows(ByVal ds As DataSet) As String()
            If ds.Tables.Count = 0 OrElse ds.Tables(0).Rows.Count = 0 Then Return New String() {"0", ""}
            For Each dr As DataRow In ds.Tables(0).Rows
                For Each dc As DataColumn In ds.Tables(0).Columns
                    If IsDBNull(dr(dc)) AndAlso dc.DataType Is GetType(String) Then dc.ReadOnly = False : dr(dc) = ""
                Next
            Next
            Return New String() {"-1", ds.GetXml()}
        End Function

        ''' <summary>
        ''' strDone when blnDone, else strNotDone; slot 1 carries strMsg.
        ''' </summary>
        Public Function FnDone(ByVal blnDone As Boolean, Optional ByVal strDone As String = "-1", Optional ByVal strNotDone As String = "0", Optional ByVal strMsg As String = "") As String()
            Return New String() {If(blnDone, strDone, strNotDone), strMsg}
        End Function
    End Module
End Namespace
