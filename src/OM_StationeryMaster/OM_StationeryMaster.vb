' Serves a stationery master screen on the server. Each entry method parses the screen XML into
' the shared dataset dsRtn and the environment collection ColnEntVar, then branches on the
' operation tag evOprtnTag. The branches insert, modify, approve, reject, fetch, view or delete a
' stationery record through objDAL, and most of them also keep the unauthorised-entry queue in
' step. Replies are string arrays: item 0 holds a status code, where "-1" usually means success,
' and item 1 holds the screen XML rebuilt with the appended messages. The connection and
' transaction calls on objtxn are keyed by strUnqID, so environment values must be loaded before
' any of them. Helpers fill a TBLOMTASK table with per-control enable, visible and read-only
' flags, draw sequence numbers, and stamp audit columns into an ITEMDET table.
#Region "Imports"
Imports Microsoft.VisualBasic
Imports System
Imports System.Data.SqlClient
Imports System.Data
Imports System.Math
Imports System.Double
Imports System.DBNull
Imports System.Array
Imports System.Object
Imports System.DateTime
Imports System.Convert
Imports System.Type
Imports System.Activator

Imports DAL_INTACCTS

Imports WELNONO.INTACCTS.BL
Imports WELNONO.DAL_INTACCTS
Imports WELNONOFRW.FRW
Imports WELNONOFRW.FRW.TTDeveloper
Imports WELNONO.WELNONOGEN
Imports TTDataAccess.FRW.TTDataAccess
Imports WELNONOFRW.FRW.TTXMLMessage
Imports WELNONO.DAL_WELNONO
Imports WELNONOFRW.FRW.TTSeqCreator
Imports WELNONOFRW.FRW.TTUnAuthorized

#End Region

Namespace OM_StationeryMaster

    ''' <summary>
    ''' Keeps nearly all of its working state in fields rather than locals, so values such as
    ''' strUnqID, strLclRet, StrRet, dsRtn and strPrdId carry over from one method call to the next
    ''' on the same instance.
    ''' </summary>
    Public Class OM_StationeryMaster

#Region "Class Level Variable Declaration"


        ''' <summary>
        ''' Supplies the connection string through GetCnStr in FnAssgnEvToStr. FnDeleteFrmDB uses
        ''' the separate objBConfg instance for the same purpose.
        ''' </summary>
        Dim objBbkConfig As New CBS_Config.CBS_Config
        Dim objBL As New BL_AcctTransaction
        Dim objdraft As New WELNONOFRW.FRW.TTDraft.DAL_Draft
        ''' <summary>
        ''' Data-access object for the stationery records. It does the RCB duplicate check, insert,
        ''' update, select, ID check, approve, reject and delete, each driven by strUnqID plus a
        ''' Product value or the serialised dsRtn.
        ''' </summary>
        Dim objDAL As New DAL_StationeryMaster
        Dim ObjWELNONO As New clsWELNONO
        Dim objTDll As New StrManip
        Dim objTheDll As New StrManip
        Dim objWELNONOGEN As New clsWELNONOGEN
        Dim objXMLMsg As New clsXMLMessage
        ''' <summary>
        ''' Holds the connection and transaction for a request under the strUnqID key. Every create,
        ''' commit, rollback and close call in this class must pass the same key.
        ''' </summary>
        Dim objtxn As New DAComCon
        Dim objsys As New DAL_WELNONO.clsWELNONO
        ''' <summary>
        ''' Sequence generator shared by FnSeqNoGen, FnSetAutoNum and FnGetAutoNum.
        ''' </summary>
        Dim objseq As New TTSeqCreator.DAComCon_SeqCreator
        ''' <summary>
        ''' objuna and objUnAuth are two instances of the same unauthorised-queue type. The MC
        ''' branch of FnSetToDB uses both of them within one request.
        ''' </summary>
        Dim objuna As New TTUnAuthorized.TTUnAuthorized
        Dim objBSGen As New WELNONOGEN.clsWELNONOGEN
        Dim objadd As New DAL_TransactionEnquiry
        Dim objBSyGen As New WELNONOGEN.clsWELNONOGEN
        Dim objTTDepr As New StrManip
        Dim objBConfg As New CBS_Config.CBS_Config
        Dim objUnAuth As New TTUnAuthorized.TTUnAuthorized
        ''' <summary>
        ''' Environment collection that FuncGetXMLString fills and FnRtnEntColValue reads by key,
        ''' for example "evUsrId". It is a field, so a method that reads it without reparsing sees
        ''' the values from the last parse.
        ''' </summary>
        Dim ColnEntVar() As Collection
        Private _ParentMnuId As String
        Private _ScrXmlSchema As String
        Private _ParentXML As String
        Dim strScrChangXML, _ScrXmlCaption, _ParentScrId, strCrtdBy, StrMnuId, strerrmsg1 As String
        Dim SelectedItems, StrChrgId, strapprove, strPKID, StrBrId, strSlNo, strchecksum, StrCommitFld, stradd As String
        Dim strCrtdDtTime, strerrmsg, strlang, strTblName, strOPRTN, strUnqID As String
        Dim strScrMnVal, strMsgID, StrFldNm, StrtblNm, mode, strconn, strPrdId, StrDispFld As String
        Dim strSellerCode, StrMsgParam As String
        Dim strscreenxml, StrOprBrId As String
        Dim strtxnflag, strScrID As String
        Dim tranmode1, tranmode2 As Boolean
        ''' <summary>
        ''' dsRtn holds the parsed screen data that replies are rebuilt from. The U branch of
        ''' FnFetchFrmDB replaces it with the queued version of the screen.
        ''' </summary>
        Dim dsRtn, dsBy, ds, DsSel, dss As New DataSet
        Dim dsdraft, dsChrgTmp As New DataSet
        Dim dsnew, DsObj, dsAddRef, dsAdd, dsDesc As New DataSet
        Dim DRW, dradd As DataRow
        Dim dssnew, dssupd As New DataSet
        Dim dsreturn As New DataSet

        ''' <summary>
        ''' In VB, Dim X(2) creates three elements, indexes 0 to 2. The code uses only index 0 for
        ''' the status and index 1 for the XML.
        ''' </summary>
        Dim StrRet(2), StrUnRet(2), StrAddRet(2), StrRetLcl(2), strChargeID(2), Ret(2), RetDesc(2), strLclRet(2) As String
        Dim strAppRet(2), StrSelChkLstItems() As String

        ''' <summary>
        ''' inti is the row index for the existing-column branch of FnAssignToDS. Nothing in this
        ''' class assigns it, so it keeps its Integer default of 0.
        ''' </summary>
        Dim inti, IntVald As Integer
        Dim strScrMVal As String
        Dim stropbrid As String

#End Region

