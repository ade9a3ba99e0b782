Imports WELNONOFRW.FRW.TTSeqCreator

Namespace OM_INTACCTS
Public Class OM_Educationlon
    ''' <summary>
    ''' Sequence generator that FnGetAutoNum asks for the next serial number.
    ''' </summary>
    Dim objseq As New DAComCon_SeqCreator
    Dim objAdds As New DAL_Address
    ''' <summary>
    ''' Reads ev* values out of ColnEntVar with FnRtnEntColValue and writes them back with
    ''' FnChngEntColValues.
    ''' </summary>
    Private objBSyGen As New WELNONO.WELNONOGEN.clsWELNONOGEN
    Private objDALBSy As New WELNONO.DAL_WELNONO.clsWELNONO
    ''' <summary>
    ''' Receives the caption and schema before each entry operation; FnConfirm and FnView call its
    ''' FnKeyFiledValdtion.
    ''' </summary>
    Private objBL As New WELNONO.INTACCTS.BL.BL_ChngAcctStatus
    ''' <summary>
    ''' Loan and account-status data access; every call receives strUnqID, the same key under which
    ''' objTxn opens the connection.
    ''' </summary>
    Private objDAL As New WELNONO.INTACCTS.DAL.DAL_Educationlon
    ''' <summary>
    ''' Connection and transaction handler keyed by strUnqID: open, begin, commit, rollback and
    ''' close all pass that key.
    ''' </summary>
    Private objTxn As New TTDataAccess.FRW.TTDataAccess.DAComCon
    ''' <summary>
    ''' Converts request XML into ColnEntVar, dsOM and StrErrMsg and back; FuncAppendMessage adds a
    ''' numbered message to the accumulated text.
    ''' </summary>
    Private objXMLMsg As New WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage
    ''' <summary>
    ''' Supplies the connection string that each database entry method reads again.
    ''' </summary>
    Private objBConfg As New WELNONOFRW.FRW.CBS_Config.CBS_Config
    Private objSeqGen As New WELNONOFRW.FRW.TTSeqCreator.DAComCon_SeqCreator
    ''' <summary>
    ''' Store reached through FnGETUnAuth, FnFetchFrmUnAuth, FnInsertUnAuth, FnUpdateUnAuth,
    ''' FnApprove, FnReject and FnDeleteUnAuth; entries are named by menu id, key value and branch,
    ''' or by HDU_PK_ID.
    ''' </summary>
    Private objUnAuth As New WELNONOFRW.FRW.TTUnAuthorized.TTUnAuthorized
    ''' <summary>
    ''' objTTDepr and objTDll are two instances of StrManip used interchangeably for XML/DataSet
    ''' conversion and resource text.
    ''' </summary>
    Private objTTDepr As New WELNONOFRW.FRW.TTDeveloper.StrManip
    Private objTDll As New WELNONOFRW.FRW.TTDeveloper.StrManip
    ''' <summary>
    ''' Drafts store: FnFetchHDU reads a draft for G and FnSetAcctStat deletes one for GC.
    ''' </summary>
    Private objDrafts As New WELNONOFRW.FRW.TTDraft.DAL_Draft

    ''' <summary>
    ''' Working dataset; each entry parse and several helpers replace it, so its contents always
    ''' reflect the last call that touched it.
    ''' </summary>
    Private dsOM As DataSet
    ''' <summary>
    ''' Environment values keyed by ev* names; serialised with dsOM into every reply.
    ''' </summary>
    Private ColnEntVar() As Collection
    ''' <summary>
    ''' Default language until an entry method overwrites it with evUsrBrwLang; it picks the
    ''' language of every resource message.
    ''' </summary>
    Private strLang As String = "en-US"
    Private strTxnFlg As String
    ''' <summary>
    ''' Key taken from TBLCONTROLDEF.HDU_PK_ID by FnFetchHDU and FnSetAcctStat; FnChkRtnDS uses a
    ''' local of the same name instead.
    ''' </summary>
    Private strKeyID As String
    ''' <summary>
    ''' Key value passed to the pending store by the helpers that read, insert, approve or reject
    ''' entries.
    ''' </summary>
    Private strScrMVal As String
    Private strConn As String
    ''' <summary>
    ''' Accumulated message text; FuncAppendMessage adds to it and several update calls replace it
    ''' outright with their slot 1.
    ''' </summary>
    Private StrErrMsg As String
    Private XMLSchema As String
    ''' <summary>
    ''' Status pair used by FnSetToDB and FnDeleteFrmDB; FnFetchFrmDB declares a local of the same
    ''' name that hides it.
    ''' </summary>
    Private strLclRet(2) As String
    Private strScrID As String
    Private strUsrID As String
    ''' <summary>
    ''' Operation tag; private helpers branch on the value left here by the last entry call.
    ''' </summary>
    Private strOPRTN As String
    Private strMnuID As String
    Private strLogDt As String
    Private strLogDtTime As String
    ''' <summary>
    ''' Connection and transaction key built from user, menu and date-time values by every entry
    ''' method.
    ''' </summary>
    Private strUnqID As String
    ''' <summary>
    ''' Set to "INT_tAcctMst" by the database entry methods and used as a table name by
    ''' FnFetchDetls, FnFetchHDU and FnAssignDescrFlds.
    ''' </summary>
    Private strTName As String
    Private strBrId As String
    Private strXML As String
    Private XMLCaption As String
    Private xmlDoc As New Xml.XmlDocument
    ''' <summary>
    ''' Operator branch read from evBrID; passed to branch checks and pending-store calls.
    ''' </summary>
    Private strOprBrID As String
    ''' <summary>
    ''' Display value passed by FnSetUnAuthorize to every pending-store insert and update.
    ''' </summary>
    Private strDispFld As String
    ''' <summary>
    ''' When not empty, pending-store inserts first create an entry under this menu; FnSetToDB
    ''' overwrites it with evScrId.
    ''' </summary>
    Private _ParentMnuId As String
    Private _ParentScrId As String
    ''' <summary>
    ''' Payload stored in the parent-menu entry that FnSetUnAuthorize creates.
    ''' </summary>
    Private _ParentXML As String

    ''' <summary>
    ''' Schema passed to every FuncGetXMLString parse and forwarded to objBL.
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
    ''' Caption forwarded to objBL before each database entry operation.
    ''' </summary>
    Public Property ScrXmlCaption() As String
        Get
            Return XMLCaption
        End Get
        Set(ByVal Value As String)
            XMLCaption = Value
        End Set
    End Property

    Public Property ParentScrId() As String
        Get
            Return _ParentScrId
        End Get
        Set(ByVal value As String)
            _ParentScrId = value
        End Set
    End Property

    ''' <summary>
    ''' Read by FnSetUnAuthorize and FnSetToDB to decide whether a parent-menu entry is written
    ''' first.
    ''' </summary>
    Public Property ParentMnuId() As String
        Get
            Return _ParentMnuId
        End Get
        Set(ByVal value As String)
            _ParentMnuId = value
        End Set
    End Property

    ''' <summary>
    ''' XML stored as the parent-menu entry when one is created.
    ''' </summary>
    Public Property ParentXML() As String
        Get
            Return _ParentXML
        End Get
        Set(ByVal value As String)
            _ParentXML = value
        End Set
    End Property

    ''' <summary>
    ''' Returns the Value column of the first row the sequence generator sends back for strPurpose,
    ''' after turning its XML reply into a DataSet. The function declares no type, so it returns
    ''' Object, and when the reply has no rows the result is Nothing.
    ''' </summary>
    Private Function FnGetAutoNum(ByVal strUnqID As String, ByVal strPurpose As String)
        Try
            Dim DtSet As New DataSet
            Dim DsSet As New DataSet
            Dim strRef As String
            ' Clears the shared strBrId field, so the sequence is requested with an empty branch
            ' and strBrId stays empty until an entry method reads evBrId again.
            strBrId = ""
            DtSet = objTTDepr.FnXMLToDS(objseq.GetNextValue(strUnqID, strPurpose, strBrId))
            ' Only the first row is read; extra rows are ignored.
            If DtSet.Tables(0).Rows.Count > 0 Then
                strRef = DtSet.Tables(0).Rows(0).Item("Value")
                FnGetAutoNum = strRef
            End If

        Catch ex As Exception
            Throw

        Finally
        End Try
    End Function

    ''' <summary>
    ''' Loads data for the screen according to the operation tag: N assigns a new serial number, U
    ''' reloads a stored pending record, and V and M/H/G look up the loan by serial number and copy
    ''' its details into TBLCONTROL. V, M, H and G return from inside their branches; N and U fall
    ''' through to set the task name and serialise dsOM.
    ''' </summary>
    Public Function FnFetchFrmDB(ByVal XMLStr As String, Optional ByVal AllowOverride As Boolean = False) As String()

        Try
            ' This strLclRet is a local that hides the field, so nothing stored in it here reaches
            ' FnSetToDB or FnDeleteFrmDB.
            Dim retArr(2), strLclRet(2) As String
            Dim strId, strId1, strSLNo As String
            objXMLMsg.FuncGetXMLString(XMLStr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)
            ' Every entry method repeats these reads because the helpers and later calls use the
            ' fields, not the collection.
            strScrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evScrId")
            strUsrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evUsrId")
            strOPRTN = objBSyGen.FnRtnEntColValue(ColnEntVar, "evOprtnTag")
            strMnuID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evMnuId")
            strLogDt = objBSyGen.FnRtnEntColValue(ColnEntVar, "evLogDt")
            strLogDtTime = objBSyGen.FnRtnEntColValue(ColnEntVar, "evDateTime")
            strOprBrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBrID")
            strLang = objBSyGen.FnRtnEntColValue(ColnEntVar, "evUsrBrwLang")
            strBrId = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBrId")
            ' Plain concatenation: user "U1", menu "M5" and date-time "T9" give "U1M5T9"; this
            ' string keys the connection and every data-access call.
            strUnqID = strUsrID & strMnuID & strLogDtTime
            strConn = objBConfg.GetCnStr
            ' objBL gets the current caption and schema before any work, because FnConfirm and
            ' FnView later call its validation.
            objBL.ScrXmlCaption = XMLCaption
            objBL.ScrXmlSchema = XMLSchema

            ' Opened before the Select; every exit, including the early Returns inside branches,
            ' passes through Finally, which closes it.
            objTxn.FuncCreateConnection(strUnqID, strConn)
            strTName = "INT_tAcctMst"
            ' The serial number is captured before the N branch overwrites Slno, so the V and
            ' M/H/G lookups use the value the request carried.
            strSLNo = dsOM.Tables("TBLCONTROL").Rows(0).Item("Slno")
            Select Case strOPRTN
                Case "N"
                    ' For a new record the serial number comes from the ElnSno sequence and
                    ' replaces the request's Slno in the row sent back.
                    dsOM.Tables("TBLCONTROL").Rows(0).Item("Slno") = FnGetAutoNum(strUnqID, "ElnSno")
                    retArr(0) = "-1"
                Case "U"
                    Dim strOldVal As String
                    ' The pending entry is found by HDU_PK_ID; TBLCONTROLDEF must exist with a row
                    ' or this read throws.
                    strOldVal = dsOM.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID")
                    Dim retArr2() As String
                    retArr2 = objUnAuth.FnGETUnAuth(strUnqID, strOldVal)
                    If retArr2(0) = "-1" Then
                        ' The stored reply wraps the record: the first parse yields a table whose
                        ' first cell holds the record XML, and the second parse turns that cell
                        ' into the new dsOM, replacing the request data entirely.
                        dsOM = objTTDepr.FnXMLToDS(retArr2(1))
                        dsOM = objTTDepr.FnXMLToDS(dsOM.Tables(0).Rows(0).Item(0))
                        retArr(0) = "-1"
                    Else
                        ' Not found: V017 is appended and slot 0 becomes "0", but the request
                        ' dataset is still echoed back.
                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "V017", "PROCESS", objTTDepr.FNReadResource("V017", strLang, "MSG"))
                        retArr(0) = "0"
                    End If

                Case "V"
                    Dim EduDrRef As String

                    Dim ds1, ds2 As New DataSet
                    Dim ds3, ds4, ds5 As New DataSet

                    ' "0" means the serial number is unknown and leads to P019 below, "-1" leads
                    ' to the fetch; for any other value strLclRet(0) stays Nothing and the method
                    ' ends in the "-1" branch with dsOM unchanged.
                    EduDrRef = objDAL.FnIDCheckEduLoan(strUnqID, strSLNo, strId)

                    If EduDrRef = "0" Then
                        strLclRet(0) = "0"
                    End If
                    If EduDrRef = "-1" Then

                        ' Loan details come back as XML in slot 1; on "-1" the first row of the
                        ' first table is copied field by field into TBLCONTROL.
                        strLclRet = objDAL.FnFtchEduAid(strUnqID, strSLNo)
                        If strLclRet(0) = "-1" Then
                            Dim dsB As New DataSet
                            Dim dsC As New DataSet
                            Dim dsH As New DataSet
                            dsH = objTDll.FnXMLToDS(strLclRet(1))
                            Dim dTblTest As New DataTable("TBLCONTROL")

                            Dim drw As DataRow
                            ' Only the listed columns are copied, and every other TBLCONTROL
                            ' column keeps the request's value. Each name must exist in both
                            ' tables or Item throws, and the exception reaches the caller after
                            ' the connection is closed.
                            drw = dsOM.Tables("TBLCONTROL").Rows(0)
                            drw.Item("DtReceipt") = dsH.Tables(0).Rows(0).Item("DtReceipt")
                            drw.Item("studname") = dsH.Tables(0).Rows(0).Item("studname")

                            drw.Item("Course") = dsH.Tables(0).Rows(0).Item("Course")
                            drw.Item("OthCourse") = dsH.Tables(0).Rows(0).Item("OthCourse")
                            drw.Item("Institname") = dsH.Tables(0).Rows(0).Item("Institname")
                            drw.Item("AcadYear") = dsH.Tables(0).Rows(0).Item("AcadYear")
                            drw.Item("ReqAmount") = dsH.Tables(0).Rows(0).Item("ReqAmount")
                            drw.Item("SanctionAmt") = dsH.Tables(0).Rows(0).Item("SanctionAmt")
                            drw.Item("SancDt") = dsH.Tables(0).Rows(0).Item("SancDt")

                            drw.Item("Branch") = dsH.Tables(0).Rows(0).Item("Branch")
                            drw.Item("WheRejected") = dsH.Tables(0).Rows(0).Item("WheRejected")

                            drw.Item("Remarks") = dsH.Tables(0).Rows(0).Item("Remarks")
                            drw = Nothing

                        Else
                            ' The fetch failed after the existence check passed: V017 is reported
                            ' with status "1" and the method returns at once.
                            StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "V017", "VALIDATION", objTDll.FNReadResource("V017", strLang, "MSG"))
                            strLclRet(0) = "1"
                            strLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                            Return strLclRet

                        End If

                    End If
                    ' Only strLclRet(0) = "0", set when the loan was not found, produces P019 with
                    ' status "1"; every other value returns "-1" with the filled dataset.
                    If strLclRet(0) = "0" Then
                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P019", "VALIDATION", objTDll.FNReadResource("P019", strLang, "MSG"))
                        strLclRet(0) = "1"
                        strLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                        Return strLclRet
                    Else
                        strLclRet(0) = "-1"
                        strLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                        Return strLclRet
                    End If

                ' M, H and G share one path: FnWhterFrModifyEduLoan must answer "-1" before
                ' details are fetched; any other answer gives V194 with status "0".
                Case "M", "H", "G"
                    Dim AcctExist As String
                    AcctExist = objDAL.FnWhterFrModifyEduLoan(strUnqID, strSLNo, strId1)

                    If AcctExist = "-1" Then

                        ' Same copy as in the V branch. A fetch result of "0" gives V017 with
                        ' status "1"; any other value returns "-1", even when the copy was
                        ' skipped.
                        strLclRet = objDAL.FnFtchEduAid(strUnqID, strSLNo)
                        If strLclRet(0) = "-1" Then
                            Dim dsB As New DataSet
                            Dim dsC As New DataSet
                            Dim dsH As New DataSet
                            dsH = objTDll.FnXMLToDS(strLclRet(1))
                            Dim drw As DataRow
                            drw = dsOM.Tables("TBLCONTROL").Rows(0)
                            drw.Item("DtReceipt") = dsH.Tables(0).Rows(0).Item("DtReceipt")
                            drw.Item("studname") = dsH.Tables(0).Rows(0).Item("studname")

                            drw.Item("Course") = dsH.Tables(0).Rows(0).Item("Course")
                            drw.Item("OthCourse") = dsH.Tables(0).Rows(0).Item("OthCourse")
                            drw.Item("Institname") = dsH.Tables(0).Rows(0).Item("Institname")
                            drw.Item("AcadYear") = dsH.Tables(0).Rows(0).Item("AcadYear")
                            drw.Item("ReqAmount") = dsH.Tables(0).Rows(0).Item("ReqAmount")
                            drw.Item("SanctionAmt") = dsH.Tables(0).Rows(0).Item("SanctionAmt")
                            drw.Item("SancDt") = dsH.Tables(0).Rows(0).Item("SancDt")

                            drw.Item("Branch") = dsH.Tables(0).Rows(0).Item("Branch")
                            drw.Item("WheRejected") = dsH.Tables(0).Rows(0).Item("WheRejected")

                            drw.Item("Remarks") = dsH.Tables(0).Rows(0).Item("Remarks")
                            drw = Nothing

                        End If
                        If strLclRet(0) = "0" Then
                            StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "V017", "VALIDATION", objTDll.FNReadResource("V017", strLang, "MSG"))
                            strLclRet(0) = "1"
                            strLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                            Return strLclRet
                        Else
                            strLclRet(0) = "-1"
                            strLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                            Return strLclRet
                        End If
                    Else
                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "V194", "VALIDATION", objTTDepr.FNReadResource("V194", strLang, "MSG"))
                        retArr(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                        retArr(0) = "0"
                        Return retArr
                    End If


            End Select

            ' Reached by N, U and tags not handled above; ChkLstBoxLoad is written as the task
            ' name before serialising, and for unhandled tags slot 0 stays Nothing.
            objBSyGen.FnChngEntColValues(ColnEntVar, "evTaskName", "ChkLstBoxLoad")
            retArr(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
            Return retArr
        Catch ex As Exception
            Throw
        Finally
            objTxn.FuncCloseConnection(strUnqID)
        End Try

    End Function

    ''' <summary>
    ''' Persists the screen by operation tag: NC and GC insert the loan, A approves through the
    ''' pending store and then the loan, R rejects, MC records a pending entry and updates the loan,
    ''' and U reloads a pending record. Each write branch appends a process message and commits, or
    ''' appends E001 and rolls back, on the connection keyed by strUnqID.
    ''' </summary>
    Public Function FnSetToDB(ByVal XMLStr As String, ByVal AllowOverride As Boolean) As String()
        Try
            Dim retArr(2) As String
            Dim strId, strStatus, StrFN1, strFn2, strSLNo As String
            ' This local hides the field; it first receives evLogDt and is later replaced by
            ' evBusnsDt, so every date passed on in this method is the business date.
            Dim strLogDt As String
            objXMLMsg.FuncGetXMLString(XMLStr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)
            strScrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evScrId")
            strUsrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evUsrId")
            strOPRTN = objBSyGen.FnRtnEntColValue(ColnEntVar, "evOprtnTag")
            strMnuID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evMnuId")
            strLogDt = objBSyGen.FnRtnEntColValue(ColnEntVar, "evLogDt")
            strBrId = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBrId")
            strLogDtTime = objBSyGen.FnRtnEntColValue(ColnEntVar, "evDateTime")
            strLang = objBSyGen.FnRtnEntColValue(ColnEntVar, "evUsrBrwLang")
            strOprBrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBrID")
            strUnqID = strUsrID & strMnuID & strLogDtTime
            strConn = objBConfg.GetCnStr

            objTxn.FuncCreateConnection(strUnqID, strConn)
            strTName = "INT_tAcctMst"
            ' strSLNo, strFn2 and strId all read the same column, because DataTable column lookup
            ' ignores case unless two columns differ only by case.
            strSLNo = dsOM.Tables("TBLCONTROL").Rows(0).Item("Slno")
            strFn2 = dsOM.Tables("TBLCONTROL").Rows(0).Item("SLNo")
            StrFN1 = dsOM.Tables(0).TableName
            ' The screen id from evScrId overwrites _ParentMnuId, so a value set through
            ' ParentMnuId is replaced here, and the parent-entry steps below run whenever evScrId
            ' is not empty.
            _ParentMnuId = objBSyGen.FnRtnEntColValue(ColnEntVar, "evScrId")
            strId = dsOM.Tables("TBLCONTROL").Rows(0).Item("SLNo")
            strLogDt = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBusnsDt")
            strUsrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evUsrId")

            objBL.ScrXmlCaption = XMLCaption
            objBL.ScrXmlSchema = XMLSchema
            Select Case strOPRTN
                ' NC and GC: the whole dataset is serialised as strData, the branch is checked, an
                ' optional parent entry is written, then FnInsertEduAid stores the record.
                Case "NC", "GC"

                    Dim strData As String
                    strData = objTDll.FnDSToXML(dsOM)
                    Dim strAcctNo As String
                    Dim blnStatus As Boolean

                    ' strAcctNo holds the branch column of the first table, which
                    ' bdp_FnIsValidBrId checks together with the operator branch and menu.
                    strAcctNo = dsOM.Tables(0).Rows(0).Item("branch")
                    blnStatus = objDAL.bdp_FnIsValidBrId(strUnqID, strAcctNo, strOprBrID, strMnuID)
                    If blnStatus = True Then

                        If Not Me._ParentMnuId = "" Then
                            Dim strDtls() As String
                            ' With a parent menu, its entry is looked up by that menu, serial
                            ' number and operator branch, and a new entry holding this dataset is
                            ' inserted only when the lookup answers "0".
                            strDtls = objUnAuth.FnFetchFrmUnAuth(strUnqID, Me._ParentMnuId, strFn2, strOprBrID)
                            If strDtls(0) = "0" Then
                                strDtls = objUnAuth.FnInsertUnAuth(strUnqID, Me._ParentMnuId, strFn2, strOprBrID, strId, strUsrID, strLogDt, strData)
                            End If
                        End If
                        strLclRet = objDAL.FnInsertEduAid(strUnqID, strSLNo, strData)
                        ' In this branch a DAL answer of "-1" leads to status "0", E001 and
                        ' rollback; any other answer gives status "-1", P006 and commit.
                        If strLclRet(0) = "-1" Then
                            retArr(0) = "0"
                            StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "E001", "Error", objTDll.FNReadResource("E001", strLang, "MSG"))
                            objTxn.FuncRollbackTransaction(strUnqID)
                        Else
                            retArr(0) = "-1"
                            StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P006", "Process", objTDll.FNReadResource("P006", strLang, "MSG"))
                            objTxn.FuncCommitTransaction(strUnqID)

                        End If
                    Else
                        ' Branch check failed: only the field strLclRet is marked, retArr(0) stays
                        ' Nothing, and the reply carries V012 with no commit or rollback.
                        strLclRet(0) = "0"
                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "V012", "Validation", objTDll.FNReadResource("V012", strLang, "MSG"))

                    End If

                    retArr(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                    Return retArr

                Case "A"

                    Dim strData As String
                    Dim strMsgNo As String
                    strData = objTDll.FnDSToXML(dsOM)
                    ' A fresh pending-store object and StrManip instance are created here instead
                    ' of using the shared fields.
                    Dim objUnApr As New WELNONOFRW.FRW.TTUnAuthorized.TTUnAuthorized
                    Dim DS9 As New DataSet
                    Dim objFWDS As New WELNONOFRW.FRW.TTDeveloper.StrManip
                    Dim arrStr() As String
                    ' Approval codes: "1" continues to FnApproveEduLoan, while "2" to "5" only
                    ' choose a message (P014, P007, V040, P008) and report status "0" without
                    ' touching the loan.
                    arrStr = objUnApr.FnApprove(strUnqID, strMnuID, strFn2, strOprBrID, strUsrID, strLogDt)
                    If arrStr(0) = "1" Then
                        strLclRet = objDAL.FnApproveEduLoan(strUnqID, strSLNo, strData)
                        If strLclRet(0) = "-1" Then
                            retArr(0) = "0"
                            StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "E001", "Error", objTDll.FNReadResource("E001", strLang, "MSG"))
                            objTxn.FuncRollbackTransaction(strUnqID)
                        Else
                            retArr(0) = "-1"
                            StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P003", "Process", objTDll.FNReadResource("P003", strLang, "MSG"))
                            objTxn.FuncCommitTransaction(strUnqID)
                        End If
                    ElseIf arrStr(0) = "2" Then
                        strMsgNo = "P014"
                    ElseIf arrStr(0) = "3" Then
                        strMsgNo = "P007"
                    ElseIf arrStr(0) = "4" Then
                        strMsgNo = "V040"
                    ElseIf arrStr(0) = "5" Then
                        strMsgNo = "P008"
                    End If
                    ' strMsgNo starts as Nothing, and VB compares Nothing equal to "", so after
                    ' code "1" or an unlisted code no extra message is added; an unlisted code
                    ' also leaves retArr(0) as Nothing.
                    If strMsgNo <> "" Then
                        retArr(0) = "0"
                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, strMsgNo, "Process", objFWDS.FNReadResource(strMsgNo, strLang, "MSG"))
                    End If
                    retArr(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                    Return retArr

                ' Reloads dsOM from the pending entry the same way as FnFetchFrmDB, unwrapping the
                ' stored XML twice.
                Case "U"

                    Dim strKeyId, strResult As String
                    Dim arrUnAuth() As String

                    strKeyId = dsOM.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID")

                    arrUnAuth = objUnAuth.FnGETUnAuth(strUnqID, strKeyId)
                    If arrUnAuth(0) = "-1" Then
                        dsOM = objTTDepr.FnXMLToDS(arrUnAuth(1))
                        dsOM = objTTDepr.FnXMLToDS(dsOM.Tables(0).Rows(0).Item(0))
                        retArr(0) = "-1"
                    Else
                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "V017", "PROCESS", objTTDepr.FNReadResource("V017", strLang, "MSG"))
                        retArr(0) = "0"
                    End If
                ' The serialised dataset goes to FnRejectEduLoan under the same outcome rule as
                ' the other writes: "-1" means E001 and rollback, otherwise P004 and commit.
                Case "R"

                    Dim strData, strResult As String
                    strData = objTDll.FnDSToXML(dsOM)
                    strLclRet = objDAL.FnRejectEduLoan(strUnqID, strSLNo, strData)
                    If strLclRet(0) = "-1" Then
                        retArr(0) = "0"
                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "E001", "Error", objTDll.FNReadResource("E001", strLang, "MSG"))
                        objTxn.FuncRollbackTransaction(strUnqID)
                    Else
                        retArr(0) = "-1"
                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P004", "Process", objTDll.FNReadResource("P004", strLang, "MSG"))
                        objTxn.FuncCommitTransaction(strUnqID)

                    End If
                    retArr(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                    Return retArr

                ' MC: after the branch check, a pending entry is written under the parent menu
                ' first when one is set and none exists, then under this menu, and finally
                ' FnUpEduAid updates the loan.
                Case "MC"

                    Dim strData, strAcctNo, strResult As String
                    Dim blnStatus As Boolean
                    strData = objTDll.FnDSToXML(dsOM)
                    strAcctNo = dsOM.Tables(0).Rows(0).Item("branch")
                    blnStatus = objDAL.bdp_FnIsValidBrId(strUnqID, strAcctNo, strOprBrID, strMnuID)
                    If blnStatus = True Then

                        ' When no parent entry exists it is inserted, and this menu's entry
                        ' follows only if that insert answers "-1"; an existing parent entry leads
                        ' straight to this menu's insert. strResult becomes "0" whenever an insert
                        ' does not answer "-1".
                        If Not Me._ParentMnuId = "" Then
                            strLclRet = objUnAuth.FnFetchFrmUnAuth(strUnqID, Me._ParentMnuId, strFn2, strOprBrID)
                            If strLclRet(0) = "0" Then
                                strLclRet = objUnAuth.FnInsertUnAuth(strUnqID, Me._ParentMnuId, strFn2, strOprBrID, strId, strUsrID, strLogDt, strData)
                                If strLclRet(0) = "-1" Then
                                    strLclRet = objUnAuth.FnInsertUnAuth(strUnqID, strMnuID, strFn2, strOprBrID, strId, strUsrID, strLogDt, strData)
                                    If strLclRet(0) <> "-1" Then
                                        strResult = "0"
                                    End If
                                Else
                                    strResult = "0"
                                End If
                            Else
                                strLclRet = objUnAuth.FnInsertUnAuth(strUnqID, strMnuID, strFn2, strOprBrID, strId, strUsrID, strLogDt, strData)
                                If strLclRet(0) <> "-1" Then
                                    strResult = "0"
                                End If
                            End If
                        Else
                            strLclRet = objUnAuth.FnInsertUnAuth(strUnqID, strMnuID, strFn2, strOprBrID, strId, strUsrID, strLogDt, strData)
                            If strLclRet(0) <> "-1" Then
                                strResult = "0"
                            End If
                        End If

                        ' The loan update runs whatever the pending-store steps answered; its own
                        ' answer alone decides between E001 with rollback on "-1" and P001 with
                        ' commit.
                        strLclRet = objDAL.FnUpEduAid(strUnqID, strSLNo, strData)
                        If strLclRet(0) = "-1" Then
                            retArr(0) = "0"
                            StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "E001", "Error", objTDll.FNReadResource("E001", strLang, "MSG"))
                            objTxn.FuncRollbackTransaction(strUnqID)
                        Else
                            retArr(0) = "-1"
                            StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P001", "Process", objTDll.FNReadResource("P001", strLang, "MSG"))
                            objTxn.FuncCommitTransaction(strUnqID)
                        End If
                        retArr(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                        Return retArr
                    Else
                        ' Invalid branch: V012 with retArr(0) left as Nothing; only the field
                        ' strLclRet is set to "0".
                        strLclRet(0) = "0"

                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "V012", "Validation", objTDll.FNReadResource("V012", strLang, "MSG"))
                        retArr(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                        Return retArr
                    End If

            End Select

        Catch ex As Exception
            Throw
        Finally
            objTxn.FuncCloseConnection(strUnqID)
        End Try

    End Function


    ''' <summary>
    ''' Deletes the loan whose serial number is in TBLCONTROL.Slno. When FnDeleteEduLoan answers
    ''' "-1" it appends E001 and rolls back, otherwise P002 and commit; the request dataset is
    ''' echoed back either way.
    ''' </summary>
    Public Function FnDeleteFrmDB(ByVal XMLStr As String, Optional ByVal AllowOverride As Boolean = False) As String()


        Try
            Dim retArr(2) As String
            Dim strId, StrFN As String
            Dim strLogDt As String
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

            objTxn.FuncCreateConnection(strUnqID, strConn)
            strTName = "INT_tAcctMst"
            ' The operation tag is read but no branch depends on it: every call attempts the
            ' delete.
            strId = dsOM.Tables("TBLCONTROL").Rows(0).Item("Slno")
            Dim strRetXml As String
            strLclRet = objDAL.FnDeleteEduLoan(strUnqID, strId, strRetXml)
            If strLclRet(0) = "-1" Then
                retArr(0) = "0"
                StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "E001", "Error", objTDll.FNReadResource("E001", strLang, "MSG"))
                objTxn.FuncRollbackTransaction(strUnqID)
            Else
                retArr(0) = "-1"

                StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P002", "Process", objTDll.FNReadResource("P002", strLang, "MSG"))
                objTxn.FuncCommitTransaction(strUnqID)

            End If
            retArr(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
            Return retArr
        Catch ex As Exception
            Throw
        Finally
            objTxn.FuncCloseConnection(strUnqID)
        End Try
    End Function


    ''' <summary>
    ''' Handles a screen event by running FnSetTaskGrp on the posted dataset, which sets the task
    ''' name and may stamp a date from the account status; no connection is opened, and the answer
    ''' is "-1" whenever no exception occurs.
    ''' </summary>
    Public Function FnCallFrmUIEvent(ByVal XMLStr As String, ByVal Ctrl As String, _
        ByVal EventName As String, Optional ByVal AllowOverride As Boolean = False) As String()
        Try
            Dim retArr(2) As String
            objXMLMsg.FuncGetXMLString(XMLStr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)
            dsOM = FnSetTaskGrp(dsOM)

            retArr(0) = "-1"
            retArr(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
            Return retArr

        Catch ex As Exception
            Throw

        End Try
    End Function


    ''' <summary>
    ''' Prepares the first page: TBLCONTROL.OprBrID receives the operator branch from evBrID and the
    ''' dataset is sent back with status "-1"; TBLCONTROL needs a row and that column.
    ''' </summary>
    Public Function FnInitPage(ByVal XMLStr As String, _
        Optional ByVal AllowOverride As Boolean = False) As String()

        Try
            Dim retArr(2) As String
            dsOM = New DataSet


            objXMLMsg.FuncGetXMLString(XMLStr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)
            dsOM.Tables("TBLCONTROL").Rows(0).Item("OprBrID") = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBrID")
            retArr(0) = "-1"
            retArr(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
            Return retArr
        Catch ex As Exception
            Throw
        Finally
        End Try

    End Function

    ''' <summary>
    ''' Returns list items for purpose as XML of the DataSet that objDALBSy.FnRtnListItem produces.
    ''' </summary>
    Public Function FnRtnListItem(ByVal purpose As String, ByVal xmlstr As String) As String

        Try

            Dim ColnEntInput As New Collection
            Dim ColnEntOutput As New Collection
            dsOM = New DataSet
            objXMLMsg.FuncGetXMLString(xmlstr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)
            strScrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evScrId")
            strUsrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evUsrId")
            strOPRTN = objBSyGen.FnRtnEntColValue(ColnEntVar, "evOprtnTag")
            strMnuID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evMnuId")
            strLogDt = objBSyGen.FnRtnEntColValue(ColnEntVar, "evLogDt")
            strLogDtTime = objBSyGen.FnRtnEntColValue(ColnEntVar, "evDateTime")
            ' strUnqID is rebuilt for the list call, but this method opens no connection through
            ' objTxn.
            strUnqID = strUsrID & strMnuID & strLogDtTime
            Select Case purpose
                Case "ACS"
            End Select
            ' Both collections are new and empty, so no extra input values are passed from here.
            dsOM = objDALBSy.FnRtnListItem(strUnqID, purpose, ColnEntInput, ColnEntOutput)
            Return objTTDepr.FnDSToXML(dsOM)
        Catch ex As Exception
            Throw

        End Try
    End Function

    ''' <summary>
    ''' Confirms a status change for the current strOPRTN: objBL validation runs first, and for
    ''' NC/MC/GC, A and R any answer other than "0" leads on to FnSetAcctStat, FnApprove or
    ''' FnReject. Other tags, or a "0" answer, return the validation array as is. strUnqID comes
    ''' from the last entry call.
    ''' </summary>
    Private Function FnConfirm(ByVal XMLStr As String, ByVal AllowOverride As Boolean) As String()

        Try
            Dim retarray(2) As String
            retarray = objBL.FnKeyFiledValdtion(XMLStr, strUnqID)
            ' Any answer except "0" lets the operation proceed, which is looser than FnView, where
            ' only "-1" does.
            If Not retarray(0) = "0" Then

                If strOPRTN = "NC" Or strOPRTN = "MC" Or strOPRTN = "GC" Then
                    retarray = FnSetAcctStat(XMLStr, AllowOverride)
                ElseIf strOPRTN = "A" Then
                    retarray = FnApprove(XMLStr, AllowOverride)
                ElseIf strOPRTN = "R" Then
                    retarray = FnReject(XMLStr, AllowOverride)
                End If
            End If
            Return retarray
        Catch ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Chooses how to load a record for viewing: V and M need the validation to answer exactly "-1"
    ''' before FnFetchDetls, while G, U and H go to FnFetchHDU. Any other tag returns a three-slot
    ''' array of Nothing.
    ''' </summary>
    Private Function FnView(ByVal XMLStr As String) As String()

        Try
            Dim retarray(2) As String
            objXMLMsg.FuncGetXMLString(XMLStr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)
            ' strOPRTN is not re-read from the freshly parsed environment, so the tag left by the
            ' previous call decides the branch.
            Select Case strOPRTN
                Case "V", "M"
                    retarray = objBL.FnKeyFiledValdtion(XMLStr, strUnqID)
                    If retarray(0) = "-1" Then
                        retarray = FnFetchDetls(XMLStr)
                    End If
                Case "G", "U", "H"
                    retarray = FnFetchHDU(XMLStr)
            End Select
            Return retarray
        Catch ex As Exception
            Throw
        End Try
    End Function


    ''' <summary>
    ''' Loads an account record for V or M by querying FnAcctStatus_Sel with the branch, product and
    ''' account id from the strTName table. A hit replaces dsOM with that result plus the posted
    ''' TBLCONTROLDEF; for M with no hit the pending store is tried. Outcomes map to "-1", to P009
    ''' for code "6", or to P019 for V and V017 for other tags, each with status "0".
    ''' </summary>
    Private Function FnFetchDetls(ByVal XMLstr As String) As String()
        Try
            Dim retarray(2), retdraftarray(2) As String
            Dim ds As New DataSet
            Dim dTblTemp, dtblHistory, dTblRef As DataTable
            objXMLMsg.FuncGetXMLString(XMLstr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)
            strTxnFlg = "Y"
            dTblTemp = New DataTable(strTName)
            dTblRef = New DataTable("TBLCONTROL")
            dtblHistory = New DataTable("TBLCONTROLDEF")
            With objDAL
                ' Both tables are copied because a DataTable can belong to only one DataSet, and
                ' the copies are what get added to the new dsOM below; strTName must already name
                ' a table in the posted data.
                dTblTemp = dsOM.Tables(strTName).Copy()
                dtblHistory = dsOM.Tables("TBLCONTROLDEF").Copy()
                retdraftarray = .FnAcctStatus_Sel(strUnqID, strOPRTN, _
                strMnuID, dsOM.Tables(strTName).Rows(0).Item("BrID"), _
                dsOM.Tables(strTName).Rows(0).Item("PrdID"), _
                dsOM.Tables(strTName).Rows(0).Item("AcctID"), "")


                ' The first result table is renamed to strTName so the screen sees the same table
                ' name, and DataSetName becomes DETAIL.
                If retdraftarray(0) = "-1" Then
                    ds = objTTDepr.FnXMLToDS(retdraftarray(1))
                    dTblTemp = New DataTable()
                    dTblTemp = ds.Tables(0).Copy()
                    dTblTemp.TableName = strTName
                    dsOM = New DataSet
                    dsOM.Tables.Add(dTblTemp)
                    dsOM.Tables.Add(dtblHistory)
                    dsOM.DataSetName = "DETAIL"
                    ' The task name is set from AcctStatus before the record-status flags ("Y",
                    ' "N") are loaded into the environment.
                    dsOM = FnSetTaskGrp(dsOM)
                    objDALBSy.FnReturnRecStatusEnt(strUnqID, strLang, strMnuID, strScrMVal, ColnEntVar, strOPRTN, strOprBrID, "Y", "N")
                    retdraftarray(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                ElseIf strOPRTN = "M" And retdraftarray(0) = "0" Then
                    ' M fallback when the selection answered "0": the pending store is searched by
                    ' menu, strScrMVal and operator branch, and a found entry is unwrapped by
                    ' FnChkRtnDS.
                    retdraftarray = objUnAuth.FnFetchFrmUnAuth(strUnqID, strMnuID, strScrMVal, strOprBrID)
                    If retdraftarray(0) = "-1" Then
                        retdraftarray = FnChkRtnDS(objTTDepr.FnXMLToDS(retdraftarray(1)), XMLstr)
                    End If
                End If
                If retdraftarray(0) = "-1" Then
                    retarray(0) = "-1"
                    retarray(1) = retdraftarray(1)
                ElseIf retdraftarray(0) = "6" Then
                    retarray(0) = "0"
                    ' Code "6" from either lookup gives P009 with status "0".
                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P009", "Validations", objTTDepr.FNReadResource("P009", strLang, "MSG"))
                    retarray(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                Else
                    retarray(0) = "0"
                    ' Every other result is a miss: V reports P019 and the remaining tags V017,
                    ' both with status "0".
                    If strOPRTN = "V" Then
                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P019", "Process", objTTDepr.FNReadResource("P019", strLang, "MSG"))
                    Else
                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "V017", "Validations", objTTDepr.FNReadResource("V017", strLang, "MSG"))
                    End If

                    retarray(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                End If
                Return retarray
            End With
        Catch ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Loads a record by the HDU_PK_ID key in TBLCONTROLDEF: G from the drafts store, U from the
    ''' pending store, and H from FnAcctStatus_Sel with only the key. Any result other than "-1"
    ''' adds E002 for these three tags and re-serialises dsOM into slot 1.
    ''' </summary>
    Private Function FnFetchHDU(ByVal XMLstr As String) As String()

        Try
            Dim retarray(2) As String
            Dim retdraftarray(2) As String
            Dim ds As New DataSet
            Dim dTblTemp, dtblHistory As DataTable
            dTblTemp = New DataTable(strTName)
            dtblHistory = New DataTable("TBLCONTROLDEF")
            objXMLMsg.FuncGetXMLString(XMLstr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)
            strKeyID = dsOM.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID")
            strTxnFlg = "Y"
            ' An empty key skips every lookup and sets status "0"; the E002 step below then
            ' replaces the original XML in slot 1 with the re-serialised dataset.
            If Not strKeyID = "" Then
                If strOPRTN = "G" Then
                    retdraftarray = objDrafts.FnGetDraft(strUnqID, strKeyID)
                    If retdraftarray(0) = "-1" Then
                        ' Drafts and pending entries both store wrapped XML, so FnChkRtnDS unwraps
                        ' them into dsOM.
                        retdraftarray = FnChkRtnDS(objTTDepr.FnXMLToDS(retdraftarray(1)), XMLstr, strOPRTN)
                    End If
                ElseIf strOPRTN = "U" Then
                    retdraftarray = objUnAuth.FnGETUnAuth(strUnqID, strKeyID)
                    If retdraftarray(0) = "-1" Then
                        retdraftarray = FnChkRtnDS(objTTDepr.FnXMLToDS(retdraftarray(1)), XMLstr, strOPRTN)
                    End If
                ElseIf strOPRTN = "H" Then

                    ' H rebuilds dsOM exactly as FnFetchDetls does, but without FnSetTaskGrp, so
                    ' the task name is left as it was.
                    dTblTemp = dsOM.Tables(strTName).Copy()
                    dtblHistory = dsOM.Tables("TBLCONTROLDEF").Copy()
                    retdraftarray = objDAL.FnAcctStatus_Sel(strUnqID, strOPRTN, _
                    strMnuID, "", "", "", strKeyID)
                    If retdraftarray(0) = "-1" Then
                        ds = objTTDepr.FnXMLToDS(retdraftarray(1))
                        dTblTemp = New DataTable()
                        dTblTemp = ds.Tables(0).Copy()
                        dTblTemp.TableName = strTName
                        dsOM = New DataSet
                        dsOM.Tables.Add(dTblTemp)
                        dsOM.Tables.Add(dtblHistory)
                        dsOM.DataSetName = "DETAIL"
                        objDALBSy.FnReturnRecStatusEnt(strUnqID, strLang, strMnuID, strScrMVal, ColnEntVar, strOPRTN, strOprBrID, "Y", "N")
                        retdraftarray(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                    End If
                End If
            Else
                retdraftarray(0) = "0"
                retdraftarray(1) = XMLstr
            End If
            ' For any tag other than G, U and H with a non-empty key no lookup ran, slot 0 stays
            ' Nothing, and the dataset is re-serialised without a message.
            If Not retdraftarray(0) = "-1" Then
                If strOPRTN = "G" Then
                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "E002", "Error", objTTDepr.FNReadResource("E002", strLang, "MSG"))
                ElseIf strOPRTN = "H" Then
                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "E002", "Error", objTTDepr.FNReadResource("E002", strLang, "MSG"))
                ElseIf strOPRTN = "U" Then
                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "E002", "Error", objTTDepr.FNReadResource("E002", strLang, "MSG"))
                End If
                retdraftarray(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
            End If
            Return retdraftarray
        Catch ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Writes an account status change for NC, GC or MC. A copy of dsOM without TBLCONTROLDEF
    ''' receives audit columns through FnAssignToDS. For MC a RepeatableRead transaction is begun
    ''' and FnChngAcctStatus_UPD applies the change; when it answers "-1" and approval is required,
    ''' FnSetUnAuthorize records the full dsOM. The final strlclArr(0) decides commit or rollback.
    ''' </summary>
    Private Function FnSetAcctStat(ByVal Xmlstr As String, ByVal AllowOverride As Boolean) As String()

        Try
            Dim strArr(2), strlclArr(2), retarr(2) As String
            Dim strResult As String
            Dim dsTemp, dsTemp1 As New DataSet
            objXMLMsg.FuncGetXMLString(Xmlstr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)
            strKeyID = dsOM.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID")
            ' The copy is what gets audit columns and goes to the update; dsOM itself is left as
            ' posted and is the dataset sent back.
            dsTemp = dsOM.Copy
            dsTemp.Tables.Remove("TBLCONTROLDEF")
            If strOPRTN = "NC" Or strOPRTN = "GC" Then
                ' FnChkApprv answering "0" stamps the copy as auto-approved (LSTAPPRVDBY "Auto",
                ' APPROVE "Y"); any other answer leaves the approval fields empty and sets
                ' SENDTOEDIT to "Y".
                strArr = objUnAuth.FnChkApprv(strUnqID, strMnuID)
                If strArr(0) = "0" Then
                    FnAssignToDS(dsTemp, "LSTAPPRVDBY", "Auto")
                    FnAssignToDS(dsTemp, "LSTAPPRVDDT", strLogDt)
                    FnAssignToDS(dsTemp, "APPROVE", "Y")
                    FnAssignToDS(dsTemp, "REJECT", "N")
                    FnAssignToDS(dsTemp, "SENDTOEDIT", "N")
                Else
                    ' FnAssignToDS skips empty values, so these columns are added holding DBNull
                    ' rather than empty strings.
                    FnAssignToDS(dsTemp, "LSTAPPRVDBY", "")
                    FnAssignToDS(dsTemp, "LSTAPPRVDDT", "")
                    FnAssignToDS(dsTemp, "APPROVE", "N")
                    FnAssignToDS(dsTemp, "REJECT", "")
                    FnAssignToDS(dsTemp, "SENDTOEDIT", "Y")
                End If
                ' Each call adds a new column, so these names must not already exist in the first
                ' table of the copy.
                FnAssignToDS(dsTemp, "CRTDBY", strUsrID)
                FnAssignToDS(dsTemp, "CRTDDT", strLogDt)

                StrErrMsg = strlclArr(1)
                ' The draft under strKeyID is deleted only for GC when strlclArr(0) is "-1"; a
                ' delete answer of "0" appends P027.
                If strOPRTN = "GC" And strlclArr(0) = "-1" Then
                    strlclArr = objDrafts.FnDeleteDraft(strUnqID, strKeyID)
                    If strlclArr(0) = "0" Then
                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P027", "Error", objTTDepr.FNReadResource("P027", strLang, "MSG"))
                    Else
                        strlclArr(1) = StrErrMsg
                    End If
                End If
            ElseIf strOPRTN = "MC" Then
                FnAssignToDS(dsTemp, "LSTMODDT", strLogDt)
                FnAssignToDS(dsTemp, "LSTMODBY", strUsrID)
                ' The transaction is begun only on the MC path, and strTxnFlg is set so the Catch
                ' block rolls it back.
                objTxn.FuncBeginTransaction(strUnqID, TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.RepeatableRead)
                strTxnFlg = "Y"
                ' The copy carrying LSTMODDT and LSTMODBY is serialised with the current
                ' environment and passed whole to the update; the update's slot 1 replaces
                ' StrErrMsg.
                strlclArr = objDAL.FnChngAcctStatus_UPD(objXMLMsg.FuncSetXMLString(ColnEntVar, dsTemp, StrErrMsg), AllowOverride)
                StrErrMsg = strlclArr(1)
            End If

            If strlclArr(0) = "-1" Then
                StrErrMsg = strlclArr(1)
            End If
            If strlclArr(0) = "-1" Then
                ' After a "-1" update, FnChkApprv answering "-1" sends the change to the pending
                ' store through FnSetUnAuthorize (ModDt = strLogDt, ModBy = strUsrID by position);
                ' any other answer is set to "-1" so the update commits directly.
                strlclArr = objUnAuth.FnChkApprv(strUnqID, strMnuID)

                If strlclArr(0) = "-1" Then
                    strlclArr = FnSetUnAuthorize(objTTDepr.FnDSToXML(dsOM), strUnqID, strOPRTN, strOprBrID, strLogDt, strUsrID)
                    If strlclArr(0) = "0" Then
                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "E002", "Error", objTTDepr.FNReadResource("E002", strLang, "MSG"))
                    End If
                Else
                    strlclArr(0) = "-1"
                End If
            End If
            ' Commit on "-1", rollback otherwise; both replies carry dsOM, not the copy with audit
            ' columns.
            If strlclArr(0) = "-1" Then
                objTxn.FuncCommitTransaction(strUnqID)
                retarr(0) = "-1"
                retarr(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
            Else
                objTxn.FuncRollbackTransaction(strUnqID)
                retarr(0) = "0"
                retarr(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
            End If

            Return retarr
        Catch ex As Exception
            ' Rolls back only when strTxnFlg is "Y", then rethrows so the caller still receives
            ' the exception.
            If strTxnFlg = "Y" Then
                objTxn.FuncRollbackTransaction(strUnqID)
            End If
            Throw
        End Try

    End Function

    ''' <summary>
    ''' Unwraps a stored record: the first cell of DS's first table holds record XML, which is
    ''' parsed, copied into dsOM and given the HDU_PK_ID posted in XMLstr. Status "-1" follows, with
    ''' record-status flags for M, U and H and the task group for M and U, judged by the field
    ''' strOPRTN rather than Oprtn. When DS has no table or no row, both slots stay Nothing.
    ''' </summary>
    Private Function FnChkRtnDS(ByVal DS As DataSet, ByVal XMLstr As String, Optional ByVal Oprtn As String = "") As String()

        Try
            Dim dsTemp As New DataSet
            Dim retarray(2) As String
            Dim strKeyID, strXML As String
            objXMLMsg.FuncGetXMLString(XMLstr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)
            strKeyID = dsOM.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID")
            If DS.Tables.Count > 0 Then
                If DS.Tables(0).Rows.Count > 0 Then
                    strXML = DS.Tables(0).Rows(0).Item(0)
                    DS = New DataSet
                    DS = objTTDepr.FnXMLToDS(strXML)
                    If DS.Tables.Count > 0 Then
                        If DS.Tables(0).Rows.Count > 0 Then
                            dsOM = New DataSet
                            dsOM = DS.Copy
                            ' The posted key is written back so the reply carries the key the
                            ' screen sent, whatever the stored copy held.
                            dsOM.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID") = strKeyID
                            retarray(0) = "-1"
                            If strOPRTN = "M" Or strOPRTN = "U" Or strOPRTN = "H" Then
                                objDALBSy.FnReturnRecStatusEnt(strUnqID, strLang, strMnuID, strScrMVal, ColnEntVar, strOPRTN, strOprBrID, "N", "N")
                            End If
                            If strOPRTN = "M" Or strOPRTN = "U" Then
                                dsOM = FnSetTaskGrp(dsOM)
                            End If
                            retarray(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                        Else
                            retarray(0) = "0"
                            retarray(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                        End If
                    Else
                        retarray(0) = "0"
                        retarray(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                    End If
                End If
            End If
            Return retarray
        Catch ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Adds one string column to the first table of DSet and, only when ItmVal is not empty, writes
    ''' it into every row; an empty value leaves the column DBNull. Columns.Add throws
    ''' DuplicateNameException for a name already present, and with zero rows only the column is
    ''' added. The function declares no type and returns Nothing.
    ''' </summary>
    Private Function FnAssignToDS(ByRef DSet As DataSet, ByVal ItmName As String, ByVal ItmVal As String)
        'Function used to add extra colm & assign objects to the column
        Try
            DSet.Tables(0).Columns.Add(ItmName, Type.GetType("System.String"))
            Dim intRows As Integer
            For intRows = 0 To DSet.Tables(0).Rows.Count - 1
                If Not ItmVal = "" Then
                    DSet.Tables(0).Rows(intRows).Item(ItmName) = ItmVal.ToString
                End If
            Next
        Catch ex As Exception
            Throw
        End Try

    End Function

    ''' <summary>
    ''' Records Xmlstr in the pending store under strMnuID, strScrMVal and the given branch, first
    ''' creating an entry for _ParentMnuId holding _ParentXML when a parent menu is set and has
    ''' none. For MC an existing entry for this menu is updated with ModBy and ModDt instead. Every
    ''' insert outcome other than "-1" becomes "0", which callers treat as failure.
    ''' </summary>
    Private Function FnSetUnAuthorize(ByVal Xmlstr As String, ByVal UnqID As String, _
            ByVal Oprtn As String, ByVal OprBrID As String, Optional ByVal ModDt As String = "", Optional ByVal ModBy As String = "") As String()
        Try
            Dim retarr(2), strRetArr(2) As String
            With objUnAuth
                ' FuncInitComp runs on the shared store object before any lookup or insert.
                .FuncInitComp()
                ' MC checks this menu's entry first: "0" (none yet) goes through the insert path,
                ' anything else updates the entry in place.
                If Oprtn = "MC" Then
                    retarr = .FnFetchFrmUnAuth(UnqID, strMnuID, strScrMVal, OprBrID)
                    If retarr(0) = "0" Then
                        If Not _ParentMnuId = "" Then
                            retarr = objUnAuth.FnFetchFrmUnAuth(UnqID, _ParentMnuId, strScrMVal, OprBrID)
                            If retarr(0) = "0" Then
                                ' The parent entry is inserted before this menu's entry; if it
                                ' does not answer "-1", the second insert is skipped and "0" is
                                ' returned.
                                retarr = objUnAuth.FnInsertUnAuth(UnqID, _ParentMnuId, strScrMVal, OprBrID, strDispFld, strUsrID, strLogDt, _ParentXML)
                                If retarr(0) = "-1" Then
                                    retarr = objUnAuth.FnInsertUnAuth(UnqID, strMnuID, strScrMVal, OprBrID, strDispFld, strUsrID, strLogDt, Xmlstr)
                                    If retarr(0) <> "-1" Then
                                        retarr(0) = "0"
                                    End If
                                Else
                                    retarr(0) = "0"
                                End If

                            Else
                                retarr = objUnAuth.FnInsertUnAuth(UnqID, strMnuID, strScrMVal, OprBrID, strDispFld, strUsrID, strLogDt, Xmlstr)
                                If retarr(0) <> "-1" Then
                                    retarr(0) = "0"
                                End If
                            End If
                        Else
                            retarr = objUnAuth.FnInsertUnAuth(UnqID, strMnuID, strScrMVal, OprBrID, strDispFld, strUsrID, strLogDt, Xmlstr)
                            If retarr(0) <> "-1" Then
                                retarr(0) = "0"
                            End If
                        End If
                    Else
                        retarr = objUnAuth.FnUpdateUnAuth(UnqID, strMnuID, strScrMVal, OprBrID, strDispFld, Xmlstr, ModBy, ModDt)
                    End If
                Else
                    ' Other tags always insert; the parent check mirrors the MC path without the
                    ' lookup of this menu's own entry.
                    If Not _ParentMnuId = "" Then

                        retarr = objUnAuth.FnFetchFrmUnAuth(UnqID, _ParentMnuId, strScrMVal, OprBrID)
                        If retarr(0) = "0" Then
                            retarr = objUnAuth.FnInsertUnAuth(UnqID, _ParentMnuId, strScrMVal, OprBrID, strDispFld, strUsrID, strLogDt, _ParentXML)
                            If retarr(0) = "-1" Then
                                retarr = objUnAuth.FnInsertUnAuth(UnqID, strMnuID, strScrMVal, OprBrID, strDispFld, strUsrID, strLogDt, Xmlstr)
                                If retarr(0) <> "-1" Then
                                    retarr(0) = "0"
                                End If
                            Else
                                retarr(0) = "0"
                            End If
                        Else
                            retarr = objUnAuth.FnInsertUnAuth(UnqID, strMnuID, strScrMVal, OprBrID, strDispFld, strUsrID, strLogDt, Xmlstr)
                            If retarr(0) <> "-1" Then
                                retarr(0) = "0"
                            End If
                        End If
                    Else
                        retarr = objUnAuth.FnInsertUnAuth(UnqID, strMnuID, strScrMVal, OprBrID, strDispFld, strUsrID, strLogDt, Xmlstr)
                        If retarr(0) <> "-1" Then
                            retarr(0) = "0"
                        End If
                    End If
                End If
            End With
            Return retarr
        Catch ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Approves the pending entry for strMnuID and strScrMVal inside a RepeatableRead transaction.
    ''' objUnAuth.FnApprove answers with a code; on "1" the unwrapped record is applied through
    ''' FnChngAcctStatus_UPD and the entry is then removed from the pending store. The message
    ''' chosen for the code is appended, and only strArr(0) = "-1" commits.
    ''' </summary>
    Private Function FnApprove(ByVal Xmlstr As String, ByVal AllowOverride As Boolean) As String()
        Try
            Dim dstmp As New DataSet
            Dim dsFW, dsrec, dsDAL As New DataSet
            Dim strArr(2), strArr1(2), retarr(2), strMsgNo As String

            objXMLMsg.FuncGetXMLString(Xmlstr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)
            ' The transaction is begun before any store call and ended by a single commit or
            ' rollback after the outcome is known.
            objTxn.FuncBeginTransaction(strUnqID, TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.RepeatableRead)
            strTxnFlg = "Y"

            With objUnAuth
                strArr = .FnApprove(strUnqID, strMnuID, strScrMVal, strOprBrID, strUsrID, strLogDt)

                If strArr(0) = "1" Then
                    dsFW = objTTDepr.FnXMLToDS(strArr(1))

                    ' The first cell of the approval row holds the stored record XML; dsOM keeps a
                    ' full copy for the reply and dsDAL drops TBLCONTROLDEF before the update.
                    dsrec = objTTDepr.FnXMLToDS(dsFW.Tables(0).Rows(0).Item(0))
                    dsOM = dsrec.Copy
                    dsDAL = dsrec.Copy
                    dsDAL.Tables.Remove("TBLCONTROLDEF")
                    Dim intI As Integer
                    ' Columns 1 onward of the approval row (column 0 holds the record XML) are
                    ' added to dsDAL's first table with that row's values; a name already present
                    ' there makes FnAssignToDS throw.
                    For intI = 1 To dsFW.Tables(0).Columns.Count - 1
                        FnAssignToDS(dsDAL, dsFW.Tables(0).Columns(intI).ToString, dsFW.Tables(0).Rows(0).Item(intI))
                    Next
                    strArr = objDAL.FnChngAcctStatus_UPD(objXMLMsg.FuncSetXMLString(ColnEntVar, dsDAL, StrErrMsg), AllowOverride)
                    StrErrMsg = strArr(1)
                    If strArr(0) = "-1" Then
                        'Deletes the record from common unauth table

                        strArr = objUnAuth.FnDeleteUnAuth(strUnqID, strMnuID, strScrMVal, strOprBrID)
                        ' The delete runs only after a "-1" update; its answer picks P003 on "-1"
                        ' and E002 otherwise, and that same answer decides the commit.
                        If strArr(0) = "-1" Then
                            strMsgNo = "P003"
                        Else
                            strMsgNo = "E002"
                        End If
                    Else
                        strMsgNo = "E002"
                    End If
                ElseIf strArr(0) = "2" Then
                    ' Code "2" appends P014 but is set to "-1", so it commits like a full
                    ' approval; codes "3" to "5" roll back with their own messages.
                    strMsgNo = "P014"
                    strArr(0) = "-1"
                ElseIf strArr(0) = "3" Then
                    strMsgNo = "P007"
                ElseIf strArr(0) = "4" Then
                    strMsgNo = "V040"
                ElseIf strArr(0) = "5" Then
                    strMsgNo = "P008"
                End If

            End With
            ' One message is appended for every outcome, using the number chosen above.
            StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, strMsgNo, "PROCESS", objTTDepr.FNReadResource(strMsgNo, strLang, "MSG"))

            If strArr(0) = "-1" Then
                retarr(0) = "-1"
                objTxn.FuncCommitTransaction(strUnqID)
            Else
                retarr(0) = "0"
                objTxn.FuncRollbackTransaction(strUnqID)
            End If
            retarr(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
            Return retarr

        Catch ex As Exception
            If strTxnFlg = "Y" Then
                objTxn.FuncRollbackTransaction(strUnqID)
            End If
            Throw
        End Try

    End Function

    ''' <summary>
    ''' Rejects the pending entry for strMnuID and strScrMVal inside a RepeatableRead transaction.
    ''' When objUnAuth.FnReject answers anything but "0", the posted data without TBLCONTROLDEF goes
    ''' to FnChngAcctStatus_UPD. A final "-1" appends P004 and commits; anything else appends E002
    ''' and rolls back, so a "0" from FnReject ends in rollback with no update.
    ''' </summary>
    Private Function FnReject(ByVal Xmlstr As String, ByVal AllowOverride As Boolean) As String()

        Try
            Dim retarr(2) As String
            Dim ds1 As New DataSet

            objXMLMsg.FuncGetXMLString(Xmlstr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)
            ds1 = dsOM.Copy
            ds1.Tables.Remove("TBLCONTROLDEF")
            objTxn.FuncBeginTransaction(strUnqID, TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.RepeatableRead)
            strTxnFlg = "Y"
            retarr = objUnAuth.FnReject(strUnqID, strMnuID, strScrMVal, strOprBrID)

            If Not retarr(0) = "0" Then
                retarr = objDAL.FnChngAcctStatus_UPD(objXMLMsg.FuncSetXMLString(ColnEntVar, ds1, StrErrMsg), AllowOverride)
                ' StrErrMsg is replaced by the update's message text, so messages gathered before
                ' this point are dropped.
                StrErrMsg = retarr(1)
            End If

            If retarr(0) = "-1" Then
                StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P004", "PROCESS", objTTDepr.FNReadResource("P004", strLang, "MSG"))
                objTxn.FuncCommitTransaction(strUnqID)
            Else
                StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "E002", "Error", objTTDepr.FNReadResource("E002", strLang, "MSG"))
                objTxn.FuncRollbackTransaction(strUnqID)
            End If
            retarr(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
            Return retarr
        Catch ex As Exception
            If strTxnFlg = "Y" Then
                objTxn.FuncRollbackTransaction(strUnqID)
            End If
            Throw

        End Try

    End Function

    ''' <summary>
    ''' Picks the environment task name from the account status in the first INT_tAcctMst row, and
    ''' for open, closed or frozen accounts stamps the matching date with evBusnsDt. The parameter
    ''' hides the dsOM field; the DataSet passed in is changed in place and returned, so callers
    ''' that assign the result get the same object back.
    ''' </summary>
    Private Function FnSetTaskGrp(ByVal dsOM As DataSet) As DataSet
        Try

            ' Tests run in order: Open, Closed, then empty status with Freezed "Y". For example,
            ' status "" with Freezed "N" falls to SelAccDefault and no date is written.
            If dsOM.Tables("INT_tAcctMst").Rows(0).Item("AcctStatus") = "Open" Then
                objBSyGen.FnChngEntColValues(ColnEntVar, "evTASKNAME", "SelAccOpen")
                ' Each status writes its own date column (AcctOpenDt, AcctCloseDt or FreezedDt),
                ' which must exist in the row.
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
    ''' Fills DBrID and DPrdID in the strTName row from FnGetDescFld, taking BrName from the first
    ''' result table and PrdDesc from the second; nothing changes unless the call answers "-1". The
    ''' function declares no type and returns Nothing.
    ''' </summary>
    Private Function FnAssignDescrFlds()
        Try
            Dim temp As New DataSet
            Dim arr() As String
            arr = objDAL.FnGetDescFld(strUnqID, dsOM.Tables(strTName).Rows(0).Item("BrID"), _
                                   dsOM.Tables(strTName).Rows(0).Item("PrdID"), "")

            If arr(0) = "-1" Then
                temp = objTTDepr.FnXMLToDS(arr(1))
                dsOM.Tables(strTName).Rows(0).Item("DBrID") = temp.Tables(0).Rows(0).Item("BrName")
                dsOM.Tables(strTName).Rows(0).Item("DPrdID") = temp.Tables(1).Rows(0).Item("PrdDesc")
            End If
        Catch ex As Exception
            Throw
        End Try

    End Function

End Class
End Namespace
