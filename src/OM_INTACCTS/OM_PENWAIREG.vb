' Serves a penalty waiver register screen on the server: most entry points receive the screen as
' XML, parse it into the shared dataset dsRtn and a collection of event values, open a database
' connection keyed by a unique ID, and return a string array whose element 0 is a status and
' element 1 is the screen XML rebuilt with any appended messages. FnSetToDB and FnFetchFrmDB
' branch on the operation tag to insert, modify, approve, reject or read the record through
' DAL_PENWAIREG, and keep pending changes in the unauthorised-record store through TTUnAuthorized.
' Request values live in class fields filled by FnAssgnEvToStr (FnDeleteFrmDB reads them itself),
' so that call must come before anything reading strUnqID, strlang, strconn or strOPRTN. Fntask,
' FntaskMember and FnTaskGroup fill TBLOMTASK, one row per control, with flags the client applies.
Imports WELNONO.INTACCTS.BL
Imports WELNONO.DAL_INTACCTS
Imports TTDataAccess.FRW.TTDataAccess
Imports WELNONOFRW.FRW.TTXMLMessage
Imports WELNONOFRW.FRW.TTDeveloper
Imports WELNONOFRW.FRW.CBS_Config
Imports WELNONOFRW.FRW.TTSeqCreator
Imports WELNONOFRW.FRW.TTDraft
Imports WELNONOFRW.FRW.TTUnAuthorized
Imports WELNONO.WELNONOGEN


