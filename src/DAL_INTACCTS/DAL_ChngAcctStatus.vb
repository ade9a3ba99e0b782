Namespace DAL_INTACCTS
    ''' <summary>
    ''' Status of an internal account (INT_tAcctMst, keyed by BrID, PrdID and AcctID), with the earlier states of an
    ''' account kept in INT_tAcctMstHst. Replies are String arrays: slot 0 the status, slot 1 the XML.
    ''' </summary>
    Public Class DAL_ChngAcctStatus
        Protected objCon As New Global.TTDataAccess.FRW.TTDataAccess.DAComCon
        Protected objTDll As New Global.WELNONOFRW.FRW.TTDeveloper.StrManip
        Private Const AcctCols As String = "BrID, PrdID, AcctID, AcctName, AcctStatus, AcctOpenDt, AcctCloseDt, Freezed, FreezedDt, CrtdBy, CrtdDt, LstModBy, LstModDt, LstApprvdBy, LstApprvdDt, Approve, Reject, SendToEdit"
        Private Const AcctKey As String = " WHERE BrID = @BrID AND PrdID = @PrdID AND AcctID = @AcctID"

        ''' <summary>
        ''' The account, or with strKeyID (history, "H") the saved earlier state with that HstID. "-1" and the row,
        ''' with blank DBrID and DPrdID for the descriptions the screen fills in; "0" when there is none; "6" (P009)
        ''' when the account is closed.
        ''' </summary>
        Public Function FnAcctStatus_Sel(ByVal strUnqID As String, ByVal strOprtn As String, ByVal strMnuID As String, ByVal strBrID As String, ByVal strPrdID As String, ByVal strAcctID As String, ByVal strKeyID As String) As String()
            If strKeyID <> "" Then
                Return INTACCTS.DAL.DALReply.FnRows(objCon.FnGetDataSet(strUnqID, "SELECT " & AcctCols & ", '' AS DBrID, '' AS DPrdID FROM INT_tAcctMstHst WHERE HstID = @HstID", "@HstID", strKeyID))
            End If
            Dim arrRet() As String = INTACCTS.DAL.DALReply.FnRows(objCon.FnGetDataSet(strUnqID, "SELECT " & AcctCols & ", '' AS DBrID, '' AS DPrdID FROM INT_tAcctMst" & AcctKey, "@BrID", strBrID, "@PrdID", strPrdID, "@AcctID", strAcctID))
            If arrRet(0) = "-1" AndAlso objTDll.FnXMLToDS(arrRet(1)).Tables(0).Rows(0)("AcctStatus") = "Closed" Then arrRet(0) = "6"
            Return arrRet
        End Function

        ''' <summary>
        ''' Writes the INT_tAcctMst row of the screen XML (ENTVAR, the table, MESSAGES) over the stored account, after
        ''' keeping the stored state in INT_tAcctMstHst. Runs on the request's connection (evUsrId, evMnuId and
        ''' evDateTime joined, as the screen keys it). "-1" when the account was updated, else "0" with V017 added;
        ''' slot 1 is the message XML the screen carries on.
        ''' </summary>
        Public Function FnChngAcctStatus_UPD(ByVal strXml As String, ByVal AllowOverride As Boolean) As String()
            Dim ds As DataSet = objTDll.FnXMLToDS(strXml, "")
            Dim strMsg As String = Global.WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage.GetTagValue(strXml, "MESSAGES")
            Dim drEnt As DataRow = ds.Tables("ENTVAR").Rows(0)
            Dim strUnqID As String = drEnt("evUsrId") & drEnt("evMnuId") & drEnt("evDateTime")
            Dim dt As DataTable = ds.Tables("INT_tAcctMst")
            objCon.FnExecNonQuery(strUnqID, "INSERT INTO INT_tAcctMstHst (" & AcctCols & ") SELECT " & AcctCols & " FROM INT_tAcctMst" & AcctKey, "@BrID", dt.Rows(0)("BrID"), "@PrdID", dt.Rows(0)("PrdID"), "@AcctID", dt.Rows(0)("AcctID"))
            If objCon.FnUpdateTable(strUnqID, "INT_tAcctMst", dt, "BrID", "PrdID", "AcctID") > 0 Then Return New String() {"-1", strMsg}
            Dim objMsg As New Global.WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage
            Return New String() {"0", objMsg.FuncAppendMessage(strMsg, "V017", "Validations", objTDll.FNReadResource("V017", drEnt("evUsrBrwLang"), "MSG"), "")}
        End Function

        ''' <summary>
        ''' SendToEdit, LstModBy and LstModDt of the account: "-1" and the row, "0" when there is no such account.
        ''' </summary>
        Public Function FnFetchRecStat(ByVal strUnqID As String, ByVal strBrID As String, ByVal strPrdID As String, ByVal strAcctID As String) As String()
            Return INTACCTS.DAL.DALReply.FnRows(objCon.FnGetDataSet(strUnqID, "SELECT SendToEdit, LstModBy, LstModDt FROM INT_tAcctMst" & AcctKey, "@BrID", strBrID, "@PrdID", strPrdID, "@AcctID", strAcctID))
        End Function

        ''' <summary>
        ''' The branch name (BrName, first table) and product description (PrdDesc, second table): "-1" when both are
        ''' found, else "0".
        ''' </summary>
        Public Function FnGetDescFld(ByVal strUnqID As String, ByVal strBrID As String, ByVal strPrdID As String, ByVal strOther As String) As String()
            Dim ds As DataSet = objCon.FnGetDataSet(strUnqID, "SELECT BrName FROM GEN_tBranch WHERE BrID = @BrID", "@BrID", strBrID)
            Dim dsPrd As DataSet = objCon.FnGetDataSet(strUnqID, "SELECT PrdDesc FROM GEN_tProduct WHERE PrdID = @PrdID", "@PrdID", strPrdID)
            If ds.Tables(0).Rows.Count = 0 OrElse dsPrd.Tables(0).Rows.Count = 0 Then Return New String() {"0", ""}
            dsPrd.Tables(0).TableName = "Table1"
            ds.Tables.Add(dsPrd.Tables(0).Copy())
            Return New String() {"-1", ds.GetXml()}
        End Function
    End Class
End Namespace
