' Serves an instalment-ledger screen. Each public entry point unpacks the screen XML into the
' environment collection ColnEntVar and the DataSet dsDep, then returns a string array: element 0
' is "-1" for success or "0" for failure, and element 1 is the repacked XML carrying StrErrMsg.
' FnAsgnXMLToStrVar fills the class fields that later calls read, including strUniqueID, which
' keys the connection and transaction in objTxn. Database paths open that connection, may begin a
' serializable transaction, then commit or roll back and close it, with strTxnFlg marking an open
' transaction. The operation tag and the product type choose the branch and whether the BRS, LON
' or INT data calls run.
Imports System.Xml
Imports System.Globalization
Imports TTDataAccess.FRW.TTDataAccess

Namespace INTACCTS.OM
Public Class OM_BoTransaction
    ''' <summary>
    ''' Fixed culture used by FnGetTxnDetForEdit when it turns the instrument, value and available
    ''' dates of a fetched row into grid text. Passing True lets user overrides from the system
    ''' settings apply when this culture is also the current system culture.
    ''' </summary>
    Dim cul As CultureInfo = New CultureInfo("hi-IN", True)
    ''' <summary>
    ''' Record-status flags that FnSelect sends to FnReturnRecStatusTxn. FnGetTxnDetForEdit sets
    ''' them from the Approve and Reject columns of the rows it reads, or to fixed Y/N pairs for its
    ''' sentinel results. FnRtnXMLForApprvl declares its own local strApprove, so it does not touch
    ''' this field.
    ''' </summary>
    Dim strApprove As String
    Dim strReject As String

#Region "Declarations OM_BoTransaction"

    ''' <summary>
    ''' Holds the rows of a failed validation, parsed from the XML a DAL check returns. The message
    ''' loops read its ERRORNO, CTRL and VALUE columns from the first table.
    ''' </summary>
    Dim DsVald As DataSet
    ''' <summary>
    ''' Shared DataSets. dsDep is the screen data and is rebuilt from the XML on every entry point.
    ''' dsDum is scratch space for lookups, dsResult is the grid built by FnInitResultDS and filled
    ''' by FnGetTxnDetForEdit, and dsHdrDet holds the GL head list. dsApproval is rebuilt by
    ''' FnRtnXMLForApprvl and also reused by FnFetchForHDU.
    ''' </summary>
    Dim dsGLHd, dsDum, dsDep, dsApproval, dsHdrUnqDet, dsResult, dsHdrDet As DataSet
    ''' <summary>
    ''' Environment values parsed from the XML: user, menu, branch, business date, operation tag and
    ''' so on. Reads go through FnRtnEntColValue and writes through FnChngEntColValues, and
    ''' FuncSetXMLString writes the collection back into the reply.
    ''' </summary>
    Private ColnEntVar() As Collection
    ''' <summary>
    ''' Operation tag from evOprtnTag, set by FnAsgnXMLToStrVar. The fetch modes are N, V, M, H, G
    ''' and U. The save modes are NC, MC, GC, VA, A, R, NF, GF, VR and P.
    ''' </summary>
    Private strOperation As String
    Private colParam As Collection
    ''' <summary>
    ''' strPKID comes from TBLCONTROLDEF.HDU_PK_ID and keys both the draft record and the
    ''' unauthorised-record lookups. strScrKeyVal names the key fields and strScrMnVal holds their
    ''' values in the same order; strScrMnVal is the key stored with a new draft.
    ''' </summary>
    Private strMnuId, strPKID, strScrMnVal, strScrKeyVal, strOprBrID As String
    Private strScrChangXML, strMode As String
    Private strCrtdBy, strCrtdDt, strBusnDt, strVchEntry As String
    ''' <summary>
    ''' Class-level loop counters. inti drives the validation-message loops and the amount loop in
    ''' FnGetTxnDetForEdit, so a loop over inti must not call another method that also loops on it.
    ''' FnGetTxnDetForEdit declares its own local intj.
    ''' </summary>
    Private inti, intj As Integer
    Private strCyID, strVchNo, strVchType As String
    Private strTxnID, strIDHFetch As String
    Private strFASTxnID As String
    Private strFASID() As String
    Private strBsnsXML, strDelXml, strBrID As String
    Private strGLHeadXML As String
    Private stroprID, strPrdID, strAcctID As String
    ''' <summary>
    ''' Instalment group ID. FnAsgnXMLToStrVar reads it from InsGrpID, and insert, update and
    ''' approve replace it with element 1 of the posting result. FnRtnXMLForApprvl, the header
    ''' inserts, reject and the fetch calls all read its current value.
    ''' </summary>
    Private intInsGrp As Int32
    Private strsetlmntID As String
    Private strHdrPK, strJVNo As String
    Private XMLSchema As String
    Private ScrCaptnSchema As String
    Private StrErrMsg As String
    Private strResult() As String
    ''' <summary>
    ''' strUniqueID is the menu ID, user ID and log time joined with no separator. Every objTxn call
    ''' and DAL call passes it, so it names the connection and transaction that a request works in.
    ''' </summary>
    Private strUserID, strLogDt, strUniqueID, strConn As String
    Private strLinkID, strScrID, strMsgID, strLang As String
    ''' <summary>
    ''' Set to "Y" once a transaction may be open and back to "N" after commit or rollback. Each
    ''' Catch block rolls back only while it is still "Y".
    ''' </summary>
    Private strTxnFlg As String
    Private strSendToEdit As String
    Private strAppTag As String
    Private strOprtnType, StrPrdType, strMsgs As String
    ''' <summary>
    ''' strTName is the table name of INT_tInstLdgrHdr, read from dsDep by FnAsgnXMLToStrVar.
    ''' strPendingApp and strActualApp are written by FnFetchAppropDetEdit; FnFetchAppropDet uses
    ''' locals of the same names instead.
    ''' </summary>
    Private strTName, strPendingApp, strActualApp As String
    Private _ParentMnuId, _ParentScrId, _ParentXML As String
    ''' <summary>
    ''' Ledger posting helper. In its insert, update and approve results, element 0 is "-1" on
    ''' success. Element 1 is the group ID on success or a message on failure, and element 4 holds
    ''' the messages that replace StrErrMsg. "0" in both elements 0 and 1 means a failure with no
    ''' message.
    ''' </summary>
    Private ObjILP As New clsInstLdgrPosting
    Private objBL As New WELNONO.INTACCTS.BL.BL_BoTransaction
    Private objDal As New WELNONO.INTACCTS.DAL.DAL_BoTransaction
    Private objDraft As New WELNONOFRW.FRW.TTDraft.DAL_Draft
    Private objTdll As New WELNONOFRW.FRW.TTDeveloper.StrManip
    Private objTxn As New TTDataAccess.FRW.TTDataAccess.DAComCon
    Private objXMLMsg As New WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage
    Private objseq As New WELNONOFRW.FRW.TTSeqCreator.DAComCon_SeqCreator
    Private objBConfg As New WELNONOFRW.FRW.CBS_Config.CBS_Config
    Private objApprval As New WELNONOFRW.FRW.TTUnAuthorized.TTUnAuthorized
    Private objDmdChrg As New clsDmdChrgCalc
    Private ObjIntCalc As New clsIRC_IntRoutine
    Private objBRVld As New WELNONO.BRValidation.ClsBRValidation
    Private objBLCom As New clsBLBusnValidation
    Private objDALCom As New clsDALBusnValidation
    Private objBsnscmp As New clsBusnsOprtnComp
    Private objBnkSys As New WELNONO.DAL_WELNONO.clsWELNONO
    Private objBnkSysGen As New WELNONO.WELNONOGEN.clsWELNONOGEN
    Private objVchEntry As New WELNONO.FAS.clsDAL_VoucherEntry
    Private ObjApprptn As New WELNONO.DALAppropriation.clsDALAppropriation
    Private StrtblNm, StrFldNm, strerrmsg1, StrMsgParam As String

#End Region

#Region "Properties"

    ''' <summary>
    ''' Schema string passed to every FuncGetXMLString call in this class to parse the screen XML.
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
    ''' Caption XML used to turn message codes into screen text. It is copied into ObjILP before any
    ''' posting call.
    ''' </summary>
    Public Property ScrXmlCaption() As String
        Get
            Return ScrCaptnSchema
        End Get
        Set(ByVal value As String)
            ScrCaptnSchema = value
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

    Public Property ParentXML() As String
        Get
            Return _ParentXML
        End Get
        Set(ByVal Value As String)
            _ParentXML = Value
        End Set
    End Property

    ''' <summary>
    ''' Report code for Fnprint; each print sets it anew.
    ''' </summary>
    Dim StrRptCode As String

#End Region

#Region "Function FnFetchFrmDB"

    ''' <summary>
    ''' Entry point for fetch-side requests. It parses the XML and lets FnAsgnXMLToStrVar fill the
    ''' class fields. It then either prepares a blank new entry (N) or loads a saved group through
    ''' FnSelect (V, M, H, G, U). Element 1 of the result is always the repacked screen XML, with
    ''' messages added to StrErrMsg.
    ''' </summary>
    Public Function FnFetchFrmDB(ByVal strXml As String, ByVal AllowOverride As Boolean) As String()
        Try
            Dim strValues(2) As String
            Dim strfunResult As String
            dsDep = New DataSet
            ' Cleared so that a flag left from an earlier request on this instance is not read as
            ' an open transaction.
            strTxnFlg = ""
            objXMLMsg.FuncGetXMLString(strXml, ColnEntVar, dsDep, StrErrMsg, XMLSchema)
            ' FnAsgnXMLToStrVar parses the XML again into a new DataSet that replaces dsDep. It
            ' also sets TxnSrc to M and writes the changed XML back into strXml, so FnSelect
            ' receives that version.
            FnAsgnXMLToStrVar(strXml, ColnEntVar, dsDep)
            ' When the screen asks for IDH records (CHKForIDH = Y), a new-entry request is served
            ' as a modify fetch and goes through FnSelect.
            If strIDHFetch = "Y" And strOperation = "N" Then
                strOperation = "M"
            End If
            Select Case strOperation
                Case "N"
                    strConn = objBConfg.GetCnStr
                    ' The connection is keyed by strUniqueID and closed in Finally. No transaction
                    ' is begun in this branch.
                    objTxn.FuncCreateConnection(strUniqueID, strConn)
                    strTxnFlg = "Y"
                    objBnkSysGen.FnChngEntColValues(ColnEntVar, "evTaskName", "HideKeyFlds")
                    ' Checks whether the operation may run for this menu and branch. "-1" allows
                    ' it; any other value adds message V031 and returns "0".
                    strResult = objDALCom.Fn_SAM_sCHKOperation(strUniqueID, strMnuId, strOprBrID, stroprID)
                    If strResult(0) = "-1" Then
                        dsDum = New DataSet
                        ' Finds the product tied to the operation. dsDum is parsed only on "-1";
                        ' otherwise it stays an empty DataSet, its table count is 0, and PrdID and
                        ' AppropReq are cleared below.
                        strResult = objDal.Fn_SAM_sSelOprtnPrdID(strUniqueID, dsDep.Tables("INT_tInstLdgrHdr").Rows(0)("OprID"), strMnuId)
                        If strResult(0) = "-1" Then
                            dsDum = objTdll.FnXMLToDS(strResult(1), "")
                        End If
                        ' A new entry starts at group 1. strTName holds the header table name set
                        ' by FnAsgnXMLToStrVar.
                        dsDep.Tables(strTName).Rows(0)("InsGrpID") = 1
                        objBnkSysGen.FnChngEntColValues(ColnEntVar, "EVRECSTATUS", "")
                        dsDep.Tables("TBLCONTROL").Rows(0)("Oprtn") = strOperation
                        dsDep.Tables("INT_tInstLdgrHdr").Rows(0)("BusnDt") = strBusnDt
                        dsDep.Tables("INT_tInstLdgrHdr").Rows(0)("BrID") = strOprBrID
                        dsDep.Tables("INT_tInstLdgrHdr").Rows(0)("CyID") = strCyID
                        ' Writes a UI instruction into the last TBLOMTASK row: target TXTAcctID,
                        ' all flags blank, focus to the account field.
                        FnTaskGroup(dsDep, "TXTAcctID", , , , , , "TXTAcctID")
                        ' If the lookup returns a table with no rows, neither branch runs and
                        ' PrdID keeps whatever the screen sent.
                        If dsDum.Tables.Count <> 0 Then
                            If dsDum.Tables(0).Rows.Count <> 0 Then
                                dsDep.Tables(strTName).Rows(0)("PrdID") = dsDum.Tables(0).Rows(0)("PrdID")
                                dsDep.Tables("TBLCONTROL").Rows(0)("AppropReq") = dsDum.Tables(0).Rows(0)("ShowApprop")
                                dsDep.Tables(strTName).Rows(0)("BrID") = strOprBrID
                            End If
                        Else
                            dsDep.Tables(strTName).Rows(0)("PrdID") = ""
                            dsDep.Tables("TBLCONTROL").Rows(0)("AppropReq") = ""
                        End If
                        strValues(0) = "-1"
                    Else
                        strValues(0) = "0"
                        strfunResult = objXMLMsg.FnGetMsg("V031", strLang, "OprID", "DEP_tInstLdgrHdr", ScrXmlCaption)
                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "V031", "VALIDATION", strfunResult, "")
                    End If
                Case "V", "M", "H", "G", "U"
                    ' Any fetch result other than "0" is reported as "-1", and DynTlBrChange in
                    ' TBLCONTROLDEF is set to "P|Y".
                    strValues = FnSelect(strXml)
                    If (strValues(0) <> "0") Then
                        dsDep.Tables("TBLCONTROLDEF").Rows(0)("DynTlBrChange") = "P|Y"
                        strValues(0) = "-1"
                    End If
            End Select
            strValues(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsDep, StrErrMsg)
            Return strValues
        Catch
            Throw
        Finally
            ' Runs on every path. In the fetch branch, FnFetchForEdit or FnFetchForHDU has already
            ' closed the same connection, so this is a second close.
            objTxn.FuncCloseConnection(strUniqueID)
        End Try
    End Function

    ''' <summary>
    ''' Fills one TBLOMTASK row that tells the client what to do with control CtlID: enable it, show
    ''' it, make it read-only, hide its row, clear it, and which control gets focus. Each flag left
    ''' at its default is written as an empty string. The row is the last existing one, so the table
    ''' must already hold a row unless IsNewDataRow is True. The function returns no value.
    ''' </summary>
    Public Function FnTaskGroup(ByRef dsTask As DataSet, ByVal CtlID As String, Optional ByVal yRnEnable As Char = Nothing, Optional ByVal yRnVisible As Char = Nothing, Optional ByVal yRnReadOnly As Char = Nothing, Optional ByVal yRnRowHide As Char = Nothing, Optional ByVal yRnClearCtl As Char = Nothing, Optional ByVal FocusToCtlID As String = Nothing, Optional ByVal IsNewDataRow As Boolean = False)
        Try
            Dim intOMTaskCnt As Integer = dsTask.Tables("TBLOMTASK").Rows.Count - 1
            ' With IsNewDataRow the index moves one past the last row, and a row is added when
            ' needed. With 2 rows the index becomes 2, the test 2 <= 2 holds, and a third row is
            ' appended and filled.
            If IsNewDataRow Then
                intOMTaskCnt += 1
                If dsTask.Tables("TBLOMTASK").Rows.Count <= intOMTaskCnt Then
                    Dim drTask As DataRow = dsTask.Tables("TBLOMTASK").NewRow
                    dsTask.Tables("TBLOMTASK").Rows.Add(drTask)
                End If
            End If
            dsTask.Tables("TBLOMTASK").Rows(intOMTaskCnt)("CTLID") = CtlID
            ' A Char parameter that is left out is Nothing (the null character), so only a value
            ' actually passed, such as "Y", is stored. FnTaskGroup(ds, "TXTAcctID", , , , , "Y",
            ' "TXTAcctID") sets CLEARCTL to Y, FOCUSTOCTRL to TXTAcctID and the other four flags
            ' to empty.
            If yRnEnable <> Nothing Then
                dsTask.Tables("TBLOMTASK").Rows(intOMTaskCnt)("ENABLE") = yRnEnable
            Else
                dsTask.Tables("TBLOMTASK").Rows(intOMTaskCnt)("ENABLE") = ""
            End If
            If yRnVisible <> Nothing Then
                dsTask.Tables("TBLOMTASK").Rows(intOMTaskCnt)("VISIBLE") = yRnVisible
            Else
                dsTask.Tables("TBLOMTASK").Rows(intOMTaskCnt)("VISIBLE") = ""
            End If
            If yRnReadOnly <> Nothing Then
                dsTask.Tables("TBLOMTASK").Rows(intOMTaskCnt)("READONLY") = yRnReadOnly
            Else
                dsTask.Tables("TBLOMTASK").Rows(intOMTaskCnt)("READONLY") = ""
            End If
            If yRnRowHide <> Nothing Then
                dsTask.Tables("TBLOMTASK").Rows(intOMTaskCnt)("ROWHIDE") = yRnRowHide
            Else
                dsTask.Tables("TBLOMTASK").Rows(intOMTaskCnt)("ROWHIDE") = ""
            End If
            If yRnClearCtl <> Nothing Then
                dsTask.Tables("TBLOMTASK").Rows(intOMTaskCnt)("CLEARCTL") = yRnClearCtl
            Else
                dsTask.Tables("TBLOMTASK").Rows(intOMTaskCnt)("CLEARCTL") = ""
            End If
            If FocusToCtlID <> Nothing Then
                dsTask.Tables("TBLOMTASK").Rows(intOMTaskCnt)("FOCUSTOCTRL") = FocusToCtlID
            Else
                dsTask.Tables("TBLOMTASK").Rows(intOMTaskCnt)("FOCUSTOCTRL") = ""
            End If
        Catch
            Throw
        End Try
    End Function

