' Handles one screen's requests for deposit records held with other banks. Each public entry
' parses an XML message into the entity-variable collection ColnEntVar and the DataSet dsRtn, and
' reads the user, menu, date-time, branch, language and operation tag from it. It then opens a
' connection keyed by strUnqID, passes the work to the DAL, unauthorised-queue or sequence helpers
' according to the operation tag, and closes the connection in Finally. Replies are string arrays
' with a status in element 0 and the rebuilt XML in element 1. The task methods instead fill a
' TBLOMTASK table of display flags for each control, and request state lives in class fields that
' each entry overwrites.
Imports System
Imports System.Collections.Generic
Imports System.Data.SqlClient
Imports System.Data
Imports WELNONO.DAL_WELNONO
Imports WELNONO.DAL_COMMON_UI
Imports WELNONO.DAL_INTACCTS
Imports WELNONO.INTACCTS.BL
Imports WELNONO.WELNONOGEN
Imports TTDataAccess
Imports TTDataAccess.FRW
Imports TTDataAccess.FRW.TTDataAccess

Imports WELNONOFRW.FRW
Imports WELNONOFRW.FRW.CBS_Config
Imports WELNONOFRW.FRW.TTSeqCreator
Imports WELNONOFRW.FRW.TTUnAuthorized
Imports WELNONOFRW.FRW.TTDeveloper
Imports WELNONOFRW.FRW.TTXMLMessage
Imports WELNONOFRW.FRW.TTDraft
Imports WELNONOFRW.FRW.TTDtls
Imports WELNONOFRW.FRW.TTOprTask
Imports WELNONOFRW.FRW.TTLogs
Imports WELNONO.BRValidation
Imports DAL_Reports
Imports OM_Reports
Imports DAL_Address

Namespace OM_INTACCTS
''' <summary>
''' Nothing is kept between requests except the fields. Each entry point reassigns only the fields
''' it needs, so a field an entry does not reset, such as StrRet, strLclRet or strPrdId, still
''' carries what an earlier call left in it.
''' </summary>
Public Class OM_FixedDepositForOtherbank

    ''' <summary>
    ''' Several helpers are separate instances of the same type (StrManip, clsWELNONOGEN,
    ''' CBS_Config, DAL_Address, TTUnAuthorized). Each method uses the instance it names.
    ''' </summary>
    Dim objAdds As New DAL_Address
    ''' <summary>
    ''' objBbkConfig supplies the connection string only inside FnAssgnEvToStr. The entry points
    ''' fetch it again through objBConfg.
    ''' </summary>
    Dim objBbkConfig As New CBS_Config
    Dim objBL As New ClsBL_FixedDepositForOtherbank
    Dim objdraft As New DAL_Draft
    Dim objDAL As New DAL_FixedDepositForOtherbank
    Dim ObjWELNONO As New DAL_WELNONO.clsWELNONO
    ''' <summary>
    ''' objTDll does most of the XML work here: DataSet to XML and back, message lookup by code and
    ''' language, and the attribute and element output formats.
    ''' </summary>
    Dim objTDll As New StrManip
    Dim objTheDll As New StrManip
    Dim objWELNONOGEN As New WELNONOGEN.clsWELNONOGEN

    ''' <summary>
    ''' objXMLMsg parses incoming messages into ColnEntVar and a DataSet. It also appends coded
    ''' messages to strerrmsg and rebuilds the reply XML from both.
    ''' </summary>
    Dim objXMLMsg As New clsXMLMessage
    ''' <summary>
    ''' objtxn keeps connections by key. Every open, commit, rollback and close in this class passes
    ''' strUnqID as that key, so they all refer to the same connection only while strUnqID stays
    ''' unchanged.
    ''' </summary>
    Dim objtxn As New DAComCon
    Dim objsys As New DAL_WELNONO.clsWELNONO
    ''' <summary>
    ''' objseq is the sequence helper that FnSeqNoGen, FnSetAutoNum and FnGetAutoNum read numbers
    ''' from.
    ''' </summary>
    Dim objseq As New DAComCon_SeqCreator
    ''' <summary>
    ''' objuna serves the unauthorised-queue calls in FnSetToDB's new, approve and reject branches
    ''' and in FnFetchFrmDB's U branch. The modify branch of FnSetToDB uses objUnAuth instead.
    ''' </summary>
    Dim objuna As New TTUnAuthorized
    Dim objBSGen As New clsWELNONOGEN
    Dim objadd As New DAL_Address
    Dim objTTDepr As New StrManip
    Dim objBSyGen As New clsWELNONOGEN
    Dim objBConfg As New CBS_Config
    Dim objbr As New ClsBRValidation
    ''' <summary>
    ''' objparam returns a product's interest parameters for FnFetchFrmDB's new-record branch.
    ''' </summary>
    Dim objparam As New clsintparam
    Private objUnAuth As New TTUnAuthorized

    ''' <summary>
    ''' Prepares the reply that first loads the screen. It parses strXml twice, once through
    ''' FnAssgnEvToStr into CtlTask and the fields and once into dsRtn. It then stamps the request's
    ''' branch into TBLCONTROL's OprBrID and returns status "-1" with the rebuilt XML. No connection
    ''' is opened, no database is read, and AllowOverride is not consulted. A message without a
    ''' TBLCONTROL row or an OprBrID column throws, and the exception is rethrown.
    ''' </summary>
    Public Function FnInitPage(ByVal strXml As String, Optional ByVal AllowOverride As Boolean = False) As String()
        Try
            Dim CtlTask As DataSet
            CtlTask = New DataSet

            Dim StrRet As String()
            StrRet = New String(2) {}

            CtlTask.DataSetName = "DETAIL"
            ' Fills ColnEntVar and the request fields. CtlTask receives this parse but is not read
            ' again in this method.
            FnAssgnEvToStr(strXml, ColnEntVar, CtlTask)

            ' The reply is built from dsRtn, which is why OprBrID is set on it after this parse.
            objXMLMsg.FuncGetXMLString(strXml, ColnEntVar, dsRtn, strerrmsg, _ScrXmlSchema)

            dsRtn.Tables("TBLCONTROL").Rows(0)("OprBrID") = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evBrId")
            StrRet(0) = "-1"
            StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg)
            Return StrRet
        Catch
            Throw
        End Try
    End Function
    Private _ParentScrId As String

    Public Property ParentScrId() As String
        Get
            Return _ParentScrId
        End Get
        Set(ByVal Value As String)
            _ParentScrId = Value
        End Set
    End Property
    ''' <summary>
    ''' FnSetToDB overwrites _ParentMnuId with evScrId on every call, so a value set through this
    ''' property does not reach that method's queue logic.
    ''' </summary>
    Private _ParentMnuId As String

    Public Property ParentMnuId() As String
        Get
            Return _ParentMnuId
        End Get
        Set(ByVal Value As String)
            _ParentMnuId = Value
        End Set
    End Property
    Private _ParentXML As String

    Public Property ParentXML() As String
        Get
            Return _ParentXML
        End Get
        Set(ByVal Value As String)
            _ParentXML = Value
        End Set
    End Property

