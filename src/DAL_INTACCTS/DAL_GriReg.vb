Namespace DAL_INTACCTS
    ''' <summary>
    ''' The grievance register, CRT_tGrireg, keyed by SI_No. Create and modify answer "-1" when done.
    ''' Approve, reject and delete answer "0" when done and "-1" when there is no such entry, which
    ''' the screen reports as E001 and rolls back.
    ''' </summary>
    Public Class DAL_GriReg
        Inherits DAL_CreditRegister

        Public Sub New()
            MyBase.New("CRT_tGrireg", "SI_No")
        End Sub

        Public Function FunCRT_sInsGrireg(ByVal strXml As String, ByVal strUnqID As String) As String()
            Return FnInsert(strUnqID, strXml, "SINOGR")
        End Function

        Public Function FuncCRT_smodGrireg(ByVal strUnqID As String, ByVal strSINo As String, ByVal strXml As String) As String()
            Return FnModify(strUnqID, strSINo, strXml)
        End Function

        Public Function ApproveGrievanceReg(ByVal strUnqID As String, ByVal strSINo As String, ByVal strXml As String) As String()
            Return FnFailFlag(FnSetApprove(strUnqID, strSINo, "Y") > 0)
        End Function

        Public Function FnRejectGrievenceReg(ByVal strUnqID As String, ByVal strSINo As String, ByVal strXml As String) As String()
            Return FnFailFlag(FnSetApprove(strUnqID, strSINo, "R") > 0)
        End Function

        Public Function FnDeleteGrivence(ByVal strUnqID As String, ByVal strSINo As String, ByVal strFilter As String) As String()
            Return FnFailFlag(FnDelete(strUnqID, strSINo) > 0)
        End Function

        ''' <summary>"-1" when the entry exists, else "0" (the screen then shows P019).</summary>
        Public Function FnIDCheckGrivence(ByVal strUnqID As String, ByVal strSINo As String) As String
            Return FnExists(strUnqID, strSINo)
        End Function

        ''' <summary>"-1" lets the entry load for modification; "0" gives message V194.</summary>
        Public Function FnWhterFrModifyGrevianceReg(ByVal strUnqID As String, ByVal strSINo As String) As String
            Return FnExists(strUnqID, strSINo)
        End Function

        Public Function FuncCRT_sModViewGrireg(ByVal strUnqID As String, ByVal strSINo As String, ByVal strXml As String) As String()
            Return FnSelect(strUnqID, strSINo)
        End Function
    End Class
End Namespace
