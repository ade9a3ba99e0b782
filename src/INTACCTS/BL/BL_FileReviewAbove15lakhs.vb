Imports WELNONO.DAL_INTACCTS
Imports WELNONO.WELNONOGEN
Imports WELNONOFRW.FRW.TTDeveloper
Imports WELNONOFRW.FRW.TTXMLMessage

Namespace INTACCTS.BL
    ''' <summary>
    ''' Checks of OM_FileReviewAbove15lakhs before a review is shown. Each takes the request XML and
    ''' answers "-1" when the check passes, or "0" with the reply XML carrying the message.
    ''' </summary>
    Public Class BL_FileReviewAbove15lakhs
        Public Property ScrXmlSchema As String

        ''' <summary>The key field SLNo of TBLCONTROL must be filled (V001 otherwise).</summary>
        Public Function FnKeyvaldtn(ByVal strUnqID As String, ByVal strXml As String) As String()
            Return FnCheck(strXml, "V001", Function(strSlNo) strSlNo <> "")
        End Function

        ''' <summary>The review named by SLNo must exist (P019 otherwise).</summary>
        Public Function FnChkExists(ByVal strUnqID As String, ByVal strXml As String) As String()
            Dim objDAL As New DAL_FileReviewAbove15lakhs
            Return FnCheck(strXml, "P019", Function(strSlNo) objDAL.FuncINT_sViewFileReviewAbove15lakhs(strUnqID, strSlNo, False)(0) = "-1")
        End Function

        Private Function FnCheck(ByVal strXml As String, ByVal strMsgID As String, ByVal fnPass As Func(Of String, Boolean)) As String()
            Dim objXMLMsg As New clsXMLMessage
            Dim ColnEntVar() As Collection = Nothing
            Dim ds As New DataSet, strErr As String = ""
            objXMLMsg.FuncGetXMLString(strXml, ColnEntVar, ds, strErr, ScrXmlSchema)
            If fnPass(ds.Tables("TBLCONTROL").Rows(0)("SLNo").ToString()) Then Return New String(2) {"-1", "", ""}
            Dim strLang As String = New clsWELNONOGEN().FnRtnEntColValue(ColnEntVar, "evUsrBrwLang")
            Dim strText As String = clsXMLMessage.FnAssgnMsgParam("SLNo", New StrManip().FNReadResource(strMsgID, strLang, "MSG"))
            strErr = objXMLMsg.FuncAppendMessage(strErr, strMsgID, "VALIDATION", strText)
            Return New String(2) {"0", objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strErr), ""}
        End Function
    End Class
End Namespace
