' Serves a rephasing register screen on the server. Each entry point takes the screen XML, unpacks
' it into the shared dataset dsRtn and the entity collection ColnEntVar, and branches on the
' operation tag evOprtnTag. It returns a string array with a status code in element 0 and, in
' element 1, the rebuilt screen XML with any appended messages. Database methods open a connection
' through objtxn, keyed by user, menu and date-time, and close it in Finally. Fntask and
' FntaskMember fill TBLOMTASK with per-control display flags through FnTaskGroup. Most working
' values are class fields, so leftovers from one call stay visible to the next call on the same
' instance.
Imports WELNONO.DAL_INTACCTS
Imports WELNONOFRW.FRW.TTDraft
Imports WELNONO.INTACCTS.BL
Imports WELNONOFRW.FRW.CBS_Config
Imports WELNONOFRW.FRW.TTUnAuthorized
Imports WELNONOFRW.FRW.TTDeveloper
Imports WELNONO.WELNONOGEN
Imports WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage
Imports TTDataAccess.FRW.TTDataAccess
Imports WELNONOFRW.FRW.TTSeqCreator

Namespace OM_INTACCTS
''' <summary>
''' Keeps per-request state in fields. ColnEntVar, dsRtn, strerrmsg, strUnqID and the result arrays
''' StrRet and strLclRet hold whatever the entry point that last ran on this instance left in them.
''' </summary>
Public Class OM_RephaseReg


#Region "declaration"

    ''' <summary>
    ''' objBbkConfig and objBConfg are two configuration instances, and both supply the connection
    ''' string through GetCnStr. FnAssgnEvToStr uses the first; the database entry points use the
    ''' second.
    ''' </summary>
    Dim objBbkConfig As New CBS_Config
    ''' <summary>
    ''' Business-layer helper. Its ScrXmlSchema is copied from _ScrXmlSchema before the key
    ''' validation and existence checks in FnFetchFrmDB.
    ''' </summary>
    Dim objBL As New BL_RephaseReg
    Dim objdraft As New DAL_Draft
    ''' <summary>
    ''' objDAL and objadd are two instances of the same data-access class. objDAL runs the insert,
    ''' modify, modify check, modify view, approve, reject and delete calls. objadd runs only the
    ''' plain view call in the V branch of FnFetchFrmDB.
    ''' </summary>
    Dim objDAL As New WELNONO.DAL_INTACCTS.DAL_RephaseReg
    Dim ObjWELNONO As New WELNONO.DAL_WELNONO.clsWELNONO
    ''' <summary>
    ''' objTDll, objTheDll and objTTDepr are separate StrManip objects that all do the same kind of
    ''' work here: converting between XML and datasets, and reading message texts by resource id and
    ''' language.
    ''' </summary>
    Dim objTDll As New StrManip
    Dim objTheDll As New StrManip
    ''' <summary>
    ''' objWELNONOGEN, objBSGen and objBSyGen are three instances of the same general helper.
    ''' FnRtnEntColValue on any of them reads one named value, such as evUsrId or evBusnsDt, out of
    ''' ColnEntVar.
    ''' </summary>
    Dim objWELNONOGEN As New clsWELNONOGEN
    Dim objXMLMsg As New WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage
    ''' <summary>
    ''' Connection and transaction manager. Every open, commit, rollback and close goes through it
    ''' under a string key, so the key a method opens with must be the key it commits, rolls back
    ''' and closes with.
    ''' </summary>
    Dim objtxn As New DAComCon
    Dim objsys As New DAL_WELNONO.clsWELNONO
    ''' <summary>
    ''' Sequence generator used by FnSeqNoGen, FnSetAutoNum and FnGetAutoNum.
    ''' </summary>
    Dim objseq As New WELNONOFRW.FRW.TTSeqCreator.DAComCon_SeqCreator
    ''' <summary>
    ''' objuna and objUnAuth are two instances of the unauthorized-record helper. The NC/GC, reject
    ''' and U paths use objuna, the MC path uses objUnAuth, and the approval path creates its own
    ''' local instance.
    ''' </summary>
    Dim objuna As New WELNONOFRW.FRW.TTUnAuthorized.TTUnAuthorized
    Dim objBSGen As New clsWELNONOGEN
    Dim objadd As New DAL_RephaseReg
    Dim objTTDepr As New WELNONOFRW.FRW.TTDeveloper.StrManip
    Dim objBSyGen As New clsWELNONOGEN
    Dim objBConfg As New CBS_Config
    Dim objUnAuth As New TTUnAuthorized

    ''' <summary>
    ''' Shared datasets. dsRtn carries the parsed screen, and every entry point that replies
    ''' serializes it back into element 1 of its result.
    ''' </summary>
    Dim dsRtn As New DataSet, dsBy As New DataSet, ds As New DataSet, DsSel As New DataSet, dss As New DataSet, dsdraft As New DataSet, dsChrgTmp As New DataSet
    Dim dsnew As New DataSet, DsObj As New DataSet, dsAddRef As New DataSet, dsAdd As New DataSet, dsDesc As New DataSet
    Dim dssnew As New DataSet, dssupd As New DataSet, dsreturn As New DataSet
    Dim DRW As DataRow, dradd As DataRow
    ''' <summary>
    ''' Each array declared with (2) has indices 0 to 2. By convention here, element 0 is a status
    ''' and element 1 an XML payload or message text. StrRet, strLclRet and StrRetLcl are fields,
    ''' not locals, so any element a method does not set still holds what an earlier call left.
    ''' </summary>
    Dim _ScrXmlSchema, StrRet(2), StrUnRet(2), StrAddRet(2) As String, _ScrXmlCaption As String, _ParentMnuId As String, StrRetLcl(2), _ParentScrId As String, _
    _ParentXML, strChargeID(2), strCrtdBy, StrMnuId, strerrmsg1, SelectedItems, StrChrgId, strapprove, Ret(2), RetDesc(2), strLclRet(2), strAppRet(2), strPKID As String
    Dim strScrChangXML, StrBrId, strSlNo, strchecksum, StrCommitFld, stradd As String, strCrtdDtTime, strerrmsg, strlang, strTblName, strOPRTN, strUnqID As String
    ''' <summary>
    ''' ColnEntVar is the entity collection filled from the request XML and read through
    ''' FnRtnEntColValue. strerrmsg accumulates messages through FuncAppendMessage until
    ''' FuncSetXMLString folds them into the reply.
    ''' </summary>
    Dim strScrMnVal, strMsgID, StrFldNm, StrtblNm, mode As String, ColnEntVar() As Collection, strconn, strPrdId, StrDispFld As String
    Dim StrSelChkLstItems() As String, strSellerCode, StrMsgParam, strscreenxml, StrOprBrId, strtxnflag, strScrID As String
    ''' <summary>
    ''' tranmode1 receives what FuncCreateConnection returns in FnFetchFrmDB and FnCallFrmUIEvent.
    ''' </summary>
    Dim tranmode1, tranmode2 As Boolean
    Dim XMLSchema, strScrMVal As String
    ''' <summary>
    ''' inti is a field. It is the loop counter of the charge loop in FnCallFrmUIEvent, and it is
    ''' also the row index FnAssignToDS writes to when the column already exists.
    ''' </summary>
    Dim inti, IntVald As Integer
    Dim stropbrid, strScripCode, strScripName, strLogDtTime, strUsrID As String


#End Region


#Region "   FN INIT PAGE"
    ''' <summary>
    ''' Funcion Name    :   FnInitPage()
    ''' Purpose         : to Fetch values from tblcontrol and display in screen
    ''' </summary>
    ''' <remarks></remarks>

    Function FnInitPage(ByVal strXml As String, Optional ByVal AllowOverride As Boolean = False) As String()
        ' Builds the first reply for the screen without touching the database: status -1 plus the
        ' parsed screen with one message appended.
        Dim dsDesc As New DataSet, strval(2) As String
        Try
            dsDesc.DataSetName = "DETAIL"

            ' Parses into the local dsDesc and also fills ColnEntVar and the session fields (menu,
            ' user, language, branch, strUnqID) that the following steps read.
            FnAssgnEvToStr(strXml, ColnEntVar, dsDesc)

            ' A second parse of the same XML fills the shared dsRtn, and that dataset is what gets
            ' returned.
            objXMLMsg.FuncGetXMLString(strXml, ColnEntVar, dsRtn, strerrmsg, _ScrXmlSchema)
            ' The operating branch in row 0 of TBLCONTROL is overwritten with the caller's evBrId,
            ' replacing whatever branch the screen sent. TBLCONTROL must already have a row, or
            ' this write fails.
            dsRtn.Tables("TBLCONTROL").Rows(0).Item("OprBrID") = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evBrId")

            ' The message goes in under id V194 with type VALIDATION, but its text is read from
            ' resource V001 in en-US rather than in the user's language strlang.
            strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "V194", "VALIDATION", objTDll.FNReadResource("V001", "en-US", "MSG"), "")
            strval(0) = "-1"
            ' FuncSetXMLString merges ColnEntVar, dsRtn and the message list back into one XML
            ' string for the screen.
            strval(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg)
            Return strval
        Catch
            Throw
        End Try
    End Function

#End Region

#Region "       Properties"

    Public Property ParentScrId() As String
        Get
            Return _ParentScrId
        End Get
        Set(ByVal value As String)
            _ParentScrId = value
        End Set
    End Property

    ''' <summary>
    ''' FnSetToDB overwrites the backing field with evScrId before using it as the parent menu for
    ''' unauthorized records, so a value set through this property does not reach those calls.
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


