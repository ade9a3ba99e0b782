' Handles one data-entry screen on the server. Each entry point takes the screen's XML message and
' parses it into the entity collection ColnEntVar and the dataset dsRtn. It then acts on the
' operation tag read from that collection and, for the init, save, load, delete and event calls,
' returns a string array: slot 0 carries a status code and slot 1 the screen XML rebuilt by
' FuncSetXMLString with any appended messages. FnSetToDB writes, approves or rejects inside a
' transaction keyed by strUnqID. FnFetchFrmDB reads records, drafts or pending-authorization
' copies back into the screen, and FnDeleteFrmDB removes one. Fntask, FntaskMember and FnTaskGroup
' build the TBLOMTASK table of per-control flags that travels back inside the dataset.
Imports System.Xml
Imports System
Imports System.Data
Imports System.Data.SqlClient
Imports WELNONO.INTACCTS.BL
Imports WELNONO.INTACCTS.DAL
Imports WELNONOFRW.FRW
Imports TTDataAccess.FRW
Imports WELNONO.DAL_WELNONO
Imports WELNONO.WELNONOGEN
Imports WELNONOFRW.FRW.CBS_Config
Imports WELNONOFRW.FRW.TTDeveloper
Imports WELNONOFRW.FRW.TTXMLMessage
Namespace INTACCTS.OM
''' <summary>
''' All helpers and all per-request values are instance fields created with the object, and each
''' entry point overwrites the shared ones (ColnEntVar, dsRtn, strUnqID, StrRet, strLclRet and
''' others), so the fields describe only the latest call on an instance. Several fields hold
''' separate instances of the same helper type, such as objTDll, objTheDll and objTTDepr, or
''' objWELNONOGEN, objBSGen and objBSyGen, and the methods use them interchangeably.
''' </summary>
Public Class OM_DDCJLARegister


    Dim objBbkConfig As New WELNONOFRW.FRW.CBS_Config.CBS_Config
    Dim objBL As New WELNONO.INTACCTS.BL.BL_DDCJLARegister
    Dim objdraft As New WELNONOFRW.FRW.TTDraft.DAL_Draft
    Dim objDAL As New WELNONO.INTACCTS.DAL.DAL_DDCJLARegister
    Dim ObjWELNONO As New WELNONO.DAL_WELNONO.clsWELNONO
    Dim objTDll As New WELNONOFRW.FRW.TTDeveloper.StrManip
    Dim objTheDll As New WELNONOFRW.FRW.TTDeveloper.StrManip
    Dim objWELNONOGEN As New WELNONO.WELNONOGEN.clsWELNONOGEN
    Dim objXMLMsg As New WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage
#Region "NewDeclar"
    Dim objtxn As New TTDataAccess.FRW.TTDataAccess.DAComCon
    Dim objsys As New WELNONO.DAL_WELNONO.clsWELNONO
    Dim objseq As New WELNONOFRW.FRW.TTSeqCreator.DAComCon_SeqCreator
    Dim objuna As New WELNONOFRW.FRW.TTUnAuthorized.TTUnAuthorized
    Dim objBSGen As New WELNONO.WELNONOGEN.clsWELNONOGEN
    Dim objadd As New WELNONO.INTACCTS.DAL.DAL_LoanMasterEntry
    Dim objTTDepr As New WELNONOFRW.FRW.TTDeveloper.StrManip
    Dim objBSyGen As New WELNONO.WELNONOGEN.clsWELNONOGEN
    Dim objBConfg As New WELNONOFRW.FRW.CBS_Config.CBS_Config
    Dim strUsrID As String
    Dim strLogDtTime As String
    Dim objUnAuth As New WELNONOFRW.FRW.TTUnAuthorized.TTUnAuthorized
    ''' <summary>
    ''' Event values (evUsrId, evMnuId, evOprtnTag, evBrId and more) parsed from the request.
    ''' FuncGetXMLString refills it, FnRtnEntColValue and FnChngEntColValues read and change it, and
    ''' FuncSetXMLString writes it back into the reply, so a value changed here reaches the
    ''' response.
    ''' </summary>
    Dim ColnEntVar() As Collection
    ''' <summary>
    ''' _ScrXmlSchema is handed to every FuncGetXMLString call and to objBL, and it is assigned only
    ''' through the ScrXmlSchema property, so parsing uses whatever the caller set there beforehand.
    ''' </summary>
    Dim _ParentMnuId, _ScrXmlSchema As String
    Dim _ParentXML As String
    Dim strScrChangXML As String
    ''' <summary>
    ''' Screen dictionary that FnReadCaption uses to turn a table and field name into the caption
    ''' inserted into V002 validation messages.
    ''' </summary>
    Dim _ScrXmlCaption As String
    Dim _ParentScrId As String
#Region "NewDeclar"

    Dim strCrtdBy, StrMnuId As String
    ''' <summary>
    ''' dsRtn is the working screen dataset: entry points parse the request into it, change its rows
    ''' and serialise it back, and several load branches replace it wholesale with a dataset parsed
    ''' from stored XML.
    ''' </summary>
    Dim dsRtn, dsBy, ds, DsSel As New DataSet
    Dim strerrmsg1, SelectedItems As String
    Dim StrChrgId As String
    Dim strapprove As String
    Dim strPKID, StrBrId As String

    Dim dss, dsdraft, dsChrgTmp, dsnew, DsObj As New DataSet
    Dim DRW As DataRow
#End Region
#Region "ReDeclar"
    ''' <summary>
    ''' Shared result array returned by the MC, A and R save paths and by FnFetchFrmDB. Because it
    ''' is a field, a path that does not set slot 0 returns the value an earlier call left there.
    ''' </summary>
    Dim StrRet(2) As String
#End Region
    ''' <summary>
    ''' Drives FnSetToDB's Finally block: each call starts it at "-1", which commits, and only the
    ''' Catch block turns it to "0", which rolls back.
    ''' </summary>
    Dim strSlNo, strchecksum, StrCommitFld As String
    Dim stradd As String
    Dim dsAddRef As New DataSet
    Dim dsAdd As New DataSet
    Dim strCrtdDtTime As String
    Dim dsDesc As New DataSet

    Dim strerrmsg As String
    Dim strlang As String
    Dim strTblName As String
    Dim strOPRTN As String
    ''' <summary>
    ''' Key under which objtxn tracks one connection and its transaction. Every create, begin,
    ''' commit, rollback and close within a call must use the same value, built from user ID, menu
    ''' ID and event date-time.
    ''' </summary>
    Dim strUnqID As String
    Dim strScrMnVal As String
    Dim strMsgID As String
    Dim StrFldNm As String
    Dim StrtblNm As String
    Dim dradd As DataRow
    Dim mode As String
    Dim strconn As String
    Dim StrUnRet(2) As String
    Dim StrAddRet(2) As String
    Dim StrRetLcl(2) As String
    Dim strPrdId As String
    Dim StrDispFld As String
    Dim strSellerCode As String
    Dim strChargeID(2) As String
    Dim dssnew, dssupd, dsreturn As New DataSet
    Dim StrMsgParam As String
    Dim strscreenxml As String
    Dim StrOprBrId As String
    Dim strtxnflag As String
    Dim Ret(2), RetDesc(2) As String
    ''' <summary>
    ''' strLclRet holds the status and XML pair returned by DAL and pending-authorization calls.
    ''' Several methods return it directly after replacing slot 1 with the reply XML.
    ''' </summary>
    Dim strLclRet(2), strAppRet(2), StrSelChkLstItems() As String
    Dim strScrID As String
    Dim tranmode1, tranmode2 As Boolean
    Dim inti As Integer
    Dim IntVald As Integer
    Dim strScrMVal As String
    Dim stropbrid As String
    Dim strBusnOprt As String
#End Region


#Region "Function InitPage"

    ''' <summary>
    ''' Prepares the reply for opening the screen. It opens no connection and returns "-1" in slot 0
    ''' with the rebuilt XML in slot 1.
    ''' </summary>
    Public Function FnInitPage(ByVal strXml As String, Optional ByVal AllowOverride As Boolean = False) As String()
        Try

            Dim dsRtn1 As New DataSet
            Dim StrRet1(2) As String
            dsRtn1.DataSetName = "DETAIL"
            ' The request is parsed twice. The first parse, into the throwaway dsRtn1, only serves
            ' to cache the event fields; the second parse into dsRtn produces the reply.
            FnAssgnEvToStr(strXml, ColnEntVar, dsRtn1)
            objXMLMsg.FuncGetXMLString(strXml, ColnEntVar, dsRtn, strerrmsg, _ScrXmlSchema)
            ' Throws if the parsed dataset has no TBLCONTROL table or that table has no row. The
            ' operating branch written here comes from the request's evBrId.
            dsRtn.Tables("TBLCONTROL").Rows(0).Item("OprBrID") = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evBrId")
            StrRet1(0) = "-1"
            StrRet1(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg)
            Return StrRet1
        Catch ex As Exception
            Throw
        End Try
    End Function

#End Region
    Public Shadows Property ParentScrId() As String
        Get
            Return _ParentScrId
        End Get
        Set(ByVal value As String)
            _ParentScrId = value
        End Set

    End Property
    ''' <summary>
    ''' FnSetToDB overwrites _ParentMnuId with the request's evScrId before using it, so a value set
    ''' through this property does not survive into a save.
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
#Region "private function FnAssgnEvToStr"
    ''' <summary>
    ''' Parses strXML into ColnEntVar and the given dataset, then caches the event values the rest
    ''' of the class reads: connection string, menu, user, date-time, language, operation tag,
    ''' operating branch and screen ID. It returns nothing; its whole effect is through these
    ''' fields. FnFetchFrmDB, FnRtnListItem and FnCallFrmUIEvent rely on it for strconn and strUnqID
    ''' before they open a connection.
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
            ' The key is user, menu and date-time joined and then stripped of spaces. Example:
            ' "ab", "m 1" and "x y" give "abm 1x y", which becomes "abm1xy". FnSetToDB and
            ' FnDeleteFrmDB build the same join without removing spaces.
            strUnqID = strCrtdBy & StrMnuId & strCrtdDtTime
            strUnqID = Replace(strUnqID, " ", "")


        Catch ex As Exception
            Throw
        End Try
    End Function