#Region "FnInit"
        ''' <summary>
        ''' Builds the reply for first page load. It loads the environment, reparses the XML into
        ''' dsRtn, copies the evBrId value into TBLCONTROL.OprBrID and returns status "-1" with the
        ''' rebuilt XML.
        ''' </summary>
        Public Function FnInitPage(ByVal strXml As String, Optional ByVal AllowOverride As Boolean = False) As String()
            Try
                ' This local ds hides the class field ds, so the parse inside FnAssgnEvToStr fills
                ' this DETAIL dataset and leaves the field alone.
                Dim ds As New DataSet
                Dim RetStr(2) As String
                ds.DataSetName = "DETAIL"
                FnAssgnEvToStr(strXml, ColnEntVar, ds)
                objXMLMsg.FuncGetXMLString(strXml, ColnEntVar, dsRtn, strerrmsg, _ScrXmlSchema)
                ' TBLCONTROL must already have a row 0 in the incoming XML, or this assignment
                ' throws.
                dsRtn.Tables("TBLCONTROL").Rows(0)("OprBrID") = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evBrId")
                RetStr(0) = "-1"
                RetStr(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg)
                Return RetStr
            Catch ex As Exception

                Throw
            End Try
        End Function
#End Region


#Region "Public Parent Variables"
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

#Region "Screen Params"

        ''' <summary>
        ''' Parses the XML into DS and ColnEntVar, reads the connection string, and copies the
        ''' environment values that the other methods rely on into fields. The Coln parameter is not
        ''' read, because the body fills the ColnEntVar field directly.
        ''' </summary>
        Private Function FnAssgnEvToStr(ByVal strXML As String, ByRef Coln() As Collection, ByRef DS As DataSet)

            Try
                '.................Insert all the evv to variables
                objXMLMsg.FuncGetXMLString(strXML, ColnEntVar, DS, strerrmsg, _ScrXmlSchema)

                ' strconn is read here for use by the FuncCreateConnection calls in FnSetToDB,
                ' FnFetchFrmDB, FnRtnListItem and FnCallFrmUIEvent.
                strconn = objBbkConfig.GetCnStr

                StrMnuId = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evMnuId")
                strCrtdBy = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evUsrId")
                strCrtdDtTime = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evDateTime")
                strlang = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evUsrBrwLang")
                ' strOPRTN selects the branch in FnSetToDB and FnFetchFrmDB, so those methods must
                ' call this one before testing the tag.
                strOPRTN = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evOprtnTag")
                StrOprBrId = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evBrId")
                strScrID = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evScrId")
                ' The key joins user, menu and evDateTime values. For example, user "AB", menu
                ' "M7" and evDateTime "12 34" give "ABM712 34", which the next line turns into
                ' "ABM71234".
                strUnqID = strCrtdBy & StrMnuId & strCrtdDtTime
                strUnqID = Replace(strUnqID, " ", "")

            Catch ex As Exception
                Throw

            End Try
        End Function
