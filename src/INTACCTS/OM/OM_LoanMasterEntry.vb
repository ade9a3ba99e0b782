' Server-side logic for a loan master entry screen. Each public entry point takes the screen XML
' and parses it through the XML message helper into the entity-variable collection ColnEntVar and
' the dataset dsRtn. It then acts on the operation tag (evOprtnTag) and returns a string array:
' slot 0 holds a status code and slot 1 holds the rebuilt screen XML with any messages added. Most
' entry points first call FnAssgnEvToStr, which fills shared fields (user, menu, branch, language,
' operation, unique key) that later steps read. Database work runs on a connection keyed by
' strUnqID; it is committed or rolled back by outcome and closed in Finally. The task pane
' functions build TBLOMTASK rows that tell the client how to show each control.
#Region "Imports"
Imports System
Imports System.Data
Imports System.Xml
Imports System.Data.SqlClient
Imports System.Collections.Generic
Imports Microsoft.VisualBasic
Imports TTDataAccess.FRW.TTDataAccess
Imports WELNONO.INTACCTS.DAL
Imports WELNONO.WELNONOGEN
Imports WELNONO.INTACCTS.BL

Imports WELNONOFRW
Imports WELNONOFRW.FRW
Imports WELNONOFRW.FRW.CBS_Config
Imports WELNONOFRW.FRW.TTUnAuthorized
Imports WELNONOFRW.FRW.TTAudit
Imports WELNONOFRW.FRW.TTDraft
Imports WELNONOFRW.FRW.TTSeqCreator
Imports WELNONOFRW.FRW.TTDeveloper
Imports WELNONOFRW.FRW.TTDString
Imports WELNONOFRW.FRW.TTXMLMessage
Imports WELNONO.FRW.AL_Core
Imports WELNONO.FRW.Rep_Core
Imports WELNONO.FRW.OM_Core
Imports WELNONO.DAL_WELNONO


#End Region


Namespace INTACCTS.OM
Public Class OM_LoanMasterEntry

#Region "Constructor"

    ''' <summary>
    ''' Helper objects created once per instance. Several share a type and are used interchangeably:
    ''' objTDll, objTheDll and objTTDepr are all StrManip; objBSyGen, objWELNONOGEN and objBSGen are
    ''' all clsWELNONOGEN; objDAL and objadd are both DAL_LoanMasterEntry. Changing one of them does
    ''' not affect the others.
    ''' </summary>
    Dim objBbkConfig As New CBS_Config.CBS_Config
    Dim objuna As New TTUnAuthorized.TTUnAuthorized
    Dim objBL As New BL_LoanMasterEntry
    Dim objBSyGen As New WELNONOGEN.clsWELNONOGEN
    Dim objdraft As New TTDraft.DAL_Draft
    Dim objDAL As New DAL_LoanMasterEntry
    Dim ObjWELNONO As New DAL_WELNONO.clsWELNONO
    Dim objTDll As New StrManip
    Dim objTheDll As New StrManip
    Dim objWELNONOGEN As New WELNONOGEN.clsWELNONOGEN
    Dim objXMLMsg As New TTXMLMessage.clsXMLMessage
    ''' <summary>
    ''' Connection and transaction manager keyed by the unique id string. Each database method opens
    ''' through it, commits or rolls back by that same key, and closes the connection in its Finally
    ''' block.
    ''' </summary>
    Dim objtxn As New TTDataAccess.FRW.TTDataAccess.DAComCon
    Dim objsys As New DAL_WELNONO.clsWELNONO
    ''' <summary>
    ''' Sequence generator used by FnSeqNoGen, FnSetAutoNum and FnGetAutoNum to produce loan numbers
    ''' per purpose and branch.
    ''' </summary>
    Dim objseq As New DAComCon_SeqCreator
    Dim objUnAuth As New TTUnAuthorized.TTUnAuthorized
    Dim objBSGen As New WELNONOGEN.clsWELNONOGEN
    Dim objadd As New DAL_LoanMasterEntry


    Dim objTTDepr As New StrManip
    Dim objBConfg As New CBS_Config.CBS_Config
    ''' <summary>
    ''' Interest parameter helper; FnGetROI and FnGetAcctROI return a status in slot 0 and rate XML
    ''' in slot 1.
    ''' </summary>
    Dim ObjIntParam As New clsintparam



    ''' <summary>
    ''' Entity variables (ev* values such as evUsrId and evOprtnTag) parsed from the screen XML by
    ''' FuncGetXMLString. FnRtnEntColValue reads them, FnChngEntColValues rewrites them, and
    ''' FuncSetXMLString writes them back into the returned XML.
    ''' </summary>
    Dim ColnEntVar() As Collection
    Dim dsOM As DataSet


#End Region