#End Region

#Region " DB Related/Business validations "
#Region "Public Function SetToDB"
    ''' <summary>
    ''' Saves the screen according to the operation tag. NC or GC passes the whole dataset XML to
    ''' FuncCrd_sDDCJLARegister, MC passes it to FuncCrd_sUpdDDCJLARegister, A approves and R
    ''' rejects. Along the way the branches register or clear pending-authorization entries on the
    ''' same key, so those writes share the connection. MC, A and R return StrRet. NC, GC and any
    ''' other tag fall through to the common return of strLclRet.
    ''' </summary>
    Public Function FnSetToDB(ByVal strXml As String, ByVal AllowOverride As String) As String()
        Try
            Dim dsnew1, dssold, dsreturn1 As New DataSet
            Dim strupdate As String
            Dim strDADM_Fields, strDADM_Values As String
            Dim strUIDtls_Fields, strUIDtls_Values As String
            Dim strPartQuery, strPartQueryRT As String
            Dim strNewValue, strColName, strtblName1, strRunningFields1, strRunningValues1, strRunningFields, strRunningValues As String

            Dim key1, key2 As String
            Dim svalue1 As String
            Dim k As Integer
            Dim svalue2 As String
            Dim checked, childchecked As String

            Dim exptrowid, strirowid As String
            Dim ejrowid As String
            Dim StrRet1(2) As String
            Dim dsdesc As New DataSet
            Dim strSlNo, strDisplayFields, strBusDt, strUserId, strScrXml, strscreenxml, strUpdXml, strApprove As String
            checked = "0"
            StrCommitFld = "-1"
            Dim dsret, drw As DataRow
            ' Runs first so strconn and the event fields are cached. It parses into the class
            ' field ds; the next call parses the same XML again into dsRtn, which is what the
            ' branches work on.
            FnAssgnEvToStr(strXml, ColnEntVar, ds)
            objXMLMsg.FuncGetXMLString(strXml, ColnEntVar, dsRtn, strerrmsg, _ScrXmlSchema)
            Dim strSeqNo As String
            strScrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evScrId")
            strUsrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evUsrId")
            strOPRTN = objBSyGen.FnRtnEntColValue(ColnEntVar, "evOprtnTag")
            StrMnuId = objBSyGen.FnRtnEntColValue(ColnEntVar, "evMnuId")
            StrBrId = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBrId")
            strLogDtTime = objBSyGen.FnRtnEntColValue(ColnEntVar, "evDateTime")
            strlang = objBSyGen.FnRtnEntColValue(ColnEntVar, "evUsrBrwLang")
            StrOprBrId = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBrID")
            ' Rebuilt from the event values just read, without removing spaces. From here on this
            ' value keys the connection, the transaction and every pending-authorization call in
            ' this method.
            strUnqID = strUsrID & StrMnuId & strLogDtTime
            strconn = objBConfg.GetCnStr
            objtxn.FuncCreateConnection(strUnqID, strconn)
            ' SlNo from the first row of the first table is the record key. It becomes strScrMnVal
            ' for pending authorization, strSlNo for the DAL, and the display field. A missing row
            ' or column throws here, after the connection is opened, and Finally still closes it.
            strScrMnVal = dsRtn.Tables(0).Rows(0)("SlNo")

            strSlNo = dsRtn.Tables(0).Rows(0)("SlNo")

            strTblName = dsRtn.Tables(0).TableName
            StrDispFld = dsRtn.Tables(0).Rows(0)("SlNo")
            ' Taken from evScrId, so the parent-menu steps below run whenever the request carries
            ' a screen ID.
            _ParentMnuId = (objBSyGen.FnRtnEntColValue(ColnEntVar, "evScrId"))
            strDisplayFields = dsRtn.Tables(0).Rows(0)("SlNo")
            strBusDt = (objBSyGen.FnRtnEntColValue(ColnEntVar, "evBusnsDt"))
            strUserId = (objBSyGen.FnRtnEntColValue(ColnEntVar, "evUsrId"))
            objBL.ScrXmlSchema = _ScrXmlSchema
            tranmode1 = objtxn.FuncCreateConnection(strUnqID, strconn)

            ' NC and GC share one path. Here the transaction is begun at RepeatableRead before any
            ' write.
            If strOPRTN = "NC" Or strOPRTN = "GC" Then

                tranmode2 = objtxn.FuncBeginTransaction(strUnqID, TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.RepeatableRead)
                strScrXml = objTDll.FnDSToXML(dsRtn)

                ' If the parent menu has no pending-authorization entry for this SlNo and branch
                ' (the fetch returns "0"), the screen XML captured above is inserted as one; an
                ' existing entry is left as it is.
                If _ParentMnuId <> "" Then
                    Ret = objuna.FnFetchFrmUnAuth(strUnqID, _ParentMnuId, strScrMnVal, StrOprBrId)
                    If Ret(0) = "0" Then
                        Ret = objuna.FnInsertUnAuth(strUnqID, _ParentMnuId, strScrMnVal, StrOprBrId, StrDispFld, strUserId, strBusDt, strScrXml)
                    End If
                End If

                strscreenxml = "Y"

                ' A "-1" result appends the P006 message and keeps "-1". Any other result appends
                ' E001, sets "0" and rolls back. Either way control falls to the common return,
                ' and Finally then acts on StrCommitFld, which is still "-1".
                strLclRet = objDAL.FuncCrd_sDDCJLARegister(dsRtn.GetXml, strUnqID, strSlNo)
                If strLclRet(0) = "-1" Then
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P006", "Process", objTDll.FNReadResource("P006", strlang, "MSG"), "")
                    strLclRet(0) = "-1"
                Else
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "E001", "Error", objTDll.FNReadResource("E001", strlang, "MSG"), "")
                    strLclRet(0) = "0"
                    objtxn.FuncRollbackTransaction(strUnqID)
                End If
            ElseIf strOPRTN = "MC" Then
                ' The same screen XML is captured twice: strscreenxml for the
                ' pending-authorization copy and strUpdXml for the DAL update.
                strscreenxml = objTDll.FnDSToXML(dsRtn)
                strUpdXml = objTDll.FnDSToXML(dsRtn)

                If _ParentMnuId <> "" Then

                    ' Entries for this menu and SlNo are deleted before the inserts below, so the
                    ' stored copy is replaced rather than added beside the old one.
                    strLclRet = objuna.FnDelUnAuthRecs(strUnqID, StrMnuId, strScrMnVal, strlang)

                    ' Insert order: if the parent menu has no entry, one is inserted there, and
                    ' when that insert returns "-1" a second entry goes under this screen's own
                    ' menu. If the parent already has an entry, or there is no parent menu, only
                    ' the own-menu entry is inserted.
                    strLclRet = objUnAuth.FnFetchFrmUnAuth(strUnqID, _ParentMnuId, strScrMnVal, StrOprBrId)
                    If strLclRet(0) = "0" Then
                        strLclRet = objUnAuth.FnInsertUnAuth(strUnqID, _ParentMnuId, strScrMnVal, StrOprBrId, strDisplayFields, strUsrID, strBusDt, strscreenxml)
                        If strLclRet(0) = "-1" Then
                            strLclRet = objUnAuth.FnInsertUnAuth(strUnqID, StrMnuId, strScrMnVal, StrOprBrId, strDisplayFields, strUsrID, strBusDt, strscreenxml)
                            If Not strLclRet(0) = "-1" Then
                                strApprove = "0"
                            End If
                        Else
                            strApprove = "0"
                        End If
                    Else
                        strLclRet = objUnAuth.FnInsertUnAuth(strUnqID, StrMnuId, strScrMnVal, StrOprBrId, strDisplayFields, strUsrID, strBusDt, strscreenxml)
                        If Not strLclRet(0) = "-1" Then
                            strApprove = "0"
                        End If
                    End If
                Else
                    strLclRet = objUnAuth.FnInsertUnAuth(strUnqID, StrMnuId, strScrMnVal, StrOprBrId, strDisplayFields, strUsrID, strBusDt, strscreenxml)
                    If Not strLclRet(0) = "-1" Then
                        strApprove = "0"
                    End If
                End If


                ' Status maps the other way from the NC/GC path. A "-1" from the update gives slot
                ' 0 "0", appends E001 and rolls back; any other result gives "-1", appends P001
                ' and commits.
                strLclRet = objDAL.FuncCrd_sUpdDDCJLARegister(strUpdXml, strUnqID, strSlNo)
                If strLclRet(0) = "-1" Then
                    StrRet(0) = "0"
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "E001", "Error", objTDll.FNReadResource("E001", strlang, "MSG"), "")
                    objtxn.FuncRollbackTransaction(strUnqID)
                Else
                    StrRet(0) = "-1"
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P001", "Process", objTDll.FNReadResource("P001", strlang, "MSG"), "")
                    objtxn.FuncCommitTransaction(strUnqID)
                End If
                ' Returning here still runs Finally on the same key before the array reaches the
                ' caller.
                StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg)
                Return StrRet

            ElseIf strOPRTN = "A" Then

                strscreenxml = objTDll.FnDSToXML(dsRtn)
                ' This local hides the class field objUnAuth for the rest of the branch; both are
                ' separate instances of the same type.
                Dim objUnAuth As New WELNONOFRW.FRW.TTUnAuthorized.TTUnAuthorized
                Dim dsret1 As New DataSet
                Dim objSplCharStr As New WELNONOFRW.FRW.TTDeveloper.StrManip

                Dim sretmsgid As String
                Dim strAppRet() As String
                ' FnApprove returns a code. "1" lets ApproveDDCJL run with the screen XML; codes
                ' "2" to "5" each pick a message ID for the reply.
                strAppRet = objUnAuth.FnApprove(strUnqID, StrMnuId, strScrMnVal, StrOprBrId, strUsrID, strBusDt)

                If strAppRet(0) = "1" Then
                    strLclRet = objDAL.ApproveDDCJL(strUnqID, strScrMnVal, strscreenxml)
                    If strLclRet(0) = "-1" Then
                        StrRet(0) = "0"
                        strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "E001", "Error", objTDll.FNReadResource("E001", strlang, "MSG"), "")
                        objtxn.FuncRollbackTransaction(strUnqID)
                    Else
                        ' After a successful approval the pending-authorization entries for this
                        ' menu and SlNo are deleted before the commit, inside the same
                        ' transaction.
                        strLclRet = objUnAuth.FnDelUnAuthRecs(strUnqID, StrMnuId, strScrMnVal, strlang)
                        StrRet(0) = "-1"
                        strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P003", "Process", objTDll.FNReadResource("P003", strlang, "MSG"), "")
                        objtxn.FuncCommitTransaction(strUnqID)
                    End If
                Else
                    StrRet(0) = "0"
                    ' Example: FnApprove returning "4" leaves slot 0 at "0" and appends V040. A
                    ' code outside "1" to "5" sets no ID.
                    If strAppRet(0) = "2" Then
                        sretmsgid = "P014"
                    ElseIf strAppRet(0) = "3" Then
                        sretmsgid = "P007"
                    ElseIf strAppRet(0) = "4" Then
                        sretmsgid = "V040"
                    ElseIf strAppRet(0) = "5" Then
                        sretmsgid = "P008"
                    End If
                End If

                ' VB treats Nothing as equal to an empty string, so when no code matched,
                ' sretmsgid is still Nothing and nothing is appended.
                If sretmsgid <> "" Then
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, sretmsgid, "Process", objSplCharStr.FNReadResource(sretmsgid, strlang, "MSG"), "")
                End If
                StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg)
                Return StrRet

            ElseIf strOPRTN = "R" Then

                strscreenxml = objTDll.FnDSToXML(dsRtn)

                ' A "-1" from FnRejectDDCJL gives "0", appends E001 and rolls back. Any other
                ' result deletes the pending-authorization entries, then returns "-1" with P004
                ' and commits.
                strLclRet = objDAL.FnRejectDDCJL(strUnqID, strScrMnVal, strscreenxml)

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
            ' Reached by NC, GC and any unhandled tag. Slot 0 then holds the status set in the
            ' NC/GC branch, or whatever an earlier call left in the field when no branch ran.
            strLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg)
            Return strLclRet
        Catch ex As Exception
            ' Setting "0" makes Finally roll back instead of commit while the exception
            ' propagates.
            StrCommitFld = "0"
            Throw
        Finally
            ' This runs on every exit, early returns and rethrown exceptions included, and is the
            ' only place this method closes the connection. An exception rolls back.
            If StrCommitFld = "-1" Then
                objtxn.FuncCommitTransaction(strUnqID)
            Else
                objtxn.FuncRollbackTransaction(strUnqID)
            End If
            objtxn.FuncCloseConnection(strUnqID)
        End Try
    End Function
#End Region

#Region "Function FnChkChildApproval"
    ''' <summary>
    ''' Starts the accumulated message from the caller's strLclRet when its status is "0", using
    ''' that array's slot 1 as the text. It reads BrID, PrdID and AcctID from the first rows of
    ''' CUS_tCusMst and CUS_tShrAcctMst, so both tables need a row. It depends on ColnEntVar and
    ''' strlang from an earlier parse and returns nothing.
    ''' </summary>
    Public Function FnChkChildApproval(ByVal strUnqID As String, ByVal ds As DataSet, Byref strLclRet() As String) As String()
        Try
            Dim strMsgshow1, strmsg As String
            Dim i, intVald As Integer
            Dim dsMsg As DataSet
            Dim StrRet1(2) As String
            Dim strBusDt As String
            strBusDt = (objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evBusnsDt"))
            StrBrId = ds.Tables("CUS_tCusMst").Rows(0).Item("BrID")
            strPrdId = ds.Tables("CUS_tShrAcctMst").Rows(0).Item("PrdID")
            Dim strcode As String = ds.Tables("CUS_tShrAcctMst").Rows(0).Item("AcctID")
            Dim accresult As String
            If strLclRet(0) = "0" Then

                strerrmsg = strLclRet(1)
            End If
            dsMsg = New DataSet
            If StrRet1(0) = "0" Then ' Check any message(s) from child dll.

                dsMsg = objTDll.FnXMLToDS(StrRet1(1), "")

                intVald = dsMsg.Tables(0).Rows.Count - 1

                For i = 0 To intVald
                    strLclRet(0) = StrRet1(0)

                    strerrmsg1 = objTDll.FNReadResource(dsMsg.Tables(0).Rows(i)("ERRORNO"), strlang, "MSG")
                    strmsg = clsXMLMessage.FnAssgnMsgParam(dsMsg.Tables(0).Rows(i)("VALUE"), strerrmsg1)
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, dsMsg.Tables(0).Rows(i)("ERRORNO"), "ERROR", strmsg, "")

                    strLclRet(1) = strerrmsg
                Next

            End If
        Catch ex As Exception
            Throw

        End Try
    End Function
#End Region
#End Region

#Region " Fetch from DB "
#Region "Public Function FetchFrmDB"
    ''' <summary>
    ''' Loads data into the screen according to the operation tag. M and V read the saved record
    ''' into TBLCONTROL, N assigns a new serial number, G restores a draft, U restores a
    ''' pending-authorization copy, and H rebuilds customer tables from DsSel. Every branch except
    ''' M, which returns early, ends by setting the task name and returning StrRet with the reply
    ''' XML. No transaction is begun; the connection is only opened and, in Finally, closed.
    ''' </summary>
    Public Function FnFetchFrmDB(ByVal strXml As String, Optional ByVal AllowOverride As Boolean = False) As String()
        Try
            Dim dsret, dtChrgTmp As DataTable

            Dim StrChgRet(), StrRet1(), StrRet2(), StrRet3() As String

            Dim StrTblNme As String
            Dim strRoleID, strScrID, scridRole, strtmpXML As String
            Dim strmappingXML, xmlWhatifErrData, strErrData As String
            Dim strchecksum, strfile, strvld, strTaskList, strTaskListRet As String
            Dim strCons, strModRet As String

            FnAssgnEvToStr(strXml, ColnEntVar, ds)
            objXMLMsg.FuncGetXMLString(strXml, ColnEntVar, dsRtn, strerrmsg, _ScrXmlSchema)
            ' SlNo is read from both the first table and TBLCONTROL, so both must exist with a
            ' row. Which table comes first depends on the parsed schema.
            strSlNo = dsRtn.Tables(0).Rows(0)("SlNo")
            strScrMnVal = dsRtn.Tables(0).Rows(0)("SlNo")
            strBusnOprt = dsRtn.Tables("TBLCONTROL").Rows(0)("SlNo")
            strTblName = dsRtn.Tables(0).TableName
            StrDispFld = dsRtn.Tables("TBLCONTROL").Rows(0)("SlNo")

            ' Uses the strUnqID and strconn cached by FnAssgnEvToStr, so that call must come
            ' first.
            tranmode1 = objtxn.FuncCreateConnection(strUnqID, strconn)

            If strOPRTN = "M" Then
                objBL.ScrXmlSchema = _ScrXmlSchema

                ' FnWhterFrModifyDDCJL gates the read. Only "-1" lets the record be read back; any
                ' other value returns "0" with a validation message under ID V194, whose text is
                ' read from resource V038 in en-US.
                strModRet = objDAL.FnWhterFrModifyDDCJL(strUnqID, strSlNo)
                If strModRet = "-1" Then
                    ' The view result is an XML dataset with one table holding the record row.
                    ' DataSet lookup by name ignores case when only one table matches, so "table"
                    ' here finds it.
                    strLclRet = objDAL.FuncCrd_sViewDDCJLAREGISTER(strUnqID, strSlNo, strXml)
                    If strLclRet(0) = "-1" Then
                        Dim dsLclFetch As New DataSet
                        dsAdd = New DataSet
                        dsAdd = objTDll.FnXMLToDS(strLclRet(1), "")
                        Dim dr As DataRow
                        dr = dsRtn.Tables("TBLCONTROL").Rows(0)
                        ' Ten fields are copied one by one from the stored row into TBLCONTROL row
                        ' 0. A field added to the screen must be added here and in the V branch,
                        ' which copies the same list.
                        dsRtn.Tables("TBLCONTROL").Rows(0).Item("DtofRecpt") = dsAdd.Tables("table").Rows(0).Item("DtofRecpt")
                        dsRtn.Tables("TBLCONTROL").Rows(0).Item("BrId") = dsAdd.Tables("table").Rows(0).Item("BrId")
                        dsRtn.Tables("TBLCONTROL").Rows(0).Item("NameofDDC") = dsAdd.Tables("table").Rows(0).Item("NameofDDC")
                        dsRtn.Tables("TBLCONTROL").Rows(0).Item("DtofJoin") = dsAdd.Tables("table").Rows(0).Item("DtofJoin")
                        dsRtn.Tables("TBLCONTROL").Rows(0).Item("Prdid") = dsAdd.Tables("table").Rows(0).Item("Prdid")
                        dsRtn.Tables("TBLCONTROL").Rows(0).Item("LnAmtRequest") = dsAdd.Tables("table").Rows(0).Item("LnAmtRequest")
                        dsRtn.Tables("TBLCONTROL").Rows(0).Item("AmtRecBrch") = dsAdd.Tables("table").Rows(0).Item("AmtRecBrch")
                        dsRtn.Tables("TBLCONTROL").Rows(0).Item("AmtSanctn") = dsAdd.Tables("table").Rows(0).Item("AmtSanctn")
                        dsRtn.Tables("TBLCONTROL").Rows(0).Item("Dtofsanctn") = dsAdd.Tables("table").Rows(0).Item("Dtofsanctn")
                        dsRtn.Tables("TBLCONTROL").Rows(0).Item("Remarks") = dsAdd.Tables("table").Rows(0).Item("Remarks")
                    End If
                    ' Status mapping for M: a view result of "0" returns "1" with V017 appended.
                    ' Any other value returns "-1", including after a successful copy.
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
                ' Assigns a fresh serial number from the DDCJLASLNo sequence. FnGetAutoNum passes
                ' the class field StrBrId as the location, and this method does not set it, so it
                ' holds whatever an earlier call stored.
                dsRtn.Tables("TBLCONTROL").Rows(0).Item("SlNo") = FnGetAutoNum(strUnqID, "DDCJLASLNo")
                StrRet(0) = "-1"
            ElseIf strOPRTN = "G" Then
                ' The draft result is a table whose first cell is itself the saved screen XML, so
                ' it is parsed twice and the inner dataset replaces dsRtn. With no rows, dsRtn
                ' stays as parsed and slot 0 is not set here.
                strLclRet = objdraft.FnGetDraft(strUnqID, strPKID)
                dsdraft = objTDll.FnXMLToDS(strLclRet(1), "")
                If dsdraft.Tables(0).Rows.Count > 0 Then
                    dsdraft = objTDll.FnXMLToDS(dsdraft.Tables(0).Rows(0)(0), "")
                    dsRtn = dsdraft.Copy

                    ' After the key goes into HDU_PK_ID, the layout is rebuilt. ConstypeHdn
                    ' "Individual" gives "I" and anything else "O", and customer type picks the
                    ' member layout. Fntask gets mode "G", which is not read-only, so the
                    ' personal-detail controls come back editable.
                    dsRtn.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID") = strPKID
                    If dsRtn.Tables("TBLCONTROL").Rows(0).Item("ConstypeHdn") = "Individual" Then
                        strCons = "I"
                    Else
                        strCons = "O"
                    End If
                    If dsRtn.Tables("CUS_tCusMst").Rows(0).Item("CustomerType") = "Member" Then
                        FntaskMember(dsRtn, "Mem")
                    ElseIf dsRtn.Tables("CUS_tCusMst").Rows(0).Item("CustomerType") = "Non Member" Then
                        FntaskMember(dsRtn, "NonMem")
                    End If

                    Fntask(dsRtn, strOPRTN, strCons)
                    StrRet(0) = "-1"
                End If

            ElseIf strOPRTN = "U" Then
                Dim strReturnID As String
                ' Restores the copy stored for pending authorization under the key in
                ' TBLCONTROLDEF.HDU_PK_ID. As with drafts, the stored XML sits in the first cell
                ' of the returned table and is parsed a second time. A failed fetch appends V017
                ' and sets "0".
                strReturnID = dsRtn.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID")
                StrRet1 = objUnAuth.FnGETUnAuth(strUnqID, strReturnID)
                If StrRet1(0) = "-1" Then
                    dsRtn = objTTDepr.FnXMLToDS(StrRet1(1), "")

                    dsRtn = objTTDepr.FnXMLToDS(dsRtn.Tables(0).Rows(0)(0), "")
                    StrRet(0) = "-1"
                Else
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "V017", "PROCESS", objTTDepr.FNReadResource("V017", strlang, "MSG"), "")
                    StrRet(0) = "0"
                End If
            ElseIf strOPRTN = "H" Then
                ' Each customer table is removed from dsRtn before its copy from DsSel is added,
                ' because a DataSet cannot hold two tables of the same name and Copy keeps the
                ' name.
                If DsSel.Tables(0).TableName = "CUS_tCusMst" Then
                    Dim dsgrid As New DataSet
                    Dim StrChrgret As New DataSet

                    dsret = DsSel.Tables(0).Copy
                    dsRtn.Tables.Remove("CUS_tCusMst")
                    dsRtn.Tables.Add(dsret)
                    dsret = DsSel.Tables("CUS_tShrAcctMst").Copy
                    dsRtn.Tables.Remove("CUS_tShrAcctMst")
                    dsRtn.Tables.Add(dsret)

                    ' Dependent rows are optional. When present they are renamed ITEMDET and
                    ' stored as attribute-format XML in CUS_tGeneral.Detail_GrdXml.
                    ' CUS_tMemSubmittedId, by contrast, is read without a check and must be
                    ' present.
                    If DsSel.Tables.Contains("CUS_tDependentDetl") Then
                        dtChrgTmp = DsSel.Tables("CUS_tDependentDetl").Copy
                        dsgrid.Tables.Add(dtChrgTmp)
                        dsgrid.Tables(0).TableName = "ITEMDET"
                        dsRtn.Tables("CUS_tGeneral").Rows(0).Item("Detail_GrdXml") = objTDll.FnXMLInAttrFrmt(dsgrid)
                    End If
                    dss = New DataSet

                    dtChrgTmp = DsSel.Tables("CUS_tMemSubmittedId").Copy
                    dss.Tables.Add(dtChrgTmp)
                    dss.Tables(0).TableName = "ITEMDET"
                    dsRtn.Tables("CUS_tMemTypes").Rows(0).Item("Description_GrdXml") = objTDll.FnXMLInAttrFrmt(dss)

                    Dim rslt As New DataSet
                    If StrRet2(0) = "-1" Then
                        rslt = New DataSet
                        rslt = objTDll.FnXMLToDS(StrRet2(1), "")

                        dsRtn.Tables("TBLCONTROL").Rows(0).Item("ADDRESS") = objTDll.FnXMLInAttrFrmt(rslt)
                    End If

                    rslt = New DataSet
                    rslt = objTDll.FnXMLToDS(strLclRet(1), "")

                    If rslt.Tables(0).Rows(0).Item("ConstType") = "Individual" Then
                        strCons = "I"
                    Else
                        strCons = "O"
                    End If

                    ' For members the H tag is passed into FntaskMember, which turns it into
                    ' read-only member controls. Fntask maps "H" to read-only as well.
                    If dsRtn.Tables("CUS_tCusMst").Rows(0).Item("CustomerType") = "Member" Then

                        FntaskMember(dsRtn, "Mem", strOPRTN)
                    ElseIf dsRtn.Tables("CUS_tCusMst").Rows(0).Item("CustomerType") = "Non Member" Then
                        FntaskMember(dsRtn, "NonMem")
                    End If


                    Fntask(dsRtn, strOPRTN, strCons)
                    ObjWELNONO.FnReturnRecStatusEnt(strUnqID, strlang, StrMnuId, strScrMnVal, ColnEntVar, mode, StrOprBrId, "Y", "N")

                    Dim Lclds As New DataSet
                    If StrRetLcl(0) = "-1" Then
                        Lclds = objTDll.FnXMLToDS(StrRetLcl(1), "")
                        objWELNONOGEN.FnChngEntColValues(ColnEntVar, "evRecModifiedStatus", Lclds.Tables(0).Rows(0).Item("SendToEdit"))
                        objWELNONOGEN.FnChngEntColValues(ColnEntVar, "evModifiedBy", Lclds.Tables(0).Rows(0).Item("LstModBy"))
                        objWELNONOGEN.FnChngEntColValues(ColnEntVar, "evModifiedDate", Lclds.Tables(0).Rows(0).Item("LstModDt"))
                    End If
                    StrRet(0) = "-1"

                End If

            ElseIf strOPRTN = "V" Then
                Dim dsAcctView As New DataSet
                Dim Lclds, acctdsrett, acctdsacct, dsacctview1 As New DataSet
                Dim strCShrRetXML As String

                ' FnIDCheckDDCJL checks the SlNo first. "-1" reads the record back and copies the
                ' same ten fields as M, setting slot 0 to "-1" only when the view returned a row.
                ' Any other result appends P019 and returns "0".
                strCShrRetXML = objDAL.FnIDCheckDDCJL(strUnqID, strSlNo)

                If strCShrRetXML = "0" Then
                    strLclRet(0) = "0"
                End If

                If strCShrRetXML = "-1" Then
                    ' StrRet is replaced here by the DAL's own array. If the view fails, slot 0
                    ' keeps the DAL's status and slot 1 is overwritten below.
                    StrRet = objDAL.FuncCrd_sViewDDCJLAREGISTER(strUnqID, strSlNo, strXml)

                    If StrRet(0) = "-1" Then

                        Dim dsLclFetch1, dsLclFetch As New DataSet
                        acctdsacct = objTDll.FnXMLToDS(StrRet(1), "")
                        dsacctview1 = New DataSet
                        dsacctview1 = objTDll.FnXMLToDS(StrRet(1), "")
                        If acctdsacct.Tables.Contains("Table") Then
                            If acctdsacct.Tables("Table").Rows.Count > 0 Then

                                dsRtn.Tables("TBLCONTROL").Rows(0).Item("DtofRecpt") = dsacctview1.Tables("table").Rows(0).Item("DtofRecpt")
                                dsRtn.Tables("TBLCONTROL").Rows(0).Item("BrId") = dsacctview1.Tables("table").Rows(0).Item("BrId")
                                dsRtn.Tables("TBLCONTROL").Rows(0).Item("NameofDDC") = dsacctview1.Tables("table").Rows(0).Item("NameofDDC")
                                dsRtn.Tables("TBLCONTROL").Rows(0).Item("DtofJoin") = dsacctview1.Tables("table").Rows(0).Item("DtofJoin")
                                dsRtn.Tables("TBLCONTROL").Rows(0).Item("Prdid") = dsacctview1.Tables("table").Rows(0).Item("Prdid")
                                dsRtn.Tables("TBLCONTROL").Rows(0).Item("LnAmtRequest") = dsacctview1.Tables("table").Rows(0).Item("LnAmtRequest")
                                dsRtn.Tables("TBLCONTROL").Rows(0).Item("AmtRecBrch") = dsacctview1.Tables("table").Rows(0).Item("AmtRecBrch")
                                dsRtn.Tables("TBLCONTROL").Rows(0).Item("AmtSanctn") = dsacctview1.Tables("table").Rows(0).Item("AmtSanctn")
                                dsRtn.Tables("TBLCONTROL").Rows(0).Item("Dtofsanctn") = dsacctview1.Tables("table").Rows(0).Item("Dtofsanctn")
                                dsRtn.Tables("TBLCONTROL").Rows(0).Item("Remarks") = dsacctview1.Tables("table").Rows(0).Item("Remarks")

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

            ' Setting evTaskName before serialising puts ChkLstBoxLoad into the reply's event
            ' values for every branch that reaches this point.
            objWELNONOGEN.FnChngEntColValues(ColnEntVar, "evTaskName", "ChkLstBoxLoad")
            StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg)
            Return StrRet
        Catch ex As Exception
            Throw
        Finally

            ' Closes the connection on every exit, including M's early returns and rethrown
            ' exceptions.
            objtxn.FuncCloseConnection(strUnqID)
        End Try
    End Function
