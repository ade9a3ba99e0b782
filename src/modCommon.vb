Imports TTDataAccess.FRW.TTDataAccess

''' <summary>Functions the screens call without naming their owner.</summary>
Public Module modCommon

    ''' <summary>"Y" when the menu already has approved or rejected entries in the approval queue, else "N".</summary>
    Public Function FnIsHistory(ByVal strUnqID As String, ByVal strScreen As String, ByVal strMnuID As String) As String
        Dim objCount As Object = New DAComCon().FnExecScalar(strUnqID, "SELECT COUNT(*) FROM FRW_tUnAuth WHERE MNUID = @MNUID AND STATUS <> 'U'", "@MNUID", strMnuID)
        Return If(CLng(objCount) > 0, "Y", "N")
    End Function

End Module
