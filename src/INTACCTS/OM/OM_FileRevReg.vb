' Serves one data-entry screen for records keyed by SlNo, whose fields include a loan reference, a
' loan amount and review dates. Each public entry point parses the screen XML into the environment
' collection ColnEntVar and the DataSet dsRtn, reads ev* values such as the operation tag into
' fields, and then branches on that tag. FnSetToDB inserts, modifies, approves or rejects a record
' through DAL_FileRevReg and a pending-authorization store. FnFetchFrmDB loads a record, a draft
' or a new serial number, FnDeleteFrmDB removes a record, and FnCallFrmUIEvent reacts to control
' events. Fntask, FntaskMember and FnTaskGroup write TBLOMTASK rows holding per-control flags for
' the screen. Database work goes through objtxn under the key strUnqID, and most methods answer
' with a string array whose element 0 is a status and element 1 the reply XML.
Imports WELNONO.INTACCTS.BL
Imports WELNONO.INTACCTS.DAL

Namespace INTACCTS.OM
''' <summary>
''' One instance keeps the state of its latest call in these fields. FnAssgnEvToStr and the entry
''' points overwrite them, and later steps read them back, so a value such as StrBrId may come from
''' an earlier call when the current one does not set it.
''' </summary>
Public Class OM_FileRevReg
    ''' <summary>
    ''' User id and log date-time read by FnSetToDB and FnDeleteFrmDB; together with StrMnuId they
    ''' form strUnqID in those two methods.
    ''' </summary>
    Private strUsrID As String
    Private strLogDtTime As String
    ''' <summary>
    ''' Pending-authorization helper used by the MC branch of FnSetToDB and the U branch of
    ''' FnFetchFrmDB. objuna below is a second instance of the same type, used by the NC, GC and R
    ''' branches and by FnDeleteFrmDB.
    ''' </summary>
    Private objUnAuth As New WELNONOFRW.FRW.TTUnAuthorized.TTUnAuthorized
    Private objBSyGen As New WELNONO.WELNONOGEN.clsWELNONOGEN
    Private objBConfg As New WELNONOFRW.FRW.CBS_Config.CBS_Config
    ''' <summary>
    ''' Environment collection: the ev* values read with FnRtnEntColValue after each
    ''' FuncGetXMLString call come from it, FnChngEntColValues writes into it, and FuncSetXMLString
    ''' uses it again to build the reply XML.
    ''' </summary>
    Private ColnEntVar() As Collection
    ''' <summary>
    ''' Parent menu id; FnSetToDB overwrites it with evScrId and uses it to decide whether pending
    ''' entries go under a parent menu.
    ''' </summary>
    Private _ParentMnuId As String
    ''' <summary>
    ''' Schema passed to every FuncGetXMLString parse and copied to objBL.ScrXmlSchema; callers set
    ''' it through ScrXmlSchema before using the entry points.
    ''' </summary>
    Private _ScrXmlSchema As String
    Private _ParentXML As String
    Private strScrChangXML As String
    ''' <summary>
    ''' Caption XML that FnReadCaption uses to name the offending field in V002 validation messages.
    ''' </summary>
    Private _ScrXmlCaption As String
    Private _ParentScrId As String

    Private strCrtdBy As String
    Private StrMnuId As String
    Private strerrmsg1 As String
    Private SelectedItems As String
    Private StrChrgId As String
    Private strapprove As String
    Private strPKID As String
    Private StrBrId As String
    Private strSlNo As String
    Private strchecksum As String
    Private StrCommitFld As String
    Private stradd As String
    Private strCrtdDtTime As String
    ''' <summary>
    ''' Accumulated message XML: each FuncAppendMessage call returns it with one more entry, and
    ''' FuncSetXMLString puts the collected messages into the reply.
    ''' </summary>
    Private strerrmsg As String
    Private strlang As String
    Private strTblName As String
    ''' <summary>
    ''' Operation tag from evOprtnTag. FnSetToDB acts on NC, GC, MC, A and R, and FnFetchFrmDB acts
    ''' on M, N, G, U, H and V.
    ''' </summary>
    Private strOPRTN As String
    ''' <summary>
    ''' Key for the connection and transaction held by objtxn, and the first argument of every DAL,
    ''' sequence and pending-authorization call; built from user id, menu id and date-time.
    ''' </summary>
    Private strUnqID As String
    ''' <summary>
    ''' SlNo from the first row of dsRtn's first table, used as the record key in
    ''' pending-authorization and DAL calls.
    ''' </summary>
    Private strScrMnVal As String
    Private strMsgID As String
    Private StrFldNm As String
    Private StrtblNm As String
    Private mode As String
    Private strconn As String
    Private strPrdId As String
    Private StrDispFld As String
    Private strSellerCode As String
    Private StrMsgParam As String
    Private strscreenxml As String
    Private StrOprBrId As String
    Private strtxnflag As String
    Private strScrID As String

    Private tranmode1 As Boolean
    Private tranmode2 As Boolean
    ''' <summary>
    ''' Screen DataSet: it is filled from the request XML, modified by the branches and serialized
    ''' back into the reply. The U and G branches of FnFetchFrmDB replace it with a new DataSet.
    ''' </summary>
    Private dsRtn As New DataSet()
    Private dsBy As New DataSet()
    Private ds As New DataSet()
    Private DsSel As New DataSet()
    Private dss As New DataSet()
    Private dsdraft As New DataSet()
    Private dsChrgTmp As New DataSet()
    Private dsnew As New DataSet()
    Private DsObj As New DataSet()
    Private dsAddRef As New DataSet()
    Private dsAdd As New DataSet()
    Private dsDesc As New DataSet()
    Private dssnew As New DataSet()
    Private dssupd As New DataSet()
    Private dsreturn As New DataSet()
    Private DRW As DataRow
    Private dradd As DataRow
    ''' <summary>
    ''' VB array bounds are upper indexes, so each of these arrays holds three strings; index 0
    ''' carries the status and index 1 the reply XML.
    ''' </summary>
    Private StrRet(2) As String
    Private StrUnRet(2) As String
    Private StrAddRet(2) As String
    ''' <summary>
    ''' strLclRet is shared by FnSetToDB, FnFetchFrmDB and FnCallFrmUIEvent. DAL calls replace it
    ''' with the arrays they return, so after such a call it refers to the DAL's array.
    ''' </summary>
    Private StrRetLcl(2), strChargeID(2), Ret(2), RetDesc(2), strLclRet(2), strAppRet(2) As String

    Private StrSelChkLstItems() As String
    Private inti As Integer
    Private IntVald As Integer
    Private strScrMVal As String
    Private stropbrid As String
    Private strBusnOprt As String


    Private objBbkConfig As New WELNONOFRW.FRW.CBS_Config.CBS_Config
    ''' <summary>
    ''' Receives the screen schema through ScrXmlSchema before record operations.
    ''' </summary>
    Private objBL As New WELNONO.INTACCTS.BL.BL_FileRevReg
    Private objdraft As New WELNONOFRW.FRW.TTDraft.DAL_Draft
    ''' <summary>
    ''' Runs the insert, update, view, approve, reject, delete and check calls for the records
    ''' handled here.
    ''' </summary>
    Private objDAL As New DAL.DAL_FileRevReg
    Private ObjWELNONO As New WELNONO.DAL_WELNONO.clsWELNONO()
    Private objTDll As New WELNONOFRW.FRW.TTDeveloper.StrManip
    Private objTheDll As New WELNONOFRW.FRW.TTDeveloper.StrManip
    Private objWELNONOGEN As New WELNONO.WELNONOGEN.clsWELNONOGEN
    Private objXMLMsg As New WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage
    ''' <summary>
    ''' Connection and transaction manager; every create, begin, commit, rollback and close call is
    ''' keyed by strUnqID.
    ''' </summary>
    Private objtxn As New TTDataAccess.FRW.TTDataAccess.DAComCon
    Private objsys As New WELNONO.DAL_WELNONO.clsWELNONO
    ''' <summary>
    ''' Sequence generator behind FnSeqNoGen, FnSetAutoNum and FnGetAutoNum.
    ''' </summary>
    Private objseq As New WELNONOFRW.FRW.TTSeqCreator.DAComCon_SeqCreator
    Private objuna As New WELNONOFRW.FRW.TTUnAuthorized.TTUnAuthorized
    Private objBSGen As New WELNONO.WELNONOGEN.clsWELNONOGEN
    Private objadd As New DAL.DAL_LoanMasterEntry
    Private objTTDepr As New WELNONOFRW.FRW.TTDeveloper.StrManip


    '************************************************************************
    Public Function FnInitPage(ByVal strXml As String, Optional ByVal AllowOverride As Boolean = False) As String()
        ' Parses the request twice: first through FnAssgnEvToStr to load the ev* fields and
        ' connection string, then into dsRtn. It stamps the operating branch from evBrId onto the
        ' first TBLCONTROL row and returns status "-1" with the rebuilt XML; no connection is
        ' opened.
        Try
            Dim ds As New DataSet
            Dim strOutput(2) As String
            ds.DataSetName = "DETAIL"

            ' The first parse goes into the local ds and serves only to load the fields; dsRtn
            ' below gets a separate parse of the same XML.
            FnAssgnEvToStr(strXml, ColnEntVar, ds)
            objXMLMsg.FuncGetXMLString(strXml, ColnEntVar, dsRtn, strerrmsg, _ScrXmlSchema)
            ' Requires dsRtn to contain TBLCONTROL with at least one row and an OprBrID column;
            ' otherwise the indexer throws and the Catch rethrows.
            dsRtn.Tables("TBLCONTROL").Rows(0).Item("OprBrID") = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evBrId")
            ' Status "-1" is returned on every normal exit; a failure surfaces only as an
            ' exception.
            strOutput(0) = "-1"
            strOutput(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg)
            Return strOutput
        Catch ex As Exception
            Throw
        End Try
    End Function

    Public Property ParentScrId() As String
        Get
            Return _ParentScrId
        End Get
        Set(ByVal value As String)
            _ParentScrId = value
        End Set
    End Property
    ' *****************************************************************
    Public Property ParentMnuId() As String
        Get
            ' FnSetToDB replaces this value with evScrId before using it, so a value set here does
            ' not reach the pending-authorization calls there.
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
    ''' Parses strXML into DS with ColnEntVar and copies the caller's ev* values and the configured
    ''' connection string into fields. FnInitPage, FnFetchFrmDB, FnRtnListItem and FnCallFrmUIEvent
    ''' rely on it to set strUnqID and strconn before they open a connection. It has no Return, so
    ''' its result is Nothing and callers ignore it.
    ''' </summary>
    Private Function FnAssgnEvToStr(ByVal strXML As String, ByRef Coln() As Collection, ByRef DS As DataSet)
        Try
            objXMLMsg.FuncGetXMLString(strXML, ColnEntVar, DS, strerrmsg, _ScrXmlSchema)
            strconn = objBbkConfig.GetCnStr
            StrMnuId = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evMnuId")
            strCrtdBy = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evUsrId")
            strCrtdDtTime = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evDateTime")
            strlang = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evUsrBrwLang")
            strOPRTN = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evOprtnTag")
            StrOprBrId = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evBrId")
            strScrID = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evScrId")


            ' Example: user U1, menu M5 and date-time "T 9" concatenate to "U1M5T 9", and the
            ' Replace below removes the space to give "U1M5T9". FnSetToDB and FnDeleteFrmDB build
            ' their key without that Replace.
            strUnqID = strCrtdBy + StrMnuId + strCrtdDtTime
            strUnqID = Replace(strUnqID, " ", "")
        Catch ex As Exception
            Throw
        End Try
    End Function
    '***************SetToDB Function********************************
    Public Function FnSetToDB(ByVal strXml As String, ByVal AllowOverride As String) As String()
        Dim StrSelChkLstItems As String
        Dim dsMem As New DataSet()
        Dim dsAdd As New DataSet()
        Dim dsConstitution As New DataSet()
        Dim dssal As New DataSet()
        Dim strSlNoVal, StrKeyFldVal, strBusnsDt, strUsrIdVal As String
        Dim StrStatus, addxml, stradd, stradd1 As String
        ' Stays "-1" on every normal exit, so the Finally block issues a commit call even after a
        ' branch has committed or rolled back on its own; only the Catch sets "0".
        StrCommitFld = "-1"
        Try
            Dim StrRetLcl(2) As String
            Dim strApprFlg As String = "0"

            ''Getting almost all the information from the Calling Screen..
            FnAssgnEvToStr(strXml, ColnEntVar, ds)
            ' This second parse fills dsRtn, the DataSet the branches read and answer with; the
            ' first parse, inside FnAssgnEvToStr, went into the field ds.
            objXMLMsg.FuncGetXMLString(strXml, ColnEntVar, dsRtn, strerrmsg, _ScrXmlSchema)
            strScrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evScrId")
            strUsrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evUsrId")
            strOPRTN = objBSyGen.FnRtnEntColValue(ColnEntVar, "evOprtnTag")
            StrMnuId = objBSyGen.FnRtnEntColValue(ColnEntVar, "evMnuId")
            StrBrId = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBrId")
            strLogDtTime = objBSyGen.FnRtnEntColValue(ColnEntVar, "evDateTime")
            strlang = objBSyGen.FnRtnEntColValue(ColnEntVar, "evUsrBrwLang")
            StrOprBrId = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBrID")
            ' Rebuilt here from evUsrId, evMnuId and evDateTime without removing spaces, so it can
            ' differ from the key FnAssgnEvToStr just stored; every objtxn call below uses this
            ' one.
            strUnqID = strUsrID + StrMnuId + strLogDtTime
            strconn = objBConfg.GetCnStr

            objtxn.FuncCreateConnection(strUnqID, strconn)
            ' SlNo from the first table's first row serves as the record key, display value and
            ' key field value alike, so that table must have a row with a SlNo column.
            strScrMnVal = dsRtn.Tables(0).Rows(0).Item("SlNo")
            strSlNoVal = dsRtn.Tables(0).Rows(0).Item("SlNo")
            strTblName = dsRtn.Tables(0).TableName
            StrDispFld = dsRtn.Tables(0).Rows(0).Item("SlNo")
            ' Overwritten with the screen id, so the parent-menu steps below run only when evScrId
            ' is non-empty, whatever was set through ParentMnuId.
            _ParentMnuId = objBSyGen.FnRtnEntColValue(ColnEntVar, "evScrId")
            StrKeyFldVal = dsRtn.Tables(0).Rows(0).Item("SlNo")
            ' Business date stamped on pending-authorization entries and passed to FnApprove.
            strBusnsDt = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBusnsDt")
            strUsrIdVal = objBSyGen.FnRtnEntColValue(ColnEntVar, "evUsrId")

            ' Gives the BL object the same schema that the parses here use.
            objBL.ScrXmlSchema = _ScrXmlSchema


            tranmode1 = objtxn.FuncCreateConnection(strUnqID, strconn)

            ' Only NC and GC begin a transaction in this method, at read-committed level.
            If strOPRTN = "NC" Or strOPRTN = "GC" Then
                tranmode2 = objtxn.FuncBeginTransaction(strUnqID, TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.ReadCommitted)

                ' The whole screen DataSet as XML, stored with the pending-authorization entry.
                addxml = objTDll.FnDSToXML(dsRtn)
                If _ParentMnuId <> "" Then
                    ' A pending entry under the parent menu is inserted only when this lookup
                    ' answers "0" in element 0; any other answer leaves the store unchanged.
                    Ret = objuna.FnFetchFrmUnAuth(strUnqID, _ParentMnuId, strScrMnVal, StrOprBrId)
                    If Ret(0) = "0" Then
                        Ret = objuna.FnInsertUnAuth(strUnqID, _ParentMnuId, strScrMnVal, StrOprBrId, StrDispFld, strUsrIdVal, strBusnsDt, addxml)
                    End If
                End If

                StrStatus = "Y"
                ' Inserts from the full DataSet XML. A "-1" in element 0 counts as success and
                ' adds process message P006; anything else adds E001, sets status "0" and rolls
                ' back.
                strLclRet = objDAL.FuncCrd_sINSFilRevReg(dsRtn.GetXml(), strUnqID, strSlNoVal)
                If strLclRet(0) = "-1" Then
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P006", "Process", objTDll.FNReadResource("P006", strlang, "MSG"), "")
                    strLclRet(0) = "-1"
                Else
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "E001", "Error", objTDll.FNReadResource("E001", strlang, "MSG"), "")
                    strLclRet(0) = "0"
                    ' The rollback is issued here, and the status "0" set above is returned at the
                    ' end of the method.
                    objtxn.FuncRollbackTransaction(strUnqID)
                End If
            End If
            ' Modify: refreshes the pending-authorization entries first, then updates the record.
            If strOPRTN = "MC" Then
                stradd = objTDll.FnDSToXML(dsRtn)
                stradd1 = objTDll.FnDSToXML(dsRtn)

                If _ParentMnuId <> "" Then
                    strLclRet = objuna.FnDelUnAuthRecs(strUnqID, StrMnuId, strScrMnVal, strlang)
                    ' Routing of the new entry: when the parent-menu lookup answers "0", the entry
                    ' goes under the parent menu, and if that insert answers "-1" a second entry
                    ' is written under StrMnuId. When the lookup answers anything else, or no
                    ' parent menu is set, the entry goes under StrMnuId only.
                    strLclRet = objUnAuth.FnFetchFrmUnAuth(strUnqID, _ParentMnuId, strScrMnVal, StrOprBrId)

                    If strLclRet(0) = "0" Then
                        strLclRet = objUnAuth.FnInsertUnAuth(strUnqID, _ParentMnuId, strScrMnVal, StrOprBrId, StrKeyFldVal, strUsrID, strBusnsDt, stradd)
                        If strLclRet(0) = "-1" Then
                            strLclRet = objUnAuth.FnInsertUnAuth(strUnqID, StrMnuId, strScrMnVal, StrOprBrId, StrKeyFldVal, strUsrID, strBusnsDt, stradd)
                            If strLclRet(0) <> "-1" Then
                                strApprFlg = "0"
                            End If
                        Else
                            strApprFlg = "0"
                        End If
                    Else
                        strLclRet = objUnAuth.FnInsertUnAuth(strUnqID, StrMnuId, strScrMnVal, StrOprBrId, StrKeyFldVal, strUsrID, strBusnsDt, stradd)
                        If strLclRet(0) <> "-1" Then
                            strApprFlg = "0"
                        End If
                    End If
                Else
                    strLclRet = objUnAuth.FnInsertUnAuth(strUnqID, StrMnuId, strScrMnVal, StrOprBrId, StrKeyFldVal, strUsrID, strBusnsDt, stradd)
                    If strLclRet(0) <> "-1" Then
                        strApprFlg = "0"
                    End If
                End If

                ' Updates from the same XML. A "-1" adds P001 and commits, anything else adds E001
                ' and rolls back, and StrRet(0) is set to "-1" or "0" to match.
                strLclRet = objDAL.FuncCrd_sUPDFilRevRegister(stradd1, strUnqID, strSlNoVal)
                If strLclRet(0) = "-1" Then
                    StrRet(0) = "-1"
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P001", "Process", objTDll.FNReadResource("P001", strlang, "MSG"), "")
                    objtxn.FuncCommitTransaction(strUnqID)
                Else
                    StrRet(0) = "0"
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "E001", "Error", objTDll.FNReadResource("E001", strlang, "MSG"), "")
                    objtxn.FuncRollbackTransaction(strUnqID)
                End If
                StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg)
                Return StrRet

            End If
            ' Approve: FnApprove answers a code in element 0. Only "1" goes on to ApproveFileReg,
            ' and codes 2 to 5 are mapped to message ids below.
            If strOPRTN = "A" Then
                Dim ardString As String
                Dim strExempRet() As String
                Dim strAppMode, strFtr, strData1 As String
                strData1 = objTDll.FnDSToXML(dsRtn)
                Dim strDataXML1 As String
                Dim dsreturn As New DataSet
                Dim objstrmanip As New WELNONOFRW.FRW.TTDeveloper.StrManip
                ' Local instance that shadows the field objUnAuth for the rest of this branch.
                Dim objUnAuth As New WELNONOFRW.FRW.TTUnAuthorized.TTUnAuthorized
                Dim strLclRet1() As String
                ' FnApprove receives the approving user and the business date; its element 0 is a
                ' code from 1 to 5 as handled here, not a "-1"/"0" flag.
                strLclRet1 = objUnAuth.FnApprove(strUnqID, StrMnuId, strScrMnVal, StrOprBrId, strUsrID, strBusnsDt)

                If strLclRet1(0) = "1" Then
                    ' Unlike the insert and update calls above, this branch treats "-1" from
                    ' ApproveFileReg as the failing case: it adds E001 and rolls back. Any other
                    ' value deletes the record's pending entries, adds P003 and commits.
                    strLclRet = objDAL.ApproveFileReg(strUnqID, strScrMnVal, strData1)

                    If strLclRet(0) = "-1" Then
                        StrRet(0) = "0"
                        strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "E001", "Error", objTDll.FNReadResource("E001", strlang, "MSG"), "")
                        objtxn.FuncRollbackTransaction(strUnqID)
                    Else
                        strLclRet = objUnAuth.FnDelUnAuthRecs(strUnqID, StrMnuId, strScrMnVal, strlang)
                        StrRet(0) = "-1"
                        strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P003", "Process", objTDll.FNReadResource("P003", strlang, "MSG"), "")
                        objtxn.FuncCommitTransaction(strUnqID)
                    End If

                Else
                    ' Example: a code of "3" leaves StrRet(0) at "0" and selects P007, which is
                    ' appended below as a process message; a code outside 2 to 5 selects nothing.
                    StrRet(0) = "0"
                    If strLclRet1(0) = "2" Then
                        strAppMode = "P014"
                    ElseIf strLclRet1(0) = "3" Then
                        strAppMode = "P007"
                    ElseIf strLclRet1(0) = "4" Then
                        strAppMode = "V040"
                    ElseIf strLclRet1(0) = "5" Then
                        strAppMode = "P008"
                    End If

                End If
                ' When FnApprove answered "1" or an unmapped code, strAppMode was never assigned.
                ' VB compares that Nothing string as equal to "", so no extra message is added.
                If strAppMode <> "" Then
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, strAppMode, "Process", objstrmanip.FNReadResource(strAppMode, strlang, "MSG"), "")
                End If
                ' The reply XML is built after the message is added, so it carries P003, E001 or
                ' the mapped code.
                StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg)
                Return StrRet
            End If
            ' Reject follows the approve pattern: "-1" from FnRejectFileReg leads to E001 and a
            ' rollback, and any other value deletes the pending entries, adds P004 and commits.
            If strOPRTN = "R" Then
                Dim strData1 As String
                strData1 = objTDll.FnDSToXML(dsRtn)
                strLclRet = objDAL.FnRejectFileReg(strUnqID, strScrMnVal, strData1)

                If strLclRet(0) = "-1" Then
                    StrRet(0) = "0"
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "E001", "Error", objTDll.FNReadResource("E001", strlang, "MSG"), "")
                    objtxn.FuncRollbackTransaction(strUnqID)
                Else

                    strLclRet = objuna.FnDelUnAuthRecs(strUnqID, StrMnuId, strScrMnVal, strlang)
                    StrRet(0) = "-1"
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P004", "Process", objTDll.FNReadResource("P004", strlang, "MSG"), "")
                    objtxn.FuncCommitTransaction(strUnqID)
                End If

                StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg)
                Return StrRet
            End If
            ' NC and GC have no Return of their own, so their insert status in strLclRet(0) is
            ' returned here together with the rebuilt XML.
            strLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg)
            Return strLclRet

        Catch ex As Exception
            ' Marks the failure so the Finally block rolls back; Throw then rethrows the original
            ' exception with its stack trace.
            StrCommitFld = "0"
            Throw
        Finally
            ' This runs on every exit path, including the Returns above and a rethrown exception,
            ' so the connection keyed by strUnqID is always closed. An exception rolls back.
            If StrCommitFld = "-1" Then
                objtxn.FuncCommitTransaction(strUnqID)
            Else
                objtxn.FuncRollbackTransaction(strUnqID)
            End If
            objtxn.FuncCloseConnection(strUnqID)
        End Try
    End Function

    ''' <summary>
    ''' Reads the business date, the branch from CUS_tCusMst, and the product and account ids from
    ''' CUS_tShrAcctMst, so ds must hold both tables, each with a first row. When the caller's
    ''' strLclRet reports "0", its message XML in element 1 becomes the current strerrmsg.
    ''' </summary>
    Public Function FnChkChildApproval(ByVal strUnqID As String, ByVal ds As DataSet, ByRef strLclRet() As String) As String()
        Dim dsReturn As DataSet
        Dim intv As Integer
        Dim inti As Integer
        Dim strSlNo As String
        Dim strBusnsDt As String
        Dim StrRet(2) As String
        Dim strCusTyp As String

        Try
            strBusnsDt = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evBusnsDt")
            StrBrId = ds.Tables("CUS_tCusMst").Rows(0).Item("BrID")
            strPrdId = ds.Tables("CUS_tShrAcctMst").Rows(0).Item("PrdID")
            strSlNo = ds.Tables("CUS_tShrAcctMst").Rows(0).Item("AcctID")

            If strLclRet(0) = "0" Then strerrmsg = strLclRet(1)
            dsReturn = New DataSet()
            If StrRet(0) = "0" Then
                dsReturn = objTDll.FnXMLToDS(StrRet(1), "")
                intv = dsReturn.Tables(0).Rows.Count() - 1
                For inti = 0 To intv
                    strLclRet(0) = StrRet(0)
                    strerrmsg1 = objTDll.FNReadResource(dsReturn.Tables(0).Rows(inti).Item("ERRORNO"), strlang, "MSG")
                    strCusTyp = WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage.FnAssgnMsgParam(dsReturn.Tables(0).Rows(inti).Item("VALUE"), strerrmsg1)
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, dsReturn.Tables(0).Rows(inti).Item("ERRORNO"), "ERROR", strCusTyp, "")
                    strLclRet(1) = strerrmsg
                Next
            End If
        Catch ex As Exception
            Throw
        End Try
    End Function
    '*****************************************************************
    Public Function FnFetchFrmDB(ByVal strXml As String, Optional ByVal AllowOverride As Boolean = False) As String()
        ' Loads data for the screen according to the operation tag: M and V read a saved record, N
        ' issues a new serial number, G restores a draft, U restores a pending-authorization copy
        ' and H rebuilds tables from DsSel. Every path except M ends by setting evTaskName and
        ' returning StrRet with the reply XML. The Finally block only closes the connection; this
        ' method makes no commit or rollback.
        Try
            Dim strsAlt() As String
            Dim strstate, strMemId, strmode, StrPkCol, strPKVal As String
            Dim strModFlg As String
            Dim dsrefnos As DataSet
            Dim dsprdvals, dsG2 As DataSet
            Dim RDSet As DataSet
            Dim strFil As String
            Dim strUnAuthRet() As String
            Dim dradd As DataRow

            FnAssgnEvToStr(strXml, ColnEntVar, ds)
            objXMLMsg.FuncGetXMLString(strXml, ColnEntVar, dsRtn, strerrmsg, _ScrXmlSchema)
            ' SlNo is read from both the first table and TBLCONTROL, so each must have a first row
            ' with that column before any branch runs.
            strSlNo = dsRtn.Tables(0).Rows(0).Item("SlNo")
            strScrMnVal = dsRtn.Tables(0).Rows(0).Item("SlNo")
            strBusnOprt = dsRtn.Tables("TBLCONTROL").Rows(0).Item("SlNo")
            strTblName = dsRtn.Tables(0).TableName
            StrDispFld = dsRtn.Tables("TBLCONTROL").Rows(0).Item("SlNo")
            ' Uses the strUnqID and strconn that FnAssgnEvToStr stored a few lines earlier.
            tranmode1 = objtxn.FuncCreateConnection(strUnqID, strconn)

            If strOPRTN = "M" Then
                objBL.ScrXmlSchema = _ScrXmlSchema
                ' Modification is allowed only when this check answers "-1"; any other answer ends
                ' in the validation branch below with status "0".
                strModFlg = objDAL.FnWhterFrModifyFileReview(strUnqID, strSlNo)
                If strModFlg = "-1" Then
                    ' A view answer of "-1" carries the row data as XML in element 1; its first
                    ' row is copied field by field into TBLCONTROL.
                    strLclRet = objDAL.FuncCrd_sViewFileRevReg(strUnqID, strSlNo, strXml)
                    If strLclRet(0) = "-1" Then
                        Dim dsAddRef As New DataSet()
                        dsAdd = New DataSet

                        ' dsAdd here is the class field, reused to hold the parsed view row.
                        dsAdd = objTDll.FnXMLToDS(strLclRet(1), "")
                        dradd = dsRtn.Tables("TBLCONTROL").Rows(0)

                        ' The name "table" also finds a table named Table, because the
                        ' DataTableCollection indexer falls back to a case-insensitive match when
                        ' no exact name exists.
                        dsRtn.Tables("TBLCONTROL").Rows(0).Item("LAReffNo") = dsAdd.Tables("table").Rows(0).Item("LAReffNo")
                        dsRtn.Tables("TBLCONTROL").Rows(0).Item("BrId") = dsAdd.Tables("table").Rows(0).Item("BrId")
                        dsRtn.Tables("TBLCONTROL").Rows(0).Item("PrdId") = dsAdd.Tables("table").Rows(0).Item("PrdId")
                        dsRtn.Tables("TBLCONTROL").Rows(0).Item("AcctId") = dsAdd.Tables("table").Rows(0).Item("AcctId")
                        dsRtn.Tables("TBLCONTROL").Rows(0).Item("Name") = dsAdd.Tables("table").Rows(0).Item("Name")
                        dsRtn.Tables("TBLCONTROL").Rows(0).Item("LnAmt") = dsAdd.Tables("table").Rows(0).Item("LnAmt")
                        dsRtn.Tables("TBLCONTROL").Rows(0).Item("DteSanct") = dsAdd.Tables("table").Rows(0).Item("DteSanct")
                        dsRtn.Tables("TBLCONTROL").Rows(0).Item("DteFileReve") = dsAdd.Tables("table").Rows(0).Item("DteFileReve")
                        dsRtn.Tables("TBLCONTROL").Rows(0).Item("DteNxtRev") = dsAdd.Tables("table").Rows(0).Item("DteNxtRev")
                        dsRtn.Tables("TBLCONTROL").Rows(0).Item("Remarks") = dsAdd.Tables("table").Rows(0).Item("Remarks")


                        dradd = Nothing
                    End If
                    ' A view answer of "0" returns status "1" with V017. That code is distinct
                    ' both from success and from the "0" used when modification is refused.
                    If strLclRet(0) = "0" Then
                        strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "V017", "VALIDATION", objTDll.FNReadResource("V017", strlang, "MSG"), "")
                        strLclRet(0) = "1"
                        strLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg)
                        Return strLclRet
                    End If
                    ' Any view answer other than "0", including one whose fields were not copied,
                    ' returns "-1".
                    strLclRet(0) = "-1"
                    strLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg)
                    Return strLclRet
                Else
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "V194", "VALIDATION", objTTDepr.FNReadResource("V038", "en-US", "MSG"), "")
                    StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg)
                    StrRet(0) = "0"
                    Return StrRet
                End If
            ElseIf strOPRTN = "N" Then
                objBL.ScrXmlSchema = _ScrXmlSchema
                ' New record: the serial number comes from the SNOFR sequence. FnGetAutoNum reads
                ' the branch from StrBrId, which FnAssgnEvToStr does not set, so it holds what an
                ' earlier call on this instance stored, or Nothing.
                dsRtn.Tables("TBLCONTROL").Rows(0).Item("SlNo") = FnGetAutoNum(strUnqID, "SNOFR")
                StrRet(0) = "-1"
            ElseIf strOPRTN = "G" Then
                ' The draft answer holds XML whose first row's first cell is itself the saved
                ' screen XML, so it is parsed twice before it replaces dsRtn.
                strLclRet = objdraft.FnGetDraft(strUnqID, strPKID)
                dsdraft = objTDll.FnXMLToDS(strLclRet(1), "")
                ' A draft answer with no rows leaves dsRtn unchanged and StrRet(0) as the previous
                ' call left it.
                If dsdraft.Tables(0).Rows.Count > 0 Then
                    dsdraft = objTDll.FnXMLToDS(dsdraft.Tables(0).Rows(0).Item(0), "")
                    dsRtn = dsdraft.Copy()
                    ' The copied draft gets the requested key back in HDU_PK_ID.
                    dsRtn.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID") = strPKID
                    Dim TypIndOrOrg As String


                    If dsRtn.Tables("TBLCONTROL").Rows(0).Item("ConstypeHdn") = "Individual" Then
                        TypIndOrOrg = "I"
                    Else
                        TypIndOrOrg = "O"
                    End If

                    ' FntaskMember must run before Fntask because it removes and recreates
                    ' TBLOMTASK; called afterwards, it would discard the rows Fntask adds. If the
                    ' customer type is neither Member nor Non Member, Fntask appends to whatever
                    ' TBLOMTASK arrived with the request.
                    If dsRtn.Tables("CUS_tCusMst").Rows(0).Item("CustomerType") = "Member" Then
                        FntaskMember(dsRtn, "Mem")
                    Else
                        If dsRtn.Tables("CUS_tCusMst").Rows(0).Item("CustomerType") = "Non Member" Then
                            FntaskMember(dsRtn, "NonMem")
                        End If
                    End If

                    ' Fntask does not treat the G tag as read-only, so the draft is shown
                    ' editable.
                    Fntask(dsRtn, strOPRTN, TypIndOrOrg)

                    StrRet(0) = "-1"
                End If
            ElseIf strOPRTN = "U" Then
                ' HDU_PK_ID in TBLCONTROLDEF identifies the pending entry to load.
                strstate = dsRtn.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID")
                strUnAuthRet = objUnAuth.FnGETUnAuth(strUnqID, strstate)
                If strUnAuthRet(0) = "-1" Then
                    ' As with drafts, the stored XML sits in the first cell of the answer and is
                    ' parsed a second time to become dsRtn.
                    dsRtn = objTTDepr.FnXMLToDS(strUnAuthRet(1), "")
                    dsRtn = objTTDepr.FnXMLToDS(dsRtn.Tables(0).Rows(0).Item(0), "")
                    StrRet(0) = "-1"
                Else
                    ' When no entry is found, V017 is appended and status "0" returned.
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "V017", "PROCESS", objTTDepr.FNReadResource("V017", strlang, "MSG"), "")
                    StrRet(0) = "0"
                End If
            ElseIf strOPRTN = "H" Then

                If DsSel.Tables(0).TableName = "CUS_tCusMst" Then
                    Dim dsDepnd, dsAdd1, dsConst As DataSet
                    Dim dtAdd As DataTable
                    Dim TypIndOrOrg As String
                    dsDepnd = New DataSet()
                    dsAdd1 = New DataSet()
                    ' Copy is needed because a DataTable can belong to only one DataSet; adding
                    ' DsSel's own table to dsRtn would throw.
                    dtAdd = DsSel.Tables(0).Copy()
                    ' Removing the old table first avoids a duplicate-name exception when the copy
                    ' is added.
                    dsRtn.Tables.Remove("CUS_tCusMst")
                    dsRtn.Tables.Add(dtAdd)
                    dtAdd = DsSel.Tables("CUS_tShrAcctMst").Copy()
                    dsRtn.Tables.Remove("CUS_tShrAcctMst")
                    dsRtn.Tables.Add(dtAdd)
                    If DsSel.Tables.Contains("CUS_tDependentDetl") Then
                        dtAdd = DsSel.Tables("CUS_tDependentDetl").Copy()
                        dsDepnd.Tables.Add(dtAdd)
                        ' The single table is renamed ITEMDET before it is serialized into the
                        ' grid XML column.
                        dsDepnd.Tables(0).TableName = "ITEMDET"
                        dsRtn.Tables("CUS_tGeneral").Rows(0).Item("Detail_GrdXml") = objTDll.FnXMLInAttrFrmt(dsDepnd)
                    End If
                    ''MemType Of Applicant
                    dss = New DataSet
                    dtAdd = DsSel.Tables("CUS_tMemSubmittedId").Copy()
                    dss.Tables.Add(dtAdd)
                    dss.Tables(0).TableName = "ITEMDET"
                    dsRtn.Tables("CUS_tMemTypes").Rows(0).Item("Description_GrdXml") = objTDll.FnXMLInAttrFrmt(dss)
                    Dim dsAddress As New DataSet
                    If strsAlt(0) = "-1" Then
                        dsAddress = New DataSet()
                        dsAddress = objTDll.FnXMLToDS(strsAlt(1), "")
                        dsRtn.Tables("TBLCONTROL").Rows(0).Item("ADDRESS") = objTDll.FnXMLInAttrFrmt(dsAddress)

                    End If


                    Dim dsConstitution As New DataSet
                    dsConstitution = objTDll.FnXMLToDS(strLclRet(1), "")
                    If dsConstitution.Tables(0).Rows(0).Item("ConstType") = "Individual" Then
                        TypIndOrOrg = "I"
                    Else
                        TypIndOrOrg = "O"
                    End If
                    If dsRtn.Tables("CUS_tCusMst").Rows(0).Item("CustomerType") = "Member" Then
                        ' Only this call passes the operation tag, and H switches FntaskMember to
                        ' its read-only layout.
                        FntaskMember(dsRtn, "Mem", strOPRTN)
                    Else
                        If dsRtn.Tables("CUS_tCusMst").Rows(0).Item("CustomerType") = "Non Member" Then
                            FntaskMember(dsRtn, "NonMem")
                        End If
                    End If

                    ' Passing H makes Fntask use its read-only rows as well.
                    Fntask(dsRtn, strOPRTN, TypIndOrOrg)
                    ObjWELNONO.FnReturnRecStatusEnt(strUnqID, strlang, StrMnuId, strScrMnVal, ColnEntVar, mode, StrOprBrId, "Y", "N")

                    Dim dsstu As New DataSet()
                    If StrRetLcl(0) = "-1" Then
                        dsstu = objTDll.FnXMLToDS(StrRetLcl(1), "")
                        objWELNONOGEN.FnChngEntColValues(ColnEntVar, "evRecModifiedStatus", dsstu.Tables(0).Rows(0).Item("SendToEdit"))
                        objWELNONOGEN.FnChngEntColValues(ColnEntVar, "evModifiedBy", dsstu.Tables(0).Rows(0).Item("LstModBy"))
                        objWELNONOGEN.FnChngEntColValues(ColnEntVar, "evModifiedDate", dsstu.Tables(0).Rows(0).Item("LstModDt"))
                    End If
                    StrRet(0) = "-1"
                End If
            ElseIf strOPRTN = "V" Then
                Dim DsObj As New DataSet()
                RDSet = New DataSet()
                Dim dsAdd As New DataSet()
                Dim aRD As DataRow
                Dim strm As String
                Dim ardString As String
                Dim dsbranch As New DataSet()
                Dim dsReject As New DataSet()
                Dim strExempRet() As String
                Dim strScheme, strPKID, strIDFlag, stralt, strCust, strAddr, strData1 As String

                ' strIDFlag "-1" means the id exists and the record is viewed. A "0" sets
                ' strLclRet(0) to "0" and, like any other answer, falls through to the P019 branch
                ' with status "0".
                strIDFlag = objDAL.FnIDCheckFileReg(strUnqID, strSlNo)
                ' this condtn checks whether the id clicked is a valid one.If there is no data with
                ' the id ,then it will return a value 0

                If strIDFlag = "0" Then
                    strLclRet(0) = "0"
                End If

                If strIDFlag = "-1" Then
                    ' StrRet now refers to the array the view call returned, so the status and
                    ' reply XML written below go into that array rather than the field's original
                    ' one.
                    StrRet = objDAL.FuncCrd_sViewFileRevReg(strUnqID, strSlNo, strXml)
                    If StrRet(0) = "-1" Then
                        Dim dsAddRef As New DataSet()
                        Dim dsnew As New Dataset
                        dsAddRef = objTDll.FnXMLToDS(StrRet(1), "")

                        Dim dsAdd1 As New DataSet()
                        dsAdd1 = objTDll.FnXMLToDS(StrRet(1), "")
                        ' Fields are copied only when the answer contains a Table with at least
                        ' one row; otherwise StrRet(0) keeps the view call's own status.
                        If dsAddRef.Tables.Contains("Table") Then
                            If dsAddRef.Tables("Table").Rows.Count > 0 Then

                                dsRtn.Tables("TBLCONTROL").Rows(0).Item("LaReffNo") = dsAdd1.Tables("table").Rows(0).Item("LaReffNo")
                                dsRtn.Tables("TBLCONTROL").Rows(0).Item("BrId") = dsAdd1.Tables("table").Rows(0).Item("BrId")
                                dsRtn.Tables("TBLCONTROL").Rows(0).Item("PrdId") = dsAdd1.Tables("table").Rows(0).Item("PrdId")
                                dsRtn.Tables("TBLCONTROL").Rows(0).Item("AcctId") = dsAdd1.Tables("table").Rows(0).Item("AcctId")
                                dsRtn.Tables("TBLCONTROL").Rows(0).Item("Name") = dsAdd1.Tables("table").Rows(0).Item("Name")
                                dsRtn.Tables("TBLCONTROL").Rows(0).Item("LnAmt") = dsAdd1.Tables("table").Rows(0).Item("LnAmt")
                                dsRtn.Tables("TBLCONTROL").Rows(0).Item("DteSanct") = dsAdd1.Tables("table").Rows(0).Item("DteSanct")
                                dsRtn.Tables("TBLCONTROL").Rows(0).Item("DteFileReve") = dsAdd1.Tables("table").Rows(0).Item("DteFileReve")
                                dsRtn.Tables("TBLCONTROL").Rows(0).Item("DteNxtRev") = dsAdd1.Tables("table").Rows(0).Item("DteNxtRev")
                                dsRtn.Tables("TBLCONTROL").Rows(0).Item("Remarks") = dsAdd1.Tables("table").Rows(0).Item("Remarks")
                                If StrRetLcl(0) = "-1" Then
                                    dsRtn = objTDll.FnXMLToDS(StrRetLcl(1), "")
                                End If


                                StrRet(0) = "-1"
                            End If
                        End If
                    End If
                Else
                    StrRet(0) = "0"
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P019", "PROCESS", objTDll.FNReadResource("P019", strlang, "MSG"), "")
                End If
            End If
            ' Every branch except M, which returns earlier, reaches this line, so each of those
            ' replies carries the task name ChkLstBoxLoad.
            objWELNONOGEN.FnChngEntColValues(ColnEntVar, "evTaskName", "ChkLstBoxLoad")
            StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg)
            Return StrRet
        Catch ex As Exception
            Throw
        Finally
            ' Only closes the connection; the branches above make no commit or rollback.
            objtxn.FuncCloseConnection(strUnqID)
        End Try
    End Function
    '******************************Delete Function start********************************************
    '******************DeleteFunction Start********************
    Public Function FnDeleteFrmDB(ByVal strXml As String, Optional ByVal AllowOverride As Boolean = False) As String()
        ' Unlike the other entry points, this one does not call FnAssgnEvToStr. It parses the
        ' request itself, takes the business date from evLogDt and builds strUnqID without
        ' removing spaces.
        Try

            Dim StrRet(2) As String
            Dim strBusnsDt As String

            ''Getting the information from the calling screen..
            objXMLMsg.FuncGetXMLString(strXml, ColnEntVar, dsRtn, strerrmsg, _ScrXmlSchema)

            strScrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evScrId")
            strUsrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evUsrId")
            strOPRTN = objBSyGen.FnRtnEntColValue(ColnEntVar, "evOprtnTag")
            StrMnuId = objBSyGen.FnRtnEntColValue(ColnEntVar, "evMnuId")
            strBusnsDt = objBSyGen.FnRtnEntColValue(ColnEntVar, "evLogDt")
            strLogDtTime = objBSyGen.FnRtnEntColValue(ColnEntVar, "evDateTime")
            StrOprBrId = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBrID")
            strlang = objBSyGen.FnRtnEntColValue(ColnEntVar, "evUsrBrwLang")
            StrBrId = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBrId")

            strUnqID = strUsrID + StrMnuId + strLogDtTime

            strconn = objBConfg.GetCnStr
            ' Opens the connection under the key just built; the Finally block closes it.
            objtxn.FuncCreateConnection(strUnqID, strconn)
            Dim strfldnm, strSlNo, strTblnm, strScrMnVal As String
            strTblnm = "INT_tAcctMst"
            ' The local and field copies of strSlNo hold the same SlNo. The field copy goes to
            ' FnDeleteFileReg and the local one to FnDelUnAuthRecs.
            strSlNo = dsRtn.Tables(0).Rows(0).Item("SlNo")
            Me.strSlNo = dsRtn.Tables(0).Rows(0).Item("SlNo")
            ' As in the approve branch, "-1" is handled as the failing case, with E001 and a
            ' rollback. Any other answer deletes the record's pending entries, adds P002 and
            ' commits.
            strLclRet = objDAL.FnDeleteFileReg(strUnqID, Me.strSlNo, strScrMnVal)
            If strLclRet(0) = "-1" Then
                StrRet(0) = "0"
                strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "E001", "Error", objTDll.FNReadResource("E001", strlang, "MSG"), "")
                objtxn.FuncRollbackTransaction(strUnqID)
            Else
                strLclRet = objuna.FnDelUnAuthRecs(strUnqID, StrMnuId, strSlNo, strlang)
                StrRet(0) = "-1"
                strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P002", "Process", objTDll.FNReadResource("P002", strlang, "MSG"), "")
                objtxn.FuncCommitTransaction(strUnqID)
            End If
            StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg)
            Return StrRet
        Catch ex As Exception
            Throw
        Finally
            objtxn.FuncCloseConnection(strUnqID)
        End Try
    End Function

    Private Function FnAssignDescrFlds(ByVal ds As DataSet)
        Dim dsRet As DataSet
        Dim StrRet() As String
        Try
            dsRet = New Dataset()
            If StrRet(0) = "-1" Then
                dsRet = objTheDll.FnXMLToDS(StrRet(1), "")
                If ds.Tables("FAM_tMasterCreation").Columns.Contains("DBrID") = False Then
                    ds.Tables("FAM_tMasterCreation").Columns.Add("DBrID")
                    ds.Tables("FAM_tMasterCreation").Columns.Add("DSellerCode")
                End If
                ds.Tables("LON_tInstEnt").Rows(0).Item("DBrID") = dsRet.Tables(0).Rows(0).Item("BrName")
                ds.Tables("LON_tInstEnt").Rows(0).Item("DSellerCode") = dsRet.Tables(0).Rows(0).Item("SellerCode")
            End If
        Catch ex As Exception
            Throw
        End Try
    End Function

    Public Function FnRtnListItem(ByVal strPurpose As String, ByVal strxml As String) As String
        Dim strXmlString As String
        Try
            Dim coln As New Collection
            Dim colnval As New Collection
            Dim dsRtn As New DataSet
            FnAssgnEvToStr(strxml, ColnEntVar, ds)
            objtxn.FuncCreateConnection(strUnqID, strconn)
            If strPurpose = "LCharge" Then
                ' Example: a PrdID cell holding DBNull, or a table with no rows, sends "Manual".
                ' If the PrdID column is missing, strPrdId keeps the value from an earlier call
                ' and is still added.
                If ds.Tables("CUS_tShrAcctMst").Columns.Contains("PrdID") = True Then
                    If ds.Tables("CUS_tShrAcctMst").Rows.Count > 0 Then
                        If IsDBNull(ds.Tables("CUS_tShrAcctMst").Rows(0).Item("PrdID")) Then
                            strPrdId = "Manual"
                        Else
                            strPrdId = ds.Tables("CUS_tShrAcctMst").Rows(0).Item("PrdID")
                        End If
                    Else
                        strPrdId = "Manual"
                    End If
                End If
                ' coln holds parameter names and colnval their values in the same order; both stay
                ' empty for any purpose other than LCharge.
                coln.Add("@P_PrdID")
                colnval.Add(strPrdId)
            End If
            ObjWELNONO.FuncInitComp()

            ' The list comes back as a DataSet held in the field DsObj and is serialized to XML
            ' for the caller.
            DsObj = ObjWELNONO.FnRtnListItem(strUnqID, strPurpose, colnval, coln)
            strXmlString = objTDll.FnDSToXML(DsObj)
            Return strXmlString
        Catch ex As Exception
            Throw
        Finally
            objtxn.FuncCloseConnection(strUnqID)
        End Try

    End Function

    '*********************************************************************************
    Public Function FnCallFrmUIEvent(ByVal xmlstr As String, ByVal ctrlname As String, ByVal Eventname As String, Optional ByVal AllowOverride As Boolean = False)

        ' Handles a change on the screen control named by ctrlname: TXTConstCode records the
        ' constitution type and rebuilds task rows, CBOCustomerType rebuilds task rows for the
        ' chosen customer type, and TXTPrdID handles the product field. Names are matched exactly,
        ' and any other name only returns the parsed request as the reply.
        Try
            Dim StrRet(2) As String
            Dim strNewSchem, strOPRTN As String

            Dim dsAddRef As New DataSet
            dsAddRef = New DataSet

            ' strLclRet is the class-level array declared with three slots, so this write works on
            ' the first call; it presets the status returned at the end.
            strLclRet(0) = "-1"

            FnAssgnEvToStr(xmlstr, ColnEntVar, ds)

            objXMLMsg.FuncGetXMLString(xmlstr, ColnEntVar, dsRtn, strerrmsg, _ScrXmlSchema)
            Dim TypIndOrOrg As String
            ' The request must contain CUS_tCusMst and CUS_tShrAcctMst, each with a first row;
            ' BrID and PrdID go into the shared fields StrBrId and strPrdId.
            StrBrId = dsRtn.Tables("CUS_tCusMst").Rows(0).Item("BrID")
            strPrdId = dsRtn.Tables("CUS_tShrAcctMst").Rows(0).Item("PrdID")

            Dim strc As Object
            strc = dsRtn.Tables("CUS_tCusMst").Rows(0).Item("ConstCode")

            tranmode1 = objtxn.FuncCreateConnection(strUnqID, strconn)

            If strc <> "" And ctrlname = "TXTConstCode" Then


                If strLclRet(0) = "-1" Then
                    dsAddRef = objTDll.FnXMLToDS(strLclRet(1), "")
                    If dsAddRef.Tables(0).Rows(0).Item("ConstType") = "Individual" Then
                        TypIndOrOrg = "I"
                    Else
                        TypIndOrOrg = "O"
                    End If
                    dsRtn.Tables("TBLCONTROL").Rows(0).Item("ConstypeHdn") = dsAddRef.Tables(0).Rows(0).Item("ConstType")

                    If dsRtn.Tables("CUS_tCusMst").Rows(0).Item("CustomerType") = "Member" Then
                        FntaskMember(dsRtn, "Mem")
                    Else
                        If dsRtn.Tables("CUS_tCusMst").Rows(0).Item("CustomerType") = "Non Member" Then
                            FntaskMember(dsRtn, "NonMem")
                        End If
                    End If

                    Fntask(dsRtn, "", TypIndOrOrg)
                Else
                    StrtblNm = "CUS_tCusMst"
                    StrFldNm = "ConstCode"
                    ' The field's caption from _ScrXmlCaption is inserted into the V002 text
                    ' through FnAssgnMsgParam.
                    StrMsgParam = WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage.FnReadCaption(_ScrXmlCaption, StrtblNm, StrFldNm)
                    strerrmsg1 = objTDll.FNReadResource("V002", strlang, "MSG")
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "V002", "VALIDATION", WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage.FnAssgnMsgParam(StrMsgParam, strerrmsg1), "")
                    strLclRet(1) = strerrmsg
                    strLclRet(0) = "0"
                End If
            End If

            If ctrlname = "CBOCustomerType" Then

                ' The customer type must match Member or Non Member exactly, space included. Any
                ' other value rebuilds nothing, and Fntask then appends to the request's
                ' TBLOMTASK.
                If dsRtn.Tables("CUS_tCusMst").Rows(0).Item("CustomerType") = "Member" Then
                    FntaskMember(dsRtn, "Mem")
                Else
                    If dsRtn.Tables("CUS_tCusMst").Rows(0).Item("CustomerType") = "Non Member" Then
                        FntaskMember(dsRtn, "NonMem")
                    End If
                End If

                Fntask(dsRtn, "", "I")


            End If

            If strPrdId <> "" And ctrlname = "TXTPrdID" Then

                If strLclRet(0) = "-1" Then
                    Dim dsPrddetls As New DataSet()
                    If dsPrddetls.Tables.Count > 0 Then


                        dsRtn.Tables("CUS_tShrAcctMst").Rows(0).Item("WhetherRepatriate") = dsPrddetls.Tables(0).Rows(0).Item("HasRepatriate")
                        dsRtn.Tables("TBLCONTROL").Rows(0).Item("ShrType") = dsPrddetls.Tables(0).Rows(0).Item("PrdShrtDesc")
                        If dsRtn.Tables("TBLCONTROL").Rows(0).Item("ConstypeHdn") = "Individual" Then
                            TypIndOrOrg = "I"
                        Else
                            TypIndOrOrg = "O"
                        End If


                        If dsRtn.Tables("CUS_tCusMst").Rows(0).Item("CustomerType") = "Member" Then
                            FntaskMember(dsRtn, "Mem")
                        Else
                            If dsRtn.Tables("CUS_tCusMst").Rows(0).Item("CustomerType") = "Non Member" Then
                                FntaskMember(dsRtn, "NonMem")
                            End If
                        End If

                        Fntask(dsRtn, "", TypIndOrOrg)

                    End If

                    If strChargeID(0) = -1 Then
                        dsChrgTmp = objTDll.FnXMLToDS(strChargeID(1), "")
                        For inti = 0 To dsChrgTmp.Tables(0).Rows.Count - 1
                            If dsChrgTmp.Tables(0).Rows.Count - 1 = inti Or dsChrgTmp.Tables(0).Rows.Count = 1 Then
                                ' Example: charge rows C1, C2 and C3 append "C1|", then "C2|",
                                ' then "C3", so ChargeId gains C1|C2|C3. The separator is left off
                                ' only at the last row, a test that also covers a single row.
                                dsRtn.Tables("CUS_tAcctCharges").Rows(0).Item("ChargeId") += dsChrgTmp.Tables(0).Rows(inti).Item("ChargeID")
                            Else
                                dsRtn.Tables("CUS_tAcctCharges").Rows(0).Item("ChargeId") += dsChrgTmp.Tables(0).Rows(inti).Item("ChargeID") + "|"
                            End If
                        Next
                    End If
                    strLclRet(0) = "-1"
                Else


                    ' Product error path: V002 with the caption of CUS_tShrAcctMst.PrdID and
                    ' status "0".
                    StrtblNm = "CUS_tShrAcctMst"
                    StrFldNm = "PrdID"

                    StrMsgParam = WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage.FnReadCaption(_ScrXmlCaption, StrtblNm, StrFldNm)

                    strerrmsg1 = objTDll.FNReadResource("V002", strlang, "MSG")
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "V002", "VALIDATION", WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage.FnAssgnMsgParam(StrMsgParam, strerrmsg1), "")
                    strLclRet(1) = strerrmsg
                    strLclRet(0) = "0"
                End If
            End If

            ' Every message appended above is in strerrmsg, so the reply XML carries them even
            ' though element 1 is overwritten here.
            strLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg)
            Return strLclRet

        Catch ex As Exception
            Throw
        Finally
            objtxn.FuncCloseConnection(strUnqID)
        End Try
    End Function
    ''' <summary>
    ''' Appends one TBLOMTASK row per control for the same 17 controls, with flags in the order
    ''' ENABLE, VISIBLE, READONLY, ROWHIDE, CLEARCTL. Modes U and H count as read-only, and AM first
    ''' adds rows for the constitution code and product fields. ds is passed ByVal, but a DataSet is
    ''' a reference type, so the rows land in the caller's DataSet.
    ''' </summary>
    Public Function Fntask(ByVal ds As DataSet, Optional ByVal strmode As String = "", Optional ByVal strCons As String = "I") As DataSet
        Try

            Dim blVal As Boolean = False

            If strmode = "U" Then strmode = "ReadOnly"
            If strmode = "H" Then strmode = "ReadOnly"
            ' AM puts the constitution code and product fields into read-only state before the
            ' mode-specific rows are added.
            If strmode = "AM" Then
                FnTaskGroup(ds, "TXTConstCode", "y", "y", "y", "n", "n", Nothing, True)
                FnTaskGroup(ds, "TXTPrdID", "y", "y", "y", "n", "n", Nothing, True)
            End If

            If strmode <> "ReadOnly" Then
                ' In editable mode, strCons "I" makes the controls enabled and visible; any other
                ' value hides the controls and their rows.
                If strCons = "I" Then

                    FnTaskGroup(ds, "CBOEducation", "y", "y", "n", "n", "n", Nothing, True)
                    FnTaskGroup(ds, "CBOOccupation", "y", "y", "n", "n", "n", Nothing, True)
                    FnTaskGroup(ds, "CBOProffession", "y", "y", "n", "n", "n", Nothing, True)
                    FnTaskGroup(ds, "CBOEmployedIn", "y", "y", "n", "n", "n", Nothing, True)
                    FnTaskGroup(ds, "CBOGrade", "y", "y", "n", "n", "n", Nothing, True)
                    FnTaskGroup(ds, "TXTEmployersName", "y", "y", "n", "n", "n", Nothing, True)
                    FnTaskGroup(ds, "CBOHeadofthefamily", "y", "y", "n", "n", "n", Nothing, True)
                    FnTaskGroup(ds, "CBOMaritalStatus", "y", "y", "n", "n", "n", Nothing, True)
                    FnTaskGroup(ds, "CBOSurType", "y", "y", "n", "n", "n", Nothing, True)
                    FnTaskGroup(ds, "TXTMemFatHusLName", "y", "y", "n", "n", "n", Nothing, True)
                    FnTaskGroup(ds, "CBOTitle", "y", "y", "n", "n", "n", Nothing, True)
                    FnTaskGroup(ds, "TXTInitial_CUS_tDependentDetl", "y", "y", "n", "n", "n", Nothing, True)
                    FnTaskGroup(ds, "TXTDepndLName", "y", "y", "n", "n", "n", Nothing, True)
                    FnTaskGroup(ds, "CBODepndReln", "y", "y", "n", "n", "n", Nothing, True)
                    FnTaskGroup(ds, "TTDDepndDOB_TEXT", "y", "y", "n", "n", "n", Nothing, True)
                    FnTaskGroup(ds, "DivGRDDetail", "y", "y", "n", "n", "n", Nothing, True)
                    FnTaskGroup(ds, "btnAddToGRDDetail", "y", "y", "n", "n", "n", Nothing, True)

                Else

                    FnTaskGroup(ds, "CBOEducation", "n", "n", "n", "y", "n", Nothing, True)
                    FnTaskGroup(ds, "CBOOccupation", "n", "n", "n", "y", "n", Nothing, True)
                    FnTaskGroup(ds, "CBOProffession", "n", "n", "n", "y", "n", Nothing, True)
                    FnTaskGroup(ds, "CBOEmployedIn", "n", "n", "n", "y", "n", Nothing, True)
                    FnTaskGroup(ds, "CBOGrade", "n", "n", "n", "y", "n", Nothing, True)
                    FnTaskGroup(ds, "TXTEmployersName", "n", "n", "n", "y", "n", Nothing, True)
                    FnTaskGroup(ds, "CBOHeadofthefamily", "n", "n", "n", "y", "n", Nothing, True)
                    FnTaskGroup(ds, "CBOMaritalStatus", "n", "n", "n", "y", "n", Nothing, True)
                    FnTaskGroup(ds, "CBOSurType", "n", "n", "n", "y", "n", Nothing, True)
                    FnTaskGroup(ds, "TXTMemFatHusLName", "n", "n", "n", "y", "n", Nothing, True)
                    FnTaskGroup(ds, "CBOTitle", "n", "n", "n", "y", "n", Nothing, True)
                    FnTaskGroup(ds, "TXTInitial_CUS_tDependentDetl", "n", "n", "n", "y", "n", Nothing, True)
                    FnTaskGroup(ds, "TXTDepndLName", "n", "n", "n", "y", "n", Nothing, True)
                    FnTaskGroup(ds, "CBODepndReln", "n", "n", "n", "y", "n", Nothing, True)
                    FnTaskGroup(ds, "TTDDepndDOB_TEXT", "n", "n", "n", "y", "n", Nothing, True)
                    FnTaskGroup(ds, "DivGRDDetail", "n", "n", "n", "y", "n", Nothing, True)
                    FnTaskGroup(ds, "btnAddToGRDDetail", "n", "n", "n", "y", "n", Nothing, True)
                End If

            Else
                If strCons = "I" Then

                    FnTaskGroup(ds, "CBOEducation", "n", "y", "y", "n", "n", Nothing, True)
                    FnTaskGroup(ds, "CBOOccupation", "n", "y", "y", "n", "n", Nothing, True)
                    FnTaskGroup(ds, "CBOProffession", "n", "y", "y", "n", "n", Nothing, True)
                    FnTaskGroup(ds, "CBOEmployedIn", "n", "y", "y", "n", "n", Nothing, True)
                    FnTaskGroup(ds, "CBOGrade", "n", "y", "y", "n", "n", Nothing, True)
                    FnTaskGroup(ds, "TXTEmployersName", "n", "y", "y", "n", "n", Nothing, True)
                    FnTaskGroup(ds, "CBOHeadofthefamily", "n", "y", "y", "n", "n", Nothing, True)
                    FnTaskGroup(ds, "CBOMaritalStatus", "n", "y", "y", "n", "n", Nothing, True)
                    FnTaskGroup(ds, "CBOSurType", "n", "y", "y", "n", "n", Nothing, True)
                    FnTaskGroup(ds, "TXTMemFatHusLName", "n", "y", "y", "n", "n", Nothing, True)
                    FnTaskGroup(ds, "CBOTitle", "n", "y", "y", "n", "n", Nothing, True)
                    FnTaskGroup(ds, "TXTInitial_CUS_tDependentDetl", "n", "y", "y", "n", "n", Nothing, True)
                    FnTaskGroup(ds, "TXTDepndLName", "n", "y", "y", "n", "n", Nothing, True)
                    FnTaskGroup(ds, "CBODepndReln", "n", "y", "y", "n", "n", Nothing, True)
                    FnTaskGroup(ds, "TTDDepndDOB_TEXT", "n", "y", "y", "n", "n", Nothing, True)
                    FnTaskGroup(ds, "DivGRDDetail", "n", "y", "y", "n", "n", Nothing, True)
                    FnTaskGroup(ds, "btnAddToGRDDetail", "n", "y", "y", "n", "n", Nothing, True)

                Else

                    FnTaskGroup(ds, "CBOEducation", "n", "n", "y", "y", "n", Nothing, True)
                    FnTaskGroup(ds, "CBOOccupation", "n", "n", "y", "y", "n", Nothing, True)
                    FnTaskGroup(ds, "CBOProffession", "n", "n", "y", "y", "n", Nothing, True)
                    FnTaskGroup(ds, "CBOEmployedIn", "n", "n", "y", "y", "n", Nothing, True)
                    FnTaskGroup(ds, "CBOGrade", "n", "n", "y", "y", "n", Nothing, True)
                    FnTaskGroup(ds, "TXTEmployersName", "n", "n", "y", "y", "n", Nothing, True)
                    FnTaskGroup(ds, "CBOHeadofthefamily", "n", "n", "y", "y", "n", Nothing, True)
                    FnTaskGroup(ds, "CBOMaritalStatus", "n", "n", "y", "y", "n", Nothing, True)
                    FnTaskGroup(ds, "CBOSurType", "n", "n", "y", "y", "n", Nothing, True)
                    FnTaskGroup(ds, "TXTMemFatHusLName", "n", "n", "y", "y", "n", Nothing, True)
                    FnTaskGroup(ds, "CBOTitle", "n", "n", "y", "y", "n", Nothing, True)
                    FnTaskGroup(ds, "TXTInitial_CUS_tDependentDetl", "n", "n", "y", "y", "n", Nothing, True)
                    FnTaskGroup(ds, "TXTDepndLName", "n", "n", "y", "y", "n", Nothing, True)
                    FnTaskGroup(ds, "CBODepndReln", "n", "n", "y", "y", "n", Nothing, True)
                    FnTaskGroup(ds, "TTDDepndDOB_TEXT", "n", "n", "y", "y", "n", Nothing, True)
                    FnTaskGroup(ds, "DivGRDDetail", "n", "n", "y", "y", "n", Nothing, True)
                    FnTaskGroup(ds, "btnAddToGRDDetail", "n", "n", "y", "y", "n", Nothing, True)
                End If
            End If

        Catch ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Rebuilds TBLOMTASK from scratch and fills it with the member-detail controls for Mem or
    ''' NonMem. Tables.Remove throws when the DataSet has no TBLOMTASK, so the request must carry
    ''' that table. Only the H fetch passes a mode; U or H make the Mem layout read-only, and the
    ''' NonMem rows ignore the mode.
    ''' </summary>
    Public Function FntaskMember(ByVal ds As DataSet, Optional ByVal strCusType As String = "", Optional ByVal strmode As String = "") As DataSet
        Try
            Dim blVal As Boolean = False
            ds.Tables.Remove("TBLOMTASK")
            ds.Tables.Add("TBLOMTASK")
            Dim dRow As DataRow = ds.Tables("TBLOMTASK").NewRow()
            ' This first row never receives values: with IsNewDataRow True, FnTaskGroup computes
            ' Row as Count - 1 + 1, so with one row present it adds and writes row 1, leaving row
            ' 0 empty.
            ds.Tables("TBLOMTASK").Rows.Add(dRow)
            With ds.Tables("TBLOMTASK").Columns
                .Add("CTLID", Type.GetType("System.String"))
                .Add("ENABLE", Type.GetType("System.String"))
                .Add("VISIBLE", Type.GetType("System.String"))
                .Add("READONLY", Type.GetType("System.String"))
                .Add("ROWHIDE", Type.GetType("System.String"))
                .Add("CLEARCTL", Type.GetType("System.String"))
                .Add("FOCUSTOCTRL", Type.GetType("System.String"))
            End With


            Dim strLabel As String = ""

            ' Any strCusType other than Mem or NonMem leaves only the empty row in the rebuilt
            ' table.
            If strCusType = "Mem" Then
                strLabel = "ShowMemDet"
            Else
                If strCusType = "NonMem" Then
                    strLabel = "HideMemDet"
                Else
                    strLabel = ""
                End If
            End If

            If strmode = "U" Then strmode = "ReadOnly"
            If strmode = "H" Then strmode = "ReadOnly"
            If strLabel = "ShowMemDet" Then
                If strmode = "ReadOnly" Then
                    FnTaskGroup(ds, "TXTAltID", "n", "y", "n", "n", "n", Nothing, True)
                    FnTaskGroup(ds, "TXTPrdID", "n", "y", "n", "n", "n", Nothing, True)
                    FnTaskGroup(ds, "LBLAcctID", "n", "y", "y", "n", "n", Nothing, True)
                    FnTaskGroup(ds, "CBOWhetherRepatriate", "n", "y", "y", "n", "n", Nothing, True)
                    FnTaskGroup(ds, "CBOAcctCyID", "n", "y", "n", "n", "n", Nothing, True)
                    FnTaskGroup(ds, "CKLChargeId", "n", "y", "n", "n", "n", Nothing, True)

                    ' Requires CUS_tShrAcctMst with a first row. "Yes" shows the six repatriation
                    ' controls, and any other value hides them together with their rows.
                    If ds.Tables("CUS_tShrAcctMst").Rows(0).Item("WhetherRepatriate") = "Yes" Then
                        FnTaskGroup(ds, "TXTPlaceOfLanding", "n", "y", "n", "n", "n", Nothing, True)
                        FnTaskGroup(ds, "TTDDtOfLandingIndia_TEXT", "n", "y", "n", "n", "n", Nothing, True)
                        FnTaskGroup(ds, "TTDDtOfLeaving_TEXT", "n", "y", "n", "n", "n", Nothing, True)
                        FnTaskGroup(ds, "TXTRepatriateCountry", "n", "y", "n", "n", "n", Nothing, True)
                        FnTaskGroup(ds, "TXTConstituent", "n", "y", "n", "n", "n", Nothing, True)
                        FnTaskGroup(ds, "TTFTXTConstituent", "n", "y", "n", "n", "n", Nothing, True)
                    Else
                        FnTaskGroup(ds, "TXTRepatriateCountry", "n", "n", "n", "y", "n", Nothing, True)
                        FnTaskGroup(ds, "TTDDtOfLeaving_TEXT", "n", "n", "n", "y", "n", Nothing, True)
                        FnTaskGroup(ds, "TTDDtOfLandingIndia_TEXT", "n", "n", "n", "y", "n", Nothing, True)
                        FnTaskGroup(ds, "TXTPlaceOfLanding", "n", "n", "n", "y", "n", Nothing, True)
                        FnTaskGroup(ds, "TXTConstituent", "n", "n", "n", "y", "n", Nothing, True)
                        FnTaskGroup(ds, "TTFTXTConstituent", "n", "n", "n", "y", "n", Nothing, True)
                    End If
                Else
                    FnTaskGroup(ds, "TXTAltID", "y", "y", "n", "n", "n", Nothing, True)
                    FnTaskGroup(ds, "TXTPrdID", "y", "y", "n", "n", "n", Nothing, True)
                    FnTaskGroup(ds, "LBLAcctID", "y", "y", "y", "n", "n", Nothing, True)
                    FnTaskGroup(ds, "CBOWhetherRepatriate", "y", "y", "y", "n", "n", Nothing, True)
                    FnTaskGroup(ds, "CBOAcctCyID", "y", "y", "n", "n", "n", Nothing, True)
                    FnTaskGroup(ds, "CKLChargeId", "y", "y", "n", "n", "n", Nothing, True)

                    If ds.Tables("CUS_tShrAcctMst").Rows(0).Item("WhetherRepatriate") = "Yes" Then
                        FnTaskGroup(ds, "TXTPlaceOfLanding", "y", "y", "n", "n", "n", Nothing, True)
                        FnTaskGroup(ds, "TTDDtOfLandingIndia_TEXT", "y", "y", "n", "n", "n", Nothing, True)
                        FnTaskGroup(ds, "TTDDtOfLeaving_TEXT", "y", "y", "n", "n", "n", Nothing, True)
                        FnTaskGroup(ds, "TXTRepatriateCountry", "y", "y", "n", "n", "n", Nothing, True)
                        FnTaskGroup(ds, "TXTConstituent", "y", "y", "n", "n", "n", Nothing, True)
                        FnTaskGroup(ds, "TTFTXTConstituent", "y", "y", "n", "n", "n", Nothing, True)
                    Else
                        FnTaskGroup(ds, "TXTRepatriateCountry", "y", "n", "n", "y", "n", Nothing, True)
                        FnTaskGroup(ds, "TTDDtOfLeaving_TEXT", "y", "n", "n", "y", "n", Nothing, True)
                        FnTaskGroup(ds, "TTDDtOfLandingIndia_TEXT", "y", "n", "n", "y", "n", Nothing, True)
                        FnTaskGroup(ds, "TXTPlaceOfLanding", "y", "n", "n", "y", "n", Nothing, True)
                        FnTaskGroup(ds, "TXTConstituent", "y", "n", "n", "y", "n", Nothing, True)
                        FnTaskGroup(ds, "TTFTXTConstituent", "y", "n", "n", "y", "n", Nothing, True)
                    End If
                End If
            Else

                If strLabel = "HideMemDet" Then
                    ' NonMem hides 11 member controls and their rows while leaving them enabled.
                    FnTaskGroup(ds, "TXTAltID", "y", "n", "n", "y", "n", Nothing, True)
                    FnTaskGroup(ds, "TXTPrdID", "y", "n", "n", "y", "n", Nothing, True)
                    FnTaskGroup(ds, "LBLAcctID", "y", "n", "y", "y", "n", Nothing, True)
                    FnTaskGroup(ds, "CBOWhetherRepatriate", "y", "n", "y", "y", "n", Nothing, True)
                    FnTaskGroup(ds, "TXTRepatriateCountry", "y", "n", "n", "y", "n", Nothing, True)
                    FnTaskGroup(ds, "TTDDtOfLeaving_TEXT", "y", "n", "n", "y", "n", Nothing, True)
                    FnTaskGroup(ds, "TTDDtOfLandingIndia_TEXT", "y", "n", "n", "y", "n", Nothing, True)
                    FnTaskGroup(ds, "TXTPlaceOfLanding", "y", "n", "n", "y", "n", Nothing, True)
                    FnTaskGroup(ds, "CBOAcctCyID", "y", "n", "n", "y", "n", Nothing, True)
                    FnTaskGroup(ds, "TXTConstituent", "y", "n", "n", "y", "n", Nothing, True)
                    FnTaskGroup(ds, "CKLChargeId", "y", "n", "n", "y", "n", Nothing, True)

                End If
            End If

        Catch ex As Exception
            Throw
        End Try
    End Function

    Public Property ScrXmlSchema() As String
        Get
            ' Must be set before any entry point parses a request, since every parse passes
            ' _ScrXmlSchema.
            Return _ScrXmlSchema
        End Get
        Set(ByVal value As String)
            _ScrXmlSchema = value
        End Set
    End Property
    ' *****************************************************************
    Public Property ScrXmlCaption() As String
        Get
            ' Read only when a V002 message needs a field caption.
            Return _ScrXmlCaption
        End Get
        Set(ByVal value As String)
            _ScrXmlCaption = value
        End Set
    End Property
    ' *****************************************************************
    Public Function FnSeqNoGen(ByVal strUnqID As String, ByVal Purpose As String, ByVal strlocation As String, Optional ByVal strPrefx As String = "", Optional ByVal strSuffx As String = "") As String
        ' Returns the next value of the Purpose sequence. When GetCurrentValue answers an empty
        ' string, the sequence is first initialized with the fixed settings shown and then read
        ' with the prefix and suffix. Either answer is XML whose first row's Value column becomes
        ' the result through the function name.
        Try
            Dim strval As String
            With objseq
                strval = .GetCurrentValue(strUnqID, Purpose, "")
                If strval = "" Then
                    .InitializeSeqProperties(strUnqID, Purpose, 1, 1, "", "", 1, "", "", "", "", 0)
                    Dim strCurVal As String
                    strCurVal = .GetNextValue(strUnqID, Purpose, strPrefx, strSuffx, "")
                    Dim dsRet As Dataset
                    dsRet = objTDll.FnXMLToDS(strCurVal, "")
                    FnSeqNoGen = dsRet.Tables(0).Rows(0).Item("Value")
                Else
                    ' This branch passes strlocation and ignores the prefix and suffix; the branch
                    ' above does the reverse.
                    strval = .GetNextValue(strUnqID, Purpose, strlocation)
                    Dim dsRet As Dataset
                    dsRet = objTDll.FnXMLToDS(strval, "")
                    FnSeqNoGen = dsRet.Tables(0).Rows(0).Item("Value")
                End If
            End With
        Catch ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Callers pass one-letter strings such as "y", which convert to Char. An omitted flag keeps
    ''' Chr(0), the default that the = Nothing tests match, so its column is set to "". For
    ''' FocusToCtlID, VB also treats "" as equal to Nothing.
    ''' </summary>
    Public Function FnTaskGroup(ByRef dsTask As DataSet, _
                ByVal CtlID As String, Optional ByVal yRnEnable As Char = Nothing, _
                Optional ByVal yRnVisible As Char = Nothing, _
                Optional ByVal yRnReadOnly As Char = Nothing, _
                Optional ByVal yRnRowHide As Char = Nothing, _
                Optional ByVal yRnClearCtl As Char = Nothing, _
                Optional ByVal FocusToCtlID As String = Nothing, _
                Optional ByVal IsNewDataRow As Boolean = False)

        ' this function will add information into TBLOMTASK Table for particular 
        ' control as given in arguments list.

        Dim Row As Integer
        Try
            ' Without IsNewDataRow, the last existing row is overwritten; on an empty table Row is
            ' -1, and the Rows(-1) access throws.
            Row = dsTask.Tables("TBLOMTASK").Rows.Count - 1
            If IsNewDataRow = True Then

                Row = Row + 1

                ' Example: with 3 rows, Row becomes 2 + 1 = 3, and 3 <= 3 adds a fourth row at
                ' index 3, so every call made with IsNewDataRow True writes a fresh row.
                If dsTask.Tables("TBLOMTASK").Rows.Count <= Row Then
                    Dim dRow As DataRow = dsTask.Tables("TBLOMTASK").NewRow()
                    dsTask.Tables("TBLOMTASK").Rows.Add(dRow)
                End If
            End If

            dsTask.Tables("TBLOMTASK").Rows(Row).Item("CTLID") = CtlID
            If Not (yRnEnable = Nothing) Then
                dsTask.Tables("TBLOMTASK").Rows(Row).Item("ENABLE") = yRnEnable
            Else
                dsTask.Tables("TBLOMTASK").Rows(Row).Item("ENABLE") = ""
            End If

            If Not (yRnVisible = Nothing) Then
                dsTask.Tables("TBLOMTASK").Rows(Row).Item("VISIBLE") = yRnVisible
            Else
                dsTask.Tables("TBLOMTASK").Rows(Row).Item("VISIBLE") = ""
            End If

            If Not (yRnReadOnly = Nothing) Then
                dsTask.Tables("TBLOMTASK").Rows(Row).Item("READONLY") = yRnReadOnly
            Else
                dsTask.Tables("TBLOMTASK").Rows(Row).Item("READONLY") = ""
            End If

            If Not (yRnRowHide = Nothing) Then
                dsTask.Tables("TBLOMTASK").Rows(Row).Item("ROWHIDE") = yRnRowHide
            Else
                dsTask.Tables("TBLOMTASK").Rows(Row).Item("ROWHIDE") = ""
            End If

            If Not (yRnClearCtl = Nothing) Then
                dsTask.Tables("TBLOMTASK").Rows(Row).Item("CLEARCTL") = yRnClearCtl
            Else
                dsTask.Tables("TBLOMTASK").Rows(Row).Item("CLEARCTL") = ""
            End If

            If Not (FocusToCtlID = Nothing) Then
                dsTask.Tables("TBLOMTASK").Rows(Row).Item("FOCUSTOCTRL") = FocusToCtlID
            Else
                dsTask.Tables("TBLOMTASK").Rows(Row).Item("FOCUSTOCTRL") = ""
            End If
        Catch ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Reads the next value of the purpose's sequence for a branch and passes it to SetNextValue;
    ''' when that answer's Changed column is not "0", the Value it returns replaces the first one.
    ''' If the first answer has no table or no row, the function reaches its end without a Return
    ''' and yields Nothing.
    ''' </summary>
    Private Function FnSetAutoNum(ByVal strUnqID As String, ByVal strPurpose As String, ByVal strBranchID As String)
        Dim dsretgen As New DataSet()
        Dim dt2 As New DataSet()
        Dim ardString As String
        Dim strSeq As String
        Try
            With objseq
                dsretgen = objTDll.FnXMLToDS(.GetNextValue(strUnqID, strPurpose, strBranchID), "")
                If dsretgen.Tables.Count > 0 Then
                    If dsretgen.Tables(0).Rows.Count > 0 Then
                        strSeq = dsretgen.Tables(0).Rows(0).Item("Value")
                        dt2 = objTDll.FnXMLToDS(.SetNextValue(strUnqID, strSeq, strPurpose, "", strBranchID), "")
                        If dt2.Tables(0).Rows(0).Item("Changed") <> "0" Then


                            strSeq = dt2.Tables(0).Rows(0).Item("Value")

                        End If

                        Return strSeq
                    End If
                End If

            End With
        Catch ex As Exception
            Throw
        Finally

        End Try
    End Function

    ''' <summary>
    ''' Reads only the next value of the sequence for the branch in StrBrId, without calling
    ''' SetNextValue. The answer must contain a table, and when that table has no rows the result is
    ''' Nothing.
    ''' </summary>
    Private Function FnGetAutoNum(ByVal strUnqID As String, ByVal strPurpose As String)
        Dim dsretgen As New DataSet()
        Dim dt2 As New DataSet()
        Dim ardString As String
        Dim strSeq As String
        Try
            With objseq
                dsretgen = objTDll.FnXMLToDS(.GetNextValue(strUnqID, strPurpose, StrBrId), "")

                If dsretgen.Tables(0).Rows.Count > 0 Then

                    strSeq = dsretgen.Tables(0).Rows(0).Item("Value")
                    Return strSeq
                End If
            End With
        Catch ex As Exception
            Throw
        Finally

        End Try
    End Function

    ''' <summary>
    ''' Parses strAddsXml, stamps audit and approval columns onto its ITEMDET table and returns it
    ''' in attribute format. For NC, GC and A, a FnChkApprv answer of "0" stamps an automatic
    ''' approval by Auto. Any other answer leaves NC and GC pending with SENDTOEDIT Y, while A is
    ''' still marked approved. MC stamps only the modifier.
    ''' </summary>
    Private Function FnAssignAddsToDS(ByVal Purp As String, ByVal KeyFldID As String, ByVal SubID As String, ByVal strAddsXml As String, ByVal AccessdDt As String, ByVal AccessdBy As String, ByVal Oprtn As String) As String
        Dim dtAdd As New DataSet()
        Dim StrRet(2) As String
        Dim dtTbl1 As DataTable
        Try
            dtAdd = objTDll.FnXMLToDS(strAddsXml, "")
            dtTbl1 = New System.Data.DataTable
            If Oprtn = "NC" Or Oprtn = "GC" Then
                StrRet = objuna.FnChkApprv(strUnqID, StrMnuId)
                If StrRet(0) = "0" Then

                    FnAssignToDS(dtAdd, "LSTAPPRVDBY", "Auto", "ITEMDET")
                    FnAssignToDS(dtAdd, "LSTAPPRVDDT", AccessdDt, "ITEMDET")
                    FnAssignToDS(dtAdd, "APPROVE", "Y", "ITEMDET")
                    FnAssignToDS(dtAdd, "REJECT", "N", "ITEMDET")
                    FnAssignToDS(dtAdd, "SENDTOEDIT", "N", "ITEMDET")
                Else
                    ' FnAssignToDS never writes empty values, so these calls only make sure the
                    ' column exists, leaving its cells DBNull when the column is new.
                    FnAssignToDS(dtAdd, "LSTAPPRVDBY", "", "ITEMDET")
                    FnAssignToDS(dtAdd, "LSTAPPRVDDT", "", "ITEMDET")
                    FnAssignToDS(dtAdd, "APPROVE", "N", "ITEMDET")
                    FnAssignToDS(dtAdd, "REJECT", "", "ITEMDET")
                    FnAssignToDS(dtAdd, "SENDTOEDIT", "Y", "ITEMDET")
                End If
                FnAssignToDS(dtAdd, "PURPOSE", Purp, "ITEMDET")
                FnAssignToDS(dtAdd, "ID", KeyFldID, "ITEMDET")
                FnAssignToDS(dtAdd, "SUBID", SubID, "ITEMDET")
            Else

                If Oprtn = "MC" Then
                    FnAssignToDS(dtAdd, "LSTMODBY", AccessdBy, "ITEMDET")
                    FnAssignToDS(dtAdd, "LSTMODDT", AccessdDt, "ITEMDET")
                Else
                    If Oprtn = "A" Then
                        StrRet = objuna.FnChkApprv(strUnqID, StrMnuId)
                        If StrRet(0) = "0" Then
                            FnAssignToDS(dtAdd, "LSTAPPRVDBY", "Auto", "ITEMDET")
                            FnAssignToDS(dtAdd, "LSTAPPRVDDT", AccessdDt, "ITEMDET")
                            FnAssignToDS(dtAdd, "APPROVE", "Y", "ITEMDET")
                            FnAssignToDS(dtAdd, "REJECT", "N", "ITEMDET")
                            FnAssignToDS(dtAdd, "SENDTOEDIT", "N", "ITEMDET")
                        Else
                            FnAssignToDS(dtAdd, "APPROVE", "Y", "ITEMDET")
                            FnAssignToDS(dtAdd, "REJECT", "N", "ITEMDET")
                            FnAssignToDS(dtAdd, "SENDTOEDIT", "N", "ITEMDET")
                        End If
                        FnAssignToDS(dtAdd, "PURPOSE", Purp, "ITEMDET")
                        FnAssignToDS(dtAdd, "ID", KeyFldID, "ITEMDET")
                        FnAssignToDS(dtAdd, "SUBID", SubID, "ITEMDET")
                    End If
                End If
            End If
            ' Runs for every tag, so a tag not listed above gets only these two stamps.
            FnAssignToDS(dtAdd, "CRTDBY", AccessdBy, "ITEMDET")
            FnAssignToDS(dtAdd, "CRTDDT", AccessdDt, "ITEMDET")
            Dim strDet As String
            strDet = objTDll.FnXMLInAttrFrmt(dtAdd)
            Return strDet
        Catch ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Adds ItmName as a string column when it is missing and writes ItmVal to every row; when the
    ''' column already exists, only the row at index inti, the class-level counter, is written. An
    ''' empty ItmVal is never written. Because TblNumber is a String, the default "0" looks up a
    ''' table named 0, not the first table.
    ''' </summary>
    Private Function FnAssignToDS(ByRef DSet As DataSet, ByVal ItmName As String, ByVal ItmVal As String, Optional ByVal TblNumber As String = "0")
        Try

            Dim row As Integer
            If DSet.Tables(TblNumber).Columns.Contains(ItmName) = False Then
                DSet.Tables(TblNumber).Columns.Add(ItmName, Type.GetType("System.String"))
                For row = 0 To DSet.Tables(TblNumber).Rows.Count - 1
                    If Not ItmVal = "" Then
                        DSet.Tables(TblNumber).Rows(row).Item(ItmName) = ItmVal.ToString
                    End If
                Next
            Else
                If Not ItmVal = "" Then
                    DSet.Tables(TblNumber).Rows(inti).Item(ItmName) = ItmVal.ToString
                End If
            End If
        Catch ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Adds the column without checking, so a second call with the same name throws
    ''' DuplicateNameException; the table needs at least a first row.
    ''' </summary>
    Private Function FnAssignToDSAdd(ByRef DSet As DataSet, ByVal ItmName As String, ByVal ItmVal As String)

        Try
            DSet.Tables(0).Columns.Add(ItmName, Type.GetType("System.String"))
            DSet.Tables(0).Rows(0).Item(ItmName) = ItmVal.ToString
        Catch ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Looks for the column by exact name, adds it as a string column if absent, then writes
    ''' strItmVal to every row. Unlike FnAssignToDS, it fills all rows whether or not the column was
    ''' new. An empty value adds the column but writes nothing.
    ''' </summary>
    Private Function FnAssignToDSApp(ByRef DSet As DataSet, ByVal strItmName As String, ByVal strItmVal As String, Optional ByVal StrTblNum As String = "0")

        Dim blnVal As Boolean = False
        Try
            Dim row As Integer
            For row = 0 To DSet.Tables(StrTblNum).Columns.Count - 1
                If DSet.Tables(StrTblNum).Columns(row).ColumnName = strItmName Then
                    blnVal = True
                    Exit For
                End If
            Next
            If Not blnVal Then
                DSet.Tables(StrTblNum).Columns.Add(strItmName, Type.GetType("System.String"))
            End If
            Dim i As Integer
            For i = 0 To DSet.Tables(StrTblNum).Rows.Count - 1
                If Not strItmVal = "" Then
                    DSet.Tables(StrTblNum).Rows(i).Item(strItmName) = strItmVal.ToString
                End If
            Next
        Catch ex As Exception
            Throw
        Finally

        End Try
    End Function

End Class
End Namespace