#End Region
#Region " Page Events"

        ''' <summary>
        ''' Handles save-type operations by strOPRTN. NC or GC checks the RCB for duplicates, queues
        ''' the entry and inserts it. MC queues the entry and updates the record. A approves through
        ''' the queue, and R rejects. Each branch commits or rolls back itself, and the Finally
        ''' block then commits again when no exception occurred, or rolls back after one, before
        ''' closing the connection.
        ''' </summary>
        Public Function FnSetToDB(ByVal strXml As String, _
                                   ByVal AllowOverride As String) As String()

            Try
                Dim DefXML, RCXML As String
                Dim StrRetSeqNum(2) As String
                Dim dss As New DataSet
                Dim dsDef, dsRC, dsRetRC As New DataSet
                Dim FinalAcct, EligibleAcctNum, StrAcctBrId As String
                Dim strChkFlag As String = "0"
                Dim strProduct, strStatPrdId, strUnAuthPrdId, strBusnsDt, strUsrId As String

                ' The Finally block commits while this flag is "-1" and rolls back otherwise. It
                ' is set to "-1" here and only an exception sets it to "0".
                StrCommitFld = "-1"
                ' The class field ds receives this parse, because this method declares no local
                ' ds.
                FnAssgnEvToStr(strXml, ColnEntVar, ds)
                objXMLMsg.FuncGetXMLString(strXml, ColnEntVar, dsRtn, strerrmsg, _ScrXmlSchema)
                ' TBLCONTROLDEF with a HDU_PK_ID value must be present. A missing table or row
                ' raises an exception, and the Catch block then clears the commit flag.
                strPKID = dsRtn.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID")
                ' The Product column feeds several keys below. strScrMnVal and strUnAuthPrdId read
                ' it from the first table by position, and the others read it from TBLCONTROL by
                ' name, so they agree only when TBLCONTROL is the first table.
                strScrMnVal = dsRtn.Tables(0).Rows(0).Item("Product")
                strProduct = dsRtn.Tables("TBLCONTROL").Rows(0).Item("Product")
                strTblName = dsRtn.Tables(0).TableName
                StrDispFld = dsRtn.Tables("TBLCONTROL").Rows(0).Item("Product")
                strStatPrdId = dsRtn.Tables("TBLCONTROL").Rows(0).Item("Product")
                ' _ParentMnuId is replaced by the evScrId value here, so the parent-queue steps
                ' below run only when that environment value is non-empty.
                _ParentMnuId = objBSyGen.FnRtnEntColValue(ColnEntVar, "evScrId")
                strUnAuthPrdId = dsRtn.Tables(0).Rows(0).Item("Product")
                strBusnsDt = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBusnsDt")
                strUsrId = objBSyGen.FnRtnEntColValue(ColnEntVar, "evUsrId")

                strCrtdBy = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evUsrId")

                ' The connection is opened for every operation tag, and only the NC/GC branch
                ' starts a ReadCommitted transaction on it.
                tranmode1 = objtxn.FuncCreateConnection(strUnqID, strconn)
                If (strOPRTN = "NC" Or strOPRTN = "GC") Then
                    tranmode2 = objtxn.FuncBeginTransaction(strUnqID, DAComCon.UdtTransactionLevel.ReadCommitted)
                    Dim StrRetRCB(2) As String
                    Dim dsTblRCBxml As DataSet
                    Dim dsRetTblrcbxml As DataSet

                    Dim Strdsdrftchk As String
                    Dim strTblRCBXml As String
                    ' The whole dsRtn is serialised once and reused as the payload for the RCB
                    ' check, the queue entry and the insert.
                    strTblRCBXml = objTDll.FnDSToXML(dsRtn)
                    strLclRet = objDAL.FunHO_sCheckRCB(strUnqID, strTblRCBXml)
                    ' When the RCB check reply is not "-1", nothing else runs in this branch, and
                    ' that reply flows unchanged to the final return below.
                    If strLclRet(0) = "-1" Then
                        dsTblRCBxml = New DataSet
                        dsRetTblrcbxml = New DataSet
                        DsSel = objTDll.FnXMLToDS(strLclRet(1), "")


                        ' The first cell of the check result decides the case. "-1" means the RCB
                        ' is free and the insert goes ahead, and any other value answers "0" with
                        ' the duplicate message.
                        If (DsSel.Tables(0).Rows(0).Item(0) = "-1") Then
                            If _ParentMnuId <> "" Then
                                ' A parent-menu queue entry is added only when a fetch for this
                                ' Product and branch returns "0", meaning no entry already exists,
                                ' so repeated saves do not stack parent entries.
                                Ret = objuna.FnFetchFrmUnAuth(strUnqID, _ParentMnuId, strScrMnVal, StrOprBrId)
                                If Ret(0) = "0" Then
                                    Ret = objuna.FnInsertUnAuth(strUnqID, _ParentMnuId, strScrMnVal, StrOprBrId, StrDispFld, strUsrId, strBusnsDt, strTblRCBXml)
                                End If
                            End If
                            Dim strAddFlag As String
                            strAddFlag = "Y"
                            ' For the insert, a "-1" result leads to the success message P006;
                            ' any other result answers status "0" with E001 and rolls back.
                            strLclRet = objDAL.FunINT_sInsStationery(strUnqID, strStatPrdId, strTblRCBXml)
                            If strLclRet(0) = "-1" Then
                                strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P006", "Process", objTDll.FNReadResource("P006", strlang, "MSG"), "")
                                strLclRet(0) = "-1"
                            Else
                                strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "E001", "Error", objTDll.FNReadResource("E001", strlang, "MSG"), "")
                                strLclRet(0) = "0"
                                objtxn.FuncRollbackTransaction(strUnqID)
                            End If
                        Else

                            StrRet(0) = "0"
                            ' This message uses a literal text for both its ID and its text
                            ' instead of a resource lookup, so it is not translated by strlang.
                            strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "RCB Number Already Exists", "Process", "RCB Number Already Exists", "")
                            StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg)
                            ' Returning from inside Try still runs Finally. The flag is still "-1"
                            ' at this point, so the duplicate path ends with a commit call and a
                            ' closed connection.
                            Return StrRet

                        End If
                    End If
                ElseIf strOPRTN = "MC" Then
                    ' Both XML strings hold the same serialised dsRtn. One goes to the queue and
                    ' the other to the update.
                    Dim strchrgmcxml As String = objTDll.FnDSToXML(dsRtn)
                    Dim strunAuthXML As String = objTDll.FnDSToXML(dsRtn)
                    ' fnreturn is set to "0" when a queue insert fails. The update below runs
                    ' whatever its value.
                    Dim fnreturn As String
                    If Not _ParentMnuId = "" Then
                        ' With a parent menu, this screen's own queue entries for the Product are
                        ' cleared first. The parent entry is added only if the parent queue has
                        ' none, and a fresh entry under StrMnuId follows when that parent insert
                        ' succeeds or when the parent already had one.
                        strLclRet = objuna.FnDelUnAuthRecs(strUnqID, StrMnuId, strScrMnVal, strlang)
                        strLclRet = objUnAuth.FnFetchFrmUnAuth(strUnqID, _ParentMnuId, strScrMnVal, StrOprBrId)
                        If strLclRet(0) = "0" Then
                            strLclRet = objUnAuth.FnInsertUnAuth(strUnqID, _ParentMnuId, strScrMnVal, StrOprBrId, strUnAuthPrdId, strCrtdBy, strBusnsDt, strchrgmcxml)
                            If strLclRet(0) = "-1" Then
                                strLclRet = objUnAuth.FnInsertUnAuth(strUnqID, StrMnuId, strScrMnVal, StrOprBrId, strUnAuthPrdId, strCrtdBy, strBusnsDt, strchrgmcxml)
                                If strLclRet(0) <> "-1" Then
                                    fnreturn = "0"
                                End If
                            Else
                                fnreturn = "0"
                            End If
                        Else
                            strLclRet = objUnAuth.FnInsertUnAuth(strUnqID, StrMnuId, strScrMnVal, StrOprBrId, strUnAuthPrdId, strCrtdBy, strBusnsDt, strchrgmcxml)
                            If strLclRet(0) <> "-1" Then
                                fnreturn = "0"
                            End If
                        End If
                    Else

                        strLclRet = objUnAuth.FnInsertUnAuth(strUnqID, StrMnuId, strScrMnVal, StrOprBrId, strUnAuthPrdId, strCrtdBy, strBusnsDt, strchrgmcxml)
                        If strLclRet(0) <> "-1" Then
                            fnreturn = "0"
                        End If
                    End If

                    ' Only this update result decides the MC reply. "-1" gives P001 and a commit,
                    ' and anything else gives E001 and a rollback.
                    strLclRet = objDAL.FuncINS_sUPStationery(strunAuthXML, strStatPrdId, strUnqID)

                    If strLclRet(0) = "-1" Then
                        StrRet(0) = "-1"
                        strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P001", "Process", objTDll.FNReadResource("P001", strlang, "MSG"), "")
                        objtxn.FuncCommitTransaction(strUnqID)
                    Else
                        StrRet(0) = "0"
                        strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "E001", "Error", objTDll.FNReadResource("E001", strlang, "MSG"), "")
                        objtxn.FuncRollbackTransaction(strUnqID)
                    End If
                    StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg)
                    Return StrRet

                ElseIf strOPRTN = "A" Then
                    Dim strAppXML, strAppxmlds As String
                    Dim objAppcls As New TTUnAuthorized.TTUnAuthorized
                    Dim dsAppXml As New DataSet
                    Dim objAppTdll As New StrManip
                    Dim strAppRetunauth() As String
                    Dim strAppAcctBrId, strAppfnreturn, strAppdescXml, strAppLtstTrnXml, strAppShrAcctMst, strAppsbcaTrnXML As String
                    Dim dsSbcaTrnDS, dsShrAcctMst, dsLtsTrnDs, dsAppShrAcctMst As DataSet
                    Dim dsSbcaTrnDs_app, dsLtsTrnDS_app, dsAppShrAcctMst_app As DataSet
                    Dim banlet, strApvMsgId, Strdepandloan As String
                    strAppxmlds = objTDll.FnDSToXML(dsRtn)
                    ' FnApprove returns "1" when the approval may proceed. Codes "2" to "5" map to
                    ' the messages chosen below.
                    strAppRetunauth = objAppcls.FnApprove(strUnqID, StrMnuId, strScrMnVal, StrOprBrId, strCrtdBy, strBusnsDt)
                    If strAppRetunauth(0) = "1" Then
                        strLclRet = objDAL.ApproveStatMst(strUnqID, strScrMnVal, strAppxmlds)
                        ' For this call a "-1" result is handled as a failure, giving E001 and a
                        ' rollback. Any other result deletes this screen's queue entries, adds
                        ' P003 and commits.
                        If strLclRet(0) = "-1" Then
                            strLclRet(0) = "0"
                            strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "E001", "Error", objTDll.FNReadResource("E001", strlang, "MSG"), "")
                            objtxn.FuncRollbackTransaction(strUnqID)
                        Else
                            strLclRet = objAppcls.FnDelUnAuthRecs(strUnqID, StrMnuId, strScrMnVal, strlang)
                            StrRet(0) = "-1"
                            strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P003", "Process", objTDll.FNReadResource("P003", strlang, "MSG"), "")
                            objtxn.FuncCommitTransaction(strUnqID)
                        End If
                    Else
                        ' An unlisted code leaves strApvMsgId as Nothing. VB treats Nothing as
                        ' equal to "", so no message is appended and only the "0" status is
                        ' returned.
                        If strAppRetunauth(0) = "2" Then
                            strApvMsgId = "P014"
                        ElseIf strAppRetunauth(0) = "3" Then
                            strApvMsgId = "P007"
                        ElseIf strAppRetunauth(0) = "4" Then
                            strApvMsgId = "V040"
                        ElseIf strAppRetunauth(0) = "5" Then
                            strApvMsgId = "P008"
                        End If
                        strLclRet(0) = "0"
                        If strApvMsgId <> "" Then
                            strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, strApvMsgId, "Process", objAppTdll.FNReadResource(strApvMsgId, strlang, "MSG"), "")
                        End If
                    End If
                End If

                ' R is tested in a separate If after the main chain. NC, GC and A pass through
                ' this test with a false result, and MC has already returned.
                If strOPRTN = "R" Then
                    Dim strXmlRejds As String
                    strXmlRejds = objTDll.FnDSToXML(dsRtn)
                    ' As with approval, a "-1" from FnRejectStatMst takes the E001 rollback path,
                    ' and any other value clears the queue entries and gives P004.
                    strLclRet = objDAL.FnRejectStatMst(strUnqID, strScrMnVal, strXmlRejds)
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
                End If
                ' NC, GC and A reach this point. Their status is whatever the last DAL or queue
                ' call left in strLclRet(0), or "0" for an approval refused or failed.
                strScrChangXML = objTDll.FnDSToXML(dsRtn)
                ' Item 1 is overwritten with the reply XML, while item 0 keeps the status that the
                ' branch left.
                strLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg)
                Return strLclRet

            Catch ex As Exception
                ' The flag is cleared before rethrowing, so Finally rolls back instead of
                ' committing.
                StrCommitFld = "0"
                Throw
            Finally
                If StrCommitFld = "-1" Then
                    objtxn.FuncCommitTransaction(strUnqID)
                Else
                    objtxn.FuncRollbackTransaction(strUnqID)
                End If

                ' Closing by strUnqID runs on every exit path: normal return, early return or
                ' exception.
                objtxn.FuncCloseConnection(strUnqID)
            End Try
        End Function

#End Region

#Region "Function To child Approval"

        ''' <summary>
        ''' Reads the business date, the branch ID from CUS_tCusMst and the product and account from
        ''' CUS_tShrAcctMst, which must all have a row 0. It then carries an existing error message
        ''' into strerrmsg and can append child messages. The strLclRet parameter hides the field of
        ''' the same name and is passed ByRef, so the caller's array receives the updated status and
        ''' messages.
        ''' </summary>
        Public Function FnChkChildApproval(ByVal strUnqID As String, ByVal ds As DataSet, ByRef strLclRet() As String) As String()

            Try

                Dim dsChildDs As DataSet
                Dim intCol As Integer
                Dim intRow As Integer
                Dim StrStartDt, StrAcct As String
                Dim StrRtnChctl(2) As String
                Dim strMsgText As String

                StrStartDt = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evBusnsDt")
                StrBrId = ds.Tables("CUS_tCusMst").Rows(0).Item("BrID")
                strPrdId = ds.Tables("CUS_tShrAcctMst").Rows(0).Item("PrdID")
                StrAcct = ds.Tables("CUS_tShrAcctMst").Rows(0).Item("AcctID")

                ' A "0" status on entry means strLclRet(1) already holds a message string, which
                ' becomes the base that further messages are appended to.
                If (strLclRet(0) = "0") Then
                    strerrmsg = strLclRet(1)
                End If

                dsChildDs = New DataSet
                If (StrRtnChctl(0) = "0") Then
                    dsChildDs = objTDll.FnXMLToDS(StrRtnChctl(1), "")
                    ' Each row supplies an ERRORNO, which is looked up as a localised resource,
                    ' and a VALUE, which fills the message's parameters. Each appended message is
                    ' copied into strLclRet(1) so the caller sees the running total.
                    For intRow = 0 To dsChildDs.Tables(0).Rows.Count - 1
                        strLclRet(0) = StrRtnChctl(0)
                        strerrmsg1 = objTDll.FNReadResource(dsChildDs.Tables(0).Rows(intRow).Item("ERRORNO"), strlang, "MSG")
                        strMsgText = clsXMLMessage.FnAssgnMsgParam(dsChildDs.Tables(0).Rows(intRow).Item("VALUE"), strerrmsg1)
                        strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, dsChildDs.Tables(0).Rows(intRow).Item("ERRORNO"), "ERROR", strMsgText, "")
                        strLclRet(1) = strerrmsg
                    Next
                End If

            Catch ex As Exception

                Throw
            End Try
        End Function


