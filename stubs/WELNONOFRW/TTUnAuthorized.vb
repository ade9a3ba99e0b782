' Stand-in for the outside framework (WELNONOFRW): the maker-checker approval queue, kept in FRW_tUnAuth
' on the caller's connection. Menus that need approval are listed in FRW_tMnuApprv.
Imports TTDataAccess.FRW.TTDataAccess

Namespace WELNONOFRW.FRW.TTUnAuthorized
    Partial Public Class TTUnAuthorized

        Protected ReadOnly objCon As New DAComCon
        Private Const PENDING As String = "MNUID = @MNUID AND SCRMNVAL = @SCRMNVAL AND STATUS = 'U'"
        ' The id of the entry that the last FnReject by menu and key rejected, Nothing when it rejected none.
        Private objRejected As Object

        Public Sub FuncInitComp()
        End Sub

        ''' <summary>"-1" when the menu needs approval, "0" when approval is not set for it.</summary>
        Public Function FnChkApprv(ByVal strUnqID As String, ByVal strMnuID As String) As String()
            Dim objCount As Object = objCon.FnExecScalar(strUnqID, "SELECT COUNT(*) FROM FRW_tMnuApprv WHERE MnuID = @MnuID AND ApprvReq = 'Y'", "@MnuID", strMnuID)
            Return FnResult(If(CLng(objCount) > 0, "-1", "0"), "")
        End Function

        ''' <summary>Queues the screen XML for the menu and key, replacing an entry pending for them; (1) is the entry's id.</summary>
        Public Function FnInsertUnAuth(ByVal strUnqID As String, ByVal strMnuID As String, ByVal strScrMnVal As String, ByVal strOprBrID As String,
                                       ByVal strDispFields As String, ByVal strCrtdBy As String, ByVal strCrtdDt As String, ByVal strScrXml As String) As String()
            objCon.FnExecNonQuery(strUnqID, "DELETE FROM FRW_tUnAuth WHERE " & PENDING, "@MNUID", strMnuID, "@SCRMNVAL", strScrMnVal)
            objCon.FnExecNonQuery(strUnqID, "INSERT INTO FRW_tUnAuth (SCRXML, MNUID, SCRMNVAL, OPRBRID, DISPFIELDS, CRTDBY, CRTDDT) VALUES (@SCRXML, @MNUID, @SCRMNVAL, @OPRBRID, @DISPFIELDS, @CRTDBY, @CRTDDT)",
                "@SCRXML", strScrXml, "@MNUID", strMnuID, "@SCRMNVAL", strScrMnVal, "@OPRBRID", strOprBrID, "@DISPFIELDS", strDispFields, "@CRTDBY", strCrtdBy, "@CRTDDT", strCrtdDt)
            Return FnResult("-1", CStr(objCon.FnExecScalar(strUnqID, "SELECT last_insert_rowid()")))
        End Function

        ''' <summary>Replaces the XML of the entry pending for the menu and key: "-1", or "0" when none is pending.</summary>
        Public Function FnUpdateUnAuth(ByVal strUnqID As String, ByVal strMnuID As String, ByVal strScrMnVal As String, ByVal strOprBrID As String,
                                       ByVal strDispFields As String, ByVal strScrXml As String, ByVal strCrtdBy As String, ByVal strCrtdDt As String) As String()
            Dim intRows As Integer = objCon.FnExecNonQuery(strUnqID, "UPDATE FRW_tUnAuth SET SCRXML = @SCRXML, DISPFIELDS = @DISPFIELDS, OPRBRID = @OPRBRID, CRTDBY = @CRTDBY, CRTDDT = @CRTDDT WHERE " & PENDING,
                "@SCRXML", strScrXml, "@DISPFIELDS", strDispFields, "@OPRBRID", strOprBrID, "@CRTDBY", strCrtdBy, "@CRTDDT", strCrtdDt, "@MNUID", strMnuID, "@SCRMNVAL", strScrMnVal)
            Return FnResult(If(intRows > 0, "-1", "0"), "")
        End Function

        ''' <summary>"-1" with the entry pending for the menu and key, "0" when none is.</summary>
        Public Function FnFetchFrmUnAuth(ByVal strUnqID As String, ByVal strMnuID As String, ByVal strScrMnVal As String, ByVal strOprBrID As String) As String()
            Return FnRowResult(objCon.FnGetDataSet(strUnqID, "SELECT * FROM FRW_tUnAuth WHERE " & PENDING, "@MNUID", strMnuID, "@SCRMNVAL", strScrMnVal), "-1")
        End Function

        ''' <summary>"-1" with the entry of that id, "0" when there is none.</summary>
        Public Function FnGETUnAuth(ByVal strUnqID As String, ByVal strPKID As String) As String()
            Return FnRowResult(objCon.FnGetDataSet(strUnqID, "SELECT * FROM FRW_tUnAuth WHERE UNAUTHID = @UNAUTHID", "@UNAUTHID", strPKID), "-1")
        End Function

        ''' <summary>"1" with the entry, now approved; "2" when the approver made the entry; "3" when nothing is pending.</summary>
        Public Function FnApprove(ByVal strUnqID As String, ByVal strMnuID As String, ByVal strScrMnVal As String, ByVal strOprBrID As String,
                                  ByVal strUsrID As String, ByVal strApprvDt As String) As String()
            Dim dsEntry As DataSet = objCon.FnGetDataSet(strUnqID, "SELECT * FROM FRW_tUnAuth WHERE " & PENDING, "@MNUID", strMnuID, "@SCRMNVAL", strScrMnVal)
            If dsEntry.Tables(0).Rows.Count = 0 Then Return FnResult("3", "")
            Dim drEntry As DataRow = dsEntry.Tables(0).Rows(0)
            If String.Equals(Convert.ToString(drEntry("CRTDBY")), strUsrID, StringComparison.OrdinalIgnoreCase) Then Return FnResult("2", "")
            objCon.FnExecNonQuery(strUnqID, "UPDATE FRW_tUnAuth SET STATUS = 'A', LSTAPPRVDBY = @BY, LSTAPPRVDDT = @DT WHERE UNAUTHID = @UNAUTHID",
                "@BY", strUsrID, "@DT", strApprvDt, "@UNAUTHID", drEntry("UNAUTHID"))
            drEntry("LSTAPPRVDBY") = strUsrID
            drEntry("LSTAPPRVDDT") = strApprvDt
            Return FnRowResult(dsEntry, "1")
        End Function

        ''' <summary>
        ''' "-1" when the pending entry of the menu and key is marked rejected, "0" when nothing is pending.
        ''' Called with the screen XML in place of the menu, it keeps that XML (with the reject remark) on the
        ''' entry that this object's last call by menu and key rejected: "-1", or "0" when that call rejected none.
        ''' </summary>
        Public Function FnReject(ByVal strUnqID As String, ByVal strMnuID As Object, ByVal strScrMnVal As String, ByVal strOprBrID As String) As String()
            Dim intRows As Integer
            If Convert.ToString(strMnuID).TrimStart().StartsWith("<") Then
                intRows = objCon.FnExecNonQuery(strUnqID, "UPDATE FRW_tUnAuth SET SCRXML = @SCRXML WHERE UNAUTHID = @UNAUTHID", "@SCRXML", strMnuID, "@UNAUTHID", objRejected)
            Else
                objRejected = objCon.FnExecScalar(strUnqID, "SELECT UNAUTHID FROM FRW_tUnAuth WHERE " & PENDING, "@MNUID", strMnuID, "@SCRMNVAL", strScrMnVal)
                intRows = objCon.FnExecNonQuery(strUnqID, "UPDATE FRW_tUnAuth SET STATUS = 'R' WHERE UNAUTHID = @UNAUTHID", "@UNAUTHID", objRejected)
            End If
            Return FnResult(If(intRows > 0, "-1", "0"), "")
        End Function

        ''' <summary>"-1" when the entries of the menu and key are deleted, "0" when there were none.</summary>
        Public Function FnDeleteUnAuth(ByVal strUnqID As String, ByVal strMnuID As String, ByVal strScrMnVal As String, ByVal strOprBrID As String) As String()
            Dim intRows As Integer = objCon.FnExecNonQuery(strUnqID, "DELETE FROM FRW_tUnAuth WHERE MNUID = @MNUID AND SCRMNVAL = @SCRMNVAL", "@MNUID", strMnuID, "@SCRMNVAL", strScrMnVal)
            Return FnResult(If(intRows > 0, "-1", "0"), "")
        End Function

        ''' <summary>Deletes every entry of the menu and key: "-1".</summary>
        Public Function FnDelUnAuthRecs(ByVal strUnqID As String, ByVal strMnuID As String, ByVal strScrMnVal As String, ByVal strLang As String) As String()
            FnDeleteUnAuth(strUnqID, strMnuID, strScrMnVal, "")
            Return FnResult("-1", "")
        End Function

        ''' <summary>
        ''' The transaction forms take the key XML of a ledger group (table HeaderDetail: ScrID = the menu, OprtnID,
        ''' BrID, InsGrpID, BusnDt, CrtdBy, CrtdDt) and keep it as the entry's XML, under the menu and the key
        ''' OprtnID|BrID|InsGrpID|BusnDt. FnChkApprvTXN: "-1" when the menu needs approval, "0" when it does not.
        ''' </summary>
        Public Function FnChkApprvTXN(ByVal strUnqID As String, ByVal strKeyXml As String) As String()
            Return FnResult(FnChkApprv(strUnqID, FnTxnKey(strKeyXml)("MNU"))(0), "")
        End Function

        ''' <summary>Queues the group: "-1" with the entry's id.</summary>
        Public Function FnInsertUnauthTxn(ByVal strUnqID As String, ByVal strKeyXml As String) As String()
            Dim dicKey As Dictionary(Of String, String) = FnTxnKey(strKeyXml)
            Return FnInsertUnAuth(strUnqID, dicKey("MNU"), dicKey("KEY"), dicKey("BrID"), "", dicKey("CrtdBy"), dicKey("CrtdDt"), strKeyXml)
        End Function

        ''' <summary>As FnApprove, with the user and time of the key XML as the approver.</summary>
        Public Function FnApproveTXN(ByVal strUnqID As String, ByVal strKeyXml As String) As String()
            Dim dicKey As Dictionary(Of String, String) = FnTxnKey(strKeyXml)
            Return FnApprove(strUnqID, dicKey("MNU"), dicKey("KEY"), dicKey("BrID"), dicKey("CrtdBy"), dicKey("CrtdDt"))
        End Function

        ''' <summary>"-1" when the pending entry of the group is marked rejected, "0" when none is pending.</summary>
        Public Function FnRejectTXN(ByVal strUnqID As String, ByVal strKeyXml As String) As String()
            Dim dicKey As Dictionary(Of String, String) = FnTxnKey(strKeyXml)
            Return FnReject(strUnqID, dicKey("MNU"), dicKey("KEY"), dicKey("BrID"))
        End Function

        ''' <summary>"-1" when the entries of the group are deleted, "0" when there were none.</summary>
        Public Function FnDeleteUnAuthTXN(ByVal strUnqID As String, ByVal strKeyXml As String) As String()
            Dim dicKey As Dictionary(Of String, String) = FnTxnKey(strKeyXml)
            Return FnDeleteUnAuth(strUnqID, dicKey("MNU"), dicKey("KEY"), dicKey("BrID"))
        End Function

        ''' <summary>"-1" with the key XML kept by the entry of that id, "0" when there is none.</summary>
        Public Function FnGETUnAuthTXN(ByVal strUnqID As String, ByVal strPKID As String) As String()
            Dim objXml As Object = objCon.FnExecScalar(strUnqID, "SELECT SCRXML FROM FRW_tUnAuth WHERE UNAUTHID = @UNAUTHID", "@UNAUTHID", strPKID)
            If objXml Is Nothing OrElse IsDBNull(objXml) Then Return FnResult("0", "")
            Return FnResult("-1", CStr(objXml))
        End Function

        ''' <summary>The queue key of a group: OprtnID|BrID|InsGrpID|BusnDt, the business date as yyyy-MM-dd.</summary>
        Public Shared Function FnTxnQueueKey(ByVal strOprID As String, ByVal strBrID As String, ByVal strInsGrp As String, ByVal strBusnDt As String) As String
            Dim dtBusn As Date
            If Date.TryParseExact(strBusnDt, {"yyyy-MM-dd", "dd-MM-yyyy", "dd/MM/yyyy"}, Globalization.CultureInfo.InvariantCulture, Globalization.DateTimeStyles.None, dtBusn) Then strBusnDt = dtBusn.ToString("yyyy-MM-dd")
            Return strOprID & "|" & strBrID & "|" & strInsGrp & "|" & strBusnDt
        End Function

        ''' <summary>The values of the key XML's first row, with MNU (the menu, ScrID) and KEY (FnTxnQueueKey).</summary>
        Public Shared Function FnTxnKey(ByVal strKeyXml As String) As Dictionary(Of String, String)
            Dim dicKey As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
            For Each strName As String In {"ScrID", "OprtnID", "BrID", "InsGrpID", "BusnDt", "CrtdBy", "CrtdDt"}
                dicKey(strName) = ""
            Next
            For Each xVal As XElement In XElement.Parse(strKeyXml).Elements().First().Elements()
                dicKey(xVal.Name.LocalName) = xVal.Value
            Next
            dicKey("MNU") = dicKey("ScrID")
            dicKey("KEY") = FnTxnQueueKey(dicKey("OprtnID"), dicKey("BrID"), dicKey("InsGrpID"), dicKey("BusnDt"))
            Return dicKey
        End Function

        Protected Shared Function FnRowResult(ByVal dsEntry As DataSet, ByVal strFound As String) As String()
            If dsEntry.Tables(0).Rows.Count = 0 Then Return FnResult("0", "")
            Return FnResult(strFound, dsEntry.GetXml())
        End Function

        Protected Shared Function FnResult(ByVal strStatus As String, ByVal strXml As String) As String()
            Return New String() {strStatus, strXml, ""}
        End Function

        ''' <summary>The same class, reached as TTUnAuthorized.TTUnAuthorized where a file imports both the namespace and the class.</summary>
        Public Class TTUnAuthorized
            Inherits WELNONOFRW.FRW.TTUnAuthorized.TTUnAuthorized
        End Class

    End Class
End Namespace