#End Region
#End Region

#Region " Delete frm DB"
    ''' <summary>
    ''' Deletes the record keyed by the first row's SlNo through FnDeleteDDCJL. A "-1" result gives
    ''' slot 0 "0", appends E001 and rolls back; any other result clears the pending-authorization
    ''' entries, appends P002 and commits. It does not call FnAssgnEvToStr, so it reads every event
    ''' value itself and builds its own key and connection string.
    ''' </summary>
    Public Function FnDeleteFrmDB(ByVal strXml As String, Optional ByVal AllowOverride As Boolean = False) As String()
        Try
            Dim StrRet(2) As String
            Dim strBusDt As String
            objXMLMsg.FuncGetXMLString(strXml, ColnEntVar, dsRtn, strerrmsg, _ScrXmlSchema)
            strScrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evScrId")
            strUsrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evUsrId")
            strOPRTN = objBSyGen.FnRtnEntColValue(ColnEntVar, "evOprtnTag")
            StrMnuId = objBSyGen.FnRtnEntColValue(ColnEntVar, "evMnuId")
            ' The business date here comes from evLogDt, whereas FnSetToDB and FnChkChildApproval
            ' read evBusnsDt.
            strBusDt = objBSyGen.FnRtnEntColValue(ColnEntVar, "evLogDt")
            strLogDtTime = objBSyGen.FnRtnEntColValue(ColnEntVar, "evDateTime")
            StrOprBrId = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBrID")

            strlang = objBSyGen.FnRtnEntColValue(ColnEntVar, "evUsrBrwLang")
            StrBrId = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBrId")
            strUnqID = strUsrID & StrMnuId & strLogDtTime
            strconn = objBConfg.GetCnStr
            objtxn.FuncCreateConnection(strUnqID, strconn)
            ' VB identifiers ignore case, so this local strscrmnval is the same variable as the
            ' strScrMnVal written below. The record key goes into the local, and the class field
            ' strScrMnVal keeps its old value; the same applies to strTblName.
            Dim strTblName, strscrmnval As String
            strTblName = "INT_tAcctMst"
            strScrMnVal = dsRtn.Tables(0).Rows(0)("SlNo")
            strSlNo = dsRtn.Tables(0).Rows(0)("SlNo")
            Dim ChrgFlds As String
            strLclRet = objDAL.FnDeleteDDCJL(strUnqID, strSlNo, ChrgFlds)

            If strLclRet(0) = "-1" Then
                StrRet(0) = "0"
                strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "E001", "Error", objTDll.FNReadResource("E001", strlang, "MSG"), "")
                objtxn.FuncRollbackTransaction(strUnqID)
            Else
                strLclRet = objuna.FnDelUnAuthRecs(strUnqID, StrMnuId, strScrMnVal, strlang)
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

