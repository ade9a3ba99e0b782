''' <summary>Checks of the internal account master screen (table INT_tAcctMst) before it reads or writes.</summary>
Public Class BLINTAcctMaster
    Private ReadOnly objXMLMsg As New WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage
    Private Const strTbl As String = "INT_tAcctMst"

    Public Property ScrXmlSchema As String
    Public Property ScrXmlCaption As String

    ''' <summary>
    ''' The key must be filled (BrID and PrdID; AcctID too unless a new account is asked for):
    ''' "-1" with the reply XML, or "0" with the reply XML carrying V002.
    ''' </summary>
    Public Function FnKeyvaldtn(ByVal strXml As String) As String()
        Dim Coln() As Collection = Nothing
        Dim ds As New DataSet
        objXMLMsg.FuncGetXMLString(strXml, Coln, ds, "", ScrXmlSchema)
        Dim strErr As String
        If New WELNONO.WELNONOGEN.clsWELNONOGEN().FnRtnEntColValue(Coln, "evOprtnTag") = "N" Then
            strErr = WELNONO.INTACCTS.BL.BL_FieldCheck.FnMissing(ds, strTbl, ScrXmlCaption, "BrID", "PrdID")
        Else
            strErr = WELNONO.INTACCTS.BL.BL_FieldCheck.FnMissing(ds, strTbl, ScrXmlCaption, "BrID", "PrdID", "AcctID")
        End If
        Return New String() {IIf(strErr = "", "-1", "0"), objXMLMsg.FuncSetXMLString(Coln, ds, strErr)}
    End Function

    ''' <summary>An account to save needs its key and name: "-1", or "0" with the V002 message.</summary>
    Public Function FnRecordValidation(ByVal strXml As String) As String()
        Dim strErr As String = WELNONO.INTACCTS.BL.BL_FieldCheck.FnMissing(New WELNONOFRW.FRW.TTDeveloper.StrManip().FnXMLToDS(strXml, ""), strTbl, ScrXmlCaption, "BrID", "PrdID", "AcctID", "AcctName")
        Return New String() {IIf(strErr = "", "-1", "0"), strErr}
    End Function
End Class
