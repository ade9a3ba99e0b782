' Handles one register screen on the server. FnInitPage, FnSetToDB, FnFetchFrmDB, FnDeleteFrmDB,
' FnRtnListItem and FnCallFrmUIEvent each take a request XML string and call FnAssgnEvToStr first,
' because it fills the shared fields the later steps read, such as the operation tag, the branch
' and strUnqID. Most of them answer with a string array: element 0 is a status and element 1 is
' response XML built from dsRtn and strerrmsg. Database work goes through objtxn, keyed by
' strUnqID, and each entry point that opens a connection closes it in Finally. The control-state
' methods write one row per control into TBLOMTASK.
Imports WELNONOFRW

Namespace OM_INTACCTS
Partial Public Class OM_SARPERREG

    ''' <summary>
    ''' Supplies the connection string that FnAssgnEvToStr reads on every call.
    ''' </summary>
    Dim objBbkConfig As New FRW.CBS_Config.CBS_Config ' object of class FRW.CBS_Config.CBS_Config
    ''' <summary>
    ''' Used by FnFetchFrmDB to receive the screen schema and, in the View path, for key validation
    ''' and the pending-record check.
    ''' </summary>
    Dim objBL As New INTACCTS.BL.BL_CLEAREGPRO
    Dim objdraft As New FRW.TTDraft.DAL_Draft  'Object Of Class FRW.TTDraft.DAL_Draft
    ''' <summary>
    ''' Data access for the register table: branch and product checks, insert, modify, approve, and
    ''' the modify-load and interest reads.
    ''' </summary>
    Dim objDAL As New DAL_INTACCTS.DAL_SARPERREG
    Dim ObjWELNONO As New DAL_WELNONO.clsWELNONO
    ''' <summary>
    ''' Converts between DataSet and XML and reads localized message text by id. objTheDll and
    ''' objTTDepr are further instances of the same type and are used for the same calls.
    ''' </summary>
    Dim objTDll As New FRW.TTDeveloper.StrManip
    Dim objTheDll As New FRW.TTDeveloper.StrManip
    Dim objWELNONOGEN As New WELNONOGEN.clsWELNONOGEN
    Dim objXMLMsg As New FRW.TTXMLMessage.clsXMLMessage
    ''' <summary>
    ''' Connection and transaction manager. Every call passes strUnqID, which names the connection
    ''' opened by FuncCreateConnection and later committed, rolled back or closed.
    ''' </summary>
    Dim objtxn As New TTDataAccess.FRW.TTDataAccess.DAComCon
    Dim objsys As New DAL_WELNONO.clsWELNONO
    ''' <summary>
    ''' Sequence generator behind FnSeqNoGen, FnSetAutoNum and FnGetAutoNum.
    ''' </summary>
    Dim objseq As New FRW.TTSeqCreator.DAComCon_SeqCreator  'Object of Class FRW.TTSeqCreator.DAComCon_SeqCreator
    ''' <summary>
    ''' Queue of unauthorized records. Insert, reject, delete and the approval check go through this
    ''' instance, while objUnAuth handles fetching, updating and reading queued records.
    ''' </summary>
    Dim objuna As New FRW.TTUnAuthorized.TTUnAuthorized  'Object of Class FRW.TTUnAuthorized.TTUnAuthorized
    Dim objBSGen As New WELNONOGEN.clsWELNONOGEN  'Object of Class WELNONO.WELNONOGEN.clsWELNONOGEN
    ''' <summary>
    ''' A second instance of the same data-access class as objDAL; only the View path of
    ''' FnFetchFrmDB reads through it.
    ''' </summary>
    Dim objadd As New DAL_INTACCTS.DAL_SARPERREG
    Dim objTTDepr As New FRW.TTDeveloper.StrManip 'Object of Class  FRW.TTDeveloper.StrManip
    Dim objUnAuth As New FRW.TTUnAuthorized.TTUnAuthorized
    ''' <summary>
    ''' Event-variable collection filled by FuncGetXMLString, read by name through FnRtnEntColValue,
    ''' and passed into each FuncSetXMLString call that builds a response.
    ''' </summary>
    Private ColnEntVar() As Collection
    ''' <summary>
    ''' Screen data parsed from the request. Methods edit its rows and serialize it back as element
    ''' 1 of the result, so a change made to dsRtn is what reaches the client.
    ''' </summary>
    Dim dsRtn As New DataSet
    Dim _ParentMnuId, _ScrXmlSchema, _ParentXML As String
    Dim strScrChangXML, _ScrXmlCaption, _ParentScrId As String
    Dim strCrtdBy As String
    Dim StrMnuId As String  'Menu Id Stores The Menu Id For Which The Procedure Is Invoked
    Dim strerrmsg1 As String
    Dim SelectedItems, StrChrgId, strapprove, strPKID, StrBrId, strSlNo, strchecksum As String
    Dim StrCommitFld, stradd As String
    ''' <summary>
    ''' strerrmsg collects message entries appended through FuncAppendMessage and is passed into
    ''' each FuncSetXMLString call that builds a response.
    ''' </summary>
    Dim strCrtdDtTime, strerrmsg, strlang, strTblName As String
    Dim strOPRTN As String ' It Stores The Operation That's Being Performed Like Add, Modify, Delete, View, Approve
    ''' <summary>
    ''' Connection key built in FnAssgnEvToStr from user id, menu id and event time with the spaces
    ''' removed. For example, "U1", "M9" and "10 30" give "U1M91030".
    ''' </summary>
    Dim strUnqID As String
    Dim strScrMnVal As String
    Dim strMsgID As String
    Dim StrFldNm, StrtblNm As String
    Dim mode As String
    Dim strconn, strPrdId, StrDispFld, strSellerCode As String
    Dim dsBy As New DataSet
    Dim ds As New DataSet, DsSel As New DataSet, dss As New DataSet, dsdraft As New DataSet, dsChrgTmp As New DataSet, dsnew As New DataSet, DsObj As New DataSet, dsAddRef As New DataSet, dsAdd As New DataSet
    Dim dsDesc, dssnew, dssupd, dsreturn As New DataSet
    Dim DRW As DataRow


    Dim dradd As DataRow
    Dim StrMsgParam As String
    ''' <summary>
    ''' These arrays are declared with upper bound 2, so each has three slots. The code here fills
    ''' slot 0 (status, "-1" for success) and slot 1 (response XML).
    ''' </summary>
    Dim StrRet(2), strscreenxml, StrOprBrId As String, StrUnRet(2), StrAddRet(2), StrRetLcl(2), strChargeID(2) As String
    Dim Ret(2), RetDesc(2) As String
    Dim strLclRet(2) As String
    Dim strAppRet(2) As String
    Dim StrSelChkLstItems() As String
    ''' <summary>
    ''' inti is a field, so the charge loop in FnCallFrmUIEvent and the existing-column write in
    ''' FnAssignToDS share the same counter.
    ''' </summary>
    Dim inti, IntVald As Integer
    Dim strScrMVal As String
    Dim stropbrid, strtxnflag, strScrID As String
    Dim tranmode1, tranmode2 As Boolean
    Dim XMLSchema As String
    Dim strScripCode, strScripName As String
    ''' <summary>
    ''' Opens no connection. It parses the request twice, first into a DETAIL dataset through
    ''' FnAssgnEvToStr and then into dsRtn, and echoes dsRtn back with status "-1".
    ''' </summary>
    Public Function FnInitPage(ByVal strXml As String, Optional ByVal AllowOverride As Boolean = False) As String()
        Try
            Dim dsAssignFields As New DataSet, StrRetCtl(2) As String
            dsAssignFields.DataSetName = "DETAIL"
            '**Common code to assign event variable to collection
            FnAssgnEvToStr(strXml, ColnEntVar, dsAssignFields)
            objXMLMsg.FuncGetXMLString(strXml, ColnEntVar, dsRtn, strerrmsg, _ScrXmlSchema)
            StrRetCtl(0) = "-1"
            StrRetCtl(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg)
            Return StrRetCtl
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
    ''' Parses the request into ColnEntVar and DS, then copies the common event variables into
    ''' fields. Every entry point calls it first because strUnqID, strconn, strOPRTN and StrOprBrId
    ''' are read right after it returns.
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
            ' The key is rebuilt on every request, so each call gets its own connection name; the
            ' next line strips spaces, turning "U1M910 30" into "U1M91030".
            strUnqID = strCrtdBy & StrMnuId & strCrtdDtTime
            strUnqID = Replace(strUnqID, " ", "")
        Catch ex As Exception
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Saves the screen according to strOPRTN: "NC" or "GC" insert and queue the record for
    ''' approval, "A" approves, "R" rejects, and "MC" modifies. Branches commit or roll back on
    ''' objtxn themselves. The Finally block then commits or rolls back again by StrCommitFld and
    ''' closes the connection, so a thrown exception ends in rollback.
    ''' </summary>
    Public Function FnSetToDB(ByVal strXml As String, ByVal AllowOverride As String) As String()
        Dim strOprnRetvalArr(2) As String
        Dim dsChkMode, DssTmp As New DataSet
        Dim DstCalc, dsCalc As DataSet
        Dim strLnAcctId As String
        Dim NoErr As Boolean
        Dim StrXMLDet, strBrID, strProd, StrSldId As String
        Dim strScrID, strlogdate, strBrWs, strXMLStr As String

        Try
            'Initializing The DataSets.
            DstCalc = New DataSet()
            dsCalc = New DataSet()
            strLnAcctId = "0"
            ' Only this line and the Catch block set StrCommitFld in this method, and the Finally
            ' block reads it.
            StrCommitFld = "-1"
            'Asiignning All The Common Values Into Variables.
            FnAssgnEvToStr(strXml, ColnEntVar, ds)
            objXMLMsg.FuncGetXMLString(strXml, ColnEntVar, dsRtn, strerrmsg, _ScrXmlSchema)
            ' Key value for the screen record: SI_No joined with itself, so SI_No "17" gives
            ' "17|17".
            strScrMnVal = Me.dsRtn.Tables(0).Rows(0).Item("SI_No") + "|" + Me.dsRtn.Tables(0).Rows(0).Item("SI_No")
            ' StrSldId and StrDispFld both hold SI_No. StrSldId keys the queue calls (insert,
            ' approve, reject, update), and StrDispFld keys the approve call and the queue fetch
            ' in MC.
            StrSldId = Me.dsRtn.Tables("CRT_tSARFPERREG").Rows(0).Item("SI_No")
            strTblName = dsRtn.Tables(0).TableName
            StrDispFld = Me.dsRtn.Tables("CRT_tSARFPERREG").Rows(0).Item("SI_No")
            ' Opened before branching, so the Finally block has a connection to close on every
            ' path, including the validation failures.
            tranmode1 = objtxn.FuncCreateConnection(strUnqID, strconn)
            strScrID = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evScrId")
            strlogdate = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evLogDt")
            strBrWs = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evBrID")
            ' ds is the copy parsed by FnAssgnEvToStr; its XML is what the insert path stores in
            ' the unauthorized queue.
            strXMLStr = objTDll.FnDSToXML(ds)

            If strOPRTN = "NC" Or strOPRTN = "GC" Then

                StrXMLDet = objTDll.FnDSToXML(dsRtn)
                strBrID = dsRtn.Tables(0).Rows(0).Item("Branch_id")
                ' A branch that fails bdp_FnIsValidBrId against the operator's branch yields V012
                ' and status "0", and no insert is attempted.
                NoErr = objDAL.bdp_FnIsValidBrId(strUnqID, strBrID, StrOprBrId, StrMnuId)
                If NoErr = True Then
                    strProd = dsRtn.Tables(0).Rows(0).Item("nam_of_product")
                    ' An empty string from the product check means the product is not accepted,
                    ' giving V009 and status "0". No rollback is issued here, so Finally commits
                    ' because StrCommitFld is still "-1".
                    If objDAL.FnChkProductID_VAL(strUnqID, strProd) <> "" Then
                        strLclRet = objDAL.FunCRT_sInsSARFPERREG(StrXMLDet, strUnqID)
                        ' The record is queued only once its insert is done ("-1"), so a failure
                        ' of either decides the rollback (status "0", E001) below.
                        If strLclRet(0) = "-1" Then strLclRet = objuna.FnInsertUnAuth(strUnqID, strScrID, StrSldId, strBrWs, "", strCrtdBy, strlogdate, strXMLStr)
                        If strLclRet(0) = "-1" Then
                            StrRet(0) = "-1"
                            strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P006", "Process", objTDll.FNReadResource("P006", strlang, "MSG"), "")
                            objtxn.FuncCommitTransaction(strUnqID)
                        Else
                            StrRet(0) = "0"
                            strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "E001", "Error", objTDll.FNReadResource("E001", strlang, "MSG"), "")
                            objtxn.FuncRollbackTransaction(strUnqID)
                        End If
                    Else
                        strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "V009", "VALIDATION", objTDll.FNReadResource("V009", strlang, "MSG"), "")
                        StrRet(0) = "0"
                    End If
                Else
                    StrRet(0) = "0"
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "V012", "Validation", objTDll.FNReadResource("V012", strlang, "MSG"), "")
                End If
                ' The response is rebuilt from dsRtn together with every message appended in this
                ' branch.
                StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg)
                Return StrRet

            ElseIf strOPRTN = "A" Then

                'Calling the FnApprove For the Approval Process
                Dim StrmsgShow As String
                Dim strXMLAPPstr As String

                ' The approve call receives the screen data as XML, keyed by StrDispFld.
                strXMLAPPstr = objTDll.FnDSToXML(dsRtn)

                Dim Objunauth As New FRW.TTUnAuthorized.TTUnAuthorized
                Dim dsAp As New DataSet, Objstr As New FRW.TTDeveloper.StrManip
                Dim strstringret() As String
                ' FnApprove decides whether the record may be approved. Only status "1" goes on to
                ' FnApprovesarperreg, and codes "2" to "5" become the messages chosen below.
                strstringret = Objunauth.FnApprove(strUnqID, StrMnuId, StrSldId, StrOprBrId, strCrtdBy, strlogdate)
                If strstringret(0) = "1" Then

                    ' Unlike the other calls in this method, a "-1" from FnApprovesarperreg is
                    ' handled as failure (E001 and rollback), and any other value as success (P003
                    ' and commit).
                    strLclRet = objDAL.FnApprovesarperreg(strUnqID, StrDispFld, strXMLAPPstr)
                    If strLclRet(0) = "-1" Then
                        StrRet(0) = "0"
                        strerrmsg = Me.objXMLMsg.FuncAppendMessage(strerrmsg, "E001", "Error", Me.objTDll.FNReadResource("E001", strlang, "MSG"), "")
                        objtxn.FuncRollbackTransaction(strUnqID)
                    Else
                        StrRet(0) = "-1"
                        strerrmsg = Me.objXMLMsg.FuncAppendMessage(strerrmsg, "P003", "Process", Me.objTDll.FNReadResource("P003", strlang, "MSG"), "")
                        objtxn.FuncCommitTransaction(strUnqID)
                    End If

                Else
                    ' Status codes 2 to 5 from FnApprove map to message ids P014, P007, V040 and
                    ' P008.
                    If strstringret(0) = "2" Then
                        StrmsgShow = "P014"
                    ElseIf strstringret(0) = "3" Then
                        StrmsgShow = "P007"
                    ElseIf strstringret(0) = "4" Then
                        StrmsgShow = "V040"
                    ElseIf strstringret(0) = "5" Then
                        StrmsgShow = "P008"
                    End If
                End If
                ' StrmsgShow stays Nothing when approval went ahead or when FnApprove returned a
                ' code outside 2 to 5. VB compares Nothing as equal to "", so no extra message is
                ' added in those cases.
                If StrmsgShow <> "" Then
                    StrRet(0) = "0"
                    ' This message text is read through the local Objstr instance rather than
                    ' objTDll.
                    strerrmsg = Me.objXMLMsg.FuncAppendMessage(strerrmsg, StrmsgShow, "Process", Objstr.FNReadResource(StrmsgShow, strlang, "MSG"), "")
                End If

                StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg)
                Return StrRet
            ElseIf strOPRTN = "R" Then
                Dim strXMlstr1, strXMlstr2, strApprIs As String
                Dim strRetVal() As String
                strXMlstr1 = "y"
                strXMlstr2 = "y"
                'Calling the FnReject function for the rejecton process
                strApprIs = FnIsHistory(strUnqID, StrMnuId, StrMnuId)
                strRetVal = objuna.FnReject(strUnqID, StrMnuId, StrSldId, StrOprBrId)
                ' This FnReject call passes the current response XML and two "y" flags. Its status
                ' decides between P004 with commit and E002 with rollback.
                strRetVal = objuna.FnReject(strUnqID, objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg), strXMlstr1, strXMlstr2)

                If strRetVal(0) = "-1" Then
                    strerrmsg = Me.objXMLMsg.FuncAppendMessage(strerrmsg, "P004", "Process", Me.objTDll.FNReadResource("P004", strlang, "MSG"), "")
                    objtxn.FuncCommitTransaction(strUnqID)
                Else
                    strerrmsg = Me.objXMLMsg.FuncAppendMessage(strerrmsg, "E002", "Process", Me.objTDll.FNReadResource("E002", strlang, "MSG"), "")
                    objtxn.FuncRollbackTransaction(strUnqID)
                End If
                ' strRetVal is returned as it is, so element 0 is FnReject's own status rather
                ' than a value set in this method.
                strRetVal(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg)
                Return strRetVal

            ElseIf strOPRTN = "MC" Then

                ' Modify path: the same branch and product checks as insert, then the update, then
                ' the queued unauthorized copy is refreshed with the new XML.
                Dim Modxml, StrBrIdchk As String
                Dim NoErr1 As Boolean
                Modxml = objTDll.FnDSToXML(dsRtn)

                StrBrIdchk = dsRtn.Tables(0).Rows(0).Item("Branch_id")

                NoErr1 = objDAL.bdp_FnIsValidBrId(strUnqID, StrBrIdchk, StrOprBrId, StrMnuId)

                If NoErr1 = True Then
                    strProd = dsRtn.Tables(0).Rows(0).Item("nam_of_product")
                    If objDAL.FnChkProductID_VAL(strUnqID, strProd) <> "" Then
                        ' The modify result goes into the StrRet field, and its status, checked
                        ' below, decides between E001 and P001.
                        StrRet = objDAL.FuncCRT_smodSARFPERREG(Modxml, strUnqID)
                        ' ***unauth block***
                        strLclRet = objUnAuth.FnFetchFrmUnAuth(strUnqID, strScrID, StrDispFld, StrOprBrId)
                        If strLclRet(0) = "-1" Then
                            strLclRet = objUnAuth.FnUpdateUnAuth(strUnqID, strScrID, StrSldId, strBrWs, StrSldId, Modxml, strCrtdBy, strlogdate)
                        End If
                        ' ***unauth block***

                        ' A modify that found no record ("0") answers "0" with E001.
                        If StrRet(0) <> "-1" Then
                            strLclRet(0) = "0"
                            strerrmsg = Me.objXMLMsg.FuncAppendMessage(strerrmsg, "E001", "Error", Me.objTDll.FNReadResource("E001", strlang, "MSG"), "")
                        ElseIf strLclRet(0) = "-1" Then
                            strerrmsg = Me.objXMLMsg.FuncAppendMessage(strerrmsg, "P001", "Process", Me.objTDll.FNReadResource("P001", strlang, "MSG"), "")
                            objtxn.FuncCommitTransaction(strUnqID)

                        Else

                            ' The modify succeeded but the queue step did not. P001 and status
                            ' "-1" are still returned, and Finally commits because StrCommitFld is
                            ' still "-1".
                            strerrmsg = Me.objXMLMsg.FuncAppendMessage(strerrmsg, "P001", "PROCESS", Me.objTheDll.FNReadResource("P001", strlang, "MSG"), "")
                            strLclRet(0) = "-1"

                        End If
                    Else
                        strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "V009", "VALIDATION", objTDll.FNReadResource("V009", strlang, "MSG"), "")
                        strLclRet(0) = "0"
                    End If
                Else

                    strLclRet(0) = "0"
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "V012", "Validation", objTDll.FNReadResource("V012", strlang, "MSG"), "")

                End If

            End If

            ' Results of the MC path arrive here. strLclRet is a field, so for an operation tag
            ' not handled above it returns whatever an earlier call left in it, with fresh
            ' response XML.
            strLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg)
            Return strLclRet
        Catch ex As Exception
            ' Setting "0" makes Finally roll back before the exception reaches the caller.
            StrCommitFld = "0"
            Throw
        Finally
            ' Runs after every branch, including branches that already committed or rolled back.
            If StrCommitFld = "-1" Then

                objtxn.FuncCommitTransaction(strUnqID)
            Else
                objtxn.FuncRollbackTransaction(strUnqID)
            End If

            objtxn.FuncCloseConnection(strUnqID)
        End Try
    End Function
    ''' <summary>
    ''' Reads the branch into StrBrId, the product into strPrdId and an account id from CUS_tCusMst
    ''' and CUS_tShrAcctMst, so both tables need a first row. When the incoming status in strLclRet
    ''' is "0", its text becomes the base of strerrmsg.
    ''' </summary>
    Public Function FnChkChildApproval(ByVal strUnqID As String, ByVal ds As DataSet, ByRef strLclRet() As String) As String()
        Try

            Dim dsRet As DataSet
            Dim inti, inti1 As Integer
            Dim strBussDt, StrRet(2) As String
            Dim strpdtid As String
            Dim strMsg As String
            strBussDt = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evBusnsDt")
            StrBrId = ds.Tables("CUS_tCusMst").Rows(0).Item("BrID")
            strPrdId = ds.Tables("CUS_tShrAcctMst").Rows(0).Item("PrdID")
            strpdtid = ds.Tables("CUS_tShrAcctMst").Rows(0).Item("AcctID")
            If strLclRet(0) = "0" Then
                strerrmsg = strLclRet(1)
            End If
            dsRet = New DataSet
            If StrRet(0) = "0" Then

                dsRet = objTDll.FnXMLToDS(StrRet(1))
                ' Each row of the decoded error XML carries ERRORNO and VALUE. The message text
                ' for ERRORNO is filled with VALUE and appended, and the caller's strLclRet,
                ' passed ByRef, receives the growing message text.
                For inti = 0 To dsRet.Tables(0).Rows.Count - 1

                    strLclRet(0) = StrRet(0)
                    strerrmsg1 = objTDll.FNReadResource(dsRet.Tables(0).Rows(inti).Item("ERRORNO"), strlang, "MSG")
                    strMsg = FRW.TTXMLMessage.clsXMLMessage.FnAssgnMsgParam(dsRet.Tables(0).Rows(inti).Item("VALUE"), strerrmsg1)
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, dsRet.Tables(0).Rows(inti).Item("ERRORNO"), "ERROR", strMsg, "")
                    strLclRet(1) = strerrmsg
                Next


            End If

        Catch ex As Exception
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Loads data for the screen by strOPRTN: "M" reads a record for modify, "N" assigns a new
    ''' serial number, "U" reads a queued unauthorized record, and "V" views a saved record after
    ''' key checks. It opens a connection but begins no transaction, and closes the connection in
    ''' Finally.
    ''' </summary>
    Public Function FnFetchFrmDB(ByVal strXml As String, ByVal AllowOverride As Boolean) As String()
        Dim StrUnRet(2) As String
        Try
            Dim StrSldId As String
            Dim StrPKID As String
            Dim strGetRet() As String

            FnAssgnEvToStr(strXml, ColnEntVar, ds)
            objXMLMsg.FuncGetXMLString(strXml, ColnEntVar, dsRtn, strerrmsg, _ScrXmlSchema)
            ' Unlike FnSetToDB, the key here is SI_No alone.
            strScrMnVal = Me.dsRtn.Tables(0).Rows(0).Item("SI_No")

            StrSldId = Me.dsRtn.Tables("CRT_tSARFPERREG").Rows(0).Item("SI_No")
            strTblName = dsRtn.Tables(0).TableName
            StrDispFld = Me.dsRtn.Tables("CRT_tSARFPERREG").Rows(0).Item("SI_No")


            tranmode1 = objtxn.FuncCreateConnection(strUnqID, strconn)
            If strOPRTN = "M" Then
                objBL.ScrXmlSchema = _ScrXmlSchema


                ' Status "0" from this check stops the modify load with V015; any other status
                ' leads to the record read.
                StrUnRet = objDAL.FuncSAM_sInterest_Chk(strUnqID, StrDispFld)
                If StrUnRet(0) = "0" Then
                    strerrmsg = Me.objXMLMsg.FuncAppendMessage(strerrmsg, "V015", "PROCESS", Me.objTTDepr.FNReadResource("V015", strlang, "MSG"), "")
                    StrUnRet(0) = "0"
                Else
                    StrUnRet = objDAL.FuncCRT_sModViewSARFPERREG(strUnqID, StrSldId, AllowOverride)
                    'Modify
                    dsAdd = New DataSet
                    ' The read returns a table named "table". Its first row overwrites the first
                    ' row of CRT_tSARFPERREG field by field, so a field added to the screen must
                    ' be copied here and in the View path below.
                    dsAdd = objTDll.FnXMLToDS(StrUnRet(1))
                    dsRtn.Tables("CRT_tSARFPERREG").Rows(0).Item("SI_No") = dsAdd.Tables("table").Rows(0).Item("SI_No")
                    dsRtn.Tables("CRT_tSARFPERREG").Rows(0).Item("BDPSanRef") = dsAdd.Tables("table").Rows(0).Item("BDPSanRef")
                    dsRtn.Tables("CRT_tSARFPERREG").Rows(0).Item("Branch_ID") = dsAdd.Tables("table").Rows(0).Item("Branch_ID")
                    dsRtn.Tables("CRT_tSARFPERREG").Rows(0).Item("Nam_Of_Product") = dsAdd.Tables("table").Rows(0).Item("Nam_Of_Product")

                    dsRtn.Tables("CRT_tSARFPERREG").Rows(0).Item("AccNo") = dsAdd.Tables("table").Rows(0).Item("AccNo")

                    dsRtn.Tables("CRT_tSARFPERREG").Rows(0).Item("Nam_Of_Borrower") = dsAdd.Tables("table").Rows(0).Item("Nam_Of_Borrower")
                    dsRtn.Tables("CRT_tSARFPERREG").Rows(0).Item("Loan_Amt_Sanctioned") = dsAdd.Tables("table").Rows(0).Item("Loan_Amt_Sanctioned")
                    dsRtn.Tables("CRT_tSARFPERREG").Rows(0).Item("As_On_Date") = dsAdd.Tables("table").Rows(0).Item("As_On_Date")
                    dsRtn.Tables("CRT_tSARFPERREG").Rows(0).Item("Pre_Dues") = dsAdd.Tables("table").Rows(0).Item("Pre_Dues")
                    dsRtn.Tables("CRT_tSARFPERREG").Rows(0).Item("Int_Pen_Total") = dsAdd.Tables("table").Rows(0).Item("Int_Pen_Total")
                    dsRtn.Tables("CRT_tSARFPERREG").Rows(0).Item("Dat_Of_ForClosure") = dsAdd.Tables("table").Rows(0).Item("Dat_Of_ForClosure")
                    dsRtn.Tables("CRT_tSARFPERREG").Rows(0).Item("Dat_Of_Ho_Per") = dsAdd.Tables("table").Rows(0).Item("Dat_Of_Ho_Per")
                    dsRtn.Tables("CRT_tSARFPERREG").Rows(0).Item("Dat_Of_Handle_LAD") = dsAdd.Tables("table").Rows(0).Item("Dat_Of_Handle_LAD")
                    dsRtn.Tables("CRT_tSARFPERREG").Rows(0).Item("OriginalFile") = dsAdd.Tables("table").Rows(0).Item("OriginalFile")
                    dsRtn.Tables("CRT_tSARFPERREG").Rows(0).Item("Remarks") = dsAdd.Tables("table").Rows(0).Item("Remarks")
                    StrUnRet(0) = "-1"
                End If
            ElseIf strOPRTN = "N" Then  'New
                objBL.ScrXmlSchema = _ScrXmlSchema
                ' The new serial number comes from FnGetAutoNum with purpose "SINOSPR". Its branch
                ' argument is the StrBrId field, which this method does not set.
                dsRtn.Tables("CRT_tSARFPERREG").Rows(0).Item("SI_No") = FnGetAutoNum(strUnqID, "SINOSPR")
                StrUnRet(0) = "-1"
            ElseIf strOPRTN = "U" Then  'Unauth 

                ' The queued record is found by the HDU_PK_ID held in TBLCONTROLDEF.
                StrPKID = dsRtn.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID")
                strGetRet = objUnAuth.FnGETUnAuth(strUnqID, StrPKID)
                If strGetRet(0) = "-1" Then
                    ' Two decodes are needed: the outer XML gives a table whose first cell holds
                    ' the stored screen XML, and that inner XML becomes dsRtn.
                    dsRtn = objTDll.FnXMLToDS(strGetRet(1))
                    dsRtn = objTDll.FnXMLToDS(dsRtn.Tables(0).Rows(0).Item(0))
                    StrUnRet(0) = "-1"
                Else
                    'Msg. cannot be Un-Authorised
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "V017", "PROCESS", objTTDepr.FNReadResource("V017", strlang, "MSG"), "")
                    StrUnRet(0) = "0"
                End If
            ElseIf strOPRTN = "V" Then
                'View block
                objBL.ScrXmlSchema = _ScrXmlSchema
                ' Key validation runs on ds, the FnAssgnEvToStr copy. A "0" status and its message
                ' go straight back to the client without the response being rebuilt.
                strLclRet = objBL.FnKeyvaldtn(strUnqID, objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg))
                If strLclRet(0) = "0" Then
                    StrUnRet(0) = strLclRet(0)
                    StrUnRet(1) = strLclRet(1)
                    Return StrUnRet

                End If
                'Keyvalue Exists
                If strLclRet(0) = "-1" Then
                    ' A "0" from FnChkExists means the key is already pending authorisation; this
                    ' path then returns status "1" with that message.
                    strLclRet = objBL.FnChkExists(strUnqID, Me.objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg))

                    If strLclRet(0) = "0" Then
                        ' Keyvalue Already Exists In Unauthorized (Pending For Authorisation)
                        StrUnRet(1) = strLclRet(1)
                        StrUnRet(0) = "1"

                        Return StrUnRet

                    End If
                    StrUnRet = objadd.FuncCRT_sViewSSARFPERREG(strUnqID, StrSldId, AllowOverride)
                    'Adding
                    DsSel = objTDll.FnXMLToDS(StrUnRet(1))

                    ' A missing "Table" table gives P019 and status "0". A table with no rows
                    ' leaves element 0 as the read's own status.
                    If DsSel.Tables.Contains("Table") Then
                        If DsSel.Tables("Table").Rows.Count > 0 Then
                            dsRtn.Tables("CRT_tSARFPERREG").Rows(0).Item("SI_No") = DsSel.Tables(0).Rows(0).Item("SI_No")
                            dsRtn.Tables("CRT_tSARFPERREG").Rows(0).Item("BDPSanRef") = DsSel.Tables(0).Rows(0).Item("BDPSanRef")
                            dsRtn.Tables("CRT_tSARFPERREG").Rows(0).Item("Branch_ID") = DsSel.Tables(0).Rows(0).Item("Branch_ID")
                            dsRtn.Tables("CRT_tSARFPERREG").Rows(0).Item("Nam_Of_Product") = DsSel.Tables(0).Rows(0).Item("Nam_Of_Product")

                            dsRtn.Tables("CRT_tSARFPERREG").Rows(0).Item("AccNo") = DsSel.Tables(0).Rows(0).Item("AccNo")

                            dsRtn.Tables("CRT_tSARFPERREG").Rows(0).Item("Nam_Of_Borrower") = DsSel.Tables(0).Rows(0).Item("Nam_Of_Borrower")
                            dsRtn.Tables("CRT_tSARFPERREG").Rows(0).Item("Loan_Amt_Sanctioned") = DsSel.Tables(0).Rows(0).Item("Loan_Amt_Sanctioned")
                            dsRtn.Tables("CRT_tSARFPERREG").Rows(0).Item("As_On_Date") = DsSel.Tables(0).Rows(0).Item("As_On_Date")
                            dsRtn.Tables("CRT_tSARFPERREG").Rows(0).Item("Pre_Dues") = DsSel.Tables(0).Rows(0).Item("Pre_Dues")
                            dsRtn.Tables("CRT_tSARFPERREG").Rows(0).Item("Int_Pen_Total") = DsSel.Tables(0).Rows(0).Item("Int_Pen_Total")
                            dsRtn.Tables("CRT_tSARFPERREG").Rows(0).Item("Dat_Of_ForClosure") = DsSel.Tables(0).Rows(0).Item("Dat_Of_ForClosure")
                            dsRtn.Tables("CRT_tSARFPERREG").Rows(0).Item("Dat_Of_Ho_Per") = DsSel.Tables(0).Rows(0).Item("Dat_Of_Ho_Per")
                            dsRtn.Tables("CRT_tSARFPERREG").Rows(0).Item("Dat_Of_Handle_LAD") = DsSel.Tables(0).Rows(0).Item("Dat_Of_Handle_LAD")
                            dsRtn.Tables("CRT_tSARFPERREG").Rows(0).Item("OriginalFile") = DsSel.Tables(0).Rows(0).Item("OriginalFile")
                            dsRtn.Tables("CRT_tSARFPERREG").Rows(0).Item("Remarks") = DsSel.Tables(0).Rows(0).Item("Remarks")
                            ObjWELNONO.FnReturnRecStatusEnt(strUnqID, strlang, StrMnuId, strScrMnVal, ColnEntVar, strOPRTN, StrOprBrId, "Y", "N")
                            If StrRetLcl(0) = "-1" Then
                                dsRtn = objTDll.FnXMLToDS(StrRetLcl(1))
                            End If

                            StrUnRet(0) = "-1"

                        End If
                    Else
                        StrUnRet(0) = "0"
                        strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P019", "PROCESS", objTDll.FNReadResource("P019", strlang, "MSG"), "")

                    End If

                End If

            End If

            StrUnRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg)
            Return StrUnRet

        Catch ex As Exception
            Throw

        Finally
            ' The connection is closed on every path; no commit or rollback is issued because this
            ' method begins no transaction.
            objtxn.FuncCloseConnection(strUnqID)

        End Try
    End Function
    ''' <summary>
    ''' Deletes the queued unauthorized entries for a customer key inside an explicit ReadCommitted
    ''' transaction. Element 0 of the result reports whether the transaction was committed ("-1") or
    ''' rolled back ("0"), and element 1 carries the response XML with the messages.
    ''' </summary>
    Public Function FnDeleteFrmDB(ByVal strXml As String, Optional ByVal AllowOverride As Boolean = False) As String()
        Dim bError As Boolean = False
        Dim DSFetch As System.Data.DataSet
        Dim strResMsg As String

        Dim StrUnRet(2) As String
        Dim strOprnRetvalArr(2) As String
        Dim strMsg, strPrmMsg As String
        Try
            'Initializing The Return Variables
            StrUnRet(0) = "-1"
            strOprnRetvalArr(0) = "-1"

            DSFetch = New DataSet()
            strMsg = "-1"
            'Commiting The Transaction
            StrCommitFld = "-1"
            'Asiignning All The Common Values Into Variables.
            FnAssgnEvToStr(strXml, ColnEntVar, ds)
            ' The first table must hold BrId and CusID, and CUS_tCusMst must hold MemLName; a
            ' missing column throws before any connection is opened.
            StrBrId = ds.Tables(0).Rows(0).Item("BrId")
            strPKID = ds.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID")
            ' Builds the delete key from branch and customer, so "B1" and "C7" give "B1|C7".
            strScrMnVal = ds.Tables(0).Rows(0).Item("BrId") + "|" + ds.Tables(0).Rows(0).Item("CusID")
            strTblName = ds.Tables(0).TableName

            'Assigning The Value To The Txn Field inorder to Archive The MasterID
            Me.ds.Tables("TBLCONTROL").Rows(0)("ScrMVal") = strScrMnVal
            ds.Tables("TBLCONTROL").Rows(0)("MnuID") = StrMnuId
            StrDispFld = Me.ds.Tables("CUS_tCusMst").Rows(0)("MemLName")

            objXMLMsg.FuncGetXMLString(strXml, ColnEntVar, ds, strerrmsg, _ScrXmlSchema)
            'Create The DataSet and Assigns The Value From The control to Dataset For Processing.
            strXml = objTDll.FnDSToXML(ds)
            objtxn.FuncCreateConnection(strUnqID, strconn)
            ' This is the only explicit transaction start in the file. Setting bError next makes
            ' Finally roll back if anything throws before the commit or rollback below.
            objtxn.FuncBeginTransaction(strUnqID, TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.ReadCommitted)
            bError = True
            ' strMsg and StrUnRet(0) were both set to "-1" above, so flow reaches the
            ' FnDelUnAuthRecs call in the inner Else. The validation loop runs only if StrUnRet(0)
            ' is changed before this point.
            If strMsg = "-1" Then

                If Not StrUnRet(0) = "-1" Then
                    StrCommitFld = "0"
                End If
                If Not StrUnRet(0) = "-1" Then
                    'Validation Exists
                    DSFetch = objTDll.FnXMLToDS(StrUnRet(1))
                    ' Each validation row becomes a message with its VALUE filled into the ERRORNO
                    ' text. StrCommitFld was already set to "0", so the transaction rolls back.
                    For IntVald = 0 To DSFetch.Tables(0).Rows.Count - 1

                        strResMsg = objTDll.FNReadResource(DSFetch.Tables(0).Rows(IntVald).Item("ERRORNO"), strlang, "MSG")
                        strPrmMsg = FRW.TTXMLMessage.clsXMLMessage.FnAssgnMsgParam(DSFetch.Tables(0).Rows(IntVald).Item("VALUE"), strResMsg)
                        strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, DSFetch.Tables(0).Rows(IntVald).Item("ERRORNO"), "VALIDATION", strPrmMsg, "")
                        StrUnRet(0) = "0"

                        StrUnRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                    Next

                Else
                    ' Removes queued entries matched by menu id and the BrId|CusID key. Any status
                    ' other than "-1" clears StrCommitFld, so the transaction rolls back.
                    StrUnRet = objuna.FnDelUnAuthRecs(strUnqID, StrMnuId, strScrMnVal, strlang)
                    If Not StrUnRet(0) = "-1" Then
                        StrCommitFld = "0"
                    End If
                    If StrUnRet(0) = "-1" Then
                        If Not StrUnRet(0) = "-1" Then
                            StrCommitFld = "0"
                        End If

                        If StrUnRet(0) = "-1" Then

                            strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P002", "PROCESS", objTDll.FNReadResource("P002", strlang, "MSG"), "")
                            StrUnRet(0) = "-1"
                            StrUnRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                        Else
                            strerrmsg = StrUnRet(1)
                            StrUnRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                        End If

                    Else
                        ' A failed delete is reported with E001 and status "1" inside StrUnRet,
                        ' while element 0 of the returned array becomes "0" from the rollback.
                        strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "E001", "validation", objTDll.FNReadResource("E001", strlang, "MSG"), "")

                        StrUnRet(0) = "1"
                        StrUnRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                    End If
                End If

            Else
                ' The same delete sequence as above, taken only when strMsg is not "-1".
                StrUnRet = objuna.FnDelUnAuthRecs(strUnqID, StrMnuId, strScrMnVal, strlang)
                If Not StrUnRet(0) = "-1" Then
                    StrCommitFld = "0"
                End If
                If StrUnRet(0) = "-1" Then
                    If Not StrUnRet(0) = "-1" Then
                        StrCommitFld = "0"
                    End If

                    If StrUnRet(0) = "-1" Then

                        strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P002", "PROCESS", objTDll.FNReadResource("P002", strlang, "MSG"), "")
                        StrUnRet(0) = "-1"
                        StrUnRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                    Else
                        strerrmsg = StrUnRet(1)
                        StrUnRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                    End If

                Else
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "E001", "validation", objTDll.FNReadResource("E001", strlang, "MSG"), "")

                    StrUnRet(0) = "1"
                    StrUnRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                End If

            End If
            ' bError is cleared after the explicit commit or rollback so that Finally does not
            ' roll back a second time.
            If StrCommitFld = "-1" Then
                objtxn.FuncCommitTransaction(strUnqID)
                bError = False
                strOprnRetvalArr(0) = "-1"

            Else

                objtxn.FuncRollbackTransaction(strUnqID)
                bError = False
                strOprnRetvalArr(0) = "0"


            End If
            ' Element 0 reflects the transaction outcome, not StrUnRet(0).
            strOprnRetvalArr(1) = StrUnRet(1)
            Return strOprnRetvalArr

        Catch ex As Exception
            Throw
        Finally

            If bError = True Then
                objtxn.FuncRollbackTransaction(strUnqID)
            End If
            objtxn.FuncCloseConnection(strUnqID)

        End Try

    End Function
    ''' <summary>
    ''' Copies branch name and seller code from the first row of the XML in StrRetLcl(1) into
    ''' description columns, and only when StrRetLcl(0) is "-1".
    ''' </summary>
    Private Function FnAssignDescrFlds(ByVal ds As DataSet)
        Try
            Dim dsDescr As New DataSet
            Dim StrRetLcl() As String
            If StrRetLcl(0) = "-1" Then
                dsDescr = objTheDll.FnXMLToDS(StrRetLcl(1))
                'S2SUE-08219 - To Update Description against Branch Code , Product Code
                If Not ds.Tables("FAM_tMasterCreation").Columns.Contains("DBrID") Then
                    ds.Tables("FAM_tMasterCreation").Columns.Add("DBrID")
                    ds.Tables("FAM_tMasterCreation").Columns.Add("DSellerCode")
                End If
                ds.Tables("LON_tInstEnt").Rows(0)("DBrID") = dsDescr.Tables(0).Rows(0).Item("BrName")
                ds.Tables("LON_tInstEnt").Rows(0)("DSellerCode") = dsDescr.Tables(0).Rows(0).Item("SellerCode")
            End If
        Catch ex As Exception
            Throw
        End Try
    End Function
#Region " List Item Functions "

    Public Function FnRtnListItem(ByVal strPurpose As String, ByVal strxml As String) As String
        Try
            Dim StrRet As String
            Dim htPrdPen As New Collection
            Dim htPenPrd As New Collection
            Dim dsPrdID As New DataSet

            FnAssgnEvToStr(strxml, ColnEntVar, ds)
            objtxn.FuncCreateConnection(strUnqID, strconn)
            If strPurpose = "LCharge" Then
                If ds.Tables("CUS_tShrAcctMst").Columns.Contains("PrdID") Then
                    If ds.Tables("CUS_tShrAcctMst").Rows.Count > 0 Then
                        ' A null PrdID or an empty table gives "Manual". If the PrdID column is
                        ' missing, strPrdId keeps its previous field value and is still added as
                        ' the parameter value.
                        If IsDBNull(ds.Tables("CUS_tShrAcctMst").Rows(0).Item("PrdID")) Then
                            strPrdId = "Manual"
                        Else
                            strPrdId = ds.Tables("CUS_tShrAcctMst").Rows(0).Item("PrdID")
                        End If
                    Else
                        strPrdId = "Manual"
                    End If
                End If
                htPrdPen.Add("@P_PrdID")
                htPenPrd.Add(strPrdId)
            End If

            ' FuncInitComp is called before every FnRtnListItem call on ObjWELNONO.
            ObjWELNONO.FuncInitComp()
            DsObj = ObjWELNONO.FnRtnListItem(strUnqID, strPurpose, htPenPrd, htPrdPen)

            StrRet = objTDll.FnDSToXML(DsObj)

            FnRtnListItem = StrRet
        Catch ex As Exception
            Throw
        Finally
            ' The connection opened for the list query is closed even when the query throws.
            objtxn.FuncCloseConnection(strUnqID)
        End Try
    End Function

#End Region

    ''' <summary>
    ''' Reacts to a change on the client control named by ctrlname ("TXTConstCode",
    ''' "CBOCustomerType" or "TXTPrdID") by rebuilding control states in dsRtn; failures add V002
    ''' naming the field's caption. CUS_tCusMst, CUS_tShrAcctMst and TBLCONTROL must be in the
    ''' request because they are read before any check.
    ''' </summary>
    Public Function FnCallFrmUIEvent(ByVal xmlstr As String, ByVal ctrlname As String, ByVal Eventname As String, Optional ByVal AllowOverride As Boolean = False)
        Try
            Dim strOprnRetvalArr(2) As String
            Dim dssel As New DataSet
            Dim strmsg, strintConst, StrConstType As String
            ' Starting at "-1" sends the TXTConstCode and TXTPrdID handlers below into their first
            ' branch.
            strLclRet(0) = "-1"
            FnAssgnEvToStr(xmlstr, ColnEntVar, ds)
            objXMLMsg.FuncGetXMLString(xmlstr, ColnEntVar, dsRtn, strerrmsg, _ScrXmlSchema)
            StrBrId = dsRtn.Tables("CUS_tCusMst").Rows(0).Item("BrID")
            strPrdId = dsRtn.Tables("CUS_tShrAcctMst").Rows(0).Item("PrdID")
            Dim varConst = dsRtn.Tables("CUS_tCusMst").Rows(0).Item("ConstCode")
            tranmode1 = objtxn.FuncCreateConnection(strUnqID, strconn)
            Dim Consttype As String
            If varConst <> "" And ctrlname = "TXTConstCode" Then
                If strLclRet(0) = "-1" Then

                    ' ConstType "Individual" maps to "I" and any other text to "O". The raw text
                    ' is kept in ConstypeHdn, so a later TXTPrdID event can derive the same type.
                    dssel = objTDll.FnXMLToDS(strLclRet(1))
                    If dssel.Tables(0).Rows(0).Item("ConstType") = "Individual" Then
                        Consttype = "I"
                    Else : Consttype = "O"

                    End If
                    dsRtn.Tables("TBLCONTROL").Rows(0).Item("ConstypeHdn") = dssel.Tables(0).Rows(0).Item("ConstType")
                    ' FntaskMember must come before Fntask because it drops and recreates
                    ' TBLOMTASK, so rows added earlier would be lost. A customer type other than
                    ' "Member" or "Non Member" skips the reset, and Fntask then appends to the
                    ' existing table.
                    If dsRtn.Tables("CUS_tCusMst").Rows(0).Item("CustomerType") = "Member" Then
                        FntaskMember(dsRtn, "Mem")
                    ElseIf dsRtn.Tables("CUS_tCusMst").Rows(0).Item("CustomerType") = "Non Member" Then
                        FntaskMember(dsRtn, "NonMem")
                    End If

                    Fntask(dsRtn, , Consttype)

                Else
                    Me.StrtblNm = "CUS_tCusMst"
                    Me.StrFldNm = "ConstCode"
                    ' The V002 text is filled with the screen caption of CUS_tCusMst.ConstCode,
                    ' read from _ScrXmlCaption.
                    Me.StrMsgParam = FRW.TTXMLMessage.clsXMLMessage.FnReadCaption(_ScrXmlCaption, Me.StrtblNm, Me.StrFldNm)
                    strerrmsg1 = objTDll.FNReadResource("V002", strlang, "MSG")
                    strmsg = FRW.TTXMLMessage.clsXMLMessage.FnAssgnMsgParam(Me.StrMsgParam, strerrmsg1)
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "V002", "VALIDATION", strmsg, "")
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
                ' A customer-type change applies the individual ("I") layout whatever the
                ' constitution type is.
                Fntask(dsRtn, , "I")
            End If
            If Not strPrdId = "" And ctrlname = "TXTPrdID" Then

                If strLclRet(0) = "-1" Then
                    Dim dsgrt1 As New DataSet
                    If dsgrt1.Tables.Count > 0 Then
                        dsRtn.Tables("CUS_tShrAcctMst").Rows(0).Item("WhetherRepatriate") = dsgrt1.Tables(0).Rows(0).Item("HasRepatriate")
                        dsRtn.Tables("TBLCONTROL").Rows(0).Item("ShrType") = dsgrt1.Tables(0).Rows(0).Item("PrdShrtDesc")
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

                        dsChrgTmp = objTDll.FnXMLToDS(strChargeID(1))
                        For inti = 0 To dsChrgTmp.Tables(0).Rows.Count - 1
                            ' ChargeIDs are appended to the existing ChargeId text with "|"
                            ' between them. For example, rows "C1", "C2" and "C3" on an empty
                            ' value give "C1|C2|C3"; a single row adds no separator.
                            If dsChrgTmp.Tables(0).Rows.Count - 1 = inti Or dsChrgTmp.Tables(0).Rows.Count = 1 Then
                                dsRtn.Tables("CUS_tAcctCharges").Rows(0).Item("ChargeId") += dsChrgTmp.Tables(0).Rows(inti).Item("ChargeID")
                            Else
                                dsRtn.Tables("CUS_tAcctCharges").Rows(0).Item("ChargeId") += dsChrgTmp.Tables(0).Rows(inti).Item("ChargeID") + "|"
                            End If

                        Next
                    End If

                    strLclRet(0) = "-1"
                Else
                    Me.StrtblNm = "CUS_tShrAcctMst"
                    Me.StrFldNm = "PrdID"
                    Me.StrMsgParam = FRW.TTXMLMessage.clsXMLMessage.FnReadCaption(_ScrXmlCaption, Me.StrtblNm, Me.StrFldNm)
                    strerrmsg1 = objTDll.FNReadResource("V002", strlang, "MSG")
                    strmsg = FRW.TTXMLMessage.clsXMLMessage.FnAssgnMsgParam(Me.StrMsgParam, strerrmsg1)
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "V002", "VALIDATION", strmsg, "")
                    strLclRet(1) = strerrmsg
                    strLclRet(0) = "0"
                End If
            End If

            ' The response is rebuilt from dsRtn even after a V002 failure, replacing the message
            ' text stored in strLclRet(1).
            strLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg)
            Return strLclRet
        Catch ex As Exception
            Throw
        Finally
            objtxn.FuncCloseConnection(strUnqID)
        End Try
    End Function
    ''' <summary>
    ''' Adds TBLOMTASK rows for 17 personal and dependent-detail controls. strmode "U" or "H" counts
    ''' as read-only, and strCons "I" keeps the group visible while any other value hides it. The
    ''' caller sees the changes through the DataSet it passed, since ds refers to the same object.
    ''' </summary>
    Public Function Fntask(ByVal ds As DataSet, Optional ByVal strmode As String = "", Optional ByVal strCons As String = "I") As DataSet
        Try
            '--- Variables Declared
            Dim NoErr As Boolean

            NoErr = False
            '----
            If strmode = "U" Then
                strmode = "ReadOnly"
            End If
            If strmode = "H" Then
                strmode = "ReadOnly"
            End If
            If strmode = "AM" Then
                ' "AM" first adds rows that make TXTConstCode and TXTPrdID enabled, visible and
                ' read-only.
                FnTaskGroup(ds, "TXTConstCode", "y", "y", "y", "n", "n", , True)
                FnTaskGroup(ds, "TXTPrdID", "y", "y", "y", "n", "n", , True)

            End If
            ' The flags follow FnTaskGroup's order: enable, visible, readonly, rowhide, clear.
            ' Editable with "I" gives enabled and visible; editable otherwise gives row-hidden;
            ' read-only with "I" gives visible and read-only; read-only otherwise gives read-only
            ' and row-hidden.
            If Not strmode = "ReadOnly" Then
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

            Exit Function
        Catch ex As Exception
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Rebuilds TBLOMTASK from scratch, then adds rows that show the account-detail controls for
    ''' "Mem" or hide them for "NonMem"; any other strCusType leaves only the reset table. It must
    ''' run before Fntask in the same event, since the reset discards earlier rows.
    ''' </summary>
    Public Function FntaskMember(ByVal ds As DataSet, Optional ByVal strCusType As String = "", Optional ByVal strmode As String = "") As DataSet
        Try
            Dim NoErr As Boolean
            Dim dcol As DataColumnCollection
            Dim drow As DataRow
            NoErr = False

            ' DataTableCollection.Remove by name throws ArgumentException when the table is
            ' absent, so the incoming dataset must already contain TBLOMTASK.
            ds.Tables.Remove("TBLOMTASK")
            ds.Tables.Add("TBLOMTASK")
            ' This first row stays blank, because each FnTaskGroup call below passes IsNewDataRow
            ' True and appends its own row. With one row present, the first call computes index 0
            ' + 1 = 1, finds Count 1 <= 1, and adds row 1.
            drow = ds.Tables("TBLOMTASK").NewRow
            ds.Tables("TBLOMTASK").Rows.Add(drow)
            dcol = ds.Tables("TBLOMTASK").Columns
            With dcol
                .Add("CTLID", Type.GetType("System.String"))
                .Add("ENABLE", Type.GetType("System.String"))
                .Add("VISIBLE", Type.GetType("System.String"))
                .Add("READONLY", Type.GetType("System.String"))
                .Add("ROWHIDE", Type.GetType("System.String"))
                .Add("CLEARCTL", Type.GetType("System.String"))
                .Add("FOCUSTOCTRL", Type.GetType("System.String"))
            End With
            Dim CtrlInit As String = ""
            If strCusType = "Mem" Then
                CtrlInit = "ShowMemDet"
            ElseIf strCusType = "NonMem" Then
                CtrlInit = "HideMemDet"
            Else
                CtrlInit = ""
            End If
            If strmode = "U" Then
                strmode = "ReadOnly"
            End If
            If strmode = "H" Then
                strmode = "ReadOnly"
            End If


            If CtrlInit = "ShowMemDet" Then


                If strmode = "ReadOnly" Then


                    FnTaskGroup(ds, "TXTAltID", "n", "y", "n", "n", "n", , True)
                    FnTaskGroup(ds, "TXTPrdID", "n", "y", "n", "n", "n", , True)
                    FnTaskGroup(ds, "LBLAcctID", "n", "y", "y", "n", "n", , True)
                    FnTaskGroup(ds, "CBOWhetherRepatriate", "n", "y", "y", "n", "n", , True)
                    FnTaskGroup(ds, "CBOAcctCyID", "n", "y", "n", "n", "n", , True)
                    FnTaskGroup(ds, "CKLChargeId", "n", "y", "n", "n", "n", , True)

                    ' The repatriation fields are shown only when WhetherRepatriate is exactly
                    ' "Yes"; any other value row-hides them.
                    If ds.Tables("CUS_tShrAcctMst").Rows(0).Item("WhetherRepatriate") = "Yes" Then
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

                    ' The callers in this file pass no strmode, so this editable branch is the one
                    ' they reach for members.
                    FnTaskGroup(ds, "TXTAltID", "y", "y", "n", "n", "n", , True)
                    FnTaskGroup(ds, "TXTPrdID", "y", "y", "n", "n", "n", , True)
                    FnTaskGroup(ds, "LBLAcctID", "y", "y", "y", "n", "n", , True)
                    FnTaskGroup(ds, "CBOWhetherRepatriate", "y", "y", "y", "n", "n", , True)
                    FnTaskGroup(ds, "CBOAcctCyID", "y", "y", "n", "n", "n", , True)
                    FnTaskGroup(ds, "CKLChargeId", "y", "y", "n", "n", "n", , True)
                    If ds.Tables("CUS_tShrAcctMst").Rows(0).Item("WhetherRepatriate") = "Yes" Then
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


            ElseIf CtrlInit = "HideMemDet" Then

                ' For non-members, 11 account controls are row-hidden, and LBLAcctID and
                ' CBOWhetherRepatriate are also marked read-only.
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
            Exit Function
        Catch ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' _ScrXmlSchema is passed to every FuncGetXMLString parse and copied into objBL in
    ''' FnFetchFrmDB.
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
    ''' Source of the field captions that FnCallFrmUIEvent puts into V002 messages.
    ''' </summary>
    Public Property ScrXmlCaption() As String
        Get
            Return _ScrXmlCaption
        End Get
        Set(ByVal value As String)
            _ScrXmlCaption = value
        End Set
    End Property
