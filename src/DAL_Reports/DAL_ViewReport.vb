Namespace DAL_Reports
    ''' <summary>The report set-up as the loan screens name it: the same class as DAL_Report.</summary>
    Public Class DAL_ViewReport
        Inherits DAL_Report
    End Class
End Namespace
