Namespace OM_INTACCTS
Public Class OM_FundPosition

#Region "Variables"
#Region "Components used in this class"
    ''' <summary>
    ''' Shared component instances live as long as this object, so every public call reuses the same
    ''' data-access, XML-message and unauthorized-queue objects rather than creating new ones.
    ''' </summary>
    Dim objseq As New WELNONOFRW.FRW.TTSeqCreator.DAComCon_SeqCreator
    Dim objAdds As New DAL_Address
    Dim objBSyGen As New WELNONO.WELNONOGEN.clsWELNONOGEN
    Dim objDALBSy As New WELNONO.DAL_WELNONO.clsWELNONO
    Dim objBL As New WELNONO.INTACCTS.BL.BL_ChngAcctStatus
    Dim objDAL As New WELNONO.INTACCTS.DAL.DAL_FundPosition
    ''' <summary>
    ''' objTxn manages connections and transactions by key: every open, begin, commit, rollback and
    ''' close in this class passes strUnqID, so they all depend on the key computed at the start of
    ''' a public call.
    ''' </summary>
    Dim objTxn As New TTDataAccess.FRW.TTDataAccess.DAComCon
    Dim objXMLMsg As New WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage
    Dim objBConfg As New WELNONOFRW.FRW.CBS_Config.CBS_Config
    Dim objSeqGen As New WELNONOFRW.FRW.TTSeqCreator.DAComCon_SeqCreator
    ''' <summary>
    ''' objUnAuth carries the pending-authorization queue calls (fetch, insert, update, approve,
    ''' reject, delete, check) used by the fetch, save, approve and reject paths.
    ''' </summary>
    Dim objUnAuth As New WELNONOFRW.FRW.TTUnAuthorized.TTUnAuthorized
    ''' <summary>
    ''' objTTDepr and objTDll share the same type and are used interchangeably for XML-to-DataSet
    ''' conversion and message-resource lookup.
    ''' </summary>
    Dim objTTDepr As New WELNONOFRW.FRW.TTDeveloper.StrManip
    Dim objTDll As New WELNONOFRW.FRW.TTDeveloper.StrManip
    Dim objDrafts As New WELNONOFRW.FRW.TTDraft.DAL_Draft
#End Region
    ''' <summary>
    ''' dsOM is the working data set shared by all methods: each entry point refills it from the
    ''' incoming XML, several branches replace it wholesale, and the reply XML is built from
    ''' whatever it holds at that moment.
    ''' </summary>
    Dim dsOM As DataSet
    ''' <summary>
    ''' ColnEntVar carries the entity values (evUsrId, evMnuId, evOprtnTag and so on) of the current
    ''' request; methods read them with FnRtnEntColValue and change them with FnChngEntColValues
    ''' before the reply is serialized.
    ''' </summary>
    Dim ColnEntVar() As Collection
    ''' <summary>
    ''' The default is overwritten with evUsrBrwLang by the fetch, save and delete entry points
    ''' before any message resource is read.
    ''' </summary>
    Dim strLang As String = "en-US"
    ''' <summary>
    ''' strTxnFlg is set to "Y" before transactions begin and also by the two fetch helpers; the
    ''' catch blocks roll back only when it is "Y", and no method in this class sets it to any other
    ''' value.
    ''' </summary>
    Dim strTxnFlg As String
    Dim strKeyID As String
    Dim strScrMVal As String
    Dim strConn As String
    Dim StrErrMsg As String
    Dim XMLSchema As String
    ''' <summary>
    ''' strLclRet receives the status array from DAL and queue calls in the save and delete paths;
    ''' its element 0 selects the commit or rollback branch.
    ''' </summary>
    Dim strLclRet(2) As String
    Dim strScrID As String
    Dim strUsrID As String
    Dim strOPRTN As String
    Dim strMnuID As String
    Dim strLogDt As String
    Dim strLogDtTime As String
    ''' <summary>
    ''' strUnqID is the user ID, menu ID and request timestamp concatenated, for example "U1" &amp;
    ''' "M5" &amp; "T9" gives "U1M5T9"; it keys the connection in objTxn and is passed to every DAL
    ''' and queue call.
    ''' </summary>
    Dim strUnqID As String

    '**** Variables Initialized for Autonumber generation ****
    Dim strTName As String
    ''' <summary>
    ''' strBrId is read from evBrId by the public entry points, but FnGetAutoNum clears it to an
    ''' empty string before requesting a sequence value.
    ''' </summary>
    Dim strBrId As String

    Dim strXML As String

    Dim XMLCaption As String
    Dim xmlDoc As New Xml.XmlDocument
    ''' <summary>
    ''' strOprBrID comes from evBrID and is passed as the branch argument to the unauthorized-queue
    ''' calls and the record-status lookups.
    ''' </summary>
    Private strOprBrID As String
    Dim strDispFld As String
    ''' <summary>
    ''' The parent fields let a record be queued under a parent menu as well: FnSetUnAuthorize
    ''' stores _ParentXML under _ParentMnuId, and FnSetToDB overwrites _ParentMnuId with evScrId on
    ''' every call.
    ''' </summary>
    Private _ParentMnuId As String
    Private _ParentScrId As String
    Private _ParentXML As String

#End Region


    ''' <summary>
    ''' The schema string is passed to every FuncGetXMLString call and is copied onto objBL,
    ''' together with the caption, by the fetch, save and delete entry points.
    ''' </summary>
    Public Property ScrXmlSchema() As String
        Get
            Return XMLSchema
        End Get
        Set(ByVal value As String)
            XMLSchema = value
        End Set
    End Property
    Public Property ScrXmlCaption() As String
        Get
            Return XMLCaption
        End Get
        Set(ByVal value As String)
            XMLCaption = value
        End Set
    End Property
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
    ''' ParentXML is the payload FnSetUnAuthorize inserts under the parent menu when it creates a
    ''' parent queue entry.
    ''' </summary>
    Public Property ParentXML() As String
        Get
            Return _ParentXML
        End Get
        Set(ByVal Value As String)
            _ParentXML = Value
        End Set
    End Property

#Region "*** Auto number generation *****"
    ''' <summary>
    ''' Asks objseq for the next value for this purpose, parses the returned XML and returns the
    ''' "Value" column of its first row; when the result has no rows the function ends without a
    ''' Return and yields Nothing.
    ''' </summary>
    Private Function FnGetAutoNum(ByVal strUnqID As String, ByVal strPurpose As String)
        Try
            Dim dsTemp As New DataSet
            Dim dsYr As New DataSet
            Dim NxtBrCode As String
            ' Clearing strBrId here also discards the branch ID the calling entry point read from
            ' evBrId, so the sequence request is made with an empty branch.
            strBrId = ""
            With objseq
                dsTemp = objTTDepr.FnXMLToDS(.GetNextValue(strUnqID, strPurpose, strBrId), "")

                If dsTemp.Tables(0).Rows.Count > 0 Then
                    NxtBrCode = dsTemp.Tables(0).Rows(0).Item("Value")
                    Return NxtBrCode
                End If
            End With
        Catch ex As Exception
            Throw
        Finally
        End Try
    End Function
