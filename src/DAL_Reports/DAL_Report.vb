Imports TTDataAccess.FRW.TTDataAccess

Namespace DAL_Reports
    ''' <summary>Report set-up kept in GEN_tRptParam.</summary>
    Public Class DAL_Report

        Private ReadOnly objCon As New DAComCon

        ''' <summary>"-1" with the report's parameters in order (ParameterName, ParamTblName, ParameterField, ParamSection, ParamValue), "0" when it has none.</summary>
        Public Function FnGetParamByOrder(ByVal strUnqID As String, ByVal strRptCode As String) As String()
            Dim ds As DataSet = objCon.FnGetDataSet(strUnqID, "SELECT ParameterName, COALESCE(ParamTblName, '') AS ParamTblName, COALESCE(ParameterField, '') AS ParameterField, COALESCE(ParamSection, '') AS ParamSection, COALESCE(ParamValue, '') AS ParamValue FROM GEN_tRptParam WHERE RptCode = @RptCode ORDER BY ParamOrder",
                "@RptCode", strRptCode)
            If ds.Tables(0).Rows.Count = 0 Then Return New String() {"0", "", ""}
            Return New String() {"-1", ds.GetXml(), ""}
        End Function

    End Class
End Namespace
