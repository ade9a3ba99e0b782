Namespace INTACCTS.DAL
    ''' <summary>DDC/JLA register rows in INT_tDDCJLARegister, keyed by SlNo. Return codes follow what OM_DDCJLARegister does with them.</summary>
    Public Class DAL_DDCJLARegister
        Inherits DALCommon.DAL_Register

        Public Sub New()
            MyBase.New("INT_tDDCJLARegister", "SlNo")
        End Sub

        ''' <summary>Stores a new entry: "-1", or "0" when the serial is taken.</summary>
        Public Function FuncCrd_sDDCJLARegister(ByVal strXml As String, ByVal strUnqID As String, ByVal strSlNo As String) As String()
            Return FnInsert(strUnqID, strXml, "DDCJLASLNo")
        End Function

        ''' <summary>"0" when the entry was changed (the screen shows P001); "-1" when there was none (E001).</summary>
        Public Function FuncCrd_sUpdDDCJLARegister(ByVal strXml As String, ByVal strUnqID As String, ByVal strSlNo As String) As String()
            Return FnResult(If(FnModify(strUnqID, strSlNo, strXml)(0) = "-1", "0", "-1"))
        End Function

        ''' <summary>Marks the entry approved: "0"; "-1" when there is no such entry (E001).</summary>
        Public Function ApproveDDCJL(ByVal strUnqID As String, ByVal strSlNo As String, ByVal strXml As String) As String()
            Return FnResult(If(FnSetApprove(strUnqID, strSlNo, "Y") > 0, "0", "-1"))
        End Function

        Public Function FnRejectDDCJL(ByVal strUnqID As String, ByVal strSlNo As String, ByVal strXml As String) As String()
            Return FnResult(If(FnSetApprove(strUnqID, strSlNo, "R") > 0, "0", "-1"))
        End Function

        ''' <summary>"0" when deleted (P002); "-1" when there was nothing to delete (E001).</summary>
        Public Function FnDeleteDDCJL(ByVal strUnqID As String, ByVal strSlNo As String, ByVal ChrgFlds As String) As String()
            Return FnResult(If(FnDelete(strUnqID, strSlNo) > 0, "0", "-1"))
        End Function

        Public Function FnIDCheckDDCJL(ByVal strUnqID As String, ByVal strSlNo As String) As String
            Return FnExists(strUnqID, strSlNo)
        End Function

        Public Function FnWhterFrModifyDDCJL(ByVal strUnqID As String, ByVal strSlNo As String) As String
            Return FnExists(strUnqID, strSlNo)
        End Function

        Public Function FuncCrd_sViewDDCJLAREGISTER(ByVal strUnqID As String, ByVal strSlNo As String, ByVal strXml As String) As String()
            Return FnSelect(strUnqID, strSlNo)
        End Function
    End Class
End Namespace
