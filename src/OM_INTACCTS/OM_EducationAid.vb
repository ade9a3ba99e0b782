Imports System.Xml
Imports TTDataAccess.FRW
Imports WELNONOFRW.FRW
Imports WELNONOFRW.FRW.TTDeveloper
Imports WELNONOFRW.FRW.TTDraft
Imports WELNONO.DAL_WELNONO
Imports WELNONO.INTACCTS.BL
Imports WELNONO.INTACCTS.DAL

Namespace OM_INTACCTS
    ''' <summary>
    ''' Serves the education-aid screen. Each public entry point parses the incoming screen XML into
    ''' the shared fields (ColnEntVar, dsOM, StrErrMsg) and builds strUnqID from them. Entry points
    ''' that touch the database open a connection keyed by strUnqID and close it in Finally. The
    ''' result comes back as a three-slot string array: slot 0 holds the status code and slot 1 the
    ''' re-serialised screen XML. The private helpers do not parse the request themselves for
    ''' strOPRTN and strUnqID, so they depend on the values left by the last public call.
    ''' </summary>
    Public Class OM_EducationAid
#Region "Parent Declaration Part"

        ''' <summary>
        ''' Sequence generator used only by FnGetAutoNum to draw the next serial number for a new
        ''' record.
        ''' </summary>
        Private objseq As New TTSeqCreator.DAComCon_SeqCreator
        Private objAdds As New DAL_Address
        Private objBSyGen As New WELNONOGEN.clsWELNONOGEN
        Private objDALBSy As New clsWELNONO
        ''' <summary>
        ''' Receives the screen caption and schema before each fetch, save or delete. Its
        ''' FnKeyFiledValdtion decides whether FnConfirm and FnView go on.
        ''' </summary>
        Private objBL As New INTACCTS.BL.BL_ChngAcctStatus
        ''' <summary>
        ''' Data access for the education-aid record (fetch, insert, update, approve, reject,
        ''' delete, view/modify checks) and for the account-status select/update used by the HDU
        ''' helpers.
        ''' </summary>
        Private objDAL As New INTACCTS.DAL.DAL_EducationAid
        ''' <summary>
        ''' Connection and transaction manager. Every call passes strUnqID as the key, so the
        ''' create, commit, rollback and close calls of one request must all use the same strUnqID
        ''' value.
        ''' </summary>
        Private objTxn As New TTDataAccess.FRW.TTDataAccess.DAComCon
        ''' <summary>
        ''' Converts between screen XML and the ColnEntVar/dsOM pair, and appends coded messages to
        ''' StrErrMsg so they travel back inside the returned XML.
        ''' </summary>
        Private objXMLMsg As New TTXMLMessage.clsXMLMessage
        Private objBConfg As New CBS_Config.CBS_Config
        Private objSeqGen As New TTSeqCreator.DAComCon_SeqCreator
        ''' <summary>
        ''' Store for records awaiting authorisation (fetch, insert, update, approve, reject,
        ''' delete). The "A" branch of FnSetToDB declares a local variable with the same name, so
        ''' that branch does not use this field.
        ''' </summary>
        Private objUnAuth As New TTUnAuthorized.TTUnAuthorized
        ''' <summary>
        ''' objTTDepr and objTDll are two separate StrManip instances. Both are used for XML/DataSet
        ''' conversion and for reading localised messages by code and language.
        ''' </summary>
        Private objTTDepr As New StrManip
        Private objTDll As New StrManip
        ''' <summary>
        ''' Draft store. The "G" fetch in FnFetchHDU reads a saved draft by its HDU key, and the
        ''' "GC" branch of FnSetAcctStat deletes it.
        ''' </summary>
        Private objDrafts As New DAL_Draft
        ''' <summary>
        ''' Working DataSet for the current request. It is replaced on every parse and may be
        ''' rebuilt by the fetch helpers. Depending on the path it holds TBLCONTROL, TBLCONTROLDEF
        ''' and/or INT_tAcctMst.
        ''' </summary>
        Private dsOM As DataSet
        ''' <summary>
        ''' Filled by FuncGetXMLString. Values are read with FnRtnEntColValue and changed with
        ''' FnChngEntColValues (for example the task name), and the collection is written back into
        ''' every returned XML.
        ''' </summary>
        Private ColnEntVar() As Collection    'To store multi collections with respective to the no of tags
        ''' <summary>
        ''' Defaults to "en-US" but is overwritten from evUsrBrwLang by each entry point except
        ''' FnInitPage, FnCallFrmUIEvent and FnRtnListItem. Message lookups use whatever value the
        ''' last parse left.
        ''' </summary>
        Private strLang As String = "en-US"
        ''' <summary>
        ''' Set to "Y" once a fetch or transaction path starts. The Catch blocks of FnSetAcctStat,
        ''' FnApprove and FnReject roll back only when it is "Y".
        ''' </summary>
        Private strTxnFlg As String
        ''' <summary>
        ''' HDU_PK_ID taken from the first TBLCONTROLDEF row. It is the key for draft,
        ''' pending-record and history lookups.
        ''' </summary>
        Private strKeyID As String
        ''' <summary>
        ''' Passed as the record key to every call on the pending-authorisation store made by the
        ''' HDU helpers and FnSetUnAuthorize.
        ''' </summary>
        Private strScrMVal As String
        Private strConn As String
        ''' <summary>
        ''' Message accumulator. FuncAppendMessage returns the string with one more coded message
        ''' added, and FuncSetXMLString embeds the whole string in the response.
        ''' </summary>
        Private StrErrMsg As String
        Private XMLSchema As String
        Private strLclRet(2) As String
        Private strScrID As String
        Private strUsrID As String
        Private strOPRTN As String
        Private strMnuID As String
        Private strLogDt As String
        Private strLogDtTime As String
        ''' <summary>
        ''' Request key built as user ID &amp; menu ID &amp; event date-time. With user "U1", menu
        ''' "M5" and time "T" it becomes "U1M5T". All connection, transaction and data calls of one
        ''' request share it.
        ''' </summary>
        Private strUnqID As String
        ''' <summary>
        ''' Set to "INT_tAcctMst" by each database entry point. FnFetchDetls, FnFetchHDU and
        ''' FnAssignDescrFlds use it as the name of the account table inside dsOM.
        ''' </summary>
        Private strTName As String
        Private strBrId As String
        Private strXML As String
        Private XMLCaption As String
        Private xmlDoc As New XmlDocument
        Private strOprBrID As String
        ''' <summary>
        ''' Passed as the display-field argument whenever FnSetUnAuthorize inserts or updates a
        ''' pending record.
        ''' </summary>
        Private strDispFld As String
        ''' <summary>
        ''' Schema handed to every FuncGetXMLString call and copied into objBL. It must be set
        ''' before any entry point is called.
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
        ''' Caption copied into objBL at the start of each fetch, save and delete.
        ''' </summary>
        Public Property ScrXmlCaption() As String
            Get
                Return XMLCaption
            End Get
            Set(ByVal Value As String)
                XMLCaption = Value
            End Set
        End Property
        Private _ParentScrId As String
        Public Property ParentScrId() As String
            Get
                Return _ParentScrId
            End Get
            Set(ByVal Value As String)
                _ParentScrId = Value
            End Set
        End Property
        Private _ParentMnuId As String
        ''' <summary>
        ''' When non-empty, save paths also register the record under this menu ID in the
        ''' pending-authorisation store. FnSetToDB overwrites it with evScrId, and the new value
        ''' stays on the instance after the call.
        ''' </summary>
        Public Property ParentMnuId() As String
            Get
                Return _ParentMnuId
            End Get
            Set(ByVal Value As String)
                _ParentMnuId = Value
            End Set
        End Property
        Private _ParentXML As String
        ''' <summary>
        ''' XML stored under ParentMnuId when FnSetUnAuthorize creates the parent entry. The child
        ''' entry gets the record's own XML instead.
        ''' </summary>
        Public Property ParentXML() As String
            Get
                Return _ParentXML
            End Get
            Set(ByVal Value As String)
                _ParentXML = Value
            End Set
        End Property
#End Region
#Region "FUNCTIONS IN MORTALITY"
        ''' <summary>
        ''' Declared without a return type, so it returns Object. It converts the generator's XML
        ''' reply to a DataSet and returns the "Value" cell of the first row. With no rows it
        ''' reaches End Function and returns Nothing.
        ''' </summary>
        Private Function FnGetAutoNum(ByVal strUnqID As String, ByVal strPurpose As String)
            Dim dsTaskName As New DataSet
            Dim dsAutoNum As New DataSet
            Dim strValue As String
            'Function To Generate Auto Sequence Number based on UniqueID and Purpose passed to it..
            Try
                ' The shared strBrId is cleared before the call, so the number is requested with
                ' an empty branch. The field stays empty for the rest of the request.
                strBrId = ""
                dsTaskName = objTTDepr.FnXMLToDS(objseq.GetNextValue(strUnqID, strPurpose, strBrId), "")
                If dsTaskName.Tables(0).Rows.Count > 0 Then
                    strValue = CStr(dsTaskName.Tables(0).Rows(0).Item("Value"))
                    Return strValue
                End If
            Catch
                Throw
            Finally
            End Try
        End Function
        ''' <summary>
        ''' Loads the screen for the operation tag in evOprtnTag. "N" assigns a new serial, "U"
        ''' loads a pending record, "V" views, and "H", "M" and "G" load for modification. Slot 0 is
        ''' "-1" on success, "0" on a plain refusal, and "1" when V/H/M/G report a validation
        ''' message. Slot 1 is the screen XML with any messages.
        ''' </summary>
        Public Function FnFetchFrmDB(ByVal XMLStr As String, Optional ByVal AllowOverride As Boolean = False) As String()
            Dim arrValues(2) As String
            Dim arrVarRet(2) As String
            Try
                ' Parsing must come first, because every field read below comes from ColnEntVar
                ' and the record key comes from dsOM.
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
                ' Built only after user, menu and time are read. Any later change to those three
                ' would make the connection key differ between open and close.
                strUnqID = strUsrID & strMnuID & strLogDtTime
                '2. Setting Connection
                strConn = objBConfg.GetCnStr
                Me.objBL.ScrXmlCaption = Me.XMLCaption
                Me.objBL.ScrXmlSchema = Me.XMLSchema
                ' Opened before any data call. The Finally block closes it even when a case
                ' returns early.
                objTxn.FuncCreateConnection(strUnqID, strConn)
                strTName = "INT_tAcctMst"
                ' Record key read before the Select. The "N" branch writes a new serial into dsOM,
                ' but this local keeps the value that was read here.
                Dim Slno As String = CStr(dsOM.Tables("TBLCONTROL").Rows(0)("Slno"))
                Select Case strOPRTN
                    Case "N"
                        ' "N": a new serial for purpose "EDuSno" goes into TBLCONTROL, so the
                        ' returned XML carries it. If the generator yields no rows, Nothing is
                        ' stored.
                        dsOM.Tables("TBLCONTROL").Rows(0)("Slno") = FnGetAutoNum(strUnqID, "EDuSno")
                        arrValues(0) = "-1"
                    Case "U"
                        Dim strHDUPKID As String
                        Dim arrUnAuth(2) As String
                        ' "U": the HDU key selects the pending record. The reply wraps the saved
                        ' screen XML inside the first cell of its first table, hence the two
                        ' FnXMLToDS calls. The first unwraps the reply and the second replaces
                        ' dsOM with the stored screen data.
                        strHDUPKID = CStr(dsOM.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID"))
                        arrUnAuth = objUnAuth.FnGETUnAuth(strUnqID, strHDUPKID)
                        If (arrUnAuth(0) = "-1") Then
                            dsOM = objTTDepr.FnXMLToDS(arrUnAuth(1), "")
                            dsOM = objTTDepr.FnXMLToDS(CStr(dsOM.Tables(0).Rows(0)(0)), "")
                            arrValues(0) = "-1"
                        Else
                            ' Pending record not found: V017 is appended and slot 0 becomes "0".
                            ' The code then falls through to the common return below.
                            StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "V017", "PROCESS", objTTDepr.FNReadResource("V017", strLang, "MSG"), "")
                            arrValues(0) = "0"
                        End If
                    Case "V"
                        Dim dsSch As New DataSet
                        Dim dsPropAck As New DataSet
                        Dim dsSchAcks As New DataSet
                        Dim dsDDPI As New DataSet
                        Dim dsAcctMst As New DataSet
                        Dim strWhetForView As String
                        Dim strViewAck As String
                        ' "V": FnIDChk_ForView is expected to return "-1" when the record may be
                        ' viewed and "0" when it is not found. Any other value skips both blocks
                        ' and ends at the success return.
                        strWhetForView = CStr(objDAL.FnIDChk_ForView(strUnqID, Slno, strViewAck))
                        If (strWhetForView = "0") Then
                            ' Marking "0" here sends control to the P019 (record not found) block
                            ' below.
                            arrVarRet(0) = "0"
                        End If
                        If strWhetForView = "-1" Then
                            ' The fetched XML carries the header in table 0 and the detail lines
                            ' in table 1. The code below depends on both tables being present.
                            arrVarRet = objDAL.FnFtchEduAid(strUnqID, Slno)
                            If arrVarRet(0) = "-1" Then
                                Dim dsTbl As New DataSet
                                Dim dsTble As New DataSet
                                Dim dsTab As New DataSet
                                dsTbl = objTDll.FnXMLToDS(arrVarRet(1), "")
                                'Create a New Account Mas
                                Dim tblAcctMst As New DataTable("TBLCONTROL")
                                Dim datarow As DataRow
                                ' The table is re-created without a name. DataSet.Tables.Add
                                ' assigns a default name to an unnamed table, so adding it below
                                ' does not clash with the TBLCONTROL already in dsOM. Adding a
                                ' second table with the same name would throw.
                                tblAcctMst = New DataTable
                                tblAcctMst.Columns.Add("GrdAmount_GrdXml", System.Type.GetType("System.String"))
                                datarow = tblAcctMst.NewRow()
                                tblAcctMst.Rows.Add(datarow)
                                Dim dtDetail As New DataTable
                                Dim dsDetl As New DataSet
                                ' The detail table is copied because a DataTable can belong to
                                ' only one DataSet, and it is still owned by dsTbl.
                                dtDetail = dsTbl.Tables(1).Copy()
                                dsDetl.Tables.Add(dtDetail)
                                dsDetl.Tables(0).TableName = "ITEMDET"
                                dsDetl.DataSetName = "NewDataSet"
                                ' The detail lines become a "NewDataSet"/"ITEMDET" XML in
                                ' attribute format, which the screen grid reads from
                                ' GrdAmount_GrdXml.
                                tblAcctMst.Rows(0)("GrdAmount_GrdXml") = objTDll.FnXMLInAttrFrmt(dsDetl)
                                ' The same grid XML goes into the existing TBLCONTROL row, so the
                                ' incoming schema must already define a GrdAmount_GrdXml column
                                ' there.
                                dsOM.Tables("TBLCONTROL").Rows(0)("GrdAmount_GrdXml") = objTDll.FnXMLInAttrFrmt(dsDetl)
                                dsOM.Tables.Add(tblAcctMst)
                                ' Header fields are copied one by one from the fetched row into
                                ' the screen row. Each column name must exist in both tables,
                                ' otherwise the assignment throws.
                                With dsOM.Tables("TBLCONTROL").Rows(0)
                                    .Item("DtReceipt") = dsTbl.Tables(0).Rows(0)("DtReceipt")
                                    .Item("studname") = dsTbl.Tables(0).Rows(0)("studname")
                                    .Item("Course") = dsTbl.Tables(0).Rows(0)("Course")
                                    .Item("OthCourse") = dsTbl.Tables(0).Rows(0)("OthCourse")
                                    .Item("Institname") = dsTbl.Tables(0).Rows(0)("Institname")
                                    .Item("Disbursement") = dsTbl.Tables(0).Rows(0)("Disbursement")
                                    .Item("Branch") = dsTbl.Tables(0).Rows(0)("Branch")
                                    .Item("PayDate") = dsTbl.Tables(0).Rows(0)("PayDate")
                                    .Item("VouchrNo") = dsTbl.Tables(0).Rows(0)("VouchrNo")
                                    .Item("WheRejected") = dsTbl.Tables(0).Rows(0)("WheRejected")
                                    .Item("Remarks") = dsTbl.Tables(0).Rows(0)("Remarks")
                                End With
                            Else
                                ' Fetch failed: V017 is appended and slot 0 is "1", so the screen
                                ' shows a validation message with the unchanged data.
                                StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "V017", "VALIDATION", objTDll.FNReadResource("V017", strLang, "MSG"), "")
                                arrVarRet(0) = "1"
                                arrVarRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                                Return arrVarRet
                            End If
                        End If
                        ' Reached when FnIDChk_ForView returned "0". P019 is reported with status
                        ' "1".
                        If arrVarRet(0) = "0" Then
                            StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P019", "VALIDATION", objTDll.FNReadResource("P019", strLang, "MSG"), "")
                            arrVarRet(0) = "1"
                            arrVarRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                            Return arrVarRet
                        End If
                        arrVarRet(0) = "-1"
                        arrVarRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                        Return arrVarRet
                    ' Same loading steps as "V", but gated by FnWhetherForModify. A refusal yields
                    ' V194 with status "0" instead of a fetch.
                    Case "H", "M", "G"
                        Dim strAllow As String
                        Dim strSchAck As String
                        strAllow = CStr(objDAL.FnWhetherForModify(strUnqID, Slno, strSchAck))
                        If strAllow = "-1" Then
                            arrVarRet = objDAL.FnFtchEduAid(strUnqID, Slno)
                            If arrVarRet(0) = "-1" Then
                                Dim dsTbl As New DataSet
                                Dim dsTble As New DataSet
                                Dim dsTab As New DataSet
                                dsTbl = objTDll.FnXMLToDS(arrVarRet(1), "")
                                'Create a New Account Mas
                                Dim tblAcctMst As New DataTable("TBLCONTROL")
                                Dim datarow As DataRow
                                tblAcctMst = New DataTable
                                tblAcctMst.Columns.Add("GrdAmount_GrdXml", System.Type.GetType("System.String"))
                                datarow = tblAcctMst.NewRow()
                                tblAcctMst.Rows.Add(datarow)
                                Dim dtDetail As New DataTable
                                Dim dsDetl As New DataSet
                                dtDetail = dsTbl.Tables(1).Copy()
                                dsDetl.Tables.Add(dtDetail)
                                dsDetl.Tables(0).TableName = "ITEMDET"
                                dsDetl.DataSetName = "NewDataSet"
                                tblAcctMst.Rows(0)("GrdAmount_GrdXml") = objTDll.FnXMLInAttrFrmt(dsDetl)
                                dsOM.Tables("TBLCONTROL").Rows(0)("GrdAmount_GrdXml") = objTDll.FnXMLInAttrFrmt(dsDetl)
                                dsOM.Tables.Add(tblAcctMst)
                                With dsOM.Tables("TBLCONTROL").Rows(0)
                                    .Item("DtReceipt") = dsTbl.Tables(0).Rows(0)("DtReceipt")
                                    .Item("studname") = dsTbl.Tables(0).Rows(0)("studname")
                                    .Item("Course") = dsTbl.Tables(0).Rows(0)("Course")
                                    .Item("OthCourse") = dsTbl.Tables(0).Rows(0)("OthCourse")
                                    .Item("Institname") = dsTbl.Tables(0).Rows(0)("Institname")
                                    .Item("Disbursement") = dsTbl.Tables(0).Rows(0)("Disbursement")
                                    .Item("Branch") = dsTbl.Tables(0).Rows(0)("Branch")
                                    .Item("PayDate") = dsTbl.Tables(0).Rows(0)("PayDate")
                                    .Item("VouchrNo") = dsTbl.Tables(0).Rows(0)("VouchrNo")
                                    .Item("WheRejected") = dsTbl.Tables(0).Rows(0)("WheRejected")
                                    .Item("Remarks") = dsTbl.Tables(0).Rows(0)("Remarks")
                                End With
                            End If
                            ' Reached when the fetch returned "0". The record is reported with
                            ' V017 and status "1".
                            If arrVarRet(0) = "0" Then
                                StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "V017", "VALIDATION", objTDll.FNReadResource("V017", strLang, "MSG"), "")
                                arrVarRet(0) = "1"
                                arrVarRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                                Return arrVarRet
                            End If
                            arrVarRet(0) = "-1"
                            arrVarRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                            Return arrVarRet
                        Else
                            StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "V194", "VALIDATION", objTTDepr.FNReadResource("V194", strLang, "MSG"), "")
                            arrValues(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                            arrValues(0) = "0"
                            Return arrValues
                        End If
                End Select
                ' Only "N" and "U" reach this point, because every V/H/M/G path returns inside its
                ' case. For a tag matched by no case, slot 0 stays Nothing. The task name tells
                ' the screen to reload its list box.
                objBSyGen.FnChngEntColValues(ColnEntVar, "evTaskName", "ChkLstBoxLoad")
                arrValues(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                Return arrValues
            Catch
                Throw
            Finally
                objTxn.FuncCloseConnection(strUnqID)
            End Try
        End Function

        ''' <summary>
        ''' Persists the screen for the confirm tags. "NC"/"GC" insert, "MC" updates, "A" approves
        ''' and "R" rejects, each after recording the pending-authorisation entry where relevant.
        ''' "NF"/"GF" and unknown tags do nothing and return an array whose slots are Nothing.
        ''' </summary>
        Public Function FnSetToDB(ByVal XMLStr As String, ByVal AllowOverride As Boolean) As String()
            Dim arrVarRet(2) As String
            Dim arrRet(2) As String
            Dim arrValues(2) As String
            Try
                objXMLMsg.FuncGetXMLString(XMLStr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)
                strScrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evScrId")
                strUsrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evUsrId")
                strOPRTN = objBSyGen.FnRtnEntColValue(ColnEntVar, "evOprtnTag")
                strMnuID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evMnuId")
                Dim strLogDate As String = objBSyGen.FnRtnEntColValue(ColnEntVar, "evLogDt")
                strBrId = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBrId")
                strLogDtTime = objBSyGen.FnRtnEntColValue(ColnEntVar, "evDateTime")
                strLang = objBSyGen.FnRtnEntColValue(ColnEntVar, "evUsrBrwLang")
                strOprBrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBrID")
                strUnqID = strUsrID & strMnuID & strLogDtTime
                strConn = objBConfg.GetCnStr
                objTxn.FuncCreateConnection(strUnqID, strConn)
                strTName = "INT_tAcctMst"

                ' The row is read by both "Slno" and "SLNo". DataColumnCollection lookups fall
                ' back to a case-insensitive match, so both keys normally address the same column.
                Dim strSlNo As String = CStr(dsOM.Tables("TBLCONTROL").Rows(0)("Slno"))
                Dim strSNo As String = CStr(dsOM.Tables("TBLCONTROL").Rows(0)("SLNo"))
                Dim strTblName As String = dsOM.Tables(0).TableName
                ' The screen ID becomes the parent menu for this save. A non-empty evScrId
                ' therefore triggers the parent-menu registration in the "NC", "GC" and "MC"
                ' branches.
                ParentMnuId = objBSyGen.FnRtnEntColValue(ColnEntVar, "evScrId")
                ' Same key column again. It is passed to FnInsertUnAuth as its screen/display
                ' argument.
                Dim strMnuScrID As String = CStr(dsOM.Tables("TBLCONTROL").Rows(0)("SLNo"))
                Dim strTxnDt As String = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBusnsDt")
                Dim strTxnUsrID As String = objBSyGen.FnRtnEntColValue(ColnEntVar, "evUsrId")
                Me.objBL.ScrXmlCaption = Me.XMLCaption
                Me.objBL.ScrXmlSchema = Me.XMLSchema
                Select Case strOPRTN
                    Case "NC", "GC"  'For New and Forced Confirm Save
                        ' Serialised once, so the pending entry and the insert receive identical
                        ' XML.
                        Dim strXMLString As String = objTDll.FnDSToXML(dsOM)
                        Dim arrUnAuth(2) As String
                        ' The parent-menu entry is inserted only when the fetch under the parent
                        ' menu returns "0", meaning nothing is stored yet for this key.
                        If Not (ParentMnuId = "") Then
                            arrUnAuth = objUnAuth.FnFetchFrmUnAuth(strUnqID, ParentMnuId, strSNo, strOprBrID)
                            If arrUnAuth(0) = "0" Then
                                arrUnAuth = objUnAuth.FnInsertUnAuth(strUnqID, ParentMnuId, strSNo, strOprBrID, strMnuScrID, strTxnUsrID, strTxnDt, strXMLString)
                            End If
                        End If
                        ' The insert outcome picks the message: "-1" gives P006 and a commit,
                        ' anything else gives E001 and a rollback of the connection's transaction.
                        arrVarRet = objDAL.FnInsertEduAid(strUnqID, strSlNo, strXMLString)
                        If arrVarRet(0) = "-1" Then
                            arrValues(0) = "-1"
                            StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P006", "Process", objTDll.FNReadResource("P006", strLang, "MSG"), "")
                            objTxn.FuncCommitTransaction(strUnqID)
                        Else
                            arrValues(0) = "0"
                            StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "E001", "Error", objTDll.FNReadResource("E001", strLang, "MSG"), "")
                            objTxn.FuncRollbackTransaction(strUnqID)
                        End If
                        arrValues(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                        Return arrValues
                    ' "MC": a fresh parent entry is inserted first, and the record is then also
                    ' filed under its own menu. If the parent insert fails, the own-menu insert is
                    ' skipped. An existing parent entry, or an empty ParentMnuId, leads straight
                    ' to the own-menu insert.
                    Case "MC"  'For Modify and Forced Confirm Save
                        Dim strXMLString As String = objTDll.FnDSToXML(dsOM)
                        Dim strUpd As String
                        If Not (ParentMnuId = "") Then
                            arrRet = objUnAuth.FnFetchFrmUnAuth(strUnqID, ParentMnuId, strSNo, strOprBrID)
                            If arrRet(0) = "0" Then
                                arrRet = objUnAuth.FnInsertUnAuth(strUnqID, ParentMnuId, strSNo, strOprBrID, strMnuScrID, strUsrID, strTxnDt, strXMLString)
                                If arrRet(0) = "-1" Then
                                    arrRet = objUnAuth.FnInsertUnAuth(strUnqID, strMnuID, strSNo, strOprBrID, strMnuScrID, strUsrID, strTxnDt, strXMLString)
                                    If Not arrRet(0) = "-1" Then
                                        strUpd = ("0")
                                    End If
                                Else
                                    strUpd = ("0") 'this is alre sent to grid and approved
                                End If
                            Else
                                arrRet = objUnAuth.FnInsertUnAuth(strUnqID, strMnuID, strSNo, strOprBrID, strMnuScrID, strUsrID, strTxnDt, strXMLString)
                                If Not arrRet(0) = "-1" Then
                                    strUpd = "0"
                                End If
                            End If
                        Else
                            arrRet = objUnAuth.FnInsertUnAuth(strUnqID, strMnuID, strSNo, strOprBrID, strMnuScrID, strUsrID, strTxnDt, strXMLString)
                            If Not arrRet(0) = "-1" Then
                                strUpd = ("0")
                            End If
                        End If
                        arrVarRet = objDAL.FnUpEduAid(strUnqID, strSlNo, strXMLString)
                        If arrVarRet(0) = "-1" Then
                            arrValues(0) = "0"
                            StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "E001", "Error", objTDll.FNReadResource("E001", strLang, "MSG"), "")
                            objTxn.FuncRollbackTransaction(strUnqID)
                        Else
                            arrValues(0) = "-1"
                            StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P001", "Process", objTDll.FNReadResource("P001", strLang, "MSG"), "")
                            objTxn.FuncCommitTransaction(strUnqID)
                        End If
                        arrValues(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                        Return arrValues
                    ' "A": FnApprove on the pending store returns "1" approved, "2" not found, "3"
                    ' already deleted, "4" not sent for approval, "5" already approved. Only "1"
                    ' runs FnApproveEduAid.
                    Case "A"  'Approval Process
                        Dim strXMLString As String = objTDll.FnDSToXML(dsOM)
                        Dim objUnAuth As New TTUnAuthorized.TTUnAuthorized
                        Dim dsTaskName As New DataSet
                        Dim MyStrManip As New StrManip
                        Dim strProcErrOutput() As String = objUnAuth.FnApprove(strUnqID, strMnuID, strSNo, strOprBrID, strUsrID, strTxnDt)
                        Dim strScrTitle As String
                        If strProcErrOutput(0) = "1" Then '1 - Approved Success
                            arrVarRet = objDAL.FnApproveEduAid(strUnqID, strSlNo, strXMLString)
                            If arrVarRet(0) = "-1" Then
                                arrValues(0) = "0"
                                StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "E001", "Error", objTDll.FNReadResource("E001", strLang, "MSG"), "")
                                objTxn.FuncRollbackTransaction(strUnqID)
                            Else
                                arrValues(0) = "-1"
                                StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P003", "Process", objTDll.FNReadResource("P003", strLang, "MSG"), "")
                                objTxn.FuncCommitTransaction(strUnqID)
                            End If
                        Else
                            If strProcErrOutput(0) = "2" Then                             ' 2 - Record Not Found
                                strScrTitle = "P014"
                            ElseIf strProcErrOutput(0) = "3" Then                             '3 - Record Already Deleted
                                strScrTitle = "P007"
                            ElseIf strProcErrOutput(0) = "4" Then                             '4 - Record Not Sent For Approval
                                strScrTitle = "V040"
                            ElseIf strProcErrOutput(0) = "5" Then                             '5 - Record Already Approved
                                strScrTitle = "P008"
                            End If
                        End If
                        ' strScrTitle is assigned only for codes 2–5. For code "1" it stays
                        ' Nothing, and in VB Nothing compares equal to "", so no extra message is
                        ' added.
                        If strScrTitle <> "" Then
                            arrValues(0) = "0"
                            ' A new StrManip instance reads the resource here. The result is the
                            ' same as a lookup through objTDll.
                            StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, strScrTitle, "Process", MyStrManip.FNReadResource(strScrTitle, strLang, "MSG"), "")
                        End If
                        arrValues(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                        Return arrValues
                    ' "R": serialises the screen and hands it to FnRejectEduAid. The reply selects
                    ' P004 or E001 and whether the transaction is kept.
                    Case "R"  'Reject Process

                        Dim strXMLString As String = objTDll.FnDSToXML(dsOM)

                        arrVarRet = objDAL.FnRejectEduAid(strUnqID, strSlNo, strXMLString)
                        If arrVarRet(0) = "-1" Then
                            arrValues(0) = "0"
                            StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "E001", "Error", objTDll.FNReadResource("E001", strLang, "MSG"), "")
                            objTxn.FuncRollbackTransaction(strUnqID)
                        Else
                            arrValues(0) = "-1"
                            StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P004", "Process", objTDll.FNReadResource("P004", strLang, "MSG"), "")
                            objTxn.FuncCommitTransaction(strUnqID)
                        End If
                        arrValues(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                        Return arrValues
                    ' "NF"/"GF" match but do nothing. They fall to the final return with both
                    ' slots Nothing.
                    Case "NF", "GF"  'For New and Forced Save
                End Select
                Return arrValues

            Catch
                Throw
            Finally
                ' Runs for every branch, including the early returns inside the Select.
                objTxn.FuncCloseConnection(strUnqID)
            End Try
        End Function
        ''' <summary>
        ''' Deletes the education-aid record whose key is TBLCONTROL.Slno through FnDeleteEduAid.
        ''' The reply picks P002 or E001 and whether the transaction is committed or rolled back.
        ''' The screen XML with the message goes back in slot 1.
        ''' </summary>
        Public Function FnDeleteFrmDB(ByVal XMLStr As String, Optional ByVal AllowOverride As Boolean = False) As String()
            Dim arrValues(2) As String
            Dim arrVarRet(2) As String
            Dim strDelAck As String
            Try
                objXMLMsg.FuncGetXMLString(XMLStr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)
                strScrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evScrId")
                strUsrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evUsrId")
                strOPRTN = objBSyGen.FnRtnEntColValue(ColnEntVar, "evOprtnTag")
                strMnuID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evMnuId")
                Dim strLogDate As String = objBSyGen.FnRtnEntColValue(ColnEntVar, "evLogDt")
                strLogDtTime = objBSyGen.FnRtnEntColValue(ColnEntVar, "evDateTime")
                strOprBrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBrID")
                strLang = objBSyGen.FnRtnEntColValue(ColnEntVar, "evUsrBrwLang")
                strBrId = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBrId")
                strUnqID = strUsrID & strMnuID & strLogDtTime
                strConn = objBConfg.GetCnStr
                Me.objBL.ScrXmlCaption = Me.XMLCaption
                Me.objBL.ScrXmlSchema = Me.XMLSchema
                ' The connection is opened before the delete call and closed in Finally, as in the
                ' other database entry points.
                objTxn.FuncCreateConnection(strUnqID, strConn)
                strTName = "INT_tAcctMst"
                Dim Slno As String = CStr(dsOM.Tables("TBLCONTROL").Rows(0)("Slno"))
                arrVarRet = objDAL.FnDeleteEduAid(strUnqID, Slno, strDelAck)
                If arrVarRet(0) = "-1" Then
                    arrValues(0) = "0"
                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "E001", "Error", objTDll.FNReadResource("E001", strLang, "MSG"), "")
                    objTxn.FuncRollbackTransaction(strUnqID)
                Else
                    arrValues(0) = "-1"
                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P002", "Process", objTDll.FNReadResource("P002", strLang, "MSG"), "")
                    objTxn.FuncCommitTransaction(strUnqID)
                End If

                arrValues(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                Return arrValues
            Catch
                Throw
            Finally
                objTxn.FuncCloseConnection(strUnqID)
            End Try
        End Function
        ''' <summary>
        ''' Handles a screen event by re-deriving the task group from the account status. It opens
        ''' no connection. The parsed dsOM must contain an INT_tAcctMst table with a row, or
        ''' FnSetTaskGrp throws.
        ''' </summary>
        Public Function FnCallFrmUIEvent(ByVal XMLStr As String, ByVal Ctrl As String, ByVal EventName As String, Optional ByVal AllowOverride As Boolean = False) As String()
            Dim arrValues(2) As String
            Try
                objXMLMsg.FuncGetXMLString(XMLStr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)
                ' FnSetTaskGrp changes the task name in ColnEntVar, so serialising afterwards
                ' returns the new task to the screen.
                dsOM = Me.FnSetTaskGrp(dsOM)
                arrValues(0) = "-1"
                arrValues(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                Return arrValues
            Catch
                Throw
            Finally
            End Try
        End Function
        ''' <summary>
        ''' Prepares a blank screen. A fresh dsOM receives the parsed XML, and the operator's branch
        ''' from evBrID is copied into TBLCONTROL.OprBrID. Slot 0 is always "-1".
        ''' </summary>
        Public Function FnInitPage(ByVal XMLStr As String, Optional ByVal AllowOverride As Boolean = False) As String()
            Dim arrValues(2) As String
            Try
                dsOM = New DataSet
                objXMLMsg.FuncGetXMLString(XMLStr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)
                dsOM.Tables("TBLCONTROL").Rows(0)("OprBrID") = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBrID")

                arrValues(0) = "-1"
                arrValues(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                Return arrValues
            Catch
                Throw
            Finally
            End Try
        End Function
        ''' <summary>
        ''' Returns list items for the given purpose as a plain XML string, not an array. The
        ''' request XML is parsed only to obtain user, menu and time for strUnqID. This method opens
        ''' no connection of its own.
        ''' </summary>
        Public Function FnRtnListItem(ByVal purpose As String, ByVal xmlstr As String) As String

            Dim arrValues(2) As String
            Dim itemdet As New Collection
            Dim dc As New Collection

            Try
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

                ' Two empty Collections are passed with the purpose, and dsOM is replaced by the
                ' returned list DataSet before it is serialised.
                dsOM = objDALBSy.FnRtnListItem(strUnqID, purpose, itemdet, dc)
                Return objTTDepr.FnDSToXML(dsOM)
            Catch
                Throw
            End Try

        End Function
#End Region

#Region "HDU RELATED FUNCTIONS"

        '******************************************
        'Calls HDU Functions after validating the Key Fields
        'dsOM As Dataset
        'Control XML values in Array form  with keyfield
        'Has the sub functions which validates the Key fields.
        '******************************************


        Private Function FnConfirm(ByVal XMLStr As String, ByVal AllowOverride As Boolean) As String()
            Dim arrValues(2) As String
            Dim strScrTitle As String
            Try
                ' Relies on strUnqID and strOPRTN left by an earlier entry point, because it does
                ' not parse XMLStr itself. Any validation result other than "0" lets the confirm
                ' tags dispatch. An unlisted tag returns the validation array unchanged.
                arrValues = objBL.FnKeyFiledValdtion(XMLStr, strUnqID)
                If arrValues(0) <> "0" Then
                    If (strOPRTN = "NC" Or strOPRTN = "MC" Or strOPRTN = "GC") Then
                        arrValues = FnSetAcctStat(XMLStr, AllowOverride)
                    ElseIf strOPRTN = "A" Then          'Approve Process
                        arrValues = FnApprove(XMLStr, AllowOverride)
                    ElseIf strOPRTN = "R" Then          'Reject Process
                        arrValues = FnReject(XMLStr, AllowOverride)
                    End If
                End If
                Return arrValues
            Catch
                Throw
            End Try
        End Function

        '******************************************
        'View vetrical calls FnFetchDetls for view of Viw HDU optiins 
        'dsOM As Dataset
        'Control XML values in Array form with keyfield
        'Has the sub funtions which validates the Key fields.
        '******************************************

        Private Function FnView(ByVal XMLStr As String) As String()
            Dim arrValues(2) As String
            Try
                ' Parsing refreshes dsOM and ColnEntVar, but strOPRTN is not re-read here. The
                ' Select uses the tag from the previous entry point.
                objXMLMsg.FuncGetXMLString(XMLStr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)
                Select Case strOPRTN
                    Case "V", "M"          'In Modify & View we Populate the existing records pointed by key field
                        ' "V" and "M" load the record only when key-field validation returns "-1".
                        ' Otherwise the validation array is returned as is.
                        arrValues = objBL.FnKeyFiledValdtion(XMLStr, strUnqID)
                        If arrValues(0) = "-1" Then
                            arrValues = FnFetchDetls(XMLStr)
                        End If
                    Case "G", "U", "H"     'In Grid , UnAuthorise And HST we directly populate without processing the keyfields 
                        ' "G", "U" and "H" skip key validation and load by the HDU key in
                        ' TBLCONTROLDEF.
                        arrValues = FnFetchHDU(XMLStr)
                End Select
                Return arrValues

            Catch
                Throw
            End Try
        End Function

        '******************************************
        'Fetches customer info from customer master and Acct status information from intDetFeeRefund master
        'dsOM As Dataset    
        'Control XML values in Array form
        'Has the sub funtions which fetches accstion and  customer info details.
        '******************************************


        Private Function FnFetchDetls(ByVal XMLstr As String) As String()

            Dim arrValues(2) As String
            Dim arrFetch(2) As String
            Dim dsFetch As New DataSet
            ' The table name is taken from strTName at declaration time, so strTName must already
            ' be set by a database entry point.
            Dim dtAcctInfo As New DataTable(strTName)
            Dim dtcustinfo As New DataTable("TBLCONTROL")
            Dim dtCustInfoDef As New DataTable("TBLCONTROLDEF")
            Dim dRow As DataRow
            Dim objDal As DAL_EducationAid = Me.objDAL
            Try
                objXMLMsg.FuncGetXMLString(XMLstr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)
                strTxnFlg = "Y"

                ' The account table and TBLCONTROLDEF are copied before the select, because dsOM
                ' is rebuilt below and TBLCONTROLDEF must be carried over.
                dtAcctInfo = dsOM.Tables(strTName).Copy()
                dtCustInfoDef = dsOM.Tables("TBLCONTROLDEF").Copy()
                ' Looks up the account by BrID, PrdID and AcctID from the first INT_tAcctMst row
                ' with an empty HDU key. A missing column or row throws here.
                arrFetch = objDal.FnAcctStatus_Sel(strUnqID, strOPRTN, strMnuID, CStr(dsOM.Tables(strTName).Rows(0)("BrID")), CStr(dsOM.Tables(strTName).Rows(0)("PrdID")), CStr(dsOM.Tables(strTName).Rows(0)("AcctID")), "")
                If arrFetch(0) = "-1" Then
                    dsFetch = objTTDepr.FnXMLToDS(arrFetch(1), "")
                    ' On success dsOM is rebuilt as "DETAIL", holding the fetched row renamed to
                    ' INT_tAcctMst plus the original TBLCONTROLDEF. The task group and
                    ' record-status values are then set before serialising.
                    dtAcctInfo = New DataTable
                    dtAcctInfo = dsFetch.Tables(0).Copy
                    dtAcctInfo.TableName = strTName
                    dsOM = New DataSet
                    dsOM.Tables.Add(dtAcctInfo)
                    dsOM.Tables.Add(dtCustInfoDef)
                    dsOM.DataSetName = "DETAIL"
                    dsOM = Me.FnSetTaskGrp(dsOM)
                    objDALBSy.FnReturnRecStatusEnt(strUnqID, strLang, strMnuID, strScrMVal, ColnEntVar, strOPRTN, strOprBrID, "Y", "N")
                    arrFetch(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                End If
                ' A modify that finds no authorised record falls back to the pending store. The
                ' stored XML is unwrapped by FnChkRtnDS exactly like a "U" load.
                If strOPRTN = "M" And arrFetch(0) = "0" Then    'If Modify and record not authorise then check in Unauthorise table
                    arrFetch = objUnAuth.FnFetchFrmUnAuth(strUnqID, strMnuID, strScrMVal, strOprBrID)
                    If arrFetch(0) = "-1" Then
                        arrFetch = FnChkRtnDS(objTTDepr.FnXMLToDS(arrFetch(1), ""), XMLstr)
                    End If
                End If
                If arrFetch(0) = "-1" Then
                    arrValues(0) = "-1"
                    arrValues(1) = arrFetch(1)
                Else
                    ' Code "6" marks a closed account, which allows no operation and is reported
                    ' as P009.
                    If arrFetch(0) = "6" Then    'Account closed no operation is allowed
                        arrValues(0) = "0"
                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P009", "Validations", objTTDepr.FNReadResource("P009", strLang, "MSG"), "")
                        arrValues(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                    Else
                        arrValues(0) = "0"
                        ' Other failures report P019 for view and V017 for the other tags. Slot 0
                        ' is "0" in both cases.
                        If strOPRTN = "V" Then                    'Record Not Found 
                            StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P019", "Process", objTTDepr.FNReadResource("P019", strLang, "MSG"), "")
                        Else
                            StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "V017", "Validations", objTTDepr.FNReadResource("V017", strLang, "MSG"), "")
                        End If
                        arrValues(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                    End If
                End If
                Return arrValues
            Catch
                Throw
            End Try

        End Function


        '******************************************
        'Fetches the record for Grid, UnAuthorise and HST options by its HDU key
        '******************************************

        Private Function FnFetchHDU(ByVal XMLstr As String) As String()

            Dim arrValues(2) As String
            Dim arrFetch(2) As String
            Dim dsFetch As New DataSet
            Dim dtAcctInfo As New DataTable(strTName)
            Dim dtCustInfoDef As New DataTable("TBLCONTROLDEF")
            Dim dRow As DataRow
            Try
                objXMLMsg.FuncGetXMLString(XMLstr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)
                ' Read before the branch because all three options look up by this key. An empty
                ' key skips every lookup and is reported as a failure with the request XML.
                strKeyID = CStr(dsOM.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID"))
                strTxnFlg = "Y"
                If strKeyID <> "" Then
                    If strOPRTN = "G" Then
                        ' "G" loads a saved draft. The draft reply wraps the screen XML in its
                        ' first cell, so it is unwrapped through FnChkRtnDS.
                        arrFetch = objDrafts.FnGetDraft(strUnqID, strKeyID)
                        If arrFetch(0) = "-1" Then
                            arrFetch = FnChkRtnDS(objTTDepr.FnXMLToDS(arrFetch(1), ""), XMLstr, strOPRTN)
                        End If
                    ElseIf strOPRTN = "U" Then
                        arrFetch = objUnAuth.FnGETUnAuth(strUnqID, strKeyID)
                        If arrFetch(0) = "-1" Then
                            arrFetch = FnChkRtnDS(objTTDepr.FnXMLToDS(arrFetch(1), ""), XMLstr, strOPRTN)
                        End If
                    ElseIf strOPRTN = "H" Then
                        dtAcctInfo = dsOM.Tables(strTName).Copy()
                        dtCustInfoDef = dsOM.Tables("TBLCONTROLDEF").Copy()
                        ' "H" selects history by the HDU key alone, with branch, product and
                        ' account empty. The result replaces dsOM in the same "DETAIL" shape as
                        ' FnFetchDetls, but without re-deriving the task group.
                        arrFetch = objDAL.FnAcctStatus_Sel(strUnqID, strOPRTN, strMnuID, "", "", "", strKeyID)
                        If arrFetch(0) = "-1" Then
                            dsFetch = objTTDepr.FnXMLToDS(arrFetch(1), "")
                            dtAcctInfo = New DataTable
                            dtAcctInfo = dsFetch.Tables(0).Copy
                            dtAcctInfo.TableName = strTName
                            dsOM = New DataSet
                            dsOM.Tables.Add(dtAcctInfo)
                            dsOM.Tables.Add(dtCustInfoDef)
                            dsOM.DataSetName = "DETAIL"
                            objDALBSy.FnReturnRecStatusEnt(strUnqID, strLang, strMnuID, strScrMVal, ColnEntVar, strOPRTN, strOprBrID, "Y", "N")
                            arrFetch(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                        End If
                    End If
                Else
                    arrFetch(0) = "0"
                    arrFetch(1) = XMLstr
                End If
                ' Any outcome other than "-1" appends E002 and returns the current dsOM as XML.
                ' For the empty-key case this replaces the raw request copied into slot 1 just
                ' above.
                If arrFetch(0) <> "-1" Then
                    If strOPRTN = "G" Then
                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "E002", "Error", objTTDepr.FNReadResource("E002", strLang, "MSG"), "")
                    ElseIf strOPRTN = "H" Then
                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "E002", "Error", objTTDepr.FNReadResource("E002", strLang, "MSG"), "")
                    ElseIf strOPRTN = "U" Then
                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "E002", "Error", objTTDepr.FNReadResource("E002", strLang, "MSG"), "")
                    End If
                    arrFetch(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                End If
                Return arrFetch
            Catch
                Throw
            End Try
        End Function

#End Region

#Region "BusinessRules"


        '******************************************
        'Funtion to mark the transaction as authorised in dsOm and calls the DML function 
        'dsOM As Dataset    
        'Control XML values in Array form
        'Has the funtion which set the Return Rec Status Enterprise variables.
        '******************************************

        Private Function FnSetAcctStat(ByVal Xmlstr As String, ByVal AllowOverride As Boolean) As String()
            Dim dsUnAuth As DataSet
            Dim dsTemp As DataSet
            Dim strProcErrOutput() As String
            Dim arrValues(2) As String
            Dim arrUpd(2) As String
            Dim arrRet(2) As String
            Dim strMsgID As String
            Dim blnReqd As Boolean
            Try
                dsUnAuth = New DataSet
                dsTemp = New DataSet
                objXMLMsg.FuncGetXMLString(Xmlstr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)
                ' The HDU key is needed only by the "GC" draft deletion below.
                strKeyID = CStr(dsOM.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID"))
                ' The copy without TBLCONTROLDEF is what goes to the update, so audit columns
                ' added by FnAssignToDS land on the first remaining table. dsOM itself keeps
                ' TBLCONTROLDEF for the pending-store copy.
                dsTemp = dsOM.Copy
                dsTemp.Tables.Remove("TBLCONTROLDEF")
                If strOPRTN = "NC" Or strOPRTN = "GC" Then

                    ' "0" from FnChkApprv leads to auto-approved stamps: approved by "Auto", dated
                    ' strLogDt, APPROVE "Y", REJECT and SENDTOEDIT "N". Any other reply stamps the
                    ' record as waiting: APPROVE "N", SENDTOEDIT "Y" and empty approver fields.
                    arrRet = objUnAuth.FnChkApprv(strUnqID, strMnuID)
                    If arrRet(0) = "0" Then
                        Me.FnAssignToDS(dsTemp, "LSTAPPRVDBY", "Auto")
                        Me.FnAssignToDS(dsTemp, "LSTAPPRVDDT", strLogDt)
                        Me.FnAssignToDS(dsTemp, "APPROVE", "Y")
                        Me.FnAssignToDS(dsTemp, "REJECT", "N")
                        Me.FnAssignToDS(dsTemp, "SENDTOEDIT", "N")
                    Else
                        Me.FnAssignToDS(dsTemp, "LSTAPPRVDBY", "")
                        Me.FnAssignToDS(dsTemp, "LSTAPPRVDDT", "")
                        Me.FnAssignToDS(dsTemp, "APPROVE", "N")
                        ' FnAssignToDS adds the column but writes nothing for "". REJECT and the
                        ' two approver fields therefore stay DBNull in the waiting case.
                        Me.FnAssignToDS(dsTemp, "REJECT", "")
                        Me.FnAssignToDS(dsTemp, "SENDTOEDIT", "Y")
                    End If
                    Me.FnAssignToDS(dsTemp, "CRTDBY", strUsrID)
                    Me.FnAssignToDS(dsTemp, "CRTDDT", strLogDt)
                    StrErrMsg = arrUpd(1)

                    If strOPRTN = "GC" And arrUpd(0) = "-1" Then
                        arrUpd = objDrafts.FnDeleteDraft(strUnqID, strKeyID)
                        If arrUpd(0) = "0" Then
                            StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P027", "Error", objTTDepr.FNReadResource("P027", strLang, "MSG"), "")
                        Else
                            arrUpd(1) = StrErrMsg
                        End If
                    End If
                ElseIf strOPRTN = "MC" Then
                    ' "MC": modification date and user are stamped. The update then runs inside a
                    ' ReadCommitted transaction, with the XML built from the trimmed copy and
                    ' AllowOverride passed as text ("True"/"False").
                    Me.FnAssignToDS(dsTemp, "LSTMODDT", strLogDt)
                    Me.FnAssignToDS(dsTemp, "LSTMODBY", strUsrID)
                    objTxn.FuncBeginTransaction(strUnqID, TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.ReadCommitted)
                    strTxnFlg = "Y"
                    arrUpd = objDAL.FnChngAcctStatus_UPD(objXMLMsg.FuncSetXMLString(ColnEntVar, dsTemp, StrErrMsg), CStr(AllowOverride))
                    StrErrMsg = arrUpd(1)
                End If
                If arrUpd(0) = "-1" Then
                    StrErrMsg = arrUpd(1)
                End If
                ' The pending store is touched only after a successful update. If FnChkApprv says
                ' approval applies, the full dsOM XML, including TBLCONTROLDEF, is filed through
                ' FnSetUnAuthorize. Otherwise the step counts as success.
                If arrUpd(0) = "-1" Then        'delete from Unauthorise only if update is successfull 
                    arrUpd = objUnAuth.FnChkApprv(strUnqID, strMnuID)
                    If arrUpd(0) = "-1" Then     'Unauthorise Approved 
                        ' Positional arguments make strLogDt the ModDt and strUsrID the ModBy of
                        ' FnSetUnAuthorize.
                        arrUpd = FnSetUnAuthorize(objTTDepr.FnDSToXML(dsOM), strUnqID, strOPRTN, strOprBrID, strLogDt, strUsrID)
                        If arrUpd(0) = "0" Then
                            StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "E002", "Error", objTTDepr.FNReadResource("E002", strLang, "MSG"), "")
                        End If
                    Else                       'Unauthorise pending 
                        arrUpd(0) = "-1"
                    End If
                End If
                ' One commit or rollback covers the update and the pending-store write together,
                ' so either both persist or neither does.
                If arrUpd(0) = "-1" Then         'Sucessfull completion of transaction
                    objTxn.FuncCommitTransaction(strUnqID)
                    arrValues(0) = "-1"
                    arrValues(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                Else                        'rollback the changes if transaction is failed 
                    objTxn.FuncRollbackTransaction(strUnqID)
                    arrValues(0) = "0"
                    arrValues(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                End If
                Return arrValues
            Catch
                ' Only a transaction started on this path is rolled back before the exception is
                ' rethrown.
                If strTxnFlg = "Y" Then
                    objTxn.FuncRollbackTransaction(strUnqID)
                End If
                Throw
            End Try
        End Function
        ''' <summary>
        ''' Unwraps a stored record. The first cell of DS holds the saved screen XML, which becomes
        ''' the new dsOM. The HDU key from the request is written back into TBLCONTROLDEF, so later
        ''' saves keep addressing the same pending entry. When DS has no tables or rows, both slots
        ''' stay Nothing.
        ''' </summary>
        Private Function FnChkRtnDS(ByVal DS As DataSet, ByVal XMLstr As String, Optional ByVal Oprtn As String = "") As String()
            Dim dsFetch As DataSet
            Dim arrFetch(2) As String
            Dim strXMLString As String
            Try
                dsFetch = New DataSet
                ' The request is parsed again only to recover its HDU_PK_ID before dsOM is
                ' replaced.
                objXMLMsg.FuncGetXMLString(XMLstr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)
                Dim strKeyID As String = CStr(dsOM.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID"))
                If DS.Tables.Count > 0 Then
                    If DS.Tables(0).Rows.Count > 0 Then
                        strXMLString = CStr(DS.Tables(0).Rows(0)(0))
                        DS = New DataSet
                        DS = objTTDepr.FnXMLToDS(strXMLString, "")
                        If DS.Tables.Count > 0 Then
                            If DS.Tables(0).Rows.Count > 0 Then
                                dsOM = New DataSet
                                dsOM = DS.Copy
                                dsOM.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID") = strKeyID
                                arrFetch(0) = "-1"
                                ' The checks use the shared strOPRTN, not the Oprtn argument. "M",
                                ' "U" and "H" refresh the record-status values, and only "M" and
                                ' "U" re-derive the task group.
                                If strOPRTN = "M" Or strOPRTN = "U" Or strOPRTN = "H" Then
                                    objDALBSy.FnReturnRecStatusEnt(strUnqID, strLang, strMnuID, strScrMVal, ColnEntVar, strOPRTN, strOprBrID, "N", "N")
                                End If

                                If strOPRTN = "M" Or strOPRTN = "U" Then
                                    dsOM = Me.FnSetTaskGrp(dsOM)
                                End If
                                arrFetch(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                            Else
                                ' The inner XML parsed to an empty table: slot 0 is "0" and the
                                ' current dsOM is returned.
                                arrFetch(0) = "0"
                                arrFetch(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                            End If
                        Else
                            arrFetch(0) = "0"
                            arrFetch(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                        End If
                    End If
                End If
                Return arrFetch
            Catch
                Throw
            End Try
        End Function
        ''' <summary>
        ''' Adds a string column named ItmName to the first table and writes ItmVal into every row,
        ''' unless ItmVal is empty. For example ("APPROVE","Y") on a three-row table sets all three
        ''' rows. Adding a column name that already exists throws a duplicate-name exception. It has
        ''' no return type, and callers ignore the result.
        ''' </summary>
        Private Function FnAssignToDS(ByRef DSet As DataSet, ByVal ItmName As String, ByVal ItmVal As String)
            Try
                DSet.Tables(0).Columns.Add(ItmName, System.Type.GetType("System.String"))
                Dim iLoop As Integer
                For iLoop = 0 To DSet.Tables(0).Rows.Count - 1
                    If ItmVal <> "" Then DSet.Tables(0).Rows(iLoop)(ItmName) = ItmVal.ToString
                Next
            Catch
                Throw
            End Try
        End Function
        ''' <summary>
        ''' Files the record in the pending store and normalises the result to "-1" success or "0"
        ''' failure. "MC" first checks for an entry under its own menu: an existing entry is updated
        ''' with ModBy/ModDt, otherwise it is inserted as below. A non-empty ParentMnuId stores
        ''' ParentXML under the parent menu before the record's own XML goes under strMnuID.
        ''' </summary>
        Private Function FnSetUnAuthorize(ByVal Xmlstr As String, ByVal UnqID As String, ByVal Oprtn As String, ByVal OprBrID As String, Optional ByVal ModDt As String = "", Optional ByVal ModBy As String = "") As String()
            Dim arrProc(2), arrRet(2) As String
            Try
                With objUnAuth
                    ' The pending-store component is initialised before its fetch and insert calls
                    ' in this method.
                    .FuncInitComp()
                    If Oprtn = "MC" Then
                        arrProc = .FnFetchFrmUnAuth(UnqID, strMnuID, strScrMVal, OprBrID)
                        If arrProc(0) = "0" Then
                            If Not (ParentMnuId = "") Then
                                arrProc = objUnAuth.FnFetchFrmUnAuth(UnqID, ParentMnuId, strScrMVal, OprBrID)
                                If arrProc(0) = "0" Then
                                    ' The parent entry gets ParentXML, not Xmlstr, so callers must
                                    ' set ParentXML before a save that has a parent menu.
                                    arrProc = objUnAuth.FnInsertUnAuth(UnqID, ParentMnuId, strScrMVal, OprBrID, strDispFld, strUsrID, strLogDt, ParentXML)
                                    If arrProc(0) = "-1" Then
                                        arrProc = objUnAuth.FnInsertUnAuth(UnqID, strMnuID, strScrMVal, OprBrID, strDispFld, strUsrID, strLogDt, Xmlstr)
                                        If Not arrProc(0) = "-1" Then
                                            arrProc(0) = "0"
                                        End If
                                    Else
                                        ' A parent entry that could not be created leaves the
                                        ' child unfiled and reports "0".
                                        arrProc(0) = "0" ' this is alre sent to grid and approved
                                    End If
                                Else
                                    arrProc = objUnAuth.FnInsertUnAuth(UnqID, strMnuID, strScrMVal, OprBrID, strDispFld, strUsrID, strLogDt, Xmlstr)
                                    If Not arrProc(0) = "-1" Then
                                        arrProc(0) = "0"
                                    End If
                                End If
                            Else
                                arrProc = objUnAuth.FnInsertUnAuth(UnqID, strMnuID, strScrMVal, OprBrID, strDispFld, strUsrID, strLogDt, Xmlstr)
                                If Not arrProc(0) = "-1" Then
                                    arrProc(0) = "0"
                                End If
                            End If
                        Else
                            ' An existing own-menu entry is updated in place with the new XML and
                            ' modification stamps instead of being inserted again.
                            arrProc = objUnAuth.FnUpdateUnAuth(UnqID, strMnuID, strScrMVal, OprBrID, strDispFld, Xmlstr, ModBy, ModDt)
                        End If
                    Else
                        If Not (ParentMnuId = "") Then
                            arrProc = objUnAuth.FnFetchFrmUnAuth(UnqID, ParentMnuId, strScrMVal, OprBrID)
                            If arrProc(0) = "0" Then
                                arrProc = objUnAuth.FnInsertUnAuth(UnqID, ParentMnuId, strScrMVal, OprBrID, strDispFld, strUsrID, strLogDt, ParentXML)
                                If arrProc(0) = "-1" Then
                                    arrProc = objUnAuth.FnInsertUnAuth(UnqID, strMnuID, strScrMVal, OprBrID, strDispFld, strUsrID, strLogDt, Xmlstr)
                                    If Not arrProc(0) = "-1" Then
                                        arrProc(0) = "0"
                                    End If
                                Else
                                    arrProc(0) = "0"
                                End If
                            Else
                                arrProc = objUnAuth.FnInsertUnAuth(UnqID, strMnuID, strScrMVal, OprBrID, strDispFld, strUsrID, strLogDt, Xmlstr)
                                If Not arrProc(0) = "-1" Then
                                    arrProc(0) = "0"
                                End If
                            End If
                        Else
                            arrProc = objUnAuth.FnInsertUnAuth(UnqID, strMnuID, strScrMVal, OprBrID, strDispFld, strUsrID, strLogDt, Xmlstr)
                            If Not arrProc(0) = "-1" Then
                                arrProc(0) = "0"
                            End If
                        End If
                    End If
                End With
                Return arrProc
            Catch
                Throw
            End Try

        End Function


        ''' <summary>
        ''' Approves the pending record inside one ReadCommitted transaction. The pending store
        ''' approves it, the stored screen XML is unwrapped, the approval columns are added, the
        ''' account status is updated, and the pending entry is deleted. The commit happens only if
        ''' the final status is "-1", with P003 reported on full success and E002 on a failed step.
        ''' </summary>
        Private Function FnApprove(ByVal Xmlstr As String, ByVal AllowOverride As Boolean) As String()
            Dim dsTemp As DataSet
            Dim strProcErrOutput() As String
            Dim arrValues(2) As String
            Dim arrVarRet(2) As String
            Dim dsAcct As DataSet
            Dim dsAppr As DataSet
            Dim strMsgID As String
            Dim blnReqd As Boolean
            Try
                dsAppr = New DataSet
                dsAcct = New DataSet
                dsTemp = New DataSet
                arrValues = New String(2) {}
                arrVarRet = New String(2) {}
                objXMLMsg.FuncGetXMLString(Xmlstr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)
                objTxn.FuncBeginTransaction(strUnqID, TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.ReadCommitted)
                strTxnFlg = "Y"
                With objUnAuth
                    arrVarRet = .FnApprove(strUnqID, strMnuID, strScrMVal, strOprBrID, strUsrID, strLogDt)
                    If arrVarRet(0) = "1" Then       'The Return value of Function FnApprove is 1 then Approval is Success
                        arrVarRet(0) = "-1"
                        ' The approval reply is a row whose first cell holds the stored screen XML
                        ' and whose other cells are approval attributes. dsOM is replaced by the
                        ' stored data, so the response shows the approved record.
                        dsAppr = objTTDepr.FnXMLToDS(arrVarRet(1), "")   ' Convert the Unauthorised XML to the Dataset
                        dsAcct = objTTDepr.FnXMLToDS(CStr(dsAppr.Tables(0).Rows(0)(0)), "")
                        dsOM = dsAcct.Copy
                        dsTemp = dsAcct.Copy
                        dsTemp.Tables.Remove("TBLCONTROLDEF")
                        ' Starts at 1 to skip the XML cell. If the row were [XML, LSTAPPRVDBY,
                        ' LSTAPPRVDDT], i would run 1 to 2 and add those two columns to the first
                        ' table of dsTemp.
                        For i As Integer = 1 To dsAppr.Tables(0).Columns.Count - 1
                            Me.FnAssignToDS(dsTemp, dsAppr.Tables(0).Columns(i).ToString, CStr(dsAppr.Tables(0).Rows(0)(i)))
                        Next
                        arrVarRet = objDAL.FnChngAcctStatus_UPD(objXMLMsg.FuncSetXMLString(ColnEntVar, dsTemp, StrErrMsg), CStr(AllowOverride))
                        StrErrMsg = arrVarRet(1)
                        If arrVarRet(0) = "-1" Then
                            ' The pending entry is removed only after the update succeeds. A
                            ' failed delete turns the message into E002, while the status from the
                            ' delete still decides the commit.
                            arrVarRet = objUnAuth.FnDeleteUnAuth(strUnqID, strMnuID, strScrMVal, strOprBrID)
                            If arrVarRet(0) = "-1" Then
                                strMsgID = "P003"
                            Else
                                strMsgID = "E002"
                            End If
                        Else
                            strMsgID = "E002"
                        End If
                    ElseIf arrVarRet(0) = "2" Then    '2 - Record Not Found
                        strMsgID = "P014"
                        arrVarRet(0) = "-1" 'alre inside rejected state so returning true to die.
                    ElseIf arrVarRet(0) = "3" Then    '3 - Record Already Deleted
                        ' Codes "3" to "5" keep their non "-1" status, so the transaction is
                        ' rolled back and only the message is returned.
                        strMsgID = "P007"
                    ElseIf arrVarRet(0) = "4" Then    '4 - Record Not Sent For Approval
                        strMsgID = "V040"
                    ElseIf arrVarRet(0) = "5" Then    '5 - Record Already Approved
                        strMsgID = "P008"
                    End If
                End With
                ' Exactly one process message is appended, chosen by whichever code branch ran
                ' above.
                StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, strMsgID, "PROCESS", objTTDepr.FNReadResource(strMsgID, strLang, "MSG"), "")

                If arrVarRet(0) = "-1" Then
                    arrValues(0) = "-1"
                    objTxn.FuncCommitTransaction(strUnqID)
                Else
                    arrValues(0) = "0"
                    objTxn.FuncRollbackTransaction(strUnqID)
                End If
                arrValues(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)

                Return arrValues
            Catch
                If strTxnFlg = "Y" Then
                    objTxn.FuncRollbackTransaction(strUnqID)
                End If
                Throw
            End Try

        End Function

        ''' <summary>
        ''' Rejects the pending record in one ReadCommitted transaction. The pending store is told
        ''' first, and any reply other than "0" triggers the account-status update with the incoming
        ''' data minus TBLCONTROLDEF. A final "-1" commits with P004, anything else rolls back with
        ''' E002.
        ''' </summary>
        Private Function FnReject(ByVal Xmlstr As String, ByVal AllowOverride As Boolean) As String()
            Dim dsTemp As DataSet
            Dim arrValues(2) As String
            Try
                arrValues = New String(2) {}
                dsTemp = New DataSet
                objXMLMsg.FuncGetXMLString(Xmlstr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)
                ' The trimmed copy is taken before the transaction starts. dsOM stays intact for
                ' the response XML.
                dsTemp = dsOM.Copy
                dsTemp.Tables.Remove("TBLCONTROLDEF")
                objTxn.FuncBeginTransaction(strUnqID, TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.ReadCommitted)
                strTxnFlg = "Y"
                arrValues = objUnAuth.FnReject(strUnqID, strMnuID, strScrMVal, strOprBrID)
                If arrValues(0) <> "0" Then       'Rejected in Unauthorise, so update the record
                    arrValues = objDAL.FnChngAcctStatus_UPD(objXMLMsg.FuncSetXMLString(ColnEntVar, dsTemp, StrErrMsg), CStr(AllowOverride))
                    StrErrMsg = arrValues(1)
                End If
                If arrValues(0) = "-1" Then       'Rejection Success
                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P004", "PROCESS", objTTDepr.FNReadResource("P004", strLang, "MSG"), "")
                    objTxn.FuncCommitTransaction(strUnqID)
                Else
                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "E002", "Error", objTTDepr.FNReadResource("E002", strLang, "MSG"), "")
                    objTxn.FuncRollbackTransaction(strUnqID)
                End If
                arrValues(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                Return arrValues
            Catch
                If strTxnFlg = "Y" Then
                    objTxn.FuncRollbackTransaction(strUnqID)
                End If
                Throw
            End Try
        End Function

        ''' <summary>
        ''' The parameter shadows the dsOM field, so callers must assign the return value, which is
        ''' the same instance modified. The first row's AcctStatus picks the task name and stamps
        ''' the business date on the matching date column. The checks run in order, so an "Open"
        ''' account that is also frozen gets SelAccOpen.
        ''' </summary>
        Private Function FnSetTaskGrp(ByVal dsOM As DataSet) As DataSet
            Try
                If dsOM.Tables("INT_tAcctMst").Rows(0)("AcctStatus") = "Open" Then
                    objBSyGen.FnChngEntColValues(ColnEntVar, "evTASKNAME", "SelAccOpen")
                    dsOM.Tables("INT_tAcctMst").Rows(0)("AcctOpenDt") = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBusnsDt")
                ElseIf dsOM.Tables("INT_tAcctMst").Rows(0)("AcctStatus") = "Closed" Then
                    objBSyGen.FnChngEntColValues(ColnEntVar, "evTASKNAME", "SelAccClosed")
                    dsOM.Tables("INT_tAcctMst").Rows(0)("AcctCloseDt") = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBusnsDt")
                ElseIf dsOM.Tables("INT_tAcctMst").Rows(0)("AcctStatus") = "" And dsOM.Tables("INT_tAcctMst").Rows(0)("Freezed") = "Y" Then
                    objBSyGen.FnChngEntColValues(ColnEntVar, "evTASKNAME", "ChkFreeze")
                    dsOM.Tables("INT_tAcctMst").Rows(0)("FreezedDt") = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBusnsDt")
                Else
                    ' Any other status, including a frozen flag other than "Y", gets the default
                    ' task and no date stamp.
                    objBSyGen.FnChngEntColValues(ColnEntVar, "evTASKNAME", "SelAccDefault")
                End If
                Return dsOM
            Catch
                Throw
            End Try
        End Function

#End Region
#Region "Function to assign the Description field in the fee type level"
        ''' <summary>
        ''' Fills the description columns DBrID and DPrdID of the account row from a lookup by BrID
        ''' and PrdID. Table 0 of the reply supplies BrName and table 1 supplies PrdDesc. It relies
        ''' on strUnqID, strTName and dsOM left by an earlier entry point, and returns Nothing
        ''' because it has no return type.
        ''' </summary>
        Private Function FnAssignDescrFlds()
            Try

                Dim arrDesc() As String
                Dim dsDescFlds As New DataSet
                arrDesc = objDAL.FnGetDescFld(strUnqID, CStr(dsOM.Tables(strTName).Rows(0)("BrID")), CStr(dsOM.Tables(strTName).Rows(0)("PrdID")), "")
                ' Only a "-1" reply updates the row. Any other reply leaves the description
                ' columns unchanged without a message.
                If arrDesc(0) = "-1" Then
                    dsDescFlds = objTTDepr.FnXMLToDS(arrDesc(1), "")
                    dsOM.Tables(strTName).Rows(0)("DBrID") = dsDescFlds.Tables(0).Rows(0)("BrName") 'Assign the Branch Name in Branch Level
                    dsOM.Tables(strTName).Rows(0)("DPrdID") = dsDescFlds.Tables(1).Rows(0)("PrdDesc") 'Assign the Product Name in Product Level 
                End If
            Catch ex As Exception
                Throw
            End Try
        End Function
#End Region
    End Class
End Namespace