#End Region

#Region "Function Fnset"

    ''' <summary>
    ''' Entry point for save-side requests. FnAsgnXMLToStrVar first sets the operation tag and the
    ''' other fields, then the tag picks the worker. R reaches FnReject through FnConfirm, and VR
    ''' reaches it directly. A tag not listed returns the array with every element Nothing.
    ''' </summary>
    Public Function FnSetToDB(ByVal strXml As String, ByVal AllowOverride As Boolean) As String()
        Try
            Dim strValues(2) As String
            FnAsgnXMLToStrVar(strXml, ColnEntVar, dsDep)
            Select Case strOperation
                Case "NC", "MC", "GC", "VA", "A", "R"
                    strValues = FnConfirm(strXml, AllowOverride)
                Case "NF", "GF"
                    strValues = FnSetDraft(strXml)
                Case "VR"
                    strValues = FnReject(strXml, AllowOverride)
                Case "P"
                    strValues = Fnprint(strXml, AllowOverride)
            End Select
            Return strValues
        Catch
            Throw
        End Try
    End Function

#End Region

    ''' <summary>
    ''' Deletes the ledger entries of the group named in the screen XML inside one serializable
    ''' transaction. The account type found for the header's branch, product and account is passed
    ''' to the posting helper. Success commits and adds P002. Failure rolls back and shows the
    ''' message whose code the helper returns in element 1.
    ''' </summary>
    Public Function FnDeleteFrmDB(ByVal strXml As String, ByVal AllowOverride As Boolean) As String()
        ' These locals hide the class fields of the same names, so the values read here do not
        ' reach other methods.
        Dim strBrID As String
        Dim strPrdID As String
        Dim strAcctID As String
        Dim strAcctTy As String
        Dim strValues(2) As String
        Dim strResult(2) As String

        Try
            FnAsgnXMLToStrVar(strXml, ColnEntVar, dsDep)
            strBrID = dsDep.Tables("INT_tInstLdgrHdr").Rows(0)("BrID")
            strPrdID = dsDep.Tables("INT_tInstLdgrHdr").Rows(0)("PrdID")
            strAcctID = dsDep.Tables("INT_tInstLdgrHdr").Rows(0)("AcctID")
            strConn = objBConfg.GetCnStr
            objTxn.FuncCreateConnection(strUniqueID, strConn)
            objTxn.FuncBeginTransaction(strUniqueID, DAComCon.UdtTransactionLevel.SERIALIZABLE)
            strTxnFlg = "Y"

            ' Takes the first cell of the first row of the account-type lookup. An account with no
            ' row here throws, and Catch rolls back.
            strAcctTy = objTdll.FnXMLToDS(objDal.Fn_INT_sSelAcctType(strUniqueID, strBrID, strPrdID, strAcctID)(1), "").Tables(0).Rows(0)(0)

            ' intInsGrp, strOprBrID and strBusnDt come from FnAsgnXMLToStrVar.
            strValues = ObjILP.FnDeleteInstLdgrEntry(strUniqueID, strOprBrID, strBusnDt, intInsGrp, strAcctTy, "Y")

            If strValues(0) = "-1" Then
                objTxn.FuncCommitTransaction(strUniqueID)
                strResult(0) = "-1"
                StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P002", "Process", objTdll.FNReadResource("P002", strLang, "MSG"), "")
            Else
                objTxn.FuncRollbackTransaction(strUniqueID)
                strResult(0) = "0"
                StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, strValues(1), "Process", objTdll.FNReadResource(strValues(1), strLang, "MSG"), "")
            End If

            strResult(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsDep, StrErrMsg)
            Return strResult

        Catch
            ' Rolls back only when the transaction was begun; Finally then closes the connection.
            If strTxnFlg = "Y" Then
                objTxn.FuncRollbackTransaction(strUniqueID)
            End If
            Throw
        Finally
            objTxn.FuncCloseConnection(strUniqueID)
        End Try

    End Function

    Public Function FnRtnListItem(ByVal strPurpose As String, ByVal strxml As String) As String

        Dim ValueList As Collection
        Dim ParamValueList As New Collection

        Try
            ValueList = New Collection
            dsDep = New DataSet
            objXMLMsg.FuncGetXMLString(strxml, ColnEntVar, dsDep, StrErrMsg, XMLSchema)
            strUserID = objBnkSysGen.FnRtnEntColValue(ColnEntVar, "evUsrId")
            strMnuId = objBnkSysGen.FnRtnEntColValue(ColnEntVar, "evMnuId")
            strLogDt = objBnkSysGen.FnRtnEntColValue(ColnEntVar, "evDateTime")
            strUniqueID = strMnuId & strUserID & strLogDt
            Select Case strPurpose
                Case "BSOPR"
                    ValueList.Add(objBnkSysGen.FnRtnEntColValue(ColnEntVar, "EVMNUID"))
                    ValueList.Add(objBnkSysGen.FnRtnEntColValue(ColnEntVar, "EVBRID"))
                    ValueList.Add("")
                    ParamValueList.Add("@p_MnuID")
                    ParamValueList.Add("@p_BrID")
                    ParamValueList.Add("@p_OprID")
                Case "CY"
                    'Validates Account Currency for MultiCurrency
            End Select

            ' Initialises the list component before it is asked for items.
            objBnkSys.FuncInitComp()

            'Call function to fetch operations list from DB
            dsDep = objBnkSys.FnRtnListItem(strUniqueID, strPurpose, ValueList, ParamValueList)

            Return objTdll.FnDSToXML(dsDep)
        Catch
            Throw
        End Try
    End Function

#Region "Function FnInitPage"

    ''' <summary>
    ''' Prepares a blank screen. It copies the business date, branch and branch currency from the
    ''' environment into the header row, and the branch and screen ID into TBLCONTROL. It makes no
    ''' database call and always returns "-1".
    ''' </summary>
    Public Function FnInitPage(ByVal strXml As String, ByVal AllowOverride As Boolean) As String()
        Dim strValues(2) As String
        Try
            dsDep = New DataSet
            objXMLMsg.FuncGetXMLString(strXml, ColnEntVar, dsDep, StrErrMsg, XMLSchema)
            strMnuId = objBnkSysGen.FnRtnEntColValue(ColnEntVar, "evMnuId")
            objBnkSysGen.FnChngEntColValues(ColnEntVar, "EVRECSTATUS", "")
            dsDep.Tables("INT_tInstLdgrHdr").Rows(0)("BusnDt") = objBnkSysGen.FnRtnEntColValue(ColnEntVar, "evBusnsDt")
            dsDep.Tables("INT_tInstLdgrHdr").Rows(0)("BrID") = objBnkSysGen.FnRtnEntColValue(ColnEntVar, "evBrId")
            dsDep.Tables("INT_tInstLdgrHdr").Rows(0)("CyID") = objBnkSysGen.FnRtnEntColValue(ColnEntVar, "EVBRCYID")
            dsDep.Tables("TBLCONTROL").Rows(0)("OprBrID") = objBnkSysGen.FnRtnEntColValue(ColnEntVar, "evBrId")
            dsDep.Tables("TBLCONTROL").Rows(0)("ScrID") = objBnkSysGen.FnRtnEntColValue(ColnEntVar, "evScrId")

            ' Only screen US2 also defaults SunRevBrId to the current branch.
            If dsDep.Tables("TBLCONTROL").Rows(0)("ScrID") = "US2" Then
                dsDep.Tables("INT_tInstLdgrHdr").Rows(0)("SunRevBrId") = objBnkSysGen.FnRtnEntColValue(ColnEntVar, "evBrId")
            End If

            strValues(0) = "-1"
            strValues(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsDep, StrErrMsg)
            Return strValues
        Catch
            Throw
        End Try
    End Function

#End Region

#Region "Function FnCallFrmUIEvent"

    ''' <summary>
    ''' Handles a UI event. Only the account field (TXTAcctID) holding a value triggers work. The
    ''' account status is checked for the product type, the branch and account names are filled in,
    ''' and FnFetchAppropDet loads appropriation amounts. Any failure clears the account field,
    ''' returns focus to it and adds messages, and element 0 is then "0".
    ''' </summary>
    Public Function FnCallFrmUIEvent(ByVal strXml As String, ByVal CtrlID As String, ByVal EventName As String, ByVal AllowOverride As Boolean) As String()
        Dim strValues() As String
        Dim strDesc As String
        Dim BRSDs, AcctDs As New DataSet
        Dim strDum As String
        Try
            Dim strApprop As New DataSet()
            Dim strAppropmsg() As String
            Dim strAccDtl() As String
            Dim dvApprop As DataView
            ReDim strValues(2)
            ReDim strAccDtl(2)
            dsDep = New DataSet()
            ReDim strAppropmsg(2)
            ' Starts as success, so any event other than a filled account field returns "-1" with
            ' only a focus instruction.
            strValues(0) = "-1"
            objXMLMsg.FuncGetXMLString(strXml, ColnEntVar, dsDep, StrErrMsg, XMLSchema)
            FnAsgnXMLToStrVar(strXml, ColnEntVar, dsDep)
            ' These go into class fields, which FnFetchAppropDet and later calls read.
            strAcctID = dsDep.Tables("INT_tInstLdgrHdr").Rows(0)("AcctID")
            strBrID = dsDep.Tables("INT_tInstLdgrHdr").Rows(0)("BrID")
            strPrdID = dsDep.Tables("INT_tInstLdgrHdr").Rows(0)("PrdID")
            If CtrlID = "TXTAcctID" And strAcctID <> "" Then
                strConn = objBConfg.GetCnStr
                objTxn.FuncCreateConnection(strUniqueID, strConn)

                ' strOprtnType is read here from the header row's OprID; FnFetchAppropDet reads it
                ' again from stroprID.
                strOprtnType = objDal.Fn_SAM_sSelOprtnType(strUniqueID, dsDep.Tables("INT_tInstLdgrHdr").Rows(0)("OprID"))
                StrPrdType = objDal.Fn_SAM_sSelPrdType(strUniqueID, dsDep.Tables("INT_tInstLdgrHdr").Rows(0)("PrdID"))

                ' The status check depends on the product type. For a type other than INT or BRS,
                ' strValues keeps the "-1" set above and no status check runs.
                If StrPrdType = "INT" Then

                    strValues = objDal.Fn_INT_sValdAcctStat(strUniqueID, dsDep.Tables("INT_tInstLdgrHdr").Rows(0)("OprID"), dsDep.Tables("INT_tInstLdgrHdr").Rows(0)("BrID"), dsDep.Tables("INT_tInstLdgrHdr").Rows(0)("PrdID"), dsDep.Tables("INT_tInstLdgrHdr").Rows(0)("AcctID"), strMnuId, strOprBrID)

                ElseIf StrPrdType = "BRS" Then
                    strValues = objDALCom.Fn_SAM_sValdnAcctStatus(strUniqueID, dsDep.Tables("INT_tInstLdgrHdr").Rows(0)("BrID"), dsDep.Tables("INT_tInstLdgrHdr").Rows(0)("PrdID"), dsDep.Tables("INT_tInstLdgrHdr").Rows(0)("AcctID"), strMnuId, strOprBrID)
                End If

                If strValues(0) = "-1" Then

                    ' On success, copies the branch name and account name from the first row of
                    ' the first table into the display columns DBrID and DAcctID.
                    strAccDtl = objDal.FnGetDescFld(strUniqueID, strBrID, strPrdID, strAcctID)

                    If strAccDtl(0) = "-1" Then
                        AcctDs = objTdll.FnXMLToDS(strAccDtl(1), "")
                        If AcctDs.Tables.Count > 0 Then

                            dsDep.Tables("INT_tInstLdgrHdr").Rows(0)("DBrID") = AcctDs.Tables(0).Rows(0)("BrName")
                            dsDep.Tables("INT_tInstLdgrHdr").Rows(0)("DAcctID") = AcctDs.Tables(0).Rows(0)("AccountName")
                        End If

                    End If
                    ' FnFetchAppropDet returns "-1" or a message code. A code clears the account
                    ' field, shows that code's message and turns the result into "0".
                    strValues(0) = FnFetchAppropDet()
                    If strValues(0) <> "-1" Then
                        FnTaskGroup(dsDep, "TXTAcctID", , , , , "Y", "TXTAcctID")

                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, strValues(0), "VALIDATION", objTdll.FNReadResource(strValues(0), strLang, "MSG"), "")
                        strValues(0) = "0"
                    Else
                        FnTaskGroup(dsDep, "TXTAcctID", , , , , , "TXTAcctID")
                    End If
                Else
                    ' The status check failed; element 1 holds XML rows with ERRORNO, CTRL and
                    ' VALUE. Each row becomes one message: the caption-based text for ERRORNO and
                    ' CTRL, a space, then VALUE. For ERRORNO V010, CTRL AcctID and VALUE X, the
                    ' message is the V010 text for the account caption followed by " X".
                    strValues(0) = "0"
                    FnTaskGroup(dsDep, "TXTAcctID", , , , , "Y", "TXTAcctID")
                    DsVald = New DataSet
                    DsVald = objTdll.FnXMLToDS(strValues(1), "")
                    For inti = 0 To DsVald.Tables(0).Rows.Count - 1
                        strDum = objXMLMsg.FnGetMsg(DsVald.Tables(0).Rows(inti).Item("ERRORNO"), strLang, DsVald.Tables(0).Rows(inti).Item("CTRL"), "INT_tInstLdgrHdr", ScrXmlCaption)
                        strDum = strDum + " " + DsVald.Tables(0).Rows(inti).Item("VALUE")
                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, DsVald.Tables(0).Rows(inti).Item("ERRORNO"), "VALIDATION", strDum, "")
                    Next
                End If
                ' This method has no Finally. The connection is closed here on the normal path and
                ' in Catch on the error path.
                objTxn.FuncCloseConnection(strUniqueID)
            Else
                FnTaskGroup(dsDep, "TXTAcctID", , , , , , "TXTAcctID")
            End If
            strValues(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsDep, StrErrMsg)
            Return strValues
        Catch
            objTxn.FuncCloseConnection(strUniqueID)
            Throw
        End Try
    End Function

