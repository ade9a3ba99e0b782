' Handles an interest-concession screen on the server side. It parses incoming screen XML into
' event values and entity rows, then routes work by an operation tag: insert, modify, approve,
' reject, view, fetch-for-edit, number, validate or delete. Each entry point first calls
' FnAssgnEvToStr, which fills shared fields: user, menu, branch, language, operation tag,
' connection string and the per-request key strUnqID. The database entry points then open a
' connection under that key and close it in Finally. Results return as a string array whose
' element 0 is a status flag and element 1 is rebuilt screen XML carrying appended messages.
' Fntask, FntaskMember and FnTaskGroup fill a TBLOMTASK table of per-control flags.
Imports TTDataAccess.FRW.TTDataAccess
Imports WELNONO.DAL_WELNONO
Imports WELNONO.WELNONOGEN
Imports WELNONO.INTACCTS.BL
Imports WELNONO.DAL_INTACCTS
Imports WELNONOFRW.FRW.CBS_Config
Imports WELNONOFRW.FRW.TTDeveloper
Imports WELNONOFRW.FRW.TTUnAuthorized
Imports WELNONOFRW.FRW.TTDraft
Imports WELNONOFRW.FRW.TTXMLMessage
Imports WELNONOFRW.FRW.TTSeqCreator

