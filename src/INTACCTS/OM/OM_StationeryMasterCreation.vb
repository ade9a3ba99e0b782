Imports System.Xml
Imports System.Web
Imports WELNONO.DAL_WELNONO
Imports WELNONO.INTACCTS_DAL
Namespace INTACCTS.OM
    Partial Public Class OM_StationeryMasterCreation
        ''''''''''Declaring Variables'''''''''''
        Dim objBbkConfig As New WELNONOFRW.FRW.CBS_Config.CBS_Config
        ''' <summary>
        ''' In this class objBL only receives the ScrXmlSchema and ScrXmlCaption values. None of its
        ''' methods are called.
        ''' </summary>
        Dim objBL As New BL_StationeryMasterCreation
        ''' <summary>
        ''' Reads, inserts and updates the master rows through FnGetMasterDetails,
        ''' FnInsMasterDetails and FuncupdInsMasterDetails. Each call passes struniqueid, so it
        ''' works on the connection opened for that id.
        ''' </summary>
        Dim objdal As New DAL_StationeryMasterCreation
        Dim ObjWELNONO As New clsWELNONO
        ''' <summary>
        ''' objTDll and objthedll are two instances of the same helper type. Both convert DataSets
        ''' to and from XML and read message text from resources, and the methods use them
        ''' interchangeably.
        ''' </summary>
        Dim objTDll As New WELNONOFRW.FRW.TTDeveloper.StrManip
        Dim objthedll As New WELNONOFRW.FRW.TTDeveloper.StrManip
        Dim objdraft As New WELNONOFRW.FRW.TTDraft.DAL_Draft
        ''' <summary>
        ''' Handles the pending (unauthorised) record workflow. It checks whether approval is
        ''' needed, and inserts, fetches, updates, approves, rejects and deletes pending records,
        ''' always keyed by struniqueid plus a screen or menu id and a record key.
        ''' </summary>
        Dim objuna As New WELNONOFRW.FRW.TTUnAuthorized.TTUnAuthorized
        Dim objWELNONOGEN As New WELNONO.WELNONOGEN.clsWELNONOGEN
        ''' <summary>
        ''' Parses incoming screen XML into a DataSet plus ColnEntVar, and serialises them back
        ''' together with the messages gathered in strerrmsg.
        ''' </summary>
        Dim objXMLMsg As New WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage
        ''' <summary>
        ''' Creates, begins, commits, rolls back and closes connections and transactions by name.
        ''' The name is always struniqueid, so every call in one request addresses the same
        ''' connection.
        ''' </summary>
        Dim objtxn As New TTDataAccess.FRW.TTDataAccess.DAComCon
        ''' <summary>
        ''' A separate instance that only FnDeleteFrmDB uses, for its commit, rollback and close
        ''' calls.
        ''' </summary>
        Dim objDATxn As New TTDataAccess.FRW.TTDataAccess.DAComCon   '''Used for transaction Handling.
        ''' <summary>
        ''' Sequence source for FnGetAutoNum, FuncGenAcctID, FuncGenCode and FuncGenCodeChk.
        ''' GetNextValue and SetNextValue each return XML whose first table carries a Value column.
        ''' </summary>
        Dim objSeqGen As New WELNONOFRW.FRW.TTSeqCreator.DAComCon_SeqCreator

        ''' <summary>
        ''' Holds evOprtnTag. It selects the branch in FnSetToDB (NC, GC, MC, R, A) and in
        ''' FnDeleteFrmDB (D).
        ''' </summary>
        Dim mode As String
        ''' <summary>
        ''' Collects messages through FuncAppendMessage. Because it is a field, messages added by
        ''' FnReject or FnApprove are still present when FnSetToDB serialises ds afterwards.
        ''' </summary>
        Dim strerrmsg As String
        Private _ScrXmlSchema As String
        Private _ScrXmlCaption As String
        Dim strconn As String
        Dim passval As String
        ''' <summary>
        ''' Result arrays in this class use index 0 as the status, where "-1" means success and "0"
        ''' means failure, and index 1 for the XML payload or message.
        ''' </summary>
        Dim StrRet(2) As String
        Dim StrLRet(2) As String
        ''' <summary>
        ''' Shared between methods. FnReject and FnApprove write StrLclRet(0), and FnSetToDB reads
        ''' it afterwards to choose commit or rollback. Its value also carries over from one call on
        ''' this instance to the next.
        ''' </summary>
        Dim StrLclRet(2) As String
        Dim strScreen As String   '''Used for Screen (Form)
        Dim strCrtdBy As String   '''Used for logged user
        Dim strCrtdDt As String   '''Used for logged date
        ''' <summary>
        ''' Names the connection and transaction for one request. Example: menu "MN01", user "USR1"
        ''' and evDateTime "12 30" give "MN01USR11230" once spaces are removed.
        ''' </summary>
        Dim struniqueid As String   '''Used for passing the uniqueid
        Dim strMnuid As String
        ''' <summary>
        ''' The record key passed to the pending-record and status calls. It is the item Code in
        ''' FnSetToDB and the fetch paths, and "BrID|PrdID|AcctID" in FnDeleteFrmDB.
        ''' </summary>
        Dim strScrMnVal As String ''''Used for Linnerized Menu so as to get correct value.
        Dim strTblName As String
        Dim strlang As String
        Dim strtxnflag As String
        Dim strCrtdDtTm As String
        Dim strapprove As String
        Dim strPKID As String
        Dim strDispFields As String
        Dim strscreenxml As String
        Dim StrOprBrID As String
        Dim strbrid As String
        Dim strprdid As String
        Dim stracctid As String
        Dim OprBrID As String
        Dim strPrdtID(2) As String ' Code added for product type based on BRANCH
        Dim strMsgID As String ' Used to decide the message id
        Dim StringXml As String 'Used for passing Ds to XML
        Dim Ret(2) As String
        Private _ParentMnuId As String
        Private _ParentScrId As String
        Private _ParentXML As String
        ''' <summary>
        ''' tranmode1 and tranmode2 store the Boolean results of creating the connection and
        ''' beginning the transaction.
        ''' </summary>
        Dim tranmode1 As Boolean
        Dim tranmode2 As Boolean
        ''''Used for transaction level------
        Dim TxnFlag As Boolean = False

        Dim EFlag As Boolean
        Dim strXML As String
        Dim strretval As String
        Dim StrMsgParam As String '''Used for Passing Parameters (At the time of Message Displaying)

        '' Address variable declaration'
        Dim straddxml As String
        Dim dsAddRef As New DataSet
        Dim dsadd As New DataSet
        Dim dradd As DataRow  ' used for readign row of the dataset
        Dim stradd As String
        Dim count As Integer
        Dim i As Integer
        Dim j As Integer
        Dim StrAddRet(2) As String
        Dim StrCommitFld As String
        Dim dsAddUpd As New DataSet
        Dim objadd As New DAL_Address
        Dim dsby As New DataSet
        Dim ds1 As New DataSet
        Dim dss1 As New DataSet
        Dim dssupd As New DataSet
        Dim Dsparam As New DataSet
        Dim dsdraft As New DataSet
        Dim dss As New DataSet
        Dim dshdr As New DataSet
        Dim dssnew As New DataSet
        Dim ds As New DataSet
        Dim dsstat As New DataSet
        Dim dsreturn As New DataSet
        ''' <summary>
        ''' The H and V fetch tags copy DsSel as the detail dataset only when it holds at least one
        ''' table. With zero tables, H returns StrLclRet as it stands and V reports P019.
        ''' </summary>
        Dim DsSel As New DataSet
        Dim dsDesc As New DataSet
        Dim dsobj As New DataSet

        ''' <summary>
        ''' ColnEntVar carries the event column variables (evScrId, evUsrId, evBrId and others).
        ''' FuncGetXMLString fills it, FnRtnEntColValue reads it, and FnChngEntColValues changes it.
        ''' </summary>
        Dim colparam As Collection
        Dim ColnEntVar() As Collection

#Region "Initialisation Page"
        ''' <summary>
        ''' Parses the screen XML, writes the evBrID value into BrID on the first TBLCONTROL row,
        ''' and returns {"-1", re-serialised XML}. It opens no connection. TBLCONTROL must already
        ''' contain a row, or Rows(0) throws.
        ''' </summary>
        Public Function FnInitPage(ByVal strXml As String, Optional ByVal AllowOverride As Boolean = False) As String()

            Try
                Dim dsInit As New DataSet
                Dim StrRetTemp(2) As String
                dsInit.DataSetName = "DETAIL"
                ' The dataset is named DETAIL before parsing, so the XML produced from it later
                ' carries that root name.
                objXMLMsg.FuncGetXMLString(strXml, ColnEntVar, dsInit, strerrmsg, _ScrXmlSchema)
                dsInit.Tables("TBLCONTROL").Rows(0)("BrID") = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evBrID")
                ' StrOprBrID is a field, so this branch value remains on the instance for later
                ' calls.
                StrOprBrID = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evBrId")

                StrRetTemp(0) = "-1"
                StrRetTemp(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsInit, strerrmsg)

                Return StrRetTemp

            Catch ex As Exception
                Throw
            End Try

        End Function
