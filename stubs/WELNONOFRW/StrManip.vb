' Stand-in for the outside framework (WELNONOFRW): conversions between XML and DataSets, and message texts.
Imports System.IO

Namespace WELNONOFRW.FRW.TTDeveloper
    Public Class StrManip

        Private Shared Messages As Dictionary(Of String, String)

        Public Function FnXMLToDS(ByVal strXml As Object, Optional ByVal strSchema As String = "") As DataSet
            Dim ds As New DataSet
            If Not IsDBNull(strXml) AndAlso Not String.IsNullOrWhiteSpace(CStr(strXml)) Then
                ds.ReadXml(New StringReader(CStr(strXml)))
            End If
            Return ds
        End Function

        Public Function FnDSToXML(ByVal ds As DataSet) As String
            Return ds.GetXml()
        End Function

        Public Function FnXMLInEltFrmt(ByVal ds As DataSet) As String
            Return ds.GetXml()
        End Function

        ''' <summary>Each row as one element named after its table, each column as an attribute.</summary>
        Public Function FnXMLInAttrFrmt(ByVal ds As DataSet) As String
            Dim xRoot As New XElement(If(String.IsNullOrEmpty(ds.DataSetName), "NewDataSet", ds.DataSetName))
            For Each dt As DataTable In ds.Tables
                For Each dr As DataRow In dt.Rows
                    Dim xRow As New XElement(XmlConvert.EncodeLocalName(dt.TableName))
                    For Each dc As DataColumn In dt.Columns
                        If Not IsDBNull(dr(dc)) Then xRow.SetAttributeValue(XmlConvert.EncodeLocalName(dc.ColumnName), dr(dc).ToString())
                    Next
                    xRoot.Add(xRow)
                Next
            Next
            Return xRoot.ToString(SaveOptions.DisableFormatting)
        End Function

        ''' <summary>The text of a message id, from Resources/Messages.xml next to the binaries.</summary>
        Public Function FNReadResource(ByVal strID As Object, Optional ByVal strLang As String = "", Optional ByVal strKind As String = "MSG") As String
            If Messages Is Nothing Then
                Dim dicMsg As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
                Dim strFile As String = Path.Combine(AppContext.BaseDirectory, "Resources", "Messages.xml")
                If File.Exists(strFile) Then
                    For Each xMsg As XElement In XDocument.Load(strFile).Root.Elements("MSG")
                        dicMsg(xMsg.Attribute("ID").Value) = xMsg.Value
                    Next
                End If
                Messages = dicMsg
            End If
            Dim strText As String = Nothing
            Messages.TryGetValue(Convert.ToString(strID), strText)
            Return If(strText, "")
        End Function

    End Class

    ''' <summary>Created by the loan screens; they call none of its members.</summary>
    Public Class Encoder
    End Class
End Namespace
