Namespace DAL_INTACCTS
    ''' <summary>
    ''' A credit register table keyed by one column (see DALCommon.DAL_Register), for screens whose
    ''' calls carry the record XML without its key, and whose records must name a known branch.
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

        ''' <summary>"-1" when the branch is in GEN_tBranch; "0" makes the screen refuse the record with V012.</summary>
        Protected Function FnBranchval(ByVal strUnqID As String, ByVal strBrID As String) As String()
            Dim objCount As Object = objCon.FnExecScalar(strUnqID, "SELECT COUNT(*) FROM GEN_tBranch WHERE BrID = @BrID", "@BrID", strBrID)
            Return FnResult(If(CLng(objCount) > 0, "-1", "0"))
        End Function

        ''' <summary>For callers that read "-1" as a failure (message E001): "0" when done, "-1" when not.</summary>
        Protected Shared Function FnFailFlag(ByVal blnDone As Boolean) As String()
            Return FnResult(If(blnDone, "0", "-1"))
        End Function
    End Class
End Namespace