#Region "List Load related function : FnPopulateList"
    Private Function FnAssignDescrFlds(ByVal ds As DataSet)
        Dim dsAcctDat As DataSet
        Dim StrRet() As String
        Try
            dsAcctDat = New DataSet
            If StrRet(0) = "-1" Then
                dsAcctDat = objTheDll.FnXMLToDS(StrRet(1), "")
                If Not ds.Tables("FAM_tMasterCreation").Columns.Contains("DBrID") Then
                    ds.Tables("FAM_tMasterCreation").Columns.Add("DBrID")
                    ds.Tables("FAM_tMasterCreation").Columns.Add("DSellerCode")
                End If

                ds.Tables("LON_tInstEnt").Rows(0).Item("DBrID") = dsAcctDat.Tables(0).Rows(0).Item("BrName")
                ds.Tables("LON_tInstEnt").Rows(0).Item("DSellerCode") = dsAcctDat.Tables(0).Rows(0).Item("SellerCode")
            End If
        Catch ex As Exception
            Throw
        End Try
    End Function
#End Region
    ''' <summary>
    ''' Returns the XML of a list lookup. FnAssgnEvToStr parses the request into the class field ds
    ''' and caches the key. The lookup named by strPurpose then runs with parameters passed as two
    ''' collections, names in objQryColl and values in objLclValColl. Only LCharge adds a parameter;
    ''' other purposes pass both collections empty.
    ''' </summary>
    Public Function FnRtnListItem(ByVal strPurpose As String, ByVal strxml As String) As String
        Dim objQryColl As New Collection
        Dim objLclValColl As New Collection

        Dim dsLst As New DataSet

        Try

            FnAssgnEvToStr(strxml, ColnEntVar, ds)


            objtxn.FuncCreateConnection(strUnqID, strconn)


            If strPurpose = "LCharge" Then

                ' The LCharge product ID is the first row's PrdID, or "Manual" when that value is
                ' DBNull or the table has no rows; with no rows, @P_PrdID is "Manual". If the
                ' column is absent, strPrdId keeps whatever an earlier call left in the field.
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


                ' Name and value go in at matching positions of the two collections, so any
                ' further parameter must be added to both in the same order.
                objQryColl.Add("@P_PrdID")
                objLclValColl.Add(strPrdId)


            End If
            ObjWELNONO.FuncInitComp()
            DsObj = ObjWELNONO.FnRtnListItem(strUnqID, strPurpose, objLclValColl, objQryColl)

            strxml = objTDll.FnDSToXML(DsObj)

            Return strxml


        Catch ex As Exception
            Throw

        Finally
            objtxn.FuncCloseConnection(strUnqID)
        End Try
    End Function