#End Region

#Region "Function FnFetchAppropDet"

    ''' <summary>
    ''' Makes sure TBLCONTROL.ActualApp holds appropriation amounts for the current account. Returns
    ''' "-1" when the amounts are in place. Otherwise it returns the first value of a single-column
    ''' result from FnGetODAmt, which callers treat as a message code. A fetch that yields no table
    ''' or no row also returns "-1".
    ''' </summary>
    Private Function FnFetchAppropDet() As String
        Dim strApprop As DataSet
        Try
            Dim strPendingApp, strActualApp As String
            Dim tempds As DataSet
            Dim strAppropmsg() As String
            Dim dvApprop As DataView
            ReDim strAppropmsg(2)
            strApprop = New DataSet
            tempds = New DataSet
            strAppropmsg(0) = "-1"

            ' Reads the operation type from stroprID, which FnAsgnXMLToStrVar set from the same
            ' header row.
            strOprtnType = objDal.Fn_SAM_sSelOprtnType(strUniqueID, stroprID)

            strPendingApp = dsDep.Tables("TBLCONTROL").Rows(0)("PendingApp")
            strActualApp = dsDep.Tables("TBLCONTROL").Rows(0)("ActualApp")


            ' An empty PendingApp becomes a single ApprRec element whose attributes are all empty.
            ' It is stored only when amounts are written back.
            If strPendingApp = "" Then
                strPendingApp = "<Apprptn><ApprRec OptnType="""" OverDueAmt="""" PendAmt="""" OSAmt="""" /></Apprptn>"
            End If

            ' ActualApp caches amounts for several accounts. When a record for this account,
            ' product and branch is already there, no database call is made.
            If strActualApp <> "" Then
                tempds = objTdll.FnXMLToDS(strActualApp, "")
                dvApprop = New DataView(tempds.Tables(0))
                ' The filter is set on the DefaultView of the parsed table, and the count is read
                ' from the same view. The values are wrapped in single quotes by string joining.
                dvApprop.Table.DefaultView.RowFilter = "AcctID='" & dsDep.Tables("INT_tInstLdgrHdr").Rows(0)("AcctID") & "' and PrdID='" & dsDep.Tables("INT_tInstLdgrHdr").Rows(0)("PrdID") & "' and BrID='" & dsDep.Tables("INT_tInstLdgrHdr").Rows(0)("BrID") & "'"

                If dvApprop.Table.DefaultView.Count = 0 Then

                    ' A one-column result is a message code and is returned as is; PendingApp and
                    ' ActualApp stay unchanged.
                    strApprop = objTdll.FnXMLToDS(ObjApprptn.FnGetODAmt(strUniqueID, dsDep.Tables("INT_tInstLdgrHdr").Rows(0)("AcctID"), dsDep.Tables("INT_tInstLdgrHdr").Rows(0)("PrdID"), dsDep.Tables("INT_tInstLdgrHdr").Rows(0)("BrID"), dsDep.Tables("INT_tInstLdgrHdr").Rows(0)("OprID"), strBusnDt, strBusnDt, strOprtnType), "")
                    If strApprop.Tables.Count <> 0 AndAlso strApprop.Tables(0).Rows.Count <> 0 AndAlso strApprop.Tables(0).Columns.Count = 1 Then
                        Return strApprop.Tables(0).Rows(0)(0)
                    End If
                    If strActualApp = "" Then
                        strActualApp = strActualApp & objTdll.FnXMLInAttrFrmt(strApprop)
                    Else
                        ' New records are merged into the cached root: the opening Apprptn tag is
                        ' dropped from the new XML, and the rest replaces the cached closing tag.
                        ' A cache of <Apprptn><R1/></Apprptn> plus new XML
                        ' <Apprptn><R2/></Apprptn> gives <Apprptn><R1/><R2/></Apprptn>.
                        Dim Tempstr As String = objTdll.FnXMLInAttrFrmt(strApprop).Replace("<Apprptn>", "")
                        strActualApp = strActualApp.Replace("</Apprptn>", Tempstr)
                        dsDep.Tables("TBLCONTROL").Rows(0)("PendingApp") = strPendingApp
                        dsDep.Tables("TBLCONTROL").Rows(0)("ActualApp") = strActualApp
                    End If

                    Return "-1"

                Else
                    Return "-1"
                End If
            Else
                ' No cache yet. A multi-column result becomes ActualApp. A one-column result
                ' clears both fields and returns its first value as the message code.
                strApprop = objTdll.FnXMLToDS(ObjApprptn.FnGetODAmt(strUniqueID, dsDep.Tables("INT_tInstLdgrHdr").Rows(0)("AcctID"), dsDep.Tables("INT_tInstLdgrHdr").Rows(0)("PrdID"), dsDep.Tables("INT_tInstLdgrHdr").Rows(0)("BrID"), dsDep.Tables("INT_tInstLdgrHdr").Rows(0)("OprID"), strBusnDt, strBusnDt, strOprtnType), "")
                If strApprop.Tables.Count <> 0 Then
                    If strApprop.Tables(0).Rows.Count <> 0 Then
                        If strApprop.Tables(0).Columns.Count <> 1 Then
                            strActualApp = objTdll.FnXMLInAttrFrmt(strApprop)
                            dsDep.Tables("TBLCONTROL").Rows(0)("PendingApp") = strPendingApp
                            dsDep.Tables("TBLCONTROL").Rows(0)("ActualApp") = strActualApp
                            Return "-1"

                        End If
                        dsDep.Tables("TBLCONTROL").Rows(0)("PendingApp") = ""
                        dsDep.Tables("TBLCONTROL").Rows(0)("ActualApp") = ""
                        Return strApprop.Tables(0).Rows(0)(0)

                    End If
                End If
            End If
            ' A fetch with no table or no row leaves PendingApp and ActualApp as they were.
            Return "-1"
        Catch
            Throw
        End Try
    End Function

#End Region

#Region "Function FnInsertTransDet"

    ''' <summary>
    ''' Inserts a new group (NC) or one confirmed from a draft (GC). After the optional
    ''' reversal-transaction check, it begins a serializable transaction and records whether the
    ''' approval check passed. It then runs business validation on BOXML and posts through ObjILP by
    ''' account or product type. Finally it writes the ledger header or queues the group as
    ''' unauthorised. Commit or rollback depends on element 0 and on the local strVchNo, which is
    ''' "Y" once a failure message is already in StrErrMsg.
    ''' </summary>
    Private Function FnInsertTransDet(ByVal strXML As String, ByVal AllowOverride As Boolean) As String()
        Try
            Dim strValues(2) As String
            Dim strIntToVch(4) As String
            Dim strResults(2) As String
            Dim strValuesH(2) As String
            Dim strVchNo As String = "N"
            Dim strAcctTy, strConn1 As String
            Dim strTBSDVch, strDsErrMsg As String
            Dim BRSRecDs As New DataSet
            Dim AcctDs As New DataSet
            Dim blnPrtFn As Boolean = True
            Dim strAppCatg As String
            Dim strDum As String
            strTxnFlg = ""
            DsVald = New DataSet
            objXMLMsg.FuncGetXMLString(strXML, ColnEntVar, dsDep, StrErrMsg, XMLSchema)
            ' Unless IDH records are being confirmed, InsGrpID is set to 0 before posting. The new
            ' group ID then arrives in element 1 of the posting result.
            If strIDHFetch <> "Y" Then
                dsDep.Tables("INT_tInstLdgrHdr").Rows(0)("InsGrpID") = 0
            End If
            ' The XML is repacked so that the posting calls see the changed InsGrpID.
            strXML = objXMLMsg.FuncSetXMLString(ColnEntVar, dsDep, StrErrMsg)
            If strBsnsXML <> "" Then
                strConn = objBConfg.GetCnStr
                objTxn.FuncCreateConnection(strUniqueID, strConn)
                ' Applies to NC on a screen with a SunRevTxnId column: a filled transaction number
                ' is first checked against the account, branch and business date. A "0" result
                ' adds V002 with the field's caption and returns before any transaction begins;
                ' Finally still closes the connection.
                If strOperation = "NC" And dsDep.Tables("INT_tInstLdgrHdr").Columns.Contains("SunRevTxnId") Then
                    Dim strGetTransId() As String = New String(2) {}
                    Dim straccId, strTxnNo, strSunRevBusnDt, strSunRevBrId As String
                    straccId = dsDep.Tables("INT_tInstLdgrHdr").Rows(0)("AcctID")
                    strTxnNo = dsDep.Tables("INT_tInstLdgrHdr").Rows(0)("SunRevTxnId")
                    strSunRevBrId = dsDep.Tables("INT_tInstLdgrHdr").Rows(0)("SunRevBrId")
                    strSunRevBusnDt = dsDep.Tables("INT_tInstLdgrHdr").Rows(0)("SunRevBusnsDt")
                    If strTxnNo <> "" Then
                        strGetTransId = objDal.FunChkStrRevTxnID(strUniqueID, straccId, strSunRevBrId, strSunRevBusnDt, strTxnNo)
                        If strGetTransId(0) = "0" Then
                            Dim strCapMsg As String
                            StrtblNm = "INT_tInstLdgrHdr"
                            StrFldNm = "SunRevTxnId"
                            StrMsgParam = objXMLMsg.FnReadCaption(ScrXmlCaption, StrtblNm, StrFldNm)
                            strerrmsg1 = objTdll.FNReadResource("V002", strLang, "MSG")
                            strCapMsg = objXMLMsg.FnAssgnMsgParam(StrMsgParam, strerrmsg1)
                            StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "V002", "VALIDATION", strCapMsg, "")
                            strValues(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsDep, StrErrMsg)
                            strValues(0) = "0"
                            Return strValues
                        End If
                    End If
                End If
                objTxn.FuncBeginTransaction(strUniqueID, DAComCon.UdtTransactionLevel.SERIALIZABLE)
                strTxnFlg = "Y"

                Dim strLdgrBrID, strLdgrPrdID, strAccNo As String
                strLdgrBrID = dsDep.Tables("INT_tInstLdgrHdr").Rows(0)("BrID")
                strLdgrPrdID = dsDep.Tables("INT_tInstLdgrHdr").Rows(0)("PrdID")
                strAccNo = dsDep.Tables("INT_tInstLdgrHdr").Rows(0)("AcctID")

                StrPrdType = objDal.Fn_SAM_sSelPrdType(strUniqueID, dsDep.Tables("INT_tInstLdgrHdr").Rows(0)("PrdID"))
                If StrPrdType = "INT" Then
                    ' INT products take the account type from the lookup. Every other product gets
                    ' "BRS" here, but the posting call below is still chosen by StrPrdType.
                    strAcctTy = objTdll.FnXMLToDS(objDal.Fn_INT_sSelAcctType(strUniqueID, strLdgrBrID, strLdgrPrdID, strAccNo)(1), "").Tables(0).Rows(0)(0)
                Else
                    strAcctTy = "BRS"
                End If

                ' The approval check runs inside the transaction, on the group as it is before
                ' posting. "0" sets strAppTag to Y, which later writes the ledger header directly.
                ' Any other value sets N, which queues the group as an unauthorised transaction
                ' instead.
                strValues = objApprval.FnChkApprvTXN(strUniqueID, FnRtnXMLForApprvl())
                If strValues(0) = "0" Then
                    strAppTag = "Y"
                Else
                    strAppTag = "N"
                End If
                strOprtnType = objDal.Fn_SAM_sSelOprtnType(strUniqueID, stroprID)


                ' Any result other than "0" counts as passing here; the update path requires
                ' exactly "-1".
                strResults = objDALCom.Fn_SAM_sBusnsValdn(strUniqueID, strBsnsXML, strMnuId, strOprBrID)
                If Not strResults(0) = "0" Then
                    ObjILP.ScrXmlCaption = ScrCaptnSchema
                    ' The posting target is chosen in this order: SUN account type, then BRS
                    ' product, then LON product (only under menu EIE11), otherwise INT.
                    If strAcctTy = "SUN" Then
                        strIntToVch = ObjILP.FnInsertInstLdgrEntry(strUniqueID, strXML, "SUN", "", AllowOverride, 0)
                    Else
                        If StrPrdType = "BRS" Then
                            strIntToVch = ObjILP.FnInsertInstLdgrEntry(strUniqueID, strXML, "BRS", "", AllowOverride, 0)
                        Else
                            If StrPrdType = "LON" And strMnuId = "EIE11" Then
                                Dim strTempLon As String
                                ' For LON every occurrence of the INT header table name in the XML
                                ' is renamed, so the LON posting reads its own table name.
                                strTempLon = Replace(strXML, "INT_tInstLdgrHdr", "LON_tInstLdgrHdr")
                                strIntToVch = ObjILP.FnInsertInstLdgrEntry(strUniqueID, strTempLon, "LON", "", AllowOverride, 0)
                            Else
                                strIntToVch = ObjILP.FnInsertInstLdgrEntry(strUniqueID, strXML, "INT", "", AllowOverride, 0)
                            End If
                        End If
                    End If
                    ' On success the posting messages in element 4 replace StrErrMsg, and element
                    ' 1 becomes the group ID. CInt throws on a non-numeric value, which Catch
                    ' turns into a rollback.
                    If strIntToVch(0) = "-1" Then
                        strValues(0) = strIntToVch(0)
                        StrErrMsg = strIntToVch(4)
                        intInsGrp = CInt(strIntToVch(1))
                        If strAppTag = "Y" Then
                            If StrPrdType = "BRS" Then
                                strValues = objDal.Func_BRS_sINSInstLdgr_H(strOprBrID, intInsGrp, strBusnDt, strUniqueID)
                            Else
                                If StrPrdType = "LON" And strMnuId = "EIE11" Then
                                    strValues = objDal.Func_LON_sINSInstLdgr_H(strOprBrID, intInsGrp, strBusnDt, strUniqueID)
                                Else
                                    strValues = objDal.Func_INT_sINSInstLdgr_H(strOprBrID, intInsGrp, strBusnDt, strUniqueID)
                                End If
                            End If
                        Else
                            ' FnRtnXMLForApprvl is built again here, now with the group ID
                            ' returned by posting.
                            strValues = objApprval.FnInsertUnauthTxn(strUniqueID, FnRtnXMLForApprvl)
                        End If

                        ' For GC the draft named by strPKID is deleted after posting. If the
                        ' header or queue step returned "0", P027 is added.
                        If strOperation = "GC" Then
                            objDraft.FnInitComp()
                            objDraft.FnDeleteDraft(strUniqueID, strPKID)
                            If strValues(0) = "0" Then
                                StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P027", "Process", objTdll.FNReadResource("P027", strLang, "MSG"), "")
                            End If
                        End If
                    Else
                        ' A failure with "0" in both elements rolls back without an extra message.
                        ' A failure with a message in element 1 puts that message in StrErrMsg and
                        ' sets strVchNo to Y.
                        If strIntToVch(0) = "0" And strIntToVch(1) = "0" Then
                            strValues(0) = strIntToVch(0)
                        Else
                            If strIntToVch(0) = "0" Then
                                StrErrMsg = strIntToVch(1)
                                strVchNo = "Y"
                                strValues(0) = strIntToVch(0)
                            End If
                        End If
                    End If
                Else
                    DsVald = objTdll.FnXMLToDS(strResults(1), "")
                    For inti = 0 To DsVald.Tables(0).Rows.Count - 1
                        strDum = objXMLMsg.FnGetMsg(DsVald.Tables(0).Rows(inti).Item("ERRORNO"), strLang, DsVald.Tables(0).Rows(inti).Item("CTRL"), "INT_tInstLdgrHdr", ScrXmlCaption)
                        strDum = strDum + " " + DsVald.Tables(0).Rows(inti).Item("VALUE")
                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, DsVald.Tables(0).Rows(inti).Item("ERRORNO"), "VALIDATION", strDum, "")
                    Next
                    strValues(0) = "0"
                    strValues(1) = StrErrMsg
                    strVchNo = "Y"
                End If
            End If

            ' Commit path: the header gets the new group ID. The reply carries P020 when the
            ' header was written directly or P006 when the group was queued, followed by P023 with
            ' the group number substituted; for group 57 the P023 text carries 57.
            If strValues(0) = "-1" Then
                strTxnFlg = "N"
                objTxn.FuncCommitTransaction(strUniqueID)
                dsDep.Tables("INT_tInstLdgrHdr").Rows(0)("InsGrpID") = intInsGrp
                strMsgs = objXMLMsg.FnAssgnMsgParam(intInsGrp.ToString(), objTdll.FNReadResource("P023", strLang, "MSG"))
                If strAppTag = "Y" Then
                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P020", "Process", objTdll.FNReadResource("P020", strLang, "MSG"), "")
                Else
                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P006", "Process", objTdll.FNReadResource("P006", strLang, "MSG"), "")
                End If
                StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P023", "Process", strMsgs, "")
            ElseIf strValues(0) = "0" And strVchNo = "N" Then
                objTxn.FuncRollbackTransaction(strUniqueID)
                ' After a failed insert, a group ID of 0 is shown as 1, the value a new entry
                ' starts with in FnFetchFrmDB.
                If dsDep.Tables("INT_tInstLdgrHdr").Rows(0)("InsGrpID") = 0 Then
                    dsDep.Tables("INT_tInstLdgrHdr").Rows(0)("InsGrpID") = 1
                End If
                strTxnFlg = "N"
            Else
                objTxn.FuncRollbackTransaction(strUniqueID)
                If dsDep.Tables("INT_tInstLdgrHdr").Rows(0)("InsGrpID") = 0 Then
                    dsDep.Tables("INT_tInstLdgrHdr").Rows(0)("InsGrpID") = 1
                End If
                strTxnFlg = "N"
            End If
            strValues(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsDep, StrErrMsg)
            Return strValues
        Catch

            If strTxnFlg = "Y" Then
                objTxn.FuncRollbackTransaction(strUniqueID)
            End If

            Throw
        Finally

            objTxn.FuncCloseConnection(strUniqueID)

        End Try

    End Function

