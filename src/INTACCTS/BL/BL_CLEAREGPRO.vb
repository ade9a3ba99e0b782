Imports WELNONOFRW.FRW.TTXMLMessage

Namespace INTACCTS.BL
    ''' <summary>
    ''' Checks run before a register record is shown for viewing: the clearance register of
    ''' proposals, the SARFAESI permission register and the indent screen. The screen XML's first
    ''' register table gives the record, keyed on SI_No.
    ''' </summary>
    Public Class BL_CLEAREGPRO

        Private ReadOnly objXMLMsg As New clsXMLMessage

        Public Property ScrXmlSchema As String

        ''' <summary>The register tables this class checks.</summary>
        Protected Overridable ReadOnly Property Registers As String()
            Get
                Return New String() {"CRT_tCleaRegProposal", "CRT_tSARFPERREG"}
            End Get
        End Property

        ''' <summary>
        ''' The key check of BL_ChngAcctStatus: "-1" when the key (first field of the first table) is
        ''' given; "0" with the reply carrying V002 when it is empty.
        ''' </summary>
        Public Function FnKeyvaldtn(ByVal strUnqID As String, ByVal strXml As String) As String()
            Return New BL_ChngAcctStatus With {.ScrXmlSchema = ScrXmlSchema}.FnKeyFiledValdtion(strXml, strUnqID)
        End Function

        ''' <summary>
        ''' "0" with the reply carrying V017 when an entry for the screen's SI_No waits for approval
        ''' under the menu, so it may not be shown yet; else "-1" with the request.
        ''' </summary>
        Public Function FnChkExists(ByVal strUnqID As String, ByVal strXml As String) As String()
            Dim ColnEntVar() As Collection = Nothing
            Dim ds As New DataSet
            Dim strTable As String = FnRegister(strXml, ColnEntVar, ds)
            If strTable = "" Then Return New String() {"-1", strXml, ""}
            Dim objGen As New WELNONOGEN.clsWELNONOGEN
            Dim arrPending() As String = New WELNONOFRW.FRW.TTUnAuthorized.TTUnAuthorized().FnFetchFrmUnAuth(strUnqID,
                objGen.FnRtnEntColValue(ColnEntVar, "evMnuId"), Convert.ToString(ds.Tables(strTable).Rows(0)("SI_No")), objGen.FnRtnEntColValue(ColnEntVar, "evBrId"))
            If arrPending(0) <> "-1" Then Return New String() {"-1", strXml, ""}
            Dim strText As String = New WELNONOFRW.FRW.TTDeveloper.StrManip().FNReadResource("V017", objGen.FnRtnEntColValue(ColnEntVar, "evUsrBrwLang"), "MSG")
            Dim strErrMsg As String = objXMLMsg.FuncAppendMessage("", "V017", "VALIDATION", strText)
            Return New String() {"0", objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strErrMsg), ""}
        End Function

        ''' <summary>Reads the XML; the name of its first register table that has a row with SI_No, or "".</summary>
        Private Function FnRegister(ByVal strXml As String, ByRef ColnEntVar() As Collection, ByVal ds As DataSet) As String
            objXMLMsg.FuncGetXMLString(strXml, ColnEntVar, ds, "", ScrXmlSchema)
            For Each strTable As String In Registers
                If ds.Tables.Contains(strTable) AndAlso ds.Tables(strTable).Rows.Count > 0 AndAlso ds.Tables(strTable).Columns.Contains("SI_No") Then Return strTable
            Next
            Return ""
        End Function

    End Class
End Namespace