#End Region
#Region "Function  Fetch"

        ''' <summary>
        ''' Loads data for display by strOPRTN. M loads a record for modification, N proposes the
        ''' next Product number, U loads the pending queued version, and V loads a record for
        ''' viewing after an ID check. No transaction is begun here, and Finally always closes the
        ''' connection.
        ''' </summary>
        Public Function FnFetchFrmDB(ByVal strXml As String, Optional ByVal AllowOverride As Boolean = False) As String()
            Try
                Dim PrevStmtDWXml, NextStmtDyWisXML As String
                Dim StrRcbNo, strScripName, StrScripDesc As String
                Dim StrMarketPrice As String
                Dim strStatPrdId As String

                ' The field ds receives this parse, and the reply is built from dsRtn, which is
                ' parsed on the next line.
                FnAssgnEvToStr(strXml, ColnEntVar, ds)


                objXMLMsg.FuncGetXMLString(strXml, ColnEntVar, dsRtn, strerrmsg, _ScrXmlSchema)

                strPKID = dsRtn.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID")
                strScrMnVal = dsRtn.Tables(0).Rows(0).Item("Product")
                strStatPrdId = dsRtn.Tables("TBLCONTROL").Rows(0).Item("Product")
                strTblName = dsRtn.Tables(0).TableName
                StrDispFld = dsRtn.Tables("TBLCONTROL").Rows(0).Item("Product")
                strSlNo = dsRtn.Tables("TBLCONTROL").Rows(0).Item("Product")
                strTblName = dsRtn.Tables(0).TableName
                StrDispFld = dsRtn.Tables("TBLCONTROL").Rows(0).Item("Product")


                tranmode1 = objtxn.FuncCreateConnection(strUnqID, strconn)

                If (strOPRTN = "M") Then
                    objBL.ScrXmlSchema = _ScrXmlSchema

                    ' AllowOverride is handed to the select unchanged. A "-1" reply carries the
                    ' record XML in item 1.
                    strLclRet = objDAL.FuncINT_sSelStationery(strUnqID, strStatPrdId, AllowOverride)


                    If (strLclRet(0) = "-1") Then
                        Dim WCGdsAddRlstDS As New DataSet()


                        dsAdd = New DataSet
                        ' The reply table is looked up as "table". DataTableCollection falls back
                        ' to a case-insensitive match when no exact name exists, so a table named
                        ' "Table" is also found.
                        dsAdd = objTDll.FnXMLToDS(strLclRet(1), "")

                        Dim dr As DataRow
                        dr = dsRtn.Tables("TBLCONTROL").Rows(0)
                        ' Seven columns are copied from the stored row into TBLCONTROL row 0, so
                        ' TBLCONTROL must already define each of them, or the assignment throws.
                        dsRtn.Tables("TBLCONTROL").Rows(0)("Product") = dsAdd.Tables("table").Rows(0)("Product")
                        dsRtn.Tables("TBLCONTROL").Rows(0)("RCB") = dsAdd.Tables("table").Rows(0)("RCB")
                        dsRtn.Tables("TBLCONTROL").Rows(0)("ItemName") = dsAdd.Tables("table").Rows(0)("ItemName")
                        dsRtn.Tables("TBLCONTROL").Rows(0)("ItemDesc") = dsAdd.Tables("table").Rows(0)("ItemDesc")
                        dsRtn.Tables("TBLCONTROL").Rows(0)("MinimumStock") = dsAdd.Tables("table").Rows(0)("MinimumStock")
                        dsRtn.Tables("TBLCONTROL").Rows(0)("MaximumStock") = dsAdd.Tables("table").Rows(0)("MaximumStock")
                        dsRtn.Tables("TBLCONTROL").Rows(0)("ReorderStock") = dsAdd.Tables("table").Rows(0)("ReorderStock")

                        StrRet(0) = "-1"

                        dr = Nothing
                    End If
                    ' A "0" reply means no such record. It returns status "1" with V017 and skips
                    ' the evTaskName change below. Any other reply, such as "2", falls through and
                    ' is reported as "-1".
                    If (strLclRet(0) = "0") Then
                        strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "V017", "VALIDATION", objTDll.FNReadResource("V017", strlang, "MSG"), "")
                        strLclRet(0) = "1"


                        strLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg)
                        Return strLclRet
                    End If
                    strLclRet(0) = "-1"
                    strLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg)
                    Return strLclRet

                ElseIf (strOPRTN = "N") Then
                    objBL.ScrXmlSchema = _ScrXmlSchema

                    ' Only GetNextValue is called here, unlike FnSetAutoNum, which also calls
                    ' SetNextValue.
                    dsRtn.Tables("TBLCONTROL").Rows(0)("Product") = FnGetAutoNum(strUnqID, "Product")
                    StrRet(0) = "-1"
                ElseIf (strOPRTN = "U") Then
                    '............Un-Authorised Part...................
                    Dim strUnAuthXML As String
                    Dim StrRetUnAuth() As String
                    Dim strUnAuthPKID As String

                    strUnAuthPKID = dsRtn.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID")
                    ' The queue entry is located by the HDU_PK_ID of the screen, not by Product.
                    StrRetUnAuth = objUnAuth.FnGETUnAuth(strUnqID, strUnAuthPKID)

                    If (StrRetUnAuth(0) = "-1") Then
                        ' The queue reply is a dataset whose first cell holds the stored screen
                        ' XML. That XML is parsed again and replaces dsRtn, so the reply shows the
                        ' queued data instead of the request.
                        dsRtn = objTTDepr.FnXMLToDS(StrRetUnAuth(1), "")
                        strUnAuthXML = dsRtn.Tables(0).Rows(0).Item(0)
                        dsRtn = objTTDepr.FnXMLToDS(strUnAuthXML, "")

                        StrRet(0) = "-1"

                    Else
                        strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "V017", "PROCESS", objTTDepr.FNReadResource("V017", strlang, "MSG"), "")
                        StrRet(0) = "0"

                    End If

                    '............End Un-Authorized Part...............
                ElseIf (strOPRTN = "V") Then

                    Dim strRCBDs As New DataSet
                    Dim strStationeryDs, strstatDS_app, dsStatChk, dsStatDtl As New DataSet
                    Dim strIdCheck, strStatus As String
                    Dim StrRetSbcaTrnDS, StrRetSbcaTrn, strmode, strstatDs As DataSet
                    Dim StrAMT, StrRetAmt() As String

                    ' FnIDCheckStatMst returns "-1" when the ID is known. Any other value takes
                    ' the P019 branch, and "0" additionally marks strLclRet(0).
                    strIdCheck = objDAL.FnIDCheckStatMst(strUnqID, strScrMnVal)


                    If (strIdCheck = "0") Then
                        strLclRet(0) = "0"

                    End If

                    If (strIdCheck = "-1") Then
                        ' StrRet is the class field here, so the select reply replaces the whole
                        ' array, and item 1 is overwritten with the rebuilt XML before returning.
                        StrRet = objDAL.FuncINT_sSelStationery(strUnqID, strStatPrdId, AllowOverride)

                        If (StrRet(0) = "-1") Then
                            Dim WCGdsAddRlstDS, CLDs_app As New DataSet()

                            dsStatChk = objTDll.FnXMLToDS(StrRet(1), "")
                            dsStatDtl = New DataSet
                            dsStatDtl = objTDll.FnXMLToDS(StrRet(1), "")

                            ' The table and a first row are checked before copying, so an empty
                            ' result leaves TBLCONTROL as the request sent it.
                            If (dsStatChk.Tables.Contains("Table")) Then
                                If dsStatChk.Tables("Table").Rows.Count > 0 Then

                                    dsRtn.Tables("TBLCONTROL").Rows(0)("Product") = dsStatDtl.Tables("table").Rows(0)("Product")
                                    dsRtn.Tables("TBLCONTROL").Rows(0)("RCB") = dsStatDtl.Tables("table").Rows(0)("RCB")
                                    dsRtn.Tables("TBLCONTROL").Rows(0)("ItemName") = dsStatDtl.Tables("table").Rows(0)("ItemName")
                                    dsRtn.Tables("TBLCONTROL").Rows(0)("ItemDesc") = dsStatDtl.Tables("table").Rows(0)("ItemDesc")
                                    dsRtn.Tables("TBLCONTROL").Rows(0)("MinimumStock") = dsStatDtl.Tables("table").Rows(0)("MinimumStock")
                                    dsRtn.Tables("TBLCONTROL").Rows(0)("MaximumStock") = dsStatDtl.Tables("table").Rows(0)("MaximumStock")
                                    dsRtn.Tables("TBLCONTROL").Rows(0)("ReorderStock") = dsStatDtl.Tables("table").Rows(0)("ReorderStock")


                                    StrRet(0) = "-1"
                                    If (StrRetLcl(0) = "-1") Then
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
                ' evTaskName is set to "ChkLstBoxLoad" for the N, U and V paths and for unknown
                ' tags before the reply is built. The M path returns earlier without it.
                objWELNONOGEN.FnChngEntColValues(ColnEntVar, "evTaskName", "ChkLstBoxLoad")
                StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg)
                Return StrRet

            Catch ex As Exception

                Throw
            Finally
                objtxn.FuncCloseConnection(strUnqID)
            End Try

        End Function
