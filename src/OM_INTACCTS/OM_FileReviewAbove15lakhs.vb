' Handles a loan file review screen on the server side. It parses the request XML into shared
' DataSets and entity values, then runs fetch, save, approve, reject and delete actions through
' the data-access and unauthorized-queue components. Each action returns a string array whose
' element 0 is a status code and element 1 is the rebuilt screen XML with any appended messages.
' FnInitPage, FnSetToDB, FnFetchFrmDB, FnDeleteFrmDB, FnRtnListItem and FnCallFrmUIEvent each
' start by calling FnAssgnEvToStr; those that touch the database then open a connection under a
' key built from user, menu and date-time and close it in Finally. Because dsRtn, strLclRet,
' strUnqID and the other working values are instance fields, calls on one instance share and
' overwrite that state. Fntask and FntaskMember fill a TBLOMTASK table of per-control flags
' through FnTaskGroup, and the remaining helpers draw sequence numbers and add columns to
' DataSets.
Imports System.Data.OleDb
Imports System.Data.Sql
Imports System.Data.SqlClient
Imports System.Xml.XPath
Imports System.ComponentModel
Imports WELNONO.INTACCTS.BL
Imports WELNONOFRW.FRW.SMSG.SMSGEN
Namespace OM_INTACCTS
    Public Class OM_FileReviewAbove15lakhs
#Region "Component declaration"
        ''' <summary>
        ''' objBbkConfig supplies the connection string in FnAssgnEvToStr, while FnSetToDB,
        ''' FnFetchFrmDB and FnDeleteFrmDB read it again from objBConfg, which is of the same type.
        ''' </summary>
        Dim objBbkConfig As New WELNONOFRW.FRW.CBS_Config.CBS_Config
        Dim objBL As New INTACCTS.BL.BL_FileReviewAbove15lakhs
        Dim objdraft As New WELNONOFRW.FRW.TTDraft.DAL_Draft
        ''' <summary>
        ''' objDAL carries the insert, modify, approve, reject, delete, select and description calls
        ''' for this screen; objadd, of the same type, is used only for the view call in
        ''' FnFetchFrmDB's "V" branch.
        ''' </summary>
        Dim objDAL As New DAL_INTACCTS.DAL_FileReviewAbove15lakhs
        ''' <summary>
        ''' ObjWELNONO serves the list items in FnRtnListItem and the record status calls in
        ''' FnFetchFrmDB.
        ''' </summary>
        Dim ObjWELNONO As New DAL_WELNONO.clsWELNONO
        Dim objTDll As New WELNONOFRW.FRW.TTDeveloper.StrManip
        Dim objTheDll As New WELNONOFRW.FRW.TTDeveloper.StrManip
        Dim objWELNONOGEN As New WELNONOGEN.clsWELNONOGEN
        Dim objXMLMsg As New WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage
        ''' <summary>
        ''' objtxn keys each connection and transaction by the strUnqID string, so a method that
        ''' creates a connection under one key has to commit, roll back and close under that same
        ''' key; reassigning strUnqID in between would address a different connection.
        ''' </summary>
        Dim objtxn As New TTDataAccess.FRW.TTDataAccess.DAComCon
        Dim objsys As New DAL_WELNONO.clsWELNONO
        Dim objseq As New WELNONOFRW.FRW.TTSeqCreator.DAComCon_SeqCreator
        ''' <summary>
        ''' objuna and objUnAuth are the same unauthorized-queue type: the "NC"/"GC" branch, the "U"
        ''' fetch and FnAssignAddsToDS use objuna, the "MC" branch uses objUnAuth, and approval
        ''' creates its own instance.
        ''' </summary>
        Dim objuna As New WELNONOFRW.FRW.TTUnAuthorized.TTUnAuthorized
        Dim objBSGen As New WELNONOGEN.clsWELNONOGEN
        Dim objBnkSysGen As New WELNONOGEN.clsWELNONOGEN
        Dim objadd As New DAL_INTACCTS.DAL_FileReviewAbove15lakhs
        Dim objBSyGen As New WELNONOGEN.clsWELNONOGEN
        Dim objBConfg As New WELNONOFRW.FRW.CBS_Config.CBS_Config
        Dim objUnAuth As New WELNONOFRW.FRW.TTUnAuthorized.TTUnAuthorized

        ''' <summary>
        ''' dsRtn is the working screen DataSet shared by all calls on this instance.
        ''' FuncGetXMLString refills it from the incoming XML, the actions edit its TBLCONTROL row
        ''' 0, and FuncSetXMLString turns it back into the returned XML.
        ''' </summary>
        Dim dsRtn As New DataSet
        Dim dsBy As New DataSet
        Dim ds As New DataSet
        Dim DsSel, dss, dsdraft, dsChrgTmp, dsnew, DsObj, dsAddRef, dsAdd, dsDesc, dssnew As New DataSet
        Dim dssupd, dsreturn, dddd As New DataSet
        Dim DRW, dradd As DataRow
        ''' <summary>
        ''' Each Dim x(2) gives three elements, indices 0 to 2. Throughout this class element 0
        ''' carries a status code string and element 1 an XML payload or message.
        ''' </summary>
        Dim StrRet(2), StrUnRet(2), StrAddRet(2), StrRetLcl(2), strChargeID(2), Ret(2) As String
        ''' <summary>
        ''' strLclRet is the shared result array. Most methods replace it wholesale with whatever a
        ''' component call returns, and FnSetToDB's fallback, FnFetchFrmDB's "M" branch and
        ''' FnCallFrmUIEvent return it directly, so its contents can come from an earlier call on
        ''' this instance.
        ''' </summary>
        Dim RetDesc(2), strLclRet(2), strAppRet(2) As String
        Dim StrSelChkLstItems() As String
        Dim inti, IntVald As Int32

        Dim strLogDtTime, strUsrID, strScrMVal As String
        Dim stropbrid As String
        Dim strOperation, strretval As String
#End Region

        ''' <summary>
        ''' Parses the request XML twice: once into the local dsInit through FnAssgnEvToStr, which
        ''' also loads the entity values, and once into dsRtn. It then stamps the operating branch
        ''' from evBrId into HDNOprBrID of TBLCONTROL row 0. It returns "-1" with the rebuilt screen
        ''' XML and opens no connection. The schema behind dsRtn must give TBLCONTROL a row and that
        ''' column, or the assignment throws.
        ''' </summary>
        Public Function FnInitPage(ByVal strXml As String, Optional ByVal AllowOverride As Boolean = False) As String()
            Try
                Dim dsInit As New DataSet
                Dim StrReturn(2) As String
                dsInit.DataSetName = "DETAIL"
                FnAssgnEvToStr(strXml, ColnEntVar, dsInit)
                objXMLMsg.FuncGetXMLString(strXml, ColnEntVar, dsRtn, strerrmsg, _ScrXmlSchema)
                dsRtn.Tables("TBLCONTROL").Rows(0)("HDNOprBrID") = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evBrId")
                StrReturn(0) = "-1"
                StrReturn(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg)
                Return StrReturn
            Catch
                Throw
            End Try
        End Function
#Region "Local and Global variables declaration"
        Dim strconn, strPrdId As String
        Dim strCrtdBy, StrMnuId, StrDispFld, strSellerCode, StrMsgParam, strscreenxml, StrOprBrId, strtxnflag, strScrID As String
        Dim tranmode1, tranmode2 As Boolean
#End Region

#Region "Properties"

        Private _ParentScrId, _ParentMnuId, _ParentXML As String
        ''' <summary>
        ''' ColnEntVar holds the entity values (names beginning with "ev") that FuncGetXMLString
        ''' extracts from the request. FnRtnEntColValue reads them by name and FuncSetXMLString
        ''' writes them back into every response, so a value changed here, as FnFetchFrmDB does with
        ''' evTaskName, travels back to the caller.
        ''' </summary>
        Dim ColnEntVar() As Collection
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

        Dim strScrChangXML As String
        ''' <summary>
        ''' Parses strXML into dsTarget and loads ColnEntVar, working on that field directly rather
        ''' than on the Coln parameter. It then copies the common entity values into fields:
        ''' connection string, menu, user, date-time, language, operation tag, branch and screen.
        ''' The screen actions call it first because their later steps read strconn, strUnqID,
        ''' strlang and strOPRTN from these fields.
        ''' </summary>
        Private Function FnAssgnEvToStr(ByVal strXML As String, ByRef Coln() As Collection, ByRef dsTarget As DataSet)

            Try
                objXMLMsg.FuncGetXMLString(strXML, ColnEntVar, dsTarget, strerrmsg, _ScrXmlSchema)
                strconn = objBbkConfig.GetCnStr
                StrMnuId = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evMnuId")
                strCrtdBy = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evUsrId")
                strCrtdDtTime = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evDateTime")
                strlang = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evUsrBrwLang")
                strOPRTN = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evOprtnTag")
                StrOprBrId = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evBrId")
                strScrID = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evScrId")
                ' The key joins user, menu and date-time and then drops all spaces. For example,
                ' user "U01", menu "MNU7" and date-time "AB CD" give "U01MNU7ABCD". FnRtnListItem
                ' and FnCallFrmUIEvent open their connections under this form of the key.
                strUnqID = strCrtdBy & StrMnuId & strCrtdDtTime
                strUnqID = Replace(strUnqID, " ", "")
            Catch ex As Exception
                Throw
            End Try

        End Function
#End Region

#Region "Menu Funcs"

