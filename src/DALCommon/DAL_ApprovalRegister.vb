Namespace DALCommon
    ''' <summary>
    ''' A register whose screens read "-1" from approve, reject and delete as failure (no such
    ''' entry): those give "1" when done. An entry may be modified until it is rejected.
    ''' </summary>
    Public Class DAL_ApprovalRegister
        Inherits DAL_Register

        Public Sub New(ByVal strTableName As String, ByVal strKeyColumn As String)
            MyBase.New(strTableName, strKeyColumn)
        End Sub

        ''' <summary>Sets Approve ("Y" approved, "R" rejected): "1" when done, "-1" when there is no such entry.</summary>
        Protected Function FnMark(ByVal strUnqID As String, ByVal strKeyVal As String, ByVal strApprove As String) As String()
            Return FnResult(If(FnSetApprove(strUnqID, strKeyVal, strApprove) > 0, "1", "-1"))
        End Function

        ''' <summary>"1" when the entry is deleted, "-1" when there is no such entry.</summary>
        Protected Function FnRemove(ByVal strUnqID As String, ByVal strKeyVal As String) As String()
            Return FnResult(If(FnDelete(strUnqID, strKeyVal) > 0, "1", "-1"))
        End Function

        ''' <summary>
        ''' Adds (blnModify False; the key must be free) or changes the entry from the screen's
        ''' TBLCONTROL row, completed with the columns of the screen's first table: "-1" when done, else "0".
        ''' </summary>
        Protected Function FnSaveScreenRow(ByVal strUnqID As String, ByVal strXml As String, ByVal blnModify As Boolean) As String()
            Dim ds As DataSet = objTDll.FnXMLToDS(strXml)
            Dim dt As DataTable = ds.Tables("TBLCONTROL").Copy()
            For Each dc As DataColumn In ds.Tables(0).Columns
                If Not dt.Columns.Contains(dc.ColumnName) Then dt.Columns.Add(dc.ColumnName, GetType(String))
                dt.Rows(0)(dc.ColumnName) = ds.Tables(0).Rows(0)(dc)
            Next
            If blnModify Then Return FnResult(If(objCon.FnUpdateTable(strUnqID, strTable, dt, strKeyCol) > 0, "-1", "0"))
            If FnExists(strUnqID, dt.Rows(0)(strKeyCol).ToString()) = "-1" Then Return FnResult("0")
            Return FnResult(If(objCon.FnInsertTable(strUnqID, strTable, dt) > 0, "-1", "0"))
        End Function

    End Class
End Namespace