#Region "private Function Populate details "

#End Region

#Region "FncallFrmEvent"
    ''' <summary>
    ''' Reacts to a control event, keyed by control name. TXTConstCode, CBOCustomerType and TXTPrdID
    ''' rebuild the TBLOMTASK layout or append a V002 validation message naming the field. It
    ''' returns strLclRet with slot 1 replaced by the reply XML; slot 0 starts as "-1" and becomes
    ''' "0" only on a validation failure.
    ''' </summary>
    Public Function FnCallFrmUIEvent(ByVal xmlstr As String, ByVal ctrlname As String, ByVal Eventname As String, Optional ByVal AllowOverride As Boolean = False)

        Dim dsRtn1 As New DataSet
        Try


            Dim dsSHRDet, dsInt As DataSet
            Dim dtltitl, srvField, srvDBfield As String

            Dim StrRet1(2) As String

            Dim strAcctOpntDt, strIntPayAcctID, strPrdClas As String
            Dim strCons, strmsg As String
            Dim dradd As DataRow
            strLclRet(0) = "-1"    'before any process
            FnAssgnEvToStr(xmlstr, ColnEntVar, ds)
            objXMLMsg.FuncGetXMLString(xmlstr, ColnEntVar, dsRtn, strerrmsg, _ScrXmlSchema)
            ' BrID, PrdID and ConstCode come from the first rows of CUS_tCusMst and
            ' CUS_tShrAcctMst, so both tables need a row. A DBNull in BrID or PrdID throws when
            ' converted to String.
            StrBrId = dsRtn.Tables("CUS_tCusMst").Rows(0)("BrID")
            strPrdId = dsRtn.Tables("CUS_tShrAcctMst").Rows(0)("PrdID")
            Dim strConsName As Object

            strConsName = dsRtn.Tables("CUS_tCusMst").Rows(0)("ConstCode")

            tranmode1 = objtxn.FuncCreateConnection(strUnqID, strconn)


            ' Only for this control: constitution type "Individual" maps to "I" and anything else
            ' to "O". The raw type is kept in TBLCONTROL.ConstypeHdn so later events and the draft
            ' path can rebuild the layout from it.
            If strConsName <> "" And ctrlname = "TXTConstCode" Then

                If strLclRet(0) = "-1" Then

                    dsRtn1 = objTDll.FnXMLToDS(strLclRet(1), "")
                    If dsRtn1.Tables(0).Rows(0).Item("ConstType") = "Individual" Then
                        strCons = "I"
                    Else
                        strCons = "O"
                    End If

                    dsRtn.Tables("TBLCONTROL").Rows(0).Item("ConstypeHdn") = dsRtn1.Tables(0).Rows(0).Item("ConstType")
                    If dsRtn.Tables("CUS_tCusMst").Rows(0).Item("CustomerType") = "Member" Then

                        FntaskMember(dsRtn, "Mem")
                    ElseIf dsRtn.Tables("CUS_tCusMst").Rows(0).Item("CustomerType") = "Non Member" Then
                        FntaskMember(dsRtn, "NonMem")
                    End If


                    ' No mode is passed, so Fntask uses its editable layout: personal-detail
                    ' controls are enabled for "I" and hidden with their rows for "O".
                    Fntask(dsRtn, , strCons)
                Else
                    ' The caption of CUS_tCusMst.ConstCode from the screen dictionary is
                    ' substituted into resource V002 and appended, and slot 0 becomes "0".
                    StrtblNm = "CUS_tCusMst"
                    StrFldNm = "ConstCode"
                    StrMsgParam = clsXMLMessage.FnReadCaption(_ScrXmlCaption, StrtblNm, StrFldNm)
                    strerrmsg1 = objTDll.FNReadResource("V002", strlang, "MSG")
                    strmsg = clsXMLMessage.FnAssgnMsgParam(StrMsgParam, strerrmsg1)
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "V002", "VALIDATION", strmsg, "")
                    strLclRet(1) = strerrmsg
                    strLclRet(0) = "0"
                End If
            End If
            ' A customer-type change rebuilds the member layout, then applies the individual
            ' personal-detail layout whatever ConstypeHdn holds.
            If ctrlname = "CBOCustomerType" Then
                If dsRtn.Tables("CUS_tCusMst").Rows(0).Item("CustomerType") = "Member" Then
                    FntaskMember(dsRtn, "Mem")
                ElseIf dsRtn.Tables("CUS_tCusMst").Rows(0).Item("CustomerType") = "Non Member" Then
                    FntaskMember(dsRtn, "NonMem")
                End If
                Fntask(dsRtn, , "I")
            End If
            If strPrdId <> "" And ctrlname = "TXTPrdID" Then

                If strLclRet(0) = "-1" Then
                    Dim dsopr As New DataSet
                    If dsopr.Tables.Count > 0 Then

                        dsRtn.Tables("CUS_tShrAcctMst").Rows(0).Item("WhetherRepatriate") = dsopr.Tables(0).Rows(0).Item("HasRepatriate")
                        dsRtn.Tables("TBLCONTROL").Rows(0).Item("ShrType") = dsopr.Tables(0).Rows(0).Item("PrdShrtDesc")
                        If dsRtn.Tables("TBLCONTROL").Rows(0).Item("ConstypeHdn") = "Individual" Then
                            strCons = "I"
                        Else
                            strCons = "O"
                        End If


                        If dsRtn.Tables("CUS_tCusMst").Rows(0).Item("CustomerType") = "Member" Then

                            FntaskMember(dsRtn, "Mem")
                        ElseIf dsRtn.Tables("CUS_tCusMst").Rows(0).Item("CustomerType") = "Non Member" Then
                            FntaskMember(dsRtn, "NonMem")
                        End If
                        Fntask(dsRtn, , strCons)

                    End If

                    If strChargeID(0) = -1 Then
                        dsChrgTmp = objTDll.FnXMLToDS(strChargeID(1), "")

                        For inti = 0 To dsChrgTmp.Tables(0).Rows.Count - 1

                            If dsChrgTmp.Tables(0).Rows.Count - 1 = inti Or dsChrgTmp.Tables(0).Rows.Count = 1 Then
                                dradd = dsRtn.Tables("CUS_tAcctCharges").Rows(0)
                                dradd("ChargeId") = dradd("ChargeId") + dsChrgTmp.Tables(0).Rows(inti).Item("ChargeID")


                            Else
                                dradd = dsRtn.Tables("CUS_tAcctCharges").Rows(0)
                                dradd("ChargeId") = dradd("ChargeId") + (dsChrgTmp.Tables(0).Rows(inti).Item("ChargeID") + "|")

                            End If

                        Next
                    End If

                    strLclRet(0) = "-1"


                Else
                    ' Validation message for CUS_tShrAcctMst.PrdID, built the same way as for
                    ' ConstCode.
                    StrtblNm = "CUS_tShrAcctMst"
                    StrFldNm = "PrdID"
                    StrMsgParam = clsXMLMessage.FnReadCaption(_ScrXmlCaption, StrtblNm, StrFldNm)
                    strerrmsg1 = objTDll.FNReadResource("V002", strlang, "MSG")
                    strmsg = clsXMLMessage.FnAssgnMsgParam(StrMsgParam, strerrmsg1)
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "V002", "VALIDATION", strmsg, "")
                    strLclRet(1) = strerrmsg
                    strLclRet(0) = "0"
                End If


            End If


            ' Slot 1 is overwritten with the full reply XML. Message text stored there by a
            ' validation branch reaches the caller only through strerrmsg inside that XML.
            strLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg)
            Return strLclRet

        Catch ex As Exception
            Throw
        Finally
            objtxn.FuncCloseConnection(strUnqID)


        End Try
    End Function

