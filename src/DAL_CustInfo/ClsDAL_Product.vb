Namespace DAL_CustInfo
    ''' <summary>
    ''' Annual maintenance contracts of products, CUS_tAMCForProduct, keyed by ProductCode. The screen
    ''' reads "-1" from approve, reject and delete as failure (no such contract).
    ''' </summary>
    Public Class ClsDAL_Product
        Inherits DALCommon.DAL_ApprovalRegister

        Public Sub New()
            MyBase.New("CUS_tAMCForProduct", "ProductCode")
        End Sub

        ''' <summary>"-1" when the contract is added, "0" when the product has one already.</summary>
        Public Function FuncHO_sMasterCreation(ByVal strUnqID As String, ByVal strCrtdBy As String, ByVal strDtTime As String, ByVal strXml As String, ByVal strErrMsg As String, ByVal strSchema As String) As String()
            Return FnSaveScreenRow(strUnqID, strXml, False)
        End Function

        ''' <summary>"-1" when the contract is changed, "0" when there is no such contract.</summary>
        Public Function FuncHO_sMasterModification(ByVal strUnqID As String, ByVal strCrtdBy As String, ByVal strDtTime As String, ByVal strXml As String, ByVal strErrMsg As String, ByVal strSchema As String) As String()
            Return FnSaveScreenRow(strUnqID, strXml, True)
        End Function

        Public Function ApproveAMCProduct(ByVal strUnqID As String, ByVal strProductCode As String, ByVal strStartDate As String, ByVal strEndDate As String) As String()
            Return FnMark(strUnqID, strProductCode, "Y")
        End Function

        Public Function FnRejectAMCPrd(ByVal strUnqID As String, ByVal strProductCode As String, ByVal strXml As String) As String()
            Return FnMark(strUnqID, strProductCode, "R")
        End Function

        Public Function FnDeleteAMCPrd(ByVal strUnqID As String, ByVal strProductCode As String, ByVal strWhere As String) As String()
            Return FnRemove(strUnqID, strProductCode)
        End Function

        Public Function FnIDCheckAMCPrd(ByVal strUnqID As String, ByVal strProductCode As String) As String
            Return FnExists(strUnqID, strProductCode)
        End Function

        Public Function FnWhterFrModifyAMCPrd(ByVal strUnqID As String, ByVal strProductCode As String) As String
            Return FnModifiable(strUnqID, strProductCode)
        End Function

        ''' <summary>"-1" with the product's contract (table "Table"), "0" when it has none.</summary>
        Public Function FuncHO_sSelLoan(ByVal strUnqID As String, ByVal strProductCode As String, ByVal strStartDate As String, ByVal strEndDate As String, ByVal AllowOverride As Boolean) As String()
            Return FnSelect(strUnqID, strProductCode)
        End Function
    End Class
End Namespace
