' Handles the loan-of-security screen. FnInitPage, FnSetToDB, FnFetchFrmDB, FnDeleteFrmDB and
' FnCallFrmUIEvent each parse the screen XML into the dsRtn (or dsOM) dataset and the ColnEntVar
' entity collection, then act on the operation tag. Each returns a string array with a status in
' element 0 and the rebuilt screen XML, with appended messages, in element 1. FnAssgnEvToStr fills
' shared fields (connection string, user, menu, language, operation tag, strUnqID key) that later
' steps read, and these fields persist between calls. Record work runs through
' ClsDAL_LoanOfSecurity and the TTUnAuthorized component on a connection keyed by strUnqID.
' Fntask, FntaskMember and FnTaskGroup build TBLOMTASK rows that set each control's state.
Imports TTDataAccess.FRW.TTDataAccess
Imports DAL_LOANS.DAL_LOANS
Imports DAL_Reports.DAL_Reports
Imports WELNONOFRW.FRW.CBS_Config
Imports WELNONO.DAL_INTACCTS

Namespace OM_INTACCTS
''' <summary>
''' Request state lives in instance fields: the entity collection, the parsed datasets, the key
''' strUnqID and the result arrays. Each entry point overwrites only the fields it uses, so values
''' left by an earlier call on the same instance stay visible to later calls.
''' </summary>
Public Class OM_LoanOfSecurity

#Region "Local Variable Declaration"

    ''' <summary>
    ''' Helper components are created with each instance. Several fields hold separate instances of
    ''' one type, and methods pick among them freely: StrManip in objTDll, objTheDll and objTTDepr;
    ''' clsWELNONOGEN in objWELNONOGEN, objBSGen and objBSyGen; TTUnAuthorized in objuna and
    ''' objUnAuth; CBS_Config in objBbkConfig and objBConfg.
    ''' </summary>
    Dim objBbkConfig As New WELNONOFRW.FRW.CBS_Config.CBS_Config
    Dim objBL As New WELNONO.INTACCTS.BL.BL_FileRevReg
    Dim objdraft As New WELNONOFRW.FRW.TTDraft.DAL_Draft
    ''' <summary>
    ''' Data-access object for loan-of-security records. Its create and modify calls report success
    ''' with "-1". ApproveLoanSec, FnRejectLoanSec and FnDeleteLonSec are read the other way by this
    ''' class: a "-1" from them takes the error path.
    ''' </summary>
    Dim objdal As New ClsDAL_LoanOfSecurity
    Private ObjWELNONO As New WELNONO.DAL_WELNONO.clsWELNONO
    Dim objTDll As New WELNONOFRW.FRW.TTDeveloper.StrManip
    Dim objTheDll As New WELNONOFRW.FRW.TTDeveloper.StrManip
    Dim objWELNONOGEN As New WELNONO.WELNONOGEN.clsWELNONOGEN
    Dim objXMLMsg As New WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage
    ''' <summary>
    ''' Connection and transaction manager. Every call passes strUnqID as the key, so create, begin,
    ''' commit, rollback and close for one request must use the same key string. FnSetToDB,
    ''' FnFetchFrmDB, FnDeleteFrmDB, FnRtnListItem and FnCallFrmUIEvent close their connection in
    ''' Finally.
    ''' </summary>
    Private objtxn As New TTDataAccess.FRW.TTDataAccess.DAComCon

    Private objsys As New WELNONO.DAL_WELNONO.clsWELNONO
    ''' <summary>
    ''' Sequence generator used by FnSeqNoGen, FnSetAutoNum and FnGetAutoNum. Its replies are XML
    ''' whose first row carries a Value column; the SetNextValue reply also carries a Changed
    ''' column.
    ''' </summary>
    Private objseq As New WELNONOFRW.FRW.TTSeqCreator.DAComCon_SeqCreator
    Private objuna As New WELNONOFRW.FRW.TTUnAuthorized.TTUnAuthorized
    Private objBSGen As New WELNONO.WELNONOGEN.clsWELNONOGEN


    Private objadd As New DAL_Address

    Private strTempLink As String

    Dim strUsrID, strLogDtTime As String
    Private objBSyGen As New WELNONO.WELNONOGEN.clsWELNONOGEN
    Dim objBConfg As New WELNONOFRW.FRW.CBS_Config.CBS_Config
    Dim objTTDepr As New WELNONOFRW.FRW.TTDeveloper.StrManip
    Private objUnAuth As New WELNONOFRW.FRW.TTUnAuthorized.TTUnAuthorized
    Private objDALBSy As New WELNONO.DAL_WELNONO.clsWELNONO
    ''' <summary>
    ''' Entity collection for the request. Each parse hands it to FuncGetXMLString. FnRtnEntColValue
    ''' then reads values such as evUsrId, evMnuId, evOprtnTag or evBusnsDt from it by name,
    ''' FnChngEntColValues writes values back, and FuncSetXMLString puts it into the reply XML.
    ''' </summary>
    Private ColnEntVar() As Collection

    Private _ParentMnuId As String
    ''' <summary>
    ''' Screen schema passed to every FuncGetXMLString parse and to the create and modify DAL calls.
    ''' It is assigned only in the ScrXmlSchema property setter, so an instance parses with whatever
    ''' that setter last stored, or Nothing.
    ''' </summary>
    Private _ScrXmlSchema As String
    Private _ParentXML As String

    Dim strScrChangXML As String
    Private _ScrXmlCaption As String

    Private _ParentScrId As String

    Dim strCrtdBy, StrMnuId, strerrmsg1, SelectedItems, StrChrgId As String
    Dim strapprove As String
    Dim strPKID, StrBrId, strchecksum, StrCommitFld As String
    Dim stradd, strCrtdDtTime, strerrmsg, strlang, strTblName As String
    ''' <summary>
    ''' strOPRTN holds evOprtnTag and picks the branch: NC, GC, MC, A or R in FnSetToDB, and M, N, U
    ''' or V in FnFetchFrmDB. strScrMnVal holds the AcctID of the first table and is the record key
    ''' for the TTUnAuthorized and DAL calls.
    ''' </summary>
    Dim strOPRTN, strUnqID, strScrMnVal, strMsgID As String
    Dim StrFldNm, StrtblNm As String
    Dim mode, strconn As String
    Dim strPrdId, StrDispFld As String
    Dim strSellerCode As String
    Dim StrMsgParam, strscreenxml, StrOprBrId As String

    Dim strtxnflag As String

    Dim strScrID As String

#End Region


#Region "NewSpecialFields"

    Dim strNameOfSecurity As String
    Dim StrAcctID As String
    Dim StrDateOfIssue As String
    Dim StrDateOfPurchase As String
    Dim strPeriodInDays As String
    Dim StrPeriodInMonths As String
    Dim StrPeriodInYears As String
    Dim StrNoOfUnits As String
    Dim StrFaceValue As String
    Dim StrPrice As String
    Dim StrAmtOfInvestment As String
    Dim StrTxnDate As String
    Dim StrInterestParameters As String
    Dim StrROI As String
    Dim StrDateOfMaturity As String
    Dim Strintparameters As String
    Dim strNameOftheInstitution As String
    Dim strIssuingInstitution As String

