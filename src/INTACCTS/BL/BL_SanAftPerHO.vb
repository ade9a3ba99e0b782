Namespace INTACCTS.BL
    ''' <summary>Key checks for the sanction after permission from head office screen (CRT_tSanctionafterPermissionFromHO).</summary>
    Public Class BL_SanAftPerHO
        Inherits BL_Register

        Public Sub New()
            MyBase.New("CRT_tSanctionafterPermissionFromHO", "SI_No")
        End Sub
    End Class
End Namespace