#Region " Generating Sequence Number. "
    ''' <summary>
    ''' Returns the next value for Purpose as text. An empty current value means the sequence is not
    ''' set up yet, so it is initialized and the first value is drawn with prefix and suffix.
    ''' Otherwise the next value is drawn for strlocation, and the prefix and suffix are not passed.
    ''' </summary>
    Public Function FnSeqNoGen(ByVal strUnqID As String, ByVal Purpose As String, ByVal strlocation As String, Optional ByVal strPrefx As String = "", Optional ByVal strSuffx As String = "") As String
        'Function Created for Generating Sequence Number "
        Try

            Dim strVal As String
            With objseq
                Dim varVAL As String
                varVAL = .GetCurrentValue(strUnqID, Purpose)
                If varVAL = "" Then
                    .InitializeSeqProperties(strUnqID, Purpose, )
                    strVal = .GetNextValue(strUnqID, Purpose, strPrefx, strSuffx)
                    ' The generator answers in XML, and the number is the Value field of its first
                    ' row.
                    Return (objTDll.FnXMLToDS(strVal).Tables(0).Rows(0).Item("Value"))
                Else
                    strVal = .GetNextValue(strUnqID, Purpose, strlocation)
                    Return (objTDll.FnXMLToDS(strVal).Tables(0).Rows(0).Item("Value"))
                End If
            End With
        Catch ex As Exception
            Throw
        End Try
    End Function
#End Region
#Region " Task Function "
    ''' <summary>
    ''' Writes one control's state into TBLOMTASK: CTLID plus ENABLE, VISIBLE, READONLY, ROWHIDE,
    ''' CLEARCTL and FOCUSTOCTRL. Omitted flags are written as "" rather than left unchanged.
    ''' </summary>
    Public Function FnTaskGroup(ByRef dsTask As DataSet, ByVal CtlID As String, Optional ByVal yRnEnable As Char = Nothing, Optional ByVal yRnVisible As Char = Nothing, Optional ByVal yRnReadOnly As Char = Nothing, Optional ByVal yRnRowHide As Char = Nothing, Optional ByVal yRnClearCtl As Char = Nothing, Optional ByVal FocusToCtlID As String = Nothing, Optional ByVal IsNewDataRow As Boolean = False)
        'Function is used to perform the Task pass into OMTask Table based on dataset as input
        'This Function call Number of Times for Each Criteria
        Dim drowTask As DataRow

        Try
            ' Without IsNewDataRow the last existing row is overwritten, so an empty table gives
            ' index -1 and the write throws. With IsNewDataRow, a new row is appended after the
            ' last one.
            Dim lngRowIndex As Integer = dsTask.Tables("TBLOMTASK").Rows.Count - 1


            If IsNewDataRow = True Then
                lngRowIndex = lngRowIndex + 1
                If dsTask.Tables("TBLOMTASK").Rows.Count <= lngRowIndex Then
                    drowTask = dsTask.Tables("TBLOMTASK").NewRow
                    dsTask.Tables("TBLOMTASK").Rows.Add(drowTask)
                End If
            End If
            'Assigning the Value

            dsTask.Tables("TBLOMTASK").Rows(lngRowIndex).Item("CTLID") = CtlID
            'Assigning Null Value To All The Columns Before Assigning The New Value
            If Not yRnEnable = Nothing Then
                ' An omitted Char defaults to Nothing, which is Chr(0), so comparing with Nothing
                ' detects the omission and writes "". Callers pass "y" or "n" strings, which
                ' convert to the Char 'y' or 'n'.
                dsTask.Tables("TBLOMTASK").Rows(lngRowIndex).Item("ENABLE") = yRnEnable
            Else
                dsTask.Tables("TBLOMTASK").Rows(lngRowIndex).Item("ENABLE") = ""
            End If
            If Not yRnVisible = Nothing Then
                dsTask.Tables("TBLOMTASK").Rows(lngRowIndex).Item("VISIBLE") = yRnVisible
            Else
                dsTask.Tables("TBLOMTASK").Rows(lngRowIndex).Item("VISIBLE") = ""
            End If
            If Not yRnReadOnly = Nothing Then
                dsTask.Tables("TBLOMTASK").Rows(lngRowIndex).Item("READONLY") = yRnReadOnly
            Else
                dsTask.Tables("TBLOMTASK").Rows(lngRowIndex).Item("READONLY") = ""
            End If
            If Not yRnRowHide = Nothing Then
                dsTask.Tables("TBLOMTASK").Rows(lngRowIndex).Item("ROWHIDE") = yRnRowHide
            Else
                dsTask.Tables("TBLOMTASK").Rows(lngRowIndex).Item("ROWHIDE") = ""
            End If
            If Not yRnClearCtl = Nothing Then
                dsTask.Tables("TBLOMTASK").Rows(lngRowIndex).Item("CLEARCTL") = yRnClearCtl
            Else
                dsTask.Tables("TBLOMTASK").Rows(lngRowIndex).Item("CLEARCTL") = ""
            End If
            ' VB compares "" and Nothing as equal here, so an empty focus target also writes "".
            If Not FocusToCtlID = Nothing Then
                dsTask.Tables("TBLOMTASK").Rows(lngRowIndex).Item("FOCUSTOCTRL") = FocusToCtlID
            Else
                dsTask.Tables("TBLOMTASK").Rows(lngRowIndex).Item("FOCUSTOCTRL") = ""
            End If
        Catch ex As Exception
            Throw
        End Try
        Exit Function

    End Function
#End Region
#Region " Generating Sequence Number. "
    ''' <summary>
    ''' Draws the next value for purpose and branch, then registers it with SetNextValue. When that
    ''' answer's Changed field is not "0", the Value it returns is used instead. Returns Nothing
    ''' when the first read has no table or no row.
    ''' </summary>
    Private Function FnSetAutoNum(ByVal strUnqID As String, ByVal strPurpose As String, ByVal strBrID As String)
        Try
            Dim dsSeq, dsSet As DataSet
            Dim strVal, strid As String
            dsSeq = New DataSet
            dsSet = New DataSet
            '********Using SeqCreators***********

            With objseq
                dsSeq = objTDll.FnXMLToDS(.GetNextValue(strUnqID, strPurpose, strBrID))
                If dsSeq.Tables.Count > 0 Then
                    If dsSeq.Tables(0).Rows.Count > 0 Then
                        strid = dsSeq.Tables(0).Rows(0).Item("Value")
                        dsSet = objTDll.FnXMLToDS(.SetNextValue(strUnqID, strid, strPurpose, , strBrID))

                        If dsSet.Tables(0).Rows(0).Item("Changed") <> "0" Then
                            strid = dsSet.Tables(0).Rows(0).Item("Value")
                        End If
                        Return strid
                    End If
                End If
            End With
        Catch ex As Exception
            Throw
        Finally
        End Try
    End Function

    ''' <summary>
    ''' Only reads the next value for strPurpose and the StrBrId field; unlike FnSetAutoNum, it does
    ''' not call SetNextValue. It returns Nothing when the answer has no row, and the answer must
    ''' contain at least one table.
    ''' </summary>
    Private Function FnGetAutoNum(ByVal strUnqID As String, ByVal strPurpose As String)
        Try
            Dim dsSeq, dsSet As DataSet
            Dim strVal As String
            dsSeq = New DataSet
            dsSet = New DataSet
            '********Using SeqCreators***********
            With objseq
                dsSeq = objTDll.FnXMLToDS(.GetNextValue(strUnqID, strPurpose, StrBrId))
                If dsSeq.Tables(0).Rows.Count > 0 Then
                    strVal = dsSeq.Tables(0).Rows(0).Item("Value")
                    Return strVal
                End If
            End With
        Catch ex As Exception
            Throw
        Finally
        End Try
    End Function
#End Region
#Region " Added Msg Function "
    ''' <summary>
    ''' Stamps audit and approval columns on the ITEMDET table of strAddsXml and returns it as
    ''' attribute-form XML. For "NC"/"GC" and "A", FnChkApprv status "0" marks the item approved by
    ''' "Auto". Otherwise "NC"/"GC" leave it pending with SENDTOEDIT "Y", and "A" marks it approved
    ''' without approver fields. "MC" stamps only modifier and date, and creator and date are
    ''' stamped for every operation.
    ''' </summary>
    Private Function FnAssignAddsToDS(ByVal Purp As String, ByVal KeyFldID As String, ByVal SubID As String, ByVal strAddsXml As String, ByVal AccessdDt As String, ByVal AccessdBy As String, ByVal Oprtn As String) As String
        Dim intAppSta As Integer

        Try
            Dim dsAddAdds As New DataSet
            Dim StrRet As String
            Dim dctbl As New DataTable
            Dim StrUnRet(2) As String
            dsAddAdds = objTDll.FnXMLToDS(strAddsXml)

            If Oprtn = "NC" Or Oprtn = "GC" Then
                StrUnRet = objuna.FnChkApprv(strUnqID, StrMnuId)
                If StrUnRet(0) = "0" Then
                    FnAssignToDS(dsAddAdds, "LSTAPPRVDBY", "Auto", "ITEMDET")
                    FnAssignToDS(dsAddAdds, "LSTAPPRVDDT", AccessdDt, "ITEMDET")
                    FnAssignToDS(dsAddAdds, "APPROVE", "Y", "ITEMDET")
                    FnAssignToDS(dsAddAdds, "REJECT", "N", "ITEMDET")
                    FnAssignToDS(dsAddAdds, "SENDTOEDIT", "N", "ITEMDET")
                Else
                    ' Empty values create the column but write nothing, so a newly created
                    ' LSTAPPRVDBY, LSTAPPRVDDT or REJECT column stays null.
                    FnAssignToDS(dsAddAdds, "LSTAPPRVDBY", "", "ITEMDET")
                    FnAssignToDS(dsAddAdds, "LSTAPPRVDDT", "", "ITEMDET")
                    FnAssignToDS(dsAddAdds, "APPROVE", "N", "ITEMDET")
                    FnAssignToDS(dsAddAdds, "REJECT", "", "ITEMDET")
                    FnAssignToDS(dsAddAdds, "SENDTOEDIT", "Y", "ITEMDET")
                End If

                FnAssignToDS(dsAddAdds, "PURPOSE", Purp, "ITEMDET")
                FnAssignToDS(dsAddAdds, "ID", KeyFldID, "ITEMDET")
                FnAssignToDS(dsAddAdds, "SUBID", SubID, "ITEMDET")
            ElseIf Oprtn = "MC" Then

                FnAssignToDS(dsAddAdds, "LSTMODBY", AccessdBy, "ITEMDET")
                FnAssignToDS(dsAddAdds, "LSTMODDT", AccessdDt, "ITEMDET")

            ElseIf Oprtn = "A" Then
                StrUnRet = objuna.FnChkApprv(strUnqID, StrMnuId)
                If StrUnRet(0) = "0" Then
                    FnAssignToDS(dsAddAdds, "LSTAPPRVDBY", "Auto", "ITEMDET")
                    FnAssignToDS(dsAddAdds, "LSTAPPRVDDT", AccessdDt, "ITEMDET")
                    FnAssignToDS(dsAddAdds, "APPROVE", "Y", "ITEMDET")
                    FnAssignToDS(dsAddAdds, "REJECT", "N", "ITEMDET")
                    FnAssignToDS(dsAddAdds, "SENDTOEDIT", "N", "ITEMDET")
                Else
                    FnAssignToDS(dsAddAdds, "APPROVE", "Y", "ITEMDET")
                    FnAssignToDS(dsAddAdds, "REJECT", "N", "ITEMDET")
                    FnAssignToDS(dsAddAdds, "SENDTOEDIT", "N", "ITEMDET")
                End If

                FnAssignToDS(dsAddAdds, "PURPOSE", Purp, "ITEMDET")
                FnAssignToDS(dsAddAdds, "ID", KeyFldID, "ITEMDET")
                FnAssignToDS(dsAddAdds, "SUBID", SubID, "ITEMDET")
            End If
            FnAssignToDS(dsAddAdds, "CRTDBY", AccessdBy, "ITEMDET")
            FnAssignToDS(dsAddAdds, "CRTDDT", AccessdDt, "ITEMDET")

            StrRet = objTDll.FnXMLInAttrFrmt(dsAddAdds)

            Return (StrRet)
        Catch ex As Exception
            Throw
        Finally
        End Try
    End Function
