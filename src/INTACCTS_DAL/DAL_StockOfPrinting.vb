Namespace INTACCTS_DAL
    ''' <summary>
    ''' Printed stationery in stock at a branch, INT_tStockOfPrinting, keyed by Code and BrID and
    ''' written from the screen's TBLCONTROL row.
    ''' </summary>
    Public Class DAL_StockOfPrinting
        Inherits DALCommon.DAL_Register

        Public Sub New()
            MyBase.New("INT_tStockOfPrinting", "Code")
        End Sub

        ''' <summary>"-1" when the stock is added, "0" when the code is stocked at the branch already.</summary>
        Public Function FnStockMasterDetails(ByVal strUnqID As String, ByVal strXml As String, ByVal allowoverride As String) As String()
            Try
                Return FnResult(If(objCon.FnInsertTable(strUnqID, "INT_tStockOfPrinting", objTDll.FnXMLToDS(strXml).Tables("TBLCONTROL")) > 0, "-1", "0"))
            Catch ex As Microsoft.Data.Sqlite.SqliteException When ex.SqliteErrorCode = SQLitePCL.raw.SQLITE_CONSTRAINT
                Return FnResult("0")
            End Try
        End Function

        ''' <summary>"-1" when the stock is changed, "0" when there is no such stock.</summary>
        Public Function FuncupdInsStockDetails(ByVal strUnqID As String, ByVal strXml As String, ByVal allowoverride As String, ByVal ConprnvlDet As String, ByVal BRSprnvlDet As String) As String()
            Return FnResult(If(objCon.FnUpdateTable(strUnqID, "INT_tStockOfPrinting", objTDll.FnXMLToDS(strXml).Tables("TBLCONTROL"), "Code", "BrID") > 0, "-1", "0"))
        End Function

        ''' <summary>"-1" with the branch's stock in code order, "0" when it has none.</summary>
        Public Function FnGetStockDetails(ByVal strUnqID As String, ByVal strBrID As String) As String()
            Dim ds As DataSet = objCon.FnGetDataSet(strUnqID, "SELECT * FROM INT_tStockOfPrinting WHERE BrID = @BrID ORDER BY Code", "@BrID", strBrID)
            If ds.Tables(0).Rows.Count = 0 Then Return FnResult("0")
            Return New String() {"-1", ds.GetXml(), ""}
        End Function

        ''' <summary>Marks the branch's stock of the code approved: "-1" when done, "0" when there is no such stock.</summary>
        Public Function FnUpdate(ByVal strUnqID As String, ByVal strBrID As String, ByVal strCode As String) As String()
            Return FnResult(If(objCon.FnExecNonQuery(strUnqID, "UPDATE INT_tStockOfPrinting SET Approve = 'Y' WHERE Code = @Code AND BrID = @BrID", "@Code", strCode, "@BrID", strBrID) > 0, "-1", "0"))
        End Function
    End Class
End Namespace