#End Region

#Region "Function FnUpdateTransDet"

    ''' <summary>
    ''' Saves changes to an existing group (MC). Like the insert path it relies on the fields set by
    ''' FnAsgnXMLToStrVar. Unlike that path, the approval check and the account type lookup run
    ''' before the transaction opens. A BRS product is posted as BRS; every other product takes its
    ''' account type from the INT lookup.
    ''' </summary>
    Private Function FnUpdateTransDet(ByVal strXML As String, ByVal AllowOverride As Boolean) As String()
        Try
            Dim strValues(2) As String
            Dim strIntToVch(4) As String
            Dim strResults(2) As String
            Dim strVchNo As String = "N"
            Dim strAcctTy As String
            Dim strAppCatg As String
            Dim strDum As String
            Dim strLdgrBrID, strLdgrPrdID, strAccNo As String
            DsVald = New DataSet
            ' Parses again into dsDep; the class fields already hold the values FnAsgnXMLToStrVar
            ' read for this request.
            objXMLMsg.FuncGetXMLString(strXML, ColnEntVar, dsDep, StrErrMsg, XMLSchema)
            If strBsnsXML <> "" Then
                strConn = objBConfg.GetCnStr
                objTxn.FuncCreateConnection(strUniqueID, strConn)
                If strOperation = "NC" And dsDep.Tables("INT_tInstLdgrHdr").Columns.Contains("SunRevTxnId") Then
                    Dim strGetTransId() As String = New String(2) {}
                    Dim strTxnNo, straccId, strSunRevBusnDt, strSunRevBrId As String
                    straccId = dsDep.Tables("INT_tInstLdgrHdr").Rows(0)("AcctID")
                    strTxnNo = dsDep.Tables("INT_tInstLdgrHdr").Rows(0)("SunRevTxnId")
                    strSunRevBrId = dsDep.Tables("INT_tInstLdgrHdr").Rows(0)("SunRevBrId")
                    strSunRevBusnDt = dsDep.Tables("INT_tInstLdgrHdr").Rows(0)("SunRevBusnsDt")
                    If strTxnNo <> "" Then
                        strGetTransId = objDal.FunChkStrRevTxnID(strUniqueID, straccId, strSunRevBrId, strSunRevBusnDt, strTxnNo)
                        If strGetTransId(0) = "0" Then
                            Dim strCapMsg As String
                            StrtblNm = "INT_tInstLdgrHdr"
                            StrFldNm = "SunRevTxnId"
                            StrMsgParam = objXMLMsg.FnReadCaption(ScrXmlCaption, StrtblNm, StrFldNm)
                            strerrmsg1 = objTdll.FNReadResource("V002", strLang, "MSG")
                            strCapMsg = objXMLMsg.FnAssgnMsgParam(StrMsgParam, strerrmsg1)
                            StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "V002", "VALIDATION", strCapMsg, "")
                            strValues(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsDep, StrErrMsg)
                            strValues(0) = "0"
                            Return strValues
                        End If
                    End If
                End If
                strLdgrBrID = dsDep.Tables("INT_tInstLdgrHdr").Rows(0)("BrID")
                strLdgrPrdID = dsDep.Tables("INT_tInstLdgrHdr").Rows(0)("PrdID")
                strAccNo = dsDep.Tables("INT_tInstLdgrHdr").Rows(0)("AcctID")
                StrPrdType = objDal.Fn_SAM_sSelPrdType(strUniqueID, strLdgrPrdID)
                If StrPrdType = "BRS" Then
                    strAcctTy = "BRS"
                Else
                    strAcctTy = objTdll.FnXMLToDS(objDal.Fn_INT_sSelAcctType(strUniqueID, strLdgrBrID, strLdgrPrdID, strAccNo)(1), "").Tables(0).Rows(0)(0)
                End If

                ' The approval check runs on the open connection before the transaction begins.
                strValues = objApprval.FnChkApprvTXN(strUniqueID, FnRtnXMLForApprvl())
                If strValues(0) = "0" Then
                    strAppTag = "Y"
                Else
                    strAppTag = "N"
                End If
                objTxn.FuncBeginTransaction(strUniqueID, DAComCon.UdtTransactionLevel.SERIALIZABLE)
                strTxnFlg = "Y"
                strResults = objDALCom.Fn_SAM_sBusnsValdn(strUniqueID, strBsnsXML, strMnuId, strOprBrID)
                ' Business validation must return exactly "-1" to continue.
                If strResults(0) = "-1" Then
                    ObjILP.ScrXmlCaption = ScrCaptnSchema
                    ' When IDH records are being confirmed, the rows are inserted as new entries;
                    ' otherwise the existing group is updated. The target follows the account type
                    ' only, with no LON case.
                    If strIDHFetch = "Y" Then
                        If strAcctTy = "SUN" Then
                            strIntToVch = ObjILP.FnInsertInstLdgrEntry(strUniqueID, strXML, "SUN", "", AllowOverride, 0)
                        ElseIf strAcctTy = "BRS" Then
                            strIntToVch = ObjILP.FnInsertInstLdgrEntry(strUniqueID, strXML, "BRS", "", AllowOverride, 0)
                        Else
                            strIntToVch = ObjILP.FnInsertInstLdgrEntry(strUniqueID, strXML, "INT", "", AllowOverride, 0)
                        End If
                    Else
                        If strAcctTy = "SUN" Then
                            strIntToVch = ObjILP.FnUpdateInstLdgrEntry(strUniqueID, strXML, "SUN", "", AllowOverride, 0)
                        ElseIf strAcctTy = "BRS" Then
                            strIntToVch = ObjILP.FnUpdateInstLdgrEntry(strUniqueID, strXML, "BRS", "", AllowOverride, 0)
                        Else

                            strIntToVch = ObjILP.FnUpdateInstLdgrEntry(strUniqueID, strXML, "INT", "", AllowOverride, 0)
                        End If
                    End If
                    ' Success sets element 0 to "-1". With strAppTag Y the ledger header is
                    ' written for BRS or INT. With N nothing more is written, and the result stays
                    ' "-1". For IDH records, a "-1" at that point also queues the group as
                    ' unauthorised.
                    If strIntToVch(0) = "-1" Then
                        StrErrMsg = strIntToVch(4)
                        intInsGrp = CInt(strIntToVch(1))
                        strValues(0) = "-1"
                        If strAppTag = "Y" And strAcctTy = "BRS" Then
                            strValues = objDal.Func_BRS_sINSInstLdgr_H(strOprBrID, intInsGrp, strBusnDt, strUniqueID)
                        ElseIf strAppTag = "Y" Then
                            strValues = objDal.Func_INT_sINSInstLdgr_H(strOprBrID, intInsGrp, strBusnDt, strUniqueID)
                        End If
                        If strIDHFetch = "Y" And strValues(0) = "-1" Then
                            strValues = objApprval.FnInsertUnauthTxn(strUniqueID, FnRtnXMLForApprvl)
                        End If
                    Else
                        If strIntToVch(0) = "0" And strIntToVch(1) = "0" Then
                            strValues(0) = "0"
                        Else
                            If strIntToVch(0) = "0" Then
                                StrErrMsg = strIntToVch(1)
                                strVchNo = "Y"
                                strValues(0) = strIntToVch(0)
                            End If
                        End If
                    End If
                Else
                    DsVald = objTdll.FnXMLToDS(strResults(1), "")
                    For inti = 0 To DsVald.Tables(0).Rows.Count - 1
                        strDum = objXMLMsg.FnGetMsg(DsVald.Tables(0).Rows(inti).Item("ERRORNO"), strLang, DsVald.Tables(0).Rows(inti).Item("CTRL"), "INT_tInstLdgrHdr", ScrXmlCaption)
                        strDum = strDum + " " + DsVald.Tables(0).Rows(inti).Item("VALUE")
                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, DsVald.Tables(0).Rows(inti).Item("ERRORNO"), "VALIDATION", strDum, "")
                    Next
                    strValues(0) = "0"
                    strValues(1) = StrErrMsg
                    strVchNo = "Y"
                End If
            End If
            ' A commit adds P001. A failure with no message yet adds E001; a failure that already
            ' placed a message adds nothing more.
            If strValues(0) = "-1" Then
                strTxnFlg = "N"
                objTxn.FuncCommitTransaction(strUniqueID)
                StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P001", "PROCESS", objTdll.FNReadResource("P001", strLang, "MSG"), "")
            ElseIf strValues(0) = "0" And strVchNo = "N" Then
                objTxn.FuncRollbackTransaction(strUniqueID)
                strTxnFlg = "N"
                If dsDep.Tables("INT_tInstLdgrHdr").Rows(0)("InsGrpID") = 0 Then
                    dsDep.Tables("INT_tInstLdgrHdr").Rows(0)("InsGrpID") = 1
                End If
                StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "E001", "ERROR", objTdll.FNReadResource("E001", strLang, "MSG"), "")
            Else
                objTxn.FuncRollbackTransaction(strUniqueID)
                If dsDep.Tables("INT_tInstLdgrHdr").Rows(0)("InsGrpID") = 0 Then
                    dsDep.Tables("INT_tInstLdgrHdr").Rows(0)("InsGrpID") = 1
                End If
                strTxnFlg = "N"
            End If
            strValues(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsDep, StrErrMsg)
            Return strValues
        Catch
            If strTxnFlg = "Y" Then
                objTxn.FuncRollbackTransaction(strUniqueID)
            End If
            Throw
        Finally
            objTxn.FuncCloseConnection(strUniqueID)
        End Try
    End Function

#End Region