#Region "Used Declarations"
    Dim _ParentMnuId As String
    ''' <summary>
    ''' Schema passed to every FuncGetXMLString call and copied to objBL.ScrXmlSchema; it is set
    ''' through the ScrXmlSchema property.
    ''' </summary>
    Dim _ScrXmlSchema As String
    Dim _ParentXML As String
    Dim strScrChangXML As String
    Dim _ScrXmlCaption As String

    Dim _ParentScrId As String
    Dim strCrtdBy As String
    Dim StrMnuId As String
    Dim strerrmsg1 As String
    Dim SelectedItems As String
    Dim StrChrgId As String
    Dim strapprove As String
    Dim StrBrId As String
    Dim strSlNo As String
    Dim strchecksum As String
    Dim StrCommitFld As String
    Dim stradd As String
    Dim strCrtdDtTime As String
    Dim strerrmsg As String
    Dim strlang As String
    Dim strTblName As String
    ''' <summary>
    ''' Operation tag read from evOprtnTag; it selects the branch in FnSetToDB, FnFetchFrmDB and
    ''' FnCallFrmUIEvent.
    ''' </summary>
    Dim strOPRTN As String
    ''' <summary>
    ''' Connection and transaction key built in FnAssgnEvToStr from user id, menu id and date-time
    ''' with spaces removed. The same string must reach create, commit, rollback and close, or those
    ''' calls target a different connection.
    ''' </summary>
    Dim strUnqID As String
    ''' <summary>
    ''' Key for the unauthorised-record store, LonId and LonType joined by a pipe; for example LonId
    ''' L7 and LonType A give "L7|A".
    ''' </summary>
    Dim strScrMnVal As String
    Dim strMsgID As String

    Dim StrFldNm As String
    Dim StrtblNm As String

    Dim mode As String
    Dim strconn As String
    Dim StrDispFld As String
    Dim strSellerCode As String
    Dim StrMsgParam As String
    Dim strscreenxml As String
    Dim StrOprBrId As String
    Dim strtxnflag As String
    Dim strScrID As String
    Dim strPKID As String

    Dim tranmode1 As Boolean
    Dim tranmode2 As Boolean

    ''' <summary>
    ''' Working dataset for the screen tables (HO_tLoanMstEnt, TBLCONTROL, TBLCONTROLDEF). Methods
    ''' fill or change it and serialise it back into the returned XML.
    ''' </summary>
    Dim dsRtn As New DataSet
    Dim dsBy As New DataSet
    ''' <summary>
    ''' Second parse target filled by FnAssgnEvToStr; some steps read loan values from ds while
    ''' writing results into dsRtn.
    ''' </summary>
    Dim ds As New DataSet
    Dim DsSel As New DataSet
    Dim dss As New DataSet
    Dim dsdraft As New DataSet
    Dim dsChrgTmp As New DataSet
    Dim dsnew As New DataSet
    Dim DsObj As New DataSet
    Dim dsAddRef As New DataSet
    Dim dsAdd As New DataSet
    Dim dsDesc As New DataSet
    Dim dssnew As New DataSet
    Dim dssupd As New DataSet
    Dim dsreturn As New DataSet

    Dim DRW As DataRow
    Dim dradd As DataRow
    ''' <summary>
    ''' Shared result array: slot 0 is a status code and slot 1 is the screen XML. FnInitPage,
    ''' FnDeleteFrmDB and FnCallFrmUIEvent declare a local StrRet that hides this field.
    ''' </summary>
    Dim StrRet(2) As String
    Dim StrUnRet(2) As String
    Dim StrAddRet(2) As String
    Dim StrRetLcl(2) As String
    Dim strChargeID(2) As String
    Dim Ret(2) As String
    Dim RetDesc(2) As String
    ''' <summary>
    ''' Shared array for results from the data-access and unauthorised-store calls, with status in
    ''' slot 0 and an XML payload or message in slot 1; most calls replace the whole array.
    ''' </summary>
    Dim strLclRet(2) As String
    Dim strAppRet(2) As String
    Dim StrSelChkLstItems() As String
    Dim inti As Integer
    Dim IntVald As Integer
    Dim strScrMVal As String
    Dim strIntRate(2) As String
    Dim stropbrid As String
    Dim strAcctID As String
    Dim strAccparam(2) As String
    ''' <summary>
    ''' Product id holder; only index 1 is used. FnChkChildApproval, FnRtnListItem and
    ''' FnCallFrmUIEvent all write it.
    ''' </summary>
    Dim strPrdId(1) As String

#End Region

#Region " Save to XML "


    ''' <summary>
    ''' Prepares the initial page. It parses the XML into a local dataset through FnAssgnEvToStr so
    ''' the shared fields get set, then parses again into dsRtn. It stamps the operating branch and
    ''' returns "-1" with the rebuilt XML.
    ''' </summary>
    Public Function FnInitPage(ByVal strXml As String, Optional ByVal AllowOverride As Boolean = False) As String()

        Try

            Dim ds As New DataSet
            Dim StrRet(2) As String

            ds.DataSetName = "DETAIL"
            FnAssgnEvToStr(strXml, ColnEntVar, ds)
            objXMLMsg.FuncGetXMLString(strXml, ColnEntVar, dsRtn, strerrmsg, _ScrXmlSchema)
            ' The page control table needs the operating branch. TBLCONTROL must have at least one
            ' row, or this index throws and the error is rethrown.
            dsRtn.Tables("TBLCONTROL").Rows(0).Item("OprBrID") = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evBrId")

            StrRet(0) = "-1"
            StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg)
            Return StrRet

        Catch

            ' A bare Throw rethrows with the original stack trace; the same pattern is used in
            ' every method here.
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
    ''' FnSetToDB overwrites the backing field with evScrId, so a value set through this property is
    ''' replaced once a save starts.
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
    ''' Parses the screen XML into DS and the shared ColnEntVar, loads the connection string, and
    ''' copies the common entity variables into fields. It writes ColnEntVar directly; every caller
    ''' passes that same field as Coln. The function ends without a Return, so callers use it only
    ''' for its side effects.
    ''' </summary>
    Private Function FnAssgnEvToStr(ByVal strXML As String, ByRef Coln() As Collection, ByRef DS As DataSet)
        Try
            objXMLMsg.FuncGetXMLString(strXML, ColnEntVar, DS, strerrmsg, _ScrXmlSchema)
            ' The connection string used later by FnRtnListItem and by the first connection in
            ' FnCallFrmUIEvent.
            strconn = objBbkConfig.GetCnStr

            StrMnuId = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evMnuId")
            strCrtdBy = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evUsrId")
            strCrtdDtTime = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evDateTime")
            strlang = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evUsrBrwLang")
            strOPRTN = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evOprtnTag")
            StrOprBrId = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evBrId")
            strScrID = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evScrId")
            ' Example: user "U1", menu "M5" and date-time "T 9" concatenate to "U1M5T 9", which
            ' the next line turns into "U1M5T9".
            strUnqID = strCrtdBy & StrMnuId & strCrtdDtTime
            strUnqID = Replace(strUnqID, " ", "")
        Catch ex As Exception
            Throw
        End Try
    End Function

#End Region

#Region "Save To DB"


    ''' <summary>
    ''' Saves the loan according to the operation tag. NC/GC create a record, A approves, R rejects
    ''' and MC modifies. Each path opens one connection keyed by strUnqID, calls the data-access
    ''' layer, and then commits or rolls back with a resource message added to strerrmsg. NF/GF do
    ''' no database work. The Finally block closes the connection on every exit, including the
    ''' Returns inside the cases.
    ''' </summary>
    Public Function FnSetToDB(ByVal strXml As String, ByVal AllowOverride As String) As String()
        Try
            Dim StrRetVal(2) As String
            Dim ds1, ds2 As New DataSet
            Dim dsNewLastMod, dsNewFields As New DataSet
            Dim strFlag As String

            strFlag = "0"
            StrCommitFld = "-1"
            FnAssgnEvToStr(strXml, ColnEntVar, ds)
            objXMLMsg.FuncGetXMLString(strXml, ColnEntVar, dsRtn, strerrmsg, _ScrXmlSchema)
            Dim strOrgLonId As String
            ' HO_tLoanMstEnt must hold at least one row; LonId, LonType and LonAcctNo are read
            ' from row 0 in each path.
            strOrgLonId = dsRtn.Tables("HO_tLoanMstEnt").Rows(0).Item("LonId")

            Dim strAcctDesc, strConstCode As String
            strTblName = dsRtn.Tables(0).TableName
            StrDispFld = dsRtn.Tables("HO_tLoanMstEnt").Rows(0).Item("LonId")
            ' Builds the unauthorised-store key from LonId and LonType, for example "L7|A". The
            ' description strAcctIdDescr below is built the same way.
            strScrMnVal = dsRtn.Tables("HO_tLoanMstEnt").Rows(0).Item("LonId") & "|" & dsRtn.Tables("HO_tLoanMstEnt").Rows(0).Item("LonType")
            strTblName = dsRtn.Tables(0).TableName
            ' The screen id becomes the parent menu id for the unauthorised store and the
            ' originating screen id passed on for audit.
            _ParentMnuId = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evScrId")
            Dim strAcctIdDescr As String
            strAcctIdDescr = dsRtn.Tables("HO_tLoanMstEnt").Rows(0).Item("LonId") & "|" & dsRtn.Tables("HO_tLoanMstEnt").Rows(0).Item("LonType")
            Dim strDBDte As String
            strDBDte = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evBusnsDt")
            Dim stredUsrId As String
            stredUsrId = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evUsrId")

            Dim evOrgScrId, evUsrId, evBrId As String
            ''default values for evScrd and evUsrId for Audit Trail
            evOrgScrId = _ParentMnuId
            evUsrId = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evUsrId")
            evBrId = StrOprBrId
            ' The connection opens before the Select, so every case runs in the same transaction
            ' key; the Boolean result is kept in tranmode1.
            tranmode1 = objtxn.FuncCreateConnection(strUnqID, strconn)

            Select Case strOPRTN

                ' NC creates and GC only rolls back. Both first place the screen under the parent
                ' menu in the unauthorised store when a parent menu id exists.
                Case "NC", "GC"

                    Dim strXml1 As String
                    strXml1 = objTDll.FnDSToXML(dsRtn)
                    If _ParentMnuId <> "" Then
                        ' The screen XML is inserted under the parent menu only when the fetch for
                        ' this key reports "0".
                        Ret = objUnAuth.FnFetchFrmUnAuth(strUnqID, _ParentMnuId, strScrMnVal, StrOprBrId)
                        If Ret(0) = "0" Then
                            Ret = objUnAuth.FnInsertUnAuth(strUnqID, _ParentMnuId, strScrMnVal, StrOprBrId, strAcctIdDescr, stredUsrId, strDBDte, strXml1)
                        End If
                    End If

                    If strOPRTN = "NC" Then

                        ' NC checks the account status first; the insert result in strLclRet then
                        ' decides commit or rollback below.
                        Ret = objDAL.FunCheckAcctStatus(strXml1, strUnqID, evBrId)
                        strLclRet = objDAL.FunINT_sHOLoanMstEnt(strXml1, strUnqID, evBrId)
                    Else

                        ' GC makes no insert: it adds V064 and rolls back at once.
                        strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "V064", "Process", objTDll.FNReadResource("V064", strlang, "MSG"), "")
                        objtxn.FuncRollbackTransaction(strUnqID)
                    End If

                    ' StrRet(0) is "-1" with P006 after commit and "0" with V064 after rollback.
                    If strLclRet(0) = "-1" Then
                        StrRet(0) = "-1"
                        strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P006", "Process", objTDll.FNReadResource("P006", strlang, "MSG"), "")
                        objtxn.FuncCommitTransaction(strUnqID)
                    Else
                        StrRet(0) = "0"
                        strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "V064", "Process", objTDll.FNReadResource("V064", strlang, "MSG"), "")
                        objtxn.FuncRollbackTransaction(strUnqID)
                    End If

                    ' Slot 1 carries the rebuilt screen with every message added above.
                    StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg)
                    Return StrRet

                ' Approval first goes through the unauthorised store's FnApprove. Result codes 0,
                ' 1 and 5 go on to the staff loan approval in the database. Codes 2, 3 and 4 map
                ' to messages P014, P007 and V040 with status "0".
                Case "A"
                    Dim strtype, razno, strXMLA As String
                    strtype = dsRtn.Tables("HO_tLoanMstEnt").Rows(0).Item("LonType")
                    razno = dsRtn.Tables("HO_tLoanMstEnt").Rows(0).Item("LonAcctNo")
                    strXMLA = objTDll.FnDSToXML(dsRtn)


                    Dim straprrec As String
                    Dim arrAprvReslt() As String

                    arrAprvReslt = objUnAuth.FnApprove(strUnqID, StrMnuId, strScrMnVal, StrOprBrId, evUsrId, strDBDte)


                    ' Example: FnApprove returning "1" runs FnApproveStaffloan; returning "3"
                    ' skips it and reports P007.
                    If ((arrAprvReslt(0) = "0") Or (arrAprvReslt(0) = "1") Or (arrAprvReslt(0) = "5")) Then

                        strLclRet = objDAL.FnApproveStaffloan(strUnqID, strtype, strOrgLonId, evOrgScrId, razno, strScrMnVal, strXMLA, evBrId)


                        ' Here "-1" from FnApproveStaffloan leads to E001 and rollback, and any
                        ' other value commits with P003. This is the opposite of the NC path,
                        ' where "-1" commits.
                        If strLclRet(0) = "-1" Then
                            StrRet(0) = "0"
                            strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "E001", "Error", objTDll.FNReadResource("E001", strlang, "MSG"), "")
                            objtxn.FuncRollbackTransaction(strUnqID)
                        Else
                            StrRet(0) = "-1"
                            strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P003", "Process", objTDll.FNReadResource("P003", strlang, "MSG"), "")
                            objtxn.FuncCommitTransaction(strUnqID)
                        End If
                    ElseIf (arrAprvReslt(0) = "2") Then
                        straprrec = "P014"
                    ElseIf (arrAprvReslt(0) = "3") Then
                        straprrec = "P007"
                    ElseIf (arrAprvReslt(0) = "4") Then
                        straprrec = "V040"
                    End If

                    ' For codes 0, 1 and 5, straprrec stays Nothing; VB compares Nothing as equal
                    ' to "", so no message is added and StrRet(0) keeps the value set above.
                    If straprrec <> "" Then
                        StrRet(0) = "0"
                        strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, straprrec, "Process", objTDll.FNReadResource(straprrec, strlang, "MSG"), "")
                    End If
                    StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg)
                    Return StrRet

                ' Rejection passes type, LonId, originating screen, account number and key to
                ' FnRejectStaffloan. "-1" commits; anything else rolls back with P004.
                Case "R"
                    Dim strtype, razno, strXMLR As String
                    strtype = dsRtn.Tables("HO_tLoanMstEnt").Rows(0).Item("LonType")
                    razno = dsRtn.Tables("HO_tLoanMstEnt").Rows(0).Item("LonAcctNo")
                    strXMLR = objTDll.FnDSToXML(dsRtn)

                    strLclRet = objDAL.FnRejectStaffloan(strUnqID, evBrId, strtype, strOrgLonId, evOrgScrId, razno, strScrMnVal)

                    If strLclRet(0) = "-1" Then
                        StrRet(0) = "-1"
                        strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P020", "Process", objTDll.FNReadResource("P001", strlang, "MSG"), "")
                        objtxn.FuncCommitTransaction(strUnqID)
                    Else
                        StrRet(0) = "0"
                        strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P004", "Process", objTDll.FNReadResource("P004", strlang, "MSG"), "")
                        objtxn.FuncRollbackTransaction(strUnqID)
                    End If
                    StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg)
                    Return StrRet

                ' Modification records the screen in the unauthorised store and then writes the
                ' change. Both old and new values are serialised from the same dsRtn, so they
                ' carry identical XML.
                Case "MC"
                    Dim strOldValue, strNewValue As String
                    Dim StrChkLstItems As String
                    strNewValue = objTDll.FnDSToXML(dsRtn)
                    strOldValue = objTDll.FnDSToXML(dsRtn)

                    ' With a parent menu and no existing record ("0"), the entry goes under the
                    ' parent menu. If that insert returns "-1", a second insert is made under the
                    ' screen's own menu. In every other case the entry goes only under the
                    ' screen's own menu.
                    If _ParentMnuId <> "" Then
                        strLclRet = objUnAuth.FnFetchFrmUnAuth(strUnqID, _ParentMnuId, strScrMnVal, StrOprBrId)
                        If strLclRet(0) = "0" Then
                            strLclRet = objUnAuth.FnInsertUnAuth(strUnqID, _ParentMnuId, strScrMnVal, StrOprBrId, strAcctIdDescr, evUsrId, strDBDte, strOldValue)
                            If strLclRet(0) = "-1" Then
                                strLclRet = objUnAuth.FnInsertUnAuth(strUnqID, StrMnuId, strScrMnVal, StrOprBrId, strAcctIdDescr, evUsrId, strDBDte, strOldValue)
                                If strLclRet(0) <> "-1" Then
                                    StrChkLstItems = "0"   ''inserted successfully in the child level
                                End If
                            Else
                                StrChkLstItems = "0"    ''refresh all options in this screen
                            End If
                        Else
                            strLclRet = objUnAuth.FnInsertUnAuth(strUnqID, StrMnuId, strScrMnVal, StrOprBrId, strAcctIdDescr, evUsrId, strDBDte, strOldValue)
                            If strLclRet(0) <> "-1" Then
                                StrChkLstItems = "0"  ''inserted successfully in the child level
                            End If
                        End If
                    Else
                        strLclRet = objUnAuth.FnInsertUnAuth(strUnqID, StrMnuId, strScrMnVal, StrOprBrId, strAcctIdDescr, evUsrId, strDBDte, strOldValue)
                        If strLclRet(0) <> "-1" Then
                            StrChkLstItems = "0" ''inserted successfully in the child level
                        End If
                    End If

                    ' The modification result alone decides commit ("-1") or rollback.
                    strLclRet = objDAL.FuncINT_sModHOLoanMstEnt(strNewValue, strUnqID)
                    If strLclRet(0) = "-1" Then
                        StrRet(0) = "-1"
                        strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P020", "Process", objTDll.FNReadResource("P001", strlang, "MSG"), "")
                        objtxn.FuncCommitTransaction(strUnqID)

                    Else

                        StrRet(0) = "0"
                        strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P020", "Process", objTDll.FNReadResource("P001", strlang, "MSG"), "")
                        objtxn.FuncRollbackTransaction(strUnqID)

                    End If
                    StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg)
                    Return StrRet
                ' NF/GF, and any tag not listed, reach the Return after the Select with StrRet as
                ' it stands. StrRet is the shared field, so slot 0 holds whatever an earlier call
                ' left.
                Case "NF", "GF"


            End Select

            Return StrRet

        Catch
            Throw
        Finally
            ' Runs after every Return above, so the connection key opened at the start is closed
            ' on success, failure and exception.
            objtxn.FuncCloseConnection(strUnqID)
        End Try
    End Function


    ''' <summary>
    ''' Reads branch, product and account from the first rows of CUS_tCusMst and CUS_tShrAcctMst,
    ''' storing branch and product in shared fields, so both tables must have rows. When
    ''' strLclRet(0) is "0", its slot 1 becomes strerrmsg.
    ''' </summary>
    Public Function FnChkChildApproval(ByVal strUnqID As String, ByVal ds As DataSet, ByRef strLclRet() As String) As String()
        Dim dsChkLst As DataSet
        Dim intindex, intloop As Integer

        Dim strStatusCode, strMsg, strStatusFlag, Arry() As String
        Dim strDepositType, strCustId, strLgnCrtdUsrLvl As String
        Dim strXMLRtn As String
        Dim strOprBr, strAcctId As String
        Dim strBusDate As String
        Try
            Arry = New String(2) {}
            strBusDate = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evBusnsDt")
            StrBrId = ds.Tables("CUS_tCusMst").Rows(0).Item("BrID")
            strPrdId(1) = ds.Tables("CUS_tShrAcctMst").Rows(0).Item("PrdID")
            strAcctId = ds.Tables("CUS_tShrAcctMst").Rows(0).Item("AcctID")
            If strLclRet(0) = "0" Then
                strerrmsg = strLclRet(1)
            End If

            dsChkLst = New DataSet
            ' For each row of the error-list dataset, the resource text for ERRORNO is looked up,
            ' its parameters are filled from VALUE, and it is added as an ERROR message. strLclRet
            ' stays in step after each row.
            If Arry(0) = "0" Then
                dsChkLst = objTDll.FnXMLToDS(Arry(1), "")
                intindex = dsChkLst.Tables(0).Rows.Count - 1
                For intloop = 0 To intindex
                    strLclRet(0) = Arry(0)
                    strerrmsg1 = objTDll.FNReadResource(dsChkLst.Tables(0).Rows(intloop).Item("ERRORNO"), strlang, "MSG")
                    strMsg = WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage.FnAssgnMsgParam(dsChkLst.Tables(0).Rows(intloop).Item("VALUE"), strerrmsg1)
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, dsChkLst.Tables(0).Rows(intloop).Item("ERRORNO"), "ERROR", strMsg, "")
                    strLclRet(1) = strerrmsg
                Next
            End If


        Catch ex As Exception
            Throw
        End Try
    End Function


#End Region

#Region " Fetch From DB "


    ''' <summary>
    ''' Loads screen data by operation tag. N assigns a new loan id and rate, U reloads a pending
    ''' unauthorised entry, M/H/G load a saved loan for change, and V loads a loan for verification.
    ''' M/H/G and V return inside their cases. Only N, U and unlisted tags reach the end, where the
    ''' check-list load task is set and the XML is rebuilt.
    ''' </summary>
    Public Function FnFetchFrmDB(ByVal strXml As String, Optional ByVal AllowOverride As Boolean = False) As String()

        Try

            Dim dsTmp As DataSet
            Dim dt1, dt2, dt3 As DataTable

            Dim strWhere, strAcctId, StrAcctDesc, strBrCode, StrAcctCurr, strtype, strlonacctno, demandno As String
            Dim strIntDepoAcct, strUIDAcct As String

            FnAssgnEvToStr(strXml, ColnEntVar, ds)
            objXMLMsg.FuncGetXMLString(strXml, ColnEntVar, dsRtn, strerrmsg, _ScrXmlSchema)
            strBrCode = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBrId")
            Dim strDate As String
            strDate = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evBusnsDt")
            strtype = dsRtn.Tables("HO_tLoanMstEnt").Rows(0).Item("LonType")
            ' The loan id is read from ds, while the type above comes from dsRtn; both are parsed
            ' from the same XML.
            strlonacctno = ds.Tables("HO_tLoanMstEnt").Rows(0).Item("LonId")

            strconn = objBConfg.GetCnStr
            objtxn.FuncCreateConnection(strUnqID, strconn)
            objBL.ScrXmlSchema = _ScrXmlSchema

            Select Case strOPRTN

                Case "N"

                    Dim strPurp As String
                    ' The loan type gives the sequence purpose used to number new loans.
                    strPurp = objDAL.FnGetPurpose(strUnqID, strtype, AllowOverride)

                    ' The new LonID is the sequence's next value, read through FnGetAutoNum, which
                    ' does not call SetNextValue.
                    dsRtn.Tables("HO_tLoanMstEnt").Rows(0).Item("LonID") = FnGetAutoNum(strUnqID, strPurp, strBrCode)
                    ' Months and days go through FnChkDBNull; an empty string becomes 0. Example:
                    ' PrinRecPerdMnths "" passes 0, while "12" passes the original 12.
                    strIntRate = ObjIntParam.FnGetROI(strUnqID, ds.Tables("HO_tLoanMstEnt").Rows(0).Item("LonType"), strDate, "0", IIf(FnChkDBNull(ds.Tables("HO_tLoanMstEnt").Rows(0).Item("PrinRecPerdMnths"), "Int32") = "", 0, ds.Tables("HO_tLoanMstEnt").Rows(0).Item("PrinRecPerdMnths")), IIf(FnChkDBNull(ds.Tables("HO_tLoanMstEnt").Rows(0).Item("PrinRecPerdDays"), "Int32") = "", 0, ds.Tables("HO_tLoanMstEnt").Rows(0).Item("PrinRecPerdDays")), FnChkDBNull(ds.Tables("HO_tLoanMstEnt").Rows(0).Item("LonAmt"), "Int32"), "", "", "")
                    ds.Tables("HO_tLoanMstEnt").Rows(0).Item("ROI") = "0.00"

                    ' The rate lookup succeeded when slot 0 is -1. The rate XML is then written
                    ' into ROI in attribute format; if the rate is empty or the lookup failed, ROI
                    ' falls back to "0.00".
                    If strIntRate(0) = -1 Then

                        dsTmp = objTDll.FnXMLToDS(strIntRate(1), "")
                        If dsTmp.Tables.Count > 0 Then
                            dsRtn.Tables("HO_tLoanMstEnt").Rows(0).Item("ROI") = objTDll.FnXMLInAttrFrmt(dsTmp)
                        Else
                            dsRtn.Tables("HO_tLoanMstEnt").Rows(0).Item("ROI") = "0.00"
                        End If

                    Else
                        dsRtn.Tables("HO_tLoanMstEnt").Rows(0).Item("ROI") = "0.00"
                    End If


                    StrRet(0) = "-1"
                ' HDU_PK_ID in TBLCONTROLDEF identifies the pending unauthorised entry to reopen.
                Case "U"
                    Dim UnAuthXml As String
                    UnAuthXml = dsRtn.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID")

                    Dim arrUnAuth() As String
                    arrUnAuth = objUnAuth.FnGETUnAuth(strUnqID, UnAuthXml)


                    If arrUnAuth(0) = "-1" Then
                        ' The store returns a result table whose first cell holds the saved screen
                        ' XML. That XML is parsed a second time and replaces dsRtn entirely, so
                        ' the screen shows the stored values.
                        dsRtn = objTTDepr.FnXMLToDS(arrUnAuth(1), "")
                        dsRtn = objTTDepr.FnXMLToDS(dsRtn.Tables(0).Rows(0).Item(0), "")
                        StrRet(0) = "-1"
                    Else
                        strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "V017", "PROCESS", objTTDepr.FNReadResource("V017", strlang, "MSG"), "")
                        StrRet(0) = "0"

                    End If

                Case "M", "H", "G"

                    strWhere = objDAL.FnWherForModStaffloan(strUnqID, strtype, strlonacctno)
                    strWhere = "-1"

                    If strWhere = "-1" Then
                        ' Loads the saved loan by type and LonId. On "-1", the first row of result
                        ' table "table" is copied field by field into HO_tLoanMstEnt; any column
                        ' added to the screen must also be copied here.
                        StrRet = objDAL.FuncINT_sViewLoanMstEnt(strUnqID, strtype, strlonacctno, AllowOverride)
                        If StrRet(0) = "-1" Then
                            dsAdd = New DataSet
                            dsAdd = objTDll.FnXMLToDS(StrRet(1), "")

                            dsRtn.Tables("HO_tLoanMstEnt").Rows(0).Item("LSONo") = dsAdd.Tables("table").Rows(0).Item("LSONo")
                            dsRtn.Tables("HO_tLoanMstEnt").Rows(0).Item("LonAcctNo") = dsAdd.Tables("table").Rows(0).Item("LonAcctNo")
                            dsRtn.Tables("HO_tLoanMstEnt").Rows(0).Item("LSODte") = dsAdd.Tables("table").Rows(0).Item("LSODte")
                            dsRtn.Tables("HO_tLoanMstEnt").Rows(0).Item("Name") = dsAdd.Tables("table").Rows(0).Item("Name")
                            dsRtn.Tables("HO_tLoanMstEnt").Rows(0).Item("BrName") = dsAdd.Tables("table").Rows(0).Item("BrName")
                            dsRtn.Tables("HO_tLoanMstEnt").Rows(0).Item("Street") = dsAdd.Tables("table").Rows(0).Item("Street")
                            dsRtn.Tables("HO_tLoanMstEnt").Rows(0).Item("City") = dsAdd.Tables("table").Rows(0).Item("City")
                            dsRtn.Tables("HO_tLoanMstEnt").Rows(0).Item("State") = dsAdd.Tables("table").Rows(0).Item("State")
                            dsRtn.Tables("HO_tLoanMstEnt").Rows(0).Item("Pincode") = dsAdd.Tables("table").Rows(0).Item("Pincode")
                            dsRtn.Tables("HO_tLoanMstEnt").Rows(0).Item("Phone") = dsAdd.Tables("table").Rows(0).Item("Phone")
                            dsRtn.Tables("HO_tLoanMstEnt").Rows(0).Item("LonAmt") = dsAdd.Tables("table").Rows(0).Item("LonAmt")
                            dsRtn.Tables("HO_tLoanMstEnt").Rows(0).Item("LonDte") = dsAdd.Tables("table").Rows(0).Item("LonDte")
                            dsRtn.Tables("HO_tLoanMstEnt").Rows(0).Item("VehType") = dsAdd.Tables("table").Rows(0).Item("VehType")
                            dsRtn.Tables("HO_tLoanMstEnt").Rows(0).Item("RecType") = dsAdd.Tables("table").Rows(0).Item("RecType")
                            dsRtn.Tables("HO_tLoanMstEnt").Rows(0).Item("RepayPerd") = dsAdd.Tables("table").Rows(0).Item("RepayPerd")
                            dsRtn.Tables("HO_tLoanMstEnt").Rows(0).Item("PrinRecPerdMnths") = dsAdd.Tables("table").Rows(0).Item("PrinRecPerdMnths")
                            dsRtn.Tables("HO_tLoanMstEnt").Rows(0).Item("PrinRecPerdYrs") = dsAdd.Tables("table").Rows(0).Item("PrinRecPerdYrs")
                            dsRtn.Tables("HO_tLoanMstEnt").Rows(0).Item("PrinRecPerdDays") = dsAdd.Tables("table").Rows(0).Item("PrinRecPerdDays")
                            dsRtn.Tables("HO_tLoanMstEnt").Rows(0).Item("IntRecPerd") = dsAdd.Tables("table").Rows(0).Item("IntRecPerd")

                            dsRtn.Tables("HO_tLoanMstEnt").Rows(0).Item("ROI") = dsAdd.Tables("table").Rows(0).Item("ROI")
                            dsRtn.Tables("HO_tLoanMstEnt").Rows(0).Item("PrinInstAmt") = dsAdd.Tables("table").Rows(0).Item("PrinInstAmt")
                            dsRtn.Tables("HO_tLoanMstEnt").Rows(0).Item("IntInstAmt") = dsAdd.Tables("table").Rows(0).Item("IntInstAmt")
                            dsRtn.Tables("HO_tLoanMstEnt").Rows(0).Item("MoratPrdMnth") = dsAdd.Tables("table").Rows(0).Item("MoratPrdMnth")
                            dsRtn.Tables("HO_tLoanMstEnt").Rows(0).Item("MoratPrdDays") = dsAdd.Tables("table").Rows(0).Item("MoratPrdDays")
                            dsRtn.Tables("HO_tLoanMstEnt").Rows(0).Item("LonExpyDte") = dsAdd.Tables("table").Rows(0).Item("LonExpyDte")
                            dsRtn.Tables("HO_tLoanMstEnt").Rows(0).Item("PrinRecStrtDte") = dsAdd.Tables("table").Rows(0).Item("PrinRecStrtDte")
                            dsRtn.Tables("HO_tLoanMstEnt").Rows(0).Item("IntRecStrtDte") = dsAdd.Tables("table").Rows(0).Item("IntRecStrtDte")
                            dsRtn.Tables("HO_tLoanMstEnt").Rows(0).Item("Remarks") = dsAdd.Tables("table").Rows(0).Item("Remarks")
                        End If

                        ' "0" means no record: V017 is added and status "1" returned. Any other
                        ' status is returned unchanged with the filled screen.
                        If StrRet(0) = "0" Then
                            strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "V017", "VALIDATION", objTDll.FNReadResource("V017", strlang, "MSG"), "")
                            StrRet(0) = "1"
                            StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg)
                            Return StrRet
                        Else
                            strLclRet(0) = "-1"
                            StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg)
                            Return StrRet
                        End If
                    Else
                        strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "V194", "VALIDATION", objTTDepr.FNReadResource("V038", "en-US", "MSG"), "")
                        StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg)
                        StrRet(0) = "0"
                        Return StrRet
                    End If


                ' Verification loads through the separate DAL instance objadd. It runs only when
                ' FnWherApprViewStaffLoan returns "-1" for type, LonId and account number.
                Case "V"


                    Dim straccno As String
                    straccno = dsRtn.Tables("HO_tLoanMstEnt").Rows(0).Item("LonAcctNo")

                    strWhere = objDAL.FnWherApprViewStaffLoan(strUnqID, strtype, strlonacctno, straccno)

                    If strWhere = "-1" Then

                        strLclRet = objadd.FuncINT_sViewLoanMstEnt(strUnqID, strtype, strlonacctno, AllowOverride)
                        If strLclRet(0) = "-1" Then
                            dsAdd = objTDll.FnXMLToDS(strLclRet(1), "")

                            dsRtn.Tables("HO_tLoanMstEnt").Rows(0).Item("LonAcctNo") = dsAdd.Tables("table").Rows(0).Item("LonAcctNo")
                            dsRtn.Tables("HO_tLoanMstEnt").Rows(0).Item("LSONo") = dsAdd.Tables("table").Rows(0).Item("LSONo")
                            dsRtn.Tables("HO_tLoanMstEnt").Rows(0).Item("LSODte") = dsAdd.Tables("table").Rows(0).Item("LSODte")
                            dsRtn.Tables("HO_tLoanMstEnt").Rows(0).Item("Name") = dsAdd.Tables("table").Rows(0).Item("Name")
                            dsRtn.Tables("HO_tLoanMstEnt").Rows(0).Item("BrName") = dsAdd.Tables("table").Rows(0).Item("BrName")
                            dsRtn.Tables("HO_tLoanMstEnt").Rows(0).Item("Street") = dsAdd.Tables("table").Rows(0).Item("Street")
                            dsRtn.Tables("HO_tLoanMstEnt").Rows(0).Item("City") = dsAdd.Tables("table").Rows(0).Item("City")
                            dsRtn.Tables("HO_tLoanMstEnt").Rows(0).Item("State") = dsAdd.Tables("table").Rows(0).Item("State")
                            dsRtn.Tables("HO_tLoanMstEnt").Rows(0).Item("Pincode") = dsAdd.Tables("table").Rows(0).Item("Pincode")
                            dsRtn.Tables("HO_tLoanMstEnt").Rows(0).Item("Phone") = dsAdd.Tables("table").Rows(0).Item("Phone")
                            dsRtn.Tables("HO_tLoanMstEnt").Rows(0).Item("LonAmt") = dsAdd.Tables("table").Rows(0).Item("LonAmt")
                            dsRtn.Tables("HO_tLoanMstEnt").Rows(0).Item("LonDte") = dsAdd.Tables("table").Rows(0).Item("LonDte")
                            dsRtn.Tables("HO_tLoanMstEnt").Rows(0).Item("VehType") = dsAdd.Tables("table").Rows(0).Item("VehType")
                            dsRtn.Tables("HO_tLoanMstEnt").Rows(0).Item("RecType") = dsAdd.Tables("table").Rows(0).Item("RecType")
                            dsRtn.Tables("HO_tLoanMstEnt").Rows(0).Item("RepayPerd") = dsAdd.Tables("table").Rows(0).Item("RepayPerd")
                            dsRtn.Tables("HO_tLoanMstEnt").Rows(0).Item("PrinRecPerdMnths") = dsAdd.Tables("table").Rows(0).Item("PrinRecPerdMnths")
                            dsRtn.Tables("HO_tLoanMstEnt").Rows(0).Item("PrinRecPerdYrs") = dsAdd.Tables("table").Rows(0).Item("PrinRecPerdYrs")
                            dsRtn.Tables("HO_tLoanMstEnt").Rows(0).Item("PrinRecPerdDays") = dsAdd.Tables("table").Rows(0).Item("PrinRecPerdDays")
                            dsRtn.Tables("HO_tLoanMstEnt").Rows(0).Item("IntRecPerd") = dsAdd.Tables("table").Rows(0).Item("IntRecPerd")

                            dsRtn.Tables("HO_tLoanMstEnt").Rows(0).Item("ROI") = dsAdd.Tables("table").Rows(0).Item("ROI")

                            dsRtn.Tables("HO_tLoanMstEnt").Rows(0).Item("PrinInstAmt") = dsAdd.Tables("table").Rows(0).Item("PrinInstAmt")
                            dsRtn.Tables("HO_tLoanMstEnt").Rows(0).Item("IntInstAmt") = dsAdd.Tables("table").Rows(0).Item("IntInstAmt")
                            dsRtn.Tables("HO_tLoanMstEnt").Rows(0).Item("MoratPrdMnth") = dsAdd.Tables("table").Rows(0).Item("MoratPrdMnth")
                            dsRtn.Tables("HO_tLoanMstEnt").Rows(0).Item("MoratPrdDays") = dsAdd.Tables("table").Rows(0).Item("MoratPrdDays")
                            dsRtn.Tables("HO_tLoanMstEnt").Rows(0).Item("LonExpyDte") = dsAdd.Tables("table").Rows(0).Item("LonExpyDte")
                            dsRtn.Tables("HO_tLoanMstEnt").Rows(0).Item("PrinRecStrtDte") = dsAdd.Tables("table").Rows(0).Item("PrinRecStrtDte")
                            dsRtn.Tables("HO_tLoanMstEnt").Rows(0).Item("IntRecStrtDte") = dsAdd.Tables("table").Rows(0).Item("IntRecStrtDte")
                            dsRtn.Tables("HO_tLoanMstEnt").Rows(0).Item("Remarks") = dsAdd.Tables("table").Rows(0).Item("Remarks")
                        End If

                        ' Here too "0" means nothing was found: P019 is added and status "1"
                        ' returned; otherwise status "-1" goes back with the filled screen.
                        If strLclRet(0) = "0" Then
                            strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P019", "VALIDATION", objTDll.FNReadResource("P019", strlang, "MSG"), "")
                            strLclRet(0) = "1"
                            strLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg)
                            Return strLclRet
                        Else
                            strLclRet(0) = "-1"
                            strLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg)
                            Return strLclRet
                        End If
                    Else
                        ' This message text is read in en-US whatever the user's browser language
                        ' is.
                        strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P019", "VALIDATION", objTTDepr.FNReadResource("P019", "en-US", "MSG"), "")
                        strLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg)
                        strLclRet(0) = "0"
                        Return strLclRet
                    End If
            End Select

            ' The check-list load task is set for the client only on paths that reach the end of
            ' the method.
            objWELNONOGEN.FnChngEntColValues(ColnEntVar, "evTaskName", "ChkLstBoxLoad")

            StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg)
            Return StrRet

        Catch
            Throw

        Finally
            ' Closes the connection opened before the Select, on every exit.
            objtxn.FuncCloseConnection(strUnqID)
        End Try

    End Function


    ''' <summary>
    ''' Normalises a field value to trimmed text. DBNull becomes "" for "String" and 0 for
    ''' Int16/Int32/Int64/Double; type names are compared upper-cased and trimmed, so "int32 " also
    ''' matches. Example: DBNull with "Int32" returns "0", and " 12" with a trailing CR/LF returns
    ''' "12".
    ''' </summary>
    Public Function FnChkDBNull(ByVal strValue As Object, ByVal StrType As Object) As Object


        Try

            Select Case UCase(Trim(StrType))

                Case UCase("String")

                    If IsDBNull(strValue) Then
                        strValue = ""
                    End If


                Case UCase("Int16"), UCase("Int32"), UCase("Int64"), UCase("Double")

                    If IsDBNull(strValue) Then
                        strValue = 0
                    End If


            End Select

            ' CR/LF pairs are removed first, then any lone CR or LF, so both "a" CR LF "b" and "a"
            ' CR "b" become "ab".
            strValue = Replace(strValue, vbCrLf, "")
            strValue = Replace(strValue, Chr(13), "")
            strValue = Replace(strValue, Chr(10), "")

            Return Trim(strValue)

        Catch

            Throw

        End Try

    End Function


    ''' <summary>
    ''' Deletes a loan. It reads the entity variables itself through objBSyGen instead of calling
    ''' FnAssgnEvToStr, taking the date from evLogDt. It calls FnDeleteStaffloan, then removes
    ''' pending unauthorised entries and commits, or rolls back on failure.
    ''' </summary>
    Public Function FnDeleteFrmDB(ByVal strXml As String, Optional ByVal AllowOverride As Boolean = False) As String()

        Try

            Dim intVal As Boolean
            Dim UnAuthXml, strScrMnVal, strusrid, strTblName, StrTbl As String
            Dim stramt, strcrcyid, strDBDte, strDBTime As String
            Dim StrRet(2) As String

            objXMLMsg.FuncGetXMLString(strXml, ColnEntVar, dsRtn, strerrmsg, _ScrXmlSchema)

            strScrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evScrId")
            strusrid = objBSyGen.FnRtnEntColValue(ColnEntVar, "evUsrId")
            strOPRTN = objBSyGen.FnRtnEntColValue(ColnEntVar, "evOprtnTag")
            StrMnuId = objBSyGen.FnRtnEntColValue(ColnEntVar, "evMnuId")
            strDBDte = objBSyGen.FnRtnEntColValue(ColnEntVar, "evLogDt")
            strDBTime = objBSyGen.FnRtnEntColValue(ColnEntVar, "evDateTime")
            StrOprBrId = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBrID")
            strlang = objBSyGen.FnRtnEntColValue(ColnEntVar, "evUsrBrwLang")
            StrBrId = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBrId")

            ' Unlike FnAssgnEvToStr, spaces are not removed here, so "U1" + "M5" + "T 9" gives
            ' "U1M5T 9"; this same key must reach the commit, rollback and close below.
            strUnqID = strusrid & StrMnuId & strDBTime

            strconn = objBConfg.GetCnStr
            objtxn.FuncCreateConnection(strUnqID, strconn)

            StrTbl = "INT_tAcctMst"
            Dim straccno, strtype As String
            straccno = dsRtn.Tables("HO_tLoanMstEnt").Rows(0).Item("LonId")
            strtype = dsRtn.Tables("HO_tLoanMstEnt").Rows(0).Item("LonType")


            strTblName = dsRtn.Tables(0).TableName
            StrDispFld = dsRtn.Tables("HO_tLoanMstEnt").Rows(0).Item("LonId")
            ' The local strScrMnVal hides the shared field; the unauthorised cleanup below uses
            ' this local LonId|LonType value.
            strScrMnVal = dsRtn.Tables("HO_tLoanMstEnt").Rows(0).Item("LonId") & "|" & dsRtn.Tables("HO_tLoanMstEnt").Rows(0).Item("LonType")
            strTblName = dsRtn.Tables(0).TableName

            ''Calling the function to Update the Database
            strLclRet = objDAL.FnDeleteStaffloan(strUnqID, strtype, straccno, StrBrId)
            ' For the delete call, "-1" leads to E001 and rollback.
            If strLclRet(0) = "-1" Then
                StrRet(0) = "0"
                strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "E001", "Error", objTDll.FNReadResource("E001", strlang, "MSG"), "")
                objtxn.FuncRollbackTransaction(strUnqID)


            Else
                ' Pending unauthorised entries for this key and menu are removed in the same
                ' transaction before commit.
                strLclRet = objuna.FnDelUnAuthRecs(strUnqID, StrMnuId, strScrMnVal, strlang)
                StrRet(0) = "-1"
                strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P002", "Process", objTDll.FNReadResource("P002", strlang, "MSG"), "")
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

    Private Function FnAssignDescrFlds(ByVal ds As DataSet)

        Dim dsTmp As New DataSet
        Dim strLclRet() As String

        Try
            If strLclRet(0) = "-1" Then  'valid Account No

                dsTmp = objTheDll.FnXMLToDS(strLclRet(1), "")
                If ds.Tables("FAM_tMasterCreation").Columns.Contains("DBrID") = False Then
                    ds.Tables("FAM_tMasterCreation").Columns.Add("DBrID")
                    ds.Tables("FAM_tMasterCreation").Columns.Add("DSellerCode")
                End If

                ds.Tables("LON_tInstEnt").Rows(0).Item("DBrID") = dsTmp.Tables(0).Rows(0).Item("BrName")
                ds.Tables("LON_tInstEnt").Rows(0).Item("DSellerCode") = dsTmp.Tables(0).Rows(0).Item("SellerCode")

            End If

        Catch ex As Exception
            Throw
        End Try

    End Function


