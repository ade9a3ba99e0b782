Namespace DAL_INTACCTS
    ''' <summary>
    ''' The register of sanctions after permission from head office, CRT_tSanctionafterPermissionFromHO,
    ''' keyed by SI_No. Modify and approve answer "0" when done and "-1" when there is no such entry,
    ''' which the screen reports as E001. Both take the key from the record XML.
    ''' </summary>
    Public Class DAL_SanAftPerHo
        Inherits DAL_BranchRegister

        Public Sub New()
            MyBase.New("CRT_tSanctionafterPermissionFromHO", "SI_No")
        End Sub

        Public Function FunCRT_sInsSanPerFromHO(ByVal strXml As String, ByVal strUnqID As String) As String()
            Return FnAdd(strUnqID, strXml, "SlNoSap")
        End Function

        Public Function FuncCRT_smodSanctionafterPermissionFromHO(ByVal strXml As String, ByVal strUnqID As String) As String()
            Return FnModifyByXml(strUnqID, strXml)
        End Function

        ''' <summary>"-1" when the entry exists; "0" blocks modification with V015.</summary>
        Public Function FuncSAM_sCleaRegProposal_Chk(ByVal strUnqID As String, ByVal strSINo As String) As String()
            Return FnResult(FnExists(strUnqID, strSINo))
        End Function

        Public Function FuncCRT_sModViewSanPerFromHO(ByVal strUnqID As String, ByVal strSINo As String, ByVal AllowOverride As Boolean) As String()
            Return FnSelect(strUnqID, strSINo)
        End Function

        Public Function FuncCRT_sViewSSanPerFromHO(ByVal strUnqID As String, ByVal strSINo As String, ByVal AllowOverride As Boolean) As String()
            Return FnSelect(strUnqID, strSINo)
        End Function
    End Class
End Namespace
