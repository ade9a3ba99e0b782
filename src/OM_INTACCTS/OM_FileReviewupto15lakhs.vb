' Serves one review screen over XML. Each entry point turns the incoming message into a DataSet
' plus an entity-variable collection, copies the ev* values into class fields, opens a connection
' keyed by user, menu and date-time, and branches on the operation tag. Save tags NC, GC, MC, A
' and R write through the DAL and the unauthorized-record queue. Fetch tags M, N, U and V fill the
' TBLCONTROL row. Replies are string arrays holding a status flag and the reply XML with localized
' messages, and TBLOMTASK helpers tell the page how to show each control.
#Region "Imports Namespace"
Imports WELNONO.DAL_INTACCTS.DAL_FileReviewupto15lakhs

Imports WELNONO.INTACCTS.BL
Imports TTDataAccess.FRW.TTDataAccess
Imports WELNONOFRW.FRW.TTDeveloper
Imports WELNONOFRW.FRW.TTSeqCreator
Imports WELNONOFRW.FRW.TTUnAuthorized
#End Region

Namespace OM_INTACCTS
#Region "Main Class Start"
''' <summary>
''' Each public entry point rewrites the shared fields below (message DataSet, language, connection
''' key, menu and branch ids) before using them. So one instance handles one request at a time; two
''' calls running together on the same instance would read each other's values.
''' </summary>
Public Class OM_FileReviewupto15lakhs

    ''' <summary>
    ''' Connection-string source used by FnAssgnEvToStr. The entry points read the same string again
    ''' through objBConfg, which has the same type.
    ''' </summary>
    Dim objBbkConfig As New WELNONOFRW.FRW.CBS_Config.CBS_Config
    ''' <summary>
    ''' Only receives the screen schema in the entry points; no other member of it is called in this
    ''' class.
    ''' </summary>
    Dim objBL As New BL_FileReviewupto15lakhs
    Dim objdraft As New WELNONOFRW.FRW.TTDraft.DAL_Draft
    ''' <summary>
    ''' Data-access object for the review record's insert, modify, approve, reject, delete, checks
    ''' and descriptions. objadd below has the same type and is used only for the view select.
    ''' </summary>
    Dim objDAL As New DAL_FileReviewupto15lakhs
    Dim ObjWELNONO As New WELNONO.DAL_WELNONO.clsWELNONO
    ''' <summary>
    ''' objTDll, objTheDll and objTTDepr are three instances of the same string helper. Between them
    ''' they convert DataSets to XML and back, and read localized message text by code and language.
    ''' </summary>
    Dim objTDll As New WELNONOFRW.FRW.TTDeveloper.StrManip
    Dim objTheDll As New WELNONOFRW.FRW.TTDeveloper.StrManip
    Dim objWELNONOGEN As New WELNONO.WELNONOGEN.clsWELNONOGEN
    ''' <summary>
    ''' Entity-variable collection array passed with each incoming message to FuncGetXMLString.
    ''' FnRtnEntColValue then reads the ev* values from it, FnChngEntColValues changes one, and
    ''' FuncSetXMLString writes it back into each reply.
    ''' </summary>
    Dim ColnEntVar() As Collection
    Dim objXMLMsg As New WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage
    ''' <summary>
    ''' Keeps connections and transactions by a string key. Every create, commit, rollback and close
    ''' in this class passes strUnqID, so that field must not change between opening a connection
    ''' and closing it.
    ''' </summary>
    Dim objtxn As New TTDataAccess.FRW.TTDataAccess.DAComCon
    Dim objsys As New DAL_WELNONO.clsWELNONO
    ''' <summary>
    ''' Sequence generator behind FnSeqNoGen, FnSetAutoNum and FnGetAutoNum.
    ''' </summary>
    Dim objseq As New WELNONOFRW.FRW.TTSeqCreator.DAComCon_SeqCreator
    ''' <summary>
    ''' objuna and objUnAuth share the unauthorized-queue type. The new, fetch-unauthorized and
    ''' reject paths and FnAssignAddsToDS use objuna, the modify path uses objUnAuth, and approval
    ''' builds its own instance.
    ''' </summary>
    Dim objuna As New WELNONOFRW.FRW.TTUnAuthorized.TTUnAuthorized
    Dim objBSGen As New WELNONO.WELNONOGEN.clsWELNONOGEN
    Dim objadd As New WELNONO.DAL_INTACCTS.DAL_FileReviewupto15lakhs
    Dim objBSyGen As New WELNONO.WELNONOGEN.clsWELNONOGEN
    Dim objBConfg As New WELNONOFRW.FRW.CBS_Config.CBS_Config
    Dim objTTDepr As New WELNONOFRW.FRW.TTDeveloper.StrManip
    Dim objUnAuth As New WELNONOFRW.FRW.TTUnAuthorized.TTUnAuthorized

#Region "Global Variables"
    ''' <summary>
    ''' Backing fields for the parent-screen, schema and caption properties. _ScrXmlSchema is passed
    ''' to every FuncGetXMLString call, so it must be set before any entry point runs.
    ''' </summary>
    Dim _ParentMnuId As String, _ScrXmlSchema As String, _ParentXML As String
    Dim strScrChangXML As String, _ScrXmlCaption As String, _ParentScrId As String
    Dim strCrtdBy As String, StrMnuId As String, strerrmsg1 As String, SelectedItems As String
    Dim StrChrgId As String, strapprove As String, strPKID As String, StrBrId As String
    ''' <summary>
    ''' strchecksum is set to "0" by the modify path whenever an unauthorized-queue insert there
    ''' does not return "-1"; the modify itself still goes ahead.
    ''' </summary>
    Dim strSlNo As String, strchecksum As String, StrCommitFld As String, stradd As String, strCrtdDtTime As String, strerrmsg As String, strlang As String
    Dim strTblName As String, strOPRTN As String, strUnqID As String
    Dim strScrMnVal As String, strMsgID As String, StrFldNm As String, StrtblNm As String
    Dim mode As String, strconn As String, strPrdId As String, StrDispFld As String
    Dim strSellerCode As String, StrMsgParam As String, strscreenxml As String, StrOprBrId As String
    Dim strtxnflag As String, strScrID As String
    Dim tranmode1 As Boolean, tranmode2 As Boolean
    ''' <summary>
    ''' dsRtn holds the screen data that replies are built from. FnSetToDB and FnRtnListItem declare
    ''' their own local dsRtn, so inside them this field is left untouched.
    ''' </summary>
    Dim dsRtn As New DataSet, dsBy As New DataSet, ds As New DataSet, DsSel As New DataSet, dss As New DataSet, dsdraft As New DataSet
    Dim dsChrgTmp As New DataSet, dsnew As New DataSet, DsObj As New DataSet, dsAddRef As New DataSet, dsAdd As New DataSet, dsDesc As New DataSet
    Dim dssnew As New DataSet, dssupd As New DataSet, dsreturn As New DataSet, dddd As New DataSet
    Dim DRW As DataRow, dradd As DataRow
    ''' <summary>
    ''' Dim X(2) creates three slots, 0 to 2; the replies here fill 0 with a status and 1 with XML.
    ''' Several DAL calls replace strLclRet with the array they return, so its length follows the
    ''' last such call.
    ''' </summary>
    Dim StrRet(2) As String, StrUnRet(2) As String, StrAddRet(2) As String, StrRetLcl(2) As String, strChargeID(2) As String, Ret(2) As String, RetDesc(2) As String, strLclRet(2) As String, strAppRet(2) As String
    Dim StrSelChkLstItems() As String
    Dim strUsrID As String, strLogDt As String, strLogDtTime As String
    ''' <summary>
    ''' inti is the row index FnAssignToDS writes to when the column already exists. FnSetToDB
    ''' declares a local of the same name and this field is assigned nowhere in the class, so it
    ''' stays 0 and that write targets the first row.
    ''' </summary>
    Dim inti As Int32, IntVald As Int32
    Dim strScrMVal, stropbrid As String
#End Region

    ''' <summary>
    ''' Builds the first reply for the page: the message is parsed, TBLCONTROL.OprBrID is set from
    ''' evBrId, and the reply is returned with status "-1". No connection is opened here.
    ''' </summary>
    Public Function FnInitPage(ByVal strXml As String, Optional ByVal AllowOverride As Boolean = False) As String()
        Try
            ' This StrRet hides the class field of the same name; only elements 0 and 1 are
            ' filled.
            Dim dsLcl As New DataSet, StrRet(2) As String
            dsLcl.DataSetName = "DETAIL"
            ' Sets the shared fields (language, connection string, operation tag, key) from the
            ' message. dsLcl is passed, but FnAssgnEvToStr parses into the ds field, not into its
            ' DS argument.
            FnAssgnEvToStr(strXml, ColnEntVar, dsLcl)
            objXMLMsg.FuncGetXMLString(strXml, ColnEntVar, dsRtn, strerrmsg, _ScrXmlSchema)
            ' Needs a TBLCONTROL table with at least one row and an OprBrID column. Otherwise the
            ' exception goes up through the Catch, which rethrows it unchanged.
            dsRtn.Tables("TBLCONTROL").Rows(0).Item("OprBrID") = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evBrId")
            StrRet(0) = "-1"
            StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg)
            Return StrRet
        Catch ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' ParentScrId is only stored and returned by this class.
    ''' </summary>
    Property ParentScrId() As String
        Get
            Return _ParentScrId
        End Get
        Set(ByVal Value As String)
            _ParentScrId = Value
        End Set
    End Property
    ''' <summary>
    ''' FnSetToDB overwrites this backing field with evScrId, so a value set here before a save is
    ''' replaced by the screen id.
    ''' </summary>
    Property ParentMnuId() As String
        Get
            Return _ParentMnuId
        End Get
        Set(ByVal Value As String)
            _ParentMnuId = Value
        End Set
    End Property
    Property ParentXML() As String
        Get
            Return _ParentXML
        End Get
        Set(ByVal Value As String)
            _ParentXML = Value
        End Set
    End Property
    ''' <summary>
    ''' Parses the message into the ds field and copies the session values into fields. The
    ''' connection key is user id, menu id and date-time joined, with all spaces then removed: user
    ''' "ab", menu "M7" and date-time "12 34" give "abM71234". FnRtnListItem and FnCallFrmUIEvent
    ''' use this key as is; the other entry points rebuild it without removing spaces.
    ''' </summary>
    Private Function FnAssgnEvToStr(ByVal strXML As String, ByRef Coln As Collection(), ByRef DS As DataSet)
        Try
            'Converting XML to DataSet
            objXMLMsg.FuncGetXMLString(strXML, ColnEntVar, ds, strerrmsg, _ScrXmlSchema)
            ' The strconn set here is what FnRtnListItem and FnCallFrmUIEvent open their
            ' connection with.
            strconn = objBbkConfig.GetCnStr
            'Declaring values to the respective global variables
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
    End Function

    ''' <summary>
    ''' Save entry point. It parses the message, opens the keyed connection and dispatches on
    ''' evOprtnTag: NC/GC insert, MC modify, A approve, R reject. Each branch appends a message,
    ''' serializes the reply and returns, and the Finally block then settles the transaction and
    ''' closes the connection. A tag that matches no branch falls through and returns the array set
    ''' at the start, with no element filled.
    ''' </summary>
    Public Function FnSetToDB(ByVal strXml As String, ByVal AllowOverride As String) As String()

        Try
            Dim StrRet(2) As String, i As Integer, dstemp As New DataSet, ds As New DataSet, dss As New DataSet, dsout As New DataSet

            Dim strStatus, strRetVal, strRetCd, strRetMsg As String, StrDescr As String
            Dim StrMnuID1, strOperation, strExcepID As String, strOutXML, strMode As String, StrBrId As String
            Dim StrRet1(2) As String, StrRetSrl(2) As String
            Dim intRowCount As Integer, intColCount As Integer, IntRetval As Integer, intCount As Integer
            Dim strChargeID, strAmount, strAttribute, strValueDate As String, strXmladdrsvc As String, strlineBr As String = ""
            ' Sets the default return value to the local StrRet, which every branch fills before
            ' returning it explicitly.
            FnSetToDB = StrRet
            Dim AcctIntTbl, dsAssign, dsEnt As String, strPKvalue, strIntPvt, strEvtId, strCusType, strAcctCat As String
            Dim dsApprov, strLclAudit As String, strState1 As String, StrFeature As String
            Dim strCustId As String, StrInstYN1, strCCASA, strCurBal, strDepID, strModified, strSrcrLmt, strRecStatus As String
            Dim strTCHID As String, strNomDesc As String, StrIsFinalStep, strCustTyp As String
            Dim StrSrcScrID, StrSrcScrTyp As String, strDocNum As String
            Dim StrAcctId As String, StrLnDepYN As String, StrTrnEvnt As String, StrOpenDt As String
            Dim StrSancDt As String, StrSancAmt As String, StrMatDt As String, StrOperMode As String
            Dim StrTotAmt As String, StrRejInt As String
            Dim dsRtn As New DataSet, dsACCTINT As New DataSet, ds3 As New DataSet, DsAdd As New DataSet, DsUpd As New DataSet
            Dim dssent As New DataSet
            Dim IntRWCNT As Integer
            Dim strScrStatus As String, strMsgParam As String, strScrNm, strPrimaryID, strMaxBrID As String, strPrdCCY As String
            Dim strFromAccID, strToAccID, strNomID, StrBusDt As String, StrProdId As String
            Dim dtnow As String, StrPrdID, strPrdNomID, strSubSec, strCustCat, strSubsType, StrChkConfiguration As String, StrSchemeType As String
            Dim strApprov As String, StrAltId As String
            Dim StrFormType, StrFname, StrSel As String, StrInstYN, StrLSODeatails As String, StrBnkAcctId As String

            ' This local StrCommitFld hides the class field. It stays Nothing unless the approval
            ' path or the Catch block sets it to "0".
            Dim dsLcl As New DataSet, StrCommitFld, StrTranMode As String
            Dim ArrAddRefDet() As String
            Dim strCountryCode As String, strCurBrCd As String
            Dim StrCalBased As String, dsAcctIntTbl As New DataSet
            Dim StrChildSchemaCount As String, StrSchemaType As String, StrFamID As String
            Dim strProdType As String, strIntTypes As String

            Dim strXmlPure, strxmlmodify, stradds As String
            Dim strAlterId As String, strBrkId As String
            Dim FrmSubType As String, dblLnAmorAmt As String, StrExpired As String

            Dim StrTranStatus, strxmlUPD, strchild, strxmlscrch, strCustomerType, strEntityNum, strxmldeleted, Childtbl, strAcctCode As String, strAmt As String
            Dim strXmlchkdbchild, strXmlchk, strCurDt, strEffDt, strIDType, strIDvalue, Str() As String
            Dim scheck, strSIN, strTIN, strPAN, StrCustGUID, StrExtCustSrcRefNo, strTxnBrAdr, strSinState, strSinDt, strCNTrnLmt As String
            Dim strLoanTrnLmt, strPSLNum, strPSLSubCatID, strPSLTrnLmtAmt, strPSLLoanTrnLmtAmt, strFreeResField1, strFreeResField2, strFreeResField3 As String
            Dim strCust_tDedupMstr, strLIPYn, StrCustName, strAddNfo1, strAddNfo2 As String

            Dim strSubSecCode, strLoanCatCode, strCustCatCode, strNonLoanCatCode, strPSLSubCatName As String
            Dim strEBPLCode, strRBIDirectoryCode, strRBIHFCCode, strBusinessSector, strSubSector As String
            Dim strActivity, strDistributionChannel, strConstitution, strIndustry, strDefaulter As String
            Dim strUCICID, strPSLId, strTCHIDDesc, strCustClassNm, strCalSubTyp, strRBTrnLmt, strRepBnkTrnLmt As String
            Dim strCustClassCD, strFBTrnLmt, strOwnerCNTrnLmt, strOwnerBRTrnLmt, strDebitTransLmt, strCNRBICode As String


            Dim Objconfig As New WELNONO.WELNONOGEN.clsWELNONOGEN, strBusinessDt As String
            Dim XDoc As New System.Xml.XmlDocument
            Dim Nod As Xml.XmlNodeList
            Dim strLen, inti, intC1, intC2, intD As Integer
            Dim DrCheck() As DataRow
            Dim ErrCode As String
            StrChrgId = ""

            ' This value does not last: FnAssgnEvToStr replaces it, and it is rebuilt again below
            ' from user, menu and date-time before the connection is opened.
            strUnqID = "OMAS" & Replace(DateTime.Now.ToString("ddMMyy"), "-", "") & DateTime.Now.ToString("HHmmss")
            i = "0"

            FnAssgnEvToStr(strXml, ColnEntVar, ds)
            ' Parses into the local dsRtn, not the class field; every branch below serializes and
            ' replies from this local copy.
            objXMLMsg.FuncGetXMLString(strXml, ColnEntVar, dsRtn, strerrmsg, _ScrXmlSchema)

            strScrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evScrId")
            strUsrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evUsrId")
            strOPRTN = objBSyGen.FnRtnEntColValue(ColnEntVar, "evOprtnTag")
            StrMnuId = objBSyGen.FnRtnEntColValue(ColnEntVar, "evMnuId")
            StrOprBrId = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBrId")
            strLogDtTime = objBSyGen.FnRtnEntColValue(ColnEntVar, "evDateTime")
            strlang = objBSyGen.FnRtnEntColValue(ColnEntVar, "evUsrBrwLang")
            StrBrId = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBrID")
            ' Rebuilt without removing spaces, so the key for this connection differs from the one
            ' FnAssgnEvToStr produced whenever the date-time contains spaces.
            strUnqID = strUsrID & StrMnuId & strLogDtTime
            strconn = objBConfg.GetCnStr
            objtxn.FuncCreateConnection(strUnqID, strconn)
            ' The message must carry TBLCONTROLDEF and TBLCONTROL tables with a row each;
            ' HDU_PK_ID and SLNo are read from them, and a missing table or row throws.
            strPKID = dsRtn.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID")
            strTblName = "INT_tAcctMst"
            strScrMnVal = dsRtn.Tables(0).Rows(0).Item("SLNo")
            strSlNo = dsRtn.Tables("TBLCONTROL").Rows(0).Item("SLNo")
            ' The table-name constant set above is replaced by the name of the first table in the
            ' message.
            strTblName = dsRtn.Tables(0).TableName
            ' _ParentMnuId takes the screen id, so the unauthorized-queue checks in NC/GC and MC
            ' run whenever evScrId is not empty.
            _ParentMnuId = objBSyGen.FnRtnEntColValue(ColnEntVar, "evScrId")
            StrDispFld = dsRtn.Tables("TBLCONTROL").Rows(0).Item("SLNo")

            strBusinessDt = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBusnsDt")
            ' strLogDt holds the user id here. The NC/GC insert passes it in the same position
            ' where the modify path passes strUsrID.
            strLogDt = objBSyGen.FnRtnEntColValue(ColnEntVar, "evUsrId")

            objBL.ScrXmlSchema = _ScrXmlSchema
            ' New record. When the screen id is set, the queue is checked first, and a new
            ' unauthorized entry is inserted only when the check returns "0". Neither result
            ' changes the flow, and the record insert below runs either way. On success no commit
            ' happens in this branch; it comes from the Finally block, because StrCommitFld is
            ' still Nothing.
            If strOPRTN = "NC" Or strOPRTN = "GC" Then
                Dim strXMLData As String = objTDll.FnDSToXML(dsRtn), SIGNA As String

                If _ParentMnuId <> "" Then
                    Ret = objuna.FnFetchFrmUnAuth(strUnqID, _ParentMnuId, strScrMnVal, StrOprBrId)
                    If Ret(0) = "0" Then
                        Ret = objuna.FnInsertUnAuth(strUnqID, _ParentMnuId, strScrMnVal, StrOprBrId, strSlNo, strLogDt, strBusinessDt, strXMLData)
                    End If
                End If

                ' The whole serialized screen goes to the DAL together with the serial number and
                ' connection key; a first element of "-1" means success.
                strLclRet = objDAL.FuncINT_sINSFileReviewupto15lakhs(strXMLData, strSlNo, strUnqID)

                ' Success gives StrRet(0) "-1" and P020; failure gives "0" and the P006 text
                ' under code P020, and also rolls back.
                If strLclRet(0) = "-1" Then
                    StrRet(0) = "-1"
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P020", "Process", objTDll.FNReadResource("P020", strlang, "MSG"), "")
                Else
                    StrRet(0) = "0"
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P020", "Process", objTDll.FNReadResource("P006", strlang, "MSG"), "")
                    objtxn.FuncRollbackTransaction(strUnqID)
                End If
                StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg)
                Return StrRet
            ElseIf strOPRTN = "MC" Then
                ' Modify. When the screen id is set and the queue check returns "0", the entry is
                ' inserted under the screen id and, if that gives "-1", again under the menu id.
                ' If the check returns anything else, or no screen id is set, it is inserted under
                ' the menu id only. Any insert not giving "-1" only sets strchecksum to "0"; the
                ' modify still runs.
                Dim strXMLData As String = objTDll.FnDSToXML(dsRtn), SIGNA As String
                If _ParentMnuId <> "" Then
                    strLclRet = objUnAuth.FnFetchFrmUnAuth(strUnqID, _ParentMnuId, strScrMnVal, StrOprBrId)
                    If strLclRet(0) = "0" Then
                        strLclRet = objUnAuth.FnInsertUnAuth(strUnqID, _ParentMnuId, strScrMnVal, StrOprBrId, strSlNo, strUsrID, strLogDtTime, strXMLData)
                        If strLclRet(0) = "-1" Then
                            strLclRet = objUnAuth.FnInsertUnAuth(strUnqID, StrMnuId, strScrMnVal, StrOprBrId, strSlNo, strUsrID, strLogDtTime, strXMLData)
                            If strLclRet(0) <> "-1" Then
                                strchecksum = "0"
                            End If
                        Else
                            strchecksum = "0"
                        End If
                    Else
                        strLclRet = objUnAuth.FnInsertUnAuth(strUnqID, StrMnuId, strScrMnVal, StrOprBrId, strSlNo, strUsrID, strLogDtTime, strXMLData)
                        If strLclRet(0) <> "-1" Then
                            strchecksum = "0"
                        End If
                    End If
                Else
                    strLclRet = objUnAuth.FnInsertUnAuth(strUnqID, StrMnuId, strScrMnVal, StrOprBrId, strSlNo, strUsrID, strLogDtTime, strXMLData)
                    If strLclRet(0) <> "-1" Then
                        strchecksum = "0"
                    End If
                End If

                ' Both outcomes append the P001 text under code P020. The caller therefore tells
                ' success from failure by element 0 ("-1" after commit, "0" after rollback), not
                ' by the message.
                strLclRet = objDAL.FnModFileReviewupto15lakhs(strUnqID, strSlNo, strXMLData)
                If strLclRet(0) = "-1" Then
                    StrRet(0) = "-1"
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P020", "Process", objTDll.FNReadResource("P001", strlang, "MSG"), "")
                    objtxn.FuncCommitTransaction(strUnqID)

                Else
                    StrRet(0) = "0"
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P020", "Process", objTDll.FNReadResource("P001", strlang, "MSG"), "")
                    objtxn.FuncRollbackTransaction(strUnqID)
                End If

                StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg)
                Return StrRet

            ElseIf strOPRTN = "A" Then
                ' Approval. The first element FnApprove returns picks the outcome. "1" runs the
                ' DAL approve and reports P003 whatever that returns. "2" reports P014. "3"
                ' reports P007 and sets StrCommitFld to "0", so the Finally block rolls back.
                Dim strXMLData As String = objTDll.FnDSToXML(dsRtn)
                Dim DSApprove As New DataSet, StrMsgId As String
                Dim StrDispFld1 As String()
                Dim objwork As New WELNONOFRW.FRW.TTUnAuthorized.TTUnAuthorized
                Dim objass As New DataSet
                Dim objdescr As New WELNONOFRW.FRW.TTDeveloper.StrManip, StrWfId As String
                Dim StrApprv As String()
                Dim StrApprvMsg() As String

                ' Uses the unauthorized-queue instance built just above, not the class fields.
                StrApprv = objwork.FnApprove(strUnqID, StrMnuId, strScrMnVal, StrOprBrId, strUsrID, strBusinessDt)

                If StrApprv(0) = "1" Then
                    strLclRet = objDAL.FnApproveupto15lakhs(strUnqID, strSlNo, strXMLData)
                    If strLclRet(0) = "-1" Then
                        StrMsgId = "P003"
                    Else
                        StrMsgId = "P003"
                    End If
                ElseIf StrApprv(0) = "2" Then
                    'more than 1

                    StrMsgId = "P014"
                ElseIf StrApprv(0) = "3" Then
                    'Same user cannot approve

                    StrMsgId = "P007"
                    StrCommitFld = "0"
                End If

                ' Any approval result other than "1" sets element 0 to "0".
                If StrApprv(0) <> "1" Then StrRet(0) = "0"
                strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, StrMsgId, "Process", objdescr.FNReadResource(StrMsgId, strlang, "MSG"), "")
                StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg)
                Return StrRet

            ElseIf strOPRTN = "R" Then
                ' Reject. Here a DAL result of "-1" is reported as error E001 and rolled back. Any
                ' other result deletes the record's unauthorized entries under the menu id,
                ' reports P004 and commits; the delete's own result does not change the flow.
                Dim strXMLData As String = objTDll.FnDSToXML(dsRtn)

                strLclRet = objDAL.FnRejectupto15lakhs(strUnqID, strSlNo, strXMLData)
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
        Catch
            ' Any exception marks the local commit flag "0", so the Finally block rolls back
            ' before the exception reaches the caller.
            StrCommitFld = "0"
            Throw
        Finally
            ' This reads the local StrCommitFld declared in this method, not the class field. Only
            ' "0" rolls back; any other value, including Nothing, commits. It runs after any
            ' branch-level commit or rollback, and the connection is closed last on every path,
            ' including exceptions.
            If (StrCommitFld <> "0") Then
                objtxn.FuncCommitTransaction(strUnqID)
            Else
                objtxn.FuncRollbackTransaction(strUnqID)
            End If
            objtxn.FuncCloseConnection(strUnqID)

        End Try

    End Function
    ''' <summary>
    ''' Chk Child Approval
    ''' </summary>
    Public Function FnChkChildApproval(ByVal strUnqID As String, ByVal ds As DataSet, ByRef strLclRet As String()) As String()
        ' Copies PrdID from row 0 of CUS_tShrAcctMst into the shared StrBrId field and reads
        ' AcctID, so that table must exist in the DataSet passed in. When the caller's strLclRet
        ' reports "0", its text becomes the current message. strLclRet is ByRef, so changes made
        ' here reach the caller.
        Try
            Dim StrRet(2) As String, i, intc As Int32, strmsg, strBusDt As String
            strBusDt = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evBusnsDt")

            StrBrId = ds.Tables("CUS_tShrAcctMst").Rows(0).Item("PrdID")
            Dim strAcctID As String = ds.Tables("CUS_tShrAcctMst").Rows(0).Item("AcctID")


            If strLclRet(0) = "0" Then
                strerrmsg = strLclRet(1)
            End If
            Dim dsAdd As New DataSet
            If StrRet(0) = "0" Then
                dsAdd = objTDll.FnXMLToDS(StrRet(1), "")
                intc = dsAdd.Tables(0).Rows.Count - 1
                ' For each row of the error list, the message text for ERRORNO is read in the
                ' user's language and VALUE is substituted into it. The result is appended as an
                ' ERROR entry, and strLclRet(1) ends with the full message text.
                For i = 0 To intc

                    strLclRet(0) = StrRet(0)
                    strerrmsg1 = objTDll.FNReadResource(dsAdd.Tables(0).Rows(i).Item("ERRORNO"), strlang, "MSG")
                    strmsg = WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage.FnAssgnMsgParam(dsAdd.Tables(0).Rows(i).Item("VALUE"), strerrmsg1)
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, dsAdd.Tables(0).Rows(i).Item("ERRORNO"), "ERROR", strmsg, "")
                    strLclRet(1) = strerrmsg
                Next

            End If


        Catch ex As Exception

            Throw

        End Try
    End Function
    ''' <summary>
    ''' Fetch entry point. After the same parse and connection setup as the save path, it dispatches
    ''' on evOprtnTag. M loads the record for editing once the modify check passes, N issues a new
    ''' serial number, U reloads the pending copy from the unauthorized queue, and V loads the
    ''' stored record for viewing. Paths that do not return early reply with element 0 set by their
    ''' branch.
    ''' </summary>
    Public Function FnFetchFrmDB(ByVal strXml As String, Optional ByVal AllowOverride As Boolean = False) As String()

        Try
            Dim strStatus As String, strRetMsg, StrMnuID1, strOperation, strExcepID As String, strOutXML, strMode As String
            Dim StrRet1(2) As String, StrRetSrl(2) As String, strChargeID, strAmount, strAttribute, strValueDate As String, strXmladdrsvc As String
            Dim intRowCount, intColCount, IntRetval, intCount As Integer
            Dim DsModify As New DataSet, DsView As New DataSet, dscount As DataSet, DSChargedt As New DataSet, DSMulti As New DataSet
            Dim dsrl As New DataSet, dsgarantors, dsaddresses As New DataSet
            Dim strXmlin As String, strLclMnuId As String, strErrExcep As String, strScrNm As String, strMaxBrID, strPrdCCY As String
            Dim dtnow As String, StrPrdID, StrAcctID, strCalSubTyp As String, strFromAccID, strToAccID, strNomID, StrBusDt, CustomerID As String
            Dim StrChrgId, strApprov As String, StrBnkAcctId As String, StrProdId, strCountryCode, strCurBrCd, strstate As String, LocalFlg As String, dsArrAdd As New DataSet
            Dim dsNomDet, dsAllAcctDet, strPySchDet, StrUCICID, StrTCHID, StrCustId, dsShrId, StrCNCoAcctType, strPrdNomId As String, dsRequiredDet, dsPayDet, dsSecDet As New DataSet
            Dim strapprv, strPurRef, strCurRat, strTCHIDDesc, strCustCat, strPrdShrtNm As String, StrExpired As String
            Dim StrFname, StrSel, strAcctCode, strxfer, strPrdType As String
            Dim strVstLoadYN, StrRestructureYN, StrProd_DeviYN, StrFullDisbYN As String
            Dim StrChkConfiguration, StrCustIDSchema, strNomDesc, ArrAddr(), strSegType, strSchmRef, strSchmRefDesc As String
            Dim strDecreasingFrmYN, strFrmCntr As String
            Dim StrTrnEvnt, StrOpenDt, StrMatDt, StrSancDt, StrSancAmt, StrTotAmt, strEntityNum, StrOperMode, StrCltRef As String
            Dim strNumSchm, strModified, strSrcrLmt As String, StrRejInt, StrTrnAmt, StrPrdOpenDt, StrReqDebitYN As String
            Dim StrRefTypAId, StrRefTypBId, StrRefTypCId, StrDBnkAcctId, StrFeature As String
            Dim atclocId, dsucicdetl, dstshraddress, dsMeminfo, dsAddNomtrDet, DsAddInfo As String, intcount1, intcount2, indcount3, intcount0 As Integer
            Dim DSGridDetail, DSTitl As New DataSet


            Dim strLcl1, strScrXml, dsBy, strLegalYN, dsTxnRef, strLcl2, strSegmentId, strSubSegmentId, strAddInfoXML, strParentGlId, strWhetherRepatriate, strsancactid, strlimitId, strLimitTypeCode, strsctyType, strseccode, strsec, strseceff, strsecSrc, strallocOD, strallocCols As String
            Dim strOpenFbDt, strSchmCode, strSchmDesc, strCustClassNm, strCustClassCD As String
            Dim strAcctOptn, strCusType, strSavAcctID, strSalaryPayCode, strStaffCode, strPreFix, strREBrCode, strMixFileCntr, dsAcctID, PrdDesc, strAcctName As String
            Dim StrUpdate, StrDepTrnAllowed, StrWthrTrnAlowd, StrActivate, strStatLvl, strChrStat1, strChrStat2, strchrIntMethod, strChrRepFrmtTyp, strChrRepDt, strChrRepLvl, strChrStatPvt2, strChrStatPvt1 As String
            Dim strLnYN, strFromAcctID, StrMINDPSTYN, strCr, strTotsancAmt, stftotsancamt, strloanPurpDesc, strloanPurposeCode, strPSLLoanTrnLmtAmt As String
            Dim strPrdCCY1, strPrdCCY2, stroptno, StrChrgOptn, strFbDtYN As String
            Dim StrSancDt1, StrOpenDt1, strroutOn, strperdsubAcctYN, StrAcctID1, strCustId1, stracctname1, strWhetherWaiverCharge As String
            Dim strlog As String, StrOutst As String, dttoday As String, dtVal As String, strbrwlang As String, strBrkId, StrSign, strBrCode, StrBrNam, StrBrTyp, StrAdrLn1, StrAdrLn2, StrAdrLn3, StrBrState, StrBrCity, StrBrPin, StrBrPhn, StrBrFax As String
            Dim strBrLicNo, StrBrLicNoDt, StrBrBSRNo, StrSplBr, StrSplBrCoulmn, Stradoptperson, strAdoptDt, strPMID, strBrAdLn4 As String

            Dim strInitialCredit, strAmt As String
            Dim StrCustNm As String
            Dim strCustomerID, strLnLimId, strDralinit As String
            Dim StrCalIntMode As String
            Dim strBusinessDt As String

            FnAssgnEvToStr(strXml, ColnEntVar, ds)
            ' Parses into the class field dsRtn, so unlike the save path this method edits and
            ' replies from the shared field.
            objXMLMsg.FuncGetXMLString(strXml, ColnEntVar, dsRtn, strerrmsg, _ScrXmlSchema)

            strScrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evScrId")
            strUsrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evUsrId")
            strOPRTN = objBSyGen.FnRtnEntColValue(ColnEntVar, "evOprtnTag")
            StrMnuId = objBSyGen.FnRtnEntColValue(ColnEntVar, "evMnuId")
            strLogDt = objBSyGen.FnRtnEntColValue(ColnEntVar, "evLogDt")
            strLogDtTime = objBSyGen.FnRtnEntColValue(ColnEntVar, "evDateTime")
            StrOprBrId = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBrID")
            strlang = objBSyGen.FnRtnEntColValue(ColnEntVar, "evUsrBrwLang")
            StrBrId = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBrId")
            strUnqID = strUsrID & StrMnuId & strLogDtTime
            strconn = objBConfg.GetCnStr
            objtxn.FuncCreateConnection(strUnqID, strconn)
            objBL.ScrXmlSchema = _ScrXmlSchema


            ' Replaced a few steps later by the name of the first message table.
            strTblName = "INT_tAcctMst"

            strSlNo = dsRtn.Tables("TBLCONTROL").Rows(0).Item("SLNo")

            strPKID = dsRtn.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID")
            strScrMnVal = dsRtn.Tables(0).Rows(0).Item("SLNo")
            strTblName = dsRtn.Tables(0).TableName
            StrDispFld = dsRtn.Tables("TBLCONTROL").Rows(0).Item("SLNo")

            If strOPRTN = "M" Then
                strUnqID = strUsrID & StrMnuId & strLogDtTime
                strconn = objBConfg.GetCnStr
                objtxn.FuncCreateConnection(strUnqID, strconn)

                ' FnWhetherForModifyUpto15lakhs decides whether the record may be loaded for
                ' modify: "-1" loads it, and anything else replies with V194 and status "0".
                strMsgID = objDAL.FnWhetherForModifyUpto15lakhs(strUnqID, strSlNo, strErrExcep)

                If strMsgID = "-1" Then
                    ' StrRet here is the class field; ReDim gives it three fresh, empty slots
                    ' before the select fills it.
                    ReDim StrRet(2)
                    strBusinessDt = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evBusnsDt")

                    StrRet = objDAL.FuncINT_sSELFileReviewupto15lakhs(strUnqID, strSlNo, AllowOverride)

                    Dim dsAdd As New DataSet
                    ' The select result must hold a table named "table" with at least one row.
                    ' Every column copied below must exist both there and in TBLCONTROL, otherwise
                    ' a missing one throws.
                    dsAdd = objTDll.FnXMLToDS(StrRet(1), "")

                    dsRtn.Tables("TBLCONTROL").Rows(0).Item("DateOfReview") = dsAdd.Tables("table").Rows(0).Item("DateOfReview")
                    dsRtn.Tables("TBLCONTROL").Rows(0).Item("LoanNoRefereceNo") = dsAdd.Tables("table").Rows(0).Item("LoanNoRefereceNo")
                    dsRtn.Tables("TBLCONTROL").Rows(0).Item("BrID") = dsAdd.Tables("table").Rows(0).Item("BrID")
                    dsRtn.Tables("TBLCONTROL").Rows(0).Item("PrdID") = dsAdd.Tables("table").Rows(0).Item("PrdID")
                    dsRtn.Tables("TBLCONTROL").Rows(0).Item("AcctID") = dsAdd.Tables("table").Rows(0).Item("AcctID")
                    dsRtn.Tables("TBLCONTROL").Rows(0).Item("NameOfTheParty") = dsAdd.Tables("table").Rows(0).Item("NameOfTheParty")
                    dsRtn.Tables("TBLCONTROL").Rows(0).Item("NameOfGuarantor") = dsAdd.Tables("table").Rows(0).Item("NameOfGuarantor")
                    dsRtn.Tables("TBLCONTROL").Rows(0).Item("LSONo") = dsAdd.Tables("table").Rows(0).Item("LSONo")
                    dsRtn.Tables("TBLCONTROL").Rows(0).Item("LoanSanctioned") = dsAdd.Tables("table").Rows(0).Item("LoanSanctioned")
                    dsRtn.Tables("TBLCONTROL").Rows(0).Item("DateOFAvailment") = dsAdd.Tables("table").Rows(0).Item("DateOFAvailment")
                    dsRtn.Tables("TBLCONTROL").Rows(0).Item("AsOnDate") = dsAdd.Tables("table").Rows(0).Item("AsOnDate")

                    dsRtn.Tables("TBLCONTROL").Rows(0).Item("BalOs") = dsAdd.Tables("table").Rows(0).Item("BalOs")
                    dsRtn.Tables("TBLCONTROL").Rows(0).Item("TotalDue") = dsAdd.Tables("table").Rows(0).Item("TotalDue")
                    dsRtn.Tables("TBLCONTROL").Rows(0).Item("SecurityDetails") = dsAdd.Tables("table").Rows(0).Item("SecurityDetails")
                    dsRtn.Tables("TBLCONTROL").Rows(0).Item("Repaymentperformance") = dsAdd.Tables("table").Rows(0).Item("Repaymentperformance")
                    dsRtn.Tables("TBLCONTROL").Rows(0).Item("SubmissonBCSEUC") = dsAdd.Tables("table").Rows(0).Item("SubmissonBCSEUC")
                    dsRtn.Tables("TBLCONTROL").Rows(0).Item("DateofSubmission") = dsAdd.Tables("table").Rows(0).Item("DateofSubmission")
                    dsRtn.Tables("TBLCONTROL").Rows(0).Item("ComplianceOfLSOconditions") = dsAdd.Tables("table").Rows(0).Item("ComplianceOfLSOconditions")
                    dsRtn.Tables("TBLCONTROL").Rows(0).Item("DateOfPostSanctionVisitbyBranch") = dsAdd.Tables("table").Rows(0).Item("DateOfPostSanctionVisitbyBranch")
                    dsRtn.Tables("TBLCONTROL").Rows(0).Item("GeneralRemarks") = dsAdd.Tables("table").Rows(0).Item("GeneralRemarks")
                    dsRtn.Tables("TBLCONTROL").Rows(0).Item("NewReviewDateOn") = dsAdd.Tables("table").Rows(0).Item("NewReviewDateOn")
                    StrRet(0) = "-1"
                    ' strLclRet is the class field, holding whatever the last call that set it
                    ' left there. If that was "0", the reply carries V017 with status "1";
                    ' otherwise the status is "-1". Both paths return strLclRet, not StrRet.
                    If strLclRet(0) = "0" Then
                        strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "V017", "VALIDATION", objTDll.FNReadResource("V017", strlang, "MSG"), "")
                        strLclRet(0) = "1"
                        strLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg)
                        Return strLclRet
                    Else
                        strLclRet(0) = "-1"
                        strLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg)

                        Return strLclRet
                    End If
                Else
                    ' Reached when the modify check returns anything other than "-1".
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "V194", "VALIDATION", objTTDepr.FNReadResource("V194", strlang, "MSG"), "")
                    StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg)
                    StrRet(0) = "0"
                    Return StrRet
                End If
            ElseIf strOPRTN = "N" Then
                ' The next value for purpose SeirallNumber from the sequence generator becomes the
                ' new record's serial.
                dsRtn.Tables("TBLCONTROL").Rows(0).Item("SlNo") = FnGetAutoNum(strUnqID, "SeirallNumber")
                StrRet(0) = "-1"
            ElseIf strOPRTN = "U" Then
                ' The stored unauthorized entry is fetched by HDU_PK_ID. The first cell of its
                ' first table is itself the saved screen XML, which is parsed and replaces dsRtn,
                ' after which the key is written back into it.
                strLclRet = objuna.FnGETUnAuth(strUnqID, strPKID)
                dss = objTDll.FnXMLToDS(strLclRet(1), "")
                dsRtn = objTDll.FnXMLToDS(dss.Tables(0).Rows(0).Item(0), "")
                dsRtn.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID") = strPKID
                ObjWELNONO.FnReturnRecStatusEnt(strUnqID, strlang, StrMnuId, strScrMnVal, ColnEntVar, strOPRTN, StrOprBrId, "N", "N")
                Dim ds1 As New DataSet

                StrRet(0) = "-1"

            ElseIf strOPRTN = "V" Then
                Dim dssVilleValue As New DataSet, dsVNF As New DataSet, dsVArr As New DataSet
                Dim dsManualadd As New DataSet, dsdescr As New DataSet, dsedit As New DataSet
                ' A "-1" result lets the view proceed; "0" marks strLclRet(0) as "0", and any
                ' other value leaves the reply without record data.
                strMsgID = objDAL.FnIDChk_ForViewupto15lakhs(strUnqID, strSlNo, strLclMnuId)
                If strMsgID = "0" Then
                    strLclRet(0) = "0"
                End If

                If strMsgID = "-1" Then
                    ' Uses the objadd instance of the same DAL type. Its array replaces StrRet, so
                    ' when the select succeeds but returns a "Table" with no rows, element 0 stays
                    ' "-1" and the reply keeps the TBLCONTROL values that came in.
                    StrRet = objadd.FuncINT_sViwFileReviewupto15lakhs(strUnqID, strSlNo, AllowOverride)
                    If StrRet(0) = "-1" Then
                        Dim dsArrd As New DataSet, ds As New DataSet
                        dsdescr = objTDll.FnXMLToDS(StrRet(1), "")
                        ' DataSet table lookup by name ignores case when only one table matches,
                        ' so "Table" here and "table" in the modify path reach the same table.
                        If dsdescr.Tables.Contains("Table") Then
                            If dsdescr.Tables("Table").Rows.Count > 0 Then

                                dsRtn.Tables("TBLCONTROL").Rows(0).Item("DateOfReview") = dsdescr.Tables(0).Rows(0).Item("DateOfReview")
                                dsRtn.Tables("TBLCONTROL").Rows(0).Item("LoanNoRefereceNo") = dsdescr.Tables(0).Rows(0).Item("LoanNoRefereceNo")
                                dsRtn.Tables("TBLCONTROL").Rows(0).Item("BrID") = dsdescr.Tables(0).Rows(0).Item("BrID")
                                dsRtn.Tables("TBLCONTROL").Rows(0).Item("PrdID") = dsdescr.Tables(0).Rows(0).Item("PrdID")
                                dsRtn.Tables("TBLCONTROL").Rows(0).Item("AcctID") = dsdescr.Tables(0).Rows(0).Item("AcctID")
                                dsRtn.Tables("TBLCONTROL").Rows(0).Item("NameOfTheParty") = dsdescr.Tables(0).Rows(0).Item("NameOfTheParty")
                                dsRtn.Tables("TBLCONTROL").Rows(0).Item("NameOfGuarantor") = dsdescr.Tables(0).Rows(0).Item("NameOfGuarantor")
                                dsRtn.Tables("TBLCONTROL").Rows(0).Item("LSONo") = dsdescr.Tables(0).Rows(0).Item("LSONo")
                                dsRtn.Tables("TBLCONTROL").Rows(0).Item("LoanSanctioned") = dsdescr.Tables(0).Rows(0).Item("LoanSanctioned")
                                dsRtn.Tables("TBLCONTROL").Rows(0).Item("DateOFAvailment") = dsdescr.Tables(0).Rows(0).Item("DateOFAvailment")
                                dsRtn.Tables("TBLCONTROL").Rows(0).Item("AsOnDate") = dsdescr.Tables(0).Rows(0).Item("AsOnDate")
                                dsRtn.Tables("TBLCONTROL").Rows(0).Item("BalOs") = dsdescr.Tables(0).Rows(0).Item("BalOs")
                                dsRtn.Tables("TBLCONTROL").Rows(0).Item("TotalDue") = dsdescr.Tables(0).Rows(0).Item("TotalDue")
                                dsRtn.Tables("TBLCONTROL").Rows(0).Item("SecurityDetails") = dsdescr.Tables(0).Rows(0).Item("SecurityDetails")
                                dsRtn.Tables("TBLCONTROL").Rows(0).Item("Repaymentperformance") = dsdescr.Tables(0).Rows(0).Item("Repaymentperformance")

                                dsRtn.Tables("TBLCONTROL").Rows(0).Item("SubmissonBCSEUC") = dsdescr.Tables(0).Rows(0).Item("SubmissonBCSEUC")
                                dsRtn.Tables("TBLCONTROL").Rows(0).Item("DateOfSubmission") = dsdescr.Tables(0).Rows(0).Item("DateOfSubmission")
                                dsRtn.Tables("TBLCONTROL").Rows(0).Item("ComplianceOfLSOConditions") = dsdescr.Tables(0).Rows(0).Item("ComplianceOfLSOConditions")
                                dsRtn.Tables("TBLCONTROL").Rows(0).Item("DateOfPostSanctionVisitbyBranch") = dsdescr.Tables(0).Rows(0).Item("DateOfPostSanctionVisitbyBranch")
                                dsRtn.Tables("TBLCONTROL").Rows(0).Item("GeneralRemarks") = dsdescr.Tables(0).Rows(0).Item("GeneralRemarks")
                                dsRtn.Tables("TBLCONTROL").Rows(0).Item("NewReviewDateOn") = dsdescr.Tables(0).Rows(0).Item("NewReviewDateOn")

                                ' After the stored values are copied, the record-status values are
                                ' set with flags "Y", "N"; the fetch-unauthorized path passes "N",
                                ' "N".
                                ObjWELNONO.FnReturnRecStatusEnt(strUnqID, strlang, StrMnuId, strScrMnVal, ColnEntVar, strOPRTN, StrOprBrId, "Y", "N")
                                If StrRetLcl(0) = "-1" Then
                                    dsRtn = objTDll.FnXMLToDS(StrRetLcl(1), "")
                                End If
                                StrRet(0) = "-1"
                            End If
                        Else
                            ' Reached when the view result has no "Table"; the reply then reports
                            ' P019 with status "0".
                            StrRet(0) = "0"
                            strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P019", "PROCESS", objTDll.FNReadResource("P019", strlang, "MSG"), "")
                        End If

                    End If
                End If
            End If

            ' Every fetch reply that reaches this point, unknown tags included, goes out with
            ' evTaskName set to ChkLstBoxLoad; the M path returns before it.
            objWELNONOGEN.FnChngEntColValues(ColnEntVar, "evTaskName", "ChkLstBoxLoad")
            StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg)
            Return StrRet
        Catch
            Throw
        Finally
            ' Closes the keyed connection on every path, including exceptions; the fetch path
            ' commits and rolls back nothing.
            objtxn.FuncCloseConnection(strUnqID)
        End Try

    End Function
    ''' <summary>
    ''' Delete entry point. It parses the message, opens the keyed connection and sends the
    ''' serialized screen to the DAL delete with the serial number, then replies with the outcome.
    ''' </summary>
    Function FnDeleteFrmDB(ByVal XMLStr As String, Optional ByVal AllowOverride As Boolean = False) As String()
        Try
            Dim StrRet(2) As String
            FnAssgnEvToStr(XMLStr, ColnEntVar, ds)
            objXMLMsg.FuncGetXMLString(XMLStr, ColnEntVar, dsRtn, strerrmsg, _ScrXmlSchema)
            strScrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evScrId")
            strUsrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evUsrId")
            strOPRTN = objBSyGen.FnRtnEntColValue(ColnEntVar, "evOprtnTag")
            StrMnuId = objBSyGen.FnRtnEntColValue(ColnEntVar, "evMnuId")
            StrBrId = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBrId")
            strLogDtTime = objBSyGen.FnRtnEntColValue(ColnEntVar, "evDateTime")
            strlang = objBSyGen.FnRtnEntColValue(ColnEntVar, "evUsrBrwLang")
            StrOprBrId = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBrID")
            strUnqID = strUsrID & StrMnuId & strLogDtTime
            strconn = objBConfg.GetCnStr
            objtxn.FuncCreateConnection(strUnqID, strconn)
            objBL.ScrXmlSchema = _ScrXmlSchema
            ' These locals hide the class fields of similar name, and the table-name default is
            ' replaced by the first table's name.
            Dim strScrMnVal As String, IntDelRecCount As Integer, StrDtlMsg As String, StrTblNam As String = "INT_tAcctMst"
            strScrMnVal = dsRtn.Tables(0).Rows(0).Item("SLNo")
            strSlNo = dsRtn.Tables("TBLCONTROL").Rows(0).Item("SLNo")
            StrTblNam = dsRtn.Tables(0).TableName
            ' Serializes the whole screen DataSet, not just the key, for the DAL delete.
            Dim StrXMLStr As String = objTDll.FnDSToXML(dsRtn)

            strLclRet = objDAL.FnDeleteupto15lakhs(strUnqID, strSlNo, StrXMLStr)

            ' A DAL result of "-1" reports E001 and rolls back; any other result reports P002 and
            ' commits. StrRet(0) is "-1" only when committed.
            If strLclRet(0) = "-1" Then
                StrRet(0) = "0"
                strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "E001", "Error", objTDll.FNReadResource("E001", strlang, "MSG"), "")
                objtxn.FuncRollbackTransaction(strUnqID)
            Else
                StrRet(0) = "-1"
                strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P002", "Process", objTDll.FNReadResource("P002", strlang, "MSG"), "")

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
        Try
            Dim dsLclt As New DataSet, StrRet() As String
            If StrRet(0) = "-1" Then
                dsLclt = objTheDll.FnXMLToDS(StrRet(1), "")
                If Not ds.Tables("FAM_tMasterCreation").Columns.Contains("DBrID") Then
                    ds.Tables("FAM_tMasterCreation").Columns.Add("DBrID")
                    ds.Tables("FAM_tMasterCreation").Columns.Add("DSellerCode")
                End If
                ds.Tables("LON_tInstEnt").Rows(0).Item("DBrID") = dsLclt.Tables(0).Rows(0).Item("BrName")
                ds.Tables("LON_tInstEnt").Rows(0).Item("DSellerCode") = dsLclt.Tables(0).Rows(0).Item("SellerCode")
            End If

        Catch ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Returns list items as XML for the given purpose. It relies on strUnqID and strconn as set by
    ''' FnAssgnEvToStr, which it calls first, so the connection key is the space-free form.
    ''' </summary>
    Public Function FnRtnListItem(ByVal strPurpose As String, ByVal strxml As String) As String
        Try
            Dim ColNParam As New Collection, colnTypes As New Collection, dsRtn As New DataSet
            FnAssgnEvToStr(strxml, ColnEntVar, ds)
            objtxn.FuncCreateConnection(strUnqID, strconn)

            ' For purpose "LCharge" the product id is sent as @P_PrdID: the PrdID of the first
            ' CUS_tShrAcctMst row, or "Manual" when the table has no rows or PrdID is DBNull. If
            ' the column is absent, strPrdId keeps whatever an earlier call left in it; the table
            ' itself must exist.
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

                ' The parameter name goes into ColNParam and its value into colnTypes at the same
                ' position; the two collections are passed together and must stay aligned.
                ColNParam.Add("@P_PrdID")
                colnTypes.Add(strPrdId)
            End If
            ObjWELNONO.FuncInitComp()
            ' Purposes other than "LCharge" are sent with both collections empty.
            DsObj = ObjWELNONO.FnRtnListItem(strUnqID, strPurpose, colnTypes, ColNParam)

            ' The list DataSet is kept in the DsObj field and returned as XML.
            FnRtnListItem = objTDll.FnDSToXML(DsObj)
            Return FnRtnListItem
        Catch
            Throw
        Finally
            objtxn.FuncCloseConnection(strUnqID)
        End Try
    End Function

    ''' <summary>
    ''' Handles a screen event by filling account details. BrID, PrdID and AcctID are read from the
    ''' TBLCONTROL row and passed to FnGetDescFld1. On "-1" the party name, guarantor, LSO number,
    ''' sanctioned amount, opening date, outstanding and total due are copied into that row. The
    ''' reply is strLclRet with element 1 replaced by the reply XML.
    ''' </summary>
    Public Function FnCallFrmUIEvent(ByVal xmlstr As String, ByVal ctrlname As String, ByVal Eventname As String, Optional ByVal AllowOverride As Boolean = False)
        Try
            Dim StrRet(2) As String, dsret1 As New DataSet, strRetacctDesc As String, USEENTCL As Boolean = True

            Dim dsAdd As New DataSet
            ' strLclRet is the shared field; this value is replaced by the DAL result below.
            strLclRet(0) = "-1"
            FnAssgnEvToStr(xmlstr, ColnEntVar, ds)

            objXMLMsg.FuncGetXMLString(xmlstr, ColnEntVar, dsRtn, strerrmsg, _ScrXmlSchema)

            ' A missing TBLCONTROL row, or a DBNull in BrID, PrdID or AcctID, throws here before
            ' the connection opens.
            StrBrId = dsRtn.Tables("TBLCONTROL").Rows(0).Item("BrID")
            strPrdId = dsRtn.Tables("TBLCONTROL").Rows(0).Item("PrdID")
            Dim StrAcctId As String = dsRtn.Tables("TBLCONTROL").Rows(0).Item("AcctID")
            tranmode1 = objtxn.FuncCreateConnection(strUnqID, strconn)
            strLclRet = objDAL.FnGetDescFld1(strUnqID, StrBrId, strPrdId, StrAcctId)

            ' The string element is compared with the number -1, so Visual Basic converts the
            ' string to a number first. "-1" matches, and a value that is not numeric throws
            ' InvalidCastException.
            If strLclRet(0) = -1 Then
                dsAdd = objTDll.FnXMLToDS(strLclRet(1), "")
                dsRtn.Tables("TBLCONTROL").Rows(0).Item("NameOfTheParty") = dsAdd.Tables(0).Rows(0).Item("MemLName")
                dsRtn.Tables("TBLCONTROL").Rows(0).Item("NameOfGuarantor") = dsAdd.Tables(0).Rows(0).Item("Guarreln")
                dsRtn.Tables("TBLCONTROL").Rows(0).Item("LSONo") = dsAdd.Tables(0).Rows(0).Item("LSONO")
                dsRtn.Tables("TBLCONTROL").Rows(0).Item("LoanSanctioned") = dsAdd.Tables(0).Rows(0).Item("SanctionAmt")
                dsRtn.Tables("TBLCONTROL").Rows(0).Item("DateOFAvailment") = dsAdd.Tables(0).Rows(0).Item("OpeningDt")
                dsRtn.Tables("TBLCONTROL").Rows(0).Item("BalOs") = dsAdd.Tables(0).Rows(0).Item("TotOS")
                dsRtn.Tables("TBLCONTROL").Rows(0).Item("TotalDue") = dsAdd.Tables(0).Rows(0).Item("TotDue")


            Else

                ' A "0" result appends the V017 text under code P020 and rolls back. A value that
                ' is neither -1 nor 0 leaves the row and messages unchanged.
                If strLclRet(0) = 0 Then
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P020", "Process", objTDll.FNReadResource("V017", strlang, "MSG"), "")
                    objtxn.FuncRollbackTransaction(strUnqID)

                End If
            End If


            ' Element 1 is always replaced by the reply XML, whatever the DAL returned there.
            strLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg)

            Return strLclRet

        Catch
            Throw
        Finally

            objtxn.FuncCloseConnection(strUnqID)
        End Try
    End Function

    ''' <summary>
    ''' Adds one TBLOMTASK row per control for a fixed list of controls. The five flags passed to
    ''' FnTaskGroup are, in order, enable, visible, read-only, row-hide and clear. Mode "U" or "H"
    ''' counts as read-only; strCons "I" shows the controls, and any other value hides their rows.
    ''' For example, mode "H" with strCons "C" gives CBOEducation ENABLE "n", VISIBLE "n", READONLY
    ''' "y", ROWHIDE "y". TBLOMTASK and its columns must already exist. There is no Return, so
    ''' callers see the rows through ds.
    ''' </summary>
    Public Function Fntask(ByVal ds As DataSet, Optional ByVal strmode As String = "", Optional ByVal strCons As String = "I") As DataSet
        Try
            Dim Tmode As Boolean = False, strlclDraft As String
            If strmode = "U" Then strmode = "ReadOnly"
            If strmode = "H" Then strmode = "ReadOnly"

            ' Mode "AM" adds two extra rows, enabled, visible and read-only, before the others;
            ' "AM" is not read-only, so the editable rows follow.
            If strmode = "AM" Then
                FnTaskGroup(ds, "TXTConstCode", "y"c, "y"c, "y"c, "n"c, "n"c, Nothing, True)
                FnTaskGroup(ds, "TXTPrdID", "y"c, "y"c, "y"c, "n"c, "n"c, Nothing, True)

            End If

            If strmode <> "ReadOnly" Then

                If strCons = "I" Then
                    FnTaskGroup(ds, "CBOEducation", "y"c, "y"c, "n"c, "n"c, "n"c, Nothing, True)
                    FnTaskGroup(ds, "CBOOccupation", "y"c, "y"c, "n"c, "n"c, "n"c, Nothing, True)
                    FnTaskGroup(ds, "CBOProffession", "y"c, "y"c, "n"c, "n"c, "n"c, Nothing, True)
                    FnTaskGroup(ds, "CBOEmployedIn", "y"c, "y"c, "n"c, "n"c, "n"c, Nothing, True)
                    FnTaskGroup(ds, "CBOGrade", "y"c, "y"c, "n"c, "n"c, "n"c, Nothing, True)
                    FnTaskGroup(ds, "TXTEmployersName", "y"c, "y"c, "n"c, "n"c, "n"c, Nothing, True)
                    FnTaskGroup(ds, "CBOHeadofthefamily", "y"c, "y"c, "n"c, "n"c, "n"c, Nothing, True)
                    FnTaskGroup(ds, "CBOMaritalStatus", "y"c, "y"c, "n"c, "n"c, "n"c, Nothing, True)
                    FnTaskGroup(ds, "CBOSurType", "y"c, "y"c, "n"c, "n"c, "n"c, Nothing, True)
                    FnTaskGroup(ds, "TXTMemFatHusLName", "y"c, "y"c, "n"c, "n"c, "n"c, Nothing, True)
                    FnTaskGroup(ds, "CBOTitle", "y"c, "y"c, "n"c, "n"c, "n"c, Nothing, True)
                    FnTaskGroup(ds, "TXTInitial_CUS_tDependentDetl", "y"c, "y"c, "n"c, "n"c, "n"c, Nothing, True)

                    FnTaskGroup(ds, "TXTDepndLName", "y"c, "y"c, "n"c, "n"c, "n"c, Nothing, True)
                    FnTaskGroup(ds, "CBODepndReln", "y"c, "y"c, "n"c, "n"c, "n"c, Nothing, True)
                    FnTaskGroup(ds, "TTDDepndDOB_TEXT", "y"c, "y"c, "n"c, "n"c, "n"c, Nothing, True)
                    FnTaskGroup(ds, "DivGRDDetail", "y"c, "y"c, "n"c, "n"c, "n"c, Nothing, True)
                    FnTaskGroup(ds, "btnAddToGRDDetail", "y"c, "y"c, "n"c, "n"c, "n"c, Nothing, True)

                Else
                    FnTaskGroup(ds, "CBOEducation", "n"c, "n"c, "n"c, "y"c, "n"c, Nothing, True)
                    FnTaskGroup(ds, "CBOOccupation", "n"c, "n"c, "n"c, "y"c, "n"c, Nothing, True)
                    FnTaskGroup(ds, "CBOProffession", "n"c, "n"c, "n"c, "y"c, "n"c, Nothing, True)
                    FnTaskGroup(ds, "CBOEmployedIn", "n"c, "n"c, "n"c, "y"c, "n"c, Nothing, True)
                    FnTaskGroup(ds, "CBOGrade", "n"c, "n"c, "n"c, "y"c, "n"c, Nothing, True)
                    FnTaskGroup(ds, "TXTEmployersName", "n"c, "n"c, "n"c, "y"c, "n"c, Nothing, True)
                    FnTaskGroup(ds, "CBOHeadofthefamily", "n"c, "n"c, "n"c, "y"c, "n"c, Nothing, True)
                    FnTaskGroup(ds, "CBOMaritalStatus", "n"c, "n"c, "n"c, "y"c, "n"c, Nothing, True)
                    FnTaskGroup(ds, "CBOSurType", "n"c, "n"c, "n"c, "y"c, "n"c, Nothing, True)
                    FnTaskGroup(ds, "TXTMemFatHusLName", "n"c, "n"c, "n"c, "y"c, "n"c, Nothing, True)
                    FnTaskGroup(ds, "CBOTitle", "n"c, "n"c, "n"c, "y"c, "n"c, Nothing, True)
                    FnTaskGroup(ds, "TXTInitial_CUS_tDependentDetl", "n"c, "n"c, "n"c, "y"c, "n"c, Nothing, True)

                    FnTaskGroup(ds, "TXTDepndLName", "n"c, "n"c, "n"c, "y"c, "n"c, Nothing, True)
                    FnTaskGroup(ds, "CBODepndReln", "n"c, "n"c, "n"c, "y"c, "n"c, Nothing, True)
                    FnTaskGroup(ds, "TTDDepndDOB_TEXT", "n"c, "n"c, "n"c, "y"c, "n"c, Nothing, True)
                    FnTaskGroup(ds, "DivGRDDetail", "n"c, "n"c, "n"c, "y"c, "n"c, Nothing, True)
                    FnTaskGroup(ds, "btnAddToGRDDetail", "n"c, "n"c, "n"c, "y"c, "n"c, Nothing, True)
                End If

            Else
                If strCons = "I" Then

                    FnTaskGroup(ds, "CBOEducation", "n"c, "y"c, "y"c, "n"c, "n"c, Nothing, True)
                    FnTaskGroup(ds, "CBOOccupation", "n"c, "y"c, "y"c, "n"c, "n"c, Nothing, True)
                    FnTaskGroup(ds, "CBOProffession", "n"c, "y"c, "y"c, "n"c, "n"c, Nothing, True)
                    FnTaskGroup(ds, "CBOEmployedIn", "n"c, "y"c, "y"c, "n"c, "n"c, Nothing, True)
                    FnTaskGroup(ds, "CBOGrade", "n"c, "y"c, "y"c, "n"c, "n"c, Nothing, True)
                    FnTaskGroup(ds, "TXTEmployersName", "n"c, "y"c, "y"c, "n"c, "n"c, Nothing, True)
                    FnTaskGroup(ds, "CBOHeadofthefamily", "n"c, "y"c, "y"c, "n"c, "n"c, Nothing, True)
                    FnTaskGroup(ds, "CBOMaritalStatus", "n"c, "y"c, "y"c, "n"c, "n"c, Nothing, True)
                    FnTaskGroup(ds, "CBOSurType", "n"c, "y"c, "y"c, "n"c, "n"c, Nothing, True)
                    FnTaskGroup(ds, "TXTMemFatHusLName", "n"c, "y"c, "y"c, "n"c, "n"c, Nothing, True)
                    FnTaskGroup(ds, "CBOTitle", "n"c, "y"c, "y"c, "n"c, "n"c, Nothing, True)
                    FnTaskGroup(ds, "TXTInitial_CUS_tDependentDetl", "n"c, "y"c, "y"c, "n"c, "n"c, Nothing, True)

                    FnTaskGroup(ds, "TXTDepndLName", "n"c, "y"c, "y"c, "n"c, "n"c, Nothing, True)
                    FnTaskGroup(ds, "CBODepndReln", "n"c, "y"c, "y"c, "n"c, "n"c, Nothing, True)
                    FnTaskGroup(ds, "TTDDepndDOB_TEXT", "n"c, "y"c, "y"c, "n"c, "n"c, Nothing, True)
                    FnTaskGroup(ds, "DivGRDDetail", "n"c, "y"c, "y"c, "n"c, "n"c, Nothing, True)
                    FnTaskGroup(ds, "btnAddToGRDDetail", "n"c, "y"c, "y"c, "n"c, "n"c, Nothing, True)
                Else


                    FnTaskGroup(ds, "CBOEducation", "n"c, "n"c, "y"c, "y"c, "n"c, Nothing, True)
                    FnTaskGroup(ds, "CBOOccupation", "n"c, "n"c, "y"c, "y"c, "n"c, Nothing, True)
                    FnTaskGroup(ds, "CBOProffession", "n"c, "n"c, "y"c, "y"c, "n"c, Nothing, True)
                    FnTaskGroup(ds, "CBOEmployedIn", "n"c, "n"c, "y"c, "y"c, "n"c, Nothing, True)
                    FnTaskGroup(ds, "CBOGrade", "n"c, "n"c, "y"c, "y"c, "n"c, Nothing, True)
                    FnTaskGroup(ds, "TXTEmployersName", "n"c, "n"c, "y"c, "y"c, "n"c, Nothing, True)
                    FnTaskGroup(ds, "CBOHeadofthefamily", "n"c, "n"c, "y"c, "y"c, "n"c, Nothing, True)
                    FnTaskGroup(ds, "CBOMaritalStatus", "n"c, "n"c, "y"c, "y"c, "n"c, Nothing, True)
                    FnTaskGroup(ds, "CBOSurType", "n"c, "n"c, "y"c, "y"c, "n"c, Nothing, True)
                    FnTaskGroup(ds, "TXTMemFatHusLName", "n"c, "n"c, "y"c, "y"c, "n"c, Nothing, True)
                    FnTaskGroup(ds, "CBOTitle", "n"c, "n"c, "y"c, "y"c, "n"c, Nothing, True)
                    FnTaskGroup(ds, "TXTInitial_CUS_tDependentDetl", "n"c, "n"c, "y"c, "y"c, "n"c, Nothing, True)

                    FnTaskGroup(ds, "TXTDepndLName", "n"c, "n"c, "y"c, "y"c, "n"c, Nothing, True)
                    FnTaskGroup(ds, "CBODepndReln", "n"c, "n"c, "y"c, "y"c, "n"c, Nothing, True)
                    FnTaskGroup(ds, "TTDDepndDOB_TEXT", "n"c, "n"c, "y"c, "y"c, "n"c, Nothing, True)
                    FnTaskGroup(ds, "DivGRDDetail", "n"c, "n"c, "y"c, "y"c, "n"c, Nothing, True)
                    FnTaskGroup(ds, "btnAddToGRDDetail", "n"c, "n"c, "y"c, "y"c, "n"c, Nothing, True)
                End If

            End If

        Catch
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Rebuilds TBLOMTASK from scratch and fills it by customer type; DataTableCollection.Remove
    ''' throws when the DataSet has no TBLOMTASK, so one must be present. A blank row is added
    ''' before the columns. Every FnTaskGroup call here appends its own row, so that blank row stays
    ''' first with DBNull in every column.
    ''' </summary>
    Public Function FntaskMember(ByVal ds As DataSet, Optional ByVal strCusType As String = "", Optional ByVal strmode As String = "") As DataSet
        Try
            Dim Tmode As Boolean = False
            ds.Tables.Remove("TBLOMTASK")
            ds.Tables.Add("TBLOMTASK")
            Dim dr1 As DataRow = Nothing
            dr1 = ds.Tables("TBLOMTASK").NewRow
            ds.Tables("TBLOMTASK").Rows.Add(dr1)
            Dim dc As DataColumnCollection = ds.Tables("TBLOMTASK").Columns
            With dc
                .Add("CTLID", Type.GetType("System.String"))
                .Add("ENABLE", Type.GetType("System.String"))
                .Add("VISIBLE", Type.GetType("System.String"))
                .Add("READONLY", Type.GetType("System.String"))
                .Add("ROWHIDE", Type.GetType("System.String"))
                .Add("CLEARCTL", Type.GetType("System.String"))
                .Add("FOCUSTOCTRL", Type.GetType("System.String"))
            End With

            ' "Mem" selects the member layout and "NonMem" hides it; any other type adds no rows
            ' beyond the blank one.
            Dim strEntity = ""
            If strCusType = "Mem" Then
                strEntity = "ShowMemDet"
            ElseIf strCusType = "NonMem" Then
                strEntity = "HideMemDet"
            Else
                strEntity = ""
            End If



            If strmode = "U" Then strmode = "ReadOnly"
            If strmode = "H" Then strmode = "ReadOnly"
            ' In the member layout, read-only mode disables the main controls but keeps them
            ' visible. The repatriation controls follow CUS_tShrAcctMst.WhetherRepatriate and are
            ' shown only when it equals "Yes", so that table must have a row.
            If strEntity = "ShowMemDet" Then
                If strmode = "ReadOnly" Then
                    FnTaskGroup(ds, "TXTAltID", "n"c, "y"c, "n"c, "n"c, "n"c, Nothing, True)
                    FnTaskGroup(ds, "TXTPrdID", "n"c, "y"c, "n"c, "n"c, "n"c, Nothing, True)
                    FnTaskGroup(ds, "LBLAcctID", "n"c, "y"c, "y"c, "n"c, "n"c, Nothing, True)
                    FnTaskGroup(ds, "CBOWhetherRepatriate", "n"c, "y"c, "y"c, "n"c, "n"c, Nothing, True)
                    FnTaskGroup(ds, "CBOAcctCyID", "n"c, "y"c, "n"c, "n"c, "n"c, Nothing, True)
                    FnTaskGroup(ds, "CKLChargeId", "n"c, "y"c, "n"c, "n"c, "n"c, Nothing, True)
                    If ds.Tables("CUS_tShrAcctMst").Rows(0).Item("WhetherRepatriate") = "Yes" Then
                        FnTaskGroup(ds, "TXTPlaceOfLanding", "n"c, "y"c, "n"c, "n"c, "n"c, Nothing, True)
                        FnTaskGroup(ds, "TTDDtOfLandingIndia_TEXT", "n"c, "y"c, "n"c, "n"c, "n"c, Nothing, True)
                        FnTaskGroup(ds, "TTDDtOfLeaving_TEXT", "n"c, "y"c, "n"c, "n"c, "n"c, Nothing, True)
                        FnTaskGroup(ds, "TXTRepatriateCountry", "n"c, "y"c, "n"c, "n"c, "n"c, Nothing, True)
                        FnTaskGroup(ds, "TXTConstituent", "n"c, "y"c, "n"c, "n"c, "n"c, Nothing, True)
                        FnTaskGroup(ds, "TTFTXTConstituent", "n"c, "y"c, "n"c, "n"c, "n"c, Nothing, True)

                    Else

                        FnTaskGroup(ds, "TXTRepatriateCountry", "n"c, "n"c, "n"c, "y"c, "n"c, Nothing, True)
                        FnTaskGroup(ds, "TTDDtOfLeaving_TEXT", "n"c, "n"c, "n"c, "y"c, "n"c, Nothing, True)
                        FnTaskGroup(ds, "TTDDtOfLandingIndia_TEXT", "n"c, "n"c, "n"c, "y"c, "n"c, Nothing, True)
                        FnTaskGroup(ds, "TXTPlaceOfLanding", "n"c, "n"c, "n"c, "y"c, "n"c, Nothing, True)
                        FnTaskGroup(ds, "TXTConstituent", "n"c, "n"c, "n"c, "y"c, "n"c, Nothing, True)
                        FnTaskGroup(ds, "TTFTXTConstituent", "n"c, "n"c, "n"c, "y"c, "n"c, Nothing, True)
                    End If
                Else

                    FnTaskGroup(ds, "TXTAltID", "y"c, "y"c, "n"c, "n"c, "n"c, Nothing, True)
                    FnTaskGroup(ds, "TXTPrdID", "y"c, "y"c, "n"c, "n"c, "n"c, Nothing, True)
                    FnTaskGroup(ds, "LBLAcctID", "y"c, "y"c, "y"c, "n"c, "n"c, Nothing, True)
                    FnTaskGroup(ds, "CBOWhetherRepatriate", "y"c, "y"c, "y"c, "n"c, "n"c, Nothing, True)
                    FnTaskGroup(ds, "CBOAcctCyID", "y"c, "y"c, "n"c, "n"c, "n"c, Nothing, True)
                    FnTaskGroup(ds, "CKLChargeId", "y"c, "y"c, "n"c, "n"c, "n"c, Nothing, True)
                    If ds.Tables("CUS_tShrAcctMst").Rows(0).Item("WhetherRepatriate") = "Yes" Then
                        FnTaskGroup(ds, "TXTPlaceOfLanding", "y"c, "y"c, "n"c, "n"c, "n"c, Nothing, True)
                        FnTaskGroup(ds, "TTDDtOfLandingIndia_TEXT", "y"c, "y"c, "n"c, "n"c, "n"c, Nothing, True)
                        FnTaskGroup(ds, "TTDDtOfLeaving_TEXT", "y"c, "y"c, "n"c, "n"c, "n"c, Nothing, True)
                        FnTaskGroup(ds, "TXTRepatriateCountry", "y"c, "y"c, "n"c, "n"c, "n"c, Nothing, True)
                        FnTaskGroup(ds, "TXTConstituent", "y"c, "y"c, "n"c, "n"c, "n"c, Nothing, True)
                        FnTaskGroup(ds, "TTFTXTConstituent", "y"c, "y"c, "n"c, "n"c, "n"c, Nothing, True)
                    Else

                        ' When WhetherRepatriate is not "Yes" in edit mode, the repatriation rows
                        ' stay enabled but are invisible with their rows hidden. For example,
                        ' TXTPlaceOfLanding gives ENABLE "y", VISIBLE "n", READONLY "n", ROWHIDE
                        ' "y".
                        FnTaskGroup(ds, "TXTRepatriateCountry", "y"c, "n"c, "n"c, "y"c, "n"c, Nothing, True)
                        FnTaskGroup(ds, "TTDDtOfLeaving_TEXT", "y"c, "n"c, "n"c, "y"c, "n"c, Nothing, True)
                        FnTaskGroup(ds, "TTDDtOfLandingIndia_TEXT", "y"c, "n"c, "n"c, "y"c, "n"c, Nothing, True)
                        FnTaskGroup(ds, "TXTPlaceOfLanding", "y"c, "n"c, "n"c, "y"c, "n"c, Nothing, True)
                        FnTaskGroup(ds, "TXTConstituent", "y"c, "n"c, "n"c, "y"c, "n"c, Nothing, True)
                        FnTaskGroup(ds, "TTFTXTConstituent", "y"c, "n"c, "n"c, "y"c, "n"c, Nothing, True)

                    End If

                End If
            ElseIf strEntity = "HideMemDet" Then
                ' The non-member layout hides every member control, CBOAcctCyID and CKLChargeId
                ' included, whatever the mode.
                FnTaskGroup(ds, "TXTAltID", "y"c, "n"c, "n"c, "y"c, "n"c, Nothing, True)
                FnTaskGroup(ds, "TXTPrdID", "y"c, "n"c, "n"c, "y"c, "n"c, Nothing, True)
                FnTaskGroup(ds, "LBLAcctID", "y"c, "n"c, "y"c, "y"c, "n"c, Nothing, True)
                FnTaskGroup(ds, "CBOWhetherRepatriate", "y"c, "n"c, "y"c, "y"c, "n"c, Nothing, True)
                FnTaskGroup(ds, "TXTRepatriateCountry", "y"c, "n"c, "n"c, "y"c, "n"c, Nothing, True)
                FnTaskGroup(ds, "TTDDtOfLeaving_TEXT", "y"c, "n"c, "n"c, "y"c, "n"c, Nothing, True)
                FnTaskGroup(ds, "TTDDtOfLandingIndia_TEXT", "y"c, "n"c, "n"c, "y"c, "n"c, Nothing, True)
                FnTaskGroup(ds, "TXTPlaceOfLanding", "y"c, "n"c, "n"c, "y"c, "n"c, Nothing, True)
                FnTaskGroup(ds, "CBOAcctCyID", "y"c, "n"c, "n"c, "y"c, "n"c, Nothing, True)
                FnTaskGroup(ds, "TXTConstituent", "y"c, "n"c, "n"c, "y"c, "n"c, Nothing, True)
                FnTaskGroup(ds, "CKLChargeId", "y"c, "n"c, "n"c, "y"c, "n"c, Nothing, True)

            End If
        Catch
            Throw
        End Try
    End Function

    ''' <summary>
    ''' The schema is passed to each FuncGetXMLString call and copied to objBL, so callers set it
    ''' before using an entry point.
    ''' </summary>
    Public Property ScrXmlSchema() As String
        Get
            Return _ScrXmlSchema
        End Get
        Set(ByVal Value As String)
            _ScrXmlSchema = Value
        End Set
    End Property

    ''' <summary>
    ''' Stored and returned only.
    ''' </summary>
    Public Property ScrXmlCaption() As String
        Get
            Return _ScrXmlCaption
        End Get
        Set(ByVal Value As String)
            _ScrXmlCaption = Value
        End Set
    End Property
    ''' <summary>
    ''' Returns the next sequence value for Purpose. When the current value is empty, the sequence
    ''' is first initialized with the fixed settings shown and the next value is taken with strPrefx
    ''' and strSuffx. Otherwise the next value is taken for strlocation, and the prefix and suffix
    ''' are not passed. Either way the result is the Value cell of the first table in the returned
    ''' XML.
    ''' </summary>
    Public Function FnSeqNoGen(ByVal strUnqID As String, ByVal Purpose As String, ByVal strlocation As String, Optional ByVal strPrefx As String = "", Optional ByVal strSuffx As String = "") As String
        Try
            Dim CurrentVal As String, nextVal As String
            With objseq
                CurrentVal = .GetCurrentValue(strUnqID, Purpose)
                If CurrentVal = "" Then
                    .InitializeSeqProperties(strUnqID, Purpose, CShort(1), CShort(1), "", "", 1, "", "", "", "", 0)
                    nextVal = .GetNextValue(strUnqID, Purpose, strPrefx, strSuffx)
                    Return (objTDll.FnXMLToDS(nextVal, "")).Tables(0).Rows(0).Item("Value")
                Else
                    nextVal = .GetNextValue(strUnqID, Purpose, strlocation)
                    Return (objTDll.FnXMLToDS(nextVal, "")).Tables(0).Rows(0).Item("Value")
                End If

            End With
        Catch ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Writes one TBLOMTASK row. With IsNewDataRow True, RwInd becomes the row count, so the check
    ''' always holds and a new row is appended and filled. With False the last existing row is
    ''' overwritten, and an empty table throws. For example, CtlID "X" with "y"c, "n"c and the rest
    ''' omitted gives ENABLE "y", VISIBLE "n" and "" in the other columns.
    ''' </summary>
    Public Function FnTaskGroup(ByRef dsTask As DataSet, ByVal CtlID As String, Optional ByVal yRnEnable As Char = Nothing, Optional ByVal yRnVisible As Char = Nothing, Optional ByVal yRnReadOnly As Char = Nothing, Optional ByVal yRnRowHide As Char = Nothing, Optional ByVal yRnClearCtl As Char = Nothing, Optional ByVal FocusToCtlID As String = Nothing, Optional ByVal IsNewDataRow As Boolean = False)
        Try
            Dim RwInd As Integer = dsTask.Tables("TBLOMTASK").Rows.Count - 1
            Dim dr As DataRow
            If IsNewDataRow Then
                RwInd += 1
                If dsTask.Tables("TBLOMTASK").Rows.Count <= RwInd Then
                    dr = dsTask.Tables("TBLOMTASK").NewRow
                    dsTask.Tables("TBLOMTASK").Rows.Add(dr)
                End If
            End If
            dsTask.Tables("TBLOMTASK").Rows(RwInd).Item("CTLID") = CtlID
            ' An omitted Char parameter is Nothing, the null character, so any flag left out is
            ' written as an empty string rather than a character.
            If Not yRnEnable = Nothing Then
                dsTask.Tables("TBLOMTASK").Rows(RwInd).Item("ENABLE") = yRnEnable
            Else
                dsTask.Tables("TBLOMTASK").Rows(RwInd).Item("ENABLE") = ""
            End If

            If Not yRnVisible = Nothing Then
                dsTask.Tables("TBLOMTASK").Rows(RwInd).Item("VISIBLE") = yRnVisible
            Else
                dsTask.Tables("TBLOMTASK").Rows(RwInd).Item("VISIBLE") = ""
            End If

            If Not yRnReadOnly = Nothing Then
                dsTask.Tables("TBLOMTASK").Rows(RwInd).Item("READONLY") = yRnReadOnly
            Else
                dsTask.Tables("TBLOMTASK").Rows(RwInd).Item("READONLY") = ""
            End If

            If Not yRnRowHide = Nothing Then
                dsTask.Tables("TBLOMTASK").Rows(RwInd).Item("ROWHIDE") = yRnRowHide
            Else
                dsTask.Tables("TBLOMTASK").Rows(RwInd).Item("ROWHIDE") = ""
            End If

            If Not yRnClearCtl = Nothing Then
                dsTask.Tables("TBLOMTASK").Rows(RwInd).Item("CLEARCTL") = yRnClearCtl
            Else
                dsTask.Tables("TBLOMTASK").Rows(RwInd).Item("CLEARCTL") = ""
            End If

            ' For strings, comparing with Nothing also treats "" as equal, so an empty focus id is
            ' stored as "" too.
            If Not FocusToCtlID = Nothing Then
                dsTask.Tables("TBLOMTASK").Rows(RwInd).Item("FOCUSTOCTRL") = FocusToCtlID
            Else
                dsTask.Tables("TBLOMTASK").Rows(RwInd).Item("FOCUSTOCTRL") = ""
            End If
        Catch
            Throw
        End Try

    End Function

    ''' <summary>
    ''' Takes the next value for the purpose and branch and passes it back through SetNextValue. It
    ''' returns the value SetNextValue reports when its Changed cell is not "0", and otherwise the
    ''' first value. With no table or no row it returns Nothing.
    ''' </summary>
    Private Function FnSetAutoNum(ByVal strUnqID As String, ByVal strPurpose As String, ByVal strBrID As String)
        Try
            Dim CurrVal As String
            Dim dsCurr As New DataSet, dsNext As New DataSet

            With objseq
                dsCurr = objTDll.FnXMLToDS(.GetNextValue(strUnqID, strPurpose, strBrID), "")
                If dsCurr.Tables.Count > 0 Then
                    If dsCurr.Tables(0).Rows.Count > 0 Then
                        CurrVal = dsCurr.Tables(0).Rows(0).Item("Value")
                        dsNext = objTDll.FnXMLToDS(.SetNextValue(strUnqID, CurrVal, strPurpose, "", strBrID), "")
                        ' Changed is compared as a string; a report of "0" keeps the value from
                        ' GetNextValue.
                        If Not dsNext.Tables(0).Rows(0).Item("Changed") = "0" Then
                            CurrVal = dsNext.Tables(0).Rows(0).Item("Value")
                        End If
                        Return CurrVal
                    End If
                End If
            End With


        Catch
            Throw
        Finally

        End Try
    End Function
    ''' <summary>
    ''' Reads the next value for the purpose without a branch and without SetNextValue. It returns
    ''' Nothing when the first table is empty, and throws when the XML yields no table at all.
    ''' </summary>
    Private Function FnGetAutoNum(ByVal strUnqID As String, ByVal strPurpose As String)
        Try
            Dim CurrVal As String
            Dim dsCurr As New DataSet, dsNext As New DataSet

            With objseq
                dsCurr = objTTDepr.FnXMLToDS(.GetNextValue(strUnqID, strPurpose), "")
                If dsCurr.Tables(0).Rows.Count > 0 Then
                    CurrVal = dsCurr.Tables(0).Rows(0).Item("Value")
                    Return CurrVal
                End If
            End With


        Catch
            Throw
        Finally

        End Try
    End Function
    ''' <summary>
    ''' Stamps audit columns on the ITEMDET table of an XML document and returns it in attribute
    ''' form. On NC/GC, a FnChkApprv result of "0" marks the items approved by "Auto" at AccessdDt;
    ''' otherwise they stay unapproved and are sent for edit. MC only records who modified them and
    ''' when. A marks them approved either way, setting approver and date only on "0". Creator and
    ''' date are stamped for every tag, and strUnqID and StrMnuId must already be set by an entry
    ''' point.
    ''' </summary>
    Private Function FnAssignAddsToDS(ByVal Purp As String, ByVal KeyFldID As String, ByVal SubID As String, ByVal strAddsXml As String, ByVal AccessdDt As String, ByVal AccessdBy As String, ByVal Oprtn As String) As String
        Try
            Dim dsTemp As New DataSet, intc As Integer, dsAdd As String, dt As New DataTable

            Dim StrRet(2) As String
            dsTemp = objTDll.FnXMLToDS(strAddsXml, "")

            If Oprtn = "NC" Or Oprtn = "GC" Then
                StrRet = objuna.FnChkApprv(strUnqID, StrMnuId)
                If StrRet(0) = "0" Then
                    FnAssignToDS(dsTemp, "LSTAPPRVDBY", "Auto", "ITEMDET")
                    FnAssignToDS(dsTemp, "LSTAPPRVDDT", AccessdDt, "ITEMDET")
                    FnAssignToDS(dsTemp, "APPROVE", "Y", "ITEMDET")
                    FnAssignToDS(dsTemp, "REJECT", "N", "ITEMDET")
                    FnAssignToDS(dsTemp, "SENDTOEDIT", "N", "ITEMDET")
                Else
                    ' Empty values still add their columns, but FnAssignToDS leaves those cells as
                    ' DBNull.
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
                FnAssignToDS(dsTemp, "LSTMODBY", AccessdBy, "ITEMDET")
                FnAssignToDS(dsTemp, "LSTMODDT", AccessdDt, "ITEMDET")

            ElseIf Oprtn = "A" Then
                StrRet = objuna.FnChkApprv(strUnqID, StrMnuId)
                If StrRet(0) = "0" Then
                    FnAssignToDS(dsTemp, "LSTAPPRVDBY", "Auto", "ITEMDET")
                    FnAssignToDS(dsTemp, "LSTAPPRVDDT", AccessdDt, "ITEMDET")
                    FnAssignToDS(dsTemp, "APPROVE", "Y", "ITEMDET")
                    FnAssignToDS(dsTemp, "REJECT", "N", "ITEMDET")
                    FnAssignToDS(dsTemp, "SENDTOEDIT", "N", "ITEMDET")
                Else
                    FnAssignToDS(dsTemp, "APPROVE", "Y", "ITEMDET")
                    FnAssignToDS(dsTemp, "REJECT", "N", "ITEMDET")
                    FnAssignToDS(dsTemp, "SENDTOEDIT", "N", "ITEMDET")
                End If
                FnAssignToDS(dsTemp, "PURPOSE", Purp, "ITEMDET")
                FnAssignToDS(dsTemp, "ID", KeyFldID, "ITEMDET")
                FnAssignToDS(dsTemp, "SUBID", SubID, "ITEMDET")

            End If
            FnAssignToDS(dsTemp, "CRTDBY", AccessdBy, "ITEMDET")
            FnAssignToDS(dsTemp, "CRTDDT", AccessdDt, "ITEMDET")
            dsAdd = objTDll.FnXMLInAttrFrmt(dsTemp)
            Return dsAdd

        Catch
            Throw
        End Try
    End Function
    ''' <summary>
    ''' TblNumber is a String, so Tables(TblNumber) looks the table up by name; callers here pass
    ''' "ITEMDET". A new column is filled on every row when ItmVal is not empty, while an existing
    ''' column is written only on row inti.
    ''' </summary>
    Private Function FnAssignToDS(ByRef DSet As DataSet, ByVal ItmName As String, ByVal ItmVal As String, Optional ByVal TblNumber As String = "0")
        Dim i As Integer
        Try
            If Not DSet.Tables(TblNumber).Columns.Contains(ItmName) Then
                DSet.Tables(TblNumber).Columns.Add(ItmName, Type.GetType("System.String"))
                For i = 0 To DSet.Tables(TblNumber).Rows.Count - 1
                    If Not ItmVal = "" Then
                        DSet.Tables(TblNumber).Rows(i).Item(ItmName) = ItmVal.ToString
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
    ''' Adds the column without checking, so a name already present throws DuplicateNameException;
    ''' the value goes into row 0 only.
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
    ''' Looks for the column by exact name and adds it as a string column if absent. A non-empty
    ''' value is then written to every row of the named table, while an empty value leaves existing
    ''' cells as they are. For example, with three rows and "Y", all three cells become "Y".
    ''' </summary>
    Private Function FnAssignToDSApp(ByRef DSet As DataSet, ByVal strItmName As String, ByVal strItmVal As String, Optional ByVal StrTblNum As String = "0")
        Dim IntCount As Integer, blnCol As Boolean = False
        Try
            For IntCount = 0 To DSet.Tables(StrTblNum).Columns.Count - 1
                If DSet.Tables(StrTblNum).Columns(IntCount).ColumnName = strItmName Then
                    blnCol = True
                    Exit For
                End If
            Next
            If Not blnCol Then
                DSet.Tables(StrTblNum).Columns.Add(strItmName, Type.GetType("System.String"))
            End If
            For IntCount = 0 To DSet.Tables(StrTblNum).Rows.Count - 1
                If Not strItmVal = "" Then
                    DSet.Tables(StrTblNum).Rows(IntCount).Item(strItmName) = strItmVal.ToString
                End If
            Next

        Catch
            Throw
        Finally

        End Try


    End Function

End Class
#End Region
End Namespace
