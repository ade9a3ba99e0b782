Namespace DAL_INTACCTS
    ''' <summary>Loan-against-security rows in HO_tLoanOfSecurity, keyed by AcctID. Return codes follow what OM_LoanOfSecurity does with them.</summary>
    Public Class ClsDAL_LoanOfSecurity
        Inherits DALCommon.DAL_Register

        Public Sub New()
            MyBase.New("HO_tLoanOfSecurity", "AcctID")
        End Sub

        ''' <summary>"-1" when stored (P006); "0" when nothing was written (E001).</summary>
        Public Function FuncHO_sMasterCreation(ByVal strUnqID As String, ByVal strCrtdBy As String, ByVal strXml As String, ByVal strErrMsg As String, ByVal strSchema As String) As String()
            Return FnInsert(strUnqID, strXml, "LOS")
        End Function

        ''' <summary>"-1" when the entry was changed (P001); "0" when there was none (E001).</summary>
        Public Function FuncHO_sMasterModification(ByVal strUnqID As String, ByVal strCrtdBy As String, ByVal strXml As String, ByVal strErrMsg As String, ByVal strSchema As String) As String()
            Return FnModify(strUnqID, objTDll.FnXMLToDS(strXml).Tables(0).Rows(0)("AcctID"), strXml)
        End Function

        Public Function ApproveLoanSec(ByVal strUnqID As String, ByVal strAcctID As String, ByVal strXml As String) As String()
            Return FnResult(If(FnSetApprove(strUnqID, strAcctID, "Y") > 0, "0", "-1"))
        End Function

        Public Function FnRejectLoanSec(ByVal strUnqID As String, ByVal strAcctID As String, ByVal strXml As String) As String()
            Return FnResult(If(FnSetApprove(strUnqID, strAcctID, "R") > 0, "0", "-1"))
        End Function

        Public Function FnDeleteLonSec(ByVal strUnqID As String, ByVal strAcctID As String, ByVal svcno As String) As String()
            Return FnResult(If(FnDelete(strUnqID, strAcctID) > 0, "0", "-1"))
        End Function

        Public Function FnIDCheckLoanSec(ByVal strUnqID As String, ByVal strAcctID As String) As String
            Return FnExists(strUnqID, strAcctID)
        End Function

        Public Function FnWhterFrModifyLoanSec(ByVal strUnqID As String, ByVal strAcctID As String) As String
            Return FnExists(strUnqID, strAcctID)
        End Function

        Public Function FuncHO_sSelLoan(ByVal strUnqID As String, ByVal strAcctID As String, ByVal AllowOverride As Boolean) As String()
            Return FnSelect(strUnqID, strAcctID)
        End Function

        ''' <summary>"-1" with the address kept for the loan account (purpose LOS), "0" when it has none.</summary>
        Public Function FuncFetchAddLoanAdd(ByVal strUnqID As String, ByVal strAcctID As String, ByVal strKeyCol As String, ByVal strSubID As String) As String()
            Return New DAL_Address().FuncFetchAddDetail(strUnqID, strAcctID, "LOS", strSubID)
        End Function
    End Class
End Namespace