#End Region

#Region "Function  Delete"
        ''' <summary>
        ''' Deletes the record whose key is the Product value in row 0 of the first table. Unlike
        ''' the other entry methods it reads the environment itself instead of calling
        ''' FnAssgnEvToStr. Its strUnqID keeps any spaces, and the branch is read under both
        ''' "evBrID" and "evBrId".
        ''' </summary>
        Public Function FnDeleteFrmDB(ByVal strXml As String, Optional ByVal AllowOverride As Boolean = False) As String()
            Try

                Dim StrRet(2) As String
                Dim strStationaryXml As String
                Dim strUserID, strdate, strDtTime, strStatPrdId, strStatTblNm As String

                objXMLMsg.FuncGetXMLString(strXml, ColnEntVar, dsRtn, strerrmsg, _ScrXmlSchema)


                strScrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evScrId")
                strUserID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evUsrId")
                strOPRTN = objBSyGen.FnRtnEntColValue(ColnEntVar, "evOprtnTag")
                StrMnuId = objBSyGen.FnRtnEntColValue(ColnEntVar, "evMnuId")
                strdate = objBSyGen.FnRtnEntColValue(ColnEntVar, "evLogDt")
                strDtTime = objBSyGen.FnRtnEntColValue(ColnEntVar, "evDateTime")
                StrOprBrId = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBrID")
                strlang = objBSyGen.FnRtnEntColValue(ColnEntVar, "evUsrBrwLang")
                StrBrId = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBrId")

                strUnqID = strUserID & StrMnuId & strDtTime
                strconn = objBConfg.GetCnStr
                objtxn.FuncCreateConnection(strUnqID, strconn)

                strStatTblNm = "INT_tAcctMst"
                strStatPrdId = dsRtn.Tables(0).Rows(0).Item("Product")
                ' The success test is reversed here as well. "-1" leads to E001 and a rollback,
                ' and any other value clears the queue entries for this Product, adds P002 and
                ' commits.
                strLclRet = objDAL.FnDeleteStatMst(strUnqID, strStatPrdId, strStationaryXml)

                If strLclRet(0) = "-1" Then
                    StrRet(0) = "0"
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "E001", "Error", objTDll.FNReadResource("E001", strlang, "MSG"), "")
                    objtxn.FuncRollbackTransaction(strUnqID)
                Else
                    strLclRet = objuna.FnDelUnAuthRecs(strUnqID, StrMnuId, strStatPrdId, strlang)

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
#End Region