Namespace OM_INTACCTS
''' <summary>
''' Request state (event values, datasets, result arrays) is held in instance fields rather than
''' locals, so two calls running on the same instance overwrite each other's values, and a field set
''' by one call can still be read by the next one.
''' </summary>
Public Class OM_PENWAIREG
	''' <summary>
	''' Helper objects are created with the instance. Several fields hold separate instances of one
	''' type: three StrManip, three clsWELNONOGEN, two DAL_PENWAIREG, two TTUnAuthorized, two
	''' CBS_Config and two clsWELNONO. Each method uses the one it names, so swapping a field
	''' changes only the methods that reference that field.
	''' </summary>
	Dim objBbkConfig As New CBS_Config
	Dim objBL As New BL_PENWAIREG
	Dim strUsrID As String
	Dim strLogDtTime As String
	Dim objdraft As New DAL_Draft
	Dim objDAL As New DAL_PENWAIREG
	Dim ObjWELNONO As New DAL_WELNONO.clsWELNONO
	Dim objTDll As New StrManip
	Dim objTheDll As New StrManip
	Dim objWELNONOGEN As New clsWELNONOGEN
	Dim objXMLMsg As New clsXMLMessage
	''' <summary>
	''' Connection and transaction handle; every create, commit, rollback and close call passes
	''' strUnqID, so the same key must be used from opening to closing within one method.
	''' </summary>
	Dim objtxn As New DAComCon
	Dim objsys As New DAL_WELNONO.clsWELNONO
	''' <summary>
	''' Sequence generator shared by FnSeqNoGen, FnSetAutoNum and FnGetAutoNum; each call is tied to
	''' the open connection through the strUnqID it is given.
	''' </summary>
	Dim objseq As New DAComCon_SeqCreator
	Dim objuna As New TTUnAuthorized
	Dim objBSGen As New clsWELNONOGEN
	Dim objadd As New DAL_PENWAIREG
	Dim objBSyGen As New clsWELNONOGEN
	Dim objTTDepr As New StrManip
	Dim objUnAuth As New TTUnAuthorized
	Dim objBConfg As New CBS_Config

    ' ALL GLOBAL DECLARATION
    Dim ColnEntVar() As Collection
    ''' <summary>
    ''' _ScrXmlSchema is passed to every FuncGetXMLString call, so the ScrXmlSchema property must be
    ''' set before any entry point parses XML; _ScrXmlCaption is read only for field captions in
    ''' validation messages.
    ''' </summary>
    Private _ParentMnuId, _ScrXmlSchema, _ParentXML, strScrChangXML, _ScrXmlCaption As String
    Private _ParentScrId As String
    Dim strCrtdBy, StrMnuId, strerrmsg1, SelectedItems, StrChrgId, strapprove As String
    Dim strPKID, StrBrId, strSlNo, strchecksum, StrCommitFld, stradd, strCrtdDtTime, strerrmsg, strlang As String
    ''' <summary>
    ''' strUnqID keys the connection for the current request, strOPRTN selects the branch in
    ''' FnSetToDB and FnFetchFrmDB, and strScrMnVal holds the record key (SI_No) used for
    ''' unauthorised-record calls.
    ''' </summary>
    Dim strTblName, strOPRTN, strUnqID, strScrMnVal, strMsgID, StrFldNm, StrtblNm As String
    Dim mode, strconn, strPrdId, StrDispFld, strSellerCode, StrMsgParam As String
    Dim strscreenxml, StrOprBrId, strtxnflag, strScrID As String
    Dim tranmode1, tranmode2 As Boolean
    Dim XMLSchema As String
    ''' <summary>
    ''' dsRtn is filled by FuncGetXMLString at the start of a request and serialised back by
    ''' FuncSetXMLString at the end, so any change a method makes to it reaches the client in
    ''' element 1 of the result.
    ''' </summary>
    Dim dsRtn, dsBy As New DataSet
    Dim ds, DsSel, dss, dsdraft, dsChrgTmp, dsnew, DsObj, dsAddRef, dsAdd, dsDesc, dssnew, dssupd, dsreturn As New DataSet
    Dim DRW, dradd As DataRow
    ''' <summary>
    ''' Each array is declared with upper bound 2, giving elements 0 to 2; callers read element 0 as
    ''' the status and element 1 as XML. strLclRet and StrRet are often replaced whole by arrays
    ''' returned from DAL or TTUnAuthorized calls, so their length then follows those calls.
    ''' </summary>
    Dim StrRet(2), StrUnRet(2), StrAddRet(2), StrRetLcl(2), strChargeID(2), Ret(2), RetDesc(2), strLclRet(2), strAppRet(2), StrSelChkLstItems() As String
    ''' <summary>
    ''' inti is the loop counter in FnCallFrmUIEvent and is also read as a row index by
    ''' FnAssignToDS, so its last value carries over between those methods.
    ''' </summary>
    Dim inti, IntVald As Integer
    Dim strScrMVal As String
    Dim stropbrid As String
    Dim strScripCode As String
    Dim strScripName As String
#Region "Main Browser Functions"

    ''' <summary>
    ''' Parses the incoming XML twice: first through FnAssgnEvToStr into a local dataset named
    ''' DETAIL, which fills the event fields, then into dsRtn, which is the dataset returned. The
    ''' operating branch from evBrId is written into row 0 of TBLCONTROL, so the screen XML must
    ''' contain that table with at least one row and an OprBrID column or the assignment throws.
    ''' </summary>
    Public Function FnInitPage(ByVal strXml As String, Optional ByVal AllowOverride As Boolean = False) As String()
        Try
            Dim dsDtl As New DataSet, strRetArr(2) As String
            dsDtl.DataSetName = "DETAIL"
            FnAssgnEvToStr(strXml, ColnEntVar, dsDtl)
            objXMLMsg.FuncGetXMLString(strXml, ColnEntVar, dsRtn, strerrmsg, _ScrXmlSchema)
            dsRtn.Tables("TBLCONTROL").Rows(0)("OprBrID") = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evBrId")
            ' "-1" is the success status every caller of this method checks for; no database call
            ' is made here.
            strRetArr(0) = "-1"
            strRetArr(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg)
            Return strRetArr
        Catch
            Throw
        End Try
    End Function
    Public Property ParentScrId() As String
        Get
            Return _ParentScrId
        End Get
        Set(ByVal Value As String)
            _ParentScrId = Value
        End Set
    End Property
    ''' <summary>
    ''' FnSetToDB overwrites the backing field with evScrId from the request, so a value set through
    ''' this property is replaced whenever that method runs.
    ''' </summary>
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
    ''' Fills the DS argument from the XML and copies the event values into class fields that the
    ''' other methods read afterwards; it returns nothing. It must run before any connection call,
    ''' because it sets both strconn and strUnqID.
    ''' </summary>
    Private Function FnAssgnEvToStr(ByVal strXML As String, ByRef Coln() As Collection, ByRef DS As DataSet)
        Try
            objXMLMsg.FuncGetXMLString(strXML, ColnEntVar, DS, strerrmsg, _ScrXmlSchema)
            ' The connection string is read from configuration on every call instead of being
            ' cached across requests.
            strconn = objBbkConfig.GetCnStr
            StrMnuId = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evMnuId")
            strCrtdBy = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evUsrId")
            strCrtdDtTime = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evDateTime")
            strlang = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evUsrBrwLang")
            strOPRTN = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evOprtnTag")
            StrOprBrId = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evBrId")
            strScrID = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evScrId")
            ' The key joins user, menu and timestamp, and the next line strips spaces: user "U1",
            ' menu "M2" and timestamp "T 3" give "U1M2T3". FnDeleteFrmDB builds the same join
            ' without stripping spaces, so its key can differ from this one for the same input.
            strUnqID = strCrtdBy & StrMnuId & strCrtdDtTime
            strUnqID = Replace(strUnqID, " ", "")
        Catch ex As Exception
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Saves the record according to strOPRTN: "NC" or "GC" insert, "MC" modify, "A" approve, "R"
    ''' reject. Each branch opens a transaction on the shared connection, calls the matching DAL
    ''' method, appends a message read from the resource file in the user's language, and returns
    ''' status plus screen XML; the Finally block then closes the connection.
    ''' </summary>
    Public Function FnSetToDB(ByVal strXml As String, ByVal AllowOverride As String) As String()
        Try
            Dim DSRcpt, dsV, dsI, dssup As DataSet
            Dim StrAcctId As String
            Dim StrPk As String
            Dim StrPD As String
            Dim strAuthID As String
            Dim strEnablebtns As String

            dsI = New DataSet
            dssup = New DataSet
            DSRcpt = New DataSet
            dsV = New DataSet
            ' StrCommitFld is set to "-1" here and changed only by an exception, so the Finally
            ' block calls FuncCommitTransaction after whichever commit or rollback the branch
            ' already issued, rolls back after an exception, and then closes the connection.
            StrCommitFld = "-1"

            ' Parses into the class field ds to fill the event fields; the following call parses
            ' the same XML again into dsRtn, which is the dataset serialised back and saved.
            FnAssgnEvToStr(strXml, ColnEntVar, ds)

            objXMLMsg.FuncGetXMLString(strXml, ColnEntVar, dsRtn, strerrmsg, _ScrXmlSchema)
            ' The record key SI_No is read from row 0 of the first table and from CRT_tPenWaiReg;
            ' when the first table is CRT_tPenWaiReg all four values are the same. A missing
            ' table, row or column throws here, before any connection is opened.
            strScrMnVal = dsRtn.Tables(0).Rows(0).Item("SI_No")
            StrAcctId = dsRtn.Tables("CRT_tPenWaiReg").Rows(0).Item("SI_No")
            strTblName = dsRtn.Tables(0).TableName
            StrDispFld = dsRtn.Tables("CRT_tPenWaiReg").Rows(0).Item("SI_No")
            StrPk = dsRtn.Tables(0).Rows(0).Item("SI_No")
            ' The parent menu value used below comes from evScrId, so the unauthorised-record
            ' steps depend on that event value being non-empty.
            _ParentMnuId = objBSyGen.FnRtnEntColValue(ColnEntVar, "evScrId")
            StrPD = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBusnsDt")
            strAuthID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evUsrId")

            ' The connection opens only after all parsing succeeds, so a malformed screen fails
            ' before any transaction exists; the Finally block closes it on every path after this
            ' point.
            tranmode1 = objtxn.FuncCreateConnection(strUnqID, strconn)

            If strOPRTN = "NC" Or strOPRTN = "GC" Then

                Dim sval As String
                ' The whole of dsRtn is serialised once and the same XML goes both to the
                ' unauthorised store and to the DAL insert.
                sval = objTDll.FnDSToXML(dsRtn)

                ' Puts the process type for both insert and edit into the unauthorised table
                If _ParentMnuId <> "" Then
                    ' The record is stored under the parent menu only when the fetch returns "0";
                    ' any other fetch result skips that insert, and the DAL insert below runs
                    ' either way.
                    Ret = objuna.FnFetchFrmUnAuth(strUnqID, _ParentMnuId, strScrMnVal, StrOprBrId)
                    If Ret(0) = "0" Then
                        Ret = objuna.FnInsertUnAuth(strUnqID, _ParentMnuId, strScrMnVal, StrOprBrId, StrDispFld, strAuthID, StrPD, sval)
                    End If
                End If

                strEnablebtns = "Y"
                strLclRet = objDAL.FunCRT_sInsPenWaiReg(sval, strUnqID)
                ' A DAL result of "-1" (not saved) appends E001, sets element 0 to "0" and rolls back.
                ' Any other result appends code P020 carrying the P006 resource text, sets element 0
                ' to "-1" and commits.
                If strLclRet(0) = "-1" Then
                    StrRet(0) = "0"
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "E001", "ERROR", objTDll.FNReadResource("E001", strlang, "MSG"), "")
                    objtxn.FuncRollbackTransaction(strUnqID)
                Else
                    StrRet(0) = "-1"
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P020", "Process", objTDll.FNReadResource("P006", strlang, "MSG"), "")
                    objtxn.FuncCommitTransaction(strUnqID)
                End If
                StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg)
                Return StrRet
            ElseIf strOPRTN = "MC" Then
                Dim sGDb, sDNow As String
                Dim striptxflag As String

                ' Both strings are serialisations of the same dataset, made before any
                ' unauthorised-record call.
                sGDb = objTDll.FnDSToXML(dsRtn)
                sDNow = objTDll.FnDSToXML(dsRtn)

                If _ParentMnuId <> "" Then
                    ' Pending records for this menu and key are deleted first, then re-inserted.
                    ' With a parent menu, a fetch of "0" inserts under the parent menu, and if
                    ' that insert returns "-1" a second insert is made under StrMnuId; any other
                    ' fetch result inserts only under StrMnuId. Without a parent menu only the
                    ' StrMnuId insert runs.
                    strLclRet = objuna.FnDelUnAuthRecs(strUnqID, StrMnuId, strScrMnVal, strlang)
                    strLclRet = objUnAuth.FnFetchFrmUnAuth(strUnqID, _ParentMnuId, strScrMnVal, StrOprBrId)
                    If strLclRet(0) = "0" Then

                        strLclRet = objUnAuth.FnInsertUnAuth(strUnqID, _ParentMnuId, strScrMnVal, StrOprBrId, StrPk, strCrtdBy, StrPD, sGDb)

                        If strLclRet(0) = "-1" Then
                            strLclRet = objUnAuth.FnInsertUnAuth(strUnqID, StrMnuId, strScrMnVal, StrOprBrId, StrPk, strCrtdBy, StrPD, sGDb)

                            If strLclRet(0) <> "-1" Then
                                striptxflag = "0"
                            End If
                        Else
                            striptxflag = "0"
                        End If
                    Else

                        strLclRet = objUnAuth.FnInsertUnAuth(strUnqID, StrMnuId, strScrMnVal, StrOprBrId, StrPk, strCrtdBy, StrPD, sGDb)
                        If strLclRet(0) <> "-1" Then
                            striptxflag = "0"
                        End If
                    End If
                Else

                    strLclRet = objUnAuth.FnInsertUnAuth(strUnqID, StrMnuId, strScrMnVal, StrOprBrId, StrPk, strCrtdBy, StrPD, sGDb)
                    If strLclRet(0) <> "-1" Then
                        striptxflag = "0"
                    End If
                End If

                ' The modify call runs whatever the unauthorised-record steps returned; only its
                ' own result decides between commit and rollback.
                strLclRet = objDAL.FuncCRT_sModPenWaiReg(sDNow, strUnqID)

                If strLclRet(0) = "-1" Then
                    StrRet(0) = "0"
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "E001", "Error", objTDll.FNReadResource("E001", strlang, "MSG"), "")
                    objtxn.FuncRollbackTransaction(strUnqID)
                Else
                    StrRet(0) = "-1"
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P001", "Process", objTDll.FNReadResource("P001", strlang, "MSG"), "")
                    objtxn.FuncCommitTransaction(strUnqID)
                End If
                StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg)
                Return StrRet


            ElseIf strOPRTN = "A" Then
                Dim sDApp As String
                Dim Poprs As String

                sDApp = objTDll.FnDSToXML(dsRtn)
                Dim objuna1 As New TTUnAuthorized
                Dim ds2 As New DataSet
                Dim ObjAppRet() As String
                Dim objstr3 As New StrManip
                ' The approval check gets the current user and business date; its element 0
                ' selects the branch below, and only "1" reaches the DAL approve call.
                ObjAppRet = objuna1.FnApprove(strUnqID, StrMnuId, strScrMnVal, StrOprBrId, strCrtdBy, StrPD)

                If ObjAppRet(0) = "1" Then

                    ' On success the pending records for this menu and key are deleted before the
                    ' commit, inside the same transaction, so a failure in that delete is rolled
                    ' back with the approval.
                    strLclRet = objDAL.ApprovePenalty(strUnqID, strScrMnVal, sDApp)
                    If strLclRet(0) = "-1" Then
                        StrRet(0) = "0"
                        strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "E001", "Error", objTDll.FNReadResource("E001", strlang, "MSG"), "")
                        objtxn.FuncRollbackTransaction(strUnqID)
                    Else
                        strLclRet = objuna1.FnDelUnAuthRecs(strUnqID, StrMnuId, strScrMnVal, strlang)
                        StrRet(0) = "-1"
                        strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P003", "Process", objTDll.FNReadResource("P003", strlang, "MSG"), "")
                        objtxn.FuncCommitTransaction(strUnqID)

                    End If
                ElseIf ObjAppRet(0) = "2" Then
                    ' For codes 2 to 5 no commit or rollback is issued in this branch, so the
                    ' Finally block commits the transaction.
                    Poprs = "P014"            '"ERROR DELETING UNAUTH RECS"
                ElseIf ObjAppRet(0) = "3" Then
                    Poprs = "P007"            '"P007: RECORD CANNOT BE APPROVED BY SAME USER"
                ElseIf ObjAppRet(0) = "4" Then
                    Poprs = "V040"
                ElseIf ObjAppRet(0) = "5" Then
                    Poprs = "P008"
                End If

                ' Codes 2 to 5 append the mapped message code with status "0"; code 1 appends
                ' nothing more here.
                If Poprs <> "" Then
                    StrRet(0) = "0"
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, Poprs, "Process", objstr3.FNReadResource(Poprs, strlang, "MSG"), "")
                End If
                StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg)
                Return StrRet

            ElseIf strOPRTN = "R" Then
                Dim sDRej As String

                sDRej = objTDll.FnDSToXML(dsRtn)

                ' Reject mirrors approve: a DAL result of "-1" rolls back with E001; any other
                ' result deletes the pending records, appends P004 and commits.
                strLclRet = objDAL.FnRejectPenalty(strUnqID, strScrMnVal, sDRej)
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
            Else
                ' An unrecognised tag does no database work; element 0 of the returned array is
                ' whatever strLclRet already held from an earlier call on this instance.
                strLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg)
                Return strLclRet
            End If

        Catch ex As Exception
            ' Switching the flag to "0" makes the Finally block roll back before closing, and the
            ' exception is rethrown unchanged.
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
    ''' Reads branch, product and account IDs from row 0 of CUS_tCusMst and CUS_tShrAcctMst in the
    ''' given dataset into fields, and copies the message text from strLclRet(1) into strerrmsg when
    ''' its status is "0". It declares an array result but has no Return, so callers receive
    ''' Nothing; its effects are the field changes and strLclRet, which is ByRef.
    ''' </summary>
    Public Function FnChkChildApproval(ByVal strUnqID As String, ByVal ds As DataSet, ByRef strLclRet() As String) As String()
        Try
            Dim dsApprTbl As DataSet
            Dim intApprCnt, intCnt As Integer
            Dim strRetArr(2) As String
            Dim strTmpAcctId, strBusDt As String
            Dim strMsgParam As String

            ' evBusnsDt comes from ColnEntVar, which must already be filled by an earlier
            ' FnAssgnEvToStr call, because this method parses nothing itself.
            strBusDt = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evBusnsDt")

            StrBrId = ds.Tables("CUS_tCusMst").Rows(0).Item("BrID")

            strPrdId = ds.Tables("CUS_tShrAcctMst").Rows(0).Item("PrdID")
            strTmpAcctId = ds.Tables("CUS_tShrAcctMst").Rows(0).Item("AcctID")

            If strLclRet(0) = "0" Then
                strerrmsg = strLclRet(1)
            End If

            dsApprTbl = New DataSet

            If strRetArr(0) = "0" Then
                dsApprTbl = objTDll.FnXMLToDS(strRetArr(1), "")
                intApprCnt = dsApprTbl.Tables(0).Rows.Count - 1
                For intCnt = 0 To intApprCnt
                    strLclRet(0) = strRetArr(0)
                    strerrmsg1 = objTDll.FNReadResource(dsApprTbl.Tables(0).Rows(intCnt).Item("ERRORNO"), strlang, "MSG")
                    strMsgParam = clsXMLMessage.FnAssgnMsgParam(dsApprTbl.Tables(0).Rows(intCnt).Item("VALUE"), strerrmsg1)
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, dsApprTbl.Tables(0).Rows(intCnt).Item("ERRORNO"), "ERROR", strMsgParam, "")
                    strLclRet(1) = strerrmsg
                Next
            End If
        Catch ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Reads the record for the screen according to strOPRTN: "M" loads it for editing after a lock
    ''' check, "N" assigns a new SI_No, "U" restores a pending record from the unauthorised store,
    ''' and "V" loads it for viewing. A connection is opened, but nothing in this method commits or
    ''' rolls back; the Finally block only closes it.
    ''' </summary>
    Public Function FnFetchFrmDB(ByVal strXml As String, ByVal AllowOverride As Boolean) As String()
        'Declaration
        Dim StrRet() As String
        Dim StrAcctId As String
        Dim strChk As String
        Dim dsData As DataSet
        Dim strApprove() As String
        Dim StrPatnId As String
        Dim strIdCheck As String

        Try
            ReDim StrRet(2)
            FnAssgnEvToStr(strXml, ColnEntVar, ds)
            objXMLMsg.FuncGetXMLString(strXml, ColnEntVar, dsRtn, strerrmsg, _ScrXmlSchema)
            strScrMnVal = dsRtn.Tables(0).Rows(0).Item("SI_No")
            StrAcctId = dsRtn.Tables("CRT_tPenWaiReg").Rows(0).Item("SI_No")
            strTblName = dsRtn.Tables(0).TableName
            StrDispFld = dsRtn.Tables("CRT_tPenWaiReg").Rows(0).Item("SI_No")

            tranmode1 = objtxn.FuncCreateConnection(strUnqID, strconn)

            If strOPRTN = "M" Then
                ' The schema is copied to the business-layer object for the "M" and "N" branches
                ' only.
                objBL.ScrXmlSchema = _ScrXmlSchema

                ' Verifies the locking condition
                strChk = objDAL.FnWhetherForModifyPenalty(strUnqID, StrAcctId)

                If strChk = "-1" Then

                    strLclRet = objDAL.FuncCRT_sModViewPenWaiReg(strUnqID, StrAcctId, AllowOverride)
                    If strLclRet(0) = "-1" Then
                        dsData = New DataSet
                        dsAdd = New DataSet

                        ' The DAL returns XML; the table is looked up as "table", which matches a
                        ' table named "Table" because DataSet table lookup ignores case when only
                        ' one table matches.
                        dsAdd = objTDll.FnXMLToDS(strLclRet(1), "")

                        Dim dr As DataRow
                        dr = dsRtn.Tables("TBLCONTROL").Rows(0)

                        ' Copies 16 columns one by one from row 0 of the DAL result into row 0 of
                        ' CRT_tPenWaiReg. The "V" branch has a matching list, so a new field must
                        ' be added to both lists to appear in edit and view.
                        dsRtn.Tables("CRT_tPenWaiReg").Rows(0).Item("SI_No") = dsAdd.Tables("table").Rows(0).Item("SI_No")
                        dsRtn.Tables("CRT_tPenWaiReg").Rows(0).Item("Date_Of_Receipt") = dsAdd.Tables("table").Rows(0).Item("Date_Of_Receipt")
                        dsRtn.Tables("CRT_tPenWaiReg").Rows(0).Item("LANo") = dsAdd.Tables("table").Rows(0).Item("LANo")
                        dsRtn.Tables("CRT_tPenWaiReg").Rows(0).Item("Branch_Id") = dsAdd.Tables("table").Rows(0).Item("Branch_Id")
                        dsRtn.Tables("CRT_tPenWaiReg").Rows(0).Item("Product_Name") = dsAdd.Tables("table").Rows(0).Item("Product_Name")
                        dsRtn.Tables("CRT_tPenWaiReg").Rows(0).Item("AccNo") = dsAdd.Tables("table").Rows(0).Item("AccNo")
                        dsRtn.Tables("CRT_tPenWaiReg").Rows(0).Item("Name_Of_The_Party") = dsAdd.Tables("table").Rows(0).Item("Name_Of_The_Party")
                        dsRtn.Tables("CRT_tPenWaiReg").Rows(0).Item("Name_Of_Gurantor") = dsAdd.Tables("table").Rows(0).Item("Name_Of_Gurantor")
                        dsRtn.Tables("CRT_tPenWaiReg").Rows(0).Item("Loan_Amount") = dsAdd.Tables("table").Rows(0).Item("Loan_Amount")
                        dsRtn.Tables("CRT_tPenWaiReg").Rows(0).Item("Total_Dues") = dsAdd.Tables("table").Rows(0).Item("Total_Dues")
                        dsRtn.Tables("CRT_tPenWaiReg").Rows(0).Item("Int_Penalty_Charge") = dsAdd.Tables("table").Rows(0).Item("Int_Penalty_Charge")
                        dsRtn.Tables("CRT_tPenWaiReg").Rows(0).Item("Penalty_Waived") = dsAdd.Tables("table").Rows(0).Item("Penalty_Waived")
                        dsRtn.Tables("CRT_tPenWaiReg").Rows(0).Item("Dat_Of_Sanction") = dsAdd.Tables("table").Rows(0).Item("Dat_Of_Sanction")
                        dsRtn.Tables("CRT_tPenWaiReg").Rows(0).Item("Tot_Amt_Collected") = dsAdd.Tables("table").Rows(0).Item("Tot_Amt_Collected")
                        dsRtn.Tables("CRT_tPenWaiReg").Rows(0).Item("Dat_Of_Collection") = dsAdd.Tables("table").Rows(0).Item("Dat_Of_Collection")
                        dsRtn.Tables("CRT_tPenWaiReg").Rows(0).Item("Remarks") = dsAdd.Tables("table").Rows(0).Item("Remarks")

                        StrRet(0) = "-1"

                        dr = Nothing
                    End If
                    ' A DAL result of "0" appends V017 and returns status "1"; any other result
                    ' returns "-1". For example "-1" copies the fields and returns "-1". This
                    ' branch returns strLclRet, so element 0 here can be "1", unlike the other
                    ' branches.
                    If strLclRet(0) = "0" Then
                        strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "V017", "VALIDATION", objTDll.FNReadResource("V017", strlang, "MSG"), "")
                        strLclRet(0) = "1"
                    Else
                        strLclRet(0) = "-1"
                    End If
                    strLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg)
                    Return strLclRet
                Else
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "V194", "VALIDATION", objTTDepr.FNReadResource("V194", strlang, "MSG"), "")
                    StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg)
                    StrRet(0) = "0"
                    Return StrRet
                End If

            ElseIf strOPRTN = "N" Then

                objBL.ScrXmlSchema = _ScrXmlSchema
                ' The new key comes from the "SINOPWR" sequence at the branch held in StrBrId.
                ' FnGetAutoNum only reads the next value and does not advance the sequence.
                dsRtn.Tables("CRT_tPenWaiReg").Rows(0).Item("SI_No") = FnGetAutoNum(strUnqID, "SINOPWR")

                StrRet(0) = "-1"

            ElseIf strOPRTN = "U" Then
                ' The pending record's key is read from HDU_PK_ID in row 0 of TBLCONTROLDEF.
                StrPatnId = dsRtn.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID")

                strApprove = objUnAuth.FnGETUnAuth(strUnqID, StrPatnId)
                If strApprove(0) = "-1" Then
                    ' The stored result is XML whose first cell holds another XML string, the
                    ' saved screen, so it is parsed twice and dsRtn is replaced entirely by the
                    ' saved screen.
                    dsRtn = objTTDepr.FnXMLToDS(strApprove(1), "")
                    dsRtn = objTTDepr.FnXMLToDS(dsRtn.Tables(0).Rows(0)(0), "")
                    StrRet(0) = "-1"
                Else
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "V017", "PROCESS", objTTDepr.FNReadResource("V017", strlang, "MSG"), "")
                    StrRet(0) = "0"
                End If

            ElseIf strOPRTN = "V" Then
                Dim dsFnCRP_gOrdAppRead As New DataSet
                Dim dsFnCRP_gOrdAppReadUnAuth As New DataSet
                Dim dsFnCRP_sDetPayByInstrUnAuth As New DataSet
                Dim dsReadBnkReconnUnAuth As New DataSet
                Dim dsReadMiscRcptUnAuth As New DataSet

                ' Only "-1" loads the record. "0" also writes "0" into strLclRet, which this
                ' branch does not return; any value other than "-1" appends P019 and returns
                ' status "0".
                strIdCheck = objDAL.FnIDCheckPenalty(strUnqID, StrAcctId)
                If strIdCheck = "0" Then
                    strLclRet(0) = "0"
                End If

                If strIdCheck = "-1" Then
                    ' StrRet is replaced by the DAL's array; element 1 is overwritten with the
                    ' screen XML before return, and when element 0 is not "-1" the DAL's status is
                    ' returned as is.
                    StrRet = objDAL.FuncCRT_sModViewPenWaiReg(strUnqID, StrAcctId, AllowOverride)
                    If StrRet(0) = "-1" Then
                        Dim dsMain, dsDb As DataSet
                        dsMain = New DataSet
                        dsDb = New DataSet
                        Dim dsrNone As DataSet
                        dsDb = objTDll.FnXMLToDS(StrRet(1), "")
                        dsrNone = New DataSet
                        dsrNone = objTDll.FnXMLToDS(StrRet(1), "")
                        ' The fields are copied only when the result has a table named "Table"
                        ' with at least one row; otherwise dsRtn is returned unchanged while the
                        ' status stays "-1" from the DAL.
                        If dsDb.Tables.Contains("Table") Then
                            If dsDb.Tables("Table").Rows.Count > 0 Then
                                dsRtn.Tables("CRT_tPenWaiReg").Rows(0).Item("SI_No") = dsDb.Tables(0).Rows(0).Item("SI_No")
                                dsRtn.Tables("CRT_tPenWaiReg").Rows(0).Item("Date_Of_Receipt") = dsDb.Tables(0).Rows(0).Item("Date_Of_Receipt")
                                dsRtn.Tables("CRT_tPenWaiReg").Rows(0).Item("LANo") = dsDb.Tables(0).Rows(0).Item("LANo")
                                dsRtn.Tables("CRT_tPenWaiReg").Rows(0).Item("Branch_Id") = dsDb.Tables(0).Rows(0).Item("Branch_Id")
                                dsRtn.Tables("CRT_tPenWaiReg").Rows(0).Item("Product_Name") = dsDb.Tables(0).Rows(0).Item("Product_Name")
                                dsRtn.Tables("CRT_tPenWaiReg").Rows(0).Item("AccNo") = dsDb.Tables(0).Rows(0).Item("AccNo")
                                dsRtn.Tables("CRT_tPenWaiReg").Rows(0).Item("Name_Of_The_Party") = dsDb.Tables(0).Rows(0).Item("Name_Of_The_Party")
                                dsRtn.Tables("CRT_tPenWaiReg").Rows(0).Item("Name_Of_Gurantor") = dsDb.Tables(0).Rows(0).Item("Name_Of_Gurantor")
                                dsRtn.Tables("CRT_tPenWaiReg").Rows(0).Item("Loan_Amount") = dsDb.Tables(0).Rows(0).Item("Loan_Amount")
                                dsRtn.Tables("CRT_tPenWaiReg").Rows(0).Item("Total_Dues") = dsDb.Tables(0).Rows(0).Item("Total_Dues")
                                dsRtn.Tables("CRT_tPenWaiReg").Rows(0).Item("Int_Penalty_Charge") = dsDb.Tables(0).Rows(0).Item("Int_Penalty_Charge")
                                dsRtn.Tables("CRT_tPenWaiReg").Rows(0).Item("Penalty_Waived") = dsDb.Tables(0).Rows(0).Item("Penalty_Waived")
                                dsRtn.Tables("CRT_tPenWaiReg").Rows(0).Item("Dat_Of_Sanction") = dsDb.Tables(0).Rows(0).Item("Dat_Of_Sanction")
                                dsRtn.Tables("CRT_tPenWaiReg").Rows(0).Item("Tot_Amt_Collected") = dsDb.Tables(0).Rows(0).Item("Tot_Amt_Collected")
                                dsRtn.Tables("CRT_tPenWaiReg").Rows(0).Item("Dat_Of_Collection") = dsDb.Tables(0).Rows(0).Item("Dat_Of_Collection")
                                dsRtn.Tables("CRT_tPenWaiReg").Rows(0).Item("Remarks") = dsDb.Tables(0).Rows(0).Item("Remarks")


                                StrRet(0) = "-1"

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

            ' Every branch except "M", which returns earlier, serialises dsRtn here, including a
            ' screen replaced in the "U" branch.
            StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg)

            Return StrRet

        Catch
            Throw
        Finally
            objtxn.FuncCloseConnection(strUnqID)
        End Try

    End Function

