' Serves a loan application master screen on the server: most public entry points parse the screen
' XML into DataSets and the shared ColnEntVar collection through FnAssgnEvToStr, open a connection
' keyed by strUnqID, and act on the operation tag to save, approve, reject, load, validate or
' delete the record and its pending-approval queue entry. FnAssgnEvToStr has to run first because
' it sets the class fields the other methods read. Results return as string arrays with a status
' in element 0 and, in element 1, the rebuilt screen XML with messages appended. Control states
' travel back as TBLOMTASK rows built by FntaskMember, Fntask and FnTaskGroup.
Imports System.Xml
Imports TTDataAccess.FRW.TTDataAccess
Namespace OM_INTACCTS
Partial Public Class OM_LoanAppMaster

    ''' <summary>
    ''' Event-entry values parsed from the incoming XML by FuncGetXMLString and read back by key,
    ''' such as "evUsrId" or "evBusnsDt", through FnRtnEntColValue. Because it is a class field,
    ''' each entry point refills it from its own XML before reading it.
    ''' </summary>
    Private ColnEntVar() As Collection
    ''' <summary>
    ''' Supplies the connection string that FnAssgnEvToStr stores in strconn for every later
    ''' FuncCreateConnection call.
    ''' </summary>
    Dim objBbkConfig As New WELNONOFRW.FRW.CBS_Config.CBS_Config '' Modified on 21-Feb-2011
    Dim objBL As New WELNONO.INTACCTS.BL.BL_LoanAppMaster
    ''' <summary>
    ''' objUnAuth and objuna are separate instances of the same pending-approval helper. The modify
    ''' and "U" load paths call objUnAuth. Insert, reject, delete and the FnChkApprv checks use
    ''' objuna, and approval creates its own local instance.
    ''' </summary>
    Private objUnAuth As New WELNONOFRW.FRW.TTUnAuthorized.TTUnAuthorized
    Dim objdraft As New WELNONOFRW.FRW.TTDraft.DAL_Draft
    ''' <summary>
    ''' objDAL serves the insert, modify, approval and modify-load calls. objadd, a second instance
    ''' of the same class, is used only for the record read in the "V" branch of FnFetchFrmDB.
    ''' </summary>
    Dim objDAL As New WELNONO.DAL_INTACCTS.DAL_LoanAppMaster
    Private ObjWELNONO As New WELNONO.DAL_WELNONO.clsWELNONO
    ''' <summary>
    ''' objTDll, objTheDll and objTTDepr are three instances of the same string helper. Each of them
    ''' either converts between DataSets and XML or reads message text by code in the language held
    ''' in strlang.
    ''' </summary>
    Private objTDll As New WELNONOFRW.FRW.TTDeveloper.StrManip
    Private objTheDll As New WELNONOFRW.FRW.TTDeveloper.StrManip
    Private objWELNONOGEN As New WELNONO.WELNONOGEN.clsWELNONOGEN
    Private objXMLMsg As New WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage
    ''' <summary>
    ''' Connection and transaction registry keyed by strUnqID. The create, begin, commit, rollback
    ''' and close calls all name the connection by that key, so every call made for one request must
    ''' use the same strUnqID.
    ''' </summary>
    Private objtxn As New DAComCon
    Private objsys As New WELNONO.DAL_WELNONO.clsWELNONO
    ''' <summary>
    ''' Sequence source behind FnSeqNoGen, FnSetAutoNum and FnGetAutoNum. Its replies are XML with
    ''' the number in a "Value" column.
    ''' </summary>
    Private objseq As New WELNONOFRW.FRW.TTSeqCreator.DAComCon_SeqCreator
    Private objuna As New WELNONOFRW.FRW.TTUnAuthorized.TTUnAuthorized
    Private objBSGen As New WELNONO.WELNONOGEN.clsWELNONOGEN
    Private objadd As New WELNONO.DAL_INTACCTS.DAL_LoanAppMaster
    Private objTTDepr As New WELNONOFRW.FRW.TTDeveloper.StrManip

    Private _ParentMnuId As String
    Private _ScrXmlSchema As String
    Private _ParentXML As String
    Private strScrChangXML As String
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
    ''' <summary>
    ''' Commit flag read at the end of FnSetToDB and FnDeleteFrmDB: "-1" leads to a commit and any
    ''' other value to a rollback. Both methods reset it to "-1" at the start.
    ''' </summary>
    Dim StrCommitFld As String
    Dim stradd As String
    Dim strCrtdDtTime As String
    Dim strerrmsg As String
    Dim strlang As String
    Dim strTblName As String
    ''' <summary>
    ''' Operation tag taken from "evOprtnTag". FnSetToDB branches on "NC" or "GC", "MC", "R" and
    ''' "A". FnFetchFrmDB branches on "M", "N", "U" and "V". With another tag, FnSetToDB reaches its
    ''' end without a Return and yields Nothing. FnFetchFrmDB instead returns the rebuilt XML with
    ''' element 0 unset.
    ''' </summary>
    Dim strOPRTN As String
    ''' <summary>
    ''' Per-request key built in FnAssgnEvToStr from user, menu and timestamp. It names the
    ''' connection in objtxn and is passed to every DAL and queue call.
    ''' </summary>
    Dim strUnqID As String
    ''' <summary>
    ''' Record key used by the pending-approval queue. It is the SI_No of the first table in
    ''' FnSetToDB and FnFetchFrmDB, and "BrId|CusID" in FnDeleteFrmDB.
    ''' </summary>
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
    Dim strTxnFlag As String
    Dim strScrID As String
    Dim strTxnFlg As String

    Dim tranmode1 As Boolean
    Dim tranmode2 As Boolean

    Dim XMLSchema As String
    ''' <summary>
    ''' Main working DataSet. It holds the screen tables, such as CRT_tLoanAPPMaster, TBLCONTROL and
    ''' TBLOMTASK, parsed from the request, is edited in place, and is serialized into element 1 of
    ''' most return arrays. As a field, it keeps its contents between calls on the same instance.
    ''' </summary>
    Dim dsRtn As New DataSet
    Dim dsBy As New DataSet
    ''' <summary>
    ''' Second parse of the same request. FnSetToDB serializes it as the payload queued for
    ''' approval, and FnDeleteFrmDB reads its keys from it.
    ''' </summary>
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
    ''' Result arrays declared with upper bound 2, so each has three elements. By convention,
    ''' element 0 carries the status code and element 1 the screen XML.
    ''' </summary>
    Dim StrRet(2), StrUnRet(2), StrAddRet(2) As String
    Dim StrRetLcl(2), strChargeID(2), Ret(2), RetDesc(2) As String
    Dim strLclRet(2), strAppRet(2) As String

    Dim StrSelChkLstItems() As String
    Dim inti As Integer
    Dim IntVald As Integer
    '' //Product master
    Dim strScrMVal As String
    Dim stropbrid As String
    Dim strScripCode As String
    Dim strScripName As String

    ''' <summary>
    ''' Prepares the screen for first display without opening a connection. It parses the request,
    ''' copies the business date from "evBusnsDt" into TBLCONTROL.HddnBusdt, and returns status "-1"
    ''' with the rebuilt XML. TBLCONTROL must exist with at least one row, or the access to row 0
    ''' throws.
    ''' </summary>
    Public Function FnInitPage(ByVal strXml As String, Optional AllowOverride As Boolean = False) As String()
        Try

            Dim dsrtnval As New DataSet

            Dim strrtn(2) As String
            dsrtnval.DataSetName = "DETAIL"

            ' Runs before the second parse because it sets the shared fields and ColnEntVar that
            ' FnRtnEntColValue reads below.
            FnAssgnEvToStr(strXml, ColnEntVar, dsRtn)
            objXMLMsg.FuncGetXMLString(strXml, ColnEntVar, dsRtn, strerrmsg, _ScrXmlSchema)

            dsRtn.Tables("TBLCONTROL").Rows(0)("HddnBusdt") = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evBusnsDt")
            StrOprBrId = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evBrId")
            ' "-1" is the status this class's entry points return on success.
            strrtn(0) = "-1"
            strrtn(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg)
            Return strrtn
        Catch ex As Exception
            Throw
        End Try
    End Function
#Region "Properties"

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

