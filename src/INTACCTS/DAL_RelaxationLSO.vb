Namespace INTACCTS
    ''' <summary>
    ''' Relaxations granted in a loan sanction order (HO_tRelaxationLSO, keyed by SlNo; Approve "N" new, "Y" approved,
    ''' "R" rejected). To OM_RelaxationLSO saving and modifying answer "-1" when done, while approve, reject and
    ''' delete answer "-1" when they failed (the screen shows E001) and "0" when done.
    ''' </summary>
    Public Class DAL_RelaxationLSO
        Inherits DALCommon.DAL_Register

        Public Sub New()
            MyBase.New("HO_tRelaxationLSO", "SlNo")
        End Sub

        ''' <summary>Saves the main table of the screen XML as a new relaxation: "-1" done, "0" when SlNo is taken.</summary>
        Public Function FuncCrd_sInstRelaxationLSO(ByVal strXml As String, ByVal strUnqID As String, ByVal strSlNo As String) As String()
            Return FnInsert(strUnqID, strXml, "RLSOSLNO")
        End Function

        ''' <summary>Writes the main table of the screen XML over relaxation SlNo: "-1" done, "0" when there is none.</summary>
        Public Function FuncCrd_sModRelaxationinLSO(ByVal strXml As String, ByVal strUnqID As String, ByVal strSlNo As String) As String()
            Return FnModify(strUnqID, strSlNo, strXml)
        End Function

        ''' <summary>"-1" and relaxation SlNo as table "Table", "0" when there is none.</summary>
        Public Function FuncCrd_sViewRelaxationLSO(ByVal strUnqID As String, ByVal strSlNo As String, ByVal AllowOverride As Boolean) As String()
            Return DAL.DALReply.FnRows(objCon.FnGetDataSet(strUnqID, "SELECT * FROM HO_tRelaxationLSO WHERE SlNo = @SlNo", "@SlNo", strSlNo))
        End Function

        ''' <summary>Marks relaxation SlNo approved: "0" done, "-1" when there is none.</summary>
        Public Function FnHO_sApproveRelaxationinLSO(ByVal strUnqID As String, ByVal strSlNo As String, ByVal strXml As String) As String()
            Return DAL.DALReply.FnDone(FnSetApprove(strUnqID, strSlNo, "Y") > 0, "0", "-1")
        End Function

        ''' <summary>Marks relaxation SlNo rejected: "0" done, "-1" when there is none.</summary>
        Public Function HO_sRejectRelaxationinLSO(ByVal strUnqID As String, ByVal strSlNo As String, ByVal strXml As String) As String()
            Return DAL.DALReply.FnDone(FnSetApprove(strUnqID, strSlNo, "R") > 0, "0", "-1")
        End Function

        ''' <summary>Deletes relaxation SlNo: "0" done, "-1" when there is none.</summary>
        Public Function FnHO_sDeleteRelaxationinLSO(ByVal strUnqID As String, ByVal strSlNo As String, ByVal strDetail As String) As String()
            Return DAL.DALReply.FnDone(FnDelete(strUnqID, strSlNo) > 0, "0", "-1")
        End Function
    End Class
End Namespace
