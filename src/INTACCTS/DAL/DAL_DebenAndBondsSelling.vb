Namespace INTACCTS.DAL
    ''' <summary>
    ''' The account transaction ledger for the sale of debentures and bonds: the units an account holds (INV_tBondHolding),
    ''' a sale first kept as pending units and added to the units sold on approval.
    ''' </summary>
    Public Class DAL_DebenAndBondsSelling
        Inherits DAL_BoTransaction

        Protected Const REMAINING As String = "NoOfUnits - UnitsSold - PendUnits"
        ''' <summary>The account's holding; one row of zeros (through COALESCE) for an account without holding.</summary>
        Private Const HOLDING As String = " FROM (SELECT @AcctID AS AcctID) k LEFT JOIN INV_tBondHolding h ON h.AcctID = k.AcctID"

        ''' <summary>"-1" with the units still free to sell (remainshr) and the face value (FaceValue); zeros for an account without holding.</summary>
        Public Function Fn_Remain_Shr(ByVal strUnqID As String, ByVal strAcctID As String) As String()
            Return FnRows(objCon.FnGetDataSet(strUnqID, "SELECT COALESCE(" & REMAINING & ", 0) AS remainshr, COALESCE(FaceValue, 0) AS FaceValue" & HOLDING, "@AcctID", strAcctID))
        End Function

        ''' <summary>
        ''' Keeps a sale of units as pending. To the screen "-1" stops the entry: it is the refusal, with (1) the reply carrying
        ''' message V002 on the units sold, when more units are sold than are free or the account holds none. "1" when kept.
        ''' </summary>
        Public Function Fn_unitshr_update(ByVal strUnqID As String, ByVal strAcctID As String, ByVal intSoldUnits As Integer, ByVal intUnitVal As Integer) As String()
            Dim intRows As Integer = objCon.FnExecNonQuery(strUnqID, "UPDATE INV_tBondHolding SET PendUnits = PendUnits + @Sold, PendUnitVal = @UnitVal WHERE AcctID = @AcctID AND " & REMAINING & " >= @Sold",
                "@Sold", intSoldUnits, "@UnitVal", intUnitVal, "@AcctID", strAcctID)
            If intRows > 0 Then Return New String() {"1", "", ""}
            Dim objMsg As New WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage
            Dim strText As String = WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage.FnAssgnMsgParam("SoldUnt", objTDll.FNReadResource("V002", "", "MSG"))
            Return New String() {"-1", "<DETAIL><MESSAGES>" & objMsg.FuncAppendMessage("", "V002", "VALIDATION", strText) & "</MESSAGES></DETAIL>", ""}
        End Function

        ''' <summary>Adds the pending units to the units sold, at the pending unit value: "-1", or "0" when nothing is pending.</summary>
        Public Function Fn_Approve_Upd_share(ByVal strUnqID As String, ByVal strAcctID As String) As String()
            Dim intRows As Integer = objCon.FnExecNonQuery(strUnqID, "UPDATE INV_tBondHolding SET UnitsSold = UnitsSold + PendUnits, UnitVal = PendUnitVal, PendUnits = 0 WHERE AcctID = @AcctID AND PendUnits > 0", "@AcctID", strAcctID)
            Return New String() {If(intRows > 0, "-1", "0"), "", ""}
        End Function

        ''' <summary>"-1" with, in this order, the units free to sell, the face value, the units sold (pending ones included) and the unit value; zeros for an account without holding.</summary>
        Public Function FnShareView(ByVal strUnqID As String, ByVal strAcctID As String) As String()
            Return FnRows(objCon.FnGetDataSet(strUnqID, "SELECT COALESCE(" & REMAINING & ", 0) AS RemainUts, COALESCE(FaceValue, 0) AS FaceValue, COALESCE(UnitsSold + PendUnits, 0) AS SoldUnt, " &
                "COALESCE(CASE WHEN PendUnits > 0 THEN PendUnitVal ELSE UnitVal END, 0) AS UnitVal" & HOLDING, "@AcctID", strAcctID))
        End Function

        ''' <summary>"-1" with the holding's units (NoOfUnits), face value, units sold (Unitssold, pending ones included) and unit value (unitval); zeros for an account without holding.</summary>
        Public Function Fn_Approve_units(ByVal strUnqID As String, ByVal strAcctID As String) As String()
            Return FnRows(objCon.FnGetDataSet(strUnqID, "SELECT COALESCE(NoOfUnits, 0) AS NoOfUnits, COALESCE(FaceValue, 0) AS FaceValue, COALESCE(UnitsSold + PendUnits, 0) AS Unitssold, " &
                "COALESCE(CASE WHEN PendUnits > 0 THEN PendUnitVal ELSE UnitVal END, 0) AS unitval" & HOLDING, "@AcctID", strAcctID))
        End Function

        ''' <summary>"-1" with the account (first cell) of the operation's ledger group; "0" when there is no such group.</summary>
        Public Function Fngetacctid(ByVal strUnqID As String, ByVal strOprID As String, ByVal strInsGrpID As String) As String()
            Return FnRows(objCon.FnGetDataSet(strUnqID, "SELECT AcctID FROM INT_tInstLdgr WHERE OprID = @OprID AND InsGrpID = @InsGrpID ORDER BY BusnDt DESC, InsGrpSlNo LIMIT 1",
                "@OprID", strOprID, "@InsGrpID", CInt(Val(strInsGrpID))))
        End Function

    End Class
End Namespace
