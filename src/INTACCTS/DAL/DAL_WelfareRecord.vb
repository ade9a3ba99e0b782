Namespace INTACCTS.DAL
    ''' <summary>
    ''' Storage of a staff welfare register: one row per record, keyed by Slno, in the register's
    ''' own table, with Approve "N" (waiting for approval), "Y" (approved) or "R" (rejected).
    ''' Each register's DAL answers its screen with the codes that screen reads (FnRet).
    ''' </summary>
    Public MustInherit Class DAL_WelfareRecord
        Inherits DALCommon.DAL_Register
        Private ReadOnly strSeqPurpose As String

        Protected Sub New(ByVal strTableName As String, ByVal strPurpose As String)
            MyBase.New(strTableName, "Slno")
            strSeqPurpose = strPurpose
        End Sub

        ''' <summary>Result array: strOkCode when done, the other of "-1"/"0" when not.</summary>
        Protected Shared Function FnRet(ByVal blnDone As Boolean, ByVal strOkCode As String) As String()
            Return New String() {If(blnDone, strOkCode, If(strOkCode = "-1", "0", "-1")), ""}
        End Function

        ''' <summary>Approve of the record, "" when there is none.</summary>
        Protected Function FnRecStatus(ByVal strUnqID As String, ByVal strSlNo As String) As String
            Return "" & objCon.FnExecScalar(strUnqID, "SELECT Approve FROM " & strTable & " WHERE Slno=@Slno", "@Slno", strSlNo)
        End Function

        ''' <summary>"-1" when the record may be viewed (it is approved), else "0".</summary>
        Protected Function FnCanView(ByVal strUnqID As String, ByVal strSlNo As String) As String
            Return If(FnRecStatus(strUnqID, strSlNo) = "Y", "-1", "0")
        End Function

        ''' <summary>"-1" when the record may be modified (it exists and waits for no approval), else "0".</summary>
        Protected Function FnCanModify(ByVal strUnqID As String, ByVal strSlNo As String) As String
            Dim strStatus As String = FnRecStatus(strUnqID, strSlNo)
            Return If(strStatus <> "" AndAlso strStatus <> "N", "-1", "0")
        End Function

        ''' <summary>
        ''' Saves a new record (the screen's first table, TBLCONTROL) waiting for approval and takes its
        ''' number from the register's sequence once it is stored. False when the number is already used.
        ''' </summary>
        Protected Function FnInsertRec(ByVal strUnqID As String, ByVal strSlNo As String, ByVal strXML As String) As Boolean
            If FnExists(strUnqID, strSlNo) = "-1" Then Return False
            Return FnInsert(strUnqID, strXML, strSeqPurpose)(0) = "-1"
        End Function

        ''' <summary>Writes the modified record, which then waits for approval again. False when there is none.</summary>
        Protected Function FnUpdateRec(ByVal strUnqID As String, ByVal strSlNo As String, ByVal strXML As String) As Boolean
            Return FnModify(strUnqID, strSlNo, strXML)(0) = "-1" AndAlso FnSetApprove(strUnqID, strSlNo, "N") > 0
        End Function

        ''' <summary>
        ''' Approves ("Y") or rejects ("R") a record waiting for approval; False when none waits.
        ''' With strQueueMnu the record's entries under that menu leave the approval queue.
        ''' </summary>
        Protected Function FnSetStatus(ByVal strUnqID As String, ByVal strSlNo As String, ByVal strStatus As String, Optional ByVal strQueueMnu As String = "") As Boolean
            If FnRecStatus(strUnqID, strSlNo) <> "N" OrElse FnSetApprove(strUnqID, strSlNo, strStatus) = 0 Then Return False
            If strQueueMnu <> "" Then Call New WELNONOFRW.FRW.TTUnAuthorized.TTUnAuthorized().FnDelUnAuthRecs(strUnqID, strQueueMnu, strSlNo, "")
            Return True
        End Function

        ''' <summary>Deletes the record; False when there is none.</summary>
        Protected Function FnDeleteRec(ByVal strUnqID As String, ByVal strSlNo As String) As Boolean
            Return FnDelete(strUnqID, strSlNo) > 0
        End Function

        ''' <summary>The rows of a query with empty fields as "", so that every column reaches the screen.</summary>
        Private Function FnRows(ByVal strUnqID As String, ByVal strSQL As String, ByVal ParamArray arrParam() As Object) As DataSet
            Dim ds As DataSet = objCon.FnGetDataSet(strUnqID, strSQL, arrParam)
            For Each dr As DataRow In ds.Tables(0).Rows
                For Each dc As DataColumn In ds.Tables(0).Columns
                    If IsDBNull(dr(dc)) Then dr(dc) = ""
                Next
            Next
            Return ds
        End Function

        ''' <summary>The record as a DataSet, Nothing when there is none.</summary>
        Protected Function FnRecDS(ByVal strUnqID As String, ByVal strSlNo As String) As DataSet
            Dim ds As DataSet = FnRows(strUnqID, "SELECT * FROM " & strTable & " WHERE Slno=@Slno", "@Slno", strSlNo)
            Return If(ds.Tables(0).Rows.Count = 0, Nothing, ds)
        End Function

        ''' <summary>
        ''' The account (INT_tAcctMst) by branch, product and account, or by strKeyID (the three joined):
        ''' "-1" with it; "6" when it is closed and the operation is not a view; "0" when there is none.
        ''' </summary>
        Public Function FnAcctStatus_Sel(ByVal strUnqID As String, ByVal strOPRTN As String, ByVal strMnuID As String, ByVal strBrID As String,
                                         ByVal strPrdID As String, ByVal strAcctID As String, ByVal strKeyID As String) As String()
            Dim ds As DataSet = FnRows(strUnqID, "SELECT * FROM INT_tAcctMst WHERE (@Key = '' AND BrID=@BrID AND PrdID=@PrdID AND AcctID=@AcctID) OR (@Key <> '' AND BrID || PrdID || AcctID = @Key)",
                "@Key", strKeyID, "@BrID", strBrID, "@PrdID", strPrdID, "@AcctID", strAcctID)
            If ds.Tables(0).Rows.Count = 0 Then Return New String() {"0", ""}
            If CStr(ds.Tables(0).Rows(0)("AcctStatus")) = "Closed" AndAlso strOPRTN <> "V" Then Return New String() {"6", ""}
            Return New String() {"-1", objTDll.FnDSToXML(ds)}
        End Function

        ''' <summary>
        ''' Writes the account of a reply-shaped XML (ENTVAR, INT_tAcctMst, MESSAGES) on the connection of its
        ''' session: "-1" when written, "0" when there is no such account; (1) the messages it carried.
        ''' </summary>
        Public Function FnChngAcctStatus_UPD(ByVal strXML As String, ByVal strAllowOverride As String) As String()
            Dim objXMLMsg As New WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage
            Dim objGen As New WELNONOGEN.clsWELNONOGEN
            Dim ColnEntVar() As Collection = Nothing
            Dim ds As New DataSet
            objXMLMsg.FuncGetXMLString(strXML, ColnEntVar, ds, "")
            Dim strUnqID As String = objGen.FnRtnEntColValue(ColnEntVar, "evUsrId") & objGen.FnRtnEntColValue(ColnEntVar, "evMnuId") & objGen.FnRtnEntColValue(ColnEntVar, "evDateTime")
            Dim intRows As Integer = objCon.FnUpdateTable(strUnqID, "INT_tAcctMst", ds.Tables("INT_tAcctMst"), "BrID", "PrdID", "AcctID")
            Return New String() {If(intRows > 0, "-1", "0"), WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage.GetTagValue(strXML, "MESSAGES")}
        End Function

        ''' <summary>"-1" with the branch name (table 0, BrName) and product name (table 1, PrdDesc); "0" when either is unknown.</summary>
        Public Function FnGetDescFld(ByVal strUnqID As String, ByVal strBrID As String, ByVal strPrdID As String, ByVal strExtra As String) As String()
            Dim ds As DataSet = FnRows(strUnqID, "SELECT BrName FROM GEN_tBranch WHERE BrID=@BrID", "@BrID", strBrID)
            Dim dtPrd As DataTable = FnRows(strUnqID, "SELECT PrdDesc FROM GEN_tProduct WHERE PrdID=@PrdID", "@PrdID", strPrdID).Tables(0).Copy()
            dtPrd.TableName = "Table1"
            ds.Tables.Add(dtPrd)
            If ds.Tables(0).Rows.Count = 0 OrElse dtPrd.Rows.Count = 0 Then Return New String() {"0", ""}
            Return New String() {"-1", objTDll.FnDSToXML(ds)}
        End Function

        ''' <summary>"-1" and the record's XML, or "0" when there is none.</summary>
        Protected Function FnFetchRec(ByVal strUnqID As String, ByVal strSlNo As String) As String()
            Return DALReply.FnRows(objCon.FnGetDataSet(strUnqID, "SELECT * FROM " & strTable & " WHERE Slno=@Slno", "@Slno", strSlNo))
        End Function
    End Class
End Namespace
