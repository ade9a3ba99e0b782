' Confirms, rejects, drafts and fetches loan installment ledger header entries, exchanging each
' request and response as XML. FnAsgnXMLToStrVar has to run first, because it fills the shared
' fields the other methods read: session values, key values, the instalment group, strPKID and
' strUniqueID. FnConfirm routes a confirm request by operation code. FnSelect routes a fetch to
' FnFetchForEdit or FnFetchForHDU. FnReject and FnSetDraft do their own database work. Each
' database method opens a connection keyed by strUniqueID, writes messages into StrErrMsg and
' returns a string array whose element 0 is "-1" on success and "0" on failure, with the rebuilt
' response XML in element 1.
Imports WELNONOFRW.FRW.TTXMLMessage
Imports WELNONOFRW.FRW.TTUnAuthorized
Imports WELNONO.DAL_Loans
Imports TTDataAccess.FRW.TTDataAccess
Imports WELNONOFRW.FRW.TTDraft
Imports WELNONOFRW.FRW.TTDeveloper
Imports WELNONO.DAL_WELNONO
Imports WELNONO.WELNONOGEN
Imports System.Xml
Imports System.Data
Imports System.Data.DataSet
Imports WELNONOFRW.FRW
Imports WELNONOFRW.FRW.CBS_Config
Namespace OM_Loans
    Partial Public Class OM_HOOpeningEntry

        ''' <summary>
        ''' Parses the request into Coln and DS, forces TxnSrc to "M" and writes the changed XML
        ''' back through the ByRef strXML. It then copies session values and header keys into class
        ''' fields. It also builds strUniqueID by joining menu id, user id and date-time: "M1", "U7"
        ''' and a timestamp give "M1U7" followed by that timestamp, and every later connection and
        ''' transaction is keyed on that string.
        ''' </summary>
        Private Function FnAsgnXMLToStrVar(ByRef strXML As String, ByRef Coln() As Collection, ByRef DS As DataSet) As Object
            Try
                DS = New DataSet
                dsHdrDet = New DataSet

                'Convert the XML string to DataSet
                'Populate Coln and DS with the structure and data present in the XML.
                objXMLMsg.FuncGetXMLString(strXML, Coln, DS, StrErrMsg, XMLSchema)

                'Since the User metioned this transaction as Manual, assign the value 
                DS.Tables("TBLCONTROL").Rows(0).Item("TxnSrc") = "M"
                ' Serialising again here means the caller's strXML already holds the forced TxnSrc
                ' value.
                strXML = objXMLMsg.FuncSetXMLString(Coln, DS, StrErrMsg)
                With objBnkSysGen
                    ' Each session value is read by its entity name from the collection filled by
                    ' FuncGetXMLString, so the request must carry these ev* entries.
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

                'This will hold the control values of the Header that u have created
                strBsnsXML = DS.Tables("TBLCONTROL").Rows(0).Item("BOXML")

                ' The key names and the value string below line up position by position, both
                ' joined with "|".
                strScrKeyVal = "OprID" & "|" & "BrID" & "|" & "PrdID" & "|" & "AcctID" & "|" & "BusnDt"
                ' With OprID "12", BrID "001", PrdID "LN" and AcctID "45" this gives
                ' "12|001|LN|45|" followed by the business date, which FnSetDraft later stores as
                ' the draft's key value.
                strScrMnVal = DS.Tables("LON_tInstLdgrHdr").Rows(0).Item("OprID") + "|" + DS.Tables("LON_tInstLdgrHdr").Rows(0).Item("BrID") + "|" + DS.Tables("LON_tInstLdgrHdr").Rows(0).Item("PrdID") + "|" + DS.Tables("LON_tInstLdgrHdr").Rows(0).Item("AcctID") + "|" + strBusnDt
                ' An empty HDU_PK_ID marks a new draft, and FnSetDraft checks it to choose between
                ' insert and update.
                strPKID = DS.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID")
                stroprID = DS.Tables("LON_tInstLdgrHdr").Rows(0).Item("OprID")
                'Get Unique ID
                strUniqueID = strMnuId & strUserID & strLogDate

                ' intInsGrp identifies the instalment group and is passed to every ledger,
                ' header-count and approval call that follows.
                intInsGrp = DS.Tables("LON_tInstLdgrHdr").Rows(0).Item("InsGrpID")
                StrtblNm = "LON_tInstLdgrHdr"
                ' Every value read here comes from row 0, so each of these tables must hold at
                ' least one row or an exception is rethrown.
                strIDHFetch = DS.Tables("TBLCONTROL").Rows(0).Item("CHKForIDH")
                strAcctID = DS.Tables("LON_tInstLdgrHdr").Rows(0).Item("AcctID")
                strJVNo = "" 'This created for storing the JvNumber during edit time
            Catch ex As Exception
                Throw
            End Try
        End Function

        ''' <summary>
        ''' Sends a confirm request to the insert, update, approve or reject routine according to
        ''' strOperation. "NC" and "GC" both insert. Any other code leaves ReturnArray with its
        ''' empty elements.
        ''' </summary>
        Private Function FnConfirm(ByVal XMLStr As String, ByVal AllowOverride As Boolean) As String()
            Dim ReturnArray(2) As String
            Dim StsArray(2) As String
            If StsArray(0) <> "0" Then
                ' strOperation was set from evOprtnTag by FnAsgnXMLToStrVar, so that method must
                ' have run before this one.
                If strOperation = "NC" Or strOperation = "GC" Then
                    ReturnArray = FnInsertTransDet(XMLStr, AllowOverride)
                ElseIf strOperation = "MC" Then
                    ReturnArray = FnUpdateTransDet(XMLStr, AllowOverride)
                ElseIf strOperation = "A" Then
                    ReturnArray = FnApproveTransDet(XMLStr, AllowOverride)
                ElseIf strOperation = "R" Then
                    ReturnArray = FnReject(XMLStr, AllowOverride)
                End If
            Else
                ReturnArray(0) = "0"
                ReturnArray(1) = XMLStr
            End If
            Return ReturnArray
        End Function

        ''' <summary>
        ''' Saves the whole request XML as a draft inside one read-committed transaction and answers
        ''' with P026 on failure or P005 on success.
        ''' </summary>
        Private Function FnSetDraft(ByVal strXml As String) As String()
            Try
                Dim arrDrft(2) As String
                objXMLMsg.FuncGetXMLString(strXml, ColnEntVar, dsLon, StrErrMsg, XMLSchema)
                strConn = objBConfg.GetCnStr
                ' The connection and transaction are both keyed by strUniqueID, so the commit,
                ' rollback and close calls below must use the same key.
                objTxn.FuncCreateConnection(strUniqueID, strConn)
                objTxn.FuncBeginTransaction(strUniqueID, DAComCon.UdtTransactionLevel.ReadCommitted)
                strTxnFlg = "Y"
                With objDraft
                    ' A draft that is already stored has its key in HDU_PK_ID and is updated in
                    ' place; an empty key inserts a new draft under strScrMnVal.
                    If dsLon.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID") = "" Then
                        arrDrft = .FnInsertDraft(strUniqueID, strMnuId, strScrMnVal, strOprBrID, "", strXml, strUserID, strLogDt)
                    Else
                        arrDrft = .FnUpdateDraft(strUniqueID, dsLon.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID"), "", strXml, strUserID, strLogDt)
                    End If
                End With
                ' The draft routines report failure with "0". Any other result is treated as
                ' success and turned into "-1" for the caller.
                If arrDrft(0) = "0" Then 'Error in Transaction
                    objTxn.FuncRollbackTransaction(strUniqueID)
                    arrDrft(0) = "0"
                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P026", "ERROR", objTdll.FNReadResource("P026", strLang, "MSG"), "")
                    arrDrft(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsLon, StrErrMsg)
                Else
                    objTxn.FuncCommitTransaction(strUniqueID)
                    arrDrft(0) = "-1"
                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P005", "Process", objTdll.FNReadResource("P005", strLang, "MSG"), "")
                    arrDrft(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsLon, StrErrMsg)
                End If
                ' The connection is closed only on the normal path here; the Catch block closes it
                ' itself, and only when a transaction was begun.
                objTxn.FuncCloseConnection(strUniqueID)
                Return arrDrft
            Catch ex As Exception
                ' strTxnFlg tells the handler that a transaction is open, so a failure before
                ' FuncBeginTransaction does not roll back or close anything.
                If strTxnFlg = "Y" Then
                    objTxn.FuncRollbackTransaction(strUniqueID)
                    objTxn.FuncCloseConnection(strUniqueID)
                End If
                Throw
            End Try
        End Function

        ''' <summary>
        ''' Rejects a pending transaction in three chained steps inside one transaction. It commits
        ''' with P004 only if all three return "-1"; otherwise it rolls back with E001.
        ''' </summary>
        Private Function FnReject(ByVal Xmlstr As String, ByVal AllowOverride As Boolean) As String()
            Try
                Dim strResult As String()
                strResult = New String(2) {}
                strConn = objBConfg.GetCnStr
                objTxn.FuncCreateConnection(strUniqueID, strConn)
                objTxn.FuncBeginTransaction(strUniqueID, DAComCon.UdtTransactionLevel.ReadCommitted)
                strTxnFlg = "Y"

                'Reject transaction. PKID got from another table in case of HDU

                strResult = objApprval.FnRejectTXN(strUniqueID, FnRtnXMLForApprvl())
                If strResult(0) = "-1" Then
                    ' This step runs only after the approval record was rejected. AllowOverride is
                    ' passed through to the ledger reversal.
                    strResult = objDalTxn.Fn_LON_sInstLdgr_RJT(strUniqueID, strOprBrID, intInsGrp, strBusnDt, AllowOverride)
                    If strResult(0) = "-1" Then
                        ' This last step runs only if the ledger step also returned "-1", so a
                        ' failure at any stage stops the rest.
                        strResult = objDalTxn.Fn_LON_sINSInstLdgr_H(strOprBrID, intInsGrp, strBusnDt, strUniqueID)

                    End If
                End If
                If strResult(0) = "-1" Then

                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P004", "Process", objTdll.FNReadResource("P004", strLang, "MSG"), "")
                    objTxn.FuncCommitTransaction(strUniqueID)
                    ' Clearing the flag after commit or rollback keeps the Catch block from
                    ' rolling back a second time if building the response XML throws.
                    strTxnFlg = "N"

                Else
                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "E001", "Error", objTdll.FNReadResource("E001", strLang, "MSG"), "")
                    objTxn.FuncRollbackTransaction(strUniqueID)
                    strTxnFlg = "N"
                End If
                ' The response is rebuilt from dsLon and ColnEntVar with the message added, on
                ' both success and failure.
                strResult(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsLon, StrErrMsg)

                Return strResult
            Catch ex As Exception
                If strTxnFlg = "Y" Then objTxn.FuncRollbackTransaction(strUniqueID)
                Throw
            Finally
                ' Finally closes the connection on every path, including after a rethrown
                ' exception.
                objTxn.FuncCloseConnection(strUniqueID)
            End Try
        End Function

        ''' <summary>
        ''' Loads the request into dsLon and runs the fetch for the operation code. "V", "M" and "H"
        ''' read a stored transaction, while "G" reads a draft and "U" reads an unauthorised record.
        ''' Any other code leaves strResult empty.
        ''' </summary>
        Private Function FnSelect(ByVal strXML As String) As String()
            Try
                Dim strResult As String()
                strResult = New String(2) {}
                objXMLMsg.FuncGetXMLString(strXML, ColnEntVar, dsLon, StrErrMsg, XMLSchema)
                Select Case strOperation
                    Case "V", "M", "H"
                        strResult = FnFetchForEdit()
                    Case "G", "U"
                        strResult = FnFetchForHDU(strXML)
                End Select
                ' Record status is fetched for every code except draft fetch and "H". It runs
                ' after the fetch so that the approval XML uses the refreshed OprID and the
                ' reformatted business date.
                If strOperation <> "G" And strOperation <> "H" Then
                    objBnkSys.FnReturnRecStatusTxn(strUniqueID, strLang, FnRtnXMLForApprvl(), ColnEntVar, Strapprove, StrReject)
                End If
                Return strResult
            Catch ex As Exception
                Throw
            End Try
        End Function

        ''' <summary>
        ''' Rebuilds the screen data for an unauthorised record ("U") or a draft ("G"). It reads
        ''' over a connection with no transaction, so strTxnFlg is set but nothing is committed or
        ''' rolled back.
        ''' </summary>
        Private Function FnFetchForHDU(ByVal strXml As String) As String()
            Try

                Dim strResult As String()
                Dim HdrCnt As Integer
                strConn = objBConfg.GetCnStr
                objTxn.FuncCreateConnection(strUniqueID, strConn)
                ' dsLon is replaced and reloaded from strXml below, so any change FnSelect made to
                ' it earlier is lost.
                strTxnFlg = "Y"
                strResult = New String(2) {}
                Dim real As String
                Dim dsRealTxnData As DataSet
                dsApproval = New DataSet
                dsLon = New DataSet
                objXMLMsg.FuncGetXMLString(strXml, ColnEntVar, dsLon, StrErrMsg, XMLSchema)
                Select Case strOperation
                    Case "U"
                        ' strPKID, taken from HDU_PK_ID, selects the pending record whose InsGrpID
                        ' and OprID overwrite the header values from the request.
                        strResult = objDalTxn.Func_LON_sSelUNAuthorisedRec(strUniqueID, strPKID)
                        dsApproval = objTdll.FnXMLToDS(strResult(1), "")
                        With dsApproval
                            If .Tables(0).Rows.Count <> 0 Then
                                dsLon.Tables("LON_tInstLdgrHdr").Rows(0).Item("InsGrpID") = .Tables(0).Rows(0).Item("InsGrpID")
                                dsLon.Tables("LON_tInstLdgrHdr").Rows(0).Item("OprID") = .Tables(0).Rows(0).Item("OprID")
                            End If
                        End With

                        Dim objUnAuth As TTUnAuthorized
                        objUnAuth = objApprval
                        'THIS FUNCTION WILL RETURN THE SECONDARY KEY VALUES, BRID AND OPRID
                        strResult = objUnAuth.FnGETUnAuthTXN(strUniqueID, strPKID) 'THEY RETURN DSHDRTXN OVER HERE.. BELOW STATEMENT IS FOR THAT
                        objUnAuth = Nothing
                        dsApproval = New DataSet
                        dsApproval = objTdll.FnXMLToDS(strResult(1), "")
                        With dsApproval
                            ' Every step below runs only when the unauthorised transaction
                            ' returned a row; with no row, strResult(0) keeps the value from the
                            ' last call.
                            If .Tables(0).Rows.Count <> 0 Then
                                strOprBrID = strOprBrID
                                stroprID = .Tables(0).Rows(0).Item("OprtnID")
                                intInsGrp = .Tables(0).Rows(0).Item("InsGrpID")
                                ' CDate throws if strBusnDt cannot be parsed as a date, and the
                                ' Catch rethrows. Otherwise the date is passed on in
                                ' day-month-year form.
                                strBusnDt = Format(CDate(strBusnDt), "dd-MM-yyyy")
                                strMnuId = strMnuId
                                ' HdrCnt stays 0 when the count call returns an empty string.
                                strResult = objDalTxn.Func_LON_sSelHdrCntForInsGrpID(strUniqueID, intInsGrp, strBusnDt, strOprBrID)
                                If strResult(1) <> "" Then
                                    HdrCnt = CInt(strResult(1))
                                End If
                                dsRealTxnData = New DataSet

                                real = dsApproval.Tables(0).Rows(0).Item("BusnDt")

                                ' Key records supply the branch, product and account for the
                                ' header. A "0" result skips the whole fill, so the V017 message
                                ' is added.
                                strResult = objDalTxn.FnGetKeyRecs(strUniqueID, stroprID, strOprBrID, intInsGrp, strBusnDt)
                                If strResult(0) <> "0" Then
                                    dsRealTxnData = objTdll.FnXMLToDS(strResult(1), "")
                                    dsLon.Tables("LON_tInstLdgrHdr").Rows(0).Item("BrID") = dsRealTxnData.Tables(0).Rows(0).Item("BrId")

                                    dsLon.Tables("LON_tInstLdgrHdr").Rows(0).Item("PrdID") = dsRealTxnData.Tables(0).Rows(0).Item("PrdID")

                                    dsLon.Tables("LON_tInstLdgrHdr").Rows(0).Item("AcctID") = dsRealTxnData.Tables(0).Rows(0).Item("AcctID")
                                    dsLon.Tables("LON_tInstLdgrHdr").Rows(0).Item("CyID") = strCyID
                                    dsLon.Tables("TBLCONTROL").Rows(0).Item("HdrCnt") = HdrCnt

                                    ' BOXML receives the stored transaction detail from
                                    ' FnGetTxnDetForEdit, which uses the keys just written into
                                    ' dsLon.
                                    dsLon.Tables("TBLCONTROL").Rows(0).Item("BOXML") = FnGetTxnDetForEdit()
                                    Dim StrChkCusId As DataSet
                                    Dim strChkCusIdArray As String()
                                    StrChkCusId = New DataSet
                                    strChkCusIdArray = New String(2) {}
                                    ' These locals hide the class field strAcctID, so that field
                                    ' keeps the value set in FnAsgnXMLToStrVar.
                                    Dim strAcctID As String
                                    Dim strBrID As String
                                    Dim strPrdID As String
                                    strAcctID = dsLon.Tables("LON_tInstLdgrHdr").Rows(0).Item("AcctID")
                                    strBrID = dsLon.Tables("LON_tInstLdgrHdr").Rows(0).Item("BrID")
                                    strPrdID = dsLon.Tables("LON_tInstLdgrHdr").Rows(0).Item("PrdID")
                                    ' Screen LS85 skips the customer lookup and leaves CusID as it
                                    ' came in the request.
                                    If strScrID <> "LS85" Then
                                        strChkCusIdArray = objDalTxn.FnGetCusID(strUniqueID, strBrID, strPrdID, strAcctID)
                                        If strChkCusIdArray(0) = "-1" Then

                                            StrChkCusId = objTdll.FnXMLToDS(strChkCusIdArray(1), "")
                                            ' If the lookup returns no table, CusID is set to an
                                            ' empty string. If the lookup itself fails, CusID is
                                            ' left unchanged.
                                            If StrChkCusId.Tables.Count > 0 Then
                                                dsLon.Tables("TBLCONTROL").Rows(0).Item("CusID") = StrChkCusId.Tables(0).Rows(0).Item("CusID")
                                            Else
                                                dsLon.Tables("TBLCONTROL").Rows(0).Item("CusID") = ""
                                            End If
                                        End If
                                    End If
                                    ' Success is set to "-1" here whatever non-"0" value
                                    ' FnGetKeyRecs returned, so the later check sees one fixed
                                    ' value.
                                    strResult(0) = "-1"
                                End If
                            End If
                        End With
                    Case "G"
                        ' The draft row holds the saved request XML, and the fields below are read
                        ' from it by tag name.
                        strResult = objDraft.FnGetDraft(strUniqueID, strPKID)
                        ' Draft XML comes back entity-escaped, possibly twice, so both
                        ' "&lt;"/"&gt;" and "&amp;lt;"/"&amp;gt;" are turned back into angle
                        ' brackets before GetTagValue parses it. No other entity, "&amp;"
                        ' included, is decoded.
                        strResult(1) = strResult(1).Replace("&lt;", "<")
                        strResult(1) = strResult(1).Replace("&gt;", ">")

                        strResult(1) = strResult(1).Replace("&amp;gt;", ">")
                        strResult(1) = strResult(1).Replace("&amp;lt;", "<")

                        ' GetTagValue returns InnerXml, so BOXML keeps any child markup, and a
                        ' missing tag gives "".
                        dsLon.Tables("TBLCONTROL").Rows(0).Item("BOXML") = GetTagValue(strResult(1), "BOXML")
                        dsLon.Tables("TBLCONTROL").Rows(0).Item("HdrCnt") = GetTagValue(strResult(1), "HdrCnt")
                        dsLon.Tables("LON_tInstLdgrHdr").Rows(0).Item("OprID") = GetTagValue(strResult(1), "OprID")
                        dsLon.Tables("LON_tInstLdgrHdr").Rows(0).Item("BrID") = GetTagValue(strResult(1), "BrID")
                        dsLon.Tables("LON_tInstLdgrHdr").Rows(0).Item("DBrID") = GetTagValue(strResult(1), "DBrID")
                        dsLon.Tables("LON_tInstLdgrHdr").Rows(0).Item("PrdID") = GetTagValue(strResult(1), "PrdID")
                        dsLon.Tables("LON_tInstLdgrHdr").Rows(0).Item("AcctID") = GetTagValue(strResult(1), "AcctID")
                        dsLon.Tables("LON_tInstLdgrHdr").Rows(0).Item("DAcctID") = GetTagValue(strResult(1), "DAcctID")
                        dsLon.Tables("LON_tInstLdgrHdr").Rows(0).Item("InsGrpID") = GetTagValue(strResult(1), "InsGrpID")
                        dsLon.Tables("LON_tInstLdgrHdr").Rows(0).Item("CyID") = strCyID
                        ' Writing strPKID back into HDU_PK_ID makes a later FnSetDraft update this
                        ' draft rather than insert a new one.
                        dsLon.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID") = strPKID
                End Select

                ' Any result other than "-1" gets the V017 validation message, including an
                ' unhandled operation code that leaves strResult(0) as Nothing.
                If strResult(0) <> "-1" Then
                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "V017", "VALIDATION", objTdll.FNReadResource("V017", strLang, "MSG"), "")
                End If
                ' The response XML is rebuilt whether or not the fetch succeeded, so the caller
                ' always receives the current dsLon with its messages.
                strResult(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsLon, StrErrMsg)
                Return strResult
            Catch ex As Exception
                Throw
            Finally
                ' The connection is closed on every path, including after a rethrown exception.
                objTxn.FuncCloseConnection(strUniqueID)
            End Try
        End Function
        ''' <summary>
        ''' Fetches a stored transaction for view ("V"), modify ("M") or "H". FnGetTxnDetForEdit
        ''' returns either the detail XML or one of the codes "0", "2" or "3", and each code is
        ''' mapped to its own error message.
        ''' </summary>
        Private Function FnFetchForEdit() As String()
            Try
                Dim strResult As String()
                Dim HdrCnt As Integer
                strConn = objBConfg.GetCnStr
                objTxn.FuncCreateConnection(strUniqueID, strConn)
                strTxnFlg = "Y"
                strResult = New String(2) {}
                If strOperation = "M" Or strOperation = "H" Or strOperation = "V" Then

                    Dim strOpTrans As String 'strOpTrans holds the output result of the Fetch for verify function
                    strOpTrans = FnGetTxnDetForEdit()
                    If strOperation = "V" Then
                        ' Only view sets DynTlBrChange to "P|Y"; modify and "H" leave the value
                        ' from the request.
                        dsLon.Tables("TBLCONTROLDEF").Rows(0).Item("DynTlBrChange") = "P|Y"
                    End If

                    ' A value that is not one of the three codes is taken as the detail XML, and
                    ' only then is the header filled.
                    If strOpTrans <> "0" And strOpTrans <> "2" And strOpTrans <> "3" Then
                        strResult = objDalTxn.Func_LON_sSelHdrCntForInsGrpID(strUniqueID, intInsGrp, strBusnDt, strOprBrID)
                        If strResult(1) <> "" Then
                            HdrCnt = CInt(strResult(1))
                        End If

                        dsLon.Tables("LON_tInstLdgrHdr").Rows(0).Item("OprID") = stroprID
                        dsLon.Tables("TBLCONTROL").Rows(0).Item("HdrCnt") = HdrCnt

                        ' The header count above is queried with the date as received; the date is
                        ' reformatted only afterwards, for the callers that read strBusnDt later.
                        strBusnDt = Format(CDate(strBusnDt), "dd-MM-yyyy")
                        dsLon.Tables("TBLCONTROL").Rows(0).Item("BOXML") = strOpTrans
                        dsLon.Tables("TBLCONTROL").Rows(0).Item("AcctStsID") = strOperation
                        strResult(0) = "-1"
                    ElseIf strOpTrans = "2" Then
                        strResult(0) = "0"
                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "V038", "Process", objTdll.FNReadResource("V038", strLang, "MSG"), "")
                    ElseIf strOpTrans = "3" Then
                        strResult(0) = "0"
                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P019", "Process", objTdll.FNReadResource("P019", strLang, "MSG"), "")
                    Else
                        strResult(0) = "0"
                        StrMsgParam = clsXMLMessage.FnReadCaption(_ScrXmlCaption, StrtblNm, "InsGrpID")
                        strerrmsg1 = objTdll.FNReadResource("V002", strLang, "MSG")
                        Dim strerrmsg2 As String
                        strerrmsg2 = clsXMLMessage.FnAssgnMsgParam(StrMsgParam, strerrmsg1)
                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "V002", "VALIDATION", strerrmsg2, "")
                    End If
                End If
                ' The response always carries dsLon and the messages gathered so far, even when
                ' strResult(0) is "0".
                strResult(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsLon, StrErrMsg)

                Return strResult
            Catch ex As Exception
                Throw
            Finally
                objTxn.FuncCloseConnection(strUniqueID)
            End Try
        End Function

        ''' <summary>
        ''' Builds the one-row header XML that the approval component uses to find a transaction. It
        ''' reads OprID from dsLon and the rest from the shared fields, so dsLon and those fields
        ''' must already be filled.
        ''' </summary>
        Private Function FnRtnXMLForApprvl() As String
            Try
                Dim strResult As String()
                Dim dtHdrInfoTable As DataColumnCollection
                Dim dtHdrInfoRow As DataRow
                dsApproval = New DataSet
                strResult = New String(2) {}
                With dsApproval
                    .DataSetName = "DETAIL"
                    ' The table is renamed HeaderDetail and given ten columns; only InsGrpID is
                    ' typed as an integer.
                    .Tables.Add("Table")
                    dtHdrInfoTable = .Tables(0).Columns
                    .Tables(0).TableName = "HeaderDetail"
                End With
                With dtHdrInfoTable
                    .Add("ScrID", System.Type.GetType("System.String"))
                    .Add("OprtnID", System.Type.GetType("System.String"))
                    .Add("SetlmntID", System.Type.GetType("System.String"))
                    .Add("BrID", System.Type.GetType("System.String"))
                    .Add("UIMapID", System.Type.GetType("System.String"))
                    .Add("InsGrpID", System.Type.GetType("System.Int32"))
                    .Add("BusnDt", System.Type.GetType("System.String"))
                    .Add("TxnSrc", System.Type.GetType("System.String"))
                    .Add("CrtdDt", System.Type.GetType("System.String"))
                    .Add("CrtdBy", System.Type.GetType("System.String"))
                End With

                dtHdrInfoRow = dsApproval.Tables(0).NewRow
                dsApproval.Tables(0).Rows.Add(dtHdrInfoRow)
                ' The data set name is set a second time here, so the name in force when the XML
                ' is produced is "NewDataSet".
                dsApproval.DataSetName = "NewDataSet"

                With dsApproval.Tables(0).Rows(0)
                    .Item("ScrID") = strMnuId
                    ' OprtnID comes from dsLon rather than stroprID, so it reflects any overwrite
                    ' made during a fetch.
                    .Item("OprtnID") = dsLon.Tables("LON_tInstLdgrHdr").Rows(0).Item("OprID")
                    .Item("SetlmntID") = ""
                    .Item("BrID") = strOprBrID
                    .Item("UIMapID") = ""
                    .Item("InsGrpID") = intInsGrp
                    .Item("BusnDt") = strBusnDt
                    ' TxnSrc is fixed at "LOAN" here, while the TBLCONTROL value set in
                    ' FnAsgnXMLToStrVar is "M".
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
        ''' Returns the inner XML of the first element named TagName anywhere in Str, or "" if there
        ''' is none. Malformed XML makes LoadXml throw.
        ''' </summary>
        Private Function GetTagValue(ByVal Str As String, ByVal TagName As String) As String
            Dim Doc As New Xml.XmlDocument()
            ' With no resolver, LoadXml does not fetch any external resource the draft XML refers
            ' to.
            Doc.XmlResolver = Nothing
            Doc.LoadXml(Str)
            Dim Nodes As XmlNodeList = Doc.GetElementsByTagName(TagName)
            If Nodes.Count > 0 Then
                Return Nodes(0).InnerXml
            Else
                Return ""
            End If
        End Function

    End Class
End Namespace
