' Handles the server side of a screen that records, modifies, approves, rejects, deletes and views
' a delegation of loan-sanctioning powers, exchanging data as XML strings. Each entry point that
' takes screen XML first calls FnAssgnEvToStr to copy session values from ColnEntVar into fields.
' It then parses the XML into the dsRtn DataSet and opens a connection in objtxn under the key
' strUnqID. Next it branches on the operation tag, calls the delegation DAL or the
' unauthorised-record queue, and returns a string array whose element 0 is a status code and
' element 1 is dsRtn serialised with the appended messages. FnTaskGroup and its callers build
' TBLOMTASK rows that tell the screen how to enable, show, lock or hide controls. Almost all
' working values are class fields, so what one call leaves behind on an instance is visible to the
' next call.
Imports System.Xml
Imports WELNONOFRW
Imports WELNONOFRW.FRW
Imports WELNONOFRW.FRW.TTMessage
Imports WELNONO.INTACCTS
Imports WELNONO.DAL_WELNONO
Namespace OM_INTACCTS
''' <summary>
''' Holds its helpers, DataSets and session strings as instance fields rather than locals, so
''' methods pass data to each other through these fields as well as through parameters.
''' </summary>
Public Class OM_DelegatioOfLoanSanctioning




    ''' <summary>
    ''' Supplies the connection string that FnAssgnEvToStr stores in strconn; FnRtnListItem and
    ''' FnCallFrmUIEvent open their connections with that stored value.
    ''' </summary>
    Dim objBbkConfig As New WELNONOFRW.FRW.CBS_Config.CBS_Config
    Dim objBL As New BL.BL_DelegatioOfLoanSanctioning
    Dim objdraft As New FRW.TTDraft.DAL_Draft
    Dim objDAL As New DAL_INTACCTS.DAL_DelegationOfLoanSanctioning
    Dim ObjWELNONO As New DAL_WELNONO.clsWELNONO
    Dim objTDll As New FRW.TTDeveloper.StrManip
    Dim objTheDll As New FRW.TTDeveloper.StrManip
    Dim objWELNONOGEN As New WELNONOGEN.clsWELNONOGEN
    Dim objXMLMsg As New FRW.TTXMLMessage.clsXMLMessage
    ''' <summary>
    ''' Connection and transaction manager keyed by strUnqID; every create, commit, rollback and
    ''' close in this class passes the same key, so the key must not change between opening and
    ''' closing.
    ''' </summary>
    Dim objtxn As New TTDataAccess.FRW.TTDataAccess.DAComCon
    Dim objsys As New DAL_WELNONO.clsWELNONO
    ''' <summary>
    ''' Sequence generator behind FnSeqNoGen, FnSetAutoNum and FnGetAutoNum; FnFetchFrmDB draws new
    ''' SlNo values through it.
    ''' </summary>
    Dim objseq As New FRW.TTSeqCreator.DAComCon_SeqCreator
    ''' <summary>
    ''' Unauthorised-queue helper used by the NC/GC branch, the U fetch and FnAssignAddsToDS; the MC
    ''' branch uses objUnAuth instead, and approval uses a local instance.
    ''' </summary>
    Dim objuna As New FRW.TTUnAuthorized.TTUnAuthorized
    Dim objTTDepr As New FRW.TTDeveloper.StrManip
    Dim objBSGen As New WELNONOGEN.clsWELNONOGEN
    Dim objadd As New DAL_INTACCTS.DAL_DelegationOfLoanSanctioning
    Dim objBSyGen As New WELNONOGEN.clsWELNONOGEN
    Dim objBConfg As New FRW.CBS_Config.CBS_Config
    Dim objUnAuth As New WELNONOFRW.FRW.TTUnAuthorized.TTUnAuthorized
    ''' <summary>
    ''' Parsed screen data that the entry points refill with FuncGetXMLString; its TBLCONTROL row is
    ''' where fetched values are written before the DataSet is serialised back.
    ''' </summary>
    Dim dsRtn As New DataSet
    Dim dsBy As New DataSet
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
    Dim dddd As New DataSet
    Dim DRW As DataRow
    Dim dradd As DataRow
    ''' <summary>
    ''' Status/XML pair returned by FnFetchFrmDB, which has no local of this name; FnSetToDB,
    ''' FnDeleteFrmDB and FnCallFrmUIEvent declare locals that hide it.
    ''' </summary>
    Dim StrRet(2) As String
    Dim StrUnRet(2) As String
    Dim StrAddRet(2) As String
    Dim StrRetLcl(2) As String
    Dim strChargeID(2) As String
    Dim Ret(2) As String
    Dim RetDesc(2) As String
    ''' <summary>
    ''' Shared result pair written by many DAL and queue calls; because it is a field, its contents
    ''' survive from one call on the instance to the next and are read in FnFetchFrmDB's M branch
    ''' and at the end of FnSetToDB.
    ''' </summary>
    Dim strLclRet(2) As String
    Dim strAppRet(2) As String
    Dim StrSelChkLstItems() As String
    Dim inti As Integer
    Dim IntVald As Integer
    Dim strLogDtTime As String
    Dim strUsrID As String
    Dim strScrMVal As String
    Dim stropbrid As String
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
    Dim strerrmsg As String
    Dim strlang As String
    Dim strTblName As String
    Dim strOPRTN As String
    ''' <summary>
    ''' Key under which objtxn registers the connection; built as user ID + menu ID + date-time
    ''' string.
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
    ''' <summary>
    ''' Prepares the screen on first load: parses the XML, stamps the session branch onto the
    ''' control row and returns "-1" with the re-serialised XML; no connection is opened here.
    ''' </summary>
    Function FnInitPage(ByVal strXml As String, Optional ByVal AllowOverride As Boolean = False) As String()


        Try
            Dim dsLoad As New DataSet
            Dim Strret(2) As String
            dsLoad.DataSetName = "DETAIL"
            ' Parses into a local DataSet and copies the session values into fields, so the calls
            ' that follow can read evBrId and the stored language and user values.
            FnAssgnEvToStr(strXml, ColnEntVar, dsLoad)
            objXMLMsg.FuncGetXMLString(strXml, ColnEntVar, dsRtn, strerrmsg, _ScrXmlSchema)

            ' Overwrites OprBrID on the first TBLCONTROL row with the session branch, so whatever
            ' branch the incoming XML carried is replaced before it goes back.
            dsRtn.Tables("TBLCONTROL").Rows(0)("OprBrID") = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evBrId")

            ' "-1" is the success code used throughout this class; failure paths return "0", and
            ' some validation paths return "1".
            Strret(0) = "-1"
            Strret(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg)

            Return Strret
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
    Private _ParentScrId As String

    ''' <summary>
    ''' FnSetToDB assigns evScrId to the backing field before it reads it, so a value set through
    ''' this property does not reach that method's unauthorised-queue logic.
    ''' </summary>
    Public Property ParentMnuId() As String
        Get
            Return _ParentMnuId
        End Get
        Set(ByVal value As String)
            _ParentMnuId = value
        End Set
    End Property
    Private _ParentMnuId As String

    Public Property ParentXML() As String
        Get
            Return _ParentXML
        End Get
        Set(ByVal value As String)
            _ParentXML = value
        End Set
    End Property
    Private _ParentXML As String
    ''' <summary>
    ''' _ScrXmlSchema is passed to every FuncGetXMLString call and copied onto objBL, so
    ''' ScrXmlSchema should be set before any entry point runs.
    ''' </summary>
    Private strScrChangXML As String
    Private _ScrXmlSchema As String
    ''' <summary>
    ''' Session entity collections from which FnRtnEntColValue reads the ev-prefixed values;
    ''' FnFetchFrmDB changes evTaskName in them before serialising.
    ''' </summary>
    Private ColnEntVar() As Collection

    ''' <summary>
    ''' Shared first step of the entry points. It parses strXML into DS with ColnEntVar and the
    ''' schema, then fills strconn, menu, user, date-time, language, operation tag, branch and
    ''' screen fields. Last, it builds strUnqID. It works on the ColnEntVar field rather than the
    ''' Coln argument, and it returns no value.
    ''' </summary>
    Private Function FnAssgnEvToStr(ByVal strXML As String, ByRef Coln() As Collection, ByRef DS As DataSet)


        Try
            'Added for validation of XML Structure
            objXMLMsg.FuncGetXMLString(strXML, ColnEntVar, DS, strerrmsg, _ScrXmlSchema)
            strconn = objBbkConfig.GetCnStr
            StrMnuId = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evMnuId")
            strCrtdBy = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evUsrId")
            strCrtdDtTime = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evDateTime")
            strlang = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evUsrBrwLang")
            strOPRTN = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evOprtnTag")
            StrOprBrId = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evBrId")
            strScrID = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evScrId")
            ' Concatenates user, menu and date-time; for example, user "U1", menu "M5" and
            ' date-time "A B" give "U1M5A B".
            strUnqID = strCrtdBy + StrMnuId + strCrtdDtTime
            ' Removes spaces, so the example above becomes "U1M5AB"; FnSetToDB, FnFetchFrmDB and
            ' FnDeleteFrmDB rebuild strUnqID without this step, so there the key keeps any spaces.
            strUnqID = Replace(strUnqID, " ", "")
        Catch ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Saves the screen according to the operation tag: NC or GC creates a delegation, MC modifies
    ''' it, A approves it and R rejects it. Each branch serialises dsRtn with its messages and
    ''' returns the local StrRet. Any other tag returns the strLclRet field with the XML placed in
    ''' element 1. The connection is opened here and closed in Finally on every path.
    ''' </summary>
    Function FnSetToDB(ByVal strXml As String, ByVal AllowOverride As String) As String()
        Try
            Dim StrRet(2) As String
            Dim DsAdd As New DataSet
            Dim dsload As New DataSet
            Dim dsNext As New DataSet
            Dim strAddsRef As String
            Dim StrBrID As String
            Dim strSlNo As String
            Dim strchecksum As String
            Dim StrFldNm As String
            Dim StrtblNm As String
            Dim StrCrtedBy As String
            dsload = New DataSet
            ' Starts at "0" but is replaced by the SlNo of the first table's first row before any
            ' branch runs.
            strSlNo = "0"
            StrCommitFld = "-1"
            ' Parses into the ds field; dsRtn is filled separately on the next line and is the
            ' DataSet the branches serialise and return.
            FnAssgnEvToStr(strXml, ColnEntVar, ds)
            objXMLMsg.FuncGetXMLString(strXml, ColnEntVar, dsRtn, strerrmsg, _ScrXmlSchema)
            ' Re-reads the session values through objBSyGen, replacing what FnAssgnEvToStr set;
            ' strUsrID and strLogDtTime are set only here and in the other entry points that
            ' repeat this block.
            strScrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evScrId")
            strUsrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evUsrId")
            strOPRTN = objBSyGen.FnRtnEntColValue(ColnEntVar, "evOprtnTag")
            StrMnuId = objBSyGen.FnRtnEntColValue(ColnEntVar, "evMnuId")
            StrBrId = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBrId")
            strLogDtTime = objBSyGen.FnRtnEntColValue(ColnEntVar, "evDateTime")
            strlang = objBSyGen.FnRtnEntColValue(ColnEntVar, "evUsrBrwLang")
            StrOprBrId = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBrID")
            'BL Instantiation and Make the server connection
            strUnqID = strUsrID + StrMnuId + strLogDtTime
            strconn = objBConfg.GetCnStr

            ' Opens the connection registered under strUnqID; every commit, rollback and close
            ' below passes the same key.
            objtxn.FuncCreateConnection(strUnqID, strconn)

            '---- Get the Primary Key Information Key value Field-----

            strSlNo = dsRtn.Tables(0).Rows(0)("SlNo")
            ' Primary key of the held record from TBLCONTROLDEF; this branch set reads it but does
            ' not pass it on, while FnFetchFrmDB's U branch uses it.
            strPKID = dsRtn.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID")

            ' Record key for the unauthorised-queue calls, taken from the same SlNo cell as
            ' strSlNo.
            strScrMnVal = dsRtn.Tables(0).Rows(0)("SlNo")
            strTblName = dsRtn.Tables(0).TableName

            StrDispFld = dsRtn.Tables("TBLCONTROL").Rows(0)("SlNo")

            ' The unauthorised-queue steps in NC/GC and MC depend on this being non-empty, and it
            ' comes from evScrId rather than the ParentMnuId property.
            _ParentMnuId = objBSyGen.FnRtnEntColValue(ColnEntVar, "evScrId")
            StrFldNm = dsRtn.Tables("TBLCONTROL").Rows(0)("SlNo")
            ' Filled from evBusnsDt and passed in the table-name position of the FnInsertUnAuth
            ' calls.
            StrtblNm = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBusnsDt")
            StrCrtedBy = objBSyGen.FnRtnEntColValue(ColnEntVar, "evUsrId")

            objBL.ScrXmlSchema = _ScrXmlSchema
            ' Create path: the whole dsRtn is serialised to XML and handed to the DAL together
            ' with SlNo and the connection key.
            If strOPRTN = "NC" Or strOPRTN = "GC" Then
                strAddsRef = objTDll.FnDSToXML(dsRtn)
                If _ParentMnuId <> "" Then

                    ' Looks up the record under the parent menu and, only when that returns "0",
                    ' queues the XML under the parent menu; the create goes ahead whatever the
                    ' queue calls return.
                    Ret = objuna.FnFetchFrmUnAuth(strUnqID, _ParentMnuId, strScrMnVal, StrOprBrId)
                    If Ret(0) = "0" Then
                        Ret = objuna.FnInsertUnAuth(strUnqID, _ParentMnuId, strScrMnVal, StrOprBrId, StrFldNm, StrCrtedBy, StrtblNm, strAddsRef)
                    End If
                End If
                ' Create call; its element 0 of "-1" means success and anything else is treated as
                ' failure.
                strLclRet = objDAL.FuncINT_sDelegatioOfLoanSanctioning(strAddsRef, strSlNo, strUnqID)
                ' On success this branch does not commit itself; the commit comes from the Finally
                ' block. StrRet(0) is "-1" on success and "0" on failure.
                If strLclRet(0) = "-1" Then
                    'Delegation to Employee Created Successfully.."
                    StrRet(0) = "-1"

                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P020", "Process", objTDll.FNReadResource("P020", strlang, "MSG"), "")
                Else
                    'Error in Creating Delegation to Employee Contact Administrator
                    StrRet(0) = "0"
                    ' The failure message goes out under code P020 but carries the resource text
                    ' of P006.
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P020", "Process", objTDll.FNReadResource("P006", strlang, "MSG"), "")
                    objtxn.FuncRollbackTransaction(strUnqID)
                End If
                StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg)

                Return StrRet
            ElseIf strOPRTN = "MC" Then
                Dim strCntrlsXML As String
                Dim strdxml As String
                Dim strDrftNo As String
                strdxml = objTDll.FnDSToXML(dsRtn)
                ' Queue order with a parent menu: fetch under the parent, and if that returns "0",
                ' insert under the parent and, on "-1", insert again under this menu. If the fetch
                ' returns anything else, insert under this menu only. Without a parent menu, a
                ' single insert goes under this menu. The modify below runs whatever these inserts
                ' return.
                If _ParentMnuId <> "" Then
                    strLclRet = objUnAuth.FnFetchFrmUnAuth(strUnqID, _ParentMnuId, strScrMnVal, StrOprBrId)
                    If strLclRet(0) = "0" Then
                        strLclRet = objUnAuth.FnInsertUnAuth(strUnqID, _ParentMnuId, strScrMnVal, StrOprBrId, StrFldNm, strUsrID, StrtblNm, strdxml)
                        If strLclRet(0) = "-1" Then
                            strLclRet = objUnAuth.FnInsertUnAuth(strUnqID, StrMnuId, strScrMnVal, StrOprBrId, StrFldNm, strUsrID, StrtblNm, strdxml)
                            If strLclRet(0) <> "-1" Then
                                strDrftNo = "0"
                            End If
                        Else
                            strDrftNo = "0"
                        End If
                    Else
                        strLclRet = objUnAuth.FnInsertUnAuth(strUnqID, StrMnuId, strScrMnVal, StrOprBrId, StrFldNm, strUsrID, StrtblNm, strdxml)
                        If strLclRet(0) <> "-1" Then
                            strDrftNo = "0"
                        End If
                    End If
                Else
                    strLclRet = objUnAuth.FnInsertUnAuth(strUnqID, StrMnuId, strScrMnVal, StrOprBrId, StrFldNm, strUsrID, StrtblNm, strdxml)
                    If strLclRet(0) <> "-1" Then
                        strDrftNo = "0"
                    End If
                End If

                ' Unlike the create call, this DAL call takes the connection key first and the XML
                ' last.
                strLclRet = objDAL.FuncINT_sModDelegatioOfLoanSanctioning(strUnqID, strSlNo, strdxml)
                If strLclRet(0) = "-1" Then
                    'Delegation to Customer Modified successfully...
                    StrRet(0) = "-1"

                    ' Both outcomes append resource P001, so callers must read StrRet(0), not the
                    ' message, to tell success from failure.
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P020", "Process", objTDll.FNReadResource("P001", strlang, "MSG"), "")
                    objtxn.FuncCommitTransaction(strUnqID)
                Else
                    'Delegation to Employee Modified Successfully.."
                    StrRet(0) = "0"
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P020", "Process", objTDll.FNReadResource("P001", strlang, "MSG"), "")

                    objtxn.FuncRollbackTransaction(strUnqID)
                End If
                StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg)
                Return StrRet


            ElseIf strOPRTN = "A" Then
                Dim Strrefer As String
                Dim StrApprouuXml As String
                Dim objUnAuth As New WELNONOFRW.FRW.TTUnAuthorized.TTUnAuthorized
                Dim dsSeqNo As New DataSet
                Dim ObjTheDll As New FRW.TTDeveloper.StrManip
                Dim strapprouu() As String
                Dim strMsgNo As String
                strAddsRef = objTDll.FnDSToXML(dsRtn)
                ' FnApprove answers "1" to proceed; any other code skips the DAL approval.
                strapprouu = objUnAuth.FnApprove(strUnqID, StrMnuId, strScrMnVal, StrOprBrId, strUsrID, StrtblNm)
                If strapprouu(0) = "1" Then

                    ' Note the reversed convention of this call: element 0 of "-1" is treated as
                    ' failure (E001, rollback), and any other value as success (P003, commit).
                    strLclRet = objDAL.FnHO_sApproveDelegatioOfLoanSanctioning(strUnqID, strSlNo, strAddsRef)
                    If strLclRet(0) = "-1" Then
                        StrRet(0) = "0"
                        strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "E001", "Error", objTDll.FNReadResource("E001", strlang, "MSG"), "")
                        objtxn.FuncRollbackTransaction(strUnqID)
                    Else
                        StrRet(0) = "-1"

                        strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P003", "Process", objTDll.FNReadResource("P003", strlang, "MSG"), "")
                        objtxn.FuncCommitTransaction(strUnqID)
                    End If
                ElseIf strapprouu(0) = "2" Then
                    ' Codes 2, 3, 4 and 5 map to P014, P007, V040 and P008; for example, code "4"
                    ' returns status "0" with message V040.
                    strMsgNo = "P014"
                ElseIf strapprouu(0) = "3" Then
                    strMsgNo = "P007"
                ElseIf strapprouu(0) = "4" Then
                    strMsgNo = "V040"
                ElseIf strapprouu(0) = "5" Then
                    strMsgNo = "P008"
                End If
                ' For code "1", strMsgNo stays Nothing, and VB treats Nothing as equal to "", so
                ' no extra message is added after the approval result.
                If strMsgNo <> "" Then
                    StrRet(0) = "0"
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, strMsgNo, "Process", ObjTheDll.FNReadResource(strMsgNo, strlang, "MSG"), "")
                End If
                StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg)
                Return StrRet

            ElseIf strOPRTN = "R" Then
                Dim strReject As String
                Dim StrRejectedXml As String
                Dim strRejRet() As String
                StrRejectedXml = objTDll.FnDSToXML(dsRtn)
                strLclRet = objDAL.HO_sRejectDelegatioOfLoanSanctioning(strUnqID, strSlNo, StrRejectedXml)
                If strLclRet(0) = "-1" Then
                    StrRet(0) = "0"

                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "E001", "Error", objTDll.FNReadResource("E001", strlang, "MSG"), "")
                    objtxn.FuncRollbackTransaction(strUnqID)
                Else
                    StrRet(0) = "-1"
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P004", "Process", objTDll.FNReadResource("P004", strlang, "MSG"), "")
                    objtxn.FuncCommitTransaction(strUnqID)
                End If
                StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg)
                Return StrRet
            End If
            ' Reached only for tags other than NC, GC, MC, A and R; element 0 is whatever the last
            ' call on this instance left in strLclRet.
            strLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg)
            Return strLclRet
        Catch ex As Exception
            ' Marks the transaction for rollback in Finally before the exception is rethrown to
            ' the caller.
            StrCommitFld = "0"
            Throw
        Finally

            ' StrCommitFld is set to "-1" near the top of this method and only an exception
            ' changes that value, so this block commits under strUnqID before the connection is
            ' closed, whichever branch ran, and rolls back after an exception.
            If StrCommitFld = "-1" Then
                objtxn.FuncCommitTransaction(strUnqID)
            Else
                objtxn.FuncRollbackTransaction(strUnqID)
            End If
            ' Always closes the connection for this key, after the commit or rollback above.
            objtxn.FuncCloseConnection(strUnqID)

        End Try
    End Function
    ''' <summary>
    ''' Turns an approval result into ERROR messages. It reads the business date, stores the PrdID
    ''' of CUS_tShrAcctMst into the StrBrId field and reads its AcctID. It then walks the rows of
    ''' the result DataSet, appending one message per row and keeping the growing message XML in
    ''' strLclRet(1). It returns no value; callers see the results through the ByRef strLclRet and
    ''' the strerrmsg field.
    ''' </summary>
    Function FnChkChildApproval(ByVal strUnqID As String, ByVal ds As DataSet, ByRef strLclRet() As String) As String()
        Try

            Dim strMsgNo As String

            Dim strOprBrCode As String
            Dim intRows As Integer
            Dim i As Integer
            Dim strBrDt As String
            Dim strMsgData As String
            Dim strMsgParam As String
            Dim strapprv(2) As String
            Dim dsAppRes As DataSet
            strBrDt = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evBusnsDt")

            ' Requires ds to hold a CUS_tShrAcctMst table with at least one row, and overwrites
            ' the StrBrId field that other methods also use.
            StrBrId = ds.Tables("CUS_tShrAcctMst").Rows(0)("PrdID")
            strOprBrCode = ds.Tables("CUS_tShrAcctMst").Rows(0)("AcctID")
            ' When the caller's result already failed, its message XML becomes the base that the
            ' loop below appends to.
            If strLclRet(0) = "0" Then
                strerrmsg = strLclRet(1)
            End If
            dsAppRes = New DataSet
            If strapprv(0) = "0" Then

                dsAppRes = objTDll.FnXMLToDS(strapprv(1))
                ' Upper loop bound is count - 1, so an empty result table gives -1 and the loop
                ' body is skipped.
                intRows = dsAppRes.Tables(0).Rows.Count - 1
                For i = 0 To intRows
                    strLclRet(0) = strapprv(0)


                    strerrmsg1 = objTDll.FNReadResource(dsAppRes.Tables(0).Rows(i)("ERRORNO"), strlang, "MSG")

                    ' Merges the row's VALUE parameters into the resource text before the message
                    ' is appended under the row's ERRORNO.
                    strMsgParam = FRW.TTXMLMessage.clsXMLMessage.FnAssgnMsgParam(dsAppRes.Tables(0).Rows(i)("VALUE"), strerrmsg1)
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, dsAppRes.Tables(0).Rows(i)("ERRORNO"), "ERROR", strMsgParam)
                    strLclRet(1) = strerrmsg
                Next


            End If

        Catch ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Loads data for the screen according to the operation tag: N draws a new serial number, M and
    ''' V read the stored delegation into TBLCONTROL, and U restores a held unauthorised record. V
    ''' first runs key validation and an existence check. Most paths end by serialising dsRtn into
    ''' the StrRet field; M and the early V exits return sooner. The connection is closed in
    ''' Finally.
    ''' </summary>
    Function FnFetchFrmDB(ByVal strXml As String, Optional ByVal AllowOverride As Boolean = False) As String()
        Try

            Dim strBrID As String
            Dim dsLoad As DataSet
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
            'BL Instantiation and Make the server connection
            strUnqID = strUsrID + StrMnuId + strLogDtTime
            strconn = objBConfg.GetCnStr
            objtxn.FuncCreateConnection(strUnqID, strconn)
            objBL.ScrXmlSchema = _ScrXmlSchema

            '---- Get the Key value Field-----

            strBrID = dsRtn.Tables(0).Rows(0)("SlNo")
            ' Record key of the held entry, used by the U branch to fetch it and written back into
            ' the restored DataSet.
            strPKID = dsRtn.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID")
            ' strBrID, despite its name, holds the first table's SlNo and is the key passed to the
            ' select and view calls below.
            strScrMnVal = dsRtn.Tables(0).Rows(0)("SlNo")
            strTblName = dsRtn.Tables(0).TableName
            StrDispFld = dsRtn.Tables("TBLCONTROL").Rows(0)("SlNo")
            ' New-record mode: the next value of the SINODEL sequence becomes the SlNo shown on
            ' the screen; nothing is written to the database here.
            If strOPRTN = "N" Then

                dsRtn.Tables("TBLCONTROL").Rows(0)("SlNo") = FnGetAutoNum(strUnqID, "SINODEL")

                StrRet(0) = "-1"

            ElseIf strOPRTN = "M" Then
                Dim strBrUsrID As String
                Dim strModRet(2) As String
                strBrUsrID = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evBusnsDt")
                ' Reads the stored delegation for this SlNo; its XML must contain a table named
                ' "table" with at least one row, or the copies below throw.
                StrRet = objDAL.FuncINT_sSELDelegatioOfLoanSanctioning(strUnqID, strBrID, AllowOverride)
                dsAdd = New DataSet
                dsAdd = objTDll.FnXMLToDS(StrRet(1))
                ' Copies eight stored fields onto the control row: branch, manager name, cadre,
                ' joining date, powers delegated, sanction reference, effective date and remarks.
                dsRtn.Tables("TBLCONTROL").Rows(0)("BrID") = dsAdd.Tables("table").Rows(0)("BrID")
                dsRtn.Tables("TBLCONTROL").Rows(0)("BranchManagerName") = dsAdd.Tables("table").Rows(0)("BranchManagerName")
                dsRtn.Tables("TBLCONTROL").Rows(0)("BranchHeadCadre") = dsAdd.Tables("table").Rows(0)("BranchHeadCadre")
                dsRtn.Tables("TBLCONTROL").Rows(0)("DateOfJoing") = dsAdd.Tables("table").Rows(0)("DateOfJoing")
                dsRtn.Tables("TBLCONTROL").Rows(0)("SanctionPowersDelegated") = dsAdd.Tables("table").Rows(0)("SanctionPowersDelegated")
                dsRtn.Tables("TBLCONTROL").Rows(0)("SanctionReference") = dsAdd.Tables("table").Rows(0)("SanctionReference")
                dsRtn.Tables("TBLCONTROL").Rows(0)("WithEffectFrom") = dsAdd.Tables("table").Rows(0)("WithEffectFrom")
                dsRtn.Tables("TBLCONTROL").Rows(0)("Remarks") = dsAdd.Tables("table").Rows(0)("Remarks")

                StrRet(0) = "-1"

                ' Decides on strLclRet, which this branch has not assigned, so it sees whatever an
                ' earlier call on this instance left there. "0" returns status "1" with V017, and
                ' any other value returns "-1".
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



            ElseIf strOPRTN = "U" Then
                ' Fetches the held record by its primary key; the first cell of the first returned
                ' table holds the full screen XML, which then replaces dsRtn.
                strLclRet = objuna.FnGETUnAuth(strUnqID, strPKID)
                dss = objTDll.FnXMLToDS(strLclRet(1))
                dsRtn = objTDll.FnXMLToDS(dss.Tables(0).Rows(0)(0))
                ' The restored XML's TBLCONTROLDEF key is reset to the key used for the fetch.
                dsRtn.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID") = strPKID
                ObjWELNONO.FnReturnRecStatusEnt(strUnqID, strlang, StrMnuId, strScrMnVal, ColnEntVar, strOPRTN, StrOprBrId, "N", "N")
                dsLoad = New DataSet
                StrRet(0) = "-1"
            ElseIf strOPRTN = "V" Then
                objBL.ScrXmlSchema = _ScrXmlSchema
                ' Key validation runs on XML built from the ds field, not dsRtn; a "0" result is
                ' returned to the caller unchanged.
                strLclRet = objBL.FnKeyvaldtn(strUnqID, objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg))
                If strLclRet(0) = "0" Then
                    'If the Record Exist Successfully it has to map the retval with value 0
                    StrRet(0) = strLclRet(0)
                    StrRet(1) = strLclRet(1)
                    Return StrRet

                End If
                If strLclRet(0) = "-1" Then
                    ' Existence check on dsRtn; "0" here is reported as status "1" with the
                    ' checker's XML, which stops the view.
                    strLclRet = objBL.FnChkExists(strUnqID, objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg))
                    If strLclRet(0) = "0" Then
                        'If the Record Exist Successfully it has to map the retval with value 0
                        StrRet(1) = strLclRet(1)
                        StrRet(0) = "1"
                        Return StrRet

                    End If

                    ' View fetch; StrRet keeps the DAL's own status when the result has a Table
                    ' but no rows, because nothing below overwrites it.
                    StrRet = objadd.FuncINT_sViewDelegatioOfLoanSanctioning(strUnqID, strBrID, AllowOverride)
                    DsSel = objTDll.FnXMLToDS(StrRet(1))

                    ' Tables.Contains matches names without regard to case, so a result table
                    ' named "table" also passes.
                    If (DsSel.Tables.Contains("Table")) Then
                        If DsSel.Tables("Table").Rows.Count > 0 Then

                            dsRtn.Tables("TBLCONTROL").Rows(0)("BrID") = DsSel.Tables(0).Rows(0)("BrID")
                            dsRtn.Tables("TBLCONTROL").Rows(0)("BranchManagerName") = DsSel.Tables(0).Rows(0)("BranchManagerName")
                            dsRtn.Tables("TBLCONTROL").Rows(0)("BranchHeadCadre") = DsSel.Tables(0).Rows(0)("BranchHeadCadre")
                            dsRtn.Tables("TBLCONTROL").Rows(0)("DateOfJoing") = DsSel.Tables(0).Rows(0)("DateOfJoing")
                            dsRtn.Tables("TBLCONTROL").Rows(0)("SanctionPowersDelegated") = DsSel.Tables(0).Rows(0)("SanctionPowersDelegated")
                            dsRtn.Tables("TBLCONTROL").Rows(0)("SanctionReference") = DsSel.Tables(0).Rows(0)("SanctionReference")
                            dsRtn.Tables("TBLCONTROL").Rows(0)("WithEffectFrom") = DsSel.Tables(0).Rows(0)("WithEffectFrom")
                            dsRtn.Tables("TBLCONTROL").Rows(0)("Remarks") = DsSel.Tables(0).Rows(0)("Remarks")

                            ' Same record-status call as in the U branch, but with "Y" rather than
                            ' "N" as the first flag.
                            ObjWELNONO.FnReturnRecStatusEnt(strUnqID, strlang, StrMnuId, strScrMnVal, ColnEntVar, strOPRTN, StrOprBrId, "Y", "N")

                            ' When StrRetLcl holds a success code, its XML replaces the dsRtn just
                            ' filled above.
                            If StrRetLcl(0) = "-1" Then
                                dsRtn = objTDll.FnXMLToDS(StrRetLcl(1))
                            End If
                            StrRet(0) = "-1"
                        End If
                    Else
                        ' With no Table in the view result, the status is "0" with message P019.
                        StrRet(0) = "0"
                        strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P019", "PROCESS", objTDll.FNReadResource("P019", strlang, "MSG"))

                    End If


                End If
            End If
            ' evTaskName is changed in ColnEntVar before FuncSetXMLString receives that
            ' collection, so the serialisation gets the updated value.
            objWELNONOGEN.FnChngEntColValues(ColnEntVar, "evTaskName", "ChkLstBoxLoad")
            StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg)
            Return StrRet

        Catch ex As Exception
            Throw
        Finally
            ' Closes the connection opened above on every path, including after an exception.
            objtxn.FuncCloseConnection(strUnqID)
        End Try
    End Function
    ''' <summary>
    ''' Deletes the delegation keyed by TBLCONTROL SLNo. StrRet(0) is "-1" with P002 on success
    ''' and "0" with E001 on failure.
    ''' </summary>
    Function FnDeleteFrmDB(ByVal strXml As String, Optional ByVal AllowOverride As Boolean = False) As String()
        Try
            Dim StrRet(2) As String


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


            'BL Instantiation and Make the server connection
            strUnqID = strUsrID + StrMnuId + strLogDtTime
            strconn = objBConfg.GetCnStr

            objtxn.FuncCreateConnection(strUnqID, strconn)
            objBL.ScrXmlSchema = _ScrXmlSchema

            Dim strfldno As String
            Dim strTBlNm As String
            ' strTBlNm is assigned twice and ends as the first table's name; strfldno and strTBlNm
            ' are not passed on below.
            strTBlNm = "INT_tAcctMst"
            strfldno = dsRtn.Tables(0).Rows(0)("SLNo")
            ' The delete key comes from TBLCONTROL, while strfldno reads the same column from the
            ' first table.
            strSlNo = dsRtn.Tables("TBLCONTROL").Rows(0)("SLNo")
            strTBlNm = dsRtn.Tables(0).TableName
            Dim strDelDSXML As String
            strDelDSXML = objTDll.FnDSToXML(dsRtn)

            ' Reversed convention as in approval: "-1" from this call is treated as failure.
            strLclRet = objDAL.FnHO_sDeleteDelegationLoanSanction(strUnqID, strSlNo, strDelDSXML)
            If strLclRet(0) = "-1" Then
                StrRet(0) = "0"

                strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "E001", "Error", objTDll.FNReadResource("E001", strlang, "MSG"))
                objtxn.FuncRollbackTransaction(strUnqID)
            Else
                StrRet(0) = "-1"
                strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P002", "Process", objTDll.FNReadResource("P002", strlang, "MSG"))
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
    ''' Reads the description result in StrRet. It adds DBrID and DSellerCode columns when
    ''' FAM_tMasterCreation lacks DBrID. It then writes BrName and SellerCode from the first
    ''' description row into the first LON_tInstEnt row.
    ''' </summary>
    Private Function FnAssignDescrFlds(ByVal ds As DataSet)
        Dim dsDesc As New DataSet
        Dim StrRet() As String
        Try
            If StrRet(0) = "-1" Then
                dsDesc = objTheDll.FnXMLToDS(StrRet(1))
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

    Function FnRtnListItem(ByVal strPurpose As String, ByVal strxml As String) As String
        'Purpose : Fn will return Listitem for CBO from BackEnd
        Try
            Dim Strret As String
            Dim cn As New Collection
            Dim cv As New Collection
            Dim dsList As New DataSet

            FnAssgnEvToStr(strxml, ColnEntVar, ds)
            ' strUnqID and strconn come from the FnAssgnEvToStr call just above, so the key here
            ' has its spaces removed.
            objtxn.FuncCreateConnection(strUnqID, strconn)


            If strPurpose = "LCharge" Then
                ' PrdID becomes "Manual" when the first row's value is DBNull or the table has no
                ' rows; if the column is missing, strPrdId keeps the value from an earlier call.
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
                ' Parameter names and values go into parallel collections, so the name and value
                ' added together must keep the same position.
                cn.Add("@P_PrdID")
                cv.Add(strPrdId)
            End If


            ' FuncInitComp is called before every list fetch in this method.
            ObjWELNONO.FuncInitComp()
            DsObj = ObjWELNONO.FnRtnListItem(strUnqID, strPurpose, cv, cn)

            Strret = objTDll.FnDSToXML(DsObj)
            Return Strret
        Catch ex As Exception
            Throw
        Finally

            objtxn.FuncCloseConnection(strUnqID)

        End Try
    End Function

    ''' <summary>
    ''' Fills the description fields when the branch control changes. It reads BrID from TBLCONTROL
    ''' and fetches the matching employee details. It copies EmpLName, Desgn and DOJ into the
    ''' manager name, cadre and joining-date cells, then returns the DAL's status with the
    ''' re-serialised XML. The declared return type is omitted, so callers receive an Object holding
    ''' the string array.
    ''' </summary>
    Function FnCallFrmUIEvent(ByVal xmlstr As String, ByVal ctrlname As String, ByVal Eventname As String, Optional ByVal AllowOverride As Boolean = False)
        Try

            Dim StrRet(2) As String
            Dim strRes As String
            Dim drCus As DataSet
            Dim strBrIDfld As String
            drCus = New DataSet
            Dim dsGetDescpn As DataSet

            ' Preset to "-1"; the DAL call below replaces the whole array, so the caller gets the
            ' DAL's own status.
            strLclRet(0) = "-1"


            FnAssgnEvToStr(xmlstr, ColnEntVar, ds)
            objXMLMsg.FuncGetXMLString(xmlstr, ColnEntVar, dsRtn, strerrmsg, _ScrXmlSchema)
            StrBrId = dsRtn.Tables("TBLCONTROL").Rows(0)("BrID")

            ' Opens with the stored strconn; the success flag is kept in tranmode1.
            tranmode1 = objtxn.FuncCreateConnection(strUnqID, strconn)
            strLclRet = objDAL.FnGetDescDelegation(strUnqID, StrBrId)
            'Here we have Collection set both username and branchname
            dsGetDescpn = objTDll.FnXMLToDS(strLclRet(1))
            ' Requires at least one row in the description result; an empty result throws here,
            ' and Finally still closes the connection.
            dsRtn.Tables("TBLCONTROL").Rows(0)("BranchManagerName") = dsGetDescpn.Tables(0).Rows(0)("EmpLName")
            dsRtn.Tables("TBLCONTROL").Rows(0)("BranchHeadCadre") = dsGetDescpn.Tables(0).Rows(0)("Desgn")
            dsRtn.Tables("TBLCONTROL").Rows(0)("DateOfJoing") = dsGetDescpn.Tables(0).Rows(0)("DOJ")

            strLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg)
            Return strLclRet
        Catch ex As Exception
            Throw
        Finally
            objtxn.FuncCloseConnection(strUnqID)
        End Try

    End Function

    ''' <summary>
    ''' Appends TBLOMTASK rows that set the state of 17 customer-detail controls, plus two more in
    ''' AM mode. Mode "U" or "H" counts as read-only, and strCons "I" picks between the two patterns
    ''' of each mode. The flags passed are enable, visible, readonly and rowhide, in that order:
    ''' editable is y,y,n,n, hidden is n,n,n,y, read-only is n,y,y,n and read-only hidden is
    ''' n,n,y,y. ds must already contain TBLOMTASK, and the changes reach the caller through ds
    ''' itself.
    ''' </summary>
    Function Fntask(ByVal ds As DataSet, Optional ByVal strmode As String = "", Optional ByVal strCons As String = "I") As DataSet
        Try
            Dim strFlag As Boolean = False

            If strmode = "U" Then
                strmode = "ReadOnly"
            End If

            If strmode = "H" Then
                strmode = "ReadOnly"
            End If


            ' AM is not treated as read-only, so after these two locked rows the editable or
            ' hidden rows below are also added.
            If strmode = "AM" Then
                FnTaskGroup(ds, "TXTConstCode", "y", "y", "y", "n", "n", Nothing, True)
                FnTaskGroup(ds, "TXTPrdID", "y", "y", "y", "n", "n", Nothing, True)
            End If
            If (strmode <> "ReadOnly") Then
                If strCons = "I" Then

                    'Customer Information Editable With Hiding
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
                    'Customer Information Hidden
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
                    'Customer Information ReadOnly With Hiding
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
                    'Customer Information ReadOnly With Hiding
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
    ''' Rebuilds TBLOMTASK from scratch with seven string columns and one blank row, then adds
    ''' control rows for member ("Mem") or non-member ("NonMem") details. Any other customer type
    ''' adds none.
    ''' </summary>
    Function FntaskMember(ByVal ds As DataSet, Optional ByVal strCusType As String = "", Optional ByVal strmode As String = "") As DataSet
        Dim strFlag As Boolean = False
        Try

            Dim dcColnTsk As DataColumnCollection
            Dim drColnTsk As DataRow
            ' DataTableCollection.Remove throws when the table is absent, so ds must already
            ' contain TBLOMTASK.
            ds.Tables.Remove("TBLOMTASK")
            ds.Tables.Add("TBLOMTASK")
            ' This blank row stays first: FnTaskGroup with IsNewDataRow computes index 1 on a
            ' 1-row table, appends a row and writes it, so control rows start at index 1.
            drColnTsk = ds.Tables("TBLOMTASK").NewRow()
            ds.Tables("TBLOMTASK").Rows.Add(drColnTsk)
            dcColnTsk = ds.Tables("TBLOMTASK").Columns
            With dcColnTsk
                .Add("CTLID", Type.GetType("System.String"))
                .Add("ENABLE", Type.GetType("System.String"))
                .Add("VISIBLE", Type.GetType("System.String"))
                .Add("READONLY", Type.GetType("System.String"))
                .Add("ROWHIDE", Type.GetType("System.String"))
                .Add("CLEARCTL", Type.GetType("System.String"))
                .Add("FOCUSTOCTRL", Type.GetType("System.String"))
            End With
            Dim strTsk As String
            strTsk = ""


            If strCusType = "Mem" Then
                strTsk = "ShowMemDet"
            ElseIf strCusType = "NonMem" Then
                strTsk = "HideMemDet"
            Else
                strTsk = ""
            End If

            If strmode = "U" Then
                strmode = "ReadOnly"
            End If

            If strmode = "H" Then
                strmode = "ReadOnly"
            End If

            If strTsk = "ShowMemDet" Then
                If strmode = "ReadOnly" Then
                    FnTaskGroup(ds, "TXTAltID", "n", "y", "n", "n", "n", Nothing, True)
                    FnTaskGroup(ds, "TXTPrdID", "n", "y", "n", "n", "n", Nothing, True)
                    FnTaskGroup(ds, "LBLAcctID", "n", "y", "y", "n", "n", Nothing, True)
                    FnTaskGroup(ds, "CBOWhetherRepatriate", "n", "y", "y", "n", "n", Nothing, True)
                    FnTaskGroup(ds, "CBOAcctCyID", "n", "y", "n", "n", "n", Nothing, True)
                    FnTaskGroup(ds, "CKLChargeId", "n", "y", "n", "n", "n", Nothing, True)
                    ' The first CUS_tShrAcctMst row's WhetherRepatriate decides whether the
                    ' repatriation, landing and constituent controls are shown or row-hidden.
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
            ElseIf strTsk = "HideMemDet" Then
                ' The non-member pattern is the same in every mode: the member controls are
                ' enabled but hidden with their rows.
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
    ''' Must be set before the entry points run, because each one passes _ScrXmlSchema to the XML
    ''' parser and to objBL.
    ''' </summary>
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
    Private _ScrXmlCaption As String

    ''' <summary>
    ''' Returns the next sequence value for Purpose. When the sequence has no current value, it is
    ''' initialised with fixed properties and the next value is drawn with the prefix and suffix.
    ''' Otherwise the next value is drawn with strlocation as the third argument. Either way the
    ''' result is the "Value" cell of the first row of the returned XML.
    ''' </summary>
    Function FnSeqNoGen(ByVal strUnqID As String, ByVal Purpose As String, ByVal strlocation As String, Optional ByVal strPrefx As String = "", Optional ByVal strSuffx As String = "") As String
        Try
            Dim StrSeqValue As String
            Dim StrGetValue As String
            With objseq
                StrSeqValue = .GetCurrentValue(strUnqID, Purpose)
                If StrSeqValue = "" Then
                    .InitializeSeqProperties(strUnqID, Purpose, 1, 1, "", "", 1, "", "", "", "", 0)
                    StrGetValue = .GetNextValue(strUnqID, Purpose, strPrefx, strSuffx)
                    Return objTDll.FnXMLToDS(StrGetValue).Tables(0).Rows(0)("Value")
                Else
                    StrGetValue = .GetNextValue(strUnqID, Purpose, strlocation)
                    Return objTDll.FnXMLToDS(StrGetValue).Tables(0).Rows(0)("Value")
                End If
            End With
        Catch ex As Exception
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Writes one control's state into TBLOMTASK. With IsNewDataRow, the index becomes Count and a
    ''' row is appended, so each call fills a new last row. Without it, the current last row is
    ''' overwritten. For example, with 3 rows, True writes a new row at index 3 and False overwrites
    ''' index 2. An empty table with False gives index -1 and throws.
    ''' </summary>
    Function FnTaskGroup(ByRef dsTask As DataSet, ByVal CtlID As String, Optional ByVal yRnEnable As Char = Nothing, _
                         Optional ByVal yRnVisible As Char = Nothing, _
                         Optional ByVal yRnReadOnly As Char = Nothing, _
                         Optional ByVal yRnRowHide As Char = Nothing, _
                         Optional ByVal yRnClearCtl As Char = Nothing, _
                         Optional ByVal FocusToCtlID As String = Nothing, Optional ByVal IsNewDataRow As Boolean = False)
        Try
            Dim IntDummy As Integer
            Dim drColnTsk As DataRow

            IntDummy = dsTask.Tables("TBLOMTASK").Rows.Count - 1
            If IsNewDataRow = True Then
                IntDummy = IntDummy + 1
                If dsTask.Tables("TBLOMTASK").Rows.Count <= IntDummy Then
                    drColnTsk = dsTask.Tables("TBLOMTASK").NewRow()
                    dsTask.Tables("TBLOMTASK").Rows.Add(drColnTsk)
                End If
            End If
            dsTask.Tables("TBLOMTASK").Rows(IntDummy)("CTLID") = CtlID
            ' An omitted Char defaults to Chr(0), which equals Nothing, so unset flags are stored
            ' as "" rather than as a character.
            If Not yRnEnable = Nothing Then
                dsTask.Tables("TBLOMTASK").Rows(IntDummy)("ENABLE") = yRnEnable
            Else
                dsTask.Tables("TBLOMTASK").Rows(IntDummy)("ENABLE") = ""
            End If
            If Not yRnVisible = Nothing Then
                dsTask.Tables("TBLOMTASK").Rows(IntDummy)("VISIBLE") = yRnVisible
            Else
                dsTask.Tables("TBLOMTASK").Rows(IntDummy)("VISIBLE") = ""
            End If
            If Not yRnReadOnly = Nothing Then
                dsTask.Tables("TBLOMTASK").Rows(IntDummy)("READONLY") = yRnReadOnly
            Else
                dsTask.Tables("TBLOMTASK").Rows(IntDummy)("READONLY") = ""
            End If
            If Not yRnRowHide = Nothing Then
                dsTask.Tables("TBLOMTASK").Rows(IntDummy)("ROWHIDE") = yRnRowHide
            Else
                dsTask.Tables("TBLOMTASK").Rows(IntDummy)("ROWHIDE") = ""
            End If
            If Not yRnClearCtl = Nothing Then
                dsTask.Tables("TBLOMTASK").Rows(IntDummy)("CLEARCTL") = yRnClearCtl
            Else
                dsTask.Tables("TBLOMTASK").Rows(IntDummy)("CLEARCTL") = ""
            End If
            ' VB treats "" as equal to Nothing, so both an omitted and an empty focus target store
            ' "".
            If Not FocusToCtlID = Nothing Then
                dsTask.Tables("TBLOMTASK").Rows(IntDummy)("FOCUSTOCTRL") = FocusToCtlID
            Else
                dsTask.Tables("TBLOMTASK").Rows(IntDummy)("FOCUSTOCTRL") = ""
            End If
        Catch ex As Exception
            Throw
        End Try

    End Function

    ''' <summary>
    ''' Draws the next value for the purpose and branch, then hands it back through SetNextValue.
    ''' When that reports Changed other than "0", the returned Value is used instead. With no tables
    ''' or rows in the first result, the function reaches its end and returns Nothing.
    ''' </summary>
    Private Function FnSetAutoNum(ByVal strUnqID As String, ByVal strPurpose As String, ByVal strBrID As String)
        Dim dsSeqNo As New DataSet
        Dim dsSeqvalue As New DataSet
        Try
            With objseq
                dsSeqNo = objTDll.FnXMLToDS(.GetNextValue(strUnqID, strPurpose, strBrID))
                If dsSeqNo.Tables.Count > 0 Then
                    If dsSeqNo.Tables(0).Rows.Count > 0 Then
                        Dim StrSeqVal As String
                        StrSeqVal = dsSeqNo.Tables(0).Rows(0)("Value")
                        'Set Current Value
                        dsSeqvalue = objTDll.FnXMLToDS(.SetNextValue(strUnqID, StrSeqVal, strPurpose, "", strBrID))
                        If dsSeqvalue.Tables(0).Rows(0)("Changed") <> "0" Then
                            StrSeqVal = dsSeqvalue.Tables(0).Rows(0)("Value")
                        End If
                        Return StrSeqVal
                    End If
                End If
            End With
        Catch ex As Exception
            Throw
        Finally

        End Try

    End Function


    ''' <summary>
    ''' Draws the next value of a sequence without a location and returns the first row's Value. It
    ''' returns Nothing when that table has no rows. It assumes the XML yields at least one table.
    ''' </summary>
    Private Function FnGetAutoNum(ByVal strUnqID As String, ByVal strPurpose As String)
        Dim dsSeqNo As New DataSet
        Dim dsSeqvalue As New DataSet
        Try
            With objseq
                dsSeqNo = objTDll.FnXMLToDS(.GetNextValue(strUnqID, strPurpose, ""))
                If dsSeqNo.Tables(0).Rows.Count > 0 Then
                    Dim StrSeqVal As String
                    StrSeqVal = dsSeqNo.Tables(0).Rows(0)("Value")

                    Return StrSeqVal

                End If
            End With
        Catch ex As Exception
            Throw
        Finally

        End Try

    End Function

    ''' <summary>
    ''' Stamps audit and approval columns onto the ITEMDET table of an item XML, according to the
    ''' operation, and returns it in attribute format. NC/GC and A consult FnChkApprv: "0" means
    ''' automatic approval, stamped with approver "Auto" and the access date. For NC/GC, any other
    ''' result marks the item as pending edit. For A, the item is approved without approver stamps.
    ''' Creator and date are stamped for every operation.
    ''' </summary>
    Private Function FnAssignAddsToDS(ByVal Purp As String, ByVal KeyFldID As String, ByVal SubID As String, ByVal strAddsXml As String, ByVal AccessdDt As String, ByVal AccessdBy As String, ByVal Oprtn As String) As String
        Dim dsAddress As New DataSet
        Try
            dsAddress = objTDll.FnXMLToDS(strAddsXml)
            Dim dtAddress As New DataTable
            Dim strAddsXmlDS As String
            Dim strAppRet(2) As String

            If Oprtn = "NC" Or Oprtn = "GC" Then
                ' Uses the strUnqID and StrMnuId fields, so an entry point must have set them on
                ' this instance first.
                strAppRet = objuna.FnChkApprv(strUnqID, StrMnuId)
                If strAppRet(0) = "0" Then
                    FnAssignToDS(dsAddress, "LSTAPPRVDBY", "Auto", "ITEMDET")
                    FnAssignToDS(dsAddress, "LSTAPPRVDDT", AccessdDt, "ITEMDET")
                    FnAssignToDS(dsAddress, "APPROVE", "Y", "ITEMDET")
                    FnAssignToDS(dsAddress, "REJECT", "N", "ITEMDET")
                    FnAssignToDS(dsAddress, "SENDTOEDIT", "N", "ITEMDET")
                Else

                    ' Empty values here write nothing: on a new column the cells stay DBNull, and
                    ' on an existing column the old values stay.
                    FnAssignToDS(dsAddress, "LSTAPPRVDBY", "", "ITEMDET")
                    FnAssignToDS(dsAddress, "LSTAPPRVDDT", "", "ITEMDET")

                    FnAssignToDS(dsAddress, "APPROVE", "N", "ITEMDET")
                    FnAssignToDS(dsAddress, "REJECT", "", "ITEMDET")
                    FnAssignToDS(dsAddress, "SENDTOEDIT", "Y", "ITEMDET")

                End If


                FnAssignToDS(dsAddress, "PURPOSE", Purp, "ITEMDET")
                FnAssignToDS(dsAddress, "ID", KeyFldID, "ITEMDET")
                FnAssignToDS(dsAddress, "SUBID", SubID, "ITEMDET")

            ElseIf Oprtn = "MC" Then

                FnAssignToDS(dsAddress, "LSTMODBY", AccessdBy, "ITEMDET")
                FnAssignToDS(dsAddress, "LSTMODDT", AccessdDt, "ITEMDET")

            ElseIf Oprtn = "A" Then
                strAppRet = objuna.FnChkApprv(strUnqID, StrMnuId)
                If strAppRet(0) = "0" Then
                    FnAssignToDS(dsAddress, "LSTAPPRVDBY", "Auto", "ITEMDET")
                    FnAssignToDS(dsAddress, "LSTAPPRVDDT", AccessdDt, "ITEMDET")
                    FnAssignToDS(dsAddress, "APPROVE", "Y", "ITEMDET")
                    FnAssignToDS(dsAddress, "REJECT", "N", "ITEMDET")
                    FnAssignToDS(dsAddress, "SENDTOEDIT", "N", "ITEMDET")
                Else

                    FnAssignToDS(dsAddress, "APPROVE", "Y", "ITEMDET")
                    FnAssignToDS(dsAddress, "REJECT", "N", "ITEMDET")
                    FnAssignToDS(dsAddress, "SENDTOEDIT", "N", "ITEMDET")

                End If

                FnAssignToDS(dsAddress, "PURPOSE", Purp, "ITEMDET")
                FnAssignToDS(dsAddress, "ID", KeyFldID, "ITEMDET")
                FnAssignToDS(dsAddress, "SUBID", SubID, "ITEMDET")
            End If
            FnAssignToDS(dsAddress, "CRTDBY", AccessdBy, "ITEMDET")
            FnAssignToDS(dsAddress, "CRTDDT", AccessdDt, "ITEMDET")

            ' FnXMLInAttrFrmt gives the attribute-format XML that is returned, rather than the
            ' element form FnDSToXML produces elsewhere.
            strAddsXmlDS = objTDll.FnXMLInAttrFrmt(dsAddress)
            Return strAddsXmlDS
        Catch ex As Exception
            Throw
        End Try

    End Function
    ''' <summary>
    ''' Sets one value in the table named by TblNumber. A missing column is added as a string column
    ''' and filled on every row. An existing column is written only at row index inti, a field the
    ''' shown code never changes from its default 0. An empty ItmVal writes nothing in either case.
    ''' </summary>
    Private Function FnAssignToDS(ByRef DSet As DataSet, ByVal ItmName As String, ByVal ItmVal As String, Optional ByVal TblNumber As String = "0")
        Dim CurrRowIndex As Integer
        Try
            If Not DSet.Tables(TblNumber).Columns.Contains(ItmName) Then
                DSet.Tables(TblNumber).Columns.Add(ItmName, Type.GetType("System.String"))
                For CurrRowIndex = 0 To DSet.Tables(TblNumber).Rows.Count - 1
                    If Not ItmVal = "" Then
                        DSet.Tables(TblNumber).Rows(CurrRowIndex)(ItmName) = ItmVal.ToString()
                    End If
                Next
            Else
                If Not ItmVal = "" Then
                    DSet.Tables(TblNumber).Rows(inti)(ItmName) = ItmVal.ToString()
                End If
            End If
        Catch ex As Exception
            Throw
        End Try

    End Function
    ''' <summary>
    ''' Adds the column without checking whether it exists, so a second call with the same name
    ''' throws DuplicateNameException; the value goes into row 0 of the first table.
    ''' </summary>
    Private Function FnAssignToDSAdd(ByRef DSet As DataSet, ByVal ItmName As String, ByVal ItmVal As String)
        Try
            DSet.Tables(0).Columns.Add(ItmName, Type.GetType("System.String"))
            DSet.Tables(0).Rows(0)(ItmName) = ItmVal.ToString()
        Catch ex As Exception
            Throw
        End Try

    End Function


    ''' <summary>
    ''' Adds the column when no column has exactly this name. It then writes the value into every
    ''' row, unlike FnAssignToDS, which writes only one row when the column already exists. An empty
    ''' value writes nothing.
    ''' </summary>
    Private Function FnAssignToDSApp(ByRef DSet As DataSet, ByVal strItmName As String, ByVal strItmVal As String, Optional ByVal StrTblNum As String = "0")
        Dim BlnhasColmn As Boolean = False
        Try
            Dim intCounr As Integer
            Dim strAcctId As String
            Dim strBrCd As String


            For intCounr = 0 To DSet.Tables(StrTblNum).Columns.Count - 1
                If DSet.Tables(StrTblNum).Columns(intCounr).ColumnName = strItmName Then
                    BlnhasColmn = True
                    Exit For
                End If
            Next

            If Not BlnhasColmn Then
                DSet.Tables(StrTblNum).Columns.Add(strItmName, Type.GetType("System.String"))
            End If
            For intCounr = 0 To DSet.Tables(StrTblNum).Rows.Count - 1

                If Not strItmVal = "" Then
                    DSet.Tables(StrTblNum).Rows(intCounr)(strItmName) = strItmVal.ToString()
                End If
            Next

        Catch ex As Exception
            Throw
        Finally

        End Try
    End Function


End Class

End Namespace
