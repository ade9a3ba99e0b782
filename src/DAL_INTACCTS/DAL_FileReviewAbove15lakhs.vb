Namespace DAL_INTACCTS
    ''' <summary>
    ''' File reviews of loans above 15 lakhs: the review in INT_tFileReviewAbove15lakhs and its
    ''' financial figures in INT_tFileReviewAbove15lakhsFin, both keyed by SLNo and written from
    ''' TBLCONTROL. Four screen fields are stored under other names (MAPCOLS). Create and modify
    ''' answer "-1" when done; approve, reject and delete answer "0" when done and "-1" when the
    ''' review does not exist, which the screen reports as E001.
    ''' </summary>
    Public Class DAL_FileReviewAbove15lakhs
        Inherits DAL_CtlRegister

        Private Const TBLFIN As String = "INT_tFileReviewAbove15lakhsFin"
        ''' <summary>Screen name, stored name.</summary>
        Private Shared ReadOnly MAPCOLS(,) As String = {{"DateOfReivew", "DateOfReview"}, {"LoanAmount", "LoanSanctioned"}, {"PresentStatusTheProject", "PresentStatusOfTheProject"}, {"NewReviewDateOn", "NextReviewDateOn"}}

        Public Sub New()
            MyBase.New("INT_tFileReviewAbove15lakhs", "SLNo")
        End Sub

        Protected Overrides Sub FnMapColumns(ByVal dt As DataTable)
            For intCol As Integer = 0 To MAPCOLS.GetUpperBound(0)
                If dt.Columns.Contains(MAPCOLS(intCol, 0)) Then dt.Columns(MAPCOLS(intCol, 0)).ColumnName = MAPCOLS(intCol, 1)
            Next
        End Sub

        Public Function FunIINT_sFileReviewAbove15lakhs_INS(ByVal strXml As String, ByVal strSlNo As String, ByVal strUnqID As String) As String()
            Dim strRecXml As String = FnCtlXml(strXml, "SLNo", strSlNo)
            Dim StrRet() As String = FnInsert(strUnqID, strRecXml, "SerNo")
            If StrRet(0) = "-1" Then objCon.FnInsertTable(strUnqID, TBLFIN, objTDll.FnXMLToDS(strRecXml).Tables(0))
            Return StrRet
        End Function

        Public Function FunINT_sFileReviewAbove15lakhs_MOD(ByVal strUnqID As String, ByVal strSlNo As String, ByVal strXml As String) As String()
            Dim strRecXml As String = FnCtlXml(strXml, "SLNo", strSlNo)
            Dim StrRet() As String = FnModify(strUnqID, strSlNo, strRecXml)
            If StrRet(0) = "-1" Then objCon.FnUpdateTable(strUnqID, TBLFIN, objTDll.FnXMLToDS(strRecXml).Tables(0), "SLNo")
            Return StrRet
        End Function

        Public Function FnHO_sApproveFileReviewAbove15lakhs(ByVal strUnqID As String, ByVal strSlNo As String, ByVal strXml As String) As String()
            Return FnResult(If(FnSetApprove(strUnqID, strSlNo, "Y") > 0, "0", "-1"))
        End Function

        Public Function HO_sRejectFileReviewAbove15lakhs(ByVal strUnqID As String, ByVal strSlNo As String, ByVal strXml As String) As String()
            Return FnResult(If(FnSetApprove(strUnqID, strSlNo, "R") > 0, "0", "-1"))
        End Function

        Public Function FnHO_sDeleteFileReviewAbove15lakhs(ByVal strUnqID As String, ByVal strSlNo As String, ByVal strXml As String) As String()
            objCon.FnExecNonQuery(strUnqID, "DELETE FROM " & TBLFIN & " WHERE SLNo = @SLNo", "@SLNo", strSlNo)
            Return FnResult(If(FnDelete(strUnqID, strSlNo) > 0, "0", "-1"))
        End Function

        ''' <summary>
        ''' "-1" with the review under its stored names in table "Table" and the financial figures
        ''' in table "Table1"; "0" when there is no such review.
        ''' </summary>
        Public Function FuncINT_sSelFileReviewAbove15lakhs(ByVal strUnqID As String, ByVal strSlNo As String, ByVal AllowOverride As Boolean) As String()
            Dim StrRet() As String = FnSelect(strUnqID, strSlNo)
            If StrRet(0) <> "-1" Then Return StrRet
            Dim ds As DataSet = objTDll.FnXMLToDS(StrRet(1))
            Dim dtFin As DataTable = objCon.FnGetDataSet(strUnqID, "SELECT * FROM " & TBLFIN & " WHERE SLNo = @SLNo", "@SLNo", strSlNo).Tables(0).Copy()
            dtFin.TableName = "Table1"
            ds.Tables.Add(dtFin)
            Return New String() {"-1", ds.GetXml(), ""}
        End Function

        ''' <summary>"-1" with the review and its figures under the screen's names (table "Table"), or "0".</summary>
        Public Function FuncINT_sViewFileReviewAbove15lakhs(ByVal strUnqID As String, ByVal strSlNo As String, ByVal AllowOverride As Boolean) As String()
            Dim strCols As String = "r.*, f.FinYear, f.SalesTurnOver, f.Purchases, f.GrossProfit, f.NetProfit"
            For intCol As Integer = 0 To MAPCOLS.GetUpperBound(0)
                strCols &= ", r." & MAPCOLS(intCol, 1) & " AS " & MAPCOLS(intCol, 0)
            Next
            Return FnQuery(strUnqID, "SELECT " & strCols & " FROM INT_tFileReviewAbove15lakhs r LEFT JOIN " & TBLFIN & " f ON f.SLNo = r.SLNo WHERE r.SLNo = @SLNo", "@SLNo", strSlNo)
        End Function

        ''' <summary>
        ''' Loan account details for a review (INT_tLoanAcctDesc): "-1" with MemLName, Guarreln, LSONO,
        ''' SanctionAmt, OpeningDt, TotOS and TotDue, or "0" when the account is unknown.
        ''' </summary>
        Public Function FnGetDescFld1(ByVal strUnqID As String, ByVal StrBrId As String, ByVal strPrdId As String, ByVal strAcctId As String) As String()
            Return FnQuery(strUnqID, "SELECT MemLName, Guarreln, LSONO, SanctionAmt, OpeningDt, TotOS, TotDue FROM INT_tLoanAcctDesc WHERE BrID = @BrID AND PrdID = @PrdID AND AcctID = @AcctID",
                "@BrID", StrBrId, "@PrdID", strPrdId, "@AcctID", strAcctId)
        End Function
    End Class
End Namespace
