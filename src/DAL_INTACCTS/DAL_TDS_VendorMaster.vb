Namespace DAL_INTACCTS
    ''' <summary>
    ''' TDS vendors of a branch, INT_tTDSVendorMst, keyed by BrID and VendorID and written from the
    ''' screen's TBLCONTROL row. Approve is "N" until the vendor is approved ("Y").
    ''' </summary>
    Public Class DAL_TDS_VendorMaster
        Inherits DALCommon.DAL_Register

        Private Const KEY As String = " WHERE BrID = @BrID AND VendorID = @VendorID"

        Public Property ScrXmlSchema As String

        Public Sub New()
            MyBase.New("INT_tTDSVendorMst", "VendorID")
        End Sub

        ''' <summary>"-1" with one cell: "Y" when the branch has the vendor already, else "N".</summary>
        Public Function FnChkAcctMst(ByVal strUnqID As String, ByVal strBrID As String, ByVal strVendorID As String, ByVal strCrtdBy As String) As String()
            Return New String() {"-1", objCon.FnGetDataSet(strUnqID, "SELECT CASE WHEN COUNT(*) > 0 THEN 'Y' ELSE 'N' END AS VendorExists FROM INT_tTDSVendorMst" & KEY,
                "@BrID", strBrID, "@VendorID", strVendorID).GetXml(), ""}
        End Function

        ''' <summary>
        ''' Adds the vendor of the screen's TBLCONTROL row, waiting for approval; "-1" when added. Its VendorID is then
        ''' taken from the sequence IntAcct of no location and of the branch: the screen proposes from the first
        ''' until that exists, then from the second.
        ''' </summary>
        Public Function FnInsAcctMst(ByVal strUnqID As String, ByVal strBrID As String, ByVal strVendorID As String, ByVal strXml As String, ByVal strCrtdBy As String) As String()
            If objCon.FnInsertTable(strUnqID, "INT_tTDSVendorMst", objTDll.FnXMLToDS(strXml).Tables("TBLCONTROL")) = 0 Then Return FnResult("0")
            For Each strLoc As String In {"", strBrID}
                DALCommon.DAL_SeqNo.FnTakeNo(strUnqID, "IntAcct", strLoc, strVendorID)
            Next
            Return FnResult("-1")
        End Function

        ''' <summary>Changes the vendor to the screen's TBLCONTROL row; "-1" when changed, "0" when there is no such vendor.</summary>
        Public Function FuncBRS_sUpdInstrType(ByVal strUnqID As String, ByVal strXml As String, ByVal allowoverride As String) As String()
            Return FnResult(If(objCon.FnUpdateTable(strUnqID, "INT_tTDSVendorMst", objTDll.FnXMLToDS(strXml).Tables("TBLCONTROL"), "BrID", "VendorID") > 0, "-1", "0"))
        End Function

        ''' <summary>
        ''' Approves the branch's vendor with the values of its entry waiting in the approval queue (where a modify of a
        ''' vendor waiting for approval goes); "-1" when done, "0" when there is no such vendor.
        ''' </summary>
        Public Function FnAppIntAcctMst(ByVal strUnqID As String, ByVal strBrID As String, ByVal strVendorID As String, ByVal strCrtdBy As String) As String()
            Dim objXml As Object = objCon.FnExecScalar(strUnqID, "SELECT SCRXML FROM FRW_tUnAuth WHERE SCRMNVAL = @Key AND STATUS = 'U' ORDER BY UNAUTHID DESC", "@Key", strBrID & "|" & strVendorID)
            If objXml IsNot Nothing AndAlso Not IsDBNull(objXml) Then FuncBRS_sUpdInstrType(strUnqID, CStr(objXml), "")
            Return FnResult(If(objCon.FnExecNonQuery(strUnqID, "UPDATE INT_tTDSVendorMst SET Approve = 'Y'" & KEY, "@BrID", strBrID, "@VendorID", strVendorID) > 0, "-1", "0"))
        End Function

        ''' <summary>Removes the approval queue entry whose id is strPKID, with the entries of its menu and key.</summary>
        Public Sub FnDelAuthRec(ByVal strUnqID As String, ByVal strPKID As String)
            Dim objUnAuth As New WELNONOFRW.FRW.TTUnAuthorized.TTUnAuthorized
            Dim arrEntry() As String = objUnAuth.FnGETUnAuth(strUnqID, strPKID)
            If arrEntry(0) <> "-1" Then Return
            Dim drEntry As DataRow = objTDll.FnXMLToDS(arrEntry(1)).Tables(0).Rows(0)
            objUnAuth.FnDeleteUnAuth(strUnqID, drEntry("MNUID"), drEntry("SCRMNVAL"), drEntry("OPRBRID"))
        End Sub

        ''' <summary>"-1" with the vendor's Approve flag ("N" while it awaits approval), "0" with "" when there is no such vendor.</summary>
        Public Function FnCHKTDSApprove(ByVal strUnqID As String, ByVal strBrID As String, ByVal strVendorID As String) As String()
            Dim objApprove As Object = objCon.FnExecScalar(strUnqID, "SELECT Approve FROM INT_tTDSVendorMst" & KEY, "@BrID", strBrID, "@VendorID", strVendorID)
            If objApprove Is Nothing Then Return New String() {"0", "", ""}
            Return New String() {"-1", CStr(objApprove), ""}
        End Function

        ''' <summary>Deletes the branch's vendor; "-1" when deleted, "0" when there is no such vendor.</summary>
        Public Function FnDelTDSAcct(ByVal strUnqID As String, ByVal strBrID As String, ByVal strVendorID As String) As String()
            Return FnResult(If(objCon.FnExecNonQuery(strUnqID, "DELETE FROM INT_tTDSVendorMst" & KEY, "@BrID", strBrID, "@VendorID", strVendorID) > 0, "-1", "0"))
        End Function

        ''' <summary>"-1" with the vendor as the screen's TBLCONTROL table, "0" when there is no such vendor.</summary>
        Public Function FnTDSMstView(ByVal strUnqID As String, ByVal strBrID As String, ByVal strVendorID As String) As String()
            Dim strXml As String = FnVendorXml(strUnqID, strBrID, strVendorID)
            Return New String() {If(strXml = "", "0", "-1"), strXml, ""}
        End Function

        ''' <summary>The vendor that the approval queue entry strPKID is about, as XML; "" when there is none.</summary>
        Public Function FuncBRS_sSelInstrType_H(ByVal strUnqID As String, ByVal strPKID As String) As String
            Dim arrEntry() As String = New WELNONOFRW.FRW.TTUnAuthorized.TTUnAuthorized().FnGETUnAuth(strUnqID, strPKID)
            If arrEntry(0) <> "-1" Then Return ""
            Dim arrKey() As String = CStr(objTDll.FnXMLToDS(arrEntry(1)).Tables(0).Rows(0)("SCRMNVAL")).Split("|"c)
            Return FnVendorXml(strUnqID, arrKey(0), arrKey(arrKey.Length - 1))
        End Function

        Private Function FnVendorXml(ByVal strUnqID As String, ByVal strBrID As String, ByVal strVendorID As String) As String
            Dim ds As DataSet = objCon.FnGetDataSet(strUnqID, "SELECT * FROM INT_tTDSVendorMst" & KEY, "@BrID", strBrID, "@VendorID", strVendorID)
            If ds.Tables(0).Rows.Count = 0 Then Return ""
            ds.Tables(0).TableName = "TBLCONTROL"
            ds.DataSetName = "DETAIL"
            Return ds.GetXml()
        End Function
    End Class
End Namespace
