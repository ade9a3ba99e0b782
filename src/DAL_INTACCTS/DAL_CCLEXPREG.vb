Namespace DAL_INTACCTS
    ''' <summary>
    ''' Cash credit limit expiry register (CRT_tCClimitExpReg, keyed on SI_No). Saving answers "-1"
    ''' when done; modify, approve, reject and delete answer "0" when done and "-1" when no record
    ''' matched, which the screen shows as E001.
    ''' </summary>
    Public Class DAL_CCLEXPREG
        Inherits DAL_CreditRegister

        Public Sub New()
            MyBase.New("CRT_tCClimitExpReg", "SI_No")
        End Sub

        ''' <summary>"-1" when added, "0" when the SI_No is taken already.</summary>
        Public Function FunCRT_sInsCClimitExpReg(ByVal strXml As String, ByVal strUnqID As String) As String()
            Return FnInsert(strUnqID, strXml, "SINOCLER")
        End Function

        Public Function FuncCRT_smodCClimitExpReg(ByVal strXml As String, ByVal strUnqID As String) As String()
            Return FnErrResult(FnModifyXml(strUnqID, strXml))
        End Function

        Public Function ApproveCCExpiry(ByVal strUnqID As String, ByVal strSlNo As String, ByVal strXml As String) As String()
            Return FnErrResult(FnSetApprove(strUnqID, strSlNo, "Y"))
        End Function

        Public Function FnRejectCCExpiry(ByVal strUnqID As String, ByVal strSlNo As String, ByVal strXml As String) As String()
            Return FnErrResult(FnSetApprove(strUnqID, strSlNo, "R"))
        End Function

        Public Function FnDeleteCCExpiry(ByVal strUnqID As String, ByVal strSlNo As String, ByVal strMsgID As String) As String()
            Return FnErrResult(FnDelete(strUnqID, strSlNo))
        End Function

        Public Function FnWhetherForModifyCCExpiry(ByVal strUnqID As String, ByVal strSlNo As String) As String
            Return FnModifiable(strUnqID, strSlNo)
        End Function

        ''' <summary>"-1" when the SI_No exists, "0" when not.</summary>
        Public Function FnIDCheckCCExpiry(ByVal strUnqID As String, ByVal strSlNo As String) As String
            Return FnExists(strUnqID, strSlNo)
        End Function

        Public Function FuncCRT_sModViewCClimitExpReg(ByVal strUnqID As String, ByVal strSlNo As String, ByVal AllowOverride As Boolean) As String()
            Return FnSelect(strUnqID, strSlNo)
        End Function
    End Class
End Namespace