#End Region

#Region "FnAssgnEvToStr"
    'Assign Entity values to specified variables
    Private Function FnAssgnEvToStr(ByVal strXML As String, ByRef Coln() As Collection, ByRef DS As DataSet)
        ' Common first step of the entry points. It parses the request into DS and ColnEntVar,
        ' then copies entity values into class fields that later code reads instead of receiving
        ' them as arguments.
        Try
            objXMLMsg.FuncGetXMLString(strXML, ColnEntVar, DS, strerrmsg, _ScrXmlSchema)
            ' The connection string is kept in strconn; FnRtnListItem and FnCallFrmUIEvent open
            ' their connections with it.
            strconn = objBbkConfig.GetCnStr
            StrMnuId = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evMnuId")
            strCrtdBy = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evUsrId")
            strCrtdDtTime = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evDateTime")
            strlang = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evUsrBrwLang")
            strOPRTN = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evOprtnTag")
            StrOprBrId = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evBrId")
            strScrID = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evScrId")
            ' Builds the connection key from user, menu and date-time, then strips spaces. For
            ' example, user ab, menu M7 and time 10 15 give abM71015. FnSetToDB, FnFetchFrmDB and
            ' FnDeleteFrmDB rebuild the key afterwards without stripping spaces, so a key
            ' containing blanks differs between those methods and this one.
            strUnqID = strCrtdBy & StrMnuId & strCrtdDtTime
            strUnqID = Replace(strUnqID, " ", "")

        Catch ex As Exception
            Throw
        End Try
    End Function
#End Region

#Region "    FnTRNTOVFC"
    ' This function manipulate data in DB
    Function FnSetToDB(ByVal strXml As String, ByVal AllowOverride As String) As String()
        ' Saves or decides a record according to evOprtnTag: NC or GC inserts, MC modifies, A
        ' approves, R rejects, and any other tag just returns the screen. StrCommitFld decides the
        ' final commit or rollback that Finally always runs before closing the connection.
        Try
            Dim strarray(2) As String, dsAdd As New DataSet, i As Integer, dss As New DataSet
            Dim dss1, dssadd1 As DataSet
            Dim strNo, strBusnsDate, strchng As String

            dssadd1 = New DataSet
            ' ds receives the parse done inside FnAssgnEvToStr; dsRtn is filled separately just
            ' below.
            ds = New DataSet
            dsAdd = New DataSet
            dss = New DataSet
            dss1 = New DataSet
            strchng = "0"

            ' Defaults to the commit path; only the MC failure branch and the Catch block change
            ' it.
            StrCommitFld = "-1"
            FnAssgnEvToStr(strXml, ColnEntVar, ds)

            objXMLMsg.FuncGetXMLString(strXml, ColnEntVar, dsRtn, strerrmsg, _ScrXmlSchema)

            ' Entity values are read again through objBSyGen, replacing the fields FnAssgnEvToStr
            ' just set. strUnqID is rebuilt here without removing spaces.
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
            ' Every commit, rollback and close below uses this same strUnqID.
            objtxn.FuncCreateConnection(strUnqID, strconn)
            ' strScrMnVal is SI_No from the first table of dsRtn and identifies the record in all
            ' unauthorized-record calls. strNo, read from CRT_tRephaseReg, goes to the data-access
            ' calls. The two match when CRT_tRephaseReg is the first table.
            strScrMnVal = dsRtn.Tables(0).Rows(0)("SI_No")

            strNo = dsRtn.Tables("CRT_tRephaseReg").Rows(0)("SI_No")
            strTblName = dsRtn.Tables(0).TableName
            StrDispFld = dsRtn.Tables("CRT_tRephaseReg").Rows(0)("SI_No")
            ' The parent menu id is taken from evScrId, not from the ParentMnuId property.
            _ParentMnuId = objBSyGen.FnRtnEntColValue(ColnEntVar, "evScrId")
            strSlNo = dsRtn.Tables("CRT_tRephaseReg").Rows(0)("SI_No")
            strBusnsDate = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBusnsDt")
            ' stropbrid holds the user id here and is passed as the user to FnInsertUnAuth.
            stropbrid = objBSyGen.FnRtnEntColValue(ColnEntVar, "evUsrId")
            If strOPRTN = "NC" Or strOPRTN = "GC" Then
                Dim strdsData As String
                ' The whole screen dataset is serialized once. The same XML is stored with the
                ' unauthorized records and handed to the insert.
                strdsData = objTDll.FnDSToXML(dsRtn)
                If _ParentMnuId <> "" Then
                    ' With a parent menu, unauthorized records are written only when
                    ' FnFetchFrmUnAuth answers 0. In that case two are written, one under the
                    ' parent menu and one under this menu, and both answers land in Ret.
                    Ret = objuna.FnFetchFrmUnAuth(strUnqID, _ParentMnuId, strScrMnVal, StrOprBrId)
                    If Ret(0) = "0" Then
                        Ret = objuna.FnInsertUnAuth(strUnqID, _ParentMnuId, strScrMnVal, StrOprBrId, strSlNo, stropbrid, strBusnsDate, strdsData)

                        Ret = objuna.FnInsertUnAuth(strUnqID, StrMnuId, strScrMnVal, StrOprBrId, strSlNo, stropbrid, strBusnsDate, strdsData)
                    End If

                End If
                strLclRet = objDAL.FunCRT_sInsRephaseReg(strNo, strdsData, strUnqID)
                ' A -1 from the insert counts as success: the P020 entry is appended and the work
                ' commits with StrRet(0) -1; any other value rolls back with StrRet(0) 0.
                If strLclRet(0) = "-1" Then
                    ' The integer -1 is stored as the string "-1" in the String array.
                    StrRet(0) = -1
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P020", "Process", objTDll.FNReadResource("P020", strlang, "MSG"), "")
                    objtxn.FuncCommitTransaction(strUnqID)
                Else
                    StrRet(0) = 0
                    ' On failure the entry keeps id P020, but its text comes from resource P006.
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P020", "Process", objTDll.FNReadResource("P006", strlang, "MSG"), "")
                    objtxn.FuncRollbackTransaction(strUnqID)
                End If
                StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg)
                Return StrRet
            ElseIf strOPRTN = "MC" Then
                ' Modify path: writes the new screen state as unauthorized records, then calls the
                ' modify procedure. Commit or rollback is left to Finally.
                Dim strdsData As String

                strdsData = objTDll.FnDSToXML(dsRtn)
                ' Which unauthorized records get written depends on the parent menu. With a parent
                ' menu and a fetch answer of 0, one record goes under the parent and, if that
                ' insert returns -1, a second under this menu. With a parent menu and any other
                ' fetch answer, or with no parent menu, one record goes under this menu only.
                If _ParentMnuId <> "" Then
                    strLclRet = objUnAuth.FnFetchFrmUnAuth(strUnqID, _ParentMnuId, strScrMnVal, StrOprBrId)
                    If strLclRet(0) = "0" Then
                        strLclRet = objUnAuth.FnInsertUnAuth(strUnqID, _ParentMnuId, strScrMnVal, StrOprBrId, strSlNo, strUsrID, strBusnsDate, strdsData)
                        If strLclRet(0) = "-1" Then
                            strLclRet = objUnAuth.FnInsertUnAuth(strUnqID, StrMnuId, strScrMnVal, StrOprBrId, strSlNo, strUsrID, strBusnsDate, strdsData)
                            If Not strLclRet(0) = "-1" Then

                                strchng = "0"
                            End If
                        Else

                            strchng = "0"
                        End If
                    Else

                        strLclRet = objUnAuth.FnInsertUnAuth(strUnqID, StrMnuId, strScrMnVal, StrOprBrId, strSlNo, strUsrID, strBusnsDate, strdsData)
                        If Not strLclRet(0) = "-1" Then

                            strchng = "0"
                        End If
                    End If
                Else
                    strLclRet = objUnAuth.FnInsertUnAuth(strUnqID, StrMnuId, strScrMnVal, StrOprBrId, strSlNo, strUsrID, strBusnsDate, strdsData)
                    If Not strLclRet(0) = "-1" Then

                        strchng = "0"
                    End If
                End If
                strLclRet = objDAL.FuncCRT_smodRephaseReg(strNo, strdsData, strUnqID)
                ' A -1 from the modify call sets element 0 to 0 and marks the work for rollback in
                ' Finally; P001 is appended only when the modify call returns something other than -1.
                If strLclRet(0) = "-1" Then
                    strMsgID = "E001"
                    strLclRet(0) = "0"
                    StrCommitFld = "0"
                Else
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P001", "PROCESS", objTheDll.FNReadResource("P001", strlang, "MSG"), "")
                    strLclRet(0) = "-1"
                End If
                ' Element 1 is rebuilt from dsRtn, so the reply shows the screen as sent plus any
                ' P001 message.
                strLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg)
                Return strLclRet

            ElseIf strOPRTN = "A" Then
                Dim strdsData As String

                strdsData = objTDll.FnDSToXML(dsRtn)
                ' Approval uses its own unauthorized-record helper and message reader, created for
                ' this call.
                Dim objApprUnAuth As New TTUnAuthorized
                Dim ds As New DataSet
                Dim strStoredPK As String, objMsgDll As New StrManip
                ' FnApprove answers a code in element 0. Code 1 lets the approval procedure run.
                ' Codes 2, 3, 4 and 5 map to message ids P014, P007, V040 and P008, and only 5
                ' appends its message. Any other code goes straight to building the reply.
                strAppRet = objApprUnAuth.FnApprove(strUnqID, StrMnuId, strScrMnVal, StrOprBrId, strUsrID, strBusnsDate)
                If strAppRet(0) = "1" Then
                    strLclRet = objDAL.FnHO_sApproveRephaseReg(strUnqID, strNo, strdsData)

                    ' As with reject and delete, -1 from the approval procedure counts as failure,
                    ' giving E001 and an explicit rollback. Otherwise the pending unauthorized
                    ' records for this menu and key are deleted and the work is committed with
                    ' P003.
                    If strLclRet(0) = "-1" Then
                        StrRet(0) = "0"
                        strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "E001", "Error", objTDll.FNReadResource("E001", strlang, "MSG"), "")
                        objtxn.FuncRollbackTransaction(strUnqID)
                    Else
                        strLclRet = objApprUnAuth.FnDelUnAuthRecs(strUnqID, StrMnuId, strScrMnVal, strlang)
                        StrRet(0) = "-1"
                        strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P003", "Process", objTDll.FNReadResource("P003", strlang, "MSG"), "")
                        objtxn.FuncCommitTransaction(strUnqID)
                    End If
                ElseIf strAppRet(0) = "2" Then
                    strMsgID = "P014"
                ElseIf strAppRet(0) = "3" Then
                    strMsgID = "P007"
                ElseIf strAppRet(0) = "4" Then
                    strMsgID = "V040"
                ElseIf strAppRet(0) = "5" Then
                    strMsgID = "P008"
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, strMsgID, "Process", objMsgDll.FNReadResource(strMsgID, strlang, "MSG"), "")
                End If
                StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg)
                Return StrRet
            ElseIf strOPRTN = "R" Then
                Dim strdsData As String

                strdsData = objTDll.FnDSToXML(dsRtn)
                ' Reject mirrors approval without the FnApprove gate. A -1 from the reject
                ' procedure means failure, with E001 and a rollback. Any other answer deletes the
                ' unauthorized records through objuna, appends P004 and commits.
                strLclRet = objDAL.HO_sRejectRephaseReg(strUnqID, strNo, strdsData)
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
            Else
                ' For any other tag the screen is only serialized into strScrChangXML. Element 0
                ' of the reply is whatever strLclRet already held from earlier work on this
                ' instance.
                strScrChangXML = objTDll.FnDSToXML(dsRtn)
                strLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg)
                Return strLclRet
            End If
        Catch ex As Exception
            ' Clearing the flag before rethrowing makes Finally roll back instead of commit.
            StrCommitFld = "0"
            Throw
        Finally
            ' StrCommitFld is set to -1 at the start and changed only by an exception or a failed
            ' modify, so this block takes the commit path before closing the connection unless one
            ' of those happened. The MC branch has no commit of its own and relies on it.
            If StrCommitFld = "-1" Then
                objtxn.FuncCommitTransaction(strUnqID)
            Else
                objtxn.FuncRollbackTransaction(strUnqID)
            End If
            ' The connection is closed on every path, including after a rethrown exception.
            objtxn.FuncCloseConnection(strUnqID)
        End Try
    End Function
