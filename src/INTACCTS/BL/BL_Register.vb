Imports TTDataAccess.FRW.TTDataAccess
Imports WELNONOFRW.FRW.TTDeveloper
Imports WELNONOFRW.FRW.TTXMLMessage

Namespace INTACCTS.BL
    ''' <summary>
    ''' Key checks for a credit register screen before it views a record: the key field of the
    ''' screen's table must be filled, and the record must be stored.
    ''' </summary>
    Public MustInherit Class BL_Register
        Private ReadOnly strTable As String
        Private ReadOnly strKey As String
        Private ReadOnly strXmlTable As String
        Public ScrXmlSchema As String

        Protected Sub New(ByVal strDBTable As String, ByVal strKeyCol As String, Optional ByVal strXmlTbl As String = "")
            strTable = strDBTable
            strKey = strKeyCol
            strXmlTable = If(strXmlTbl = "", strDBTable, strXmlTbl)
        End Sub

        Private Function FnKeyValue(ByVal strXml As String) As String
            Dim ds As DataSet = New StrManip().FnXMLToDS(strXml)
            If Not ds.Tables.Contains(strXmlTable) OrElse ds.Tables(strXmlTable).Rows.Count = 0 Then Return ""
            If Not ds.Tables(strXmlTable).Columns.Contains(strKey) Then Return ""
            Return Convert.ToString(ds.Tables(strXmlTable).Rows(0)(strKey))
        End Function

        ''' <summary>
        ''' "-1" when the request carries a key value. Otherwise "0" and, in element 1, the screen reply
        ''' with message V001, which the screen returns as it is.
        ''' </summary>
        Public Function FnKeyvaldtn(ByVal strUnqID As String, ByVal strXml As String) As String()
            If FnKeyValue(strXml).Trim() <> "" Then Return New String() {"-1", "", ""}
            Return FnRefusal(strXml, "V001", "VALIDATION")
        End Function

        ''' <summary>
        ''' "-1" when the record is stored. Otherwise "0" and, in element 1, the screen reply with
        ''' message P019, which the screen returns as it is.
        ''' </summary>
        Public Function FnChkExists(ByVal strUnqID As String, ByVal strXml As String) As String()
            Dim objCount As Object = New DAComCon().FnExecScalar(strUnqID, "SELECT COUNT(*) FROM " & strTable & " WHERE " & strKey & "=@K", "@K", FnKeyValue(strXml))
            If CInt(objCount) > 0 Then Return New String() {"-1", "", ""}
            Return FnRefusal(strXml, "P019", "PROCESS")
        End Function

        ''' <summary>"0" and the screen reply of strXml with that message.</summary>
        Private Function FnRefusal(ByVal strXml As String, ByVal strMsgID As String, ByVal strType As String) As String()
            Dim objMsg As New clsXMLMessage
            Dim Coln() As Collection = Nothing
            Dim ds As New DataSet
            Dim strErr As String = ""
            objMsg.FuncGetXMLString(strXml, Coln, ds, strErr)
            Dim strLang As String = New WELNONO.WELNONOGEN.clsWELNONOGEN().FnRtnEntColValue(Coln, "evUsrBrwLang")
            strErr = objMsg.FuncAppendMessage(strErr, strMsgID, strType, New StrManip().FNReadResource(strMsgID, strLang, "MSG"))
            Return New String() {"0", objMsg.FuncSetXMLString(Coln, ds, strErr), ""}
        End Function
    End Class
End Namespace
