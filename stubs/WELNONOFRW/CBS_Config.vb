' Stand-in for the outside framework (WELNONOFRW): where the database is.
Namespace WELNONOFRW.FRW.CBS_Config
    Public Class CBS_Config

        ''' <summary>The environment variable WELNONO_CNSTR, else the database file WELNONO.db.</summary>
        Public Function GetCnStr() As String
            Dim strCnStr As String = Environment.GetEnvironmentVariable("WELNONO_CNSTR")
            If String.IsNullOrEmpty(strCnStr) Then strCnStr = "Data Source=WELNONO.db"
            Return strCnStr
        End Function

        ''' <summary>The same class, reached as CBS_Config.CBS_Config where a file imports both the namespace and the class.</summary>
        Public Class CBS_Config
            Inherits WELNONOFRW.FRW.CBS_Config.CBS_Config
        End Class

    End Class
End Namespace
