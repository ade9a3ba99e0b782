Imports TTDataAccess.FRW.TTDataAccess

Namespace INTACCTS.DAL
    ''' <summary>
    ''' Reads and keeps the transaction groups of the account transaction screens in the instruction ledger
    ''' (INT_tInstLdgr, amounts in INT_tInstLdgrDtl; the history of a group in INT_tInstLdgr_H and INT_tInstLdgrDtl_H).
    ''' The INT and BRS forms of a member work on the same ledger: the group key (operating branch, business date,
    ''' group id) tells groups apart. Results carrying rows give the XML with its schema, so empty columns stay.
    ''' </summary>
    Public Class DAL_AcctTransaction

        Protected ReadOnly objCon As New DAComCon
        Protected ReadOnly objTDll As New WELNONOFRW.FRW.TTDeveloper.StrManip

        Protected Const GROUP_KEY As String = "l.OprBrID = @OprBrID AND l.BusnDt = @BusnDt AND l.InsGrpID = @InsGrpID"
        Private Const AMOUNTS As String = " l LEFT JOIN INT_tInstLdgrDtl{0} d ON d.OprBrID = l.OprBrID AND d.BusnDt = l.BusnDt AND d.InsGrpID = l.InsGrpID AND d.InsGrpSlNo = l.InsGrpSlNo"

        ''' <summary>Ledger columns read by the screens; all but SunRevTxnId (a number or empty) come as "" when empty.</summary>
        Private Shared ReadOnly LedgerCols() As String = {"OprBrID", "BusnDt", "InsGrpID", "InsGrpSlNo", "OprID", "BrID", "PrdID", "AcctID", "CyID", "TxnID", "FASTxnID", "TxnJVNo", "TmpVch",
            "SetlmntName", "SetGLHeadID", "TxnBrID", "TxnPrdID", "TxnAcctNo", "InstrNo", "InstrDt", "DrawnBnk", "DrawnBr", "InFavourof", "GLHeadIdCD", "GLHead", "GLHeadGrp",
            "ValueDt", "AvailDt", "Narration", "PK_ID", "IDHID", "AutoCr", "VchType", "AOprtnID", "DTXTAOprtnID", "DLTXTTrnProduct", "DLTXTTrnACNo", "DLTXTTrnBranchName",
            "IsIDH", "GrdRecStatus", "TokenNo", "BRSID", "Purpose", "SunRevBrId", "SunRevBusnsDt", "SunReversed", "Status", "SendToEdit", "LstModBy", "LstModDt"}

        ''' <summary>"-1" with the operation's product (PrdID) and whether it shows the appropriation (ShowApprop); "0" for an unknown operation.</summary>
        Public Function Fn_SAM_sSelOprtnPrdID(ByVal strUnqID As String, ByVal strOprID As Object, ByVal strMnuID As String) As String()
            Return FnRows(objCon.FnGetDataSet(strUnqID, "SELECT COALESCE(PrdID, '') AS PrdID, ShowApprop FROM SAM_tOprtn WHERE OprID = @OprID", "@OprID", Convert.ToString(strOprID)))
        End Function

        ''' <summary>The operation's type; "" for an unknown operation.</summary>
        Public Function Fn_SAM_sSelOprtnType(ByVal strUnqID As String, ByVal strOprID As Object) As String
            Return Convert.ToString(objCon.FnExecScalar(strUnqID, "SELECT COALESCE(OprtnType, '') FROM SAM_tOprtn WHERE OprID = @OprID", "@OprID", Convert.ToString(strOprID)))
        End Function

        ''' <summary>The product's type (INT, BRS, ...); "" for an unknown product.</summary>
        Public Function Fn_SAM_sSelPrdType(ByVal strUnqID As String, ByVal strPrdID As Object) As String
            Return Convert.ToString(objCon.FnExecScalar(strUnqID, "SELECT PrdType FROM SAM_tPrdt WHERE PrdID = @PrdID", "@PrdID", Convert.ToString(strPrdID)))
        End Function

        ''' <summary>(1): one row whose first cell is the account type the product's accounts have (SUN for suspense accounts); INT when the product has none.</summary>
        Public Function Fn_INT_sSelAcctType(ByVal strUnqID As String, ByVal strBrID As String, ByVal strPrdID As String, ByVal strAcctID As String) As String()
            Return FnRows(objCon.FnGetDataSet(strUnqID, "SELECT COALESCE((SELECT AcctType FROM SAM_tPrdt WHERE PrdID = @PrdID), 'INT') AS AcctType", "@PrdID", strPrdID))
        End Function

        ''' <summary>"-1" when the account is open and belongs to the operation's product; else "0" with rows ERRORNO, CTRL, VALUE.</summary>
        Public Function Fn_INT_sValdAcctStat(ByVal strUnqID As String, ByVal strOprID As Object, ByVal strBrID As Object, ByVal strPrdID As Object, ByVal strAcctID As Object, ByVal strMnuID As String, ByVal strOprBrID As String) As String()
            Dim objPrd As Object = objCon.FnExecScalar(strUnqID, "SELECT COALESCE(PrdID, '') FROM SAM_tOprtn WHERE OprID = @OprID", "@OprID", Convert.ToString(strOprID))
            If objPrd IsNot Nothing AndAlso CStr(objPrd) <> "" AndAlso CStr(objPrd) <> Convert.ToString(strPrdID) Then
                Return New String() {"0", "<NewDataSet><Table><ERRORNO>V002</ERRORNO><CTRL>PrdID</CTRL><VALUE>" & Security.SecurityElement.Escape(Convert.ToString(strPrdID)) & "</VALUE></Table></NewDataSet>", ""}
            End If
            Return New clsDALBusnValidation().Fn_SAM_sValdnAcctStatus(strUnqID, strBrID, strPrdID, strAcctID, strMnuID, strOprBrID)
        End Function

        ''' <summary>"-1" with the branch name (BrName) and the account name (AccountName); "0" for an unknown account.</summary>
        Public Function FnGetDescFld(ByVal strUnqID As String, ByVal strBrID As String, ByVal strPrdID As String, ByVal strAcctID As String) As String()
            Return FnRows(objCon.FnGetDataSet(strUnqID, "SELECT COALESCE(b.BrName, '') AS BrName, COALESCE(a.AcctName, '') AS AccountName FROM INT_tAcctMst a LEFT JOIN GEN_tBranch b ON b.BrID = a.BrID WHERE a.BrID = @BrID AND a.PrdID = @PrdID AND a.AcctID = @AcctID",
                "@BrID", strBrID, "@PrdID", strPrdID, "@AcctID", strAcctID))
        End Function

        ''' <summary>"-1" when the transaction to be reversed exists: approved, of the account, with that id, at that branch on that date; else "0".</summary>
        Public Function FunChkStrRevTxnID(ByVal strUnqID As String, ByVal strAcctID As String, ByVal strRevBrID As String, ByVal strRevBusnDt As String, ByVal strRevTxnID As String) As String()
            Dim objCount As Object = objCon.FnExecScalar(strUnqID, "SELECT COUNT(*) FROM INT_tInstLdgr WHERE Status = 'A' AND AcctID = @AcctID AND OprBrID = @BrID AND BusnDt = @BusnDt AND (TxnID = @TxnID OR CAST(InsGrpID AS TEXT) = @TxnID)",
                "@AcctID", strAcctID, "@BrID", strRevBrID, "@BusnDt", clsInstLdgrPosting.FnDt(strRevBusnDt), "@TxnID", strRevTxnID)
            Return New String() {If(CLng(objCount) > 0, "-1", "0"), "", ""}
        End Function

        ''' <summary>"-1" with the operation's GL heads of the option type (GLHeadName, GLHeadID), in order; the table may be empty.</summary>
        Public Function Func_SAM_sSelOprsOptions(ByVal strUnqID As String, ByVal strOprID As String, ByVal strMnuID As String, ByVal strOprBrID As String, ByVal strOptType As String) As String()
            Dim ds As DataSet = objCon.FnGetDataSet(strUnqID, "SELECT GLHeadName, COALESCE(GLHeadID, '') AS GLHeadID FROM SAM_tOprsOptions WHERE OprID = @OprID AND OptType = @OptType ORDER BY SlNo",
                "@OprID", strOprID, "@OptType", strOptType)
            Return New String() {"-1", FnXml(ds), ""}
        End Function

        Public Function Func_INT_sFetchRecdStat(ByVal strUnqID As String, ByVal strOprBrID As String, ByVal intInsGrp As Integer, ByVal strBusnDt As String, ByVal strIDHFetch As String) As String()
            Return FnFetchRecdStat(strUnqID, strOprBrID, intInsGrp, strBusnDt, strIDHFetch)
        End Function

        Public Function Func_BRS_sFetchRecdStat(ByVal strUnqID As String, ByVal strOprBrID As String, ByVal intInsGrp As Integer, ByVal strBusnDt As String, ByVal strIDHFetch As String) As String()
            Return FnFetchRecdStat(strUnqID, strOprBrID, intInsGrp, strBusnDt, strIDHFetch)
        End Function

        Public Function Func_INT_sInstLdgr_SEL(ByVal strUnqID As String, ByVal strMnuID As String, ByVal strOprBrID As String, ByVal strOprID As String, ByVal strBusnDt As String,
                                               ByVal intInsGrp As Integer, ByVal strHDTLId As String, ByVal strJVNo As String, ByVal strIDHFetch As String) As String()
            Return FnInstLdgrSel(strUnqID, strOprBrID, strBusnDt, intInsGrp, strHDTLId, strIDHFetch)
        End Function

        Public Function Func_BRS_sInstLdgr_SEL(ByVal strUnqID As String, ByVal strMnuID As String, ByVal strOprBrID As String, ByVal strOprID As String, ByVal strBusnDt As String,
                                               ByVal intInsGrp As Integer, ByVal strHDTLId As String, ByVal strJVNo As String, ByVal strIDHFetch As String) As String()
            Return FnInstLdgrSel(strUnqID, strOprBrID, strBusnDt, intInsGrp, strHDTLId, strIDHFetch)
        End Function

        Public Function Func_INT_sSelHdrCntForInsGrpID(ByVal strUnqID As String, ByVal strOprBrID As String, ByVal intInsGrp As Integer, ByVal strBusnDt As String) As String()
            Return FnHdrCount(strUnqID, strOprBrID, intInsGrp, strBusnDt)
        End Function

        Public Function Func_BRS_sSelHdrCntForInsGrpID(ByVal strUnqID As String, ByVal strOprBrID As String, ByVal intInsGrp As Integer, ByVal strBusnDt As String) As String()
            Return FnHdrCount(strUnqID, strOprBrID, intInsGrp, strBusnDt)
        End Function

        Public Function Func_INT_sSelUNAuthorisedRec(ByVal strUnqID As String, ByVal strPKID As String) As String()
            Return FnUnAuthorisedRec(strUnqID, strPKID)
        End Function

        Public Function Func_BRS_sSelUNAuthorisedRec(ByVal strUnqID As String, ByVal strPKID As String) As String()
            Return FnUnAuthorisedRec(strUnqID, strPKID)
        End Function

        Public Function FnGetKeyRecs(ByVal strUnqID As String, ByVal strOprID As String, ByVal strOprBrID As String, ByVal strInsGrp As String, ByVal strBusnDt As String) As String()
            Return FnKeyRecs(strUnqID, strOprBrID, strInsGrp, strBusnDt)
        End Function

        Public Function Fn_BRS_GetKeyRecs(ByVal strUnqID As String, ByVal strOprID As String, ByVal strOprBrID As String, ByVal strInsGrp As String, ByVal strBusnDt As String) As String()
            Return FnKeyRecs(strUnqID, strOprBrID, strInsGrp, strBusnDt)
        End Function

        Public Function Func_INT_sINSInstLdgr_H(ByVal strOprBrID As String, ByVal intInsGrp As Integer, ByVal strBusnDt As String, ByVal strUnqID As String) As String()
            Return FnToHistory(strUnqID, strOprBrID, intInsGrp, strBusnDt)
        End Function

        Public Function Func_BRS_sINSInstLdgr_H(ByVal strOprBrID As String, ByVal intInsGrp As Integer, ByVal strBusnDt As String, ByVal strUnqID As String) As String()
            Return FnToHistory(strUnqID, strOprBrID, intInsGrp, strBusnDt)
        End Function

        ''' <summary>"-1" when the pending group is marked rejected, "0" when no such group is pending.</summary>
        Public Function Func_INT_sInstLdgr_RJT(ByVal strUnqID As String, ByVal strOprBrID As String, ByVal intInsGrp As Integer, ByVal strBusnDt As String, ByVal AllowOverride As Boolean) As String()
            Dim intRows As Integer = objCon.FnExecNonQuery(strUnqID, "UPDATE INT_tInstLdgr SET Status = 'R', SendToEdit = 'N' WHERE Status = 'U' AND OprBrID = @OprBrID AND BusnDt = @BusnDt AND InsGrpID = @InsGrpID",
                FnKey(strOprBrID, intInsGrp, strBusnDt))
            Return New String() {If(intRows > 0, "-1", "0"), "", ""}
        End Function

        ''' <summary>"-1" with the group's edit status (SendToEdit, LstModBy, LstModDt), from the history when strIDHFetch is "Y"; "0" when there is no such group.</summary>
        Protected Function FnFetchRecdStat(ByVal strUnqID As String, ByVal strOprBrID As String, ByVal intInsGrp As Integer, ByVal strBusnDt As String, ByVal strIDHFetch As String) As String()
            Return FnRows(objCon.FnGetDataSet(strUnqID, "SELECT SendToEdit, COALESCE(LstModBy, '') AS LstModBy, COALESCE(LstModDt, '') AS LstModDt FROM INT_tInstLdgr" & FnHist(strIDHFetch) & " l WHERE " & GROUP_KEY & " LIMIT 1",
                FnKey(strOprBrID, intInsGrp, strBusnDt)))
        End Function

        ''' <summary>
        ''' The group's rows: table 0 one row per amount (ledger columns, AcctName, OprtnName, GLHeadName, TxnAmt, and Approve and Reject
        ''' "Y" while pending), table 1 the serial numbers (InsGrpSlNo). From the history for strHDTLId or strIDHFetch "Y"; view (strHDTLId "V")
        ''' reads any status, the others only a pending group. "0" and no XML when there are no such rows.
        ''' </summary>
        Protected Function FnInstLdgrSel(ByVal strUnqID As String, ByVal strOprBrID As String, ByVal strBusnDt As String, ByVal intInsGrp As Integer, ByVal strHDTLId As String, ByVal strIDHFetch As String) As String()
            Dim strHist As String = FnHist(If(strHDTLId = "Y", "Y", strIDHFetch))
            Dim strWhere As String = " WHERE " & GROUP_KEY & If(strHist = "" AndAlso strHDTLId <> "V", " AND l.Status = 'U'", "")
            Dim strCols As String = String.Join(", ", LedgerCols.Select(Function(c) "COALESCE(l." & c & ", '') AS " & c))
            Dim ds As DataSet = objCon.FnGetDataSet(strUnqID, "SELECT " & strCols & ", NULLIF(l.SunRevTxnId, '') AS SunRevTxnId, COALESCE(a.AcctName, '') AS AcctName, COALESCE(o.OprtnName, '') AS OprtnName, COALESCE(l.InFavourof, '') AS TxnInFavourof, " &
                "COALESCE(d.GLHeadName, 'TxnAmount') AS GLHeadName, COALESCE(d.TxnAmt, 0) AS TxnAmt, CASE WHEN l.Status = 'U' THEN 'Y' ELSE 'N' END AS Approve, CASE WHEN l.Status = 'U' THEN 'Y' ELSE 'N' END AS Reject FROM INT_tInstLdgr" & strHist &
                String.Format(AMOUNTS, strHist) & " LEFT JOIN INT_tAcctMst a ON a.BrID = l.BrID AND a.PrdID = l.PrdID AND a.AcctID = l.AcctID LEFT JOIN SAM_tOprtn o ON o.OprID = l.OprID" & strWhere & " ORDER BY l.InsGrpSlNo",
                FnKey(strOprBrID, intInsGrp, strBusnDt))
            If ds.Tables(0).Rows.Count = 0 Then Return New String() {"0", "", ""}
            Dim dtSlNo As DataTable = objCon.FnGetDataSet(strUnqID, "SELECT DISTINCT l.InsGrpSlNo FROM INT_tInstLdgr" & strHist & " l" & strWhere & " ORDER BY l.InsGrpSlNo", FnKey(strOprBrID, intInsGrp, strBusnDt)).Tables(0).Copy()
            dtSlNo.TableName = "Table1"
            ds.Tables.Add(dtSlNo)
            Return New String() {"-1", FnXml(ds), ""}
        End Function

        ''' <summary>(1): the number of rows (serial numbers) of the group.</summary>
        Protected Function FnHdrCount(ByVal strUnqID As String, ByVal strOprBrID As String, ByVal intInsGrp As Integer, ByVal strBusnDt As String) As String()
            Return New String() {"-1", CStr(objCon.FnExecScalar(strUnqID, "SELECT COUNT(*) FROM INT_tInstLdgr l WHERE " & GROUP_KEY, FnKey(strOprBrID, intInsGrp, strBusnDt))), ""}
        End Function

        ''' <summary>"-1" with the group (InsGrpID) and operation (OprID) of the approval queue's entry of that id; "0" when there is none.</summary>
        Protected Function FnUnAuthorisedRec(ByVal strUnqID As String, ByVal strPKID As String) As String()
            Dim arrEntry() As String = New WELNONOFRW.FRW.TTUnAuthorized.TTUnAuthorized().FnGETUnAuthTXN(strUnqID, strPKID)
            If arrEntry(0) <> "-1" Then Return New String() {"0", "", ""}
            Dim dicKey As Dictionary(Of String, String) = WELNONOFRW.FRW.TTUnAuthorized.TTUnAuthorized.FnTxnKey(arrEntry(1))
            Return New String() {"-1", "<NewDataSet><Table><InsGrpID>" & dicKey("InsGrpID") & "</InsGrpID><OprID>" & Security.SecurityElement.Escape(dicKey("OprtnID")) & "</OprID></Table></NewDataSet>", ""}
        End Function

        ''' <summary>"-1" with the account and reversal reference of the group's first row (BrId, PrdID, AcctID, SunRevBrId, SunRevBusnsDt, SunRevTxnId); "0" when there is no such group.</summary>
        Protected Function FnKeyRecs(ByVal strUnqID As String, ByVal strOprBrID As String, ByVal strInsGrp As String, ByVal strBusnDt As String) As String()
            Return FnRows(objCon.FnGetDataSet(strUnqID, "SELECT COALESCE(BrID, '') AS BrId, COALESCE(PrdID, '') AS PrdID, COALESCE(AcctID, '') AS AcctID, COALESCE(SunRevBrId, '') AS SunRevBrId, COALESCE(SunRevBusnsDt, '') AS SunRevBusnsDt, SunRevTxnId FROM INT_tInstLdgr l WHERE " & GROUP_KEY & " ORDER BY InsGrpSlNo LIMIT 1",
                FnKey(strOprBrID, CInt(Val(strInsGrp)), strBusnDt)))
        End Function

        ''' <summary>Writes the group as it stands now into the history (replacing an earlier copy): "-1", or "0" when there is no such group.</summary>
        Protected Overridable Function FnToHistory(ByVal strUnqID As String, ByVal strOprBrID As String, ByVal intInsGrp As Integer, ByVal strBusnDt As String) As String()
            Const WHERE_KEY As String = " WHERE OprBrID = @OprBrID AND BusnDt = @BusnDt AND InsGrpID = @InsGrpID"
            For Each strTable As String In {"INT_tInstLdgr_H", "INT_tInstLdgrDtl_H"}
                objCon.FnExecNonQuery(strUnqID, "DELETE FROM " & strTable & WHERE_KEY, FnKey(strOprBrID, intInsGrp, strBusnDt))
            Next
            Dim intRows As Integer = objCon.FnExecNonQuery(strUnqID, "INSERT INTO INT_tInstLdgr_H SELECT * FROM INT_tInstLdgr" & WHERE_KEY, FnKey(strOprBrID, intInsGrp, strBusnDt))
            objCon.FnExecNonQuery(strUnqID, "INSERT INTO INT_tInstLdgrDtl_H SELECT * FROM INT_tInstLdgrDtl" & WHERE_KEY, FnKey(strOprBrID, intInsGrp, strBusnDt))
            Return New String() {If(intRows > 0, "-1", "0"), "", ""}
        End Function

        Protected Shared Function FnKey(ByVal strOprBrID As String, ByVal intInsGrp As Integer, ByVal strBusnDt As String) As Object()
            Return New Object() {"@OprBrID", strOprBrID, "@BusnDt", clsInstLdgrPosting.FnDt(strBusnDt), "@InsGrpID", intInsGrp}
        End Function

        Private Shared Function FnHist(ByVal strIDHFetch As String) As String
            Return If(strIDHFetch = "Y", "_H", "")
        End Function

        ''' <summary>"-1" with the rows, "0" when there are none.</summary>
        Protected Shared Function FnRows(ByVal ds As DataSet) As String()
            If ds.Tables(0).Rows.Count = 0 Then Return New String() {"0", "", ""}
            Return New String() {"-1", FnXml(ds), ""}
        End Function

        ''' <summary>The DataSet's XML with its schema.</summary>
        Protected Shared Function FnXml(ByVal ds As DataSet) As String
            Using sw As New IO.StringWriter
                ds.WriteXml(sw, XmlWriteMode.WriteSchema)
                Return sw.ToString()
            End Using
        End Function

    End Class
End Namespace
