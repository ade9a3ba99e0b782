Namespace INTACCTS.DAL
    ''' <summary>
    ''' The account transaction ledger for the screens that also show investment holdings: the screen's group
    ''' (SAM_tScrGroup) and the units bought (EntryType B) and sold (S) on an account (INV_tShareEntry; rejected entries do not count, and the units held count approved purchases only).
    ''' </summary>
    Public Class DAL_AcctTransaction_TDS
        Inherits DAL_AcctTransaction

        Protected Const HOLDING As String = "SELECT COALESCE(SUM(CASE WHEN EntryType = 'S' THEN -Units WHEN Status = 'A' THEN Units ELSE 0 END), 0) FROM INV_tShareEntry WHERE Status <> 'R' AND AcctID = @AcctID"

        ''' <summary>The group of the screen (INVES for the investment screens); "" when it has none.</summary>
        Public Function FnFetchGroupID(ByVal strUnqID As String, ByVal strScrID As String) As String
            Return Convert.ToString(objCon.FnExecScalar(strUnqID, "SELECT GroupID FROM SAM_tScrGroup WHERE ScrID = @ScrID", "@ScrID", strScrID))
        End Function

        ''' <summary>"-1" with one row of the account's holding: units held (AvilUnit), units bought (NoUnPur), their cost (CstPrc) and the cost of one unit (CostPriUnit).</summary>
        Public Function FnFetchInsDetails(ByVal strUnqID As String, ByVal strBrID As String, ByVal strPrdID As String, ByVal strAcctID As String, ByVal strOprID As String, ByVal strGroupID As String) As String()
            Return FnRows(objCon.FnGetDataSet(strUnqID, "SELECT (" & HOLDING & ") AS AvilUnit, COALESCE(SUM(Amount), 0) AS CstPrc, COALESCE(SUM(Units), 0) AS NoUnPur, " &
                "CASE WHEN SUM(Units) > 0 THEN ROUND(SUM(Amount) / SUM(Units), 2) ELSE 0 END AS CostPriUnit FROM INV_tShareEntry WHERE EntryType = 'B' AND Status <> 'R' AND AcctID = @AcctID",
                "@AcctID", strAcctID))
        End Function

        ''' <summary>"-1" with the account's purchases and sales by group (insGrpID, BusnDt, QuantityBought, NetRtPur, QuantitySold, RemainingQty, TotalValue); "0" when it has none.</summary>
        Public Function Fn_INT_sSelShareSale(ByVal strUnqID As String, ByVal strBrID As Object, ByVal strPrdID As Object, ByVal strAcctID As Object) As String()
            Return FnRows(objCon.FnGetDataSet(strUnqID, "SELECT InsGrpID AS insGrpID, BusnDt, SUM(CASE WHEN EntryType = 'B' THEN Units ELSE 0 END) AS QuantityBought, " &
                "MAX(CASE WHEN EntryType = 'B' THEN UnitVal ELSE 0 END) AS NetRtPur, SUM(CASE WHEN EntryType = 'S' THEN Units ELSE 0 END) AS QuantitySold, " &
                "(" & HOLDING & ") AS RemainingQty, SUM(Amount) AS TotalValue FROM INV_tShareEntry WHERE Status <> 'R' AND AcctID = @AcctID GROUP BY InsGrpID, BusnDt ORDER BY BusnDt, InsGrpID",
                "@AcctID", Convert.ToString(strAcctID)))
        End Function

        ''' <summary>Replaces the key XML kept by the group's pending approval entry: "-1", or "0" when none is pending.</summary>
        Public Function FnUpdateUnauthTxn(ByVal strUnqID As String, ByVal strKeyXml As String) As String()
            Dim dicKey As Dictionary(Of String, String) = WELNONOFRW.FRW.TTUnAuthorized.TTUnAuthorized.FnTxnKey(strKeyXml)
            Return New WELNONOFRW.FRW.TTUnAuthorized.TTUnAuthorized().FnUpdateUnAuth(strUnqID, dicKey("MNU"), dicKey("KEY"), dicKey("BrID"), "", strKeyXml, dicKey("CrtdBy"), dicKey("CrtdDt"))
        End Function

    End Class
End Namespace
