Namespace DAL_INTACCTS
    ''' <summary>
    ''' Clearance register of proposals (CRT_tCleaRegProposal, keyed on SI_No). Saving answers "-1"
    ''' when done; modification and approval answer "0" when done and "-1" when no record matched.
    ''' </summary>
    Public Class DAL_CLEAREGPRO
        Inherits DAL_CreditRegister

        Public Sub New()
            MyBase.New("CRT_tCleaRegProposal", "SI_No")
        End Sub

        Public Function FunCRT_sInsCleaRegProposal(ByVal strXml As String, ByVal strUnqID As String) As String()
            Return FnAdd(strUnqID, strXml, "SINOCRP1")
        End Function

        Public Function FuncCRT_smodCleaRegProposal(ByVal strXml As String, ByVal strUnqID As String) As String()
            Return FnErrResult(FnModifyXml(strUnqID, strXml))
        End Function

        Public Function FnApproveEduAid(ByVal strUnqID As String, ByVal strSlNo As String, ByVal strXml As String) As String()
            Return FnErrResult(FnSetApprove(strUnqID, strSlNo, "Y"))
        End Function

        ''' <summary>"-1" when the record may be modified; "0" when it does not exist (V015) or was rejected.</summary>
        Public Function FuncSAM_sCleaRegProposal_Chk(ByVal strUnqID As String, ByVal strSlNo As String) As String()
            Return FnResult(FnModifiable(strUnqID, strSlNo))
        End Function

        Public Function FuncCRT_sModViewCleaRegProposal(ByVal strUnqID As String, ByVal strSlNo As String, ByVal AllowOverride As Boolean) As String()
            Return FnSelect(strUnqID, strSlNo)
        End Function

        Public Function FuncCRT_sViewSCleaRegProposal(ByVal strUnqID As String, ByVal strSlNo As String, ByVal AllowOverride As Boolean) As String()
            Return FnSelect(strUnqID, strSlNo)
        End Function
    End Class
End Namespace
