' Stand-in for the outside framework (WELNONOFRW): reads a request into session values and tables,
' writes the reply with its messages.
Imports System.IO

Namespace WELNONOFRW.FRW.TTXMLMessage
    Public Class clsXMLMessage

        ''' <summary>ENTVAR values into Coln(0), each item {name, value} keyed by its name; the other tables into ds (a new one when ds is Nothing).</summary>
        Public Sub FuncGetXMLString(ByVal strXml As String, ByRef Coln() As Collection, ByRef ds As DataSet, ByRef strErrMsg As Object, Optional ByVal strSchema As String = "")
            Dim xDoc As XDocument = XDocument.Parse(strXml)
            If ds Is Nothing Then ds = New DataSet
            Dim colnEnt As New Collection
            Dim xEnt As XElement = xDoc.Root.Element("ENTVAR")
            If xEnt IsNot Nothing Then
                For Each xVal As XElement In xEnt.Elements()
                    If colnEnt.Contains(xVal.Name.LocalName) Then colnEnt.Remove(xVal.Name.LocalName)
                    colnEnt.Add(New String() {xVal.Name.LocalName, xVal.Value}, xVal.Name.LocalName)
                Next
            End If
            Coln = New Collection() {colnEnt}
            FnReadTables(xDoc, ds)
        End Sub

        ''' <summary>ENTVAR as a table of dsHdr, the other tables into ds.</summary>
        Public Sub FuncGetXMLString(ByVal strXml As String, ByVal dsHdr As DataSet, ByVal ds As DataSet, ByRef strErrMsg As Object)
            Dim xDoc As XDocument = XDocument.Parse(strXml)
            dsHdr.Reset()
            Dim xEnt As XElement = xDoc.Root.Element("ENTVAR")
            If xEnt IsNot Nothing Then dsHdr.ReadXml(New StringReader(New XElement("ENTVARS", xEnt).ToString()))
            FnReadTables(xDoc, ds)
        End Sub

        Private Sub FnReadTables(ByVal xDoc As XDocument, ByVal ds As DataSet)
            xDoc.Root.Elements("ENTVAR").Remove()
            xDoc.Root.Elements("MESSAGES").Remove()
            ds.Reset()
            If xDoc.Root.HasElements Then ds.ReadXml(New StringReader(xDoc.ToString()))
            ds.DataSetName = xDoc.Root.Name.LocalName
        End Sub

        ''' <summary>The reply: the session values, the tables of ds and the messages collected.</summary>
        Public Function FuncSetXMLString(ByVal Coln() As Collection, ByVal ds As DataSet, ByVal strErrMsg As Object) As String
            Dim xRoot As XElement
            If ds Is Nothing Then
                xRoot = New XElement("DETAIL")
            Else
                xRoot = XElement.Parse(ds.GetXml())
            End If
            Dim xEnt As New XElement("ENTVAR")
            If Coln IsNot Nothing AndAlso Coln.Length > 0 AndAlso Coln(0) IsNot Nothing Then
                For Each arrItem As String() In Coln(0)
                    xEnt.Add(New XElement(arrItem(0), arrItem(1)))
                Next
            End If
            xRoot.AddFirst(xEnt)
            xRoot.Add(XElement.Parse("<MESSAGES>" & Convert.ToString(strErrMsg) & "</MESSAGES>"))
            Return xRoot.ToString(SaveOptions.DisableFormatting)
        End Function

        Public Function FuncAppendMessage(ByVal strErrMsg As Object, ByVal strMsgID As Object, ByVal strMsgType As Object, ByVal strMsgText As Object, Optional ByVal strExtra As Object = "") As String
            Return Convert.ToString(strErrMsg) & New XElement("MESSAGE",
                New XElement("MSGID", Convert.ToString(strMsgID)),
                New XElement("MSGTYPE", Convert.ToString(strMsgType)),
                New XElement("MSGTEXT", Convert.ToString(strMsgText))).ToString(SaveOptions.DisableFormatting)
        End Function

        ''' <summary>The text of a message with the caption of the control it concerns.</summary>
        Public Function FnGetMsg(ByVal strMsgID As Object, ByVal strLang As String, ByVal strCtrl As Object, ByVal strTable As String, ByVal strCaption As String) As String
            Dim strText As String = New WELNONOFRW.FRW.TTDeveloper.StrManip().FNReadResource(strMsgID, strLang, "MSG")
            Return FnAssgnMsgParam(FnReadCaption(strCaption, strTable, Convert.ToString(strCtrl)), strText)
        End Function

        ''' <summary>Fills {0}, {1}, ... of the text with the parameters, given as "a|b".</summary>
        Public Shared Function FnAssgnMsgParam(ByVal strParams As Object, ByVal strText As Object) As String
            Dim arrParams() As String = Convert.ToString(strParams).Split("|"c)
            Dim strResult As String = Convert.ToString(strText)
            For intPrm As Integer = 0 To arrParams.Length - 1
                strResult = strResult.Replace("{" & intPrm & "}", arrParams(intPrm))
            Next
            Return strResult
        End Function

        ''' <summary>The caption of a field from the screen's caption XML (table element, field element); the field name when it has none.</summary>
        Public Shared Function FnReadCaption(ByVal strCaptionXml As String, ByVal strTable As String, ByVal strField As String) As String
            If Not String.IsNullOrWhiteSpace(strCaptionXml) AndAlso strCaptionXml.TrimStart().StartsWith("<") Then
                Dim xField As XElement = XElement.Parse(strCaptionXml).Descendants(strTable).Elements(strField).FirstOrDefault()
                If xField IsNot Nothing Then Return xField.Value
            End If
            Return strField
        End Function

        ''' <summary>The inner XML of the first element with that name; "" when there is none.</summary>
        Public Shared Function GetTagValue(ByVal strXml As String, ByVal strTag As String) As String
            Dim xTag As XElement = XElement.Parse(strXml).DescendantsAndSelf(strTag).FirstOrDefault()
            If xTag Is Nothing Then Return ""
            Return String.Concat(xTag.Nodes().Select(Function(n) n.ToString(SaveOptions.DisableFormatting)))
        End Function

    End Class

    ''' <summary>Declared by the product screens; no member is used.</summary>
    Public Structure udtEvents
    End Structure
End Namespace