#End Region

    ''' <summary>
    ''' Reads the event values directly rather than through FnAssgnEvToStr, and takes the business
    ''' date from evLogDt. Element 0 is "-1" on success and "0" on failure.
    ''' </summary>
    Public Function FnDeleteFrmDB(ByVal strXml As String, Optional ByVal AllowOverride As Boolean = False) As String()
        Dim StrRet(2) As String
        Dim strBusDt As String
        Dim strTblName, strSINo As String
        Dim strHist As String

        Try
            objXMLMsg.FuncGetXMLString(strXml, ColnEntVar, dsRtn, strerrmsg, _ScrXmlSchema)

            strScrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evScrId")
            strUsrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evUsrId")
            strOPRTN = objBSyGen.FnRtnEntColValue(ColnEntVar, "evOprtnTag")
            StrMnuId = objBSyGen.FnRtnEntColValue(ColnEntVar, "evMnuId")
            strBusDt = objBSyGen.FnRtnEntColValue(ColnEntVar, "evLogDt")
            strLogDtTime = objBSyGen.FnRtnEntColValue(ColnEntVar, "evDateTime")
            ' StrOprBrId and StrBrId are both filled, from "evBrID" and "evBrId" respectively,
            ' because later code reads each field.
            StrOprBrId = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBrID")
            strlang = objBSyGen.FnRtnEntColValue(ColnEntVar, "evUsrBrwLang")
            StrBrId = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBrId")
            ' Unlike FnAssgnEvToStr, spaces are not removed here; every connection call in this
            ' method uses this same key.
            strUnqID = strUsrID & StrMnuId & strLogDtTime

            strconn = objBConfg.GetCnStr
            objtxn.FuncCreateConnection(strUnqID, strconn)
            strTblName = "INT_tAcctMst"

            strSINo = dsRtn.Tables(0).Rows(0).Item("SI_No")
            strSlNo = dsRtn.Tables(0).Rows(0).Item("SI_No")
            ' A DAL result of "-1" rolls back with E001; any other result deletes the pending
            ' records for this menu and SI_No, appends P002 and commits, in that order.
            strLclRet = objDAL.FnDeletePenalty(strUnqID, strSlNo, strHist)
            If strLclRet(0) = "-1" Then
                StrRet(0) = "0"
                strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "E001", "Error", objTDll.FNReadResource("E001", strlang, "MSG"), "")
                objtxn.FuncRollbackTransaction(strUnqID)
            Else
                strLclRet = objuna.FnDelUnAuthRecs(strUnqID, StrMnuId, strSINo, strlang)
                StrRet(0) = "-1"
                strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P002", "Process", objTDll.FNReadResource("P002", strlang, "MSG"), "")
                objtxn.FuncCommitTransaction(strUnqID)
            End If
            StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg)
            Return StrRet

        Catch
            Throw
        Finally
            ' Only the close runs here; an exception is rethrown without a rollback call in this
            ' method.
            objtxn.FuncCloseConnection(strUnqID)
        End Try


    End Function

    ' Populates the description for BrId and seller code
    Private Function FnAssignDescrFlds(ByVal ds As DataSet)
        Try
            Dim dsAddnlFlds As New DataSet
            Dim strRet() As String
            ''Branch
            If strRet(0) = "-1" Then
                dsAddnlFlds = objTheDll.FnXMLToDS(strRet(1), "")
                If Not ds.Tables("FAM_tMasterCreation").Columns.Contains("DBrID") Then
                    ds.Tables("FAM_tMasterCreation").Columns.Add("DBrID") ''BrName
                    ds.Tables("FAM_tMasterCreation").Columns.Add("DSellerCode")
                End If
                ds.Tables("LON_tInstEnt").Rows(0).Item("DBrID") = dsAddnlFlds.Tables(0).Rows(0).Item("BrName")
                ds.Tables("LON_tInstEnt").Rows(0).Item("DSellerCode") = dsAddnlFlds.Tables(0).Rows(0).Item("SellerCode")
            End If
        Catch ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Returns the list items for strPurpose as XML. The two collections are parallel: parameter
    ''' names go in colDBEnt and values in colClientEnt at the same positions, so an entry added to
    ''' one must be added to the other. Purposes other than "LCharge" send both collections empty.
    ''' </summary>
    Public Function FnRtnListItem(ByVal strPurpose As String, ByVal strxml As String) As String

        Try
            Dim colDBEnt As New Collection
            Dim colClientEnt As Collection
            colClientEnt = New Collection
            Dim dsListItem As New DataSet

            ' Parses into the class field ds, which the "LCharge" branch reads, and sets strUnqID
            ' and strconn for the connection opened next.
            FnAssgnEvToStr(strxml, ColnEntVar, ds)

            objtxn.FuncCreateConnection(strUnqID, strconn)

            If strPurpose = "LCharge" Then            'Charges list item
                ' The product ID is "Manual" when CUS_tShrAcctMst has no rows or the value is
                ' DBNull; when the column is absent, strPrdId keeps whatever value it held from an
                ' earlier call.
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
                colDBEnt.Add("@P_PrdID")
                colClientEnt.Add(strPrdId)
            End If
            ' The list component is initialised before every lookup, on the connection already
            ' opened under strUnqID.
            ObjWELNONO.FuncInitComp()
            DsObj = ObjWELNONO.FnRtnListItem(strUnqID, strPurpose, colClientEnt, colDBEnt)

            strxml = objTDll.FnDSToXML(DsObj)

            Return strxml

        Catch ex As Exception
            Throw
        Finally
            objtxn.FuncCloseConnection(strUnqID)
        End Try

    End Function

    ''' <summary>
    ''' Reacts to a change in one screen control: "TXTConstCode", "CBOCustomerType" or "TXTPrdID".
    ''' It reads branch, product and constitution code from row 0 of the screen tables, rebuilds
    ''' control flags through FntaskMember and Fntask, or appends V002 naming the field's caption.
    ''' It returns strLclRet with the screen XML in element 1.
    ''' </summary>
    Public Function FnCallFrmUIEvent(ByVal xmlstr As String, ByVal ctrlname As String, ByVal Eventname As String, Optional ByVal AllowOverride As Boolean = False)
        Try
            Dim strRet(2) As String
            Dim dsnew As New DataSet
            Dim dsProdDet As DataSet
            Dim strConstcode As Object
            Dim strConstMsgParam, strPrdMsgParam As String
            ' The status starts at "-1", which the constitution and product branches test before
            ' doing their work.
            strLclRet(0) = "-1"


            FnAssgnEvToStr(xmlstr, ColnEntVar, ds)
            objXMLMsg.FuncGetXMLString(xmlstr, ColnEntVar, dsRtn, strerrmsg, _ScrXmlSchema)

            StrBrId = dsRtn.Tables("CUS_tCusMst").Rows(0).Item("BrID")

            strPrdId = dsRtn.Tables("CUS_tShrAcctMst").Rows(0).Item("PrdID")

            strConstcode = dsRtn.Tables("CUS_tCusMst").Rows(0).Item("ConstCode")

            tranmode1 = objtxn.FuncCreateConnection(strUnqID, strconn)

            Dim Consttype As String
            'This if condition restricts the trigger
            If strConstcode <> "" And ctrlname = "TXTConstCode" Then
                If strLclRet(0) = "-1" Then
                    dsnew = objTDll.FnXMLToDS(strLclRet(1), "")
                    ' A constitution type of "Individual" maps to "I"; anything else maps to "O".
                    ' The letter goes to Fntask to choose which personal-detail controls to show.
                    If dsnew.Tables(0).Rows(0).Item("ConstType") = "Individual" Then
                        Consttype = "I"
                    Else
                        Consttype = "O"
                    End If

                    dsRtn.Tables("TBLCONTROL").Rows(0).Item("ConstypeHdn") = dsnew.Tables(0).Rows(0).Item("ConstType")

                    ' FntaskMember removes and rebuilds TBLOMTASK, so it must run before Fntask,
                    ' which appends rows; called the other way round, Fntask's rows would be lost.
                    ' A customer type other than "Member" or "Non Member" skips the rebuild, and
                    ' Fntask then appends to TBLOMTASK as received.
                    If dsRtn.Tables("CUS_tCusMst").Rows(0).Item("CustomerType") = "Member" Then
                        FntaskMember(dsRtn, "Mem")
                    ElseIf dsRtn.Tables("CUS_tCusMst").Rows(0).Item("CustomerType") = "Non Member" Then
                        FntaskMember(dsRtn, "NonMem")
                    End If

                    Fntask(dsRtn, , Consttype)
                Else
                    ' The message names the field by its caption from _ScrXmlCaption, then sets
                    ' status "0" so the response signals a validation failure.
                    StrtblNm = "CUS_tCusMst"
                    StrFldNm = "ConstCode"

                    StrMsgParam = clsXMLMessage.FnReadCaption(_ScrXmlCaption, StrtblNm, StrFldNm)
                    strerrmsg1 = objTDll.FNReadResource("V002", strlang, "MSG")
                    strConstMsgParam = clsXMLMessage.FnAssgnMsgParam(StrMsgParam, strerrmsg1)
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "V002", "VALIDATION", strConstMsgParam, "")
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
                ' A customer-type change always passes "I", so the personal-detail controls are
                ' enabled whatever the constitution.
                Fntask(dsRtn, , "I")
            End If

            If strPrdId <> "" And ctrlname = "TXTPrdID" Then
                If strLclRet(0) = "-1" Then
                    dsProdDet = New DataSet

                    If dsProdDet.Tables.Count > 0 Then

                        dsRtn.Tables("CUS_tShrAcctMst").Rows(0).Item("WhetherRepatriate") = dsProdDet.Tables(0).Rows(0).Item("HasRepatriate")

                        dsRtn.Tables("TBLCONTROL").Rows(0).Item("ShrType") = dsProdDet.Tables(0).Rows(0).Item("PrdShrtDesc")

                        If dsRtn.Tables("TBLCONTROL").Rows(0).Item("ConstypeHdn") = "Individual" Then
                            Consttype = "I"
                        Else
                            Consttype = "O"
                        End If

                        If dsRtn.Tables("CUS_tCusMst").Rows(0).Item("CustomerType") = "Member" Then
                            FntaskMember(dsRtn, "Mem")
                        ElseIf dsRtn.Tables("CUS_tCusMst").Rows(0).Item("CustomerType") = "Non Member" Then
                            FntaskMember(dsRtn, "NonMem")
                        End If

                        Fntask(dsRtn, , Consttype)
                    End If
                    If strChargeID(0) = -1 Then
                        dsChrgTmp = objTDll.FnXMLToDS(strChargeID(1), "")

                        ' Builds a pipe-separated list appended to the existing ChargeId: rows
                        ' with C1, C2 and C3 add "C1|C2|C3". Only the last row, or a single row,
                        ' is added without a trailing separator.
                        For inti = 0 To dsChrgTmp.Tables(0).Rows.Count - 1
                            If dsChrgTmp.Tables(0).Rows.Count - 1 = inti Or dsChrgTmp.Tables(0).Rows.Count = 1 Then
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

                    StrMsgParam = clsXMLMessage.FnReadCaption(_ScrXmlCaption, StrtblNm, StrFldNm)
                    strerrmsg1 = objTDll.FNReadResource("V002", strlang, "MSG")
                    strPrdMsgParam = clsXMLMessage.FnAssgnMsgParam(StrMsgParam, strerrmsg1)
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "V002", "VALIDATION", strPrdMsgParam, "")
                    strLclRet(1) = strerrmsg
                    strLclRet(0) = "0"
                End If
            End If
            strLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg)
            Return strLclRet

        Catch
            Throw
        Finally
            objtxn.FuncCloseConnection(strUnqID)
        End Try

    End Function

    ''' <summary>
    ''' Appends one TBLOMTASK row per control through FnTaskGroup, changing the dataset in place; it
    ''' has no Return, so the result is Nothing. Mode "U" or "H" means read-only, "AM" first adds
    ''' rows for TXTConstCode and TXTPrdID, and strCons chooses individual ("I") or other. TBLOMTASK
    ''' must already exist with its columns.
    ''' </summary>
    Public Function Fntask(ByVal ds As DataSet, Optional ByVal strmode As String = "", Optional ByVal strCons As String = "I") As DataSet
        Try
            Dim blnIsAutoGenInsAcct As Boolean

            blnIsAutoGenInsAcct = False

            If strmode = "U" Then
                strmode = "ReadOnly"
            End If

            If strmode = "H" Then
                strmode = "ReadOnly"
            End If

            If strmode = "AM" Then
                FnTaskGroup(ds, "TXTConstCode", "y"c, "y"c, "y"c, "n"c, "n"c, , True)
                FnTaskGroup(ds, "TXTPrdID", "y"c, "y"c, "y"c, "n"c, "n"c, , True)
            End If


            ' Flags are enable, visible, read-only, row-hide, clear. Editable mode: "I" enables
            ' and shows the 17 personal-detail controls; any other value hides them and their
            ' rows.
            If strmode <> "ReadOnly" Then
                If strCons = "I" Then
                    FnTaskGroup(ds, "CBOEducation", "y"c, "y"c, "n"c, "n"c, "n"c, , True)
                    FnTaskGroup(ds, "CBOOccupation", "y"c, "y"c, "n"c, "n"c, "n"c, , True)
                    FnTaskGroup(ds, "CBOProffession", "y"c, "y"c, "n"c, "n"c, "n"c, , True)
                    FnTaskGroup(ds, "CBOEmployedIn", "y"c, "y"c, "n"c, "n"c, "n"c, , True)
                    FnTaskGroup(ds, "CBOGrade", "y"c, "y"c, "n"c, "n"c, "n"c, , True)
                    FnTaskGroup(ds, "TXTEmployersName", "y"c, "y"c, "n"c, "n"c, "n"c, , True)
                    FnTaskGroup(ds, "CBOHeadofthefamily", "y"c, "y"c, "n"c, "n"c, "n"c, , True)
                    FnTaskGroup(ds, "CBOMaritalStatus", "y"c, "y"c, "n"c, "n"c, "n"c, , True)
                    FnTaskGroup(ds, "CBOSurType", "y"c, "y"c, "n"c, "n"c, "n"c, , True)
                    FnTaskGroup(ds, "TXTMemFatHusLName", "y"c, "y"c, "n"c, "n"c, "n"c, , True)
                    FnTaskGroup(ds, "CBOTitle", "y"c, "y"c, "n"c, "n"c, "n"c, , True)
                    FnTaskGroup(ds, "TXTInitial_CUS_tDependentDetl", "y"c, "y"c, "n"c, "n"c, "n"c, , True)
                    FnTaskGroup(ds, "TXTDepndLName", "y"c, "y"c, "n"c, "n"c, "n"c, , True)
                    FnTaskGroup(ds, "CBODepndReln", "y"c, "y"c, "n"c, "n"c, "n"c, , True)
                    FnTaskGroup(ds, "TTDDepndDOB_TEXT", "y"c, "y"c, "n"c, "n"c, "n"c, , True)
                    FnTaskGroup(ds, "DivGRDDetail", "y"c, "y"c, "n"c, "n"c, "n"c, , True)
                    FnTaskGroup(ds, "btnAddToGRDDetail", "y"c, "y"c, "n"c, "n"c, "n"c, , True)
                Else
                    FnTaskGroup(ds, "CBOEducation", "n"c, "n"c, "n"c, "y"c, "n"c, , True)
                    FnTaskGroup(ds, "CBOOccupation", "n"c, "n"c, "n"c, "y"c, "n"c, , True)
                    FnTaskGroup(ds, "CBOProffession", "n"c, "n"c, "n"c, "y"c, "n"c, , True)
                    FnTaskGroup(ds, "CBOEmployedIn", "n"c, "n"c, "n"c, "y"c, "n"c, , True)
                    FnTaskGroup(ds, "CBOGrade", "n"c, "n"c, "n"c, "y"c, "n"c, , True)
                    FnTaskGroup(ds, "TXTEmployersName", "n"c, "n"c, "n"c, "y"c, "n"c, , True)
                    FnTaskGroup(ds, "CBOHeadofthefamily", "n"c, "n"c, "n"c, "y"c, "n"c, , True)
                    FnTaskGroup(ds, "CBOMaritalStatus", "n"c, "n"c, "n"c, "y"c, "n"c, , True)
                    FnTaskGroup(ds, "CBOSurType", "n"c, "n"c, "n"c, "y"c, "n"c, , True)
                    FnTaskGroup(ds, "TXTMemFatHusLName", "n"c, "n"c, "n"c, "y"c, "n"c, , True)
                    FnTaskGroup(ds, "CBOTitle", "n"c, "n"c, "n"c, "y"c, "n"c, , True)
                    FnTaskGroup(ds, "TXTInitial_CUS_tDependentDetl", "n"c, "n"c, "n"c, "y"c, "n"c, , True)
                    FnTaskGroup(ds, "TXTDepndLName", "n"c, "n"c, "n"c, "y"c, "n"c, , True)
                    FnTaskGroup(ds, "CBODepndReln", "n"c, "n"c, "n"c, "y"c, "n"c, , True)
                    FnTaskGroup(ds, "TTDDepndDOB_TEXT", "n"c, "n"c, "n"c, "y"c, "n"c, , True)
                    FnTaskGroup(ds, "DivGRDDetail", "n"c, "n"c, "n"c, "y"c, "n"c, , True)
                    FnTaskGroup(ds, "btnAddToGRDDetail", "n"c, "n"c, "n"c, "y"c, "n"c, , True)
                End If
            Else
                ' Read-only mode: "I" shows the 17 controls disabled and read-only; any other
                ' value hides their rows and marks them read-only.
                If strCons = "I" Then


                    FnTaskGroup(ds, "CBOEducation", "n"c, "y"c, "y"c, "n"c, "n"c, , True)
                    FnTaskGroup(ds, "CBOOccupation", "n"c, "y"c, "y"c, "n"c, "n"c, , True)
                    FnTaskGroup(ds, "CBOProffession", "n"c, "y"c, "y"c, "n"c, "n"c, , True)
                    FnTaskGroup(ds, "CBOEmployedIn", "n"c, "y"c, "y"c, "n"c, "n"c, , True)
                    FnTaskGroup(ds, "CBOGrade", "n"c, "y"c, "y"c, "n"c, "n"c, , True)
                    FnTaskGroup(ds, "TXTEmployersName", "n"c, "y"c, "y"c, "n"c, "n"c, , True)
                    FnTaskGroup(ds, "CBOHeadofthefamily", "n"c, "y"c, "y"c, "n"c, "n"c, , True)
                    FnTaskGroup(ds, "CBOMaritalStatus", "n"c, "y"c, "y"c, "n"c, "n"c, , True)
                    FnTaskGroup(ds, "CBOSurType", "n"c, "y"c, "y"c, "n"c, "n"c, , True)
                    FnTaskGroup(ds, "TXTMemFatHusLName", "n"c, "y"c, "y"c, "n"c, "n"c, , True)
                    FnTaskGroup(ds, "CBOTitle", "n"c, "y"c, "y"c, "n"c, "n"c, , True)
                    FnTaskGroup(ds, "TXTInitial_CUS_tDependentDetl", "n"c, "y"c, "y"c, "n"c, "n"c, , True)
                    FnTaskGroup(ds, "TXTDepndLName", "n"c, "y"c, "y"c, "n"c, "n"c, , True)
                    FnTaskGroup(ds, "CBODepndReln", "n"c, "y"c, "y"c, "n"c, "n"c, , True)
                    FnTaskGroup(ds, "TTDDepndDOB_TEXT", "n"c, "y"c, "y"c, "n"c, "n"c, , True)
                    FnTaskGroup(ds, "DivGRDDetail", "n"c, "y"c, "y"c, "n"c, "n"c, , True)
                    FnTaskGroup(ds, "btnAddToGRDDetail", "n"c, "y"c, "y"c, "n"c, "n"c, , True)

                Else
                    FnTaskGroup(ds, "CBOEducation", "n"c, "n"c, "y"c, "y"c, "n"c, , True)
                    FnTaskGroup(ds, "CBOOccupation", "n"c, "n"c, "y"c, "y"c, "n"c, , True)
                    FnTaskGroup(ds, "CBOProffession", "n"c, "n"c, "y"c, "y"c, "n"c, , True)
                    FnTaskGroup(ds, "CBOEmployedIn", "n"c, "n"c, "y"c, "y"c, "n"c, , True)
                    FnTaskGroup(ds, "CBOGrade", "n"c, "n"c, "y"c, "y"c, "n"c, , True)
                    FnTaskGroup(ds, "TXTEmployersName", "n"c, "n"c, "y"c, "y"c, "n"c, , True)
                    FnTaskGroup(ds, "CBOHeadofthefamily", "n"c, "n"c, "y"c, "y"c, "n"c, , True)
                    FnTaskGroup(ds, "CBOMaritalStatus", "n"c, "n"c, "y"c, "y"c, "n"c, , True)
                    FnTaskGroup(ds, "CBOSurType", "n"c, "n"c, "y"c, "y"c, "n"c, , True)
                    FnTaskGroup(ds, "TXTMemFatHusLName", "n"c, "n"c, "y"c, "y"c, "n"c, , True)
                    FnTaskGroup(ds, "CBOTitle", "n"c, "n"c, "y"c, "y"c, "n"c, , True)
                    FnTaskGroup(ds, "TXTInitial_CUS_tDependentDetl", "n"c, "n"c, "y"c, "y"c, "n"c, , True)
                    FnTaskGroup(ds, "TXTDepndLName", "n"c, "n"c, "y"c, "y"c, "n"c, , True)
                    FnTaskGroup(ds, "CBODepndReln", "n"c, "n"c, "y"c, "y"c, "n"c, , True)
                    FnTaskGroup(ds, "TTDDepndDOB_TEXT", "n"c, "n"c, "y"c, "y"c, "n"c, , True)
                    FnTaskGroup(ds, "DivGRDDetail", "n"c, "n"c, "y"c, "y"c, "n"c, , True)
                    FnTaskGroup(ds, "btnAddToGRDDetail", "n"c, "n"c, "y"c, "y"c, "n"c, , True)
                End If
            End If
        Catch ex As Exception
            Throw
        End Try
    End Function




    ''' <summary>
    ''' Rebuilds TBLOMTASK from scratch and appends rows for the account and repatriation controls:
    ''' "Mem" shows them, "NonMem" hides them, and any other value leaves only the blank row. The
    ''' dataset is changed in place and Nothing is returned. Callers in this class pass no mode, so
    ''' the editable set is used.
    ''' </summary>
    Public Function FntaskMember(ByVal ds As DataSet, Optional ByVal strCusType As String = "", Optional ByVal strmode As String = "") As DataSet
        Try
            Dim blnIsAutoGenInsAcct As Boolean

            blnIsAutoGenInsAcct = False

            ' DataTableCollection.Remove throws when no table of that name exists, so the incoming
            ' screen must already contain TBLOMTASK.
            ds.Tables.Remove("TBLOMTASK")
            ds.Tables.Add("TBLOMTASK")
            Dim drTask As DataRow
            drTask = ds.Tables("TBLOMTASK").NewRow
            ' This blank first row stays blank: FnTaskGroup with IsNewDataRow True writes at index
            ' Rows.Count, so the first control goes to row 1.
            ds.Tables("TBLOMTASK").Rows.Add(drTask)

            Dim tmpcol As DataColumnCollection

            tmpcol = ds.Tables("TBLOMTASK").Columns

            With tmpcol
                .Add("CTLID", System.Type.GetType("System.String"))
                .Add("ENABLE", System.Type.GetType("System.String"))
                .Add("VISIBLE", System.Type.GetType("System.String"))
                .Add("READONLY", System.Type.GetType("System.String"))
                .Add("ROWHIDE", System.Type.GetType("System.String"))
                .Add("CLEARCTL", System.Type.GetType("System.String"))
                .Add("FOCUSTOCTRL", System.Type.GetType("System.String"))

            End With

            Dim AccessMode As String
            AccessMode = ""
            If strCusType = "Mem" Then
                AccessMode = "ShowMemDet"
            ElseIf strCusType = "NonMem" Then
                AccessMode = "HideMemDet"
            Else
                AccessMode = ""
            End If

            If strmode = "U" Then
                strmode = "ReadOnly"
            End If

            If strmode = "H" Then
                strmode = "ReadOnly"
            End If
            ' For members the repatriation controls follow WhetherRepatriate in row 0 of
            ' CUS_tShrAcctMst: "Yes" shows them; any other value hides their rows.
            If AccessMode = "ShowMemDet" Then
                If strmode = "ReadOnly" Then
                    FnTaskGroup(ds, "TXTAltID", "n"c, "y"c, "n"c, "n"c, "n"c, , True)
                    FnTaskGroup(ds, "TXTPrdID", "n"c, "y"c, "n"c, "n"c, "n"c, , True)
                    FnTaskGroup(ds, "LBLAcctID", "n"c, "y"c, "y"c, "n"c, "n"c, , True)
                    FnTaskGroup(ds, "CBOWhetherRepatriate", "n"c, "y"c, "y"c, "n"c, "n"c, , True)
                    FnTaskGroup(ds, "CBOAcctCyID", "n"c, "y"c, "n"c, "n"c, "n"c, , True)
                    FnTaskGroup(ds, "CKLChargeId", "n"c, "y"c, "n"c, "n"c, "n"c, , True)
                    If ds.Tables("CUS_tShrAcctMst").Rows(0).Item("WhetherRepatriate") = "Yes" Then
                        FnTaskGroup(ds, "TXTPlaceOfLanding", "n"c, "y"c, "n"c, "n"c, "n"c, , True)
                        FnTaskGroup(ds, "TTDDtOfLandingIndia_TEXT", "n"c, "y"c, "n"c, "n"c, "n"c, , True)
                        FnTaskGroup(ds, "TTDDtOfLeaving_TEXT", "n"c, "y"c, "n"c, "n"c, "n"c, , True)
                        FnTaskGroup(ds, "TXTRepatriateCountry", "n"c, "y"c, "n"c, "n"c, "n"c, , True)
                        FnTaskGroup(ds, "TXTConstituent", "n"c, "y"c, "n"c, "n"c, "n"c, , True)
                        FnTaskGroup(ds, "TTFTXTConstituent", "n"c, "y"c, "n"c, "n"c, "n"c, , True)
                    Else
                        FnTaskGroup(ds, "TXTRepatriateCountry", "n"c, "n"c, "n"c, "y"c, "n"c, , True)
                        FnTaskGroup(ds, "TTDDtOfLeaving_TEXT", "n"c, "n"c, "n"c, "y"c, "n"c, , True)
                        FnTaskGroup(ds, "TTDDtOfLandingIndia_TEXT", "n"c, "n"c, "n"c, "y"c, "n"c, , True)
                        FnTaskGroup(ds, "TXTPlaceOfLanding", "n"c, "n"c, "n"c, "y"c, "n"c, , True)
                        FnTaskGroup(ds, "TXTConstituent", "n"c, "n"c, "n"c, "y"c, "n"c, , True)
                        FnTaskGroup(ds, "TTFTXTConstituent", "n"c, "n"c, "n"c, "y"c, "n"c, , True)

                    End If

                Else
                    FnTaskGroup(ds, "TXTAltID", "y"c, "y"c, "n"c, "n"c, "n"c, , True)
                    FnTaskGroup(ds, "TXTPrdID", "y"c, "y"c, "n"c, "n"c, "n"c, , True)
                    FnTaskGroup(ds, "LBLAcctID", "y"c, "y"c, "y"c, "n"c, "n"c, , True)
                    FnTaskGroup(ds, "CBOWhetherRepatriate", "y"c, "y"c, "y"c, "n"c, "n"c, , True)
                    FnTaskGroup(ds, "CBOAcctCyID", "y"c, "y"c, "n"c, "n"c, "n"c, , True)
                    FnTaskGroup(ds, "CKLChargeId", "y"c, "y"c, "n"c, "n"c, "n"c, , True)
                    If ds.Tables("CUS_tShrAcctMst").Rows(0).Item("WhetherRepatriate") = "Yes" Then
                        FnTaskGroup(ds, "TXTPlaceOfLanding", "y"c, "y"c, "n"c, "n"c, "n"c, , True)
                        FnTaskGroup(ds, "TTDDtOfLandingIndia_TEXT", "y"c, "y"c, "n"c, "n"c, "n"c, , True)
                        FnTaskGroup(ds, "TTDDtOfLeaving_TEXT", "y"c, "y"c, "n"c, "n"c, "n"c, , True)
                        FnTaskGroup(ds, "TXTRepatriateCountry", "y"c, "y"c, "n"c, "n"c, "n"c, , True)
                        FnTaskGroup(ds, "TXTConstituent", "y"c, "y"c, "n"c, "n"c, "n"c, , True)
                        FnTaskGroup(ds, "TTFTXTConstituent", "y"c, "y"c, "n"c, "n"c, "n"c, , True)
                    Else
                        FnTaskGroup(ds, "TXTRepatriateCountry", "y"c, "n"c, "n"c, "y"c, "n"c, , True)
                        FnTaskGroup(ds, "TTDDtOfLeaving_TEXT", "y"c, "n"c, "n"c, "y"c, "n"c, , True)
                        FnTaskGroup(ds, "TTDDtOfLandingIndia_TEXT", "y"c, "n"c, "n"c, "y"c, "n"c, , True)
                        FnTaskGroup(ds, "TXTPlaceOfLanding", "y"c, "n"c, "n"c, "y"c, "n"c, , True)
                        FnTaskGroup(ds, "TXTConstituent", "y"c, "n"c, "n"c, "y"c, "n"c, , True)
                        FnTaskGroup(ds, "TTFTXTConstituent", "y"c, "n"c, "n"c, "y"c, "n"c, , True)
                    End If
                End If
            ElseIf AccessMode = "HideMemDet" Then
                ' Non-members get 11 controls hidden with their rows; TTFTXTConstituent, which the
                ' member branches set, gets no row here.
                FnTaskGroup(ds, "TXTAltID", "y"c, "n"c, "n"c, "y"c, "n"c, , True)
                FnTaskGroup(ds, "TXTPrdID", "y"c, "n"c, "n"c, "y"c, "n"c, , True)
                FnTaskGroup(ds, "LBLAcctID", "y"c, "n"c, "y"c, "y"c, "n"c, , True)
                FnTaskGroup(ds, "CBOWhetherRepatriate", "y"c, "n"c, "y"c, "y"c, "n"c, , True)
                FnTaskGroup(ds, "TXTRepatriateCountry", "y"c, "n"c, "n"c, "y"c, "n"c, , True)
                FnTaskGroup(ds, "TTDDtOfLeaving_TEXT", "y"c, "n"c, "n"c, "y"c, "n"c, , True)
                FnTaskGroup(ds, "TTDDtOfLandingIndia_TEXT", "y"c, "n"c, "n"c, "y"c, "n"c, , True)
                FnTaskGroup(ds, "TXTPlaceOfLanding", "y"c, "n"c, "n"c, "y"c, "n"c, , True)
                FnTaskGroup(ds, "CBOAcctCyID", "y"c, "n"c, "n"c, "y"c, "n"c, , True)
                FnTaskGroup(ds, "TXTConstituent", "y"c, "n"c, "n"c, "y"c, "n"c, , True)
                FnTaskGroup(ds, "CKLChargeId", "y"c, "n"c, "n"c, "y"c, "n"c, , True)
            End If

        Catch ex As Exception
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Read by every FuncGetXMLString call and copied to the business-layer object in FnFetchFrmDB.
    ''' </summary>
    Public Property ScrXmlSchema() As String
        Get
            Return _ScrXmlSchema
        End Get
        Set(ByVal Value As String)
            _ScrXmlSchema = Value
        End Set
    End Property
    Public Property ScrXmlCaption() As String                       'Caption file assigned to the BL variable
        Get
            Return _ScrXmlCaption
        End Get
        Set(ByVal Value As String)
            _ScrXmlCaption = Value
        End Set
    End Property

    ''' <summary>
    ''' Returns the next value of the sequence named by Purpose. When the current value is empty the
    ''' sequence is first initialised with the fixed arguments shown and the next value uses the
    ''' prefix and suffix; otherwise only the location is passed. The result XML is parsed and the
    ''' "Value" column of its first row returned.
    ''' </summary>
    Public Function FnSeqNoGen(ByVal strUnqID As String, ByVal Purpose As String, ByVal strlocation As String, Optional ByVal strPrefx As String = "", Optional ByVal strSuffx As String = "") As String

        'SeqNo:Document Sequence Number '''Purpose Tag Naming Conventions {EV - Event / SI- SubInventory / MI - Main Inventory}
        Try
            Dim strCurrent, StrNext As String
            With objseq
                strCurrent = .GetCurrentValue(strUnqID, Purpose, "")
                If strCurrent = "" Then
                    .InitializeSeqProperties(strUnqID, Purpose, 1, 1, "", "", 1, "", "", "", "", 0)
                    StrNext = .GetNextValue(strUnqID, Purpose, strPrefx, strSuffx, "")
                    Return objTDll.FnXMLToDS(StrNext, "").Tables(0).Rows(0)("Value")
                Else
                    StrNext = .GetNextValue(strUnqID, Purpose, strlocation)
                    Return objTDll.FnXMLToDS(StrNext, "").Tables(0).Rows(0)("Value")
                End If
            End With
        Catch
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Writes the flags for one control into a TBLOMTASK row. A flag left as Nothing becomes an
    ''' empty string, as does a focus target that is Nothing or empty. TBLOMTASK must already have
    ''' the seven columns that FntaskMember creates.
    ''' </summary>
    Public Function FnTaskGroup(ByRef dsTask As DataSet, ByVal CtlID As String, Optional ByVal yRnEnable As Char = Nothing, Optional ByVal yRnVisible As Char = Nothing, Optional ByVal yRnReadOnly As Char = Nothing, Optional ByVal yRnRowHide As Char = Nothing, Optional ByVal yRnClearCtl As Char = Nothing, Optional ByVal FocusToCtlID As String = Nothing, Optional ByVal IsNewDataRow As Boolean = False)

        Try
            Dim CtlCount As Integer
            Dim drTask As DataRow

            ' With IsNewDataRow True a row is appended and written: 3 rows give index 2, then 3,
            ' so a fourth row is added at index 3. With False the last row is overwritten, and on
            ' an empty table the index is -1 and the row access throws.
            CtlCount = dsTask.Tables("TBLOMTASK").Rows.Count - 1

            If IsNewDataRow = True Then
                CtlCount = CtlCount + 1
                If dsTask.Tables("TBLOMTASK").Rows.Count <= CtlCount Then
                    drTask = dsTask.Tables("TBLOMTASK").NewRow
                    dsTask.Tables("TBLOMTASK").Rows.Add(drTask)
                End If
            End If

            dsTask.Tables("TBLOMTASK").Rows(CtlCount).Item("CTLID") = CtlID

            If yRnEnable <> Nothing Then
                dsTask.Tables("TBLOMTASK").Rows(CtlCount).Item("ENABLE") = yRnEnable
            Else
                dsTask.Tables("TBLOMTASK").Rows(CtlCount).Item("ENABLE") = ""
            End If

            If yRnVisible <> Nothing Then
                dsTask.Tables("TBLOMTASK").Rows(CtlCount).Item("VISIBLE") = yRnVisible
            Else
                dsTask.Tables("TBLOMTASK").Rows(CtlCount).Item("VISIBLE") = ""
            End If

            If yRnReadOnly <> Nothing Then
                dsTask.Tables("TBLOMTASK").Rows(CtlCount).Item("READONLY") = yRnReadOnly
            Else
                dsTask.Tables("TBLOMTASK").Rows(CtlCount).Item("READONLY") = ""
            End If

            If yRnRowHide <> Nothing Then
                dsTask.Tables("TBLOMTASK").Rows(CtlCount).Item("ROWHIDE") = yRnRowHide
            Else
                dsTask.Tables("TBLOMTASK").Rows(CtlCount).Item("ROWHIDE") = ""
            End If

            If yRnClearCtl <> Nothing Then
                dsTask.Tables("TBLOMTASK").Rows(CtlCount).Item("CLEARCTL") = yRnClearCtl
            Else
                dsTask.Tables("TBLOMTASK").Rows(CtlCount).Item("CLEARCTL") = ""
            End If

            If FocusToCtlID <> Nothing Then
                dsTask.Tables("TBLOMTASK").Rows(CtlCount).Item("FOCUSTOCTRL") = FocusToCtlID
            Else
                dsTask.Tables("TBLOMTASK").Rows(CtlCount).Item("FOCUSTOCTRL") = ""
            End If

        Catch
            Throw
        End Try

    End Function

    ''' <summary>
    ''' Reads the next value for the purpose and branch, writes it back with SetNextValue, and
    ''' returns the value the write reports when "Changed" is not "0", otherwise the value read.
    ''' With no table or no row it returns Nothing.
    ''' </summary>
    Private Function FnSetAutoNum(ByVal strUnqID As String, ByVal strPurpose As String, ByVal strBrID As String)


        Try
            Dim DsGetNextId, DsSetNextVal As New DataSet
            Dim StrUpdRefID As String
            With objseq
                DsGetNextId = objTDll.FnXMLToDS(.GetNextValue(strUnqID, strPurpose, strBrID), "")
                If DsGetNextId.Tables.Count > 0 Then
                    If DsGetNextId.Tables(0).Rows.Count > 0 Then
                        StrUpdRefID = DsGetNextId.Tables(0).Rows(0)("Value")
                        DsSetNextVal = objTDll.FnXMLToDS(.SetNextValue(strUnqID, StrUpdRefID, strPurpose, "", strBrID), "")
                        If DsSetNextVal.Tables(0).Rows(0)("Changed") <> "0" Then         'Updated Successfully
                            StrUpdRefID = DsSetNextVal.Tables(0).Rows(0)("Value")
                        End If
                        Return StrUpdRefID
                    End If
                End If
            End With
        Catch
            Throw
        Finally

        End Try
    End Function
    ''' <summary>
    ''' Reads the next value at the branch in StrBrId without calling SetNextValue, so repeated
    ''' calls can return the same number. It returns Nothing when the first table has no rows, and
    ''' throws when the result has no table.
    ''' </summary>
    Private Function FnGetAutoNum(ByVal strUnqID As String, ByVal strPurpose As String)
        Try
            Dim DsGetNextId, DsSetNextVal As New DataSet
            Dim StrUpdRefID As String
            With objseq

                DsGetNextId = objTDll.FnXMLToDS(.GetNextValue(strUnqID, strPurpose, StrBrId), "")

                If DsGetNextId.Tables(0).Rows.Count > 0 Then
                    StrUpdRefID = DsGetNextId.Tables(0).Rows(0)("Value")
                    Return StrUpdRefID
                End If
            End With
        Catch
            Throw

        Finally

        End Try
    End Function
    ''' <summary>
    ''' Adds audit and approval columns to the ITEMDET table of the given XML and returns it in
    ''' attribute format. "NC"/"GC" and "A" set the approval fields and purpose, ID and sub-ID; "MC"
    ''' sets only the modifier fields; every tag, including others, gets CRTDBY and CRTDDT.
    ''' </summary>
    Private Function FnAssignAddsToDS(ByVal Purp As String, ByVal KeyFldID As String, ByVal SubID As String, ByVal strAddsXml As String, ByVal AccessdDt As String, ByVal AccessdBy As String, ByVal Oprtn As String) As String
        Dim dsAdded As New DataSet
        Dim AddsXml As String
        Dim tmpaddCls As New DataTable
        Dim RetAuth(2) As String

        Try
            dsAdded = objTDll.FnXMLToDS(strAddsXml, "")
            ''Need to chk for "A" also here
            If Oprtn = "NC" Or Oprtn = "GC" Then
                ' A result of "0" marks the item approved by "Auto" with the access date; any
                ' other result leaves it unapproved with SENDTOEDIT "Y".
                RetAuth = objuna.FnChkApprv(strUnqID, StrMnuId)
                If RetAuth(0) = "0" Then
                    Call FnAssignToDS(dsAdded, "LSTAPPRVDBY", "Auto", "ITEMDET")
                    Call FnAssignToDS(dsAdded, "LSTAPPRVDDT", AccessdDt, "ITEMDET")
                    Call FnAssignToDS(dsAdded, "APPROVE", "Y", "ITEMDET")
                    Call FnAssignToDS(dsAdded, "REJECT", "N", "ITEMDET")
                    Call FnAssignToDS(dsAdded, "SENDTOEDIT", "N", "ITEMDET")
                Else
                    Call FnAssignToDS(dsAdded, "LSTAPPRVDBY", "", "ITEMDET")
                    Call FnAssignToDS(dsAdded, "LSTAPPRVDDT", "", "ITEMDET")
                    Call FnAssignToDS(dsAdded, "APPROVE", "N", "ITEMDET")
                    Call FnAssignToDS(dsAdded, "REJECT", "", "ITEMDET")
                    Call FnAssignToDS(dsAdded, "SENDTOEDIT", "Y", "ITEMDET")
                End If
                Call FnAssignToDS(dsAdded, "PURPOSE", Purp, "ITEMDET")
                Call FnAssignToDS(dsAdded, "ID", KeyFldID, "ITEMDET")
                Call FnAssignToDS(dsAdded, "SUBID", SubID, "ITEMDET")
            Else
                If Oprtn = "MC" Then
                    Call FnAssignToDS(dsAdded, "LSTMODBY", AccessdBy, "ITEMDET")
                    Call FnAssignToDS(dsAdded, "LSTMODDT", AccessdDt, "ITEMDET")
                Else
                    If Oprtn = "A" Then
                        RetAuth = objuna.FnChkApprv(strUnqID, StrMnuId)
                        If RetAuth(0) = "0" Then
                            Call FnAssignToDS(dsAdded, "LSTAPPRVDBY", "Auto", "ITEMDET")
                            Call FnAssignToDS(dsAdded, "LSTAPPRVDDT", AccessdDt, "ITEMDET")
                            Call FnAssignToDS(dsAdded, "APPROVE", "Y", "ITEMDET")
                            Call FnAssignToDS(dsAdded, "REJECT", "N", "ITEMDET")
                            Call FnAssignToDS(dsAdded, "SENDTOEDIT", "N", "ITEMDET")
                        Else
                            ' Here the approver name and date stay as received; only the approve,
                            ' reject and send-to-edit flags are set.
                            Call FnAssignToDS(dsAdded, "APPROVE", "Y", "ITEMDET")
                            Call FnAssignToDS(dsAdded, "REJECT", "N", "ITEMDET")
                            Call FnAssignToDS(dsAdded, "SENDTOEDIT", "N", "ITEMDET")
                        End If
                        Call FnAssignToDS(dsAdded, "PURPOSE", Purp, "ITEMDET")
                        Call FnAssignToDS(dsAdded, "ID", KeyFldID, "ITEMDET")
                        Call FnAssignToDS(dsAdded, "SUBID", SubID, "ITEMDET")
                    End If
                End If
            End If
            Call FnAssignToDS(dsAdded, "CRTDBY", AccessdBy, "ITEMDET")
            Call FnAssignToDS(dsAdded, "CRTDDT", AccessdDt, "ITEMDET")
            AddsXml = objTDll.FnXMLInAttrFrmt(dsAdded)
            Return AddsXml
        Catch
            Throw
        End Try
    End Function
    ''' <summary>
    ''' When the column is missing it is added as a string and every row gets the value; when it
    ''' exists only the row at index inti is written. An empty value writes nothing, leaving a new
    ''' column DBNull and an existing one unchanged.
    ''' </summary>
    Private Function FnAssignToDS(ByRef DSet As DataSet, ByVal ItmName As String, ByVal ItmVal As String, Optional ByVal TblNumber As String = "0")
        Try
            Dim i As Integer
            If Not (DSet.Tables(TblNumber).Columns.Contains(ItmName)) Then
                DSet.Tables(TblNumber).Columns.Add(ItmName, System.Type.GetType("System.String"))
                For i = 0 To DSet.Tables(TblNumber).Rows.Count - 1
                    If ItmVal <> "" Then
                        DSet.Tables(TblNumber).Rows(i)(ItmName) = ItmVal.ToString
                    End If
                Next
            Else

                If ItmVal <> "" Then
                    DSet.Tables(TblNumber).Rows(inti)(ItmName) = ItmVal.ToString
                End If
            End If
        Catch ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Adds the column unconditionally, so a name that already exists makes
    ''' DataColumnCollection.Add throw; the table needs at least one row for the write to row 0.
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
    ''' Unlike FnAssignToDS, an existing column is overwritten in every row, not one. An empty value
    ''' still writes nothing, so a new column stays DBNull and existing values are kept.
    ''' </summary>
    Private Function FnAssignToDSApp(ByRef DSet As DataSet, ByVal strItmName As String, ByVal strItmVal As String, Optional ByVal StrTblNum As String = "0")
        'Function to Add new fields or assign a new value in table, if field already exists
        'If value is not passed, the value is set as blank string so as the fields could be appended as they may be blank when passed.
        Dim i As Integer
        Dim blnItemExists As Boolean = False
        Try
            For i = 0 To DSet.Tables(StrTblNum).Columns.Count - 1
                If DSet.Tables(StrTblNum).Columns.Item(i).ColumnName = strItmName Then
                    blnItemExists = True
                    Exit For
                End If
            Next
            If blnItemExists = False Then
                DSet.Tables(StrTblNum).Columns.Add(strItmName, System.Type.GetType("System.String"))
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