#Region "Private Variable Declarations"

    Dim strCrtdBy As String
    Dim StrMnuId, strerrmsg1 As String
    Dim SelectedItems As String
    Dim StrChrgId As String

    Dim dsnew As New DataSet

    Dim strapprove As String
    Dim strPKID As String
    Dim StrBrId As String
    Dim strSlNo As String
    ''' <summary>
    ''' StrCommitFld decides between commit and rollback in FnSetToDB's Finally block; no other
    ''' method reads it.
    ''' </summary>
    Dim strchecksum, StrCommitFld, stradd, strCrtdDtTime, strerrmsg, strlang As String
    Dim strTblName, strOPRTN, strUnqID, strScrMnVal, strMsgID, StrFldNm, StrtblNm, mode, strconn, strPrdId, StrDispFld As String
    Dim strSellerCode As String
    Dim StrMsgParam As String
    Dim strscreenxml As String
    Dim StrOprBrId As String

    Dim strtxnflag As String
    Dim tranmode1, tranmode2 As Boolean
    Dim inti, IntVald As Integer

    ''' <summary>
    ''' Passed as the schema to every parse of an incoming message in this class. FnSetToDB,
    ''' FnFetchFrmDB and FnDeleteFrmDB also copy it into objBL.ScrXmlSchema.
    ''' </summary>
    Private _ScrXmlSchema As String

    Public Property ScrXmlSchema() As String
        Get
            Return _ScrXmlSchema
        End Get
        Set(ByVal Value As String)
            _ScrXmlSchema = Value
        End Set
    End Property
    Private _ScrXmlCaption As String

    Public Property ScrXmlCaption() As String
        Get
            Return _ScrXmlCaption
        End Get
        Set(ByVal Value As String)
            _ScrXmlCaption = Value
        End Set
    End Property
    ''' <summary>
    ''' Holds the request's entity variables, under keys such as evUsrId, evMnuId and evOprtnTag.
    ''' Values are read with FnRtnEntColValue and changed with FnChngEntColValues, and
    ''' FuncSetXMLString writes the whole set back into each reply.
    ''' </summary>
    Private ColnEntVar() As Collection
    Private strScrChangXML As String
    Dim strScrID, strScrMVal, stropbrid As String
    ''' <summary>
    ''' dsRtn carries the screen data from the parse to the reply. Each entry point reparses it from
    ''' its own message, and FnFetchFrmDB's U branch replaces it with a stored copy.
    ''' </summary>
    Dim dsRtn, dsBy, ds, DsSel As New DataSet
    Dim dss As New DataSet
    Dim dsdraft As New DataSet
    Dim dsChrgTmp As New DataSet
    Dim DRW As DataRow
    ''' <summary>
    ''' Class-level reply array used by FnSetToDB and FnFetchFrmDB. FnCallFrmUIEvent, FnDeleteFrmDB
    ''' and FnChkChildApproval declare their own local StrRet instead. New String(2) gives indices 0
    ''' to 2, of which only 0 (status) and 1 (XML) are used.
    ''' </summary>
    Dim StrRet() As String = New String(2) {}
    Dim StrUnRet() As String = New String(2) {}
    Dim DsObj As New DataSet
    Dim StrAddRet() As String = New String(2) {}

    Dim strChargeID() As String = New String(2) {}
    Dim dsAddRef, dsAdd As New DataSet
    Dim dradd As DataRow
    Dim Ret() As String = New String(2) {}
    Dim RetDesc() As String = New String(2) {}
    Dim StrRetLcl() As String = New String(2) {}
    ''' <summary>
    ''' Shared across calls. FnCallFrmUIEvent sets element 0 to "-1", FnFetchFrmDB's view branch
    ''' sets it to "0" when the id check fails, and FnFetchFrmDB's modify branch reads it. DAL
    ''' results also land here and replace the array.
    ''' </summary>
    Dim strLclRet() As String = New String(2) {}
    Dim strAppRet() As String = New String(2) {}
    Dim dsDesc As New DataSet
    Dim strAddrDet() As String
    Dim strUsrID, strLogDt, strLogDtTime As String
    Dim dssnew, dssupd, dsreturn As New DataSet
    Dim StrSelChkLstItems() As String
    Dim dsOMRtn As New DataSet
#End Region

    ''' <summary>
    ''' Parses the message, copies the common entity values into class fields, then builds strUnqID
    ''' from the user id, menu id and date-time with all spaces removed: "U1", "M10" and "5 7" give
    ''' "U1M1057". FnSetToDB, FnFetchFrmDB, FnDeleteFrmDB and FnCallFrmUIEvent rebuild strUnqID
    ''' afterwards without removing spaces, so only FnRtnListItem uses this stripped form.
    ''' </summary>
    Private Function FnAssgnEvToStr(ByVal strXML As String, ByRef Coln() As Collection, ByRef dsIn As DataSet) As Object
        Try
            ' Every caller passes the ColnEntVar field as Coln, so parsing directly into the field
            ' fills the same array the caller handed in.
            objXMLMsg.FuncGetXMLString(strXML, ColnEntVar, dsIn, strerrmsg, _ScrXmlSchema)
            ' Sets strconn, which FnRtnListItem uses directly to open its connection. The other
            ' entry points fetch the connection string again.
            strconn = objBbkConfig.GetCnStr
            StrMnuId = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evMnuId")
            strCrtdBy = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evUsrId")
            strCrtdDtTime = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evDateTime")
            strlang = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evUsrBrwLang")
            strOPRTN = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evOprtnTag")
            StrOprBrId = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evBrId")
            strScrID = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evScrId")
            strUnqID = strCrtdBy + StrMnuId + strCrtdDtTime
            strUnqID = Replace(strUnqID, " ", "")
        Catch ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Saves, modifies, approves or rejects the screen's record according to evOprtnTag: "NC"/"GC",
    ''' "MC", "A" or "R". Each of these branches returns a status and the reply XML. Any other tag
    ''' leaves the Try block without a Return, so the function yields Nothing after Finally has
    ''' committed. AllowOverride is not read here.
    ''' </summary>
    Public Function FnSetToDB(ByVal strXml As String, ByVal AllowOverride As String) As String()
        Try
            Dim strTaskRet() As String = New String(2) {}
            Dim dsHdr As New DataSet
            Dim dsDtl As New DataSet
            Dim dsAcct As New DataSet
            Dim dsInt As New DataSet
            Dim strFlag As String = "0"
            Dim tblMst As New DataTable
            Dim dsSelect As New DataSet
            Dim dsUnAuth As New DataSet
            Dim strUserId, strLogDate, strAcctNo, strScrMainVal, strCrtUsr As String
            Dim strMsgFlg As String
            Dim strMsgCode As String

            StrCommitFld = "-1"
            ' The first parse fills ds and the request fields. The second builds dsRtn, which is
            ' what the branches below read and serialize.
            FnAssgnEvToStr(strXml, ColnEntVar, ds)
            objXMLMsg.FuncGetXMLString(strXml, ColnEntVar, dsRtn, strerrmsg, _ScrXmlSchema)
            strScrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evScrId")
            strUserId = objBSyGen.FnRtnEntColValue(ColnEntVar, "evUsrId")
            strOPRTN = objBSyGen.FnRtnEntColValue(ColnEntVar, "evOprtnTag")
            StrMnuId = objBSyGen.FnRtnEntColValue(ColnEntVar, "evMnuId")
            strLogDate = objBSyGen.FnRtnEntColValue(ColnEntVar, "evLogDt")
            StrBrId = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBrId")
            strLogDtTime = objBSyGen.FnRtnEntColValue(ColnEntVar, "evDateTime")
            strlang = objBSyGen.FnRtnEntColValue(ColnEntVar, "evUsrBrwLang")
            StrOprBrId = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBrID")
            ' Rebuilt without removing spaces, so when evDateTime contains spaces this key differs
            ' from the one FnAssgnEvToStr produced. This later value keys the connection and every
            ' DAL call below.
            strUnqID = strUserId + StrMnuId + strLogDtTime
            strconn = objBConfg.GetCnStr
            objtxn.FuncCreateConnection(strUnqID, strconn)
            strTblName = "INT_tAcctMst"
            ' These reads need TBLCONTROLDEF and TBLCONTROL, each with a first row. A missing
            ' table or column throws, the Catch sets StrCommitFld to "0", and Finally rolls back.
            strPKID = dsRtn.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID")
            ' Tables(0) is whichever table the parse placed first. strScrMnVal keys the
            ' unauthorised-queue entries, while the DAL calls receive strAcctNo, which is read
            ' from TBLCONTROL.
            strScrMnVal = dsRtn.Tables(0).Rows(0)("AcctNo")
            strAcctNo = dsRtn.Tables("TBLCONTROL").Rows(0)("AcctNo")
            strTblName = dsRtn.Tables(0).TableName
            StrDispFld = dsRtn.Tables("TBLCONTROL").Rows(0)("AcctNo")
            ' Loaded from evScrId, not evMnuId, so the parent-menu queue steps in the NC/GC and MC
            ' branches run only when the request carries a screen id.
            _ParentMnuId = objBSyGen.FnRtnEntColValue(ColnEntVar, "evScrId")
            strScrMainVal = dsRtn.Tables("TBLCONTROL").Rows(0)("AcctNo")
            ' strLogDate is replaced here, so the date passed to the unauthorised-queue inserts
            ' and to FnApprove is the business date, not the evLogDt value read above.
            strLogDate = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBusnsDt")
            strCrtUsr = objBSyGen.FnRtnEntColValue(ColnEntVar, "evUsrId")
            objBL.ScrXmlSchema = _ScrXmlSchema

            ' New record. The screen data is serialized, and when a parent menu id exists and
            ' FnFetchFrmUnAuth answers "0", an unauthorised entry is inserted under the parent
            ' menu before the save call. The insert's result is not checked; StrRet(0) depends
            ' only on FuncINT_sFixedDepOtrBanks.
            If strOPRTN = "NC" Or strOPRTN = "GC" Then
                Dim strNewXml As String
                strNewXml = objTDll.FnDSToXML(dsRtn)
                If _ParentMnuId <> "" Then
                    ' Ret here is the class field, not a local.
                    Ret = objuna.FnFetchFrmUnAuth(strUnqID, _ParentMnuId, strScrMnVal, StrOprBrId)
                    If Ret(0) = "0" Then
                        Ret = objuna.FnInsertUnAuth(strUnqID, _ParentMnuId, strScrMnVal, StrOprBrId, strScrMainVal, strUserId, strLogDate, strNewXml)
                    End If
                End If
                ' Called with the serialized XML, account number, key and creating user in that
                ' order. The modify call in the MC branch takes the key and the account number the
                ' other way round.
                strLclRet = objDAL.FuncINT_sFixedDepOtrBanks(strNewXml, strAcctNo, strUnqID, strCrtdBy)
                ' Both outcomes come under message code "P020": status "-1" with the P020 text
                ' on success, and "0" with the P006 text otherwise.
                If strLclRet(0) = "-1" Then
                    StrRet(0) = "-1"
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P020", "Process", objTDll.FNReadResource("P020", strlang, "MSG"), "")
                Else
                    StrRet(0) = "0"
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P020", "Process", objTDll.FNReadResource("P006", strlang, "MSG"), "")
                    objtxn.FuncRollbackTransaction(strUnqID)
                End If
                StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg)
                Return StrRet
            End If

            ' Modify. When the parent fetch answers "0", the entry is inserted under the parent
            ' menu, and again under the screen's own menu StrMnuId if that first insert reports
            ' "-1". If the parent insert does not report "-1", no second insert is made. When the
            ' parent fetch answers anything else, or there is no parent menu id, the entry is
            ' inserted under StrMnuId alone. StrRet is set only from the modify call below.
            If strOPRTN = "MC" Then
                Dim strModXml As String
                strModXml = objTDll.FnDSToXML(dsRtn)
                If _ParentMnuId <> "" Then
                    strLclRet = objUnAuth.FnFetchFrmUnAuth(strUnqID, _ParentMnuId, strScrMnVal, StrOprBrId)
                    If strLclRet(0) = "0" Then
                        strLclRet = objUnAuth.FnInsertUnAuth(strUnqID, _ParentMnuId, strScrMnVal, StrOprBrId, strScrMainVal, strUserId, strLogDate, strModXml)
                        If strLclRet(0) = "-1" Then
                            strLclRet = objUnAuth.FnInsertUnAuth(strUnqID, StrMnuId, strScrMnVal, StrOprBrId, strScrMainVal, strUserId, strLogDate, strModXml)
                            If strLclRet(0) <> "-1" Then
                                strMsgFlg = "0"
                            End If
                        Else
                            strMsgFlg = "0"
                        End If
                    Else
                        strLclRet = objUnAuth.FnInsertUnAuth(strUnqID, StrMnuId, strScrMnVal, StrOprBrId, strScrMainVal, strUserId, strLogDate, strModXml)
                        If strLclRet(0) <> "-1" Then
                            strMsgFlg = "0"
                        End If
                    End If
                Else
                    strLclRet = objUnAuth.FnInsertUnAuth(strUnqID, StrMnuId, strScrMnVal, StrOprBrId, strScrMainVal, strUserId, strLogDate, strModXml)
                    If strLclRet(0) <> "-1" Then
                        strMsgFlg = "0"
                    End If
                End If
                ' Receives dsRtn.GetXml rather than the FnDSToXML text built above.
                strLclRet = objDAL.FuncINT_sModFixedDepOtrBanks(dsRtn.GetXml, strUnqID, strAcctNo, strCrtdBy)
                ' A "-1" from the DAL commits here and returns "-1" with message P001; anything
                ' else rolls back and returns "0" with E001.
                If strLclRet(0) = "-1" Then
                    StrRet(0) = "-1"
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P020", "Process", objTDll.FNReadResource("P001", strlang, "MSG"), "")
                    objtxn.FuncCommitTransaction(strUnqID)
                Else
                    StrRet(0) = "0"
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "E001", "Error", objTDll.FNReadResource("E001", strlang, "MSG"), "")
                    objtxn.FuncRollbackTransaction(strUnqID)
                End If
                StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg)
                Return StrRet
            End If

            ' Approve. The status from FnApprove picks the path: "1" approves the record and
            ' clears the queue, while "2" to "5" only choose a message and answer status "0".
            If strOPRTN = "A" Then
                Dim strApprXml As String
                strApprXml = objTDll.FnDSToXML(dsRtn)
                Dim dsApprv As New DataSet
                Dim objMsgDll As New StrManip
                Dim strApprRet() As String
                ' FnApprove receives the key, menu, queue key value, operating branch, user and
                ' business date. The status in element 0 of its result picks the branch below.
                strApprRet = objuna.FnApprove(strUnqID, StrMnuId, strScrMnVal, StrOprBrId, strUserId, strLogDate)
                If strApprRet(0) = "1" Then
                    ' Record approval takes the account number and the serialized screen data.
                    ' Only a "-1" here leads on to removing the queue entries.
                    strLclRet = objDAL.FnApproveFixedDepOtrBanks(strUnqID, strAcctNo, strApprXml)
                    If strLclRet(0) = "-1" Then
                        StrRet(0) = "-1"
                        ' Sized for four elements, but replaced by the array that FnDelUnAuthRecs
                        ' returns.
                        Dim strDelRet() As String = New String(3) {}
                        ' Queue records are removed only after the record approval reports "-1".
                        ' Both calls must report "-1" for P003; otherwise E001 is sent with status
                        ' "0" and the approval is rolled back.
                        strDelRet = objuna.FnDelUnAuthRecs(strUnqID, StrMnuId, strScrMnVal, strlang)
                        If strDelRet(0) = "-1" Then
                            StrCommitFld = "-1"
                            strMsgCode = "P003"
                        Else
                            StrRet(0) = "0"
                            StrCommitFld = "0"
                            strMsgCode = "E001"
                        End If
                    Else
                        StrRet(0) = "0"
                        StrCommitFld = "0"
                        strMsgCode = "E001"
                    End If
                ElseIf strApprRet(0) = "2" Then
                    ' Statuses "2" to "5" map to P014, P007, V040 and P008. StrCommitFld stays
                    ' "-1" on these paths, so Finally commits. For example, FnApprove returning
                    ' "3" gives status "0", message P007 and a commit.
                    strMsgCode = "P014"
                ElseIf strApprRet(0) = "3" Then
                    strMsgCode = "P007"
                ElseIf strApprRet(0) = "4" Then
                    strMsgCode = "V040"
                ElseIf strApprRet(0) = "5" Then
                    strMsgCode = "P008"
                End If
                If strApprRet(0) <> "1" Then StrRet(0) = "0"
                ' The message text comes from objMsgDll, a StrManip created for this branch, not
                ' from objTDll.
                strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, strMsgCode, "Process", objMsgDll.FNReadResource(strMsgCode, strlang, "MSG"), "")
                StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg)
                Return StrRet
            End If

            ' Reject. A "0" from FnRejectFixedDepOtrBanks sets StrCommitFld to "0", so Finally
            ' rolls back and E001 is reported. A "-1" removes the queue entries and reports P004
            ' only if that removal also answers "-1". Any other status appends no message, leaves
            ' StrRet(0) as an earlier call set it, and ends in a commit.
            If strOPRTN = "R" Then
                Dim strRejXml As String
                strRejXml = objTDll.FnDSToXML(dsRtn)
                strLclRet = objDAL.FnRejectFixedDepOtrBanks(strUnqID, strAcctNo, strRejXml)
                If strLclRet(0) = "0" Then
                    StrRet(0) = "0"
                    StrCommitFld = "0"
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "E001", "Error", objTDll.FNReadResource("E001", strlang, "MSG"), "")
                ElseIf strLclRet(0) = "-1" Then
                    Dim strRejRet() As String = New String(3) {}
                    strRejRet = objuna.FnDelUnAuthRecs(strUnqID, StrMnuId, strScrMnVal, strlang)
                    If strRejRet(0) = "-1" Then
                        StrRet(0) = "-1"
                        StrCommitFld = "-1"
                        strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P004", "Process", objTDll.FNReadResource("P004", strlang, "MSG"), "")
                    Else
                        StrRet(0) = "0"
                        StrCommitFld = "0"
                        strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "E001", "Error", objTDll.FNReadResource("E001", strlang, "MSG"), "")
                    End If
                End If
                StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg)
                Return StrRet
            End If
        Catch ex As Exception
            StrCommitFld = "0"
            Throw
        Finally
            ' The outcome is decided here from StrCommitFld alone. It is set to "-1" on entry and
            ' only a failed approval or rejection and an exception set "0", so every other path
            ' commits. Branches above that already called commit or rollback still pass through
            ' here before the connection is closed.
            If StrCommitFld = "-1" Then
                objtxn.FuncCommitTransaction(strUnqID)
            Else
                objtxn.FuncRollbackTransaction(strUnqID)
            End If
            objtxn.FuncCloseConnection(strUnqID)
        End Try
    End Function

#Region "CHANGES-For retriving data from the database"

    ''' <summary>
    ''' Answers a screen event by placing a client script in the evOMSplValue entity variable and
    ''' returning status "-1" with the rebuilt XML. The reply does not depend on ctrlname or
    ''' Eventname, and no DAL call is made. The connection opened under strUnqID is closed in
    ''' Finally. The return type is not declared, so callers receive the string array as Object.
    ''' </summary>
    Public Function FnCallFrmUIEvent(ByVal xmlstr As String, ByVal ctrlname As String, ByVal Eventname As String, Optional ByVal AllowOverride As Boolean = False)
        Try
            Dim dsbr, dsAName, dsbank, dscust, dsAcc As DataSet
            dsbr = New DataSet
            dsbank = New DataSet
            dscust = New DataSet
            dsAcc = New DataSet
            Dim StrRet() As String = New String(2) {}
            dsAName = New DataSet
            Dim dsintparam As New DataSet
            Dim StrSelChklIst() As String = New String(2) {}
            Dim dssintparam As New DataSet
            ' Writes the shared strLclRet field. FnFetchFrmDB's modify branch later reads this
            ' element to choose between V017 and a plain reply.
            strLclRet(0) = "-1"

            FnAssgnEvToStr(xmlstr, ColnEntVar, ds)
            Dim StrLnkTagDtls As String
            Dim Ret() As String = New String(2) {}

            ' Parsed into dsOMRtn, the DataSet whose XML this method returns, not into dsRtn.
            objXMLMsg.FuncGetXMLString(xmlstr, ColnEntVar, dsOMRtn, strerrmsg, _ScrXmlSchema)
            Dim strUserId, strfinYr, strLogDt, strLogDtTime, strBusnsDt As String
            strUserId = objBSyGen.FnRtnEntColValue(ColnEntVar, "evUsrId")
            StrMnuId = objBSyGen.FnRtnEntColValue(ColnEntVar, "evMnuId")
            strLogDt = objBSyGen.FnRtnEntColValue(ColnEntVar, "evLogDt")
            strLogDtTime = objBSyGen.FnRtnEntColValue(ColnEntVar, "evDateTime")
            strBusnsDt = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBusnsDt")
            strlang = objBSyGen.FnRtnEntColValue(ColnEntVar, "evUsrBrwLang")
            strOPRTN = objBSyGen.FnRtnEntColValue(ColnEntVar, "evOprtnTag")
            strUnqID = strUserId + StrMnuId + strLogDtTime
            strconn = objBConfg.GetCnStr

            objtxn.FuncCreateConnection(strUnqID, strconn)

            Dim temp As String
            ' The script's angle brackets are kept as &lt; and &gt; entities inside the string.
            temp = "&lt;script language='javascript'&gt;var objAdd=new Object(); var argobject=new Object();argobject.stroprtntag= ' + strOPRTN + ' ; argobject.str=document.getElementById('HDNintparameters').value; argobject.param='A'; objAdd=window.showModalDialog('/Includes/IntParam.aspx',argobject, 'dialogHeight:515px; dialogWidth:415px; edge:Sunken;directories=no;center: Yes;help: no;scrollbars=no; resizable: No; status: no;toolbar=no;menubar=no;location=no; modal=yes;titlebar=no;');document.getElementById('HDNintparameters').value=objAdd.str;&lt;/script&gt;"

            ' Stored among the entity variables, so FuncSetXMLString below carries the script out
            ' in the reply.
            objBSyGen.FnChngEntColValues(ColnEntVar, "evOMSplValue", temp)
            Ret(0) = "-1"
            Ret(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOMRtn, strerrmsg)
            Return Ret
        Catch
            objtxn.FuncCloseConnection(strUnqID)
            Throw
        Finally
            objtxn.FuncCloseConnection(strUnqID)
        End Try
    End Function
    ''' <summary>
    ''' Adds one TBLOMTASK row for LBLODInterest unless the operation tag left by the last parse is
    ''' "V". The row is enabled and visible when TBLCONTROL's IsODReq is "Y"; otherwise it is
    ''' enabled with its row hidden. DsOM needs a TBLOMTASK table with the task columns, such as the
    ''' one FntaskMember builds. The function returns Nothing; its result is the row added to DsOM.
    ''' </summary>
    Public Function FntaskgroupPB(ByRef DsOM As DataSet)
        Dim strLclRet(2) As String
        Dim strLclRet1() As String = New String(2) {}
        Dim StrIntParam() As String = New String(2) {}
        Dim strLclRetInt() As String = New String(2) {}
        Dim dsr As DataSet
        dsr = New DataSet

        If Not strOPRTN = "V" Then
            ' A missing TBLCONTROL row or IsODReq column throws here.
            If DsOM.Tables("TBLCONTROL").Rows(0)("IsODReq") = "Y" Then
                FnTaskGroup(DsOM, "LBLODInterest", "y", "y", "n", "n", "n", Nothing, True)
            Else
                FnTaskGroup(DsOM, "LBLODInterest", "y", "y", "n", "y", "n", Nothing, True)
            End If
        End If
    End Function
#End Region
#Region "changes--only related to the screen behaviour ...."
    ''' <summary>
    ''' Appends TBLOMTASK rows that set the personal, family and dependant-detail controls for a
    ''' mode, with "U" and "H" treated as "ReadOnly". With strCons "I", the controls are enabled and
    ''' visible when editable, and visible and read-only in ReadOnly mode. Any other strCons hides
    ''' their rows, and in ReadOnly mode also makes them read-only. ds is a reference, so the rows
    ''' reach the caller even though the function returns Nothing.
    ''' </summary>
    Public Function Fntask(ByVal ds As DataSet, Optional ByVal strmode As String = "", Optional ByVal strCons As String = "I") As DataSet

        Dim blnLoadAllCatLk As Boolean
        Try
            blnLoadAllCatLk = False

            If strmode = "U" Then
                strmode = "ReadOnly"
            End If
            If strmode = "H" Then
                strmode = "ReadOnly"
            End If
            ' "AM" is not mapped to ReadOnly, so after these two read-only rows the editable block
            ' below also runs in the same call.
            If strmode = "AM" Then
                FnTaskGroup(ds, "TXTConstCode", "y", "y", "y", "n", "n", Nothing, True)
                FnTaskGroup(ds, "TXTPrdID", "y", "y", "y", "n", "n", Nothing, True)
            End If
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
    ''' Rebuilds TBLOMTASK from scratch and fills it with rows for the member controls.
    ''' Tables.Remove by name throws when ds has no TBLOMTASK, so the table has to exist beforehand.
    ''' The blank row added before the columns stays as row 0: the first FnTaskGroup call sees one
    ''' row, computes index 1 and appends row 1, so the task rows start at index 1.
    ''' </summary>
    Public Function FntaskMember(ByVal ds As DataSet, Optional ByVal strCusType As String = "", Optional ByVal strmode As String = "") As DataSet
        Dim blnLoadAllCatLk As Boolean
        Dim dc As DataColumnCollection
        Dim dr As DataRow
        Dim strTaskName As String
        Try
            blnLoadAllCatLk = False
            ds.Tables.Remove("TBLOMTASK")
            ds.Tables.Add("TBLOMTASK")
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
            strTaskName = ""
            ' "Mem" shows the member fields and "NonMem" hides them. Any other strCusType adds no
            ' rows beyond the blank one.
            If strCusType = "Mem" Then
                strTaskName = "ShowMemDet"
            ElseIf strCusType = "NonMem" Then
                strTaskName = "HideMemDet"
            Else
                strTaskName = ""
            End If

            If strmode = "U" Then
                strmode = "ReadOnly"
            End If
            If strmode = "H" Then
                strmode = "ReadOnly"
            End If

            If strTaskName = "ShowMemDet" Then
                If strmode = "ReadOnly" Then
                    FnTaskGroup(ds, "TXTAltID", "n", "y", "n", "n", "n", Nothing, True)
                    FnTaskGroup(ds, "TXTPrdID", "n", "y", "n", "n", "n", Nothing, True)
                    FnTaskGroup(ds, "LBLAcctID", "n", "y", "y", "n", "n", Nothing, True)
                    FnTaskGroup(ds, "CBOWhetherRepatriate", "n", "y", "y", "n", "n", Nothing, True)

                    FnTaskGroup(ds, "CBOAcctCyID", "n", "y", "n", "n", "n", Nothing, True)
                    FnTaskGroup(ds, "CKLChargeId", "n", "y", "n", "n", "n", Nothing, True)

                    ' Reads the first row of CUS_tShrAcctMst; a missing table or row throws. "Yes"
                    ' shows the repatriation, landing and constituent fields, and any other value
                    ' hides their rows.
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

                    ' Editable mode sets the same controls as enabled. LBLAcctID and
                    ' CBOWhetherRepatriate stay read-only in both modes.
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

            ElseIf strTaskName = "HideMemDet" Then
                ' Non-members: each control listed is enabled but not visible, with its row
                ' hidden, whatever the mode. TTFTXTConstituent gets no row on this path.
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
    ''' Writes one control's settings into TBLOMTASK. Each Char flag is stored as given, or as ""
    ''' when omitted, because an omitted Char is Nothing (Chr(0)) and compares equal to Nothing.
    ''' FocusToCtlID is a String, so both Nothing and "" store "". With IsNewDataRow False, the last
    ''' existing row is overwritten, and an empty table then gives index -1 and throws.
    ''' </summary>
    Public Function FnTaskGroup(ByRef dsTask As DataSet, ByVal CtlID As String, Optional ByVal yRnEnable As Char = Nothing, Optional ByVal yRnVisible As Char = Nothing, Optional ByVal yRnReadOnly As Char = Nothing, Optional ByVal yRnRowHide As Char = Nothing, Optional ByVal yRnClearCtl As Char = Nothing, Optional ByVal FocusToCtlID As String = Nothing, Optional ByVal IsNewDataRow As Boolean = False) As Object
        Try
            Dim intRow As Integer = dsTask.Tables("TBLOMTASK").Rows.Count - 1
            Dim drTask As DataRow
            ' With three rows, IsNewDataRow True makes intRow 3. Since 3 rows <= 3, a fourth row
            ' is added and row 3 receives the values; with False, row 2 is overwritten instead.
            ' intRow equals the row count whenever this block runs, so it appends a row each time.
            If IsNewDataRow Then
                intRow = intRow + 1
                If dsTask.Tables("TBLOMTASK").Rows.Count <= intRow Then
                    drTask = dsTask.Tables("TBLOMTASK").NewRow
                    dsTask.Tables("TBLOMTASK").Rows.Add(drTask)
                End If
            End If
            dsTask.Tables("TBLOMTASK").Rows(intRow)("CTLID") = CtlID
            If yRnEnable <> Nothing Then
                dsTask.Tables("TBLOMTASK").Rows(intRow)("ENABLE") = yRnEnable
            Else
                dsTask.Tables("TBLOMTASK").Rows(intRow)("ENABLE") = ""
            End If
            If yRnVisible <> Nothing Then
                dsTask.Tables("TBLOMTASK").Rows(intRow)("VISIBLE") = yRnVisible
            Else
                dsTask.Tables("TBLOMTASK").Rows(intRow)("VISIBLE") = ""
            End If
            If yRnReadOnly <> Nothing Then
                dsTask.Tables("TBLOMTASK").Rows(intRow)("READONLY") = yRnReadOnly
            Else
                dsTask.Tables("TBLOMTASK").Rows(intRow)("READONLY") = ""
            End If
            If yRnRowHide <> Nothing Then
                dsTask.Tables("TBLOMTASK").Rows(intRow)("ROWHIDE") = yRnRowHide
            Else
                dsTask.Tables("TBLOMTASK").Rows(intRow)("ROWHIDE") = ""
            End If
            If yRnClearCtl <> Nothing Then
                dsTask.Tables("TBLOMTASK").Rows(intRow)("CLEARCTL") = yRnClearCtl
            Else
                dsTask.Tables("TBLOMTASK").Rows(intRow)("CLEARCTL") = ""
            End If
            If FocusToCtlID <> Nothing Then
                dsTask.Tables("TBLOMTASK").Rows(intRow)("FOCUSTOCTRL") = FocusToCtlID
            Else
                dsTask.Tables("TBLOMTASK").Rows(intRow)("FOCUSTOCTRL") = ""
            End If
        Catch
            Throw
        End Try
    End Function
