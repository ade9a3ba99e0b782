Namespace INTACCTS.DAL
    ''' <summary>
    ''' A register whose screen also carries the account-status members of DAL_ChngAcctStatus (the screen's code is a
    ''' copy of the account status screen's); those members are DAL_ChngAcctStatus's own.
    ''' </summary>
    Public MustInherit Class DAL_AcctStatusRegister
        Inherits DALCommon.DAL_Register

        Private ReadOnly objAcct As New WELNONO.DAL_INTACCTS.DAL_ChngAcctStatus

        Protected Sub New(ByVal strTableName As String, ByVal strKeyColumn As String)
            MyBase.New(strTableName, strKeyColumn)
        End Sub

        Public Function FnAcctStatus_Sel(ByVal strUnqID As String, ByVal strOprtn As String, ByVal strMnuID As String, ByVal strBrID As String, ByVal strPrdID As String, ByVal strAcctID As String, ByVal strKeyID As String) As String()
            Return objAcct.FnAcctStatus_Sel(strUnqID, strOprtn, strMnuID, strBrID, strPrdID, strAcctID, strKeyID)
        End Function

        Public Function FnChngAcctStatus_UPD(ByVal strXml As String, ByVal AllowOverride As Boolean) As String()
            Return objAcct.FnChngAcctStatus_UPD(strXml, AllowOverride)
        End Function

        Public Function FnGetDescFld(ByVal strUnqID As String, ByVal strBrID As String, ByVal strPrdID As String, ByVal strOther As String) As String()
            Return objAcct.FnGetDescFld(strUnqID, strBrID, strPrdID, strOther)
        End Function
    End Class
End Namespace
