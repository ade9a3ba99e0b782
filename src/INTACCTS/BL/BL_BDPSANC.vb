Namespace INTACCTS.BL
    ''' <summary>The same view checks as BL_CLEAREGPRO, for the BDP sanction register.</summary>
    Public Class BL_BDPSANC
        Inherits BL_CLEAREGPRO

        Protected Overrides ReadOnly Property Registers As String()
            Get
                Return New String() {"CRT_tBDPSanction"}
            End Get
        End Property
    End Class
End Namespace
