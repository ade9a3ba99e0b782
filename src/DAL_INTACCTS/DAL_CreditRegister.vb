Namespace DAL_INTACCTS
    ''' <summary>
    ''' A credit register table keyed by one column (see DALCommon.DAL_Register), for screens whose
    ''' calls carry the record XML without its key.
    ''' </summary>
    Public MustInherit Class DAL_CreditRegister
        Inherits DALCommon.DAL_Register

        Private ReadOnly strKey As String

        Protected Sub New(ByVal strTableName As String, ByVal strKeyColumn As String)
            MyBase.New(strTableName, strKeyColumn)
            strKey = strKeyColumn
        End Sub

        ''' <summary>The key of the record in the first table of the XML.</summary>
        Protected Function FnXmlKey(ByVal strXml As String) As String
            Return Convert.ToString(objTDll.FnXMLToDS(strXml).Tables(0).Rows(0)(strKey))
        End Function

        ''' <summary>Writes the XML's record over the stored one: "0" when done, "-1" (shown as E001) when there is none.</summary>
        Protected Function FnModifyByXml(ByVal strUnqID As String, ByVal strXml As String) As String()
            Return FnFailFlag(FnModify(strUnqID, FnXmlKey(strXml), strXml)(0) = "-1")
        End Function

        ''' <summary>Approves the XML's record: "0" when done, "-1" (shown as E001) when there is none.</summary>
        Protected Function FnApproveByXml(ByVal strUnqID As String, ByVal strXml As String) As String()
            Return FnFailFlag(FnSetApprove(strUnqID, FnXmlKey(strXml), "Y") > 0)
        End Function

        ''' <summary>For callers that read "-1" as a failure (message E001): "0" when done, "-1" when not.</summary>
        Protected Shared Function FnFailFlag(ByVal blnDone As Boolean) As String()
            Return FnResult(If(blnDone, "0", "-1"))
        End Function
    End Class
End Namespace