#End Region

#Region "SET DATA TO DataBase"
        ''' <summary>
        ''' Saves the screen through one connection named struniqueid. NC/GC inserts the master data
        ''' plus a pending record. MC updates directly or through the pending store, depending on
        ''' FnChkApprv. R and A delegate to FnReject and FnApprove, which report through StrLclRet
        ''' and strerrmsg. The NC/GC success and failure paths, and the MC path, return early. Every
        ''' other path reaches the shared commit-or-rollback step. Finally closes the connection on
        ''' every exit, including rethrown exceptions.
        ''' </summary>
        Public Function FnSetToDB(ByVal strXml As String, ByVal allowoverride As String) As String()        '' FNSETTODB
            Try
                ' Fills the ds field and ColnEntVar. FnReject and FnApprove later read the Code
                ' from this same ds.
                objXMLMsg.FuncGetXMLString(strXml, ColnEntVar, ds, strerrmsg, _ScrXmlSchema)   ''fncgetxmlstring... is used for instantiating variables against eventcolumnvariables.

                strScreen = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evScrId")
                strCrtdBy = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evUsrId")
                strCrtdDt = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evLogDt")
                strMnuid = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evMnuId")
                ' TBLCONTROLDEF must contain a row with HDU_PK_ID, or indexing throws before any
                ' connection is opened.
                strPKID = ds.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID")
                strlang = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evUsrBrwLang")
                StrOprBrID = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evBrId")
                mode = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evOprtnTag")
                strDispFields = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evBrId")

                strCrtdDtTm = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evDateTime")
                ' Built from the menu id, the user id and evDateTime. Two requests share a
                ' connection name only when all three match.
                struniqueid = strMnuid + strCrtdBy + strCrtdDtTm     ''Used for uniqueid for mulitiuser.
                struniqueid = Replace(struniqueid, " ", "")
                passval = objTDll.FnDSToXML(ds)    ''Called for dataset (DS) to XML conversion.
                Dim strcode, strname As String

                strcode = CStr(ds.Tables("TBLCONTROL").Rows(0)("Code"))
                strname = CStr(ds.Tables("TBLCONTROL").Rows(0)("NameOfItem"))

                OprBrID = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evBrID")
                ' The item Code doubles as the record key for the pending-record calls in this
                ' method.
                strScrMnVal = ds.Tables("TBLCONTROL").Rows(0)("Code")    ''Used for logged screen menuvalue (For Database Lock tAccessedData).
                passval = objTDll.FnDSToXML(ds)

                strconn = objBbkConfig.GetCnStr   ''''Used for getting connection string from Setting.cs.
                ' Registers the connection under struniqueid. Every later objtxn call passes the
                ' same id.
                tranmode1 = objtxn.FuncCreateConnection(struniqueid, strconn) '''''Used for connection opens for multiuser.

                ' Inserts the master data and a pending record in one Level1 transaction. The
                ' commit happens only when both calls return "-1".
                If mode = "NC" Or mode = "GC" Then   '''checking whether mode value is NC (New Code) or GC (Generate Code).
                    objBL.ScrXmlSchema = _ScrXmlSchema
                    objBL.ScrXmlCaption = _ScrXmlCaption
                    strcode = CStr(ds.Tables("TBLCONTROL").Rows(0)("Code"))
                    strname = CStr(ds.Tables("TBLCONTROL").Rows(0)("NameOfItem"))
                    tranmode2 = objtxn.FuncBeginTransaction(struniqueid, TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.Level1)    ''''Used for begin transaction.

                    ' The raw request XML (strXml) goes to the insert, not the re-serialised ds.
                    StrLclRet = objdal.FnInsMasterDetails(struniqueid, strXml, allowoverride)     ''''Used for calling DB for inserting master tables.

                    ' When the insert does not return "-1", this block is skipped. Control then
                    ' reaches the shared step after the mode branches, which rolls back because
                    ' StrLclRet(0) is not "-1".
                    If StrLclRet(0) = "-1" Then
                        passval = objTDll.FnDSToXML(ds)
                        ' Stores passval, the ds snapshot as XML, as the pending record for this
                        ' screen, key and branch.
                        StrLclRet = objuna.FnInsertUnAuth(struniqueid, strScreen, strScrMnVal, OprBrID, "", strCrtdBy, strCrtdDt, passval)
                        If StrLclRet(0) = "-1" Then
                            objtxn.FuncCommitTransaction(struniqueid)
                            ' P006 is appended only after the commit, so the message always
                            ' matches a committed insert.
                            strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P006", "PROCESS", objTDll.FNReadResource("P006", strlang, "MSG"), "")
                            StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)    ''Set DataBase Output To XMLString.
                            StrLclRet(0) = "-1"
                            Return StrLclRet
                        Else
                            ' A failed pending-record insert also undoes the master insert,
                            ' because both ran in the same transaction.
                            objtxn.FuncRollbackTransaction(struniqueid)
                            strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "Err001", "Error", objTDll.FNReadResource("Err001", strlang, "MSG"), "")
                            StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                            StrLclRet(0) = "0"
                            Return StrLclRet
                        End If
                    End If

                ElseIf mode = "MC" Or mode = "GC" Then   '''checking whether mode value is MC (Modify Code).
                    objBL.ScrXmlSchema = _ScrXmlSchema
                    objBL.ScrXmlCaption = _ScrXmlCaption
                    StrLclRet(0) = "-1"
                    If StrLclRet(0) = "0" Then
                        strerrmsg = StrLclRet(1)
                        StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                        StrLclRet(0) = "-1"
                        Return StrLclRet
                    End If

                    strconn = objBbkConfig.GetCnStr
                    ' The MC path opens its own Level1 transaction on the same connection and
                    ' records strtxnflag as "Y".
                    tranmode2 = objtxn.FuncBeginTransaction(struniqueid, TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.Level1)
                    strtxnflag = "Y"

                    ' A result of "0" sends the update straight to the master tables with both
                    ' flags set to "y". Any other result routes the change through the
                    ' pending-record store.
                    StrLclRet = objuna.FnChkApprv(struniqueid, strScreen)     ''''Used for checking whether transaction using Maker checker or not.

                    If StrLclRet(0) = "0" Then    ''''Checking for Maker Check.
                        Dim updstatus As String = "y"
                        Dim mkr_appr As String = "y"
                        StrLclRet = objdal.FuncupdInsMasterDetails(struniqueid, objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg), allowoverride, updstatus, mkr_appr)
                    Else
                        ' Snapshot of ds taken before it is re-serialised for the update. Any
                        ' pending record written below stores this snapshot.
                        strscreenxml = objTDll.FnDSToXML(ds)
                        ' When this returns "0", the master row is updated with flags "Y" and,
                        ' only if that succeeds, a pending record is inserted. Any other result
                        ' updates the existing pending record instead.
                        StrRet = objuna.FnFetchFrmUnAuth(struniqueid, strScreen, strScrMnVal, OprBrID)    ''''Used for Rejection.

                        If StrRet(0) = "0" Then
                            Dim updstatus As String = "Y"
                            Dim mkr_appr As String = "Y"
                            StrLclRet = objdal.FuncupdInsMasterDetails(struniqueid, objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg), allowoverride, updstatus, mkr_appr)
                            If StrLclRet(0) = "-1" Then
                                StrLclRet = objuna.FnInsertUnAuth(struniqueid, strScreen, strScrMnVal, OprBrID, "", strCrtdBy, strCrtdDt, strscreenxml)
                            End If

                        Else
                            StrLclRet = objuna.FnUpdateUnAuth(struniqueid, strScreen, strScrMnVal, OprBrID, "", strscreenxml, strCrtdBy, strCrtdDt)     ''''Used for saving unauth data incase of revision in edit purpose.
                        End If

                    End If

                    ' Maps the outcome to P001 on success or Err001 on failure. In both cases the
                    ' message is returned inside the re-serialised ds XML.
                    If StrLclRet(0) = "-1" Then
                        strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P001", "Process", objTDll.FNReadResource("P001", strlang, "MSG"), "")
                        StrLclRet(1) = strerrmsg
                        StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)    ''Set DataBase Output To XMLString.  
                        StrLclRet(0) = "-1"
                    Else
                        strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "Err001", "ERROR", objTDll.FNReadResource("Err001", strlang, "MSG"), "")
                        StrLclRet(1) = strerrmsg
                        StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                    End If

                    ' MC commits or rolls back here and returns, so the shared step below never
                    ' runs for it. The Finally block still runs.
                    If StrLclRet(0) = "-1" Then   '''Commit Transaction
                        objtxn.FuncCommitTransaction(struniqueid)
                    Else
                        objtxn.FuncRollbackTransaction(struniqueid)
                    End If
                    objtxn.FuncCloseConnection(struniqueid)
                    Return StrLclRet


                ElseIf mode = "R" Then   ''Checking for  Rejection
                    ' FnReject returns nothing useful. Its outcome travels through StrLclRet(0)
                    ' and strerrmsg into the shared step below.
                    FnReject()

                ElseIf mode = "A" Then   ''Checking for Approval
                    FnApprove()
                End If

                ' For R and A, and for a failed NC/GC insert, StrLclRet(0) decides whether the
                ' transaction commits ("-1") or rolls back (anything else).
                If StrLclRet(0) = "-1" Then   '''Commit Transaction
                    objtxn.FuncCommitTransaction(struniqueid)
                Else
                    objtxn.FuncRollbackTransaction(struniqueid)
                End If

                ' Replaces index 1 with the ds XML that includes all messages gathered so far.
                StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)    ''Set DataBase Output To XMLString.
                Return StrLclRet

            Catch ex As Exception
                Throw
            Finally
                ' Closes the struniqueid connection whether the method returned or threw.
                objtxn.FuncCloseConnection(struniqueid)

            End Try

        End Function   '' FNSETTODB
