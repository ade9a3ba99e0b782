Namespace INTACCTS.DAL
    ''' <summary>
    ''' Bank guarantees of internal accounts: INT_tBnkGuarntReg, one row per BrID, PrdID and
    ''' AcctID; a renewal keeps the replaced row in INT_tBnkGuarntReg_H (HistID). Results are
    ''' "-1" done / "0" not, with the reply in element 1.
    ''' </summary>
    Public Class DALINTAcctBnkGuarReg
        Private ReadOnly objDA As New TTDataAccess.FRW.TTDataAccess.DAComCon
        Private ReadOnly objTDll As New WELNONOFRW.FRW.TTDeveloper.StrManip
        Private Const strKey As String = " WHERE BrID=@B AND PrdID=@P AND AcctID=@A"
        Private Const strCols As String = "CusID, BnkGuarntName, BeneficiaryName, AmtofGuarnt, DOIofGuarnt, PeriodofGuarnt, DueDateOfGuarnt, AmtofGuarntFeePaid, CashMargin, CollateralSecurity, Documents, ReqReceivedfrmcustDate, CollectingbackGuarntdeedDate, issueofletterofGuarntReview, Status, Remark"

        Public Property ScrXmlSchema As String

        ''' <summary>The product the menu registers guarantees under: "-1" with PrdID, "0" when the menu has none.</summary>
        Public Function FnGetPrdID(ByVal strUnqID As String, ByVal strMnuID As String) As String()
            Return Rtn(objDA.FnGetDataSet(strUnqID, "SELECT PrdID FROM INT_tMnuPrd WHERE MnuID=@M", "@M", strMnuID))
        End Function

        ''' <summary>Stores the guarantee of the request, stamped with the request's user and date; "0" when its account is taken.</summary>
        Public Function FuncINT_sINSBnkGuarReg(ByVal strUnqID As String, ByVal strXml As String, ByVal AllowOverride As String) As String()
            Try
                Return Done(objDA.FnInsertTable(strUnqID, "INT_tBnkGuarntReg", Stamped(strXml)))
            Catch ex As Microsoft.Data.Sqlite.SqliteException When ex.SqliteErrorCode = SQLitePCL.raw.SQLITE_CONSTRAINT
                Return Done(0)
            End Try
        End Function

        ''' <summary>Writes the request's values over the stored guarantee.</summary>
        Public Function FuncINT_sUpdBnkGuarReg(ByVal strUnqID As String, ByVal strXml As String, ByVal AllowOverride As String) As String()
            Return Done(objDA.FnUpdateTable(strUnqID, "INT_tBnkGuarntReg", Stamped(strXml), "BrID", "PrdID", "AcctID"))
        End Function

        ''' <summary>Renewal: the guarantee as it stood goes to the history, then the renewed values replace it.</summary>
        Public Function FuncINT_sINSBnkGuarRegRenewal(ByVal strUnqID As String, ByVal strXml As String, ByVal AllowOverride As String) As String()
            Dim dr As DataRow = Stamped(strXml).Rows(0)
            objDA.FnExecNonQuery(strUnqID, "INSERT INTO INT_tBnkGuarntReg_H (BrID, PrdID, AcctID, " & strCols & ") SELECT BrID, PrdID, AcctID, " & strCols & " FROM INT_tBnkGuarntReg" & strKey,
                "@B", dr("BrID"), "@P", dr("PrdID"), "@A", dr("AcctID"))
            Return FuncINT_sUpdBnkGuarReg(strUnqID, strXml, AllowOverride)
        End Function

        ''' <summary>"-1" when deleted; "0" with message E001 when there was no such guarantee.</summary>
        Public Function FuncINT_sDelBnkGuarntReg(ByVal strUnqID As String, ByVal strXml As String, ByVal strBrID As String, ByVal strPrdID As String, ByVal strAcctID As String) As String()
            If objDA.FnExecNonQuery(strUnqID, "DELETE FROM INT_tBnkGuarntReg" & strKey, "@B", strBrID, "@P", strPrdID, "@A", strAcctID) > 0 Then Return New String() {"-1", ""}
            Return New String() {"0", New WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage().FuncAppendMessage("", "E001", "ERROR", objTDll.FNReadResource("E001"), "")}
        End Function

        ''' <summary>The stored guarantee as XML; an empty data set's XML when there is none.</summary>
        Public Function FuncINT_sSelBnkGuarntReg(ByVal strUnqID As String, ByVal strBrID As String, ByVal strPrdID As String, ByVal strAcctID As String) As String
            Return objTDll.FnDSToXML(Sel(strUnqID, "*", strBrID, strPrdID, strAcctID))
        End Function

        Public Function FuncINT_sSelBnkGuarntRegVW(ByVal strUnqID As String, ByVal strBrID As String, ByVal strPrdID As String, ByVal strAcctID As String) As String
            Return FuncINT_sSelBnkGuarntReg(strUnqID, strBrID, strPrdID, strAcctID)
        End Function

        ''' <summary>One history entry by its HistID, without the key columns (the screen adds them).</summary>
        Public Function FuncINT_sSelBnkGuarntReg_H(ByVal strUnqID As String, ByVal strHistID As String) As String
            Return objTDll.FnDSToXML(Empty(objDA.FnGetDataSet(strUnqID, "SELECT " & strCols & " FROM INT_tBnkGuarntReg_H WHERE HistID=@H", "@H", strHistID)))
        End Function

        ''' <summary>"-1" with SendToEdit, LstModBy and LstModDt of the guarantee; "0" when there is none.</summary>
        Public Function FnFetchRecStatus(ByVal strUnqID As String, ByVal strBrID As Object, ByVal strPrdID As Object, ByVal strAcctID As Object) As String()
            Return Rtn(Sel(strUnqID, "IFNULL(SendToEdit,'') AS SendToEdit, IFNULL(LstModBy,'') AS LstModBy, IFNULL(LstModDt,'') AS LstModDt", strBrID, strPrdID, strAcctID))
        End Function

        ''' <summary>"-1" when the guarantee exists, else "0".</summary>
        Public Function FnBnkGuarntRegChk(ByVal strUnqID As String, ByVal strBrID As String, ByVal strPrdID As String, ByVal strAcctID As String) As String
            Return Rtn(Sel(strUnqID, "AcctID", strBrID, strPrdID, strAcctID))(0)
        End Function

        ''' <summary>
        ''' "0" with one ERRORNO/VALUE row per entry of another menu still waiting for approval on
        ''' the same account; "-1" when there is none.
        ''' </summary>
        Public Function FnBGChkChildApproval(ByVal strUnqID As String, ByVal strBrID As String, ByVal strPrdID As String, ByVal strAcctID As String) As String()
            Dim ds As DataSet = objDA.FnGetDataSet(strUnqID, "SELECT 'E014' AS ERRORNO, MNUID AS VALUE FROM FRW_tUnAuth WHERE SCRMNVAL=@K AND STATUS='U' AND MNUID NOT IN (SELECT MnuID FROM INT_tMnuPrd WHERE PrdID=@P)",
                "@K", strBrID & "|" & strPrdID & "|" & strAcctID, "@P", strPrdID)
            If ds.Tables(0).Rows.Count = 0 Then Return New String() {"-1", ""}
            Return New String() {"0", objTDll.FnDSToXML(ds)}
        End Function

        Private Function Sel(ByVal strUnqID As String, ByVal strWhat As String, ByVal strBrID As Object, ByVal strPrdID As Object, ByVal strAcctID As Object) As DataSet
            Return Empty(objDA.FnGetDataSet(strUnqID, "SELECT " & strWhat & " FROM INT_tBnkGuarntReg" & strKey, "@B", strBrID, "@P", strPrdID, "@A", strAcctID))
        End Function

        ''' <summary>Drops an empty result table, so the XML of "no row" reads back as no table.</summary>
        Private Shared Function Empty(ByVal ds As DataSet) As DataSet
            If ds.Tables(0).Rows.Count = 0 Then ds.Tables.Clear()
            Return ds
        End Function

        Private Function Rtn(ByVal ds As DataSet) As String()
            If ds.Tables.Count = 0 Then Return New String() {"0", ""}
            Return New String() {"-1", objTDll.FnDSToXML(ds)}
        End Function

        Private Shared Function Done(ByVal intRows As Integer) As String()
            Return New String() {IIf(intRows > 0, "-1", "0"), ""}
        End Function

        ''' <summary>The request's guarantee row with LstModBy/LstModDt set from its user and business date.</summary>
        Private Function Stamped(ByVal strXml As String) As DataTable
            Dim dt As DataTable = objTDll.FnXMLToDS(strXml, "").Tables("INT_tBnkGuarntReg")
            For Each strCol As String In New String() {"LstModBy", "LstModDt"}
                If Not dt.Columns.Contains(strCol) Then dt.Columns.Add(strCol)
            Next
            dt.Rows(0)("LstModBy") = WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage.GetTagValue(strXml, "evUsrId")
            dt.Rows(0)("LstModDt") = WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage.GetTagValue(strXml, "evBusnsDt")
            Return dt
        End Function
    End Class
End Namespace
