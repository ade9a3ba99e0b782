' Serves an account transaction screen: the main public entry points take the screen XML, rebuild
' the dataset dsDep and the environment collection ColnEntVar from it, act on the operation tag
' and return a string array whose first item is "-1" on success or "0" on failure and whose second
' item is the re-serialized screen XML with the messages gathered so far. FnFetchFrmDB and
' FnSetToDB dispatch by tag to fetch, insert, update, approve, reject, draft and print routines,
' which post through the ledger posting component and record approval state through the
' unauthorized-transaction component. Most routines read instance fields that FnAsgnXMLToStrVar
' fills, so it has to run earlier in the same request. strUniqueID, built from menu, user and log
' time, keys the connection and transaction held by objTxn. Writes run in a RepeatableRead
' transaction that commits only on a success status, and strTxnFlg tells the catch blocks whether
' a rollback is still due.
Option Explicit On

Imports WELNONO.BL_WELNONO
Imports WELNONO.DAL_WELNONO
Imports WELNONO.WELNONOGEN

Imports System.Globalization
Imports System.Xml
Imports WELNONO.FAS
Imports WELNONO.INTACCTS.BL
Imports WELNONO.INTACCTS.DAL
Imports TTDataAccess.FRW.TTDataAccess
Imports WELNONOFRW
Imports WELNONOFRW.FRW
Imports WELNONOFRW.FRW.TTXMLMessage
Imports WELNONOFRW.FRW.CBS_Config
Imports WELNONOFRW.FRW.TTSeqCreator
Namespace INTACCTS.OM
Public Class OM_AcctTransaction_TDS
    ''' <summary>
    ''' Format provider passed to Convert.ToString when FnGetTxnDetForEdit turns the instrument,
    ''' value and availability dates of each grid row into text, so that text follows this culture's
    ''' date pattern instead of the thread's current culture.
    ''' </summary>
    Dim cul As CultureInfo = New CultureInfo("hi-IN", True) '"hi-IN" for India
    ''' <summary>
    ''' strApprove and strReject hold "Y" or "N" flags taken from the last detail row read by
    ''' FnGetTxnDetForEdit, or set there for empty results and operation H; FnSelect passes them to
    ''' FnReturnRecStatusTxn, so a fetch has to set them before that call.
    ''' </summary>
    Dim strApprove As String
    Dim strReject As String
    ''' <summary>
    ''' Holds the table of a failed validation; each row carries ERRORNO, CTRL and VALUE, and every
    ''' row becomes one appended message.
    ''' </summary>
    Dim DsVald As DataSet
    Dim dsGLHd As DataSet
    Dim dsDum As DataSet
    ''' <summary>
    ''' Working copy of the screen with tables INT_tInstLdgrHdr, TBLCONTROL, TBLCONTROLDEF and
    ''' TBLOMTASK, read and written mostly at row 0. Entry points rebuild it from the incoming XML,
    ''' and the private routines change it in place before it is serialized back into the reply.
    ''' </summary>
    Dim dsDep As DataSet
    Dim dsApproval As DataSet
    Dim dsHdrUnqDet As DataSet
    ''' <summary>
    ''' Grid built by FnGetTxnDetForEdit in table ITEMDET, laid out by FnInitResultDS with one row
    ''' per InsGrpSlNo value; its attribute-form XML ends up in TBLCONTROL BOXML.
    ''' </summary>
    Dim dsResult As DataSet
    ''' <summary>
    ''' Operation options read by FnInitResultDS; each GLHeadName value becomes an extra grid
    ''' column.
    ''' </summary>
    Dim dsHdrDet As DataSet
    Private objthedll As New FRW.TTDeveloper.StrManip()
    ''' <summary>
    ''' Environment values (user, menu, branch, dates, language, operation tag) parsed together with
    ''' dsDep by FuncGetXMLString and read by name through FnRtnEntColValue; record-status and
    ''' modification values are written back into it before serialization.
    ''' </summary>
    Private ColnEntVar() As Collection
    ''' <summary>
    ''' Operation tag from evOprtnTag. The fetch side handles N, V, U, M, H and G; the save side
    ''' handles NC, MC, GC, VA, A, R, NF, GF, VR and P.
    ''' </summary>
    Private strOperation As String
    Private colParam As Collection
    Private strMnuId As String
    Private strPKID As String
    Private strScrMnVal As String
    Private strScrKeyVal As String
    Private strOprBrID As String
    Private strScrChangXML As String
    Private strMode As String
    Private strCrtdBy As String
    Private strCrtdDt As String
    Private strBusnDt As String
    Private strVchEntry As String
    ''' <summary>
    ''' Loop counter shared by the validation-message loops and the detail-amount loop; as a field
    ''' it is not private to one call.
    ''' </summary>
    Private inti As Integer
    Private intj As Integer
    Private strCyID As String
    Private strVchNo As String
    Private strVchType As String
    Private strTxnID As String
    ''' <summary>
    ''' Copy of TBLCONTROL CHKForIDH. When it is "Y", a new-entry fetch is treated as a modify,
    ''' insert keeps the incoming InsGrpID, and update posts through the insert routine and then
    ''' adds a new unauthorized record.
    ''' </summary>
    Private strIDHFetch As String
    Private strFASTxnID As String
    Private strFASID() As String
    ''' <summary>
    ''' Grid XML from TBLCONTROL BOXML. Insert, update and print do their work only when it is
    ''' non-empty, and it is the input to business validation.
    ''' </summary>
    Private strBsnsXML As String
    Private strDelXml As String
    Private strBrID As String
    Private strGLHeadXML As String
    Private stroprID As String
    Private strPrdID As String
    Private strAcctID As String
    ''' <summary>
    ''' Entry group number. It is read from the header's InsGrpID, replaced by the number that
    ''' posting returns, and copied into the approval XML, so it has to be updated before
    ''' FnRtnXMLForApprvl is called.
    ''' </summary>
    Private intInsGrp As Integer
    Private strsetlmntID As String
    Private strHdrPK As String
    Private strJVNo As String
    Private XMLSchema As String
    Private ScrCaptnSchema As String
    Private StrErrMsg As String
    Private strResult() As String
    Private strUserID As String
    Private strLogDt As String
    ''' <summary>
    ''' Key under which objTxn keeps the open connection and transaction: menu id, user id and log
    ''' date-time concatenated. Every open, begin, commit, rollback and close call in one request
    ''' has to use the same value.
    ''' </summary>
    Private strUniqueID As String
    ''' <summary>
    ''' Connection string re-read from configuration each time a connection is opened.
    ''' </summary>
    Private strConn As String
    Private strLinkID As String
    Private strScrID As String
    Private strMsgID As String
    Private strLang As String
    ''' <summary>
    ''' Set to "Y" once a connection or transaction is opened and to "N" once it is committed or
    ''' rolled back; the catch blocks call rollback only while it is "Y".
    ''' </summary>
    Private strTxnFlg As String
    Private strSendToEdit As String
    ''' <summary>
    ''' Result of the approval check in insert and update: "Y" when FnChkApprvTXN answers "0", after
    ''' which the posted entry is written through the _H routine; "N" sends it to the
    ''' unauthorized-transaction store instead.
    ''' </summary>
    Private strAppTag As String
    Private strOprtnType As String
    ''' <summary>
    ''' Product type from Fn_SAM_sSelPrdType; the values INT and BRS choose which data-access and
    ''' posting routines run.
    ''' </summary>
    Private StrPrdType As String
    ''' <summary>
    ''' Parameterised message text, such as the group number for P023 or the count for P042,
    ''' appended after the main process message.
    ''' </summary>
    Private strMsgs As String
    ''' <summary>
    ''' Name of the header table, read from the parsed dataset; it is the name INT_tInstLdgrHdr that
    ''' was used to look it up.
    ''' </summary>
    Private strTName As String
    ''' <summary>
    ''' Appropriation XML kept by FnFetchAppropDetEdit while grid rows are loaded; both values are
    ''' written back to TBLCONTROL after each row.
    ''' </summary>
    Private strPendingApp As String
    Private strActualApp As String
    Private _ParentMnuId As String
    Private _ParentScrId As String
    Private _ParentXML As String

    ''' <summary>
    ''' Table and field whose caption fills the V002 message when the SunRevTxnId check fails.
    ''' </summary>
    Private StrtblNm As String
    Private StrFldNm As String
    Private strerrmsg1 As String
    Private StrMsgParam As String
    ''' <summary>
    ''' Report code used by Fnprint; set only for print options other than TCSH and BCSH.
    ''' </summary>
    Private StrRptCode As String
    ''' <summary>
    ''' Schema passed to FuncGetXMLString on every parse; the property and the XMLSchema field are
    ''' the same storage, so setting it affects every parse in the class.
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
    ''' Caption XML used to look up field captions when messages are built; it is also handed to the
    ''' posting component and the rule validator.
    ''' </summary>
    Public Property ScrXmlCaption() As String
        Get
            Return ScrCaptnSchema
        End Get
        Set(ByVal Value As String)
            ScrCaptnSchema = Value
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
    '***************************************  Class Object   ********************************
    Private objWELNONOGEN As New WELNONO.WELNONOGEN.clsWELNONOGEN
    ''' <summary>
    ''' Ledger posting component: insert, update, approve and delete of entries, chosen per call by
    ''' account type SUN, BRS or INT.
    ''' </summary>
    Private ObjILP As New clsInstLdgrPosting
    Private objBL As New BL_AcctTransaction_TDS
    Private objDal As New DAL_AcctTransaction_TDS
    Private objDraft As New FRW.TTDraft.DAL_Draft
    Private objTdll As New FRW.TTDeveloper.StrManip
    ''' <summary>
    ''' Connection and transaction holder; every call passes strUniqueID to address the same
    ''' connection.
    ''' </summary>
    Private objTxn As New DAComCon
    Private objXMLMsg As New clsXMLMessage
    Private objseq As New DAComCon_SeqCreator
    Private objBConfg As New FRW.CBS_Config.CBS_Config
    ''' <summary>
    ''' Unauthorized-transaction store: check, insert, approve, reject, fetch and delete of entries,
    ''' identified by the XML from FnRtnXMLForApprvl or by strPKID.
    ''' </summary>
    Private objApprval As New FRW.TTUnAuthorized.TTUnAuthorized
    Private objDmdChrg As New clsDmdChrgCalc
    Private ObjIntCalc As New clsIRC_IntRoutine

    Private objBRVld As New BRValidation.ClsBRValidation
    Private objBLCom As New clsBLBusnValidation
    Private objDALCom As New clsDALBusnValidation
    Private objBsnscmp As New clsBusnsOprtnComp
    Private objBnkSys As New DAL_WELNONO.clsWELNONO
    Private objBnkSysGen As New WELNONO.WELNONOGEN.clsWELNONOGEN

    Private objVchEntry As New clsDAL_VoucherEntry
    ''' <summary>
    ''' Supplies overdue amounts through FnGetODAmt; a result table with a single column is treated
    ''' as a message code by the callers.
    ''' </summary>
    Private ObjApprptn As New DALAppropriation.clsDALAppropriation


    ''' <summary>
    ''' Report parameter lookup and report viewer used by Fnprint to produce the URL stored in
    ''' TBLCONTROLDEF.
    ''' </summary>
    Private objReports As New DAL_Reports.DAL_Report
    Private objViewReport As New OM_Reports.Report

    '*********************************************************************************************

    Public Function FnFetchFrmDB(ByVal strXml As String, ByVal AllowOverride As Boolean) As String()
        ' Loads screen data for the fetch-side tags. For N it opens a connection, checks the
        ' operation, fills header defaults and the product of the operation, and focuses the
        ' account field; V, U, M, H and G go through FnSelect. The XML is parsed twice:
        ' FuncGetXMLString fills dsDep, then FnAsgnXMLToStrVar rebuilds it and loads the shared
        ' fields. The Finally block closes the connection under strUniqueID.
        Dim RtnValue(2) As String
        Try
            dsDep = New DataSet
            strTxnFlg = ""


            objXMLMsg.FuncGetXMLString(strXml, ColnEntVar, dsDep, StrErrMsg, XMLSchema)
            FnAsgnXMLToStrVar(strXml, ColnEntVar, dsDep)
            ' A new-entry request for a record that came through the CHKForIDH path is fetched as
            ' a modify, so the existing entry is read instead of a blank one being prepared.
            If strIDHFetch = "Y" And strOperation = "N" Then
                strOperation = "M"
            End If
            Select Case strOperation
                Case "N"
                    strConn = objBConfg.GetCnStr
                    objTxn.FuncCreateConnection(strUniqueID, strConn)
                    strTxnFlg = "Y"
                    ' Sets the environment task name so the screen hides its key fields for a new
                    ' entry.
                    objBnkSysGen.FnChngEntColValues(ColnEntVar, "evTaskName", "HideKeyFlds")
                    ' An answer of "-1" for this menu, operating branch and operation lets the new
                    ' entry proceed; any other answer ends with V031 and status "0".
                    strResult = objDALCom.Fn_SAM_sCHKOperation(strUniqueID, strMnuId, strOprBrID, stroprID)

                    If strResult(0) = "-1" Then
                        dsDum = New DataSet
                        ' Looks up the product tied to the operation and menu; its PrdID and
                        ' ShowApprop seed the header and TBLCONTROL AppropReq below.
                        strResult = objDal.Fn_SAM_sSelOprtnPrdID(strUniqueID, dsDep.Tables("INT_tInstLdgrHdr").Rows(0).Item("OprID"), strMnuId)

                        If strResult(0) = "-1" Then
                            dsDum = objTdll.FnXMLToDS(strResult(1), "")

                        End If
                        ' A new entry starts with InsGrpID 1 and an empty record status; insert
                        ' later replaces the group with the number posting allocates.
                        dsDep.Tables(strTName).Rows(0).Item("InsGrpID") = 1
                        objBnkSysGen.FnChngEntColValues(ColnEntVar, "EVRECSTATUS", "")
                        dsDep.Tables("TBLCONTROL").Rows(0).Item("Oprtn") = strOperation
                        dsDep.Tables("INT_tInstLdgrHdr").Rows(0).Item("BusnDt") = strBusnDt
                        dsDep.Tables("INT_tInstLdgrHdr").Rows(0).Item("BrID") = strOprBrID
                        dsDep.Tables("INT_tInstLdgrHdr").Rows(0).Item("CyID") = strCyID
                        ' Adds a task that returns focus to the account field, with every other
                        ' flag written as empty.
                        FnTaskGroup(dsDep, "TXTAcctID", , , , , , "TXTAcctID")
                        ' dsDum is emptied before the product lookup and reloaded only when it
                        ' returns "-1". Otherwise the product and appropriation flag are cleared.
                        If dsDum.Tables.Count <> 0 Then
                            If dsDum.Tables(0).Rows.Count <> 0 Then
                                dsDep.Tables(strTName).Rows(0).Item("PrdID") = dsDum.Tables(0).Rows(0).Item("PrdID")
                                dsDep.Tables("TBLCONTROL").Rows(0).Item("AppropReq") = dsDum.Tables(0).Rows(0).Item("ShowApprop")
                                dsDep.Tables(strTName).Rows(0).Item("BrID") = strOprBrID

                            End If
                        Else
                            dsDep.Tables(strTName).Rows(0).Item("PrdID") = ""
                            dsDep.Tables("TBLCONTROL").Rows(0).Item("AppropReq") = ""

                        End If
                        RtnValue(0) = "-1"
                    Else
                        RtnValue(0) = "0"
                        Dim VMsg As String = objXMLMsg.FnGetMsg("V031", strLang, "OprID", "DEP_tInstLdgrHdr", ScrXmlCaption)
                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "V031", "VALIDATION", VMsg)
                    End If
                Case "V", "U", "M", "H", "G"
                    ' FnSelect reparses the XML, fills dsDep and decides success. On success V
                    ' marks DynTlBrChange as "P|Y" and every other fetch tag as "D|Y".
                    RtnValue = FnSelect(strXml)
                    If RtnValue(0) <> "0" Then
                        If strOperation = "V" Then
                            dsDep.Tables("TBLCONTROLDEF").Rows(0).Item("DynTlBrChange") = "P" & "|" & "Y"
                        Else
                            dsDep.Tables("TBLCONTROLDEF").Rows(0).Item("DynTlBrChange") = "D" & "|" & "Y"
                        End If
                        RtnValue(0) = "-1"
                    End If
            End Select

            ' Whatever branch ran, dsDep and ColnEntVar are serialized together with the
            ' accumulated messages into the second slot.
            RtnValue(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsDep, StrErrMsg)
            Return RtnValue
        Catch ex As Exception
            Throw
        Finally
            ' Closes the connection opened for N; the routines behind FnSelect close their own
            ' connections as well.
            objTxn.FuncCloseConnection(strUniqueID)
        End Try

    End Function




    ''' <summary>
    ''' Writes one UI instruction into TBLOMTASK for control CtlID. By default it overwrites the
    ''' last existing row; with IsNewDataRow it targets the slot after the last row and adds it. A
    ''' Char flag left at Nothing, which is ChrW(0), is stored as an empty string, so an omitted
    ''' flag clears an older value. Example: FnTaskGroup(ds, "TXTAcctID", , , , , "Y", "TXTAcctID")
    ''' leaves CTLID TXTAcctID, CLEARCTL Y, FOCUSTOCTRL TXTAcctID and the other flags empty.
    ''' </summary>
    Public Function FnTaskGroup(ByRef dsTask As DataSet, ByVal CtlID As String, _
                                Optional ByVal yRnEnable As Char = Nothing, Optional ByVal yRnVisible As Char = Nothing, _
                                Optional ByVal yRnReadOnly As Char = Nothing, Optional ByVal yRnRowHide As Char = Nothing, _
                                Optional ByVal yRnClearCtl As Char = Nothing, _
                                Optional ByVal FocusToCtlID As String = Nothing, Optional ByVal IsNewDataRow As Boolean = False)

        Try

            Dim dr As DataRow
            Dim intRowIndex As Integer
            ' With no rows and IsNewDataRow False the index is -1 and the write below throws, so
            ' callers rely on TBLOMTASK arriving with at least one row.
            intRowIndex = dsTask.Tables("TBLOMTASK").Rows.Count - 1
            If IsNewDataRow = True Then
                intRowIndex = intRowIndex + 1
                ' The row is added only when it is not already present; with 2 rows the index
                ' becomes 2 and a third row is created.
                If dsTask.Tables("TBLOMTASK").Rows.Count <= intRowIndex Then
                    dr = dsTask.Tables("TBLOMTASK").NewRow
                    dsTask.Tables("TBLOMTASK").Rows.Add(dr)
                End If
            End If
            dsTask.Tables("TBLOMTASK").Rows(intRowIndex).Item("CTLID") = CtlID

            If yRnEnable <> Nothing Then
                dsTask.Tables("TBLOMTASK").Rows(intRowIndex).Item("ENABLE") = yRnEnable
            Else
                dsTask.Tables("TBLOMTASK").Rows(intRowIndex).Item("ENABLE") = ""
            End If

            If yRnVisible <> Nothing Then
                dsTask.Tables("TBLOMTASK").Rows(intRowIndex).Item("VISIBLE") = yRnVisible
            Else
                dsTask.Tables("TBLOMTASK").Rows(intRowIndex).Item("VISIBLE") = ""
            End If

            If yRnReadOnly <> Nothing Then
                dsTask.Tables("TBLOMTASK").Rows(intRowIndex).Item("READONLY") = yRnReadOnly
            Else
                dsTask.Tables("TBLOMTASK").Rows(intRowIndex).Item("READONLY") = ""
            End If

            If yRnRowHide <> Nothing Then
                dsTask.Tables("TBLOMTASK").Rows(intRowIndex).Item("ROWHIDE") = yRnRowHide
            Else
                dsTask.Tables("TBLOMTASK").Rows(intRowIndex).Item("ROWHIDE") = ""
            End If

            If yRnClearCtl <> Nothing Then
                dsTask.Tables("TBLOMTASK").Rows(intRowIndex).Item("CLEARCTL") = yRnClearCtl
            Else
                dsTask.Tables("TBLOMTASK").Rows(intRowIndex).Item("CLEARCTL") = ""
            End If

            ' For a String, Nothing compares equal to the empty string, so an empty FocusToCtlID
            ' also goes to the Else branch; both paths store an empty value.
            If FocusToCtlID <> Nothing Then
                dsTask.Tables("TBLOMTASK").Rows(intRowIndex).Item("FOCUSTOCTRL") = FocusToCtlID
            Else
                dsTask.Tables("TBLOMTASK").Rows(intRowIndex).Item("FOCUSTOCTRL") = ""
            End If

        Catch ex As Exception

            Throw
        End Try
    End Function

    ''' <summary>
    ''' Entry point for the save-side tags. FnAsgnXMLToStrVar loads the shared fields and marks
    ''' TxnSrc as M; because it takes the XML by reference, the routines below receive the marked
    ''' XML. NC, MC, GC, VA, A and R go to FnConfirm, NF and GF save a draft, VR rejects and P
    ''' prints. Any other tag returns the unset array.
    ''' </summary>
    Public Function FnSetToDB(ByVal strXml As String, ByVal AllowOverride As Boolean) As String()
        Dim RtnValue(2) As String
        Try
            FnAsgnXMLToStrVar(strXml, ColnEntVar, dsDep)

            Select Case strOperation
                Case "NC", "MC", "GC", "VA", "A", "R"
                    RtnValue = FnConfirm(strXml, AllowOverride)
                Case "NF", "GF"
                    RtnValue = FnSetDraft(strXml)
                Case "VR"
                    RtnValue = FnReject(strXml, AllowOverride)
                Case "P"
                    RtnValue = Fnprint(strXml, AllowOverride)

            End Select
            Return RtnValue
        Catch ex As Exception
            Throw
        End Try

    End Function
    ''' <summary>
    ''' Deletes entry group intInsGrp for the operating branch and business date inside one
    ''' RepeatableRead transaction. On "-1" it commits with P002; otherwise it rolls back and uses
    ''' the second slot of the delete result as the message code. A separate result array is
    ''' returned, so the caller sees only "-1" or "0" plus the XML.
    ''' </summary>
    Public Function FnDeleteFrmDB(ByVal strXml As String, ByVal AllowOverride As Boolean) As String()

        Try
            Dim strAcctType As String
            Dim strOperation As String
            Dim RtnValue(2) As String
            ' The local strBrID hides the field of the same name: the account-type lookup uses the
            ' header branch, while the delete uses strOprBrID.
            Dim strBrID As String
            Dim StrPrdID As String
            Dim StrAcctID As String
            Dim RtnValue1(2) As String


            FnAsgnXMLToStrVar(strXml, ColnEntVar, dsDep)
            strBrID = dsDep.Tables("INT_tInstLdgrHdr").Rows(0).Item("BrID")
            StrPrdID = dsDep.Tables("INT_tInstLdgrHdr").Rows(0).Item("PrdID")
            StrAcctID = dsDep.Tables("INT_tInstLdgrHdr").Rows(0).Item("AcctID")

            strConn = objBConfg.GetCnStr
            objTxn.FuncCreateConnection(strUniqueID, strConn)
            objTxn.FuncBeginTransaction(strUniqueID, DAComCon.UdtTransactionLevel.RepeatableRead)
            strTxnFlg = "Y"
            ' Takes the first cell of the first returned table as the account type; no table or no
            ' row throws, which is caught, rolled back and rethrown.
            strAcctType = objTdll.FnXMLToDS(objDal.Fn_INT_sSelAcctType(strUniqueID, strBrID, StrPrdID, StrAcctID)(1)).Tables(0).Rows(0).Item(0)
            RtnValue = ObjILP.FnDeleteInstLdgrEntry(strUniqueID, strOprBrID, strBusnDt, intInsGrp, strAcctType, "Y")

            If RtnValue(0) = "-1" Then
                objTxn.FuncCommitTransaction(strUniqueID)
                RtnValue1(0) = "-1"
                StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P002", "Process", objTdll.FNReadResource("P002", strLang, "MSG"))
            Else
                objTxn.FuncRollbackTransaction(strUniqueID)
                RtnValue1(0) = "0"
                StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, RtnValue(1), "Process", objTdll.FNReadResource(RtnValue(1), strLang, "MSG"))
            End If
            RtnValue1(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsDep, StrErrMsg)
            Return RtnValue1

        Catch ex As Exception
            If (strTxnFlg = "Y") Then
                objTxn.FuncRollbackTransaction(strUniqueID)
            End If
            Throw
        Finally
            objTxn.FuncCloseConnection(strUniqueID)
        End Try
    End Function

    Public Function FnRtnListItem(ByVal strPurpose As String, ByVal strxml As String) As String
        Try
            Dim collItem As New Collection
            Dim collType As New Collection
            collItem = New Collection
            dsDep = New DataSet
            objXMLMsg.FuncGetXMLString(strxml, ColnEntVar, dsDep, StrErrMsg, XMLSchema)
            strUserID = objBnkSysGen.FnRtnEntColValue(ColnEntVar, "evUsrId")
            strMnuId = objBnkSysGen.FnRtnEntColValue(ColnEntVar, "evMnuId")
            strLogDt = objBnkSysGen.FnRtnEntColValue(ColnEntVar, "evDateTime")
            strUniqueID = strMnuId & strUserID & strLogDt

            Select Case strPurpose

                Case "BSOPR"
                    collItem.Add(objBnkSysGen.FnRtnEntColValue(ColnEntVar, "EVMNUID"))
                    collItem.Add(objBnkSysGen.FnRtnEntColValue(ColnEntVar, "EVBRID"))
                    collItem.Add("")
                    collType.Add("@p_MnuID")
                    collType.Add("@p_BrID")
                    collType.Add("@p_OprID")


                Case "CY"

            End Select
            ' The list component is initialized before every query.
            objBnkSys.FuncInitComp()

            dsDep = objBnkSys.FnRtnListItem(strUniqueID, strPurpose, collItem, collType)
            Return objTdll.FnDSToXML(dsDep)

        Catch ex As Exception
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Fills a blank screen with defaults from the environment: header business date, branch and
    ''' currency, plus operating branch and screen id in TBLCONTROL. For screen US2 the SunRevBrId
    ''' field also starts at the user's branch. No database call is made, and the status is "-1"
    ''' unless an exception occurs.
    ''' </summary>
    Public Function FnInitPage(ByVal strXml As String, ByVal AllowOverride As Boolean) As String()

        Dim RtnValue(2) As String
        Dim colItem As Collection
        Try
            dsDep = New DataSet
            objXMLMsg.FuncGetXMLString(strXml, ColnEntVar, dsDep, StrErrMsg, ScrXmlSchema)
            strMnuId = objBnkSysGen.FnRtnEntColValue(ColnEntVar, "evMnuId")
            objBnkSysGen.FnChngEntColValues(ColnEntVar, "EVRECSTATUS")
            dsDep.Tables("INT_tInstLdgrHdr").Rows(0).Item("BusnDt") = objBnkSysGen.FnRtnEntColValue(ColnEntVar, "evBusnsDt")
            dsDep.Tables("INT_tInstLdgrHdr").Rows(0).Item("BrID") = objBnkSysGen.FnRtnEntColValue(ColnEntVar, "evBrId")
            dsDep.Tables("INT_tInstLdgrHdr").Rows(0).Item("CyID") = objBnkSysGen.FnRtnEntColValue(ColnEntVar, "EVBRCYID")
            dsDep.Tables("TBLCONTROL").Rows(0).Item("OprBrID") = objBnkSysGen.FnRtnEntColValue(ColnEntVar, "evBrId")
            dsDep.Tables("TBLCONTROL").Rows(0).Item("ScrID") = objBnkSysGen.FnRtnEntColValue(ColnEntVar, "evScrId")
            If dsDep.Tables("TBLCONTROL").Rows(0).Item("ScrID") = "US2" Then
                dsDep.Tables("INT_tInstLdgrHdr").Rows(0).Item("SunRevBrId") = objBnkSysGen.FnRtnEntColValue(ColnEntVar, "evBrId")
            End If

            RtnValue(0) = "-1"
            RtnValue(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsDep, StrErrMsg)

            Return RtnValue

        Catch ex As Exception
            Throw
        End Try

    End Function

    ''' <summary>
    ''' Handles a UI event for a control. For screens whose group is INVES it first loads unit
    ''' figures; then, when the account field holds a value, it validates the account, fills branch
    ''' and account names and loads appropriation details. A validation failure or an appropriation
    ''' message clears the account field and returns "0"; otherwise focus returns to the account
    ''' field.
    ''' </summary>
    Public Function FnCallFrmUIEvent(ByVal strXml As String, _
                                     ByVal CtrlID As String, _
                                     ByVal EventName As String, ByVal AllowOverride As Boolean) As String()
        Try
            Dim RtnValue(2), RtnValue1(2), RtnValue2(2) As String
            Dim DsPrdDet, DsDesc, dsDesc1 As New DataSet
            Dim strChkBrPrdMap, stroprID, strtype, sAcctID, strAcctNo, srcBrID, strOverdueFlg As String
            Dim strAcctStatus, strOrgBrID, strLogDt As String
            Dim InsInfoStr(2) As String
            Dim dsRst, dsType, dsDueAmt As DataSet
            Dim Incr As Integer
            Dim rwRst, rwDAmt As DataRow
            Dim intODFlg As Integer
            Dim intODGrp As Integer
            Dim XmlSrc As String
            Dim PrdType As String
            Dim OprtnType As String
            Dim VMsg As String
            Dim intJ As Integer
            Dim dsApprop As DataSet
            Dim Poss As Integer
            Dim TXMLPos As String
            Dim TXMLApp As String
            Dim ApprFirstPos As String
            Dim strML As String
            Dim dsIMDet As DataSet
            Dim strCstPrc As String
            Dim strAVLlmt As String
            Dim strAppropMsgID As String
            Dim intAppropTransID As Integer
            Dim intAppropGrpID As Integer
            Dim dsRst1 As DataSet
            Dim drGM As DataRow

            ' The status starts at "-1", so a product type other than INT or BRS skips account
            ' validation and continues as valid.
            RtnValue(0) = "-1"
            dsDep = New DataSet

            objXMLMsg.FuncGetXMLString(strXml, ColnEntVar, dsDep, StrErrMsg, XMLSchema)
            FnAsgnXMLToStrVar(strXml, ColnEntVar, dsDep)

            strMnuId = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evMnuId")
            strCrtdBy = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evUsrId")
            strCrtdDt = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evLogDt")
            strLogDt = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evDateTime")
            ' Same key form that FnAsgnXMLToStrVar builds (menu, user, date-time), so
            ' FnFetchAppropDet's data calls reach the connection opened here.
            strUniqueID = strMnuId & strCrtdBy & strLogDt
            Dim ScrID As String = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evScrId")
            strAcctID = dsDep.Tables("INT_tInstLdgrHdr").Rows(0).Item("AcctID")
            strBrID = dsDep.Tables("INT_tInstLdgrHdr").Rows(0).Item("BrID")
            strPrdID = dsDep.Tables("INT_tInstLdgrHdr").Rows(0).Item("PrdID")
            ' The local stroprID hides the field; FnFetchAppropDet reads the field, which
            ' FnAsgnXMLToStrVar set from this same header OprID.
            stroprID = dsDep.Tables("INT_tInstLdgrHdr").Rows(0).Item("OprID")

            strConn = objBConfg.GetCnStr
            objTxn.FuncCreateConnection(strUniqueID, strConn)
            ' Group of the current screen; only the INVES group loads unit figures below.
            ApprFirstPos = objDal.FnFetchGroupID(strUniqueID, ScrID)
            strConn = objBConfg.GetCnStr
            objTxn.FuncCreateConnection(strUniqueID, strConn)

            If ApprFirstPos = "INVES" Then
                ' Operations 2753 and 2755 also receive CstPrc, NoUnPur and CostPriUnit; every
                ' other INVES operation receives only AvilUnit. The returned "Table" must have a
                ' row, or the read throws.
                If stroprID = "2753" Or stroprID = "2755" Then

                    InsInfoStr = objDal.FnFetchInsDetails(strUniqueID, strBrID, strPrdID, strAcctID, stroprID, ApprFirstPos)
                    dsIMDet = New DataSet
                    dsIMDet = objthedll.FnXMLToDS(InsInfoStr(1), "")
                    dsDep.Tables("TBLCONTROL").Rows(0).Item("AvilUnit") = dsIMDet.Tables("Table").Rows(0).Item("AvilUnit")
                    dsDep.Tables("TBLCONTROL").Rows(0).Item("CstPrc") = dsIMDet.Tables("Table").Rows(0).Item("CstPrc")
                    dsDep.Tables("TBLCONTROL").Rows(0).Item("NoUnPur") = dsIMDet.Tables("Table").Rows(0).Item("NoUnPur")
                    dsDep.Tables("TBLCONTROL").Rows(0).Item("CostPriUnit") = dsIMDet.Tables("Table").Rows(0).Item("CostPriUnit")
                Else
                    InsInfoStr = objDal.FnFetchInsDetails(strUniqueID, strBrID, strPrdID, strAcctID, stroprID, ApprFirstPos)
                    dsIMDet = objthedll.FnXMLToDS(InsInfoStr(1), "")
                    dsDep.Tables("TBLCONTROL").Rows(0).Item("AvilUnit") = dsIMDet.Tables("Table").Rows(0).Item("AvilUnit")
                End If
            End If

            ' Account validation runs only for the account field and only when an account id is
            ' present; any other case just adds a focus task.
            If CtrlID = "TXTAcctID" And strAcctID <> "" Then
                strConn = objBConfg.GetCnStr
                objTxn.FuncCreateConnection(strUniqueID, strConn)
                strOprtnType = _
                    objDal.Fn_SAM_sSelOprtnType(strUniqueID, dsDep.Tables("INT_tInstLdgrHdr").Rows(0).Item("OprID"))

                StrPrdType = objDal.Fn_SAM_sSelPrdType(strUniqueID, dsDep.Tables("INT_tInstLdgrHdr").Rows(0).Item("PrdID"))
                ' INT and BRS accounts use different status checks; each answers "-1" when the
                ' account passes, otherwise a failure whose second slot holds the failure rows.
                If StrPrdType = "INT" Then
                    RtnValue = objDal.Fn_INT_sValdAcctStat(strUniqueID _
                                                            , dsDep.Tables("INT_tInstLdgrHdr").Rows(0).Item("OprID") _
                                                            , dsDep.Tables("INT_tInstLdgrHdr").Rows(0).Item("BrID") _
                                                            , dsDep.Tables("INT_tInstLdgrHdr").Rows(0).Item("PrdID") _
                                                            , dsDep.Tables("INT_tInstLdgrHdr").Rows(0).Item("AcctID") _
                                                            , strMnuId _
                                                            , strOprBrID _
                                                            )

                ElseIf StrPrdType = "BRS" Then

                    RtnValue = objDALCom.Fn_SAM_sValdnAcctStatus1(strUniqueID _
                                                          , dsDep.Tables("INT_tInstLdgrHdr").Rows(0).Item("BrID") _
                                                          , dsDep.Tables("INT_tInstLdgrHdr").Rows(0).Item("PrdID") _
                                                          , dsDep.Tables("INT_tInstLdgrHdr").Rows(0).Item("AcctID") _
                                                          , strMnuId _
                                                          , strOprBrID _
                                                          , strOperation _
                                                          )


                End If
                If RtnValue(0) = "-1" Then
                    ' The description lookup is optional: if it fails or returns no table, the
                    ' names stay as they were and processing continues.
                    RtnValue1 = objDal.FnGetDescFld(strUniqueID, strBrID, strPrdID, strAcctID)
                    If RtnValue1(0) = "-1" Then

                        DsDesc = objTdll.FnXMLToDS(RtnValue1(1))
                        If DsDesc.Tables.Count > 0 Then

                            ' Requires a row in the first table whenever a table is returned.
                            dsDep.Tables("INT_tInstLdgrHdr").Rows(0).Item("DBrID") = DsDesc.Tables(0).Rows(0).Item("BrName")
                            dsDep.Tables("INT_tInstLdgrHdr").Rows(0).Item("DAcctID") = DsDesc.Tables(0).Rows(0).Item("AccountName")
                        End If
                    End If
                    ' FnFetchAppropDet answers "-1" or a message code. A code is read from
                    ' resources in strLang and appended under that code, the account field is
                    ' cleared and refocused, and the status becomes "0".
                    RtnValue(0) = FnFetchAppropDet()
                    If RtnValue(0) <> "-1" Then
                        FnTaskGroup(dsDep, "TXTAcctID", , , , , "Y", "TXTAcctID")

                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, RtnValue(0), "VALIDATION", objTdll.FNReadResource(RtnValue(0), strLang, "MSG"))
                        RtnValue(0) = "0"

                    Else

                        FnTaskGroup(dsDep, "TXTAcctID", , , , , , "TXTAcctID")

                    End If

                Else
                    ' Failed validation: clear and refocus the account field, then append one
                    ' message per failure row, built from ERRORNO and the caption of CTRL and
                    ' followed by the row's VALUE.
                    RtnValue(0) = "0"
                    FnTaskGroup(dsDep, "TXTAcctID", , , , , "Y", "TXTAcctID")
                    DsVald = New DataSet
                    DsVald = objTdll.FnXMLToDS(RtnValue(1))
                    For inti = 0 To DsVald.Tables(0).Rows.Count - 1
                        VMsg = objXMLMsg.FnGetMsg(DsVald.Tables(0).Rows(inti).Item("ERRORNO"), strLang, DsVald.Tables(0).Rows(inti).Item("CTRL"), "INT_tInstLdgrHdr", ScrXmlCaption)
                        VMsg = VMsg + " " + DsVald.Tables(0).Rows(inti).Item("VALUE")
                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, DsVald.Tables(0).Rows(inti).Item("ERRORNO"), "VALIDATION", VMsg)
                    Next
                End If
                objTxn.FuncCloseConnection(strUniqueID)
            Else
                FnTaskGroup(dsDep, "TXTAcctID", , , , , , "TXTAcctID")
                objTxn.FuncCloseConnection(strUniqueID)
            End If
            RtnValue(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsDep, StrErrMsg)
            Return RtnValue

        Catch ex As Exception
            ' Closes the connection opened above before rethrowing; the normal paths close it
            ' before serializing.
            objTxn.FuncCloseConnection(strUniqueID)
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Collects overdue and pending amounts for the header account into TBLCONTROL ActualApp and
    ''' PendingApp as attribute-form XML, and for menu AM45 also the share sale list into ShareApp.
    ''' It answers "-1" when nothing stops the account, or a message code when a lookup returns a
    ''' one-column table, whose first cell is that code. An account already listed in ActualApp is
    ''' not fetched again. The caller must have opened the connection under strUniqueID.
    ''' </summary>
    Private Function FnFetchAppropDet() As String

        Try
            Dim dsRSt, dsAppr, dsAPP As New DataSet
            Dim strAppr(2) As String
            Dim dvRst As DataView
            Dim incr As Integer
            Dim strValueDt As String
            Dim strPendingAppr As String
            Dim strActualAppr As String
            Dim strShareAppr As String
            Dim TxnXMLPos As String
            Dim TxnXMLApp As String
            Dim ApprFirstPos As String

            Dim strShareRst() As String


            strAppr(0) = "-1"
            ' Operation type for the field stroprID, passed to the overdue query below.
            strOprtnType = objDal.Fn_SAM_sSelOprtnType(strUniqueID, stroprID)
            strPendingAppr = dsDep.Tables("TBLCONTROL").Rows(0).Item("PendingApp")
            strActualAppr = dsDep.Tables("TBLCONTROL").Rows(0).Item("ActualApp")
            strShareAppr = dsDep.Tables("TBLCONTROL").Rows(0).Item("ShareApp")

            ' An empty pending list starts as a single record whose attributes are empty.
            If strPendingAppr = "" Then
                strPendingAppr = "<Apprptn><ApprRec OptnType="""" OverDueAmt="""" PendAmt="""" OSAmt="""" /></Apprptn>"
            End If
            If strShareAppr = "" Then
                strShareAppr = "<Apprptn><ApprRec insGrpID="" BusnDt="" QuantityBought="" NetRtPur="" QuantitySold="" RemainingQty="" TotalValue=""/></Apprptn>"
            End If
            ' Only menu AM45 checks share sales: a multi-column answer is stored as ShareApp, a
            ' one-column answer clears ShareApp and returns its first cell as a message code, and
            ' a failed or empty answer changes nothing.
            If strMnuId = "AM45" Then
                strShareRst = objDal.Fn_INT_sSelShareSale(strUniqueID, dsDep.Tables("INT_tInstLdgrHdr").Rows(0).Item("BrID"), dsDep.Tables("INT_tInstLdgrHdr").Rows(0).Item("PrdID"), dsDep.Tables("INT_tInstLdgrHdr").Rows(0).Item("AcctID"))
                If strShareRst(0) = "-1" Then
                    dsAPP = objTdll.FnXMLToDS(strShareRst(1), "")
                    If dsAPP.Tables.Count <> 0 Then
                        If dsAPP.Tables(0).Rows.Count <> 0 Then
                            If dsAPP.Tables(0).Columns.Count <> 1 Then
                                strShareAppr = objTdll.FnXMLInAttrFrmt(dsAPP)
                                dsDep.Tables("TBLCONTROL").Rows(0).Item("ShareApp") = strShareAppr
                            Else
                                dsDep.Tables("TBLCONTROL").Rows(0).Item("ShareApp") = ""
                                Return dsAPP.Tables(0).Rows(0).Item(0)
                            End If
                        End If
                    End If
                End If
            End If
            If strActualAppr <> "" Then
                dsRSt = objTdll.FnXMLToDS(strActualAppr, "")
                dvRst = New DataView(dsRSt.Tables(0))
                ' The filter is set on the default view of the parsed table and the count below
                ' reads that same view, so it counts records already listed for this AcctID, PrdID
                ' and BrID; the values are placed inside single quotes.
                dvRst.Table.DefaultView.RowFilter = "AcctID='" & dsDep.Tables("INT_tInstLdgrHdr").Rows(0).Item("AcctID") & "' and PrdID='" & dsDep.Tables("INT_tInstLdgrHdr").Rows(0).Item("PrdID") & "' and BrID='" & dsDep.Tables("INT_tInstLdgrHdr").Rows(0).Item("BrID") & "'"
                If dvRst.Table.DefaultView.Count = 0 Then

                    ' The business date is passed as both date arguments of the overdue query.
                    dsAppr = objTdll.FnXMLToDS(ObjApprptn.FnGetODAmt(strUniqueID, dsDep.Tables("INT_tInstLdgrHdr").Rows(0).Item("AcctID"), dsDep.Tables("INT_tInstLdgrHdr").Rows(0).Item("PrdID"), dsDep.Tables("INT_tInstLdgrHdr").Rows(0).Item("BrID"), dsDep.Tables("INT_tInstLdgrHdr").Rows(0).Item("OprID"), strBusnDt, strBusnDt, strOprtnType), "")
                    ' A one-column answer is a message code and ends the method before anything is
                    ' stored.
                    If dsAppr.Tables.Count <> 0 AndAlso dsAppr.Tables(0).Rows.Count <> 0 AndAlso dsAppr.Tables(0).Columns.Count = 1 Then
                        Return dsAppr.Tables(0).Rows(0).Item(0)
                    End If
                    If strActualAppr = "" Then
                        strActualAppr = strActualAppr + objTdll.FnXMLInAttrFrmt(dsAppr)
                    Else
                        ' Merges by cutting the new root's opening tag and putting the rest in
                        ' place of the existing closing tag. Example: "<Apprptn><ApprRec
                        ' a/></Apprptn>" plus "<Apprptn><ApprRec b/></Apprptn>" gives
                        ' "<Apprptn><ApprRec a/><ApprRec b/></Apprptn>". PendingApp is set to the
                        ' same merged text, replacing its earlier content.
                        TxnXMLApp = objTdll.FnXMLInAttrFrmt(dsAppr).Replace("<Apprptn>", "")
                        strPendingAppr = strActualAppr.Replace("</Apprptn>", TxnXMLApp)
                        strActualAppr = strActualAppr.Replace("</Apprptn>", TxnXMLApp)

                        dsDep.Tables("TBLCONTROL").Rows(0).Item("PendingApp") = strPendingAppr
                        dsDep.Tables("TBLCONTROL").Rows(0).Item("ActualApp") = strActualAppr
                    End If
                    Return "-1"
                Else
                    ' The account is already listed, so nothing is fetched.
                    Return "-1"
                End If

            Else


                ' No list yet: a multi-column result becomes ActualApp while PendingApp keeps its
                ' current or template value; a one-column result clears both and returns its code;
                ' an empty result leaves TBLCONTROL unchanged and answers "-1".
                dsAppr = objTdll.FnXMLToDS(ObjApprptn.FnGetODAmt(strUniqueID, dsDep.Tables("INT_tInstLdgrHdr").Rows(0).Item("AcctID"), dsDep.Tables("INT_tInstLdgrHdr").Rows(0).Item("PrdID"), dsDep.Tables("INT_tInstLdgrHdr").Rows(0).Item("BrID"), dsDep.Tables("INT_tInstLdgrHdr").Rows(0).Item("OprID"), strBusnDt, strBusnDt, strOprtnType), "")

                If dsAppr.Tables.Count <> 0 Then
                    If dsAppr.Tables(0).Rows.Count <> 0 Then

                        If dsAppr.Tables(0).Columns.Count <> 1 Then

                            strActualAppr = objTdll.FnXMLInAttrFrmt(dsAppr)

                            dsDep.Tables("TBLCONTROL").Rows(0).Item("PendingApp") = strPendingAppr
                            dsDep.Tables("TBLCONTROL").Rows(0).Item("ActualApp") = strActualAppr
                            Return "-1"

                        Else
                            dsDep.Tables("TBLCONTROL").Rows(0).Item("PendingApp") = ""
                            dsDep.Tables("TBLCONTROL").Rows(0).Item("ActualApp") = ""

                            Return dsAppr.Tables(0).Rows(0).Item(0)

                        End If
                    End If
                End If

            End If
            Return "-1"
        Catch ex As Exception
            Throw
        End Try

    End Function

    ''' <summary>
    ''' Posts a new entry group. It zeroes InsGrpID unless the record came through CHKForIDH, checks
    ''' an optional SunRevTxnId, opens a RepeatableRead transaction, runs business validation, posts
    ''' by account type, then writes the group through the _H routine or queues it as unauthorized.
    ''' It commits only when the final status is "-1"; the posting's messages replace StrErrMsg and
    ''' are followed by P020 or P006 and by P023 with the new group number. With an empty BOXML
    ''' nothing is posted.
    ''' </summary>
    Private Function FnInsertTransDet(ByVal strXML As String, ByVal AllowOverride As Boolean) As String()

        Try
            Dim RtnValue(2) As String



            Dim dsHdrCt, dsLedgr As DataSet
            Dim strAcctType As String
            Dim strBrID, DrType As String
            Dim dvSelHdr As DataView
            Dim LnkBrID, LnkPrdID, LnkAcctID As String
            Dim RtnValue1(2) As String
            Dim RtnValue2(4) As String
            Dim TxnDet, flag, blapprtag As String
            Dim RtnValue3(2) As String
            flag = "N"
            Dim strList(2), strList1(4) As String
            Dim bool_ChkCurLimit As Boolean
            Dim bool_ChkBalCurLmt As Boolean
            Dim VMsg As String
            dsHdrCt = New DataSet
            dsLedgr = New DataSet
            bool_ChkBalCurLmt = True
            strTxnFlg = ""
            DsVald = New DataSet
            Dim intincrCtr As Integer
            ' Reparses without FnAsgnXMLToStrVar, so operation, ids, dates and strUniqueID are the
            ' values FnSetToDB loaded for this request.
            objXMLMsg.FuncGetXMLString(strXML, ColnEntVar, dsDep, StrErrMsg, XMLSchema)
            ' InsGrpID 0 lets posting allocate the group; the XML is re-serialized right after so
            ' the posting routine receives the zero.
            If strIDHFetch <> "Y" Then
                dsDep.Tables("INT_tInstLdgrHdr").Rows(0).Item("InsGrpID") = 0
            End If
            strXML = objXMLMsg.FuncSetXMLString(ColnEntVar, dsDep, StrErrMsg)
            '********************************
            If strBsnsXML <> "" Then
                strConn = objBConfg.GetCnStr
                objTxn.FuncCreateConnection(strUniqueID, strConn)

                Dim strRevTxnAcctID As String
                Dim strRevTxnID As String
                Dim strSunBrId As String
                Dim strSunBusnDt As String
                Dim strRevchkRes() As String
                ' Only NC entries whose header has a SunRevTxnId column check the reversal
                ' reference, and an empty reference skips it. An answer of "0" returns V002 with
                ' that field's caption before any transaction starts.
                If (strOperation = "NC" And dsDep.Tables("INT_tInstLdgrHdr").Columns.Contains("SunRevTxnId")) Then
                    strRevchkRes = New String(2) {}
                    strRevTxnAcctID = dsDep.Tables("INT_tInstLdgrHdr").Rows(0).Item("AcctID")
                    strRevTxnID = dsDep.Tables("INT_tInstLdgrHdr").Rows(0).Item("SunRevTxnId")
                    strSunBrId = dsDep.Tables("INT_tInstLdgrHdr").Rows(0).Item("SunRevBrId")
                    strSunBusnDt = dsDep.Tables("INT_tInstLdgrHdr").Rows(0).Item("SunRevBusnsDt")
                    If strRevTxnID <> "" Then
                        strRevchkRes = objDal.FunChkStrRevTxnID(strUniqueID, strRevTxnAcctID, strSunBrId, strSunBusnDt, strRevTxnID)
                        If (strRevchkRes(0) = "0") Then
                            Dim strAssgnMsg As String
                            StrtblNm = "INT_tInstLdgrHdr"
                            StrFldNm = "SunRevTxnId"
                            StrMsgParam = clsXMLMessage.FnReadCaption(ScrXmlCaption, StrtblNm, StrFldNm)
                            strerrmsg1 = objTdll.FNReadResource("V002", strLang, "MSG")
                            strAssgnMsg = clsXMLMessage.FnAssgnMsgParam(StrMsgParam, strerrmsg1)
                            StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "V002", "VALIDATION", strAssgnMsg)
                            RtnValue(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsDep, StrErrMsg)
                            RtnValue(0) = "0"
                            Return RtnValue

                        End If
                    End If
                End If
                ' The transaction begins only after the reversal check, so that early return has
                ' nothing to roll back; the Finally block still closes the connection.
                objTxn.FuncBeginTransaction(strUniqueID, DAComCon.UdtTransactionLevel.RepeatableRead)
                strTxnFlg = "Y"
                Dim strBrId1, strPrdID1 As String

                strBrId1 = dsDep.Tables("INT_tInstLdgrHdr").Rows(0).Item("BrID")
                strPrdID1 = dsDep.Tables("INT_tInstLdgrHdr").Rows(0).Item("PrdID")
                Dim strAcctID1 As String
                strAcctID1 = dsDep.Tables("INT_tInstLdgrHdr").Rows(0).Item("AcctID")
                StrPrdType = objDal.Fn_SAM_sSelPrdType(strUniqueID, dsDep.Tables("INT_tInstLdgrHdr").Rows(0).Item("PrdID"))
                ' INT products read the account type from the database; any other product type
                ' gets account type BRS, while the posting routine below is still chosen by
                ' StrPrdType.
                If StrPrdType = "INT" Then
                    strAcctType = objTdll.FnXMLToDS(objDal.Fn_INT_sSelAcctType(strUniqueID, strBrId1, strPrdID1, strAcctID1)(1)).Tables(0).Rows(0).Item(0)
                Else
                    strAcctType = "BRS"
                End If


                ' The approval check runs inside the transaction with the current group number;
                ' "0" gives strAppTag "Y" and any other answer "N".
                RtnValue = objApprval.FnChkApprvTXN(strUniqueID, FnRtnXMLForApprvl())
                If RtnValue(0) = "0" Then
                    strAppTag = "Y"
                Else
                    strAppTag = "N"
                End If
                strOprtnType = objDal.Fn_SAM_sSelOprtnType(strUniqueID, stroprID)
                ' Business validation of BOXML; here any answer other than "0" lets posting go
                ' ahead, whereas update requires exactly "-1".
                strList = objDALCom.Fn_SAM_sBusnsValdn(strUniqueID, strBsnsXML, strMnuId, strOprBrID)
                If strList(0) = "-1" Then


                End If
                If strList(0) <> "0" Then

                    ObjILP.ScrXmlCaption = ScrCaptnSchema
                    ' Account type SUN is checked first, then product BRS; everything else is
                    ' posted as INT.
                    If strAcctType = "SUN" Then
                        RtnValue2 = _
                            ObjILP.FnInsertInstLdgrEntry(strUniqueID, strXML, "SUN", "", AllowOverride, 0)
                    ElseIf StrPrdType = "BRS" Then
                        RtnValue2 = ObjILP.FnInsertInstLdgrEntry(strUniqueID, strXML, "BRS", "", AllowOverride, 0)
                    Else
                        RtnValue2 = _
                            ObjILP.FnInsertInstLdgrEntry(strUniqueID, strXML, "INT", "", AllowOverride, 0)

                    End If
                    ' Posting answers with five slots: status, the allocated group number in slot
                    ' 1 and its messages in slot 4, which replace the text gathered so far.
                    If RtnValue2(0) = "-1" Then
                        RtnValue(0) = RtnValue2(0)
                        StrErrMsg = RtnValue2(4)
                        intInsGrp = RtnValue2(1)


                        ' The result of this second step replaces the status, so a failure here
                        ' also rolls back the posting.
                        If strAppTag = "Y" Then
                            If StrPrdType = "BRS" Then
                                RtnValue = _
                                    objDal.Func_BRS_sINSInstLdgr_H(strOprBrID, intInsGrp, strBusnDt, strUniqueID)
                            Else
                                RtnValue = _
                                     objDal.Func_INT_sINSInstLdgr_H(strOprBrID, intInsGrp, strBusnDt, strUniqueID)
                            End If
                        Else
                            RtnValue = _
                                objApprval.FnInsertUnauthTxn(strUniqueID, FnRtnXMLForApprvl())

                        End If
                        ' For a draft confirm (GC) the draft keyed by HDU_PK_ID is deleted inside
                        ' the same transaction; P027 is appended when the preceding step answered
                        ' "0".
                        If strOperation = "GC" Then
                            objDraft.FnInitComp()
                            objDraft.FnDeleteDraft(strUniqueID, strPKID)
                            If RtnValue(0) = "0" Then
                                StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P027", "Process", objTdll.FNReadResource("P027", strLang, "MSG"))
                            End If
                        End If


                    Else
                        ' Posting failure: "0" with "0" in slot 1 keeps the existing messages; "0"
                        ' with other text puts that text in place of StrErrMsg and sets flag.
                        If RtnValue2(0) = "0" And RtnValue2(1) = "0" Then
                            RtnValue(0) = "0"
                        ElseIf RtnValue2(0) = "0" Then
                            StrErrMsg = RtnValue2(1)
                            flag = "Y"
                            RtnValue(0) = RtnValue2(0)
                        End If
                    End If
                Else
                    ' Validation failure: one message per ERRORNO row, status "0", and flag set.
                    DsVald = objTdll.FnXMLToDS(strList(1))
                    For inti = 0 To DsVald.Tables(0).Rows.Count - 1
                        VMsg = objXMLMsg.FnGetMsg(DsVald.Tables(0).Rows(inti).Item("ERRORNO"), strLang, DsVald.Tables(0).Rows(inti).Item("CTRL"), "INT_tInstLdgrHdr", ScrXmlCaption)
                        VMsg = VMsg + " " + DsVald.Tables(0).Rows(inti).Item("VALUE")
                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, DsVald.Tables(0).Rows(inti).Item("ERRORNO"), "VALIDATION", VMsg)
                    Next
                    RtnValue(0) = "0"
                    RtnValue(1) = StrErrMsg
                    flag = "Y"
                End If
            End If
            ' strTxnFlg is cleared before the commit, so if the commit throws the catch block does
            ' not call rollback.
            If RtnValue(0) = "-1" Then
                strTxnFlg = "N"
                objTxn.FuncCommitTransaction(strUniqueID)
                ' The allocated group number is written back so the screen shows it.
                dsDep.Tables("INT_tInstLdgrHdr").Rows(0).Item("InsGrpID") = intInsGrp
                strMsgs = clsXMLMessage.FnAssgnMsgParam(intInsGrp.ToString(), objTdll.FNReadResource("P023", strLang, "MSG"))

                If strAppTag = "Y" Then
                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P020", "Process", objTdll.FNReadResource("P020", strLang, "MSG"))

                Else
                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P006", "Process", objTdll.FNReadResource("P006", strLang, "MSG"))

                End If
                StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P023", "Process", strMsgs)
            Else

                ' Both failure branches roll back and show group 1 instead of 0; flag only records
                ' whether the messages came from posting or validation.
                If RtnValue(0) = "0" And flag = "N" Then
                    objTxn.FuncRollbackTransaction(strUniqueID)

                    If dsDep.Tables("INT_tInstLdgrHdr").Rows(0).Item("InsGrpID") = 0 Then
                        dsDep.Tables("INT_tInstLdgrHdr").Rows(0).Item("InsGrpID") = 1
                    End If
                    strTxnFlg = "N"


                Else
                    objTxn.FuncRollbackTransaction(strUniqueID)
                    If dsDep.Tables("INT_tInstLdgrHdr").Rows(0).Item("InsGrpID") = 0 Then
                        dsDep.Tables("INT_tInstLdgrHdr").Rows(0).Item("InsGrpID") = 1
                    End If


                    strTxnFlg = "N"


                End If

            End If
            RtnValue(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsDep, StrErrMsg)
            Return RtnValue
        Catch ex As Exception
            If (strTxnFlg = "Y") Then
                objTxn.FuncRollbackTransaction(strUniqueID)
            End If
            Throw
        Finally
            objTxn.FuncCloseConnection(strUniqueID)
        End Try
    End Function
    ''' <summary>
    ''' Saves a modified entry group, following FnInsertTransDet with these differences: InsGrpID is
    ''' kept, the approval check runs before the transaction begins, business validation must answer
    ''' exactly "-1", a CHKForIDH record is posted through the insert routine and gets a new
    ''' unauthorized record, and any other record is updated and has its unauthorized record
    ''' updated. Success commits with P001; a plain failure rolls back with E001.
    ''' </summary>
    Private Function FnUpdateTransDet(ByVal strXML As String, ByVal AllowOverride As Boolean) As String()


        Try
            Dim strAcctType, strGLType As String
            Dim strList(2), strList1(4) As String
            Dim RtnValue(2) As String
            Dim strDrType, strBrID, StrPrdID, strAcctID As String
            Dim RtnValue3(2) As String
            Dim blapprtag As String
            Dim flag As String
            flag = "N"
            DsVald = New DataSet
            ' Relies on the shared fields that FnSetToDB loaded through FnAsgnXMLToStrVar.
            objXMLMsg.FuncGetXMLString(strXML, ColnEntVar, dsDep, StrErrMsg, XMLSchema)

            If strBsnsXML <> "" Then
                strConn = objBConfg.GetCnStr
                objTxn.FuncCreateConnection(strUniqueID, strConn)

                Dim strRevTxnID As String
                Dim strRevTxnAcctID As String
                Dim strSunBrId As String
                Dim strSunBusnDt As String
                Dim strRevchkRes() As String
                If (strOperation = "NC" And dsDep.Tables("INT_tInstLdgrHdr").Columns.Contains("SunRevTxnId")) Then
                    strRevchkRes = New String(2) {}
                    strRevTxnAcctID = dsDep.Tables("INT_tInstLdgrHdr").Rows(0).Item("AcctID")
                    strRevTxnID = dsDep.Tables("INT_tInstLdgrHdr").Rows(0).Item("SunRevTxnId")
                    strSunBrId = dsDep.Tables("INT_tInstLdgrHdr").Rows(0).Item("SunRevBrId")
                    strSunBusnDt = dsDep.Tables("INT_tInstLdgrHdr").Rows(0).Item("SunRevBusnsDt")
                    If strRevTxnID <> "" Then
                        strRevchkRes = objDal.FunChkStrRevTxnID(strUniqueID, strRevTxnAcctID, strSunBrId, strSunBusnDt, strRevTxnID)
                        If (strRevchkRes(0) = "0") Then
                            Dim strAssgnMsg As String
                            StrtblNm = "INT_tInstLdgrHdr"
                            StrFldNm = "SunRevTxnId"
                            StrMsgParam = clsXMLMessage.FnReadCaption(ScrXmlCaption, StrtblNm, StrFldNm)
                            strerrmsg1 = objTdll.FNReadResource("V002", strLang, "MSG")
                            strAssgnMsg = clsXMLMessage.FnAssgnMsgParam(StrMsgParam, strerrmsg1)
                            StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "V002", "VALIDATION", strAssgnMsg)
                            RtnValue3(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsDep, StrErrMsg)
                            RtnValue3(0) = "0"
                            Return RtnValue3
                        End If
                    End If
                End If
                strBrID = dsDep.Tables("INT_tInstLdgrHdr").Rows(0).Item("BrID")
                StrPrdID = dsDep.Tables("INT_tInstLdgrHdr").Rows(0).Item("PrdID")
                strAcctID = dsDep.Tables("INT_tInstLdgrHdr").Rows(0).Item("AcctID")

                ' Unlike insert, the account type is read from the database for every product
                ' type except BRS.
                StrPrdType = objDal.Fn_SAM_sSelPrdType(strUniqueID, StrPrdID)
                If StrPrdType = "BRS" Then
                    strAcctType = "BRS"
                Else
                    strAcctType = objTdll.FnXMLToDS(objDal.Fn_INT_sSelAcctType(strUniqueID, strBrID, StrPrdID, strAcctID)(1)).Tables(0).Rows(0).Item(0)
                End If


                ' Unlike insert, the approval check runs before the transaction begins.
                RtnValue = objApprval.FnChkApprvTXN(strUniqueID, FnRtnXMLForApprvl())
                If RtnValue(0) = "0" Then
                    strAppTag = "Y"
                Else
                    strAppTag = "N"
                End If
                objTxn.FuncBeginTransaction(strUniqueID, DAComCon.UdtTransactionLevel.RepeatableRead)
                strTxnFlg = "Y"
                strList = objDALCom.Fn_SAM_sBusnsValdn(strUniqueID, strBsnsXML, strMnuId, strOprBrID)

                If strList(0) = "-1" Then



                    ObjILP.ScrXmlCaption = ScrCaptnSchema
                    ' CHKForIDH records are posted with the insert routine and all others with the
                    ' update routine; both pick SUN, BRS or INT as insert does.
                    If strIDHFetch = "Y" Then
                        If strAcctType = "SUN" Then
                            RtnValue3 = _
                                ObjILP.FnInsertInstLdgrEntry(strUniqueID, strXML, "SUN", "", AllowOverride, 0)

                        ElseIf StrPrdType = "BRS" Then
                            RtnValue3 = ObjILP.FnInsertInstLdgrEntry(strUniqueID, strXML, "BRS", "", AllowOverride, 0)
                        Else

                            RtnValue3 = _
                                ObjILP.FnInsertInstLdgrEntry(strUniqueID, strXML, "INT", "", AllowOverride, 0)
                        End If
                    Else
                        If strAcctType = "SUN" Then
                            RtnValue3 = _
                                ObjILP.FnUpdateInstLdgrEntry(strUniqueID, strXML, "SUN", "", AllowOverride, 0)

                        ElseIf StrPrdType = "BRS" Then
                            RtnValue3 = ObjILP.FnUpdateInstLdgrEntry(strUniqueID, strXML, "BRS", "", AllowOverride, 0)
                        Else

                            RtnValue3 = _
                                ObjILP.FnUpdateInstLdgrEntry(strUniqueID, strXML, "INT", "", AllowOverride, 0)
                        End If
                    End If
                    ' Slot 1 of the posting answer is the group number and slot 4 its messages.
                    If RtnValue3(0) = "-1" Then


                        StrErrMsg = RtnValue3(4)
                        intInsGrp = RtnValue3(1)
                        RtnValue(0) = "-1"
                        ' When approval is not needed, the _H write result decides
                        ' the next step. Otherwise RtnValue(0) stays "-1" from above.
                        If strAppTag = "Y" Then
                            If StrPrdType = "BRS" Then
                                RtnValue = _
                                    objDal.Func_BRS_sINSInstLdgr_H(strOprBrID, intInsGrp, strBusnDt, strUniqueID)
                            Else
                                RtnValue = _
                                     objDal.Func_INT_sINSInstLdgr_H(strOprBrID, intInsGrp, strBusnDt, strUniqueID)
                            End If
                        End If


                        ' Only a CHKForIDH record whose earlier steps succeeded gets a new
                        ' unauthorized record; every other case updates the existing one.
                        If strIDHFetch = "Y" And RtnValue(0) = "-1" Then
                            RtnValue = _
                                objApprval.FnInsertUnauthTxn(strUniqueID, FnRtnXMLForApprvl())

                        Else
                            ' This result goes into strList. A failure here also marks RtnValue as
                            ' failed, so the commit below does not run.
                            strList = _
                                objDal.FnUpdateUnauthTxn(strUniqueID, FnRtnXMLForApprvl())
                            If strList(0) <> "-1" Then
                                RtnValue(0) = "0"
                            End If

                        End If
                    Else
                        If RtnValue3(0) = "0" And RtnValue3(1) = "0" Then
                            RtnValue(0) = "0"
                        ElseIf RtnValue3(0) = "0" Then
                            StrErrMsg = RtnValue3(1)
                            flag = "Y"
                            RtnValue(0) = RtnValue3(0)
                        End If

                    End If
                Else
                    DsVald = objTdll.FnXMLToDS(strList(1))
                    For inti = 0 To DsVald.Tables(0).Rows.Count - 1
                        Dim VMsg As String
                        VMsg = objXMLMsg.FnGetMsg(DsVald.Tables(0).Rows(inti).Item("ERRORNO"), strLang, DsVald.Tables(0).Rows(inti).Item("CTRL"), "INT_tInstLdgrHdr", ScrXmlCaption)
                        VMsg = VMsg + " " + DsVald.Tables(0).Rows(inti).Item("VALUE")
                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, DsVald.Tables(0).Rows(inti).Item("ERRORNO"), "VALIDATION", VMsg)

                    Next
                    RtnValue(0) = "0"
                    RtnValue(1) = StrErrMsg
                    flag = "Y"
                End If
            End If
            ' Commits on "-1" with P001. Otherwise it rolls back and shows group 1 instead of 0;
            ' E001 is added only for a plain failure, since validation and posting failures
            ' already carry their own messages.
            If RtnValue(0) = "-1" Then
                strTxnFlg = "N"
                objTxn.FuncCommitTransaction(strUniqueID)
                StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P001", "PROCESS", objTdll.FNReadResource("P001", strLang, "MSG"))
            Else
                If RtnValue(0) = "0" And flag = "N" Then
                    objTxn.FuncRollbackTransaction(strUniqueID)
                    strTxnFlg = "N"
                    If dsDep.Tables("INT_tInstLdgrHdr").Rows(0).Item("InsGrpID") = 0 Then
                        dsDep.Tables("INT_tInstLdgrHdr").Rows(0).Item("InsGrpID") = 1
                    End If
                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "E001", "ERROR", objTdll.FNReadResource("E001", strLang, "MSG"))
                Else
                    objTxn.FuncRollbackTransaction(strUniqueID)
                    If dsDep.Tables("INT_tInstLdgrHdr").Rows(0).Item("InsGrpID") = 0 Then
                        dsDep.Tables("INT_tInstLdgrHdr").Rows(0).Item("InsGrpID") = 1
                    End If
                    strTxnFlg = "N"
                End If
            End If
            RtnValue(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsDep, StrErrMsg)

            Return RtnValue

        Catch ex As Exception
            If strTxnFlg = "Y" Then
                objTxn.FuncRollbackTransaction(strUniqueID)
            End If
            Throw
        Finally
            objTxn.FuncCloseConnection(strUniqueID)
        End Try

    End Function

    ''' <summary>
    ''' Approves a pending entry group in one RepeatableRead transaction: it checks that the group
    ''' is pending, asks the approval store to approve it and, on status "1", posts the approval for
    ''' the account type, writes through the _H routine and deletes the unauthorized record. Status
    ''' 2 gives P014, 3 gives P007, 4 gives V040, 5 gives P008, and 1 gives P003 plus P042 when the
    ''' posting reports a count. With no declared return type, the array reaches callers as Object.
    ''' </summary>
    Private Function FnApproveTransDet(ByVal strXML As String, ByVal AllowOverride As Boolean)

        Try
            Dim drXML As DataRow
            Dim srcBrID, strtype As String
            Dim Dvdatesel As DataView
            Dim ODGrp As Integer
            Dim sAcctID, AcctID As String
            Dim intOverDueFlg As Integer
            Dim dsDueAmt, dsRst As New DataSet
            Dim rwDAmt, rwRst As DataRow
            Dim strtxndt As String
            Dim inti, intj, intct As Integer
            Dim strAcctType As String
            Dim strDrType, strBrID, StrPrdID, strAcctID, strMsgInfo As String
            Dim blnChkBalLmt, blnChkCurLmt As Boolean
            Dim strList(2), strList1(4) As String
            Dim MstrErrMsg As String

            DsVald = New DataSet
            Dim RtnValue(2) As String
            blnChkBalLmt = True
            blnChkCurLmt = True
            ' strMsgID starts empty, so no process message is added unless a status sets one.
            strMsgID = ""
            objXMLMsg.FuncGetXMLString(strXML, ColnEntVar, dsDep, StrErrMsg, XMLSchema)
            strConn = objBConfg.GetCnStr
            Dim _strXML As String
            objTxn.FuncCreateConnection(strUniqueID, strConn)


            strBrID = dsDep.Tables("INT_tInstLdgrHdr").Rows(0).Item("BrID")
            StrPrdID = dsDep.Tables("INT_tInstLdgrHdr").Rows(0).Item("PrdID")
            strAcctID = dsDep.Tables("INT_tInstLdgrHdr").Rows(0).Item("AcctID")

            StrPrdType = objDal.Fn_SAM_sSelPrdType(strUniqueID, dsDep.Tables("INT_tInstLdgrHdr").Rows(0).Item("PrdID"))

            If StrPrdType = "INT" Then
                strAcctType = objTdll.FnXMLToDS(objDal.Fn_INT_sSelAcctType(strUniqueID, strBrID, StrPrdID, strAcctID)(1)).Tables(0).Rows(0).Item(0)

            Else
                strAcctType = "BRS"
            End If

            objTxn.FuncBeginTransaction(strUniqueID, DAComCon.UdtTransactionLevel.RepeatableRead)
            strTxnFlg = "Y"
            strOprtnType = objDal.Fn_SAM_sSelOprtnType(strUniqueID, stroprID)

            ' The check has to answer "-1" for approval to go ahead; any other answer passes
            ' straight to the commit decision below and rolls back only when it is "0".
            strList = objApprval.FnChkApprvTXN(strUniqueID, FnRtnXMLForApprvl())

            If strList(0) = "-1" Then
                strList = objApprval.FnApproveTXN(strUniqueID, FnRtnXMLForApprvl())
                ' Status "1" runs the posting steps; the other statuses only choose a message.
                If strList(0) = "1" Then
                    If strList(0) <> "0" Then
                        ObjILP.ScrXmlCaption = ScrCaptnSchema
                        If strAcctType = "SUN" Then
                            RtnValue = _
                                ObjILP.FnApproveInstLdgrEntry(strUniqueID, strXML, "SUN", "", AllowOverride, 0)

                        ElseIf StrPrdType = "BRS" Then
                            RtnValue = ObjILP.FnApproveInstLdgrEntry(strUniqueID, strXML, "BRS", "", AllowOverride, 0)
                        Else
                            RtnValue = _
                                       ObjILP.FnApproveInstLdgrEntry(strUniqueID, strXML, "INT", "", AllowOverride, 0)

                        End If
                        ' Slot 1 of the approval posting is the group number used for the _H write
                        ' and for the approval XML of the delete that follows.
                        If RtnValue(0) = "-1" Then
                            intInsGrp = RtnValue(1)
                            If StrPrdType = "BRS" Then
                                strList = _
                                    objDal.Func_BRS_sINSInstLdgr_H(strOprBrID, intInsGrp, strBusnDt, strUniqueID)
                            Else

                                strList = _
                                    objDal.Func_INT_sINSInstLdgr_H(strOprBrID, intInsGrp, strBusnDt, strUniqueID)
                            End If
                            If strList(0) = "-1" Then
                                strList = _
                                    objApprval.FnDeleteUnAuthTXN(strUniqueID, FnRtnXMLForApprvl())

                            End If
                        Else
                            ' A posting answer of "0" with "0" rolls back with no process message;
                            ' "0" with text puts that text in StrErrMsg and rolls back as well.
                            If RtnValue(0) = "0" And RtnValue(1) = "0" Then
                                strList(0) = "0"
                                strMsgID = ""
                            ElseIf RtnValue(0) = "0" Then
                                StrErrMsg = RtnValue(1)
                                strList(0) = RtnValue(0)
                            End If
                        End If
                    End If
                    ' Reached on status "1". When the posting's third slot is not "0" it fills the
                    ' P042 text, and P003 becomes the main message.
                    If strList(0) <> "0" Then
                        strMsgs = ""
                        If RtnValue(2) <> "0" Then
                            strMsgs = clsXMLMessage.FnAssgnMsgParam(RtnValue(2).ToString(), objTdll.FNReadResource("P042", strLang, "MSG"))
                        End If
                        strMsgID = "P003"

                    End If
                Else
                    ' Status "2" is turned into "-1"; statuses "3", "4" and "5" keep their value,
                    ' which also differs from "0". Example: "4" sets V040, then becomes "-1" below
                    ' and the transaction commits.
                    If strList(0) = "2" Then
                        strMsgID = "P014"
                        strList(0) = "-1"
                    ElseIf strList(0) = "3" Then
                        strMsgID = "P007"
                    ElseIf strList(0) = "4" Then
                        strMsgID = "V040"
                    ElseIf strList(0) = "5" Then
                        strMsgID = "P008"
                    End If
                End If

            End If

            ' The transaction commits whenever the last answer held in strList(0) is not "0", and
            ' the value is normalized to "-1" or "0" for the caller.
            If strList(0) <> "0" Then

                strList(0) = "-1"


                strTxnFlg = "N"
                objTxn.FuncCommitTransaction(strUniqueID)

            Else

                strList(0) = "0"

                strTxnFlg = "N"

                ' On rollback a group number of 0 is shown as 1.
                If dsDep.Tables("INT_tInstLdgrHdr").Rows(0).Item("InsGrpID") = 0 Then
                    dsDep.Tables("INT_tInstLdgrHdr").Rows(0).Item("InsGrpID") = 1
                End If

                objTxn.FuncRollbackTransaction(strUniqueID)

            End If


            If strMsgID <> "" Then



                StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, strMsgID, "Process", objTdll.FNReadResource(strMsgID, strLang, "MSG"))

                If strMsgs <> "" Then
                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P042", "Process", strMsgs)

                End If


            End If
            strList(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsDep, StrErrMsg)

            Return strList
        Catch ex As Exception
            If strTxnFlg = "Y" Then
                objTxn.FuncRollbackTransaction(strUniqueID)
            End If
            Throw
        Finally
            objTxn.FuncCloseConnection(strUniqueID)
        End Try
    End Function
    ''' <summary>
    ''' Reads an entry group and builds the grid XML for edit or view. For M and V it resets the
    ''' product from the operation, then reads OprID, InsGrpID, OprBrID, CHKForIDH and BusnDt from
    ''' dsDep, checks the record status and selects the ledger rows. It returns dsResult as
    ''' attribute XML, or "0" when status or rows are missing or a Msg column comes back, "2" for M
    ''' or "3" for V when no table is returned. It also sets strApprove and strReject and
    ''' accumulates appropriation XML.
    ''' </summary>
    Private Function FnGetTxnDetForEdit() As String
        Try
            Dim srcBrID As String
            Dim ODGrp, Totalcount, TotalcountAppr, Totalcount1, incr, incr1, RowIndex, incrsub, rcount1 As Integer
            Dim binsgrpid, bprevGLID, bfirstime As Boolean
            Dim TAmount As Double
            Dim AcctID, txttokenno As String
            Dim dsdfltGL As DataSet
            Dim intOverDueFlg As Integer
            Dim dsDueAmt, dsRst As DataSet
            Dim rwDAmt, rwRst, rwItemr As DataRow
            Dim strtxndt, strPrdType As String
            Dim strMsgInfo, strGLType, strmsgX As String
            Dim blnChkBalLmt, blnChkCurLmt As Boolean
            Dim MstrErrMsg As String
            Dim RtnValue3() As String
            Dim blUdalyCumClTxtChanged, blIsNegTxtChanged, blIsBalLmtTxtChanged As Boolean
            Dim strList(2) As String

            Dim DsVald As DataSet
            Dim strValdn As String
            Dim dvItmRst As DataView


            Dim strBrId1, strPrdID1 As String

            Dim strIDHFetch1 As String
            Dim strSelTag As String
            Dim strSelJVNo As String
            Dim drDum As DataRow
            Totalcount = 1
            RowIndex = 0
            incr = 1
            dsDum = New DataSet
            dsHdrDet = New DataSet
            dsResult = New DataSet
            dsHdrUnqDet = New DataSet
            Dim strFASID() As String
            Dim drTmp As DataRow
            Dim DViewSun As DataView
            Dim strApprvd, strRejected As String
            Dim strFASID1 As String
            Dim strFASID2 As String
            Dim FltrStr As String
            Dim blnRejGLCnt As Boolean

            Dim blnApprvGLCnt As Boolean


            ' Only M and V reset the product from the operation; dsDum was emptied above, so a
            ' failed lookup clears PrdID and AppropReq.
            If strOperation = "M" Or strOperation = "V" Then
                strResult = objDal.Fn_SAM_sSelOprtnPrdID(strUniqueID, dsDep.Tables("INT_tInstLdgrHdr").Rows(0).Item("OprID"), strMnuId)

                If strResult(0) = "-1" Then
                    dsDum = objTdll.FnXMLToDS(strResult(1), "")

                End If
                If dsDum.Tables.Count <> 0 Then
                    If dsDum.Tables(0).Rows.Count <> 0 Then
                        dsDep.Tables("INT_tInstLdgrHdr").Rows(0).Item("PrdID") = dsDum.Tables(0).Rows(0).Item("PrdID")
                        dsDep.Tables("TBLCONTROL").Rows(0).Item("AppropReq") = dsDum.Tables(0).Rows(0).Item("ShowApprop")
                        dsDep.Tables("INT_tInstLdgrHdr").Rows(0).Item("BrID") = strOprBrID
                        dsDep.Tables("INT_tInstLdgrHdr").Rows(0).Item("CyID") = strCyID

                    End If
                Else
                    dsDep.Tables("INT_tInstLdgrHdr").Rows(0).Item("PrdID") = ""
                    dsDep.Tables("TBLCONTROL").Rows(0).Item("AppropReq") = ""

                End If
            End If

            objBnkSysGen.FnChngEntColValues(ColnEntVar, "EVRECSTATUS")

            rwItemr = dsDep.Tables("INT_tInstLdgrHdr").Rows(0)


            ' These values come from dsDep rather than from the fields, so callers have to put
            ' InsGrpID, OprBrID, CHKForIDH and BusnDt into dsDep before calling.
            stroprID = rwItemr.Item("OprID")
            intInsGrp = rwItemr.Item("InsGrpID")


            strJVNo = ""
            rwItemr = Nothing
            strOprBrID = dsDep.Tables("TBLCONTROL").Rows(0).Item("OprBrID")
            strIDHFetch = dsDep.Tables("TBLCONTROL").Rows(0).Item("CHKForIDH")
            strBusnDt = dsDep.Tables("INT_tInstLdgrHdr").Rows(0).Item("BusnDt")

            ' Selection tag passed to the ledger select: Y for H, V for V and N for every other
            ' tag.
            If strOperation = "H" Then
                strSelTag = "Y"
            ElseIf strOperation = "V" Then
                strSelTag = "V"
            Else
                strSelTag = "N"
            End If


            StrPrdType = objDal.Fn_SAM_sSelPrdType(strUniqueID, dsDep.Tables("INT_tInstLdgrHdr").Rows(0).Item("PrdID"))

            If StrPrdType = "BRS" Then

                strList = objDal.Func_BRS_sFetchRecdStat(strUniqueID, strOprBrID, intInsGrp, strBusnDt, strIDHFetch)
            Else
                strList = _
                    objDal.Func_INT_sFetchRecdStat(strUniqueID, strOprBrID, intInsGrp, strBusnDt, strIDHFetch)
            End If

            ' A status answer other than "0" is accepted only if its table has a row; that row's
            ' SendToEdit, LstModBy and LstModDt go into the environment.
            If strList(0) <> "0" Then
                dsDum = objTdll.FnXMLToDS(strList(1))
                If dsDum.Tables.Count > 0 Then

                    If dsDum.Tables(0).Rows.Count > 0 Then
                        objBnkSysGen.FnChngEntColValues(ColnEntVar, "evRecModifiedStatus", dsDum.Tables(0).Rows(0).Item("SendToEdit"))
                        objBnkSysGen.FnChngEntColValues(ColnEntVar, "evModifiedBy", dsDum.Tables(0).Rows(0).Item("LstModBy"))
                        objBnkSysGen.FnChngEntColValues(ColnEntVar, "evModifiedDate", dsDum.Tables(0).Rows(0).Item("LstModDt"))
                        strList(0) = "-1"
                    Else
                        strList(0) = "0"
                    End If
                Else
                    strList(0) = "0"

                End If
            End If
            If strList(0) <> "0" Then


                ' Builds the empty grid with one column per GL head of the operation; it has to
                ' run before any row is added.
                FnInitResultDS()

                If StrPrdType = "BRS" Then

                    strList = objDal.Func_BRS_sInstLdgr_SEL(strUniqueID, strMnuId, strOprBrID, stroprID, strBusnDt, intInsGrp, strSelTag, strJVNo, strIDHFetch)

                Else

                    strList = _
                        objDal.Func_INT_sInstLdgr_SEL(strUniqueID, strMnuId, strOprBrID, stroprID, strBusnDt, intInsGrp, strSelTag, strJVNo, strIDHFetch)
                End If

                dsDum = objTdll.FnXMLToDS(strList(1))

                If dsDum.Tables.Count <> 0 Then


                    ' A Msg column means the select answered with a message instead of rows.
                    If dsDum.Tables(0).Columns.Contains("Msg") <> True Then

                        ' TotalcountAppr is 1, so the outer loop runs once. The inner loop walks
                        ' the second table (index 1), one row per InsGrpSlNo, and matches each
                        ' against the detail rows of the first table (index 0).
                        TotalcountAppr = 1
                        incrsub = 0
                        For incrsub = 0 To TotalcountAppr - 1

                            For incr1 = 0 To dsDum.Tables(incr).Rows.Count - 1

                                ' The filter is placed on the table's default view and every read
                                ' below goes through that view, so Item(0) is the first detail row
                                ' for this serial number; a serial with no detail rows makes
                                ' Item(0) throw.
                                DViewSun = New DataView(dsDum.Tables(RowIndex))
                                DViewSun.Table.DefaultView.RowFilter = "InsGrpSlNo ='" & dsDum.Tables(incr).Rows(incr1).Item("insgrpSlno") & "'"
                                DViewSun.RowStateFilter = DataViewRowState.ModifiedCurrent


                                ' Totalcount1 counts the rows added so far, so Rows(Totalcount1)
                                ' is the row just added.
                                rwItemr = dsResult.Tables(0).NewRow
                                dsResult.Tables(0).Rows.Add(rwItemr)
                                drTmp = dsResult.Tables(0).Rows(Totalcount1)
                                strJVNo = DViewSun.Table.DefaultView.Item(0).Item("TxnJVNo")

                                ' The header is overwritten for every grid row, so after the loop
                                ' it carries the last row's account, branch, product and currency.
                                dsDep.Tables("INT_tInstLdgrHdr").Rows(0).Item("AcctID") = DViewSun.Table.DefaultView.Item(0).Item("AcctID")
                                dsDep.Tables("INT_tInstLdgrHdr").Rows(0).Item("BrID") = DViewSun.Table.DefaultView.Item(0).Item("BrID")
                                dsDep.Tables("INT_tInstLdgrHdr").Rows(0).Item("PrdID") = DViewSun.Table.DefaultView.Item(0).Item("PrdID")
                                dsDep.Tables("INT_tInstLdgrHdr").Rows(0).Item("CyID") = DViewSun.Table.DefaultView.Item(0).Item("CyID")
                                If strScrID = "US2" Then
                                    dsDep.Tables("INT_tInstLdgrHdr").Rows(0).Item("SunRevBrId") = DViewSun.Table.DefaultView.Item(0).Item("SunRevBrId")
                                    dsDep.Tables("INT_tInstLdgrHdr").Rows(0).Item("SunRevBusnsDt") = DViewSun.Table.DefaultView.Item(0).Item("SunRevBusnsDt")
                                    dsDep.Tables("INT_tInstLdgrHdr").Rows(0).Item("SunRevTxnId") = DViewSun.Table.DefaultView.Item(0).Item("SunRevTxnId")
                                End If


                                drTmp.Item("HeadName") = DViewSun.Table.DefaultView.Item(0).Item("SetlmntName")
                                drTmp.Item("BrID") = DViewSun.Table.DefaultView.Item(0).Item("BrID")
                                drTmp.Item("PrdID") = DViewSun.Table.DefaultView.Item(0).Item("PrdID")
                                drTmp.Item("AcctID") = DViewSun.Table.DefaultView.Item(0).Item("AcctID")
                                drTmp.Item("TxnBranch") = DViewSun.Table.DefaultView.Item(0).Item("TxnBrID")
                                drTmp.Item("TxnProduct") = DViewSun.Table.DefaultView.Item(0).Item("TxnPrdID")
                                drTmp.Item("TxnACNo") = DViewSun.Table.DefaultView.Item(0).Item("TxnAcctNo")
                                drTmp.Item("TxnJVNo") = DViewSun.Table.DefaultView.Item(0).Item("TxnJVNo")
                                drTmp.Item("TxnChqSlNo") = DViewSun.Table.DefaultView.Item(0).Item("InsGrpSlNo")
                                drTmp.Item("TxnChqNo") = DViewSun.Table.DefaultView.Item(0).Item("InstrNo")
                                drTmp.Item("TxnDraweeBnk") = DViewSun.Table.DefaultView.Item(0).Item("DrawnBnk")
                                drTmp.Item("TxnDraweeBrn") = DViewSun.Table.DefaultView.Item(0).Item("DrawnBr")
                                drTmp.Item("TxnInFavour") = DViewSun.Table.DefaultView.Item(0).Item("InFavourof")
                                drTmp.Item("GLType") = DViewSun.Table.DefaultView.Item(0).Item("GLHeadIdCD")
                                drTmp.Item("GLHead") = DViewSun.Table.DefaultView.Item(0).Item("GLHead")

                                ' Each date becomes text through cul.
                                If Not IsNothing(DViewSun.Table.DefaultView.Item(0).Item("InstrDt")) Then
                                    drTmp.Item("TxnChqDt") = Convert.ToString(DViewSun.Table.DefaultView.Item(0).Item("InstrDt"), cul)
                                Else
                                    drTmp.Item("TxnChqDt") = DViewSun.Table.DefaultView.Item(0).Item("InstrDt")
                                End If

                                If Not IsNothing(DViewSun.Table.DefaultView.Item(0).Item("ValueDt")) Then
                                    drTmp.Item("ValueDt") = Convert.ToString(DViewSun.Table.DefaultView.Item(0).Item("ValueDt"), cul)
                                Else
                                    drTmp.Item("ValueDt") = DViewSun.Table.DefaultView.Item(0).Item("ValueDt")
                                End If

                                If Not IsNothing(DViewSun.Table.DefaultView.Item(0).Item("AvailDt")) Then
                                    drTmp.Item("AvailDt") = Convert.ToString(DViewSun.Table.DefaultView.Item(0).Item("AvailDt"), cul)
                                Else
                                    drTmp.Item("AvailDt") = DViewSun.Table.DefaultView.Item(0).Item("AvailDt")
                                End If
                                drTmp.Item("Narration") = DViewSun.Table.DefaultView.Item(0).Item("Narration")
                                drTmp.Item("Option") = DViewSun.Table.DefaultView.Item(0).Item("SetGLHeadID")
                                drTmp.Item("PKID") = DViewSun.Table.DefaultView.Item(0).Item("PK_ID")
                                drTmp.Item("IDHID") = DViewSun.Table.DefaultView.Item(0).Item("IDHID")
                                drTmp.Item("AutoCr") = DViewSun.Table.DefaultView.Item(0).Item("AutoCr")
                                drTmp.Item("GLHeadGrp") = DViewSun.Table.DefaultView.Item(0).Item("GLHeadGrp")
                                drTmp.Item("VchType") = DViewSun.Table.DefaultView.Item(0).Item("VchType")
                                drTmp.Item("InsGrpSlNo") = DViewSun.Table.DefaultView.Item(0).Item("InsGrpSlNo")

                                drTmp.Item("AOprtnID") = DViewSun.Table.DefaultView.Item(0).Item("AOprtnID")

                                drTmp.Item("DTXTAOprtnID") = DViewSun.Table.DefaultView.Item(0).Item("DTXTAOprtnID")

                                drTmp.Item("DLTXTTrnProduct") = DViewSun.Table.DefaultView.Item(0).Item("DLTXTTrnProduct")
                                drTmp.Item("DLTXTTrnACNo") = DViewSun.Table.DefaultView.Item(0).Item("DLTXTTrnACNo")
                                drTmp.Item("DLTXTTrnBranchName") = DViewSun.Table.DefaultView.Item(0).Item("DLTXTTrnBranchName")
                                drTmp.Item("BRSID") = DViewSun.Table.DefaultView.Item(0).Item("BRSID")
                                drTmp.Item("IsIDH") = DViewSun.Table.DefaultView.Item(0).Item("IsIDH")
                                drTmp.Item("GrdRecStatus") = DViewSun.Table.DefaultView.Item(0).Item("GrdRecStatus")
                                drTmp.Item("TokenNo") = DViewSun.Table.DefaultView.Item(0).Item("TokenNo")
                                drTmp.Item("OprID") = DViewSun.Table.DefaultView.Item(0).Item("OprID")
                                drTmp.Item("Purpose") = DViewSun.Table.DefaultView.Item(0).Item("Purpose")
                                drTmp.Item("InsGrpID") = intInsGrp
                                ' HdrUnqID numbers runs of rows sharing a TxnID: the first row
                                ' gets 1, a later row reuses the previous row's number when its
                                ' TxnID equals the previous row's, otherwise the counter rises.
                                ' Example: TxnIDs 501, 501, 502, 501 give 1, 1, 2, 3.
                                If Totalcount1 = 0 Then
                                    drTmp.Item("HdrUnqID") = Totalcount
                                Else
                                    If DViewSun.Table.DefaultView.Item(0).Item("TxnID") = dsResult.Tables(0).Rows(Totalcount1 - 1).Item("TxnID") Then
                                        drTmp.Item("HdrUnqID") = dsResult.Tables(0).Rows(Totalcount1 - 1).Item("HdrUnqID")
                                    Else
                                        Totalcount = Totalcount + 1
                                        drTmp.Item("HdrUnqID") = Totalcount
                                    End If
                                End If

                                drTmp.Item("TxnID") = DViewSun.Table.DefaultView.Item(0).Item("TxnID")
                                drTmp.Item("FASTxnID") = DViewSun.Table.DefaultView.Item(0).Item("FASTxnID")
                                drTmp.Item("CyID") = DViewSun.Table.DefaultView.Item(0).Item("CyID")
                                drTmp.Item("TmpVch") = DViewSun.Table.DefaultView.Item(0).Item("TmpVch")

                                If StrPrdType <> "BRS" Then
                                    drTmp.Item("SunRevBrId") = DViewSun.Table.DefaultView.Item(0).Item("SunRevBrId")
                                    drTmp.Item("SunRevBusnsDt") = DViewSun.Table.DefaultView.Item(0).Item("SunRevBusnsDt")
                                    drTmp.Item("SunRevTxnId") = DViewSun.Table.DefaultView.Item(0).Item("SunRevTxnId")
                                    drTmp.Item("SunReversed") = DViewSun.Table.DefaultView.Item(0).Item("SunReversed")
                                End If

                                ' Sums TxnAmt over all detail rows of this serial into TxnAmount
                                ' and writes each amount into the column named by its GLHeadName.
                                ' Example: head A 100 and head B 20 give TxnAmount 120, A "100"
                                ' and B "20". A head that has no grid column throws; TAmount is
                                ' reset after each grid row.
                                For inti = 0 To DViewSun.Table.DefaultView.Count - 1
                                    TAmount = TAmount + CDbl(DViewSun.Table.DefaultView.Item(inti).Item("TxnAmt"))
                                    drTmp.Item("TxnAmount") = TAmount
                                    drTmp.Item(DViewSun.Table.DefaultView.Item(inti).Item("GLHeadName")) = DViewSun.Table.DefaultView.Item(inti).Item("TxnAmt")
                                Next
                                drTmp = Nothing
                                TAmount = 0
                                Totalcount1 = Totalcount1 + 1
                                ' Approve and Reject are read from each row in turn, so the last
                                ' row's values remain.
                                strApprove = DViewSun.Table.DefaultView.Item(0).Item("Approve")
                                strReject = DViewSun.Table.DefaultView.Item(0).Item("Reject")

                                ' Adds this row's account to the appropriation lists in
                                ' TBLCONTROL.
                                FnFetchAppropDetEdit(DViewSun)
                            Next
                        Next
                        ' Operation H ends with both flags set to N.
                        If strOperation = "H" Then
                            strApprove = "N"
                            strReject = "N"
                        End If
                        FnGetTxnDetForEdit = objTdll.FnXMLInAttrFrmt(dsResult)


                    Else
                        FnGetTxnDetForEdit = "0"
                        strApprove = "N"
                        strReject = "N"
                    End If

                Else
                    ' No table at all: M answers "2" and V answers "3", both with strApprove Y;
                    ' for any other tag the function value stays unset.
                    If strOperation = "M" Then
                        FnGetTxnDetForEdit = "2"
                        strApprove = "Y"
                        strReject = "N"
                    ElseIf strOperation = "V" Then
                        FnGetTxnDetForEdit = "3"
                        strApprove = "Y"
                        strReject = "N"
                    End If
                End If

            Else
                FnGetTxnDetForEdit = "0"
                strApprove = "N"
                strReject = "N"

            End If
        Catch ex As Exception
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Per-row counterpart of FnFetchAppropDet. It reads PendingApp and ActualApp from TBLCONTROL,
    ''' adds the overdue records of the row's account unless that AcctID, PrdID and BrID are already
    ''' listed, and writes both back at the end. Because each call re-reads and writes TBLCONTROL,
    ''' the list grows over the rows: rows for accounts X, X and Y fetch X once and Y once. The
    ''' row's ValueDt is the second query date, and no message code is returned.
    ''' </summary>
    Private Function FnFetchAppropDetEdit(ByVal DView As DataView) As String

        Try
            Dim drTmp As DataRow
            Dim dsAppr, dsRSt As New DataSet
            Dim dvRst As DataView
            Dim incr As Integer
            Dim strValueDt As String
            Dim TxnXMLPos As String
            Dim TxnXMLApp As String
            Dim ApprFirstPos As String


            strOprtnType = objDal.Fn_SAM_sSelOprtnType(strUniqueID, stroprID)


            strPendingApp = dsDep.Tables("TBLCONTROL").Rows(0).Item("PendingApp")
            strActualApp = dsDep.Tables("TBLCONTROL").Rows(0).Item("ActualApp")

            ' The edit template carries GLHeadName, OverDueAmt and PendAmt attributes.
            If strPendingApp = "" Then
                strPendingApp = "<Apprptn><ApprRec GLHeadName="""" OverDueAmt="""" PendAmt="""" /></Apprptn>"
            End If
            If strActualApp <> "" Then
                dsRSt = objTdll.FnXMLToDS(strActualApp, "")
                dvRst = New DataView(dsRSt.Tables(0))
                dvRst.Table.DefaultView.RowFilter = "AcctID='" & DView.Table.DefaultView.Item(0).Item("AcctID") & "' and PrdID='" & DView.Table.DefaultView.Item(0).Item("PrdID") & "' and BrID='" & DView.Table.DefaultView.Item(0).Item("BrID") & "'"

                If dvRst.Table.DefaultView.Count = 0 Then
                    dsAppr = objTdll.FnXMLToDS(ObjApprptn.FnGetODAmt(strUniqueID, DView.Table.DefaultView.Item(0).Item("AcctID"), DView.Table.DefaultView.Item(0).Item("PrdID"), DView.Table.DefaultView.Item(0).Item("BrID"), dsDep.Tables("INT_tInstLdgrHdr").Rows(0).Item("OprID"), strBusnDt, DView.Table.DefaultView.Item(0).Item("ValueDt"), strOprtnType), "")
                    If strActualApp = "" Then
                        strActualApp = strActualApp + objTdll.FnXMLInAttrFrmt(dsAppr)
                    Else
                        ' Same merge as in FnFetchAppropDet, applied to ActualApp only; PendingApp
                        ' keeps its current value.
                        TxnXMLApp = objTdll.FnXMLInAttrFrmt(dsAppr).Replace("<Apprptn>", "")
                        strActualApp = strActualApp.Replace("</Apprptn>", TxnXMLApp)

                    End If
                End If
            Else

                ' First account: a non-empty result becomes ActualApp; an empty one leaves it
                ' empty, so the next row fetches again.
                dsAppr = objTdll.FnXMLToDS(ObjApprptn.FnGetODAmt(strUniqueID, DView.Table.DefaultView.Item(0).Item("AcctID"), DView.Table.DefaultView.Item(0).Item("PrdID"), DView.Table.DefaultView.Item(0).Item("BrID"), dsDep.Tables("INT_tInstLdgrHdr").Rows(0).Item("OprID"), strBusnDt, DView.Table.DefaultView.Item(0).Item("ValueDt"), strOprtnType), "")
                If dsAppr.Tables.Count <> 0 Then
                    If dsAppr.Tables(0).Rows.Count <> 0 Then

                        strActualApp = objTdll.FnXMLInAttrFrmt(dsAppr)

                    End If


                End If


            End If
            dsDep.Tables("TBLCONTROL").Rows(0).Item("PendingApp") = strPendingApp
            dsDep.Tables("TBLCONTROL").Rows(0).Item("ActualApp") = strActualApp

        Catch ex As Exception
            Throw
        End Try

    End Function

    ''' <summary>
    ''' Creates dsResult with table ITEMDET: five fixed columns, then one string column per
    ''' GLHeadName from the operation's options, then the remaining fixed columns. InsGrpSlNo,
    ''' InsGrpID and SunRevTxnId are Int32 and all others are strings. A head name that repeats or
    ''' equals a fixed column name makes Columns.Add throw a DuplicateNameException. dsHdrDet is
    ''' replaced by the options.
    ''' </summary>
    Private Function FnInitResultDS()
        Try
            Dim drResult As DataColumnCollection
            Dim incr As Integer
            Dim strOptions() As String
            strOptions = New String(2) {}
            dsResult = New DataSet
            dsResult.Tables.Add("ITEMDET")
            drResult = dsResult.Tables(0).Columns

            strOptions = objDal.Func_SAM_sSelOprsOptions(strUniqueID, stroprID, strMnuId, strOprBrID, "F")
            dsHdrDet = New DataSet
            dsHdrDet = objTdll.FnXMLToDS(strOptions(1))
            With drResult
                .Add("HeadName", Type.GetType("System.String"))
                .Add("BrID", Type.GetType("System.String"))
                .Add("PrdID", Type.GetType("System.String"))
                .Add("AcctID", Type.GetType("System.String"))
                .Add("TxnAmount", Type.GetType("System.String"))

                For incr = 0 To dsHdrDet.Tables(0).Rows.Count - 1
                    .Add(dsHdrDet.Tables(0).Rows(incr).Item("GLHeadName"), Type.GetType("System.String"))
                Next
                .Add("TxnBranch", Type.GetType("System.String"))
                .Add("CVNo", Type.GetType("System.String"))
                .Add("TxnProduct", Type.GetType("System.String"))
                .Add("TxnACNo", Type.GetType("System.String"))

                .Add("TxnJVNo", Type.GetType("System.String"))
                .Add("TxnChqSlNo", Type.GetType("System.String"))
                .Add("TxnChqNo", Type.GetType("System.String"))
                .Add("TxnChqDt", Type.GetType("System.String"))
                .Add("TxnDraweeBnk", Type.GetType("System.String"))
                .Add("TxnDraweeBrn", Type.GetType("System.String"))
                .Add("TxnInFavour", Type.GetType("System.String"))
                .Add("GLType", Type.GetType("System.String"))
                .Add("GLHead", Type.GetType("System.String"))
                .Add("ValueDt", Type.GetType("System.String"))
                .Add("AvailDt", Type.GetType("System.String"))
                .Add("Narration", Type.GetType("System.String"))
                .Add("Option", Type.GetType("System.String"))
                .Add("PKID", Type.GetType("System.String"))
                .Add("IDHID", Type.GetType("System.String"))
                .Add("AutoCr", Type.GetType("System.String"))
                .Add("GLHeadGrp", Type.GetType("System.String"))
                .Add("VchType", Type.GetType("System.String"))
                .Add("InsGrpSlNo", Type.GetType("System.Int32"))
                .Add("HdrUnqID", Type.GetType("System.String"))

                .Add("AOprtnID", Type.GetType("System.String"))
                .Add("DTXTAOprtnID", Type.GetType("System.String"))
                .Add("DLTXTTrnProduct", Type.GetType("System.String"))
                .Add("DLTXTTrnACNo", Type.GetType("System.String"))
                .Add("DLTXTTrnBranchName", Type.GetType("System.String"))
                .Add("BRSID", Type.GetType("System.String"))
                .Add("IsIDH", Type.GetType("System.String"))
                .Add("GrdRecStatus", Type.GetType("System.String"))
                .Add("TokenNo", Type.GetType("System.String"))

                .Add("OprID", Type.GetType("System.String"))
                .Add("Purpose", Type.GetType("System.String"))
                .Add("InsGrpID", Type.GetType("System.Int32"))
                .Add("TmpVch", Type.GetType("System.String"))
                .Add("CyID", Type.GetType("System.String"))
                .Add("TxnID", Type.GetType("System.String"))
                .Add("FASTxnID", Type.GetType("System.String"))
                .Add("SunRevBrId", Type.GetType("System.String"))
                .Add("SunRevBusnsDt", Type.GetType("System.String"))
                .Add("SunRevTxnId", Type.GetType("System.Int32"))
                .Add("SunReversed", Type.GetType("System.String"))


            End With
        Catch ex As Exception
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Loads the shared fields that the other routines depend on, so it has to run first in a
    ''' request. It rebuilds DS, sets TBLCONTROL TxnSrc to "M" and writes the re-serialized XML back
    ''' into strXML, which is passed by reference, so the caller continues with the marked XML. It
    ''' then reads branch, user, operation, menu, screen, date-time, currency, business date and
    ''' language from the environment and header and control values from DS; a missing table or
    ''' column throws.
    ''' </summary>
    Private Function FnAsgnXMLToStrVar(ByRef strXML As String, ByRef Coln() As Collection, ByRef DS As DataSet)
        Try
            DS = New DataSet
            dsHdrDet = New DataSet
            objXMLMsg.FuncGetXMLString(strXML, Coln, DS, StrErrMsg, XMLSchema)

            DS.Tables("TBLCONTROL").Rows(0).Item("TxnSrc") = "M"
            strXML = objXMLMsg.FuncSetXMLString(Coln, DS, StrErrMsg)
            With objBnkSysGen
                strOprBrID = .FnRtnEntColValue(Coln, "evBrID")
                strUserID = .FnRtnEntColValue(Coln, "evUsrId")
                strOperation = .FnRtnEntColValue(Coln, "evOprtnTag")
                strMnuId = .FnRtnEntColValue(Coln, "evMnuId")
                strScrID = .FnRtnEntColValue(Coln, "evScrId")
                strLogDt = .FnRtnEntColValue(Coln, "evDateTime")
                strCyID = .FnRtnEntColValue(Coln, "evBrCyID")
                strBusnDt = .FnRtnEntColValue(Coln, "evBusnsDt")
                strLang = .FnRtnEntColValue(Coln, "evUsrBrwLang")
            End With
            strTName = DS.Tables("INT_tInstLdgrHdr").TableName
            ' Example: menu M1, user U7 and date-time T give the key "M1U7T".
            strUniqueID = strMnuId & strUserID & strLogDt
            strBsnsXML = DS.Tables("TBLCONTROL").Rows(0).Item("BOXML")
            ' Key names and values are pipe-joined in the same order; with OprID 10, BrID 01,
            ' PrdID P1, AcctID A9 and business date D, strScrMnVal is "10|01|P1|A9|D". FnSetDraft
            ' stores drafts under that value.
            strScrKeyVal = "OprID" & "|" & "BrID" & "|" & "PrdID" & "|" & "AcctID" & "|" & "BusnDt"
            strScrMnVal = DS.Tables(strTName).Rows(0).Item("OprID") + "|" + DS.Tables(strTName).Rows(0).Item("BrID") + "|" + DS.Tables(strTName).Rows(0).Item("PrdID") + "|" + DS.Tables(strTName).Rows(0).Item("AcctID") + "|" + strBusnDt
            ' Converted implicitly, so a non-numeric InsGrpID throws here.
            intInsGrp = DS.Tables(strTName).Rows(0).Item("InsGrpID")
            stroprID = DS.Tables(strTName).Rows(0).Item("OprID")
            strIDHFetch = DS.Tables("TBLCONTROL").Rows(0).Item("CHKForIDH")
            ' HDU_PK_ID identifies a draft or unauthorized record; empty means none is open.
            strPKID = DS.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID")

        Catch ex As Exception
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Routes a confirm by tag: NC and GC insert, MC updates, A and VA approve, R rejects. Any
    ''' other tag returns the unset array.
    ''' </summary>
    Private Function FnConfirm(ByVal XMLStr As String, ByVal AllowOverride As Boolean) As String()
        Try
            Dim RtnValue(2) As String
            Dim strList1(2) As String

            strList1(0) = "-1"
            If strList1(0) <> "0" Then
                If strOperation = "NC" Or strOperation = "GC" Then
                    RtnValue = FnInsertTransDet(XMLStr, AllowOverride)
                ElseIf strOperation = "MC" Then
                    RtnValue = FnUpdateTransDet(XMLStr, AllowOverride)
                ElseIf strOperation = "A" Or strOperation = "VA" Then
                    RtnValue = FnApproveTransDet(XMLStr, AllowOverride)
                ElseIf strOperation = "R" Then
                    RtnValue = FnReject(XMLStr, AllowOverride)
                End If
            Else
                RtnValue(0) = "0"
                RtnValue(1) = XMLStr
            End If
            Return RtnValue

        Catch ex As Exception
            Throw
        End Try
    End Function


    ''' <summary>
    ''' Saves the whole dsDep as a draft in its own RepeatableRead transaction: an empty HDU_PK_ID
    ''' inserts a new draft under menu, strScrMnVal and branch, while a filled one updates that
    ''' draft. An answer of "0" rolls back with P026; any other answer commits with P005.
    ''' FnFetchForHDU reads the draft back for tag G.
    ''' </summary>
    Private Function FnSetDraft(ByVal strXml As String) As String()

        Dim drg As DataRow
        Dim RtnValue(2) As String
        Try
            objXMLMsg.FuncGetXMLString(strXml, ColnEntVar, dsDep, StrErrMsg, XMLSchema)
            strConn = objBConfg.GetCnStr
            objTxn.FuncCreateConnection(strUniqueID, strConn)
            objTxn.FuncBeginTransaction(strUniqueID, DAComCon.UdtTransactionLevel.RepeatableRead)
            strTxnFlg = "Y"
            With objDraft
                If dsDep.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID") = "" Then 'insert draft
                    RtnValue = .FnInsertDraft(strUniqueID, strMnuId, strScrMnVal, strOprBrID, "", objTdll.FnDSToXML(dsDep), strUserID, strLogDt)
                Else 'Update draft
                    RtnValue = .FnUpdateDraft(strUniqueID, dsDep.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID"), "", objTdll.FnDSToXML(dsDep), strUserID, strLogDt)
                End If
            End With

            If RtnValue(0) = "0" Then
                objTxn.FuncRollbackTransaction(strUniqueID)
                strTxnFlg = "N"
                StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P026", "Process", objTdll.FNReadResource("P026", strLang, "MSG"))
            Else
                objTxn.FuncCommitTransaction(strUniqueID)
                strTxnFlg = "N"
                StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P005", "Process", objTdll.FNReadResource("P005", strLang, "MSG"))
            End If
            RtnValue(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsDep, StrErrMsg)
            Return RtnValue
        Catch ex As Exception
            If strTxnFlg = "Y" Then
                objTxn.FuncRollbackTransaction(strUniqueID)
            End If
            Throw
        Finally
            objTxn.FuncCloseConnection(strUniqueID)
        End Try
    End Function
    ''' <summary>
    ''' Rejects a pending group in one RepeatableRead transaction: the approval store rejects it,
    ''' then the ledger rejection and the _H write run, each only after the previous step answered
    ''' "-1". It uses dsDep and the fields loaded by FnSetToDB without reparsing, and calls the INT
    ''' ledger routines with no product-type check. "-1" commits with P004; anything else rolls back
    ''' with Err006.
    ''' </summary>
    Private Function FnReject(ByVal Xmlstr As String, ByVal AllowOverride As Boolean) As String()

        Dim RtnValue(2) As String
        Try
            strConn = objBConfg.GetCnStr
            objTxn.FuncCreateConnection(strUniqueID, strConn)
            objTxn.FuncBeginTransaction(strUniqueID, DAComCon.UdtTransactionLevel.RepeatableRead)
            strTxnFlg = "Y"
            RtnValue = objApprval.FnRejectTXN(strUniqueID, FnRtnXMLForApprvl())
            If RtnValue(0) = "-1" Then
                RtnValue = _
                    objDal.Func_INT_sInstLdgr_RJT(strUniqueID, strOprBrID, intInsGrp, strBusnDt, AllowOverride)
                If RtnValue(0) = "-1" Then
                    RtnValue = _
                        objDal.Func_INT_sINSInstLdgr_H(strOprBrID, intInsGrp, strBusnDt, strUniqueID)

                End If


            End If
            If RtnValue(0) = "-1" Then
                StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P004", "Process", objTdll.FNReadResource("P004", strLang, "MSG"))
                objTxn.FuncCommitTransaction(strUniqueID)
                strTxnFlg = "N"
            Else
                StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "Err006", "Error", objTdll.FNReadResource("Err006", strLang, "MSG"))
                objTxn.FuncRollbackTransaction(strUniqueID)
                strTxnFlg = "N"
            End If
            RtnValue(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsDep, StrErrMsg)


            Return RtnValue
        Catch ex As Exception
            If strTxnFlg = "Y" Then
                objTxn.FuncRollbackTransaction(strUniqueID)
            End If
            Throw
        Finally
            objTxn.FuncCloseConnection(strUniqueID)
        End Try

    End Function
    ''' <summary>
    ''' Fetches an existing record: V, M and H through FnFetchForEdit, G and U through
    ''' FnFetchForHDU. Except for G and H it then sets the record status in the environment from
    ''' strApprove, strReject and the approval XML; this has to follow the fetch, which sets those
    ''' flags, the group number and the reformatted strBusnDt.
    ''' </summary>
    Private Function FnSelect(ByVal strXML As String) As String()

        Try
            Dim MstrErrMsg As String
            Dim RtnValue(2) As String
            objXMLMsg.FuncGetXMLString(strXML, ColnEntVar, dsDep, StrErrMsg, XMLSchema)
            Select Case strOperation
                Case "V", "M", "H"

                    RtnValue = FnFetchForEdit()
                Case "G", "U" 'U for unauthorized records, G for draft

                    RtnValue = FnFetchForHDU(strXML)
            End Select
            If strOperation <> "G" And strOperation <> "H" Then
                objBnkSys.FnReturnRecStatusTxn(strUniqueID, strLang, FnRtnXMLForApprvl(), ColnEntVar, strApprove, strReject)
            End If
            Return RtnValue
        Catch ex As Exception
            Throw
        End Try
    End Function


    ''' <summary>
    ''' Builds a report URL for the entry. With a non-empty BOXML it unescapes the request XML, runs
    ''' business-rule validation, picks the report from the print option, fills its parameters and
    ''' stores the viewer URL in TBLCONTROLDEF URL. Failures answer "0": validator messages, V245
    ''' when no report applies, V002 when report parameters cannot be read. With an empty BOXML the
    ''' answer is "-1" and no URL. With no declared return type, the array is returned as Object.
    ''' </summary>
    Private Function Fnprint(ByVal strXML As String, ByVal AllowOverride As Boolean)
        Dim strMsg, strMsg1 As String
        Dim dsBussData As DataSet
        Dim RtnValue(3), SRtnValue, IntRtnValue, GLRtnValue(2) As String
        Dim XMLElt As String
        Dim VchType, dsDum1 As DataSet
        Dim VchNo As String = ""
        Try
            Dim i, j As Integer
            dsDum1 = New DataSet

            Dim strAppionTag As String
            Dim RtnValue1 As String()
            Dim RtnValue3(2) As String
            Dim strXMLAppr As String

            dsBussData = New DataSet
            Dim dsDum As DataSet
            Dim strScrCode As String
            Dim strURL As String

            RtnValue3(0) = "-1"

            Dim di As Integer
            objXMLMsg.FuncGetXMLString(strXML, ColnEntVar, dsDep, StrErrMsg, XMLSchema)
            If strBsnsXML <> "" Then
                dsBussData = objTdll.FnXMLToDS(strBsnsXML, "")

                ' XMLElt is the grid in element form, passed whole to parameters of section X.
                XMLElt = objTdll.FnXMLInEltFrmt(dsBussData)

                strConn = objBConfg.GetCnStr
                objTxn.FuncCreateConnection(strUniqueID, strConn)
                dsDum = New DataSet

                ' The local dsDum holds the grid; its first row's Option column is the print
                ' option.
                If dsDep.Tables("TBLCONTROL").Rows(0).Item("BOXML") <> "" Then
                    dsDum = objTdll.FnXMLToDS(dsDep.Tables("TBLCONTROL").Rows(0).Item("BOXML"), "")

                End If

                RtnValue(0) = "-1"

                Dim strCaption As String
                Dim SMsg As String
                Dim VMsg As String
                Dim PMsg As String

                strCaption = ScrXmlCaption
                Dim strAutoNo As String
                Dim strXMLMod As String
                strXMLMod = ""
                ' Unescapes the request so the rule validator receives real tags, including the
                ' double-escaped forms. "&lt;B&gt;" and "&amp;lt;B&amp;gt;" both become "<B>",
                ' while a plain "&amp;" is kept.
                strXMLMod = strXML.Replace("&lt;", "<")
                strXMLMod = strXMLMod.Replace("&gt;", ">")
                strXMLMod = strXMLMod.Replace("&amp;gt;", ">")
                strXMLMod = strXMLMod.Replace("&amp;lt;", "<")
                strXMLMod = "<MAINTAG>" & strXMLMod & "</MAINTAG>"

                ' The validator's answer reuses RtnValue3: "-1" lets printing continue, and any
                ' other answer carries the validator's messages in slot 1.
                RtnValue3 = objBRVld.FnBrValidation(strMnuId, strXMLMod, strOperation, strUniqueID, strLang, False, ScrXmlCaption, strLogDt, strUserID, "", "")
                If RtnValue3(0) = "-1" Then
                    StrRptCode = ""
                    If dsDum.Tables.Count > 0 Then
                        Dim Printmod As String
                        ' Requires at least one grid row.
                        Printmod = dsDum.Tables(0).Rows(0).Item("Option")
                        ' Print options TCSH and BCSH, in any case, select no report here.
                        ' StrRptCode is cleared for each request, so these options end the
                        ' request with V245.
                        If UCase(Printmod) <> "TCSH" And UCase(Printmod) <> "BCSH" Then
                            StrRptCode = "VCH_Int"
                        End If

                    End If

                    If StrRptCode <> "" Then
                        RtnValue3 = objReports.FnGetParamByOrder(strUniqueID, StrRptCode)
                        If RtnValue3(0) = "-1" Then
                            dsDum1 = objTdll.FnXMLToDS(RtnValue3(1))

                            ' One slot per parameter row; each name later becomes "name=value".
                            Dim ParamName(dsDum1.Tables(0).Rows.Count - 1) As String
                            Dim ParamField(dsDum1.Tables(0).Rows.Count - 1) As String
                            Dim TableName(dsDum1.Tables(0).Rows.Count - 1) As String

                            For di = 0 To dsDum1.Tables(0).Rows.Count - 1
                                ParamName(di) = dsDum1.Tables(0).Rows(di).Item("ParameterName")
                                TableName(di) = dsDum1.Tables(0).Rows(di).Item("ParamTblName")
                                ParamField(di) = dsDum1.Tables(0).Rows(di).Item("ParameterField")
                                Dim strParamSec As String
                                strParamSec = dsDum1.Tables(0).Rows(di).Item("ParamSection")
                                ' Section D reads a screen field, H an environment value, X the
                                ' whole grid XML and V the fixed ParamValue; any other section
                                ' leaves the bare name. Example: row p_Acct with section D, table
                                ' INT_tInstLdgrHdr and field AcctID holding A9 gives "p_Acct=A9",
                                ' and an empty field gives "p_Acct=Null".
                                If strParamSec = "D" Then
                                    ParamName(di) = ParamName(di) & "=" & FnGetFldValues(dsDep, TableName(di), ParamField(di))
                                ElseIf strParamSec = "H" Then
                                    ParamName(di) = ParamName(di) & "=" & objBnkSysGen.FnRtnEntColValue(ColnEntVar, ParamField(di))
                                ElseIf strParamSec = "X" Then
                                    ParamName(di) = ParamName(di) & "=" & XMLElt
                                ElseIf strParamSec = "V" Then
                                    ParamName(di) = ParamName(di) + "=" + dsDum1.Tables(0).Rows(di).Item("ParamValue")

                                End If
                            Next
                            ' The connection is closed before the viewer runs; the Finally block
                            ' closes it again.
                            objTxn.FuncCloseConnection(strUniqueID)
                            strURL = objViewReport.ViewReport(strUniqueID, StrRptCode, strUserID, ParamName)
                            RtnValue3(0) = "-1"
                            dsDep.Tables("TBLCONTROLDEF").Rows(0).Item("URL") = strURL
                            RtnValue3(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsDep, StrErrMsg)

                        Else
                            RtnValue3(0) = "0"
                            StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "V002", "Validation", objTdll.FNReadResource("V002", strLang, "MSG"))
                            RtnValue3(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsDep, StrErrMsg)
                        End If

                    Else
                        RtnValue3(0) = "0"
                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "V245", "Validation", objTdll.FNReadResource("V245", strLang, "MSG"))
                        RtnValue3(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsDep, StrErrMsg)

                    End If
                Else
                    RtnValue3(0) = "0"
                    ' StrErrMsg is replaced by the validator's message text.
                    StrErrMsg = RtnValue3(1)
                End If
            End If
            ' Serializes once more for every branch, including the empty-BOXML case.
            RtnValue3(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsDep, StrErrMsg)
            Return RtnValue3
        Catch ex As Exception
            Throw
        Finally
            objTxn.FuncCloseConnection(strUniqueID)
        End Try

    End Function


    ''' <summary>
    ''' Returns FieldName from row 0 of the first table named TableName. An empty or blank value
    ''' returns the text "Null", so a report parameter always has a value. A table without rows
    ''' throws; when no table matches, the function returns Nothing, which concatenates as empty, so
    ''' "p=" plus Nothing gives "p=".
    ''' </summary>
    Public Function FnGetFldValues(ByVal Ds As DataSet, ByVal TableName As String, ByVal FieldName As String) As String
        Try
            Dim FdValue
            Dim i As Integer
            For i = 0 To Ds.Tables.Count - 1
                If Ds.Tables(i).TableName = TableName Then
                    FdValue = Ds.Tables(i).Rows(0).Item(FieldName)
                    If Len(Trim(FdValue)) = 0 Then
                        FdValue = "Null"
                    End If
                    Return FdValue
                End If
            Next
        Catch ex As Exception
            Throw
        End Try
    End Function


    ''' <summary>
    ''' Loads an unauthorized record (U) or a draft (G) identified by strPKID. For U it resolves
    ''' operation and product, reads group number, operation and business date of the unauthorized
    ''' record, its key account fields and header count, and builds the grid through
    ''' FnGetTxnDetForEdit into BOXML. For G it reads the saved draft and copies selected tags back
    ''' into the screen. A result other than "-1" adds V017; the connection opened here is closed in
    ''' Finally.
    ''' </summary>
    Private Function FnFetchForHDU(ByVal strXml As String) As String()


        Try
            Dim strTxnXML As String
            Dim RtnValue(2) As String
            Dim DsTmp As DataSet
            Dim ODateCnt As Integer
            Dim drwTmp As DataRow
            Dim strDateSel As String
            Dim incr As Integer
            Dim RtnStrDrft(2) As String
            Dim LnkBrID, LnkPrdID, LnkAcctID As String
            dsApproval = New DataSet
            dsDep = New DataSet
            strConn = objBConfg.GetCnStr
            objTxn.FuncCreateConnection(strUniqueID, strConn)


            objXMLMsg.FuncGetXMLString(strXml, ColnEntVar, dsDep, StrErrMsg, XMLSchema)

            Select Case strOperation

                Case "U"
                    ' StrPrdType at this point is whatever an earlier step of this instance left
                    ' in it; it is read again once OprID and PrdID are settled.
                    If strOperation = "M" Or strOperation = "U" Or strOperation = "V" Then

                        If StrPrdType = "BRS" Then

                            RtnStrDrft = objDal.Func_BRS_sSelUNAuthorisedRec(strUniqueID, strPKID)

                        Else


                            RtnStrDrft = _
                            objDal.Func_INT_sSelUNAuthorisedRec(strUniqueID, strPKID)

                        End If
                        If RtnStrDrft(0) = "-1" Then
                            dsApproval = objTdll.FnXMLToDS(RtnStrDrft(1))
                            With dsApproval
                                If .Tables(0).Rows.Count <> 0 Then
                                    dsDep.Tables("INT_tInstLdgrHdr").Rows(0).Item("OprID") = .Tables(0).Rows(0).Item("OprID")
                                End If


                            End With
                        End If
                        ' The OprtnID of the unauthorized record overrides the OprID found in the
                        ' ledger record.
                        RtnStrDrft = objApprval.FnGETUnAuthTXN(strUniqueID, strPKID)
                        If RtnStrDrft(0) = "-1" Then
                            dsApproval = objTdll.FnXMLToDS(RtnStrDrft(1))
                            If dsApproval.Tables(0).Rows.Count <> 0 Then
                                dsDep.Tables("INT_tInstLdgrHdr").Rows(0).Item("OprID") = dsApproval.Tables(0).Rows(0).Item("OprtnID")
                            End If
                        End If
                        strResult = objDal.Fn_SAM_sSelOprtnPrdID(strUniqueID, dsDep.Tables("INT_tInstLdgrHdr").Rows(0).Item("OprID"), strMnuId)

                        If strResult(0) = "-1" Then
                            dsDum = objTdll.FnXMLToDS(strResult(1), "")

                        End If
                        If dsDum.Tables.Count <> 0 Then
                            If dsDum.Tables(0).Rows.Count <> 0 Then
                                dsDep.Tables("INT_tInstLdgrHdr").Rows(0).Item("PrdID") = dsDum.Tables(0).Rows(0).Item("PrdID")
                                dsDep.Tables("TBLCONTROL").Rows(0).Item("AppropReq") = dsDum.Tables(0).Rows(0).Item("ShowApprop")
                                dsDep.Tables("INT_tInstLdgrHdr").Rows(0).Item("BrID") = strOprBrID
                                dsDep.Tables("INT_tInstLdgrHdr").Rows(0).Item("CyID") = strCyID

                            End If
                        Else
                            dsDep.Tables("INT_tInstLdgrHdr").Rows(0).Item("PrdID") = ""
                            dsDep.Tables("TBLCONTROL").Rows(0).Item("AppropReq") = ""

                        End If
                    End If
                    StrPrdType = objDal.Fn_SAM_sSelPrdType(strUniqueID, dsDep.Tables("INT_tInstLdgrHdr").Rows(0).Item("PrdID"))

                    If StrPrdType = "BRS" Then

                        RtnStrDrft = objDal.Func_BRS_sSelUNAuthorisedRec(strUniqueID, strPKID)
                    Else
                        RtnStrDrft = _
                        objDal.Func_INT_sSelUNAuthorisedRec(strUniqueID, strPKID)
                    End If

                    If RtnStrDrft(0) = "-1" Then
                        dsApproval = objTdll.FnXMLToDS(RtnStrDrft(1))

                        With dsApproval
                            If .Tables(0).Rows.Count <> 0 Then

                                ' InsGrpID has to be placed in dsDep because FnGetTxnDetForEdit
                                ' reads it from there, not from intInsGrp.
                                dsDep.Tables(strTName).Rows(0).Item("InsGrpID") = .Tables(0).Rows(0).Item("InsGrpID")


                                dsDep.Tables(strTName).Rows(0).Item("OprID") = .Tables(0).Rows(0).Item("OprID")

                            End If
                        End With


                        RtnStrDrft = objApprval.FnGETUnAuthTXN(strUniqueID, strPKID)

                        If RtnStrDrft(0) = "-1" Then
                            dsApproval = New DataSet
                            dsApproval = objTdll.FnXMLToDS(RtnStrDrft(1))
                            With dsApproval

                                If .Tables(0).Rows.Count <> 0 Then
                                    strOprBrID = strOprBrID
                                    ' stroprID and intInsGrp come from the unauthorized record;
                                    ' they feed the key-record lookup here and the approval XML
                                    ' built later.
                                    stroprID = .Tables(0).Rows(0).Item("OprtnID")
                                    intInsGrp = .Tables(0).Rows(0).Item("InsGrpID")


                                    ' Reformats the business date as dd-MM-yyyy; CDate parses the
                                    ' incoming text with the current culture.
                                    strBusnDt = Format(CDate(strBusnDt), "dd-MM-yyyy")

                                    If StrPrdType = "BRS" Then

                                        RtnStrDrft = _
                                        objDal.Func_BRS_sSelHdrCntForInsGrpID(strUniqueID, strOprBrID, intInsGrp, strBusnDt)
                                    Else
                                        RtnStrDrft = _
                                   objDal.Func_INT_sSelHdrCntForInsGrpID(strUniqueID, strOprBrID, intInsGrp, strBusnDt)
                                    End If
                                    ' An empty count leaves HdrCnt at 0; a non-numeric one throws
                                    ' on conversion.
                                    If RtnStrDrft(1) <> "" Then
                                        ODateCnt = RtnStrDrft(1)
                                    End If

                                    DsTmp = New DataSet
                                    Dim strBusndate As String
                                    strBusndate = dsApproval.Tables(0).Rows(0).Item("BusnDt")

                                    If StrPrdType = "BRS" Then
                                        ' BRS uses the reformatted environment date, while INT
                                        ' uses the business date stored on the unauthorized
                                        ' record.
                                        RtnStrDrft = objDal.Fn_BRS_GetKeyRecs(strUniqueID, stroprID, strOprBrID, intInsGrp, strBusnDt)
                                    Else
                                        RtnStrDrft = objDal.FnGetKeyRecs(strUniqueID, stroprID, strOprBrID, intInsGrp, strBusndate)
                                    End If
                                    If RtnStrDrft(0) = "-1" Then
                                        DsTmp = objTdll.FnXMLToDS(RtnStrDrft(1))
                                        ' Requires a row in the key-record table.
                                        dsDep.Tables(strTName).Rows(0).Item("BrID") = DsTmp.Tables(0).Rows(0).Item("BrId")
                                        dsDep.Tables(strTName).Rows(0).Item("PrdID") = DsTmp.Tables(0).Rows(0).Item("PrdID")
                                        dsDep.Tables(strTName).Rows(0).Item("AcctID") = DsTmp.Tables(0).Rows(0).Item("AcctID")
                                        dsDep.Tables(strTName).Rows(0).Item("CyID") = strCyID
                                        If strScrID = "US2" Then
                                            dsDep.Tables(strTName).Rows(0).Item("SunRevBrId") = DsTmp.Tables(0).Rows(0).Item("SunRevBrId")
                                            dsDep.Tables(strTName).Rows(0).Item("SunRevBusnsDt") = DsTmp.Tables(0).Rows(0).Item("SunRevBusnsDt")
                                            dsDep.Tables(strTName).Rows(0).Item("SunRevTxnId") = DsTmp.Tables(0).Rows(0).Item("SunRevTxnId")
                                        End If

                                        dsDep.Tables("TBLCONTROL").Rows(0).Item("HdrCnt") = ODateCnt


                                        ' FnGetTxnDetForEdit reads BusnDt, OprBrID and CHKForIDH
                                        ' from dsDep; with tag U it skips the product reset and
                                        ' selects with tag N.
                                        strTxnXML = FnGetTxnDetForEdit()


                                    End If
                                    ' strTxnXML is set only when key records were found; otherwise
                                    ' RtnStrDrft(0) is already something other than "-1".
                                    If RtnStrDrft(0) = "-1" AndAlso strTxnXML <> "0" Then

                                        dsDep.Tables("TBLCONTROL").Rows(0).Item("BOXML") = strTxnXML
                                        RtnStrDrft(0) = "-1"

                                    Else
                                        RtnStrDrft(0) = "0"

                                    End If

                                End If
                            End With

                        End If
                    End If
                Case "G"
                    RtnStrDrft = objDraft.FnGetDraft(strUniqueID, strPKID)

                    ' Unescapes the stored draft so its tags can be parsed, double-escaped tags
                    ' included.
                    RtnStrDrft(1) = RtnStrDrft(1).Replace("&lt;", "<")
                    RtnStrDrft(1) = RtnStrDrft(1).Replace("&gt;", ">")
                    RtnStrDrft(1) = RtnStrDrft(1).Replace("&amp;gt;", ">")
                    RtnStrDrft(1) = RtnStrDrft(1).Replace("&amp;lt;", "<")
                    ' GetTagValue takes the first element of each name anywhere in the draft, and
                    ' for BOXML its inner markup.
                    dsDep.Tables("TBLCONTROL").Rows(0).Item("BOXML") = GetTagValue(RtnStrDrft(1), "BOXML")
                    dsDep.Tables("TBLCONTROL").Rows(0).Item("HdrCnt") = GetTagValue(RtnStrDrft(1), "HdrCnt")
                    dsDep.Tables(strTName).Rows(0).Item("OprID") = GetTagValue(RtnStrDrft(1), "OprID")
                    dsDep.Tables(strTName).Rows(0).Item("BrID") = GetTagValue(RtnStrDrft(1), "BrID")
                    dsDep.Tables(strTName).Rows(0).Item("DBrID") = GetTagValue(RtnStrDrft(1), "DBrID")
                    dsDep.Tables(strTName).Rows(0).Item("PrdID") = GetTagValue(RtnStrDrft(1), "PrdID")
                    dsDep.Tables(strTName).Rows(0).Item("AcctID") = GetTagValue(RtnStrDrft(1), "AcctID")
                    dsDep.Tables(strTName).Rows(0).Item("DAcctID") = GetTagValue(RtnStrDrft(1), "DAcctID")
                    dsDep.Tables(strTName).Rows(0).Item("InsGrpID") = GetTagValue(RtnStrDrft(1), "InsGrpID")
                    dsDep.Tables(strTName).Rows(0).Item("CyID") = strCyID
                    ' Keeping the draft key means a later NF or GF save updates this draft instead
                    ' of inserting a new one.
                    dsDep.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID") = strPKID

            End Select
            ' Any fetch answer other than "-1" adds V017.
            If RtnStrDrft(0) <> "-1" Then
                StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "V017", "Process", objTdll.FNReadResource("V017", strLang, "MSG"))
            End If
            dsDep.Tables("TBLCONTROL").Rows(0).Item("Oprtn") = strOperation
            RtnStrDrft(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsDep, StrErrMsg)

            Return RtnStrDrft

        Catch ex As Exception
            objTxn.FuncCloseConnection(strUniqueID)
            Throw
        Finally
            objTxn.FuncCloseConnection(strUniqueID)
        End Try

    End Function

    ''' <summary>
    ''' Opens the connection and, for M, H and V, builds the grid with FnGetTxnDetForEdit, then maps
    ''' its answer: "2" gives V038, "0" gives V002 naming the InsGrpID caption, "3" gives P019, and
    ''' grid XML is stored in BOXML with the group's header count. After a successful fetch
    ''' strBusnDt becomes dd-MM-yyyy, which FnSelect then puts into the approval XML.
    ''' </summary>
    Private Function FnFetchForEdit() As String()


        Try
            Dim strXML, MStrErrMsg As String
            Dim strList(2) As String
            Dim ODGrp As Integer
            Dim strmsgs As String

            strConn = objBConfg.GetCnStr
            objTxn.FuncCreateConnection(strUniqueID, strConn)


            If strOperation = "M" Or strOperation = "H" Or strOperation = "V" Then
                strXML = FnGetTxnDetForEdit()

                If strXML = "2" Then
                    strList(0) = "0"

                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "V038", "Process", objTdll.FNReadResource("V038", strLang, "MSG"))
                ElseIf strXML = "0" Then
                    strList(0) = "0"
                    strmsgs = clsXMLMessage.FnAssgnMsgParam(clsXMLMessage.FnReadCaption(ScrXmlCaption, "INT_tInstLdgrHdr", "InsGrpID"), objTdll.FNReadResource("V002", strLang, "MSG"))
                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "V002", "VALIDATION", strmsgs)
                ElseIf strXML = "3" Then 'records already approved or under approval
                    strList(0) = "0"
                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P019", "Process", objTdll.FNReadResource("P019", strLang, "MSG"))
                Else
                    With objDal
                        If StrPrdType = "BRS" Then
                            strList = .Func_BRS_sSelHdrCntForInsGrpID(strUniqueID, strOprBrID, intInsGrp, strBusnDt)
                        Else
                            strList = .Func_INT_sSelHdrCntForInsGrpID(strUniqueID, strOprBrID, intInsGrp, strBusnDt)
                        End If
                    End With
                    ' An empty count leaves HdrCnt at 0; a non-numeric one throws on conversion.
                    If strList(1) <> "" Then
                        ODGrp = strList(1)
                    End If
                    dsDep.Tables("INT_tInstLdgrHdr").Rows(0).Item("OprID") = stroprID
                    dsDep.Tables("TBLCONTROL").Rows(0).Item("HdrCnt") = ODGrp
                    ' Reformatted after the count query, so that query used the date as read from
                    ' dsDep.
                    strBusnDt = Format(CDate(strBusnDt), "dd-MM-yyyy")
                    dsDep.Tables("TBLCONTROL").Rows(0).Item("BOXML") = strXML
                    If strXML = "0" Then
                        strList(0) = "0"

                    ElseIf strXML = "2" Then

                        strList(0) = "-1"

                    Else
                        strList(0) = "-1"

                    End If
                End If
            End If
            dsDep.Tables("TBLCONTROL").Rows(0).Item("Oprtn") = strOperation
            strList(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsDep, StrErrMsg)
            Return strList
        Catch ex As Exception
            objTxn.FuncCloseConnection(strUniqueID)
            Throw
        Finally
            objTxn.FuncCloseConnection(strUniqueID)
        End Try

    End Function
    ''' <summary>
    ''' Builds the single-row HeaderDetail XML that identifies an entry group to the
    ''' unauthorized-transaction store: menu id in ScrID, operation, operating branch, group number,
    ''' business date, TxnSrc INTACCTS, log time and user. Fields are read at call time, so
    ''' intInsGrp, stroprID and strBusnDt must already hold this step's values; after posting, for
    ''' example, it carries the newly allocated group. dsApproval is replaced on each call.
    ''' </summary>
    Private Function FnRtnXMLForApprvl() As String
        Try
            Dim Dr As DataRow
            Dim strApprXml As String
            dsApproval = New DataSet
            Dim strList(2) As String
            With dsApproval
                .DataSetName = "DETAIL"
                .Tables.Add("Table")
                With .Tables(0)
                    .TableName = "HeaderDetail"
                    Dim dtColAppr As DataColumnCollection = .Columns
                    With dtColAppr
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
                End With
                Dr = dsApproval.Tables(0).NewRow
                dsApproval.Tables(0).Rows.Add(Dr)
                ' The dataset name in effect when serialized is NewDataSet.
                dsApproval.DataSetName = "NewDataSet"
                With dsApproval.Tables(0).Rows(0)
                    .Item("ScrID") = strMnuId
                    .Item("OprtnID") = stroprID
                    .Item("SetlmntID") = ""
                    .Item("BrID") = strOprBrID
                    .Item("UIMapID") = ""
                    .Item("InsGrpID") = intInsGrp
                    .Item("BusnDt") = strBusnDt
                    .Item("TxnSrc") = "INTACCTS"
                    .Item("CrtdDt") = strLogDt
                    .Item("CrtdBy") = strUserID
                End With
                strApprXml = objTdll.FnDSToXML(dsApproval)
                Return strApprXml
            End With
        Catch ex As Exception
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Returns the inner XML of the first element named TagName anywhere in Str, or "" when there
    ''' is none. Example: "&lt;R&gt;&lt;BrID&gt;01&lt;/BrID&gt;&lt;/R&gt;" with BrID gives "01".
    ''' XmlResolver is Nothing, so no external resources are fetched while loading, and malformed
    ''' input throws from LoadXml.
    ''' </summary>
    Private Function GetTagValue(ByVal Str As String, ByVal TagName As String) As String
        Try
            Dim doc As New XmlDocument
            doc.XmlResolver = Nothing
            doc.LoadXml(Str)
            Dim list As XmlNodeList = doc.GetElementsByTagName(TagName)
            If list.Count > 0 Then
                Return list(0).InnerXml
            Else
                Return ""
            End If
        Catch ex As Exception
            Throw
        End Try
    End Function

#Region "Private Business Rule Validation function"

    Private Function FnBusnRuleValdn()

        Try

        Catch ex As Exception
            Throw
        End Try

    End Function


#End Region

End Class
End Namespace