#End Region

#Region " REGISTRATION - VALIDTN"

    Function FnChkChildApproval(ByVal strUnqID As String, ByVal ds As DataSet, ByRef strLclRet As String()) As String()
        Try
            ' Gathers detail errors into strerrmsg and strLclRet. Branch, product and account are
            ' read from row 0 of CUS_tCusMst and CUS_tShrAcctMst in the passed dataset, so both
            ' tables need a row or the reads throw.
            Dim strRtnChk(2) As String, dsReturn As DataSet, intcnt, int1 As Integer, straccID, strBusnsDate, strMsgPrm As String

            strBusnsDate = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evBusnsDt")
            StrBrId = ds.Tables("CUS_tCusMst").Rows(0)("BrID")
            strPrdId = ds.Tables("CUS_tShrAcctMst").Rows(0)("PrdID")
            straccID = ds.Tables("CUS_tShrAcctMst").Rows(0)("AcctID")
            ' A failed incoming status (0) seeds strerrmsg with its message text, so later appends
            ' add to it.
            If strLclRet(0) = "0" Then strerrmsg = strLclRet(1)
            dsReturn = New DataSet
            ' When strRtnChk(0) is 0, element 1 is parsed as an error list. Each row's ERRORNO
            ' picks a resource text, its VALUE fills that text's parameter through
            ' FnAssgnMsgParam, and the result is appended with type ERROR. strLclRet ends with
            ' status 0 and the full list, so two rows give two appended messages, both held in
            ' strLclRet(1).
            If strRtnChk(0) = "0" Then
                dsReturn = objTDll.FnXMLToDS(strRtnChk(1), "")
                intcnt = dsReturn.Tables(0).Rows.Count - 1
                For int1 = 0 To intcnt
                    strLclRet(0) = strRtnChk(0)
                    strerrmsg1 = objTDll.FNReadResource(dsReturn.Tables(0).Rows(int1)("ERRORNO"), strlang, "MSG")
                    strMsgPrm = FnAssgnMsgParam(dsReturn.Tables(0).Rows(int1)("VALUE"), strerrmsg1)
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, dsReturn.Tables(0).Rows(int1)("ERRORNO"), "ERROR", strMsgPrm, "")
                    strLclRet(1) = strerrmsg
                Next
            End If
        Catch ex As Exception
            Throw
        End Try
    End Function

#End Region

