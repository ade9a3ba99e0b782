Imports TTDataAccess.FRW.TTDataAccess

''' <summary>Functions the screens call without naming their owner.</summary>
Public Module modCommon

    ''' <summary>"Y" when the menu already has approved or rejected entries in the approval queue, else "N".</summary>
    Public Function FnIsHistory(ByVal strUnqID As String, ByVal strScreen As String, ByVal strMnuID As String) As String
        Dim objCount As Object = New DAComCon().FnExecScalar(strUnqID, "SELECT COUNT(*) FROM FRW_tUnAuth WHERE MNUID = @MNUID AND STATUS <> 'U'", "@MNUID", strMnuID)
        Return If(CLng(objCount) > 0, "Y", "N")
    End Function

    ''' <summary>
    ''' How an excess of the option type on the product's loans is posted for the purpose (such as "Reversal"): "-1" with the
    ''' operation (OprID), settlement head (SetlmntID, HeadName) and GL head (GLHeadGrp, VchType, GLType, GLHead, AutoCr,
    ''' IDHID) to use; "0" when none is set up.
    ''' </summary>
    Public Function Fn_SAM_sGetXsIntRev(ByVal strUnqID As String, ByVal strMnuID As String, ByVal strOprID As String, ByVal strOptnTypeID As Object, ByVal strPrdID As Object, ByVal strPurpose As String) As String()
        Dim ds As DataSet = New DAComCon().FnGetDataSet(strUnqID, "SELECT OprID, COALESCE(SetlmntID, '') AS SetlmntID, COALESCE(HeadName, '') AS HeadName, COALESCE(GLHeadGrp, '') AS GLHeadGrp, COALESCE(VchType, '') AS VchType, " &
            "COALESCE(GLType, '') AS GLType, COALESCE(GLHead, '') AS GLHead, COALESCE(AutoCr, '') AS AutoCr, COALESCE(IDHID, '') AS IDHID FROM LON_tXsIntRev WHERE PrdID = @PrdID AND OptnTypeID = @OptnTypeID AND Purpose = @Purpose",
            "@PrdID", Convert.ToString(strPrdID), "@OptnTypeID", Convert.ToString(strOptnTypeID), "@Purpose", strPurpose)
        If ds.Tables(0).Rows.Count = 0 Then Return New String() {"0", "", ""}
        Return New String() {"-1", ds.GetXml(), ""}
    End Function

    ''' <summary>
    ''' The number of ledger rows of the operation under that header number (group) still waiting for approval; 0 when none
    ''' does. The ledger is the instruction ledger whatever header table (strTable) and purpose the screen names.
    ''' </summary>
    Public Function CheckHdrAuthQueue(ByVal strTable As String, ByVal strUnqID As String, ByVal objHdrNo As Object, ByVal strPurpose As String, ByVal objOprID As Object) As Integer
        Return CInt(New DAComCon().FnExecScalar(strUnqID, "SELECT COUNT(*) FROM INT_tInstLdgr WHERE Status = 'U' AND OprID = @OprID AND InsGrpID = @InsGrpID",
            "@OprID", Convert.ToString(objOprID), "@InsGrpID", CInt(Val(objHdrNo))))
    End Function

End Module
