Namespace INTACCTS.DAL
    ''' <summary>
    ''' Education loan register (INT_tEducationLoan, numbers from sequence ElnSno). Its screen
    ''' reads "-1" from every write as failure (E001) and anything else as done.
    ''' </summary>
    Public Class DAL_Educationlon
        Inherits DAL_WelfareRecord

        Public Sub New()
            MyBase.New("INT_tEducationLoan", "ElnSno")
        End Sub

        ''' <summary>True when the record's branch is a known branch (else V012).</summary>
        Public Function bdp_FnIsValidBrId(ByVal strUnqID As String, ByVal strBrID As String, ByVal strOprBrID As String, ByVal strMnuID As String) As Boolean
            Return FnIsBranch(strUnqID, strBrID)
        End Function

        ''' <summary>"0" saved (P006), "-1" number already used (E001).</summary>
        Public Function FnInsertEduAid(ByVal strUnqID As String, ByVal strSlNo As String, ByVal strXML As String) As String()
            Return FnRet(FnInsertRec(strUnqID, strSlNo, strXML), "0")
        End Function

        ''' <summary>"0" modified (P001), "-1" no such record (E001).</summary>
        Public Function FnUpEduAid(ByVal strUnqID As String, ByVal strSlNo As String, ByVal strXML As String) As String()
            Return FnRet(FnUpdateRec(strUnqID, strSlNo, strXML), "0")
        End Function

        ''' <summary>"0" approved (P003), "-1" nothing waits for approval (E001).</summary>
        Public Function FnApproveEduLoan(ByVal strUnqID As String, ByVal strSlNo As String, ByVal strXML As String) As String()
            Return FnRet(FnSetStatus(strUnqID, strSlNo, "Y"), "0")
        End Function

        ''' <summary>"0" rejected (P004), "-1" nothing waits for approval (E001).</summary>
        Public Function FnRejectEduLoan(ByVal strUnqID As String, ByVal strSlNo As String, ByVal strXML As String) As String()
            Return FnRet(FnSetStatus(strUnqID, strSlNo, "R"), "0")
        End Function

        ''' <summary>"0" deleted (P002), "-1" no such record (E001).</summary>
        Public Function FnDeleteEduLoan(ByVal strUnqID As String, ByVal strSlNo As String, Optional ByVal strRetXml As String = "") As String()
            Return FnRet(FnDeleteRec(strUnqID, strSlNo), "0")
        End Function

        ''' <summary>"-1" and the record's XML, "0" when there is none.</summary>
        Public Function FnFtchEduAid(ByVal strUnqID As String, ByVal strSlNo As String) As String()
            Return FnFetchRec(strUnqID, strSlNo)
        End Function

        ''' <summary>"-1" the record may be viewed, "0" not (P019).</summary>
        Public Function FnIDCheckEduLoan(ByVal strUnqID As String, ByVal strSlNo As String, Optional ByVal strId As String = "") As String
            Return FnCanView(strUnqID, strSlNo)
        End Function

        ''' <summary>"-1" the record may be modified, "0" not (V194).</summary>
        Public Function FnWhterFrModifyEduLoan(ByVal strUnqID As String, ByVal strSlNo As String, Optional ByVal strId As String = "") As String
            Return FnCanModify(strUnqID, strSlNo)
        End Function
    End Class
End Namespace