#End Region

#Region "Public Function Fntask to handle hide,unhide,readonly and enable and disable of controls"
    ''' <summary>
    ''' Appends one TBLOMTASK row for each of seventeen personal-detail controls, the same list in
    ''' every case, with flags in the order enable, visible, read-only, row-hide, clear. Modes "U"
    ''' and "H" count as read-only, and "AM" first adds read-only rows for TXTConstCode and
    ''' TXTPrdID. The table is never created here. The method changes ds in place and returns
    ''' Nothing, so callers rely on the shared DataSet object.
    ''' </summary>
    Public Function Fntask(ByVal ds As DataSet, Optional ByVal strmode As String = "", Optional ByVal strCons As String = "I") As DataSet

        Try
            Dim prd As Boolean = False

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

                ' Editable and individual: enabled, visible and not read-only.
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
                    ' Editable and any other constitution: disabled, hidden and row hidden.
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
                    ' Read-only and individual: visible but disabled and read-only. Example:
                    ' Fntask(ds, "U", "I") stores "n", "y", "y", "n", "n" for each control.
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
                    ' Read-only and any other constitution: disabled, hidden, read-only and row
                    ' hidden.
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
#Region "Public Function FntaskMember to handle hide,unhide,readonly and enable and disable of controls"
    ''' <summary>
    ''' Resets TBLOMTASK and fills it with the account and member controls. "Mem" shows them,
    ''' "NonMem" hides them with their rows, and any other type leaves the table reset with no
    ''' control rows. Modes "U" and "H" make member controls disabled. Because it rebuilds the
    ''' table, it must run before Fntask, whose rows are appended after these.
    ''' </summary>
    Public Function FntaskMember(ByVal ds As DataSet, Optional ByVal strCusType As String = "", Optional ByVal strmode As String = "") As DataSet
        Try
            Dim prd As Boolean = False
            Dim ColGp As DataColumnCollection
            Dim Drw As DataRow
            ' Tables.Remove by name throws ArgumentException when no table of that name exists, so
            ' the incoming dataset must already carry TBLOMTASK.
            ds.Tables.Remove("TBLOMTASK")
            ds.Tables.Add("TBLOMTASK")
            ' A blank row is added before the columns exist and stays as row 0 with every column
            ' DBNull. FnTaskGroup with IsNewDataRow True always appends, so control rows start at
            ' index 1; "NonMem" gives 12 rows, 11 of them for controls.
            Drw = ds.Tables("TBLOMTASK").NewRow()
            ds.Tables("TBLOMTASK").Rows.Add(Drw)
            ColGp = ds.Tables("TBLOMTASK").Columns
            With ColGp
                .Add("CTLID", Type.GetType("System.String"))
                .Add("ENABLE", Type.GetType("System.String"))
                .Add("VISIBLE", Type.GetType("System.String"))
                .Add("READONLY", Type.GetType("System.String"))
                .Add("ROWHIDE", Type.GetType("System.String"))
                .Add("CLEARCTL", Type.GetType("System.String"))
                .Add("FOCUSTOCTRL", Type.GetType("System.String"))
            End With
            Dim strMemIDMode As String = ""
            If strCusType = "Mem" Then
                strMemIDMode = "ShowMemDet"
            ElseIf strCusType = "NonMem" Then
                strMemIDMode = "HideMemDet"
            Else
                strMemIDMode = ""
            End If
            If strmode = "U" Then
                strmode = "ReadOnly"
            End If

            If strmode = "H" Then
                strmode = "ReadOnly"
            End If

            If strMemIDMode = "ShowMemDet" Then
                If strmode = "ReadOnly" Then
                    FnTaskGroup(ds, "TXTAltID", "n", "y", "n", "n", "n", Nothing, True)
                    FnTaskGroup(ds, "TXTPrdID", "n", "y", "n", "n", "n", Nothing, True)
                    FnTaskGroup(ds, "LBLAcctID", "n", "y", "y", "n", "n", Nothing, True)
                    FnTaskGroup(ds, "CBOWhetherRepatriate", "n", "y", "y", "n", "n", Nothing, True)
                    FnTaskGroup(ds, "CBOAcctCyID", "n", "y", "n", "n", "n", Nothing, True)
                    FnTaskGroup(ds, "CKLChargeId", "n", "y", "n", "n", "n", Nothing, True)

                    ' Reading WhetherRepatriate needs a row in CUS_tShrAcctMst. "Yes" shows the
                    ' six repatriation controls, here disabled; any other value hides their rows.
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

                    ' Editable member: the same repatriation split, with the controls enabled.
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
            ElseIf strMemIDMode = "HideMemDet" Then
                ' Non-members: eleven controls, all hidden with their rows, whatever the mode.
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
#Region "Property : ScrXmlSchema"
    Public Property ScrXmlSchema() As String
        Get
            Return _ScrXmlSchema
        End Get
        Set(ByVal value As String)
            _ScrXmlSchema = value
        End Set
    End Property
#End Region
#Region "Property: ScrXmlCaption"
    ''' <summary>
    ''' Read by FnReadCaption when FnCallFrmUIEvent builds V002 messages.
    ''' </summary>
    Public Property ScrXmlCaption() As String 'Get Screen dictionary
        Get
            Return _ScrXmlCaption
        End Get
        Set(ByVal value As String)
            _ScrXmlCaption = value
        End Set
    End Property
