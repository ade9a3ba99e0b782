' Saves an instalment ledger entry from a screen's XML request and returns a two-slot result whose
' first slot is the status and whose second slot is the refreshed screen XML. The request is
' parsed into dsLon, the business XML is checked by the business validation and, for some screens,
' by the rule check, and then the entry is written inside one serializable transaction. The return
' codes chain through arrIDHValdn: "-1" lets the next step run, and "0" stops it. The final value
' decides whether to commit or roll back, and the connection keyed by strUniqueID is always closed
' on exit.
Imports System.Web
Imports TTExceptionHandler.TTExceptionHandler
Imports WELNONO.DAL_WELNONO
Imports TTDataAccess.FRW.TTDataAccess
Imports WELNONOFRW.FRW.TTXMLMessage
Imports WELNONOFRW.FRW.CBS_Config
Imports WELNONOFRW.FRW.TTUnAuthorized
Imports WELNONOFRW.FRW.TTDeveloper
Imports WELNONO.DAL_Loans
Imports WELNONO.Reports_DAL
Imports WELNONO.BRValidation

Namespace OM_Loans
    Partial Public Class OM_HOOpeningEntry


        Private Function FnUpdateTransDet(ByVal strXML As String, ByVal AllowOverride As Boolean) As String()
            Try
                Dim arrIDHValdn(2) As String, arrIDHAcct(2) As String
                Dim DSIDH As New DataSet
                dsHdrUnqDet = New DataSet
                dsHdrDet = New DataSet
                Dim DsChk As New DataSet
                Dim arrACDet(4) As String, arrMsgValdn(2) As String
                Dim strMsgXml As String
                Dim tempACNo As String
                ' "Y" marks a failure whose message is already in StrErrMsg, so the final branch
                ' does not add the generic E001 error to it.
                Dim StrChkStatus As String = "N"
                Dim DirectAppDAL As String
                Dim ds As DataSet
                Dim ColCnt As Integer
                objXMLMsg.FuncGetXMLString(strXML, ColnEntVar, dsLon, StrErrMsg, XMLSchema)
                ' With empty business XML nothing is validated or saved, arrIDHValdn(0) is never
                ' set, and the final Else branch handles the result.
                If Not (strBsnsXML = "") Then
                    ' Single escapes are undone first, then double escapes, so both "&lt;" and
                    ' "&amp;lt;" end up as "<" before the text is wrapped in one root element for
                    ' the rule check.
                    strMsgXml = strXML.Replace("&lt;", "<")
                    strMsgXml = strMsgXml.Replace("&gt;", ">")
                    strMsgXml = strMsgXml.Replace("&amp;gt;", ">")
                    strMsgXml = strMsgXml.Replace("&amp;lt;", "<")
                    strMsgXml = "<MAINTAG>" & strMsgXml & "</MAINTAG>"
                    strConn = objBConfg.GetCnStr
                    objTxn.FuncCreateConnection(strUniqueID, strConn)
                    ScrXmlCaption = _ScrXmlCaption
                    StrtblNm = "LON_tInstLdgrHdr"
                    arrIDHValdn = ObjDalBusnValdn.Fn_SAM_sBusnsValdn(strUniqueID, strBsnsXML, strMnuId, strOprBrID)
                    If arrIDHValdn(0) = "-1" Then
                        Dim ScreenGoingtouse As Boolean
                        ' Only these four screens run the rule check, and every other screen
                        ' counts as passed.
                        ScreenGoingtouse = strScrID = "LS42" Or strScrID = "LS25" Or strScrID = "LS92" Or strScrID = "LS90"

                        If ScreenGoingtouse Then
                            arrIDHValdn = ObjBRVal.FnBrValidation(strMnuId, strMsgXml, strOperation, strUniqueID, strLang, AllowOverride, _ScrXmlCaption, strLogDt, strUserID, "", "")
                        Else
                            arrIDHValdn(0) = "-1"
                        End If
                        If Not (arrIDHValdn(0) = "0") Then

                            ds = New DataSet
                            ds = objTdll.FnXMLToDS(strBsnsXML, "")
                            ' An Auto row takes AutoCr from the row after it, when there is one.
                            ' An Auto row in last position keeps its own AutoCr.
                            For i = 0 To ds.Tables(0).Rows.Count - 1
                                If ds.Tables(0).Rows(i)("Purpose") = "Auto" Then
                                    If i + 1 < ds.Tables(0).Rows.Count Then
                                        ds.Tables(0).Rows(i)("AutoCr") = ds.Tables(0).Rows(i + 1)("AutoCr")
                                    End If
                                    ' Every Auto row is given the grid status "I", whether or not
                                    ' it took a value from the next row.
                                    ds.Tables(0).Rows(i)("GrdRecStatus") = "I"
                                    ds.Tables(0).Rows(i)("GrdRecStatus") = "I"
                                End If
                            Next
                            ' All ledger, demand and approval writes below share this transaction.
                            ' strTxnFlg tells the Catch block that there is something to roll
                            ' back.
                            objTxn.FuncBeginTransaction(strUniqueID, TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.udtTLSerializable)
                            strTxnFlg = "Y"
                            ' The first row alone decides the Auto path. If the table has no rows
                            ' this line throws after the transaction has begun, and the Catch
                            ' block rolls it back.
                            DirectAppDAL = ds.Tables(0).Rows(0)("Purpose")
                            If DirectAppDAL = "Auto" Then
                                ' The account comes from the first row's InsGrpSlNo. On "-1" the
                                ' first row of the returned XML supplies the product and account
                                ' number. On any other code the row keeps its own values.
                                arrIDHAcct = objBnkSys.FnSAM_sGetAcctFrmIDH(strUniqueID, strOprBrID, intInsGrp, strBusnDt, ds.Tables(0).Rows(0)("InsGrpSlNo"))
                                If arrIDHAcct(0) = "-1" Then
                                    DSIDH = objTdll.FnXMLToDS(arrIDHAcct(1), "")
                                    ds.Tables(0).Rows(0)("TxnProduct") = DSIDH.Tables(0).Rows(0)("TxnPrdID")
                                    ds.Tables(0).Rows(0)("TxnACNo") = DSIDH.Tables(0).Rows(0)("TxnAcctNo")
                                End If
                                ' Existing ledger entries for the group are deleted before the
                                ' insert below. The result replaces the rule-check code.
                                arrIDHValdn = ObjILP.FnDeleteInstLdgrEntry(strUniqueID, strOprBrID, strBusnDt, intInsGrp, "LON", "N")
                            End If
                            ' The ledger call reads strXML, not ds, so the edited rows are written
                            ' back into dsLon's BOXML and strXML is rebuilt from it.
                            strBsnsXML = objTdll.FnDSToXML(ds)
                            dsLon.Tables("TBLCONTROL").Rows(0)("BOXML") = strBsnsXML
                            strXML = objXMLMsg.FuncSetXMLString(ColnEntVar, dsLon, StrErrMsg)
                            ObjILP.ScrXmlCaption = ScrXmlCaption
                            ' Auto requests and IDH fetches insert a new entry, and all other
                            ' requests update the existing one.
                            If strIDHFetch = "Y" Or DirectAppDAL = "Auto" Then
                                arrACDet = ObjILP.FnInsertInstLdgrEntry(strUniqueID, strXML, "LON", "", AllowOverride, 0)
                            Else
                                arrACDet = ObjILP.FnUpdateInstLdgrEntry(strUniqueID, strXML, "LON", "", AllowOverride, 0)
                            End If

                            ' On success slot 1 holds the instalment group number and slot 4 holds
                            ' the message. On failure slot 1 holds the message.
                            If arrACDet(0) = "-1" Then
                                StrErrMsg = arrACDet(4)
                                intInsGrp = CInt(arrACDet(1))
                                ' Only three of the four rule-check screens record demand details
                                ' here, and only when strAppTag is not "Y".
                                If (strScrID = "LS42" Or strScrID = "LS92" Or strScrID = "LS90") And strAppTag <> "Y" And arrIDHValdn(0) <> "0" Then
                                    arrIDHValdn = objDalTxn.Fn_LON_sDmdDet_INS(strUniqueID, strMnuId, intInsGrp.ToString(), strOprBrID, strBsnsXML)
                                End If
                                ' This tests whichever earlier call last set arrIDHValdn: the
                                ' demand insert, the ledger delete, or the rule check. A failed
                                ' ledger delete skips the demand insert, so it is not overwritten.
                                If arrIDHValdn(0) <> "0" Then
                                    arrIDHValdn = objDalTxn.FnUpdateUnauthTxn(strUniqueID, FnRtnXMLForApprvl())
                                End If
                                ' Each later step runs only while no earlier step has returned
                                ' "0", so the first "0" leaves the remaining approval writes
                                ' undone.
                                If Not (arrIDHValdn(0) = "0") Then
                                    If strAppTag = "Y" Then
                                        arrIDHValdn = objDalTxn.Fn_LON_sINSInstLdgr_H(strOprBrID, intInsGrp, strBusnDt, strUniqueID)
                                    End If
                                    If (strIDHFetch = "Y") And arrIDHValdn(0) <> "0" Then

                                        arrIDHValdn = objApprval.FnInsertUnauthTxn(strUniqueID, FnRtnXMLForApprvl())

                                    End If
                                End If
                            Else
                                ' Forcing "0" together with StrChkStatus "Y" makes the final
                                ' branch roll back without adding E001, so the ledger message is
                                ' the one that is kept.
                                arrIDHValdn(0) = "0"
                                StrErrMsg = arrACDet(1)
                                StrChkStatus = "Y"
                            End If
                        Else
                            arrIDHValdn(0) = "0"
                            StrErrMsg = arrIDHValdn(1)
                            StrChkStatus = "Y"
                        End If

                    Else
                        ' Each validation row becomes a localized message for its ERRORNO and
                        ' CTRL, followed by its VALUE. For example, two failing rows append two
                        ' VALIDATION messages to StrErrMsg.
                        DsChk = objTdll.FnXMLToDS(arrIDHValdn(1), "")

                        For ColCnt = 0 To DsChk.Tables(0).Rows.Count - 1
                            tempACNo = objXMLMsg.FnGetMsg(DsChk.Tables(0).Rows(ColCnt)("ERRORNO"), strLang, DsChk.Tables(0).Rows(ColCnt)("CTRL"), StrtblNm, _ScrXmlCaption)
                            tempACNo = tempACNo + " " + DsChk.Tables(0).Rows(ColCnt)("VALUE")
                            StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, DsChk.Tables(0).Rows(ColCnt)("ERRORNO"), "VALIDATION", tempACNo, "")
                        Next
                        arrMsgValdn(0) = "0"
                        arrMsgValdn(1) = StrErrMsg
                        StrChkStatus = "Y"
                    End If
                End If
                ' A "-1" left by the last step commits and adds the P001 process message.
                If arrIDHValdn(0) = "-1" Then
                    objTxn.FuncCommitTransaction(strUniqueID)
                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P001", "PROCESS", objTdll.FNReadResource("P001", strLang, "MSG"), "")
                ElseIf arrIDHValdn(0) = "0" And StrChkStatus = "N" Then
                    objTxn.FuncRollbackTransaction(strUniqueID)
                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "E001", "ERROR", objTdll.FNReadResource("E001", strLang, "MSG"), "")
                Else

                    ' Failures whose message is already set, and codes other than "-1" or "0",
                    ' land here. A zero group ID becomes 1 before the screen XML is rebuilt.
                    If dsLon.Tables("LON_tInstLdgrHdr").Rows(0)("InsGrpID") = 0 Then
                        dsLon.Tables("LON_tInstLdgrHdr").Rows(0)("InsGrpID") = 1
                    End If
                    objTxn.FuncRollbackTransaction(strUniqueID)
                End If
                ' Slot 1 is replaced with the screen XML, including all messages, and slot 0 keeps
                ' the final status code.
                arrIDHValdn(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsLon, StrErrMsg)

                FnUpdateTransDet = arrIDHValdn
            Catch ex As Exception
                If strTxnFlg = "Y" Then
                    objTxn.FuncRollbackTransaction(strUniqueID)
                End If
                ' The exception is passed on unchanged, and the Finally block still closes the
                ' connection.
                Throw
            Finally

                objTxn.FuncCloseConnection(strUniqueID)

            End Try
        End Function

    End Class
End Namespace
