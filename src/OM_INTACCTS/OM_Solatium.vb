Imports WELNONO.OM_INTACCTS

Imports WELNONO.INTACCTS.DAL
Imports WELNONO.INTACCTS.BL
Imports WELNONOFRW.FRW
Imports TTDataAccess.FRW.TTDataAccess
Imports DAL_Address
Imports DAL_DocTrk
Imports WELNONO.WELNONOGEN
Imports WELNONO.DAL_WELNONO
Imports System.Data.OleDb

Namespace OM_INTACCTS
Public Class OM_Solatium
    ''' <summary>
    ''' Sequence generator that FnGetAutoNum reads through the name objSeq; Visual Basic names are
    ''' case-insensitive, so that name resolves to this field and not to objSeqGen.
    ''' </summary>
    Dim objseq As New TTSeqCreator.DAComCon_SeqCreator
    Dim objAdds As New DAL_Address()
    Dim objBSyGen As New clsWELNONOGEN
    Dim objDALBSy As New clsWELNONO
    ''' <summary>
    ''' Business-layer helper that receives ScrXmlCaption and ScrXmlSchema from every public entry
    ''' and later performs key-field validation for FnConfirm and FnView.
    ''' </summary>
    Dim objBL As New BL_ChngAcctStatus
    ''' <summary>
    ''' Data-access object for the solatium records and account status rows; each of its calls here
    ''' takes strUnqID first, so the work runs on the connection opened under that key.
    ''' </summary>
    Dim objDAL As New DAL_Solatium
    ''' <summary>
    ''' Connection and transaction holder keyed by strUnqID; FnFetchFrmDB, FnSetToDB and
    ''' FnDeleteFrmDB open a connection under that key and close it in Finally, and every commit or
    ''' rollback passes the same key.
    ''' </summary>
    Dim objTxn As New DAComCon
    ''' <summary>
    ''' Converts the request XML into ColnEntVar, dsOM and StrErrMsg, appends messages, and
    ''' serializes the three back into the response XML that each method places in element 1 of its
    ''' result.
    ''' </summary>
    Dim objXMLMsg As New TTXMLMessage.clsXMLMessage
    Dim objBConfg As New CBS_Config.CBS_Config
    Dim objSeqGen As New TTSeqCreator.DAComCon_SeqCreator
    ''' <summary>
    ''' Queue of records that are waiting for approval; FnSetToDB, FnSetUnAuthorize, FnApprove and
    ''' FnReject fetch, insert, update, approve, reject or delete entries by menu id, record key and
    ''' branch.
    ''' </summary>
    Dim objUnAuth As New TTUnAuthorized.TTUnAuthorized
    ''' <summary>
    ''' Two StrManip instances that are used interchangeably for XML to DataSet conversion, DataSet
    ''' to XML conversion and message resource lookup.
    ''' </summary>
    Dim objTTDepr As New TTDeveloper.StrManip
    Dim objTDll As New TTDeveloper.StrManip
    ''' <summary>
    ''' Draft store; FnFetchHDU reads a draft for operation tag "G" and FnSetAcctStat can delete one
    ''' for tag "GC".
    ''' </summary>
    Dim objDrafts As New TTDraft.DAL_Draft

    ''' <summary>
    ''' Working dataset for the current request; each parse replaces it and the fetch helpers
    ''' rebuild it. Code reads row 0 of TBLCONTROL, TBLCONTROLDEF or INT_tAcctMst without a count
    ''' check, so a request must carry at least one row in the tables its operation touches.
    ''' </summary>
    Dim dsOM As DataSet
    ''' <summary>
    ''' Entity variables from the request header (screen, user, menu, operation tag, dates, branch,
    ''' language); they are read through FnRtnEntColValue, changed through FnChngEntColValues and
    ''' written back into every response.
    ''' </summary>
    Dim ColnEntVar() As Collection
    ''' <summary>
    ''' The default language applies only until a request is parsed, because every public entry that
    ''' reads entity values overwrites it with evUsrBrwLang.
    ''' </summary>
    Dim strLang As String = "en-US"
    ''' <summary>
    ''' Set to "Y" once a transaction has begun; the Catch blocks of FnSetAcctStat, FnApprove and
    ''' FnReject roll back only when it is "Y". Nothing in this class resets it, so after the first
    ''' time it is set on an instance it stays "Y".
    ''' </summary>
    Dim strTxnFlg As String
    Dim strKeyID As String
    ''' <summary>
    ''' Record key passed to the unauthorized-queue and record-status calls in FnFetchDetls,
    ''' FnFetchHDU, FnChkRtnDS, FnSetUnAuthorize, FnApprove and FnReject.
    ''' </summary>
    Dim strScrMVal As String
    Dim strConn As String
    Dim StrErrMsg As String
    Dim XMLSchema As String
    ''' <summary>
    ''' Holds DAL and queue results inside FnSetToDB and FnDeleteFrmDB; element 0 is the status that
    ''' the caller tests against "-1".
    ''' </summary>
    Dim strLclRet(2) As String
    Dim strScrID As String
    Dim strUsrID As String
    Dim strOPRTN As String
    Dim strMnuID As String
    Dim strLogDt As String
    Dim strLogDtTime As String
    ''' <summary>
    ''' Built as user id, menu id and date-time joined together; it keys the connection, the
    ''' transaction and the sequence request, so two calls with the same three values share one
    ''' connection entry.
    ''' </summary>
    Dim strUnqID As String
    ''' <summary>
    ''' Table name "INT_tAcctMst", set by each of the three database entry points; FnFetchDetls,
    ''' FnFetchHDU and FnAssignDescrFlds index dsOM with it, so it must already be set when they
    ''' run.
    ''' </summary>
    Dim strTName As String
    Dim strBrId As String
    Dim strXML As String
    Dim XMLCaption As String
    Dim xmlDoc As New Xml.XmlDocument()

    ''' <summary>
    ''' Read from the entity key "evBrID", while strBrId is read from "evBrId"; the branch argument
    ''' of the queue calls and the record-status calls comes from this field.
    ''' </summary>
    Dim strOprBrID As String
    ''' <summary>
    ''' Display value that FnSetUnAuthorize stores with each queue entry; FnSetToDB declares a local
    ''' variable of the same name, which hides this field inside that method.
    ''' </summary>
    Dim strDispFld As String
    ''' <summary>
    ''' When it is not empty, queue writes first ensure an entry under this parent menu before they
    ''' write the record under its own menu; FnSetToDB overwrites it with evScrId on every call.
    ''' </summary>
    Dim _ParentMnuId As String
    Dim _ParentScrId As String
    ''' <summary>
    ''' Payload that FnSetUnAuthorize stores under the parent menu when it has to create the
    ''' parent's queue entry.
    ''' </summary>
    Dim _ParentXML As String

    ''' <summary>
    ''' Schema passed to every FuncGetXMLString call and handed on to objBL, so it must be set
    ''' before any request method runs.
    ''' </summary>
    Public Property ScrXmlSchema() As String
        Get
            Return XMLSchema
        End Get
        Set(ByVal Value As String)
            XMLSchema = Value
        End Set
    End Property

    ''' <summary>
    ''' Caption that is passed on to objBL at the start of each database entry point.
    ''' </summary>
    Public Property ScrXmlCaption() As String
        Get
            Return XMLCaption
        End Get
        Set(ByVal Value As String)
            XMLCaption = Value
        End Set
    End Property

    ''' <summary>
    ''' Parent screen id kept for callers; no method in this class reads it.
    ''' </summary>
    Public Property ParentScrId() As String
        Get
            Return _ParentScrId
        End Get
        Set(ByVal Value As String)
            _ParentScrId = Value
        End Set
    End Property

    Public Property ParentMnuId() As String
        Get
            Return _ParentMnuId
        End Get
        Set(ByVal Value As String)
            _ParentMnuId = Value
        End Set
    End Property

    ''' <summary>
    ''' Parent payload that FnSetUnAuthorize writes when it inserts the parent menu's queue entry.
    ''' </summary>
    Public Property ParentXML() As String
        Get
            Return _ParentXML
        End Get
        Set(ByVal Value As String)
            _ParentXML = Value
        End Set
    End Property

    ''' <summary>
    ''' Asks the sequence generator for the next value of strPurpose with an empty branch, parses
    ''' the XML reply and returns the "Value" column of the first row. There is no declared return
    ''' type, so the result is an Object. When the reply has no rows, the function value is never
    ''' assigned and the caller receives Nothing.
    ''' </summary>
    Private Function FnGetAutoNum(ByVal strUnqID As String, ByVal strPurpose As String)
        Dim objGenDs As New DataSet
        Dim dsXMLToDS As New DataSet
        Dim strReturnValue As String
        Dim objSeqcls As TTSeqCreator.DAComCon_SeqCreator

        Try
            ' Clears the shared strBrId field, so any code that runs after this call on the same
            ' instance sees an empty branch and not the one parsed from the request.
            strBrId = ""
            objSeqcls = objSeq
            objGenDs = objTTDepr.FnXMLToDS(objSeqcls.GetNextValue(strUnqID, strPurpose, strBrId), "")
            If (objGenDs.Tables(0).Rows.Count > 0) Then
                strReturnValue = objGenDs.Tables(0).Rows(0)("Value")
                FnGetAutoNum = strReturnValue
                ' Leaves at once with the value; the release of objSeqcls below runs only when the
                ' reply had no rows.
                Exit Try
            End If
            objSeqcls = Nothing
        Catch
            Throw
        Finally
        End Try
    End Function

    ''' <summary>
    ''' Loads a record for display. It parses the request, opens a connection under strUnqID, and
    ''' then branches on the operation tag. "N" assigns a new serial, "U" loads a queued copy,
    ''' "M"/"H"/"G" and "V" copy stored fields into TBLCONTROL. It returns {status, response XML},
    ''' and the connection is closed in Finally on every exit, including the early returns.
    ''' </summary>
    Public Function FnFetchFrmDB(ByVal XMLStr As String, Optional ByVal AllowOverride As Boolean = False) As String()
        Try
            Dim strAccStatus, strSlno, strWhere As String
            Dim ArrDalRet(2), strOprStatus, strWhereVal As String
            Dim arrStrOPCode(), strMsgCodes(2) As String

            ' Fills ColnEntVar, dsOM and StrErrMsg from the request; every entity read below
            ' depends on this call running first.
            objXMLMsg.FuncGetXMLString(XMLStr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)

            strScrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evScrId")
            strUsrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evUsrId")
            strOPRTN = objBSyGen.FnRtnEntColValue(ColnEntVar, "evOprtnTag")
            strMnuID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evMnuId")
            strLogDt = objBSyGen.FnRtnEntColValue(ColnEntVar, "evLogDt")
            strLogDtTime = objBSyGen.FnRtnEntColValue(ColnEntVar, "evDateTime")
            strOprBrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBrID")
            strLang = objBSyGen.FnRtnEntColValue(ColnEntVar, "evUsrBrwLang")
            strBrId = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBrId")

            ' For example, user "usr1", menu "MN01" and date-time "1230" give the key
            ' "usr1MN011230". The same key must be used for the open, every DAL call and the
            ' close.
            strUnqID = strUsrID & strMnuID & strLogDtTime
            strConn = objBConfg.GetCnStr
            objBL.ScrXmlCaption = XMLCaption
            objBL.ScrXmlSchema = XMLSchema
            objTxn.FuncCreateConnection(strUnqID, strConn)
            strTName = "INT_tAcctMst"
            ' Despite its name, strAccStatus holds the record serial from TBLCONTROL; it is the
            ' where value that the "M"/"H"/"G" and "V" branches pass to the DAL.
            strAccStatus = dsOM.Tables("TBLCONTROL").Rows(0)("Slno")

            Select Case strOPRTN

                ' Writes a new serial from the "SolSno" sequence into TBLCONTROL. Execution then
                ' falls through to the end, which sets evTaskName before serializing. If the
                ' sequence returns no rows, Nothing is stored in the column.
                Case "N"
                    dsOM.Tables("TBLCONTROL").Rows(0)("Slno") = FnGetAutoNum(strUnqID, "SolSno")
                    strMsgCodes(0) = "-1"

                Case "U"
                    Dim strHDUPkId As String
                    ' Key of the queued entry, taken from the request's control-definition table.
                    strHDUPkId = dsOM.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID")
                    arrStrOPCode = objUnAuth.FnGETUnAuth(strUnqID, strHDUPkId)

                    ' The queue reply is XML whose first cell holds another XML document, so it is
                    ' parsed twice. The inner document then replaces dsOM as a whole.
                    If arrStrOPCode(0) = "-1" Then
                        dsOM = objTTDepr.FnXMLToDS(arrStrOPCode(1), "")
                        dsOM = objTTDepr.FnXMLToDS(dsOM.Tables(0).Rows(0)(0), "")
                        strMsgCodes(0) = "-1"
                    Else
                        ' When no queued entry is found, dsOM is left as parsed and status "0" is
                        ' set. The fall-through still serializes it with the appended message.
                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "V017", "PROCESS", objTTDepr.FNReadResource("V017", strLang, "MSG"))
                        strMsgCodes(0) = "0"
                    End If


                ' The DAL first checks the where clause for this serial; only "-1" allows the
                ' fetch. The first row of the fetched data then overwrites nine TBLCONTROL
                ' columns. The two source tables must share these column names.
                Case "M", "H", "G"
                    strWhere = strAccStatus
                    strOprStatus = objDAL.FnWherForModSolatium(strUnqID, strWhere, strWhereVal)
                    If strOprStatus = "-1" Then
                        ArrDalRet = objDAL.FnFtchSolatium(strUnqID, strAccStatus)
                        If ArrDalRet(0) = "-1" Then
                            Dim dsFromDB As New DataSet
                            Dim dsFrmDBUnAuth As New DataSet
                            Dim dsToSp As New DataSet

                            ' Only table 0, row 0 of the DAL reply is copied; any further rows are
                            ' not read.
                            dsToSp = objTDll.FnXMLToDS(ArrDalRet(1), "")

                            With dsOM.Tables("TBLCONTROL").Rows(0)

                                .Item("DelName") = dsToSp.Tables(0).Rows(0)("DelName")
                                .Item("ExpDate") = dsToSp.Tables(0).Rows(0)("ExpDate")
                                .Item("NatDeath") = dsToSp.Tables(0).Rows(0)("NatDeath")
                                .Item("SancAmount") = dsToSp.Tables(0).Rows(0)("SancAmount")
                                .Item("Branch") = dsToSp.Tables(0).Rows(0)("Branch")
                                .Item("PaymentDt") = dsToSp.Tables(0).Rows(0)("PaymentDt")
                                .Item("VouchrNo") = dsToSp.Tables(0).Rows(0)("VouchrNo")
                                .Item("WheReject") = dsToSp.Tables(0).Rows(0)("WheReject")
                                .Item("Remarks") = dsToSp.Tables(0).Rows(0)("Remarks")

                            End With
                        End If

                        ' A DAL status of "0" (record not found) is returned as "1" with message
                        ' V017, not as "0". Any other non-"-1" status, for example "2", skips both
                        ' the copy and this branch and is returned below as "-1".
                        If ArrDalRet(0) = "0" Then
                            StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "V017", "VALIDATION", objTDll.FNReadResource("V017", strLang, "MSG"))
                            ArrDalRet(0) = "1"
                            ArrDalRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                            Return ArrDalRet
                        End If
                        ArrDalRet(0) = "-1"
                        ArrDalRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                        Return ArrDalRet
                    Else
                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "V194", "VALIDATION", objTTDepr.FNReadResource("V194", strLang, "MSG"))
                        strMsgCodes(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                        strMsgCodes(0) = "0"
                        Return strMsgCodes
                    End If

                ' Same flow as the branch above but with the view-specific where check and message
                ' P019. Its rejection message below is read from the "en-US" resource and not from
                ' strLang.
                Case "V"
                    strWhere = strAccStatus
                    strOprStatus = objDAL.FnWherApprViewSolatium(strUnqID, strWhere, strWhereVal)
                    If strOprStatus = "-1" Then
                        ArrDalRet = objDAL.FnFtchSolatium(strUnqID, strAccStatus)
                        If ArrDalRet(0) = "-1" Then
                            Dim dsFromDB As New DataSet
                            Dim dsFrmDBUnAuth As New DataSet
                            Dim dsToSp As New DataSet

                            dsToSp = objTDll.FnXMLToDS(ArrDalRet(1), "")

                            With dsOM.Tables("TBLCONTROL").Rows(0)

                                .Item("DelName") = dsToSp.Tables(0).Rows(0)("DelName")
                                .Item("ExpDate") = dsToSp.Tables(0).Rows(0)("ExpDate")
                                .Item("NatDeath") = dsToSp.Tables(0).Rows(0)("NatDeath")
                                .Item("SancAmount") = dsToSp.Tables(0).Rows(0)("SancAmount")
                                .Item("Branch") = dsToSp.Tables(0).Rows(0)("Branch")
                                .Item("PaymentDt") = dsToSp.Tables(0).Rows(0)("PaymentDt")
                                .Item("VouchrNo") = dsToSp.Tables(0).Rows(0)("VouchrNo")
                                .Item("WheReject") = dsToSp.Tables(0).Rows(0)("WheReject")
                                .Item("Remarks") = dsToSp.Tables(0).Rows(0)("Remarks")

                            End With
                        End If

                        If ArrDalRet(0) = "0" Then
                            StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P019", "VALIDATION", objTDll.FNReadResource("P019", strLang, "MSG"))
                            ArrDalRet(0) = "1"
                            ArrDalRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                            Return ArrDalRet
                        End If
                        ArrDalRet(0) = "-1"
                        ArrDalRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                        Return ArrDalRet
                    Else
                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P019", "VALIDATION", objTTDepr.FNReadResource("P019", "en-US", "MSG"))
                        strMsgCodes(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                        strMsgCodes(0) = "0"
                        Return strMsgCodes
                    End If

            End Select


            ' Reached only by tags "N" and "U" and by tags that no case matches. For an unmatched
            ' tag, element 0 stays Nothing because nothing assigns it.
            objBSyGen.FnChngEntColValues(ColnEntVar, "evTaskName", "ChkLstBoxLoad")
            strMsgCodes(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
            Return strMsgCodes

        Catch
            Throw
        Finally
            ' Runs after every Return in the Try, so each exit releases the connection keyed by
            ' strUnqID.
            objTxn.FuncCloseConnection(strUnqID)
        End Try
    End Function

    ''' <summary>
    ''' Saves a record. It parses the request, opens a connection and then branches on the tag:
    ''' "NC"/"GC" insert, "A" approves, "R" rejects, "MC" updates, and each commits or rolls back on
    ''' the DAL result. For "NC"/"GC" and "MC", a DAL "-1" commits and returns "-1". For "A" and
    ''' "R", a DAL "-1" rolls back and returns "0", and any other value commits and returns "-1".
    ''' </summary>
    Public Function FnSetToDB(ByVal XMLStr As String, ByVal AllowOverride As Boolean) As String()
        Try
            Dim arrUnAuthRet(), arrStrOPCode(2), strMsgCodes(2), strMsgCode As String
            Dim strDBOpr, strHDPkVal, strSlNo, strPkValue, strTblName, strBusnDt, strHDUPkId, strSreenName, strUnAuthXML, strDispFld, strCurUsrID As String

            objXMLMsg.FuncGetXMLString(XMLStr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)

            strScrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evScrId")
            strUsrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evUsrId")
            strOPRTN = objBSyGen.FnRtnEntColValue(ColnEntVar, "evOprtnTag")
            strMnuID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evMnuId")
            strBrId = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBrId")
            strLogDtTime = objBSyGen.FnRtnEntColValue(ColnEntVar, "evDateTime")
            strLang = objBSyGen.FnRtnEntColValue(ColnEntVar, "evUsrBrwLang")
            strOprBrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBrID")

            strUnqID = strUsrID & strMnuID & strLogDtTime
            strConn = objBConfg.GetCnStr
            objTxn.FuncCreateConnection(strUnqID, strConn)
            strTName = "INT_tAcctMst"
            strSlNo = dsOM.Tables("TBLCONTROL").Rows(0)("Slno")

            objBL.ScrXmlCaption = XMLCaption
            objBL.ScrXmlSchema = XMLSchema

            ' The serial serves three purposes here: queue key, display value and DAL key.
            strHDPkVal = dsOM.Tables("TBLCONTROL").Rows(0)("SlNo")
            strTblName = dsOM.Tables(0).TableName
            ' Overwrites the shared parent menu id with the screen id. strUnAuthXML below copies
            ' that value, and it is what the approve and reject DAL calls receive.
            _ParentMnuId = objBSyGen.FnRtnEntColValue(ColnEntVar, "evScrId")
            strDispFld = dsOM.Tables("TBLCONTROL").Rows(0)("SlNo")
            strBusnDt = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBusnsDt")
            strCurUsrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evUsrId")
            strUnAuthXML = _ParentMnuId

            Select Case strOPRTN
                ' The dataset is serialized once and the same XML goes to the queue and to the
                ' DAL. A queue entry under the parent menu is created only when the parent id is
                ' set and the fetch reports none ("0"). The queue insert's status is not checked
                ' before the DAL insert.
                Case "NC", "GC"
                    Dim strXML As String
                    strXML = objTDll.FnDSToXML(dsOM)
                    If (_ParentMnuId <> "") Then
                        arrUnAuthRet = objUnAuth.FnFetchFrmUnAuth(strUnqID, _ParentMnuId, strHDPkVal, strOprBrID)
                        If (arrUnAuthRet(0) = "0") Then
                            arrUnAuthRet = objUnAuth.FnInsertUnAuth(strUnqID, _ParentMnuId, strHDPkVal, strOprBrID, strDispFld, strCurUsrID, strBusnDt, strXML)
                        End If
                    End If
                    ' Inserts the record under the serial; element 0 of the result alone decides
                    ' between commit and rollback.
                    strLclRet = objDAL.FnInsertSolatium(strUnqID, strSlNo, strXML)
                    If strLclRet(0) = "-1" Then
                        arrStrOPCode(0) = "-1"
                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P020", "Process", objTDll.FNReadResource("P020", strLang, "MSG"))
                        objTxn.FuncCommitTransaction(strUnqID)
                    Else
                        arrStrOPCode(0) = "0"
                        ' On the failure path the message text comes from resource P006, although
                        ' the code appended with it is P020.
                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P020", "Process", objTDll.FNReadResource("P006", strLang, "MSG"))
                        objTxn.FuncRollbackTransaction(strUnqID)
                    End If
                    arrStrOPCode(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                    Return arrStrOPCode

                ' Approval is done in two stages. The queue approval must return "1" before the
                ' DAL approval runs. Queue codes 2 to 5 map to P014, P007, V040 and P008, and any
                ' other code maps to E002. On that path no commit or rollback is issued; only the
                ' Finally close follows.
                Case "A"
                    Dim strXMLStr, strApprMsgCode As String
                    Dim arrApprRet As String()
                    strXMLStr = objTDll.FnDSToXML(dsOM)
                    arrApprRet = objUnAuth.FnApprove(strUnqID, strMnuID, strHDPkVal, strOprBrID, strUsrID, strBusnDt)
                    If arrApprRet(0) = "1" Then
                        strLclRet = objDAL.FnApproveSolatium(strUnqID, strSlNo, strXMLStr, strUnAuthXML)
                        If (strLclRet(0) = "-1") Then
                            arrStrOPCode(0) = "0"
                            StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "E001", "Error", objTDll.FNReadResource("E001", strLang, "MSG"))
                            objTxn.FuncRollbackTransaction(strUnqID)
                        Else
                            arrStrOPCode(0) = "-1"
                            StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P003", "Process", objTDll.FNReadResource("P003", strLang, "MSG"))
                            objTxn.FuncCommitTransaction(strUnqID)
                        End If

                    Else
                        arrStrOPCode(0) = "0"
                        Select Case arrApprRet(0)
                            Case "2"
                                strApprMsgCode = "P014"
                            Case "3"
                                strApprMsgCode = "P007"
                            Case "4"
                                strApprMsgCode = "V040"
                            Case "5"
                                strApprMsgCode = "P008"
                            Case Else
                                strApprMsgCode = "E002"
                        End Select
                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, strApprMsgCode, "Process", objTDll.FNReadResource(strApprMsgCode, strLang, "MSG"))
                    End If
                    arrStrOPCode(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                    Return arrStrOPCode

                ' Rejects through the DAL with the serialized request and the parent value held in
                ' strUnAuthXML.
                Case "R"
                    Dim strXMLAppr As String
                    strXMLAppr = objTDll.FnDSToXML(dsOM)
                    strLclRet = objDAL.FnRejectSolatium(strUnqID, strSlNo, strXMLAppr, strUnAuthXML)
                    If strLclRet(0) = "-1" Then
                        arrStrOPCode(0) = "0"
                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P020", "Process", objTDll.FNReadResource("P001", strLang, "MSG"))
                        objTxn.FuncRollbackTransaction(strUnqID)
                    Else
                        arrStrOPCode(0) = "-1"
                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P004", "Process", objTDll.FNReadResource("P004", strLang, "MSG"))
                        objTxn.FuncCommitTransaction(strUnqID)
                    End If

                    arrStrOPCode(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                    Return arrStrOPCode

                ' Writes the modified record into the queue and then updates the table. If a
                ' parent id is set and the parent has no entry, the parent entry is inserted first
                ' and the own-menu entry only if that insert succeeds. Whenever an insert does not
                ' return "-1", strUnAuthStr is set to "0". Only the result of FnUpSolatium decides
                ' commit or rollback.
                Case "MC"
                    Dim strXMLDelt, strXMLUpdt, strUnAuthStr As String

                    strXMLDelt = objTDll.FnDSToXML(dsOM)
                    If _ParentMnuId <> "" Then
                        strLclRet = objUnAuth.FnFetchFrmUnAuth(strUnqID, _ParentMnuId, strHDPkVal, strOprBrID)
                        If (strLclRet(0) = "0") Then
                            strLclRet = objUnAuth.FnInsertUnAuth(strUnqID, _ParentMnuId, strHDPkVal, strOprBrID, strDispFld, strUsrID, strBusnDt, strXMLDelt)
                            If (strLclRet(0) = "-1") Then
                                strLclRet = objUnAuth.FnInsertUnAuth(strUnqID, strMnuID, strHDPkVal, strOprBrID, strDispFld, strUsrID, strBusnDt, strXMLDelt)
                                If (strLclRet(0) <> "-1") Then
                                    strUnAuthStr = "0"
                                End If
                            Else
                                strUnAuthStr = "0"
                            End If
                        Else
                            strLclRet = objUnAuth.FnInsertUnAuth(strUnqID, strMnuID, strHDPkVal, strOprBrID, strDispFld, strUsrID, strBusnDt, strXMLDelt)
                            If (strLclRet(0) <> "-1") Then
                                strUnAuthStr = "0"
                            End If
                        End If
                    Else
                        strLclRet = objUnAuth.FnInsertUnAuth(strUnqID, strMnuID, strHDPkVal, strOprBrID, strDispFld, strUsrID, strBusnDt, strXMLDelt)
                        If (strLclRet(0) <> "-1") Then
                            strUnAuthStr = "0"
                        End If
                    End If

                    strLclRet = objDAL.FnUpSolatium(strUnqID, strSlNo, strXMLDelt)
                    If strLclRet(0) = "-1" Then
                        arrStrOPCode(0) = "-1"
                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P020", "Process", objTDll.FNReadResource("P001", strLang, "MSG"))
                        objTxn.FuncCommitTransaction(strUnqID)
                    Else
                        arrStrOPCode(0) = "0"
                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "E001", "Error", objTDll.FNReadResource("E001", strLang, "MSG"))
                        objTxn.FuncRollbackTransaction(strUnqID)
                    End If

                    arrStrOPCode(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                    Return arrStrOPCode


                ' No action is taken for these tags, so the method returns an array whose two
                ' elements are both Nothing.
                Case "NF", "GF"


            End Select


            ' Reached only by tags that no case matches; the array is returned as created.
            Return arrStrOPCode


        Catch
            Throw
        Finally
            objTxn.FuncCloseConnection(strUnqID)
        End Try
    End Function

    ''' <summary>
    ''' Deletes the record whose serial is in TBLCONTROL, on a connection keyed by strUnqID. A DAL
    ''' "-1" rolls back and returns "0" with E001. Any other result commits and returns "-1" with
    ''' P002.
    ''' </summary>
    Public Function FnDeleteFrmDB(ByVal XMLStr As String, Optional ByVal AllowOverride As Boolean = False) As String()
        Try
            Dim strMsgCodes(2) As String
            Dim arrStrOPCode(2) As String
            Dim strLevel, strSlNo, strPkValue, strBusnDt As String
            Dim strTblName, strSreenName, strUnAuthXML, strUnAuthXML1 As String
            objXMLMsg.FuncGetXMLString(XMLStr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)

            strScrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evScrId")
            strUsrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evUsrId")
            strOPRTN = objBSyGen.FnRtnEntColValue(ColnEntVar, "evOprtnTag")
            strMnuID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evMnuId")
            ' The business date here comes from "evLogDt", whereas FnSetToDB reads it from
            ' "evBusnsDt".
            strBusnDt = objBSyGen.FnRtnEntColValue(ColnEntVar, "evLogDt")
            strLogDtTime = objBSyGen.FnRtnEntColValue(ColnEntVar, "evDateTime")
            strOprBrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBrID")
            strLang = objBSyGen.FnRtnEntColValue(ColnEntVar, "evUsrBrwLang")
            strBrId = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBrId")

            strUnqID = strUsrID & strMnuID & strLogDtTime
            strConn = objBConfg.GetCnStr
            objBL.ScrXmlCaption = XMLCaption
            objBL.ScrXmlSchema = XMLSchema
            objTxn.FuncCreateConnection(strUnqID, strConn)
            strTName = "INT_tAcctMst"
            strSlNo = dsOM.Tables("TBLCONTROL").Rows(0)("Slno")

            ' strPkValue is passed to the DAL without being assigned in this method.
            strLclRet = objDAL.FnDeleteSolatium(strUnqID, strSlNo, strPkValue)
            If strLclRet(0) = "-1" Then
                arrStrOPCode(0) = "0"
                StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "E001", "Error", objTDll.FNReadResource("E001", strLang, "MSG"))
                objTxn.FuncRollbackTransaction(strUnqID)
            Else
                arrStrOPCode(0) = "-1"
                StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P002", "Process", objTDll.FNReadResource("P002", strLang, "MSG"))
                objTxn.FuncCommitTransaction(strUnqID)
            End If

            arrStrOPCode(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)

            Return arrStrOPCode

        Catch
            Throw
        Finally
            objTxn.FuncCloseConnection(strUnqID)
        End Try
    End Function

    ''' <summary>
    ''' Every UI event is handled the same way: the request is parsed, the task group is recomputed
    ''' from the account status and "-1" is returned. The result does not depend on Ctrl or
    ''' EventName, and no connection is opened.
    ''' </summary>
    Public Function FnCallFrmUIEvent(ByVal XMLStr As String, ByVal Ctrl As String, ByVal EventName As String, Optional ByVal AllowOverride As Boolean = False) As String()
        Try
            Dim arrStrOPCode(2) As String
            Dim strBrID As String
            Dim dsCur As DataSet

            objXMLMsg.FuncGetXMLString(XMLStr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)

            ' Sets evTASKNAME in ColnEntVar and may stamp a date column; INT_tAcctMst must have a
            ' row, or this call throws.
            dsOM = FnSetTaskGrp(dsOM)

            arrStrOPCode(0) = "-1"
            arrStrOPCode(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
            Return arrStrOPCode

        Catch
            Throw
        End Try

    End Function

    ''' <summary>
    ''' Prepares a blank screen by copying the operating branch from the entity values into
    ''' TBLCONTROL.OprBrID. The parsed TBLCONTROL must already have a row and that column. The
    ''' status is always "-1".
    ''' </summary>
    Public Function FnInitPage(ByVal XMLStr As String, Optional ByVal AllowOverride As Boolean = False) As String()
        Try
            Dim arrRetCode(2) As String

            ' A new dataset is created before parsing, so nothing from an earlier call remains in
            ' dsOM.
            dsOM = New DataSet
            objXMLMsg.FuncGetXMLString(XMLStr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)
            dsOM.Tables("TBLCONTROL").Rows(0).Item("OprBrID") = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBrID")

            arrRetCode(0) = "-1"
            arrRetCode(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)

            Return arrRetCode
        Catch
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Returns a list for a purpose code. The request is parsed only to build strUnqID, and the
    ''' list query receives empty key and value collections. The result is the dataset serialized as
    ''' XML, not a status array.
    ''' </summary>
    Public Function FnRtnListItem(ByVal purpose As String, ByVal xmlstr As String) As String
        Try
            Dim ColKeys, ColValues As New Collection
            Dim dsListJoint As DataSet
            dsOM = New DataSet
            objXMLMsg.FuncGetXMLString(xmlstr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)
            strScrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evScrId")
            strUsrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evUsrId")
            strOPRTN = objBSyGen.FnRtnEntColValue(ColnEntVar, "evOprtnTag")
            strMnuID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evMnuId")
            strLogDt = objBSyGen.FnRtnEntColValue(ColnEntVar, "evLogDt")
            strLogDtTime = objBSyGen.FnRtnEntColValue(ColnEntVar, "evDateTime")

            strUnqID = strUsrID & strMnuID & strLogDtTime


            ' The "ACS" case has no body, so every purpose reaches the same list query.
            Select Case purpose
                Case "ACS"
            End Select
            dsOM = objDALBSy.FnRtnListItem(strUnqID, purpose, ColKeys, ColValues)
            Return objTTDepr.FnDSToXML(dsOM)

        Catch
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Validates the key fields and then dispatches on strOPRTN: "NC"/"MC"/"GC" set the account
    ''' status, "A" approves and "R" rejects. A validation result of "0" is returned unchanged, as
    ''' is the result for any other tag. strUnqID and strOPRTN must already hold the values of a
    ''' previous public call.
    ''' </summary>
    Private Function FnConfirm(ByVal XMLStr As String, ByVal AllowOverride As Boolean) As String()
        Try
            Dim arrRetCode(2) As String

            arrRetCode = objBL.FnKeyFiledValdtion(XMLStr, strUnqID)

            If arrRetCode(0) <> "0" Then
                If strOPRTN = "NC" Or strOPRTN = "MC" Or strOPRTN = "GC" Then
                    arrRetCode = FnSetAcctStat(XMLStr, AllowOverride)
                ElseIf strOPRTN = "A" Then
                    arrRetCode = FnApprove(XMLStr, AllowOverride)
                ElseIf strOPRTN = "R" Then
                    arrRetCode = FnReject(XMLStr, AllowOverride)
                End If
            End If
            Return arrRetCode
        Catch
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Routes a view request. "V" and "M" are validated first and fetch details only when
    ''' validation returns "-1". "G", "U" and "H" load from the draft store, the queue or the status
    ''' table. Any other tag returns an array with both elements Nothing.
    ''' </summary>
    Private Function FnView(ByVal XMLStr As String) As String()
        Try
            Dim arrRetCode(2) As String
            objXMLMsg.FuncGetXMLString(XMLStr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)

            Select Case strOPRTN
                Case "V", "M"
                    arrRetCode = objBL.FnKeyFiledValdtion(XMLStr, strUnqID)
                    If arrRetCode(0) = "-1" Then
                        arrRetCode = FnFetchDetls(XMLStr)
                    End If
                Case "G", "U", "H"
                    arrRetCode = FnFetchHDU(XMLStr)
            End Select
            Return arrRetCode
        Catch
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Loads account status using the branch, product and account of the first INT_tAcctMst row. On
    ''' "-1", the reply table is renamed to strTName and joined with the request's TBLCONTROLDEF in
    ''' a new "DETAIL" dataset. The task group and record-status entities are then refreshed. Only
    ''' for "M" does a "0" reply fall back to a pending queue entry.
    ''' </summary>
    Private Function FnFetchDetls(ByVal XMLstr As String) As String()
        Try
            Dim arrRetCode(2) As String
            Dim arrFrDB(2) As String
            Dim dsFrmDB As New DataSet
            Dim dtFrmDB As New DataTable(strTName)
            Dim dtFromTxn As New DataTable("TBLCONTROL")
            Dim dtHDUDB As New DataTable("TBLCONTROLDEF")
            Dim objDALADP As WELNONO.INTACCTS.DAL.DAL_Solatium = objDAL
            Dim drFrmDB, drFrmTxnDB As DataRow

            objXMLMsg.FuncGetXMLString(XMLstr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)
            strTxnFlg = "Y"
            dtFrmDB = dsOM.Tables(strTName).Copy()
            ' Copied before dsOM is replaced, so the request's control definition survives into
            ' the rebuilt dataset.
            dtHDUDB = dsOM.Tables("TBLCONTROLDEF").Copy()

            arrFrDB = objDALADP.FnAcctStatus_Sel(strUnqID, strOPRTN, strMnuID, dsOM.Tables(strTName).Rows(0)("BrID"), dsOM.Tables(strTName).Rows(0)("PrdID"), dsOM.Tables(strTName).Rows(0)("AcctID"), "")

            If arrFrDB(0) = "-1" Then

                dsFrmDB = objTTDepr.FnXMLToDS(arrFrDB(1), "")
                ' The DB table is copied out of its dataset so it can be added to the new dsOM; a
                ' DataTable cannot belong to two datasets at once.
                dtFrmDB = New DataTable
                dtFrmDB = dsFrmDB.Tables(0).Copy
                dtFrmDB.TableName = strTName

                dsOM = New DataSet
                dsOM.Tables.Add(dtFrmDB)
                dsOM.Tables.Add(dtHDUDB)
                dsOM.DataSetName = "DETAIL"

                dsOM = FnSetTaskGrp(dsOM)

                ' Refreshes the record-status entity values in ColnEntVar; they must be current
                ' before the serialization below.
                objDALBSy.FnReturnRecStatusEnt(strUnqID, strLang, strMnuID, strScrMVal, _
                ColnEntVar, strOPRTN, strOprBrID, "Y", "N")

                arrFrDB(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)

            ElseIf strOPRTN = "M" And (arrFrDB(0) = "0") Then
                ' A modify request for a record that is not in the table looks for a pending copy
                ' in the queue, keyed by menu, record key and branch.
                arrFrDB = objUnAuth.FnFetchFrmUnAuth(strUnqID, strMnuID, strScrMVal, strOprBrID)
                If (arrFrDB(0) = "-1") Then
                    arrFrDB = FnChkRtnDS(objTTDepr.FnXMLToDS(arrFrDB(1), ""), XMLstr)
                End If
            End If

            ' Status "6" maps to P009. Any other non-"-1" status maps to P019 for a view or V017
            ' otherwise, and the request dataset is returned with status "0".
            If arrFrDB(0) = "-1" Then
                arrRetCode(0) = "-1"
                arrRetCode(1) = arrFrDB(1)
            Else
                If arrFrDB(0) = "6" Then
                    arrRetCode(0) = "0"
                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P009", "Validations", objTTDepr.FNReadResource("P009", strLang, "MSG"))
                    arrRetCode(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                Else
                    arrRetCode(0) = "0"
                    If (strOPRTN = "V") Then
                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P019", "Process", objTTDepr.FNReadResource("P019", strLang, "MSG"))
                    Else
                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "V017", "Validations", objTTDepr.FNReadResource("V017", strLang, "MSG"))
                    End If
                    arrRetCode(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                End If
            End If

            Return arrRetCode
        Catch
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Loads a record by HDU_PK_ID from one of three sources: the draft store for "G", the queue
    ''' for "U", and the status table for "H". The queue and draft replies are unwrapped by
    ''' FnChkRtnDS. When the key is empty, status "0" is set with the original XML. That XML is then
    ''' replaced below by the serialized request with E002 appended.
    ''' </summary>
    Private Function FnFetchHDU(ByVal XMLstr As String) As String()
        Try
            Dim arrFrDB(2), arrRetCode(2) As String
            Dim dsFrmDB As New DataSet
            Dim dtFrmDB As New DataTable(strTName)
            Dim dtHDUDB As New DataTable("TBLCONTROLDEF")
            Dim drFrmDB As DataRow

            objXMLMsg.FuncGetXMLString(XMLstr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)

            strKeyID = dsOM.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID")

            strTxnFlg = "Y"

            If (strKeyID <> "") Then

                If strOPRTN = "G" Then

                    arrFrDB = objDrafts.FnGetDraft(strUnqID, strKeyID)
                    If (arrFrDB(0) = "-1") Then
                        arrFrDB = FnChkRtnDS(objTTDepr.FnXMLToDS(arrFrDB(1), ""), XMLstr, strOPRTN)
                    End If

                ElseIf strOPRTN = "U" Then

                    arrFrDB = objUnAuth.FnGETUnAuth(strUnqID, strKeyID)
                    If (arrFrDB(0) = "-1") Then
                        arrFrDB = FnChkRtnDS(objTTDepr.FnXMLToDS(arrFrDB(1), ""), XMLstr, strOPRTN)
                    End If

                ElseIf strOPRTN = "H" Then

                    ' Keeps copies of the request tables so the control definition can be joined
                    ' to the table reply.
                    dtFrmDB = dsOM.Tables(strTName).Copy()
                    dtHDUDB = dsOM.Tables("TBLCONTROLDEF").Copy()
                    ' For "H", only the key is passed; the branch, product and account arguments
                    ' are empty.
                    arrFrDB = objDAL.FnAcctStatus_Sel(strUnqID, strOPRTN, strMnuID, "", "", "", strKeyID)
                    If arrFrDB(0) = "-1" Then
                        Dim dsXMLToDS As New DataSet
                        dsXMLToDS = objTTDepr.FnXMLToDS(arrFrDB(1), "")

                        dtFrmDB = New DataTable
                        dtFrmDB = dsXMLToDS.Tables(0).Copy()
                        dtFrmDB.TableName = strTName
                        dsOM = New DataSet
                        dsOM.Tables.Add(dtFrmDB)
                        dsOM.Tables.Add(dtHDUDB)
                        dsOM.DataSetName = "DETAIL"

                        objDALBSy.FnReturnRecStatusEnt(strUnqID, strLang, strMnuID, strScrMVal, _
                       ColnEntVar, strOPRTN, strOprBrID, "Y", "N")

                        arrFrDB(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)

                    End If

                End If
            Else
                arrFrDB(0) = "0"
                arrFrDB(1) = XMLstr
            End If

            ' Every source failure for the three tags gets the same message E002. Element 1 is
            ' rebuilt from the current dsOM, which replaces any reply XML in it.
            If arrFrDB(0) <> "-1" Then
                If strOPRTN = "G" Then
                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "E002", "Error", objTTDepr.FNReadResource("E002", strLang, "MSG"))
                ElseIf strOPRTN = "H" Then
                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "E002", "Error", objTTDepr.FNReadResource("E002", strLang, "MSG"))
                ElseIf strOPRTN = "U" Then
                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "E002", "Error", objTTDepr.FNReadResource("E002", strLang, "MSG"))
                End If
                arrFrDB(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
            End If

            Return arrFrDB
        Catch
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Prepares the status-change record. It copies dsOM without TBLCONTROLDEF and adds approval
    ''' and audit columns. For "MC" it updates the table inside a transaction. After a "-1" result
    ''' it queues the record when the menu needs approval. The outcome commits or rolls back, and
    ''' {status, XML} is returned.
    ''' </summary>
    Private Function FnSetAcctStat(ByVal Xmlstr As String, ByVal AllowOverride As Boolean) As String()
        Try
            Dim strUnAuthXML, strModedDt, strAccClosDt, strModBy, strAccClosRmk As String
            Dim arrUnAuth(2), arrDraft(2), arrRetCode(2), strDraftSts, strHDUPkId As String
            Dim dsFrmUs, dsToDB As New DataSet
            objXMLMsg.FuncGetXMLString(Xmlstr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)
            strKeyID = dsOM.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID")
            ' The copy keeps dsOM unchanged for the response and for the queue payload; only the
            ' copy has TBLCONTROLDEF removed and the columns added.
            dsToDB = dsOM.Copy
            dsToDB.Tables.Remove("TBLCONTROLDEF")

            If strOPRTN = "NC" Or strOPRTN = "GC" Then
                ' A "0" result means no approval step, so the record is stamped as approved by
                ' "Auto". Otherwise it is left pending with SENDTOEDIT "Y". Empty values leave
                ' their columns DBNull (see FnAssignToDS).
                arrUnAuth = objUnAuth.FnChkApprv(strUnqID, strMnuID)

                If arrUnAuth(0) = "0" Then
                    FnAssignToDS(dsToDB, "LSTAPPRVDBY", "Auto")
                    FnAssignToDS(dsToDB, "LSTAPPRVDDT", strLogDt)
                    FnAssignToDS(dsToDB, "APPROVE", "Y")
                    FnAssignToDS(dsToDB, "REJECT", "N")
                    FnAssignToDS(dsToDB, "SENDTOEDIT", "N")
                Else
                    FnAssignToDS(dsToDB, "LSTAPPRVDBY", "")
                    FnAssignToDS(dsToDB, "LSTAPPRVDDT", "")
                    FnAssignToDS(dsToDB, "APPROVE", "N")
                    FnAssignToDS(dsToDB, "REJECT", "")
                    FnAssignToDS(dsToDB, "SENDTOEDIT", "Y")
                End If

                FnAssignToDS(dsToDB, "CRTDBY", strUsrID)
                FnAssignToDS(dsToDB, "CRTDDT", strLogDt)

                ' arrRetCode has not been assigned at this point, so this sets StrErrMsg to
                ' Nothing and drops any message parsed from the request.
                StrErrMsg = arrRetCode(1)
                If strOPRTN = "GC" And arrRetCode(0) = "-1" Then
                    arrRetCode = objDrafts.FnDeleteDraft(strUnqID, strKeyID)
                    If arrRetCode(0) = "0" Then
                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P027", "Error", objTTDepr.FNReadResource("P027", strLang, "MSG"))
                    Else
                        arrRetCode(1) = StrErrMsg
                    End If
                End If

            ElseIf strOPRTN = "MC" Then
                FnAssignToDS(dsToDB, "LSTMODDT", strLogDt)
                FnAssignToDS(dsToDB, "LSTMODBY", strUsrID)
                ' The transaction opens under strUnqID before the update and is ended by the
                ' commit or rollback below; the flag lets the Catch block roll it back.
                objTxn.FuncBeginTransaction(strUnqID, TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.ReadCommitted)
                strTxnFlg = "Y"
                arrRetCode = objDAL.FnChngAcctStatus_UPD(objXMLMsg.FuncSetXMLString(ColnEntVar, dsToDB, StrErrMsg), AllowOverride)
                StrErrMsg = arrRetCode(1)

            End If

            If arrRetCode(0) = "-1" Then StrErrMsg = arrRetCode(1)


            If arrRetCode(0) = "-1" Then

                ' After a successful write, "-1" from the approval check means the record must
                ' also be placed in the queue. Any other answer is treated as success without
                ' queueing.
                arrRetCode = objUnAuth.FnChkApprv(strUnqID, strMnuID)
                If arrRetCode(0) = "-1" Then
                    arrRetCode = FnSetUnAuthorize(objTTDepr.FnDSToXML(dsOM), strUnqID, strOPRTN, strOprBrID, strLogDt, strUsrID)
                    If arrRetCode(0) = "0" Then
                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "E002", "Error", objTTDepr.FNReadResource("E002", strLang, "MSG"))
                    End If
                Else
                    arrRetCode(0) = "-1"
                End If
            End If

            ' A single commit or rollback covers both the table write and the queue write. The
            ' returned status is "-1" or "0".
            If arrRetCode(0) = "-1" Then
                objTxn.FuncCommitTransaction(strUnqID)
                arrDraft(0) = "-1"
                arrDraft(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
            Else
                objTxn.FuncRollbackTransaction(strUnqID)
                arrDraft(0) = "0"
                arrDraft(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
            End If
            Return arrDraft
        Catch
            ' Rolls back only when a transaction was started, then rethrows so the caller sees the
            ' original exception.
            If strTxnFlg = "Y" Then
                objTxn.FuncRollbackTransaction(strUnqID)
            End If
            Throw
        End Try
    End Function

    ''' <summary>
    ''' DS is a queue or draft reply whose first cell holds the saved request XML. That XML is
    ''' parsed and replaces dsOM, and HDU_PK_ID is restored from the incoming request. For "M", "U"
    ''' and "H" the record-status entities are refreshed, and for "M" and "U" the task group is set.
    ''' If DS has no tables or rows, both result elements stay Nothing.
    ''' </summary>
    Private Function FnChkRtnDS(ByVal DS As DataSet, ByVal XMLstr As String, Optional ByVal Oprtn As String = "") As String()
        Try
            Dim dsFrFrmx As New DataSet
            Dim arrRetCode(2), strHDUPkId As String

            objXMLMsg.FuncGetXMLString(XMLstr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)
            ' The key is read before dsOM is replaced, because the stored copy may carry a
            ' different value.
            strHDUPkId = dsOM.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID")

            If DS.Tables.Count > 0 Then
                If DS.Tables(0).Rows.Count > 0 Then
                    Dim strXmlData As String

                    strXmlData = DS.Tables(0).Rows(0).Item(0)
                    DS = New DataSet
                    DS = objTTDepr.FnXMLToDS(strXmlData, "")
                    If DS.Tables.Count > 0 Then
                        If DS.Tables(0).Rows.Count > 0 Then
                            dsOM = New DataSet
                            dsOM = DS.Copy
                            ' The stored dataset must contain TBLCONTROLDEF with a row, or this
                            ' assignment throws.
                            dsOM.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID") = strHDUPkId
                            arrRetCode(0) = "-1"
                            If (strOPRTN = "M" Or strOPRTN = "U" Or strOPRTN = "H") Then
                                objDALBSy.FnReturnRecStatusEnt(strUnqID, strLang, strMnuID, strScrMVal, ColnEntVar, strOPRTN, strOprBrID, "N", "N")
                            End If

                            If (strOPRTN = "M" Or strOPRTN = "U") Then
                                dsOM = FnSetTaskGrp(dsOM)
                            End If
                            arrRetCode(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                        Else
                            arrRetCode(0) = "0"
                            arrRetCode(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                        End If
                    Else
                        arrRetCode(0) = "0"
                        arrRetCode(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                    End If
                End If
            End If
            Return arrRetCode
        Catch
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Adds a string column named ItmName to the first table and writes ItmVal into every row. An
    ''' empty ItmVal leaves the column DBNull in all rows. Adding a name that already exists throws
    ''' DuplicateNameException, so each name may be added once per dataset. No value is returned.
    ''' </summary>
    Private Function FnAssignToDS(ByRef DSet As DataSet, ByVal ItmName As String, ByVal ItmVal As String)
        Try
            Dim intCtr As Int32
            DSet.Tables(0).Columns.Add(ItmName, System.Type.GetType("System.String"))
            For intCtr = 0 To DSet.Tables(0).Rows.Count - 1
                If ItmVal <> "" Then
                    DSet.Tables(0).Rows(intCtr).Item(ItmName) = ItmVal.ToString
                End If
            Next
        Catch
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Places the record in the approval queue. For "MC", an existing own-menu entry is updated;
    ''' otherwise one is inserted. An insert first creates a missing parent-menu entry holding
    ''' _ParentXML and inserts the own entry only after that succeeds. Any non-"-1" insert status
    ''' becomes "0". Example: parent insert "-1" and own insert "-1" give "-1"; parent insert "0"
    ''' gives "0" with no own entry.
    ''' </summary>
    Private Function FnSetUnAuthorize(ByVal Xmlstr As String, ByVal UnqID As String, ByVal Oprtn As String, ByVal OprBrID As String, Optional ByVal ModDt As String = "", Optional ByVal ModBy As String = "") As String()
        Try
            Dim arrRetVal(2), arrFrDB(2) As String
            Dim objUnAuthRef As TTUnAuthorized.TTUnAuthorized = objUnAuth
            objUnAuthRef.FuncInitComp()

            ' Modify requests look for their own pending entry first; a "0" fetch (none found)
            ' leads to an insert, anything else to an update with ModBy and ModDt.
            If Oprtn = "MC" Then
                arrRetVal = objUnAuthRef.FnFetchFrmUnAuth(UnqID, strMnuID, strScrMVal, OprBrID)
                If arrRetVal(0) = "0" Then
                    If _ParentMnuId <> "" Then
                        arrRetVal = objUnAuth.FnFetchFrmUnAuth(UnqID, _ParentMnuId, strScrMVal, OprBrID)
                        If (arrRetVal(0) = "0") Then
                            arrRetVal = objUnAuth.FnInsertUnAuth(UnqID, _ParentMnuId, strScrMVal, OprBrID, strDispFld, strUsrID, strLogDt, _ParentXML)
                            If (arrRetVal(0) = "-1") Then
                                arrRetVal = objUnAuth.FnInsertUnAuth(UnqID, strMnuID, strScrMVal, OprBrID, strDispFld, strUsrID, strLogDt, Xmlstr)
                                If (arrRetVal(0) <> "-1") Then
                                    arrRetVal(0) = "0"
                                End If
                            Else
                                arrRetVal(0) = "0"
                            End If
                        Else
                            arrRetVal = objUnAuth.FnInsertUnAuth(UnqID, strMnuID, strScrMVal, OprBrID, strDispFld, strUsrID, strLogDt, Xmlstr)
                            If (arrRetVal(0) <> "-1") Then
                                arrRetVal(0) = "0"
                            End If
                        End If
                    Else
                        arrRetVal = objUnAuth.FnInsertUnAuth(UnqID, strMnuID, strScrMVal, OprBrID, strDispFld, strUsrID, strLogDt, Xmlstr)
                        If (arrRetVal(0) <> "-1") Then
                            arrRetVal(0) = "0"
                        End If
                    End If
                Else
                    arrRetVal = objUnAuth.FnUpdateUnAuth(UnqID, strMnuID, strScrMVal, OprBrID, strDispFld, Xmlstr, ModBy, ModDt)
                End If
            Else
                ' The parent entry is inserted only when the fetch reports none; if the parent
                ' already has an entry, only the own-menu entry is inserted.
                If _ParentMnuId <> "" Then
                    arrRetVal = objUnAuth.FnFetchFrmUnAuth(UnqID, _ParentMnuId, strScrMVal, OprBrID)
                    If (arrRetVal(0) = "0") Then
                        arrRetVal = objUnAuth.FnInsertUnAuth(UnqID, _ParentMnuId, strScrMVal, OprBrID, strDispFld, strUsrID, strLogDt, _ParentXML)
                        If (arrRetVal(0) = "-1") Then
                            arrRetVal = objUnAuth.FnInsertUnAuth(UnqID, strMnuID, strScrMVal, OprBrID, strDispFld, strUsrID, strLogDt, Xmlstr)
                            If (arrRetVal(0) <> "-1") Then
                                arrRetVal(0) = "0"
                            End If
                        Else
                            arrRetVal(0) = "0"
                        End If
                    Else
                        arrRetVal = objUnAuth.FnInsertUnAuth(UnqID, strMnuID, strScrMVal, OprBrID, strDispFld, strUsrID, strLogDt, Xmlstr)
                        If (arrRetVal(0) <> "-1") Then
                            arrRetVal(0) = "0"
                        End If
                    End If
                Else
                    arrRetVal = objUnAuth.FnInsertUnAuth(UnqID, strMnuID, strScrMVal, OprBrID, strDispFld, strUsrID, strLogDt, Xmlstr)
                    If (arrRetVal(0) <> "-1") Then
                        arrRetVal(0) = "0"
                    End If
                End If
            End If
            objUnAuthRef = Nothing

            Return arrRetVal
        Catch
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Approves a queued record in one transaction. The queue approval must return "1". Its reply's
    ''' first cell holds the saved request, which replaces dsOM. The reply's remaining columns are
    ''' added to a copy without TBLCONTROLDEF, the status table is updated, and the queue entry is
    ''' deleted. The result is P003 and a commit only if both succeed; otherwise E002 and a
    ''' rollback.
    ''' </summary>
    Private Function FnApprove(ByVal Xmlstr As String, ByVal AllowOverride As Boolean) As String()
        Try
            Dim dsFrmXMl, dsUpXml, dsFFrmx, dsFrmHDU As New DataSet
            Dim arrFrDB(2), arrUnAuth(2), arrDraft(2), arrRetCode(2) As String
            Dim strDraftSts, strPkVal, strMsgCode As String
            Dim intCtr As Integer
            objXMLMsg.FuncGetXMLString(Xmlstr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)

            objTxn.FuncBeginTransaction(strUnqID, TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.ReadCommitted)
            strTxnFlg = "Y"
            Dim objUnAuthRef As TTUnAuthorized.TTUnAuthorized = objUnAuth
            arrFrDB = objUnAuthRef.FnApprove(strUnqID, strMnuID, strScrMVal, strOprBrID, strUsrID, strLogDt)

            If arrFrDB(0) = "1" Then

                dsFrmXMl = objTTDepr.FnXMLToDS(arrFrDB(1), "")
                dsFFrmx = objTTDepr.FnXMLToDS(dsFrmXMl.Tables(0).Rows(0).Item(0), "")
                dsOM = dsFFrmx.Copy()

                dsFFrmx = dsFFrmx.Copy
                dsFFrmx.Tables.Remove("TBLCONTROLDEF")

                ' Column 0 of the queue reply holds the saved XML, so the loop starts at 1. Each
                ' further column is added with its row-0 value; a name that already exists in the
                ' saved table throws.
                For intCtr = 1 To dsFrmXMl.Tables(0).Columns.Count - 1
                    FnAssignToDS(dsFFrmx, dsFrmXMl.Tables(0).Columns(intCtr).ToString, dsFrmXMl.Tables(0).Rows(0).Item(intCtr))
                Next
                arrFrDB = objDAL.FnChngAcctStatus_UPD(objXMLMsg.FuncSetXMLString(ColnEntVar, dsFFrmx, StrErrMsg), AllowOverride)
                StrErrMsg = arrFrDB(1)
                If (arrFrDB(0) = "-1") Then
                    arrFrDB = objUnAuth.FnDeleteUnAuth(strUnqID, strMnuID, strScrMVal, strOprBrID)
                    If (arrFrDB(0) = "-1") Then
                        strMsgCode = "P003"
                    Else
                        strMsgCode = "E002"
                    End If
                Else
                    strMsgCode = "E002"
                End If
            Else
                ' Queue codes map to messages. Code "2" is then turned into "-1", so that path
                ' commits. Codes 3 to 5 roll back. Any other code leaves strMsgCode Nothing for
                ' the message lookup below.
                Select Case arrFrDB(0)
                    Case "2"
                        strMsgCode = "P014"
                        arrFrDB(0) = "-1"
                    Case "3"
                        strMsgCode = "P007"
                    Case "4"
                        strMsgCode = "V040"
                    Case "5"
                        strMsgCode = "P008"
                End Select
            End If
            objUnAuthRef = Nothing

            StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, strMsgCode, "PROCESS", objTTDepr.FNReadResource(strMsgCode, strLang, "MSG"))

            If arrFrDB(0) = "-1" Then
                arrRetCode(0) = "-1"
                objTxn.FuncCommitTransaction(strUnqID)
            Else
                arrRetCode(0) = "0"
                objTxn.FuncRollbackTransaction(strUnqID)
            End If
            arrRetCode(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
            Return arrRetCode
        Catch
            If strTxnFlg = "Y" Then
                objTxn.FuncRollbackTransaction(strUnqID)
            End If
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Rejects a queued record in one transaction. When the queue rejection does not return "0",
    ''' the status table is updated from the request without TBLCONTROLDEF. Only a final "-1"
    ''' appends P004 and commits. A "0" from the queue, or a failed update, appends E002 and rolls
    ''' back.
    ''' </summary>
    Private Function FnReject(ByVal Xmlstr As String, ByVal AllowOverride As Boolean) As String()
        Try
            Dim strModedDt, strDraftSts, strPkVal As String
            Dim arrFrDB(2), arrDraft(2) As String
            Dim dsFrmUsr, dsFrmXMl, dsXMLDB As New DataSet

            objXMLMsg.FuncGetXMLString(Xmlstr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)
            dsFrmUsr = dsOM.Copy
            dsFrmUsr.Tables.Remove("TBLCONTROLDEF")

            objTxn.FuncBeginTransaction(strUnqID, TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.ReadCommitted)
            strTxnFlg = "Y"
            arrFrDB = objUnAuth.FnReject(strUnqID, strMnuID, strScrMVal, strOprBrID)
            If arrFrDB(0) <> "0" Then
                arrFrDB = objDAL.FnChngAcctStatus_UPD(objXMLMsg.FuncSetXMLString(ColnEntVar, dsFrmUsr, StrErrMsg), AllowOverride)
                StrErrMsg = arrFrDB(1)
            End If
            If arrFrDB(0) = "-1" Then
                StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P004", "PROCESS", objTTDepr.FNReadResource("P004", strLang, "MSG"))
                objTxn.FuncCommitTransaction(strUnqID)
            Else
                StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "E002", "Error", objTTDepr.FNReadResource("E002", strLang, "MSG"))
                objTxn.FuncRollbackTransaction(strUnqID)
            End If
            arrFrDB(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
            Return arrFrDB
        Catch
            If strTxnFlg = "Y" Then
                objTxn.FuncRollbackTransaction(strUnqID)
            End If
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Chooses the task name from the first INT_tAcctMst row. "Open" gives SelAccOpen and stamps
    ''' AcctOpenDt, "Closed" gives SelAccClosed and stamps AcctCloseDt, and an empty status with
    ''' Freezed "Y" gives ChkFreeze and stamps FreezedDt; the stamped date is the business date.
    ''' Anything else gives SelAccDefault. The passed dataset is changed in place and returned, and
    ''' the parameter hides the dsOM field.
    ''' </summary>
    Private Function FnSetTaskGrp(ByVal dsOM As DataSet) As DataSet
        Try
            If dsOM.Tables("INT_tAcctMst").Rows(0).Item("AcctStatus") = "Open" Then
                objBSyGen.FnChngEntColValues(ColnEntVar, "evTASKNAME", "SelAccOpen")
                dsOM.Tables("INT_tAcctMst").Rows(0).Item("AcctOpenDt") = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBusnsDt")
            ElseIf dsOM.Tables("INT_tAcctMst").Rows(0).Item("AcctStatus") = "Closed" Then
                objBSyGen.FnChngEntColValues(ColnEntVar, "evTASKNAME", "SelAccClosed")
                dsOM.Tables("INT_tAcctMst").Rows(0).Item("AcctCloseDt") = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBusnsDt")
            ElseIf dsOM.Tables("INT_tAcctMst").Rows(0).Item("AcctStatus") = "" And dsOM.Tables("INT_tAcctMst").Rows(0).Item("Freezed") = "Y" Then
                objBSyGen.FnChngEntColValues(ColnEntVar, "evTASKNAME", "ChkFreeze")
                dsOM.Tables("INT_tAcctMst").Rows(0).Item("FreezedDt") = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBusnsDt")
            Else
                objBSyGen.FnChngEntColValues(ColnEntVar, "evTASKNAME", "SelAccDefault")
            End If

            Return dsOM
        Catch
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Looks up the branch and product descriptions for the first INT_tAcctMst row. The reply's
    ''' first table supplies BrName for DBrID and its second table supplies PrdDesc for DPrdID. On a
    ''' non-"-1" reply the dataset is left unchanged.
    ''' </summary>
    Private Function FnAssignDescrFlds()
        Try
            Dim objDs As New DataSet
            Dim arrFrDB As String()
            arrFrDB = objDAL.FnGetDescFld(strUnqID, dsOM.Tables(strTName).Rows(0)("BrID"), dsOM.Tables(strTName).Rows(0)("PrdID"), "")
            If arrFrDB(0) = "-1" Then
                objDs = objTTDepr.FnXMLToDS(arrFrDB(1), "")
                dsOM.Tables(strTName).Rows(0)("DBrID") = objDs.Tables(0).Rows(0)("BrName")
                dsOM.Tables(strTName).Rows(0)("DPrdID") = objDs.Tables(1).Rows(0)("PrdDesc")
            End If
        Catch ex As Exception
            Throw
        End Try
    End Function


End Class
End Namespace