#End Region

#Region "CHANGES-Miscellaneous functions "

#Region "changes - doubt"
    ''' <summary>
    ''' Rewrites the sixteen override flags in the first row of the first table from
    ''' Boolean-compatible values to 1 or 0. The first flag is written as a string and the rest as
    ''' integers; the column type decides how they are stored. The change is made in place, and
    ''' FnFetchFrmDB relies on that, ignoring the returned reference. A missing column, or a value
    ''' VB cannot compare with a Boolean such as DBNull, throws.
    ''' </summary>
    Private Function CallIntParam(ByVal DSINT As DataSet) As DataSet
        Try
            If DSINT.Tables(0).Rows(0)("IRTAllowOverride") = True Then
                DSINT.Tables(0).Rows(0)("IRTAllowOverride") = "1"
            Else
                DSINT.Tables(0).Rows(0)("IRTAllowOverride") = "0"
            End If
            If DSINT.Tables(0).Rows(0)("ICTAllowOverride") = True Then
                DSINT.Tables(0).Rows(0)("ICTAllowOverride") = 1
            Else
                DSINT.Tables(0).Rows(0)("ICTAllowOverride") = 0
            End If
            If DSINT.Tables(0).Rows(0)("ICmpFAllowOverride") = True Then
                DSINT.Tables(0).Rows(0)("ICmpFAllowOverride") = 1
            Else
                DSINT.Tables(0).Rows(0)("ICmpFAllowOverride") = 0
            End If
            If DSINT.Tables(0).Rows(0)("ICmpFTAllowOverride") = True Then
                DSINT.Tables(0).Rows(0)("ICmpFTAllowOverride") = 1
            Else
                DSINT.Tables(0).Rows(0)("ICmpFTAllowOverride") = 0
            End If
            If DSINT.Tables(0).Rows(0)("ICFAllowOverride") = True Then
                DSINT.Tables(0).Rows(0)("ICFAllowOverride") = 1
            Else
                DSINT.Tables(0).Rows(0)("ICFAllowOverride") = 0
            End If
            If DSINT.Tables(0).Rows(0)("ICFTAllowOverride") = True Then
                DSINT.Tables(0).Rows(0)("ICFTAllowOverride") = 1
            Else
                DSINT.Tables(0).Rows(0)("ICFTAllowOverride") = 0
            End If
            If DSINT.Tables(0).Rows(0)("PDCTAllowOverride") = True Then
                DSINT.Tables(0).Rows(0)("PDCTAllowOverride") = 1
            Else
                DSINT.Tables(0).Rows(0)("PDCTAllowOverride") = 0
            End If
            If DSINT.Tables(0).Rows(0)("IRFAllowOverride") = True Then
                DSINT.Tables(0).Rows(0)("IRFAllowOverride") = 1
            Else
                DSINT.Tables(0).Rows(0)("IRFAllowOverride") = 0
            End If
            If DSINT.Tables(0).Rows(0)("IRFTAllowOverride") = True Then
                DSINT.Tables(0).Rows(0)("IRFTAllowOverride") = 1
            Else
                DSINT.Tables(0).Rows(0)("IRFTAllowOverride") = 0
            End If
            If DSINT.Tables(0).Rows(0)("IRepTAllowOverride") = True Then
                DSINT.Tables(0).Rows(0)("IRepTAllowOverride") = 1
            Else
                DSINT.Tables(0).Rows(0)("IRepTAllowOverride") = 0
            End If
            If DSINT.Tables(0).Rows(0)("ICapFAllowOverride") = True Then
                DSINT.Tables(0).Rows(0)("ICapFAllowOverride") = 1
            Else
                DSINT.Tables(0).Rows(0)("ICapFAllowOverride") = 0
            End If
            If DSINT.Tables(0).Rows(0)("ICapFTAllowOverride") = True Then
                DSINT.Tables(0).Rows(0)("ICapFTAllowOverride") = 1
            Else
                DSINT.Tables(0).Rows(0)("ICapFTAllowOverride") = 0
            End If
            If DSINT.Tables(0).Rows(0)("IAFAllowOverride") = True Then
                DSINT.Tables(0).Rows(0)("IAFAllowOverride") = 1
            Else
                DSINT.Tables(0).Rows(0)("IAFAllowOverride") = 0
            End If
            If DSINT.Tables(0).Rows(0)("IAFTAllowOverride") = True Then
                DSINT.Tables(0).Rows(0)("IAFTAllowOverride") = 1
            Else
                DSINT.Tables(0).Rows(0)("IAFTAllowOverride") = 0
            End If
            If DSINT.Tables(0).Rows(0)("IDFAllowOverride") = True Then
                DSINT.Tables(0).Rows(0)("IDFAllowOverride") = 1
            Else
                DSINT.Tables(0).Rows(0)("IDFAllowOverride") = 0
            End If
            If DSINT.Tables(0).Rows(0)("IDFTAllowOverride") = True Then
                DSINT.Tables(0).Rows(0)("IDFTAllowOverride") = 1
            Else
                DSINT.Tables(0).Rows(0)("IDFTAllowOverride") = 0
            End If
            Return DSINT
        Catch
            Throw
        Finally
        End Try
    End Function
#End Region

    ''' <summary>
    ''' Copies the business date, branch, product and account ids into fields from CUS_tCusMst and
    ''' CUS_tShrAcctMst. When strLclRet(0) is "0", its message is carried into strerrmsg. The loop
    ''' appends one message per row of an error table read from StrRet(1), looks up each text by
    ''' ERRORNO, fills its parameters from VALUE, and writes the running message to strLclRet(1).
    ''' Results leave only through the ByRef strLclRet; the function returns Nothing.
    ''' </summary>
    Public Function FnChkChildApproval(ByVal strUnqID As String, ByVal ds As DataSet, ByRef strLclRet() As String) As String()
        Dim dsOUT As DataSet
        Dim intCnt As Integer
        Dim inti As Integer
        Dim strAcctID As String
        Dim StrRet() As String = New String(2) {}
        Dim strDate As String
        Dim StrErr As String

        Try
            ' Reads ColnEntVar as the last entry point left it, since this method parses no
            ' message of its own.
            strDate = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evBusnsDt")
            StrBrId = ds.Tables("CUS_tCusMst").Rows(0)("BrID")
            strPrdId = ds.Tables("CUS_tShrAcctMst").Rows(0)("PrdID")

            strAcctID = ds.Tables("CUS_tShrAcctMst").Rows(0)("AcctID")
            If strLclRet(0) = "0" Then
                strerrmsg = strLclRet(1)
            End If
            dsOUT = New DataSet

            If StrRet(0) = "0" Then
                dsOUT = objTDll.FnXMLToDS(StrRet(1), "")
                intCnt = dsOUT.Tables(0).Rows.Count - 1
                For inti = 0 To intCnt
                    strLclRet(0) = StrRet(0)
                    strerrmsg1 = objTDll.FNReadResource(CStr(dsOUT.Tables(0).Rows(inti)("ERRORNO")), strlang, "MSG")
                    StrErr = clsXMLMessage.FnAssgnMsgParam(CStr(dsOUT.Tables(0).Rows(inti)("VALUE")), strerrmsg1)
                    ' Each appended message is tagged "ERROR" with its own ERRORNO, and
                    ' strLclRet(0) takes StrRet(0)'s value on each pass.
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, CStr(dsOUT.Tables(0).Rows(inti)("ERRORNO")), "ERROR", StrErr, "")
                    strLclRet(1) = strerrmsg
                Next
            End If
        Catch ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Loads data for the screen according to evOprtnTag. "M" checks that the record can be
    ''' modified and loads it, and "N" prepares a new record with a generated account number and
    ''' product interest parameters. "U" restores a pending copy from the unauthorised queue, and
    ''' "V" loads the record for viewing. No commit or rollback is issued; Finally only closes the
    ''' connection.
    ''' </summary>
    Public Function FnFetchFrmDB(ByVal strXml As String, Optional ByVal AllowOverride As Boolean = False) As String()

        Try
            Dim strIntParam() As String = New String(2) {}
            Dim strbank As DataTable
            Dim strbranch As DataTable
            Dim strLclRet11() As String
            Dim strExistAcctID As String
            Dim strAcctId As String
            Dim strPKVal As String
            Dim strChkVal As String
            Dim strBusnsDt As String

            FnAssgnEvToStr(strXml, ColnEntVar, ds)
            objXMLMsg.FuncGetXMLString(strXml, ColnEntVar, dsRtn, strerrmsg, _ScrXmlSchema)
            strScrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evScrId")
            strUsrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evUsrId")
            strOPRTN = objBSyGen.FnRtnEntColValue(ColnEntVar, "evOprtnTag")
            StrMnuId = objBSyGen.FnRtnEntColValue(ColnEntVar, "evMnuId")
            strLogDt = objBSyGen.FnRtnEntColValue(ColnEntVar, "evLogDt")
            strLogDtTime = objBSyGen.FnRtnEntColValue(ColnEntVar, "evDateTime")
            StrOprBrId = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBrID")
            strlang = objBSyGen.FnRtnEntColValue(ColnEntVar, "evUsrBrwLang")
            StrBrId = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBrId")
            strUnqID = strUsrID + StrMnuId + strLogDtTime
            strconn = objBConfg.GetCnStr
            objtxn.FuncCreateConnection(strUnqID, strconn)
            objBL.ScrXmlSchema = _ScrXmlSchema
            strPKID = dsRtn.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID")
            strScrMnVal = dsRtn.Tables(0).Rows(0)("AcctNo")
            strExistAcctID = dsRtn.Tables("TBLCONTROL").Rows(0)("AcctNo")
            strTblName = dsRtn.Tables(0).TableName
            StrDispFld = dsRtn.Tables("TBLCONTROL").Rows(0)("AcctNo")

            ' The connection is opened a second time under the same key. tranmode1 keeps the
            ' second call's result, and Finally closes the connection under that key once.
            tranmode1 = objtxn.FuncCreateConnection(strUnqID, strconn)

            If strOPRTN = "M" Then

                ' A "-1" from the modify check allows the record to load. Any other answer gives
                ' V194 with status "0" and an early return.
                strPKVal = objDAL.FnWhetherForModifyFixedDepOtrBanks(strUnqID, strExistAcctID, strChkVal)
                If strPKVal = "-1" Then
                    ReDim strLclRet11(2)
                    strBusnsDt = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evBusnsDt")
                    StrRet = objDAL.FuncINT_sSelFixedDepOtrBanks(strUnqID, strExistAcctID, AllowOverride)
                    Dim dsAdd As New DataSet
                    ' The copies below read the table found by the name "table", relying on
                    ' DataSet name lookup falling back to a case-insensitive match, and they need
                    ' its first row. A reply without that row throws.
                    dsAdd = objTDll.FnXMLToDS(StrRet(1), "")

                    dsRtn.Tables("TBLCONTROL").Rows(0)("NameOfBank") = dsAdd.Tables("table").Rows(0)("NameOfBank")
                    dsRtn.Tables("TBLCONTROL").Rows(0)("BranchName") = dsAdd.Tables("table").Rows(0)("BranchName")
                    dsRtn.Tables("TBLCONTROL").Rows(0)("DepRecNo") = dsAdd.Tables("table").Rows(0)("DepRecNo")
                    dsRtn.Tables("TBLCONTROL").Rows(0)("RTGSNo") = dsAdd.Tables("table").Rows(0)("RTGSNo")
                    dsRtn.Tables("TBLCONTROL").Rows(0)("DepositAmt") = dsAdd.Tables("table").Rows(0)("DepositAmt")
                    dsRtn.Tables("TBLCONTROL").Rows(0)("DtOfDeposit") = dsAdd.Tables("table").Rows(0)("DtOfDeposit")
                    dsRtn.Tables("TBLCONTROL").Rows(0)("DtOfMaturity") = dsAdd.Tables("table").Rows(0)("DtOfMaturity")
                    dsRtn.Tables("TBLCONTROL").Rows(0)("PeriodInDays") = dsAdd.Tables("table").Rows(0)("PeriodInDays")
                    dsRtn.Tables("TBLCONTROL").Rows(0)("PeriodInMonths") = dsAdd.Tables("table").Rows(0)("PeriodInMonths")
                    dsRtn.Tables("TBLCONTROL").Rows(0)("PeriodInYears") = dsAdd.Tables("table").Rows(0)("PeriodInYears")
                    dsRtn.Tables("TBLCONTROL").Rows(0)("Roi") = dsAdd.Tables("table").Rows(0)("Roi")
                    dsRtn.Tables("TBLCONTROL").Rows(0)("TransDt") = dsAdd.Tables("table").Rows(0)("TransDt")
                    dsRtn.Tables("TBLCONTROL").Rows(0)("JVNo") = dsAdd.Tables("table").Rows(0)("JVNo")
                    dsRtn.Tables("TBLCONTROL").Rows(0)("LienProvision") = dsAdd.Tables("table").Rows(0)("LienProvision")

                    'Getting Address-
                    strAddrDet = objadd.FuncFetchAddDetail(strUnqID, strExistAcctID, "AcctNo", "")
                    If strAddrDet(0) = "-1" Then
                        dsAdd = New DataSet
                        dsAdd = objTDll.FnXMLToDS(strAddrDet(1), "")

                        dsRtn.Tables("TBLCONTROL").Rows(0)("ADDRESS") = objTDll.FnXMLInAttrFrmt(dsAdd)
                    End If

                    StrRet(0) = "-1"
                    ' This branch replies through strLclRet, not StrRet, and its element 0 is
                    ' whatever an earlier call stored. After a view whose id check failed it is
                    ' "0", giving V017 with status "1"; after FnCallFrmUIEvent it is "-1", giving
                    ' a plain "-1" reply. Both paths return before evTaskName is set below.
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
                    StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg)
                    StrRet(0) = "0"
                    Return StrRet

                End If
            ElseIf strOPRTN = "N" Then

                ' New record. TBLCONTROL's AcctNo gets the next "AcctNo" sequence value for branch
                ' StrBrId. The interest parameters for the fixed product id "1220" are fetched
                ' with the existing account number, normalised by CallIntParam, and stored in
                ' element format in intparameters.
                objBL.ScrXmlSchema = _ScrXmlSchema
                Dim dsintparam1 As DataSet
                dsintparam1 = New DataSet
                Dim strRPrdId As String
                Dim strintparaminfo As String
                dsRtn.Tables("TBLCONTROL").Rows(0)("AcctNo") = FnGetAutoNum(strUnqID, "AcctNo")
                StrRet(0) = "-1"
                strPrdId = "1220"

                Dim strFrmAcNo As String
                strFrmAcNo = strExistAcctID
                strIntParam = objparam.FnGetPrdIntParam(strUnqID, strPrdId, strFrmAcNo, "")
                dsintparam1 = objTDll.FnXMLToDS(strIntParam(1), "")
                CallIntParam(dsintparam1)
                strintparaminfo = objTDll.FnXMLInEltFrmt(dsintparam1)
                dsRtn.Tables("TBLCONTROL").Rows(0)("intparameters") = strintparaminfo

            ElseIf strOPRTN = "U" Then

                ' Pending record. The queue entry is looked up by HDU_PK_ID, and the first cell of
                ' its first table holds screen XML that replaces dsRtn entirely. Only HDU_PK_ID is
                ' carried over from the request. FnReturnRecStatusEnt then receives ColnEntVar
                ' together with the queue key value and the operation.
                strLclRet = objuna.FnGETUnAuth(strUnqID, strPKID)
                dss = objTDll.FnXMLToDS(strLclRet(1), "")
                dsRtn = objTDll.FnXMLToDS(dss.Tables(0).Rows(0)(0), "")

                dsRtn.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID") = strPKID
                ObjWELNONO.FnReturnRecStatusEnt(strUnqID, strlang, StrMnuId, strScrMnVal, ColnEntVar, strOPRTN, StrOprBrId, "N", "N")
                Dim ds3 As DataSet
                ds3 = New DataSet

                StrRet(0) = "-1"
            ElseIf strOPRTN = "V" Then

                Dim ds4 As New DataSet
                Dim ds5 As New DataSet
                Dim dsSelRule As New DataSet
                Dim ds6 As New DataSet
                Dim dsAddrs As New DataSet
                Dim strAddShw() As String

                Dim strretval As String
                Dim strPkvld As String
                ' View. When the id check answers "0", the shared strLclRet(0) is set to "0",
                ' which a later modify load reads. Like any answer other than "-1", that gives
                ' P019 with status "0".
                strretval = objDAL.FnIDChk_ForViewFixedDepOtrBanks(strUnqID, strExistAcctID, strPkvld)
                If strretval = "0" Then
                    strLclRet(0) = "0"
                End If

                If strretval = "-1" Then

                    Dim strCyDets As String()

                    ' When this fetch does not report "-1", or its reply has no "Table" or no
                    ' rows, no fields are copied and StrRet(0) keeps the fetch's own status.
                    StrRet = objDAL.FuncINT_sFetechFixedDepOtrBanks(strUnqID, strExistAcctID, AllowOverride)
                    If StrRet(0) = "-1" Then
                        Dim dsintparam123 As New DataSet
                        Dim dsAddTmp As New DataSet
                        ds6 = objTDll.FnXMLToDS(StrRet(1), "")

                        ' Unlike the modify load, this checks for the table and its rows before
                        ' copying, so an empty fetch leaves TBLCONTROL as it was parsed.
                        If ds6.Tables.Contains("Table") Then
                            If ds6.Tables("Table").Rows.Count > 0 Then
                                dsRtn.Tables("TBLCONTROL").Rows(0)("NameOfBank") = ds6.Tables("table").Rows(0)("NameOfBank")
                                dsRtn.Tables("TBLCONTROL").Rows(0)("BranchName") = ds6.Tables("table").Rows(0)("BranchName")
                                dsRtn.Tables("TBLCONTROL").Rows(0)("DepRecNo") = ds6.Tables("table").Rows(0)("DepRecNo")
                                dsRtn.Tables("TBLCONTROL").Rows(0)("RTGSNo") = ds6.Tables("table").Rows(0)("RTGSNo")
                                dsRtn.Tables("TBLCONTROL").Rows(0)("DepositAmt") = ds6.Tables("table").Rows(0)("DepositAmt")
                                dsRtn.Tables("TBLCONTROL").Rows(0)("DtOfDeposit") = ds6.Tables("table").Rows(0)("DtOfDeposit")
                                dsRtn.Tables("TBLCONTROL").Rows(0)("DtOfMaturity") = ds6.Tables("table").Rows(0)("DtOfMaturity")
                                dsRtn.Tables("TBLCONTROL").Rows(0)("PeriodInDays") = ds6.Tables("table").Rows(0)("PeriodInDays")
                                dsRtn.Tables("TBLCONTROL").Rows(0)("PeriodInMonths") = ds6.Tables("table").Rows(0)("PeriodInMonths")
                                dsRtn.Tables("TBLCONTROL").Rows(0)("PeriodInYears") = ds6.Tables("table").Rows(0)("PeriodInYears")
                                dsRtn.Tables("TBLCONTROL").Rows(0)("Roi") = ds6.Tables("table").Rows(0)("Roi")
                                dsRtn.Tables("TBLCONTROL").Rows(0)("TransDt") = ds6.Tables("table").Rows(0)("TransDt")
                                dsRtn.Tables("TBLCONTROL").Rows(0)("JVNo") = ds6.Tables("table").Rows(0)("JVNo")
                                dsRtn.Tables("TBLCONTROL").Rows(0)("LienProvision") = ds6.Tables("table").Rows(0)("LienProvision")

                                'Getting Address-
                                strAddShw = objadd.FuncFetchAddDetail(strUnqID, strExistAcctID, "AcctNo", "")
                                If strAddShw(0) = "-1" Then
                                    dsAddrs = New DataSet
                                    dsAddrs = objTDll.FnXMLToDS(strAddShw(1), "")

                                    dsRtn.Tables("TBLCONTROL").Rows(0)("ADDRESS") = objTDll.FnXMLInAttrFrmt(dsAddrs)

                                End If

                                StrRet(0) = "-1"

                                ' StrRetLcl is a class field. When its element 0 is "-1", its XML
                                ' replaces dsRtn and drops the values copied above.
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

            ' Reached by the N, U and V paths and by any other tag. For another tag, the reply
            ' carries StrRet(0) as an earlier call left it.
            objWELNONOGEN.FnChngEntColValues(ColnEntVar, "evTaskName", "ChkLstBoxLoad")
            StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg)
            Return StrRet

        Catch
            Throw
        Finally

            objtxn.FuncCloseConnection(strUnqID)
        End Try
    End Function

    ''' <summary>
    ''' Deletes the record keyed by TBLCONTROL AcctNo. A "-1" from the DAL gives E001 and a
    ''' rollback and status "0"; any other result gives P002, a commit and status "-1".
    ''' </summary>
    Public Function FnDeleteFrmDB(ByVal strXml As String, Optional ByVal AllowOverride As Boolean = False) As String()
        Dim strscm As String
        Dim strPkVal As String
        Dim StrRet() As String = New String(2) {}
        Dim StrScr, strScrMainVal, strDelTblName As String
        Try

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
            ' Rebuilt without stripping spaces, as in FnSetToDB. This key opens, commits or rolls
            ' back, and closes the connection.
            strUnqID = strUsrID + StrMnuId + strLogDtTime
            strconn = objBConfg.GetCnStr
            objtxn.FuncCreateConnection(strUnqID, strconn)
            objBL.ScrXmlSchema = _ScrXmlSchema
            strDelTblName = "INT_tAcctMst"

            ' As in FnSetToDB, a message without TBLCONTROLDEF or TBLCONTROL rows throws before
            ' the delete call. No commit or rollback runs in that case; Finally only closes the
            ' connection.
            strPKID = dsRtn.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID")
            strScrMainVal = dsRtn.Tables(0).Rows(0)("AcctNo")
            strPkVal = dsRtn.Tables("TBLCONTROL").Rows(0)("AcctNo")
            strDelTblName = dsRtn.Tables(0).TableName
            StrDispFld = dsRtn.Tables("TBLCONTROL").Rows(0)("AcctNo")

            Dim strxml1 As String
            strxml1 = objTDll.FnDSToXML(dsRtn)
            ' Receives TBLCONTROL's AcctNo as the key, together with the serialized screen data.
            strLclRet = objDAL.FnDeleteFixedDepOtrBanks(strUnqID, strPkVal, strxml1)
            If strLclRet(0) = "-1" Then
                StrRet(0) = "0"
                strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "E001", "Error", objTDll.FNReadResource("E001", strlang, "MSG"), "")
                objtxn.FuncRollbackTransaction(strUnqID)
            Else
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
        Dim ds1 As DataSet
        Dim StrRet() As String
        Try
            ds1 = New DataSet
            If StrRet(0) = "-1" Then
                ds1 = objTheDll.FnXMLToDS(StrRet(1), "")
                If Not ds.Tables("FAM_tMasterCreation").Columns.Contains("DBrID") Then
                    ds.Tables("FAM_tMasterCreation").Columns.Add("DBrID")
                    ds.Tables("FAM_tMasterCreation").Columns.Add("DSellerCode")

                End If
                ds.Tables("LON_tInstEnt").Rows(0)("DBrID") = ds1.Tables(0).Rows(0)("BrName")
                ds.Tables("LON_tInstEnt").Rows(0)("DSellerCode") = ds1.Tables(0).Rows(0)("SellerCode")

            End If
        Catch ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Returns the list items for strPurpose as XML. The key here is the stripped strUnqID built by
    ''' FnAssgnEvToStr, and strconn comes from that same call. For "LCharge", the product id comes
    ''' from the first CUS_tShrAcctMst row, or is "Manual" when there is no row or its PrdID is
    ''' null. If the PrdID column is absent, strPrdId keeps the value an earlier call left. The
    ''' table itself has to be present.
    ''' </summary>
    Public Function FnRtnListItem(ByVal strPurpose As String, ByVal strxml As String) As String
        Try
            Dim colValues As Collection
            Dim colParams As New Collection
            colValues = New Collection
            Dim dsList As New DataSet
            FnAssgnEvToStr(strxml, ColnEntVar, ds)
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
                ' colParams and colValues are paired by position, so @P_PrdID goes with the
                ' product id added next.
                colParams.Add("@P_PrdID")
                colValues.Add(strPrdId)
            End If
            ObjWELNONO.FuncInitComp()
            DsObj = ObjWELNONO.FnRtnListItem(strUnqID, strPurpose, colValues, colParams)
            FnRtnListItem = objTDll.FnDSToXML(DsObj)
            Return FnRtnListItem
        Catch ex As Exception
            Throw
        Finally
            objtxn.FuncCloseConnection(strUnqID)
        End Try
    End Function

    ''' <summary>
    ''' Returns the next value of sequence Purpose. When GetCurrentValue answers "", the sequence is
    ''' first initialised and the next value is requested with strPrefx and strSuffx. On later calls
    ''' only strlocation is passed, so prefix and suffix are passed on the first-time path alone.
    ''' </summary>
    Public Function FnSeqNoGen(ByVal strUnqID As String, ByVal Purpose As String, ByVal strlocation As String, Optional ByVal strPrefx As String = "", Optional ByVal strSuffx As String = "") As String
        Try
            Dim strCurVal, strNextVal As String
            With objseq
                strCurVal = .GetCurrentValue(strUnqID, Purpose, "")
                If strCurVal = "" Then
                    .InitializeSeqProperties(strUnqID, Purpose, 1, 1, "", "", CStr(1), "", "", "", "", 0)
                    strNextVal = .GetNextValue(strUnqID, Purpose, strPrefx, strSuffx, "")
                    ' The sequence reply is turned into a DataSet, and the first row's Value
                    ' column is the number returned. A reply without that row or column throws.
                    Return objTDll.FnXMLToDS(strNextVal, "").Tables(0).Rows(0)("Value")
                End If
                strNextVal = .GetNextValue(strUnqID, Purpose, strlocation)
                Return objTDll.FnXMLToDS(strNextVal, "").Tables(0).Rows(0)("Value")
            End With
        Catch
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Takes the next value for strPurpose at branch strBrCode and hands it back through
    ''' SetNextValue. When that reply's Changed is not "0", its Value replaces the one taken. If the
    ''' first reply has no table or no row, the function returns Nothing.
    ''' </summary>
    Private Function FnSetAutoNum(ByVal strUnqID As String, ByVal strPurpose As String, ByVal strBrCode As String) As Object
        Dim dsNext, dsSet As DataSet
        Try
            dsNext = New DataSet
            dsSet = New DataSet
            Dim strValue As String
            With objseq
                dsNext = objTDll.FnXMLToDS(.GetNextValue(strUnqID, strPurpose, strBrCode), "")
                If dsNext.Tables.Count > 0 Then
                    If dsNext.Tables(0).Rows.Count > 0 Then
                        strValue = dsNext.Tables(0).Rows(0)("Value")
                        dsSet = objTDll.FnXMLToDS(.SetNextValue(strUnqID, strValue, strPurpose, "", strBrCode), "")
                        If dsSet.Tables(0).Rows(0)("Changed") <> "0" Then
                            strValue = dsSet.Tables(0).Rows(0)("Value")
                        End If
                        Return strValue
                    End If
                End If
            End With
        Catch
            Throw
        Finally
        End Try
    End Function

    ''' <summary>
    ''' Reads the next value for strPurpose at the branch held in the field StrBrId, which
    ''' FnFetchFrmDB sets from evBrId before its N branch calls this. Unlike FnSetAutoNum, it makes
    ''' no SetNextValue call. A reply with no table throws, and one with no rows returns Nothing.
    ''' </summary>
    Private Function FnGetAutoNum(ByVal strUnqID As String, ByVal strPurpose As String) As Object
        Dim dsNext, dsSet As DataSet
        Try
            dsNext = New DataSet
            dsSet = New DataSet
            Dim strValue As String
            With objseq
                dsNext = objTDll.FnXMLToDS(.GetNextValue(strUnqID, strPurpose, StrBrId), "")
                If dsNext.Tables(0).Rows.Count > 0 Then
                    strValue = dsNext.Tables(0).Rows(0)("Value")
                    Return strValue
                End If
            End With
        Catch
            Throw
        Finally
        End Try
    End Function

#End Region

#Region " ----Func to be Ended or deleted-  Not Req now "

    ''' <summary>
    ''' Adds approval and audit columns to the ITEMDET table of an address XML and returns it in
    ''' attribute format. For "NC"/"GC" and "A", an FnChkApprv answer of "0" marks the item approved
    ''' by "Auto" on AccessdDt. Otherwise new items are marked for edit with empty approver fields,
    ''' while "A" still marks them approved without an approver. "MC" records the modifier and date,
    ''' and CRTDBY and CRTDDT are set for every Oprtn.
    ''' </summary>
    Private Function FnAssignAddsToDS(ByVal Purp As String, ByVal KeyFldID As String, ByVal SubID As String, ByVal strAddsXml As String, ByVal AccessdDt As String, ByVal AccessdBy As String, ByVal Oprtn As String) As String
        Dim dsAdds As DataSet
        Dim strNodecount As Integer
        Dim temp As String
        Try
            dsAdds = New DataSet
            Dim StrRet() As String
            Dim strStateMnemonics As String
            Dim tblmaster As New DataTable
            StrRet = New String(2) {}

            dsAdds = objTDll.FnXMLToDS(strAddsXml, "")

            If Oprtn = "NC" Or Oprtn = "GC" Then
                StrRet = objuna.FnChkApprv(strUnqID, StrMnuId)
                If StrRet(0) = "0" Then
                    Call FnAssignToDS(dsAdds, "LSTAPPRVDBY", "Auto", "ITEMDET")
                    Call FnAssignToDS(dsAdds, "LSTAPPRVDDT", AccessdDt, "ITEMDET")
                    Call FnAssignToDS(dsAdds, "APPROVE", "Y", "ITEMDET")
                    Call FnAssignToDS(dsAdds, "REJECT", "N", "ITEMDET")
                    Call FnAssignToDS(dsAdds, "SENDTOEDIT", "N", "ITEMDET")
                Else
                    ' FnAssignToDS skips writing an empty value, so LSTAPPRVDBY, LSTAPPRVDDT and
                    ' REJECT are created here with null cells when these columns did not exist
                    ' before.
                    Call FnAssignToDS(dsAdds, "LSTAPPRVDBY", "", "ITEMDET")
                    Call FnAssignToDS(dsAdds, "LSTAPPRVDDT", "", "ITEMDET")
                    Call FnAssignToDS(dsAdds, "APPROVE", "N", "ITEMDET")
                    Call FnAssignToDS(dsAdds, "REJECT", "", "ITEMDET")
                    Call FnAssignToDS(dsAdds, "SENDTOEDIT", "Y", "ITEMDET")
                End If
                Call FnAssignToDS(dsAdds, "PURPOSE", Purp, "ITEMDET")
                Call FnAssignToDS(dsAdds, "ID", KeyFldID, "ITEMDET")
                Call FnAssignToDS(dsAdds, "SUBID", SubID, "ITEMDET")
            ElseIf Oprtn = "MC" Then
                Call FnAssignToDS(dsAdds, "LSTMODBY", AccessdBy, "ITEMDET")
                Call FnAssignToDS(dsAdds, "LSTMODDT", AccessdDt, "ITEMDET")
            ElseIf Oprtn = "A" Then
                StrRet = objuna.FnChkApprv(strUnqID, StrMnuId)
                If StrRet(0) = "0" Then
                    Call FnAssignToDS(dsAdds, "LSTAPPRVDBY", "Auto", "ITEMDET")
                    Call FnAssignToDS(dsAdds, "LSTAPPRVDDT", AccessdDt, "ITEMDET")
                    Call FnAssignToDS(dsAdds, "APPROVE", "Y", "ITEMDET")
                    Call FnAssignToDS(dsAdds, "REJECT", "N", "ITEMDET")
                    Call FnAssignToDS(dsAdds, "SENDTOEDIT", "N", "ITEMDET")
                Else
                    Call FnAssignToDS(dsAdds, "APPROVE", "Y", "ITEMDET")
                    Call FnAssignToDS(dsAdds, "REJECT", "N", "ITEMDET")
                    Call FnAssignToDS(dsAdds, "SENDTOEDIT", "N", "ITEMDET")
                End If
                Call FnAssignToDS(dsAdds, "PURPOSE", Purp, "ITEMDET")
                Call FnAssignToDS(dsAdds, "ID", KeyFldID, "ITEMDET")
                Call FnAssignToDS(dsAdds, "SUBID", SubID, "ITEMDET")
            End If

            Call FnAssignToDS(dsAdds, "CRTDBY", AccessdBy, "ITEMDET")
            Call FnAssignToDS(dsAdds, "CRTDDT", AccessdDt, "ITEMDET")
            temp = objTDll.FnXMLInAttrFrmt(dsAdds)
            Return temp

        Catch
            Throw
        End Try
    End Function

