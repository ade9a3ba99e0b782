Namespace INTACCTS.DAL
    ''' <summary>
    ''' SARFAESI recovery cases (FAM_tSarfaesi, keyed by OPNo): the same work as the arbitration cases on their own
    ''' table, read back under the screen's own field names.
    ''' </summary>
    Public Class DAL_Sarfaesi
        Inherits clsDAL_Arbitration

        Public Sub New()
            MyBase.New("FAM_tSarfaesi", "SARF")
        End Sub

        Protected Overrides ReadOnly Property CaseCols As String
            Get
                Return "*"
            End Get
        End Property
    End Class
End Namespace
