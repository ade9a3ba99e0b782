Imports TTDataAccess.FRW.TTDataAccess
Imports WELNONOFRW.FRW.TTXMLMessage

Namespace BRValidation
    ''' <summary>
    ''' Business rules a screen's data must meet before it is posted. The rules of a menu are rows of
    ''' GEN_tBRRule (MnuID, Oprtn, RuleID, RuleSQL, MsgID, TblName, FldName, Override). A rule with
    ''' an empty Oprtn applies to every operation. RuleSQL is a query that returns a value other than
    ''' 0, "" or NULL when the rule is broken; it may name any field of the screen XML as a
    ''' parameter (@AcctID) and also @MnuID, @Oprtn, @UsrID and @LogDt.
    ''' </summary>
    Public Class ClsBRValidation

        ''' <summary>
        ''' Checks every rule of the menu and operation. Answers "-1" when each rule holds or, with
        ''' AllowOverride, is broken but marked Override "Y"; else "0" and, in element 1, the
        ''' messages of the broken rules (MsgID text, {0} being the caption of FldName).
        ''' </summary>
        Public Function FnBrValidation(ByVal strMnuId As String, ByVal strXml As String, ByVal strOperation As String, ByVal strUnqID As String, ByVal strLang As String, ByVal AllowOverride As Boolean, ByVal strCaption As String, ByVal strLogDt As String, ByVal strUserID As String, ByVal strRsvd1 As String, ByVal strRsvd2 As String) As String()
            Dim objCon As New DAComCon, objXMLMsg As New clsXMLMessage
            Dim lstParam As New List(Of Object) From {"@MnuID", strMnuId, "@Oprtn", strOperation, "@UsrID", strUserID, "@LogDt", strLogDt}
            Dim xDoc As New XmlDocument
            xDoc.LoadXml(strXml)
            For Each xNode As XmlNode In xDoc.SelectNodes("//*[not(*)]")
                If Not lstParam.Contains("@" & xNode.Name) Then lstParam.AddRange({"@" & xNode.Name, xNode.InnerText})
            Next

            Dim dsRule As DataSet = objCon.FnGetDataSet(strUnqID, "SELECT * FROM GEN_tBRRule WHERE MnuID = @MnuID AND (IFNULL(Oprtn, '') = '' OR Oprtn = @Oprtn) ORDER BY RuleID", "@MnuID", strMnuId, "@Oprtn", strOperation)
            Dim strErr As String = ""
            For Each drRule As DataRow In dsRule.Tables(0).Rows
                Dim objVal As Object = objCon.FnExecScalar(strUnqID, CStr(drRule("RuleSQL")), lstParam.ToArray())
                Dim blnBroken As Boolean = Not (objVal Is Nothing OrElse IsDBNull(objVal) OrElse CStr(objVal) = "" OrElse CStr(objVal) = "0")
                If blnBroken AndAlso Not (AllowOverride AndAlso drRule("Override").ToString() = "Y") Then
                    Dim strText As String = objXMLMsg.FnGetMsg(CStr(drRule("MsgID")), strLang, drRule("FldName").ToString(), drRule("TblName").ToString(), strCaption)
                    strErr = objXMLMsg.FuncAppendMessage(strErr, CStr(drRule("MsgID")), "VALIDATION", strText)
                End If
            Next
            Return New String(2) {If(strErr = "", "-1", "0"), strErr, ""}
        End Function
    End Class
End Namespace
