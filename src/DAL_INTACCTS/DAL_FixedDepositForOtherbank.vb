Namespace DAL_INTACCTS
    ''' <summary>
    ''' Fixed deposits placed with other banks (INT_tFixedDepOtrBanks), one entry per AcctNo, written
    ''' from TBLCONTROL with the user who made it. Create, modify, approve and reject answer "-1" when
    ''' done and "0" otherwise; delete answers "0" when done and "-1" when there is no such deposit,
    ''' which the screen reports as E001.
    ''' </summary>
    Public Class DAL_FixedDepositForOtherbank
        Inherits DAL_CtlRegister

        Public Sub New()
            MyBase.New("INT_tFixedDepOtrBanks", "AcctNo")
        End Sub

        ''' <summary>Adds the deposit; its AcctNo is then taken from the sequence AcctNo of the branch the screen stamps in TBLCONTROL.OprBrID.</summary>
        Public Function FuncINT_sFixedDepOtrBanks(ByVal strXml As String, ByVal strAcctNo As String, ByVal strUnqID As String, ByVal strCrtdBy As String) As String()
            Return FnInsert(strUnqID, FnCtlXml(strXml, "AcctNo", strAcctNo, "CrtdBy", strCrtdBy), "AcctNo", WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage.GetTagValue(strXml, "OprBrID"))
        End Function

        Public Function FuncINT_sModFixedDepOtrBanks(ByVal strXml As String, ByVal strUnqID As String, ByVal strAcctNo As String, ByVal strCrtdBy As String) As String()
            Return FnModify(strUnqID, strAcctNo, FnCtlXml(strXml, "CrtdBy", strCrtdBy))
        End Function

        Public Function FnApproveFixedDepOtrBanks(ByVal strUnqID As String, ByVal strAcctNo As String, ByVal strXml As String) As String()
            Return FnResult(If(FnSetApprove(strUnqID, strAcctNo, "Y") > 0, "-1", "0"))
        End Function

        Public Function FnRejectFixedDepOtrBanks(ByVal strUnqID As String, ByVal strAcctNo As String, ByVal strXml As String) As String()
            Return FnResult(If(FnSetApprove(strUnqID, strAcctNo, "R") > 0, "-1", "0"))
        End Function

        Public Function FnDeleteFixedDepOtrBanks(ByVal strUnqID As String, ByVal strAcctNo As String, ByVal strXml As String) As String()
            Return FnResult(If(FnDelete(strUnqID, strAcctNo) > 0, "0", "-1"))
        End Function

        ''' <summary>"-1" when the deposit exists and may be opened for modify, else "0".</summary>
        Public Function FnWhetherForModifyFixedDepOtrBanks(ByVal strUnqID As String, ByVal strAcctNo As String, ByVal strChkVal As String) As String
            Return FnExists(strUnqID, strAcctNo)
        End Function

        ''' <summary>"-1" when the deposit exists and may be viewed, else "0".</summary>
        Public Function FnIDChk_ForViewFixedDepOtrBanks(ByVal strUnqID As String, ByVal strAcctNo As String, ByVal strPkVal As String) As String
            Return FnExists(strUnqID, strAcctNo)
        End Function

        ''' <summary>"-1" and the deposit (table "Table"), or "0" when there is none.</summary>
        Public Function FuncINT_sSelFixedDepOtrBanks(ByVal strUnqID As String, ByVal strAcctNo As String, ByVal AllowOverride As Boolean) As String()
            Return FnSelect(strUnqID, strAcctNo)
        End Function

        Public Function FuncINT_sFetechFixedDepOtrBanks(ByVal strUnqID As String, ByVal strAcctNo As String, ByVal AllowOverride As Boolean) As String()
            Return FnSelect(strUnqID, strAcctNo)
        End Function
    End Class
End Namespace
