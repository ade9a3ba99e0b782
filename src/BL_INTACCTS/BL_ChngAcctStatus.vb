Namespace BL_INTACCTS
    ''' <summary>
    ''' The account-status rules under the name OM_ChngAcctStatus writes (BL_INTACCTS.BL_ChngAcctStatus binds here,
    ''' not to its import alias, because this namespace exists). Everything comes from INTACCTS.BL.BL_ChngAcctStatus.
    ''' </summary>
    Public Class BL_ChngAcctStatus
        Inherits WELNONO.INTACCTS.BL.BL_ChngAcctStatus
    End Class
End Namespace
