Namespace INTACCTS.DAL
    ''' <summary>
    ''' School uniforms aid register (INT_tUniforms, numbers from sequence UniSno). Saves answer
    ''' "-1" when done; approval, rejection and deletion answer "0" when done, "-1" when not (E001).
    ''' </summary>
    Public Class DAL_Uniforms
        Inherits DAL_WelfareRecord

        Public Sub New()
            MyBase.New("INT_tUniforms", "UniSno")
        End Sub

        ''' <summary>"-1" saved (P020), "0" number already used.</summary>
        Public Function FnInsertEduAid(ByVal strUnqID As String, ByVal strSlNo As String, ByVal strXML As String) As String()
            Return FnRet(FnInsertRec(strUnqID, strSlNo, strXML), "-1")
        End Function

        ''' <summary>"-1" modified, "0" no such record.</summary>
        Public Function FnUpEduAid(ByVal strUnqID As String, ByVal strSlNo As String, ByVal strXML As String) As String()
            Return FnRet(FnUpdateRec(strUnqID, strSlNo, strXML), "-1")
        End Function

        ''' <summary>"0" approved (P003), "-1" nothing waits for approval (E001).</summary>
        Public Function FnApproveUniform(ByVal strUnqID As String, ByVal strSlNo As String, ByVal strXML As String) As String()
            Return FnRet(FnSetStatus(strUnqID, strSlNo, "Y"), "0")
        End Function

        ''' <summary>"0" rejected (P004), "-1" nothing waits for approval (E001).</summary>
        Public Function FnRejectUniform(ByVal strUnqID As String, ByVal strSlNo As String, ByVal strXML As String) As String()
            Return FnRet(FnSetStatus(strUnqID, strSlNo, "R"), "0")
        End Function

        ''' <summary>"0" deleted (P002), "-1" no such record (E001).</summary>
        Public Function FnDeleteUniform(ByVal strUnqID As String, ByVal strSlNo As String, Optional ByVal strXML As String = "") As String()
            Return FnRet(FnDeleteRec(strUnqID, strSlNo), "0")
        End Function

        ''' <summary>"-1" and the record's XML, "0" when there is none.</summary>
        Public Function FnFtchUniform(ByVal strUnqID As String, ByVal strSlNo As String) As String()
            Return FnFetchRec(strUnqID, strSlNo)
        End Function

        ''' <summary>"-1" the record may be viewed, "0" not (P019).</summary>
        Public Function FnIDChk_ForViewUniform(ByVal strUnqID As String, ByVal strSlNo As String, Optional ByVal strChk As String = "") As String
            Return FnCanView(strUnqID, strSlNo)
        End Function

        ''' <summary>"-1" the record may be modified, "0" not (V194).</summary>
        Public Function FnWhetherForModifyUniform(ByVal strUnqID As String, ByVal strSlNo As String, Optional ByVal strChk As String = "") As String
            Return FnCanModify(strUnqID, strSlNo)
        End Function
    End Class
End Namespace
