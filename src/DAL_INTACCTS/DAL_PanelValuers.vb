Namespace DAL_INTACCTS
    ''' <summary>The panel valuers register, INT_tPanelValuers, keyed by SlNo.</summary>
    Public Class DAL_PanelValuers
        Inherits DALCommon.DAL_Register

        Public Sub New()
            MyBase.New("INT_tPanelValuers", "SlNo")
        End Sub

        Public Function FuncINT_sPanelValuers(ByVal strXml As String, ByVal strSlNo As String, ByVal strUnqID As String) As String()
            Return FnInsert(strUnqID, strXml, "SlNumber")
        End Function

        Public Function FuncINT_sModPanelValuer(ByVal strUnqID As String, ByVal strSlNo As String, ByVal strXml As String) As String()
            Return FnModify(strUnqID, strSlNo, strXml)
        End Function

        Public Function FuncINT_sSELPanelValuers(ByVal strUnqID As String, ByVal strSlNo As String, ByVal AllowOverride As Boolean) As String()
            Return FnSelect(strUnqID, strSlNo)
        End Function

        Public Function FuncINT_sVIEWPanelValuers(ByVal strUnqID As String, ByVal strSlNo As String, ByVal AllowOverride As Boolean) As String()
            Return FnSelect(strUnqID, strSlNo)
        End Function

        Public Function FnWhetherForModifyPanelValuers(ByVal strUnqID As String, ByVal strSlNo As String, ByVal strMsg As String) As String
            Return FnExists(strUnqID, strSlNo)
        End Function

        Public Function FnIDChk_ForViewPanelValuers(ByVal strUnqID As String, ByVal strSlNo As String, ByVal strRecStatus As String) As String
            Return FnExists(strUnqID, strSlNo)
        End Function

        ''' <summary>"-1" when there is no such entry (the screen's error case), else "1".</summary>
        Public Function FnApprovePanelValuers(ByVal strUnqID As String, ByVal strSlNo As String, ByVal strXml As String) As String()
            Return FnResult(If(FnSetApprove(strUnqID, strSlNo, "Y") > 0, "1", "-1"))
        End Function

        ''' <summary>"-1" when there is no such entry (the screen's error case), else "1".</summary>
        Public Function FnRejectPanelValuers(ByVal strUnqID As String, ByVal strSlNo As String, ByVal strXml As String) As String()
            Return FnResult(If(FnSetApprove(strUnqID, strSlNo, "R") > 0, "1", "-1"))
        End Function

        ''' <summary>"-1" when there is no such entry (the screen's error case), else "1".</summary>
        Public Function FnDeletePanelValuers(ByVal strUnqID As String, ByVal strSlNo As String, ByVal strXml As String) As String()
            Return FnResult(If(FnDelete(strUnqID, strSlNo) > 0, "1", "-1"))
        End Function

    End Class
End Namespace
