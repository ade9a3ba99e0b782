Namespace DAL_INTACCTS
    ''' <summary>
    ''' The rephasement register, CRT_tRephaseReg, keyed by SI_No. Create answers "-1" when done.
    ''' Modify, approve, reject and delete answer "0" when done and "-1" when there is no such
    ''' entry, which the screen reports as E001.
    ''' </summary>
    Public Class DAL_RephaseReg
        Inherits DAL_CreditRegister

        Public Sub New()
            MyBase.New("CRT_tRephaseReg", "SI_No")
        End Sub

        Public Function FunCRT_sInsRephaseReg(ByVal strNo As String, ByVal strXml As String, ByVal strUnqID As String) As String()
            Return FnInsert(strUnqID, strXml, "SINORREG")
        End Function

        Public Function FuncCRT_smodRephaseReg(ByVal strNo As String, ByVal strXml As String, ByVal strUnqID As String) As String()
            Return FnFailFlag(FnModify(strUnqID, strNo, strXml)(0) = "-1")
        End Function

        Public Function FnHO_sApproveRephaseReg(ByVal strUnqID As String, ByVal strNo As String, ByVal strXml As String) As String()
            Return FnFailFlag(FnSetApprove(strUnqID, strNo, "Y") > 0)
        End Function

        Public Function HO_sRejectRephaseReg(ByVal strUnqID As String, ByVal strNo As String, ByVal strXml As String) As String()
            Return FnFailFlag(FnSetApprove(strUnqID, strNo, "R") > 0)
        End Function

        Public Function FnHO_sDeleteRephaseReg(ByVal strUnqID As String, ByVal strNo As String, ByVal strXml As String) As String()
            Return FnFailFlag(FnDelete(strUnqID, strNo) > 0)
        End Function

        ''' <summary>"-1" lets the entry load for modification; "0" gives message V194.</summary>
        Public Function FnWhterFrModifyRephase(ByVal strUnqID As String, ByVal strNo As String) As String
            Return FnExists(strUnqID, strNo)
        End Function

        Public Function FuncCRT_sModViewRephaseReg(ByVal strUnqID As String, ByVal strNo As String, ByVal AllowOverride As Boolean) As String()
            Return FnSelect(strUnqID, strNo)
        End Function

        Public Function FuncCRT_sViewSRephaseReg(ByVal strUnqID As String, ByVal strNo As String, ByVal AllowOverride As Boolean) As String()
            Return FnSelect(strUnqID, strNo)
        End Function
    End Class
End Namespace
