' Posts a partial-closure loan transaction: the screen XML is loaded into dsLon, and the
' business-purpose XML in strBsnsXML is validated, reshaped and written to the instalment ledger.
' Follow-up demand, approval and ledger-header steps then run in the same database transaction.
' Throughout, a status element of "-1" lets processing continue and leads to a commit, while "0"
' stops later steps and leads to a rollback. The connection keyed by strUniqueID is opened before
' validation, the transaction is begun only after validation passes, and the Finally block always
' calls close.
Option Strict Off
Imports System.Data.SqlClient
Imports System.Math
Imports TTDataAccess.FRW.TTDataAccess
Imports WELNONOFRW.FRW
Imports WELNONO.DAL_WELNONO
Imports WELNONO.DAL_Loans

Namespace OM_Loans
Partial Public Class OM_PartialClosure

#Region "Variable Declaration"

#End Region

#Region "Transaction Related Code"

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' Function to update the details into LON_tInstLdgr_H/LON_tInstLdgr_D table
    ''' </summary>
    ''' <param name="strXML"></param>
    ''' <returns>Array of string (0-Status)</returns>
    ''' <remarks>
    ''' </remarks>
    ''' -----------------------------------------------------------------------------
    Private Function FnUpdateTransDet(ByVal strXML As String, ByVal AllowOverride As Boolean) As String()

        Dim objDS, objDS2 As DataSet
        Dim i, j As Integer
        Dim strArrBusRVal(2), strErrCoDesc As String
        Dim strArrInstPost(4) As String
        Dim strArrBusIVal(2) As String
        Dim strTagValue1 As String
        Dim strArrBusPurp(2) As String

        ' Set to "Y" whenever a failure has already put its own message in StrErrMsg, so the final
        ' rollback does not also append the generic E001 error.
        Dim strValidStatus As String = "N"
        Try
            objDS = New DataSet
            dsHdrUnqDet = New DataSet
            dsHdrDet = New DataSet
            objDS2 = New DataSet


            ' Fills dsLon from the incoming XML; dsLon is later edited and serialized back into
            ' both the ledger request and the returned result.
            objXMLMsg.FuncGetXMLString(strXML, ColnEntVar, dsLon, StrErrMsg, XMLSchema)

            Dim strTranStrXML As String


            ' With no business-purpose XML nothing is validated or posted; the status elements are
            ' then still Nothing, which equals neither "-1" nor "0", so the final else branch
            ' runs.
            If strBsnsXML <> "" Then

                ' Unescapes both single- and double-escaped angle brackets, then wraps the text
                ' under one root so the rule validator receives a single document.
                strTranStrXML = strXML.Replace("&lt;", "<")
                strTranStrXML = strTranStrXML.Replace("&gt;", ">")
                strTranStrXML = strTranStrXML.Replace("&amp;gt;", ">")
                strTranStrXML = strTranStrXML.Replace("&amp;lt;", "<")
                strTranStrXML = String.Concat("<MAINTAG>", strTranStrXML, "</MAINTAG>")
                strConn = objBConfg.GetCnStr
                ' Opens the connection registered under strUniqueID; the transaction calls and the
                ' Finally block use the same key.
                objTxn.FuncCreateConnection(strUniqueID, strConn)
                ScrXmlCaption = _ScrXmlCaption
                StrtblNm = "LON_tInstLdgrHdr"

                'Bus validation
                strArrBusRVal = ObjDalBusnValdn.Fn_SAM_sBusnsValdn(strUniqueID, strBsnsXML, strMnuId, strOprBrID)
                ' "-1" from the business validation means it passed; any other value sends the
                ' returned error rows to the message-building branch below.
                If strArrBusRVal(0) = "-1" Then
                    ' Only these four screens run the rule validation, which honours
                    ' AllowOverride; other screens are treated as passed.
                    If strScrID = "LS42" Or strScrID = "LS25" Or strScrID = "LS92" Or strScrID = "LS90" Then
                        strArrBusRVal = ObjBRVal.FnBrValidation(strMnuId, strTranStrXML, strOperation, strUniqueID, strLang, AllowOverride, _ScrXmlCaption, strLogDt, strUserID, "", "")
                    Else
                        strArrBusRVal(0) = "-1"
                    End If
                    ' Any result other than "0" continues to posting, so an unexpected status is
                    ' handled like a pass.
                    If strArrBusRVal(0) <> "0" Then
                        Dim dsAccr As DataSet
                        dsAccr = New DataSet
                        dsAccr = objTdll.FnXMLToDS(strBsnsXML, "")
                        ' Example: rows Auto and X with AutoCr 10 and 20 end as 20 and 20, and the
                        ' Auto row is marked "I".
                        For i = 0 To dsAccr.Tables(0).Rows.Count - 1

                            ' An Auto row takes AutoCr from the row after it; an Auto row that is
                            ' the last row keeps its own AutoCr.
                            If dsAccr.Tables(0).Rows(i).Item("Purpose") = "Auto" Then
                                If i + 1 < dsAccr.Tables(0).Rows.Count Then
                                    dsAccr.Tables(0).Rows(i).Item("AutoCr") = dsAccr.Tables(0).Rows(i + 1).Item("AutoCr")
                                End If

                                dsAccr.Tables(0).Rows(i).Item("GrdRecStatus") = "I"
                                dsAccr.Tables(0).Rows(i).Item("GrdRecStatus") = "I"
                            End If
                        Next
                        ' strTxnFlg tells the Catch block that a transaction exists and must be
                        ' rolled back.
                        objTxn.FuncBeginTransaction(strUniqueID, DAComCon.UdtTransactionLevel.ReadCommitted)
                        strTxnFlg = "Y"
                        ' Only the first row's Purpose decides the Auto path, both here and in the
                        ' insert-versus-update choice below.
                        strTagValue1 = dsAccr.Tables(0).Rows(0).Item("Purpose")
                        If strTagValue1 = "Auto" Then
                            ' When the group's account is found ("-1"), the first row's product
                            ' and account number are replaced with the returned values.
                            strArrBusPurp = objBnkSys.FnSAM_sGetAcctFrmIDH(strUniqueID, strOprBrID, intInsGrp, strBusnDt, dsAccr.Tables(0).Rows(0).Item("InsGrpSlNo"))
                            If strArrBusPurp(0) = "-1" Then
                                objDS = objTdll.FnXMLToDS(strArrBusPurp(1), "")
                                dsAccr.Tables(0).Rows(0).Item("TxnProduct") = objDS.Tables(0).Rows(0).Item("TxnPrdID")
                                dsAccr.Tables(0).Rows(0).Item("TxnACNo") = objDS.Tables(0).Rows(0).Item("TxnAcctNo")
                            End If

                            ' Existing ledger entries of the group are deleted so the Auto case
                            ' can insert them again; this call's status replaces the validation
                            ' status checked at the demand-detail step.
                            strArrBusRVal = ObjILP.FnDeleteInstLdgrEntry(strUniqueID, strOprBrID, strBusnDt, intInsGrp, "LON", "N")
                        End If
                        'Bus Posting
                        strBsnsXML = objTdll.FnDSToXML(dsAccr)
                        ' Puts the reshaped business XML back into the control table and
                        ' re-serializes dsLon, because the ledger posting reads strXML, not
                        ' dsAccr.
                        dsLon.Tables("TBLCONTROL").Rows(0).Item("BOXML") = strBsnsXML
                        strXML = objXMLMsg.FuncSetXMLString(ColnEntVar, dsLon, StrErrMsg)
                        ObjILP.ScrXmlCaption = ScrXmlCaption

                        ' Auto or IDH-fetched groups are inserted afresh; otherwise the existing
                        ' group is updated.
                        If strIDHFetch = "Y" Or strTagValue1 = "Auto" Then
                            strArrInstPost = ObjILP.FnInsertInstLdgrEntry(strUniqueID, strXML, "LON", "", AllowOverride, 0)
                        Else
                            strArrInstPost = ObjILP.FnUpdateInstLdgrEntry(strUniqueID, strXML, "LON", "", AllowOverride, 0)
                        End If
                        ' On success element 4 carries messages and element 1 the instalment group
                        ' number used by every later step.
                        If strArrInstPost(0) = "-1" Then

                            StrErrMsg = strArrInstPost(4)
                            intInsGrp = strArrInstPost(1)

                            ' Each follow-up runs only while the current status is not "0", so the
                            ' first failing step skips the rest and leads to a rollback; the
                            ' demand-detail insert is limited to three screens and skipped when
                            ' strAppTag is "Y".
                            If (strScrID = "LS42" Or strScrID = "LS92" Or strScrID = "LS90") And strAppTag <> "Y" And strArrBusRVal(0) <> "0" Then
                                strArrBusRVal = objDalTxn.Fn_LON_sDmdDet_INS(strUniqueID, strMnuId, intInsGrp.ToString, strOprBrID, strBsnsXML)
                            End If
                            If strArrBusRVal(0) <> "0" Then
                                strArrBusRVal = objDalTxn.FnUpdateUnauthTxn(strUniqueID, FnRtnXMLForApprvl())
                            End If
                            If strArrBusRVal(0) <> "0" Then
                                If strAppTag = "Y" Then
                                    strArrBusRVal = objDalTxn.Fn_LON_sINSInstLdgr_H(strOprBrID, intInsGrp, strBusnDt, strUniqueID)
                                End If
                                If strIDHFetch = "Y" And strArrBusRVal(0) <> "0" Then
                                    strArrBusRVal = objApprval.FnInsertUnauthTxn(strUniqueID, FnRtnXMLForApprvl())
                                End If
                            End If
                        Else
                            ' A failed posting becomes status "0" with its own message from
                            ' element 1, and strValidStatus marks that message as already
                            ' reported.
                            strArrBusRVal(0) = "0"
                            StrErrMsg = strArrInstPost(1)
                            strValidStatus = "Y"
                        End If
                    Else
                        strArrBusRVal(0) = "0"
                        StrErrMsg = strArrBusRVal(1)
                        strValidStatus = "Y"
                    End If
                Else
                    ' Each returned error row becomes a VALIDATION message: the localized text for
                    ' ERRORNO and CTRL followed by the row's VALUE.
                    objDS2 = objTdll.FnXMLToDS(strArrBusRVal(1), "")
                    For j = 0 To (objDS2.Tables(0).Rows.Count - 1)
                        strErrCoDesc = objXMLMsg.FnGetMsg(objDS2.Tables(0).Rows(j).Item("ERRORNO"), strLang, objDS2.Tables(0).Rows(j).Item("CTRL"), StrtblNm, _ScrXmlCaption)
                        strErrCoDesc = strErrCoDesc + " " + objDS2.Tables(0).Rows(j).Item("VALUE")
                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, objDS2.Tables(0).Rows(j).Item("ERRORNO"), "VALIDATION", strErrCoDesc, "")
                    Next
                    strArrBusIVal(0) = "0"
                    strArrBusIVal(1) = StrErrMsg
                    strValidStatus = "Y"

                End If
            End If

            ' "-1" commits and appends P001; "0" without an earlier message rolls back with E001;
            ' any other combination, including an already-reported failure, rolls back without a
            ' generic message.
            If strArrBusRVal(0) = "-1" Then
                objTxn.FuncCommitTransaction(strUniqueID)
                StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P001", "PROCESS", objTdll.FNReadResource("P001", strLang, "MSG"), "")
            ElseIf strArrBusRVal(0) = "0" And strValidStatus = "N" Then

                objTxn.FuncRollbackTransaction(strUniqueID)
                StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "E001", "ERROR", objTdll.FNReadResource("E001", strLang, "MSG"), "")

            Else
                ' In that last case a zero InsGrpID is set to 1 in the returned data.
                If dsLon.Tables("LON_tInstLdgrHdr").Rows(0).Item("InsGrpID") = 0 Then
                    dsLon.Tables("LON_tInstLdgrHdr").Rows(0).Item("InsGrpID") = 1
                End If
                objTxn.FuncRollbackTransaction(strUniqueID)
            End If

            ' Element 1 is overwritten with dsLon plus all messages, so callers read the status
            ' from element 0 and the screen data from element 1.
            strArrBusRVal(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsLon, StrErrMsg)

            Return strArrBusRVal
        Catch
            ' Rolls back only if the transaction was begun, then rethrows; the Finally block still
            ' closes the connection.
            If strTxnFlg = "Y" Then
                objTxn.FuncRollbackTransaction(strUniqueID)
            End If
            Throw
        Finally
            objTxn.FuncCloseConnection(strUniqueID)
        End Try

    End Function

#End Region


End Class
End Namespace
