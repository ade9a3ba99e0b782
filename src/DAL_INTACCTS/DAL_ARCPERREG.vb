Namespace DAL_INTACCTS
    ''' <summary>
    ''' ARC permission register (CRT_tARCPerReg, keyed on SI_No). Saving answers "-1" when done;
    ''' modify, approve, reject and delete answer "0" when done and "-1" when no record matched,
    ''' which the screen shows as E001.
    ''' </summary>
    Public Class DAL_ARCPERREG
        Inherits DAL_CreditRegister

        Public Sub New()
            MyBase.New("CRT_tARCPerReg", "SI_No")
        End Sub

        ''' <summary>"-1" when added, "0" when the SI_No is taken already.</summary>
        Public Function FunCRT_sInsARCPerReg(ByVal strXml As String, ByVal strUnqID As String) As String()
            Return FnInsert(strUnqID, strXml, "SINOARC")
        End Function

        Public Function FuncCRT_smodARCPerReg(ByVal strXml As String, ByVal strUnqID As String) As String()
            Return FnErrResult(FnModifyXml(strUnqID, strXml))
        End Function

        Public Function ApproveARCReg(ByVal strUnqID As String, ByVal strSlNo As String, ByVal strXml As String) As String()
            Return FnErrResult(FnSetApprove(strUnqID, strSlNo, "Y"))
        End Function

        Public Function FnRejectARCReg(ByVal strUnqID As String, ByVal strSlNo As String, ByVal strXml As String) As String()
            Return FnErrResult(FnSetApprove(strUnqID, strSlNo, "R"))
        End Function

        Public Function FnDeleteARCReg(ByVal strUnqID As String, ByVal strSlNo As String, ByVal strTable As String) As String()
            Return FnErrResult(FnDelete(strUnqID, strSlNo))
        End Function

        Public Function FnWhterFrModifyARCReg(ByVal strUnqID As String, ByVal strSlNo As String) As String
            Return FnModifiable(strUnqID, strSlNo)
        End Function

        ''' <summary>"-1" when the SI_No exists, "0" when not.</summary>
        Public Function FnIDCheckARCReg(ByVal strUnqID As String, ByVal strSlNo As String) As String
            Return FnExists(strUnqID, strSlNo)
        End Function

        Public Function FuncCRT_sModViewARCPerReg(ByVal strUnqID As String, ByVal strSlNo As String, ByVal strXml As String) As String()
            Return FnSelect(strUnqID, strSlNo)
        End Function

        Public Function FuncCRT_sViewSARCPerReg(ByVal strUnqID As String, ByVal strSlNo As String, ByVal strXml As String) As String()
            Return FnSelect(strUnqID, strSlNo)
        End Function
    End Class
End Namespace
