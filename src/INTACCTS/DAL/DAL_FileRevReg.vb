Namespace INTACCTS.DAL
    ''' <summary>File review register rows in INT_tFileRevReg, keyed by SlNo. Return codes follow what OM_FileRevReg does with them.</summary>
    Public Class DAL_FileRevReg
        Inherits DALCommon.DAL_Register

        ''' <summary>
        ''' Hands DAL_Register the table name and its key column; the base members called below work
        ''' with these two values.
        ''' </summary>
        Public Sub New()
            MyBase.New("INT_tFileRevReg", "SlNo")
        End Sub

        Public Function FuncCrd_sINSFilRevReg(ByVal strXml As String, ByVal strUnqID As String, ByVal strSlNo As String) As String()
            ' FnInsert's array goes back unchanged, so the screen gets FnInsert's own codes.
            ' PariSecChrgReg instead turns FnInsert's "-1" into "0". strSlNo is not passed on.
            Return FnInsert(strUnqID, strXml, "SNOFR")
        End Function

        ''' <summary>"-1" when the entry was changed (P001); "0" when there was none (E001).</summary>
        Public Function FuncCrd_sUPDFilRevRegister(ByVal strXml As String, ByVal strUnqID As String, ByVal strSlNo As String) As String()
            Return FnModify(strUnqID, strSlNo, strXml)
        End Function

        Public Function ApproveFileReg(ByVal strUnqID As String, ByVal strSlNo As String, ByVal strXml As String) As String()
            ' A count above zero from FnSetApprove gives "0", and zero or less gives "-1". This is
            ' the reverse of the modify codes, where "-1" means done.
            Return FnResult(If(FnSetApprove(strUnqID, strSlNo, "Y") > 0, "0", "-1"))
        End Function

        Public Function FnRejectFileReg(ByVal strUnqID As String, ByVal strSlNo As String, ByVal strXml As String) As String()
            Return FnResult(If(FnSetApprove(strUnqID, strSlNo, "R") > 0, "0", "-1"))
        End Function

        Public Function FnDeleteFileReg(ByVal strUnqID As String, ByVal strSlNo As String, ByVal strScrMnVal As String) As String()
            ' Deleting uses the same mapping as approve: a count above zero gives "0". strScrMnVal
            ' plays no part.
            Return FnResult(If(FnDelete(strUnqID, strSlNo) > 0, "0", "-1"))
        End Function

        Public Function FnIDCheckFileReg(ByVal strUnqID As String, ByVal strSlNo As String) As String
            ' View and modify checks both return FnExists.
            Return FnExists(strUnqID, strSlNo)
        End Function

        Public Function FnWhterFrModifyFileReview(ByVal strUnqID As String, ByVal strSlNo As String) As String
            Return FnExists(strUnqID, strSlNo)
        End Function

        Public Function FuncCrd_sViewFileRevReg(ByVal strUnqID As String, ByVal strSlNo As String, ByVal strXml As String) As String()
            ' strXml plays no part; FnSelect's array is returned as it is.
            Return FnSelect(strUnqID, strSlNo)
        End Function
    End Class
End Namespace
