Imports TTDataAccess.FRW.TTDataAccess

''' <summary>Demand charges of a product: the charge on an amount for a period, from the rate kept in SAM_tPrdChrg.</summary>
Public Class clsDmdChrgCalc

    Private ReadOnly objCon As New DAComCon

    ''' <summary>
    ''' One row: ChrgAmt = amount x rate / 100 x period in years (years + months / 12 + days / days of the year,
    ''' CalcDays, 365 when not given), rounded to 2 places, with the charge's OptnTypeID. An unknown charge gives 0.
    ''' </summary>
    Public Function FnChrgRoutine(ByVal strUnqID As String, ByVal strPrdID As String, ByVal strPrdChrgID As Object, ByVal objAmt As Object, ByVal objYrs As Object,
                                  ByVal objMnths As Object, ByVal objDays As Object, ByVal objCalcDays As Object) As DataSet
        Dim ds As DataSet = objCon.FnGetDataSet(strUnqID, "SELECT ChrgRate, OptnTypeID FROM SAM_tPrdChrg WHERE PrdID = @PrdID AND PrdChrgID = @PrdChrgID",
            "@PrdID", strPrdID, "@PrdChrgID", Convert.ToString(strPrdChrgID))
        Dim dblRate As Double = If(ds.Tables(0).Rows.Count > 0, CDbl(ds.Tables(0).Rows(0)("ChrgRate")), 0)
        Dim dblDaysYr As Double = If(IsNumeric(objCalcDays) AndAlso CDbl(objCalcDays) > 0, CDbl(objCalcDays), 365)
        Dim dblYears As Double = FnNum(objYrs) + FnNum(objMnths) / 12 + FnNum(objDays) / dblDaysYr
        Dim dtChrg As New DataTable("Table")
        dtChrg.Columns.Add("ChrgAmt") : dtChrg.Columns.Add("OptnTypeID")
        dtChrg.Rows.Add(Math.Round(FnNum(objAmt) * dblRate / 100 * dblYears, 2), If(ds.Tables(0).Rows.Count > 0, ds.Tables(0).Rows(0)("OptnTypeID"), ""))
        Dim dsChrg As New DataSet
        dsChrg.Tables.Add(dtChrg)
        Return dsChrg
    End Function

    Private Shared Function FnNum(ByVal objValue As Object) As Double
        Return If(IsNumeric(objValue), CDbl(objValue), 0)
    End Function

End Class
