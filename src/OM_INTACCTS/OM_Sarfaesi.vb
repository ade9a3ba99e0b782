Imports System.Data
Imports System.Data.SqlClient
Imports System.Math
Imports WELNONOFRW.FRW.TTXMLMessage
Imports WELNONO.FRW.CBS_Config
Imports WELNONO.ENT.Security
Imports WELNONO.ENT.Types
Imports WELNONOFRW.FRW.TTUnAuthorized
Imports WELNONOFRW.FRW.TTSeqCreator
Imports TTDataAccess.FRW.TTDataAccess
Imports WELNONOFRW.FRW.TTDeveloper
Imports WELNONO.DAL_Address.OM_Address.CUS
Imports WELNONOFRW.FRW.TTDraft
Imports TTDataAccess
Imports WELNONO.INTACCTS.BL
Imports WELNONO.INTACCTS.DAL
Imports WELNONO.DAL_WELNONO
Namespace OM_INTACCTS
''' <summary>
''' All request data lives in instance fields that each entry point overwrites, and the helper
''' objects below are shared by every method, so two calls running at once on one instance would
''' overwrite each other's state.
''' </summary>
Public Class OM_Sarfaesi
    ''' <summary>
    ''' Roles of the helper objects used below: objBbkConfig supplies the connection string,
    ''' objWELNONOGEN reads and changes environment values, objXMLMsg converts between screen XML
    ''' and DataSets and appends messages, objDAL runs this screen's queries and updates, objTxn
    ''' owns the connection and transaction under a string key, objuna and objUnAuth manage the
    ''' pending-approval queue, objseq issues sequence numbers, and objTDll and objTheDll convert
    ''' XML and DataSets and read message text by code and language.
    ''' </summary>
    Dim objBbkConfig As New WELNONOFRW.FRW.CBS_Config.CBS_Config
    Dim objseq As New DAComCon_SeqCreator
    Dim objAdds As New DAL_Address
    Dim objBSyGen As New WELNONO.WELNONOGEN.clsWELNONOGEN
    Dim objDALBSy As New DAL_WELNONO.clsWELNONO
    Dim objBL As New WELNONO.INTACCTS.BL.BL_ChngAcctStatus
    Dim objXMLMsg As New clsXMLMessage
    Dim objDAL As New WELNONO.INTACCTS.DAL.DAL_Sarfaesi
    Dim objTxn As New DAComCon
    Dim objBConfg As New WELNONOFRW.FRW.CBS_Config.CBS_Config
    Dim objSeqGen As New WELNONOFRW.FRW.TTSeqCreator.DAComCon_SeqCreator
    Dim objUnAuth As New WELNONOFRW.FRW.TTUnAuthorized.TTUnAuthorized
    Dim objTTDepr As New StrManip
    Dim objTDll As New StrManip
    Dim objDrafts As New DAL_Draft
    Dim objuna As New TTUnAuthorized()
    Dim objadd As New DAL_Address
    Dim objWELNONOGEN As New WELNONO.WELNONOGEN.clsWELNONOGEN
    Dim ObjWELNONO As New DAL_WELNONO.clsWELNONO
    Dim objTheDll As New StrManip
    '=============================================== ============================================================================================
    '     Initialise Page...
    '==========================================================================================================================================
    Public Function FnInitPage(ByVal strXml As String, Optional ByVal AllowOverride As Boolean = False) As String()
        ' Prepares the first load of the screen: the request is parsed once into the local DSTmp
        ' so FnAssgnEvToStr fills the shared fields, then again into dsRtn, the user's branch from
        ' evBrId is copied into TBLCONTROL.OprBrID, and "-1" is returned with the rebuilt XML; no
        ' database work happens here.
        Try
            Dim DSTmp As New DataSet
            Dim StrTmp(2) As String
            '******************************************************************************************************
            DSTmp.DataSetName = "DETAIL"
            FnAssgnEvToStr(strXml, ColnEntVar, DSTmp)
            objXMLMsg.FuncGetXMLString(strXml, ColnEntVar, dsRtn, strerrmsg, _ScrXmlSchema)
            'Putting the Branch Code of User in the dsRtn
            dsRtn.Tables("TBLCONTROL").Rows(0)("OprBrID") = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evBrId")
            StrTmp(0) = "-1"
            StrTmp(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg)
            Return (StrTmp)
        Catch
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Environment values for the current request, such as evUsrId, evMnuId, evOprtnTag and evBrId;
    ''' it is handed to FuncGetXMLString before any FnRtnEntColValue lookup, and the lookups read it
    ''' by key name.
    ''' </summary>
    Private Dim ColnEntVar() As Collection
    Private Dim _ParentMnuId As String
    ''' <summary>
    ''' It is passed to each FuncGetXMLString call and forwarded to objBL, and is set through the
    ''' ScrXmlSchema property.
    ''' </summary>
    Private Dim _ScrXmlSchema As String 'Schema of the screen variable
    Private Dim _ParentXML As String
    Private Dim strScrChangXML As String
    Private Dim _ScrXmlCaption As String
    Private Dim _ParentScrId As String

    Private Dim strCrtdBy As String
    Private Dim StrMnuId As String
    Private Dim strerrmsg1 As String
    Private Dim SelectedItems As String
    Private Dim StrChrgId As String
    Private Dim strapprove As String
    Private Dim strPKID As String
    Private Dim StrBrId As String
    Private Dim strchecksum As String
    Private Dim StrCommitFld As String
    Private Dim stradd As String
    Private Dim strCrtdDtTime As String
    Private Dim strerrmsg As String
    Private Dim strlang As String
    Private Dim strTblName As String
    ''' <summary>
    ''' Operation tag read from evOprtnTag; FnSetToDB branches on NC, GC, MC, A and R, and
    ''' FnFetchFrmDB on N, M, V and U.
    ''' </summary>
    Private Dim strOPRTN As String
    ''' <summary>
    ''' Key under which objTxn keeps the connection and transaction for the current call;
    ''' FnAssgnEvToStr builds it from user id, menu id and request date-time with spaces removed,
    ''' and the DAL and queue calls receive the same key.
    ''' </summary>
    Private Dim strUnqID As String
    Private Dim Strpurpose As String
    Private Dim strScrMnVal As String
    Private Dim strMsgID As String
    Private Dim StrFldNm, StrtblNm As String
    Private Dim mode As String
    Private Dim strconn As String
    Private Dim strPrdId As String
    Private Dim StrDispFld, strSellerCode, StrFundCode, strFundName, StrName As String
    Private strFundDetail, strAcctID, StrFundType, StrLockInType, strInvestmentType, strQuantity, StrBuyDate As String
    Private StrNAVPrice, StrBrokerageamt, StrNetRate, StrSTT, StrTotalValue, StrVoucherDate, StrVoucherNo As String
    Private strOPNo, StrChequeNo As String
    Private strBankAccount, strBroker, StrAccountId, AccountID, StrGuranteePeriod, StrDateofinstall, StrGLHeadId As String
    Private StrMsgParam, strscreenxml, StrOprBrId, strtxnflag, strScrID As String
    Private tranmode1 As Boolean
    Private tranmode2 As Boolean
    ''' <summary>
    ''' Screen DataSet that each entry point fills from the request, edits, and serializes into
    ''' element 1 of the reply; its TBLCONTROL row 0 carries the form fields and its TBLCONTROLDEF
    ''' row 0 carries HDU_PK_ID.
    ''' </summary>
    Private dsRtn As New DataSet
    Private dsBy As New DataSet
    Private ds As New DataSet
    Private DsSel As New DataSet
    Private dss As New DataSet
    Private dsdraft, dsChrgTmp, dsnew, DsObj, dsAddRef, dsAdd, dsDesc As New DataSet
    Private dssnew As New DataSet
    Private dssupd As New DataSet
    Private dsreturn As New DataSet

    Private DRW As DataRow
    Private dradd As DataRow
    ''' <summary>
    ''' Reply array of the public methods, index 0 the status and index 1 the XML; in FnSetToDB its
    ''' index 0 at the end of the call alone decides commit or rollback.
    ''' </summary>
    Private StrRet(2) As String
    Private StrUnRet(2) As String
    Private StrAddRet(2) As String
    Private StrRetLcl(2) As String
    Private strChargeID(2) As String
    Private Ret(2) As String
    Private RetDesc(2) As String
    ''' <summary>
    ''' Holds the latest DAL or queue result; FnSetToDB, FnFetchFrmDB and FnCallFrmUIEvent replace
    ''' it wholesale with the arrays those calls return.
    ''' </summary>
    Private strLclRet(2) As String
    Private strAppRet(2) As String
    Private StrSelChkLstItems() As String
    ''' <summary>
    ''' FnAssignToDS uses this as the row index when the column already exists; nothing in this
    ''' class assigns it, so it keeps Integer's default of 0, meaning the first row.
    ''' </summary>
    Private inti As Integer
    Private IntVald As Integer
    Private strScrMVal, stropbrid, strUsrID As String

    ''' <summary>
    ''' Parses strXML into DS and copies the environment values the other methods need into fields:
    ''' connection string, menu, user, date-time, language, operation tag, operating branch and
    ''' screen id. It also derives strUnqID, so it must run before any objTxn call. The Function
    ''' declares no return value and returns Nothing; callers rely only on its side effects.
    ''' </summary>
    Private Function FnAssgnEvToStr(ByVal strXML As String, ByRef Coln() As Collection, ByRef DS As DataSet)
        Try
            objXMLMsg.FuncGetXMLString(strXML, ColnEntVar, DS, strerrmsg, _ScrXmlSchema)
            ''''getting variables used in other functions
            strconn = objBbkConfig.GetCnStr
            StrMnuId = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evMnuId")
            strCrtdBy = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evUsrId")
            strCrtdDtTime = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evDateTime")
            strlang = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evUsrBrwLang")
            strOPRTN = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evOprtnTag")
            StrOprBrId = objWELNONOGEN.FnRtnEntColValue(Coln, "evBrID") 'THIS IS OPERATION BRANCH
            strScrID = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evScrId")
            ' Example: evUsrId "U1", evMnuId "M9" and evDateTime "T 10" give "U1M9T 10", and the
            ' next step turns it into "U1M9T10".
            strUnqID = strCrtdBy & StrMnuId & strCrtdDtTime
            ' FnDeleteFrmDB builds its own key from the same three values but without this step,
            ' so there any spaces stay in.
            strUnqID = Replace(strUnqID, " ", "")
        Catch ex As Exception
            Throw
        End Try

    End Function

    ''' <summary>
    ''' Writes the screen's entry according to the operation tag: NC or GC passes it to
    ''' FuncINV_sArbitation, MC to FuncINV_sUpdArtiBition, A runs FnApprove and then
    ''' FuncFAM_sPurchaseAPP, and R calls FnRejectARCReg. Each branch begins its own ReadCommitted
    ''' transaction on the strUnqID connection and sets StrRet(0); the Finally block commits when it
    ''' is "-1", rolls back otherwise, and closes the connection in every case. AllowOverride is a
    ''' String here, unlike in the other entry points.
    ''' </summary>
    Public Function FnSetToDB(ByVal strXml As String, ByVal AllowOverride As String) As String()
        Try
            Dim strOPNoScr As String
            Dim strID As String
            Dim strLogDt As String
            Dim strApprove As String
            Dim strInsert As String
            Dim strClearCtl As String
            Dim strGenVchr As String

            StrCommitFld = "-1"

            ' Parses into the ds field first, because the NC/GC queue insert stores ds.GetXml,
            ' then into dsRtn, which the DAL calls read and the reply returns.
            FnAssgnEvToStr(strXml, ColnEntVar, ds)
            objXMLMsg.FuncGetXMLString(strXml, ColnEntVar, dsRtn, strerrmsg, _ScrXmlSchema)

            strUsrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evUsrId")
            ' A missing TBLCONTROLDEF table or opno column raises an exception here, before any
            ' connection is opened; the Finally block still runs its rollback and close calls with
            ' this key.
            strPKID = dsRtn.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID")
            ' The first table's opno is used three ways: strScrMnVal keys the queue entry,
            ' StrDispFld is the value shown for it, and strOPNoScr goes into the MC branch's queue
            ' rows.
            strScrMnVal = dsRtn.Tables(0).Rows(0).Item("opno")
            StrDispFld = dsRtn.Tables(0).Rows(0).Item("opno")
            strTblName = dsRtn.Tables(0).TableName
            strOPNoScr = dsRtn.Tables(0).Rows(0).Item("OPNo")
            ' evScrId serves as the parent menu for the queue checks below; an empty value skips
            ' every parent-menu step.
            _ParentMnuId = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evScrId")
            strID = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evUsrId")
            strLogDt = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evLogDt")

            ' Branch, product, account and OPNo from TBLCONTROL identify the entry for each DAL
            ' call in the branches below.
            StrBrId = dsRtn.Tables("TBLCONTROL").Rows(0).Item("BrID")
            strPrdId = dsRtn.Tables("TBLCONTROL").Rows(0).Item("PrdID")
            strAcctID = dsRtn.Tables("TBLCONTROL").Rows(0).Item("AcctID")
            strOPNo = dsRtn.Tables("TBLCONTROL").Rows(0).Item("OPNo")
            ' Opens the connection under strUnqID; each branch begins its transaction on it, and a
            ' tag matching none of the branches reaches the Finally block without a transaction
            ' having been begun.
            tranmode1 = objTxn.FuncCreateConnection(strUnqID, strconn)
            If strOPRTN = "NC" Or strOPRTN = "GC" Then
                ' ReadCommitted means the queue lookup and the save see only rows that other
                ' sessions have already committed.
                tranmode2 = objTxn.FuncBeginTransaction(strUnqID, DAComCon.UdtTransactionLevel.ReadCommitted)

                If _ParentMnuId <> "" Then 'Checking for the ParentMnuId whether its a null value or not
                    Ret = objuna.FnFetchFrmUnAuth(strUnqID, _ParentMnuId, strScrMnVal, StrOprBrId)
                    If Ret(0) = "0" Then 'If no records found in the UnAuth DataBase with the passing Date Time & MenuID, Record is not Locked then only the new record will be inserted
                        Ret = objuna.FnInsertUnAuth(strUnqID, _ParentMnuId, strScrMnVal, StrOprBrId, StrDispFld, strID, strLogDt, ds.GetXml) 'In case of no parentMnuId nothing is needed to be updated
                    End If
                End If

                strApprove = "Y"
                ' The save result alone decides the outcome: "0" appends E001 and leaves StrRet(0)
                ' at "0" so Finally rolls back; any other value appends P006 and marks the call
                ' for commit.
                strLclRet = objDAL.FuncINV_sArbitation(strUnqID, StrBrId, strPrdId, strAcctID, strOPNo, dsRtn.GetXml)
                If strLclRet(0) = "0" Then
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "E001", "ERROR", objTDll.FNReadResource("E001", strlang, "MSG"))
                    StrRet(0) = "0"
                Else
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P006", "Process", objTDll.FNReadResource("P006", strlang, "MSG"))
                    StrRet(0) = "-1"
                End If
                ' The reply is rebuilt after the message is appended so the E001 or P006 text
                ' travels in element 1.
                StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg)
            ElseIf strOPRTN = "MC" Then
                ' MC begins its transaction before any queue call; the two serialized copies below
                ' are both taken from dsRtn as it was parsed from the request.
                tranmode2 = objTxn.FuncBeginTransaction(strUnqID, DAComCon.UdtTransactionLevel.ReadCommitted)
                Dim strUAXml As String
                Dim strUAXml1 As String
                strUAXml = objTDll.FnDSToXML(dsRtn)
                strUAXml1 = objTDll.FnDSToXML(dsRtn)

                ' With a parent menu, queue entries under the current menu are cleared first and
                ' the parent menu is checked: when it has no entry, one is written under the
                ' parent and, only if that returns "-1", a second under StrMnuId; when the parent
                ' already has one, only the StrMnuId entry is written. Without a parent menu only
                ' the StrMnuId entry is written, carrying strOPNoScr and the dsRtn XML.
                If _ParentMnuId <> "" Then 'Checking for the ParentMnuId whether its a null value or not 
                    'We will delete the record from the UnAuth DB irrespective of whether record has been updated or not 
                    strLclRet = objuna.FnDelUnAuthRecs(strUnqID, StrMnuId, strScrMnVal, strlang)
                    'Inserting the record in the UnAuth DB 
                    strLclRet = objUnAuth.FnFetchFrmUnAuth(strUnqID, _ParentMnuId, strScrMnVal, StrOprBrId)
                    If strLclRet(0) = "0" Then 'If no records found in the UnAuth DataBase with the passing Date Time & MenuID, Record is not Locked then only the new record will be inserted
                        'To insert the Parent mnu id also in the UnAuth table along with the current menu id
                        strLclRet = objUnAuth.FnInsertUnAuth(strUnqID, _ParentMnuId, strScrMnVal, StrOprBrId, strOPNoScr, strUsrID, strLogDt, strUAXml) 'In case of no parentMnuId nothing is needed to be updated
                        If strLclRet(0) = "-1" Then
                            strLclRet = objUnAuth.FnInsertUnAuth(strUnqID, StrMnuId, strScrMnVal, StrOprBrId, strOPNoScr, strUsrID, strLogDt, strUAXml)
                            If strLclRet(0) <> "-1" Then
                                strInsert = "0"
                            End If
                        Else
                            strInsert = "0"
                        End If

                    Else
                        strLclRet = objUnAuth.FnInsertUnAuth(strUnqID, StrMnuId, strScrMnVal, StrOprBrId, strOPNoScr, strUsrID, strLogDt, strUAXml)
                        If strLclRet(0) <> "-1" Then
                            strInsert = "0"
                        End If

                    End If
                Else
                    strLclRet = objUnAuth.FnInsertUnAuth(strUnqID, StrMnuId, strScrMnVal, StrOprBrId, strOPNoScr, strUsrID, strLogDt, strUAXml)
                    If strLclRet(0) <> "-1" Then
                        strInsert = "0"
                    End If

                End If

                ' strLclRet is replaced here, so only the update result sets the status: "-1"
                ' appends P001 and leads to commit, anything else appends E001 and leads to
                ' rollback; the queue results above never reach StrRet(0).
                strLclRet = objDAL.FuncINV_sUpdArtiBition(strUnqID, StrBrId, strPrdId, strAcctID, strOPNo, dsRtn.GetXml)

                strXml = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg)
                If strLclRet(0) = "-1" Then
                    StrRet(0) = "-1"
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P001", "PROCESS", objTheDll.FNReadResource("P001", strlang, "MSG"))
                Else
                    StrRet(0) = "0"
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "E001", "ERROR", objTDll.FNReadResource("E001", strlang, "MSG"))
                End If
                StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg)


            ElseIf strOPRTN = "A" Then

                ' Re-reads HDU_PK_ID; FnApprove itself identifies the queued entry by menu id,
                ' value and operating branch, together with the approving user and date-time.
                strPKID = dsRtn.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID")
                '******************************************************************************************************

                tranmode2 = objTxn.FuncBeginTransaction(strUnqID, DAComCon.UdtTransactionLevel.ReadCommitted)
                strtxnflag = "Y"

                'Update record in the unauth db txn table
                'Fetching record from unauth db txn
                '****************************************************************************************************
                strAppRet = objuna.FnApprove(strUnqID, StrMnuId, strScrMnVal, StrOprBrId, strCrtdBy, strCrtdDtTime)
                strClearCtl = "N"

                strGenVchr = "Y"
                ' The FnApprove code picks the path: "1" applies the approval through
                ' FuncFAM_sPurchaseAPP for this branch, product, account and OPNo, while "2", "3",
                ' "4" and "5" only choose the message P014, P007, V040 or P008.
                If strAppRet(0) = "1" Then
                    strLclRet = objDAL.FuncFAM_sPurchaseAPP(strUnqID, StrBrId, strPrdId, strAcctID, strOPNo)
                    ' The pending entry is removed only after the approval was applied, and
                    ' StrRet(0) is set to "-1" so Finally commits both steps unless the removal fails.
                    If strLclRet(0) = "-1" Then
                        strLclRet = objuna.FnDeleteUnAuth(strUnqID, StrMnuId, strScrMnVal, StrOprBrId)
                        StrRet(0) = "-1"
                    End If

                    ' strLclRet now holds the queue-delete result when the approval succeeded, or
                    ' the failed approval result otherwise, so P003 means both steps returned "-1"
                    ' and E014 covers a failure of either.
                    If strLclRet(0) = "-1" Then
                        strMsgID = "P003"
                    Else
                        strMsgID = "E014"
                    End If
                ElseIf strAppRet(0) = "2" Then
                    strMsgID = "P014"
                    ' Setting strLclRet to "-1" does not lead to a commit: the check below still
                    ' sees a code other than "1" and sets StrRet(0) to "0", so code "2" ends in
                    ' rollback with message P014.
                    strLclRet(0) = "-1"

                ElseIf strAppRet(0) = "3" Then
                    strMsgID = "P007"

                ElseIf strAppRet(0) = "4" Then
                    strMsgID = "V040"

                ElseIf strAppRet(0) = "5" Then
                    strMsgID = "P008"

                End If

                ' Commit needs code "1" and a final strLclRet of "-1". Example: approval "-1" then
                ' delete "-1" leaves StrRet(0) at "-1" and Finally commits; approval "-1" then
                ' delete "0" had set "-1", but this line turns it into "0", so Finally rolls back
                ' and E014 is shown.
                If strAppRet(0) <> "1" OrElse strLclRet(0) <> "-1" Then StrRet(0) = "0"
                ' The message text is read from resources in the user's language; this branch
                ' leaves building element 1 to the shared tail of the method.
                strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, strMsgID, "Process", objTDll.FNReadResource(strMsgID, strlang, "MSG"))
                '******************************************************************************************************
            ElseIf strOPRTN = "R" Then
                ' Reject runs FnRejectARCReg for the OPNo: "0" appends E001 and rolls back, while
                ' "-1" clears the queue entries for this menu and value and commits only if that
                ' clear also returns "-1"; P004 is appended whichever way the clear ends.
                tranmode2 = objTxn.FuncBeginTransaction(strUnqID, DAComCon.UdtTransactionLevel.ReadCommitted)
                Dim strarray1() As String
                Dim strCusXml As String
                strCusXml = objTDll.FnDSToXML(dsRtn)
                strLclRet = objDAL.FnRejectARCReg(strUnqID, strOPNo)
                If strLclRet(0) = "0" Then
                    StrRet(0) = "0"
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "E001", "Error", objTDll.FNReadResource("E001", strlang, "MSG"))
                Else
                    If strLclRet(0) = "-1" Then
                        ReDim strarray1(3)
                        strarray1 = objuna.FnDelUnAuthRecs(strUnqID, StrMnuId, strScrMnVal, strlang)
                        If strarray1(0) = "-1" Then
                            StrRet(0) = "-1"
                        Else
                            StrRet(0) = "0"
                        End If
                        strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P004", "Process", objTDll.FNReadResource("P004", strlang, "MSG"))
                    End If
                End If
                StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg)
                ' Returning here still runs the Finally block, which commits or rolls back on the
                ' StrRet(0) just set.
                Return (StrRet)
            End If
            ' NC, GC, MC and A reach this shared tail; R has already returned its own reply.
            strScrChangXML = objTDll.FnDSToXML(dsRtn)

            StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg)
            Return (StrRet)

        Catch ex As Exception
            ' Forcing "0" before rethrowing makes the Finally block roll back instead of
            ' committing work a branch had already marked as successful.
            StrRet(0) = "0"
            Throw
        Finally
            ' Finally runs on return and on exception alike, so the commit decision rests only on
            ' StrRet(0); the connection is closed in every case.
            If StrRet(0) = "-1" Then
                objTxn.FuncCommitTransaction(strUnqID)
            Else
                objTxn.FuncRollbackTransaction(strUnqID)
            End If
            objTxn.FuncCloseConnection(strUnqID)
        End Try
    End Function
    ''' <summary>
    ''' Runs the child-approval check for the account in CUS_tShrAcctMst and, when the check reports
    ''' "0", turns each returned ERRORNO/VALUE row into an ERROR message. Results go back through
    ''' the ByRef strLclRet and the strerrmsg field, not through the return value, and the strUnqID
    ''' and ds parameters shadow the fields of the same names.
    ''' </summary>
    Public Function FnChkChildApproval(ByVal strUnqID As String, ByVal ds As DataSet, ByRef strLclRet() As String) As String()
        'here we will check the child approval
        Try
            Dim strArr(2) As String
            Dim strBusDt As String
            Dim strAcctID As String
            Dim dsmsgID As DataSet
            Dim strRowcnt As Integer
            Dim intrcount As Integer
            Dim strmsgErr As String
            ' The business date comes from evBusnsDt; branch comes from TBLCONTROL while product
            ' and account come from CUS_tShrAcctMst, so the passed DataSet needs both tables with
            ' at least one row each.
            strBusDt = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evBusnsDt")
            StrBrId = ds.Tables("TBLCONTROL").Rows(0)("BrID")
            strPrdId = ds.Tables("CUS_tShrAcctMst").Rows(0)("PrdID")
            strAcctID = ds.Tables("CUS_tShrAcctMst").Rows(0)("AcctID")

            strArr = objDAL.FnCusChkBOChildApproval(strUnqID, StrBrId, strPrdId, strAcctID, strBusDt)
            ' A caller that already holds a failure in strLclRet has its text carried into
            ' strerrmsg, so the messages appended below come after it.
            If strLclRet(0) = "0" Then
                strerrmsg = strLclRet(1)
            End If

            dsmsgID = New DataSet

            ' Element 1 of a "0" result is XML whose first table lists the problems; with zero
            ' rows the loop body never runs and strLclRet stays as the caller passed it. Example:
            ' two rows give two ERROR messages, and strLclRet(1) ends up holding both.
            If strArr(0) = "0" Then
                dsmsgID = objTDll.FnXMLToDS(strArr(1), "")
                strRowcnt = dsmsgID.Tables(0).Rows.Count - 1
                For intrcount = 0 To strRowcnt

                    strLclRet(0) = strArr(0)
                    strerrmsg1 = objTDll.FNReadResource(dsmsgID.Tables(0).Rows(intrcount)("ERRORNO"), strlang, "MSG")
                    ' The row's VALUE is combined with the resource text by FnAssgnMsgParam before
                    ' the message is appended under the row's ERRORNO.
                    strmsgErr = clsXMLMessage.FnAssgnMsgParam(dsmsgID.Tables(0).Rows(intrcount)("VALUE"), strerrmsg1)
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, dsmsgID.Tables(0).Rows(intrcount)("ERRORNO"), "ERROR", strmsgErr)
                    strLclRet(1) = strerrmsg
                Next intrcount
            End If
        Catch ex As Exception
            Throw
        End Try
    End Function
    ''Here in fetch we will fetch all the data anf the returened string contain all the data number of rows 
    Public Function FnFetchFrmDB(ByVal strXml As String, Optional ByVal AllowOverride As Boolean = False) As String()
        ' Fills dsRtn for display according to the tag: N prepares a new entry from the account's
        ' loan data and a fresh OPNo, M or V load a saved entry by OPNo, and U restores a queued
        ' entry by HDU_PK_ID. Only a connection is opened, never a transaction, and the Finally
        ' block closes it. The N, M and V paths return their own array from strLclRet, so the
        ' shared tail at the end is reached by U and by tags that match no branch.
        Dim objDataSet As DataSet
        Try
            '******************************************************************************************************************
            Dim dsAcctDet As DataSet

            objDataSet = New DataSet
            FnAssgnEvToStr(strXml, ColnEntVar, objDataSet)

            objXMLMsg.FuncGetXMLString(strXml, ColnEntVar, dsRtn, strerrmsg, _ScrXmlSchema)
            ' opno from the first table is both the OPNo the M/V queries use and the value used
            ' for queue lookups.
            strPKID = dsRtn.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID")
            strOPNo = dsRtn.Tables(0).Rows(0).Item("opno")
            strScrMnVal = dsRtn.Tables(0).Rows(0).Item("opno")
            tranmode1 = objTxn.FuncCreateConnection(strUnqID, strconn)
            Dim strBrId, strPrdId, strAcctId As String

            '******************************************************************************************************************

            Dim dsdraft As DataSet
            '******************************************************************************************************
            strBrId = dsRtn.Tables("TBLCONTROL").Rows(0).Item("BrID")
            strPrdId = dsRtn.Tables("TBLCONTROL").Rows(0).Item("PrdID")
            strAcctId = dsRtn.Tables("TBLCONTROL").Rows(0).Item("AcctID")
            If strOPRTN = "N" Then
                Dim strArrAdd() As String
                dsdraft = New DataSet()
                objBL.ScrXmlSchema = _ScrXmlSchema
                objBL.ScrXmlCaption = _ScrXmlCaption
                ' The next number for purpose "SARF" is written into TBLCONTROL.OPNo; FnGetAutoNum
                ' uses the StrBrId field as its location argument.
                dsRtn.Tables("TBLCONTROL").Rows(0)("OPNo") = FnGetAutoNum(strUnqID, "SARF")
                '*****************************************************************************************************
                StrRet(0) = "-1"
                ' FNPayDetl returns XML whose table named "table" must hold at least one row,
                ' because its first row supplies the loan header fields copied next; StrRet is
                ' replaced by this call's array.
                StrRet = objDAL.FNPayDetl(strUnqID, strBrId, strPrdId, strAcctId, AllowOverride)
                Dim ds_PayDet As DataSet
                ds_PayDet = objTDll.FnXMLToDS(StrRet(1), "")
                ' Each header value is copied one to one from the pay-detail row into TBLCONTROL;
                ' a destination column absent from the screen schema makes the assignment throw.
                dsRtn.Tables("TBLCONTROL").Rows(0)("LSONo") = ds_PayDet.Tables("table").Rows(0)("LsoNo")
                dsRtn.Tables("TBLCONTROL").Rows(0)("Branch") = ds_PayDet.Tables("table").Rows(0)("Branch")
                dsRtn.Tables("TBLCONTROL").Rows(0)("Date") = ds_PayDet.Tables("table").Rows(0)("Date")
                dsRtn.Tables("TBLCONTROL").Rows(0)("ROI") = ds_PayDet.Tables("table").Rows(0)("ROI")
                dsRtn.Tables("TBLCONTROL").Rows(0)("PrdName") = ds_PayDet.Tables("table").Rows(0)("PrdName")
                dsRtn.Tables("TBLCONTROL").Rows(0)("PayAmt") = ds_PayDet.Tables("table").Rows(0)("PayAmt")
                '***********************************************************************
                'Fetching Co-Borrower name From DB
                StrRet = objDAL.FNFetchCoborrower(strUnqID, strBrId, strPrdId, strAcctId, AllowOverride)
                ' Grid pattern used for each list in this method: on "-1" the result's first table
                ' is copied, renamed ITEMDET inside a DataSet named NewDataSet, and turned into
                ' attribute-format XML stored in the grid's TBLCONTROL column. The Copy is needed
                ' because a DataTable can belong to only one DataSet. A one-row table holding the
                ' same XML is also added to dsRtn; being unnamed, it gets a default name such as
                ' Table1 when added. Any other result leaves the grid column as parsed from the
                ' request.
                If StrRet(0) = "-1" Then
                    Dim dsFetchCob As New DataSet
                    Dim dtFetchResult As DataTable
                    Dim dtFetchTable As DataTable
                    Dim drFetchTable As DataRow
                    Dim ds4 As DataSet
                    Dim dt3 As DataTable
                    dsFetchCob = objTDll.FnXMLToDS(StrRet(1), "")
                    dtFetchResult = New DataTable("TBLCONTROL")
                    dtFetchTable = New DataTable
                    dtFetchTable.Columns.Add("GrdCoBorrower_GrdXml", Type.GetType("System.String"))
                    drFetchTable = dtFetchTable.NewRow
                    dtFetchTable.Rows.Add(drFetchTable)

                    dt3 = New DataTable
                    ds4 = New DataSet
                    dt3 = dsFetchCob.Tables(0).Copy
                    ds4.Tables.Add(dt3)
                    ds4.Tables(0).TableName = "ITEMDET"
                    ds4.DataSetName = "NewDataSet"
                    dtFetchTable.Rows(0)("GrdCoBorrower_GrdXml") = objTDll.FnXMLInAttrFrmt(ds4)
                    ' The XML goes into the existing TBLCONTROL column as well as the added table,
                    ' so the grid value appears in both places in the reply.
                    dsRtn.Tables("TBLCONTROL").Rows(0)("GrdCoBorrower_GrdXml") = objTDll.FnXMLInAttrFrmt(ds4)
                    dsRtn.Tables.Add(dtFetchTable)
                End If
                'Fetching Mortgagor Name From DB
                StrRet = objDAL.FNFetchMartgagor(strUnqID, strBrId, strPrdId, strAcctId, AllowOverride)
                ' Same grid pattern for the mortgagor list, stored in Mortgagor_GrdXml.
                If StrRet(0) = "-1" Then
                    Dim dsFetchMort As New DataSet
                    Dim dtFetchResult As DataTable
                    Dim dtFetchTable As DataTable
                    Dim drFetchTable As DataRow
                    Dim ds4 As DataSet
                    Dim dt3 As DataTable
                    dsFetchMort = objTDll.FnXMLToDS(StrRet(1), "")
                    dtFetchResult = New DataTable("TBLCONTROL")
                    dtFetchTable = New DataTable
                    dtFetchTable.Columns.Add("Mortgagor_GrdXml", Type.GetType("System.String"))
                    drFetchTable = dtFetchTable.NewRow
                    dtFetchTable.Rows.Add(drFetchTable)

                    dt3 = New DataTable
                    ds4 = New DataSet
                    dt3 = dsFetchMort.Tables(0).Copy
                    ds4.Tables.Add(dt3)
                    ds4.Tables(0).TableName = "ITEMDET"
                    ds4.DataSetName = "NewDataSet"
                    dtFetchTable.Rows(0)("Mortgagor_GrdXml") = objTDll.FnXMLInAttrFrmt(ds4)
                    dsRtn.Tables("TBLCONTROL").Rows(0)("Mortgagor_GrdXml") = objTDll.FnXMLInAttrFrmt(ds4)
                    dsRtn.Tables.Add(dtFetchTable)
                End If
                'Fetching gurantor name From DB
                StrRet = objDAL.FNFetchGurantor(strUnqID, strBrId, strPrdId, strAcctId, AllowOverride)
                ' Same grid pattern for the guarantor list, stored in gurantor_GrdXml.
                If StrRet(0) = "-1" Then
                    Dim dsFetchGrntr As New DataSet
                    Dim dtFetchResult As DataTable
                    Dim dtFetchTable As DataTable
                    Dim drFetchTable As DataRow
                    Dim ds4 As DataSet
                    Dim dt3 As DataTable
                    dsFetchGrntr = objTDll.FnXMLToDS(StrRet(1), "")
                    dtFetchResult = New DataTable("TBLCONTROL")
                    dtFetchTable = New DataTable
                    dtFetchTable.Columns.Add("gurantor_GrdXml", Type.GetType("System.String"))
                    drFetchTable = dtFetchTable.NewRow
                    dtFetchTable.Rows.Add(drFetchTable)

                    dt3 = New DataTable
                    ds4 = New DataSet
                    dt3 = dsFetchGrntr.Tables(0).Copy
                    ds4.Tables.Add(dt3)
                    ds4.Tables(0).TableName = "ITEMDET"
                    ds4.DataSetName = "NewDataSet"
                    dtFetchTable.Rows(0)("gurantor_GrdXml") = objTDll.FnXMLInAttrFrmt(ds4)
                    dsRtn.Tables("TBLCONTROL").Rows(0)("gurantor_GrdXml") = objTDll.FnXMLInAttrFrmt(ds4)
                    dsRtn.Tables.Add(dtFetchTable)
                End If
                'Fetching DisbursementDetail From DB
                StrRet = objDAL.FNFetchDisburDetl(strUnqID, strBrId, strPrdId, strAcctId, AllowOverride)
                ' Same grid pattern for the disbursement list, stored in GrdDisburseDetl_GrdXml.
                If StrRet(0) = "-1" Then
                    Dim dsFetchDisbur As New DataSet
                    Dim dtFetchResult As DataTable
                    Dim dtFetchTable As DataTable
                    Dim drFetchTable As DataRow
                    Dim ds4 As DataSet
                    Dim dt3 As DataTable
                    dsFetchDisbur = objTDll.FnXMLToDS(StrRet(1), "")
                    dtFetchResult = New DataTable("TBLCONTROL")
                    dtFetchTable = New DataTable
                    dtFetchTable.Columns.Add("GrdDisburseDetl_GrdXml", Type.GetType("System.String"))
                    drFetchTable = dtFetchTable.NewRow
                    dtFetchTable.Rows.Add(drFetchTable)

                    dt3 = New DataTable
                    ds4 = New DataSet
                    dt3 = dsFetchDisbur.Tables(0).Copy
                    ds4.Tables.Add(dt3)
                    ds4.Tables(0).TableName = "ITEMDET"
                    ds4.DataSetName = "NewDataSet"
                    dtFetchTable.Rows(0)("GrdDisburseDetl_GrdXml") = objTDll.FnXMLInAttrFrmt(ds4)
                    dsRtn.Tables("TBLCONTROL").Rows(0)("GrdDisburseDetl_GrdXml") = objTDll.FnXMLInAttrFrmt(ds4)
                    dsRtn.Tables.Add(dtFetchTable)
                End If

                'Fetching Business address 
                strArrAdd = objDAL.FuncFetchAddDetl(strUnqID, strBrId, strPrdId, strAcctId, "1")
                ' Address kind "1" is stored in BoBusAdd; the whole result DataSet is serialized,
                ' not only its first table, and a result other than "-1" leaves the parsed value
                ' in place.
                If strArrAdd(0) = "-1" Then
                    dsAcctDet = New DataSet
                    dsAcctDet = objTDll.FnXMLToDS(strArrAdd(1), "")
                    dsRtn.Tables("TBLCONTROL").Rows(0)("BoBusAdd") = objTDll.FnXMLInAttrFrmt(dsAcctDet)
                End If
                'Fetching Residential address 
                strArrAdd = objDAL.FuncFetchAddDetl(strUnqID, strBrId, strPrdId, strAcctId, "2")
                ' Kind "2" fills BoResAdd the same way.
                If strArrAdd(0) = "-1" Then
                    dsAcctDet = New DataSet
                    dsAcctDet = objTDll.FnXMLToDS(strArrAdd(1), "")
                    dsRtn.Tables("TBLCONTROL").Rows(0)("BoResAdd") = objTDll.FnXMLInAttrFrmt(dsAcctDet)
                End If


                ' FNPersonalDetl supplies member id, the sdwo field, borrower name and ForeclosExp
                ' from the first row of its table named "table"; these values are copied before
                ' its status is checked.
                StrRet = objDAL.FNPersonalDetl(strUnqID, strBrId, strPrdId, strAcctId, AllowOverride)
                Dim dsper As DataSet
                dsper = objTDll.FnXMLToDS(StrRet(1), "")

                dsRtn.Tables("TBLCONTROL").Rows(0)("BoMno") = dsper.Tables("table").Rows(0)("CusID")
                dsRtn.Tables("TBLCONTROL").Rows(0)("sdwo") = dsper.Tables("table").Rows(0)("Snwo")
                dsRtn.Tables("TBLCONTROL").Rows(0)("BroName") = dsper.Tables("table").Rows(0)("MemberName")
                dsRtn.Tables("TBLCONTROL").Rows(0)("ForeclosExp") = dsper.Tables("table").Rows(0)("ForeclosExp")

                ' A "0" status appends validation message V017 to strerrmsg before the reply is
                ' built.
                If StrRet(0) = "0" Then
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "V017", "VALIDATION", objTDll.FNReadResource("V017", strlang, "MSG"))
                    StrRet(0) = "0"
                    StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg)
                    Return (strLclRet)
                End If
                ' Success returns strLclRet with "-1" and the rebuilt XML; returning here skips
                ' the evTaskName change near the end of the method.
                strLclRet(0) = "-1"
                strLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg)
                Return (strLclRet)
            ElseIf strOPRTN = "M" Or strOPRTN = "V" Then
                Dim strArrAdd() As String
                objBL.ScrXmlSchema = _ScrXmlSchema
                objBL.ScrXmlCaption = _ScrXmlCaption

                StrRet = objDAL.FuncINV_sArbitrationsel(strUnqID, strBrId, strPrdId, strAcctId, strOPNo, AllowOverride)
                Dim ds_datafill As New DataSet
                ds_datafill = objTDll.FnXMLToDS(StrRet(1), "")
                ' Saved values overwrite the request's TBLCONTROL fields one to one; destination
                ' names are the screen's fields and source names are the query's columns, so
                ' renaming either side means changing the pair here.
                dsRtn.Tables("TBLCONTROL").Rows(0)("BroName") = ds_datafill.Tables("table").Rows(0)("BroName")
                dsRtn.Tables("TBLCONTROL").Rows(0)("BoMno") = ds_datafill.Tables("table").Rows(0)("BoMno")
                dsRtn.Tables("TBLCONTROL").Rows(0)("sdwo") = ds_datafill.Tables("table").Rows(0)("sdwo")
                dsRtn.Tables("TBLCONTROL").Rows(0)("PayOffice") = ds_datafill.Tables("table").Rows(0)("PayOffice")
                dsRtn.Tables("TBLCONTROL").Rows(0)("Designation") = ds_datafill.Tables("table").Rows(0)("Designation")
                dsRtn.Tables("TBLCONTROL").Rows(0)("Address") = ds_datafill.Tables("table").Rows(0)("Address")
                dsRtn.Tables("TBLCONTROL").Rows(0)("LSONo") = ds_datafill.Tables("table").Rows(0)("LSONo")
                dsRtn.Tables("TBLCONTROL").Rows(0)("Branch") = ds_datafill.Tables("table").Rows(0)("Branch")
                dsRtn.Tables("TBLCONTROL").Rows(0)("Date") = ds_datafill.Tables("table").Rows(0)("Date")
                dsRtn.Tables("TBLCONTROL").Rows(0)("ROI") = ds_datafill.Tables("table").Rows(0)("ROI")
                dsRtn.Tables("TBLCONTROL").Rows(0)("PrdName") = ds_datafill.Tables("table").Rows(0)("PrdName")
                dsRtn.Tables("TBLCONTROL").Rows(0)("PayAmt") = ds_datafill.Tables("table").Rows(0)("PayAmt")
                dsRtn.Tables("TBLCONTROL").Rows(0)("DemandNotice") = ds_datafill.Tables("table").Rows(0)("DemandNotice")
                dsRtn.Tables("TBLCONTROL").Rows(0)("AckDetails") = ds_datafill.Tables("table").Rows(0)("AckDetails")
                dsRtn.Tables("TBLCONTROL").Rows(0)("RegNotice") = ds_datafill.Tables("table").Rows(0)("RegNotice")
                dsRtn.Tables("TBLCONTROL").Rows(0)("AckDetails2") = ds_datafill.Tables("table").Rows(0)("AckDetails2")
                dsRtn.Tables("TBLCONTROL").Rows(0)("Foreclor") = ds_datafill.Tables("table").Rows(0)("Foreclor")
                dsRtn.Tables("TBLCONTROL").Rows(0)("AckDetails3") = ds_datafill.Tables("table").Rows(0)("AckDetails3")
                dsRtn.Tables("TBLCONTROL").Rows(0)("ForeclosExp") = ds_datafill.Tables("table").Rows(0)("ForeclosExp")
                dsRtn.Tables("TBLCONTROL").Rows(0)("DoPermission") = ds_datafill.Tables("table").Rows(0)("DoPermission")
                dsRtn.Tables("TBLCONTROL").Rows(0)("DemandDt") = ds_datafill.Tables("table").Rows(0)("DemandDt")
                dsRtn.Tables("TBLCONTROL").Rows(0)("DemandAmt") = ds_datafill.Tables("table").Rows(0)("DemandAmt")
                dsRtn.Tables("TBLCONTROL").Rows(0)("AmountAsonDt") = ds_datafill.Tables("table").Rows(0)("AmountAsonDt")
                dsRtn.Tables("TBLCONTROL").Rows(0)("ServiceDetl") = ds_datafill.Tables("table").Rows(0)("ServiceDetl")
                dsRtn.Tables("TBLCONTROL").Rows(0)("PossessionDt") = ds_datafill.Tables("table").Rows(0)("PossessionDt")
                dsRtn.Tables("TBLCONTROL").Rows(0)("AffixturDetls") = ds_datafill.Tables("table").Rows(0)("AffixturDetls")
                dsRtn.Tables("TBLCONTROL").Rows(0)("PublicDt") = ds_datafill.Tables("table").Rows(0)("PublicDt")
                dsRtn.Tables("TBLCONTROL").Rows(0)("PublicDetails") = ds_datafill.Tables("table").Rows(0)("PublicDetails")
                dsRtn.Tables("TBLCONTROL").Rows(0)("SaleNtcDt") = ds_datafill.Tables("table").Rows(0)("SaleNtcDt")
                dsRtn.Tables("TBLCONTROL").Rows(0)("InspectionDt") = ds_datafill.Tables("table").Rows(0)("InspectionDt")
                dsRtn.Tables("TBLCONTROL").Rows(0)("DtofSale") = ds_datafill.Tables("table").Rows(0)("DtofSale")
                dsRtn.Tables("TBLCONTROL").Rows(0)("AffixtureDetail") = ds_datafill.Tables("table").Rows(0)("AffixtureDetail")
                dsRtn.Tables("TBLCONTROL").Rows(0)("SLConfirmationFVR") = ds_datafill.Tables("table").Rows(0)("SLConfirmationFVR")
                dsRtn.Tables("TBLCONTROL").Rows(0)("HBPurchasAmt") = ds_datafill.Tables("table").Rows(0)("HBPurchasAmt")
                dsRtn.Tables("TBLCONTROL").Rows(0)("SLCertfiDt") = ds_datafill.Tables("table").Rows(0)("SLCertfiDt")
                dsRtn.Tables("TBLCONTROL").Rows(0)("Writtenoff") = ds_datafill.Tables("table").Rows(0)("Writtenoff")
                dsRtn.Tables("TBLCONTROL").Rows(0)("DOWritten") = ds_datafill.Tables("table").Rows(0)("DOWritten")
                dsRtn.Tables("TBLCONTROL").Rows(0)("WrittenAmt") = ds_datafill.Tables("table").Rows(0)("WrittenAmt")
                dsRtn.Tables("TBLCONTROL").Rows(0)("Legalcases") = ds_datafill.Tables("table").Rows(0)("Legalcases")
                dsRtn.Tables("TBLCONTROL").Rows(0)("ClosureLoan") = ds_datafill.Tables("table").Rows(0)("ClosureLoan")
                dsRtn.Tables("TBLCONTROL").Rows(0)("Withdrawal") = ds_datafill.Tables("table").Rows(0)("Withdrawal")
                dsRtn.Tables("TBLCONTROL").Rows(0)("PendingSarfaesi") = ds_datafill.Tables("table").Rows(0)("PendingSarfaesi")
                dsRtn.Tables("TBLCONTROL").Rows(0)("Status") = ds_datafill.Tables("table").Rows(0)("Status")
                dsRtn.Tables("TBLCONTROL").Rows(0)("PublicDt1") = ds_datafill.Tables("table").Rows(0)("PublicDt1")
                dsRtn.Tables("TBLCONTROL").Rows(0)("PublicDetails1") = ds_datafill.Tables("table").Rows(0)("PublicDetails1")

                'Fetching Co-Borrower name From DB
                StrRet = objDAL.FuncINV_sFetchCoborrower(strUnqID, strOPNo, AllowOverride)
                ' From here the grids are read by OPNo alone, unlike the N path, which reads them
                ' by branch, product and account; each follows the same grid pattern.
                If StrRet(0) = "-1" Then
                    Dim dsFetchCob As New DataSet
                    Dim dtFetchResult As DataTable
                    Dim dtFetchTable As DataTable
                    Dim drFetchTable As DataRow
                    Dim ds4 As DataSet
                    Dim dt3 As DataTable
                    dsFetchCob = objTDll.FnXMLToDS(StrRet(1), "")
                    dtFetchResult = New DataTable("TBLCONTROL")
                    dtFetchTable = New DataTable
                    dtFetchTable.Columns.Add("GrdCoBorrower_GrdXml", Type.GetType("System.String"))
                    drFetchTable = dtFetchTable.NewRow
                    dtFetchTable.Rows.Add(drFetchTable)

                    dt3 = New DataTable
                    ds4 = New DataSet
                    dt3 = dsFetchCob.Tables(0).Copy
                    ds4.Tables.Add(dt3)
                    ds4.Tables(0).TableName = "ITEMDET"
                    ds4.DataSetName = "NewDataSet"
                    dtFetchTable.Rows(0)("GrdCoBorrower_GrdXml") = objTDll.FnXMLInAttrFrmt(ds4)
                    dsRtn.Tables("TBLCONTROL").Rows(0)("GrdCoBorrower_GrdXml") = objTDll.FnXMLInAttrFrmt(ds4)
                    dsRtn.Tables.Add(dtFetchTable)
                End If
                'Fetching Mortgagor Name From DB
                StrRet = objDAL.FuncINV_sFetchMortgagor(strUnqID, strOPNo, AllowOverride)
                If StrRet(0) = "-1" Then
                    Dim dsFetchMort As New DataSet
                    Dim dtFetchResult As DataTable
                    Dim dtFetchTable As DataTable
                    Dim drFetchTable As DataRow
                    Dim ds4 As DataSet
                    Dim dt3 As DataTable
                    dsFetchMort = objTDll.FnXMLToDS(StrRet(1), "")
                    dtFetchResult = New DataTable("TBLCONTROL")
                    dtFetchTable = New DataTable
                    dtFetchTable.Columns.Add("Mortgagor_GrdXml", Type.GetType("System.String"))
                    drFetchTable = dtFetchTable.NewRow
                    dtFetchTable.Rows.Add(drFetchTable)

                    dt3 = New DataTable
                    ds4 = New DataSet
                    dt3 = dsFetchMort.Tables(0).Copy
                    ds4.Tables.Add(dt3)
                    ds4.Tables(0).TableName = "ITEMDET"
                    ds4.DataSetName = "NewDataSet"
                    dtFetchTable.Rows(0)("Mortgagor_GrdXml") = objTDll.FnXMLInAttrFrmt(ds4)
                    dsRtn.Tables("TBLCONTROL").Rows(0)("Mortgagor_GrdXml") = objTDll.FnXMLInAttrFrmt(ds4)
                    dsRtn.Tables.Add(dtFetchTable)
                End If

                'Fetching gurantor name From DB
                StrRet = objDAL.FuncINV_sFetchGurantorName(strUnqID, strOPNo, AllowOverride)
                If StrRet(0) = "-1" Then
                    Dim dsFetchGrntr As New DataSet
                    Dim dtFetchResult As DataTable
                    Dim dtFetchTable As DataTable
                    Dim drFetchTable As DataRow
                    Dim ds4 As DataSet
                    Dim dt3 As DataTable
                    dsFetchGrntr = objTDll.FnXMLToDS(StrRet(1), "")
                    dtFetchResult = New DataTable("TBLCONTROL")
                    dtFetchTable = New DataTable
                    dtFetchTable.Columns.Add("gurantor_GrdXml", Type.GetType("System.String"))
                    drFetchTable = dtFetchTable.NewRow
                    dtFetchTable.Rows.Add(drFetchTable)

                    dt3 = New DataTable
                    ds4 = New DataSet
                    dt3 = dsFetchGrntr.Tables(0).Copy
                    ds4.Tables.Add(dt3)
                    ds4.Tables(0).TableName = "ITEMDET"
                    ds4.DataSetName = "NewDataSet"
                    dtFetchTable.Rows(0)("gurantor_GrdXml") = objTDll.FnXMLInAttrFrmt(ds4)
                    dsRtn.Tables("TBLCONTROL").Rows(0)("gurantor_GrdXml") = objTDll.FnXMLInAttrFrmt(ds4)
                    dsRtn.Tables.Add(dtFetchTable)
                End If

                'Fetching DisbursementDetail From DB
                StrRet = objDAL.FuncINV_sFetchDisbursementDetails(strUnqID, strOPNo, AllowOverride)
                If StrRet(0) = "-1" Then
                    Dim dsFetchDisbur As New DataSet
                    Dim dtFetchResult As DataTable
                    Dim dtFetchTable As DataTable
                    Dim drFetchTable As DataRow
                    Dim ds4 As DataSet
                    Dim dt3 As DataTable
                    dsFetchDisbur = objTDll.FnXMLToDS(StrRet(1), "")
                    dtFetchResult = New DataTable("TBLCONTROL")
                    dtFetchTable = New DataTable
                    dtFetchTable.Columns.Add("GrdDisburseDetl_GrdXml", Type.GetType("System.String"))
                    drFetchTable = dtFetchTable.NewRow
                    dtFetchTable.Rows.Add(drFetchTable)

                    dt3 = New DataTable
                    ds4 = New DataSet
                    dt3 = dsFetchDisbur.Tables(0).Copy
                    ds4.Tables.Add(dt3)
                    ds4.Tables(0).TableName = "ITEMDET"
                    ds4.DataSetName = "NewDataSet"
                    dtFetchTable.Rows(0)("GrdDisburseDetl_GrdXml") = objTDll.FnXMLInAttrFrmt(ds4)
                    dsRtn.Tables("TBLCONTROL").Rows(0)("GrdDisburseDetl_GrdXml") = objTDll.FnXMLInAttrFrmt(ds4)
                    dsRtn.Tables.Add(dtFetchTable)
                End If

                'Fetching DOCUMENT DETAIL From DB
                StrRet = objDAL.FuncINV_sFetchDocumentsList(strUnqID, strOPNo, AllowOverride)
                ' Documents list, stored in GrdDocument_GrdXml; the N path fills no such grid.
                If StrRet(0) = "-1" Then
                    Dim dsFetchDisbur As New DataSet
                    Dim dtFetchResult As DataTable
                    Dim dtFetchTable As DataTable
                    Dim drFetchTable As DataRow
                    Dim ds4 As DataSet
                    Dim dt3 As DataTable
                    dsFetchDisbur = objTDll.FnXMLToDS(StrRet(1), "")
                    dtFetchResult = New DataTable("TBLCONTROL")
                    dtFetchTable = New DataTable
                    dtFetchTable.Columns.Add("GrdDocument_GrdXml", Type.GetType("System.String"))
                    drFetchTable = dtFetchTable.NewRow
                    dtFetchTable.Rows.Add(drFetchTable)

                    dt3 = New DataTable
                    ds4 = New DataSet
                    dt3 = dsFetchDisbur.Tables(0).Copy
                    ds4.Tables.Add(dt3)
                    ds4.Tables(0).TableName = "ITEMDET"
                    ds4.DataSetName = "NewDataSet"
                    dtFetchTable.Rows(0)("GrdDocument_GrdXml") = objTDll.FnXMLInAttrFrmt(ds4)
                    dsRtn.Tables("TBLCONTROL").Rows(0)("GrdDocument_GrdXml") = objTDll.FnXMLInAttrFrmt(ds4)
                    dsRtn.Tables.Add(dtFetchTable)
                End If

                'Fetching Mortgage details From Db
                StrRet = objDAL.FuncINV_sFetchMortgageDetails(strUnqID, strOPNo, AllowOverride)
                ' Mortgage list, stored in GrdMortDetl_GrdXml.
                If StrRet(0) = "-1" Then
                    Dim dsFetchDisbur As New DataSet
                    Dim dtFetchResult As DataTable
                    Dim dtFetchTable As DataTable
                    Dim drFetchTable As DataRow
                    Dim ds4 As DataSet
                    Dim dt3 As DataTable
                    dsFetchDisbur = objTDll.FnXMLToDS(StrRet(1), "")
                    dtFetchResult = New DataTable("TBLCONTROL")
                    dtFetchTable = New DataTable
                    dtFetchTable.Columns.Add("GrdMortDetl_GrdXml", Type.GetType("System.String"))
                    drFetchTable = dtFetchTable.NewRow
                    dtFetchTable.Rows.Add(drFetchTable)

                    dt3 = New DataTable
                    ds4 = New DataSet
                    dt3 = dsFetchDisbur.Tables(0).Copy
                    ds4.Tables.Add(dt3)
                    ds4.Tables(0).TableName = "ITEMDET"
                    ds4.DataSetName = "NewDataSet"
                    dtFetchTable.Rows(0)("GrdMortDetl_GrdXml") = objTDll.FnXMLInAttrFrmt(ds4)
                    dsRtn.Tables("TBLCONTROL").Rows(0)("GrdMortDetl_GrdXml") = objTDll.FnXMLInAttrFrmt(ds4)
                    dsRtn.Tables.Add(dtFetchTable)
                End If
                'Fetching property details Frm DB
                StrRet = objDAL.FuncINV_sPropertyDetails(strUnqID, strOPNo, AllowOverride)
                ' Property list, stored in GrdPropertyDetl_GrdXml.
                If StrRet(0) = "-1" Then
                    Dim dsFetchDisbur As New DataSet
                    Dim dtFetchResult As DataTable
                    Dim dtFetchTable As DataTable
                    Dim drFetchTable As DataRow
                    Dim ds4 As DataSet
                    Dim dt3 As DataTable
                    dsFetchDisbur = objTDll.FnXMLToDS(StrRet(1), "")
                    dtFetchResult = New DataTable("TBLCONTROL")
                    dtFetchTable = New DataTable
                    dtFetchTable.Columns.Add("GrdPropertyDetl_GrdXml", Type.GetType("System.String"))
                    drFetchTable = dtFetchTable.NewRow
                    dtFetchTable.Rows.Add(drFetchTable)

                    dt3 = New DataTable
                    ds4 = New DataSet
                    dt3 = dsFetchDisbur.Tables(0).Copy
                    ds4.Tables.Add(dt3)
                    ds4.Tables(0).TableName = "ITEMDET"
                    ds4.DataSetName = "NewDataSet"
                    dtFetchTable.Rows(0)("GrdPropertyDetl_GrdXml") = objTDll.FnXMLInAttrFrmt(ds4)
                    dsRtn.Tables("TBLCONTROL").Rows(0)("GrdPropertyDetl_GrdXml") = objTDll.FnXMLInAttrFrmt(ds4)
                    dsRtn.Tables.Add(dtFetchTable)
                End If
                'Fetching Business address 
                strArrAdd = objDAL.FuncFetchAddDetl(strUnqID, strBrId, strPrdId, strAcctId, "1")
                ' Addresses still use branch, product and account, with kind "1" filling BoBusAdd
                ' and kind "2" filling BoResAdd.
                If strArrAdd(0) = "-1" Then
                    dsAcctDet = New DataSet
                    dsAcctDet = objTDll.FnXMLToDS(strArrAdd(1), "")
                    dsRtn.Tables("TBLCONTROL").Rows(0)("BoBusAdd") = objTDll.FnXMLInAttrFrmt(dsAcctDet)
                End If
                'Fetching Residential address 
                strArrAdd = objDAL.FuncFetchAddDetl(strUnqID, strBrId, strPrdId, strAcctId, "2")
                If strArrAdd(0) = "-1" Then
                    dsAcctDet = New DataSet
                    dsAcctDet = objTDll.FnXMLToDS(strArrAdd(1), "")
                    dsRtn.Tables("TBLCONTROL").Rows(0)("BoResAdd") = objTDll.FnXMLInAttrFrmt(dsAcctDet)
                End If

                StrRet(0) = "-1"
                If StrRet(0) = "0" Then
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "V017", "VALIDATION", objTDll.FNReadResource("V017", strlang, "MSG"))
                    StrRet(0) = "0"
                    StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg)
                    Return (strLclRet)
                Else
                    ' This path returns strLclRet with "-1" and the rebuilt XML; as in the N path,
                    ' the evTaskName change at the end is skipped.
                    strLclRet(0) = "-1"
                    strLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg)
                    Return (strLclRet)
                End If


            ElseIf strOPRTN = "U" Then
                ' U reads the queued entry by HDU_PK_ID; the first cell of its first table is the
                ' screen XML stored with the entry, and it replaces dsRtn entirely, so the
                ' request's own field values are dropped.
                strLclRet = objuna.FnGETUnAuth(strUnqID, strPKID)
                dss = objTDll.FnXMLToDS(strLclRet(1), "")
                dsRtn = objTDll.FnXMLToDS(dss.Tables(0).Rows(0).Item(0), "")
                ' Writing the key back makes the reply carry the key the entry was fetched with,
                ' whatever the restored XML held.
                dsRtn.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID") = strPKID
                ObjWELNONO.FnReturnRecStatusEnt(strUnqID, strlang, StrMnuId, strScrMnVal, ColnEntVar, strOPRTN, StrOprBrId, "N", "N") 'Return Dataset
                StrRet(0) = "-1"
            ElseIf strOPRTN = "V" Then
                Dim DsVal As New DataSet
                Dim DstmpVal As New DataSet
                Dim strValid As String
                strValid = objDAL.FnIDCheckArbit(strUnqID, strScrMnVal)
                If strValid = "0" Then
                    strLclRet(0) = "0"
                End If

                If strValid = "-1" Then
                    StrRet = objDAL.FuncSAM_sFtchForViewArbitration(strUnqID, strOPNo, AllowOverride)

                    If StrRet(0) = "-1" Then
                        DsVal = objTDll.FnXMLToDS(StrRet(1), "")
                        DstmpVal = New DataSet
                        DstmpVal = objTDll.FnXMLToDS(StrRet(1), "")
                        If DsVal.Tables.Contains("Table") Then
                            If DsVal.Tables("Table").Rows.Count > 0 Then
                                'In case of view we will dispaly the data in the top
                                dsRtn.Tables("TBLCONTROL").Rows(0)("loanno") = DstmpVal.Tables("table").Rows(0)("loanno")
                                dsRtn.Tables("TBLCONTROL").Rows(0)("borrowername") = DstmpVal.Tables("table").Rows(0)("borrowername")
                                dsRtn.Tables("TBLCONTROL").Rows(0)("mno1") = DstmpVal.Tables("table").Rows(0)("MNo")
                                dsRtn.Tables("TBLCONTROL").Rows(0)("sdwo1") = DstmpVal.Tables("table").Rows(0)("SDWO")
                                dsRtn.Tables("TBLCONTROL").Rows(0)("paydrawingoffice") = DstmpVal.Tables("table").Rows(0)("paydrawingoffice")
                                dsRtn.Tables("TBLCONTROL").Rows(0)("designation") = DstmpVal.Tables("table").Rows(0)("designation")
                                dsRtn.Tables("TBLCONTROL").Rows(0)("address") = DstmpVal.Tables("table").Rows(0)("address")
                                dsRtn.Tables("TBLCONTROL").Rows(0)("lsono") = DstmpVal.Tables("table").Rows(0)("lsono")
                                dsRtn.Tables("TBLCONTROL").Rows(0)("branch") = DstmpVal.Tables("table").Rows(0)("branch")
                                dsRtn.Tables("TBLCONTROL").Rows(0)("date") = DstmpVal.Tables("table").Rows(0)("date")
                                dsRtn.Tables("TBLCONTROL").Rows(0)("amount") = DstmpVal.Tables("table").Rows(0)("amount")
                                dsRtn.Tables("TBLCONTROL").Rows(0)("roi") = DstmpVal.Tables("table").Rows(0)("roi")
                                dsRtn.Tables("TBLCONTROL").Rows(0)("productname") = DstmpVal.Tables("table").Rows(0)("productname")
                                dsRtn.Tables("TBLCONTROL").Rows(0)("foreclosure") = DstmpVal.Tables("table").Rows(0)("foreclosure")
                                dsRtn.Tables("TBLCONTROL").Rows(0)("dateofpermission") = DstmpVal.Tables("table").Rows(0)("dateofpermission")
                                dsRtn.Tables("TBLCONTROL").Rows(0)("fillingdate") = DstmpVal.Tables("table").Rows(0)("fillingdate")
                                dsRtn.Tables("TBLCONTROL").Rows(0)("statement") = DstmpVal.Tables("table").Rows(0)("StatementOfAccounts")
                                dsRtn.Tables("TBLCONTROL").Rows(0)("amount12") = DstmpVal.Tables("table").Rows(0)("Amount1")
                                dsRtn.Tables("TBLCONTROL").Rows(0)("hearingdate") = DstmpVal.Tables("table").Rows(0)("hearingdate")
                                dsRtn.Tables("TBLCONTROL").Rows(0)("feedbackreport") = DstmpVal.Tables("table").Rows(0)("feedbackreport")
                                dsRtn.Tables("TBLCONTROL").Rows(0)("abjno") = DstmpVal.Tables("table").Rows(0)("abjno")
                                dsRtn.Tables("TBLCONTROL").Rows(0)("abjdate") = DstmpVal.Tables("table").Rows(0)("abjdate")
                                dsRtn.Tables("TBLCONTROL").Rows(0)("abjdetails") = DstmpVal.Tables("table").Rows(0)("abjdetails")
                                dsRtn.Tables("TBLCONTROL").Rows(0)("abjorderdate") = DstmpVal.Tables("table").Rows(0)("abjorderdate")
                                dsRtn.Tables("TBLCONTROL").Rows(0)("abjamount") = DstmpVal.Tables("table").Rows(0)("abjamount")
                                dsRtn.Tables("TBLCONTROL").Rows(0)("mpno") = DstmpVal.Tables("table").Rows(0)("mpno")
                                dsRtn.Tables("TBLCONTROL").Rows(0)("mpdate") = DstmpVal.Tables("table").Rows(0)("mpdate")
                                dsRtn.Tables("TBLCONTROL").Rows(0)("mpdetails") = DstmpVal.Tables("table").Rows(0)("mpdetails")
                                dsRtn.Tables("TBLCONTROL").Rows(0)("orderdate") = DstmpVal.Tables("table").Rows(0)("orderdate")
                                dsRtn.Tables("TBLCONTROL").Rows(0)("awarddate") = DstmpVal.Tables("table").Rows(0)("awarddate")
                                dsRtn.Tables("TBLCONTROL").Rows(0)("awardamount") = DstmpVal.Tables("table").Rows(0)("awardamount")
                                dsRtn.Tables("TBLCONTROL").Rows(0)("demandnotice11") = DstmpVal.Tables("table").Rows(0)("demandnotice11")
                                dsRtn.Tables("TBLCONTROL").Rows(0)("ackdetails11") = DstmpVal.Tables("table").Rows(0)("ackdetails11")
                                dsRtn.Tables("TBLCONTROL").Rows(0)("registerednotice12") = DstmpVal.Tables("table").Rows(0)("registerednotice12")
                                dsRtn.Tables("TBLCONTROL").Rows(0)("ackdetails12") = DstmpVal.Tables("table").Rows(0)("ackdetails12")
                                dsRtn.Tables("TBLCONTROL").Rows(0)("ackdetails13") = DstmpVal.Tables("table").Rows(0)("ackdetails13")
                                dsRtn.Tables("TBLCONTROL").Rows(0)("roi1") = DstmpVal.Tables("table").Rows(0)("roi1")
                                dsRtn.Tables("TBLCONTROL").Rows(0)("epno") = DstmpVal.Tables("table").Rows(0)("epno")
                                dsRtn.Tables("TBLCONTROL").Rows(0)("epdate") = DstmpVal.Tables("table").Rows(0)("epdate")
                                dsRtn.Tables("TBLCONTROL").Rows(0)("epamount") = DstmpVal.Tables("table").Rows(0)("epamount")
                                dsRtn.Tables("TBLCONTROL").Rows(0)("asondate") = DstmpVal.Tables("table").Rows(0)("asondate")
                                dsRtn.Tables("TBLCONTROL").Rows(0)("roi2") = DstmpVal.Tables("table").Rows(0)("roi2")
                                dsRtn.Tables("TBLCONTROL").Rows(0)("writtenoff") = DstmpVal.Tables("table").Rows(0)("writtenoff")
                                dsRtn.Tables("TBLCONTROL").Rows(0)("dateofwrittenoff") = DstmpVal.Tables("table").Rows(0)("dateofwrittenoff")
                                dsRtn.Tables("TBLCONTROL").Rows(0)("writtenoffamount") = DstmpVal.Tables("table").Rows(0)("writtenoffamount")
                                dsRtn.Tables("TBLCONTROL").Rows(0)("dateofd2notice") = DstmpVal.Tables("table").Rows(0)("dateofd2notice")
                                dsRtn.Tables("TBLCONTROL").Rows(0)("dateofd6notice") = DstmpVal.Tables("table").Rows(0)("dateofd6notice")
                                dsRtn.Tables("TBLCONTROL").Rows(0)("dateofd7notice") = DstmpVal.Tables("table").Rows(0)("dateofd7notice")
                                dsRtn.Tables("TBLCONTROL").Rows(0)("dateofd8notice") = DstmpVal.Tables("table").Rows(0)("dateofd8notice")
                                dsRtn.Tables("TBLCONTROL").Rows(0)("dateofd9notice") = DstmpVal.Tables("table").Rows(0)("dateofd9notice")
                                dsRtn.Tables("TBLCONTROL").Rows(0)("d9propertydetails") = DstmpVal.Tables("table").Rows(0)("d9propertydetails")
                                dsRtn.Tables("TBLCONTROL").Rows(0)("dateofd10notice") = DstmpVal.Tables("table").Rows(0)("dateofd10notice")
                                dsRtn.Tables("TBLCONTROL").Rows(0)("publicationdate") = DstmpVal.Tables("table").Rows(0)("publicationdate")
                                dsRtn.Tables("TBLCONTROL").Rows(0)("publicationparticulars") = DstmpVal.Tables("table").Rows(0)("publicationparticulars")
                                dsRtn.Tables("TBLCONTROL").Rows(0)("saledate") = DstmpVal.Tables("table").Rows(0)("saledate")
                                dsRtn.Tables("TBLCONTROL").Rows(0)("saleconfirmation") = DstmpVal.Tables("table").Rows(0)("saleconfirmation")
                                dsRtn.Tables("TBLCONTROL").Rows(0)("highestbid") = DstmpVal.Tables("table").Rows(0)("HighestBidorPurchaseAmount")
                                dsRtn.Tables("TBLCONTROL").Rows(0)("salecertificatedate") = DstmpVal.Tables("table").Rows(0)("SaleCertificationDate")
                                dsRtn.Tables("TBLCONTROL").Rows(0)("legalcasespending") = DstmpVal.Tables("table").Rows(0)("legalcasespending")
                                dsRtn.Tables("TBLCONTROL").Rows(0)("closureofloanac") = DstmpVal.Tables("table").Rows(0)("closureofloanac")
                                dsRtn.Tables("TBLCONTROL").Rows(0)("withdrawl") = DstmpVal.Tables("table").Rows(0)("withdrawl")
                                dsRtn.Tables("TBLCONTROL").Rows(0)("sarfaesi") = DstmpVal.Tables("table").Rows(0)("WhetherPendingUnderSARFAESI")
                                dsRtn.Tables("TBLCONTROL").Rows(0)("status") = DstmpVal.Tables("table").Rows(0)("status")

                                dsRtn.Tables("TBLCONTROL").Rows(0)("PublicDt1") = DstmpVal.Tables("table").Rows(0)("PublicDt1")
                                dsRtn.Tables("TBLCONTROL").Rows(0)("status") = DstmpVal.Tables("table").Rows(0)("status")
                                StrRet(0) = "-1"
                                'Fetching Co-Borrower name From DB
                                StrRet = objDAL.FuncINV_sFetchCoborrower(strUnqID, strOPNo, AllowOverride)
                                If StrRet(0) = "-1" Then
                                    Dim dsFetchCob As New DataSet
                                    Dim dtFetchResult As DataTable
                                    Dim dtFetchTable As DataTable
                                    Dim drFetchTable As DataRow
                                    Dim ds4 As DataSet
                                    Dim dt3 As DataTable
                                    dsFetchCob = objTDll.FnXMLToDS(StrRet(1), "")
                                    dtFetchResult = New DataTable("TBLCONTROL")
                                    dtFetchTable = New DataTable
                                    dtFetchTable.Columns.Add("coborrowername_GrdXml", Type.GetType("System.String"))
                                    drFetchTable = dtFetchTable.NewRow
                                    dtFetchTable.Rows.Add(drFetchTable)

                                    dt3 = New DataTable
                                    ds4 = New DataSet
                                    dt3 = dsFetchCob.Tables(0).Copy
                                    ds4.Tables.Add(dt3)
                                    ds4.Tables(0).TableName = "ITEMDET"
                                    ds4.DataSetName = "NewDataSet"
                                    dtFetchTable.Rows(0)("coborrowername_GrdXml") = objTDll.FnXMLInAttrFrmt(ds4)
                                    dsRtn.Tables("TBLCONTROL").Rows(0)("coborrowername_GrdXml") = objTDll.FnXMLInAttrFrmt(ds4)
                                    dsRtn.Tables.Add(dtFetchTable)
                                End If
                                'Fetching Mortgagor Name From DB
                                StrRet = objDAL.FuncINV_sFetchMortgagor(strUnqID, strOPNo, AllowOverride)
                                If StrRet(0) = "-1" Then
                                    Dim dsFetchMort As New DataSet
                                    Dim dtFetchResult As DataTable
                                    Dim dtFetchTable As DataTable
                                    Dim drFetchTable As DataRow
                                    Dim ds4 As DataSet
                                    Dim dt3 As DataTable
                                    dsFetchMort = objTDll.FnXMLToDS(StrRet(1), "")
                                    dtFetchResult = New DataTable("TBLCONTROL")
                                    dtFetchTable = New DataTable
                                    dtFetchTable.Columns.Add("mortgagorname_GrdXml", Type.GetType("System.String"))
                                    drFetchTable = dtFetchTable.NewRow
                                    dtFetchTable.Rows.Add(drFetchTable)

                                    dt3 = New DataTable
                                    ds4 = New DataSet
                                    dt3 = dsFetchMort.Tables(0).Copy
                                    ds4.Tables.Add(dt3)
                                    ds4.Tables(0).TableName = "ITEMDET"
                                    ds4.DataSetName = "NewDataSet"
                                    dtFetchTable.Rows(0)("mortgagorname_GrdXml") = objTDll.FnXMLInAttrFrmt(ds4)
                                    dsRtn.Tables("TBLCONTROL").Rows(0)("mortgagorname_GrdXml") = objTDll.FnXMLInAttrFrmt(ds4)
                                    dsRtn.Tables.Add(dtFetchTable)
                                End If

                                'Fetching gurantor name From DB
                                StrRet = objDAL.FuncINV_sFetchGurantorName(strUnqID, strOPNo, AllowOverride)
                                If StrRet(0) = "-1" Then
                                    Dim dsFetchGrntr As New DataSet
                                    Dim dtFetchResult As DataTable
                                    Dim dtFetchTable As DataTable
                                    Dim drFetchTable As DataRow
                                    Dim ds4 As DataSet
                                    Dim dt3 As DataTable
                                    dsFetchGrntr = objTDll.FnXMLToDS(StrRet(1), "")
                                    dtFetchResult = New DataTable("TBLCONTROL")
                                    dtFetchTable = New DataTable
                                    dtFetchTable.Columns.Add("gurantorname_GrdXml", Type.GetType("System.String"))
                                    drFetchTable = dtFetchTable.NewRow
                                    dtFetchTable.Rows.Add(drFetchTable)

                                    dt3 = New DataTable
                                    ds4 = New DataSet
                                    dt3 = dsFetchGrntr.Tables(0).Copy
                                    ds4.Tables.Add(dt3)
                                    ds4.Tables(0).TableName = "ITEMDET"
                                    ds4.DataSetName = "NewDataSet"
                                    dtFetchTable.Rows(0)("gurantorname_GrdXml") = objTDll.FnXMLInAttrFrmt(ds4)
                                    dsRtn.Tables("TBLCONTROL").Rows(0)("gurantorname_GrdXml") = objTDll.FnXMLInAttrFrmt(ds4)
                                    dsRtn.Tables.Add(dtFetchTable)
                                End If

                                'Fetching DisbursementDetail From DB
                                StrRet = objDAL.FuncINV_sFetchDisbursementDetails(strUnqID, strOPNo, AllowOverride)
                                If StrRet(0) = "-1" Then
                                    Dim dsFetchDisbur As New DataSet
                                    Dim dtFetchResult As DataTable
                                    Dim dtFetchTable As DataTable
                                    Dim drFetchTable As DataRow
                                    Dim ds4 As DataSet
                                    Dim dt3 As DataTable
                                    dsFetchDisbur = objTDll.FnXMLToDS(StrRet(1), "")
                                    dtFetchResult = New DataTable("TBLCONTROL")
                                    dtFetchTable = New DataTable
                                    dtFetchTable.Columns.Add("disbursementdetails_GrdXml", Type.GetType("System.String"))
                                    drFetchTable = dtFetchTable.NewRow
                                    dtFetchTable.Rows.Add(drFetchTable)

                                    dt3 = New DataTable
                                    ds4 = New DataSet
                                    dt3 = dsFetchDisbur.Tables(0).Copy
                                    ds4.Tables.Add(dt3)
                                    ds4.Tables(0).TableName = "ITEMDET"
                                    ds4.DataSetName = "NewDataSet"
                                    dtFetchTable.Rows(0)("disbursementdetails_GrdXml") = objTDll.FnXMLInAttrFrmt(ds4)
                                    dsRtn.Tables("TBLCONTROL").Rows(0)("disbursementdetails_GrdXml") = objTDll.FnXMLInAttrFrmt(ds4)
                                    dsRtn.Tables.Add(dtFetchTable)
                                End If
                                'Fetching document List
                                StrRet = objDAL.FuncINV_sFetchDocumentsList(strUnqID, strOPNo, AllowOverride)
                                If StrRet(0) = "-1" Then
                                    Dim dsFetchDisbur As New DataSet
                                    Dim dtFetchResult As DataTable
                                    Dim dtFetchTable As DataTable
                                    Dim drFetchTable As DataRow
                                    Dim ds4 As DataSet
                                    Dim dt3 As DataTable
                                    dsFetchDisbur = objTDll.FnXMLToDS(StrRet(1), "")
                                    dtFetchResult = New DataTable("TBLCONTROL")
                                    dtFetchTable = New DataTable
                                    dtFetchTable.Columns.Add("documentslist_GrdXml", Type.GetType("System.String"))
                                    drFetchTable = dtFetchTable.NewRow
                                    dtFetchTable.Rows.Add(drFetchTable)

                                    dt3 = New DataTable
                                    ds4 = New DataSet
                                    dt3 = dsFetchDisbur.Tables(0).Copy
                                    ds4.Tables.Add(dt3)
                                    ds4.Tables(0).TableName = "ITEMDET"
                                    ds4.DataSetName = "NewDataSet"
                                    dtFetchTable.Rows(0)("documentslist_GrdXml") = objTDll.FnXMLInAttrFrmt(ds4)
                                    dsRtn.Tables("TBLCONTROL").Rows(0)("documentslist_GrdXml") = objTDll.FnXMLInAttrFrmt(ds4)
                                    dsRtn.Tables.Add(dtFetchTable)
                                End If
                                'Fetching meortgage details
                                StrRet = objDAL.FuncINV_sFetchMortgageDetails(strUnqID, strOPNo, AllowOverride)
                                If StrRet(0) = "-1" Then
                                    Dim dsFetchMortg As New DataSet
                                    Dim dtFetchResult As DataTable
                                    Dim dtFetchTable As DataTable
                                    Dim drFetchTable As DataRow
                                    Dim ds4 As DataSet
                                    Dim dt3 As DataTable
                                    dsFetchMortg = objTDll.FnXMLToDS(StrRet(1), "")
                                    dtFetchResult = New DataTable("TBLCONTROL")
                                    dtFetchTable = New DataTable
                                    dtFetchTable.Columns.Add("mortgagedetails_GrdXml", Type.GetType("System.String"))
                                    drFetchTable = dtFetchTable.NewRow
                                    dtFetchTable.Rows.Add(drFetchTable)

                                    dt3 = New DataTable
                                    ds4 = New DataSet
                                    dt3 = dsFetchMortg.Tables(0).Copy
                                    ds4.Tables.Add(dt3)
                                    ds4.Tables(0).TableName = "ITEMDET"
                                    ds4.DataSetName = "NewDataSet"
                                    dtFetchTable.Rows(0)("mortgagedetails_GrdXml") = objTDll.FnXMLInAttrFrmt(ds4)
                                    dsRtn.Tables("TBLCONTROL").Rows(0)("mortgagedetails_GrdXml") = objTDll.FnXMLInAttrFrmt(ds4)
                                    dsRtn.Tables.Add(dtFetchTable)
                                End If
                                'Fetching property Details
                                StrRet = objDAL.FuncINV_sPropertyDetails(strUnqID, strOPNo, AllowOverride)
                                If StrRet(0) = "-1" Then
                                    Dim dsFetchProp As New DataSet
                                    Dim dtFetchResult As DataTable
                                    Dim dtFetchTable As DataTable
                                    Dim drFetchTable As DataRow
                                    Dim ds4 As DataSet
                                    Dim dt3 As DataTable
                                    dsFetchProp = objTDll.FnXMLToDS(StrRet(1), "")
                                    dtFetchResult = New DataTable("TBLCONTROL")
                                    dtFetchTable = New DataTable
                                    dtFetchTable.Columns.Add("propertydetails_GrdXml", Type.GetType("System.String"))
                                    drFetchTable = dtFetchTable.NewRow
                                    dtFetchTable.Rows.Add(drFetchTable)

                                    dt3 = New DataTable
                                    ds4 = New DataSet
                                    dt3 = dsFetchProp.Tables(0).Copy
                                    ds4.Tables.Add(dt3)
                                    ds4.Tables(0).TableName = "ITEMDET"
                                    ds4.DataSetName = "NewDataSet"
                                    dtFetchTable.Rows(0)("propertydetails_GrdXml") = objTDll.FnXMLInAttrFrmt(ds4)
                                    dsRtn.Tables("TBLCONTROL").Rows(0)("propertydetails_GrdXml") = objTDll.FnXMLInAttrFrmt(ds4)
                                    dsRtn.Tables.Add(dtFetchTable)
                                End If
                                If StrRetLcl(0) = "-1" Then dsRtn = objTDll.FnXMLToDS(StrRetLcl(1), "")
                                StrRet(0) = "-1"
                            End If
                        End If
                    End If
                Else
                    StrRet(0) = "0"
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P019", "PROCESS", objTDll.FNReadResource("P019", strlang, "MSG"))
                End If
                If (strOPRTN = "N") Or (strOPRTN = "V") Or (strOPRTN = "M") Or (strOPRTN = "U") Then
                    Dim StrAddRet(3) As String
                    Dim dsadd As DataSet
                    'new code for fetching address
                    'Fetching Business address 
                    StrAddRet = objDAL.FuncFetchAddDetl(strUnqID, strBrId, strPrdId, strAcctId, "1")
                    If StrAddRet(0) = "-1" Then
                        dsadd = New DataSet
                        dsadd = objTDll.FnXMLToDS(StrAddRet(1), "")
                        dsRtn.Tables("TBLCONTROL").Rows(0)("BoBusAdd") = objTDll.FnXMLInAttrFrmt(dsadd)
                    End If
                    'Fetching Residential address
                    StrAddRet = objDAL.FuncFetchAddDetl(strUnqID, strBrId, strPrdId, strAcctId, "2")
                    If StrAddRet(0) = "-1" Then
                        dsadd = New DataSet
                        dsadd = objTDll.FnXMLToDS(StrAddRet(1), "")
                        dsRtn.Tables("TBLCONTROL").Rows(0)("BoResAdd") = objTDll.FnXMLInAttrFrmt(dsadd)
                    End If

                End If
            End If

            ' The task name ChkLstBoxLoad is written into the environment before serializing, so
            ' the reply built here carries it.
            objWELNONOGEN.FnChngEntColValues(ColnEntVar, "evTaskName", "ChkLstBoxLoad")

            StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg)
            Return (StrRet)
        Catch ex As Exception
            Throw
        Finally
            ' Closing here covers both the normal return and an exception.
            objTxn.FuncCloseConnection(strUnqID)
        End Try
    End Function
    ''' <summary>
    ''' Deletes the entry named by opno through FnDeleteARCReg, then clears its queue entries,
    ''' committing only when both return "-1". It reads the environment itself instead of calling
    ''' FnAssgnEvToStr, and ends its transaction explicitly on the "0" and "-1" outcomes rather than
    ''' in Finally, which only closes the connection. The local StrRet shadows the field.
    ''' </summary>
    Public Function FnDeleteFrmDB(ByVal strXml As String, Optional ByVal AllowOverride As Boolean = False) As String()
        Dim strOPNo, strvchid As String
        Dim strID, strLogDt As String
        Dim strDateTime As String
        Dim strScrMnVal As String
        Dim StrRet(2) As String
        Dim strRetUnauth() As String

        Try

            objXMLMsg.FuncGetXMLString(strXml, ColnEntVar, dsRtn, strerrmsg, _ScrXmlSchema)
            ''''getting variables used in this function
            strScrID = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evScrId")
            strID = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evUsrId")
            strOPRTN = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evOprtnTag")
            StrMnuId = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evMnuId")
            strLogDt = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evLogDt")
            strDateTime = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evDateTime")
            StrOprBrId = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evScrId")
            strlang = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evUsrBrwLang")
            StrBrId = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evBrId")
            ' The key is built here because FnAssgnEvToStr is not called; objTxn and the queue
            ' calls below all use it.
            strUnqID = strID & StrMnuId & strDateTime
            strconn = objBbkConfig.GetCnStr
            objTxn.FuncCreateConnection(strUnqID, strconn)
            tranmode2 = objTxn.FuncBeginTransaction(strUnqID, DAComCon.UdtTransactionLevel.ReadCommitted)
            ' opno from the first table names the entry to delete and also keys its queue entries.
            strOPNo = dsRtn.Tables(0).Rows(0).Item("opno")
            strScrMnVal = dsRtn.Tables(0).Rows(0).Item("opno")

            strLclRet = objDAL.FnDeleteARCReg(strUnqID, strOPNo, strvchid)

            ' A "0" delete appends E001 and rolls back at once; "-1" goes on to clear the queue,
            ' where "-1" commits with P002 and anything else appends E001 and rolls back.
            If strLclRet(0) = "0" Then
                StrRet(0) = "0"
                strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "E001", "Error", objTDll.FNReadResource("E001", strlang, "MSG"))
                objTxn.FuncRollbackTransaction(strUnqID)
            Else
                If strLclRet(0) = "-1" Then
                    ReDim strRetUnauth(3)
                    strRetUnauth = objuna.FnDelUnAuthRecs(strUnqID, StrMnuId, strScrMnVal, strlang)
                    If strRetUnauth(0) = "-1" Then
                        StrRet(0) = "-1"
                        strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P002", "Process", objTDll.FNReadResource("P002", strlang, "MSG"))
                        objTxn.FuncCommitTransaction(strUnqID)
                    Else
                        StrRet(0) = "0"
                        strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "E001", "Error", objTDll.FNReadResource("E001", strlang, "MSG"))
                        objTxn.FuncRollbackTransaction(strUnqID)
                    End If
                End If
            End If

            ' Element 1 is built after commit or rollback, so it carries the final message.
            StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg)
            Return (StrRet)
        Catch
            Throw
        Finally
            objTxn.FuncCloseConnection(strUnqID)
        End Try

    End Function
    Private Function FnAssignDescrFlds(ByVal ds As DataSet)
        Dim strLclRet() As String
        Try
            Dim dsRtn As New DataSet
            If strLclRet(0) = "-1" Then
                dsRtn = objTheDll.FnXMLToDS(strLclRet(1), "")
                If ds.Tables("FAM_tMasterCreation").Columns.Contains("DBrID") = False Then
                    ds.Tables("FAM_tMasterCreation").Columns.Add("DBrID")
                    ds.Tables("FAM_tMasterCreation").Columns.Add("DSellerCode")
                End If
                ds.Tables("LON_tInstEnt").Rows(0)("DBrID") = dsRtn.Tables(0).Rows(0).Item("BrName")
                ds.Tables("LON_tInstEnt").Rows(0)("DSellerCode") = dsRtn.Tables(0).Rows(0).Item("SellerCode")
            End If

        Catch ex As Exception
            Throw
        End Try
    End Function
    Public Function FnRtnListItem(ByVal strPurpose As String, ByVal strxml As String) As String
        Try
            Dim ColnField As New Collection
            Dim ColnValue As New Collection
            FnAssgnEvToStr(strxml, ColnEntVar, ds)
            objTxn.FuncCreateConnection(strUnqID, strconn)
            If strPurpose = "LCharge" Then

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
                ' ColnField and ColnValue are matched by position, so each parameter name and its
                ' value must be added in the same order.
                ColnField.Add("@P_PrdID")
                ColnValue.Add(strPrdId)
            End If


            ' FuncInitComp is called before FnRtnListItem runs the query under strUnqID; the
            ' DataSet it returns is kept in the DsObj field and serialized for the reply.
            ObjWELNONO.FuncInitComp()
            DsObj = ObjWELNONO.FnRtnListItem(strUnqID, strPurpose, ColnValue, ColnField) 'Execute Query
            Dim strRtnXml As String
            strRtnXml = objTDll.FnDSToXML(DsObj)
            Return strRtnXml
        Catch ex As Exception
            Throw
        Finally
            objTxn.FuncCloseConnection(strUnqID)
        End Try

    End Function
    ''' <summary>
    ''' Recomputes TotalValue for a screen event: NetRate, Quantity and Stt from TBLCONTROL go to
    ''' FnGetDescFld1, whose first result row supplies TotalValue, and the array comes back with the
    ''' rebuilt XML in element 1. The Function has no declared type, so callers receive the array as
    ''' Object.
    ''' </summary>
    Public Function FnCallFrmUIEvent(ByVal xmlstr As String, ByVal ctrlname As String, ByVal Eventname As String, Optional ByVal AllowOverride As Boolean = False)
        Try

            Dim DsInterest As DataSet
            strLclRet(0) = "-1"

            FnAssgnEvToStr(xmlstr, ColnEntVar, ds)
            objXMLMsg.FuncGetXMLString(xmlstr, ColnEntVar, dsRtn, strerrmsg, _ScrXmlSchema)
            ' These three values must be present in TBLCONTROL; a DBNull in any of them fails the
            ' conversion to String.
            StrNetRate = dsRtn.Tables("TBLCONTROL").Rows(0)("NetRate")
            strQuantity = dsRtn.Tables("TBLCONTROL").Rows(0)("Quantity")
            StrSTT = dsRtn.Tables("TBLCONTROL").Rows(0)("Stt")

            tranmode1 = objTxn.FuncCreateConnection(strUnqID, strconn)

            ' Element 1 of the DAL result is XML whose first table must have a row with
            ' TotalValue; element 0 is returned exactly as the DAL set it.
            strLclRet = objDAL.FnGetDescFld1(strUnqID, StrNetRate, strQuantity, StrSTT)
            DsInterest = objTDll.FnXMLToDS(strLclRet(1), "")
            dsRtn.Tables("TBLCONTROL").Rows(0)("TotalValue") = DsInterest.Tables(0).Rows(0).Item("TotalValue")

            strLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg)
            Return strLclRet

        Catch
            Throw
        Finally
            objTxn.FuncCloseConnection(strUnqID)
        End Try

    End Function

    ''' <summary>
    ''' Adds one TBLOMTASK row per control for 17 fixed controls. The flags passed are enable,
    ''' visible, read-only, row-hide and clear, in that order; strCons "I" shows the controls, and
    ''' any other value hides their rows. ds must already hold TBLOMTASK with its columns, as
    ''' FntaskMember builds it, and rows are added to the caller's DataSet in place.
    ''' </summary>
    Public Function Fntask(ByVal ds As DataSet, Optional ByVal strmode As String = "", Optional ByVal strCons As String = "I") As DataSet
        Try
            ' U and H both collapse into ReadOnly, so either gives identical rows.
            If strmode = "U" Then
                strmode = "ReadOnly"
            End If

            If strmode = "H" Then
                strmode = "ReadOnly"
            End If
            ' AM first adds TXTConstCode and TXTPrdID as enabled, visible and read-only, and since
            ' AM is not ReadOnly it then falls into the editable case.
            If strmode = "AM" Then
                FnTaskGroup(ds, "TXTConstCode", "y", "y", "y", "n", "n", , True)
                FnTaskGroup(ds, "TXTPrdID", "y", "y", "y", "n", "n", , True)
            End If
            ' Editable mode: with "I" each control is enabled and visible; otherwise each is
            ' disabled, hidden and has its row hidden.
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
                ' ReadOnly mode: with "I" each control is visible and read-only but disabled;
                ' otherwise it is disabled, hidden, read-only and has its row hidden.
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
            '******************************************************************************************************
        Catch ex As Exception
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Rebuilds TBLOMTASK from scratch and fills it with rows for the account-holder controls.
    ''' Remove throws when the table is absent, so ds must already contain it. The new table starts
    ''' with one blank row and every FnTaskGroup call below appends after it, so row 0 keeps an
    ''' empty CTLID.
    ''' </summary>
    Public Function FntaskMember(ByVal ds As DataSet, Optional ByVal strCusType As String = "", Optional ByVal strmode As String = "") As DataSet
        Try
            Dim drOMTask As DataRow

            '*****************************
            ds.Tables.Remove("TBLOMTASK")
            ds.Tables.Add("TBLOMTASK")

            ' Example: after this row Rows.Count is 1; the first FnTaskGroup call computes index
            ' 0, adds 1 for the new-row flag, finds Count 1 <= 1 and appends, then writes row 1.
            drOMTask = ds.Tables("TBLOMTASK").NewRow
            ds.Tables("TBLOMTASK").Rows.Add(drOMTask)

            With ds.Tables("TBLOMTASK").Columns
                .Add("CTLID", Type.GetType("System.String"))
                .Add("ENABLE", Type.GetType("System.String"))
                .Add("VISIBLE", Type.GetType("System.String"))
                .Add("READONLY", Type.GetType("System.String"))
                .Add("ROWHIDE", Type.GetType("System.String"))
                .Add("CLEARCTL", Type.GetType("System.String"))
                .Add("FOCUSTOCTRL", Type.GetType("System.String"))
            End With
            Dim strShowMemDet As String

            ' strCusType "Mem" shows the member controls, "NonMem" hides them, and any other value
            ' adds no rows beyond the blank one.
            strShowMemDet = ""
            If strCusType = "Mem" Then
                strShowMemDet = "ShowMemDet"
            ElseIf strCusType = "NonMem" Then
                strShowMemDet = "HideMemDet"
            Else
                strShowMemDet = ""
            End If

            If strmode = "U" Then
                strmode = "ReadOnly"
            End If

            If strmode = "H" Then
                strmode = "ReadOnly"
            End If

            If strShowMemDet = "ShowMemDet" Then
                If strmode = "ReadOnly" Then
                    FnTaskGroup(ds, "TXTAltID", "n", "y", "n", "n", "n", , True)
                    FnTaskGroup(ds, "TXTPrdID", "n", "y", "n", "n", "n", , True)
                    FnTaskGroup(ds, "LBLAcctID", "n", "y", "y", "n", "n", , True)
                    FnTaskGroup(ds, "CBOWhetherRepatriate", "n", "y", "y", "n", "n", , True)
                    FnTaskGroup(ds, "CBOAcctCyID", "n", "y", "n", "n", "n", , True)
                    FnTaskGroup(ds, "CKLChargeId", "n", "y", "n", "n", "n", , True)
                    ' The repatriation controls follow WhetherRepatriate in CUS_tShrAcctMst row 0:
                    ' "Yes" makes them visible, any other value hides their rows; in read-only
                    ' mode they are also disabled.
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
                    ' Editable mode mirrors the read-only case with enable set to "y"; LBLAcctID
                    ' and CBOWhetherRepatriate are flagged read-only in both modes.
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
            ElseIf strShowMemDet = "HideMemDet" Then
                ' NonMem hides every member control's row whatever the mode; LBLAcctID and
                ' CBOWhetherRepatriate are still flagged read-only.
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

    ''' <summary>
    ''' Schema handed to FuncGetXMLString and to objBL; set it before calling the entry points that
    ''' parse XML.
    ''' </summary>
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
    ''' FnSetToDB overwrites the backing field with evScrId, so a value set here does not reach that
    ''' method's queue checks.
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
    Public Property ParentScrId() As String
        Get
            Return _ParentScrId
        End Get
        Set(ByVal Value As String)
            _ParentScrId = Value
        End Set
    End Property
    ''' <summary>
    ''' Returns the next number for Purpose from objseq. When GetCurrentValue gives "", the sequence
    ''' is first initialized for this purpose and the next value is requested with strPrefx and
    ''' strSuffx; otherwise the next value is requested with strlocation. Either way the reply is
    ''' XML whose first table's first row holds the number in Value.
    ''' </summary>
    Public Function FnSeqNoGen(ByVal strUnqID As String, ByVal Purpose As String, ByVal strlocation As String, Optional ByVal strPrefx As String = "", Optional ByVal strSuffx As String = "") As String


        Try
            Dim strCurrGenVal, strNxtGenVal As String
            With objseq

                strCurrGenVal = .GetCurrentValue(strUnqID, Purpose)
                If strCurrGenVal = "" Then
                    .InitializeSeqProperties(strUnqID, Purpose, 1, 1, "", "", 1, "", "", "", "", 0)
                    strNxtGenVal = .GetNextValue(strUnqID, Purpose, strPrefx, strSuffx)
                    Return objTDll.FnXMLToDS(strNxtGenVal).Tables(0).Rows(0).Item("Value")
                Else
                    strNxtGenVal = .GetNextValue(strUnqID, Purpose, strlocation)
                    Return objTDll.FnXMLToDS(strNxtGenVal).Tables(0).Rows(0).Item("Value")
                End If
            End With
        Catch
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Writes one control's display flags into TBLOMTASK. With IsNewDataRow True a new row is
    ''' appended and written; with False the last existing row is overwritten, which needs at least
    ''' one row. Each omitted flag is stored as "". Example: FnTaskGroup(ds, "X", "y") overwrites
    ''' the last row with CTLID "X", ENABLE "y" and "" in the other five columns.
    ''' </summary>
    Public Function FnTaskGroup(ByRef dsTask As DataSet, ByVal CtlID As String, Optional ByVal yRnEnable As Char = Nothing, Optional ByVal yRnVisible As Char = Nothing, Optional ByVal yRnReadOnly As Char = Nothing, Optional ByVal yRnRowHide As Char = Nothing, Optional ByVal yRnClearCtl As Char = Nothing, Optional ByVal FocusToCtlID As String = Nothing, Optional ByVal IsNewDataRow As Boolean = False)
        'IsNewDataRow Parameter is used to add a New Row to the Task Dataset

        Try
            Dim intRowCnt As Integer
            Dim drOMTask As DataRow
            intRowCnt = dsTask.Tables("TBLOMTASK").Rows.Count - 1 'Gets the row count

            If IsNewDataRow = True Then
                intRowCnt += 1
                ' Count equals the incremented index at this point, so this test always passes and
                ' a row is always appended when IsNewDataRow is True.
                If dsTask.Tables("TBLOMTASK").Rows.Count <= intRowCnt Then
                    drOMTask = dsTask.Tables("TBLOMTASK").NewRow
                    dsTask.Tables("TBLOMTASK").Rows.Add(drOMTask)
                End If
            End If


            dsTask.Tables("TBLOMTASK").Rows(intRowCnt).Item("CTLID") = CtlID
            ' A Char compared with Nothing is compared with its default ChrW(0), so only an
            ' omitted flag takes the "" path; any real character, "n" included, is stored.
            If Not yRnEnable = Nothing Then
                dsTask.Tables("TBLOMTASK").Rows(intRowCnt).Item("ENABLE") = yRnEnable
            Else
                dsTask.Tables("TBLOMTASK").Rows(intRowCnt).Item("ENABLE") = ""
            End If
            If Not yRnVisible = Nothing Then
                dsTask.Tables("TBLOMTASK").Rows(intRowCnt).Item("VISIBLE") = yRnVisible
            Else
                dsTask.Tables("TBLOMTASK").Rows(intRowCnt).Item("VISIBLE") = ""
            End If
            If Not yRnReadOnly = Nothing Then
                dsTask.Tables("TBLOMTASK").Rows(intRowCnt).Item("READONLY") = yRnReadOnly
            Else
                dsTask.Tables("TBLOMTASK").Rows(intRowCnt).Item("READONLY") = ""
            End If
            If Not yRnRowHide = Nothing Then
                dsTask.Tables("TBLOMTASK").Rows(intRowCnt).Item("ROWHIDE") = yRnRowHide
            Else
                dsTask.Tables("TBLOMTASK").Rows(intRowCnt).Item("ROWHIDE") = ""
            End If
            If Not yRnClearCtl = Nothing Then
                dsTask.Tables("TBLOMTASK").Rows(intRowCnt).Item("CLEARCTL") = yRnClearCtl
            Else
                dsTask.Tables("TBLOMTASK").Rows(intRowCnt).Item("CLEARCTL") = ""
            End If
            ' For a String, Nothing and "" compare equal with =, so an empty control id also
            ' writes "".
            If Not FocusToCtlID = Nothing Then
                dsTask.Tables("TBLOMTASK").Rows(intRowCnt).Item("FOCUSTOCTRL") = FocusToCtlID
            Else
                dsTask.Tables("TBLOMTASK").Rows(intRowCnt).Item("FOCUSTOCTRL") = ""
            End If
        Catch
            Throw
        End Try

    End Function

    ''' <summary>
    ''' Takes the next number for strPurpose at branch strBrID and confirms it through SetNextValue;
    ''' when that reply's Changed is not "0", its Value replaces the number. Example: GetNextValue
    ''' yields 15 and SetNextValue reports Changed "0", so 15 is returned; with Changed "1" and
    ''' Value 16, 16 is returned. With no table or no row the function falls through and returns
    ''' Nothing.
    ''' </summary>
    Private Function FnSetAutoNum(ByVal strUnqID As String, ByVal strPurpose As String, ByVal strBrID As String)
        'Function for allowing user to enter new Sequence number
        Dim dsGetSeq As New DataSet
        Dim dsSetSeq As New DataSet
        Try
            Dim strNxtGenVal As String
            Dim oSeqcreator As DAComCon_SeqCreator
            oSeqcreator = objseq
            dsGetSeq = objTDll.FnXMLToDS(oSeqcreator.GetNextValue(strUnqID, strPurpose, strBrID))
            If dsGetSeq.Tables.Count > 0 Then
                If dsGetSeq.Tables(0).Rows.Count > 0 Then
                    strNxtGenVal = dsGetSeq.Tables(0).Rows(0)("Value")
                    dsSetSeq = objTDll.FnXMLToDS(oSeqcreator.SetNextValue(strUnqID, strNxtGenVal, strPurpose, "", strBrID))
                    'in case seqno is changed, the changed value is returned
                    If dsSetSeq.Tables(0).Rows(0)("Changed") <> "0" Then
                        strNxtGenVal = dsSetSeq.Tables(0).Rows(0)("Value")
                    End If
                    Return strNxtGenVal
                End If
            End If
            oSeqcreator = Nothing
        Catch
            Throw
        Finally
        End Try
    End Function
    '***************************************************************************************************
    Private Function FnGetAutoNum(ByVal strUnqID As String, ByVal strPurpose As String)
        ' Reads the next number for strPurpose with the StrBrId field as location and returns it
        ' without calling SetNextValue; with zero rows the function returns Nothing. FnFetchFrmDB
        ' uses it to prefill OPNo.
        Dim dsGetSeq As New DataSet
        Dim dsSetSeq As New DataSet
        Try
            Dim strNxtGenVal As String
            Dim oSeqcreator As DAComCon_SeqCreator
            oSeqcreator = objseq

            dsGetSeq = objTDll.FnXMLToDS(oSeqcreator.GetNextValue(strUnqID, strPurpose, StrBrId))
            If dsGetSeq.Tables(0).Rows.Count > 0 Then
                strNxtGenVal = dsGetSeq.Tables(0).Rows(0)("Value")
                Return strNxtGenVal
            End If
            oSeqcreator = Nothing
        Catch

            Throw
        Finally
        End Try
    End Function
    '***************************************************************************************************
    Private Function FnAssignAddsToDS(ByVal Purp As String, ByVal KeyFldID As String, ByVal SubID As String, ByVal strAddsXml As String, ByVal AccessdDt As String, ByVal AccessdBy As String, ByVal Oprtn As String) As String
        ' Parses strAddsXml, stamps approval, audit and key columns onto its ITEMDET table
        ' according to Oprtn, and returns the set in attribute-format XML. FnChkApprv decides for
        ' NC, GC and A, where a "0" result records automatic approval by "Auto" on AccessdDt.
        ' CRTDBY and CRTDDT are stamped for every operation.
        Try
            Dim dsAdds As New DataSet

            'adding approval flags into the xml

            Dim strXmlString As String
            Dim strArrApp(2) As String

            dsAdds = objTDll.FnXMLToDS(strAddsXml)
            If Oprtn = "NC" Or Oprtn = "GC" Then ' if record is locked in modify then add attribute in insert condition
                strArrApp = objuna.FnChkApprv(strUnqID, StrMnuId)
                ' NC/GC: "0" marks the rows approved and not sent back; otherwise the approval
                ' fields are blank, APPROVE is "N" and SENDTOEDIT is "Y". Blank values leave a new
                ' column DBNull because FnAssignToDS skips empty strings.
                If strArrApp(0) = "0" Then
                    FnAssignToDS(dsAdds, "LSTAPPRVDBY", "Auto", "ITEMDET")
                    FnAssignToDS(dsAdds, "LSTAPPRVDDT", AccessdDt, "ITEMDET")
                    FnAssignToDS(dsAdds, "APPROVE", "Y", "ITEMDET")
                    FnAssignToDS(dsAdds, "REJECT", "N", "ITEMDET")
                    FnAssignToDS(dsAdds, "SENDTOEDIT", "N", "ITEMDET")
                Else
                    FnAssignToDS(dsAdds, "LSTAPPRVDBY", "", "ITEMDET")
                    FnAssignToDS(dsAdds, "LSTAPPRVDDT", "", "ITEMDET")
                    FnAssignToDS(dsAdds, "APPROVE", "N", "ITEMDET")
                    FnAssignToDS(dsAdds, "REJECT", "", "ITEMDET")
                    FnAssignToDS(dsAdds, "SENDTOEDIT", "Y", "ITEMDET")


                End If
                FnAssignToDS(dsAdds, "PURPOSE", Purp, "ITEMDET")
                FnAssignToDS(dsAdds, "ID", KeyFldID, "ITEMDET")
                FnAssignToDS(dsAdds, "SUBID", SubID, "ITEMDET")
            ElseIf Oprtn = "MC" Then
                ' MC records only who modified and when, with no approval or key columns.
                FnAssignToDS(dsAdds, "LSTMODBY", AccessdBy, "ITEMDET")
                FnAssignToDS(dsAdds, "LSTMODDT", AccessdDt, "ITEMDET")

            ElseIf Oprtn = "A" Then 'get the status from enterprise vaiable and assign to the dataset


                strArrApp = objuna.FnChkApprv(strUnqID, StrMnuId)
                'record is lock in the unauthorised directory for authorisation then create data set with approve values

                If strArrApp(0) = "0" Then
                    FnAssignToDS(dsAdds, "LSTAPPRVDBY", "Auto", "ITEMDET")
                    FnAssignToDS(dsAdds, "LSTAPPRVDDT", AccessdDt, "ITEMDET")
                    FnAssignToDS(dsAdds, "APPROVE", "Y", "ITEMDET")
                    FnAssignToDS(dsAdds, "REJECT", "N", "ITEMDET")
                    FnAssignToDS(dsAdds, "SENDTOEDIT", "N", "ITEMDET")

                Else
                    ' For A the rows are marked approved either way; only the "0" result also
                    ' fills LSTAPPRVDBY and LSTAPPRVDDT.
                    FnAssignToDS(dsAdds, "APPROVE", "Y", "ITEMDET")
                    FnAssignToDS(dsAdds, "REJECT", "N", "ITEMDET")
                    FnAssignToDS(dsAdds, "SENDTOEDIT", "N", "ITEMDET")

                End If
                FnAssignToDS(dsAdds, "PURPOSE", Purp, "ITEMDET")
                FnAssignToDS(dsAdds, "ID", KeyFldID, "ITEMDET")
                FnAssignToDS(dsAdds, "SUBID", SubID, "ITEMDET")
            End If

            FnAssignToDS(dsAdds, "CRTDBY", AccessdBy, "ITEMDET")
            FnAssignToDS(dsAdds, "CRTDDT", AccessdDt, "ITEMDET")

            'converting ds to xml
            strXmlString = objTDll.FnXMLInAttrFrmt(dsAdds)
            Return strXmlString
        Catch ex As Exception
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Sets one column on the table named by TblNumber, adding the column as String when absent. A
    ''' new column gets ItmVal in every row; an existing one gets it only in row inti, which stays 0
    ''' here. An empty ItmVal writes nothing, so a new column stays DBNull. Example: ITEMDET with
    ''' three rows and a new APPROVE column set to "Y" gives "Y" in all three; if APPROVE already
    ''' existed, only row 0 changes.
    ''' </summary>
    Private Function FnAssignToDS(ByRef DSet As DataSet, ByVal ItmName As String, ByVal ItmVal As String, Optional ByVal TblNumber As String = "0")
        Try
            Dim i As Integer
            'Purpose of this function is to add column and value to specified row in specified table into the passed dataset object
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
    ''' Adds ItmName to the first table and sets it in row 0 only; Columns.Add raises
    ''' DuplicateNameException when the column already exists, so it suits fresh columns only, and
    ''' the table needs at least one row.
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
    ''' Ensures the column exists, then writes strItmVal into every row, unlike FnAssignToDS, which
    ''' touches only one row once the column exists. An empty value writes nothing. Example: three
    ''' rows with APPROVE already holding "N" and a value of "Y" leave all three rows at "Y".
    ''' </summary>
    Private Function FnAssignToDSApp(ByRef DSet As DataSet, ByVal strItmName As String, ByVal strItmVal As String, Optional ByVal StrTblNum As String = "0")
        Dim bln As Boolean = False
        Try
            '''''''''checking for the approve button updation
            For intctr2 As Integer = 0 To DSet.Tables(StrTblNum).Columns.Count - 1
                ' Names are compared with = rather than Columns.Contains; Contains ignores case,
                ' while = follows the Option Compare setting in force, which is binary and
                ' case-sensitive by default.
                If DSet.Tables(StrTblNum).Columns(intctr2).ColumnName = strItmName Then
                    bln = True
                    Exit For

                End If
            Next
            If Not bln Then
                DSet.Tables(StrTblNum).Columns.Add(strItmName, Type.GetType("System.String"))
            End If
            For intctr1 As Integer = 0 To DSet.Tables(StrTblNum).Rows.Count - 1
                If strItmVal <> "" Then
                    DSet.Tables(StrTblNum).Rows(intctr1).Item(strItmName) = strItmVal.ToString
                End If
            Next

        Catch
            Throw
        Finally

        End Try
    End Function
End Class

End Namespace
