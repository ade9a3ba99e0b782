' Server-side logic for the supply-to-branch screen. Each request method unpacks the screen XML
' into the shared ColnEntVar collection and the dsRtn dataset, opens a database connection keyed
' by strUnqID, and calls the DAL_SupplytoBranch methods and the authorisation queue. It then packs
' dsRtn and the accumulated strerrmsg messages back into XML. FnAssgnEvToStr runs first in most
' requests because it sets strUnqID, strconn, the operation tag and the user, menu and branch
' fields that later steps read; FnDeleteFrmDB reads the same values itself. FnSetToDB saves,
' modifies, approves or rejects by operation tag, FnFetchFrmDB loads or numbers an entry, and
' FnTaskGroup, called by Fntask and FntaskMember, writes TBLOMTASK rows that tell the UI how to
' show each control. Most request methods return string arrays whose slot 0 holds a status and
' slot 1 the reply XML, and nearly all state lives in instance fields, so the order of calls on
' one instance matters.
Imports WELNONO.DAL_INTACCTS
Imports WELNONOFRW.FRW.TTDraft
Imports WELNONO.DAL_WELNONO
Imports WELNONOFRW.FRW.TTDataAccess
Imports WELNONO.DAL_RP
Imports WELNONO.DAL_REVALUATION
Imports WELNONOFRW.FRW.TTDeveloper
Imports WELNONO.WELNONOGEN
Imports WELNONOFRW.FRW.CBS_Config
Imports WELNONO.DAL_LOANS
Imports WELNONO.INTACCTS.BL

Imports WELNONOFRW.FRW.TTUnAuthorized
Imports WELNONO.OM_RP
Imports System.Data.SqlClient
Imports WELNONO.NETWEB.FRW.CommFuncs
Imports WELNONO.DAL_SB
Imports WELNONO.OM_LO
Imports WELNONOFRW.FRW.TTXMLMessage
Imports WELNONOFRW.FRW.TTSeqCreator
Imports WELNONOFRW.FRW.TTValidation
Imports WELNONO.OM_Reports
Imports WELNONO.DAL_Reports
Imports DAL_WELNONOGEN = WELNONO.WELNONOGEN
Imports WELNONOFRW.FRW.TTUtility
Imports WELNONO.OM_RD
Imports System.Data.OleDb
Namespace OM_INT
Public Class OM_SupplytoBranch
    ' Class Name : OM_SupplytoBranch
    ' Description: This Class is used for OM_SupplytoBranch操作