#End Region

#Region "Utility Functions"

#Region "Fetch Items to List Box"

    ''' <summary>
    ''' Returns list items for a drop-down as XML, fetched by purpose through the shared list
    ''' routine. It uses the strconn and strUnqID that FnAssgnEvToStr sets from the same XML.
    ''' </summary>
    Public Function FnRtnListItem(ByVal strPurpose As String, ByVal strxml As String) As String
        Try

            Dim dsTmp As New DataSet
            Dim Coln, ColnDBParaName As New Collection
            FnAssgnEvToStr(strxml, ColnEntVar, ds)
            objtxn.FuncCreateConnection(strUnqID, strconn)

            If strPurpose = "LCharge" Then

                ' For "LCharge", the product id parameter becomes "Manual" when the row is missing
                ' or PrdID is DBNull. If the PrdID column is absent, strPrdId(1) keeps its value
                ' from an earlier call.
                If ds.Tables("CUS_tShrAcctMst").Columns.Contains("PrdID") = True Then
                    If ds.Tables("CUS_tShrAcctMst").Rows.Count > 0 Then
                        If IsDBNull(ds.Tables("CUS_tShrAcctMst").Rows(0).Item("PrdID")) = True Then
                            strPrdId(1) = "Manual"
                        Else
                            strPrdId(1) = ds.Tables("CUS_tShrAcctMst").Rows(0).Item("PrdID")
                        End If

                    Else
                        strPrdId(1) = "Manual"
                    End If
                End If
                ' Coln collects parameter names and ColnDBParaName their values, in matching
                ' order.
                Coln.Add("@P_PrdID")
                ColnDBParaName.Add(strPrdId(1))
            End If

            ObjWELNONO.FuncInitComp()

            DsObj = ObjWELNONO.FnRtnListItem(strUnqID, strPurpose, ColnDBParaName, Coln)

            strxml = objTDll.FnDSToXML(DsObj)

            Return strxml
        Catch ex As Exception
            Throw
        Finally
            objtxn.FuncCloseConnection(strUnqID)
        End Try
    End Function

