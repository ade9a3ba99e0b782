Namespace DAL_INTACCTS
    ''' <summary>
    ''' File reviews of loans up to 15 lakhs (INT_tFileReviewupto15lakhs), keyed by SLNo and written
    ''' from TBLCONTROL, whose field names are the stored ones. Create, modify and approve answer
    ''' "-1" when done; reject and delete answer "0" when done and "-1" when the review does not
    ''' exist, which the screen reports as E001.
    ''' </summary>
    Public Class DAL_FileReviewupto15lakhs
        Inherits DAL_CtlRegister

        ''' <summary>
        ''' The same class under the name OM_FileReviewupto15lakhs reaches through its import of this
        ''' class.
        ''' </summary>
        Public Class DAL_FileReviewupto15lakhs
            Inherits Global.WELNONO.DAL_INTACCTS.DAL_FileReviewupto15lakhs
        End Class

        Public Sub New()
            MyBase.New("INT_tFileReviewupto15lakhs", "SLNo")
        End Sub

        Public Function FuncINT_sINSFileReviewupto15lakhs(ByVal strXml As String, ByVal strSlNo As String, ByVal strUnqID As String) As String()
            Return FnInsert(strUnqID, FnCtlXml(strXml, "SLNo", strSlNo), "SeirallNumber")
        End Function

        Public Function FnModFileReviewupto15lakhs(ByVal strUnqID As String, ByVal strSlNo As String, ByVal strXml As String) As String()
            Return FnModify(strUnqID, strSlNo, FnCtlXml(strXml))
        End Function

        Public Function FnApproveupto15lakhs(ByVal strUnqID As String, ByVal strSlNo As String, ByVal strXml As String) As String()
            Return FnResult(If(FnSetApprove(strUnqID, strSlNo, "Y") > 0, "-1", "0"))
        End Function

        Public Function FnRejectupto15lakhs(ByVal strUnqID As String, ByVal strSlNo As String, ByVal strXml As String) As String()
            Return FnResult(If(FnSetApprove(strUnqID, strSlNo, "R") > 0, "0", "-1"))
        End Function

        Public Function FnDeleteupto15lakhs(ByVal strUnqID As String, ByVal strSlNo As String, ByVal strXml As String) As String()
            Return FnResult(If(FnDelete(strUnqID, strSlNo) > 0, "0", "-1"))
        End Function

        ''' <summary>"-1" when the review exists and may be opened for modify, else "0".</summary>
        Public Function FnWhetherForModifyUpto15lakhs(ByVal strUnqID As String, ByVal strSlNo As String, ByVal strErrExcep As String) As String
            Return FnExists(strUnqID, strSlNo)
        End Function

        ''' <summary>"-1" when the review exists and may be viewed, else "0".</summary>
        Public Function FnIDChk_ForViewupto15lakhs(ByVal strUnqID As String, ByVal strSlNo As String, ByVal strMnuId As String) As String
            Return FnExists(strUnqID, strSlNo)
        End Function

        ''' <summary>"-1" and the review (table "Table"), or "0" when there is none.</summary>
        Public Function FuncINT_sSELFileReviewupto15lakhs(ByVal strUnqID As String, ByVal strSlNo As String, ByVal AllowOverride As Boolean) As String()
            Return FnSelect(strUnqID, strSlNo)
        End Function

        Public Function FuncINT_sViwFileReviewupto15lakhs(ByVal strUnqID As String, ByVal strSlNo As String, ByVal AllowOverride As Boolean) As String()
            Return FnSelect(strUnqID, strSlNo)
        End Function

        ''' <summary>The loan account details, as for the reviews above 15 lakhs.</summary>
        Public Function FnGetDescFld1(ByVal strUnqID As String, ByVal StrBrId As String, ByVal strPrdId As String, ByVal StrAcctId As String) As String()
            Return New DAL_FileReviewAbove15lakhs().FnGetDescFld1(strUnqID, StrBrId, strPrdId, StrAcctId)
        End Function
    End Class
End Namespace
