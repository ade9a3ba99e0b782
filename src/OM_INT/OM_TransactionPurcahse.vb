Namespace OM_INT
Public Class OM_TransactionPurcahse

    ''' <summary>
    ''' Collaborators are created once per instance. Several fields share a type: objTDll, objTheDll
    ''' and objTTDepr are all StrManip; objuna and objUnAuth are both TTUnAuthorized; objWELNONOGEN,
    ''' objBSGen and objBSyGen are all clsWELNONOGEN. Each method reaches these services through
    ''' whichever of the fields it names.
    ''' </summary>
    Dim objBbkConfig As New WELNONOFRW.FRW.CBS_Config.CBS_Config
    Dim objBL As New WELNONO.INTACCTS.BL.BL_AcctTransaction
    Dim objdraft As New WELNONOFRW.FRW.TTDraft.DAL_Draft
    Dim objDAL As New WELNONO.DAL_INTACCTS.OM_TransactionPurcahse
    Dim ObjWELNONO As New DAL_WELNONO.clsWELNONO
    Dim objTDll As New WELNONOFRW.FRW.TTDeveloper.StrManip
    Dim objTheDll As New WELNONOFRW.FRW.TTDeveloper.StrManip
    Dim objWELNONOGEN As New WELNONO.WELNONOGEN.clsWELNONOGEN
    Dim objXMLMsg As New WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage
    ''' <summary>
    ''' Connection and transaction service keyed by strUnqID. Every public database method opens a
    ''' connection under that key and closes it in Finally. The key must therefore already be set
    ''' before any objtxn call, by FnAssgnEvToStr or by FnDeleteFrmDB's own key building.
    ''' </summary>
    Dim objtxn As New TTDataAccess.FRW.TTDataAccess.DAComCon
    Dim objsys As New DAL_WELNONO.clsWELNONO
    ''' <summary>
    ''' Sequence service shared by FnSeqNoGen, FnSetAutoNum and FnGetAutoNum. All three read its
    ''' results as XML whose first table's first row carries a "Value" column.
    ''' </summary>
    Dim objseq As New WELNONOFRW.FRW.TTSeqCreator.DAComCon_SeqCreator
    Dim objuna As New WELNONOFRW.FRW.TTUnAuthorized.TTUnAuthorized
    Dim objBSGen As New WELNONO.WELNONOGEN.clsWELNONOGEN
    Private objadd As New DAL_TransactionEnquiry
    Private objBSyGen As New WELNONO.WELNONOGEN.clsWELNONOGEN
    Private objUnAuth As New WELNONOFRW.FRW.TTUnAuthorized.TTUnAuthorized
    Private objBConfg As New WELNONOFRW.FRW.CBS_Config.CBS_Config
    Private objTTDepr As New WELNONOFRW.FRW.TTDeveloper.StrManip

    ''' <summary>
    ''' Environment values parsed from the request XML by objXMLMsg.FuncGetXMLString and read back
    ''' with FnRtnEntColValue. It is a field shared across calls, so each public method parses its
    ''' request again before reading any ev* value.
    ''' </summary>
    Private ColnEntVar() As Collection '''''Collection for getting Entry Values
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
    ''' <summary>
    ''' The screen schema, caption and parent properties are plain getters and setters over the
    ''' backing fields declared further down.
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
    ''' _ParentMnuId is also overwritten inside FnSetToDB with the request's evScrId value. Whatever
    ''' a caller assigns through ParentMnuId is therefore replaced on every save.
    ''' </summary>
    Private _ParentMnuId, _ScrXmlSchema, _ParentXML, strScrChangXML As String
    Private _ScrXmlCaption, _ParentScrId As String
    ''' <summary>
    ''' Passed to every FuncGetXMLString call and copied into objBL in FnFetchFrmDB. It must be
    ''' assigned before any request is parsed.
    ''' </summary>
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
    ''' dsRtn is the working dataset. It is parsed from each request and serialized back as each
    ''' response. Because it is a field, a method that adds tables or replaces it (FnFetchFrmDB's
    ''' "M", "V" and "U" branches) leaves that state on the instance until the next parse.
    ''' </summary>
    Private dsRtn, dsBy, ds, DsSel, dss, dsOM, dsdraft, dsChrgTmp, dsnew, DsObj As New DataSet
    Private dsAddRef, dsAdd, dsDesc, dssnew, dssupd, dsreturn As New DataSet
    Private DRW, dradd As DataRow
    ''' <summary>
    ''' Each array is declared with upper bound 2, giving three slots. Throughout this class slot 0
    ''' carries a status code and slot 1 carries response or result XML.
    ''' </summary>
    Private StrRet(2), StrUnRet(2), StrAddRet(2), StrRetLcl(2), strChargeID(2), Ret(2), RetDesc(2), strLclRet(2), strAppRet(2) As String
    Private strCrtdBy, StrMnuId, strerrmsg1 As String
    Private inti, IntVald As Integer
    Private SelectedItems, StrChrgId, strapprove As String
    Private strPKID, StrBrId, strSlNo, strchecksum, StrCommitFld As String
    Private stradd, strCrtdDtTime As String
    Private strerrmsg, strlang, strTblName As String, StrSelChkLstItems() As String
    Private strOPRTN, strUnqID, strScrMnVal, strMsgID, StrFldNm, StrtblNm, mode As String
    Private strconn, strPrdId, StrDispFld, strSellerCode, strScrMVal, StrMsgParam As String
    Private strscreenxml, stropbrid, StrOprBrId As String
    Dim strtxnflag, strScrID As String
    Dim tranmode1, tranmode2 As Boolean
    ''' <summary>
    ''' Parses the request twice: once into a local DETAIL dataset through FnAssgnEvToStr, which
    ''' loads environment fields such as the connection string and strUnqID, and once into dsRtn. It
    ''' then stamps the operator branch into TBLCONTROL and answers with status "-1" plus the
    ''' rebuilt XML. TBLCONTROL must have a first row and an OprBrID column, or the assignment
    ''' throws.
    ''' </summary>
    Public Function FnInitPage(ByVal strXml As String, Optional ByVal AllowOverride As Boolean = False) As String()
        Try
            Dim DSET As New DataSet
            ' This local StrRet shadows the class field, so nothing from this call leaks into
            ' later calls through StrRet.
            Dim StrRet(2) As String
            DSET.DataSetName = "DETAIL"
            FnAssgnEvToStr(strXml, ColnEntVar, DSET)
            objXMLMsg.FuncGetXMLString(strXml, ColnEntVar, dsRtn, strerrmsg, _ScrXmlSchema)
            dsRtn.Tables("TBLCONTROL").Rows(0).Item("OprBrID") = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evBrId")
            StrRet(0) = "-1"
            StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg)
            Return StrRet
        Catch ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Loads the request into DS and ColnEntVar, then caches the connection string and the user,
    ''' menu, time, language, operation tag, branch and screen values into fields. Every other
    ''' method reads those fields, so this must run before any of them touch the database.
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
            ' Builds the connection key from user id, menu id and request time, with all spaces
            ' then removed. For example, user "ab", menu "m 9" and time "12 34" give "abm 912 34",
            ' which becomes "abm91234". FnDeleteFrmDB builds the same three-part key itself
            ' without the space removal.
            strUnqID = strCrtdBy & StrMnuId & strCrtdDtTime
            strUnqID = Replace(strUnqID, " ", "")
        Catch ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Saves a purchase according to strOPRTN: "NC"/"GC" validates and inserts, "MC" validates and
    ''' modifies, "A" approves, and "R" rejects. Branches commit or roll back explicitly, and
    ''' Finally then issues its own commit or rollback from StrCommitFld and closes the connection.
    ''' StrCommitFld starts at "-1" and is set to "0" only when an exception escapes, so an
    ''' exception always ends in a rollback from Finally.
    ''' </summary>
    Public Function FnSetToDB(ByVal strXml As String, ByVal AllowOverride As String) As String()
        Try
            Dim dvsl, dls As New DataSet, strValu, strPrevValue, strValueOfPurp As String
            Dim strLogDt, strApprBy, strApprDt, stred As String
            Dim strSerRegSrNo, strOprnId, strNarration, strCmd, StrId, strSubId, strFTDrCr, StrTDBrID As String
            Dim intRecCnt, strFTTxnId, strSer, down, chkvalidauth As String
            Dim strApplyPurp, strConsPurp, strDispFldVal, strColspan, strAcctForSer, strFinCol, strFinValue As String
            Dim StrMnuVal() As String, strSeqNme, strTxnId As String
            Dim StrUnRet(2) As String
            Dim DsSer, dsAuth As New DataSet : Dim strDrAcctId, strCrAcctId As String
            Dim MstargetDs, budgetDs, vstrSerTxn, chksamld, ReqDs, strBudgetCode, strBudgtPeriodCode As String
            Dim DrID, CrID, strXP, strLC, strStatus, D_date, strRegSrNo, tmpStr As String
            Dim strParam, UBound1 As String : Dim StrParamValue() As String
            Dim strTraade As String
            Dim strgenXml, strAuth, strclid, strcustId, strChqLeaves, strDflag As String
            Dim Dsstt, wstrTagValue, strApprXmlMsg, strzero As String

            strzero = "0"
            StrCommitFld = "-1"
            ' Must come first: it sets strUnqID, strOPRTN, strconn and the user and language
            ' fields that every later step uses.
            FnAssgnEvToStr(strXml, ColnEntVar, ds)
            objXMLMsg.FuncGetXMLString(strXml, ColnEntVar, dsRtn, strerrmsg, _ScrXmlSchema)
            ' The first row of TBLCONTROLDEF and of the first table must exist, and those tables
            ' need HDU_PK_ID and InvoiceNo columns, or these reads throw before any connection is
            ' opened.
            strPKID = dsRtn.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID")
            ' The invoice number from the first table becomes strScrMnVal, the key under which
            ' this record is stored in, fetched from and deleted from the unauthorized queue.
            strScrMnVal = dsRtn.Tables(0).Rows(0).Item("InvoiceNo")
            strTblName = dsRtn.Tables(0).TableName
            StrDispFld = dsRtn.Tables("TBLCONTROL").Rows(0).Item("InvoiceNo")
            strDispFldVal = dsRtn.Tables("TBLCONTROL").Rows(0).Item("InvoiceNo")


            ' _ParentMnuId takes the screen id, so the parent-menu checks below only run when the
            ' request carries a non-empty evScrId.
            _ParentMnuId = objBSyGen.FnRtnEntColValue(ColnEntVar, "evScrId")
            StrId = dsRtn.Tables(0).Rows(0).Item("InvoiceNo")

            strApprDt = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBusnsDt")
            strApprBy = objBSyGen.FnRtnEntColValue(ColnEntVar, "evUsrId")
            strCrtdBy = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evUsrId")
            ' Opens a connection under strUnqID. Only the "NC"/"GC" branch below begins a
            ' transaction explicitly; the other branches commit or roll back on the same key.
            tranmode1 = objtxn.FuncCreateConnection(strUnqID, strconn)
            If strOPRTN = "NC" Or strOPRTN = "GC" Then
                tranmode2 = objtxn.FuncBeginTransaction(strUnqID, 4096)
                ' The whole of dsRtn, with every table, is serialized and sent to the stock
                ' validation and later to the insert.
                strgenXml = objTDll.FnDSToXML(dsRtn)
                strLclRet = objDAL.FunSTAT_sPurchaseValidation(strgenXml, strUnqID)
                ' A "-1" status from the validation call means it returned a result XML. The first
                ' cell of that result's first table decides whether the save may go on.
                If strLclRet(0) = "-1" Then
                    Dim strvalue, invno, rec As String : Dim dss, ds1 As New DataSet
                    DsSel = objTDll.FnXMLToDS(strLclRet(1), "")
                    ' A first cell of "-1" lets the insert proceed. Any other value takes the else
                    ' branch, which reports the RCBNO found in column 1 of that same row.
                    If DsSel.Tables(0).Rows(0).Item(0) = "-1" Then
                        If _ParentMnuId <> "" Then
                            '''Check if the Screen is Unauthorised                
                            Ret = objuna.FnFetchFrmUnAuth(strUnqID, _ParentMnuId, strScrMnVal, StrOprBrId)
                            If Ret(0) = "0" Then
                                '''Insert into unauth table,when no record is found in unauth 
                                Ret = objuna.FnInsertUnAuth(strUnqID, _ParentMnuId, strScrMnVal, StrOprBrId, StrDispFld, strApprBy, strApprDt, strgenXml)
                            End If
                        End If
                        strFTTxnId = "Y"
                        ' The insert receives the same XML that was validated above.
                        strLclRet = objDAL.FunINT_sInsPurcahseTransaction(strgenXml, strUnqID)

                        ' For this insert a "-1" status is handled as the failure case: an E001
                        ' message is added, the returned status becomes "0" and the transaction is
                        ' rolled back.
                        If strLclRet(0) = "-1" Then
                            strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "E001", "ERROR", objTDll.FNReadResource("E001", strlang, "MSG"), "")
                            strLclRet(0) = "0"
                            objtxn.FuncRollbackTransaction(strUnqID)
                        Else
                            ' Success path. It reports P006, returns status "-1", and queues the
                            ' record under the screen's own menu id with the raw request XML.
                            strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P006", "Process", objTDll.FNReadResource("P006", strlang, "MSG"), "")
                            strLclRet(0) = "-1"

                            '''Insert into unauth table
                            StrUnRet = objuna.FnInsertUnAuth(strUnqID, StrMnuId, strScrMnVal, StrOprBrId, StrDispFld, strCrtdBy, strCrtdDtTime, strXml)
                            ' The queued record is then updated with dsRtn serialized again, so
                            ' the unauthorized queue holds the parsed screen state rather than
                            ' only the raw request.
                            strScrChangXML = objTDll.FnDSToXML(dsRtn)
                            StrRet = objuna.FnUpdateUnAuth(strUnqID, StrMnuId, strScrMnVal, StrOprBrId, StrDispFld, strScrChangXML, strCrtdBy, strCrtdDtTime)
                        End If
                    Else
                        ' Stock check refused. The method returns at once with status "0" and a
                        ' message naming the RCBNO. Finally still runs, and because StrCommitFld
                        ' is still "-1" it issues a commit on the key.
                        rec = DsSel.Tables(0).Rows(0).Item(1)
                        StrRet(0) = "0"
                        strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "Maximum Stock Level Exceeds RCBNO:" & rec, "Process", "Maximum Stock Level Exceeds RCBNO:" & rec, "")
                        StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg)
                        Return StrRet
                    End If
                End If

            ElseIf strOPRTN = "MC" Then
                ' Two identical serializations of dsRtn. chkvalidauth is what gets stored in the
                ' unauthorized queue, and down is what goes to validation and to the modify call.
                chkvalidauth = objTDll.FnDSToXML(dsRtn)
                down = objTDll.FnDSToXML(dsRtn)
                strLclRet = objDAL.FunSTAT_sPurchaseValidation1(down, strUnqID)
                Dim strsno, rcbno As String
                If strLclRet(0) = "-1" Then
                    Dim ob2, ds2 As New DataSet
                    DsSel = objTDll.FnXMLToDS(strLclRet(1), "")
                    If DsSel.Tables(0).Rows(0).Item(0) = "-1" Then
                        ' With a parent screen present, the old queued records for this menu are
                        ' cleared first. The parent is then checked: if it has no record, one is
                        ' inserted for the parent and, only when that insert returns "-1", for
                        ' this menu as well. If the parent already has a record, only this menu's
                        ' record is inserted. strsno is set to "0" whenever an insert does not
                        ' return "-1".
                        If _ParentMnuId <> "" Then
                            strLclRet = objuna.FnDelUnAuthRecs(strUnqID, StrMnuId, strScrMnVal, strlang)
                            strLclRet = objUnAuth.FnFetchFrmUnAuth(strUnqID, _ParentMnuId, strScrMnVal, StrOprBrId)
                            If strLclRet(0) = "0" Then
                                strLclRet = objUnAuth.FnInsertUnAuth(strUnqID, _ParentMnuId, strScrMnVal, StrOprBrId, StrId, strCrtdBy, strApprDt, chkvalidauth)
                                If strLclRet(0) = "-1" Then
                                    strLclRet = objUnAuth.FnInsertUnAuth(strUnqID, StrMnuId, strScrMnVal, StrOprBrId, StrId, strCrtdBy, strApprDt, chkvalidauth)
                                    If strLclRet(0) <> "-1" Then
                                        strsno = "0"
                                    End If
                                Else
                                    strsno = "0"
                                End If
                            Else
                                strLclRet = objUnAuth.FnInsertUnAuth(strUnqID, StrMnuId, strScrMnVal, StrOprBrId, StrId, strCrtdBy, strApprDt, chkvalidauth)
                                If strLclRet(0) <> "-1" Then
                                    strsno = "0"
                                End If
                            End If
                        Else
                            ' Without a parent screen, only this menu's record is queued.
                            strLclRet = objUnAuth.FnInsertUnAuth(strUnqID, StrMnuId, strScrMnVal, StrOprBrId, StrId, strCrtdBy, strApprDt, chkvalidauth)
                            If strLclRet(0) <> "-1" Then
                                strsno = "0"
                            End If
                        End If
                        ' Applies the modification with the invoice number as the display value.
                        ' As with the insert, a "-1" status leads to an E001 message and a
                        ' rollback, and any other status leads to a P001 message and a commit.
                        strLclRet = objDAL.FuncINS_sModifyTransaction(down, strUnqID, strDispFldVal)
                        If strLclRet(0) = "-1" Then
                            StrRet(0) = "0"
                            strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "E001", "Error", objTDll.FNReadResource("E001", strlang, "MSG"), "")
                            objtxn.FuncRollbackTransaction(strUnqID)
                        Else
                            StrRet(0) = "-1"
                            strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P001", "Process", objTDll.FNReadResource("P001", strlang, "MSG"), "")
                            objtxn.FuncCommitTransaction(strUnqID)
                        End If
                    Else
                        ' Stock check refused on modify. This branch mirrors the insert branch:
                        ' status "0", an RCBNO message and an immediate return.
                        rcbno = DsSel.Tables(0).Rows(0).Item(1)
                        StrRet(0) = "0"
                        strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "Maximum Stock Level Exceeds RCBNO:" & rcbno, "Process", "Maximum Stock Level Exceeds RCBNO:" & rcbno, "")
                        StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg)
                        Return StrRet
                    End If
                End If
                ' Also reached when the validation call itself did not return "-1". StrRet is a
                ' class field, so in that case slot 0 still holds whatever the last writer left
                ' there.
                StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg)
                Return StrRet

            ElseIf strOPRTN = "A" Then
                Dim validdata, DocNo, DocDt As String : Dim strRcb, vForgnAcct As String
                validdata = objTDll.FnDSToXML(dsRtn)
                Dim strErr, strDat As String
                Dim strAuthMsg, AuthMsg2 As String : Dim StrApprove() As String
                Dim oUnAuth As New WELNONOFRW.FRW.TTUnAuthorized.TTUnAuthorized : Dim dsAut As New DataSet
                Dim objstrmanip As New WELNONOFRW.FRW.TTDeveloper.StrManip
                ' FnApprove decides whether this user may approve now. "1" lets approval proceed,
                ' while "2" to "5" are each mapped below to the resource message shown to the
                ' user.
                StrApprove = oUnAuth.FnApprove(strUnqID, StrMnuId, strScrMnVal, StrOprBrId, strCrtdBy, strApprDt)
                If StrApprove(0) = "1" Then
                    ' A "-1" status from the approval call is handled as failure and rolled back.
                    ' On any other status the queued records are removed and the work is
                    ' committed.
                    strLclRet = objDAL.ApproveStatTrans(strUnqID, strScrMnVal, validdata)
                    If strLclRet(0) = "-1" Then
                        strLclRet(0) = "0"
                        strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "E001", "Error", objTDll.FNReadResource("E001", strlang, "MSG"), "")
                        objtxn.FuncRollbackTransaction(strUnqID)
                    Else
                        strLclRet = oUnAuth.FnDelUnAuthRecs(strUnqID, StrMnuId, strScrMnVal, strlang)
                        StrRet(0) = "-1"
                        strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P003", "Process", objTDll.FNReadResource("P003", strlang, "MSG"), "")
                        objtxn.FuncCommitTransaction(strUnqID)
                    End If
                ElseIf StrApprove(0) = "2" Then
                    strAuthMsg = "P014"
                ElseIf StrApprove(0) = "3" Then
                    strAuthMsg = "P007"
                ElseIf StrApprove(0) = "4" Then
                    strAuthMsg = "V040"
                ElseIf StrApprove(0) = "5" Then
                    strAuthMsg = "P008"
                End If
                ' strAuthMsg stays Nothing when FnApprove returned "1" or an unmapped code. VB
                ' compares Nothing equal to "", so no extra message is added in those cases.
                If strAuthMsg <> "" Then
                    ' Non-approval outcomes return status "0" through strLclRet, because this
                    ' branch falls through to the shared return at the end of the Try.
                    strLclRet(0) = "0"
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, strAuthMsg, "Process", objstrmanip.FNReadResource(strAuthMsg, strlang, "MSG"), "")
                End If
            ElseIf strOPRTN = "R" Then
                Dim vstrTxn As String
                vstrTxn = objTDll.FnDSToXML(dsRtn)
                ' Rejection follows the same pattern as approval. A "-1" status from the reject
                ' call means rollback with E001; otherwise the queued records are deleted, P004 is
                ' reported and the work is committed.
                strLclRet = objDAL.FnRejectStattrans(strUnqID, strScrMnVal, vstrTxn)
                '''for rejection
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

            ' The "NC"/"GC" and "A" branches return here, with strLclRet(0) as the status. After a
            ' successful insert that status is "-1". After a successful approval it is the status
            ' of the FnDelUnAuthRecs call.
            strLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg)
            Return strLclRet
        Catch ex As Exception
            ' Marks the outcome as failed so Finally rolls back instead of committing before the
            ' exception propagates.
            StrCommitFld = "0"
            Throw

        Finally
            If StrCommitFld = "-1" Then
                objtxn.FuncCommitTransaction(strUnqID)
            Else
                objtxn.FuncRollbackTransaction(strUnqID)
            End If
            objtxn.FuncCloseConnection(strUnqID)
        End Try
    End Function
    ''' <summary>
    ''' Reads the business date, branch, product and account from the CUS_tCusMst and
    ''' CUS_tShrAcctMst tables of ds, so both tables must have a first row. When the incoming status
    ''' is "0", its XML becomes the current message text. Results go back only through the ByRef
    ''' strLclRet and the strerrmsg field.
    ''' </summary>
    Public Function FnChkChildApproval(ByVal strUnqID As String, ByVal ds As DataSet, ByRef strLclRet() As String) As String()
        Try
            Dim i, intValid As Integer : Dim StrId, strClosDt As String

            strClosDt = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evBusnsDt")
            StrBrId = ds.Tables("CUS_tCusMst").Rows(0).Item("BrID")
            strPrdId = ds.Tables("CUS_tShrAcctMst").Rows(0).Item("PrdID")
            StrId = ds.Tables("CUS_tShrAcctMst").Rows(0).Item("AcctID")
            If strLclRet(0) = "0" Then
                strerrmsg = strLclRet(1)
            End If
            ' Fresh local array, separate from the class field of the same name. Its slots start
            ' as Nothing.
            Dim StrRetLcl(2), strmsgdet, StrMsgID1 As String : Dim strmsgDs As New DataSet
            If StrRetLcl(0) = "0" Then
                strmsgDs = objTDll.FnXMLToDS(StrRetLcl(1))
                Dim strMsgCnt As Integer = strmsgDs.Tables(0).Rows.Count - 1
                ' For each message row, the ERRORNO text is read in the user's language and its
                ' parameters are filled from VALUE. It is then appended as an ERROR entry, and the
                ' growing message XML is copied into strLclRet(1) on every pass.
                For i = 0 To strMsgCnt
                    strLclRet(0) = StrRetLcl(0)
                    strerrmsg1 = objTDll.FNReadResource(strmsgDs.Tables(0).Rows(i).Item("ERRORNO"), strlang, "MSG")
                    strmsgdet = WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage.FnAssgnMsgParam(strmsgDs.Tables(0).Rows(i).Item("VALUE"), strerrmsg1)
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, strmsgDs.Tables(0).Rows(i).Item("ERRORNO"), "ERROR", strmsgdet, "")
                    strLclRet(1) = strerrmsg
                Next
            End If
        Catch ex As Exception
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Loads a purchase for display according to strOPRTN: "M" fetches for modification, "N"
    ''' prepares a new invoice number, "U" restores a queued unauthorized copy, and "V" fetches for
    ''' viewing. A connection is opened without a transaction and closed in Finally. The response is
    ''' dsRtn serialized with an extra evTaskName value.
    ''' </summary>
    Public Function FnFetchFrmDB(ByVal strXml As String, Optional ByVal AllowOverride As Boolean = False) As String()
        Try
            FnAssgnEvToStr(strXml, ColnEntVar, ds)
            objXMLMsg.FuncGetXMLString(strXml, ColnEntVar, dsRtn, strerrmsg, _ScrXmlSchema)
            strSlNo = dsRtn.Tables("TBLCONTROL").Rows(0).Item("InvoiceNo")
            strPKID = dsRtn.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID")
            strScrMnVal = dsRtn.Tables(0).Rows(0).Item("InvoiceNo")
            Dim rcbno, scode, mode, chflgd, fully As String
            ' RCBNO and Suppliercd from the first table, together with the invoice number, form
            ' the lookup key for the existence and modify checks in the branches below.
            rcbno = dsRtn.Tables(0).Rows(0).Item("RCBNO")
            scode = dsRtn.Tables(0).Rows(0).Item("Suppliercd")

            strSlNo = dsRtn.Tables("TBLCONTROL").Rows(0).Item("InvoiceNo")
            strTblName = dsRtn.Tables(0).TableName
            StrDispFld = dsRtn.Tables("TBLCONTROL").Rows(0).Item("InvoiceNo")
            tranmode1 = objtxn.FuncCreateConnection(strUnqID, strconn)
            If strOPRTN = "M" Then
                objBL.ScrXmlSchema = _ScrXmlSchema
                ' A "-1" from this check allows the record to be fetched for modification. Any
                ' other value is reported with a validation message and status "0".
                chflgd = objDAL.FnWhterFrModStatTran(strUnqID, strSlNo, rcbno, scode)
                If chflgd = "-1" Then


                    strLclRet = objDAL.FuncINT_sViewTrans(strUnqID, strSlNo)
                    If strLclRet(0) = "-1" Then
                        Dim obj1, obj3 As New DataSet : Dim rw As DataRow : Dim dss As DataTable
                        Dim obj2 As New DataSet
                        ' The returned XML carries the invoice header in table 0 and the item
                        ' lines in table 1.
                        obj2 = objTDll.FnXMLToDS(strLclRet(1))
                        dss = New DataTable("TBLCONTROL")
                        ' The second assignment replaces the table created on the line above, so
                        ' the grid table added to dsRtn has no name of its own and receives a
                        ' default name when added.
                        dss = New DataTable
                        dss.Columns.Add("TxnGridDet_GrdXml", Type.GetType("System.String"))
                        rw = dss.NewRow()
                        dss.Rows.Add(rw)
                        Dim dtnew3 As New DataTable
                        Dim dsnew3 As New DataSet
                        ' The item table is copied because a DataTable can belong to only one
                        ' DataSet, and the copy is renamed ITEMDET for the grid XML.
                        dtnew3 = obj2.Tables(1).Copy
                        dsnew3.Tables.Add(dtnew3)
                        dsnew3.Tables(0).TableName = "ITEMDET"
                        dsnew3.DataSetName = "NewDataSet"
                        ' The same attribute-format grid XML is written both to the extra
                        ' single-row table and to TBLCONTROL's TxnGridDet_GrdXml column.
                        dss.Rows(0).Item("TxnGridDet_GrdXml") = objTDll.FnXMLInAttrFrmt(dsnew3)
                        dsRtn.Tables("TBLCONTROL").Rows(0).Item("TxnGridDet_GrdXml") = objTDll.FnXMLInAttrFrmt(dsnew3)
                        dsRtn.Tables.Add(dss)

                        With dsRtn.Tables("TBLCONTROL").Rows(0)
                            .Item("InvoiceNo") = obj2.Tables(0).Rows(0).Item("InvoiceNo")
                            .Item("InvoiceDate") = obj2.Tables(0).Rows(0).Item("InvoiceDate")
                            .Item("RCBNO") = obj2.Tables(0).Rows(0).Item("RCBNO")
                            .Item("Suppliercd") = obj2.Tables(0).Rows(0).Item("Suppliercd")
                            .Item("Delivery") = obj2.Tables(0).Rows(0).Item("Delivery")
                            .Item("PurchaseDT") = obj2.Tables(0).Rows(0).Item("PurchaseDT")
                            .Item("InvoiceAMT") = obj2.Tables(0).Rows(0).Item("InvoiceAMT")
                            .Item("PaymentDET") = obj2.Tables(0).Rows(0).Item("PaymentDET")
                            ' The screen field DisValue is filled from the stored DiscountAmt
                            ' column. The view branch further down does not copy this field.
                            .Item("DisValue") = obj2.Tables(0).Rows(0).Item("DiscountAmt")
                            StrRet(0) = "-1"
                        End With
                    End If
                    ' A "0" status from the view call is returned as status "1" with a V017
                    ' validation message. Any other status is forced to "-1" below.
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
                    ' The message is appended under code V194, but its text is read from resource
                    ' V038 in en-US rather than in strlang.
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "V194", "VALIDATION", objTTDepr.FNReadResource("V038", "en-US", "MSG"), "")
                    StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg)
                    StrRet(0) = "0"
                    Return StrRet

                End If

            ElseIf strOPRTN = "N" Then
                objBL.ScrXmlSchema = _ScrXmlSchema
                Dim NewMode As String
                ' A "-1" means the RCBNO and supplier pair is free. A new invoice number is then
                ' drawn from the "TRANXID" sequence through FnGetAutoNum, which uses the StrBrId
                ' field as the branch.
                NewMode = objDAL.FnHO_sTransactionExists(strUnqID, rcbno, scode)
                If NewMode = "-1" Then
                    dsRtn.Tables("TBLCONTROL").Rows(0).Item("InvoiceNo") = FnGetAutoNum(strUnqID, "TRANXID")
                    StrRet(0) = "-1"
                Else
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "V023", "PROCESS", objTTDepr.FNReadResource("V023", strlang, "MSG"), "")
                    StrRet(0) = "0"
                End If

            ElseIf strOPRTN = "U" Then '''Unauth

                Dim UNloaddetaile, UStr() As String
                ' The control-definition primary key identifies the queued record to restore.
                UNloaddetaile = dsRtn.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID")
                UStr = objUnAuth.FnGETUnAuth(strUnqID, UNloaddetaile)
                If UStr(0) = "-1" Then
                    ' The queued XML is wrapped. The first parse yields a table whose first cell
                    ' is the screen XML, and the second parse replaces dsRtn with that inner
                    ' dataset, so the rest of the method serializes the restored screen.
                    dsRtn = objTTDepr.FnXMLToDS(UStr(1), "")
                    dsRtn = objTTDepr.FnXMLToDS(dsRtn.Tables(0).Rows(0).Item(0), "")
                    StrRet(0) = "-1"
                Else
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "V017", "PROCESS", objTTDepr.FNReadResource("V017", strlang, "MSG"), "")
                    StrRet(0) = "0"
                End If

            ElseIf strOPRTN = "V" Then '''Ver

                Dim dvsl, dls, dsl, dsv, dsw As New DataSet, IdChk As String
                ' Only "-1" leads to loading the record. A "0", or any other value, takes the else
                ' branch with status "0" and message P019.
                IdChk = objDAL.FnIDCheckStatTrans(strUnqID, strSlNo, rcbno, scode)

                If IdChk = "0" Then
                    strLclRet(0) = "0"
                End If

                If IdChk = "-1" Then
                    strLclRet = objDAL.FuncINT_sViewTrans(strUnqID, strSlNo)
                    If strLclRet(0) = "-1" Then
                        Dim obj1, obj3 As New DataSet : Dim rw As DataRow : Dim dss As DataTable
                        Dim obj2 As New DataSet
                        obj2 = objTDll.FnXMLToDS(strLclRet(1))
                        dss = New DataTable("TBLCONTROL")
                        dss = New DataTable
                        dss.Columns.Add("TxnGridDet_GrdXml", Type.GetType("System.String"))
                        rw = dss.NewRow()
                        dss.Rows.Add(rw)
                        Dim dtnew3 As New DataTable
                        Dim dsnew3 As New DataSet
                        dtnew3 = obj2.Tables(1).Copy
                        dsnew3.Tables.Add(dtnew3)
                        dsnew3.Tables(0).TableName = "ITEMDET"
                        dsnew3.DataSetName = "NewDataSet"
                        dss.Rows(0).Item("TxnGridDet_GrdXml") = objTDll.FnXMLInAttrFrmt(dsnew3)
                        dsRtn.Tables("TBLCONTROL").Rows(0).Item("TxnGridDet_GrdXml") = objTDll.FnXMLInAttrFrmt(dsnew3)
                        dsRtn.Tables.Add(dss)
                        With dsRtn.Tables("TBLCONTROL").Rows(0)
                            .Item("InvoiceNo") = obj2.Tables(0).Rows(0).Item("InvoiceNo")
                            .Item("InvoiceDate") = obj2.Tables(0).Rows(0).Item("InvoiceDate")
                            .Item("RCBNO") = obj2.Tables(0).Rows(0).Item("RCBNO")
                            .Item("Suppliercd") = obj2.Tables(0).Rows(0).Item("Suppliercd")
                            .Item("Delivery") = obj2.Tables(0).Rows(0).Item("Delivery")
                            .Item("PurchaseDT") = obj2.Tables(0).Rows(0).Item("PurchaseDT")
                            .Item("InvoiceAMT") = obj2.Tables(0).Rows(0).Item("InvoiceAMT")
                            .Item("PaymentDET") = obj2.Tables(0).Rows(0).Item("PaymentDET")
                            StrRet(0) = "-1"
                        End With
                    End If
                Else
                    StrRet(0) = "0"
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P019", "PROCESS", objTDll.FNReadResource("P019", strlang, "MSG"), "")

                End If
            End If
            ' Sets evTaskName in the environment collection just before serialization, so every
            ' response from this method carries "ChkLstBoxLoad".
            objWELNONOGEN.FnChngEntColValues(ColnEntVar, "evTaskName", "ChkLstBoxLoad")

            ' StrRet is the class field here. Branches that do not set slot 0, such as a "V" fetch
            ' whose view call fails, return the value left by an earlier call.
            StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg)
            Return StrRet
        Catch ex As Exception
            Throw
        Finally
            objtxn.FuncCloseConnection(strUnqID)
        End Try

    End Function
    ''' <summary>
    ''' Deletes a purchase by invoice number. It does not call FnAssgnEvToStr; it reads the
    ''' environment values itself and builds the connection key from user id, menu id and request
    ''' time without removing spaces. No transaction is begun here before commit or rollback is
    ''' called on that key.
    ''' </summary>
    Public Function FnDeleteFrmDB(ByVal strXml As String, Optional ByVal AllowOverride As Boolean = False) As String()
        Try
            ' Local StrRet shadows the class field, so the status returned here never leaks into
            ' later calls.
            Dim StrRet(2) As String, ID As String
            Dim StrCols() As String

            objXMLMsg.FuncGetXMLString(strXml, ColnEntVar, dsRtn, strerrmsg, _ScrXmlSchema)
            strScrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evScrId")
            Dim strdt, logtm, strLogDt As String
            strdt = objBSyGen.FnRtnEntColValue(ColnEntVar, "evUsrId")
            strOPRTN = objBSyGen.FnRtnEntColValue(ColnEntVar, "evOprtnTag")
            StrMnuId = objBSyGen.FnRtnEntColValue(ColnEntVar, "evMnuId")
            strLogDt = objBSyGen.FnRtnEntColValue(ColnEntVar, "evLogDt")
            logtm = objBSyGen.FnRtnEntColValue(ColnEntVar, "evDateTime")
            StrOprBrId = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBrID")
            strlang = objBSyGen.FnRtnEntColValue(ColnEntVar, "evUsrBrwLang")
            StrBrId = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBrId")
            strUnqID = strdt & StrMnuId & logtm

            strconn = objBConfg.GetCnStr
            objtxn.FuncCreateConnection(strUnqID, strconn)
            Dim strtbl, StrId As String

            strtbl = "INT_tAcctMst"
            StrId = dsRtn.Tables(0).Rows(0).Item("InvoiceNo")
            Dim vstrTxn As String
            ' As elsewhere in this class, a "-1" status from the delete call is handled as failure
            ' with E001 and a rollback. Otherwise the queued unauthorized records for the invoice
            ' are removed and the deletion is committed.
            strLclRet = objDAL.FnDeleteStatPurchase(strUnqID, StrId, vstrTxn)

            If strLclRet(0) = "-1" Then
                StrRet(0) = "0"
                strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "E001", "Error", objTDll.FNReadResource("E001", strlang, "MSG"), "")
                objtxn.FuncRollbackTransaction(strUnqID)
            Else
                strLclRet = objuna.FnDelUnAuthRecs(strUnqID, StrMnuId, StrId, strlang)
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
        Try
            Dim dsret As New DataSet
            Dim StrRet() As String
            If StrRet(0) = "-1" Then
                dsret = objTheDll.FnXMLToDS(StrRet(1))
                If Not ds.Tables("FAM_tMasterCreation").Columns.Contains("DBrID") Then
                    ds.Tables("FAM_tMasterCreation").Columns.Add("DBrID")
                    ds.Tables("FAM_tMasterCreation").Columns.Add("DSellerCode")
                End If
                ds.Tables("LON_tInstEnt").Rows(0).Item("DBrID") = dsret.Tables(0).Rows(0).Item("BrName")
                ds.Tables("LON_tInstEnt").Rows(0).Item("DSellerCode") = dsret.Tables(0).Rows(0).Item("SellerCode")
            End If
        Catch ex As Exception
            Throw
        End Try
    End Function

    Public Function FnRtnListItem(ByVal strPurpose As String, ByVal strxml As String) As String
        Try
            Dim Colln As New Collection(), ColValues As New Collection()
            Dim DsLcl As New DataSet()
            FnAssgnEvToStr(strxml, ColnEntVar, ds)
            objtxn.FuncCreateConnection(strUnqID, strconn)
            If strPurpose = "LCharge" Then
                If ds.Tables("CUS_tShrAcctMst").Columns.Contains("PrdID") Then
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
                Colln.Add("@P_PrdID")
                ColValues.Add(strPrdId)
            End If
            ' The list component is initialised before every fetch, and the fetch runs under the
            ' strUnqID connection opened above.
            ObjWELNONO.FuncInitComp()
            DsObj = ObjWELNONO.FnRtnListItem(strUnqID, strPurpose, ColValues, Colln)
            FnRtnListItem = objTDll.FnDSToXML(DsObj)
            Return FnRtnListItem
        Catch ex As Exception
            Throw
        Finally
            objtxn.FuncCloseConnection(strUnqID)
        End Try
    End Function
    ''' <summary>
    ''' Copies BuyDate, Quantity, TotalValue and MarketRate into the screen's BuyingDt, TotQuant,
    ''' TotalAmt and MarketRate fields and returns the updated screen with status "-1". The
    ''' TBLCONTROL row must carry a ScripName column.
    ''' </summary>
    Public Function FnCallFrmUIEvent(ByVal xmlstr As String, ByVal ctrlname As String, ByVal Eventname As String, Optional ByVal AllowOverride As Boolean = False)
        Try
            Dim strcus, Success, strErr As String
            Dim dsRaoreason As New DataSet
            Dim StrRet(2) As String, strgenXml, strValu As String
            Dim strSerRegSrNo, intRecCnt, bussDte, strResult As String
            strLclRet(0) = "-1"

            FnAssgnEvToStr(xmlstr, ColnEntVar, ds)
            objXMLMsg.FuncGetXMLString(xmlstr, ColnEntVar, dsRtn, strerrmsg, _ScrXmlSchema)
            Dim strScrName As String
            strScrName = dsRtn.Tables("TBLCONTROL").Rows(0).Item("ScripName")
            tranmode1 = objtxn.FuncCreateConnection(strUnqID, strScrName)


            Dim XMLString As String
            Dim StrVal As String
            Dim Dspri As DataSet
            ' strLclRet is a class field, so slot 1 here is whatever an earlier call on this
            ' instance left there. It must hold XML whose first table's first row has the four
            ' source columns.
            Dspri = objTDll.FnXMLToDS(strLclRet(1))
            dsRtn.Tables("TBLCONTROL").Rows(0).Item("BuyingDt") = Dspri.Tables(0).Rows(0).Item("BuyDate")
            dsRtn.Tables("TBLCONTROL").Rows(0).Item("TotQuant") = Dspri.Tables(0).Rows(0).Item("Quantity")
            dsRtn.Tables("TBLCONTROL").Rows(0).Item("TotalAmt") = Dspri.Tables(0).Rows(0).Item("TotalValue")
            dsRtn.Tables("TBLCONTROL").Rows(0).Item("MarketRate") = Dspri.Tables(0).Rows(0).Item("MarketRate")


            strLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg)
            Return strLclRet
        Catch ex As Exception
            Throw
        Finally
            objtxn.FuncCloseConnection(strUnqID)
        End Try
    End Function
    ''' <summary>
    ''' Appends one TBLOMTASK row per control through FnTaskGroup, so ds must already contain that
    ''' table with its seven columns. Changes reach the caller through ds itself. "U" and "H" are
    ''' both treated as read-only, and "AM" additionally adds rows for TXTConstCode and TXTPrdID.
    ''' </summary>
    Public Function Fntask(ByVal ds As DataSet, Optional ByVal strmode As String = "", Optional ByVal strCons As String = "I") As DataSet
        Try
            Dim strALAcn As Boolean = False
            If strmode = "U" Then strmode = "ReadOnly"
            If strmode = "H" Then strmode = "ReadOnly"
            If strmode = "AM" Then
                FnTaskGroup(ds, "TXTConstCode", "y", "y", "y", "n", "n", Nothing, True)
                FnTaskGroup(ds, "TXTPrdID", "y", "y", "y", "n", "n", Nothing, True)
            End If
            ' Flags are passed in the order enable, visible, read-only, row-hide, clear. In
            ' editable mode, strCons "I" shows and enables the 17 controls, while any other
            ' strCons hides them and their rows. In read-only mode, "I" shows them disabled and
            ' read-only, while any other value keeps them read-only with their rows hidden.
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
    ''' Rebuilds TBLOMTASK from scratch and then fills it according to whether the customer is a
    ''' member. Remove throws when ds has no TBLOMTASK table, so the table must exist before the
    ''' call. An unrecognised strCusType leaves only the blank rebuilt table.
    ''' </summary>
    Public Function FntaskMember(ByVal ds As DataSet, Optional ByVal strCusType As String = "", Optional ByVal strmode As String = "") As DataSet
        Try
            Dim strALAcn As Boolean = False
            ds.Tables.Remove("TBLOMTASK")
            ds.Tables.Add("TBLOMTASK")
            ' The blank row added here stays empty. Each FnTaskGroup call below appends after it:
            ' with one row present, the first call computes RowCount 1 and adds row index 1.
            Dim rwTask As DataRow = ds.Tables("TBLOMTASK").NewRow()
            ds.Tables("TBLOMTASK").Rows.Add(rwTask)
            Dim coltask As DataColumnCollection = ds.Tables("TBLOMTASK").Columns
            With coltask
                .Add("CTLID", Type.GetType("System.String"))
                .Add("ENABLE", Type.GetType("System.String"))
                .Add("VISIBLE", Type.GetType("System.String"))
                .Add("READONLY", Type.GetType("System.String"))
                .Add("ROWHIDE", Type.GetType("System.String"))
                .Add("CLEARCTL", Type.GetType("System.String"))
                .Add("FOCUSTOCTRL", Type.GetType("System.String"))
            End With
            Dim strtype As String = ""
            If strCusType = "Mem" Then
                strtype = "ShowMemDet"
            ElseIf strCusType = "NonMem" Then
                strtype = "HideMemDet"
            Else
                strtype = ""
            End If
            If strmode = "U" Then strmode = "ReadOnly"
            If strmode = "H" Then strmode = "ReadOnly"
            ' For members, the repatriation fields depend on the WhetherRepatriate value of the
            ' first CUS_tShrAcctMst row. "Yes" shows them, and anything else hides them and their
            ' rows. In read-only mode the same controls are disabled.
            If strtype = "ShowMemDet" Then
                If strmode = "ReadOnly" Then
                    FnTaskGroup(ds, "TXTAltID", "n", "y", "n", "n", "n", Nothing, True)
                    FnTaskGroup(ds, "TXTPrdID", "n", "y", "n", "n", "n", Nothing, True)
                    FnTaskGroup(ds, "LBLAcctID", "n", "y", "y", "n", "n", Nothing, True)
                    FnTaskGroup(ds, "CBOWhetherRepatriate", "n", "y", "y", "n", "n", Nothing, True)
                    FnTaskGroup(ds, "CBOAcctCyID", "n", "y", "n", "n", "n", Nothing, True)
                    FnTaskGroup(ds, "CKLChargeId", "n", "y", "n", "n", "n", Nothing, True)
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
            ElseIf strtype = "HideMemDet" Then

                ' Non-members get every member-specific control hidden with its row, regardless of
                ' strmode.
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

    ''' <summary>
    ''' Returns the next value of the Purpose sequence. When the sequence has no current value, it
    ''' is first initialised with fixed start settings and the next value is requested with the
    ''' prefix and suffix. Otherwise the next value is requested with strlocation. In both cases the
    ''' result is the "Value" column of the first row of the returned XML.
    ''' </summary>
    Public Function FnSeqNoGen(ByVal strUnqID As String, ByVal Purpose As String, ByVal strlocation As String, Optional ByVal strPrefx As String = "", Optional ByVal strSuffx As String = "") As String
        Try
            With objseq
                Dim strCurVal As String
                Dim strNextVal As String
                strCurVal = .GetCurrentValue(strUnqID, Purpose, "")
                If strCurVal = "" Then ''''''------------------default value---------
                    .InitializeSeqProperties(strUnqID, Purpose, 1, 1, "", "", 1, "", "", "", "", 0)
                    strNextVal = .GetNextValue(strUnqID, Purpose, strPrefx, strSuffx)
                    Return objTDll.FnXMLToDS(strNextVal).Tables(0).Rows(0).Item("Value")

                Else
                    strNextVal = .GetNextValue(strUnqID, Purpose, strlocation)
                    Return objTDll.FnXMLToDS(strNextVal).Tables(0).Rows(0).Item("Value")
                End If

            End With
        Catch ex As Exception
            Throw

        End Try
    End Function
    ''' <summary>
    ''' Writes one control's settings into TBLOMTASK. With IsNewDataRow True a row is appended and
    ''' written; with False the last existing row is overwritten. For example, with 3 rows, True
    ''' computes RowCount 3, finds 3 &lt;= 3, adds a row and writes index 3, while False writes
    ''' index 2. The table must already have the CTLID through FOCUSTOCTRL columns.
    ''' </summary>
    Public Function FnTaskGroup(ByRef dsTask As DataSet, ByVal CtlID As String, Optional ByVal yRnEnable As Char = Nothing, _
               Optional ByVal yRnVisible As Char = Nothing, Optional ByVal yRnReadOnly As Char = Nothing, _
               Optional ByVal yRnRowHide As Char = Nothing, Optional ByVal yRnClearCtl As Char = Nothing, _
               Optional ByVal FocusToCtlID As String = Nothing, Optional ByVal IsNewDataRow As Boolean = False)
        Try
            Dim RowCount As Integer = dsTask.Tables("TBLOMTASK").Rows.Count - 1
            Dim NewDataRow As DataRow
            If IsNewDataRow = True Then
                RowCount = RowCount + 1
                If dsTask.Tables("TBLOMTASK").Rows.Count <= RowCount Then
                    NewDataRow = dsTask.Tables("TBLOMTASK").NewRow()
                    dsTask.Tables("TBLOMTASK").Rows.Add(NewDataRow)
                End If
            End If
            dsTask.Tables("TBLOMTASK").Rows(RowCount).Item("CTLID") = CtlID

            ' An omitted Char parameter is Nothing, which is Chr(0), so omitted flags are stored
            ' as "". The "y"/"n" strings callers pass become their single character.
            If yRnEnable <> Nothing Then
                dsTask.Tables("TBLOMTASK").Rows(RowCount).Item("ENABLE") = yRnEnable
            Else
                dsTask.Tables("TBLOMTASK").Rows(RowCount).Item("ENABLE") = ""
            End If

            If yRnVisible <> Nothing Then
                dsTask.Tables("TBLOMTASK").Rows(RowCount).Item("VISIBLE") = yRnVisible
            Else
                dsTask.Tables("TBLOMTASK").Rows(RowCount).Item("VISIBLE") = ""
            End If

            If yRnReadOnly <> Nothing Then
                dsTask.Tables("TBLOMTASK").Rows(RowCount).Item("READONLY") = yRnReadOnly
            Else
                dsTask.Tables("TBLOMTASK").Rows(RowCount).Item("READONLY") = ""
            End If

            If yRnRowHide <> Nothing Then
                dsTask.Tables("TBLOMTASK").Rows(RowCount).Item("ROWHIDE") = yRnRowHide
            Else
                dsTask.Tables("TBLOMTASK").Rows(RowCount).Item("ROWHIDE") = ""
            End If

            If yRnClearCtl <> Nothing Then
                dsTask.Tables("TBLOMTASK").Rows(RowCount).Item("CLEARCTL") = yRnClearCtl
            Else
                dsTask.Tables("TBLOMTASK").Rows(RowCount).Item("CLEARCTL") = ""
            End If

            ' Nothing and "" compare equal for VB strings, so an omitted or empty focus target is
            ' both stored as "".
            If FocusToCtlID <> Nothing Then
                dsTask.Tables("TBLOMTASK").Rows(RowCount).Item("FOCUSTOCTRL") = FocusToCtlID
            Else
                dsTask.Tables("TBLOMTASK").Rows(RowCount).Item("FOCUSTOCTRL") = ""
            End If
        Catch ex As Exception
            Throw
        End Try

    End Function


    ''' <summary>
    ''' Takes the next value of the purpose sequence for the given branch and then writes it back
    ''' through SetNextValue. When that reply's Changed column is not "0", the reply's Value is
    ''' returned instead of the first one. With no result table or no row, the function ends without
    ''' a Return and yields Nothing.
    ''' </summary>
    Private Function FnSetAutoNum(ByVal strUnqID As String, ByVal strPurpose As String, ByVal strBrID As String)
        Dim strtmp As String

        Try
            Dim ds, dsTmp As New DataSet
            Dim strValue As String
            With objseq
                ds = objTDll.FnXMLToDS(.GetNextValue(strUnqID, strPurpose, strBrID))
                If ds.Tables.Count > 0 Then
                    If ds.Tables(0).Rows.Count > 0 Then
                        strValue = ds.Tables(0).Rows(0).Item("Value")
                        dsTmp = objTDll.FnXMLToDS(.SetNextValue(strUnqID, strValue, strPurpose, "", strBrID))
                        If dsTmp.Tables(0).Rows(0).Item("Changed") <> "0" Then
                            strValue = dsTmp.Tables(0).Rows(0).Item("Value")
                        End If
                        Return strValue
                    End If
                End If
            End With
        Catch ex As Exception
            Throw
        Finally
        End Try
    End Function

    ''' <summary>
    ''' Reads the next sequence value for the StrBrId field's branch without calling SetNextValue.
    ''' Only this read happens here, unlike FnSetAutoNum. StrBrId holds whatever an earlier call
    ''' stored. A result with no rows yields Nothing.
    ''' </summary>
    Private Function FnGetAutoNum(ByVal strUnqID As String, ByVal strPurpose As String)
        Dim strtmp As String

        Try
            Dim ds, dsTmp As New DataSet
            Dim strValue As String
            With objseq
                ds = objTDll.FnXMLToDS(.GetNextValue(strUnqID, strPurpose, StrBrId))
                If ds.Tables(0).Rows.Count > 0 Then
                    strValue = ds.Tables(0).Rows(0).Item("Value")
                    Return strValue
                End If
            End With
        Catch ex As Exception
            Throw
        Finally
        End Try
    End Function
    ''' <summary>
    ''' Stamps audit and approval columns onto the ITEMDET table of strAddsXml and returns it in
    ''' attribute format. It reads the strUnqID and StrMnuId fields, so the environment must already
    ''' be loaded. For "NC"/"GC" and "A", FnChkApprv result "0" gives auto-approved values, with
    ''' approver "Auto" and APPROVE "Y". Every operation gets CRTDBY and CRTDDT.
    ''' </summary>
    Private Function FnAssignAddsToDS(ByVal Purp As String, ByVal KeyFldID As String, ByVal SubID As String, ByVal strAddsXml As String, ByVal AccessdDt As String, ByVal AccessdBy As String, ByVal Oprtn As String) As String
        Try
            Dim ds As New DataSet, i As Integer, Str As String
            Dim dtset As New DataTable : Dim StrApprove() As String : ReDim StrApprove(2)
            ds = objTDll.FnXMLToDS(strAddsXml)

            If Oprtn = "NC" Or Oprtn = "GC" Then
                StrApprove = objuna.FnChkApprv(strUnqID, StrMnuId)
                If StrApprove(0) = "0" Then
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
                StrApprove = objuna.FnChkApprv(strUnqID, StrMnuId)
                If StrApprove(0) = "0" Then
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

            Str = objTDll.FnXMLInAttrFrmt(ds)

            Return Str
        Catch ex As Exception
            Throw
        End Try
    End Function
    ''' <summary>
    ''' TblNumber is a String, so Tables(TblNumber) looks the table up by name. The default "0"
    ''' therefore means a table named "0", not the first table. A new column is filled on every row.
    ''' An existing column is written only on row inti, a class field that stays at its default 0.
    ''' An empty ItmVal writes nothing.
    ''' </summary>
    Private Function FnAssignToDS(ByRef DSet As DataSet, ByVal ItmName As String, ByVal ItmVal As String, Optional ByVal TblNumber As String = "0") '''Fn To Assign Values To DataSet
        Try
            Dim intL As Integer
            If Not DSet.Tables(TblNumber).Columns.Contains(ItmName) Then
                DSet.Tables(TblNumber).Columns.Add(ItmName, Type.GetType("System.String"))

                For intL = 0 To DSet.Tables(TblNumber).Rows.Count - 1
                    If ItmVal <> "" Then DSet.Tables(TblNumber).Rows(intL).Item(ItmName) = ItmVal.ToString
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
    ''' Adds the column to the first table and sets its first row. The column must not already exist
    ''' and the table needs at least one row, or the call throws.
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
    ''' Finds the column by a name-equality scan and adds it as a string column if missing. It then
    ''' writes the value to every row, unlike FnAssignToDS, which updates only one row of an
    ''' existing column. An empty strItmVal still adds the column but leaves the rows unchanged.
    ''' </summary>
    Private Function FnAssignToDSApp(ByRef DSet As DataSet, ByVal strItmName As String, ByVal strItmVal As String, Optional ByVal StrTblNum As String = "0") As Object '''Fn To Assign Values To DataSet
        Dim intL, i As Integer
        Dim AllowColumn As Boolean = False
        Try

            For i = 0 To DSet.Tables(StrTblNum).Columns.Count - 1
                If DSet.Tables(StrTblNum).Columns(i).ColumnName = strItmName Then
                    AllowColumn = True : Exit For
                End If
            Next

            If AllowColumn = False Then
                DSet.Tables(StrTblNum).Columns.Add(strItmName, Type.GetType("System.String"))
            End If

            For intL = 0 To DSet.Tables(StrTblNum).Rows.Count - 1
                If strItmVal <> "" Then DSet.Tables(StrTblNum).Rows(intL).Item(strItmName) = strItmVal.ToString
            Next


        Catch ex As Exception
            Throw
        Finally

        End Try
    End Function
End Class
End Namespace