#End Region


    ''' <summary>
    ''' Parses the request XML into DS and ColnEntVar, then copies the event values the other
    ''' methods rely on into class fields: connection string, menu, user, timestamp, language,
    ''' operation tag, branch and screen. Every caller passes ColnEntVar as Coln, and the body fills
    ''' the field directly. Callers use it only for these side effects on shared state.
    ''' </summary>
    Private Function FnAssgnEvToStr(ByVal strXML As String, ByRef Coln() As Collection, ByRef DS As DataSet)
        '--------------------------------------------------------------------------------------
        'Function Name     : FnAssignEvToStr
        'Purpose           : Assigns the EventEntry value to variables
        '---------------------------------------------------------------------------------------
        Try

            objXMLMsg.FuncGetXMLString(strXML, ColnEntVar, DS, strerrmsg, _ScrXmlSchema)
            ' Read here so the entry point that follows can open its connection with strconn.
            strconn = objBbkConfig.GetCnStr

            StrMnuId = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evMnuId")
            strCrtdBy = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evUsrId")
            strCrtdDtTime = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evDateTime")
            strlang = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evUsrBrwLang")
            strOPRTN = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evOprtnTag")
            StrOprBrId = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evBrId")
            strScrID = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evScrId")


            ' Example: user "U1", menu "M9" and timestamp "A B" give "U1M9A B", which the Replace
            ' below turns into "U1M9AB". Two requests from the same user and menu that carry the
            ' same timestamp therefore produce the same key.
            strUnqID = strCrtdBy & StrMnuId & strCrtdDtTime
            strUnqID = Replace(strUnqID, " ", "")

        Catch ex As System.Exception
            Throw
        End Try


    End Function

    ''' <summary>
    ''' Saves the screen for the tags "NC"/"GC" (insert), "MC" (modify), "R" (reject) and "A"
    ''' (approve). The master data comes from dsRtn and the queued copy from ds. Each branch appends
    ''' a message to strerrmsg and returns an array whose element 0 is the status and element 1 the
    ''' rebuilt XML. The Finally then commits or rolls back by StrCommitFld and closes the
    ''' connection.
    ''' </summary>
    Public Function FnSetToDB(ByVal strXml As String, ByVal AllowOverride As String) As String()
        Dim strprdid1 As String
        Dim strparam2 As String
        Dim dsIns As New DataSet
        Dim strlocalid As String
        Dim strChkAutoAppr As String
        Dim dsBrnch As New DataSet
        Dim DsSub As New DataSet
        Dim DsQurCkLst As New DataSet
        Dim DsDoscCklst As New DataSet
        Dim dsImg As New DataSet
        Dim dsImpmemadd As New DataSet
        Dim strperadd, strcurradd, strCrtdDt As String
        Dim dsMemadd As New DataSet
        Dim DscOpt As New DataSet
        Dim dsPrdShm As New DataSet
        Dim dsNomnee As New DataSet
        Dim dsPaySt As New DataSet
        Dim strInvest As String
        Dim strCurrCode As String
        Dim intAdd As Integer
        Dim strdt As String
        Dim strT, strMaxval As String
        Dim DsPrdPag As New DataSet
        Dim dsPrdnom As New DataSet
        Dim DsPrdSett As New DataSet
        Dim DsPrdChg As New DataSet
        Dim dsPrdDes As New DataSet
        Dim intSetDt As Integer
        Dim strPayDesc, strPayID As String
        Dim strAmtRes As String
        Dim StrPrdDsc As String
        Dim StrAcctDesc As String
        Dim strApp As String
        Dim StrSmMode As String
        Dim dsset As New DataSet
        Dim strret3 As String
        Dim strsrl, strEntityNum, strcurrentdate As String
        Dim strmsg As String, strTxn As String
        Dim DsImgDet As New DataSet
        Dim strEvent As String
        Dim DsChrgAmt As New DataSet
        Dim DsWrit As New DataSet
        Dim strCusDet(2), strcustomerid, strcustAcctid, strCusAcctName As String

        Dim DsIDIns As New DataSet
        Dim dsID As New DataSet
        Dim objXldTemp As New DataSet
        Dim DsSubID As New DataSet
        Dim DsSrc As New DataSet

        Dim dsMultiple As New DataSet
        Dim dsMulti As New DataSet

        Dim strErr As String
        Dim strprdid As String
        Dim strIndicator As String
        Dim DsDet As New DataSet
        Dim strEntity As String
        Dim DsChrgTmp As New DataSet
        Dim dsCharge As New DataSet

        Dim strAge() As String
        Dim strAcctRule As String
        Dim dsaccno As New DataSet

        Dim strparam As String
        Dim TmpAddRet() As String

        Dim IntVld As Integer
        Dim strv As String
        Dim Err As String
        Dim dsPrd As DataSet = New DataSet
        Dim DsdmlAcct As New DataSet
        Dim strctrlMClickEvnt As String
        Dim dsDetMclick As New DataSet
        Dim StrArr() As String
        Dim dsTermDep As New DataSet
        Dim dsesusu As New DataSet
        Dim strmasterData As String
        Dim strmasterkey As String
        Dim StrAddlMode As String
        Dim dsaddref As New DataSet
        Dim strParameter1 As String
        Dim strmbrID As String
        Dim strCusType As String
        Dim dsPrfl As New DataSet
        Dim DsSMCA As New DataSet
        Dim strtranDt As String
        Dim NewstrTranDt As String
        Dim strFnTime As String
        Dim strToDt As String

        Dim strStnTime As String
        Dim strscrDt As String
        Dim StrCustID As String
        Dim strBused As String
        Dim dsE As New DataSet

        Dim strChargeID() As String
        Dim StrAttr As String
        Dim TmpRet() As String
        Dim strLastOpr As String
        Dim stroprbrID As String
        Dim strSchemeSize As String
        Dim str, strContrSize As String
        Dim dsStatus As New DataSet
        Dim strhidfieldvalues As String
        Dim hidstrrelationnum, strwhich As String
        Dim dsreld As New DataSet
        Dim dsFamID As New DataSet
        Dim dsPrdID As New DataSet
        Dim dsvalid As New DataSet
        Dim strAccNo As String
        Dim AddRet() As String
        Dim strScrnID As String
        Dim strLogUsrId As String
        Dim strLogDt As String

        Try

            ReDim TmpRet(2)
            Dim StrDR() As DataRow
            Dim DRNEW() As DataRow

            Dim dtMandatoryFields As DataTable
            Dim dtLength As DataTable, drMandatoryRow As DataRow()
            Dim dtType As DataTable

            Dim intMand As Integer

            dsPrfl = New DataSet
            DsSMCA = New DataSet

            DsSrc = New DataSet
            objXldTemp = New DataSet
            strMaxval = ("0")
            ' Set before any work, so the Finally commits unless the Catch below changes it.
            StrCommitFld = "-1"
            ' Parses into ds, which becomes the queued payload once serialized. The call after it
            ' parses the same XML again into dsRtn, which holds the master data and the response.
            FnAssgnEvToStr(strXml, ColnEntVar, ds)

            objXMLMsg.FuncGetXMLString(strXml, ColnEntVar, dsRtn, strerrmsg, _ScrXmlSchema)
            strScrnID = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evScrId")
            stroprbrID = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evBrID")
            strCrtdDt = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evLogDt")
            strLogUsrId = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evUsrId")
            strLogDt = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evLogDt")

            ' Both keys come from SI_No: strScrMnVal from whichever table is first in dsRtn, the
            ' others from CRT_tLoanAPPMaster by name. Each lookup needs row 0 with an SI_No
            ' column, and a missing table or column throws here, before any connection is created.
            strScrMnVal = dsRtn.Tables(0).Rows(0).Item("SI_No")
            strsrl = dsRtn.Tables("CRT_tLoanAPPMaster").Rows(0).Item("SI_No")

            strTblName = dsRtn.Tables(0).TableName
            StrDispFld = dsRtn.Tables("CRT_tLoanAPPMaster").Rows(0).Item("SI_No")

            ' strXml is replaced by the serialized ds. This is the copy FnInsertUnAuth stores in
            ' the pending queue on insert.
            strXml = objTDll.FnDSToXML(ds)

            ' Registers the connection under strUnqID. Every commit, rollback and close in this
            ' method names it by that key.
            tranmode1 = objtxn.FuncCreateConnection(strUnqID, strconn)

            'insert 

            If strOPRTN = "NC" Or strOPRTN = "GC" Then

                strmasterData = objTDll.FnDSToXML(dsRtn)
                strLclRet = objDAL.FunCRT_sLoanAPPMaster(strmasterData, strUnqID) '' To insert master and history data
                ' The entry is queued only once the master insert is done ("-1"), so a failure
                ' of either insert decides the rollback below.
                If strLclRet(0) = "-1" Then strLclRet = objuna.FnInsertUnAuth(strUnqID, strScrnID, strScrMnVal, stroprbrID, "", strCrtdBy, strCrtdDt, strXml)
                If strLclRet(0) = "-1" Then
                    ' Element 0 is "-1" with P006 on success and "0" with E001 on failure.
                    StrRet(0) = "-1"
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P020", "Process", objTDll.FNReadResource("P006", strlang, "MSG"), "")
                    objtxn.FuncCommitTransaction(strUnqID)
                Else
                    StrRet(0) = "0"
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "E001", "Error", objTDll.FNReadResource("E001", strlang, "MSG"), "")  '''Append Error Message
                    objtxn.FuncRollbackTransaction(strUnqID)
                End If
                ' Element 1 carries the rebuilt screen XML with whichever message the branch above
                ' appended.
                StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg)
                Return StrRet

            ElseIf strOPRTN = "MC" Then

                ' Modify: the edited master row is serialized from dsRtn and passed to the DAL,
                ' and StrRet takes its result array.
                strmasterData = objTDll.FnDSToXML(dsRtn)

                StrRet = objDAL.FuncCRT_smodLoanAPPMaster(strmasterData, strUnqID)

                ' Looks up the pending queue entry for this screen, record key and branch. Only
                ' when it is found ("-1") is it overwritten with the edited master data, so the
                ' entry awaiting approval matches the latest edit. When none is found, the queue
                ' is left as it was.
                strLclRet = objUnAuth.FnFetchFrmUnAuth(strUnqID, strScrnID, strScrMnVal, StrOprBrId)

                If strLclRet(0) = "-1" Then
                    strLclRet = objUnAuth.FnUpdateUnAuth(strUnqID, StrMnuId, strScrMnVal, stroprbrID, StrDispFld, strmasterData, strCrtdBy, strCrtdDt)
                End If
                If StrRet(0) = "-1" Then
                    strMsgID = "E001"
                    StrRet(0) = "0"
                Else
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P001", "PROCESS", objTheDll.FNReadResource("P001", strlang, "MSG"), "")
                    StrRet(0) = "-1"
                End If
                StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg)
                Return StrRet

                'Reject
            ElseIf strOPRTN = "R" Then
                ' Reject branch. It takes the same steps as the public FnReject below, but works
                ' on the data parsed in this call.
                Dim strrajectXml, strParam1, strhstry, strIsHstry, strRejSlNo As String
                Dim strRejRet() As String
                strParam1 = "y" : strhstry = "y"
                strRejSlNo = dsRtn.Tables("CRT_tLoanAPPMaster").Rows(0).Item("SI_No")
                'To remove lock live data

                strIsHstry = FnIsHistory(strUnqID, StrMnuId, StrMnuId)
                ' Two queue calls with different argument lists. The first takes menu, record key
                ' and branch; the second takes the rebuilt screen XML and the two "y" flags.
                ' strRejRet is overwritten, so only the second call's status decides between
                ' commit and rollback.
                strRejRet = objuna.FnReject(strUnqID, StrMnuId, strRejSlNo, StrOprBrId)
                strRejRet = objuna.FnReject(strUnqID, objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg), strParam1, strhstry)
                If strRejRet(0) = "-1" Then
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P004", "Process", objTDll.FNReadResource("P004", strlang, "MSG"), "")
                    objtxn.FuncCommitTransaction(strUnqID)
                Else
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "E002", "Process", objTDll.FNReadResource("E002", strlang, "MSG"), "")
                    objtxn.FuncRollbackTransaction(strUnqID)
                End If
                ' Element 1 of the reject result is replaced with the screen XML, while element 0
                ' keeps the queue's status.
                strRejRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg)
                Return strRejRet

                'Approval
            ElseIf strOPRTN = "A" Then

                ' Snapshot of the screen data taken before approval. It is handed to
                ' FnApproveEduAid once the queue has approved the entry.
                Dim ApprovedDataToRestore As String

                ApprovedDataToRestore = objTDll.FnDSToXML(dsRtn)

                ' This branch creates its own queue helper and string helper instead of using the
                ' class fields.
                Dim objunauth As New WELNONOFRW.FRW.TTUnAuthorized.TTUnAuthorized
                Dim strApprvStatus As DataSet = New DataSet
                Dim objstrmanip As New WELNONOFRW.FRW.TTDeveloper.StrManip
                ' FnApprove reports its outcome in element 0. "1" goes on to apply the data. "2",
                ' "3", "4" and "5" select the message codes P014, P007, V040 and P008 below.
                strArr = objunauth.FnApprove(strUnqID, StrMnuId, strScrMnVal, StrOprBrId, strLogUsrId, strLogDt) ''strScrMnVal
                If strArr(0) = "1" Then

                    strLclRet = objDAL.FnApproveEduAid(strUnqID, StrDispFld, ApprovedDataToRestore)

                    If strLclRet(0) = "-1" Then
                        StrRet(0) = "0"
                        strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "E001", "Error", objTDll.FNReadResource("E001", strlang, "MSG"), "")
                        objtxn.FuncRollbackTransaction(strUnqID)

                    Else
                        StrRet(0) = "-1"
                        strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P003", "Process", objTDll.FNReadResource("P003", strlang, "MSG"), "")
                        objtxn.FuncCommitTransaction(strUnqID)
                    End If
                Else
                    If strArr(0) = "2" Then
                        Err = "P014"
                    ElseIf strArr(0) = "3" Then
                        Err = "P007"
                    ElseIf strArr(0) = "4" Then
                        Err = "V040"
                    ElseIf strArr(0) = "5" Then
                        Err = "P008"
                    End If
                End If
                ' A Nothing string equals "" in VB. So when FnApprove returns "1" or an unlisted
                ' code, Err stays Nothing and this block is skipped.
                If Err <> "" Then
                    StrRet(0) = "0"
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, Err, "Process", objstrmanip.FNReadResource(Err, strlang, "MSG"), "")
                End If
                StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg)
                Return StrRet
            End If
        Catch ex As System.Exception
            ' Marks the failure so the Finally rolls back, then rethrows the original exception.
            StrCommitFld = "0"
            Throw
        Finally
            ' Runs after every branch, including those that already committed or rolled back.
            ' StrCommitFld is set to "-1" at the start and changed only by an exception, so this
            ' takes the commit path unless an exception was thrown. The connection for strUnqID
            ' is closed in every case.
            If StrCommitFld = "-1" Then
                objtxn.FuncCommitTransaction(strUnqID)
            Else
                objtxn.FuncRollbackTransaction(strUnqID)
            End If
            objtxn.FuncCloseConnection(strUnqID)
        End Try
    End Function
    ''' <summary>
    ''' Rejects the pending entry using only state left by an earlier call on this instance. It
    ''' parses no XML and opens no connection, so dsRtn, strUnqID, StrMnuId, StrOprBrId and strlang
    ''' must already be set, and a connection under strUnqID must be open for the commit or
    ''' rollback. Element 0 of the result is the second queue call's status.
    ''' </summary>
    Public Function FnReject() As String()
        Dim strrajectXml, strParam1, strhstry, strIsHstry, strRejSlNo As String
        Dim strRejRet() As String
        Dim strTxnFlg As String
        strRejSlNo = dsRtn.Tables("CRT_tLoanAPPMaster").Rows(0).Item("SI_No")

        'To remove lock live data

        strIsHstry = FnIsHistory(strUnqID, StrMnuId, StrMnuId)
        strRejRet = objuna.FnReject(strUnqID, StrMnuId, strRejSlNo, StrOprBrId)
        ' The "y" flags are assigned after the first queue call because only the second call takes
        ' them.
        strParam1 = "y" : strhstry = "y"
        strRejRet = objuna.FnReject(strUnqID, objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg), strParam1, strhstry)
        If strRejRet(0) = "-1" Then
            strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P004", "PROCESS", objTTDepr.FNReadResource("P004", strlang, "MSG"), "")
            objtxn.FuncCommitTransaction(strUnqID)
        Else
            strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "E002", "Error", objTTDepr.FNReadResource("E002", strlang, "MSG"), "")
            objtxn.FuncRollbackTransaction(strUnqID)
        End If

        strRejRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg)
        Return strRejRet
    End Function

    ''' <summary>
    ''' Copies keys from the first rows of ds into fields: CUS_tCusMst.BrID into the shared StrBrId,
    ''' and CUS_tShrAcctMst.PrdID into the shared strPrdId. When the caller's strLclRet(0) is "0",
    ''' its message XML becomes strerrmsg. Both tables need a row, or the lookup throws.
    ''' </summary>
    Public Function FnChkChildApproval(ByVal strUnqID As String, ByVal ds As DataSet, ByRef strLclRet() As String) As String()
        Dim dsErr As DataSet
        Dim inti As Integer, IntVld As Integer
        Dim strbusndt As String
        Dim strAcctId As String
        Dim AddRet1() As String, strv As String
        Dim ValMsg As String
        Try
            ReDim AddRet1(2)
            strbusndt = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evBusnsDt")
            StrBrId = ds.Tables("CUS_tCusMst").Rows(0).Item("BrID")
            strPrdId = ds.Tables("CUS_tShrAcctMst").Rows(0).Item("PrdID")
            strAcctId = ds.Tables("CUS_tShrAcctMst").Rows(0).Item("AcctID")
            If strLclRet(0) = "0" Then
                strerrmsg = strLclRet(1)
            End If

            dsErr = New DataSet
            If AddRet1(0) = "0" Then
                dsErr = objTDll.FnXMLToDS(AddRet1(1))
                ' For each error row, the text for ERRORNO is read in strlang, the row's VALUE
                ' fills its parameters, and the message is appended under ERRORNO. strLclRet(1)
                ' thus ends up holding every message in row order.
                For IntVld = 0 To dsErr.Tables(0).Rows.Count - 1
                    strLclRet(0) = AddRet1(0)
                    strerrmsg1 = objTDll.FNReadResource(dsErr.Tables(0).Rows(IntVld).Item("ERRORNO"), strlang, "MSG")
                    ValMsg = objXMLMsg.FnAssgnMsgParam(dsErr.Tables(0).Rows(IntVld).Item("VALUE"), strerrmsg1)
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, dsErr.Tables(0).Rows(IntVld).Item("ERRORNO"), "ERROR", ValMsg, "")
                    strLclRet(1) = strerrmsg
                Next
            End If

        Catch ex As System.Exception
            Throw
        End Try
    End Function

    '*****Loading loan application data from DB


    Public Function FnFetchFrmDB(ByVal strXml As String, ByVal AllowOverride As Boolean) As String()
        Dim decCurBal As Decimal, decAvlBal As Decimal
        Dim StrPrdLnkd As String
        Dim StrSchmDesc As String
        Dim strDes() As String
        Dim strCustID As String

        Dim dsTxt As DataSet
        Dim strMinBal As String
        Dim strprdid As String
        Dim strprdtype As String
        Dim StrMsgDesc As String
        Dim strslno As String

        Dim dscustype As New DataSet
        Dim dsPrdTyp As New DataSet
        Dim strrtn() As String
        Dim dsInst As New DataSet
        Dim strcrtdby As String
        Dim strBrCode As String
        Dim decIntAmt As Decimal
        Dim decCurAmt As Decimal

        Dim strRefMnuTrnNo As String


        ' Loads or prepares screen data by tag. "M" reads the saved record, "N" numbers a new one,
        ' "U" restores the pending-approval copy, and "V" validates the key and reads the record.
        ' It opens a connection but no transaction, and the Finally closes that connection even
        ' after the early Returns in "V".
        Try
            'Create Node

            ReDim strrtn(2)

            FnAssgnEvToStr(strXml, ColnEntVar, ds)
            objXMLMsg.FuncGetXMLString(strXml, ColnEntVar, dsRtn, strerrmsg, _ScrXmlSchema)


            strScrMnVal = dsRtn.Tables(0).Rows(0).Item("SI_No")
            Dim strSrlNum As String = dsRtn.Tables("CRT_tLoanAPPMaster").Rows(0).Item("SI_No")

            strTblName = dsRtn.Tables(0).TableName
            StrDispFld = dsRtn.Tables("CRT_tLoanAPPMaster").Rows(0).Item("SI_No")





            ' The connection is registered under strUnqID for the DAL and queue calls below.
            tranmode1 = objtxn.FuncCreateConnection(strUnqID, strconn)


            '********Process for modify button click *********
            If strOPRTN = "M" Then
                objBL.ScrXmlSchema = _ScrXmlSchema
                'Product master


                strrtn = objDAL.FuncCRT_sModViewLoanAPPMaster(strUnqID, strSrlNum, AllowOverride)
                ' The modify-load reply XML carries the record in a table named "table". Row 0
                ' must exist, or the copy below throws.
                dsAdd = New DataSet

                dsAdd = objTDll.FnXMLToDS(strrtn(1))
                ' Copies each saved column of row 0 into the screen row by identical name,
                ' including spellings such as "Pupose_Of_Loan". A column added to the screen needs
                ' a line here and one in the matching list of the "V" branch.
                dsRtn.Tables("CRT_tLoanAPPMaster").Rows(0).Item("SI_No") = dsAdd.Tables("table").Rows(0).Item("SI_No")
                dsRtn.Tables("CRT_tLoanAPPMaster").Rows(0).Item("Date_Of_Receipt") = dsAdd.Tables("table").Rows(0).Item("Date_Of_Receipt")
                dsRtn.Tables("CRT_tLoanAPPMaster").Rows(0).Item("Branch_ID") = dsAdd.Tables("table").Rows(0).Item("Branch_ID")
                dsRtn.Tables("CRT_tLoanAPPMaster").Rows(0).Item("Product_ID") = dsAdd.Tables("table").Rows(0).Item("Product_ID")
                dsRtn.Tables("CRT_tLoanAPPMaster").Rows(0).Item("Customer_ID") = dsAdd.Tables("table").Rows(0).Item("Customer_ID")
                dsRtn.Tables("CRT_tLoanAPPMaster").Rows(0).Item("Member_No") = dsAdd.Tables("table").Rows(0).Item("Member_No")
                dsRtn.Tables("CRT_tLoanAPPMaster").Rows(0).Item("Address") = dsAdd.Tables("table").Rows(0).Item("Address")
                dsRtn.Tables("CRT_tLoanAPPMaster").Rows(0).Item("Pupose_Of_Loan") = dsAdd.Tables("table").Rows(0).Item("Pupose_Of_Loan")
                dsRtn.Tables("CRT_tLoanAPPMaster").Rows(0).Item("Sector_Code_No") = dsAdd.Tables("table").Rows(0).Item("Sector_Code_No")
                dsRtn.Tables("CRT_tLoanAPPMaster").Rows(0).Item("AMOUNT_Applied") = dsAdd.Tables("table").Rows(0).Item("AMOUNT_Applied")
                dsRtn.Tables("CRT_tLoanAPPMaster").Rows(0).Item("AMOUNT_Recommended") = dsAdd.Tables("table").Rows(0).Item("AMOUNT_Recommended")
                dsRtn.Tables("CRT_tLoanAPPMaster").Rows(0).Item("Query_Raised") = dsAdd.Tables("table").Rows(0).Item("Query_Raised")
                dsRtn.Tables("CRT_tLoanAPPMaster").Rows(0).Item("Dat_Of_Query_Raised") = dsAdd.Tables("table").Rows(0).Item("Dat_Of_Query_Raised")
                dsRtn.Tables("CRT_tLoanAPPMaster").Rows(0).Item("Reply_Received") = dsAdd.Tables("table").Rows(0).Item("Reply_Received")
                dsRtn.Tables("CRT_tLoanAPPMaster").Rows(0).Item("Dat_Of_Reply_Received") = dsAdd.Tables("table").Rows(0).Item("Dat_Of_Reply_Received")
                dsRtn.Tables("CRT_tLoanAPPMaster").Rows(0).Item("Amount_Sanctioned") = dsAdd.Tables("table").Rows(0).Item("Amount_Sanctioned")
                dsRtn.Tables("CRT_tLoanAPPMaster").Rows(0).Item("Dat_Of_Sanction") = dsAdd.Tables("table").Rows(0).Item("Dat_Of_Sanction")
                dsRtn.Tables("CRT_tLoanAPPMaster").Rows(0).Item("Sanction_Authority") = dsAdd.Tables("table").Rows(0).Item("Sanction_Authority")
                dsRtn.Tables("CRT_tLoanAPPMaster").Rows(0).Item("EMP_No") = dsAdd.Tables("table").Rows(0).Item("EMP_No")
                dsRtn.Tables("CRT_tLoanAPPMaster").Rows(0).Item("EMP_Name") = dsAdd.Tables("table").Rows(0).Item("EMP_Name")
                dsRtn.Tables("CRT_tLoanAPPMaster").Rows(0).Item("Dat_Of_Despatch") = dsAdd.Tables("table").Rows(0).Item("Dat_Of_Despatch")
                dsRtn.Tables("CRT_tLoanAPPMaster").Rows(0).Item("LoanAccNo") = dsAdd.Tables("table").Rows(0).Item("LoanAccNo")
                dsRtn.Tables("CRT_tLoanAPPMaster").Rows(0).Item("BCSReceivedOn") = dsAdd.Tables("table").Rows(0).Item("BCSReceivedOn")
                dsRtn.Tables("CRT_tLoanAPPMaster").Rows(0).Item("EUCReceivedOn") = dsAdd.Tables("table").Rows(0).Item("EUCReceivedOn")
                dsRtn.Tables("CRT_tLoanAPPMaster").Rows(0).Item("Dat_Of_RemainderBCS") = dsAdd.Tables("table").Rows(0).Item("Dat_Of_RemainderBCS")
                dsRtn.Tables("CRT_tLoanAPPMaster").Rows(0).Item("Dat_Of_RemainderEUC") = dsAdd.Tables("table").Rows(0).Item("Dat_Of_RemainderEUC")

                dsRtn.Tables("CRT_tLoanAPPMaster").Rows(0).Item("Remarks") = dsAdd.Tables("table").Rows(0).Item("Remarks")

                ' Reached only after every copy has succeeded; a missing column throws out of the
                ' method instead.
                strrtn(0) = "-1"
                '*********Process for new button click ******
            ElseIf strOPRTN = "N" Then
                ' New record: the schema is handed to objBL, and SI_No is set from the next number
                ' of the "SINOLAM" sequence, which FnGetAutoNum draws with the shared StrBrId as
                ' location.
                objBL.ScrXmlSchema = _ScrXmlSchema

                'GeneratePK       

                dsRtn.Tables("CRT_tLoanAPPMaster").Rows(0).Item("SI_No") = FnGetAutoNum(strUnqID, "SINOLAM")

                strrtn(0) = "-1"


                '*************************************************************
                'Loading data after approval and modify process
            ElseIf strOPRTN = "U" Then
                Dim strQry, strPkval As String
                Dim strArrRy() As String

                ' HDU_PK_ID in TBLCONTROLDEF identifies the queue entry to restore.
                strPkval = dsRtn.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID")
                strArrRy = objUnAuth.FnGETUnAuth(strUnqID, strPkval)

                If strArrRy(0) = "-1" Then

                    'Assing the deatils to the dataset
                    dsRtn = objTDll.FnXMLToDS(strArrRy(1))
                    ' The queue reply is XML whose first table holds the stored screen XML in its
                    ' first cell. This second parse unwraps it and replaces dsRtn wholesale, so
                    ' nothing parsed from this request survives.
                    dsRtn = objTDll.FnXMLToDS(dsRtn.Tables(0).Rows(0)(0))

                    strrtn(0) = "-1"
                Else
                    ' No pending entry: V017 is appended, element 0 becomes "0", and dsRtn keeps
                    ' the request data.
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "V017", "PROCESS", objTTDepr.FNReadResource("V017", strlang, "MSG"), "")
                    strrtn(0) = "0"
                End If

                '***************Validation on leave
            ElseIf strOPRTN = "V" Then
                ' *****key validation
                objBL.ScrXmlSchema = _ScrXmlSchema
                ' Key validation works on ds, while the duplicate check below uses dsRtn. A "0"
                ' status returns the validator's array unchanged, without rebuilding the screen
                ' XML.
                strLclRet = objBL.FnKeyvaldtn(strUnqID, objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg))

                If strLclRet(0) = "0" Then
                    strrtn(0) = strLclRet(0)
                    strrtn(1) = strLclRet(1)
                    Return strrtn
                End If

                If strLclRet(0) = "-1" Then

                    '********************Checking for duplicate while adding
                    strLclRet = objBL.FnChkExists(strUnqID, objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg))
                    ' A duplicate is reported with status "1", distinct from the "0" of a failed
                    ' key check, so the caller can tell the two apart.
                    If strLclRet(0) = "0" Then

                        strrtn(1) = strLclRet(1)
                        strrtn(0) = "1"
                        Return strrtn
                    End If

                    ' Reads the record through objadd. A reply without "Table" yields status "0"
                    ' with P019. A "Table" with no rows leaves element 0 as the read call set it.
                    strrtn = objadd.FuncCRT_sViewSLoanAPPMaster(strUnqID, strSrlNum, AllowOverride)
                    ''''Transaction Loading not provided
                    DsSel = objTDll.FnXMLToDS(strrtn(1))
                    If DsSel.Tables.Contains("Table") Then

                        If DsSel.Tables("Table").Rows.Count > 0 Then


                            'Populate data in the datarow dsRtn with the data read from the table
                            dsRtn.Tables("CRT_tLoanAPPMaster").Rows(0).Item("SI_No") = DsSel.Tables(0).Rows(0).Item("SI_No")
                            ' The same column copy as in the "M" branch, taken from the first
                            ' table once the check above has found rows in "Table".
                            dsRtn.Tables("CRT_tLoanAPPMaster").Rows(0).Item("Date_Of_Receipt") = DsSel.Tables(0).Rows(0).Item("Date_Of_Receipt")
                            dsRtn.Tables("CRT_tLoanAPPMaster").Rows(0).Item("Branch_ID") = DsSel.Tables(0).Rows(0).Item("Branch_ID")
                            dsRtn.Tables("CRT_tLoanAPPMaster").Rows(0).Item("Product_ID") = DsSel.Tables(0).Rows(0).Item("Product_ID")
                            dsRtn.Tables("CRT_tLoanAPPMaster").Rows(0).Item("Customer_ID") = DsSel.Tables(0).Rows(0).Item("Customer_ID")
                            dsRtn.Tables("CRT_tLoanAPPMaster").Rows(0).Item("Member_No") = DsSel.Tables(0).Rows(0).Item("Member_No")
                            dsRtn.Tables("CRT_tLoanAPPMaster").Rows(0).Item("Address") = DsSel.Tables(0).Rows(0).Item("Address")
                            dsRtn.Tables("CRT_tLoanAPPMaster").Rows(0).Item("Pupose_Of_Loan") = DsSel.Tables(0).Rows(0).Item("Pupose_Of_Loan")
                            dsRtn.Tables("CRT_tLoanAPPMaster").Rows(0).Item("Sector_Code_No") = DsSel.Tables(0).Rows(0).Item("Sector_Code_No")
                            dsRtn.Tables("CRT_tLoanAPPMaster").Rows(0).Item("AMOUNT_Applied") = DsSel.Tables(0).Rows(0).Item("AMOUNT_Applied")
                            dsRtn.Tables("CRT_tLoanAPPMaster").Rows(0).Item("AMOUNT_Recommended") = DsSel.Tables(0).Rows(0).Item("AMOUNT_Recommended")
                            dsRtn.Tables("CRT_tLoanAPPMaster").Rows(0).Item("Query_Raised") = DsSel.Tables(0).Rows(0).Item("Query_Raised")
                            dsRtn.Tables("CRT_tLoanAPPMaster").Rows(0).Item("Dat_Of_Query_Raised") = DsSel.Tables(0).Rows(0).Item("Dat_Of_Query_Raised")
                            dsRtn.Tables("CRT_tLoanAPPMaster").Rows(0).Item("Reply_Received") = DsSel.Tables(0).Rows(0).Item("Reply_Received")
                            dsRtn.Tables("CRT_tLoanAPPMaster").Rows(0).Item("Dat_Of_Reply_Received") = DsSel.Tables(0).Rows(0).Item("Dat_Of_Reply_Received")
                            dsRtn.Tables("CRT_tLoanAPPMaster").Rows(0).Item("Amount_Sanctioned") = DsSel.Tables(0).Rows(0).Item("Amount_Sanctioned")
                            dsRtn.Tables("CRT_tLoanAPPMaster").Rows(0).Item("Dat_Of_Sanction") = DsSel.Tables(0).Rows(0).Item("Dat_Of_Sanction")
                            dsRtn.Tables("CRT_tLoanAPPMaster").Rows(0).Item("Sanction_Authority") = DsSel.Tables(0).Rows(0).Item("Sanction_Authority")
                            dsRtn.Tables("CRT_tLoanAPPMaster").Rows(0).Item("EMP_No") = DsSel.Tables(0).Rows(0).Item("EMP_No")
                            dsRtn.Tables("CRT_tLoanAPPMaster").Rows(0).Item("EMP_Name") = DsSel.Tables(0).Rows(0).Item("EMP_Name")
                            dsRtn.Tables("CRT_tLoanAPPMaster").Rows(0).Item("Dat_Of_Despatch") = DsSel.Tables(0).Rows(0).Item("Dat_Of_Despatch")
                            dsRtn.Tables("CRT_tLoanAPPMaster").Rows(0).Item("LoanAccNo") = DsSel.Tables(0).Rows(0).Item("LoanAccNo")
                            dsRtn.Tables("CRT_tLoanAPPMaster").Rows(0).Item("BCSReceivedOn") = DsSel.Tables(0).Rows(0).Item("BCSReceivedOn")
                            dsRtn.Tables("CRT_tLoanAPPMaster").Rows(0).Item("EUCReceivedOn") = DsSel.Tables(0).Rows(0).Item("EUCReceivedOn")
                            dsRtn.Tables("CRT_tLoanAPPMaster").Rows(0).Item("Dat_Of_RemainderBCS") = DsSel.Tables(0).Rows(0).Item("Dat_Of_RemainderBCS")
                            dsRtn.Tables("CRT_tLoanAPPMaster").Rows(0).Item("Dat_Of_RemainderEUC") = DsSel.Tables(0).Rows(0).Item("Dat_Of_RemainderEUC")
                            dsRtn.Tables("CRT_tLoanAPPMaster").Rows(0).Item("Remarks") = DsSel.Tables(0).Rows(0).Item("Remarks")

                            ObjWELNONO.FnReturnRecStatusEnt(strUnqID, strlang, StrMnuId, strScrMnVal, ColnEntVar, strOPRTN, StrOprBrId, "Y", "N")  ''### 20080512 Put here it should be executed at last only then audit values will get updated

                            If StrRetLcl(0) = "-1" Then
                                dsRtn = objTDll.FnXMLToDS(StrRetLcl(1))
                            End If
                            strrtn(0) = "-1"

                        End If
                    Else
                        strrtn(0) = "0"
                        strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P019", "PROCESS", objTDll.FNReadResource("P019", strlang, "MSG"), "")
                    End If

                End If
            End If
            ' Built on every path that did not return early, so element 1 carries strerrmsg as it
            ' stands at the end.
            strrtn(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg)

            Return strrtn


        Catch Ex As Exception
            Throw

        Finally
            ' Closes the connection on every exit, including the early Returns in the "V" branch
            ' and exceptions.
            objtxn.FuncCloseConnection(strUnqID)
        End Try
    End Function

    ''' <summary>
    ''' Deletes the pending-approval entries for one customer inside a read-committed transaction.
    ''' The record key joins BrId and CusID of the first table with "|": "B01" and "C77" give
    ''' "B01|C77". Element 0 of the result is "-1" when committed and "0" when rolled back. Element
    ''' 1 is the rebuilt XML with P002 or E001 appended.
    ''' </summary>
    Public Function FnDeleteFrmDB(ByVal strXml As String, Optional AllowOverride As Boolean = False) As String()

        Dim blnCommit As Boolean
        Dim dsErr As DataSet
        Dim LclErr(2) As String, TmpErr(2) As String
        Dim ValMsg As String, retval As String, inti As Integer
        Dim strerrmsg1 As String

        Try
            LclErr(0) = "-1"
            TmpErr(0) = "-1"
            dsErr = New DataSet
            retval = "-1"
            StrCommitFld = "-1"

            'To Parse the Xml and to assign it to the respective fields
            FnAssgnEvToStr(strXml, ColnEntVar, ds)

            ' ds must hold BrId and CusID in row 0 of its first table, HDU_PK_ID in TBLCONTROLDEF
            ' and MemLName in CUS_tCusMst. A missing one throws before any connection is opened.
            StrBrId = ds.Tables(0).Rows(0).Item("BrId")
            strPKID = ds.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID")
            strScrMnVal = ds.Tables(0).Rows(0).Item("BrId") + "|" + ds.Tables(0).Rows(0).Item("CusID")

            strTblName = ds.Tables(0).TableName
            ' The key and menu are written into TBLCONTROL so they travel in the XML rebuilt
            ' below.
            ds.Tables("TBLCONTROL").Rows(0).Item("ScrMVal") = strScrMnVal
            ds.Tables("TBLCONTROL").Rows(0).Item("MnuID") = StrMnuId
            StrDispFld = ds.Tables("CUS_tCusMst").Rows(0).Item("MemLName")

            objXMLMsg.FuncGetXMLString(strXml, ColnEntVar, ds, strerrmsg, _ScrXmlSchema)
            strXml = objTDll.FnDSToXML(ds)

            objtxn.FuncCreateConnection(strUnqID, strconn)
            ' This method begins the transaction explicitly. blnCommit records that it is open, so
            ' the Finally can roll it back if an exception strikes before the commit or rollback
            ' below.
            objtxn.FuncBeginTransaction(strUnqID, DAComCon.UdtTransactionLevel.ReadCommitted)
            blnCommit = True

            If retval = "-1" Then

                If Not (LclErr(0) = "-1") Then
                    StrCommitFld = "0"
                End If

                If Not (LclErr(0) = "-1") Then

                    dsErr = objTDll.FnXMLToDS(LclErr(1))
                    For IntVald = 0 To dsErr.Tables(0).Rows.Count - 1
                        strerrmsg1 = objTDll.FNReadResource(dsErr.Tables(0).Rows(IntVald).Item("ERRORNO"), strlang, "MSG")
                        ValMsg = objXMLMsg.FnAssgnMsgParam(dsErr.Tables(0).Rows(IntVald).Item("VALUE"), strerrmsg1)
                        strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, dsErr.Tables(0).Rows(IntVald).Item("ERRORNO"), "VALIDATION", ValMsg, "")
                        LclErr(0) = "0"
                        LclErr(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                    Next
                Else
                    ' Deletes the queue entries for this menu and record key. "-1" means success
                    ' and yields P002. Any other status sets the rollback flag, appends E001 and
                    ' sets LclErr(0) to "1".
                    LclErr = objuna.FnDelUnAuthRecs(strUnqID, StrMnuId, strScrMnVal, strlang)

                    If Not (LclErr(0) = "-1") Then
                        StrCommitFld = "0"
                    End If
                    If LclErr(0) = "-1" Then

                        If Not (LclErr(0) = "-1") Then
                            StrCommitFld = "0"
                        End If

                        If LclErr(0) = "-1" Then
                            strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P002", "PROCESS", objTDll.FNReadResource("P002", strlang, "MSG"), "")
                            LclErr(0) = "-1"
                            LclErr(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                        Else
                            strerrmsg = LclErr(1)
                            LclErr(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                        End If
                    Else
                        strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "E001", "validation", objTDll.FNReadResource("E001", strlang, "MSG"), "")
                        LclErr(0) = "1"
                        LclErr(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                    End If
                End If

            Else

                LclErr = objuna.FnDelUnAuthRecs(strUnqID, StrMnuId, strScrMnVal, strlang)

                If Not (LclErr(0) = "-1") Then
                    StrCommitFld = "0"
                End If
                If LclErr(0) = "-1" Then

                    If Not (LclErr(0) = "-1") Then
                        StrCommitFld = "0"
                    End If

                    If LclErr(0) = "-1" Then
                        strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P002", "PROCESS", objTDll.FNReadResource("P002", strlang, "MSG"), "")
                        LclErr(0) = "-1"
                        LclErr(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                    Else
                        strerrmsg = LclErr(1)
                        LclErr(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                    End If
                Else
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "E001", "validation", objTDll.FNReadResource("E001", strlang, "MSG"), "")
                    LclErr(0) = "1"
                    LclErr(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                End If
            End If

            ' Only StrCommitFld chooses between commit and rollback. blnCommit is cleared on both
            ' paths so the Finally does not roll back a second time, and TmpErr(0) reports which
            ' one ran.
            If StrCommitFld = "-1" Then
                objtxn.FuncCommitTransaction(strUnqID)
                blnCommit = False
                TmpErr(0) = "-1"
            Else
                objtxn.FuncRollbackTransaction(strUnqID)
                blnCommit = False
                TmpErr(0) = "0"
            End If
            TmpErr(1) = LclErr(1)
            Return TmpErr
        Catch
            Throw
        Finally
            ' True only when an exception struck between FuncBeginTransaction and the commit
            ' decision, leaving the transaction open.
            If blnCommit Then
                objtxn.FuncRollbackTransaction(strUnqID)
            End If

            objtxn.FuncCloseConnection(strUnqID)
        End Try

    End Function
    '**** Function to assign various desc flds to ds ******

    Private Function FnAssignDescrFlds(ByVal ds As DataSet)
        Dim dsErr As DataSet
        Dim strLclRet() As String
        Try
            dsErr = New DataSet
            If strLclRet(0) = "-1" Then
                dsErr = objTheDll.FnXMLToDS(strLclRet(1))
                ' The two description columns are added as a pair, keyed on DBrID alone.
                If Not ds.Tables("FAM_tMasterCreation").Columns.Contains("DBrID") Then
                    ds.Tables("FAM_tMasterCreation").Columns.Add("DBrID")
                    ds.Tables("FAM_tMasterCreation").Columns.Add("DSellerCode")
                End If

                ' Values come from row 0 of the first table in the parsed reply: BrName goes into
                ' DBrID and SellerCode into DSellerCode.
                ds.Tables("LON_tInstEnt").Rows(0).Item("DBrID") = dsErr.Tables(0).Rows(0).Item("BrName")
                ds.Tables("LON_tInstEnt").Rows(0).Item("DSellerCode") = dsErr.Tables(0).Rows(0).Item("SellerCode")


            End If
        Catch ex As System.Exception
            Throw
        End Try
    End Function



    'Function to get listview list items
    Public Function FnRtnListItem(ByVal strPurpose As String, ByVal strxml As String) As String
        ' Returns list items for a purpose as XML. For "LCharge", the product of the first
        ' CUS_tShrAcctMst row is passed as @P_PrdID, with "Manual" used when the cell is DBNull or
        ' the table has no rows. When the PrdID column is absent, the shared strPrdId keeps its
        ' earlier value and is still passed. Other purposes pass no parameters.
        Dim SpColNames As New Collection
        Dim SpColValues As New Collection
        Dim StrChrgId As String
        Dim StrChrgCurr As String
        Dim strWithNote As String
        Dim strCateg As String
        ' This local dsRtn hides the class field of the same name within this method.
        Dim dsRtn As New DataSet

        Try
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

                SpColNames.Add("@P_PrdID")
                SpColValues.Add(strPrdId)

            End If

            ObjWELNONO.FuncInitComp()
            DsObj = ObjWELNONO.FnRtnListItem(strUnqID, strPurpose, SpColValues, SpColNames)
            Return (objTDll.FnDSToXML(DsObj))

        Catch ex As System.Exception
            Throw
        Finally
            objtxn.FuncCloseConnection(strUnqID)
        End Try
    End Function
    ''' <summary>
    ''' Reacts to a change in the control named by ctrlname: TXTConstCode, CBOCustomerType or
    ''' TXTPrdID. It refreshes the TBLOMTASK control-state rows for member type and constitution, or
    ''' appends a V002 message naming the field. It returns the shared strLclRet with element 1
    ''' replaced by the rebuilt XML. dsRtn must contain CUS_tCusMst with BrID, ConstCode and
    ''' CustomerType, and CUS_tShrAcctMst with PrdID.
    ''' </summary>
    Public Function FnCallFrmUIEvent(ByVal xmlstr As String, ByVal ctrlname As String, ByVal Eventname As String, Optional AllowOverride As Boolean = False)
        Dim dsFrm As New DataSet
        Dim dsprd As DataSet
        Dim StrPrdDesc As String
        Dim strIndicator As String
        Dim strErr As String

        Try
            Dim strTmpRet(2) As String
            ' strLclRet is a class field, so element 0 is reset to "-1" here; the branches below
            ' read that value as "no error yet".
            strLclRet(0) = "-1"

            FnAssgnEvToStr(xmlstr, ColnEntVar, ds)
            objXMLMsg.FuncGetXMLString(xmlstr, ColnEntVar, dsRtn, strerrmsg, _ScrXmlSchema)
            StrBrId = dsRtn.Tables("CUS_tCusMst").Rows(0).Item("BrID")
            strPrdId = dsRtn.Tables("CUS_tShrAcctMst").Rows(0).Item("PrdID")
            Dim strConstCode = dsRtn.Tables("CUS_tCusMst").Rows(0).Item("ConstCode")

            tranmode1 = objtxn.FuncCreateConnection(strUnqID, strconn)

            If strConstCode <> "" And ctrlname = "TXTConstCode" Then
                If strLclRet(0) = "-1" Then
                    dsFrm = objTDll.FnXMLToDS(strLclRet(1))

                    ' ConstType "Individual" maps to indicator "I" and anything else to "O". The
                    ' raw value is stored in TBLCONTROL.ConstypeHdn, so a later TXTPrdID event
                    ' derives the same indicator from it.
                    If dsFrm.Tables(0).Rows(0).Item("ConstType") = "Individual" Then
                        strIndicator = "I"
                    Else
                        strIndicator = "O"
                    End If

                    dsRtn.Tables("TBLCONTROL").Rows(0).Item("ConstypeHdn") = dsFrm.Tables(0).Rows(0).Item("ConstType")


                    ' FntaskMember rebuilds TBLOMTASK from scratch, so it runs before Fntask,
                    ' which appends its rows to that table; reversing the calls would discard
                    ' Fntask's rows. When CustomerType is neither "Member" nor "Non Member",
                    ' Fntask appends to the TBLOMTASK already in dsRtn.
                    If dsRtn.Tables("CUS_tCusMst").Rows(0).Item("CustomerType") = "Member" Then
                        FntaskMember(dsRtn, "Mem")
                    ElseIf dsRtn.Tables("CUS_tCusMst").Rows(0).Item("CustomerType") = "Non Member" Then
                        FntaskMember(dsRtn, "NonMem")
                    End If
                    Fntask(dsRtn, "", strIndicator)
                Else

                    StrtblNm = "CUS_tCusMst"
                    StrFldNm = "ConstCode"
                    ' The V002 text gets its parameter from the caption of CUS_tCusMst.ConstCode
                    ' in _ScrXmlCaption, so ScrXmlCaption must be set for the message to name the
                    ' field.
                    StrMsgParam = WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage.FnReadCaption(_ScrXmlCaption, StrtblNm, StrFldNm)
                    strerrmsg1 = objTDll.FNReadResource("V002", strlang, "MSG")
                    strErr = WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage.FnAssgnMsgParam(StrMsgParam, strerrmsg1)
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "V002", "VALIDATION", strErr, "")
                    strLclRet(1) = strerrmsg
                    strLclRet(0) = "0"

                End If
            End If

            If ctrlname = "CBOCustomerType" Then

                If dsRtn.Tables("CUS_tCusMst").Rows(0).Item("CustomerType") = "Member" Then
                    FntaskMember(dsRtn, "Mem")
                ElseIf dsRtn.Tables("CUS_tCusMst").Rows(0).Item("CustomerType") = "Non Member" Then
                    FntaskMember(dsRtn, "NonMem")
                End If

                ' A customer-type change lays out the controls for an individual ("I"), whatever
                ' ConstypeHdn holds.
                Fntask(dsRtn, "", "I")

            End If

            If strPrdId <> "" And ctrlname = "TXTPrdID" Then

                If strLclRet(0) = "-1" Then
                    dsprd = New DataSet

                    If dsprd.Tables.Count > 0 Then
                        dsRtn.Tables("CUS_tShrAcctMst").Rows(0).Item("WhetherRepatriate") = dsprd.Tables(0).Rows(0).Item("HasRepatriate") 'repatriate
                        dsRtn.Tables("TBLCONTROL").Rows(0).Item("ShrType") = dsprd.Tables(0).Rows(0).Item("PrdShrtDesc")
                        If dsRtn.Tables("TBLCONTROL").Rows(0).Item("ConstypeHdn") = "Individual" Then
                            strIndicator = "I"
                        Else
                            strIndicator = "O"
                        End If
                        If dsRtn.Tables("CUS_tCusMst").Rows(0).Item("CustomerType") = "Member" Then
                            FntaskMember(dsRtn, "Mem")
                        ElseIf dsRtn.Tables("CUS_tCusMst").Rows(0).Item("CustomerType") = "Non Member" Then
                            FntaskMember(dsRtn, "NonMem")
                        End If

                        Fntask(dsRtn, "", strIndicator)
                    End If


                    ' Joins the ChargeID of every row onto the current ChargeId cell, with "|"
                    ' after every row except the last. Example: rows "C1", "C2" and "C3" on a cell
                    ' holding "" give "C1|C2|C3", and a single row "C1" gives "C1".
                    If strChargeID(0) = -1 Then
                        dsChrgTmp = objTDll.FnXMLToDS(strChargeID(1))
                        For inti = 0 To dsChrgTmp.Tables(0).Rows.Count - 1
                            If (dsChrgTmp.Tables(0).Rows.Count - 1 = inti Or dsChrgTmp.Tables(0).Rows.Count = 1) Then
                                dsRtn.Tables("CUS_tAcctCharges").Rows(0).Item("ChargeId") += dsChrgTmp.Tables(0).Rows(inti).Item("ChargeID")
                            Else
                                dsRtn.Tables("CUS_tAcctCharges").Rows(0).Item("ChargeId") += dsChrgTmp.Tables(0).Rows(inti).Item("ChargeID") + "|"
                            End If
                        Next
                    End If

                    strLclRet(0) = "-1"
                Else

                    StrtblNm = "CUS_tShrAcctMst"
                    StrFldNm = "PrdID"
                    StrMsgParam = WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage.FnReadCaption(_ScrXmlCaption, StrtblNm, StrFldNm)
                    strerrmsg1 = objTDll.FNReadResource("V002", strlang, "MSG")
                    strErr = WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage.FnAssgnMsgParam(StrMsgParam, strerrmsg1)
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "V002", "VALIDATION", strErr, "")
                    strLclRet(1) = strerrmsg
                    strLclRet(0) = "0"
                End If

            End If
            ' Element 1 is rebuilt on every path. Any raw message a validation branch stored there
            ' is replaced by the full screen XML that carries it.
            strLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg)

            Return strLclRet

        Catch ex As System.Exception
            Throw
        Finally
            objtxn.FuncCloseConnection(strUnqID)
        End Try

    End Function
    ''' <summary>
    ''' Appends one TBLOMTASK row per customer-detail control, with flags in FnTaskGroup order:
    ''' enable, visible, read-only, row-hide, clear. Modes "U" and "H" count as read-only. Editable
    ''' individuals get enabled, visible controls; editable non-individuals get them disabled with
    ''' rows hidden. Read-only individuals get them visible and read-only; read-only non-individuals
    ''' get them read-only with rows hidden. TBLOMTASK must already exist with its columns, as
    ''' FntaskMember creates it.
    ''' </summary>
    Public Function Fntask(ByVal ds As DataSet, Optional ByVal strmode As String = "", Optional ByVal strCons As String = "I") As DataSet
        Dim StrTxnFlg As String
        Dim blnMemberNum As Boolean = False

        Try
            If strmode = "U" Then

                strmode = "ReadOnly"
            End If
            If strmode = "H" Then

                strmode = "ReadOnly"
            End If
            ' "AM" adds enabled, visible, read-only rows for the constitution and product fields.
            ' Since "AM" is not read-only mode, the editable block below also runs.
            If strmode = "AM" Then

                FnTaskGroup(ds, "TXTConstCode", "y", "y", "y", "n", "n", , True)
                FnTaskGroup(ds, "TXTPrdID", "y", "y", "y", "n", "n", , True)

            End If


            If Not (strmode = "ReadOnly") Then


                ' Individual 
                If strCons = "I" Then

                    FnTaskGroup(ds, "CBOEducation", "y", "y", "n", "n", "n", , True) 'Education
                    FnTaskGroup(ds, "CBOOccupation", "y", "y", "n", "n", "n", , True) 'Occupation
                    FnTaskGroup(ds, "CBOProffession", "y", "y", "n", "n", "n", , True) ' Profession
                    FnTaskGroup(ds, "CBOEmployedIn", "y", "y", "n", "n", "n", , True) 'EmployedIn
                    FnTaskGroup(ds, "CBOGrade", "y", "y", "n", "n", "n", , True) 'Grade
                    FnTaskGroup(ds, "TXTEmployersName", "y", "y", "n", "n", "n", , True) 'EmployersName

                    FnTaskGroup(ds, "CBOHeadofthefamily", "y", "y", "n", "n", "n", , True) ' Is head of family
                    FnTaskGroup(ds, "CBOMaritalStatus", "y", "y", "n", "n", "n", , True) ' Marital Status

                    FnTaskGroup(ds, "CBOSurType", "y", "y", "n", "n", "n", , True) ' Code To Mem of Senior Citizen
                    FnTaskGroup(ds, "TXTMemFatHusLName", "y", "y", "n", "n", "n", , True) ' Last Name 
                    FnTaskGroup(ds, "CBOTitle", "y", "y", "n", "n", "n", , True) ' Title Of Senior Citizen
                    FnTaskGroup(ds, "TXTInitial_CUS_tDependentDetl", "y", "y", "n", "n", "n", , True) ' Initials

                    'dependents details
                    FnTaskGroup(ds, "TXTDepndLName", "y", "y", "n", "n", "n", , True) ' Last Name 
                    FnTaskGroup(ds, "CBODepndReln", "y", "y", "n", "n", "n", , True) ' Relation
                    FnTaskGroup(ds, "TTDDepndDOB_TEXT", "y", "y", "n", "n", "n", , True) ' Date of Birth
                    FnTaskGroup(ds, "DivGRDDetail", "y", "y", "n", "n", "n", , True)
                    FnTaskGroup(ds, "btnAddToGRDDetail", "y", "y", "n", "n", "n", , True)
                Else
                    ' Not  Individual 
                    FnTaskGroup(ds, "CBOEducation", "n", "n", "n", "y", "n", , True) ' Education
                    FnTaskGroup(ds, "CBOOccupation", "n", "n", "n", "y", "n", , True) 'Occupatio

                    FnTaskGroup(ds, "CBOProffession", "n", "n", "n", "y", "n", , True) ' Profession
                    FnTaskGroup(ds, "CBOEmployedIn", "n", "n", "n", "y", "n", , True) 'EmployedIn
                    FnTaskGroup(ds, "CBOGrade", "n", "n", "n", "y", "n", , True) 'Grade
                    FnTaskGroup(ds, "TXTEmployersName", "n", "n", "n", "y", "n", , True) 'EmployersName

                    FnTaskGroup(ds, "CBOHeadofthefamily", "n", "n", "n", "y", "n", , True) ' Is head of family
                    FnTaskGroup(ds, "CBOMaritalStatus", "n", "n", "n", "y", "n", , True) ' Marital Status
                    FnTaskGroup(ds, "CBOSurType", "n", "n", "n", "y", "n", , True)
                    FnTaskGroup(ds, "TXTMemFatHusLName", "n", "n", "n", "y", "n", , True) ' Title Of Senior Citizen
                    FnTaskGroup(ds, "CBOTitle", "n", "n", "n", "y", "n", , True) ' Title Of Senior Citizen

                    FnTaskGroup(ds, "TXTInitial_CUS_tDependentDetl", "n", "n", "n", "y", "n", , True) ' Initials
                    FnTaskGroup(ds, "TXTDepndLName", "n", "n", "n", "y", "n", , True) ' Last Name 
                    FnTaskGroup(ds, "CBODepndReln", "n", "n", "n", "y", "n", , True) ' Relation
                    FnTaskGroup(ds, "TTDDepndDOB_TEXT", "n", "n", "n", "y", "n", , True) ' Date of Birth
                    FnTaskGroup(ds, "DivGRDDetail", "n", "n", "n", "y", "n", , True)
                    FnTaskGroup(ds, "btnAddToGRDDetail", "n", "n", "n", "y", "n", , True)

                End If
            Else
                ' Individual 
                If strCons = "I" Then
                    FnTaskGroup(ds, "CBOEducation", "n", "y", "y", "n", "n", , True) 'Education
                    FnTaskGroup(ds, "CBOOccupation", "n", "y", "y", "n", "n", , True) 'Occupatio

                    FnTaskGroup(ds, "CBOProffession", "n", "y", "y", "n", "n", , True) ' Profession
                    FnTaskGroup(ds, "CBOEmployedIn", "n", "y", "y", "n", "n", , True) 'EmployedIn
                    FnTaskGroup(ds, "CBOGrade", "n", "y", "y", "n", "n", , True) 'Grade
                    FnTaskGroup(ds, "TXTEmployersName", "n", "y", "y", "n", "n", , True) 'EmployersName

                    FnTaskGroup(ds, "CBOHeadofthefamily", "n", "y", "y", "n", "n", , True) ' Is head of family
                    FnTaskGroup(ds, "CBOMaritalStatus", "n", "y", "y", "n", "n", , True) ' Marital Status
                    FnTaskGroup(ds, "CBOSurType", "n", "y", "y", "n", "n", , True) ' To Mem of Senior Citizen
                    FnTaskGroup(ds, "TXTMemFatHusLName", "n", "y", "y", "n", "n", , True) ' Title Of Senior Citizen


                    FnTaskGroup(ds, "CBOTitle", "n", "y", "y", "n", "n", , True) ' Title Of Senior Citizen

                    FnTaskGroup(ds, "TXTInitial_CUS_tDependentDetl", "n", "y", "y", "n", "n", , True) ' Initials
                    FnTaskGroup(ds, "TXTDepndLName", "n", "y", "y", "n", "n", , True) ' Last Name 
                    FnTaskGroup(ds, "CBODepndReln", "n", "y", "y", "n", "n", , True) ' Relation
                    FnTaskGroup(ds, "TTDDepndDOB_TEXT", "n", "y", "y", "n", "n", , True) ' Date of Birth
                    FnTaskGroup(ds, "DivGRDDetail", "n", "y", "y", "n", "n", , True)
                    FnTaskGroup(ds, "btnAddToGRDDetail", "n", "y", "y", "n", "n", , True)
                Else
                    FnTaskGroup(ds, "CBOEducation", "n", "n", "y", "y", "n", , True) 'Education
                    FnTaskGroup(ds, "CBOOccupation", "n", "n", "y", "y", "n", , True) 'Occupatio

                    FnTaskGroup(ds, "CBOProffession", "n", "n", "y", "y", "n", , True) ' Profession
                    FnTaskGroup(ds, "CBOEmployedIn", "n", "n", "y", "y", "n", , True) 'EmployedIn
                    FnTaskGroup(ds, "CBOGrade", "n", "n", "y", "y", "n", , True) 'Grade
                    FnTaskGroup(ds, "TXTEmployersName", "n", "n", "y", "y", "n", , True) 'EmployersName

                    FnTaskGroup(ds, "CBOHeadofthefamily", "n", "n", "y", "y", "n", , True) ' Is head of family
                    FnTaskGroup(ds, "CBOMaritalStatus", "n", "n", "y", "y", "n", , True) ' Marital Status
                    FnTaskGroup(ds, "CBOSurType", "n", "n", "y", "y", "n", , True)
                    FnTaskGroup(ds, "TXTMemFatHusLName", "n", "n", "y", "y", "n", , True) 'Last Name 
                    FnTaskGroup(ds, "CBOTitle", "n", "n", "y", "y", "n", , True) ' Title Of Senior Citizen

                    FnTaskGroup(ds, "TXTInitial_CUS_tDependentDetl", "n", "n", "y", "y", "n", , True) ' Initials
                    FnTaskGroup(ds, "TXTDepndLName", "n", "n", "y", "y", "n", , True) ' Last Name 
                    FnTaskGroup(ds, "CBODepndReln", "n", "n", "y", "y", "n", , True) ' Relation
                    FnTaskGroup(ds, "TTDDepndDOB_TEXT", "n", "n", "y", "y", "n", , True) ' Date of Birth
                    FnTaskGroup(ds, "DivGRDDetail", "n", "n", "y", "y", "n", , True)
                    FnTaskGroup(ds, "btnAddToGRDDetail", "n", "n", "y", "y", "n", , True)
                End If

            End If

        Catch ex As System.Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Recreates TBLOMTASK with one blank row and the seven state columns. It then appends rows for
    ''' the member-account controls chosen by strCusType and mode: "Mem" shows them, "NonMem" hides
    ''' them, and any other value adds none. Tables.Remove by name throws when the table is absent,
    ''' so ds must already contain TBLOMTASK.
    ''' </summary>
    Public Function FntaskMember(ByVal ds As DataSet, Optional ByVal strCusType As String = "", Optional ByVal strmode As String = "") As DataSet
        Dim TblColumns As DataColumnCollection
        Dim drNewRow As DataRow
        Dim StrTxnFlg As String
        Dim blnMemberNum As Boolean = False
        Dim strblock As String
        Try

            'for the temp table in the dataset
            ds.Tables.Remove("TBLOMTASK")
            ds.Tables.Add("TBLOMTASK")

            'To create blank row in the table TBLOMTASK
            drNewRow = ds.Tables("TBLOMTASK").NewRow()
            ' The blank row stays as row 0, and each FnTaskGroup call with IsNewDataRow True
            ' appends after it. Example: with one row, lcROWNo becomes 0 + 1 = 1, and since Count
            ' 1 <= 1 a row is added, so the first control lands in row 1.
            ds.Tables("TBLOMTASK").Rows.Add(drNewRow)

            'To create the coulmn in the table TBLOMTASK
            TblColumns = ds.Tables("TBLOMTASK").Columns

            'To add columns to the table of dataset
            With TblColumns
                .Add("CTLID", Type.GetType("System.String"))
                .Add("ENABLE", Type.GetType("System.String"))
                .Add("VISIBLE", Type.GetType("System.String"))
                .Add("READONLY", Type.GetType("System.String"))
                .Add("ROWHIDE", Type.GetType("System.String"))
                .Add("CLEARCTL", Type.GetType("System.String"))
                .Add("FOCUSTOCTRL", Type.GetType("System.String"))
            End With



            strblock = ""
            If strCusType = "Mem" Then
                strblock = "ShowMemDet"

            ElseIf strCusType = "NonMem" Then
                strblock = "HideMemDet"
            Else
                strblock = ""
            End If


            If strmode = "U" Then
                strmode = "ReadOnly"
            End If
            If strmode = "H" Then
                strmode = "ReadOnly"
            End If

            If strblock = "ShowMemDet" Then

                ' Read-only mode shows the member-account controls but disables them; the account
                ' ID and the repatriation flag are also marked read-only.
                If strmode = "ReadOnly" Then

                    FnTaskGroup(ds, "TXTAltID", "n", "y", "n", "n", "n", , True)
                    FnTaskGroup(ds, "TXTPrdID", "n", "y", "n", "n", "n", , True) 'prd id

                    FnTaskGroup(ds, "LBLAcctID", "n", "y", "y", "n", "n", , True)
                    FnTaskGroup(ds, "CBOWhetherRepatriate", "n", "y", "y", "n", "n", , True)

                    FnTaskGroup(ds, "CBOAcctCyID", "n", "y", "n", "n", "n", , True)
                    FnTaskGroup(ds, "CKLChargeId", "n", "y", "n", "n", "n", , True)
                    'repatriate
                    If ds.Tables("CUS_tShrAcctMst").Rows(0).Item("WhetherRepatriate") = "Yes" Then
                        FnTaskGroup(ds, "TXTPlaceOfLanding", "n", "y", "n", "n", "n", , True) 'placelanding
                        FnTaskGroup(ds, "TTDDtOfLandingIndia_TEXT", "n", "y", "n", "n", "n", , True) 'date
                        FnTaskGroup(ds, "TTDDtOfLeaving_TEXT", "n", "y", "n", "n", "n", , True) 'date
                        FnTaskGroup(ds, "TXTRepatriateCountry", "n", "y", "n", "n", "n", , True) 'COuntry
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
                    ' Editable mode enables the same controls. Unlike in read-only mode, the
                    ' hidden repatriation rows also stay enabled.
                    FnTaskGroup(ds, "TXTAltID", "y", "y", "n", "n", "n", , True)
                    FnTaskGroup(ds, "TXTPrdID", "y", "y", "n", "n", "n", , True) 'prd id

                    FnTaskGroup(ds, "LBLAcctID", "y", "y", "y", "n", "n", , True)
                    FnTaskGroup(ds, "CBOWhetherRepatriate", "y", "y", "y", "n", "n", , True) 'repatriate

                    FnTaskGroup(ds, "CBOAcctCyID", "y", "y", "n", "n", "n", , True)
                    FnTaskGroup(ds, "CKLChargeId", "y", "y", "n", "n", "n", , True)
                    'repatriate
                    If ds.Tables("CUS_tShrAcctMst").Rows(0).Item("WhetherRepatriate") = "Yes" Then
                        FnTaskGroup(ds, "TXTPlaceOfLanding", "y", "y", "n", "n", "n", , True) 'placelanding
                        FnTaskGroup(ds, "TTDDtOfLandingIndia_TEXT", "y", "y", "n", "n", "n", , True) 'date
                        FnTaskGroup(ds, "TTDDtOfLeaving_TEXT", "y", "y", "n", "n", "n", , True) 'date
                        FnTaskGroup(ds, "TXTRepatriateCountry", "y", "y", "n", "n", "n", , True) 'COuntry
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
            ElseIf strblock = "HideMemDet" Then
                ' Non-members get each listed member-account control enabled but hidden, with its
                ' row hidden. The repatriation value is not read on this path.
                FnTaskGroup(ds, "TXTAltID", "y", "n", "n", "y", "n", , True)
                FnTaskGroup(ds, "TXTPrdID", "y", "n", "n", "y", "n", , True) 'prd id

                FnTaskGroup(ds, "LBLAcctID", "y", "n", "y", "y", "n", , True)
                FnTaskGroup(ds, "CBOWhetherRepatriate", "y", "n", "y", "y", "n", , True) 'repatriate

                FnTaskGroup(ds, "TXTRepatriateCountry", "y", "n", "n", "y", "n", , True)
                FnTaskGroup(ds, "TTDDtOfLeaving_TEXT", "y", "n", "n", "y", "n", , True)
                FnTaskGroup(ds, "TTDDtOfLandingIndia_TEXT", "y", "n", "n", "y", "n", , True)
                FnTaskGroup(ds, "TXTPlaceOfLanding", "y", "n", "n", "y", "n", , True)
                FnTaskGroup(ds, "CBOAcctCyID", "y", "n", "n", "y", "n", , True)
                FnTaskGroup(ds, "TXTConstituent", "y", "n", "n", "y", "n", , True)
                FnTaskGroup(ds, "CKLChargeId", "y", "n", "n", "y", "n", , True)
            End If

        Catch ex As System.Exception
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Schema passed to every FuncGetXMLString parse and copied to objBL before its calls, so it
    ''' must be set before any entry point runs.
    ''' </summary>
    Public Property ScrXmlSchema() As String
        Get
            Return _ScrXmlSchema
        End Get
        Set(ByVal value As String)
            _ScrXmlSchema = value
        End Set
    End Property

    ''' <summary>
    ''' Caption source read by FnReadCaption when a V002 message needs the field name.
    ''' </summary>
    Public Property ScrXmlCaption() As String

        Get
            Return _ScrXmlCaption
        End Get
        Set(ByVal strValue As String)
            _ScrXmlCaption = strValue
        End Set
    End Property
    '----------------------------------/
    '  Returns the sequence no.
    '----------------------------------/
    Public Function FnSeqNoGen(ByVal strUnqID As String, ByVal Purpose As String, ByVal strlocation As String, Optional ByVal strPrefx As String = "", Optional ByVal strSuffx As String = "") As String
        ' Returns the next number of the Purpose sequence. An empty current value means the
        ' sequence is not defined yet, so it is initialized first and the next value is taken with
        ' strPrefx and strSuffx. Otherwise the next value is taken with strlocation alone. Both
        ' replies are XML whose first row carries the number in "Value".
        Dim strCurVal As String
        Dim strNexVal As String
        Try
            With objseq
                strCurVal = .GetCurrentValue(strUnqID, Purpose)
                ' If No Seq No Was Defined Then .Initialize It 
                If strCurVal = "" Then
                    .InitializeSeqProperties(strUnqID, Purpose, 1, 1, "", "", 1, "", "", "", "", 0)
                    strNexVal = .GetNextValue(strUnqID, Purpose, strPrefx, strSuffx)
                    Return objTDll.FnXMLToDS(strNexVal).Tables(0).Rows(0).Item("Value")
                End If
                strNexVal = .GetNextValue(strUnqID, Purpose, strlocation)
                Return objTDll.FnXMLToDS(strNexVal).Tables(0).Rows(0).Item("Value")

            End With

        Catch ex As Exception
            Throw
        End Try
    End Function

#Region " FnTaskGroup "


    ''' <summary>
    ''' Writes one control's state into TBLOMTASK: CTLID plus the ENABLE, VISIBLE, READONLY,
    ''' ROWHIDE, CLEARCTL and FOCUSTOCTRL columns. With IsNewDataRow False it overwrites the last
    ''' row. With True it writes the row after it, appending that row when needed. Callers in this
    ''' class pass "y" or "n" flags.
    ''' </summary>
    Public Function FnTaskGroup(ByRef dsTask As DataSet, ByVal CtlID As String, Optional ByVal yRnEnable As Char = Nothing, Optional ByVal yRnVisible As Char = Nothing, Optional ByVal yRnReadOnly As Char = Nothing, Optional ByVal yRnRowHide As Char = Nothing, Optional ByVal yRnClearCtl As Char = Nothing, Optional ByVal FocusToCtlID As String = Nothing, Optional ByVal IsNewDataRow As Boolean = False)
        Try
            ' Index of the current last row. With an empty table and IsNewDataRow False this is
            ' -1, and the row access below throws.
            Dim lcROWNo As Integer = dsTask.Tables("TBLOMTASK").Rows.Count - 1
            Dim lclNewDataRow As DataRow


            'Increment Rowno to the Next for the purpose of adding new Data Row
            If IsNewDataRow Then
                lcROWNo += 1
                'Add a New Data Row, only if the Requested Row No does not Exist
                If dsTask.Tables("TBLOMTASK").Rows.Count <= lcROWNo Then
                    lclNewDataRow = dsTask.Tables("TBLOMTASK").NewRow()
                    dsTask.Tables("TBLOMTASK").Rows.Add(lclNewDataRow)
                End If
            End If

            dsTask.Tables("TBLOMTASK").Rows(lcROWNo).Item("CTLID") = CtlID

            ' An omitted Char argument is Nothing, which for Char is ChrW(0). Such flags are
            ' written as "" rather than as that character.
            If Not (yRnEnable = Nothing) Then
                dsTask.Tables("TBLOMTASK").Rows(lcROWNo).Item("ENABLE") = yRnEnable
            Else
                dsTask.Tables("TBLOMTASK").Rows(lcROWNo).Item("ENABLE") = ""
            End If

            If Not (yRnVisible = Nothing) Then
                dsTask.Tables("TBLOMTASK").Rows(lcROWNo).Item("VISIBLE") = yRnVisible
            Else
                dsTask.Tables("TBLOMTASK").Rows(lcROWNo).Item("VISIBLE") = ""
            End If

            If Not (yRnReadOnly = Nothing) Then
                dsTask.Tables("TBLOMTASK").Rows(lcROWNo).Item("READONLY") = yRnReadOnly
            Else
                dsTask.Tables("TBLOMTASK").Rows(lcROWNo).Item("READONLY") = ""
            End If

            If Not (yRnRowHide = Nothing) Then
                dsTask.Tables("TBLOMTASK").Rows(lcROWNo).Item("ROWHIDE") = yRnRowHide
            Else
                dsTask.Tables("TBLOMTASK").Rows(lcROWNo).Item("ROWHIDE") = ""
            End If

            If Not (yRnClearCtl = Nothing) Then
                dsTask.Tables("TBLOMTASK").Rows(lcROWNo).Item("CLEARCTL") = yRnClearCtl
            Else
                dsTask.Tables("TBLOMTASK").Rows(lcROWNo).Item("CLEARCTL") = ""
            End If

            ' For a String, Nothing equals "" in VB, so an omitted focus target and an empty one
            ' are both written as "".
            If Not (FocusToCtlID = Nothing) Then
                dsTask.Tables("TBLOMTASK").Rows(lcROWNo).Item("FOCUSTOCTRL") = FocusToCtlID
            Else
                dsTask.Tables("TBLOMTASK").Rows(lcROWNo).Item("FOCUSTOCTRL") = ""
            End If

        Catch
            Throw
        End Try
    End Function


#End Region
    ''' <summary>
    ''' Draws the next number of strPurpose for branch strBrID and writes it back through
    ''' SetNextValue. When the write-back reply's Changed is not "0", the reply's own Value is used
    ''' instead. A reply with no table or no row ends the function without a Return, so it yields
    ''' Nothing.
    ''' </summary>
    Private Function FnSetAutoNum(ByVal strUnqID As String, ByVal strPurpose As String, ByVal strBrID As String)
        Dim dsSeq As DataSet = New DataSet
        Dim dsNext As DataSet = New DataSet
        Dim strSeqNo As String
        Try
            With objseq
                dsSeq = objTDll.FnXMLToDS(.GetNextValue(strUnqID, strPurpose, strBrID))
                If dsSeq.Tables.Count > 0 Then
                    If dsSeq.Tables(0).Rows.Count > 0 Then
                        strSeqNo = dsSeq.Tables(0).Rows(0).Item("Value")
                        dsNext = objTDll.FnXMLToDS(.SetNextValue(strUnqID, strSeqNo, strPurpose, "", strBrID))
                        If Not dsNext.Tables(0).Rows(0).Item("Changed") = "0" Then

                            strSeqNo = dsNext.Tables(0).Rows(0).Item("Value")
                        End If
                        Return strSeqNo
                    End If
                End If
            End With
        Catch Ex As Exception
            Throw
        Finally


        End Try
    End Function

    ''' <summary>
    ''' Returns the next number of strPurpose for the shared StrBrId and, unlike FnSetAutoNum, makes
    ''' no SetNextValue call. An empty first table yields Nothing, while a reply with no table at
    ''' all throws on Tables(0).
    ''' </summary>
    Private Function FnGetAutoNum(ByVal strUnqID As String, ByVal strPurpose As String)
        Dim dsSeq As DataSet = New DataSet
        Dim dsNext As DataSet = New DataSet
        Dim strSeqNo As String
        Try
            With objseq
                dsSeq = objTDll.FnXMLToDS(.GetNextValue(strUnqID, strPurpose, StrBrId))
                If dsSeq.Tables(0).Rows.Count > 0 Then

                    strSeqNo = dsSeq.Tables(0).Rows(0).Item("Value")
                    Return strSeqNo
                End If
            End With
        Catch Ex As Exception
            Throw
        Finally


        End Try
    End Function
    ''' <summary>
    ''' Stamps approval and audit columns onto the ITEMDET table of an address XML and returns it in
    ''' attribute format. For "NC"/"GC", a FnChkApprv status of "0" marks the item approved by
    ''' "Auto"; any other status leaves it pending with SENDTOEDIT "Y". "MC" sets only the modifier
    ''' and date, and "A" sets APPROVE "Y" either way. CRTDBY and CRTDDT are written for every
    ''' Oprtn.
    ''' </summary>
    Private Function FnAssignAddsToDS(ByVal Purp As String, ByVal KeyFldID As String, ByVal SubID As String, ByVal strAddsXml As String, ByVal AccessdDt As String, ByVal AccessdBy As String, ByVal Oprtn As String) As String

        Dim dsAdd As DataSet
        Dim intAdd As Integer

        'this is kept in nomodel
        Dim strCustAdd As String

        Dim tblPhn As DataTable = New DataTable

        Dim TmpAppDS() As String
        Dim strRet As String

        Try
            ReDim TmpAppDS(2)
            dsAdd = New DataSet
            dsAdd = objTDll.FnXMLToDS(strAddsXml)

            If Oprtn = "NC" Or Oprtn = "GC" Then
                TmpAppDS = objuna.FnChkApprv(strUnqID, StrMnuId)
                If TmpAppDS(0) = "0" Then
                    FnAssignToDS(dsAdd, ("LSTAPPRVDBY"), "Auto", "ITEMDET")
                    FnAssignToDS(dsAdd, ("LSTAPPRVDDT"), AccessdDt, "ITEMDET")
                    FnAssignToDS(dsAdd, ("APPROVE"), "Y", "ITEMDET")
                    FnAssignToDS(dsAdd, ("REJECT"), "N", "ITEMDET")
                    FnAssignToDS(dsAdd, ("SENDTOEDIT"), "N", "ITEMDET")
                Else
                    ' The "" values create LSTAPPRVDBY, LSTAPPRVDDT and REJECT as columns but
                    ' leave their cells unset, because FnAssignToDS skips empty values.
                    FnAssignToDS(dsAdd, ("LSTAPPRVDBY"), "", "ITEMDET")
                    FnAssignToDS(dsAdd, ("LSTAPPRVDDT"), "", "ITEMDET")
                    FnAssignToDS(dsAdd, ("APPROVE"), "N", "ITEMDET")
                    FnAssignToDS(dsAdd, ("REJECT"), "", "ITEMDET")
                    FnAssignToDS(dsAdd, ("SENDTOEDIT"), "Y", "ITEMDET")
                End If
                FnAssignToDS(dsAdd, ("PURPOSE"), Purp, "ITEMDET")
                FnAssignToDS(dsAdd, ("ID"), KeyFldID, "ITEMDET")
                FnAssignToDS(dsAdd, ("SUBID"), SubID, "ITEMDET")

            ElseIf Oprtn = "MC" Then

                FnAssignToDS(dsAdd, ("LSTMODBY"), AccessdBy, "ITEMDET")
                FnAssignToDS(dsAdd, ("LSTMODDT"), AccessdDt, "ITEMDET")

            ElseIf Oprtn = "A" Then

                TmpAppDS = objuna.FnChkApprv(strUnqID, StrMnuId)
                ' When FnChkApprv returns anything but "0", approval sets the three flags but
                ' writes no approver or date.
                If TmpAppDS(0) = "0" Then
                    FnAssignToDS(dsAdd, ("LSTAPPRVDBY"), "Auto", "ITEMDET")
                    FnAssignToDS(dsAdd, ("LSTAPPRVDDT"), AccessdDt, "ITEMDET")
                    FnAssignToDS(dsAdd, ("APPROVE"), "Y", "ITEMDET")
                    FnAssignToDS(dsAdd, ("REJECT"), "N", "ITEMDET")
                    FnAssignToDS(dsAdd, ("SENDTOEDIT"), "N", "ITEMDET")
                Else
                    FnAssignToDS(dsAdd, ("APPROVE"), "Y", "ITEMDET")
                    FnAssignToDS(dsAdd, ("REJECT"), "N", "ITEMDET")
                    FnAssignToDS(dsAdd, ("SENDTOEDIT"), "N", "ITEMDET")
                End If
                FnAssignToDS(dsAdd, ("PURPOSE"), Purp, "ITEMDET")
                FnAssignToDS(dsAdd, ("ID"), KeyFldID, "ITEMDET")
                FnAssignToDS(dsAdd, ("SUBID"), SubID, "ITEMDET")

            End If
            '19-Aug-2010
            FnAssignToDS(dsAdd, ("CRTDBY"), AccessdBy, "ITEMDET")
            FnAssignToDS(dsAdd, ("CRTDDT"), AccessdDt, "ITEMDET")
            strRet = objTDll.FnXMLInAttrFrmt(dsAdd)
            Return strRet
        Catch Ex As Exception
            Throw
        Finally
        End Try
    End Function
    ''' <summary>
    ''' TblNumber is a String, so Tables(TblNumber) looks the table up by name, and callers here
    ''' pass "ITEMDET". The default "0" therefore names a table called "0", not the first table. A
    ''' missing column is added as String and filled in every row; an empty ItmVal leaves the cells
    ''' untouched.
    ''' </summary>
    Private Function FnAssignToDS(ByRef DSet As DataSet, ByVal ItmName As String, ByVal ItmVal As String, Optional ByVal TblNumber As String = "0")

        Dim intloop As Integer

        Try

            If Not DSet.Tables(TblNumber).Columns.Contains(ItmName) Then
                'Create the New Column
                DSet.Tables(TblNumber).Columns.Add(ItmName, Type.GetType("System.String"))
                'Assign Desc
                For intloop = 0 To DSet.Tables(TblNumber).Rows.Count - 1
                    If Not ItmVal = "" Then
                        DSet.Tables(TblNumber).Rows(intloop).Item(ItmName) = ItmVal.ToString
                    End If
                Next

            Else
                If Not ItmVal = "" Then
                    DSet.Tables(TblNumber).Rows(inti).Item(ItmName) = ItmVal.ToString
                End If
            End If


        Catch ex As System.Exception
            Throw
        Finally
        End Try

    End Function


    ''' <summary>
    ''' Adds ItmName to the first table and sets it in row 0 only. There is no existence check, so a
    ''' second call with the same name throws from Columns.Add, and a table with no rows throws on
    ''' Rows(0).
    ''' </summary>
    Private Function FnAssignToDSAdd(ByRef DSet As DataSet, ByVal ItmName As String, ByVal ItmVal As String)
        Try
            DSet.Tables(0).Columns.Add(ItmName, Type.GetType("System.String"))
            DSet.Tables(0).Rows(0).Item(ItmName) = ItmVal.ToString
        Catch ex As System.Exception
            Throw
        Finally
        End Try

    End Function
    ''' <summary>
    ''' Handles a new column the same way as FnAssignToDS, but writes the value into every row
    ''' whether or not the column already existed. The column search compares each ColumnName with
    ''' VB string equality instead of calling Columns.Contains.
    ''' </summary>
    Private Function FnAssignToDSApp(ByRef DSet As DataSet, ByVal strItmName As String, ByVal strItmVal As String, Optional ByVal StrTblNum As String = "0")

        Dim intloop As Integer
        Dim blnAvl As Boolean = False

        Try


            'Create Row
            For intloop = 0 To DSet.Tables(StrTblNum).Columns.Count - 1
                If DSet.Tables(StrTblNum).Columns(intloop).ColumnName = strItmName Then
                    blnAvl = True
                    Exit For
                End If
            Next
            If Not blnAvl Then
                DSet.Tables(StrTblNum).Columns.Add(strItmName, Type.GetType("System.String"))
            End If
            'Assign Desc
            For intloop = 0 To DSet.Tables(StrTblNum).Rows.Count - 1
                If Not strItmVal = "" Then
                    DSet.Tables(StrTblNum).Rows(intloop).Item(strItmName) = strItmVal.ToString
                End If
            Next

        Catch ex As System.Exception
            Throw
        Finally
        End Try

    End Function


End Class
End Namespace
