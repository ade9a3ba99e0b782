' Server-side handling for a product service screen: each public entry point takes the screen's
' request XML, parses it into the entity collection ColnEntVar and the data set dsRtn, calls the
' DAL and the pending-approval store, and answers a string array whose slot 0 is a status and slot
' 1 the response XML from FuncSetXMLString. Status "-1" marks success and "0" failure or refusal,
' with message codes appended to strerrmsg along the way. Request context (user, menu, language,
' operation tag) and the connection key strUnqID are loaded into fields first, mostly by
' FnAssgnEvToStr, and every objtxn call names its connection by that key. The operation tag in
' evOprtnTag picks the branch: create, modify, approve or reject in FnSetToDB, and modify, new,
' pending or view in FnFetchFrmDB. All per-request state, including the returned arrays, lives in
' instance fields that the next call overwrites.
Namespace OM_CustInfo

Public Class OM_AMCForProductService
    ''' <summary>
    ''' Each helper field is a separate instance, and several types appear more than once (StrManip
    ''' three times, clsWELNONOGEN three times, TTUnAuthorized, CBS_Config and clsWELNONO twice
    ''' each). The methods pick among them freely, so state set on one instance, such as
    ''' objBL.ScrXmlSchema, is not seen through another.
    ''' </summary>
    Dim objBbkConfig As New WELNONOFRW.FRW.CBS_Config.CBS_Config
    Private objBL As New WELNONO.BL_CustInfo.clsBL_AMCForProduct
    Private objdraft As New WELNONOFRW.FRW.TTDraft.DAL_Draft
    Private objdal As New WELNONO.DAL_CustInfo.ClsDAL_AMCProductService
    Private ObjWELNONO As New WELNONO.DAL_WELNONO.clsWELNONO
    Private objTDll As New WELNONOFRW.FRW.TTDeveloper.StrManip
    Private objTheDll As New WELNONOFRW.FRW.TTDeveloper.StrManip
    Private objWELNONOGEN As New WELNONO.WELNONOGEN.clsWELNONOGEN
    Private objXMLMsg As New WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage
    ''' <summary>
    ''' Connection and transaction manager. Every call names its connection by the string key
    ''' strUnqID, so create, begin, commit, rollback and close must all use the same key within one
    ''' request.
    ''' </summary>
    Private objtxn As New TTDataAccess.FRW.TTDataAccess.DAComCon
    Private objsys As New WELNONO.DAL_WELNONO.clsWELNONO
    Private objseq As New WELNONOFRW.FRW.TTSeqCreator.DAComCon_SeqCreator
    Private objuna As New WELNONOFRW.FRW.TTUnAuthorized.TTUnAuthorized
    Private objBSGen As New WELNONO.WELNONOGEN.clsWELNONOGEN
    Private objadd As New DAL_Address
    Private strTempLink As String
    Private objBSyGen As New WELNONO.WELNONOGEN.clsWELNONOGEN
    Private objTTDepr As New WELNONOFRW.FRW.TTDeveloper.StrManip
    Private objBConfg As New WELNONOFRW.FRW.CBS_Config.CBS_Config
    Private objUnAuth As New WELNONOFRW.FRW.TTUnAuthorized.TTUnAuthorized

    ''' <summary>
    ''' Entity collection that FuncGetXMLString fills from the request envelope. FnRtnEntColValue
    ''' reads its ev-prefixed keys and FuncSetXMLString writes it back into the reply, so it carries
    ''' request context through every method and back to the screen.
    ''' </summary>
    Private ColnEntVar() As Collection

    Dim _ParentXML, _ParentScrId As String
    ''' <summary>
    ''' Per-request values kept as fields. FnAssgnEvToStr or the entry point fills them, and they
    ''' keep the previous call's values until something overwrites them.
    ''' </summary>
    Dim strCrtdBy, StrMnuId, StrChrgId, strapprove, strPKID, StrBrId, strchecksum, StrCommitFld, stradd, strCrtdDtTime As String
    Dim strerrmsg, strlang, strOPRTN, strScrMnVal, StrFldNm, StrtblNm, mode, strconn, strPrdId, strSellerCode As String
    Dim StrOprBrId, strtxnflag, strScrID, strScrMVal, stropbrid As String
    Dim strNameOfSecurity, StrAcctID, StrDateOfIssue, StrDateOfPurchase, strPeriodInDays, StrPeriodInMonths, StrPeriodInYears As String
    Dim StrNoOfUnits, StrFaceValue, StrPrice, StrAmtOfInvestment, StrTxnDate, StrInterestParameters, StrROI, StrDateOfMaturity As String
    Dim Strintparameters, strNameOftheInstitution, strIssuingInstitution As String
    Dim tranmode1, tranmode2 As Boolean
    ''' <summary>
    ''' dsRtn holds the parsed screen data; every entry point that parses the request replaces it.
    ''' </summary>
    Dim dsRtn, dsBy, ds, DsSel, dss, dsdraft, dsChrgTmp, dsnew, DsObj, dsOM As New DataSet
    Dim StrSelChkLstItems() As String
    Dim inti As Integer

    ''' <summary>
    ''' Parses the request twice, first through FnAssgnEvToStr to load the context fields and then
    ''' into dsRtn. It stamps the operating branch into TBLCONTROL and echoes the screen back with
    ''' status "-1", leaving slot 2 Nothing. No database connection is opened.
    ''' </summary>
    Public Function FnInitPage(ByVal strXml As String, Optional ByVal AllowOverride As Boolean = False) As String()
        Try

            Dim strError() As String = New String() {Nothing, Nothing, Nothing}
            Dim strCrtns As New DataSet
            Dim strDBRes As String()
            strCrtns.DataSetName = "DETAIL"

            ' strCrtns only receives the first parse, whose purpose is to load the context fields;
            ' the screen data used below comes from the second parse into dsRtn.
            FnAssgnEvToStr(strXml, ColnEntVar, strCrtns)
            objXMLMsg.FuncGetXMLString(strXml, ColnEntVar, dsRtn, strerrmsg, _ScrXmlSchema)

            ' TBLCONTROL must have a row 0 with an OprBrID column, or this line throws and the
            ' exception is rethrown to the caller.
            dsRtn.Tables("TBLCONTROL").Rows(0)("OprBrID") = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evBrId")

            strError(0) = "-1"
            strError(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg)

            Return strError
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

    ''' <summary>
    ''' FnSetToDB overwrites the backing field with evScrId before using it, so a value set through
    ''' this property does not steer that method's pending-approval routing.
    ''' </summary>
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
    ''' Loads the request context into fields. It parses strXML into the class field ColnEntVar (the
    ''' Coln argument is not used for this) and into DS, reads the connection string, and copies the
    ''' user, menu, date-time, language, operation tag, branch and screen values.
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
            ' Builds the connection key from the user id, menu id and date-time, then strips the
            ' spaces. For example, user "U1", menu "M7" and date-time "10 30" give "U1M710 30",
            ' which becomes "U1M71030".
            strUnqID = strCrtdBy & StrMnuId & strCrtdDtTime

            strUnqID = Replace(strUnqID, " ", "")

            ' strUsrID and strDtTime receive the same values as strCrtdBy and strCrtdDtTime. Both
            ' pairs are read by other methods, so both must be kept in step.
            strUsrID = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evUsrId")
            strDtTime = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evDateTime")
        Catch ex As Exception
            Throw

        End Try
    End Function

    ''' <summary>
    ''' Saves the screen according to evOprtnTag. NC or GC creates the record and queues a pending
    ''' copy, MC modifies and queues, A approves, and R rejects. One connection keyed by strUnqID
    ''' serves the whole call. MC and R return StrRet from inside their branch; the other tags fall
    ''' through to the shared tail and return strLclRet.
    ''' </summary>
    Public Function FnSetToDB(ByVal strXml As String, ByVal AllowOverride As String) As String()

        Try
            Dim strPrdCode, strPeriodicity, strPaymentType, strChrgCalctType, strCurrency, strAmtIsPercent As String
            Dim strTxnCode As String
            Dim strChrgLvlDeterms As String
            Dim lngrn As Long
            Dim StrRcd As String()
            Dim TrnUnqID As String
            Dim chkOprn As String
            Dim intReccnt As Integer
            Dim strScrChangAppr, strScrChangDraft, strScrChangOp, strScrChangUnathorz, strScrChangAuthor As String
            Dim DSDR As String()
            Dim dsdraft As New DataSet
            Dim ChrgDsDR As String()
            Dim ChrgaRet() As String = New String() {Nothing, Nothing, Nothing}
            Dim dsdraftinsert As New DataSet
            Dim dsChrgTmp As New DataSet
            Dim strOprID As String = "0"
            Dim intchrglinecnt As Integer
            Dim intLinecnt As Integer
            Dim StrChrgId As String
            Dim LintMaxchrgLvl As Integer
            Dim StrMaxChrgLvl As String
            Dim StrUnAuthRet() As String
            Dim strWhr, StrAuth As String
            Dim dsUnAuth As New DataSet
            Dim strNewPlainContent As String
            Dim strPrdValue, strPartyCode, strProductName, strProductDesc, strExpiryDate As String
            Dim strPartiesReplaced, strPartyName, strDateOfReplacement, strBusDate, strchkLstItems As String

            ' Commit flag read by the Finally block. It stays "-1" on a normal exit and becomes
            ' "0" only in Catch, so Finally commits when no exception escaped and rolls back
            ' otherwise.
            StrCommitFld = "-1"

            FnAssgnEvToStr(strXml, ColnEntVar, ds)
            objXMLMsg.FuncGetXMLString(strXml, ColnEntVar, dsRtn, strerrmsg, _ScrXmlSchema)
            ' These reads are preconditions. Tables(0) row 0 needs ProductCode, ProductName and
            ' ExpiryDate. TBLCONTROL needs PartyCode, ProductDesc, PartsReplaced, PartyName,
            ' DateOfReplacement and ProductCode. TBLCONTROLDEF needs HDU_PK_ID. A missing table,
            ' row or column, or a DBNull converted to String, throws; Catch then clears the commit
            ' flag and rethrows.
            strPrdValue = dsRtn.Tables(0).Rows(0)("ProductCode")

            strPKID = dsRtn.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID")


            strScrMnVal = dsRtn.Tables(0).Rows(0)("ProductCode")
            strPartyCode = dsRtn.Tables("TBLCONTROL").Rows(0)("PartyCode")
            strScrMnVal = dsRtn.Tables(0).Rows(0)("ProductCode")
            strProductName = dsRtn.Tables(0).Rows(0)("ProductName")
            strProductDesc = dsRtn.Tables("TBLCONTROL").Rows(0)("ProductDesc")
            strExpiryDate = dsRtn.Tables(0).Rows(0)("ExpiryDate")

            strPartiesReplaced = dsRtn.Tables("TBLCONTROL").Rows(0)("PartsReplaced")
            strPartyName = dsRtn.Tables("TBLCONTROL").Rows(0)("PartyName")
            strDateOfReplacement = dsRtn.Tables("TBLCONTROL").Rows(0)("DateOfReplacement")
            strTblName = dsRtn.Tables(0).TableName
            StrDispFld = dsRtn.Tables("TBLCONTROL").Rows(0)("ProductCode")


            strPKID = dsRtn.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID")


            strScrMnVal = dsRtn.Tables(0).Rows(0)("ProductCode")

            strTblName = dsRtn.Tables(0).TableName
            StrDispFld = dsRtn.Tables("TBLCONTROL").Rows(0)("ProductCode")

            strCrtdBy = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evUsrId")
            strDtTime = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evDateTime")
            ' _ParentMnuId takes the screen id here, so the parent-menu routing below runs
            ' whenever evScrId is non-empty.
            _ParentMnuId = objBSyGen.FnRtnEntColValue(ColnEntVar, "evScrId")

            strPrdCode = dsRtn.Tables(0).Rows(0)("ProductCode")
            strBusDate = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBusnsDt")
            ' The user id doubles as the checklist-items argument that the create branch hands to
            ' FnInsertUnAuth.
            strchkLstItems = objBSyGen.FnRtnEntColValue(ColnEntVar, "evUsrId")
            ' Opens the connection that this call's transactions use. A transaction begins only
            ' when the operation tag matches one of the branches below.
            tranmode1 = objtxn.FuncCreateConnection(strUnqID, strconn)

            ' "NC" and "GC" both create. Each branch that writes begins a transaction, at
            ' read-uncommitted level.
            If strOPRTN = "NC" Or strOPRTN = "GC" Then
                tranmode2 = objtxn.FuncBeginTransaction(strUnqID, TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.TnxLvl_ReadUnCommitted)


                ' The whole screen data set, serialised to XML, is what gets stored as the pending
                ' copy.
                strScrChangDraft = objTDll.FnDSToXML(dsRtn)

                ' A pending record is inserted only when FnFetchFrmUnAuth answers "0" for this
                ' screen, key value and branch. Any other answer leaves the queue as it is, and
                ' the create still goes ahead.
                If _ParentMnuId <> "" Then
                    Ret = objuna.FnFetchFrmUnAuth(strUnqID, _ParentMnuId, strScrMnVal, StrOprBrId)
                    If Ret(0) = "0" Then Ret = objuna.FnInsertUnAuth(strUnqID, _ParentMnuId, strScrMnVal, StrOprBrId, StrDispFld, strchkLstItems, strBusDate, strScrChangDraft)
                End If


                strScrChangAppr = "Y"
                ' Status "-1" with P006 when the DAL returns "-1"; otherwise status "0" with E001,
                ' and the pending copy is rolled back.
                strLclRet = objdal.FuncHO_sMasterCreation(strUnqID, strCrtdBy, strDtTime, dsRtn.GetXml, strerrmsg, _ScrXmlSchema)

                ' The success path has no explicit commit here. The Finally block commits it
                ' because StrCommitFld is still "-1".
                If strLclRet(0) = "-1" Then
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P006", "Process", objTDll.FNReadResource("P006", strlang, "MSG"), "")
                    strLclRet(0) = "-1"
                Else
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "E001", "ERROR", objTDll.FNReadResource("E001", strlang, "MSG"), "")
                    strLclRet(0) = "0"
                    objtxn.FuncRollbackTransaction(strUnqID)
                End If
            ElseIf strOPRTN = "MC" Then
                tranmode2 = objtxn.FuncBeginTransaction(strUnqID, TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.TnxLvl_ReadUnCommitted)
                strScrChangOp = objTDll.FnDSToXML(dsRtn)
                strScrChangUnathorz = objTDll.FnDSToXML(dsRtn)
                ' Routing of the pending copy on modify. With a screen id, the fetch under that id
                ' decides: on "0", insertion is tried under the screen id and, if that answers
                ' "-1", retried under the menu id. Any other fetch answer, or an empty screen id,
                ' sends the insertion straight to the menu id. For example, a fetch answering "1"
                ' for screen "S1" inserts under the menu id.
                If _ParentMnuId <> "" Then
                    strLclRet = objUnAuth.FnFetchFrmUnAuth(strUnqID, _ParentMnuId, strScrMnVal, StrOprBrId)
                    If strLclRet(0) = "0" Then
                        strLclRet = objUnAuth.FnInsertUnAuth(strUnqID, _ParentMnuId, strScrMnVal, StrOprBrId, strPrdCode, strUsrID, strBusDate, strScrChangOp)
                        If strLclRet(0) = "-1" Then
                            strLclRet = objUnAuth.FnInsertUnAuth(strUnqID, StrMnuId, strScrMnVal, StrOprBrId, strPrdCode, strUsrID, strBusDate, strScrChangOp)
                            If strLclRet(0) <> "-1" Then
                                strNewPlainContent = "0"
                            End If
                        Else
                            strNewPlainContent = "0"
                        End If
                    Else
                        strLclRet = objUnAuth.FnInsertUnAuth(strUnqID, StrMnuId, strScrMnVal, StrOprBrId, strPrdCode, strUsrID, strBusDate, strScrChangOp)
                        If strLclRet(0) <> "-1" Then
                            strNewPlainContent = "0"
                        End If
                    End If
                Else
                    strLclRet = objUnAuth.FnInsertUnAuth(strUnqID, StrMnuId, strScrMnVal, StrOprBrId, strPrdCode, strUsrID, strBusDate, strScrChangOp)
                    If strLclRet(0) <> "-1" Then
                        strNewPlainContent = "0"
                    End If

                End If

                ' This branch commits explicitly when the modification answers "-1" and rolls back
                ' otherwise, all before its early return.
                strLclRet = objdal.FuncHO_sMasterModification(strUnqID, strCrtdBy, strDtTime, dsRtn.GetXml, strerrmsg, _ScrXmlSchema)

                If strLclRet(0) = "-1" Then
                    StrRet(0) = "-1"
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P001", "Process", objTDll.FNReadResource("P001", strlang, "MSG"), "")
                    objtxn.FuncCommitTransaction(strUnqID)
                Else
                    StrRet(0) = "0"
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "E001", "Error", objTDll.FNReadResource("E001", strlang, "MSG"), "")
                    objtxn.FuncRollbackTransaction(strUnqID)
                End If

                ' Early return with StrRet, the shared class array. Slot 2 keeps whatever it held
                ' before this call.
                StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg)
                Return StrRet

            ElseIf strOPRTN = "A" Then
                tranmode2 = objtxn.FuncBeginTransaction(strUnqID, TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.TnxLvl_ReadUnCommitted)
                strScrChangAuthor = objTDll.FnDSToXML(dsRtn)


                Dim objAuth As New WELNONOFRW.FRW.TTUnAuthorized.TTUnAuthorized
                Dim dsRet As New DataSet
                Dim Objtranxml As New WELNONOFRW.FRW.TTDeveloper.StrManip
                ' FnApprove's status decides everything below, and only "1" writes to the
                ' database. "2" to "5" append their message and answer status "0".
                Dim AuthorStatus() As String = objAuth.FnApprove(strUnqID, StrMnuId, strScrMnVal, StrOprBrId, strUsrID, strBusDate)
                Select Case AuthorStatus(0)
                    Case "1"
                        ' ApprovePrdService answering "-1" counts as failure here, the opposite of
                        ' the create and modify DAL calls. The status becomes "0", E001 is added,
                        ' and the approval is rolled back.
                        strLclRet = objdal.ApprovePrdService(strUnqID, strScrMnVal, strScrChangAuthor)
                        If strLclRet(0) = "-1" Then
                            strLclRet(0) = "0"
                            strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "E001", "Error", objTDll.FNReadResource("E001", strlang, "MSG"), "")
                            objtxn.FuncRollbackTransaction(strUnqID)
                        Else
                            ' On success, the pending records for this menu and key are removed
                            ' inside the same transaction before the commit. StrRet(0) is set, but
                            ' this branch returns strLclRet from the shared tail, and that array's
                            ' slot 0 then holds FnDelUnAuthRecs's status.
                            strLclRet = objAuth.FnDelUnAuthRecs(strUnqID, StrMnuId, strScrMnVal, strlang)
                            StrRet(0) = "-1"
                            strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P003", "Process", objTDll.FNReadResource("P003", strlang, "MSG"), "")
                            objtxn.FuncCommitTransaction(strUnqID)
                        End If
                    Case "2"
                        strWhr = "P014"
                    Case "3"
                        strWhr = "P007"
                    Case "4"
                        strWhr = "V040"
                    Case "5"
                        strWhr = "P008"
                End Select
                ' strWhr starts as Nothing, and VB compares a Nothing string as equal to "". So
                ' case "1", and any status outside "1" to "5", skip this message.
                If strWhr <> "" Then
                    strLclRet(0) = "0"
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, strWhr, "Process", Objtranxml.FNReadResource(strWhr, strlang, "MSG"), "")
                End If


            End If


            ' Reject is a separate If rather than part of the chain above, but only one tag value
            ' can match, so at most one of the two blocks runs.
            If strOPRTN = "R" Then
                tranmode2 = objtxn.FuncBeginTransaction(strUnqID, TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.TnxLvl_ReadUnCommitted)

                strScrChangAuthor = objTDll.FnDSToXML(dsRtn)

                ' FnRejectPrdService answering "-1" means failure: status "0", E001 and a
                ' rollback. Any other answer deletes the pending records, adds P004 and commits.
                strLclRet = objdal.FnRejectPrdService(strUnqID, strScrMnVal, strScrChangAuthor)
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
            ' Create, approve and any other operation tag end here. strLclRet holds what the last
            ' call that filled it returned ("0" for a refused or failed approval), with slot 1 replaced by the response XML.
            strScrChangXML = objTDll.FnDSToXML(dsRtn)
            strLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg)
            Return strLclRet

        Catch ex As Exception
            StrCommitFld = "0"
            Throw
        Finally
            ' This also runs after the early returns in MC and R, so their own commit or rollback
            ' is followed by this one, and the connection is closed on every exit.
            If StrCommitFld = "-1" Then
                objtxn.FuncCommitTransaction(strUnqID)
            Else
                objtxn.FuncRollbackTransaction(strUnqID)
            End If

            objtxn.FuncCloseConnection(strUnqID)
        End Try
    End Function
    Dim strerrmsg1, SelectedItems As String
    ''' <summary>
    ''' Copies branch, product and account from the CUS_tCusMst and CUS_tShrAcctMst tables of ds
    ''' into fields. When strLclRet reports status "0", its message XML in slot 1 is carried into
    ''' strerrmsg. strLclRet is ByRef, so the caller's array receives any changes made here.
    ''' </summary>
    Public Function FnChkChildApproval(ByVal strUnqID As String, ByVal ds As DataSet, ByRef strLclRet() As String) As String()
        Dim intCount, i As Integer
        Dim dsExistStop As DataSet
        Dim strDBRes(2) As String
        Dim strBusDate, strAccountId As String
        Try
            ' Each of these tables needs at least a row 0, and a DBNull value throws on conversion
            ' to String.
            strBusDate = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evBusnsDt")
            StrBrId = ds.Tables("CUS_tCusMst").Rows(0)("BrID")
            strPrdId = ds.Tables("CUS_tShrAcctMst").Rows(0)("PrdID")
            strAccountId = ds.Tables("CUS_tShrAcctMst").Rows(0)("AcctID")
            If strLclRet(0) = "0" Then strerrmsg = strLclRet(1)
            dsExistStop = New DataSet
            If strDBRes(0) = "0" Then
                dsExistStop = objTDll.FnXMLToDS(strDBRes(1), "")
                intCount = dsExistStop.Tables(0).Rows.Count - 1
                For i = 0 To intCount
                    strLclRet(0) = strDBRes(0)
                    strerrmsg1 = objTDll.FNReadResource(dsExistStop.Tables(0).Rows(i)("ERRORNO"), strlang, "MSG")
                    Dim strMsgPar As String = WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage.FnAssgnMsgParam(dsExistStop.Tables(0).Rows(i)("VALUE"), strerrmsg1)
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, dsExistStop.Tables(0).Rows(i)("ERRORNO"), "ERROR", strMsgPar, "")
                    strLclRet(1) = strerrmsg
                Next
            End If
        Catch ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Loads data for the screen according to evOprtnTag. M checks that the product may be modified
    ''' and then fetches it, N fetches product defaults, U loads the pending copy, and V shows the
    ''' stored record. Only a connection is opened, and Finally closes it. M returns from inside its
    ''' branch; every other tag falls through to the tail, which sets evTaskName and returns StrRet.
    ''' </summary>
    Public Function FnFetchFrmDB(ByVal strXml As String, Optional ByVal AllowOverride As Boolean = False) As String()

        Dim Ret As String

        Dim DsRet, dsRet1 As DataSet
        Dim ssqlstr As String
        Dim PrdId As String
        Dim objXMLMessage As New WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage
        Dim strPrdCode, strMainVal, strPartyCode, strProductName, strProductDesc, strExpiryDate As String
        Dim strPartiesReplaced, strPartyName, strDateOfReplacement As String
        Try
            FnAssgnEvToStr(strXml, ColnEntVar, ds)
            objXMLMsg.FuncGetXMLString(strXml, ColnEntVar, dsRtn, strerrmsg, _ScrXmlSchema)
            ' Rebuilt without the space removal that FnAssgnEvToStr applies, so here the key keeps
            ' any spaces in the date-time. Every connection call in this method uses this same
            ' value.
            strUnqID = strCrtdBy & StrMnuId & strCrtdDtTime
            ' The same column preconditions as in FnSetToDB apply: TBLCONTROL, TBLCONTROLDEF and
            ' Tables(0) row 0 must carry these fields as non-null values.
            strPrdCode = dsRtn.Tables("TBLCONTROL").Rows(0)("ProductCode")
            strMainVal = dsRtn.Tables(0).Rows(0)("ProductCode")
            strPKID = dsRtn.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID")


            strScrMnVal = dsRtn.Tables(0).Rows(0)("ProductCode")
            strPartyCode = dsRtn.Tables("TBLCONTROL").Rows(0)("PartyCode")
            strScrMnVal = dsRtn.Tables(0).Rows(0)("ProductCode")
            strProductName = dsRtn.Tables(0).Rows(0)("ProductName")
            strProductDesc = dsRtn.Tables("TBLCONTROL").Rows(0)("ProductDesc")
            strExpiryDate = dsRtn.Tables(0).Rows(0)("ExpiryDate")

            strPartiesReplaced = dsRtn.Tables("TBLCONTROL").Rows(0)("PartsReplaced")
            strPartyName = dsRtn.Tables("TBLCONTROL").Rows(0)("PartyName")
            strDateOfReplacement = dsRtn.Tables("TBLCONTROL").Rows(0)("DateOfReplacement")
            strTblName = dsRtn.Tables(0).TableName
            StrDispFld = dsRtn.Tables("TBLCONTROL").Rows(0)("ProductCode")
            tranmode1 = objtxn.FuncCreateConnection(strUnqID, strconn)

            If strOPRTN = "M" Then
                objBL.ScrXmlSchema = _ScrXmlSchema

                ' FnWhterFrModifyPrdService returns a single string. Only "-1" lets the modify go
                ' ahead; anything else refuses with a V194 validation message and status "0".
                Ret = objdal.FnWhterFrModifyPrdService(strUnqID, strPrdCode)
                If Ret = "-1" Then
                    ' On "-1", row 0 of the returned XML supplies party name, party code, parts
                    ' replaced and replacement date, overwriting what the screen sent. The product
                    ' code and expiry date stay as sent.
                    strLclRet = objdal.FuncHO_SelAMCProductServices(strUnqID, strMainVal, strExpiryDate)
                    If strLclRet(0) = "-1" Then
                        DsRet = New DataSet
                        dsAdd = New DataSet
                        dsAdd = objTDll.FnXMLToDS(strLclRet(1), "")

                        Dim rw As DataRow
                        rw = dsRtn.Tables("TBLCONTROL").Rows(0)

                        dsRtn.Tables("TBLCONTROL").Rows(0)("PartyName") = dsAdd.Tables(0).Rows(0)("PartyName")
                        dsRtn.Tables("TBLCONTROL").Rows(0)("PartyCode") = dsAdd.Tables(0).Rows(0)("PartyCode")
                        dsRtn.Tables("TBLCONTROL").Rows(0)("PartsReplaced") = dsAdd.Tables(0).Rows(0)("PartsReplaced")
                        dsRtn.Tables("TBLCONTROL").Rows(0)("DateOfReplacement") = dsAdd.Tables(0).Rows(0)("DateOfReplacement")

                        StrRet(0) = "-1"


                        rw = Nothing


                    End If
                    ' Status mapping for M: a fetch answering "0" gives status "1" with V017, a
                    ' validation result rather than a failure, and any other answer gives "-1".
                    ' For example, a fetch of {"0", ...} returns {"1", xml}, and {"-1", data}
                    ' returns {"-1", xml with the copied fields}.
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
                objBL.ScrXmlCaption = _ScrXmlCaption
                ' StrRet becomes the DAL's own array here, so the tail writes the reply XML into
                ' that array.
                StrRet = objdal.FuncHo_AMCProduct(strUnqID, strMainVal, AllowOverride)
                If StrRet(0) = "-1" Then
                    Dim dsRet3 As New DataSet
                    dsRet3 = objTDll.FnXMLToDS(StrRet(1), "")
                    ' Expiry date, party name and party code come from row 0 of the DAL result.
                    dsRtn.Tables(0).Rows(0)("ExpiryDate") = dsRet3.Tables(0).Rows(0)("ExpiryDate")
                    dsRtn.Tables("TBLCONTROL").Rows(0)("PartyName") = dsRet3.Tables(0).Rows(0)("PartyName")
                    dsRtn.Tables("TBLCONTROL").Rows(0)("PartyCode") = dsRet3.Tables(0).Rows(0)("PartyCode")
                    ' The replacement date is the first 10 characters of evDateTime; Left returns
                    ' the whole string when it is shorter than that.
                    dsRtn.Tables("TBLCONTROL").Rows(0)("DateOfReplacement") = Microsoft.VisualBasic.Left(objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evDateTime"), 10)
                Else
                    StrRet(0) = "-1"
                End If

            ElseIf strOPRTN = "U" Then  'To Fetch Un-Authorised Data

                Dim strPKValues As String
                Dim strUnAuth As String()

                ' The pending record is looked up by the primary-key value held in
                ' TBLCONTROLDEF.HDU_PK_ID.
                strPKValues = dsRtn.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID")
                strUnAuth = objUnAuth.FnGETUnAuth(strUnqID, strPKValues)
                ' The pending store returns XML whose first table's first cell is itself the saved
                ' screen XML. It is therefore decoded twice, and dsRtn is replaced wholesale by
                ' the stored screen.
                If strUnAuth(0) = "-1" Then
                    dsRtn = objTTDepr.FnXMLToDS(strUnAuth(1), "")
                    dsRtn = objTTDepr.FnXMLToDS(dsRtn.Tables(0).Rows(0).Item(0), "")
                    StrRet(0) = "-1"
                Else
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "V017", "PROCESS", objTTDepr.FNReadResource("V017", strlang, "MSG"), "")
                    StrRet(0) = "0"
                End If


            ElseIf strOPRTN = "V" Then ''For View Data
                Dim dsTemp As New DataSet
                Dim HOresult As New DataSet
                Dim strComp As New DataSet
                Dim dsRet5 As New DataSet
                Dim strPrm As New DataSet
                Dim retprm As String
                Dim strNewPlainContent As String

                ' Only an answer of "-1" leads to the fetch; any other answer replies with P019
                ' and status "0".
                strNewPlainContent = objdal.FnIDCheckPrdService(strUnqID, strScrMnVal)
                If strNewPlainContent = "0" Then
                    strLclRet(0) = "0"
                End If

                If strNewPlainContent = "-1" Then
                    StrRet = objdal.FuncHO_SelAMCProductServices(strUnqID, strMainVal, strExpiryDate)

                    If StrRet(0) = "-1" Then
                        Dim dsFetch As New DataSet
                        Dim dsFetchNew As New DataSet

                        dsTemp = objTDll.FnXMLToDS(StrRet(1), "")

                        strPrm = New DataSet

                        strPrm = objTDll.FnXMLToDS(StrRet(1), "")
                        ' Fields are copied only when the decoded set has a table named "Table"
                        ' that holds rows. Otherwise the screen goes back unchanged.
                        If dsTemp.Tables.Contains("Table") Then
                            If dsTemp.Tables("Table").Rows.Count > 0 Then
                                ' The values come from strPrm, a second decode of the same XML, so
                                ' they match dsTemp row for row.
                                dsRtn.Tables(0).Rows(0)("ExpiryDate") = strPrm.Tables(0).Rows(0)("ExpiryDate")
                                dsRtn.Tables("TBLCONTROL").Rows(0)("PartyName") = strPrm.Tables(0).Rows(0)("PartyName")
                                dsRtn.Tables("TBLCONTROL").Rows(0)("PartyCode") = strPrm.Tables(0).Rows(0)("PartyCode")
                                dsRtn.Tables("TBLCONTROL").Rows(0)("PartsReplaced") = strPrm.Tables(0).Rows(0)("PartsReplaced")
                                dsRtn.Tables("TBLCONTROL").Rows(0)("DateOfReplacement") = Microsoft.VisualBasic.Left(objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evDateTime"), 10)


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
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P019", "PROCESS", objTDll.FNReadResource("P019", strlang, "MSG"), "")

                End If
            End If
            ' Sets evTaskName in the entity collection before serialising, so every reply that
            ' reaches this tail carries "ChkLstBoxLoad" back to the screen.
            objWELNONOGEN.FnChngEntColValues(ColnEntVar, "evTaskName", "ChkLstBoxLoad")
            StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg)
            Return StrRet
        Catch ex As Exception
            Throw
        Finally
            objtxn.FuncCloseConnection(strUnqID)
        End Try
    End Function


    ''' <summary>
    ''' Deletes the product service named by ProductCode in Tables(0) row 0 and removes its pending
    ''' records. Context comes straight from the entity collection instead of FnAssgnEvToStr, so
    ''' strconn is read through objBConfg and strUnqID is built without the space removal. Finally
    ''' closes the connection under the same key.
    ''' </summary>
    Public Function FnDeleteFrmDB(ByVal strXml As String, Optional ByVal AllowOverride As Boolean = False) As String()
        Dim strUserID As String
        Dim tranmode2 As Boolean
        Dim lngrn As Long
        Dim RetStr As String()
        Dim strerrcode, objResource As String
        Dim strLogDt, strDateTime As String
        Dim StrTrnCd, strPrdCode As String
        Dim strScheduleDsrc As String
        Dim strWhr As String
        Try
            RetStr = New String() {Nothing, Nothing, Nothing}

            objXMLMsg.FuncGetXMLString(strXml, ColnEntVar, dsRtn, strerrmsg, _ScrXmlSchema)

            strScrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evScrId")
            strUsrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evUsrId")
            strOPRTN = objBSyGen.FnRtnEntColValue(ColnEntVar, "evOprtnTag")
            StrMnuId = objBSyGen.FnRtnEntColValue(ColnEntVar, "evMnuId")
            strLogDt = objBSyGen.FnRtnEntColValue(ColnEntVar, "evLogDt")
            strDateTime = objBSyGen.FnRtnEntColValue(ColnEntVar, "evDateTime")
            StrOprBrId = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBrID")
            strlang = objBSyGen.FnRtnEntColValue(ColnEntVar, "evUsrBrwLang")
            StrBrId = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBrId")
            strUnqID = strUsrID & StrMnuId & strDateTime
            strconn = objBConfg.GetCnStr
            objtxn.FuncCreateConnection(strUnqID, strconn)


            StrTrnCd = "INT_tAcctMst"
            strPrdCode = dsRtn.Tables(0).Rows(0)("ProductCode")
            ' FnDeletePrdService answering "-1" counts as failure: E001, status "0" and a
            ' rollback. Any other answer deletes the pending records for this menu and product,
            ' adds P002 and commits.
            strLclRet = objdal.FnDeletePrdService(strUnqID, strPrdCode, strWhr)
            If strLclRet(0) = "-1" Then
                RetStr(0) = "0"
                strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "E001", "Error", objTDll.FNReadResource("E001", strlang, "MSG"))
                objtxn.FuncRollbackTransaction(strUnqID)

            Else

                strLclRet = objuna.FnDelUnAuthRecs(strUnqID, StrMnuId, strPrdCode, strlang)
                RetStr(0) = "-1"
                strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P002", "Process", objTDll.FNReadResource("P002", strlang, "MSG"))
                objtxn.FuncCommitTransaction(strUnqID)
            End If
            RetStr(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg)

            Return RetStr
        Catch ex As Exception
            Throw
        Finally
            objtxn.FuncCloseConnection(strUnqID)
        End Try
    End Function

    Dim dssnew, dssupd, dsreturn As New DataSet
    Private Function FnAssignDescrFlds(ByVal ds As DataSet)
        Try

            Dim strExistRet As String()
            Dim dsTemp2 As New DataSet

            If strExistRet(0) = "-1" Then
                dsTemp2 = objTheDll.FnXMLToDS(strExistRet(1), "")

                ds.Tables("FAM_tMasterCreation").Columns.Add("DSellerCode")
            End If

            ds.Tables("FAM_tMasterCreation").Rows(0)("DSellerCode") = dsTemp2.Tables(0).Rows(0)("SellerCode")

        Catch ex As Exception
            Throw
        End Try
    End Function


    ''' <summary>
    ''' Returns drop-down list items as XML. FnAssgnEvToStr parses the request into the field ds
    ''' (Me.ds, not the local ds) and sets strUnqID and strconn. ObjWELNONO.FnRtnListItem then runs
    ''' the lookup for strPurpose with the parameter names in lstColln and the values in vlstColln,
    ''' and the result set is serialised.
    ''' </summary>
    Public Function FnRtnListItem(ByVal strPurpose As String, ByVal strxml As String) As String
        Dim lstColln As New Collection
        Dim vlstColln As New Collection
        Dim ds As New DataSet

        Try
            FnAssgnEvToStr(strxml, ColnEntVar, Me.ds)
            objtxn.FuncCreateConnection(strUnqID, strconn)
            ' Only LCharge passes a parameter. PrdID comes from CUS_tShrAcctMst row 0, and an
            ' empty table or a DBNull gives "Manual". If the column is absent, strPrdId keeps
            ' whatever the field last held, for example the value left by an earlier
            ' FnChkChildApproval.
            If strPurpose = "LCharge" Then
                If Me.ds.Tables("CUS_tShrAcctMst").Columns.Contains("PrdID") Then
                    If Me.ds.Tables("CUS_tShrAcctMst").Rows.Count > 0 Then
                        If IsDBNull(Me.ds.Tables("CUS_tShrAcctMst").Rows(0)("PrdID")) Then
                            strPrdId = "Manual"
                        Else
                            strPrdId = Me.ds.Tables("CUS_tShrAcctMst").Rows(0)("PrdID")
                        End If
                    Else
                        strPrdId = "Manual"

                    End If
                End If
                ' Names and values go into two collections in the same order, so their positions
                ' pair @P_PrdID with its value.
                lstColln.Add("@P_PrdID")
                vlstColln.Add(strPrdId)
            End If

            ObjWELNONO.FuncInitComp()
            DsObj = ObjWELNONO.FnRtnListItem(strUnqID, strPurpose, vlstColln, lstColln)

            FnRtnListItem = objTDll.FnDSToXML(DsObj)


            Return FnRtnListItem
        Catch ex As Exception
            Throw
        Finally
            objtxn.FuncCloseConnection(strUnqID)
        End Try
    End Function


    Dim dsAddRef, dsAdd, dsDesc As New DataSet
    Dim strUnqID, strUsrID, strDtTime As String
    Dim StrRet(2), StrUnRet(2), StrAddRet(2), StrRetLcl(2), strChargeID(2), Ret(2), RetDesc(2), strLclRet(2), strAppRet(2) As String
    Dim DRW As DataRow
    Dim dradd As DataRow
    Dim IntVald As Integer

    Dim strScrChangXML, _ParentMnuId As String


    'Variable declartion starts here
    Dim StrMsgID, StrMsgParam, strTblName, StrDispFld As String
    Dim strscreenxml As String
    ''' <summary>
    ''' Handles a screen event by parsing the request into dsOM and sending it back with status
    ''' "-1". The connection it opens is closed in Catch before the rethrow, and again in Finally.
    ''' </summary>
    Public Function FnCallFrmUIEvent(ByVal xmlstr As String, ByVal ctrlname As String, ByVal Eventname As String, Optional ByVal AllowOverride As Boolean = False)
        Try
            Dim lngrn As Long
            Dim dsHOVal, dstemp, ds As DataSet
            Dim ROW As DataRow
            Dim bsadd As Boolean

            dsHOVal = New DataSet
            dstemp = New DataSet
            ds = New DataSet
            Dim dsdftVal As New DataSet
            Dim strChargeID(2) As String
            Dim DsRet As New DataSet
            Dim DsCtrlVal As New DataSet
            Dim StrAddRet(2) As String
            Dim dsval As New DataSet
            Dim DrRow As DataRow
            Dim strDelId As String
            strLclRet(0) = "-1"
            FnAssgnEvToStr(xmlstr, ColnEntVar, Me.ds)
            Dim Ret() As String = New String() {Nothing, Nothing, Nothing}
            objXMLMsg.FuncGetXMLString(xmlstr, ColnEntVar, dsOM, strerrmsg, _ScrXmlSchema)
            ' These locals shadow the same-named fields, but strUnqID is the field, so the key
            ' built here stays visible to later calls on this instance.
            Dim strUsrID, strLogdt, strDtTime, strBusDate As String

            strUsrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evUsrId")
            StrMnuId = objBSyGen.FnRtnEntColValue(ColnEntVar, "evMnuId")
            strLogdt = objBSyGen.FnRtnEntColValue(ColnEntVar, "evLogDt")
            strDtTime = objBSyGen.FnRtnEntColValue(ColnEntVar, "evDateTime")
            strBusDate = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBusnsDt")
            strlang = objBSyGen.FnRtnEntColValue(ColnEntVar, "evUsrBrwLang")
            strOPRTN = objBSyGen.FnRtnEntColValue(ColnEntVar, "evOprtnTag")
            strUnqID = strUsrID & StrMnuId & strDtTime

            strconn = objBConfg.GetCnStr
            objtxn.FuncCreateConnection(strUnqID, strconn)

            Ret(0) = "-1"
            Ret(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, strerrmsg)

            Return Ret
        Catch ex As Exception
            objtxn.FuncCloseConnection(strUnqID)
            Throw
        Finally
            objtxn.FuncCloseConnection(strUnqID)
        End Try
    End Function


    ''' <summary>
    ''' Sets control states for the customer detail and family grid controls through FnTaskGroup.
    ''' The flag arguments follow FnTaskGroup's order: enable, visible, read-only, row hide and
    ''' clear. The mode, and whether strCons is "I", choose one of four flag patterns applied to the
    ''' same list of controls.
    ''' </summary>
    Public Function Fntask(ByVal ds As DataSet, Optional ByVal strmode As String = "", Optional ByVal strCons As String = "I") As DataSet
        Try
            Dim bOKUpd, bOKIns As Boolean
            bOKUpd = False
            ' "U" and "H" both collapse to "ReadOnly", so they take the same patterns as an
            ' explicit "ReadOnly".
            If strmode = "U" Then strmode = "ReadOnly"
            If strmode = "H" Then strmode = "ReadOnly"

            ' "AM" is not "ReadOnly", so after these two controls are made read-only it also takes
            ' the editable patterns below.
            If strmode = "AM" Then
                FnTaskGroup(ds, "TXTConstCode", "y", "y", "y", "n", "n", Nothing, True)
                FnTaskGroup(ds, "TXTPrdID", "y", "y", "y", "n", "n", Nothing, True)

            End If

            If strmode <> "ReadOnly" Then
                ' Editable with strCons "I": each control is enabled and visible, with read-only,
                ' row hide and clear all "n".
                If strCons = "I" Then

                    FnTaskGroup(ds, "CBOEducation", "y", "y", "n", "n", "n", Nothing, True)
                    FnTaskGroup(ds, "CBOOccupation", "y", "y", "n", "n", "n", Nothing, True)
                    FnTaskGroup(ds, "CBOProffession", "y", "y", "n", "n", "n", Nothing, True)
                    FnTaskGroup(ds, "CBOEmployedIn", "y", "y", "n", "n", "n", Nothing, True)
                    FnTaskGroup(ds, "CBOGrade", "y", "y", "n", "n", "n", Nothing, True)
                    FnTaskGroup(ds, "TXTEmployersName", "y", "y", "n", "n", "n", Nothing, True)

                    '''''''''''''''''Family Grid Tasks'''''''''''''''''''''''''''''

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

                    ' Editable with any other strCons: only row hide is "y", and every other flag
                    ' is "n".
                    FnTaskGroup(ds, "CBOEducation", "n", "n", "n", "y", "n", Nothing, True)
                    FnTaskGroup(ds, "CBOOccupation", "n", "n", "n", "y", "n", Nothing, True)
                    FnTaskGroup(ds, "CBOProffession", "n", "n", "n", "y", "n", Nothing, True)
                    FnTaskGroup(ds, "CBOEmployedIn", "n", "n", "n", "y", "n", Nothing, True)
                    FnTaskGroup(ds, "CBOGrade", "n", "n", "n", "y", "n", Nothing, True)
                    FnTaskGroup(ds, "TXTEmployersName", "n", "n", "n", "y", "n", Nothing, True)

                    '''''''''''''''''Family Grid Tasks'''''''''''''''''''''''''''''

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

                ' Read-only with strCons "I": each control is visible and read-only but not
                ' enabled.
                If strCons = "I" Then

                    FnTaskGroup(ds, "CBOEducation", "n", "y", "y", "n", "n", Nothing, True)
                    FnTaskGroup(ds, "CBOOccupation", "n", "y", "y", "n", "n", Nothing, True)
                    FnTaskGroup(ds, "CBOProffession", "n", "y", "y", "n", "n", Nothing, True)
                    FnTaskGroup(ds, "CBOEmployedIn", "n", "y", "y", "n", "n", Nothing, True)
                    FnTaskGroup(ds, "CBOGrade", "n", "y", "y", "n", "n", Nothing, True)
                    FnTaskGroup(ds, "TXTEmployersName", "n", "y", "y", "n", "n", Nothing, True)

                    '''''''''''''''''Family Grid Tasks'''''''''''''''''''''''''''''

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

                    ' Read-only with any other strCons: each control is read-only with its row
                    ' hidden, and neither enabled nor visible.
                    FnTaskGroup(ds, "CBOEducation", "n", "n", "y", "y", "n", Nothing, True)
                    FnTaskGroup(ds, "CBOOccupation", "n", "n", "y", "y", "n", Nothing, True)
                    FnTaskGroup(ds, "CBOProffession", "n", "n", "y", "y", "n", Nothing, True)
                    FnTaskGroup(ds, "CBOEmployedIn", "n", "n", "y", "y", "n", Nothing, True)
                    FnTaskGroup(ds, "CBOGrade", "n", "n", "y", "y", "n", Nothing, True)
                    FnTaskGroup(ds, "TXTEmployersName", "n", "n", "y", "y", "n", Nothing, True)

                    '''''''''''''''''Family Grid Tasks'''''''''''''''''''''''''''''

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
            Exit Function
        Catch ex As Exception
            Throw
        End Try
    End Function
    Public Function FntaskMember(ByVal ds As DataSet, Optional ByVal strCusType As String = "", Optional ByVal strmode As String = "") As DataSet
        Try

            Exit Function
        Catch ex As Exception
            Throw
        End Try
    End Function


    ''' <summary>
    ''' _ScrXmlSchema is passed to every FuncGetXMLString call, so it has to be set before any entry
    ''' point runs.
    ''' </summary>
    Private _ScrXmlSchema As String
    Private _ScrXmlCaption As String

    Public Property ScrXmlSchema() As String
        Get
            Return _ScrXmlSchema
        End Get
        Set(ByVal value As String)
            _ScrXmlSchema = value
        End Set
    End Property

    ''' <summary>
    ''' The caption is copied to objBL in FnFetchFrmDB's N branch.
    ''' </summary>
    Public Property ScrXmlCaption() As String
        Get
            Return _ScrXmlCaption
        End Get
        Set(ByVal value As String)
            _ScrXmlCaption = value
        End Set
    End Property


    ''' <summary>
    ''' Returns the next number of sequence Purpose. Whichever path runs, GetNextValue answers XML,
    ''' and the result is the Value column of that XML's first row.
    ''' </summary>
    Public Function FnSeqNoGen(ByVal strUnqID As String, ByVal Purpose As String, ByVal strlocation As String, Optional ByVal strPrefx As String = "", Optional ByVal strSuffx As String = "") As String
        Try

            Dim strSeqNo, strValue As String

            With objseq
                strSeqNo = .GetCurrentValue(strUnqID, Purpose)
                ' An empty current value leads to InitializeSeqProperties for Purpose, and then to
                ' GetNextValue with prefix and suffix. When a current value exists, strlocation is
                ' passed as the third argument instead, and prefix and suffix are not used.
                If strSeqNo = "" Then
                    .InitializeSeqProperties(strUnqID, Purpose, 1, 1, "", "", 1, "", "", "", "")
                    strValue = .GetNextValue(strUnqID, Purpose, strPrefx, strSuffx)
                    Return objTDll.FnXMLToDS(strValue, "").Tables(0).Rows(0)("Value")
                Else
                    strValue = .GetNextValue(strUnqID, Purpose, strlocation)
                    Return objTDll.FnXMLToDS(strValue, "").Tables(0).Rows(0)("Value")
                End If
            End With
        Catch ex As Exception
            Throw
        End Try
    End Function
    Public Function FnTaskGroup(ByRef dsTask As DataSet, ByVal CtlID As String, Optional ByVal yRnEnable As Char = vbNullChar, Optional ByVal yRnVisible As Char = vbNullChar, Optional ByVal yRnReadOnly As Char = vbNullChar, Optional ByVal yRnRowHide As Char = vbNullChar, Optional ByVal yRnClearCtl As Char = vbNullChar, Optional ByVal FocusToCtlID As String = Nothing, Optional ByVal IsNewDataRow As Boolean = False)
        Try

        Catch ex As Exception
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Stamps audit and approval flags onto the ITEMDET table of strAddsXml and returns it as
    ''' attribute-format XML. ITEMDET must exist, because the DataTableCollection name indexer
    ''' returns Nothing for an unknown table and the first write would then throw.
    ''' </summary>
    Private Function FnAssignAddsToDS(ByVal Purp As String, ByVal KeyFldID As String, ByVal SubID As String, ByVal strAddsXml As String, ByVal AccessdDt As String, ByVal AccessdBy As String, ByVal Oprtn As String) As String
        Try

            Dim dsTemp As New DataSet
            Dim dsres As New DataTable
            Dim i As Integer
            Dim strRetUnAuth() As String = New String() {Nothing, Nothing, Nothing}
            Dim strXml As String

            'Load XML string into a dataset first

            dsTemp = objTDll.FnXMLToDS(strAddsXml, "")

            'If Authorization is not reqd, then set the following status flags
            If Oprtn = "NC" Or Oprtn = "GC" Then
                ' FnChkApprv answering "0" marks the item approved automatically, with approver
                ' "Auto" and AccessdDt. Any other answer leaves it pending, with APPROVE "N" and
                ' SENDTOEDIT "Y".
                strRetUnAuth = objuna.FnChkApprv(strUnqID, StrMnuId)
                If strRetUnAuth(0) = "0" Then
                    'Set flags for PURPOSE='ADD'
                    FnAssignToDS(dsTemp, "LSTAPPRVDBY", "Auto", "ITEMDET")
                    FnAssignToDS(dsTemp, "LSTAPPRVDDT", AccessdDt, "ITEMDET")
                    FnAssignToDS(dsTemp, "APPROVE", "Y", "ITEMDET")
                    FnAssignToDS(dsTemp, "REJECT", "N", "ITEMDET")
                    FnAssignToDS(dsTemp, "SENDTOEDIT", "N", "ITEMDET")
                Else 'Authorization is reqd. then set flags
                    'Set flags for PURPOSE='ADD'
                    FnAssignToDS(dsTemp, "LSTAPPRVDBY", "", "ITEMDET")
                    FnAssignToDS(dsTemp, "LSTAPPRVDDT", "", "ITEMDET")
                    FnAssignToDS(dsTemp, "APPROVE", "N", "ITEMDET")
                    FnAssignToDS(dsTemp, "REJECT", "", "ITEMDET")
                    FnAssignToDS(dsTemp, "SENDTOEDIT", "Y", "ITEMDET")
                End If
                FnAssignToDS(dsTemp, "PURPOSE", Purp, "ITEMDET")
                FnAssignToDS(dsTemp, "ID", KeyFldID, "ITEMDET")
                FnAssignToDS(dsTemp, "SUBID", SubID, "ITEMDET")
            ElseIf Oprtn = "MC" Then
                ' Modify stamps only the modifier and date. Approval flags, PURPOSE, ID and SUBID
                ' are left as they were.
                FnAssignToDS(dsTemp, "LSTMODBY", AccessdBy, "ITEMDET")
                FnAssignToDS(dsTemp, "LSTMODDT", AccessdDt, "ITEMDET")
            ElseIf Oprtn = "A" Then
                strRetUnAuth = objuna.FnChkApprv(strUnqID, StrMnuId)
                If strRetUnAuth(0) = "0" Then
                    'Set flags for PURPOSE='ADD'
                    FnAssignToDS(dsTemp, "LSTAPPRVDBY", "Auto", "ITEMDET")
                    FnAssignToDS(dsTemp, "LSTAPPRVDDT", AccessdDt, "ITEMDET")
                    FnAssignToDS(dsTemp, "APPROVE", "Y", "ITEMDET")
                    FnAssignToDS(dsTemp, "REJECT", "N", "ITEMDET")
                    FnAssignToDS(dsTemp, "SENDTOEDIT", "N", "ITEMDET")
                Else
                    ' Approve marks the item approved whatever FnChkApprv answers. Only the
                    ' automatic case also records approver "Auto" and the date.
                    FnAssignToDS(dsTemp, "APPROVE", "Y", "ITEMDET")
                    FnAssignToDS(dsTemp, "REJECT", "N", "ITEMDET")
                    FnAssignToDS(dsTemp, "SENDTOEDIT", "N", "ITEMDET")

                End If
                FnAssignToDS(dsTemp, "PURPOSE", Purp, "ITEMDET")
                FnAssignToDS(dsTemp, "ID", KeyFldID, "ITEMDET")
                FnAssignToDS(dsTemp, "SUBID", SubID, "ITEMDET")
            End If

            ' Every path stamps the creator and date, including an Oprtn outside NC, GC, MC and A,
            ' which gets nothing else.
            FnAssignToDS(dsTemp, "CRTDBY", AccessdBy, "ITEMDET")
            FnAssignToDS(dsTemp, "CRTDDT", AccessdDt, "ITEMDET")
            strXml = objTDll.FnXMLInAttrFrmt(dsTemp)
            Return strXml
        Catch ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Writes one value into the table named by TblNumber. A missing column is added as String and
    ''' the value is written to every row. An existing column gets the value only in row inti, a
    ''' class Integer that keeps its default 0 because nothing in this class assigns it. An empty
    ''' ItmVal writes nothing in either case. For example, in a 3-row table without APPROVE, "Y"
    ''' fills all 3 rows; a later "N" changes only row 0.
    ''' </summary>
    Private Function FnAssignToDS(ByRef DSet As DataSet, ByVal ItmName As String, ByVal ItmVal As String, Optional ByVal TblNumber As String = "0")
        Try

            Dim i As Integer
            If Not DSet.Tables(TblNumber).Columns.Contains(ItmName) Then
                DSet.Tables(TblNumber).Columns.Add(ItmName, System.Type.GetType("System.String"))
                For i = 0 To DSet.Tables(TblNumber).Rows.Count - 1
                    If ItmVal <> "" Then DSet.Tables(TblNumber).Rows(i)(ItmName) = ItmVal.ToString
                Next
            Else
                If ItmVal <> "" Then DSet.Tables(TblNumber).Rows(inti)(ItmName) = ItmVal.ToString
            End If


        Catch ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Adds the column unconditionally, so it must not already exist, because Columns.Add throws
    ''' DuplicateNameException for a repeated name. Only row 0 is written, so that row must exist.
    ''' </summary>
    Private Function FnAssignToDSAdd(ByRef DSet As DataSet, ByVal ItmName As String, ByVal ItmVal As String)
        Try
            DSet.Tables(0).Columns.Add(ItmName, System.Type.GetType("System.String"))
            DSet.Tables(0).Rows(0)(ItmName) = ItmVal.ToString
        Catch ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' For a new column this does the same as FnAssignToDS. When the column already exists, it
    ''' still writes every row, not just one. An empty strItmVal leaves all rows as they were.
    ''' </summary>
    Private Function FnAssignToDSApp(ByRef DSet As DataSet, ByVal strItmName As String, ByVal strItmVal As String, Optional ByVal StrTblNum As String = "0")
        Dim bColFound As Boolean = False
        Try
            Dim i As Integer
            ' The column is found by a linear scan of the names; a match ends the scan early.
            For i = 0 To DSet.Tables(StrTblNum).Columns.Count - 1
                If DSet.Tables(StrTblNum).Columns(i).ColumnName = strItmName Then
                    bColFound = True
                    Exit For
                End If
            Next
            If Not bColFound Then DSet.Tables(StrTblNum).Columns.Add(strItmName, System.Type.GetType("System.String"))
            For i = 0 To DSet.Tables(StrTblNum).Rows.Count - 1
                If strItmVal <> "" Then DSet.Tables(StrTblNum).Rows(i)(strItmName) = strItmVal.ToString
            Next

        Catch ex As Exception
            Throw
        Finally

        End Try
    End Function
End Class
End Namespace
