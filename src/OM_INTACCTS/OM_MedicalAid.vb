Imports System.Data
Imports System.Data.OleDb
Imports TTDataAccess
Imports WELNONO.INTACCTS.BL
Imports WELNONO.INTACCTS.DAL
Imports WELNONOFRW.FRW.TTDeveloper
Imports WELNONOFRW.FRW.TTSeqCreator
Imports WELNONO.WELNONOGEN
Imports WELNONO.DAL_Address
Imports System.Xml
Imports WELNONOFRW
Imports DAL_Reports.Reports.DAL
Namespace OM_INTACCTS
''' <summary>
''' Medical aid screen handler. Each public entry point parses the request XML into ColnEntVar and
''' dsOM, opens a connection keyed by a per-request id, and works on the TBLCONTROL row. It returns
''' a string array whose slot 0 is a status flag and slot 1 the rebuilt response XML. The private
''' account-status methods further down read fields such as strUnqID, strOPRTN and strMnuID that an
''' earlier entry point filled, so they must run after one of those on the same instance.
''' </summary>
Public Class OM_MedicalAid
    Dim objseq As New DAComCon_SeqCreator
    Dim objAdds As New DAL_Address
    Dim objBSyGen As New clsWELNONOGEN
    Dim objDALBSy As New DAL_WELNONO.clsWELNONO
    Dim objBL As New BL_ChngAcctStatus
    Dim objuna As New FRW.TTUnAuthorized.TTUnAuthorized
    ''' <summary>
    ''' Data calls for medical aid records (insert, update, fetch, approve, reject, delete) and for
    ''' account status.
    ''' </summary>
    Dim objDAL As New DAL_MedicalAid
    ''' <summary>
    ''' Connection and transaction store keyed by strUnqID. Every create, commit, rollback and close
    ''' call passes the same key, so the key must be computed before the first call and must not
    ''' change until Finally closes it.
    ''' </summary>
    Dim objTxn As New FRW.TTDataAccess.DAComCon
    Protected objXMLMsg As New FRW.TTXMLMessage.clsXMLMessage
    Protected objBConfg As New FRW.CBS_Config.CBS_Config
    Dim objSeqGen As New FRW.TTSeqCreator.DAComCon_SeqCreator
    Dim objUnAuth As New FRW.TTUnAuthorized.TTUnAuthorized
    Dim objTTDepr As New FRW.TTDeveloper.StrManip
    Dim objTDll As New FRW.TTDeveloper.StrManip
    Dim objDrafts As New WELNONOFRW.FRW.TTDraft.DAL_Draft
    ''' <summary>
    ''' Working dataset shared by all methods. Each entry point refills it from the request, and
    ''' several helpers replace it outright, so a reference taken before a helper call can point to
    ''' an old dataset afterwards.
    ''' </summary>
    Dim dsOM As DataSet
    ''' <summary>
    ''' Environment values (names starting with "ev") read with FnRtnEntColValue and written back
    ''' with FnChngEntColValues; it is serialized into every response together with dsOM.
    ''' </summary>
    Dim ColnEntVar As Collection()
    ''' <summary>
    ''' The default holds only until the first request; each entry point overwrites it from
    ''' evUsrBrwLang, and it picks the language of every FNReadResource message text.
    ''' </summary>
    Dim strLang As String = "en-US"
    ''' <summary>
    ''' Shared per-request state. StrErrMsg collects message entries during one request. strLclRet
    ''' receives DAL results in FnSetToDB and FnDeleteFrmDB. strScrMVal is the key passed to the
    ''' unauthorized-queue and record-status calls. strTxnFlg is set to "Y" once a transaction is
    ''' begun, so the Catch blocks know to roll back.
    ''' </summary>
    Dim strTxnFlg, strKeyID, strScrMVal, strConn, StrErrMsg, XMLSchema, strLclRet(2) As String
    ''' <summary>
    ''' Schema handed to each FuncGetXMLString parse and copied into objBL, so it should be set
    ''' before any entry point is called.
    ''' </summary>
    Public Property ScrXmlSchema() As String
        Get
            Return XMLSchema
        End Get
        Set(ByVal value As String)
            XMLSchema = value
        End Set
    End Property

    ''' <summary>
    ''' Per-request values taken from ColnEntVar by each entry point; later private helpers read
    ''' these fields instead of parsing the environment again.
    ''' </summary>
    Dim strScrID, strUsrID As String
    Dim strOPRTN, strMnuID, strLogDt, strLogDtTime As String
    ''' <summary>
    ''' strUnqID is the user id, menu id and request date-time joined together. strTName is set to
    ''' "INT_tAcctMst" by the entry points and names the detail table the account-status helpers
    ''' read.
    ''' </summary>
    Dim strUnqID, strTName, strBrId As String
    Dim strXML As String
    Dim XMLCaption As String
    ''' <summary>
    ''' Caption copied into objBL at the start of each data entry point.
    ''' </summary>
    Public Property ScrXmlCaption() As String
        Get
            Return XMLCaption
        End Get
        Set(ByVal value As String)
            XMLCaption = value
        End Set
    End Property
    Dim xmlDoc As XmlDocument = New XmlDocument
    ''' <summary>
    ''' strDispFld is passed as the branch/display argument of every queue insert in
    ''' FnSetUnAuthorize.
    ''' </summary>
    Dim strOprBrID, strDispFld As String
    ''' <summary>
    ''' When non-empty, saves first write a queue entry under the parent menu before the own-menu
    ''' entry; FnSetToDB overwrites this value with evScrId.
    ''' </summary>
    Private _ParentMnuId As String
    Private _ParentScrId As String
    ''' <summary>
    ''' Payload stored in the parent-menu queue entry by FnSetUnAuthorize, whereas the own-menu
    ''' entry stores the current record XML.
    ''' </summary>
    Private _ParentXML As String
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
    Public Property ParentXML() As String
        Get
            Return _ParentXML
        End Get
        Set(ByVal Value As String)
            _ParentXML = Value
        End Set
    End Property
    ''' <summary>
    ''' Gets the next sequence number for strPurpose from objseq, parses the XML reply and reads the
    ''' "Value" column of the first row. It clears the shared strBrId field before the call, so a
    ''' branch id read earlier is empty for the rest of the request. With an empty result table the
    ''' function ends without a Return and yields Nothing.
    ''' </summary>
    Private Function FnGetAutoNum(ByVal strUnqID As String, ByVal strPurpose As String)
        Try
            Dim strSeqNo As String
            Dim ds, dsSeq As New DataSet
            strBrId = ""
            ' GetNextValue answers in XML; FnXMLToDS turns it into a dataset whose first table
            ' carries the value.
            ds = objTTDepr.FnXMLToDS(objseq.GetNextValue(strUnqID, strPurpose, strBrId), "")
            If ds.Tables(0).Rows.Count > 0 Then
                strSeqNo = CStr(ds.Tables(0).Rows(0).Item("Value"))
                Return strSeqNo
            End If
        Catch ex As Exception
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Loads screen data for one operation tag. "N" stamps a fresh serial number. "U" reloads a
    ''' queued unauthorized record. "M"/"H"/"G" and "V" first run a where-clause check, then copy
    ''' stored medical aid fields into TBLCONTROL. Those two groups return from inside the Select;
    ''' only "N", "U" and unmatched tags reach the shared tail that sets the task name and
    ''' serializes. Finally closes the connection on every path, including early returns and
    ''' exceptions.
    ''' </summary>
    Public Function FnFetchFrmDB(ByVal XMLStr As String, Optional ByVal AllowOverride As Boolean = False) As String()
        Try
            Dim strLclIntRet As String
            Dim strLRtn, StrWh, StrWhDisp, StrXML, strSchflg, strFileNm As String
            ' An array declared with (2) has three slots, 0 to 2; only slot 0 (flag) and slot 1
            ' (XML) are used.
            Dim strRtnVal(2), strDummy(2) As String
            ' Fills ColnEntVar with environment values and dsOM with the screen tables, and
            ' appends any parse messages to StrErrMsg.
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
            ' Example: user "USR", menu "MNU" and date-time "T1" give "USRMNUT1". This key names
            ' the connection in objTxn and goes to every DAL call. Unlike FnAssgnEvToStr, spaces
            ' are kept here.
            strUnqID = strUsrID & strMnuID & strLogDtTime
            strConn = objBConfg.GetCnStr
            objBL.ScrXmlCaption = XMLCaption
            objBL.ScrXmlSchema = XMLSchema
            ' The connection must exist before any DAL or queue call below, since those calls find
            ' it through strUnqID.
            objTxn.FuncCreateConnection(strUnqID, strConn)
            strTName = "INT_tAcctMst" '"CommonMaster"
            ' Slno is read before the Select, so the "M"/"H"/"G" and "V" branches use the key the
            ' user sent even though "N" later overwrites the row value.
            Dim strslno As String = CStr(dsOM.Tables("TBLCONTROL").Rows(0).Item("Slno"))
            Select Case strOPRTN
                Case "N"
                    ' New records take their serial from sequence purpose "MedSno", replacing
                    ' whatever Slno the request carried.
                    dsOM.Tables("TBLCONTROL").Rows(0)("Slno") = FnGetAutoNum(strUnqID, "MedSno")
                    strRtnVal(0) = "-1"
                Case "U"
                    ' The queued record is found by the HDU_PK_ID of TBLCONTROLDEF, not by Slno.
                    Dim strHDUKEYID As String = CStr(dsOM.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID"))
                    strDummy = objUnAuth.FnGETUnAuth(strUnqID, strHDUKEYID)
                    If strDummy(0) = "-1" Then
                        ' The queue reply is XML whose first table's first cell holds the stored
                        ' screen XML, so it is parsed twice. The second parse replaces dsOM
                        ' wholesale, TBLCONTROL and TBLCONTROLDEF included.
                        dsOM = objTTDepr.FnXMLToDS(strDummy(1), "")
                        dsOM = objTTDepr.FnXMLToDS(CStr(dsOM.Tables(0).Rows(0).Item(0)), "")
                        strRtnVal(0) = "-1"
                    Else
                        ' When the record is not found, message V017 and flag "0" are set, but
                        ' execution still falls through to the shared tail so response XML is
                        ' built.
                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "V017", "PROCESS", objTTDepr.FNReadResource("V017", strLang, "MSG"), "")
                        strRtnVal(0) = "0"
                    End If
                Case "M", "H", "G"
                    Dim strHDUCode As String = strslno
                    ' This branch proceeds only when FnWherForModMedAid returns "-1"; any other
                    ' value sends message V194 with flag "0".
                    strWh = objDAL.FnWherForModMedAid(strUnqID, strHDUCode, strLRtn)
                    If strWh = "-1" Then
                        strDummy = objDAL.FnFtchMedAid(strUnqID, strslno)
                        ' On "-1", the first row of the fetched table supplies eleven fields that
                        ' overwrite the matching TBLCONTROL columns; every other column keeps the
                        ' request's value.
                        If strDummy(0) = "-1" Then
                            Dim dsAdd, dsDis As New DataSet
                            Dim dsAdd1 As New DataSet
                            dsAdd1 = objTDll.FnXMLToDS(strDummy(1), "")
                            With dsOM.Tables("TBLCONTROL").Rows(0)
                                .Item("ReceiptDt") = dsAdd1.Tables(0).Rows(0).Item("ReceiptDt")
                                .Item("AppName") = dsAdd1.Tables(0).Rows(0).Item("AppName")
                                .Item("DisName") = dsAdd1.Tables(0).Rows(0).Item("DisName")
                                .Item("SanctionDt") = dsAdd1.Tables(0).Rows(0).Item("SanctionDt")
                                .Item("SancAmount") = dsAdd1.Tables(0).Rows(0).Item("SancAmount")
                                .Item("DisburAmount") = dsAdd1.Tables(0).Rows(0).Item("DisburAmount")
                                .Item("Branch") = dsAdd1.Tables(0).Rows(0).Item("Branch")
                                .Item("PaymentDt") = dsAdd1.Tables(0).Rows(0).Item("PaymentDt")
                                .Item("VochrNo") = dsAdd1.Tables(0).Rows(0).Item("VochrNo")
                                .Item("WheRejected") = dsAdd1.Tables(0).Rows(0).Item("WheRejected")
                                .Item("Remarks") = dsAdd1.Tables(0).Rows(0).Item("Remarks")
                            End With
                        End If
                        ' A "0" from FnFtchMedAid adds V017 and returns flag "1", which differs
                        ' from both success "-1" and the "0" of a failed where-check. Any result
                        ' other than "-1" or "0" still returns "-1" with the request data as
                        ' received.
                        If strDummy(0) = "0" Then
                            Dim strNewXML As String
                            StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "V017", "VALIDATION", objTDll.FNReadResource("V017", strLang, "MSG"), "")
                            strDummy(0) = "1"
                            strDummy(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                            Return strDummy
                        End If
                        strDummy(0) = "-1"
                        strDummy(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                        Return strDummy
                    Else
                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "V194", "VALIDATION", objTTDepr.FNReadResource("V194", strLang, "MSG"), "")
                        StrXML = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                        strRtnVal(1) = StrXML
                        strRtnVal(0) = "0"
                        Return strRtnVal
                    End If
                Case "V"
                    Dim strHDUCode As String = strslno
                    ' Same flow as the modify branch, but checked with FnWherApprViewMedAid and
                    ' reported with P019.
                    StrWh = objDAL.FnWherApprViewMedAid(strUnqID, strHDUCode, strLclIntRet)
                    If StrWh = "-1" Then
                        strDummy = objDAL.FnFtchMedAid(strUnqID, strslno)
                        If strDummy(0) = "-1" Then
                            Dim dsAdd, dsDis As New DataSet
                            Dim dsAdd1 As New DataSet
                            dsAdd1 = objTDll.FnXMLToDS(strDummy(1), "")
                            With dsOM.Tables("TBLCONTROL").Rows(0)
                                .Item("ReceiptDt") = dsAdd1.Tables(0).Rows(0).Item("ReceiptDt")
                                .Item("AppName") = dsAdd1.Tables(0).Rows(0).Item("AppName")
                                .Item("DisName") = dsAdd1.Tables(0).Rows(0).Item("DisName")
                                .Item("SanctionDt") = dsAdd1.Tables(0).Rows(0).Item("SanctionDt")
                                .Item("SancAmount") = dsAdd1.Tables(0).Rows(0).Item("SancAmount")
                                .Item("DisburAmount") = dsAdd1.Tables(0).Rows(0).Item("DisburAmount")
                                .Item("Branch") = dsAdd1.Tables(0).Rows(0).Item("Branch")
                                .Item("PaymentDt") = dsAdd1.Tables(0).Rows(0).Item("PaymentDt")
                                .Item("VochrNo") = dsAdd1.Tables(0).Rows(0).Item("VochrNo")
                                .Item("WheRejected") = dsAdd1.Tables(0).Rows(0).Item("WheRejected")
                                .Item("Remarks") = dsAdd1.Tables(0).Rows(0).Item("Remarks")
                            End With

                        End If

                        If strDummy(0) = "0" Then
                            StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P019", "VALIDATION", objTDll.FNReadResource("P019", strLang, "MSG"), "")
                            strDummy(0) = "1"
                            strDummy(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                            Return strDummy
                        End If
                        strDummy(0) = "-1"
                        strDummy(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                        Return strDummy
                    Else
                        ' This failure text is read in "en-US" whatever evUsrBrwLang says.
                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P019", "VALIDATION", objTTDepr.FNReadResource("P019", "en-US", "MSG"), "")
                        StrXML = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                        strRtnVal(1) = StrXML
                        strRtnVal(0) = "0"
                        Return strRtnVal
                    End If
            End Select

            ' Reached only by "N", "U" and unmatched tags; the task name is set before
            ' serialization so the client receives it.
            objBSyGen.FnChngEntColValues(ColnEntVar, "evTaskName", "ChkLstBoxLoad")
            strRtnVal(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
            Return strRtnVal
        Catch ex As Exception
            Throw
        Finally
            ' Runs after the early Returns inside Try as well, so the connection keyed by strUnqID
            ' is closed on every path.
            objTxn.FuncCloseConnection(strUnqID)
        End Try
    End Function
    ''' <summary>
    ''' Saves according to the operation tag: "NC"/"GC" insert, "MC" update, "A" approve, "R"
    ''' reject. Each branch commits or rolls back through objTxn on the connection key and returns a
    ''' flag plus the rebuilt XML. This method does not call FuncBeginTransaction itself; commit and
    ''' rollback act on whatever state objTxn holds for the key. Tags outside these cases return an
    ''' array whose slots are both Nothing.
    ''' </summary>
    Public Function FnSetToDB(ByVal XMLStr As String, ByVal AllowOverride As Boolean) As String()
        Try
            Dim strMode, strHDUCode, strslno, strTblName, strXML, strUserID, strPrntScrID, strTDate, StrWh, strNewXMl As String
            Dim strRtnVal(2), strDummy(2) As String
            Dim strLRtn As String
            Dim strValid As Boolean
            Dim strLogDate, strBranchID, strBrnch As String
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
            strTName = "INT_tAcctMst" '"CommonMaster"
            ' strslno, strHDUCode and strBranchID all hold the same TBLCONTROL serial number;
            ' DataTable column lookup ignores case when there is one match, so "Slno" and "SlNo"
            ' find the same column.
            strslno = CStr(dsOM.Tables("TBLCONTROL").Rows(0)("Slno"))
            objBL.ScrXmlCaption = XMLCaption
            objBL.ScrXmlSchema = XMLSchema
            strHDUCode = CStr(dsOM.Tables("TBLCONTROL").Rows(0)("SlNo"))
            ' Name of the first table in dsOM, which need not be TBLCONTROL.
            strTblName = CStr(dsOM.Tables(0).TableName)

            ' This replaces any ParentMnuId set from outside with the screen id, so the
            ' parent-queue checks below test evScrId.
            _ParentMnuId = objBSyGen.FnRtnEntColValue(ColnEntVar, "evScrId")
            strBranchID = CStr(dsOM.Tables("TBLCONTROL").Rows(0).Item("SlNo"))
            strTDate = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBusnsDt")

            strUserID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evUsrId")

            strPrntScrID = _ParentMnuId

            Select Case strOPRTN
                Case "NC", "GC"
                    strXML = objTDll.FnDSToXML(dsOM)
                    ' The branch is read from column "branch" of the first table and checked
                    ' against the operator's branch for this menu. A False result skips every
                    ' write and reports V012.
                    strBrnch = CStr(dsOM.Tables(0).Rows(0).Item("branch"))
                    strValid = objDAL.bdp_FnIsValidBrId(strUnqID, strBrnch, strOprBrID, strMnuID)
                    If strValid Then
                        ' With a parent menu, a queue entry for this record goes under the parent
                        ' only when FnFetchFrmUnAuth reports none ("0"). Its result does not
                        ' affect the commit decision below.
                        If ParentMnuId <> "" Then
                            strDummy = objuna.FnFetchFrmUnAuth(strUnqID, _ParentMnuId, strHDUCode, strOprBrID)
                            If strDummy(0) = "0" Then
                                strDummy = objuna.FnInsertUnAuth(strUnqID, _ParentMnuId, strHDUCode, strOprBrID, strBranchID, strUserID, strTDate, strXML)
                            End If
                        End If

                        ' The insert result decides the outcome: "-1" commits and reports P020
                        ' with flag "-1"; anything else rolls back with E001 and flag "0".
                        strLclRet = objDAL.FnInsertMedAid(strUnqID, strslno, strXML)
                        If strLclRet(0) = "-1" Then
                            strRtnVal(0) = "-1"
                            StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P020", "Process", objTDll.FNReadResource("P020", strLang, "MSG"), "")
                            objTxn.FuncCommitTransaction(strUnqID)
                        Else
                            strRtnVal(0) = "0"
                            StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "E001", "Error", objTDll.FNReadResource("E001", strLang, "MSG"), "")
                            objTxn.FuncRollbackTransaction(strUnqID)
                        End If
                    Else
                        ' On the invalid-branch path strRtnVal(0) stays Nothing and no commit or
                        ' rollback is issued.
                        strLclRet(0) = "0"
                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "V012", "Validation", objTDll.FNReadResource("V012", strLang, "MSG"), "")
                    End If
                    strRtnVal(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                    Return strRtnVal

                Case "A"
                    Dim strAuthReason As String
                    Dim strXmlStr As String
                    strXmlStr = objTDll.FnDSToXML(dsOM)
                    ' Approval status "1" goes on to FnApproveMedAid. Statuses "2" to "5" only map
                    ' to message codes below and leave the record unchanged.
                    strDummy = objuna.FnApprove(strUnqID, strMnuID, strHDUCode, strOprBrID, strUsrID, strTDate)
                    If strDummy(0) = "1" Then
                        strLclRet = objDAL.FnApproveMedAid(strUnqID, strslno, strXmlStr, strPrntScrID)
                        ' Unlike the insert branch, a "-1" from FnApproveMedAid leads to rollback
                        ' with E001; any other value commits with P003 and flag "-1".
                        If strLclRet(0) = "-1" Then
                            strRtnVal(0) = "0"
                            StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "E001", "Error", objTDll.FNReadResource("E001", strLang, "MSG"), "")
                            objTxn.FuncRollbackTransaction(strUnqID)
                        Else
                            strRtnVal(0) = "-1"
                            StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P003", "Process", objTDll.FNReadResource("P003", strLang, "MSG"), "")
                            objTxn.FuncCommitTransaction(strUnqID)
                        End If
                    Else

                        If strDummy(0) = "2" Then
                            strAuthReason = "P014"
                        ElseIf strDummy(0) = "3" Then
                            strAuthReason = "P007"
                        ElseIf strDummy(0) = "4" Then
                            strAuthReason = "V040"
                        ElseIf strDummy(0) = "5" Then
                            strAuthReason = "P008"
                        End If
                        strRtnVal(0) = "0"

                    End If

                    ' For status "1" or an unlisted status strAuthReason stays Nothing, which VB
                    ' string comparison treats as equal to "", so no extra message is added.
                    If strAuthReason <> "" Then StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, strAuthReason, "Process", objTDll.FNReadResource(strAuthReason, strLang, "MSG"), "")
                    strRtnVal(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                    Return strRtnVal
                Case "MC"
                    ' strSlno1 is set to "0" to mark a failed queue insert; the update is
                    ' committed only while strSlno1 is not "0".
                    Dim strSlno1 As String
                    strXML = objTDll.FnDSToXML(dsOM)
                    strBrnch = CStr(dsOM.Tables(0).Rows(0).Item("branch"))
                    strValid = objDAL.bdp_FnIsValidBrId(strUnqID, strBrnch, strOprBrID, strMnuID)
                    If strValid Then
                        If ParentMnuId <> "" Then
                            ' Parent menu present and no parent entry: insert the parent entry,
                            ' and only if that succeeds insert the own-menu entry. Parent entry
                            ' already present, or no parent menu: insert only the own-menu entry.
                            ' Any insert that returns other than "-1" sets strSlno1 to "0".
                            strLclRet = objuna.FnFetchFrmUnAuth(strUnqID, _ParentMnuId, strHDUCode, strOprBrID)
                            If strLclRet(0) = "0" Then
                                strLclRet = objuna.FnInsertUnAuth(strUnqID, _ParentMnuId, strHDUCode, strOprBrID, strBranchID, strUsrID, strTDate, strXML)
                                If strLclRet(0) = "-1" Then
                                    strLclRet = objuna.FnInsertUnAuth(strUnqID, strMnuID, strHDUCode, strOprBrID, strBranchID, strUsrID, strTDate, strXML)
                                    If strLclRet(0) <> "-1" Then
                                        strSlno1 = "0"
                                    End If
                                Else
                                    strSlno1 = "0"
                                End If
                            Else
                                strLclRet = objuna.FnInsertUnAuth(strUnqID, strMnuID, strHDUCode, strOprBrID, strBranchID, strUsrID, strTDate, strXML)
                                If strLclRet(0) <> "-1" Then
                                    strSlno1 = "0"
                                End If
                            End If
                        Else
                            strLclRet = objuna.FnInsertUnAuth(strUnqID, strMnuID, strHDUCode, strOprBrID, strBranchID, strUsrID, strTDate, strXML)
                            If strLclRet(0) <> "-1" Then
                                strSlno1 = "0"
                            End If
                        End If
                        ' FnUpMedAid runs even after a failed queue insert; its change is then
                        ' rolled back because strSlno1 is "0".
                        strLclRet = objDAL.FnUpMedAid(strUnqID, strslno, strXML)
                        If strLclRet(0) = "-1" And strSlno1 <> "0" Then
                            strRtnVal(0) = "-1"
                            ' Reports code P020 but takes the message text from resource P001.
                            StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P020", "Process", objTDll.FNReadResource("P001", strLang, "MSG"), "")
                            objTxn.FuncCommitTransaction(strUnqID)
                        Else
                            strRtnVal(0) = "0"
                            StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "E001", "Error", objTDll.FNReadResource("E001", strLang, "MSG"), "")
                            objTxn.FuncRollbackTransaction(strUnqID)

                        End If
                    Else
                        strLclRet(0) = "0"
                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "V012", "Validation", objTDll.FNReadResource("V012", strLang, "MSG"), "")
                    End If
                    strRtnVal(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                    Return strRtnVal
                Case "R"
                    Dim strXmlStr As String
                    strXmlStr = objTDll.FnDSToXML(dsOM)
                    ' As with approve, "-1" from FnRejectMedAid rolls back with E001; any other
                    ' value commits with P004 and flag "-1".
                    strLclRet = objDAL.FnRejectMedAid(strUnqID, strslno, strXmlStr, strPrntScrID)
                    If strLclRet(0) = "-1" Then
                        strRtnVal(0) = "0"
                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "E001", "Error", objTDll.FNReadResource("E001", strLang, "MSG"), "")
                        objTxn.FuncRollbackTransaction(strUnqID)
                    Else
                        strRtnVal(0) = "-1"
                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P004", "Process", objTDll.FNReadResource("P004", strLang, "MSG"), "")
                        objTxn.FuncCommitTransaction(strUnqID)
                    End If
                    strRtnVal(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                    Return strRtnVal
            End Select
            ' Reached only by tags not handled above; both slots are Nothing.
            Return strRtnVal

        Catch ex As Exception
            Throw
        Finally
            objTxn.FuncCloseConnection(strUnqID)
        End Try
    End Function
    'deleting medical aid

    Public Function FnDeleteFrmDB(ByVal XMLStr As String, Optional ByVal AllowOverride As Boolean = False) As String()
        Try
            Dim strlSlno, strXML, strUserID, strTDate, strLogDate As String
            Dim strRtnVal(2), strDummy(2) As String
            objXMLMsg.FuncGetXMLString(XMLStr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)
            strScrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evScrId")
            strUsrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evUsrId")
            strOPRTN = objBSyGen.FnRtnEntColValue(ColnEntVar, "evOprtnTag")
            strMnuID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evMnuId")
            strLogDate = objBSyGen.FnRtnEntColValue(ColnEntVar, "evLogDt")
            strLogDtTime = objBSyGen.FnRtnEntColValue(ColnEntVar, "evDateTime")
            strOprBrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBrID")
            strLang = objBSyGen.FnRtnEntColValue(ColnEntVar, "evUsrBrwLang")
            strBrId = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBrId")
            strUnqID = strUsrID & strMnuID & strLogDtTime
            strConn = objBConfg.GetCnStr
            objBL.ScrXmlCaption = XMLCaption
            objBL.ScrXmlSchema = XMLSchema

            objTxn.FuncCreateConnection(strUnqID, strConn)
            strTName = "INT_tAcctMst" '"CommonMaster"
            strlSlno = CStr(dsOM.Tables("TBLCONTROL").Rows(0)("Slno"))


            Dim strxmlstring As String

            strLclRet = objDAL.FnDeleteMedAd(strUnqID, strlSlno, strxmlstring)

            If strLclRet(0) = "-1" Then
                strRtnVal(0) = "0"
                StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "E001", "Error", objTDll.FNReadResource("E001", strLang, "MSG"), "")
                objTxn.FuncRollbackTransaction(strUnqID)
            Else
                strRtnVal(0) = "-1"
                StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P002", "Process", objTDll.FNReadResource("P002", strLang, "MSG"), "")
                objTxn.FuncCommitTransaction(strUnqID)
            End If

            strRtnVal(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
            Return strRtnVal
        Catch ex As Exception
            Throw
        Finally
            ' Closes the connection on success, failure and exception alike.
            objTxn.FuncCloseConnection(strUnqID)
        End Try


    End Function

    ''' <summary>
    ''' Parses a request again and refills the shared environment fields without opening a
    ''' connection. The parse writes into the ColnEntVar field and the ByRef DS argument; the schema
    ''' slot is a local, so the XMLSchema field keeps its value.
    ''' </summary>
    Private Function FnAssgnEvToStr(ByVal strXML As String, ByRef Coln() As Collection, ByRef DS As DataSet)
        Dim strSchFlg As String
        Try
            objXMLMsg.FuncGetXMLString(strXML, ColnEntVar, DS, StrErrMsg, strSchFlg)
            strConn = objBConfg.GetCnStr
            strMnuID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evMnuId")
            Dim strUserID As String = objBSyGen.FnRtnEntColValue(ColnEntVar, "evUsrId")
            Dim strDateTime As String = objBSyGen.FnRtnEntColValue(ColnEntVar, "evDateTime")
            strLang = objBSyGen.FnRtnEntColValue(ColnEntVar, "evUsrBrwLang")
            strOPRTN = objBSyGen.FnRtnEntColValue(ColnEntVar, "evOprtnTag")
            strOprBrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBrId")
            strScrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evScrId")
            strUnqID = strUserID & strMnuID & strDateTime
            ' Removes spaces, so "USR MNU T 1" becomes "USRMNUT1". The entry points keep spaces,
            ' so the two forms of the key differ whenever a part contains one.
            strUnqID = Replace(strUnqID, " ", "")
        Catch Ex As Exception
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Whatever Ctrl and EventName hold, it derives the task name again from the account status
    ''' through FnSetTaskGrp and returns "-1" with the updated XML. The request must contain an
    ''' INT_tAcctMst table, which FnSetTaskGrp reads.
    ''' </summary>
    Public Function FnCallFrmUIEvent(ByVal XMLStr As String, ByVal Ctrl As String, ByVal EventName As String, Optional ByVal AllowOverride As Boolean = False) As String()
        Try
            Dim strRetVal(2) As String
            objXMLMsg.FuncGetXMLString(XMLStr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)
            ' FnSetTaskGrp returns the dataset it changed, so it is assigned back to dsOM.
            dsOM = FnSetTaskGrp(dsOM)
            strRetVal(0) = "-1"
            strRetVal(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
            Return strRetVal
        Catch ex As Exception
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Starts from an empty dataset so nothing from an earlier request survives, then writes the
    ''' operator branch (evBrID) into TBLCONTROL.OprBrID.
    ''' </summary>
    Public Function FnInitPage(ByVal XMLStr As String, Optional ByVal AllowOverride As Boolean = False) As String()
        Try
            Dim strRtnVal(2) As String
            dsOM = New DataSet
            objXMLMsg.FuncGetXMLString(XMLStr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)
            dsOM.Tables("TBLCONTROL").Rows(0).Item("OprBrID") = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBrID")
            strRtnVal(0) = "-1"
            strRtnVal(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
            Return strRtnVal
        Catch ex As Exception
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Builds list items for the given purpose through objDALBSy, passing empty text and value
    ''' collections. Unlike the other entry points it returns plain dataset XML, without environment
    ''' values or messages, and opens no connection here.
    ''' </summary>
    Public Function FnRtnListItem(ByVal purpose As String, ByVal xmlstr As String) As String
        Try
            Dim colnText As Collection
            Dim colnValue As New Collection
            colnText = New Collection
            dsOM = New DataSet
            Dim strReturnVal As String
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

            ' The list dataset replaces dsOM, so the parsed request tables are gone after this
            ' call.
            dsOM = objDALBSy.FnRtnListItem(strUnqID, purpose, colnText, colnValue)
            strReturnVal = objTTDepr.FnDSToXML(dsOM)
            Return strReturnVal
        Catch ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Runs key-field validation first and returns a "0" result unchanged. Otherwise it dispatches
    ''' on strOPRTN, which an earlier entry point must already have set, because this method does
    ''' not parse the environment. Tags other than NC, MC, GC, A and R return the validation result.
    ''' </summary>
    Private Function FnConfirm(ByVal XMLStr As String, ByVal AllowOverride As Boolean) As String()

        Try
            Dim strRtnMsg(2) As String
            strRtnMsg = objBL.FnKeyFiledValdtion(XMLStr, strUnqID)
            If strRtnMsg(0) = "0" Then
                Return strRtnMsg
            End If
            If strOPRTN = "NC" Or strOPRTN = "MC" Or strOPRTN = "GC" Then
                strRtnMsg = FnSetAcctStat(XMLStr, AllowOverride)
            ElseIf strOPRTN = "A" Then
                strRtnMsg = FnApprove(XMLStr, AllowOverride)
            ElseIf strOPRTN = "R" Then
                strRtnMsg = FnReject(XMLStr, AllowOverride)
            End If

            Return strRtnMsg
        Catch ex As Exception
            Throw
        End Try

    End Function


    ''' <summary>
    ''' Dispatches view tags. "V" and "M" must pass key validation before FnFetchDetls; "G", "U" and
    ''' "H" go straight to FnFetchHDU. The parse here refreshes dsOM but not strOPRTN, so the tag
    ''' comes from the last entry point call. Other tags return an array of Nothing.
    ''' </summary>
    Private Function FnView(ByVal XMLStr As String) As String()
        Try
            Dim strViewVal(2), strDummy(2) As String
            objXMLMsg.FuncGetXMLString(XMLStr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)
            Select Case strOPRTN
                Case "V", "M"
                    strViewVal = objBL.FnKeyFiledValdtion(XMLStr, strUnqID)
                    If strViewVal(0) = "-1" Then
                        strViewVal = FnFetchDetls(XMLStr)
                    End If

                Case "G", "U", "H"
                    strViewVal = FnFetchHDU(XMLStr)
                Case Else
            End Select
            Return strViewVal
        Catch ex As Exception
            Throw
        End Try
    End Function


    ''' <summary>
    ''' Loads account status details by the branch, product and account ids of the first strTName
    ''' row. On success it rebuilds dsOM from the fetched table plus a copy of TBLCONTROLDEF, named
    ''' "DETAIL", applies the task-group rule and records status entries. For "M" with no live row
    ''' it falls back to the unauthorized queue. Flags: "-1" success, "6" gives P009, other values
    ''' give P019 for "V" and V017 otherwise.
    ''' </summary>
    Private Function FnFetchDetls(ByVal XMLstr As String) As String()
        Try
            Dim strTemp(2), strTempDtls(2), strRtnMsg(2) As String
            Dim dsDtls As New DataSet
            Dim dtDtls As New DataTable(strTName)
            Dim dttblControl As New DataTable("TBLCONTROL")
            Dim dttblControlDef As New DataTable("TBLCONTROLDEF")
            With objDAL
                objXMLMsg.FuncGetXMLString(XMLstr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)
                strTxnFlg = "Y"
                ' Copy is needed because a DataTable can belong to only one DataSet; adding the
                ' original table to the new dsOM would throw.
                dtDtls = dsOM.Tables(strTName).Copy
                dttblControlDef = dsOM.Tables("TBLCONTROLDEF").Copy
                strTempDtls = .FnAcctStatus_Sel(strUnqID, strOPRTN, strMnuID, CStr(dsOM.Tables(strTName).Rows(0).Item("BrID")), _
                                                CStr(dsOM.Tables(strTName).Rows(0).Item("PrdID")), _
                                                CStr(dsOM.Tables(strTName).Rows(0).Item("AcctID")), "")


                If strTempDtls(0) = "-1" Then
                    dsDtls = objTTDepr.FnXMLToDS(strTempDtls(1), "")
                    dtDtls = New DataTable
                    dtDtls = dsDtls.Tables(0).Copy
                    ' The fetched table is renamed to strTName so later lookups, such as
                    ' FnSetTaskGrp on INT_tAcctMst, find it.
                    dtDtls.TableName = strTName
                    dsOM = New DataSet
                    dsOM.Tables.Add(dtDtls)
                    dsOM.Tables.Add(dttblControlDef)
                    dsOM.DataSetName = "DETAIL"
                    dsOM = FnSetTaskGrp(dsOM)
                    ' Writes record-status environment values into ColnEntVar before
                    ' serialization, so they travel in the response.
                    objDALBSy.FnReturnRecStatusEnt(strUnqID, strLang, strMnuID, strScrMVal, ColnEntVar, strOPRTN, strOprBrID, "Y", "N")
                    strTempDtls(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                ElseIf strOPRTN = "M" And strTempDtls(0) = "0" Then
                    ' Modify falls back to a queued unauthorized version keyed by strScrMVal; a
                    ' hit is unpacked by FnChkRtnDS.
                    strTempDtls = objUnAuth.FnFetchFrmUnAuth(strUnqID, strMnuID, strScrMVal, strOprBrID)
                    If strTempDtls(0) = "-1" Then
                        strTempDtls = FnChkRtnDS(objTTDepr.FnXMLToDS(strTempDtls(1), ""), XMLstr)
                    End If
                End If

                If strTempDtls(0) = "-1" Then
                    strTemp(0) = "-1"
                    strTemp(1) = strTempDtls(1)
                ElseIf strTempDtls(0) = "6" Then
                    strTemp(0) = "0"
                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P009", "Validations", objTTDepr.FNReadResource("P009", strLang, "MSG"), "")
                    strTemp(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                Else
                    strTemp(0) = "0"
                    If strOPRTN = "V" Then
                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P019", "Process", objTTDepr.FNReadResource("P019", strLang, "MSG"), "")
                    Else
                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "V017", "Validations", objTTDepr.FNReadResource("V017", strLang, "MSG"), "")
                    End If
                    strTemp(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                End If

            End With
            Return strTemp
        Catch ex As Exception
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Loads a held record by HDU_PK_ID: "G" from drafts, "U" from the unauthorized queue, "H" from
    ''' account status. An empty key returns "0". Any result other than "-1" appends E002 for these
    ''' three tags and rebuilds the response from the current dsOM, which replaces the raw XMLstr
    ''' set in the empty-key case.
    ''' </summary>
    Private Function FnFetchHDU(ByVal XMLstr As String) As String()
        Try
            Dim strTemp(2), strRtnVal(2), strRtnMsg(2) As String
            Dim dsDtls As New DataSet
            Dim dtDtls As New DataTable(strTName)
            Dim dttblControlDef As New DataTable("TBLCONTROLDEF")
            objXMLMsg.FuncGetXMLString(XMLstr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)
            strKeyID = CStr(dsOM.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID"))
            strTxnFlg = "Y"
            If strKeyID <> "" Then
                If strOPRTN = "G" Then
                    strTemp = objDrafts.FnGetDraft(strUnqID, strKeyID)
                    If strTemp(0) = "-1" Then
                        strTemp = FnChkRtnDS(objTTDepr.FnXMLToDS(strTemp(1), ""), XMLstr, strOPRTN)
                    End If
                ElseIf strOPRTN = "U" Then
                    strTemp = objUnAuth.FnGETUnAuth(strUnqID, strKeyID)
                    If strTemp(0) = "-1" Then
                        strTemp = FnChkRtnDS(objTTDepr.FnXMLToDS(strTemp(1), ""), XMLstr, strOPRTN)
                    End If
                ElseIf strOPRTN = "H" Then
                    ' Copies are taken before dsOM is replaced, so TBLCONTROLDEF can be added to
                    ' the new dataset without belonging to two datasets.
                    dtDtls = dsOM.Tables(strTName).Copy
                    dttblControlDef = dsOM.Tables("TBLCONTROLDEF").Copy
                    strTemp = objDAL.FnAcctStatus_Sel(strUnqID, strOPRTN, strMnuID, "", "", "", strKeyID)
                    If strTemp(0) = "-1" Then
                        dsDtls = objTTDepr.FnXMLToDS(strTemp(1), "")
                        dtDtls = New DataTable
                        dtDtls = dsDtls.Tables(0).Copy
                        dtDtls.TableName = strTName
                        dsOM = New DataSet
                        dsOM.Tables.Add(dtDtls)
                        dsOM.Tables.Add(dttblControlDef)
                        dsOM.DataSetName = "DETAIL"
                        objDALBSy.FnReturnRecStatusEnt(strUnqID, strLang, strMnuID, strScrMVal, ColnEntVar, strOPRTN, strOprBrID, "Y", "N")
                        strTemp(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                    End If
                End If
            Else
                strTemp(0) = "0"
                strTemp(1) = XMLstr
            End If
            If strTemp(0) <> "-1" Then
                If strOPRTN = "G" Then
                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "E002", "Error", objTTDepr.FNReadResource("E002", strLang, "MSG"), "")
                ElseIf strOPRTN = "H" Then
                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "E002", "Error", objTTDepr.FNReadResource("E002", strLang, "MSG"), "")
                ElseIf strOPRTN = "U" Then
                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "E002", "Error", objTTDepr.FNReadResource("E002", strLang, "MSG"), "")
                End If
                strTemp(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
            End If
            Return strTemp
        Catch ex As Exception
            Throw
        End Try
    End Function


    ''' <summary>
    ''' Writes an account status change inside a ReadCommitted transaction. For "NC"/"GC",
    ''' FnChkApprv decides whether the record is stamped auto-approved ("0") or sent for edit; "MC"
    ''' only adds modification audit columns. After a successful update, the same approval check
    ''' decides whether FnSetUnAuthorize queues the record. The transaction commits only when
    ''' strTemp2(0) ends as "-1".
    ''' </summary>
    Private Function FnSetAcctStat(ByVal Xmlstr As String, ByVal AllowOverride As Boolean) As String()
        Try
            Dim strSchflg, strOldGrpChrtLvl, strNewGrpChrtLvl, strOldGrpChrtName, strNewGrpChrtName As String
            Dim strTemp(2), strTemp1(2), strTemp2(2), strRtnVal(2) As String
            Dim dsTmp, dsTemp As New DataSet
            objXMLMsg.FuncGetXMLString(Xmlstr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)
            strKeyID = CStr(dsOM.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID"))
            ' Works on a copy without TBLCONTROLDEF, so audit columns land on the first data table
            ' and the control definition is not sent to FnChngAcctStatus_UPD; dsOM stays untouched
            ' for the response.
            dsTmp = dsOM.Copy
            dsTmp.Tables.Remove("TBLCONTROLDEF")
            If strOPRTN = "NC" Or strOPRTN = "GC" Then
                strTemp = objUnAuth.FnChkApprv(strUnqID, strMnuID)
                If strTemp(0) = "0" Then
                    ' Each FnAssignToDS call adds a new column, so these names must not already
                    ' exist in the first table.
                    FnAssignToDS(dsTmp, "LSTAPPRVDBY", "Auto")
                    FnAssignToDS(dsTmp, "LSTAPPRVDDT", strLogDt)
                    FnAssignToDS(dsTmp, "APPROVE", "Y")
                    FnAssignToDS(dsTmp, "REJECT", "N")
                    FnAssignToDS(dsTmp, "SENDTOEDIT", "N")
                Else
                    FnAssignToDS(dsTmp, "LSTAPPRVDBY", "")
                    FnAssignToDS(dsTmp, "LSTAPPRVDDT", "")
                    FnAssignToDS(dsTmp, "APPROVE", "N")
                    FnAssignToDS(dsTmp, "REJECT", "")
                    FnAssignToDS(dsTmp, "SENDTOEDIT", "Y")
                End If
                FnAssignToDS(dsTmp, "CRTDBY", strUsrID)
                FnAssignToDS(dsTmp, "CRTDDT", strLogDt)
                ' strTxnFlg is set right after the begin, so the Catch block rolls back if
                ' anything below throws.
                objTxn.FuncBeginTransaction(strUnqID, FRW.TTDataAccess.DAComCon.UdtTransactionLevel.ReadCommitted)
                strTxnFlg = "Y"
                strTemp1 = objDAL.FnChngAcctStatus_UPD(objXMLMsg.FuncSetXMLString(ColnEntVar, dsTmp, StrErrMsg), AllowOverride)
                ' The update returns its own message XML, which replaces StrErrMsg rather than
                ' being appended to it.
                StrErrMsg = strTemp1(1)
                If strOPRTN = "GC" And strTemp1(0) = "-1" Then
                    ' For drafts ("GC"), a successful update removes the draft by HDU_PK_ID. If
                    ' deletion returns "0", P027 is appended and strTemp1(0) becomes "0", which
                    ' leads to rollback; otherwise the update message is restored into slot 1.
                    strTemp1 = objDrafts.FnDeleteDraft(strUnqID, strKeyID)
                    If strTemp1(0) = "0" Then
                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P027", "Error", objTTDepr.FNReadResource("P027", strLang, "MSG"), "")
                    Else
                        strTemp1(1) = StrErrMsg
                    End If
                End If
            ElseIf strOPRTN = "MC" Then
                FnAssignToDS(dsTmp, "LSTMODDT", strLogDt)
                FnAssignToDS(dsTmp, "LSTMODBY", strUsrID)
                objTxn.FuncBeginTransaction(strUnqID, FRW.TTDataAccess.DAComCon.UdtTransactionLevel.ReadCommitted)
                strTxnFlg = "Y"
                strTemp1 = objDAL.FnChngAcctStatus_UPD(objXMLMsg.FuncSetXMLString(ColnEntVar, dsTmp, StrErrMsg), AllowOverride)
                StrErrMsg = strTemp1(1)
            End If
            If strTemp1(0) = "-1" Then
                StrErrMsg = strTemp1(1)
            End If
            If strTemp1(0) = "-1" Then
                ' "-1" here means approval is required, so the full dsOM, TBLCONTROLDEF included,
                ' is queued. Any other value marks the step done without queuing.
                strTemp2 = objUnAuth.FnChkApprv(strUnqID, strMnuID)
                If strTemp2(0) = "-1" Then
                    strTemp2 = FnSetUnAuthorize(objTTDepr.FnDSToXML(dsOM), strUnqID, strOPRTN, strOprBrID, strLogDt, strUsrID)
                    If strTemp2(0) = "0" Then
                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "E002", "Error", objTTDepr.FNReadResource("E002", strLang, "MSG"), "")
                    End If
                Else
                    strTemp2(0) = "-1"
                End If
            End If

            ' If the update failed, strTemp2 was never filled and its slot is Nothing, so the
            ' transaction rolls back.
            If strTemp2(0) = "-1" Then
                objTxn.FuncCommitTransaction(strUnqID)
                strRtnVal(0) = "-1"
                strRtnVal(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
            Else
                objTxn.FuncRollbackTransaction(strUnqID)
                strRtnVal(0) = "0"
                strRtnVal(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
            End If
            Return strRtnVal
        Catch ex As Exception
            If strTxnFlg = "Y" Then objTxn.FuncRollbackTransaction(strUnqID)
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Unpacks a stored record. The first cell of DS holds the saved screen XML, which is parsed
    ''' into a new dsOM while HDU_PK_ID is carried over from the current request. For "M", "U" and
    ''' "H" record-status entries are set, and for "M" and "U" the task group is applied. If DS has
    ''' no tables or rows, both slots stay Nothing, which callers treat as not "-1".
    ''' </summary>
    Private Function FnChkRtnDS(ByVal DS As DataSet, ByVal XMLstr As String, Optional ByVal Oprtn As String = "") As String()
        Try
            Dim strOld, strNew, strPKID As String
            Dim dsOldData As New DataSet
            Dim strTempVal(2) As String
            objXMLMsg.FuncGetXMLString(XMLstr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)
            strPKID = CStr(dsOM.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID"))
            If DS.Tables.Count > 0 Then
                If DS.Tables(0).Rows.Count > 0 Then
                    strOld = CStr(DS.Tables(0).Rows(0).Item(0))
                    DS = New DataSet
                    DS = objTTDepr.FnXMLToDS(strOld, "")
                    If DS.Tables.Count > 0 Then
                        If DS.Tables(0).Rows.Count > 0 Then
                            dsOM = New DataSet
                            dsOM = DS.Copy
                            ' Keeps the key of the current request, since the stored XML may carry
                            ' a different one.
                            dsOM.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID") = strPKID
                            strTempVal(0) = "-1"
                            If strOPRTN = "M" Or strOPRTN = "U" Or strOPRTN = "H" Then
                                objDALBSy.FnReturnRecStatusEnt(strUnqID, strLang, strMnuID, strScrMVal, ColnEntVar, strOPRTN, strOprBrID, "N", "N")
                            End If
                            If strOPRTN = "M" Or strOPRTN = "U" Then
                                dsOM = FnSetTaskGrp(dsOM)
                            End If
                            strTempVal(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                        Else
                            strTempVal(0) = "0"
                            strTempVal(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                        End If
                    Else
                        strTempVal(0) = "0"
                        strTempVal(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                    End If
                End If
            End If
            Return strTempVal
        Catch ex As Exception
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Adds a string column ItmName to the first table and writes ItmVal into every row; an empty
    ''' ItmVal leaves each row DBNull. Columns.Add throws DuplicateNameException if the column
    ''' already exists. Example: two rows and ("APPROVE", "Y") give both rows APPROVE = "Y".
    ''' </summary>
    Private Function FnAssignToDS(ByRef DSet As DataSet, ByVal ItmName As String, ByVal ItmVal As String)
        Try
            DSet.Tables(0).Columns.Add(ItmName, Type.GetType("System.String"))
            For intCt As Integer = 0 To DSet.Tables(0).Rows.Count - 1
                If ItmVal <> "" Then
                    DSet.Tables(0).Rows(intCt).Item(ItmName) = CType(ItmVal, String).ToString
                End If
            Next
        Catch ex As Exception
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Writes unauthorized-queue entries keyed by strScrMVal. For "MC", an existing own-menu entry
    ''' is updated with ModBy and ModDt. Otherwise, and for every other tag, entries are inserted:
    ''' if a parent menu lacks an entry, the parent entry (_ParentXML) is inserted first, and the
    ''' own entry (Xmlstr) only if that succeeds. Any insert failure sets slot 0 to "0"; success
    ''' leaves "-1".
    ''' </summary>
    Private Function FnSetUnAuthorize(ByVal Xmlstr As String, ByVal UnqID As String, ByVal Oprtn As String, ByVal OprBrID As String, Optional ByVal ModDt As String = "", Optional ByVal ModBy As String = "") As String()
        Try
            Dim strTempVal(2), strTempVal1(2) As String
            With objUnAuth
                ' The queue component is initialized before any of the calls below.
                .FuncInitComp()
                If Oprtn = "MC" Then
                    strTempVal = .FnFetchFrmUnAuth(UnqID, strMnuID, strScrMVal, OprBrID)
                    If strTempVal(0) = "0" Then
                        If ParentMnuId <> "" Then
                            strTempVal = objUnAuth.FnFetchFrmUnAuth(UnqID, _ParentMnuId, strScrMVal, OprBrID)
                            If strTempVal(0) = "0" Then
                                strTempVal = objUnAuth.FnInsertUnAuth(UnqID, _ParentMnuId, strScrMVal, OprBrID, strDispFld, strUsrID, strLogDt, _ParentXML)
                                If strTempVal(0) = "-1" Then
                                    strTempVal = objUnAuth.FnInsertUnAuth(UnqID, strMnuID, strScrMVal, OprBrID, strDispFld, strUsrID, strLogDt, Xmlstr)
                                    If strTempVal(0) <> "-1" Then
                                        strTempVal(0) = "0"
                                    End If
                                Else
                                    strTempVal(0) = "0"
                                End If
                            Else

                                strTempVal = objUnAuth.FnInsertUnAuth(UnqID, strMnuID, strScrMVal, OprBrID, strDispFld, strUsrID, strLogDt, Xmlstr)
                                If strTempVal(0) <> "-1" Then
                                    strTempVal(0) = "0"
                                End If
                            End If
                        Else
                            strTempVal = objUnAuth.FnInsertUnAuth(UnqID, strMnuID, strScrMVal, OprBrID, strDispFld, strUsrID, strLogDt, Xmlstr)
                            If strTempVal(0) <> "-1" Then
                                strTempVal(0) = "0"
                            End If
                        End If

                    Else
                        ' An entry already exists, so it is updated in place with ModBy and ModDt.
                        strTempVal = objUnAuth.FnUpdateUnAuth(UnqID, strMnuID, strScrMVal, OprBrID, strDispFld, Xmlstr, ModBy, ModDt)
                    End If
                Else
                    If ParentMnuId <> "" Then
                        strTempVal = objUnAuth.FnFetchFrmUnAuth(UnqID, _ParentMnuId, strScrMVal, OprBrID)
                        If strTempVal(0) = "0" Then
                            strTempVal = objUnAuth.FnInsertUnAuth(UnqID, _ParentMnuId, strScrMVal, OprBrID, strDispFld, strUsrID, strLogDt, _ParentXML)
                            If strTempVal(0) = "-1" Then
                                strTempVal = objUnAuth.FnInsertUnAuth(UnqID, strMnuID, strScrMVal, OprBrID, strDispFld, strUsrID, strLogDt, Xmlstr)
                                If strTempVal(0) <> "-1" Then
                                    strTempVal(0) = "0"
                                End If
                            Else
                                strTempVal(0) = "0"
                            End If
                        Else

                            strTempVal = objUnAuth.FnInsertUnAuth(UnqID, strMnuID, strScrMVal, OprBrID, strDispFld, strUsrID, strLogDt, Xmlstr)
                            If strTempVal(0) <> "-1" Then
                                strTempVal(0) = "0"
                            End If
                        End If
                    Else
                        strTempVal = objUnAuth.FnInsertUnAuth(UnqID, strMnuID, strScrMVal, OprBrID, strDispFld, strUsrID, strLogDt, Xmlstr)
                        If strTempVal(0) <> "-1" Then
                            strTempVal(0) = "0"
                        End If
                    End If

                End If
            End With
            Return strTempVal
        Catch ex As Exception
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Approves the queued change inside a ReadCommitted transaction. Status "1" applies the queued
    ''' data; "2" reports P014 but counts as success and commits; "3", "4" and "5" report P007, V040
    ''' and P008 and roll back. The status message is appended on every path. dsOM is replaced by
    ''' the queued record, so the response shows it.
    ''' </summary>
    Private Function FnApprove(ByVal Xmlstr As String, ByVal AllowOverride As Boolean) As String()
        Try
            Dim strXMLStr, strUpd, strFieldName, strFieldVal, strAuthStatus As String
            Dim intColCnt, intCtr As Integer
            Dim strRetVal(2), strTemp(2), strTemp1(2), strTemp2(2) As String
            Dim ds, ds1, ds2, dsTemp As New DataSet
            objXMLMsg.FuncGetXMLString(Xmlstr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)
            objTxn.FuncBeginTransaction(strUnqID, FRW.TTDataAccess.DAComCon.UdtTransactionLevel.ReadCommitted)
            strTxnFlg = "Y"
            With objUnAuth
                strTemp = .FnApprove(strUnqID, strMnuID, strScrMVal, strOprBrID, strUsrID, strLogDt)
                If strTemp(0) = "1" Then
                    ds = objTTDepr.FnXMLToDS(strTemp(1), "")
                    ' Column 0 of the queue row holds the saved screen XML; its parse becomes both
                    ' the response dataset and the basis of the update.
                    ds1 = objTTDepr.FnXMLToDS(CStr(ds.Tables(0).Rows(0).Item(0)), "")
                    dsOM = ds1.Copy
                    ds2 = ds1.Copy
                    ds2.Tables.Remove("TBLCONTROLDEF")
                    intColCnt = ds.Tables(0).Columns.Count

                    ' The remaining queue columns are added as new columns of the update dataset.
                    ' Example: 4 queue columns give intCtr 1 to 3, so three columns are added with
                    ' their row-0 values.
                    For intCtr = 1 To intColCnt - 1
                        FnAssignToDS(ds2, CStr(ds.Tables(0).Columns(intCtr).ToString), CStr(ds.Tables(0).Rows(0).Item(intCtr)))
                    Next
                    strTemp = objDAL.FnChngAcctStatus_UPD(objXMLMsg.FuncSetXMLString(ColnEntVar, ds2, StrErrMsg), AllowOverride)
                    StrErrMsg = strTemp(1)
                    If strTemp(0) = "-1" Then
                        ' The queue entry is deleted only after the update succeeds; failure of
                        ' either step gives E002 and rollback.
                        strTemp = objUnAuth.FnDeleteUnAuth(strUnqID, strMnuID, strScrMVal, strOprBrID)
                        If strTemp(0) = "-1" Then
                            strAuthStatus = "P003"
                        Else
                            strAuthStatus = "E002"
                        End If
                    Else
                        strAuthStatus = "E002"
                    End If
                ElseIf strTemp(0) = "2" Then
                    strAuthStatus = "P014"
                    strTemp(0) = "-1"
                ElseIf strTemp(0) = "3" Then
                    strAuthStatus = "P007"
                ElseIf strTemp(0) = "4" Then
                    strAuthStatus = "V040"
                ElseIf strTemp(0) = "5" Then
                    strAuthStatus = "P008"
                End If
            End With
            StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, strAuthStatus, "PROCESS", objTTDepr.FNReadResource(strAuthStatus, strLang, "MSG"), "")

            If strTemp(0) = "-1" Then
                strRetVal(0) = "-1"
                objTxn.FuncCommitTransaction(strUnqID)
            Else
                strRetVal(0) = "0"
                objTxn.FuncRollbackTransaction(strUnqID)
            End If
            strRetVal(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
            Return strRetVal
        Catch ex As Exception
            If strTxnFlg = "Y" Then objTxn.FuncRollbackTransaction(strUnqID)
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Rejects a queued change inside a ReadCommitted transaction. Any reject result other than "0"
    ''' goes on to FnChngAcctStatus_UPD with the current data minus TBLCONTROLDEF. Only a final "-1"
    ''' commits with P004; otherwise E002 and rollback. The returned array reuses strTemp, so slot 0
    ''' is the last status.
    ''' </summary>
    Private Function FnReject(ByVal Xmlstr As String, ByVal AllowOverride As Boolean) As String()
        Try
            Dim strAuthReason As String
            Dim strTemp(2) As String
            Dim dsTmp As New DataSet
            objXMLMsg.FuncGetXMLString(Xmlstr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)
            dsTmp = dsOM.Copy
            dsTmp.Tables.Remove("TBLCONTROLDEF")
            objTxn.FuncBeginTransaction(strUnqID, FRW.TTDataAccess.DAComCon.UdtTransactionLevel.ReadCommitted)
            strTxnFlg = "Y"
            strTemp = objUnAuth.FnReject(strUnqID, strMnuID, strScrMVal, strOprBrID)
            If strTemp(0) <> "0" Then
                strTemp = objDAL.FnChngAcctStatus_UPD(objXMLMsg.FuncSetXMLString(ColnEntVar, dsTmp, StrErrMsg), AllowOverride)
                StrErrMsg = strTemp(1)
            End If
            If strTemp(0) = "-1" Then
                StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P004", "PROCESS", objTTDepr.FNReadResource("P004", strLang, "MSG"), "")
                objTxn.FuncCommitTransaction(strUnqID)
            Else
                StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "E002", "Error", objTTDepr.FNReadResource("E002", strLang, "MSG"), "")
                objTxn.FuncRollbackTransaction(strUnqID)
            End If
            strTemp(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
            Return strTemp
        Catch ex As Exception
            If strTxnFlg = "Y" Then objTxn.FuncRollbackTransaction(strUnqID)
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Picks the task name from the first INT_tAcctMst row. "Open" sets SelAccOpen and stamps
    ''' AcctOpenDt with the business date. "Closed" sets SelAccClosed and AcctCloseDt. An empty
    ''' status with Freezed "Y" sets ChkFreeze and FreezedDt. Anything else sets SelAccDefault with
    ''' no date change. The parameter hides the dsOM field, so callers must use the returned
    ''' dataset.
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
        Catch ex As Exception
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Looks up display descriptions for the branch and product of the first strTName row: table 0
    ''' supplies BrName into DBrID and table 1 supplies PrdDesc into DPrdID. Nothing changes unless
    ''' the DAL returns "-1".
    ''' </summary>
    Private Function FnAssignDescrFlds()
        Try
            Dim strtmp(2) As String
            Dim ds As New DataSet
            strtmp = objDAL.FnGetDescFld(strUnqID, CStr(dsOM.Tables(strTName).Rows(0).Item("BrID")), CStr(dsOM.Tables(strTName).Rows(0).Item("PrdID")), "")
            If strtmp(0) = "-1" Then
                ds = objTTDepr.FnXMLToDS(strtmp(1), "")
                dsOM.Tables(strTName).Rows(0).Item("DBrID") = ds.Tables(0).Rows(0).Item("BrName")
                dsOM.Tables(strTName).Rows(0).Item("DPrdID") = ds.Tables(1).Rows(0).Item("PrdDesc")
            End If
        Catch ex As Exception
            Throw
        End Try
    End Function

End Class
End Namespace
