Imports TTDataAccess.FRW.TTDataAccess

Namespace DAL_WELNONO
    ''' <summary>Pick lists and record status shared by the screens.</summary>
    Partial Public Class clsWELNONO

        Private ReadOnly objCon As New DAComCon
        Private ReadOnly objGen As New WELNONOGEN.clsWELNONOGEN

        Public Sub FuncInitComp()
        End Sub

        ''' <summary>
        ''' The pick list for a purpose: the query kept for it in GEN_tListItem, run with each name of clnNames
        ''' given the value at the same place in clnValues. An unknown purpose gives an empty DataSet.
        ''' </summary>
        Public Function FnRtnListItem(ByVal strUnqID As String, ByVal strPurpose As String, Optional ByVal clnValues As Collection = Nothing, Optional ByVal clnNames As Collection = Nothing) As DataSet
            Dim objSQL As Object = objCon.FnExecScalar(strUnqID, "SELECT ListSQL FROM GEN_tListItem WHERE Purpose = @Purpose", "@Purpose", strPurpose)
            If objSQL Is Nothing OrElse IsDBNull(objSQL) Then Return New DataSet
            Dim lstParam As New List(Of Object)
            If clnNames IsNot Nothing Then
                For intPrm As Integer = 1 To clnNames.Count
                    lstParam.Add(clnNames(intPrm))
                    lstParam.Add(clnValues(intPrm))
                Next
            End If
            Return objCon.FnGetDataSet(strUnqID, CStr(objSQL), lstParam.ToArray())
        End Function

        ''' <summary>Puts the record's status into the session value evRecStatus: "U" while an entry for the menu and key waits for approval, else "A".</summary>
        Public Sub FnReturnRecStatusEnt(ByVal strUnqID As String, ByVal strLang As String, ByVal strMnuID As String, ByVal strScrMnVal As String, ByRef ColnEntVar() As Collection,
                                        ByVal strMode As String, ByVal strOprBrID As String, ByVal strFlag1 As String, ByVal strFlag2 As String)
            Dim arrPending() As String = New WELNONOFRW.FRW.TTUnAuthorized.TTUnAuthorized().FnFetchFrmUnAuth(strUnqID, strMnuID, strScrMnVal, strOprBrID)
            objGen.FnChngEntColValues(ColnEntVar, "evRecStatus", If(arrPending(0) = "-1", "U", "A"))
        End Sub

        ''' <summary>Puts the transaction's status into evRecStatus: "U" while its group (key XML as the approval queue takes it) waits for approval, else "A".</summary>
        Public Sub FnReturnRecStatusTxn(ByVal strUnqID As String, ByVal strLang As String, ByVal strKeyXml As String, ByRef ColnEntVar() As Collection, ByVal strApprove As String, ByVal strReject As String)
            Dim dicKey As Dictionary(Of String, String) = WELNONOFRW.FRW.TTUnAuthorized.TTUnAuthorized.FnTxnKey(strKeyXml)
            Dim arrPending() As String = New WELNONOFRW.FRW.TTUnAuthorized.TTUnAuthorized().FnFetchFrmUnAuth(strUnqID, dicKey("MNU"), dicKey("KEY"), dicKey("BrID"))
            objGen.FnChngEntColValues(ColnEntVar, "evRecStatus", If(arrPending(0) = "-1", "U", "A"))
        End Sub

    End Class
End Namespace
