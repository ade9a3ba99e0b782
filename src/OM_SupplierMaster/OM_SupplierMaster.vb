' Handles server-side requests for a supplier master screen. Each entry point unpacks the request
' XML into the shared entity-variable array and screen DataSets, routes on the operation tag to
' supplier data-access calls and the unauthorised-record queue, and returns a string array holding
' a status in slot 0 and the rebuilt screen XML with appended messages in slot 1. FnAssgnEvToStr,
' or FnDeleteFrmDB's own copy of its reads, must run first, because it sets strUnqID, strconn,
' strOPRTN and strlang. strUnqID then keys the connection and transaction that objtxn creates,
' commits, rolls back and closes. Task helpers fill TBLOMTASK rows that drive client control
' states, and the sequence wrappers supply auto numbers. All working values live in instance
' fields, so whatever one call leaves behind is still present in the next call on the same
' instance.
Namespace OM_SupplierMaster
''' <summary>
''' Most members of this class are instance fields that hold a single request's values. A method
''' that reads a field without setting it first sees whatever an earlier call on the same instance
''' left there.
''' </summary>
Public Class OM_SupplierMaster
    Dim objBbkConfig As New WELNONOFRW.FRW.CBS_Config.CBS_Config

    Dim objBL As New WELNONO.INTACCTS.BL.BL_AcctTransaction

    Dim objdraft As New WELNONOFRW.FRW.TTDraft.DAL_Draft
    Dim objDAL As New WELNONO.DAL_INTACCTS.OM_SupplierMaster

    Dim ObjWELNONO As New WELNONO.DAL_WELNONO.clsWELNONO
    ''' <summary>
    ''' objTDll, objTheDll and objTTDepr are separate StrManip instances. They are used the same way
    ''' throughout: for DataSet/XML conversion and for reading message text from resources.
    ''' </summary>
    Dim objTDll As New WELNONOFRW.FRW.TTDeveloper.StrManip
    Dim objTheDll As New WELNONOFRW.FRW.TTDeveloper.StrManip
    Dim objWELNONOGEN As New WELNONO.WELNONOGEN.clsWELNONOGEN
    Dim objXMLMsg As New WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage
    ''' <summary>
    ''' Holds connections and transactions keyed by string. The create, begin, commit, rollback and
    ''' close calls for one request must all pass the same strUnqID, or they address a different
    ''' connection.
    ''' </summary>
    Dim objtxn As New TTDataAccess.FRW.TTDataAccess.DAComCon
    ''' <summary>
    ''' Filled by FuncGetXMLString from each request. It is read through FnRtnEntColValue with
    ''' "ev..." keys, and it is written back into the reply by FuncSetXMLString, so any change made
    ''' to it, such as evTaskName, reaches the client.
    ''' </summary>
    Dim ColnEntVar() As Collection
    Dim objsys As New WELNONO.DAL_WELNONO.clsWELNONO
    ''' <summary>
    ''' Sequence creator shared by FnSeqNoGen, FnSetAutoNum and FnGetAutoNum. Each call passes
    ''' strUnqID so that it runs on the request's connection.
    ''' </summary>
    Dim objseq As New WELNONOFRW.FRW.TTSeqCreator.DAComCon_SeqCreator
    ''' <summary>
    ''' objuna and objUnAuth are two separate instances of the same unauthorised-queue class. The
    ''' modify branch of FnSetToDB uses both of them in one request.
    ''' </summary>
    Dim objuna As New WELNONOFRW.FRW.TTUnAuthorized.TTUnAuthorized
    Dim objBSGen As New WELNONO.WELNONOGEN.clsWELNONOGEN
    Dim objadd As New DAL_TransactionEnquiry
    Dim objBSyGen As New WELNONO.WELNONOGEN.clsWELNONOGEN
    Dim objUnAuth As New WELNONOFRW.FRW.TTUnAuthorized.TTUnAuthorized
    Dim objBConfg As New WELNONOFRW.FRW.CBS_Config.CBS_Config
    Dim objTTDepr As New WELNONOFRW.FRW.TTDeveloper.StrManip

    ''' <summary>
    ''' _ScrXmlSchema is passed to every FuncGetXMLString call, so the caller must set it through
    ''' ScrXmlSchema before using any entry point.
    ''' </summary>
    Dim _ParentMnuId As String, _ScrXmlSchema As String, _ParentXML As String
    Dim strScrChangXML As String
    Dim _ScrXmlCaption As String, _ParentScrId As String
    Dim strCrtdBy As String, StrMnuId As String, strerrmsg1 As String, SelectedItems As String
    Dim StrChrgId As String, strapprove As String, strPKID As String, StrBrId As String, strSlNo As String
    Dim strchecksum As String, StrCommitFld As String, stradd As String
    Dim strCrtdDtTime As String, strerrmsg As String, strlang As String, strTblName As String
    Dim strOPRTN As String, strUnqID As String, strScrMnVal As String, strMsgID As String, StrFldNm As String
    Dim StrtblNm As String, mode As String, strconn As String
    Dim strPrdId As String, StrDispFld As String, strSellerCode As String
    Dim StrMsgParam As String, strscreenxml As String, StrOprBrId As String, strtxnflag As String, strScrID As String

    Dim tranmode1 As Boolean
    Dim tranmode2 As Boolean
    ''' <summary>
    ''' dsRtn is the screen DataSet parsed from the request. Code reads row 0 of TBLCONTROL and
    ''' TBLCONTROLDEF from it, writes fetched values into it, and serialises it into every reply.
    ''' </summary>
    Dim dsRtn As New DataSet, dsBy As New DataSet, ds As New DataSet
    Dim DsSel As New DataSet, dss As New DataSet, dsdraft As New DataSet
    Dim dsChrgTmp As New DataSet
    Dim dsnew As New DataSet, DsObj As New DataSet, dsAddRef As New DataSet
    Dim dsAdd As New DataSet, dsDesc As New DataSet, dssnew As New DataSet, dssupd As New DataSet
    Dim dsreturn As New DataSet
    Dim DRW As DataRow
    Dim dradd As DataRow

    ''' <summary>
    ''' Each Dim(2) array has slots 0 to 2. Only slots 0 and 1 are used: status and XML. FnSetToDB
    ''' and FnFetchFrmDB write the StrRet field rather than a local, so any slot they do not set in
    ''' a call keeps its earlier value.
    ''' </summary>
    Dim StrRet(2) As String, StrUnRet(2) As String, StrAddRet(2) As String, StrRetLcl(2) As String
    Dim strChargeID(2) As String, Ret(2) As String, RetDesc(2) As String
    ''' <summary>
    ''' strLclRet is the shared receiver for data-access and queue results. Several paths return it
    ''' directly, so its slot 0 becomes the status the caller sees.
    ''' </summary>
    Dim strLclRet(2) As String, strAppRet(2) As String, StrSelChkLstItems() As String
    ''' <summary>
    ''' inti is never assigned in this class, so it stays 0. FnAssignToDS therefore writes existing
    ''' columns on row 0 only.
    ''' </summary>
    Dim inti, IntVald As Integer
    Dim strScrMVal As String, stropbrid As String

    ''' <summary>
    ''' Builds the first response for the screen: it parses the request, stamps the operating branch
    ''' into the control row, and returns status "-1" with the screen XML. Exceptions are rethrown
    ''' unchanged.
    ''' </summary>
    Public Function FnInitPage(ByVal strXml As String, Optional ByVal AllowOverride As Boolean = False) As String()

        Dim DsErrParam As New DataSet
        Dim StrRet(2) As String

        Try


            ' DsErrParam only receives the request parse done inside FnAssgnEvToStr. The reply is
            ' built from dsRtn, which is parsed again below.
            DsErrParam.DataSetName = "DETAIL"
            Call FnAssgnEvToStr(strXml, ColnEntVar, DsErrParam)

            objXMLMsg.FuncGetXMLString(strXml, ColnEntVar, dsRtn, strerrmsg, _ScrXmlSchema)

            ' Requires TBLCONTROL to have a row 0 with an OprBrID column. The branch is taken from
            ' the evBrId entity variable, so the client sees the branch it sent.
            dsRtn.Tables("TBLCONTROL").Rows(0).Item("OprBrID") = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evBrId")


            StrRet(0) = "-1"
            StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg)

            Return StrRet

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
    ''' FnSetToDB overwrites _ParentMnuId with the evScrId entity value, so a value set through this
    ''' property does not survive a save.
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
    ''' Parses the request into ColnEntVar and dsEnt, then copies the connection string and the
    ''' user, menu, timestamp, language, operation, branch and screen entity values into fields. The
    ''' ColnEntVar field is written directly rather than through Coln, and callers pass ColnEntVar
    ''' so both refer to the same array.
    ''' </summary>
    Private Function FnAssgnEvToStr(ByVal strXML As String, ByRef Coln() As Collection, ByRef dsEnt As DataSet)

        Try

            objXMLMsg.FuncGetXMLString(strXML, ColnEntVar, dsEnt, strerrmsg, _ScrXmlSchema)
            ' strconn comes from configuration, not from the request. Every later
            ' FuncCreateConnection call depends on this line having run.
            strconn = objBbkConfig.GetCnStr
            StrMnuId = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evMnuId")
            strCrtdBy = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evUsrId")
            strCrtdDtTime = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evDateTime")
            strlang = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evUsrBrwLang")
            strOPRTN = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evOprtnTag")
            StrOprBrId = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evBrId")
            strScrID = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evScrId")

            ' The connection key joins user, menu and timestamp, then drops spaces. For example,
            ' user "ADM", menu "SUP1" and time "10 30 15" give "ADMSUP1103015". Two requests with
            ' equal values for all three would share a key.
            strUnqID = strCrtdBy & StrMnuId & strCrtdDtTime
            strUnqID = Replace(strUnqID, " ", "")

        Catch ex As Exception
            Throw
        End Try

    End Function


    ''' <summary>
    ''' Persists the supplier according to strOPRTN. NC and GC insert, MC modifies and re-queues for
    ''' authorisation, A approves, and R rejects. Each branch commits or rolls back itself, and the
    ''' Finally block then closes out the connection. AllowOverride is not read here.
    ''' </summary>
    Public Function FnSetToDB(ByVal strXml As String, ByVal AllowOverride As String) As String()
        Dim strprdIdstd As String
        Dim dsChrg As New DataSet
        Dim dsTrnType As New DataSet
        Dim StrRetArr(2) As String
        Dim StrAcct As String
        Dim dsSupp As New DataSet
        Dim dsSave As New DataSet
        Dim SchemeMsg As String
        Dim intTenure As Integer
        Dim UpRate As String
        Dim strJoint As String
        Dim strSaveFlg As String = "0"
        Try
            ' Set before any work so that the Finally block treats a normal exit as commit. Only
            ' the Catch block changes it.
            StrCommitFld = "-1"
            ' Must precede FuncCreateConnection, because strUnqID, strconn and strOPRTN all come
            ' from this call.
            FnAssgnEvToStr(strXml, ColnEntVar, ds)
            objXMLMsg.FuncGetXMLString(strXml, ColnEntVar, dsRtn, strerrmsg, _ScrXmlSchema)
            ' Requires TBLCONTROLDEF with a row 0 that has an HDU_PK_ID column. Any missing table,
            ' row or column throws, and the exception goes through Catch and the rollback path.
            strPKID = dsRtn.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID")
            ' strScrMnVal, the supplier code from the first table, is the record key passed to
            ' every queue and data-access call below.
            strScrMnVal = dsRtn.Tables(0).Rows(0).Item("SupplierCode")
            Dim strPhoneNo As String = dsRtn.Tables("TBLCONTROL").Rows(0).Item("SupplierCode")
            strTblName = dsRtn.Tables(0).TableName
            StrDispFld = dsRtn.Tables("TBLCONTROL").Rows(0).Item("SupplierCode")
            Dim strCode As String = dsRtn.Tables("TBLCONTROL").Rows(0).Item("SupplierCode")
            ' _ParentMnuId takes the screen id. The queue branches below therefore run whenever
            ' evScrId is non-empty.
            _ParentMnuId = objBSyGen.FnRtnEntColValue(ColnEntVar, "evScrId")
            Dim strPrdCode As String = dsRtn.Tables(0).Rows(0).Item("SupplierCode")

            Dim strBusDate As String = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBusnsDt")
            Dim StrUsrId As String = objBSyGen.FnRtnEntColValue(ColnEntVar, "evUsrId")
            strCrtdBy = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evUsrId")
            ' Opens the connection under strUnqID. FuncBeginTransaction is called only in the
            ' new/copy branch.
            tranmode1 = objtxn.FuncCreateConnection(strUnqID, strconn)


            ' Covers both creating a new supplier and creating one from a copy. Both go through
            ' the same insert call.
            If strOPRTN = "NC" Or strOPRTN = "GC" Then 'NC - New ; GC - Copy 


                tranmode2 = objtxn.FuncBeginTransaction(strUnqID, TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.ReadCommitted)

                ' The whole screen DataSet is serialised once and reused, so the queue entry and
                ' the insert receive identical XML.
                Dim strLineXml As String = objTDll.FnDSToXML(dsRtn)
                If _ParentMnuId <> "" Then
                    ' A queue entry under the parent menu is inserted only when the fetch returns
                    ' "0". Any other result skips the insert, and the insert's own result is not
                    ' checked.
                    Ret = objuna.FnFetchFrmUnAuth(strUnqID, _ParentMnuId, strScrMnVal, StrOprBrId)
                    If Ret(0) = "0" Then
                        Ret = objuna.FnInsertUnAuth(strUnqID, _ParentMnuId, strScrMnVal, StrOprBrId, StrDispFld, StrUsrId, strBusDate, strLineXml)
                    End If
                End If
                Dim strapproveFlg As String = "Y"
                ' For this insert, "-1" is treated as success: message P006 and commit. Any other
                ' value gives message E001 and a rollback.
                strLclRet = objDAL.FunINT_sSupplierMaster(strLineXml, strUnqID, strCode)
                If strLclRet(0) = "-1" Then
                    StrRet(0) = "-1"
                    ' FuncAppendMessage adds a coded message to strerrmsg. The text is read from
                    ' resources in the user's browser language, strlang.
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P006", "Process", objTDll.FNReadResource("P006", strlang, "MSG"))
                    objtxn.FuncCommitTransaction(strUnqID)
                Else
                    StrRet(0) = "0"
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "E001", "Error", objTDll.FNReadResource("E001", strlang, "MSG"))
                    objtxn.FuncRollbackTransaction(strUnqID)
                End If
            ElseIf strOPRTN = "MC" Then
                ' strModXML and strOldXML are both serialised from the same dsRtn, so they hold
                ' the same content.
                Dim strModXML As String = objTDll.FnDSToXML(dsRtn)
                Dim strOldXML As String = objTDll.FnDSToXML(dsRtn)
                Dim intCnt As String

                ' With a parent menu, existing queue rows for this menu and code are deleted
                ' first, and then the fetch decides where new entries go. For example, a fetch of
                ' "0" followed by a parent insert returning "-1" leaves two entries, one under
                ' _ParentMnuId and one under StrMnuId. A fetch result other than "0" inserts under
                ' StrMnuId only.
                If _ParentMnuId <> "" Then
                    strLclRet = objuna.FnDelUnAuthRecs(strUnqID, StrMnuId, strScrMnVal, strlang)

                    strLclRet = objUnAuth.FnFetchFrmUnAuth(strUnqID, _ParentMnuId, strScrMnVal, StrOprBrId)
                    If strLclRet(0) = "0" Then
                        strLclRet = objUnAuth.FnInsertUnAuth(strUnqID, _ParentMnuId, strScrMnVal, StrOprBrId, strPrdCode, strCrtdBy, strBusDate, strModXML)
                        If strLclRet(0) = "-1" Then
                            strLclRet = objUnAuth.FnInsertUnAuth(strUnqID, StrMnuId, strScrMnVal, StrOprBrId, strPrdCode, strCrtdBy, strBusDate, strModXML)
                            If strLclRet(0) <> "-1" Then
                                intCnt = "0"
                            End If
                        Else
                            intCnt = "0"
                        End If
                    Else
                        strLclRet = objUnAuth.FnInsertUnAuth(strUnqID, StrMnuId, strScrMnVal, StrOprBrId, strPrdCode, strCrtdBy, strBusDate, strModXML)
                        If strLclRet(0) <> "-1" Then
                            intCnt = "0"
                        End If
                    End If
                Else
                    ' With no parent menu, the modified record is queued only under this screen's
                    ' own menu id.
                    strLclRet = objUnAuth.FnInsertUnAuth(strUnqID, StrMnuId, strScrMnVal, StrOprBrId, strPrdCode, strCrtdBy, strBusDate, strModXML)
                    If strLclRet(0) <> "-1" Then
                        intCnt = "0"
                    End If
                End If
                ' Unlike the insert call, the update call's "-1" is treated as failure here. It
                ' sets status "0", adds message E001 and rolls back, while any other value commits
                ' with message P001.
                strLclRet = objDAL.FuncINS_sUPSupplierMaster(strOldXML, strUnqID, strCode)
                If strLclRet(0) = "-1" Then
                    StrRet(0) = "0"
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "E001", "Error", objTDll.FNReadResource("E001", strlang, "MSG"))
                    objtxn.FuncRollbackTransaction(strUnqID)
                Else
                    StrRet(0) = "-1"
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P001", "Process", objTDll.FNReadResource("P001", strlang, "MSG"))
                    objtxn.FuncCommitTransaction(strUnqID)
                End If
                ' The modify branch returns from here with StrRet. It never reaches the shared
                ' tail that returns strLclRet.
                StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg)
                Return StrRet
            ElseIf strOPRTN = "A" Then
                Dim strAppXml As String = objTDll.FnDSToXML(dsRtn)
                Dim objUnAuthLcl As New WELNONOFRW.FRW.TTUnAuthorized.TTUnAuthorized
                Dim dsret As New DataSet
                Dim objstrmanip As New WELNONOFRW.FRW.TTDeveloper.StrManip
                Dim StrErrCode As String
                Dim ArrStrRet() As String
                ' FnApprove decides whether the queued record may be approved. "1" proceeds to the
                ' master approval, and "2" to "5" map to the message codes below.
                ArrStrRet = objUnAuthLcl.FnApprove(strUnqID, StrMnuId, strScrMnVal, StrOprBrId, strCrtdBy, strBusDate)
                If ArrStrRet(0) = "1" Then
                    ' As with the update call, "-1" from ApproveSupplierMst is handled as failure:
                    ' message E001 and a rollback. Any other value clears the queue entries and
                    ' commits with message P003.
                    strLclRet = objDAL.ApproveSupplierMst(strUnqID, strScrMnVal, strAppXml)
                    If strLclRet(0) = "-1" Then
                        strLclRet(0) = "0"
                        strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "E001", "Error", objTDll.FNReadResource("E001", strlang, "MSG"))
                        objtxn.FuncRollbackTransaction(strUnqID)
                    ElseIf strLclRet(0) <> "-1" Then

                        strLclRet = objUnAuthLcl.FnDelUnAuthRecs(strUnqID, StrMnuId, strScrMnVal, strlang)
                        StrRet(0) = "-1"
                        strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P003", "Process", objTDll.FNReadResource("P003", strlang, "MSG"))
                        objtxn.FuncCommitTransaction(strUnqID)
                    End If
                ElseIf ArrStrRet(0) = "2" Then
                    StrErrCode = "P014"
                ElseIf ArrStrRet(0) = "3" Then
                    StrErrCode = "P007"
                ElseIf ArrStrRet(0) = "4" Then
                    StrErrCode = "V040"
                ElseIf ArrStrRet(0) = "5" Then
                    StrErrCode = "P008"
                End If
                ' An unassigned String is Nothing, and VB compares Nothing equal to "". So when
                ' FnApprove returns "1" or any unlisted value, no refusal message is appended.
                If StrErrCode <> "" Then
                    strLclRet(0) = "0"
                    ' The message text here is read through a local StrManip instance, not
                    ' objTDll, using the code chosen above.
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, StrErrCode, "Process", objstrmanip.FNReadResource(StrErrCode, strlang, "MSG"))
                End If
            End If
            ' R is tested in its own If after the chain. NC, GC and A fall past it and MC has
            ' already returned, so only "R" enters.
            If strOPRTN = "R" Then
                Dim strAppXml As String = objTDll.FnDSToXML(dsRtn)
                ' "-1" from FnRejectSupplierMst is the failure case, as for update and approve.
                ' Otherwise the queue entries for this menu and code are removed and the change is
                ' committed with message P004.
                strLclRet = objDAL.FnRejectSupplierMst(strUnqID, strScrMnVal, strAppXml)
                If strLclRet(0) = "-1" Then
                    ' StrRet(0) is -1 when it is rejected and 0 when not.
                    StrRet(0) = "0"
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "E001", "Error", objTDll.FNReadResource("E001", strlang, "MSG"))
                    objtxn.FuncRollbackTransaction(strUnqID)
                ElseIf strLclRet(0) <> "-1" Then
                    strLclRet = objuna.FnDelUnAuthRecs(strUnqID, StrMnuId, strScrMnVal, strlang)
                    StrRet(0) = "-1"
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P004", "Process", objTDll.FNReadResource("P004", strlang, "MSG"))
                    objtxn.FuncCommitTransaction(strUnqID)
                End If
                StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg)
                Return StrRet
            End If
            ' New, copy and approve fall through to here and return strLclRet. Their status slot
            ' is therefore the code of the last DAL or queue call (for approve, FnDelUnAuthRecs, or
            ' 0 when the approval is refused), not StrRet(0).
            strScrChangXML = objTDll.FnDSToXML(dsRtn)
            strLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg)
            Return strLclRet

        Catch ex As Exception
            ' Marking the flag "0" makes the Finally block roll back before the exception leaves
            ' the method. Throw rethrows with the stack trace intact.
            StrCommitFld = "0"
            Throw


        Finally

            ' StrCommitFld is set to -1 at the top and to 0 only by an exception, so this block
            ' takes the commit path after every operation, including after a branch's own commit
            ' or rollback, and the rollback path while an exception is being rethrown. The
            ' connection is closed in every case.
            If StrCommitFld = "-1" Then
                objtxn.FuncCommitTransaction(strUnqID)

            Else
                objtxn.FuncRollbackTransaction(strUnqID)
            End If
            objtxn.FuncCloseConnection(strUnqID)
        End Try

    End Function
    ''' <summary>
    ''' Reads the business date and the branch, product and account ids from the customer tables,
    ''' which must exist with at least one row. When strLclRet(0) is "0", strerrmsg is taken from
    ''' strLclRet(1). The strLclRet parameter is ByRef and shadows the field, so changes reach the
    ''' caller's array.
    ''' </summary>
    Public Function FnChkChildApproval(ByVal strUnqID As String, ByVal ds As DataSet, ByRef strLclRet() As String) As String()
        Dim DSErr As DataSet
        Dim IntCount As Integer
        Dim InIcnt As Integer
        Dim strAcctId As String
        Dim strBusDate As String, StrMsgText As String
        Dim StrRet(2) As String

        Try

            strBusDate = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evBusnsDt")

            StrBrId = ds.Tables("CUS_tCusMst").Rows(0).Item("BrID")
            strPrdId = ds.Tables("CUS_tShrAcctMst").Rows(0).Item("PrdID")
            strAcctId = ds.Tables("CUS_tShrAcctMst").Rows(0).Item("AcctID")

            If strLclRet(0) = "0" Then
                strerrmsg = strLclRet(1)
            End If
            DSErr = New DataSet
            ' For each row of the parsed error table, the ERRORNO resource text is filled with
            ' that row's VALUE parameters, appended to strerrmsg, and the combined message is
            ' written back to strLclRet(1).
            If StrRet(0) = "0" Then
                DSErr = objTDll.FnXMLToDS(StrRet(1))
                IntCount = DSErr.Tables(0).Rows.Count - 1
                For InIcnt = 0 To IntCount
                    strLclRet(0) = StrRet(0)
                    strerrmsg1 = objTDll.FNReadResource(DSErr.Tables(0).Rows(InIcnt).Item("ERRORNO"), strlang, "MSG")
                    StrMsgText = WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage.FnAssgnMsgParam(DSErr.Tables(0).Rows(InIcnt).Item("VALUE"), strerrmsg1)
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, DSErr.Tables(0).Rows(InIcnt).Item("ERRORNO"), "ERROR", StrMsgText)
                    strLclRet(1) = strerrmsg
                Next
            End If
        Catch ex As Exception
            Throw
        End Try


    End Function
    ''' <summary>
    ''' Loads the screen according to strOPRTN. M fetches an existing supplier for editing if the
    ''' modify check allows it, N pre-fills a new code, U reloads a queued unauthorised version, and
    ''' V views an existing supplier. Only a connection is opened, with no transaction, and the
    ''' Finally block closes it.
    ''' </summary>
    Public Function FnFetchFrmDB(ByVal strXml As String, Optional ByVal AllowOverride As Boolean = False) As String()
        Dim StrClrId As String
        Try

            FnAssgnEvToStr(strXml, ColnEntVar, ds)
            objXMLMsg.FuncGetXMLString(strXml, ColnEntVar, dsRtn, strerrmsg, _ScrXmlSchema)
            Dim strScrIDVal As String = dsRtn.Tables(0).Rows(0).Item("SupplierCode")
            strPKID = dsRtn.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID")
            strScrMnVal = dsRtn.Tables(0).Rows(0).Item("SupplierCode")
            ' strSlNo, the TBLCONTROL supplier code, is the value passed to the modify check,
            ' while strScrIDVal from the first table is used for the select.
            strSlNo = dsRtn.Tables("TBLCONTROL").Rows(0).Item("SupplierCode")
            Dim strID As String = dsRtn.Tables("TBLCONTROL").Rows(0).Item("SupplierCode")
            strTblName = dsRtn.Tables(0).TableName
            StrDispFld = dsRtn.Tables("TBLCONTROL").Rows(0).Item("SupplierCode")
            tranmode1 = objtxn.FuncCreateConnection(strUnqID, strconn)
            If strOPRTN = "M" Then
                objBL.ScrXmlSchema = _ScrXmlSchema

                ' Only "-1" from FnWhterFrModifyStatSuply lets the record be loaded for
                ' modification. Any other value returns status "0" with a validation message built
                ' from the en-US resource.
                Dim ArrIsTrue As String = objDAL.FnWhterFrModifyStatSuply(strUnqID, strSlNo)
                If ArrIsTrue = "-1" Then
                    ' On "-1" the select result is parsed, and row 0 of its table supplies
                    ' SupplierCode, SupplierName, Address and PhoneNo to the control row. The
                    ' lookup "table" matches "Table" because DataSet table names match
                    ' case-insensitively when only one table fits.
                    strLclRet = objDAL.FuncINT_sSelStationeryMaster(strUnqID, strScrIDVal, AllowOverride)
                    If strLclRet(0) = "-1" Then
                        Dim dsRet As New DataSet

                        dsAdd = New DataSet
                        dsAdd = objTDll.FnXMLToDS(strLclRet(1))
                        Dim drRow As DataRow
                        drRow = dsRtn.Tables("TBLCONTROL").Rows(0)

                        dsRtn.Tables("TBLCONTROL").Rows(0).Item("SupplierCode") = dsAdd.Tables("table").Rows(0).Item("SupplierCode")
                        dsRtn.Tables("TBLCONTROL").Rows(0).Item("SupplierName") = dsAdd.Tables("table").Rows(0).Item("SupplierName")
                        dsRtn.Tables("TBLCONTROL").Rows(0).Item("Address") = dsAdd.Tables("table").Rows(0).Item("Address")
                        dsRtn.Tables("TBLCONTROL").Rows(0).Item("PhoneNo") = dsAdd.Tables("table").Rows(0).Item("PhoneNo")
                        StrRet(0) = "-1"
                        drRow = Nothing

                    End If
                    ' The select status is remapped before returning. "0" becomes "1" with message
                    ' V017, and every other value becomes "-1". For example, a select returning
                    ' "2" comes back as "-1" with no fields copied.
                    If strLclRet(0) = "0" Then
                        strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "V017", "VALIDATION", objTDll.FNReadResource("V017", strlang, "MSG"))
                        strLclRet(0) = "1"
                        strLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg)
                        Return strLclRet
                    Else
                        strLclRet(0) = "-1"
                        strLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg)
                        Return strLclRet

                    End If

                Else
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "V194", "VALIDATION", objTTDepr.FNReadResource("V038", "en-US", "MSG"))
                    StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg)
                    StrRet(0) = "0"
                    Return StrRet
                End If

            ElseIf strOPRTN = "N" Then
                objBL.ScrXmlSchema = _ScrXmlSchema
                ' The new supplier code is a peek from FnGetAutoNum using purpose "SupplierCode"
                ' and the StrBrId field. FnAssgnEvToStr does not set StrBrId, so its value comes
                ' from an earlier call that did.
                dsRtn.Tables("TBLCONTROL").Rows(0).Item("SupplierCode") = FnGetAutoNum(strUnqID, "SupplierCode")
                StrRet(0) = "-1"
            ElseIf strOPRTN = "U" Then
                Dim strUnAuthPk As String = dsRtn.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID")
                ' The queue entry is looked up by the TBLCONTROLDEF primary-key value. Its result
                ' XML holds another XML document in the first cell of its first table.
                Dim StrArrUnAuth() = objUnAuth.FnGETUnAuth(strUnqID, strUnAuthPk)
                If StrArrUnAuth(0) = "-1" Then
                    ' The response is decoded twice. The outer parse yields a table whose first
                    ' cell is the stored screen XML, and the inner parse turns that into the new
                    ' dsRtn that is returned.
                    dsRtn = objTTDepr.FnXMLToDS(StrArrUnAuth(1))
                    dsRtn = objTTDepr.FnXMLToDS(dsRtn.Tables(0).Rows(0).Item(0))
                    StrRet(0) = "-1"
                Else
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "V017", "PROCESS", objTTDepr.FNReadResource("V017", strlang, "MSG"))
                    StrRet(0) = "0"
                End If
            ElseIf (strOPRTN = "V") Then
                Dim dsRet, dsMast As New DataSet
                Dim DsMNT1, DsMNT2 As New DataSet
                Dim dsT As New DataSet
                Dim strchk As String
                ' The inline notes give the meaning of FnIDCheckStatSuply's result: "-1" means the
                ' code exists, and "0" means it does not.
                strchk = objDAL.FnIDCheckStatSuply(strUnqID, strScrMnVal)
                '-1 Exists
                '0 does not Exists
                If strchk = "0" Then
                    strLclRet(0) = "0"
                End If
                If strchk = "-1" Then
                    ' The StrRet field is replaced by the select's result array. So on success its
                    ' slot 0 is already "-1" before the copy below.
                    StrRet = objDAL.FuncINT_sSelStationeryMaster(strUnqID, strScrIDVal, AllowOverride)
                    If StrRet(0) = "-1" Then
                        Dim dsRetLcl As New DataSet
                        Dim dsAddLcl As New DataSet
                        dsAddLcl = objTDll.FnXMLToDS(StrRet(1))
                        Dim dsRetVal As New DataSet
                        dsRetVal = objTDll.FnXMLToDS(StrRet(1))


                        ' Fields are copied only when the result has a Table with at least one
                        ' row. Otherwise dsRtn goes back unchanged with the select's status.
                        If dsAddLcl.Tables.Contains("Table") Then
                            If dsAddLcl.Tables("Table").Rows.Count > 0 Then
                                dsRtn.Tables("TBLCONTROL").Rows(0).Item("SupplierCode") = dsRetVal.Tables("table").Rows(0).Item("SupplierCode")
                                dsRtn.Tables("TBLCONTROL").Rows(0).Item("SupplierName") = dsRetVal.Tables("table").Rows(0).Item("SupplierName")
                                dsRtn.Tables("TBLCONTROL").Rows(0).Item("Address") = dsRetVal.Tables("table").Rows(0).Item("Address")
                                dsRtn.Tables("TBLCONTROL").Rows(0).Item("PhoneNo") = dsRetVal.Tables("table").Rows(0).Item("PhoneNo")
                                StrRet(0) = "-1"
                                If StrRetLcl(0) = "-1" Then
                                    dsRtn = objTDll.FnXMLToDS(StrRetLcl(1))
                                End If
                                StrRet(0) = "-1"
                            End If
                        Else
                        End If
                    End If
                Else
                    ' Reached whenever the existence check is not "-1". The caller gets status "0"
                    ' and message P019.
                    StrRet(0) = "0"
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P019", "PROCESS", objTDll.FNReadResource("P019", strlang, "MSG"))
                End If
            End If

            ' Sets evTaskName in the entity collection, so the value is serialised into the
            ' returned XML for the client.
            objWELNONOGEN.FnChngEntColValues(ColnEntVar, "evTaskName", "ChkLstBoxLoad")

            ' N, U and V all return through here, while M has already returned inside its branch.
            StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg)
            Return StrRet


        Catch ex As Exception
            Throw

        Finally
            objtxn.FuncCloseConnection(strUnqID)
        End Try
    End Function

    ''' <summary>
    ''' Deletes a supplier by the first table's SupplierCode and clears its queue entries,
    ''' committing or rolling back in the branches below. It reads the entity values itself instead
    ''' of calling FnAssgnEvToStr.
    ''' </summary>
    Public Function FnDeleteFrmDB(ByVal strXml As String, Optional ByVal AllowOverride As Boolean = False) As String()
        Dim StrRet(2) As String
        Dim strValue As String
        Dim strBusDate As String

        Try

            objXMLMsg.FuncGetXMLString(strXml, ColnEntVar, dsRtn, strerrmsg, _ScrXmlSchema)

            strScrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evScrId")
            Dim strUsrId As String = objBSyGen.FnRtnEntColValue(ColnEntVar, "evUsrId")
            strOPRTN = objBSyGen.FnRtnEntColValue(ColnEntVar, "evOprtnTag")
            StrMnuId = objBSyGen.FnRtnEntColValue(ColnEntVar, "evMnuId")
            ' The business date here comes from evLogDt, and the branch comes from both "evBrID"
            ' and "evBrId".
            strBusDate = objBSyGen.FnRtnEntColValue(ColnEntVar, "evLogDt")
            Dim strDateTime As String = objBSyGen.FnRtnEntColValue(ColnEntVar, "evDateTime")
            StrOprBrId = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBrID")
            strlang = objBSyGen.FnRtnEntColValue(ColnEntVar, "evUsrBrwLang")

            StrBrId = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBrId")

            ' Unlike FnAssgnEvToStr, this key is not stripped of spaces, so it can differ from the
            ' key another entry point builds from the same values.
            strUnqID = strUsrId & StrMnuId & strDateTime
            strconn = objBConfg.GetCnStr
            Dim blnTmode As Boolean = objtxn.FuncCreateConnection(strUnqID, strconn)

            Dim StrFldNm As String = "INT_tAcctMst"
            Dim strAcctID As String = dsRtn.Tables(0).Rows(0).Item("SupplierCode")
            Dim strscreenxml As String = Nothing
            ' The screen XML argument is passed as Nothing. The result array lands in the shared
            ' strLclRet field.
            strLclRet = objDAL.FnDeleteStatSuply(strUnqID, strAcctID, strscreenxml)

            ' A -1 from FnDeleteStatSuply is treated as failure: E001 and a rollback. Otherwise
            ' the queue entries for this menu and code are deleted and committed together with the
            ' master delete. StrRet(0) is -1 when it is deleted and 0 when not.
            If strLclRet(0) = "-1" Then
                StrRet(0) = "0"
                strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "E001", "Error", objTDll.FNReadResource("E001", strlang, "MSG"))
                objtxn.FuncRollbackTransaction(strUnqID)
            Else
                strLclRet = objuna.FnDelUnAuthRecs(strUnqID, StrMnuId, strAcctID, strlang)
                StrRet(0) = "-1"
                strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P002", "Process", objTDll.FNReadResource("P002", strlang, "MSG"))
                objtxn.FuncCommitTransaction(strUnqID)
            End If
            ' Slot 1 carries the screen XML together with whichever of E001 or P002 was appended.
            StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg)
            Return StrRet

        Catch ex As Exception
            Throw
        Finally
            objtxn.FuncCloseConnection(strUnqID)
        End Try
    End Function
    ''' <summary>
    ''' When the lookup result's slot 0 is "-1", its first row supplies BrName and SellerCode. DBrID
    ''' and DSellerCode are added to FAM_tMasterCreation if missing, and values are written to row 0
    ''' of LON_tInstEnt.
    ''' </summary>
    Private Function FnAssignDescrFlds(ByVal ds As DataSet)
        Dim dsret As New DataSet
        Dim StrRet() As String
        Try



        If StrRet(0) = "-1" Then
                dsret = objTheDll.FnXMLToDS(StrRet(1))
                If Not ds.Tables("FAM_tMasterCreation").Columns.Contains("DBrID") Then
                    ds.Tables("FAM_tMasterCreation").Columns.Add("DBrID")
                    ds.Tables("FAM_tMasterCreation").Columns.Add("DSellerCode")
                End If
                ds.Tables("LON_tInstEnt").Rows(0).Item("DBrID") = dsret.Tables(0).Rows(0).Item("BrName")
                ds.Tables("LON_tInstEnt").Rows(0).Item("DSellerCode") = dsret.Tables(0).Rows(0).Item("SellerCode")

        End If
        Catch ex As Exception
            Throw
        End Try
    End Function
    Public Function FnRtnListItem(ByVal strPurpose As String, ByVal strxml As String) As String

        Dim objCol As New Collection
        Dim objValColl As New Collection
        Dim objRdr As System.Data.IDataReader
        Dim dsLoadList As New DataSet
        Try
            Call FnAssgnEvToStr(strxml, ColnEntVar, ds)

            objtxn.FuncCreateConnection(strUnqID, strconn)


            If strPurpose = "LCharge" Then


                ' The fallback "Manual" is used when there is no row or the value is DBNull. When
                ' the PrdID column is absent, strPrdId keeps whatever an earlier call left in the
                ' field.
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

                objCol.Add("@P_PrdID")
                objValColl.Add(strPrdId)

            End If
            ' FuncInitComp is called before every list fetch. The result DataSet is kept in the
            ' DsObj field as well as returned as XML.
            ObjWELNONO.FuncInitComp()
            DsObj = ObjWELNONO.FnRtnListItem(strUnqID, strPurpose, objValColl, objCol)

            ' Assigning to the function name and then returning it yields the same string.
            FnRtnListItem = objTDll.FnDSToXML(DsObj)
            Return FnRtnListItem

        Catch ex As Exception
            Throw
        Finally
            objtxn.FuncCloseConnection(strUnqID)
        End Try

    End Function


    ''' <summary>
    ''' Fills purchase fields on the control row from the XML in strLclRet(1), as that shared field
    ''' stands on entry. In other words, it uses the result left by the last call that wrote it.
    ''' Slot 0 is forced to "-1" before the Try, and the same array is returned with the rebuilt
    ''' screen XML.
    ''' </summary>
    Public Function FnCallFrmUIEvent(ByVal xmlstr As String, ByVal ctrlname As String, ByVal Eventname As String, _
                                         Optional ByVal AllowOverride As Boolean = False) As Object

        Dim strBrCode, strAcctTp, strConst As String
        Dim dsChrgTmp As New DataSet, DsTmp As DataSet
        Dim StrRet(2) As String


        strLclRet(0) = "-1"

        Try

            Call FnAssgnEvToStr(xmlstr, ColnEntVar, ds)
            objXMLMsg.FuncGetXMLString(xmlstr, ColnEntVar, dsRtn, strerrmsg, _ScrXmlSchema)
            ' Requires TBLCONTROL to have a ScripName column. A missing column throws before the
            ' connection is opened.
            Dim strScripName As String = dsRtn.Tables("TBLCONTROL").Rows(0).Item("ScripName")
            tranmode1 = objtxn.FuncCreateConnection(strUnqID, strconn)

            DsTmp = objTDll.FnXMLToDS(strLclRet(1))
            ' Row 0 of the first parsed table supplies BuyDate, Quantity, TotalValue and
            ' MarketRate. These are copied into the screen columns BuyingDt, TotQuant, TotalAmt
            ' and MarketRate.
            dsRtn.Tables("TBLCONTROL").Rows(0).Item("BuyingDt") = DsTmp.Tables(0).Rows(0).Item("BuyDate")

            dsRtn.Tables("TBLCONTROL").Rows(0).Item("TotQuant") = DsTmp.Tables(0).Rows(0).Item("Quantity")
            dsRtn.Tables("TBLCONTROL").Rows(0).Item("TotalAmt") = DsTmp.Tables(0).Rows(0).Item("TotalValue")

            dsRtn.Tables("TBLCONTROL").Rows(0).Item("MarketRate") = DsTmp.Tables(0).Rows(0).Item("MarketRate")
            strLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg)
            Return strLclRet


        Catch ex As Exception
            Throw
        Finally
            objtxn.FuncCloseConnection(strUnqID)
        End Try

    End Function
    ''' <summary>
    ''' Appends one TBLOMTASK row per control in ds, which must already contain that table with its
    ''' columns. Modes "U" and "H" count as read-only. Each FnTaskGroup call passes flags in the
    ''' order enable, visible, read-only, row-hide, clear.
    ''' </summary>
    Public Function Fntask(ByVal ds As DataSet, Optional ByVal strmode As String = "", Optional ByVal strCons As String = "I") As DataSet
        Dim booldfrl, boolSave As Boolean
        Dim IntCnt, intTaskRow, intFntotrows As Integer
        Dim RowWork As System.Data.DataRow
        Dim strRowHide, strComboValue, strRowHideDf As String
        Try
            booldfrl = False
            If strmode = "U" Then
                strmode = "ReadOnly"
            End If
            If strmode = "H" Then
                strmode = "ReadOnly"
            End If

            ' For "AM", TXTConstCode and TXTPrdID get enable, visible and read-only flags all set
            ' to "y". These rows are written before the 17 rows below.
            If strmode = "AM" Then
                FnTaskGroup(ds, "TXTConstCode", "y", "y", "y", "n", "n", Nothing, True)
                FnTaskGroup(ds, "TXTPrdID", "y", "y", "y", "n", "n", Nothing, True)
            End If
            If Not strmode = "ReadOnly" Then ''Not ReadOnly
                ' When editable, strCons "I" gives y,y,n,n,n: enabled, shown and writable. Any
                ' other value gives n,n,n,y,n, which hides each row.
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
                ' When read-only, "I" gives n,y,y, so controls are shown but locked. Any other
                ' value gives n,n,y,y, which also hides the rows.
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
        Catch ex As Exception
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Rebuilds TBLOMTASK in ds, then appends control rows for member or non-member customers.
    ''' Removing the table throws if ds has no TBLOMTASK, so the table must exist on entry.
    ''' </summary>
    Public Function FntaskMember(ByVal ds As DataSet, Optional ByVal strCusType As String = "", Optional ByVal strmode As String = "") As DataSet
        Dim booldfrl, boolSave As Boolean
        Dim IntCnt, intTaskRow, intFntotrows As Integer
        Dim RowWork As System.Data.DataRow
        Dim strRowHide, strComboValue, strTaskMode As String
        Dim dc As DataColumnCollection
        Dim dr As DataRow
        Try
            booldfrl = False
            ds.Tables.Remove("TBLOMTASK")
            ds.Tables.Add("TBLOMTASK")

            ' One blank row is added before any control rows. FnTaskGroup with IsNewDataRow True
            ' always appends after the last row, so row 0 stays empty. For example, with 1 row,
            ' intRow becomes 1 and a second row is added for the first control.
            dr = ds.Tables("TBLOMTASK").NewRow()
            ds.Tables("TBLOMTASK").Rows.Add(dr)

            dc = ds.Tables("TBLOMTASK").Columns

            With dc
                .Add("CTLID", System.Type.GetType("System.String"))  '0
                .Add("ENABLE", System.Type.GetType("System.String"))
                .Add("VISIBLE", System.Type.GetType("System.String"))
                .Add("READONLY", System.Type.GetType("System.String"))
                .Add("ROWHIDE", System.Type.GetType("System.String"))
                .Add("CLEARCTL", System.Type.GetType("System.String"))
                .Add("FOCUSTOCTRL", System.Type.GetType("System.String"))   '6
            End With

            strTaskMode = ""
            ' "Mem" shows member details, "NonMem" hides them, and any other type adds no control
            ' rows at all, leaving only the blank row.
            If strCusType = "Mem" Then
                strTaskMode = "ShowMemDet"
            ElseIf strCusType = "NonMem" Then
                strTaskMode = "HideMemDet"
            Else
                strTaskMode = ""
            End If
            If strmode = "U" Then
                strmode = "ReadOnly"
            End If
            If strmode = "H" Then
                strmode = "ReadOnly"
            End If

            If strTaskMode = "ShowMemDet" Then
                If strmode = "ReadOnly" Then
                    FnTaskGroup(ds, "TXTAltID", "n", "y", "n", "n", "n", Nothing, True)
                    FnTaskGroup(ds, "TXTPrdID", "n", "y", "n", "n", "n", Nothing, True)
                    FnTaskGroup(ds, "LBLAcctID", "n", "y", "y", "n", "n", Nothing, True)
                    FnTaskGroup(ds, "CBOWhetherRepatriate", "n", "y", "y", "n", "n", Nothing, True)
                    FnTaskGroup(ds, "CBOAcctCyID", "n", "y", "n", "n", "n", Nothing, True)
                    FnTaskGroup(ds, "CKLChargeId", "n", "y", "n", "n", "n", Nothing, True)

                    ' Requires CUS_tShrAcctMst with a row 0 whose WhetherRepatriate value is
                    ' compared with "Yes". The repatriation fields are shown when it matches and
                    ' row-hidden otherwise.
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
                    ' In both modes LBLAcctID and CBOWhetherRepatriate carry read-only "y". The
                    ' mode only changes whether they are enabled.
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
            ElseIf strTaskMode = "HideMemDet" Then
                ' The non-member layout does not depend on mode. Each listed control is enabled
                ' but invisible with its row hidden.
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
#Region "Common Stuff"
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
    ''' Returns the next sequence value for a purpose, initialising the sequence on first use. Both
    ''' branches read the Value column of row 0 in the first table of the response XML.
    ''' </summary>
    Public Function FnSeqNoGen(ByVal strUnqID As String, ByVal Purpose As String, ByVal strlocation As String, Optional ByVal strPrefx As String = "", Optional ByVal strSuffx As String = "") As String
        With objseq
            Try
                Dim strResponse As String
                strResponse = .GetCurrentValue(strUnqID, Purpose)
                Dim strSeqNo As String
                ' An empty current value means the purpose has no sequence yet. It is initialised
                ' with the arguments 1, 1, and the next value is asked for with the prefix and
                ' suffix. Later calls pass strlocation instead and no prefix or suffix.
                If strResponse = "" Then
                    .InitializeSeqProperties(strUnqID, Purpose, 1, 1)
                    strSeqNo = .GetNextValue(strUnqID, Purpose, strPrefx, strSuffx)
                    Return (objTDll).FnXMLToDS(strSeqNo).Tables(0).Rows(0).Item("Value")
                Else
                    strSeqNo = .GetNextValue(strUnqID, Purpose, strlocation)
                    Return (objTDll).FnXMLToDS(strSeqNo).Tables(0).Rows(0).Item("Value")
                End If

            Catch ex As Exception
                Throw
            End Try
        End With

    End Function
#End Region

#Region "Task Functions"
    ''' <summary>
    ''' Writes one control's state flags into TBLOMTASK. IsNewDataRow False overwrites the last row,
    ''' while True appends a row and writes to it. Any flag left as Nothing is stored as "". Callers
    ''' read the result from dsTask.
    ''' </summary>
    Public Function FnTaskGroup(ByRef dsTask As DataSet, ByVal CtlID As String, Optional ByVal yRnEnable As Char = Nothing, _
     Optional ByVal yRnVisible As Char = Nothing, Optional ByVal yRnReadOnly As Char = Nothing, _
     Optional ByVal yRnRowHide As Char = Nothing, Optional ByVal yRnClearCtl As Char = Nothing, _
     Optional ByVal FocusToCtlID As String = Nothing, Optional ByVal IsNewDataRow As Boolean = False)

        Dim intRow As Integer
        Dim RowWork As System.Data.DataRow

        Try
            ' With IsNewDataRow False the table must already have a row. With zero rows intRow is
            ' -1 and the row access throws.
            intRow = dsTask.Tables("TBLOMTASK").Rows.Count - 1
            ' intRow becomes Rows.Count, so the size test below always succeeds and a new row is
            ' added. For example, with 0 rows a row is added and written at index 0.
            If IsNewDataRow Then
                intRow = intRow + 1
                If dsTask.Tables("TBLOMTASK").Rows.Count <= intRow Then
                    RowWork = dsTask.Tables("TBLOMTASK").NewRow()
                    dsTask.Tables("TBLOMTASK").Rows.Add(RowWork)
                End If
            End If

            dsTask.Tables("TBLOMTASK").Rows(intRow).Item("CTLID") = CtlID
            ' A Char that was not passed equals Nothing, the zero character, and stores "". So "y"
            ' or "n" is written as given, and the other four flags follow the same rule.
            If Not yRnEnable = Nothing Then
                dsTask.Tables("TBLOMTASK").Rows(intRow).Item("ENABLE") = yRnEnable
            Else
                dsTask.Tables("TBLOMTASK").Rows(intRow).Item("ENABLE") = ""
            End If

            If Not yRnVisible = Nothing Then
                dsTask.Tables("TBLOMTASK").Rows(intRow).Item("VISIBLE") = yRnVisible
            Else
                dsTask.Tables("TBLOMTASK").Rows(intRow).Item("VISIBLE") = ""
            End If

            If Not yRnReadOnly = Nothing Then
                dsTask.Tables("TBLOMTASK").Rows(intRow).Item("READONLY") = yRnReadOnly
            Else
                dsTask.Tables("TBLOMTASK").Rows(intRow).Item("READONLY") = ""
            End If

            If Not yRnRowHide = Nothing Then
                dsTask.Tables("TBLOMTASK").Rows(intRow).Item("ROWHIDE") = yRnRowHide
            Else
                dsTask.Tables("TBLOMTASK").Rows(intRow).Item("ROWHIDE") = ""
            End If

            If Not yRnClearCtl = Nothing Then
                dsTask.Tables("TBLOMTASK").Rows(intRow).Item("CLEARCTL") = yRnClearCtl
            Else
                dsTask.Tables("TBLOMTASK").Rows(intRow).Item("CLEARCTL") = ""
            End If

            ' For a String, Nothing and "" compare equal in VB, so both store an empty focus
            ' target.
            If Not FocusToCtlID = Nothing Then
                dsTask.Tables("TBLOMTASK").Rows(intRow).Item("FOCUSTOCTRL") = FocusToCtlID
            Else
                dsTask.Tables("TBLOMTASK").Rows(intRow).Item("FOCUSTOCTRL") = ""
            End If


        Catch ex As Exception
            Throw
        End Try

    End Function