Namespace OM_INTACCTS
    Partial Public Class OM_INTCON
        ''' <summary>
        ''' Supplies the connection string through GetCnStr, read once per request in
        ''' FnAssgnEvToStr.
        ''' </summary>
        Dim objBbkConfig As New CBS_Config
        ''' <summary>
        ''' Business-logic object that FnFetchFrmDB uses for key validation and existence checks;
        ''' its ScrXmlSchema is copied from this class before those calls.
        ''' </summary>
        Dim objBL As New BL_INTCON
        '#### Parent His variables Start
        Private _ParentScrId As String
        Private _ParentMnuId As String
        Private _ParentXML As String
        ''' <summary>
        ''' Entity variable collection that FuncGetXMLString fills and FnRtnEntColValue reads by
        ''' name ("evUsrId", "evMnuId" and so on). It is a class field, so each request's values
        ''' replace the previous request's values.
        ''' </summary>
        Private ColnEntVar() As Collection
        Private strScrChangXML As String
        ''' <summary>
        ''' Used by the modify path to fetch and update unauthorised records and by the "U" fetch
        ''' path to read one back. The approve branch of FnSetToDB declares a local of the same
        ''' name, which hides this field inside that branch.
        ''' </summary>
        Dim objUnAuth As New TTUnAuthorized
        Dim objdraft As New DAL_Draft
        Dim objDAL As New DAL_INTCON
        Dim ObjWELNONO As New clsWELNONO
        Dim objTDll As New StrManip
        Dim objTheDll As New StrManip
        Dim objWELNONOGEN As New clsWELNONOGEN
        Dim objXMLMsg As New clsXMLMessage
        ''' <summary>
        ''' Connection and transaction handle addressed by the string key strUnqID. Every
        ''' FuncCreateConnection here is paired with FuncCloseConnection in a Finally block, and
        ''' commit or rollback calls must use the same key.
        ''' </summary>
        Dim objtxn As New DAComCon
        ''' <summary>
        ''' Screen schema passed to every FuncGetXMLString call, so it must be set through the
        ''' ScrXmlSchema property before any entry point runs.
        ''' </summary>
        Private _ScrXmlSchema As String
        ''' <summary>
        ''' Caption XML from which FnReadCaption takes a field's caption when a V002 message names
        ''' the offending field.
        ''' </summary>
        Private _ScrXmlCaption As String
        Dim objsys As New clsWELNONO
        ''' <summary>
        ''' Sequence generator shared by FnSeqNoGen, FnSetAutoNum and FnGetAutoNum; all three parse
        ''' its XML results and read the "Value" column.
        ''' </summary>
        Dim objseq As New DAComCon_SeqCreator
        '#### Parent His variables End

        Private strCrtdBy As String
        ''' <summary>
        ''' Entity data parsed from the incoming XML. Branches overwrite its row values, or replace
        ''' it outright, and then serialise it back as the reply.
        ''' </summary>
        Private dsRtn As New DataSet
        Private StrMnuId As String
        Private dsBy As New DataSet
        '#### Series Variable Start
        Private dss As New DataSet
        Private strerrmsg1 As String
        ''' <summary>
        ''' Event data set filled by FnAssgnEvToStr. FnSetToDB stores its serialised form with the
        ''' unauthorised record, and FnDeleteFrmDB and FnRtnListItem read their keys from it.
        ''' </summary>
        Private ds As New DataSet
        Private DsSel As New DataSet
        Private dsdraft As New DataSet
        Private dsChrgTmp As New DataSet
        Private dsnew As New DataSet
        '#### Series Variable End
        Private DsObj As New DataSet
        Private dsAddRef As New DataSet
        Private dsAdd As New DataSet
        Private dsDesc As New DataSet
        ' #### Series variable start
        Private dssnew As New DataSet
        Private dssupd As New DataSet
        Private dsreturn As New DataSet
        ' #### Series variables End
        Dim objuna As New WELNONOFRW.FRW.TTUnAuthorized.TTUnAuthorized
        Dim objBSGen As New WELNONOGEN.clsWELNONOGEN

        Dim DRW As DataRow
        ''' <summary>
        ''' Read by the TXTPrdID handling in FnCallFrmUIEvent: element 0 is compared with -1, and
        ''' element 1 is parsed as XML listing ChargeID rows.
        ''' </summary>
        Private strChargeID(2) As String
        Dim dradd As DataRow

        Dim objadd As New DAL_INTCON
        Dim objTTDepr As New StrManip

        Dim StrRet(2) As String
        Dim StrUnRet(2) As String

        Dim StrAddRet(2) As String
        Dim StrRetLcl(2) As String

        Dim Ret(2) As String
        Dim RetDesc(2) As String
        ''' <summary>
        ''' Shared status/message pair reused across methods. FnCallFrmUIEvent resets element 0 to
        ''' "-1" on entry and returns this same array, so the caller receives a reference to the
        ''' field itself.
        ''' </summary>
        Dim strLclRet(2) As String
        Dim strAppRet(2) As String
        Dim strchecksum As String
        ''' <summary>
        ''' Commit decision flag: "-1" leads to a commit and any other value to a rollback.
        ''' FnSetToDB checks it in Finally and FnDeleteFrmDB checks it before returning. The Catch
        ''' blocks set it to "0" so that a failure rolls back.
        ''' </summary>
        Dim StrCommitFld As String
        Dim strPKID As String
        Dim strSlNo As String
        Dim StrBrId As String
        ''' <summary>
        ''' Running message text. Each FuncAppendMessage call returns the old text with one more
        ''' message added, and FuncSetXMLString embeds it in the reply XML.
        ''' </summary>
        Private strerrmsg As String
        Private strlang As String
        Private strTblName As String
        ''' <summary>
        ''' Operation tag from "evOprtnTag". FnSetToDB acts on NC, GC, MC, A and R, and FnFetchFrmDB
        ''' acts on M, U, N and V; any other tag falls through without a branch.
        ''' </summary>
        Private strOPRTN As String
        ''' <summary>
        ''' Per-request key built in FnAssgnEvToStr from user id, menu id and event date-time. It
        ''' identifies the connection, the transaction and the sequence calls, so it must be
        ''' assigned before FuncCreateConnection is called.
        ''' </summary>
        Private strUnqID As String
        Private strScrMnVal As String
        Dim Stradd As String
        Private strMsgID As String
        Dim StrFldNm As String
        Dim StrtblNm As String
        Dim mode As String
        Private strconn As String
        Private strPrdId As String
        Private strCrtdDtTime As String

        Dim StrDispFld As String

        Private strSellerCode As String
        Dim StrMsgParam As String
        Dim strscreenxml As String
        Private StrOprBrId As String
        Private strtxnflag As String

        Dim tranmode1 As Boolean
        Dim tranmode2 As Boolean
        Dim strScrID As String
        Dim XMLSchema As String


        Dim inti As Integer
        Dim IntVald As Integer
        Dim strScrMVal As String
        Private SelectedItems As String
        Private StrSelChkLstItems() As String

        Private strapprove As String
        Private stropbrid As String
        Private strScripCode As String
        Private strScripName As String
        Private strChrgId As String

        ''' <summary>
        ''' Initial page load. It fills the event fields into a fresh data set named DETAIL, parses
        ''' the entity values into dsRtn, and returns them re-serialised. No database work is done,
        ''' and status "-1" is always returned unless an exception propagates.
        ''' </summary>
        Public Function FnInitPage(ByVal strXml As String, Optional ByVal AllowOverride As Boolean = False) As String()
            Try
                Dim dsRetStr As New DataSet
                Dim StrReturn(2) As String
                dsRetStr.DataSetName = "DETAIL"
                'Call Gen Fn To Assign Global Variables With Event from XML
                FnAssgnEvToStr(strXml, ColnEntVar, dsRetStr)
                'Get The Values For Entity Variables From View XML
                objXMLMsg.FuncGetXMLString(strXml, ColnEntVar, dsRtn, strerrmsg, _ScrXmlSchema)
                StrReturn(0) = "-1"
                StrReturn(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg)
                Return StrReturn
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
        ' Get And Set The XML For Setting The Values To Parent Object 

        Public Property ParentXML() As String
            Get
                Return _ParentXML
            End Get
            Set(ByVal value As String)
                _ParentXML = value
            End Set
        End Property

        ''' <summary>
        ''' Parses strXML into the shared ColnEntVar and the given data set, then copies the common
        ''' event values into class fields. Every entry point calls this first because strconn,
        ''' strOPRTN, strlang and strUnqID are set only here.
        ''' </summary>
        Private Function FnAssgnEvToStr(ByVal strXML As String, ByRef Coln() As Collection, ByRef DS As DataSet)
            Try
                objXMLMsg.FuncGetXMLString(strXML, ColnEntVar, DS, strerrmsg, _ScrXmlSchema)
                'Get The Connection String.
                'Connection string from Config Objectd

                strconn = objBbkConfig.GetCnStr
                'Common Attributes
                StrMnuId = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evMnuId")
                strCrtdBy = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evUsrId")
                strCrtdDtTime = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evDateTime")
                strlang = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evUsrBrwLang")
                strOPRTN = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evOprtnTag")
                StrOprBrId = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evBrId")
                strScrID = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evScrId")
                ' Example: user "U1", menu "M2" and a date-time value "X Y" give "U1M2X Y". The
                ' Replace on the next line removes the space to give "U1M2XY", so keys built from
                ' the same three values always match.
                strUnqID = strCrtdBy & StrMnuId & strCrtdDtTime
                strUnqID = Replace(strUnqID, " ", "")
            Catch ex As Exception
                Throw

            End Try


        End Function

        ''' <summary>
        ''' Persists screen data according to strOPRTN: NC/GC insert, MC modify, A approve, R
        ''' reject. It opens one connection under strUnqID, and each branch commits or rolls back on
        ''' its own outcome. Finally then commits or rolls back again by StrCommitFld and closes the
        ''' connection, whichever branch returned.
        ''' </summary>
        Public Function FnSetToDB(ByVal strXml As String, ByVal AllowOverride As String) As String()
            Dim strErrcode As String
            Dim strBrid As String
            Dim strDataXML As String
            Dim strLocId As String
            Dim strLogDt As String
            Dim strLogTime As String
            Dim StrCtrlNo As String
            Dim strScreenId As String
            Dim strUnqVal As String
            Dim strAddXML As String
            Dim strRetXML As String
            Dim strAccepXML As String

            Try
                ' Starts at "-1" so that the Finally block commits after a normal return. Only the
                ' Catch changes it, to "0", which turns the final step into a rollback.
                StrCommitFld = "-1"
                'Call Gen Fn To Assign Global Variables With Event from XML
                FnAssgnEvToStr(strXml, ColnEntVar, ds)
                'Get The Values For Entity Variables From XML
                objXMLMsg.FuncGetXMLString(strXml, ColnEntVar, dsRtn, strerrmsg, _ScrXmlSchema)
                strUnqVal = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evUsrId")
                strBrid = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evBrID")
                strScreenId = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evScrId")
                strLogDt = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evLogDt")
                strLogTime = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evLogDt")

                ' SI_No from the first table becomes the screen key for the unauthorised-record
                ' calls. The CRT_tInterest_Concession table must have at least one row; otherwise
                ' the index error reaches the Catch and the transaction is rolled back.
                strScrMnVal = dsRtn.Tables(0).Rows(0).Item("SI_No")
                StrCtrlNo = dsRtn.Tables("CRT_tInterest_Concession").Rows(0).Item("SI_No")
                strLocId = dsRtn.Tables("CRT_tInterest_Concession").Rows(0).Item("Branch")
                strTblName = dsRtn.Tables(0).TableName
                StrDispFld = dsRtn.Tables("CRT_tInterest_Concession").Rows(0).Item("SI_No")
                ' The serialised event data set, not dsRtn, is what FnInsertUnAuth stores as the
                ' record's data XML.
                strDataXML = objTDll.FnDSToXML(ds)
                tranmode1 = objtxn.FuncCreateConnection(strUnqID, strconn)

                ' Insert path. The branch in the "Branch" column is validated first; when
                ' FunCRT_sBranchval returns "0", the V012 message is added and the method returns
                ' before any insert is attempted.
                If strOPRTN = "NC" Or strOPRTN = "GC" Then
                    strAddXML = objTDll.FnDSToXML(dsRtn)

                    strLclRet = objDAL.FunCRT_sBranchval(strUnqID, strLocId)

                    If strLclRet(0) = "0" Then
                        StrRet(0) = "-1"
                        strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "V012", "Process", objTDll.FNReadResource("V012", strlang, "MSG"), "")

                        objtxn.FuncCommitTransaction(strUnqID)
                        StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg)
                        Return StrRet
                    End If


                    'Validation & Not in DB, Insert the record 
                    strLclRet = objDAL.FunCRT_sInterest_Concession(strAddXML, strUnqID)

                    'Insert UnAuth record
                    strLclRet = objuna.FnInsertUnAuth(strUnqID, strScreenId, strScrMnVal, strBrid, "", strCrtdBy, strLogDt, strDataXML)
                    ' FnInsertUnAuth returning "-1" gives a commit and status "-1". Any other
                    ' value gives a rollback and status "0". The P006 message is appended in both
                    ' cases.
                    If strLclRet(0) = "-1" Then
                        StrRet(0) = "-1"
                        strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P006", "Process", objTDll.FNReadResource("P006", strlang, "MSG"), "")
                        objtxn.FuncCommitTransaction(strUnqID)
                    Else
                        StrRet(0) = "0"
                        strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P006", "Process", objTDll.FNReadResource("P006", strlang, "MSG"), "")
                        objtxn.FuncRollbackTransaction(strUnqID)
                    End If

                    StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg)
                    Return StrRet

                ElseIf strOPRTN = "MC" Then
                    strRetXML = objTDll.FnDSToXML(dsRtn)
                    strLclRet = objDAL.FunCRT_sBranchval(strUnqID, strLocId)
                    If strLclRet(0) = "0" Then
                        StrRet(0) = "-1"
                        strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "V012", "Process", objTDll.FNReadResource("V012", strlang, "MSG"), "")
                        objtxn.FuncCommitTransaction(strUnqID)
                        StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg)
                        Return StrRet
                    End If

                    strLclRet = objDAL.FuncCRT_smodIntConcession(strRetXML, strUnqID)
                    'Check record is in unauth table, if so update it
                    StrRet = objUnAuth.FnFetchFrmUnAuth(strUnqID, strScreenId, strScrMnVal, strBrid)
                    If StrRet(0) = "-1" Then
                        StrRet = objUnAuth.FnUpdateUnAuth(strUnqID, strScreenId, strScrMnVal, strBrid, StrDispFld, strRetXML, strCrtdBy, strLogDt)
                    End If
                    ' The returned status is the inverse of the modify procedure's flag. A
                    ' procedure result of "-1" records E001 in strMsgID and returns "0". Any other
                    ' result appends P001 and returns "-1". No commit is issued here, so the
                    ' Finally commits because StrCommitFld is still "-1".
                    If strLclRet(0) = "-1" Then
                        strMsgID = "E001"
                        strLclRet(0) = "0"
                    Else
                        strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P001", "PROCESS", objTheDll.FNReadResource("P001", strlang, "MSG"), "")
                        strLclRet(0) = "-1"
                    End If
                    strLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg)
                    Return strLclRet

                ElseIf strOPRTN = "A" Then
                    strAccepXML = objTDll.FnDSToXML(dsRtn)
                    Dim objUnAuth As New WELNONOFRW.FRW.TTUnAuthorized.TTUnAuthorized
                    Dim dsst As New DataSet
                    Dim objst As New WELNONOFRW.FRW.TTDeveloper.StrManip
                    Dim strRetval() As String
                    strRetval = objUnAuth.FnApprove(strUnqID, StrMnuId, strScrMnVal, StrOprBrId, strUnqVal, strLogTime)
                    If strRetval(0) = "1" Then
                        strLclRet = objDAL.FnApproveEduAid(strUnqID, StrDispFld, strAccepXML)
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
                        ' Other FnApprove results are mapped to message codes: "2"→P014, "3"→P007,
                        ' "4"→V040, "5"→P008. An unassigned VB String compares equal to "", so any
                        ' other value, and the "1" path, adds no message at the check below.
                        If strRetval(0) = "2" Then
                            strErrcode = "P014"
                        ElseIf strRetval(0) = "3" Then
                            strErrcode = "P007"
                        ElseIf strRetval(0) = "4" Then
                            strErrcode = "V040"
                        ElseIf strRetval(0) = "5" Then
                            strErrcode = "P008"
                        End If

                    End If
                    If strErrcode <> "" Then
                        StrRet(0) = "0"
                        strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, strErrcode, "Process", objst.FNReadResource(strErrcode, strlang, "MSG"), "")
                    End If

                    StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg)
                    Return StrRet
                ElseIf strOPRTN = "R" Then
                    Dim strUnVal, strAutVal As String
                    strUnVal = "y" : strAutVal = "y"
                    Dim strHistXML As String
                    Dim strRejScrMnVal As String
                    Dim StrRejRet() As String
                    strRejScrMnVal = dsRtn.Tables("CRT_tInterest_Concession").Rows(0).Item("SI_No")
                    'This line should be in All transactions for Reject.
                    strHistXML = FnIsHistory(strUnqID, StrMnuId, StrMnuId)
                    StrRejRet = objuna.FnReject(strUnqID, StrMnuId, strRejScrMnVal, StrOprBrId)
                    StrRejRet = objuna.FnReject(strUnqID, objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg), strUnVal, strAutVal)

                    ' "-1" from the reject call appends P004 and commits; any other value appends
                    ' E002 and rolls back. The returned element 1 is rebuilt after the message is
                    ' added.
                    If StrRejRet(0) = "-1" Then
                        strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P004", "Process", objTDll.FNReadResource("P004", strlang, "MSG"), "")
                        objtxn.FuncCommitTransaction(strUnqID)
                    Else
                        strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "E002", "Process", objTDll.FNReadResource("E002", strlang, "MSG"), "")
                        objtxn.FuncRollbackTransaction(strUnqID)
                    End If
                    StrRejRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg)
                    'Post DB
                    Return StrRejRet
                End If
            Catch ex As Exception
                ' Setting "0" before rethrowing makes the Finally roll back instead of commit.
                StrCommitFld = "0"
                Throw
            Finally
                ' Finally runs after every Return above, so it issues its own commit or rollback
                ' after the one the branch already made, then closes the connection under the same
                ' key.
                If StrCommitFld = "-1" Then
                    objtxn.FuncCommitTransaction(strUnqID)
                Else
                    objtxn.FuncRollbackTransaction(strUnqID)
                End If
                objtxn.FuncCloseConnection(strUnqID)
            End Try

        End Function
        ''' <summary>
        ''' Collects validation messages for the child records. It reads the business date and the
        ''' branch, product and account from CUS_tCusMst and CUS_tShrAcctMst, so both tables need a
        ''' first row. A caller's strLclRet with status "0" carries its message text into strerrmsg,
        ''' and error rows are appended after it.
        ''' </summary>
        Public Function FnChkChildApproval(ByVal strUnqID As String, ByVal ds As DataSet, ByRef strLclRet() As String) As String()
            Try
                Dim DsValid As DataSet
                Dim intL As Integer
                Dim intv As Integer
                Dim strValMsg As String
                Dim objMchk(2) As String
                Dim SrAcctID As String
                Dim strCusBusDt As String
                strCusBusDt = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evBusnsDt")
                StrBrId = ds.Tables("CUS_tCusMst").Rows(0).Item("BrID")
                strPrdId = ds.Tables("CUS_tShrAcctMst").Rows(0).Item("PrdID")
                SrAcctID = ds.Tables("CUS_tShrAcctMst").Rows(0).Item("AcctID")


                If strLclRet(0) = "0" Then
                    strerrmsg = strLclRet(1)
                End If
                DsValid = New DataSet
                If objMchk(0) = "0" Then

                    DsValid = objTDll.FnXMLToDS(objMchk(1), "")
                    intL = DsValid.Tables(0).Rows.Count - 1

                    ' Each error row adds its ERRORNO's localised text, with the row's VALUE
                    ' substituted into the message parameters by FnAssgnMsgParam. strLclRet(1) is
                    ' refreshed on every pass, so after the last row it holds the whole message
                    ' list.
                    For intv = 0 To intL
                        strLclRet(0) = objMchk(0)
                        strerrmsg1 = objTDll.FNReadResource((DsValid.Tables(0).Rows(intv).Item("ERRORNO")), strlang, "MSG")
                        strValMsg = WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage.FnAssgnMsgParam((DsValid.Tables(0).Rows(intv).Item("VALUE")), strerrmsg1)
                        strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, DsValid.Tables(0).Rows(intv).Item("ERRORNO"), "ERROR", strValMsg, "")
                        strLclRet(1) = strerrmsg
                    Next


                End If
            Catch ex As Exception
                Throw
            End Try


        End Function

        ''' <summary>
        ''' Read side of the screen, chosen by strOPRTN. "M" reloads a saved record for editing, "U"
        ''' loads the pending unauthorised copy, "N" assigns a new SI_No, and "V" validates keys and
        ''' loads the saved record for viewing. A connection is opened under strUnqID and always
        ''' closed in Finally; no transaction is started.
        ''' </summary>
        Public Function FnFetchFrmDB(ByVal strXml As String, ByVal AllowOverride As Boolean) As String()
            Dim StrReturn() As String
            Try
                StrReturn = New String(2) {}

                'Event Assignment to String
                FnAssgnEvToStr(strXml, ColnEntVar, ds)
                'Entity Values from Fn sting XML
                objXMLMsg.FuncGetXMLString(strXml, ColnEntVar, dsRtn, strerrmsg, _ScrXmlSchema)
                ' SI_No is read three times: as the screen key, as the view key StrAccID, and as
                ' the display field used in the existence check.
                strScrMnVal = dsRtn.Tables(0).Rows(0).Item("SI_No")
                Dim StrAccID As String

                StrAccID = dsRtn.Tables("CRT_tInterest_Concession").Rows(0).Item("SI_No")
                strTblName = dsRtn.Tables(0).TableName
                StrDispFld = dsRtn.Tables("CRT_tInterest_Concession").Rows(0).Item("SI_No")
                tranmode1 = objtxn.FuncCreateConnection(strUnqID, strconn)

                'Operation Based Code
                If strOPRTN = "M" Then
                    objBL.ScrXmlSchema = _ScrXmlSchema

                    'check that record is exist in server or not
                    StrReturn = objDAL.FuncSAM_sInterest_Chk(strUnqID, StrDispFld)
                    If StrReturn(0) = "0" Then
                        strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "V015", "PROCESS", objTTDepr.FNReadResource("V015", strlang, "MSG"), "")
                        StrReturn(0) = "0"

                    Else

                        ' The view procedure returns XML in element 1, which parses to a table
                        ' named "table". Thirteen columns are copied one by one onto the screen
                        ' row, so a new screen column must be added here and in the "V" branch to
                        ' be reloaded.
                        StrReturn = objDAL.FuncCRT_sModViewInt_Concession(strUnqID, StrAccID, AllowOverride)

                        dsAdd = New DataSet
                        dsAdd = objTDll.FnXMLToDS(StrReturn(1), "")
                        dsRtn.Tables("CRT_tInterest_Concession").Rows(0).Item("SI_No") = dsAdd.Tables("table").Rows(0).Item("SI_No")
                        dsRtn.Tables("CRT_tInterest_Concession").Rows(0).Item("Date_Of_Receipt") = dsAdd.Tables("table").Rows(0).Item("Date_Of_Receipt")
                        dsRtn.Tables("CRT_tInterest_Concession").Rows(0).Item("LA_NO") = dsAdd.Tables("table").Rows(0).Item("LA_NO")
                        dsRtn.Tables("CRT_tInterest_Concession").Rows(0).Item("Branch") = dsAdd.Tables("table").Rows(0).Item("Branch")
                        dsRtn.Tables("CRT_tInterest_Concession").Rows(0).Item("Account_No") = dsAdd.Tables("table").Rows(0).Item("Account_No")
                        dsRtn.Tables("CRT_tInterest_Concession").Rows(0).Item("Name_Of_The_Party") = dsAdd.Tables("table").Rows(0).Item("Name_Of_The_Party")
                        dsRtn.Tables("CRT_tInterest_Concession").Rows(0).Item("Name_Of_The_Gurantor") = dsAdd.Tables("table").Rows(0).Item("Name_Of_The_Gurantor")
                        dsRtn.Tables("CRT_tInterest_Concession").Rows(0).Item("Loan_Amount") = dsAdd.Tables("table").Rows(0).Item("Loan_Amount")
                        dsRtn.Tables("CRT_tInterest_Concession").Rows(0).Item("Amount_Waived") = dsAdd.Tables("table").Rows(0).Item("Amount_Waived")
                        dsRtn.Tables("CRT_tInterest_Concession").Rows(0).Item("Interest_Consession_Yield") = dsAdd.Tables("table").Rows(0).Item("Interest_Consession_Yield")
                        dsRtn.Tables("CRT_tInterest_Concession").Rows(0).Item("Date_Of_Sanction") = dsAdd.Tables("table").Rows(0).Item("Date_Of_Sanction")
                        dsRtn.Tables("CRT_tInterest_Concession").Rows(0).Item("Total_Amount_Collected") = dsAdd.Tables("table").Rows(0).Item("Total_Amount_Collected")
                        dsRtn.Tables("CRT_tInterest_Concession").Rows(0).Item("Remarks") = dsAdd.Tables("table").Rows(0).Item("Remarks")
                        StrReturn(0) = "-1"

                    End If
                ElseIf strOPRTN = "U" Then
                    Dim strRetXML() As String
                    Dim straccpk1 As String

                    ' The unauthorised-record key comes from TBLCONTROLDEF.HDU_PK_ID. On "-1" the
                    ' returned XML's first cell is itself XML, so it is parsed twice and dsRtn is
                    ' replaced with the stored screen data set as a whole.
                    straccpk1 = dsRtn.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID")
                    strRetXML = objUnAuth.FnGETUnAuth(strUnqID, straccpk1)
                    If strRetXML(0) = "-1" Then
                        dsRtn = objTDll.FnXMLToDS(strRetXML(1), "")
                        dsRtn = objTDll.FnXMLToDS(dsRtn.Tables(0).Rows(0)(0), "")
                        StrReturn(0) = "-1"
                    Else
                        strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "V017", "PROCESS", objTTDepr.FNReadResource("V017", strlang, "MSG"), "")

                        StrReturn(0) = "0"

                    End If
                ElseIf strOPRTN = "N" Then
                    ' New-record path. SI_No is filled from the "SINOINTC" sequence through
                    ' FnGetAutoNum, which uses the current StrBrId field as the location.
                    objBL.ScrXmlSchema = _ScrXmlSchema
                    dsRtn.Tables("CRT_tInterest_Concession").Rows(0).Item("SI_No") = FnGetAutoNum(strUnqID, "SINOINTC")
                    StrReturn(0) = "-1"
                ElseIf strOPRTN = "V" Then
                    objBL.ScrXmlSchema = _ScrXmlSchema
                    ' Key validation runs on the event data set. A "0" result is returned as is,
                    ' while Finally still closes the connection.
                    strLclRet = objBL.FnKeyvaldtn(strUnqID, objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg))

                    If strLclRet(0) = "0" Then
                        StrReturn(0) = strLclRet(0)
                        StrReturn(1) = strLclRet(1)
                        Return StrReturn
                    End If

                    If strLclRet(0) = "-1" Then
                        ' The existence check runs on the entity XML. Its "0" result is returned
                        ' with status "1", which is distinct from both the "-1" and "0" statuses
                        ' used elsewhere.
                        strLclRet = objBL.FnChkExists(strUnqID, objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg))

                        If strLclRet(0) = "0" Then
                            StrReturn(1) = strLclRet(1)
                            StrReturn(0) = "1"
                            Return StrReturn
                        End If
                        ' StrReturn is replaced by the view result. If the "Table" table exists
                        ' but has no rows, element 0 stays as the view procedure set it. If there
                        ' is no "Table" at all, status "0" and P019 are returned.
                        StrReturn = objadd.FuncCRT_sViewSInt_Concession(strUnqID, StrAccID, AllowOverride)
                        DsSel = objTDll.FnXMLToDS(StrReturn(1), "")

                        If DsSel.Tables.Contains("Table") Then
                            If DsSel.Tables("Table").Rows.Count > 0 Then

                                dsRtn.Tables("CRT_tInterest_Concession").Rows(0).Item("SI_No") = DsSel.Tables(0).Rows(0).Item("SI_No")
                                dsRtn.Tables("CRT_tInterest_Concession").Rows(0).Item("Date_Of_Receipt") = DsSel.Tables(0).Rows(0).Item("Date_Of_Receipt")
                                dsRtn.Tables("CRT_tInterest_Concession").Rows(0).Item("LA_NO") = DsSel.Tables(0).Rows(0).Item("LA_NO")
                                dsRtn.Tables("CRT_tInterest_Concession").Rows(0).Item("Branch") = DsSel.Tables(0).Rows(0).Item("Branch")
                                dsRtn.Tables("CRT_tInterest_Concession").Rows(0).Item("Account_No") = DsSel.Tables(0).Rows(0).Item("Account_No")
                                dsRtn.Tables("CRT_tInterest_Concession").Rows(0).Item("Name_Of_The_Party") = DsSel.Tables(0).Rows(0).Item("Name_Of_The_Party")
                                dsRtn.Tables("CRT_tInterest_Concession").Rows(0).Item("Name_Of_The_Gurantor") = DsSel.Tables(0).Rows(0).Item("Name_Of_The_Gurantor")
                                dsRtn.Tables("CRT_tInterest_Concession").Rows(0).Item("Loan_Amount") = DsSel.Tables(0).Rows(0).Item("Loan_Amount")
                                dsRtn.Tables("CRT_tInterest_Concession").Rows(0).Item("Amount_Waived") = DsSel.Tables(0).Rows(0).Item("Amount_Waived")
                                dsRtn.Tables("CRT_tInterest_Concession").Rows(0).Item("Interest_Consession_Yield") = DsSel.Tables(0).Rows(0).Item("Interest_Consession_Yield")
                                dsRtn.Tables("CRT_tInterest_Concession").Rows(0).Item("Date_Of_Sanction") = DsSel.Tables(0).Rows(0).Item("Date_Of_Sanction")
                                dsRtn.Tables("CRT_tInterest_Concession").Rows(0).Item("Total_Amount_Collected") = DsSel.Tables(0).Rows(0).Item("Total_Amount_Collected")
                                dsRtn.Tables("CRT_tInterest_Concession").Rows(0).Item("Remarks") = DsSel.Tables(0).Rows(0).Item("Remarks")


                                ObjWELNONO.FnReturnRecStatusEnt(strUnqID, strlang, StrMnuId, strScrMnVal, ColnEntVar, strOPRTN, StrOprBrId, "Y", "N")
                                If StrRetLcl(0) = "-1" Then
                                    dsRtn = objTDll.FnXMLToDS(StrRetLcl(1), "")
                                End If

                                StrReturn(0) = "-1"
                            End If

                        Else
                            StrReturn(0) = "0"
                            strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P019", "PROCESS", objTDll.FNReadResource("P019", strlang, "MSG"), "")

                        End If

                    End If

                End If
                ' Common exit. Element 1 is always rebuilt from dsRtn and strerrmsg, replacing any
                ' raw XML a branch stored there, so callers receive screen XML rather than
                ' procedure output.
                StrReturn(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg)
                Return StrReturn

            Catch
                Throw
            Finally
                objtxn.FuncCloseConnection(strUnqID)
            End Try

        End Function
        ''' <summary>
        ''' Removes the unauthorised records for a customer key inside a transaction begun at
        ''' PRIVILEGED level. It returns status "-1" after a commit and "0" after a rollback, with
        ''' the screen XML and messages in element 1.
        ''' </summary>
        Public Function FnDeleteFrmDB(ByVal strXml As String, Optional ByVal AllowOverride As Boolean = False) As String()
            Dim StrRet(2) As String
            Dim StrFetchRet(2) As String
            Dim DsRet As DataSet
            Dim StrValMsg As String
            Dim strFnRetVal As String
            Dim tranflag As Boolean
            Try
                StrRet(0) = "-1"
                StrFetchRet(0) = "-1"
                DsRet = New DataSet
                strFnRetVal = "-1"
                StrCommitFld = "-1"
                'Call Gen Fn To Assign Global Variables With Event from XML
                FnAssgnEvToStr(strXml, ColnEntVar, ds)

                'Get The Values for Delete Functionality

                StrBrId = ds.Tables(0).Rows(0)("BrId")

                strPKID = ds.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID")

                ' The key is branch and customer joined by a pipe. For example, BrId "01" and
                ' CusID "77" give "01|77". It is also written into TBLCONTROL with the menu id so
                ' the serialised data carries the same key.
                strScrMnVal = ds.Tables(0).Rows(0)("BrId") + "|" + ds.Tables(0).Rows(0)("CusID")
                strTblName = ds.Tables(0).TableName
                ds.Tables("TBLCONTROL").Rows(0).Item("ScrMVal") = strScrMnVal
                ds.Tables("TBLCONTROL").Rows(0).Item("MnuID") = StrMnuId
                StrDispFld = ds.Tables("CUS_tCusMst").Rows(0).Item("MemLName")


                objXMLMsg.FuncGetXMLString(strXml, ColnEntVar, ds, strerrmsg, _ScrXmlSchema)
                strXml = objTDll.FnDSToXML(ds)
                'Delete record from Draft and UnAuth Table based on Keyfld
                objtxn.FuncCreateConnection(strUnqID, strconn)

                ' tranflag is set True right after the transaction begins so that, if an exception
                ' escapes before the explicit commit or rollback, Finally rolls back.
                objtxn.FuncBeginTransaction(strUnqID, TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.PRIVILEGED)


                tranflag = True
                ' strFnRetVal and StrFetchRet(0) are both initialised to "-1" above. Execution
                ' therefore reaches FnDelUnAuthRecs at the inner Else; the validation loop and the
                ' outer Else run only if those starting values change.
                If strFnRetVal = "-1" Then
                    If StrFetchRet(0) <> "-1" Then
                        StrCommitFld = "0"
                    End If
                    If StrFetchRet(0) <> "-1" Then

                        DsRet = objTDll.FnXMLToDS(StrFetchRet(1), "")

                        'Validation Failure

                        For IntVald = 0 To DsRet.Tables(0).Rows.Count - 1
                            StrValMsg = objTDll.FNReadResource(DsRet.Tables(0).Rows(IntVald)("ERRORNO"), strlang, "MSG")
                            Dim strmessage As String
                            strmessage = WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage.FnAssgnMsgParam(DsRet.Tables(0).Rows(IntVald)("VALUE"), StrValMsg)
                            strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, DsRet.Tables(0).Rows(IntVald)("ERRORNO"), "VALIDATION", strmessage, "")
                            StrFetchRet(0) = "0"
                            StrFetchRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                        Next

                    Else

                        ' FnDelUnAuthRecs returning "-1" appends P002 and leaves StrCommitFld at
                        ' "-1", so the transaction commits. Any other value appends E001, sets
                        ' element 0 to "1" and StrCommitFld to "0", so it rolls back.
                        StrFetchRet = objuna.FnDelUnAuthRecs(strUnqID, StrMnuId, strScrMnVal, strlang)

                        If StrFetchRet(0) <> "-1" Then
                            StrCommitFld = "0"
                        End If

                        If StrFetchRet(0) = "-1" Then
                            If StrFetchRet(0) <> "-1" Then
                                StrCommitFld = "0"
                            End If

                            If StrFetchRet(0) = "-1" Then
                                strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P002", "PROCESS", objTDll.FNReadResource("P002", strlang, "MSG"), "")   'Unauth table Rec(s) deleted Successfully
                                StrFetchRet(0) = "-1"
                                StrFetchRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)

                            Else
                                strerrmsg = StrFetchRet(1)
                                StrFetchRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)

                            End If

                        Else
                            strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "E001", "validation", objTDll.FNReadResource("E001", strlang, "MSG"), "")
                            StrFetchRet(0) = "1"
                            StrFetchRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                        End If
                    End If
                Else
                    StrFetchRet = objuna.FnDelUnAuthRecs(strUnqID, StrMnuId, strScrMnVal, strlang)

                    If StrFetchRet(0) <> "-1" Then
                        StrCommitFld = "0"
                    End If
                    If StrFetchRet(0) = "-1" Then
                        If StrFetchRet(0) <> "-1" Then
                            StrCommitFld = "0"
                        End If

                        If StrFetchRet(0) = "-1" Then
                            strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P002", "PROCESS", objTDll.FNReadResource("P002", strlang, "MSG"), "")   'Unauth table Rec(s) deleted Successfully
                            StrFetchRet(0) = "-1"
                            StrFetchRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)

                        Else
                            strerrmsg = StrFetchRet(1)
                            StrFetchRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)

                        End If

                    Else
                        strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "E001", "validation", objTDll.FNReadResource("E001", strlang, "MSG"), "")
                        StrFetchRet(0) = "1"
                        StrFetchRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                    End If
                End If

                ' tranflag is cleared after the explicit commit or rollback so that Finally does
                ' not roll back a second time.
                If StrCommitFld = "-1" Then
                    objtxn.FuncCommitTransaction(strUnqID)
                    tranflag = False
                    StrRet(0) = "-1"

                Else
                    objtxn.FuncRollbackTransaction(strUnqID)
                    tranflag = False
                    StrRet(0) = "0"

                End If
                StrRet(1) = StrFetchRet(1)
                Return StrRet
            Catch
                Throw
            Finally
                ' tranflag is still True here only when an exception was thrown between
                ' FuncBeginTransaction and the commit/rollback decision.
                If tranflag = True Then
                    objtxn.FuncRollbackTransaction(strUnqID)
                End If
                objtxn.FuncCloseConnection(strUnqID)

            End Try

        End Function


        ''' <summary>
        ''' Adds description columns DBrID and DSellerCode to FAM_tMasterCreation when DBrID is
        ''' absent; both are added together. It then writes BrName and SellerCode from the parsed
        ''' lookup result into row 0 of LON_tInstEnt.
        ''' </summary>
        Private Function FnAssignDescrFlds(ByVal ds As DataSet)
            Dim StrFetchRet() As String
            Try
                Dim DsRes As New DataSet
                If StrFetchRet(0) = "-1" Then
                    DsRes = objTheDll.FnXMLToDS(StrFetchRet(1), "")
                    If Not (ds.Tables("FAM_tMasterCreation").Columns.Contains("DBrID")) Then
                        ds.Tables("FAM_tMasterCreation").Columns.Add("DBrID")
                        ds.Tables("FAM_tMasterCreation").Columns.Add("DSellerCode")
                    End If
                    ds.Tables("LON_tInstEnt").Rows(0).Item("DBrID") = DsRes.Tables(0).Rows(0).Item("BrName")
                    ds.Tables("LON_tInstEnt").Rows(0).Item("DSellerCode") = DsRes.Tables(0).Rows(0).Item("SellerCode")
                End If


            Catch ex As Exception
                Throw
            End Try

        End Function
        '***********------------Fn call for List Item Populate Starts
        Public Function FnRtnListItem(ByVal strPurpose As String, ByVal strxml As String) As String
            Try
                Dim CollTblVar As Collection
                Dim CollColVar As New Collection
                CollTblVar = New Collection
                Dim dsret As New DataSet
                FnAssgnEvToStr(strxml, ColnEntVar, ds)
                objtxn.FuncCreateConnection(strUnqID, strconn)
                If strPurpose = "LCharge" Then

                    If (ds.Tables("CUS_tShrAcctMst").Columns.Contains("PrdID")) Then
                        If (ds.Tables("CUS_tShrAcctMst").Rows.Count > 0) Then
                            If IsDBNull(ds.Tables("CUS_tShrAcctMst").Rows(0).Item("PrdID")) Then
                                strPrdId = "Manual"
                            Else
                                strPrdId = ds.Tables("CUS_tShrAcctMst").Rows(0).Item("PrdID")
                            End If
                        Else
                            strPrdId = "Manual"
                        End If
                    End If

                    ' Parameter names go in CollColVar and their values in CollTblVar, added in
                    ' the same order, so matching positions pair each name with its value. For
                    ' purposes other than "LCharge" both collections stay empty.
                    CollColVar.Add("@P_PrdID")
                    CollTblVar.Add(strPrdId)
                End If

                Dim Strout As String

                ' FuncInitComp is called on the shared object before FnRtnListItem on every
                ' request.
                ObjWELNONO.FuncInitComp()
                DsObj = ObjWELNONO.FnRtnListItem(strUnqID, strPurpose, CollTblVar, CollColVar)
                Strout = objTDll.FnDSToXML(DsObj)
                Return Strout
            Catch ex As Exception
                Throw
            Finally
                objtxn.FuncCloseConnection(strUnqID)

            End Try
        End Function


        ''' <summary>
        ''' Handles control-change events from the page for TXTConstCode, CBOCustomerType and
        ''' TXTPrdID. It rebuilds TBLOMTASK so the page knows which controls to enable, show or
        ''' hide, and returns strLclRet with status and screen XML.
        ''' </summary>
        Public Function FnCallFrmUIEvent(ByVal xmlstr As String, ByVal ctrlname As String, ByVal Eventname As String, Optional ByVal AllowOverride As Boolean = False)

            Try
                Dim StrRet(2) As String
                Dim DsHdrRtn As New DataSet
                Dim DsLineRtn As DataSet
                strLclRet(0) = "-1"
                FnAssgnEvToStr(xmlstr, ColnEntVar, ds)

                ' Call the Schema For the Entity values

                objXMLMsg.FuncGetXMLString(xmlstr, ColnEntVar, dsRtn, strerrmsg, _ScrXmlSchema)
                ' BrID, PrdID and ConstCode are read before any event check, so CUS_tCusMst and
                ' CUS_tShrAcctMst must each have a first row whatever control raised the event.
                StrBrId = dsRtn.Tables("CUS_tCusMst").Rows(0).Item("BrID")
                strPrdId = dsRtn.Tables("CUS_tShrAcctMst").Rows(0).Item("PrdID")
                Dim StrConst As Object
                StrConst = dsRtn.Tables("CUS_tCusMst").Rows(0).Item("ConstCode")
                ' Const Master
                tranmode1 = objtxn.FuncCreateConnection(strUnqID, strconn)

                Dim strmode, strConstMsg, strPrdMsg As String

                ' For a non-empty constitution code on TXTConstCode, strLclRet(1) is parsed for
                ' ConstType: "Individual" selects mode "I" and anything else "O". The type is kept
                ' in TBLCONTROL.ConstypeHdn so a later TXTPrdID event can choose the same mode.
                If (StrConst <> "") And (ctrlname = "TXTConstCode") Then   ' ConstCode
                    If strLclRet(0) = "-1" Then
                        DsHdrRtn = objTDll.FnXMLToDS(strLclRet(1), "")
                        If DsHdrRtn.Tables(0).Rows(0).Item("ConstType") = "Individual" Then
                            strmode = "I"
                        Else
                            strmode = "O"
                        End If
                        dsRtn.Tables("TBLCONTROL").Rows(0).Item("ConstypeHdn") = DsHdrRtn.Tables(0).Rows(0).Item("ConstType")
                        If dsRtn.Tables("CUS_tCusMst").Rows(0).Item("CustomerType") = "Member" Then
                            ' FntaskMember removes and recreates TBLOMTASK, so it must run before
                            ' Fntask, whose rows would otherwise be discarded. Fntask is given the
                            ' mode as its third argument, strCons, with the second left at its
                            ' default.
                            FntaskMember(dsRtn, "Mem")
                        ElseIf dsRtn.Tables("CUS_tCusMst").Rows(0).Item("CustomerType") = "Non Member" Then
                            FntaskMember(dsRtn, "NonMem")
                        End If

                        Fntask(dsRtn, , strmode)

                    Else
                        ' When the lookup status is not "-1", a V002 message is built from the
                        ' ConstCode field caption and status "0" is returned.
                        StrtblNm = "CUS_tCusMst"
                        StrFldNm = "ConstCode"
                        StrMsgParam = WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage.FnReadCaption(_ScrXmlCaption, StrtblNm, StrFldNm)
                        strerrmsg1 = objTDll.FNReadResource("V002", strlang, "MSG")
                        strConstMsg = WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage.FnAssgnMsgParam(StrMsgParam, strerrmsg1)
                        strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "V002", "VALIDATION", strConstMsg, "")
                        strLclRet(1) = strerrmsg
                        strLclRet(0) = "0"
                    End If
                End If

                ' A customer-type change always uses the individual layout "I", whatever
                ' constitution type was chosen earlier.
                If ctrlname = "CBOCustomerType" Then
                    If dsRtn.Tables("CUS_tCusMst").Rows(0).Item("CustomerType") = "Member" Then
                        FntaskMember(dsRtn, "Mem")
                    ElseIf dsRtn.Tables("CUS_tCusMst").Rows(0).Item("CustomerType") = "Non Member" Then
                        FntaskMember(dsRtn, "NonMem")
                    End If
                    Fntask(dsRtn, , "I")

                End If

                If strPrdId <> "" And ctrlname = "TXTPrdID" Then  ' AtcId & PrdId
                    If strLclRet(0) = "-1" Then
                        DsLineRtn = New DataSet
                        If DsLineRtn.Tables.Count > 0 Then
                            dsRtn.Tables("CUS_tShrAcctMst").Rows(0).Item("WhetherRepatriate") = DsLineRtn.Tables(0).Rows(0).Item("HasRepatriate")
                            dsRtn.Tables("TBLCONTROL").Rows(0).Item("ShrType") = DsLineRtn.Tables(0).Rows(0).Item("PrdShrtDesc")
                            'fin account controls and others are enable or disable on basis of Constype 
                            If dsRtn.Tables("TBLCONTROL").Rows(0).Item("ConstypeHdn") = "Individual" Then
                                strmode = "I"
                            Else
                                strmode = "O"
                            End If

                            ' relation between  customer type and fin account
                            If dsRtn.Tables("CUS_tCusMst").Rows(0).Item("CustomerType") = "Member" Then
                                FntaskMember(dsRtn, "Mem")
                            ElseIf dsRtn.Tables("CUS_tCusMst").Rows(0).Item("CustomerType") = "Non Member" Then
                                FntaskMember(dsRtn, "NonMem")
                            End If
                            Fntask(dsRtn, , strmode)
                        End If
                        ' The charge list is joined with pipes onto the existing ChargeId value,
                        ' with no pipe after the last item. For example, rows A, B and C add
                        ' "A|B|C", and a single row A adds "A".
                        If strChargeID(0) = -1 Then
                            dsChrgTmp = objTDll.FnXMLToDS(strChargeID(1), "")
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
                        ' A product-lookup failure returns V002 with the PrdID caption and status
                        ' "0".
                        StrtblNm = "CUS_tShrAcctMst"
                        StrFldNm = "PrdID"
                        StrMsgParam = WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage.FnReadCaption(_ScrXmlCaption, StrtblNm, StrFldNm)
                        strerrmsg1 = objTDll.FNReadResource("V002", strlang, "MSG")
                        strPrdMsg = WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage.FnAssgnMsgParam(StrMsgParam, strerrmsg1)
                        strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "V002", "VALIDATION", strPrdMsg, "")
                        strLclRet(1) = strerrmsg
                        strLclRet(0) = "0"
                    End If


                End If

                ' Element 1 is always rebuilt from dsRtn, which now carries the refreshed
                ' TBLOMTASK rows and any messages; element 0 remains as set by the branches.
                strLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg)
                Return strLclRet
            Catch
                Throw
            Finally
                objtxn.FuncCloseConnection(strUnqID)

            End Try
        End Function
        ''' <summary>
        ''' Adds flag rows for 17 personal and dependant controls through FnTaskGroup, whose flag
        ''' order is enable, visible, read-only, row-hide, clear. Editable mode shows "I" layouts
        ''' enabled and hides the others. "ReadOnly" shows "I" layouts read-only and hides the
        ''' others. TBLOMTASK must already exist, and the rows are added to the caller's data set
        ''' object.
        ''' </summary>
        Public Function Fntask(ByVal ds As DataSet, Optional ByVal strmode As String = "", Optional ByVal strCons As String = "I") As DataSet
            Try
                Dim ctrl As Boolean = False
                ' Modes "U" and "H" are both treated as "ReadOnly"; any other value, including the
                ' default "", uses the editable settings.
                If strmode = "U" Then
                    strmode = "ReadOnly"
                End If
                If strmode = "H" Then
                    strmode = "ReadOnly"
                End If
                ' "AM" adds enabled, visible, read-only rows for TXTConstCode and TXTPrdID first.
                ' Since "AM" is not "ReadOnly", the editable set follows as well.
                If strmode = "AM" Then     ''***alt mobil
                    FnTaskGroup(ds, "TXTConstCode", "y", "y", "y", "n", "n", Nothing, True)
                    FnTaskGroup(ds, "TXTPrdID", "y", "y", "y", "n", "n", Nothing, True)
                End If
                If Not strmode = "ReadOnly" Then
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

            Catch
                Throw
            End Try
        End Function
        ''' <summary>
        ''' Replaces TBLOMTASK with a new table of seven string columns and one blank row, then adds
        ''' rows for the member-account controls. DataTableCollection.Remove throws when no table of
        ''' that name exists, so the incoming data set must already contain TBLOMTASK.
        ''' </summary>
        Public Function FntaskMember(ByVal ds As DataSet, Optional ByVal strCusType As String = "", Optional ByVal strmode As String = "") As DataSet
            Try
                Dim ctrl As Boolean = False
                Dim dcols As DataColumnCollection
                Dim dRw As DataRow
                ds.Tables.Remove("TBLOMTASK")
                ds.Tables.Add("TBLOMTASK")
                ' This blank row stays first. With one row, the first FnTaskGroup call computes
                ' index 0+1 = 1, finds 1 <= 1 and adds a new row, so every control row follows the
                ' blank one.
                dRw = ds.Tables("TBLOMTASK").NewRow
                ds.Tables("TBLOMTASK").Rows.Add(dRw)

                dcols = ds.Tables("TBLOMTASK").Columns
                With dcols
                    .Add("CTLID", System.Type.GetType("System.String"))
                    .Add("ENABLE", System.Type.GetType("System.String"))
                    .Add("VISIBLE", System.Type.GetType("System.String"))
                    .Add("READONLY", System.Type.GetType("System.String"))
                    .Add("ROWHIDE", System.Type.GetType("System.String"))
                    .Add("CLEARCTL", System.Type.GetType("System.String"))
                    .Add("FOCUSTOCTRL", System.Type.GetType("System.String"))
                End With
                Dim strcusttype As String = ""
                ' "Mem" shows the member fields, "NonMem" hides them, and any other value adds no
                ' control rows, leaving only the blank row.
                If strCusType = "Mem" Then
                    strcusttype = "ShowMemDet"
                ElseIf strCusType = "NonMem" Then
                    strcusttype = "HideMemDet"
                Else
                    strcusttype = ""
                End If

                ' Callers in this class pass no mode, so the editable branches are the ones used;
                ' "U" and "H" select the read-only set.
                If strmode = "U" Then     '''H
                    strmode = "ReadOnly"
                End If
                If strmode = "H" Then     '''H
                    strmode = "ReadOnly"
                End If
                If strcusttype = "ShowMemDet" Then
                    If strmode = "ReadOnly" Then
                        FnTaskGroup(ds, "TXTAltID", "n", "y", "n", "n", "n", Nothing, True)
                        FnTaskGroup(ds, "TXTPrdID", "n", "y", "n", "n", "n", Nothing, True)
                        FnTaskGroup(ds, "LBLAcctID", "n", "y", "y", "n", "n", Nothing, True)
                        FnTaskGroup(ds, "CBOWhetherRepatriate", "n", "y", "y", "n", "n", Nothing, True)
                        FnTaskGroup(ds, "CBOAcctCyID", "n", "y", "n", "n", "n", Nothing, True)

                        FnTaskGroup(ds, "CKLChargeId", "n", "y", "n", "n", "n", Nothing, True)

                        ' The repatriation fields are shown only when WhetherRepatriate equals
                        ' "Yes" and are otherwise hidden with row-hide set, so CUS_tShrAcctMst
                        ' needs a first row here.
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
                ElseIf strcusttype = "HideMemDet" Then
                    ' For non-members every listed control is enabled but invisible with its row
                    ' hidden, and WhetherRepatriate is not consulted.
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

            Catch
                Throw
            End Try
        End Function

        ''' <summary>
        ''' Must be assigned before any entry point runs, because FuncGetXMLString parses the screen
        ''' XML against it.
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
        ''' Returns the next number for a sequence purpose. If GetCurrentValue returns "", the
        ''' sequence is first initialised and then read with the prefix and suffix but no location.
        ''' Otherwise it is read with the location only. The result is the "Value" column of the
        ''' first row of the returned XML.
        ''' </summary>
        Public Function FnSeqNoGen(ByVal strUnqID As String, ByVal Purpose As String, ByVal strlocation As String,
                                   Optional ByVal strPrefx As String = "", Optional ByVal strSuffx As String = "") As String

            Try
                Dim strSeqval As String
                Dim strValue As String
                With objseq
                    strSeqval = .GetCurrentValue(strUnqID, Purpose, "")
                    If (strSeqval = "") Then
                        .InitializeSeqProperties(strUnqID, Purpose, 1, 1, "", "", 1, "", "", "", "", 0)
                        strValue = .GetNextValue(strUnqID, Purpose, strPrefx, strSuffx, "")
                        Return objTDll.FnXMLToDS(strValue, "").Tables(0).Rows(0).Item("Value")

                    Else

                        strValue = .GetNextValue(strUnqID, Purpose, strlocation)
                        Return objTDll.FnXMLToDS(strValue, "").Tables(0).Rows(0).Item("Value")

                    End If
                End With
            Catch
                Throw
            End Try


        End Function

        ''' <summary>
        ''' Writes one TBLOMTASK row: the control id plus six flags. With IsNewDataRow True it
        ''' writes a new row after the last one; with False it overwrites the last row. Example:
        ''' with 3 rows, True gives index 3, adds a row because 3 &lt;= 3, and fills it, while False
        ''' refills row 2.
        ''' </summary>
        Public Function FnTaskGroup(ByRef dsTask As DataSet, ByVal CtlID As String,
        Optional ByVal yRnEnable As Char = Nothing, Optional ByVal yRnVisible As Char = Nothing, Optional ByVal yRnReadOnly As Char = Nothing,
        Optional ByVal yRnRowHide As Char = Nothing, Optional ByVal yRnClearCtl As Char = Nothing, Optional ByVal FocusToCtlID As String = Nothing,
        Optional ByVal IsNewDataRow As Boolean = False)
            Try
                Dim Usdr As Integer = dsTask.Tables("TBLOMTASK").Rows.Count - 1
                Dim dRw As DataRow

                If IsNewDataRow = True Then
                    Usdr = Usdr + 1
                    If dsTask.Tables("TBLOMTASK").Rows.Count <= Usdr Then
                        dRw = dsTask.Tables("TBLOMTASK").NewRow
                        dsTask.Tables("TBLOMTASK").Rows.Add(dRw)
                    End If
                End If

                dsTask.Tables("TBLOMTASK").Rows(Usdr).Item("CTLID") = CtlID
                ' Not binds more loosely than =, so this tests whether the flag differs from the
                ' default Char. An omitted flag is stored as "", never as the NUL character.
                If Not yRnEnable = Nothing Then
                    dsTask.Tables("TBLOMTASK").Rows(Usdr).Item("ENABLE") = yRnEnable
                Else
                    dsTask.Tables("TBLOMTASK").Rows(Usdr).Item("ENABLE") = ""
                End If

                If Not yRnVisible = Nothing Then
                    dsTask.Tables("TBLOMTASK").Rows(Usdr).Item("VISIBLE") = yRnVisible
                Else
                    dsTask.Tables("TBLOMTASK").Rows(Usdr).Item("VISIBLE") = ""
                End If

                If Not yRnReadOnly = Nothing Then
                    dsTask.Tables("TBLOMTASK").Rows(Usdr).Item("READONLY") = yRnReadOnly
                Else
                    dsTask.Tables("TBLOMTASK").Rows(Usdr).Item("READONLY") = ""
                End If

                If Not yRnRowHide = Nothing Then
                    dsTask.Tables("TBLOMTASK").Rows(Usdr).Item("ROWHIDE") = yRnRowHide
                Else
                    dsTask.Tables("TBLOMTASK").Rows(Usdr).Item("ROWHIDE") = ""
                End If

                If Not yRnClearCtl = Nothing Then
                    dsTask.Tables("TBLOMTASK").Rows(Usdr).Item("CLEARCTL") = yRnClearCtl
                Else
                    dsTask.Tables("TBLOMTASK").Rows(Usdr).Item("CLEARCTL") = ""
                End If

                ' A String that is Nothing compares equal to "", so both an omitted and an empty
                ' focus target store "".
                If Not FocusToCtlID = Nothing Then
                    dsTask.Tables("TBLOMTASK").Rows(Usdr).Item("FOCUSTOCTRL") = FocusToCtlID
                Else
                    dsTask.Tables("TBLOMTASK").Rows(Usdr).Item("FOCUSTOCTRL") = ""
                End If

            Catch
                Throw
            End Try
        End Function

        ''' <summary>
        ''' Takes the next value for a purpose and branch, then passes it to SetNextValue. If that
        ''' call reports Changed other than "0", its Value is returned instead. An empty result,
        ''' with no table or no row, exits and returns Nothing.
        ''' </summary>
        Private Function FnSetAutoNum(ByVal strUnqID As String, ByVal strPurpose As String, ByVal strBrID As String)

            Try
                Dim dsCr As New DataSet
                Dim dsUpd As New DataSet
                Dim strCtrlNo As String
                With objseq
                    dsCr = objTDll.FnXMLToDS(.GetNextValue(strUnqID, strPurpose, strBrID), "")
                    If dsCr.Tables.Count > 0 Then
                        If dsCr.Tables(0).Rows.Count > 0 Then
                            strCtrlNo = dsCr.Tables(0).Rows(0).Item("Value")
                            dsUpd = objTDll.FnXMLToDS(.SetNextValue(strUnqID, strCtrlNo, strPurpose, "", strBrID), "")
                            If dsUpd.Tables(0).Rows(0).Item("Changed") <> "0" Then
                                strCtrlNo = dsUpd.Tables(0).Rows(0).Item("Value")
                            End If
                            Return strCtrlNo
                        Else
                            Exit Function
                        End If
                    Else
                        Exit Function
                    End If

                End With

            Catch
                Throw
            Finally

            End Try

        End Function
        ''' <summary>
        ''' Like FnSetAutoNum but without SetNextValue, and it uses the StrBrId field as the
        ''' location. A result with no rows returns Nothing, and a result with no table raises an
        ''' index error that is rethrown.
        ''' </summary>
        Private Function FnGetAutoNum(ByVal strUnqID As String, ByVal strPurpose As String)

            Try
                Dim dsCr As New DataSet
                Dim dsUpd As New DataSet
                Dim strCtrlNo As String
                With objseq
                    dsCr = objTDll.FnXMLToDS(.GetNextValue(strUnqID, strPurpose, StrBrId), "")
                    If dsCr.Tables(0).Rows.Count > 0 Then
                        strCtrlNo = dsCr.Tables(0).Rows(0).Item("Value")
                        Return strCtrlNo
                    Else
                        Exit Function
                    End If
                End With
            Catch
                Throw
            Finally

            End Try

        End Function

        ''' <summary>
        ''' Stamps audit and approval columns on the ITEMDET table of the given XML and returns it
        ''' in attribute format. NC/GC marks the row auto-approved when FnChkApprv returns "0" and
        ''' pending otherwise. MC stamps modifier and date. A always marks approved but sets
        ''' approver and date only on "0". Every operation gets CRTDBY and CRTDDT.
        ''' </summary>
        Private Function FnAssignAddsToDS(ByVal Purp As String, ByVal KeyFldID As String, ByVal SubID As String, ByVal strAddsXml As String, ByVal AccessdDt As String, ByVal AccessdBy As String, ByVal Oprtn As String) As String
            Dim inti As Integer
            Dim strAthid As String
            Try
                Dim DsAdds As New DataSet
                Dim StrUnAuthRet() As String
                Dim stradd As String
                '// This Datatable tblHistory1 is for storing the information in which table where the data are
                '// changing steadily
                Dim tblHistory1 As New DataTable
                StrUnAuthRet = New String(2) {}

                DsAdds = objTDll.FnXMLToDS(strAddsXml, "")
                If Oprtn = "NC" Or Oprtn = "GC" Then

                    StrUnAuthRet = objuna.FnChkApprv(strUnqID, StrMnuId)
                    If StrUnAuthRet(0) = "0" Then
                        FnAssignToDS(DsAdds, "LSTAPPRVDBY", "Auto", "ITEMDET")
                        FnAssignToDS(DsAdds, "LSTAPPRVDDT", AccessdDt, "ITEMDET")
                        FnAssignToDS(DsAdds, "APPROVE", "Y", "ITEMDET")
                        FnAssignToDS(DsAdds, "REJECT", "N", "ITEMDET")
                        FnAssignToDS(DsAdds, "SENDTOEDIT", "N", "ITEMDET")
                    Else
                        FnAssignToDS(DsAdds, "LSTAPPRVDBY", "", "ITEMDET")
                        FnAssignToDS(DsAdds, "LSTAPPRVDDT", "", "ITEMDET")
                        FnAssignToDS(DsAdds, "APPROVE", "N", "ITEMDET")
                        FnAssignToDS(DsAdds, "REJECT", "", "ITEMDET")
                        FnAssignToDS(DsAdds, "SENDTOEDIT", "Y", "ITEMDET")
                    End If

                    FnAssignToDS(DsAdds, "PURPOSE", Purp, "ITEMDET")
                    FnAssignToDS(DsAdds, "ID", KeyFldID, "ITEMDET")
                    FnAssignToDS(DsAdds, "SUBID", SubID, "ITEMDET")


                    'If other than history update then do the below operation for modify

                ElseIf Oprtn = "MC" Then

                    FnAssignToDS(DsAdds, "LSTMODBY", AccessdBy, "ITEMDET")
                    FnAssignToDS(DsAdds, "LSTMODDT", AccessdDt, "ITEMDET")

                    'If other than history update then do the below operation for authorization

                ElseIf Oprtn = "A" Then
                    StrUnAuthRet = objuna.FnChkApprv(strUnqID, StrMnuId)
                    If StrUnAuthRet(0) = "0" Then

                        FnAssignToDS(DsAdds, "LSTAPPRVDBY", "Auto", "ITEMDET")
                        FnAssignToDS(DsAdds, "LSTAPPRVDDT", AccessdDt, "ITEMDET")
                        FnAssignToDS(DsAdds, "APPROVE", "Y", "ITEMDET")
                        FnAssignToDS(DsAdds, "REJECT", "N", "ITEMDET")
                        FnAssignToDS(DsAdds, "SENDTOEDIT", "N", "ITEMDET")
                    Else

                        FnAssignToDS(DsAdds, "APPROVE", "Y", "ITEMDET")
                        FnAssignToDS(DsAdds, "REJECT", "N", "ITEMDET")
                        FnAssignToDS(DsAdds, "SENDTOEDIT", "N", "ITEMDET")
                    End If
                    FnAssignToDS(DsAdds, "PURPOSE", Purp, "ITEMDET")
                    FnAssignToDS(DsAdds, "ID", KeyFldID, "ITEMDET")
                    FnAssignToDS(DsAdds, "SUBID", SubID, "ITEMDET")
                End If
                FnAssignToDS(DsAdds, "CRTDBY", AccessdBy, "ITEMDET")
                FnAssignToDS(DsAdds, "CRTDDT", AccessdDt, "ITEMDET")
                stradd = objTDll.FnXMLInAttrFrmt(DsAdds)
                Return stradd

            Catch
                Throw
            End Try

        End Function
        ''' <summary>
        ''' When the column is missing it is added as a string and every row receives ItmVal. An
        ''' empty ItmVal writes nothing, so a new column keeps DBNull in every row.
        ''' </summary>
        Private Function FnAssignToDS(ByRef DSet As DataSet, ByVal ItmName As String, ByVal ItmVal As String, Optional ByVal TblNumber As String = "0")
            Dim intRow As Integer
            Try

                If Not DSet.Tables(TblNumber).Columns.Contains(ItmName) Then
                    DSet.Tables(TblNumber).Columns.Add(ItmName, System.Type.GetType("System.String"))
                    For intRow = 0 To DSet.Tables(TblNumber).Rows.Count - 1
                        'Check VALUE Col Contains Vlaue 
                        'if contains value, Do Nothing
                        'else add the value
                        If Not ItmVal = "" Then
                            DSet.Tables(TblNumber).Rows(intRow).Item(ItmName) = ItmVal.ToString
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
        ''' Adds the column and sets row 0 of the first table. DataColumnCollection.Add throws if
        ''' the column already exists, and an empty table has no row 0, so both must hold before
        ''' calling.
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
        ''' Adds the column only if no column already has that exact name, then writes the value
        ''' into every row, replacing existing values. Example: three rows with "Y" all become "Y",
        ''' while an empty value leaves all rows unchanged.
        ''' </summary>
        Private Function FnAssignToDSApp(ByRef DSet As DataSet, ByVal strItmName As String, ByVal strItmVal As String, Optional ByVal StrTblNum As String = "0")
            Dim blnCheck As Boolean = False
            Try
                Dim inti As Integer
                For inti = 0 To DSet.Tables(StrTblNum).Columns.Count - 1
                    If DSet.Tables(StrTblNum).Columns(inti).ColumnName = strItmName Then
                        blnCheck = True
                        Exit For
                    End If
                Next inti
                If Not blnCheck Then
                    DSet.Tables(StrTblNum).Columns.Add(strItmName, System.Type.GetType("System.String"))
                End If
                For inti = 0 To DSet.Tables(StrTblNum).Rows.Count - 1
                    'Check VALUE Col Contains Vlaue 
                    'if contains value, Do Nothing
                    'else add the value
                    If Not strItmVal = "" Then
                        DSet.Tables(StrTblNum).Rows(inti).Item(strItmName) = strItmVal.ToString
                    End If
                Next
            Catch
                Throw
            Finally
            End Try

        End Function
    End Class

End Namespace
