Namespace INTACCTS.BL
    ''' <summary>Checks of the bank guarantee register screen before it reads, writes or deletes.</summary>
    Public Class BLINTAcctBnkGuarReg
        Private ReadOnly objXMLMsg As New WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage
        Private ReadOnly objTDll As New WELNONOFRW.FRW.TTDeveloper.StrManip
        Private ReadOnly objDAL As New WELNONO.INTACCTS.DAL.DALINTAcctBnkGuarReg
        Private Const strTbl As String = "INT_tBnkGuarntReg"

        Public Property ScrXmlSchema As String
        Public Property ScrXmlCaption As String

        Public Sub FuncInitComp()
        End Sub

        ''' <summary>
        ''' The key (BrID, PrdID, and AcctID unless a new guarantee is asked for) must be filled: "-1" with the request, or "0" with the
        ''' reply XML carrying V002 for the first empty key field.
        ''' </summary>
        Public Function FnKeyFieldValdtion(ByVal strUnqID As String, ByVal strXml As String) As String()
            Dim Coln() As Collection = Nothing
            Dim ds As New DataSet
            objXMLMsg.FuncGetXMLString(strXml, Coln, ds, "", ScrXmlSchema)
            Dim strErr As String = Missing(ds, "BrID", "PrdID", IIf(New WELNONO.WELNONOGEN.clsWELNONOGEN().FnRtnEntColValue(Coln, "evOprtnTag") = "N", "BrID", "AcctID"))
            If strErr = "" Then Return New String() {"-1", strXml}
            Return New String() {"0", objXMLMsg.FuncSetXMLString(Coln, ds, strErr)}
        End Function

        ''' <summary>A guarantee to save needs its key, the guarantee name and an amount: "-1", or "0" with the V002 message.</summary>
        Public Function FnRecordValidation(ByVal strUnqID As String, ByVal strXml As String) As String()
            Dim strErr As String = Missing(objTDll.FnXMLToDS(strXml, ""), "BrID", "PrdID", "AcctID", "BnkGuarntName", "AmtofGuarnt")
            Return New String() {IIf(strErr = "", "-1", "0"), strErr}
        End Function

        ''' <summary>A guarantee can be deleted when it is stored: "-1", or "0" with P019.</summary>
        Public Function FnChkDelBnkGuarntReg(ByVal strUnqID As String, ByVal strXml As String) As String()
            Dim dr As DataRow = objTDll.FnXMLToDS(strXml, "").Tables(strTbl).Rows(0)
            If objDAL.FnBnkGuarntRegChk(strUnqID, dr("BrID"), dr("PrdID"), dr("AcctID")) = "-1" Then Return New String() {"-1", ""}
            Return New String() {"0", objXMLMsg.FuncAppendMessage("", "P019", "PROCESS", objTDll.FNReadResource("P019"), "")}
        End Function

        Private Function Missing(ByVal ds As DataSet, ByVal ParamArray arrFld() As String) As String
            Return BL_FieldCheck.FnMissing(ds, strTbl, ScrXmlCaption, arrFld)
        End Function
    End Class
End Namespace
