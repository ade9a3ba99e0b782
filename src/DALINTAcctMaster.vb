''' <summary>
''' Internal accounts: INT_tAcctMst, one row per BrID, PrdID and AcctID; every modification keeps
''' the replaced row in INT_tAcctMst_H (HistID). Results are "-1" done / "0" not; the writes give
''' the messages in element 1 and the record key (BrID|PrdID|AcctID) its addresses are kept under
''' in element 2.
''' </summary>
Public Class DALINTAcctMaster
    Private ReadOnly objDA As New TTDataAccess.FRW.TTDataAccess.DAComCon
    Private ReadOnly objTDll As New WELNONOFRW.FRW.TTDeveloper.StrManip
    Private Const strKey As String = " WHERE BrID=@B AND PrdID=@P AND AcctID=@A"

    ''' <summary>"-1" with the account holder's name (MemLName); "0" with the empty data set's XML when there is no such account.</summary>
    Public Function FnGetAcctName(ByVal strUnqID As String, ByVal strAcctID As Object, ByVal strBrID As String, ByVal strPrdID As Object, ByVal strCusBrID As Object) As String()
        Return Rtn(Sel(strUnqID, "AcctName AS MemLName", strBrID, strPrdID, strAcctID))
    End Function

    ''' <summary>"-1" with SendToEdit, LstModBy and LstModDt of the account; "0" when there is none.</summary>
    Public Function FnFetchRecStat(ByVal strUnqID As String, ByVal strBrID As Object, ByVal strPrdID As Object, ByVal strAcctID As Object) As String()
        Return Rtn(Sel(strUnqID, "IFNULL(SendToEdit,'') AS SendToEdit, IFNULL(LstModBy,'') AS LstModBy, IFNULL(LstModDt,'') AS LstModDt", strBrID, strPrdID, strAcctID))
    End Function

    ''' <summary>"-1" when the account is stored but not approved yet (it may simply be deleted), else "0".</summary>
    Public Function FnAcctEntApprvdChk(ByVal strUnqID As String, ByVal strBrID As Object, ByVal strPrdID As Object, ByVal strAcctID As Object) As String
        Return Flag(strUnqID, "IFNULL(Approve,'N')<>'Y'", strBrID, strPrdID, strAcctID)
    End Function

    ''' <summary>"-1" when the approved account was sent back for editing (it may then be deleted), else "0".</summary>
    Public Function FnAcctEntSendToEditChk(ByVal strUnqID As String, ByVal strBrID As Object, ByVal strPrdID As Object, ByVal strAcctID As Object) As String
        Return Flag(strUnqID, "SendToEdit='Y'", strBrID, strPrdID, strAcctID)
    End Function

    ''' <summary>"-1" when deleted; "0" with message E002 when there was no such account.</summary>
    Public Function FnDelAcctEntMst(ByVal strUnqID As String, ByVal strBrID As Object, ByVal strPrdID As Object, ByVal strAcctID As Object, ByVal strLang As String) As String()
        If objDA.FnExecNonQuery(strUnqID, "DELETE FROM INT_tAcctMst" & strKey, "@B", strBrID, "@P", strPrdID, "@A", strAcctID) > 0 Then Return New String() {"-1", ""}
        Return New String() {"0", New WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage().FuncAppendMessage("", "E002", "Error", objTDll.FNReadResource("E002", strLang, "MSG"), "")}
    End Function

    ''' <summary>"-1" with the branch name (Table), product description (Table1) and, when the GL head is known, its name (Table2); "0" when branch or product is unknown.</summary>
    Public Function FnGetDescFld(ByVal strUnqID As String, ByVal strBrID As Object, ByVal strPrdID As Object, ByVal strGLHeadID As Object) As String()
        Dim ds As New DataSet
        For Each arrQry As String() In New String()() {New String() {"SELECT BrName FROM GEN_tBranch WHERE BrID=@K", strBrID}, New String() {"SELECT PrdDesc FROM GEN_tProduct WHERE PrdID=@K", strPrdID}, New String() {"SELECT HeadName FROM INT_tGLHead WHERE GLHeadId=@K", strGLHeadID & ""}}
            Dim dt As DataTable = objDA.FnGetDataSet(strUnqID, arrQry(0), "@K", arrQry(1)).Tables(0).Copy()
            If dt.Rows.Count = 0 Then Exit For
            dt.TableName = "Table" & IIf(ds.Tables.Count = 0, "", ds.Tables.Count)
            ds.Tables.Add(dt)
        Next
        If ds.Tables.Count < 2 Then Return New String() {"0", ""}
        Return New String() {"-1", objTDll.FnDSToXML(ds)}
    End Function

    ''' <summary>Stores the account of the reply XML (with its approval columns); its messages then end with P006.</summary>
    Public Function FuncInsIntAcctsMst(ByVal strXml As String, ByVal AllowOverride As Boolean) As String()
        Dim dt As DataTable = objTDll.FnXMLToDS(strXml, "").Tables("INT_tAcctMst")
        Return Done(objDA.FnInsertTable(UnqID(strXml), "INT_tAcctMst", dt), dt, strXml, "P006")
    End Function

    ''' <summary>
    ''' Writes the reply XML's account over the stored one, keeping the replaced row in the history. For a modify (MC)
    ''' its messages then end with P001.
    ''' </summary>
    Public Function FuncUpdIntAcctsMst(ByVal strXml As String, ByVal AllowOverride As Boolean) As String()
        Dim strUnqID As String = UnqID(strXml)
        Dim dt As DataTable = objTDll.FnXMLToDS(strXml, "").Tables("INT_tAcctMst")
        Dim dr As DataRow = dt.Rows(0)
        Dim dtOld As DataTable = Sel(strUnqID, "*", dr("BrID"), dr("PrdID"), dr("AcctID")).Tables(0)
        If dtOld.Rows.Count > 0 Then objDA.FnInsertTable(strUnqID, "INT_tAcctMst_H", dtOld)
        Return Done(objDA.FnUpdateTable(strUnqID, "INT_tAcctMst", dt, "BrID", "PrdID", "AcctID"), dt, strXml, If(Tag(strXml, "evOprtnTag") = "MC", "P001", ""))
    End Function

    ''' <summary>
    ''' "-1" with the stored account (table "Table"), or for history (H) the history entry whose
    ''' HistID is strHistID, with an empty DGLHeadId for the GL head's name; "0" when there is none.
    ''' </summary>
    Public Function FuncFetchIntAcctsMst(ByVal strUnqID As String, ByVal strOprtn As String, ByVal strMnuID As String, ByVal strBrID As String, ByVal strPrdID As String, ByVal strAcctID As String, ByVal strHistID As String) As String()
        If strOprtn = "H" Then Return Rtn(objDA.FnGetDataSet(strUnqID, "SELECT *, '' AS DGLHeadId FROM INT_tAcctMst_H WHERE HistID=@H", "@H", strHistID))
        Return Rtn(Sel(strUnqID, "*, '' AS DGLHeadId", strBrID, strPrdID, strAcctID))
    End Function

    Private Function Sel(ByVal strUnqID As String, ByVal strWhat As String, ByVal strBrID As Object, ByVal strPrdID As Object, ByVal strAcctID As Object) As DataSet
        Return objDA.FnGetDataSet(strUnqID, "SELECT " & strWhat & " FROM INT_tAcctMst" & strKey, "@B", strBrID, "@P", strPrdID, "@A", strAcctID)
    End Function

    Private Function Flag(ByVal strUnqID As String, ByVal strCond As String, ByVal strBrID As Object, ByVal strPrdID As Object, ByVal strAcctID As Object) As String
        Return IIf(CInt(objDA.FnExecScalar(strUnqID, "SELECT COUNT(*) FROM INT_tAcctMst" & strKey & " AND " & strCond, "@B", strBrID, "@P", strPrdID, "@A", strAcctID)) > 0, "-1", "0")
    End Function

    Private Function Rtn(ByVal ds As DataSet) As String()
        If ds.Tables(0).Rows.Count = 0 Then Return New String() {"0", "<NewDataSet />"}
        Return New String() {"-1", objTDll.FnDSToXML(ds)}
    End Function

    ''' <summary>The result of a write: the messages of the XML, with strMsgID added when a row was written.</summary>
    Private Function Done(ByVal intRows As Integer, ByVal dt As DataTable, ByVal strXml As String, ByVal strMsgID As String) As String()
        Dim dr As DataRow = dt.Rows(0)
        Dim strMsg As String = Tag(strXml, "MESSAGES")
        If intRows > 0 And strMsgID <> "" Then strMsg = New WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage().FuncAppendMessage(strMsg, strMsgID, "Process", objTDll.FNReadResource(strMsgID, Tag(strXml, "evUsrBrwLang"), "MSG"), "")
        Return New String() {IIf(intRows > 0, "-1", "0"), strMsg, dr("BrID") & "|" & dr("PrdID") & "|" & dr("AcctID")}
    End Function

    ''' <summary>The connection id the screen works under, from the session values of its XML (user, menu and time, as the screen joins them).</summary>
    Private Shared Function UnqID(ByVal strXml As String) As String
        Return Tag(strXml, "evUsrId") & Tag(strXml, "evMnuId") & Tag(strXml, "evDateTime")
    End Function

    Private Shared Function Tag(ByVal strXml As String, ByVal strTag As String) As String
        Return WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage.GetTagValue(strXml, strTag)
    End Function
End Class
