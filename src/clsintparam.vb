''' <summary>
''' Interest parameters: a product's rate set (INT_tPrdIntParam, one row per product, currency,
''' interest type and effective date, naming its slab set Irid), the rate slabs by period and
''' amount (INT_tIntSlab) and rates fixed for one account (INT_tAcctIntParam). Dates compare as
''' yyyy-MM-dd text; the latest row effective on the given date counts.
''' </summary>
Public Class clsintparam
    Private ReadOnly objDA As New TTDataAccess.FRW.TTDataAccess.DAComCon
    Private ReadOnly objTDll As New WELNONOFRW.FRW.TTDeveloper.StrManip

    ''' <summary>
    ''' Rate of a product (for loans, the loan type) on a date for a period in months (days count
    ''' as thirtieths of a month) and an amount: "-1" with NetRoI (table "Table"), "0" when no
    ''' slab covers them.
    ''' </summary>
    Public Function FnGetROI(ByVal strUnqID As String, ByVal strPrdID As Object, ByVal strDate As String, ByVal strAcctID As String, ByVal strMnths As Object, ByVal strDays As Object, ByVal strAmt As Object, ByVal x1 As String, ByVal x2 As String, ByVal x3 As String) As String()
        Dim dblMnths As Double = Val(strMnths) + Val(strDays) / 30
        Return Rtn("-1", objDA.FnGetDataSet(strUnqID, "SELECT s.NetRoI FROM INT_tPrdIntParam p JOIN INT_tIntSlab s ON s.Irid=p.Irid WHERE p.PrdID=@P AND p.EffDt<=@D " &
            "AND @M BETWEEN CAST(s.FrmMnths AS REAL) AND CAST(s.ToMnths AS REAL) AND @A BETWEEN CAST(s.FrmAmt AS REAL) AND CAST(s.ToAmt AS REAL) ORDER BY p.EffDt DESC LIMIT 1",
            "@P", strPrdID, "@D", strDate, "@M", dblMnths, "@A", Val(strAmt)))
    End Function

    ''' <summary>
    ''' The product's rate set for a currency and interest type on a date: "1" with the set's row
    ''' (first table) and its slabs (second table); "0" when the product has none.
    ''' </summary>
    Public Function FnFetchIntDetl(ByVal strUnqID As String, ByVal strPrdID As String, ByVal strCyID As String, ByVal strIntType As String, ByVal strDate As String) As String()
        Dim ds As DataSet = objDA.FnGetDataSet(strUnqID, "SELECT * FROM INT_tPrdIntParam WHERE PrdID=@P AND CyID=@C AND IntType=@T AND EffDt<=@D ORDER BY EffDt DESC LIMIT 1",
            "@P", strPrdID, "@C", strCyID, "@T", strIntType, "@D", strDate)
        If ds.Tables(0).Rows.Count = 0 Then Return New String() {"0", ""}
        Dim dtSlab As DataTable = objDA.FnGetDataSet(strUnqID, "SELECT * FROM INT_tIntSlab WHERE Irid=@I", "@I", ds.Tables(0).Rows(0)("Irid")).Tables(0).Copy()
        dtSlab.TableName = "Table1"
        ds.Tables.Add(dtSlab)
        Return New String() {"1", objTDll.FnDSToXML(ds)}
    End Function

    ''' <summary>The rate set fixed for an account on a date: "-1" with Irid, Irsrc and NetRoI; "0" when there is none.</summary>
    Public Function FNGetAcctREVSlabROI(ByVal strUnqID As String, ByVal strBrID As Object, ByVal strPrdID As Object, ByVal strAcctID As Object, ByVal strDate As Object) As String()
        Return Rtn("-1", objDA.FnGetDataSet(strUnqID, "SELECT Irid, Irsrc, NetRoI FROM INT_tAcctIntParam WHERE BrID=@B AND PrdID=@P AND AcctID=@A AND EffDt<=@D ORDER BY EffDt DESC LIMIT 1",
            "@B", strBrID, "@P", strPrdID, "@A", strAcctID, "@D", strDate))
    End Function

    ''' <summary>The rate of an account on a date (as FNGetAcctREVSlabROI).</summary>
    Public Function FnGetAcctROI(ByVal strUnqID As String, ByVal strBrID As Object, ByVal strPrdID As Object, ByVal strAcctID As Object, ByVal strDate As Object) As String()
        Return FNGetAcctREVSlabROI(strUnqID, strBrID, strPrdID, strAcctID, strDate)
    End Function

    ''' <summary>The product's latest rate set with its override flags: "-1" with the row, "0" when there is none.</summary>
    Public Function FnGetPrdIntParam(ByVal strUnqID As String, ByVal strPrdID As String, ByVal strAcctID As String, ByVal x As String) As String()
        Return Rtn("-1", objDA.FnGetDataSet(strUnqID, "SELECT * FROM INT_tPrdIntParam WHERE PrdID=@P ORDER BY EffDt DESC LIMIT 1", "@P", strPrdID))
    End Function

    Private Function Rtn(ByVal strFound As String, ByVal ds As DataSet) As String()
        If ds.Tables(0).Rows.Count = 0 Then Return New String() {"0", ""}
        Return New String() {strFound, objTDll.FnDSToXML(ds)}
    End Function
End Class
