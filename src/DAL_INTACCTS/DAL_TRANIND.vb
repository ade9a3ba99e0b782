Imports System.IO

Namespace DAL_INTACCTS
    ''' <summary>
    ''' Indents (CUS_tTranIndentMas, keyed on Indent_No, with the branch the screen keeps in
    ''' TBLCONTROL.Branch_Id) and their items (CUS_tTranIndentDet, from the ITEMDET grid the screen
    ''' keeps in TBLCONTROL.IndentDet_GrdXml). Saving and modifying answer "-1" when done; approve,
    ''' reject and delete answer "0" when done and "-1" when no indent matched (shown as E001).
    ''' </summary>
    Public Class DAL_TRANIND
        Inherits DAL_CreditRegister

        Private Const MASTER As String = "CUS_tTranIndentMas"
        Private Const ITEMS As String = "CUS_tTranIndentDet"

        Public Sub New()
            MyBase.New(MASTER, "Indent_No")
        End Sub

        Public Function FunCRT_sInsTranIndent(ByVal strUnqID As String, ByVal strXml As String, ByVal strIndentNo As String) As String()
            Dim ds As DataSet = objTDll.FnXMLToDS(strXml)
            Dim arrRet() As String = FnInsert(strUnqID, FnMasterXml(ds), "INOTRAI")
            If arrRet(0) = "-1" Then FnInsertItems(strUnqID, ds, strIndentNo)
            Return arrRet
        End Function

        ''' <summary>"-1" when the indent and its items are replaced by the screen's, "0" when there is no such indent.</summary>
        Public Function FuncINS_sIndentModify(ByVal strXml As String, ByVal strIndentNo As String, ByVal strUnqID As String) As String()
            Dim ds As DataSet = objTDll.FnXMLToDS(strXml)
            Dim arrRet() As String = FnModify(strUnqID, strIndentNo, FnMasterXml(ds))
            If arrRet(0) = "-1" Then
                FnDeleteItems(strUnqID, strIndentNo)
                FnInsertItems(strUnqID, ds, strIndentNo)
            End If
            Return arrRet
        End Function

        Public Function ApproveIndent(ByVal strUnqID As String, ByVal strIndentNo As String, ByVal strXml As String) As String()
            Return FnErrResult(FnSetApprove(strUnqID, strIndentNo, "Y"))
        End Function

        Public Function FnRejectIndent(ByVal strUnqID As String, ByVal strIndentNo As String, ByVal strXml As String) As String()
            Return FnErrResult(FnSetApprove(strUnqID, strIndentNo, "R"))
        End Function

        Public Function FnDeleteIndent(ByVal strUnqID As String, ByVal strIndentNo As String, ByVal strStage As String) As String()
            FnDeleteItems(strUnqID, strIndentNo)
            Return FnErrResult(FnDelete(strUnqID, strIndentNo))
        End Function

        Public Function FnWhterFrModIndent(ByVal strUnqID As String, ByVal strIndentNo As String) As String
            Return FnModifiable(strUnqID, strIndentNo)
        End Function

        ''' <summary>"-1" when the indent exists, "0" when not.</summary>
        Public Function FnIDCheckIndent(ByVal strUnqID As String, ByVal strIndentNo As String) As String
            Return FnExists(strUnqID, strIndentNo)
        End Function

        ''' <summary>
        ''' "-1" with the indent as the first table and its items as the second (written with its
        ''' schema, so that an indent without items still has the second table); "0" when there is none.
        ''' </summary>
        Public Function FuncHO_sTranIndentView(ByVal strUnqID As String, ByVal strIndentNo As String, ByVal AllowOverride As Boolean) As String()
            Dim ds As DataSet = objCon.FnGetDataSet(strUnqID, "SELECT * FROM " & MASTER & " WHERE Indent_No = @No", "@No", strIndentNo)
            If ds.Tables(0).Rows.Count = 0 Then Return FnResult("0")
            Dim dtItems As DataTable = objCon.FnGetDataSet(strUnqID, "SELECT * FROM " & ITEMS & " WHERE Indent_No = @No", "@No", strIndentNo).Tables(0)
            dtItems.TableName = "Table1"
            ds.Tables.Add(dtItems.Copy())
            Using objWriter As New StringWriter
                ds.WriteXml(objWriter, XmlWriteMode.WriteSchema)
                Return New String() {"-1", objWriter.ToString(), ""}
            End Using
        End Function

        ''' <summary>The indent row of the screen with the branch from TBLCONTROL, as the first table of an XML.</summary>
        Private Function FnMasterXml(ByVal ds As DataSet) As String
            Dim dsMaster As New DataSet
            Dim dtMaster As DataTable = ds.Tables(MASTER).Copy()
            dsMaster.Tables.Add(dtMaster)
            If ds.Tables.Contains("TBLCONTROL") AndAlso ds.Tables("TBLCONTROL").Columns.Contains("Branch_Id") AndAlso Not dtMaster.Columns.Contains("Branch_Id") Then
                dtMaster.Columns.Add("Branch_Id", GetType(String))
                dtMaster.Rows(0)("Branch_Id") = ds.Tables("TBLCONTROL").Rows(0)("Branch_Id")
            End If
            Return dsMaster.GetXml()
        End Function

        Private Sub FnInsertItems(ByVal strUnqID As String, ByVal ds As DataSet, ByVal strIndentNo As String)
            If Not ds.Tables.Contains("TBLCONTROL") OrElse Not ds.Tables("TBLCONTROL").Columns.Contains("IndentDet_GrdXml") Then Return
            Dim dsGrid As DataSet = objTDll.FnXMLToDS(ds.Tables("TBLCONTROL").Rows(0)("IndentDet_GrdXml"))
            If Not dsGrid.Tables.Contains("ITEMDET") Then Return
            Dim dtItems As DataTable = dsGrid.Tables("ITEMDET")
            If Not dtItems.Columns.Contains("Indent_No") Then dtItems.Columns.Add("Indent_No", GetType(String))
            For Each dr As DataRow In dtItems.Rows
                dr("Indent_No") = strIndentNo
            Next
            objCon.FnInsertTable(strUnqID, ITEMS, dtItems)
        End Sub

        Private Sub FnDeleteItems(ByVal strUnqID As String, ByVal strIndentNo As String)
            objCon.FnExecNonQuery(strUnqID, "DELETE FROM " & ITEMS & " WHERE Indent_No = @No", "@No", strIndentNo)
        End Sub
    End Class
End Namespace
