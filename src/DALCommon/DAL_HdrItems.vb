Namespace DALCommon
    ''' <summary>
    ''' A register whose entry is a header row (from the screen's TBLCONTROL) with item rows in a
    ''' second table (from the screen's first table), both keyed by the header's key column.
    ''' </summary>
    Public Class DAL_HdrItems
        Inherits DAL_ApprovalRegister

        Private ReadOnly strItemTbl As String

        Public Sub New(ByVal strHdrTable As String, ByVal strItemTable As String, ByVal strKeyColumn As String)
            MyBase.New(strHdrTable, strKeyColumn)
            strItemTbl = strItemTable
        End Sub

        ''' <summary>
        ''' Writes the header (new, or changed when blnModify) and replaces its items. "0" when the
        ''' header was written, "-1" when it was not (key taken, or no such entry): the screens read
        ''' "-1" from these calls as failure. A new header's key is then taken from the sequence strSeqPurpose.
        ''' </summary>
        Protected Function FnSaveHdrItems(ByVal strUnqID As String, ByVal dtHdr As DataTable, ByVal dtItems As DataTable, ByVal blnModify As Boolean, Optional ByVal strSeqPurpose As String = "") As String()
            Dim strKeyVal As String = dtHdr.Rows(0)(strKeyCol).ToString()
            Dim intRows As Integer
            If blnModify Then
                intRows = objCon.FnUpdateTable(strUnqID, strTable, dtHdr, strKeyCol)
            ElseIf FnExists(strUnqID, strKeyVal) = "0" Then
                intRows = objCon.FnInsertTable(strUnqID, strTable, dtHdr)
            End If
            If intRows = 0 Then Return FnResult("-1")
            If strSeqPurpose <> "" Then DAL_SeqNo.FnTakeNo(strUnqID, strSeqPurpose, "", strKeyVal)
            FnDeleteItems(strUnqID, strKeyVal)
            Dim dtNew As DataTable = dtItems.Copy()
            If Not dtNew.Columns.Contains(strKeyCol) Then dtNew.Columns.Add(strKeyCol, GetType(String))
            For Each dr As DataRow In dtNew.Rows
                dr(strKeyCol) = strKeyVal
            Next
            objCon.FnInsertTable(strUnqID, strItemTbl, dtNew)
            Return FnResult("0")
        End Function

        ''' <summary>"-1" with the header (table "Table") and its items (table "Table1"), "0" when there is no such entry.</summary>
        Protected Function FnSelHdrItems(ByVal strUnqID As String, ByVal strKeyVal As String) As String()
            Dim ds As DataSet = objCon.FnGetDataSet(strUnqID, "SELECT * FROM " & strTable & " WHERE " & strKeyCol & " = @Key", "@Key", strKeyVal)
            If ds.Tables(0).Rows.Count = 0 Then Return FnResult("0")
            Dim dtItems As DataTable = objCon.FnGetDataSet(strUnqID, "SELECT * FROM " & strItemTbl & " WHERE " & strKeyCol & " = @Key", "@Key", strKeyVal).Tables(0).Copy()
            dtItems.TableName = "Table1"
            ds.Tables.Add(dtItems)
            Return New String() {"-1", ds.GetXml(), ""}
        End Function

        ''' <summary>Deletes the entry with its items; "1" when deleted, "-1" when there is no such entry.</summary>
        Protected Function FnDeleteHdrItems(ByVal strUnqID As String, ByVal strKeyVal As String) As String()
            FnDeleteItems(strUnqID, strKeyVal)
            Return FnRemove(strUnqID, strKeyVal)
        End Function

        ''' <summary>"-1" with one row (Status, RCB): Status "-1" when no RCB number failed a check, else "0" and that RCB number.</summary>
        Protected Shared Function FnCheckRet(ByVal strFailedRCB As String) As String()
            Dim ds As New DataSet
            ds.Tables.Add("Table")
            ds.Tables(0).Columns.Add("Status", GetType(String))
            ds.Tables(0).Columns.Add("RCB", GetType(String))
            ds.Tables(0).Rows.Add(If(strFailedRCB = "", "-1", "0"), strFailedRCB)
            Return New String() {"-1", ds.GetXml(), ""}
        End Function

        Private Sub FnDeleteItems(ByVal strUnqID As String, ByVal strKeyVal As String)
            objCon.FnExecNonQuery(strUnqID, "DELETE FROM " & strItemTbl & " WHERE " & strKeyCol & " = @Key", "@Key", strKeyVal)
        End Sub

    End Class
End Namespace
