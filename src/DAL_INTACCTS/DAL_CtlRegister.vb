Namespace DAL_INTACCTS
    ''' <summary>
    ''' A register as the screens of this kind use it: most keep their fields in TBLCONTROL (their
    ''' fetches fill them there), so an entry can be written from that table of the screen XML rather
    ''' than from the first one; and a look-up answers "-1" with its rows or "0".
    ''' </summary>
    Public Class DAL_CtlRegister
        Inherits DALCommon.DAL_Register

        Public Sub New(ByVal strTableName As String, ByVal strKeyColumn As String)
            MyBase.New(strTableName, strKeyColumn)
        End Sub

        ''' <summary>TBLCONTROL of the screen XML as the only table, with the columns given as name, value, name, value set.</summary>
        Protected Function FnCtlXml(ByVal strXml As String, ByVal ParamArray arrColVal() As String) As String
            Dim ds As New DataSet
            ds.Tables.Add(objTDll.FnXMLToDS(strXml).Tables("TBLCONTROL").Copy())
            For intCol As Integer = 0 To arrColVal.Length - 2 Step 2
                If Not ds.Tables(0).Columns.Contains(arrColVal(intCol)) Then ds.Tables(0).Columns.Add(arrColVal(intCol))
                ds.Tables(0).Rows(0)(arrColVal(intCol)) = arrColVal(intCol + 1)
            Next
            FnMapColumns(ds.Tables(0))
            Return objTDll.FnDSToXML(ds)
        End Function

        ''' <summary>"-1" with the rows of the query (table "Table"), "0" when it finds none.</summary>
        Protected Function FnQuery(ByVal strUnqID As String, ByVal strSQL As String, ByVal ParamArray arrParam() As Object) As String()
            Dim ds As DataSet = objCon.FnGetDataSet(strUnqID, strSQL, arrParam)
            Return New String() {If(ds.Tables(0).Rows.Count > 0, "-1", "0"), ds.GetXml(), ""}
        End Function

        ''' <summary>Renames screen fields stored under other names; none by default.</summary>
        Protected Overridable Sub FnMapColumns(ByVal dt As DataTable)
        End Sub
    End Class
End Namespace