#Region "strtbl"
        ''' <summary>
        ''' StrCommitFld decides commit versus rollback in FnSetToDB's Finally. It is compared with
        ''' "0", and a Nothing string compares equal to "" in Visual Basic, so a Nothing value leads
        ''' to a commit.
        ''' </summary>
        Dim strchecksum, StrCommitFld, stradd, strCrtdDtTime, strerrmsg, strlang, strTblName As String
        Dim strOPRTN, strUnqID, strScrMnVal, strMsgID, StrFldNm, StrtblNm As String
        Dim mode As String
#End Region

#Region "FnSetToDB"

        ''' <summary>
        ''' Writes the screen record according to the operation tag: "NC"/"GC" insert, with queueing
        ''' for authorisation when a parent id is set; "MC" queues and modifies; "A" approves; "R"
        ''' rejects. Each branch serialises dsRtn with FnDSToXML, calls the matching objDAL method
        ''' and appends a resource message looked up by code and language. It returns "-1" in
        ''' element 0 when the success message was added and "0" otherwise, plus the rebuilt screen
        ''' XML. Any other tag returns the shared strLclRet with only element 1 replaced.
        ''' </summary>
        Public Function FnSetToDB(ByVal strXml As String, ByVal AllowOverride As String) As String()
            Dim strSlNoLcl As String
            Dim strdate As String
            Dim StrRetventr() As String

            Try
                ' ReDim yields three Nothing elements, so a branch that never sets element 0, such
                ' as approval with an unrecognised status, returns Nothing there.
                ReDim StrRetventr(2)

                FnAssgnEvToStr(strXml, ColnEntVar, ds)
                'For Checklist Implement
                objXMLMsg.FuncGetXMLString(strXml, ColnEntVar, dsRtn, strerrmsg, _ScrXmlSchema)
                ' These reads overwrite the values FnAssgnEvToStr just stored, and StrBrId is set
                ' here from evBrId.
                strScrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evScrId")
                strUsrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evUsrId")
                strOPRTN = objBSyGen.FnRtnEntColValue(ColnEntVar, "evOprtnTag")
                StrMnuId = objBSyGen.FnRtnEntColValue(ColnEntVar, "evMnuId")
                StrBrId = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBrId")
                strLogDtTime = objBSyGen.FnRtnEntColValue(ColnEntVar, "evDateTime")
                strlang = objBSyGen.FnRtnEntColValue(ColnEntVar, "evUsrBrwLang")
                StrOprBrId = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBrID")
                ' Unlike FnAssgnEvToStr, this key keeps its spaces. With date-time "AB CD" it is
                ' "U01MNU7AB CD", and every connection, commit, rollback and close in this method
                ' uses this form.
                strUnqID = strUsrID & StrMnuId & strLogDtTime
                strconn = objBConfg.GetCnStr
                objtxn.FuncCreateConnection(strUnqID, strconn)
                ' These reads throw if dsRtn lacks TBLCONTROLDEF or TBLCONTROL, a row in them, or
                ' the named columns, so the screen XML has to carry them for every operation tag.
                strPKID = dsRtn.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID")
                strScrMnVal = dsRtn.Tables(0).Rows(0).Item("SLNo")
                strSlNo = dsRtn.Tables("TBLCONTROL").Rows(0)("SLNo")
                strTblName = dsRtn.Tables(0).TableName
                StrDispFld = dsRtn.Tables("TBLCONTROL").Rows(0)("SLNo")

                'Optional Override Implementation
                tranmode1 = objtxn.FuncCreateConnection(strUnqID, strconn)
                ' _ParentMnuId is overwritten with the screen id from evScrId, replacing any value
                ' set through the ParentMnuId property. The queue branches below test this value,
                ' so they take their parent path whenever evScrId is not empty.
                _ParentMnuId = objBSyGen.FnRtnEntColValue(ColnEntVar, "evScrId")
                strSlNoLcl = dsRtn.Tables("TBLCONTROL").Rows(0)("SlNo")

                Dim strDtforLog As String
                ' The business date and user id read here are passed to the queue calls as the log
                ' date and operator.
                strDtforLog = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBusnsDt")
                Dim StrOPrID As String
                StrOPrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evUsrId")
                objBL.ScrXmlSchema = _ScrXmlSchema 'For XmlKeyFldImplement

                If strOPRTN = "NC" Or strOPRTN = "GC" Then 'New Case Or Global Confirm
                    Dim StrXMLDoc As String
                    StrXMLDoc = objTDll.FnDSToXML(dsRtn)
                    ' FnFetchFrmUnAuth looks up the queue for this parent id, screen value and
                    ' branch. FnInsertUnAuth stores the full screen XML only after a "0" reply,
                    ' and its result is then replaced by the insert call's result without being
                    ' tested.
                    If Not _ParentMnuId = "" Then   'For UnAuthorization if called from UnAuthorization
                        Ret = objuna.FnFetchFrmUnAuth(strUnqID, _ParentMnuId, strScrMnVal, StrOprBrId)
                        If Ret(0) = "0" Then
                            Ret = objuna.FnInsertUnAuth(strUnqID, _ParentMnuId, strScrMnVal, StrOprBrId, strSlNoLcl, StrOPrID, strDtforLog, StrXMLDoc)
                        End If
                    End If
                    ' Element 0 is "-1" with the P020 text on success and "0" with the P006 text
                    ' on failure. On "-1" nothing is committed here; the Finally block decides by
                    ' StrCommitFld.
                    strLclRet = objDAL.FunIINT_sFileReviewAbove15lakhs_INS(StrXMLDoc, strSlNo, strUnqID)
                    If strLclRet(0) = "-1" Then
                        StrRetventr(0) = "-1"
                        strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P020", "Process", objTDll.FNReadResource("P020", strlang, "MSG")) 'CBS036
                    Else
                        StrRetventr(0) = "0"
                        strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P020", "Process", objTDll.FNReadResource("P006", strlang, "MSG"))
                        objtxn.FuncRollbackTransaction(strUnqID)
                    End If
                    StrRetventr(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg)
                    Return StrRetventr
                ElseIf strOPRTN = "MC" Then  'Save Global Confirm
                    Dim StrXMLDoc1 As String
                    StrXMLDoc1 = objTDll.FnDSToXML(dsRtn)

                    ' The inserts go as follows. With a parent id and a "0" lookup, the entry goes
                    ' under the parent id and, if that returns "-1", is inserted again under the
                    ' menu's own id StrMnuId. With a parent id and any other lookup result, or
                    ' with no parent id, it is inserted once under StrMnuId. A failed insert only
                    ' sets strretval to "0".
                    If Not _ParentMnuId = "" Then   'For UnAuthorization if called from UnAuthorization
                        strLclRet = objUnAuth.FnFetchFrmUnAuth(strUnqID, _ParentMnuId, strScrMnVal, StrOprBrId)

                        If strLclRet(0) = "0" Then
                            strLclRet = objUnAuth.FnInsertUnAuth(strUnqID, _ParentMnuId, strScrMnVal, StrOprBrId, strSlNoLcl, strUsrID, strDtforLog, StrXMLDoc1)
                            If strLclRet(0) = "-1" Then
                                strLclRet = objUnAuth.FnInsertUnAuth(strUnqID, StrMnuId, strScrMnVal, StrOprBrId, strSlNoLcl, strUsrID, strDtforLog, StrXMLDoc1)
                                If Not strLclRet(0) = "-1" Then
                                    strretval = "0"
                                End If
                            Else
                                strretval = "0"
                            End If
                        Else
                            strLclRet = objUnAuth.FnInsertUnAuth(strUnqID, StrMnuId, strScrMnVal, StrOprBrId, strSlNoLcl, strUsrID, strDtforLog, StrXMLDoc1)
                            If Not strLclRet(0) = "-1" Then
                                strretval = "0"
                            End If
                        End If
                    Else
                        strLclRet = objUnAuth.FnInsertUnAuth(strUnqID, StrMnuId, strScrMnVal, StrOprBrId, strSlNoLcl, strUsrID, strDtforLog, StrXMLDoc1)
                        If Not strLclRet(0) = "-1" Then
                            strretval = "0"
                        End If
                    End If
                    ' The record is modified whatever the queue inserts returned. A "-1" commits
                    ' with the P001 message; anything else rolls back with E001.
                    strLclRet = objDAL.FunINT_sFileReviewAbove15lakhs_MOD(strUnqID, strSlNo, StrXMLDoc1)

                    If strLclRet(0) = "-1" Then
                        StrRetventr(0) = "-1"
                        strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P020", "Process", objTDll.FNReadResource("P001", strlang, "MSG"))
                        objtxn.FuncCommitTransaction(strUnqID)
                    Else
                        StrRetventr(0) = "0"
                        strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "E001", "Error", objTDll.FNReadResource("E001", strlang, "MSG"))
                        objtxn.FuncRollbackTransaction(strUnqID)
                    End If

                    StrRetventr(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg)
                    Return StrRetventr

                ElseIf strOPRTN = "A" Then 'Approve
                    Dim strXMLDoc As String
                    strXMLDoc = objTDll.FnDSToXML(dsRtn)
                    Dim TXNUAModul As New WELNONOFRW.FRW.TTUnAuthorized.TTUnAuthorized

                    Dim dsLcl As New DataSet
                    Dim DAL_StrString As New WELNONOFRW.FRW.TTDeveloper.StrManip

                    Dim StrRet15() As String
                    Dim strMode As String

                    ' FnApprove's element 0 decides the path. "1" lets the record be approved
                    ' through FnHO_sApproveFileReviewAbove15lakhs. "2", "3", "4" and "5" select
                    ' message codes P014, P007, V040 and P008, report "0" and leave the record
                    ' untouched.
                    StrRet15 = TXNUAModul.FnApprove(strUnqID, StrMnuId, strScrMnVal, StrOprBrId, strUsrID, strDtforLog)
                    If StrRet15(0) = "1" Then
                        strLclRet = objDAL.FnHO_sApproveFileReviewAbove15lakhs(strUnqID, strSlNo, strXMLDoc)
                        ' As with reject and delete, a "-1" from the approve call is reported as
                        ' E001 and rolled back, and any other value as P003 and committed.
                        If strLclRet(0) = "-1" Then
                            StrRetventr(0) = "0"
                            strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "E001", "Error", objTDll.FNReadResource("E001", strlang, "MSG")) 'CBS036
                            objtxn.FuncRollbackTransaction(strUnqID)
                        Else
                            StrRetventr(0) = "-1"
                            strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P003", "Process", objTDll.FNReadResource("P003", strlang, "MSG"))
                            objtxn.FuncCommitTransaction(strUnqID)
                        End If

                    Else
                        If StrRet15(0) = "2" Then
                            strMode = "P014"
                        ElseIf StrRet15(0) = "3" Then
                            strMode = "P007"
                        ElseIf StrRet15(0) = "4" Then
                            strMode = "V040"
                        ElseIf StrRet15(0) = "5" Then
                            strMode = "P008"
                        End If
                    End If
                    ' strMode is assigned only for statuses "2" to "5". For "1" or an unknown
                    ' status it stays Nothing, which equals "" here, so no message is added, and
                    ' with an unknown status element 0 stays Nothing. Example: status "3" gives
                    ' strMode "P007", element 0 "0" and the P007 text appended.
                    If strMode <> "" Then
                        StrRetventr(0) = "0"
                        strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, strMode, "Process", DAL_StrString.FNReadResource(strMode, strlang, "MSG"))
                    End If
                    StrRetventr(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg)
                    Return StrRetventr
                ElseIf strOPRTN = "R" Then  'Reject
                    Dim StrXMLDoc8 As String
                    StrXMLDoc8 = objTDll.FnDSToXML(dsRtn)
                    ' A "-1" from the reject call is reported as E001 and rolled back; any other
                    ' value is reported as P004 and committed.
                    strLclRet = objDAL.HO_sRejectFileReviewAbove15lakhs(strUnqID, strSlNo, StrXMLDoc8)
                    If strLclRet(0) = "-1" Then
                        StrRetventr(0) = "0"
                        strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "E001", "Error", objTDll.FNReadResource("E001", strlang, "MSG")) 'CBS036
                        objtxn.FuncRollbackTransaction(strUnqID)

                    Else
                        StrRetventr(0) = "-1"
                        strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P004", "Process", objTDll.FNReadResource("P004", strlang, "MSG")) 'CBS036
                        objtxn.FuncCommitTransaction(strUnqID)

                    End If

                    StrRetventr(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg)
                    Return StrRetventr
                Else
                    ' For an unrecognised tag, element 0 of the returned array still holds
                    ' whatever the last component call on this instance left in strLclRet; only
                    ' element 1 is refreshed.
                    strLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg)
                    Return strLclRet
                End If

            Catch ex As Exception
                Throw
            Finally
                ' Runs after any commit or rollback in the branches above. It rolls back what is
                ' still open under strUnqID only when StrCommitFld is "0" and otherwise commits it.
                ' The connection is closed on every path, including after an exception.
                If StrCommitFld <> "0" Then
                    objtxn.FuncCommitTransaction(strUnqID)
                Else
                    objtxn.FuncRollbackTransaction(strUnqID)
                End If
                objtxn.FuncCloseConnection(strUnqID)
            End Try

        End Function

        ''' <summary>
        ''' Builds a one-row ledger detail table with the FnInitDetlDS layout, holding the values of
        ''' the first row of strXML's first table (same columns). strUnqID is not read.
        ''' </summary>
        Public Function FnGenInsLdgrDet(ByVal strXML As String, ByVal strUnqID As String) As String

            Try

                Dim drwLdgr As DataRow
                Dim CtrlDs As DataSet

                Dim dsLdgr As New DataSet
                ' The first table parsed from strXML must have a row holding every column copied
                ' below; a missing column throws ArgumentException from the row indexer.
                Dim dsFetch As DataSet = objTDll.FnXMLToDS(strXML)

                CtrlDs = New DataSet

                'Initialise the DataSet for Insert
                FnInitDetlDS(dsLdgr)

                ' The row is added before it is filled, so the With block reaches it as the last
                ' row, which in the new table is row 0.
                drwLdgr = dsLdgr.Tables(0).NewRow()
                dsLdgr.Tables(0).Rows.Add(drwLdgr)

                With dsLdgr.Tables(0).Rows(dsLdgr.Tables(0).Rows.Count - 1)
                    .Item("TXTSlNo") = dsFetch.Tables(0).Rows(0).Item("TXTSlNo")
                    .Item("TTDDateOfReivew") = dsFetch.Tables(0).Rows(0).Item("TTDDateOfReivew")
                    .Item("TXTLoanReferenceNo") = dsFetch.Tables(0).Rows(0).Item("TXTLoanReferenceNo")
                    .Item("TXTBrID") = dsFetch.Tables(0).Rows(0).Item("TXTBrID")
                    .Item("TXTPrdID") = dsFetch.Tables(0).Rows(0).Item("TXTPrdID")
                    .Item("TXTAcctID") = dsFetch.Tables(0).Rows(0).Item("TXTAcctID")
                    .Item("TXTNameOfTheParty") = dsFetch.Tables(0).Rows(0).Item("TXTNameOfTheParty")
                    .Item("TXTNameOfGuarantor") = dsFetch.Tables(0).Rows(0).Item("TXTNameOfGuarantor")
                    .Item("TXTLineOfActivity") = dsFetch.Tables(0).Rows(0).Item("TXTLineOfActivity")
                    .Item("TXTLSONo") = dsFetch.Tables(0).Rows(0).Item("TXTLSONo")
                    .Item("TTDDateOfAvailment") = dsFetch.Tables(0).Rows(0).Item("TTDDateOfAvailment")
                    .Item("TXTLoanAmount") = dsFetch.Tables(0).Rows(0).Item("TXTLoanAmount")
                    .Item("TTDAsOnDate") = dsFetch.Tables(0).Rows(0).Item("TTDAsOnDate")
                    .Item("TXTBalOs") = dsFetch.Tables(0).Rows(0).Item("TXTBalOs")
                    .Item("TXTToTalDue") = dsFetch.Tables(0).Rows(0).Item("TXTToTalDue")
                    .Item("TXTGroupLiability") = dsFetch.Tables(0).Rows(0).Item("TXTGroupLiability")
                    .Item("TXTRepaymentPerformance") = dsFetch.Tables(0).Rows(0).Item("TXTRepaymentPerformance")
                    .Item("CBOSubmissonBCSEUC") = dsFetch.Tables(0).Rows(0).Item("CBOSubmissonBCSEUC")
                    .Item("TXTDateOfSubMission") = dsFetch.Tables(0).Rows(0).Item("TXTDateOfSubMission")
                    .Item("TXTComplianceOfLSOCondition") = dsFetch.Tables(0).Rows(0).Item("TXTComplianceOfLSOCondition")
                    .Item("TTDDateOfPostSanction") = dsFetch.Tables(0).Rows(0).Item("TTDDateOfPostSanction")
                    .Item("TXTNameOfMortgagor") = dsFetch.Tables(0).Rows(0).Item("TXTNameOfMortgagor")
                    .Item("MULDescriptionOfProperty") = dsFetch.Tables(0).Rows(0).Item("MULDescriptionOfProperty")
                    .Item("TXTValue") = dsFetch.Tables(0).Rows(0).Item("TXTValue")
                    .Item("TXTTypeOfMortgage") = dsFetch.Tables(0).Rows(0).Item("TXTTypeOfMortgage")
                    .Item("TXTCreditRating") = dsFetch.Tables(0).Rows(0).Item("TXTCreditRating")
                    .Item("TXTPresentStatusTheProject") = dsFetch.Tables(0).Rows(0).Item("TXTPresentStatusTheProject")
                    .Item("TXTGeneralRemarks") = dsFetch.Tables(0).Rows(0).Item("TXTGeneralRemarks")
                    .Item("TXTNewReviewDateOn") = dsFetch.Tables(0).Rows(0).Item("TXTNewReviewDateOn")
                    .Item("LTXTFinYear") = dsFetch.Tables(0).Rows(0).Item("LTXTFinYear")
                    .Item("TXTSalesTurnOver") = dsFetch.Tables(0).Rows(0).Item("TXTSalesTurnOver")
                    .Item("TXTPurchases") = dsFetch.Tables(0).Rows(0).Item("TXTPurchases")
                    .Item("TXTGrossProfit") = dsFetch.Tables(0).Rows(0).Item("TXTGrossProfit")
                    .Item("TXTNetProfit") = dsFetch.Tables(0).Rows(0).Item("TXTNetProfit")
                End With
                Return objTDll.FnDSToXML(dsLdgr)

            Catch
                Throw
            End Try

        End Function

        ''' <summary>
        ''' Replaces dsResult with a new DataSet holding one table named DetailLdgr and 34 string
        ''' columns, the layout FnGenInsLdgrDet fills. Because the parameter is ByRef, the caller's
        ''' variable is pointed at the new object, and any tables in the object it passed are not
        ''' carried over.
        ''' </summary>
        Private Function FnInitDetlDS(ByRef dsResult As DataSet)

            Dim strLstColumns As DataColumnCollection
            Dim StrVal As System.Type

            Try
                'Create DataSet object to return the result 
                dsResult = New DataSet

                'Create single table
                dsResult.Tables.Add("DetailLdgr")

                strLstColumns = dsResult.Tables(0).Columns

                'Add columns to the result table   - DETAIL LEVEL           
                With strLstColumns
                    .Add("TXTSlNo", System.Type.GetType("System.String"))
                    .Add("TTDDateOfReivew", System.Type.GetType("System.String"))
                    .Add("TXTLoanReferenceNo", System.Type.GetType("System.String"))
                    .Add("TXTBrID", System.Type.GetType("System.String"))
                    .Add("TXTPrdID", System.Type.GetType("System.String"))
                    .Add("TXTAcctID", System.Type.GetType("System.String"))
                    .Add("TXTNameOfTheParty", System.Type.GetType("System.String"))
                    .Add("TXTNameOfGuarantor", System.Type.GetType("System.String"))
                    .Add("TXTLineOfActivity", System.Type.GetType("System.String"))
                    .Add("TXTLSONo", System.Type.GetType("System.String"))
                    .Add("TXTLoanAmount", System.Type.GetType("System.String"))
                    .Add("TTDDateOfAvailment", System.Type.GetType("System.String"))
                    .Add("TTDAsOnDate", System.Type.GetType("System.String"))
                    .Add("TXTBalOs", System.Type.GetType("System.String"))
                    .Add("TXTToTalDue", System.Type.GetType("System.String"))
                    .Add("TXTGroupLiability", System.Type.GetType("System.String"))
                    .Add("TXTRepaymentPerformance", System.Type.GetType("System.String"))
                    .Add("CBOSubmissonBCSEUC", System.Type.GetType("System.String"))
                    .Add("TXTDateOfSubMission", System.Type.GetType("System.String"))
                    .Add("TXTComplianceOfLSOCondition", System.Type.GetType("System.String"))
                    .Add("TTDDateOfPostSanction", System.Type.GetType("System.String"))
                    .Add("TXTNameOfMortgagor", System.Type.GetType("System.String"))
                    .Add("MULDescriptionOfProperty", System.Type.GetType("System.String"))
                    .Add("TXTValue", System.Type.GetType("System.String"))
                    .Add("TXTTypeOfMortgage", System.Type.GetType("System.String"))
                    .Add("TXTCreditRating", System.Type.GetType("System.String"))
                    .Add("TXTPresentStatusTheProject", System.Type.GetType("System.String"))
                    .Add("TXTGeneralRemarks", System.Type.GetType("System.String"))
                    .Add("TXTNewReviewDateOn", System.Type.GetType("System.String"))
                    .Add("LTXTFinYear", System.Type.GetType("System.String"))
                    .Add("TXTSalesTurnOver", System.Type.GetType("System.String"))
                    .Add("TXTPurchases", System.Type.GetType("System.String"))
                    .Add("TXTGrossProfit", System.Type.GetType("System.String"))
                    .Add("TXTNetProfit", System.Type.GetType("System.String"))
                End With

            Catch
                Throw
            End Try

        End Function

        ''' <summary>
        ''' Reads PrdID into the field StrBrId and AcctID into a local from row 0 of
        ''' CUS_tShrAcctMst, which must exist in ds with a row. When the caller's strLclRet reports
        ''' "0", its message is copied into strerrmsg so later messages append to it.
        ''' </summary>
        Public Function FnChkChildApproval(ByVal strUnqID As String, ByVal ds As DataSet, ByRef strLclRet() As String) As String()

            Dim StrRet() As String

            Dim DsChk As DataSet
            Dim intJ As Integer
            Dim StrAcctID, strDtforLog As String
            Dim StrMsg As String
            Try
                ReDim StrRet(2)

                strDtforLog = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evBusnsDt")

                'ds is a dataset passed here is ds.Tables.(0).Rows(0)("PrdId)
                StrBrId = ds.Tables("CUS_tShrAcctMst").Rows(0)("PrdID")
                StrAcctID = ds.Tables("CUS_tShrAcctMst").Rows(0)("AcctID")

                If strLclRet(0) = "0" Then
                    strerrmsg = strLclRet(1)
                End If

                'Check for child records - ParentMenu call
                Dim intk As Integer
                DsChk = New DataSet
                If StrRet(0) = "0" Then
                    DsChk = objTDll.FnXMLToDS(StrRet(1), "")
                    intk = DsChk.Tables(0).Rows.Count - 1
                    For intJ = 0 To intk
                        strLclRet(0) = StrRet(0)
                        strerrmsg1 = objTDll.FNReadResource(DsChk.Tables(0).Rows(intJ)("ERRORNO"), strlang, "MSG")
                        StrMsg = WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage.FnAssgnMsgParam(DsChk.Tables(0).Rows(intJ)("VALUE"), strerrmsg1)
                        strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, DsChk.Tables(0).Rows(intJ)("ERRORNO"), "ERROR", StrMsg)
                        strLclRet(1) = strerrmsg
                    Next
                End If


            Catch
                Throw
            End Try
        End Function

        ''' <summary>
        ''' Loads data for the screen according to the operation tag. "M" fills the form from the
        ''' stored record, "N" assigns a new serial number, "U" restores a screen saved in the
        ''' unauthorized queue, and "V" validates the key and then shows the record. Paths that
        ''' don't return early fall through to set evTaskName and return StrRet with the rebuilt
        ''' XML. The connection opened here is closed in Finally without a commit or rollback.
        ''' </summary>
        Public Function FnFetchFrmDB(ByVal strXml As String, Optional ByVal AllowOverride As Boolean = False) As String()
            Dim StrRetVent1() As String
            Try
                FnAssgnEvToStr(strXml, ColnEntVar, ds)
                objXMLMsg.FuncGetXMLString(strXml, ColnEntVar, dsRtn, strerrmsg, _ScrXmlSchema)

                'For Checklist Implement
                strScrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evScrId")
                strUsrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evUsrId")
                strOPRTN = objBSyGen.FnRtnEntColValue(ColnEntVar, "evOprtnTag")
                StrMnuId = objBSyGen.FnRtnEntColValue(ColnEntVar, "evMnuId")
                StrBrId = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBrId")
                strLogDtTime = objBSyGen.FnRtnEntColValue(ColnEntVar, "evDateTime")
                strlang = objBSyGen.FnRtnEntColValue(ColnEntVar, "evUsrBrwLang")
                StrOprBrId = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBrID")
                strUnqID = strUsrID & StrMnuId & strLogDtTime
                strconn = objBConfg.GetCnStr
                objtxn.FuncCreateConnection(strUnqID, strconn)

                objBL.ScrXmlSchema = _ScrXmlSchema 'For XmlKeyFldImplement

                strPKID = dsRtn.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID")
                strScrMnVal = dsRtn.Tables(0).Rows(0).Item("SLNo")
                strSlNo = dsRtn.Tables("TBLCONTROL").Rows(0)("SLNo")
                strTblName = dsRtn.Tables(0).TableName
                StrDispFld = dsRtn.Tables("TBLCONTROL").Rows(0)("SLNo")

                If strOPRTN = "M" Then
                    ReDim StrRetVent1(2)

                    Dim strDtforLog As String
                    strDtforLog = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evBusnsDt")

                    ' The select reply is read as at least two tables, each needing a row, or the
                    ' copies below throw. Table 0 carries the review fields and table 1 the
                    ' financial figures from FinYear to NetProfit. Several stored names differ
                    ' from the screen names; for example, LoanSanctioned feeds LoanAmount,
                    ' NextReviewDateOn feeds NewReviewDateOn, and DateOfReview feeds DateOfReivew.
                    StrRet = objDAL.FuncINT_sSelFileReviewAbove15lakhs(strUnqID, strSlNo, AllowOverride)
                    dsAdd = New DataSet
                    dsAdd = objTDll.FnXMLToDS(StrRet(1), "")

                    dsRtn.Tables("TBLCONTROL").Rows(0)("DateOfReivew") = dsAdd.Tables(0).Rows(0)("DateOfReview")
                    dsRtn.Tables("TBLCONTROL").Rows(0)("LoanReferenceNo") = dsAdd.Tables(0).Rows(0)("LoanReferenceNo")
                    dsRtn.Tables("TBLCONTROL").Rows(0)("BrID") = dsAdd.Tables(0).Rows(0)("BrID")
                    dsRtn.Tables("TBLCONTROL").Rows(0)("PrdID") = dsAdd.Tables(0).Rows(0)("PrdID")
                    dsRtn.Tables("TBLCONTROL").Rows(0)("AcctID") = dsAdd.Tables(0).Rows(0)("AcctID")
                    dsRtn.Tables("TBLCONTROL").Rows(0)("NameOfTheParty") = dsAdd.Tables(0).Rows(0)("NameOfTheParty")
                    dsRtn.Tables("TBLCONTROL").Rows(0)("NameOfGuarantor") = dsAdd.Tables(0).Rows(0)("NameOfGuarantor")
                    dsRtn.Tables("TBLCONTROL").Rows(0)("LineOfActivity") = dsAdd.Tables(0).Rows(0)("LineOfActivity")
                    dsRtn.Tables("TBLCONTROL").Rows(0)("LSONo") = dsAdd.Tables(0).Rows(0)("LSONo")
                    dsRtn.Tables("TBLCONTROL").Rows(0)("LoanAmount") = dsAdd.Tables(0).Rows(0)("LoanSanctioned")
                    dsRtn.Tables("TBLCONTROL").Rows(0)("DateOfAvailment") = dsAdd.Tables(0).Rows(0)("DateOfAvailment")
                    dsRtn.Tables("TBLCONTROL").Rows(0)("AsOnDate") = dsAdd.Tables(0).Rows(0)("AsOnDate")
                    dsRtn.Tables("TBLCONTROL").Rows(0)("BalOs") = dsAdd.Tables(0).Rows(0)("BalOs")
                    dsRtn.Tables("TBLCONTROL").Rows(0)("ToTalDue") = dsAdd.Tables(0).Rows(0)("ToTalDue")
                    dsRtn.Tables("TBLCONTROL").Rows(0)("GroupLiability") = dsAdd.Tables(0).Rows(0)("GroupLiability")
                    dsRtn.Tables("TBLCONTROL").Rows(0)("RepaymentPerformance") = dsAdd.Tables(0).Rows(0)("RepaymentPerformance")
                    dsRtn.Tables("TBLCONTROL").Rows(0)("SubmissonBCSEUC") = dsAdd.Tables(0).Rows(0)("SubmissonBCSEUC")
                    dsRtn.Tables("TBLCONTROL").Rows(0)("DateOfSubMission") = dsAdd.Tables(0).Rows(0)("DateOfSubmission")
                    dsRtn.Tables("TBLCONTROL").Rows(0)("ComplianceOfLSOCondition") = dsAdd.Tables(0).Rows(0)("ComplianceofLSOCondition")
                    dsRtn.Tables("TBLCONTROL").Rows(0)("DateOfPostSanction") = dsAdd.Tables(0).Rows(0)("DateOfPostSanction")
                    dsRtn.Tables("TBLCONTROL").Rows(0)("NameOfMortgagor") = dsAdd.Tables(0).Rows(0)("NameofMortgagor")
                    dsRtn.Tables("TBLCONTROL").Rows(0)("DescriptionOfProperty") = dsAdd.Tables(0).Rows(0)("DescriptionOfProperty")
                    dsRtn.Tables("TBLCONTROL").Rows(0)("Value") = dsAdd.Tables(0).Rows(0)("Value")
                    dsRtn.Tables("TBLCONTROL").Rows(0)("TypeOfMortgage") = dsAdd.Tables(0).Rows(0)("TypeOfMortgage")
                    dsRtn.Tables("TBLCONTROL").Rows(0)("CreditRating") = dsAdd.Tables(0).Rows(0)("CreditRating")
                    dsRtn.Tables("TBLCONTROL").Rows(0)("PresentStatusTheProject") = dsAdd.Tables(0).Rows(0)("PresentStatusOfTheProject")
                    dsRtn.Tables("TBLCONTROL").Rows(0)("GeneralRemarks") = dsAdd.Tables(0).Rows(0)("GeneralRemarks")
                    dsRtn.Tables("TBLCONTROL").Rows(0)("NewReviewDateOn") = dsAdd.Tables(0).Rows(0)("NextReviewDateOn")
                    dsRtn.Tables("TBLCONTROL").Rows(0)("FinYear") = dsAdd.Tables(1).Rows(0)("FinYear")
                    dsRtn.Tables("TBLCONTROL").Rows(0)("SalesTurnOver") = dsAdd.Tables(1).Rows(0)("SalesTurnover")
                    dsRtn.Tables("TBLCONTROL").Rows(0)("Purchases") = dsAdd.Tables(1).Rows(0)("Purchases")
                    dsRtn.Tables("TBLCONTROL").Rows(0)("GrossProfit") = dsAdd.Tables(1).Rows(0)("Grossprofit")
                    dsRtn.Tables("TBLCONTROL").Rows(0)("NetProfit") = dsAdd.Tables(1).Rows(0)("Netprofit")

                    ' StrRet(0) is set, but the branch returns strLclRet. Its element 0 is tested
                    ' as the last call on this instance left it: "0" gives "1" with the V017
                    ' message, anything else gives "-1".
                    StrRet(0) = "-1"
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
                ElseIf strOPRTN = "N" Then
                    objBL.ScrXmlSchema = _ScrXmlSchema 'For XmlKeyFldImplement
                    ' SlNo receives the next value of the "SerNo" sequence, drawn with no location
                    ' through FnGetAutoNum.
                    dsRtn.Tables("TBLCONTROL").Rows(0)("SlNo") = FnGetAutoNum(strUnqID, "SerNo")
                    StrRet(0) = "-1"
                ElseIf strOPRTN = "U" Then  'Update Case
                    ' FnGETUnAuth returns XML whose first table's first cell is itself a saved
                    ' screen XML. That cell is parsed a second time and replaces dsRtn entirely,
                    ' and the request's primary key is then written back into it.
                    strLclRet = objuna.FnGETUnAuth(strUnqID, strPKID)
                    dss = objTDll.FnXMLToDS(strLclRet(1), "")
                    dsRtn = objTDll.FnXMLToDS(dss.Tables(0).Rows(0).Item(0), "")
                    dsRtn.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID") = strPKID
                    ObjWELNONO.FnReturnRecStatusEnt(strUnqID, strlang, StrMnuId, strScrMnVal, ColnEntVar, strOPRTN, StrOprBrId, "N", "N")
                    Dim DsChk As New DataSet
                    StrRet(0) = "-1"
                ElseIf strOPRTN = "V" Then
                    objBL.ScrXmlSchema = _ScrXmlSchema 'For XmlKeyFldImplement
                    ' Key validation runs on ds, the DataSet loaded by FnAssgnEvToStr, while the
                    ' existence check below runs on dsRtn. A "0" from validation is returned as it
                    ' stands; a "0" from FnChkExists is returned as status "1" with its message;
                    ' otherwise the record is viewed.
                    strLclRet = objBL.FnKeyvaldtn(strUnqID, objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg))
                    If strLclRet(0) = "0" Then 'No Records
                        StrRet(0) = strLclRet(0)
                        StrRet(1) = strLclRet(1)
                        Return StrRet
                    ElseIf strLclRet(0) = "-1" Then
                        strLclRet = objBL.FnChkExists(strUnqID, objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg))
                        If strLclRet(0) = "0" Then
                            StrRet(1) = strLclRet(1)
                            StrRet(0) = "1"
                            Return StrRet
                        End If

                        ' StrRet is replaced by the view result. If a table named "Table" exists
                        ' but has no rows, element 0 keeps the view call's own status and no
                        ' fields are copied. Only a reply without that table is reported as P019
                        ' with "0".
                        StrRet = objadd.FuncINT_sViewFileReviewAbove15lakhs(strUnqID, strSlNo, AllowOverride)
                        DsSel = objTDll.FnXMLToDS(StrRet(1), "")

                        If DsSel.Tables.Contains("Table") Then
                            If DsSel.Tables("Table").Rows.Count > 0 Then
                                dsRtn.Tables("TBLCONTROL").Rows(0)("DateOfReivew") = DsSel.Tables(0).Rows(0)("DateOfReivew")
                                dsRtn.Tables("TBLCONTROL").Rows(0)("LoanReferenceNo") = DsSel.Tables(0).Rows(0)("LoanReferenceNo")
                                dsRtn.Tables("TBLCONTROL").Rows(0)("BrID") = DsSel.Tables(0).Rows(0)("BrID")
                                dsRtn.Tables("TBLCONTROL").Rows(0)("PrdID") = DsSel.Tables(0).Rows(0)("PrdID")
                                dsRtn.Tables("TBLCONTROL").Rows(0)("AcctID") = DsSel.Tables(0).Rows(0)("AcctID")
                                dsRtn.Tables("TBLCONTROL").Rows(0)("NameOfTheParty") = DsSel.Tables(0).Rows(0)("NameOfTheParty")
                                dsRtn.Tables("TBLCONTROL").Rows(0)("NameOfGuarantor") = DsSel.Tables(0).Rows(0)("NameOfGuarantor")
                                dsRtn.Tables("TBLCONTROL").Rows(0)("LSONo") = DsSel.Tables(0).Rows(0)("LSONo")
                                dsRtn.Tables("TBLCONTROL").Rows(0)("LoanAmount") = DsSel.Tables(0).Rows(0)("LoanAmount")
                                dsRtn.Tables("TBLCONTROL").Rows(0)("DateOfAvailment") = DsSel.Tables(0).Rows(0)("DateOfAvailment")
                                dsRtn.Tables("TBLCONTROL").Rows(0)("AsOnDate") = DsSel.Tables(0).Rows(0)("AsOnDate")
                                dsRtn.Tables("TBLCONTROL").Rows(0)("BalOs") = DsSel.Tables(0).Rows(0)("BalOs")
                                dsRtn.Tables("TBLCONTROL").Rows(0)("ToTalDue") = DsSel.Tables(0).Rows(0)("ToTalDue")
                                dsRtn.Tables("TBLCONTROL").Rows(0)("GroupLiability") = DsSel.Tables(0).Rows(0)("GroupLiability")
                                dsRtn.Tables("TBLCONTROL").Rows(0)("RepaymentPerformance") = DsSel.Tables(0).Rows(0)("RepaymentPerformance")
                                dsRtn.Tables("TBLCONTROL").Rows(0)("SubmissonBCSEUC") = DsSel.Tables(0).Rows(0)("SubmissonBCSEUC")
                                dsRtn.Tables("TBLCONTROL").Rows(0)("DateOfSubMission") = DsSel.Tables(0).Rows(0)("DateOfSubMission")
                                dsRtn.Tables("TBLCONTROL").Rows(0)("ComplianceOfLSOCondition") = DsSel.Tables(0).Rows(0)("ComplianceOfLSOCondition")
                                dsRtn.Tables("TBLCONTROL").Rows(0)("DateOfPostSanction") = DsSel.Tables(0).Rows(0)("DateOfPostSanction")
                                dsRtn.Tables("TBLCONTROL").Rows(0)("NameOfMortgagor") = DsSel.Tables(0).Rows(0)("NameOfMortgagor")
                                dsRtn.Tables("TBLCONTROL").Rows(0)("DescriptionOfProperty") = DsSel.Tables(0).Rows(0)("DescriptionOfProperty")
                                dsRtn.Tables("TBLCONTROL").Rows(0)("Value") = DsSel.Tables(0).Rows(0)("Value")
                                dsRtn.Tables("TBLCONTROL").Rows(0)("TypeOfMortgage") = DsSel.Tables(0).Rows(0)("TypeOfMortgage")
                                dsRtn.Tables("TBLCONTROL").Rows(0)("CreditRating") = DsSel.Tables(0).Rows(0)("CreditRating")
                                dsRtn.Tables("TBLCONTROL").Rows(0)("PresentStatusTheProject") = DsSel.Tables(0).Rows(0)("PresentStatusTheProject")
                                dsRtn.Tables("TBLCONTROL").Rows(0)("GeneralRemarks") = DsSel.Tables(0).Rows(0)("GeneralRemarks")
                                dsRtn.Tables("TBLCONTROL").Rows(0)("NewReviewDateOn") = DsSel.Tables(0).Rows(0)("NewReviewDateOn")
                                dsRtn.Tables("TBLCONTROL").Rows(0)("FinYear") = DsSel.Tables(0).Rows(0)("FinYear")
                                dsRtn.Tables("TBLCONTROL").Rows(0)("SalesTurnOver") = DsSel.Tables(0).Rows(0)("SalesTurnOver")
                                dsRtn.Tables("TBLCONTROL").Rows(0)("Purchases") = DsSel.Tables(0).Rows(0)("Purchases")
                                dsRtn.Tables("TBLCONTROL").Rows(0)("GrossProfit") = DsSel.Tables(0).Rows(0)("GrossProfit")
                                dsRtn.Tables("TBLCONTROL").Rows(0)("NetProfit") = DsSel.Tables(0).Rows(0)("NetProfit")
                                ObjWELNONO.FnReturnRecStatusEnt(strUnqID, strlang, StrMnuId, strScrMnVal, ColnEntVar, strOPRTN, StrOprBrId, "Y", "N")
                                If StrRetLcl(0) = "-1" Then
                                    dsRtn = objTDll.FnXMLToDS(StrRetLcl(1), "")
                                End If
                                StrRet(0) = "-1"
                            End If
                        Else
                            StrRet(0) = "0"
                            strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P019", "PROCESS", objTDll.FNReadResource("P019", strlang, "MSG"))
                        End If
                    End If
                End If


                ' evTaskName is set to ChkLstBoxLoad in the entity values before serialising, so
                ' the response for the "N", "U" and "V" paths carries that task name.
                objWELNONOGEN.FnChngEntColValues(ColnEntVar, "evTaskName", "ChkLstBoxLoad")
                StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg)
                Return StrRet

            Catch ex As Exception
                Throw
            Finally
                objtxn.FuncCloseConnection(strUnqID)
            End Try
        End Function

        ''' <summary>
        ''' Deletes the record keyed by the SLNo of TBLCONTROL row 0. It reloads entity values and
        ''' dsRtn, opens a connection under the user-menu-time key, passes the full screen XML with
        ''' the serial number to the delete call, commits or rolls back from its result, and closes
        ''' the connection in Finally. The locals strScrMnVal and strTblName shadow the fields of
        ''' the same names, so those fields keep their earlier values.
        ''' </summary>
        Public Function FnDeleteFrmDB(ByVal strXml As String, Optional ByVal AllowOverride As Boolean = False) As String()


            Dim StrRet() As String
            Dim strScrMnVal, strTblName As String
            Dim strDeleteStatus As String
            Try

                ReDim StrRet(2)

                FnAssgnEvToStr(strXml, ColnEntVar, ds)
                'For Checklist Implement
                objXMLMsg.FuncGetXMLString(strXml, ColnEntVar, dsRtn, strerrmsg, _ScrXmlSchema)

                strScrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evScrId")
                strUsrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evUsrId")
                strOPRTN = objBSyGen.FnRtnEntColValue(ColnEntVar, "evOprtnTag")
                StrMnuId = objBSyGen.FnRtnEntColValue(ColnEntVar, "evMnuId")
                StrBrId = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBrId")
                strLogDtTime = objBSyGen.FnRtnEntColValue(ColnEntVar, "evDateTime")
                strlang = objBSyGen.FnRtnEntColValue(ColnEntVar, "evUsrBrwLang")
                StrOprBrId = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBrID")
                strUnqID = strUsrID & StrMnuId & strLogDtTime
                strconn = objBConfg.GetCnStr

                objtxn.FuncCreateConnection(strUnqID, strconn)


                objBL.ScrXmlSchema = _ScrXmlSchema 'For XmlKeyFldImplement

                strPKID = dsRtn.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID")
                strScrMnVal = dsRtn.Tables(0).Rows(0).Item("SLNo")
                strSlNo = dsRtn.Tables("TBLCONTROL").Rows(0)("SLNo")

                strTblName = dsRtn.Tables(0).TableName


                StrDispFld = dsRtn.Tables("TBLCONTROL").Rows(0)("SLNo")
                Dim StrXMLDoc7 As String
                StrXMLDoc7 = objTDll.FnDSToXML(dsRtn)
                ' A "-1" from the delete call is reported as E001 and rolled back; anything else
                ' is reported as P002 and committed. Element 0 is "-1" only when committed.
                strLclRet = objDAL.FnHO_sDeleteFileReviewAbove15lakhs(strUnqID, strSlNo, StrXMLDoc7)

                If strLclRet(0) = "-1" Then
                    StrRet(0) = "0"
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "E001", "Error", objTDll.FNReadResource("E001", strlang, "MSG")) 'CBS036
                    objtxn.FuncRollbackTransaction(strUnqID)
                Else
                    StrRet(0) = "-1"
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P002", "Process", objTDll.FNReadResource("P002", strlang, "MSG"))
                    objtxn.FuncCommitTransaction(strUnqID)
                End If

                StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg)
                Return StrRet

            Catch
                Throw
            Finally
                objtxn.FuncCloseConnection(strUnqID)
            End Try

        End Function
