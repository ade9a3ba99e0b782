' Handles the server side of a loan partial-closure screen. It unpacks an incoming XML message
' into shared fields and sends a confirm request to insert, update, approve or reject according to
' the operation code. It also saves drafts and fetches records for edit, view, history, draft
' recall and unauthorised-record display. FnAsgnXMLToStrVar has to run first, because it sets
' strUniqueID, strOperation, intInsGrp, strBusnDt and strPKID, which the other methods read.
' strUniqueID is the key for every connection and transaction opened through objTxn. Each method
' returns a string array where element 0 is "-1" for success or "0" for failure, and element 1 is
' the reply XML built from ColnEntVar, dsLon and StrErrMsg.
Imports WELNONOFRW.FRW.CBS_Config
Imports WELNONOFRW.FRW.TTDraft
Imports WELNONO.DAL_WELNONO
Imports WELNONO.DAL_Loans
Imports WELNONO.WELNONOGEN
Imports TTDataAccess.FRW
Imports TTDataAccess.FRW.TTDataAccess
Imports WELNONOFRW.FRW.TTXMLMessage
Imports WELNONOFRW.FRW.TTDeveloper
Imports WELNONOFRW.FRW.TTUnAuthorized
Imports System.Xml


Namespace OM_Loans
Partial Public Class OM_PartialClosure



    ''' <summary>
    ''' Parses the message into Coln and DS, stamps it, and writes the re-serialised XML back
    ''' through the ByRef strXML so the caller continues with the stamped version. The envelope
    ''' values (branch, user, operation, menu, screen, dates, language) are copied from Coln into
    ''' class fields for later calls.
    ''' </summary>
    Private Function FnAsgnXMLToStrVar(ByRef strXML As String, ByRef Coln() As Collection, ByRef DS As DataSet)
        Try
            DS = New DataSet
            dsHdrDet = New DataSet
            objXMLMsg.FuncGetXMLString(strXML, Coln, DS, StrErrMsg, XMLSchema)
            ' TxnSrc is forced to "M" before re-serialising, so every downstream call sees this
            ' source value whatever the client sent.
            DS.Tables("TBLCONTROL").Rows(0)("TxnSrc") = "M"
            strXML = objXMLMsg.FuncSetXMLString(Coln, DS, StrErrMsg)
            With objBnkSysGen
                strOprBrID = .FnRtnEntColValue(Coln, "evBrId")
                strUserID = .FnRtnEntColValue(Coln, "evUsrId")
                strOperation = .FnRtnEntColValue(Coln, "evOprtnTag")
                strMnuId = .FnRtnEntColValue(Coln, "evMnuId")
                strScrID = .FnRtnEntColValue(Coln, "evScrId")
                strLogDt = .FnRtnEntColValue(Coln, "evLogDt")
                strCyID = .FnRtnEntColValue(Coln, "evBrCyId")
                strBusnDt = .FnRtnEntColValue(Coln, "evBusnsDt")
                strLang = .FnRtnEntColValue(Coln, "evUsrBrwLang")
                strLogDate = .FnRtnEntColValue(Coln, "evDateTime")
            End With
            strBsnsXML = DS.Tables("TBLCONTROL").Rows(0)("BOXML")
            ' strScrKeyVal names the key parts and strScrMnVal holds their values in the same
            ' order. For example, OprID "1", BrID "001", PrdID "LN" and AcctID "123" give
            ' "1|001|LN|123|" followed by the business date. FnSetDraft uses this value as the key
            ' for a new draft.
            strScrKeyVal = "OprID|BrID|PrdID|AcctID|BusnDt"
            strScrMnVal = DS.Tables("LON_tInstLdgrHdr").Rows(0)("OprID") + "|" + DS.Tables("LON_tInstLdgrHdr").Rows(0)("BrID") + "|" + DS.Tables("LON_tInstLdgrHdr").Rows(0)("PrdID") + "|" + DS.Tables("LON_tInstLdgrHdr").Rows(0)("AcctID") + "|" + strBusnDt
            ' An empty HDU_PK_ID means no draft exists yet. FnFetchForHDU uses this id to load a
            ' draft or an unauthorised record.
            strPKID = DS.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID")
            stroprID = DS.Tables("LON_tInstLdgrHdr").Rows(0)("OprID")
            ' Concatenating the menu id, user id and log timestamp gives a per-request key that
            ' objTxn uses to track the connection and transaction.
            strUniqueID = strMnuId + strUserID + strLogDate
            intInsGrp = DS.Tables("LON_tInstLdgrHdr").Rows(0)("InsGrpID")
            StrtblNm = "LON_tInstLdgrHdr"
            strIDHFetch = DS.Tables("TBLCONTROL").Rows(0)("CHKForIDH")
            strAcctID = DS.Tables("LON_tInstLdgrHdr").Rows(0)("AcctID")
            strJVNo = ""
        Catch ex As Exception
            Throw
        End Try
    End Function


    ''' <summary>
    ''' Dispatches on strOperation. NC and GC insert, MC updates, A approves and R rejects, each
    ''' passing AllowOverride through. An operation code outside these five leaves arrStr with unset
    ''' elements.
    ''' </summary>
    Private Function FnConfirm(ByVal XMLStr As String, ByVal AllowOverride As Boolean) As String()
        Dim arrStr(2) As String
        Dim arrInfo(2) As String
        If arrInfo(0) <> "0" Then
            If strOperation = "NC" Or strOperation = "GC" Then
                arrStr = FnInsertTransDet(XMLStr, AllowOverride)
            ElseIf strOperation = "MC" Then
                arrStr = FnUpdateTransDet(XMLStr, AllowOverride)
            ElseIf strOperation = "A" Then
                arrStr = FnApproveTransDet(XMLStr, AllowOverride)
            ElseIf strOperation = "R" Then
                arrStr = FnReject(XMLStr, AllowOverride)
            End If
        Else
            arrStr(0) = "0"
            arrStr(1) = XMLStr
        End If
        Return arrStr
    End Function

    ''' <summary>
    ''' Saves the current screen as a draft in its own ReadUncommitted transaction. An empty
    ''' HDU_PK_ID inserts a new draft keyed by strScrMnVal; otherwise the draft with that id is
    ''' updated.
    ''' </summary>
    Private Function FnSetDraft(ByVal strXml As String) As String()
        Try
            Dim arrStr(2) As String
            objXMLMsg.FuncGetXMLString(strXml, ColnEntVar, dsLon, StrErrMsg, XMLSchema)
            strConn = objBConfg.GetCnStr
            objTxn.FuncCreateConnection(strUniqueID, strConn)
            objTxn.FuncBeginTransaction(strUniqueID, TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.ReadUncommitted)
            ' The catch block checks this flag, so a rollback is only attempted once a transaction
            ' has been started.
            strTxnFlg = "Y"
            With objDraft
                If dsLon.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID") = "" Then
                    arrStr = .FnInsertDraft(strUniqueID, strMnuId, strScrMnVal, strOprBrID, "", strXml, strUserID, strLogDt)
                Else
                    arrStr = .FnUpdateDraft(strUniqueID, dsLon.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID"), "", strXml, strUserID, strLogDt)
                End If

            End With
            ' A "0" from the draft call rolls back and adds error P026. Any other result commits,
            ' adds message P005 and reports "-1". The connection is closed on both paths before
            ' returning.
            If arrStr(0) = "0" Then
                objTxn.FuncRollbackTransaction(strUniqueID)
                arrStr(0) = "0"
                StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P026", "ERROR", objTdll.FNReadResource("P026", strLang, "MSG"), "")
                arrStr(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsLon, StrErrMsg)
            Else
                objTxn.FuncCommitTransaction(strUniqueID)
                arrStr(0) = "-1"
                StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P005", "Process", objTdll.FNReadResource("P005", strLang, "MSG"), "")
                arrStr(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsLon, StrErrMsg)
            End If
            objTxn.FuncCloseConnection(strUniqueID)
            Return arrStr
        Catch ex As Exception
            If strTxnFlg = "Y" Then
                objTxn.FuncRollbackTransaction(strUniqueID)
                objTxn.FuncCloseConnection(strUniqueID)
            End If
            Throw
        End Try
    End Function


    ''' <summary>
    ''' Rejects a pending transaction in one database transaction of three dependent steps. First
    ''' the approval entry is rejected using the XML from FnRtnXMLForApprvl. Then the instalment
    ''' ledger rejection runs, and then the ledger insert call. Each step runs only if the previous
    ''' one returned "-1", so any failure leaves arrStr(0) at that step's status.
    ''' </summary>
    Private Function FnReject(ByVal Xmlstr As String, ByVal AllowOverride As Boolean) As String()
        Try
            Dim arrStr(2) As String
            strConn = objBConfg.GetCnStr
            objTxn.FuncCreateConnection(strUniqueID, strConn)
            objTxn.FuncBeginTransaction(strUniqueID, TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.ReadUncommitted)
            strTxnFlg = "Y"
            ' FnRtnXMLForApprvl reads OprID from dsLon, so dsLon must already hold the parsed
            ' header row when this runs.
            arrStr = objApprval.FnRejectTXN(strUniqueID, FnRtnXMLForApprvl())
            If arrStr(0) = "-1" Then
                arrStr = objDalTxn.Fn_LON_sInstLdgr_RJT(strUniqueID, strOprBrID, intInsGrp, strBusnDt, AllowOverride)
                If arrStr(0) = "-1" Then
                    arrStr = objDalTxn.Fn_LON_sINSInstLdgr_H(strOprBrID, intInsGrp, strBusnDt, strUniqueID)
                End If
            End If
            ' The transaction is either committed with message P004 or rolled back with error
            ' E001. The flag is then reset to "N" so the catch block does not roll back a
            ' transaction that is already finished.
            If arrStr(0) = "-1" Then
                StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P004", "Process", objTdll.FNReadResource("P004", strLang, "MSG"), "")
                objTxn.FuncCommitTransaction(strUniqueID)
                strTxnFlg = "N"
            Else
                StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "E001", "Error", objTdll.FNReadResource("E001", strLang, "MSG"), "")
                objTxn.FuncRollbackTransaction(strUniqueID)
                strTxnFlg = "N"
            End If
            ' arrStr(1) is replaced by the reply XML, while arrStr(0) keeps the status of the last
            ' step that ran.
            arrStr(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsLon, StrErrMsg)
            Return arrStr
        Catch ex As Exception
            If strTxnFlg = "Y" Then
                objTxn.FuncRollbackTransaction(strUniqueID)
            End If
            Throw
        Finally
            ' The connection is closed in Finally, so it is released on success, on failure and on
            ' an exception.
            objTxn.FuncCloseConnection(strUniqueID)
        End Try
    End Function

    ''' <summary>
    ''' Re-parses the request into ColnEntVar and dsLon. V, M and H are routed to FnFetchForEdit,
    ''' and G and U to FnFetchForHDU. Any other operation returns an empty array.
    ''' </summary>
    Private Function FnSelect(ByVal strXML As String) As String()
        Try
            Dim arrStr(2) As String
            objXMLMsg.FuncGetXMLString(strXML, ColnEntVar, dsLon, StrErrMsg, XMLSchema)
            Select Case strOperation
                Case "V", "M", "H"
                    arrStr = FnFetchForEdit()
                Case "G", "U"
                    arrStr = FnFetchForHDU(strXML)
            End Select
            ' Record status and the approve/reject values are requested for every operation except
            ' draft recall (G) and history (H).
            If strOperation <> "G" And strOperation <> "H" Then
                objBnkSys.FnReturnRecStatusTxn(strUniqueID, strLang, FnRtnXMLForApprvl(), ColnEntVar, Strapprove, StrReject)
            End If
            Return arrStr
        Catch ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Fetches data for a stored item identified by strPKID. U loads an unauthorised transaction
    ''' and G loads a saved draft. A connection is opened without a transaction, and Finally always
    ''' closes it.
    ''' </summary>
    Private Function FnFetchForHDU(ByVal strXml As String) As String()
        Try
            Dim arrStr() As String
            Dim dsTmp As DataSet
            Dim strAccountID As String
            Dim StrBranchID As String
            Dim strProductID As String
            Dim arrCusID() As String
            Dim dsCusID As DataSet
            Dim CntUncmtdTxn As Integer
            Dim strBusDate As String


            strConn = objBConfg.GetCnStr
            objTxn.FuncCreateConnection(strUniqueID, strConn)
            strTxnFlg = "Y"
            arrStr = New String(2) {}
            dsApproval = New DataSet
            dsLon = New DataSet
            objXMLMsg.FuncGetXMLString(strXml, ColnEntVar, dsLon, StrErrMsg, XMLSchema)
            Select Case strOperation
                Case "U"

                    ' The unauthorised header supplies InsGrpID and OprID for dsLon before the
                    ' approval entry is read. These values are only copied when a row is returned.
                    arrStr = objDalTxn.Func_LON_sSelUNAuthorisedRec(strUniqueID, strPKID)
                    dsApproval = objTdll.FnXMLToDS(arrStr(1), "")
                    With dsApproval
                        If .Tables(0).Rows.Count <> 0 Then
                            dsLon.Tables("LON_tInstLdgrHdr").Rows(0)("InsGrpID") = .Tables(0).Rows(0)("InsGrpID")
                            dsLon.Tables("LON_tInstLdgrHdr").Rows(0)("OprID") = .Tables(0).Rows(0)("OprID")
                        End If
                    End With

                    With objApprval
                        arrStr = .FnGETUnAuthTXN(strUniqueID, strPKID)
                    End With

                    ' information to Key out the Unauthorized records if not get the Key Records
                    dsApproval = New DataSet
                    dsApproval = objTdll.FnXMLToDS(arrStr(1), "")
                    With dsApproval
                        If .Tables(0).Rows.Count <> 0 Then
                            strOprBrID = strOprBrID
                            ' The shared fields are overwritten from the approval entry, so the
                            ' queries below and FnGetTxnDetForEdit work on this record's operation
                            ' and instalment group.
                            stroprID = .Tables(0).Rows(0)("OprtnID")
                            intInsGrp = .Tables(0).Rows(0)("InsGrpID")
                            ' The date is parsed with the current culture and re-formatted as
                            ' dd-MM-yyyy before it is passed to the count and key-record queries.
                            strBusnDt = Format(CType(strBusnDt, Date), "dd-MM-yyyy")
                            strMnuId = strMnuId

                            arrStr = objDalTxn.Func_LON_sSelHdrCntForInsGrpID(strUniqueID, intInsGrp, strBusnDt, strOprBrID)
                            ' An empty count result leaves CntUncmtdTxn at 0.
                            If arrStr(1) <> "" Then
                                CntUncmtdTxn = CType(arrStr(1), Integer)
                            End If

                            dsTmp = New DataSet

                            strBusDate = dsApproval.Tables(0).Rows(0)("BusnDt")

                            arrStr = objDalTxn.FnGetKeyRecs(strUniqueID, stroprID, strOprBrID, intInsGrp, strBusnDt)
                            ' Any result other than "0" is treated as found, and the branch,
                            ' product and account are taken from the first key row.
                            If arrStr(0) <> "0" Then
                                dsTmp = objTdll.FnXMLToDS(arrStr(1), "")
                                dsLon.Tables("LON_tInstLdgrHdr").Rows(0)("BrID") = dsTmp.Tables(0).Rows(0)("BrId")
                                dsLon.Tables("LON_tInstLdgrHdr").Rows(0)("PrdID") = dsTmp.Tables(0).Rows(0)("PrdID")
                                dsLon.Tables("LON_tInstLdgrHdr").Rows(0)("AcctID") = dsTmp.Tables(0).Rows(0)("AcctID")
                                dsLon.Tables("LON_tInstLdgrHdr").Rows(0)("CyID") = strCyID
                                dsLon.Tables("TBLCONTROL").Rows(0)("HdrCnt") = CntUncmtdTxn
                                dsLon.Tables("TBLCONTROL").Rows(0)("BOXML") = FnGetTxnDetForEdit()

                                dsCusID = New DataSet
                                arrCusID = New String(2) {}
                                strAccountID = dsLon.Tables("LON_tInstLdgrHdr").Rows(0)("AcctID")
                                StrBranchID = dsLon.Tables("LON_tInstLdgrHdr").Rows(0)("BrID")
                                strProductID = dsLon.Tables("LON_tInstLdgrHdr").Rows(0)("PrdID")
                                ' The customer id is looked up on every screen except LS85. It is
                                ' set only when the lookup returns "-1", and it is set to an empty
                                ' string when the result has no table.
                                If strScrID <> "LS85" Then
                                    arrCusID = objDalTxn.FnGetCusID(strUniqueID, StrBranchID, strProductID, strAccountID)
                                    If arrCusID(0) = "-1" Then
                                        dsCusID = objTdll.FnXMLToDS(arrCusID(1), "")
                                        If dsCusID.Tables.Count > 0 Then
                                            dsLon.Tables("TBLCONTROL").Rows(0)("CusID") = dsCusID.Tables(0).Rows(0)("CusID")
                                        Else
                                            dsLon.Tables("TBLCONTROL").Rows(0)("CusID") = ""
                                        End If
                                    End If
                                End If

                                ' For U, this is the only place that sets success. If no approval
                                ' entry or key record is found, arrStr keeps the status of the
                                ' last call.
                                arrStr(0) = "-1"
                            End If
                        End If
                    End With
                Case "G"
                    ' The draft text is stored with escaped markup. It is unescaped in two passes
                    ' so that GetTagValue can parse it. For example, "&amp;lt;BOXML&amp;gt;" does
                    ' not contain "&lt;" or "&gt;", so it survives the first two replacements and
                    ' becomes "<BOXML>" in the last two.
                    arrStr = objDraft.FnGetDraft(strUniqueID, strPKID)
                    arrStr(1) = arrStr(1).Replace("&lt;", "<")
                    arrStr(1) = arrStr(1).Replace("&gt;", ">")
                    arrStr(1) = arrStr(1).Replace("&amp;gt;", ">")
                    arrStr(1) = arrStr(1).Replace("&amp;lt;", "<")

                    ' Each GetTagValue call re-parses the whole draft, so the unescaped text must
                    ' be well-formed XML or LoadXml throws.
                    dsLon.Tables("TBLCONTROL").Rows(0)("BOXML") = GetTagValue(arrStr(1), "BOXML")
                    dsLon.Tables("TBLCONTROL").Rows(0)("HdrCnt") = GetTagValue(arrStr(1), "HdrCnt")
                    dsLon.Tables("LON_tInstLdgrHdr").Rows(0)("OprID") = GetTagValue(arrStr(1), "OprID")
                    dsLon.Tables("LON_tInstLdgrHdr").Rows(0)("BrID") = GetTagValue(arrStr(1), "BrID")
                    dsLon.Tables("LON_tInstLdgrHdr").Rows(0)("DBrID") = GetTagValue(arrStr(1), "DBrID")
                    dsLon.Tables("LON_tInstLdgrHdr").Rows(0)("PrdID") = GetTagValue(arrStr(1), "PrdID")
                    dsLon.Tables("LON_tInstLdgrHdr").Rows(0)("AcctID") = GetTagValue(arrStr(1), "AcctID")
                    dsLon.Tables("LON_tInstLdgrHdr").Rows(0)("DAcctID") = GetTagValue(arrStr(1), "DAcctID")
                    dsLon.Tables("LON_tInstLdgrHdr").Rows(0)("InsGrpID") = GetTagValue(arrStr(1), "InsGrpID")
                    dsLon.Tables("LON_tInstLdgrHdr").Rows(0)("CyID") = strCyID
                    ' Writing the key back into HDU_PK_ID means a later FnSetDraft updates this
                    ' draft instead of inserting a new one.
                    dsLon.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID") = strPKID
            End Select
            ' Any status other than "-1", including a G fetch whose draft call did not return
            ' "-1", adds validation message V017. The reply XML is always rebuilt from dsLon.
            If arrStr(0) = "-1" Then
            Else
                StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "V017", "VALIDATION", objTdll.FNReadResource("V017", strLang, "MSG"), "")
            End If
            arrStr(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsLon, StrErrMsg)
            Return arrStr
        Catch ex As Exception
            Throw
        Finally
            objTxn.FuncCloseConnection(strUniqueID)
        End Try
    End Function

    ''' <summary>
    ''' Loads transaction details for edit (M), history (H) or view (V). FnGetTxnDetForEdit returns
    ''' either the detail XML or one of the codes "0", "2" or "3", and each code maps to its own
    ''' message.
    ''' </summary>
    Private Function FnFetchForEdit() As String()
        Try
            Dim Fnstr As String
            Dim strTmp As String
            Dim arrStr() As String
            Dim IntlDRHdrCnt As Integer
            strConn = objBConfg.GetCnStr
            objTxn.FuncCreateConnection(strUniqueID, strConn)
            strTxnFlg = "Y"
            arrStr = New String(2) {}
            If strOperation = "M" Or strOperation = "H" Or strOperation = "V" Then
                Fnstr = FnGetTxnDetForEdit()
                If strOperation = "V" Then
                    dsLon.Tables("TBLCONTROLDEF").Rows(0)("DynTlBrChange") = "P|Y"
                End If
                ' On success, the uncommitted header count is fetched with strBusnDt as it stands.
                ' Only afterwards is strBusnDt re-formatted to dd-MM-yyyy, which is the reverse of
                ' the order used in FnFetchForHDU.
                If Fnstr <> "0" And Fnstr <> "2" And Fnstr <> "3" Then
                    With objDalTxn
                        arrStr = .Func_LON_sSelHdrCntForInsGrpID(strUniqueID, intInsGrp, strBusnDt, strOprBrID)
                        If arrStr(1) <> "" Then
                            IntlDRHdrCnt = CType(arrStr(1), Integer)
                        End If
                        dsLon.Tables("LON_tInstLdgrHdr").Rows(0)("OprID") = stroprID
                        dsLon.Tables("TBLCONTROL").Rows(0)("HdrCnt") = IntlDRHdrCnt
                        strBusnDt = Format(CType(strBusnDt, Date), "dd-MM-yyyy")
                        dsLon.Tables("TBLCONTROL").Rows(0)("BOXML") = Fnstr
                        ' The AcctStsID column receives the operation code, so the reply shows
                        ' whether the fetch was M, H or V.
                        dsLon.Tables("TBLCONTROL").Rows(0)("AcctStsID") = strOperation
                        arrStr(0) = "-1"
                    End With
                ElseIf Fnstr = "2" Then
                    arrStr(0) = "0"
                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "V038", "Process", objTdll.FNReadResource("V038", strLang, "MSG"), "")
                ElseIf Fnstr = "3" Then
                    arrStr(0) = "0"
                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P019", "Process", objTdll.FNReadResource("P019", strLang, "MSG"), "")
                Else
                    arrStr(0) = "0"
                    ' For "0", the caption of the InsGrpID field is read from the screen caption
                    ' XML and inserted as a parameter into message V002.
                    StrMsgParam = clsXMLMessage.FnReadCaption(_ScrXmlCaption, StrtblNm, "InsGrpID")
                    strerrmsg1 = objTdll.FNReadResource("V002", strLang, "MSG")
                    strTmp = clsXMLMessage.FnAssgnMsgParam(StrMsgParam, strerrmsg1)
                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "V002", "VALIDATION", strTmp, "")
                End If
            End If
            arrStr(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsLon, StrErrMsg)
            Return arrStr
        Catch ex As Exception
            Throw
        Finally
            objTxn.FuncCloseConnection(strUniqueID)
        End Try
    End Function


    ''' <summary>
    ''' Builds the one-row HeaderDetail table that the approval calls use to identify a transaction.
    ''' It holds the menu id as ScrID, the operation and instalment group, the operating branch, the
    ''' business date, the fixed source "LOAN" and the creator details, and is serialised by
    ''' FnDSToXML.
    ''' </summary>
    Private Function FnRtnXMLForApprvl() As String
        Try
            Dim coln As DataColumnCollection
            Dim dr As DataRow
            dsApproval = New DataSet
            Dim arrStr(2) As String
            With dsApproval
                .DataSetName = "DETAIL"
                .Tables.Add("Table")
                coln = .Tables(0).Columns
                .Tables(0).TableName = "HeaderDetail"
            End With
            With coln
                .Add("ScrID", Type.GetType("System.String"))
                .Add("OprtnID", Type.GetType("System.String"))
                .Add("SetlmntID", Type.GetType("System.String"))
                .Add("BrID", Type.GetType("System.String"))
                .Add("UIMapID", Type.GetType("System.String"))
                .Add("InsGrpID", Type.GetType("System.Int32"))
                .Add("BusnDt", Type.GetType("System.String"))
                .Add("TxnSrc", Type.GetType("System.String"))
                .Add("CrtdDt", Type.GetType("System.String"))
                .Add("CrtdBy", Type.GetType("System.String"))
            End With
            dr = dsApproval.Tables(0).NewRow
            dsApproval.Tables(0).Rows.Add(dr)
            ' The data set name is changed from "DETAIL" to "NewDataSet", so "NewDataSet" is the
            ' name in effect when the table is serialised.
            dsApproval.DataSetName = "NewDataSet"
            With dsApproval.Tables(0).Rows(0)
                .Item("ScrID") = strMnuId
                .Item("OprtnID") = dsLon.Tables("LON_tInstLdgrHdr").Rows(0)("OprID")
                .Item("SetlmntID") = ""
                .Item("BrID") = strOprBrID
                .Item("UIMapID") = ""
                ' The InsGrpID column is typed Int32, so intInsGrp must hold a value that converts
                ' to an integer.
                .Item("InsGrpID") = intInsGrp
                .Item("BusnDt") = strBusnDt
                .Item("TxnSrc") = "LOAN"
                .Item("CrtdDt") = strLogDt
                .Item("CrtdBy") = strUserID
            End With
            Return objTdll.FnDSToXML(dsApproval)
        Catch ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Parses the whole string and returns the inner XML of the first element with the given name
    ''' at any depth, so nested markup comes back as text. For example,
    ''' "&lt;a&gt;&lt;OprID&gt;5&lt;/OprID&gt;&lt;/a&gt;" with OprID gives "5". A missing tag gives
    ''' an empty string, and malformed input throws from LoadXml.
    ''' </summary>
    Private Function GetTagValue(ByVal Str As String, ByVal TagName As String) As String
        Dim xDoc As New XmlDocument
        xDoc.LoadXml(Str)
        Dim xElemColl As XmlNodeList = xDoc.GetElementsByTagName(TagName)
        If xElemColl.Count > 0 Then
            GetTagValue = xElemColl.Item(0).InnerXml
        Else

            GetTagValue = ""
        End If
    End Function

End Class
End Namespace
