Namespace BL_CustInfo
    ''' <summary>Checks of the product contract and service screens.</summary>
    Public Class clsBL_AMCForProduct
        Public Property ScrXmlSchema As String
        Public Property ScrXmlCaption As String

        ''' <summary>"0" when the request's product (TBLCONTROL ProductCode) has a contract already, else "-1".</summary>
        Public Function FnChkExists(ByVal strUnqID As String, ByVal strXml As String) As String()
            Dim strCode As String = New WELNONOFRW.FRW.TTDeveloper.StrManip().FnXMLToDS(strXml).Tables("TBLCONTROL").Rows(0)("ProductCode").ToString()
            Return New String() {If(New DAL_CustInfo.ClsDAL_Product().FnIDCheckAMCPrd(strUnqID, strCode) = "-1", "0", "-1"), "", ""}
        End Function
    End Class
End Namespace
