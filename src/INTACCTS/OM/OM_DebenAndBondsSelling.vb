' Handles a screen for instrument ledger entries whose header row lives in the INT_tInstLdgrHdr
' table. The entry points are FnInitPage, FnFetchFrmDB, FnCallFrmUIEvent, FnSetToDB, FnDeleteFrmDB
' and FnRtnListItem. Each one parses the incoming screen XML into the shared dsDep DataSet and the
' ColnEntVar collections, and most do this through FnAsgnXMLToStrVar, which also loads the string
' fields that the private helpers read afterwards. Database work goes through objTxn and is keyed
' by strUniqueID (menu ID, user ID and log date joined). Each method opens that connection,
' optionally wraps its work in a ReadCommitted transaction, commits or rolls back, and closes the
' connection in Finally. Results come back as a string array: element 0 is "-1" on success or "0"
' on failure, and element 1 is the re-serialized screen XML carrying the appended messages. All
' per-request state lives in instance fields, so the XML must be parsed before any helper that
' reads those fields runs.
Imports System.Xml
Namespace INTACCTS.OM
Public Class OM_DebenAndBondsSelling

    ''' <summary>
    ''' Used only by FnGetTxnDetForEdit to turn the instrument, value and available dates into
    ''' strings. Passing True lets user overrides of the hi-IN culture apply.
    ''' </summary>
    Private cul As New System.Globalization.CultureInfo("hi-IN", True)
    ''' <summary>
    ''' Set to "Y" or "N" by FnGetTxnDetForEdit, together with strReject. For the V, M and U tags,
    ''' FnSelect passes both to FnReturnRecStatusTxn.
    ''' </summary>
    Private strApprove As String
    Private strReject As String

    '~~~~~~~~~~~~~~ Global Structure
    '~~~~~~~ Line Entries
    Private DsVald, dsGLHd, dsDum, dsDep, dsApproval, dsHdrUnqDet, dsResult, dsHdrDet As DataSet

    ''' <summary>
    ''' Entity-variable collections (evMnuId, evBrId, evOprtnTag, ...). FuncGetXMLString fills them,
    ''' FnRtnEntColValue reads them, FnChngEntColValues changes them, and FuncSetXMLString writes
    ''' them back into the returned XML.
    ''' </summary>
    Private ColnEntVar() As Collection

    '~~~~~~~ Form Variables
    Private strOperation As String
    ''' <summary>
    ''' strOperation holds the evOprtnTag value. Fetch methods route on N, V, U, M, H and G;
    ''' FnSetToDB routes on NC, MC, GC, VA, A, R, NF, GF, VR and P.
    ''' </summary>
    Private colParam As Collection
    ''' <summary>
    ''' strPKID comes from TBLCONTROLDEF.HDU_PK_ID and keys both drafts and unauthorised records.
    ''' strScrMnVal is the pipe-joined key that FnSetDraft stores with a new draft.
    ''' </summary>
    Private strMnuId, strPKID, strScrMnVal, strScrKeyVal, strOprBrID, strScrChangXML, strMode, strCrtdBy As String
    Private strCrtdDt, strBusnDt, strVchEntry As String
    ''' <summary>
    ''' inti is shared by the validation-message loops and the amount loop in FnGetTxnDetForEdit.
    ''' Any code that nests those loops would have to use its own counter.
    ''' </summary>
    Private inti, intj As Integer
    Private strCyID, strVchNo, strVchType As String
    ''' <summary>
    ''' strIDHFetch is read from TBLCONTROL.CHKForIDH. When it is "Y", a new fetch is treated as a
    ''' modify, the insert path keeps the existing InsGrpID, and the update path inserts instead of
    ''' updating.
    ''' </summary>
    Private strTxnID, strIDHFetch, strFASTxnID As String
    Private strFASID() As String

    ''' <summary>
    ''' strBsnsXML is TBLCONTROL.BOXML. FnInsertTransDet, FnUpdateTransDet and Fnprint do no
    ''' database work when it is empty.
    ''' </summary>
    Dim strBsnsXML, strDelXml, strBrID, strGLHeadXML, stroprID, strPrdID, strAcctID As String
    ''' <summary>
    ''' intInsGrp starts from the header's InsGrpID and is replaced by the group ID that a
    ''' successful ledger posting or approval returns. FnRtnXMLForApprvl and the history and delete
    ''' calls all read it.
    ''' </summary>
    Dim intInsGrp As Integer
    Dim strsetlmntID, strHdrPK, strJVNo As String

    '~~~~~~~Common Structure
    Private XMLSchema, ScrCaptnSchema, StrErrMsg As String
    Private strResult() As String
    ''' <summary>
    ''' strUniqueID is the connection and transaction key that every objTxn call and every
    ''' data-access call in the class shares.
    ''' </summary>
    Private strUserID, strLogDt, strUniqueID, strConn, strLinkID, strScrID, strMsgID, strLang As String
    '~~~~~Form-Specific Structure
    Dim strTxnFlg As String
    Dim strSendToEdit, strAppTag As String
    ''' <summary>
    ''' strTName is the name read back from the INT_tInstLdgrHdr table, so dsDep.Tables(strTName)
    ''' and dsDep.Tables("INT_tInstLdgrHdr") address the same table.
    ''' </summary>
    Private strOprtnType, StrPrdType, strMsgs, strTName, strPendingApp, strActualApp As String

    '~~~~Parent Scr
    Private _ParentMnuId, _ParentScrId, _ParentXML As String

    Private StrtblNm, StrFldNm, strerrmsg1, StrMsgParam, StrRptCode As String

    ''' <summary>
    ''' Collaborators are created once per instance. objTxn keeps connections and transactions by
    ''' key, which is why each method opens, commits and closes with the same strUniqueID it passes
    ''' to the data-access calls.
    ''' </summary>
    Private ObjILP As New clsInstLdgrPosting
    Private objBL As New WELNONO.INTACCTS.BL.BL_DebenAndBondsSelling
    Private objDal As New WELNONO.INTACCTS.DAL.DAL_DebenAndBondsSelling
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

    '~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~
    '~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~

    Property ScrXmlSchema() As String
        Get
            ScrXmlSchema = XMLSchema
        End Get
        Set(ByVal Value As String)
            XMLSchema = Value
        End Set
    End Property

    Property ScrXmlCaption() As String
        Get
            ScrXmlCaption = ScrCaptnSchema
        End Get
        Set(ByVal Value As String)
            ScrCaptnSchema = Value
        End Set
    End Property

    Property ParentScrId() As String
        Get
            ParentScrId = _ParentScrId
        End Get
        Set(ByVal Value As String)
            _ParentScrId = Value
        End Set
    End Property

    Property ParentMnuId() As String
        Get
            ParentMnuId = _ParentMnuId
        End Get
        Set(ByVal Value As String)
            _ParentMnuId = Value
        End Set
    End Property

    Property ParentXML() As String
        Get
            ParentXML = _ParentXML
        End Get
        Set(ByVal Value As String)
            _ParentXML = Value
        End Set
    End Property

    ''' <summary>
    ''' Prepares the screen for a requested operation. For N, it checks the operation, sets default
    ''' header values, and fills the product and appropriation flag. For V, U, M, H and G, it
    ''' delegates to FnSelect. It returns status and XML like the other entry points.
    ''' </summary>
    Public Function FnFetchFrmDB(ByVal strXml As String, ByVal AllowOverride As Boolean) As String()

        '~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~
        'Purpose        :Field Task Operations 
        '~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~
        'Input Param    :ByVal StrXml As String
        '~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~

        '~~~~~~~~~~~~~~ Local Variables for Function FnFetchFrmDB
        Try
            Dim strGetBsnsXML, strGetGLHeadXML As String
            Dim StrRtnVal(2) As String
            dsDep = New DataSet
            strTxnFlg = ""

            ' FnAsgnXMLToStrVar parses the same XML again into a fresh dsDep, stamps TxnSrc "M"
            ' and loads the branch, operation, date and key fields that the branches below read.
            objXMLMsg.FuncGetXMLString(strXml, ColnEntVar, dsDep, StrErrMsg, XMLSchema)
            FnAsgnXMLToStrVar(strXml, ColnEntVar, dsDep)

            ' The header's OprID and InsGrpID become the oprid and insgrpid arguments that
            ' FnSelect forwards to FnFetchForEdit.
            strGetGLHeadXML = dsDep.Tables("INT_tInstLdgrHdr").Rows(0).Item("OprID")
            strGetBsnsXML = dsDep.Tables("INT_tInstLdgrHdr").Rows(0).Item("InsGrpID")

            '~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~
            If strIDHFetch = "Y" And strOperation = "N" Then strOperation = "M"
            ' A record flagged with CHKForIDH "Y" is switched from N to M by the line above, so it
            ' is loaded through FnSelect instead of being started as a new record.
            Select Case strOperation
                Case "N"
                    ' This branch only reads, so it opens a connection without a transaction; the
                    ' Finally block closes it.
                    strConn = objBConfg.GetCnStr
                    objTxn.FuncCreateConnection(strUniqueID, strConn)
                    strTxnFlg = "Y"

                    '~~~~New Value
                    objBnkSysGen.FnChngEntColValues(ColnEntVar, "evTaskName", "HideKeyFlds")
                    ' Only a "-1" from the operation check lets a new record be prepared. Any
                    ' other result returns "0" with message V031, built with the OprID caption.
                    strResult = objDALCom.Fn_SAM_sCHKOperation(strUniqueID, strMnuId, strOprBrID, stroprID)
                    If strResult(0) = "-1" Then
                        dsDum = New DataSet
                        ' dsDum is reset to an empty DataSet first, so when the product lookup
                        ' does not return "-1" it has no tables and the Else branch below clears
                        ' PrdID and AppropReq.
                        strResult = objDal.Fn_SAM_sSelOprtnPrdID(strUniqueID, dsDep.Tables("INT_tInstLdgrHdr").Rows(0).Item("OprID"), strMnuId)
                        If strResult(0) = "-1" Then
                            dsDum = objTdll.FnXMLToDS(strResult(1), "")
                        End If
                        ' New records start with InsGrpID 1. FnInsertTransDet resets it to 0
                        ' before posting unless CHKForIDH is "Y".
                        dsDep.Tables(strTName).Rows(0).Item("InsGrpID") = 1
                        objBnkSysGen.FnChngEntColValues(ColnEntVar, "EVRECSTATUS", "")
                        dsDep.Tables("TBLCONTROL").Rows(0).Item("Oprtn") = strOperation
                        dsDep.Tables("INT_tInstLdgrHdr").Rows(0).Item("BusnDt") = strBusnDt
                        dsDep.Tables("INT_tInstLdgrHdr").Rows(0).Item("BrID") = strOprBrID
                        dsDep.Tables("INT_tInstLdgrHdr").Rows(0).Item("CyID") = strCyID
                        ' Leaves every flag of the TXTAcctID task row blank and moves focus back
                        ' to TXTAcctID.
                        FnTaskGroup(dsDep, "TXTAcctID", , , , , , "TXTAcctID")
                        ' If the lookup returned a table with no rows, neither branch writes, and
                        ' PrdID and AppropReq keep the values that came in with the XML.
                        If Not dsDum.Tables.Count = 0 Then

                            If Not dsDum.Tables(0).Rows.Count = 0 Then
                                dsDep.Tables(strTName).Rows(0).Item("PrdID") = dsDum.Tables(0).Rows(0).Item("PrdID")
                                dsDep.Tables("TBLCONTROL").Rows(0).Item("AppropReq") = dsDum.Tables(0).Rows(0).Item("ShowApprop")
                                dsDep.Tables(strTName).Rows(0).Item("BrID") = strOprBrID
                            End If
                        Else
                            dsDep.Tables(strTName).Rows(0).Item("PrdID") = ""
                            dsDep.Tables("TBLCONTROL").Rows(0).Item("AppropReq") = ""
                        End If
                        StrRtnVal(0) = "-1"
                        '~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~
                    Else
                        '~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~
                        StrRtnVal(0) = "0"
                        ' This local hides the field of the same name for the rest of the block.
                        Dim StrMsgParam As String
                        StrMsgParam = objXMLMsg.FnGetMsg("V031", strLang, "OprID", "DEP_tInstLdgrHdr", ScrXmlCaption)
                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "V031", "VALIDATION", StrMsgParam, "")
                        '~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~
                    End If
                Case "V", "U", "M", "H", "G"
                    ' FnSelect reports failure as "0". Any other value is normalised to "-1", and
                    ' the control flag DynTlBrChange is set to "P|Y".
                    StrRtnVal = FnSelect(strXml, strGetGLHeadXML, strGetBsnsXML)
                    If Not StrRtnVal(0) = "0" Then
                        dsDep.Tables("TBLCONTROLDEF").Rows(0).Item("DynTlBrChange") = "P|Y"
                        StrRtnVal(0) = "-1"
                    End If
            End Select
            StrRtnVal(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsDep, StrErrMsg)
            Return StrRtnVal
        Catch
            Throw
        Finally
            ' Runs on every path, including V, U, M, H and G, whose helpers open and close the
            ' same keyed connection themselves.
            objTxn.FuncCloseConnection(strUniqueID)
        End Try

    End Function

    ''' <summary>
    ''' Writes one TBLOMTASK row of UI instructions for a control: ENABLE, VISIBLE, READONLY,
    ''' ROWHIDE, CLEARCTL and FOCUSTOCTRL. An omitted Char argument is Nothing (Chr(0)) and is
    ''' written as "". For example, FnTaskGroup(dsDep, "TXTAcctID", , , , , "Y", "TXTAcctID") sets
    ''' CLEARCTL to "Y", FOCUSTOCTRL to "TXTAcctID" and the other four flags to "". The function
    ''' returns no value.
    ''' </summary>
    Public Function FnTaskGroup(ByRef dsTask As DataSet, ByVal CtlID As String, Optional ByVal yRnEnable As Char = Nothing, Optional ByVal yRnVisible As Char = Nothing, _
    Optional ByVal yRnReadOnly As Char = Nothing, Optional ByVal yRnRowHide As Char = Nothing, Optional ByVal yRnClearCtl As Char = Nothing, Optional ByVal FocusToCtlID As String = Nothing, Optional ByVal IsNewDataRow As Boolean = False)
        Try

            Dim iRwCnt As Integer
            Dim drRow As DataRow
            ' By default the last existing row is overwritten. If TBLOMTASK has no rows and
            ' IsNewDataRow is False, the index is -1 and the writes below throw.
            iRwCnt = dsTask.Tables("TBLOMTASK").Rows.Count - 1

            ' With IsNewDataRow the index moves past the end and a row is always added. For
            ' example, with 2 rows iRwCnt goes from 1 to 2 and a third row is created at index 2.
            If IsNewDataRow = True Then
                iRwCnt = iRwCnt + 1
                If dsTask.Tables("TBLOMTASK").Rows.Count <= iRwCnt Then
                    drRow = dsTask.Tables("TBLOMTASK").NewRow
                    dsTask.Tables("TBLOMTASK").Rows.Add(drRow)
                End If
            End If


            dsTask.Tables("TBLOMTASK").Rows(iRwCnt).Item("CTLID") = CtlID

            If Not yRnEnable = Nothing Then
                dsTask.Tables("TBLOMTASK").Rows(iRwCnt).Item("ENABLE") = yRnEnable
            Else
                dsTask.Tables("TBLOMTASK").Rows(iRwCnt).Item("ENABLE") = ""
            End If

            If Not yRnVisible = Nothing Then
                dsTask.Tables("TBLOMTASK").Rows(iRwCnt).Item("VISIBLE") = yRnVisible
            Else
                dsTask.Tables("TBLOMTASK").Rows(iRwCnt).Item("VISIBLE") = ""
            End If

            If Not yRnReadOnly = Nothing Then
                dsTask.Tables("TBLOMTASK").Rows(iRwCnt).Item("READONLY") = yRnReadOnly
            Else
                dsTask.Tables("TBLOMTASK").Rows(iRwCnt).Item("READONLY") = ""
            End If

            If Not yRnRowHide = Nothing Then
                dsTask.Tables("TBLOMTASK").Rows(iRwCnt).Item("ROWHIDE") = yRnRowHide
            Else
                dsTask.Tables("TBLOMTASK").Rows(iRwCnt).Item("ROWHIDE") = ""
            End If

            If Not yRnClearCtl = Nothing Then
                dsTask.Tables("TBLOMTASK").Rows(iRwCnt).Item("CLEARCTL") = yRnClearCtl
            Else
                dsTask.Tables("TBLOMTASK").Rows(iRwCnt).Item("CLEARCTL") = ""
            End If

            ' VB treats Nothing and "" as equal for strings, so an empty focus ID is also written
            ' as "".
            If Not FocusToCtlID = Nothing Then
                dsTask.Tables("TBLOMTASK").Rows(iRwCnt).Item("FOCUSTOCTRL") = FocusToCtlID
            Else
                dsTask.Tables("TBLOMTASK").Rows(iRwCnt).Item("FOCUSTOCTRL") = ""
            End If

        Catch
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Routes a save request by operation tag. NC, MC, GC, VA, A and R go to FnConfirm; NF and GF
    ''' go to FnSetDraft; VR goes to FnReject; P goes to Fnprint. For any other tag the returned
    ''' array holds only Nothing.
    ''' </summary>
    Public Function FnSetToDB(ByVal strXml As String, ByVal AllowOverride As Boolean) As String()

        Try
            Dim StrRtnVal(2) As String

            FnAsgnXMLToStrVar(strXml, ColnEntVar, dsDep)
            Select Case strOperation
                ' "R" reaches FnReject through FnConfirm, while "VR" calls it directly; both end
                ' in the same rejection.
                Case "NC", "MC", "GC", "VA", "A", "R"
                    StrRtnVal = FnConfirm(strXml, AllowOverride)
                Case "NF", "GF"
                    StrRtnVal = FnSetDraft(strXml)

                Case "VR" ''Verify Reject
                    StrRtnVal = FnReject(strXml, AllowOverride)
                Case "P" 'print
                    StrRtnVal = Fnprint(strXml, AllowOverride)

            End Select

            Return StrRtnVal
        Catch
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Deletes the ledger entry group intInsGrp for the operating branch and business date inside
    ''' one transaction. After a successful delete it releases the unit share and commits. On
    ''' failure it rolls back and reports the message code returned by the delete.
    ''' </summary>
    Public Function FnDeleteFrmDB(ByVal strXml As String, ByVal AllowOverride As Boolean) As String()

        Try
            Dim strGetGLHeadXML As String
            Dim strGetBsnsXML As String
            Dim strGetBrID As String
            Dim strRtnVal(2), strRtnVal1(2) As String
            Dim strAccttype As String
            FnAsgnXMLToStrVar(strXml, ColnEntVar, dsDep)

            strGetBrID = dsDep.Tables("INT_tInstLdgrHdr").Rows(0).Item("BrID")
            strGetGLHeadXML = dsDep.Tables("INT_tInstLdgrHdr").Rows(0).Item("PrdID")
            strGetBsnsXML = dsDep.Tables("INT_tInstLdgrHdr").Rows(0).Item("AcctID")

            strConn = objBConfg.GetCnStr
            objTxn.FuncCreateConnection(strUniqueID, strConn)
            objTxn.FuncBeginTransaction(strUniqueID, TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.ReadCommitted)

            strTxnFlg = "Y"

            ' The account type is the first column of the first row the lookup returns. An empty
            ' result throws, and the Catch block rolls the transaction back.
            strAccttype = objTdll.FnXMLToDS(objDal.Fn_INT_sSelAcctType(strUniqueID, strGetBrID, strGetGLHeadXML, strGetBsnsXML)(1), "").Tables(0).Rows(0).Item(0)


            strRtnVal = ObjILP.FnDeleteInstLdgrEntry(strUniqueID, strOprBrID, strBusnDt, intInsGrp, strAccttype, "Y")

            If strRtnVal(0) = "-1" Then
                ' The unit-share release runs inside the same transaction before the commit,
                ' whatever the menu is.
                objDal.Fn_unitshr_release(strUniqueID, strOprBrID, intInsGrp, strBusnDt)
                objTxn.FuncCommitTransaction(strUniqueID)
                strRtnVal1(0) = "-1"
                StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P002", "Process", objTdll.FNReadResource("P002", strLang, "MSG"), "")
            Else
                objTxn.FuncRollbackTransaction(strUniqueID)
                strRtnVal1(0) = "0"
                ' When the delete fails, its element 1 is used as the message code and as the
                ' resource key for the message text.
                StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, strRtnVal(1), "Process", objTdll.FNReadResource(strRtnVal(1), strLang, "MSG"), "")

            End If

            strRtnVal1(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsDep, StrErrMsg)

            Return strRtnVal1
        Catch
            If strTxnFlg = "Y" Then objTxn.FuncRollbackTransaction(strUniqueID)
            Throw
        Finally
            objTxn.FuncCloseConnection(strUniqueID)
        End Try


    End Function
    Public Function FnRtnListItem(ByVal strPurpose As String, ByVal strxml As String) As String
        Try
            Dim str_ColnEntWe As New Collection
            Dim str_ColnVar As New Collection
            dsDep = New DataSet
            objXMLMsg.FuncGetXMLString(strxml, ColnEntVar, dsDep, StrErrMsg, XMLSchema)


            '~~~~~~~~~~~~~~~~~~ Reading Common Variables

            strUserID = objBnkSysGen.FnRtnEntColValue(ColnEntVar, "evUsrId")
            strMnuId = objBnkSysGen.FnRtnEntColValue(ColnEntVar, "evMnuId")
            strLogDt = objBnkSysGen.FnRtnEntColValue(ColnEntVar, "evDateTime")
            ' Built the same way as in FnAsgnXMLToStrVar, because this method does not call it.
            strUniqueID = strMnuId & strUserID & strLogDt


            Select Case strPurpose


                Case "BSOPR"
                    str_ColnVar.Add(objBnkSysGen.FnRtnEntColValue(ColnEntVar, "EVMNUID"))
                    str_ColnVar.Add(objBnkSysGen.FnRtnEntColValue(ColnEntVar, "EVBRID"))
                    str_ColnVar.Add("")

                    str_ColnEntWe.Add("@p_MnuID")
                    str_ColnEntWe.Add("@p_BrID")
                    str_ColnEntWe.Add("@p_OprID")
                Case "CY"
                    '~~~Use OperatorID and Get the AC Details
            End Select

            ' FuncInitComp is called before each lookup on objBnkSys.
            objBnkSys.FuncInitComp()
            dsDep = objBnkSys.FnRtnListItem(strUniqueID, strPurpose, str_ColnVar, str_ColnEntWe)

            Return objTdll.FnDSToXML(dsDep)

        Catch
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Fills the defaults for a fresh screen from the session variables: business date, branch,
    ''' currency, operating branch and screen ID. On screen US2 it also presets SunRevBrId. It
    ''' always reports "-1".
    ''' </summary>
    Public Function FnInitPage(ByVal strXml As String, ByVal AllowOverride As Boolean) As String()

        Try
            Dim strRtnVal(2) As String


            dsDep = New DataSet

            objXMLMsg.FuncGetXMLString(strXml, ColnEntVar, dsDep, StrErrMsg, XMLSchema)
            strMnuId = objBnkSysGen.FnRtnEntColValue(ColnEntVar, "evMnuId")


            objBnkSysGen.FnChngEntColValues(ColnEntVar, "EVRECSTATUS", "")

            dsDep.Tables("INT_tInstLdgrHdr").Rows(0).Item("BusnDt") = objBnkSysGen.FnRtnEntColValue(ColnEntVar, "evBusnsDt")
            dsDep.Tables("INT_tInstLdgrHdr").Rows(0).Item("BrID") = objBnkSysGen.FnRtnEntColValue(ColnEntVar, "evBrId")
            dsDep.Tables("INT_tInstLdgrHdr").Rows(0).Item("CyID") = objBnkSysGen.FnRtnEntColValue(ColnEntVar, "EVBRCYID")
            dsDep.Tables("TBLCONTROL").Rows(0).Item("OprBrID") = objBnkSysGen.FnRtnEntColValue(ColnEntVar, "evBrId")
            dsDep.Tables("TBLCONTROL").Rows(0).Item("ScrID") = objBnkSysGen.FnRtnEntColValue(ColnEntVar, "evScrId")
            ' The SunRevBrId column is written only for screen US2.
            If dsDep.Tables("TBLCONTROL").Rows(0).Item("ScrID") = "US2" Then
                dsDep.Tables("INT_tInstLdgrHdr").Rows(0).Item("SunRevBrId") = objBnkSysGen.FnRtnEntColValue(ColnEntVar, "evBrId")
            End If
            strRtnVal(0) = "-1"
            strRtnVal(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsDep, StrErrMsg)

            Return strRtnVal
        Catch
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Handles a change of the account field. With an empty AcctID it only resets the TXTAcctID
    ''' task. Otherwise it loads unit data for DEBON and validates the account status by product
    ''' type. On success it fills the branch and account names and the appropriation details; on
    ''' failure it clears the field and appends one message per validation row.
    ''' </summary>
    Public Function FnCallFrmUIEvent(ByVal strXml As String, ByVal CtrlID As String, ByVal EventName As String, ByVal AllowOverride As Boolean) As String()

        Try
            Dim strPrd As String
            Dim StrRtnVal(2), strDescVal(2), strResult(2) As String
            Dim strheadname, strMsgID As String
            Dim dsAcctDesc, dsShare, dsApprRqd As New DataSet
            dsDep = New DataSet

            ' This local array hides the field of the same name. Because it starts at "-1", a
            ' product type that is neither INT nor BRS skips validation and is treated as passing.
            strResult(0) = "-1"

            objXMLMsg.FuncGetXMLString(strXml, ColnEntVar, dsDep, StrErrMsg, XMLSchema)
            FnAsgnXMLToStrVar(strXml, ColnEntVar, dsDep)

            '~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~

            strAcctID = dsDep.Tables("INT_tInstLdgrHdr").Rows(0).Item("AcctID")
            strBrID = dsDep.Tables("INT_tInstLdgrHdr").Rows(0).Item("BrID")
            strPrdID = dsDep.Tables("INT_tInstLdgrHdr").Rows(0).Item("PrdID")

            '~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~

            If Not strAcctID = "" Then
                strConn = objBConfg.GetCnStr

                objTxn.FuncCreateConnection(strUniqueID, strConn)

                ' For menu DEBON, the remaining units and face value come from the first row of
                ' the first returned table. That row must exist whenever a table is returned.
                If strMnuId = "DEBON" Then

                    strResult = objDal.Fn_Remain_Shr(strUniqueID, strAcctID)
                    If strResult(0) = "-1" Then
                        dsShare = objTdll.FnXMLToDS(strResult(1), "")
                        If dsShare.Tables.Count > 0 Then
                            dsDep.Tables("TBLCONTROL").Rows(0).Item("RemainUts") = dsShare.Tables(0).Rows(0).Item("remainshr")
                            dsDep.Tables("TBLCONTROL").Rows(0).Item("FaceVal") = dsShare.Tables(0).Rows(0).Item("FaceValue")

                        End If
                    End If
                End If
                strOprtnType = objDal.Fn_SAM_sSelOprtnType(strUniqueID, dsDep.Tables("INT_tInstLdgrHdr").Rows(0).Item("OprID"))
                ''~~~~~~~~~~~~~~~

                StrPrdType = objDal.Fn_SAM_sSelPrdType(strUniqueID, dsDep.Tables("INT_tInstLdgrHdr").Rows(0).Item("PrdID"))
                If StrPrdType = "INT" Then
                    strResult = objDal.Fn_INT_sValdAcctStat(strUniqueID, dsDep.Tables("INT_tInstLdgrHdr").Rows(0).Item("OprID"), dsDep.Tables("INT_tInstLdgrHdr").Rows(0).Item("BrID"), _
                    dsDep.Tables("INT_tInstLdgrHdr").Rows(0).Item("PrdID"), dsDep.Tables("INT_tInstLdgrHdr").Rows(0).Item("AcctID"), strMnuId, strOprBrID)
                ElseIf StrPrdType = "BRS" Then
                    strResult = objDALCom.Fn_SAM_sValdnAcctStatus(strUniqueID, dsDep.Tables("INT_tInstLdgrHdr").Rows(0).Item("BrID"), _
                                        dsDep.Tables("INT_tInstLdgrHdr").Rows(0).Item("PrdID"), dsDep.Tables("INT_tInstLdgrHdr").Rows(0).Item("AcctID"), strMnuId, strOprBrID)
                End If
                If strResult(0) = "-1" Then
                    ' The branch and account display names go into DBrID and DAcctID.
                    strDescVal = objDal.FnGetDescFld(strUniqueID, strBrID, strPrdID, strAcctID)
                    If strDescVal(0) = "-1" Then
                        dsAcctDesc = objTdll.FnXMLToDS(strDescVal(1), "")
                        If dsAcctDesc.Tables.Count > 0 Then
                            dsDep.Tables("INT_tInstLdgrHdr").Rows(0).Item("DBrID") = dsAcctDesc.Tables(0).Rows(0).Item("BrName")
                            dsDep.Tables("INT_tInstLdgrHdr").Rows(0).Item("DAcctID") = dsAcctDesc.Tables(0).Rows(0).Item("AccountName")
                        End If
                    End If

                    ' FnFetchAppropDet returns "-1" or a message code.
                    strResult(0) = FnFetchAppropDet()
                    ' Any value other than "-1" is a message code. The account field is cleared
                    ' and refocused, the message is appended, and the result is turned into "0".
                    If strResult(0) <> "-1" Then


                        FnTaskGroup(dsDep, "TXTAcctID", , , , , "Y", "TXTAcctID")
                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, strResult(0), "VALIDATION", objTdll.FNReadResource(strResult(0), strLang, "MSG"), "")
                        strResult(0) = "0"


                    Else
                        FnTaskGroup(dsDep, "TXTAcctID", , , , , , "TXTAcctID")

                    End If


                Else

                    ' Failed validation: strResult(1) holds rows of ERRORNO, CTRL and VALUE. Each
                    ' row becomes a message made of the caption text for CTRL followed by a space
                    ' and VALUE.
                    strResult(0) = "0"
                    FnTaskGroup(dsDep, "TXTAcctID", , , , , "Y", "TXTAcctID")

                    DsVald = New DataSet
                    DsVald = objTdll.FnXMLToDS(strResult(1), "")
                    For inti = 0 To DsVald.Tables(0).Rows.Count - 1
                        strMsgID = objXMLMsg.FnGetMsg(DsVald.Tables(0).Rows(inti).Item("ERRORNO"), strLang, DsVald.Tables(0).Rows(inti).Item("CTRL"), "INT_tInstLdgrHdr", ScrXmlCaption)
                        strMsgID = strMsgID + " " + DsVald.Tables(0).Rows(inti).Item("VALUE")

                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, DsVald.Tables(0).Rows(inti).Item("ERRORNO"), "VALIDATION", strMsgID, "")

                    Next

                End If
                ' Closed here on the normal path; the Catch block closes it if an exception occurs
                ' first.
                objTxn.FuncCloseConnection(strUniqueID)
            Else
                FnTaskGroup(dsDep, "TXTAcctID", , , , , , "TXTAcctID")
            End If


            strResult(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsDep, StrErrMsg)

            Return strResult

        Catch

            objTxn.FuncCloseConnection(strUniqueID)
            Throw
        End Try

    End Function

    ''' <summary>
    ''' Loads the overdue and appropriation amounts for the header account into TBLCONTROL.ActualApp
    ''' as Apprptn XML, and seeds PendingApp with a template when it is empty. When the lookup
    ''' returns a single-column row, that cell is a message code and is returned; in every other
    ''' case the function returns "-1".
    ''' </summary>
    Private Function FnFetchAppropDet() As String

        Try
            Dim dsODAmt, dsapprop As New DataSet
            Dim dv As DataView
            Dim i As Integer

            ' These locals hide the fields strPendingApp and strActualApp, which
            ' FnFetchAppropDetEdit uses instead.
            Dim StrRtnVal(2), strPendingApp, strActualApp As String

            StrRtnVal(0) = "-1"

            strOprtnType = objDal.Fn_SAM_sSelOprtnType(strUniqueID, stroprID)


            strPendingApp = dsDep.Tables("TBLCONTROL").Rows(0).Item("PendingApp")
            strActualApp = dsDep.Tables("TBLCONTROL").Rows(0).Item("ActualApp")

            If strPendingApp = "" Then
                ' The empty template gives PendingApp one ApprRec element with blank OptnType,
                ' OverDueAmt, PendAmt and OSAmt attributes.
                strPendingApp = "<Apprptn><ApprRec OptnType="""" OverDueAmt="""" PendAmt="""" OSAmt="""" /></Apprptn>"
            End If
            If Not strActualApp = "" Then

                dsapprop = objTdll.FnXMLToDS(strActualApp, "")
                dv = New DataView(dsapprop.Tables(0))

                ' The filter is set on the table's DefaultView, and the count below is read from
                ' that view, not from dv.
                dv.Table.DefaultView.RowFilter = "AcctID='" & dsDep.Tables("INT_tInstLdgrHdr").Rows(0).Item("AcctID") & "' and PrdID='" & dsDep.Tables("INT_tInstLdgrHdr").Rows(0).Item("PrdID") & "' and BrID='" & dsDep.Tables("INT_tInstLdgrHdr").Rows(0).Item("BrID") & "'"

                ' The amounts are fetched only when ActualApp has no entry yet for this account,
                ' product and branch. If one exists, nothing changes and "-1" is returned.
                If dv.Table.DefaultView.Count = 0 Then
                    dsODAmt = objTdll.FnXMLToDS((ObjApprptn.FnGetODAmt(strUniqueID, dsDep.Tables("INT_tInstLdgrHdr").Rows(0).Item("AcctID"), _
                    dsDep.Tables("INT_tInstLdgrHdr").Rows(0).Item("PrdID"), dsDep.Tables("INT_tInstLdgrHdr").Rows(0).Item("BrID"), _
                    dsDep.Tables("INT_tInstLdgrHdr").Rows(0).Item("OprID"), strBusnDt, strBusnDt, strOprtnType)), "")
                    ' A single-column result is a message code. It is returned before ActualApp is
                    ' touched.
                    If Not dsODAmt.Tables.Count = 0 AndAlso Not dsODAmt.Tables(0).Rows.Count = 0 AndAlso dsODAmt.Tables(0).Columns.Count = 1 Then
                        Return dsODAmt.Tables(0).Rows(0)(0)
                    End If

                    If strActualApp = "" Then
                        strActualApp = strActualApp & objTdll.FnXMLInAttrFrmt(dsODAmt)
                    Else
                        Dim strData As String
                        ' Splices the new records into the existing XML. With both strings under
                        ' an Apprptn root, "<Apprptn><ApprRec A/></Apprptn>" plus
                        ' "<Apprptn><ApprRec B/></Apprptn>" gives "<Apprptn><ApprRec A/><ApprRec
                        ' B/></Apprptn>".
                        strData = objTdll.FnXMLInAttrFrmt(dsODAmt).Replace("<Apprptn>", "")
                        strActualApp = strActualApp.Replace("</Apprptn>", strData)
                        dsDep.Tables("TBLCONTROL").Rows(0).Item("PendingApp") = strPendingApp
                        dsDep.Tables("TBLCONTROL").Rows(0).Item("ActualApp") = strActualApp


                    End If

                    Return "-1"

                Else
                    Return "-1"


                End If


            Else


                ' There is no ActualApp yet, so the amounts for the header account are fetched,
                ' using the business date as both date arguments.
                dsODAmt = objTdll.FnXMLToDS((ObjApprptn.FnGetODAmt(strUniqueID, dsDep.Tables("INT_tInstLdgrHdr").Rows(0).Item("AcctID"), _
                    dsDep.Tables("INT_tInstLdgrHdr").Rows(0).Item("PrdID"), dsDep.Tables("INT_tInstLdgrHdr").Rows(0).Item("BrID"), _
                    dsDep.Tables("INT_tInstLdgrHdr").Rows(0).Item("OprID"), strBusnDt, strBusnDt, strOprtnType)), "")

                If Not dsODAmt.Tables.Count = 0 Then
                    If Not dsODAmt.Tables(0).Rows.Count = 0 Then
                        ' More than one column means amount data: both XML fields are stored. A
                        ' single column is a code: both fields are cleared and the code is
                        ' returned. With no table or no rows, the method falls through to "-1" and
                        ' TBLCONTROL is left unchanged.
                        If Not dsODAmt.Tables(0).Columns.Count = 1 Then
                            strActualApp = objTdll.FnXMLInAttrFrmt(dsODAmt)
                            dsDep.Tables("TBLCONTROL").Rows(0).Item("PendingApp") = strPendingApp
                            dsDep.Tables("TBLCONTROL").Rows(0).Item("ActualApp") = strActualApp
                            Return "-1"

                        Else
                            dsDep.Tables("TBLCONTROL").Rows(0).Item("PendingApp") = ""
                            dsDep.Tables("TBLCONTROL").Rows(0).Item("ActualApp") = ""

                            Return dsODAmt.Tables(0).Rows(0)(0)

                        End If

                    End If

                End If

            End If
            Return "-1"

        Catch
            Throw
        End Try



    End Function
    ''' <summary>
    ''' Posts a new (NC) or draft-confirmed (GC) ledger entry. It runs checks that need no
    ''' transaction, then opens a transaction, looks up the account and product types, and runs the
    ''' approval check and business validation. It then posts through ObjILP and records history or
    ''' an unauthorised transaction, depending on the approval result. It commits or rolls back and
    ''' returns status and XML. With an empty BOXML nothing is posted, StrRtnVal(0) stays Nothing,
    ''' and the final Else branch runs.
    ''' </summary>
    Private Function FnInsertTransDet(ByVal strXML As String, ByVal AllowOverride As Boolean) As String()

        Try
            Dim StrRtnVal(2), strSendToEdit, ChkJnl(4), strData, strSendToAuth As String
            Dim strMsg, str_RtnTxnId, strGetBrID, strGetGLHeadXML, strGetBsnsXML, strErrRes(2), strAcctID As String
            Dim SoldUt As Integer

            Dim chkupd As Boolean
            Dim strIdh, str_SelectQy, strFdo As String
            Dim strHDIdh As String
            Dim Oprtnds, Sundstds As New DataSet
            Dim strAccttype As String
            strSendToEdit = "N"
            chkupd = True
            strTxnFlg = ""
            Dim str_ArraySel(2) As String

            DsVald = New DataSet

            objXMLMsg.FuncGetXMLString(strXML, ColnEntVar, dsDep, StrErrMsg, XMLSchema)

            ' SoldUnt must convert to Integer. A non-numeric value throws before any connection is
            ' opened.
            SoldUt = dsDep.Tables("Tblcontrol").Rows(0).Item("SoldUnt")


            ' A fresh posting sends InsGrpID 0. A record with CHKForIDH "Y" keeps its existing
            ' group.
            If Not strIDHFetch = "Y" Then
                dsDep.Tables("INT_tInstLdgrHdr").Rows(0).Item("InsGrpID") = 0
            End If
            ' strXML is re-serialized so that the posting calls below see the reset InsGrpID.
            strXML = objXMLMsg.FuncSetXMLString(ColnEntVar, dsDep, StrErrMsg)


            If Not strBsnsXML = "" Then
                strConn = objBConfg.GetCnStr

                objTxn.FuncCreateConnection(strUniqueID, strConn)

                If strOperation = "NC" And strMnuId = "DEBON" Then
                    strAcctID = dsDep.Tables("INT_tInstLdgrHdr").Rows(0).Item("AcctID")
                    SoldUt = dsDep.Tables("Tblcontrol").Rows(0).Item("SoldUnt")
                    Dim UnitVal As Integer
                    UnitVal = dsDep.Tables("Tblcontrol").Rows(0).Item("UnitVal")

                    ' A "-1" from this unit update ends the request with status "0" and
                    ' strResult(1) as the message, before any transaction begins.
                    strResult = objDal.Fn_unitshr_update(strUniqueID, strAcctID, SoldUt, UnitVal)
                    If strResult(0) = "-1" Then
                        Return New String() {"0", objXMLMsg.FuncSetXMLString(ColnEntVar, dsDep, strResult(1)), ""}
                    End If


                End If

                ' Runs only when the header carries a SunRevTxnId column and that ID is filled in.
                ' A "0" from FunChkStrRevTxnID rejects the request with V002, built from that
                ' field's caption, before the transaction starts.
                If strOperation = "NC" And dsDep.Tables("INT_tInstLdgrHdr").Columns.Contains("SunRevTxnId") Then
                    Dim strSunTxndt() As String
                    ReDim strSunTxndt(2)
                    strAcctID = dsDep.Tables("INT_tInstLdgrHdr").Rows(0).Item("AcctID")


                    strIdh = dsDep.Tables("INT_tInstLdgrHdr").Rows(0).Item("SunRevTxnId")
                    strFdo = dsDep.Tables("INT_tInstLdgrHdr").Rows(0).Item("SunRevBrId")
                    str_SelectQy = dsDep.Tables("INT_tInstLdgrHdr").Rows(0).Item("SunRevBusnsDt")

                    If Not strIdh = "" Then
                        strSunTxndt = objDal.FunChkStrRevTxnID(strUniqueID, strAcctID, strFdo, str_SelectQy, strIdh)
                        If strSunTxndt(0) = "0" Then


                            ''~~~ Check The TransactionDate with FAS Transaction Date or nothing but a FAS TransactionID entered. IF no issues, then proceed.

                            Dim strMsgText As String

                            StrtblNm = "INT_tInstLdgrHdr"
                            StrFldNm = "SunRevTxnId"
                            StrMsgParam = objXMLMsg.FnReadCaption(ScrXmlCaption, StrtblNm, StrFldNm)
                            strerrmsg1 = objTdll.FNReadResource("V002", strLang, "MSG")
                            strMsgText = objXMLMsg.FnAssgnMsgParam(StrMsgParam, strerrmsg1)
                            StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "V002", "VALIDATION", strMsgText, "")

                            StrRtnVal(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsDep, StrErrMsg)
                            StrRtnVal(0) = "0"
                            Return StrRtnVal
                        End If
                    End If

                End If
                ' The transaction begins only after the checks above, so an early return has
                ' nothing to roll back.
                objTxn.FuncBeginTransaction(strUniqueID, TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.ReadCommitted)
                strTxnFlg = "Y"
                strGetBrID = dsDep.Tables("INT_tInstLdgrHdr").Rows(0).Item("BrID")

                strGetGLHeadXML = dsDep.Tables("INT_tInstLdgrHdr").Rows(0).Item("PrdID")
                strGetBsnsXML = dsDep.Tables("INT_tInstLdgrHdr").Rows(0).Item("AcctID")

                ' Only INT products look up the account type. Every other product, including LON,
                ' is given "BRS", which keeps it off the SUN branch below.
                StrPrdType = objDal.Fn_SAM_sSelPrdType(strUniqueID, dsDep.Tables("INT_tInstLdgrHdr").Rows(0).Item("PrdID"))
                If StrPrdType = "INT" Then
                    strAccttype = objTdll.FnXMLToDS(objDal.Fn_INT_sSelAcctType(strUniqueID, strGetBrID, strGetGLHeadXML, strGetBsnsXML)(1), "").Tables(0).Rows(0).Item(0)
                Else
                    strAccttype = "BRS"

                End If

                ' A "0" from the approval check sets strAppTag to "Y". That later selects the
                ' history insert and message P020. Any other result writes an
                ' unauthorised-transaction entry and reports P006.
                StrRtnVal = objApprval.FnChkApprvTXN(strUniqueID, FnRtnXMLForApprvl)

                If StrRtnVal(0) = "0" Then
                    strAppTag = "Y"
                Else
                    strAppTag = "N"

                End If
                strOprtnType = objDal.Fn_SAM_sSelOprtnType(strUniqueID, stroprID)


                ' Any business-validation result other than "0" lets posting go ahead. A "0" turns
                ' the ERRORNO, CTRL and VALUE rows into messages.
                str_ArraySel = objDALCom.Fn_SAM_sBusnsValdn(strUniqueID, strBsnsXML, strMnuId, strOprBrID)
                If str_ArraySel(0) = "-1" Then


                End If

                If Not str_ArraySel(0) = "0" Then

                    ObjILP.ScrXmlCaption = ScrCaptnSchema

                    If strAccttype = "SUN" Then
                        ChkJnl = ObjILP.FnInsertInstLdgrEntry(strUniqueID, strXML, "SUN", "", AllowOverride, 0)

                    ElseIf StrPrdType = "BRS" Then
                        ChkJnl = ObjILP.FnInsertInstLdgrEntry(strUniqueID, strXML, "BRS", "", AllowOverride, 0)
                    ElseIf StrPrdType = "LON" Then
                        Dim StrTmpMsgXML As String
                        ' For LON, every occurrence of the table name is renamed in the XML. The
                        ' comparison is binary, so it is case-sensitive.
                        StrTmpMsgXML = Replace(strXML, "INT_tInstLdgrHdr", "LON_tInstLdgrHdr", 1, -1, CompareMethod.Binary)
                        ChkJnl = ObjILP.FnInsertInstLdgrEntry(strUniqueID, StrTmpMsgXML, "LON", "", AllowOverride, 0)

                    Else

                        ChkJnl = ObjILP.FnInsertInstLdgrEntry(strUniqueID, strXML, "INT", "", AllowOverride, 0)

                    End If

                    ' ChkJnl(0) is the status. On "-1", ChkJnl(1) is the new group ID and
                    ' ChkJnl(4) the messages. On "0", a ChkJnl(1) of "0" is a plain failure; any
                    ' other ChkJnl(1) replaces the messages and sets strSendToEdit.
                    If ChkJnl(0) = "-1" Then

                        StrRtnVal(0) = ChkJnl(0)

                        StrErrMsg = ChkJnl(4)
                        intInsGrp = ChkJnl(1)
                        ' For a new DEBON entry, the units are recorded again after posting, this
                        ' time with the new group ID, the branch and the business date.
                        If strOperation = "NC" And strMnuId = "DEBON" Then objDal.Fn_unitshr_update(strUniqueID, strAcctID, SoldUt, dsDep.Tables("Tblcontrol").Rows(0).Item("UnitVal"), strOprBrID, intInsGrp, strBusnDt)

                        If strAppTag = "Y" Then
                            If StrPrdType = "BRS" Then

                                StrRtnVal = objDal.Func_BRS_sINSInstLdgr_H(strOprBrID, intInsGrp, strBusnDt, strUniqueID)
                            ElseIf Me.StrPrdType = "LON" Then
                                StrRtnVal = objDal.Func_LON_sINSInstLdgr_H(strOprBrID, intInsGrp, strBusnDt, strUniqueID)
                            Else
                                StrRtnVal = objDal.Func_INT_sINSInstLdgr_H(strOprBrID, intInsGrp, strBusnDt, strUniqueID)
                            End If

                        Else
                            StrRtnVal = objApprval.FnInsertUnauthTxn(strUniqueID, FnRtnXMLForApprvl)
                        End If
                        ' Confirming a draft deletes the draft row keyed by strPKID. P027 is
                        ' appended when the preceding history or unauthorised call returned "0".
                        If strOperation = "GC" Then
                            objDraft.FnInitComp()
                            objDraft.FnDeleteDraft(strUniqueID, strPKID)
                            If StrRtnVal(0) = "0" Then
                                StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P027", "Process", objTdll.FNReadResource("P027", strLang, "MSG"), "")
                            End If
                        End If
                    ElseIf ChkJnl(0) = "0" And ChkJnl(1) = "0" Then
                        StrRtnVal(0) = "0"

                    ElseIf ChkJnl(0) = "0" Then
                        StrErrMsg = ChkJnl(1)
                        strSendToEdit = "Y"
                        StrRtnVal(0) = ChkJnl(0)
                    End If
                Else
                    DsVald = objTdll.FnXMLToDS(str_ArraySel(1), "")

                    For inti = 0 To DsVald.Tables(0).Rows.Count - 1
                        strMsg = objXMLMsg.FnGetMsg(DsVald.Tables(0).Rows(inti).Item("ERRORNO"), strLang, DsVald.Tables(0).Rows(inti).Item("CTRL"), "INT_tInstLdgrHdr", ScrXmlCaption)
                        strMsg = strMsg + " " + DsVald.Tables(0).Rows(inti).Item("VALUE")

                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, DsVald.Tables(0).Rows(inti).Item("ERRORNO"), "VALIDATION", strMsg, "")

                    Next
                    StrRtnVal(0) = "0"
                    StrRtnVal(1) = StrErrMsg
                    strSendToEdit = "Y"

                End If
            End If
            If StrRtnVal(0) = "-1" Then
                strTxnFlg = "N"
                objTxn.FuncCommitTransaction(strUniqueID)
                ' After the commit, the header shows the posted group. P023 carries that group
                ' number as its message parameter.
                dsDep.Tables("INT_tInstLdgrHdr").Rows(0).Item("InsGrpID") = intInsGrp

                strMsgs = CType(objXMLMsg, WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage).FnAssgnMsgParam(intInsGrp.ToString, objTdll.FNReadResource("P023", strLang, "MSG"))

                If strAppTag = "Y" Then

                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P020", "Process", objTdll.FNReadResource("P020", strLang, "MSG"), "")

                Else

                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P006", "Process", objTdll.FNReadResource("P006", strLang, "MSG"), "")
                End If



                StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P023", "Process", strMsgs, "")


            ElseIf StrRtnVal(0) = "0" And strSendToEdit = "N" Then
                objTxn.FuncRollbackTransaction(strUniqueID)

                ' An InsGrpID of 0 is set back to 1, so the returned screen matches how
                ' FnFetchFrmDB presents a new record.
                If dsDep.Tables("INT_tInstLdgrHdr").Rows(0).Item("InsGrpID") = 0 Then dsDep.Tables("INT_tInstLdgrHdr").Rows(0).Item("InsGrpID") = 1


                strTxnFlg = "N"


            Else
                objTxn.FuncRollbackTransaction(strUniqueID)


                If dsDep.Tables("INT_tInstLdgrHdr").Rows(0).Item("InsGrpID") = 0 Then dsDep.Tables("INT_tInstLdgrHdr").Rows(0).Item("InsGrpID") = 1

                strTxnFlg = "N"

            End If
            StrRtnVal(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsDep, StrErrMsg)

            Return StrRtnVal
        Catch

            If strTxnFlg = "Y" Then objTxn.FuncRollbackTransaction(strUniqueID)
            Throw
        Finally
            objTxn.FuncCloseConnection(strUniqueID)
        End Try

    End Function

    ''' <summary>
    ''' Confirms a modification (MC). It differs from the insert path in five ways. The unit update
    ''' for DEBON runs first, using the header's group. The approval check runs before the
    ''' transaction begins. Business validation must return exactly "-1". CHKForIDH "Y" inserts
    ''' instead of updating. An unauthorised entry is written only for CHKForIDH "Y". Success
    ''' reports P001, and a plain failure reports E001.
    ''' </summary>
    Private Function FnUpdateTransDet(ByVal strXML As String, ByVal AllowOverride As Boolean) As String()


        Try
            Dim StrRtnVal(2), strSendToEdit, strSendToAuth As String
            Dim strGetBrID, strGetGLHeadXML, strGetBsnsXML, strAccttype, strAcctID As String
            Dim ChkJnl(4) As String
            Dim strarray(2), str_INSGROUPID, strIdh, str_SelectQy, strFdo As String
            Dim strHDIdh, strMsg As String

            strSendToEdit = "N"
            DsVald = New DataSet

            objXMLMsg.FuncGetXMLString(strXML, ColnEntVar, dsDep, StrErrMsg, XMLSchema)

            If Not strBsnsXML = "" Then
                strConn = objBConfg.GetCnStr

                objTxn.FuncCreateConnection(strUniqueID, strConn)
                If strMnuId = "DEBON" Then
                    ' Uses the intInsGrp that FnAsgnXMLToStrVar read from the header. As in the
                    ' insert path, a "-1" returns status "0" with strResult(1) as the message.
                    strResult = objDal.Fn_unitshr_update(strUniqueID, dsDep.Tables("INT_tInstLdgrHdr").Rows(0).Item("AcctID"), dsDep.Tables("Tblcontrol").Rows(0).Item("SoldUnt"), dsDep.Tables("Tblcontrol").Rows(0).Item("UnitVal"), strOprBrID, intInsGrp, strBusnDt)
                    If strResult(0) = "-1" Then Return New String() {"0", objXMLMsg.FuncSetXMLString(ColnEntVar, dsDep, strResult(1)), ""}
                End If



                If strOperation = "NC" And dsDep.Tables("INT_tInstLdgrHdr").Columns.Contains("SunRevTxnId") Then
                    Dim strSunTxndt() As String
                    ReDim strSunTxndt(2)

                    strAcctID = dsDep.Tables("INT_tInstLdgrHdr").Rows(0).Item("AcctID")


                    strIdh = dsDep.Tables("INT_tInstLdgrHdr").Rows(0).Item("SunRevTxnId")
                    strFdo = dsDep.Tables("INT_tInstLdgrHdr").Rows(0).Item("SunRevBrId")
                    str_SelectQy = dsDep.Tables("INT_tInstLdgrHdr").Rows(0).Item("SunRevBusnsDt")

                    If Not strIdh = "" Then
                        strSunTxndt = objDal.FunChkStrRevTxnID(strUniqueID, strAcctID, strFdo, str_SelectQy, strIdh)
                        If strSunTxndt(0) = "0" Then


                            ''~~~ Check The TransactionDate with FAS Transaction Date or nothing but a FAS TransactionID entered. IF no issues, then proceed.

                            Dim strMsgText As String

                            StrtblNm = "INT_tInstLdgrHdr"
                            StrFldNm = "SunRevTxnId"
                            StrMsgParam = objXMLMsg.FnReadCaption(ScrXmlCaption, StrtblNm, StrFldNm)
                            strerrmsg1 = objTdll.FNReadResource("V002", strLang, "MSG")
                            strMsgText = objXMLMsg.FnAssgnMsgParam(StrMsgParam, strerrmsg1)
                            StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "V002", "VALIDATION", strMsgText, "")

                            StrRtnVal(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsDep, StrErrMsg)
                            StrRtnVal(0) = "0"
                            Return StrRtnVal
                        End If
                    End If

                End If

                strGetBrID = dsDep.Tables("INT_tInstLdgrHdr").Rows(0).Item("BrID")
                strGetGLHeadXML = dsDep.Tables("INT_tInstLdgrHdr").Rows(0).Item("PrdID")
                strGetBsnsXML = dsDep.Tables("INT_tInstLdgrHdr").Rows(0).Item("AcctID")
                ' Unlike the insert path, the account type is looked up for every product but
                ' BRS; a lookup with no rows throws.
                StrPrdType = objDal.Fn_SAM_sSelPrdType(strUniqueID, strGetGLHeadXML)
                If StrPrdType = "BRS" Then
                    strAccttype = "BRS"
                Else
                    strAccttype = (objTdll.FnXMLToDS(objDal.Fn_INT_sSelAcctType(strUniqueID, strGetBrID, strGetGLHeadXML, strGetBsnsXML)(1), "")).Tables(0).Rows(0).Item(0)
                End If
                StrRtnVal = objApprval.FnChkApprvTXN(strUniqueID, FnRtnXMLForApprvl)
                '~~~~~

                If StrRtnVal(0) = "0" Then
                    strAppTag = "Y"
                Else
                    strAppTag = "N"

                End If

                objTxn.FuncBeginTransaction(strUniqueID, TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.ReadCommitted)
                strTxnFlg = "Y"
                ' Unlike FnInsertTransDet, only an exact "-1" from business validation lets the
                ' ledger call run.
                strarray = objDALCom.Fn_SAM_sBusnsValdn(strUniqueID, strBsnsXML, strMnuId, strOprBrID)
                If strarray(0) = "-1" Then
                    ObjILP.ScrXmlCaption = ScrCaptnSchema

                    ' There is no LON branch here: a LON product goes to the INT call.
                    If strIDHFetch = "Y" Then
                        If strAccttype = "SUN" Then
                            ChkJnl = ObjILP.FnInsertInstLdgrEntry(strUniqueID, strXML, "SUN", "", AllowOverride, 0)
                        ElseIf StrPrdType = "BRS" Then
                            ChkJnl = ObjILP.FnInsertInstLdgrEntry(strUniqueID, strXML, "BRS", "", AllowOverride, 0)
                        Else
                            ChkJnl = ObjILP.FnInsertInstLdgrEntry(strUniqueID, strXML, "INT", "", AllowOverride, 0)
                        End If

                    Else
                        If strAccttype = "SUN" Then
                            ChkJnl = ObjILP.FnUpdateInstLdgrEntry(strUniqueID, strXML, "SUN", "", AllowOverride, 0)
                        ElseIf StrPrdType = "BRS" Then
                            ChkJnl = ObjILP.FnUpdateInstLdgrEntry(strUniqueID, strXML, "BRS", "", AllowOverride, 0)
                        Else
                            ChkJnl = ObjILP.FnUpdateInstLdgrEntry(strUniqueID, strXML, "INT", "", AllowOverride, 0)
                        End If
                    End If


                    If ChkJnl(0) = "-1" Then '~~~ Processing Transaction Details
                        StrErrMsg = ChkJnl(4)
                        intInsGrp = ChkJnl(1)
                        StrRtnVal(0) = "-1"

                        ' History is written only when the approval check returned "0". After
                        ' that, an unauthorised entry is added only for CHKForIDH "Y", and only if
                        ' the history call succeeded.
                        If (strAppTag = "Y") Then
                            If StrPrdType = "BRS" Then
                                StrRtnVal = objDal.Func_BRS_sINSInstLdgr_H(strOprBrID, intInsGrp, strBusnDt, strUniqueID)
                            Else
                                StrRtnVal = objDal.Func_INT_sINSInstLdgr_H(strOprBrID, intInsGrp, strBusnDt, strUniqueID)
                            End If
                        End If

                        If strIDHFetch = "Y" And StrRtnVal(0) = "-1" Then
                            StrRtnVal = objApprval.FnInsertUnauthTxn(strUniqueID, FnRtnXMLForApprvl)
                        End If
                    ElseIf ChkJnl(0) = "0" And ChkJnl(1) = "0" Then
                        StrRtnVal(0) = "0"

                    ElseIf ChkJnl(0) = "0" Then

                        StrErrMsg = ChkJnl(1)
                        strSendToEdit = "Y"
                        StrRtnVal(0) = ChkJnl(0)
                    End If
                Else
                    DsVald = objTdll.FnXMLToDS(strarray(1), "")

                    For inti = 0 To DsVald.Tables(0).Rows.Count - 1
                        strMsg = objXMLMsg.FnGetMsg(DsVald.Tables(0).Rows(inti).Item("ERRORNO"), strLang, DsVald.Tables(0).Rows(inti).Item("CTRL"), "INT_tInstLdgrHdr", ScrXmlCaption)
                        strMsg = strMsg + " " + DsVald.Tables(0).Rows(inti).Item("VALUE")

                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, DsVald.Tables(0).Rows(inti).Item("ERRORNO"), "VALIDATION", strMsg, "")

                    Next
                    StrRtnVal(0) = "0"
                    StrRtnVal(1) = StrErrMsg
                    strSendToEdit = "Y"

                End If
            End If

            ' The two failure branches differ only in that a plain failure also appends E001. Both
            ' roll back and turn an InsGrpID of 0 into 1.
            If StrRtnVal(0) = "-1" Then
                strTxnFlg = "N"
                objTxn.FuncCommitTransaction(strUniqueID)

                StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P001", "PROCESS", objTdll.FNReadResource("P001", strLang, "MSG"), "")

            ElseIf StrRtnVal(0) = "0" And strSendToEdit = "N" Then
                objTxn.FuncRollbackTransaction(strUniqueID)
                strTxnFlg = "N"
                If dsDep.Tables("INT_tInstLdgrHdr").Rows(0).Item("InsGrpID") = 0 Then dsDep.Tables("INT_tInstLdgrHdr").Rows(0).Item("InsGrpID") = 1
                StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "E001", "ERROR", objTdll.FNReadResource("E001", strLang, "MSG"), "")


            Else
                objTxn.FuncRollbackTransaction(strUniqueID)

                If dsDep.Tables("INT_tInstLdgrHdr").Rows(0).Item("InsGrpID") = 0 Then dsDep.Tables("INT_tInstLdgrHdr").Rows(0).Item("InsGrpID") = 1

                strTxnFlg = "N"

            End If
            StrRtnVal(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsDep, StrErrMsg)

            Return StrRtnVal
        Catch
            If strTxnFlg = "Y" Then objTxn.FuncRollbackTransaction(strUniqueID)
            Throw
        Finally
            objTxn.FuncCloseConnection(strUniqueID)
        End Try

    End Function

    ''' <summary>
    ''' Approves an entry (A or VA). It returns an untyped value holding the status array. For
    ''' DEBON, it first updates the shares. If the approval check returns "-1", FnApproveTXN decides
    ''' the outcome. A "1" approves the ledger entry by product, writes history and deletes the
    ''' unauthorised entry. A "2" is reported with P014, a "3" with P007, a "4" with V040 and a "5"
    ''' with P008.
    ''' </summary>
    Private Function FnApproveTransDet(ByVal strXML As String, ByVal AllowOverride As Boolean)

        Try
            Dim ChkJnl(4) As String
            Dim strGetBrID, strGetGLHeadXML, strGetBsnsXML, strAcctID As String
            Dim dsAcctDesc, dsApprRqd As New DataSet
            Dim chkupd As Boolean

            Dim str_ArraySel(2), strAccttype As String
            chkupd = True

            DsVald = New DataSet
            strMsgID = ""

            objXMLMsg.FuncGetXMLString(strXML, ColnEntVar, dsDep, StrErrMsg, XMLSchema)

            strConn = objBConfg.GetCnStr
            objTxn.FuncCreateConnection(strUniqueID, strConn)

            If strMnuId = "DEBON" Then
                strAcctID = dsDep.Tables("INT_tInstLdgrHdr").Rows(0).Item("AcctID")
                str_ArraySel = objDal.Fn_Approve_Upd_share(strUniqueID, strAcctID)


                If str_ArraySel(0) = "-1" Then

                End If

            End If

            strGetBrID = dsDep.Tables("INT_tInstLdgrHdr").Rows(0).Item("BrID")
            strGetGLHeadXML = dsDep.Tables("INT_tInstLdgrHdr").Rows(0).Item("PrdID")
            strGetBsnsXML = dsDep.Tables("INT_tInstLdgrHdr").Rows(0).Item("AcctID")
            StrPrdType = objDal.Fn_SAM_sSelPrdType(strUniqueID, dsDep.Tables("INT_tInstLdgrHdr").Rows(0).Item("PrdID"))
            If StrPrdType = "INT" Then
                ' The account type is looked up only for INT. LON and BRS use their own names, and
                ' any other product leaves it Nothing, so it falls to the product checks below.
                strAccttype = DirectCast(objTdll.FnXMLToDS(objDal.Fn_INT_sSelAcctType(strUniqueID, strGetBrID, strGetGLHeadXML, strGetBsnsXML)(1), ""), DataSet).Tables(0).Rows(0).Item(0)
            Else
                If StrPrdType = "LON" Then
                    strAccttype = "LON"
                Else

                    If StrPrdType = "BRS" Then
                        strAccttype = "BRS"

                    End If


                End If
            End If

            objTxn.FuncBeginTransaction(strUniqueID, TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.ReadCommitted)
            strTxnFlg = "Y"

            strOprtnType = objDal.Fn_SAM_sSelOprtnType(strUniqueID, stroprID)

            ' When the approval check returns anything but "-1", that value flows straight to the
            ' commit-or-rollback decision below.
            str_ArraySel = objApprval.FnChkApprvTXN(strUniqueID, FnRtnXMLForApprvl)
            If str_ArraySel(0) = "-1" Then
                str_ArraySel = objApprval.FnApproveTXN(strUniqueID, FnRtnXMLForApprvl)
                If str_ArraySel(0) = "1" Then
                    If Not str_ArraySel(0) = "0" Then ''~~~ Send to Approve

                        ObjILP.ScrXmlCaption = ScrCaptnSchema

                        If strAccttype = "SUN" Then

                            ChkJnl = ObjILP.FnApproveInstLdgrEntry(strUniqueID, strXML, "SUN", "", AllowOverride, 0)

                        Else

                            '~~~~~~~~~~~~~~ Change In Component Based on Product
                            If StrPrdType = "BRS" Then
                                ChkJnl = ObjILP.FnApproveInstLdgrEntry(strUniqueID, strXML, "BRS", "", AllowOverride, 0)

                            ElseIf StrPrdType = "LON" Then
                                Dim StrTmpMsgXML As String
                                StrTmpMsgXML = Replace(strXML, "INT_tInstLdgrHdr", "LON_tInstLdgrHdr", 1, -1, CompareMethod.Binary)
                                ChkJnl = ObjILP.FnApproveInstLdgrEntry(strUniqueID, StrTmpMsgXML, "LON", "", AllowOverride, 0)

                            Else
                                ChkJnl = ObjILP.FnApproveInstLdgrEntry(strUniqueID, strXML, "INT", "", AllowOverride, 0)

                            End If
                            '~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~

                        End If

                        ' On success, the group ID from the approval call drives the history
                        ' insert. The unauthorised entry is deleted only if history returned "-1";
                        ' a "0" from either step leads to a rollback.
                        If ChkJnl(0) = "-1" Then
                            intInsGrp = ChkJnl(1)
                            If StrPrdType = "BRS" Then
                                str_ArraySel = objDal.Func_BRS_sINSInstLdgr_H(strOprBrID, intInsGrp, strBusnDt, strUniqueID)

                            ElseIf StrPrdType = "LON" Then
                                str_ArraySel = objDal.Func_LON_sINSInstLdgr_H(strOprBrID, intInsGrp, strBusnDt, strUniqueID)

                            Else
                                str_ArraySel = objDal.Func_INT_sINSInstLdgr_H(strOprBrID, intInsGrp, strBusnDt, strUniqueID)
                            End If

                            If str_ArraySel(0) = "-1" Then
                                str_ArraySel = objApprval.FnDeleteUnAuthTXN(strUniqueID, FnRtnXMLForApprvl)
                            End If

                        ElseIf ChkJnl(0) = "0" And ChkJnl(1) = "0" Then

                            str_ArraySel(0) = "0"
                            strMsgID = ""
                        ElseIf ChkJnl(0) = "0" Then

                            StrErrMsg = ChkJnl(1)
                            str_ArraySel(0) = ChkJnl(0)
                        End If
                        ' A result other than "0" selects P003. P042, with ChkJnl(2) as its
                        ' parameter, is added when ChkJnl(2) is not "0".
                        If Not str_ArraySel(0) = "0" Then

                            strMsgs = ""

                            If Not ChkJnl(2) = "0" Then

                                strMsgs = CType(objXMLMsg, WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage).FnAssgnMsgParam(ChkJnl(2).ToString, objTdll.FNReadResource("P042", strLang, "MSG"))
                            End If
                            strMsgID = "P003"

                        End If

                    End If

                ElseIf str_ArraySel(0) = "2" Then
                    strMsgID = "P014"
                    str_ArraySel(0) = "-1"

                ElseIf str_ArraySel(0) = "3" Then

                    strMsgID = "P007"

                ElseIf str_ArraySel(0) = "4" Then
                    strMsgID = "V040" 'Approve right Node Alert.
                ElseIf str_ArraySel(0) = "5" Then
                    strMsgID = "P008"
                End If

            End If


            ' Every status except "0" commits and is returned as "-1". For example, FnApproveTXN
            ' returning "3" appends P007, commits and reports success.
            If Not str_ArraySel(0) = "0" Then
                str_ArraySel(0) = "-1"

                strTxnFlg = "N"
                objTxn.FuncCommitTransaction(strUniqueID)
            Else
                str_ArraySel(0) = "0"

                strTxnFlg = "N"


                If dsDep.Tables("INT_tInstLdgrHdr").Rows(0).Item("InsGrpID") = 0 Then dsDep.Tables("INT_tInstLdgrHdr").Rows(0).Item("InsGrpID") = 1

                objTxn.FuncRollbackTransaction(strUniqueID)
            End If
            If Not strMsgID = "" Then
                StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, strMsgID, "Process", objTdll.FNReadResource(strMsgID, strLang, "MSG"), "")

                If Not strMsgs = "" Then


                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P042", "Process", strMsgs, "")
                End If

            End If
            str_ArraySel(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsDep, StrErrMsg)

            Return str_ArraySel
        Catch
            If strTxnFlg = "Y" Then objTxn.FuncRollbackTransaction(strUniqueID)
            Throw
        Finally
            objTxn.FuncCloseConnection(strUniqueID)
        End Try

    End Function

    ''' <summary>
    ''' Builds the grid XML (table ITEMDET) for group intInsGrp from the ledger rows, and refreshes
    ''' the header, unit and appropriation values in dsDep. It returns the XML, or a code: "0" when
    ''' there is no record or no data, "2" for M and "3" for V when the select returns no tables. It
    ''' also sets strApprove and strReject. The two arguments are read only by the M or V account
    ''' lookup.
    ''' </summary>
    Private Function FnGetTxnDetForEdit(ByVal oprid As String, ByVal insgrpid As String) As String

        Try

            Dim totn As Double
            Dim HdrCnt, HdrUnqId, DtlTblNo, HdrTblNo As Integer
            Dim IDHFTFlg As String

            Dim strArray(2) As String

            '~~~~~~~~~~~~~~~~~~ State Less Scenario Data Retrieval
            HdrUnqId = 1
            DtlTblNo = 0
            HdrTblNo = 1
            dsDum = New DataSet
            dsHdrDet = New DataSet
            dsResult = New DataSet
            dsHdrUnqDet = New DataSet
            ' For M and V only, the product, appropriation flag, branch and currency are
            ' refreshed. The account ID is found from oprid and insgrpid, and the share view fills
            ' RemainUts, FaceVal, SoldUnt and UnitVal from columns 0 to 3.
            If strOperation = "M" Or strOperation = "V" Then
                strResult = objDal.Fn_SAM_sSelOprtnPrdID(strUniqueID, dsDep.Tables("INT_tInstLdgrHdr").Rows(0).Item("OprID"), strMnuId)
                If strResult(0) = "-1" Then
                    dsDum = objTdll.FnXMLToDS(strResult(1), "")
                End If
                If Not dsDum.Tables.Count = 0 Then
                    If Not dsDum.Tables(0).Rows.Count = 0 Then
                        dsDep.Tables("INT_tInstLdgrHdr").Rows(0).Item("PrdID") = dsDum.Tables(0).Rows(0).Item("PrdID")
                        dsDep.Tables("TBLCONTROL").Rows(0).Item("AppropReq") = dsDum.Tables(0).Rows(0).Item("ShowApprop")
                        dsDep.Tables("INT_tInstLdgrHdr").Rows(0).Item("BrID") = strOprBrID
                        dsDep.Tables("INT_tInstLdgrHdr").Rows(0).Item("CyID") = strCyID
                    End If

                Else
                    dsDep.Tables("INT_tInstLdgrHdr").Rows(0).Item("PrdID") = ""
                    dsDep.Tables("TBLCONTROL").Rows(0).Item("AppropReq") = ""

                End If
                strResult = objDal.Fngetacctid(strUniqueID, oprid, insgrpid)
                If strResult(0) = "-1" Then
                    dsDum = objTdll.FnXMLToDS(strResult(1), "")
                    ' strAcctID is a field, so a failed lookup leaves the previous account ID in
                    ' place for the share view.
                    strAcctID = dsDum.Tables(0).Rows(0).Item(0)
                End If

                ' dsDum is reset before the share view, so a failed call leaves no tables and no
                ' share values are written.
                dsDum = New DataSet
                strResult = objDal.FnShareView(strUniqueID, strAcctID)
                If strResult(0) = "-1" Then
                    dsDum = objTdll.FnXMLToDS(strResult(1), "")
                End If
                If Not dsDum.Tables.Count = 0 Then
                    If Not dsDum.Tables(0).Rows.Count = 0 Then
                        dsDep.Tables("TBLCONTROL").Rows(0).Item("RemainUts") = dsDum.Tables(0).Rows(0).Item(0)
                        dsDep.Tables("TBLCONTROL").Rows(0).Item("FaceVal") = dsDum.Tables(0).Rows(0).Item(1)
                        dsDep.Tables("TBLCONTROL").Rows(0).Item("SoldUnt") = dsDum.Tables(0).Rows(0).Item(2)
                        dsDep.Tables("TBLCONTROL").Rows(0).Item("UnitVal") = dsDum.Tables(0).Rows(0).Item(3)

                    End If
                End If

            End If
            ''~~~Second Level Table - Transaction Table

            objBnkSysGen.FnChngEntColValues(ColnEntVar, "EVRECSTATUS", "")
            With dsDep.Tables("INT_tInstLdgrHdr").Rows(0)
                stroprID = .Item("OprID")
                intInsGrp = .Item("InsGrpID")

                strJVNo = ""

            End With

            strOprBrID = dsDep.Tables("TBLCONTROL").Rows(0).Item("OprBrID")
            strIDHFetch = dsDep.Tables("TBLCONTROL").Rows(0).Item("CHKForIDH")
            strBusnDt = dsDep.Tables("INT_tInstLdgrHdr").Rows(0).Item("BusnDt")


            ' The fetch flag passed to the select is "Y" for H, "V" for V and "N" otherwise.
            If strOperation = "H" Then
                IDHFTFlg = "Y"
            ElseIf strOperation = "V" Then
                IDHFTFlg = "V"
            Else
                IDHFTFlg = "N"
            End If

            StrPrdType = objDal.Fn_SAM_sSelPrdType(strUniqueID, dsDep.Tables("INT_tInstLdgrHdr").Rows(0).Item("PrdID"))
            If StrPrdType = "BRS" Then
                strArray = objDal.Func_BRS_sFetchRecdStat(strUniqueID, strOprBrID, intInsGrp, strBusnDt, strIDHFetch)
            Else
                If StrPrdType = "LON" Then
                    strArray = objDal.Func_LON_sFetchRecdStat(strUniqueID, strOprBrID, intInsGrp, strBusnDt, strIDHFetch)

                Else
                    strArray = objDal.Func_INT_sFetchRecdStat(strUniqueID, strOprBrID, intInsGrp, strBusnDt, strIDHFetch)
                End If

            End If

            ' Anything other than "0" from the record-status fetch is parsed. A row copies
            ' SendToEdit, LstModBy and LstModDt into the entity variables and sets the status to
            ' "-1"; no table or no row sets it to "0".
            If Not strArray(0) = "0" Then

                dsDum = objTdll.FnXMLToDS(strArray(1), "")
                If dsDum.Tables.Count > 0 Then
                    If dsDum.Tables(0).Rows.Count > 0 Then
                        objBnkSysGen.FnChngEntColValues(ColnEntVar, "evRecModifiedStatus", dsDum.Tables(0).Rows(0).Item("SendToEdit"))
                        objBnkSysGen.FnChngEntColValues(ColnEntVar, "evModifiedBy", dsDum.Tables(0).Rows(0).Item("LstModBy"))
                        objBnkSysGen.FnChngEntColValues(ColnEntVar, "evModifiedDate", dsDum.Tables(0).Rows(0).Item("LstModDt"))
                        strArray(0) = "-1"
                    Else
                        strArray(0) = "0"
                    End If
                Else
                    strArray(0) = "0"
                End If
            End If

            If Not strArray(0) = "0" Then
                ' The result columns must exist before rows are filled, including one column per
                ' GL head name.
                FnInitResultDS()


                If StrPrdType = "BRS" Then
                    strArray = objDal.Func_BRS_sInstLdgr_SEL(strUniqueID, strMnuId, strOprBrID, stroprID, strBusnDt, intInsGrp, IDHFTFlg, strJVNo, strIDHFetch)
                Else
                    If StrPrdType = "LON" Then
                        strArray = objDal.Func_LON_sInstLdgr_SEL(strUniqueID, strMnuId, strOprBrID, stroprID, strBusnDt, intInsGrp, IDHFTFlg, strJVNo, strIDHFetch)
                    Else
                        strArray = objDal.Func_INT_sInstLdgr_SEL(strUniqueID, strMnuId, strOprBrID, stroprID, strBusnDt, intInsGrp, IDHFTFlg, strJVNo, strIDHFetch)
                    End If

                End If


                ' The select returns detail rows in table 0 (DtlTblNo) and header rows in table 1
                ' (HdrTblNo). A Msg column in table 0 means no data, and "0" is returned.
                dsDum = objTdll.FnXMLToDS(strArray(1), "")

                If Not dsDum.Tables.Count = 0 Then
                    If Not dsDum.Tables(0).Columns.Contains("Msg") Then
                        Dim RId, irowLoop, intRow As Integer
                        RId = 1
                        irowLoop = 0

                        ' RId is 1, so the outer loop runs once and the inner loop makes one grid
                        ' row per header row.
                        For irowLoop = 0 To RId - 1
                            For intRow = 0 To dsDum.Tables(HdrTblNo).Rows.Count - 1

                                Dim dvHDR As New DataView(dsDum.Tables(DtlTblNo))

                                ' Detail rows are matched to the header row by InsGrpSlNo. The
                                ' RowStateFilter is set on dvHDR, while every read below goes
                                ' through dvHDR.Table.DefaultView.
                                dvHDR.Table.DefaultView.RowFilter = "InsGrpSlNo ='" & dsDum.Tables(HdrTblNo).Rows(intRow).Item("insgrpSlno") & "'"
                                dvHDR.RowStateFilter = DataViewRowState.ModifiedCurrent

                                Dim drrowh As DataRow
                                drrowh = dsResult.Tables(0).NewRow
                                dsResult.Tables(0).Rows.Add(drrowh)
                                Dim dRow As DataRow
                                ' HdrCnt counts the rows added so far, so this is the row just
                                ' added.
                                dRow = dsResult.Tables(0).Rows(HdrCnt)
                                ' Each header row's values come from its first detail row, so
                                ' every header row needs at least one matching detail row or the
                                ' index throws.
                                strJVNo = dvHDR.Table.DefaultView(0).Item("TxnJVNo")

                                ' The dsDep header is overwritten on each pass, so after the loop
                                ' it holds the last header row's account, branch, product and
                                ' currency.
                                dsDep.Tables("INT_tInstLdgrHdr").Rows(0).Item("AcctID") = dvHDR.Table.DefaultView(0).Item("AcctID")
                                dsDep.Tables("INT_tInstLdgrHdr").Rows(0).Item("BrID") = dvHDR.Table.DefaultView(0).Item("BrID")
                                dsDep.Tables("INT_tInstLdgrHdr").Rows(0).Item("PrdID") = dvHDR.Table.DefaultView(0).Item("PrdID")
                                dsDep.Tables("INT_tInstLdgrHdr").Rows(0).Item("CyID") = dvHDR.Table.DefaultView(0).Item("CyID")
                                If strScrID = "US2" Then
                                    dsDep.Tables("INT_tInstLdgrHdr").Rows(0).Item("SunRevBrId") = dvHDR.Table.DefaultView(0).Item("SunRevBrId")
                                    dsDep.Tables("INT_tInstLdgrHdr").Rows(0).Item("SunRevBusnsDt") = dvHDR.Table.DefaultView(0).Item("SunRevBusnsDt")
                                    dsDep.Tables("INT_tInstLdgrHdr").Rows(0).Item("SunRevTxnId") = dvHDR.Table.DefaultView(0).Item("SunRevTxnId")
                                End If

                                dRow.Item("HeadName") = dvHDR.Table.DefaultView(0).Item("SetlmntName")
                                dRow.Item("BrID") = dvHDR.Table.DefaultView(0).Item("BrID")
                                dRow.Item("PrdID") = dvHDR.Table.DefaultView(0).Item("PrdID")
                                dRow.Item("AcctID") = dvHDR.Table.DefaultView(0).Item("AcctID")

                                dRow.Item("TxnBranch") = dvHDR.Table.DefaultView(0).Item("TxnBrID")
                                dRow.Item("TxnProduct") = dvHDR.Table.DefaultView(0).Item("TxnPrdID")
                                dRow.Item("TxnACNo") = dvHDR.Table.DefaultView(0).Item("TxnAcctNo")
                                dRow.Item("TxnJVNo") = dvHDR.Table.DefaultView(0).Item("TxnJVNo")
                                dRow.Item("TxnChqNo") = dvHDR.Table.DefaultView(0).Item("InstrNo")
                                dRow.Item("TxnDraweeBnk") = dvHDR.Table.DefaultView(0).Item("DrawnBnk")
                                dRow.Item("TxnDraweeBrn") = dvHDR.Table.DefaultView(0).Item("DrawnBr")
                                dRow.Item("TxnInFavour") = dvHDR.Table.DefaultView(0).Item("TxnInFavourof")
                                dRow.Item("GLType") = dvHDR.Table.DefaultView(0).Item("GLHeadIdCD")
                                dRow.Item("GLHead") = dvHDR.Table.DefaultView(0).Item("GLHead")
                                ' A DBNull value is not Nothing. It also takes this branch, and
                                ' Convert.ToString turns it into an empty string.
                                If Not IsNothing(dvHDR.Table.DefaultView(0).Item("InstrDt")) Then
                                    dRow.Item("TxnChqDt") = Convert.ToString(dvHDR.Table.DefaultView(0).Item("InstrDt"), cul)
                                Else
                                    dRow.Item("TxnChqDt") = dvHDR.Table.DefaultView(0).Item("InstrDt")
                                End If
                                If Not IsNothing(dvHDR.Table.DefaultView(0).Item("ValueDt")) Then
                                    dRow.Item("ValueDt") = Convert.ToString(dvHDR.Table.DefaultView(0).Item("ValueDt"), cul)
                                Else
                                    dRow.Item("ValueDt") = dvHDR.Table.DefaultView(0).Item("ValueDt")
                                End If
                                If Not IsNothing(dvHDR.Table.DefaultView(0).Item("AvailDt")) Then
                                    dRow.Item("AvailDt") = Convert.ToString(dvHDR.Table.DefaultView(0).Item("AvailDt"), cul)
                                Else
                                    dRow.Item("AvailDt") = dvHDR.Table.DefaultView(0).Item("AvailDt")
                                End If
                                dRow.Item("Narration") = dvHDR.Table.DefaultView(0).Item("Narration")
                                dRow.Item("Option") = dvHDR.Table.DefaultView(0).Item("SetGLHeadID")
                                dRow.Item("PKID") = dvHDR.Table.DefaultView(0).Item("PK_ID")
                                dRow.Item("IDHID") = dvHDR.Table.DefaultView(0).Item("IDHID")
                                dRow.Item("AutoCr") = dvHDR.Table.DefaultView(0).Item("AutoCr")
                                dRow.Item("GLHeadGrp") = dvHDR.Table.DefaultView(0).Item("GLHeadGrp")
                                dRow.Item("VchType") = dvHDR.Table.DefaultView(0).Item("VchType")
                                dRow.Item("InsGrpSlNo") = dvHDR.Table.DefaultView(0).Item("InsGrpSlNo")
                                dRow.Item("AOprtnID") = dvHDR.Table.DefaultView(0).Item("AOprtnID")
                                dRow.Item("DTXTAOprtnID") = dvHDR.Table.DefaultView(0).Item("DTXTAOprtnID")
                                '~~~~~~~~~~~~~~~~~ Set Dropdown values
                                dRow.Item("DLTXTTrnProduct") = dvHDR.Table.DefaultView(0).Item("DLTXTTrnProduct")
                                dRow.Item("DLTXTTrnACNo") = dvHDR.Table.DefaultView(0).Item("DLTXTTrnACNo")
                                dRow.Item("DLTXTTrnBranchName") = dvHDR.Table.DefaultView(0).Item("DLTXTTrnBranchName")

                                dRow.Item("IsIDH") = dvHDR.Table.DefaultView(0).Item("IsIDH")
                                dRow.Item("GrdRecStatus") = dvHDR.Table.DefaultView(0).Item("GrdRecStatus")
                                dRow.Item("TokenNo") = dvHDR.Table.DefaultView(0).Item("TokenNo")
                                dRow.Item("OprID") = dvHDR.Table.DefaultView(0).Item("OprID")

                                dRow.Item("InsGrpID") = intInsGrp
                                ' HdrUnqID starts at 1. A row repeats the previous row's number
                                ' when its TxnID equals the previous TxnID, and gets the next
                                ' number otherwise. For example, TxnIDs T1, T1, T2 give 1, 1, 2,
                                ' while T1, T2, T1 give 1, 2, 3.
                                If HdrCnt = 0 Then
                                    dRow.Item("HdrUnqID") = HdrUnqId
                                Else
                                    If dvHDR.Table.DefaultView(0).Item("TxnID") = dsResult.Tables(0).Rows(HdrCnt - 1).Item("TxnID") Then
                                        dRow.Item("HdrUnqID") = dsResult.Tables(0).Rows(HdrCnt - 1).Item("HdrUnqID")

                                    Else
                                        HdrUnqId = HdrUnqId + 1
                                        dRow.Item("HdrUnqID") = HdrUnqId

                                    End If
                                End If
                                dRow.Item("TxnID") = dvHDR.Table.DefaultView(0).Item("TxnID")
                                dRow.Item("FASTxnID") = dvHDR.Table.DefaultView(0).Item("FASTxnID")
                                dRow.Item("CyID") = dvHDR.Table.DefaultView(0).Item("CyID")
                                dRow.Item("TmpVch") = dvHDR.Table.DefaultView(0).Item("TmpVch")
                                If Not StrPrdType = "BRS" Then
                                    If dsResult.Tables(0).Columns.Contains("SunRevBrId") And dvHDR.Table.Columns.Contains("SunRevBrId") Then
                                        dRow.Item("SunRevBrId") = dvHDR.Table.DefaultView(0).Item("SunRevBrId")
                                        dRow.Item("SunRevBusnsDt") = dvHDR.Table.DefaultView(0).Item("SunRevBusnsDt")
                                        dRow.Item("SunRevTxnId") = dvHDR.Table.DefaultView(0).Item("SunRevTxnId")
                                        dRow.Item("SunReversed") = dvHDR.Table.DefaultView(0).Item("SunReversed")
                                    End If
                                End If

                                ' TxnAmount receives the running total of the matching detail
                                ' rows, and each row's amount goes into the column named by its
                                ' GLHeadName. For example, 100 under head X and 50 under head Y
                                ' give TxnAmount 150, X 100 and Y 50. Each GLHeadName must be a
                                ' column created by FnInitResultDS.
                                For inti = 0 To dvHDR.Table.DefaultView.Count - 1
                                    totn = totn + CDbl(dvHDR.Table.DefaultView(inti).Item("TxnAmt"))
                                    dRow.Item("TxnAmount") = totn
                                    dRow.Item(dvHDR.Table.DefaultView(inti).Item("GLHeadName")) = dvHDR.Table.DefaultView(inti).Item("TxnAmt")

                                Next
                                dRow = Nothing
                                totn = 0
                                HdrCnt = HdrCnt + 1

                                ' Overwritten for each header row, so the first detail row of the
                                ' last header row decides the flags.
                                strApprove = dvHDR.Table.DefaultView(0).Item("Approve")
                                strReject = dvHDR.Table.DefaultView(0).Item("Reject")



                                FnFetchAppropDetEdit(dvHDR)

                            Next
                        Next
                        ' H always reports both flags as "N".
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
                    ' With no tables returned, M gives "2" and V gives "3", both with Approve "Y".
                    ' For any other tag, the function's return value stays Nothing.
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
    ''' Counterpart of FnFetchAppropDet for a fetched group. It takes account, product, branch and
    ''' value date from the first row of the view, and uses the fields strPendingApp and
    ''' strActualApp. Its template has GLHeadName instead of OptnType and OSAmt. It always writes
    ''' both values back to TBLCONTROL, treats no result as a message code, and returns Nothing.
    ''' </summary>
    Private Function FnFetchAppropDetEdit(ByVal DView As DataView) As String

        Try

            Dim dsODAmt, dsapprop As New DataSet
            Dim dv As DataView
            Dim i As Integer


            strOprtnType = objDal.Fn_SAM_sSelOprtnType(strUniqueID, stroprID)

            strPendingApp = dsDep.Tables("TBLCONTROL").Rows(0).Item("PendingApp")
            strActualApp = dsDep.Tables("TBLCONTROL").Rows(0).Item("ActualApp")

            If strPendingApp = "" Then
                strPendingApp = "<Apprptn><ApprRec GLHeadName="""" OverDueAmt="""" PendAmt="""" /></Apprptn>"
            End If
            ' Repeated calls from FnGetTxnDetForEdit build up ActualApp: an account, product and
            ' branch already present is skipped, and a new one is spliced in before the closing
            ' Apprptn tag.
            If Not strActualApp = "" Then

                dsapprop = objTdll.FnXMLToDS(strActualApp, "")
                dv = New DataView(dsapprop.Tables(0))

                dv.Table.DefaultView.RowFilter = "AcctID='" & DView.Table.DefaultView(0).Item("AcctID") & "' and PrdID='" & DView.Table.DefaultView(0).Item("PrdID") & "' and BrID='" & DView.Table.DefaultView(0).Item("BrID") & "'"

                If dv.Table.DefaultView.Count = 0 Then
                    ' The row's ValueDt is passed as the second date, where FnFetchAppropDet
                    ' passes the business date twice.
                    dsODAmt = objTdll.FnXMLToDS((ObjApprptn.FnGetODAmt(strUniqueID, DView.Table.DefaultView(0).Item("AcctID"), _
                    DView.Table.DefaultView(0).Item("PrdID"), DView.Table.DefaultView(0).Item("BrID"), _
                    dsDep.Tables("INT_tInstLdgrHdr").Rows(0).Item("OprID"), strBusnDt, DView.Table.DefaultView(0).Item("ValueDt"), strOprtnType)), "")

                    If strActualApp = "" Then
                        strActualApp = strActualApp & objTdll.FnXMLInAttrFrmt(dsODAmt)
                    Else
                        Dim strData As String
                        strData = objTdll.FnXMLInAttrFrmt(dsODAmt).Replace("<Apprptn>", "")
                        strActualApp = strActualApp.Replace("</Apprptn>", strData)

                    End If

                End If


            Else

                dsODAmt = objTdll.FnXMLToDS((ObjApprptn.FnGetODAmt(strUniqueID, DView.Table.DefaultView(0).Item("AcctID"), _
                    DView.Table.DefaultView(0).Item("PrdID"), DView.Table.DefaultView(0).Item("BrID"), _
                    dsDep.Tables("INT_tInstLdgrHdr").Rows(0).Item("OprID"), strBusnDt, DView.Table.DefaultView(0).Item("ValueDt"), strOprtnType)), "")

                If Not dsODAmt.Tables.Count = 0 Then
                    If Not dsODAmt.Tables(0).Rows.Count = 0 Then
                        strActualApp = objTdll.FnXMLInAttrFrmt(dsODAmt)

                    End If
                End If

            End If

            dsDep.Tables("TBLCONTROL").Rows(0).Item("PendingApp") = strPendingApp
            dsDep.Tables("TBLCONTROL").Rows(0).Item("ActualApp") = strActualApp


        Catch
            Throw
        End Try

    End Function
    ''' <summary>
    ''' Creates the ITEMDET schema that FnGetTxnDetForEdit fills. The fixed columns surround one
    ''' String column per GLHeadName returned by the operation options lookup with "F". A GL head
    ''' name that repeats, or that matches a fixed column name, makes the Add call throw.
    ''' </summary>
    Private Function FnInitResultDS()

        Try
            Dim i As Integer
            Dim col As DataColumnCollection
            Dim strArray(2) As String

            dsResult = New DataSet
            dsResult.Tables.Add("ITEMDET")
            col = dsResult.Tables(0).Columns
            strArray = objDal.Func_SAM_sSelOprsOptions(strUniqueID, stroprID, strMnuId, strOprBrID, "F")
            dsHdrDet = New DataSet
            dsHdrDet = objTdll.FnXMLToDS(strArray(1), "")
            With col
                .Add("HeadName", Type.GetType("System.String"))
                .Add("BrID", Type.GetType("System.String"))
                .Add("PrdID", Type.GetType("System.String"))
                .Add("AcctID", Type.GetType("System.String"))

                .Add("TxnAmount", Type.GetType("System.String"))
                For i = 0 To dsHdrDet.Tables(0).Rows.Count - 1
                    .Add(dsHdrDet.Tables(0).Rows(i).Item("GLHeadName"), Type.GetType("System.String"))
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
                ' InsGrpSlNo, InsGrpID and SunRevTxnId are Int32. Values written to them must
                ' convert to integers.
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
    ''' <summary>
    ''' Re-parses the screen XML into a new DataSet, stamps TBLCONTROL.TxnSrc as "M", and writes the
    ''' result back into the caller's ByRef strXML. It then loads the session fields, the table
    ''' name, BOXML, the screen key, the group, the operation ID, the IDH flag and the draft key. It
    ''' needs TBLCONTROL, TBLCONTROLDEF and INT_tInstLdgrHdr, each with a first row.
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

            ' Every connection the request opens uses this key, so it must be set before any
            ' helper calls objTxn.
            strUniqueID = strMnuId & strUserID & strLogDt

            strBsnsXML = DS.Tables("TBLCONTROL").Rows(0).Item("BOXML")

            '~~~~~~~Row Information
            strScrKeyVal = "OprID|BrID|PrdID|AcctID|BusnDt"
            strScrMnVal = DS.Tables(strTName).Rows(0).Item("OprID") + "|" + DS.Tables(strTName).Rows(0).Item("BrID") + "|" + DS.Tables(strTName).Rows(0).Item("PrdID") + "|" + DS.Tables(strTName).Rows(0).Item("AcctID") + "|" + strBusnDt
            intInsGrp = DS.Tables(strTName).Rows(0).Item("InsGrpID")
            stroprID = DS.Tables(strTName).Rows(0).Item("OprID")
            strIDHFetch = DS.Tables("TBLCONTROL").Rows(0).Item("CHKForIDH")

            strPKID = DS.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID")



        Catch
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Sends a confirm request to the insert, update, approve or reject routine. strArray(0) is set
    ''' to "-1" just before the test, so the routing branch is the one that runs. A tag not listed
    ''' leaves the returned array holding only Nothing.
    ''' </summary>
    Private Function FnConfirm(ByVal XMLStr As String, ByVal AllowOverride As Boolean) As String()
        Try

            Dim strArray(2), RtrnArray(2) As String

            strArray(0) = "-1"
            '~~~~~~~~~~~~~~~~~~~~~ Set Confirm part data to database ~~~~~~~~~~~~~~~~~~~~~~~~~~
            If strArray(0) <> "0" Then
                If strOperation = "NC" Or strOperation = "GC" Then
                    RtrnArray = FnInsertTransDet(XMLStr, AllowOverride)
                ElseIf strOperation = "MC" Then
                    RtrnArray = FnUpdateTransDet(XMLStr, AllowOverride)
                ElseIf strOperation = "A" Or strOperation = "VA" Then ''Current Approval Operation
                    RtrnArray = FnApproveTransDet(XMLStr, AllowOverride)
                ElseIf strOperation = "R" Then
                    RtrnArray = FnReject(XMLStr, AllowOverride)
                End If
            Else
                RtrnArray(0) = "0"
                RtrnArray(1) = XMLStr
            End If
            Return RtrnArray
        Catch

            Throw
        End Try
    End Function

    ''' <summary>
    ''' Saves the whole dsDep as a draft inside a transaction. An empty HDU_PK_ID inserts a new
    ''' draft keyed by strScrMnVal; otherwise the draft with that ID is updated. A "0" rolls back
    ''' with P026; anything else commits with P005.
    ''' </summary>
    Private Function FnSetDraft(ByVal strXml As String) As String()

        Try

            Dim strRtnVal(2) As String

            objXMLMsg.FuncGetXMLString(strXml, ColnEntVar, dsDep, StrErrMsg, XMLSchema)


            strConn = objBConfg.GetCnStr

            objTxn.FuncCreateConnection(strUniqueID, strConn)
            objTxn.FuncBeginTransaction(strUniqueID, TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.ReadCommitted)
            strTxnFlg = "Y"
            With objDraft

                If dsDep.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID") = "" Then
                    strRtnVal = .FnInsertDraft(strUniqueID, strMnuId, strScrMnVal, strOprBrID, "", objTdll.FnDSToXML(dsDep), strUserID, strLogDt)
                Else
                    strRtnVal = .FnUpdateDraft(strUniqueID, dsDep.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID"), "", objTdll.FnDSToXML(dsDep), strUserID, strLogDt)
                End If

            End With

            If strRtnVal(0) = "0" Then
                objTxn.FuncRollbackTransaction(strUniqueID)
                strTxnFlg = "N"
                StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P026", "Process", objTdll.FNReadResource("P026", strLang, "MSG"), "")
            Else
                objTxn.FuncCommitTransaction(strUniqueID)
                strTxnFlg = "N"
                StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P005", "Process", objTdll.FNReadResource("P005", strLang, "MSG"), "")
            End If
            strRtnVal(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsDep, StrErrMsg)

            Return strRtnVal

        Catch
            If strTxnFlg = "Y" Then objTxn.FuncRollbackTransaction(strUniqueID)
            Throw
        Finally
            objTxn.FuncCloseConnection(strUniqueID)
        End Try

    End Function

    ''' <summary>
    ''' Rejects group intInsGrp. It rejects the unauthorised entry, then the ledger entries, and
    ''' then writes history with the INT functions, whatever the product type. Only an unbroken
    ''' chain of "-1" results commits with P004; otherwise it rolls back with Err006.
    ''' </summary>
    Private Function FnReject(ByVal Xmlstr As String, ByVal AllowOverride As Boolean) As String()

        Try
            Dim strArray(2) As String



            strConn = objBConfg.GetCnStr

            objTxn.FuncCreateConnection(strUniqueID, strConn)

            objTxn.FuncBeginTransaction(strUniqueID, TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.ReadCommitted)
            strTxnFlg = "Y"

            strArray = objApprval.FnRejectTXN(strUniqueID, FnRtnXMLForApprvl)
            If strArray(0) = "-1" Then
                strArray = objDal.Func_INT_sInstLdgr_RJT(strUniqueID, strOprBrID, intInsGrp, strBusnDt, AllowOverride)
                If strArray(0) = "-1" Then

                    strArray = objDal.Func_INT_sINSInstLdgr_H(strOprBrID, intInsGrp, strBusnDt, strUniqueID)

                End If
            End If
            If strArray(0) = "-1" Then

                StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P004", "Process", objTdll.FNReadResource("P004", strLang, "MSG"), "")
                objTxn.FuncCommitTransaction(strUniqueID)
                strTxnFlg = "N"
            Else
                StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "Err006", "Error", objTdll.FNReadResource("Err006", strLang, "MSG"), "")

                objTxn.FuncRollbackTransaction(strUniqueID)
                strTxnFlg = "N"
            End If

            strArray(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsDep, StrErrMsg)

            Return strArray
        Catch

            If strTxnFlg = "Y" Then objTxn.FuncRollbackTransaction(strUniqueID)
            Throw

        Finally
            objTxn.FuncCloseConnection(strUniqueID)
        End Try


    End Function
    ''' <summary>
    ''' Routes a fetch: V, M and H go to FnFetchForEdit, and G and U go to FnFetchForHDU.
    ''' </summary>
    Private Function FnSelect(ByVal strXML As String, ByVal oprid As String, ByVal insgrpid As String) As String()

        Try

            Dim Rtnval(2) As String

            objXMLMsg.FuncGetXMLString(strXML, ColnEntVar, dsDep, StrErrMsg, XMLSchema)

            Select Case strOperation

                Case "V", "M", "H"
                    Rtnval = FnFetchForEdit(strXML, oprid, insgrpid)
                Case "G", "U"
                    Rtnval = FnFetchForHDU(strXML)

            End Select

            ' For V, M and U, the record-status call receives approval XML built from the fields
            ' as they stand after the fetch, including the reformatted business date.
            If Not strOperation = "G" And Not strOperation = "H" Then
                objBnkSys.FnReturnRecStatusTxn(strUniqueID, strLang, FnRtnXMLForApprvl, ColnEntVar, strApprove, strReject)
            End If


            Return Rtnval
        Catch
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Builds a report URL for the current entry. It returns an untyped value holding the status
    ''' array. After business-rule validation, it picks report code VCH_Int unless the BOXML option
    ''' is TCSH or BCSH. It fetches the report parameters in order, turns each into "name=value",
    ''' and stores the URL from ViewReport in TBLCONTROLDEF.URL. With an empty BOXML it returns "-1"
    ''' without a URL.
    ''' </summary>
    Private Function Fnprint(ByVal strXML As String, ByVal AllowOverride As Boolean)


        Try
            Dim strUrl As String
            Dim StrParamName() As String
            Dim i As Integer
            Dim strReportName() As String
            Dim StrRtnVal(2), RtMsgXML(3), StrBsns(2) As String
            Dim strtable() As String
            Dim strGLHeadID, strParamHead, evupdate As String
            Dim dsBsns, Ds As DataSet

            strUrl = ""
            Ds = New DataSet
            dsBsns = New DataSet
            StrRtnVal(0) = "-1"
            objXMLMsg.FuncGetXMLString(strXML, ColnEntVar, dsDep, StrErrMsg, XMLSchema)


            If Not strBsnsXML = "" Then
                dsBsns = objTdll.FnXMLToDS(strBsnsXML, "")
                strParamHead = objTdll.FnXMLInEltFrmt(dsBsns) 'Header Data ~~ If Required.
                ''~~~~~~~~~~ Set the UT connection string. Changes to be done at the later stage too.
                strConn = objBConfg.GetCnStr

                objTxn.FuncCreateConnection(strUniqueID, strConn)
                Dim dsOption As New DataSet
                ' dsOption stays empty when BOXML is blank, which leaves StrRptCode empty and
                ' leads to V245.
                If dsDep.Tables("TBLCONTROL").Rows(0).Item("BOXML") <> "" Then dsOption = objTdll.FnXMLToDS(dsDep.Tables("TBLCONTROL").Rows(0).Item("BOXML"), "")
                RtMsgXML(0) = "-1"
                ScrXmlCaption = ScrXmlCaption
                Dim Strsauthxml As String

                ' "&lt;" and "&gt;" are replaced first. The double-escaped "&amp;lt;" and
                ' "&amp;gt;" do not contain them and are replaced after, so "&amp;lt;X&amp;gt;"
                ' also ends as "<X>". The result is wrapped in MAINTAG to give it a single root.
                Strsauthxml = strXML.Replace("&lt;", "<")

                Strsauthxml = Strsauthxml.Replace("&gt;", ">")
                Strsauthxml = Strsauthxml.Replace("&amp;gt;", ">")
                Strsauthxml = Strsauthxml.Replace("&amp;lt;", "<")

                Strsauthxml = "<MAINTAG>" & Strsauthxml & "</MAINTAG>"

                ' A "-1" from validation continues to the report. Any other result makes
                ' StrRtnVal(1) the message text for the whole response.
                StrRtnVal = objBRVld.FnBrValidation(strMnuId, Strsauthxml, strOperation, strUniqueID, strLang, False, ScrXmlCaption, strLogDt, strUserID, "", "")

                If StrRtnVal(0) = "-1" Then
                    StrRptCode = ""
                    If dsOption.Tables.Count > 0 Then

                        strGLHeadID = dsOption.Tables(0).Rows(0).Item("Option")


                        ' StrRptCode is cleared for each request. For TCSH or BCSH, in any letter
                        ' case, no code is set, so V245 is reported.
                        If UCase(strGLHeadID) <> "TCSH" And UCase(strGLHeadID) <> "BCSH" Then
                            StrRptCode = "VCH_Int"
                        End If

                    End If


                    If StrRptCode <> "" Then
                        StrRtnVal = New DAL_Reports.DAL_Report().FnGetParamByOrder(strUniqueID, StrRptCode)

                        If StrRtnVal(0) = "-1" Then

                            Ds = objTdll.FnXMLToDS(StrRtnVal(1), "")

                            ReDim StrParamName(Ds.Tables(0).Rows.Count - 1)
                            ReDim strReportName(Ds.Tables(0).Rows.Count - 1)
                            ReDim strtable(Ds.Tables(0).Rows.Count - 1)
                            ' Each parameter gets its value by ParamSection. D reads a dsDep field
                            ' through FnGetFldValues, H reads an entity variable, X takes the
                            ' whole BOXML header in element form, and V uses the fixed ParamValue.
                            ' Any other section leaves the bare name.
                            For i = 0 To Ds.Tables(0).Rows.Count - 1
                                StrParamName(i) = Ds.Tables(0).Rows(i).Item("ParameterName")
                                strtable(i) = Ds.Tables(0).Rows(i).Item("ParamTblName")
                                strReportName(i) = Ds.Tables(0).Rows(i).Item("ParameterField")
                                Dim strParamSection As String
                                strParamSection = Ds.Tables(0).Rows(i).Item("ParamSection")
                                If strParamSection = "D" Then
                                    StrParamName(i) = StrParamName(i) & "=" & FnGetFldValues(dsDep, (strtable(i)), (strReportName(i)))


                                ElseIf strParamSection = "H" Then
                                    StrParamName(i) = StrParamName(i) & "=" & objBnkSysGen.FnRtnEntColValue(ColnEntVar, (strReportName(i)))
                                ElseIf strParamSection = "X" Then
                                    StrParamName(i) = StrParamName(i) & "=" & strParamHead
                                ElseIf strParamSection = "V" Then
                                    StrParamName(i) = StrParamName(i) + "=" + Ds.Tables(0).Rows(i).Item("ParamValue")

                                End If

                            Next
                            ' Closed before the report viewer runs; the Finally block closes the
                            ' same key again.
                            objTxn.FuncCloseConnection(strUniqueID)

                            StrRtnVal(0) = "-1"
                            strUrl = New OM_Reports.Report().ViewReport(strUniqueID, StrRptCode, strUserID, StrParamName)
                            dsDep.Tables("TBLCONTROLDEF").Rows(0).Item("URL") = strUrl
                            StrRtnVal(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsDep, StrErrMsg)
                        Else

                            StrRtnVal(0) = "0"
                            StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "V002", "Validation", objTdll.FNReadResource("V002", strLang, "MSG"), "")
                            StrRtnVal(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsDep, StrErrMsg)
                        End If
                    Else
                        StrRtnVal(0) = "0"
                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "V245", "Validation", objTdll.FNReadResource("V245", strLang, "MSG"), "")
                        StrRtnVal(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsDep, StrErrMsg)
                    End If


                Else
                    StrRtnVal(0) = "0"
                    StrErrMsg = StrRtnVal(1)
                End If

            End If
            StrRtnVal(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsDep, StrErrMsg)

            Return StrRtnVal

        Catch ex As Exception
            Throw
        Finally
            objTxn.FuncCloseConnection(strUniqueID)
        End Try

    End Function
    ''' <summary>
    ''' Returns the first-row value of FieldName in the table named TableName. A value that is empty
    ''' after trimming becomes the literal "Null": for example, "   " gives "Null", so a D parameter
    ''' reads "Name=Null". If no table has that name, the function returns Nothing.
    ''' </summary>
    Public Function FnGetFldValues(ByVal Ds As DataSet, ByVal TableName As String, ByVal FieldName As String) As String
        Try

            Dim strFldVal As Object
            Dim i As Integer

            For i = 0 To Ds.Tables.Count - 1
                If Ds.Tables(i).TableName = TableName Then
                    strFldVal = Ds.Tables(i).Rows(0).Item(FieldName)
                    If Len(Trim(strFldVal)) = 0 Then
                        strFldVal = "Null"
                    End If
                    Return strFldVal
                End If


            Next

        Catch ex As Exception
            Throw
        End Try

    End Function
    ''' <summary>
    ''' Loads either an unauthorised record (U) or a draft (G) into the screen. U finds the group
    ''' and operation from the unauthorised record, reads the header count and key records by
    ''' product type, fills the header, unit and SunRev values, and puts the grid XML into BOXML. G
    ''' copies values out of the stored draft XML. Any outcome other than "-1" appends V017.
    ''' </summary>
    Private Function FnFetchForHDU(ByVal strXml As String) As String()


        Try
            Dim Rstrdt As DataSet
            Dim StrtDt As String
            Dim strArray(2), DCur(2) As String
            Dim strOprId, strInsGrpId, strTxnDetXml As String
            Dim HdrCnt As Integer
            Dim strAcct As String
            '~~~~~~~~~~~~~~~~~~ State Full Scenario Data Retrieval
            ''~~~~~~~~~~~~~~~~ Managing Unauthorised Transaction

            dsApproval = New DataSet
            dsDep = New DataSet
            strConn = objBConfg.GetCnStr

            objTxn.FuncCreateConnection(strUniqueID, strConn)
            objXMLMsg.FuncGetXMLString(strXml, ColnEntVar, dsDep, StrErrMsg, XMLSchema)

            Select Case strOperation
                Case "U"
                    If strOperation = "M" Or strOperation = "U" Or strOperation = "V" Then
                        strResult = objDal.Fn_SAM_sSelOprtnPrdID(strUniqueID, dsDep.Tables("INT_tInstLdgrHdr").Rows(0).Item("OprID"), strMnuId)
                        If strResult(0) = "-1" Then
                            dsDum = objTdll.FnXMLToDS(strResult(1), "")
                        End If
                        If Not dsDum.Tables.Count = 0 Then
                            If Not dsDum.Tables(0).Rows.Count = 0 Then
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
                        strArray = objDal.Func_BRS_sSelUNAuthorisedRec(strUniqueID, strPKID)
                    Else
                        If StrPrdType = "LON" Then
                            strArray = objDal.Func_LON_sSelUNAuthorisedRec(strUniqueID, strPKID)
                        Else
                            strArray = objDal.Func_INT_sSelUNAuthorisedRec(strUniqueID, strPKID)

                        End If


                    End If


                    If strArray(0) = "-1" Then
                        dsApproval = objTdll.FnXMLToDS(strArray(1), "")

                        With dsApproval
                            If Not .Tables(0).Rows.Count = 0 Then
                                ' The unauthorised record's group and operation replace those that
                                ' came in with the screen XML.
                                dsDep.Tables(strTName).Rows(0).Item("InsGrpID") = .Tables(0).Rows(0).Item("InsGrpID")
                                dsDep.Tables(strTName).Rows(0).Item("OprID") = .Tables(0).Rows(0).Item("OprID")
                            End If

                        End With


                        '~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~  

                        With objApprval
                            strArray = .FnGETUnAuthTXN(strUniqueID, strPKID)
                        End With

                        If strArray(0) = "-1" Then
                            dsApproval = New DataSet
                            dsApproval = objTdll.FnXMLToDS(strArray(1), "")
                            With dsApproval
                                If Not .Tables(0).Rows.Count = 0 Then
                                    strOprBrID = strOprBrID
                                    stroprID = .Tables(0).Rows(0).Item("OprtnID")
                                    intInsGrp = .Tables(0).Rows(0).Item("InsGrpID")

                                    ' The business date is parsed as a Date and rewritten as
                                    ' dd-MM-yyyy before the BRS and LON queries. The INT key
                                    ' lookup uses the unauthorised record's own BusnDt instead.
                                    strBusnDt = Format(CType(strBusnDt, Date), "dd-MM-yyyy")

                                    If StrPrdType = "BRS" Then
                                        strArray = objDal.Func_BRS_sSelHdrCntForInsGrpID(strUniqueID, strOprBrID, intInsGrp, strBusnDt)
                                    Else
                                        If StrPrdType = "LON" Then
                                            strArray = objDal.Func_LON_sSelHdrCntForInsGrpID(strUniqueID, strOprBrID, intInsGrp, strBusnDt)
                                        Else
                                            strArray = objDal.Func_INT_sSelHdrCntForInsGrpID(strUniqueID, strOprBrID, intInsGrp, strBusnDt)
                                        End If

                                    End If
                                    ' An empty count leaves HdrCnt at 0.
                                    If Not strArray(1) = "" Then
                                        HdrCnt = CType(strArray(1), Integer) ''~~~Refer Header table.
                                    End If
                                    Rstrdt = New DataSet
                                    StrtDt = dsApproval.Tables(0).Rows(0).Item("BusnDt")

                                    '~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~

                                    If StrPrdType = "BRS" Then
                                        strArray = objDal.Fn_BRS_GetKeyRecs(strUniqueID, stroprID, strOprBrID, intInsGrp, strBusnDt)
                                    Else
                                        If StrPrdType = "LON" Then
                                            strArray = objDal.Fn_LON_GetKeyRecs(strUniqueID, stroprID, strOprBrID, intInsGrp, strBusnDt)
                                        Else
                                            strArray = objDal.FnGetKeyRecs(strUniqueID, stroprID, strOprBrID, intInsGrp, StrtDt)
                                        End If
                                    End If

                                    If strArray(0) = "-1" Then

                                        Rstrdt = objTdll.FnXMLToDS(strArray(1), "")
                                        dsDep.Tables(strTName).Rows(0).Item("BrID") = Rstrdt.Tables(0).Rows(0).Item("BrId")
                                        dsDep.Tables(strTName).Rows(0).Item("PrdID") = Rstrdt.Tables(0).Rows(0).Item("PrdID")
                                        dsDep.Tables(strTName).Rows(0).Item("AcctID") = Rstrdt.Tables(0).Rows(0).Item("AcctID")
                                        dsDep.Tables(strTName).Rows(0).Item("CyID") = strCyID

                                        ' For DEBON, the units, face value, sold units and unit
                                        ' value come from the first row of the approval-units
                                        ' lookup.
                                        If strMnuId = "DEBON" Then
                                            strAcct = Rstrdt.Tables(0).Rows(0).Item("AcctID")
                                            strResult = objDal.Fn_Approve_units(strUniqueID, strAcct)
                                            If strResult(0) = "-1" Then
                                                dsDum = objTdll.FnXMLToDS(strResult(1), "")
                                            End If
                                            dsDep.Tables("TBLCONTROL").Rows(0).Item("RemainUts") = dsDum.Tables(0).Rows(0).Item("NoOfUnits")
                                            dsDep.Tables("TBLCONTROL").Rows(0).Item("FaceVal") = dsDum.Tables(0).Rows(0).Item("FaceValue")
                                            dsDep.Tables("TBLCONTROL").Rows(0).Item("SoldUnt") = dsDum.Tables(0).Rows(0).Item("Unitssold")
                                            dsDep.Tables("TBLCONTROL").Rows(0).Item("UnitVal") = dsDum.Tables(0).Rows(0).Item("unitval")

                                        End If
                                        If strScrID = "US2" Then
                                            dsDep.Tables(strTName).Rows(0).Item("SunRevBrId") = Rstrdt.Tables(0).Rows(0).Item("SunRevBrId")
                                            dsDep.Tables(strTName).Rows(0).Item("SunRevBusnsDt") = Rstrdt.Tables(0).Rows(0).Item("SunRevBusnsDt")
                                            dsDep.Tables(strTName).Rows(0).Item("SunRevTxnId") = Rstrdt.Tables(0).Rows(0).Item("SunRevTxnId")
                                        End If
                                        dsDep.Tables("TBLCONTROL").Rows(0).Item("HdrCnt") = HdrCnt
                                        ' With the U tag, FnGetTxnDetForEdit skips the M or V
                                        ' block that reads its two arguments, so the values passed
                                        ' here do not affect the result.
                                        strTxnDetXml = FnGetTxnDetForEdit(strOprId, strInsGrpId)


                                    End If
                                    ' Success needs both the key records and grid XML other than
                                    ' "0"; the grid XML then becomes BOXML.
                                    If strArray(0) = "-1" AndAlso Not strTxnDetXml = "0" Then
                                        dsDep.Tables("TBLCONTROL").Rows(0).Item("BOXML") = strTxnDetXml
                                        strArray(0) = "-1"

                                    Else

                                        strArray(0) = "0"

                                    End If
                                End If

                            End With
                        End If
                    End If

                Case "G"
                    strArray = objDraft.FnGetDraft(strUniqueID, strPKID)

                    ' Entity-escaped brackets are turned back into markup before the tags are
                    ' read, in the same order as in Fnprint.
                    strArray(1) = strArray(1).Replace("&lt;", "<")
                    strArray(1) = strArray(1).Replace("&gt;", ">")
                    strArray(1) = strArray(1).Replace("&amp;gt;", ">")
                    strArray(1) = strArray(1).Replace("&amp;lt;", "<")
                    ' GetTagValue returns the inner XML of the first element with that name, or ""
                    ' when the tag is absent, so a missing field is stored as "".
                    dsDep.Tables("TBLCONTROL").Rows(0).Item("BOXML") = GetTagValue(strArray(1), "BOXML")
                    dsDep.Tables("TBLCONTROL").Rows(0).Item("HdrCnt") = GetTagValue(strArray(1), "HdrCnt")

                    dsDep.Tables(strTName).Rows(0).Item("OprID") = GetTagValue(strArray(1), "OprID")
                    dsDep.Tables(strTName).Rows(0).Item("BrID") = GetTagValue(strArray(1), "BrID")
                    dsDep.Tables(strTName).Rows(0).Item("DBrID") = GetTagValue(strArray(1), "DBrID")
                    dsDep.Tables(strTName).Rows(0).Item("PrdID") = GetTagValue(strArray(1), "PrdID")
                    dsDep.Tables(strTName).Rows(0).Item("AcctID") = GetTagValue(strArray(1), "AcctID")
                    dsDep.Tables(strTName).Rows(0).Item("DAcctID") = GetTagValue(strArray(1), "DAcctID")
                    dsDep.Tables(strTName).Rows(0).Item("InsGrpID") = GetTagValue(strArray(1), "InsGrpID")
                    dsDep.Tables(strTName).Rows(0).Item("CyID") = strCyID

                    ' Setting HDU_PK_ID makes a later NF or GF save update this draft instead of
                    ' inserting a new one.
                    dsDep.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID") = strPKID

            End Select



            If Not strArray(0) = "-1" Then
                StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "V017", "Process", objTdll.FNReadResource("V017", strLang, "MSG"), "")

            End If

            dsDep.Tables("TBLCONTROL").Rows(0).Item("Oprtn") = strOperation
            strArray(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsDep, StrErrMsg)
            Return strArray
        Catch
            ' Closes on failure; the Finally block closes the same key again.
            objTxn.FuncCloseConnection(strUniqueID)
            Throw
        Finally

            objTxn.FuncCloseConnection(strUniqueID)

        End Try

    End Function
    ''' <summary>
    ''' For M, H and V, turns FnGetTxnDetForEdit's result into a response. "2" reports V038, "0"
    ''' reports V002 with the InsGrpID caption, and "3" reports P019. Any other value is treated as
    ''' grid XML: it is stored in BOXML together with the OprID and the header count for the group,
    ''' and the response reports "-1".
    ''' </summary>
    Private Function FnFetchForEdit(ByVal strxml As String, ByVal oprid As String, ByVal insgrpid As String) As String()

        Try
            Dim HdrCnt As Integer
            Dim strArray(2) As String
            ' This local String hides the field array of the same name.
            Dim strResult As String

            Dim Msgstr As String
            Dim dsQdata As New DataSet

            strConn = objBConfg.GetCnStr

            objTxn.FuncCreateConnection(strUniqueID, strConn)
            If strOperation = "M" Or strOperation = "H" Or strOperation = "V" Then

                strResult = FnGetTxnDetForEdit(oprid, insgrpid)
                If strResult = "2" Then
                    strArray(0) = "0"
                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "V038", "Process", objTdll.FNReadResource("V038", strLang, "MSG"), "")
                ElseIf strResult = "0" Then
                    strArray(0) = "0"
                    Msgstr = objXMLMsg.FnAssgnMsgParam(objXMLMsg.FnReadCaption(ScrXmlCaption, "INT_tInstLdgrHdr", "InsGrpID"), objTdll.FNReadResource("V002", strLang, "MSG"))

                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "V002", "VALIDATION", Msgstr, "")
                ElseIf strResult = "3" Then
                    strArray(0) = "0"
                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P019", "Process", objTdll.FNReadResource("P019", strLang, "MSG"), "")

                Else
                    With objDal
                        If StrPrdType = "BRS" Then
                            strArray = .Func_BRS_sSelHdrCntForInsGrpID(strUniqueID, strOprBrID, intInsGrp, strBusnDt)
                        ElseIf StrPrdType = "LON" Then
                            strArray = .Func_LON_sSelHdrCntForInsGrpID(strUniqueID, strOprBrID, intInsGrp, strBusnDt)
                        Else
                            strArray = .Func_INT_sSelHdrCntForInsGrpID(strUniqueID, strOprBrID, intInsGrp, strBusnDt)
                        End If
                        If Not strArray(1) = "" Then
                            HdrCnt = CType(strArray(1), Integer)
                        End If

                        dsDep.Tables("INT_tInstLdgrHdr").Rows(0).Item("OprID") = stroprID
                        dsDep.Tables("TBLCONTROL").Rows(0).Item("HdrCnt") = HdrCnt
                        ' Reformatting here, after the header-count query, changes the BusnDt that
                        ' FnSelect's later FnRtnXMLForApprvl call sends.
                        strBusnDt = Format(CType(strBusnDt, Date), "dd-MM-yyyy")

                        dsDep.Tables("TBLCONTROL").Rows(0).Item("BOXML") = strResult
                        If strResult = "0" Then
                            strArray(0) = "0"
                        ElseIf strResult = "2" Then

                            strArray(0) = "-1"
                        Else

                            strArray(0) = "-1"
                        End If
                    End With

                End If


            End If

            dsDep.Tables("TBLCONTROL").Rows(0).Item("Oprtn") = strOperation

            strArray(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsDep, StrErrMsg)

            Return strArray
        Catch
            objTxn.FuncCloseConnection(strUniqueID)
            Throw
        Finally
            objTxn.FuncCloseConnection(strUniqueID)
        End Try
    End Function
    ''' <summary>
    ''' Builds a one-row HeaderDetail XML from the current fields: ScrID is the menu ID, then
    ''' OprtnID, BrID, InsGrpID, BusnDt, TxnSrc "INTACCTS", CrtdDt (the log date) and CrtdBy (the
    ''' user); SetlmntID and UIMapID are empty. It is rebuilt on every call. For example, in
    ''' FnInsertTransDet the approval check sends the incoming group, while FnInsertUnauthTxn,
    ''' called after posting, sends the new intInsGrp.
    ''' </summary>
    Private Function FnRtnXMLForApprvl() As String

        Try

            Dim dRow As DataRow
            Dim strcol As DataColumnCollection
            Dim StRVal() As String
            dsApproval = New DataSet
            StRVal = New String(2) {}
            With dsApproval
                '~~~~~~~~~~~~~~~~~~~ Rename the Dataset with Root tag value for the XML content
                .DataSetName = "DETAIL"
                '~~~~~~~~~~~~~~~~~~~ Add a table to the templatec dataset
                .Tables.Add("Table")
                strcol = .Tables(0).Columns
                .Tables(0).TableName = "HeaderDetail"
            End With
            '~~~~~~~~~~~~~~~~~~~ Add columns to the table

            With strcol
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

            dRow = dsApproval.Tables(0).NewRow
            dsApproval.Tables(0).Rows.Add(dRow)
            ' The DataSet name ends as NewDataSet, replacing the DETAIL set above, before
            ' serialization.
            dsApproval.DataSetName = "NewDataSet"

            '~~~~~~~~~~~~~~~~~~~ Assign Source Screen Details ~~~~~~~~~
            With dsApproval.Tables(0).Rows(0)
                .Item("ScrID") = strMnuId '~~~ Base Screen ID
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
            Return objTdll.FnDSToXML(dsApproval)
        Catch
            Throw
        End Try

    End Function
    ''' <summary>
    ''' Loads Str as XML with no resolver, so external references are not fetched, and returns the
    ''' inner XML of the first element named TagName. For example,
    ''' "&lt;R&gt;&lt;A&gt;1&lt;/A&gt;&lt;/R&gt;" with "A" gives "1". A missing tag gives "", and
    ''' malformed XML throws.
    ''' </summary>
    Private Function GetTagValue(ByVal Str As String, ByVal TagName As String) As String
        Try
            Dim XMLdoc As New XmlDocument
            XMLdoc.XmlResolver = Nothing
            XMLdoc.LoadXml(Str)

            Dim rows As XmlNodeList
            rows = XMLdoc.GetElementsByTagName(TagName)
            If rows.Count > 0 Then
                Return rows(0).InnerXml
            Else
                Return ""
            End If

        Catch ex As Exception
            Throw
        End Try
    End Function


    Private Function FnBusnRuleValdn()

        Try

        Catch
            Throw
        End Try
    End Function

End Class
End Namespace
