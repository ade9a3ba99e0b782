Namespace DAL_INTACCTS
    ''' <summary>
    ''' Stationery purchases: the invoice header INT_tPurchaseHdr (from TBLCONTROL, its DisValue kept
    ''' as DiscountAmt) and its items INT_tTransactionPurcahse (the screen's first table: RCBNO,
    ''' Suppliercd, Quantity), keyed by InvoiceNo.
    ''' </summary>
    Public Class OM_TransactionPurcahse
        Inherits DALCommon.DAL_HdrItems

        Public Sub New()
            MyBase.New("INT_tPurchaseHdr", "INT_tTransactionPurcahse", "InvoiceNo")
        End Sub

        ''' <summary>
        ''' "-1" with one row (Status, RCB): Status "0" with the first RCB number whose purchased
        ''' quantity, with the other invoices' items, would pass the item's MaximumStock.
        ''' </summary>
        Public Function FunSTAT_sPurchaseValidation(ByVal strXml As String, ByVal strUnqID As String) As String()
            Dim ds As DataSet = objTDll.FnXMLToDS(strXml)
            For Each dr As DataRow In ds.Tables(0).Rows
                If CLng(objCon.FnExecScalar(strUnqID, "SELECT COUNT(*) FROM INT_tStationeryMst m WHERE m.RCB = @RCB AND IFNULL(m.MaximumStock, '') <> '' AND " &
                        "IFNULL((SELECT SUM(CAST(p.Quantity AS REAL)) FROM INT_tTransactionPurcahse p WHERE p.RCBNO = @RCB AND p.InvoiceNo <> @Inv), 0) + CAST(@Qty AS REAL) > CAST(m.MaximumStock AS REAL)",
                        "@RCB", dr("RCBNO"), "@Inv", ds.Tables("TBLCONTROL").Rows(0)("InvoiceNo"), "@Qty", dr("Quantity"))) > 0 Then Return FnCheckRet(dr("RCBNO").ToString())
            Next
            Return FnCheckRet("")
        End Function

        ''' <summary>The same check for a changed invoice; its own earlier items are not counted.</summary>
        Public Function FunSTAT_sPurchaseValidation1(ByVal strXml As String, ByVal strUnqID As String) As String()
            Return FunSTAT_sPurchaseValidation(strXml, strUnqID)
        End Function

        ''' <summary>Saves a new invoice waiting for approval; "0" when saved, "-1" when the InvoiceNo is taken.</summary>
        Public Function FunINT_sInsPurcahseTransaction(ByVal strXml As String, ByVal strUnqID As String) As String()
            Return FnSave(strXml, strUnqID, False, "TRANXID")
        End Function

        ''' <summary>Changes the invoice and replaces its items; "0" when done, "-1" when there is no such invoice.</summary>
        Public Function FuncINS_sModifyTransaction(ByVal strXml As String, ByVal strUnqID As String, ByVal strInvNo As String) As String()
            Return FnSave(strXml, strUnqID, True)
        End Function

        Private Function FnSave(ByVal strXml As String, ByVal strUnqID As String, ByVal blnModify As Boolean, Optional ByVal strSeqPurpose As String = "") As String()
            Dim ds As DataSet = objTDll.FnXMLToDS(strXml)
            Dim dtHdr As DataTable = ds.Tables("TBLCONTROL")
            If dtHdr.Columns.Contains("DisValue") Then dtHdr.Columns("DisValue").ColumnName = "DiscountAmt"
            Return FnSaveHdrItems(strUnqID, dtHdr, ds.Tables(0), blnModify, strSeqPurpose)
        End Function

        Public Function ApproveStatTrans(ByVal strUnqID As String, ByVal strInvNo As String, ByVal strXml As String) As String()
            Return FnMark(strUnqID, strInvNo, "Y")
        End Function

        Public Function FnRejectStattrans(ByVal strUnqID As String, ByVal strInvNo As String, ByVal strXml As String) As String()
            Return FnMark(strUnqID, strInvNo, "R")
        End Function

        Public Function FnDeleteStatPurchase(ByVal strUnqID As String, ByVal strInvNo As String, ByVal strXml As String) As String()
            Return FnDeleteHdrItems(strUnqID, strInvNo)
        End Function

        ''' <summary>"-1" when the RCB number is a stationery item and the code a supplier, so an invoice may be entered; else "0".</summary>
        Public Function FnHO_sTransactionExists(ByVal strUnqID As String, ByVal strRCBNo As String, ByVal strSupplier As String) As String
            Dim objCount As Object = objCon.FnExecScalar(strUnqID, "SELECT COUNT(*) FROM INT_tStationeryMst m, INT_tSupplierMst s WHERE m.RCB = @RCB AND s.SupplierCode = @Code", "@RCB", strRCBNo, "@Code", strSupplier)
            Return If(CLng(objCount) > 0, "-1", "0")
        End Function

        Public Function FnIDCheckStatTrans(ByVal strUnqID As String, ByVal strInvNo As String, ByVal strRCBNo As String, ByVal strSupplier As String) As String
            Return FnExists(strUnqID, strInvNo)
        End Function

        Public Function FnWhterFrModStatTran(ByVal strUnqID As String, ByVal strInvNo As String, ByVal strRCBNo As String, ByVal strSupplier As String) As String
            Return FnModifiable(strUnqID, strInvNo)
        End Function

        Public Function FuncINT_sViewTrans(ByVal strUnqID As String, ByVal strInvNo As String) As String()
            Return FnSelHdrItems(strUnqID, strInvNo)
        End Function
    End Class
End Namespace