#Region " REGISTRATION - FETCH"
    ''' <summary>
    ''' Funcion Name    :   FnFetchFrmDB()
    ''' </summary>
    ''' <remarks></remarks>
    Function FnFetchFrmDB(ByVal strXml As String, ByVal AllowOverride As Boolean) As String()
        ' Loads what the screen should show for evOprtnTag. M reads a stored record for editing, N
        ' assigns a new serial number, U reloads a pending unauthorized copy, and V validates the
        ' key and reads the stored record. M returns from inside its branch; the others meet at
        ' the common reply at the end.
        Try
            Dim strRetVal(2), strstoredPK, strNo As String
            FnAssgnEvToStr(strXml, ColnEntVar, ds)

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
            objBL.ScrXmlSchema = _ScrXmlSchema

            ' The pending record's id, taken from TBLCONTROLDEF; only the U branch uses it.
            strPKID = dsRtn.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID")
            strScrMnVal = dsRtn.Tables(0).Rows(0)("SI_No")
            strNo = dsRtn.Tables("CRT_tRephaseReg").Rows(0)("SI_No")
            strTblName = dsRtn.Tables(0).TableName
            StrDispFld = dsRtn.Tables("CRT_tRephaseReg").Rows(0)("SI_No")

            ' The connection is requested again under the same key, and the result is kept in
            ' tranmode1.
            tranmode1 = objtxn.FuncCreateConnection(strUnqID, strconn)
            If strOPRTN = "M" Then
                objBL.ScrXmlSchema = _ScrXmlSchema
                ' Only -1 lets the record load for modify. Any other answer appends the V194 text
                ' under id V194 and returns 0 without reading the record.
                strstoredPK = objDAL.FnWhterFrModifyRephase(strUnqID, strNo)
                If strstoredPK = "-1" Then
                    ' Modify view. Element 0 is the status, and element 1 is the record as XML
                    ' whose first row sits in a table named table.
                    strLclRet = objDAL.FuncCRT_sModViewRephaseReg(strUnqID, strNo, AllowOverride)
                    If strLclRet(0) = "-1" Then

                        Dim ds As New DataSet
                        dsAdd = New DataSet
                        dsAdd = objTDll.FnXMLToDS(strLclRet(1), "")
                        ' Copies the seventeen stored columns into the screen row one by one. A
                        ' column added to the register has to be added here and in the matching
                        ' list in the V branch.
                        Dim dRow As DataRow = dsRtn.Tables("TBLCONTROL").Rows(0)
                        dsRtn.Tables("CRT_tRephaseReg").Rows(0)("SI_No") = dsAdd.Tables("table").Rows(0)("SI_No")
                        dsRtn.Tables("CRT_tRephaseReg").Rows(0)("LANo") = dsAdd.Tables("table").Rows(0)("LANo")
                        dsRtn.Tables("CRT_tRephaseReg").Rows(0)("Branch_Id") = dsAdd.Tables("table").Rows(0)("Branch_Id")
                        dsRtn.Tables("CRT_tRephaseReg").Rows(0)("Product_Name") = dsAdd.Tables("table").Rows(0)("Product_Name")
                        dsRtn.Tables("CRT_tRephaseReg").Rows(0)("Loan_Acc_No") = dsAdd.Tables("table").Rows(0)("Loan_Acc_No")
                        dsRtn.Tables("CRT_tRephaseReg").Rows(0)("Name_Of_The_Borrower") = dsAdd.Tables("table").Rows(0)("Name_Of_The_Borrower")
                        dsRtn.Tables("CRT_tRephaseReg").Rows(0)("As_On_Date") = dsAdd.Tables("table").Rows(0)("As_On_Date")
                        dsRtn.Tables("CRT_tRephaseReg").Rows(0)("Org_Sanction_Amt") = dsAdd.Tables("table").Rows(0)("Org_Sanction_Amt")
                        dsRtn.Tables("CRT_tRephaseReg").Rows(0)("Prin_Bal_OutStanding") = dsAdd.Tables("table").Rows(0)("Prin_Bal_OutStanding")
                        dsRtn.Tables("CRT_tRephaseReg").Rows(0)("Org_Repay_Period") = dsAdd.Tables("table").Rows(0)("Org_Repay_Period")
                        dsRtn.Tables("CRT_tRephaseReg").Rows(0)("Amt_Rephased") = dsAdd.Tables("table").Rows(0)("Amt_Rephased")
                        dsRtn.Tables("CRT_tRephaseReg").Rows(0)("Dat_Of_Rephasement") = dsAdd.Tables("table").Rows(0)("Dat_Of_Rephasement")
                        dsRtn.Tables("CRT_tRephaseReg").Rows(0)("Rephase_Period") = dsAdd.Tables("table").Rows(0)("Rephase_Period")
                        dsRtn.Tables("CRT_tRephaseReg").Rows(0)("Rat_Of_Int_Rephase") = dsAdd.Tables("table").Rows(0)("Rat_Of_Int_Rephase")
                        dsRtn.Tables("CRT_tRephaseReg").Rows(0)("Int_Penalty_Chages_Paid") = dsAdd.Tables("table").Rows(0)("Int_Penalty_Chages_Paid")
                        dsRtn.Tables("CRT_tRephaseReg").Rows(0)("Reason_Rephase") = dsAdd.Tables("table").Rows(0)("Reason_Rephase")
                        dsRtn.Tables("CRT_tRephaseReg").Rows(0)("Manager_Provide_Loan") = dsAdd.Tables("table").Rows(0)("Manager_Provide_Loan")
                        strRetVal(0) = "-1"
                        dRow = Nothing
                    End If
                    ' Status mapping: 0 from the modify view appends V017 and returns 1. Every
                    ' other status, -1 included, returns -1 with the screen as it now stands.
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
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "V194", "VALIDATION", objTTDepr.FNReadResource("V194", strlang, "MSG"), "")
                    strRetVal(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg)
                    strRetVal(0) = "0"
                    Return strRetVal

                End If
            ElseIf strOPRTN = "N" Then
                objBL.ScrXmlSchema = _ScrXmlSchema
                ' The new serial number comes from the sequence purpose SINORREG through
                ' FnGetAutoNum; nothing else on the screen changes.
                dsRtn.Tables("CRT_tRephaseReg").Rows(0)("SI_No") = FnGetAutoNum(strUnqID, "SINORREG")
                strRetVal(0) = "-1"
            ElseIf strOPRTN = "U" Then

                ' The unauthorized store returns XML whose first cell is itself a full screen XML.
                ' That inner XML replaces dsRtn wholesale, so HDU_PK_ID is written back afterwards
                ' to keep the pending id on the reloaded screen.
                strLclRet = objuna.FnGETUnAuth(strUnqID, strPKID)
                dss = objTDll.FnXMLToDS(strLclRet(1), "")
                dsRtn = objTDll.FnXMLToDS(CStr(dss.Tables(0).Rows(0)(0)), "")
                dsRtn.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID") = strPKID
                ' Asks for the record status of this menu and key, passing ColnEntVar, the tag and
                ' the branch along before the reply is built.
                ObjWELNONO.FnReturnRecStatusEnt(strUnqID, strlang, StrMnuId, strScrMnVal, ColnEntVar, strOPRTN, StrOprBrId, "N", "N")
                Dim ds12 As New DataSet
                strRetVal(0) = "-1"
            ElseIf strOPRTN = "V" Then
                objBL.ScrXmlSchema = _ScrXmlSchema
                ' Key validation runs on ds, the dataset from FnAssgnEvToStr, not on dsRtn. Status
                ' 0 returns the validator's answer unchanged and -1 continues. Any other status
                ' skips the rest, so element 0 reaches the reply unset.
                strLclRet = objBL.FnKeyvaldtn(strUnqID, objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg))
                If strLclRet(0) = "0" Then
                    strRetVal(0) = strLclRet(0)
                    strRetVal(1) = strLclRet(1)
                    Return strRetVal
                End If
                If strLclRet(0) = "-1" Then
                    ' Existence check on dsRtn: an answer of 0 returns status 1 with the checker's
                    ' message text.
                    strLclRet = objBL.FnChkExists(strUnqID, objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg))
                    If strLclRet(0) = "0" Then
                        strRetVal(1) = strLclRet(1)
                        strRetVal(0) = "1"
                        Return strRetVal
                    End If

                    ' strRetVal takes the view answer directly, so its element 0 survives into the
                    ' reply when the Table result has no rows.
                    strRetVal = objadd.FuncCRT_sViewSRephaseReg(strUnqID, strNo, AllowOverride)
                    DsSel = objTDll.FnXMLToDS(strRetVal(1), "")


                    ' A result without a table named Table returns 0 with P019. When Table is
                    ' present, the copy reads Tables(0), so Table has to be the first table of the
                    ' result.
                    If DsSel.Tables.Contains("Table") Then

                        If DsSel.Tables("Table").Rows.Count > 0 Then
                            dsRtn.Tables("CRT_tRephaseReg").Rows(0)("SI_No") = DsSel.Tables(0).Rows(0)("SI_No")
                            dsRtn.Tables("CRT_tRephaseReg").Rows(0)("LANo") = DsSel.Tables(0).Rows(0)("LANo")
                            dsRtn.Tables("CRT_tRephaseReg").Rows(0)("Branch_Id") = DsSel.Tables(0).Rows(0)("Branch_Id")
                            dsRtn.Tables("CRT_tRephaseReg").Rows(0)("Product_Name") = DsSel.Tables(0).Rows(0)("Product_Name")
                            dsRtn.Tables("CRT_tRephaseReg").Rows(0)("Loan_Acc_No") = DsSel.Tables(0).Rows(0)("Loan_Acc_No")
                            dsRtn.Tables("CRT_tRephaseReg").Rows(0)("Name_Of_The_Borrower") = DsSel.Tables(0).Rows(0)("Name_Of_The_Borrower")
                            dsRtn.Tables("CRT_tRephaseReg").Rows(0)("As_On_Date") = DsSel.Tables(0).Rows(0)("As_On_Date")
                            dsRtn.Tables("CRT_tRephaseReg").Rows(0)("Org_Sanction_Amt") = DsSel.Tables(0).Rows(0)("Org_Sanction_Amt")
                            dsRtn.Tables("CRT_tRephaseReg").Rows(0)("Prin_Bal_OutStanding") = DsSel.Tables(0).Rows(0)("Prin_Bal_OutStanding")
                            dsRtn.Tables("CRT_tRephaseReg").Rows(0)("Org_Repay_Period") = DsSel.Tables(0).Rows(0)("Org_Repay_Period")
                            dsRtn.Tables("CRT_tRephaseReg").Rows(0)("Amt_Rephased") = DsSel.Tables(0).Rows(0)("Amt_Rephased")
                            dsRtn.Tables("CRT_tRephaseReg").Rows(0)("Dat_Of_Rephasement") = DsSel.Tables(0).Rows(0)("Dat_Of_Rephasement")
                            dsRtn.Tables("CRT_tRephaseReg").Rows(0)("Rephase_Period") = DsSel.Tables(0).Rows(0)("Rephase_Period")
                            dsRtn.Tables("CRT_tRephaseReg").Rows(0)("Rat_Of_Int_Rephase") = DsSel.Tables(0).Rows(0)("Rat_Of_Int_Rephase")
                            dsRtn.Tables("CRT_tRephaseReg").Rows(0)("Int_Penalty_Chages_Paid") = DsSel.Tables(0).Rows(0)("Int_Penalty_Chages_Paid")
                            dsRtn.Tables("CRT_tRephaseReg").Rows(0)("Reason_Rephase") = DsSel.Tables(0).Rows(0)("Reason_Rephase")
                            dsRtn.Tables("CRT_tRephaseReg").Rows(0)("Manager_Provide_Loan") = DsSel.Tables(0).Rows(0)("Manager_Provide_Loan")
                            ' If StrRetLcl(0) is -1, dsRtn is replaced by the XML in StrRetLcl(1),
                            ' discarding the columns just copied.
                            If StrRetLcl(0) = "-1" Then dsRtn = objTDll.FnXMLToDS(StrRetLcl(1), "")
                            strRetVal(0) = "-1"
                        End If
                    Else
                        strRetVal(0) = "0"
                        strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P019", "PROCESS", objTDll.FNReadResource("P019", strlang, "MSG"), "")
                    End If
                End If
            End If
            ' Common reply for N, U and V. For tags other than M, N, U and V, element 0 is never
            ' set.
            strRetVal(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg)
            Return strRetVal
        Catch
            Throw
        Finally
            ' Closes the connection under the key built above, on success and on exception alike.
            objtxn.FuncCloseConnection(strUnqID)
        End Try


    End Function