#End Region
#Region "Private Subs/Functions"
    ''' <summary>
    ''' Module to  Set Auto generated numbers(Setter).This will set only the next value to database.
    ''' </summary>
    ''' <param name="strUnqID">Required. This will set as the Datasets unique identification number</param>
    ''' <param name="strPurpose">Required. Parameter passed to the function to identify the type of number to be generated</param>
    ''' <param name="strBranchID">Required. Branch ID to which the number is to be generated</param>
    Private Function FnSetAutoNum(ByVal strUnqID As String, ByVal strPurpose As String, ByVal strBranchID As String)

        ' Takes the next value for purpose and branch and writes it back through SetNextValue.
        ' When the response reports Changed other than "0", the value it returns replaces the
        ' first one. An empty response ends without a Return, so the function yields Nothing.
        Dim dsRet, dsSetRet As New DataSet
        Dim strSeqNum As String

        Try

            With objseq
                dsRet = objTDll.FnXMLToDS(.GetNextValue(strUnqID, strPurpose, strBranchID))
                If dsRet.Tables.Count > 0 Then
                    If dsRet.Tables(0).Rows.Count > 0 Then
                        strSeqNum = dsRet.Tables(0).Rows(0).Item("Value")
                        dsSetRet = objTDll.FnXMLToDS(.SetNextValue(strUnqID, strSeqNum, strPurpose, "", strBranchID))
                        ' Requires the SetNextValue response to have a first table with a row.
                        ' Only the Changed flag decides which value is returned.
                        If dsSetRet.Tables(0).Rows(0).Item("Changed") <> "0" Then
                            strSeqNum = dsSetRet.Tables(0).Rows(0).Item("Value")
                        End If
                        Return strSeqNum
                    End If
                End If
            End With

        Catch ex As Exception
            Throw
        End Try

    End Function

    ''' <summary>
    ''' Module to  Get Auto generated numbers(Getter).This will get the next value from the past.Won't set the value.
    ''' </summary>
    ''' <param name="strUnqID">Required. This will set as the Datasets unique identification number</param>
    ''' <param name="strPurpose">Required. Parameter passed to the function to identify the type of number to be generated</param>
    Private Function FnGetAutoNum(ByVal strUnqID As String, ByVal strPurpose As String)

        ' The response must contain a first table. With zero rows the function yields Nothing,
        ' which FnFetchFrmDB writes into SupplierCode.
        Dim dsGetRet, dsSetRet As New DataSet
        Dim strSeqNum As String

        Try
            With objseq
                ' The branch comes from the StrBrId field, not a parameter, so it is whatever
                ' value that field last received.
                dsGetRet = objTDll.FnXMLToDS(.GetNextValue(strUnqID, strPurpose, StrBrId))
                If dsGetRet.Tables(0).Rows.Count > 0 Then
                    strSeqNum = dsGetRet.Tables(0).Rows(0).Item("Value")
                    Return strSeqNum
                End If
            End With
        Catch ex As Exception
            Throw
        End Try

    End Function

    ''' <summary>
    ''' Stamps audit and approval columns into the ITEMDET table of the given XML and returns it in
    ''' attribute format. NC/GC and A consult FnChkApprv, MC records only the modifier, and every
    ''' path adds CRTDBY and CRTDDT.
    ''' </summary>
    Private Function FnAssignAddsToDS(ByVal Purp As String, ByVal KeyFldID As String, ByVal SubID As String, _
                                        ByVal strAddsXml As String, ByVal AccessdDt As String, _
                                        ByVal AccessdBy As String, ByVal Oprtn As String) As String


        Dim dsAddItm As New DataSet
        Dim intRow As Integer
        Dim strAddXml As String
        Dim RowWork As System.Data.DataRow
        Dim dtClrtns As New DataTable
        Dim strArrChkAppr(2) As String
        Try
            dsAddItm = (objTDll).FnXMLToDS(strAddsXml)

            'New Change
            If Oprtn = ("NC") Or Oprtn = ("GC") Then
                ' When FnChkApprv returns "0", the record is stamped as auto-approved. Otherwise
                ' it is left pending with SENDTOEDIT "Y".
                strArrChkAppr = objuna.FnChkApprv(strUnqID, StrMnuId)
                If strArrChkAppr(0) = "0" Then
                    Call FnAssignToDS(dsAddItm, "LSTAPPRVDBY", "Auto", "ITEMDET")
                    Call FnAssignToDS(dsAddItm, "LSTAPPRVDDT", AccessdDt, "ITEMDET")
                    Call FnAssignToDS(dsAddItm, "APPROVE", "Y", "ITEMDET")
                    Call FnAssignToDS(dsAddItm, "REJECT", "N", "ITEMDET")
                    Call FnAssignToDS(dsAddItm, "SENDTOEDIT", "N", "ITEMDET")
                Else
                    ' Empty values go through FnAssignToDS, which skips writing "". So these calls
                    ' only add the column when it is missing, leaving new cells null and existing
                    ' cells unchanged.
                    Call FnAssignToDS(dsAddItm, "LSTAPPRVDBY", "", "ITEMDET")
                    Call FnAssignToDS(dsAddItm, "LSTAPPRVDDT", "", "ITEMDET")
                    Call FnAssignToDS(dsAddItm, "APPROVE", "N", "ITEMDET")
                    Call FnAssignToDS(dsAddItm, "REJECT", "", "ITEMDET")
                    Call FnAssignToDS(dsAddItm, "SENDTOEDIT", "Y", "ITEMDET")
                End If
                Call FnAssignToDS(dsAddItm, "PURPOSE", Purp, "ITEMDET")
                Call FnAssignToDS(dsAddItm, "ID", KeyFldID, "ITEMDET")
                Call FnAssignToDS(dsAddItm, "SUBID", SubID, "ITEMDET")

                'Modify change
            ElseIf Oprtn = ("MC") Then
                Call FnAssignToDS(dsAddItm, "LSTMODBY", AccessdBy, "ITEMDET")
                Call FnAssignToDS(dsAddItm, "LSTMODDT", AccessdDt, "ITEMDET")

                'Approve
            ElseIf Oprtn = ("A") Then
                ' For approval, APPROVE "Y", REJECT "N" and SENDTOEDIT "N" are written either way.
                ' Only the "0" result also stamps LSTAPPRVDBY "Auto" and the date.
                strArrChkAppr = objuna.FnChkApprv(strUnqID, StrMnuId)
                If strArrChkAppr(0) = "0" Then
                    Call FnAssignToDS(dsAddItm, "LSTAPPRVDBY", "Auto", "ITEMDET")
                    Call FnAssignToDS(dsAddItm, "LSTAPPRVDDT", AccessdDt, "ITEMDET")
                    Call FnAssignToDS(dsAddItm, "APPROVE", "Y", "ITEMDET")
                    Call FnAssignToDS(dsAddItm, "REJECT", "N", "ITEMDET")
                    Call FnAssignToDS(dsAddItm, "SENDTOEDIT", "N", "ITEMDET")
                Else
                    Call FnAssignToDS(dsAddItm, "APPROVE", "Y", "ITEMDET")
                    Call FnAssignToDS(dsAddItm, "REJECT", "N", "ITEMDET")
                    Call FnAssignToDS(dsAddItm, "SENDTOEDIT", "N", "ITEMDET")
                End If
                Call FnAssignToDS(dsAddItm, "PURPOSE", Purp, "ITEMDET")
                Call FnAssignToDS(dsAddItm, "ID", KeyFldID, "ITEMDET")
                Call FnAssignToDS(dsAddItm, "SUBID", SubID, "ITEMDET")
            End If

            Call FnAssignToDS(dsAddItm, "CRTDBY", AccessdBy, "ITEMDET")
            Call FnAssignToDS(dsAddItm, "CRTDDT", AccessdDt, "ITEMDET")
            ' The stamped DataSet is serialised in attribute format, not with FnDSToXML.
            strAddXml = (objTDll).FnXMLInAttrFrmt(dsAddItm)

            Return strAddXml
        Catch ex As Exception
            Throw
        End Try

    End Function


    ''' <summary>
    ''' Writes ItmVal into column ItmName of the table named by TblNumber. A new column is filled on
    ''' every row, while an existing column is written on row inti only. For example, with 3 rows
    ''' and a new APPROVE column, all 3 rows get "Y". If APPROVE already exists, only row 0 does. An
    ''' empty ItmVal is never written.
    ''' </summary>
    Private Function FnAssignToDS(ByRef DSet As System.Data.DataSet, ByVal ItmName As String, _
                                     ByVal ItmVal As String, Optional ByVal TblNumber As String = "0")

        Dim IntCntr As Integer
        Dim dcAddCol As DataColumn
        Try

            ' TblNumber is a String, so the Tables indexer looks the table up by name, for example
            ' "ITEMDET".
            If DSet.Tables(TblNumber).Columns.Contains(ItmName) = False Then
                DSet.Tables(TblNumber).Columns.Add(ItmName, System.Type.GetType("System.String"))
                For IntCntr = 0 To DSet.Tables(TblNumber).Rows.Count - 1
                    If Not ItmVal = "" Then
                        DSet.Tables(TblNumber).Rows(IntCntr).Item(ItmName) = ItmVal.ToString()
                    End If
                Next
            Else
                If Not ItmVal = "" Then
                    DSet.Tables(TblNumber).Rows(inti).Item(ItmName) = ItmVal.ToString()
                End If

            End If
        Catch ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Adds ItmName to the first table and sets it on row 0. Columns.Add throws if the column
    ''' already exists, and row 0 must exist.
    ''' </summary>
    Private Function FnAssignToDSAdd(ByRef DSet As System.Data.DataSet, ByVal ItmName As String, _
                                   ByVal ItmVal As String)
        Dim IntCntr As Integer
        Dim dcAddCol As DataColumn
        Try

            DSet.Tables(0).Columns.Add(ItmName, System.Type.GetType("System.String"))
            DSet.Tables(0).Rows(0).Item(ItmName) = ItmVal.ToString()
        Catch ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Like FnAssignToDS, this adds the column if missing, but it then writes every row, whether
    ''' the column is new or not. A linear search over column names decides whether the column
    ''' exists, and an empty value leaves all rows untouched.
    ''' </summary>
    Private Function FnAssignToDSApp(ByRef DSet As System.Data.DataSet, ByVal strItmName As String, _
                                     ByVal strItmVal As String, Optional ByVal StrTblNum As String = "0")
        Dim IntCntr As Integer
        Dim BlnExists As Boolean = False
        Try
            For IntCntr = 0 To DSet.Tables(StrTblNum).Columns.Count - 1
                If DSet.Tables(StrTblNum).Columns(IntCntr).ColumnName = strItmName Then

                    BlnExists = True
                    Exit For
                End If
            Next
            If Not BlnExists Then
                DSet.Tables(StrTblNum).Columns.Add(strItmName, System.Type.GetType("System.String"))
            End If
            For IntCntr = 0 To DSet.Tables(StrTblNum).Rows.Count - 1
                If Not strItmVal = "" Then
                    DSet.Tables(StrTblNum).Rows(IntCntr).Item(strItmName) = strItmVal.ToString()
                End If
            Next
        Catch ex As Exception
            Throw
        End Try
        Return Nothing

    End Function
#End Region
End Class

End Namespace
