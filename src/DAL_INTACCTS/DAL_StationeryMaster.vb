Namespace DAL_INTACCTS
    ''' <summary>
    ''' Stationery items, INT_tStationeryMst, keyed by Product and written from the screen's first
    ''' table. The screen reads "-1" from approve, reject and delete as failure (no such item), so
    ''' those give "1" when done.
    ''' </summary>
    Public Class DAL_StationeryMaster
        Inherits DALCommon.DAL_ApprovalRegister

        Public Sub New()
            MyBase.New("INT_tStationeryMst", "Product")
        End Sub

        ''' <summary>"-1" with one cell: "-1" when the item's RCB number is free, "0" when another item has it.</summary>
        Public Function FunHO_sCheckRCB(ByVal strUnqID As String, ByVal strXml As String) As String()
            Dim dr As DataRow = objTDll.FnXMLToDS(strXml).Tables(0).Rows(0)
            Return New String() {"-1", objCon.FnGetDataSet(strUnqID, "SELECT CASE WHEN COUNT(*) = 0 THEN '-1' ELSE '0' END AS RCBFree FROM INT_tStationeryMst WHERE RCB = @RCB AND Product <> @Product",
                "@RCB", dr("RCB"), "@Product", dr("Product")).GetXml(), ""}
        End Function

        ''' <summary>"-1" when the item is added, "0" when the Product is taken.</summary>
        Public Function FunINT_sInsStationery(ByVal strUnqID As String, ByVal strStatPrdId As String, ByVal strXml As String) As String()
            Return FnInsert(strUnqID, strXml, "Product")
        End Function

        ''' <summary>"-1" when the item is changed, "0" when there is no such item.</summary>
        Public Function FuncINS_sUPStationery(ByVal strXml As String, ByVal strStatPrdId As String, ByVal strUnqID As String) As String()
            Return FnModify(strUnqID, strStatPrdId, strXml)
        End Function

        Public Function ApproveStatMst(ByVal strUnqID As String, ByVal strPrdId As String, ByVal strXml As String) As String()
            Return FnMark(strUnqID, strPrdId, "Y")
        End Function

        Public Function FnRejectStatMst(ByVal strUnqID As String, ByVal strPrdId As String, ByVal strXml As String) As String()
            Return FnMark(strUnqID, strPrdId, "R")
        End Function

        Public Function FnDeleteStatMst(ByVal strUnqID As String, ByVal strPrdId As String, ByVal strXml As String) As String()
            Return FnRemove(strUnqID, strPrdId)
        End Function

        Public Function FnIDCheckStatMst(ByVal strUnqID As String, ByVal strPrdId As String) As String
            Return FnExists(strUnqID, strPrdId)
        End Function

        Public Function FuncINT_sSelStationery(ByVal strUnqID As String, ByVal strPrdId As String, ByVal AllowOverride As Boolean) As String()
            Return FnSelect(strUnqID, strPrdId)
        End Function
    End Class
End Namespace