#End Region

#Region "Reject"
        ''' <summary>
        ''' Rejects the pending record whose key is the Code of the current ds. It must run after
        ''' FnSetToDB has filled ds, struniqueid, strMnuid and OprBrID. It sets StrLclRet(0) to "-1"
        ''' with message P004 on success, or to "0" with E001 on failure.
        ''' </summary>
        Public Function FnReject() As String
            Dim strHist, strKey As String
            Dim StrRejRet(3) As String

            strKey = ds.Tables("TBLCONTROL").Rows(0)("Code")
            strHist = FnIsHistory(struniqueid, strScreen, strMnuid)
            StrRejRet = objuna.FnReject(struniqueid, strMnuid, strKey, OprBrID)
            ' The pending record is deleted whatever FnReject returned. A failed reject still
            ' removes it, although the surrounding transaction rolls back when StrLclRet(0) is
            ' "0".
            objuna.FnDeleteUnAuth(struniqueid, strMnuid, strKey, OprBrID)
            If StrRejRet(0) = "-1" Then
                strMsgID = "P004"
                StrLclRet(0) = "-1"
            Else
                strMsgID = "E001"
                StrLclRet(0) = "0"
            End If
            ' The message text is always read in "en-US", whatever language the user has.
            strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, strMsgID, "PROCESS", objthedll.FNReadResource(strMsgID, "en-US", "MSG"), "")
        End Function
#End Region

#Region "Approve"
        ''' <summary>
        ''' Approves the pending record keyed by the current ds Code, using the creator and date
        ''' fields that FnSetToDB filled. For any result other than "-1", the pending record is
        ''' deleted. A result of "1" then counts as success (P003, StrLclRet(0) = "-1"), and
        ''' anything else as failure (E014, "0").
        ''' </summary>
        Public Function FnApprove() As String
            Dim strHist, strKey, strCode As String
            Dim StrApprRet(3) As String
            Try
                strKey = ds.Tables("TBLCONTROL").Rows(0)("Code")
                strHist = FnIsHistory(struniqueid, strScreen, strMnuid)
                strCode = ds.Tables("TBLCONTROL").Rows(0)("Code")
                ' Passes strCrtdBy and strCrtdDt, taken from the approving user's request, as the
                ' approver and the approval date.
                StrApprRet = objuna.FnApprove(struniqueid, strMnuid, strKey, OprBrID, strCrtdBy, strCrtdDt)
                If Not StrApprRet(0) = "-1" Then
                    objuna.FnDeleteUnAuth(struniqueid, strMnuid, strKey, OprBrID)
                    If StrApprRet(0) = "1" Then
                        strMsgID = "P003"
                        StrLclRet(0) = "-1"
                    Else
                        strMsgID = "E014"
                        StrLclRet(0) = "0"
                    End If
                ElseIf StrApprRet(0) = "2" Then
                    strMsgID = "P003"
                    StrApprRet(0) = "-1"
                ElseIf StrApprRet(0) = "3" Then
                    strMsgID = "P007"
                ElseIf StrApprRet(0) = "4" Then
                    strMsgID = "P008"
                ElseIf StrApprRet(0) = "5" Then
                    strMsgID = "P007"
                End If
                ' Appends whichever message id was chosen above, with text read in "en-US".
                strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, strMsgID, "PROCESS", objthedll.FNReadResource(strMsgID, "en-US", "MSG"), "")
            Catch ex As Exception
                Throw
            End Try
        End Function
#End Region

#Region "SET DATA FOR DELETION"
        ''' <summary>
        ''' Deletes pending records for the key "BrID|PrdID|AcctID", built from the first
        ''' BRS_tInstEnt row. The connection is created on objtxn, while commit, rollback and close
        ''' go through objDATxn. The status slot of the returned StrRet is set to "-1" before the
        ''' transaction opens. Its XML slot is copied from StrLclRet(1) at the end.
        ''' </summary>
        Public Function FnDeleteFrmDB(ByVal XMLStr As String, Optional ByVal AllowOverride As Boolean = False) As String()
            Try

                objXMLMsg.FuncGetXMLString(XMLStr, ColnEntVar, ds, strerrmsg, _ScrXmlSchema)   ''fncgetxmlstring... is used for instantiating variables against eventcolumnvariables.

                strScreen = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evScrId")
                strCrtdBy = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evUsrId")
                strCrtdDt = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evLogDt")
                strMnuid = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evMnuId")
                strPKID = ds.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID")
                strlang = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evUsrBrwLang")
                mode = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evOprtnTag")
                StrOprBrID = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evBrId")

                StringXml = objthedll.FnDSToXML(ds)
                strCrtdDtTm = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evDateTime")

                ' BRS_tInstEnt must contain a first row with BrID, PrdID and AcctID. Otherwise
                ' these lookups throw before any connection exists.
                strDispFields = ds.Tables("BRS_tInstEnt").Rows(0)("BrID")
                struniqueid = strMnuid + strCrtdBy + strCrtdDtTm    ''Used for uniqueid for mulitiuser.
                struniqueid = Replace(struniqueid, " ", "")
                ' Stores the operating branch into the OprBrID column of TBLCONTROL, so that
                ' column must already exist.
                ds.Tables("TBLCONTROL").Rows(0)("OprBrID") = StrOprBrID
                strbrid = ds.Tables("BRS_tInstEnt").Rows(0)("BrID")
                strprdid = ds.Tables("BRS_tInstEnt").Rows(0)("PrdID")
                stracctid = ds.Tables("BRS_tInstEnt").Rows(0)("AcctID")
                ' Example: BrID "01", PrdID "SV" and AcctID "1001" give the key "01|SV|1001".
                strScrMnVal = ds.Tables("BRS_tInstEnt").Rows(0)("BrID") & "|" & ds.Tables("BRS_tInstEnt").Rows(0)("PrdID") & "|" & ds.Tables("BRS_tInstEnt").Rows(0)("AcctID")   ''Used for logged screen menuvalue (For Database Lock tAccessedData).

                passval = objTDll.FnDSToXML(ds)
                strconn = objBbkConfig.GetCnStr   ''''Used for getting connection string from Setting.cs.
                StrRet(0) = "-1"
                tranmode1 = objtxn.FuncCreateConnection(struniqueid, strconn) '''''Used for connection opens for multiuser.
                tranmode2 = objtxn.FuncBeginTransaction(struniqueid, TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.Level1)   ''''Used for beginning transaction.

                ' Set immediately after the transaction begins, so any exception before the commit
                ' or rollback below is rolled back in Finally.
                TxnFlag = True
                Dim dsTemp As New DataSet
                ' strXML receives ds after a round trip to XML and back. This normalises it
                ' through the same converter the rest of the class uses.
                dsTemp = objthedll.FnXMLToDS(passval, "")
                strXML = objthedll.FnDSToXML(dsTemp)

                Dim str As String = mode
                Select Case str
                    Case "D"
                        objBL.ScrXmlSchema = _ScrXmlSchema
                        objBL.ScrXmlCaption = _ScrXmlCaption
                        ' StrLclRet is a field, so this test sees the status left by the previous
                        ' call on this instance.
                        If StrLclRet(0) = "-1" Then
                            ' Removes all pending records for this menu and key. The language code
                            ' is passed along with them.
                            StrLclRet = objuna.FnDelUnAuthRecs(struniqueid, strMnuid, strScrMnVal, strlang)
                            If StrLclRet(0) = "-1" Then
                                If StrLclRet(0) = "-1" Then
                                    ' P002 reports a successful deletion. Index 1 briefly holds
                                    ' the raw message string until the ds XML replaces it below.
                                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P002", "PROCESS", objthedll.FNReadResource("P002", strlang, "MSG"), "")
                                    StrLclRet(1) = strerrmsg

                                Else
                                    strerrmsg = StrLclRet(1)
                                    StrLclRet(0) = "0"

                                End If
                            End If
                        Else
                            If StrLclRet(0) = "-1" Then
                                StrLclRet = objuna.FnDelUnAuthRecs(struniqueid, strMnuid, strScrMnVal, strlang)
                                If StrLclRet(0) = "-1" Then

                                    If StrLclRet(0) = "-1" Then
                                        strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P002", "PROCESS", objthedll.FNReadResource("P002", strlang, "MSG"), "")
                                        StrLclRet(1) = strerrmsg

                                    Else
                                        strerrmsg = StrLclRet(1)
                                        StrLclRet(0) = "0"

                                    End If
                                End If
                            End If
                        End If

                        ' Clearing TxnFlag after the commit or rollback stops Finally from rolling
                        ' back a second time.
                        If StrLclRet(0) = "-1" Then   ''''''Commiting transaction if  deletion is success.
                            objDATxn.FuncCommitTransaction(struniqueid)
                            TxnFlag = False

                        Else  ''''''Rollback transaction if deletion fails.
                            objDATxn.FuncRollbackTransaction(struniqueid)
                            TxnFlag = False
                        End If
                End Select
                ' StrRet(1) gets the ds XML with the gathered messages, while StrRet(0) keeps the
                ' "-1" set earlier.
                StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)    ''Set DataBase Output To XMLString.
                StrRet(1) = StrLclRet(1)

                Return StrRet

            Catch ex As Exception
                Throw
            Finally
                ' Also covers modes other than D. For those the Select runs no branch, TxnFlag
                ' stays True, and the transaction opened above is rolled back here.
                If TxnFlag = True Then
                    objDATxn.FuncRollbackTransaction(struniqueid)
                End If
                objDATxn.FuncCloseConnection(struniqueid)
            End Try
        End Function   '' FNDELETEFRMDB
