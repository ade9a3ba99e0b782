' Stand-in for the outside framework (WELNONOFRW): screens saved as drafts, kept in FRW_tDraft on the caller's connection.
Imports TTDataAccess.FRW.TTDataAccess

Namespace WELNONOFRW.FRW.TTDraft
    Public Class DAL_Draft

        Private ReadOnly objCon As New DAComCon

        Public Sub FnInitComp()
        End Sub

        ''' <summary>"-1" with the new draft's id.</summary>
        Public Function FnInsertDraft(ByVal strUnqID As String, ByVal strMnuID As String, ByVal strScrMnVal As String, ByVal strOprBrID As String,
                                      ByVal strDispFields As String, ByVal strScrXml As String, ByVal strCrtdBy As String, ByVal strCrtdDt As String) As String()
            objCon.FnExecNonQuery(strUnqID, "INSERT INTO FRW_tDraft (SCRXML, MNUID, SCRMNVAL, OPRBRID, DISPFIELDS, CRTDBY, CRTDDT) VALUES (@SCRXML, @MNUID, @SCRMNVAL, @OPRBRID, @DISPFIELDS, @CRTDBY, @CRTDDT)",
                "@SCRXML", strScrXml, "@MNUID", strMnuID, "@SCRMNVAL", strScrMnVal, "@OPRBRID", strOprBrID, "@DISPFIELDS", strDispFields, "@CRTDBY", strCrtdBy, "@CRTDDT", strCrtdDt)
            Return New String() {"-1", CStr(objCon.FnExecScalar(strUnqID, "SELECT last_insert_rowid()")), ""}
        End Function

        ''' <summary>"-1" when the draft is replaced, "0" when there is no such draft.</summary>
        Public Function FnUpdateDraft(ByVal strUnqID As String, ByVal strDraftID As Object, ByVal strDispFields As String, ByVal strScrXml As Object,
                                      ByVal strCrtdBy As String, ByVal strCrtdDt As String) As String()
            Dim intRows As Integer = objCon.FnExecNonQuery(strUnqID, "UPDATE FRW_tDraft SET SCRXML = @SCRXML, DISPFIELDS = @DISPFIELDS, CRTDBY = @CRTDBY, CRTDDT = @CRTDDT WHERE DRAFTID = @DRAFTID",
                "@SCRXML", strScrXml, "@DISPFIELDS", strDispFields, "@CRTDBY", strCrtdBy, "@CRTDDT", strCrtdDt, "@DRAFTID", strDraftID)
            Return New String() {If(intRows > 0, "-1", "0"), "", ""}
        End Function

        ''' <summary>"-1" with the draft (the screen XML first), "0" with an empty draft document when there is none.</summary>
        Public Function FnGetDraft(ByVal strUnqID As String, ByVal strDraftID As String) As String()
            Dim dsDraft As DataSet = objCon.FnGetDataSet(strUnqID, "SELECT * FROM FRW_tDraft WHERE DRAFTID = @DRAFTID", "@DRAFTID", strDraftID)
            Return New String() {If(dsDraft.Tables(0).Rows.Count > 0, "-1", "0"), dsDraft.GetXml(), ""}
        End Function

        ''' <summary>"-1" when the draft is deleted, "0" when there was none.</summary>
        Public Function FnDeleteDraft(ByVal strUnqID As String, ByVal strDraftID As String) As String()
            Dim intRows As Integer = objCon.FnExecNonQuery(strUnqID, "DELETE FROM FRW_tDraft WHERE DRAFTID = @DRAFTID", "@DRAFTID", strDraftID)
            Return New String() {If(intRows > 0, "-1", "0"), "", ""}
        End Function

    End Class
End Namespace