#End Region

    Private tranmode1, tranmode2 As Boolean
    ''' <summary>
    ''' dsRtn is the working copy of the screen data. Each entry point refills it from the incoming
    ''' XML, the branches edit its first table and TBLCONTROL, and FuncSetXMLString turns it back
    ''' into the reply. The U branch of FnFetchFrmDB replaces it with a different DataSet object.
    ''' </summary>
    Private dsRtn, dsBy, ds, DsSel, dss, dsdraft, dsChrgTmp, dsnew, DsObj, dsAddRef, dsAdd As New DataSet
    Private dsDesc, dssnew, dssupd, dsreturn, dsOM As New DataSet
    Private DRW, dradd As DataRow
    ''' <summary>
    ''' Three-slot result arrays (VB upper bound 2): element 0 holds a status and element 1 the
    ''' reply XML. As fields they keep their contents from earlier calls. Several are replaced by
    ''' arrays returned from DAL calls, and their length then follows the callee.
    ''' </summary>
    Private StrRet(2), StrUnRet(2), StrAddRet(2), StrRetLcl(2), strChargeID(2) As String
    Private Ret(2), RetDesc(2), strLclRet(2), strAppRet(2) As String
    Dim StrSelChkLstItems() As String
    ''' <summary>
    ''' inti is the row index that FnAssignToDS writes to when a column already exists; as a field
    ''' it starts at 0. FnTaskGroup declares a local of the same name that hides it, so changes made
    ''' there never reach this field.
    ''' </summary>
    Dim inti, IntVald As Integer
    Dim strScrMVal, stropbrid As String
    Dim strDtTime As String

    ''' <summary>
    ''' Prepares the screen for first display. It parses the XML through FnAssgnEvToStr into the
    ''' local DSInit to fill the session fields, then parses it again into dsRtn. It writes the
    ''' business date and branch into TBLCONTROL and returns status "-1" with the rebuilt XML; a
    ''' failure surfaces only as an exception.
    ''' </summary>
    Public Function FnInitPage(ByVal strXml As String, Optional ByVal AllowOverride As Boolean = False) As String()

        Dim DSInit As New DataSet
        Dim StrRetInt(2) As String
        Try

            DSInit.DataSetName = "DETAIL"


            FnAssgnEvToStr(strXml, ColnEntVar, DSInit)
            objXMLMsg.FuncGetXMLString(strXml, ColnEntVar, dsRtn, strerrmsg, _ScrXmlSchema)

            ' The business date and operating branch from the entity values go into the first
            ' TBLCONTROL row before serializing. A screen XML without TBLCONTROL or its row 0
            ' makes these lines throw.
            dsRtn.Tables("TBLCONTROL").Rows(0)("TransactionDate") = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evBusnsDt")
            dsRtn.Tables("TBLCONTROL").Rows(0)("OprBrID") = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evBrId")

            StrRetInt(0) = "-1"
            StrRetInt(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg)

            Return StrRetInt

        Catch ex As Exception
            ' Throw on its own rethrows the caught exception with its original stack trace. The
            ' Catch blocks in this class all end this way, some after a cleanup step.
            Throw
        End Try

    End Function

#Region "Property Procedures"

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
    ''' Parses strXML into DS and fills the session fields from the entity values. It works on the
    ''' ColnEntVar field directly, and every caller passes that same field as Coln. It reads the
    ''' connection string from configuration on each call and has no Return, so callers rely only on
    ''' its side effects.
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
            ' Key for the connection and transaction: user id, menu id and date-time joined, with
            ' spaces removed. For example, user "ab", menu "M 7" and date-time "12 30" give
            ' "abM71230". FnFetchFrmDB, FnDeleteFrmDB and FnCallFrmUIEvent rebuild their keys from
            ' the same parts without removing spaces.
            strUnqID = strCrtdBy & StrMnuId & strCrtdDtTime
            strUnqID = Replace(strUnqID, " ", "")

            strUsrID = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evUsrId")
            strDtTime = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evDateTime")
        Catch ex As Exception
            Throw
        End Try
    End Function

#End Region

    ''' <summary>
    ''' Saves screen data according to the operation tag: NC and GC create, MC modifies, A approves
    ''' and R rejects. It reads the record fields from the first row of table 0, adds or clears
    ''' TTUnAuthorized entries, calls the matching DAL routine and appends a process or error
    ''' message. MC and R return StrRet; the other tags fall through and return strLclRet.
    ''' </summary>
    Public Function FnSetToDB(ByVal strXml As String, ByVal AllowOverride As String) As String()

        Dim dsret, dsself, dsgen, dsz As New DataSet

        Dim IntRet As Integer

        Dim StrLienBrId, StrLienPrdId, StrLienAcctID, StrLienLoanAmount, StrOpeningDate, StrExpiryDate As String

        Dim StrROI, StrTdy, StrTxnTypCode, StrParamFmt, StrLienROI As String

        Dim StrAccID As String
        Dim strCraIntParam As String
        Dim strLcn As String
        Dim StrPKTDACCII As String
        Dim strassetcode As String
        Dim DblIntRate, DblNewMatAmt, DblPrAmt, DblResult As Double
        Dim StrRecptType, StrMatDt As String
        Dim StrNewMatDt As Double
        Dim DblNewIntAmt, DblOldIntAmt As Double
        Dim strStrucID, strOffRecpNo, strIntAmt, strAmt, DblCurOffAmt, strPrincAmt As String
        Dim ArrStr() As String
        Dim IntR, IntCreator As Integer
        Dim strIssue, StrRedeem, StrRedeemNext As String
        Dim strCrtdByAFIS, strOrgOff, strTxnTyp, TransDate As String
        Dim strDtlTxn, StrInptParam, ctrlNm As String
        Dim strCommit, strTxnFlg, strChkSum, strScrXml, strMdChkSum, strRejXml As String
        Try

            ReDim ArrStr(2)
            Dim strerr_msg12 As String = "0"
            StrCommitFld = "-1"
            Dim dtmGMO_ROI, dtmGMO_Losfaceamt As Double
            Dim strGMO_others, StrEmpCode As String
            ' The XML is parsed twice. FnAssgnEvToStr fills the ds field and the session fields,
            ' then this call fills dsRtn, which every branch reads and returns.
            FnAssgnEvToStr(strXml, ColnEntVar, ds)
            objXMLMsg.FuncGetXMLString(strXml, ColnEntVar, dsRtn, strerrmsg, _ScrXmlSchema)
            Dim strLnAcctID, strBankName, strBranchName, strLODNo, strDateOfSanction, StrDateOfExpiry As String
            Dim strJVNO, StrDODUnderLein, StrOtherBank As String
            Dim dtmLoanAmount, dtmROI, dtmLienAmount As Double
            ' Each Item value is converted implicitly to String or Double. A DBNull, or a
            ' non-numeric value in a Double column, throws before the connection is opened. The
            ' first table must hold all eighteen columns read here and at least one row.
            strLnAcctID = dsRtn.Tables(0).Rows(0).Item("AcctID")
            strBankName = dsRtn.Tables(0).Rows(0).Item("BankName")
            strBranchName = dsRtn.Tables(0).Rows(0).Item("BranchName")
            strLODNo = dsRtn.Tables(0).Rows(0).Item("LODNo")
            dtmLoanAmount = dsRtn.Tables(0).Rows(0).Item("LoanAmount")
            strDateOfSanction = dsRtn.Tables(0).Rows(0).Item("DateOfSanction")
            StrDateOfExpiry = dsRtn.Tables(0).Rows(0).Item("DateOfExpiry")
            dtmROI = dsRtn.Tables(0).Rows(0).Item("ROI")
            TransDate = dsRtn.Tables(0).Rows(0).Item("TransactionDate")
            strJVNO = dsRtn.Tables(0).Rows(0).Item("JVNO")
            StrDODUnderLein = dsRtn.Tables(0).Rows(0).Item("DODUnderLein")
            StrLienBrId = dsRtn.Tables(0).Rows(0).Item("LienBrID")
            StrLienPrdId = dsRtn.Tables(0).Rows(0).Item("LienPrdID")
            StrLienAcctID = dsRtn.Tables(0).Rows(0).Item("LienAcctID")
            StrLienLoanAmount = dsRtn.Tables(0).Rows(0).Item("LienLoanAmount")
            StrOpeningDate = dsRtn.Tables(0).Rows(0).Item("OpeningDate")
            StrExpiryDate = dsRtn.Tables(0).Rows(0).Item("ExpiryDate")
            StrLienROI = dsRtn.Tables(0).Rows(0).Item("LienROI")
            strPKID = dsRtn.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID")

            ' strScrMnVal, StrDispFld and StrAccID all take AcctID: StrDispFld from TBLCONTROL,
            ' the others from the first table. strScrMnVal is the record key for the
            ' TTUnAuthorized and DAL calls below.
            strScrMnVal = dsRtn.Tables(0).Rows(0).Item("AcctID")
            strTblName = dsRtn.Tables(0).TableName
            StrDispFld = dsRtn.Tables("TBLCONTROL").Rows(0).Item("AcctID")
            strCrtdBy = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evUsrId")
            ' _ParentMnuId is overwritten with the screen id from the entity values, replacing
            ' anything set through the ParentMnuId property. The later non-empty tests therefore
            ' depend on evScrId in the request.
            _ParentMnuId = objBSyGen.FnRtnEntColValue(ColnEntVar, "evScrId")
            StrAccID = dsRtn.Tables(0).Rows(0).Item("AcctID")
            StrTdy = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBusnsDt")
            StrEmpCode = objBSyGen.FnRtnEntColValue(ColnEntVar, "evUsrId")

            ' Opens the connection under strUnqID. Every later DAL and TTUnAuthorized call in this
            ' method receives the same key and so works on this connection.
            tranmode1 = objtxn.FuncCreateConnection(strUnqID, strconn)
            ' Create path (NC or GC). It begins a read-committed transaction, adds a
            ' TTUnAuthorized entry under the parent screen id when the fetch finds none, then
            ' calls the create routine.
            If strOPRTN = "NC" Or strOPRTN = "GC" Then
                tranmode2 = objtxn.FuncBeginTransaction(strUnqID, DAComCon.UdtTransactionLevel.ReadCommitted)
                ' The XML of dsRtn at this moment is what FnInsertUnAuth receives as its last
                ' argument.
                strChkSum = objTDll.FnDSToXML(dsRtn)


                If _ParentMnuId <> "" Then
                    ' An insert follows only when FnFetchFrmUnAuth returns "0", so an entry the
                    ' fetch already reports is not added twice. Any other result skips the insert,
                    ' and the create still runs.
                    Ret = objuna.FnFetchFrmUnAuth(strUnqID, _ParentMnuId, strScrMnVal, StrOprBrId)
                    If Ret(0) = "0" Then
                        Ret = objuna.FnInsertUnAuth(strUnqID, _ParentMnuId, strScrMnVal, StrOprBrId, StrDispFld, StrEmpCode, StrTdy, strChkSum)
                    End If
                End If
                strCommit = "Y"
                ' For FuncHO_sMasterCreation a "-1" in element 0 is success and appends P006; any
                ' other value rolls back and appends E001 with "0" in element 0.
                strLclRet = objdal.FuncHO_sMasterCreation(strUnqID, strCrtdBy, dsRtn.GetXml(), strerrmsg, _ScrXmlSchema)
                If strLclRet(0) = "-1" Then
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P006", "Process", objTDll.FNReadResource("P006", strlang, "MSG"), "")
                    strLclRet(0) = "-1"
                Else
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "E001", "ERROR", objTDll.FNReadResource("E001", strlang, "MSG"), "")
                    strLclRet(0) = "0"
                    objtxn.FuncRollbackTransaction(strUnqID)
                End If

            ElseIf strOPRTN = "MC" Then


                ' Both strings hold the same XML snapshot of dsRtn; strScrXml is the one stored
                ' below.
                strScrXml = objTDll.FnDSToXML(dsRtn)
                strMdChkSum = objTDll.FnDSToXML(dsRtn)
                If _ParentMnuId <> "" Then

                    ' Modify-path entries: those under this menu and record are deleted first. If
                    ' the parent screen has none (fetch returns "0"), one is inserted under the
                    ' parent and, when that succeeds, another under StrMnuId. If the parent
                    ' already has one, or there is no parent id, only the StrMnuId entry is
                    ' inserted. A failed insert sets strTxnFlg to "0" and the modification still
                    ' proceeds.
                    strLclRet = objuna.FnDelUnAuthRecs(strUnqID, StrMnuId, strScrMnVal, strlang)
                    strLclRet = objUnAuth.FnFetchFrmUnAuth(strUnqID, _ParentMnuId, strScrMnVal, StrOprBrId)

                    If strLclRet(0) = "0" Then
                        strLclRet = objUnAuth.FnInsertUnAuth(strUnqID, _ParentMnuId, strScrMnVal, StrOprBrId, StrAccID, strUsrID, StrTdy, strScrXml)
                        If strLclRet(0) = "-1" Then
                            strLclRet = objUnAuth.FnInsertUnAuth(strUnqID, StrMnuId, strScrMnVal, StrOprBrId, StrAccID, strUsrID, StrTdy, strScrXml)
                            If strLclRet(0) = "-1" Then
                            Else
                                strTxnFlg = "0"
                            End If
                        Else
                            strTxnFlg = "0"
                        End If
                    Else
                        strLclRet = objUnAuth.FnInsertUnAuth(strUnqID, StrMnuId, strScrMnVal, StrOprBrId, StrAccID, strUsrID, StrTdy, strScrXml)
                        If strLclRet(0) = "-1" Then
                        Else
                            strTxnFlg = "0"
                        End If
                    End If
                Else
                    strLclRet = objUnAuth.FnInsertUnAuth(strUnqID, StrMnuId, strScrMnVal, StrOprBrId, StrAccID, strUsrID, StrTdy, strScrXml)
                    If strLclRet(0) = "-1" Then
                    Else
                        strTxnFlg = "0"
                    End If
                End If


                ' The modification runs whatever the entry calls above returned; only its own
                ' result decides commit or rollback.
                strLclRet = objdal.FuncHO_sMasterModification(strUnqID, strCrtdBy, dsRtn.GetXml(), strerrmsg, _ScrXmlSchema)
                ' FuncHO_sMasterModification follows the creation convention: "-1" commits with
                ' P001, anything else rolls back with E001. Element 0 of StrRet is "-1" on success
                ' and "0" on failure.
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
            ElseIf strOPRTN = "A" Then
                Dim strError, StrDesc, dsc, StrXmlNewCode As String
                Dim strResult() As String
                StrXmlNewCode = objTDll.FnDSToXML(dsRtn)

                Dim appobj As New WELNONOFRW.FRW.TTUnAuthorized.TTUnAuthorized
                Dim dspost As New DataSet
                Dim TTDll As New WELNONOFRW.FRW.TTDeveloper.StrManip

                ' FnApprove returns "1" to proceed; "2", "3", "4" and "5" map to P014, P007, V040
                ' and P008, appended with "0" in element 0.
                strResult = appobj.FnApprove(strUnqID, StrMnuId, strScrMnVal, StrOprBrId, strUsrID, StrTdy)
                If strResult(0) = "1" Then
                    ' A "-1" from ApproveLoanSec takes the failure path here, unlike the create
                    ' and modify calls. Element 0 becomes "0", E001 is appended and the
                    ' transaction is rolled back. Any other value counts as approved. The current
                    ' XML of dsRtn is passed along as the record data.
                    strLclRet = objdal.ApproveLoanSec(strUnqID, strScrMnVal, StrXmlNewCode)
                    If strLclRet(0) = "-1" Then
                        strLclRet(0) = "0"
                        strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "E001", "Error", objTDll.FNReadResource("E001", strlang, "MSG"), "")
                        objtxn.FuncRollbackTransaction(strUnqID)
                    Else
                        ' After approval, strLclRet is replaced by the FnDelUnAuthRecs result, and
                        ' the method returns strLclRet at the end. The caller therefore sees that
                        ' call's element 0, while the "-1" set just below goes into the StrRet
                        ' field, which this branch does not return.
                        strLclRet = appobj.FnDelUnAuthRecs(strUnqID, StrMnuId, strScrMnVal, strlang)
                        StrRet(0) = "-1"
                        strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P003", "Process", objTDll.FNReadResource("P003", strlang, "MSG"), "")
                        objtxn.FuncCommitTransaction(strUnqID)
                    End If
                ElseIf strResult(0) = "2" Then
                    strError = "P014"
                ElseIf strResult(0) = "3" Then
                    strError = "P007"
                ElseIf strResult(0) = "4" Then
                    strError = "V040"
                ElseIf strResult(0) = "5" Then
                    strError = "P008"
                End If
                ' strError is a local String declared without a value, so it is Nothing when
                ' FnApprove returns "1" or an unlisted code. In VB string comparison Nothing
                ' equals "", so the test is False and no extra message is appended in those cases.
                If strError <> "" Then
                    strLclRet(0) = "0"
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, strError, "Process", TTDll.FNReadResource(strError, strlang, "MSG"), "")
                End If

            ElseIf strOPRTN = "R" Then
                strRejXml = objTDll.FnDSToXML(dsRtn)
                ' FnRejectLoanSec is read like ApproveLoanSec. A "-1" gives status "0", E001 and a
                ' rollback. Any other value deletes the entries for this menu and record, sets
                ' "-1", appends P004 and commits. The branch returns StrRet directly.
                strLclRet = objdal.FnRejectLoanSec(strUnqID, strScrMnVal, strRejXml)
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
            ' Reached by the NC, GC and A branches and by any other tag; MC and R have returned
            ' already. strScrChangXML keeps the final XML of dsRtn in a field.
            strScrChangXML = objTDll.FnDSToXML(dsRtn)


            ' For NC and GC, element 0 is "-1" or "0" from the create result. For A it is "0"
            ' after a refused or failed approval, or the FnDelUnAuthRecs status after success. For
            ' any other tag it is whatever the field already held.
            strLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg)
            Return strLclRet


        Catch ex As Exception
            ' Marks the failure before rethrowing, so the Finally block rolls back instead of
            ' committing.
            StrCommitFld = "0"
            Throw
        Finally
            ' StrCommitFld is set to "-1" at the top of FnSetToDB and to "0" only by an exception.
            ' So this branch commits on every exit but an exception. The MC, A and R branches have
            ' already committed or rolled back by the time it runs.
            If (StrCommitFld = "-1") Then
                objtxn.FuncCommitTransaction(strUnqID)
            Else
                objtxn.FuncRollbackTransaction(strUnqID)
            End If
            ' Closes the connection on every exit, after the commit or rollback above.
            objtxn.FuncCloseConnection(strUnqID)
        End Try

    End Function

    ''' <summary>
    ''' Reads the branch id from CUS_tCusMst, and the product and account ids from CUS_tShrAcctMst,
    ''' each from the first row, into fields that FnGetAutoNum and FnRtnListItem also read. It
    ''' copies a failure message from strLclRet into strerrmsg. When strArrChkApp reports "0", it
    ''' turns each row of that array's error XML into an ERROR message. Results reach the caller
    ''' through the ByRef strLclRet; the function has no Return.
    ''' </summary>
    Function FnChkChildApproval(ByVal strUnqID As String, ByVal ds As DataSet, ByRef strLclRet() As String) As String()
        Dim strArrChkApp(2) As String
        Dim DsRetChk As DataSet
        Dim intX, intY As Integer
        Dim dtdt, strShrAcctId As String
        Dim strTmp As String
        Try
            dtdt = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evBusnsDt")

            StrBrId = ds.Tables("CUS_tCusMst").Rows(0)("BrID")
            strPrdId = ds.Tables("CUS_tShrAcctMst").Rows(0)("PrdID")
            strShrAcctId = ds.Tables("CUS_tShrAcctMst").Rows(0)("AcctID")

            If strLclRet(0) = "0" Then
                strerrmsg = strLclRet(1)
            End If

            DsRetChk = New DataSet
            If strArrChkApp(0) = "0" Then
                DsRetChk = objTDll.FnXMLToDS(strArrChkApp(1), "")
                intX = DsRetChk.Tables(0).Rows.Count - 1
                ' For each error row, the message text for ERRORNO is read in the user's language
                ' and FnAssgnMsgParam places the row's VALUE into it. The result is appended as an
                ' ERROR entry, and the growing message XML is copied into strLclRet(1), with
                ' element 0 set to the check status.
                For intY = 0 To intX
                    strLclRet(0) = strArrChkApp(0)
                    strerrmsg1 = objTDll.FNReadResource(DsRetChk.Tables(0).Rows(intY)("ERRORNO"), strlang, "MSG")
                    strTmp = WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage.FnAssgnMsgParam(DsRetChk.Tables(0).Rows(intY)("VALUE"), strerrmsg1)
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, DsRetChk.Tables(0).Rows(intY)("ERRORNO"), "ERROR", strTmp, "")
                    strLclRet(1) = strerrmsg
                Next
            End If

        Catch ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Loads data for the screen by operation tag. M checks with FnWhterFrModifyLoanSec and loads
    ''' the record, N puts a new number into TBLCONTROL, U loads the copy kept by TTUnAuthorized,
    ''' and V checks with FnIDCheckLoanSec and loads the record. It opens a connection without a
    ''' transaction and closes it in Finally. M returns from inside its branch; the others share the
    ''' ending below.
    ''' </summary>
    Public Function FnFetchFrmDB(ByVal strXml As String, Optional ByVal AllowOverride As Boolean = False) As String()
        Dim strLnAcctId As String
        Dim strBusDt As String
        Dim strrets() As String
        Dim dsFetch As DataSet
        Try
            FnAssgnEvToStr(strXml, ColnEntVar, ds)
            objXMLMsg.FuncGetXMLString(strXml, ColnEntVar, dsRtn, strerrmsg, _ScrXmlSchema)
            strUnqID = strCrtdBy & StrMnuId & strCrtdDtTime
            strLnAcctId = dsRtn.Tables(0).Rows(0).Item("AcctID")
            strPKID = dsRtn.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID")
            strScrMnVal = dsRtn.Tables(0).Rows(0).Item("AcctID")
            strSellerCode = dsRtn.Tables("TBLCONTROL").Rows(0).Item("AcctID")
            strTblName = dsRtn.Tables(0).TableName
            StrDispFld = dsRtn.Tables("TBLCONTROL").Rows(0).Item("AcctID")
            strBusDt = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBusnsDt")
            tranmode1 = objtxn.FuncCreateConnection(strUnqID, strconn)

            If strOPRTN = "M" Then
                objBL.ScrXmlSchema = _ScrXmlSchema
                Dim strVal As String

                ' FnWhterFrModifyLoanSec returning "-1" allows the modify fetch. Any other value
                ' ends with message V194; element 0 is then "0".
                strVal = objdal.FnWhterFrModifyLoanSec(strUnqID, strScrMnVal)
                If strVal = "-1" Then

                    ' A "0" from FuncHO_sSelLoan appends V017 and returns at once with status "1"
                    ' and the request data in the reply.
                    strLclRet = objdal.FuncHO_sSelLoan(strUnqID, strLnAcctId, AllowOverride)

                    If strLclRet(0) = "0" Then
                        strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "V017", "VALIDATION", objTDll.FNReadResource("V017", strlang, "MSG"), "")
                        strLclRet(0) = "1"
                        strLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg)
                        Return strLclRet
                    Else


                        Dim dRw As DataRow
                        Dim dsLoan As New DataSet
                        dsAdd = New DataSet
                        ' The first row of the fetched XML supplies the same eighteen columns that
                        ' FnSetToDB reads, copied one by one into row 0 of dsRtn's first table. A
                        ' column missing on either side throws.
                        dsAdd = objTDll.FnXMLToDS(strLclRet(1), "")
                        dRw = dsRtn.Tables("TBLCONTROL").Rows(0)

                        dsRtn.Tables(0).Rows(0).Item("AcctID") = dsAdd.Tables(0).Rows(0).Item("AcctID")
                        dsRtn.Tables(0).Rows(0).Item("BankName") = dsAdd.Tables(0).Rows(0).Item("BankName")
                        dsRtn.Tables(0).Rows(0).Item("BranchName") = dsAdd.Tables(0).Rows(0).Item("BranchName")
                        dsRtn.Tables(0).Rows(0).Item("LODNo") = dsAdd.Tables(0).Rows(0).Item("LODNo")
                        dsRtn.Tables(0).Rows(0).Item("LoanAmount") = dsAdd.Tables(0).Rows(0).Item("LoanAmount")
                        dsRtn.Tables(0).Rows(0).Item("DateOfSanction") = dsAdd.Tables(0).Rows(0).Item("DateOfSanction")
                        dsRtn.Tables(0).Rows(0).Item("DateOfExpiry") = dsAdd.Tables(0).Rows(0).Item("DateOfExpiry")
                        dsRtn.Tables(0).Rows(0).Item("ROI") = dsAdd.Tables(0).Rows(0).Item("ROI")
                        dsRtn.Tables(0).Rows(0).Item("TransactionDate") = dsAdd.Tables(0).Rows(0).Item("TransactionDate")
                        dsRtn.Tables(0).Rows(0).Item("JVNO") = dsAdd.Tables(0).Rows(0).Item("JVNO")
                        dsRtn.Tables(0).Rows(0).Item("DODUnderLein") = dsAdd.Tables(0).Rows(0).Item("DODUnderLein")
                        dsRtn.Tables(0).Rows(0).Item("LienBrID") = dsAdd.Tables(0).Rows(0).Item("LienBrID")
                        dsRtn.Tables(0).Rows(0).Item("LienPrdID") = dsAdd.Tables(0).Rows(0).Item("LienPrdID")
                        dsRtn.Tables(0).Rows(0).Item("LienAcctID") = dsAdd.Tables(0).Rows(0).Item("LienAcctID")
                        dsRtn.Tables(0).Rows(0).Item("LienLoanAmount") = dsAdd.Tables(0).Rows(0).Item("LienLoanAmount")
                        dsRtn.Tables(0).Rows(0).Item("OpeningDate") = dsAdd.Tables(0).Rows(0).Item("OpeningDate")
                        dsRtn.Tables(0).Rows(0).Item("ExpiryDate") = dsAdd.Tables(0).Rows(0).Item("ExpiryDate")
                        dsRtn.Tables(0).Rows(0).Item("LienROI") = dsAdd.Tables(0).Rows(0).Item("LienROI")

                        dRw = Nothing
                        ' The address is fetched by AcctID. On "-1" it is stored as
                        ' attribute-format XML in the ADDRESS column of TBLCONTROL; otherwise
                        ' ADDRESS keeps its incoming value. Either way the branch returns "-1".
                        strrets = objdal.FuncFetchAddLoanAdd(strUnqID, strLnAcctId, "AcctID", "")
                        If strrets(0) = "-1" Then
                            dsAdd = New DataSet
                            dsAdd = objTDll.FnXMLToDS(strrets(1), "")
                            dsRtn.Tables("TBLCONTROL").Rows(0)("ADDRESS") = objTDll.FnXMLInAttrFrmt(dsAdd)
                        End If
                        strLclRet(0) = "-1"
                        strLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg)
                        Return strLclRet
                    End If
                Else
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "V194", "VALIDATION", objTTDepr.FNReadResource("V194", strlang, "MSG"), "")
                    StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg)
                    StrRet(0) = "0"
                    Return StrRet
                End If

            ElseIf strOPRTN = "N" Then
                objBL.ScrXmlSchema = _ScrXmlSchema
                'Get Auto-Generated Number
                dsRtn.Tables("TBLCONTROL").Rows(0).Item("AcctID") = FnGetAutoNum(strUnqID, "LOS")
                StrRet(0) = "-1"
            ElseIf strOPRTN = "U" Then
                Dim strPrimKey As String
                Dim StrReturnArr() As String


                ' Loads the copy stored in TTUnAuthorized under the HDU_PK_ID key. The reply is
                ' parsed twice: the first cell of the outer result holds the screen XML itself,
                ' and parsing that replaces dsRtn with a new DataSet. When the lookup fails, V017
                ' is appended and dsRtn keeps the request data.
                strPrimKey = dsRtn.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID")
                StrReturnArr = objUnAuth.FnGETUnAuth(strUnqID, strPrimKey)
                If StrReturnArr(0) = "-1" Then
                    dsRtn = objTTDepr.FnXMLToDS(StrReturnArr(1), "")
                    dsRtn = objTTDepr.FnXMLToDS(dsRtn.Tables(0).Rows(0)(0), "")
                    StrRet(0) = "-1"
                Else
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "V017", "PROCESS", objTTDepr.FNReadResource("V017", strlang, "MSG"), "")
                    StrRet(0) = "0"
                End If

            ElseIf strOPRTN = "V" Then
                Dim dsLochkr As New DataSet
                Dim dsSystem As New DataSet
                Dim dsSelf As New DataSet
                Dim dsSelf1 As New DataSet
                Dim dsChkVal As New DataSet
                Dim strID As String

                ' FnIDCheckLoanSec decides whether loading continues: "-1" goes on, and any other
                ' value appends P019 with status "0". A "0" also sets strLclRet(0), but this
                ' method returns StrRet.
                strID = objdal.FnIDCheckLoanSec(strUnqID, strScrMnVal)
                If strID = "0" Then
                    strLclRet(0) = "0"
                End If
                If strID = "-1" Then

                    ' The StrRet field is replaced by the array FuncHO_sSelLoan returns. When its
                    ' element 0 is not "-1", the method returns that array with element 1
                    ' overwritten by the reply XML, so the DAL's own status goes back to the
                    ' caller.
                    StrRet = objdal.FuncHO_sSelLoan(strUnqID, strLnAcctId, AllowOverride)
                    If StrRet(0) = "-1" Then
                        Dim dsExisting, dsValidate As New DataSet
                        dsSelf1 = objTDll.FnXMLToDS(StrRet(1), "")

                        dsChkVal = New DataSet
                        dsChkVal = objTDll.FnXMLToDS(StrRet(1), "")

                        ' The same XML is parsed into both dsSelf1 and dsChkVal. dsSelf1 decides
                        ' whether a "Table" with rows exists, and dsChkVal's first table supplies
                        ' the values. With no rows, nothing is copied and the status stays the
                        ' DAL's "-1".
                        If dsSelf1.Tables.Contains("Table") Then
                            If dsSelf1.Tables("Table").Rows.Count > 0 Then
                                dsRtn.Tables(0).Rows(0).Item("AcctID") = dsChkVal.Tables(0).Rows(0).Item("AcctID")
                                dsRtn.Tables(0).Rows(0).Item("BankName") = dsChkVal.Tables(0).Rows(0).Item("BankName")
                                dsRtn.Tables(0).Rows(0).Item("BranchName") = dsChkVal.Tables(0).Rows(0).Item("BranchName")
                                dsRtn.Tables(0).Rows(0).Item("LODNo") = dsChkVal.Tables(0).Rows(0).Item("LODNo")
                                dsRtn.Tables(0).Rows(0).Item("LoanAmount") = dsChkVal.Tables(0).Rows(0).Item("LoanAmount")
                                dsRtn.Tables(0).Rows(0).Item("DateOfSanction") = dsChkVal.Tables(0).Rows(0).Item("DateOfSanction")
                                dsRtn.Tables(0).Rows(0).Item("DateOfExpiry") = dsChkVal.Tables(0).Rows(0).Item("DateOfExpiry")
                                dsRtn.Tables(0).Rows(0).Item("ROI") = dsChkVal.Tables(0).Rows(0).Item("ROI")
                                dsRtn.Tables(0).Rows(0).Item("TransactionDate") = dsChkVal.Tables(0).Rows(0).Item("TransactionDate")
                                dsRtn.Tables(0).Rows(0).Item("JVNO") = dsChkVal.Tables(0).Rows(0).Item("JVNO")
                                dsRtn.Tables(0).Rows(0).Item("DODUnderLein") = dsChkVal.Tables(0).Rows(0).Item("DODUnderLein")
                                dsRtn.Tables(0).Rows(0).Item("LienBrID") = dsChkVal.Tables(0).Rows(0).Item("LienBrID")
                                dsRtn.Tables(0).Rows(0).Item("LienPrdID") = dsChkVal.Tables(0).Rows(0).Item("LienPrdID")
                                dsRtn.Tables(0).Rows(0).Item("LienAcctID") = dsChkVal.Tables(0).Rows(0).Item("LienAcctID")
                                dsRtn.Tables(0).Rows(0).Item("LienLoanAmount") = dsChkVal.Tables(0).Rows(0).Item("LienLoanAmount")
                                dsRtn.Tables(0).Rows(0).Item("OpeningDate") = dsChkVal.Tables(0).Rows(0).Item("OpeningDate")
                                dsRtn.Tables(0).Rows(0).Item("ExpiryDate") = dsChkVal.Tables(0).Rows(0).Item("ExpiryDate")
                                dsRtn.Tables(0).Rows(0).Item("LienROI") = dsChkVal.Tables(0).Rows(0).Item("LienROI")


                                strrets = objdal.FuncFetchAddLoanAdd(strUnqID, strLnAcctId, "AcctID", "")
                                If strrets(0) = "-1" Then
                                    dsChkVal = New DataSet
                                    dsChkVal = objTDll.FnXMLToDS(strrets(1), "")
                                    dsRtn.Tables("TBLCONTROL").Rows(0)("ADDRESS") = objTDll.FnXMLInAttrFrmt(dsChkVal)
                                End If

                                StrRet(0) = "-1"

                                ' If the StrRetLcl field holds "-1" from an earlier assignment,
                                ' dsRtn is replaced wholesale by the XML in its element 1,
                                ' discarding the values and address copied above.
                                If StrRetLcl(0) = "-1" Then
                                    dsRtn = objTDll.FnXMLToDS(StrRetLcl(1), "")

                                End If


                                StrRet(0) = "-1"
                            End If

                        End If

                    End If

                Else
                    ' A refused check leaves dsRtn as the request sent it and adds P019 to the
                    ' reply.
                    StrRet(0) = "0"
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P019", "PROCESS", objTDll.FNReadResource("P019", strlang, "MSG"), "")
                End If

            End If
            ' Every path that reaches this point (N, U, V and unknown tags) sends evTaskName
            ' "ChkLstBoxLoad" back in the reply. The M branch has already returned.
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
    ''' Deletes a record by AcctID. Unlike the other entry points, it reads the session values
    ''' itself instead of calling FnAssgnEvToStr. It takes the log date from evLogDt and the
    ''' operating branch from evBrID, and it sets the StrBrId field that FnGetAutoNum reads. It
    ''' returns its own local array strLcl.
    ''' </summary>
    Public Function FnDeleteFrmDB(ByVal strXml As String, Optional ByVal AllowOverride As Boolean = False) As String()
        Dim strLcl() As String
        Try
            ReDim strLcl(2)
            Dim strScrName As String
            objXMLMsg.FuncGetXMLString(strXml, ColnEntVar, dsRtn, strerrmsg, _ScrXmlSchema)
            Dim strTdyBusDt, strMemPrdId, strMemAcctId, strMemAcctCy, StrMemBrId, StrMemTxnTyp As String
            Dim StrDelTblName As String
            Dim StrAcct_ID As String
            Dim StrParamFmt As String
            Dim svcno As String

            strScrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evScrId")
            strUsrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evUsrId")
            strOPRTN = objBSyGen.FnRtnEntColValue(ColnEntVar, "evOprtnTag")
            StrMnuId = objBSyGen.FnRtnEntColValue(ColnEntVar, "evMnuId")
            strTdyBusDt = objBSyGen.FnRtnEntColValue(ColnEntVar, "evLogDt")
            strLogDtTime = objBSyGen.FnRtnEntColValue(ColnEntVar, "evDateTime")
            StrOprBrId = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBrID")
            strlang = objBSyGen.FnRtnEntColValue(ColnEntVar, "evUsrBrwLang")
            StrBrId = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBrId")

            ' Built from user id, menu id and evDateTime. The same key names the connection whose
            ' work is committed or rolled back below.
            strUnqID = strUsrID & StrMnuId & strLogDtTime

            strconn = objBConfg.GetCnStr
            objtxn.FuncCreateConnection(strUnqID, strconn)
            StrDelTblName = "INT_tAcctMst"

            StrAcct_ID = dsRtn.Tables(0).Rows(0).Item("AcctID")
            StrAcct_ID = dsRtn.Tables(0).Rows(0).Item("AcctID")
            ' FnDeleteLonSec is read like ApproveLoanSec. A "-1" gives status "0", E001 and a
            ' rollback. Any other value removes the TTUnAuthorized entries for this menu and
            ' AcctID, sets "-1", appends P002 and commits.
            strLclRet = objdal.FnDeleteLonSec(strUnqID, StrAcct_ID, svcno)
            If strLclRet(0) = "-1" Then
                strLcl(0) = "0"
                strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "E001", "Error", objTDll.FNReadResource("E001", strlang, "MSG"), "")
                objtxn.FuncRollbackTransaction(strUnqID)
            Else
                strLclRet = objuna.FnDelUnAuthRecs(strUnqID, StrMnuId, StrAcct_ID, strlang)
                strLcl(0) = "-1"
                strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P002", "Process", objTDll.FNReadResource("P002", strlang, "MSG"), "")
                objtxn.FuncCommitTransaction(strUnqID)
            End If

            strLcl(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg)
            Return strLcl
        Catch ex As Exception
            Throw
        Finally
            objtxn.FuncCloseConnection(strUnqID)
        End Try
    End Function

    ''' <summary>
    ''' Adds a DSellerCode column to FAM_tMasterCreation when strTmp reports "-1". It then sets the
    ''' column on the first row from SellerCode in the first row of the lookup result. The function
    ''' has no Return.
    ''' </summary>
    Private Function FnAssignDescrFlds(ByVal ds As DataSet)

        Dim dsDesc As DataSet
        Dim strTmp() As String

        Try


            dsDesc = New DataSet
            If strTmp(0) = "-1" Then
                dsDesc = objTheDll.FnXMLToDS(strTmp(1), "")


                ds.Tables("FAM_tMasterCreation").Columns.Add("DSellerCode")

            End If

            ds.Tables("FAM_tMasterCreation").Rows(0)("DSellerCode") = dsDesc.Tables(0).Rows(0)("SellerCode")

        Catch ex As Exception
            Throw
        End Try

    End Function

    ''' <summary>
    ''' Returns list items for a purpose as XML. It refreshes the session fields from the request,
    ''' opens a connection under strUnqID and builds the parameter lists. clsWELNONO then fetches
    ''' the items, and the resulting DataSet is serialized. Purposes other than "LCharge" send empty
    ''' parameter lists.
    ''' </summary>
    Public Function FnRtnListItem(ByVal strPurpose As String, ByVal strxml As String) As String
        Dim StrListItem As String
        Try

            Dim coln As New Collection
            Dim param As New Collection
            Dim dsListItem As New DataSet

            FnAssgnEvToStr(strxml, ColnEntVar, ds)
            objtxn.FuncCreateConnection(strUnqID, strconn)
            If strPurpose = "LCharge" Then
                ' For "LCharge", the product id comes from the first CUS_tShrAcctMst row of the
                ' parsed request; a null value or an empty table gives "Manual". When the table
                ' has no PrdID column, strPrdId keeps whatever an earlier call left in the field.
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
                ' coln carries parameter names and param the values, matched by position, so each
                ' Add to one needs an Add to the other in the same order.
                coln.Add("@P_PrdID")
                param.Add(strPrdId)
            End If
            ObjWELNONO.FuncInitComp()
            DsObj = ObjWELNONO.FnRtnListItem(strUnqID, strPurpose, param, coln)
            StrListItem = objTDll.FnDSToXML(DsObj)
            Return StrListItem

        Catch ex As Exception
            Throw
        Finally
            objtxn.FuncCloseConnection(strUnqID)
        End Try

    End Function

    ''' <summary>
    ''' Answers a UI event with client script. It refreshes the session fields and opens, then
    ''' closes, a connection under its own key. It stores a script that opens a modal dialog on the
    ''' HDNInterestParameters field in evOMSplValue, and returns status "-1" with reply XML built
    ''' from dsOM. Declared without a return type, it returns the array as Object.
    ''' </summary>
    Public Function FnCallFrmUIEvent(ByVal xmlstr As String, ByVal ctrlname As String, ByVal Eventname As String, Optional ByVal AllowOverride As Boolean = False)
        Dim dsCrnt, DsOrg As DataSet
        Dim dsself, dsselect, dsrat, dsacct, dsRoundOff As New DataSet
        Dim strmodeval As String
        Dim DrwRow As DataRow
        Dim strchckakcstr() As String
        Dim strFunRet() As String
        Dim strAddArr() As String
        Dim strTrnTmp_XML, strTTXMLTmp As String
        Try

            dsself = New DataSet
            dsselect = New DataSet
            Dim dsAc As New DataSet
            strLclRet(0) = "-1"
            FnAssgnEvToStr(xmlstr, ColnEntVar, ds)
            Dim ArrRet(2) As String
            ' Parses into dsOM, a field separate from dsRtn, so this event neither reads nor
            ' changes the record data held in dsRtn; the reply is built from dsOM.
            objXMLMsg.FuncGetXMLString(xmlstr, ColnEntVar, dsOM, strerrmsg, _ScrXmlSchema)

            Dim temp, strTmp() As String

            Dim strLclUsrId, strLogDt, strDateTime, StrBusnsDt As String
            Dim strScrID As String

            strLclUsrId = objBSyGen.FnRtnEntColValue(ColnEntVar, "evUsrId")
            StrMnuId = objBSyGen.FnRtnEntColValue(ColnEntVar, "evMnuId")
            strLogDt = objBSyGen.FnRtnEntColValue(ColnEntVar, "evLogDt")
            strDateTime = objBSyGen.FnRtnEntColValue(ColnEntVar, "evDateTime")
            StrBusnsDt = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBusnsDt")
            strlang = objBSyGen.FnRtnEntColValue(ColnEntVar, "evUsrBrwLang")
            strOPRTN = objBSyGen.FnRtnEntColValue(ColnEntVar, "evOprtnTag")
            strUnqID = strLclUsrId & StrMnuId & strDateTime
            strconn = objBConfg.GetCnStr
            objtxn.FuncCreateConnection(strUnqID, strconn)

            Dim strInterestparamString As String


            ' The script goes back as text through evOMSplValue, with its angle brackets already
            ' written as &lt; and &gt;. The text ' + strmode + ' sits inside the VB string, so the
            ' script receives it literally, not a mode value. The dialog reads the hidden field
            ' HDNInterestParameters and writes its result back to it.
            strInterestparamString = "&lt;script language='javascript'&gt;" & _
                                 "var objAdd=new Object(); " & _
                                 "var argobject=new Object();" & _
                                 "argobject.stroprtntag= ' + strmode + ' ; " & _
                                 "argobject.str=document.getElementById('HDNInterestParameters').value;" & _
                                 "argobject.param='A'; " & _
                                 "objAdd=window.showModalDialog('/Includes/IntParam.aspx',argobject, " & _
                                 "'dialogHeight:515px; dialogWidth:415px; edge:Sunken;directories=no;center: " & _
                                 "Yes;help: no;scrollbars=no; resizable: No; status: no;toolbar=no;menubar=no;location=no; " & _
                                 "modal=yes;titlebar=no;');" & _
                                 "document.getElementById('HDNInterestParameters').value=objAdd.str;" & _
                                 "&lt;/script&gt;"

            ' The script travels back as the entity value evOMSplValue, which FuncSetXMLString
            ' writes into the reply.
            objBSyGen.FnChngEntColValues(ColnEntVar, "evOMSplValue", strInterestparamString)

            ArrRet(0) = "-1"
            ArrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, strerrmsg)
            Return ArrRet
        Catch ex As Exception
            objtxn.FuncCloseConnection(strUnqID)
            Throw
        Finally
            objtxn.FuncCloseConnection(strUnqID)
        End Try
    End Function

    ''' <summary>
    ''' Appends TBLOMTASK rows for seventeen controls according to strmode and strCons, plus two
    ''' rows in "AM" mode. It only adds rows, so TBLOMTASK and its seven columns must already exist,
    ''' as FntaskMember creates them. The DataSet changes in place; with no Return, the function
    ''' returns Nothing.
    ''' </summary>
    Public Function Fntask(ByVal ds As DataSet, Optional ByVal strmode As String = "", Optional ByVal strCons As String = "I") As DataSet
        'Purpose :  To handle the Enabling / Disabling of the Task.
        Dim strCusType As String
        Dim stract As Boolean
        Try
            stract = False
            ' "U" and "H" both become "ReadOnly". Any other value, such as "", "M" or "AM", leads
            ' to the editable settings below.
            If strmode = "U" Then
                strmode = "ReadOnly"
            End If
            If strmode = "H" Then
                strmode = "ReadOnly"
            End If

            ' "AM" first adds TXTConstCode and TXTPrdID as enabled, visible and read-only. Because
            ' "AM" is not "ReadOnly", the editable block then runs as well.
            If strmode = "AM" Then

                FnTaskGroup(ds, "TXTConstCode", "y", "y", "y", "n", "n", , True)
                FnTaskGroup(ds, "TXTPrdID", "y", "y", "y", "n", "n", , True)
            End If

            ' The letters after the control id are enable, visible, read-only, row-hide and clear.
            ' Editable with strCons "I" gives y,y,n,n,n: enabled and visible. Editable with any
            ' other strCons gives n,n,n,y,n: disabled with the row hidden. ReadOnly with "I" gives
            ' n,y,y,n,n: shown but locked. ReadOnly otherwise gives n,n,y,y,n: locked with the row
            ' hidden. No control gets a clear flag.
            If strmode <> "ReadOnly" Then
                If strCons = "I" Then
                    FnTaskGroup(ds, "CBOEducation", "y", "y", "n", "n", "n", , True)
                    FnTaskGroup(ds, "CBOOccupation", "y", "y", "n", "n", "n", , True)
                    FnTaskGroup(ds, "CBOProffession", "y", "y", "n", "n", "n", , True)
                    FnTaskGroup(ds, "CBOEmployedIn", "y", "y", "n", "n", "n", , True)
                    FnTaskGroup(ds, "CBOGrade", "y", "y", "n", "n", "n", , True)
                    FnTaskGroup(ds, "TXTEmployersName", "y", "y", "n", "n", "n", , True)
                    FnTaskGroup(ds, "CBOHeadofthefamily", "y", "y", "n", "n", "n", , True)
                    FnTaskGroup(ds, "CBOMaritalStatus", "y", "y", "n", "n", "n", , True)
                    FnTaskGroup(ds, "CBOSurType", "y", "y", "n", "n", "n", , True)
                    FnTaskGroup(ds, "TXTMemFatHusLName", "y", "y", "n", "n", "n", , True)
                    FnTaskGroup(ds, "CBOTitle", "y", "y", "n", "n", "n", , True)
                    FnTaskGroup(ds, "TXTInitial_CUS_tDependentDetl", "y", "y", "n", "n", "n", , True)
                    FnTaskGroup(ds, "TXTDepndLName", "y", "y", "n", "n", "n", , True)
                    FnTaskGroup(ds, "CBODepndReln", "y", "y", "n", "n", "n", , True)
                    FnTaskGroup(ds, "TTDDepndDOB_TEXT", "y", "y", "n", "n", "n", , True)
                    FnTaskGroup(ds, "DivGRDDetail", "y", "y", "n", "n", "n", , True)
                    FnTaskGroup(ds, "btnAddToGRDDetail", "y", "y", "n", "n", "n", , True)
                Else
                    FnTaskGroup(ds, "CBOEducation", "n", "n", "n", "y", "n", , True)
                    FnTaskGroup(ds, "CBOOccupation", "n", "n", "n", "y", "n", , True)
                    FnTaskGroup(ds, "CBOProffession", "n", "n", "n", "y", "n", , True)
                    FnTaskGroup(ds, "CBOEmployedIn", "n", "n", "n", "y", "n", , True)
                    FnTaskGroup(ds, "CBOGrade", "n", "n", "n", "y", "n", , True)
                    FnTaskGroup(ds, "TXTEmployersName", "n", "n", "n", "y", "n", , True)
                    FnTaskGroup(ds, "CBOHeadofthefamily", "n", "n", "n", "y", "n", , True)
                    FnTaskGroup(ds, "CBOMaritalStatus", "n", "n", "n", "y", "n", , True)
                    FnTaskGroup(ds, "CBOSurType", "n", "n", "n", "y", "n", , True)
                    FnTaskGroup(ds, "TXTMemFatHusLName", "n", "n", "n", "y", "n", , True)
                    FnTaskGroup(ds, "CBOTitle", "n", "n", "n", "y", "n", , True)
                    FnTaskGroup(ds, "TXTInitial_CUS_tDependentDetl", "n", "n", "n", "y", "n", , True)
                    FnTaskGroup(ds, "TXTDepndLName", "n", "n", "n", "y", "n", , True)
                    FnTaskGroup(ds, "CBODepndReln", "n", "n", "n", "y", "n", , True)
                    FnTaskGroup(ds, "TTDDepndDOB_TEXT", "n", "n", "n", "y", "n", , True)
                    FnTaskGroup(ds, "DivGRDDetail", "n", "n", "n", "y", "n", , True)
                    FnTaskGroup(ds, "btnAddToGRDDetail", "n", "n", "n", "y", "n", , True)
                End If
            Else
                If strCons = "I" Then
                    FnTaskGroup(ds, "CBOEducation", "n", "y", "y", "n", "n", , True)
                    FnTaskGroup(ds, "CBOOccupation", "n", "y", "y", "n", "n", , True)
                    FnTaskGroup(ds, "CBOProffession", "n", "y", "y", "n", "n", , True)
                    FnTaskGroup(ds, "CBOEmployedIn", "n", "y", "y", "n", "n", , True)
                    FnTaskGroup(ds, "CBOGrade", "n", "y", "y", "n", "n", , True)
                    FnTaskGroup(ds, "TXTEmployersName", "n", "y", "y", "n", "n", , True)
                    FnTaskGroup(ds, "CBOHeadofthefamily", "n", "y", "y", "n", "n", , True)
                    FnTaskGroup(ds, "CBOMaritalStatus", "n", "y", "y", "n", "n", , True)
                    FnTaskGroup(ds, "CBOSurType", "n", "y", "y", "n", "n", , True)
                    FnTaskGroup(ds, "TXTMemFatHusLName", "n", "y", "y", "n", "n", , True)
                    FnTaskGroup(ds, "CBOTitle", "n", "y", "y", "n", "n", , True)
                    FnTaskGroup(ds, "TXTInitial_CUS_tDependentDetl", "n", "y", "y", "n", "n", , True)
                    FnTaskGroup(ds, "TXTDepndLName", "n", "y", "y", "n", "n", , True)
                    FnTaskGroup(ds, "CBODepndReln", "n", "y", "y", "n", "n", , True)
                    FnTaskGroup(ds, "TTDDepndDOB_TEXT", "n", "y", "y", "n", "n", , True)
                    FnTaskGroup(ds, "DivGRDDetail", "n", "y", "y", "n", "n", , True)
                    FnTaskGroup(ds, "btnAddToGRDDetail", "n", "y", "y", "n", "n", , True)
                Else
                    FnTaskGroup(ds, "CBOEducation", "n", "n", "y", "y", "n", , True)
                    FnTaskGroup(ds, "CBOOccupation", "n", "n", "y", "y", "n", , True)
                    FnTaskGroup(ds, "CBOProffession", "n", "n", "y", "y", "n", , True)
                    FnTaskGroup(ds, "CBOEmployedIn", "n", "n", "y", "y", "n", , True)
                    FnTaskGroup(ds, "CBOGrade", "n", "n", "y", "y", "n", , True)
                    FnTaskGroup(ds, "TXTEmployersName", "n", "n", "y", "y", "n", , True)
                    FnTaskGroup(ds, "CBOHeadofthefamily", "n", "n", "y", "y", "n", , True)
                    FnTaskGroup(ds, "CBOMaritalStatus", "n", "n", "y", "y", "n", , True)
                    FnTaskGroup(ds, "CBOSurType", "n", "n", "y", "y", "n", , True)
                    FnTaskGroup(ds, "TXTMemFatHusLName", "n", "n", "y", "y", "n", , True)
                    FnTaskGroup(ds, "CBOTitle", "n", "n", "y", "y", "n", , True)
                    FnTaskGroup(ds, "TXTInitial_CUS_tDependentDetl", "n", "n", "y", "y", "n", , True)
                    FnTaskGroup(ds, "TXTDepndLName", "n", "n", "y", "y", "n", , True)
                    FnTaskGroup(ds, "CBODepndReln", "n", "n", "y", "y", "n", , True)
                    FnTaskGroup(ds, "TTDDepndDOB_TEXT", "n", "n", "y", "y", "n", , True)
                    FnTaskGroup(ds, "DivGRDDetail", "n", "n", "y", "y", "n", , True)
                    FnTaskGroup(ds, "btnAddToGRDDetail", "n", "n", "y", "y", "n", , True)
                End If
            End If
        Catch ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Rebuilds TBLOMTASK from scratch and fills it according to strCusType. "Mem" and "NonMem"
    ''' choose the control set, and for "Mem" strmode chooses editable or read-only settings. The
    ''' DataSet changes in place; the function has no Return.
    ''' </summary>
    Public Function FntaskMember(ByVal ds As DataSet, Optional ByVal strCusType As String = "", Optional ByVal strmode As String = "") As DataSet
        'Purpose :  To handle the Enabling / Disabling of the Task.
        Dim strCusType1 As String
        Dim stract As Boolean
        Dim clncnt As DataColumnCollection
        Try
            stract = False
            ' DataTableCollection.Remove by name throws an ArgumentException when the table is
            ' absent, so the incoming DataSet must already contain TBLOMTASK.
            ds.Tables.Remove("TBLOMTASK")
            ds.Tables.Add("TBLOMTASK")

            Dim drowMem As DataRow

            ' One empty row is added before any column exists. FnTaskGroup with IsNewDataRow True
            ' writes at index Rows.Count: with this single row, the first control goes to row 1,
            ' so row 0 stays empty in every result.
            drowMem = ds.Tables("TBLOMTASK").NewRow
            ds.Tables("TBLOMTASK").Rows.Add(drowMem)

            clncnt = ds.Tables("TBLOMTASK").Columns
            With clncnt
                .Add("CTLID", System.Type.GetType("System.String"))
                .Add("ENABLE", System.Type.GetType("System.String"))
                .Add("VISIBLE", System.Type.GetType("System.String"))
                .Add("READONLY", System.Type.GetType("System.String"))
                .Add("ROWHIDE", System.Type.GetType("System.String"))
                .Add("CLEARCTL", System.Type.GetType("System.String"))
                .Add("FOCUSTOCTRL", System.Type.GetType("System.String"))
            End With

            strCusType1 = ""

            ' "Mem" maps to ShowMemDet and "NonMem" to HideMemDet. Any other value adds no control
            ' rows, leaving TBLOMTASK with its seven columns and the empty row only.
            If strCusType = "Mem" Then
                strCusType1 = "ShowMemDet"

            ElseIf strCusType = "NonMem" Then
                strCusType1 = "HideMemDet"

            Else
                strCusType1 = ""
            End If

            If strmode = "U" Then
                strmode = "ReadOnly"
            End If

            If strmode = "H" Then
                strmode = "ReadOnly"
            End If


            ' Six base controls are set first: enabled only when not ReadOnly, with LBLAcctID and
            ' CBOWhetherRepatriate read-only. When WhetherRepatriate in the first CUS_tShrAcctMst
            ' row is "Yes", six more controls are shown; otherwise their rows are hidden. That
            ' table must have a row here.
            If strCusType1 = "ShowMemDet" Then
                If strmode = "ReadOnly" Then
                    FnTaskGroup(ds, "TXTAltID", "n", "y", "n", "n", "n", , True)
                    FnTaskGroup(ds, "TXTPrdID", "n", "y", "n", "n", "n", , True)
                    FnTaskGroup(ds, "LBLAcctID", "n", "y", "y", "n", "n", , True)
                    FnTaskGroup(ds, "CBOWhetherRepatriate", "n", "y", "y", "n", "n", , True)
                    FnTaskGroup(ds, "CBOAcctCyID", "n", "y", "n", "n", "n", , True)
                    FnTaskGroup(ds, "CKLChargeId", "n", "y", "n", "n", "n", , True)
                    If ds.Tables("CUS_tShrAcctMst").Rows(0)("WhetherRepatriate") = "Yes" Then
                        FnTaskGroup(ds, "TXTPlaceOfLanding", "n", "y", "n", "n", "n", , True)
                        FnTaskGroup(ds, "TTDDtOfLandingIndia_TEXT", "n", "y", "n", "n", "n", , True)
                        FnTaskGroup(ds, "TTDDtOfLeaving_TEXT", "n", "y", "n", "n", "n", , True)
                        FnTaskGroup(ds, "TXTRepatriateCountry", "n", "y", "n", "n", "n", , True)
                        FnTaskGroup(ds, "TXTConstituent", "n", "y", "n", "n", "n", , True)
                        FnTaskGroup(ds, "TTFTXTConstituent", "n", "y", "n", "n", "n", , True)


                    Else
                        FnTaskGroup(ds, "TXTRepatriateCountry", "n", "n", "n", "y", "n", , True)
                        FnTaskGroup(ds, "TTDDtOfLeaving_TEXT", "n", "n", "n", "y", "n", , True)
                        FnTaskGroup(ds, "TTDDtOfLandingIndia_TEXT", "n", "n", "n", "y", "n", , True)
                        FnTaskGroup(ds, "TXTPlaceOfLanding", "n", "n", "n", "y", "n", , True)
                        FnTaskGroup(ds, "TXTConstituent", "n", "n", "n", "y", "n", , True)
                        FnTaskGroup(ds, "TTFTXTConstituent", "n", "n", "n", "y", "n", , True)
                    End If
                Else
                    FnTaskGroup(ds, "TXTAltID", "y", "y", "n", "n", "n", , True)
                    FnTaskGroup(ds, "TXTPrdID", "y", "y", "n", "n", "n", , True)
                    FnTaskGroup(ds, "LBLAcctID", "y", "y", "y", "n", "n", , True)
                    FnTaskGroup(ds, "CBOWhetherRepatriate", "y", "y", "y", "n", "n", , True)
                    FnTaskGroup(ds, "CBOAcctCyID", "y", "y", "n", "n", "n", , True)
                    FnTaskGroup(ds, "CKLChargeId", "y", "y", "n", "n", "n", , True)
                    If ds.Tables("CUS_tShrAcctMst").Rows(0)("WhetherRepatriate") = "Yes" Then
                        FnTaskGroup(ds, "TXTPlaceOfLanding", "y", "y", "n", "n", "n", , True)
                        FnTaskGroup(ds, "TTDDtOfLandingIndia_TEXT", "y", "y", "n", "n", "n", , True)
                        FnTaskGroup(ds, "TTDDtOfLeaving_TEXT", "y", "y", "n", "n", "n", , True)
                        FnTaskGroup(ds, "TXTRepatriateCountry", "y", "y", "n", "n", "n", , True)
                        FnTaskGroup(ds, "TXTConstituent", "y", "y", "n", "n", "n", , True)
                        FnTaskGroup(ds, "TTFTXTConstituent", "y", "y", "n", "n", "n", , True)
                    Else
                        FnTaskGroup(ds, "TXTRepatriateCountry", "y", "n", "n", "y", "n", , True)
                        FnTaskGroup(ds, "TTDDtOfLeaving_TEXT", "y", "n", "n", "y", "n", , True)
                        FnTaskGroup(ds, "TTDDtOfLandingIndia_TEXT", "y", "n", "n", "y", "n", , True)
                        FnTaskGroup(ds, "TXTPlaceOfLanding", "y", "n", "n", "y", "n", , True)
                        FnTaskGroup(ds, "TXTConstituent", "y", "n", "n", "y", "n", , True)
                        FnTaskGroup(ds, "TTFTXTConstituent", "y", "n", "n", "y", "n", , True)
                    End If
                End If

            ElseIf strCusType1 = "HideMemDet" Then
                ' For "NonMem", strmode plays no part. Eleven controls get enable "y" but are made
                ' invisible, with their rows hidden.
                FnTaskGroup(ds, "TXTAltID", "y", "n", "n", "y", "n", , True)
                FnTaskGroup(ds, "TXTPrdID", "y", "n", "n", "y", "n", , True)
                FnTaskGroup(ds, "LBLAcctID", "y", "n", "y", "y", "n", , True)
                FnTaskGroup(ds, "CBOWhetherRepatriate", "y", "n", "y", "y", "n", , True)
                FnTaskGroup(ds, "TXTRepatriateCountry", "y", "n", "n", "y", "n", , True)
                FnTaskGroup(ds, "TTDDtOfLeaving_TEXT", "y", "n", "n", "y", "n", , True)
                FnTaskGroup(ds, "TTDDtOfLandingIndia_TEXT", "y", "n", "n", "y", "n", , True)
                FnTaskGroup(ds, "TXTPlaceOfLanding", "y", "n", "n", "y", "n", , True)
                FnTaskGroup(ds, "CBOAcctCyID", "y", "n", "n", "y", "n", , True)
                FnTaskGroup(ds, "TXTConstituent", "y", "n", "n", "y", "n", , True)
                FnTaskGroup(ds, "CKLChargeId", "y", "n", "n", "y", "n", , True)


            End If

        Catch ex As Exception
            Throw
        End Try

    End Function

    Public Property ScrXmlSchema() As String
        Get
            Return _ScrXmlSchema
        End Get
        Set(ByVal Value As String)
            _ScrXmlSchema = Value
        End Set
    End Property


    Public Property ScrXmlCaption() As String
        Get
            Return _ScrXmlCaption
        End Get
        Set(ByVal Value As String)
            _ScrXmlCaption = Value
        End Set
    End Property

    ''' <summary>
    ''' Returns the next number for a purpose, taken from the Value column of the first row of the
    ''' generator's XML. A purpose with no current value is first initialized with a fixed set of
    ''' arguments, then read with the prefix and suffix. Later calls pass strlocation instead,
    ''' without prefix or suffix.
    ''' </summary>
    Public Function FnSeqNoGen(ByVal strUnqID As String, ByVal Purpose As String, ByVal strlocation As String, Optional ByVal strPrefx As String = "", Optional ByVal strSuffx As String = "") As String
        Try
            Dim strGetCurrval As String
            Dim strGetNextval As String
            With objseq
                strGetCurrval = .GetCurrentValue(strUnqID, Purpose, "")
                ' An empty current value triggers initialization, so the first number for a new
                ' purpose comes from the values set in InitializeSeqProperties.
                If strGetCurrval = "" Then
                    .InitializeSeqProperties(strUnqID, Purpose, 1, 1, "", "", 1, "", "", "", "", 0)
                    strGetNextval = .GetNextValue(strUnqID, Purpose, strPrefx, strSuffx, "")
                    Return objTDll.FnXMLToDS(strGetNextval, "").Tables(0).Rows(0).Item("Value")
                End If

                strGetNextval = .GetNextValue(strUnqID, Purpose, strlocation)
                Return objTDll.FnXMLToDS(strGetNextval, "").Tables(0).Rows(0).Item("Value")
            End With
        Catch ex As Exception
            Throw
        End Try

    End Function

    ''' <summary>
    ''' Writes one control's state into TBLOMTASK: CTLID; ENABLE, VISIBLE, READONLY, ROWHIDE and
    ''' CLEARCTL as single letters; and FOCUSTOCTRL as a control id. Callers pass strings such as
    ''' "y", which become their first character as Char. With IsNewDataRow False it overwrites the
    ''' last row. An empty table then gives index -1 and throws.
    ''' </summary>
    Public Function FnTaskGroup(ByRef dsTask As DataSet, ByVal CtlID As String, Optional ByVal yRnEnable As Char = Nothing, Optional ByVal yRnVisible As Char = Nothing, Optional ByVal yRnReadOnly As Char = Nothing, Optional ByVal yRnRowHide As Char = Nothing, Optional ByVal yRnClearCtl As Char = Nothing, Optional ByVal FocusToCtlID As String = Nothing, Optional ByVal IsNewDataRow As Boolean = False)
        Try
            Dim inti As Integer = dsTask.Tables("TBLOMTASK").Rows.Count - 1
            Dim drND As DataRow
            ' Example: with 3 rows, inti starts at 2. IsNewDataRow True raises it to 3, the test 3
            ' <= 3 holds, a row is appended and row 3 is written. Since inti equals Rows.Count at
            ' this point, the test passes on every call.
            If IsNewDataRow = True Then
                inti = inti + 1
                If dsTask.Tables("TBLOMTASK").Rows.Count <= inti Then
                    drND = dsTask.Tables("TBLOMTASK").NewRow
                    dsTask.Tables("TBLOMTASK").Rows.Add(drND)
                End If
            End If
            dsTask.Tables("TBLOMTASK").Rows(inti)("CTLID") = CtlID
            ' An omitted flag defaults to Nothing, which for Char is the zero character, so the
            ' test stores "" for omitted flags and the given letter otherwise. For FocusToCtlID,
            ' VB treats Nothing and "" as equal strings, so both store "".
            If yRnEnable <> Nothing Then dsTask.Tables("TBLOMTASK").Rows(inti)("ENABLE") = yRnEnable Else dsTask.Tables("TBLOMTASK").Rows(inti)("ENABLE") = ""
            If yRnVisible <> Nothing Then dsTask.Tables("TBLOMTASK").Rows(inti)("VISIBLE") = yRnVisible Else dsTask.Tables("TBLOMTASK").Rows(inti)("VISIBLE") = ""
            If yRnReadOnly <> Nothing Then dsTask.Tables("TBLOMTASK").Rows(inti)("READONLY") = yRnReadOnly Else dsTask.Tables("TBLOMTASK").Rows(inti)("READONLY") = ""
            If yRnRowHide <> Nothing Then dsTask.Tables("TBLOMTASK").Rows(inti)("ROWHIDE") = yRnRowHide Else dsTask.Tables("TBLOMTASK").Rows(inti)("ROWHIDE") = ""
            If yRnClearCtl <> Nothing Then dsTask.Tables("TBLOMTASK").Rows(inti)("CLEARCTL") = yRnClearCtl Else dsTask.Tables("TBLOMTASK").Rows(inti)("CLEARCTL") = ""
            If FocusToCtlID <> Nothing Then dsTask.Tables("TBLOMTASK").Rows(inti)("FOCUSTOCTRL") = FocusToCtlID Else dsTask.Tables("TBLOMTASK").Rows(inti)("FOCUSTOCTRL") = ""
        Catch ex As Exception
            Throw
        End Try
    End Function

    'Function for setting the Auto Number for the Transaction series corresponding to the Module
    Private Function FnSetAutoNum(ByVal strUnqID As String, ByVal strPurpose As String, ByVal strBranchID As String)
        Dim ds, dsval As New DataSet
        Dim strVal, strch As String
        Try

            With objseq
                ' Reads the next value for the given branch, then calls SetNextValue with it. The
                ' function returns Nothing when the reply has no table or no rows.
                ds = objTDll.FnXMLToDS(.GetNextValue(strUnqID, strPurpose, strBranchID), "")
                If ds.Tables.Count > 0 Then
                    If ds.Tables(0).Rows.Count > 0 Then
                        strVal = ds.Tables(0).Rows(0).Item("Value")
                        dsval = objTDll.FnXMLToDS(.SetNextValue(strUnqID, strVal, strPurpose, "", strBranchID), "")
                        ' If SetNextValue reports a change, its Value wins. For example, a next
                        ' value of 15 with Changed "1" and Value 16 returns 16, while Changed "0"
                        ' returns 15.
                        If dsval.Tables(0).Rows(0)("Changed") <> "0" Then strVal = dsval.Tables(0).Rows(0)("Value")
                        Return strVal
                    End If
                End If
            End With

        Catch ex As Exception
            Throw
        Finally
        End Try

    End Function

    'Function for Getting the Auto Number for the Transaction series corresponding to the Module
    Private Function FnGetAutoNum(ByVal strUnqID As String, ByVal strPurpose As String)
        Dim ds, dsval As New DataSet
        Dim strVal As String
        Try

            With objseq
                ' Reads the next value for strPurpose on the StrBrId branch and returns it without
                ' calling SetNextValue, unlike FnSetAutoNum. The reply must contain a table; with
                ' no rows, the function leaves the With block and returns Nothing.
                ds = objTDll.FnXMLToDS(.GetNextValue(strUnqID, strPurpose, StrBrId), "")
                If ds.Tables(0).Rows.Count > 0 Then
                    strVal = ds.Tables(0).Rows(0).Item("Value")
                    Return strVal
                End If
            End With

        Catch ex As Exception
            Throw
        Finally
        End Try

    End Function
    ''' <summary>
    ''' Adds approval and tracking columns to the ITEMDET table of an XML fragment according to
    ''' Oprtn, then returns the fragment in attribute format. NC, GC and A consult FnChkApprv for
    ''' the current menu. A "0" there sets APPROVE "Y" with LSTAPPRVDBY "Auto". CRTDBY and CRTDDT
    ''' are added for every operation.
    ''' </summary>
    Private Function FnAssignAddsToDS(ByVal Purp As String, ByVal KeyFldID As String, ByVal SubID As String, ByVal strAddsXml As String, ByVal AccessdDt As String, ByVal AccessdBy As String, ByVal Oprtn As String) As String
        Dim dsAdd As New DataSet
        Dim dtAdd As New DataTable
        Dim StrAddRetInt(2) As String
        Try

            dsAdd = objTDll.FnXMLToDS(strAddsXml, "")
            If Oprtn = "NC" Or Oprtn = "GC" Then
                StrAddRetInt = objuna.FnChkApprv(strUnqID, StrMnuId)
                ' Uses the strUnqID and StrMnuId fields rather than parameters, so the connection
                ' key and menu of the current request must already be set.
                If StrAddRetInt(0) = "0" Then
                    '.. System Generated values during Insert
                    FnAssignToDS(dsAdd, "LSTAPPRVDBY", "Auto", "ITEMDET")
                    FnAssignToDS(dsAdd, "LSTAPPRVDDT", AccessdDt, "ITEMDET")
                    FnAssignToDS(dsAdd, "APPROVE", "Y", "ITEMDET")
                    FnAssignToDS(dsAdd, "REJECT", "N", "ITEMDET")
                    FnAssignToDS(dsAdd, "SENDTOEDIT", "N", "ITEMDET")
                Else
                    ' FnAssignToDS writes nothing for "". On new columns, LSTAPPRVDBY, LSTAPPRVDDT
                    ' and REJECT stay DBNull; on existing columns, the values from strAddsXml
                    ' remain. Only APPROVE "N" and SENDTOEDIT "Y" are actually written here.
                    FnAssignToDS(dsAdd, "LSTAPPRVDBY", "", "ITEMDET")
                    FnAssignToDS(dsAdd, "LSTAPPRVDDT", "", "ITEMDET")
                    FnAssignToDS(dsAdd, "APPROVE", "N", "ITEMDET")
                    FnAssignToDS(dsAdd, "REJECT", "", "ITEMDET")
                    FnAssignToDS(dsAdd, "SENDTOEDIT", "Y", "ITEMDET")
                End If
                FnAssignToDS(dsAdd, "PURPOSE", Purp, "ITEMDET")
                FnAssignToDS(dsAdd, "ID", KeyFldID, "ITEMDET")
                FnAssignToDS(dsAdd, "SUBID", SubID, "ITEMDET")
            ElseIf Oprtn = "MC" Then '.. System Generated values during Modify
                ' The modify path adds only LSTMODBY and LSTMODDT; PURPOSE, ID and SUBID are not
                ' set on this path.
                FnAssignToDS(dsAdd, "LSTMODBY", AccessdBy, "ITEMDET")
                FnAssignToDS(dsAdd, "LSTMODDT", AccessdDt, "ITEMDET")
            ElseIf Oprtn = "A" Then
                StrAddRetInt = objuna.FnChkApprv(strUnqID, StrMnuId)
                If StrAddRetInt(0) = "0" Then
                    FnAssignToDS(dsAdd, "LSTAPPRVDBY", "Auto", "ITEMDET")
                    FnAssignToDS(dsAdd, "LSTAPPRVDDT", AccessdDt, "ITEMDET")
                    FnAssignToDS(dsAdd, "APPROVE", "Y", "ITEMDET")
                    FnAssignToDS(dsAdd, "REJECT", "N", "ITEMDET")
                    FnAssignToDS(dsAdd, "SENDTOEDIT", "N", "ITEMDET")
                Else
                    ' When FnChkApprv returns anything but "0", the approval flags are set, but
                    ' LSTAPPRVDBY and LSTAPPRVDDT stay as the fragment had them.
                    FnAssignToDS(dsAdd, "APPROVE", "Y", "ITEMDET")
                    FnAssignToDS(dsAdd, "REJECT", "N", "ITEMDET")
                    FnAssignToDS(dsAdd, "SENDTOEDIT", "N", "ITEMDET")
                End If
                FnAssignToDS(dsAdd, "PURPOSE", Purp, "ITEMDET")
                FnAssignToDS(dsAdd, "ID", KeyFldID, "ITEMDET")
                FnAssignToDS(dsAdd, "SUBID", SubID, "ITEMDET")
            End If
            ' Runs for every Oprtn, including MC and unknown tags. On columns that already exist,
            ' FnAssignToDS updates only the row at index inti.
            FnAssignToDS(dsAdd, "CRTDBY", AccessdBy, "ITEMDET")
            FnAssignToDS(dsAdd, "CRTDDT", AccessdDt, "ITEMDET")
            FnAssignAddsToDS = objTDll.FnXMLInAttrFrmt(dsAdd)
        Catch ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Sets a string column in one table, selected by name through TblNumber. Every call here
    ''' passes "ITEMDET"; the default "0" would select a table named 0. A missing column is created
    ''' and, when the value is not empty, filled in every row. An empty value writes nothing in
    ''' either case.
    ''' </summary>
    Private Function FnAssignToDS(ByRef DSet As DataSet, ByVal ItmName As String, ByVal ItmVal As String, Optional ByVal TblNumber As String = "0")
        Try
            Dim cnt As Integer
            If DSet.Tables(TblNumber).Columns.Contains(ItmName) = False Then
                DSet.Tables(TblNumber).Columns.Add(ItmName, System.Type.GetType("System.String"))
                For cnt = 0 To DSet.Tables(TblNumber).Rows.Count - 1
                    If ItmVal <> "" Then DSet.Tables(TblNumber).Rows(cnt).Item(ItmName) = ItmVal.ToString
                Next
            Else
                ' When the column already exists, only row inti (the class field, 0 by default) is
                ' written. For example, with three rows and inti 0, rows 1 and 2 keep their old
                ' values, whereas a new column gets the value in all three rows.
                If ItmVal <> "" Then DSet.Tables(TblNumber).Rows(inti).Item(ItmName) = ItmVal.ToString
            End If
        Catch ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Adds a string column and sets it on row 0 of the first table. There is no check for an
    ''' existing column, so a second call with the same name throws a DuplicateNameException, and an
    ''' empty table throws at Rows(0).
    ''' </summary>
    Private Function FnAssignToDSAdd(ByRef DSet As DataSet, ByVal ItmName As String, ByVal ItmVal As String)
        Try
            DSet.Tables(0).Columns.Add(ItmName, System.Type.GetType("System.String"))

            DSet.Tables(0).Rows(0).Item(ItmName) = ItmVal.ToString

        Catch ex As Exception
            Throw
        End Try
    End Function


    ''' <summary>
    ''' Adds the column when no existing ColumnName matches strItmName, then writes a non-empty
    ''' value to every row. Unlike FnAssignToDS, an existing column is updated in all rows, not only
    ''' row inti. StrTblNum goes to the name indexer, so it selects a table by name.
    ''' </summary>
    Private Function FnAssignToDSApp(ByRef DSet As DataSet, ByVal strItmName As String, ByVal strItmVal As String, Optional ByVal StrTblNum As String = "0")
        Dim blnColExists As Boolean = False
        Try
            Dim cnt As Integer

            For cnt = 0 To DSet.Tables(StrTblNum).Columns.Count - 1
                If DSet.Tables(StrTblNum).Columns(cnt).ColumnName = strItmName Then
                    blnColExists = True
                    Exit For
                End If
            Next
            If blnColExists = False Then DSet.Tables(StrTblNum).Columns.Add(strItmName, System.Type.GetType("System.String"))
            For cnt = 0 To DSet.Tables(StrTblNum).Rows.Count - 1
                If strItmVal <> "" Then DSet.Tables(StrTblNum).Rows(cnt).Item(strItmName) = strItmVal.ToString
            Next
        Catch ex As Exception
            Throw
        Finally

        End Try
    End Function

End Class
End Namespace