#End Region

#Region "Get List Items"
        ''' <summary>
        ''' Fills a list for strPurpose through ObjWELNONO.FnRtnListItem and returns it as XML. The
        ''' request XML is parsed only to set the user and menu fields and to build struniqueid.
        ''' This method opens no connection itself.
        ''' </summary>
        Public Function FnRtnListItem(ByVal strPurpose As String, ByVal strxml As String, Optional ByVal AllowOverride As Boolean = False) As String


            Dim dslist As New DataSet
            ' Parsing happens outside the Try. That Try only rethrows, so a failure here
            ' propagates exactly as it would from inside it.
            objXMLMsg.FuncGetXMLString(strxml, ColnEntVar, dslist, strerrmsg, _ScrXmlSchema)
            Try

                strScreen = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evScrId")
                strCrtdBy = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evUsrId")
                strCrtdDt = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evLogDt")
                strMnuid = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evMnuId")
                strlang = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evUsrBrwLang")
                mode = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evOprtnTag")
                StringXml = objthedll.FnDSToXML(dslist)
                strCrtdDtTm = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evDateTime")
                struniqueid = strMnuid + strCrtdBy + strCrtdDtTm
                struniqueid = Replace(struniqueid, " ", "")
                ' dslist is replaced by the lookup result, so the parsed request data is not part
                ' of the returned XML.
                dslist = ObjWELNONO.FnRtnListItem(struniqueid, strPurpose, Nothing, Nothing)
                Return objthedll.FnDSToXML(dslist)

            Catch ex As Exception
                Throw
            End Try

        End Function
#End Region

#Region "Fetch Data from Database "
        ''' <summary>
        ''' Loads screen data on a connection named struniqueid, with the branch chosen by
        ''' evOprtnTag: M is master details, N is a new code, G is a draft, U is a pending record,
        ''' and H and V are detail views. Finally closes the connection. A tag outside this set, or
        ''' a branch that reaches no Return, ends the function with Nothing as its result.
        ''' </summary>
        Public Function FnFetchFrmDB(ByVal strXml As String, Optional ByVal AllowOverride As Boolean = False) As String()
            Try
                Dim strCode, strTag As String  ''''Used for checking Code.
                colparam = New Collection
                Dim dt As New DataTable
                objXMLMsg.FuncGetXMLString(strXml, ColnEntVar, ds, strerrmsg, _ScrXmlSchema)   ''fncgetxmlstring... is used for instantiating variables against eventcolumnvariables.
                strTag = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evOprtnTag")
                strPKID = ds.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID")
                strScreen = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evScrId")
                strCrtdBy = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evUsrId")
                strCrtdDt = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evLogDt")
                strlang = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evUsrBrwLang")
                strMnuid = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evMnuId")
                StrOprBrID = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evBrId")


                strCrtdDtTm = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evDateTime")
                struniqueid = strMnuid + strCrtdBy + strCrtdDtTm    ''Used for uniqueid for mulitiuser.
                struniqueid = Replace(struniqueid, " ", "")

                strconn = objBbkConfig.GetCnStr   ''''Used for getting connection string from Setting.cs.
                tranmode1 = objtxn.FuncCreateConnection(struniqueid, strconn) '''''Used for connection opens for multiuser.

                ' Component setup for the pending-record helper runs before every tag branch,
                ' including the ones that never call it.
                objuna.FuncInitComp()     ''Used for initializing Components for UnAuth.

                If strTag = "M" Then   '''Checking Mode For Master (Please change this According to our Requirement...
                    objBL.ScrXmlSchema = _ScrXmlSchema
                    objBL.ScrXmlCaption = _ScrXmlCaption

                    ' Fetches the master row for the operating branch. Code, OptionType and
                    ' ItemName are copied from the first row of the first returned table into
                    ' TBLCONTROL, with ItemName going to NameOfItem.
                    StrLclRet = objdal.FnGetMasterDetails(struniqueid, StrOprBrID)
                    If StrLclRet(0) = "-1" Then
                        Dim dsFetchSOH As DataSet
                        dsFetchSOH = objthedll.FnXMLToDS(StrLclRet(1), "")
                        ds.Tables("TBLCONTROL").Rows(0)("Code") = dsFetchSOH.Tables(0).Rows(0)("Code")
                        ds.Tables("TBLCONTROL").Rows(0)("OptionType") = dsFetchSOH.Tables(0).Rows(0)("OptionType")
                        ds.Tables("TBLCONTROL").Rows(0)("NameOfItem") = dsFetchSOH.Tables(0).Rows(0)("ItemName")
                        StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)   ''Master Table Data.
                        StrLclRet(0) = "-1"
                        Return StrLclRet
                    End If

                ElseIf strTag = "N" Then  ''''Mode checking for getting new Code use "N".
                    objBL.ScrXmlSchema = _ScrXmlSchema
                    objBL.ScrXmlCaption = _ScrXmlCaption
                    ' Writes the next "STACODE" value for the branch into the first table of ds.
                    ' When the sequence yields no row, Nothing is written.
                    ds.Tables(0).Rows(0)("Code") = FnGetAutoNum(struniqueid, "STACODE", StrOprBrID)
                    StrLclRet(0) = "-1"
                    StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)    ''Set DataBase Output To XMLString.
                    Return StrLclRet

                ElseIf strTag = "G" Then   ''''Mode checking for Get Draft.
                    ds.Tables("TBLCONTROL").Rows(0)("OprBrID") = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evBrId")

                    ' The draft is keyed by HDU_PK_ID. Its first row's first column holds a
                    ' complete screen XML, which is why the result is parsed twice.
                    StrLclRet = objdraft.FnGetDraft(struniqueid, strPKID)   ''''Used for getting Draft from DB.
                    dsdraft = objTDll.FnXMLToDS(StrLclRet(1), "")   ''''Used for converting string to DataSet.
                    If dsdraft.Tables(0).Rows.Count > 0 Then
                        dsdraft = objTDll.FnXMLToDS(dsdraft.Tables(0).Rows(0)(0), "")
                        ' The draft's stored primary key is replaced by the current strPKID, so a
                        ' saved draft stays tied to this request's record.
                        dsdraft.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID") = strPKID
                        StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsdraft, strerrmsg)
                        Return StrLclRet
                    End If


                ElseIf strTag = "U" Then   ''''Mode checking for Get UnAuth.
                    strCode = ds.Tables("TBLCONTROL").Rows(0)("Code")
                    OprBrID = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evBrID")
                    strScrMnVal = ds.Tables("TBLCONTROL").Rows(0)("Code")    ''Used for logged screen menuvalue (For Database Lock tAccessedData).

                    ' The pending record's screen XML sits in the first column of the first row.
                    ' With no row, Rows(0) throws. The parsed dssnew, not ds, is returned.
                    StrLclRet = objuna.FnGETUnAuth(struniqueid, strPKID)    ''''Used for getting UnAuth from DB.
                    dss = objTDll.FnXMLToDS(StrLclRet(1), "")   ''''Used for converting string to DataSet.
                    dssnew = objTDll.FnXMLToDS(dss.Tables(0).Rows(0)(0), "")
                    strScrMnVal = ds.Tables("TBLCONTROL").Rows(0)("Code")    ''Used for logged screen menuvalue (For Database Lock tAccessedData).
                    ObjWELNONO.FnReturnRecStatusEnt(struniqueid, strlang, strScreen, strScrMnVal, ColnEntVar, strTag, OprBrID, "N", "N")
                    StrLclRet(0) = "-1"
                    StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dssnew, strerrmsg)    ''Set DataBase Output To XMLString.
                    Return StrLclRet

                ElseIf strTag = "H" Then   '''Tag For GetDetail (To fill Grid)
                    objBL.ScrXmlSchema = _ScrXmlSchema
                    If DsSel.Tables.Count > 0 Then
                        dss = DsSel.Copy
                        ' FnAssignToDS adds each column to the first table of dss, so DsSel must
                        ' not already contain BrID, PrdID or AcctID.
                        FnAssignToDS(dss, "BrID", strbrid)
                        FnAssignToDS(dss, "PrdID", strprdid)
                        FnAssignToDS(dss, "AcctID", stracctid)
                        dss.Tables(0).TableName = "BRS_tInstEnt"
                        dss.DataSetName = "DETAIL"
                        Dim AddtStr() As String
                        Dim AddtDs As New DataSet
                        ' The address detail for this key with "BRS" is stored in attribute format
                        ' in HAddTr of ds, while the returned XML is built from dss.
                        AddtStr = objadd.FuncFetchAddDetail(struniqueid, strScrMnVal, "BRS", "")
                        If AddtStr(0) = "-1" Then
                            AddtDs = New DataSet
                            AddtDs = objTDll.FnXMLToDS(AddtStr(1), "")
                            ds.Tables("TBLCONTROL").Rows(0)("HAddTr") = objTDll.FnXMLInAttrFrmt(AddtDs)
                        End If

                        ObjWELNONO.FnReturnRecStatusEnt(struniqueid, strlang, strScreen, strScrMnVal, ColnEntVar, strTag, StrOprBrID, "N", "N")  ''''''Used for returning record status.
                        If StrLclRet(0) = "-1" Then
                            ' A "-1" status means StrLclRet(1) is parsed as a status row. Its
                            ' SendToEdit, LstModBy and LstModDt values are copied into the
                            ' matching event columns.
                            dsstat = objthedll.FnXMLToDS(StrLclRet(1), "")    ''Used to passing statu XML string to dataset.
                            'Setting Return Status column values to Event Column 

                            objWELNONOGEN.FnChngEntColValues(ColnEntVar, "evRecModifiedStatus", CStr(dsstat.Tables(0).Rows(0)("SendToEdit")))
                            objWELNONOGEN.FnChngEntColValues(ColnEntVar, "evModifiedBy", CStr(dsstat.Tables(0).Rows(0)("LstModBy")))
                            objWELNONOGEN.FnChngEntColValues(ColnEntVar, "evModifiedDate", CStr(dsstat.Tables(0).Rows(0)("LstModDt")))

                        End If
                        StrLclRet(0) = "-1"
                        StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dss, strerrmsg)    ''Set DataBase Output To XMLString.
                    End If

                    Return StrLclRet

                ElseIf strTag = "V" Then
                    objBL.ScrXmlSchema = _ScrXmlSchema
                    objBL.ScrXmlCaption = _ScrXmlCaption
                    ' Re-parses StrLclRet(1), as left by earlier processing, into ds and
                    ' ColnEntVar without a schema before the status is tested.
                    objXMLMsg.FuncGetXMLString(StrLclRet(1), ColnEntVar, ds, strerrmsg, "")
                    If StrLclRet(0) = "0" Then   ''for unauth........
                        objXMLMsg.FuncGetXMLString(StrLclRet(1), ColnEntVar, ds, strerrmsg, "")
                        Return StrLclRet
                    ElseIf StrLclRet(0) = "-1" Then

                        If DsSel.Tables.Count > 0 Then
                            dss = DsSel.Copy
                            dss.Tables(0).TableName = "BRS_tInstEnt"
                            dss.DataSetName = "DETAIL"

                            strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P001", "PROCESS", objTDll.FNReadResource("P001", "en-US", "MSG"), "")

                            Dim AddtStr() As String
                            Dim AddtDs As New DataSet
                            ' Unlike the H branch, the view uses FuncViewAddDetail and writes
                            ' HAddTr into dss's TBLCONTROL. The copied DsSel must therefore
                            ' contain that table.
                            AddtStr = objadd.FuncViewAddDetail(struniqueid, strScrMnVal, "BRS", "")
                            If AddtStr(0) = "-1" Then
                                AddtDs = New DataSet
                                AddtDs = objTDll.FnXMLToDS(AddtStr(1), "")
                                dss.Tables("TBLCONTROL").Rows(0)("HAddTr") = objTDll.FnXMLInAttrFrmt(AddtDs)
                            End If

                            ObjWELNONO.FnReturnRecStatusEnt(struniqueid, strlang, strScreen, strScrMnVal, ColnEntVar, strTag, StrOprBrID, "N", "N")  ''''''Used for returning record status.
                            If StrLclRet(0) = "-1" Then
                                dsstat = objthedll.FnXMLToDS(StrLclRet(1), "")    ''Used to passing statu XML string to dataset.
                                'Setting Return Status column values to Event Column 

                                objWELNONOGEN.FnChngEntColValues(ColnEntVar, "evRecModifiedStatus", CStr(dsstat.Tables(0).Rows(0)("SendToEdit")))
                                objWELNONOGEN.FnChngEntColValues(ColnEntVar, "evModifiedBy", CStr(dsstat.Tables(0).Rows(0)("LstModBy")))
                                objWELNONOGEN.FnChngEntColValues(ColnEntVar, "evModifiedDate", CStr(dsstat.Tables(0).Rows(0)("LstModDt")))

                            End If

                            StrLclRet(0) = "-1"
                            StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dss, strerrmsg)    ''Set DataBase Output To XMLString.
                        Else
                            ' An empty DsSel is reported as P019 with status "0", using the
                            ' original ds as the payload.
                            StrLclRet(0) = "0"
                            strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P019", "PROCESS", objTDll.FNReadResource("P019", strlang, "MSG"), "")
                            StrLclRet(1) = strerrmsg
                            StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)    ''Set DataBase Output To XMLString.
                        End If

                        Return StrLclRet
                    End If

                End If      '' FNFetchDBDATA
            Catch ex As Exception
                Throw
            Finally
                objtxn.FuncCloseConnection(struniqueid)
            End Try
        End Function
#End Region

#Region "Fetch GetAutoNum"
        ''' <summary>
        ''' Reads the next value for strPurpose and the branch, taken from the Value column of the
        ''' first row. It returns Nothing when the first table has no rows. There is no Tables.Count
        ''' check, so a result without tables throws.
        ''' </summary>
        Private Function FnGetAutoNum(ByVal strUnqID As String, ByVal strPurpose As String, ByVal strBrId As String)
            Try
                Dim strVal As String
                Dim ds1 As New DataSet, ds2 As New DataSet
                With objSeqGen
                    ds1 = objTDll.FnXMLToDS(.GetNextValue(strUnqID, strPurpose, strBrId), "")
                    If ds1.Tables(0).Rows.Count > 0 Then
                        strVal = ds1.Tables(0).Rows(0).Item("Value")
                        Return strVal
                    End If
                End With

            Catch ex As Exception
                Throw
            Finally

            End Try
        End Function
