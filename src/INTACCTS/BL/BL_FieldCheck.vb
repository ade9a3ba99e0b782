Namespace INTACCTS.BL
    ''' <summary>Required-field check shared by the internal account screens' business rules.</summary>
    Public Class BL_FieldCheck
        ''' <summary>
        ''' The V002 message (caption of the field from strCaption) for the first of the fields that is
        ''' missing or empty in row 0 of table strTbl; "" when all are filled.
        ''' </summary>
        Public Shared Function FnMissing(ByVal ds As DataSet, ByVal strTbl As String, ByVal strCaption As String, ByVal ParamArray arrFld() As String) As String
            Dim dr As DataRow = ds.Tables(strTbl).Rows(0)
            For Each strFld As String In arrFld
                If Not dr.Table.Columns.Contains(strFld) OrElse Trim(dr(strFld).ToString()) = "" Then
                    Dim strText As String = New WELNONOFRW.FRW.TTDeveloper.StrManip().FNReadResource("V002")
                    strText = WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage.FnAssgnMsgParam(WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage.FnReadCaption(strCaption, strTbl, strFld), strText)
                    Return New WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage().FuncAppendMessage("", "V002", "VALIDATION", strText, "")
                End If
            Next
            Return ""
        End Function
    End Class
End Namespace
