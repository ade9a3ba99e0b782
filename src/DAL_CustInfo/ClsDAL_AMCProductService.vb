Namespace DAL_CustInfo
    ''' <summary>
    ''' Service (parts replaced) of products under contract, CUS_tAMCPrdService, keyed by ProductCode.
    ''' The screen reads "-1" from approve, reject and delete as failure (no such service entry).
    ''' </summary>
    Public Class ClsDAL_AMCProductService
        Inherits DALCommon.DAL_ApprovalRegister

        Public Sub New()
            MyBase.New("CUS_tAMCPrdService", "ProductCode")
        End Sub

        ''' <summary>"-1" when the service entry is added, "0" when the product has one already.</summary>
        Public Function FuncHO_sMasterCreation(ByVal strUnqID As String, ByVal strCrtdBy As String, ByVal strDtTime As String, ByVal strXml As String, ByVal strErrMsg As String, ByVal strSchema As String) As String()
            Return FnSaveScreenRow(strUnqID, strXml, False)
        End Function

        ''' <summary>"-1" when the service entry is changed, "0" when there is none.</summary>
        Public Function FuncHO_sMasterModification(ByVal strUnqID As String, ByVal strCrtdBy As String, ByVal strDtTime As String, ByVal strXml As String, ByVal strErrMsg As String, ByVal strSchema As String) As String()
            Return FnSaveScreenRow(strUnqID, strXml, True)
        End Function

        Public Function ApprovePrdService(ByVal strUnqID As String, ByVal strProductCode As String, ByVal strXml As String) As String()
            Return FnMark(strUnqID, strProductCode, "Y")
        End Function

        Public Function FnRejectPrdService(ByVal strUnqID As String, ByVal strProductCode As String, ByVal strXml As String) As String()
            Return FnMark(strUnqID, strProductCode, "R")
        End Function

        Public Function FnDeletePrdService(ByVal strUnqID As String, ByVal strProductCode As String, ByVal strWhere As String) As String()
            Return FnRemove(strUnqID, strProductCode)
        End Function

        Public Function FnIDCheckPrdService(ByVal strUnqID As String, ByVal strProductCode As String) As String
            Return FnExists(strUnqID, strProductCode)
        End Function

        Public Function FnWhterFrModifyPrdService(ByVal strUnqID As String, ByVal strProductCode As String) As String
            Return FnModifiable(strUnqID, strProductCode)
        End Function

        ''' <summary>"-1" with the product's service entry of that expiry date (any date when it is empty), "0" when there is none.</summary>
        Public Function FuncHO_SelAMCProductServices(ByVal strUnqID As String, ByVal strProductCode As String, ByVal strExpiryDate As String) As String()
            Return FnRows(objCon.FnGetDataSet(strUnqID, "SELECT * FROM CUS_tAMCPrdService WHERE ProductCode = @Code AND (IFNULL(@Expiry, '') = '' OR ExpiryDate = @Expiry)",
                "@Code", strProductCode, "@Expiry", strExpiryDate))
        End Function

        ''' <summary>"-1" with the product's contract end (ExpiryDate) and party, "0" when the product has no contract.</summary>
        Public Function FuncHo_AMCProduct(ByVal strUnqID As String, ByVal strProductCode As String, ByVal AllowOverride As Boolean) As String()
            Return FnRows(objCon.FnGetDataSet(strUnqID, "SELECT AMCEndDate AS ExpiryDate, PartyName, PartyCode FROM CUS_tAMCForProduct WHERE ProductCode = @Code", "@Code", strProductCode))
        End Function

        Private Shared Function FnRows(ByVal ds As DataSet) As String()
            If ds.Tables(0).Rows.Count = 0 Then Return FnResult("0")
            Return New String() {"-1", ds.GetXml(), ""}
        End Function
    End Class
End Namespace
