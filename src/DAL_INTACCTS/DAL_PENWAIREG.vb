Namespace DAL_INTACCTS
    ''' <summary>
    ''' Penalty waiver register (CRT_tPenWaiReg, keyed on SI_No). Every write answers "0" when done
    ''' and "-1" when it could not be done (key taken, or no record matched), which the screen shows
    ''' as E001.
    ''' </summary>
    Public Class DAL_PENWAIREG
        Inherits DAL_CreditRegister

        Public Sub New()
            MyBase.New("CRT_tPenWaiReg", "SI_No")
        End Sub

        Public Function FunCRT_sInsPenWaiReg(ByVal strXml As String, ByVal strUnqID As String) As String()
            Return FnErrResult(FnInsert(strUnqID, strXml, "SINOPWR"))
        End Function

        Public Function FuncCRT_sModPenWaiReg(ByVal strXml As String, ByVal strUnqID As String) As String()
            Return FnErrResult(FnModifyXml(strUnqID, strXml))
        End Function

        Public Function ApprovePenalty(ByVal strUnqID As String, ByVal strSlNo As String, ByVal strXml As String) As String()
            Return FnErrResult(FnSetApprove(strUnqID, strSlNo, "Y"))
        End Function

        Public Function FnRejectPenalty(ByVal strUnqID As String, ByVal strSlNo As String, ByVal strXml As String) As String()
            Return FnErrResult(FnSetApprove(strUnqID, strSlNo, "R"))
        End Function

        Public Function FnDeletePenalty(ByVal strUnqID As String, ByVal strSlNo As String, ByVal strHist As String) As String()
            Return FnErrResult(FnDelete(strUnqID, strSlNo))
        End Function

        Public Function FnWhetherForModifyPenalty(ByVal strUnqID As String, ByVal strSlNo As String) As String
            Return FnModifiable(strUnqID, strSlNo)
        End Function

        ''' <summary>"-1" when the SI_No exists, "0" when not.</summary>
        Public Function FnIDCheckPenalty(ByVal strUnqID As String, ByVal strSlNo As String) As String
            Return FnExists(strUnqID, strSlNo)
        End Function

        Public Function FuncCRT_sModViewPenWaiReg(ByVal strUnqID As String, ByVal strSlNo As String, ByVal AllowOverride As Boolean) As String()
            Return FnSelect(strUnqID, strSlNo)
        End Function
    End Class
End Namespace
