Namespace INTACCTS.DAL
    ''' <summary>
    ''' Fund position of a financial year (HO_tFundPosition, keyed by SlNo): the fund allotted and its split into
    ''' education aid, medical aid and others; Approve "N" new, "Y" approved, "R" rejected.
    ''' To OM_FundPosition a write answers "-1" when it failed (the screen shows E001) and "0" when it was done.
    ''' </summary>
    Public Class DAL_FundPosition
        Inherits DAL_AcctStatusRegister

        Public Sub New()
            MyBase.New("HO_tFundPosition", "SlNo")
        End Sub

        Private Function FnHasRow(ByVal strUnqID As String, ByVal strWhere As String, ByVal ParamArray arrParam() As Object) As Boolean
            Return CInt(objCon.FnExecScalar(strUnqID, "SELECT COUNT(*) FROM HO_tFundPosition WHERE " & strWhere, arrParam)) > 0
        End Function

        ''' <summary>"-1" when the fund position SlNo exists, "0" when not (view then shows P019).</summary>
        Public Function FnIDCheckFundPosition(ByVal strUnqID As String, ByVal strSlNo As String, ByVal strChkMsg As String) As String
            Return FnExists(strUnqID, strSlNo)
        End Function

        ''' <summary>"-1" when the fund position SlNo may be opened for modify (it exists and was not rejected), else "0" (V038).</summary>
        Public Function FnWhterFrModifyFundPosition(ByVal strUnqID As String, ByVal strSlNo As String, ByVal strModMsg As String) As String
            Return If(FnHasRow(strUnqID, "SlNo = @SlNo AND IFNULL(Approve, 'N') <> 'R'", "@SlNo", strSlNo), "-1", "0")
        End Function

        ''' <summary>"0" when a fund position for the financial year exists already (the screen refuses), else "-1".</summary>
        Public Function FnIDCheckYear(ByVal strUnqID As String, ByVal strYear As String) As String
            Return If(FnHasRow(strUnqID, "FnYr = @FnYr", "@FnYr", strYear), "0", "-1")
        End Function

        ''' <summary>"0" when a fund position other than SlNo holds the financial year (the screen refuses), else "-1".</summary>
        Public Function HO_sIDCheckYrModi(ByVal strUnqID As String, ByVal strSlNo As String, ByVal strYear As String) As String
            Return If(FnHasRow(strUnqID, "FnYr = @FnYr AND SlNo <> @SlNo", "@FnYr", strYear, "@SlNo", strSlNo), "0", "-1")
        End Function

        ''' <summary>"-1" and the row (FndAltd, FnYr, EduAid, MdAid, Others, Remarks) of SlNo, "0" when there is none.</summary>
        Public Function FnFtchEduAid(ByVal strUnqID As String, ByVal strSlNo As String) As String()
            Return DALReply.FnRows(objCon.FnGetDataSet(strUnqID, "SELECT FndAltd, FnYr, EduAid, MdAid, Others, Remarks FROM HO_tFundPosition WHERE SlNo = @SlNo", "@SlNo", strSlNo))
        End Function

        ''' <summary>Saves the main table of the screen XML as a new fund position: "0" done, "-1" when SlNo is taken.</summary>
        Public Function FnInsertEduAid(ByVal strUnqID As String, ByVal strSlNo As String, ByVal strXMLDS As String) As String()
            Return DALReply.FnDone(FnInsert(strUnqID, strXMLDS, "FPSno")(0) = "-1", "0", "-1")
        End Function

        ''' <summary>Writes the main table of the screen XML over fund position SlNo: "0" done, "-1" when there is none.</summary>
        Public Function FnUpEduAid(ByVal strUnqID As String, ByVal strSlNo As String, ByVal strXMLDS As String) As String()
            Return DALReply.FnDone(FnModify(strUnqID, strSlNo, strXMLDS)(0) = "-1", "0", "-1")
        End Function

        ''' <summary>Marks fund position SlNo approved: "0" done, "-1" when there is none.</summary>
        Public Function FnApproveFundPosition(ByVal strUnqID As String, ByVal strSlNo As String, ByVal strXMLDS As String) As String()
            Return DALReply.FnDone(FnSetApprove(strUnqID, strSlNo, "Y") > 0, "0", "-1")
        End Function

        ''' <summary>Marks fund position SlNo rejected: "0" done, "-1" when there is none.</summary>
        Public Function FnRejectFundposition(ByVal strUnqID As String, ByVal strSlNo As String, ByVal strXMLDS As String) As String()
            Return DALReply.FnDone(FnSetApprove(strUnqID, strSlNo, "R") > 0, "0", "-1")
        End Function

        ''' <summary>Deletes fund position SlNo: "0" done, "-1" when there is none.</summary>
        Public Function FnDeleteFundPosition(ByVal strUnqID As String, ByVal strSlNo As String, ByVal strTransferCode As String) As String()
            Return DALReply.FnDone(FnDelete(strUnqID, strSlNo) > 0, "0", "-1")
        End Function
    End Class
End Namespace
