Namespace INTACCTS.BL
    ''' <summary>Business checks shared by the account status and staff welfare screens.</summary>
    Public Class BL_ChngAcctStatus

        Public Property ScrXmlSchema As String
        Public Property ScrXmlCaption As String

        ''' <summary>
        ''' The key of a screen is the first column of its first table. "-1" with the request when the key is
        ''' given; "0" with the reply carrying message V002 for that field when it is empty or missing.
        ''' </summary>
        Public Function FnKeyFiledValdtion(ByVal strXml As String, ByVal strUnqID As String) As String()
            Dim objXMLMsg As New WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage
            Dim ColnEntVar() As Collection = Nothing
            Dim ds As New DataSet
            Dim strErrMsg As String = ""
            objXMLMsg.FuncGetXMLString(strXml, ColnEntVar, ds, strErrMsg, ScrXmlSchema)
            Dim dtMain As DataTable = ds.Tables(0)
            If dtMain.Rows.Count > 0 AndAlso Convert.ToString(dtMain.Rows(0)(0)).Trim() <> "" Then Return New String() {"-1", strXml, ""}
            Dim strLang As String = New WELNONOGEN.clsWELNONOGEN().FnRtnEntColValue(ColnEntVar, "evUsrBrwLang")
            Dim strCaption As String = WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage.FnReadCaption(ScrXmlCaption, dtMain.TableName, dtMain.Columns(0).ColumnName)
            Dim strText As String = WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage.FnAssgnMsgParam(strCaption, New WELNONOFRW.FRW.TTDeveloper.StrManip().FNReadResource("V002", strLang, "MSG"))
            strErrMsg = objXMLMsg.FuncAppendMessage(strErrMsg, "V002", "VALIDATION", strText)
            Return New String() {"0", objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strErrMsg), ""}
        End Function

    End Class
End Namespace
