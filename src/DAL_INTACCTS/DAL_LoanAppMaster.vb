Namespace DAL_INTACCTS
    ''' <summary>
    ''' The loan application register, CRT_tLoanAPPMaster, keyed by SI_No. Modify and approve answer "0"
    ''' when done and "-1" when there is no such entry, which the screen reports as E001. Both take the
    ''' key from the record XML.
    ''' </summary>
    Public Class DAL_LoanAppMaster
        Inherits DAL_CreditRegister

        Public Sub New()
            MyBase.New("CRT_tLoanAPPMaster", "SI_No")
        End Sub

        Public Function FunCRT_sLoanAPPMaster(ByVal strXml As String, ByVal strUnqID As String) As String()
            Return FnAdd(strUnqID, strXml, "SINOLAM")
        End Function

        Public Function FuncCRT_smodLoanAPPMaster(ByVal strXml As String, ByVal strUnqID As String) As String()
            Return FnModifyByXml(strUnqID, strXml)
        End Function

        Public Function FnApproveEduAid(ByVal strUnqID As String, ByVal strDispFld As String, ByVal strXml As String) As String()
            Return FnApproveByXml(strUnqID, strXml)
        End Function

        Public Function FuncCRT_sModViewLoanAPPMaster(ByVal strUnqID As String, ByVal strSINo As String, ByVal AllowOverride As Boolean) As String()
            Return FnSelect(strUnqID, strSINo)
        End Function

        Public Function FuncCRT_sViewSLoanAPPMaster(ByVal strUnqID As String, ByVal strSINo As String, ByVal AllowOverride As Boolean) As String()
            Return FnSelect(strUnqID, strSINo)
        End Function
    End Class
End Namespace
