Imports TTDataAccess.FRW.TTDataAccess

Namespace DALAppropriation
    ''' <summary>
    ''' What an account owes, for the appropriation of a payment: an XML list Apprptn of ApprRec rows with the account
    ''' (AcctID, PrdID, BrID), the option type (OptnType as the screen names it; OptnTypeID, the operation's number, see
    ''' FnOptnTypeID), the amount offered (OptnAmt), the amount overdue (OverDueAmt, CurrDueAmt), the amount still
    ''' pending approval in the ledger (PendAmt, CurrPendingAmt) and the balance approved up to the value date (OSAmt).
    ''' An unknown account gives one row with one column: the message id V017.
    ''' </summary>
    Public Class clsDALAppropriation

        Private ReadOnly objCon As New DAComCon

        Public Function FnGetODAmt(ByVal strUnqID As String, ByVal strAcctID As Object, ByVal strPrdID As Object, ByVal strBrID As Object, ByVal strOprID As Object,
                                   ByVal strBusnDt As Object, ByVal strValueDt As Object, ByVal strOprtnType As Object) As String
            Return FnAppropriation(strUnqID, strAcctID, strPrdID, strBrID, strOprID, strValueDt, strOprtnType, 0)
        End Function

        ''' <summary>The form with the amount offered (fifth value) before the operation.</summary>
        Public Function FnGetODAmt(ByVal strUnqID As String, ByVal strAcctID As Object, ByVal strPrdID As Object, ByVal strBrID As Object, ByVal objAmt As Object, ByVal strOprID As Object,
                                   ByVal strBusnDt As Object, ByVal strValueDt As Object, ByVal strOprtnType As Object, ByVal strExtra As Object) As String
            Return FnAppropriation(strUnqID, strAcctID, strPrdID, strBrID, strOprID, strValueDt, strOprtnType, objAmt)
        End Function

        ''' <summary>The collection form: the amount offered comes last.</summary>
        Public Function FnGetODAmt_Colln(ByVal strUnqID As String, ByVal strAcctID As Object, ByVal strPrdID As Object, ByVal strBrID As Object, ByVal strOprID As Object,
                                         ByVal strBusnDt As Object, ByVal strValueDt As Object, ByVal strOprtnType As Object, ByVal objAmt As Object) As String
            Return FnAppropriation(strUnqID, strAcctID, strPrdID, strBrID, strOprID, strValueDt, strOprtnType, objAmt)
        End Function

        ''' <summary>The option type (OptnTypeID, the number the screens compare) the operation's amounts are appropriated to; "0" when it has none.</summary>
        Public Function FnOptnTypeID(ByVal strUnqID As String, ByVal strOprID As Object) As String
            Return CStr(objCon.FnExecScalar(strUnqID, "SELECT COALESCE(MAX(OptnTypeID), 0) FROM SAM_tOprtn WHERE OprID = @OprID", "@OprID", Convert.ToString(strOprID)))
        End Function

        ''' <summary>The list for every account of a ledger group of the product on that business date, with the option type of the operation its ledger rows keep (OprID).</summary>
        Public Function Fn_SAM_sGetODAmt_View(ByVal strUnqID As String, ByVal strPrdID As Object, ByVal strBusnDt As String, ByVal intInsGrp As Integer) As String
            Dim dt As DataTable = FnList(strUnqID, "SELECT DISTINCT l.AcctID, l.PrdID, l.BrID, COALESCE(o.OprtnType, '') AS OptnType, l.OprID FROM INT_tInstLdgr l LEFT JOIN SAM_tOprtn o ON o.OprID = l.OprID WHERE l.PrdID = @PrdID AND l.BusnDt = @BusnDt AND l.InsGrpID = @InsGrpID",
                "@PrdID", Convert.ToString(strPrdID), "@BusnDt", clsInstLdgrPosting.FnDt(strBusnDt), "@InsGrpID", intInsGrp)
            For Each dr As DataRow In dt.Rows
                FnFillAmounts(strUnqID, dr, dr("OprID"), strBusnDt, 0)
            Next
            dt.Columns.Remove("OprID")
            Return FnXml(dt)
        End Function

        Private Function FnAppropriation(ByVal strUnqID As String, ByVal strAcctID As Object, ByVal strPrdID As Object, ByVal strBrID As Object, ByVal strOprID As Object, ByVal strValueDt As Object, ByVal strOprtnType As Object, ByVal objAmt As Object) As String
            Dim dt As DataTable = FnList(strUnqID, "SELECT AcctID, PrdID, BrID, @OptnType AS OptnType FROM INT_tAcctMst WHERE AcctID = @AcctID AND PrdID = @PrdID AND BrID = @BrID",
                "@OptnType", Convert.ToString(strOprtnType), "@AcctID", Convert.ToString(strAcctID), "@PrdID", Convert.ToString(strPrdID), "@BrID", Convert.ToString(strBrID))
            If dt.Rows.Count = 0 Then
                Dim dtErr As New DataTable("ApprRec")
                dtErr.Columns.Add("MSGID")
                dtErr.Rows.Add("V017")
                Return FnXml(dtErr)
            End If
            FnFillAmounts(strUnqID, dt.Rows(0), strOprID, Convert.ToString(strValueDt), objAmt)
            Return FnXml(dt)
        End Function

        Private Function FnList(ByVal strUnqID As String, ByVal strSQL As String, ByVal ParamArray arrParam() As Object) As DataTable
            Dim dt As DataTable = objCon.FnGetDataSet(strUnqID, strSQL, arrParam).Tables(0)
            dt.TableName = "ApprRec"
            For Each strCol As String In {"OptnTypeID", "OptnAmt", "OverDueAmt", "PendAmt", "CurrDueAmt", "CurrPendingAmt", "OSAmt", "PrevDueAmt", "PrevPendingAmt"}
                dt.Columns.Add(strCol, If(strCol = "OptnTypeID", GetType(String), GetType(Double)))
            Next
            Return dt
        End Function

        Private Sub FnFillAmounts(ByVal strUnqID As String, ByVal dr As DataRow, ByVal strOprID As Object, ByVal strValueDt As String, ByVal objAmt As Object)
            Const AMOUNT As String = "SELECT COALESCE(SUM(d.TxnAmt), 0) FROM INT_tInstLdgr l JOIN INT_tInstLdgrDtl d ON d.OprBrID = l.OprBrID AND d.BusnDt = l.BusnDt AND d.InsGrpID = l.InsGrpID AND d.InsGrpSlNo = l.InsGrpSlNo WHERE l.AcctID = @AcctID AND l.PrdID = @PrdID AND l.BrID = @BrID AND "
            Dim arrParam() As Object = {"@AcctID", dr("AcctID"), "@PrdID", dr("PrdID"), "@BrID", dr("BrID"), "@Dt", clsInstLdgrPosting.FnDt(strValueDt)}
            Dim dblPend As Double = CDbl(objCon.FnExecScalar(strUnqID, AMOUNT & "l.Status = 'U'", arrParam))
            dr("OptnTypeID") = FnOptnTypeID(strUnqID, strOprID)
            dr("OptnAmt") = If(IsNumeric(objAmt), CDbl(objAmt), 0)
            dr("OverDueAmt") = 0 : dr("CurrDueAmt") = 0 : dr("PrevDueAmt") = 0 : dr("PrevPendingAmt") = 0
            dr("PendAmt") = dblPend : dr("CurrPendingAmt") = dblPend
            dr("OSAmt") = CDbl(objCon.FnExecScalar(strUnqID, AMOUNT & "l.Status = 'A' AND (@Dt = '' OR l.BusnDt <= @Dt)", arrParam))
        End Sub

        Private Shared Function FnXml(ByVal dt As DataTable) As String
            Dim ds As New DataSet("Apprptn")
            If dt.DataSet IsNot Nothing Then dt.DataSet.Tables.Remove(dt)
            ds.Tables.Add(dt)
            Using sw As New IO.StringWriter
                ds.WriteXml(sw, XmlWriteMode.WriteSchema)
                Return sw.ToString()
            End Using
        End Function

    End Class
End Namespace