#End Region

#Region "   delete"
    ''' <summary>
    ''' Funcion Name    :   FnDeleteFrmDB
    ''' </summary>
    ''' <remarks></remarks>
    Public Function FnDeleteFrmDB(ByVal strXml As String, Optional ByVal AllowOverride As Boolean = False) As String()
        Try
            ' Deletes the record keyed by SI_No of CRT_tRephaseReg and passes the whole serialized
            ' screen along. It commits or rolls back itself, and Finally then closes the
            ' connection.
            Dim strRetVal(2), strNo As String
            FnAssgnEvToStr(strXml, ColnEntVar, ds)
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
            objBL.ScrXmlSchema = _ScrXmlSchema
            strScrMnVal = dsRtn.Tables(0).Rows(0)("SI_No")

            strNo = dsRtn.Tables("CRT_tRephaseReg").Rows(0)("SI_No")
            strTblName = dsRtn.Tables(0).TableName

            StrDispFld = dsRtn.Tables("CRT_tRephaseReg").Rows(0)("SI_No")
            Dim strdsData As String

            ' The serialized screen goes to the delete procedure together with the key strNo.
            strdsData = objTDll.FnDSToXML(dsRtn)
            strLclRet = objDAL.FnHO_sDeleteRephaseReg(strUnqID, strNo, strdsData)
            ' Here -1 from the delete call means failure, sets element 0 to 0 and rolls back with
            ' E001; any other answer commits with P002 and element 0 -1.
            If strLclRet(0) = "-1" Then
                strRetVal(0) = "0"
                strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "E001", "Error", objTDll.FNReadResource("E001", strlang, "MSG"), "")
                objtxn.FuncRollbackTransaction(strUnqID)
            Else
                strRetVal(0) = "-1"
                strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P002", "Process", objTDll.FNReadResource("P002", strlang, "MSG"), "")
                objtxn.FuncCommitTransaction(strUnqID)
            End If

            strRetVal(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg)

            Return strRetVal


        Catch
            Throw
        Finally
            objtxn.FuncCloseConnection(strUnqID)
        End Try
    End Function
#End Region


#Region "FnAssignDescrFlds"
    Private Function FnAssignDescrFlds(ByVal ds As DataSet)
        Try
            ' When strErrVal(0) is -1, element 1 is parsed, and BrName and SellerCode from its
            ' first row are written as DBrID and DSellerCode into row 0 of LON_tInstEnt. The
            ' column check and additions are made on FAM_tMasterCreation, so LON_tInstEnt must
            ' already have both columns.
            Dim dsDesc As New DataSet, strErrVal() As String

            If strErrVal(0) = "-1" Then
                dsDesc = objTheDll.FnXMLToDS(strErrVal(1), "")
                If Not ds.Tables("FAM_tMasterCreation").Columns.Contains("DBrID") Then
                    ds.Tables("FAM_tMasterCreation").Columns.Add("DBrID")
                    ds.Tables("FAM_tMasterCreation").Columns.Add("DSellerCode")
                End If

                ds.Tables("LON_tInstEnt").Rows(0)("DBrID") = dsDesc.Tables(0).Rows(0)("BrName")
                ds.Tables("LON_tInstEnt").Rows(0)("DSellerCode") = dsDesc.Tables(0).Rows(0)("SellerCode")

            End If
        Catch ex As Exception
            Throw
        End Try
    End Function
#End Region

#Region "   FnRetList"

    Function FnRtnListItem(ByVal strPurpose As String, ByVal strxml As String) As String
        ' Returns the rows of a named pick list as XML. The purpose name goes to the general list
        ' routine, and only LCharge adds a parameter.
        Try
            Dim strListValue As String, ColParam As New Collection, ColVal As New Collection
            Dim DsRes As New DataSet
            FnAssgnEvToStr(strxml, ColnEntVar, ds)
            ' Uses strUnqID and strconn exactly as FnAssgnEvToStr just set them, so the key here
            ' is the space-stripped one.
            objtxn.FuncCreateConnection(strUnqID, strconn)

            If strPurpose = "LCharge" Then
                ' Product for LCharge is the stored PrdID, or Manual when the value is null or the
                ' table has no rows. If the column is absent, strPrdId keeps its earlier field
                ' value, such as the product from a previous request on this instance.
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
                ' Parameter name and value go into two parallel collections in the same order,
                ' pairing @P_PrdID with strPrdId; for other purposes both collections stay empty.
                ColParam.Add("@P_PrdID")
                ColVal.Add(strPrdId)
            End If
            ' The list component is initialized before each list call.
            ObjWELNONO.FuncInitComp()
            DsObj = ObjWELNONO.FnRtnListItem(strUnqID, strPurpose, ColVal, ColParam)
            ' The result dataset is serialized as a whole, so the caller receives every table the
            ' list routine returned.
            strListValue = objTDll.FnDSToXML(DsObj)
            Return strListValue
        Catch ex As Exception
            Throw
        Finally
            objtxn.FuncCloseConnection(strUnqID)
        End Try
    End Function

#End Region

