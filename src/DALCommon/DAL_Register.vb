Imports TTDataAccess.FRW.TTDataAccess

Namespace DALCommon
    ''' <summary>
    ''' A register table keyed by one column, written from the first table of a screen's XML. Its Approve
    ''' column is "N" for a new entry, "Y" once approved and "R" once rejected.
    ''' </summary>
    Public Class DAL_Register

        Protected ReadOnly objCon As New DAComCon
        Protected ReadOnly objTDll As New WELNONOFRW.FRW.TTDeveloper.StrManip
        Protected ReadOnly strTable As String
        Protected ReadOnly strKeyCol As String

        Public Sub New(ByVal strTableName As String, ByVal strKeyColumn As String)
            strTable = strTableName
            strKeyCol = strKeyColumn
        End Sub

        ''' <summary>
        ''' "-1" when the first table's rows are added, "0" when the key is taken already. With strSeqPurpose
        ''' (a register that numbers its records) the first row's key is then taken from that sequence.
        ''' </summary>
        Protected Function FnInsert(ByVal strUnqID As String, ByVal strXml As String, Optional ByVal strSeqPurpose As String = "", Optional ByVal strSeqLoc As String = "") As String()
            Try
                Return FnAdd(strUnqID, strXml, strSeqPurpose, strSeqLoc)
            Catch ex As Microsoft.Data.Sqlite.SqliteException When ex.SqliteErrorCode = SQLitePCL.raw.SQLITE_CONSTRAINT
                Return FnResult("0")
            End Try
        End Function

        ''' <summary>
        ''' As FnInsert for a screen that reads no answer of its insert: a key taken already fails the insert
        ''' (SqliteException) as the database reports it, and nothing is added.
        ''' </summary>
        Protected Function FnAdd(ByVal strUnqID As String, ByVal strXml As String, Optional ByVal strSeqPurpose As String = "", Optional ByVal strSeqLoc As String = "") As String()
            Dim dt As DataTable = objTDll.FnXMLToDS(strXml).Tables(0)
            objCon.FnInsertTable(strUnqID, strTable, dt)
            If strSeqPurpose <> "" Then DAL_SeqNo.FnTakeNo(strUnqID, strSeqPurpose, strSeqLoc, dt.Rows(0)(strKeyCol).ToString())
            Return FnResult("-1")
        End Function

        ''' <summary>"-1" when the entry of the key is changed to the first table's row, "0" when there is no such entry.</summary>
        Protected Function FnModify(ByVal strUnqID As String, ByVal strKey As String, ByVal strXml As String) As String()
            Dim dt As DataTable = objTDll.FnXMLToDS(strXml).Tables(0)
            dt.Rows(0)(strKeyCol) = strKey
            Return FnResult(If(objCon.FnUpdateTable(strUnqID, strTable, dt, strKeyCol) > 0, "-1", "0"))
        End Function

        ''' <summary>"-1" with the entry of the key (table "Table"), "0" when there is none.</summary>
        Protected Function FnSelect(ByVal strUnqID As String, ByVal strKey As String) As String()
            Dim ds As DataSet = objCon.FnGetDataSet(strUnqID, "SELECT * FROM " & strTable & " WHERE " & strKeyCol & " = @Key", "@Key", strKey)
            If ds.Tables(0).Rows.Count = 0 Then Return FnResult("0")
            Return New String() {"-1", ds.GetXml(), ""}
        End Function

        ''' <summary>"-1" when an entry of the key exists, else "0".</summary>
        Protected Function FnExists(ByVal strUnqID As String, ByVal strKey As String) As String
            Return FnSelect(strUnqID, strKey)(0)
        End Function

        ''' <summary>
        ''' Sets Approve of the entry of the key; the number of entries changed. An approval ("Y") leaves a rejected
        ''' entry as it is: what waits for approval is a new entry or a modified one.
        ''' </summary>
        Protected Function FnSetApprove(ByVal strUnqID As String, ByVal strKey As String, ByVal strApprove As String) As Integer
            Return objCon.FnExecNonQuery(strUnqID, "UPDATE " & strTable & " SET Approve = @Approve WHERE " & strKeyCol & " = @Key AND (@Approve <> 'Y' OR IFNULL(Approve, 'N') <> 'R')", "@Approve", strApprove, "@Key", strKey)
        End Function

        ''' <summary>Deletes the entry of the key; the number of entries deleted.</summary>
        Protected Function FnDelete(ByVal strUnqID As String, ByVal strKey As String) As Integer
            Return objCon.FnExecNonQuery(strUnqID, "DELETE FROM " & strTable & " WHERE " & strKeyCol & " = @Key", "@Key", strKey)
        End Function

        ''' <summary>"-1" when the entry exists and was not rejected, so it may be modified; else "0".</summary>
        Protected Function FnModifiable(ByVal strUnqID As String, ByVal strKey As String) As String
            Dim objCount As Object = objCon.FnExecScalar(strUnqID, "SELECT COUNT(*) FROM " & strTable & " WHERE " & strKeyCol & " = @Key AND Approve <> 'R'", "@Key", strKey)
            Return If(CLng(objCount) > 0, "-1", "0")
        End Function

        ''' <summary>True when the branch is in the branch master (GEN_tBranch).</summary>
        Protected Function FnIsBranch(ByVal strUnqID As String, ByVal strBrID As String) As Boolean
            Return CLng(objCon.FnExecScalar(strUnqID, "SELECT COUNT(*) FROM GEN_tBranch WHERE BrID = @BrID", "@BrID", strBrID)) > 0
        End Function

        Protected Shared Function FnResult(ByVal strStatus As String) As String()
            Return New String() {strStatus, "", ""}
        End Function

    End Class
End Namespace
