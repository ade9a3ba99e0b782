Namespace DALCommon
    ''' <summary>Instalments of a loan from its amount, tenure, rate and repayment frequency.</summary>
    Public Class ClsDAL_RepayCalc

        ''' <summary>
        ''' "-1" with one row: the first instalment (IstRpyMntAmt, of which IstRpyMntPrin principal and IstRpyMntInt interest)
        ''' and each later one (RestRpyMntAmt, RestRpyMntPrin, RestRpyMntInt). The instalments number the tenure (years x 12 +
        ''' months + days / 30) over the months between two of them (IntRepayFreq M, Q, H, Y or a number of months), rounded
        ''' up; the rate of a period is ROI / 100 x its months / 12. DBM (diminishing balance) repays equal principal parts,
        ''' the amount of each being that part; every other method repays an equated instalment P x r / (1 - (1 + r)^-n), whose
        ''' interest is that of the balance. "0" with V002 when the amount, the tenure or the rate is not valid.
        ''' </summary>
        Public Function FnCalcRepayments(ByVal strMethod As Object, ByVal objAmount As Object, ByVal objYears As Object, ByVal objMonths As Object, ByVal objDays As Object,
                                         ByVal objROI As Object, ByVal objFreq As Object) As String()
            Dim dblAmt As Double = Val(objAmount), dblROI As Double = Val(objROI)
            Dim dblMonths As Double = Val(objYears) * 12 + Val(objMonths) + Val(objDays) / 30
            Dim intFreq As Integer = FnFreqMonths(Convert.ToString(objFreq))
            If dblAmt <= 0 OrElse dblMonths <= 0 OrElse dblROI < 0 OrElse intFreq <= 0 Then Return New String() {"0", "V002", ""}
            Dim intCount As Integer = CInt(Math.Ceiling(dblMonths / intFreq - 0.0000001))
            Dim dblRate As Double = dblROI / 100 * intFreq / 12
            Dim dt As New DataTable("Table")
            For Each strCol As String In {"IstRpyMntAmt", "IstRpyMntPrin", "IstRpyMntInt", "RestRpyMntAmt", "RestRpyMntPrin", "RestRpyMntInt"}
                dt.Columns.Add(strCol, GetType(Double))
            Next
            If Convert.ToString(strMethod) = "DBM" Then
                Dim dblPrin As Double = Math.Round(dblAmt / intCount, 2)
                dt.Rows.Add(dblPrin, dblPrin, 0, dblPrin, dblPrin, 0)
            Else
                Dim dblInst As Double = Math.Round(If(dblRate = 0, dblAmt / intCount, dblAmt * dblRate / (1 - Math.Pow(1 + dblRate, -intCount))), 2)
                Dim dblInt As Double = Math.Round(dblAmt * dblRate, 2)
                Dim dblRestInt As Double = Math.Round((dblAmt - (dblInst - dblInt)) * dblRate, 2)
                dt.Rows.Add(dblInst, Math.Round(dblInst - dblInt, 2), dblInt, dblInst, Math.Round(dblInst - dblRestInt, 2), dblRestInt)
            End If
            Dim ds As New DataSet
            ds.Tables.Add(dt)
            Return New String() {"-1", ds.GetXml(), ""}
        End Function

        Private Shared Function FnFreqMonths(ByVal strFreq As String) As Integer
            Select Case strFreq.ToUpperInvariant()
                Case "", "M" : Return 1
                Case "Q" : Return 3
                Case "H" : Return 6
                Case "Y" : Return 12
            End Select
            Return CInt(Val(strFreq))
        End Function

    End Class
End Namespace