#End Region
    ''' <summary>
    ''' Loads one record for display according to evOprtnTag and returns a three-element array whose
    ''' element 0 is a status code ("-1", "0" or "1" in the branches below) and whose element 1 is
    ''' the reply XML.
    ''' </summary>
    Public Function FnFetchFrmDB(ByVal XMLStr As String, Optional ByVal AllowOverride As Boolean = False) As String()
        Dim strMsg(2) As String
        Dim strRetArry(2) As String

        Try
            ' The entity values and the dsOM tables read below come from this parse, so it has to
            ' run before any of them.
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
            strUnqID = strUsrID & strMnuID & strLogDtTime

            strConn = objBConfg.GetCnStr
            objBL.ScrXmlCaption = XMLCaption
            objBL.ScrXmlSchema = XMLSchema
            ' The connection is registered under strUnqID, and the same key is passed to each DAL
            ' and queue call below and to the close in Finally, which runs on every exit including
            ' the early Returns.
            objTxn.FuncCreateConnection(strUnqID, strConn)

            strTName = "INT_tAcctMst"


            Dim strAcctId As String

            ' strAcctId is read before the operation switch, so in the "N" branch it keeps the
            ' incoming Slno rather than the newly generated one.
            strAcctId = dsOM.Tables("TBLCONTROL").Rows(0).Item("Slno")

            Select Case strOPRTN

                Case "N"

                    ' For a new entry the serial number is replaced with the next "FPSno" sequence
                    ' value; element 1 is filled after the switch, once the task name has been
                    ' changed.
                    dsOM.Tables("TBLCONTROL").Rows(0).Item("Slno") = FnGetAutoNum(strUnqID, "FPSno")
                    strRetArry(0) = "-1"
                Case "V"

                    Dim dsTemp As New DataSet
                    Dim dsFnYr As New DataSet
                    Dim dsYrExist, dsCMDexist, dsComheadexist As New DataSet
                    Dim strReturn As String
                    Dim strChkMsg As String
                    ' FnIDCheckFundPosition decides the path: "0" leads to the P019 reply, "-1"
                    ' loads the stored values into the control row, and any other value leaves
                    ' strMsg(0) as Nothing, which VB compares as an empty string, so the code
                    ' falls through to the "-1" reply with dsOM unchanged.
                    strReturn = objDAL.FnIDCheckFundPosition(strUnqID, strAcctId, strChkMsg)
                    Select Case strReturn
                        Case "0"
                            strMsg(0) = "0"

                        Case "-1"
                            ' strMsg is replaced by the DAL array here; element 1 holds XML whose
                            ' first table's first row supplies the six fields copied below.
                            strMsg = objDAL.FnFtchEduAid(strUnqID, strAcctId)
                            If strMsg(0) = "-1" Then

                                Dim dsYrAlloc As New DataSet
                                Dim dsYrAllocTemp As New DataSet
                                Dim dtYrallocCtrlTbl As DataTable
                                Dim dataRow As DataRow
                                Dim ds As New DataSet
                                dsYrAlloc = objTDll.FnXMLToDS(strMsg(1), "")
                                dtYrallocCtrlTbl = New DataTable("TBLCONTROL")
                                ' Copying field by field keeps the request's TBLCONTROL row and
                                ' its other columns intact; only the allocation fields, the year
                                ' and the remarks are taken from the stored record.
                                dataRow = dsOM.Tables("TBLCONTROL").Rows(0)
                                dataRow.Item("FndAltd") = dsYrAlloc.Tables(0).Rows(0).Item("FndAltd")
                                dataRow.Item("FnYr") = dsYrAlloc.Tables(0).Rows(0).Item("FnYr")
                                dataRow.Item("EduAid") = dsYrAlloc.Tables(0).Rows(0).Item("EduAid")
                                dataRow.Item("MdAid") = dsYrAlloc.Tables(0).Rows(0).Item("MdAid")
                                dataRow.Item("Others") = dsYrAlloc.Tables(0).Rows(0).Item("Others")
                                dataRow.Item("Remarks") = dsYrAlloc.Tables(0).Rows(0).Item("Remarks")
                                dataRow = Nothing
                            Else

                                StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "V017", "VALIDATION", objTDll.FNReadResource("V017", strLang, "MSG"), "")
                                strMsg(0) = "1"
                                strMsg(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)

                                Return strMsg
                            End If
                    End Select
                    ' Reached by the "0" case or a successful load; the "0" case is answered with
                    ' status "1" and the P019 message.
                    If strMsg(0) = "0" Then
                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P019", "VALIDATION", objTDll.FNReadResource("P019", strLang, "MSG"), "")
                        strMsg(0) = "1"
                        strMsg(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                        Return strMsg
                    Else
                        strMsg(0) = "-1"
                    End If
                    strMsg(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                    Return strMsg
                Case "U"

                    Dim AcctId As String
                    Dim strStat() As String
                    ' The key of the queued item comes from HDU_PK_ID in TBLCONTROLDEF, not from
                    ' the control row.
                    AcctId = dsOM.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID")

                    strStat = objUnAuth.FnGETUnAuth(strUnqID, AcctId)

                    If strStat(0) = "-1" Then
                        ' The queue returns XML whose first cell is itself an XML document, so it
                        ' is parsed twice: first into a wrapper data set, then the inner document
                        ' becomes dsOM.
                        dsOM = objTTDepr.FnXMLToDS(strStat(1), "")
                        dsOM = objTTDepr.FnXMLToDS(dsOM.Tables(0).Rows(0)(0), "")
                        strRetArry(0) = "-1"
                    Else
                        ' On failure dsOM keeps the request data; the message is added and status
                        ' "0" falls through to the shared reply after the switch.
                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "V017", "PROCESS", objTTDepr.FNReadResource("V017", strLang, "MSG"), "")
                        strRetArry(0) = "0"
                    End If
                Case "M", "H", "G"
                    Dim strReturn As String
                    Dim strModMsg As String
                    ' Modify and the "H" and "G" operations first ask FnWhterFrModifyFundPosition
                    ' whether to continue; only "-1" goes on to load the record, and every other
                    ' value, including Nothing, ends with V194 and status "0".
                    strReturn = objDAL.FnWhterFrModifyFundPosition(strUnqID, strAcctId, strModMsg)


                    Select Case strReturn
                        Case "-1"
                            Dim strAcctDetl() As String
                            strAcctDetl = objDAL.FnFtchEduAid(strUnqID, strAcctId)
                            If strAcctDetl(0) = "-1" Then
                                Dim dsAcctDesc As New DataSet
                                Dim dsAcctDescTemp As New DataSet
                                dsAcctDesc = objTDll.FnXMLToDS(strAcctDetl(1), "")
                                Dim dataRow As DataRow
                                dataRow = dsOM.Tables("TBLCONTROL").Rows(0)
                                dataRow.Item("FndAltd") = dsAcctDesc.Tables(0).Rows(0).Item("FndAltd")
                                dataRow.Item("FnYr") = dsAcctDesc.Tables(0).Rows(0).Item("FnYr")
                                dataRow.Item("EduAid") = dsAcctDesc.Tables(0).Rows(0).Item("EduAid")
                                dataRow.Item("MdAid") = dsAcctDesc.Tables(0).Rows(0).Item("MdAid")
                                dataRow.Item("Others") = dsAcctDesc.Tables(0).Rows(0).Item("Others")
                                dataRow.Item("Remarks") = dsAcctDesc.Tables(0).Rows(0).Item("Remarks")
                                dataRow = Nothing
                            End If

                            ' A "0" from FnFtchEduAid is answered with status "1" and V017; any
                            ' other value is turned into "-1" and returned with the possibly
                            ' updated dsOM.
                            If strAcctDetl(0) = "0" Then
                                StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "V017", "VALIDATION", objTDll.FNReadResource("V017", strLang, "MSG"), "")
                                strAcctDetl(0) = "1"
                                strAcctDetl(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                                Return strAcctDetl
                            Else
                                strAcctDetl(0) = "-1"
                            End If

                            strAcctDetl(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                            Return strAcctDetl

                        Case Else
                            StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "V194", "VALIDATION", objTTDepr.FNReadResource("V194", strLang, "MSG"), "")
                            strRetArry(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                            strRetArry(0) = "0"
                            Return strRetArry
                    End Select


            End Select

            ' Only the "N" and "U" branches reach this point; the task name is switched before the
            ' reply XML is built so the client receives it.
            objBSyGen.FnChngEntColValues(ColnEntVar, "evTaskName", "ChkLstBoxLoad")

            strRetArry(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
            Return strRetArry
        Catch ex As Exception
            Throw
        Finally
            objTxn.FuncCloseConnection(strUnqID)
        End Try
    End Function
    ''' <summary>
    ''' Saves, approves or rejects a record according to evOprtnTag, committing or rolling back
    ''' through objTxn under strUnqID; each branch puts a status in element 0 and the reply XML in
    ''' element 1, and Finally closes the connection.
    ''' </summary>
    Public Function FnSetToDB(ByVal XMLStr As String, ByVal AllowOverride As Boolean) As String()
        Dim strEffFrmDt As String
        Dim strEffToDt As String
        Dim strEntryDt As String
        Dim strSno As String

        Dim strRetArry(2) As String
        Dim slNo As String
        Dim dsTemp As DataSet
        Dim strResult As String
        Dim strLogTime As String
        Dim UsrID As String
        Dim strErrorMsg As String
        Dim lYear As String
        Dim lFndAltd As Integer
        Dim lEduAid As Integer
        Dim lMdAid As Integer
        Dim lOthrs As Integer
        Dim strYear As String
        Dim strslno1 As String
        Dim strTableName As String

        Try

            objXMLMsg.FuncGetXMLString(XMLStr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)

            strScrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evScrId")
            strUsrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evUsrId")
            strOPRTN = objBSyGen.FnRtnEntColValue(ColnEntVar, "evOprtnTag")
            strMnuID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evMnuId")
            ' strEntryDt is overwritten with evBusnsDt further down, so the business date is what
            ' the queue insertions store.
            strEntryDt = objBSyGen.FnRtnEntColValue(ColnEntVar, "evLogDt")
            strBrId = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBrId")
            strLogDtTime = objBSyGen.FnRtnEntColValue(ColnEntVar, "evDateTime")
            strLang = objBSyGen.FnRtnEntColValue(ColnEntVar, "evUsrBrwLang")
            strOprBrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBrID")
            strUnqID = strUsrID & strMnuID & strLogDtTime


            strConn = objBConfg.GetCnStr
            objTxn.FuncCreateConnection(strUnqID, strConn)
            strTName = "INT_tAcctMst"
            strSno = dsOM.Tables("TBLCONTROL").Rows(0).Item("Slno")
            strYear = dsOM.Tables("TBLCONTROL").Rows(0).Item("FnYr")
            ' The values are assigned to Integer variables and so are converted implicitly; a
            ' DBNull or non-numeric value raises an exception here, before any branch runs, and
            ' the Catch rethrows it.
            lFndAltd = dsOM.Tables("TBLCONTROL").Rows(0).Item("FndAltd")
            lEduAid = dsOM.Tables("TBLCONTROL").Rows(0).Item("EduAid")
            lMdAid = dsOM.Tables("TBLCONTROL").Rows(0).Item("MdAid")
            lOthrs = dsOM.Tables("TBLCONTROL").Rows(0).Item("Others")
            ' strslno1, slNo and strSno all come from the same TBLCONTROL column; "SlNo" and
            ' "Slno" resolve to one column because DataColumnCollection lookups fall back to a
            ' case-insensitive match.
            strslno1 = dsOM.Tables("TBLCONTROL").Rows(0).Item("SlNo")
            strTableName = dsOM.Tables(0).TableName
            ' This replaces any value set through the ParentMnuId property with evScrId, so the
            ' parent-queue steps below run whenever the screen ID is non-empty.
            _ParentMnuId = objBSyGen.FnRtnEntColValue(ColnEntVar, "evScrId")
            slNo = dsOM.Tables("TBLCONTROL").Rows(0).Item("SlNo")
            strEntryDt = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBusnsDt")
            UsrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evUsrId")

            objBL.ScrXmlCaption = XMLCaption
            objBL.ScrXmlSchema = XMLSchema

            Select Case strOPRTN
                Case "NC", "GC"

                    Dim strXMLDS As String
                    Dim strFundPositionValidation As String
                    Dim strUnAuthRet() As String
                    ' The full data set, TBLCONTROLDEF included, is serialized once and reused for
                    ' both the queue entry and the insert.
                    strXMLDS = objTDll.FnDSToXML(dsOM)

                    ' A "0" from FnIDCheckYear stops the save with the literal "Financial Year
                    ' Already Exists" text before any queue or insert call.
                    strFundPositionValidation = objDAL.FnIDCheckYear(strUnqID, strYear)

                    If strFundPositionValidation = "0" Then
                        strRetArry(0) = "0"
                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "Financial Year Already Exists", "Process", "Financial Year Already Exists", "")
                        strRetArry(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                        Return strRetArry
                    End If


                    ' With a parent menu whose queue fetch returns "0", the record is queued under
                    ' the parent first; an insert result other than "-1" rolls back and returns
                    ' E002.
                    If _ParentMnuId <> "" Then

                        strUnAuthRet = objUnAuth.FnFetchFrmUnAuth(strUnqID, _ParentMnuId, slNo, strOprBrID)

                        If strUnAuthRet(0) = "0" Then
                            strUnAuthRet = objUnAuth.FnInsertUnAuth(strUnqID, _ParentMnuId, slNo, strOprBrID, slNo, UsrID, strEntryDt, strXMLDS)
                            If strUnAuthRet(0) <> "-1" Then
                                strRetArry(0) = "0"
                                StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "E002", "Error", objTDll.FNReadResource("E002", strLang, "MSG"), "")
                                objTxn.FuncRollbackTransaction(strUnqID)
                                strRetArry(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                                Return strRetArry
                            End If
                        End If

                    End If
                    ' The allocated amount must equal the sum of the three parts: 100 against 40 +
                    ' 30 + 30 passes, while 100 against 40 + 30 + 20 = 90 rolls back with "Amount
                    ' Does not Tally". The sum uses Integer arithmetic and raises
                    ' OverflowException past Integer.MaxValue.
                    If lFndAltd <> lEduAid + lMdAid + lOthrs Then
                        strRetArry(0) = "0"
                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "Amount Does not Tally", "Process", "Amount Does not Tally", "")
                        strRetArry(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                        objTxn.FuncRollbackTransaction(strUnqID)
                        Return strRetArry
                    End If


                    ' A "-1" from FnInsertEduAid takes the E001 rollback branch; any other status
                    ' commits, reports P006 and returns "-1".
                    strLclRet = objDAL.FnInsertEduAid(strUnqID, strSno, strXMLDS)

                    If strLclRet(0) = "-1" Then

                        strRetArry(0) = "0"

                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "E001", "Error", objTDll.FNReadResource("E001", strLang, "MSG"), "")
                        objTxn.FuncRollbackTransaction(strUnqID)
                    Else
                        strRetArry(0) = "-1"
                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P006", "Process", objTDll.FNReadResource("P006", strLang, "MSG"), "")
                        objTxn.FuncCommitTransaction(strUnqID)
                    End If
                    strRetArry(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                    Return strRetArry

                Case "MC"

                    Dim strXMLDS As String
                    Dim strResults As String
                    strXMLDS = objTDll.FnDSToXML(dsOM)
                    ' The modify check passes the serial number as well as the year; a "0" stops
                    ' with the same literal message.
                    strResults = objDAL.HO_sIDCheckYrModi(strUnqID, strslno1, strYear)


                    If strResults = "0" Then
                        strRetArry(0) = "0"
                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "Financial Year Already Exists", "Process", "Financial Year Already Exists", "")
                        strRetArry(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                        Return strRetArry
                    End If


                    ' strResult becomes "0" when the parent insert fails, when the parent insert
                    ' succeeds but the insert under strMnuID fails, or when the single insert
                    ' under strMnuID fails. With a parent that already has an entry, or with no
                    ' parent, only the strMnuID insert is made.
                    If _ParentMnuId <> "" Then

                        strLclRet = objUnAuth.FnFetchFrmUnAuth(strUnqID, _ParentMnuId, slNo, strOprBrID)

                        If strLclRet(0) = "0" Then
                            strLclRet = objUnAuth.FnInsertUnAuth(strUnqID, _ParentMnuId, slNo, strOprBrID, slNo, strUsrID, strEntryDt, strXMLDS)

                            If strLclRet(0) = "-1" Then
                                strLclRet = objUnAuth.FnInsertUnAuth(strUnqID, strMnuID, slNo, strOprBrID, slNo, strUsrID, strEntryDt, strXMLDS)

                                If strLclRet(0) <> "-1" Then

                                    strResult = "0"
                                End If
                            Else
                                strResult = "0"
                            End If
                        Else
                            strLclRet = objUnAuth.FnInsertUnAuth(strUnqID, strMnuID, slNo, strOprBrID, slNo, strUsrID, strEntryDt, strXMLDS)
                            If strLclRet(0) <> "-1" Then

                                strResult = "0"
                            End If
                        End If
                    Else

                        strLclRet = objUnAuth.FnInsertUnAuth(strUnqID, strMnuID, slNo, strOprBrID, slNo, strUsrID, strEntryDt, strXMLDS)
                        If strLclRet(0) <> "-1" Then
                            strResult = "0"
                        End If
                    End If

                    ' strResult is only ever set to "0", so Nothing here means every queue insert
                    ' returned "-1".
                    If strResult = "0" Then
                        strRetArry(0) = "0"
                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "E002", "Error", objTDll.FNReadResource("E002", strLang, "MSG"), "")
                        objTxn.FuncRollbackTransaction(strUnqID)
                        strRetArry(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                        Return strRetArry
                    End If

                    If lFndAltd <> lEduAid + lMdAid + lOthrs Then
                        strRetArry(0) = "0"
                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "Amount Does not Tally", "Process", "Amount Does not Tally", "")
                        strRetArry(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                        objTxn.FuncRollbackTransaction(strUnqID)
                        Return strRetArry
                    End If

                    ' Same status rule as the new-entry branch: "-1" from FnUpEduAid rolls back
                    ' with E001, anything else commits with P001.
                    strLclRet = objDAL.FnUpEduAid(strUnqID, strSno, strXMLDS)

                    If strLclRet(0) = "-1" Then

                        strRetArry(0) = "0"
                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "E001", "Error", objTDll.FNReadResource("E001", strLang, "MSG"), "")
                        objTxn.FuncRollbackTransaction(strUnqID)
                    Else
                        strRetArry(0) = "-1"
                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P001", "Process", objTDll.FNReadResource("P001", strLang, "MSG"), "")
                        objTxn.FuncCommitTransaction(strUnqID)
                    End If
                    strRetArry(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                    Return strRetArry

                ' Same double parse of the queued XML as in FnFetchFrmDB; this branch sets only
                ' element 0, so the final Return sends Nothing in element 1.
                Case "U"

                    Dim strKyID As String
                    Dim straUnAuth() As String
                    strKyID = dsOM.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID")

                    straUnAuth = objUnAuth.FnGETUnAuth(strUnqID, strKyID)

                    If straUnAuth(0) = "-1" Then
                        dsOM = objTTDepr.FnXMLToDS(straUnAuth(1), "")
                        dsOM = objTTDepr.FnXMLToDS(dsOM.Tables(0).Rows(0)(0), "")
                        strRetArry(0) = "-1"
                    Else
                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "V017", "PROCESS", objTTDepr.FNReadResource("V017", strLang, "MSG"), "")
                        strRetArry(0) = "0"
                    End If

                Case "R"

                    Dim strXMLDS As String

                    strXMLDS = objTDll.FnDSToXML(dsOM)
                    ' "-1" from FnRejectFundposition rolls back with E001; other results commit
                    ' with P004.
                    strLclRet = objDAL.FnRejectFundposition(strUnqID, strSno, strXMLDS)

                    If strLclRet(0) = "-1" Then

                        strRetArry(0) = "0"
                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "E001", "Error", objTDll.FNReadResource("E001", strLang, "MSG"), "")

                        objTxn.FuncRollbackTransaction(strUnqID)

                    Else
                        strRetArry(0) = "-1"
                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P004", "Process", objTDll.FNReadResource("P004", strLang, "MSG"), "")

                        objTxn.FuncCommitTransaction(strUnqID)
                    End If
                    strRetArry(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                    Return strRetArry

                Case "A"
                    Dim strXMLDS As String
                    strXMLDS = objTDll.FnDSToXML(dsOM)
                    ' The approval goes through a new TTUnAuthorized instance rather than
                    ' objUnAuth, keyed by strMnuID and the serial number.
                    Dim dtr As New WELNONOFRW.FRW.TTUnAuthorized.TTUnAuthorized
                    Dim lclds As New DataSet
                    Dim lclstr As New WELNONOFRW.FRW.TTDeveloper.StrManip
                    Dim lclrets() As String
                    Dim MsgId As String
                    lclrets = dtr.FnApprove(strUnqID, strMnuID, slNo, strOprBrID, strUsrID, strEntryDt)
                    ' Only "1" proceeds to FnApproveFundPosition; "2" to "5" pick a message ID
                    ' (for example "3" gives P007), and any other value leaves MsgId as Nothing
                    ' when the message is appended.
                    If lclrets(0) = "1" Then
                        strLclRet = objDAL.FnApproveFundPosition(strUnqID, strSno, strXMLDS)
                        If strLclRet(0) = "-1" Then
                            strRetArry(0) = "0"
                            StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "E001", "Error", objTDll.FNReadResource("E001", strLang, "MSG"), "")
                            objTxn.FuncRollbackTransaction(strUnqID)
                        Else
                            strRetArry(0) = "-1"
                            StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P003", "Process", objTDll.FNReadResource("P003", strLang, "MSG"), "")
                            objTxn.FuncCommitTransaction(strUnqID)
                        End If

                    Else
                        If lclrets(0) = "2" Then
                            MsgId = "P014"
                        ElseIf lclrets(0) = "3" Then
                            MsgId = "P007"
                        ElseIf lclrets(0) = "4" Then
                            MsgId = "V040"
                        ElseIf lclrets(0) = "5" Then
                            MsgId = "P008"
                        End If
                        strRetArry(0) = "0"
                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, MsgId, "Process", lclstr.FNReadResource(MsgId, strLang, "MSG"), "")
                    End If
                    strRetArry(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                    Return strRetArry
                ' "NF" and "GF" do nothing and reach the final Return with both elements still
                ' Nothing.
                Case "NF", "GF"
            End Select
            Return strRetArry

        Catch ex As Exception
            Throw
        Finally
            objTxn.FuncCloseConnection(strUnqID)
        End Try
    End Function


    ''' <summary>
    ''' Deletes the record named by the control row's Slno through FnDeleteFundPosition, with the
    ''' same context parsing and connection handling as the fetch and save entry points.
    ''' </summary>
    Public Function FnDeleteFrmDB(ByVal XMLStr As String, Optional ByVal AllowOverride As Boolean = False) As String()

        Dim strEffFrmDt As String
        Dim strEffToDt As String
        Dim strEntryDt As String
        Dim strRetArry(2) As String
        Dim slNo As String
        Dim dsTemp As DataSet
        Dim strResult As String
        Dim strLogTime As String
        Dim UsrID As String
        Dim strErrorMsg As String
        Dim strTransferCode As String
        Try

            objXMLMsg.FuncGetXMLString(XMLStr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)
            strScrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evScrId")
            strUsrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evUsrId")
            strOPRTN = objBSyGen.FnRtnEntColValue(ColnEntVar, "evOprtnTag")
            strMnuID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evMnuId")
            strEntryDt = objBSyGen.FnRtnEntColValue(ColnEntVar, "evLogDt")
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
            Dim strAcctId As String
            strAcctId = dsOM.Tables("TBLCONTROL").Rows(0).Item("Slno")

            ' As in the save paths, a "-1" status takes the E001 rollback branch and any other
            ' status commits with P002.
            strLclRet = objDAL.FnDeleteFundPosition(strUnqID, strAcctId, strTransferCode)

            If strLclRet(0) = "-1" Then
                strRetArry(0) = "0"

                StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "E001", "Error", objTDll.FNReadResource("E001", strLang, "MSG"), "")

                objTxn.FuncRollbackTransaction(strUnqID)
            Else
                strRetArry(0) = "-1"

                StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P002", "Process", objTDll.FNReadResource("P002", strLang, "MSG"), "")

                objTxn.FuncCommitTransaction(strUnqID)
            End If
            strRetArry(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
            Return strRetArry
        Catch ex As Exception
            Throw
        Finally
            objTxn.FuncCloseConnection(strUnqID)
        End Try
    End Function
    ''' <summary>
    ''' Re-parses the request, recomputes the task name and date fields through FnSetTaskGrp and
    ''' answers with status "-1" whenever no exception is raised.
    ''' </summary>
    Public Function FnCallFrmUIEvent(ByVal XMLStr As String, ByVal Ctrl As String, ByVal EventName As String, Optional ByVal AllowOverride As Boolean = False) As String()
        Try
            Dim strRetArry(2) As String
            objXMLMsg.FuncGetXMLString(XMLStr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)
            ' FnSetTaskGrp needs an INT_tAcctMst table with at least one row in the request;
            ' otherwise the lookup throws and the Catch rethrows it.
            dsOM = FnSetTaskGrp(dsOM)
            strRetArry(0) = "-1"
            strRetArry(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
            Return strRetArry
        Catch ex As Exception
            Throw
        End Try
    End Function
    Public Function FnInitPage(ByVal XMLStr As String, Optional ByVal AllowOverride As Boolean = False) As String()
        Try
            Dim strRetArry(2) As String
            ' dsOM is reset before parsing so the page starts from a new working set.
            dsOM = New DataSet
            objXMLMsg.FuncGetXMLString(XMLStr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)
            ' The operating branch from evBrID is stamped into the control row's OprBrID before
            ' the reply is built.
            dsOM.Tables("TBLCONTROL").Rows(0).Item("OprBrID") = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBrID")
            strRetArry(0) = "-1"
            strRetArry(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
            Return strRetArry
        Catch ex As Exception
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Looks up list items through objDALBSy for the given purpose and returns the resulting data
    ''' set as XML, not as a status array like the other entry points.
    ''' </summary>
    Public Function FnRtnListItem(ByVal purpose As String, ByVal xmlstr As String) As String
        Try
            Dim arrVal As New Collection
            Dim arrCrit As New Collection
            dsOM = New DataSet
            objXMLMsg.FuncGetXMLString(xmlstr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)
            strScrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evScrId")
            strUsrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evUsrId")
            strOPRTN = objBSyGen.FnRtnEntColValue(ColnEntVar, "evOprtnTag")
            strMnuID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evMnuId")
            strLogDt = objBSyGen.FnRtnEntColValue(ColnEntVar, "evLogDt")
            strLogDtTime = objBSyGen.FnRtnEntColValue(ColnEntVar, "evDateTime")
            strUnqID = strUsrID & strMnuID & strLogDtTime

            Select Case purpose
                Case "ACS"
            End Select

            ' arrVal and arrCrit reach FnRtnListItem empty for every purpose, "ACS" included.
            dsOM = objDALBSy.FnRtnListItem(strUnqID, purpose, arrVal, arrCrit)
            Return objTTDepr.FnDSToXML(dsOM)
        Catch ex As Exception
            Throw
        End Try

    End Function


    'Go button, next button event(with updates) will be handled here.
    Private Function FnConfirm(ByVal XMLStr As String, ByVal AllowOverride As Boolean) As String()
        ' FnConfirm does not parse the request for context: it relies on strUnqID and strOPRTN
        ' left in the class fields by an earlier entry point. A "0" from FnKeyFiledValdtion
        ' returns the validation result, and operation codes other than NC, MC, GC, A and R also
        ' return it unchanged.
        Try
            Dim strRetArry(2) As String
            strRetArry = objBL.FnKeyFiledValdtion(XMLStr, strUnqID)
            If strRetArry(0) <> "0" Then
                If strOPRTN = "NC" Or _
                strOPRTN = "MC" Or strOPRTN = "GC" Then
                    strRetArry = FnSetAcctStat(XMLStr, AllowOverride)
                ElseIf strOPRTN = "A" Then
                    strRetArry = FnApprove(XMLStr, AllowOverride)
                ElseIf strOPRTN = "R" Then
                    strRetArry = FnReject(XMLStr, AllowOverride)
                End If
            End If
            Return strRetArry
        Catch ex As Exception
            Throw
        End Try

    End Function

    'Go button event will be handle here.
    Private Function FnView(ByVal XMLStr As String) As String()
        ' strOPRTN and strUnqID come from the previous call as well. "V" and "M" must pass key
        ' validation with "-1" before details are fetched; "U", "H" and "G" go straight to
        ' FnFetchHDU, and any other code returns an array of Nothing.
        Try
            Dim strRetArry(2) As String
            objXMLMsg.FuncGetXMLString(XMLStr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)
            Select Case strOPRTN
                Case "V", "M"
                    strRetArry = objBL.FnKeyFiledValdtion(XMLStr, strUnqID)
                    If strRetArry(0) = "-1" Then
                        strRetArry = FnFetchDetls(XMLStr)
                    End If
                Case "U", "H", "G"
                    strRetArry = FnFetchHDU(XMLStr)
            End Select
            Return strRetArry
        Catch ex As Exception
            Throw
        End Try

    End Function

    ''' <summary>
    ''' Loads the account through FnAcctStatus_Sel; strTName is set only by the public fetch, save
    ''' and delete entry points, so one of them must have run on this object first.
    ''' </summary>
    Private Function FnFetchDetls(ByVal XMLstr As String) As String()
        Try
            Dim strMsg(2) As String
            Dim strRetArry(2) As String
            Dim dm As WELNONO.INTACCTS.DAL.DAL_FundPosition = objDAL
            Dim dsTemp As New DataSet
            Dim dtFrom As New DataTable(strTName)
            Dim dtCtrl As New DataTable("TBLCONTROL")
            Dim dtHdu As New DataTable("TBLCONTROLDEF")
            Dim DtCount As DataRow
            objXMLMsg.FuncGetXMLString(XMLstr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)
            strTxnFlg = "Y"
            ' TBLCONTROLDEF is copied before the call so it can be re-attached to the rebuilt data
            ' set, which keeps only the fetched account table and this control table.
            dtFrom = dsOM.Tables(strTName).Copy
            dtHdu = dsOM.Tables("TBLCONTROLDEF").Copy
            ' The branch, product and account arguments come from the first row of the strTName
            ' table in the request, so that table must have a row with BrID, PrdID and AcctID.
            strMsg = dm.FnAcctStatus_Sel(strUnqID, strOPRTN, strMnuID, dsOM.Tables(strTName).Rows(0).Item("BrID"), dsOM.Tables(strTName).Rows(0).Item("PrdID"), dsOM.Tables(strTName).Rows(0).Item("AcctID"), "")

            If strMsg(0) = "-1" Then
                dsTemp = objTTDepr.FnXMLToDS(strMsg(1), "")
                dtFrom = New DataTable
                dtFrom = dsTemp.Tables(0).Copy
                dtFrom.TableName = strTName
                dsOM = New DataSet
                dsOM.Tables.Add(dtFrom)
                dsOM.Tables.Add(dtHdu)
                dsOM.DataSetName = "DETAIL"
                dsOM = FnSetTaskGrp(dsOM)
                ' On "-1" the rebuilt set is named DETAIL, the task name is recomputed, the
                ' record-status entity values are set with flags "Y" and "N", and the reply is
                ' serialized.
                objDALBSy.FnReturnRecStatusEnt(strUnqID, strLang, strMnuID, strScrMVal, ColnEntVar, strOPRTN, strOprBrID, "Y", "N")
                strMsg(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
            ElseIf strOPRTN = "M" And strMsg(0) = "0" Then
                strMsg = objUnAuth.FnFetchFrmUnAuth(strUnqID, strMnuID, strScrMVal, strOprBrID)
                If strMsg(0) = "-1" Then
                    strMsg = FnChkRtnDS(objTTDepr.FnXMLToDS(strMsg(1), ""), XMLstr)
                End If
            End If
            If strMsg(0) = "-1" Then
                strRetArry(0) = "-1"
                strRetArry(1) = strMsg(1)
            ElseIf strMsg(0) = "6" Then
                strRetArry(0) = "0"
                StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P009", "Validations", objTTDepr.FNReadResource("P009", strLang, "MSG"), "")
                strRetArry(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)

            Else
                strRetArry(0) = "0"
                If strOPRTN = "V" Then
                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P019", "Process", objTTDepr.FNReadResource("P019", strLang, "MSG"), "")
                Else
                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "V017", "Validations", objTTDepr.FNReadResource("V017", strLang, "MSG"), "")
                End If
                strRetArry(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)

            End If
            Return strRetArry
        Catch ex As Exception
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Fetches a record by its HDU_PK_ID key from the draft store ("G"), the pending queue ("U") or
    ''' the account-status lookup ("H").
    ''' </summary>
    Private Function FnFetchHDU(ByVal XMLstr As String) As String()
        Try
            Dim strMsg(2) As String
            Dim strRetArry(2) As String
            Dim dsTemp As New DataSet
            Dim dtFrom As New DataTable(strTName)
            Dim dtHDU As New DataTable("TBLCONTROLDEF")
            Dim DtCount As DataRow
            objXMLMsg.FuncGetXMLString(XMLstr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)
            strKeyID = dsOM.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID")
            strTxnFlg = "Y"


            ' With an empty key the status becomes "0" and element 1 is first set to the request,
            ' but the failure block below replaces element 1 with the serialized dsOM.
            If strKeyID <> "" Then
                If strOPRTN = "G" Then
                    strMsg = objDrafts.FnGetDraft(strUnqID, strKeyID)
                    If strMsg(0) = "-1" Then
                        ' FnChkRtnDS receives the operation as an argument but branches on the
                        ' class field strOPRTN, which holds the same value here.
                        strMsg = FnChkRtnDS(objTTDepr.FnXMLToDS(strMsg(1), ""), XMLstr, strOPRTN)
                    End If
                ElseIf strOPRTN = "U" Then
                    strMsg = objUnAuth.FnGETUnAuth(strUnqID, strKeyID)
                    If strMsg(0) = "-1" Then
                        strMsg = FnChkRtnDS(objTTDepr.FnXMLToDS(strMsg(1), ""), XMLstr, strOPRTN)
                    End If
                ElseIf strOPRTN = "H" Then
                    ' The "H" path mirrors FnFetchDetls but looks up by key alone, passing empty
                    ' branch, product and account arguments, and does not recompute the task name.
                    dtFrom = dsOM.Tables(strTName).Copy
                    dtHDU = dsOM.Tables("TBLCONTROLDEF").Copy
                    strMsg = objDAL.FnAcctStatus_Sel(strUnqID, strOPRTN, strMnuID, "", "", "", strKeyID)
                    If strMsg(0) = "-1" Then
                        dsTemp = objTTDepr.FnXMLToDS(strMsg(1), "")
                        dtFrom = New DataTable
                        dtFrom = dsTemp.Tables(0).Copy
                        dtFrom.TableName = strTName
                        dsOM = New DataSet
                        dsOM.Tables.Add(dtFrom)
                        dsOM.Tables.Add(dtHDU)
                        dsOM.DataSetName = "DETAIL"
                        objDALBSy.FnReturnRecStatusEnt(strUnqID, strLang, strMnuID, strScrMVal, ColnEntVar, strOPRTN, strOprBrID, "Y", "N")
                        strMsg(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                    End If
                End If
            Else
                strMsg(0) = "0"
                strMsg(1) = XMLstr
            End If
            ' Every failing G, H or U lookup appends the same E002 message; other operation codes
            ' get no message but still have element 1 rebuilt.
            If strMsg(0) <> "-1" Then
                If strOPRTN = "G" Then
                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "E002", "Error", objTTDepr.FNReadResource("E002", strLang, "MSG"), "")
                ElseIf strOPRTN = "H" Then
                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "E002", "Error", objTTDepr.FNReadResource("E002", strLang, "MSG"), "")
                ElseIf strOPRTN = "U" Then
                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "E002", "Error", objTTDepr.FNReadResource("E002", strLang, "MSG"), "")
                End If
                strMsg(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
            End If
            Return strMsg
        Catch ex As Exception
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Writes the account-status change for NC, GC and MC inside one read-committed transaction: it
    ''' stamps audit and approval columns onto a trimmed copy of the record, sends it through
    ''' FnChngAcctStatus_UPD, queues the full record when FnChkApprv calls for it, and commits only
    ''' if the final status is "-1".
    ''' </summary>
    Private Function FnSetAcctStat(ByVal Xmlstr As String, ByVal AllowOverride As Boolean) As String()
        Try
            Dim DS As New DataSet
            Dim dsOneRec As New DataSet
            Dim strResult As String
            Dim strRetArry(2) As String
            Dim strXMLStr As String
            Dim strDT As String
            Dim strTME As String
            Dim lclRstArray(2) As String
            Dim strMsIdLcl As String
            Dim strLeavType As String
            Dim strRetVal(2) As String
            objXMLMsg.FuncGetXMLString(Xmlstr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)
            strKeyID = dsOM.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID")
            Dim strDSCount As Integer
            ' dsOneRec has no TBLCONTROLDEF, so FnAssignToDS adds its columns to whichever table
            ' is first after the removal, while dsOM keeps the control table for the reply.
            dsOneRec = dsOM.Copy

            dsOneRec.Tables.Remove("TBLCONTROLDEF")
            If strOPRTN = "NC" Or strOPRTN = "GC" Then

                ' FnChkApprv is called twice. "0" here stamps automatic approval, and if the
                ' second call also gives "0" the Else forces "-1" and commits without a queue
                ' entry; "-1" stamps pending values and later queues the record; any other value
                ' stamps pending values and, on the second call, commits without queueing.
                strRetVal = objUnAuth.FnChkApprv(strUnqID, strMnuID)
                If strRetVal(0) = "0" Then
                    FnAssignToDS(dsOneRec, "LSTAPPRVDBY", "Auto")
                    FnAssignToDS(dsOneRec, "LSTAPPRVDDT", strLogDt)
                    FnAssignToDS(dsOneRec, "APPROVE", "Y")
                    FnAssignToDS(dsOneRec, "REJECT", "N")
                    FnAssignToDS(dsOneRec, "SENDTOEDIT", "N")
                Else
                    ' Empty strings leave the new columns as DBNull, because FnAssignToDS skips
                    ' the assignment for an empty value.
                    FnAssignToDS(dsOneRec, "LSTAPPRVDBY", "")
                    FnAssignToDS(dsOneRec, "LSTAPPRVDDT", "")
                    FnAssignToDS(dsOneRec, "APPROVE", "N")
                    FnAssignToDS(dsOneRec, "REJECT", "")
                    FnAssignToDS(dsOneRec, "SENDTOEDIT", "Y")
                End If
                FnAssignToDS(dsOneRec, "CRTDBY", strUsrID)
                FnAssignToDS(dsOneRec, "CRTDDT", strLogDt)
                ' The transaction starts only after the columns are stamped, so an exception in
                ' FnAssignToDS occurs before anything is written.
                objTxn.FuncBeginTransaction(strUnqID, TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.ReadCommited)
                strTxnFlg = "Y"
                ' The update result replaces StrErrMsg entirely with lclRstArray(1), so messages
                ' gathered earlier in this request are not carried forward.
                lclRstArray = objDAL.FnChngAcctStatus_UPD(objXMLMsg.FuncSetXMLString(ColnEntVar, dsOneRec, StrErrMsg), AllowOverride)
                StrErrMsg = lclRstArray(1)

                ' After a successful draft save the draft is deleted; a delete result other than
                ' "-1" stays in lclRstArray and leads to the rollback below, and "0" also appends
                ' P027.
                If strOPRTN = "GC" And lclRstArray(0) = "-1" Then
                    lclRstArray = objDrafts.FnDeleteDraft(strUnqID, strKeyID)
                    If lclRstArray(0) = "0" Then
                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P027", "Error", objTTDepr.FNReadResource("P027", strLang, "MSG"), "")
                    Else
                        lclRstArray(1) = StrErrMsg
                    End If
                End If
            ElseIf strOPRTN = "MC" Then
                FnAssignToDS(dsOneRec, "LSTMODDT", strLogDt)
                FnAssignToDS(dsOneRec, "LSTMODBY", strUsrID)
                objTxn.FuncBeginTransaction(strUnqID, TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.ReadCommited)
                strTxnFlg = "Y"
                lclRstArray = objDAL.FnChngAcctStatus_UPD(objXMLMsg.FuncSetXMLString(ColnEntVar, dsOneRec, StrErrMsg), AllowOverride)
                StrErrMsg = lclRstArray(1)

            End If
            ' On success the update message is kept in StrErrMsg before the queue step may append
            ' E002 to it.
            If lclRstArray(0) = "-1" Then
                StrErrMsg = lclRstArray(1)
            End If
            If lclRstArray(0) = "-1" Then
                lclRstArray = objUnAuth.FnChkApprv(strUnqID, strMnuID)


                If lclRstArray(0) = "-1" Then
                    ' The queued payload is the whole dsOM, TBLCONTROLDEF included, not the
                    ' trimmed dsOneRec.
                    lclRstArray = FnSetUnAuthorize(objTTDepr.FnDSToXML(dsOM), strUnqID, strOPRTN, strOprBrID, strLogDt, strUsrID)
                    If lclRstArray(0) = "0" Then
                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "E002", "Error", objTTDepr.FNReadResource("E002", strLang, "MSG"), "")
                    End If
                Else
                    lclRstArray(0) = "-1"
                End If
            End If
            ' lclRstArray(0) is still Nothing when strOPRTN is none of NC, GC or MC, which takes
            ' the rollback branch.
            If lclRstArray(0) = "-1" Then
                objTxn.FuncCommitTransaction(strUnqID)
                strRetArry(0) = "-1"
                strRetArry(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
            Else
                objTxn.FuncRollbackTransaction(strUnqID)
                strRetArry(0) = "0"
                strRetArry(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
            End If
            Return strRetArry
        Catch ex As Exception
            ' strTxnFlg can already be "Y" from an earlier call on this object, so this rollback
            ' can also run when the exception came before this method began its transaction.
            If strTxnFlg = "Y" Then objTxn.FuncRollbackTransaction(strUnqID)
            Throw
        End Try

    End Function
    ''' <summary>
    ''' Unpacks a stored record: the first cell of DS's first table holds an XML document, which
    ''' becomes the new dsOM with HDU_PK_ID reset to the key from the request. When DS has no tables
    ''' or no rows, both result elements stay Nothing.
    ''' </summary>
    Private Function FnChkRtnDS(ByVal DS As DataSet, ByVal XMLstr As String, Optional ByVal Oprtn As String = "") As String()
        Try
            Dim dsLocal As New DataSet
            Dim strMsgStat(2) As String
            Dim strHdPkey As String
            Dim strPKID As String

            objXMLMsg.FuncGetXMLString(XMLstr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)
            strHdPkey = dsOM.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID")
            If DS.Tables.Count > 0 Then
                If DS.Tables(0).Rows.Count > 0 Then
                    strPKID = DS.Tables(0).Rows(0).Item(0)
                    DS = New DataSet
                    DS = objTTDepr.FnXMLToDS(strPKID, "")
                    If DS.Tables.Count > 0 Then
                        If DS.Tables(0).Rows.Count > 0 Then
                            dsOM = New DataSet
                            dsOM = DS.Copy()
                            ' The stored document must contain a TBLCONTROLDEF table with a row;
                            ' otherwise this assignment throws and the Catch rethrows it.
                            dsOM.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID") = strHdPkey
                            strMsgStat(0) = "-1"
                            ' "M", "U" and "H" refresh the record-status entity values with flags
                            ' "N" and "N"; only "M" and "U" also recompute the task name, which
                            ' needs an INT_tAcctMst table.
                            If strOPRTN = "M" Or strOPRTN = "U" Or strOPRTN = "H" Then
                                objDALBSy.FnReturnRecStatusEnt(strUnqID, strLang, strMnuID, strScrMVal, ColnEntVar, strOPRTN, strOprBrID, "N", "N")
                            End If
                            If strOPRTN = "M" Or strOPRTN = "U" Then
                                dsOM = FnSetTaskGrp(dsOM)
                            End If
                            strMsgStat(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                        Else
                            strMsgStat(0) = "0"
                            strMsgStat(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                        End If
                    Else
                        strMsgStat(0) = "0"
                        strMsgStat(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                    End If
                End If
            End If
            Return strMsgStat
        Catch ex As Exception
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Adds a String column to the first table and sets it on every row when the value is
    ''' non-empty; with an empty value the column exists but all cells stay DBNull. Adding a column
    ''' whose name already exists throws DuplicateNameException, so each name can be assigned once
    ''' per data set.
    ''' </summary>
    Private Function FnAssignToDS(ByRef DSet As DataSet, ByVal ItmName As String, ByVal ItmVal As String)
        Try
            DSet.Tables(0).Columns.Add(ItmName, System.Type.GetType("System.String"))
            Dim intLoopCtr As Integer
            For intLoopCtr = 0 To DSet.Tables(0).Rows.Count - 1
                If ItmVal <> "" Then
                    DSet.Tables(0).Rows(intLoopCtr).Item(ItmName) = ItmVal.ToString
                End If
            Next
        Catch ex As Exception
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Places the record in the pending-authorization queue. For "MC", a fetch under strMnuID that
    ''' returns anything but "0" updates through FnUpdateUnAuth; a "0" takes the insert sequence
    ''' that every other operation takes directly.
    ''' </summary>
    Private Function FnSetUnAuthorize(ByVal Xmlstr As String, ByVal UnqID As String, ByVal Oprtn As String, ByVal OprBrID As String, Optional ByVal ModDt As String = "", Optional ByVal ModBy As String = "") As String()
        Try
            Dim strRslt(2) As String
            Dim strRetStat(2) As String
            Dim obj As WELNONOFRW.FRW.TTUnAuthorized.TTUnAuthorized = objUnAuth
            ' FuncInitComp runs on objUnAuth itself, since obj is only another reference to that
            ' field.
            obj.FuncInitComp()
            If Oprtn = "MC" Then


                strRetStat = obj.FnFetchFrmUnAuth(UnqID, strMnuID, strScrMVal, OprBrID)

                If strRetStat(0) = "0" Then
                    ' Insert sequence: with a parent menu whose fetch returns "0", the parent
                    ' entry is inserted with _ParentXML and, only if that returns "-1", the record
                    ' under strMnuID with Xmlstr; otherwise only the strMnuID insert is made.
                    ' Every insert result other than "-1" is normalized to "0".
                    If _ParentMnuId <> "" Then
                        strRetStat = objUnAuth.FnFetchFrmUnAuth(UnqID, _ParentMnuId, strScrMVal, OprBrID)
                        If strRetStat(0) = "0" Then
                            strRetStat = objUnAuth.FnInsertUnAuth(UnqID, _ParentMnuId, strScrMVal, OprBrID, strDispFld, strUsrID, strLogDt, _ParentXML)
                            If strRetStat(0) = "-1" Then
                                strRetStat = objUnAuth.FnInsertUnAuth(UnqID, strMnuID, strScrMVal, OprBrID, strDispFld, strUsrID, strLogDt, Xmlstr)
                                If strRetStat(0) <> "-1" Then
                                    strRetStat(0) = "0"
                                End If
                            Else
                                strRetStat(0) = "0"
                            End If
                        Else
                            strRetStat = objUnAuth.FnInsertUnAuth(UnqID, strMnuID, strScrMVal, OprBrID, strDispFld, strUsrID, strLogDt, Xmlstr)
                            If strRetStat(0) <> "-1" Then
                                strRetStat(0) = "0"
                            End If
                        End If
                    Else
                        strRetStat = objUnAuth.FnInsertUnAuth(UnqID, strMnuID, strScrMVal, OprBrID, strDispFld, strUsrID, strLogDt, Xmlstr)
                        If strRetStat(0) <> "-1" Then
                            strRetStat(0) = "0"
                        End If
                    End If

                Else
                    strRetStat = objUnAuth.FnUpdateUnAuth(UnqID, strMnuID, strScrMVal, OprBrID, strDispFld, Xmlstr, ModBy, ModDt)
                End If
            Else
                ' Operations other than "MC" use the same parent-then-own insert sequence, without
                ' the update alternative.
                If _ParentMnuId <> "" Then
                    strRetStat = objUnAuth.FnFetchFrmUnAuth(UnqID, _ParentMnuId, strScrMVal, OprBrID)
                    If strRetStat(0) = "0" Then
                        strRetStat = objUnAuth.FnInsertUnAuth(UnqID, _ParentMnuId, strScrMVal, OprBrID, strDispFld, strUsrID, strLogDt, _ParentXML)
                        If strRetStat(0) = "-1" Then
                            strRetStat = objUnAuth.FnInsertUnAuth(UnqID, strMnuID, strScrMVal, OprBrID, strDispFld, strUsrID, strLogDt, Xmlstr)
                            If strRetStat(0) <> "-1" Then
                                strRetStat(0) = "0"
                            End If
                        Else
                            strRetStat(0) = "0"
                        End If
                    Else
                        strRetStat = objUnAuth.FnInsertUnAuth(UnqID, strMnuID, strScrMVal, OprBrID, strDispFld, strUsrID, strLogDt, Xmlstr)
                        If strRetStat(0) <> "-1" Then
                            strRetStat(0) = "0"
                        End If
                    End If
                Else
                    strRetStat = objUnAuth.FnInsertUnAuth(UnqID, strMnuID, strScrMVal, OprBrID, strDispFld, strUsrID, strLogDt, Xmlstr)
                    If strRetStat(0) <> "-1" Then
                        strRetStat(0) = "0"
                    End If
                End If
            End If
            ' Setting obj to Nothing clears only the local reference; objUnAuth still refers to
            ' the same instance.
            obj = Nothing
            Return strRetStat
        Catch ex As Exception
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Approves the pending entry for strMnuID and strScrMVal: inside one transaction it calls
    ''' objUnAuth.FnApprove, applies the stored record through FnChngAcctStatus_UPD and deletes the
    ''' queue entry, committing only when the final status is "-1".
    ''' </summary>
    Private Function FnApprove(ByVal Xmlstr As String, ByVal AllowOverride As Boolean) As String()

        Try
            Dim strMsgID As String
            Dim dsOneRec As New DataSet
            Dim DS, dsTempClone, ds1 As New DataSet
            Dim i As Integer
            Dim strFinalArray(2) As String
            Dim strMessData(2) As String
            Dim strRetVal(2) As String


            objXMLMsg.FuncGetXMLString(Xmlstr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)
            ' The transaction begins right after parsing, so the queue approval, the account
            ' update and the queue deletion all fall inside it.
            objTxn.FuncBeginTransaction(strUnqID, TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.ReadCommited)
            strTxnFlg = "Y"
            With objUnAuth
                strRetVal = .FnApprove(strUnqID, strMnuID, strScrMVal, strOprBrID, strUsrID, strLogDt)
            End With
            ' Status "1" carries the queued row in strRetVal(1); its column 0 holds the record XML
            ' and columns 1 onward are extra values copied onto the record.
            If strRetVal(0) = "1" Then

                'From the unAuthorize the string XML is Fetched and converted to Data Set
                DS = objTTDepr.FnXMLToDS(strRetVal(1), "")

                'From the fetched Dataset one record is taken in dsOneRec string

                ds1 = objTTDepr.FnXMLToDS(DS.Tables(0).Rows(0).Item(0), "")
                dsOM = ds1.Copy
                dsOneRec = ds1.Copy
                dsOneRec.Tables.Remove("TBLCONTROLDEF")

                ' Starting at 1 skips the XML column; a queue row with columns (xml, A, B) adds
                ' columns A and B to dsOneRec with that row's values. A name already present in
                ' the record's first table makes FnAssignToDS throw, and the Catch rolls back.
                For i = 1 To DS.Tables(0).Columns.Count - 1
                    FnAssignToDS(dsOneRec, DS.Tables(0).Columns(i).ToString, DS.Tables(0).Rows(0).Item(i))
                Next
                strRetVal = objDAL.FnChngAcctStatus_UPD(objXMLMsg.FuncSetXMLString(ColnEntVar, dsOneRec, StrErrMsg), AllowOverride)
                StrErrMsg = strRetVal(1)
                ' Success needs both the update and the queue deletion to return "-1"; a failed
                ' delete leaves its own status in strRetVal, so the check below rolls back with
                ' E002.
                If strRetVal(0) = "-1" Then
                    strRetVal = objUnAuth.FnDeleteUnAuth(strUnqID, strMnuID, strScrMVal, strOprBrID)
                    If strRetVal(0) = "-1" Then
                        strMsgID = "P003"

                    Else
                        strMsgID = "E002"
                    End If
                Else
                    strMsgID = "E002"
                End If
            Else
                ' "2" is reported with P014 but forced to "-1", so it commits; "3", "4" and "5"
                ' roll back with P007, V040 and P008, and any other code appends a message with a
                ' Nothing ID and rolls back.
                If strRetVal(0) = "2" Then
                    strMsgID = "P014"
                    strRetVal(0) = "-1"
                ElseIf strRetVal(0) = "3" Then
                    strMsgID = "P007"
                ElseIf strRetVal(0) = "4" Then
                    strMsgID = "V040"
                ElseIf strRetVal(0) = "5" Then
                    strMsgID = "P008"
                End If
            End If
            ' The message is appended for every outcome, so the reply carries P003 on success and
            ' the mapped ID otherwise.
            StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, strMsgID, "PROCESS", objTTDepr.FNReadResource(strMsgID, strLang, "MSG"), "")
            If strRetVal(0) = "-1" Then
                strMessData(0) = "-1"
                objTxn.FuncCommitTransaction(strUnqID)
            Else
                strMessData(0) = "0"
                objTxn.FuncRollbackTransaction(strUnqID)
            End If
            ' The reply is built from dsOM, which the "1" path replaced with the stored record and
            ' the other paths leave as the request.
            strMessData(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
            Return strMessData
        Catch ex As Exception
            If strTxnFlg = "Y" Then objTxn.FuncRollbackTransaction(strUnqID)
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Rejects the pending entry: objUnAuth.FnReject runs first, any result except "0" leads to
    ''' FnChngAcctStatus_UPD with the record minus TBLCONTROLDEF, and only a final "-1" commits with
    ''' P004; everything else rolls back with E002.
    ''' </summary>
    Private Function FnReject(ByVal Xmlstr As String, ByVal AllowOverride As Boolean) As String()
        Try
            Dim dsOneRec As New DataSet
            Dim strFinalArray(2) As String

            objXMLMsg.FuncGetXMLString(Xmlstr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)
            ' dsOneRec is copied before the queue call, so it reflects the request, not anything
            ' the reject returns.
            dsOneRec = dsOM.Copy

            dsOneRec.Tables.Remove("TBLCONTROLDEF")
            objTxn.FuncBeginTransaction(strUnqID, TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.ReadCommited)
            strTxnFlg = "Y"
            strFinalArray = objUnAuth.FnReject(strUnqID, strMnuID, strScrMVal, strOprBrID)


            ' A "-1" from the reject also leads to the update, whose status then decides the
            ' outcome.
            If strFinalArray(0) <> "0" Then
                strFinalArray = objDAL.FnChngAcctStatus_UPD(objXMLMsg.FuncSetXMLString(ColnEntVar, dsOneRec, StrErrMsg), AllowOverride)
                StrErrMsg = strFinalArray(1)
            End If
            If strFinalArray(0) = "-1" Then

                StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P004", "PROCESS", objTTDepr.FNReadResource("P004", strLang, "MSG"), "")
                objTxn.FuncCommitTransaction(strUnqID)
            Else

                StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "E002", "Error", objTTDepr.FNReadResource("E002", strLang, "MSG"), "")
                objTxn.FuncRollbackTransaction(strUnqID)
            End If

            strFinalArray(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
            Return strFinalArray
        Catch ex As Exception
            If strTxnFlg = "Y" Then objTxn.FuncRollbackTransaction(strUnqID)
            Throw
        End Try
    End Function

    'Set the Next Task based in Condition
    Private Function FnSetTaskGrp(ByVal dsOM As DataSet) As DataSet
        ' The parameter shadows the dsOM field, so changes apply to the set passed in, which is
        ' also returned. "Open" and "Closed" stamp the business date into the open or close date;
        ' an empty status with Freezed "Y" stamps FreezedDt; anything else only sets the default
        ' task.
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
        Catch ex As Exception
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Fills the branch and product description columns from FnGetDescFld: table 0 supplies BrName
    ''' and table 1 supplies PrdDesc, each from its first row; a status other than "-1" leaves them
    ''' unchanged.
    ''' </summary>
    Private Function FnAssignDescrFlds()
        Try
            Dim ds As New DataSet
            Dim strRetStat() As String
            strRetStat = objDAL.FnGetDescFld(strUnqID, dsOM.Tables(strTName).Rows(0).Item("BrID"), dsOM.Tables(strTName).Rows(0).Item("PrdID"), "")
            If strRetStat(0) = "-1" Then
                ds = objTTDepr.FnXMLToDS(strRetStat(1), "")
                dsOM.Tables(strTName).Rows(0).Item("DBrID") = ds.Tables(0).Rows(0).Item("BrName")
                dsOM.Tables(strTName).Rows(0).Item("DPrdID") = ds.Tables(1).Rows(0).Item("PrdDesc")
            End If
        Catch ex As Exception
            Throw
        End Try
    End Function

End Class
End Namespace