#End Region
#Region "Function : FnSeqNoGen(....)"
    ''' <summary>
    ''' Returns the next value of the sequence named by Purpose. An empty current value triggers
    ''' InitializeSeqProperties with fixed settings, and the first value is then read with strPrefx
    ''' and strSuffx. Otherwise the next value is read for strlocation, and prefix and suffix are
    ''' not passed. Both paths return the Value column of the first row of the returned XML, which
    ''' throws if that XML holds no row.
    ''' </summary>
    Public Function FnSeqNoGen(ByVal strUnqID As String, ByVal Purpose As String, ByVal strlocation As String, Optional ByVal strPrefx As String = "", Optional ByVal strSuffx As String = "") As String
        Try
            With objseq
                Dim dr As DataRow, strval, strsll As String
                strval = .GetCurrentValue(strUnqID, Purpose, "")
                If strval = "" Then
                    .InitializeSeqProperties(strUnqID, Purpose, 1, 1, "", "", 1, "", "", "", "", 0)
                    strsll = .GetNextValue(strUnqID, Purpose, strPrefx, strSuffx, "")
                    Dim dsno As DataSet = objTDll.FnXMLToDS(strsll, "")
                    dr = dsno.Tables(0).Rows(0)

                    Return dr.Item("Value")


                Else
                    strsll = .GetNextValue(strUnqID, Purpose, strlocation)
                    Dim dsno As DataSet = objTDll.FnXMLToDS(strsll, "")
                    dr = dsno.Tables(0).Rows(0)

                    Return dr.Item("Value")

                End If

            End With


        Catch ex As Exception
            Throw
        Finally


        End Try

    End Function
#End Region
#Region "FnTaskGroup(...)"
    ''' <summary>
    ''' Writes one control's flags into TBLOMTASK. Without IsNewDataRow it overwrites the last row;
    ''' with it, a row is appended and written. Example: with 3 rows, False writes row 2 and True
    ''' appends and writes row 3. An empty table with IsNewDataRow False gives index -1 and throws.
    ''' All seven columns of the target row are set every time.
    ''' </summary>
    Public Function FnTaskGroup(ByRef dsTask As DataSet, ByVal CtlID As String, Optional ByVal yRnEnable As Char = Nothing, Optional ByVal yRnVisible As Char = Nothing, Optional ByVal yRnReadOnly As Char = Nothing, Optional ByVal yRnRowHide As Char = Nothing, Optional ByVal yRnClearCtl As Char = Nothing, Optional ByVal FocusToCtlID As String = Nothing, Optional ByVal IsNewDataRow As Boolean = False)
        Try
            Dim iRowCnt As Integer
            iRowCnt = dsTask.Tables("TBLOMTASK").Rows.Count - 1
            Dim Drw As DataRow
            If IsNewDataRow = True Then
                iRowCnt = iRowCnt + 1
                ' iRowCnt equals the row count at this point, so the condition always holds and a
                ' row is always appended.
                If dsTask.Tables("TBLOMTASK").Rows.Count <= iRowCnt Then
                    Drw = dsTask.Tables("TBLOMTASK").NewRow()
                    dsTask.Tables("TBLOMTASK").Rows.Add(Drw)
                End If
            End If
            dsTask.Tables("TBLOMTASK").Rows(iRowCnt).Item("CTLID") = CtlID
            ' An omitted Char parameter holds Chr(0), which equals Nothing, so an omitted flag is
            ' stored as "" while "y" or "n" is stored as given.
            If Not yRnEnable = Nothing Then
                dsTask.Tables("TBLOMTASK").Rows(iRowCnt).Item("ENABLE") = yRnEnable
            Else
                dsTask.Tables("TBLOMTASK").Rows(iRowCnt).Item("ENABLE") = ""
            End If
            If Not yRnVisible = Nothing Then
                dsTask.Tables("TBLOMTASK").Rows(iRowCnt).Item("VISIBLE") = yRnVisible
            Else
                dsTask.Tables("TBLOMTASK").Rows(iRowCnt).Item("VISIBLE") = ""
            End If
            If Not yRnReadOnly = Nothing Then
                dsTask.Tables("TBLOMTASK").Rows(iRowCnt).Item("READONLY") = yRnReadOnly
            Else
                dsTask.Tables("TBLOMTASK").Rows(iRowCnt).Item("READONLY") = ""
            End If
            If Not yRnRowHide = Nothing Then
                dsTask.Tables("TBLOMTASK").Rows(iRowCnt).Item("ROWHIDE") = yRnRowHide
            Else
                dsTask.Tables("TBLOMTASK").Rows(iRowCnt).Item("ROWHIDE") = ""
            End If
            If Not yRnClearCtl = Nothing Then
                dsTask.Tables("TBLOMTASK").Rows(iRowCnt).Item("CLEARCTL") = yRnClearCtl
            Else
                dsTask.Tables("TBLOMTASK").Rows(iRowCnt).Item("CLEARCTL") = ""
            End If
            ' A String compared with Nothing is also equal when it is "", so an empty focus target
            ' and an omitted one both store "".
            If Not FocusToCtlID = Nothing Then
                dsTask.Tables("TBLOMTASK").Rows(iRowCnt).Item("FOCUSTOCTRL") = FocusToCtlID
            Else
                dsTask.Tables("TBLOMTASK").Rows(iRowCnt).Item("FOCUSTOCTRL") = ""
            End If
        Catch ex As Exception
            Throw
        End Try
    End Function
#End Region
#Region "private function set auto num "
    ''' <summary>
    ''' Reads the next value for strPurpose at strBrID and hands it to SetNextValue. If that reply's
    ''' Changed column is not "0", the value it returns replaces the one read. Example: next value
    ''' "17" with Changed "0" returns "17"; Changed "1" with Value "18" returns "18". With no table
    ''' or row in the first reply, the function ends without Return and yields Nothing.
    ''' </summary>
    Private Function FnSetAutoNum(ByVal strUnqID As String, ByVal strPurpose As String, ByVal strBrID As String)
        Dim dsAutoNum, dsSetVal As New DataSet
        Dim strValue, strCurVal As String

        Try
            With objseq
                dsAutoNum = objTDll.FnXMLToDS(.GetNextValue(strUnqID, strPurpose, strBrID), "")
                If dsAutoNum.Tables.Count > 0 Then
                    If dsAutoNum.Tables(0).Rows.Count > 0 Then
                        strCurVal = dsAutoNum.Tables(0).Rows(0)("Value")
                        dsSetVal = objTDll.FnXMLToDS(.SetNextValue(strUnqID, strCurVal, strPurpose, "", strBrID), "")
                        If dsSetVal.Tables(0).Rows(0)("Changed") <> "0" Then
                            strCurVal = dsSetVal.Tables(0).Rows(0)("Value")
                        End If
                        Return strCurVal
                    End If
                End If

            End With
        Catch ex As Exception
            Throw
        Finally


        End Try

    End Function
    ''' <summary>
    ''' Returns the next sequence value for strPurpose at the branch in the class field StrBrId,
    ''' without FnSetAutoNum's SetNextValue step. With no row it yields Nothing; with no table,
    ''' Tables(0) throws.
    ''' </summary>
    Private Function FnGetAutoNum(ByVal strUnqID As String, ByVal strPurpose As String)
        Dim dsAutoNum, dsSetVal As New DataSet

        Dim strCurVal As String

        Try
            With objseq
                dsAutoNum = objTDll.FnXMLToDS(.GetNextValue(strUnqID, strPurpose, StrBrId), "")
                If dsAutoNum.Tables(0).Rows.Count > 0 Then
                    strCurVal = dsAutoNum.Tables(0).Rows(0)("Value")

                    Return strCurVal
                End If

            End With
        Catch ex As Exception
            Throw
        Finally


        End Try

    End Function