#Region "Function FnApproveTransDet"

    ''' <summary>
    ''' Approves a queued group (A or VA) inside one serializable transaction. FnChkApprvTXN must
    ''' return "-1" before FnApproveTXN runs. Code "1" from that call posts the approval through
    ''' ObjILP, writes the ledger header and removes the unauthorised record; other codes map to a
    ''' single message. The return type is not declared, so callers receive an Object holding the
    ''' string array.
    ''' </summary>
    Private Function FnApproveTransDet(ByVal strXML As String, ByVal AllowOverride As Boolean)
        Try
            Dim strValues(2) As String
            Dim strIntToVch(4) As String

            Dim BRSRecDs As New DataSet
            Dim AcctDs As New DataSet
            Dim blnPrtFn As Boolean = True
            Dim dvPrtFn As DataView
            Dim i As Integer
            Dim strAcctTy As String
            strMsgID = ""
            DsVald = New DataSet()
            objXMLMsg.FuncGetXMLString(strXML, ColnEntVar, dsDep, StrErrMsg, XMLSchema)
            Dim strLdgrBrID, strLdgrPrdID, strAccNo As String
            strConn = objBConfg.GetCnStr
            objTxn.FuncCreateConnection(strUniqueID, strConn)
            strLdgrBrID = dsDep.Tables("INT_tInstLdgrHdr").Rows(0)("BrID")
            strLdgrPrdID = dsDep.Tables("INT_tInstLdgrHdr").Rows(0)("PrdID")
            strAccNo = dsDep.Tables("INT_tInstLdgrHdr").Rows(0)("AcctID")
            StrPrdType = objDal.Fn_SAM_sSelPrdType(strUniqueID, dsDep.Tables("INT_tInstLdgrHdr").Rows(0)("PrdID"))
            ' INT products use the account-type lookup, and LON and BRS are fixed. Any other
            ' product type leaves strAcctTy Nothing, which sends posting to the INT case below.
            If StrPrdType = "INT" Then
                strAcctTy = objTdll.FnXMLToDS(objDal.Fn_INT_sSelAcctType(strUniqueID, strLdgrBrID, strLdgrPrdID, strAccNo)(1), "").Tables(0).Rows(0)(0)
            ElseIf StrPrdType = "LON" Then
                strAcctTy = "LON"
            ElseIf StrPrdType = "BRS" Then
                strAcctTy = "BRS"
            End If
            objTxn.FuncBeginTransaction(strUniqueID, DAComCon.UdtTransactionLevel.SERIALIZABLE)
            strTxnFlg = "Y"
            strOprtnType = objDal.Fn_SAM_sSelOprtnType(strUniqueID, stroprID)
            ' If the check does not return "-1", its element 0 goes straight to the commit
            ' decision below: "0" rolls back, and anything else commits with no message.
            strValues = objApprval.FnChkApprvTXN(strUniqueID, FnRtnXMLForApprvl())
            If strValues(0) = "-1" Then
                strValues = objApprval.FnApproveTXN(strUniqueID, FnRtnXMLForApprvl())
                ' Codes from the approval call: 1 posts; 2 adds P014 and is treated as success; 3,
                ' 4 and 5 add P007, V040 and P008. Codes 3 to 5 are not "0", so they also commit.
                If strValues(0) = "1" Then
                    If Not strValues(0) = "0" Then
                        ObjILP.ScrXmlCaption = ScrCaptnSchema
                        If strAcctTy = "SUN" Then
                            strIntToVch = ObjILP.FnApproveInstLdgrEntry(strUniqueID, strXML, "SUN", "", AllowOverride, 0)
                        Else
                            If StrPrdType = "BRS" Then
                                strIntToVch = ObjILP.FnApproveInstLdgrEntry(strUniqueID, strXML, "BRS", "", AllowOverride, 0)
                            Else
                                If StrPrdType = "LON" And strMnuId = "EIE11" Then
                                    Dim strTempLon As String
                                    strTempLon = Replace(strXML, "INT_tInstLdgrHdr", "LON_tInstLdgrHdr")
                                    strIntToVch = ObjILP.FnApproveInstLdgrEntry(strUniqueID, strTempLon, "LON", "", AllowOverride, 0)
                                Else
                                    strIntToVch = ObjILP.FnApproveInstLdgrEntry(strUniqueID, strXML, "INT", "", AllowOverride, 0)
                                End If
                            End If
                        End If
                        If strIntToVch(0) = "-1" Then
                            intInsGrp = CInt(strIntToVch(1))
                            If StrPrdType = "BRS" Then
                                strValues = objDal.Func_BRS_sINSInstLdgr_H(strOprBrID, intInsGrp, strBusnDt, strUniqueID)
                            Else
                                If StrPrdType = "LON" And strMnuId = "EIE11" Then
                                    strValues = objDal.Func_LON_sINSInstLdgr_H(strOprBrID, intInsGrp, strBusnDt, strUniqueID)
                                Else
                                    strValues = objDal.Func_INT_sINSInstLdgr_H(strOprBrID, intInsGrp, strBusnDt, strUniqueID)
                                End If
                            End If
                            ' The unauthorised record is removed only after the ledger header
                            ' insert returns "-1".
                            If strValues(0) = "-1" Then
                                strValues = objApprval.FnDeleteUnAuthTXN(strUniqueID, FnRtnXMLForApprvl())
                            End If
                        Else
                            If strIntToVch(0) = "0" And strIntToVch(1) = "0" Then
                                strValues(0) = "0"
                                strMsgID = ""
                            Else
                                If strIntToVch(0) = "0" Then
                                    StrErrMsg = strIntToVch(1)
                                    strValues(0) = strIntToVch(0)
                                End If
                            End If
                        End If
                    End If
                    ' P003 is chosen whenever the posting branch did not end in "0".
                    If Not strValues(0) = "0" Then
                        strMsgs = ""
                        If Not strIntToVch(2) = "0" Then
                            strMsgs = objXMLMsg.FnAssgnMsgParam(strIntToVch(2).ToString(), objTdll.FNReadResource("P042", strLang, "MSG"))
                        End If
                        strMsgID = "P003"
                    End If
                Else
                    If strValues(0) = "2" Then
                        strMsgID = "P014"
                        strValues(0) = "-1"
                    Else
                        If strValues(0) = "3" Then
                            strMsgID = "P007"
                        Else
                            If strValues(0) = "4" Then
                                strMsgID = "V040"
                            Else
                                If strValues(0) = "5" Then
                                    strMsgID = "P008"
                                End If
                            End If
                        End If
                    End If
                End If
            End If
            ' Every element 0 other than "0" is committed and reported as "-1".
            If Not strValues(0) = "0" Then
                strValues(0) = "-1"
                strTxnFlg = "N"
                objTxn.FuncCommitTransaction(strUniqueID)
            Else
                strValues(0) = "0"
                strTxnFlg = "N"
                ' On rollback a group ID of 0 is shown as 1, as in the insert path.
                If dsDep.Tables("INT_tInstLdgrHdr").Rows(0)("InsGrpID") = 0 Then
                    dsDep.Tables("INT_tInstLdgrHdr").Rows(0)("InsGrpID") = 1
                End If
                objTxn.FuncRollbackTransaction(strUniqueID)
            End If
            ' At most one process message is added, chosen by strMsgID.
            If strMsgID <> "" Then
                StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, strMsgID, "Process", objTdll.FNReadResource(strMsgID, strLang, "MSG"), "")
            End If
            strValues(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsDep, StrErrMsg)
            Return strValues
        Catch
            If strTxnFlg = "Y" Then
                objTxn.FuncRollbackTransaction(strUniqueID)
            End If
            Throw
        Finally
            objTxn.FuncCloseConnection(strUniqueID)
        End Try
    End Function

#End Region

#Region "Function FnGetTxnDetForEdit"

    ''' <summary>
    ''' Loads a saved group and returns it as grid XML, or as a sentinel. "0" means the record
    ''' status or detail rows are missing, or the detail result has a Msg column. "2" (for M) and
    ''' "3" (for V) mean the detail call returned no table. FnFetchForEdit turns these sentinels
    ''' into V002, V038 and P019. Along the way it copies each detail group's header values into
    ''' dsDep, sets the modified-by environment values, sets strApprove and strReject, and refreshes
    ''' appropriation amounts for each grid row.
    ''' </summary>
    Private Function FnGetTxnDetForEdit() As String
        Try
            Dim strValues() As String
            Dim intAcctHdr As Integer
            Dim intAcctDet As Double
            Dim intUnqID As Integer = 1
            Dim cntInit As Integer = 0
            Dim strDetXML As String
            Dim intHdrTab As Integer = 0
            Dim HdrCnt As Integer = 1
            Dim dvHdrUnqDet As DataView
            Dim drResult As DataRow
            Dim drHdrUnqDet As DataRow
            Dim i As Integer
            Dim intj As Integer
            strValues = New String(2) {}
            dsDum = New DataSet
            dsHdrDet = New DataSet
            dsResult = New DataSet
            dsHdrUnqDet = New DataSet
            ' For M and V the product of the operation is looked up, as FnFetchFrmDB does for a
            ' new entry; H and U keep the PrdID from the screen.
            If strOperation = "M" Or strOperation = "V" Then
                strResult = objDal.Fn_SAM_sSelOprtnPrdID(strUniqueID, dsDep.Tables("INT_tInstLdgrHdr").Rows(0)("OprID"), strMnuId)
                If strResult(0) = "-1" Then
                    dsDum = objTdll.FnXMLToDS(strResult(1), "")
                End If
                If dsDum.Tables.Count <> 0 Then
                    If dsDum.Tables(0).Rows.Count <> 0 Then
                        dsDep.Tables("INT_tInstLdgrHdr").Rows(0)("PrdID") = dsDum.Tables(0).Rows(0)("PrdID")
                        dsDep.Tables("TBLCONTROL").Rows(0)("AppropReq") = dsDum.Tables(0).Rows(0)("ShowApprop")
                        dsDep.Tables("INT_tInstLdgrHdr").Rows(0)("BrID") = strOprBrID
                        dsDep.Tables("INT_tInstLdgrHdr").Rows(0)("CyID") = strCyID
                    End If
                Else
                    dsDep.Tables("INT_tInstLdgrHdr").Rows(0)("PrdID") = ""
                    dsDep.Tables("TBLCONTROL").Rows(0)("AppropReq") = ""
                End If
            End If
            objBnkSysGen.FnChngEntColValues(ColnEntVar, "EVRECSTATUS", "")
            With dsDep.Tables("INT_tInstLdgrHdr").Rows(0)
                stroprID = .Item("OprID")
                intInsGrp = .Item("InsGrpID")
                strJVNo = ""
            End With
            strOprBrID = dsDep.Tables("TBLCONTROL").Rows(0)("OprBrID")
            ' CHKForIDH and the group ID choose between IDH and ordinary records in the status and
            ' detail calls below.
            strIDHFetch = dsDep.Tables("TBLCONTROL").Rows(0)("CHKForIDH")
            strBusnDt = dsDep.Tables("INT_tInstLdgrHdr").Rows(0)("BusnDt")
            'Fetching Unapproved & rejected Records for applying the filter Unapp/ Rej
            Dim stroprType As String
            ' Detail filter code: H sends Y, V sends V, and every other operation sends N.
            If strOperation = "H" Then
                stroprType = "Y"
            ElseIf strOperation = "V" Then
                stroprType = "V"
            Else
                stroprType = "N"
            End If

            StrPrdType = objDal.Fn_SAM_sSelPrdType(strUniqueID, dsDep.Tables("INT_tInstLdgrHdr").Rows(0)("PrdID"))
            If StrPrdType = "BRS" Then
                strValues = objDal.Func_BRS_sFetchRecdStat(strUniqueID, strOprBrID, intInsGrp, strBusnDt, strIDHFetch)
            Else
                If StrPrdType = "LON" Then
                    strValues = objDal.Func_LON_sFetchRecdStat(strUniqueID, strOprBrID, intInsGrp, strBusnDt, strIDHFetch)
                Else
                    strValues = objDal.Func_INT_sFetchRecdStat(strUniqueID, strOprBrID, intInsGrp, strBusnDt, strIDHFetch)
                End If
            End If
            ' A status result other than "0" is accepted only when it holds at least one row. That
            ' row supplies the send-to-edit flag and the last-modified user and time to the
            ' environment.
            If strValues(0) <> "0" Then
                dsDum = objTdll.FnXMLToDS(strValues(1), "")
                If dsDum.Tables.Count > 0 Then
                    If dsDum.Tables(0).Rows.Count > 0 Then
                        objBnkSysGen.FnChngEntColValues(ColnEntVar, "evRecModifiedStatus", dsDum.Tables(0).Rows(0)("SendToEdit"))
                        objBnkSysGen.FnChngEntColValues(ColnEntVar, "evModifiedBy", dsDum.Tables(0).Rows(0)("LstModBy"))
                        objBnkSysGen.FnChngEntColValues(ColnEntVar, "evModifiedDate", dsDum.Tables(0).Rows(0)("LstModDt"))
                        strValues(0) = "-1"
                    Else
                        strValues(0) = "0"
                    End If
                Else
                    strValues(0) = "0"
                End If
            End If
            If strValues(0) <> "0" Then
                ' FnInitResultDS needs stroprID, strMnuId and strOprBrID, which are set above.
                FnInitResultDS()

                If StrPrdType = "BRS" Then
                    strValues = objDal.Func_BRS_sInstLdgr_SEL(strUniqueID, strMnuId, strOprBrID, stroprID, strBusnDt, intInsGrp, stroprType, strJVNo, strIDHFetch)
                Else
                    If StrPrdType = "LON" Then
                        strValues = objDal.Func_LON_sInstLdgr_SEL(strUniqueID, strMnuId, strOprBrID, stroprID, strBusnDt, intInsGrp, stroprType, strJVNo, strIDHFetch)
                    Else
                        strValues = objDal.Func_INT_sInstLdgr_SEL(strUniqueID, strMnuId, strOprBrID, stroprID, strBusnDt, intInsGrp, stroprType, strJVNo, strIDHFetch)
                    End If
                End If

                dsDum = objTdll.FnXMLToDS(strValues(1), "")
                If Not dsDum.Tables.Count = 0 Then
                    ' A result with a Msg column is treated as not found and returns "0".
                    If dsDum.Tables(0).Columns.Contains("Msg") = False Then
                        intAcctHdr = 1
                        intAcctDet = 0
                        ' Table 1 lists one row per group serial number, and table 0 holds the
                        ' detail lines. intAcctHdr is 1, so the outer loop runs once. For each
                        ' serial number, the detail lines are filtered into one grid row.
                        For i = 0 To intAcctHdr - 1
                            For intj = 0 To dsDum.Tables(HdrCnt).Rows.Count - 1
                                dvHdrUnqDet = New DataView(dsDum.Tables(intHdrTab))
                                ' The filter is set on table 0's DefaultView, and every read below
                                ' goes through that view, so each serial number needs at least one
                                ' detail line.
                                dvHdrUnqDet.Table.DefaultView.RowFilter = "InsGrpSlNo ='" & dsDum.Tables(HdrCnt).Rows(intj).Item("insgrpSlno") & "'"
                                dvHdrUnqDet.RowStateFilter = DataViewRowState.ModifiedCurrent
                                drResult = dsResult.Tables(0).NewRow
                                dsResult.Tables(0).Rows.Add(drResult)
                                drHdrUnqDet = dsResult.Tables(0).Rows(cntInit)
                                strJVNo = dvHdrUnqDet.Table.DefaultView(0).Item("TxnJVNo")
                                ' The header row in dsDep takes the values of each group in turn,
                                ' so after the loop it holds those of the last group.
                                dsDep.Tables("INT_tInstLdgrHdr").Rows(0)("AcctID") = dvHdrUnqDet.Table.DefaultView(0).Item("AcctID")
                                dsDep.Tables("INT_tInstLdgrHdr").Rows(0)("BrID") = dvHdrUnqDet.Table.DefaultView(0).Item("BrID")
                                dsDep.Tables("INT_tInstLdgrHdr").Rows(0)("PrdID") = dvHdrUnqDet.Table.DefaultView(0).Item("PrdID")
                                dsDep.Tables("INT_tInstLdgrHdr").Rows(0)("CyID") = dvHdrUnqDet.Table.DefaultView(0).Item("CyID")
                                If strScrID = "US2" Then
                                    dsDep.Tables("INT_tInstLdgrHdr").Rows(0)("SunRevBrId") = dvHdrUnqDet.Table.DefaultView(0).Item("SunRevBrId")
                                    dsDep.Tables("INT_tInstLdgrHdr").Rows(0)("SunRevBusnsDt") = dvHdrUnqDet.Table.DefaultView(0).Item("SunRevBusnsDt")
                                    dsDep.Tables("INT_tInstLdgrHdr").Rows(0)("SunRevTxnId") = dvHdrUnqDet.Table.DefaultView(0).Item("SunRevTxnId")
                                End If
                                drHdrUnqDet("HeadName") = dvHdrUnqDet.Table.DefaultView(0).Item("SetlmntName")
                                drHdrUnqDet("BrID") = dvHdrUnqDet.Table.DefaultView(0).Item("BrID")
                                drHdrUnqDet("PrdID") = dvHdrUnqDet.Table.DefaultView(0).Item("PrdID")
                                drHdrUnqDet("AcctID") = dvHdrUnqDet.Table.DefaultView(0).Item("AcctID")
                                drHdrUnqDet("TxnBranch") = dvHdrUnqDet.Table.DefaultView(0).Item("TxnBrID")
                                drHdrUnqDet("TxnProduct") = dvHdrUnqDet.Table.DefaultView(0).Item("TxnPrdID")
                                drHdrUnqDet("TxnACNo") = dvHdrUnqDet.Table.DefaultView(0).Item("TxnAcctNo")
                                drHdrUnqDet("TxnJVNo") = dvHdrUnqDet.Table.DefaultView(0).Item("TxnJVNo")
                                drHdrUnqDet("TxnChqNo") = dvHdrUnqDet.Table.DefaultView(0).Item("InstrNo")
                                drHdrUnqDet("TxnDraweeBnk") = dvHdrUnqDet.Table.DefaultView(0).Item("DrawnBnk")
                                drHdrUnqDet("TxnDraweeBrn") = dvHdrUnqDet.Table.DefaultView(0).Item("DrawnBr")
                                drHdrUnqDet("TxnInFavour") = dvHdrUnqDet.Table.DefaultView(0).Item("TxnInFavourof")
                                drHdrUnqDet("GLType") = dvHdrUnqDet.Table.DefaultView(0).Item("GLHeadIdCD")
                                drHdrUnqDet("GLHead") = dvHdrUnqDet.Table.DefaultView(0).Item("GLHead")
                                ' A DBNull value is not Nothing, so it also takes this branch.
                                ' Convert.ToString turns DBNull into an empty string and a date
                                ' into text in the cul culture.
                                If Not IsNothing(dvHdrUnqDet.Table.DefaultView(0).Item("InstrDt")) Then
                                    drHdrUnqDet("TxnChqDt") = Convert.ToString(dvHdrUnqDet.Table.DefaultView(0).Item("InstrDt"), cul)
                                Else
                                    drHdrUnqDet("TxnChqDt") = dvHdrUnqDet.Table.DefaultView(0).Item("InstrDt")
                                End If
                                If Not IsNothing(dvHdrUnqDet.Table.DefaultView(0).Item("ValueDt")) Then
                                    drHdrUnqDet("ValueDt") = Convert.ToString(dvHdrUnqDet.Table.DefaultView(0).Item("ValueDt"), cul)
                                Else
                                    drHdrUnqDet("ValueDt") = dvHdrUnqDet.Table.DefaultView(0).Item("ValueDt")
                                End If
                                If Not IsNothing(dvHdrUnqDet.Table.DefaultView(0).Item("AvailDt")) Then
                                    drHdrUnqDet("AvailDt") = Convert.ToString(dvHdrUnqDet.Table.DefaultView(0).Item("AvailDt"), cul)
                                Else
                                    drHdrUnqDet("AvailDt") = dvHdrUnqDet.Table.DefaultView(0).Item("AvailDt")
                                End If
                                drHdrUnqDet("Narration") = dvHdrUnqDet.Table.DefaultView(0).Item("Narration")
                                drHdrUnqDet("Option") = dvHdrUnqDet.Table.DefaultView(0).Item("SetGLHeadID")
                                drHdrUnqDet("PKID") = dvHdrUnqDet.Table.DefaultView(0).Item("PK_ID")
                                drHdrUnqDet("IDHID") = dvHdrUnqDet.Table.DefaultView(0).Item("IDHID")
                                drHdrUnqDet("AutoCr") = dvHdrUnqDet.Table.DefaultView(0).Item("AutoCr")
                                drHdrUnqDet("GLHeadGrp") = dvHdrUnqDet.Table.DefaultView(0).Item("GLHeadGrp")
                                drHdrUnqDet("VchType") = dvHdrUnqDet.Table.DefaultView(0).Item("VchType")
                                drHdrUnqDet("InsGrpSlNo") = dvHdrUnqDet.Table.DefaultView(0).Item("InsGrpSlNo")
                                drHdrUnqDet("AOprtnID") = dvHdrUnqDet.Table.DefaultView(0).Item("AOprtnID")
                                drHdrUnqDet("DTXTAOprtnID") = dvHdrUnqDet.Table.DefaultView(0).Item("DTXTAOprtnID")
                                drHdrUnqDet("DLTXTTrnProduct") = dvHdrUnqDet.Table.DefaultView(0).Item("DLTXTTrnProduct")
                                drHdrUnqDet("DLTXTTrnACNo") = dvHdrUnqDet.Table.DefaultView(0).Item("DLTXTTrnACNo")
                                drHdrUnqDet("DLTXTTrnBranchName") = dvHdrUnqDet.Table.DefaultView(0).Item("DLTXTTrnBranchName")
                                drHdrUnqDet("IsIDH") = dvHdrUnqDet.Table.DefaultView(0).Item("IsIDH")
                                drHdrUnqDet("GrdRecStatus") = dvHdrUnqDet.Table.DefaultView(0).Item("GrdRecStatus")
                                drHdrUnqDet("TokenNo") = dvHdrUnqDet.Table.DefaultView(0).Item("TokenNo")
                                drHdrUnqDet("OprID") = dvHdrUnqDet.Table.DefaultView(0).Item("OprID")
                                drHdrUnqDet("InsGrpID") = intInsGrp
                                ' HdrUnqID numbers the grid rows by TxnID. It starts at 1 and
                                ' grows by one whenever the TxnID differs from the row before, so
                                ' TxnIDs T1, T1, T2, T1 give 1, 1, 2, 3.
                                If cntInit = 0 Then
                                    drHdrUnqDet("HdrUnqID") = intUnqID
                                Else
                                    If dvHdrUnqDet.Table.DefaultView(0).Item("TxnID") = dsResult.Tables(0).Rows(cntInit - 1)("TxnID") Then
                                        drHdrUnqDet("HdrUnqID") = dsResult.Tables(0).Rows(cntInit - 1)("HdrUnqID")

                                    Else
                                        intUnqID = intUnqID + 1
                                        drHdrUnqDet("HdrUnqID") = intUnqID
                                    End If
                                End If
                                drHdrUnqDet("TxnID") = dvHdrUnqDet.Table.DefaultView(0).Item("TxnID")
                                drHdrUnqDet("FASTxnID") = dvHdrUnqDet.Table.DefaultView(0).Item("FASTxnID")
                                drHdrUnqDet("CyID") = dvHdrUnqDet.Table.DefaultView(0).Item("CyID")
                                drHdrUnqDet("TmpVch") = dvHdrUnqDet.Table.DefaultView(0).Item("TmpVch")
                                If Not (StrPrdType = "BRS") Then
                                    If dsResult.Tables(0).Columns.Contains("SunRevBrId") And dvHdrUnqDet.Table.Columns.Contains("SunRevBrId") Then
                                        drHdrUnqDet("SunRevBrId") = dvHdrUnqDet.Table.DefaultView(0).Item("SunRevBrId")
                                        drHdrUnqDet("SunRevBusnsDt") = dvHdrUnqDet.Table.DefaultView(0).Item("SunRevBusnsDt")
                                        drHdrUnqDet("SunRevTxnId") = dvHdrUnqDet.Table.DefaultView(0).Item("SunRevTxnId")
                                        drHdrUnqDet("SunReversed") = dvHdrUnqDet.Table.DefaultView(0).Item("SunReversed")
                                    End If
                                End If
                                ' TxnAmount is the running sum of TxnAmt over the group's lines.
                                ' Each line's amount also goes into the column named by its
                                ' GLHeadName, which FnInitResultDS must have added. Lines
                                ' Principal 100 and Interest 20 give TxnAmount 120, Principal 100
                                ' and Interest 20.
                                For inti = 0 To dvHdrUnqDet.Table.DefaultView.Count - 1
                                    intAcctDet += CDbl(dvHdrUnqDet.Table.DefaultView(inti).Item("TxnAmt"))
                                    drHdrUnqDet("TxnAmount") = intAcctDet
                                    drHdrUnqDet(dvHdrUnqDet.Table.DefaultView(inti).Item("GLHeadName")) = dvHdrUnqDet.Table.DefaultView(inti).Item("TxnAmt")

                                Next
                                drHdrUnqDet = Nothing
                                intAcctDet = 0
                                cntInit = cntInit + 1
                                ' Approve and Reject come from each group's first line, so the
                                ' last group read decides them; H later forces both to N.
                                strApprove = dvHdrUnqDet.Table.DefaultView(0).Item("Approve")
                                strReject = dvHdrUnqDet.Table.DefaultView(0).Item("Reject")
                                ' Refreshes the cached appropriation amounts for this group's
                                ' account, using the group's value date.
                                FnFetchAppropDetEdit(dvHdrUnqDet)
                            Next
                        Next
                        If strOperation = "H" Then
                            strApprove = "N"
                            strReject = "N"
                        End If
                        ' The finished grid is returned in attribute format and later stored in
                        ' BOXML by the caller.
                        strDetXML = objTdll.FnXMLInAttrFrmt(dsResult)
                    Else
                        strDetXML = "0"
                        strApprove = "N"
                        strReject = "N"

                    End If

                Else
                    ' No detail table at all: M returns "2" and V returns "3", both with Approve Y
                    ' and Reject N.
                    If strOperation = "M" Then
                        strDetXML = "2"
                        strApprove = "Y"
                        strReject = "N"
                    ElseIf strOperation = "V" Then
                        strDetXML = "3"
                        strApprove = "Y"
                        strReject = "N"
                    End If
                End If
            Else
                strDetXML = "0"
                strApprove = "N"
                strReject = "N"
            End If
            Return strDetXML
        Catch ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Grid-row version of FnFetchAppropDet. It runs the same cache check on AcctID, PrdID and
    ''' BrID, but takes the values from the first row of the filtered view. The second date passed
    ''' to FnGetODAmt is the row's ValueDt, and no message code is returned. PendingApp and
    ''' ActualApp are always written back through the class fields strPendingApp and strActualApp.
    ''' The function returns no value.
    ''' </summary>
    Private Function FnFetchAppropDetEdit(ByVal DView As DataView) As String

        Dim ODDS As DataSet
        Dim tempds As DataSet
        Dim dvApprop As DataView
        Try
            ODDS = New DataSet
            tempds = New DataSet
            strOprtnType = objDal.Fn_SAM_sSelOprtnType(strUniqueID, stroprID)

            strPendingApp = dsDep.Tables("TBLCONTROL").Rows(0)("PendingApp")
            strActualApp = dsDep.Tables("TBLCONTROL").Rows(0)("ActualApp")


            ' The empty template here has GLHeadName, OverDueAmt and PendAmt attributes.
            If strPendingApp = "" Then
                strPendingApp = "<Apprptn><ApprRec GLHeadName="""" OverDueAmt="""" PendAmt="""" /></Apprptn>"
            End If

            If strActualApp <> "" Then
                tempds = objTdll.FnXMLToDS(strActualApp, "")
                dvApprop = New DataView(tempds.Tables(0))
                dvApprop.Table.DefaultView.RowFilter = "AcctID='" & DView.Table.DefaultView(0).Item("AcctID") & "' and PrdID='" & DView.Table.DefaultView(0).Item("PrdID") & "' and BrID='" & DView.Table.DefaultView(0).Item("BrID") & "'"

                If dvApprop.Table.DefaultView.Count = 0 Then

                    ODDS = objTdll.FnXMLToDS(ObjApprptn.FnGetODAmt(strUniqueID, DView.Table.DefaultView(0).Item("AcctID"), DView.Table.DefaultView(0).Item("PrdID"), DView.Table.DefaultView(0).Item("BrID"), dsDep.Tables("INT_tInstLdgrHdr").Rows(0)("OprID"), strBusnDt, DView.Table.DefaultView(0).Item("ValueDt"), strOprtnType), "")
                    If strActualApp = "" Then
                        strActualApp = strActualApp & objTdll.FnXMLInAttrFrmt(ODDS)
                    Else
                        ' Same merge as in FnFetchAppropDet: the new records are placed before the
                        ' cached closing Apprptn tag.
                        Dim Tempstr As String = objTdll.FnXMLInAttrFrmt(ODDS).Replace("<Apprptn>", "")
                        strActualApp = strActualApp.Replace("</Apprptn>", Tempstr)

                    End If

                End If
            Else
                ODDS = objTdll.FnXMLToDS(ObjApprptn.FnGetODAmt(strUniqueID, DView.Table.DefaultView(0).Item("AcctID"), DView.Table.DefaultView(0).Item("PrdID"), DView.Table.DefaultView(0).Item("BrID"), dsDep.Tables("INT_tInstLdgrHdr").Rows(0)("OprID"), strBusnDt, DView.Table.DefaultView(0).Item("ValueDt"), strOprtnType), "")
                ' An empty fetch leaves ActualApp empty, and an empty string is written back.
                If ODDS.Tables.Count <> 0 Then
                    If ODDS.Tables(0).Rows.Count <> 0 Then
                        strActualApp = objTdll.FnXMLInAttrFrmt(ODDS)
                    End If

                End If
            End If
            dsDep.Tables("TBLCONTROL").Rows(0)("PendingApp") = strPendingApp
            dsDep.Tables("TBLCONTROL").Rows(0)("ActualApp") = strActualApp
        Catch
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Builds the single ITEMDET table that FnGetTxnDetForEdit fills. The fixed columns come first,
    ''' then one text column per GL head returned for the operation, menu and branch, then the
    ''' remaining fixed columns. A GL head name that repeats or equals a fixed column name makes the
    ''' Add call throw. The function returns no value.
    ''' </summary>
    Private Function FnInitResultDS()
        'Initializing Result Dataset

        Try
            Dim strValues(2) As String
            Dim dc As DataColumnCollection

            'To add dynamic GL heads in the grid
            Dim cnt As Integer
            dsResult = New DataSet
            dsResult.Tables.Add("ITEMDET")
            dc = dsResult.Tables(0).Columns
            strValues = objDal.Func_SAM_sSelOprsOptions(strUniqueID, stroprID, strMnuId, strOprBrID, "F")
            dsHdrDet = New DataSet
            dsHdrDet = objTdll.FnXMLToDS(strValues(1), "")     'Called function FnXMLToDS to convert XML to DS
            With dc

                .Add("HeadName", Type.GetType("System.String"))
                .Add("BrID", Type.GetType("System.String"))
                .Add("PrdID", Type.GetType("System.String"))
                .Add("AcctID", Type.GetType("System.String"))
                .Add("TxnAmount", Type.GetType("System.String"))

                'To add dynamic GL heads in the grid
                For cnt = 0 To dsHdrDet.Tables(0).Rows.Count - 1
                    ' Each GL head becomes a column named after it, so FnGetTxnDetForEdit can
                    ' place a line's amount by its GLHeadName.
                    .Add(dsHdrDet.Tables(0).Rows(cnt)("GLHeadName"), Type.GetType("System.String"))
                Next

                .Add("TxnBranch", Type.GetType("System.String"))
                .Add("CVNo", Type.GetType("System.String"))
                .Add("TxnProduct", Type.GetType("System.String"))
                .Add("TxnACNo", Type.GetType("System.String"))
                .Add("TxnJVNo", Type.GetType("System.String"))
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
                ' InsGrpSlNo, InsGrpID and SunRevTxnId are the only integer columns; every other
                ' column, amounts included, is text.
                .Add("InsGrpSlNo", Type.GetType("System.Int32"))
                .Add("HdrUnqID", Type.GetType("System.String"))
                .Add("AOprtnID", Type.GetType("System.String"))
                .Add("DTXTAOprtnID", Type.GetType("System.String"))
                .Add("DLTXTTrnProduct", Type.GetType("System.String"))
                .Add("DLTXTTrnACNo", Type.GetType("System.String"))
                .Add("DLTXTTrnBranchName", Type.GetType("System.String"))
                .Add("IsIDH", Type.GetType("System.String"))
                .Add("GrdRecStatus", Type.GetType("System.String"))
                .Add("TokenNo", Type.GetType("System.String"))
                .Add("OprID", Type.GetType("System.String"))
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
        Catch
            Throw
        End Try
    End Function

#End Region

#Region "Function FnAsgnXMLToStrVar"

    ''' <summary>
    ''' Fills the request-wide fields that the other methods read. It parses the XML into a new
    ''' DataSet returned through DS, marks TBLCONTROL.TxnSrc as M and writes the repacked XML back
    ''' through strXML. It then copies environment and header values into fields. It must run before
    ''' any worker that uses strUniqueID, strOperation, intInsGrp or strBsnsXML. The function
    ''' returns no value.
    ''' </summary>
    Private Function FnAsgnXMLToStrVar(ByRef strXML As String, ByRef Coln() As Collection, ByRef DS As DataSet)
        Try
            DS = New DataSet
            dsHdrDet = New DataSet
            objXMLMsg.FuncGetXMLString(strXML, Coln, DS, StrErrMsg, XMLSchema)

            ' Because strXML is ByRef, the caller's XML carries TxnSrc M from here on.
            DS.Tables("TBLCONTROL").Rows(0)("TxnSrc") = "M"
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
            ' Menu M1, user U7 and log time T9 give strUniqueID M1U7T9.
            strUniqueID = strMnuId & strUserID & strLogDt

            strBsnsXML = DS.Tables("TBLCONTROL").Rows(0)("BOXML")
            strScrKeyVal = "OprID|BrID|PrdID|AcctID|BusnDt"
            ' Values follow strScrKeyVal's order, so OprID O1, BrID B2, PrdID P3, AcctID A4 and
            ' business date D give O1|B2|P3|A4|D.
            strScrMnVal = DS.Tables(strTName).Rows(0)("OprID") + "|" + DS.Tables(strTName).Rows(0)("BrID") + "|" + DS.Tables(strTName).Rows(0)("PrdID") + "|" + DS.Tables(strTName).Rows(0)("AcctID") + "|" + strBusnDt
            ' InsGrpID is converted to Integer; a non-numeric value throws.
            intInsGrp = DS.Tables(strTName).Rows(0)("InsGrpID")
            stroprID = DS.Tables(strTName).Rows(0)("OprID")
            strIDHFetch = DS.Tables("TBLCONTROL").Rows(0)("CHKForIDH")
            strPKID = DS.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID")
        Catch
            Throw
        End Try

    End Function

#End Region

#Region "Function FnConfirm"

    ''' <summary>
    ''' Routes confirm operations: NC and GC insert, MC updates, A and VA approve, R rejects. Any
    ''' other value returns the array with every element Nothing.
    ''' </summary>
    Private Function FnConfirm(ByVal XMLStr As String, ByVal AllowOverride As Boolean) As String()
        Try
            Dim strValues(2) As String
            Dim strValidate(2) As String

            strValidate(0) = "-1"

            If strValidate(0) <> "0" Then
                ' Each worker reparses XMLStr and reads the fields FnAsgnXMLToStrVar set in
                ' FnSetToDB.
                If (strOperation = "NC" Or strOperation = "GC") Then
                    strValues = FnInsertTransDet(XMLStr, AllowOverride)
                ElseIf strOperation = "MC" Then
                    strValues = FnUpdateTransDet(XMLStr, AllowOverride)
                ElseIf strOperation = "A" Or strOperation = "VA" Then
                    strValues = FnApproveTransDet(XMLStr, AllowOverride)
                ElseIf strOperation = "R" Then
                    strValues = FnReject(XMLStr, AllowOverride)
                End If
            Else
                strValues(0) = "0"
                strValues(1) = XMLStr
            End If

            Return strValues
        Catch
            Throw
        End Try
    End Function

#End Region

#Region "Function FnSetDraft"

    ''' <summary>
    ''' Saves the whole screen DataSet as a draft (NF, GF) in one serializable transaction. An empty
    ''' HDU_PK_ID creates a draft keyed by strScrMnVal; otherwise the draft with that ID is updated.
    ''' A "0" result rolls back with P026, and any other result commits with P005.
    ''' </summary>
    Private Function FnSetDraft(ByVal strXml As String) As String()
        Dim strVal(2) As String
        Dim objDra As WELNONOFRW.FRW.TTDraft.DAL_Draft

        Try
            objXMLMsg.FuncGetXMLString(strXml, ColnEntVar, dsDep, StrErrMsg, XMLSchema)

            strConn = objBConfg.GetCnStr
            objTxn.FuncCreateConnection(strUniqueID, strConn)
            objTxn.FuncBeginTransaction(strUniqueID, DAComCon.UdtTransactionLevel.SERIALIZABLE)
            strTxnFlg = "Y"
            objDra = objDraft

            If dsDep.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID") = "" Then
                strVal = objDra.FnInsertDraft(strUniqueID, strMnuId, strScrMnVal, strOprBrID, "", objTdll.FnDSToXML(dsDep), strUserID, strLogDt)
            Else
                'Updation
                strVal = objDra.FnUpdateDraft(strUniqueID, dsDep.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID"), "", objTdll.FnDSToXML(dsDep), strUserID, strLogDt)
            End If
            ' Clears only the local alias; objDraft itself remains set.
            objDra = Nothing

            If strVal(0) = "0" Then
                objTxn.FuncRollbackTransaction(strUniqueID)
                strTxnFlg = "N"
                StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P026", "Process", objTdll.FNReadResource("P026", strLang, "MSG"), "")
            Else
                objTxn.FuncCommitTransaction(strUniqueID)
                strTxnFlg = "N"
                StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P005", "Process", objTdll.FNReadResource("P005", strLang, "MSG"), "")
            End If
            strVal(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsDep, StrErrMsg)

            Return strVal

        Catch
            If strTxnFlg = "Y" Then
                objTxn.FuncRollbackTransaction(strUniqueID)
            End If
            Throw
        Finally
            objTxn.FuncCloseConnection(strUniqueID)
        End Try
    End Function

#End Region

#Region "Function FnReject"

    ''' <summary>
    ''' Rejects a queued group (R, VR) in one serializable transaction. The approval record is
    ''' rejected first, then the ledger entries, and then the ledger header is written. Each step
    ''' runs only after the one before returned "-1". All three calls are the approval and INT ones,
    ''' whatever the product type. Success commits with P004; any failure rolls back with Err006.
    ''' </summary>
    Private Function FnReject(ByVal Xmlstr As String, ByVal AllowOverride As Boolean) As String()

        Try
            Dim strResult(2) As String

            strConn = objBConfg.GetCnStr
            objTxn.FuncCreateConnection(strUniqueID, strConn)
            objTxn.FuncBeginTransaction(strUniqueID, DAComCon.UdtTransactionLevel.SERIALIZABLE)
            strTxnFlg = "Y"
            strResult = objApprval.FnRejectTXN(strUniqueID, FnRtnXMLForApprvl)

            If strResult(0) = "-1" Then
                ' Uses intInsGrp, strOprBrID and strBusnDt from FnAsgnXMLToStrVar, and passes
                ' AllowOverride on.
                strResult = objDal.Func_INT_sInstLdgr_RJT(strUniqueID, strOprBrID, intInsGrp, strBusnDt, AllowOverride)
                If strResult(0) = "-1" Then
                    strResult = objDal.Func_INT_sINSInstLdgr_H(strOprBrID, intInsGrp, strBusnDt, strUniqueID)
                End If
            End If
            If strResult(0) = "-1" Then
                StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P004", "Process", objTdll.FNReadResource("P004", strLang, "MSG"), "")
                objTxn.FuncCommitTransaction(strUniqueID)
                strTxnFlg = "N"
            Else
                StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "Err006", "Error", objTdll.FNReadResource("Err006", strLang, "MSG"), "")
                objTxn.FuncRollbackTransaction(strUniqueID)
                strTxnFlg = "N"
            End If
            strResult(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsDep, StrErrMsg)
            Return strResult

        Catch
            If strTxnFlg = "Y" Then
                objTxn.FuncRollbackTransaction(strUniqueID)
            End If
            Throw
        Finally
            objTxn.FuncCloseConnection(strUniqueID)
        End Try
    End Function

#End Region

#Region "Function FnSelect"

    ''' <summary>
    ''' Dispatches the fetch modes: V, M and H load a saved group through FnFetchForEdit, and G and
    ''' U load a draft or an unauthorised record through FnFetchForHDU. For V, M and U the record
    ''' status is then set from strApprove and strReject. ColnEntVar is passed in and FnFetchFrmDB
    ''' repacks it afterwards, so any change made to it reaches the reply.
    ''' </summary>
    Private Function FnSelect(ByVal strXML As String) As String()
        Try
            Dim strValues(2) As String
            objXMLMsg.FuncGetXMLString(strXML, ColnEntVar, dsDep, StrErrMsg, XMLSchema)
            Select Case strOperation
                Case "V", "M", "H"
                    strValues = FnFetchForEdit()
                Case "G", "U"
                    strValues = FnFetchForHDU(strXML)
            End Select

            If strOperation <> "G" And strOperation <> "H" Then
                objBnkSys.FnReturnRecStatusTxn(strUniqueID, strLang, FnRtnXMLForApprvl, ColnEntVar, strApprove, strReject)
            End If

            Return strValues

        Catch
            Throw
        End Try
    End Function

#End Region

    ''' <summary>
    ''' Prepares voucher print parameters for operation P. BR validation receives the unescaped
    ''' screen XML wrapped in MAINTAG. The report's rows say where each parameter value comes from.
    ''' </summary>
    Private Function Fnprint(ByVal strXML As String, ByVal AllowOverride As Boolean)
        Dim TBSDDs, dsDe As DataSet
        Dim strBRSBOXml, strTempBoXml, strurl As String
        Dim i As Integer
        Dim strvalr() As String
        Dim strvali() As String
        Dim strVald() As String
        Dim strVsec As String
        Dim strValidate() As String
        Dim redurl As String
        Dim Mstrfile As String
        Dim strparamname() As String
        Dim ResultValues() As String
        Try
            ReDim strValidate(2)
            ReDim strVald(3)
            ReDim ResultValues(2)
            Dim BRSRecmecDs As DataSet
            redurl = ""
            TBSDDs = New DataSet
            BRSRecmecDs = New DataSet
            strValidate(0) = "-1"
            objXMLMsg.FuncGetXMLString(strXML, ColnEntVar, dsDep, StrErrMsg, XMLSchema)
            ' With an empty BOXML nothing is validated or printed, and element 0 stays "-1".
            If strBsnsXML <> "" Then
                TBSDDs = objTdll.FnXMLToDS(strBsnsXML, "")
                'get the filter value for cddanalysis
                strVsec = objTdll.FnXMLInEltFrmt(TBSDDs)
                strConn = objBConfg.GetCnStr
                objTxn.FuncCreateConnection(strUniqueID, strConn)

                'Get xml document from boxml table to send in BR Validation call.
                dsDe = New DataSet
                ' dsDe is built from the same BOXML; the first row of its first table supplies
                ' Option.
                If Not dsDep.Tables("TBLCONTROL").Rows(0)("BOXML") = "" Then
                    dsDe = objTdll.FnXMLToDS(CStr(dsDep.Tables("TBLCONTROL").Rows(0)("BOXML")), "")
                End If

                strVald(0) = "-1"

                ScrXmlCaption = ScrXmlCaption
                ' Both single- and double-escaped angle brackets are restored. "&lt;" and "&gt;"
                ' go first, then "&amp;lt;" and "&amp;gt;", which the first pass leaves intact.
                ' "&amp;lt;B&amp;gt;" becomes "<B>".
                strTempBoXml = strXML.Replace("&lt;", "<")
                strTempBoXml = strTempBoXml.Replace("&gt;", ">")
                strTempBoXml = strTempBoXml.Replace("&amp;gt;", ">")
                strTempBoXml = strTempBoXml.Replace("&amp;lt;", "<")
                strTempBoXml = "<MAINTAG>" & strTempBoXml & "</MAINTAG>"
                ' BR validation must return "-1" to go on. Otherwise its element 1 replaces
                ' StrErrMsg and element 0 becomes "0".
                strValidate = objBRVld.FnBrValidation(strMnuId, strTempBoXml, strOperation, strUniqueID, strLang, False, ScrXmlCaption, strLogDt, strUserID, "", "")

                If strValidate(0) = "-1" Then
                    StrRptCode = ""
                    If dsDe.Tables.Count > 0 Then


                        ' Any Option other than TCSH or BCSH, compared without case, prints report
                        ' VCH_Int. With no BOXML table, StrRptCode stays empty.
                        Dim Optnstr As String = dsDe.Tables(0).Rows(0)("Option")
                        If UCase(Optnstr) <> "TCSH" And UCase(Optnstr) <> "BCSH" Then
                            StrRptCode = "VCH_Int"
                        End If
                    End If

                    ' StrRptCode is cleared for each print, so TCSH and BCSH report V245.
                    If StrRptCode <> "" Then
                        ' Each parameter row gives a name, table, field and section, and becomes a
                        ' name=value string in the order returned. D reads the field from the
                        ' first row of that dsDep table through FnGetFldValues, H reads an
                        ' environment value, X uses strVsec, and V uses the row's ParamValue; any
                        ' other section leaves the bare name. For group 57, a row with name
                        ' @p_Grp, section D, table INT_tInstLdgrHdr and field InsGrpID gives
                        ' @p_Grp=57.
                        strValidate = New DAL_Reports.DAL_Report().FnGetParamByOrder(strUniqueID, StrRptCode)
                        If strValidate(0) = "-1" Then
                            BRSRecmecDs = objTdll.FnXMLToDS(strValidate(1), "")

                            ReDim strvali(BRSRecmecDs.Tables(0).Rows.Count - 1)
                            ReDim strvalr(BRSRecmecDs.Tables(0).Rows.Count - 1)
                            ReDim strparamname(BRSRecmecDs.Tables(0).Rows.Count - 1)
                            For i = 0 To BRSRecmecDs.Tables(0).Rows.Count - 1
                                strvali(i) = BRSRecmecDs.Tables(0).Rows(i)("ParameterName")
                                strparamname(i) = BRSRecmecDs.Tables(0).Rows(i)("ParamTblName")
                                strvalr(i) = BRSRecmecDs.Tables(0).Rows(i)("ParameterField")
                                Dim strVsecin As String = BRSRecmecDs.Tables(0).Rows(i)("ParamSection")
                                If strVsecin = "D" Then
                                    strvali(i) = strvali(i) & "=" & FnGetFldValues(dsDep, strparamname(i), strvalr(i))
                                ElseIf strVsecin = "H" Then
                                    strvali(i) = strvali(i) & "=" & objBnkSysGen.FnRtnEntColValue(ColnEntVar, strvalr(i))
                                ElseIf strVsecin = "X" Then
                                    strvali(i) = strvali(i) & "=" & strVsec
                                ElseIf strVsecin = "V" Then
                                    strvali(i) = strvali(i) + "=" + BRSRecmecDs.Tables(0).Rows(i)("ParamValue")
                                End If

                            Next
                            ' The connection is closed before the report is built; Finally closes
                            ' it again.
                            objTxn.FuncCloseConnection(strUniqueID)
                            strValidate(0) = "-1"

                            ' ViewReport returns a URL, which reaches the client in
                            ' TBLCONTROLDEF.URL.
                            redurl = New OM_Reports.Report().ViewReport(strUniqueID, StrRptCode, strUserID, strvali)
                            dsDep.Tables("TBLCONTROLDEF").Rows(0)("URL") = redurl
                            strValidate(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsDep, StrErrMsg)
                        Else
                            ' A failed parameter lookup adds V002.
                            strValidate(0) = "0"
                            StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "V002", "Validation", objTdll.FNReadResource("V002", strLang, "MSG"), "")
                            strValidate(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsDep, StrErrMsg)
                        End If
                    Else
                        strValidate(0) = "0"
                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "V245", "Validation", objTdll.FNReadResource("V245", strLang, "MSG"), "")
                        strValidate(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsDep, StrErrMsg)
                    End If
                Else
                    strValidate(0) = "0"
                    StrErrMsg = strValidate(1)
                End If
            End If
            ' Element 1 is repacked once more here, so it reflects the final StrErrMsg and dsDep
            ' on every path.
            strValidate(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsDep, StrErrMsg)
            Return strValidate
        Catch ex As Exception
            Throw
        Finally
            objTxn.FuncCloseConnection(strUniqueID)
        End Try
    End Function

    ''' <summary>
    ''' Returns the named field from the first row of the first table whose name matches. An empty
    ''' or all-blank value becomes the text Null. When no table matches, the result is Nothing, and
    ''' a matching table with no rows throws.
    ''' </summary>
    Public Function FnGetFldValues(ByVal Ds As DataSet, ByVal TableName As String, ByVal FieldName As String) As String
        Dim i As Integer
        Dim strValue As Object
        Try

            For i = 0 To Ds.Tables.Count - 1
                If Ds.Tables(i).TableName = TableName Then
                    strValue = Ds.Tables(i).Rows(0).Item(FieldName)

                    If Len(Trim(strValue)) = 0 Then
                        strValue = "Null"
                    End If

                    Return strValue
                End If
            Next
        Catch ex As Exception
            Throw
        End Try
    End Function

#Region "Function FnFetchForEdit"

    ''' <summary>
    ''' Loads a draft (G) or an unauthorised record (U) into the screen. For U it finds the group
    ''' from the unauthorised record keyed by strPKID, sets the header keys from the key-record
    ''' lookup, and fills BOXML with the grid XML from FnGetTxnDetForEdit. For G it copies tag
    ''' values from the stored draft XML into the control and header rows. Any result other than
    ''' "-1" adds V017.
    ''' </summary>
    Private Function FnFetchForHDU(ByVal strXml As String) As String()
        Dim intHdrcount As Integer
        Dim strDetXML As String = "0"
        Try
            Dim strValues(2) As String
            Dim strRes1() As String
            Dim strFnErrMsg As String
            ReDim strRes1(2)
            dsApproval = New DataSet()
            dsDep = New DataSet()
            strConn = objBConfg.GetCnStr
            objTxn.FuncCreateConnection(strUniqueID, strConn)
            objXMLMsg.FuncGetXMLString(strXml, ColnEntVar, dsDep, StrErrMsg, XMLSchema)
            Select Case strOperation
                Case "U"
                    If strOperation = "M" Or strOperation = "U" Or strOperation = "V" Then
                        strResult = objDal.Fn_SAM_sSelOprtnPrdID(strUniqueID, dsDep.Tables("INT_tInstLdgrHdr").Rows(0)("OprID"), strMnuId)
                        If strResult(0) = "-1" Then
                            dsDum = objTdll.FnXMLToDS(strResult(1), "")
                        End If
                        If dsDum.Tables.Count <> 0 Then
                            If dsDum.Tables(0).Rows.Count <> 0 Then
                                dsDep.Tables("INT_tInstLdgrHdr").Rows(0)("PrdID") = dsDum.Tables(0).Rows(0)("PrdID")
                                dsDep.Tables("TBLCONTROL").Rows(0)("AppropReq") = dsDum.Tables(0).Rows(0)("ShowApprop")
                                dsDep.Tables("INT_tInstLdgrHdr").Rows(0)("BrID") = strOprBrID
                                dsDep.Tables("INT_tInstLdgrHdr").Rows(0)("CyID") = strCyID
                            End If
                        Else
                            dsDep.Tables("INT_tInstLdgrHdr").Rows(0)("PrdID") = ""
                            dsDep.Tables("TBLCONTROL").Rows(0)("AppropReq") = ""
                        End If
                    End If
                    ' The product type chooses the BRS, LON (menu EIE11 only) or INT version of
                    ' every lookup below.
                    StrPrdType = objDal.Fn_SAM_sSelPrdType(strUniqueID, dsDep.Tables("INT_tInstLdgrHdr").Rows(0)("PrdID"))
                    If StrPrdType = "BRS" Then
                        strValues = objDal.Func_BRS_sSelUNAuthorisedRec(strUniqueID, strPKID)
                    Else
                        If StrPrdType = "LON" And strMnuId = "EIE11" Then
                            strValues = objDal.Func_LON_sSelUNAuthorisedRec(strUniqueID, strPKID)
                        Else
                            strValues = objDal.Func_INT_sSelUNAuthorisedRec(strUniqueID, strPKID)
                        End If
                    End If
                    If strValues(0) = "-1" Then
                        dsApproval = objTdll.FnXMLToDS(strValues(1), "")
                        With dsApproval
                            ' The first row supplies InsGrpID and OprID for the header; with no
                            ' row they stay as sent.
                            If .Tables(0).Rows.Count <> 0 Then
                                dsDep.Tables(strTName).Rows(0)("InsGrpID") = .Tables(0).Rows(0)("InsGrpID")
                                dsDep.Tables(strTName).Rows(0)("OprID") = .Tables(0).Rows(0)("OprID")
                            End If
                        End With
                        With objApprval
                            ' The approval queue entry for the same key gives the operation and
                            ' group that the later lookups use.
                            strValues = .FnGETUnAuthTXN(strUniqueID, strPKID)
                        End With
                        If strValues(0) = "-1" Then
                            dsApproval = New DataSet()
                            dsApproval = objTdll.FnXMLToDS(strValues(1), "")
                            With dsApproval
                                If .Tables(0).Rows.Count <> 0 Then
                                    strOprBrID = strOprBrID
                                    stroprID = .Tables(0).Rows(0)("OprtnID")
                                    intInsGrp = .Tables(0).Rows(0)("InsGrpID")
                                    ' CDate parses the business date with the current culture, and
                                    ' Format rewrites it as day-month-year with dashes. The class
                                    ' field keeps that form for the rest of the request.
                                    strBusnDt = Format(CDate(strBusnDt), "dd-MM-yyyy")
                                    If StrPrdType = "BRS" Then
                                        strValues = objDal.Func_BRS_sSelHdrCntForInsGrpID(strUniqueID, strOprBrID, intInsGrp, strBusnDt)
                                    Else
                                        If StrPrdType = "LON" And strMnuId = "EIE11" Then
                                            strValues = objDal.Func_LON_sSelHdrCntForInsGrpID(strUniqueID, strOprBrID, intInsGrp, strBusnDt)
                                        Else
                                            strValues = objDal.Func_INT_sSelHdrCntForInsGrpID(strUniqueID, strOprBrID, intInsGrp, strBusnDt)
                                        End If
                                    End If
                                    ' An empty count leaves intHdrcount at 0, which goes into
                                    ' HdrCnt.
                                    If strValues(1) <> "" Then
                                        intHdrcount = CInt(strValues(1))
                                    End If
                                    Dim ds As New DataSet

                                    Dim strBusnsDat As String
                                    strBusnsDat = .Tables(0).Rows(0)("BusnDt")
                                    If StrPrdType = "BRS" Then
                                        strValues = objDal.Fn_BRS_GetKeyRecs(strUniqueID, stroprID, strOprBrID, intInsGrp, strBusnDt)
                                    Else
                                        If StrPrdType = "LON" And strMnuId = "EIE11" Then
                                            strValues = objDal.Fn_LON_GetKeyRecs(strUniqueID, stroprID, strOprBrID, intInsGrp, strBusnDt)
                                        Else
                                            ' The INT lookup uses the BusnDt of the queued record
                                            ' as stored, while BRS and LON use the reformatted
                                            ' strBusnDt.
                                            strValues = objDal.FnGetKeyRecs(strUniqueID, stroprID, strOprBrID, intInsGrp, strBusnsDat)
                                        End If
                                    End If
                                    If strValues(0) = "-1" Then
                                        ds = objTdll.FnXMLToDS(strValues(1), "")
                                        dsDep.Tables(strTName).Rows(0)("BrID") = ds.Tables(0).Rows(0)("BrId")
                                        dsDep.Tables(strTName).Rows(0)("PrdID") = ds.Tables(0).Rows(0)("PrdID")
                                        dsDep.Tables(strTName).Rows(0)("AcctID") = ds.Tables(0).Rows(0)("AcctID")
                                        dsDep.Tables(strTName).Rows(0)("CyID") = strCyID
                                        If strScrID = "US2" Then
                                            dsDep.Tables(strTName).Rows(0)("SunRevBrId") = ds.Tables(0).Rows(0)("SunRevBrId")
                                            dsDep.Tables(strTName).Rows(0)("SunRevBusnsDt") = ds.Tables(0).Rows(0)("SunRevBusnsDt")
                                            dsDep.Tables(strTName).Rows(0)("SunRevTxnId") = ds.Tables(0).Rows(0)("SunRevTxnId")
                                        End If
                                        dsDep.Tables("TBLCONTROL").Rows(0)("HdrCnt") = intHdrcount
                                        ' With strOperation U, FnGetTxnDetForEdit skips its
                                        ' product lookup and sends detail filter code N.
                                        strDetXML = FnGetTxnDetForEdit()

                                    End If
                                    ' strDetXML stays "0" when the key-record lookup fails, which
                                    ' counts as not found.
                                    If strDetXML <> "0" Then
                                        dsDep.Tables("TBLCONTROL").Rows(0)("BOXML") = strDetXML
                                        strValues(0) = "-1"
                                    Else
                                        strValues(0) = "0"
                                    End If
                                End If
                            End With
                        End If
                    End If
                Case "G"
                    'Defining Draft Code
                    strValues = objDraft.FnGetDraft(strUniqueID, strPKID)
                    ' The stored draft is unescaped the same way as the print XML, so its inner
                    ' XML can be read by tag.
                    strValues(1) = strValues(1).Replace("&lt;", "<")
                    strValues(1) = strValues(1).Replace("&gt;", ">")
                    strValues(1) = strValues(1).Replace("&amp;gt;", ">")
                    strValues(1) = strValues(1).Replace("&amp;lt;", "<")
                    ' GetTagValue returns the inner XML of the first element with that tag, or an
                    ' empty string when there is none, so a missing tag clears the field.
                    dsDep.Tables("TBLCONTROL").Rows(0)("BOXML") = GetTagValue(strValues(1), "BOXML")
                    dsDep.Tables("TBLCONTROL").Rows(0)("HdrCnt") = GetTagValue(strValues(1), "HdrCnt")
                    dsDep.Tables(strTName).Rows(0)("OprID") = GetTagValue(strValues(1), "OprID")
                    dsDep.Tables(strTName).Rows(0)("BrID") = GetTagValue(strValues(1), "BrID")
                    dsDep.Tables(strTName).Rows(0)("DBrID") = GetTagValue(strValues(1), "DBrID")
                    dsDep.Tables(strTName).Rows(0)("PrdID") = GetTagValue(strValues(1), "PrdID")
                    dsDep.Tables(strTName).Rows(0)("AcctID") = GetTagValue(strValues(1), "AcctID")
                    dsDep.Tables(strTName).Rows(0)("DAcctID") = GetTagValue(strValues(1), "DAcctID")
                    dsDep.Tables(strTName).Rows(0)("InsGrpID") = GetTagValue(strValues(1), "InsGrpID")
                    dsDep.Tables(strTName).Rows(0)("CyID") = strCyID
                    dsDep.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID") = strPKID
            End Select
            ' For G this tests element 0 of the draft lookup itself.
            If strValues(0) <> "-1" Then
                StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "V017", "Process", objTdll.FNReadResource("V017", strLang, "MSG"), "")
            End If
            dsDep.Tables("TBLCONTROL").Rows(0)("Oprtn") = strOperation
            strValues(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsDep, StrErrMsg)
            Return strValues
        Catch
            ' The connection is closed in Catch and again in Finally.
            objTxn.FuncCloseConnection(strUniqueID)
            Throw
        Finally
            objTxn.FuncCloseConnection(strUniqueID)
        End Try
    End Function

    ''' <summary>
    ''' Fetch worker for V, M and H. It calls FnGetTxnDetForEdit and turns its sentinels into
    ''' messages: "2" gives V038, "0" gives V002 with the group-ID caption, and "3" gives P019. Any
    ''' other result is grid XML; it goes into BOXML together with the header count and OprID, and
    ''' the result is "-1".
    ''' </summary>
    Private Function FnFetchForEdit() As String()
        Dim intHdrcount As Integer
        Try
            Dim strValues(2) As String

            strConn = objBConfg.GetCnStr
            objTxn.FuncCreateConnection(strUniqueID, strConn)

            If strOperation = "M" Or strOperation = "H" Or strOperation = "V" Then
                Dim strDetXML As String

                strDetXML = FnGetTxnDetForEdit()

                If strDetXML = "2" Then
                    strValues(0) = "0"
                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "V038", "Process", objTdll.FNReadResource("V038", strLang, "MSG"), "")
                ElseIf strDetXML = "0" Then
                    strValues(0) = "0"
                    Dim strDum As String
                    ' The group-ID caption is placed into the V002 text.
                    strDum = objXMLMsg.FnAssgnMsgParam(objXMLMsg.FnReadCaption(ScrXmlCaption, "INT_tInstLdgrHdr", "InsGrpID"), objTdll.FNReadResource("V002", strLang, "MSG"))
                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "V002", "VALIDATION", strDum, "")
                ElseIf strDetXML = "3" Then
                    strValues(0) = "0"
                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P019", "Process", objTdll.FNReadResource("P019", strLang, "MSG"), "")
                Else
                    With objDal
                        If StrPrdType = "BRS" Then
                            strValues = .Func_BRS_sSelHdrCntForInsGrpID(strUniqueID, strOprBrID, intInsGrp, strBusnDt)
                        ElseIf StrPrdType = "LON" And strMnuId = "EIE11" Then
                            strValues = .Func_LON_sSelHdrCntForInsGrpID(strUniqueID, strOprBrID, intInsGrp, strBusnDt)
                        Else
                            strValues = .Func_INT_sSelHdrCntForInsGrpID(strUniqueID, strOprBrID, intInsGrp, strBusnDt)
                        End If
                        If strValues(1) <> "" Then
                            intHdrcount = CInt(strValues(1))
                        End If
                        dsDep.Tables("INT_tInstLdgrHdr").Rows(0)("OprID") = stroprID
                        dsDep.Tables("TBLCONTROL").Rows(0)("HdrCnt") = intHdrcount
                        ' The class business date is rewritten as day-month-year with dashes only
                        ' after the count lookup has used the old form.
                        strBusnDt = Format(CDate(strBusnDt), "dd-MM-yyyy")
                        dsDep.Tables("TBLCONTROL").Rows(0)("BOXML") = strDetXML
                        If strDetXML = "0" Then
                            strValues(0) = "0"
                        ElseIf strDetXML = "2" Then
                            strValues(0) = "-1"
                        Else
                            strValues(0) = "-1"
                        End If
                    End With
                End If
            End If
            dsDep.Tables("TBLCONTROL").Rows(0)("Oprtn") = strOperation

            strValues(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsDep, StrErrMsg)
            Return strValues
        Catch
            objTxn.FuncCloseConnection(strUniqueID)
            Throw
        Finally
            objTxn.FuncCloseConnection(strUniqueID)
        End Try
    End Function

#End Region

#Region "Function FnRtnXMLForApprvl"

    ''' <summary>
    ''' Builds the one-row HeaderDetail XML that every approval call receives: menu as ScrID,
    ''' operation, branch, group ID, business date, TxnSrc INTACCTS, log time and user. It reads the
    ''' fields when called. In FnInsertTransDet, the check before posting sends the group ID read by
    ''' FnAsgnXMLToStrVar, and the queue call after posting sends the new one.
    ''' </summary>
    Private Function FnRtnXMLForApprvl() As String
        Dim strApprove As String
        Try
            Dim strValues(2) As String
            Dim dc As DataColumnCollection
            Dim dr As DataRow
            dsApproval = New DataSet()
            With dsApproval
                .DataSetName = "DETAIL"

                .Tables.Add("Table")
                dc = .Tables(0).Columns
                .Tables(0).TableName = "HeaderDetail"
                With dc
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
                dr = dsApproval.Tables(0).NewRow()
                dsApproval.Tables(0).Rows.Add(dr)
                ' The DataSet name in effect when FnDSToXML runs is NewDataSet.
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
            End With
            strApprove = objTdll.FnDSToXML(dsApproval)
            Return strApprove
        Catch
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Returns the inner XML of the first element named TagName in document order, or an empty
    ''' string when there is none. Malformed XML makes LoadXml throw.
    ''' </summary>
    Private Function GetTagValue(ByVal Str As String, ByVal TagName As String) As String
        Try
            Dim objDoc As New XmlDocument
            ' With no resolver, external resources such as DTDs are not fetched while the XML
            ' loads.
            objDoc.XmlResolver = Nothing
            objDoc.LoadXml(Str)
            Dim NodeList As XmlNodeList
            Dim doccount As Integer
            NodeList = objDoc.GetElementsByTagName(TagName)
            doccount = NodeList.Count
            If doccount > 0 Then
                Return NodeList(0).InnerXml
            Else
                Return ""
            End If
        Catch
            Throw
        End Try
    End Function

#End Region

#Region "Function FnBusnRuleValdn()"

    Private Function FnBusnRuleValdn()
        Try

        Catch
            Throw
        End Try
    End Function

#End Region

End Class
End Namespace