#End Region

#Region "Get UIEventCal Result"
        ''' <summary>
        ''' Sets evTASKNAME to "TopLevel D" when IsParent on the first row of the first table is
        ''' True, and to "TopLevelEn" otherwise. It returns the StrRet field as {"-1", XML}. There
        ''' is no Try here, so parse and lookup errors propagate directly.
        ''' </summary>
        Public Function FnCallFrmUIEvent(ByVal xmlstr As String, ByVal ctrlname As String, ByVal Eventname As String, Optional ByVal AllowOverride As Boolean = False)

            objXMLMsg.FuncGetXMLString(xmlstr, ColnEntVar, ds, strerrmsg, _ScrXmlSchema)   ''fncgetxmlstring... is used for instantiating variables against eventcolumnvariables.

            If ds.Tables(0).Rows(0)("IsParent") = True Then
                objWELNONOGEN.FnChngEntColValues(ColnEntVar, "evTASKNAME", "TopLevel D")
            Else
                objWELNONOGEN.FnChngEntColValues(ColnEntVar, "evTASKNAME", "TopLevelEn")
            End If

            StrRet(0) = "-1"
            StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
            Return StrRet

        End Function
#End Region

#Region "Properties"

        ''' <summary>
        ''' Passed on to objBL in the save and fetch paths.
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
        ''' The schema that every FuncGetXMLString call in this class validates against. It must be
        ''' set before any entry point is called.
        ''' </summary>
        Public Property ScrXmlSchema() As String
            Get
                Return _ScrXmlSchema
            End Get
            Set(ByVal Value As String)
                _ScrXmlSchema = Value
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
#End Region

