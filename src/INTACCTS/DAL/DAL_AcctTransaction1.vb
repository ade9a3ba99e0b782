Namespace INTACCTS.DAL
    ''' <summary>
    ''' The account transaction ledger for the share screens: a purchase (EntryType B) or sale (S) of shares or units kept in
    ''' INV_tShareEntry with the figures the screen holds in TBLCONTROL, pending until the group is approved (A) or rejected (R).
    ''' </summary>
    Public Class DAL_AcctTransaction1
        Inherits DAL_AcctTransaction_TDS

        ''' <summary>The purchase figures the screen shows in TBLCONTROL.</summary>
        Private Shared ReadOnly BuyCols() As String = {"Buyid", "BuyDate", "Quantity", "DividendAmount", "NAVPrice", "Brokerageamt", "NetRate", "STT", "TotalValue",
            "BrokerCode", "IncomeCode", "FundType", "LockInType", "InvestmentType", "VoucherDate", "VoucherNo", "BankAccount"}

        Private Const GROUP_KEY As String = " WHERE AcctID = @AcctID AND InsGrpID = @InsGrpID AND BusnDt = @BusnDt"
        Private Const ENTRY_KEY As String = GROUP_KEY & " AND EntryType = @Type"

        ''' <summary>The 5-value form (with the operation) of the account's purchases and sales.</summary>
        Public Overloads Function Fn_INT_sSelShareSale(ByVal strUnqID As String, ByVal strBrID As String, ByVal strPrdID As String, ByVal strOprID As String, ByVal strAcctID As String) As String()
            Return Fn_INT_sSelShareSale(strUnqID, strBrID, strPrdID, strAcctID)
        End Function

        ''' <summary>"-1" with the next purchase number of the account (Buyid).</summary>
        Public Function Func_Inv_sAutoBuyId(ByVal strAcctID As String, ByVal strUnqID As String) As String()
            Return FnRows(objCon.FnGetDataSet(strUnqID, "SELECT COALESCE(MAX(CAST(Buyid AS INTEGER)), 0) + 1 AS Buyid FROM INV_tShareEntry WHERE AcctID = @AcctID AND EntryType = 'B'", "@AcctID", strAcctID))
        End Function

        ''' <summary>Keeps the share figures of the screen (header account, TBLCONTROL figures) for the group as a purchase, which the selling entry makes a sale: "-1".</summary>
        Public Function Func_INV_sBuyingEntry1(ByVal strInsGrpID As String, ByVal strXml As String, ByVal strUserID As String, ByVal strUnqID As String) As String()
            Return FnAddEntry(strUnqID, "B", strInsGrpID, strXml, strUserID)
        End Function

        ''' <summary>Makes the group's entry the sale of the screen: "-1", or "0" with the message V002 when more are sold than the account holds.</summary>
        Public Function Func_INV_sSellingEntry1(ByVal strInsGrpID As String, ByVal strXml As String, ByVal strUserID As String, ByVal strUnqID As String) As String()
            Dim drScr As DataRow = FnEntryRow(strXml, strInsGrpID)
            FnDelEntry(strUnqID, "B", drScr("AcctID"), drScr("InsGrpID"), drScr("BusnDt"))
            If Val(drScr("Quantity")) > CDbl(objCon.FnExecScalar(strUnqID, HOLDING, "@AcctID", drScr("AcctID"))) Then
                Return New String() {"0", New WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage().FuncAppendMessage("", "V002", "VALIDATION",
                    WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage.FnAssgnMsgParam("Quantity", objTDll.FNReadResource("V002", "", "MSG"))), ""}
            End If
            Return FnAddEntry(strUnqID, "S", strInsGrpID, strXml, strUserID)
        End Function

        ''' <summary>Changes the share figures of the group's pending purchase or sale: "-1", or "0" when it has none.</summary>
        Public Function Func_INV_sBuyingEntry1MOD(ByVal strXml As String, ByVal strUserID As String, ByVal strUnqID As String) As String()
            Return FnModEntry(strUnqID, "", strXml)
        End Function

        Public Function Func_INV_sSellingEntry1MOD(ByVal strXml As String, ByVal strUserID As String, ByVal strUnqID As String) As String()
            Return FnModEntry(strUnqID, "S", strXml)
        End Function

        Public Function Func_INV_sBuyingEntry1DEL(ByVal strAcctID As String, ByVal strPrdID As String, ByVal strBrID As String, ByVal strInsGrpID As String, ByVal strOprID As String, ByVal strBusnDt As String, ByVal strUnqID As String) As String()
            Return FnDelEntry(strUnqID, "B", strAcctID, strInsGrpID, strBusnDt)
        End Function

        Public Function Func_INV_sSellingEntry1DEL(ByVal strAcctID As String, ByVal strPrdID As String, ByVal strBrID As String, ByVal strInsGrpID As String, ByVal strOprID As String, ByVal strBusnDt As String, ByVal strUnqID As String) As String()
            Return FnDelEntry(strUnqID, "S", strAcctID, strInsGrpID, strBusnDt)
        End Function

        ''' <summary>"-1" with the share figures of the group's purchase or sale (one row; empty when it has none).</summary>
        Public Function Func_INV_sBuyingEntry1SEL(ByVal strAcctID As Object, ByVal strPrdID As Object, ByVal strBrID As Object, ByVal intInsGrp As Integer, ByVal strOprID As Object,
                                                  ByVal strBusnDt As String, ByVal strUnqID As String, ByVal strOperation As String) As String()
            Return FnRows(objCon.FnGetDataSet(strUnqID, "SELECT " & String.Join(", ", BuyCols.Select(Function(c) "COALESCE(e." & c & ", '') AS " & c)) &
                " FROM (SELECT 1) k LEFT JOIN INV_tShareEntry e ON e.AcctID = @AcctID AND e.InsGrpID = @InsGrpID AND e.BusnDt = @BusnDt",
                "@AcctID", Convert.ToString(strAcctID), "@InsGrpID", intInsGrp, "@BusnDt", clsInstLdgrPosting.FnDt(strBusnDt)))
        End Function

        ''' <summary>The account's purchases and sales (as Fn_INT_sSelShareSale), for the sale screens.</summary>
        Public Function Func_INV_sSellingEntry1SEL(ByVal strAcctID As String, ByVal strPrdID As String, ByVal strBrID As String, ByVal strInsGrpID As String, ByVal strOprID As String,
                                                   ByVal strBusnDt As String, ByVal strOperation As String, ByVal strUnqID As String) As String()
            Return Fn_INT_sSelShareSale(strUnqID, strBrID, strPrdID, strAcctID)
        End Function

        ''' <summary>Approves the group's pending purchases and sales: "-1", or "0" when it has none.</summary>
        Public Function Func_INV_sShareEntry1ARL(ByVal strAcctID As String, ByVal strPrdID As String, ByVal strBrID As String, ByVal intInsGrp As Integer, ByVal strOprID As String, ByVal strBusnDt As String, ByVal strUnqID As String) As String()
            Return FnSetStatus(strUnqID, "A", strAcctID, CStr(intInsGrp), strBusnDt)
        End Function

        ''' <summary>Rejects the group's pending purchases and sales: "-1", or "0" when it has none.</summary>
        Public Function Func_INV_sShareEntry1REJ(ByVal strAcctID As String, ByVal strPrdID As String, ByVal strBrID As String, ByVal strInsGrpID As String, ByVal strOprID As String, ByVal strBusnDt As String, ByVal strUnqID As String) As String()
            Return FnSetStatus(strUnqID, "R", strAcctID, strInsGrpID, strBusnDt)
        End Function

        ''' <summary>TBLCONTROL's figures with the header's account, product, branch, operation and business date, for the group.</summary>
        Private Function FnEntryRow(ByVal strXml As String, ByVal strInsGrpID As String) As DataRow
            Dim dsScr As DataSet = objTDll.FnXMLToDS(strXml)
            Dim dt As DataTable = dsScr.Tables("TBLCONTROL").Copy()
            Dim drHdr As DataRow = dsScr.Tables("INT_tInstLdgrHdr").Rows(0)
            For Each strCol As String In {"AcctID", "PrdID", "BrID", "OprID", "BusnDt", "InsGrpID", "Units", "UnitVal", "Amount"}
                If Not dt.Columns.Contains(strCol) Then dt.Columns.Add(strCol)
            Next
            Dim dr As DataRow = dt.Rows(0)
            For Each strCol As String In {"AcctID", "PrdID", "BrID", "OprID"}
                dr(strCol) = drHdr(strCol)
            Next
            dr("BusnDt") = clsInstLdgrPosting.FnDt(Convert.ToString(drHdr("BusnDt")))
            dr("InsGrpID") = If(strInsGrpID = "", drHdr("InsGrpID"), strInsGrpID)
            dr("Units") = Val(FnCol(dr, "Quantity")) : dr("UnitVal") = Val(FnCol(dr, "NetRate")) : dr("Amount") = Val(FnCol(dr, "TotalValue"))
            Return dr
        End Function

        Private Shared Function FnCol(ByVal dr As DataRow, ByVal strCol As String) As String
            Return If(dr.Table.Columns.Contains(strCol), Convert.ToString(dr(strCol)), "")
        End Function

        Private Function FnAddEntry(ByVal strUnqID As String, ByVal strType As String, ByVal strInsGrpID As String, ByVal strXml As String, ByVal strUserID As String) As String()
            Dim dr As DataRow = FnEntryRow(strXml, strInsGrpID)
            For Each strCol As String In {"EntryType", "CrtdBy", "Status"}
                If Not dr.Table.Columns.Contains(strCol) Then dr.Table.Columns.Add(strCol)
            Next
            dr("EntryType") = strType : dr("CrtdBy") = strUserID : dr("Status") = "U"
            objCon.FnInsertTable(strUnqID, "INV_tShareEntry", dr.Table)
            Return New String() {"-1", "", ""}
        End Function

        Private Function FnModEntry(ByVal strUnqID As String, ByVal strType As String, ByVal strXml As String) As String()
            Dim dr As DataRow = FnEntryRow(strXml, "")
            Dim lstSet As List(Of String) = BuyCols.Concat({"Units", "UnitVal", "Amount"}).Where(Function(c) dr.Table.Columns.Contains(c)).ToList()
            Dim lstParam As New List(Of Object) From {"@AcctID", dr("AcctID"), "@InsGrpID", CInt(Val(dr("InsGrpID"))), "@BusnDt", dr("BusnDt"), "@Type", strType}
            For Each strCol As String In lstSet
                lstParam.Add("@" & strCol) : lstParam.Add(dr(strCol))
            Next
            Dim intRows As Integer = objCon.FnExecNonQuery(strUnqID, "UPDATE INV_tShareEntry SET " & String.Join(", ", lstSet.Select(Function(c) c & " = @" & c)) & If(strType = "", GROUP_KEY, ENTRY_KEY) & " AND Status = 'U'", lstParam.ToArray())
            Return New String() {If(intRows > 0, "-1", "0"), "", ""}
        End Function

        Private Function FnDelEntry(ByVal strUnqID As String, ByVal strType As String, ByVal strAcctID As String, ByVal strInsGrpID As String, ByVal strBusnDt As String) As String()
            objCon.FnExecNonQuery(strUnqID, "DELETE FROM INV_tShareEntry" & ENTRY_KEY & " AND Status = 'U'",
                "@AcctID", strAcctID, "@InsGrpID", CInt(Val(strInsGrpID)), "@BusnDt", clsInstLdgrPosting.FnDt(strBusnDt), "@Type", strType)
            Return New String() {"-1", "", ""}
        End Function

        Private Function FnSetStatus(ByVal strUnqID As String, ByVal strStatus As String, ByVal strAcctID As String, ByVal strInsGrpID As String, ByVal strBusnDt As String) As String()
            Dim intRows As Integer = objCon.FnExecNonQuery(strUnqID, "UPDATE INV_tShareEntry SET Status = @Status WHERE AcctID = @AcctID AND InsGrpID = @InsGrpID AND BusnDt = @BusnDt AND Status = 'U'",
                "@Status", strStatus, "@AcctID", strAcctID, "@InsGrpID", CInt(Val(strInsGrpID)), "@BusnDt", clsInstLdgrPosting.FnDt(strBusnDt))
            Return New String() {If(intRows > 0, "-1", "0"), "", ""}
        End Function

    End Class
End Namespace
