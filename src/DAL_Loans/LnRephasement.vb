Imports TTDataAccess.FRW.TTDataAccess

Namespace DAL_Loans
    ''' <summary>Repayment schedules of loan accounts (LON_tRepaySchd).</summary>
    Public Class LnRephasement

        Private ReadOnly objCon As New DAComCon

        ''' <summary>
        ''' Adds one schedule row: from strEffectDt on, instalments of strInstAmt (principal strPrinAmt, interest strIntAmt)
        ''' for a loan of that amount and tenure, under the rate set strIrid. "-1", or "0" with V002 when the start date is
        ''' no date (read as the screens write dates) or an amount no number.
        ''' </summary>
        Public Function FnInsertSchDetls(ByVal strUnqID As String, ByVal strBrID As Object, ByVal strPrdID As Object, ByVal strAcctID As Object, ByVal objLnAmt As Object,
                                         ByVal objDays As Object, ByVal objMonths As Object, ByVal objYears As Object, ByVal strBusnDt As String, ByVal strEffectDt As Object,
                                         ByVal strPrinAmt As Object, ByVal strIntAmt As Object, ByVal strInstAmt As Object, ByVal strLogDt As String, ByVal strUserID As String,
                                         ByVal strIrid As Object, ByVal strIrsrc As Object) As String()
            If Not IsDate(strEffectDt) OrElse Not {objLnAmt, strPrinAmt, strIntAmt, strInstAmt}.All(Function(o) IsNumeric(o)) Then Return New String() {"0", "V002", ""}
            Dim strStart As String = CDate(strEffectDt).ToString("yyyy-MM-dd")
            objCon.FnExecNonQuery(strUnqID, "INSERT INTO LON_tRepaySchd (BrID, PrdID, AcctID, LnAmt, TenureDays, TenureMonths, TenureYears, BusnDt, EffectDt, PrinAmt, IntAmt, InstAmt, Irid, Irsrc, CrtdBy, CrtdDt) " &
                "VALUES (@BrID, @PrdID, @AcctID, @LnAmt, @Days, @Months, @Years, @BusnDt, @EffectDt, @Prin, @Int, @Inst, @Irid, @Irsrc, @User, @Dt)",
                "@BrID", Convert.ToString(strBrID), "@PrdID", Convert.ToString(strPrdID), "@AcctID", Convert.ToString(strAcctID), "@LnAmt", CDbl(objLnAmt),
                "@Days", CInt(Val(objDays)), "@Months", CInt(Val(objMonths)), "@Years", CInt(Val(objYears)), "@BusnDt", clsInstLdgrPosting.FnDt(strBusnDt), "@EffectDt", strStart,
                "@Prin", CDbl(strPrinAmt), "@Int", CDbl(strIntAmt), "@Inst", CDbl(strInstAmt), "@Irid", Convert.ToString(strIrid), "@Irsrc", Convert.ToString(strIrsrc),
                "@User", strUserID, "@Dt", strLogDt)
            Return New String() {"-1", "", ""}
        End Function

    End Class
End Namespace
