' Handles one part-payment screen, keyed by a ledger number. Each public entry point takes the
' screen's request XML and parses it into the shared dsRtn data set and the ColnEntVar environment
' collection. It returns a three-slot string array whose index 1 is the reply XML built by
' FuncSetXMLString. FnAssgnEvToStr runs first in most entry points and fills the fields that later
' steps read, including strUnqID, the key under which objtxn keeps the connection and transaction.
' FnSetToDB creates, modifies, approves or rejects by operation tag, FnFetchFrmDB loads data for
' display, and FnDeleteFrmDB deletes, each closing its connection in Finally. Fntask, FntaskMember
' and FnTaskGroup fill the TBLOMTASK table of per-control flags, and the remaining helpers draw
' sequence numbers or add columns to data sets.
Imports TTDataAccess.FRW.TTDataAccess

Imports WELNONOFRW.FRW.TTSeqCreator
Imports WELNONO.INTACCTS.DAL.DAL_Intacct_Account
Namespace OM_INTACCT
''' <summary>
''' All request values live in instance fields rather than locals. A method that reads strOPRTN,
''' strUnqID, strlang or strconn relies on FnAssgnEvToStr, or on the entry point itself, having set
''' them earlier in the same call, so two calls on one instance must not overlap.
''' </summary>
Public Class OM_PartPayment

    ''' <summary>
    ''' Supplies the connection string through GetCnStr in FnAssgnEvToStr; objBConfg below does the
    ''' same for FnDeleteFrmDB and FnCallFrmUIEvent.
    ''' </summary>
    Dim objBbkConfig As New WELNONOFRW.FRW.CBS_Config.CBS_Config
    Dim objBL As New WELNONO.INTACCTS.BL.BL_ARCPERREG
    Dim objdraft As New WELNONOFRW.FRW.TTDraft.DAL_Draft
    ''' <summary>
    ''' Data layer for the part-payment record. Creation, modification, selection, approval,
    ''' rejection, deletion and the pre-checks before a fetch all go through this object, and most
    ''' of its answers come back as a string array whose index 0 the callers test.
    ''' </summary>
    Dim objdal As New WELNONO.DAL_CustInfo.ClsDAL_PartPayment
    Dim ObjWELNONO As New WELNONO.DAL_WELNONO.clsWELNONO
    ''' <summary>
    ''' objTDll, objTheDll and objTTDepr are separate StrManip instances used the same way:
    ''' converting between DataSet and XML with FnDSToXML and FnXMLToDS, and reading a message text
    ''' for a code and language with FNReadResource.
    ''' </summary>
    Dim objTDll As New WELNONOFRW.FRW.TTDeveloper.StrManip
    Dim objTheDll As New WELNONOFRW.FRW.TTDeveloper.StrManip

    Dim strUsrID As String
    Dim strLogDtTime As String

    ''' <summary>
    ''' objWELNONOGEN, objBSGen and objBSyGen read values out of ColnEntVar with FnRtnEntColValue;
    ''' each call passes the collection and a key such as evUsrId.
    ''' </summary>
    Dim objWELNONOGEN As New WELNONO.WELNONOGEN.clsWELNONOGEN
    ''' <summary>
    ''' Parses request XML into a DataSet plus ColnEntVar (FuncGetXMLString), adds coded messages to
    ''' strerrmsg (FuncAppendMessage), and renders ColnEntVar, a DataSet and the messages back into
    ''' reply XML (FuncSetXMLString).
    ''' </summary>
    Dim objXMLMsg As New WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage
    ''' <summary>
    ''' Keeps connections and transactions under a string key. Every create, begin, commit, rollback
    ''' and close in this class passes strUnqID, so all of them act on the connection opened for the
    ''' current request.
    ''' </summary>
    Dim objtxn As New TTDataAccess.FRW.TTDataAccess.DAComCon

    Dim objsys As New WELNONO.DAL_WELNONO.clsWELNONO
    ''' <summary>
    ''' Sequence source for FnSeqNoGen, FnSetAutoNum and FnGetAutoNum; its answers are XML whose
    ''' first row carries a Value column.
    ''' </summary>
    Dim objseq As New WELNONOFRW.FRW.TTSeqCreator.DAComCon_SeqCreator
    ''' <summary>
    ''' objuna and objUnAuth are two TTUnAuthorized instances holding pending copies of a record
    ''' keyed by menu id and ledger number. FnSetToDB and FnDeleteFrmDB use both of them to fetch,
    ''' insert, approve and delete those copies.
    ''' </summary>
    Dim objuna As New WELNONOFRW.FRW.TTUnAuthorized.TTUnAuthorized

    Dim objBSGen As New WELNONO.WELNONOGEN.clsWELNONOGEN
    Dim objadd As New DAL_Address
    Dim strTempLink As String
    Dim objBSyGen As New WELNONO.WELNONOGEN.clsWELNONOGEN
    Dim objTTDepr As New WELNONOFRW.FRW.TTDeveloper.StrManip
    Dim objUnAuth As New WELNONOFRW.FRW.TTUnAuthorized.TTUnAuthorized

    Dim objBConfg As New WELNONOFRW.FRW.CBS_Config.CBS_Config
    ''' <summary>
    ''' Environment collection that FuncGetXMLString fills from the request, with keys such as
    ''' evUsrId, evMnuId, evOprtnTag and evBrId. FuncSetXMLString writes it back into each reply,
    ''' and FnFetchFrmDB changes evTaskName in it before replying.
    ''' </summary>
    Dim ColnEntVar() As Collection
    ''' <summary>
    ''' Prepares a fresh screen. It parses the request twice, sets two TBLCONTROL values, and
    ''' returns index 0 "-1" with the reply XML in index 1. It opens no connection.
    ''' </summary>
    Public Function FnInitPage(ByVal strXml As String, Optional ByVal AllowOverride As Boolean = False) As String()
        Try
            Dim DSinit As New DataSet
            Dim strsucc(2) As String
            DSinit.DataSetName = "DETAIL"
            ' FnAssgnEvToStr loads DSinit and sets the request fields. The second parse reloads
            ' ColnEntVar and fills dsRtn, the data set the reply is built from.
            Call FnAssgnEvToStr(strXml, ColnEntVar, DSinit)
            objXMLMsg.FuncGetXMLString(strXml, ColnEntVar, dsRtn, strerrmsg, _ScrXmlSchema)
            ' Stamps the server's current date as two-digit day, two-digit month and four-digit
            ' year joined by dashes, and takes the operating branch from evBrId. TBLCONTROL must
            ' have at least one row or these assignments throw.
            dsRtn.Tables("TBLCONTROL").Rows(0).Item("TransactionDate") = Format(Now, "dd-MM-yyyy")
            dsRtn.Tables("TBLCONTROL").Rows(0).Item("OprBrID") = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evBrId")
            ' Index 0 "-1" marks success here as in the other entry points; index 2 of the
            ' three-slot array stays Nothing.
            strsucc(0) = "-1"
            strsucc(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg)
            Return strsucc
        Catch ex As Exception
            ' A bare Throw rethrows the same exception with its stack trace intact; every Catch in
            ' this class does this, some after a cleanup step.
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Request values copied out of ColnEntVar. They keep their last value between calls on the
    ''' same instance, so a method that skips FnAssgnEvToStr still sees the previous request's
    ''' values in any field it does not set itself.
    ''' </summary>
    Dim strCrtdBy, StrMnuId, strerrmsg1, SelectedItems, StrChrgId As String
    Dim strapprove As String
    Dim strPKID As String

    Dim StrBrId As String
    Dim strchecksum As String
    Dim StrCommitFld As String
    Dim stradd, strCrtdDtTime As String

    ''' <summary>
    ''' Running message list for the current call. FuncGetXMLString receives it at the start of each
    ''' entry point, each FuncAppendMessage returns it with one more coded entry, and the reply
    ''' carries it.
    ''' </summary>
    Dim strerrmsg As String
    Dim strlang As String

    ''' <summary>
    ''' strOPRTN holds the operation tag from evOprtnTag, which FnSetToDB and FnFetchFrmDB branch
    ''' on. strUnqID is the connection key, and strScrMnVal holds the ledger number used as the
    ''' record key.
    ''' </summary>
    Dim strTblName, strOPRTN As String, strUnqID As String, strScrMnVal As String, strMsgID, StrFldNm As String, StrtblNm As String
    Dim mode As String, strconn As String
    Dim strPrdId As String, StrDispFld As String
    Dim strSellerCode As String, StrMsgParam As String
    Dim strscreenxml As String, StrOprBrId As String, strtxnflag As String
    Public Property ParentScrId() As String
        Get
            Return _ParentScrId
        End Get
        Set(ByVal value As String)
            _ParentScrId = value
        End Set
    End Property
    ''' <summary>
    ''' FnSetToDB overwrites the backing field with the evScrId value, so a value set through this
    ''' property does not survive that call.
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
    Dim strScrID As String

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
    Dim tranmode1, tranmode2 As Boolean
    ''' <summary>
    ''' Each name in a multi-name As New declaration gets its own DataSet. dsRtn is reloaded by
    ''' every entry point and is the set the reply is rendered from; FnFetchFrmDB may replace it
    ''' outright with a stored copy.
    ''' </summary>
    Dim dsRtn, dsBy, ds, DsSel, dss, dsdraft, dsChrgTmp, dsnew, DsObj, dsAddRef, dsAdd, dsDesc As New DataSet
    Dim dssnew, dssupd, dsreturn, dsOM As New DataSet
    Dim DRW As Data.DataRow
    Dim dradd As Data.DataRow
    Private _ParentMnuId As String
    Private _ScrXmlSchema As String
    Private _ParentXML As String
    Private strScrChangXML As String
    ''' <summary>
    ''' Reply arrays shared across calls. StrRet is returned by several branches, and any slot a
    ''' branch does not assign still holds what an earlier call left there.
    ''' </summary>
    Dim StrRet(2) As String
    Dim StrUnRet(2) As String
    Dim StrAddRet(2) As String
    Dim StrRetLcl(2) As String
    Private _ScrXmlCaption As String
    Private _ParentScrId As String
    Dim strChargeID(2) As String
    Dim Ret(2) As String
    Dim RetDesc(2) As String
    Dim strLclRet(2) As String
    Dim strAppRet(2) As String
    Dim StrSelChkLstItems() As String
    Dim inti As Int32
    Dim IntVald As Int32
    Dim strScrMVal As String
    Dim stropbrid As String
    Dim strDtTime As String


    ''' <summary>
    ''' Parses the request into DS and ColnEntVar and copies the environment values into fields. It
    ''' reads the ColnEntVar field directly, which is the same array every caller passes as Coln. It
    ''' leaves the connection string in strconn for the later FuncCreateConnection call.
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

            ' The connection key joins user, menu and date-time. With user "U7", menu "M12" and
            ' date-time "10 30", the joined text "U7M1210 30" becomes "U7M121030" once the next
            ' line removes the space.
            strUnqID = strCrtdBy & StrMnuId & strCrtdDtTime

            strUnqID = Replace(strUnqID, " ", "")

            strUsrID = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evUsrId")
            strDtTime = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evDateTime")

        Catch ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Saves the screen data according to strOPRTN: NC or GC create the record, MC modifies it, A
    ''' approves the pending copy and R rejects it. Each branch appends a coded message and commits
    ''' or rolls back on the data layer's answer. The reply array carries "-1" or "0" in index 0 on
    ''' most paths and the reply XML in index 1.
    ''' </summary>
    Public Function FnSetToDB(ByVal strXml As String, ByVal AllowOverride As String) As String()
        Dim DSet, dsdetail, dsauth, dsAdd As New DataSet

        Try
            Dim StrRetLcl(2) As String
            Dim strdatref As String
            Dim StrCrDr As String
            Dim StrRtnMsgID As String = "0"
            Dim usrId As String
            ' This local hides the StrAcctID field, so this method leaves the field unchanged.
            Dim StrAcctID As String

            StrCommitFld = "-1"
            Dim strTxnDt As String
            Call FnAssgnEvToStr(strXml, ColnEntVar, ds)
            objXMLMsg.FuncGetXMLString(strXml, ColnEntVar, dsRtn, strerrmsg, _ScrXmlSchema)
            Dim strLedgerNo As String
            Dim StrLodNo As String
            Dim strInterestAmount As String
            Dim strPrincipleAmount As String
            Dim strTransactionDate As String
            Dim strJVNo As String
            Dim strValueDate As String

            ' Reads seven detail values from the first row of the first table before any
            ' connection opens. A missing column, an empty table or a DBNull value, which cannot
            ' convert to String, throws here.
            strLedgerNo = dsRtn.Tables(0).Rows(0).Item("LedgerNo")
            strLodNo = dsRtn.Tables(0).Rows(0).Item("LODNo")
            strInterestAmount = dsRtn.Tables(0).Rows(0).Item("InterestAmount")
            strPrincipleAmount = dsRtn.Tables(0).Rows(0).Item("PrincipalAmount")
            strTransactionDate = dsRtn.Tables(0).Rows(0).Item("TransactionDate")
            strJVNo = dsRtn.Tables(0).Rows(0).Item("JVNO")
            strValueDate = dsRtn.Tables(0).Rows(0).Item("ValueDate")


            ' HDU_PK_ID comes from TBLCONTROLDEF. The ledger number in strScrMnVal is the key for
            ' the pending copy and for every data-layer call below, and StrDispFld repeats it from
            ' TBLCONTROL as the display value stored with the copy.
            strPKID = dsRtn.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID")
            strScrMnVal = dsRtn.Tables(0).Rows(0).Item("LedgerNo")


            strTblName = dsRtn.Tables(0).TableName
            StrDispFld = dsRtn.Tables("TBLCONTROL").Rows(0).Item("LedgerNo")


            strCrtdBy = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evUsrId")
            ' The parent menu id is taken from evScrId here; when it is empty, the parent-level
            ' pending-copy steps in the NC, GC and MC branches are skipped.
            _ParentMnuId = objBSyGen.FnRtnEntColValue(ColnEntVar, "evScrId")
            StrAcctID = dsRtn.Tables(0).Rows(0).Item("LedgerNo")
            strTxnDt = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBusnsDt")
            usrId = objBSyGen.FnRtnEntColValue(ColnEntVar, "evUsrId")
            ' Opens the connection for every tag before a branch is chosen, so the Finally block
            ' has a connection under strUnqID to commit or roll back and close.
            tranmode1 = objtxn.FuncCreateConnection(strUnqID, strconn)

            ' NC or GC creates the record inside an explicit read-committed transaction; no other
            ' branch here calls FuncBeginTransaction.
            If strOPRTN = "NC" Or strOPRTN = "GC" Then

                tranmode2 = objtxn.FuncBeginTransaction(strUnqID, TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.ReadCommited)

                ' XML snapshot of the whole screen data set, stored as the pending copy.
                strdatref = objTDll.FnDSToXML(dsRtn)


                ' The copy is inserted under the parent menu id only when FnFetchFrmUnAuth answers
                ' "0" for this ledger number and branch; any other answer leaves the store
                ' unchanged.
                If _ParentMnuId <> "" Then
                    Ret = objuna.FnFetchFrmUnAuth(strUnqID, _ParentMnuId, strScrMnVal, StrOprBrId)
                    If Ret(0) = "0" Then
                        Ret = objuna.FnInsertUnAuth(strUnqID, _ParentMnuId, strScrMnVal, StrOprBrId, StrDispFld, usrId, strTxnDt, strdatref)
                    End If
                End If


                StrCrDr = "Y"


                ' Creation receives the full dsRtn XML and the screen schema; strerrmsg is passed
                ' along as well, so the data layer may add its own messages.
                strLclRet = objdal.FuncHO_sMasterCreation(strUnqID, strCrtdBy, dsRtn.GetXml, strerrmsg, _ScrXmlSchema)

                ' Index 0 "-1" with P006 means the entry was created; index 0 "0" with E001 and
                ' rollback mean it was not, and the pending copy is not kept.
                If strLclRet(0) = "-1" Then


                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P006", "Process", objTDll.FNReadResource("P006", strlang, "MSG"), "")
                    strLclRet(0) = "-1"


                Else
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "E001", "ERROR", objTDll.FNReadResource("E001", strlang, "MSG"), "")
                    strLclRet(0) = "0"
                    objtxn.FuncRollbackTransaction(strUnqID)

                End If
            ElseIf strOPRTN = "MC" Then

                Dim P As String
                Dim P1 As String
                Dim strmsgdesc As String


                ' P is the snapshot written to the pending store; P1 is built the same way.
                P = objTDll.FnDSToXML(dsRtn)
                P1 = objTDll.FnDSToXML(dsRtn)

                ' Writes snapshot P to the pending store. With a parent menu id and a fetch answer
                ' of "0", it inserts under the parent first and then under StrMnuId only if that
                ' insert answers "-1". When the fetch answers anything else, or there is no parent
                ' id, it inserts under StrMnuId alone.
                If _ParentMnuId <> "" Then
                    strLclRet = objUnAuth.FnFetchFrmUnAuth(strUnqID, _ParentMnuId, strScrMnVal, StrOprBrId)
                    If strLclRet(0) = "0" Then
                        strLclRet = objUnAuth.FnInsertUnAuth(strUnqID, _ParentMnuId, strScrMnVal, StrOprBrId, StrAcctID, strUsrID, strTxnDt, P)


                        If strLclRet(0) = "-1" Then

                            strLclRet = objUnAuth.FnInsertUnAuth(strUnqID, StrMnuId, strScrMnVal, StrOprBrId, StrAcctID, strUsrID, strTxnDt, P)
                            If strLclRet(0) <> "-1" Then
                                strmsgdesc = "0"
                            End If


                        Else

                            strmsgdesc = "0"

                        End If
                    Else

                        strLclRet = objUnAuth.FnInsertUnAuth(strUnqID, StrMnuId, strScrMnVal, StrOprBrId, StrAcctID, strUsrID, strTxnDt, P)
                        If strLclRet(0) <> "-1" Then

                            strmsgdesc = "0"
                        End If

                    End If
                Else
                    strLclRet = objUnAuth.FnInsertUnAuth(strUnqID, StrMnuId, strScrMnVal, StrOprBrId, StrAcctID, strUsrID, strTxnDt, P)

                    If strLclRet(0) <> "-1" Then

                        strmsgdesc = "0"
                    End If


                End If

                ' The modification runs after the pending-copy steps whatever their outcome; only
                ' its own answer decides commit or rollback and the message.
                strLclRet = objdal.FuncHO_sMasterModification(strUnqID, strCrtdBy, dsRtn.GetXml, strerrmsg, _ScrXmlSchema)


                ' P001 with commit and index 0 "-1" mean the modification was saved, and E001
                ' with rollback and index 0 "0" mean it was not.
                If strLclRet(0) = "-1" Then

                    StrRet(0) = "-1"


                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P001", "Process", objTDll.FNReadResource("P001", strlang, "MSG"), "")

                    objtxn.FuncCommitTransaction(strUnqID)
                Else

                    StrRet(0) = "0"


                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "E001", "Error", objTDll.FNReadResource("E001", strlang, "MSG"), "")

                    objtxn.FuncRollbackTransaction(strUnqID)
                End If
                ' MC returns straight from here with StrRet, so the shared tail at the end of the
                ' Try is not reached; the Finally block still runs.
                StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg)

                Return StrRet


            ElseIf strOPRTN = "A" Then

                Dim strdal As String
                ' strdal is the screen snapshot handed to ApprovePartPay.
                strdal = objTDll.FnDSToXML(dsRtn)

                Dim objAppr As New WELNONOFRW.FRW.TTUnAuthorized.TTUnAuthorized
                Dim DsAuthDl As New DataSet
                Dim StrFldXML As String
                Dim objStr As New WELNONOFRW.FRW.TTDeveloper.StrManip
                Dim strLclAppRet() As String

                ' FnApprove answers "1" to go ahead with the approval. Answers "2" to "5" each map
                ' to a message code below, and any other answer adds no message.
                strLclAppRet = objAppr.FnApprove(strUnqID, StrMnuId, strScrMnVal, StrOprBrId, strUsrID, strTxnDt)
                If strLclAppRet(0) = "1" Then


                    ' For approval, the data layer's "-1" is handled as failure (rollback and
                    ' E001) and any other answer as success, the reverse of the creation and
                    ' modification checks above.
                    strLclRet = objdal.ApprovePartPay(strUnqID, strScrMnVal, strdal)
                    If strLclRet(0) = "-1" Then

                        strLclRet(0) = "0"
                        strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "E001", "Error", objTDll.FNReadResource("E001", strlang, "MSG"), "")
                        objtxn.FuncRollbackTransaction(strUnqID)
                    Else


                        ' On success the pending records for this menu and ledger number are
                        ' removed before the commit. StrRet(0) is set, but this branch returns
                        ' strLclRet from the end of the method, so index 0 of the reply is
                        ' whatever FnDelUnAuthRecs answered.
                        strLclRet = objAppr.FnDelUnAuthRecs(strUnqID, StrMnuId, strScrMnVal, strlang)


                        StrRet(0) = "-1"
                        strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P003", "Process", objTDll.FNReadResource("P003", strlang, "MSG"), "")

                        objtxn.FuncCommitTransaction(strUnqID)


                    End If
                ElseIf strLclAppRet(0) = "2" Then

                    ' StrFldXML starts as Nothing, and VB treats a Nothing string as equal to "",
                    ' so for "1" or an unlisted answer the check below adds no message.
                    StrFldXML = "P014"
                ElseIf strLclAppRet(0) = "3" Then
                    StrFldXML = "P007"
                ElseIf strLclAppRet(0) = "4" Then
                    StrFldXML = "V040"
                ElseIf strLclAppRet(0) = "5" Then
                    StrFldXML = "P008"
                End If
                If StrFldXML <> "" Then
                    strLclRet(0) = "0"
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, StrFldXML, "Process", objStr.FNReadResource(StrFldXML, strlang, "MSG"), "")
                End If
            End If

            'FORREJECT

            If strOPRTN = "R" Then
                Dim strdal1 As String

                ' Rejection follows the approval pattern. An answer of "-1" from FnRejectPartPay
                ' is failure, with rollback and E001; any other answer removes the pending
                ' records, adds P004 and commits. R is tested after the If chain above, which has
                ' no R branch.
                strdal1 = objTDll.FnDSToXML(dsRtn)

                strLclRet = objdal.FnRejectPartPay(strUnqID, strScrMnVal, strdal1)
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

                ' Rejection returns StrRet here, so only NC, GC, A and tags matching no branch
                ' reach the shared tail.
                StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg)
                Return StrRet
            End If


            ' Shared tail: stores the final screen XML in strScrChangXML and returns strLclRet
            ' with the reply in index 1. For a tag that matches no branch no data call is made,
            ' and index 0 is whatever strLclRet held from an earlier call.
            strScrChangXML = objTDll.FnDSToXML(dsRtn)
            strLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg)
            Return strLclRet
        Catch ex As Exception
            ' Marks the call as failed so the Finally block rolls back before the exception leaves
            ' the method.
            StrCommitFld = "0"
            Throw
        Finally
            ' StrCommitFld is set to "-1" at the start of FnSetToDB and to "0" only by an
            ' exception, so this takes the commit branch unless an exception was thrown. Any
            ' commit or rollback inside the branches runs first, and the connection is closed in
            ' every case.
            If StrCommitFld = "-1" Then
                objtxn.FuncCommitTransaction(strUnqID)
            Else
                objtxn.FuncRollbackTransaction(strUnqID)
            End If
            objtxn.FuncCloseConnection(strUnqID)
        End Try
    End Function


    ''' <summary>
    ''' Reads branch, product and account from the first rows of CUS_tCusMst and CUS_tShrAcctMst.
    ''' When the incoming strLclRet(0) is "0", it carries strLclRet(1) into strerrmsg. The loop
    ''' turns each row of a child result into an ERROR message built from its ERRORNO and VALUE
    ''' columns, keeping the running text in strLclRet(1).
    ''' </summary>
    Public Function FnChkChildApproval(ByVal strUnqID As String, ByVal ds As DataSet, ByRef strLclRet() As String) As String()
        Try
            Dim dsChild As DataSet
            Dim StrAcctID, strLogDate As String
            Dim intRowCnt As Integer
            Dim strChildRet(2) As String
            Dim strMsgDesc As String

            strLogDate = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evBusnsDt")

            ' Both tables must exist in ds with a row; a missing table makes the name lookup yield
            ' Nothing, and the row access then throws.
            StrBrId = ds.Tables("CUS_tCusMst").Rows(0).Item("BrID")
            strPrdId = ds.Tables("CUS_tShrAcctMst").Rows(0).Item("PrdID")
            StrAcctID = ds.Tables("CUS_tShrAcctMst").Rows(0).Item("AcctID")


            If strLclRet(0) = "0" Then
                strerrmsg = strLclRet(1)

            End If

            dsChild = New DataSet

            If strChildRet(0) = "0" Then

                dsChild = objTDll.FnXMLToDS(strChildRet(1), "")

                For intRowCnt = 0 To dsChild.Tables(0).Rows.Count - 1

                    strLclRet(0) = strChildRet(0)
                    ' The message text for ERRORNO is read in the user's language, then
                    ' FnAssgnMsgParam fills its parameters from VALUE.
                    strerrmsg1 = objTDll.FNReadResource(dsChild.Tables(0).Rows(intRowCnt).Item("ERRORNO"), strlang, "MSG")
                    strMsgDesc = WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage.FnAssgnMsgParam(dsChild.Tables(0).Rows(intRowCnt).Item("VALUE"), strerrmsg1)
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, dsChild.Tables(0).Rows(intRowCnt).Item("ERRORNO"), "ERROR", strMsgDesc, "")
                    strLclRet(1) = strerrmsg
                Next
            End If


        Catch ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Loads data for the screen according to strOPRTN. M fetches a record for modification, N
    ''' assigns a new ledger number, U loads a pending copy and V fetches a record for viewing. It
    ''' opens a connection without beginning a transaction and closes it in Finally. Index 0 of the
    ''' reply is "-1" for success and "0" for a failed lookup, and the M branch can also answer "1".
    ''' </summary>
    Public Function FnFetchFrmDB(ByVal strXml As String, Optional ByVal AllowOverride As Boolean = False) As String()


        Try

            Call FnAssgnEvToStr(strXml, ColnEntVar, ds)
            objXMLMsg.FuncGetXMLString(strXml, ColnEntVar, dsRtn, strerrmsg, _ScrXmlSchema)


            ' Rebuilt from the same three fields as in FnAssgnEvToStr but without removing spaces,
            ' so when evDateTime contains a space this key differs from the one FnAssgnEvToStr
            ' built.
            strUnqID = strCrtdBy & StrMnuId & strCrtdDtTime

            Dim StrAcctID As String
            StrAcctID = dsRtn.Tables(0).Rows(0).Item("LedgerNo")
            strPKID = dsRtn.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID")
            strScrMnVal = dsRtn.Tables(0).Rows(0).Item("LedgerNo")
            strSellerCode = dsRtn.Tables("TBLCONTROL").Rows(0).Item("LedgerNo")
            strTblName = dsRtn.Tables(0).TableName
            StrDispFld = dsRtn.Tables("TBLCONTROL").Rows(0).Item("LedgerNo")

            tranmode1 = objtxn.FuncCreateConnection(strUnqID, strconn)

            ' M checks first with FnWhterFrModifyPartInt. Only "-1" lets the record load; any
            ' other answer returns index 0 "0" with a validation message.
            If strOPRTN = "M" Then
                objBL.ScrXmlSchema = _ScrXmlSchema
                Dim strmasteradd As String
                strmasteradd = objdal.FnWhterFrModifyPartInt(strUnqID, strScrMnVal)
                If strmasteradd = "-1" Then

                    ' On "-1" the seven detail columns are copied from the first row of the
                    ' selected data into the first row of dsRtn, replacing what the request
                    ' carried.
                    strLclRet = objdal.FuncHO_sSelPartPayment(strUnqID, StrAcctID, AllowOverride)
                    If strLclRet(0) = "-1" Then
                        Dim dsGR As New DataSet
                        dsAdd = New DataSet
                        dsAdd = objTDll.FnXMLToDS(strLclRet(1), "")
                        Dim DRW As Data.DataRow
                        DRW = dsRtn.Tables("TBLCONTROL").Rows(0)

                        dsRtn.Tables(0).Rows(0).Item("LedgerNo") = dsAdd.Tables(0).Rows(0).Item("LedgerNo")
                        dsRtn.Tables(0).Rows(0).Item("LODNo") = dsAdd.Tables(0).Rows(0).Item("LODNo")
                        dsRtn.Tables(0).Rows(0).Item("InterestAmount") = dsAdd.Tables(0).Rows(0).Item("InterestAmount")

                        dsRtn.Tables(0).Rows(0).Item("PrincipalAmount") = dsAdd.Tables(0).Rows(0).Item("PrincipalAmount")
                        dsRtn.Tables(0).Rows(0).Item("TransactionDate") = dsAdd.Tables(0).Rows(0).Item("TransactionDate")
                        dsRtn.Tables(0).Rows(0).Item("JVNO") = dsAdd.Tables(0).Rows(0).Item("JVNO")
                        dsRtn.Tables(0).Rows(0).Item("ValueDate") = dsAdd.Tables(0).Rows(0).Item("ValueDate")

                        StrRet(0) = "-1"
                        DRW = Nothing
                    End If

                    ' A select answer of "0" returns index 0 "1" with message V017. Every other
                    ' answer, "-1" or not, returns "-1", and both paths return before the shared
                    ' reply at the end.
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

                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "V194", "VALIDATION", objTTDepr.FNReadResource("V038", "en-US", "MSG"), "")
                    StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg)
                    StrRet(0) = "0"
                    Return StrRet
                End If

            ElseIf strOPRTN = "N" Then

                objBL.ScrXmlSchema = _ScrXmlSchema
                ' N only fills the ledger number in TBLCONTROL from sequence purpose "PP". The
                ' branch passed to the sequence comes from the StrBrId field, which FnFetchFrmDB
                ' itself does not set.
                dsRtn.Tables("TBLCONTROL").Rows(0).Item("LedgerNo") = FnGetAutoNum(strUnqID, "PP")
                StrRet(0) = "-1"


            ElseIf strOPRTN = "U" Then
                Dim GRUn() As String
                Dim PONTmpCode As String

                ' U looks up the pending copy by HDU_PK_ID. The answer is XML whose first cell
                ' holds the stored screen XML, so it is parsed twice and the inner result replaces
                ' dsRtn, making the reply show the stored copy instead of the request.
                PONTmpCode = dsRtn.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID")
                GRUn = objUnAuth.FnGETUnAuth(strUnqID, PONTmpCode)

                If GRUn(0) = "-1" Then
                    dsRtn = objTTDepr.FnXMLToDS(GRUn(1), "")
                    dsRtn = objTTDepr.FnXMLToDS(dsRtn.Tables(0).Rows(0).Item(0), "")

                    StrRet(0) = "-1"

                Else


                    ' No stored copy: message V017 and index 0 "0".
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "V017", "PROCESS", objTTDepr.FNReadResource("V017", strlang, "MSG"), "")
                    StrRet(0) = "0"

                End If



            ElseIf strOPRTN = "V" Then

                Dim DsLnBehDtls, DsIntDtls, dsPigmyFetch, dss, ds1 As New DataSet

                Dim strOutPut As String


                ' V loads the record only when FnIDCheckPartPay answers "-1"; any other answer,
                ' "0" included, reaches the Else with P019 and index 0 "0".
                strOutPut = objdal.FnIDCheckPartPay(strUnqID, strScrMnVal)

                If strOutPut = "0" Then
                    strLclRet(0) = "0"
                End If

                If strOutPut = "-1" Then
                    ' StrRet takes the select's own array here. After a successful select, index 0
                    ' therefore stays "-1" even when the result has no rows and nothing is copied.
                    StrRet = objdal.FuncHO_sSelPartPayment(strUnqID, StrAcctID, AllowOverride)

                    If StrRet(0) = "-1" Then

                        Dim Scheme As New DataSet
                        Dim dsSchemeGrid As New DataSet

                        dss = objTDll.FnXMLToDS(StrRet(1), "")

                        ds1 = New DataSet
                        ds1 = objTDll.FnXMLToDS(StrRet(1), "")

                        ' dss and ds1 are two parses of the same XML; the row check uses the table
                        ' named "Table", while the copy reads the first table.
                        If dss.Tables.Contains("Table") Then
                            If dss.Tables("Table").Rows.Count > 0 Then

                                dsRtn.Tables(0).Rows(0).Item("LedgerNo") = ds1.Tables(0).Rows(0).Item("LedgerNo")
                                dsRtn.Tables(0).Rows(0).Item("LODNo") = ds1.Tables(0).Rows(0).Item("LODNo")
                                dsRtn.Tables(0).Rows(0).Item("InterestAmount") = ds1.Tables(0).Rows(0).Item("InterestAmount")

                                dsRtn.Tables(0).Rows(0).Item("PrincipalAmount") = ds1.Tables(0).Rows(0).Item("PrincipalAmount")
                                dsRtn.Tables(0).Rows(0).Item("TransactionDate") = ds1.Tables(0).Rows(0).Item("TransactionDate")
                                dsRtn.Tables(0).Rows(0).Item("JVNO") = ds1.Tables(0).Rows(0).Item("JVNO")
                                dsRtn.Tables(0).Rows(0).Item("ValueDate") = ds1.Tables(0).Rows(0).Item("ValueDate")


                                If StrRetLcl(0) = "-1" Then
                                    dsRtn = objTDll.FnXMLToDS(StrRetLcl(1), "")

                                End If


                                StrRet(0) = "-1"
                            End If
                        Else

                        End If
                    End If
                Else
                    StrRet(0) = "0"

                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P019", "PROCESS", objTDll.FNReadResource("P019", strlang, "MSG"), "")

                End If


            End If

            ' Every tag, failed lookups included, replies with evTaskName set to ChkLstBoxLoad.
            objWELNONOGEN.FnChngEntColValues(ColnEntVar, "evTaskName", "ChkLstBoxLoad")
            StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg)

            Return StrRet

        Catch ex As Exception

            Throw
        Finally
            ' Closes the connection opened above on every path, including the returns from inside
            ' the M branch.
            objtxn.FuncCloseConnection(strUnqID)
        End Try
    End Function

    ''' <summary>
    ''' Deletes the record whose ledger number is in the request. It reads its environment values
    ''' itself rather than through FnAssgnEvToStr and builds strUnqID without removing spaces. It
    ''' opens a connection without an explicit transaction begin, then commits or rolls back on
    ''' FnDeleteFilePay's answer before Finally closes the connection.
    ''' </summary>
    Public Function FnDeleteFrmDB(ByVal strXml As String, Optional ByVal AllowOverride As Boolean = False) As String()

        Dim strLogDT As String
        ' This local StrRet hides the field, so the reply array starts empty on each call.
        Dim StrRet(2) As String

        Try


            Call objXMLMsg.FuncGetXMLString(strXml, ColnEntVar, dsRtn, strerrmsg, _ScrXmlSchema)

            strScrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evScrId")
            strUsrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evUsrId")
            strOPRTN = objBSyGen.FnRtnEntColValue(ColnEntVar, "evOprtnTag")
            StrMnuId = objBSyGen.FnRtnEntColValue(ColnEntVar, "evMnuId")
            strLogDT = objBSyGen.FnRtnEntColValue(ColnEntVar, "evLogDt")
            strLogDtTime = objBSyGen.FnRtnEntColValue(ColnEntVar, "evDateTime")
            StrOprBrId = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBrID")
            strlang = objBSyGen.FnRtnEntColValue(ColnEntVar, "evUsrBrwLang")
            StrBrId = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBrId")
            strUnqID = strUsrID & StrMnuId & strLogDtTime
            strconn = objBConfg.GetCnStr

            objtxn.FuncCreateConnection(strUnqID, strconn)

            Dim strTblNme, strFldNme, strDelAcctId, strahcdel As String

            strTblNme = "INT_tAcctMst"
            strFldNme = dsRtn.Tables(0).Rows(0).Item("LedgerNo")
            strDelAcctId = dsRtn.Tables(0).Rows(0).Item("LedgerNo")


            'Delete from DAL Layer
            strLclRet = objdal.FnDeleteFilePay(strUnqID, strDelAcctId, strahcdel)


            ' As with approval and rejection, "-1" from the data layer is handled as failure. Any
            ' other answer removes the pending records for this menu and ledger number, adds P002
            ' and commits.
            If strLclRet(0) = "-1" Then

                StrRet(0) = "0"
                strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "E001", "Error", objTDll.FNReadResource("E001", strlang, "MSG"), "")
                objtxn.FuncRollbackTransaction(strUnqID)
            Else


                strLclRet = objuna.FnDelUnAuthRecs(strUnqID, StrMnuId, strFldNme, strlang)


                StrRet(0) = "-1"
                strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P002", "Process", objTDll.FNReadResource("P002", strlang, "MSG"), "")


                objtxn.FuncCommitTransaction(strUnqID)

            End If
            StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg)

            Return StrRet

        Catch ex As Exception
            Throw
        Finally
            objtxn.FuncCloseConnection(strUnqID)
        End Try

    End Function

    ''' <summary>
    ''' Copies SellerCode from the first row of a description data set into a DSellerCode column on
    ''' the first row of FAM_tMasterCreation. It adds that column only when the description answer's
    ''' index 0 is "-1".
    ''' </summary>
    Private Function FnAssignDescrFlds(ByVal ds As DataSet)
        Dim strSuccess() As String

        Try
            Dim DSDescr As DataSet
            DSDescr = New DataSet
            If strSuccess(0) = "-1" Then

                DSDescr = objTheDll.FnXMLToDS(strSuccess(1), "")
                ds.Tables("FAM_tMasterCreation").Columns.Add("DSellerCode")


            End If
            ds.Tables("FAM_tMasterCreation").Rows(0).Item("DSellerCode") = DSDescr.Tables(0).Rows(0).Item("SellerCode")
        Catch ex As Exception
            Throw
        End Try
    End Function


    ''' <summary>
    ''' Returns list items for a purpose as XML. It opens a connection under strUnqID for the query
    ''' and closes it in Finally, and only the LCharge purpose adds a condition.
    ''' </summary>
    Public Function FnRtnListItem(ByVal strPurpose As String, ByVal strxml As String) As String

        Try
            Dim colCondList As New Collection
            Dim colPrm As New Collection
            Dim Objds As New DataSet

            ' FnAssgnEvToStr loads the request into the ds field and sets strUnqID and strconn,
            ' which the connection below needs.
            Call FnAssgnEvToStr(strxml, ColnEntVar, ds)

            objtxn.FuncCreateConnection(strUnqID, strconn)


            If strPurpose = "LCharge" Then
                ' For LCharge, the product id condition comes from the first row of
                ' CUS_tShrAcctMst, and an empty table or a DBNull PrdID gives "Manual". If the
                ' column is absent, strPrdId keeps its previous value and the condition is still
                ' added.
                If ds.Tables("CUS_tShrAcctMst").Columns.Contains("PrdID") = True Then

                    If ds.Tables("CUS_tShrAcctMst").Rows.Count > 0 Then
                        If Not IsDBNull(ds.Tables("CUS_tShrAcctMst").Rows(0).Item("PrdID")) Then
                            strPrdId = ds.Tables("CUS_tShrAcctMst").Rows(0).Item("PrdID")
                        Else
                            strPrdId = "Manual"
                        End If
                    Else

                        strPrdId = "Manual"

                    End If


                End If

                colCondList.Add("@P_PrdID")
                colPrm.Add(strPrdId)


            End If
            ' FuncInitComp is called before each list query.
            ObjWELNONO.FuncInitComp()

            DsObj = ObjWELNONO.FnRtnListItem(strUnqID, strPurpose, colPrm, colCondList)
            ' The list comes back as a DataSet and is returned as XML; purposes other than LCharge
            ' pass empty condition and parameter collections.
            FnRtnListItem = objTDll.FnDSToXML(DsObj)
            Return FnRtnListItem
        Catch ex As Exception
            Throw
        Finally
            objtxn.FuncCloseConnection(strUnqID)
        End Try
    End Function


    ''' <summary>
    ''' Answers a UI event by echoing the request. It parses the request into dsOM, refreshes the
    ''' environment fields and opens a connection under strUnqID. It returns index 0 "-1" with dsOM
    ''' rendered back, and makes no data call on that connection before Finally closes it.
    ''' </summary>
    Public Function FnCallFrmUIEvent(ByVal xmlstr As String, ByVal ctrlname As String, ByVal Eventname As String, Optional ByVal AllowOverride As Boolean = False)
        Try
            Dim FnResRtn As New DataSet
            Dim FnResAcctInfo As New DataSet
            Dim dsnew, dsAcctDet As New DataSet
            Dim Stracctchldrel(2) As String
            Dim DSResdetFetch, dstransdet As New DataSet
            Dim StrRetODAcct(2) As String
            Dim dsChrgDtls As New DataSet
            Dim strLogDt, strDate, strUserId, strLogDtTm As String

            strLclRet(0) = "-1"

            Call FnAssgnEvToStr(xmlstr, ColnEntVar, ds)

            Dim StrRet(2) As String

            objXMLMsg.FuncGetXMLString(xmlstr, ColnEntVar, dsOM, strerrmsg, _ScrXmlSchema)


            strUserId = objBSyGen.FnRtnEntColValue(ColnEntVar, "evUsrId")
            StrMnuId = objBSyGen.FnRtnEntColValue(ColnEntVar, "evMnuId")

            strLogDt = objBSyGen.FnRtnEntColValue(ColnEntVar, "evLogDt")
            strLogDtTm = objBSyGen.FnRtnEntColValue(ColnEntVar, "evDateTime")
            strDate = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBusnsDt")
            strlang = objBSyGen.FnRtnEntColValue(ColnEntVar, "evUsrBrwLang")
            strOPRTN = objBSyGen.FnRtnEntColValue(ColnEntVar, "evOprtnTag")

            ' Key built without removing spaces, unlike in FnAssgnEvToStr, so this call opens its
            ' connection under a key that can differ from the one FnAssgnEvToStr has just set.
            strUnqID = strUserId & StrMnuId & strLogDtTm

            strconn = objBConfg.GetCnStr

            objtxn.FuncCreateConnection(strUnqID, strconn)

            StrRet(0) = "-1"
            StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, strerrmsg)
            Return StrRet

        Catch ex As Exception
            objtxn.FuncCloseConnection(strUnqID)
            Throw
        Finally
            objtxn.FuncCloseConnection(strUnqID)
        End Try

    End Function
    ''' <summary>
    ''' Appends one TBLOMTASK row per control, with flags set by mode and by whether strCons is "I".
    ''' Rows are added to the caller's DataSet object, and the table must already exist with the
    ''' seven flag columns FntaskMember creates.
    ''' </summary>
    Public Function Fntask(ByVal ds As DataSet, Optional ByVal strmode As String = "", Optional ByVal strCons As String = "I") As DataSet
        Try
            Dim DsAcctTyp As Boolean = False
            ' U and H both become ReadOnly, so they get the same flags.
            If strmode = "U" Then
                strmode = "ReadOnly"
            End If
            If strmode = "H" Then
                strmode = "ReadOnly"
            End If
            ' AM adds two rows, for TXTConstCode and TXTPrdID, on top of the rows added below,
            ' since AM is not ReadOnly.
            If strmode = "AM" Then

                FnTaskGroup(ds, "TXTConstCode", "y", "y", "y", "n", "n", Nothing, True)
                FnTaskGroup(ds, "TXTPrdID", "y", "y", "y", "n", "n", Nothing, True)

            End If

            ' The same 17 controls get one of four flag sets. Editable with "I" gives ENABLE and
            ' VISIBLE; editable otherwise gives ROWHIDE only; ReadOnly with "I" gives VISIBLE and
            ' READONLY; ReadOnly otherwise gives READONLY and ROWHIDE. For example, mode "H" with
            ' strCons "X" writes n, n, y, y, n for each control.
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

        Catch ex As Exception
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Rebuilds TBLOMTASK and fills it with member-detail flags chosen by customer type, mode and
    ''' the repatriation value. It returns no table; the rows land in the caller's ds.
    ''' </summary>
    Public Function FntaskMember(ByVal ds As DataSet, Optional ByVal strCusType As String = "", Optional ByVal strmode As String = "") As DataSet
        Dim dtrow As DataRow
        Dim cols As DataColumnCollection
        Dim strtaskname As String
        Try
            Dim DsAcctTyp As Boolean = False
            ' Remove throws if ds has no TBLOMTASK table, so the caller's data set must already
            ' carry one. The table is rebuilt empty, with one blank row and seven string columns.
            ds.Tables.Remove("TBLOMTASK")
            ds.Tables.Add("TBLOMTASK")
            ' This blank row stays blank. FnTaskGroup with IsNewDataRow True writes to index
            ' Rows.Count, so the first call here computes 0 + 1 = 1, adds a row and fills row 1,
            ' leaving row 0 empty.
            dtrow = ds.Tables("TBLOMTASK").NewRow()
            ds.Tables("TBLOMTASK").Rows.Add(dtrow)
            cols = ds.Tables("TBLOMTASK").Columns
            With cols
                .Add("CTLID", Type.GetType("System.String"))
                .Add("ENABLE", Type.GetType("System.String"))
                .Add("VISIBLE", Type.GetType("System.String"))
                .Add("READONLY", Type.GetType("System.String"))
                .Add("ROWHIDE", Type.GetType("System.String"))
                .Add("CLEARCTL", Type.GetType("System.String"))
                .Add("FOCUSTOCTRL", Type.GetType("System.String"))
            End With

            strtaskname = ""

            ' Only "Mem" and "NonMem" produce rows; any other customer type leaves the table with
            ' just the blank row.
            If strCusType = "Mem" Then

                strtaskname = "ShowMemDet"
            ElseIf strCusType = "NonMem" Then

                strtaskname = "HideMemDet"
            Else
                strtaskname = ""
            End If
            If strmode = "U" Then
                strmode = "ReadOnly"
            End If
            If strmode = "H" Then
                strmode = "ReadOnly"
            End If
            If strtaskname = "ShowMemDet" Then
                If strmode = "ReadOnly" Then

                    FnTaskGroup(ds, "TXTAltID", "n", "y", "n", "n", "n", Nothing, True)
                    FnTaskGroup(ds, "TXTPrdID", "n", "y", "n", "n", "n", Nothing, True)
                    FnTaskGroup(ds, "LBLAcctID", "n", "y", "y", "n", "n", Nothing, True)

                    FnTaskGroup(ds, "CBOWhetherRepatriate", "n", "y", "y", "n", "n", Nothing, True)
                    FnTaskGroup(ds, "CBOAcctCyID", "n", "y", "n", "n", "n", Nothing, True)
                    FnTaskGroup(ds, "CKLChargeId", "n", "y", "n", "n", "n", Nothing, True)

                    ' The repatriation controls are shown when the first row of CUS_tShrAcctMst
                    ' has WhetherRepatriate "Yes"; otherwise they get VISIBLE "n" and ROWHIDE "y".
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
            Else
                ' HideMemDet ignores strmode and hides the member controls with VISIBLE "n" and
                ' ROWHIDE "y", keeping ENABLE "y".
                If strtaskname = "HideMemDet" Then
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
            End If

        Catch ex As Exception
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Schema passed to every FuncGetXMLString call and to the creation and modification calls in
    ''' FnSetToDB; objBL receives it in FnFetchFrmDB for M and N.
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
    ''' Returns the next value of a sequence for a purpose. It sets the sequence up the first time
    ''' it is used and reads the result from the Value column of the sequence's XML answer.
    ''' </summary>
    Public Function FnSeqNoGen(ByVal strUnqID As String, ByVal Purpose As String, ByVal strlocation As String, Optional ByVal strPrefx As String = "", Optional ByVal strSuffx As String = "") As String
        Try
            Dim strValue, strret As String
            With objseq
                strValue = .GetCurrentValue(strUnqID, Purpose)

                ' An empty current value sets the sequence up with the fixed settings shown and
                ' draws the first value using the prefix and suffix. An existing sequence draws
                ' with strlocation as the third argument, so prefix and suffix take part only in
                ' that first draw.
                If strValue = "" Then

                    .InitializeSeqProperties(strUnqID, Purpose, 1, 1, "", "", 1)
                    strret = .GetNextValue(strUnqID, Purpose, strPrefx, strSuffx)
                    Return objTDll.FnXMLToDS(strret, "").Tables(0).Rows(0).Item("Value")
                End If

                strret = .GetNextValue(strUnqID, Purpose, strlocation)
                Return objTDll.FnXMLToDS(strret, "").Tables(0).Rows(0).Item("Value")
            End With
        Catch ex As Exception
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Writes one row of control flags into TBLOMTASK: a control id, five single-character flags
    ''' and an optional focus target. It either appends a new row or overwrites the last one.
    ''' </summary>
    Public Function FnTaskGroup(ByRef dsTask As DataSet, ByVal CtlID As String, Optional ByVal yRnEnable As Char = Nothing, Optional ByVal yRnVisible As Char = Nothing, Optional ByVal yRnReadOnly As Char = Nothing, Optional ByVal yRnRowHide As Char = Nothing, Optional ByVal yRnClearCtl As Char = Nothing, Optional ByVal FocusToCtlID As String = Nothing, Optional ByVal IsNewDataRow As Boolean = False)
        Try
            ' With IsNewDataRow False, the last existing row is overwritten; on an empty table the
            ' index is -1 and the write throws.
            Dim intIndex As Integer = dsTask.Tables("TBLOMTASK").Rows.Count - 1

            If IsNewDataRow Then

                intIndex = intIndex + 1

                ' Worked case: a table with 3 rows gives intIndex 2 + 1 = 3, and since 3 <= 3 a
                ' fourth row is added and filled.
                If dsTask.Tables("TBLOMTASK").Rows.Count <= intIndex Then
                    Dim dtRowAcct As DataRow = dsTask.Tables("TBLOMTASK").NewRow()
                    dsTask.Tables("TBLOMTASK").Rows.Add(dtRowAcct)
                End If
            End If

            dsTask.Tables("TBLOMTASK").Rows(intIndex).Item("CTLID") = CtlID

            ' An omitted Char flag is Nothing, which is Chr(0), and writes "". Any other
            ' character, not just "y" or "n", is written as given. For FocusToCtlID, VB treats ""
            ' as equal to Nothing, so both give "".
            If Not yRnEnable = Nothing Then
                dsTask.Tables("TBLOMTASK").Rows(intIndex).Item("ENABLE") = yRnEnable
            Else
                dsTask.Tables("TBLOMTASK").Rows(intIndex).Item("ENABLE") = ""
            End If

            If Not yRnVisible = Nothing Then
                dsTask.Tables("TBLOMTASK").Rows(intIndex).Item("VISIBLE") = yRnVisible
            Else
                dsTask.Tables("TBLOMTASK").Rows(intIndex).Item("VISIBLE") = ""
            End If

            If Not yRnReadOnly = Nothing Then
                dsTask.Tables("TBLOMTASK").Rows(intIndex).Item("READONLY") = yRnReadOnly
            Else
                dsTask.Tables("TBLOMTASK").Rows(intIndex).Item("READONLY") = ""
            End If

            If Not yRnRowHide = Nothing Then
                dsTask.Tables("TBLOMTASK").Rows(intIndex).Item("ROWHIDE") = yRnRowHide
            Else
                dsTask.Tables("TBLOMTASK").Rows(intIndex).Item("ROWHIDE") = ""
            End If

            If Not yRnClearCtl = Nothing Then
                dsTask.Tables("TBLOMTASK").Rows(intIndex).Item("CLEARCTL") = yRnClearCtl
            Else
                dsTask.Tables("TBLOMTASK").Rows(intIndex).Item("CLEARCTL") = ""
            End If

            If Not FocusToCtlID = Nothing Then
                dsTask.Tables("TBLOMTASK").Rows(intIndex).Item("FOCUSTOCTRL") = FocusToCtlID
            Else
                dsTask.Tables("TBLOMTASK").Rows(intIndex).Item("FOCUSTOCTRL") = ""
            End If
        Catch ex As Exception
            Throw
        End Try
    End Function


    ''' <summary>
    ''' Draws the next reference number for a purpose and branch, then passes it to SetNextValue. If
    ''' the sequence answer has no table or no row, nothing is returned, so the caller receives
    ''' Nothing.
    ''' </summary>
    Private Function FnSetAutoNum(ByVal strUnqID As String, ByVal strPurpose As String, ByVal strBranch As String)

        Dim dsrefID As New DataSet
        Dim dsrefNo As New DataSet
        Dim strTDrefNO As String


        Try
            Dim strrefID As String
            With objseq
                dsrefID = objTDll.FnXMLToDS(.GetNextValue(strUnqID, strPurpose, strBranch))
                If dsrefID.Tables.Count > 0 Then
                    If dsrefID.Tables(0).Rows.Count > 0 Then

                        strrefID = dsrefID.Tables(0).Rows(0).Item("Value")
                        dsrefNo = objTDll.FnXMLToDS(.SetNextValue(strUnqID, strrefID, strPurpose, "", strBranch))
                        ' When SetNextValue reports a Changed value other than "0", its own Value
                        ' replaces the one drawn first.
                        If dsrefNo.Tables(0).Rows(0).Item("Changed") <> "0" Then

                            strrefID = dsrefNo.Tables(0).Rows(0).Item("Value")
                        End If
                        Return strrefID
                    End If
                End If
            End With

        Catch ex As Exception
            Throw
        Finally

        End Try

    End Function
    ''' <summary>
    ''' Draws the next value for a purpose, using the branch in the StrBrId field, without calling
    ''' SetNextValue. An answer with no table throws on Tables(0), and one with no rows returns
    ''' Nothing.
    ''' </summary>
    Private Function FnGetAutoNum(ByVal strUnqID As String, ByVal strPurpose As String)

        Dim dsrefID As New DataSet
        Dim dsrefNo As New DataSet
        Dim strTDrefNO As String


        Try
            Dim strrefID As String
            With objseq


                dsrefID = objTDll.FnXMLToDS(.GetNextValue(strUnqID, strPurpose, StrBrId))
                If dsrefID.Tables(0).Rows.Count > 0 Then

                    strrefID = dsrefID.Tables(0).Rows(0).Item("Value")

                    Return strrefID
                End If
            End With

        Catch ex As Exception
            Throw
        Finally

        End Try

    End Function

    ''' <summary>
    ''' Stamps approval and audit columns onto the ITEMDET table of an address XML according to the
    ''' operation tag, then returns the set as XML. Creator and creation date are written for every
    ''' tag.
    ''' </summary>
    Private Function FnAssignAddsToDS(ByVal Purp As String, ByVal KeyFldID As String, ByVal SubID As String, ByVal strAddsXml As String, ByVal AccessdDt As String, ByVal AccessdBy As String, ByVal Oprtn As String) As String
        Dim ds As DataSet
        Try
            ds = New DataSet
            Dim StrRet() As String
            Dim strresult As String
            Dim dsAddRes As New DataTable
            StrRet = New String(2) {}

            ds = objTDll.FnXMLToDS(strAddsXml)
            'Get Approve Level
            If Oprtn = "NC" Or Oprtn = "GC" Then

                ' An FnChkApprv answer of "0" fills the approval fields as automatic, with "Auto"
                ' as approver and APPROVE "Y". Any other answer leaves approver and date empty,
                ' with APPROVE "N" and SENDTOEDIT "Y". Because FnAssignToDS skips empty values,
                ' the "" entries only add their column.
                StrRet = objuna.FnChkApprv(strUnqID, StrMnuId)
                If StrRet(0) = "0" Then
                    FnAssignToDS(ds, "LSTAPPRVDBY", "Auto", "ITEMDET")
                    FnAssignToDS(ds, "LSTAPPRVDDT", AccessdDt, "ITEMDET")
                    FnAssignToDS(ds, "APPROVE", "Y", "ITEMDET")
                    FnAssignToDS(ds, "REJECT", "N", "ITEMDET")
                    FnAssignToDS(ds, "SENDTOEDIT", "N", "ITEMDET")
                Else
                    FnAssignToDS(ds, "LSTAPPRVDBY", "", "ITEMDET")
                    FnAssignToDS(ds, "LSTAPPRVDDT", "", "ITEMDET")
                    FnAssignToDS(ds, "APPROVE", "N", "ITEMDET")
                    FnAssignToDS(ds, "REJECT", "", "ITEMDET")
                    FnAssignToDS(ds, "SENDTOEDIT", "Y", "ITEMDET")
                End If
                FnAssignToDS(ds, "PURPOSE", Purp, "ITEMDET")
                FnAssignToDS(ds, "ID", KeyFldID, "ITEMDET")
                FnAssignToDS(ds, "SUBID", SubID, "ITEMDET")
            Else
                If Oprtn = "MC" Then
                    FnAssignToDS(ds, "LSTMODBY", AccessdBy, "ITEMDET")
                    FnAssignToDS(ds, "LSTMODDT", AccessdDt, "ITEMDET")
                Else
                    ' For A, the non-"0" path sets APPROVE "Y" without approver or date. Tags
                    ' other than NC, GC, MC and A get only the creator stamps below.
                    If Oprtn = "A" Then
                        StrRet = objuna.FnChkApprv(strUnqID, StrMnuId)
                        If StrRet(0) = "0" Then
                            FnAssignToDS(ds, "LSTAPPRVDBY", "Auto", "ITEMDET")
                            FnAssignToDS(ds, "LSTAPPRVDDT", AccessdDt, "ITEMDET")
                            FnAssignToDS(ds, "APPROVE", "Y", "ITEMDET")
                            FnAssignToDS(ds, "REJECT", "N", "ITEMDET")
                            FnAssignToDS(ds, "SENDTOEDIT", "N", "ITEMDET")
                        Else
                            FnAssignToDS(ds, "APPROVE", "Y", "ITEMDET")
                            FnAssignToDS(ds, "REJECT", "N", "ITEMDET")
                            FnAssignToDS(ds, "SENDTOEDIT", "N", "ITEMDET")
                        End If
                        FnAssignToDS(ds, "PURPOSE", Purp, "ITEMDET")
                        FnAssignToDS(ds, "ID", KeyFldID, "ITEMDET")
                        FnAssignToDS(ds, "SUBID", SubID, "ITEMDET")
                    End If
                End If
            End If
            FnAssignToDS(ds, "CRTDBY", AccessdBy, "ITEMDET")
            FnAssignToDS(ds, "CRTDDT", AccessdDt, "ITEMDET")

            ' The stamped set is returned as XML in attribute form.
            strresult = objTDll.FnXMLInAttrFrmt(ds)
            Return strresult
        Catch ex As Exception
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Sets a string column on a table, adding the column when it is missing.
    ''' </summary>
    Private Function FnAssignToDS(ByRef DSet As DataSet, ByVal ItmName As String, ByVal ItmVal As String, Optional ByVal TblNumber As String = "0")
        Dim intRow As Integer
        Try
            ' TblNumber is a String, so Tables(TblNumber) looks a table up by name. The default
            ' "0" means a table named "0", not the first table; callers here pass "ITEMDET".
            If Not DSet.Tables(TblNumber).Columns.Contains(ItmName) Then
                DSet.Tables(TblNumber).Columns.Add(ItmName, Type.GetType("System.String"))
                ' A newly added column gets the value in every row. An existing column gets it
                ' only in the row indexed by the class field inti, which is 0 unless something
                ' sets it. An empty value adds the column but leaves the cells DBNull.
                For intRow = 0 To DSet.Tables(TblNumber).Rows.Count - 1
                    If Not ItmVal = "" Then DSet.Tables(TblNumber).Rows(intRow).Item(ItmName) = ItmVal.ToString
                Next
            Else
                If Not ItmVal = "" Then DSet.Tables(TblNumber).Rows(inti).Item(ItmName) = ItmVal.ToString
            End If
        Catch ex As Exception

            Throw
        End Try
    End Function

    ''' <summary>
    ''' Adds a string column to the first table and sets it on the first row. Columns.Add throws
    ''' DuplicateNameException if the column already exists, and an empty table throws at the row
    ''' write.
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
    ''' Ensures a string column exists on the named table and writes the value into every row.
    ''' Unlike FnAssignToDS, an existing column is written in all rows.
    ''' </summary>
    Private Function FnAssignToDSApp(ByRef DSet As DataSet, ByVal strItmName As String, ByVal strItmVal As String, Optional ByVal StrTblNum As String = "0")
        Dim blnItmPres As Boolean = False
        Try
            Dim inti As Integer
            ' StrTblNum is a String, so as in FnAssignToDS it selects a table by name, and the
            ' default "0" names a table called "0".
            For inti = 0 To DSet.Tables(StrTblNum).Columns.Count - 1
                If DSet.Tables(StrTblNum).Columns(inti).ColumnName = strItmName Then
                    blnItmPres = True
                    Exit For
                End If
            Next
            If Not blnItmPres Then DSet.Tables(StrTblNum).Columns.Add(strItmName, Type.GetType("System.String"))
            For inti = 0 To DSet.Tables(StrTblNum).Rows.Count - 1
                ' An empty value leaves the rows unchanged, so only the column is added.
                If Not strItmVal = "" Then DSet.Tables(StrTblNum).Rows(inti).Item(strItmName) = strItmVal.ToString
            Next
        Catch ex As Exception
            Throw
        Finally

        End Try
    End Function

End Class
End Namespace
