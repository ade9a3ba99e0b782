Imports TTDataAccess.FRW.TTDataAccess
Imports WELNONOFRW.FRW.TTSeqCreator
Imports WELNONOFRW
Imports WELNONOFRW.FRW.TTDraft
Imports WELNONOFRW.FRW.TTDeveloper
Imports WELNONOFRW.FRW.TTUnAuthorized
Imports WELNONOFRW.FRW.TTXMLMessage

Namespace OM_CustInfo
''' <summary>
''' Serves one screen that maintains an AMC record for a product. It unpacks the screen XML into
''' event variables and DataSets, and it reads or writes the record through the product DAL and an
''' unauthorised-records store. It returns status/XML string arrays whose element 0 is a status code
''' and whose element 1 is the response XML. Every public entry point parses its own input and opens
''' its own connection keyed by strUnqID.
''' </summary>
Public Class OM_AMCForProduct
    ''' <summary>
    ''' Several fields hold instances of the same helper type: objBbkConfig/objBConfg,
    ''' objWELNONOGEN/objBSGen/objBSyGen, objTDll/objTheDll/objTTDepr and objuna/objUnAuth. The
    ''' methods use them interchangeably. For example, FnAssgnEvToStr reads event values through
    ''' objWELNONOGEN while FnDeleteFrmDB reads them through objBSyGen.
    ''' </summary>
    Private objBbkConfig As New WELNONOFRW.FRW.CBS_Config.CBS_Config
    Private objBL As New WELNONO.BL_CustInfo.clsBL_AMCForProduct
    Private objdraft As New WELNONOFRW.FRW.TTDraft.DAL_Draft
    Private objdal As New WELNONO.DAL_CustInfo.ClsDAL_Product
    Private ObjWELNONO As New WELNONO.DAL_WELNONO.clsWELNONO
    Private objTDll As New WELNONOFRW.FRW.TTDeveloper.StrManip
    Private objTheDll As New WELNONOFRW.FRW.TTDeveloper.StrManip
    Private objWELNONOGEN As New WELNONO.WELNONOGEN.clsWELNONOGEN
    Private objXMLMsg As New WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage
    ''' <summary>
    ''' Connections and transactions are opened, committed, rolled back and closed by passing
    ''' strUnqID. Each method therefore has to build that id before its first objtxn call, and has
    ''' to pass the same id to every later call.
    ''' </summary>
    Private objtxn As New TTDataAccess.FRW.TTDataAccess.DAComCon
    Private objsys As New WELNONO.DAL_WELNONO.clsWELNONO
    Private objseq As New WELNONOFRW.FRW.TTSeqCreator.DAComCon_SeqCreator
    ''' <summary>
    ''' objuna and objUnAuth are separate instances used for the same unauthorised-record
    ''' operations. FnSetToDB's "NC"/"GC" path uses objuna, while its "MC" path mixes both
    ''' instances.
    ''' </summary>
    Private objuna As New WELNONOFRW.FRW.TTUnAuthorized.TTUnAuthorized
    Private objBSGen As New WELNONO.WELNONOGEN.clsWELNONOGEN
    Private objadd As New DAL_Address
    Private strTempLink As String
    Private objTTDepr As New WELNONOFRW.FRW.TTDeveloper.StrManip
    Private objBSyGen As New WELNONO.WELNONOGEN.clsWELNONOGEN
    Private objBConfg As New WELNONOFRW.FRW.CBS_Config.CBS_Config
    Private objUnAuth As New WELNONOFRW.FRW.TTUnAuthorized.TTUnAuthorized

    ''' <summary>
    ''' This array of event-variable collections is filled by objXMLMsg.FuncGetXMLString. It is read
    ''' and changed through FnRtnEntColValue and FnChngEntColValues. It is written back into every
    ''' response by FuncSetXMLString, so it carries request context from input to output.
    ''' </summary>
    Private ColnEntVar() As Collection
    Private _ParentMnuId As String
    Private _ScrXmlSchema As String
    Private _ParentXML As String
    Private strScrChangXML As String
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
    Private strchecksum As String
    Private StrCommitFld As String
    Private stradd As String
    Private strCrtdDtTime As String
    ''' <summary>
    ''' This field holds the accumulated message XML. Each FuncAppendMessage call receives the
    ''' current value and its result replaces it, so several messages can pile up within one request
    ''' before FuncSetXMLString embeds them in the reply.
    ''' </summary>
    Private strerrmsg As String
    Private strlang As String
    Private strTblName As String
    Private strOPRTN As String
    ''' <summary>
    ''' This id keys the connection and transaction in objtxn. It is built as user id + menu id +
    ''' event date-time, for example "ADM" + "AMC01" + "10:15 AM". FnAssgnEvToStr strips spaces to
    ''' give "ADMAMC0110:15AM", while FnFetchFrmDB, FnDeleteFrmDB and FnCallFrmUIEvent rebuild it
    ''' without stripping.
    ''' </summary>
    Private strUnqID As String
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
    Private strNameOfSecurity As String
    Private StrAcctID As String
    Private StrDateOfIssue As String
    Private StrDateOfPurchase As String
    Private strPeriodInDays As String
    Private StrPeriodInMonths As String
    Private StrPeriodInYears As String
    Private StrNoOfUnits As String
    Private StrFaceValue As String
    Private StrPrice As String
    Private StrAmtOfInvestment As String
    Private StrTxnDate As String
    Private StrInterestParameters As String
    Private StrROI As String
    Private StrDateOfMaturity As String
    Private Strintparameters As String
    Private strNameOftheInstitution As String
    Private strIssuingInstitution As String

    Private tranmode1 As Boolean
    Private tranmode2 As Boolean
    ''' <summary>
    ''' This is the screen DataSet the public methods work on. FuncGetXMLString fills it from the
    ''' request, the branches overwrite its TBLCONTROL row, and FuncSetXMLString serialises it back
    ''' as the response.
    ''' </summary>
    Private dsRtn As New DataSet
    Private dsBy As New DataSet
    Private ds As New DataSet
    Private DsSel As New DataSet
    Private dss As New DataSet
    Private dsdraft As New DataSet
    Private dsChrgTmp As New DataSet
    Private dsnew As New DataSet
    Private DsObj As New DataSet
    Private dsAddRef As New DataSet
    Private dsAdd As New DataSet
    Private dsDesc As New DataSet
    Private dssnew As New DataSet
    Private dssupd As New DataSet
    Private dsreturn As New DataSet
    Private dsOM As New DataSet

    Private DRW As DataRow
    Private dradd As DataRow
    ''' <summary>
    ''' Each of these arrays has three slots (0 to 2). By the convention used here, slot 0 carries a
    ''' status such as "-1" or "0" and slot 1 carries XML. They are class fields, so a slot a method
    ''' does not assign keeps the value left by an earlier call on the same instance.
    ''' </summary>
    Private StrRet(2), StrUnRet(2), StrAddRet(2), StrRetLcl(2), strChargeID(2), Ret(2), RetDesc(2), strLclRet(2), strAppRet(2) As String
    Private StrSelChkLstItems() As String
    Private inti As Integer
    Private IntVald As Integer
    Private strScrMVal As String
    Private stropbrid As String
    Private strUsrID As String
    Private strDtTime As String

    ''' <summary>
    ''' Prepares the initial screen. It parses the request, stamps the operating branch, and returns
    ''' "-1" together with the re-serialised screen XML. AllowOverride is not consulted.
    ''' </summary>
    Function FnInitPage(ByVal strXml As String, Optional ByVal AllowOverride As Boolean = False) As String()
        Try
            Dim dsTemp As New DataSet
            Dim StrRes(2) As String
            Dim dsError As New DataSet
            dsTemp.DataSetName = "DETAIL"
            ' FnAssgnEvToStr runs first so that the event variables, the connection string and
            ' strUnqID are set before anything else reads them. dsTemp only receives the parse and
            ' is not used afterwards.
            FnAssgnEvToStr(strXml, ColnEntVar, dsTemp)
            objXMLMsg.FuncGetXMLString(strXml, ColnEntVar, dsRtn, strerrmsg, _ScrXmlSchema)

            ' The request's evBrId event value is copied into TBLCONTROL.OprBrID. This requires
            ' dsRtn to contain a TBLCONTROL table with at least one row, otherwise indexing
            ' Rows(0) throws.
            dsRtn.Tables("TBLCONTROL").Rows(0)("OprBrID") = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evBrId")
            ' "-1" is the success code returned to the caller. Slot 2 of StrRes is left empty.
            StrRes(0) = "-1"
            StrRes(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg)
            Return StrRes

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
    ''' Parses the request XML into ColnEntVar and DS, loads the connection string, and copies the
    ''' common event values into fields. Every caller passes the ColnEntVar field itself, so the
    ''' Coln parameter and the field refer to the same array. The function declares no return type
    ''' and has no Return, so callers use it only for these side effects.
    ''' </summary>
    Private Function FnAssgnEvToStr(ByVal strXML As String, ByRef Coln() As Collection, ByRef DS As DataSet)
        Try
            objXMLMsg.FuncGetXMLString(strXML, ColnEntVar, DS, strerrmsg, _ScrXmlSchema)
            strconn = objBbkConfig.GetCnStr
            ' getting data to Strings for implementing Queries
            StrMnuId = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evMnuId")
            strCrtdBy = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evUsrId")
            strCrtdDtTime = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evDateTime")
            strlang = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evUsrBrwLang")
            strOPRTN = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evOprtnTag")
            StrOprBrId = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evBrId")
            strScrID = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evScrId")
            ' The pieces are concatenated in this order: creator, menu, then date-time. A missing
            ' event value contributes whatever FnRtnEntColValue returns for it, so the id is only
            ' as unique as these three values together.
            strUnqID = strCrtdBy + StrMnuId + strCrtdDtTime
            ' The spaces are removed, so "10:15 AM" in the date-time contributes "10:15AM" to the
            ' key.
            strUnqID = Replace(strUnqID, " ", "")
            strUsrID = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evUsrId")
            strDtTime = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evDateTime")
        Catch ex As Exception
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Saves the AMC product record. The event operation tag picks the path: "NC"/"GC" create, "MC"
    ''' modify, "A" approve, "R" reject. Each path opens its own transaction on the strUnqID
    ''' connection and returns status/XML. A tag matching none of the paths skips straight to the
    ''' final response with strLclRet as it stands.
    ''' </summary>
    Public Function FnSetToDB(ByVal strXml As String, ByVal AllowOverride As String) As String()
        Dim strBuild As New System.Text.StringBuilder
        Dim dsTemp As New DataSet
        Dim StrPaj(2) As String
        Dim dsScrn As New DataSet
        Dim strxmlformsg As String
        Dim strScrOprBrId, strApprXML, strAppr() As String
        Dim StrBrId, StrOprTxn, StrUsr As String
        Dim ds1, ds2 As New DataSet
        Dim j As Integer

        Dim intAcctNo, decAmount As Double
        Dim intAMCStartDate As Integer
        Dim intAMCEndDate As Integer
        Dim strAMCStartDate, strAMCEndDate As String
        Dim strAMCPeriod As String
        Dim strCompensive As String
        Dim strPartsinAMC As String
        Dim strRemarks, strProductCode As String
        Dim strDispPrdCode As String
        Dim strPartyCode, strTxnFlag As String
        Dim dsSys As New DataSet
        Dim strMsgXML, strEntTypeXML As String
        Dim strLangCode As String
        Dim strMsgId As String
        Dim objstrmanip As WELNONOFRW.FRW.TTDeveloper.StrManip
        Dim objUnAuthApp As WELNONOFRW.FRW.TTUnAuthorized.TTUnAuthorized
        Dim StrAuth() As String
        Dim strvalchk As String
        Dim strLclXmlMsg As String
        Dim strChngXml As String
        Dim strBrwsXML As String
        Dim StrCallBckXMLApprove As String
        Dim StrResApprove As String
        Try
            Dim strParentId, strScrMnUniqId, StrCrtAcctXML, TxnDate As String
            Dim dsDeposit As New DataSet
            Dim dsGlMain As New DataSet
            Dim dsFromACache As New DataSet
            Dim BrAcctExt As String
            ' VB names are case-insensitive, so strtxnflag here is the local strTxnFlag declared
            ' above, not the class field. StrCommitFld starts at "-1" and stays so on every normal
            ' return, which makes the Finally block commit. Only the Catch sets it to "0", so that
            ' Finally rolls back instead.
            strtxnflag = "0"
            StrCommitFld = "-1"
            ' The request is parsed twice, once into the field ds and once into dsRtn. The first
            ' parse sets the event fields and strUnqID; the second yields the screen data used
            ' below.
            FnAssgnEvToStr(strXml, ColnEntVar, ds)
            objXMLMsg.FuncGetXMLString(strXml, ColnEntVar, dsRtn, strerrmsg, _ScrXmlSchema)
            ' These reads assume TBLCONTROL and TBLCONTROLDEF each have a first row with these
            ' columns. A missing table, a missing column, or a DBNull cast to String or Double
            ' throws. The Catch then marks the transaction for rollback and rethrows.
            strProductCode = dsRtn.Tables(0).Rows(0)("ProductCode")
            strPKID = dsRtn.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID")
            strScrMnVal = dsRtn.Tables(0).Rows(0)("ProductCode")

            strPartyCode = dsRtn.Tables("TBLCONTROL").Rows(0)("PartyCode")
            strAMCStartDate = dsRtn.Tables("TBLCONTROL").Rows(0)("AMCStartDate")
            strAMCEndDate = dsRtn.Tables("TBLCONTROL").Rows(0)("AMCEndDate")
            strAMCPeriod = dsRtn.Tables("TBLCONTROL").Rows(0)("AMCPeriod")
            strCompensive = dsRtn.Tables("TBLCONTROL").Rows(0)("Comprehensive")
            strPartsinAMC = dsRtn.Tables("TBLCONTROL").Rows(0)("PartsInAMC")
            decAmount = dsRtn.Tables("TBLCONTROL").Rows(0)("Amount")
            strRemarks = dsRtn.Tables("TBLCONTROL").Rows(0)("Remarks")
            strPKID = dsRtn.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID")
            strScrMnVal = dsRtn.Tables(0).Rows(0)("ProductCode")
            strTblName = dsRtn.Tables(0).TableName
            StrDispFld = dsRtn.Tables("TBLCONTROL").Rows(0)("ProductCode")
            strCrtdBy = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evUsrId")
            strDtTime = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evDateTime")

            ''getting data to Strings for implementing Queries
            _ParentMnuId = objBSyGen.FnRtnEntColValue(ColnEntVar, "evScrId")

            strDispPrdCode = dsRtn.Tables("TBLCONTROL").Rows(0)("ProductCode")
            ' The business date (evBusnsDt) is stored in the local strTxnFlag. It is passed as the
            ' transaction flag argument to the unauthorised-record and approval calls below.
            strTxnFlag = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBusnsDt")
            StrUsr = objBSyGen.FnRtnEntColValue(ColnEntVar, "evUsrId")
            ' The connection is opened before any branch runs, and Finally closes it on every
            ' exit, including the early Return statements inside the "MC" and "R" branches.
            tranmode1 = objtxn.FuncCreateConnection(strUnqID, strconn)
            ' _ParentMnuId was set from evScrId just above. A non-empty value means the
            ' unauthorised copy is also tracked under that parent id.
            If strOPRTN = "NC" Or strOPRTN = "GC" Then

                ' The transaction is begun with read-committed isolation under strUnqID. Later
                ' commit or rollback calls with the same id act on this transaction.
                tranmode2 = objtxn.FuncBeginTransaction(strUnqID, TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.ReadCommitted)

                strscreenxml = objTDll.FnDSToXML(dsRtn)
                ' A pending copy is inserted under the parent id only when FnFetchFrmUnAuth
                ' returns "0", which this code treats as no existing entry. This keeps a second
                ' pending entry from being added for the same product and branch.
                If _ParentMnuId <> "" Then
                    Ret = objuna.FnFetchFrmUnAuth(strUnqID, _ParentMnuId, strScrMnVal, StrOprBrId)
                    If Ret(0) = "0" Then
                        Ret = objuna.FnInsertUnAuth(strUnqID, _ParentMnuId, strScrMnVal, StrOprBrId, StrDispFld, StrUsr, strTxnFlag, strscreenxml)
                    End If
                End If
                strtxnflag = "Y"
                ' The whole screen DataSet is passed as XML. A result of "-1" is the success case;
                ' anything else appends E001 and rolls back. strLclRet(0) ends as "-1" for success
                ' and "0" for failure.
                strLclRet = objdal.FuncHO_sMasterCreation(strUnqID, strCrtdBy, strDtTime, dsRtn.GetXml(), strerrmsg, _ScrXmlSchema)
                If strLclRet(0) = "-1" Then
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P006", "Process", objTDll.FNReadResource("P006", strlang, "MSG"), "")
                    strLclRet(0) = "-1"
                Else
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "E001", "ERROR", objTDll.FNReadResource("E001", strlang, "MSG"), "")
                    strLclRet(0) = "0"
                    objtxn.FuncRollbackTransaction(strUnqID)
                End If
            ElseIf strOPRTN = "MC" Then
                ' The modify path first refreshes the unauthorised copy, then updates the master,
                ' all inside one transaction begun here.
                tranmode2 = objtxn.FuncBeginTransaction(strUnqID, TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.ReadCommitted)


                strEntTypeXML = objTDll.FnDSToXML(dsRtn)


                strLclXmlMsg = objTDll.FnDSToXML(dsRtn)
                If _ParentMnuId <> "" Then
                    ' Pending records under this menu and product are deleted before new ones are
                    ' inserted, so only the latest modification stays pending.
                    strLclRet = objuna.FnDelUnAuthRecs(strUnqID, StrMnuId, strScrMnVal, strlang)
                    ' If the parent id has no pending entry ("0"), the copy is inserted under the
                    ' parent, and a "-1" from that insert leads to a second insert under this
                    ' menu. If the parent already has an entry, the copy goes only under this
                    ' menu. strvalchk only records when an insert did not return "-1".
                    strLclRet = objUnAuth.FnFetchFrmUnAuth(strUnqID, _ParentMnuId, strScrMnVal, StrOprBrId)
                    If strLclRet(0) = "0" Then
                        strLclRet = objUnAuth.FnInsertUnAuth(strUnqID, _ParentMnuId, strScrMnVal, StrOprBrId, strDispPrdCode, strUsrID, strTxnFlag, strEntTypeXML)
                        If strLclRet(0) = "-1" Then
                            strLclRet = objUnAuth.FnInsertUnAuth(strUnqID, StrMnuId, strScrMnVal, StrOprBrId, strDispPrdCode, strUsrID, strTxnFlag, strEntTypeXML)
                            If strLclRet(0) <> "-1" Then
                                strvalchk = "0"
                            End If
                        Else
                            strvalchk = "0"
                        End If
                    Else
                        strLclRet = objUnAuth.FnInsertUnAuth(strUnqID, StrMnuId, strScrMnVal, StrOprBrId, strDispPrdCode, strUsrID, strTxnFlag, strEntTypeXML)
                        If strLclRet(0) <> "-1" Then
                            strvalchk = "0"
                        End If
                    End If
                Else
                    strLclRet = objUnAuth.FnInsertUnAuth(strUnqID, StrMnuId, strScrMnVal, StrOprBrId, strDispPrdCode, strUsrID, strTxnFlag, strEntTypeXML)
                    If strLclRet(0) <> "-1" Then
                        strvalchk = "0"
                    End If
                End If

                ' The modification call receives the same creator, date-time and screen XML as
                ' creation. The "-1"/other result is read the same way as creation: success
                ' commits with P001, anything else rolls back with E001.
                strLclRet = objdal.FuncHO_sMasterModification(strUnqID, strCrtdBy, strDtTime, dsRtn.GetXml(), strerrmsg, _ScrXmlSchema)

                If strLclRet(0) = "-1" Then

                    StrRet(0) = "-1"
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P001", "Process", objTDll.FNReadResource("P001", strlang, "MSG"), "")
                    objtxn.FuncCommitTransaction(strUnqID)
                Else
                    StrRet(0) = "0"
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "E001", "Error", objTDll.FNReadResource("E001", strlang, "MSG"), "")
                    objtxn.FuncRollbackTransaction(strUnqID)
                End If
                ' The response carries dsRtn plus the accumulated messages, and StrRet(0) holds
                ' "-1" for success or "0" for failure.
                StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg)
                Return StrRet
            ElseIf strOPRTN = "A" Then
                ' Approval goes through FnApprove first. The product row is touched only when that
                ' call returns "1".
                tranmode2 = objtxn.FuncBeginTransaction(strUnqID, TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.ReadCommitted)
                Dim strAuthorize As String
                strAuthorize = objTDll.FnDSToXML(dsRtn)
                objUnAuthApp = New WELNONOFRW.FRW.TTUnAuthorized.TTUnAuthorized
                Dim dsApp As New DataSet
                objstrmanip = New WELNONOFRW.FRW.TTDeveloper.StrManip
                ' FnApprove's code in StrAuth(0) drives the branches below. "1" proceeds to
                ' approval; "2", "3", "4" and "5" only append P014, P007, V040 or P008
                ' respectively.
                StrAuth = objUnAuthApp.FnApprove(strUnqID, StrMnuId, strScrMnVal, StrOprBrId, strUsrID, strTxnFlag)

                If StrAuth(0) = "1" Then
                    ' Unlike the creation and modification calls, a "-1" from ApproveAMCProduct
                    ' sends this branch to E001 and rollback. Any other result deletes the pending
                    ' records, sets StrRet(0) to "-1", appends P003 and commits.
                    strLclRet = objdal.ApproveAMCProduct(strUnqID, strProductCode, strAMCStartDate, strAMCEndDate)
                    If strLclRet(0) = "-1" Then
                        strLclRet(0) = "0"
                        strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "E001", "Error", objTDll.FNReadResource("E001", strlang, "MSG"), "")
                        objtxn.FuncRollbackTransaction(strUnqID)
                    Else
                        strLclRet = objUnAuthApp.FnDelUnAuthRecs(strUnqID, StrMnuId, strScrMnVal, strlang)
                        StrRet(0) = "-1"
                        strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P003", "Process", objTDll.FNReadResource("P003", strlang, "MSG"), "")
                        objtxn.FuncCommitTransaction(strUnqID)
                    End If
                ElseIf StrAuth(0) = "2" Then
                    Dim strMsgString As String = "P014"
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, strMsgString, "Process", objstrmanip.FNReadResource(strMsgString, strlang, "MSG"), "")
                ElseIf StrAuth(0) = "3" Then
                    Dim strMsgString As String = "P007"
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, strMsgString, "Process", objstrmanip.FNReadResource(strMsgString, strlang, "MSG"), "")
                ElseIf StrAuth(0) = "4" Then
                    Dim strMsgString As String = "V040"
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, strMsgString, "Process", objstrmanip.FNReadResource(strMsgString, strlang, "MSG"), "")
                ElseIf StrAuth(0) = "5" Then
                    Dim strMsgString As String = "P008"
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, strMsgString, "Process", objstrmanip.FNReadResource(strMsgString, strlang, "MSG"), "")
                End If
                ' Any code other than "1", including codes with no message above, forces
                ' strLclRet(0) to "0". The path then falls through to the common response at the
                ' end of the Try block.
                If StrAuth(0) <> "1" Then strLclRet(0) = "0"

            ElseIf strOPRTN = "R" Then
                ' Rejection passes the current screen XML to FnRejectAMCPrd. "-1" means failure
                ' here (E001, rollback). Otherwise the pending records are removed, P004 is
                ' appended and the transaction commits.
                tranmode2 = objtxn.FuncBeginTransaction(strUnqID, TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.ReadCommitted)
                Dim strReject As String
                strReject = objTDll.FnDSToXML(dsRtn)
                strLclRet = objdal.FnRejectAMCPrd(strUnqID, strScrMnVal, strReject)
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

            ' This is the shared response point for the "NC"/"GC" and "A" paths and for unknown
            ' tags. Only strLclRet(1) is refreshed here; strLclRet(0) keeps what the branch set.
            strScrChangXML = objTDll.FnDSToXML(dsRtn)
            strLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg)
            Return strLclRet
        Catch ex As Exception
            ' StrCommitFld is switched to "0" so that the Finally block rolls back instead of
            ' committing before the exception propagates.
            StrCommitFld = "0"
            Throw
        Finally
            ' This runs after every exit, including the early Return statements. It commits or
            ' rolls back by StrCommitFld, even when a branch already called commit or rollback
            ' itself, and then closes the connection.
            If StrCommitFld = "-1" Then
                objtxn.FuncCommitTransaction(strUnqID)
            Else
                objtxn.FuncRollbackTransaction(strUnqID)
            End If
            objtxn.FuncCloseConnection(strUnqID)
        End Try

    End Function


    ''' <summary>
    ''' Reads the branch, product and account ids from the customer and share-account tables of ds
    ''' into fields. When StrAuth(0) is "0", it turns each ERRORNO/VALUE row of the XML in
    ''' StrAuth(1) into an appended error message. strLclRet is ByRef and carries the status and
    ''' message XML back to the caller.
    ''' </summary>
    Public Function FnChkChildApproval(ByVal strUnqID As String, _
ByVal ds As DataSet, ByRef strLclRet() As String) As String()
        Try
            Dim ds1 As DataSet
            Dim intRwCtr As Integer
            Dim j As Integer
            Dim strAcctID As String
            Dim TxnDate As String
            Dim StrAuth(2) As String
            ' The business date is read from ColnEntVar, so this method relies on an earlier parse
            ' having filled that array.
            TxnDate = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evBusnsDt")
            StrBrId = ds.Tables("CUS_tCusMst").Rows(0)("BrID")
            strPrdId = ds.Tables("CUS_tShrAcctMst").Rows(0)("PrdID")
            strAcctID = ds.Tables("CUS_tShrAcctMst").Rows(0)("AcctID")
            ' A status of "0" means slot 1 already holds message XML. That XML becomes the
            ' starting strerrmsg, and further messages are appended to it.
            If strLclRet(0) = "0" Then
                ' If this part executed it means that that part contains Error Message
                strerrmsg = strLclRet(1)
            End If
            ds1 = New DataSet
            ' StrAuth is a freshly declared local array, so this test depends only on what is
            ' assigned to it within this method.
            If StrAuth(0) = "0" Then
                ds1 = objTDll.FnXMLToDS(StrAuth(1), "")
                intRwCtr = ds1.Tables(0).Rows.Count - 1

                For j = 0 To intRwCtr
                    strLclRet(0) = StrAuth(0)
                    ' For each row, the message text is looked up by its ERRORNO in the user's
                    ' language. FnAssgnMsgParam then fills in the row's VALUE, and the result is
                    ' appended as an ERROR entry. Both the status and the message XML are copied
                    ' into strLclRet on every iteration.
                    strerrmsg1 = objTDll.FNReadResource(ds1.Tables(0).Rows(j).Item("ERRORNO"), strlang, "MSG")
                    Dim StrMsgParam As String = objXMLMsg.FnAssgnMsgParam(ds1.Tables(0).Rows(j).Item("VALUE"), strerrmsg1)
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, ds1.Tables(0).Rows(j).Item("ERRORNO"), "ERROR", StrMsgParam, "")
                    strLclRet(1) = strerrmsg
                Next

            End If
        Catch ex As Exception
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Loads data for the screen according to the operation tag: "M" prepares a modification, "N"
    ''' validates a new entry, "U" loads a pending copy and "V" views an existing record. It opens a
    ''' connection but never begins a transaction, and Finally closes the connection on every exit.
    ''' </summary>
    Public Function FnFetchFrmDB(ByVal strXml As String, Optional ByVal AllowOverride As Boolean = False) As String()
        Try
            Dim str As String
            Dim objlogxml As WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage
            Dim dtable, dt, dtnew As DataTable
            Dim StrRes(2) As String
            Dim DtTxnDt As Date
            Dim dtnAMCStartDate As Date
            Dim dtnAMCEndDate As Date
            Dim intnAMCPeriod As Integer
            Dim intAcctNo, decAmount As Double
            Dim intAMCStartDate As Integer
            Dim intAMCEndDate As Integer
            Dim strAMCStartDate, strAMCEndDate As String
            Dim strAMCPeriod As String
            Dim strCompensive As String
            Dim strPartsinAMC As String
            Dim strRemarks, strProductCode As String
            Dim strPartyCode, strTxnFlag As String
            Dim strBrCode As String
            Dim strExixtingXML As String
            Dim dsAM As DataSet
            Dim StrUnAuth() As String
            Dim strPKId As String
            Dim strScrAcct As String
            Dim dsExisting As DataSet
            objlogxml = New WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage

            FnAssgnEvToStr(strXml, ColnEntVar, ds)
            objXMLMsg.FuncGetXMLString(strXml, ColnEntVar, dsRtn, strerrmsg, _ScrXmlSchema)
            ' strUnqID is rebuilt here without removing spaces. It therefore can differ from the
            ' value FnAssgnEvToStr produced when the date-time contains spaces, and the connection
            ' below is keyed by this rebuilt value.
            strUnqID = strCrtdBy + StrMnuId + strCrtdDtTime
            strProductCode = dsRtn.Tables(0).Rows(0)("ProductCode")
            strPKID = dsRtn.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID")
            strScrMnVal = dsRtn.Tables(0).Rows(0)("ProductCode")

            strPartyCode = dsRtn.Tables("TBLCONTROL").Rows(0)("PartyCode")
            strAMCStartDate = dsRtn.Tables("TBLCONTROL").Rows(0)("AMCStartDate")
            strAMCEndDate = dsRtn.Tables("TBLCONTROL").Rows(0)("AMCEndDate")
            strAMCPeriod = dsRtn.Tables("TBLCONTROL").Rows(0)("AMCPeriod")
            strCompensive = dsRtn.Tables("TBLCONTROL").Rows(0)("Comprehensive")
            strPartsinAMC = dsRtn.Tables("TBLCONTROL").Rows(0)("PartsInAMC")
            decAmount = dsRtn.Tables("TBLCONTROL").Rows(0)("Amount")
            strRemarks = dsRtn.Tables("TBLCONTROL").Rows(0)("Remarks")
            strTblName = dsRtn.Tables(0).TableName
            StrDispFld = dsRtn.Tables("TBLCONTROL").Rows(0)("ProductCode")

            strScrAcct = dsRtn.Tables("TBLCONTROL").Rows(0)("ProductCode")

            tranmode1 = objtxn.FuncCreateConnection(strUnqID, strconn)
            ' On "M", modification is allowed only when FnWhterFrModifyAMCPrd returns "-1". The
            ' stored record is then fetched and copied over the screen values so the user edits
            ' the saved data.
            If strOPRTN = "M" Then
                objBL.ScrXmlSchema = _ScrXmlSchema
                strExixtingXML = objdal.FnWhterFrModifyAMCPrd(strUnqID, strScrAcct)
                If strExixtingXML = "-1" Then
                    ' FuncHO_sSelLoan is called with the product code and AMC dates from the
                    ' screen. A result of "-1" carries the record XML in slot 1, and its first row
                    ' supplies every copied field.
                    strLclRet = objdal.FuncHO_sSelLoan(strUnqID, strProductCode, strAMCStartDate, strAMCEndDate, AllowOverride)
                    If strLclRet(0) = "-1" Then
                        Dim dr As DataRow
                        dsExisting = New DataSet
                        dsAdd = New DataSet
                        dsAdd = objTDll.FnXMLToDS(strLclRet(1), "")

                        dr = dsRtn.Tables("TBLCONTROL").Rows(0)
                        ' ProductCode and PartyCode are written into the first table of dsRtn,
                        ' while the other fields go to TBLCONTROL. The source is always the first
                        ' table and first row of the fetched XML.
                        dsRtn.Tables(0).Rows(0)("ProductCode") = dsAdd.Tables(0).Rows(0)("ProductCode")
                        dsRtn.Tables(0).Rows(0)("PartyCode") = dsAdd.Tables(0).Rows(0)("PartyCode")
                        dsRtn.Tables("TBLCONTROL").Rows(0)("AMCStartDate") = dsAdd.Tables(0).Rows(0)("AMCStartDate")
                        dsRtn.Tables("TBLCONTROL").Rows(0)("AMCEndDate") = dsAdd.Tables(0).Rows(0)("AMCEndDate")
                        dsRtn.Tables("TBLCONTROL").Rows(0)("AMCPeriod") = dsAdd.Tables(0).Rows(0)("AMCPeriod")
                        dsRtn.Tables("TBLCONTROL").Rows(0)("Comprehensive") = dsAdd.Tables(0).Rows(0)("Comprehensive")
                        dsRtn.Tables("TBLCONTROL").Rows(0)("PartsInAMC") = dsAdd.Tables(0).Rows(0)("PartsInAMC")
                        dsRtn.Tables("TBLCONTROL").Rows(0)("Amount") = dsAdd.Tables(0).Rows(0)("Amount")
                        dsRtn.Tables("TBLCONTROL").Rows(0)("Remarks") = dsAdd.Tables(0).Rows(0)("Remarks")
                        StrRet(0) = "-1"
                        dr = Nothing
                    End If
                    ' When the fetch returns "0", V017 is added and the status becomes "1". Any
                    ' other result returns "-1" with the refreshed screen.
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
                    ' The message is appended under code V194 with the en-US text of resource
                    ' V038, regardless of strlang, and the status returned is "0".
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "V194", "VALIDATION", objTTDepr.FNReadResource("V038", "en-US", "MSG"), "")
                    StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg)
                    StrRet(0) = "0"
                    Return StrRet
                End If
            End If
            If strOPRTN = "N" Then
                dtnAMCStartDate = dsRtn.Tables("TBLCONTROL").Rows(0)("AMCStartDate")
                dtnAMCEndDate = dsRtn.Tables("TBLCONTROL").Rows(0)("AMCEndDate")
                objBL.ScrXmlSchema = _ScrXmlSchema
                objBL.ScrXmlCaption = _ScrXmlCaption
                ' DateDiff by year counts year boundaries crossed, not whole years. A start in
                ' December and an end in the following January gives 1, while January to December
                ' of the same year gives 0. The computed value replaces AMCPeriod before the
                ' existence check.
                intnAMCPeriod = DateDiff(DateInterval.Year, dtnAMCStartDate, dtnAMCEndDate)
                dsRtn.Tables("TBLCONTROL").Rows(0)("AMCPeriod") = intnAMCPeriod
                ' FnChkExists gets the original request XML, not dsRtn, so the AMCPeriod set just
                ' above is not part of what it checks. "0" appends V023 and returns status "0";
                ' anything else returns "-1".
                strLclRet = objBL.FnChkExists(strUnqID, strXml)

                If strLclRet(0) = "0" Then
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "V023", "PROCESS", objTDll.FNReadResource("V023", strlang, "MSG"), "")
                    StrRet(1) = strerrmsg
                    StrRet(0) = "0"
                Else
                    StrRet(0) = "-1"
                End If
            ElseIf strOPRTN = "U" Then
                Dim strUnAuthPKID As String
                ' The pending copy is looked up by the HDU_PK_ID in TBLCONTROLDEF.
                strUnAuthPKID = dsRtn.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID")
                StrUnAuth = objUnAuth.FnGETUnAuth(strUnqID, strUnAuthPKID)
                If StrUnAuth(0) = "-1" Then
                    ' The result is unwrapped twice. Slot 1 is XML whose first cell is itself the
                    ' saved screen XML, and the second parse replaces dsRtn with that saved
                    ' screen.
                    dsRtn = objTTDepr.FnXMLToDS(StrUnAuth(1), "")
                    dsRtn = objTTDepr.FnXMLToDS(dsRtn.Tables(0).Rows(0)(0), "")
                    StrRet(0) = "-1"
                Else ' no records found in UnAuth table
                    'no changes in dsRtn
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "V017", "PROCESS", objTTDepr.FNReadResource("V017", strlang, "MSG"), "")
                    StrRet(0) = "0"
                End If
            ElseIf strOPRTN = "V" Then
                Dim dsOpr, dsC1, dsC2 As DataSet
                Dim dsStd As New DataSet
                Dim strPrdOut As String
                ' FnIDCheckAMCPrd gates the view. "-1" loads the record. "0" also sets
                ' strLclRet(0) to "0" and, like any other value, ends with P019 and status "0".
                strPrdOut = objdal.FnIDCheckAMCPrd(strUnqID, strScrMnVal)
                If strPrdOut = "0" Then
                    strLclRet(0) = "0"
                End If
                If strPrdOut = "-1" Then
                    StrRet = objdal.FuncHO_sSelLoan(strUnqID, strProductCode, strAMCStartDate, strAMCEndDate, AllowOverride)
                    Dim dsPrdExisting As New DataSet
                    Dim ds1 As New DataSet
                    If StrRet(0) = "-1" Then
                        'Initializing the Dataset to Hold the Screen Level Values

                        Dim objDs As New DataSet
                        Dim strChngXML As String
                        ds1 = objTDll.FnXMLToDS(StrRet(1), "")
                        dsOpr = New DataSet
                        dsOpr = objTDll.FnXMLToDS(StrRet(1), "")
                        ' The fetched XML is applied only when it contains a table named "Table"
                        ' with at least one row. If not, dsRtn keeps the request values while
                        ' StrRet(0) still holds the "-1" from the fetch.
                        If ds1.Tables.Contains("Table") Then
                            If ds1.Tables("Table").Rows.Count > 0 Then
                                dsRtn.Tables(0).Rows(0)("ProductCode") = dsOpr.Tables(0).Rows(0)("ProductCode")
                                dsRtn.Tables(0).Rows(0)("PartyCode") = dsOpr.Tables(0).Rows(0)("PartyCode")
                                dsRtn.Tables("TBLCONTROL").Rows(0)("AMCStartDate") = dsOpr.Tables(0).Rows(0)("AMCStartDate")
                                dsRtn.Tables("TBLCONTROL").Rows(0)("AMCEndDate") = dsOpr.Tables(0).Rows(0)("AMCEndDate")
                                dsRtn.Tables("TBLCONTROL").Rows(0)("AMCPeriod") = dsOpr.Tables(0).Rows(0)("AMCPeriod")
                                dsRtn.Tables("TBLCONTROL").Rows(0)("Comprehensive") = dsOpr.Tables(0).Rows(0)("Comprehensive")
                                dsRtn.Tables("TBLCONTROL").Rows(0)("PartsInAMC") = dsOpr.Tables(0).Rows(0)("PartsInAMC")
                                dsRtn.Tables("TBLCONTROL").Rows(0)("Amount") = dsOpr.Tables(0).Rows(0)("Amount")
                                dsRtn.Tables("TBLCONTROL").Rows(0)("Remarks") = dsOpr.Tables(0).Rows(0)("Remarks")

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
            ' evTaskName is set to "ChkLstBoxLoad" in the event collection before serialising, so
            ' the response tells the screen which task to run next.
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
    ''' Deletes the AMC product record and its pending unauthorised entries, returning "-1" for
    ''' success or "0" for failure with the screen XML. It reads the event variables itself instead
    ''' of calling FnAssgnEvToStr, and it declares local strCrtdBy/strCrtdDtTime that hide the class
    ''' fields of the same names.
    ''' </summary>
    Public Function FnDeleteFrmDB(ByVal strXml As String, Optional ByVal AllowOverride As Boolean = False) As String()
        Dim StrRes(2) As String
        Dim dsTemp As New DataSet
        Dim dsScrn As New DataSet
        Dim dsstate As New DataSet
        Dim dsMsg As New DataSet
        Dim strScrVal() As String
        Dim strXMLAdd, StrScrNam As String
        Dim strScrDepXML As String
        Dim strCrtdBy As String
        Dim strMsgXML As String
        Dim strCrtdDtTime As String
        Dim strNxtBusnssDt As String
        Dim IsAllow As Boolean
        Dim strScrUniqID, strCusTyp, strchkCus, strRlnNtyp, strOccu, strstr As String
        Dim objstrmanip As WELNONOFRW.FRW.TTDeveloper.StrManip
        Dim dsBonds As New DataSet
        Dim strMode As String
        Dim strProductCode As String
        Dim strtblName As String
        Dim dsOprTxn As New DataSet
        Try
            ReDim StrRes(2)
            ' Only dsRtn is filled here; the event values are then read one by one from ColnEntVar
            ' below.
            objXMLMsg.FuncGetXMLString(strXml, ColnEntVar, dsRtn, strerrmsg, _ScrXmlSchema)

            '''getting data to Strings for implementing Queries
            strScrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evScrId")
            strUsrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evUsrId")
            strOPRTN = objBSyGen.FnRtnEntColValue(ColnEntVar, "evOprtnTag")
            StrMnuId = objBSyGen.FnRtnEntColValue(ColnEntVar, "evMnuId")
            strTxnFlag = objBSyGen.FnRtnEntColValue(ColnEntVar, "evLogDt")
            strCrtdDtTime = objBSyGen.FnRtnEntColValue(ColnEntVar, "evDateTime")
            StrOprBrId = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBrID")
            strlang = objBSyGen.FnRtnEntColValue(ColnEntVar, "evUsrBrwLang")
            StrBrId = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBrId")
            ' The id is built from the local date-time without removing spaces, and it must match
            ' in every objtxn call below, including the close in Finally.
            strUnqID = strUsrID + StrMnuId + strCrtdDtTime
            strconn = objBConfg.GetCnStr
            Dim ds, ds1, Dsapp As DataSet
            objtxn.FuncCreateConnection(strUnqID, strconn)
            strtblName = "INT_tAcctMst"
            strProductCode = dsRtn.Tables(0).Rows(0)("ProductCode")
            Dim was As String
            ' The third argument, was, is passed uninitialised. "-1" from FnDeleteFrmDB's DAL call
            ' means failure here (E001, rollback). Otherwise the pending records for the product
            ' are removed, P002 is appended and the call commits.
            strLclRet = objdal.FnDeleteAMCPrd(strUnqID, strProductCode, was)
            If strLclRet(0) = "-1" Then
                StrRes(0) = "0"
                strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "E001", "Error", objTDll.FNReadResource("E001", strlang, "MSG"), "")
                objtxn.FuncRollbackTransaction(strUnqID)
            Else
                strLclRet = objuna.FnDelUnAuthRecs(strUnqID, StrMnuId, strProductCode, strlang)
                StrRes(0) = "-1"
                strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P002", "Process", objTDll.FNReadResource("P002", strlang, "MSG"), "")
                objtxn.FuncCommitTransaction(strUnqID)
            End If
            StrRes(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg)
            Return StrRes
        Catch
            Throw

        Finally
            objtxn.FuncCloseConnection(strUnqID)
        End Try
    End Function



    ''' <summary>
    ''' Adds a DSellerCode column to FAM_tMasterCreation and copies into its first row the
    ''' SellerCode from the first row of the XML in strChkCus(1), when strChkCus(0) is "-1".
    ''' </summary>
    Private Function FnAssignDescrFlds(ByVal ds As DataSet)
        Try
            'Initializing the DataSet to Hold the Description FieldValues
            Dim dsTemp As New DataSet
            Dim strChkCus() As String
            If strChkCus(0) = "-1" Then
                dsTemp = objTheDll.FnXMLToDS(strChkCus(1), "")
                ds.Tables("FAM_tMasterCreation").Columns.Add("DSellerCode")
            End If

            'Assigning the Descriptive Fields to the DataTable 
            ds.Tables("FAM_tMasterCreation").Rows(0)("DSellerCode") = dsTemp.Tables(0).Rows(0)("SellerCode")
        Catch ex As Exception
            Throw
        End Try
    End Function

    Public Function FnRtnListItem(ByVal strPurpose As String, ByVal strxml As String) As String
        Try
            Dim strListItemXml As String
            Dim colPP As New Collection
            Dim colPv As New Collection
            Dim dsList As New DataSet
            ' The parse fills the field ds and sets strUnqID and strconn, which the connection
            ' call below needs.
            FnAssgnEvToStr(strxml, ColnEntVar, ds)

            objtxn.FuncCreateConnection(strUnqID, strconn)

            ' The product id falls back to "Manual" when the share-account table has no rows or
            ' PrdID is DBNull. If the PrdID column is absent, strPrdId keeps whatever value the
            ' field already held.
            If strPurpose = "LCharge" Then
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

                ' colPP holds parameter names and colPv holds values at matching positions, so
                ' they must be added in the same order.
                colPP.Add("@P_PrdID")
                colPv.Add(strPrdId)
            End If
            ObjWELNONO.FuncInitComp()
            ' FuncInitComp is called before every list fetch on ObjWELNONO. The returned DataSet
            ' is kept in the DsObj field and converted to XML for the caller.
            DsObj = ObjWELNONO.FnRtnListItem(strUnqID, strPurpose, colPv, colPP)
            strListItemXml = objTDll.FnDSToXML(DsObj)
            Return strListItemXml
        Catch ex As Exception
            Throw
        Finally
            objtxn.FuncCloseConnection(strUnqID)
        End Try
    End Function
    ''' <summary>
    ''' Handles a UI event for ctrlname/Eventname. The shown body parses the request into dsOM,
    ''' refreshes the common event fields, opens a connection, and returns "-1" with dsOM
    ''' re-serialised unchanged.
    ''' </summary>
    Public Function FnCallFrmUIEvent(ByVal xmlstr As String, ByVal ctrlname As String, ByVal Eventname As String, Optional ByVal AllowOverride As Boolean = False)
        Dim strScrCalcXml As String
        Dim ds1, ds2, dsnew, dsnew1, dsnew12 As New DataSet
        Dim dsScrn As New DataSet
        Dim StrDuplAccXML As String
        Dim dsAcctExt As New DataSet
        Dim dteNewBusnsDt As String
        Dim DtTxnDt As Date
        Dim StrReturn, StrGenAcct, StrMisc(2) As String
        Dim strCustName, intAcctId, strCustID, strAcctMode, strPrdId As String
        Dim intAcctNo As String
        Dim lngLnCyc As Long
        Dim i, intRwPos As Integer
        Dim dblLnBalAmt As Double
        Dim strChrg(2) As String
        Dim strEvt(2) As WELNONOFRW.FRW.TTXMLMessage.udtEvents
        Dim dsTemp As DataSet
        Dim dr As DataRow
        Dim decChrgAmt As Double
        Dim intChrgSeqNo As Integer
        Dim strChrgDueDt As String
        Dim dblDisbAmt As Double
        Dim dblLnAmt, dblNetDisb As Double
        Dim dtOldTxnDt As Date
        Dim strCTxnDt As String
        Dim strNtyp As String
        Try
            Dim strValue, strKey, strCusInfoXml, strReqXml, strExistLnAcctXml As String
            Dim strArrRelXML, strTbl(1), strParams() As String
            Dim strCTxnDt1, strCustTyp As String
            Dim strProductCode As String
            ' strLclRet is a class field, so setting slot 0 here changes what other methods later
            ' read from it.
            strLclRet(0) = "-1"
            FnAssgnEvToStr(xmlstr, ColnEntVar, ds)
            ' dsOM, not dsRtn, receives the screen data, so this method does not disturb the
            ' DataSet used by FnSetToDB and FnFetchFrmDB.
            objXMLMsg.FuncGetXMLString(xmlstr, ColnEntVar, dsOM, strerrmsg, _ScrXmlSchema)
            Dim clsBl, clsDal As New Object

            Dim strRet(2) As String

            'Setting the Common Values !!
            strUsrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evUsrId")
            StrMnuId = objBSyGen.FnRtnEntColValue(ColnEntVar, "evMnuId")
            strTxnFlag = objBSyGen.FnRtnEntColValue(ColnEntVar, "evLogDt")
            strCrtdDtTime = objBSyGen.FnRtnEntColValue(ColnEntVar, "evDateTime")
            strDtTime = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBusnsDt")
            strlang = objBSyGen.FnRtnEntColValue(ColnEntVar, "evUsrBrwLang")
            strOPRTN = objBSyGen.FnRtnEntColValue(ColnEntVar, "evOprtnTag")
            ' As in FnDeleteFrmDB, the id is rebuilt without removing spaces. evBusnsDt goes into
            ' strDtTime here, whereas FnAssgnEvToStr stores evDateTime there.
            strUnqID = strUsrID + StrMnuId + strCrtdDtTime
            strconn = objBConfg.GetCnStr
            objtxn.FuncCreateConnection(strUnqID, strconn)

            strRet(0) = "-1"
            strRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, strerrmsg)
            Return strRet

        Catch
            ' The connection is closed here and again in Finally, so FuncCloseConnection is called
            ' twice for the same id on the error path.
            objtxn.FuncCloseConnection(strUnqID)
            Throw
        Finally
            objtxn.FuncCloseConnection(strUnqID)
        End Try
    End Function
    ''' <summary>
    ''' Sets per-control flags through FnTaskGroup. The modes "U" and "H" count as read-only, "AM"
    ''' adds two extra controls, and strCons "I" versus any other value selects which flag pattern
    ''' the seventeen dependent-detail controls get.
    ''' </summary>
    Public Function Fntask(ByVal ds As DataSet, Optional ByVal strmode As String = "", Optional ByVal strCons As String = "I") As DataSet
        Try
            Dim flg As Boolean = False
            ' Replacing the Unauth and Hist Modes into readonly mode
            If strmode = "U" Then
                strmode = "ReadOnly"
            End If
            If strmode = "H" Then
                strmode = "ReadOnly"
            End If
            ''def task Grp For AM  -  16-07-07
            If strmode = "AM" Then
                ' The "AM" pattern (y, y, y, n, n) is applied to TXTConstCode and TXTPrdID before
                ' the general rules. The general rules still run afterwards because "AM" is not
                ' "ReadOnly".
                FnTaskGroup(ds, "TXTConstCode", "y", "y", "y", "n", "n", Nothing, True)
                FnTaskGroup(ds, "TXTPrdID", "y", "y", "y", "n", "n", Nothing, True)
            End If
            ' The five character flags passed to FnTaskGroup follow its parameter order: enable,
            ' visible, read-only, row-hide, clear-control.
            If strmode <> "ReadOnly" Then
                ' When editable and strCons is "I", each control is enabled, visible and not
                ' read-only (y, y, n, n, n).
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
                    ' When editable and strCons is not "I", every flag is "n" except row-hide (n,
                    ' n, n, y, n).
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
                    ' When read-only and strCons is "I", the controls are visible and read-only
                    ' but not enabled (n, y, y, n, n).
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
                    ' When read-only and strCons is not "I", the controls are read-only with
                    ' row-hide set (n, n, y, y, n).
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

        Catch
            Throw
        End Try
    End Function
    Public Function FntaskMember(ByVal ds As DataSet, Optional ByVal strCusType As String = "", Optional ByVal strmode As String = "") As DataSet

        Try


        Catch ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' The caller sets this schema, and each FuncGetXMLString call uses it to parse the request. It
    ''' must be assigned before any public method that parses XML.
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
    ''' Returns the next value of the sequence named by Purpose, creating the sequence the first
    ''' time. The value comes from the "Value" column of the first row of the XML that GetNextValue
    ''' returns.
    ''' </summary>
    Public Function FnSeqNoGen(ByVal strUnqID As String, ByVal Purpose As String, ByVal strlocation As String, Optional ByVal strPrefx As String = "", Optional ByVal strSuffx As String = "") As String
        Try
            'Sequence Creation Information


            With objseq
                Dim strScrVal As String
                Dim strScrXML, strCrSeq As String
                ' An empty current value is taken to mean the sequence does not exist yet for this
                ' Purpose.
                strScrVal = .GetCurrentValue(strUnqID, Purpose, "")
                If strScrVal = "" Then
                    ' The sequence is initialised with the shown arguments before its first value
                    ' is drawn. That first draw passes strPrefx and strSuffx.
                    .InitializeSeqProperties(strUnqID, Purpose, 1, 1, "",,,,,,,0)
                    ' create sequence with Purpose
                    strCrSeq = .GetNextValue(strUnqID, Purpose, strPrefx, strSuffx, "")

                    Return objTDll.FnXMLToDS(strCrSeq, "").Tables(0).Rows(0).Item("Value")
                Else
                    ' return next value
                    strCrSeq = .GetNextValue(strUnqID, Purpose, strlocation)

                    ' An existing sequence is advanced with strlocation as the third argument
                    ' instead of the prefix, and the suffix is not passed.
                    Return objTDll.FnXMLToDS(strCrSeq, "").Tables(0).Rows(0).Item("Value")
                End If
            End With
        Catch
            Throw
        End Try
    End Function

    Public Function FnTaskGroup(ByRef dsTask As DataSet, ByVal CtlID As String, Optional ByVal yRnEnable As Char = vbNullChar, Optional ByVal yRnVisible As Char = vbNullChar, Optional ByVal yRnReadOnly As Char = vbNullChar, Optional ByVal yRnRowHide As Char = vbNullChar, Optional ByVal yRnClearCtl As Char = vbNullChar, Optional ByVal FocusToCtlID As String = Nothing, Optional ByVal IsNewDataRow As Boolean = False)
        Try
        Catch
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Adds audit and approval columns to the ITEMDET table of the additional-details XML and
    ''' returns it in attribute format. "NC"/"GC" and "A" set approval fields, "MC" sets
    ''' last-modified fields, and every operation sets the creator fields.
    ''' </summary>
    Private Function FnAssignAddsToDS(ByVal Purp As String, ByVal KeyFldID As String, ByVal SubID As String, ByVal strAddsXml As String, ByVal AccessdDt As String, ByVal AccessdBy As String, ByVal Oprtn As String) As String
        Try
            'Creating a DataTable to Hold the details
            Dim dsAdditional As New DataSet
            Dim dtDetl As New DataTable
            Dim strData(2) As String
            Dim strRtn As String
            dsAdditional = objTDll.FnXMLToDS(strAddsXml, "")
            If Oprtn = "NC" Or Oprtn = "GC" Then
                ' FnChkApprv returning "0" is treated as auto-approval. LSTAPPRVDBY becomes "Auto"
                ' with the access date, and the APPROVE, REJECT and SENDTOEDIT flags are Y/N/N.
                strData = objuna.FnChkApprv(strUnqID, StrMnuId)
                If strData(0) = "0" Then
                    FnAssignToDS(dsAdditional, "LSTAPPRVDBY", "Auto", "ITEMDET")
                    FnAssignToDS(dsAdditional, "LSTAPPRVDDT", AccessdDt, "ITEMDET")
                    FnAssignToDS(dsAdditional, "APPROVE", "Y", "ITEMDET")
                    FnAssignToDS(dsAdditional, "REJECT", "N", "ITEMDET")
                    FnAssignToDS(dsAdditional, "SENDTOEDIT", "N", "ITEMDET")
                Else
                    ' Without auto-approval, the record is marked for edit (APPROVE "N",
                    ' SENDTOEDIT "Y"). Because FnAssignToDS skips empty values, the "" values only
                    ' add the column and never overwrite an existing value.
                    FnAssignToDS(dsAdditional, "LSTAPPRVDBY", "", "ITEMDET")
                    FnAssignToDS(dsAdditional, "LSTAPPRVDDT", "", "ITEMDET")
                    FnAssignToDS(dsAdditional, "APPROVE", "N", "ITEMDET")
                    FnAssignToDS(dsAdditional, "REJECT", "", "ITEMDET")
                    FnAssignToDS(dsAdditional, "SENDTOEDIT", "Y", "ITEMDET")
                End If
                FnAssignToDS(dsAdditional, "PURPOSE", Purp, "ITEMDET")
                FnAssignToDS(dsAdditional, "ID", KeyFldID, "ITEMDET")
                FnAssignToDS(dsAdditional, "SUBID", SubID, "ITEMDET")
            ElseIf Oprtn = "MC" Then
                ' For "MC", only the last-modified columns are set. PURPOSE, ID and SUBID are left
                ' as they are in the incoming XML.
                FnAssignToDS(dsAdditional, "LSTMODBY", AccessdBy, "ITEMDET")
                FnAssignToDS(dsAdditional, "LSTMODDT", AccessdDt, "ITEMDET")
            ElseIf Oprtn = "A" Then
                strData = objuna.FnChkApprv(strUnqID, StrMnuId)
                If strData(0) = "0" Then
                    FnAssignToDS(dsAdditional, "LSTAPPRVDBY", "Auto", "ITEMDET")
                    FnAssignToDS(dsAdditional, "LSTAPPRVDDT", AccessdDt, "ITEMDET")
                    FnAssignToDS(dsAdditional, "APPROVE", "Y", "ITEMDET")
                    FnAssignToDS(dsAdditional, "REJECT", "N", "ITEMDET")
                    FnAssignToDS(dsAdditional, "SENDTOEDIT", "N", "ITEMDET")
                Else
                    ' On approval without auto-approval, the flags become Y/N/N but LSTAPPRVDBY
                    ' and LSTAPPRVDDT are not set.
                    FnAssignToDS(dsAdditional, "APPROVE", "Y", "ITEMDET")
                    FnAssignToDS(dsAdditional, "REJECT", "N", "ITEMDET")
                    FnAssignToDS(dsAdditional, "SENDTOEDIT", "N", "ITEMDET")
                End If
                FnAssignToDS(dsAdditional, "PURPOSE", Purp, "ITEMDET")
                FnAssignToDS(dsAdditional, "ID", KeyFldID, "ITEMDET")
                FnAssignToDS(dsAdditional, "SUBID", SubID, "ITEMDET")
            End If
            ' CRTDBY and CRTDDT are set for every operation, including tags not handled above,
            ' because these calls sit outside the If block.
            FnAssignToDS(dsAdditional, "CRTDBY", AccessdBy, "ITEMDET")
            FnAssignToDS(dsAdditional, "CRTDDT", AccessdDt, "ITEMDET")
            strRtn = objTDll.FnXMLInAttrFrmt(dsAdditional)
            Return strRtn
        Catch
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Sets a string column on one table of DSet, addressed by name (TblNumber), creating the
    ''' column if needed. An empty ItmVal never writes a value.
    ''' </summary>
    Private Function FnAssignToDS(ByRef DSet As DataSet, ByVal ItmName As String, ByVal ItmVal As String, Optional ByVal TblNumber As String = "0")
        Try
            Dim i As Integer
            ' When the column is new, the value is written to every row. For example, a 3-row
            ' ITEMDET gets the value in rows 0, 1 and 2.
            If Not DSet.Tables(TblNumber).Columns.Contains(ItmName) Then
                DSet.Tables(TblNumber).Columns.Add(ItmName, System.Type.GetType("System.String"))
                For i = 0 To DSet.Tables(TblNumber).Rows.Count - 1
                    If Not ItmVal = "" Then
                        DSet.Tables(TblNumber).Rows(i).Item(ItmName) = ItmVal.ToString
                    End If
                Next
            Else
                ' When the column already exists, only the row at the index held in the class
                ' field inti is updated, not every row.
                If Not ItmVal = "" Then
                    DSet.Tables(TblNumber).Rows(inti).Item(ItmName) = ItmVal.ToString
                End If
            End If
        Catch
            Throw
        End Try
    End Function
    ' For adding the new Column to the Addsubscreen
    Private Function FnAssignToDSAdd(ByRef DSet As DataSet, ByVal ItmName As String, ByVal ItmVal As String)
        Try
            ' The column is added without checking for it first, so a column that already exists
            ' makes ADO.NET throw a DuplicateNameException. The table must also have at least one
            ' row for the value to be set.
            DSet.Tables(0).Columns.Add(ItmName, System.Type.GetType("System.String"))
            DSet.Tables(0).Rows(0).Item(ItmName) = ItmVal.ToString

        Catch ex As Exception
            Throw
        End Try
    End Function
    ' To increase the no. of rows if reqd.
    Private Function FnAssignToDSApp(ByRef DSet As DataSet, ByVal strItmName As String, ByVal strItmVal As String, Optional ByVal StrTblNum As String = "0")
        Dim i As Integer
        Dim blnchkColm As Boolean = False
        Try
            ' The table's columns are scanned by name, and the column is added as String only if
            ' no match is found.
            For i = 0 To DSet.Tables(StrTblNum).Columns.Count - 1
                If DSet.Tables(StrTblNum).Columns(i).ColumnName = strItmName Then
                    blnchkColm = True
                    Exit For
                End If
            Next
            If Not blnchkColm Then
                DSet.Tables(StrTblNum).Columns.Add(strItmName, System.Type.GetType("System.String"))
            End If
            ' A non-empty value is written to every row, overwriting any existing values. An empty
            ' value leaves all rows unchanged.
            For i = 0 To DSet.Tables(StrTblNum).Rows.Count - 1
                If Not strItmVal = "" Then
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