#Region " Collection Declaration Part "

    ''' <summary>
    ''' Helper objects live as long as the instance. Several classes have more than one instance
    ''' here (three StrManip, three clsWELNONOGEN, two CBS_Config, two clsWELNONO and two
    ''' TTUnAuthorized), and each method uses whichever one it names.
    ''' </summary>
    Dim objBbkConfig As New WELNONOFRW.FRW.CBS_Config.CBS_Config
    Dim objBL As New INTACCTS.BL.BL_AcctTransaction
    Dim objdraft As New WELNONOFRW.FRW.TTDraft.DAL_Draft
    Dim objDAL As New WELNONO.DAL_INTACCTS.DAL_SupplytoBranch
    Dim ObjWELNONO As New WELNONO.DAL_WELNONO.clsWELNONO
    Dim objTDll As New WELNONOFRW.FRW.TTDeveloper.StrManip
    Dim objTheDll As New WELNONOFRW.FRW.TTDeveloper.StrManip
    Dim objWELNONOGEN As New WELNONO.WELNONOGEN.clsWELNONOGEN
    Dim objXMLMsg As New WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage
    ''' <summary>
    ''' Connection and transaction holder keyed by name. FuncCreateConnection, FuncBeginTransaction,
    ''' commit, rollback and FuncCloseConnection all take strUnqID, so every step of one request
    ''' must use the key built for that request.
    ''' </summary>
    Dim objtxn As New TTDataAccess.FRW.TTDataAccess.DAComCon
    Dim objsys As New WELNONO.DAL_WELNONO.clsWELNONO
    Dim objseq As New WELNONOFRW.FRW.TTSeqCreator.DAComCon_SeqCreator
    Dim objuna As New WELNONOFRW.FRW.TTUnAuthorized.TTUnAuthorized
    Dim objBSGen As New WELNONO.WELNONOGEN.clsWELNONOGEN
    Dim objadd As New DAL_TransactionEnquiry
    Dim objBSyGen As New WELNONO.WELNONOGEN.clsWELNONOGEN
    Dim objBConfg As New WELNONOFRW.FRW.CBS_Config.CBS_Config
    Dim objUnAuth As New WELNONOFRW.FRW.TTUnAuthorized.TTUnAuthorized
    Dim objTTDepr As New WELNONOFRW.FRW.TTDeveloper.StrManip
    ''' <summary>
    ''' Environment collection filled by FuncGetXMLString from the request XML. Values such as
    ''' evUsrId, evMnuId, evBrId and evOprtnTag are read with FnRtnEntColValue, and FuncSetXMLString
    ''' writes the collection back into the reply.
    ''' </summary>
    Dim ColnEntVar() As Microsoft.VisualBasic.Collection
#End Region 'variable declaration

    ''' <summary>
    ''' FnSetToDB overwrites this with the request's evScrId before its queue steps, so a value set
    ''' through ParentMnuId does not reach those steps.
    ''' </summary>
    Dim _ParentMnuId As String
    ''' <summary>
    ''' Passed to every FuncGetXMLString call in this class and copied to objBL on the M and N
    ''' fetches; set it through ScrXmlSchema before calling a request method.
    ''' </summary>
    Dim _ScrXmlSchema As String
    Dim _ParentXML As String
    Dim strScrChangXML As String
    Dim _ScrXmlCaption As String
    Dim _ParentScrId As String

    'variable declaration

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
    Dim StrCommitFld As String
    Dim stradd As String
    Dim strCrtdDtTime As String
    ''' <summary>
    ''' Running message XML: passed into each FuncGetXMLString call, grown with FuncAppendMessage,
    ''' and packed into the reply by FuncSetXMLString.
    ''' </summary>
    Dim strerrmsg As String
    Dim strlang As String
    Dim strTblName As String
    ''' <summary>
    ''' Operation tag from evOprtnTag. FnSetToDB branches on NC/GC, MC, A and R, and FnFetchFrmDB
    ''' branches on M, N, U and V.
    ''' </summary>
    Dim strOPRTN As String
    ''' <summary>
    ''' Connection key. FnAssgnEvToStr builds it from user id, menu id and date-time text with
    ''' spaces removed; FnDeleteFrmDB joins the same three values but keeps any spaces.
    ''' </summary>
    Dim strUnqID As String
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
    Dim strtxnflag As String
    Dim strScrID As String

    Dim tranmode1 As Boolean
    Dim tranmode2 As Boolean

    Dim dsRtn As New System.Data.DataSet
    Dim dsBy As New System.Data.DataSet
    Dim ds As New System.Data.DataSet
    Dim DsSel As New System.Data.DataSet
    Dim dss As New System.Data.DataSet
    Dim dsdraft As New DataSet
    Dim dsChrgTmp As New System.Data.DataSet
    Dim dsnew As New System.Data.DataSet
    Dim DsObj As New System.Data.DataSet
    Dim dsAddRef As New System.Data.DataSet

    Dim dsAdd As New System.Data.DataSet
    Dim dsDesc As New System.Data.DataSet
    Dim dssnew As New System.Data.DataSet
    Dim dssupd As New System.Data.DataSet
    Dim dsreturn As New System.Data.DataSet

    Dim DRW As System.Data.DataRow
    Dim dradd As System.Data.DataRow


    ''' <summary>
    ''' StrRet and strLclRet are shared result arrays. Methods return the field itself, so the array
    ''' a caller receives is the same object the next call on this instance may overwrite. DAL calls
    ''' assigned to strLclRet replace it with their own array.
    ''' </summary>
    Dim StrRet(2) As String
    Dim StrUnRet(2) As String
    Dim StrAddRet(2) As String
    Dim StrRetLcl(2) As String

    Dim strChargeID(2) As String
    Dim Ret(2) As String
    Dim RetDesc(2) As String
    Dim strLclRet(2) As String
    Dim strAppRet(2) As String

    Dim StrSelChkLstItems() As String
    ''' <summary>
    ''' Not assigned anywhere in this class, so it stays 0; FnAssignToDS uses it as the row index
    ''' when the target column already exists.
    ''' </summary>
    Dim inti As Integer
    Dim IntVald As Integer
    Dim strScrMVal As String
    Dim stropbrid As String


    ''' <summary>
    ''' Prefills a blank screen: SupplyDt gets the business date and OprBrID the user's branch, both
    ''' read from the environment collection. Slot 0 is always "-1" and slot 1 the reply XML;
    ''' exceptions are rethrown unchanged.
    ''' </summary>
    Public Function FnInitPage(ByVal strXml As String, Optional ByVal AllowOverride As Boolean = False) As String()

        Try
            Dim strValueArr(2) As String
            Dim dsXmlRtn As New System.Data.DataSet
            dsXmlRtn.DataSetName = "DETAIL"
            'Business Date Rtn
            FnAssgnEvToStr(strXml, ColnEntVar, dsXmlRtn)
            objXMLMsg.FuncGetXMLString(strXml, ColnEntVar, dsRtn, strerrmsg, _ScrXmlSchema)

            ' TBLCONTROL must have a row 0 with SupplyDt and OprBrID columns, otherwise this
            ' throws.
            dsRtn.Tables("TBLCONTROL").Rows(0).Item("SupplyDt") = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evBusnsDt")
            dsRtn.Tables("TBLCONTROL").Rows(0).Item("OprBrID") = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evBrId")


            strValueArr(0) = "-1"
            strValueArr(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg)
            Return strValueArr
        Catch ex As Exception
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
    ''' Unpacks strXML into DS and the shared ColnEntVar, reads the connection string from
    ''' configuration, and copies menu, user, date-time, language, operation tag, branch and screen
    ''' from the environment into fields. Callers invoke it before any database step because
    ''' strUnqID and strconn are set here, apart from FnDeleteFrmDB's own equivalent.
    ''' </summary>
    Private Function FnAssgnEvToStr(ByVal strXML As String, ByRef Coln() As Microsoft.VisualBasic.Collection, ByRef DS As DataSet)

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

            ' Example: user U1, menu M5 and date-time text 10 30 give U1M510 30, and removing
            ' spaces gives U1M51030. Two requests by the same user on the same menu with identical
            ' time text get the same key.
            strUnqID = strCrtdBy & StrMnuId & strCrtdDtTime
            strUnqID = Replace(strUnqID, " ", "")
        Catch ex As Exception
            Throw
        End Try

    End Function

    ''' <summary>
    ''' Commits the screen by operation tag. NC or GC validates the items, queues the entry for
    ''' authorisation and saves it; MC validates, queues and saves a modification; A approves a
    ''' queued entry; R rejects one. Each DAL save call here reports failure with "-1" in slot 0,
    ''' the reverse of the validation call, whose "-1" only means it ran.
    ''' </summary>
    Public Function FnSetToDB(ByVal strXml As String, ByVal AllowOverride As String) As String()

        Try
            Dim strValueArr(2) As String
            Dim strapp As String
            Dim strStatus As String
            Dim dsApproval As New System.Data.DataSet
            Dim dsApp As New System.Data.DataSet
            Dim dsBrnch As New System.Data.DataSet
            Dim dsChild As New System.Data.DataSet
            strStatus = "0"
            StrCommitFld = "-1"
            FnAssgnEvToStr(strXml, ColnEntVar, ds)
            objXMLMsg.FuncGetXMLString(strXml, ColnEntVar, dsRtn, strerrmsg, _ScrXmlSchema)

            ' Key values come from fixed places: HDU_PK_ID in TBLCONTROLDEF row 0, and TxnID in
            ' row 0 of the first table and of TBLCONTROL. A missing table, row or column throws
            ' before the connection is opened.
            strPKID = dsRtn.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID")
            strScrMnVal = dsRtn.Tables(0).Rows(0).Item("TxnID")
            strTblName = dsRtn.Tables(0).TableName
            StrDispFld = dsRtn.Tables("TBLCONTROL").Rows(0).Item("TxnID")

            Dim bankprop As String
            Dim Childtable As String


            bankprop = dsRtn.Tables("TBLCONTROL").Rows(0).Item("TxnID")
            ' The screen id is stored as the parent menu, so the parent-menu queue steps below run
            ' only when evScrId is not empty.
            _ParentMnuId = objBSyGen.FnRtnEntColValue(ColnEntVar, "evScrId")
            Dim StrLcnID As String
            StrLcnID = dsRtn.Tables(0).Rows(0).Item("TxnID")
            Dim strbcid As String
            Dim strDOI As String
            strDOI = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBusnsDt")
            Dim strAcceptedby As String
            Dim strSentby As String
            strAcceptedby = objBSyGen.FnRtnEntColValue(ColnEntVar, "evUsrId")
            Dim strLcnNo As String
            Dim suppliedqty As String
            strCrtdBy = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evUsrId")


            ' The first table must also carry RCB and suppliedqty columns; reading them throws if
            ' either is absent.
            strLcnNo = dsRtn.Tables(0).Rows(0).Item("RCB")
            suppliedqty = dsRtn.Tables(0).Rows(0).Item("suppliedqty")
            ' Opens the connection named strUnqID; every branch and the Finally block address it
            ' by that name.
            tranmode1 = objtxn.FuncCreateConnection(strUnqID, strconn)

            If strOPRTN = "NC" Or strOPRTN = "GC" Then

                ' Read-uncommitted transaction; the MC, A and R paths begin one the same way.
                tranmode2 = objtxn.FuncBeginTransaction(strUnqID, TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.ttReadUnCom)

                Dim strValue(2) As String
                Dim strXMLtoDB As String
                Dim strXMLtoDBApp As String
                strXMLtoDB = objTDll.FnDSToXML(dsRtn)
                ' The validation call gets the whole screen XML inside the transaction. Its slot 0
                ' "-1" only means it ran. The verdict is row 0 of the XML in slot 1: a first item
                ' of "-1" means all supply items are present, and anything else puts the missing
                ' RCB number in the second item.
                strLclRet = objDAL.FunHO_UPDSupplytoBranchvalidation(strXMLtoDB, strUnqID)
                ' If validation does not return "-1" in slot 0, no message is added and its result
                ' is returned unchanged through the shared return at the end.
                If strLclRet(0) = "-1" Then

                    Dim dsAutRep As New DataSet
                    Dim dsAutoRepApp As New DataSet
                    Dim Pur As String

                    DsSel = objTDll.FnXMLToDS(strLclRet(1), "")


                    If DsSel.Tables(0).Rows(0).Item(0) = "-1" Then


                        If _ParentMnuId <> "" Then
                            ' An entry is queued under the parent menu only when the fetch finds
                            ' nothing queued for this transaction id and branch (status "0"). The
                            ' queued record holds the display id, the user, the business date and
                            ' the full screen XML that a later U fetch reloads.
                            Ret = objuna.FnFetchFrmUnAuth(strUnqID, _ParentMnuId, strScrMnVal, StrOprBrId)
                            If Ret(0) = "0" Then
                                Ret = objuna.FnInsertUnAuth(strUnqID, _ParentMnuId, strScrMnVal, StrOprBrId, StrDispFld, strAcceptedby, strDOI, strXMLtoDB)
                            End If
                        End If
                        Dim strAcptFwdDt As String
                        strAcptFwdDt = "Y"

                        ' Status "0" with E001 and the queue record rolled back when the supply
                        ' is not saved, else status "-1" with P006.
                        strLclRet = objDAL.FunINT_sUPDSupplytoBranch(strXMLtoDB, strUnqID)
                        If strLclRet(0) = "-1" Then
                            strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "E001", "ERROR", objTDll.FNReadResource("E001", strlang, "MSG"), "")
                            strLclRet(0) = "0"
                            objtxn.FuncRollbackTransaction(strUnqID)
                        Else
                            strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P006", "Process", objTDll.FNReadResource("P006", strlang, "MSG"), "")
                            strLclRet(0) = "-1"
                        End If

                    Else

                        Dim strYGLno As String

                        strYGLno = DsSel.Tables(0).Rows(0).Item(1)
                        ' Missing items end the request at once, before any supply is written,
                        ' with status "0" in StrRet and the RCB number in the message.
                        StrRet(0) = "0"

                        strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "Some Supply Items are Missing RCB No:" & strYGLno, "Process", "Some Supply Items are Missing RCB No:" & strYGLno, "")
                        StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg)
                        Return StrRet
                    End If

                End If
            ElseIf strOPRTN = "MC" Then
                tranmode2 = objtxn.FuncBeginTransaction(strUnqID, TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.ttReadUnCom)


                Dim strXMLtoDB As String
                Dim strXMLtoDBApp As String
                strXMLtoDB = objTDll.FnDSToXML(dsRtn)
                ' The same dataset is serialised twice: strXMLtoDBApp goes to validation and the
                ' modify call, and strXMLtoDB goes into the queue record.
                strXMLtoDBApp = objTDll.FnDSToXML(dsRtn)
                strLclRet = objDAL.FunHO_UPDSupplytoBranchvalidation(strXMLtoDBApp, strUnqID)
                If strLclRet(0) = "-1" Then
                    Dim dsAutRep As New DataSet
                    Dim dsAutoRepApp As New DataSet
                    Dim Pur As String

                    DsSel = objTDll.FnXMLToDS(strLclRet(1), "")
                    If DsSel.Tables(0).Rows(0).Item(0) = "-1" Then

                        ' Queue rules: with a parent menu and nothing queued yet, the entry goes
                        ' under the parent menu and, if that succeeds, also under this screen's
                        ' StrMnuId. When something is already queued, or there is no parent menu,
                        ' it goes only under StrMnuId. Any failed insert sets strapp to "0" but
                        ' does not stop the modify call below.
                        If _ParentMnuId <> "" Then
                            strLclRet = objUnAuth.FnFetchFrmUnAuth(strUnqID, _ParentMnuId, strScrMnVal, StrOprBrId)
                            If strLclRet(0) = "0" Then
                                strLclRet = objUnAuth.FnInsertUnAuth(strUnqID, _ParentMnuId, strScrMnVal, StrOprBrId, StrLcnID, strCrtdBy, strDOI, strXMLtoDB)
                                If strLclRet(0) = "-1" Then
                                    strLclRet = objUnAuth.FnInsertUnAuth(strUnqID, StrMnuId, strScrMnVal, StrOprBrId, StrLcnID, strCrtdBy, strDOI, strXMLtoDB)
                                    If strLclRet(0) <> "-1" Then
                                        strapp = "0"
                                    End If
                                Else
                                    strapp = "0"
                                End If
                            Else
                                strLclRet = objUnAuth.FnInsertUnAuth(strUnqID, StrMnuId, strScrMnVal, StrOprBrId, StrLcnID, strCrtdBy, strDOI, strXMLtoDB)
                                If strLclRet(0) <> "-1" Then
                                    strapp = "0"
                                End If
                            End If
                        Else
                            strLclRet = objUnAuth.FnInsertUnAuth(strUnqID, StrMnuId, strScrMnVal, StrOprBrId, StrLcnID, strCrtdBy, strDOI, strXMLtoDB)
                            If strLclRet(0) <> "-1" Then
                                strapp = "0"
                            End If
                        End If

                        ' The modify call also gets the TBLCONTROL transaction id held in
                        ' bankprop. Its "-1" means failure, giving E001 and a rollback; anything
                        ' else adds P001 and commits.
                        strLclRet = objDAL.FuncINS_sSupplyModify(strXMLtoDBApp, strUnqID, bankprop)


                        If strLclRet(0) = "-1" Then
                            StrRet(0) = "0"
                            strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "E001", "Error", objTDll.FNReadResource("E001", strlang, "MSG"), "")
                            objtxn.FuncRollbackTransaction(strUnqID)
                        Else
                            StrRet(0) = "-1"
                            strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P001", "Process", objTDll.FNReadResource("P001", strlang, "MSG"), "")
                            objtxn.FuncCommitTransaction(strUnqID)

                        End If
                    Else

                        Dim strYGLno As String

                        ' Same missing-item answer as the NC/GC path: status "0" and the RCB
                        ' number in the message, with no modification written.
                        strYGLno = DsSel.Tables(0).Rows(0).Item(1)
                        StrRet(0) = "0"
                        strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "Some Supply Items are Missing RCB No:" & strYGLno, "Process", "Some Supply Items are Missing RCB No:" & strYGLno, "")
                        StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg)
                        Return StrRet

                    End If
                End If
                ' Reached after the modify call, and also when the validation call does not return
                ' "-1". The reply carries whatever messages were appended on the way.
                StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg)
                Return StrRet

            ElseIf strOPRTN = "A" Then
                tranmode2 = objtxn.FuncBeginTransaction(strUnqID, TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.ttReadUnCom)

                Dim strApproveXMl As String
                ' The approval path works on the screen XML as received, serialised once here.
                strApproveXMl = objTDll.FnDSToXML(dsRtn)

                Dim Dsdum1 As New DataSet
                Dim ObjUnAuth1 As New WELNONOFRW.FRW.TTUnAuthorized.TTUnAuthorized
                Dim ObjtTheMdllApp As New WELNONOFRW.FRW.TTDeveloper.StrManip


                Dim strAprRetval() As String

                ' Approval is checked against StrMnuId, not the parent menu. Only result "1"
                ' writes the approval; any other appends its message and answers status "0".
                strAprRetval = ObjUnAuth1.FnApprove(strUnqID, StrMnuId, strScrMnVal, StrOprBrId, strCrtdBy, strDOI)

                If strAprRetval(0) = "1" Then
                    ' ApproveSupply writes the approval with the transaction id and screen XML;
                    ' its "-1" means failure, giving E001 and a rollback. On success the queue
                    ' records under StrMnuId for this id are deleted on the same connection key
                    ' before the commit.
                    strLclRet = objDAL.ApproveSupply(strUnqID, strScrMnVal, strApproveXMl)
                    If strLclRet(0) = "-1" Then
                        strLclRet(0) = "0"
                        strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "E001", "Error", objTDll.FNReadResource("E001", strlang, "MSG"), "")
                        objtxn.FuncRollbackTransaction(strUnqID)
                    Else
                        'To delete from Unauth
                        strLclRet = ObjUnAuth1.FnDelUnAuthRecs(strUnqID, StrMnuId, strScrMnVal, strlang)
                        StrRet(0) = "-1"
                        strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P003", "Process", objTDll.FNReadResource("P003", strlang, "MSG"), "")
                        objtxn.FuncCommitTransaction(strUnqID)
                    End If
                ElseIf strAprRetval(0) = "2" Then
                    ' Result codes 2 to 5 each select one message id, read through ObjtTheMdllApp
                    ' in the user's language: 2 gives P014, 3 P007, 4 V040 and 5 P008. A code
                    ' outside 1 to 5 adds no message.
                    Dim strApperrid As String

                    strApperrid = "P014"
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, strApperrid, "Process", ObjtTheMdllApp.FNReadResource(strApperrid, strlang, "MSG"), "")
                ElseIf strAprRetval(0) = "3" Then

                    Dim strApperrid As String
                    strApperrid = "P007"
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, strApperrid, "Process", ObjtTheMdllApp.FNReadResource(strApperrid, strlang, "MSG"), "")

                ElseIf strAprRetval(0) = "4" Then


                    Dim strApperrid As String
                    strApperrid = "V040"
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, strApperrid, "Process", ObjtTheMdllApp.FNReadResource(strApperrid, strlang, "MSG"), "")

                ElseIf strAprRetval(0) = "5" Then

                    Dim strApperrid As String
                    strApperrid = "P008"
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, strApperrid, "Process", ObjtTheMdllApp.FNReadResource(strApperrid, strlang, "MSG"), "")
                End If
                If strAprRetval(0) <> "1" Then strLclRet(0) = "0"
            ElseIf strOPRTN = "R" Then
                tranmode2 = objtxn.FuncBeginTransaction(strUnqID, TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.ttReadUnCom)


                Dim strRejectXMl As String

                strRejectXMl = objTDll.FnDSToXML(dsRtn)

                ' FnRejectSupply uses the same failure value "-1", giving E001 and a rollback. On
                ' success the queue records under StrMnuId are deleted, P004 is added and the
                ' transaction is committed. Unlike A, this branch returns StrRet.
                strLclRet = objDAL.FnRejectSupply(strUnqID, strScrMnVal, strRejectXMl)
                If strLclRet(0) = "-1" Then
                    StrRet(0) = "0"
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "E001", "Error", objTDll.FNReadResource("E001", strlang, "MSG"), "")
                    objtxn.FuncRollbackTransaction(strUnqID)
                Else
                    'To delete from Unauth
                    strLclRet = objuna.FnDelUnAuthRecs(strUnqID, StrMnuId, strScrMnVal, strlang)
                    StrRet(0) = "-1"

                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P004", "Process", objTDll.FNReadResource("P004", strlang, "MSG"), "")
                    objtxn.FuncCommitTransaction(strUnqID)
                End If
                StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg)
                Return StrRet
            End If
            ' Shared return for NC/GC, for A and for any other tag; slot 0 is whatever the last
            ' assignment to strLclRet left.
            strLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg)
            Return strLclRet
        Catch ex As Exception
            StrCommitFld = "0"
            Throw

        Finally
            ' StrCommitFld is set to "-1" at the start and to "0" only by an exception, so this
            ' commit runs on every path but an exception, which rolls back. That includes after an
            ' explicit commit or rollback above. The connection keyed by strUnqID is closed afterwards.
            If StrCommitFld = "-1" Then
                objtxn.FuncCommitTransaction(strUnqID)
            Else
                objtxn.FuncRollbackTransaction(strUnqID)
            End If

            objtxn.FuncCloseConnection(strUnqID)

        End Try

    End Function

    ''' <summary>
    ''' Reads BrID from CUS_tCusMst row 0, and PrdID and AcctID from CUS_tShrAcctMst row 0, into
    ''' fields, so both tables need a row 0. When the caller's strLclRet(0) is "0", its slot 1
    ''' becomes the running message.
    ''' </summary>
    Public Function FnChkChildApproval(ByVal strUnqID As String, ByVal ds As DataSet, ByRef strLclRet() As String) As String()
        Try
            Dim strReturnVal(2) As String
            Dim rowcount As Integer
            Dim intCount As Integer
            Dim AcctID As String
            Dim strPKID1 As String
            Dim dsBySel As DataSet
            Dim strMessage As String
            strPKID1 = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evBusnsDt")
            StrBrId = ds.Tables("CUS_tCusMst").Rows(0).Item("BrID")
            strPrdId = ds.Tables("CUS_tShrAcctMst").Rows(0).Item("PrdID")

            AcctID = ds.Tables("CUS_tShrAcctMst").Rows(0).Item("AcctID")

            If strLclRet(0) = "0" Then
                strerrmsg = strLclRet(1)
            End If
            dsBySel = New DataSet
            If strReturnVal(0) = "0" Then
                dsBySel = objTDll.FnXMLToDS(strReturnVal(1), "")
                rowcount = dsBySel.Tables(0).Rows.Count - 1

                ' For each error row, the resource text for ERRORNO in the user's language gets
                ' its parameters from VALUE and is appended as an ERROR message. The running
                ' message is then stored in strLclRet(1), so the caller's array carries the
                ' updated slots.
                For intCount = 0 To rowcount
                    strLclRet(0) = strReturnVal(0)
                    strerrmsg1 = objTDll.FNReadResource(dsBySel.Tables(0).Rows(intCount)("ERRORNO"), strlang, "MSG")
                    strMessage = WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage.FnAssgnMsgParam(dsBySel.Tables(0).Rows(intCount)("VALUE"), strerrmsg1)
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, dsBySel.Tables(0).Rows(intCount)("ERRORNO"), "ERROR", strMessage, "")
                    strLclRet(1) = strerrmsg
                Next
            End If


        Catch ex As Exception
            Throw
        End Try

    End Function
    ''' <summary>
    ''' Loads data for the screen by operation tag. M checks that the entry may be modified and
    ''' loads it, N takes the next Supply number, U replaces the screen with the XML saved in the
    ''' authorisation queue, and V checks the id and loads it. M returns from inside its branch; the
    ''' others fall through to set evTaskName and return StrRet.
    ''' </summary>
    Public Function FnFetchFrmDB(ByVal strXml As String, Optional ByVal AllowOverride As Boolean = False) As String()

        Try
            Dim strDocNo As String
            FnAssgnEvToStr(strXml, ColnEntVar, ds)
            objXMLMsg.FuncGetXMLString(strXml, ColnEntVar, dsRtn, strerrmsg, _ScrXmlSchema)

            strPKID = dsRtn.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID")
            strScrMnVal = dsRtn.Tables(0).Rows(0).Item("TxnID")
            Dim Task02 As String
            Task02 = dsRtn.Tables("TBLCONTROL").Rows(0).Item("TxnID")
            strTblName = dsRtn.Tables(0).TableName
            StrDispFld = dsRtn.Tables("TBLCONTROL").Rows(0).Item("TxnID")
            ' strSlNo, the id passed to the check and view calls, is the TBLCONTROL TxnID; the
            ' same value also goes into Task02 and StrDispFld.
            strSlNo = dsRtn.Tables("TBLCONTROL").Rows(0).Item("TxnID")
            strTblName = dsRtn.Tables(0).TableName
            StrDispFld = dsRtn.Tables("TBLCONTROL").Rows(0).Item("TxnID")

            tranmode1 = objtxn.FuncCreateConnection(strUnqID, strconn)
            Dim strvaluestmd1() As String

            If strOPRTN = "M" Then

                objBL.ScrXmlSchema = _ScrXmlSchema

                Dim strCheck As String
                ' FnWhterFrModSupply answers "-1" when the entry may be modified; any other answer
                ' adds a validation message and returns status "0" without loading.
                strCheck = objDAL.FnWhterFrModSupply(strUnqID, strSlNo)
                If strCheck = "-1" Then


                    ' FuncViewSupply returns XML with two parts used below: its table named table
                    ' holds the header fields, and its second table (index 1) holds the item
                    ' lines.
                    strLclRet = objDAL.FuncViewSupply(strUnqID, strSlNo, AllowOverride)


                    If strLclRet(0) = "-1" Then

                        Dim DsGrdDtl As New System.Data.DataSet
                        Dim DsLonGD As New System.Data.DataSet
                        Dim DtGuarTbl As System.Data.DataTable
                        Dim DsGtrSub As New DataSet
                        Dim DtRwGrd As DataRow
                        Dim DRW As DataRow

                        DsLonGD = objTDll.FnXMLToDS(strLclRet(1), "")
                        DtGuarTbl = New DataTable("TBLCONTROL")
                        DtGuarTbl = New System.Data.DataTable

                        ' A one-row table with a single GrIDSupply_GrdXml column carries the item
                        ' grid as attribute-format XML and is added to dsRtn. TBLCONTROL's own
                        ' GrIDSupply_GrdXml column gets the same XML, so TBLCONTROL must already
                        ' have that column.
                        DtGuarTbl.Columns.Add("GrIDSupply_GrdXml", System.Type.GetType("System.String"))

                        DtRwGrd = DtGuarTbl.NewRow()
                        DtGuarTbl.Rows.Add(DtRwGrd)

                        Dim DsAddDtl01 As New System.Data.DataTable
                        Dim DsAddDtl02 As New System.Data.DataSet
                        ' The item table is copied because a DataTable can belong to only one
                        ' DataSet. The copy is renamed ITEMDET and the set NewDataSet before
                        ' FnXMLInAttrFrmt turns it into grid XML.
                        DsAddDtl01 = DsLonGD.Tables(1).Copy
                        DsAddDtl02.Tables.Add(DsAddDtl01)
                        DsAddDtl02.Tables(0).TableName = "ITEMDET"
                        DsAddDtl02.DataSetName = "NewDataSet"
                        DtGuarTbl.Rows(0)("GrIDSupply_GrdXml") = objTDll.FnXMLInAttrFrmt(DsAddDtl02)
                        dsRtn.Tables("TBLCONTROL").Rows(0).Item("GrIDSupply_GrdXml") = objTDll.FnXMLInAttrFrmt(DsAddDtl02)
                        dsRtn.Tables.Add(DtGuarTbl)

                        dsAdd = New DataSet
                        ' The view XML is parsed again so that the header fields in its table
                        ' named table can be copied into TBLCONTROL row 0: TxnID, TxtDt, BrdIDno,
                        ' BranchIndent and SupplyDt.
                        dsAdd = objTDll.FnXMLToDS(strLclRet(1), "")

                        DRW = dsRtn.Tables("TBLCONTROL").Rows(0)
                        dsRtn.Tables("TBLCONTROL").Rows(0).Item("TxnID") = dsAdd.Tables("table").Rows(0).Item("TxnID")
                        dsRtn.Tables("TBLCONTROL").Rows(0).Item("TxtDt") = dsAdd.Tables("table").Rows(0).Item("TxtDt")
                        dsRtn.Tables("TBLCONTROL").Rows(0).Item("BrdIDno") = dsAdd.Tables("table").Rows(0).Item("BrdIDno")
                        dsRtn.Tables("TBLCONTROL").Rows(0).Item("BranchIndent") = dsAdd.Tables("table").Rows(0).Item("BranchIndent")
                        dsRtn.Tables("TBLCONTROL").Rows(0).Item("SupplyDt") = dsAdd.Tables("table").Rows(0).Item("SupplyDt")
                        StrRet(0) = "-1"

                        DRW = Nothing
                    End If

                    ' A view status of "0" answers V017 with status "1"; any other status is
                    ' returned as "-1" together with the loaded screen.
                    If strLclRet(0) = "0" Then
                        strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "V017", "VALIDATION", objTDll.FNReadResource("V017", strlang, "MSG"), "")
                        strLclRet(0) = "1"
                        strLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg)
                        Return strLclRet
                    End If
                    strLclRet(0) = "-1"
                    strLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg)
                    Return strLclRet
                Else
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "V194", "VALIDATION", objTTDepr.FNReadResource("V038", "en-US", "MSG"), "")
                    StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg)
                    StrRet(0) = "0"
                    Return StrRet
                End If


            ElseIf strOPRTN = "N" Then

                objBL.ScrXmlSchema = _ScrXmlSchema

                ' The new entry's TxnID is the next value of the Supply sequence from
                ' FnGetAutoNum. That method only reads the value with GetNextValue and, unlike
                ' FnSetAutoNum, does not call SetNextValue.
                dsRtn.Tables("TBLCONTROL").Rows(0).Item("TxnID") = FnGetAutoNum(strUnqID, "Supply")
                StrRet(0) = "-1"
            ElseIf strOPRTN = "U" Then

                Dim strValue() As String
                Dim StrPKValue As String

                StrPKValue = dsRtn.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID")
                ' The queue record is found by HDU_PK_ID. The first cell of its XML holds the
                ' screen XML stored when the entry was queued, so dsRtn is rebuilt from that
                ' stored screen in two parses. A failed lookup adds V017 and sets status "0".
                strValue = objUnAuth.FnGETUnAuth(strUnqID, StrPKValue)
                If strValue(0) = "-1" Then
                    dsRtn = objTTDepr.FnXMLToDS(strValue(1), "")
                    dsRtn = objTTDepr.FnXMLToDS(dsRtn.Tables(0).Rows(0).Item(0), "")

                    StrRet(0) = "-1"
                Else
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "V017", "PROCESS", objTTDepr.FNReadResource("V017", strlang, "MSG"), "")
                    StrRet(0) = "0"
                End If


            ElseIf strOPRTN = "V" Then
                Dim dsPreviouslyID As New DataSet
                Dim dsFrmID As New DataSet
                Dim dsHnWhtr As New DataSet
                Dim dsModifySupply As New DataSet
                Dim dsAddRef As New DataSet
                Dim strNXT As String
                ' FnIDCheckSupply answers "-1" when the id can be viewed. An answer of "0" sets
                ' strLclRet(0) to "0" and, like any answer other than "-1", ends with P019 and
                ' status "0".
                strNXT = objDAL.FnIDCheckSupply(strUnqID, strScrMnVal)
                If strNXT = "0" Then
                    strLclRet(0) = "0"

                End If
                If strNXT = "-1" Then

                    ' Unlike M, the view result goes into StrRet itself, so its status and XML
                    ' become this method's result slots until the lines below overwrite them.
                    StrRet = objDAL.FuncViewSupply(strUnqID, strSlNo, AllowOverride)


                    If StrRet(0) = "-1" Then
                        Dim DsGrdDtl As New System.Data.DataSet
                        Dim DsLonGD As New System.Data.DataSet
                        Dim DtGuarTbl As System.Data.DataTable
                        Dim DsGtrSub As New DataSet
                        Dim DtRwGrd As DataRow
                        Dim DRW As DataRow
                        DsLonGD = objTDll.FnXMLToDS(StrRet(1), "")
                        DtGuarTbl = New DataTable("TBLCONTROL")
                        DtGuarTbl = New System.Data.DataTable

                        DtGuarTbl.Columns.Add("GrIDSupply_GrdXml", System.Type.GetType("System.String"))

                        DtRwGrd = DtGuarTbl.NewRow()
                        DtGuarTbl.Rows.Add(DtRwGrd)


                        Dim DsAddDtl01 As New System.Data.DataTable
                        Dim DsAddDtl02 As New System.Data.DataSet
                        DsAddDtl01 = DsLonGD.Tables(1).Copy
                        DsAddDtl02.Tables.Add(DsAddDtl01)
                        DsAddDtl02.Tables(0).TableName = "ITEMDET"
                        DsAddDtl02.DataSetName = "NewDataSet"
                        DtGuarTbl.Rows(0)("GrIDSupply_GrdXml") = objTDll.FnXMLInAttrFrmt(DsAddDtl02)
                        dsRtn.Tables("TBLCONTROL").Rows(0).Item("GrIDSupply_GrdXml") = objTDll.FnXMLInAttrFrmt(DsAddDtl02)
                        dsRtn.Tables.Add(DtGuarTbl)

                        dsAddRef = New DataSet
                        dsAddRef = objTDll.FnXMLToDS(StrRet(1), "")

                        DRW = dsRtn.Tables("TBLCONTROL").Rows(0)
                        dsRtn.Tables("TBLCONTROL").Rows(0).Item("TxnID") = dsAddRef.Tables("table").Rows(0).Item("TxnID")
                        dsRtn.Tables("TBLCONTROL").Rows(0).Item("TxtDt") = dsAddRef.Tables("table").Rows(0).Item("TxtDt")
                        dsRtn.Tables("TBLCONTROL").Rows(0).Item("BrdIDno") = dsAddRef.Tables("table").Rows(0).Item("BrdIDno")
                        dsRtn.Tables("TBLCONTROL").Rows(0).Item("BranchIndent") = dsAddRef.Tables("table").Rows(0).Item("BranchIndent")
                        dsRtn.Tables("TBLCONTROL").Rows(0).Item("SupplyDt") = dsAddRef.Tables("table").Rows(0).Item("SupplyDt")
                        StrRet(0) = "-1"
                        DRW = Nothing

                        If StrRetLcl(0) = "-1" Then
                            dsRtn = objTDll.FnXMLToDS(StrRetLcl(1), "")
                        End If

                        StrRet(0) = "-1"
                    Else
                        'We will reach here when SelectedItem could not be loaded. 
                        'StrRet is passed to ControlUI.

                    End If


                Else
                    StrRet(0) = "0"
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P019", "PROCESS", objTDll.FNReadResource("P019", strlang, "MSG"), "")
                End If
            End If

            ' Every path that reaches here sets evTaskName to ChkLstBoxLoad in the environment
            ' collection, so the reply XML carries it.
            objWELNONOGEN.FnChngEntColValues(ColnEntVar, "evTaskName", "ChkLstBoxLoad")

            StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg)
            Return StrRet

        Catch

            Throw
        Finally

            ' Closes the strUnqID connection on every path, including M's early returns and
            ' exceptions.
            objtxn.FuncCloseConnection(strUnqID)

        End Try
    End Function

    ''' <summary>
    ''' Deletes the supply entry whose TxnID is in the first table and removes its queue records
    ''' under StrMnuId. The status is "-1" with P002 when it is deleted and "0" with E001 when not.
    ''' </summary>
    Public Function FnDeleteFrmDB(ByVal strXml As String, Optional ByVal AllowOverride As Boolean = False) As String()

        Dim strAutoPartQty As String
        Dim strPartQty As Boolean
        Dim strItemError As String
        Dim strSrvcFailure As String
        Dim strValueArr(2) As String
        Dim StrAuthID As String
        Dim strCrtdDtTime As String
        Dim StrPKField As String
        Dim strAcctLien As String
        Dim StrChrgID As String
        Dim StrChargeID As String
        Dim strDelField As String

        Try
            ' This method reads the environment itself instead of calling FnAssgnEvToStr. It takes
            ' the operating branch from evBrID and StrBrId from evBrId, and it reads the
            ' connection string through the second CBS_Config instance.
            objXMLMsg.FuncGetXMLString(strXml, ColnEntVar, dsRtn, strerrmsg, _ScrXmlSchema)

            strScrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evScrId")
            Dim strLogID As String
            strLogID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evUsrId")
            strOPRTN = objBSyGen.FnRtnEntColValue(ColnEntVar, "evOprtnTag")
            StrMnuId = objBSyGen.FnRtnEntColValue(ColnEntVar, "evMnuId")
            StrAuthID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evLogDt")
            strCrtdDtTime = objBSyGen.FnRtnEntColValue(ColnEntVar, "evDateTime")
            StrOprBrId = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBrID")
            strlang = objBSyGen.FnRtnEntColValue(ColnEntVar, "evUsrBrwLang")
            StrBrId = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBrId")

            ' Built like FnAssgnEvToStr's key but without removing spaces; strCrtdDtTime here is a
            ' local that hides the field of the same name.
            strUnqID = strLogID & StrMnuId & strCrtdDtTime
            strconn = objBConfg.GetCnStr
            objtxn.FuncCreateConnection(strUnqID, strconn)
            strDelField = "INT_tAcctMst"
            ' The entry to delete is the TxnID in row 0 of the first table; a missing row or
            ' column throws, and Finally still closes the connection.
            StrPKField = dsRtn.Tables(0).Rows(0).Item("TxnID")

            ' FnDeleteSupply's "-1" means failure, the reverse of the status this method itself
            ' returns.
            strLclRet = objDAL.FnDeleteSupply(strUnqID, StrPKField, strAcctLien)


            If strLclRet(0) = "-1" Then
                strValueArr(0) = "0"
                strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "E001", "Error", objTDll.FNReadResource("E001", strlang, "MSG"), "")
                objtxn.FuncRollbackTransaction(strUnqID)
            Else
                'To delete from Unauth
                strLclRet = objuna.FnDelUnAuthRecs(strUnqID, StrMnuId, StrPKField, strlang)
                strValueArr(0) = "-1"
                strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P002", "Process", objTDll.FNReadResource("P002", strlang, "MSG"), "")
                objtxn.FuncCommitTransaction(strUnqID)

            End If
            strValueArr(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg)

            Return strValueArr
        Catch

            Throw
        Finally
            objtxn.FuncCloseConnection(strUnqID)
        End Try
    End Function

    ''' <summary>
    ''' Adds DBrID and DSellerCode to FAM_tMasterCreation only when DBrID is missing, so the two
    ''' columns are assumed to come and go together. The values come from BrName and SellerCode in
    ''' row 0 of the first table of the parsed XML.
    ''' </summary>
    Private Function FnAssignDescrFlds(ByVal ds As DataSet)
        Try
            Dim DsObj As DataSet
            Dim strReturnVal() As String

            DsObj = New DataSet
            If strReturnVal(0) = "-1" Then
                DsObj = objTheDll.FnXMLToDS(strReturnVal(1), "")

                If Not ds.Tables("FAM_tMasterCreation").Columns.Contains("DBrID") Then
                    ds.Tables("FAM_tMasterCreation").Columns.Add("DBrID")
                    ds.Tables("FAM_tMasterCreation").Columns.Add("DSellerCode")
                End If
                ds.Tables("LON_tInstEnt").Rows(0).Item("DBrID") = DsObj.Tables(0).Rows(0).Item("BrName")
                ds.Tables("LON_tInstEnt").Rows(0).Item("DSellerCode") = DsObj.Tables(0).Rows(0).Item("SellerCode")

            End If

        Catch ex As Exception

            Throw
        End Try

    End Function

    Public Function FnRtnListItem(ByVal strPurpose As String, ByVal strxml As String) As String
        Try
            Dim Colmn As New Microsoft.VisualBasic.Collection
            Dim Colmn1 As New Microsoft.VisualBasic.Collection
            Dim dsSelect As New DataSet

            FnAssgnEvToStr(strxml, ColnEntVar, ds)
            objtxn.FuncCreateConnection(strUnqID, strconn)
            If strPurpose = "LCharge" Then
                ' PrdID comes from CUS_tShrAcctMst row 0, or is Manual when the table has no rows
                ' or the value is DBNull. If the column is absent, the value left in strPrdId by
                ' an earlier call is sent.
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
                Colmn.Add("@P_PrdID")
                Colmn1.Add(strPrdId)
            End If

            ' FuncInitComp is called on the list component before each lookup.
            ObjWELNONO.FuncInitComp()
            DsObj = ObjWELNONO.FnRtnListItem(strUnqID, strPurpose, Colmn1, Colmn)
            Dim RetXmlString As String
            RetXmlString = objTDll.FnDSToXML(DsObj)

            Return RetXmlString
        Catch ex As Exception
            Throw
        Finally
            objtxn.FuncCloseConnection(strUnqID)

        End Try
    End Function

    ''' <summary>
    ''' Fills TBLCONTROL's BuyingDt, TotQuant, TotalAmt and MarketRate from BuyDate, Quantity,
    ''' TotalValue and MarketRate in row 0 of the XML held in strLclRet(1). It then returns
    ''' strLclRet with status "-1" and the reply XML in slot 1.
    ''' </summary>
    Public Function FnCallFrmUIEvent(ByVal xmlstr As String, ByVal ctrlname As String, ByVal Eventname As String, Optional ByVal AllowOverride As Boolean = False)

        Try

            Dim dsChrg1 As New System.Data.DataSet

            Dim strvalue(2) As String

            strLclRet(0) = "-1"
            FnAssgnEvToStr(xmlstr, ColnEntVar, ds)

            objXMLMsg.FuncGetXMLString(xmlstr, ColnEntVar, dsRtn, strerrmsg, _ScrXmlSchema)
            Dim scripname As String
            ' TBLCONTROL must carry a ScripName column; reading it throws otherwise.
            scripname = dsRtn.Tables("TBLCONTROL").Rows(0).Item("ScripName")

            tranmode1 = objtxn.FuncCreateConnection(strUnqID, strconn)
            Dim DsSbgetdet As DataSet
            DsSbgetdet = objTDll.FnXMLToDS(strLclRet(1), "")
            dsRtn.Tables("TBLCONTROL").Rows(0).Item("BuyingDt") = DsSbgetdet.Tables(0).Rows(0).Item("BuyDate")
            dsRtn.Tables("TBLCONTROL").Rows(0).Item("TotQuant") = DsSbgetdet.Tables(0).Rows(0).Item("Quantity")
            dsRtn.Tables("TBLCONTROL").Rows(0).Item("TotalAmt") = DsSbgetdet.Tables(0).Rows(0).Item("TotalValue")
            dsRtn.Tables("TBLCONTROL").Rows(0).Item("MarketRate") = DsSbgetdet.Tables(0).Rows(0).Item("MarketRate")
            strLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg)

            Return strLclRet
        Catch ex As Exception

            Throw
        Finally
            objtxn.FuncCloseConnection(strUnqID)
        End Try
    End Function

    Public Function Fntask(ByVal ds As System.Data.DataSet, Optional ByVal strmode As String = "", Optional ByVal strCons As String = "I") As DataSet
        Dim blnKYCApplicable As Boolean
        Try
            blnKYCApplicable = False

            ' Modes U and H are both treated as ReadOnly; any other mode, including AM, takes the
            ' editable patterns.
            If strmode = "U" Then
                strmode = "ReadOnly"
            End If
            If strmode = "H" Then
                strmode = "ReadOnly"
            End If
            ' AM first adds rows that make TXTConstCode and TXTPrdID enabled, visible and
            ' read-only, then continues to the editable pattern.
            If strmode = "AM" Then
                FnTaskGroup(ds, "TXTConstCode", "y", "y", "y", "n", "n", Nothing, True)
                FnTaskGroup(ds, "TXTPrdID", "y", "y", "y", "n", "n", Nothing, True)
            End If


            ' Flag order in each call is ENABLE, VISIBLE, READONLY, ROWHIDE, CLEARCTL. For example
            ' "y", "y", "n", "n", "n" gives an enabled, visible, editable control.
            If strmode <> "ReadOnly" Then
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
    ''' Rebuilds TBLOMTASK and then fills it by customer type: Mem shows the member controls, NonMem
    ''' hides them, and any other type leaves only the blank first row. Removing and re-adding the
    ''' table discards instructions written earlier in the same request.
    ''' </summary>
    Public Function FntaskMember(ByVal ds As System.Data.DataSet, Optional ByVal strCusType As String = "", Optional ByVal strmode As String = "") As DataSet

        Dim blnKYCApplicable As Boolean
        Dim dr As DataRow
        Dim dc As DataColumnCollection
        Dim strShow As String


        Try
            blnKYCApplicable = False

            ' DataTableCollection.Remove by name throws ArgumentException when the table is
            ' absent, so ds must already hold TBLOMTASK.
            ds.Tables.Remove("TBLOMTASK")
            ds.Tables.Add("TBLOMTASK")
            ' This row is added before the columns exist and stays blank. FnTaskGroup with
            ' IsNewDataRow True always appends, so the instructions start at row 1.
            dr = ds.Tables("TBLOMTASK").NewRow
            ds.Tables("TBLOMTASK").Rows.Add(dr)

            dc = ds.Tables("TBLOMTASK").Columns
            With dc
                .Add("CTLID", System.Type.GetType("System.String"))
                .Add("ENABLE", System.Type.GetType("System.String"))
                .Add("VISIBLE", System.Type.GetType("System.String"))
                .Add("READONLY", System.Type.GetType("System.String"))
                .Add("ROWHIDE", System.Type.GetType("System.String"))
                .Add("CLEARCTL", System.Type.GetType("System.String"))
                .Add("FOCUSTOCTRL", System.Type.GetType("System.String"))
            End With
            strShow = ""

            If strCusType = "Mem" Then
                strShow = "ShowMemDet"

            ElseIf strCusType = "NonMem" Then
                strShow = "HideMemDet"

            Else
                strShow = ""
            End If
            ' U and H both mean ReadOnly here, as in Fntask.
            If strmode = "U" Then
                strmode = "ReadOnly"
            End If
            If strmode = "H" Then
                strmode = "ReadOnly"
            End If

            If strShow = "ShowMemDet" Then

                If strmode = "ReadOnly" Then
                    FnTaskGroup(ds, "TXTAltID", "n", "y", "n", "n", "n", Nothing, True)
                    FnTaskGroup(ds, "TXTPrdID", "n", "y", "n", "n", "n", Nothing, True)
                    FnTaskGroup(ds, "LBLAcctID", "n", "y", "y", "n", "n", Nothing, True)
                    FnTaskGroup(ds, "CBOWhetherRepatriate", "n", "y", "y", "n", "n", Nothing, True)
                    FnTaskGroup(ds, "CBOAcctCyID", "n", "y", "n", "n", "n", Nothing, True)
                    FnTaskGroup(ds, "CKLChargeId", "n", "y", "n", "n", "n", Nothing, True)

                    ' WhetherRepatriate in CUS_tShrAcctMst row 0 decides the landing, leaving,
                    ' country and constituent controls, here and in the editable block. Exactly
                    ' Yes shows them; any other value hides their rows.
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

                    ' Editable member pattern: the same controls as the read-only block, but
                    ' enabled. When not repatriating, the six repatriation controls stay enabled
                    ' but invisible, with their rows hidden.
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

            ElseIf strShow = "HideMemDet" Then

                ' NonMem hides every member control by clearing VISIBLE and setting ROWHIDE while
                ' keeping ENABLE at y; LBLAcctID and CBOWhetherRepatriate are also marked
                ' read-only.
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
    ''' Every FuncGetXMLString call in this class passes this schema, and the M and N fetches copy
    ''' it to objBL.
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
    ''' Returns the next value of the Purpose sequence from the Value column of row 0 in the
    ''' sequence answer. When GetCurrentValue returns an empty string, the sequence is first set up
    ''' through InitializeSeqProperties and the next value is requested with strPrefx and strSuffx.
    ''' Otherwise strlocation is sent instead, and the prefix and suffix are not passed.
    ''' </summary>
    Public Function FnSeqNoGen(ByVal strUnqID As String, ByVal Purpose As String, ByVal strlocation As String, Optional ByVal strPrefx As String = "", Optional ByVal strSuffx As String = "") As String

        Try
            Dim DsValue As String
            Dim dsnextvalue As String
            With objseq
                DsValue = .GetCurrentValue(strUnqID, Purpose, "")

                If DsValue = "" Then
                    .InitializeSeqProperties(strUnqID, Purpose, 1, 1, "", "", 1, "", "", "", "", 0)
                    dsnextvalue = .GetNextValue(strUnqID, Purpose, strPrefx, strSuffx, "")
                    Return objTDll.FnXMLToDS(dsnextvalue, "").Tables(0).Rows(0).Item("Value")
                Else

                    dsnextvalue = .GetNextValue(strUnqID, Purpose, strlocation)
                    Return objTDll.FnXMLToDS(dsnextvalue, "").Tables(0).Rows(0).Item("Value")
                End If
            End With
        Catch ex As Exception
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Writes one control's instruction into TBLOMTASK. With IsNewDataRow False it overwrites the
    ''' last row, so the table must have at least one row; with True it appends a row and writes
    ''' that. Example: with 3 rows, True gives iRCnt 3, adds a fourth row and fills index 3, while
    ''' False fills index 2.
    ''' </summary>
    Public Function FnTaskGroup(ByRef dsTask As DataSet, _
                                ByVal CtlID As String, _
                                Optional ByVal yRnEnable As Char = Nothing, _
                                Optional ByVal yRnVisible As Char = Nothing, _
                                Optional ByVal yRnReadOnly As Char = Nothing, _
                                Optional ByVal yRnRowHide As Char = Nothing, _
                                Optional ByVal yRnClearCtl As Char = Nothing, _
                                Optional ByVal FocusToCtlID As String = Nothing, _
                                Optional ByVal IsNewDataRow As Boolean = False)


        Try
            Dim iRCnt As Integer 'Row Count
            Dim dr As DataRow

            iRCnt = dsTask.Tables("TBLOMTASK").Rows.Count - 1

            If IsNewDataRow = True Then
                iRCnt = iRCnt + 1
                If dsTask.Tables("TBLOMTASK").Rows.Count <= iRCnt Then
                    dr = dsTask.Tables("TBLOMTASK").NewRow
                    dsTask.Tables("TBLOMTASK").Rows.Add(dr)

                End If
            End If
            dsTask.Tables("TBLOMTASK").Rows(iRCnt).Item("CTLID") = CtlID

            ' A flag left at Nothing (the null character) is stored as an empty string, so an
            ' unset flag stays distinct from "n". A String argument such as "y" is converted to
            ' its first character.
            If Not yRnEnable = Nothing Then
                dsTask.Tables("TBLOMTASK").Rows(iRCnt).Item("ENABLE") = yRnEnable
            Else
                dsTask.Tables("TBLOMTASK").Rows(iRCnt).Item("ENABLE") = ""
            End If

            If Not yRnVisible = Nothing Then
                dsTask.Tables("TBLOMTASK").Rows(iRCnt).Item("VISIBLE") = yRnVisible
            Else
                dsTask.Tables("TBLOMTASK").Rows(iRCnt).Item("VISIBLE") = ""
            End If

            If Not yRnReadOnly = Nothing Then
                dsTask.Tables("TBLOMTASK").Rows(iRCnt).Item("READONLY") = yRnReadOnly
            Else
                dsTask.Tables("TBLOMTASK").Rows(iRCnt).Item("READONLY") = ""
            End If

            If Not yRnRowHide = Nothing Then
                dsTask.Tables("TBLOMTASK").Rows(iRCnt).Item("ROWHIDE") = yRnRowHide
            Else
                dsTask.Tables("TBLOMTASK").Rows(iRCnt).Item("ROWHIDE") = ""
            End If

            If Not yRnClearCtl = Nothing Then
                dsTask.Tables("TBLOMTASK").Rows(iRCnt).Item("CLEARCTL") = yRnClearCtl
            Else
                dsTask.Tables("TBLOMTASK").Rows(iRCnt).Item("CLEARCTL") = ""
            End If

            ' FocusToCtlID follows the same rule. Nothing and an empty string both store an empty
            ' FOCUSTOCTRL, because an empty string equals Nothing in Visual Basic string
            ' comparison.
            If Not FocusToCtlID = Nothing Then
                dsTask.Tables("TBLOMTASK").Rows(iRCnt).Item("FOCUSTOCTRL") = FocusToCtlID
            Else
                dsTask.Tables("TBLOMTASK").Rows(iRCnt).Item("FOCUSTOCTRL") = ""
            End If


        Catch ex As Exception
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Takes the next value for the purpose and branch and offers it back through SetNextValue;
    ''' when that answer's Changed column is not "0", its Value replaces the number. Returns Nothing
    ''' when the first answer has no table or no row, because the function then falls off its end.
    ''' </summary>
    Private Function FnSetAutoNum(ByVal strUnqID As String, ByVal strPurpose As String, ByVal strBrID As String)
        Try
            Dim DsAdd1 As New DataSet
            Dim DsAdd As New DataSet
            Dim strAutoNum As String
            With objseq
                DsAdd1 = objTDll.FnXMLToDS(.GetNextValue(strUnqID, strPurpose, strBrID), "")

                If DsAdd1.Tables.Count > 0 Then
                    If DsAdd1.Tables(0).Rows.Count > 0 Then

                        strAutoNum = DsAdd1.Tables(0).Rows(0).Item("Value")
                        DsAdd = objTDll.FnXMLToDS(.SetNextValue(strUnqID, strAutoNum, strPurpose, "", strBrID), "")

                        If DsAdd.Tables(0).Rows(0).Item("Changed") <> "0" Then
                            strAutoNum = DsAdd.Tables(0).Rows(0).Item("Value")
                        End If
                        Return strAutoNum
                    End If
                End If
            End With
        Catch ex As Exception
            Throw
        Finally

        End Try

    End Function
    ''' <summary>
    ''' Reads the next value for the purpose, using the branch in the StrBrId field, and returns it
    ''' without a SetNextValue call. Returns Nothing when the answer's first table has no rows.
    ''' </summary>
    Private Function FnGetAutoNum(ByVal strUnqID As String, ByVal strPurpose As String)
        Try
            Dim dsLcl As New DataSet
            Dim DsAdd As New DataSet
            Dim strAutoNum As String
            With objseq
                dsLcl = objTDll.FnXMLToDS(.GetNextValue(strUnqID, strPurpose, StrBrId), "")

                If dsLcl.Tables(0).Rows.Count > 0 Then
                    strAutoNum = dsLcl.Tables(0).Rows(0).Item("Value")
                    Return strAutoNum
                End If


            End With
        Catch ex As Exception
            Throw
        Finally

        End Try

    End Function

    ''' <summary>
    ''' Stamps audit and approval columns onto the ITEMDET table of the given XML and returns it in
    ''' attribute format. For NC/GC and A, a FnChkApprv status of "0" marks the lines approved with
    ''' approver Auto. Otherwise NC/GC marks them APPROVE N and SENDTOEDIT Y, while A still marks
    ''' them approved. MC records only LSTMODBY and LSTMODDT, and every operation then adds CRTDBY
    ''' and CRTDDT.
    ''' </summary>
    Private Function FnAssignAddsToDS(ByVal Purp As String, ByVal KeyFldID As String, ByVal SubID As String, ByVal strAddsXml As String, ByVal AccessdDt As String, ByVal AccessdBy As String, ByVal Oprtn As String) As String
        Try
            Dim dsLcl As New DataSet
            Dim StrVOprtn As String
            Dim tb1 As New DataTable
            Dim strResult() As String

            strResult = New String(2) {}
            dsLcl = objTDll.FnXMLToDS(strAddsXml, "")
            If Oprtn = "NC" Or Oprtn = "GC" Then

                strResult = objuna.FnChkApprv(strUnqID, StrMnuId)
                If strResult(0) = "0" Then
                    FnAssignToDS(dsLcl, "LSTAPPRVDBY", "Auto", "ITEMDET")
                    FnAssignToDS(dsLcl, "LSTAPPRVDDT", AccessdDt, "ITEMDET")
                    FnAssignToDS(dsLcl, "APPROVE", "Y", "ITEMDET")
                    FnAssignToDS(dsLcl, "REJECT", "N", "ITEMDET")
                    FnAssignToDS(dsLcl, "SENDTOEDIT", "N", "ITEMDET")
                Else
                    ' Empty values add the column but leave its cells DBNull, because FnAssignToDS
                    ' skips empty strings.
                    FnAssignToDS(dsLcl, "LSTAPPRVDBY", "", "ITEMDET")
                    FnAssignToDS(dsLcl, "LSTAPPRVDDT", "", "ITEMDET")
                    FnAssignToDS(dsLcl, "APPROVE", "N", "ITEMDET")
                    FnAssignToDS(dsLcl, "REJECT", "", "ITEMDET")
                    FnAssignToDS(dsLcl, "SENDTOEDIT", "Y", "ITEMDET")
                End If
                FnAssignToDS(dsLcl, "PURPOSE", Purp, "ITEMDET")
                FnAssignToDS(dsLcl, "ID", KeyFldID, "ITEMDET")
                FnAssignToDS(dsLcl, "SUBID", SubID, "ITEMDET")
            ElseIf Oprtn = "MC" Then
                FnAssignToDS(dsLcl, "LSTMODBY", AccessdBy, "ITEMDET")
                FnAssignToDS(dsLcl, "LSTMODDT", AccessdDt, "ITEMDET")
            ElseIf Oprtn = "A" Then
                strResult = objuna.FnChkApprv(strUnqID, StrMnuId)
                If strResult(0) = "0" Then
                    FnAssignToDS(dsLcl, "LSTAPPRVDBY", "Auto", "ITEMDET")
                    FnAssignToDS(dsLcl, "LSTAPPRVDDT", AccessdDt, "ITEMDET")
                    FnAssignToDS(dsLcl, "APPROVE", "Y", "ITEMDET")
                    FnAssignToDS(dsLcl, "REJECT", "N", "ITEMDET")
                    FnAssignToDS(dsLcl, "SENDTOEDIT", "N", "ITEMDET")
                Else
                    FnAssignToDS(dsLcl, "APPROVE", "Y", "ITEMDET")
                    FnAssignToDS(dsLcl, "REJECT", "N", "ITEMDET")
                    FnAssignToDS(dsLcl, "SENDTOEDIT", "N", "ITEMDET")
                End If
                FnAssignToDS(dsLcl, "PURPOSE", Purp, "ITEMDET")
                FnAssignToDS(dsLcl, "ID", KeyFldID, "ITEMDET")
                FnAssignToDS(dsLcl, "SUBID", SubID, "ITEMDET")
            End If
            FnAssignToDS(dsLcl, "CRTDBY", AccessdBy, "ITEMDET")
            FnAssignToDS(dsLcl, "CRTDDT", AccessdDt, "ITEMDET")
            Dim abc As String
            abc = objTDll.FnXMLInAttrFrmt(dsLcl)
            Return abc
        Catch ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Sets a column value in the table named TblNumber; a String indexes DataTableCollection by
    ''' name, so the default "0" means a table called 0. A new column gets the value in every row,
    ''' an existing column only in row inti. Example: ITEMDET with 3 rows and a new column APPROVE
    ''' set to Y fills rows 0 to 2, but if APPROVE already exists only row 0 changes. An empty value
    ''' writes nothing either way.
    ''' </summary>
    Private Function FnAssignToDS(ByRef DSet As DataSet, ByVal ItmName As String, ByVal ItmVal As String, Optional ByVal TblNumber As String = "0")
        Try
            If Not DSet.Tables(TblNumber).Columns.Contains(ItmName) Then
                DSet.Tables(TblNumber).Columns.Add(ItmName, Type.GetType("System.String"))
                Dim I As Integer
                For I = 0 To DSet.Tables(TblNumber).Rows.Count - 1
                    If ItmVal <> "" Then
                        DSet.Tables(TblNumber).Rows(I).Item(ItmName) = ItmVal.ToString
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
    ''' Adds the column to the first table and sets row 0 unconditionally. Calling it twice with the
    ''' same name makes Columns.Add throw DuplicateNameException, and an empty first table makes
    ''' Rows(0) throw.
    ''' </summary>
    Private Function FnAssignToDSAdd(ByRef DSet As System.Data.DataSet, ByVal ItmName As String, ByVal ItmVal As String)
        Try

            DSet.Tables(0).Columns.Add(ItmName, Type.GetType("System.String"))


            DSet.Tables(0).Rows(0).Item(ItmName) = ItmVal.ToString
        Catch ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Like FnAssignToDS, but writes the value into every row whether or not the column already
    ''' existed. The column search compares ColumnName exactly, and an empty value leaves all rows
    ''' unchanged.
    ''' </summary>
    Private Function FnAssignToDSApp(ByRef DSet As DataSet, ByVal strItmName As String, ByVal strItmVal As String, Optional ByVal StrTblNum As String = "0")
        Dim flg As Boolean = False
        Try
            Dim I As Integer
            For I = 0 To DSet.Tables(StrTblNum).Columns.Count - 1

                If DSet.Tables(StrTblNum).Columns(I).ColumnName = strItmName Then
                    flg = True
                    Exit For

                End If
            Next
            If Not flg Then
                DSet.Tables(StrTblNum).Columns.Add(strItmName, Type.GetType("System.String"))
            End If
            Dim Y As Integer
            For Y = 0 To DSet.Tables(StrTblNum).Rows.Count - 1

                If strItmVal <> "" Then
                    DSet.Tables(StrTblNum).Rows(Y).Item(strItmName) = strItmVal.ToString

                End If
            Next
        Catch ex As Exception
            Throw
        Finally
        End Try
    End Function

End Class
End Namespace
