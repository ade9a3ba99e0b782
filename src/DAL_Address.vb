Imports TTDataAccess.FRW.TTDataAccess

''' <summary>
''' Addresses kept per purpose and key in GEN_tAddress: the ITEMDET rows that a screen builds, stored as the
''' attribute-format XML the screens send and read back.
''' </summary>
Public Class DAL_Address

    Private ReadOnly objCon As New DAComCon
    Private ReadOnly objTDll As New WELNONOFRW.FRW.TTDeveloper.StrManip

    ''' <summary>"-1" with the address rows of the key for the purpose, "0" when it has none.</summary>
    Public Function FuncFetchAddDetail(ByVal strUnqID As String, ByVal strID As String, ByVal strPurpose As String, Optional ByVal strSubID As String = "") As String()
        Dim objXml As Object = objCon.FnExecScalar(strUnqID, "SELECT AddrXML FROM GEN_tAddress WHERE Purpose = @Purpose AND ID = @ID", "@Purpose", strPurpose, "@ID", strID)
        If objXml Is Nothing OrElse IsDBNull(objXml) Then Return New String() {"0", "", ""}
        Return New String() {"-1", CStr(objXml), ""}
    End Function

    Public Function FuncFetchAddDetail_H(ByVal strUnqID As String, ByVal strID As String, ByVal strPurpose As String) As String()
        Return FuncFetchAddDetail(strUnqID, strID, strPurpose)
    End Function

    Public Function FuncViewAddDetail(ByVal strUnqID As String, ByVal strID As String, ByVal strPurpose As String, ByVal strSubID As String) As String()
        Return FuncFetchAddDetail(strUnqID, strID, strPurpose, strSubID)
    End Function

    ''' <summary>Saves the address rows under the PURPOSE and ID they carry (the key given when they carry none): "-1".</summary>
    Public Function FuncSetToDB(ByVal strUnqID As String, ByVal strAddrXml As Object, ByVal strKey As String, Optional ByVal strOprtn As String = "") As String()
        Dim dsAdd As DataSet = objTDll.FnXMLToDS(strAddrXml)
        Dim drFirst As DataRow = dsAdd.Tables(0).Rows(0)
        Dim strPurpose As String = If(dsAdd.Tables(0).Columns.Contains("PURPOSE"), Convert.ToString(drFirst("PURPOSE")), "")
        Dim strID As String = If(dsAdd.Tables(0).Columns.Contains("ID"), Convert.ToString(drFirst("ID")), strKey)
        objCon.FnExecNonQuery(strUnqID, "DELETE FROM GEN_tAddress WHERE Purpose = @Purpose AND ID = @ID", "@Purpose", strPurpose, "@ID", strID)
        objCon.FnExecNonQuery(strUnqID, "INSERT INTO GEN_tAddress (Purpose, ID, AddrXML) VALUES (@Purpose, @ID, @AddrXML)", "@Purpose", strPurpose, "@ID", strID, "@AddrXML", CStr(strAddrXml))
        Return New String() {"-1", "", ""}
    End Function

End Class