#Region "Generate AcctID"
        ''' <summary>
        ''' Takes the next value for strPurpose with no branch, passes that value back through
        ''' SetNextValue, and returns the Value column from SetNextValue's result. When GetNextValue
        ''' yields no tables or no rows, it returns Nothing and SetNextValue is not called.
        ''' </summary>
        Public Function FuncGenAcctID(ByVal strunqid As String, ByVal strPurpose As String) As String
            Try
                Dim strVal As String
                Dim ds1 As New DataSet, ds2 As New DataSet
                With objSeqGen
                    ds1 = objthedll.FnXMLToDS(.GetNextValue(strunqid, strPurpose, ""), "")
                    If ds1.Tables.Count > 0 Then

                        If ds1.Tables(0).Rows.Count > 0 Then
                            strVal = ds1.Tables(0).Rows(0).Item("Value")
                            ds2 = objthedll.FnXMLToDS(.SetNextValue(strunqid, strVal, strPurpose, "", ""), "")

                            Return ds2.Tables(0).Rows(0).Item("Value")
                        End If
                    End If
                End With

            Catch ex As Exception
                Throw
            Finally

            End Try
        End Function
#End Region

#Region "Assign Address "
        ''' <summary>
        ''' Builds the address XML for one operation by adding columns to the first table of
        ''' strAddsXml. NC/GC and A set the approval columns, based on FnChkApprv and the menu id.
        ''' MC stamps LSTMODBY and LSTMODDT. Every mode adds CRTDBY and CRTDDT. Example: with A and
        ''' FnChkApprv returning "1", APPROVE is "Y", REJECT is "N", SENDTOEDIT is "N", and
        ''' LSTAPPRVDBY is not added.
        ''' </summary>
        Private Function FnAssignAddsToDS(ByVal Purp As String, ByVal KeyFldID As String, ByVal SubID As String, ByVal strAddsXml As String, ByVal AccessdDt As String, ByVal AccessdBy As String, ByVal Oprtn As String) As String
            Try

                Dim ds As New DataSet, AddDs As New DataTable
                Dim StrRet(2) As String
                Dim xmlstr As String

                ds = objTDll.FnXMLToDS(strAddsXml, "")
                ' New entries always get PURPOSE, ID and SUBID. The approval state depends on
                ' whether the screen uses maker-checker.
                If Oprtn = "NC" Or Oprtn = "GC" Then
                    StrRet = objuna.FnChkApprv(struniqueid, strMnuid)     ''Used for checking whether transaction using Maker checker or not.
                    ' A result of "0" marks the address auto-approved, with approver "Auto" and
                    ' the access date.
                    If StrRet(0) = "0" Then     ''Checking for Maker Check.
                        FnAssignToDS(ds, "LSTAPPRVDBY", "Auto")
                        FnAssignToDS(ds, "LSTAPPRVDDT", AccessdDt)
                        FnAssignToDS(ds, "APPROVE", "Y")
                        FnAssignToDS(ds, "REJECT", "N")
                        FnAssignToDS(ds, "SENDTOEDIT", "N")

                    Else        'If not Maker check and for all mode the following dataset columns will become null
                        FnAssignToDS(ds, "LSTAPPRVDBY", "")
                        FnAssignToDS(ds, "LSTAPPRVDDT", "")
                        FnAssignToDS(ds, "APPROVE", "N")
                        FnAssignToDS(ds, "REJECT", "")
                        FnAssignToDS(ds, "SENDTOEDIT", "Y")

                    End If
                    FnAssignToDS(ds, "PURPOSE", Purp)
                    FnAssignToDS(ds, "ID", KeyFldID)
                    FnAssignToDS(ds, "SUBID", SubID)

                ElseIf Oprtn = "MC" Then
                    FnAssignToDS(ds, "LSTMODBY", AccessdBy)
                    FnAssignToDS(ds, "LSTMODDT", AccessdDt)
                ElseIf Oprtn = "A" Then
                    StrRet = objuna.FnChkApprv(struniqueid, strMnuid)     ''Used for checking whether transaction using Maker checker or not.
                    If StrRet(0) = "0" Then     ''Checking for Maker Check.
                        FnAssignToDS(ds, "LSTAPPRVDBY", "Auto")
                        FnAssignToDS(ds, "LSTAPPRVDDT", AccessdDt)
                        FnAssignToDS(ds, "APPROVE", "Y")
                        FnAssignToDS(ds, "REJECT", "N")
                        FnAssignToDS(ds, "SENDTOEDIT", "N")
                    Else

                        FnAssignToDS(ds, "APPROVE", "Y")
                        FnAssignToDS(ds, "REJECT", "N")
                        FnAssignToDS(ds, "SENDTOEDIT", "N")
                    End If
                    FnAssignToDS(ds, "PURPOSE", Purp)
                    FnAssignToDS(ds, "ID", KeyFldID)
                    FnAssignToDS(ds, "SUBID", SubID)
                End If
                ' These are added for every mode, so the incoming table must not already contain
                ' CRTDBY or CRTDDT.
                FnAssignToDS(ds, "CRTDBY", AccessdBy)
                FnAssignToDS(ds, "CRTDDT", AccessdDt)


                xmlstr = objTDll.FnXMLInAttrFrmt(ds)
                Return xmlstr


            Catch ex As Exception
                Throw
            End Try
        End Function
