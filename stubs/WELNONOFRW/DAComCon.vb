' Stand-in for the outside framework (TTDataAccess): keeps one SQLite connection and at most one
' transaction per unique id, so the screen, its DAL, the approval queue and the sequences share them.
Imports Microsoft.Data.Sqlite

Namespace TTDataAccess.FRW.TTDataAccess
    Public Class DAComCon

        Public Enum UdtTransactionLevel
            ReadCommitted
            dbxReadCommitted
            ReadCommited
            TRReadCommitted
            Serializable
            udtTLSerializable
            RepeatableRead
            TTRepeatableRead
            ReadUnCommitted
            TnxLvl_ReadUnCommitted
            ttReadUnCom
            Level1
            TranAllowRandomAccess
            PRIVILEGED
        End Enum

        Public Const USAGE_SERIALIZED As UdtTransactionLevel = UdtTransactionLevel.Serializable

        Private Class Session
            Public Connection As SqliteConnection
            Public Transaction As SqliteTransaction
            Public Connected As Boolean
        End Class

        Private Shared ReadOnly Sessions As New Dictionary(Of String, Session)
        Private Shared ReadOnly SyncRoot As New Object

        ''' <summary>
        ''' Opens the connection of the unique id. From then on the id's writes run in a transaction begun before
        ''' the first of them; an id used without this call writes straight through.
        ''' </summary>
        Public Function FuncCreateConnection(ByVal strUnqID As String, ByVal strConn As String) As Boolean
            FnSession(strUnqID, strConn).Connected = True
            Return True
        End Function

        ''' <summary>Begins the id's transaction now, unless one is open already.</summary>
        Public Function FuncBeginTransaction(ByVal strUnqID As String, Optional ByVal udtLevel As UdtTransactionLevel = UdtTransactionLevel.ReadCommitted) As Boolean
            Dim objSession As Session = FnSession(strUnqID)
            If objSession.Transaction Is Nothing Then objSession.Transaction = objSession.Connection.BeginTransaction()
            Return True
        End Function

        ''' <summary>Keeps what the id wrote since it connected or last committed.</summary>
        Public Sub FuncCommitTransaction(ByVal strUnqID As String)
            FnEndTransaction(strUnqID, True)
        End Sub

        ''' <summary>Undoes what the id wrote since it connected or last committed.</summary>
        Public Sub FuncRollbackTransaction(ByVal strUnqID As String)
            FnEndTransaction(strUnqID, False)
        End Sub

        ''' <summary>Keeps what the id wrote, closes its connection and forgets the id.</summary>
        Public Sub FuncCloseConnection(ByVal strUnqID As String)
            strUnqID = If(strUnqID, "")
            SyncLock SyncRoot
                Dim objSession As Session = Nothing
                If Sessions.TryGetValue(strUnqID, objSession) Then
                    FnEndTransaction(strUnqID, True)
                    objSession.Connection.Dispose()
                    Sessions.Remove(strUnqID)
                End If
            End SyncLock
        End Sub

        Public Function FnGetDataSet(ByVal strUnqID As String, ByVal strSQL As String, ByVal ParamArray arrParam() As Object) As DataSet
            Dim ds As New DataSet
            Dim dt As New DataTable("Table")
            Using objReader As SqliteDataReader = FnCommand(strUnqID, strSQL, arrParam).ExecuteReader()
                For intCol As Integer = 0 To objReader.FieldCount - 1
                    dt.Columns.Add(objReader.GetName(intCol), GetType(String))
                Next
                While objReader.Read()
                    Dim dr As DataRow = dt.NewRow()
                    For intCol As Integer = 0 To objReader.FieldCount - 1
                        If Not objReader.IsDBNull(intCol) Then dr(intCol) = Convert.ToString(objReader.GetValue(intCol), Globalization.CultureInfo.InvariantCulture)
                    Next
                    dt.Rows.Add(dr)
                End While
            End Using
            ds.Tables.Add(dt)
            Return ds
        End Function

        Public Function FnExecNonQuery(ByVal strUnqID As String, ByVal strSQL As String, ByVal ParamArray arrParam() As Object) As Integer
            Return FnCommand(strUnqID, strSQL, arrParam, True).ExecuteNonQuery()
        End Function

        Public Function FnExecScalar(ByVal strUnqID As String, ByVal strSQL As String, ByVal ParamArray arrParam() As Object) As Object
            Return FnCommand(strUnqID, strSQL, arrParam).ExecuteScalar()
        End Function

        ''' <summary>Inserts every row of dt into strDBTable, with the columns both have.</summary>
        Public Function FnInsertTable(ByVal strUnqID As String, ByVal strDBTable As String, ByVal dt As DataTable) As Integer
            Dim lstCols As List(Of String) = FnSharedColumns(strUnqID, strDBTable, dt)
            Dim strSQL As String = "INSERT INTO " & strDBTable & " (" & String.Join(", ", lstCols) & ") VALUES (" &
                String.Join(", ", lstCols.Select(Function(c) "@" & c)) & ")"
            Return FnRunForRows(strUnqID, strSQL, dt, lstCols)
        End Function

        ''' <summary>Updates the rows of strDBTable matched on the key columns with the other columns of dt.</summary>
        Public Function FnUpdateTable(ByVal strUnqID As String, ByVal strDBTable As String, ByVal dt As DataTable, ByVal ParamArray arrKeyCol() As String) As Integer
            Dim lstCols As List(Of String) = FnSharedColumns(strUnqID, strDBTable, dt)
            Dim lstSet = lstCols.Where(Function(c) Not arrKeyCol.Contains(c, StringComparer.OrdinalIgnoreCase)).Select(Function(c) c & " = @" & c)
            Dim strSQL As String = "UPDATE " & strDBTable & " SET " & String.Join(", ", lstSet) & " WHERE " &
                String.Join(" AND ", arrKeyCol.Select(Function(c) c & " = @" & c))
            lstCols.AddRange(arrKeyCol.Where(Function(c) Not lstCols.Contains(c, StringComparer.OrdinalIgnoreCase)))
            Return FnRunForRows(strUnqID, strSQL, dt, lstCols)
        End Function

        Private Function FnRunForRows(ByVal strUnqID As String, ByVal strSQL As String, ByVal dt As DataTable, ByVal lstCols As List(Of String)) As Integer
            Dim intCount As Integer = 0
            For Each dr As DataRow In dt.Rows
                Dim arrParam As New List(Of Object)
                For Each strCol As String In lstCols
                    arrParam.Add("@" & strCol)
                    arrParam.Add(If(dt.Columns.Contains(strCol), dr(strCol), DBNull.Value))
                Next
                intCount += FnCommand(strUnqID, strSQL, arrParam.ToArray(), True).ExecuteNonQuery()
            Next
            Return intCount
        End Function

        Private Function FnSharedColumns(ByVal strUnqID As String, ByVal strDBTable As String, ByVal dt As DataTable) As List(Of String)
            Dim dsCols As DataSet = FnGetDataSet(strUnqID, "SELECT name FROM pragma_table_info(@tbl)", "@tbl", strDBTable)
            Return dsCols.Tables(0).Rows.Cast(Of DataRow)().Select(Function(r) CStr(r(0))).Where(Function(c) dt.Columns.Contains(c)).ToList()
        End Function

        Private Function FnCommand(ByVal strUnqID As String, ByVal strSQL As String, ByVal arrParam() As Object, Optional ByVal blnWrite As Boolean = False) As SqliteCommand
            Dim objSession As Session = FnSession(strUnqID)
            If blnWrite AndAlso objSession.Connected AndAlso objSession.Transaction Is Nothing Then objSession.Transaction = objSession.Connection.BeginTransaction(True)
            Dim objCmd As SqliteCommand = objSession.Connection.CreateCommand()
            objCmd.CommandText = strSQL
            objCmd.Transaction = objSession.Transaction
            For intPrm As Integer = 0 To arrParam.Length - 2 Step 2
                objCmd.Parameters.AddWithValue(CStr(arrParam(intPrm)), If(arrParam(intPrm + 1), DBNull.Value))
            Next
            Return objCmd
        End Function

        Private Function FnSession(ByVal strUnqID As String, Optional ByVal strConn As String = "") As Session
            strUnqID = If(strUnqID, "")
            If String.IsNullOrEmpty(strConn) Then strConn = New WELNONOFRW.FRW.CBS_Config.CBS_Config().GetCnStr()
            SyncLock SyncRoot
                Dim objSession As Session = Nothing
                If Sessions.TryGetValue(strUnqID, objSession) Then
                    If objSession.Connection.ConnectionString = strConn Then Return objSession
                    FuncCloseConnection(strUnqID)
                End If
                Dim objCon As New SqliteConnection(strConn)
                objCon.Open()
                FnCreateTables(objCon)
                objSession = New Session With {.Connection = objCon}
                Sessions(strUnqID) = objSession
                Return objSession
            End SyncLock
        End Function

        Private Sub FnEndTransaction(ByVal strUnqID As String, ByVal blnCommit As Boolean)
            strUnqID = If(strUnqID, "")
            SyncLock SyncRoot
                Dim objSession As Session = Nothing
                If Not Sessions.TryGetValue(strUnqID, objSession) OrElse objSession.Transaction Is Nothing Then Return
                If blnCommit Then objSession.Transaction.Commit() Else objSession.Transaction.Rollback()
                objSession.Transaction.Dispose()
                objSession.Transaction = Nothing
            End SyncLock
        End Sub

        ''' <summary>On a database without tables, runs the table scripts shipped next to the binaries.</summary>
        Private Shared Sub FnCreateTables(ByVal objCon As SqliteConnection)
            Using objCmd As SqliteCommand = objCon.CreateCommand()
                objCmd.CommandText = "SELECT COUNT(*) FROM sqlite_master WHERE type = 'table'"
                If CLng(objCmd.ExecuteScalar()) > 0 Then Return
                Dim strDir As String = IO.Path.Combine(AppContext.BaseDirectory, "Database")
                If Not IO.Directory.Exists(strDir) Then Return
                For Each strFile As String In IO.Directory.GetFiles(strDir, "*.sql").OrderBy(Function(f) If(IO.Path.GetFileName(f).StartsWith("FRW_"), "0", If(IO.Path.GetFileName(f).StartsWith("GEN_"), "1", "2")) & IO.Path.GetFileName(f))
                    objCmd.CommandText = IO.File.ReadAllText(strFile)
                    objCmd.ExecuteNonQuery()
                Next
            End Using
        End Sub

    End Class
End Namespace