#Region "Function  ListItem"

        ''' <summary>
        ''' Writes branch-name and seller-code descriptions from a lookup result into row 0 of
        ''' LON_tInstEnt.
        ''' </summary>
        Private Function FnAssignDescrFlds(ByVal ds As DataSet)

            Try


                Dim dsDescrs As New DataSet
                Dim strDescRet() As String


                If (strDescRet(0) = "-1") Then
                    dsDescrs = objTheDll.FnXMLToDS(strDescRet(1), "")
                    ' Only DBrID is tested, and both description columns are added together when
                    ' it is absent.
                    If Not ds.Tables("FAM_tMasterCreation").Columns.Contains("DBrID") Then
                        ds.Tables("FAM_tMasterCreation").Columns.Add("DBrID")
                        ds.Tables("FAM_tMasterCreation").Columns.Add("DSellerCode")
                    End If
                    ds.Tables("LON_tInstEnt").Rows(0).Item("DBrID") = dsDescrs.Tables(0).Rows(0).Item("BrName")
                    ds.Tables("LON_tInstEnt").Rows(0).Item("DSellerCode") = dsDescrs.Tables(0).Rows(0).Item("SellerCode")

                End If
            Catch ex As Exception

                Throw

            End Try
        End Function
        Public Function FnRtnListItem(ByVal strPurpose As String, ByVal strxml As String) As String

            Try
                Dim col As New Collection
                Dim dsAcct As New DataSet
                Dim colListValues As New Collection


                FnAssgnEvToStr(strxml, ColnEntVar, ds)

                objtxn.FuncCreateConnection(strUnqID, strconn)
                If strPurpose = "LCharge" Then
                    ' "Manual" stands in when CUS_tShrAcctMst has no rows or a null PrdID. The
                    ' table itself must exist, and without a PrdID column the parameter still goes
                    ' out with whatever strPrdId holds from earlier calls.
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
                    col.Add("@P_PrdID")
                    colListValues.Add(strPrdId)
                End If


                ' FuncInitComp runs before every list fetch, and the parameter names and values
                ' are passed as two parallel collections in matching order.
                Call ObjWELNONO.FuncInitComp()
                DsObj = ObjWELNONO.FnRtnListItem(strUnqID, strPurpose, colListValues, col)
                Return objTDll.FnDSToXML(DsObj)
            Catch ex As Exception

                Throw
            Finally
                objtxn.FuncCloseConnection(strUnqID)
            End Try
        End Function
#End Region

#Region " Functions For All Control Event"

        ''' <summary>
        ''' Copies buy date, quantity, total value and market rate from the first table of dsLcl
        ''' into the matching TBLCONTROL columns, and returns the shared strLclRet with status "-1".
        ''' dsLcl is built from the XML held in strLclRet(1) on entry.
        ''' </summary>
        Public Function FnCallFrmUIEvent(ByVal xmlstr As String, ByVal ctrlname As String, ByVal Eventname As String, Optional ByVal AllowOverride As Boolean = False)
            Try
                Dim strRetModeXml, strModuleXml As String
                Dim strClsFn As New DataSet, dsLcl As DataSet
                Dim StrRet(2) As String
                Dim strRCB As String

                strLclRet(0) = "-1"
                FnAssgnEvToStr(xmlstr, ColnEntVar, ds)

                objXMLMsg.FuncGetXMLString(xmlstr, ColnEntVar, dsRtn, strerrmsg, _ScrXmlSchema)
                ' TBLCONTROL must have a ScripName column, or this read throws before the
                ' connection is opened.
                Dim strEntScripNm As String = dsRtn.Tables("TBLCONTROL").Rows(0)("ScripName")
                tranmode1 = objtxn.FuncCreateConnection(strUnqID, strconn)
                dsLcl = objTDll.FnXMLToDS(strLclRet(1), "")
                dsRtn.Tables("TBLCONTROL").Rows(0)("BuyingDt") = dsLcl.Tables(0).Rows(0).Item("BuyDate")
                dsRtn.Tables("TBLCONTROL").Rows(0)("TotQuant") = dsLcl.Tables(0).Rows(0).Item("Quantity")
                dsRtn.Tables("TBLCONTROL").Rows(0)("TotalAmt") = dsLcl.Tables(0).Rows(0).Item("TotalValue")
                dsRtn.Tables("TBLCONTROL").Rows(0)("MarketRate") = dsLcl.Tables(0).Rows(0).Item("MarketRate")


                strLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg)
                Return strLclRet


            Catch ex As Exception

                Throw
            Finally
                objtxn.FuncCloseConnection(strUnqID)
            End Try
        End Function

#End Region

#Region " Common Part To Form Task & Task In Data Grid"

        ''' <summary>
        ''' Sets control flags for 17 detail controls, plus TXTConstCode and TXTPrdID in mode "AM",
        ''' by appending TBLOMTASK rows to ds. The TBLOMTASK table must already exist with its
        ''' columns, as FntaskMember creates it. The function has no Return statement, so callers
        ''' get Nothing and read the changes from ds.
        ''' </summary>
        Public Function Fntask(ByVal ds As DataSet, _
                               Optional ByVal strmode As String = "", _
                               Optional ByVal strCons As String = "I") As DataSet

            Dim bln As Boolean

            Try


                bln = False

                ' "U" and "H" both become "ReadOnly". Any other value, including "AM", is treated
                ' as editable.
                If strmode = "U" Then
                    strmode = "ReadOnly"
                End If
                If strmode = "H" Then
                    strmode = "ReadOnly"
                End If
                If strmode = "AM" Then

                    FnTaskGroup(ds, "TXTConstCode", "y", "y", "y", "n", "n", Nothing, True)
                    FnTaskGroup(ds, "TXTPrdID", "y", "y", "y", "n", "n", Nothing, True)

                End If

                If strmode <> "ReadOnly" Then
                    ' The flag order is Enable, Visible, ReadOnly, RowHide, ClearCtl. Editable
                    ' with "I" gives y,y,n,n,n, and editable otherwise gives n,n,n,y,n, which
                    ' hides the row.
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
                    ' In read-only mode, "I" gives n,y,y,n,n, so controls stay visible but locked.
                    ' Other values give n,n,y,y,n.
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
#End Region

#Region " Member Specific Task"

        ''' <summary>
        ''' Rebuilds TBLOMTASK in ds and fills it with control flags for member or non-member
        ''' details. strCusType "Mem" shows the details and "NonMem" hides them, and any other value
        ''' leaves only the table and its blank row.
        ''' </summary>
        Public Function FntaskMember(ByVal ds As DataSet, _
                                     Optional ByVal strCusType As String = "", _
                                     Optional ByVal strmode As String = "") As DataSet

            Dim bln As Boolean
            Dim dcTask As DataColumnCollection
            Dim drTask As DataRow
            Dim strShowHide As String

            Try

                bln = False
                ' DataTableCollection.Remove throws when no TBLOMTASK table exists, so callers
                ' must pass a dataset that already has one.
                ds.Tables.Remove("TBLOMTASK")
                ds.Tables.Add("TBLOMTASK")
                ' A blank row is added before the columns exist. FnTaskGroup then appends after
                ' it, so row 0 stays empty: with one row, intRw becomes 0+1=1, the row count 1 is
                ' not above 1, and a new row 1 receives the first control.
                drTask = ds.Tables("TBLOMTASK").NewRow
                ds.Tables("TBLOMTASK").Rows.Add(drTask)
                dcTask = ds.Tables("TBLOMTASK").Columns
                With dcTask
                    .Add("CTLID", Type.GetType("System.String"))
                    .Add("ENABLE", Type.GetType("System.String"))
                    .Add("VISIBLE", Type.GetType("System.String"))
                    .Add("READONLY", Type.GetType("System.String"))
                    .Add("ROWHIDE", Type.GetType("System.String"))
                    .Add("CLEARCTL", Type.GetType("System.String"))
                    .Add("FOCUSTOCTRL", Type.GetType("System.String"))
                End With

                strShowHide = ""
                If strCusType = "Mem" Then
                    strShowHide = "ShowMemDet"
                ElseIf strCusType = "NonMem" Then
                    strShowHide = "HideMemDet"
                Else
                    strShowHide = ""
                End If

                If strmode = "U" Then
                    strmode = "ReadOnly"
                End If
                If strmode = "H" Then
                    strmode = "ReadOnly"
                End If

                If strShowHide = "ShowMemDet" Then
                    If strmode = "ReadOnly" Then
                        FnTaskGroup(ds, "TXTAltID", "n", "y", "n", "n", "n", Nothing, True)
                        FnTaskGroup(ds, "TXTPrdID", "n", "y", "n", "n", "n", Nothing, True)
                        FnTaskGroup(ds, "LBLAcctID", "n", "y", "y", "n", "n", Nothing, True)
                        FnTaskGroup(ds, "CBOWhetherRepatriate", "n", "y", "y", "n", "n", Nothing, True)
                        FnTaskGroup(ds, "CBOAcctCyID", "n", "y", "n", "n", "n", Nothing, True)
                        FnTaskGroup(ds, "CKLChargeId", "n", "y", "n", "n", "n", Nothing, True)
                        ' WhetherRepatriate must read exactly "Yes" for the six landing and
                        ' constituent controls to be shown. Any other value hides their rows,
                        ' using ClearCtl "n" and RowHide "y".
                        If ds.Tables("CUS_tShrAcctMst").Rows(0)("WhetherRepatriate") = "Yes" Then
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
                        If ds.Tables("CUS_tShrAcctMst").Rows(0)("WhetherRepatriate") = "Yes" Then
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
                ElseIf strShowHide = "HideMemDet" Then
                    ' Non-member mode hides eleven controls whatever strmode says, and it leaves
                    ' TTFTXTConstituent untouched.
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

