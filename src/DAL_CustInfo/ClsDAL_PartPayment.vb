Namespace DAL_CustInfo
    ''' <summary>
    ''' Part payments (INT_tPartPayment, keyed on LedgerNo; the screen's first table). Creation and
    ''' modification answer "-1" when done; approve, reject and delete answer "0" when done and "-1"
    ''' when no record matched, which the screen shows as E001.
    ''' </summary>
    Public Class ClsDAL_PartPayment
        Inherits WELNONO.DAL_INTACCTS.DAL_CreditRegister

        Public Sub New()
            MyBase.New("INT_tPartPayment", "LedgerNo")
        End Sub

        ''' <summary>"-1" when added, "0" when the ledger number is taken already.</summary>
        Public Function FuncHO_sMasterCreation(ByVal strUnqID As String, ByVal strCrtdBy As String, ByVal strXml As String, ByVal strErrMsg As String, ByVal strSchema As String) As String()
            Return FnInsert(strUnqID, strXml, "PP")
        End Function

        ''' <summary>"-1" when modified, "0" when there is no such ledger number.</summary>
        Public Function FuncHO_sMasterModification(ByVal strUnqID As String, ByVal strCrtdBy As String, ByVal strXml As String, ByVal strErrMsg As String, ByVal strSchema As String) As String()
            Return FnModifyXml(strUnqID, strXml)
        End Function

        Public Function ApprovePartPay(ByVal strUnqID As String, ByVal strLedgerNo As String, ByVal strXml As String) As String()
            Return FnErrResult(FnSetApprove(strUnqID, strLedgerNo, "Y"))
        End Function

        Public Function FnRejectPartPay(ByVal strUnqID As String, ByVal strLedgerNo As String, ByVal strXml As String) As String()
            Return FnErrResult(FnSetApprove(strUnqID, strLedgerNo, "R"))
        End Function

        Public Function FnDeleteFilePay(ByVal strUnqID As String, ByVal strLedgerNo As String, ByVal strTable As String) As String()
            Return FnErrResult(FnDelete(strUnqID, strLedgerNo))
        End Function

        Public Function FnWhterFrModifyPartInt(ByVal strUnqID As String, ByVal strLedgerNo As String) As String
            Return FnModifiable(strUnqID, strLedgerNo)
        End Function

        ''' <summary>"-1" when the ledger number exists, "0" when not.</summary>
        Public Function FnIDCheckPartPay(ByVal strUnqID As String, ByVal strLedgerNo As String) As String
            Return FnExists(strUnqID, strLedgerNo)
        End Function

        Public Function FuncHO_sSelPartPayment(ByVal strUnqID As String, ByVal strLedgerNo As String, ByVal AllowOverride As Boolean) As String()
            Return FnSelect(strUnqID, strLedgerNo)
        End Function
    End Class
End Namespace