#End Region

#Region "Proc- to be removed "

    ''' <summary>
    ''' Adds ItmName as a string column when it is missing and writes ItmVal into every row. When
    ''' the column already exists, only the row whose index is in the class field inti is written,
    ''' and that field starts at 0. An empty ItmVal writes nothing either way. A String TblNumber
    ''' selects the table by name, so the default "0" names a table called "0"; the callers here
    ''' pass "ITEMDET".
    ''' </summary>
    Private Function FnAssignToDS(ByRef DSet As DataSet, ByVal ItmName As String, ByVal ItmVal As String, Optional ByVal TblNumber As String = "0") As Object
        'Added new column to the dataset and assign the data
        Try
            Dim i As Integer
            If (Not (DSet.Tables(TblNumber).Columns.Contains(ItmName))) Then
                DSet.Tables(TblNumber).Columns.Add(ItmName, System.Type.GetType("System.String"))

                For i = 0 To DSet.Tables(TblNumber).Rows.Count - 1
                    If ItmVal <> "" Then
                        DSet.Tables(TblNumber).Rows(i)(ItmName) = ItmVal.ToString()
                    End If
                Next
            Else
                If ItmVal <> "" Then
                    DSet.Tables(TblNumber).Rows(inti)(ItmName) = ItmVal.ToString()
                End If
            End If
        Catch ex As Exception
            Throw

        End Try
    End Function

    ''' <summary>
    ''' Adds the column unconditionally, so a name already present throws. The value goes to row 0
    ''' only, which has to exist, and a Nothing ItmVal throws on ToString.
    ''' </summary>
    Private Function FnAssignToDSAdd(ByRef DSet As DataSet, ByVal ItmName As String, ByVal ItmVal As String) As Object
        'Added new column to the dataset and assign the data
        Try

            DSet.Tables(0).Columns.Add(ItmName, System.Type.GetType("System.String"))

            DSet.Tables(0).Rows(0)(ItmName) = ItmVal.ToString()

        Catch ex As Exception
            Throw

        End Try
    End Function
    ''' <summary>
    ''' Works like FnAssignToDS, except that the value is written to every row whether or not the
    ''' column already existed. Presence is tested by comparing each ColumnName with =. An empty
    ''' strItmVal leaves the rows unchanged, and StrTblNum selects the table by name.
    ''' </summary>
    Private Function FnAssignToDSApp(ByRef DSet As DataSet, ByVal strItmName As String, ByVal strItmVal As String, Optional ByVal StrTblNum As String = "0") As Object
        Dim TempStr As Boolean = False
        Try
            Dim intj As Integer
            Dim StrTblCnt As Integer
            ' Checking the Column Present in the DataSet
            For intj = 0 To DSet.Tables(StrTblNum).Columns.Count - 1
                If DSet.Tables(StrTblNum).Columns(intj).ColumnName = strItmName Then
                    TempStr = True
                    Exit For
                End If
            Next
            If TempStr = False Then
                DSet.Tables(StrTblNum).Columns.Add(strItmName, System.Type.GetType("System.String"))
            End If

            ' Assigning the Value
            For StrTblCnt = 0 To DSet.Tables(StrTblNum).Rows.Count - 1
                If strItmVal <> "" Then
                    DSet.Tables(StrTblNum).Rows(StrTblCnt)(strItmName) = strItmVal.ToString()
                End If
            Next
        Catch
            Throw
        Finally
        End Try
    End Function
#End Region

    ''' <summary>
    ''' The fields are created by their As New declarations before this body runs, so there is
    ''' nothing to set here.
    ''' </summary>
    Public Sub New()

    End Sub

End Class
End Namespace
