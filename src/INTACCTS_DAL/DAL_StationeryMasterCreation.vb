Namespace INTACCTS_DAL
    ''' <summary>
    ''' Stationery item codes of a branch, INT_tStatMstCreation, keyed by Code and written from the
    ''' screen's TBLCONTROL row, whose NameOfItem is kept as ItemName.
    ''' </summary>
    Public Class DAL_StationeryMasterCreation
        Inherits DALCommon.DAL_Register

        Public Sub New()
            MyBase.New("INT_tStatMstCreation", "Code")
        End Sub

        ''' <summary>"-1" when the item is added, its code then taken from the sequence STACODE of the session branch; "0" when the code is taken.</summary>
        Public Function FnInsMasterDetails(ByVal strUnqID As String, ByVal strXml As String, ByVal allowoverride As String) As String()
            Dim dt As DataTable = FnItemRow(strXml)
            If FnExists(strUnqID, dt.Rows(0)("Code").ToString()) = "-1" Then Return FnResult("0")
            If objCon.FnInsertTable(strUnqID, "INT_tStatMstCreation", dt) = 0 Then Return FnResult("0")
            DALCommon.DAL_SeqNo.FnTakeNo(strUnqID, "STACODE", WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage.GetTagValue(strXml, "evBrId"), dt.Rows(0)("Code").ToString())
            Return FnResult("-1")
        End Function

        ''' <summary>"-1" when the item is changed, "0" when there is no such item.</summary>
        Public Function FuncupdInsMasterDetails(ByVal strUnqID As String, ByVal strXml As String, ByVal allowoverride As String, ByVal updstatus As String, ByVal mkr_appr As String) As String()
            Return FnResult(If(objCon.FnUpdateTable(strUnqID, "INT_tStatMstCreation", FnItemRow(strXml), "Code") > 0, "-1", "0"))
        End Function

        ''' <summary>"-1" with the branch's items (Code, OptionType, ItemName) in code order, "0" when it has none.</summary>
        Public Function FnGetMasterDetails(ByVal strUnqID As String, ByVal strBrID As String) As String()
            Dim ds As DataSet = objCon.FnGetDataSet(strUnqID, "SELECT Code, OptionType, ItemName FROM INT_tStatMstCreation WHERE BrID = @BrID ORDER BY Code", "@BrID", strBrID)
            If ds.Tables(0).Rows.Count = 0 Then Return FnResult("0")
            Return New String() {"-1", ds.GetXml(), ""}
        End Function

        Private Function FnItemRow(ByVal strXml As String) As DataTable
            Dim dt As DataTable = objTDll.FnXMLToDS(strXml).Tables("TBLCONTROL")
            dt.Columns("NameOfItem").ColumnName = "ItemName"
            Return dt
        End Function
    End Class
End Namespace
