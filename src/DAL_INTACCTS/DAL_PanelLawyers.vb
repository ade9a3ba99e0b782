Namespace DAL_INTACCTS
    ''' <summary>The panel lawyers register, INT_tPanelLawyer, keyed by SLNo.</summary>
    Public Class DAL_PanelLawyers
        Inherits DALCommon.DAL_Register

        Public Sub New()
            ' Passes the table and key column to the inherited register, whose methods the calls
            ' below use for each lookup and write.
            MyBase.New("INT_tPanelLawyer", "SLNo")
        End Sub

        Public Function FuncINT_sPanelLawyer(ByVal strXml As String, ByVal strSlNo As String, ByVal strUnqID As String) As String()
            ' The new record comes from strXml alone, with "SLNo" given to FnInsert as its third
            ' argument.
            Return FnInsert(strUnqID, strXml, "SLNo")
        End Function

        Public Function FuncINT_sModPanelLawyer(ByVal strUnqID As String, ByVal strSlNo As String, ByVal strXml As String) As String()
            ' Applies strXml to the entry keyed by strSlNo and returns the base's answer array
            ' unchanged.
            Return FnModify(strUnqID, strSlNo, strXml)
        End Function

        Public Function FuncINT_sSELPanelLawyer(ByVal strUnqID As String, ByVal strSlNo As String, ByVal AllowOverride As Boolean) As String()
            ' Both selects fetch the entry by strSlNo the same way, whatever AllowOverride holds.
            Return FnSelect(strUnqID, strSlNo)
        End Function

        Public Function FuncINT_sVIEWPanelLawyer(ByVal strUnqID As String, ByVal strSlNo As String, ByVal AllowOverride As Boolean) As String()
            Return FnSelect(strUnqID, strSlNo)
        End Function

        Public Function FnWhetherForModifyPanelLawyer(ByVal strUnqID As String, ByVal strSlNo As String, ByVal strMsg As String) As String
            ' Returns the FnExists answer string as it stands, so the screen reads the base's own
            ' codes.
            Return FnExists(strUnqID, strSlNo)
        End Function

        Public Function FnIDChk_ForViewPanelLawyer(ByVal strUnqID As String, ByVal strSlNo As String, ByVal strMsg As String) As String
            Return FnExists(strUnqID, strSlNo)
        End Function

        Public Function FnHO_sApprovePanelLawyer(ByVal strUnqID As String, ByVal strSlNo As String, ByVal strXml As String) As String()
            ' Approve maps the count of rows set to "Y" onto the answer: one or more gives "-1",
            ' zero (no such SlNo) gives "0".
            Return FnResult(If(FnSetApprove(strUnqID, strSlNo, "Y") > 0, "-1", "0"))
        End Function

        ''' <summary>"-1" when there is no such entry (the screen's error case), else "1".</summary>
        Public Function HO_sRejectPanelLawyer(ByVal strUnqID As String, ByVal strSlNo As String, ByVal strXml As String) As String()
            ' Reject sets "R" and uses the opposite codes from approve: a count of 1 gives "1", a
            ' count of 0 gives "-1".
            Return FnResult(If(FnSetApprove(strUnqID, strSlNo, "R") > 0, "1", "-1"))
        End Function

        ''' <summary>"-1" when there is no such entry (the screen's error case), else "1".</summary>
        Public Function FnHO_sDeletePanelLawyer(ByVal strUnqID As String, ByVal strSlNo As String, ByVal strXml As String) As String()
            ' The count of deleted rows is mapped the same way as in reject.
            Return FnResult(If(FnDelete(strUnqID, strSlNo) > 0, "1", "-1"))
        End Function

    End Class
End Namespace
