Namespace DAL_INTACCTS
    ''' <summary>A credit register whose records must name a branch of GEN_tBranch, approved from the record XML.</summary>
    Public MustInherit Class DAL_BranchRegister
        Inherits DAL_CreditRegister

        Protected Sub New(ByVal strTableName As String, ByVal strKeyColumn As String)
            MyBase.New(strTableName, strKeyColumn)
        End Sub

        ''' <summary>"-1" when the branch exists; "0" makes the screen refuse the record with V012.</summary>
        Public Function FunCRT_sBranchval(ByVal strUnqID As String, ByVal strBrID As String) As String()
            Return FnResult(If(FnIsBranch(strUnqID, strBrID), "-1", "0"))
        End Function

        ''' <summary>"0" when the record in the XML is approved, "-1" (shown as E001) when there is none.</summary>
        Public Function FnApproveEduAid(ByVal strUnqID As String, ByVal strDispFld As String, ByVal strXml As String) As String()
            Return FnApproveByXml(strUnqID, strXml)
        End Function
    End Class
End Namespace
