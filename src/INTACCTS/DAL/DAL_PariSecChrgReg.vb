Namespace INTACCTS.DAL
    ''' <summary>Pari-passu security charge register rows in INT_tPariSecChrgReg, keyed by SlNo. Return codes follow what OM_ParisecChrgReg does with them.</summary>
    Public Class DAL_PariSecChrgReg
        Inherits DALCommon.DAL_Register

        ''' <summary>
        ''' Gives the base register the table INT_tPariSecChrgReg with SlNo as its key column.
        ''' </summary>
        Public Sub New()
            MyBase.New("INT_tPariSecChrgReg", "SlNo")
        End Sub

        ''' <summary>"0" when stored (P006); "-1" when nothing was written (E001).</summary>
        Public Function FuncCrd_sINTPariSecChrgReg(ByVal strXml As String, ByVal strSlNo As String, ByVal strUnqID As String) As String()
            ' The parameter order is strXml, strSlNo, strUnqID, which differs from the update's
            ' order. If FnInsert answers {"-1", …}, this returns "0". Any other first element,
            ' such as "0", returns "-1".
            Return FnResult(If(FnInsert(strUnqID, strXml, "PPSNo")(0) = "-1", "0", "-1"))
        End Function

        ''' <summary>"-1" when the entry was changed (P001); "0" when there was none (E001).</summary>
        Public Function FuncCrd_sUpdPariSecChrgReg(ByVal strXml As String, ByVal strUnqID As String, ByVal strSlNo As String) As String()
            ' The answer passes straight through, so "-1" means changed here, while insert and
            ' approve use "0" for done.
            Return FnModify(strUnqID, strSlNo, strXml)
        End Function

        Public Function ApprovePariPassu(ByVal strUnqID As String, ByVal strSlNo As String, ByVal strXml As String) As String()
            ' If FnSetApprove marks a row "Y" and returns a count above zero, this gives "0". A
            ' count of 0 gives "-1".
            Return FnResult(If(FnSetApprove(strUnqID, strSlNo, "Y") > 0, "0", "-1"))
        End Function

        Public Function FnRejectPariPassu(ByVal strUnqID As String, ByVal strSlNo As String, ByVal strXml As String) As String()
            Return FnResult(If(FnSetApprove(strUnqID, strSlNo, "R") > 0, "0", "-1"))
        End Function

        Public Function FnDeletePariPassu(ByVal strUnqID As String, ByVal strSlNo As String, ByVal strChngDt As String) As String()
            ' strChngDt plays no part; only the count from FnDelete decides between "0" and "-1".
            Return FnResult(If(FnDelete(strUnqID, strSlNo) > 0, "0", "-1"))
        End Function

        Public Function FnIDCheckPariPassu(ByVal strUnqID As String, ByVal strSlNo As String) As String
            Return FnExists(strUnqID, strSlNo)
        End Function

        Public Function FnWhetherForModifyPariPassu(ByVal strUnqID As String, ByVal strSlNo As String) As String
            ' Modify uses the same FnExists check as view.
            Return FnExists(strUnqID, strSlNo)
        End Function

        Public Function FuncCrd_sViewPariSecChrgReg(ByVal strUnqID As String, ByVal strSlNo As String, ByVal AllowOverride As Boolean) As String()
            ' AllowOverride plays no part in the fetch.
            Return FnSelect(strUnqID, strSlNo)
        End Function
    End Class
End Namespace