#Region " REGISTRATION - COMMON-UI"

    Function FnCallFrmUIEvent(ByVal xmlstr As String, ByVal ctrlname As String, ByVal Eventname As String, _
                                   Optional ByVal AllowOverride As Boolean = False)
        ' Reacts to one control change on the screen, named by ctrlname: TXTConstCode,
        ' CBOCustomerType or TXTPrdID. Each case recomputes display flags in TBLOMTASK, and
        ' TXTPrdID also fills the charge list. The reply carries the status in element 0 and the
        ' screen XML in element 1.
        Try
            Dim strRetVal(2), strValue1 As String
            Dim strConstCode As String, dsDtl As New DataSet
            Dim dsReturn As DataSet, dRow As DataRow
            dsReturn = New DataSet
            ' Element 0 starts at -1 on every call, which selects the first branch in both the
            ' TXTConstCode and TXTPrdID cases below.
            strLclRet(0) = "-1"

            FnAssgnEvToStr(xmlstr, ColnEntVar, ds)

            objXMLMsg.FuncGetXMLString(xmlstr, ColnEntVar, dsRtn, strerrmsg, _ScrXmlSchema)

            ' BrID, PrdID and ConstCode are read from row 0 of their tables, so both customer
            ' tables must be present with a row.
            StrBrId = dsRtn.Tables("CUS_tCusMst").Rows(0).Item("BrID")
            strPrdId = dsRtn.Tables("CUS_tShrAcctMst").Rows(0).Item("PrdID")
            Dim strTmpCustID = dsRtn.Tables("CUS_tCusMst").Rows(0).Item("ConstCode")
            tranmode1 = objtxn.FuncCreateConnection(strUnqID, strconn)
            If strTmpCustID <> "" And ctrlname = "TXTConstCode" Then
                If strLclRet(0) = "-1" Then
                    ' The constitution type comes from row 0 of the XML currently held in
                    ' strLclRet(1): Individual maps to I, and anything else maps to O.
                    dsDtl = objTDll.FnXMLToDS(strLclRet(1), "")
                    If dsDtl.Tables(0).Rows(0).Item("ConstType") = "Individual" Then
                        strConstCode = "I"
                    Else
                        strConstCode = "O"
                    End If
                    dsRtn.Tables("TBLCONTROL").Rows(0).Item("ConstypeHdn") = dsDtl.Tables(0).Rows(0).Item("ConstType")
                    ' Member gives Mem and Non Member gives NonMem. Any other customer type skips
                    ' FntaskMember, which is the call that rebuilds TBLOMTASK, so Fntask then
                    ' appends to the table the screen sent.
                    If dsRtn.Tables("CUS_tCusMst").Rows(0).Item("CustomerType") = "Member" Then
                        FntaskMember(dsRtn, "Mem")
                    ElseIf dsRtn.Tables("CUS_tCusMst").Rows(0).Item("CustomerType") = "Non Member" Then
                        FntaskMember(dsRtn, "NonMem")
                    End If
                    ' Fntask runs in its editable layout, because no mode is passed, using the
                    ' derived code.
                    Fntask(dsRtn, , strConstCode)
                Else
                    Const ConstmsgPath As String = "CUS_tCusMst"
                    Const ConstmsgField As String = "ConstCode"
                    ' The V002 message takes the caption of CUS_tCusMst/ConstCode from
                    ' _ScrXmlCaption as its parameter, and the status becomes 0.
                    StrMsgParam = FnReadCaption(_ScrXmlCaption, ConstmsgPath, ConstmsgField)
                    strerrmsg1 = objTDll.FNReadResource("V002", strlang, "MSG")
                    strValue1 = FnAssgnMsgParam(StrMsgParam, strerrmsg1)
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "V002", "VALIDATION", strValue1, "")
                    strLclRet(1) = strerrmsg
                    strLclRet(0) = "0"
                End If

            End If
            ' A customer-type change always lays out the individual set of fields, code I,
            ' whatever the stored constitution.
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
                    Dim dsPromary As New DataSet
                    If dsPromary.Tables.Count > 0 Then
                        dsRtn.Tables("CUS_tShrAcctMst").Rows(0).Item("WhetherRepatriate") = dsPromary.Tables(0).Rows(0).Item("HasRepatriate")
                        dsRtn.Tables("TBLCONTROL").Rows(0).Item("ShrType") = dsPromary.Tables(0).Rows(0).Item("PrdShrtDesc")
                        If dsRtn.Tables("TBLCONTROL").Rows(0).Item("ConstypeHdn") = "Individual" Then
                            strConstCode = "I"
                        Else
                            strConstCode = "O"
                        End If
                        If dsRtn.Tables("CUS_tCusMst").Rows(0).Item("CustomerType") = "Member" Then
                            FntaskMember(dsRtn, "Mem")
                        ElseIf dsRtn.Tables("CUS_tCusMst").Rows(0).Item("CustomerType") = "Non Member" Then
                            FntaskMember(dsRtn, "NonMem")
                        End If
                        Fntask(dsRtn, , strConstCode)

                    End If

                    ' When strChargeID(0) compares equal to -1, the charge ids in element 1 are
                    ' appended to ChargeId in row 0 of CUS_tAcctCharges, separated by bars with
                    ' none after the last. For ids C1, C2 and C3 the loop adds C1|, then C2|, then
                    ' C3. The existing ChargeId value stays in front and is not cleared.
                    If strChargeID(0) = -1 Then

                        dsChrgTmp = objTDll.FnXMLToDS(strChargeID(1), "")          'Charges Display in grid
                        For inti = 0 To dsChrgTmp.Tables(0).Rows.Count - 1
                            If (dsChrgTmp.Tables(0).Rows.Count - 1 = inti) Or dsChrgTmp.Tables(0).Rows.Count = 1 Then
                                dRow = dsRtn.Tables("CUS_tAcctCharges").Rows(0)
                                dRow!ChargeId += dsChrgTmp.Tables(0).Rows(inti).Item("ChargeID")
                            Else
                                dRow = dsRtn.Tables("CUS_tAcctCharges").Rows(0)
                                dRow!ChargeId += dsChrgTmp.Tables(0).Rows(inti).Item("ChargeID") + "|"
                            End If
                        Next
                    End If
                    ' The product case reports success whether or not any charges were added.
                    strLclRet(0) = "-1"
                Else
                    Const ConstmsgPath As String = "CUS_tShrAcctMst"
                    Const ConstmsgField As String = "PrdID"
                    StrMsgParam = FnReadCaption(_ScrXmlCaption, ConstmsgPath, ConstmsgField)
                    strerrmsg1 = objTDll.FNReadResource("V002", strlang, "MSG")
                    strValue1 = FnAssgnMsgParam(StrMsgParam, strerrmsg1)
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "V002", "VALIDATION", strValue1, "")
                    strLclRet(1) = strerrmsg
                    strLclRet(0) = "0"
                End If

            End If
            ' The reply is always rebuilt from dsRtn, overwriting any message text stored in
            ' element 1 above; the messages still reach the screen through strerrmsg.
            strLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg)
            Return strLclRet
        Catch
            Throw
        Finally
            objtxn.FuncCloseConnection(strUnqID)
        End Try
    End Function

#End Region

