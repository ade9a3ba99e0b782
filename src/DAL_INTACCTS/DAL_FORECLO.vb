Namespace DAL_INTACCTS
    ''' <summary>
    ''' The foreclosure register, CRT_tForeclosure, keyed by SI_No. Create and modify answer "-1" when
    ''' done. Approve, reject and delete answer "0" when done and "-1" when there is no such entry,
    ''' which the screen reports as E001 and rolls back.
    ''' </summary>
    Public Class DAL_FORECLO
        Inherits DAL_CreditRegister

        Public Sub New()
            MyBase.New("CRT_tForeclosure", "SI_No")
        End Sub

        Public Function FunCRT_sInsForeclosure(ByVal strXml As String, ByVal strUnqID As String, ByVal strCrtdBy As String) As String()
            Return FnInsert(strUnqID, strXml, "SINOFC")
        End Function

        Public Function FuncCRT_smodForeclosure(ByVal strXml As String, ByVal strUnqID As String, ByVal strCrtdBy As String) As String()
            Return FnModify(strUnqID, FnXmlKey(strXml), strXml)
        End Function

        Public Function ApproveForeClosure(ByVal strUnqID As String, ByVal strSlNo As String, ByVal strXml As String) As String()
            Return FnFailFlag(FnSetApprove(strUnqID, strSlNo, "Y") > 0)
        End Function

        Public Function FnRejectforeClosure(ByVal strUnqID As String, ByVal strSlNo As String, ByVal strXml As String) As String()
            Return FnFailFlag(FnSetApprove(strUnqID, strSlNo, "R") > 0)
        End Function

        Public Function FnDeleteForeClosure(ByVal strUnqID As String, ByVal strSlNo As String, ByVal strMsg As String) As String()
            Return FnFailFlag(FnDelete(strUnqID, strSlNo) > 0)
        End Function

        ''' <summary>"-1" when the entry exists, else "0" (the screen then shows P019).</summary>
        Public Function FnIDCheckForeClosure(ByVal strUnqID As String, ByVal strSlNo As String) As String
            Return FnExists(strUnqID, strSlNo)
        End Function

        ''' <summary>"-1" lets the entry load for modification; "0" gives message V194.</summary>
        Public Function FnWhterFrModifyForeclosure(ByVal strUnqID As String, ByVal strSlNo As String) As String
            Return FnExists(strUnqID, strSlNo)
        End Function

        Public Function FuncCRT_sModViewForeclosure(ByVal strUnqID As String, ByVal strSlNo As String, ByVal AllowOverride As Boolean) As String()
            Return FnSelect(strUnqID, strSlNo)
        End Function

        Public Function FuncCRT_sViewSForeclosure(ByVal strUnqID As String, ByVal strSlNo As String, ByVal AllowOverride As Boolean) As String()
            Return FnSelect(strUnqID, strSlNo)
        End Function
    End Class
End Namespace
