Namespace INTACCTS.DAL
    ''' <summary>
    ''' Staff loan master (HO_tLoanMstEnt, keyed by LonId and LonType) and the loan figures the
    ''' loan master screen works out. Return codes follow what OM_LoanMasterEntry does with them.
    ''' </summary>
    Public Class DAL_LoanMasterEntry
        Private ReadOnly objDA As New TTDataAccess.FRW.TTDataAccess.DAComCon
        Private ReadOnly objTDll As New WELNONOFRW.FRW.TTDeveloper.StrManip
        Private Const strWhere As String = " FROM HO_tLoanMstEnt WHERE LonId=@I AND LonType=@T"

        ''' <summary>The sequence purpose that numbers loans of this type; the type itself when none is set.</summary>
        Public Function FnGetPurpose(ByVal strUnqID As String, ByVal strType As String, ByVal AllowOverride As Boolean) As String
            Dim objPurp As Object = objDA.FnExecScalar(strUnqID, "SELECT SeqPurpose FROM HO_tLoanType WHERE LonType=@T", "@T", strType)
            If objPurp Is Nothing OrElse IsDBNull(objPurp) Then Return strType
            Return objPurp
        End Function

        ''' <summary>"-1" when no other loan is booked on the loan account number, "0" when one is.</summary>
        Public Function FunCheckAcctStatus(ByVal strXml As String, ByVal strUnqID As String, ByVal strBrID As String) As String()
            Dim dr As DataRow = LoanRow(strXml)
            Dim intCnt As Integer = objDA.FnExecScalar(strUnqID, "SELECT COUNT(*) FROM HO_tLoanMstEnt WHERE LonAcctNo=@A AND LonId<>@I", "@A", dr("LonAcctNo"), "@I", dr("LonId"))
            Return New String() {IIf(intCnt = 0, "-1", "0"), ""}
        End Function

        ''' <summary>
        ''' Stores the loan of the screen XML: "-1" when written, "0" when the loan id of the type is taken. The loan id
        ''' is then taken from the sequence of the loan type's purpose at the branch.
        ''' </summary>
        Public Function FunINT_sHOLoanMstEnt(ByVal strXml As String, ByVal strUnqID As String, ByVal strBrID As String) As String()
            Dim drLoan As DataRow = LoanRow(strXml)
            Try
                objDA.FnInsertTable(strUnqID, "HO_tLoanMstEnt", drLoan.Table)
            Catch ex As Microsoft.Data.Sqlite.SqliteException When ex.SqliteErrorCode = SQLitePCL.raw.SQLITE_CONSTRAINT
                Return New String() {"0", ""}
            End Try
            DALCommon.DAL_SeqNo.FnTakeNo(strUnqID, FnGetPurpose(strUnqID, drLoan("LonType").ToString(), False), strBrID, drLoan("LonId").ToString())
            Return New String() {"-1", ""}
        End Function

        ''' <summary>Writes the modified loan: "-1" when the loan was found and changed.</summary>
        Public Function FuncINT_sModHOLoanMstEnt(ByVal strXml As String, ByVal strUnqID As String) As String()
            Dim intRows As Integer = objDA.FnUpdateTable(strUnqID, "HO_tLoanMstEnt", LoanRow(strXml).Table, "LonId", "LonType")
            Return New String() {IIf(intRows > 0, "-1", "0"), ""}
        End Function

        ''' <summary>Marks the loan approved: "0"; "-1" (the screen shows E001) when there is no such loan.</summary>
        Public Function FnApproveStaffloan(ByVal strUnqID As String, ByVal strType As String, ByVal strLonId As String, ByVal strScrId As String, ByVal strLonAcctNo As String, ByVal strScrMnVal As String, ByVal strXml As String, ByVal strBrID As String) As String()
            Return New String() {IIf(SetStatus(strUnqID, strType, strLonId, "Y") > 0, "0", "-1"), ""}
        End Function

        ''' <summary>Marks the loan rejected and rejects its queued entry: "-1" when the loan was found.</summary>
        Public Function FnRejectStaffloan(ByVal strUnqID As String, ByVal strBrID As String, ByVal strType As String, ByVal strLonId As String, ByVal strScrId As String, ByVal strLonAcctNo As String, ByVal strScrMnVal As String) As String()
            If SetStatus(strUnqID, strType, strLonId, "R") = 0 Then Return New String() {"0", ""}
            Call New WELNONOFRW.FRW.TTUnAuthorized.TTUnAuthorized().FnReject(strUnqID, strScrId, strScrMnVal, strBrID)
            Return New String() {"-1", ""}
        End Function

        ''' <summary>"0" when the loan was deleted (P002); "-1" when there was none (E001).</summary>
        Public Function FnDeleteStaffloan(ByVal strUnqID As String, ByVal strType As String, ByVal strLonId As String, ByVal strBrID As String) As String()
            Dim intRows As Integer = objDA.FnExecNonQuery(strUnqID, "DELETE" & strWhere, "@I", strLonId, "@T", strType)
            Return New String() {IIf(intRows > 0, "0", "-1"), ""}
        End Function

        ''' <summary>"-1" when the loan exists and may be fetched for modification, else "0".</summary>
        Public Function FnWherForModStaffloan(ByVal strUnqID As String, ByVal strType As String, ByVal strLonId As String) As String
            Return IIf(CInt(objDA.FnExecScalar(strUnqID, "SELECT COUNT(*)" & strWhere, "@I", strLonId, "@T", strType)) > 0, "-1", "0")
        End Function

        Public Function FnWherApprViewStaffLoan(ByVal strUnqID As String, ByVal strType As String, ByVal strLonId As String, ByVal strLonAcctNo As String) As String
            Return FnWherForModStaffloan(strUnqID, strType, strLonId)
        End Function

        ''' <summary>"-1" and the loan as XML (table "Table"), or "0" when there is no such loan.</summary>
        Public Function FuncINT_sViewLoanMstEnt(ByVal strUnqID As String, ByVal strType As String, ByVal strLonId As String, ByVal AllowOverride As Boolean) As String()
            Dim ds As DataSet = objDA.FnGetDataSet(strUnqID, "SELECT *" & strWhere, "@I", strLonId, "@T", strType)
            If ds.Tables(0).Rows.Count = 0 Then Return New String() {"0", ""}
            Return New String() {"-1", objTDll.FnDSToXML(ds)}
        End Function

        ''' <summary>
        ''' Instalment figures: Emi (equal monthly instalment over the principal period, or RepayPerd
        ''' months when given, at the yearly rate), Accrint (one month's interest on the amount) and
        ''' LonExpdate (loan date plus moratorium plus the repayment months and days).
        ''' </summary>
        Public Function FnGetEMIFld(ByVal strUnqID As String, ByVal strLonType As String, ByVal strRepayPerd As String, ByVal strRate As String, ByVal strLonDt As String, ByVal strAmt As String, ByVal strMnths As String, ByVal strYrs As String, ByVal strDays As String, ByVal strMoratMnths As String, ByVal strMoratDays As String, ByVal strIntRecPerd As String) As String()
            Dim intMnths As Integer = IIf(Val(strRepayPerd) > 0, Val(strRepayPerd), Val(strYrs) * 12 + Val(strMnths))
            Dim dblAmt As Double = Val(strAmt)
            Dim dblRate As Double = Val(strRate) / 1200
            Dim dblEmi As Double
            If intMnths = 0 Then
                dblEmi = dblAmt
            ElseIf dblRate = 0 Then
                dblEmi = dblAmt / intMnths
            Else
                dblEmi = dblAmt * dblRate * (1 + dblRate) ^ intMnths / ((1 + dblRate) ^ intMnths - 1)
            End If
            Dim dtExp As Date = CDate(strLonDt).AddMonths(CInt(Val(strMoratMnths)) + intMnths).AddDays(Val(strMoratDays) + Val(strDays))
            Return OneRow("Emi", Format(dblEmi, "0.00"), "Accrint", Format(dblAmt * dblRate, "0.00"), "LonExpdate", Format(dtExp, "yyyy-MM-dd"))
        End Function

        ''' <summary>Recovery start dates: interest a month after the loan date, principal a month after the moratorium ends.</summary>
        Public Function FnGetDescFld(ByVal strUnqID As String, ByVal strMnths As String, ByVal strYrs As String, ByVal strDays As String, ByVal strLonDt As String, ByVal strMoratMnths As String, ByVal strMoratDays As String) As String()
            Dim dtLon As Date = CDate(strLonDt)
            Dim dtPrin As Date = dtLon.AddMonths(CInt(Val(strMoratMnths)) + 1).AddDays(Val(strMoratDays))
            Return OneRow("PrinRecStrtDte", Format(dtPrin, "yyyy-MM-dd"), "IntRecdate", Format(dtLon.AddMonths(1), "yyyy-MM-dd"))
        End Function

        ''' <summary>"-1" and the sanction order's details for the loan account, or "0" when the account is not under that order.</summary>
        Public Function FnGetDescFld1(ByVal strUnqID As String, ByVal strLSONo As String, ByVal strAcctNo As String) As String()
            Dim ds As DataSet = objDA.FnGetDataSet(strUnqID, "SELECT " & String.Join(", ", {"LSODate", "Name", "BranchName", "Street", "City", "State", "Pincode", "Phone", "LoanAmount"}.Select(Function(c) "IFNULL(" & c & ",'') AS " & c)) & " FROM HO_tLSOMst WHERE LSONo=@L AND AcctNo=@A", "@L", strLSONo, "@A", strAcctNo)
            If ds.Tables(0).Rows.Count = 0 Then Return New String() {"0", ""}
            Return New String() {"-1", objTDll.FnDSToXML(ds)}
        End Function

        Private Function SetStatus(ByVal strUnqID As String, ByVal strType As String, ByVal strLonId As String, ByVal strStatus As String) As Integer
            Return objDA.FnExecNonQuery(strUnqID, "UPDATE HO_tLoanMstEnt SET Approve=@S WHERE LonId=@I AND LonType=@T", "@S", strStatus, "@I", strLonId, "@T", strType)
        End Function

        Private Function LoanRow(ByVal strXml As String) As DataRow
            Return objTDll.FnXMLToDS(strXml, "").Tables("HO_tLoanMstEnt").Rows(0)
        End Function

        ''' <summary>"-1" and one row of name/value pairs as XML (table "Table").</summary>
        Private Function OneRow(ByVal ParamArray arrNameVal() As String) As String()
            Dim ds As New DataSet("NewDataSet")
            Dim dt As DataTable = ds.Tables.Add("Table")
            Dim dr As DataRow = dt.NewRow()
            For i As Integer = 0 To arrNameVal.Length - 1 Step 2
                dt.Columns.Add(arrNameVal(i))
                dr(arrNameVal(i)) = arrNameVal(i + 1)
            Next
            dt.Rows.Add(dr)
            Return New String() {"-1", objTDll.FnDSToXML(ds)}
        End Function
    End Class
End Namespace
