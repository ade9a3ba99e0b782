Namespace DAL_INTACCTS
    ''' <summary>
    ''' Supplies of stationery to a branch: the header INT_tSupplyHdr (from TBLCONTROL) and its
    ''' items INT_tSupplytoBranch (the screen's first table: RCB, suppliedqty), keyed by TxnID.
    ''' </summary>
    Public Class DAL_SupplytoBranch
        Inherits DALCommon.DAL_HdrItems

        Public Sub New()
            MyBase.New("INT_tSupplyHdr", "INT_tSupplytoBranch", "TxnID")
        End Sub

        ''' <summary>"-1" with one row (Status, RCB): Status "0" with the first item RCB number that is no stationery item.</summary>
        Public Function FunHO_UPDSupplytoBranchvalidation(ByVal strXml As String, ByVal strUnqID As String) As String()
            For Each dr As DataRow In objTDll.FnXMLToDS(strXml).Tables(0).Rows
                If CLng(objCon.FnExecScalar(strUnqID, "SELECT COUNT(*) FROM INT_tStationeryMst WHERE RCB = @RCB", "@RCB", dr("RCB"))) = 0 Then Return FnCheckRet(dr("RCB").ToString())
            Next
            Return FnCheckRet("")
        End Function

        ''' <summary>Saves a new supply waiting for approval; "0" when saved, "-1" when the TxnID is taken.</summary>
        Public Function FunINT_sUPDSupplytoBranch(ByVal strXml As String, ByVal strUnqID As String) As String()
            Dim ds As DataSet = objTDll.FnXMLToDS(strXml)
            Return FnSaveHdrItems(strUnqID, ds.Tables("TBLCONTROL"), ds.Tables(0), False, "Supply")
        End Function

        ''' <summary>Changes the supply and replaces its items; "0" when done, "-1" when there is no such supply.</summary>
        Public Function FuncINS_sSupplyModify(ByVal strXml As String, ByVal strUnqID As String, ByVal strTxnID As String) As String()
            Dim ds As DataSet = objTDll.FnXMLToDS(strXml)
            Return FnSaveHdrItems(strUnqID, ds.Tables("TBLCONTROL"), ds.Tables(0), True)
        End Function

        Public Function ApproveSupply(ByVal strUnqID As String, ByVal strTxnID As String, ByVal strXml As String) As String()
            Return FnMark(strUnqID, strTxnID, "Y")
        End Function

        Public Function FnRejectSupply(ByVal strUnqID As String, ByVal strTxnID As String, ByVal strXml As String) As String()
            Return FnMark(strUnqID, strTxnID, "R")
        End Function

        Public Function FnDeleteSupply(ByVal strUnqID As String, ByVal strTxnID As String, ByVal strXml As String) As String()
            Return FnDeleteHdrItems(strUnqID, strTxnID)
        End Function

        Public Function FnWhterFrModSupply(ByVal strUnqID As String, ByVal strTxnID As String) As String
            Return FnModifiable(strUnqID, strTxnID)
        End Function

        Public Function FnIDCheckSupply(ByVal strUnqID As String, ByVal strTxnID As String) As String
            Return FnExists(strUnqID, strTxnID)
        End Function

        Public Function FuncViewSupply(ByVal strUnqID As String, ByVal strTxnID As String, ByVal AllowOverride As Boolean) As String()
            Return FnSelHdrItems(strUnqID, strTxnID)
        End Function
    End Class
End Namespace
