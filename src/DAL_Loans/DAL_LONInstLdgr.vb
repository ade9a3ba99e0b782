Namespace DAL_Loans
    ''' <summary>
    ''' The loan ledger screens' groups in the instruction ledger (ledger type LON, read and kept as the account
    ''' transaction groups are), with the loan accounts they post to (LON_tInstEnt): demand start, loan amount,
    ''' first disbursement, repayment terms. The business XML is the grid of a group (TBLCONTROL.BOXML): one row
    ''' per posting with BrID, PrdID, AcctID, TxnAmount, Purpose and the loan fields the screen carries.
    ''' Results: (0) "-1" found or done, "0" not; (1) the rows as XML or a message id.
    ''' </summary>
    Public Class DAL_LONInstLdgr
        Inherits INTACCTS.DAL.DAL_AcctTransaction

        Private Const LOAN_KEY As String = " WHERE BrID = @BrID AND PrdID = @PrdID AND AcctID = @AcctID"

        ''' <summary>"-1" with the operation's type (OprtnType: Disbursement, Collection, Closure, ...) and product (PrdID); "0" for an unknown operation.</summary>
        Public Function FnSelOprtnType(ByVal strUnqID As String, ByVal strOprID As String) As String()
            Return FnRows(objCon.FnGetDataSet(strUnqID, "SELECT COALESCE(OprtnType, '') AS OprtnType, COALESCE(PrdID, '') AS PrdID FROM SAM_tOprtn WHERE OprID = @OprID", "@OprID", strOprID))
        End Function

        ''' <summary>"-1" with the operation's amount heads (GLHeadName) in order; the table may be empty.</summary>
        Public Function Func_sSelOprsOptions(ByVal strUnqID As String, ByVal strOprID As String) As String()
            Return Func_SAM_sSelOprsOptions(strUnqID, strOprID, "", "", "F")
        End Function

        Public Function Func_LON_sFetchRecdStat(ByVal strUnqID As String, ByVal strOprBrID As String, ByVal intInsGrp As Integer, ByVal strBusnDt As String, ByVal strIDHFetch As String) As String()
            Return FnFetchRecdStat(strUnqID, strOprBrID, intInsGrp, strBusnDt, strIDHFetch)
        End Function

        ''' <summary>
        ''' The group's rows as the account transaction ledger gives them (strSQLType "V" view of any status, "Y" history,
        ''' else the pending group), each with the loan fields of its account (ExpiryDt, DmdStarted, DmdStrtMnth, DmdStrtYr,
        ''' LnAmt, IsRepayDt, ChargeID; the demand start the group keeps for its approval, when it does), its BRS id (BRDID),
        ''' the operation's option type (OptnTypeID, as clsDALAppropriation.FnOptnTypeID gives it) and the total of its
        ''' serial number (RepayAmt); the amounts (TxnAmt, RepayAmt) as numbers.
        ''' </summary>
        Public Function Fn_LON_sInstLdgr_SEL(ByVal strUnqID As String, ByVal strOprBrID As String, ByVal strMnuID As String, ByVal strOprID As String, ByVal strBusnDt As String,
                                             ByVal intInsGrp As Integer, ByVal strSQLType As String, ByVal strJVNo As String, ByVal strIDHFetch As String) As String()
            Dim arrRet() As String = FnInstLdgrSel(strUnqID, strOprBrID, strBusnDt, intInsGrp, strSQLType, strIDHFetch)
            If arrRet(0) <> "-1" Then Return arrRet
            Dim ds As DataSet = objTDll.FnXMLToDS(arrRet(1))
            Dim dt As DataTable = ds.Tables(0)
            Dim arrLoan() As String = {"ExpiryDt", "DmdStarted", "DmdStrtMnth", "DmdStrtYr", "LnAmt", "IsRepayDt", "ChargeID"}
            For Each strCol As String In arrLoan.Concat({"BRDID", "OptnTypeID"})
                dt.Columns.Add(strCol)
            Next
            dt.Columns("TxnAmt").ColumnName = "TxnAmtText"
            dt.Columns.Add("TxnAmt", GetType(Double))
            dt.Columns.Add("RepayAmt", GetType(Double))
            For Each dr As DataRow In dt.Rows
                dr("TxnAmt") = Val(dr("TxnAmtText"))
            Next
            dt.Columns.Remove("TxnAmtText")
            For Each dr As DataRow In dt.Rows
                Dim drLoan As DataRow = FnLoan(strUnqID, dr("BrID"), dr("PrdID"), dr("AcctID"), strOprBrID, strBusnDt, intInsGrp)
                For Each strCol As String In arrLoan
                    dr(strCol) = If(drLoan Is Nothing, "", drLoan(strCol))
                Next
                dr("BRDID") = dr("BRSID")
                dr("OptnTypeID") = New DALAppropriation.clsDALAppropriation().FnOptnTypeID(strUnqID, dr("OprID"))
                dr("RepayAmt") = dt.Rows.Cast(Of DataRow)().Where(Function(r) r("InsGrpSlNo") = dr("InsGrpSlNo")).Sum(Function(r) CDbl(r("TxnAmt")))
            Next
            Return New String() {"-1", FnXml(ds), ""}
        End Function

        Public Function Func_LON_sSelHdrCntForInsGrpID(ByVal strUnqID As String, ByVal intInsGrp As Integer, ByVal strBusnDt As String, ByVal strOprBrID As String) As String()
            Return FnHdrCount(strUnqID, strOprBrID, intInsGrp, strBusnDt)
        End Function

        Public Function Func_LON_sSelUNAuthorisedRec(ByVal strUnqID As String, ByVal strPKID As String) As String()
            Return FnUnAuthorisedRec(strUnqID, strPKID)
        End Function

        Public Function Fn_LON_sINSInstLdgr_H(ByVal strOprBrID As String, ByVal intInsGrp As Integer, ByVal strBusnDt As String, ByVal strUnqID As String) As String()
            Return FnToHistory(strUnqID, strOprBrID, intInsGrp, strBusnDt)
        End Function

        Public Function Fn_LON_sInstLdgr_RJT(ByVal strUnqID As String, ByVal strOprBrID As String, ByVal intInsGrp As Integer, ByVal strBusnDt As String, ByVal AllowOverride As Boolean) As String()
            Return Func_INT_sInstLdgr_RJT(strUnqID, strOprBrID, intInsGrp, strBusnDt, AllowOverride)
        End Function

        ''' <summary>
        ''' Deletes the pending group with its history copy (the challan printed for it) and its entry in the approval queue:
        ''' "-1", or "0" with V017 when no such group is pending.
        ''' </summary>
        Public Function Fn_SAM_sIDHInstLdgr_ChalPrinDEL(ByVal strUnqID As String, ByVal strOprBrID As String, ByVal intInsGrp As Integer, ByVal strBusnDt As String) As String()
            Const WHERE_KEY As String = " WHERE OprBrID = @OprBrID AND BusnDt = @BusnDt AND InsGrpID = @InsGrpID"
            Call New clsInstLdgrPosting().FnUnqueue(strUnqID, strOprBrID, strBusnDt, intInsGrp)
            Dim intRows As Integer = objCon.FnExecNonQuery(strUnqID, "DELETE FROM INT_tInstLdgr" & WHERE_KEY & " AND Status = 'U'", FnKey(strOprBrID, intInsGrp, strBusnDt))
            If intRows = 0 Then Return New String() {"0", "V017", ""}
            For Each strTable As String In {"INT_tInstLdgrDtl", "INT_tInstLdgr_H", "INT_tInstLdgrDtl_H"}
                objCon.FnExecNonQuery(strUnqID, "DELETE FROM " & strTable & WHERE_KEY, FnKey(strOprBrID, intInsGrp, strBusnDt))
            Next
            Return New String() {"-1", "", ""}
        End Function

        ''' <summary>
        ''' Keeps the group's new key XML on its entry pending in the approval queue: "-1" when updated or when its
        ''' menu needs no approval (nothing waits), "0" when the menu needs approval and nothing of the group is pending.
        ''' </summary>
        Public Function FnUpdateUnauthTxn(ByVal strUnqID As String, ByVal strKeyXml As String) As String()
            Dim objQueue As New WELNONOFRW.FRW.TTUnAuthorized.TTUnAuthorized
            Dim dicKey As Dictionary(Of String, String) = WELNONOFRW.FRW.TTUnAuthorized.TTUnAuthorized.FnTxnKey(strKeyXml)
            If objQueue.FnUpdateUnAuth(strUnqID, dicKey("MNU"), dicKey("KEY"), dicKey("BrID"), "", strKeyXml, dicKey("CrtdBy"), dicKey("CrtdDt"))(0) = "-1" Then Return New String() {"-1", "", ""}
            Return New String() {If(objQueue.FnChkApprv(strUnqID, dicKey("MNU"))(0) = "-1", "0", "-1"), "", ""}
        End Function

        ''' <summary>The challan rows: each row of the item XML with the operation's name (OprtnName); "0" when there are none.</summary>
        Public Function Fn_LON_sGrtRecForChalln(ByVal strUnqID As String, ByVal strOprID As String, ByVal strItemXml As String) As String()
            Dim dt As DataTable = FnGrid(strItemXml)
            If dt Is Nothing OrElse dt.Rows.Count = 0 Then Return New String() {"0", "", ""}
            dt.Columns.Add("OprtnName")
            Dim strName As String = Convert.ToString(objCon.FnExecScalar(strUnqID, "SELECT OprtnName FROM SAM_tOprtn WHERE OprID = @OprID", "@OprID", strOprID))
            For Each dr As DataRow In dt.Rows
                dr("OprtnName") = strName
            Next
            Return New String() {"-1", dt.DataSet.GetXml(), ""}
        End Function

        ''' <summary>The disbursement voucher rows: each row of the item XML with the group (InsGrpID), the amount disbursed (DisbAmt) and its operation (DisbOprID); "0" when there are none.</summary>
        Public Function Fn_LON_sGetDisbVouchr(ByVal strUnqID As String, ByVal strItemXml As String, ByVal intInsGrp As Integer, ByVal strTxnAmt As String, ByVal strAOprID As String) As String()
            Dim dt As DataTable = FnGrid(strItemXml)
            If dt Is Nothing OrElse dt.Rows.Count = 0 Then Return New String() {"0", "", ""}
            For Each strCol As String In {"InsGrpID", "DisbAmt", "DisbOprID"}
                If Not dt.Columns.Contains(strCol) Then dt.Columns.Add(strCol)
            Next
            For Each dr As DataRow In dt.Rows
                dr("InsGrpID") = intInsGrp : dr("DisbAmt") = Val(strTxnAmt) : dr("DisbOprID") = strAOprID
            Next
            Return New String() {"-1", dt.DataSet.GetXml(), ""}
        End Function

        ''' <summary>The menu of the product's parent screen: "-1" with the menu id itself in (1), "0" when the product has none.</summary>
        Public Function Fn_SAM_sGetParentMnuID(ByVal strUnqID As String, ByVal strPrdID As String) As String()
            Dim objMnu As Object = objCon.FnExecScalar(strUnqID, "SELECT ParentMnuID FROM LON_tPrdMnu WHERE PrdID = @PrdID", "@PrdID", strPrdID)
            If objMnu Is Nothing OrElse IsDBNull(objMnu) Then Return New String() {"0", "", ""}
            Return New String() {"-1", CStr(objMnu), ""}
        End Function

        ''' <summary>
        ''' The operation disbursing the product's accounts (OprtnID, OprtnName) with the account's group pending for
        ''' it on that date (InsGrpID, 0 when none); "0" when the product has no such operation.
        ''' </summary>
        Public Function Fn_LON_sSelOprtnIDFrmPrnt(ByVal strUnqID As String, ByVal strBrID As String, ByVal strPrdID As String, ByVal strAcctID As String, ByVal strBusnDt As String) As String()
            Return FnRows(objCon.FnGetDataSet(strUnqID, "SELECT o.OprID AS OprtnID, COALESCE(o.OprtnName, '') AS OprtnName, COALESCE((SELECT MAX(l.InsGrpID) FROM INT_tInstLdgr l " &
                "WHERE l.OprID = o.OprID AND l.OprBrID = @BrID AND l.PrdID = @PrdID AND l.AcctID = @AcctID AND l.BusnDt = @BusnDt AND l.Status = 'U'), 0) AS InsGrpID " &
                "FROM LON_tPrdMnu p JOIN SAM_tOprtn o ON o.OprID = p.DisbOprID WHERE p.PrdID = @PrdID",
                "@BrID", strBrID, "@PrdID", strPrdID, "@AcctID", strAcctID, "@BusnDt", clsInstLdgrPosting.FnDt(strBusnDt)))
        End Function

        ''' <summary>"-1" with the loan's demand frequency (DmdFrq: "N" when it raises no demand), amount (LnAmt) and expiry (ExpiryDt); "0" when it is no loan account.</summary>
        Public Function Fn_LON_sChkIntrst(ByVal strUnqID As String, ByVal strBrID As Object, ByVal strPrdID As Object, ByVal strAcctID As Object, ByVal strBusnDt As String) As String()
            Return FnLoanCols(strUnqID, "DmdFrq, LnAmt, COALESCE(ExpiryDt, '') AS ExpiryDt", strBrID, strPrdID, strAcctID)
        End Function

        Public Function Fn_LON_sSelExpDt(ByVal strUnqID As String, ByVal strBrID As Object, ByVal strPrdID As Object, ByVal strAcctID As Object) As String()
            Return FnLoanCols(strUnqID, "COALESCE(ExpiryDt, '') AS ExpiryDt", strBrID, strPrdID, strAcctID)
        End Function

        Public Function FnGetCusID(ByVal strUnqID As String, ByVal strBrID As String, ByVal strPrdID As String, ByVal strAcctID As String) As String()
            Return FnLoanCols(strUnqID, "COALESCE(CusID, '') AS CusID", strBrID, strPrdID, strAcctID)
        End Function

        ''' <summary>"0" with the account's special instruction as the message to show (SPLINSTR), "-1" when it has none.</summary>
        Public Function FnGetSplInfo(ByVal strUnqID As String, ByVal strBrID As String, ByVal strPrdID As String, ByVal strAcctID As String) As String()
            Dim strInstr As String = Convert.ToString(objCon.FnExecScalar(strUnqID, "SELECT SplInstr FROM LON_tInstEnt" & LOAN_KEY, FnLoanKey(strBrID, strPrdID, strAcctID)))
            If strInstr = "" Then Return New String() {"-1", "", ""}
            Return New String() {"0", New WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage().FuncAppendMessage("", "SPLINSTR", "VALIDATION", strInstr), ""}
        End Function

        ''' <summary>
        ''' Keeps the demand start given for each account of the group until the group is approved or deleted: "-1". The
        ''' group is the one of that branch and id posted last (its business date is that of its ledger rows written last).
        ''' </summary>
        Public Function Fn_LON_sDmdDet_INS(ByVal strUnqID As String, ByVal strMnuID As String, ByVal strInsGrp As String, ByVal strOprBrID As String, ByVal strBsnsXml As String) As String()
            For Each dr As DataRow In FnDemandRows(strBsnsXml)
                objCon.FnExecNonQuery(strUnqID, "INSERT OR REPLACE INTO LON_tDmdDetl (OprBrID, BusnDt, InsGrpID, BrID, PrdID, AcctID, DmdStarted, DmdStrtMnth, DmdStrtYr, ExpiryDt, MnuID) " &
                    "SELECT @OprBrID, BusnDt, @InsGrpID, @BrID, @PrdID, @AcctID, @DmdStarted, @DmdStrtMnth, @DmdStrtYr, @ExpiryDt, @MnuID FROM INT_tInstLdgr WHERE OprBrID = @OprBrID AND InsGrpID = @InsGrpID ORDER BY rowid DESC LIMIT 1",
                    FnDemandParams(dr, "@OprBrID", strOprBrID, "@InsGrpID", CInt(Val(strInsGrp)), "@MnuID", strMnuID))
            Next
            Return New String() {"-1", "", ""}
        End Function

        ''' <summary>Puts the demand start of each account of the group on its loan: "-1" (what the group kept goes when its ledger rows are approved).</summary>
        Public Function Fn_LON_sDmdDetl_App(ByVal strUnqID As String, ByVal strMnuID As String, ByVal strInsGrp As String, ByVal strOprBrID As String, ByVal strBsnsXml As String) As String()
            For Each dr As DataRow In FnDemandRows(strBsnsXml)
                objCon.FnExecNonQuery(strUnqID, "UPDATE LON_tInstEnt SET DmdStarted = @DmdStarted, DmdStrtMnth = @DmdStrtMnth, DmdStrtYr = @DmdStrtYr, ExpiryDt = COALESCE(NULLIF(@ExpiryDt, ''), ExpiryDt)" & LOAN_KEY,
                    FnDemandParams(dr))
            Next
            Return New String() {"-1", "", ""}
        End Function

        ''' <summary>Adds each amount disbursed (TxnAmount of the rows not framed automatically) to its loan's amount: "-1".</summary>
        Public Function Fn_LON_sLnAmtUPD_App(ByVal strUnqID As String, ByVal strMnuID As String, ByVal strBsnsXml As String) As String()
            Dim dt As DataTable = FnGrid(strBsnsXml)
            If dt IsNot Nothing Then
                For Each dr As DataRow In dt.Rows
                    If FnCol(dr, "Purpose") <> "Auto" AndAlso IsNumeric(FnCol(dr, "TxnAmount")) Then
                        objCon.FnExecNonQuery(strUnqID, "UPDATE LON_tInstEnt SET LnAmt = LnAmt + @Amt" & LOAN_KEY, FnLoanKey(dr("BrID"), dr("PrdID"), dr("AcctID"), "@Amt", CDbl(dr("TxnAmount"))))
                    End If
                Next
            End If
            Return New String() {"-1", "", ""}
        End Function

        ''' <summary>"-1" with the accounts of the business XML (BrID, PrdID, AcctID), each once in the order they come; "0" when there are none.</summary>
        Public Function Fn_SAM_sGetDistAcct(ByVal strUnqID As String, ByVal strBsnsXml As String) As String()
            Return FnAcctRows(strUnqID, strBsnsXml, "")
        End Function

        ''' <summary>
        ''' For each account of the business XML (as Fn_SAM_sGetDistAcct): its loan amount (LnAmt), tenure (TenureDays,
        ''' TenureMonths, TenureYears), the date its instalments start from (EffectDt; the posting's value date when the
        ''' loan has none) and whether this is its first disbursement (IsFirstDisb).
        ''' </summary>
        Public Function Fn_LON_sGetSchldDet(ByVal strUnqID As String, ByVal strBsnsXml As String) As String()
            Return FnAcctRows(strUnqID, strBsnsXml, "COALESCE(l.LnAmt, 0) AS LnAmt, COALESCE(l.TenureDays, 0) AS TenureDays, COALESCE(l.TenureMonths, 0) AS TenureMonths, COALESCE(l.TenureYears, 0) AS TenureYears, " &
                "COALESCE(NULLIF(l.EffectDt, ''), @ValueDt) AS EffectDt, CASE WHEN COALESCE(l.FirstDisbDt, '') = '' THEN 'Y' ELSE 'N' END AS IsFirstDisb")
        End Function

        ''' <summary>
        ''' For each account of the business XML (as Fn_SAM_sGetDistAcct): how it repays (RepayMethod, IntRepayFreq), the
        ''' amount (Amount, the loan amount), tenure and rate (ROI: the rate fixed for the account, else the loan's).
        ''' </summary>
        Public Function Fn_LON_sGetRepayDet(ByVal strUnqID As String, ByVal strBsnsXml As String) As String()
            Return FnAcctRows(strUnqID, strBsnsXml, "COALESCE(l.RepayMethod, '') AS RepayMethod, COALESCE(l.LnAmt, 0) AS Amount, COALESCE(l.TenureYears, 0) AS TenureYears, COALESCE(l.TenureMonths, 0) AS TenureMonths, " &
                "COALESCE(l.TenureDays, 0) AS TenureDays, COALESCE((SELECT p.NetRoI FROM INT_tAcctIntParam p WHERE p.BrID = l.BrID AND p.PrdID = l.PrdID AND p.AcctID = l.AcctID ORDER BY p.EffDt DESC LIMIT 1), l.ROI, 0) AS ROI, " &
                "COALESCE(l.IntRepayFreq, 'M') AS IntRepayFreq")
        End Function

        ''' <summary>
        ''' Marks the first disbursement of each account of the business XML that had none (FirstDisbDt = the business date)
        ''' and fixes for it the product's rate set of strIRXml (IRHDR: Irid, Irsrc; IRDET: slabs FrmAmt, ToAmt, NetRoI):
        ''' the rate of the slab covering the loan amount, kept in INT_tAcctIntParam and as the loan's ROI. "-1".
        ''' </summary>
        Public Function Fn_LON_sFirstDisbDt_UPD(ByVal strUnqID As String, ByVal strBsnsXml As String, ByVal strIRXml As String, ByVal strUserID As String, ByVal strBusnDt As String) As String()
            Dim dsIR As DataSet = objTDll.FnXMLToDS(strIRXml)
            Dim strDt As String = clsInstLdgrPosting.FnDt(strBusnDt)
            Dim arrAccts() As String = Fn_LON_sGetSchldDet(strUnqID, strBsnsXml)
            If arrAccts(0) <> "-1" Then Return New String() {"-1", "", ""}
            For Each dr As DataRow In objTDll.FnXMLToDS(arrAccts(1)).Tables(0).Rows
                If dr("IsFirstDisb") <> "Y" Then Continue For
                objCon.FnExecNonQuery(strUnqID, "UPDATE LON_tInstEnt SET FirstDisbDt = @Dt" & LOAN_KEY, FnLoanKey(dr("BrID"), dr("PrdID"), dr("AcctID"), "@Dt", strDt))
                If Not dsIR.Tables.Contains("IRHDR") Then Continue For
                Dim drSlab As DataRow = dsIR.Tables("IRDET").Rows.Cast(Of DataRow)().FirstOrDefault(Function(s) Val(s("FrmAmt")) <= Val(dr("LnAmt")) AndAlso Val(dr("LnAmt")) <= Val(s("ToAmt")))
                If drSlab Is Nothing Then Continue For
                Dim drHdr As DataRow = dsIR.Tables("IRHDR").Rows(0)
                objCon.FnExecNonQuery(strUnqID, "INSERT OR REPLACE INTO INT_tAcctIntParam (BrID, PrdID, AcctID, EffDt, Irid, Irsrc, NetRoI) VALUES (@BrID, @PrdID, @AcctID, @Dt, @Irid, @Irsrc, @NetRoI)",
                    FnLoanKey(dr("BrID"), dr("PrdID"), dr("AcctID"), "@Dt", strDt, "@Irid", drHdr("Irid"), "@Irsrc", FnCol(drHdr, "Irsrc"), "@NetRoI", drSlab("NetRoI")))
                objCon.FnExecNonQuery(strUnqID, "UPDATE LON_tInstEnt SET ROI = @ROI" & LOAN_KEY, FnLoanKey(dr("BrID"), dr("PrdID"), dr("AcctID"), "@ROI", Val(drSlab("NetRoI"))))
            Next
            Return New String() {"-1", "", ""}
        End Function

        ''' <summary>The accounts of the business XML in order, each once, with the loan columns strCols (aliased l) beside them.</summary>
        Private Function FnAcctRows(ByVal strUnqID As String, ByVal strBsnsXml As String, ByVal strCols As String) As String()
            Dim dt As DataTable = FnGrid(strBsnsXml)
            If dt Is Nothing Then Return New String() {"0", "", ""}
            Dim dsOut As New DataSet
            Dim lstSeen As New HashSet(Of String)
            For Each dr As DataRow In dt.Rows
                If FnCol(dr, "AcctID") = "" OrElse Not lstSeen.Add(FnCol(dr, "BrID") & "|" & FnCol(dr, "PrdID") & "|" & FnCol(dr, "AcctID")) Then Continue For
                Dim ds As DataSet = objCon.FnGetDataSet(strUnqID, "SELECT @BrID AS BrID, @PrdID AS PrdID, @AcctID AS AcctID" & If(strCols = "", "", ", " & strCols) &
                    " FROM (SELECT 1) LEFT JOIN LON_tInstEnt l ON l.BrID = @BrID AND l.PrdID = @PrdID AND l.AcctID = @AcctID",
                    FnLoanKey(dr("BrID"), dr("PrdID"), dr("AcctID"), "@ValueDt", clsInstLdgrPosting.FnDt(FnCol(dr, "ValueDt"))))
                dsOut.Merge(ds)
            Next
            If dsOut.Tables.Count = 0 Then Return New String() {"0", "", ""}
            Return New String() {"-1", FnXml(dsOut), ""}
        End Function

        ''' <summary>The rows of a business or item XML (its first table), Nothing when it has none.</summary>
        Private Function FnGrid(ByVal strXml As String) As DataTable
            Dim ds As DataSet = objTDll.FnXMLToDS(strXml)
            Return If(ds.Tables.Count = 0, Nothing, ds.Tables(0))
        End Function

        ''' <summary>The rows of the business XML carrying a demand start (DmdStarted), one per account.</summary>
        Private Function FnDemandRows(ByVal strBsnsXml As String) As IEnumerable(Of DataRow)
            Dim dt As DataTable = FnGrid(strBsnsXml)
            If dt Is Nothing OrElse Not dt.Columns.Contains("DmdStarted") Then Return New DataRow() {}
            Return dt.Rows.Cast(Of DataRow)().Where(Function(r) FnCol(r, "DmdStarted") <> "").GroupBy(Function(r) FnCol(r, "BrID") & "|" & FnCol(r, "PrdID") & "|" & FnCol(r, "AcctID")).Select(Function(g) g.First())
        End Function

        Private Shared Function FnDemandParams(ByVal dr As DataRow, ByVal ParamArray arrMore() As Object) As Object()
            Return FnLoanKey(dr("BrID"), dr("PrdID"), dr("AcctID"), "@DmdStarted", FnCol(dr, "DmdStarted"), "@DmdStrtMnth", FnCol(dr, "DmdStrtMnth"), "@DmdStrtYr", FnCol(dr, "DmdStrtYr"),
                "@ExpiryDt", FnCol(dr, "ExpiryDt")).Concat(arrMore).ToArray()
        End Function

        Private Function FnLoanCols(ByVal strUnqID As String, ByVal strCols As String, ByVal strBrID As Object, ByVal strPrdID As Object, ByVal strAcctID As Object) As String()
            Return FnRows(objCon.FnGetDataSet(strUnqID, "SELECT " & strCols & " FROM LON_tInstEnt" & LOAN_KEY, FnLoanKey(strBrID, strPrdID, strAcctID)))
        End Function

        ''' <summary>
        ''' The loan row of the account, Nothing when it is no loan account; its demand start (DmdStarted, DmdStrtMnth,
        ''' DmdStrtYr, ExpiryDt when given) as the group of that branch, business date and id keeps it for its approval, when it does.
        ''' </summary>
        Private Function FnLoan(ByVal strUnqID As String, ByVal strBrID As Object, ByVal strPrdID As Object, ByVal strAcctID As Object, ByVal strOprBrID As String, ByVal strBusnDt As String, ByVal intInsGrp As Integer) As DataRow
            Dim dt As DataTable = objCon.FnGetDataSet(strUnqID, "SELECT COALESCE(NULLIF(d.ExpiryDt, ''), l.ExpiryDt, '') AS ExpiryDt, COALESCE(d.DmdStarted, l.DmdStarted) AS DmdStarted, " &
                "COALESCE(d.DmdStrtMnth, l.DmdStrtMnth, '') AS DmdStrtMnth, COALESCE(d.DmdStrtYr, l.DmdStrtYr, '') AS DmdStrtYr, l.LnAmt, l.IsRepayDt, COALESCE(l.ChargeID, '') AS ChargeID FROM LON_tInstEnt l " &
                "LEFT JOIN LON_tDmdDetl d ON d.OprBrID = @OprBrID AND d.BusnDt = @BusnDt AND d.InsGrpID = @InsGrpID AND d.BrID = l.BrID AND d.PrdID = l.PrdID AND d.AcctID = l.AcctID " &
                "WHERE l.BrID = @BrID AND l.PrdID = @PrdID AND l.AcctID = @AcctID", FnLoanKey(strBrID, strPrdID, strAcctID, "@OprBrID", strOprBrID, "@BusnDt", clsInstLdgrPosting.FnDt(strBusnDt), "@InsGrpID", intInsGrp)).Tables(0)
            Return If(dt.Rows.Count = 0, Nothing, dt.Rows(0))
        End Function

        Private Shared Function FnLoanKey(ByVal strBrID As Object, ByVal strPrdID As Object, ByVal strAcctID As Object, ByVal ParamArray arrMore() As Object) As Object()
            Return New Object() {"@BrID", Convert.ToString(strBrID), "@PrdID", Convert.ToString(strPrdID), "@AcctID", Convert.ToString(strAcctID)}.Concat(arrMore).ToArray()
        End Function

        Private Shared Function FnCol(ByVal dr As DataRow, ByVal strCol As String) As String
            If Not dr.Table.Columns.Contains(strCol) Then Return ""
            Return Convert.ToString(dr(strCol))
        End Function

    End Class
End Namespace
