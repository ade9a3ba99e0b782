Namespace DAL_Loans
    ''' <summary>The partial closure screen's groups: the same loan ledger and loan accounts as DAL_LONInstLdgr.</summary>
    Public Class DAL_PartialClosure
        Inherits DAL_LONInstLdgr
    End Class
End Namespace
