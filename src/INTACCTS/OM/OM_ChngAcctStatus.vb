' Serves a screen that changes the status of an account in the INT_tAcctMst table. Each public
' entry point takes an XML request and parses it into the entity-variable collection ColnEntVar
' and the working DataSet dsOM. It copies the request context (user, menu, operation tag, dates,
' branch) into instance fields and opens a connection keyed by strUnqID. It then sends the
' operation tag either to the fetch paths (V, M, G, U, H) or to the confirm paths (NC, MC, GC, A,
' R). The private helpers read those shared fields, so the entry point has to set them before any
' helper runs. Results come back as string arrays: element 0 is a status code, where "-1" leads to
' commit or success handling, and element 1 is the response XML.
Imports System
Imports System.Data
Imports System.Data.SqlClient

Imports BL_INTACCTS = WELNONO.INTACCTS.BL
Imports DAL_INTACCTS = WELNONO.INTACCTS.DAL

Imports TTDataAccess.FRW.TTDataAccess
Imports CBSCommon = WELNONOFRW.FRW
Imports WELNONOFRW.FRW
Namespace INTACCTS.OM
Public Class OM_ChngAcctStatus
    ''' <summary>
    ''' Helper objects are built once per instance, and every public call overwrites the request
    ''' fields below. If two calls ran at the same time on one instance, they would mix each other's
    ''' state.
    ''' </summary>
    Dim objAdds As New DAL_Address
    Dim objBSyGen As New WELNONOGEN.clsWELNONOGEN
    Dim objDALBSy As New DAL_WELNONO.clsWELNONO

    Dim objBL As New BL_INTACCTS.BL_ChngAcctStatus
    Dim objDAL As New DAL_INTACCTS.DAL_ChngAcctStatus
    ''' <summary>
    ''' Manages connections and transactions by name; every open, begin, commit, rollback and close
    ''' call in this class passes strUnqID as the key.
    ''' </summary>
    Dim objTxn As New DAComCon
    Dim objXMLMsg As New CBSCommon.TTXMLMessage.clsXMLMessage
    Dim objBConfg As New CBSCommon.CBS_Config.CBS_Config
    Dim objSeqGen As New CBSCommon.TTSeqCreator.DAComCon_SeqCreator
    Dim objUnAuth As New CBSCommon.TTUnAuthorized.TTUnAuthorized
    Dim objTTDepr As New CBSCommon.TTDeveloper.StrManip
    Dim objDrafts As New CBSCommon.TTDraft.DAL_Draft

    ''' <summary>
    ''' Working DataSet that most methods replace or mutate in turn; whatever it holds when
    ''' FuncSetXMLString runs becomes the response body.
    ''' </summary>
    Dim dsOM As DataSet
    ''' <summary>
    ''' Entity variables parsed from the request; FnRtnEntColValue reads them and FnChngEntColValues
    ''' writes them back before serialisation.
    ''' </summary>
    Dim ColnEntVar() As Collection
    ''' <summary>
    ''' Stays "en-US" only until a public entry point overwrites it from evUsrBrwLang; it selects
    ''' the language for FNReadResource messages.
    ''' </summary>
    Dim strLang As String = "en-US"
    ''' <summary>
    ''' Set to "Y" before database work; the Catch blocks roll back only when it reads "Y".
    ''' </summary>
    Dim strTxnFlg As String
    ''' <summary>
    ''' strKeyID holds HDU_PK_ID from TBLCONTROLDEF; strScrMVal is the composite record key
    ''' "BrID|PrdID|AcctID" used against the unauthorized store.
    ''' </summary>
    Dim strKeyID, strScrMVal As String
    Dim strConn, StrErrMsg As String
    Dim XMLSchema, strScrID, strUsrID, strOPRTN As String
    ''' <summary>
    ''' strUnqID is user ID, menu ID and log date-time joined with no separator, e.g. "U1" &amp;
    ''' "M5" &amp; "T9" gives "U1M5T9"; it names the connection and transaction.
    ''' </summary>
    Dim strMnuID, strLogDt, strLogDtTime, strUnqID As String
    Dim strTName, strBrId, strXML, XMLCaption As String
    Dim xmlDoc As New Xml.XmlDocument
    ''' <summary>
    ''' strOprBrID is read from evBrID and strBrId from evBrId; both lookups run separately.
    ''' </summary>
    Dim strOprBrID, strDispFld As String

    ''' <summary>
    ''' When _ParentMnuId is non-empty, FnSetUnAuthorize also files a pending entry under the parent
    ''' menu, using _ParentXML as its body.
    ''' </summary>
    Dim _ParentMnuId, _ParentScrId, _ParentXML As String

    ''' <summary>
    ''' Schema handed to every FuncGetXMLString call and forwarded to objBL, so it has to be set
    ''' before any entry point runs.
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
        Set(ByVal value As String)
            _ParentScrId = value
        End Set
    End Property
    Public Property ParentMnuId() As String
        Get
            Return _ParentMnuId
        End Get
        Set(ByVal value As String)
            _ParentMnuId = value
        End Set
    End Property
    Public Property ParentXML() As String
        Get
            Return _ParentXML
        End Get
        Set(ByVal value As String)
            _ParentXML = value
        End Set
    End Property


    ''' <summary>
    ''' Read entry point. It sends V, M, H, G and U to FnView. On "-1" it re-parses the result,
    ''' fills the branch and product descriptions, stamps record-status entity variables and returns
    ''' the re-serialised result. For any other tag, arrOutput1 keeps unassigned elements, fails the
    ''' "-1" test and is returned as is.
    ''' </summary>
    Function FnFetchFrmDB(ByVal XMLStr As String) As String()
        Try
            Dim arrOutput1(2) As String
            Dim arrOutput2(2) As String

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
            ' Connection string comes from configuration; the connection is opened just below and
            ' closed in Finally.
            strConn = objBConfg.GetCnStr

            objBL.ScrXmlCaption = XMLCaption
            objBL.ScrXmlSchema = XMLSchema

            ' Has to run before FnView, because every DAL call below names this connection through
            ' strUnqID.
            objTxn.FuncCreateConnection(strUnqID, strConn)

            strTName = "INT_tAcctMst"
            ' Builds the record key from row 0 of INT_tAcctMst, e.g. BrID "001", PrdID "SB",
            ' AcctID "42" gives "001|SB|42"; the table must hold at least one row.
            strScrMVal = dsOM.Tables(strTName).Rows(0)("BrID") + "|"
            strScrMVal = strScrMVal + dsOM.Tables(strTName).Rows(0)("PrdID") + "|"
            strScrMVal += dsOM.Tables(strTName).Rows(0)("AcctID")
            ' The account name is kept as the display text stored with pending-approval entries.
            strDispFld = dsOM.Tables(strTName).Rows(0)("AcctName")

            Dim EntrExitRule As DataSet

            Select Case strOPRTN
                Case "V", "M", "H", "G", "U"
                    arrOutput1 = FnView(XMLStr)
            End Select

            If arrOutput1(0) = "-1" Then
                ' Re-parses the fetched XML so that ColnEntVar and dsOM describe the fetched
                ' record before descriptions and status are added.
                objXMLMsg.FuncGetXMLString(arrOutput1(1), ColnEntVar, dsOM, StrErrMsg, XMLSchema)
                FnAssignDescrFlds()

                If strOPRTN <> "N" Then
                    EntrExitRule = New DataSet
                    ' Looks up the record's last modification data by the three key fields; only a
                    ' "-1" reply changes the entity variables.
                    arrOutput2 = objDAL.FnFetchRecStat(strUnqID, dsOM.Tables("INT_tAcctMst").Rows(0)("BrID"), dsOM.Tables("INT_tAcctMst").Rows(0)("PrdID"), dsOM.Tables("INT_tAcctMst").Rows(0)("AcctID"))
                    If arrOutput2(0) = "-1" Then
                        EntrExitRule = objTTDepr.FnXMLToDS(arrOutput2(1), "")
                        ' Copies SendToEdit, LstModBy and LstModDt from row 0 of the first
                        ' returned table into evRecModifiedStatus, evModifiedBy and
                        ' evModifiedDate.
                        objBSyGen.FnChngEntColValues(ColnEntVar, "evRecModifiedStatus", EntrExitRule.Tables(0).Rows(0)("SendToEdit"))
                        objBSyGen.FnChngEntColValues(ColnEntVar, "evModifiedBy", EntrExitRule.Tables(0).Rows(0)("LstModBy"))
                        objBSyGen.FnChngEntColValues(ColnEntVar, "evModifiedDate", EntrExitRule.Tables(0).Rows(0)("LstModDt"))
                    End If
                End If
                ' Marks success again and serialises the updated entity variables and dsOM as the
                ' response.
                arrOutput1(0) = "-1"
                arrOutput1(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
            End If
            Return arrOutput1
        Catch
            Throw
        Finally
            ' Runs on success and on exception, so the connection named by strUnqID is always
            ' released.
            objTxn.FuncCloseConnection(strUnqID)
        End Try
    End Function

    ''' <summary>
    ''' Write entry point. It sets up the same context and connection as FnFetchFrmDB, then sends
    ''' NC, MC, A, GC and R to FnConfirm. AllowOverride is passed through unchanged to the DAL
    ''' update. Any other tag returns an array with unassigned elements.
    ''' </summary>
    Function FnSetToDB(ByVal XMLStr As String, ByVal AllowOverride As Boolean) As String()
        Try
            Dim arrOutput(2) As String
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
            ' Same composite key as the read path; FnSetUnAuthorize, FnApprove and FnReject depend
            ' on it to address the pending entry.
            strScrMVal = dsOM.Tables(strTName).Rows(0)("BrID") + "|"
            strScrMVal = strScrMVal + dsOM.Tables(strTName).Rows(0)("PrdID") + "|"
            strScrMVal += dsOM.Tables(strTName).Rows(0)("AcctID")
            strDispFld = dsOM.Tables(strTName).Rows(0)("AcctName")

            objBL.ScrXmlCaption = XMLCaption
            objBL.ScrXmlSchema = XMLSchema
            Select Case strOPRTN
                Case "NC", "MC", "A", "GC", "R"
                    arrOutput = FnConfirm(XMLStr, AllowOverride)
            End Select
            Return arrOutput
        Catch
            Throw
        Finally
            objTxn.FuncCloseConnection(strUnqID)
        End Try
    End Function

    Function FnDeleteFrmDB(ByVal XMLStr As String) As String()
        Try

        Catch
            ' Rolls back and closes the connection only when a transaction flag is set, then
            ' rethrows the original exception.
            If strTxnFlg = "Y" Then
                objTxn.FuncRollbackTransaction(strUnqID)
                objTxn.FuncCloseConnection(strUnqID)
            End If
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Re-parses the request and recomputes the task name and status date with FnSetTaskGrp. It
    ''' opens no connection and always reports "-1"; Ctrl and EventName are not read.
    ''' </summary>
    Function FnCallFrmUIEvent(ByVal XMLStr As String, ByVal Ctrl As String, ByVal EventName As String) As String()
        Try
            Dim arrOutput(2) As String

            objXMLMsg.FuncGetXMLString(XMLStr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)

            dsOM = FnSetTaskGrp(dsOM)
            arrOutput(0) = "-1"
            arrOutput(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
            Return arrOutput
        Catch
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Prepares a new page without database access: it copies evBrId into INT_tAcctMst.BrID and
    ''' evBrID into TBLCONTROL.OprBrID on row 0 of each table.
    ''' </summary>
    Function FnInitPage(ByVal XMLStr As String) As String()
        Try
            Dim arrOutput(2) As String
            dsOM = New DataSet()
            objXMLMsg.FuncGetXMLString(XMLStr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)
            dsOM.Tables("INT_tAcctMst").Rows(0)("BrID") = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBrId")
            dsOM.Tables("TBLCONTROL").Rows(0)("OprBrID") = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBrID")

            arrOutput(0) = "-1"
            arrOutput(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
            Return arrOutput
        Catch
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Builds strUnqID from the request and asks objDALBSy for list items for the given purpose,
    ''' passing empty type and parameter collections. The resulting DataSet is returned as XML
    ''' rather than as a status array.
    ''' </summary>
    Function FnRtnListItem(ByVal purpose As String, ByVal xmlstr As String) As String
        Try
            Dim clnParams As New Collection
            Dim clnTypes As New Collection

            dsOM = New DataSet

            objXMLMsg.FuncGetXMLString(xmlstr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)
            strScrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evScrId")
            strUsrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evUsrId")
            strOPRTN = objBSyGen.FnRtnEntColValue(ColnEntVar, "evOprtnTag")
            strMnuID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evMnuId")
            strLogDt = objBSyGen.FnRtnEntColValue(ColnEntVar, "evLogDt")
            strLogDtTime = objBSyGen.FnRtnEntColValue(ColnEntVar, "evDateTime")
            strUnqID = strUsrID & strMnuID & strLogDtTime

            dsOM = objDALBSy.FnRtnListItem(strUnqID, purpose, clnTypes, clnParams)

            Return objTTDepr.FnDSToXML(dsOM)
        Catch
            Throw
        End Try
    End Function

    '-------------------------------------------------------------------------------
    'Purpose : Decide whether data is for confirm operation or for feed back and calling the respective function
    '-------------------------------------------------------------------------------
    Private Function FnConfirm(ByVal XMLStr As String, ByVal AllowOverride As Boolean) As String()
        Try
            Dim arrOutput(2) As String
            ' Key-field validation runs first; a "0" reply stops here and its array is returned
            ' unchanged, while any other code goes on to the operation-specific handler.
            arrOutput = objBL.FnKeyFiledValdtion(XMLStr, strUnqID)
            If arrOutput(0) <> "0" _
            Then
                ' NC, MC and GC all write through FnSetAcctStat; A and R act on an existing
                ' pending entry.
                If strOPRTN = "NC" Or strOPRTN = "MC" Or strOPRTN = "GC" _
               Then
                    arrOutput = FnSetAcctStat(XMLStr, AllowOverride)
                ElseIf strOPRTN = "A" Then
                    arrOutput = FnApprove(XMLStr, AllowOverride)
                ElseIf strOPRTN = "R" Then
                    arrOutput = FnReject(XMLStr, AllowOverride)
                End If
            End If
            Return arrOutput

        Catch
            Throw
        End Try
    End Function

    '-------------------------------------------------------------------------------
    'Purpose : Decide whether data is for view or inquire/auth data and calling the respective function
    '-------------------------------------------------------------------------------
    Private Function FnView(ByVal XMLStr As String) As String()
        Try
            Dim arrOutput(2) As String

            objXMLMsg.FuncGetXMLString(XMLStr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)

            ' V and M are validated before the fetch; G, U and H skip validation because they
            ' locate data by HDU_PK_ID instead of the account key.
            Select Case strOPRTN
                Case "V", "M"
                    arrOutput = objBL.FnKeyFiledValdtion(XMLStr, strUnqID)
                    If arrOutput(0) = "-1" Then
                        arrOutput = FnFetchDetls(XMLStr)
                    End If
                Case "G", "U", "H"
                    arrOutput = FnFetchHDU(XMLStr)
            End Select
            Return arrOutput
        Catch
            Throw
        End Try
    End Function

    '-------------------------------------------------------------------------------
    'Purpose : Function to fetch from core tables and if not assign the input XML to DS and send it back
    '-------------------------------------------------------------------------------
    Private Function FnFetchDetls(ByVal XMLstr As String) As String()
        Try
            Dim arrOutput(2), arrInput(2) As String
            Dim DS As New DataSet
            Dim dtTemp As New DataTable(strTName)
            Dim DTCntrl As New DataTable("TBLCONTROL")
            Dim dtactdeads As New DataTable("TBLCONTROLDEF")

            With objDAL
                objXMLMsg.FuncGetXMLString(XMLstr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)
                ' The flag is set here although this method opens no transaction itself.
                strTxnFlg = "Y"

                dtTemp = dsOM.Tables(strTName).Copy
                ' Keeps a copy of TBLCONTROLDEF so it can be re-attached after dsOM is replaced by
                ' the database result.
                dtactdeads = dsOM.Tables("TBLCONTROLDEF").Copy

                ' Selects the account by branch, product and account ID; the final key argument is
                ' empty here, which is the reverse of FnFetchHDU's H path.
                arrInput = .FnAcctStatus_Sel(strUnqID, strOPRTN, strMnuID, dsOM.Tables(strTName).Rows(0)("BrID"), dsOM.Tables(strTName).Rows(0)("PrdID"), dsOM.Tables(strTName).Rows(0)("AcctID"), "")
                If arrInput(0) = "-1" Then
                    DS = objTTDepr.FnXMLToDS(arrInput(1), "")
                    dtTemp = New DataTable
                    ' The first returned table is copied and renamed to INT_tAcctMst, so the
                    ' response uses the same table name as the request.
                    dtTemp = DS.Tables(0).Copy
                    dtTemp.TableName = strTName
                    dsOM = New DataSet
                    dsOM.Tables.Add(dtTemp)
                    dsOM.Tables.Add(dtactdeads)
                    ' The rebuilt dsOM holds only the account table and the saved control table,
                    ' under the DataSet name "DETAIL".
                    dsOM.DataSetName = "DETAIL"

                    dsOM = FnSetTaskGrp(dsOM)

                    ' Loads record-status entity variables for the composite key, passing flags
                    ' "Y","N"; FnChkRtnDS passes "N","N" for the pending-store variant.
                    objDALBSy.FnReturnRecStatusEnt(strUnqID, strLang, strMnuID, strScrMVal, ColnEntVar, strOPRTN, strOprBrID, "Y", "N")

                    arrInput(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                Else
                    ' Only for M, when the core lookup returns "0", the pending unauthorized store
                    ' is searched by menu and composite key. A hit is unpacked through FnChkRtnDS.
                    ' VB's And evaluates both sides here.
                    If strOPRTN = "M" And arrInput(0) = "0" Then
                        arrInput = objUnAuth.FnFetchFrmUnAuth(strUnqID, strMnuID, strScrMVal, strOprBrID)
                        If arrInput(0) = "-1" Then
                            arrInput = FnChkRtnDS(objTTDepr.FnXMLToDS(arrInput(1), ""), XMLstr)
                        End If
                    End If
                End If

                If arrInput(0) = "-1" Then
                    arrOutput(0) = "-1"
                    arrOutput(1) = arrInput(1)
                Else
                    ' A "6" from the lookup yields message P009. Any other failure yields P019 for
                    ' V and V017 otherwise, e.g. V with "0" gives P019. Both cases return "0" with
                    ' the current dsOM serialised.
                    If arrInput(0) = "6" Then
                        arrOutput(0) = "0"
                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P009", "Validations", objTTDepr.FNReadResource("P009", strLang, "MSG"), "")
                        arrOutput(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                    Else
                        arrOutput(0) = "0"
                        If strOPRTN = "V" Then
                            StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P019", "Process", objTTDepr.FNReadResource("P019", strLang, "MSG"), "")
                        Else
                            StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "V017", "Validations", objTTDepr.FNReadResource("V017", strLang, "MSG"), "")
                        End If
                        arrOutput(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                    End If
                End If
            End With

            Return arrOutput
        Catch
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Fetches by HDU_PK_ID instead of the account key: G reads a draft, U reads a pending
    ''' unauthorized entry and H reads through FnAcctStatus_Sel. An empty key, or a failed read,
    ''' returns "0" with message E002.
    ''' </summary>
    Private Function FnFetchHDU(ByVal XMLstr As String) As String()
        Try
            Dim arrOutput(2), arrInput(2) As String
            Dim DS As New DataSet
            Dim dtTemp As New DataTable(strTName)
            Dim dtactdeads As New DataTable("TBLCONTROLDEF")

            objXMLMsg.FuncGetXMLString(XMLstr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)
            strKeyID = dsOM.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID")

            strTxnFlg = "Y"

            If strKeyID <> "" Then
                If strOPRTN = "G" Then
                    ' Draft and pending entries both hold serialised record XML, so both are
                    ' unpacked by FnChkRtnDS.
                    arrInput = objDrafts.FnGetDraft(strUnqID, strKeyID)
                    If arrInput(0) = "-1" Then
                        arrInput = FnChkRtnDS(objTTDepr.FnXMLToDS(arrInput(1), ""), XMLstr, strOPRTN)
                    End If
                ElseIf strOPRTN = "U" Then

                    arrInput = objUnAuth.FnGETUnAuth(strUnqID, strKeyID)
                    If arrInput(0) = "-1" Then
                        arrInput = FnChkRtnDS(objTTDepr.FnXMLToDS(arrInput(1), ""), XMLstr, strOPRTN)
                    End If
                ElseIf strOPRTN = "H" Then
                    dtTemp = dsOM.Tables(strTName).Copy
                    dtactdeads = dsOM.Tables("TBLCONTROLDEF").Copy

                    ' H passes empty account fields and only the key. Unlike FnFetchDetls, this
                    ' path does not call FnSetTaskGrp.
                    arrInput = objDAL.FnAcctStatus_Sel(strUnqID, strOPRTN, strMnuID, "", "", "", strKeyID)
                    If arrInput(0) = "-1" Then
                        DS = objTTDepr.FnXMLToDS(arrInput(1), "")
                        dtTemp = New DataTable
                        dtTemp = DS.Tables(0).Copy
                        dtTemp.TableName = strTName
                        dsOM = New DataSet
                        dsOM.Tables.Add(dtTemp)
                        dsOM.Tables.Add(dtactdeads)
                        dsOM.DataSetName = "DETAIL"

                        objDALBSy.FnReturnRecStatusEnt(strUnqID, strLang, strMnuID, strScrMVal, ColnEntVar, strOPRTN, strOprBrID, "Y", "N")

                        arrInput(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                    End If
                End If
            Else
                ' The raw XML placed in element 1 is overwritten below, because code "0" always
                ' reaches the re-serialisation step.
                arrInput(0) = "0"
                arrInput(1) = XMLstr
            End If


            ' All three tags append the same E002 message. The response is then rebuilt from
            ' whatever dsOM currently holds.
            If arrInput(0) <> "-1" Then
                If strOPRTN = "G" Then
                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "E002", "Error", objTTDepr.FNReadResource("E002", strLang, "MSG"), "")
                ElseIf (strOPRTN = "H") Then
                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "E002", "Error", objTTDepr.FNReadResource("E002", strLang, "MSG"), "")
                ElseIf strOPRTN = "U" Then
                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "E002", "Error", objTTDepr.FNReadResource("E002", strLang, "MSG"), "")
                End If
                arrInput(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
            End If
            Return arrInput
        Catch
            Throw
        End Try
    End Function

    '-------------------------------------------------------------------------------
    'Purpose : Call the DAL and send the XML data for insert/update
    '-------------------------------------------------------------------------------
    Private Function FnSetAcctStat(ByVal Xmlstr As String, ByVal AllowOverride As Boolean) As String()
        Try
            Dim arrConfirm(2), arrOutput(2), arrInput(2) As String
            Dim DSInput, dsEnrExt As New DataSet
            objXMLMsg.FuncGetXMLString(Xmlstr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)
            ' The key is needed later only for GC, to delete the draft after a successful update.
            strKeyID = dsOM.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID")

            ' The DAL receives a copy without TBLCONTROLDEF, so only account data plus the audit
            ' columns added below are written. dsOM keeps the control table for the response and
            ' the pending store.
            DSInput = dsOM.Copy
            DSInput.Tables.Remove("TBLCONTROLDEF")

            If strOPRTN = "NC" Or strOPRTN = "GC" Then
                ' When FnChkApprv answers "0", the row is stamped as approved by "Auto" on the log
                ' date. Otherwise APPROVE becomes "N" and SENDTOEDIT becomes "Y", and the approver
                ' columns are added but left DBNull, because FnAssignToDS skips empty values.
                arrInput = objUnAuth.FnChkApprv(strUnqID, strMnuID)
                If arrInput(0) = "0" Then
                    FnAssignToDS(DSInput, "LSTAPPRVDBY", "Auto")
                    FnAssignToDS(DSInput, "LSTAPPRVDDT", strLogDt)
                    FnAssignToDS(DSInput, "APPROVE", "Y")
                    FnAssignToDS(DSInput, "REJECT", "N")
                    FnAssignToDS(DSInput, "SENDTOEDIT", "N")
                Else
                    FnAssignToDS(DSInput, "LSTAPPRVDBY", "")
                    FnAssignToDS(DSInput, "LSTAPPRVDDT", "")
                    FnAssignToDS(DSInput, "APPROVE", "N")
                    FnAssignToDS(DSInput, "REJECT", "")
                    FnAssignToDS(DSInput, "SENDTOEDIT", "Y")
                End If

                FnAssignToDS(DSInput, "CRTDBY", strUsrID)
                FnAssignToDS(DSInput, "CRTDDT", strLogDt)

                ' The transaction begins only after the columns are stamped, under RepeatableRead,
                ' and the flag is set so the Catch block rolls back.
                objTxn.FuncBeginTransaction(strUnqID, DAComCon.UdtTransactionLevel.RepeatableRead)
                strTxnFlg = "Y"

                ' DSInput is serialised with the current entity variables. The DAL's element 1
                ' replaces StrErrMsg, so any earlier message text is discarded.
                arrOutput = objDAL.FnChngAcctStatus_UPD(objXMLMsg.FuncSetXMLString(ColnEntVar, DSInput, StrErrMsg), AllowOverride)
                StrErrMsg = arrOutput(1)
                ' For GC, after a successful update, the draft is deleted by its key. A "0" from
                ' the delete appends P027 and leaves the result at "0", which causes a rollback
                ' below.
                If strOPRTN = "GC" And arrOutput(0) = "-1" Then
                    arrOutput = objDrafts.FnDeleteDraft(strUnqID, strKeyID)
                    If arrOutput(0) = "0" Then
                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P027", "Error", objTTDepr.FNReadResource("P027", strLang, "MSG"), "")
                    Else
                        arrOutput(1) = StrErrMsg
                    End If
                End If

            ElseIf strOPRTN = "MC" Then
                ' MC records modification date and user instead of creation and approval columns.
                FnAssignToDS(DSInput, "LSTMODDT", strLogDt)
                FnAssignToDS(DSInput, "LSTMODBY", strUsrID)

                objTxn.FuncBeginTransaction(strUnqID, DAComCon.UdtTransactionLevel.RepeatableRead)
                strTxnFlg = "Y"

                arrOutput = objDAL.FnChngAcctStatus_UPD(objXMLMsg.FuncSetXMLString(ColnEntVar, DSInput, StrErrMsg), AllowOverride)
                StrErrMsg = arrOutput(1)

            End If

            If arrOutput(0) = "-1" Then
                StrErrMsg = arrOutput(1)
            End If

            ' After a successful write, FnChkApprv is asked again. "-1" files the full dsOM,
            ' including TBLCONTROLDEF, as a pending entry. Any other reply is forced to "-1", so
            ' no pending entry is created.
            If arrOutput(0) = "-1" Then
                arrOutput = objUnAuth.FnChkApprv(strUnqID, strMnuID)
                If arrOutput(0) = "-1" Then
                    ' Positional arguments map strLogDt to ModDt and strUsrID to ModBy, and these
                    ' values are used only on the MC update branch.
                    arrOutput = FnSetUnAuthorize(objTTDepr.FnDSToXML(dsOM), strUnqID, strOPRTN, strOprBrID, strLogDt, strUsrID)
                    If arrOutput(0) = "0" Then
                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "E002", "Error", objTTDepr.FNReadResource("E002", strLang, "MSG"), "")
                    End If
                Else
                    arrOutput(0) = "-1"
                End If
            End If

            ' Commit and rollback both return the serialised dsOM with StrErrMsg; only element 0
            ' differs, "-1" or "0".
            If arrOutput(0) = "-1" Then
                objTxn.FuncCommitTransaction(strUnqID)
                arrConfirm(0) = "-1"
                arrConfirm(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
            Else
                objTxn.FuncRollbackTransaction(strUnqID)
                arrConfirm(0) = "0"
                arrConfirm(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
            End If
            Return arrConfirm
        Catch
            ' Rolls back only when the flag shows a transaction may be open, then rethrows.
            If strTxnFlg = "Y" Then
                objTxn.FuncRollbackTransaction(strUnqID)
            End If
            Throw
        End Try
    End Function

    '-------------------------------------------------------------------------------
    'Purpose : Check if draft for new operation is present or not if present, object is updated and return draft values
    '-------------------------------------------------------------------------------
    Private Function FnChkRtnDS(ByVal DS As DataSet, ByVal XMLstr As String, Optional ByVal Oprtn As String = "") As String()
        Try
            Dim NewDS As New DataSet
            Dim arrOutput(2) As String
            objXMLMsg.FuncGetXMLString(XMLstr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)
            Dim NoKey, OutPutXML As String

            ' Saves the caller's HDU_PK_ID so that the replaced dsOM still carries the key the
            ' request was made with.
            NoKey = dsOM.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID")

            ' The stored row holds the record XML in column 0 of row 0 of the first table. If that
            ' outer DataSet has no tables or rows, arrOutput keeps unassigned elements, which
            ' callers treat as not "-1".
            If DS.Tables.Count > 0 Then
                If DS.Tables(0).Rows.Count > 0 Then
                    OutPutXML = DS.Tables(0).Rows(0)(0)
                    DS = New DataSet
                    DS = objTTDepr.FnXMLToDS(OutPutXML, "")

                    If DS.Tables.Count > 0 Then
                        If DS.Tables(0).Rows.Count > 0 Then
                            dsOM = New DataSet
                            dsOM = DS.Copy
                            ' Puts the saved key back into the unpacked copy; the unpacked XML
                            ' must contain TBLCONTROLDEF with at least one row.
                            dsOM.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID") = NoKey
                            arrOutput(0) = "-1"
                            ' M, U and H load record-status entity variables; only M and U also
                            ' recompute the task name and status date.
                            If strOPRTN = "M" Or strOPRTN = "U" Or strOPRTN = "H" Then
                                objDALBSy.FnReturnRecStatusEnt(strUnqID, strLang, strMnuID, strScrMVal, ColnEntVar, strOPRTN, strOprBrID, "N", "N")
                            End If
                            If strOPRTN = "M" Or strOPRTN = "U" Then
                                dsOM = FnSetTaskGrp(dsOM)
                            End If
                            arrOutput(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                        Else
                            arrOutput(0) = "0"
                            arrOutput(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                        End If
                    Else
                        arrOutput(0) = "0"
                        arrOutput(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                    End If
                End If
            End If
            Return arrOutput

        Catch
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Adds a string column named ItmName to the first table and fills it on every row, unless
    ''' ItmVal is empty, in which case rows stay DBNull. The column must not already exist, since
    ''' DataColumnCollection.Add rejects a duplicate name.
    ''' </summary>
    Private Function FnAssignToDS(ByRef DSet As DataSet, ByVal ItmName As String, ByVal ItmVal As String)
        Try
            Dim i As Integer
            DSet.Tables(0).Columns.Add(ItmName, System.Type.GetType("System.String"))
            For i = 0 To DSet.Tables(0).Rows.Count - 1
                If ItmVal <> "" Then DSet.Tables(0).Rows(i)(ItmName) = ItmVal.ToString
            Next i
        Catch
            Throw
        End Try
    End Function

    '-------------------------------------------------------------------------------
    'Purpose : Depending on Action call the DAL methods for do Appropriate things
    '-------------------------------------------------------------------------------
    Private Function FnSetUnAuthorize(ByVal Xmlstr As String, ByVal UnqID As String, ByVal Oprtn As String, ByVal OprBrID As String, Optional ByVal ModDt As String = "", Optional ByVal ModBy As String = "") As String()
        Try
            Dim arrOutput(2), arrInput(2) As String
            With objUnAuth
                ' Initialises the unauthorized-store component before any fetch, insert or update
                ' in this method.
                .FuncInitComp()
                If Oprtn = "MC" Then
                    ' For MC, a "0" reply means no pending entry exists for this menu and key, so
                    ' one is inserted. Any other reply updates the existing entry with ModBy and
                    ' ModDt.
                    arrInput = .FnFetchFrmUnAuth(UnqID, strMnuID, strScrMVal, OprBrID)

                    If arrInput(0) = "0" Then
                        ' With a parent menu set, a missing parent entry is inserted first from
                        ' _ParentXML, then the child entry. If the parent insert fails, the child
                        ' is skipped. If the parent already exists, only the child is inserted.
                        If _ParentMnuId <> "" Then
                            arrInput = objUnAuth.FnFetchFrmUnAuth(UnqID, _ParentMnuId, strScrMVal, OprBrID)
                            If arrInput(0) = "0" Then
                                arrInput = objUnAuth.FnInsertUnAuth(UnqID, _ParentMnuId, strScrMVal, OprBrID, strDispFld, strUsrID, strLogDt, _ParentXML)
                                If arrInput(0) = "-1" Then
                                    arrInput = objUnAuth.FnInsertUnAuth(UnqID, strMnuID, strScrMVal, OprBrID, strDispFld, strUsrID, strLogDt, Xmlstr)
                                    ' Any reply other than "-1" is normalised to "0", so callers
                                    ' test only for "-1".
                                    If arrInput(0) <> "-1" Then
                                        arrInput(0) = "0"
                                    End If
                                Else
                                    arrInput(0) = "0"
                                End If
                            Else
                                arrInput = objUnAuth.FnInsertUnAuth(UnqID, strMnuID, strScrMVal, OprBrID, strDispFld, strUsrID, strLogDt, Xmlstr)
                                If arrInput(0) <> "-1" Then
                                    arrInput(0) = "0"
                                End If
                            End If
                        Else
                            arrInput = objUnAuth.FnInsertUnAuth(UnqID, strMnuID, strScrMVal, OprBrID, strDispFld, strUsrID, strLogDt, Xmlstr)
                            If arrInput(0) <> "-1" Then
                                arrInput(0) = "0"
                            End If
                        End If
                    Else
                        arrInput = objUnAuth.FnUpdateUnAuth(UnqID, strMnuID, strScrMVal, OprBrID, strDispFld, Xmlstr, ModBy, ModDt)
                    End If
                Else
                    ' Tags other than MC use the same parent-then-child logic but always insert
                    ' and never update.
                    If _ParentMnuId <> "" Then
                        arrInput = objUnAuth.FnFetchFrmUnAuth(UnqID, _ParentMnuId, strScrMVal, OprBrID)

                        If arrInput(0) = "0" Then
                            arrInput = objUnAuth.FnInsertUnAuth(UnqID, _ParentMnuId, strScrMVal, OprBrID, strDispFld, strUsrID, strLogDt, _ParentXML)
                            If arrInput(0) = "-1" Then
                                arrInput = objUnAuth.FnInsertUnAuth(UnqID, strMnuID, strScrMVal, OprBrID, strDispFld, strUsrID, strLogDt, Xmlstr)
                                If arrInput(0) <> "-1" Then
                                    arrInput(0) = "0"
                                End If
                            Else
                                arrInput(0) = "0"
                            End If
                        Else
                            arrInput = objUnAuth.FnInsertUnAuth(UnqID, strMnuID, strScrMVal, OprBrID, strDispFld, strUsrID, strLogDt, Xmlstr)
                            If arrInput(0) <> "-1" Then
                                arrInput(0) = "0"
                            End If
                        End If
                    Else
                        arrInput = objUnAuth.FnInsertUnAuth(UnqID, strMnuID, strScrMVal, OprBrID, strDispFld, strUsrID, strLogDt, Xmlstr)
                        If arrInput(0) <> "-1" Then
                            arrInput(0) = "0"
                        End If
                    End If
                End If

            End With
            Return arrInput

        Catch
            Throw
        End Try
    End Function

    Private Function FnApprove(ByVal Xmlstr As String, ByVal AllowOverride As Boolean) As String()
        Try
            Dim ProcessKey As String
            Dim i As Integer

            Dim dsOut, arrDs1, detlDS, dsDelt As New DataSet
            Dim arrTemp(2), approut(2), array2(2) As String

            objXMLMsg.FuncGetXMLString(Xmlstr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)

            ' The transaction begins before the pending-store approval, so approval, master update
            ' and pending deletion commit or roll back together.
            objTxn.FuncBeginTransaction(strUnqID, DAComCon.UdtTransactionLevel.RepeatableRead)
            strTxnFlg = "Y"

            With objUnAuth
                ' Reply codes drive the outcome. "1" applies the pending record. "2" sets P014 and
                ' is treated as success, so it commits with no update. "3", "4" and "5" set P007,
                ' V040 and P008 and roll back.
                approut = .FnApprove(strUnqID, strMnuID, strScrMVal, strOprBrID, strUsrID, strLogDt)

                If approut(0) = "1" Then
                    arrDs1 = objTTDepr.FnXMLToDS(approut(1), "")

                    ' Column 0 of the first row holds the pending record XML; it becomes dsOM for
                    ' the response, and a copy without TBLCONTROLDEF is used for the update.
                    detlDS = objTTDepr.FnXMLToDS(arrDs1.Tables(0).Rows(0)(0), "")
                    dsOM = detlDS.Copy
                    dsDelt = detlDS.Copy
                    dsDelt.Tables.Remove("TBLCONTROLDEF")

                    ' Columns from index 1 onward carry extra values that are added as new columns
                    ' on every row of the update copy.
                    For i = 1 To arrDs1.Tables(0).Columns.Count - 1
                        FnAssignToDS(dsDelt, arrDs1.Tables(0).Columns(i).ToString, arrDs1.Tables(0).Rows(0)(i))
                    Next i


                    approut = objDAL.FnChngAcctStatus_UPD(objXMLMsg.FuncSetXMLString(ColnEntVar, dsDelt, StrErrMsg), AllowOverride)
                    StrErrMsg = approut(1)

                    ' P003 is chosen only when both the master update and the deletion of the
                    ' pending entry return "-1"; either failure gives E002.
                    If approut(0) = "-1" Then
                        approut = objUnAuth.FnDeleteUnAuth(strUnqID, strMnuID, strScrMVal, strOprBrID)
                        If approut(0) = "-1" Then
                            ProcessKey = "P003"
                        Else
                            ProcessKey = "E002"
                        End If
                    Else
                        ProcessKey = "E002"
                    End If
                ElseIf approut(0) = "2" Then
                    ProcessKey = "P014"
                    approut(0) = "-1"
                ElseIf approut(0) = "3" Then
                    ProcessKey = "P007"
                ElseIf approut(0) = "4" Then
                    ProcessKey = "V040"
                ElseIf approut(0) = "5" Then
                    ProcessKey = "P008"
                End If
            End With

            ' The chosen message is appended under the PROCESS category in every case before the
            ' commit or rollback decision.
            StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, ProcessKey, "PROCESS", objTTDepr.FNReadResource(ProcessKey, strLang, "MSG"), "")
            If approut(0) = "-1" Then
                arrTemp(0) = "-1"
                objTxn.FuncCommitTransaction(strUnqID)
            Else
                arrTemp(0) = "0"
                objTxn.FuncRollbackTransaction(strUnqID)
            End If
            arrTemp(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
            Return arrTemp
        Catch
            If strTxnFlg = "Y" Then
                objTxn.FuncRollbackTransaction(strUnqID)
            End If
            Throw
        End Try
    End Function

    Private Function FnReject(ByVal Xmlstr As String, ByVal AllowOverride As Boolean) As String()
        Try
            Dim array1(2) As String
            Dim tmpDS3 As New DataSet

            objXMLMsg.FuncGetXMLString(Xmlstr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)

            tmpDS3 = dsOM.Copy
            ' The update uses the request data without TBLCONTROLDEF, mirroring the copy made in
            ' FnSetAcctStat.
            tmpDS3.Tables.Remove("TBLCONTROLDEF")

            objTxn.FuncBeginTransaction(strUnqID, DAComCon.UdtTransactionLevel.RepeatableRead)
            strTxnFlg = "Y"

            ' Any reply other than "0" from the pending-store reject leads to the master update,
            ' whose result then decides the outcome; "0" skips the update and rolls back.
            array1 = objUnAuth.FnReject(strUnqID, strMnuID, strScrMVal, strOprBrID)
            If array1(0) <> "0" Then
                array1 = objDAL.FnChngAcctStatus_UPD(objXMLMsg.FuncSetXMLString(ColnEntVar, tmpDS3, StrErrMsg), AllowOverride)
                StrErrMsg = array1(1)
            End If

            ' "-1" appends P004 and commits; anything else appends E002 and rolls back. The
            ' response is always built from dsOM.
            If array1(0) = "-1" Then
                StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P004", "PROCESS", objTTDepr.FNReadResource("P004", strLang, "MSG"), "")
                objTxn.FuncCommitTransaction(strUnqID)
            Else
                StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "E002", "Error", objTTDepr.FNReadResource("E002", strLang, "MSG"), "")
                objTxn.FuncRollbackTransaction(strUnqID)
            End If
            array1(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
            Return array1
        Catch
            If strTxnFlg = "Y" Then
                objTxn.FuncRollbackTransaction(strUnqID)
            End If
            Throw
        End Try
    End Function

    ''' <summary>
    ''' The parameter shadows the dsOM field, so callers must assign the returned DataSet. For
    ''' example, AcctStatus "" with Freezed "N" falls through to SelAccDefault and sets no date.
    ''' </summary>
    Private Function FnSetTaskGrp(ByVal dsOM As DataSet) As DataSet
        Try
            ' "Open" sets task SelAccOpen and copies evBusnsDt into AcctOpenDt; "Closed" sets
            ' SelAccClosed and copies evBusnsDt into AcctCloseDt.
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
                objBSyGen.FnChngEntColValues(ColnEntVar, "evTASKNAME", "SelAccDefault")
            End If

            Return dsOM
        Catch
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Needs strTName already set and row 0 present. On "-1", BrName from the first returned table
    ''' fills DBrID and PrdDesc from the second fills DPrdID; otherwise dsOM is left unchanged.
    ''' </summary>
    Private Function FnAssignDescrFlds()
        Try
            Dim ds As New DataSet
            Dim array1() As String
            array1 = objDAL.FnGetDescFld(strUnqID, dsOM.Tables(strTName).Rows(0)("BrID"), dsOM.Tables(strTName).Rows(0)("PrdID"), "")
            If array1(0) = "-1" Then
                ds = objTTDepr.FnXMLToDS(array1(1), "")
                dsOM.Tables(strTName).Rows(0)("DBrID") = ds.Tables(0).Rows(0)("BrName")
                dsOM.Tables(strTName).Rows(0)("DPrdID") = ds.Tables(1).Rows(0)("PrdDesc")
            End If
        Catch ex As Exception
            Throw
        End Try
    End Function

End Class
End Namespace
