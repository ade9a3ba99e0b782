Namespace INTACCTS.DAL
    ''' <summary>SL/PL register rows in INT_tSLPLRegister, keyed by SlNo. Return codes follow what OM_SLPLRegister does with them.</summary>
    Public Class DAL_SLPLRegister
        Inherits DALCommon.DAL_Register

        Public Sub New()
            MyBase.New("INT_tSLPLRegister", "SlNo")
        End Sub

        Public Function FuncCrd_sINTSLPLRegister(ByVal strXml As String, ByVal strUnqID As String, ByVal strSlNo As String) As String()
            ' strSlNo is not used; the number comes from the "SLPLSLNo" sequence, and FnInsert's
            ' reply is returned unchanged, unlike the remapped codes below.
            Return FnInsert(strUnqID, strXml, "SLPLSLNo")
        End Function

        ''' <summary>"0" when the entry was changed (P001); "-1" when there was none (E001).</summary>
        Public Function FuncCrd_sUPDSLPLRegister(ByVal strXml As String, ByVal strUnqID As String, ByVal strSlNo As String) As String()
            ' FnModify answers "-1" when done, so this test flips it: a done modify becomes "0",
            ' anything else "-1".
            Return FnResult(If(FnModify(strUnqID, strSlNo, strXml)(0) = "-1", "0", "-1"))
        End Function

        Public Function ApproveSLPL(ByVal strUnqID As String, ByVal strSlNo As String, ByVal strXml As String) As String()
            ' Any row with this SlNo is marked "Y" whatever its current Approve value; strXml is
            ' not used, and a count above zero gives "0".
            Return FnResult(If(FnSetApprove(strUnqID, strSlNo, "Y") > 0, "0", "-1"))
        End Function

        Public Function FnRejectSLPL(ByVal strUnqID As String, ByVal strSlNo As String, ByVal strApprvBy As String) As String()
            ' Same as approval but marks "R"; strApprvBy is not used.
            Return FnResult(If(FnSetApprove(strUnqID, strSlNo, "R") > 0, "0", "-1"))
        End Function

        Public Function FnDeleteSLPL(ByVal strUnqID As String, ByVal strSlNo As String, ByVal strPkId As String) As String()
            ' strPkId is not used; "0" only when a row was deleted.
            Return FnResult(If(FnDelete(strUnqID, strSlNo) > 0, "0", "-1"))
        End Function

        Public Function FnIDCheckSLPL(ByVal strUnqID As String, ByVal strSlNo As String) As String
            Return FnExists(strUnqID, strSlNo)
        End Function

        Public Function FnWhetherForModifySLPL(ByVal strUnqID As String, ByVal strSlNo As String) As String
            ' Same call as FnIDCheckSLPL, so both checks give the same code for a SlNo.
            Return FnExists(strUnqID, strSlNo)
        End Function

        Public Function FuncCrd_sViewSlplRegister(ByVal strUnqID As String, ByVal strSlNo As String, ByVal AllowOverride As Boolean) As String()
            ' AllowOverride is not used.
            Return FnSelect(strUnqID, strSlNo)
        End Function
    End Class
End Namespace