#Region " REGISTRATION - UI-EVENTS"
    Public Function Fntask(ByVal ds As DataSet, Optional ByVal strmode As String = "", Optional ByVal strCons As String = "I") As DataSet

        ' Appends one TBLOMTASK row per control through FnTaskGroup, so the table must already
        ' exist with its columns, as FntaskMember creates it. ds is passed by value, but a DataSet
        ' is a reference type, so the caller's dataset is the one changed.
        Try
            Dim blnval As Boolean, i As Integer
            blnval = False

            ' U and H both mean read-only display.
            If strmode = "U" Then strmode = "ReadOnly"
            If strmode = "H" Then strmode = "ReadOnly"

            ' AM adds enabled, visible, read-only rows for TXTConstCode and TXTPrdID ahead of the
            ' common rows below.
            If strmode = "AM" Then
                FnTaskGroup(ds, "TXTConstCode", "y", "y", "y", "n", "n", , True)
                FnTaskGroup(ds, "TXTPrdID", "y", "y", "y", "n", "n", , True)

            End If
            ' Four layouts for the same seventeen controls, with flags in the order enable,
            ' visible, read-only, row-hide, clear. Editable individual (I) enables and shows them;
            ' editable other hides their rows; read-only individual shows them read-only;
            ' read-only other makes them read-only with rows hidden.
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


        Catch ex As Exception
            Throw
        End Try

    End Function


    Function FntaskMember(ByVal ds As DataSet, Optional ByVal strCusType As String = "", Optional ByVal strmode As String = "") As DataSet

        ' Rebuilds TBLOMTASK from scratch and fills it with rows for the member-related controls.
        Try
            Dim blnval As Boolean, i As Integer, strFinClick As String
            blnval = False

            Dim strCtrlVal As String, dr As DataColumnCollection, dRow As DataRow

            ' Removing a table by name throws when the collection has no such table, so the
            ' incoming dataset must already carry TBLOMTASK.
            ds.Tables.Remove("TBLOMTASK")
            ds.Tables.Add("TBLOMTASK")
            ' The blank row is added before the columns exist. It stays at index 0 with null
            ' flags, because FnTaskGroup with IsNewDataRow always writes to a newly added row.
            dRow = ds.Tables("TBLOMTASK").NewRow()
            ds.Tables("TBLOMTASK").Rows.Add(dRow)

            dr = ds.Tables("TBLOMTASK").Columns
            With dr

                .Add("CTLID", System.Type.GetType("System.String"))
                .Add("ENABLE", System.Type.GetType("System.String"))
                .Add("VISIBLE", System.Type.GetType("System.String"))
                .Add("READONLY", System.Type.GetType("System.String"))
                .Add("ROWHIDE", System.Type.GetType("System.String"))
                .Add("CLEARCTL", System.Type.GetType("System.String"))
                .Add("FOCUSTOCTRL", System.Type.GetType("System.String"))
            End With
            strCtrlVal = ""

            ' Mem shows member details and NonMem hides them; any other value leaves the table
            ' with only the blank row.
            If strCusType = "Mem" Then
                strCtrlVal = "ShowMemDet"
            ElseIf strCusType = "NonMem" Then
                strCtrlVal = "HideMemDet"
            Else
                strCtrlVal = ""
            End If

            If strmode = "U" Then strmode = "ReadOnly"

            If strmode = "H" Then strmode = "ReadOnly"

            If strCtrlVal = "ShowMemDet" Then
                ' Read-only member layout: the controls are visible but disabled. The six
                ' repatriation fields are shown only when WhetherRepatriate is exactly Yes;
                ' otherwise their rows are hidden.
                If strmode = "ReadOnly" Then
                    FnTaskGroup(ds, "TXTAltID", "n", "y", "n", "n", "n", , True)
                    FnTaskGroup(ds, "TXTPrdID", "n", "y", "n", "n", "n", , True)
                    FnTaskGroup(ds, "LBLAcctID", "n", "y", "y", "n", "n", , True)
                    FnTaskGroup(ds, "CBOWhetherRepatriate", "n", "y", "y", "n", "n", , True)
                    FnTaskGroup(ds, "CBOAcctCyID", "n", "y", "n", "n", "n", , True)
                    FnTaskGroup(ds, "CKLChargeId", "n", "y", "n", "n", "n", , True)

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

                    ' Editable member layout: the same controls are enabled and visible, with
                    ' LBLAcctID and CBOWhetherRepatriate also read-only; repatriation fields
                    ' follow the same Yes rule with enable set.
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
            ElseIf strCtrlVal = "HideMemDet" Then

                ' The non-member layout hides the rows of eleven controls; TTFTXTConstituent gets
                ' no row here.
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

#End Region


#Region "Aproval Conclusion Code Donot Modify"
    ''' <summary>
    ''' Schema handed to each FuncGetXMLString parse in this class and copied to objBL in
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
    ''' Caption source that FnReadCaption searches for the field caption placed into V002 messages.
    ''' </summary>
    Public Property ScrXmlCaption() As String
        Get
            Return _ScrXmlCaption
        End Get
        Set(ByVal value As String)
            _ScrXmlCaption = value
        End Set
    End Property
#End Region
#Region "Sequence Creator"

    Function FnSeqNoGen(ByVal strUnqID As String, ByVal Purpose As String, ByVal strlocation As String, Optional ByVal strPrefx As String = "", Optional ByVal strSuffx As String = "") As String
        Dim strRes, strRetVal As String
        ' Returns the next value of a sequence purpose. An empty current value means the purpose
        ' is new: it is initialized with the fixed arguments shown, and the next value is taken
        ' with prefix and suffix. Otherwise the next value is taken for strlocation, and prefix
        ' and suffix are not passed. In both cases the answer is read from column Value of the
        ' first row of the returned XML.
        Try
            With objseq
                strRes = .GetCurrentValue(strUnqID, Purpose, "")
                If strRes = "" Then
                    .InitializeSeqProperties(strUnqID, Purpose, 1, 1, "", "", 1, "", "", "", "", 0)
                    strRetVal = .GetNextValue(strUnqID, Purpose, strPrefx, strSuffx, "")
                    FnSeqNoGen = objTDll.FnXMLToDS(strRetVal, "").Tables(0).Rows(0)("Value")
                Else
                    strRetVal = .GetNextValue(strUnqID, Purpose, strlocation)
                    FnSeqNoGen = objTDll.FnXMLToDS(strRetVal, "").Tables(0).Rows(0)("Value")
                End If
            End With
        Catch
            Throw
        End Try
    End Function

#End Region

#Region "  FnTaskGroup   "
    Public Function FnTaskGroup(ByRef dsTask As DataSet, ByVal CtlID As String, Optional ByVal yRnEnable As Char = Nothing, Optional ByVal yRnVisible As Char = Nothing, Optional ByVal yRnReadOnly As Char = Nothing, Optional ByVal yRnRowHide As Char = Nothing, Optional ByVal yRnClearCtl As Char = Nothing, Optional ByVal FocusToCtlID As String = Nothing, Optional ByVal IsNewDataRow As Boolean = False)
        Dim intRowCount As Integer, DRow As DataRow
        ' Writes one control's flags into TBLOMTASK. With IsNewDataRow the target index is
        ' Rows.Count, and a row is added so that index exists: a table with 1 row gets index 1 and
        ' a second row, leaving row 0 untouched. Without IsNewDataRow the last row is overwritten,
        ' which fails on an empty table because the index is -1.
        Try
            intRowCount = dsTask.Tables("TBLOMTASK").Rows.Count - 1
            If IsNewDataRow = True Then
                intRowCount = intRowCount + 1
                If dsTask.Tables("TBLOMTASK").Rows.Count <= intRowCount Then
                    DRow = dsTask.Tables("TBLOMTASK").NewRow()
                    dsTask.Tables("TBLOMTASK").Rows.Add(DRow)
                End If
            End If
            dsTask.Tables("TBLOMTASK").Rows(intRowCount).Item("CTLID") = CtlID
            ' An omitted Char flag stays Chr(0), which equals Nothing, and is written as an empty
            ' string. Callers pass "y" or "n", and only the first character is kept.
            If Not yRnEnable = Nothing Then
                dsTask.Tables("TBLOMTASK").Rows(intRowCount).Item("ENABLE") = yRnEnable
            Else
                dsTask.Tables("TBLOMTASK").Rows(intRowCount).Item("ENABLE") = ""
            End If

            If Not yRnVisible = Nothing Then
                dsTask.Tables("TBLOMTASK").Rows(intRowCount).Item("VISIBLE") = yRnVisible
            Else
                dsTask.Tables("TBLOMTASK").Rows(intRowCount).Item("VISIBLE") = ""
            End If

            If Not yRnReadOnly = Nothing Then
                dsTask.Tables("TBLOMTASK").Rows(intRowCount).Item("READONLY") = yRnReadOnly
            Else
                dsTask.Tables("TBLOMTASK").Rows(intRowCount).Item("READONLY") = ""
            End If

            If Not yRnRowHide = Nothing Then
                dsTask.Tables("TBLOMTASK").Rows(intRowCount).Item("ROWHIDE") = yRnRowHide
            Else
                dsTask.Tables("TBLOMTASK").Rows(intRowCount).Item("ROWHIDE") = ""
            End If

            If Not yRnClearCtl = Nothing Then
                dsTask.Tables("TBLOMTASK").Rows(intRowCount).Item("CLEARCTL") = yRnClearCtl
            Else
                dsTask.Tables("TBLOMTASK").Rows(intRowCount).Item("CLEARCTL") = ""
            End If

            ' In Visual Basic an empty string compares equal to Nothing, so an empty focus id also
            ' writes an empty string.
            If Not FocusToCtlID = Nothing Then
                dsTask.Tables("TBLOMTASK").Rows(intRowCount).Item("FOCUSTOCTRL") = FocusToCtlID
            Else
                dsTask.Tables("TBLOMTASK").Rows(intRowCount).Item("FOCUSTOCTRL") = ""
            End If

        Catch
            Throw
        End Try
    End Function

#End Region


#Region "FnSetAutoNum"
    Private Function FnSetAutoNum(ByVal strUnqID As String, ByVal strPurpose As String, ByVal strBrID As String)
        Dim dsRes, dsValue As New DataSet, Value As String
        Dim strVal As String
        With objseq
            ' Takes the next value for the purpose and branch, then hands it back through
            ' SetNextValue. If that answer's Changed is not 0, its Value replaces the one taken
            ' first. With no table or no row the function returns Nothing.
            Try
                dsRes = objTDll.FnXMLToDS(.GetNextValue(strUnqID, strPurpose, strBrID), "")
                If dsRes.Tables.Count > 0 Then
                    If dsRes.Tables(0).Rows.Count > 0 Then
                        Value = dsRes.Tables(0).Rows(0)("Value")
                        dsValue = objTDll.FnXMLToDS(.SetNextValue(strUnqID, Value, strPurpose, "", strBrID), "")
                        If dsValue.Tables(0).Rows(0)("Changed") <> "0" Then Value = dsValue.Tables(0).Rows(0)("Value")
                    End If
                End If
                Return Value
            Catch
                Throw
            Finally

            End Try
        End With

    End Function

