Imports TTDataAccess.FRW.TTDataAccess

Namespace DAL_WELNONO
    ''' <summary>Pick lists and record status shared by the screens.</summary>
    Partial Public Class clsWELNONO

        Private ReadOnly objCon As New DAComCon
        Private ReadOnly objGen As New WELNONOGEN.clsWELNONOGEN

        Public Sub FuncInitComp()
        End Sub

        ''' <summary>
        ''' The pick list for a purpose: the query kept for it in GEN_tListItem, run with each name of clnNames
        ''' given the value at the same place in clnValues. An unknown purpose gives an empty DataSet.
        ''' </summary>
        Public Function FnRtnListItem(ByVal strUnqID As String, ByVal strPurpose As String, Optional ByVal clnValues As Collection = Nothing, Optional ByVal clnNames As Collection = Nothing) As DataSet
            Dim objSQL As Object = objCon.FnExecScalar(strUnqID, "SELECT ListSQL FROM GEN_tListItem WHERE Purpose = @Purpose", "@Purpose", strPurpose)
            If objSQL Is Nothing OrElse IsDBNull(objSQL) Then Return New DataSet
            Dim lstParam As New List(Of Object)
            If clnNames IsNot Nothing Then
                For intPrm As Integer = 1 To clnNames.Count
                    lstParam.Add(clnNames(intPrm))
                    lstParam.Add(clnValues(intPrm))
                Next
            End If
            Return objCon.FnGetDataSet(strUnqID, CStr(objSQL), lstParam.ToArray())
        End Function

        ''' <summary>Puts the record's status into the session value evRecStatus: "U" while an entry for the menu and key waits for approval, else "A".</summary>
        Public Sub FnReturnRecStatusEnt(ByVal strUnqID As String, ByVal strLang As String, ByVal strMnuID As String, ByVal strScrMnVal As String, ByRef ColnEntVar() As Collection,
                                        ByVal strMode As String, ByVal strOprBrID As String, ByVal strFlag1 As String, ByVal strFlag2 As String)
            Dim arrPending() As String = New WELNONOFRW.FRW.TTUnAuthorized.TTUnAuthorized().FnFetchFrmUnAuth(strUnqID, strMnuID, strScrMnVal, strOprBrID)
            objGen.FnChngEntColValues(ColnEntVar, "evRecStatus", If(arrPending(0) = "-1", "U", "A"))
        End Sub

        ''' <summary>Puts the transaction's status into evRecStatus: "U" while its group (key XML as the approval queue takes it) waits for approval, else "A".</summary>
        Public Sub FnReturnRecStatusTxn(ByVal strUnqID As String, ByVal strLang As String, ByVal strKeyXml As String, ByRef ColnEntVar() As Collection, ByVal strApprove As String, ByVal strReject As String)
            Dim dicKey As Dictionary(Of String, String) = WELNONOFRW.FRW.TTUnAuthorized.TTUnAuthorized.FnTxnKey(strKeyXml)
            Dim arrPending() As String = New WELNONOFRW.FRW.TTUnAuthorized.TTUnAuthorized().FnFetchFrmUnAuth(strUnqID, dicKey("MNU"), dicKey("KEY"), dicKey("BrID"))
            objGen.FnChngEntColValues(ColnEntVar, "evRecStatus", If(arrPending(0) = "-1", "U", "A"))
        End Sub

        ''' <summary>
        ''' The charges the operation frames for the settlement head on the loan account, as XML (table "Table": PrdChrgID, Amt the
        ''' loan amount, Yrs, Mnths and Days from its first disbursement to the business date, CalcDays 365); "" when there are none.
        ''' </summary>
        Public Function Fn_SAM_sGetChrgs(ByVal strUnqID As String, ByVal strMnuID As String, ByVal strOprID As String, ByVal strSetlmntID As Object, ByVal strBrID As Object,
                                         ByVal strPrdID As Object, ByVal strAcctID As Object, ByVal strBusnDt As String) As String
            Dim ds As DataSet = objCon.FnGetDataSet(strUnqID, "SELECT c.PrdChrgID, l.LnAmt AS Amt, COALESCE(NULLIF(l.FirstDisbDt, ''), @BusnDt) AS FromDt FROM LON_tOprChrg c " &
                "JOIN SAM_tPrdChrg p ON p.PrdID = @PrdID AND p.PrdChrgID = c.PrdChrgID JOIN LON_tInstEnt l ON l.BrID = @BrID AND l.PrdID = @PrdID AND l.AcctID = @AcctID " &
                "WHERE c.OprID = @OprID AND c.SetlmntID = @SetlmntID ORDER BY c.PrdChrgID", "@BusnDt", clsInstLdgrPosting.FnDt(strBusnDt), "@PrdID", Convert.ToString(strPrdID),
                "@BrID", Convert.ToString(strBrID), "@AcctID", Convert.ToString(strAcctID), "@OprID", strOprID, "@SetlmntID", Convert.ToString(strSetlmntID))
            Dim dt As DataTable = ds.Tables(0)
            If dt.Rows.Count = 0 Then Return ""
            For Each strCol As String In {"Yrs", "Mnths", "Days", "CalcDays"}
                dt.Columns.Add(strCol)
            Next
            Dim dtTo As Date = CDate(clsInstLdgrPosting.FnDt(strBusnDt))
            For Each dr As DataRow In dt.Rows
                Dim dtFrom As Date = CDate(dr("FromDt"))
                Dim intMonths As Integer = CInt(DateDiff(DateInterval.Month, dtFrom, dtTo))
                If dtFrom.AddMonths(intMonths) > dtTo Then intMonths -= 1
                dr("Yrs") = intMonths \ 12 : dr("Mnths") = intMonths Mod 12
                dr("Days") = (dtTo - dtFrom.AddMonths(intMonths)).Days : dr("CalcDays") = 365
            Next
            dt.Columns.Remove("FromDt")
            Return ds.GetXml()
        End Function

        ''' <summary>"-1" with the product and account posted to (TxnPrdID, TxnAcctNo) by that serial number of the group's history copy; "0" when there is none.</summary>
        Public Function FnSAM_sGetAcctFrmIDH(ByVal strUnqID As String, ByVal strOprBrID As String, ByVal intInsGrp As Integer, ByVal strBusnDt As String, ByVal objInsGrpSlNo As Object) As String()
            Dim ds As DataSet = objCon.FnGetDataSet(strUnqID, "SELECT COALESCE(TxnPrdID, '') AS TxnPrdID, COALESCE(TxnAcctNo, '') AS TxnAcctNo FROM INT_tInstLdgr_H WHERE OprBrID = @OprBrID AND BusnDt = @BusnDt AND InsGrpID = @InsGrpID AND InsGrpSlNo = @SlNo",
                "@OprBrID", strOprBrID, "@BusnDt", clsInstLdgrPosting.FnDt(strBusnDt), "@InsGrpID", intInsGrp, "@SlNo", CInt(Val(objInsGrpSlNo)))
            If ds.Tables(0).Rows.Count = 0 Then Return New String() {"0", "", ""}
            Return New String() {"-1", ds.GetXml(), ""}
        End Function

    End Class
End Namespace