#End Region

#Region "Local Function"
        Private Function FnAssignDescrFlds(ByVal ds As DataSet)
            Dim DsSel As New DataSet
            Try
                Dim StrRet() As String

                If StrRet(0) = "-1" Then
                    DsSel = objTheDll.FnXMLToDS(StrRet(1), "")
                    If Not ds.Tables("FAM_tMasterCreation").Columns.Contains("DBrID") Then
                        ds.Tables("FAM_tMasterCreation").Columns.Add("DBrID")
                        ds.Tables("FAM_tMasterCreation").Columns.Add("DSellerCode")
                    End If
                    ds.Tables("LON_tInstEnt").Rows(0)("DBrID") = DsSel.Tables(0).Rows(0).Item("BrName")
                    ds.Tables("LON_tInstEnt").Rows(0)("DSellerCode") = DsSel.Tables(0).Rows(0).Item("SellerCode")

                End If

            Catch ex As Exception
                Throw
            End Try
        End Function

#End Region
        Public Function FnRtnListItem(ByVal strPurpose As String, ByVal strxml As String) As String
            Try
                Dim colnparam, collvalue As New Collection
                Dim dsLcl As New DataSet

                FnAssgnEvToStr(strxml, ColnEntVar, ds)

                ' strUnqID and strconn come from FnAssgnEvToStr just above, so this connection
                ' uses the space-stripped key.
                objtxn.FuncCreateConnection(strUnqID, strconn)

                If strPurpose = "LCharge" Then
                    If ds.Tables("CUS_tShrAcctMst").Columns.Contains("PrdID") Then
                        If ds.Tables("CUS_tShrAcctMst").Rows.Count > 0 Then
                            If IsDBNull(ds.Tables("CUS_tShrAcctMst").Rows(0)("PrdID")) Then
                                strPrdId = "Manual"
                            Else
                                strPrdId = ds.Tables("CUS_tShrAcctMst").Rows(0)("PrdID")
                            End If
                        Else
                            strPrdId = "Manual"
                        End If
                    End If
                    colnparam.Add("@P_PrdID")
                    collvalue.Add(strPrdId)
                End If


                ObjWELNONO.FuncInitComp()
                DsObj = ObjWELNONO.FnRtnListItem(strUnqID, strPurpose, collvalue, colnparam)
                FnRtnListItem = objTDll.FnDSToXML(DsObj)

                Return FnRtnListItem

            Catch ex As Exception
                Throw
            Finally
                objtxn.FuncCloseConnection(strUnqID)
            End Try


        End Function

        ''' <summary>
        ''' Fills descriptive fields once branch, product and account are entered. FnGetDescFld1
        ''' looks them up and, on "-1", its first row supplies party name, guarantor, LSO number,
        ''' sanctioned amount, opening date, outstanding and total due for TBLCONTROL row 0. On "0"
        ''' the V017 text is appended under code P020 and the transaction is rolled back. The shared
        ''' strLclRet is returned with element 1 replaced; ctrlname and Eventname are not read.
        ''' </summary>
        Public Function FnCallFrmUIEvent(ByVal xmlstr As String, ByVal ctrlname As String, ByVal Eventname As String, Optional ByVal AllowOverride As Boolean = False)
            Dim strAcctId As String
            Dim dsDtls As DataSet

            Dim StrRet() As String
            Try
                ReDim StrRet(2)
                Dim DsRec As DataSet
                dsDtls = New DataSet
                strLclRet(0) = "-1"
                FnAssgnEvToStr(xmlstr, ColnEntVar, ds)
                objXMLMsg.FuncGetXMLString(xmlstr, ColnEntVar, dsRtn, strerrmsg, _ScrXmlSchema)

                ' BrID, PrdID and AcctID must be present and not DBNull, because assigning DBNull
                ' to a String throws InvalidCastException.
                StrBrId = dsRtn.Tables("TBLCONTROL").Rows(0)("BrID")
                strPrdId = dsRtn.Tables("TBLCONTROL").Rows(0)("PrdID")
                strAcctId = dsRtn.Tables("TBLCONTROL").Rows(0)("AcctID")

                tranmode1 = objtxn.FuncCreateConnection(strUnqID, strconn)

                strLclRet = objDAL.FnGetDescFld1(strUnqID, StrBrId, strPrdId, strAcctId)
                ' A string is compared with the number -1 here, so Visual Basic converts the
                ' status to a number; a non-numeric status throws InvalidCastException instead of
                ' falling through.
                If strLclRet(0) = -1 Then 'Success
                    DsRec = objTDll.FnXMLToDS(strLclRet(1), "")
                    dsRtn.Tables("TBLCONTROL").Rows(0)("NameOfTheParty") = DsRec.Tables(0).Rows(0)("MemLName")
                    dsRtn.Tables("TBLCONTROL").Rows(0)("NameOfGuarantor") = DsRec.Tables(0).Rows(0)("Guarreln")
                    dsRtn.Tables("TBLCONTROL").Rows(0)("LSONo") = DsRec.Tables(0).Rows(0)("LSONO")
                    dsRtn.Tables("TBLCONTROL").Rows(0)("LoanAmount") = DsRec.Tables(0).Rows(0)("SanctionAmt")
                    dsRtn.Tables("TBLCONTROL").Rows(0)("DateOfAvailment") = DsRec.Tables(0).Rows(0)("OpeningDt")
                    dsRtn.Tables("TBLCONTROL").Rows(0)("BalOs") = DsRec.Tables(0).Rows(0)("TotOS")
                    dsRtn.Tables("TBLCONTROL").Rows(0)("ToTalDue") = DsRec.Tables(0).Rows(0)("TotDue")

                ElseIf strLclRet(0) = 0 Then
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P020", "Process", objTDll.FNReadResource("V017", strlang, "MSG"))
                    objtxn.FuncRollbackTransaction(strUnqID)
                End If
                strLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg)
                Return strLclRet

            Catch
                Throw
            Finally
                objtxn.FuncCloseConnection(strUnqID)
            End Try
        End Function
#Region "Mark Task"
        ''' <summary>
        ''' Sets task flags for a fixed list of 17 controls in TBLOMTASK, which ds must already
        ''' contain because FnTaskGroup reads it by name. strmode "U" and "H" both become ReadOnly,
        ''' and "AM" first adds rows for TXTConstCode and TXTPrdID and then continues as editable.
        ''' Flags are given in the order enable, visible, read-only, row-hide, clear: editable
        ''' individual (strCons "I") gives y,y,n,n,n; editable other gives n,n,n,y,n; read-only
        ''' individual gives n,y,y,n,n; read-only other gives n,n,y,y,n. Each call appends a row.
        ''' </summary>
        Public Function Fntask(ByVal ds As DataSet, Optional ByVal strmode As String = "", Optional ByVal strCons As String = "I") As DataSet
            Dim Blvar As Boolean = False
            Try
                'U - Update for DAO Implementation
                If strmode = "U" Then
                    strmode = "ReadOnly"
                End If

                'H - Update for RV1234
                If strmode = "H" Then
                    strmode = "ReadOnly"
                End If

                If strmode = "AM" Then
                    FnTaskGroup(ds, "TXTConstCode", "y", "y", "y", "n", "n", Nothing, True)
                    FnTaskGroup(ds, "TXTPrdID", "y", "y", "y", "n", "n", Nothing, True)
                End If
                If strmode <> "ReadOnly" Then
                    'Enable All Controls Else Disable All
                    If strCons = "I" Then 'In case of Individual Enable All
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
                    Else ' In case of NonIndividual Disable All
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

                    If strCons = "I" Then 'In case of Individual Enable All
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
                    Else ' In case of NonIndividual Disable All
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
        ''' Rebuilds TBLOMTASK and fills it for the member section. strCusType "Mem" shows the
        ''' member controls, editable unless strmode is "U", "H" or ReadOnly; "NonMem" hides them
        ''' with row-hide set; any other value adds no rows. Remove by name throws ArgumentException
        ''' when the table is missing, so ds must already contain TBLOMTASK. Under "Mem",
        ''' WhetherRepatriate equal to "Yes" in CUS_tShrAcctMst row 0 makes the repatriation and
        ''' constituent controls visible; otherwise they are hidden.
        ''' </summary>
        Public Function FntaskMember(ByVal ds As DataSet, Optional ByVal strCusType As String = "", Optional ByVal strmode As String = "") As DataSet
            Dim Blvar As Boolean = False
            Try
                Dim StrMemDtlTag As String
                Dim dtrow As DataRow
                Dim strColumns As DataColumnCollection

                ds.Tables.Remove("TBLOMTASK")
                ds.Tables.Add("TBLOMTASK")
                ' The table gets one blank row before its columns. FnTaskGroup with IsNewDataRow
                ' True always appends, so this row stays empty as row 0 and the first control
                ' lands in row 1.
                dtrow = ds.Tables("TBLOMTASK").NewRow()
                ds.Tables("TBLOMTASK").Rows.Add(dtrow)
                strColumns = ds.Tables("TBLOMTASK").Columns
                With strColumns
                    .Add("CTLID", System.Type.GetType("System.String"))
                    .Add("ENABLE", System.Type.GetType("System.String"))
                    .Add("VISIBLE", System.Type.GetType("System.String"))
                    .Add("READONLY", System.Type.GetType("System.String"))
                    .Add("ROWHIDE", System.Type.GetType("System.String"))
                    .Add("CLEARCTL", System.Type.GetType("System.String"))
                    .Add("FOCUSTOCTRL", System.Type.GetType("System.String"))
                End With


                StrMemDtlTag = ""
                If strCusType = "Mem" Then
                    StrMemDtlTag = "ShowMemDet"
                ElseIf strCusType = "NonMem" Then
                    StrMemDtlTag = "HideMemDet"
                Else
                    StrMemDtlTag = ""
                End If

                'U - Update for DAO Implementation
                If strmode = "U" Then
                    strmode = "ReadOnly"
                End If

                'H - Update for RV1234
                If strmode = "H" Then
                    strmode = "ReadOnly"
                End If

                If StrMemDtlTag = "ShowMemDet" Then
                    If strmode = "ReadOnly" Then
                        FnTaskGroup(ds, "TXTAltID", "n", "y", "n", "n", "n", Nothing, True)
                        FnTaskGroup(ds, "TXTPrdID", "n", "y", "n", "n", "n", Nothing, True)
                        FnTaskGroup(ds, "LBLAcctID", "n", "y", "y", "n", "n", Nothing, True)
                        FnTaskGroup(ds, "CBOWhetherRepatriate", "n", "y", "y", "n", "n", Nothing, True)
                        FnTaskGroup(ds, "CBOAcctCyID", "n", "y", "n", "n", "n", Nothing, True)
                        FnTaskGroup(ds, "CKLChargeId", "n", "y", "n", "n", "n", Nothing, True)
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
                        '======== Member Detail =========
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


                        '=======Member Detail =========
                    End If
                ElseIf StrMemDtlTag = "HideMemDet" Then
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

            Catch e As Exception
                Throw
            End Try
        End Function