#End Region

#Region "function to get autoNumber generation"
    Private Function FnGetAutoNum(ByVal strUnqID As String, ByVal strPurpose As String)
        Dim dsRes, dsValue As New DataSet, Value As String
        Dim strVal As String
        With objseq
            ' Reads only the next value for the purpose, with an empty location. When the first
            ' table has no rows, the function ends without a Return and yields Nothing.
            ' FnFetchFrmDB uses it with SINORREG for new records.
            Try
                dsRes = objTDll.FnXMLToDS(.GetNextValue(strUnqID, strPurpose, ""), "")
                If dsRes.Tables(0).Rows.Count > 0 Then
                    Value = dsRes.Tables(0).Rows(0)("Value")
                    Return Value
                End If
            Catch
                Throw
            Finally

            End Try
        End With

    End Function
#End Region

#Region "Assign"

    Private Function FnAssignAddsToDS(ByVal Purp As String, ByVal KeyFldID As String, ByVal SubID As String, ByVal strAddsXml As String, ByVal AccessdDt As String, ByVal AccessdBy As String, ByVal Oprtn As String) As String
        ' Stamps audit and approval columns onto the ITEMDET table of the given XML and returns it
        ' in attribute form. For NC, GC and A, FnChkApprv is asked whether approval is needed; an
        ' answer of 0 marks the row approved by Auto at AccessdDt. Otherwise NC/GC mark the row
        ' for editing (APPROVE N, SENDTOEDIT Y), while A still marks it approved. MC only records
        ' the modifier and time.
        Try
            Dim dsFinAuth As New DataSet, strChk() As String, dtFind() As DataRow, Dt As New DataTable, i As Integer, strData As String, strChnFld As String, strChnVal As String
            strChk = New String(2) {}
            dsFinAuth = objTDll.FnXMLToDS(strAddsXml, "")
            If Oprtn = "NC" Or Oprtn = "GC" Then
                strChk = objuna.FnChkApprv(strUnqID, StrMnuId)
                If strChk(0) = "0" Then
                    FnAssignToDS(dsFinAuth, "LSTAPPRVDBY", "Auto", "ITEMDET")
                    FnAssignToDS(dsFinAuth, "LSTAPPRVDDT", AccessdDt, "ITEMDET")
                    FnAssignToDS(dsFinAuth, "APPROVE", "Y", "ITEMDET")
                    FnAssignToDS(dsFinAuth, "REJECT", "N", "ITEMDET")
                    FnAssignToDS(dsFinAuth, "SENDTOEDIT", "N", "ITEMDET")
                Else
                    ' Empty values here only create the column, because FnAssignToDS skips writing
                    ' empty strings.
                    FnAssignToDS(dsFinAuth, "LSTAPPRVDBY", "", "ITEMDET")
                    FnAssignToDS(dsFinAuth, "LSTAPPRVDDT", "", "ITEMDET")
                    FnAssignToDS(dsFinAuth, "APPROVE", "N", "ITEMDET")
                    FnAssignToDS(dsFinAuth, "REJECT", "", "ITEMDET")
                    FnAssignToDS(dsFinAuth, "SENDTOEDIT", "Y", "ITEMDET")
                End If
                FnAssignToDS(dsFinAuth, "PURPOSE", Purp, "ITEMDET")
                FnAssignToDS(dsFinAuth, "ID", KeyFldID, "ITEMDET")
                FnAssignToDS(dsFinAuth, "SUBID", SubID, "ITEMDET")
            ElseIf Oprtn = "MC" Then 'Modify Record
                FnAssignToDS(dsFinAuth, "LSTMODBY", AccessdBy, "ITEMDET")
                FnAssignToDS(dsFinAuth, "LSTMODDT", AccessdDt, "ITEMDET")
            ElseIf Oprtn = "A" Then
                strChk = objuna.FnChkApprv(strUnqID, StrMnuId)
                If strChk(0) = "0" Then
                    FnAssignToDS(dsFinAuth, "LSTAPPRVDBY", "Auto", "ITEMDET")
                    FnAssignToDS(dsFinAuth, "LSTAPPRVDDT", AccessdDt, "ITEMDET")
                    FnAssignToDS(dsFinAuth, "APPROVE", "Y", "ITEMDET")
                    FnAssignToDS(dsFinAuth, "REJECT", "N", "ITEMDET")
                    FnAssignToDS(dsFinAuth, "SENDTOEDIT", "N", "ITEMDET")
                Else
                    FnAssignToDS(dsFinAuth, "APPROVE", "Y", "ITEMDET")
                    FnAssignToDS(dsFinAuth, "REJECT", "N", "ITEMDET")
                    FnAssignToDS(dsFinAuth, "SENDTOEDIT", "N", "ITEMDET")
                End If
                FnAssignToDS(dsFinAuth, "PURPOSE", Purp, "ITEMDET")
                FnAssignToDS(dsFinAuth, "ID", KeyFldID, "ITEMDET")
                FnAssignToDS(dsFinAuth, "SUBID", SubID, "ITEMDET")
            End If
            ' Creator and time are stamped for every tag, including tags none of the branches
            ' above handle.
            FnAssignToDS(dsFinAuth, "CRTDBY", AccessdBy, "ITEMDET")
            FnAssignToDS(dsFinAuth, "CRTDDT", AccessdDt, "ITEMDET")
            ' The dataset is returned in attribute form rather than through FnDSToXML, which the
            ' rest of the class uses.
            strData = objTDll.FnXMLInAttrFrmt(dsFinAuth)
            FnAssignAddsToDS = strData
        Catch
            Throw
        End Try
    End Function

    Private Function FnAssignToDS(ByRef DSet As DataSet, ByVal ItmName As String, ByVal ItmVal As String, Optional ByVal TblNumber As String = "0")
        ' Adds the column as a string column if it is absent and writes the value into every row.
        ' If the column exists, only the row at the class field inti is written. An empty value
        ' writes nothing in either case. TblNumber is passed to Tables() as a name, so callers
        ' here pass ITEMDET.
        Try
            If Not DSet.Tables(TblNumber).Columns.Contains(ItmName) Then
                DSet.Tables(TblNumber).Columns.Add(ItmName, System.Type.GetType("System.String"))
                For inti As Integer = 0 To DSet.Tables(TblNumber).Rows.Count - 1
                    If ItmVal <> "" Then
                        DSet.Tables(TblNumber).Rows(inti)(ItmName) = ItmVal.ToString
                    End If
                Next
            Else
                If ItmVal <> "" Then
                    DSet.Tables(TblNumber).Rows(inti)(ItmName) = ItmVal.ToString
                End If
            End If

        Catch ex As Exception
            Throw
        End Try
    End Function

    Private Function FnAssignToDSAdd(ByRef DSet As DataSet, ByVal ItmName As String, ByVal ItmVal As String)
        ' Adds the column to the first table and sets it in row 0. Columns.Add throws if the
        ' column already exists, and the write fails on a table with no rows.
        Try
            DSet.Tables(0).Columns.Add(ItmName, System.Type.GetType("System.String"))
            DSet.Tables(0).Rows(0)(ItmName) = ItmVal.ToString
        Catch ex As Exception
            Throw
        End Try
    End Function

    Private Function FnAssignToDSApp(ByRef DSet As DataSet, ByVal strItmName As String, ByVal strItmVal As String, Optional ByVal StrTblNum As String = "0")
        Dim blnExists As Boolean = False
        ' Checks for the column by an exact name match in a loop and adds it as a string column if
        ' missing. It then writes a non-empty value into every row, whether or not the column was
        ' new.
        Try
            For intj = 0 To DSet.Tables(StrTblNum).Columns.Count - 1
                If DSet.Tables(StrTblNum).Columns(intj).ColumnName = strItmName Then
                    blnExists = True
                    Exit For
                End If
            Next
            If blnExists = False Then
                DSet.Tables(StrTblNum).Columns.Add(strItmName, System.Type.GetType("System.String"))
            End If
            For inti As Integer = 0 To DSet.Tables(StrTblNum).Rows.Count - 1
                If strItmVal <> "" Then
                    DSet.Tables(StrTblNum).Rows(inti)(strItmName) = strItmVal.ToString
                End If
            Next
        Catch
            Throw
        End Try
    End Function

#End Region


End Class

End Namespace
