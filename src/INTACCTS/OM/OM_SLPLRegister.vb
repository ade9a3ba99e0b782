Imports WELNONO.INTACCTS.BL
Namespace INTACCTS.OM
''' <summary>
''' Several fields hold the same helper type under different names: objTDll, objTheDll and objTTDepr
''' are StrManip; objuna and objUnAuth are TTUnAuthorized; objWELNONOGEN, objBSGen and objBSyGen are
''' clsWELNONOGEN; objBbkConfig and objBConfg are CBS_Config; ObjWELNONO and objsys are clsWELNONO.
''' The methods switch between them from call to call.
''' </summary>
Public Class OM_SLPLRegister
    Dim objBbkConfig As New WELNONOFRW.FRW.CBS_Config.CBS_Config
    Dim objBL As New BL_SLPLRegister
    Dim objdraft As New WELNONOFRW.FRW.TTDraft.DAL_Draft
    Dim objDAL As New WELNONO.INTACCTS.DAL.DAL_SLPLRegister
    Dim ObjWELNONO As New WELNONO.DAL_WELNONO.clsWELNONO
    Dim objTDll As New WELNONOFRW.FRW.TTDeveloper.StrManip
    Dim objTheDll As New WELNONOFRW.FRW.TTDeveloper.StrManip
    Dim objWELNONOGEN As New WELNONO.WELNONOGEN.clsWELNONOGEN
    Dim objXMLMsg As New WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage
    ''' <summary>
    ''' Keeps connections and transactions under the key string passed as the first argument;
    ''' create, begin, commit, rollback and close for one request must all get the same strUnqID.
    ''' </summary>
    Dim objtxn As New TTDataAccess.FRW.TTDataAccess.DAComCon
    Dim strUsrID As String
    Dim strLogDtTime As String
    Dim objsys As New WELNONO.DAL_WELNONO.clsWELNONO
    ''' <summary>
    ''' Sequence generator used by FnSeqNoGen, FnSetAutoNum and FnGetAutoNum; its replies are XML
    ''' whose first table's first row carries a Value column, which those methods read.
    ''' </summary>
    Dim objseq As New WELNONOFRW.FRW.TTSeqCreator.DAComCon_SeqCreator
    Dim objuna As New WELNONOFRW.FRW.TTUnAuthorized.TTUnAuthorized
    Dim objBSGen As New WELNONO.WELNONOGEN.clsWELNONOGEN
    Dim objadd As New WELNONO.INTACCTS.DAL.DAL_LoanMasterEntry
    Dim objTTDepr As New WELNONOFRW.FRW.TTDeveloper.StrManip
    Dim objBSyGen As New WELNONO.WELNONOGEN.clsWELNONOGEN
    Dim objUnAuth As New WELNONOFRW.FRW.TTUnAuthorized.TTUnAuthorized
    Dim objBConfg As New WELNONOFRW.FRW.CBS_Config.CBS_Config
    ''' <summary>
    ''' Array of collections that FuncGetXMLString fills from the request XML with the ev-prefixed
    ''' event values (user, menu, date-time, branch, language, operation tag and others).
    ''' FnRtnEntColValue reads them by name, and FuncSetXMLString takes the array again when
    ''' building each reply.
    ''' </summary>
    Dim ColnEntVar() As Collection
    ''' <summary>
    ''' Menu id under which FnSetToDB first looks for and files pending-authorization records;
    ''' FnSetToDB overwrites it with the evScrId event value, so a value set through ParentMnuId
    ''' before that call is replaced.
    ''' </summary>
    Private _ParentMnuId As String
    ''' <summary>
    ''' Schema text passed to every FuncGetXMLString call in the class and copied to objBL in
    ''' FnFetchFrmDB; set it through ScrXmlSchema before the request methods run.
    ''' </summary>
    Private _ScrXmlSchema As String
    Private _ParentXML As String
    Private strScrChangXML As String
    ''' <summary>
    ''' Caption source that FnReadCaption searches by table and field name to build the field label
    ''' merged into V002 messages in FnCallFrmUIEvent.
    ''' </summary>
    Private _ScrXmlCaption As String
    Private _ParentScrId As String
    Dim strCrtdBy As String
    Dim StrMnuId As String
    Dim strerrmsg1 As String
    Dim SelectedItems As String
    Dim StrChrgId As String
    Dim strapprove As String
    Dim strPKID As String
    Dim StrBrId As String
    Dim strSlNo As String
    Dim strchecksum As String
    Dim StrCommitFld As String
    Dim stradd As String
    Dim strCrtdDtTime As String
    Dim strerrmsg As String
    Dim strlang As String
    Dim strTblName As String
    Dim strOPRTN As String
    ''' <summary>
    ''' Per-request key for objtxn and the data-layer calls, built from user id, menu id and
    ''' date-time joined together; see FnAssgnEvToStr and FnDeleteFrmDB for the two ways it is
    ''' built.
    ''' </summary>
    Dim strUnqID As String
    Dim strScrMnVal As String
    Dim strMsgID As String
    Dim StrFldNm As String
    Dim StrtblNm As String
    Dim mode As String
    Dim strconn As String
    Dim strPrdId As String
    Dim StrDispFld As String
    Dim strSellerCode As String
    Dim StrMsgParam As String
    Dim strscreenxml As String
    Dim StrOprBrId As String
    Dim strtxnflag As String
    Dim strScrID As String
    Dim tranmode1 As Boolean
    Dim tranmode2 As Boolean

    ''' <summary>
    ''' Screen dataset parsed from the request XML; Tables(0) and TBLCONTROL carry SlNo and the
    ''' record fields, and FuncSetXMLString serializes it into slot 1 of each reply. FnFetchFrmDB's
    ''' U branch replaces the whole object.
    ''' </summary>
    Dim dsRtn As New DataSet
    Dim dsBy As New DataSet
    Dim ds As New DataSet
    Dim DsSel As New DataSet
    Dim dss As New DataSet
    Dim dsdraft As New DataSet
    Dim dsChrgTmp As New DataSet
    Dim dsnew As New DataSet
    Dim DsObj As New DataSet
    Dim dsAddRef As New DataSet
    Dim dsAdd As New DataSet
    Dim dsDesc As New DataSet
    Dim dssnew As New DataSet
    Dim dssupd As New DataSet
    Dim dsreturn As New DataSet

    Dim DRW As DataRow
    Dim dradd As DataRow
    ''' <summary>
    ''' Reply array with indexes 0 to 2: slot 0 is the status ("-1" success, "0" failure in most
    ''' branches) and slot 1 the reply XML. Being a field, a slot a branch does not set keeps the
    ''' value from an earlier call.
    ''' </summary>
    Dim StrRet(2) As String
    Dim StrUnRet(2) As String
    Dim StrAddRet(2) As String
    Dim StrRetLcl(2) As String
    Dim strChargeID(2) As String
    Dim Ret(2) As String
    Dim RetDesc(2) As String
    ''' <summary>
    ''' Receives results of data-layer and authorization calls; FnSetToDB, FnFetchFrmDB and
    ''' FnCallFrmUIEvent also return it directly, after putting the reply XML in slot 1.
    ''' </summary>
    Dim strLclRet(2) As String
    Dim strAppRet(2) As String
    Dim StrSelChkLstItems() As String
    Dim inti As Integer
    Dim IntVald As Integer
    Dim strScrMVal As String
    Dim stropbrid As String
    Dim strBusnOprt As String

    ''' <summary>
    ''' Builds the opening reply for the screen: FnAssgnEvToStr parses the request into DsInit only
    ''' to fill the event fields, the second parse fills dsRtn, and TBLCONTROL's OprBrID is stamped
    ''' with the evBrId event value before serializing. Slot 0 of the answer is always "-1".
    ''' </summary>
    Public Function FnInitPage(ByVal strXml As String, Optional ByVal AllowOverride As Boolean = False) As String()
        Try
            Dim DsInit As New DataSet
            Dim strInitRet(2) As String

            DsInit.DataSetName = "DETAIL"
            Call FnAssgnEvToStr(strXml, ColnEntVar, DsInit)
            Call objXMLMsg.FuncGetXMLString(strXml, ColnEntVar, dsRtn, strerrmsg, _ScrXmlSchema)
            ' TBLCONTROL must have a row 0; an empty table makes the row indexer throw
            ' IndexOutOfRangeException, which the Catch passes on.
            dsRtn.Tables("TBLCONTROL").Rows(0).Item("OprBrID") = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evBrId")
            strInitRet(0) = "-1"
            strInitRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg)
            Return strInitRet
        Catch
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
    ''' Parses strXML into DS and ColnEntVar, then copies into fields the event values the other
    ''' methods depend on: connection string, menu, user, date-time, language, operation tag,
    ''' operating branch and screen id. strUnqID is user, menu and date-time concatenated with every
    ''' space removed; for user "AB", menu "M7" and date-time "12 30" it becomes "ABM71230". The
    ''' ColnEntVar field is filled whatever array is passed as Coln.
    ''' </summary>
    Private Function FnAssgnEvToStr(ByVal strXML As String, ByRef Coln() As Collection, ByRef DS As DataSet)
        Dim str As String
        Try
            objXMLMsg.FuncGetXMLString(strXML, ColnEntVar, DS, strerrmsg, _ScrXmlSchema)
            ' Connection string for objtxn.FuncCreateConnection; callers open their connection
            ' only after this method has run.
            strconn = objBbkConfig.GetCnStr
            StrMnuId = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evMnuId")
            strCrtdBy = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evUsrId")
            strCrtdDtTime = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evDateTime")
            strlang = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evUsrBrwLang")
            strOPRTN = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evOprtnTag")
            StrOprBrId = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evBrId")
            strScrID = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evScrId")
            strUnqID = strCrtdBy & StrMnuId & strCrtdDtTime
            strUnqID = Replace(strUnqID, " ", "")
        Catch ex As Exception
            Throw
        End Try
        Return str
    End Function
    ''' <summary>
    ''' Writes the screen record according to the operation tag: NC or GC create, MC modify, A
    ''' approve and R reject. Each write goes through objDAL under strUnqID and adds a P or E
    ''' message to strerrmsg. MC, A and R return from inside the Try after their own commit or
    ''' rollback, and the Finally block still runs after them; NC, GC and any other tag reach the
    ''' shared return at the end.
    ''' </summary>
    Public Function FnSetToDB(ByVal strXml As String, ByVal AllowOverride As String) As String()
        Dim i As Integer
        Dim dsRef As DataSet
        Dim dss As DataSet
        Dim dsr As DataSet
        Dim dsst As DataSet
        Dim ntmpid As Integer
        Dim i1 As Integer
        Dim strTmpId As String
        Dim strsllnno As String
        Dim strBrcde As String
        Dim strsltype As String
        Dim strsldrbramt As String
        Dim strslcrbramt As String
        Dim strslbalamt As String
        Dim Oprtn As String
        Dim strDtRtn As String
        Dim strDttim As String
        Dim strxmlval As String
        Dim QsnID As String
        Dim StrRets() As String
        Dim strsno As String
        Dim strTbltext As String
        Dim strTrnbyusr As String
        Dim strtem As String
        Dim StrChrg As String
        Dim strapstat As String
        Dim strChrgXml As String
        Dim strLaReffNo As String
        Dim strDteofRecpt As String
        Dim strDBrid As String
        Dim strName As String
        Dim strNoofBorrower As String
        Dim strDPrdid As String
        Dim strLnAmtReq As String
        Dim strAmtSanc As String
        Dim strDteofSanc As String
        Dim strRemarks As String
        Dim strSlNoFld As String
        Dim strBusnsDt As String
        Dim strmsg As String
        Dim strReturn() As String
        Dim strApprvXml As String
        Dim strapby As String
        Try
            StrRets = New String(2) {}
            dsst = New DataSet
            dsr = New DataSet
            dsRef = New DataSet
            dss = New DataSet

            QsnID = "0"
            StrCommitFld = "-1"
            ' FnAssgnEvToStr must come first: it sets strconn and strUnqID for the connection call
            ' below and strOPRTN, which picks the branch.
            Call FnAssgnEvToStr(strXml, ColnEntVar, ds)
            Call objXMLMsg.FuncGetXMLString(strXml, ColnEntVar, dsRtn, strerrmsg, _ScrXmlSchema)

            ' All of these are read from row 0 of the first parsed table, so a missing row or
            ' column, or a DBNull value converted to String, throws before any connection is
            ' opened. SlNo serves as record key, display text and table text at once.
            strsno = dsRtn.Tables(0).Rows(0)("SlNo")
            strLaReffNo = dsRtn.Tables(0).Rows(0)("LaReffNo")
            strDteofRecpt = dsRtn.Tables(0).Rows(0)("DteofRecpt")
            strDBrid = dsRtn.Tables(0).Rows(0)("DBrid")
            StrBrId = dsRtn.Tables(0).Rows(0)("Brid")
            strName = dsRtn.Tables(0).Rows(0)("Name")
            strNoofBorrower = dsRtn.Tables(0).Rows(0)("NoofBorrower")
            strDPrdid = dsRtn.Tables(0).Rows(0)("DPrdid")
            strPrdId = dsRtn.Tables(0).Rows(0)("Prdid")
            strLnAmtReq = dsRtn.Tables(0).Rows(0)("lnamtreq")
            strAmtSanc = dsRtn.Tables(0).Rows(0)("Amtsanc")
            strDteofSanc = dsRtn.Tables(0).Rows(0)("dteofsanc")
            strRemarks = dsRtn.Tables(0).Rows(0)("remarks")
            StrOprBrId = dsRtn.Tables(0).Rows(0)("Oprbrid")
            strScrMnVal = dsRtn.Tables(0).Rows(0)("SlNo")
            strTbltext = dsRtn.Tables(0).Rows(0)("SlNo")
            strTblName = dsRtn.Tables(0).TableName
            StrDispFld = dsRtn.Tables(0).Rows(0)("SlNo")
            strSlNoFld = dsRtn.Tables(0).Rows(0)("SlNo")
            ' The screen id, not the menu id, is where pending records are looked up first; the MC
            ' branch falls back to StrMnuId.
            _ParentMnuId = objBSyGen.FnRtnEntColValue(ColnEntVar, "evScrId")
            strBusnsDt = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBusnsDt")
            strTrnbyusr = objBSyGen.FnRtnEntColValue(ColnEntVar, "evUsrId")
            ' Opens the connection under strUnqID; the Finally block at the end closes it on every
            ' exit.
            tranmode1 = objtxn.FuncCreateConnection(strUnqID, strconn)
            If strOPRTN = "NC" Or strOPRTN = "GC" Then
                ' Only NC and GC begin a transaction here, at ReadCommitted, before filing the
                ' pending record and creating the row, so both run under the same key.
                tranmode2 = objtxn.FuncBeginTransaction(strUnqID, TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.ReadCommitted)
                ' The full screen dataset is serialized and stored with the pending-authorization
                ' record.
                StrChrg = objTDll.FnDSToXML(dsRtn)
                If Not _ParentMnuId = "" Then
                    ' A pending record is inserted only when the fetch for this screen, value and
                    ' branch answers "0"; any other answer leaves the store as it is.
                    Ret = objuna.FnFetchFrmUnAuth(strUnqID, _ParentMnuId, strScrMnVal, StrOprBrId)
                    If Ret(0) = "0" Then
                        Ret = objuna.FnInsertUnAuth(strUnqID, _ParentMnuId, strScrMnVal, StrOprBrId, StrDispFld, strTrnbyusr, strBusnsDt, StrChrg)
                    End If
                End If
                strtem = "Y"
                ' strsno, the SlNo read above, identifies the row being created; the whole dataset
                ' goes in as XML.
                strLclRet = objDAL.FuncCrd_sINTSLPLRegister(dsRtn.GetXml, strUnqID, strsno)
                ' "-1" is answered with P006. Anything else rolls back and answers "0" with E001.
                If strLclRet(0) = "-1" Then
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P006", "Process", _
                           objTDll.FNReadResource("P006", strlang, "MSG"), "")
                    strLclRet(0) = "-1"
                Else
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "E001", "Error", _
                           objTDll.FNReadResource("E001", strlang, "MSG"), "")
                    strLclRet(0) = "0"
                    objtxn.FuncRollbackTransaction(strUnqID)
                End If

            End If
            ' Modify: files a pending record, then updates the row. With a parent id and a fetch
            ' answering "0", it inserts under the parent id and, if that insert answers "-1",
            ' inserts again under StrMnuId; when the fetch answers anything else, or there is no
            ' parent id, it inserts only under StrMnuId.
            If strOPRTN = "MC" Then
                ' Two copies of the same XML: StrChrg goes to the pending record, strChrgXml to
                ' the update.
                StrChrg = objTDll.FnDSToXML(dsRtn)
                strChrgXml = objTDll.FnDSToXML(dsRtn)
                If Not _ParentMnuId = "" Then
                    strLclRet = objUnAuth.FnFetchFrmUnAuth(strUnqID, _ParentMnuId, strScrMnVal, StrOprBrId)
                    If strLclRet(0) = "0" Then
                        strLclRet = objUnAuth.FnInsertUnAuth(strUnqID, _ParentMnuId, strScrMnVal, StrOprBrId, strSlNoFld, strCrtdBy, strBusnsDt, StrChrg)
                        If strLclRet(0) = "-1" Then
                            strLclRet = objUnAuth.FnInsertUnAuth(strUnqID, StrMnuId, strScrMnVal, StrOprBrId, strSlNoFld, strCrtdBy, strBusnsDt, StrChrg)
                            If Not strLclRet(0) = "-1" Then
                                strapstat = "0"
                            End If
                        Else
                            strapstat = "0"
                        End If
                    Else
                        strLclRet = objUnAuth.FnInsertUnAuth(strUnqID, StrMnuId, strScrMnVal, StrOprBrId, strSlNoFld, strCrtdBy, strBusnsDt, StrChrg)
                        If Not strLclRet(0) = "-1" Then
                            strapstat = "0"
                        End If
                    End If
                Else
                    strLclRet = objUnAuth.FnInsertUnAuth(strUnqID, StrMnuId, strScrMnVal, StrOprBrId, strSlNoFld, strCrtdBy, strBusnsDt, StrChrg)
                    If Not strLclRet(0) = "-1" Then
                        strapstat = "0"
                    End If
                End If

                ' Here "-1" from the update is answered as failure: status "0", E001 and a
                ' rollback; any other answer commits and gives status "-1" with P001.
                strLclRet = objDAL.FuncCrd_sUPDSLPLRegister(strChrgXml, strUnqID, strsno)
                If strLclRet(0) = "-1" Then
                    StrRet(0) = "0"
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "E001", "Error", _
                       objTDll.FNReadResource("E001", strlang, "MSG"), "")
                    objtxn.FuncRollbackTransaction(strUnqID)
                Else
                    StrRet(0) = "-1"
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P001", "Process", _
                       objTDll.FNReadResource("P001", strlang, "MSG"), "")
                    objtxn.FuncCommitTransaction(strUnqID)
                End If
                StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg)
                Return StrRet
            ElseIf strOPRTN = "A" Then
                ' Snapshot of the screen data taken before approval and handed to ApproveSLPL.
                strApprvXml = objTDll.FnDSToXML(dsRtn)
                ' A fresh TTUnAuthorized instance serves both the approval check and the clearing
                ' of pending records in this branch.
                Dim objuna1 As New WELNONOFRW.FRW.TTUnAuthorized.TTUnAuthorized
                Dim dsS1 As New DataSet
                Dim stu As New WELNONOFRW.FRW.TTDeveloper.StrManip
                strReturn = objuna1.FnApprove(strUnqID, StrMnuId, strScrMnVal, StrOprBrId, strCrtdBy, strBusnsDt)
                If strReturn(0) = "1" Then
                    ' As with the update, "-1" from ApproveSLPL is answered as failure with E001
                    ' and a rollback; any other answer deletes the pending records for this menu
                    ' and value, adds P003 and commits.
                    strLclRet = objDAL.ApproveSLPL(strUnqID, strScrMnVal, strApprvXml)
                    If strLclRet(0) = "-1" Then
                        StrRet(0) = "0"
                        strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "E001", "Error", _
                        objTDll.FNReadResource("E001", strlang, "MSG"), "")
                        objtxn.FuncRollbackTransaction(strUnqID)
                    Else
                        ' The pending records are deleted before the commit, on the same key as
                        ' the approval write.
                        strLclRet = objuna1.FnDelUnAuthRecs(strUnqID, StrMnuId, strScrMnVal, strlang)
                        StrRet(0) = "-1"
                        strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P003", "Process", objTDll.FNReadResource("P003", strlang, "MSG"), "")
                        objtxn.FuncCommitTransaction(strUnqID)
                    End If
                ElseIf strReturn(0) = "2" Then
                    strmsg = "P014"
                ElseIf strReturn(0) = "3" Then
                    strmsg = "P007"
                ElseIf strReturn(0) = "4" Then
                    strmsg = "V040"
                ElseIf strReturn(0) = "5" Then
                    strmsg = "P008"
                End If
                ' Example: FnApprove answering "3" sets strmsg to P007, StrRet(0) to "0", and
                ' appends P007's resource text with type Process below.
                If strReturn(0) <> "1" Then StrRet(0) = "0"
                If strmsg <> "" Then
                    ' Reads the message text through the local StrManip instance stu, the same
                    ' helper type as objTDll.
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, strmsg, "Process", stu.FNReadResource(strmsg, strlang, "MSG"), "")
                End If
                StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg)
                Return StrRet

            ElseIf strOPRTN = "R" Then
                ' Reject works like approve without the FnApprove check: FnRejectSLPL's "-1" is
                ' answered as failure with E001 and a rollback; any other answer deletes pending
                ' records through objuna, adds P004 and commits.
                strapby = objTDll.FnDSToXML(dsRtn)
                strLclRet = objDAL.FnRejectSLPL(strUnqID, strScrMnVal, strapby)
                If strLclRet(0) = "-1" Then
                    StrRet(0) = "0"
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "E001", "Error", _
                    objTDll.FNReadResource("E001", strlang, "MSG"), "")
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
            ' NC, GC and any unmatched tag end here; for NC and GC slot 0 already holds the mapped
            ' status, and slot 1 is replaced with the reply XML.
            strLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg)
            Return strLclRet
        Catch ex As Exception
            StrCommitFld = "0"
            Throw
        Finally
            ' StrCommitFld is set to "-1" at the start of FnSetToDB and to "0" only by an exception.
            ' This block therefore takes the commit branch on every exit but a rethrown exception,
            ' which rolls back. It then closes the connection keyed by strUnqID.
            If StrCommitFld = "-1" Then
                objtxn.FuncCommitTransaction(strUnqID)
            Else
                objtxn.FuncRollbackTransaction(strUnqID)
            End If
            objtxn.FuncCloseConnection(strUnqID)
        End Try
    End Function
    ''' <summary>
    ''' Reads branch, product and account id from the customer tables of the passed dataset into
    ''' fields, copies a prior failure message from strLclRet(1) into strerrmsg, and folds the rows
    ''' of an error table into strerrmsg and strLclRet. CUS_tCusMst and CUS_tShrAcctMst must both
    ''' have a row 0 or the lookups throw.
    ''' </summary>
    Public Function FnChkChildApproval(ByVal strUnqID As String, ByVal ds As DataSet, ByRef strLclRet As String()) As String()
        Dim dst As DataSet
        Dim j As Integer
        Dim i As Integer
        Dim strPkId As String
        Dim strBusnsDt As String
        Dim strChargeID1 As String()
        Dim MsgParams As String
        Try
            strChargeID1 = New String(2) {}
            strBusnsDt = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evBusnsDt")
            StrBrId = ds.Tables("CUS_tCusMst").Rows(0)("BrID")
            strPrdId = ds.Tables("CUS_tShrAcctMst").Rows(0)("PrdID")
            strPkId = ds.Tables("CUS_tShrAcctMst").Rows(0)("AcctID")
            If strLclRet(0) = "0" Then
                strerrmsg = strLclRet(1)
            End If
            dst = New DataSet
            If strChargeID1(0) = "0" Then
                dst = objTDll.FnXMLToDS(strChargeID1(1), "")
                j = dst.Tables(0).Rows.Count - 1
                ' Each error row supplies ERRORNO for the resource lookup and VALUE for the
                ' placeholder fill; strLclRet(1) is refreshed after every row so it holds all
                ' messages appended so far.
                For i = 0 To j
                    strLclRet(0) = strChargeID1(0)
                    strerrmsg1 = objTDll.FNReadResource(dst.Tables(0).Rows(i).Item("ERRORNO"), strlang, "MSG")
                    MsgParams = WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage.FnAssgnMsgParam(dst.Tables(0).Rows(i).Item("VALUE"), strerrmsg1)
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, dst.Tables(0).Rows(i).Item("ERRORNO"), "ERROR", MsgParams, "")
                    strLclRet(1) = strerrmsg
                Next
            End If
        Catch ex As Exception
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Loads data for the screen by operation tag: M checks the record may be modified and copies
    ''' its stored fields into TBLCONTROL, N gives a new SlNo, U restores a pending record's screen
    ''' data, and V views a record. Most branches reach the shared tail that sets evTaskName and
    ''' returns StrRet; M returns early.
    ''' </summary>
    Public Function FnFetchFrmDB(ByVal strXml As String, Optional ByVal AllowOverride As Boolean = False) As String()
        Dim str As String
        Dim strDate As String
        Dim strStat As String
        Dim strFndRef As String
        Dim strAry() As String
        Dim strPkId As String
        Dim StrRets() As String
        Dim U_Rets() As String
        Dim DRW As DataRow
        Try
            FnAssgnEvToStr(strXml, ColnEntVar, ds)
            objXMLMsg.FuncGetXMLString(strXml, ColnEntVar, dsRtn, strerrmsg, _ScrXmlSchema)
            ' SlNo comes from the first table, while strBusnOprt and StrDispFld come from
            ' TBLCONTROL's SlNo; both tables need a row 0.
            strSlNo = dsRtn.Tables(0).Rows(0)("SlNo")

            strScrMnVal = dsRtn.Tables(0).Rows(0)("SlNo")
            strBusnOprt = dsRtn.Tables("TBLCONTROL").Rows(0)("SlNo")
            strTblName = dsRtn.Tables(0).TableName
            StrDispFld = dsRtn.Tables("TBLCONTROL").Rows(0)("SlNo")
            tranmode1 = objtxn.FuncCreateConnection(strUnqID, strconn)
            If strOPRTN = "M" Then
                objBL.ScrXmlSchema = _ScrXmlSchema
                ' FnWhetherForModifySLPL answering "-1" allows the modify load; any other answer
                ' takes the validation branch below and returns status "0".
                strStat = objDAL.FnWhetherForModifySLPL(strUnqID, strSlNo)
                If strStat = "-1" Then
                    strLclRet = objDAL.FuncCrd_sViewSlplRegister(strUnqID, strSlNo, AllowOverride)
                    If strLclRet(0) = "-1" Then
                        Dim dssh As DataSet
                        dssh = New DataSet
                        dsAdd = New DataSet
                        ' The view answer is XML whose table named table holds the record; the ten
                        ' fields below are copied into TBLCONTROL row 0 so the screen shows the
                        ' stored values.
                        dsAdd = objTDll.FnXMLToDS(strLclRet(1), "")

                        DRW = dsRtn.Tables("TBLCONTROL").Rows(0)
                        dsRtn.Tables("TBLCONTROL").Rows(0).Item("LaReffNo") = dsAdd.Tables("table").Rows(0)("LaReffNo")
                        dsRtn.Tables("TBLCONTROL").Rows(0).Item("Dteofrecpt") = dsAdd.Tables("table").Rows(0)("Dteofrecpt")
                        dsRtn.Tables("TBLCONTROL").Rows(0).Item("Brid") = dsAdd.Tables("table").Rows(0)("Brid")
                        dsRtn.Tables("TBLCONTROL").Rows(0).Item("Name") = dsAdd.Tables("table").Rows(0)("Name")
                        dsRtn.Tables("TBLCONTROL").Rows(0).Item("NoofBorrower") = dsAdd.Tables("table").Rows(0)("NoofBorrower")
                        dsRtn.Tables("TBLCONTROL").Rows(0).Item("Prdid") = dsAdd.Tables("table").Rows(0)("Prdid")
                        dsRtn.Tables("TBLCONTROL").Rows(0).Item("Lnamtreq") = dsAdd.Tables("table").Rows(0)("Lnamtreq")
                        dsRtn.Tables("TBLCONTROL").Rows(0).Item("AmtSanc") = dsAdd.Tables("table").Rows(0)("AmtSanc")
                        dsRtn.Tables("TBLCONTROL").Rows(0).Item("Dteofsanc") = dsAdd.Tables("table").Rows(0)("Dteofsanc")
                        dsRtn.Tables("TBLCONTROL").Rows(0).Item("Remarks") = dsAdd.Tables("table").Rows(0)("Remarks")
                        StrRet(0) = "-1"
                        DRW = Nothing
                    End If
                    ' A "0" view answer returns status "1" with V017 rather than "0"; any other
                    ' answer, including "-1" after the copy, returns "-1".
                    If strLclRet(0) = "0" Then
                        strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "V017", "VALIDATION", objTDll.FNReadResource("V017", strlang, "MSG"), "")
                        strLclRet(0) = "1"
                        strLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg)
                        Return strLclRet
                    End If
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
                ' Only TBLCONTROL's SlNo gets the new number. FnGetAutoNum uses the StrBrId field,
                ' which this method does not set, so it needs StrBrId from an earlier call on this
                ' instance.
                dsRtn.Tables("TBLCONTROL").Rows(0).Item("SlNo") = FnGetAutoNum(strUnqID, "SLPLSLNo")
                StrRet(0) = "-1"
            ElseIf strOPRTN = "U" Then
                ' The pending record id comes from TBLCONTROLDEF's HDU_PK_ID. The XML FnGETUnAuth
                ' returns is parsed twice: the first cell of its first row holds another XML
                ' document, which then replaces dsRtn entirely, so the reply carries that data
                ' rather than the request's.
                strPkId = dsRtn.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID")
                strAry = objUnAuth.FnGETUnAuth(strUnqID, strPkId)
                If strAry(0) = "-1" Then
                    dsRtn = objTTDepr.FnXMLToDS(strAry(1), "")
                    dsRtn = objTTDepr.FnXMLToDS(dsRtn.Tables(0).Rows(0).Item(0), "")
                    StrRet(0) = "-1"
                Else
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "V017", "PROCESS", _
                    objTTDepr.FNReadResource("V017", strlang, "MSG"), "")
                    StrRet(0) = "0"
                End If
            ElseIf strOPRTN = "V" Then
                Dim ds7 As New DataSet
                Dim ds8 As New DataSet
                Dim ds9 As New DataSet
                Dim ds10 As New DataSet
                Dim ds11 As New DataSet
                Dim strChk As String
                ' FnIDCheckSLPL must answer "-1" for the view to run; any other answer returns
                ' status "0" with P019.
                strChk = objDAL.FnIDCheckSLPL(strUnqID, strSlNo)
                If strChk = "0" Then
                    strLclRet(0) = "0"
                End If
                If strChk = "-1" Then
                    ' The view answer is assigned to StrRet itself, so its slot 0 stands as the
                    ' status and only slot 1 is replaced at the tail.
                    StrRet = objDAL.FuncCrd_sViewSlplRegister(strUnqID, strSlNo, AllowOverride)

                    If StrRet(0) = "-1" Then
                        Dim dssh As DataSet
                        Dim dsCh As DataSet
                        dssh = New DataSet
                        dsCh = New DataSet
                        ' ds10 and ds11 are two parses of the same XML; the table test uses one
                        ' and the copy the other. Tables("table") finds a table named "Table"
                        ' because DataSet name lookup falls back to a case-insensitive match.
                        ds10 = objTDll.FnXMLToDS(StrRet(1), "")
                        ds11 = New DataSet
                        ds11 = objTDll.FnXMLToDS(StrRet(1), "")

                        ' With no Table, or no rows in it, dsRtn stays as the request and slot 0
                        ' keeps the view's "-1".
                        If ds10.Tables.Contains("Table") Then
                            If ds10.Tables("Table").Rows.Count > 0 Then
                                dsRtn.Tables("TBLCONTROL").Rows(0).Item("LaReffNo") = ds11.Tables("table").Rows(0)("LaReffNo")
                                dsRtn.Tables("TBLCONTROL").Rows(0).Item("Dteofrecpt") = ds11.Tables("table").Rows(0)("Dteofrecpt")
                                dsRtn.Tables("TBLCONTROL").Rows(0).Item("Brid") = ds11.Tables("table").Rows(0)("Brid")
                                dsRtn.Tables("TBLCONTROL").Rows(0).Item("Name") = ds11.Tables("table").Rows(0)("Name")
                                dsRtn.Tables("TBLCONTROL").Rows(0).Item("NoofBorrower") = ds11.Tables("table").Rows(0)("NoofBorrower")
                                dsRtn.Tables("TBLCONTROL").Rows(0).Item("Prdid") = ds11.Tables("table").Rows(0)("Prdid")
                                dsRtn.Tables("TBLCONTROL").Rows(0).Item("Lnamtreq") = ds11.Tables("table").Rows(0)("Lnamtreq")
                                dsRtn.Tables("TBLCONTROL").Rows(0).Item("AmtSanc") = ds11.Tables("table").Rows(0)("AmtSanc")
                                dsRtn.Tables("TBLCONTROL").Rows(0).Item("Dteofsanc") = ds11.Tables("table").Rows(0)("Dteofsanc")
                                dsRtn.Tables("TBLCONTROL").Rows(0).Item("Remarks") = ds11.Tables("table").Rows(0)("Remarks")
                                StrRet(0) = "-1"
                                If StrRetLcl(0) = "-1" Then
                                    dsRtn = objTDll.FnXMLToDS(StrRetLcl(1), "")
                                End If
                                StrRet(0) = "-1"
                            End If
                        Else

                        End If
                    End If
                Else
                    StrRet(0) = "0"
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P019", "PROCESS", _
                    objTDll.FNReadResource("P019", strlang, "MSG"), "")
                End If
            End If
            ' ChkLstBoxLoad is written into the event collection before serializing, so the reply
            ' carries that task name.
            Call objWELNONOGEN.FnChngEntColValues(ColnEntVar, "evTaskName", "ChkLstBoxLoad")
            StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg)
            Return StrRet
        Catch
            Throw
        Finally
            ' Only closes the connection; no branch of this method commits or rolls back.
            objtxn.FuncCloseConnection(strUnqID)
        End Try
    End Function
    ''' <summary>
    ''' Deletes the record named by SlNo in the first table and clears its pending-authorization
    ''' records. It does not call FnAssgnEvToStr; it reads the event values itself (branch from
    ''' evBrID, plus evLogDt) and builds its own strUnqID and connection string.
    ''' </summary>
    Public Function FnDeleteFrmDB(ByVal strXml As String, Optional ByVal AllowOverride As Boolean = False) As String()
        Dim UnAuthApp As Boolean
        Dim StrSql As String
        Dim strBrnLogDt As String
        Dim StrRet() As String
        Dim StrAcCode As String
        Dim strResult As String
        Dim StrAcctStatTbl As String
        Dim strPkId As String
        Try
            ReDim StrRet(2)
            objXMLMsg.FuncGetXMLString(strXml, ColnEntVar, dsRtn, strerrmsg, _ScrXmlSchema)
            strScrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evScrId")
            strUsrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evUsrId")
            strOPRTN = objBSyGen.FnRtnEntColValue(ColnEntVar, "evOprtnTag")
            StrMnuId = objBSyGen.FnRtnEntColValue(ColnEntVar, "evMnuId")
            strBrnLogDt = objBSyGen.FnRtnEntColValue(ColnEntVar, "evLogDt")
            strLogDtTime = objBSyGen.FnRtnEntColValue(ColnEntVar, "evDateTime")
            StrOprBrId = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBrID")
            strlang = objBSyGen.FnRtnEntColValue(ColnEntVar, "evUsrBrwLang")
            StrBrId = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBrId")
            ' Built without the space removal done in FnAssgnEvToStr; the key only needs to match
            ' this method's own open, commit or rollback, and close.
            strUnqID = strUsrID & StrMnuId & strLogDtTime
            strconn = objBConfg.GetCnStr
            ' Opens a connection without beginning a transaction here; the commit or rollback
            ' below is issued on the same key.
            objtxn.FuncCreateConnection(strUnqID, strconn)

            StrAcctStatTbl = "INT_tAcctMst"
            ' StrAcCode and strSlNo both take SlNo; StrAcCode is the value used to clear pending
            ' records.
            StrAcCode = dsRtn.Tables(0).Rows(0)("SlNo")
            strSlNo = dsRtn.Tables(0).Rows(0)("SlNo")
            strLclRet = objDAL.FnDeleteSLPL(strUnqID, strSlNo, strPkId)

            ' As elsewhere, "-1" from FnDeleteSLPL is answered as failure with E001 and a
            ' rollback; any other answer deletes the pending records, adds P002 and commits.
            If strLclRet(0) = "-1" Then
                StrRet(0) = "0"
                strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "E001", "Error", _
                objTDll.FNReadResource("E001", strlang, "MSG"), "")
                objtxn.FuncRollbackTransaction(strUnqID)
            Else
                strLclRet = objuna.FnDelUnAuthRecs(strUnqID, StrMnuId, StrAcCode, strlang)
                StrRet(0) = "-1"
                strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P002", "Process", _
                objTDll.FNReadResource("P002", strlang, "MSG"), "")
                objtxn.FuncCommitTransaction(strUnqID)
            End If

            StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg)
            Return StrRet

        Catch
            Throw
        Finally
            objtxn.FuncCloseConnection(strUnqID)
        End Try
    End Function
    Private Function FnAssignDescrFlds(ByVal ds As DataSet)
        Dim dsTemp As DataSet
        Dim strAry() As String
        Try
            dsTemp = New DataSet
            If strAry(0) = "-1" Then
                dsTemp = objTheDll.FnXMLToDS(strAry(1), "")
                If Not ds.Tables("FAM_tMasterCreation").Columns.Contains("DBrID") Then
                    ds.Tables("FAM_tMasterCreation").Columns.Add("DBrID")
                    ds.Tables("FAM_tMasterCreation").Columns.Add("DSellerCode")
                End If
                ds.Tables("LON_tInstEnt").Rows(0).Item("DBrID") = dsTemp.Tables(0).Rows(0).Item("BrName")
                ds.Tables("LON_tInstEnt").Rows(0).Item("DSellerCode") = dsTemp.Tables(0).Rows(0).Item("SellerCode")
            End If
        Catch ex As Exception
            Throw
        End Try
    End Function

    Public Function FnRtnListItem(ByVal strPurpose As String, ByVal strxml As String) As String
        Dim strListItem As String
        Try
            Dim strvalue As Collection
            Dim qrycoll As New Collection
            strvalue = New Collection
            Dim dtmen As New DataSet

            ' Parses into the ds field and sets strUnqID and strconn, which the connection call
            ' below needs.
            Call FnAssgnEvToStr(strxml, ColnEntVar, ds)
            objtxn.FuncCreateConnection(strUnqID, strconn)
            If strPurpose = "LCharge" Then
                ' PrdID becomes "Manual" when the value is DBNull or the table has no rows; if the
                ' column is missing, strPrdId keeps what the field held before and the parameter
                ' is still added. The table itself must exist in ds.
                If ds.Tables("CUS_tShrAcctMst").Columns.Contains("PrdID") Then
                    If ds.Tables("CUS_tShrAcctMst").Rows.Count > 0 Then
                        If IsDBNull(ds.Tables("CUS_tShrAcctMst").Rows(0)("PrdID")) Then
                            strPrdId = "Manual"
                        Else
                            strPrdId = ds.Tables("CUS_tShrAcctMst").Rows(0)("PrdID")
                        End If
                    Else
                        strPrdId = "Manual"
                    End If
                End If
                ' Names and values are added in step, so the nth name pairs with the nth value.
                qrycoll.Add("@P_PrdID")
                strvalue.Add(strPrdId)
            End If
            ' FuncInitComp runs on every request before the list query.
            ObjWELNONO.FuncInitComp()
            DsObj = ObjWELNONO.FnRtnListItem(strUnqID, strPurpose, strvalue, qrycoll)
            strListItem = objTDll.FnDSToXML(DsObj)
            Return strListItem
        Catch Ex As Exception
            Throw
        Finally
            objtxn.FuncCloseConnection(strUnqID)
        End Try
    End Function
    ''' <summary>
    ''' Handles a change in the control named by ctrlname and returns strLclRet with the reply XML
    ''' in slot 1. TXTConstCode and TXTPrdID rebuild the control-state table or, on their failure
    ''' path, add a V002 message naming the field by its caption; CBOCustomerType rebuilds the table
    ''' for an individual.
    ''' </summary>
    Public Function FnCallFrmUIEvent(ByVal xmlstr As String, ByVal ctrlname As String, ByVal Eventname As String, Optional ByVal AllowOverride As Boolean = False)
        Try
            Dim RetVal(2) As String
            Dim dsResult As New DataSet
            Dim str As String
            Dim strres As String
            Dim msgkey As String
            Dim msgKey1 As String
            Dim strExtName As String
            Dim DRW As DataRow
            Dim ConstCode As Object
            strLclRet(0) = "-1"
            Call FnAssgnEvToStr(xmlstr, ColnEntVar, ds)
            Call objXMLMsg.FuncGetXMLString(xmlstr, ColnEntVar, dsRtn, strerrmsg, _ScrXmlSchema)
            ' The request must carry rows in CUS_tCusMst and CUS_tShrAcctMst; BrID, PrdID and
            ' ConstCode are read from row 0 before the control is examined.
            StrBrId = dsRtn.Tables("CUS_tCusMst").Rows(0)("BrID")
            strPrdId = dsRtn.Tables("CUS_tShrAcctMst").Rows(0)("PrdID")
            ConstCode = dsRtn.Tables("CUS_tCusMst").Rows(0)("ConstCode")
            tranmode1 = objtxn.FuncCreateConnection(strUnqID, strconn)
            If ConstCode <> "" And ctrlname = "TXTConstCode" Then
                If strLclRet(0) = "-1" Then
                    dsResult = objTDll.FnXMLToDS(strLclRet(1), "")
                    ' ConstType "Individual" maps to "I"; every other value, including an empty
                    ' one, maps to "O", which makes Fntask hide the individual-detail rows.
                    Select Case dsResult.Tables(0).Rows(0)("ConstType")
                        Case "Individual"
                            str = "I"
                        Case Else
                            str = "O"
                    End Select
                    dsRtn.Tables("TBLCONTROL").Rows(0).Item("ConstypeHdn") = dsResult.Tables(0).Rows(0)("ConstType")
                    ' FntaskMember must run before Fntask: it removes and recreates TBLOMTASK, so
                    ' rows written earlier would be lost. A CustomerType other than Member or Non
                    ' Member skips it, and Fntask then appends to the TBLOMTASK table already in
                    ' dsRtn.
                    Select Case (dsRtn.Tables("CUS_tCusMst").Rows(0).Item("CustomerType"))
                        Case "Member"
                            FntaskMember(dsRtn, "Mem")
                        Case "Non Member"
                            FntaskMember(dsRtn, "NonMem")
                    End Select
                    Fntask(dsRtn, "", str)
                Else
                    ' The caption of CUS_tCusMst.ConstCode from _ScrXmlCaption is merged into the
                    ' V002 text by FnAssgnMsgParam, and the result is appended as a VALIDATION
                    ' message.
                    StrtblNm = "CUS_tCusMst"
                    StrFldNm = "ConstCode"
                    StrMsgParam = WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage.FnReadCaption(_ScrXmlCaption, StrtblNm, StrFldNm)
                    strerrmsg1 = objTDll.FNReadResource("V002", strlang, "MSG")
                    msgkey = WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage.FnAssgnMsgParam(StrMsgParam, strerrmsg1)
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "V002", "VALIDATION", msgkey, "")
                    strLclRet(1) = strerrmsg
                    strLclRet(0) = "0"
                End If

            End If
            ' A customer-type change always treats the constitution as individual, passing "I" to
            ' Fntask.
            If ctrlname = "CBOCustomerType" Then
                Select Case (dsRtn.Tables("CUS_tCusMst").Rows(0).Item("CustomerType"))
                    Case "Member"
                        FntaskMember(dsRtn, "Mem")
                    Case "Non Member"
                        FntaskMember(dsRtn, "NonMem")
                End Select
                Fntask(dsRtn, "", "I")
            End If
            ' The product handler runs only when PrdID from CUS_tShrAcctMst is not empty.
            If strPrdId <> "" And ctrlname = "TXTPrdID" Then
                If strLclRet(0) = "-1" Then
                    Dim dtsrepat As DataSet
                    dtsrepat = New DataSet
                    If dtsrepat.Tables.Count > 0 Then
                        dsRtn.Tables("CUS_tShrAcctMst").Rows(0).Item("WhetherRepatriate") = dtsrepat.Tables(0).Rows(0)("HasRepatriate")
                        dsRtn.Tables("TBLCONTROL").Rows(0).Item("ShrType") = dtsrepat.Tables(0).Rows(0)("PrdShrtDesc")
                        Select Case dsRtn.Tables("TBLCONTROL").Rows(0).Item("ConstypeHdn")
                            Case "Individual"
                                str = "I"
                            Case Else
                                str = "O"
                        End Select
                        Select Case (dsRtn.Tables("CUS_tCusMst").Rows(0).Item("CustomerType"))
                            Case "Member"
                                FntaskMember(dsRtn, "Mem")
                            Case "Non Member"
                                FntaskMember(dsRtn, "NonMem")
                        End Select
                        Fntask(dsRtn, "", str)
                    End If
                    If strChargeID(0) = -1 Then
                        dsChrgTmp = objTDll.FnXMLToDS(strChargeID(1), "")
                        ' Charge ids are appended to ChargeId in CUS_tAcctCharges row 0, with "|"
                        ' after each one but the last; for ids C1, C2 and C3 the column gains
                        ' "C1|C2|C3" after its existing content. The loop index is the inti field.
                        For inti = 0 To dsChrgTmp.Tables(0).Rows.Count - 1
                            If dsChrgTmp.Tables(0).Rows.Count - 1 = inti Or dsChrgTmp.Tables(0).Rows.Count = 1 Then
                                DRW = dsRtn.Tables("CUS_tAcctCharges").Rows(0)
                                DRW("ChargeId") += dsChrgTmp.Tables(0).Rows(inti).Item("ChargeID")
                            Else
                                DRW = dsRtn.Tables("CUS_tAcctCharges").Rows(0)
                                DRW("ChargeId") += dsChrgTmp.Tables(0).Rows(inti).Item("ChargeID") + "|"
                            End If
                        Next
                    End If
                    strLclRet(0) = "-1"
                Else
                    StrtblNm = "CUS_tShrAcctMst"
                    StrFldNm = "PrdID"
                    StrMsgParam = WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage.FnReadCaption(_ScrXmlCaption, StrtblNm, StrFldNm)
                    strerrmsg1 = objTDll.FNReadResource("V002", strlang, "MSG")
                    msgKey1 = WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage.FnAssgnMsgParam(StrMsgParam, strerrmsg1)
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "V002", "VALIDATION", msgKey1, "")
                    strLclRet(1) = strerrmsg
                    strLclRet(0) = "0"
                End If
            End If
            ' Slot 1 is overwritten with the reply XML here, replacing message text the branches
            ' above stored in it; the messages still travel inside the XML through strerrmsg.
            strLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg)
            Return strLclRet
        Catch ex As Exception
            Throw
        Finally
            objtxn.FuncCloseConnection(strUnqID)
        End Try
    End Function

    ''' <summary>
    ''' Appends one TBLOMTASK row per control for seventeen individual-detail controls. Modes U and
    ''' H count as read-only; AM first adds TXTConstCode and TXTPrdID as enabled, visible and
    ''' read-only. ds is a reference, so the rows land in the caller's dataset.
    ''' </summary>
    Public Function Fntask(ByVal ds As DataSet, Optional ByVal strmode As String = "", Optional ByVal strCons As String = "I") As DataSet
        Try
            Dim blnTrnEnable As Boolean = False
            If strmode = "U" Then
                strmode = "ReadOnly"
            End If
            If strmode = "H" Then
                strmode = "ReadOnly"
            End If
            If strmode = "AM" Then
                FnTaskGroup(ds, "TXTConstCode", "y", "y", "y", "n", "n", Nothing, True)
                FnTaskGroup(ds, "TXTPrdID", "y", "y", "y", "n", "n", Nothing, True)
            End If

            ' Outside read-only, "I" enables and shows the controls and any other strCons hides
            ' them and their rows; in read-only mode "I" shows them locked and any other value
            ' locks them and hides their rows. Example: mode "H" with "O" writes ENABLE n, VISIBLE
            ' n, READONLY y, ROWHIDE y, CLEARCTL n for each.
            If strmode <> "ReadOnly" Then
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
    ''' Rebuilds TBLOMTASK with the seven string columns the screen reads, then appends rows for the
    ''' account and repatriation controls by customer type. Mem shows them, NonMem hides eleven of
    ''' them with ROWHIDE y, and any other strCusType adds no control rows. The callers in this
    ''' class pass no strmode, so they take the editable branch.
    ''' </summary>
    Public Function FntaskMember(ByVal ds As DataSet, Optional ByVal strCusType As String = "", Optional ByVal strmode As String = "") As DataSet
        Try
            Dim blnTrnEnable As Boolean = False
            Dim NewDRw As DataColumnCollection
            Dim DRW As DataRow
            Dim strMemdet As String
            ' Tables.Remove by name throws ArgumentException when the table is absent, so ds must
            ' already contain TBLOMTASK.
            ds.Tables.Remove("TBLOMTASK")
            ds.Tables.Add("TBLOMTASK")
            ' This row is added before the columns exist; FnTaskGroup calls with IsNewDataRow True
            ' always add a row after it, so it stays without a control id.
            DRW = ds.Tables("TBLOMTASK").NewRow()
            ds.Tables("TBLOMTASK").Rows.Add(DRW)
            NewDRw = ds.Tables("TBLOMTASK").Columns
            With NewDRw
                .Add("CTLID", Type.GetType("System.String"))
                .Add("ENABLE", Type.GetType("System.String"))
                .Add("VISIBLE", Type.GetType("System.String"))
                .Add("READONLY", Type.GetType("System.String"))
                .Add("ROWHIDE", Type.GetType("System.String"))
                .Add("CLEARCTL", Type.GetType("System.String"))
                .Add("FOCUSTOCTRL", Type.GetType("System.String"))
            End With
            strMemdet = ""
            If strCusType = "Mem" Then
                strMemdet = "ShowMemDet"
            ElseIf strCusType = "NonMem" Then
                strMemdet = "HideMemDet"
            Else
                strMemdet = ""
            End If
            If strmode = "U" Then
                strmode = "ReadOnly"
            End If
            If strmode = "H" Then
                strmode = "ReadOnly"
            End If
            If strMemdet = "ShowMemDet" Then
                If strmode = "ReadOnly" Then
                    FnTaskGroup(ds, "TXTAltID", "n", "y", "n", "n", "n", Nothing, True)
                    FnTaskGroup(ds, "TXTPrdID", "n", "y", "n", "n", "n", Nothing, True)
                    FnTaskGroup(ds, "LBLAcctID", "n", "y", "y", "n", "n", Nothing, True)
                    FnTaskGroup(ds, "CBOWhetherRepatriate", "n", "y", "y", "n", "n", Nothing, True)
                    FnTaskGroup(ds, "CBOAcctCyID", "n", "y", "n", "n", "n", Nothing, True)
                    FnTaskGroup(ds, "CKLChargeId", "n", "y", "n", "n", "n", Nothing, True)
                    ' Repatriation controls follow WhetherRepatriate in CUS_tShrAcctMst row 0:
                    ' exactly "Yes" shows them, and any other string, such as "No", hides their
                    ' rows.
                    If ds.Tables("CUS_tShrAcctMst").Rows(0)("WhetherRepatriate") = "Yes" Then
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
                    ' Same controls as the read-only block, but with ENABLE y so they can be
                    ' edited.
                    FnTaskGroup(ds, "TXTAltID", "y", "y", "n", "n", "n", Nothing, True)
                    FnTaskGroup(ds, "TXTPrdID", "y", "y", "n", "n", "n", Nothing, True)
                    FnTaskGroup(ds, "LBLAcctID", "y", "y", "y", "n", "n", Nothing, True)
                    FnTaskGroup(ds, "CBOWhetherRepatriate", "y", "y", "y", "n", "n", Nothing, True)
                    FnTaskGroup(ds, "CBOAcctCyID", "y", "y", "n", "n", "n", Nothing, True)
                    FnTaskGroup(ds, "CKLChargeId", "y", "y", "n", "n", "n", Nothing, True)
                    If ds.Tables("CUS_tShrAcctMst").Rows(0)("WhetherRepatriate") = "Yes" Then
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
            ElseIf strMemdet = "HideMemDet" Then
                ' HideMemDet takes no account of strmode or WhetherRepatriate.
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

        Catch ex As Exception
            Throw
        End Try
    End Function

    Public Property ScrXmlSchema() As String
        Get
            Return _ScrXmlSchema
        End Get
        Set(ByVal value As String)
            _ScrXmlSchema = value
        End Set
    End Property
    Public Property ScrXmlCaption() As String
        Get
            Return _ScrXmlCaption
        End Get
        Set(ByVal value As String)
            _ScrXmlCaption = value
        End Set
    End Property

    ''' <summary>
    ''' Returns the next number for a sequence purpose as the Value of the first row in the
    ''' generator's XML answer. When GetCurrentValue answers an empty string, the sequence is
    ''' initialized first and the first value is taken with strPrefx and strSuffx; otherwise the
    ''' next value is taken for strlocation, and the prefix and suffix are not passed.
    ''' </summary>
    Public Function FnSeqNoGen(ByVal strUnqID As String, ByVal Purpose As String, ByVal strlocation As String, Optional ByVal strPrefx As String = "", Optional ByVal strSuffx As String = "") As String
        Dim dsCurr As String
        Dim str As String
        Try
            With objseq
                dsCurr = .GetCurrentValue(strUnqID, Purpose, "")
                If dsCurr = "" Then
                    .InitializeSeqProperties(strUnqID, Purpose, 1, 1, "", "", 1, "", "", "", "", 0)
                    str = .GetNextValue(strUnqID, Purpose, strPrefx, strSuffx, "")
                    Return (objTDll.FnXMLToDS(str, "").Tables(0).Rows(0).Item("Value"))
                Else
                    str = .GetNextValue(strUnqID, Purpose, strlocation)
                    Return (objTDll.FnXMLToDS(str, "").Tables(0).Rows(0).Item("Value"))
                End If
            End With
        Catch
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Writes one control's state into TBLOMTASK: CTLID, the ENABLE, VISIBLE, READONLY, ROWHIDE and
    ''' CLEARCTL flags, and FOCUSTOCTRL. With IsNewDataRow False it overwrites the last row, and
    ''' with no rows the index is -1 and the write throws; with True it adds a row past the last, so
    ''' a table with 1 row gets the write in new row 1. String flags such as "y" convert to their
    ''' first character.
    ''' </summary>
    Public Function FnTaskGroup(ByRef dsTask As DataSet, ByVal CtlID As String, _
                         Optional ByVal yRnEnable As Char = Nothing, _
                         Optional ByVal yRnVisible As Char = Nothing, _
                         Optional ByVal yRnReadOnly As Char = Nothing, _
                         Optional ByVal yRnRowHide As Char = Nothing, _
                         Optional ByVal yRnClearCtl As Char = Nothing, _
                         Optional ByVal FocusToCtlID As String = Nothing, _
                         Optional ByVal IsNewDataRow As Boolean = False)

        Try
            Dim DRIndex As Integer = dsTask.Tables("TBLOMTASK").Rows.Count - 1
            If IsNewDataRow Then
                DRIndex += 1
                If dsTask.Tables("TBLOMTASK").Rows.Count <= DRIndex Then
                    Dim NewDRw As DataRow
                    NewDRw = dsTask.Tables("TBLOMTASK").NewRow()
                    dsTask.Tables("TBLOMTASK").Rows.Add(NewDRw)
                End If
            End If
            dsTask.Tables("TBLOMTASK").Rows(DRIndex)("CTLID") = CtlID
            ' An omitted Char flag is Nothing, the null character, and is written as an empty
            ' string rather than a flag.
            If Not (yRnEnable = Nothing) Then
                dsTask.Tables("TBLOMTASK").Rows(DRIndex)("ENABLE") = yRnEnable
            Else
                dsTask.Tables("TBLOMTASK").Rows(DRIndex)("ENABLE") = ""
            End If
            If Not (yRnVisible = Nothing) Then
                dsTask.Tables("TBLOMTASK").Rows(DRIndex)("VISIBLE") = yRnVisible
            Else
                dsTask.Tables("TBLOMTASK").Rows(DRIndex)("VISIBLE") = ""
            End If
            If Not (yRnReadOnly = Nothing) Then
                dsTask.Tables("TBLOMTASK").Rows(DRIndex)("READONLY") = yRnReadOnly
            Else
                dsTask.Tables("TBLOMTASK").Rows(DRIndex)("READONLY") = ""
            End If
            If Not (yRnRowHide = Nothing) Then
                dsTask.Tables("TBLOMTASK").Rows(DRIndex)("ROWHIDE") = yRnRowHide
            Else
                dsTask.Tables("TBLOMTASK").Rows(DRIndex)("ROWHIDE") = ""
            End If
            If Not (yRnClearCtl = Nothing) Then
                dsTask.Tables("TBLOMTASK").Rows(DRIndex)("CLEARCTL") = yRnClearCtl
            Else
                dsTask.Tables("TBLOMTASK").Rows(DRIndex)("CLEARCTL") = ""
            End If
            ' A String compared with Nothing equals "", so both an omitted and an empty
            ' FocusToCtlID write an empty FOCUSTOCTRL.
            If (FocusToCtlID <> Nothing) Then
                dsTask.Tables("TBLOMTASK").Rows(DRIndex)("FOCUSTOCTRL") = FocusToCtlID
            Else
                dsTask.Tables("TBLOMTASK").Rows(DRIndex)("FOCUSTOCTRL") = ""
            End If
        Catch
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Takes the next value for a purpose and branch, then offers it back through SetNextValue;
    ''' when that answer's Changed column is anything but "0", its Value is used instead. When the
    ''' first answer has no table or no rows the function ends without a Return and the caller gets
    ''' Nothing.
    ''' </summary>
    Private Function FnSetAutoNum(ByVal strUnqID As String, ByVal strPurpose As String, ByVal strBrID As String)
        Dim ds As DataSet
        Dim ds2 As DataSet
        Try
            ds = New DataSet
            ds2 = New DataSet
            Dim strBox As String
            With objseq
                ds = objTDll.FnXMLToDS(.GetNextValue(strUnqID, strPurpose, strBrID), "")
                If ds.Tables.Count > 0 Then
                    If ds.Tables(0).Rows.Count > 0 Then
                        strBox = ds.Tables(0).Rows(0).Item("Value")
                        ds2 = objTDll.FnXMLToDS(.SetNextValue(strUnqID, strBox, strPurpose, "", strBrID), "")
                        ' Example: next value "17" with an answer of Changed "1" and Value "18"
                        ' returns "18"; with Changed "0" it returns "17".
                        If ds2.Tables(0).Rows(0).Item("Changed") <> "0" Then
                            strBox = ds2.Tables(0).Rows(0).Item("Value")
                        End If
                        Return strBox
                    End If
                End If
            End With
        Catch
            Throw
        Finally
        End Try
    End Function
    ''' <summary>
    ''' Reads the next value for a purpose under the StrBrId field and returns it, without the
    ''' SetNextValue step of FnSetAutoNum. The answer must have at least one table; with zero rows
    ''' the caller gets Nothing.
    ''' </summary>
    Private Function FnGetAutoNum(ByVal strUnqID As String, ByVal strPurpose As String)
        Dim ds As DataSet
        Dim ds2 As DataSet
        Try
            ds = New DataSet
            ds2 = New DataSet
            Dim strBox As String
            With objseq
                ds = objTDll.FnXMLToDS(.GetNextValue(strUnqID, strPurpose, StrBrId), "")
                If ds.Tables(0).Rows.Count > 0 Then
                    strBox = ds.Tables(0).Rows(0).Item("Value")
                    Return strBox
                End If
            End With
        Catch
            Throw
        Finally

        End Try
    End Function
    ''' <summary>
    ''' Adds audit and approval columns to the ITEMDET table of strAddsXml and returns it as
    ''' attribute-format XML. For NC and GC, FnChkApprv answering "0" marks the item approved by
    ''' "Auto"; any other answer leaves it unapproved and sends it to edit. MC records only modifier
    ''' and date; A marks it approved either way, adding approver and date only in the "0" case.
    ''' Every tag gets CRTDBY and CRTDDT.
    ''' </summary>
    Private Function FnAssignAddsToDS(ByVal Purp As String, ByVal KeyFldID As String, ByVal SubID As String, ByVal strAddsXml As String, ByVal AccessdDt As String, ByVal AccessdBy As String, ByVal Oprtn As String) As String
        Dim ds As DataSet
        Dim strAry() As String
        Dim strRet As String
        Try
            ds = New DataSet
            Dim tbl As New DataTable
            strAry = New String(2) {}
            ds = objTDll.FnXMLToDS(strAddsXml, "")

            ' Example: NC with FnChkApprv answering "1" adds LSTAPPRVDBY, LSTAPPRVDDT and REJECT
            ' as empty columns, since an empty value adds a column without writing rows, and sets
            ' APPROVE N and SENDTOEDIT Y.
            If Oprtn = "NC" Or Oprtn = "GC" Then
                ' Uses the strUnqID and StrMnuId fields, so they must already hold this request's
                ' values.
                strAry = objuna.FnChkApprv(strUnqID, StrMnuId)
                If strAry(0) = "0" Then
                    FnAssignToDS(ds, "LSTAPPRVDBY", "Auto", "ITEMDET")
                    FnAssignToDS(ds, "LSTAPPRVDDT", AccessdDt, "ITEMDET")
                    FnAssignToDS(ds, "APPROVE", "Y", "ITEMDET")
                    FnAssignToDS(ds, "REJECT", "N", "ITEMDET")
                    FnAssignToDS(ds, "SENDTOEDIT", "N", "ITEMDET")
                Else
                    FnAssignToDS(ds, "LSTAPPRVDBY", "", "ITEMDET")
                    FnAssignToDS(ds, "LSTAPPRVDDT", "", "ITEMDET")
                    FnAssignToDS(ds, "APPROVE", "N", "ITEMDET")
                    FnAssignToDS(ds, "REJECT", "", "ITEMDET")
                    FnAssignToDS(ds, "SENDTOEDIT", "Y", "ITEMDET")
                End If
                FnAssignToDS(ds, "PURPOSE", Purp, "ITEMDET")
                FnAssignToDS(ds, "ID", KeyFldID, "ITEMDET")
                FnAssignToDS(ds, "SUBID", SubID, "ITEMDET")
            ElseIf Oprtn = "MC" Then
                FnAssignToDS(ds, "LSTMODBY", AccessdBy, "ITEMDET")
                FnAssignToDS(ds, "LSTMODDT", AccessdDt, "ITEMDET")
            ElseIf Oprtn = "A" Then
                strAry = objuna.FnChkApprv(strUnqID, StrMnuId)
                If strAry(0) = "0" Then
                    FnAssignToDS(ds, "LSTAPPRVDBY", "Auto", "ITEMDET")
                    FnAssignToDS(ds, "LSTAPPRVDDT", AccessdDt, "ITEMDET")
                    FnAssignToDS(ds, "APPROVE", "Y", "ITEMDET")
                    FnAssignToDS(ds, "REJECT", "N", "ITEMDET")
                    FnAssignToDS(ds, "SENDTOEDIT", "N", "ITEMDET")
                Else
                    FnAssignToDS(ds, "APPROVE", "Y", "ITEMDET")
                    FnAssignToDS(ds, "REJECT", "N", "ITEMDET")
                    FnAssignToDS(ds, "SENDTOEDIT", "N", "ITEMDET")
                End If
                FnAssignToDS(ds, "PURPOSE", Purp, "ITEMDET")
                FnAssignToDS(ds, "ID", KeyFldID, "ITEMDET")
                FnAssignToDS(ds, "SUBID", SubID, "ITEMDET")
            End If
            FnAssignToDS(ds, "CRTDBY", AccessdBy, "ITEMDET")
            FnAssignToDS(ds, "CRTDDT", AccessdDt, "ITEMDET")
            strRet = objTDll.FnXMLInAttrFrmt(ds)
            Return strRet
        Catch
            Throw
        End Try
    End Function

    ''' <summary>
    ''' When the column is missing, adds ItmName as a string column to table TblNumber and writes
    ''' ItmVal into each existing row; an empty ItmVal adds the column but writes nothing. TblNumber
    ''' is a String, so it is looked up as a table name; callers here pass ITEMDET.
    ''' </summary>
    Private Function FnAssignToDS(ByRef DSet As DataSet, ByVal ItmName As String, ByVal ItmVal As String, Optional ByVal TblNumber As String = "0")
        Try
            Dim i As Integer
            If Not DSet.Tables(TblNumber).Columns.Contains(ItmName) Then
                DSet.Tables(TblNumber).Columns.Add(ItmName, Type.GetType("System.String"))
                For i = 0 To DSet.Tables(TblNumber).Rows.Count - 1
                    If ItmVal <> "" Then
                        DSet.Tables(TblNumber).Rows(i).Item(ItmName) = ItmVal.ToString
                    End If
                Next
            Else
                If ItmVal <> "" Then
                    DSet.Tables(TblNumber).Rows(inti).Item(ItmName) = ItmVal.ToString
                End If
            End If
        Catch ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Adds the column to the first table and sets it in row 0 only; Columns.Add throws
    ''' DuplicateNameException when the column exists, so each name can be added once per dataset,
    ''' and row 0 must exist.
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
    ''' Finds the column by scanning names and adds it if missing, then writes the value into every
    ''' row whether or not the column was new; with three rows and "Y" all three get "Y", and an
    ''' empty value leaves them unchanged. StrTblNum is looked up as a table name.
    ''' </summary>
    Private Function FnAssignToDSApp(ByRef DSet As DataSet, ByVal strItmName As String, ByVal strItmVal As String, Optional ByVal StrTblNum As String = "0")
        Dim blnColumnFound As Boolean = False
        Dim i As Integer
        Try
            For i = 0 To DSet.Tables(StrTblNum).Columns.Count - 1
                If DSet.Tables(StrTblNum).Columns.Item(i).ColumnName = strItmName Then
                    blnColumnFound = True
                    Exit For
                End If
            Next
            If Not blnColumnFound Then
                DSet.Tables(StrTblNum).Columns.Add(strItmName, Type.GetType("System.String"))
            End If
            For i = 0 To DSet.Tables(StrTblNum).Rows.Count - 1
                If strItmVal <> "" Then
                    DSet.Tables(StrTblNum).Rows(i).Item(strItmName) = strItmVal.ToString
                End If
            Next
        Catch
            Throw
        Finally
        End Try
    End Function
End Class
End Namespace
