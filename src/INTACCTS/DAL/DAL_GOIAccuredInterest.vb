Namespace INTACCTS.DAL
    ''' <summary>The ledger and bond holdings of the debenture sale, with the interest accrued on government securities.</summary>
    Public Class DAL_GOIAccuredInterest
        Inherits DAL_DebenAndBondsSelling

        ''' <summary>
        ''' "-1" with the interest accrued (AccruedInt) on the units held, since the last interest date up to the business date:
        ''' units x face value x rate / 100 x days / 365, rounded to 2 places; "0" for an account without holding.
        ''' </summary>
        Public Function FnAccrued_int(ByVal strUnqID As String, ByVal strAcctID As String, ByVal strBusnDt As String) As String()
            Return FnRows(objCon.FnGetDataSet(strUnqID, "SELECT ROUND((" & REMAINING & ") * FaceValue * IntRate / 100 * MAX(julianday(@BusnDt) - julianday(COALESCE(LastIntDt, @BusnDt)), 0) / 365, 2) AS AccruedInt FROM INV_tBondHolding h WHERE AcctID = @AcctID",
                "@AcctID", strAcctID, "@BusnDt", clsInstLdgrPosting.FnDt(strBusnDt)))
        End Function

    End Class
End Namespace
