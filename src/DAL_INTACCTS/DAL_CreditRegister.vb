Namespace DAL_INTACCTS
    ''' <summary>
    ''' The credit registers' table work on top of DAL_Register: the key of a record is read from the
    ''' screen XML, and results are given in either of the two readings the register screens use
    ''' ("-1" done, or "-1" the error).
    ''' </summary>
    Public MustInherit Class DAL_CreditRegister
        Inherits DALCommon.DAL_Register

        Protected Sub New(ByVal strTableName As String, ByVal strKeyColumn As String)
            MyBase.New(strTableName, strKeyColumn)
        End Sub

        ''' <summary>The key of the record in the first table of the XML.</summary>
        Protected Function FnXmlKey(ByVal strXml As String) As String
            Return Convert.ToString(objTDll.FnXMLToDS(strXml).Tables(0).Rows(0)(strKeyCol))
        End Function

        ''' <summary>"-1" when the entry whose key is in the XML's first table is changed to it, "0" when there is none.</summary>
        Protected Function FnModifyXml(ByVal strUnqID As String, ByVal strXml As String) As String()
            Return FnModify(strUnqID, FnXmlKey(strXml), strXml)
        End Function

        ''' <summary>Writes the XML's record over the stored one: "0" when done, "-1" (shown as E001) when there is none.</summary>
        Protected Function FnModifyByXml(ByVal strUnqID As String, ByVal strXml As String) As String()
            Return FnErrResult(FnModifyXml(strUnqID, strXml))
        End Function

        ''' <summary>Approves the XML's record: "0" when done, "-1" (shown as E001) when there is none.</summary>
        Protected Function FnApproveByXml(ByVal strUnqID As String, ByVal strXml As String) As String()
            Return FnErrResult(FnSetApprove(strUnqID, FnXmlKey(strXml), "Y"))
        End Function

        ''' <summary>True when a branch of that id or name is in the branch master GEN_tBranch.</summary>
        Protected Function FnBranchKnown(ByVal strUnqID As String, ByVal strBranch As String) As Boolean
            Return CLng(objCon.FnExecScalar(strUnqID, "SELECT COUNT(*) FROM GEN_tBranch WHERE BrID = @Br OR BrName = @Br", "@Br", strBranch)) > 0
        End Function

        ''' <summary>For callers that read "-1" as the error (message E001): "0" when done, "-1" when not.</summary>
        Protected Shared Function FnFailFlag(ByVal blnDone As Boolean) As String()
            Return FnResult(If(blnDone, "0", "-1"))
        End Function

        ''' <summary>For callers that read "-1" as the error: "0" when entries were changed, else "-1".</summary>
        Protected Shared Function FnErrResult(ByVal intRows As Integer) As String()
            Return FnFailFlag(intRows > 0)
        End Function

        ''' <summary>A "-1" (done) / "0" result in the reading of callers that take "-1" as the error.</summary>
        Protected Shared Function FnErrResult(ByVal arrRet() As String) As String()
            Return FnFailFlag(arrRet(0) = "-1")
        End Function
    End Class
End Namespace
