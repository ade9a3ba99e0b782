' Serves an instrument-ledger transaction screen: the main entries load the screen XML into the
' shared dataset dsDep and entity collection ColnEntVar, dispatch on the operation tag to fetch,
' draft, post, update, approve, reject, delete or print, and return a string array whose element 0
' is "-1" on success or "0" otherwise and whose element 1 is the rebuilt screen XML with messages.
' FnAsgnXMLToStrVar fills the fields the private helpers read, so it runs first. Write paths open
' a serializable transaction on the connection keyed by strUniqueID and commit or roll back by
' that status. Working state lives in fields, so calls on one instance overwrite each other's.
Imports WELNONO.INTACCTS.BL
Imports WELNONO.INTACCTS.DAL
Imports WELNONO.Utilities
Imports WELNONOFRW.FRW.TTDeveloper
Imports WELNONOFRW.FRW.TTXMLMessage
Namespace INTACCTS.OM
Public Class OM_AcctTransaction1

    ''' <summary>
    ''' Created with user overrides enabled; FnGetTxnDetForEdit passes it to Convert.ToString for
    ''' the instrument, value and availability dates, so the grid's date text follows this culture's
    ''' format instead of the server's current culture.
    ''' </summary>
    Dim cul As System.Globalization.CultureInfo = New System.Globalization.CultureInfo("hi-IN", True)

    ''' <summary>
    ''' Set from the Approve and Reject columns of the last fetched ledger row, or forced to "N"/"Y"
    ''' for particular fetch outcomes, and handed by FnSelect to FnReturnRecStatusTxn together with
    ''' the approval XML.
    ''' </summary>
    Dim strApprove As String
    Dim strReject As String

    ''' <summary>
    ''' Holds the validation rows (ERRORNO, CTRL, VALUE) parsed from a failed DAL check; each row
    ''' becomes one message in strerrmsg.
    ''' </summary>
    Dim DsVald As DataSet
    Dim dsGLHd As DataSet
    Dim dsDum As DataSet
    Dim dsDep As DataSet
    ''' <summary>
    ''' Loaded with unauthorized-record data in FnFetchForHDU and rebuilt from scratch by every
    ''' FnRtnXMLForApprvl call, so its contents last only until the next approval XML is built.
    ''' </summary>
    Dim dsApproval As DataSet

    Dim dsHdrUnqDet As DataSet
    ''' <summary>
    ''' Grid rows built by FnGetTxnDetForEdit, in the column layout created by FnInitResultDS.
    ''' </summary>
    Dim dsResult As DataSet
    ''' <summary>
    ''' Receives the operation options in FnInitResultDS; FnAsgnXMLToStrVar resets it to an empty
    ''' dataset on each parse.
    ''' </summary>
    Dim dsHdrDet As DataSet
    Dim objthedll As New WELNONOFRW.FRW.TTDeveloper.StrManip

    ''' <summary>
    ''' Entity values (session and screen settings such as evMnuId, evUsrId, evBusnsDt) filled by
    ''' FuncGetXMLString and written back by FuncSetXMLString; FnRtnEntColValue and
    ''' FnChngEntColValues read and change single keys.
    ''' </summary>
    Dim ColnEntVar() As Collection
    ''' <summary>
    ''' Operation tag read from evOprtnTag; every dispatcher in the class branches on it, and
    ''' FnFetchFrmDB rewrites "N" to "M" when the record comes from an IDH fetch.
    ''' </summary>
    Dim strOperation As String
    Dim colParam As Collection
    Dim strMnuId As String
    ''' <summary>
    ''' Taken from TBLCONTROLDEF.HDU_PK_ID; it keys draft deletion and lookup and the
    ''' unauthorized-record reads in FnFetchForHDU.
    ''' </summary>
    Dim strPKID As String
    ''' <summary>
    ''' Pipe-joined key of the header row built by FnAsgnXMLToStrVar; for example OprID O1, BrID B1,
    ''' PrdID P1, AcctID A1 and business date D give "O1|B1|P1|A1|D". FnSetDraft stores new drafts
    ''' under it.
    ''' </summary>
    Dim strScrMnVal As String
    Dim strScrKeyVal As String
    Dim strOprBrID As String

    Dim strScrChangXML As String
    Dim strMode As String
    Dim strCrtdBy As String
    Dim strCrtdDt As String
    Dim strBusnDt As String
    Dim strVchEntry As String
    ''' <summary>
    ''' Shared loop counter: FnCallFrmUIEvent, FnInsertTransDet, FnUpdateTransDet and
    ''' FnGetTxnDetForEdit all loop on this field rather than on a local variable.
    ''' </summary>
    Dim inti As Int32
    Dim intj As Int32
    Dim strCyID As String
    Dim strVchNo As String
    Dim strVchType As String
    Dim strTxnID As String
    ''' <summary>
    ''' Copied from TBLCONTROL.CHKForIDH. "Y" makes FnFetchFrmDB treat a new request as a modify,
    ''' keeps the incoming InsGrpID in FnInsertTransDet, and makes FnUpdateTransDet insert ledger
    ''' entries and an unauthorized record instead of updating.
    ''' </summary>
    Dim strIDHFetch As String
    Dim strFASTxnID As String
    Dim strFASID() As String
    ''' <summary>
    ''' Copied from TBLCONTROL.BOXML. When it is empty, FnInsertTransDet, FnUpdateTransDet and
    ''' Fnprint skip all database work.
    ''' </summary>
    Dim strBsnsXML As String
    Dim strDelXml As String
    Dim strBrID As String
    Dim strGLHeadXML As String
    Dim stroprID As String
    Dim strPrdID As String
    Dim strAcctID As String
    ''' <summary>
    ''' Instrument group id: read from the header InsGrpID by FnAsgnXMLToStrVar and replaced by the
    ''' group returned from ledger posting; it keys the history, rejection, share-entry and approval
    ''' records.
    ''' </summary>
    Dim intInsGrp As Int32
    Dim strsetlmntID As String
    Dim strHdrPK As String
    Dim strJVNo As String
    Dim XMLSchema As String
    Dim ScrCaptnSchema As String
    ''' <summary>
    ''' Message accumulator: an ERRMSG element to which FuncAppendMessage adds entries;
    ''' FuncSetXMLString embeds it in the returned screen XML.
    ''' </summary>
    Dim strerrmsg As Object = "<ERRMSG></ERRMSG>"
    Dim strResult() As String
    Dim strUserID As String
    Dim strLogDt As String
    ''' <summary>
    ''' Menu id, user id and log timestamp concatenated; it names the connection and transaction
    ''' that every DAL call in a request shares, so all calls of one request must use the same
    ''' value.
    ''' </summary>
    Dim strUniqueID As String
    Dim strConn As String
    Dim strLinkID As String
    Dim strScrID As String
    Dim strMsgID As String
    Dim strLang As String
    ''' <summary>
    ''' "Y" while a transaction is open; the Catch blocks roll back only when it is "Y", so it is
    ''' reset to "N" once a commit or rollback has already run.
    ''' </summary>
    Dim strTxnFlg As String
    Dim strSendToEdit As String
    ''' <summary>
    ''' Set from FnChkApprvTXN: a "0" result gives "Y", which in FnInsertTransDet writes history
    ''' directly; any other result gives "N", which there records an unauthorized transaction
    ''' instead.
    ''' </summary>
    Dim strAppTag As String 'Flag to tag whether approval needed or not
    Dim strOprtnType As String
    ''' <summary>
    ''' Product type returned by Fn_SAM_sSelPrdType for the header product; "INT", "BRS" and "LON"
    ''' select different DAL and posting routines.
    ''' </summary>
    Dim StrPrdType As String
    Dim strMsgs As String
    Dim strTName As String
    ''' <summary>
    ''' Both hold Apprptn XML and are mirrored into TBLCONTROL PendingApp and ActualApp by the
    ''' appropriation helpers.
    ''' </summary>
    Dim strPendingApp As String            'to display appropriation
    Dim strActualApp As String             'to display appropriation
    Private _ParentMnuId As String
    Private _ParentScrId As String
    Private _ParentXML As String

    Dim StrtblNm As String
    Dim StrFldNm As String
    Dim strerrmsg1 As String
    Dim StrMsgParam As String
    Dim StrRptCode As String

    Dim objWELNONOGEN As New WELNONO.WELNONOGEN.clsWELNONOGEN
    Dim StrLclRet(2) As String
    ''' <summary>
    ''' Receives the insert, update, approve and delete ledger-entry calls; its ScrXmlCaption is set
    ''' before each posting so its messages use the screen captions.
    ''' </summary>
    Dim ObjILP As New clsInstLdgrPosting


    Dim objBL As New BL_AcctTransaction
    Dim objDal As New DAL_AcctTransaction1
    Dim objDraft As New WELNONOFRW.FRW.TTDraft.DAL_Draft
    Dim objTdll As New WELNONOFRW.FRW.TTDeveloper.StrManip
    ''' <summary>
    ''' Connection and transaction manager; every call passes strUniqueID to pick the connection
    ''' opened for the current request.
    ''' </summary>
    Dim objTxn As New TTDataAccess.FRW.TTDataAccess.DAComCon

    Dim objXMLMsg As New WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage
    Dim objseq As New WELNONOFRW.FRW.TTSeqCreator.DAComCon_SeqCreator
    Dim objBConfg As New WELNONOFRW.FRW.CBS_Config.CBS_Config
    ''' <summary>
    ''' Used for the FnChkApprvTXN, FnApproveTXN, FnRejectTXN, FnInsertUnauthTxn, FnGETUnAuthTXN and
    ''' FnDeleteUnAuthTXN calls, each given the XML from FnRtnXMLForApprvl or the record's PK id.
    ''' </summary>
    Dim objApprval As New WELNONOFRW.FRW.TTUnAuthorized.TTUnAuthorized

    Dim objDmdChrg As New clsDmdChrgCalc
    Dim ObjIntCalc As New clsIRC_IntRoutine

    Dim objBRVld As New WELNONO.BRValidation.ClsBRValidation

    Dim objBLCom As New clsBLBusnValidation
    Dim objDALCom As New clsDALBusnValidation
    Dim objBsnscmp As New clsBusnsOprtnComp
    Dim objBnkSys As New WELNONO.DAL_WELNONO.clsWELNONO
    Dim objBnkSysGen As New WELNONO.WELNONOGEN.clsWELNONOGEN
    Dim objVchEntry As New WELNONO.FAS.clsDAL_VoucherEntry
    Dim ObjApprptn As New WELNONO.DALAppropriation.clsDALAppropriation

    ''' <summary>
    ''' Schema passed to every FuncGetXMLString parse; it must be set before any entry method runs.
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
    ''' Caption schema used to turn table and field names into screen captions in messages, and
    ''' handed to ObjILP before posting.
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
    ''' Loads data for a screen open. "N" checks the operation with Fn_SAM_sCHKOperation, sets up a
    ''' blank header (business date, branch, currency, product looked up for the operation) and
    ''' focuses the account field; "V", "U", "M", "H" and "G" go through FnSelect. Any other tag
    ''' returns element 0 as Nothing. The XML is parsed twice: the first parse fills ColnEntVar and
    ''' the second, in FnAsgnXMLToStrVar, replaces dsDep and sets the fields.
    ''' </summary>
    Public Function FnFetchFrmDB(ByVal strXml As String, ByVal AllowOverride As Boolean) As String()
        Try
            ' Three slots: 0 holds the status, 1 the returned XML.
            Dim StrLclRet(2) As String : dsDep = New DataSet : strTxnFlg = ""

            objXMLMsg.FuncGetXMLString(strXml, ColnEntVar, dsDep, strerrmsg, XMLSchema)

            FnAsgnXMLToStrVar(strXml, ColnEntVar, dsDep)
            ' An IDH fetch of an existing record is loaded as a modify, so it follows the select
            ' path below instead of getting a blank header.
            If strIDHFetch = "Y" And strOperation = "N" Then
                strOperation = "M"
            End If
            Select Case strOperation
                Case "N"
                    strConn = objBConfg.GetCnStr
                    objTxn.FuncCreateConnection(strUniqueID, strConn)
                    strTxnFlg = "Y"
                    objBnkSysGen.FnChngEntColValues(ColnEntVar, "evTaskName", "HideKeyFlds")
                    ' Only a "-1" result continues to the blank-header setup; anything else
                    ' returns "0" with message V031 against the OprID caption.
                    strResult = objDALCom.Fn_SAM_sCHKOperation(strUniqueID, strMnuId, strOprBrID, stroprID)
                    If strResult(0) = "-1" Then
                        dsDum = New DataSet
                        ' Looks up the product and its ShowApprop flag for the operation and menu;
                        ' the result is parsed only on "-1", otherwise dsDum stays empty and the
                        ' Else branch below clears PrdID and AppropReq.
                        strResult = objDal.Fn_SAM_sSelOprtnPrdID(strUniqueID, CType((dsDep.Tables("INT_tInstLdgrHdr").Rows(0)).Item("OprID"), String), strMnuId)

                        If strResult(0) = "-1" Then dsDum = objTdll.FnXMLToDS(strResult(1), "")

                        ' A new entry from this path starts at instrument group 1.
                        dsDep.Tables(strTName).Rows(0)("InsGrpID") = 1
                        objBnkSysGen.FnChngEntColValues(ColnEntVar, "EVRECSTATUS", "")

                        dsDep.Tables("TBLCONTROL").Rows(0)("Oprtn") = strOperation
                        dsDep.Tables("INT_tInstLdgrHdr").Rows(0)("BusnDt") = strBusnDt
                        dsDep.Tables("INT_tInstLdgrHdr").Rows(0)("BrID") = strOprBrID
                        dsDep.Tables("INT_tInstLdgrHdr").Rows(0)("CyID") = strCyID
                        ' Queues a UI task that focuses the account field; no flags are passed, so
                        ' ENABLE, VISIBLE and the others go out empty.
                        FnTaskGroup(dsDep, "TXTAcctID", , , , , , "TXTAcctID")

                        ' A table with zero rows matches neither branch, so PrdID and AppropReq
                        ' keep whatever the screen sent.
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
                        StrLclRet(0) = "-1"
                    Else
                        StrLclRet(0) = "0"
                        Dim strxml_2 As String = objXMLMsg.FnGetMsg("V031", strLang, "OprID", "DEP_tInstLdgrHdr", ScrXmlCaption)
                        strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "V031", "VALIDATION", strxml_2, "")
                    End If

                Case "V", "U", "M", "H", "G"

                    ' FnSelect reparses the XML and may replace dsDep; a non-"0" result sets the
                    ' DynTlBrChange instruction and is normalised to "-1", while "0" keeps its
                    ' message.
                    StrLclRet = FnSelect(strXml)
                    If Not StrLclRet(0) = "0" Then
                        dsDep.Tables("TBLCONTROLDEF").Rows(0)("DynTlBrChange") = "P|Y:D|Y"
                        StrLclRet(0) = "-1"
                    End If


            End Select

            ' Built from dsDep as it stands after the branch ran, so changes made by the select
            ' helpers reach the screen.
            StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsDep, strerrmsg)

            Return StrLclRet
        Catch ex As Exception
            Throw
        Finally
            ' Runs for every branch, including the select ones whose helpers already closed their
            ' own connection.
            objTxn.FuncCloseConnection(strUniqueID)
        End Try

    End Function
    ''' <summary>
    ''' Writes one UI instruction row in TBLOMTASK for control CtlID: each flag left out is written
    ''' as an empty string, and FocusToCtlID names the control to focus. By default the last
    ''' existing row is overwritten; IsNewDataRow appends a row first. With an empty table and
    ''' IsNewDataRow True, CurrTaskRow becomes -1 + 1 = 0 and a row is added; with an empty table
    ''' and IsNewDataRow False the index stays -1 and the write throws. Returns no value.
    ''' </summary>
    Public Function FnTaskGroup(ByRef dsTask As DataSet, ByVal CtlID As String, Optional ByVal yRnEnable As Char = Nothing, Optional ByVal yRnVisible As Char = Nothing, Optional ByVal yRnReadOnly As Char = Nothing, Optional ByVal yRnRowHide As Char = Nothing, Optional ByVal yRnClearCtl As Char = Nothing, Optional ByVal FocusToCtlID As String = Nothing, Optional ByVal IsNewDataRow As Boolean = False)
        Try
            Dim CurrTaskRow As Int32
            CurrTaskRow = dsTask.Tables("TBLOMTASK").Rows.Count - 1
            Dim dr As DataRow
            If IsNewDataRow = True Then
                CurrTaskRow = CurrTaskRow + 1
                ' Adds a row only when the target index is past the end of the table.
                If dsTask.Tables("TBLOMTASK").Rows.Count <= CurrTaskRow Then
                    dr = dsTask.Tables("TBLOMTASK").NewRow()
                    dsTask.Tables("TBLOMTASK").Rows.Add(dr)
                End If
            End If
            dsTask.Tables("TBLOMTASK").Rows(CurrTaskRow).Item("CTLID") = CtlID
            ' An omitted Char parameter is Nothing, the zero character, so passing Chr(0)
            ' explicitly also writes an empty flag.
            If yRnEnable <> Nothing Then
                dsTask.Tables("TBLOMTASK").Rows(CurrTaskRow).Item("ENABLE") = yRnEnable
            Else
                dsTask.Tables("TBLOMTASK").Rows(CurrTaskRow).Item("ENABLE") = ""
            End If

            If yRnVisible <> Nothing Then
                dsTask.Tables("TBLOMTASK").Rows(CurrTaskRow).Item("VISIBLE") = yRnVisible
            Else
                dsTask.Tables("TBLOMTASK").Rows(CurrTaskRow).Item("VISIBLE") = ""
            End If

            If yRnReadOnly <> Nothing Then
                dsTask.Tables("TBLOMTASK").Rows(CurrTaskRow).Item("READONLY") = yRnReadOnly
            Else
                dsTask.Tables("TBLOMTASK").Rows(CurrTaskRow).Item("READONLY") = ""
            End If

            If yRnRowHide <> Nothing Then
                dsTask.Tables("TBLOMTASK").Rows(CurrTaskRow).Item("ROWHIDE") = yRnRowHide
            Else
                dsTask.Tables("TBLOMTASK").Rows(CurrTaskRow).Item("ROWHIDE") = ""
            End If

            If yRnClearCtl <> Nothing Then
                dsTask.Tables("TBLOMTASK").Rows(CurrTaskRow).Item("CLEARCTL") = yRnClearCtl
            Else
                dsTask.Tables("TBLOMTASK").Rows(CurrTaskRow).Item("CLEARCTL") = ""
            End If

            ' String comparison with Nothing treats Nothing and "" alike, so an empty FocusToCtlID
            ' also writes an empty focus target.
            If FocusToCtlID <> Nothing Then
                dsTask.Tables("TBLOMTASK").Rows(CurrTaskRow).Item("FOCUSTOCTRL") = FocusToCtlID
            Else
                dsTask.Tables("TBLOMTASK").Rows(CurrTaskRow).Item("FOCUSTOCTRL") = ""
            End If

        Catch
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Save dispatcher: parses the XML into dsDep and the fields, then routes confirm tags to
    ''' FnConfirm, NF and GF to FnSetDraft, VR to FnReject and P to Fnprint. A tag not listed
    ''' returns a three-slot array of Nothing. FnReject reads dsDep without reparsing, so it depends
    ''' on the parse done here.
    ''' </summary>
    Public Function FnSetToDB(ByVal strXml As String, ByVal AllowOverride As Boolean) As String()
        Try
            Dim StrLclRet(2) As String

            ' strXml is ByRef in FnAsgnXMLToStrVar, so after this call it carries TxnSrc "M", and
            ' that is the text the helpers below receive.
            FnAsgnXMLToStrVar(strXml, ColnEntVar, dsDep)

            Select Case strOperation

                Case "NC", "MC", "GC", "VA", "A", "R"

                    StrLclRet = FnConfirm(strXml, AllowOverride)

                Case "NF", "GF"
                    StrLclRet = FnSetDraft(strXml)


                Case "VR"

                    StrLclRet = FnReject(strXml, AllowOverride)
                Case "P"
                    StrLclRet = Fnprint(strXml, AllowOverride)


            End Select

            Return StrLclRet
        Catch
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Deletes a posted entry in two round trips. With AllowOverride False it only returns "0" and
    ''' a yes/no prompt; the screen calls again with True to delete. The delete removes the ledger
    ''' entry through ObjILP, then for PSH the buying entry and for SHCLO and SHDIV the selling
    ''' entry, commits when the final step returns "-1" and otherwise rolls back with the ledger
    ''' delete's code as the message.
    ''' </summary>
    Public Function FnDeleteFrmDB(ByVal strXml As String, Optional ByVal AllowOverride As Boolean = False) As String()

        Dim StrDele() As String
        Dim StrAccType As String
        Dim StrBrnchID As String
        Dim StrPrdtId As String
        Dim StrDelAcctId As String
        Dim StrInsGrpId As String
        Dim StrDelRet() As String
        Dim StrLclRet(2) As String

        Try

            StrDele = New String(2) {}
            FnAsgnXMLToStrVar(strXml, ColnEntVar, dsDep)
            ' These header columns must exist and hold strings; the values key the share-entry
            ' deletes.
            StrBrnchID = (dsDep.Tables("INT_tInstLdgrHdr").Rows(0).Item("BrID"))
            StrPrdtId = (dsDep.Tables("INT_tInstLdgrHdr").Rows(0).Item("PrdID"))
            StrDelAcctId = (dsDep.Tables("INT_tInstLdgrHdr").Rows(0).Item("AcctID"))
            StrInsGrpId = (dsDep.Tables("INT_tInstLdgrHdr").Rows(0).Item("insgrpid"))
            stroprID = (dsDep.Tables("INT_tInstLdgrHdr").Rows(0).Item("Oprid"))

            strConn = objBConfg.GetCnStr()
            objTxn.FuncCreateConnection(strUniqueID, strConn)
            ' The transaction is begun before the prompt check, so the prompt round trip also
            ' opens one; the Finally block closes the connection either way.
            objTxn.FuncBeginTransaction(strUniqueID, TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.Serializable)
            strTxnFlg = "Y"

            If AllowOverride = False Then

                ' Appends the prompt, then reopens the ERRMSG element to add a MSGBOXSET with
                ' yes/no buttons and No as default, so "<ERRMSG><M/></ERRMSG>" becomes
                ' "<ERRMSG><M/><MSGBOXSET>...</MSGBOXSET></ERRMSG>".
                strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P002", "Process", "Do You Want to delete", "")
                strerrmsg = Replace(strerrmsg, "</ERRMSG>", "")
                strerrmsg = strerrmsg & "<MSGBOXSET><BTNTYPE>yesno</BTNTYPE><DEFFOCUS>no</DEFFOCUS><DEFEVENT>no</DEFEVENT></MSGBOXSET></ERRMSG>"

                StrLclRet(0) = "0"
                StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsDep, strerrmsg)
                Return StrLclRet
            End If

            ' The account type is the first cell of the first table returned by
            ' Fn_INT_sSelAcctType; an empty result throws here.
            StrAccType = CType(objTdll.FnXMLToDS((objDal.Fn_INT_sSelAcctType(strUniqueID, StrBrnchID, StrPrdtId, StrDelAcctId))(1), "").Tables(0).Rows(0)(0), String)
            ' The trailing "Y" is passed through to the ledger delete; its result status decides
            ' whether the share-entry deletes run.
            StrDele = ObjILP.FnDeleteInstLdgrEntry(strUniqueID, strOprBrID, strBusnDt, intInsGrp, StrAccType, "Y")

            StrDelRet = New String(2) {}
            ' If the ledger delete fails, StrDelRet stays a fresh array whose element 0 is
            ' Nothing, which is not "-1", so the transaction is rolled back.
            If StrDele(0) = "-1" Then

                If strMnuId = "PSH" Then
                    StrDelRet = objDal.Func_INV_sBuyingEntry1DEL(StrDelAcctId, StrPrdtId, StrBrnchID, StrInsGrpId, stroprID, strBusnDt, strUniqueID)
                ElseIf strMnuId = "SHCLO" Or strMnuId = "SHDIV" Then
                    StrDelRet = objDal.Func_INV_sSellingEntry1DEL(StrDelAcctId, StrPrdtId, StrBrnchID, StrInsGrpId, stroprID, strBusnDt, strUniqueID)
                Else
                    StrDelRet = StrDele
                End If
            End If

            If StrDelRet(0) = "-1" Then

                objTxn.FuncCommitTransaction(strUniqueID)

                StrLclRet(0) = "-1"
                strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P002", "Process", objTdll.FNReadResource("P002", strLang, "MSG"), "")

            Else
                objTxn.FuncRollbackTransaction(strUniqueID)
                StrLclRet(0) = "0"
                ' The failure message uses StrDele(1) as both message code and resource key, even
                ' when a share-entry delete was the step that failed.
                strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, StrDele(1), "Process", objTdll.FNReadResource(StrDele(1), strLang, "MSG"), "")
            End If

            StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsDep, strerrmsg)


            Return StrLclRet
        Catch
            If strTxnFlg = "Y" Then
                objTxn.FuncRollbackTransaction(strUniqueID)
            End If
            Throw

        Finally
            objTxn.FuncCloseConnection(strUniqueID)
        End Try

    End Function

    Public Function FnRtnListItem(ByVal strPurpose As String, ByVal strxml As String) As String
        Try

            Dim CollParam As New Collection
            Dim CollValueParam As Collection
            CollValueParam = New Collection
            dsDep = New DataSet
            objXMLMsg.FuncGetXMLString(strxml, ColnEntVar, dsDep, strerrmsg, XMLSchema)

            strUserID = objBnkSysGen.FnRtnEntColValue(ColnEntVar, "evUsrId")
            strMnuId = objBnkSysGen.FnRtnEntColValue(ColnEntVar, "evMnuId")
            strLogDt = objBnkSysGen.FnRtnEntColValue(ColnEntVar, "evDateTime")
            strUniqueID = strMnuId & strUserID & strLogDt
            Select Case strPurpose
                Case "BSOPR"
                    ' Values and names are added in the same order, so position n of one
                    ' collection matches position n of the other.
                    CollValueParam.Add(objBnkSysGen.FnRtnEntColValue(ColnEntVar, "EVMNUID"))
                    CollValueParam.Add(objBnkSysGen.FnRtnEntColValue(ColnEntVar, "EVBRID"))
                    CollValueParam.Add("")
                    CollParam.Add("@p_MnuID")
                    CollParam.Add("@p_BrID")
                    CollParam.Add("@p_OprID")

                Case "CY"

            End Select

            objBnkSys.FuncInitComp()
            dsDep = objBnkSys.FnRtnListItem(strUniqueID, strPurpose, CollValueParam, CollParam)


            Return objTdll.FnDSToXML(dsDep)

        Catch
            Throw
        End Try

    End Function
    ''' <summary>
    ''' Seeds a new page: clears the record status, fills header business date, branch and currency
    ''' and control OprBrID and ScrID from the session entity values, and for screen US2 also
    ''' defaults SunRevBrId to the login branch. It always returns "-1" with the rebuilt XML.
    ''' </summary>
    Public Function FnInitPage(ByVal strXml As String, ByVal AllowOverride As Boolean) As String()
        Try
            Dim StrLclRet(2) As String
            dsDep = New DataSet
            objXMLMsg.FuncGetXMLString(strXml, ColnEntVar, dsDep, strerrmsg, XMLSchema)
            strMnuId = objBnkSysGen.FnRtnEntColValue(ColnEntVar, "evMnuId")

            objBnkSysGen.FnChngEntColValues(ColnEntVar, "EVRECSTATUS", "")
            dsDep.Tables("INT_tInstLdgrHdr").Rows(0).Item("BusnDt") = objBnkSysGen.FnRtnEntColValue(ColnEntVar, "evBusnsDt")
            dsDep.Tables("INT_tInstLdgrHdr").Rows(0).Item("BrID") = objBnkSysGen.FnRtnEntColValue(ColnEntVar, "evBrId")
            dsDep.Tables("INT_tInstLdgrHdr").Rows(0).Item("CyID") = objBnkSysGen.FnRtnEntColValue(ColnEntVar, "EVBRCYID")
            dsDep.Tables("TBLCONTROL").Rows(0).Item("OprBrID") = objBnkSysGen.FnRtnEntColValue(ColnEntVar, "evBrId")
            dsDep.Tables("TBLCONTROL").Rows(0).Item("ScrID") = objBnkSysGen.FnRtnEntColValue(ColnEntVar, "evScrId")
            If dsDep.Tables("TBLCONTROL").Rows(0)("ScrID") = "US2" Then
                dsDep.Tables("INT_tInstLdgrHdr").Rows(0).Item("SunRevBrId") = objBnkSysGen.FnRtnEntColValue(ColnEntVar, "evBrId")
            End If

            StrLclRet(0) = "-1"
            StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsDep, strerrmsg)
            Return StrLclRet
        Catch
            Throw
        End Try
    End Function


    ''' <summary>
    ''' Handles a control event. Only TXTAcctID with a non-empty account does work: it validates the
    ''' account by product type, fills branch and account descriptions, fetches an automatic Buyid
    ''' for share-capital operations, then loads appropriation data with FnFetchAppropDet.
    ''' Validation or appropriation failure returns "0", clears the account and refocuses it;
    ''' success, or any other control, just refocuses TXTAcctID.
    ''' </summary>
    Public Function FnCallFrmUIEvent(ByVal strXml As String, ByVal CtrlID As String, ByVal EventName As String, ByVal AllowOverride As Boolean) As String()

        Dim strGrpID As String

        Dim strLclOprID As String

        Dim DsPrd As DataSet

        Try
            Dim strLclLogDt As String
            Dim strLclScrID As String
            Dim strErr As String
            Dim StrLclRet(2) As String
            Dim StrDescRet() As String

            StrDescRet = New String(2) {}
            DsPrd = New DataSet
            dsDep = New DataSet

            ' Starting at "-1" means a product type other than INT or BRS, which runs neither
            ' validator below, is treated as valid.
            StrLclRet(0) = "-1"
            objXMLMsg.FuncGetXMLString(strXml, ColnEntVar, dsDep, strerrmsg, XMLSchema)
            FnAsgnXMLToStrVar(strXml, ColnEntVar, dsDep)

            strMnuId = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evMnuId")
            strCrtdBy = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evUsrId")
            strCrtdDt = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evLogDt")
            strLclLogDt = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evDateTime")
            strUniqueID = strMnuId & strCrtdBy & strLclLogDt

            strLclScrID = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evScrId")
            ' Copied into fields; an empty strAcctID skips the whole validation branch below.
            strAcctID = CType(dsDep.Tables("INT_tInstLdgrHdr").Rows(0).Item("AcctID"), String)
            strBrID = CType(dsDep.Tables("INT_tInstLdgrHdr").Rows(0).Item("BrID"), String)
            strPrdID = CType(dsDep.Tables("INT_tInstLdgrHdr").Rows(0).Item("PrdID"), String)
            strLclOprID = CType(dsDep.Tables("INT_tInstLdgrHdr").Rows(0).Item("OprID"), String)

            strConn = objBConfg.GetCnStr()
            objTxn.FuncCreateConnection(strUniqueID, strConn)
            strGrpID = objDal.FnFetchGroupID(strUniqueID, strLclScrID)

            strConn = objBConfg.GetCnStr()
            objTxn.FuncCreateConnection(strUniqueID, strConn)

            If CtrlID = "TXTAcctID" And strAcctID <> "" Then
                strConn = objBConfg.GetCnStr()
                objTxn.FuncCreateConnection(strUniqueID, strConn)


                strOprtnType = objDal.Fn_SAM_sSelOprtnType(strUniqueID, CType(dsDep.Tables("INT_tInstLdgrHdr").Rows(0)("OprID"), String))        'to get the operation type (buy or sell)
                StrPrdType = objDal.Fn_SAM_sSelPrdType(strUniqueID, CType(dsDep.Tables("INT_tInstLdgrHdr").Rows(0)("PrdID"), String))

                ' INT products go through Fn_INT_sValdAcctStat with the operation id, BRS products
                ' through Fn_SAM_sValdnAcctStatus without it; both return "-1" on success and
                ' validation rows in element 1 otherwise.
                If StrPrdType = "INT" Then
                    StrLclRet = objDal.Fn_INT_sValdAcctStat(strUniqueID, CType(dsDep.Tables("INT_tInstLdgrHdr").Rows(0).Item("OprID"), String), CType(dsDep.Tables("INT_tInstLdgrHdr").Rows(0).Item("BrID"), String), CType(dsDep.Tables("INT_tInstLdgrHdr").Rows(0).Item("PrdID"), String), CType(dsDep.Tables("INT_tInstLdgrHdr").Rows(0).Item("AcctID"), String), strMnuId, strOprBrID)
                ElseIf StrPrdType = "BRS" Then
                    StrLclRet = objDALCom.Fn_SAM_sValdnAcctStatus(strUniqueID, CType(dsDep.Tables("INT_tInstLdgrHdr").Rows(0).Item("BrID"), String), CType(dsDep.Tables("INT_tInstLdgrHdr").Rows(0).Item("PrdID"), String), CType(dsDep.Tables("INT_tInstLdgrHdr").Rows(0).Item("AcctID"), String), strMnuId, strOprBrID)

                End If

                If StrLclRet(0) = "-1" Then


                    ' Descriptions come from the first row's BrName and AccountName; a failed
                    ' lookup leaves DBrID and DAcctID as they were.
                    StrDescRet = objDal.FnGetDescFld(strUniqueID, strBrID, strPrdID, strAcctID)

                    If StrDescRet(0) = "-1" Then
                        DsPrd = objTdll.FnXMLToDS(StrDescRet(1), "")

                        If DsPrd.Tables.Count > 0 Then
                            dsDep.Tables("INT_tInstLdgrHdr").Rows(0).Item("DBrID") = DsPrd.Tables(0).Rows(0)("BrName")
                            dsDep.Tables("INT_tInstLdgrHdr").Rows(0).Item("DAcctID") = DsPrd.Tables(0).Rows(0)("AccountName")
                        End If

                    End If
                    ' Compared in upper case, so the letter case of the stored operation type does
                    ' not matter.
                    If UCase(strOprtnType) = "SHARE CAPITAL" Then

                        Dim dsBuy As New DataSet
                        Dim StrValid1() As String
                        StrValid1 = objDal.Func_Inv_sAutoBuyId(strAcctID, strUniqueID)
                        If StrDescRet(0) = "-1" Then
                            dsBuy = objTdll.FnXMLToDS(StrValid1(1), "")


                            dsDep.Tables("TBLCONTROL").Rows(0).Item("Buyid") = dsBuy.Tables(0).Rows(0)("Buyid")
                        End If
                    End If

                    ' FnFetchAppropDet returns "-1" or a message code; a code is appended as a
                    ' validation message and the status becomes "0".
                    StrLclRet(0) = FnFetchAppropDet()

                    If StrLclRet(0) <> "-1" Then
                        FnTaskGroup(dsDep, "TXTAcctID", , , , , "Y", "TXTAcctID")
                        strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, StrLclRet(0), "VALIDATION", objTdll.FNReadResource(StrLclRet(0), strLang, "MSG"), "")
                        StrLclRet(0) = "0"

                    Else
                        FnTaskGroup(dsDep, "TXTAcctID", , , , , , "TXTAcctID")
                    End If

                Else
                    ' Each validation row becomes one message: the captioned text for ERRORNO and
                    ' CTRL, a space, then VALUE.
                    StrLclRet(0) = "0"
                    FnTaskGroup(dsDep, "TXTAcctID", , , , , "Y", "TXTAcctID")
                    DsVald = New DataSet
                    DsVald = objTdll.FnXMLToDS(StrLclRet(1), "")

                    For inti = 0 To DsVald.Tables(0).Rows.Count - 1
                        strErr = objXMLMsg.FnGetMsg(DsVald.Tables(0).Rows(inti)("ERRORNO"), strLang, DsVald.Tables(0).Rows(inti)("CTRL"), "INT_tInstLdgrHdr", ScrXmlCaption)
                        strErr = strErr + " " + DsVald.Tables(0).Rows(inti)("VALUE")
                        strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, DsVald.Tables(0).Rows(inti)("ERRORNO"), "VALIDATION", strErr, "")
                    Next
                End If

                objTxn.FuncCloseConnection(strUniqueID)


            Else
                FnTaskGroup(dsDep, "TXTAcctID", , , , , , "TXTAcctID")
                objTxn.FuncCloseConnection(strUniqueID)
            End If

            StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsDep, strerrmsg)
            Return StrLclRet
        Catch
            objTxn.FuncCloseConnection(strUniqueID)
            Throw

        End Try
    End Function

    ''' <summary>
    ''' Loads appropriation and share data for the header account into TBLCONTROL. Returns "-1" on
    ''' success, "0" when the share-sale lookup fails, or, whenever a lookup returns a single-column
    ''' table, the first cell of that table as a message code. It reads dsDep, strUniqueID,
    ''' stroprID, strMnuId and strBusnDt, so those must already be set for the current request.
    ''' </summary>
    Private Function FnFetchAppropDet() As String

        Try
            Dim dsDum As DataSet
            Dim dsMain As DataSet
            Dim dsMain1 As DataSet
            Dim dvMain As DataView
            Dim StrLclRet(2) As String
            Dim StrOpDAppropDet As String
            dsDum = New DataSet
            dsMain = New DataSet
            dsMain1 = New DataSet
            StrLclRet(0) = "-1"
            StrOpDAppropDet = "<Apprptn><ApprRec GLHeadName=" & Chr(34) & " OverDueAmt=" & Chr(34) & " PendAmt=" & Chr(34) & " /></Apprptn>"

            strOprtnType = objDal.Fn_SAM_sSelOprtnType(strUniqueID, stroprID)

            ' Stored values win; empty ones get placeholder XML below so the later string replaces
            ' have an Apprptn element to work on.
            strPendingApp = dsDep.Tables("TBLCONTROL").Rows(0)("PendingApp")
            strActualApp = dsDep.Tables("TBLCONTROL").Rows(0)("ActualApp")
            Dim strShareApp As String = dsDep.Tables("TBLCONTROL").Rows(0)("ShareApp")

            If strPendingApp = "" Then

                strPendingApp = "<Apprptn><ApprRec OptnType=" & Chr(34) & Chr(34) & " OverDueAmt=" & Chr(34) & Chr(34) & " PendAmt=" & Chr(34) & Chr(34) & " OSAmt=" & Chr(34) & Chr(34) & " /></Apprptn>"

            End If
            If strShareApp = "" Then

                strShareApp = "<Apprptn><ApprRec insGrpID=" & Chr(34) & " BusnDt=" & Chr(34) & " QuantityBought=" & Chr(34) & " NetRtPur=" & Chr(34) & " QuantitySold=" & Chr(34) & " RemainingQty=" & Chr(34) & " TotalValue=" & Chr(34) & " DividendAmount=" & Chr(34) & "/></Apprptn>"

            End If

            ' For SHCLO and SHDIV, share-sale rows with more than one column become attribute XML
            ' in ShareApp; a single column means the DAL sent a code, which clears ShareApp and is
            ' returned.
            If strMnuId = "SHCLO" Or strMnuId = "SHDIV" Then


                Dim StrShrAppPr() As String

                StrShrAppPr = objDal.Fn_INT_sSelShareSale(strUniqueID, CType(dsDep.Tables("INT_tInstLdgrHdr").Rows(0).Item("BrID"), String), CType(dsDep.Tables("INT_tInstLdgrHdr").Rows(0).Item("PrdID"), String), CType(dsDep.Tables("INT_tInstLdgrHdr").Rows(0).Item("OprID"), String), CType(dsDep.Tables("INT_tInstLdgrHdr").Rows(0).Item("AcctID"), String))

                If StrShrAppPr(0) = "-1" Then
                    dsMain = objTdll.FnXMLToDS(StrShrAppPr(1), "")
                    If dsMain.Tables.Count <> 0 Then
                        If dsMain.Tables(0).Rows.Count <> 0 Then
                            If dsMain.Tables(0).Columns.Count <> 1 Then


                                strShareApp = objTdll.FnXMLInAttrFrmt(dsMain)
                                dsDep.Tables("TBLCONTROL").Rows(0)("ShareApp") = strShareApp
                            Else
                                dsDep.Tables("TBLCONTROL").Rows(0)("ShareApp") = ""
                                Dim strID As String
                                strID = dsMain.Tables(0).Rows(0).Item(0)
                                Return strID
                            End If


                        End If
                    End If
                Else
                    StrLclRet(0) = "0"
                    Return StrLclRet(0)
                End If
            End If
            ' With stored appropriation data, overdue amounts are fetched only for an account not
            ' yet present in it; an account already present returns "-1" without a lookup.
            If strActualApp <> "" Then
                dsMain1 = objTdll.FnXMLToDS(strActualApp, "")

                dvMain = New DataView(dsMain1.Tables(0))

                ' Quotes each header value, so A1, P1 and B1 give "AcctID='A1' and PrdID='P1' and
                ' BrID='B1'". The filter and the Count both act on the table's DefaultView, not on
                ' dvMain itself.
                dvMain.Table.DefaultView.RowFilter = "AcctID='" & dsDep.Tables("INT_tInstLdgrHdr").Rows(0).Item("AcctID") & "' and PrdID='" & dsDep.Tables("INT_tInstLdgrHdr").Rows(0).Item("PrdID") & "' and BrID='" & dsDep.Tables("INT_tInstLdgrHdr").Rows(0).Item("BrID") & "'"
                If dvMain.Table.DefaultView.Count = 0 Then

                    ' The business date is passed as both date arguments of FnGetODAmt.
                    dsMain = objTdll.FnXMLToDS(ObjApprptn.FnGetODAmt(strUniqueID, dsDep.Tables("INT_tInstLdgrHdr").Rows(0).Item("AcctID"), dsDep.Tables("INT_tInstLdgrHdr").Rows(0).Item("PrdID"), dsDep.Tables("INT_tInstLdgrHdr").Rows(0).Item("BrID"), dsDep.Tables("INT_tInstLdgrHdr").Rows(0).Item("OprID"), Me.strBusnDt, Me.strBusnDt, strOprtnType), "")

                    If dsMain.Tables.Count <> 0 AndAlso dsMain.Tables(0).Rows.Count <> 0 AndAlso dsMain.Tables(0).Columns.Count = 1 Then
                        Return dsMain.Tables(0).Rows(0).Item(0)
                    End If

                    If strActualApp = "" Then
                        strActualApp = strActualApp + objTdll.FnXMLInAttrFrmt(dsMain)
                    Else
                        Dim str1 As String
                        ' Splices new records into the stored list: the new fragment loses its
                        ' opening tag and replaces the stored closing tag, so "<Apprptn><ApprRec
                        ' a/></Apprptn>" plus "<Apprptn><ApprRec b/></Apprptn>" gives
                        ' "<Apprptn><ApprRec a/><ApprRec b/></Apprptn>"; pending and actual both
                        ' receive that merged text.
                        str1 = objTdll.FnXMLInAttrFrmt(dsMain).Replace("<Apprptn>", "")
                        strPendingApp = strActualApp.Replace("</Apprptn>", str1)
                        strActualApp = strActualApp.Replace("</Apprptn>", str1)
                        dsDep.Tables("TBLCONTROL").Rows(0)("PendingApp") = strPendingApp
                        dsDep.Tables("TBLCONTROL").Rows(0)("ActualApp") = strActualApp
                    End If

                    StrLclRet(0) = "-1"

                    Return StrLclRet(0)
                Else
                    StrLclRet(0) = "-1"

                    Return StrLclRet(0)
                End If

            Else

                ' No stored data: a multi-column result becomes ActualApp while PendingApp keeps
                ' its stored or placeholder value; a single-column result clears both and returns
                ' its first cell; an empty result leaves TBLCONTROL untouched and falls through to
                ' "-1".
                dsDum = objTdll.FnXMLToDS(ObjApprptn.FnGetODAmt(strUniqueID, dsDep.Tables("INT_tInstLdgrHdr").Rows(0).Item("AcctID"), dsDep.Tables("INT_tInstLdgrHdr").Rows(0).Item("PrdID"), dsDep.Tables("INT_tInstLdgrHdr").Rows(0).Item("BrID"), dsDep.Tables("INT_tInstLdgrHdr").Rows(0).Item("OprID"), Me.strBusnDt, Me.strBusnDt, strOprtnType), "")

                If dsDum.Tables.Count <> 0 Then
                    If dsDum.Tables(0).Rows.Count <> 0 Then
                        If dsDum.Tables(0).Columns.Count <> 1 Then

                            strActualApp = objTdll.FnXMLInAttrFrmt(dsDum)

                            dsDep.Tables("TBLCONTROL").Rows(0)("PendingApp") = strPendingApp
                            dsDep.Tables("TBLCONTROL").Rows(0)("ActualApp") = strActualApp
                            StrLclRet(0) = "-1"
                            Return StrLclRet(0)
                        Else
                            dsDep.Tables("TBLCONTROL").Rows(0)("PendingApp") = ""
                            dsDep.Tables("TBLCONTROL").Rows(0)("ActualApp") = ""

                            Dim strID As String
                            strID = dsDum.Tables(0).Rows(0).Item(0)
                            Return strID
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
    ''' Inserts the buying-entry detail for group strInsgrpid from the reparsed dsDep, but only when
    ''' the screen id is PSH; otherwise every element of the returned array is Nothing, so a
    ''' caller's check for "-1" sees failure. Reparsing through FnAsgnXMLToStrVar resets dsDep and
    ''' reloads intInsGrp and the other fields from strXML.
    ''' </summary>
    Private Function FnInsertBuyingEntryDet(ByVal strInsgrpid As String, ByVal strXML As String, ByVal AllowOverride As Boolean) As String()
        Dim dsBuyEntryDet As DataSet
        Try
            Dim StrLclRet(2) As String
            FnAsgnXMLToStrVar(strXML, ColnEntVar, dsDep)

            If strScrID = "PSH" Then
                StrLclRet = objDal.Func_INV_sBuyingEntry1(strInsgrpid, dsDep.GetXml(), strUserID, strUniqueID)
            End If

            Return StrLclRet
        Catch
            Throw

        Finally
        End Try

    End Function
    ''' <summary>
    ''' Inserts the selling-entry detail for group strInsgrpid from the reparsed dsDep; unlike the
    ''' buying insert it runs for any screen. The reparse reloads intInsGrp from strXML.
    ''' </summary>
    Private Function FnInsertSellingEntryDet(ByVal strInsgrpid As String, ByVal strXML As String, ByVal AllowOverride As Boolean) As String()
        Dim dsBuyEntryDet As DataSet
        Try
            Dim StrLclRet(2) As String
            FnAsgnXMLToStrVar(strXML, ColnEntVar, dsDep)

            StrLclRet = objDal.Func_INV_sSellingEntry1(strInsgrpid, dsDep.GetXml(), strUserID, strUniqueID)

            Return StrLclRet
        Catch
            Throw

        Finally
        End Try

    End Function

    ''' <summary>
    ''' Updates the buying-entry detail from the reparsed dsDep; the group id comes from the XML
    ''' itself.
    ''' </summary>
    Private Function FnUpdateBuyingEntryDet(ByVal strXML As String, ByVal AllowOverride As Boolean) As String()
        Dim dsBuyEntryDet As DataSet
        Try
            Dim StrLclRet(2) As String
            FnAsgnXMLToStrVar(strXML, ColnEntVar, dsDep)

            StrLclRet = objDal.Func_INV_sBuyingEntry1MOD(dsDep.GetXml(), strUserID, strUniqueID)

            Return StrLclRet
        Catch
            Throw

        Finally
        End Try

    End Function
    ''' <summary>
    ''' Updates the selling-entry detail from the reparsed dsDep; the group id comes from the XML
    ''' itself.
    ''' </summary>
    Private Function FnUpdateSellingEntryDet(ByVal strXML As String, ByVal AllowOverride As Boolean) As String()
        Dim dsBuyEntryDet As DataSet
        Try
            Dim StrLclRet(2) As String
            FnAsgnXMLToStrVar(strXML, ColnEntVar, dsDep)

            StrLclRet = objDal.Func_INV_sSellingEntry1MOD(dsDep.GetXml(), strUserID, strUniqueID)

            Return StrLclRet
        Catch
            Throw

        Finally
        End Try

    End Function
    ''' <summary>
    ''' Posts a new entry (NC, or GC from a draft) in one serializable transaction: reversal check,
    ''' approval check, business validation, ledger posting, then history or an unauthorized record,
    ''' draft deletion for GC and buying/selling entries for share menus. Success commits and
    ''' reports the posted group id; failures roll back and return "0" with messages. The reversal
    ''' check runs before the transaction begins, so its early return leaves nothing to roll back.
    ''' </summary>
    Private Function FnInsertTransDet(ByVal strXML As String, ByVal AllowOverride As Boolean) As String()
        Dim StrPRdTyp2 As String

        Try
            Dim strJV As String
            Dim StrLclRet() As String
            Dim StrResultForAppr() As String
            Dim StrInstOpr() As String
            Dim StrChkRev() As String
            Dim strValdnMsg As String

            StrLclRet = New String(2) {}
            StrResultForAppr = New String(2) {}
            StrInstOpr = New String(4) {}
            strJV = "N"

            strTxnFlg = ""
            DsVald = New DataSet
            ' Parses into the existing dsDep and ColnEntVar; the fields set by FnAsgnXMLToStrVar
            ' in FnSetToDB are kept.
            objXMLMsg.FuncGetXMLString(strXML, ColnEntVar, dsDep, strerrmsg, XMLSchema)
            ' A new entry is posted with group 0 and the posting returns the real group; an IDH
            ' fetch keeps its existing group. strXML is rebuilt next so the ledger posting sees
            ' the change.
            If strIDHFetch <> "Y" Then
                dsDep.Tables("INT_tInstLdgrHdr").Rows(0)("InsGrpID") = 0
            End If
            strXML = objXMLMsg.FuncSetXMLString(ColnEntVar, dsDep, strerrmsg)

            ' With no BOXML nothing is posted; StrLclRet(0) stays Nothing, which is neither "-1"
            ' nor "0", and later falls into the final rollback branch.
            If strBsnsXML <> "" Then
                strConn = objBConfg.GetCnStr
                objTxn.FuncCreateConnection(strUniqueID, strConn)
                Dim strSunTxnId As String
                Dim strLclAcctID As String
                Dim strBrID As String
                Dim strPrdID As String
                Dim strBsnsDt As String
                Dim strMsg2 As String
                ' Only for NC screens with a SunRevTxnId column: a non-empty reversal id that
                ' FunChkStrRevTxnID answers with "0" ends the call with V002 on the SunRevTxnId
                ' caption.
                If strOperation = "NC" And dsDep.Tables("INT_tInstLdgrHdr").Columns.Contains("SunRevTxnId") = True Then
                    StrChkRev = New String(2) {}
                    strLclAcctID = CType(dsDep.Tables("INT_tInstLdgrHdr").Rows(0).Item("AcctID"), String)
                    strSunTxnId = CType(dsDep.Tables("INT_tInstLdgrHdr").Rows(0).Item("SunRevTxnId"), String)
                    strBrID = CType(dsDep.Tables("INT_tInstLdgrHdr").Rows(0).Item("SunRevBrId"), String)
                    strBsnsDt = CType(dsDep.Tables("INT_tInstLdgrHdr").Rows(0).Item("SunRevBusnsDt"), String)
                    If strSunTxnId <> "" Then
                        StrChkRev = objDal.FunChkStrRevTxnID(strUniqueID, strLclAcctID, strBrID, strBsnsDt, strSunTxnId)
                        If StrChkRev(0) = "0" Then
                            StrtblNm = "INT_tInstLdgrHdr"
                            StrFldNm = "SunRevTxnId"
                            StrMsgParam = clsXMLMessage.FnReadCaption(ScrXmlCaption, StrtblNm, StrFldNm)
                            strerrmsg1 = objTdll.FNReadResource("V002", strLang, "MSG")
                            strMsg2 = clsXMLMessage.FnAssgnMsgParam(StrMsgParam, strerrmsg1)
                            strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "V002", "VALIDATION", strMsg2, "")
                            StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsDep, strerrmsg)
                            StrLclRet(0) = "0"
                            Return StrLclRet
                        End If
                    End If

                End If

                objTxn.FuncBeginTransaction(strUniqueID, TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.Serializable)
                strTxnFlg = "Y"

                strBrID = CType(dsDep.Tables("INT_tInstLdgrHdr").Rows(0).Item("BrID"), String)
                strPrdID = CType(dsDep.Tables("INT_tInstLdgrHdr").Rows(0).Item("PrdID"), String)
                strLclAcctID = CType(dsDep.Tables("INT_tInstLdgrHdr").Rows(0).Item("AcctID"), String)
                StrPrdType = objDal.Fn_SAM_sSelPrdType(strUniqueID, CType(dsDep.Tables("INT_tInstLdgrHdr").Rows(0)("PrdID"), String))

                ' INT products take the account type (first cell of Fn_INT_sSelAcctType); every
                ' other product is recorded as "BRS" here, and the posting choice below also
                ' checks StrPrdType.
                If StrPrdType = "INT" Then
                    StrPRdTyp2 = CType(objTdll.FnXMLToDS((objDal.Fn_INT_sSelAcctType(strUniqueID, strBrID, strPrdID, strLclAcctID))(1), "").Tables(0).Rows(0)(0), String)
                Else
                    StrPRdTyp2 = "BRS"
                End If

                ' The approval XML is built from the current fields, so this check sees the group
                ' id read from the incoming XML while the later unauthorized insert sees the
                ' posted group.
                StrLclRet = objApprval.FnChkApprvTXN(strUniqueID, FnRtnXMLForApprvl())
                If StrLclRet(0) = "0" Then

                    strAppTag = "Y"
                Else
                    strAppTag = "N"
                End If
                strOprtnType = objDal.Fn_SAM_sSelOprtnType(strUniqueID, stroprID)         'to get the operation type (buy or sell)

                ' Business validation runs inside the transaction; any result other than "0"
                ' proceeds to posting.
                StrResultForAppr = objDALCom.Fn_SAM_sBusnsValdn(strUniqueID, strBsnsXML, strMnuId, strOprBrID)

                If StrResultForAppr(0) <> "0" Then

                    ObjILP.ScrXmlCaption = ScrCaptnSchema
                    ' Posting type: a "SUN" account type first, then a BRS product, else INT. A
                    ' LON product has StrPRdTyp2 "BRS" but StrPrdType "LON", so it posts as INT.
                    If StrPRdTyp2 = "SUN" Then
                        StrInstOpr = ObjILP.FnInsertInstLdgrEntry(strUniqueID, strXML, "SUN", "", AllowOverride, 0)
                    ElseIf StrPrdType = "BRS" Then
                        StrInstOpr = ObjILP.FnInsertInstLdgrEntry(strUniqueID, strXML, "BRS", "", AllowOverride, 0)
                    Else
                        StrInstOpr = ObjILP.FnInsertInstLdgrEntry(strUniqueID, strXML, "INT", "", AllowOverride, 0)
                    End If

                    ' On success StrInstOpr(1) holds the new group and StrInstOpr(4) the posting
                    ' messages, which replace strerrmsg.
                    If StrInstOpr(0) = "-1" Then
                        StrLclRet(0) = StrInstOpr(0)
                        strerrmsg = StrInstOpr(4)
                        intInsGrp = CType(StrInstOpr(1), Integer)
                        ' With strAppTag "Y" the history row is written by product type; with "N"
                        ' an unauthorized transaction is recorded from the approval XML.
                        If strAppTag = "Y" Then
                            If StrPrdType = "BRS" Then
                                StrLclRet = objDal.Func_BRS_sINSInstLdgr_H(strOprBrID, intInsGrp, strBusnDt, strUniqueID)
                            Else
                                StrLclRet = objDal.Func_INT_sINSInstLdgr_H(strOprBrID, intInsGrp, strBusnDt, strUniqueID)
                            End If
                        Else                                  'create unauthorized transactions
                            StrLclRet = objApprval.FnInsertUnauthTxn(strUniqueID, FnRtnXMLForApprvl())
                        End If


                        ' delete the draft
                        If strOperation = "GC" Then

                            ' A GC confirm came from a draft, so the draft keyed by strPKID is
                            ' deleted inside the same transaction; a "0" from the history or
                            ' unauthorized step adds P027.
                            objDraft.FnInitComp()
                            objDraft.FnDeleteDraft(strUniqueID, strPKID)
                            If StrLclRet(0) = "0" Then
                                strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P027", "Process", objTdll.FNReadResource("P027", strLang, "MSG"), "")
                            End If

                        End If


                    Else


                        ' Status "0" with "0" in slot 1 only rolls back; status "0" with text in
                        ' slot 1 takes that text as strerrmsg and sets strJV.
                        If StrInstOpr(0) = "0" And StrInstOpr(1) = "0" Then
                            'No error occur but may be all information not posted
                            StrLclRet(0) = "0" 'Info Captured

                        ElseIf StrInstOpr(0) = "0" Then  'Erroe occure need to rollback

                            strerrmsg = StrInstOpr(1)
                            strJV = "Y"
                            StrLclRet(0) = StrInstOpr(0)
                        End If
                    End If

                Else

                    DsVald = objTdll.FnXMLToDS(StrResultForAppr(1), "")
                    For inti = 0 To DsVald.Tables(0).Rows.Count - 1
                        strValdnMsg = objXMLMsg.FnGetMsg(DsVald.Tables(0).Rows(inti)("ERRORNO"), strLang, DsVald.Tables(0).Rows(inti)("CTRL"), "INT_tInstLdgrHdr", ScrXmlCaption)
                        strValdnMsg = strValdnMsg + " " + DsVald.Tables(0).Rows(inti)("VALUE")
                        strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, DsVald.Tables(0).Rows(inti)("ERRORNO"), "VALIDATION", strValdnMsg, "")
                    Next
                    StrLclRet(0) = "0"
                    StrLclRet(1) = strerrmsg
                    strJV = "Y"
                End If


            End If


            ' Share menus add buying and selling entries only after the ledger steps succeeded; a
            ' failure there turns the status to "0" so the whole transaction is rolled back.
            If strMnuId = "PSH" Or strMnuId = "SHCLO" Or strMnuId = "SHDIV" Then
                Dim strInst() As String
                Dim StrBuySelEntry() As String
                ReDim strInst(2)
                ReDim StrBuySelEntry(2)

                If StrLclRet(0) = "-1" Then

                    strInst = FnInsertBuyingEntryDet(intInsGrp, strXML, AllowOverride)
                    ' FnInsertBuyingEntryDet reparses strXML, which reloads intInsGrp from the XML
                    ' (0 for a new entry), so the posted group is restored from StrInstOpr(1) here
                    ' and again below.
                    intInsGrp = StrInstOpr(1)
                    If strInst(0) = "-1" Then

                        If strMnuId = "SHCLO" Or strMnuId = "SHDIV" Then

                            Replace(strXML, "&lt;", "<")
                            Replace(strXML, "&gt;", ">")
                            ' The selling entry gets the posted group from StrInstOpr(1); on "0"
                            ' its message text replaces strerrmsg.
                            StrBuySelEntry = FnInsertSellingEntryDet(StrInstOpr(1), strXML, AllowOverride)
                            If StrBuySelEntry(0) = "0" Then
                                StrLclRet(0) = "0"
                                strerrmsg = StrBuySelEntry(1)
                            End If
                        End If

                        intInsGrp = StrInstOpr(1)
                    Else
                        StrLclRet(0) = "0"
                        StrLclRet(1) = strInst(1)
                    End If

                End If

            End If


            ' Commit path: the posted group goes back into the header, P020 or P006 is chosen by
            ' strAppTag, and P023 carries the group number as its parameter.
            If StrLclRet(0) = "-1" Then


                strTxnFlg = "N"

                objTxn.FuncCommitTransaction(strUniqueID)
                dsDep.Tables("INT_tInstLdgrHdr").Rows(0)("InsGrpID") = intInsGrp
                strMsgs = clsXMLMessage.FnAssgnMsgParam(intInsGrp.ToString, objTdll.FNReadResource("P023", strLang, "MSG"))
                If strAppTag = "Y" Then
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P020", "Process", objTdll.FNReadResource("P020", strLang, "MSG"), "")
                Else
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P006", "Process", objTdll.FNReadResource("P006", strLang, "MSG"), "")
                End If
                strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P023", "Process", strMsgs, "")

            Else
                ' Both failure branches roll back the same way; a group of 0 is returned as 1 so
                ' the screen keeps a valid starting group.
                If StrLclRet(0) = "0" And strJV = "N" Then
                    objTxn.FuncRollbackTransaction(strUniqueID)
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


            End If
            StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsDep, strerrmsg)

            Return StrLclRet
        Catch
            If strTxnFlg = "Y" Then
                objTxn.FuncRollbackTransaction(strUniqueID)
            End If
            Throw
        Finally
            objTxn.FuncCloseConnection(strUniqueID)
        End Try
    End Function
    ''' <summary>
    ''' Saves a modify (MC). Same order as FnInsertTransDet, except the approval check runs before
    ''' the transaction, an IDH fetch inserts ledger entries while anything else updates them, the
    ''' history row is written only when strAppTag is "Y", and an IDH fetch then records an
    ''' unauthorized transaction. Success commits with P001; a plain "0" adds E001 after the
    ''' rollback.
    ''' </summary>
    Private Function FnUpdateTransDet(ByVal strXML As String, ByVal AllowOverride As Boolean) As String()
        Try
            Dim strJV As String
            Dim StrLclRet() As String
            Dim StrResultForAppr() As String
            Dim StrInstOpr() As String
            Dim StrChkRev() As String
            Dim strValdnMsg As String
            Dim StrPRdTyp As String

            StrLclRet = New String(2) {}
            StrResultForAppr = New String(2) {}
            StrInstOpr = New String(4) {}
            strJV = "N"

            DsVald = New DataSet
            ' Unlike the insert path, the group id in strXML is not reset, so existing entries
            ' keep their group.
            objXMLMsg.FuncGetXMLString(strXML, ColnEntVar, dsDep, strerrmsg, XMLSchema)
            If strBsnsXML <> "" Then
                strConn = objBConfg.GetCnStr
                objTxn.FuncCreateConnection(strUniqueID, strConn)
                Dim strSunTxnId As String
                Dim strLclAcctID As String
                Dim strBrID As String
                Dim strPrdID As String
                Dim strBsnsDt As String
                Dim strMsg2 As String
                If strOperation = "NC" And dsDep.Tables("INT_tInstLdgrHdr").Columns.Contains("SunRevTxnId") = True Then
                    StrChkRev = New String(2) {}
                    strLclAcctID = CType(dsDep.Tables("INT_tInstLdgrHdr").Rows(0).Item("AcctID"), String)
                    strSunTxnId = CType(dsDep.Tables("INT_tInstLdgrHdr").Rows(0).Item("SunRevTxnId"), String)
                    strBrID = CType(dsDep.Tables("INT_tInstLdgrHdr").Rows(0).Item("SunRevBrId"), String)
                    strBsnsDt = CType(dsDep.Tables("INT_tInstLdgrHdr").Rows(0).Item("SunRevBusnsDt"), String)
                    If strSunTxnId <> "" Then
                        StrChkRev = objDal.FunChkStrRevTxnID(strUniqueID, strLclAcctID, strBrID, strBsnsDt, strSunTxnId)
                        If StrChkRev(0) = "0" Then


                            StrtblNm = "INT_tInstLdgrHdr"
                            StrFldNm = "SunRevTxnId"
                            StrMsgParam = clsXMLMessage.FnReadCaption(ScrXmlCaption, StrtblNm, StrFldNm)
                            strerrmsg1 = objTdll.FNReadResource("V002", strLang, "MSG")
                            strMsg2 = clsXMLMessage.FnAssgnMsgParam(StrMsgParam, strerrmsg1)
                            strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "V002", "VALIDATION", strMsg2, "")

                            StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsDep, strerrmsg)
                            StrLclRet(0) = "0"
                            Return StrLclRet
                        End If
                    End If

                End If


                strBrID = CType(dsDep.Tables("INT_tInstLdgrHdr").Rows(0).Item("BrID"), String)
                strPrdID = CType(dsDep.Tables("INT_tInstLdgrHdr").Rows(0).Item("PrdID"), String)
                strLclAcctID = CType(dsDep.Tables("INT_tInstLdgrHdr").Rows(0).Item("AcctID"), String)
                ' The account type is read for every product except BRS, and "SUN" and "BRS"
                ' change the posting path.
                StrPrdType = objDal.Fn_SAM_sSelPrdType(strUniqueID, strPrdID)
                If StrPrdType = "BRS" Then
                    StrPRdTyp = "BRS"
                Else
                    StrPRdTyp = CType(objTdll.FnXMLToDS((objDal.Fn_INT_sSelAcctType(strUniqueID, strBrID, strPrdID, strLclAcctID))(1), "").Tables(0).Rows(0)(0), String)
                End If

                ' Checked before the transaction begins, on the connection opened above.
                StrLclRet = objApprval.FnChkApprvTXN(strUniqueID, FnRtnXMLForApprvl())
                If StrLclRet(0) = "0" Then

                    strAppTag = "Y"
                Else
                    strAppTag = "N"
                End If

                objTxn.FuncBeginTransaction(strUniqueID, TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.Serializable)
                strTxnFlg = "Y"

                StrResultForAppr = objDALCom.Fn_SAM_sBusnsValdn(strUniqueID, strBsnsXML, strMnuId, strOprBrID)
                If StrResultForAppr(0) = "-1" Then
                    ObjILP.ScrXmlCaption = ScrCaptnSchema
                    If strIDHFetch = "Y" Then

                        ' StrPRdTyp is "BRS" for BRS products and the account type for all others,
                        ' so "SUN" or "BRS" pick those postings and any other value posts as INT.
                        If StrPRdTyp = "SUN" Then
                            StrInstOpr = ObjILP.FnInsertInstLdgrEntry(strUniqueID, strXML, "SUN", "", AllowOverride, 0)
                        ElseIf StrPRdTyp = "BRS" Then
                            StrInstOpr = ObjILP.FnInsertInstLdgrEntry(strUniqueID, strXML, "BRS", "", AllowOverride, 0)
                        Else
                            StrInstOpr = ObjILP.FnInsertInstLdgrEntry(strUniqueID, strXML, "INT", "", AllowOverride, 0)

                        End If
                    Else
                        If StrPRdTyp = "SUN" Then
                            StrInstOpr = ObjILP.FnUpdateInstLdgrEntry(strUniqueID, strXML, "SUN", "", AllowOverride, 0)
                        ElseIf StrPRdTyp = "BRS" Then
                            StrInstOpr = ObjILP.FnUpdateInstLdgrEntry(strUniqueID, strXML, "BRS", "", AllowOverride, 0)
                        Else
                            StrInstOpr = ObjILP.FnUpdateInstLdgrEntry(strUniqueID, strXML, "INT", "", AllowOverride, 0)

                        End If
                    End If

                    If StrInstOpr(0) = "-1" Then
                        strerrmsg = StrInstOpr(4)
                        intInsGrp = CType(StrInstOpr(1), Integer)
                        StrLclRet(0) = "-1"
                        ' BRS history for BRS accounts, INT history for every other account type,
                        ' both only when strAppTag is "Y".
                        If strAppTag = "Y" And StrPRdTyp = "BRS" Then
                            StrLclRet = objDal.Func_BRS_sINSInstLdgr_H(strOprBrID, intInsGrp, strBusnDt, strUniqueID)
                        ElseIf strAppTag = "Y" Then
                            StrLclRet = objDal.Func_INT_sINSInstLdgr_H(strOprBrID, intInsGrp, strBusnDt, strUniqueID)
                        End If
                        ' An IDH fetch becomes an unauthorized transaction only when the preceding
                        ' step kept the status at "-1".
                        If strIDHFetch = "Y" And StrLclRet(0) = "-1" Then
                            StrLclRet = objApprval.FnInsertUnauthTxn(strUniqueID, FnRtnXMLForApprvl())
                        End If


                    Else

                        If StrInstOpr(0) = "0" And StrInstOpr(1) = "0" Then
                            StrLclRet(0) = "0" 'Info Captured

                        ElseIf StrInstOpr(0) = "0" Then  'Erroe occure need to rollback

                            strerrmsg = StrInstOpr(1)
                            strJV = "Y"
                            StrLclRet(0) = StrInstOpr(0)
                        End If
                    End If
                Else

                    DsVald = objTdll.FnXMLToDS(StrResultForAppr(1), "")
                    For inti = 0 To DsVald.Tables(0).Rows.Count - 1
                        strValdnMsg = objXMLMsg.FnGetMsg(DsVald.Tables(0).Rows(inti)("ERRORNO"), strLang, DsVald.Tables(0).Rows(inti)("CTRL"), "INT_tInstLdgrHdr", ScrXmlCaption)
                        strValdnMsg = strValdnMsg + " " + DsVald.Tables(0).Rows(inti)("VALUE")
                        strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, DsVald.Tables(0).Rows(inti)("ERRORNO"), "VALIDATION", strValdnMsg, "")
                    Next
                    StrLclRet(0) = "0"
                    StrLclRet(1) = strerrmsg
                    strJV = "Y"
                End If


            End If


            ' Buying and selling detail updates follow the same rule as on insert: a "0" fails the
            ' whole transaction.
            If strMnuId = "PSH" Or strMnuId = "SHCLO" Or strMnuId = "SHDIV" Then
                Dim strInst() As String
                Dim StrBuySelEntry() As String
                ReDim strInst(2)
                ReDim StrBuySelEntry(2)

                If StrLclRet(0) = "-1" Then

                    strInst = FnUpdateBuyingEntryDet(strXML, AllowOverride)

                    If strInst(0) = "-1" Then

                        If strMnuId = "SHCLO" Or strMnuId = "SHDIV" Then

                            StrBuySelEntry = FnUpdateSellingEntryDet(strXML, AllowOverride)
                            If StrBuySelEntry(0) = "0" Then
                                StrLclRet(0) = "0"
                                StrLclRet(1) = StrBuySelEntry(1)
                            End If
                        End If

                    Else
                        StrLclRet(0) = "0"
                        StrLclRet(1) = strInst(1)
                    End If

                End If

            End If


            If StrLclRet(0) = "-1" Then


                strTxnFlg = "N"

                objTxn.FuncCommitTransaction(strUniqueID)
                strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P001", "PROCESS", objTdll.FNReadResource("P001", strLang, "MSG"), "")

            Else
                If StrLclRet(0) = "0" And strJV = "N" Then
                    objTxn.FuncRollbackTransaction(strUniqueID)
                    strTxnFlg = "N"
                    If dsDep.Tables("INT_tInstLdgrHdr").Rows(0)("InsGrpID") = 0 Then
                        dsDep.Tables("INT_tInstLdgrHdr").Rows(0)("InsGrpID") = 1
                    End If
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "E001", "ERROR", objTdll.FNReadResource("E001", strLang, "MSG"), "")
                Else
                    objTxn.FuncRollbackTransaction(strUniqueID)

                    If dsDep.Tables("INT_tInstLdgrHdr").Rows(0)("InsGrpID") = 0 Then

                        dsDep.Tables("INT_tInstLdgrHdr").Rows(0)("InsGrpID") = 1
                    End If
                    strTxnFlg = "N"
                End If


            End If
            StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsDep, strerrmsg)

            Return StrLclRet
        Catch
            If strTxnFlg = "Y" Then
                objTxn.FuncRollbackTransaction(strUniqueID)
            End If
            Throw
        Finally
            objTxn.FuncCloseConnection(strUniqueID)
        End Try
    End Function
    ''' <summary>
    ''' Approves a pending entry (A or VA) in one serializable transaction. If FnChkApprvTXN returns
    ''' "-1", FnApproveTXN's code decides: "1" posts the approved ledger entry, writes history,
    ''' updates share entries for share menus, deletes the unauthorized record and reports P003; "2"
    ''' reports P014; "3", "4" and "5" report P007, V040 and P008. Any status other than "0" commits
    ''' and returns "-1"; "0" rolls back. Slot 1 of the untyped result holds the XML.
    ''' </summary>
    Private Function FnApproveTransDet(ByVal strXML As String, ByVal AllowOverride As Boolean)
        Dim strAccid As String
        Dim StrPRdTyp2 As String

        Try
            Dim strBrID As String
            Dim strPrdID As String
            Dim StrApprMsg() As String
            Dim StrInstLdgrRet() As String

            StrApprMsg = New String(2) {}
            StrInstLdgrRet = New String(4) {}
            DsVald = New DataSet
            strMsgID = ""
            objXMLMsg.FuncGetXMLString(strXML, ColnEntVar, dsDep, strerrmsg, XMLSchema)
            strConn = objBConfg.GetCnStr

            objTxn.FuncCreateConnection(strUniqueID, strConn)
            strBrID = CType(dsDep.Tables("INT_tInstLdgrHdr").Rows(0).Item("BrID"), String)
            strPrdID = CType(dsDep.Tables("INT_tInstLdgrHdr").Rows(0).Item("PrdID"), String)
            strAccid = CType(dsDep.Tables("INT_tInstLdgrHdr").Rows(0).Item("AcctID"), String)

            StrPrdType = objDal.Fn_SAM_sSelPrdType(strUniqueID, CType(dsDep.Tables("INT_tInstLdgrHdr").Rows(0)("PrdID"), String))
            ' INT takes the account type; LON and BRS keep their product type; any other product
            ' leaves StrPRdTyp2 empty and posts as INT below.
            If StrPrdType = "INT" Then
                StrPRdTyp2 = CType(objTdll.FnXMLToDS((objDal.Fn_INT_sSelAcctType(strUniqueID, strBrID, strPrdID, strAccid))(1), "").Tables(0).Rows(0)(0), String)
            ElseIf StrPrdType = "LON" Then
                StrPRdTyp2 = "LON"

            ElseIf StrPrdType = "BRS" Then
                StrPRdTyp2 = "BRS"
            End If

            objTxn.FuncBeginTransaction(strUniqueID, TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.Serializable)
            strTxnFlg = "Y"

            strOprtnType = objDal.Fn_SAM_sSelOprtnType(strUniqueID, stroprID)        'to get the operation type (buy or sell)

            StrApprMsg = objApprval.FnChkApprvTXN(strUniqueID, FnRtnXMLForApprvl())
            If StrApprMsg(0) = "-1" Then
                StrApprMsg = objApprval.FnApproveTXN(strUniqueID, FnRtnXMLForApprvl())
                If StrApprMsg(0) = "1" Then
                    If StrApprMsg(0) <> "0" Then

                        ObjILP.ScrXmlCaption = ScrCaptnSchema

                        If StrPRdTyp2 = "SUN" Then
                            StrInstLdgrRet = ObjILP.FnApproveInstLdgrEntry(strUniqueID, strXML, "SUN", "", AllowOverride, 0)
                        ElseIf StrPrdType = "BRS" Then
                            StrInstLdgrRet = ObjILP.FnApproveInstLdgrEntry(strUniqueID, strXML, "BRS", "", AllowOverride, 0)
                        ElseIf StrPrdType = "LON" Then
                            ' LON posting expects its own table name, so the INT header table name
                            ' is replaced throughout the XML text before posting.
                            Dim strTempXML As String = Replace(strXML, "INT_tInstLdgrHdr", "LON_tInstLdgrHdr")
                            StrInstLdgrRet = ObjILP.FnApproveInstLdgrEntry(strUniqueID, strTempXML, "LON", "", AllowOverride, 0)
                        Else
                            StrInstLdgrRet = ObjILP.FnApproveInstLdgrEntry(strUniqueID, strXML, "INT", "", AllowOverride, 0)
                        End If

                        If StrInstLdgrRet(0) = "-1" Then
                            intInsGrp = CType(StrInstLdgrRet(1), Integer)
                            If StrPrdType = "BRS" Then
                                StrApprMsg = objDal.Func_BRS_sINSInstLdgr_H(strOprBrID, intInsGrp, strBusnDt, strUniqueID)
                            Else
                                StrApprMsg = objDal.Func_INT_sINSInstLdgr_H(strOprBrID, intInsGrp, strBusnDt, strUniqueID)
                            End If
                            ' After history succeeds, share menus also mark the share entry
                            ' approved; a "0" there makes the whole approval roll back.
                            If StrApprMsg(0) = "-1" Then
                                Dim StrType() As String
                                StrType = New String(2) {}

                                If strMnuId = "PSH" Or strMnuId = "SHCLO" Or strMnuId = "SHDIV" Then

                                    StrType = objDal.Func_INV_sShareEntry1ARL(strAccid, strPrdID, strBrID, intInsGrp, stroprID, strBusnDt, strUniqueID)
                                    If StrType(0) = "0" Then
                                        StrApprMsg(0) = "0"

                                    End If

                                End If

                            End If


                        Else
                            'No error occur but may be all information not posted
                            If StrInstLdgrRet(0) = "0" And StrInstLdgrRet(1) = "0" Then
                                StrApprMsg(0) = "0" 'Info Captured
                                strMsgID = ""
                            ElseIf StrInstLdgrRet(0) = "0" Then  'Error occure need to rollback

                                strerrmsg = StrInstLdgrRet(1)
                                StrApprMsg(0) = StrInstLdgrRet(0)
                            End If

                        End If
                        ' The unauthorized record is deleted only when every posting step above
                        ' left "-1".
                        If StrApprMsg(0) = "-1" Then StrApprMsg = objApprval.FnDeleteUnAuthTXN(strUniqueID, FnRtnXMLForApprvl())
                    End If
                    If StrApprMsg(0) <> "0" Then
                        strMsgs = ""

                        ' Slot 2 of the posting result, when not "0", becomes the parameter of an
                        ' extra P042 message.
                        If StrInstLdgrRet(2) <> "0" Then
                            strMsgs = clsXMLMessage.FnAssgnMsgParam(StrInstLdgrRet(2).ToString, objTdll.FNReadResource("P042", strLang, "MSG"))
                        End If


                        strMsgID = "P003"

                    End If

                ElseIf StrApprMsg(0) = "2" Then
                    ' P014 is counted as success so the transaction commits.
                    strMsgID = "P014"
                    StrApprMsg(0) = "-1"

                ElseIf StrApprMsg(0) = "3" Then
                    strMsgID = "P007"


                ElseIf StrApprMsg(0) = "4" Then
                    strMsgID = "V040"


                ElseIf StrApprMsg(0) = "5" Then
                    strMsgID = "P008"

                End If

            End If

            ' Every status except "0" commits: for example "3" commits and reports P007. On
            ' rollback a group of 0 is shown as 1.
            If StrApprMsg(0) <> "0" Then
                StrApprMsg(0) = "-1"
                strTxnFlg = "N"
                objTxn.FuncCommitTransaction(strUniqueID)
            Else
                StrApprMsg(0) = "0"
                strTxnFlg = "N"
                If dsDep.Tables("INT_tInstLdgrHdr").Rows(0)("InsGrpID") = 0 Then
                    dsDep.Tables("INT_tInstLdgrHdr").Rows(0)("InsGrpID") = 1
                End If
                objTxn.FuncRollbackTransaction(strUniqueID)
            End If
            If strMsgID <> "" Then
                strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, strMsgID, "Process", objTdll.FNReadResource(strMsgID, strLang, "MSG"), "")
                If strMsgs <> "" Then
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P042", "Process", strMsgs, "")
                End If
            End If
            StrApprMsg(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsDep, strerrmsg)
            Return StrApprMsg
        Catch
            If strTxnFlg = "Y" Then
                objTxn.FuncRollbackTransaction(strUniqueID)
            End If
            Throw
        Finally
            objTxn.FuncCloseConnection(strUniqueID)
        End Try


    End Function
    ''' <summary>
    ''' Builds the grid XML for an existing group. For M and V it refreshes the product and
    ''' AppropReq, then reads the group, branch, IDH flag and business date, checks the record
    ''' status (filling the modified-by entity values) and selects the ledger rows into the grid
    ''' layout from FnInitResultDS. Returns the grid XML, or "0" when no record or a Msg column
    ''' comes back, "2" for M and "3" for V when the select returns no tables. It also sets
    ''' strApprove and strReject.
    ''' </summary>
    Private Function FnGetTxnDetForEdit() As String
        Try
            Dim dR As DataRow
            Dim RowCount As Integer
            Dim UnqHdrID As Integer
            Dim HdrCount As Integer
            Dim TblCnt As Integer
            Dim j, i As Int32
            Dim Dvch As DataView
            Dim TxnAmt As Double
            Dim StrinfoVal() As String

            StrinfoVal = New String(2) {}
            UnqHdrID = 1
            HdrCount = 1
            dsDum = New DataSet
            dsHdrDet = New DataSet
            dsResult = New DataSet
            dsHdrUnqDet = New DataSet


            If strOperation = "M" Or strOperation = "V" Then

                strResult = objDal.Fn_SAM_sSelOprtnPrdID(strUniqueID, CType((dsDep.Tables("INT_tInstLdgrHdr").Rows(0)).Item("OprID"), String), strMnuId)
                If strResult(0) = "-1" Then dsDum = objTdll.FnXMLToDS(strResult(1), "")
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

            ' Header values for the selects below; InsGrpID must be numeric.
            With (dsDep.Tables("INT_tInstLdgrHdr").Rows(0))
                stroprID = CType(.Item("OprID"), String)
                intInsGrp = CType(.Item("InsGrpID"), Integer)
                strJVNo = ""
            End With

            strOprBrID = CType(dsDep.Tables("TBLCONTROL").Rows(0).Item("OprBrID"), String)
            strIDHFetch = CType(dsDep.Tables("TBLCONTROL").Rows(0).Item("CHKForIDH"), String)

            strBusnDt = CType(dsDep.Tables("INT_tInstLdgrHdr").Rows(0).Item("BusnDt"), String)
            Dim Opr As String

            ' Selection mode passed to the ledger select: H gives "Y", V gives "V", anything else
            ' "N".
            If strOperation = "H" Then
                Opr = "Y"
            ElseIf strOperation = "V" Then

                Opr = "V"
            Else
                Opr = "N"
            End If
            StrPrdType = objDal.Fn_SAM_sSelPrdType(strUniqueID, CType(dsDep.Tables("INT_tInstLdgrHdr").Rows(0)("PrdID"), String))

            If StrPrdType = "BRS" Then
                StrinfoVal = objDal.Func_BRS_sFetchRecdStat(strUniqueID, strOprBrID, intInsGrp, strBusnDt, strIDHFetch)
            Else
                StrinfoVal = objDal.Func_INT_sFetchRecdStat(strUniqueID, strOprBrID, intInsGrp, strBusnDt, strIDHFetch)
            End If

            ' Any status other than "0" is parsed; it becomes "-1" only when a row comes back,
            ' which also copies SendToEdit, LstModBy and LstModDt into the entity values.
            If StrinfoVal(0) <> "0" Then
                dsDum = objTdll.FnXMLToDS(StrinfoVal(1), "")
                If dsDum.Tables.Count > 0 Then
                    If dsDum.Tables(0).Rows.Count > 0 Then
                        objBnkSysGen.FnChngEntColValues(ColnEntVar, "evRecModifiedStatus", dsDum.Tables(0).Rows(0).Item("SendToEdit"))
                        objBnkSysGen.FnChngEntColValues(ColnEntVar, "evModifiedBy", dsDum.Tables(0).Rows(0).Item("LstModBy"))
                        objBnkSysGen.FnChngEntColValues(ColnEntVar, "evModifiedDate", dsDum.Tables(0).Rows(0).Item("LstModDt"))
                        StrinfoVal(0) = "-1"
                    Else
                        StrinfoVal(0) = "0"
                    End If
                Else
                    StrinfoVal(0) = "0"
                End If
            End If
            If StrinfoVal(0) <> "0" Then

                FnInitResultDS()
                If StrPrdType = "BRS" Then
                    StrinfoVal = objDal.Func_BRS_sInstLdgr_SEL(strUniqueID, strMnuId, strOprBrID, stroprID, strBusnDt, intInsGrp, Opr, strJVNo, strIDHFetch)
                Else
                    StrinfoVal = objDal.Func_INT_sInstLdgr_SEL(strUniqueID, strMnuId, strOprBrID, stroprID, strBusnDt, intInsGrp, Opr, strJVNo, strIDHFetch)
                End If
                dsDum = objTdll.FnXMLToDS(StrinfoVal(1), "")


                If dsDum.Tables.Count <> 0 Then
                    If Not dsDum.Tables(0).Columns.Contains("Msg") Then

                        ' One pass over table 0; the row count comes from table HdrCount (1) while
                        ' rows are read from table 0, so the select must return at least two
                        ' tables and table 0 must have at least as many rows as table 1.
                        TblCnt = 1
                        For j = 0 To TblCnt - 1



                            For i = 0 To dsDum.Tables(HdrCount).Rows.Count - 1

                                Dvch = New DataView(dsDum.Tables(j))
                                ' Restricts the default view to rows sharing this row's
                                ' InsGrpSlNo; the first of them supplies the header and voucher
                                ' fields and all of them supply the amounts. One grid row is added
                                ' per source row.
                                Dvch.Table.DefaultView.RowFilter = "InsGrpSlNo ='" & dsDum.Tables(j).Rows(i)("insgrpSlno") & "'"

                                Dvch.RowStateFilter = DataViewRowState.ModifiedCurrent
                                dR = dsResult.Tables(0).NewRow()
                                dsResult.Tables(0).Rows.Add(dR)
                                Dim dR1 As DataRow
                                dR1 = dsResult.Tables(0).Rows(RowCount)


                                ' The last row processed leaves its journal number in strJVNo and
                                ' its account, branch, product and currency in the header.
                                strJVNo = CType(Dvch.Table.DefaultView.Item(0)("TxnJVNo"), String)
                                dsDep.Tables("INT_tInstLdgrHdr").Rows(0)("AcctID") = Dvch.Table.DefaultView.Item(0)("AcctID")
                                dsDep.Tables("INT_tInstLdgrHdr").Rows(0)("BrID") = Dvch.Table.DefaultView.Item(0)("BrID")
                                dsDep.Tables("INT_tInstLdgrHdr").Rows(0)("PrdID") = Dvch.Table.DefaultView.Item(0)("PrdID")
                                dsDep.Tables("INT_tInstLdgrHdr").Rows(0)("CyID") = Dvch.Table.DefaultView.Item(0)("CyID")


                                ' PSH screens copy the first buying-entry row into the TBLCONTROL
                                ' share fields; the lookup must return a row.
                                If strScrID = "PSH" Then

                                    Dim dsBuyEntryDet As New DataSet
                                    Dim StrToInsertIntoBuyEntry() As String
                                    StrToInsertIntoBuyEntry = objDal.Func_INV_sBuyingEntry1SEL(dsDep.Tables("INT_tInstLdgrHdr").Rows(0)("AcctID"), dsDep.Tables("INT_tInstLdgrHdr").Rows(0)("PrdID"), dsDep.Tables("INT_tInstLdgrHdr").Rows(0)("BrID"), intInsGrp, dsDep.Tables("INT_tInstLdgrHdr").Rows(0)("OprID"), strBusnDt, strUniqueID, strOperation)
                                    dsBuyEntryDet = objTdll.FnXMLToDS(StrToInsertIntoBuyEntry(1), "")
                                    dsDep.Tables("TBLCONTROL").Rows(0)("Buyid") = dsBuyEntryDet.Tables(0).Rows(0)("Buyid")
                                    dsDep.Tables("TBLCONTROL").Rows(0)("BuyDate") = dsBuyEntryDet.Tables(0).Rows(0)("BuyDate")
                                    dsDep.Tables("TBLCONTROL").Rows(0)("Quantity") = dsBuyEntryDet.Tables(0).Rows(0)("Quantity")
                                    dsDep.Tables("TBLCONTROL").Rows(0)("DividendAmount") = dsBuyEntryDet.Tables(0).Rows(0)("DividendAmount")
                                    dsDep.Tables("TBLCONTROL").Rows(0)("NAVPrice") = dsBuyEntryDet.Tables(0).Rows(0)("NAVPrice")
                                    dsDep.Tables("TBLCONTROL").Rows(0)("Brokerageamt") = dsBuyEntryDet.Tables(0).Rows(0)("Brokerageamt")
                                    dsDep.Tables("TBLCONTROL").Rows(0)("NetRate") = dsBuyEntryDet.Tables(0).Rows(0)("NetRate")
                                    dsDep.Tables("TBLCONTROL").Rows(0)("STT") = dsBuyEntryDet.Tables(0).Rows(0)("STT")
                                    dsDep.Tables("TBLCONTROL").Rows(0)("TotalValue") = dsBuyEntryDet.Tables(0).Rows(0)("TotalValue")
                                    dsDep.Tables("TBLCONTROL").Rows(0)("BrokerCode") = dsBuyEntryDet.Tables(0).Rows(0)("BrokerCode")
                                    dsDep.Tables("TBLCONTROL").Rows(0)("IncomeCode") = dsBuyEntryDet.Tables(0).Rows(0)("IncomeCode")
                                    dsDep.Tables("TBLCONTROL").Rows(0)("FundType") = dsBuyEntryDet.Tables(0).Rows(0)("FundType")
                                    dsDep.Tables("TBLCONTROL").Rows(0)("LockInType") = dsBuyEntryDet.Tables(0).Rows(0)("LockInType")
                                    dsDep.Tables("TBLCONTROL").Rows(0)("InvestmentType") = dsBuyEntryDet.Tables(0).Rows(0)("InvestmentType")
                                    dsDep.Tables("TBLCONTROL").Rows(0)("VoucherDate") = dsBuyEntryDet.Tables(0).Rows(0)("VoucherDate")
                                    dsDep.Tables("TBLCONTROL").Rows(0)("VoucherNo") = dsBuyEntryDet.Tables(0).Rows(0)("VoucherNo")
                                    dsDep.Tables("TBLCONTROL").Rows(0)("BankAccount") = dsBuyEntryDet.Tables(0).Rows(0)("BankAccount")

                                End If


                                If strScrID = "US2" Then
                                    dsDep.Tables("INT_tInstLdgrHdr").Rows(0)("SunRevBrId") = Dvch.Table.DefaultView.Item(0)("SunRevBrId")
                                    dsDep.Tables("INT_tInstLdgrHdr").Rows(0)("SunRevBusnsDt") = Dvch.Table.DefaultView.Item(0)("SunRevBusnsDt")
                                    dsDep.Tables("INT_tInstLdgrHdr").Rows(0)("SunRevTxnId") = Dvch.Table.DefaultView.Item(0)("SunRevTxnId")
                                End If
                                dR1("HeadName") = Dvch.Table.DefaultView.Item(0)("SetlmntName")
                                dR1("BrID") = Dvch.Table.DefaultView.Item(0)("BrID")
                                dR1("PrdID") = Dvch.Table.DefaultView.Item(0)("PrdID")
                                dR1("AcctID") = Dvch.Table.DefaultView.Item(0)("AcctID")

                                dR1("TxnBranch") = Dvch.Table.DefaultView.Item(0)("TxnBrID")
                                dR1("TxnProduct") = Dvch.Table.DefaultView.Item(0)("TxnPrdID")
                                dR1("TxnACNo") = Dvch.Table.DefaultView.Item(0)("TxnAcctNo")
                                dR1("TxnJVNo") = Dvch.Table.DefaultView.Item(0)("TxnJVNo")
                                dR1("TxnChqSlNo") = ""
                                dR1("TxnChqNo") = Dvch.Table.DefaultView.Item(0)("InstrNo")
                                dR1("TxnDraweeBnk") = Dvch.Table.DefaultView.Item(0)("DrawnBnk")
                                dR1("TxnDraweeBrn") = Dvch.Table.DefaultView.Item(0)("DrawnBr")
                                dR1("TxnInFavour") = Dvch.Table.DefaultView.Item(0)("InFavourof")

                                dR1("GLType") = Dvch.Table.DefaultView.Item(0)("GLHeadIdCD")
                                dR1("GLHead") = Dvch.Table.DefaultView.Item(0)("GLHead")

                                ' A database null arrives as DBNull, which IsNothing does not
                                ' treat as Nothing, so the first branch runs and Convert.ToString
                                ' gives an empty string for it.
                                If Not IsNothing((Dvch.Table.DefaultView.Item(0)("InstrDt"))) Then
                                    dR1("TxnChqDt") = Convert.ToString(Dvch.Table.DefaultView.Item(0)("InstrDt"), cul)
                                Else
                                    dR1("TxnChqDt") = (Dvch.Table.DefaultView.Item(0)("InstrDt"))
                                End If

                                If Not IsNothing((Dvch.Table.DefaultView.Item(0)("ValueDt"))) Then
                                    dR1("ValueDt") = Convert.ToString(Dvch.Table.DefaultView.Item(0)("ValueDt"), cul)
                                Else
                                    dR1("ValueDt") = Dvch.Table.DefaultView.Item(0)("ValueDt")
                                End If

                                If Not IsNothing(Dvch.Table.DefaultView.Item(0)("AvailDt")) Then
                                    dR1("AvailDt") = Convert.ToString(Dvch.Table.DefaultView.Item(0)("AvailDt"), cul)
                                Else
                                    dR1("AvailDt") = Dvch.Table.DefaultView.Item(0)("AvailDt")
                                End If

                                dR1("Narration") = Dvch.Table.DefaultView.Item(0)("Narration")
                                dR1("Option") = Dvch.Table.DefaultView.Item(0)("SetGLHeadID")

                                dR1("PKID") = Dvch.Table.DefaultView.Item(0)("PK_ID")
                                dR1("IDHID") = Dvch.Table.DefaultView.Item(0)("IDHID")
                                dR1("AutoCr") = Dvch.Table.DefaultView.Item(0)("AutoCr")
                                dR1("GLHeadGrp") = Dvch.Table.DefaultView.Item(0)("GLHeadGrp")
                                dR1("VchType") = Dvch.Table.DefaultView.Item(0)("VchType")
                                dR1("InsGrpSlNo") = Dvch.Table.DefaultView.Item(0)("InsGrpSlNo")

                                dR1("AOprtnID") = Dvch.Table.DefaultView.Item(0)("AOprtnID")
                                dR1("DTXTAOprtnID") = Dvch.Table.DefaultView.Item(0)("DTXTAOprtnID")                                ''DTXTAOprtnID = Description of Purpose
                                dR1("DLTXTTrnProduct") = Dvch.Table.DefaultView.Item(0)("DLTXTTrnProduct")                          ''DLTXTTrnProduct = Description of Product
                                dR1("DLTXTTrnACNo") = Dvch.Table.DefaultView.Item(0)("DLTXTTrnACNo")                                ''DLTXTTrnACNo = Description of AccountID
                                dR1("DLTXTTrnBranchName") = Dvch.Table.DefaultView.Item(0)("DLTXTTrnBranchName")                    ''DLTXTTrnBranchName = Description of BrID
                                dR1("BRSID") = ""
                                dR1("IsIDH") = Dvch.Table.DefaultView.Item(0)("IsIDH")
                                dR1("GrdRecStatus") = Dvch.Table.DefaultView.Item(0)("GrdRecStatus")

                                dR1("TokenNo") = Dvch.Table.DefaultView.Item(0)("TokenNo")
                                dR1("OprID") = Dvch.Table.DefaultView.Item(0)("OprID")
                                dR1("Purpose") = ""


                                dR1("InsGrpID") = intInsGrp
                                ' HdrUnqID groups consecutive rows by TxnID: TxnIDs T1, T1, T2
                                ' give 1, 1, 2. Only the previous grid row is compared, so T1, T2,
                                ' T1 gives 1, 2, 3.
                                If RowCount = 0 Then
                                    dR1("HdrUnqID") = UnqHdrID
                                Else
                                    If Dvch.Table.DefaultView.Item(0)("TxnID") = dsResult.Tables(0).Rows(RowCount - 1).Item("TxnID") Then
                                        dR1("HdrUnqID") = dsResult.Tables(0).Rows(RowCount - 1).Item("HdrUnqID")
                                    Else
                                        UnqHdrID = UnqHdrID + 1
                                        dR1("HdrUnqID") = UnqHdrID
                                    End If
                                End If
                                dR1("TxnID") = Dvch.Table.DefaultView.Item(0)("TxnID")
                                dR1("FASTxnID") = Dvch.Table.DefaultView.Item(0)("FASTxnID")
                                dR1("CyID") = Dvch.Table.DefaultView.Item(0)("CyID")
                                dR1("TmpVch") = Dvch.Table.DefaultView.Item(0)("TmpVch")
                                ' BRS rows carry no reversal columns, so these are copied for
                                ' other products only.
                                If Not StrPrdType = "BRS" Then

                                    dR1("SunRevBrId") = Dvch.Table.DefaultView.Item(0)("SunRevBrId")
                                    dR1("SunRevBusnsDt") = Dvch.Table.DefaultView.Item(0)("SunRevBusnsDt")
                                    dR1("SunRevTxnId") = Dvch.Table.DefaultView.Item(0)("SunRevTxnId")
                                    dR1("SunReversed") = Dvch.Table.DefaultView.Item(0)("SunReversed")
                                End If

                                ' Sums the filtered rows into TxnAmount and puts each amount in
                                ' the column named by its GLHeadName, so H1 100 and H2 20 give
                                ' TxnAmount 120, H1 100, H2 20. Every GLHeadName must exist as a
                                ' column made by FnInitResultDS.
                                For inti = 0 To Dvch.Table.DefaultView.Count - 1

                                    TxnAmt = TxnAmt + CType(Dvch.Table.DefaultView.Item(inti)("TxnAmt"), Double)
                                    dR1("TxnAmount") = TxnAmt
                                    dR1(Dvch.Table.DefaultView.Item(inti)("GLHeadName")) = Dvch.Table.DefaultView.Item(inti)("TxnAmt")


                                Next
                                dR1 = Nothing
                                ' Reset so the next grid row starts its sum at zero.
                                TxnAmt = 0
                                RowCount = RowCount + 1

                                strApprove = Dvch.Table.DefaultView.Item(0)("Approve")
                                strReject = Dvch.Table.DefaultView.Item(0)("Reject")

                                ' Appropriation data is refreshed per grid row with that row's
                                ' account and value date.
                                FnFetchAppropDetEdit(Dvch)

                            Next
                        Next

                        ' H forces both flags to "N" after the loop, whatever the rows said.
                        If strOperation = "H" Then
                            strApprove = "N"
                            strReject = "N"
                        End If

                        Return objTdll.FnXMLInAttrFrmt(dsResult)
                    Else

                        strApprove = "N"
                        strReject = "N"
                        Return "0"
                    End If

                Else
                    If strOperation = "M" Then
                        strApprove = "Y"
                        strReject = "N"
                        Return "2"
                    ElseIf strOperation = "V" Then
                        strApprove = "Y"
                        strReject = "N"
                        Return "3"
                    End If

                End If
            Else
                strApprove = "N"
                strReject = "N"
                Return "0"
            End If
        Catch ex As Exception
            Throw
        End Try


    End Function
    ''' <summary>
    ''' Edit-time variant of FnFetchAppropDet: key values come from DView's first row and its
    ''' ValueDt is the second date for FnGetODAmt, share data comes from the stored selling entry,
    ''' and PendingApp and ActualApp are written back at the end unless a share code is returned
    ''' early. An account already present in ActualApp gets no new lookup.
    ''' </summary>
    Private Function FnFetchAppropDetEdit(ByVal DView As DataView) As String
        Try
            Dim dsDum As New DataSet
            Dim dsMain As New DataSet
            Dim dsMain1 As New DataSet
            Dim dvMain As DataView
            Dim strShareApp As String

            strOprtnType = objDal.Fn_SAM_sSelOprtnType(strUniqueID, stroprID)


            strPendingApp = "<Apprptn><ApprRec GLHeadName=" & Chr(34) & " OverDueAmt=" & Chr(34) & " PendAmt=" & Chr(34) & " /></Apprptn>"


            strPendingApp = dsDep.Tables("TBLCONTROL").Rows(0)("PendingApp")
            strActualApp = dsDep.Tables("TBLCONTROL").Rows(0)("ActualApp")

            If strPendingApp = "" Then

                strPendingApp = "<Apprptn><ApprRec GLHeadName=" & Chr(34) & Chr(34) & " OverDueAmt=" & Chr(34) & Chr(34) & " PendAmt=" & Chr(34) & Chr(34) & " /></Apprptn>"

            End If
            If strShareApp = "" Then

                strShareApp = "<Apprptn><ApprRec insGrpID=" & Chr(34) & " BusnDt=" & Chr(34) & " QuantityBought=" & Chr(34) & " NetRtPur=" & Chr(34) & " QuantitySold=" & Chr(34) & " RemainingQty=" & Chr(34) & " TotalValue=" & Chr(34) & " Quantity=" & Chr(34) & " /></Apprptn>"

            End If

            ' Single-column selling data is a code: ShareApp is cleared and the code is returned.
            If strMnuId = "SHCLO" Or strMnuId = "SHDIV" Then

                Dim StrShrAppPr() As String
                StrShrAppPr = objDal.Func_INV_sSellingEntry1SEL(CType(dsDep.Tables("INT_tInstLdgrHdr").Rows(0).Item("AcctID"), String), CType(dsDep.Tables("INT_tInstLdgrHdr").Rows(0).Item("PrdID"), String), CType(dsDep.Tables("INT_tInstLdgrHdr").Rows(0).Item("BrID"), String), CType(dsDep.Tables("INT_tInstLdgrHdr").Rows(0).Item("insgrpid"), String), CType(dsDep.Tables("INT_tInstLdgrHdr").Rows(0).Item("OprID"), String), CType(dsDep.Tables("INT_tInstLdgrHdr").Rows(0).Item("BusnDt"), String), strOperation, strUniqueID)
                If StrShrAppPr(0) = "-1" Then
                    dsMain = objTdll.FnXMLToDS(StrShrAppPr(1), "")
                    If dsMain.Tables.Count <> 0 Then
                        If dsMain.Tables(0).Rows.Count <> 0 Then
                            If dsMain.Tables(0).Columns.Count <> 1 Then


                                strShareApp = objTdll.FnXMLInAttrFrmt(dsMain)
                                dsDep.Tables("TBLCONTROL").Rows(0)("ShareApp") = strShareApp
                            Else
                                dsDep.Tables("TBLCONTROL").Rows(0)("ShareApp") = ""
                                Dim strID As String
                                strID = dsMain.Tables(0).Rows(0).Item(0)
                                Return strID
                            End If


                        End If
                    End If
                End If
            End If
            If strActualApp <> "" Then
                dsMain1 = objTdll.FnXMLToDS(strActualApp, "")

                dvMain = New DataView(dsMain1.Tables(0))

                dvMain.Table.DefaultView.RowFilter = "AcctID='" & DView.Table.DefaultView.Item(0)("AcctID") & "' and PrdID='" & DView.Table.DefaultView.Item(0)("PrdID") & "' and BrID='" & DView.Table.DefaultView.Item(0)("BrID") & "'"
                If dvMain.Table.DefaultView.Count = 0 Then

                    dsMain = objTdll.FnXMLToDS(ObjApprptn.FnGetODAmt(strUniqueID, DView.Table.DefaultView.Item(0)("AcctID"), DView.Table.DefaultView.Item(0)("PrdID"), DView.Table.DefaultView.Item(0)("BrID"), dsDep.Tables("INT_tInstLdgrHdr").Rows(0).Item("OprID"), Me.strBusnDt, DView.Table.DefaultView.Item(0)("ValueDt"), strOprtnType), "")


                    If strActualApp = "" Then
                        strActualApp = strActualApp + objTdll.FnXMLInAttrFrmt(dsMain)
                    Else
                        Dim str1 As String
                        str1 = objTdll.FnXMLInAttrFrmt(dsMain).Replace("<Apprptn>", "")
                        ' Pending and actual both become the stored list with the new records
                        ' appended, using the same tag splice as FnFetchAppropDet.
                        strPendingApp = strActualApp.Replace("</Apprptn>", str1)
                        str1 = objTdll.FnXMLInAttrFrmt(dsMain).Replace("<Apprptn>", "")
                        strActualApp = strActualApp.Replace("</Apprptn>", str1)
                    End If

                End If

            Else

                ' With no stored data both strings receive the fetched records; an empty result
                ' keeps their previous values.
                dsDum = objTdll.FnXMLToDS(ObjApprptn.FnGetODAmt(strUniqueID, DView.Table.DefaultView.Item(0)("AcctID"), DView.Table.DefaultView.Item(0)("PrdID"), DView.Table.DefaultView.Item(0)("BrID"), dsDep.Tables("INT_tInstLdgrHdr").Rows(0).Item("OprID"), Me.strBusnDt, DView.Table.DefaultView.Item(0)("ValueDt"), strOprtnType), "")


                If dsDum.Tables.Count <> 0 Then
                    If dsDum.Tables(0).Rows.Count <> 0 Then

                        strActualApp = objTdll.FnXMLInAttrFrmt(dsDum)
                        strPendingApp = objTdll.FnXMLInAttrFrmt(dsDum)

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
    ''' Creates the ITEMDET grid table: fixed leading columns, then one column per GLHeadName
    ''' returned by Func_SAM_sSelOprsOptions with flag "F", then the voucher, instrument and
    ''' reversal columns. FnGetTxnDetForEdit fills the GL-head columns by name, so a head name equal
    ''' to another head or to a fixed column makes Add throw a DuplicateNameException.
    ''' </summary>
    Private Function FnInitResultDS() 'According to the schema of datasource used in grid in UI
        Try

            Dim i As Integer
            Dim DGDRcvColnDef As DataColumnCollection

            Dim strOprsOptResult() As String
            strOprsOptResult = New String(2) {}

            dsResult = New DataSet
            dsResult.Tables.Add("ITEMDET")

            DGDRcvColnDef = dsResult.Tables(0).Columns
            strOprsOptResult = objDal.Func_SAM_sSelOprsOptions(strUniqueID, stroprID, strMnuId, strOprBrID, "F")
            dsHdrDet = New DataSet
            dsHdrDet = objTdll.FnXMLToDS(strOprsOptResult(1), "")

            With DGDRcvColnDef
                .Add("HeadName", Type.GetType("System.String"))
                .Add("BrID", Type.GetType("System.String"))
                .Add("PrdID", Type.GetType("System.String"))
                .Add("AcctID", Type.GetType("System.String"))
                .Add("TxnAmount", Type.GetType("System.String"))
                ' Columns are added in options order, so the GL-head block sits between TxnAmount
                ' and TxnBranch.
                For i = 0 To dsHdrDet.Tables(0).Rows.Count - 1
                    .Add(CType(dsHdrDet.Tables(0).Rows(i).Item("GLHeadName"), String), Type.GetType("System.String"))
                Next

                ''voucher entry for journal entry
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
                .Add("DTXTAOprtnID", Type.GetType("System.String"))                                 ''DTXTAOprtnID = Description of Purpose
                .Add("DLTXTTrnProduct", Type.GetType("System.String"))                              ''DLTXTTrnProduct = Description of Product
                .Add("DLTXTTrnACNo", Type.GetType("System.String"))                                 ''DLTXTTrnACNo = Description of AccountID
                .Add("DLTXTTrnBranchName", Type.GetType("System.String"))                           ''DLTXTTrnBranchName = Description of BrID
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


        Catch
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Parses the screen XML into a new DS, stamps TBLCONTROL.TxnSrc as "M", writes the rebuilt XML
    ''' back through the ByRef strXML, and loads the request fields from the entity values and
    ''' header row. It must run before the helpers that read those fields. For example menu PSH,
    ''' user U1 and log time T give strUniqueID "PSHU1T". InsGrpID must convert to Int32.
    ''' </summary>
    Private Function FnAsgnXMLToStrVar(ByRef strXML As String, ByRef Coln() As Collection, ByRef DS As DataSet)
        Try

            DS = New DataSet
            dsHdrDet = New DataSet
            objXMLMsg.FuncGetXMLString(strXML, Coln, DS, strerrmsg, XMLSchema)
            DS.Tables("TBLCONTROL").Rows(0)("TxnSrc") = "M"
            ' strXML is ByRef, so the caller's string now holds the stamped XML.
            strXML = objXMLMsg.FuncSetXMLString(Coln, DS, strerrmsg)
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
            strUniqueID = strMnuId & strUserID & strLogDt
            strBsnsXML = DS.Tables("TBLCONTROL").Rows(0)("BOXML")

            strScrKeyVal = "OprID|BrID|PrdID|AcctID|BusnDt"
            strScrMnVal = DS.Tables(strTName).Rows(0)("OprID") + "|" + DS.Tables(strTName).Rows(0)("BrID") + "|" + DS.Tables(strTName).Rows(0)("PrdID") + "|" + DS.Tables(strTName).Rows(0)("AcctID") + "|" + strBusnDt

            intInsGrp = CType(DS.Tables(strTName).Rows(0)("InsGrpID"), Int32)
            stroprID = CType(DS.Tables(strTName).Rows(0)("OprID"), String)
            strIDHFetch = CType(DS.Tables("TBLCONTROL").Rows(0)("CHKForIDH"), String)
            strPKID = CType(DS.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID"), String)

        Catch
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Routes NC and GC to insert, MC to update, A and VA to approve and R to reject; any other
    ''' tag returns an empty result.
    ''' </summary>
    Private Function FnConfirm(ByVal XMLStr As String, ByVal AllowOverride As Boolean) As String()
        Dim dsHdrAppTrue As DataSet
        Dim DsHdrAcctID As DataSet
        Dim StrRet As Object
        Dim StrLclRet() As String

        Try

            StrLclRet = New String(2) {}
            DsHdrAcctID = New DataSet
            dsHdrAppTrue = New DataSet

            ' Each branch reparses XMLStr itself but relies on the operation tag and keys set by
            ' FnAsgnXMLToStrVar in FnSetToDB.
            If strOperation = "NC" Or strOperation = "GC" Then

                StrLclRet = FnInsertTransDet(XMLStr, AllowOverride)

            ElseIf strOperation = "MC" Then


                StrLclRet = FnUpdateTransDet(XMLStr, AllowOverride)
            ElseIf strOperation = "A" Or strOperation = "VA" Then

                StrLclRet = FnApproveTransDet(XMLStr, AllowOverride)
            ElseIf strOperation = "R" Then

                StrLclRet = FnReject(XMLStr, AllowOverride)
            End If
            Return StrLclRet

        Catch
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Saves the screen as a draft in its own transaction: an empty HDU_PK_ID inserts a new draft
    ''' keyed by strScrMnVal, otherwise the draft with that id is updated with the whole dataset
    ''' XML. "0" rolls back with P026; any other result commits with P005. strScrMnVal, strMnuId and
    ''' strLogDt come from FnAsgnXMLToStrVar.
    ''' </summary>
    Private Function FnSetDraft(ByVal strXml As String) As String()


        Try
            Dim StrLclRet(2) As String

            objXMLMsg.FuncGetXMLString(strXml, ColnEntVar, dsDep, strerrmsg, XMLSchema)
            strConn = objBConfg.GetCnStr()
            objTxn.FuncCreateConnection(strUniqueID, strConn)

            objTxn.FuncBeginTransaction(strUniqueID, TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.Serializable)
            strTxnFlg = "Y"


            With objDraft
                If dsDep.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID") = "" Then
                    StrLclRet = .FnInsertDraft(strUniqueID, strMnuId, strScrMnVal, strOprBrID, "", objTdll.FnDSToXML(dsDep), strUserID, strLogDt)
                Else
                    StrLclRet = .FnUpdateDraft(strUniqueID, CType(dsDep.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID"), String), "", objTdll.FnDSToXML(dsDep), strUserID, strLogDt)
                End If
            End With

            If StrLclRet(0) = "0" Then
                objTxn.FuncRollbackTransaction(strUniqueID)
                strTxnFlg = "N"
                strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P026", "Process", objTdll.FNReadResource("P026", strLang, "MSG"), "")
            Else
                objTxn.FuncCommitTransaction(strUniqueID)
                strTxnFlg = "N"
                strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P005", "Process", objTdll.FNReadResource("P005", strLang, "MSG"), "")
            End If

            StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsDep, strerrmsg)

            Return StrLclRet
        Catch
            If strTxnFlg = "Y" Then
                objTxn.FuncRollbackTransaction(strUniqueID)
            End If
            Throw

        Finally
            objTxn.FuncCloseConnection(strUniqueID)
        End Try

    End Function
    ''' <summary>
    ''' Rejects a pending entry in one transaction: reject the unauthorized record, reject the
    ''' ledger entry, write history, and for share menus reject the share entry. Each step runs only
    ''' if the previous returned "-1"; the end result commits with P004 or rolls back with Err006.
    ''' It reads dsDep and the fields without reparsing Xmlstr, so FnAsgnXMLToStrVar must have run.
    ''' </summary>
    Private Function FnReject(ByVal Xmlstr As String, ByVal AllowOverride As Boolean) As String()
        Try
            Dim StrLclRet() As String

            StrLclRet = New String(2) {}


            strConn = objBConfg.GetCnStr()
            objTxn.FuncCreateConnection(strUniqueID, strConn)

            objTxn.FuncBeginTransaction(strUniqueID, TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.Serializable)
            strTxnFlg = "Y"

            strBrID = CType(dsDep.Tables("INT_tInstLdgrHdr").Rows(0).Item("BrID"), String)
            strPrdID = CType(dsDep.Tables("INT_tInstLdgrHdr").Rows(0).Item("PrdID"), String)
            strAcctID = CType(dsDep.Tables("INT_tInstLdgrHdr").Rows(0).Item("AcctID"), String)

            ' Approval XML built from stroprID, intInsGrp and the other fields set by the last
            ' parse.
            StrLclRet = objApprval.FnRejectTXN(strUniqueID, FnRtnXMLForApprvl())

            If StrLclRet(0) = "-1" Then
                StrLclRet = objDal.Func_INT_sInstLdgr_RJT(strUniqueID, strOprBrID, intInsGrp, strBusnDt, AllowOverride)

                If StrLclRet(0) = "-1" Then
                    StrLclRet = objDal.Func_INT_sINSInstLdgr_H(strOprBrID, intInsGrp, strBusnDt, strUniqueID)
                End If
            End If
            Dim strRet(2) As String

            If StrLclRet(0) = "-1" Then
                If strMnuId = "PSH" Or strMnuId = "SHCLO" Or strMnuId = "SHDIV" Then

                    strRet = objDal.Func_INV_sShareEntry1REJ(strAcctID, strPrdID, strBrID, CType(intInsGrp, String), stroprID, strBusnDt, strUniqueID)
                    If strRet(0) = "0" Then
                        StrLclRet(0) = "0"
                        StrLclRet(1) = strRet(1)
                    End If
                End If

            End If

            If StrLclRet(0) = "-1" Then


                strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P004", "Process", objTdll.FNReadResource("P004", strLang, "MSG"), "")
                objTxn.FuncCommitTransaction(strUniqueID)
                strTxnFlg = "N"

            Else
                strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "Err006", "Error", objTdll.FNReadResource("Err006", strLang, "MSG"), "")
                objTxn.FuncRollbackTransaction(strUniqueID)
                strTxnFlg = "N"

            End If
            StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsDep, strerrmsg)
            Return StrLclRet
        Catch
            If strTxnFlg = "Y" Then
                objTxn.FuncRollbackTransaction(strUniqueID)
            End If
            Throw
        Finally
            objTxn.FuncCloseConnection(strUniqueID)
        End Try


    End Function
    ''' <summary>
    ''' Fetch dispatcher: V, M and H read an existing group through FnFetchForEdit, G and U read a
    ''' draft or unauthorized record through FnFetchForHDU. For every tag except G and H the record
    ''' status and the approve/reject flags are then pushed into the entity values. Other tags
    ''' return an array of Nothing.
    ''' </summary>
    Private Function FnSelect(ByVal strXML As String) As String()
        Try
            Dim StrLclRet(2) As String

            objXMLMsg.FuncGetXMLString(strXML, ColnEntVar, dsDep, strerrmsg, XMLSchema)

            Select Case strOperation

                Case "V", "M", "H"
                    StrLclRet = FnFetchForEdit()
                Case "G", "U"
                    StrLclRet = FnFetchForHDU(strXML)

            End Select

            If Not strOperation = "G" And Not strOperation = "H" Then
                objBnkSys.FnReturnRecStatusTxn(strUniqueID, strLang, FnRtnXMLForApprvl(), ColnEntVar, strApprove, strReject)
            End If
            Return StrLclRet
        Catch
            Throw
        End Try

    End Function
    ''' <summary>
    ''' Prints a voucher for P. With BOXML present it runs BR validation on the unescaped screen
    ''' XML, picks report code VCH_Int from the first BOXML row's Option, resolves each report
    ''' parameter and stores the report URL in TBLCONTROLDEF.URL. Validation failure returns its
    ''' message; a missing report code gives V245 and a failed parameter lookup V002. Empty BOXML
    ''' returns "-1" with no report.
    ''' </summary>
    Private Function Fnprint(ByVal strXML As String, ByVal AllowOverride As Boolean)

        Dim StrLclRet(3) As String
        Dim dsBOmap As System.Data.DataSet
        Dim strBO As String
        Dim ds As New System.Data.DataSet
        Dim StrRet(2) As String
        Dim i As Int32


        Try
            Dim strURL As String = ""
            StrRet(0) = "-1"

            objXMLMsg.FuncGetXMLString(strXML, ColnEntVar, dsDep, strerrmsg, XMLSchema)
            If strBsnsXML <> "" Then
                dsBOmap = objTdll.FnXMLToDS(strBsnsXML, "")
                ' Element-format copy of BOXML, used as the value of every X-section report
                ' parameter.
                strBO = objTdll.FnXMLInEltFrmt(dsBOmap)

                strConn = objBConfg.GetCnStr()
                objTxn.FuncCreateConnection(strUniqueID, strConn)

                Dim dsDBOXML As New System.Data.DataSet
                If dsDep.Tables("TBLCONTROL").Rows(0)("BOXML") <> "" Then
                    dsDBOXML = objTdll.FnXMLToDS(dsDep.Tables("TBLCONTROL").Rows(0)("BOXML"), "")
                End If
                StrLclRet(0) = "-1" : ScrXmlCaption = ScrXmlCaption
                Dim xmlstr As String
                ' Unescapes in this order so that single-escaped and double-escaped markup both
                ' come back, e.g. "&lt;X&gt;" and "&amp;lt;X&amp;gt;" both become "<X>". A "&lt;"
                ' replace does not match inside "&amp;lt;".
                xmlstr = strXML.Replace("&lt;", "<")
                xmlstr = xmlstr.Replace("&gt;", ">")
                xmlstr = xmlstr.Replace("&amp;gt;", ">")
                xmlstr = xmlstr.Replace("&amp;lt;", "<")
                ' BR validation receives the unescaped screen XML under one MAINTAG root.
                Dim slct As String = "<MAINTAG>" + xmlstr + "</MAINTAG>"
                StrRet = objBRVld.FnBrValidation(strMnuId, slct, strOperation, strUniqueID, strLang, False, ScrXmlCaption, strLogDt, strUserID, "", "")

                If StrRet(0) = "-1" Then
                    StrRptCode = ""

                    If dsDBOXML.Tables.Count > 0 Then
                        Dim strBrTrnFlag As String = dsDBOXML.Tables(0).Rows(0).Item("Option")

                        ' The report code is set only when the first BOXML row's Option is neither
                        ' TCSH nor BCSH (case-insensitive). StrRptCode is cleared for each print,
                        ' so these options end with V245.
                        If UCase(strBrTrnFlag) <> "TCSH" And UCase(strBrTrnFlag) <> "BCSH" Then

                            StrRptCode = "VCH_Int"
                        End If

                    End If

                    If StrRptCode <> "" Then
                        StrRet = New DAL_Reports.DAL_Report().FnGetParamByOrder(strUniqueID, StrRptCode)

                        If StrRet(0) = "-1" Then
                            ds = objTdll.FnXMLToDS(StrRet(1), "")
                            ' One slot per report parameter; after the loop each holds
                            ' "Name=value".
                            Dim ptypenm(ds.Tables(0).Rows.Count - 1) As String
                            Dim ptype(ds.Tables(0).Rows.Count - 1) As String
                            Dim ptypetblnm(ds.Tables(0).Rows.Count - 1) As String
                            Dim strtype As String

                            For i = 0 To ds.Tables(0).Rows.Count - 1
                                ptypenm(i) = CType(ds.Tables(0).Rows(i)("ParameterName"), String)
                                ptypetblnm(i) = CType(ds.Tables(0).Rows(i)("ParamTblName"), String)
                                ptype(i) = CType(ds.Tables(0).Rows(i)("ParameterField"), String)
                                strtype = CType(ds.Tables(0).Rows(i)("ParamSection"), String)
                                ' D reads a dsDep field through FnGetFldValues, H a session entity
                                ' value, X the BOXML element text, V the stored ParamValue; other
                                ' sections leave the bare name. For example name p1, section H,
                                ' field evBrId gives "p1=" followed by the login branch.
                                If strtype = "D" Then
                                    ptypenm(i) = ptypenm(i) & "=" & FnGetFldValues(dsDep, ptypetblnm(i), ptype(i))
                                ElseIf strtype = "H" Then
                                    ptypenm(i) = ptypenm(i) & "=" & objBnkSysGen.FnRtnEntColValue(ColnEntVar, ptype(i))
                                ElseIf strtype = "X" Then
                                    ptypenm(i) = ptypenm(i) & "=" & strBO
                                ElseIf strtype = "V" Then
                                    ptypenm(i) = ptypenm(i) + "=" + ds.Tables(0).Rows(i)("ParamValue")
                                End If
                            Next

                            ' The connection is closed before the report viewer runs; the Finally
                            ' block closes it again.
                            objTxn.FuncCloseConnection(strUniqueID)

                            StrRet(0) = "-1"

                            strURL = New OM_Reports.Report().ViewReport(strUniqueID, StrRptCode, strUserID, ptypenm)
                            dsDep.Tables("TBLCONTROLDEF").Rows(0)("URL") = strURL
                            StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsDep, strerrmsg)
                        Else
                            StrRet(0) = "0"
                            strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "V002", "Validation", objTdll.FNReadResource("V002", strLang, "MSG"), "")
                            StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsDep, strerrmsg)
                        End If
                    Else
                        StrRet(0) = "0"
                        strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "V245", "Validation", objTdll.FNReadResource("V245", strLang, "MSG"), "")
                        StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsDep, strerrmsg)
                    End If

                Else
                    StrRet(0) = "0"
                    strerrmsg = StrRet(1)
                End If
            End If

            StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsDep, strerrmsg)

            Return StrRet

        Catch ex As Exception
            Throw
        Finally
            objTxn.FuncCloseConnection(strUniqueID)
        End Try

    End Function

    ''' <summary>
    ''' Returns field FieldName of row 0 of the first table named TableName as a string, or "Null"
    ''' when that value is empty or only spaces. If no table has that name, the loop ends and the
    ''' function returns Nothing. The matching table must have a row.
    ''' </summary>
    Public Function FnGetFldValues(ByVal Ds As DataSet, ByVal TableName As String, ByVal FieldName As String) As String
        Try
            Dim Value As Object
            Dim k As Int32
            For k = 0 To Ds.Tables.Count - 1
                If Ds.Tables(k).TableName = TableName Then
                    Value = CType(Ds.Tables(k).Rows(0).Item(FieldName), Object)
                    ' For example "  " trims to length 0 and becomes "Null", while "A1" is
                    ' returned unchanged.
                    If Len(Trim(CType(Value, String))) = 0 Then
                        Value = "Null"
                    End If
                    Return CType(Value, String)
                End If
            Next

        Catch ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Loads a record for U or G. U reads the unauthorized record by strPKID, then the approval
    ''' details (operation, group, business date), the header count and the key record, fills the
    ''' header, adds buying-entry data for PSH and reversal fields for US2, and stores the grid XML
    ''' from FnGetTxnDetForEdit in BOXML. G reads the draft by strPKID and copies its tags into the
    ''' screen. Status "-1" means loaded; anything else adds V017.
    ''' </summary>
    Private Function FnFetchForHDU(ByVal strXml As String) As String()
        Dim StrUnAuth() As String
        Dim HdrCnt As Int32
        Dim StrLclRetVal As String = "0"
        Try
            Dim StrLclRet(2) As String

            StrUnAuth = New String(2) {}
            dsApproval = New DataSet
            ' dsDep is replaced by a fresh parse below, so earlier changes to it are dropped.
            dsDep = New DataSet

            strConn = objBConfg.GetCnStr()
            objTxn.FuncCreateConnection(strUniqueID, strConn)

            objXMLMsg.FuncGetXMLString(strXml, ColnEntVar, dsDep, strerrmsg, XMLSchema)

            Select Case strOperation
                Case "U"

                    If strOperation = "M" Or strOperation = "U" Or strOperation = "V" Then
                        strResult = objDal.Fn_SAM_sSelOprtnPrdID(strUniqueID, CType((dsDep.Tables("INT_tInstLdgrHdr").Rows(0)).Item("OprID"), String), strMnuId)
                        If strResult(0) = "-1" Then dsDum = objTdll.FnXMLToDS(strResult(1), "")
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

                    StrPrdType = objDal.Fn_SAM_sSelPrdType(strUniqueID, CType(dsDep.Tables("INT_tInstLdgrHdr").Rows(0)("PrdID"), String))
                    If StrPrdType = "BRS" Then
                        StrUnAuth = objDal.Func_BRS_sSelUNAuthorisedRec(strUniqueID, strPKID)
                    Else
                        StrUnAuth = objDal.Func_INT_sSelUNAuthorisedRec(strUniqueID, strPKID)
                    End If

                    If StrUnAuth(0) = "-1" Then
                        dsApproval = objTdll.FnXMLToDS(StrUnAuth(1), "")
                        With dsApproval
                            If .Tables(0).Rows.Count <> 0 Then
                                ' The unauthorized record supplies the group and operation written
                                ' to the header.
                                dsDep.Tables(strTName).Rows(0)("InsGrpID") = .Tables(0).Rows(0)("InsGrpID")
                                dsDep.Tables(strTName).Rows(0)("OprID") = .Tables(0).Rows(0)("OprID")
                            End If
                        End With
                        StrUnAuth = objApprval.FnGETUnAuthTXN(strUniqueID, strPKID)
                        If StrUnAuth(0) = "-1" Then
                            dsApproval = New DataSet
                            dsApproval = objTdll.FnXMLToDS(StrUnAuth(1), "")


                            With dsApproval
                                If .Tables(0).Rows.Count <> 0 Then
                                    strOprBrID = strOprBrID
                                    stroprID = .Tables(0).Rows(0).Item("OprtnID")
                                    intInsGrp = .Tables(0).Rows(0)("InsGrpID")
                                    ' Reformatted to day-month-year with two-digit day and month;
                                    ' the header-count and BRS key lookups use this text, while
                                    ' the non-BRS key lookup uses the approval row's own BusnDt.
                                    strBusnDt = Format(CDate(strBusnDt), "dd-MM-yyyy")

                                    If StrPrdType = "BRS" Then
                                        StrUnAuth = objDal.Func_BRS_sSelHdrCntForInsGrpID(strUniqueID, strOprBrID, intInsGrp, strBusnDt)
                                    Else
                                        StrUnAuth = objDal.Func_INT_sSelHdrCntForInsGrpID(strUniqueID, strOprBrID, intInsGrp, strBusnDt)
                                    End If

                                    ' An empty count leaves HdrCnt at 0.
                                    If StrUnAuth(1) <> "" Then
                                        HdrCnt = CType(StrUnAuth(1), Int32)
                                    End If


                                    Dim dsKeyRecs As New DataSet
                                    Dim strApprBusnDt As String
                                    strApprBusnDt = CType(dsApproval.Tables(0).Rows(0)("BusnDt"), String)

                                    If StrPrdType = "BRS" Then
                                        StrUnAuth = objDal.Fn_BRS_GetKeyRecs(strUniqueID, stroprID, strOprBrID, CType(intInsGrp, String), strBusnDt)
                                    Else
                                        StrUnAuth = objDal.FnGetKeyRecs(strUniqueID, stroprID, strOprBrID, CType(intInsGrp, String), strApprBusnDt)
                                    End If

                                    If StrUnAuth(0) = "-1" Then
                                        dsKeyRecs = objTdll.FnXMLToDS(StrUnAuth(1), "")
                                        dsDep.Tables(strTName).Rows(0)("BrID") = dsKeyRecs.Tables(0).Rows(0)("BrId")
                                        dsDep.Tables(strTName).Rows(0)("PrdID") = dsKeyRecs.Tables(0).Rows(0)("PrdID")
                                        dsDep.Tables(strTName).Rows(0)("AcctID") = dsKeyRecs.Tables(0).Rows(0)("AcctID")
                                        dsDep.Tables(strTName).Rows(0)("CyID") = strCyID

                                        If strScrID = "PSH" Then
                                            Dim dsBuyEntryDet As New DataSet
                                            Dim StrToInsertIntoBuyEntry() As String
                                            StrToInsertIntoBuyEntry = objDal.Func_INV_sBuyingEntry1SEL(CType(dsDep.Tables("INT_tInstLdgrHdr").Rows(0).Item("AcctID"), String), CType(dsDep.Tables("INT_tInstLdgrHdr").Rows(0).Item("PrdID"), String), CType(dsDep.Tables("INT_tInstLdgrHdr").Rows(0).Item("BrID"), String), intInsGrp, CType(dsDep.Tables("INT_tInstLdgrHdr").Rows(0).Item("OprID"), String), strBusnDt, strUniqueID, strOperation)
                                            dsBuyEntryDet = objTdll.FnXMLToDS(StrToInsertIntoBuyEntry(1), "")
                                            dsDep.Tables("TBLCONTROL").Rows(0)("Buyid") = dsBuyEntryDet.Tables(0).Rows(0)("Buyid")
                                            dsDep.Tables("TBLCONTROL").Rows(0)("BuyDate") = dsBuyEntryDet.Tables(0).Rows(0)("BuyDate")
                                            dsDep.Tables("TBLCONTROL").Rows(0)("Quantity") = dsBuyEntryDet.Tables(0).Rows(0)("Quantity")
                                            dsDep.Tables("TBLCONTROL").Rows(0)("DividendAmount") = dsBuyEntryDet.Tables(0).Rows(0)("DividendAmount")
                                            dsDep.Tables("TBLCONTROL").Rows(0)("NAVPrice") = dsBuyEntryDet.Tables(0).Rows(0)("NAVPrice")
                                            dsDep.Tables("TBLCONTROL").Rows(0)("Brokerageamt") = dsBuyEntryDet.Tables(0).Rows(0)("Brokerageamt")
                                            dsDep.Tables("TBLCONTROL").Rows(0)("NetRate") = dsBuyEntryDet.Tables(0).Rows(0)("NetRate")
                                            dsDep.Tables("TBLCONTROL").Rows(0)("STT") = dsBuyEntryDet.Tables(0).Rows(0)("STT")
                                            dsDep.Tables("TBLCONTROL").Rows(0)("TotalValue") = dsBuyEntryDet.Tables(0).Rows(0)("TotalValue")
                                            dsDep.Tables("TBLCONTROL").Rows(0)("BrokerCode") = dsBuyEntryDet.Tables(0).Rows(0)("BrokerCode")
                                            dsDep.Tables("TBLCONTROL").Rows(0)("IncomeCode") = dsBuyEntryDet.Tables(0).Rows(0)("IncomeCode")
                                            dsDep.Tables("TBLCONTROL").Rows(0)("FundType") = dsBuyEntryDet.Tables(0).Rows(0)("FundType")
                                            dsDep.Tables("TBLCONTROL").Rows(0)("LockInType") = dsBuyEntryDet.Tables(0).Rows(0)("LockInType")
                                            dsDep.Tables("TBLCONTROL").Rows(0)("InvestmentType") = dsBuyEntryDet.Tables(0).Rows(0)("InvestmentType")
                                            dsDep.Tables("TBLCONTROL").Rows(0)("VoucherDate") = dsBuyEntryDet.Tables(0).Rows(0)("VoucherDate")
                                            dsDep.Tables("TBLCONTROL").Rows(0)("VoucherNo") = dsBuyEntryDet.Tables(0).Rows(0)("VoucherNo")
                                            dsDep.Tables("TBLCONTROL").Rows(0)("BankAccount") = dsBuyEntryDet.Tables(0).Rows(0)("BankAccount")
                                        End If

                                        If strScrID = "US2" Then
                                            dsDep.Tables(strTName).Rows(0)("SunRevBrId") = dsKeyRecs.Tables(0).Rows(0)("SunRevBrId")
                                            dsDep.Tables(strTName).Rows(0)("SunRevBusnsDt") = dsKeyRecs.Tables(0).Rows(0)("SunRevBusnsDt")
                                            dsDep.Tables(strTName).Rows(0)("SunRevTxnId") = dsKeyRecs.Tables(0).Rows(0)("SunRevTxnId")

                                        End If
                                        dsDep.Tables("TBLCONTROL").Rows(0)("HdrCnt") = HdrCnt
                                        StrLclRetVal = FnGetTxnDetForEdit()

                                    End If

                                    ' StrLclRetVal stays "0" when the key lookup fails, which
                                    ' reports failure; otherwise the grid XML goes into BOXML.
                                    If Not StrLclRetVal = "0" Then
                                        dsDep.Tables("TBLCONTROL").Rows(0)("BOXML") = StrLclRetVal
                                        StrUnAuth(0) = "-1"
                                    Else
                                        StrUnAuth(0) = "0"
                                    End If
                                End If
                            End With
                        End If
                    End If

                Case "G"

                    StrUnAuth = objDraft.FnGetDraft(strUniqueID, strPKID)

                    ' Same four-step unescape as Fnprint, so single- and double-escaped draft
                    ' markup both parse.
                    StrUnAuth(1) = StrUnAuth(1).Replace("&lt;", "<")
                    StrUnAuth(1) = StrUnAuth(1).Replace("&gt;", ">")
                    StrUnAuth(1) = StrUnAuth(1).Replace("&amp;gt;", ">")
                    StrUnAuth(1) = StrUnAuth(1).Replace("&amp;lt;", "<")

                    ' GetTagValue gives the inner XML of the first element with that tag, or ""
                    ' when the tag is missing.
                    dsDep.Tables("TBLCONTROL").Rows(0)("BOXML") = GetTagValue(StrUnAuth(1), "BOXML")
                    dsDep.Tables("TBLCONTROL").Rows(0)("HdrCnt") = GetTagValue(StrUnAuth(1), "HdrCnt")
                    dsDep.Tables(strTName).Rows(0)("OprID") = GetTagValue(StrUnAuth(1), "OprID")
                    dsDep.Tables(strTName).Rows(0)("BrID") = GetTagValue(StrUnAuth(1), "BrID")
                    dsDep.Tables(strTName).Rows(0)("DBrID") = GetTagValue(StrUnAuth(1), "DBrID")
                    dsDep.Tables(strTName).Rows(0)("PrdID") = GetTagValue(StrUnAuth(1), "PrdID")
                    dsDep.Tables(strTName).Rows(0)("AcctID") = GetTagValue(StrUnAuth(1), "AcctID")
                    dsDep.Tables(strTName).Rows(0)("DAcctID") = GetTagValue(StrUnAuth(1), "DAcctID")
                    dsDep.Tables(strTName).Rows(0)("InsGrpID") = GetTagValue(StrUnAuth(1), "InsGrpID")
                    dsDep.Tables(strTName).Rows(0)("CyID") = strCyID
                    dsDep.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID") = strPKID

            End Select

            If StrUnAuth(0) <> "-1" Then
                strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "V017", "Process", objTdll.FNReadResource("V017", strLang, "MSG"), "")

            End If

            ' The operation tag is echoed to the screen in TBLCONTROL.Oprtn for both U and G.
            dsDep.Tables("TBLCONTROL").Rows(0)("Oprtn") = strOperation
            StrUnAuth(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsDep, strerrmsg)
            Return StrUnAuth
        Catch
            objTxn.FuncCloseConnection(strUniqueID)
            Throw
        Finally
            objTxn.FuncCloseConnection(strUniqueID)
        End Try
    End Function
    ''' <summary>
    ''' Loads an existing group for M, H or V: FnGetTxnDetForEdit returns grid XML or a code; "2"
    ''' gives V038, "0" gives V002 on the InsGrpID caption and "3" gives P019, each with status "0".
    ''' Grid XML is stored in BOXML together with the header count and operation id, with status
    ''' "-1".
    ''' </summary>
    Private Function FnFetchForEdit() As String()

        Dim strTxnMsg As String
        Dim Tmpstr As String
        Dim HdrCnt As Int32
        Dim StrUnAuth() As String


        Try
            StrUnAuth = New String(2) {}

            strConn = objBConfg.GetCnStr()
            objTxn.FuncCreateConnection(strUniqueID, strConn)

            If strOperation = "M" Or strOperation = "H" Or strOperation = "V" Then

                Tmpstr = FnGetTxnDetForEdit()
                ''check whether it is call from iDH or HDU
                If Tmpstr = "2" Then  ''called from iDH

                    StrUnAuth(0) = "0"
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "V038", "Process", objTdll.FNReadResource("V038", strLang, "MSG"), "")
                ElseIf Tmpstr = "0" Then
                    StrUnAuth(0) = "0"
                    strTxnMsg = clsXMLMessage.FnAssgnMsgParam(clsXMLMessage.FnReadCaption(ScrXmlCaption, "INT_tInstLdgrHdr", "InsGrpID"), objTdll.FNReadResource("V002", strLang, "MSG"))
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "V002", "VALIDATION", strTxnMsg, "")
                ElseIf Tmpstr = "3" Then
                    StrUnAuth(0) = "0"
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P019", "Process", objTdll.FNReadResource("P019", strLang, "MSG"), "")
                Else
                    If StrPrdType = "BRS" Then
                        StrUnAuth = objDal.Func_BRS_sSelHdrCntForInsGrpID(strUniqueID, strOprBrID, intInsGrp, strBusnDt)
                    Else
                        StrUnAuth = objDal.Func_INT_sSelHdrCntForInsGrpID(strUniqueID, strOprBrID, intInsGrp, strBusnDt)
                    End If
                    If StrUnAuth(1) <> "" Then
                        HdrCnt = CType(StrUnAuth(1), Int32)
                    End If

                    dsDep.Tables("INT_tInstLdgrHdr").Rows(0)("OprID") = stroprID
                    dsDep.Tables("TBLCONTROL").Rows(0)("HdrCnt") = HdrCnt

                    ' Kept in day-month-year form, so the approval XML that FnSelect builds
                    ' afterwards for M and V carries the date in this form.
                    strBusnDt = Format(CDate(strBusnDt), "dd-MM-yyyy")


                    dsDep.Tables("TBLCONTROL").Rows(0)("BOXML") = Tmpstr

                    If Tmpstr = "0" Then
                        StrUnAuth(0) = "0"
                    ElseIf Tmpstr = "2" Then
                        StrUnAuth(0) = "-1"
                    Else
                        StrUnAuth(0) = "-1"
                    End If

                End If
            End If

            dsDep.Tables("TBLCONTROL").Rows(0)("Oprtn") = strOperation
            StrUnAuth(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsDep, strerrmsg)
            Return StrUnAuth
        Catch
            objTxn.FuncCloseConnection(strUniqueID)
            Throw
        Finally
            objTxn.FuncCloseConnection(strUniqueID)
        End Try
    End Function
    ''' <summary>
    ''' Builds the approval record XML from the current fields: one HeaderDetail row with ScrID
    ''' taken from the menu id, the operation, branch, group, business date, TxnSrc "INTACCTS",
    ''' creation time and user, and empty SetlmntID and UIMapID. It replaces dsApproval on each
    ''' call, so every caller gets the values the fields hold at that moment.
    ''' </summary>
    Private Function FnRtnXMLForApprvl() As String
        Try
            Dim DRow As DataRow
            Dim DataStr As String
            Dim strArr() As String
            dsApproval = New DataSet
            strArr = New String(2) {}

            With dsApproval
                .DataSetName = "DETAIL"
                .Tables.Add("Table")
                Dim DGDRcvColnDef As DataColumnCollection
                DGDRcvColnDef = .Tables(0).Columns
                .Tables(0).TableName = "HeaderDetail"

                With DGDRcvColnDef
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
                DRow = .Tables(0).NewRow
                .Tables(0).Rows.Add(DRow)
            End With

            ' The name set last is the one the serialized dataset carries.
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
            DataStr = objTdll.FnDSToXML(dsApproval)
            Return DataStr

        Catch
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Parses Str as XML and returns the inner XML of the first element named TagName, or "" when
    ''' none exists; malformed XML throws. Setting XmlResolver to Nothing stops LoadXml from
    ''' resolving external resources.
    ''' </summary>
    Private Function GetTagValue(ByVal Str As String, ByVal TagName As String) As String
        Try
            Dim xml As New System.Xml.XmlDocument
            xml.XmlResolver = Nothing
            xml.LoadXml(Str)
            Dim nl As System.Xml.XmlNodeList
            nl = xml.GetElementsByTagName(TagName)
            If nl.Count > 0 Then
                GetTagValue = nl(0).InnerXml
            Else
                GetTagValue = ""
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