#End Region
#Region " Add To Dataset "
    ''' <summary>
    ''' TblNumber is passed to Tables() as a string, so it is matched as a table name: "ITEMDET" is
    ''' found by name, and the default "0" looks for a table named "0". A new column is filled on
    ''' every row, while an existing column is written only at row inti, the class field. An empty
    ''' ItmVal writes nothing.
    ''' </summary>
    Private Function FnAssignToDS(ByRef DSet As DataSet, ByVal ItmName As String, ByVal ItmVal As String, Optional ByVal TblNumber As String = "0")
        ''Generalized Function for Adding New Row 
        Try
            Dim intIndex As Integer
            If Not DSet.Tables(TblNumber).Columns.Contains(ItmName) Then
                DSet.Tables(TblNumber).Columns.Add(ItmName, Type.GetType("System.String"))
                For intIndex = 0 To DSet.Tables(TblNumber).Rows.Count - 1
                    If Not ItmVal = "" Then
                        DSet.Tables(TblNumber).Rows(intIndex).Item(ItmName) = ItmVal.ToString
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
    ''' Adds the column unconditionally, so a second call with the same name throws
    ''' DuplicateNameException. It writes only the first row of the first table.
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
    ''' Adds the column when the scan finds no exact name match, then writes the value to every row,
    ''' unlike the existing-column path of FnAssignToDS. An empty value leaves the rows unchanged.
    ''' </summary>
    Private Function FnAssignToDSApp(ByRef DSet As DataSet, ByVal strItmName As String, ByVal strItmVal As String, Optional ByVal StrTblNum As String = "0")
        Dim intIndex As Integer
        Dim NoErr As Boolean = False
        Try
            For intIndex = 0 To DSet.Tables(StrTblNum).Columns.Count - 1
                If DSet.Tables(StrTblNum).Columns(intIndex).ColumnName = strItmName Then
                    NoErr = True
                    Exit For
                End If
            Next
            If Not NoErr = True Then
                DSet.Tables(StrTblNum).Columns.Add(strItmName, Type.GetType("System.String"))
            End If
            For intIndex = 0 To DSet.Tables(StrTblNum).Rows.Count - 1
                If Not strItmVal = "" Then
                    DSet.Tables(StrTblNum).Rows(intIndex).Item(strItmName) = strItmVal.ToString
                End If
            Next
        Catch ex As Exception
            Throw
        Finally
        End Try
    End Function
#End Region
End Class
End Namespace
