Namespace INTACCTS.DAL
    ''' <summary>The account transaction ledger with the LON forms of its members, for screens that also post loan accounts (same ledger, same group key).</summary>
    Public Class DAL_BoTransaction
        Inherits DAL_AcctTransaction

        ''' <summary>
        ''' Passes its arguments on unchanged and in the same order, so LON screens share the same
        ''' group lookup as the base ledger.
        ''' </summary>
        Public Function Func_LON_sFetchRecdStat(ByVal strUnqID As String, ByVal strOprBrID As String, ByVal intInsGrp As Integer, ByVal strBusnDt As String, ByVal strIDHFetch As String) As String()
            Return FnFetchRecdStat(strUnqID, strOprBrID, intInsGrp, strBusnDt, strIDHFetch)
        End Function

        Public Function Func_LON_sInstLdgr_SEL(ByVal strUnqID As String, ByVal strMnuID As String, ByVal strOprBrID As String, ByVal strOprID As String, ByVal strBusnDt As String,
                                               ByVal intInsGrp As Integer, ByVal strHDTLId As String, ByVal strJVNo As String, ByVal strIDHFetch As String) As String()
            ' The lookup uses only branch, business date, group, HDTL id and fetch flag, and the
            ' business date comes before the group here, unlike in this signature.
            Return FnInstLdgrSel(strUnqID, strOprBrID, strBusnDt, intInsGrp, strHDTLId, strIDHFetch)
        End Function

        Public Function Func_LON_sSelHdrCntForInsGrpID(ByVal strUnqID As String, ByVal strOprBrID As String, ByVal intInsGrp As Integer, ByVal strBusnDt As String) As String()
            Return FnHdrCount(strUnqID, strOprBrID, intInsGrp, strBusnDt)
        End Function

        Public Function Func_LON_sSelUNAuthorisedRec(ByVal strUnqID As String, ByVal strPKID As String) As String()
            Return FnUnAuthorisedRec(strUnqID, strPKID)
        End Function

        Public Function Fn_LON_GetKeyRecs(ByVal strUnqID As String, ByVal strOprID As String, ByVal strOprBrID As String, ByVal strInsGrp As String, ByVal strBusnDt As String) As String()
            ' The group is passed as text here, while the other members pass it as an integer.
            Return FnKeyRecs(strUnqID, strOprBrID, strInsGrp, strBusnDt)
        End Function

        Public Function Func_LON_sINSInstLdgr_H(ByVal strOprBrID As String, ByVal intInsGrp As Integer, ByVal strBusnDt As String, ByVal strUnqID As String) As String()
            ' FnToHistory is overridable. On DAL_DebenAndBondsSelling, this call first adds the
            ' group's pending bond sale to the units sold when the ledger status is A. It releases
            ' that sale for any status but U, then writes the history.
            Return FnToHistory(strUnqID, strOprBrID, intInsGrp, strBusnDt)
        End Function

    End Class
End Namespace