#End Region

#Region "Fetch GetCode"
        ''' <summary>
        ''' Same lookup as FnGetAutoNum, with the branch optional and defaulting to "". It also
        ''' checks Tables.Count, so an empty result returns Nothing instead of throwing.
        ''' </summary>
        Private Function FuncGenCode(ByVal strunqid As String, ByVal strPurpose As String, Optional ByVal strBrID As String = "")
            Try
                Dim strVal As String
                Dim dsgen1 As New DataSet, dsgen2 As New DataSet
                With objSeqGen
                    dsgen1 = objthedll.FnXMLToDS(.GetNextValue(strunqid, strPurpose, strBrID), "")
                    If dsgen1.Tables.Count > 0 Then

                        If dsgen1.Tables(0).Rows.Count > 0 Then
                            strVal = dsgen1.Tables(0).Rows(0).Item("Value")
                            Return strVal
                        End If
                    End If

                End With

            Catch ex As Exception
                Throw
            End Try
        End Function
#End Region

#Region "Fetch Gencode And Check"
        ''' <summary>
        ''' Submits strCurVal through SetNextValue. When the result's Changed column is not "0", the
        ''' returned Value wins; otherwise strCurVal is kept. Example: strCurVal "STA0005" with
        ''' Changed "0" returns "STA0005", while Changed "1" with Value "STA0006" returns "STA0006".
        ''' </summary>
        Private Function FuncGenCodeChk(ByVal strUniqueID As String, ByVal strCurVal As String, ByVal strPurpose As String, Optional ByVal strBrID As String = "")

            Try
                Dim ds0, dsgen As New DataSet
                Dim strgen As String
                With objSeqGen
                    dsgen = objthedll.FnXMLToDS(.SetNextValue(strUniqueID, strCurVal, strPurpose, "", strBrID), "")
                    If dsgen.Tables(0).Rows(0)("Changed") <> "0" Then
                        strgen = dsgen.Tables(0).Rows(0)("Value")
                    Else
                        strgen = strCurVal
                    End If
                    Return strgen
                End With

            Catch ex As Exception
                Throw
            End Try

        End Function
#End Region

#Region " Replaced Function"
        ''' <summary>
        ''' Adds a string column to the first table and sets it on the first row. Columns.Add throws
        ''' DuplicateNameException if the column already exists, and ItmVal.ToString throws on
        ''' Nothing. The table must already have at least one row.
        ''' </summary>
        Private Function FnAssignToDS(ByRef DSet As DataSet, ByVal ItmName As String, ByVal ItmVal As String)
            Try

                DSet.Tables(0).Columns.Add(ItmName, Type.GetType("System.String"))
                DSet.Tables(0).Rows(0)(ItmName) = ItmVal.ToString

            Catch ex As Exception
                Throw
            End Try
        End Function
#End Region

    End Class
End Namespace
