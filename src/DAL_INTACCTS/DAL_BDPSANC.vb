Namespace DAL_INTACCTS
    ''' <summary>
    ''' BDP sanction register (CRT_tBDPSanction, keyed on SI_No). Saving and modifying answer "-1"
    ''' when done; approval answers "0" when done and "-1" when no record matched (shown as E001).
    ''' </summary>
    Public Class DAL_BDPSANC
        Inherits DAL_CreditRegister

        Public Sub New()
            MyBase.New("CRT_tBDPSanction", "SI_No")
        End Sub

        ''' <summary>True when the branch name typed on the screen is a known branch (else the screen shows V012).</summary>
        Public Function bdp_FnIsValidBrId(ByVal strUnqID As String, ByVal strBrName As String, ByVal strOprBrID As String, ByVal strMnuID As String) As Boolean
            Return FnBranchKnown(strUnqID, strBrName)
        End Function

        Public Function FunCRT_sInsBDPSanction(ByVal strXml As String, ByVal strUnqID As String) As String()
            Return FnAdd(strUnqID, strXml, "BDPS001")
        End Function

        Public Function FuncCRT_smodBDPSanction(ByVal strXml As String, ByVal strUnqID As String) As String()
            Return FnModifyXml(strUnqID, strXml)
        End Function

        Public Function FnApprovepdcsanc(ByVal strUnqID As String, ByVal strSlNo As String, ByVal strXml As String) As String()
            Return FnErrResult(FnSetApprove(strUnqID, strSlNo, "Y"))
        End Function

        ''' <summary>"-1" when the record may be modified; "0" when it does not exist (V015) or was rejected.</summary>
        Public Function FuncSAM_bdpsanc_Chk(ByVal strUnqID As String, ByVal strSlNo As String) As String()
            Return FnResult(FnModifiable(strUnqID, strSlNo))
        End Function

        Public Function FuncCRT_sViewModBDPSanction(ByVal strUnqID As String, ByVal strSlNo As String, ByVal AllowOverride As Boolean) As String()
            Return FnSelect(strUnqID, strSlNo)
        End Function

        Public Function FuncCRT_sViewSBDPSanction(ByVal strUnqID As String, ByVal strSlNo As String, ByVal AllowOverride As Boolean) As String()
            Return FnSelect(strUnqID, strSlNo)
        End Function
    End Class
End Namespace
