Imports TTDataAccess.FRW.TTDataAccess

''' <summary>
''' Posts a screen's transaction group to the instruction ledger (INT_tInstLdgr, amounts in INT_tInstLdgrDtl):
''' one ledger row for each row of the business XML (TBLCONTROL.BOXML), one amount for each GL head of the
''' operation filled in that row. A group is keyed by operating branch, business date and group id (InsGrpID).
''' Results are five strings: (0) "-1" done or "0" refused, (1) the group id (or, refused, the messages; a delete gives the message id),
''' (2) the voucher number made on approval ("0" for none), (3) unused, (4) messages to show with success.
''' A group is posted pending; on a menu that needs no approval (see TTUnAuthorized.FnChkApprv) it is posted approved
''' with its voucher number, as FnApproveInstLdgrEntry approves a pending one.
''' </summary>
Public Class clsInstLdgrPosting

    Private ReadOnly objCon As New DAComCon
    Private ReadOnly objTDll As New WELNONOFRW.FRW.TTDeveloper.StrManip
    Private ReadOnly objXMLMsg As New WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage
    Private ReadOnly objQueue As New WELNONOFRW.FRW.TTUnAuthorized.TTUnAuthorized

    Public Property ScrXmlCaption As String

    ''' <summary>Grid column names of the business XML that the ledger keeps under another name.</summary>
    Private Shared ReadOnly GridToLedger As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase) From {
        {"HeadName", "SetlmntName"}, {"TxnBranch", "TxnBrID"}, {"TxnProduct", "TxnPrdID"}, {"TxnACNo", "TxnAcctNo"},
        {"TxnChqNo", "InstrNo"}, {"TxnChqDt", "InstrDt"}, {"TxnDraweeBnk", "DrawnBnk"}, {"TxnDraweeBrn", "DrawnBr"},
        {"TxnInFavour", "InFavourof"}, {"GLType", "GLHeadIdCD"}, {"Option", "SetGLHeadID"}, {"PKID", "PK_ID"}}

    Private Const GROUP_KEY As String = "OprBrID = @OprBrID AND BusnDt = @BusnDt AND InsGrpID = @InsGrpID"

    ''' <summary>Posts the group as a new one (a new group id unless the header brings one).</summary>
    Public Function FnInsertInstLdgrEntry(ByVal strUnqID As String, ByVal strXml As String, ByVal strType As String, ByVal strExtra As String, ByVal AllowOverride As Boolean, ByVal intMode As Integer) As String()
        Return FnPost(strUnqID, strXml, strType, False)
    End Function

    ''' <summary>Replaces the pending group of the header's group id; "0" with the message V017 when no such group is pending.</summary>
    Public Function FnUpdateInstLdgrEntry(ByVal strUnqID As String, ByVal strXml As String, ByVal strType As String, ByVal strExtra As String, ByVal AllowOverride As Boolean, ByVal intMode As Integer) As String()
        Return FnPost(strUnqID, strXml, strType, True)
    End Function

    ''' <summary>
    ''' Approves the pending group of the header's group id and gives it the branch's next voucher number (FASTxnID),
    ''' returned in (2); "0" with the message V017 when no such group is pending.
    ''' </summary>
    Public Function FnApproveInstLdgrEntry(ByVal strUnqID As String, ByVal strXml As String, ByVal strType As String, ByVal strExtra As String, ByVal AllowOverride As Boolean, ByVal intMode As Integer) As String()
        Dim objKey As GroupKey = FnGroupKey(strXml)
        Dim strVchNo As String = FnApprove(strUnqID, objKey)
        If strVchNo Is Nothing Then Return FnRefused("V017")
        Return New String() {"-1", CStr(objKey.InsGrpID), strVchNo, "", ""}
    End Function

    ''' <summary>
    ''' Deletes the pending group, with strFlag "Y" also its entry in the approval queue: "-1", or "0" with the message
    ''' id V017 when no such group is pending.
    ''' </summary>
    Public Function FnDeleteInstLdgrEntry(ByVal strUnqID As String, ByVal strOprBrID As String, ByVal strBusnDt As String, ByVal intInsGrp As Integer, ByVal strType As String, ByVal strFlag As String) As String()
        Dim objKey As New GroupKey With {.OprBrID = strOprBrID, .BusnDt = FnDt(strBusnDt), .InsGrpID = intInsGrp}
        If strFlag = "Y" Then FnUnqueue(strUnqID, strOprBrID, strBusnDt, intInsGrp)
        objCon.FnExecNonQuery(strUnqID, "DELETE FROM INT_tInstLdgrDtl WHERE " & GROUP_KEY & " AND EXISTS (SELECT 1 FROM INT_tInstLdgr l WHERE l.Status = 'U' AND l.OprBrID = @OprBrID AND l.BusnDt = @BusnDt AND l.InsGrpID = @InsGrpID)", FnKeyParams(objKey))
        Dim intRows As Integer = objCon.FnExecNonQuery(strUnqID, "DELETE FROM INT_tInstLdgr WHERE Status = 'U' AND " & GROUP_KEY, FnKeyParams(objKey))
        Return FnResult(If(intRows > 0, "-1", "0"), If(intRows > 0, "", "V017"))
    End Function

    ''' <summary>
    ''' Removes what waits for the pending group's approval: the approval queue's entry, found under the menu and operation
    ''' its ledger rows keep, and the demand start kept for it (LON_tDmdDetl).
    ''' </summary>
    Public Sub FnUnqueue(ByVal strUnqID As String, ByVal strOprBrID As String, ByVal strBusnDt As String, ByVal intInsGrp As Integer)
        Dim objKey As New GroupKey With {.OprBrID = strOprBrID, .BusnDt = FnDt(strBusnDt), .InsGrpID = intInsGrp}
        For Each dr As DataRow In objCon.FnGetDataSet(strUnqID, "SELECT DISTINCT MnuID, OprID FROM INT_tInstLdgr WHERE Status = 'U' AND " & GROUP_KEY, FnKeyParams(objKey)).Tables(0).Rows
            objQueue.FnDeleteUnAuth(strUnqID, Convert.ToString(dr("MnuID")), WELNONOFRW.FRW.TTUnAuthorized.TTUnAuthorized.FnTxnQueueKey(Convert.ToString(dr("OprID")), strOprBrID, CStr(intInsGrp), objKey.BusnDt), strOprBrID)
        Next
        objCon.FnExecNonQuery(strUnqID, "DELETE FROM LON_tDmdDetl WHERE " & GROUP_KEY, FnKeyParams(objKey))
    End Sub

    ''' <summary>
    ''' Marks the pending group approved under the branch's next voucher number, which it returns, and drops the demand start
    ''' kept for it (LON_tDmdDetl); Nothing when no such group is pending.
    ''' </summary>
    Private Function FnApprove(ByVal strUnqID As String, ByVal objKey As GroupKey) As String
        Dim strVchNo As String = CStr(objCon.FnExecScalar(strUnqID, "SELECT COALESCE(MAX(CAST(FASTxnID AS INTEGER)), 0) + 1 FROM INT_tInstLdgr WHERE OprBrID = @OprBrID AND Status = 'A'", FnKeyParams(objKey)))
        Dim intRows As Integer = objCon.FnExecNonQuery(strUnqID, "UPDATE INT_tInstLdgr SET Status = 'A', SendToEdit = 'N', FASTxnID = @Vch, LstModBy = @User, LstModDt = @Dt WHERE Status = 'U' AND " & GROUP_KEY,
            FnKeyParams(objKey, "@Vch", strVchNo, "@User", objKey.User, "@Dt", objKey.LogDt))
        objCon.FnExecNonQuery(strUnqID, "DELETE FROM LON_tDmdDetl WHERE " & GROUP_KEY, FnKeyParams(objKey))
        Return If(intRows = 0, Nothing, strVchNo)
    End Function

    Private Function FnPost(ByVal strUnqID As String, ByVal strXml As String, ByVal strType As String, ByVal blnReplace As Boolean) As String()
        Dim objKey As GroupKey = FnGroupKey(strXml)
        Dim dsScr As DataSet = objTDll.FnXMLToDS(strXml)
        Dim dsBsns As DataSet = objTDll.FnXMLToDS(Convert.ToString(dsScr.Tables("TBLCONTROL").Rows(0)("BOXML")))
        If dsBsns.Tables.Count = 0 OrElse dsBsns.Tables(0).Rows.Count = 0 Then
            Return FnRefused("V001")
        End If
        If blnReplace Then
            If objCon.FnExecNonQuery(strUnqID, "DELETE FROM INT_tInstLdgr WHERE Status = 'U' AND " & GROUP_KEY, FnKeyParams(objKey)) = 0 Then Return FnRefused("V017")
            objCon.FnExecNonQuery(strUnqID, "DELETE FROM INT_tInstLdgrDtl WHERE " & GROUP_KEY, FnKeyParams(objKey))
        ElseIf objKey.InsGrpID <= 0 Then
            objKey.InsGrpID = CInt(objCon.FnExecScalar(strUnqID, "SELECT COALESCE(MAX(InsGrpID), 0) + 1 FROM INT_tInstLdgr WHERE OprBrID = @OprBrID AND BusnDt = @BusnDt", FnKeyParams(objKey)))
        End If
        Dim dtHeads As DataTable = objCon.FnGetDataSet(strUnqID, "SELECT GLHeadName FROM SAM_tOprsOptions WHERE OprID = @OprID AND OptType = 'F' ORDER BY SlNo", "@OprID", objKey.OprID).Tables(0)
        Dim dtLdgr As New DataTable, dtAmt As New DataTable
        For Each strCol As String In {"OprBrID", "BusnDt", "InsGrpID", "InsGrpSlNo", "GLHeadName", "TxnAmt"}
            dtAmt.Columns.Add(strCol)
        Next
        Dim intSlNo As Integer = 0
        For Each drGrid As DataRow In dsBsns.Tables(0).Rows
            intSlNo += 1
            Dim drLdgr As DataRow = FnLedgerRow(dtLdgr, drGrid)
            For Each strCol As String In {"BrID", "PrdID", "AcctID", "CyID", "OprID"}
                If Convert.ToString(drLdgr(strCol)) = "" Then drLdgr(strCol) = FnValue(objKey.Header, strCol)
            Next
            Dim intRowSlNo As Integer = If(IsNumeric(drLdgr("InsGrpSlNo")), CInt(drLdgr("InsGrpSlNo")), 0)
            drLdgr("InsGrpSlNo") = If(intRowSlNo > 0, intRowSlNo, intSlNo)
            drLdgr("LdgrType") = strType : drLdgr("MnuID") = objKey.MnuID : drLdgr("OprBrID") = objKey.OprBrID
            drLdgr("BusnDt") = objKey.BusnDt : drLdgr("InsGrpID") = objKey.InsGrpID
            drLdgr("Status") = "U" : drLdgr("SendToEdit") = "Y"
            drLdgr("CrtdBy") = objKey.User : drLdgr("CrtdDt") = objKey.LogDt : drLdgr("LstModBy") = objKey.User : drLdgr("LstModDt") = objKey.LogDt
            Dim lstHeads As List(Of String) = dtHeads.Rows.Cast(Of DataRow)().Select(Function(r) CStr(r(0))).Where(Function(h) dsBsns.Tables(0).Columns.Contains(h) AndAlso IsNumeric(drGrid(h))).ToList()
            If lstHeads.Count = 0 AndAlso dsBsns.Tables(0).Columns.Contains("TxnAmount") AndAlso IsNumeric(drGrid("TxnAmount")) Then lstHeads.Add("TxnAmount")
            For Each strHead As String In lstHeads
                dtAmt.Rows.Add(objKey.OprBrID, objKey.BusnDt, objKey.InsGrpID, drLdgr("InsGrpSlNo"), strHead, drGrid(strHead))
            Next
        Next
        objCon.FnInsertTable(strUnqID, "INT_tInstLdgr", dtLdgr)
        objCon.FnInsertTable(strUnqID, "INT_tInstLdgrDtl", dtAmt)
        Dim strVchNo As String = "0"
        If objQueue.FnChkApprv(strUnqID, objKey.MnuID)(0) = "0" Then strVchNo = FnApprove(strUnqID, objKey)
        Return New String() {"-1", CStr(objKey.InsGrpID), strVchNo, "", ""}
    End Function

    ''' <summary>A ledger row from a grid row, each column under its ledger name.</summary>
    Private Shared Function FnLedgerRow(ByVal dtLdgr As DataTable, ByVal drGrid As DataRow) As DataRow
        For Each strCol As String In {"LdgrType", "MnuID", "OprBrID", "BusnDt", "InsGrpID", "InsGrpSlNo", "BrID", "PrdID", "AcctID", "CyID", "OprID",
                                      "Status", "SendToEdit", "CrtdBy", "CrtdDt", "LstModBy", "LstModDt"}
            If Not dtLdgr.Columns.Contains(strCol) Then dtLdgr.Columns.Add(strCol)
        Next
        Dim drLdgr As DataRow = dtLdgr.NewRow()
        For Each dcGrid As DataColumn In drGrid.Table.Columns
            Dim strCol As String = If(GridToLedger.ContainsKey(dcGrid.ColumnName), GridToLedger(dcGrid.ColumnName), dcGrid.ColumnName)
            If Not dtLdgr.Columns.Contains(strCol) Then dtLdgr.Columns.Add(strCol)
            drLdgr(strCol) = drGrid(dcGrid)
        Next
        dtLdgr.Rows.Add(drLdgr)
        Return drLdgr
    End Function

    ''' <summary>The group a screen XML concerns: its ledger header (the table named *_tInstLdgrHdr), TBLCONTROL and session values.</summary>
    Private Function FnGroupKey(ByVal strXml As String) As GroupKey
        Dim ds As DataSet = objTDll.FnXMLToDS(strXml)
        Dim objKey As New GroupKey With {.Header = ds.Tables.Cast(Of DataTable)().First(Function(t) t.TableName.EndsWith("_tInstLdgrHdr", StringComparison.OrdinalIgnoreCase)).Rows(0)}
        Dim drEnt As DataRow = If(ds.Tables.Contains("ENTVAR"), ds.Tables("ENTVAR").Rows(0), Nothing)
        Dim drCtl As DataRow = If(ds.Tables.Contains("TBLCONTROL"), ds.Tables("TBLCONTROL").Rows(0), Nothing)
        objKey.OprBrID = FnValue(drCtl, "OprBrID")
        If objKey.OprBrID = "" Then objKey.OprBrID = FnValue(drEnt, "evBrId")
        objKey.BusnDt = FnDt(FnValue(objKey.Header, "BusnDt"))
        If objKey.BusnDt = "" Then objKey.BusnDt = FnDt(FnValue(drEnt, "evBusnsDt"))
        objKey.InsGrpID = If(IsNumeric(FnValue(objKey.Header, "InsGrpID")), CInt(FnValue(objKey.Header, "InsGrpID")), 0)
        objKey.OprID = FnValue(objKey.Header, "OprID")
        objKey.MnuID = FnValue(drEnt, "evMnuId")
        objKey.User = FnValue(drEnt, "evUsrId")
        objKey.LogDt = FnValue(drEnt, "evDateTime")
        Return objKey
    End Function

    Private Shared Function FnValue(ByVal dr As DataRow, ByVal strCol As String) As String
        If dr Is Nothing OrElse Not dr.Table.Columns.Contains(strCol) Then Return ""
        Return Convert.ToString(dr(strCol))
    End Function

    Private Shared Function FnKeyParams(ByVal objKey As GroupKey, ByVal ParamArray arrMore() As Object) As Object()
        Return New Object() {"@OprBrID", objKey.OprBrID, "@BusnDt", objKey.BusnDt, "@InsGrpID", objKey.InsGrpID}.Concat(arrMore).ToArray()
    End Function

    Private Shared Function FnResult(ByVal strStatus As String, ByVal strDetail As String) As String()
        Return New String() {strStatus, strDetail, "0", "", ""}
    End Function

    ''' <summary>"0" with the message of that id, in the form the screens show.</summary>
    Private Function FnRefused(ByVal strMsgID As String) As String()
        Return FnResult("0", objXMLMsg.FuncAppendMessage("", strMsgID, "VALIDATION", objTDll.FNReadResource(strMsgID, "", "MSG")))
    End Function

    ''' <summary>A business date as the ledger keeps it (yyyy-MM-dd), from the forms the screens send (yyyy-MM-dd, dd-MM-yyyy, ...).</summary>
    Public Shared Function FnDt(ByVal strDate As String) As String
        Dim dtValue As Date
        If Date.TryParseExact(strDate.Trim(), {"yyyy-MM-dd", "dd-MM-yyyy", "dd/MM/yyyy", "yyyy-MM-ddTHH:mm:ss", "yyyy-MM-dd HH:mm:ss", "dd-MMM-yyyy"},
                              Globalization.CultureInfo.InvariantCulture, Globalization.DateTimeStyles.None, dtValue) OrElse
           Date.TryParse(strDate, Globalization.CultureInfo.InvariantCulture, Globalization.DateTimeStyles.None, dtValue) Then
            Return dtValue.ToString("yyyy-MM-dd")
        End If
        Return strDate
    End Function

    Private Class GroupKey
        Public Header As DataRow
        Public OprBrID, BusnDt, OprID, MnuID, User, LogDt As String
        Public InsGrpID As Integer
    End Class

End Class