#End Region
#Region " Function FnAssignAddsToDS"
    ''' <summary>
    ''' Adds record-status columns to the ITEMDET table of an address XML and returns it as
    ''' attribute-format XML. NC/GC and A ask FnChkApprv about the menu: "0" stamps the rows
    ''' approved by "Auto" on AccessdDt. Otherwise NC/GC mark them unapproved and sent to edit,
    ''' while A marks them approved without approver fields. MC sets only modifier and date, and
    ''' CRTDBY and CRTDDT are set for every operation. Empty values add the column but leave it
    ''' DBNull, because FnAssignToDS skips them.
    ''' </summary>
    Private Function FnAssignAddsToDS(ByVal Purp As String, ByVal KeyFldID As String, ByVal SubID As String, ByVal strAddsXml As String, ByVal AccessdDt As String, ByVal AccessdBy As String, ByVal Oprtn As String) As String
        Dim dsAdress As New DataSet
        Dim intCntr As Integer
        Dim strAddsTmp As String
        Try
            'After getting Address XML 
            'change Acct level fields to ITEMS level.
            dsAdress = objTDll.FnXMLToDS(strAddsXml, "")
            Dim StrRet1(2) As String
            Dim dt As New DataTable
            If Oprtn = "NC" Or Oprtn = "GC" Then
                StrRet1 = objuna.FnChkApprv(strUnqID, StrMnuId)
                If StrRet1(0) = "0" Then
                    FnAssignToDS(dsAdress, "LSTAPPRVDBY", "Auto", "ITEMDET")
                    FnAssignToDS(dsAdress, "LSTAPPRVDDT", AccessdDt, "ITEMDET")
                    FnAssignToDS(dsAdress, "APPROVE", "Y", "ITEMDET")
                    FnAssignToDS(dsAdress, "REJECT", "N", "ITEMDET")
                    FnAssignToDS(dsAdress, "SENDTOEDIT", "N", "ITEMDET")

                Else
                    FnAssignToDS(dsAdress, "LSTAPPRVDBY", "", "ITEMDET")
                    FnAssignToDS(dsAdress, "LSTAPPRVDDT", "", "ITEMDET")
                    FnAssignToDS(dsAdress, "APPROVE", "N", "ITEMDET")
                    FnAssignToDS(dsAdress, "REJECT", "", "ITEMDET")
                    FnAssignToDS(dsAdress, "SENDTOEDIT", "Y", "ITEMDET")
                End If
                FnAssignToDS(dsAdress, "PURPOSE", Purp, "ITEMDET")
                FnAssignToDS(dsAdress, "ID", KeyFldID, "ITEMDET")
                FnAssignToDS(dsAdress, "SUBID", SubID, "ITEMDET")

            ElseIf Oprtn = "MC" Then
                FnAssignToDS(dsAdress, "LSTMODBY", AccessdBy, "ITEMDET")
                FnAssignToDS(dsAdress, "LSTMODDT", AccessdDt, "ITEMDET")

            ElseIf Oprtn = "A" Then
                StrRet1 = objuna.FnChkApprv(strUnqID, StrMnuId)
                If StrRet1(0) = "0" Then
                    FnAssignToDS(dsAdress, "LSTAPPRVDBY", "Auto", "ITEMDET")
                    FnAssignToDS(dsAdress, "LSTAPPRVDDT", AccessdDt, "ITEMDET")
                    FnAssignToDS(dsAdress, "APPROVE", "Y", "ITEMDET")
                    FnAssignToDS(dsAdress, "REJECT", "N", "ITEMDET")
                    FnAssignToDS(dsAdress, "SENDTOEDIT", "N", "ITEMDET")
                Else
                    FnAssignToDS(dsAdress, "APPROVE", "Y", "ITEMDET")
                    FnAssignToDS(dsAdress, "REJECT", "N", "ITEMDET")
                    FnAssignToDS(dsAdress, "SENDTOEDIT", "N", "ITEMDET")
                End If
                FnAssignToDS(dsAdress, "PURPOSE", Purp, "ITEMDET")
                FnAssignToDS(dsAdress, "ID", KeyFldID, "ITEMDET")
                FnAssignToDS(dsAdress, "SUBID", SubID, "ITEMDET")
            End If
            FnAssignToDS(dsAdress, "CRTDBY", AccessdBy, "ITEMDET")
            FnAssignToDS(dsAdress, "CRTDDT", AccessdDt, "ITEMDET")
            strAddsTmp = objTDll.FnXMLInAttrFrmt(dsAdress)
            Return strAddsTmp
        Catch ex As Exception
            Throw
        End Try
    End Function
#End Region
#Region "private function FnAssignToDS(...)"
    ''' <summary>
    ''' When ItmName is not yet a column, it is added as a string column and every row gets ItmVal;
    ''' an empty ItmVal adds the column but writes nothing. TblNumber is a String, so it selects the
    ''' table by name: the default "0" looks for a table named "0", not the first table.
    ''' </summary>
    Private Function FnAssignToDS(ByRef DSet As DataSet, ByVal ItmName As String, ByVal ItmVal As String, Optional ByVal TblNumber As String = "0")
        Try
            Dim intGrid As Integer

            If DSet.Tables(TblNumber).Columns.Contains(ItmName) = False Then
                DSet.Tables(TblNumber).Columns.Add(ItmName, Type.GetType("System.String"))
                For intGrid = 0 To DSet.Tables(TblNumber).Rows.Count - 1

                    If Not ItmVal = "" Then
                        DSet.Tables(TblNumber).Rows(intGrid).Item(ItmName) = ItmVal.ToString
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
#End Region
#Region "private function FnAssignToDSAdd(...)"
    ''' <summary>
    ''' Adds a string column to the first table and sets it on row 0. Columns.Add throws
    ''' DuplicateNameException if the column already exists, and a table with no rows throws at the
    ''' assignment.
    ''' </summary>
    Private Function FnAssignToDSAdd(ByRef DSet As DataSet, ByVal ItmName As String, ByVal ItmVal As String)
        Try
            DSet.Tables(0).Columns.Add(ItmName, Type.GetType("System.String"))

            DSet.Tables(0).Rows(0).Item(ItmName) = ItmVal.ToString

        Catch ex As Exception
            Throw
        End Try
    End Function
#End Region
#Region "private function FnAssignToDSApp(...)"
    ''' <summary>
    ''' Writes strItmVal to every row whether or not the column already existed. The column list is
    ''' scanned for an exact name match and the column is added only when absent; an empty strItmVal
    ''' leaves existing values untouched. StrTblNum selects the table by name, as in FnAssignToDS.
    ''' </summary>
    Private Function FnAssignToDSApp(ByRef DSet As DataSet, ByVal strItmName As String, ByVal strItmVal As String, Optional ByVal StrTblNum As String = "0")
        Dim blnTest As Boolean = False
        Try
            Dim intGrid As Integer
            For intGrid = 0 To DSet.Tables(StrTblNum).Columns.Count - 1
                If DSet.Tables(StrTblNum).Columns(intGrid).ColumnName = strItmName Then
                    blnTest = True
                    Exit For
                End If
            Next
            If blnTest = False Then
                DSet.Tables(StrTblNum).Columns.Add(strItmName, Type.GetType("System.String"))
            End If
            For intGrid = 0 To DSet.Tables(StrTblNum).Rows.Count - 1
                If Not strItmVal = "" Then
                    DSet.Tables(StrTblNum).Rows(intGrid).Item(strItmName) = strItmVal.ToString
                End If
            Next


        Catch ex As Exception
            Throw
        End Try
    End Function
#End Region

End Class
End Namespace