#End Region 'SeqNoGen is To generate SeqNo use this function except Manual Or AccNo or CustId or set MstAcctTyp=Loan, then call FnSeqNoGen or set MstAcctTyp=<> Loan  then call FnSeqNoGen
        'ScrXmlSchema,ScrXmlCaption are implemented for XmlKeyFldImplement

        Dim _ScrXmlSchema, _ScrXmlCaption As String
        ''' <summary>
        ''' ScrXmlSchema is passed to every FuncGetXMLString call in this class and copied to objBL
        ''' before its calls, so it has to be set before a screen action runs.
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
        ''' Returns the next value of the sequence named by Purpose, read from Value in the first
        ''' row of the XML that GetNextValue returns. If GetCurrentValue gives an empty value, the
        ''' sequence is first created with InitializeSeqProperties and drawn with strPrefx and
        ''' strSuffx and no location. Otherwise the three-argument GetNextValue uses strlocation and
        ''' ignores prefix and suffix. So prefix and suffix apply only while the sequence is being
        ''' created, and the location only afterwards.
        ''' </summary>
        Public Function FnSeqNoGen(ByVal strUnqID As String, ByVal Purpose As String, ByVal strlocation As String, Optional ByVal strPrefx As String = "", Optional ByVal strSuffx As String = "") As String
            'strUnqId To create connection, Purpose purpose for which sequtil has to be used from TTSEQ_CREATERULE table.
            'strlocation '-Like brid grl reqd based on sequtilrule location wise Sequtil is maintained else leave ''
            'strPrefx for StrPrefx param in Sequtil in generate nxt seq, pass "" if not reqd 
            ' strSuffx for StrSuffx param in Sequtil in generate nxt seq, pass "" if not reqd 
            Try
                Dim strCurrSeq, strNxtSeq As String
                With objseq
                    strCurrSeq = .GetCurrentValue(strUnqID, Purpose, "") 'to chk whether currseq is created for this purpose
                    If strCurrSeq = "" Then ' if seq not exists create and gen nxtseq 
                        .InitializeSeqProperties(strUnqID, Purpose, 1, 1, "", "", 1, "", "", "", "", 0)
                        strNxtSeq = .GetNextValue(strUnqID, Purpose, strPrefx, strSuffx, "")
                        Return objTDll.FnXMLToDS(strNxtSeq, "").Tables(0).Rows(0).Item("Value")
                    Else 'if seq exists generate next seq
                        strNxtSeq = .GetNextValue(strUnqID, Purpose, strlocation)
                        Return objTDll.FnXMLToDS(strNxtSeq, "").Tables(0).Rows(0).Item("Value")
                    End If
                End With
            Catch
                Throw
            End Try
        End Function
        ''' <summary>
        ''' Writes one control's flags into TBLOMTASK: CTLID plus ENABLE, VISIBLE, READONLY,
        ''' ROWHIDE, CLEARCTL and FOCUSTOCTRL. An omitted flag is the Char Nothing value and is
        ''' stored as an empty string. With IsNewDataRow False it overwrites the last row, and on an
        ''' empty table CtlIndex is -1 and Rows(-1) throws. With True it appends; for example, with
        ''' one row present CtlIndex goes from 0 to 1, and 1 &lt;= 1 adds a second row that receives
        ''' the values.
        ''' </summary>
        Public Function FnTaskGroup(ByRef dsTask As DataSet, ByVal CtlID As String, Optional ByVal yRnEnable As Char = Nothing, Optional ByVal yRnVisible As Char = Nothing, Optional ByVal yRnReadOnly As Char = Nothing, Optional ByVal yRnRowHide As Char = Nothing, Optional ByVal yRnClearCtl As Char = Nothing, Optional ByVal FocusToCtlID As String = Nothing, Optional ByVal IsNewDataRow As Boolean = False)
            'yRnIndex used when call from genxmldef under tag TASKGROUP add related ctlid and params in 
            '        tag rather call funcbuildtask in geninput For marking task Group functionality in B release
            '        If confirms then add dr in sameoper Else create dr in change oper and call this func by addnewrow as true
            Try
                Dim CtlIndex As Integer
                Dim DRow As DataRow
                CtlIndex = dsTask.Tables("TBLOMTASK").Rows.Count - 1

                If IsNewDataRow Then
                    CtlIndex = CtlIndex + 1
                    If dsTask.Tables("TBLOMTASK").Rows.Count <= CtlIndex Then
                        DRow = dsTask.Tables("TBLOMTASK").NewRow()
                        dsTask.Tables("TBLOMTASK").Rows.Add(DRow)
                    End If
                End If
                dsTask.Tables("TBLOMTASK").Rows(CtlIndex)("CTLID") = CtlID
                If Not yRnEnable = Nothing Then dsTask.Tables("TBLOMTASK").Rows(CtlIndex)("ENABLE") = yRnEnable Else dsTask.Tables("TBLOMTASK").Rows(CtlIndex)("ENABLE") = ""
                If Not yRnVisible = Nothing Then dsTask.Tables("TBLOMTASK").Rows(CtlIndex)("VISIBLE") = yRnVisible Else dsTask.Tables("TBLOMTASK").Rows(CtlIndex)("VISIBLE") = ""
                If Not yRnReadOnly = Nothing Then dsTask.Tables("TBLOMTASK").Rows(CtlIndex)("READONLY") = yRnReadOnly Else dsTask.Tables("TBLOMTASK").Rows(CtlIndex)("READONLY") = ""
                If Not yRnRowHide = Nothing Then dsTask.Tables("TBLOMTASK").Rows(CtlIndex)("ROWHIDE") = yRnRowHide Else dsTask.Tables("TBLOMTASK").Rows(CtlIndex)("ROWHIDE") = ""
                If Not yRnClearCtl = Nothing Then dsTask.Tables("TBLOMTASK").Rows(CtlIndex)("CLEARCTL") = yRnClearCtl Else dsTask.Tables("TBLOMTASK").Rows(CtlIndex)("CLEARCTL") = ""
                If Not FocusToCtlID = Nothing Then dsTask.Tables("TBLOMTASK").Rows(CtlIndex)("FOCUSTOCTRL") = FocusToCtlID Else dsTask.Tables("TBLOMTASK").Rows(CtlIndex)("FOCUSTOCTRL") = ""
            Catch
                Throw
            End Try
        End Function

        ''' <summary>
        ''' Draws the next value for strPurpose at branch strBrID and passes it to SetNextValue;
        ''' when that reply's Changed is not "0", its Value is returned instead. With no tables or
        ''' no rows the function ends without a Return and yields Nothing.
        ''' </summary>
        Private Function FnSetAutoNum(ByVal strUnqID As String, ByVal strPurpose As String, ByVal strBrID As String)

            Try
                Dim dsseq, dsseq1 As New DataSet
                Dim strvalue As String
                With objseq
                    dsseq = objTDll.FnXMLToDS(.GetNextValue(strUnqID, strPurpose, strBrID), "")
                    If dsseq.Tables.Count > 0 Then
                        If dsseq.Tables(0).Rows.Count > 0 Then
                            strvalue = dsseq.Tables(0).Rows(0)("Value")
                            dsseq1 = objTDll.FnXMLToDS(.SetNextValue(strUnqID, strvalue, strPurpose, "", strBrID), "")
                            If dsseq1.Tables(0).Rows(0)("Changed") <> "0" Then
                                strvalue = dsseq1.Tables(0).Rows(0)("Value")
                            End If
                            Return strvalue
                        End If
                    End If
                End With
            Catch
                Throw
            Finally
            End Try
        End Function
        ''' <summary>
        ''' Returns the first Value that GetNextValue gives for strPurpose with no location, or
        ''' Nothing when the first table has no rows; a reply with no tables throws on Tables(0).
        ''' </summary>
        Private Function FnGetAutoNum(ByVal strUnqID As String, ByVal strPurpose As String)

            Try

                Dim dsseq, dsseq1 As New DataSet
                Dim strvalue As String
                With objseq
                    dsseq = objTDll.FnXMLToDS(.GetNextValue(strUnqID, strPurpose, ""), "")
                    If dsseq.Tables(0).Rows.Count > 0 Then
                        strvalue = dsseq.Tables(0).Rows(0)("Value")
                        Return strvalue
                    End If
                End With
            Catch
                Throw
            Finally

            End Try
        End Function

        ''' <summary>
        ''' Fills audit and approval columns in the ITEMDET table of strAddsXml and returns it in
        ''' attribute format. For "NC"/"GC", a "0" from FnChkApprv marks the row approved by "Auto"
        ''' on AccessdDt, and anything else marks it for edit. "MC" sets only the last-modified
        ''' fields. "A" sets approved either way but records the "Auto" approver only on "0". CRTDBY
        ''' and CRTDDT are set for every tag. FnChkApprv gets the strUnqID and StrMnuId fields, not
        ''' parameters.
        ''' </summary>
        Private Function FnAssignAddsToDS(ByVal Purp As String, ByVal KeyFldID As String, ByVal SubID As String, ByVal strAddsXml As String, ByVal AccessdDt As String, ByVal AccessdBy As String, ByVal Oprtn As String) As String
            Dim dsdtls As DataSet = New DataSet
            Dim Cntr As Integer
            Dim strdate As String
            Try
                Dim dtt As DataTable = New DataTable
                Dim strAppTS() As String
                Dim StrAppXML As String
                ReDim strAppTS(2)
                dsdtls = objTDll.FnXMLToDS(strAddsXml, "")

                If Oprtn = "NC" Or Oprtn = "GC" Then
                    strAppTS = objuna.FnChkApprv(strUnqID, StrMnuId)
                    If strAppTS(0) = "0" Then
                        FnAssignToDS(dsdtls, "LSTAPPRVDBY", "Auto", "ITEMDET")
                        FnAssignToDS(dsdtls, "LSTAPPRVDDT", AccessdDt, "ITEMDET")
                        FnAssignToDS(dsdtls, "APPROVE", "Y", "ITEMDET")
                        FnAssignToDS(dsdtls, "REJECT", "N", "ITEMDET")
                        FnAssignToDS(dsdtls, "SENDTOEDIT", "N", "ITEMDET")
                    Else
                        ' FnAssignToDS writes nothing for an empty value, so these "" entries
                        ' leave DBNull in a newly added column and the old value in an existing
                        ' one.
                        FnAssignToDS(dsdtls, "LSTAPPRVDBY", "", "ITEMDET")
                        FnAssignToDS(dsdtls, "LSTAPPRVDDT", "", "ITEMDET")
                        FnAssignToDS(dsdtls, "APPROVE", "N", "ITEMDET")
                        FnAssignToDS(dsdtls, "REJECT", "", "ITEMDET")
                        FnAssignToDS(dsdtls, "SENDTOEDIT", "Y", "ITEMDET")
                    End If
                    FnAssignToDS(dsdtls, "PURPOSE", Purp, "ITEMDET")
                    FnAssignToDS(dsdtls, "ID", KeyFldID, "ITEMDET")
                    FnAssignToDS(dsdtls, "SUBID", SubID, "ITEMDET")
                ElseIf Oprtn = "MC" Then
                    FnAssignToDS(dsdtls, "LSTMODBY", AccessdBy, "ITEMDET")
                    FnAssignToDS(dsdtls, "LSTMODDT", AccessdDt, "ITEMDET")
                ElseIf Oprtn = "A" Then

                    strAppTS = objuna.FnChkApprv(strUnqID, StrMnuId)
                    If strAppTS(0) = "0" Then
                        FnAssignToDS(dsdtls, "LSTAPPRVDBY", "Auto", "ITEMDET")
                        FnAssignToDS(dsdtls, "LSTAPPRVDDT", AccessdDt, "ITEMDET")
                        FnAssignToDS(dsdtls, "APPROVE", "Y", "ITEMDET")
                        FnAssignToDS(dsdtls, "REJECT", "N", "ITEMDET")
                        FnAssignToDS(dsdtls, "SENDTOEDIT", "N", "ITEMDET")
                    Else
                        FnAssignToDS(dsdtls, "APPROVE", "Y", "ITEMDET")
                        FnAssignToDS(dsdtls, "REJECT", "N", "ITEMDET")
                        FnAssignToDS(dsdtls, "SENDTOEDIT", "N", "ITEMDET")
                    End If
                    FnAssignToDS(dsdtls, "PURPOSE", Purp, "ITEMDET")
                    FnAssignToDS(dsdtls, "ID", KeyFldID, "ITEMDET")
                    FnAssignToDS(dsdtls, "SUBID", SubID, "ITEMDET")
                End If

                FnAssignToDS(dsdtls, "CRTDBY", AccessdBy, "ITEMDET")
                FnAssignToDS(dsdtls, "CRTDDT", AccessdDt, "ITEMDET")

                StrAppXML = objTDll.FnXMLInAttrFrmt(dsdtls)
                Return StrAppXML
            Catch
                Throw
            End Try

        End Function

        ''' <summary>
        ''' Adds ItmName as a string column of the table named TblNumber when missing and writes
        ''' ItmVal into every row. When the column already exists, it writes only row inti, a
        ''' class-level index. An empty ItmVal writes nothing in either case.
        ''' </summary>
        Private Function FnAssignToDS(ByRef DSet As DataSet, ByVal ItmName As String, ByVal ItmVal As String, Optional ByVal TblNumber As String = "0")
            Try
                Dim Cntr As Integer
                If Not DSet.Tables(TblNumber).Columns.Contains(ItmName) Then
                    DSet.Tables(TblNumber).Columns.Add(ItmName, System.Type.GetType("System.String"))
                    For Cntr = 0 To DSet.Tables(TblNumber).Rows.Count - 1
                        If Not ItmVal = "" Then
                            DSet.Tables(TblNumber).Rows(Cntr)(ItmName) = ItmVal.ToString
                        End If
                    Next
                Else
                    If Not ItmVal = "" Then
                        DSet.Tables(TblNumber).Rows(inti)(ItmName) = ItmVal.ToString
                    End If
                End If

            Catch ex As Exception
                Throw
            End Try
        End Function
        ''' <summary>
        ''' Adds ItmName as a new string column to the first table and sets row 0. Columns.Add
        ''' throws DuplicateNameException if the column is already present, and the table needs at
        ''' least one row.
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
        ''' Unlike FnAssignToDS, an existing column is updated in every row, not one. The column is
        ''' found by an exact name match in a loop and added when not found; an empty strItmVal
        ''' changes no rows.
        ''' </summary>
        Private Function FnAssignToDSApp(ByRef DSet As DataSet, ByVal strItmName As String, ByVal strItmVal As String, Optional ByVal StrTblNum As String = "0")
            Dim ColFound As Boolean = False
            Try
                Dim Ctr As Integer
                For Ctr = 0 To DSet.Tables(StrTblNum).Columns.Count - 1
                    If DSet.Tables(StrTblNum).Columns(Ctr).ColumnName = strItmName Then
                        ColFound = True
                        Exit For
                    End If
                Next Ctr
                If Not ColFound Then
                    DSet.Tables(StrTblNum).Columns.Add(strItmName, System.Type.GetType("System.String"))
                End If

                For Ctr = 0 To DSet.Tables(StrTblNum).Rows.Count - 1
                    If Not strItmVal = "" Then
                        DSet.Tables(StrTblNum).Rows(Ctr)(strItmName) = strItmVal.ToString
                    End If
                Next
            Catch
                Throw
            End Try
        End Function
#End Region

        ''' <summary>
        ''' strPKID, StrBrId and strSlNo are set by the screen actions from the current request and
        ''' read by later steps of the same call. StrBrId holds the branch in FnSetToDB and
        ''' FnCallFrmUIEvent but the product id in FnChkChildApproval.
        ''' </summary>
        Dim strerrmsg1, SelectedItems, StrChrgId, strapprove, strPKID, StrBrId, strSlNo As String

    End Class
End Namespace
