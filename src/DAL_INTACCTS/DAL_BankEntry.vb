Namespace DAL_INTACCTS
    ''' <summary>
    ''' Bank master (INT_tBankMst), one entry per BankCode, written from TBLCONTROL. Create and modify
    ''' answer "-1" when done. Approve, reject and delete answer "0" when done and "-1" when there is
    ''' no such bank, which OM_BankEntry reports as E001.
    ''' </summary>
    Public Class DAL_BankEntry
        Inherits DAL_CtlRegister

        Public Sub New()
            MyBase.New("INT_tBankMst", "BankCode")
        End Sub

        Public Function FunINT_sBankMst(ByVal strXml As String, ByVal strUnqID As String) As String()
            Return FnInsert(strUnqID, FnCtlXml(strXml))
        End Function

        Public Function FuncINT_sModBankMst(ByVal strXml As String, ByVal BnkID As String, ByVal strUnqID As String) As String()
            Return FnModify(strUnqID, BnkID, FnCtlXml(strXml))
        End Function

        Public Function FnHO_sApproveBankMst(ByVal strUnqID As String, ByVal BnkID As String, ByVal strXml As String) As String()
            Return FnResult(If(FnSetApprove(strUnqID, BnkID, "Y") > 0, "0", "-1"))
        End Function

        Public Function HO_sRejectBankMst(ByVal strUnqID As String, ByVal BnkID As String, ByVal strXml As String) As String()
            Return FnResult(If(FnSetApprove(strUnqID, BnkID, "R") > 0, "0", "-1"))
        End Function

        Public Function FnDeleteBankMst(ByVal strUnqID As String, ByVal BnkID As String, ByVal strXml As String) As String()
            Return FnResult(If(FnDelete(strUnqID, BnkID) > 0, "0", "-1"))
        End Function

        ''' <summary>"-1" when the bank exists and may be opened for modify, else "0".</summary>
        Public Function FnWhetherForModifyBankMst(ByVal strUnqID As String, ByVal BnkID As String, ByVal strFetchValue As String) As String
            Return FnExists(strUnqID, BnkID)
        End Function

        ''' <summary>"-1" when the bank exists and may be viewed, else "0".</summary>
        Public Function FnIDChk_ForViewBankMst(ByVal strUnqID As String, ByVal BnkID As String, ByVal strRet As String) As String
            Return FnExists(strUnqID, BnkID)
        End Function

        ''' <summary>"-1" and the bank (table "Table"), or "0" when there is none.</summary>
        Public Function FuncINT_sSelBankMst(ByVal strUnqID As String, ByVal BnkID As String, ByVal AllowOverride As Boolean) As String()
            Return FnSelect(strUnqID, BnkID)
        End Function
    End Class
End Namespace