#End Region

#Region " Common Functions"

        ''' <summary>
        ''' The schema is passed into every FuncGetXMLString call and copied to objBL in
        ''' FnFetchFrmDB, so it must be set before the entry methods run.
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


#End Region

#Region " Process For Seq No Generating "

        ''' <summary>
        ''' Returns the next value for a purpose from the "Value" column of the first row of the
        ''' sequence reply. A purpose whose current value is "" is initialised first and drawn using
        ''' the prefix and suffix. An existing one is drawn with strlocation instead and ignores the
        ''' prefix and suffix.
        ''' </summary>
        Public Function FnSeqNoGen(ByVal strUnqID As String, ByVal Purpose As String, ByVal strlocation As String _
                                   , Optional ByVal strPrefx As String = "", _
                                       Optional ByVal strSuffx As String = "") As String
            Try
                Dim strValue As String
                Dim StrRtn As String
                With objseq
                    strValue = .GetCurrentValue(strUnqID, Purpose, "")
                    If strValue = "" Then
                        .InitializeSeqProperties(strUnqID, Purpose, 1, 1, "", _
                      "", 1, "", "", "", "", 0)
                        StrRtn = .GetNextValue(strUnqID, Purpose, strPrefx, strSuffx, "")
                        Return objTDll.FnXMLToDS(StrRtn, "").Tables(0).Rows(0).Item("Value")
                    End If
                    StrRtn = .GetNextValue(strUnqID, Purpose, strlocation)
                    Return objTDll.FnXMLToDS(StrRtn, "").Tables(0).Rows(0).Item("Value")
                End With
            Catch
                Throw
            End Try
        End Function
#End Region

#Region "Task group  Property for set the properties of code-task"

        ''' <summary>
        ''' Writes one row of TBLOMTASK for CtlID. With IsNewDataRow it appends a row, and otherwise
        ''' it overwrites the last row, which throws on an empty table because intRw is then -1. For
        ''' example, FnTaskGroup(ds, "X", "y", "n") stores ENABLE "y", VISIBLE "n" and "" in the
        ''' other four columns.
        ''' </summary>
        Public Function FnTaskGroup(ByRef dsTask As DataSet, ByVal CtlID As String, _
              Optional ByVal yRnEnable As Char = Nothing, _
              Optional ByVal yRnVisible As Char = Nothing, _
              Optional ByVal yRnReadOnly As Char = Nothing, _
              Optional ByVal yRnRowHide As Char = Nothing, _
              Optional ByVal yRnClearCtl As Char = Nothing, _
              Optional ByVal FocusToCtlID As String = Nothing, _
              Optional ByVal IsNewDataRow As Boolean = False)
            Dim intRw As Integer
            Try
                intRw = dsTask.Tables("TBLOMTASK").Rows.Count - 1


                If IsNewDataRow Then
                    intRw += 1
                    ' After the increment intRw equals Rows.Count, so this test holds and every
                    ' IsNewDataRow call adds a row.
                    If dsTask.Tables("TBLOMTASK").Rows.Count <= intRw Then
                        Dim NewDataRow As DataRow
                        NewDataRow = dsTask.Tables("TBLOMTASK").NewRow
                        dsTask.Tables("TBLOMTASK").Rows.Add(NewDataRow)
                    End If
                End If

                dsTask.Tables("TBLOMTASK").Rows(intRw).Item("CTLID") = CtlID

                ' An omitted Char argument is Nothing, which compares equal to Chr(0), so omitted
                ' flags are stored as "" rather than as a null character.
                If Not yRnEnable = Nothing Then
                    dsTask.Tables("TBLOMTASK").Rows(intRw).Item("ENABLE") = yRnEnable
                Else
                    dsTask.Tables("TBLOMTASK").Rows(intRw).Item("ENABLE") = ""
                End If

                If Not yRnVisible = Nothing Then
                    dsTask.Tables("TBLOMTASK").Rows(intRw).Item("VISIBLE") = yRnVisible
                Else
                    dsTask.Tables("TBLOMTASK").Rows(intRw).Item("VISIBLE") = ""
                End If

                If Not yRnReadOnly = Nothing Then
                    dsTask.Tables("TBLOMTASK").Rows(intRw).Item("READONLY") = yRnReadOnly
                Else
                    dsTask.Tables("TBLOMTASK").Rows(intRw).Item("READONLY") = ""
                End If

                If Not yRnRowHide = Nothing Then
                    dsTask.Tables("TBLOMTASK").Rows(intRw).Item("ROWHIDE") = yRnRowHide
                Else
                    dsTask.Tables("TBLOMTASK").Rows(intRw).Item("ROWHIDE") = ""
                End If

                If Not yRnClearCtl = Nothing Then
                    dsTask.Tables("TBLOMTASK").Rows(intRw).Item("CLEARCTL") = yRnClearCtl
                Else
                    dsTask.Tables("TBLOMTASK").Rows(intRw).Item("CLEARCTL") = ""
                End If


                ' A String compared with Nothing in VB also matches "", so an empty FocusToCtlID
                ' is stored as "", the same as an omitted one.
                If Not FocusToCtlID = Nothing Then
                    dsTask.Tables("TBLOMTASK").Rows(intRw).Item("FOCUSTOCTRL") = FocusToCtlID
                Else
                    dsTask.Tables("TBLOMTASK").Rows(intRw).Item("FOCUSTOCTRL") = ""
                End If


            Catch
                Throw
            End Try
        End Function
#End Region

#Region "Set The Values To Sequence"

        ''' <summary>
        ''' Draws the next value for the purpose and branch, then hands it to SetNextValue. When
        ''' that reply's Changed is not "0", its Value is returned instead. For example, a drawn
        ''' "41" with a reply of Changed "1" and Value "42" returns "42", and with Changed "0" it
        ''' returns "41". An empty reply returns Nothing.
        ''' </summary>
        Private Function FnSetAutoNum(ByVal strUnqID As String, ByVal strPurpose As String, ByVal strBrID As String)
            Try
                Dim dsSeq As New DataSet
                Dim ds1 As New DataSet

                With objseq
                    dsSeq = objTDll.FnXMLToDS(.GetNextValue(strUnqID, strPurpose, strBrID), "")
                    If dsSeq.Tables.Count > 0 Then
                        If dsSeq.Tables(0).Rows.Count > 0 Then
                            Dim strCurrentVal As String = dsSeq.Tables(0).Rows(0).Item("Value")
                            ds1 = objTDll.FnXMLToDS(.SetNextValue(strUnqID, strCurrentVal, strPurpose, "", strBrID), "")
                            If ds1.Tables(0).Rows(0).Item("Changed") <> "0" Then strCurrentVal = ds1.Tables(0).Rows(0).Item("Value")
                            Return strCurrentVal
                        End If
                    End If

                End With
            Catch
                Throw
            Finally
            End Try
        End Function

#End Region
        ''' <summary>
        ''' Returns the next sequence value for the purpose, using the StrBrId field as the branch.
        ''' An empty first table returns Nothing, and a reply with no table throws.
        ''' </summary>
        Private Function FnGetAutoNum(ByVal strUnqID As String, ByVal strPurpose As String)
            Try
                Dim dsSeq, ds1 As New DataSet
                With objseq
                    dsSeq = objTDll.FnXMLToDS(.GetNextValue(strUnqID, strPurpose, StrBrId), "")
                    If (dsSeq.Tables(0).Rows.Count > 0) Then
                        Dim strCurrentVal As String = dsSeq.Tables(0).Rows(0).Item("Value")
                        Return strCurrentVal
                    End If
                End With
            Catch
                Throw
            Finally
            End Try
        End Function

#Region "Common Functions"

        'Assigning ITEMDETAIL XML details in Additional Details to Main dataset.
        Private Function FnAssignAddsToDS(ByVal Purp As String, _
                                ByVal KeyFldID As String, _
                                ByVal SubID As String, _
                                ByVal strAddsXml As String, _
                                ByVal AccessdDt As String, _
                                ByVal AccessdBy As String, _
                                ByVal Oprtn As String) As String
            ' Stamps audit and approval columns into the ITEMDET table of the given XML and
            ' returns it in attribute format. NC and GC ask FnChkApprv whether approval is needed,
            ' A does the same, and MC records the modifier. CRTDBY and CRTDDT are stamped for
            ' every operation.
            Try

                Dim dsAdds As New DataSet
                Dim dtAdds As New DataTable
                Dim strApprvRet(2), AddXML, AppOwnAppYN As String
                Dim ct As Integer
                dsAdds = objTDll.FnXMLToDS(strAddsXml, "")

                If Oprtn = "NC" Or Oprtn = "GC" Then
                    strApprvRet = objuna.FnChkApprv(strUnqID, StrMnuId)

                    ' A "0" from FnChkApprv leads to auto-approval: LSTAPPRVDBY is "Auto" with the
                    ' access date and APPROVE, REJECT, SENDTOEDIT are set to Y, N, N. Otherwise
                    ' the item is left pending, with APPROVE N and SENDTOEDIT Y.
                    If strApprvRet(0) = "0" Then
                        FnAssignToDS(dsAdds, "LSTAPPRVDBY", "Auto", "ITEMDET")
                        FnAssignToDS(dsAdds, "LSTAPPRVDDT", AccessdDt, "ITEMDET")
                        FnAssignToDS(dsAdds, "APPROVE", "Y", "ITEMDET")
                        FnAssignToDS(dsAdds, "REJECT", "N", "ITEMDET")
                        FnAssignToDS(dsAdds, "SENDTOEDIT", "N", "ITEMDET")
                    Else
                        FnAssignToDS(dsAdds, "LSTAPPRVDBY", "", "ITEMDET")
                        FnAssignToDS(dsAdds, "LSTAPPRVDDT", "", "ITEMDET")
                        FnAssignToDS(dsAdds, "APPROVE", "N", "ITEMDET")
                        ' FnAssignToDS skips empty values, so these "" stamps only create the
                        ' columns and never clear an existing value.
                        FnAssignToDS(dsAdds, "REJECT", "", "ITEMDET")
                        FnAssignToDS(dsAdds, "SENDTOEDIT", "Y", "ITEMDET")
                    End If

                    FnAssignToDS(dsAdds, "PURPOSE", Purp, "ITEMDET")
                    FnAssignToDS(dsAdds, "ID", KeyFldID, "ITEMDET")
                    FnAssignToDS(dsAdds, "SUBID", SubID, "ITEMDET")

                ElseIf Oprtn = "MC" Then
                    FnAssignToDS(dsAdds, "LSTMODBY", AccessdBy, "ITEMDET")
                    FnAssignToDS(dsAdds, "LSTMODDT", AccessdDt, "ITEMDET")
                ElseIf Oprtn = "A" Then
                    strApprvRet = objuna.FnChkApprv(strUnqID, StrMnuId)
                    If strApprvRet(0) = "0" Then
                        FnAssignToDS(dsAdds, "LSTAPPRVDBY", "Auto", "ITEMDET")
                        FnAssignToDS(dsAdds, "LSTAPPRVDDT", AccessdDt, "ITEMDET")
                        FnAssignToDS(dsAdds, "APPROVE", "Y", "ITEMDET")
                        FnAssignToDS(dsAdds, "REJECT", "N", "ITEMDET")
                        FnAssignToDS(dsAdds, "SENDTOEDIT", "N", "ITEMDET")
                    Else
                        ' When approval is not automatic, A still records approval as Y, N, N but
                        ' leaves the approver columns unset.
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

                AddXML = objTDll.FnXMLInAttrFrmt(dsAdds)
                Return AddXML

            Catch ex As Exception
                Throw
            End Try
        End Function


        ''' <summary>
        ''' Adds ItmName to the table named by TblNumber when missing and writes ItmVal into every
        ''' row. When the column already exists it writes only row inti, which is 0. Every caller in
        ''' this class passes "ITEMDET", so the table is looked up by name, and an empty ItmVal
        ''' writes nothing in either case.
        ''' </summary>
        Private Function FnAssignToDS(ByRef DSet As DataSet, ByVal ItmName As String, ByVal ItmVal As String, Optional ByVal TblNumber As String = "0")
            Try
                Dim ct As Integer
                If Not DSet.Tables(TblNumber).Columns.Contains(ItmName) Then
                    DSet.Tables(TblNumber).Columns.Add(ItmName, Type.GetType("System.String"))

                    For ct = 0 To DSet.Tables(TblNumber).Rows.Count - 1
                        If Not ItmVal = "" Then

                            DSet.Tables(TblNumber).Rows(ct).Item(ItmName) = ItmVal.ToString()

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

        ' assigns a value to ds
        Private Function FnAssignToDSAdd(ByRef DSet As DataSet, ByVal ItmName As String, ByVal ItmVal As String)
            Try
                ' Columns.Add throws DuplicateNameException when the column already exists, so
                ' this helper suits a column being added for the first time. The value goes to row
                ' 0 only, which must exist.
                DSet.Tables(0).Columns.Add(ItmName, Type.GetType("System.String"))
                DSet.Tables(0).Rows(0).Item(ItmName) = ItmVal.ToString()
            Catch ex As Exception
                Throw
            End Try
        End Function

        'FnAssignToDSApp
        Private Function FnAssignToDSApp(ByRef DSet As DataSet, ByVal strItmName As String, ByVal strItmVal As String, Optional ByVal StrTblNum As String = "0")
            ' Unlike FnAssignToDS, this writes the value into every row whether the column is new
            ' or existing, and skips the write only for an empty value.
            Dim iCol As Integer
            Dim ColExist As Boolean = False
            Try

                ' Column names are matched here with the VB "=" comparison. Columns.Add would
                ' throw if a name differing only in case was already present.
                For iCol = 0 To DSet.Tables(StrTblNum).Columns.Count - 1
                    If (DSet.Tables(StrTblNum).Columns(iCol).ColumnName = strItmName) Then
                        ColExist = True
                        Exit For
                    End If
                Next


                If Not ColExist Then DSet.Tables(StrTblNum).Columns.Add(strItmName, Type.GetType("System.String"))

                For iCol = 0 To DSet.Tables(StrTblNum).Rows.Count - 1
                    If Not strItmVal = "" Then DSet.Tables(StrTblNum).Rows(iCol).Item(strItmName) = strItmVal.ToString()
                Next
            Catch
                Throw
            Finally
            End Try
        End Function

#End Region
    End Class
End Namespace
