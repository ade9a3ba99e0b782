' Serves a staff loan application screen. Each public entry point takes a request XML and parses
' it into the shared ColnEntVar environment collection and shared DataSets. It then acts on the
' record according to an operation tag and returns a string array: slot 0 holds a status ("-1"
' success, "0" failure, and "1" in one fetch path), slot 1 the response XML with appended
' messages. FnAssgnEvToStr has to run first in every request, because it sets the connection
' string, language, operation tag and the unique ID that keys the connection and transaction in
' objtxn. FnSetToDB and FnDeleteFrmDB change data inside one ReadCommitted transaction and keep
' pending entries in an unauthorized-record store, which later approve or reject steps act on;
' FnFetchFrmDB only opens a connection. The task helpers build a TBLOMTASK table of per-control
' flags that the UI event handler sends back to the screen.
Imports System.Xml
Imports WELNONO.INTACCTS
Namespace OM_INTACCTS
Partial Public Class OM_STALAPPMAS
    ''' <summary>
    ''' Source of the connection string that FnAssgnEvToStr stores in strconn for every request.
    ''' </summary>
    Dim objBbkConfig As New WELNONOFRW.FRW.CBS_Config.CBS_Config
    Dim objBL As New WELNONO.INTACCTS.BL.BL_STALAPPMAS
    Dim objdraft As New WELNONOFRW.FRW.TTDraft.DAL_Draft
    ''' <summary>
    ''' Data access for the loan application master table: branch validation, insert, modify, view,
    ''' and the check that runs before a record is loaded for modification.
    ''' </summary>
    Dim objDAL As New WELNONO.DAL_INTACCTS.DAL_STALAPPMAS                              '//////Data Access Object
    ''' <summary>
    ''' Unauthorized-record helper used by the modify branch and the pending-record fetch; objuna
    ''' below is a second instance of the same type, used by create, reject and delete.
    ''' </summary>
    Dim objUnAuth As New WELNONOFRW.FRW.TTUnAuthorized.TTUnAuthorized
    Dim ObjWELNONO As New WELNONO.DAL_WELNONO.clsWELNONO
    ''' <summary>
    ''' objTDll, objTheDll and objTTDepr are three separate instances of one string helper type.
    ''' Here they convert between DataSets and XML and read localized message text by key and
    ''' language.
    ''' </summary>
    Private objTDll As New WELNONOFRW.FRW.TTDeveloper.StrManip
    Private objTheDll As New WELNONOFRW.FRW.TTDeveloper.StrManip
    Private objWELNONOGEN As New WELNONO.WELNONOGEN.clsWELNONOGEN
    Private objXMLMsg As New WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage
    ''' <summary>
    ''' Holds connections and transactions by the strUnqID key. Every DAL and unauthorized-record
    ''' call in a request passes that same key, so they all take part in one transaction.
    ''' </summary>
    Private objtxn As New TTDataAccess.FRW.TTDataAccess.DAComCon    '////Data Access Component Object
    Private objsys As New WELNONO.DAL_WELNONO.clsWELNONO
    ''' <summary>
    ''' Sequence generator behind FnSeqNoGen, FnSetAutoNum and FnGetAutoNum.
    ''' </summary>
    Private objseq As New WELNONOFRW.FRW.TTSeqCreator.DAComCon_SeqCreator
    Private objuna As New WELNONOFRW.FRW.TTUnAuthorized.TTUnAuthorized
    Private objBSGen As New WELNONO.WELNONOGEN.clsWELNONOGEN
    Private objadd As New WELNONO.DAL_INTACCTS.DAL_STALAPPMAS
    Private objTTDepr As New WELNONOFRW.FRW.TTDeveloper.StrManip

    ''' <summary>
    ''' Prepares the screen when it first opens. It parses the request and copies the environment
    ''' branch ID into the hidden TBLCONTROL.HiddBrid field so the page can send it back later. It
    ''' always reports success.
    ''' </summary>
    Public Function FnInitPage(ByVal strXml As String, Optional ByVal AllowOverride As Boolean = False) As String()
        Try
            Dim DsRet As New DataSet                                'declare dataset
            ' Bound 2 gives three slots; only slots 0 and 1 are filled.
            Dim strInitRet() As String = New String(2) {}

            DsRet.DataSetName = "DETAIL"
            ' Sets the shared environment fields, such as language and unique ID, before anything
            ' reads them. DsRet is only the parse target here.
            FnAssgnEvToStr(strXml, ColnEntVar, DsRet)

            ' A second parse of the same XML, this time into the shared dsRtn, which is the
            ' DataSet serialized back into the response.
            objXMLMsg.FuncGetXMLString(strXml, ColnEntVar, dsRtn, strerrmsg, _ScrXmlSchema)

            ' Needs a TBLCONTROL table with at least one row and a HiddBrid column in the parsed
            ' request, or this line throws.
            dsRtn.Tables("TBLCONTROL").Rows(0).Item("HiddBrid") = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evBrId")


            strInitRet(0) = "-1"
            strInitRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg)          'build XML
            Return strInitRet
        Catch ex As Exception
            Throw
        End Try
    End Function

#Region " Declarations "

    ''' <summary>
    ''' Environment values parsed from the request; FnRtnEntColValue reads entries from it by key,
    ''' such as "evUsrId" or "evBrId".
    ''' </summary>
    Dim ColnEntVar() As Collection
    Dim _ParentMnuId As String
    ''' <summary>
    ''' Schema string passed to every XML parse and to the business layer before its validations.
    ''' </summary>
    Dim _ScrXmlSchema As String
    Dim _ParentXML As String
    Dim strScrChangXML As String
    ''' <summary>
    ''' Caption source that FnReadCaption uses to put field labels into V002 validation messages.
    ''' </summary>
    Dim _ScrXmlCaption As String
    Dim _ParentScrId As String
    Dim strCrtdBy, StrMnuId, strerrmsg1, SelectedItems, StrChrgId As String
    Dim strapprove, strPKID, StrBrId, strSlNo, strchecksum, StrCommitFld, stradd As String
    Dim strCrtdDtTime, strerrmsg, strlang, strTblName, strOPRTN, strUnqID, strScrMnVal, strMsgID As String
    Dim StrFldNm, StrtblNm, mode, strconn As String
    Dim tranmode1, tranmode2 As Boolean
    Dim strPrdId, StrDispFld, strSellerCode, StrMsgParam, strscreenxml, StrOprBrId, strtxnflag, strScrID As String
    Dim XMLSchema As String
    ''' <summary>
    ''' Class-level DataSets shared across calls, each created as its own instance. dsRtn is
    ''' reparsed by each public method, so its contents reflect the most recent request.
    ''' </summary>
    Dim dsRtn, dsBy, ds, DsSel, dss, dsdraft, dsChrgTmp, dsnew, DsObj, dsAddRef, dsAdd, dsDesc, dssnew, dssupd, dsreturn As New DataSet
    Dim dradd As DataRow
    ''' <summary>
    ''' Each name declares a three-slot string array (indices 0 to 2). The methods use slot 0 for
    ''' the status and slot 1 for the XML.
    ''' </summary>
    Dim StrRet(2), StrUnRet(2), StrAddRet(2), StrRetLcl(2), strChargeID(2), Ret(2), RetDesc(2), strLclRet(2), strAppRet(2) As String
    Dim StrSelChkLstItems() As String, DRW As DataRow
    Dim inti, IntVald As Integer
    Dim strScrMVal, stropbrid, strScripCode, strScripName As String

