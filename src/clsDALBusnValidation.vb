Imports TTDataAccess.FRW.TTDataAccess

''' <summary>
''' Business checks of the transaction screens. A refusal is "0" with a table of rows ERRORNO (message id),
''' CTRL (the field) and VALUE (the value refused); the screens turn each row into a VALIDATION message.
''' </summary>
Public Class clsDALBusnValidation

    Private ReadOnly objCon As New DAComCon
    Private ReadOnly objTDll As New WELNONOFRW.FRW.TTDeveloper.StrManip

    ''' <summary>"-1" when the operation is set up for the menu at the branch, else "0".</summary>
    Public Function Fn_SAM_sCHKOperation(ByVal strUnqID As String, ByVal strMnuID As String, ByVal strOprBrID As String, ByVal strOprID As String) As String()
        Dim objCount As Object = objCon.FnExecScalar(strUnqID, "SELECT COUNT(*) FROM SAM_tMnuOprtn WHERE MnuID = @MnuID AND BrID = @BrID AND OprID = @OprID",
            "@MnuID", strMnuID, "@BrID", strOprBrID, "@OprID", strOprID)
        Return New String() {If(CLng(objCount) > 0, "-1", "0"), "", ""}
    End Function

    ''' <summary>Checks every row of the business XML: its account must be open and its amount a number. "-1", or "0" with the rows refused.</summary>
    Public Function Fn_SAM_sBusnsValdn(ByVal strUnqID As String, ByVal strBsnsXml As String, ByVal strMnuID As String, ByVal strOprBrID As String) As String()
        Dim dtErr As DataTable = FnErrTable()
        Dim dsBsns As DataSet = objTDll.FnXMLToDS(strBsnsXml)
        If dsBsns.Tables.Count > 0 Then
            For Each drRow As DataRow In dsBsns.Tables(0).Rows
                If dsBsns.Tables(0).Columns.Contains("AcctID") AndAlso Convert.ToString(drRow("AcctID")) <> "" Then
                    FnCheckAcct(strUnqID, dtErr, drRow("BrID"), drRow("PrdID"), drRow("AcctID"))
                End If
                If dsBsns.Tables(0).Columns.Contains("TxnAmount") AndAlso Convert.ToString(drRow("TxnAmount")) <> "" AndAlso Not IsNumeric(drRow("TxnAmount")) Then
                    dtErr.Rows.Add("V002", "TxnAmount", drRow("TxnAmount"))
                End If
            Next
        End If
        Return FnResult(dtErr)
    End Function

    ''' <summary>"-1" when the account exists and is not closed, else "0" with the row refused.</summary>
    Public Function Fn_SAM_sValdnAcctStatus(ByVal strUnqID As String, ByVal strBrID As Object, ByVal strPrdID As Object, ByVal strAcctID As Object, ByVal strMnuID As String, ByVal strOprBrID As String) As String()
        Dim dtErr As DataTable = FnErrTable()
        FnCheckAcct(strUnqID, dtErr, strBrID, strPrdID, strAcctID)
        Return FnResult(dtErr)
    End Function

    ''' <summary>The same check as Fn_SAM_sValdnAcctStatus; the last value is not used by it.</summary>
    Public Function Fn_SAM_sValdnAcctStatus1(ByVal strUnqID As String, ByVal strBrID As Object, ByVal strPrdID As Object, ByVal strAcctID As Object, ByVal strMnuID As String, ByVal strOprBrID As String, ByVal strFlag As String) As String()
        Return Fn_SAM_sValdnAcctStatus(strUnqID, strBrID, strPrdID, strAcctID, strMnuID, strOprBrID)
    End Function

    ''' <summary>The account check made before a disbursement: the same as Fn_SAM_sValdnAcctStatus.</summary>
    Public Function Fn_SAM_sValdnAcctStatus_Disb(ByVal strUnqID As String, ByVal strBrID As Object, ByVal strPrdID As Object, ByVal strAcctID As Object, ByVal strMnuID As String, ByVal strOprBrID As String) As String()
        Return Fn_SAM_sValdnAcctStatus(strUnqID, strBrID, strPrdID, strAcctID, strMnuID, strOprBrID)
    End Function

    Private Sub FnCheckAcct(ByVal strUnqID As String, ByVal dtErr As DataTable, ByVal strBrID As Object, ByVal strPrdID As Object, ByVal strAcctID As Object)
        Dim objStatus As Object = objCon.FnExecScalar(strUnqID, "SELECT COALESCE(AcctStatus, '') FROM INT_tAcctMst WHERE BrID = @BrID AND PrdID = @PrdID AND AcctID = @AcctID",
            "@BrID", Convert.ToString(strBrID), "@PrdID", Convert.ToString(strPrdID), "@AcctID", Convert.ToString(strAcctID))
        If objStatus Is Nothing Then
            dtErr.Rows.Add("V002", "AcctID", strAcctID)
        ElseIf String.Equals(CStr(objStatus), "Closed", StringComparison.OrdinalIgnoreCase) Then
            dtErr.Rows.Add("V017", "AcctID", strAcctID)
        End If
    End Sub

    Private Shared Function FnErrTable() As DataTable
        Dim dtErr As New DataTable("Table")
        dtErr.Columns.Add("ERRORNO") : dtErr.Columns.Add("CTRL") : dtErr.Columns.Add("VALUE")
        Return dtErr
    End Function

    Private Shared Function FnResult(ByVal dtErr As DataTable) As String()
        If dtErr.Rows.Count = 0 Then Return New String() {"-1", "", ""}
        Dim ds As New DataSet
        ds.Tables.Add(dtErr)
        Return New String() {"0", ds.GetXml(), ""}
    End Function

End Class
