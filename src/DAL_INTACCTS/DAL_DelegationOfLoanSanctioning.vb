Namespace DAL_INTACCTS
    ''' <summary>
    ''' Sanctioning powers delegated to branch heads, INT_tDelegationOfLoanSanctioning, keyed by SlNo;
    ''' the screen sends the record in TBLCONTROL as its first table. Create and modify answer "-1"
    ''' when done. Approve, reject and delete answer "0" when done and "-1" when there is no such
    ''' entry, which the screen reports as E001 and rolls back.
    ''' </summary>
    Public Class DAL_DelegationOfLoanSanctioning
        Inherits DAL_CreditRegister

        Public Sub New()
            MyBase.New("INT_tDelegationOfLoanSanctioning", "SlNo")
        End Sub

        Public Function FuncINT_sDelegatioOfLoanSanctioning(ByVal strXml As String, ByVal strSlNo As String, ByVal strUnqID As String) As String()
            Return FnInsert(strUnqID, strXml, "SINODEL")
        End Function

        Public Function FuncINT_sModDelegatioOfLoanSanctioning(ByVal strUnqID As String, ByVal strSlNo As String, ByVal strXml As String) As String()
            Return FnModify(strUnqID, strSlNo, strXml)
        End Function

        Public Function FnHO_sApproveDelegatioOfLoanSanctioning(ByVal strUnqID As String, ByVal strSlNo As String, ByVal strXml As String) As String()
            Return FnFailFlag(FnSetApprove(strUnqID, strSlNo, "Y") > 0)
        End Function

        Public Function HO_sRejectDelegatioOfLoanSanctioning(ByVal strUnqID As String, ByVal strSlNo As String, ByVal strXml As String) As String()
            Return FnFailFlag(FnSetApprove(strUnqID, strSlNo, "R") > 0)
        End Function

        Public Function FnHO_sDeleteDelegationLoanSanction(ByVal strUnqID As String, ByVal strSlNo As String, ByVal strXml As String) As String()
            Return FnFailFlag(FnDelete(strUnqID, strSlNo) > 0)
        End Function

        Public Function FuncINT_sSELDelegatioOfLoanSanctioning(ByVal strUnqID As String, ByVal strSlNo As String, ByVal AllowOverride As Boolean) As String()
            Return FnSelect(strUnqID, strSlNo)
        End Function

        Public Function FuncINT_sViewDelegatioOfLoanSanctioning(ByVal strUnqID As String, ByVal strSlNo As String, ByVal AllowOverride As Boolean) As String()
            Return FnSelect(strUnqID, strSlNo)
        End Function

        ''' <summary>
        ''' "-1" with the branch head's name (EmpLName), cadre (Desgn) and joining date (DOJ) as table "Table": one row
        ''' for a branch of GEN_tBranch, its fields empty when the branch has no head recorded.
        ''' </summary>
        Public Function FnGetDescDelegation(ByVal strUnqID As String, ByVal strBrID As String) As String()
            Dim ds As DataSet = objCon.FnGetDataSet(strUnqID, "SELECT IFNULL(h.EmpLName, '') AS EmpLName, IFNULL(h.Desgn, '') AS Desgn, IFNULL(h.DOJ, '') AS DOJ FROM GEN_tBranch b LEFT JOIN INT_tBrHead h ON h.BrID = b.BrID WHERE b.BrID = @BrID", "@BrID", strBrID)
            Return New String() {"-1", ds.GetXml(), ""}
        End Function
    End Class
End Namespace
