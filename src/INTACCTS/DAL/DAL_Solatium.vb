Namespace INTACCTS.DAL
    ''' <summary>
    ''' Solatium register (INT_tSolatium, numbers from sequence SolSno). Saves answer "-1" when
    ''' done; approval, rejection and deletion answer "0" when done, "-1" when not (E001).
    ''' </summary>
    Public Class DAL_Solatium
        Inherits DAL_WelfareRecord

        Public Sub New()
            MyBase.New("INT_tSolatium", "SolSno")
        End Sub

        ''' <summary>"-1" saved (P020), "0" number already used.</summary>
        Public Function FnInsertSolatium(ByVal strUnqID As String, ByVal strSlNo As String, ByVal strXML As String) As String()
            Return FnRet(FnInsertRec(strUnqID, strSlNo, strXML), "-1")
        End Function

        ''' <summary>"-1" modified, "0" no such record.</summary>
        Public Function FnUpSolatium(ByVal strUnqID As String, ByVal strSlNo As String, ByVal strXML As String) As String()
            Return FnRet(FnUpdateRec(strUnqID, strSlNo, strXML), "-1")
        End Function

        ''' <summary>"0" approved (P003); the entries queued under the screen (strScrID) are removed.</summary>
        Public Function FnApproveSolatium(ByVal strUnqID As String, ByVal strSlNo As String, ByVal strXML As String, ByVal strScrID As String) As String()
            Return FnRet(FnSetStatus(strUnqID, strSlNo, "Y", strScrID), "0")
        End Function

        ''' <summary>"0" rejected (P004); the entries queued under the screen (strScrID) are removed.</summary>
        Public Function FnRejectSolatium(ByVal strUnqID As String, ByVal strSlNo As String, ByVal strXML As String, ByVal strScrID As String) As String()
            Return FnRet(FnSetStatus(strUnqID, strSlNo, "R", strScrID), "0")
        End Function

        ''' <summary>"0" deleted (P002), "-1" no such record (E001).</summary>
        Public Function FnDeleteSolatium(ByVal strUnqID As String, ByVal strSlNo As String, Optional ByVal strPkValue As String = "") As String()
            Return FnRet(FnDeleteRec(strUnqID, strSlNo), "0")
        End Function

        ''' <summary>"-1" and the record's XML, "0" when there is none.</summary>
        Public Function FnFtchSolatium(ByVal strUnqID As String, ByVal strSlNo As String) As String()
            Return FnFetchRec(strUnqID, strSlNo)
        End Function

        ''' <summary>"-1" the record is approved and may be viewed, "0" not (P019).</summary>
        Public Function FnWherApprViewSolatium(ByVal strUnqID As String, ByVal strSlNo As String, Optional ByVal strWhereVal As String = "") As String
            Return FnCanView(strUnqID, strSlNo)
        End Function

        ''' <summary>"-1" the record may be modified, "0" not (V194).</summary>
        Public Function FnWherForModSolatium(ByVal strUnqID As String, ByVal strSlNo As String, Optional ByVal strWhereVal As String = "") As String
            Return FnCanModify(strUnqID, strSlNo)
        End Function
    End Class
End Namespace
