Namespace DAL_INTACCTS
    ''' <summary>
    ''' SARFAESI permission register (CRT_tSARFPERREG, keyed on SI_No). Saving and modifying answer
    ''' "-1" when done; approval answers "0" when done and "-1" when no record matched (shown as E001).
    ''' </summary>
    Public Class DAL_SARPERREG
        Inherits DAL_CreditRegister

        Public Sub New()
            MyBase.New("CRT_tSARFPERREG", "SI_No")
        End Sub

        ''' <summary>True when the branch id on the screen is a known branch (else the screen shows V012).</summary>
        Public Function bdp_FnIsValidBrId(ByVal strUnqID As String, ByVal strBrID As String, ByVal strOprBrID As String, ByVal strMnuID As String) As Boolean
            Return FnBranchKnown(strUnqID, strBrID)
        End Function

        ''' <summary>The product id of the product named on the screen (by id or name), "" when there is none (V009).</summary>
        Public Function FnChkProductID_VAL(ByVal strUnqID As String, ByVal strProduct As String) As String
            Dim objPrdID As Object = objCon.FnExecScalar(strUnqID, "SELECT PrdID FROM GEN_tProduct WHERE PrdID = @Prd OR PrdDesc = @Prd", "@Prd", strProduct)
            Return If(objPrdID Is Nothing OrElse IsDBNull(objPrdID), "", CStr(objPrdID))
        End Function

        Public Function FunCRT_sInsSARFPERREG(ByVal strXml As String, ByVal strUnqID As String) As String()
            Return FnAdd(strUnqID, strXml, "SINOSPR")
        End Function

        Public Function FuncCRT_smodSARFPERREG(ByVal strXml As String, ByVal strUnqID As String) As String()
            Return FnModifyXml(strUnqID, strXml)
        End Function

        Public Function FnApprovesarperreg(ByVal strUnqID As String, ByVal strSlNo As String, ByVal strXml As String) As String()
            Return FnErrResult(FnSetApprove(strUnqID, strSlNo, "Y"))
        End Function

        ''' <summary>"-1" when the record may be modified; "0" when it does not exist (V015) or was rejected.</summary>
        Public Function FuncSAM_sInterest_Chk(ByVal strUnqID As String, ByVal strSlNo As String) As String()
            Return FnResult(FnModifiable(strUnqID, strSlNo))
        End Function

        Public Function FuncCRT_sModViewSARFPERREG(ByVal strUnqID As String, ByVal strSlNo As String, ByVal AllowOverride As Boolean) As String()
            Return FnSelect(strUnqID, strSlNo)
        End Function

        Public Function FuncCRT_sViewSSARFPERREG(ByVal strUnqID As String, ByVal strSlNo As String, ByVal AllowOverride As Boolean) As String()
            Return FnSelect(strUnqID, strSlNo)
        End Function
    End Class
End Namespace
