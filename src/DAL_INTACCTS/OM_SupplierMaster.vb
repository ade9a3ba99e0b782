Namespace DAL_INTACCTS
    ''' <summary>
    ''' Stationery suppliers, INT_tSupplierMst, keyed by SupplierCode and written from the screen's
    ''' first table. The screen reads "-1" from the change, approve, reject and delete as failure
    ''' (no such supplier), so those give "1" when done.
    ''' </summary>
    Public Class OM_SupplierMaster
        Inherits DALCommon.DAL_ApprovalRegister

        Public Sub New()
            MyBase.New("INT_tSupplierMst", "SupplierCode")
        End Sub

        ''' <summary>"-1" when the supplier is added, "0" when the code is taken.</summary>
        Public Function FunINT_sSupplierMaster(ByVal strXml As String, ByVal strUnqID As String, ByVal strCode As String) As String()
            Return FnInsert(strUnqID, strXml, "SupplierCode")
        End Function

        Public Function FuncINS_sUPSupplierMaster(ByVal strXml As String, ByVal strUnqID As String, ByVal strCode As String) As String()
            Return FnResult(If(FnModify(strUnqID, strCode, strXml)(0) = "-1", "1", "-1"))
        End Function

        Public Function ApproveSupplierMst(ByVal strUnqID As String, ByVal strCode As String, ByVal strXml As String) As String()
            Return FnMark(strUnqID, strCode, "Y")
        End Function

        Public Function FnRejectSupplierMst(ByVal strUnqID As String, ByVal strCode As String, ByVal strXml As String) As String()
            Return FnMark(strUnqID, strCode, "R")
        End Function

        Public Function FnDeleteStatSuply(ByVal strUnqID As String, ByVal strCode As String, ByVal strXml As String) As String()
            Return FnRemove(strUnqID, strCode)
        End Function

        ''' <summary>"-1" when the supplier exists and was not rejected, so it may be modified; else "0".</summary>
        Public Function FnWhterFrModifyStatSuply(ByVal strUnqID As String, ByVal strCode As String) As String
            Return FnModifiable(strUnqID, strCode)
        End Function

        Public Function FnIDCheckStatSuply(ByVal strUnqID As String, ByVal strCode As String) As String
            Return FnExists(strUnqID, strCode)
        End Function

        Public Function FuncINT_sSelStationeryMaster(ByVal strUnqID As String, ByVal strCode As String, ByVal AllowOverride As Boolean) As String()
            Return FnSelect(strUnqID, strCode)
        End Function
    End Class
End Namespace
