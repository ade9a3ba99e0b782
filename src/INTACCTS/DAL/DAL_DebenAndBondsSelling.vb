Namespace INTACCTS.DAL
    ''' <summary>
    ''' The account transaction ledger for the sale of debentures and bonds: the units an account holds (INV_tBondHolding)
    ''' and the sale each pending ledger group keeps (INV_tBondSale), added to the units sold when the group is approved and
    ''' released when it is rejected or deleted.
    ''' </summary>
    Public Class DAL_DebenAndBondsSelling
        Inherits DAL_BoTransaction

        ''' <summary>The units of the pending sales of the holding h (SALES closed).</summary>
        Private Const SALES As String = "(SELECT COALESCE(SUM(l.Units), 0) FROM INV_tBondSale l WHERE l.AcctID = h.AcctID"
        Private Const PENDING As String = SALES & ")"
        Protected Const REMAINING As String = "h.NoOfUnits - h.UnitsSold - " & PENDING
        ''' <summary>The unit value of the latest pending sale of the holding h, else of its units sold.</summary>
        Private Const UNITVAL As String = "COALESCE((SELECT l.UnitVal FROM INV_tBondSale l WHERE l.AcctID = h.AcctID ORDER BY l.rowid DESC LIMIT 1), h.UnitVal, 0)"
        ''' <summary>The account's holding; one row of zeros (through COALESCE) for an account without holding.</summary>
        Private Const HOLDING As String = " FROM (SELECT @AcctID AS AcctID) k LEFT JOIN INV_tBondHolding h ON h.AcctID = k.AcctID"

        ''' <summary>"-1" with the units still free to sell (remainshr) and the face value (FaceValue); zeros for an account without holding.</summary>
        Public Function Fn_Remain_Shr(ByVal strUnqID As String, ByVal strAcctID As String) As String()
            Return FnRows(objCon.FnGetDataSet(strUnqID, "SELECT COALESCE(" & REMAINING & ", 0) AS remainshr, COALESCE(FaceValue, 0) AS FaceValue" & HOLDING, "@AcctID", strAcctID))
        End Function

        ''' <summary>
        ''' Checks a sale of units against the units free to sell, the group's own pending sale not counted, and, given the
        ''' group, keeps it as the group's pending sale. To the screen "-1" stops the entry: it is the refusal, with (1) the
        ''' message V002 on the units sold, when more units are sold than are free or the account holds none. "1" when it fits.
        ''' </summary>
        Public Function Fn_unitshr_update(ByVal strUnqID As String, ByVal strAcctID As String, ByVal intSoldUnits As Integer, ByVal intUnitVal As Integer,
                                          Optional ByVal strOprBrID As String = "", Optional ByVal intInsGrp As Integer = 0, Optional ByVal strBusnDt As String = "") As String()
            Dim arrParam() As Object = FnKey(strOprBrID, intInsGrp, strBusnDt).Concat({"@AcctID", strAcctID, "@Sold", intSoldUnits, "@UnitVal", intUnitVal}).ToArray()
            If CInt(objCon.FnExecScalar(strUnqID, "SELECT COUNT(*) FROM INV_tBondHolding h WHERE h.AcctID = @AcctID AND " & "h.NoOfUnits - h.UnitsSold - " & SALES & " AND NOT (" & GROUP_KEY & ")) >= @Sold", arrParam)) = 0 Then
                Dim strText As String = WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage.FnAssgnMsgParam("SoldUnt", objTDll.FNReadResource("V002", "", "MSG"))
                Return New String() {"-1", New WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage().FuncAppendMessage("", "V002", "VALIDATION", strText), ""}
            End If
            If intInsGrp > 0 Then
                objCon.FnExecNonQuery(strUnqID, "INSERT OR REPLACE INTO INV_tBondSale (OprBrID, BusnDt, InsGrpID, AcctID, Units, UnitVal) VALUES (@OprBrID, @BusnDt, @InsGrpID, @AcctID, @Sold, @UnitVal)", arrParam)
            End If
            Return New String() {"1", "", ""}
        End Function

        ''' <summary>Releases the pending sale of the group: "-1".</summary>
        Public Function Fn_unitshr_release(ByVal strUnqID As String, ByVal strOprBrID As String, ByVal intInsGrp As Integer, ByVal strBusnDt As String) As String()
            objCon.FnExecNonQuery(strUnqID, "DELETE FROM INV_tBondSale AS l WHERE " & GROUP_KEY, FnKey(strOprBrID, intInsGrp, strBusnDt))
            Return New String() {"-1", "", ""}
        End Function

        ''' <summary>"-1" when the account has units pending, "0" when none; they go to the units sold with the history of their approved group.</summary>
        Public Function Fn_Approve_Upd_share(ByVal strUnqID As String, ByVal strAcctID As String) As String()
            Return New String() {If(CInt(objCon.FnExecScalar(strUnqID, "SELECT COUNT(*) FROM INV_tBondSale WHERE AcctID = @AcctID", "@AcctID", strAcctID)) > 0, "-1", "0"), "", ""}
        End Function

        ''' <summary>The group's history, once its pending sale is added to the units sold (group approved) or released (group rejected).</summary>
        Protected Overrides Function FnToHistory(ByVal strUnqID As String, ByVal strOprBrID As String, ByVal intInsGrp As Integer, ByVal strBusnDt As String) As String()
            Dim strStatus As String = Convert.ToString(objCon.FnExecScalar(strUnqID, "SELECT Status FROM INT_tInstLdgr l WHERE " & GROUP_KEY & " LIMIT 1", FnKey(strOprBrID, intInsGrp, strBusnDt)))
            If strStatus = "A" Then
                objCon.FnExecNonQuery(strUnqID, "UPDATE INV_tBondHolding SET UnitsSold = UnitsSold + l.Units, UnitVal = l.UnitVal FROM INV_tBondSale l WHERE l.AcctID = INV_tBondHolding.AcctID AND " & GROUP_KEY,
                    FnKey(strOprBrID, intInsGrp, strBusnDt))
            End If
            If strStatus <> "U" Then Fn_unitshr_release(strUnqID, strOprBrID, intInsGrp, strBusnDt)
            Return MyBase.FnToHistory(strUnqID, strOprBrID, intInsGrp, strBusnDt)
        End Function

        ''' <summary>"-1" with, in this order, the units free to sell, the face value, the units sold (pending ones included) and the unit value; zeros for an account without holding.</summary>
        Public Function FnShareView(ByVal strUnqID As String, ByVal strAcctID As String) As String()
            Return FnRows(objCon.FnGetDataSet(strUnqID, "SELECT COALESCE(" & REMAINING & ", 0) AS RemainUts, COALESCE(FaceValue, 0) AS FaceValue, COALESCE(UnitsSold + " & PENDING & ", 0) AS SoldUnt, " &
                UNITVAL & " AS UnitVal" & HOLDING, "@AcctID", strAcctID))
        End Function

        ''' <summary>"-1" with the holding's units (NoOfUnits), face value, units sold (Unitssold, pending ones included) and unit value (unitval); zeros for an account without holding.</summary>
        Public Function Fn_Approve_units(ByVal strUnqID As String, ByVal strAcctID As String) As String()
            Return FnRows(objCon.FnGetDataSet(strUnqID, "SELECT COALESCE(NoOfUnits, 0) AS NoOfUnits, COALESCE(FaceValue, 0) AS FaceValue, COALESCE(UnitsSold + " & PENDING & ", 0) AS Unitssold, " &
                UNITVAL & " AS unitval" & HOLDING, "@AcctID", strAcctID))
        End Function

        ''' <summary>"-1" with the account (first cell) of the operation's ledger group; "0" when there is no such group.</summary>
        Public Function Fngetacctid(ByVal strUnqID As String, ByVal strOprID As String, ByVal strInsGrpID As String) As String()
            Return FnRows(objCon.FnGetDataSet(strUnqID, "SELECT AcctID FROM INT_tInstLdgr WHERE OprID = @OprID AND InsGrpID = @InsGrpID ORDER BY BusnDt DESC, InsGrpSlNo LIMIT 1",
                "@OprID", strOprID, "@InsGrpID", CInt(Val(strInsGrpID))))
        End Function

    End Class
End Namespace
