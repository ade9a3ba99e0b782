Namespace INTACCTS.DAL
    ''' <summary>
    ''' Medical aid register (INT_tMedicalAid, numbers from sequence MedSno). Saves answer "-1"
    ''' when done; approval, rejection and deletion answer "0" when done, "-1" when not (E001).
    ''' </summary>
    Public Class DAL_MedicalAid
        Inherits DAL_WelfareRecord

        Public Sub New()
            MyBase.New("INT_tMedicalAid", "MedSno")
        End Sub

        ''' <summary>True when the record's branch is a known branch (else V012).</summary>
        Public Function bdp_FnIsValidBrId(ByVal strUnqID As String, ByVal strBrID As String, ByVal strOprBrID As String, ByVal strMnuID As String) As Boolean
            Return FnIsBranch(strUnqID, strBrID)
        End Function

        ''' <summary>"-1" saved (P020), "0" number already used.</summary>
        Public Function FnInsertMedAid(ByVal strUnqID As String, ByVal strSlNo As String, ByVal strXML As String) As String()
            Return FnRet(FnInsertRec(strUnqID, strSlNo, strXML), "-1")
        End Function

        ''' <summary>"-1" modified, "0" no such record.</summary>
        Public Function FnUpMedAid(ByVal strUnqID As String, ByVal strSlNo As String, ByVal strXML As String) As String()
            Return FnRet(FnUpdateRec(strUnqID, strSlNo, strXML), "-1")
        End Function

        ''' <summary>"0" approved (P003); the entries queued under the parent screen are removed.</summary>
        Public Function FnApproveMedAid(ByVal strUnqID As String, ByVal strSlNo As String, ByVal strXML As String, ByVal strPrntScrID As String) As String()
            Return FnRet(FnSetStatus(strUnqID, strSlNo, "Y", strPrntScrID), "0")
        End Function

        ''' <summary>"0" rejected (P004); the entries queued under the parent screen are removed.</summary>
        Public Function FnRejectMedAid(ByVal strUnqID As String, ByVal strSlNo As String, ByVal strXML As String, ByVal strPrntScrID As String) As String()
            Return FnRet(FnSetStatus(strUnqID, strSlNo, "R", strPrntScrID), "0")
        End Function

        ''' <summary>"0" deleted (P002), "-1" no such record (E001).</summary>
        Public Function FnDeleteMedAd(ByVal strUnqID As String, ByVal strSlNo As String, Optional ByVal strXML As String = "") As String()
            Return FnRet(FnDeleteRec(strUnqID, strSlNo), "0")
        End Function

        ''' <summary>"-1" and the record's XML, "0" when there is none.</summary>
        Public Function FnFtchMedAid(ByVal strUnqID As String, ByVal strSlNo As String) As String()
            Return FnFetchRec(strUnqID, strSlNo)
        End Function

        ''' <summary>"-1" the record is approved and may be viewed, "0" not (P019).</summary>
        Public Function FnWherApprViewMedAid(ByVal strUnqID As String, ByVal strSlNo As String, Optional ByVal strRet As String = "") As String
            Return FnCanView(strUnqID, strSlNo)
        End Function

        ''' <summary>"-1" the record may be modified, "0" not (V194).</summary>
        Public Function FnWherForModMedAid(ByVal strUnqID As String, ByVal strSlNo As String, Optional ByVal strRet As String = "") As String
            Return FnCanModify(strUnqID, strSlNo)
        End Function
    End Class
End Namespace