#End Region

#Region "Fns Called From UI_Events"

    ''' <summary>
    ''' Handles server-side UI events for the loan screen. It reads loan fields, turning empty
    ''' numeric fields into 0, then takes one of three paths. The interest-rate button fetches a
    ''' rate, computes installments and dates, and asks the client to open the rate dialog. A filled
    ''' account number with all periods zero loads LSO details. Otherwise only recovery dates are
    ''' derived.
    ''' </summary>
    Public Function FnCallFrmUIEvent(ByVal xmlstr As String, ByVal ctrlname As String, ByVal Eventname As String, Optional ByVal AllowOverride As Boolean = False)
        Try

            Dim dsTmp, dsTmp1 As DataSet
            Dim dsTmp2 As DataSet
            Dim RetArry(2), strAccparam(2) As String
            Dim StrRet(2) As String
            Dim strIntRate(2) As String
            Dim strLclRet1(2) As String
            Dim strLclRet2(2) As String

            Dim strStatus, strCurr, strMsgADet, strMsgBDet As String
            Dim strloncurr, strLonType, strDesc, strXml As String

            Dim stredate As String
            Dim stracctvalmsg As String
            Dim strAcctNo As String
            Dim strLoanamt, strLSONo As String

            Dim strPrinPerdMnths, strPrinPerdYrs, strPrinPerdDays, REPAYPERD, strLonddate, strmoratperdmnth, strmoratperdays As String
            Dim strIntRecPerddays As String

            Dim stroldinrate As String
            Dim strRepPerd As String
            Dim dsnew As New DataSet

            strLclRet(0) = "-1"
            FnAssgnEvToStr(xmlstr, ColnEntVar, ds)
            objXMLMsg.FuncGetXMLString(xmlstr, ColnEntVar, dsRtn, strerrmsg, _ScrXmlSchema)
            tranmode1 = objtxn.FuncCreateConnection(strUnqID, strconn)

            strLclRet(0) = "-1"
            FnAssgnEvToStr(xmlstr, ColnEntVar, ds)
            objXMLMsg.FuncGetXMLString(xmlstr, ColnEntVar, dsRtn, strerrmsg, _ScrXmlSchema)

            ''fields used by multiple code blocks (ctrl name values)

            stracctvalmsg = dsRtn.Tables("HO_tLoanMstEnt").Rows(0).Item("LonAcctNo")
            strloncurr = dsRtn.Tables("HO_tLoanMstEnt").Rows(0).Item("DLonType")
            ' Example: PrinRecPerdMnths "" becomes 0 and "6" stays "6"; the string comparisons
            ' below test against "0".
            strPrinPerdMnths = IIf(FnChkDBNull(dsRtn.Tables("HO_tLoanMstEnt").Rows(0).Item("PrinRecPerdMnths"), "Int32") = "", 0, dsRtn.Tables("HO_tLoanMstEnt").Rows(0).Item("PrinRecPerdMnths"))
            strPrinPerdYrs = IIf(FnChkDBNull(dsRtn.Tables("HO_tLoanMstEnt").Rows(0).Item("PrinRecPerdYrs"), "Int32") = "", 0, dsRtn.Tables("HO_tLoanMstEnt").Rows(0).Item("PrinRecPerdYrs"))
            strPrinPerdDays = IIf(FnChkDBNull(dsRtn.Tables("HO_tLoanMstEnt").Rows(0).Item("PrinRecPerdDays"), "Int32") = "", 0, dsRtn.Tables("HO_tLoanMstEnt").Rows(0).Item("PrinRecPerdDays"))
            strLonType = dsRtn.Tables("HO_tLoanMstEnt").Rows(0).Item("LonType")
            REPAYPERD = IIf(FnChkDBNull(dsRtn.Tables("HO_tLoanMstEnt").Rows(0).Item("RepayPerd"), "Int32") = "", 0, dsRtn.Tables("HO_tLoanMstEnt").Rows(0).Item("RepayPerd"))
            strLonddate = dsRtn.Tables("HO_tLoanMstEnt").Rows(0).Item("LonDte")
            strLoanamt = dsRtn.Tables("HO_tLoanMstEnt").Rows(0).Item("LonAmt")
            strLSONo = dsRtn.Tables("HO_tLoanMstEnt").Rows(0).Item("LSONo")
            strmoratperdmnth = IIf(FnChkDBNull(dsRtn.Tables("HO_tLoanMstEnt").Rows(0).Item("MoratPrdMnth"), "Int32") = "", 0, dsRtn.Tables("HO_tLoanMstEnt").Rows(0).Item("MoratPrdMnth"))
            strmoratperdays = IIf(FnChkDBNull(dsRtn.Tables("HO_tLoanMstEnt").Rows(0).Item("MoratPrdDays"), "Int32") = "", 0, dsRtn.Tables("HO_tLoanMstEnt").Rows(0).Item("MoratPrdDays"))
            strPrdId(1) = dsRtn.Tables("HO_tLoanMstEnt").Rows(0).Item("LonType")
            stredate = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evBusnsDt")
            strIntRecPerddays = IIf(FnChkDBNull(dsRtn.Tables("HO_tLoanMstEnt").Rows(0).Item("IntRecPerd"), "Int32") = "", 0, dsRtn.Tables("HO_tLoanMstEnt").Rows(0).Item("IntRecPerd"))

            strconn = objBConfg.GetCnStr
            objtxn.FuncCreateConnection(strUnqID, strconn)
            objBL.ScrXmlSchema = _ScrXmlSchema

            ' Interest-rate button click: gets a rate, then computes installment amounts, expiry
            ' and start dates.
            If ctrlname = "BTNInterestRate" And Eventname = "ServerClick" Then
                If strOPRTN = "V" Or strOPRTN = "H" Or strOPRTN = "U" Then
                    If strAcctNo <> "" Then
                        ds.Tables("LON_tAcctCharges").Rows(0).Item("ChargeId") = strAcctNo
                    End If
                End If

                If strOPRTN <> "V" Then
                    ' The staff salary loan types are recognised by the DLonType description text,
                    ' not by the type code.
                    If strloncurr <> "STAFF SALARY LOAN 1" And strloncurr <> "STAFF SALARY LOAN 2" Then
                        ' Non-staff loans pass the principal recovery months; NetRoI is read from
                        ' the first row of the returned rate table, so that table must have a row.
                        strIntRate = ObjIntParam.FnGetROI(strUnqID, ds.Tables("HO_tLoanMstEnt").Rows(0).Item("LonType"), stredate, "0", IIf(FnChkDBNull(ds.Tables("HO_tLoanMstEnt").Rows(0).Item("PrinRecPerdMnths"), "Int32") = "", 0, ds.Tables("HO_tLoanMstEnt").Rows(0).Item("PrinRecPerdMnths")), IIf(FnChkDBNull(ds.Tables("HO_tLoanMstEnt").Rows(0).Item("PrinRecPerdDays"), "Int32") = "", 0, ds.Tables("HO_tLoanMstEnt").Rows(0).Item("PrinRecPerdDays")), FnChkDBNull(ds.Tables("HO_tLoanMstEnt").Rows(0).Item("LonAmt"), "Int32"), "", "", "")
                        dsTmp = objTDll.FnXMLToDS(strIntRate(1), "")
                        stroldinrate = dsTmp.Tables(0).Rows(0).Item("NetRoI")
                    Else
                        ' Staff salary loans pass the repayment period in place of the months
                        ' argument.
                        strRepPerd = IIf(FnChkDBNull(dsRtn.Tables("HO_tLoanMstEnt").Rows(0).Item("RepayPerd"), "Int32") = "", 0, dsRtn.Tables("HO_tLoanMstEnt").Rows(0).Item("RepayPerd"))

                        strIntRate = ObjIntParam.FnGetROI(strUnqID, ds.Tables("HO_tLoanMstEnt").Rows(0).Item("LonType"), stredate, "0", strRepPerd, IIf(FnChkDBNull(ds.Tables("HO_tLoanMstEnt").Rows(0).Item("PrinRecPerdDays"), "Int32") = "", 0, ds.Tables("HO_tLoanMstEnt").Rows(0).Item("PrinRecPerdDays")), FnChkDBNull(ds.Tables("HO_tLoanMstEnt").Rows(0).Item("LonAmt"), "Int32"), "", "", "")
                        dsTmp = objTDll.FnXMLToDS(strIntRate(1), "")
                        stroldinrate = dsTmp.Tables(0).Rows(0).Item("NetRoI")
                    End If

                Else
                    ' In verify mode the rate comes from the account itself, by branch, product,
                    ' account and sanction date from LON_tInstEnt, and stroldinrate stays unset.
                    If strOPRTN = "V" Then
                        'To get the ROI in case of Verify Mode

                        strIntRate = ObjIntParam.FnGetAcctROI(strUnqID, ds.Tables("LON_tInstEnt").Rows(0).Item("BrID"), ds.Tables("LON_tInstEnt").Rows(0).Item("PrdID"), ds.Tables("LON_tInstEnt").Rows(0).Item("AcctID"), ds.Tables("LON_tInstEnt").Rows(0).Item("SanctionDt"))
                    End If
                End If

                ' HTML-escaped client script placed in evOMSplValue. It opens the rate dialog
                ' modally and passes the value of the HDNROI field.
                strXml = "&lt;script language='javascript'&gt;var objAdd=new Object(); var argobject=new Object();argobject.str=document.getElementById('HDNROI').value;objAdd=window.showModalDialog('/Includes/UL_ROI.aspx',argobject, 'dialogHeight:325px; dialogWidth:700px; edge:Sunken;directories=no;center: Yes;help: no;scrollbars=no; resizable: No; status: no;toolbar=no;menubar=no;location=no; modal=yes;titlebar=no;');&lt;/script&gt;"
                objWELNONOGEN.FnChngEntColValues(ColnEntVar, "evOMSplValue", strXml)

                ' FnGetEMIFld returns Emi, Accrint and LonExpdate, which fill the principal
                ' installment, interest installment and loan expiry date.
                strLclRet = objDAL.FnGetEMIFld(strUnqID, strLonType, REPAYPERD, stroldinrate, strLonddate, strLoanamt, strPrinPerdMnths, strPrinPerdYrs, strPrinPerdDays, strmoratperdmnth, strmoratperdays, strIntRecPerddays)
                dsTmp1 = objTDll.FnXMLToDS(strLclRet(1), "")
                dsRtn.Tables("HO_tLoanMstEnt").Rows(0).Item("PrinInstAmt") = dsTmp1.Tables("Table").Rows(0).Item("Emi")
                dsRtn.Tables("HO_tLoanMstEnt").Rows(0).Item("IntInstAmt") = dsTmp1.Tables("Table").Rows(0).Item("Accrint")
                dsRtn.Tables("HO_tLoanMstEnt").Rows(0).Item("LonExpyDte") = dsTmp1.Tables("Table").Rows(0).Item("LonExpdate")

                StrRet(0) = "-1"
                StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                strLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg)

                If (REPAYPERD <> "0") Or (strPrinPerdMnths <> "0") Or (strPrinPerdYrs <> "0") Or (strPrinPerdDays <> "0") Or (stroldinrate = "") Or (strmoratperdmnth <> "") Or (strmoratperdays <> "") Then
                    strLonddate = dsRtn.Tables("HO_tLoanMstEnt").Rows(0).Item("LonDte")


                    strLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg)
                    ' FnGetDescFld derives recovery start dates from the periods, loan date and
                    ' moratorium. Staff salary loans take the interest recovery date as the
                    ' principal start date and leave IntRecStrtDte unchanged.
                    strLclRet = objDAL.FnGetDescFld(strUnqID, strPrinPerdMnths, strPrinPerdYrs, strPrinPerdDays, strLonddate, strmoratperdmnth, strmoratperdays)
                    dsTmp2 = objTDll.FnXMLToDS(strLclRet(1), "")

                    If strloncurr <> "STAFF SALARY LOAN 1" And strloncurr <> "STAFF SALARY LOAN 2" Then
                        dsRtn.Tables("HO_tLoanMstEnt").Rows(0).Item("PrinRecStrtDte") = dsTmp2.Tables("Table").Rows(0).Item("PrinRecStrtDte")
                        dsRtn.Tables("HO_tLoanMstEnt").Rows(0).Item("IntRecStrtDte") = dsTmp2.Tables("Table").Rows(0).Item("IntRecdate")
                    Else
                        dsRtn.Tables("HO_tLoanMstEnt").Rows(0).Item("PrinRecStrtDte") = dsTmp2.Tables("Table").Rows(0).Item("IntRecdate")
                    End If

                End If
                strLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg)

                Return strLclRet

            ElseIf stracctvalmsg <> "" And strPrinPerdMnths = "0" And strPrinPerdYrs = "0" And strPrinPerdDays = "0" And strmoratperdmnth = "0" And strmoratperdays = "0" Then

                strLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg)
                ' Looks up the LSO number with the account number. On "-1" the details are copied
                ' across; note that source columns LSODate, BranchName and LoanAmount map to
                ' LSODte, BrName and LonAmt.
                strLclRet = objDAL.FnGetDescFld1(strUnqID, strLSONo, stracctvalmsg)

                If strLclRet(0) = "-1" Then 'valid Account No

                    dsTmp2 = objTDll.FnXMLToDS(strLclRet(1), "")

                    dsRtn.Tables("HO_tLoanMstEnt").Rows(0).Item("LSODte") = dsTmp2.Tables("table").Rows(0).Item("LSODate")
                    dsRtn.Tables("HO_tLoanMstEnt").Rows(0).Item("Name") = dsTmp2.Tables("table").Rows(0).Item("Name")
                    dsRtn.Tables("HO_tLoanMstEnt").Rows(0).Item("BrName") = dsTmp2.Tables("table").Rows(0).Item("BranchName")
                    dsRtn.Tables("HO_tLoanMstEnt").Rows(0).Item("Street") = dsTmp2.Tables("table").Rows(0).Item("Street")
                    dsRtn.Tables("HO_tLoanMstEnt").Rows(0).Item("City") = dsTmp2.Tables("table").Rows(0).Item("City")
                    dsRtn.Tables("HO_tLoanMstEnt").Rows(0).Item("State") = dsTmp2.Tables("table").Rows(0).Item("State")
                    dsRtn.Tables("HO_tLoanMstEnt").Rows(0).Item("Pincode") = dsTmp2.Tables("table").Rows(0).Item("Pincode")
                    dsRtn.Tables("HO_tLoanMstEnt").Rows(0).Item("Phone") = dsTmp2.Tables("table").Rows(0).Item("Phone")
                    dsRtn.Tables("HO_tLoanMstEnt").Rows(0).Item("LonAmt") = dsTmp2.Tables("table").Rows(0).Item("LoanAmount")

                    strLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg)
                    Return strLclRet

                ElseIf strLclRet(0) = "0" Then 'invalid Account No

                    ' "0" means the account number is invalid: V189 is added and status "1"
                    ' returned. Other statuses fall through to the generic return at the end.
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "V189", "Process", objTDll.FNReadResource("V189", strlang, "MSG"), "")

                    StrRet(0) = "1"
                    StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg)
                    Return StrRet
                End If


            Else
                If (REPAYPERD <> "0") Or (strPrinPerdMnths <> "0") Or (strPrinPerdYrs <> "0") Or (strPrinPerdDays <> "0") Or (stroldinrate = "") Or (strmoratperdmnth <> "") Or (strmoratperdays <> "") Then
                    strLonddate = dsRtn.Tables("HO_tLoanMstEnt").Rows(0).Item("LonDte")

                    strLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg)
                    ' Same date derivation as the button path, used when the event is not the rate
                    ' button and the account-lookup condition does not hold.
                    strLclRet = objDAL.FnGetDescFld(strUnqID, strPrinPerdMnths, strPrinPerdYrs, strPrinPerdDays, strLonddate, strmoratperdmnth, strmoratperdays)
                    dsTmp2 = objTDll.FnXMLToDS(strLclRet(1), "")

                    If strloncurr <> "STAFF SALARY LOAN 1" And strloncurr <> "STAFF SALARY LOAN 2" Then
                        dsRtn.Tables("HO_tLoanMstEnt").Rows(0).Item("PrinRecStrtDte") = dsTmp2.Tables("Table").Rows(0).Item("PrinRecStrtDte")
                        dsRtn.Tables("HO_tLoanMstEnt").Rows(0).Item("IntRecStrtDte") = dsTmp2.Tables("Table").Rows(0).Item("IntRecdate")
                    Else
                        dsRtn.Tables("HO_tLoanMstEnt").Rows(0).Item("PrinRecStrtDte") = dsTmp2.Tables("Table").Rows(0).Item("IntRecdate")
                    End If

                    strLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg)
                    Return strLclRet
                ElseIf stroldinrate <> "" Then

                    strLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg)
                    dsTmp2 = objTDll.FnXMLToDS(strLclRet(1), "")
                    dsRtn.Tables("HO_tLoanMstEnt").Rows(0).Item("PrinInstAmt") = dsTmp2.Tables("Table").Rows(0).Item("Emi")
                    dsRtn.Tables("HO_tLoanMstEnt").Rows(0).Item("IntInstAmt") = dsTmp2.Tables("Table").Rows(0).Item("Accrint")
                    dsRtn.Tables("HO_tLoanMstEnt").Rows(0).Item("LonExpyDte") = dsTmp2.Tables("Table").Rows(0).Item("LonExpdate")
                    strLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg)
                    Return strLclRet
                End If
            End If

            ' Fallback when no branch returned: the current dsRtn is sent back with strLclRet(0)
            ' as "-1" from the start or as left by a data-access call.
            strLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg)

            Return strLclRet

        Catch

            Throw

        Finally
            ' Closes the connection key opened above, also after every Return.
            objtxn.FuncCloseConnection(strUnqID)
        End Try
    End Function
#End Region

#Region " Task Pane Rules"


    ''' <summary>
    ''' Adds task rows for the personal and dependent controls, and for AM mode the constitution
    ''' code and product fields. FnTaskGroup flags go in the order enable, visible, readonly,
    ''' row-hide, clear. ds must already contain TBLOMTASK with those columns.
    ''' </summary>
    Public Function Fntask(ByVal ds As DataSet, Optional ByVal strmode As String = "", Optional ByVal strCons As String = "I") As DataSet
        Dim blnedit As Boolean = False

        Try

            ' U and H are both shown read-only; any other mode, including "", counts as editable.
            If strmode = "U" Then strmode = "ReadOnly"
            If strmode = "H" Then strmode = "ReadOnly"
            If strmode = "AM" Then
                Call FnTaskGroup(ds, "TXTConstCode", "y", "y", "y", "n", "n", Nothing, True)
                Call FnTaskGroup(ds, "TXTPrdID", "y", "y", "y", "n", "n", Nothing, True)
            End If


            ' Editable with strCons "I": controls are enabled, visible and writable. Editable with
            ' another value: controls are disabled, hidden and their rows hidden.
            If strmode <> "ReadOnly" Then
                If strCons = "I" Then
                    Call FnTaskGroup(ds, "CBOEducation", "y", "y", "n", "n", "n", Nothing, True) : Call FnTaskGroup(ds, "CBOOccupation", "y", "y", "n", "n", "n", Nothing, True) : Call FnTaskGroup(ds, "CBOProffession", "y", "y", "n", "n", "n", Nothing, True) : Call FnTaskGroup(ds, "CBOEmployedIn", "y", "y", "n", "n", "n", Nothing, True) : Call FnTaskGroup(ds, "CBOGrade", "y", "y", "n", "n", "n", Nothing, True) : Call FnTaskGroup(ds, "TXTEmployersName", "y", "y", "n", "n", "n", Nothing, True) : Call FnTaskGroup(ds, "CBOHeadofthefamily", "y", "y", "n", "n", "n", Nothing, True) : Call FnTaskGroup(ds, "CBOMaritalStatus", "y", "y", "n", "n", "n", Nothing, True) : Call FnTaskGroup(ds, "CBOSurType", "y", "y", "n", "n", "n", Nothing, True) : Call FnTaskGroup(ds, "TXTMemFatHusLName", "y", "y", "n", "n", "n", Nothing, True) : Call FnTaskGroup(ds, "CBOTitle", "y", "y", "n", "n", "n", Nothing, True) : Call FnTaskGroup(ds, "TXTInitial_CUS_tDependentDetl", "y", "y", "n", "n", "n", Nothing, True) : Call FnTaskGroup(ds, "TXTDepndLName", "y", "y", "n", "n", "n", Nothing, True) : Call FnTaskGroup(ds, "CBODepndReln", "y", "y", "n", "n", "n", Nothing, True) : Call FnTaskGroup(ds, "TTDDepndDOB_TEXT", "y", "y", "n", "n", "n", Nothing, True) : Call FnTaskGroup(ds, "DivGRDDetail", "y", "y", "n", "n", "n", Nothing, True)
                    Call FnTaskGroup(ds, "btnAddToGRDDetail", "y", "y", "n", "n", "n", Nothing, True)

                Else
                    ' Example: FnTaskGroup(ds, "CBOGrade", "n", "n", "n", "y", "n") writes ENABLE
                    ' n, VISIBLE n, READONLY n, ROWHIDE y, CLEARCTL n and FOCUSTOCTRL "" for
                    ' CBOGrade.
                    Call FnTaskGroup(ds, "CBOEducation", "n", "n", "n", "y", "n", Nothing, True) : Call FnTaskGroup(ds, "CBOOccupation", "n", "n", "n", "y", "n", Nothing, True) : Call FnTaskGroup(ds, "CBOProffession", "n", "n", "n", "y", "n", Nothing, True) : Call FnTaskGroup(ds, "CBOEmployedIn", "n", "n", "n", "y", "n", Nothing, True) : Call FnTaskGroup(ds, "CBOGrade", "n", "n", "n", "y", "n", Nothing, True) : Call FnTaskGroup(ds, "TXTEmployersName", "n", "n", "n", "y", "n", Nothing, True) : Call FnTaskGroup(ds, "CBOHeadofthefamily", "n", "n", "n", "y", "n", Nothing, True) : Call FnTaskGroup(ds, "CBOMaritalStatus", "n", "n", "n", "y", "n", Nothing, True) : Call FnTaskGroup(ds, "CBOSurType", "n", "n", "n", "y", "n", Nothing, True) : Call FnTaskGroup(ds, "TXTMemFatHusLName", "n", "n", "n", "y", "n", Nothing, True) : Call FnTaskGroup(ds, "CBOTitle", "n", "n", "n", "y", "n", Nothing, True) : Call FnTaskGroup(ds, "TXTInitial_CUS_tDependentDetl", "n", "n", "n", "y", "n", Nothing, True) : Call FnTaskGroup(ds, "TXTDepndLName", "n", "n", "n", "y", "n", Nothing, True) : Call FnTaskGroup(ds, "CBODepndReln", "n", "n", "n", "y", "n", Nothing, True) : Call FnTaskGroup(ds, "TTDDepndDOB_TEXT", "n", "n", "n", "y", "n", Nothing, True) : Call FnTaskGroup(ds, "DivGRDDetail", "n", "n", "n", "y", "n", Nothing, True)
                    Call FnTaskGroup(ds, "btnAddToGRDDetail", "n", "n", "n", "y", "n", Nothing, True)

                End If


            Else
                ' Read-only with "I": controls are visible but disabled and read-only. Read-only
                ' with another value: controls are read-only and their rows hidden.
                If strCons = "I" Then
                    Call FnTaskGroup(ds, "CBOEducation", "n", "y", "y", "n", "n", Nothing, True) : Call FnTaskGroup(ds, "CBOOccupation", "n", "y", "y", "n", "n", Nothing, True) : Call FnTaskGroup(ds, "CBOProffession", "n", "y", "y", "n", "n", Nothing, True) : Call FnTaskGroup(ds, "CBOEmployedIn", "n", "y", "y", "n", "n", Nothing, True) : Call FnTaskGroup(ds, "CBOGrade", "n", "y", "y", "n", "n", Nothing, True) : Call FnTaskGroup(ds, "TXTEmployersName", "n", "y", "y", "n", "n", Nothing, True) : Call FnTaskGroup(ds, "CBOHeadofthefamily", "n", "y", "y", "n", "n", Nothing, True) : Call FnTaskGroup(ds, "CBOMaritalStatus", "n", "y", "y", "n", "n", Nothing, True) : Call FnTaskGroup(ds, "CBOSurType", "n", "y", "y", "n", "n", Nothing, True) : Call FnTaskGroup(ds, "TXTMemFatHusLName", "n", "y", "y", "n", "n", Nothing, True) : Call FnTaskGroup(ds, "CBOTitle", "n", "y", "y", "n", "n", Nothing, True) : Call FnTaskGroup(ds, "TXTInitial_CUS_tDependentDetl", "n", "y", "y", "n", "n", Nothing, True) : Call FnTaskGroup(ds, "TXTDepndLName", "n", "y", "y", "n", "n", Nothing, True) : Call FnTaskGroup(ds, "CBODepndReln", "n", "y", "y", "n", "n", Nothing, True) : Call FnTaskGroup(ds, "TTDDepndDOB_TEXT", "n", "y", "y", "n", "n", Nothing, True) : Call FnTaskGroup(ds, "DivGRDDetail", "n", "y", "y", "n", "n", Nothing, True)
                    Call FnTaskGroup(ds, "btnAddToGRDDetail", "n", "y", "y", "n", "n", Nothing, True)


                Else

                    Call FnTaskGroup(ds, "CBOEducation", "n", "n", "y", "y", "n", Nothing, True) : Call FnTaskGroup(ds, "CBOOccupation", "n", "n", "y", "y", "n", Nothing, True) : Call FnTaskGroup(ds, "CBOProffession", "n", "n", "y", "y", "n", Nothing, True) : Call FnTaskGroup(ds, "CBOEmployedIn", "n", "n", "y", "y", "n", Nothing, True) : Call FnTaskGroup(ds, "CBOGrade", "n", "n", "y", "y", "n", Nothing, True) : Call FnTaskGroup(ds, "TXTEmployersName", "n", "n", "y", "y", "n", Nothing, True) : Call FnTaskGroup(ds, "CBOHeadofthefamily", "n", "n", "y", "y", "n", Nothing, True) : Call FnTaskGroup(ds, "CBOMaritalStatus", "n", "n", "y", "y", "n", Nothing, True) : Call FnTaskGroup(ds, "CBOSurType", "n", "n", "y", "y", "n", Nothing, True) : Call FnTaskGroup(ds, "TXTMemFatHusLName", "n", "n", "y", "y", "n", Nothing, True) : Call FnTaskGroup(ds, "CBOTitle", "n", "n", "y", "y", "n", Nothing, True) : Call FnTaskGroup(ds, "TXTInitial_CUS_tDependentDetl", "n", "n", "y", "y", "n", Nothing, True) : Call FnTaskGroup(ds, "TXTDepndLName", "n", "n", "y", "y", "n", Nothing, True) : Call FnTaskGroup(ds, "CBODepndReln", "n", "n", "y", "y", "n", Nothing, True) : Call FnTaskGroup(ds, "TTDDepndDOB_TEXT", "n", "n", "y", "y", "n", Nothing, True) : Call FnTaskGroup(ds, "DivGRDDetail", "n", "n", "y", "y", "n", Nothing, True)
                    Call FnTaskGroup(ds, "btnAddToGRDDetail", "n", "n", "y", "y", "n", Nothing, True)

                End If
            End If

        Catch

            Throw

        End Try

    End Function



    ''' <summary>
    ''' Rebuilds TBLOMTASK from scratch and fills it with member-detail control states by customer
    ''' type (Mem shows, NonMem hides) and mode. Any other customer type leaves only the blank first
    ''' row.
    ''' </summary>
    Public Function FntaskMember(ByVal ds As DataSet, Optional ByVal strCusType As String = "", Optional ByVal strmode As String = "") As DataSet
        Dim blnedit As Boolean = False

        Try
            Dim colTaskCol As DataColumnCollection
            Dim DRNew As DataRow
            Dim strMemStatus As String

            ' DataTableCollection.Remove by name throws when the table is absent, so ds must
            ' already contain TBLOMTASK.
            ds.Tables.Remove("TBLOMTASK")
            ds.Tables.Add("TBLOMTASK")
            ' The empty row is added before the columns and stays blank. Example: with one row,
            ' the first FnTaskGroup call computes index 0+1=1 and appends a new row, so real
            ' entries start at row 1.
            DRNew = ds.Tables("TBLOMTASK").NewRow()
            ds.Tables("TBLOMTASK").Rows.Add(DRNew)

            colTaskCol = ds.Tables("TBLOMTASK").Columns
            With colTaskCol
                .Add("CTLID", Type.GetType("System.String"))
                .Add("ENABLE", Type.GetType("System.String"))
                .Add("VISIBLE", Type.GetType("System.String"))
                .Add("READONLY", Type.GetType("System.String"))
                .Add("ROWHIDE", Type.GetType("System.String"))
                .Add("CLEARCTL", Type.GetType("System.String"))
                .Add("FOCUSTOCTRL", Type.GetType("System.String"))
            End With

            strMemStatus = ""
            If strCusType = "Mem" Then
                strMemStatus = "ShowMemDet"
            ElseIf strCusType = "NonMem" Then
                strMemStatus = "HideMemDet"
            Else
                strMemStatus = ""
            End If

            If strmode = "U" Then strmode = "ReadOnly"
            If strmode = "H" Then strmode = "ReadOnly"

            If strMemStatus = "ShowMemDet" Then

                If strmode = "ReadOnly" Then
                    Call FnTaskGroup(ds, "TXTAltID", "n", "y", "n", "n", "n", Nothing, True)
                    Call FnTaskGroup(ds, "TXTPrdID", "n", "y", "n", "n", "n", Nothing, True)
                    Call FnTaskGroup(ds, "LBLAcctID", "n", "y", "y", "n", "n", Nothing, True)
                    Call FnTaskGroup(ds, "CBOWhetherRepatriate", "n", "y", "y", "n", "n", Nothing, True)
                    Call FnTaskGroup(ds, "CBOAcctCyID", "n", "y", "n", "n", "n", Nothing, True)
                    Call FnTaskGroup(ds, "CKLChargeId", "n", "y", "n", "n", "n", Nothing, True)
                    ' Repatriating members see the landing, leaving and country fields; otherwise
                    ' those rows are hidden. WhetherRepatriate is read from the first row of
                    ' CUS_tShrAcctMst.
                    If ds.Tables("CUS_tShrAcctMst").Rows(0).Item("WhetherRepatriate") = "Yes" Then

                        Call FnTaskGroup(ds, "TXTPlaceOfLanding", "n", "y", "n", "n", "n", Nothing, True) : Call FnTaskGroup(ds, "TTDDtOfLandingIndia_TEXT", "n", "y", "n", "n", "n", Nothing, True) : Call FnTaskGroup(ds, "TTDDtOfLeaving_TEXT", "n", "y", "n", "n", "n", Nothing, True) : Call FnTaskGroup(ds, "TXTRepatriateCountry", "n", "y", "n", "n", "n", Nothing, True) : Call FnTaskGroup(ds, "TXTConstituent", "n", "y", "n", "n", "n", Nothing, True) : Call FnTaskGroup(ds, "TTFTXTConstituent", "n", "y", "n", "n", "n", Nothing, True)
                    Else
                        Call FnTaskGroup(ds, "TXTRepatriateCountry", "n", "n", "n", "y", "n", Nothing, True) : Call FnTaskGroup(ds, "TTDDtOfLeaving_TEXT", "n", "n", "n", "y", "n", Nothing, True) : Call FnTaskGroup(ds, "TTDDtOfLandingIndia_TEXT", "n", "n", "n", "y", "n", Nothing, True) : Call FnTaskGroup(ds, "TXTPlaceOfLanding", "n", "n", "n", "y", "n", Nothing, True) : Call FnTaskGroup(ds, "TXTConstituent", "n", "n", "n", "y", "n", Nothing, True) : Call FnTaskGroup(ds, "TTFTXTConstituent", "n", "n", "n", "y", "n", Nothing, True)

                    End If

                Else
                    Call FnTaskGroup(ds, "TXTAltID", "y", "y", "n", "n", "n", Nothing, True)
                    Call FnTaskGroup(ds, "TXTPrdID", "y", "y", "n", "n", "n", Nothing, True)
                    Call FnTaskGroup(ds, "LBLAcctID", "y", "y", "y", "n", "n", Nothing, True)
                    Call FnTaskGroup(ds, "CBOWhetherRepatriate", "y", "y", "y", "n", "n", Nothing, True)
                    Call FnTaskGroup(ds, "CBOAcctCyID", "y", "y", "n", "n", "n", Nothing, True)
                    Call FnTaskGroup(ds, "CKLChargeId", "y", "y", "n", "n", "n", Nothing, True)
                    If ds.Tables("CUS_tShrAcctMst").Rows(0).Item("WhetherRepatriate") = "Yes" Then

                        Call FnTaskGroup(ds, "TXTPlaceOfLanding", "y", "y", "n", "n", "n", Nothing, True) : Call FnTaskGroup(ds, "TTDDtOfLandingIndia_TEXT", "y", "y", "n", "n", "n", Nothing, True) : Call FnTaskGroup(ds, "TTDDtOfLeaving_TEXT", "y", "y", "n", "n", "n", Nothing, True) : Call FnTaskGroup(ds, "TXTRepatriateCountry", "y", "y", "n", "n", "n", Nothing, True) : Call FnTaskGroup(ds, "TXTConstituent", "y", "y", "n", "n", "n", Nothing, True) : Call FnTaskGroup(ds, "TTFTXTConstituent", "y", "y", "n", "n", "n", Nothing, True)
                    Else
                        Call FnTaskGroup(ds, "TXTRepatriateCountry", "y", "n", "n", "y", "n", Nothing, True) : Call FnTaskGroup(ds, "TTDDtOfLeaving_TEXT", "y", "n", "n", "y", "n", Nothing, True) : Call FnTaskGroup(ds, "TTDDtOfLandingIndia_TEXT", "y", "n", "n", "y", "n", Nothing, True) : Call FnTaskGroup(ds, "TXTPlaceOfLanding", "y", "n", "n", "y", "n", Nothing, True) : Call FnTaskGroup(ds, "TXTConstituent", "y", "n", "n", "y", "n", Nothing, True) : Call FnTaskGroup(ds, "TTFTXTConstituent", "y", "n", "n", "y", "n", Nothing, True)

                    End If


                End If

            ElseIf strMemStatus = "HideMemDet" Then

                ' Non-members get every member-detail control hidden with its row hidden, while
                ' the enable flag stays "y".
                Call FnTaskGroup(ds, "TXTAltID", "y", "n", "n", "y", "n", Nothing, True) : Call FnTaskGroup(ds, "TXTPrdID", "y", "n", "n", "y", "n", Nothing, True) : Call FnTaskGroup(ds, "LBLAcctID", "y", "n", "y", "y", "n", Nothing, True) : Call FnTaskGroup(ds, "CBOWhetherRepatriate", "y", "n", "y", "y", "n", Nothing, True) : Call FnTaskGroup(ds, "TXTRepatriateCountry", "y", "n", "n", "y", "n", Nothing, True) : Call FnTaskGroup(ds, "TTDDtOfLeaving_TEXT", "y", "n", "n", "y", "n", Nothing, True) : Call FnTaskGroup(ds, "TTDDtOfLandingIndia_TEXT", "y", "n", "n", "y", "n", Nothing, True) : Call FnTaskGroup(ds, "TXTPlaceOfLanding", "y", "n", "n", "y", "n", Nothing, True) : Call FnTaskGroup(ds, "CBOAcctCyID", "y", "n", "n", "y", "n", Nothing, True) : Call FnTaskGroup(ds, "TXTConstituent", "y", "n", "n", "y", "n", Nothing, True) : Call FnTaskGroup(ds, "CKLChargeId", "y", "n", "n", "y", "n", Nothing, True)

            End If

        Catch

            Throw

        End Try

    End Function

#End Region

#Region " Initilize Entity Variables Entity VariablesProperty "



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

#End Region

#Region "Sequence Number Generation"

    ''' <summary>
    ''' Returns the next sequence value for a purpose. If the sequence has no current value, it is
    ''' first initialised starting at 1 with step 1, and the first value is built with the given
    ''' prefix and suffix. Otherwise the next value is read with strlocation as the third argument,
    ''' and prefix and suffix are not passed.
    ''' </summary>
    Public Function FnSeqNoGen(ByVal strUnqID As String, ByVal Purpose As String, ByVal strlocation As String, Optional ByVal strPrefx As String = "", Optional ByVal strSuffx As String = "") As String

        Try

            Dim strVal, strCrtdVal As String

            With objseq
                ''Here empty string as start date not ahving the Start date concpet so we are using the empty string
                strVal = .GetCurrentValue(strUnqID, Purpose, "")
                If strVal = "" Then
                    .InitializeSeqProperties(strUnqID, Purpose, 1, 1, "", "", 1, "", "", "", "", 0)
                    strCrtdVal = .GetNextValue(strUnqID, Purpose, strPrefx, strSuffx, "")
                    ' The generator answers in XML; the value is in column Value of the first row.
                    Return objTDll.FnXMLToDS(strCrtdVal, "").Tables(0).Rows(0).Item("Value")

                Else
                    strCrtdVal = .GetNextValue(strUnqID, Purpose, strlocation)
                    Return objTDll.FnXMLToDS(strCrtdVal, "").Tables(0).Rows(0).Item("Value")

                End If

            End With

        Catch

            Throw

        End Try

    End Function


    ''' <summary>
    ''' Writes one control's display flags into TBLOMTASK. The target is the last row, or a new row
    ''' when IsNewDataRow is True. A flag left at vbNullChar is stored as "". With IsNewDataRow
    ''' False the table must already have a row, since an empty table gives index -1.
    ''' </summary>
    Public Function FnTaskGroup(ByRef dsTask As DataSet, ByVal CtlID As String, Optional ByVal yRnEnable As Char = vbNullChar, Optional ByVal yRnVisible As Char = vbNullChar, Optional ByVal yRnReadOnly As Char = vbNullChar, Optional ByVal yRnRowHide As Char = vbNullChar, Optional ByVal yRnClearCtl As Char = vbNullChar, Optional ByVal FocusToCtlID As String = Nothing, Optional ByVal IsNewDataRow As Boolean = False)

        Dim DRNew As DataRow
        Dim intRow As Integer

        Try
            intRow = dsTask.Tables("TBLOMTASK").Rows.Count - 1
            If IsNewDataRow = True Then
                ' Example: with 3 rows, intRow becomes 3 and Count 3 <= 3, so a row is appended at
                ' index 3 and filled.
                intRow = intRow + 1
                If dsTask.Tables("TBLOMTASK").Rows.Count <= intRow Then
                    DRNew = dsTask.Tables("TBLOMTASK").NewRow()
                    dsTask.Tables("TBLOMTASK").Rows.Add(DRNew)
                End If
            End If

            dsTask.Tables("TBLOMTASK").Rows(intRow).Item("CTLID") = CtlID

            If yRnEnable <> vbNullChar Then
                dsTask.Tables("TBLOMTASK").Rows(intRow).Item("ENABLE") = yRnEnable
            Else
                dsTask.Tables("TBLOMTASK").Rows(intRow).Item("ENABLE") = ""
            End If

            If yRnVisible <> vbNullChar Then
                dsTask.Tables("TBLOMTASK").Rows(intRow).Item("VISIBLE") = yRnVisible
            Else
                dsTask.Tables("TBLOMTASK").Rows(intRow).Item("VISIBLE") = ""
            End If

            If yRnReadOnly <> vbNullChar Then
                dsTask.Tables("TBLOMTASK").Rows(intRow).Item("READONLY") = yRnReadOnly
            Else
                dsTask.Tables("TBLOMTASK").Rows(intRow).Item("READONLY") = ""
            End If

            If yRnRowHide <> vbNullChar Then
                dsTask.Tables("TBLOMTASK").Rows(intRow).Item("ROWHIDE") = yRnRowHide
            Else
                dsTask.Tables("TBLOMTASK").Rows(intRow).Item("ROWHIDE") = ""
            End If

            If yRnClearCtl <> vbNullChar Then
                dsTask.Tables("TBLOMTASK").Rows(intRow).Item("CLEARCTL") = yRnClearCtl
            Else
                dsTask.Tables("TBLOMTASK").Rows(intRow).Item("CLEARCTL") = ""
            End If

            ' VB string comparison treats Nothing and "" as equal, so an empty FocusToCtlID also
            ' stores "".
            If FocusToCtlID <> Nothing Then
                dsTask.Tables("TBLOMTASK").Rows(intRow).Item("FOCUSTOCTRL") = FocusToCtlID
            Else
                dsTask.Tables("TBLOMTASK").Rows(intRow).Item("FOCUSTOCTRL") = ""
            End If


        Catch

            Throw

        End Try

    End Function

    ''' <summary>
    ''' Reserves a sequence number: it reads the next value and confirms it with SetNextValue. If
    ''' the reply's Changed is not "0", the value returned there is used instead. With no table or
    ''' row in the first reply it returns Nothing.
    ''' </summary>
    Private Function FnSetAutoNum(ByVal strUnqID As String, ByVal strPurpose As String, ByVal strBrID As String)

        Dim dsTmp, dsRet As New DataSet
        Dim strNewVal As String

        Try
            With objseq
                dsTmp = objTDll.FnXMLToDS(.GetNextValue(strUnqID, strPurpose, strBrID), "")
                If dsTmp.Tables.Count > 0 Then
                    If dsTmp.Tables(0).Rows.Count > 0 Then
                        strNewVal = dsTmp.Tables(0).Rows(0).Item("Value")
                        dsRet = objTDll.FnXMLToDS(.SetNextValue(strUnqID, strNewVal, strPurpose, "", strBrID), "")

                        If dsRet.Tables(0).Rows(0).Item("Changed") <> "0" Then
                            strNewVal = dsRet.Tables(0).Rows(0).Item("Value")
                        End If

                        Return strNewVal

                    End If
                End If

            End With

        Catch

            Throw

        Finally


        End Try

    End Function

    ''' <summary>
    ''' Reads the next sequence value without calling SetNextValue, unlike FnSetAutoNum; it returns
    ''' Nothing when the first table has no rows.
    ''' </summary>
    Private Function FnGetAutoNum(ByVal strUnqID As String, ByVal strPurpose As String, ByVal strBrid As String)

        Dim dsTmp, dsRet As New DataSet
        Dim strNewVal As String

        Try
            With objseq
                dsTmp = objTDll.FnXMLToDS(.GetNextValue(strUnqID, strPurpose, strBrid), "")

                If dsTmp.Tables(0).Rows.Count > 0 Then
                    strNewVal = dsTmp.Tables(0).Rows(0).Item("Value")

                    Return strNewVal
                End If

            End With

        Catch

            Throw

        Finally

        End Try

    End Function


#End Region

#Region "Fn Assign Address to DS"
    ''' <summary>
    ''' Stamps audit and approval columns onto the ITEMDET table of an address XML and returns it in
    ''' attribute format. NC/GC mark the item auto-approved when FnChkApprv returns "0", or else
    ''' mark it for edit. MC records the modifier. A always marks it approved, adding the Auto
    ''' approver on "0". Creator fields are set for every tag.
    ''' </summary>
    Private Function FnAssignAddsToDS(ByVal Purp As String, ByVal KeyFldID As String, ByVal SubID As String, ByVal strAddsXml As String, ByVal AccessdDt As String, ByVal AccessdBy As String, ByVal Oprtn As String) As String

        Dim dsTmp As New DataSet
        Dim strLclArry() As String
        Dim ii As Integer
        Dim strCurrValue As String
        Dim dt As New DataTable

        Try
            strLclArry = New String(2) {}
            dsTmp = objTDll.FnXMLToDS(strAddsXml, "")

            If Oprtn = "NC" Or Oprtn = "GC" Then
                strLclArry = objUnAuth.FnChkApprv(strUnqID, StrMnuId)
                If (strLclArry(0) = "0") Then
                    FnAssignToDS(dsTmp, "LSTAPPRVDBY", "Auto", "ITEMDET")
                    FnAssignToDS(dsTmp, "LSTAPPRVDDT", AccessdDt, "ITEMDET")
                    FnAssignToDS(dsTmp, "APPROVE", "Y", "ITEMDET")
                    FnAssignToDS(dsTmp, "REJECT", "N", "ITEMDET")
                    FnAssignToDS(dsTmp, "SENDTOEDIT", "N", "ITEMDET")

                Else
                    ' Empty values only create missing columns, because FnAssignToDS never writes
                    ' "" to a cell; existing LSTAPPRVDBY values stay as they were.
                    FnAssignToDS(dsTmp, "LSTAPPRVDBY", "", "ITEMDET")
                    FnAssignToDS(dsTmp, "LSTAPPRVDDT", "", "ITEMDET")
                    FnAssignToDS(dsTmp, "APPROVE", "N", "ITEMDET")
                    FnAssignToDS(dsTmp, "REJECT", "", "ITEMDET")
                    FnAssignToDS(dsTmp, "SENDTOEDIT", "Y", "ITEMDET")
                End If

                FnAssignToDS(dsTmp, "PURPOSE", Purp, "ITEMDET")
                FnAssignToDS(dsTmp, "ID", KeyFldID, "ITEMDET")
                FnAssignToDS(dsTmp, "SUBID", SubID, "ITEMDET")

            ElseIf Oprtn = "MC" Then
                FnAssignToDS(dsTmp, "LSTMODBY", AccessdBy, "ITEMDET")
                FnAssignToDS(dsTmp, "LSTMODDT", AccessdDt, "ITEMDET")

            ElseIf Oprtn = "A" Then

                strLclArry = objUnAuth.FnChkApprv(strUnqID, StrMnuId)
                If (strLclArry(0) = "0") Then
                    FnAssignToDS(dsTmp, "LSTAPPRVDBY", "Auto", "ITEMDET")
                    FnAssignToDS(dsTmp, "LSTAPPRVDDT", AccessdDt, "ITEMDET")
                    FnAssignToDS(dsTmp, "APPROVE", "Y", "ITEMDET")
                    FnAssignToDS(dsTmp, "REJECT", "N", "ITEMDET")
                    FnAssignToDS(dsTmp, "SENDTOEDIT", "N", "ITEMDET")

                Else
                    FnAssignToDS(dsTmp, "APPROVE", "Y", "ITEMDET")
                    FnAssignToDS(dsTmp, "REJECT", "N", "ITEMDET")
                    FnAssignToDS(dsTmp, "SENDTOEDIT", "N", "ITEMDET")

                End If

                FnAssignToDS(dsTmp, "PURPOSE", Purp, "ITEMDET")
                FnAssignToDS(dsTmp, "ID", KeyFldID, "ITEMDET")
                FnAssignToDS(dsTmp, "SUBID", SubID, "ITEMDET")
            End If

            FnAssignToDS(dsTmp, "CRTDBY", AccessdBy, "ITEMDET")
            FnAssignToDS(dsTmp, "CRTDDT", AccessdDt, "ITEMDET")

            strCurrValue = objTDll.FnXMLInAttrFrmt(dsTmp)

            Return strCurrValue
        Catch

            Throw

        End Try

    End Function
#End Region

#Region "Assign Addresses to DataSets"


    ''' <summary>
    ''' Sets a column on a table chosen by index or name. If the column is missing, it is added as a
    ''' string column and every row gets the value. If the column exists, only the row at the shared
    ''' index inti is written. An empty ItmVal is never written.
    ''' </summary>
    Private Function FnAssignToDS(ByRef DSet As DataSet, ByVal ItmName As String, ByVal ItmVal As String, Optional ByVal TblNumber As String = "0")
        Dim intLoop As Integer
        Try
            If DSet.Tables(TblNumber).Columns.Contains(ItmName) = False Then
                DSet.Tables(TblNumber).Columns.Add(ItmName, Type.GetType("System.String"))

                For intLoop = 0 To DSet.Tables(TblNumber).Rows.Count - 1
                    If ItmVal <> "" Then
                        DSet.Tables(TblNumber).Rows(intLoop).Item(ItmName) = ItmVal.ToString
                    End If
                Next

            Else
                If ItmVal <> "" Then

                    DSet.Tables(TblNumber).Rows(inti).Item(ItmName) = ItmVal.ToString
                End If

            End If

        Catch

            Throw

        End Try

    End Function

    ''' <summary>
    ''' Adds the column unconditionally, so a name already in table 0 makes Columns.Add throw; table
    ''' 0 also needs row 0.
    ''' </summary>
    Private Function FnAssignToDSAdd(ByRef DSet As DataSet, ByVal ItmName As String, ByVal ItmVal As String)
        Try
            DSet.Tables(0).Columns.Add(ItmName, Type.GetType("System.String"))
            DSet.Tables(0).Rows(0).Item(ItmName) = ItmVal.ToString()

        Catch

            Throw

        End Try

    End Function

    ''' <summary>
    ''' Like FnAssignToDS, but every row is filled whether or not the column already existed. The
    ''' existing-column check compares names with the file's string comparison rather than
    ''' Columns.Contains.
    ''' </summary>
    Private Function FnAssignToDSApp(ByRef DSet As DataSet, ByVal strItmName As String, ByVal strItmVal As String, Optional ByVal StrTblNum As String = "0")

        Dim i As Integer
        Dim tVal, tName As String
        Dim tblCount As Integer
        Dim bValIsNum As Boolean
        Dim fnd As Boolean = False

        Try
            With DSet

                For i = 0 To .Tables(StrTblNum).Columns.Count - 1
                    If .Tables(StrTblNum).Columns(i).ColumnName = strItmName Then
                        fnd = True
                        Exit For
                    End If
                Next

                If fnd = False Then
                    .Tables(StrTblNum).Columns.Add(strItmName, Type.GetType("System.String"))
                End If

                For i = 0 To .Tables(StrTblNum).Rows.Count - 1
                    If strItmVal <> "" Then

                        .Tables(StrTblNum).Rows(i).Item(strItmName) = strItmVal.ToString

                    End If
                Next

            End With

        Catch

            Throw

        Finally

        End Try


    End Function

#End Region
#End Region

End Class
End Namespace
