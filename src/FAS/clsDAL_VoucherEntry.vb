Namespace FAS
    ''' <summary>Voucher entry of the accounting system; the transaction screens create it but call none of its members.</summary>
    Public Class clsDAL_VoucherEntry
    End Class
End Namespace