#End Region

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
    ''' Parses the request and copies environment values into class fields that later steps rely on.
    ''' The Coln and DS parameters are not read; parsing goes into ColnEntVar and DS is filled by
    ''' the parse call.
    ''' </summary>
    Private Function FnAssgnEvToStr(ByVal strXML As String, ByRef Coln() As Collection, ByRef DS As DataSet)
        Try
            objXMLMsg.FuncGetXMLString(strXML, ColnEntVar, DS, strerrmsg, _ScrXmlSchema)

            ' Reads the connection string anew on each request; objtxn opens connections with
            ' strconn.
            strconn = objBbkConfig.GetCnStr

            StrMnuId = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evMnuId")
            strCrtdBy = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evUsrId")
            strCrtdDtTime = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evDateTime")

            strlang = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evUsrBrwLang")

            strOPRTN = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evOprtnTag")
            StrOprBrId = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evBrId")
            strScrID = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evScrId")
            ' Builds the key for this request's connection and transaction from user, menu and
            ' timestamp with spaces stripped. For example "ab" + "c" + "d e" gives "abcd e", then
            ' "abcde". Two requests with the same user, menu and timestamp text produce the same
            ' key.
            strUnqID = strCrtdBy + StrMnuId + strCrtdDtTime
            strUnqID = Replace(strUnqID, " ", "")


        Catch ex As Exception
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Saves the screen according to strOPRTN. NC or GC create, MC modifies, R rejects and A
    ''' approves. Each branch runs inside one ReadCommitted transaction opened here and answers with
    ''' slot 0 as status and slot 1 as response XML.
    ''' </summary>
    Public Function FnSetToDB(ByVal strXml As String, ByVal AllowOverride As String) As String()
        Dim chk As Integer
        Dim StrRetLcl, StrDelRet(2), strAddressType, StrItemValue, strItem As String
        Dim ds, DsAdd, DsAddRef, DsDel As New DataSet
        Dim resNo3 As Integer
        Dim SI_No As String
        Dim IntVald As Integer
        Dim intvalidcheck As Integer
        Dim resNo As Integer
        Dim strTransXML, strvalidcode, strvalidval, schkno, STrAcctID, Str_ChargeId, strKey, xmlstr, Del_FldVal, str_id, IssueFlag, Strpayableat As String
        Dim Tmp As String
        Dim PK_RecNo As String
        Dim IntRet() As String
        Dim sINo, istrFlag As String
        Dim BrID As String
        Dim cntchk As Integer
        Dim intValidation As Integer
        Dim strval As String
        Dim strValidationXML As String
        Dim strKeyxml As String
        Dim IntChk As Integer
        Dim strStrChecksum As String
        Dim strStrChecksumI As String
        Dim StrUnqInsCmb, StrUnqUpdCmb, StrFromSubMenu As String
        Dim strerrmsg1, STrAcctVal, strTmp, StrComn, strTmpval, strAppxml, strRetApp, strRemark, StrRetpureason As String
        Dim rwcheckcount As Integer


        Try
            ' Whatever the branch does, the Finally block commits while StrCommitFld is "-1"; only
            ' the Catch changes it to "0".
            StrRetLcl = "0"
            StrCommitFld = "-1"

            ' Fills Me.ds and the environment fields, including strOPRTN and strUnqID, which the
            ' branches below test and pass on.
            FnAssgnEvToStr(strXml, ColnEntVar, Me.ds)

            objXMLMsg.FuncGetXMLString(strXml, ColnEntVar, dsRtn, strerrmsg, _ScrXmlSchema)
            ' Screen key that identifies the pending record in the unauthorized store:
            ' SI_No|Loan_Application_No|Employee_Name. For example "12", "A3" and "X" give
            ' "12|A3|X". SI_No comes from the first table and the other two from the master table.
            strScrMnVal = dsRtn.Tables(0).Rows(0).Item("SI_No") + "|" + dsRtn.Tables("CRT_tStaff_Loan_App_Master").Rows(0).Item("Loan_Application_No") + "|" + dsRtn.Tables("CRT_tStaff_Loan_App_Master").Rows(0).Item("Employee_Name")
            strItem = dsRtn.Tables("CRT_tStaff_Loan_App_Master").Rows(0).Item("SI_No")
            strTblName = dsRtn.Tables(0).TableName
            strKey = dsRtn.Tables("CRT_tStaff_Loan_App_Master").Rows(0).Item("Loan_Application_No")
            strValidationXML = dsRtn.Tables("CRT_tStaff_Loan_App_Master").Rows(0).Item("Employee_No")
            strTmp = dsRtn.Tables("CRT_tStaff_Loan_App_Master").Rows(0).Item("Employee_Name")

            ' Display string stored with the pending record:
            ' SI_No|Loan_Application_No|Employee_No|Employee_Name. Despite its name,
            ' strValidationXML holds Employee_No here.
            StrDispFld = strItem + "|" + strKey + "|" + strValidationXML + "|" + strTmp
            ' The Branch value checked by FunCRT_sBranchval before any create or modify.
            StrComn = dsRtn.Tables("CRT_tStaff_Loan_App_Master").Rows(0).Item("Branch")
            ' The screen ID and the environment branch are passed to the unauthorized-record calls
            ' as their charge-ID and account-value arguments.
            Str_ChargeId = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evScrId")
            STrAcctVal = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evBrID")
            ' Connection and transaction are both keyed by strUnqID. Every later DAL and
            ' unauthorized call passes the same key, so their work commits or rolls back together.
            Me.tranmode1 = objtxn.FuncCreateConnection(strUnqID, strconn)
            Me.tranmode2 = objtxn.FuncBeginTransaction(strUnqID, TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.ReadCommitted)


            ' XML snapshot of the request DataSet, stored with the new unauthorized record on
            ' create.
            xmlstr = objTDll.FnDSToXML(Me.ds)

            ' Create path. The branch check comes first: when it answers "0", V012 is reported and
            ' the method returns before anything is written.
            If (strOPRTN = "NC") Or (strOPRTN = "GC") Then
                strTransXML = objTDll.FnDSToXML(Me.dsRtn)

                ' Validates the entered branch. Only a "0" result stops the save; any other value
                ' lets it go on.
                strLclRet = objDAL.FunCRT_sBranchval(strUnqID, StrComn)
                If (strLclRet(0) = "0") Then
                    StrRet(0) = "0"
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "V012", "Process", objTDll.FNReadResource("V012", strlang, "MSG"))
                    objtxn.FuncCommitTransaction(strUnqID)
                    StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, Me.dsRtn, strerrmsg)
                    Return StrRet
                End If
                ' The application is queued only once this insert is done ("-1").
                strLclRet = objDAL.FunCRT_sInsStaff_Loan_App_Master(strTransXML, strUnqID)

                ' The pending-approval entry is added only after the master insert succeeds, and
                ' strLclRet is then replaced by its status.
                If strLclRet(0) = "-1" Then strLclRet = objuna.FnInsertUnAuth(strUnqID, Str_ChargeId, strScrMnVal, STrAcctVal, StrDispFld, strCrtdBy, strCrtdDtTime, xmlstr)

                ' A "-1" from both commits; anything else rolls back and answers "0" with E001.
                If strLclRet(0) = "-1" Then
                    StrRet(0) = "-1"
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P006", "Process", objTDll.FNReadResource("P006", strlang, "MSG"))
                    objtxn.FuncCommitTransaction(strUnqID)
                Else
                    StrRet(0) = "0"
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "E001", "Error", objTDll.FNReadResource("E001", strlang, "MSG"))
                    objtxn.FuncRollbackTransaction(strUnqID)
                End If
                ' Echoes the request's dsRtn back with the accumulated messages, so the screen
                ' keeps its entered values.
                StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, Me.dsRtn, strerrmsg)
                Return StrRet

            ElseIf strOPRTN = "MC" Then


                ' Modify path. Like create, it validates the branch first and returns V012 with no
                ' change when the check answers "0".
                strTransXML = objTDll.FnDSToXML(Me.dsRtn)

                strLclRet = objDAL.FunCRT_sBranchval(strUnqID, StrComn)
                If (strLclRet(0) = "0") Then
                    StrRet(0) = "0"
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "V012", "Process", objTDll.FNReadResource("V012", strlang, "MSG"))
                    objtxn.FuncCommitTransaction(strUnqID)
                    StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, Me.dsRtn, strerrmsg)
                    Return StrRet
                End If
                ' The master row is updated first. Its status is kept in strLclRet while StrRet is
                ' reused for the unauthorized-record calls.
                strLclRet = objDAL.FuncCRT_smodStaff_Loan_App_Master(strTransXML, strUnqID)

                ' Looks up the pending entry under the same screen key and branch. It is updated
                ' with the new XML only when the lookup answers "-1", so a modify without a
                ' pending entry leaves the store unchanged.
                StrRet = objUnAuth.FnFetchFrmUnAuth(strUnqID, Str_ChargeId, strScrMnVal, STrAcctVal)


                ' This branch neither commits nor rolls back itself; the Finally block commits it
                ' because StrCommitFld stays "-1".
                If StrRet(0) = "-1" Then
                    StrRet = objUnAuth.FnUpdateUnAuth(strUnqID, Str_ChargeId, strScrMnVal, STrAcctVal, StrDispFld, strTransXML, strCrtdBy, strCrtdDtTime)
                End If
                If strLclRet(0) = "-1" Then
                    strMsgID = "E001"
                    strLclRet(0) = "0"
                Else
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P001", "PROCESS", objTheDll.FNReadResource("P001", strlang, "MSG"))
                    strLclRet(0) = "-1"
                End If
                strLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, Me.dsRtn, strerrmsg)
                Return strLclRet
            ElseIf strOPRTN = "R" Then
                Dim chkApp As String
                Dim RetApp() As String
                Dim pureason As String
                Dim strRepci As String
                Dim strRepco As String
                Dim strStatus As String

                chkApp = "y"
                strRepci = "y"
                strAddressType = dsRtn.Tables("CRT_tStaff_Loan_App_Master").Rows(0).Item("SI_No")
                strRepco = FnIsHistory(strUnqID, StrMnuId, StrMnuId)
                RetApp = objuna.FnReject(strUnqID, StrMnuId, strScrMnVal, StrOprBrId)
                RetApp = objuna.FnReject(strUnqID, objXMLMsg.FuncSetXMLString(ColnEntVar, Me.dsRtn, strerrmsg), chkApp, strRepci)

                If (RetApp(0) = "-1") Then
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P004", "Process", objTDll.FNReadResource("P004", strlang, "MSG"))
                    objtxn.FuncCommitTransaction(strUnqID)
                Else
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "E002", "Process", objTDll.FNReadResource("E002", strlang, "MSG"))
                    objtxn.FuncRollbackTransaction(strUnqID)
                End If
                ' Slot 1 of the reject result is replaced with the response XML.
                RetApp(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, Me.dsRtn, strerrmsg)
                Return RetApp
            ElseIf strOPRTN = "A" Then

                Dim straxml As String

                straxml = objTDll.FnDSToXML(Me.dsRtn)

                Dim ObjUnAut As New WELNONOFRW.FRW.TTUnAuthorized.TTUnAuthorized
                Dim DsTmp As New DataSet
                Dim ObjTmp As New WELNONOFRW.FRW.TTDeveloper.StrManip

                strLclRet = objDAL.FnApproveEduAid(strUnqID, StrDispFld, straxml)

                If strLclRet(0) = "-1" Then
                    StrRet(0) = "0"
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "E001", "Error", objTDll.FNReadResource("E001", strlang, "MSG"))
                    objtxn.FuncRollbackTransaction(strUnqID)
                Else
                    StrRet(0) = "-1"
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P014", "Process", objTDll.FNReadResource("P003", strlang, "MSG"))
                    objtxn.FuncCommitTransaction(strUnqID)
                End If
                If Tmp <> "" Then
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, Tmp, "Process", ObjTmp.FNReadResource(Tmp, strlang, "MSG"))
                End If
                ' As in the other branches, the response is the request DataSet plus the appended
                ' messages.
                StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, Me.dsRtn, strerrmsg)
                Return StrRet
            End If

        Catch ex As Exception
            ' Marks the transaction for rollback before the exception is rethrown; the Finally
            ' block then acts on this flag.
            StrCommitFld = "0"
            Throw
        Finally
            ' Runs after any commit or rollback a branch already made. An operation tag that
            ' matches no branch returns Nothing, and its transaction is committed here.
            If (StrCommitFld = "-1") Then
                objtxn.FuncCommitTransaction(strUnqID)
            Else
                objtxn.FuncRollbackTransaction(strUnqID)
            End If
            ' The connection is closed on every exit, including exceptions.
            objtxn.FuncCloseConnection(strUnqID)
        End Try
    End Function
    ''' <summary>
    ''' Merges validation results into strLclRet. It reads the branch, product and account IDs from
    ''' the customer and share-account tables, so both tables need a first row.
    ''' </summary>
    Public Function FnChkChildApproval(ByVal strUnqID As String, ByVal ds As DataSet, ByRef strLclRet() As String) As String()
        Try
            Dim RetAdd(2), StrUnqAutnum, StrChk, StrSize, STrAcctID As String
            Dim IntRetCount, intresno As Integer

            Dim StrCurrentBusinessDt As String
            ' The current business date is read from the environment collection.
            StrCurrentBusinessDt = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evBusnsDt")

            ' Sets the class field StrBrId, which FnGetAutoNum later uses as the location for
            ' sequence numbers.
            StrBrId = ds.Tables("CUS_tCusMst").Rows(0).Item("BrID")
            strPrdId = ds.Tables("CUS_tShrAcctMst").Rows(0).Item("PrdID")
            STrAcctID = ds.Tables("CUS_tShrAcctMst").Rows(0).Item("AcctID")
            Dim DsRet As DataSet

            ' A failed earlier result carries its message XML in slot 1; it becomes the base that
            ' later appends extend.
            If strLclRet(0) = "0" Then
                strerrmsg = strLclRet(1)
            End If

            DsRet = New DataSet


            ' Each result row holds ERRORNO, the resource key of the message, and VALUE, the
            ' parameter that FnAssgnMsgParam puts into that text. All rows are appended, so
            ' strLclRet(1) ends with every message and status "0".
            If RetAdd(0) = "0" Then
                DsRet = objTDll.FnXMLToDS(RetAdd(1))
                IntRetCount = DsRet.Tables(0).Rows.Count - 1
                For intresno = 0 To IntRetCount
                    strLclRet(0) = RetAdd(0)
                    strerrmsg1 = objTDll.FNReadResource(DsRet.Tables(0).Rows(intresno).Item("ERRORNO"), strlang, "MSG")
                    Dim str As String = WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage.FnAssgnMsgParam(DsRet.Tables(0).Rows(intresno).Item("VALUE"), strerrmsg1)

                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, DsRet.Tables(0).Rows(intresno).Item("ERRORNO"), "ERROR", str)
                    strLclRet(1) = strerrmsg
                Next
            End If
        Catch ex As Exception
            Throw
        End Try


    End Function
    ''' <summary>
    ''' Loads data for the screen according to strOPRTN. M loads for modify after a check, N assigns
    ''' a new SI_No, U loads a pending unauthorized record, and V validates and views. It opens a
    ''' connection but no transaction.
    ''' </summary>
    Public Function FnFetchFrmDB(ByVal strXml As String, ByVal AllowOverride As Boolean) As String()
        Dim strFetchRet() As String = New String(2) {}
        Try
            ' Sets the environment fields and Me.ds; the V branch validates the XML of that ds.
            FnAssgnEvToStr(strXml, ColnEntVar, ds)

            objXMLMsg.FuncGetXMLString(strXml, ColnEntVar, dsRtn, strerrmsg, _ScrXmlSchema)
            ' Here the screen key is the SI_No alone, not the three-part key used when saving.
            strScrMnVal = dsRtn.Tables(0).Rows(0).Item("SI_No")

            Dim strKeyFld As String
            strKeyFld = dsRtn.Tables("CRT_tStaff_Loan_App_Master").Rows(0).Item("SI_No")
            strTblName = dsRtn.Tables(0).TableName

            StrDispFld = dsRtn.Tables("CRT_tStaff_Loan_App_Master").Rows(0).Item("SI_No")
            tranmode1 = objtxn.FuncCreateConnection(strUnqID, strconn)

            ' Modify load. FuncSAM_sCleaRegProposal_Chk gets the SI_No; a "0" result blocks
            ' loading with V015, and the screen keeps the entered values.
            If (strOPRTN = "M") Then
                '''''''''''''''''''chk the fld updt without regproposal
                objBL.ScrXmlSchema = _ScrXmlSchema
                strFetchRet = objDAL.FuncSAM_sCleaRegProposal_Chk(strUnqID, StrDispFld)
                If strFetchRet(0) = "0" Then
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "V015", "PROCESS", objTTDepr.FNReadResource("V015", strlang, "MSG"))
                    strFetchRet(0) = "0"
                Else
                    ' The view result comes back as XML whose first table is named "table". It
                    ' must have a row, because row 0 is read without a count check.
                    strFetchRet = objDAL.FuncCRT_sModViewStaff_Loan_App_Master(strUnqID, strKeyFld, AllowOverride)

                    dsAdd = New DataSet
                    dsAdd = objTDll.FnXMLToDS(strFetchRet(1))

                    ' Copies each stored column onto the screen's master row, so the response
                    ' holds the saved values in place of the entered ones.
                    dsRtn.Tables("CRT_tStaff_Loan_App_Master").Rows(0).Item("SI_No") = dsAdd.Tables("table").Rows(0).Item("SI_No")
                    dsRtn.Tables("CRT_tStaff_Loan_App_Master").Rows(0).Item("Date_Of_Receipt") = dsAdd.Tables("table").Rows(0).Item("Date_Of_Receipt")
                    dsRtn.Tables("CRT_tStaff_Loan_App_Master").Rows(0).Item("Branch") = dsAdd.Tables("table").Rows(0).Item("Branch")
                    dsRtn.Tables("CRT_tStaff_Loan_App_Master").Rows(0).Item("Loan_Application_No") = dsAdd.Tables("table").Rows(0).Item("Loan_Application_No")
                    dsRtn.Tables("CRT_tStaff_Loan_App_Master").Rows(0).Item("Employee_No") = dsAdd.Tables("table").Rows(0).Item("Employee_No")
                    dsRtn.Tables("CRT_tStaff_Loan_App_Master").Rows(0).Item("Employee_Name") = dsAdd.Tables("table").Rows(0).Item("Employee_Name")
                    dsRtn.Tables("CRT_tStaff_Loan_App_Master").Rows(0).Item("Designation") = dsAdd.Tables("table").Rows(0).Item("Designation")
                    dsRtn.Tables("CRT_tStaff_Loan_App_Master").Rows(0).Item("BranchWhereWorking") = dsAdd.Tables("table").Rows(0).Item("BranchWhereWorking")
                    dsRtn.Tables("CRT_tStaff_Loan_App_Master").Rows(0).Item("Type_Of_Loan") = dsAdd.Tables("table").Rows(0).Item("Type_Of_Loan")
                    dsRtn.Tables("CRT_tStaff_Loan_App_Master").Rows(0).Item("Purpose") = dsAdd.Tables("table").Rows(0).Item("Purpose")
                    dsRtn.Tables("CRT_tStaff_Loan_App_Master").Rows(0).Item("Loan_Amount_Requested") = dsAdd.Tables("table").Rows(0).Item("Loan_Amount_Requested")
                    dsRtn.Tables("CRT_tStaff_Loan_App_Master").Rows(0).Item("Amount_Recommended") = dsAdd.Tables("table").Rows(0).Item("Amount_Recommended")
                    dsRtn.Tables("CRT_tStaff_Loan_App_Master").Rows(0).Item("Amount_Sanctioned") = dsAdd.Tables("table").Rows(0).Item("Amount_Sanctioned")
                    dsRtn.Tables("CRT_tStaff_Loan_App_Master").Rows(0).Item("Date_Of_Sanction") = dsAdd.Tables("table").Rows(0).Item("Date_Of_Sanction")
                    dsRtn.Tables("CRT_tStaff_Loan_App_Master").Rows(0).Item("Remarks") = dsAdd.Tables("table").Rows(0).Item("Remarks")
                    strFetchRet(0) = "-1"
                End If

            ElseIf (strOPRTN = "N") Then

                objBL.ScrXmlSchema = _ScrXmlSchema

                ' A new record gets its SI_No from the "SINOSLAM" sequence. The location passed is
                ' the StrBrId field, which this method does not set itself.
                dsRtn.Tables("CRT_tStaff_Loan_App_Master").Rows(0).Item("SI_No") = FnGetAutoNum(strUnqID, "SINOSLAM")

                strFetchRet(0) = "-1"

            ElseIf (strOPRTN = "U") Then
                Dim strPK_RecPkID As String
                Dim StrRet() As String
                Dim chkApprv As String

                ' HDU_PK_ID in TBLCONTROLDEF identifies which pending unauthorized record to load.
                strPK_RecPkID = dsRtn.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID")

                StrRet = objUnAuth.FnGETUnAuth(strUnqID, strPK_RecPkID)

                If StrRet(0) = "-1" Then
                    ' The store returns XML whose first cell holds the screen XML saved with the
                    ' pending record. A second parse turns that inner XML into the new dsRtn, so
                    ' the screen shows the pending values.
                    dsRtn = objTDll.FnXMLToDS(StrRet(1))
                    dsRtn = objTDll.FnXMLToDS(dsRtn.Tables(0).Rows(0).Item(0))
                    strFetchRet(0) = "-1"
                Else
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "V017", "PROCESS", objTTDepr.FNReadResource("V017", strlang, "MSG"))
                    strFetchRet(0) = "0"
                End If
            ElseIf (strOPRTN = "V") Then '' strLclRet[0] = Check Key Existence

                objBL.ScrXmlSchema = _ScrXmlSchema
                ' Key validation. A "0" answer is returned at once with the business layer's own
                ' slot 1, without rebuilding the response from dsRtn.
                strLclRet = objBL.FnKeyvaldtn(strUnqID, objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg))
                If strLclRet(0) = "0" Then
                    strFetchRet(0) = strLclRet(0)
                    strFetchRet(1) = strLclRet(1)
                    Return strFetchRet
                End If

                If strLclRet(0) = "-1" Then '' If Key Exists
                    ' Existence check. A "0" answer is returned with status "1", which is distinct
                    ' from both success and failure.
                    strLclRet = objBL.FnChkExists(strUnqID, objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg))
                    If strLclRet(0) = "0" Then
                        strFetchRet(1) = strLclRet(1)
                        strFetchRet(0) = "1"
                        Return strFetchRet
                    Else
                        ' When the result has a "Table" with rows, its first row is copied onto
                        ' the master row and the status becomes "-1". When "Table" is present but
                        ' empty, slot 0 keeps the value the view call returned.
                        strFetchRet = objadd.FuncCRT_sViewSStaff_Loan_App_Master(strUnqID, strKeyFld, AllowOverride)
                        DsSel = objTDll.FnXMLToDS(strFetchRet(1))
                        If DsSel.Tables.Contains("Table") Then
                            If DsSel.Tables("Table").Rows.Count > 0 Then
                                dsRtn.Tables("CRT_tStaff_Loan_App_Master").Rows(0).Item("SI_No") = DsSel.Tables(0).Rows(0).Item("SI_No")
                                dsRtn.Tables("CRT_tStaff_Loan_App_Master").Rows(0).Item("Date_Of_Receipt") = DsSel.Tables(0).Rows(0).Item("Date_Of_Receipt")
                                dsRtn.Tables("CRT_tStaff_Loan_App_Master").Rows(0).Item("Branch") = DsSel.Tables(0).Rows(0).Item("Branch")
                                dsRtn.Tables("CRT_tStaff_Loan_App_Master").Rows(0).Item("Loan_Application_No") = DsSel.Tables(0).Rows(0).Item("Loan_Application_No")
                                dsRtn.Tables("CRT_tStaff_Loan_App_Master").Rows(0).Item("Employee_No") = DsSel.Tables(0).Rows(0).Item("Employee_No")
                                dsRtn.Tables("CRT_tStaff_Loan_App_Master").Rows(0).Item("Employee_Name") = DsSel.Tables(0).Rows(0).Item("Employee_Name")
                                dsRtn.Tables("CRT_tStaff_Loan_App_Master").Rows(0).Item("Designation") = DsSel.Tables(0).Rows(0).Item("Designation")
                                dsRtn.Tables("CRT_tStaff_Loan_App_Master").Rows(0).Item("Type_Of_Loan") = DsSel.Tables(0).Rows(0).Item("Type_Of_Loan")
                                dsRtn.Tables("CRT_tStaff_Loan_App_Master").Rows(0).Item("Purpose") = DsSel.Tables(0).Rows(0).Item("Purpose")
                                dsRtn.Tables("CRT_tStaff_Loan_App_Master").Rows(0).Item("Loan_Amount_Requested") = DsSel.Tables(0).Rows(0).Item("Loan_Amount_Requested")
                                dsRtn.Tables("CRT_tStaff_Loan_App_Master").Rows(0).Item("Amount_Recommended") = DsSel.Tables(0).Rows(0).Item("Amount_Recommended")
                                dsRtn.Tables("CRT_tStaff_Loan_App_Master").Rows(0).Item("Amount_Sanctioned") = DsSel.Tables(0).Rows(0).Item("Amount_Sanctioned")
                                dsRtn.Tables("CRT_tStaff_Loan_App_Master").Rows(0).Item("Date_Of_Sanction") = DsSel.Tables(0).Rows(0).Item("Date_Of_Sanction")
                                dsRtn.Tables("CRT_tStaff_Loan_App_Master").Rows(0).Item("Remarks") = DsSel.Tables(0).Rows(0).Item("Remarks")


                                ObjWELNONO.FnReturnRecStatusEnt(strUnqID, strlang, StrMnuId, strScrMnVal, ColnEntVar, strOPRTN, StrOprBrId, "Y", "N")

                                If StrRetLcl(0) = "-1" Then
                                    dsRtn = objTDll.FnXMLToDS(StrRetLcl(1))
                                End If
                                strFetchRet(0) = "-1"
                            End If
                        Else
                            ' A result without a "Table" is reported as P019 with status "0".
                            strFetchRet(0) = "0"
                            strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P019", "PROCESS", objTDll.FNReadResource("P019", strlang, "MSG"))
                        End If
                    End If
                End If
            End If
            ' All paths except the two early returns in the V branch answer with dsRtn plus the
            ' accumulated messages.
            strFetchRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg)
            Return strFetchRet
        Catch ex As Exception
            Throw
        Finally
            ' Closes the connection opened above on every exit.
            objtxn.FuncCloseConnection(strUnqID)
        End Try

    End Function

    ''' <summary>
    ''' Deletes the pending unauthorized entries for the record inside a transaction. Slot 0 is "-1"
    ''' when committed and "0" when rolled back; slot 1 carries the message XML.
    ''' </summary>
    Public Function FnDeleteFrmDB(ByVal strXml As String, Optional ByVal AllowOverride As Boolean = False) As String()
        Dim IsParentDataDeleted As Boolean
        Try

            Dim StrRet(2) As String
            Dim resNo3 As Integer
            Dim DsAdd As DataSet
            Dim strDelRet() As String = New String(2) {}

            ' StrRet and strval both start at "-1", which leads the flow to the FnDelUnAuthRecs
            ' call in the first branch.
            StrRet(0) = "-1"
            strDelRet(0) = "-1"
            DsAdd = New DataSet
            Dim strval As String
            Dim strMsgID As String
            Dim strPK_RecPkID, strTransXML As String
            strval = "-1"
            StrCommitFld = "-1"

            FnAssgnEvToStr(strXml, ColnEntVar, ds)
            ' The request's first table must have BrId and CusID columns, and TBLCONTROLDEF must
            ' exist with HDU_PK_ID.
            StrBrId = ds.Tables(0).Rows(0).Item("BrId")

            strPKID = ds.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID")
            ' Delete key BrId|CusID; for example "01" and "C9" give "01|C9".
            strScrMnVal = ds.Tables(0).Rows(0).Item("BrId") + "|" + ds.Tables(0).Rows(0).Item("CusID")
            strTblName = ds.Tables(0).TableName
            ' Writes the key and menu into TBLCONTROL so they travel with the DataSet.
            ds.Tables("TBLCONTROL").Rows(0).Item("ScrMVal") = strScrMnVal
            ds.Tables("TBLCONTROL").Rows(0).Item("MnuID") = StrMnuId


            StrDispFld = ds.Tables("CUS_tCusMst").Rows(0).Item("MemLName")

            objXMLMsg.FuncGetXMLString(strXml, ColnEntVar, ds, strerrmsg, _ScrXmlSchema)
            strXml = objTDll.FnDSToXML(ds)


            objtxn.FuncCreateConnection(strUnqID, strconn)
            objtxn.FuncBeginTransaction(strUnqID, TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.ReadCommitted)


            ' Stays True from the opening of the transaction until an explicit commit or rollback.
            ' If an exception comes in between, the Finally block rolls back.
            IsParentDataDeleted = True
            If (strval = "-1") Then

                If (StrRet(0) <> "-1") Then StrCommitFld = "0"

                If (StrRet(0) <> "-1") Then
                    DsAdd = objTDll.FnXMLToDS(StrRet(1))

                    For IntVald = 0 To DsAdd.Tables(0).Rows.Count - 1
                        strMsgID = objTDll.FNReadResource(DsAdd.Tables(0).Rows(IntVald).Item("ERRORNO"), strlang, "MSG")
                        Dim str As String = WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage.FnAssgnMsgParam(DsAdd.Tables(0).Rows(IntVald).Item("VALUE"), strMsgID)
                        strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, DsAdd.Tables(0).Rows(IntVald).Item("ERRORNO"), "VALIDATION", str)

                        StrRet(0) = "0"
                        StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                    Next IntVald
                Else
                    ' Removes the pending entries for this menu and screen key. A status other
                    ' than "-1" sets StrCommitFld to "0", so the rollback below undoes the call.
                    StrRet = objuna.FnDelUnAuthRecs(strUnqID, StrMnuId, strScrMnVal, strlang)
                    If (StrRet(0) <> "-1") Then StrCommitFld = "0"

                    If (StrRet(0) = "-1") Then
                        If (StrRet(0) <> "-1") Then StrCommitFld = "0"
                        If (StrRet(0) = "-1") Then
                            strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P002", "PROCESS", objTDll.FNReadResource("P002", strlang, "MSG"))

                            StrRet(0) = "-1"
                            StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                        Else
                            strerrmsg = StrRet(1)
                            StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                        End If
                    Else
                        ' A failed removal reports E001 and sets internal status "1"; the caller
                        ' sees "0" in strDelRet.
                        strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "E001", "validation", objTDll.FNReadResource("E001", strlang, "MSG"))
                        StrRet(0) = "1"
                        StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                    End If
                End If
            Else


                StrRet = objuna.FnDelUnAuthRecs(strUnqID, StrMnuId, strScrMnVal, strlang)
                If (StrRet(0) <> "-1") Then StrCommitFld = "0"

                If (StrRet(0) = "-1") Then

                    If (StrRet(0) <> "-1") Then StrCommitFld = "0"

                    If (StrRet(0) = "-1") Then
                        strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P002", "PROCESS", objTDll.FNReadResource("P002", strlang, "MSG"))
                        StrRet(0) = "-1"
                        StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                    Else
                        strerrmsg = StrRet(1)
                        StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                    End If
                Else
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "E001", "validation", objTDll.FNReadResource("E001", strlang, "MSG"))
                    StrRet(0) = "1"
                    StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                End If

            End If

            ' StrCommitFld alone decides between commit and rollback here. Either way
            ' IsParentDataDeleted is cleared, so the Finally block does not roll back a second
            ' time.
            If (StrCommitFld = "-1") Then
                objtxn.FuncCommitTransaction(strUnqID)
                IsParentDataDeleted = False
                strDelRet(0) = "-1"
            Else
                objtxn.FuncRollbackTransaction(strUnqID)
                IsParentDataDeleted = False
                strDelRet(0) = "0"
            End If
            ' Only the message XML from StrRet is passed on; its status is turned into "-1" or "0"
            ' above.
            strDelRet(1) = StrRet(1)
            Return strDelRet
        Catch ex As Exception
            Throw
        Finally
            ' Reached with True only when an exception interrupted the work between opening and
            ' finishing the transaction.
            If (IsParentDataDeleted = True) Then
                objtxn.FuncRollbackTransaction(strUnqID)
            End If
            objtxn.FuncCloseConnection(strUnqID)
        End Try

    End Function


    Private Function FnAssignDescrFlds(ByVal ds As DataSet)
        Try


            Dim dsReturn As New DataSet
            Dim StrRet() As String
            If StrRet(0) = "-1" Then
                dsReturn = objTheDll.FnXMLToDS(StrRet(1))
                If (Not (ds.Tables("FAM_tMasterCreation").Columns.Contains("DBrID"))) Then

                    ds.Tables("FAM_tMasterCreation").Columns.Add("DBrID")
                    ds.Tables("FAM_tMasterCreation").Columns.Add("DSellerCode")

                End If
                ds.Tables("LON_tInstEnt").Rows(0).Item("DBrID") = dsReturn.Tables(0).Rows(0).Item("BrName")
                ds.Tables("LON_tInstEnt").Rows(0).Item("DSellerCode") = dsReturn.Tables(0).Rows(0).Item("SellerCode")
            End If
        Catch ex As Exception
            Throw
        End Try

    End Function

    ''' <summary>
    ''' Returns the XML of a list DataSet for the given purpose. Only "LCharge" adds a parameter:
    ''' the product ID.
    ''' </summary>
    Public Function FnRtnListItem(ByVal strPurpose As String, ByVal strxml As String) As String
        Try
            Dim colnPrdId, colnprdId1 As New Collection
            Dim DsLst As New DataSet

            ' Sets strUnqID and strconn, which the connection below needs.
            FnAssgnEvToStr(strxml, ColnEntVar, ds)
            objtxn.FuncCreateConnection(strUnqID, strconn)
            ' For "LCharge" the product comes from the first share-account row. A null value or an
            ' empty table gives "Manual". If the PrdID column is missing, strPrdId keeps whatever
            ' an earlier call left in the field.
            If strPurpose = "LCharge" Then
                If (ds.Tables("CUS_tShrAcctMst").Columns.Contains("PrdID") = True) Then
                    If (ds.Tables("CUS_tShrAcctMst").Rows.Count > 0) Then
                        If (IsDBNull(ds.Tables("CUS_tShrAcctMst").Rows(0).Item("PrdID")) = True) Then
                            strPrdId = "Manual"
                        Else
                            strPrdId = ds.Tables("CUS_tShrAcctMst").Rows(0).Item("PrdID")
                        End If
                    Else
                        strPrdId = "Manual"
                    End If
                End If
                ' Parameter names and values go into two parallel collections in the same order.
                ' ObjWELNONO.FnRtnListItem receives the value collection first and the name
                ' collection second.
                colnPrdId.Add("@P_PrdID")
                colnprdId1.Add(strPrdId)
            End If
            ObjWELNONO.FuncInitComp()
            DsObj = ObjWELNONO.FnRtnListItem(strUnqID, strPurpose, colnprdId1, colnPrdId)
            FnRtnListItem = objTDll.FnDSToXML(DsObj)
            Return FnRtnListItem
        Catch ex As Exception
            Throw
        Finally
            ' Closes the connection that the list query used.
            objtxn.FuncCloseConnection(strUnqID)
        End Try


    End Function
    ''' <summary>
    ''' Handles a change to one screen control, named by ctrlname. It returns the shared strLclRet
    ''' array, with slot 1 set to the response XML carrying any updated control flags.
    ''' </summary>
    Public Function FnCallFrmUIEvent(ByVal xmlstr As String, ByVal ctrlname As String, ByVal Eventname As String, Optional ByVal AllowOverride As Boolean = False)
        Try
            Dim StrRet(2) As String
            Dim ConstType As String
            Dim ConstCode As Object
            Dim dsr As DataSet
            Dim strvar As String
            Dim DsAdd As New DataSet
            Dim IsParentDataDeleted As Boolean
            Dim ConstituentType As String
            Dim dradd As DataRow
            strLclRet(0) = "-1"
            FnAssgnEvToStr(xmlstr, ColnEntVar, ds)

            objXMLMsg.FuncGetXMLString(xmlstr, ColnEntVar, dsRtn, strerrmsg, _ScrXmlSchema)

            ' Both customer and share-account tables need a first row with these columns,
            ' whichever control raised the event.
            StrBrId = dsRtn.Tables("CUS_tCusMst").Rows(0).Item("BrID")
            strPrdId = dsRtn.Tables("CUS_tShrAcctMst").Rows(0).Item("PrdID")
            ConstCode = dsRtn.Tables("CUS_tCusMst").Rows(0).Item("ConstCode")

            tranmode1 = objtxn.FuncCreateConnection(strUnqID, strconn)
            ' ConstCode is an Object, so this comparison is late-bound; a DBNull value would fail
            ' here.
            If (ConstCode <> "" And ctrlname = "TXTConstCode") Then

                If strLclRet(0) = "-1" Then
                    DsAdd = objTDll.FnXMLToDS(strLclRet(1))
                    ' The constituent type maps "Individual" to "I" and any other value to "O".
                    ' The raw text is kept in TBLCONTROL.ConstypeHdn, so the product event can
                    ' rebuild the same flag later.
                    If (DsAdd.Tables(0).Rows(0).Item("ConstType") = "Individual") Then
                        ConstituentType = "I"
                    Else
                        ConstituentType = "O"
                    End If
                    dsRtn.Tables("TBLCONTROL").Rows(0).Item("ConstypeHdn") = DsAdd.Tables(0).Rows(0).Item("ConstType")

                    ' FntaskMember must run before Fntask. It rebuilds TBLOMTASK from scratch,
                    ' while Fntask only appends rows, so the reverse order would lose Fntask's
                    ' rows. Customer types other than "Member" or "Non Member" leave the member
                    ' layout out.
                    If (dsRtn.Tables("CUS_tCusMst").Rows(0).Item("CustomerType") = "Member") Then
                        FntaskMember(dsRtn, "Mem")
                    ElseIf (dsRtn.Tables("CUS_tCusMst").Rows(0).Item("CustomerType") = "Non Member") Then
                        FntaskMember(dsRtn, "NonMem")
                    End If

                    Fntask(dsRtn, "", ConstituentType)

                Else
                    StrtblNm = "CUS_tCusMst"
                    StrFldNm = "ConstCode"
                    StrMsgParam = WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage.FnReadCaption(_ScrXmlCaption, StrtblNm, StrFldNm)

                    strerrmsg1 = (objTDll.FNReadResource("V002", strlang, "MSG"))
                    Dim str As String = WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage.FnAssgnMsgParam(StrMsgParam, strerrmsg1)

                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "V002", "VALIDATION", str)
                    strLclRet(1) = strerrmsg
                    strLclRet(0) = "0"
                End If


            End If
            ' A customer-type change always applies the individual layout "I", whatever the stored
            ' constituent type.
            If (ctrlname = "CBOCustomerType") Then
                If (dsRtn.Tables("CUS_tCusMst").Rows(0).Item("CustomerType") = "Member") Then
                    FntaskMember(dsRtn, "Mem")
                ElseIf (dsRtn.Tables("CUS_tCusMst").Rows(0).Item("CustomerType") = "Non Member") Then
                    FntaskMember(dsRtn, "NonMem")
                End If
                Fntask(dsRtn, "", "I")
            End If
            ' Product change. The block below rebuilds the layout from the stored ConstypeHdn and
            ' collects charge IDs.
            If (strPrdId <> "" And ctrlname = "TXTPrdID") Then


                If strLclRet(0) = "-1" Then


                    dsr = New DataSet

                    If dsr.Tables.Count > 0 Then
                        dsRtn.Tables("CUS_tShrAcctMst").Rows(0).Item("WhetherRepatriate") = dsr.Tables(0).Rows(0).Item("HasRepatriate")
                        dsRtn.Tables("TBLCONTROL").Rows(0).Item("ShrType") = dsr.Tables(0).Rows(0).Item("PrdShrtDesc")
                        If (dsRtn.Tables("TBLCONTROL").Rows(0).Item("ConstypeHdn") = "Individual") Then
                            ConstituentType = "I"
                        Else
                            ConstituentType = "O"
                        End If
                        If (dsRtn.Tables("CUS_tCusMst").Rows(0).Item("CustomerType") = "Member") Then
                            FntaskMember(dsRtn, "Mem")
                        ElseIf (dsRtn.Tables("CUS_tCusMst").Rows(0).Item("CustomerType") = "Non Member") Then
                            FntaskMember(dsRtn, "NonMem")
                        End If
                        Fntask(dsRtn, "", ConstituentType)
                    End If

                    If strChargeID(0) = -1 Then

                        dsChrgTmp = objTDll.FnXMLToDS(strChargeID(1))

                        ' Appends the charge IDs to the ChargeId of the first charge row,
                        ' separated by "|" with none after the last. For example rows C1, C2, C3
                        ' append "C1|C2|C3". With one row only "C1" is added. Any text already in
                        ' the cell stays in front.
                        For inti = 0 To dsChrgTmp.Tables(0).Rows.Count - 1
                            If ((dsChrgTmp.Tables(0).Rows.Count - 1) = inti) Or (dsChrgTmp.Tables(0).Rows.Count = 1) Then
                                dradd = dsRtn.Tables("CUS_tAcctCharges").Rows(0)
                                dradd("ChargeId") += dsChrgTmp.Tables(0).Rows(inti).Item("ChargeID")

                            Else
                                dradd = dsRtn.Tables("CUS_tAcctCharges").Rows(0)
                                dradd("ChargeId") += (dsChrgTmp.Tables(0).Rows(inti).Item("ChargeID") + "|")

                            End If
                        Next inti

                    End If

                    strLclRet(0) = "-1"

                Else

                    StrtblNm = "CUS_tShrAcctMst"
                    StrFldNm = "PrdID"
                    StrMsgParam = WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage.FnReadCaption(_ScrXmlCaption, StrtblNm, StrFldNm)
                    strerrmsg1 = (objTDll.FNReadResource("V002", strlang, "MSG"))
                    Dim SID As String = WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage.FnAssgnMsgParam(StrMsgParam, strerrmsg1)
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "V002", "VALIDATION", SID)
                    strLclRet(1) = strerrmsg
                    strLclRet(0) = "0"
                End If
            End If
            ' Whatever happened above, slot 1 ends as dsRtn serialized with the accumulated
            ' messages.
            strLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, Me.dsRtn, strerrmsg)
            Return strLclRet
        Catch ex As Exception
            Throw
        Finally
            objtxn.FuncCloseConnection(strUnqID)
        End Try

    End Function
    ''' <summary>
    ''' Appends personal-detail control flags to TBLOMTASK in ds, which must already exist with its
    ''' columns. The argument order of FnTaskGroup is enable, visible, read-only, row-hide, clear.
    ''' The function works through the shared DataSet reference and does not return a value.
    ''' </summary>
    Public Function Fntask(ByVal ds As DataSet, Optional ByVal strmode As String = "", Optional ByVal strCons As String = "I") As DataSet
        Try

            Dim blnIsReadEnab, blnIsAddEnab As Boolean

            blnIsReadEnab = False
            ' "U" and "H" both mean the read-only layout.
            If (strmode = "U") Then strmode = "ReadOnly"
            If (strmode = "H") Then strmode = "ReadOnly"
            ' "AM" additionally makes the constituent code and product fields enabled, visible and
            ' read-only. Since "AM" is not "ReadOnly", the editable layout follows.
            If (strmode = "AM") Then


                FnTaskGroup(ds, "TXTConstCode", "y", "y", "y", "n", "n", Nothing, True)
                FnTaskGroup(ds, "TXTPrdID", "y", "y", "y", "n", "n", Nothing, True)

            End If

            If (strmode <> "ReadOnly") Then
                If (strCons = "I") Then
                    ' Editable, individual: each detail control is enabled and visible.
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
                    ' Editable, other than individual: the same controls have their rows hidden.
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
                If (strCons = "I") Then

                    ' Read-only, individual: the controls are shown but disabled and read-only.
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
                    ' Read-only, other than individual: the controls are read-only and their rows
                    ' hidden.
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
    ''' Rebuilds TBLOMTASK and fills it with account-detail flags for a member or non-member. The
    ''' table has to exist first, because DataTableCollection.Remove throws for a missing name.
    ''' </summary>
    Public Function FntaskMember(ByVal ds As DataSet, Optional ByVal strCusType As String = "", Optional ByVal strmode As String = "") As DataSet
        Try

            Dim blnIsReadEnab, blnIsAddEnab As Boolean
            Dim Rw As DataRow
            Dim Ctrl As DataColumnCollection
            blnIsReadEnab = False
            ' Remove and re-add discards all flags written earlier in this request, including any
            ' from Fntask.
            ds.Tables.Remove("TBLOMTASK")
            ds.Tables.Add("TBLOMTASK")
            ' Adds one blank row first. Every FnTaskGroup call below passes IsNewDataRow True and
            ' writes a row after it, so row 0 stays empty.
            Rw = ds.Tables("TBLOMTASK").NewRow
            ds.Tables("TBLOMTASK").Rows.Add(Rw)
            Ctrl = ds.Tables("TBLOMTASK").Columns

            ' Adds the seven string columns that FnTaskGroup writes, in the same order as its
            ' flags.
            With Ctrl
                .Add("CTLID", Type.GetType("System.String"))
                .Add("ENABLE", Type.GetType("System.String"))
                .Add("VISIBLE", Type.GetType("System.String"))
                .Add("READONLY", Type.GetType("System.String"))
                .Add("ROWHIDE", Type.GetType("System.String"))
                .Add("CLEARCTL", Type.GetType("System.String"))
                .Add("FOCUSTOCTRL", Type.GetType("System.String"))
            End With
            Dim strAction As String
            strAction = ""

            ' Any customer type other than "Mem" or "NonMem" leaves the table with only the blank
            ' row.
            If (strCusType = "Mem") Then
                strAction = "ShowMemDet"
            ElseIf (strCusType = "NonMem") Then
                strAction = "HideMemDet"
            Else
                strAction = ""
            End If

            ' The callers in this class omit strmode, so they always get the editable layout.
            If (strmode = "U") Then strmode = "ReadOnly"
            If (strmode = "H") Then strmode = "ReadOnly"
            If strAction = "ShowMemDet" Then
                If (strmode = "ReadOnly") Then
                    FnTaskGroup(ds, "TXTAltID", "n", "y", "n", "n", "n", Nothing, True)
                    FnTaskGroup(ds, "TXTPrdID", "n", "y", "n", "n", "n", Nothing, True)
                    FnTaskGroup(ds, "LBLAcctID", "n", "y", "y", "n", "n", Nothing, True)
                    FnTaskGroup(ds, "CBOWhetherRepatriate", "n", "y", "y", "n", "n", Nothing, True)
                    FnTaskGroup(ds, "CBOAcctCyID", "n", "y", "n", "n", "n", Nothing, True)
                    FnTaskGroup(ds, "CKLChargeId", "n", "y", "n", "n", "n", Nothing, True)
                    ' Needs a first share-account row. "Yes" shows the landing, leaving, country
                    ' and constituent controls; any other value hides their rows.
                    If (ds.Tables("CUS_tShrAcctMst").Rows(0).Item("WhetherRepatriate") = "Yes") Then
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

                    If (ds.Tables("CUS_tShrAcctMst").Rows(0).Item("WhetherRepatriate") = "Yes") Then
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
            ElseIf (strAction = "HideMemDet") Then
                ' Non-member: the account, repatriation and charge controls have their rows
                ' hidden.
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
    ''' Set this before parsing; every FuncGetXMLString call and the business-layer validations read
    ''' _ScrXmlSchema.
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
    ''' Used to look up field captions for V002 messages.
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
    ''' Returns the next value of a named sequence as read from the "Value" column of the
    ''' generator's XML. When the sequence has no current value, it is first initialized and the
    ''' prefix and suffix are used. Otherwise only strlocation is passed.
    ''' </summary>
    Public Function FnSeqNoGen(ByVal strUnqID As String, ByVal Purpose As String, ByVal strlocation As String, Optional ByVal strPrefx As String = "", Optional ByVal strSuffx As String = "") As String

        Try
            Dim strCurrval, strValue As String

            With objseq

                strCurrval = .GetCurrentValue(strUnqID, Purpose, "")

                ' An empty current value triggers InitializeSeqProperties before the first value
                ' is taken.
                If (strCurrval = "") Then

                    .InitializeSeqProperties(strUnqID, Purpose, 1, 1, "", "", 1, "", "", "", "", 0)

                    strValue = .GetNextValue(strUnqID, Purpose, strPrefx, strSuffx, "")
                    ' The generator's XML has to parse to a table with a row and a "Value" column.
                    Return objTDll.FnXMLToDS(strValue).Tables(0).Rows(0).Item("Value")

                Else

                    strValue = .GetNextValue(strUnqID, Purpose, strlocation)
                    Return objTDll.FnXMLToDS(strValue).Tables(0).Rows(0).Item("Value")

                End If
            End With

        Catch ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Writes one control's flags into a TBLOMTASK row. Omitted flags and a missing focus target
    ''' are stored as empty strings. The table must already have the CTLID, ENABLE, VISIBLE,
    ''' READONLY, ROWHIDE, CLEARCTL and FOCUSTOCTRL columns.
    ''' </summary>
    Public Function FnTaskGroup(ByRef dsTask As DataSet, ByVal CtlID As String, Optional ByVal yRnEnable As Char = Nothing, Optional ByVal yRnVisible As Char = Nothing, Optional ByVal yRnReadOnly As Char = Nothing, Optional ByVal yRnRowHide As Char = Nothing, Optional ByVal yRnClearCtl As Char = Nothing, Optional ByVal FocusToCtlID As String = Nothing, Optional ByVal IsNewDataRow As Boolean = False)

        Try
            Dim intRow As Integer
            Dim dr As DataRow

            ' Without IsNewDataRow the last row is overwritten; on an empty table the index is -1
            ' and the write throws.
            intRow = dsTask.Tables("TBLOMTASK").Rows.Count - 1

            ' Row selection: the target index becomes Count, so the check below always adds a row.
            ' For example, with 3 rows the index is 3 and the fourth row is added and written.
            If IsNewDataRow = True Then
                intRow = intRow + 1
                If dsTask.Tables("TBLOMTASK").Rows.Count <= intRow Then
                    dr = dsTask.Tables("TBLOMTASK").NewRow
                    dsTask.Tables("TBLOMTASK").Rows.Add(dr)
                End If
            End If


            dsTask.Tables("TBLOMTASK").Rows(intRow).Item("CTLID") = CtlID

            ' An omitted Char parameter is Nothing, which VB treats as Chr(0). Only flags that
            ' were passed get written.
            If yRnEnable <> Nothing Then
                dsTask.Tables("TBLOMTASK").Rows(intRow).Item("ENABLE") = yRnEnable
            Else
                dsTask.Tables("TBLOMTASK").Rows(intRow).Item("ENABLE") = ""
            End If

            If yRnVisible <> Nothing Then
                dsTask.Tables("TBLOMTASK").Rows(intRow).Item("VISIBLE") = yRnVisible
            Else
                dsTask.Tables("TBLOMTASK").Rows(intRow).Item("VISIBLE") = ""
            End If

            If yRnReadOnly <> Nothing Then
                dsTask.Tables("TBLOMTASK").Rows(intRow).Item("READONLY") = yRnReadOnly
            Else
                dsTask.Tables("TBLOMTASK").Rows(intRow).Item("READONLY") = ""
            End If

            If yRnRowHide <> Nothing Then
                dsTask.Tables("TBLOMTASK").Rows(intRow).Item("ROWHIDE") = yRnRowHide
            Else
                dsTask.Tables("TBLOMTASK").Rows(intRow).Item("ROWHIDE") = ""
            End If

            If yRnClearCtl <> Nothing Then
                dsTask.Tables("TBLOMTASK").Rows(intRow).Item("CLEARCTL") = yRnClearCtl
            Else
                dsTask.Tables("TBLOMTASK").Rows(intRow).Item("CLEARCTL") = ""
            End If

            ' VB treats Nothing and "" as equal here, so an empty focus target is also stored as
            ' "".
            If FocusToCtlID <> Nothing Then
                dsTask.Tables("TBLOMTASK").Rows(intRow).Item("FOCUSTOCTRL") = FocusToCtlID
            Else
                dsTask.Tables("TBLOMTASK").Rows(intRow).Item("FOCUSTOCTRL") = ""
            End If

        Catch ex As Exception
            Throw
        End Try

    End Function
    ''' <summary>
    ''' Takes the next value for the purpose and branch, then passes it back through SetNextValue.
    ''' When the answer's "Changed" is not "0", the value it returns is used instead. An empty
    ''' result returns Nothing.
    ''' </summary>
    Private Function FnSetAutoNum(ByVal strUnqID As String, ByVal strPurpose As String, ByVal strBrID As String)
        Try
            Dim Valueds, Changeds As New DataSet
            Dim sinovalue As String
            With objseq
                ' Both generator calls return XML that is parsed here to read the "Value" and
                ' "Changed" columns.
                Valueds = objTDll.FnXMLToDS(.GetNextValue(strUnqID, strPurpose, strBrID))
                If Valueds.Tables.Count > 0 Then
                    If Valueds.Tables(0).Rows.Count > 0 Then
                        sinovalue = Valueds.Tables(0).Rows(0).Item("Value")
                        Changeds = objTDll.FnXMLToDS(.SetNextValue(strUnqID, sinovalue, strPurpose, "", strBrID))
                        If Changeds.Tables(0).Rows(0).Item("Changed") <> "0" Then
                            sinovalue = Changeds.Tables(0).Rows(0).Item("Value")
                        End If
                        Return sinovalue
                    End If
                End If
            End With
        Catch ex As Exception
            Throw
        Finally
        End Try

    End Function
    ''' <summary>
    ''' Reads the next sequence value without SetNextValue, using the class field StrBrId as the
    ''' location. It returns Nothing when the first table has no rows and throws when the XML gives
    ''' no table.
    ''' </summary>
    Private Function FnGetAutoNum(ByVal strUnqID As String, ByVal strPurpose As String)
        Try
            Dim Valueds, Changeds As New DataSet
            Dim sinovalue As String
            With objseq
                Valueds = objTDll.FnXMLToDS(.GetNextValue(strUnqID, strPurpose, StrBrId))
                If Valueds.Tables(0).Rows.Count > 0 Then
                    sinovalue = Valueds.Tables(0).Rows(0).Item("Value")
                    Return sinovalue
                End If
            End With
        Catch ex As Exception
            Throw
        Finally
        End Try
    End Function
    ''' <summary>
    ''' Adds audit and approval columns to the ITEMDET table of the given XML and returns it in
    ''' attribute format. All operations get CRTDBY and CRTDDT. NC and GC also set approval flags
    ''' and the purpose, ID and sub ID; MC sets only the last-modified fields; A sets approval
    ''' flags; any other tag gets only the created fields.
    ''' </summary>
    Private Function FnAssignAddsToDS(ByVal Purp As String, ByVal KeyFldID As String, ByVal SubID As String, ByVal strAddsXml As String, ByVal AccessdDt As String, ByVal AccessdBy As String, ByVal Oprtn As String) As String
        Dim DSet As New DataSet
        Try
            Dim strApprveDet As String
            Dim DtSet As New DataTable
            Dim StrPurp(), NewRowFlag, TabNum, StrColName, strKeyDesc, StrColVal As String
            Dim intResNum As Integer
            Dim StrRet(2) As String

            DSet = objTDll.FnXMLToDS(strAddsXml)
            If (Oprtn = "NC" Or Oprtn = "GC") Then
                ' FnChkApprv's status picks one of two column sets. With "0" the row is stamped as
                ' approved by "Auto" on AccessdDt with SENDTOEDIT N. Otherwise the approver fields
                ' stay empty, APPROVE is N and SENDTOEDIT is Y.
                StrRet = objuna.FnChkApprv(strUnqID, StrMnuId)
                If StrRet(0) = "0" Then ''appr req
                    FnAssignToDS(DSet, "LSTAPPRVDBY", "Auto", "ITEMDET")
                    FnAssignToDS(DSet, "LSTAPPRVDDT", AccessdDt, "ITEMDET")
                    FnAssignToDS(DSet, "APPROVE", "Y", "ITEMDET")
                    FnAssignToDS(DSet, "REJECT", "N", "ITEMDET")
                    FnAssignToDS(DSet, "SENDTOEDIT", "N", "ITEMDET")
                Else ''No Appr Req
                    ' FnAssignToDS skips empty values, so these calls add the LSTAPPRVDBY,
                    ' LSTAPPRVDDT and REJECT columns but leave their cells DBNull.
                    FnAssignToDS(DSet, "LSTAPPRVDBY", "", "ITEMDET")
                    FnAssignToDS(DSet, "LSTAPPRVDDT", "", "ITEMDET")
                    FnAssignToDS(DSet, "APPROVE", "N", "ITEMDET")
                    FnAssignToDS(DSet, "REJECT", "", "ITEMDET")
                    FnAssignToDS(DSet, "SENDTOEDIT", "Y", "ITEMDET")
                End If
                FnAssignToDS(DSet, "PURPOSE", Purp, "ITEMDET")
                FnAssignToDS(DSet, "ID", KeyFldID, "ITEMDET")
                FnAssignToDS(DSet, "SUBID", SubID, "ITEMDET")
            ElseIf (Oprtn = "MC") Then
                FnAssignToDS(DSet, "LSTMODBY", AccessdBy, "ITEMDET")
                FnAssignToDS(DSet, "LSTMODDT", AccessdDt, "ITEMDET")

            ElseIf (Oprtn = "A") Then
                ' On approve, APPROVE Y, REJECT N and SENDTOEDIT N are set in both cases; the
                ' "Auto" approver and date are added only when the status is "0".
                StrRet = objuna.FnChkApprv(strUnqID, StrMnuId)
                If (StrRet(0) = "0") Then ''appr req
                    FnAssignToDS(DSet, "LSTAPPRVDBY", "Auto", "ITEMDET")
                    FnAssignToDS(DSet, "LSTAPPRVDDT", AccessdDt, "ITEMDET")
                    FnAssignToDS(DSet, "APPROVE", "Y", "ITEMDET")
                    FnAssignToDS(DSet, "REJECT", "N", "ITEMDET")
                    FnAssignToDS(DSet, "SENDTOEDIT", "N", "ITEMDET")
                Else ''No Appr Req
                    FnAssignToDS(DSet, "APPROVE", "Y", "ITEMDET")
                    FnAssignToDS(DSet, "REJECT", "N", "ITEMDET")
                    FnAssignToDS(DSet, "SENDTOEDIT", "N", "ITEMDET")

                End If
                FnAssignToDS(DSet, "PURPOSE", Purp, "ITEMDET")
                FnAssignToDS(DSet, "ID", KeyFldID, "ITEMDET")
                FnAssignToDS(DSet, "SUBID", SubID, "ITEMDET")
            End If

            FnAssignToDS(DSet, "CRTDBY", AccessdBy, "ITEMDET")
            FnAssignToDS(DSet, "CRTDDT", AccessdDt, "ITEMDET")
            ' The return value is attribute-format XML, not a DataSet.
            Return objTDll.FnXMLInAttrFrmt(DSet)
        Catch ex As Exception
            Throw
        End Try
    End Function
    ''' <summary>
    ''' TblNumber is a String, so it selects a table by name; the default "0" looks up a table named
    ''' "0", not the first table. Empty values never write a cell.
    ''' </summary>
    Private Function FnAssignToDS(ByRef DSet As DataSet, ByVal ItmName As String, ByVal ItmVal As String, Optional ByVal TblNumber As String = "0")
        Try
            Dim intCount As Integer
            ' A new column is added as String and the value goes into every row.
            If (Not (DSet.Tables(TblNumber).Columns.Contains(ItmName))) Then
                DSet.Tables(TblNumber).Columns.Add(ItmName, Type.GetType("System.String"))
                For intCount = 0 To DSet.Tables(TblNumber).Rows.Count - 1
                    If (ItmVal <> "") Then
                        DSet.Tables(TblNumber).Rows(intCount).Item(ItmName) = ItmVal.ToString()
                    End If
                Next
            Else
                If (ItmVal <> "") Then
                    DSet.Tables(TblNumber).Rows(inti).Item(ItmName) = ItmVal.ToString()
                End If
            End If
        Catch ex As Exception
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Adds a String column to the first table and sets its first row. It throws if the column
    ''' already exists, if the table has no row, or if ItmVal is Nothing.
    ''' </summary>
    Private Function FnAssignToDSAdd(ByRef DSet As DataSet, ByVal ItmName As String, ByVal ItmVal As String)
        Try
            DSet.Tables(0).Columns.Add(ItmName, Type.GetType("System.String"))
            DSet.Tables(0).Rows(0).Item(ItmName) = ItmVal.ToString()
        Catch ex As Exception
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Sets a column to the same value in every row of the named table and adds the column first if
    ''' it is missing. An empty value adds the column but leaves existing cells unchanged.
    ''' </summary>
    Private Function FnAssignToDSApp(ByRef DSet As DataSet, ByVal strItmName As String, ByVal strItmVal As String, Optional ByVal StrTblNum As String = "0")
        Dim Flag As Boolean = False
        Dim InCols As Integer
        Try
            ' Matches the column name with VB's default binary compare, so a different letter case
            ' counts as a different column.
            For InCols = 0 To DSet.Tables(StrTblNum).Columns.Count - 1
                If (DSet.Tables(StrTblNum).Columns(InCols).ColumnName = strItmName) Then
                    Flag = True
                    Exit For
                End If
            Next
            If (Flag = False) Then
                DSet.Tables(StrTblNum).Columns.Add(strItmName, Type.GetType("System.String"))
            End If
            ' Unlike FnAssignToDS, an existing column also gets the value in every row.
            For InCols = 0 To DSet.Tables(StrTblNum).Rows.Count - 1
                If (strItmVal <> "") Then
                    DSet.Tables(StrTblNum).Rows(InCols).Item(strItmName) = strItmVal.ToString()
                End If
            Next
        Catch ex As Exception
            Throw
        Finally
        End Try
    End Function


End Class

End Namespace
