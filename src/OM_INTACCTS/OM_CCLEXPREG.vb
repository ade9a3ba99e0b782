' Serves one maker/checker screen whose record lives in the CRT_tCClimitExpReg table. Each public
' entry point takes a request XML and parses it into the ColnEntVar event collection, read by name
' such as "evUsrId", and into the dsRtn DataSet. It then branches on the operation tag and calls
' the DAL and the un-authorised-record helpers over a connection keyed by strUnqID. It appends
' resource messages to strerrmsg and returns a string array: element 0 is a status, usually "-1"
' for success and "0" for failure, and element 1 is the response XML from FuncSetXMLString.
' FnTaskGroup, called by Fntask and FntaskMember, builds TBLOMTASK rows that tell the screen which
' controls to enable, show, lock, hide or clear.
Imports System.Data
Imports System.Data.SqlClient
Imports System.Convert
Imports System.String
Imports WELNONO.INTACCTS.BL
Imports WELNONO.DAL_INTACCTS
Imports WELNONO.DAL_WELNONO
Imports WELNONOFRW
Imports WELNONOFRW.FRW
Imports WELNONO.WELNONOGEN
Imports WELNONOFRW.FRW.TTDeveloper
Imports WELNONOFRW.FRW.TTDraft
Imports WELNONOFRW.FRW.CBS_Config
Imports TTDataAccess.FRW

Namespace OM_INTACCTS
''' <summary>
''' One instance keeps the state of the request it is handling in fields: the parsed DataSets, the
''' event values, strUnqID and the message text. Each public method refills those fields before
''' using them, so the order is always parse first, then connect, then call the DAL.
''' </summary>
Public Class OM_CCLEXPREG

#Region "Varaible Used"

    ''' <summary>
    ''' Supplies the connection string that FnAssgnEvToStr stores in strconn for the connection
    ''' calls.
    ''' </summary>
    Dim objBbkConfig As New CBS_Config
    Dim objBL As New BL_CCLEXPREG
    Dim objdraft As New DAL_Draft
    ''' <summary>
    ''' Record-level database calls: insert, modify, view, approve, reject, delete and the "may it
    ''' be modified" checks, all keyed by strUnqID.
    ''' </summary>
    Dim objDAL As New DAL_CCLEXPREG
    Dim ObjWELNONO As New clsWELNONO
    ''' <summary>
    ''' objTDll does most DataSet-to-XML and XML-to-DataSet conversion and reads message text by
    ''' resource ID and language.
    ''' </summary>
    Dim objTDll As New StrManip
    Dim objTheDll As New StrManip
    Dim objWELNONOGEN As New clsWELNONOGEN
    ''' <summary>
    ''' Parses request XML into ColnEntVar plus a DataSet, builds the response XML, and appends
    ''' coded messages to strerrmsg.
    ''' </summary>
    Dim objXMLMsg As New FRW.TTXMLMessage.clsXMLMessage
    ''' <summary>
    ''' Owns the connection and transaction for each strUnqID key. Create, commit, roll back and
    ''' close must all use the same key, or they act on a different or missing connection.
    ''' </summary>
    Dim objtxn As New Global.TTDataAccess.FRW.TTDataAccess.DAComCon
#End Region

#Region "Declaration of variables"
    Private objsys As New DAL_WELNONO.clsWELNONO
    Private strUsrID As String
    Private strLogDtTime As String
    ''' <summary>
    ''' Sequence source used by FnSeqNoGen, FnSetAutoNum and FnGetAutoNum.
    ''' </summary>
    Private objseq As New FRW.TTSeqCreator.DAComCon_SeqCreator
    ''' <summary>
    ''' objuna and objUnAuth are two separate TTUnAuthorized instances. Both are used for fetching,
    ''' inserting and deleting pending (un-authorised) copies of a record.
    ''' </summary>
    Private objuna As New FRW.TTUnAuthorized.TTUnAuthorized
    Private objBSGen As New WELNONOGEN.clsWELNONOGEN
    Private objadd As New DAL_INTACCTS.DAL_CCLEXPREG
    Private objUnAuth As New FRW.TTUnAuthorized.TTUnAuthorized
    Private objTTDepr As New TTDeveloper.StrManip
    Private objBSyGen As New WELNONOGEN.clsWELNONOGEN
    Private objBConfg As New CBS_Config
    ''' <summary>
    ''' Event values taken from the request XML. FnRtnEntColValue looks values up by key, so every
    ''' entry point must parse before it reads any field derived from this collection.
    ''' </summary>
    Private ColnEntVar() As Collection
    Private _ParentMnuId As String
    ''' <summary>
    ''' Schema passed to every FuncGetXMLString call. It is set through the ScrXmlSchema property
    ''' and must be set before any entry point runs.
    ''' </summary>
    Private _ScrXmlSchema As String
    Private _ParentXML As String
    Private strScrChangXML As String
    ''' <summary>
    ''' Caption XML that FnReadCaption uses to put a field's screen label into validation messages.
    ''' </summary>
    Private _ScrXmlCaption As String
    Private _ParentScrId As String
    Private strCrtdBy As String
    Private StrMnuId As String
    Private strerrmsg1 As String
    Private SelectedItems As String
    Private StrChrgId As String
    Private strapprove As String
    Private strPKID As String
    Private StrBrId As String
    Private strSlNo As String
    Private strchecksum As String
    Private StrCommitFld As String
    Private stradd As String
    Private strCrtdDtTime As String
    Private strerrmsg As String
    Private strlang As String
    Private strTblName As String
    Private strOPRTN As String
    ''' <summary>
    ''' Connection and transaction key. FnAssgnEvToStr and FnDeleteFrmDB build it from user, menu
    ''' and date-time values.
    ''' </summary>
    Private strUnqID As String
    Private strScrMnVal As String
    Private strMsgID As String
    Private StrFldNm As String
    Private StrtblNm As String
    Private mode As String
    Private strconn As String
    Private strPrdId As String
    Private StrDispFld As String
    Private strSellerCode As String
    Private StrMsgParam As String
    Private strscreenxml As String
    Private StrOprBrId As String
    Private strtxnflag As String
    Private strScrID As String
    ''' <summary>
    ''' tranmode1 and tranmode2 receive the results of the create-connection and begin-transaction
    ''' calls. Neither result is tested before work continues.
    ''' </summary>
    Private tranmode1 As Boolean
    Private tranmode2 As Boolean
    Private XMLSchema As String
    ''' <summary>
    ''' With As New, each name in the list gets its own new DataSet instance, not a shared one.
    ''' </summary>
    Private dsRtn, dsBy, ds, DsSel, dss, dsdraft, dsChrgTmp, dsnew, DsObj As New DataSet
    Private dsAddRef, dsAdd, dsDesc As New DataSet
    Private dssnew, dssupd As New DataSet
    Private dsreturn As New DataSet
    Private DRW, dradd As DataRow
    ''' <summary>
    ''' Each array declared with (2) has slots 0 to 2. Only slots 0 (status) and 1 (XML or message)
    ''' carry meaning in the returned results.
    ''' </summary>
    Private StrRet(2), StrUnRet(2) As String
    Private StrAddRet(2) As String
    Private StrRetLcl(2), strChargeID(2), Ret(2), RetDesc(2) As String
    Private strLclRet(2) As String
    Private strAppRet(2) As String
    Private StrSelChkLstItems() As String
    ''' <summary>
    ''' inti is shared. FnCallFrmUIEvent uses it as a loop counter, and FnAssignToDS uses it as the
    ''' row index for columns that already exist, so the last value left here decides which row
    ''' FnAssignToDS writes.
    ''' </summary>
    Private inti, IntVald As Integer
    Private strScrMVal As String
    Private stropbrid As String
    Private strScripCode As String
    Private strScripName As String

#End Region

#Region "FnInitPage"

#Region "Initializes the Maker Page"
    ''' <summary>
    ''' Prepares a new maker page without touching the database. It parses the request and stamps
    ''' the operator branch into the control table. It always returns status "-1" with the response
    ''' XML.
    ''' </summary>
    Public Function FnInitPage(ByVal strXml As String, Optional ByVal AllowOverride As Boolean = False) As String()
        Try
            Dim dsDtl As New DataSet
            Dim strRet(2) As String
            ' The detail DataSet is named before parsing. FnAssgnEvToStr fills it and also sets
            ' the event fields, including strUnqID and strconn.
            dsDtl.DataSetName = "DETAIL"
            FnAssgnEvToStr(strXml, ColnEntVar, dsDtl)
            objXMLMsg.FuncGetXMLString(strXml, ColnEntVar, dsRtn, strerrmsg, _ScrXmlSchema)
            ' Needs a TBLCONTROL table with at least one row and an OprBrID column in the parsed
            ' schema. Without them this assignment throws, and the exception is rethrown to the
            ' caller.
            dsRtn.Tables("TBLCONTROL").Rows(0)("OprBrID") = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evBrId")
            strRet(0) = "-1"
            strRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg)
            Return strRet
        Catch ex As Exception
            Throw
        End Try
    End Function


#End Region
#End Region

#Region " Declaration of Properties "
    Public Property ParentScrId() As String
        Get
            Return _ParentScrId
        End Get
        Set(ByVal value As String)
            _ParentScrId = value
        End Set
    End Property
    ''' <summary>
    ''' FnSetToDB overwrites this property with the evScrId event value. Any value set from outside
    ''' is therefore lost once a save runs.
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

    ''' <summary>
    ''' Parses the request into the ColnEntVar field and the DataSet passed as dsData, then copies
    ''' the event values most methods need into fields. Every public method except FnDeleteFrmDB
    ''' calls this first, because the connection key and connection string are only valid after it
    ''' runs.
    ''' </summary>
    Private Function FnAssgnEvToStr(ByVal strXML As String, ByRef Coln() As Collection, ByRef dsData As DataSet)
        Try
            '"----------------Converts xml string to dataset -----------------"
            objXMLMsg.FuncGetXMLString(strXML, ColnEntVar, dsData, strerrmsg, _ScrXmlSchema)

            ' The connection string is re-read on every parse, so each request connects with the
            ' current configuration.
            strconn = objBbkConfig.GetCnStr

            StrMnuId = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evMnuId")
            strCrtdBy = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evUsrId")
            strCrtdDtTime = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evDateTime")
            strlang = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evUsrBrwLang")
            strOPRTN = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evOprtnTag")
            StrOprBrId = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evBrId")
            strScrID = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evScrId")

            ' The key joins user, menu and date-time, then removes every space. For example, "U1"
            ' + "M2" + "10 30" gives "U1M21030". The same user, menu and time therefore always map
            ' to the same connection key.
            strUnqID = strCrtdBy + StrMnuId + strCrtdDtTime
            strUnqID = strUnqID.Replace(" ", "")
        Catch ex As Exception
            Throw
        End Try
    End Function

#Region "FnSetToDB"
    ''' <summary>
    ''' Saves or decides a record according to the operation tag. "NC"/"GC" insert, "MC" modifies,
    ''' "A" approves and "R" rejects. Each branch commits or rolls back itself and returns status
    ''' plus response XML. The Finally block then commits or rolls back again, according to
    ''' StrCommitFld, and closes the connection.
    ''' </summary>
    Public Function FnSetToDB(ByVal strXml As String, ByVal AllowOverride As String) As String()
        Try
            Dim dsChk, dsadddata, dsupd, dsTemp As New DataSet
            Dim strApprove As String
            ' strSlNo, strPKID and strCrtdBy declared here hide the class fields of the same
            ' names. Assignments to them in this method do not change those fields.
            Dim strSlNo As String
            Dim strPKID As String
            Dim strCrtdBy As String
            Dim dsSysrunDt As String
            Dim DsstrXml As String
            Dim strmodtxn As String
            Dim StrmainXMl As String
            Dim StrNewXml As String
            Dim strchk As String
            Dim strGETXML As String
            Dim objReturn(2) As String

            StrCommitFld = "-1"

            ' The request is parsed twice: into ds, together with the event fields and strUnqID,
            ' and then into dsRtn, which every branch works on and serialises back.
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

            ' The first parsed table must have a row 0 with an SI_No column. strScrMnVal becomes
            ' the key under which pending copies are stored, fetched and deleted.
            strScrMnVal = dsRtn.Tables(0).Rows(0)("SI_No")
            strSlNo = dsRtn.Tables("CRT_tCClimitExpReg").Rows(0)("SI_No")
            strTblName = dsRtn.Tables(0).TableName
            StrDispFld = dsRtn.Tables("CRT_tCClimitExpReg").Rows(0)("SI_No")
            strPKID = dsRtn.Tables(0).Rows(0)("SI_No")
            ' The screen ID becomes ParentMnuId, so whenever evScrId is non-empty the parent-menu
            ' pending-record steps below run.
            ParentMnuId = objBSyGen.FnRtnEntColValue(ColnEntVar, "evScrId")
            dsSysrunDt = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBusnsDt")
            strCrtdBy = objBSyGen.FnRtnEntColValue(ColnEntVar, "evUsrId")

            ' One connection per strUnqID. Only the "NC"/"GC" branch opens an explicit transaction
            ' before its writes.
            tranmode1 = objtxn.FuncCreateConnection(strUnqID, strconn)
            ' Insert path. The screen data is serialised once and used both as the pending copy
            ' and as the DAL insert payload. The pending copy under the parent menu is inserted
            ' only if fetching it returns "0".
            If strOPRTN = "NC" Or strOPRTN = "GC" Then
                tranmode2 = objtxn.FuncBeginTransaction(strUnqID, Global.TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.TranAllowRandomAccess)

                DsstrXml = objTDll.FnDSToXML(dsRtn)
                If ParentMnuId <> "" Then
                    Ret = objuna.FnFetchFrmUnAuth(strUnqID, ParentMnuId, strScrMnVal, StrOprBrId)
                    If Ret(0) = "0" Then
                        Ret = objuna.FnInsertUnAuth(strUnqID, ParentMnuId, strScrMnVal, StrOprBrId, StrDispFld, strCrtdBy, dsSysrunDt, DsstrXml)
                    End If
                End If
                strApprove = "Y"
                ' The DAL insert receives the same XML just stored as the pending copy, under the
                ' same connection key, so both run inside the transaction begun above.
                strLclRet = objDAL.FunCRT_sInsCClimitExpReg(DsstrXml, strUnqID)
                If strLclRet(0) >= "-1" Then
                    StrRet(0) = "-1"
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P006", "Process", objTDll.FNReadResource("P006", strlang, "MSG"))
                    objtxn.FuncCommitTransaction(strUnqID)
                Else
                    StrRet(0) = "0"
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "E001", "Error", objTDll.FNReadResource("E001", strlang, "MSG"))
                    objtxn.FuncRollbackTransaction(strUnqID)
                End If


                StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg)
                Return StrRet
            ElseIf strOPRTN = "MC" Then
                strmodtxn = objTDll.FnDSToXML(dsRtn)
                StrNewXml = objTDll.FnDSToXML(dsRtn)
                If ParentMnuId <> "" Then
                    strLclRet = objuna.FnDelUnAuthRecs(strUnqID, StrMnuId, strScrMnVal, strlang)
                    strLclRet = objUnAuth.FnFetchFrmUnAuth(strUnqID, ParentMnuId, strScrMnVal, StrOprBrId)
                    If strLclRet(0) = "0" Then
                        strLclRet = objUnAuth.FnInsertUnAuth(strUnqID, ParentMnuId, strScrMnVal, StrOprBrId, strPKID, strUsrID, dsSysrunDt, strmodtxn)
                        If strLclRet(0) = "-1" Then
                            strLclRet = objUnAuth.FnInsertUnAuth(strUnqID, StrMnuId, strScrMnVal, StrOprBrId, strPKID, strUsrID, dsSysrunDt, strmodtxn)
                            If strLclRet(0) <> "-1" Then
                                strchk = "0"
                            End If
                        Else
                            strchk = "0"
                        End If
                    Else
                        strLclRet = objUnAuth.FnInsertUnAuth(strUnqID, StrMnuId, strScrMnVal, StrOprBrId, strPKID, strUsrID, dsSysrunDt, strmodtxn)
                        If strLclRet(0) <> "-1" Then
                            strchk = "0"
                        End If
                    End If
                Else
                    strLclRet = objUnAuth.FnInsertUnAuth(strUnqID, StrMnuId, strScrMnVal, StrOprBrId, strPKID, strUsrID, dsSysrunDt, strmodtxn)
                    If strLclRet(0) <> "-1" Then
                        strchk = "0"
                    End If
                End If

                ' For this DAL modify call, "-1" is handled as the failure result (E001 and
                ' rollback), and any other value as success (P001 and commit).
                strLclRet = objDAL.FuncCRT_smodCClimitExpReg(StrNewXml, strUnqID)
                If strLclRet(0) = "-1" Then
                    StrRet(0) = "0"
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "E001", "Error", objTDll.FNReadResource("E001", strlang, "MSG"))
                    objtxn.FuncRollbackTransaction(strUnqID)
                Else
                    StrRet(0) = "-1"
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P001", "Process", objTDll.FNReadResource("P001", strlang, "MSG"))
                    objtxn.FuncCommitTransaction(strUnqID)
                End If
                StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg)
                Return StrRet

            ElseIf strOPRTN = "A" Then
                strGETXML = objTDll.FnDSToXML(dsRtn)

                Dim ObjApprove As New FRW.TTUnAuthorized.TTUnAuthorized
                Dim DSApprov As New DataSet
                Dim ObjString As New FRW.TTDeveloper.StrManip
                Dim strerror As String
                Dim strAppVal() As String

                strAppVal = ObjApprove.FnApprove(strUnqID, StrMnuId, strScrMnVal, StrOprBrId, strUsrID, dsSysrunDt)
                ' On approval the DAL call gets the current screen XML. "-1" again means failure
                ' here. On success the pending records for this menu and key are deleted before
                ' the commit, so the record no longer appears as awaiting approval.
                If strAppVal(0) = "1" Then
                    strLclRet = objDAL.ApproveCCExpiry(strUnqID, strScrMnVal, strGETXML)
                    If strLclRet(0) = "-1" Then
                        StrRet(0) = "0"
                        strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "E001", "Error", objTDll.FNReadResource("E001", strlang, "MSG"))
                        objtxn.FuncRollbackTransaction(strUnqID)
                    Else
                        strLclRet = ObjApprove.FnDelUnAuthRecs(strUnqID, StrMnuId, strScrMnVal, strlang)
                        StrRet(0) = "-1"
                        strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P003", "Process", objTDll.FNReadResource("P003", strlang, "MSG"))
                        objtxn.FuncCommitTransaction(strUnqID)
                    End If

                ElseIf strAppVal(0) = "2" Then
                    strerror = "P014"

                ElseIf strAppVal(0) = "3" Then
                    strerror = "P007"
                ElseIf strAppVal(0) = "4" Then
                    strerror = "V040"
                ElseIf strAppVal(0) = "5" Then
                    strerror = "P008"
                End If
                ' strerror starts as Nothing, and VB string comparison treats Nothing as equal to
                ' "", so after code "1" this block is skipped. For code "3", strerror is "P007",
                ' the status becomes "0", and that message is appended.
                If strerror <> "" Then
                    StrRet(0) = "0"
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, strerror, "Process", ObjString.FNReadResource(strerror, strlang, "MSG"))
                End If
                StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg)
                Return StrRet
            ElseIf strOPRTN = "R" Then
                StrmainXMl = objTDll.FnDSToXML(dsRtn)
                strLclRet = objDAL.FnRejectCCExpiry(strUnqID, strScrMnVal, StrmainXMl)
                If strLclRet(0) = "-1" Then
                    StrRet(0) = "0"
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "E001", "Error", objTDll.FNReadResource("E001", strlang, "MSG"))
                    objtxn.FuncRollbackTransaction(strUnqID)
                Else
                    strLclRet = objuna.FnDelUnAuthRecs(strUnqID, StrMnuId, strScrMnVal, strlang)
                    StrRet(0) = "-1"
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P004", "Process", objTDll.FNReadResource("P004", strlang, "MSG"))
                    objtxn.FuncCommitTransaction(strUnqID)
                End If
                StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg)
                Return StrRet

            Else
                ' For any other tag, nothing is written to the database and the shared strLclRet
                ' array is returned with only element 1 refreshed.
                strLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg)
                Return strLclRet
            End If

        Catch ex As Exception
            ' Marks the failure, so the Finally block rolls back instead of committing before the
            ' exception reaches the caller.
            StrCommitFld = "0"
            Throw

        Finally
            ' StrCommitFld is set to "-1" at the top of FnSetToDB and to "0" only by an exception.
            ' This Finally therefore takes the commit path, after the branch above has already
            ' committed or rolled back, or the rollback path after an exception, and then closes
            ' the connection keyed by strUnqID.
            If StrCommitFld = "-1" Then
                objtxn.FuncCommitTransaction(strUnqID)
            Else
                objtxn.FuncRollbackTransaction(strUnqID)
            End If
            objtxn.FuncCloseConnection(strUnqID)
        End Try
    End Function
#End Region

#Region "Fn Check Child present in Un AUth Table or AUth Table"
    ''' <summary>
    ''' Reads branch, product and account ID from row 0 of CUS_tCusMst and CUS_tShrAcctMst, so both
    ''' tables must be present with a row. When the status passed in is "0", its message becomes the
    ''' current error text.
    ''' </summary>
    Public Function FnChkChildApproval(ByVal strUnqID As String, ByVal ds As DataSet, ByRef strLclRet() As String) As String()
        Try
            Dim dsError As DataSet
            Dim intj As Integer
            Dim strRefPK, strdsSysrunDt As String
            Dim strRet(2), strerror As String
            strdsSysrunDt = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evBusnsDt")
            StrBrId = ds.Tables("CUS_tCusMst").Rows(0)("BrID")
            strPrdId = ds.Tables("CUS_tShrAcctMst").Rows(0)("PrdID")
            strRefPK = ds.Tables("CUS_tShrAcctMst").Rows(0)("AcctID")
            If strLclRet(0) = "0" Then
                strerrmsg = strLclRet(1)
            End If
            dsError = New DataSet

            ' Each row of the returned error table adds one message. The resource text for ERRORNO
            ' has its placeholder filled from VALUE, and the result is appended under that error
            ' number. strLclRet is ByRef, so the caller sees the updated status and text.
            If strRet(0) = "0" Then
                dsError = objTDll.FnXMLToDS(strRet(1))
                For intj = 0 To dsError.Tables(0).Rows.Count - 1
                    strLclRet(0) = strRet(0)
                    strerrmsg1 = objTDll.FNReadResource(dsError.Tables(0).Rows(intj)("ERRORNO"), strlang, "MSG")
                    strerror = FRW.TTXMLMessage.clsXMLMessage.FnAssgnMsgParam(dsError.Tables(0).Rows(intj)("VALUE"), strerrmsg1)
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, dsError.Tables(0).Rows(intj)("ERRORNO"), "ERROR", strerror)
                    strLclRet(1) = strerrmsg
                Next
            End If
        Catch ex As Exception
            Throw
        End Try
    End Function
#End Region

#Region "FnFetchFrmDB"
    ''' <summary>
    ''' Loads data for the screen according to the operation tag. "M" fetches for modification, "N"
    ''' assigns a new SI_No, "U" reloads the pending copy and "V" fetches for viewing. Only a
    ''' connection is opened, with no transaction, and the Finally block closes it on every return.
    ''' </summary>
    Public Function FnFetchFrmDB(ByVal strXml As String, ByVal AllowOverride As Boolean) As String()
        Try
            Dim strRet(2) As String
            Dim strSlNo As String
            Dim stradd As String
            FnAssgnEvToStr(strXml, ColnEntVar, ds)

            objXMLMsg.FuncGetXMLString(strXml, ColnEntVar, dsRtn, strerrmsg, _ScrXmlSchema)

            ' Row 0 of the parsed screen data must carry SI_No. strSlNo is the key passed to the
            ' DAL checks and fetch.
            strScrMnVal = dsRtn.Tables(0).Rows(0)("SI_No")
            strSlNo = dsRtn.Tables("CRT_tCClimitExpReg").Rows(0)("SI_No")
            strTblName = dsRtn.Tables(0).TableName
            StrDispFld = dsRtn.Tables("CRT_tCClimitExpReg").Rows(0)("SI_No")

            tranmode1 = objtxn.FuncCreateConnection(strUnqID, strconn)


            ' "M" first asks whether the record may be modified. Only a "-1" answer leads to the
            ' fetch. Any other answer returns V194 with status "0".
            If strOPRTN = "M" Then
                objBL.ScrXmlSchema = _ScrXmlSchema
                stradd = objDAL.FnWhetherForModifyCCExpiry(strUnqID, strSlNo)
                If stradd = "-1" Then

                    ' AllowOverride is passed to the DAL fetch unchanged. A "-1" result carries
                    ' the record XML in element 1.
                    strLclRet = objDAL.FuncCRT_sModViewCClimitExpReg(strUnqID, strSlNo, AllowOverride)
                    If strLclRet(0) = "-1" Then
                        Dim ds As New DataSet
                        Dim dradd As DataRow
                        dsAdd = New DataSet
                        dsAdd = objTDll.FnXMLToDS(strLclRet(1))
                        dradd = dsRtn.Tables("TBLCONTROL").Rows(0)
                        ' Copies the 11 stored columns from row 0 of the fetched "table" into the
                        ' screen row. The fetch result must contain a row with each of these
                        ' columns.
                        dsRtn.Tables("CRT_tCClimitExpReg").Rows(0)("SI_No") = dsAdd.Tables("table").Rows(0)("SI_No")
                        dsRtn.Tables("CRT_tCClimitExpReg").Rows(0)("MonthName") = dsAdd.Tables("table").Rows(0)("MonthName")
                        dsRtn.Tables("CRT_tCClimitExpReg").Rows(0)("LANo") = dsAdd.Tables("table").Rows(0)("LANo")
                        dsRtn.Tables("CRT_tCClimitExpReg").Rows(0)("Name_Of_Branch") = dsAdd.Tables("table").Rows(0)("Name_Of_Branch")
                        dsRtn.Tables("CRT_tCClimitExpReg").Rows(0)("Product_Name") = dsAdd.Tables("table").Rows(0)("Product_Name")
                        dsRtn.Tables("CRT_tCClimitExpReg").Rows(0)("AccNo") = dsAdd.Tables("table").Rows(0)("AccNo")
                        dsRtn.Tables("CRT_tCClimitExpReg").Rows(0)("Name_Of_The_Borrower") = dsAdd.Tables("table").Rows(0)("Name_Of_The_Borrower")
                        dsRtn.Tables("CRT_tCClimitExpReg").Rows(0)("Limit_Sanctioned") = dsAdd.Tables("table").Rows(0)("Limit_Sanctioned")
                        dsRtn.Tables("CRT_tCClimitExpReg").Rows(0)("Valid_Limit") = dsAdd.Tables("table").Rows(0)("Valid_Limit")
                        dsRtn.Tables("CRT_tCClimitExpReg").Rows(0)("Due_Dat_Limit") = dsAdd.Tables("table").Rows(0)("Due_Dat_Limit")
                        dsRtn.Tables("CRT_tCClimitExpReg").Rows(0)("Remarks") = dsAdd.Tables("table").Rows(0)("Remarks")
                        strRet(0) = "-1"
                        dradd = Nothing
                    End If
                    ' A fetch result of "0" returns status "1" (not "0") with V017. Any other
                    ' result returns "-1". Either way the response XML holds the screen data as it
                    ' stands after the copy.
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

                Else

                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "V194", "VALIDATION", objTTDepr.FNReadResource("V194", strlang, "MSG"))
                    strRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg)
                    strRet(0) = "0"
                    Return strRet
                End If
            ElseIf strOPRTN = "N" Then
                objBL.ScrXmlSchema = _ScrXmlSchema
                dsRtn.Tables("CRT_tCClimitExpReg").Rows(0)("SI_No") = FnGetAutoNum(strUnqID, "SINOCLER")
                strRet(0) = "-1"
            ElseIf strOPRTN = "U" Then

                Dim strpk As String
                strpk = dsRtn.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID")

                Dim streachfetchun() As String
                streachfetchun = objUnAuth.FnGETUnAuth(strUnqID, strpk)
                If streachfetchun(0) = "-1" Then
                    ' The fetch result is parsed twice. The outer XML yields a table whose first
                    ' cell holds the saved screen XML, such as the copy FnSetToDB stores, and
                    ' parsing that cell replaces dsRtn completely.
                    dsRtn = objTTDepr.FnXMLToDS(streachfetchun(1))
                    dsRtn = objTTDepr.FnXMLToDS(dsRtn.Tables(0).Rows(0)(0))
                    strRet(0) = "-1"
                Else
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "V017", "PROCESS", objTTDepr.FNReadResource("V017", strlang, "MSG"))
                    strRet(0) = "0"
                End If


            ElseIf strOPRTN = "V" Then


                Dim DsFET As New DataSet
                Dim dsChkFET As New DataSet
                Dim dsFetchval As New DataSet
                Dim dsAllfetchval As New DataSet
                Dim strdesc As String
                Dim dsdesc As New DataSet
                strdesc = objDAL.FnIDCheckCCExpiry(strUnqID, strSlNo)
                If strdesc = "0" Then
                    strLclRet(0) = "0"
                End If
                If strdesc = "-1" Then
                    strRet = objDAL.FuncCRT_sModViewCClimitExpReg(strUnqID, strSlNo, AllowOverride)

                    If strRet(0) = "-1" Then
                        Dim dsError As New DataSet
                        Dim dsFetch As New DataSet
                        dsdesc = objTDll.FnXMLToDS(strRet(1))

                        dsFetchval = New DataSet
                        dsFetchval = objTDll.FnXMLToDS(strRet(1))

                        ' DataTableCollection looks tables up by name without regard to case when
                        ' only one table matches. So the check on "Table" and the reads from
                        ' "table" refer to the same result table.
                        If dsdesc.Tables.Contains("Table") Then
                            If dsdesc.Tables("Table").Rows.Count > 0 Then

                                dsRtn.Tables("CRT_tCClimitExpReg").Rows(0)("SI_No") = dsFetchval.Tables("table").Rows(0)("SI_No")
                                dsRtn.Tables("CRT_tCClimitExpReg").Rows(0)("MonthName") = dsFetchval.Tables("table").Rows(0)("MonthName")
                                dsRtn.Tables("CRT_tCClimitExpReg").Rows(0)("LANo") = dsFetchval.Tables("table").Rows(0)("LANo")
                                dsRtn.Tables("CRT_tCClimitExpReg").Rows(0)("Name_Of_Branch") = dsFetchval.Tables("table").Rows(0)("Name_Of_Branch")
                                dsRtn.Tables("CRT_tCClimitExpReg").Rows(0)("Product_Name") = dsFetchval.Tables("table").Rows(0)("Product_Name")
                                dsRtn.Tables("CRT_tCClimitExpReg").Rows(0)("AccNo") = dsFetchval.Tables("table").Rows(0)("AccNo")
                                dsRtn.Tables("CRT_tCClimitExpReg").Rows(0)("Name_Of_The_Borrower") = dsFetchval.Tables("table").Rows(0)("Name_Of_The_Borrower")
                                dsRtn.Tables("CRT_tCClimitExpReg").Rows(0)("Limit_Sanctioned") = dsFetchval.Tables("table").Rows(0)("Limit_Sanctioned")
                                dsRtn.Tables("CRT_tCClimitExpReg").Rows(0)("Valid_Limit") = dsFetchval.Tables("table").Rows(0)("Valid_Limit")
                                dsRtn.Tables("CRT_tCClimitExpReg").Rows(0)("Due_Dat_Limit") = dsFetchval.Tables("table").Rows(0)("Due_Dat_Limit")
                                dsRtn.Tables("CRT_tCClimitExpReg").Rows(0)("Remarks") = dsFetchval.Tables("table").Rows(0)("Remarks")
                                strRet(0) = "-1"

                                If StrRetLcl(0) = "-1" Then
                                    dsRtn = objTDll.FnXMLToDS(StrRetLcl(1))
                                End If
                                strRet(0) = "-1"


                            End If


                        End If
                    End If



                Else
                    strRet(0) = "0"
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P019", "PROCESS", objTDll.FNReadResource("P019", strlang, "MSG"))
                End If
            End If
            ' Every branch except "M" ends here. For a tag other than M, N, U or V, no branch runs
            ' and status element 0 is left as Nothing.
            strRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg)
            Return strRet
        Catch Exp As Exception
            Throw

        Finally
            objtxn.FuncCloseConnection(strUnqID)
        End Try

    End Function
#End Region
#Region "FnDeleteFrmDB"
    ''' <summary>
    ''' Deletes the entry whose SI_No is in row 0 of the first table, then clears its un-authorised
    ''' records. Element 0 is "-1" when it is deleted and "0" when not.
    ''' </summary>
    Public Function FnDeleteFrmDB(ByVal strXml As String, Optional ByVal AllowOverride As Boolean = False) As String()


        Try
            Dim strRet(2) As String
            Dim strLogDt As String
            Dim StrDispFld As String
            Dim strTblName As String
            Dim strMsgID As String

            ' Unlike the other entry points, this one parses and reads the event values directly
            ' instead of calling FnAssgnEvToStr. It builds its own connection key and connection
            ' string below.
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

            ' Here the spaces are not removed. "U1" + "M2" + "10 30" gives "U1M210 30", whereas
            ' FnAssgnEvToStr would build "U1M21030" for the same input.
            strUnqID = strUsrID + StrMnuId + strLogDtTime

            strconn = objBConfg.GetCnStr
            objtxn.FuncCreateConnection(strUnqID, strconn)
            strTblName = "INT_tAcctMst"
            StrDispFld = dsRtn.Tables(0).Rows(0)("SI_No")
            strSlNo = dsRtn.Tables(0).Rows(0)("SI_No")


            ' The DAL delete returns "-1" on failure, which rolls back with E001. Any other result
            ' deletes the pending records for this SI_No under the current menu and commits with
            ' P002.
            strLclRet = objDAL.FnDeleteCCExpiry(strUnqID, strSlNo, strMsgID)
            If strLclRet(0) = "-1" Then
                strRet(0) = "0"
                strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "E001", "Error", objTDll.FNReadResource("E001", strlang, "MSG"))
                objtxn.FuncRollbackTransaction(strUnqID)
            Else
                strLclRet = objuna.FnDelUnAuthRecs(strUnqID, StrMnuId, StrDispFld, strlang)

                strRet(0) = "-1"
                strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P002", "Process", objTDll.FNReadResource("P002", strlang, "MSG"))
                objtxn.FuncCommitTransaction(strUnqID)
            End If

            strRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg)
            Return strRet

        Catch Exp As Exception
            Throw

        Finally
            objtxn.FuncCloseConnection(strUnqID)
        End Try
    End Function

#End Region

#Region "AssignDescription Flds"
    ''' <summary>
    ''' When strRtnLcl(0) is "-1", copies BrName and SellerCode from the first row of the XML in
    ''' strRtnLcl(1) into the DBrID and DSellerCode description columns.
    ''' </summary>
    Private Function FnAssignDescrFlds(ByVal ds As DataSet)
        Try
            Dim dsryDescrDet As New DataSet
            Dim strRtnLcl() As String

            If strRtnLcl(0) = "-1" Then
                dsryDescrDet = objTheDll.FnXMLToDS(strRtnLcl(1))


                ' The two description columns are always added together, so checking DBrID alone
                ' decides whether both exist.
                If ds.Tables("FAM_tMasterCreation").Columns.Contains("DBrID") = False Then
                    ds.Tables("FAM_tMasterCreation").Columns.Add("DBrID")
                    ds.Tables("FAM_tMasterCreation").Columns.Add("DSellerCode")

                End If
                ds.Tables("LON_tInstEnt").Rows(0)("DBrID") = dsryDescrDet.Tables(0).Rows(0)("BrName")
                ds.Tables("LON_tInstEnt").Rows(0)("DSellerCode") = dsryDescrDet.Tables(0).Rows(0)("SellerCode")


            End If



        Catch ex As Exception
            Throw

        End Try
    End Function


#End Region

#Region "Function to retrieve the List Items"
    ''' <summary>
    ''' Returns list items for a drop-down as XML. Parameter names go in Coln1 and values in Coln2,
    ''' and they are passed as values first, then names. Only the "LCharge" purpose adds a
    ''' parameter; any other purpose sends empty collections.
    ''' </summary>
    Public Function FnRtnListItem(ByVal strPurpose As String, ByVal strxml As String) As String
        Dim dscoll As New DataSet
        Try
            Dim Coln1 As New Collection
            Dim Coln2 As New Collection
            FnAssgnEvToStr(strxml, ColnEntVar, ds)
            objtxn.FuncCreateConnection(strUnqID, strconn)
            If strPurpose = "LCharge" Then

                ' The product ID becomes "Manual" when the row's PrdID is DBNull or the table has
                ' no rows. If the table lacks a PrdID column, strPrdId keeps whatever value the
                ' field already held and is still sent as @P_PrdID.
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

                Coln1.Add("@P_PrdID")
                Coln2.Add(strPrdId)


            End If
            ' The component is initialised before every list request. The result is kept in the
            ' DsObj field and serialised as the return value.
            ObjWELNONO.FuncInitComp()
            DsObj = ObjWELNONO.FnRtnListItem(strUnqID, strPurpose, Coln2, Coln1)
            Return objTDll.FnDSToXML(DsObj)
        Catch ex As Exception
            Throw
        Finally
            objtxn.FuncCloseConnection(strUnqID)
        End Try
    End Function
#End Region

#Region " Common function which calls the corresponding function in the UI based on the xml event"

    ''' <summary>
    ''' Handles a change event from one screen control, named by ctrlname. It sets field states
    ''' through FntaskMember and Fntask and returns the shared strLclRet array with status and
    ''' response XML. The connection is closed in Finally.
    ''' </summary>
    Public Function FnCallFrmUIEvent(ByVal xmlstr As String, ByVal ctrlname As String, ByVal Eventname As String, Optional ByVal AllowOverride As Boolean = False)
        Try
            Dim strarray(2) As String
            Dim strerrval As String
            ' The status starts as "-1". The control branches below set it to "0" when they add a
            ' V002 validation message.
            strLclRet(0) = "-1"

            FnAssgnEvToStr(xmlstr, ColnEntVar, ds)

            objXMLMsg.FuncGetXMLString(xmlstr, ColnEntVar, dsRtn, strerrmsg, _ScrXmlSchema)

            ' Row 0 of CUS_tCusMst must carry BrID and ConstCode, and row 0 of CUS_tShrAcctMst
            ' must carry PrdID. Otherwise the handler throws before any branch runs.
            StrBrId = dsRtn.Tables("CUS_tCusMst").Rows(0)("BrID")
            strPrdId = dsRtn.Tables("CUS_tShrAcctMst").Rows(0)("PrdID")

            Dim sConstCode = dsRtn.Tables("CUS_tCusMst").Rows(0)("ConstCode")
            Dim strserviceDesc As DataSet
            tranmode1 = objtxn.FuncCreateConnection(strUnqID, strconn)

            If sConstCode <> "" And ctrlname = "TXTConstCode" Then
                If strLclRet(0) = "-1" Then
                    Dim strConstType As String
                    strserviceDesc = objTDll.FnXMLToDS(strLclRet(1))
                    ' A constitution type of "Individual" maps to "I", and any other type maps to
                    ' "O". Fntask takes this code to choose which personal-detail controls to
                    ' show.
                    If strserviceDesc.Tables(0).Rows(0)("ConstType") = "Individual" Then
                        strConstType = "I"
                    Else
                        strConstType = "O"
                    End If
                    ' The constitution type is kept in TBLCONTROL.ConstypeHdn. A later TXTPrdID
                    ' event reads it back to derive "I" or "O" without fetching it again.
                    dsRtn.Tables("TBLCONTROL").Rows(0)("ConstypeHdn") = strserviceDesc.Tables(0).Rows(0)("ConstType") '4.01.405.1
                    ' FntaskMember must run before Fntask because it removes and recreates
                    ' TBLOMTASK, which would discard rows Fntask had already added. A customer
                    ' type other than "Member" or "Non Member" skips the rebuild, so Fntask then
                    ' appends to the existing task table.
                    If dsRtn.Tables("CUS_tCusMst").Rows(0)("CustomerType") = "Member" Then
                        FntaskMember(dsRtn, "Mem")
                    ElseIf dsRtn.Tables("CUS_tCusMst").Rows(0)("CustomerType") = "Non Member" Then
                        FntaskMember(dsRtn, "NonMem")
                    End If
                    Fntask(dsRtn, "", strConstType)
                Else
                    ' Builds a V002 validation message: the caption of CUS_tCusMst.ConstCode is
                    ' read from the caption XML and substituted into the V002 resource text.
                    strtblnm = "CUS_tCusMst"
                    strFldNm = "ConstCode"
                    strMsgParam = FRW.TTXMLMessage.clsXMLMessage.FnReadCaption(_ScrXmlCaption, strtblnm, strFldNm)
                    strerrmsg1 = objTDll.FNReadResource("V002", strlang, "MSG")
                    strerrval = FRW.TTXMLMessage.clsXMLMessage.FnAssgnMsgParam(strMsgParam, strerrmsg1)
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "V002", "VALIDATION", strerrval)
                    strLclRet(1) = strerrmsg
                    strLclRet(0) = "0"


                End If
            End If
            ' A customer-type change always applies the "I" (individual) layout for the
            ' personal-detail controls.
            If ctrlname = "CBOCustomerType" Then
                If dsRtn.Tables("CUS_tCusMst").Rows(0)("CustomerType") = "Member" Then
                    FntaskMember(dsRtn, "Mem")
                ElseIf dsRtn.Tables("CUS_tCusMst").Rows(0)("CustomerType") = "Non Member" Then
                    FntaskMember(dsRtn, "NonMem")
                End If
                Fntask(dsRtn, "", "I")
            End If
            If strPrdId <> "" And ctrlname = "TXTPrdID" Then
                If strLclRet(0) = "-1" Then


                    Dim strConstType As String
                    Dim RtnPrdDet As DataSet
                    RtnPrdDet = New DataSet
                    If RtnPrdDet.Tables.Count > 0 Then
                        dsRtn.Tables("CUS_tShrAcctMst").Rows(0)("WhetherRepatriate") = RtnPrdDet.Tables(0).Rows(0)("HasRepatriate")
                        dsRtn.Tables("TBLCONTROL").Rows(0)("ShrType") = RtnPrdDet.Tables(0).Rows(0)("PrdShrtDesc")

                        If dsRtn.Tables("TBLCONTROL").Rows(0)("ConstypeHdn") = "Individual" Then
                            strConstType = "I"
                        Else
                            strConstType = "O"
                        End If


                        If dsRtn.Tables("CUS_tCusMst").Rows(0)("CustomerType") = "Member" Then
                            FntaskMember(dsRtn, "Mem")
                        ElseIf dsRtn.Tables("CUS_tCusMst").Rows(0)("CustomerType") = "Non Member" Then
                            FntaskMember(dsRtn, "NonMem")
                        End If
                        Fntask(dsRtn, "", strConstType)

                    End If
                    ' Charge IDs are appended to the existing ChargeId value, separated by "|"
                    ' with no separator after the last. For rows "C1", "C2" and "C3", this adds
                    ' "C1|C2|C3".
                    If CDbl(strChargeID(0)) = -1 Then
                        dsChrgTmp = objTDll.FnXMLToDS(strChargeID(1))
                        For inti = 0 To dsChrgTmp.Tables(0).Rows.Count - 1
                            If (dsChrgTmp.Tables(0).Rows.Count - 1 = inti) Or (dsChrgTmp.Tables(0).Rows.Count = 1) Then
                                dsRtn.Tables("CUS_tAcctCharges").Rows(0)("ChargeId") += dsChrgTmp.Tables(0).Rows(inti)("ChargeID")
                            Else
                                dsRtn.Tables("CUS_tAcctCharges").Rows(0)("ChargeId") += dsChrgTmp.Tables(0).Rows(inti)("ChargeID") + "|"
                            End If
                        Next
                    End If
                    strLclRet(0) = "-1"
                Else
                    strtblnm = "CUS_tShrAcctMst"
                    strFldNm = "PrdID"
                    strMsgParam = FRW.TTXMLMessage.clsXMLMessage.FnReadCaption(_ScrXmlCaption, strtblnm, strFldNm)
                    strerrmsg1 = objTDll.FNReadResource("V002", strlang, "MSG")
                    strerrval = FRW.TTXMLMessage.clsXMLMessage.FnAssgnMsgParam(strMsgParam, strerrmsg1)
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "V002", "VALIDATION", strerrval)
                    strLclRet(1) = strerrmsg
                    strLclRet(0) = "0"
                End If
            End If
            ' Element 1 is replaced by the response XML here. The validation text stored in it
            ' above is already in strerrmsg, so it reaches the caller inside that XML.
            strLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg)
            Return strLclRet
        Catch ex As Exception
            Throw
        Finally
            objtxn.FuncCloseConnection(strUnqID)

        End Try
    End Function


#End Region

#Region "Task"
    ''' <summary>
    ''' Adds one TBLOMTASK row for each of 17 personal and dependent-detail controls. The flags are
    ''' passed in the order enable, visible, read-only, row-hide, clear. rows are added to the
    ''' caller's DataSet because DataSet is a reference type. No Return statement runs, so the
    ''' function result is Nothing.
    ''' </summary>
    Public Function Fntask(ByVal ds As DataSet, Optional strmode As String = "", Optional ByVal strCons As String = "I") As DataSet
        Try

            Dim blnSetPickListValue As Boolean = False

            '---------------------- Set all the Control to Disable Mode----------------------------'
            blnSetPickListValue = False

            ' "U" and "H" are both handled as "ReadOnly". strmode is ByVal, so this mapping only
            ' affects this call.
            If strmode = "U" Then
                strmode = "ReadOnly"
            End If

            If strmode = "H" Then
                strmode = "ReadOnly"
            End If

            ' "AM" additionally sets TXTConstCode and TXTPrdID to enabled, visible and read-only,
            ' before the rows for the 17 controls are added.
            If strmode = "AM" Then 'during account opening cust level part for existing customer
                FnTaskGroup(ds, "TXTConstCode", "y", "y", "y", "n", "n", , True)
                FnTaskGroup(ds, "TXTPrdID", "y", "y", "y", "n", "n", , True)
            End If
            'To control the access rights for maker and checker......
            If strmode <> "ReadOnly" Then
                ' Editable layouts: for "I", each control is enabled and visible; otherwise each
                ' is disabled with its row hidden. The read-only layouts below keep "I" controls
                ' visible and read-only, and hide the rest.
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
#End Region

    ''' <summary>
    ''' Rebuilds TBLOMTASK from scratch, then adds member-detail control states for "Mem" (shown) or
    ''' "NonMem" (hidden). Any other customer type leaves the new table with only its first blank
    ''' row.
    ''' </summary>
    Public Function FntaskMember(ByVal ds As DataSet, Optional strCusType As String = "", Optional ByVal strmode As String = "") As DataSet
        Try

            Dim blnSetPickListValue As Boolean = False
            Dim MyCCollection As DataColumnCollection
            Dim drwTBLTask As DataRow


            blnSetPickListValue = False

            ''''''''''''''''''Assign columns to the DT object
            ds.Tables.Remove("TBLOMTASK")
            ' One blank row is added before the columns. FnTaskGroup with IsNewDataRow True always
            ' appends after the last row, so this first row stays empty.
            ds.Tables.Add("TBLOMTASK")
            drwTBLTask = ds.Tables("TBLOMTASK").NewRow()
            ds.Tables("TBLOMTASK").Rows.Add(drwTBLTask)
            MyCCollection = ds.Tables("TBLOMTASK").Columns
            With MyCCollection
                .Add("CTLID", Type.GetType("System.String"))
                .Add("ENABLE", Type.GetType("System.String"))
                .Add("VISIBLE", Type.GetType("System.String"))
                .Add("READONLY", Type.GetType("System.String"))
                .Add("ROWHIDE", Type.GetType("System.String"))
                .Add("CLEARCTL", Type.GetType("System.String"))
                .Add("FOCUSTOCTRL", Type.GetType("System.String"))
            End With


            '---------------------- Set all the Control to Disable Mode----------------------------'
            Dim strValue As String
            strValue = ""

            If strCusType = "Mem" Then
                strValue = "ShowMemDet"



            ElseIf strCusType = "NonMem" Then

                strValue = "HideMemDet"
            Else
                strValue = ""
            End If

            ' strmode defaults to "", and the calls in FnCallFrmUIEvent pass only two arguments.
            ' The read-only member layout is used only when a caller passes "U", "H" or
            ' "ReadOnly".
            If strmode = "U" Then
                strmode = "ReadOnly"
            End If

            If strmode = "H" Then
                strmode = "ReadOnly"
            End If

            If strValue = "ShowMemDet" Then
                If strmode = "ReadOnly" Then
                    FnTaskGroup(ds, "TXTAltID", "n", "y", "n", "n", "n", , True)
                    FnTaskGroup(ds, "TXTPrdID", "n", "y", "n", "n", "n", , True)
                    FnTaskGroup(ds, "LBLAcctID", "n", "y", "y", "n", "n", , True)
                    FnTaskGroup(ds, "CBOWhetherRepatriate", "n", "y", "y", "n", "n", , True)
                    FnTaskGroup(ds, "CBOAcctCyID", "n", "y", "n", "n", "n", , True)
                    FnTaskGroup(ds, "CKLChargeId", "n", "y", "n", "n", "n", , True)
                    ' When WhetherRepatriate is "Yes", the six repatriation and constituent
                    ' controls are shown. Otherwise they are hidden with their rows collapsed. The
                    ' row must hold that column or the comparison throws.
                    If ds.Tables("CUS_tShrAcctMst").Rows(0)("WhetherRepatriate") = "Yes" Then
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
                    FnTaskGroup(ds, "TXTAltID", "y", "y", "n", "n", "n", , True)
                    FnTaskGroup(ds, "TXTPrdID", "y", "y", "n", "n", "n", , True)
                    FnTaskGroup(ds, "LBLAcctID", "y", "y", "y", "n", "n", , True)
                    FnTaskGroup(ds, "CBOWhetherRepatriate", "y", "y", "y", "n", "n", , True)
                    FnTaskGroup(ds, "CBOAcctCyID", "y", "y", "n", "n", "n", , True)
                    FnTaskGroup(ds, "CKLChargeId", "y", "y", "n", "n", "n", , True)
                    If ds.Tables("CUS_tShrAcctMst").Rows(0)("WhetherRepatriate") = "Yes" Then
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
            ElseIf strValue = "HideMemDet" Then
                ' Hides all 11 member and account controls and collapses their rows, whatever the
                ' mode.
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

    ''' <summary>
    ''' Must be set before any entry point runs. FnFetchFrmDB also copies it to objBL for the "M"
    ''' and "N" operations.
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
#Region "Function added for sequence"
    ''' <summary>
    ''' Returns the next value of a sequence purpose. If no current value exists yet, the sequence
    ''' is first initialised with fixed properties and the value is requested with prefix and
    ''' suffix; afterwards it is requested by location.
    ''' </summary>
    Public Function FnSeqNoGen(ByVal strUnqID As String, ByVal Purpose As String, ByVal strlocation As String,
                 Optional ByVal strPrefx As String = "",
                   Optional ByVal strSuffx As String = "") As String
        Try
            Dim strCurrentValue, strNextValue As String
            With objseq
                ''' Get Next Value
                strCurrentValue = .GetCurrentValue(strUnqID, Purpose, "")
                ''''' Initialize 
                If strCurrentValue = "" Then

                    '' Initialize Sequence Properties 
                    .InitializeSeqProperties(strUnqID, Purpose, 1, 1, "", "", 1, "", "", "", "", 0)
                    '''' Get Next Value
                    strNextValue = .GetNextValue(strUnqID, Purpose, strPrefx, strSuffx)
                    ' Each sequence call answers in XML. The number is the "Value" column of the
                    ' first row of the first table.
                    Return objTDll.FnXMLToDS(strNextValue).Tables(0).Rows(0)("Value")
                End If
                strNextValue = .GetNextValue(strUnqID, Purpose, strlocation)
                Return objTDll.FnXMLToDS(strNextValue).Tables(0).Rows(0)("Value")
            End With
        Catch ex As Exception
            Throw

        End Try
    End Function
#End Region
#Region "Fn to Group The Task"
    ''''''' Fn to Group The Task ''''''
    Public Function FnTaskGroup(ByRef dsTask As DataSet, ByVal CtlID As String, Optional ByVal yRnEnable As Char = Nothing,
                    Optional ByVal yRnVisible As Char = Nothing, Optional ByVal yRnReadOnly As Char = Nothing,
                    Optional ByVal yRnRowHide As Char = Nothing, Optional ByVal yRnClearCtl As Char = Nothing,
                    Optional ByVal FocusToCtlID As String = Nothing, Optional ByVal IsNewDataRow As Boolean = False)
        ' Writes one control's states into TBLOMTASK. With IsNewDataRow True, a row is appended
        ' and written. For example, with Rows.Count = 1, the index becomes 0 + 1 = 1, 1 <= 1 adds
        ' a row, and row 1 is filled. Without it, the last row is overwritten, which throws if the
        ' table is empty.
        Try
            Dim intRowIndexTask As Integer
            Dim rowTblTask As DataRow
            intRowIndexTask = dsTask.Tables("TBLOMTASK").Rows.Count - 1
            If IsNewDataRow Then
                intRowIndexTask = intRowIndexTask + 1
                If dsTask.Tables("TBLOMTASK").Rows.Count <= intRowIndexTask Then
                    rowTblTask = dsTask.Tables("TBLOMTASK").NewRow()
                    dsTask.Tables("TBLOMTASK").Rows.Add(rowTblTask)
                End If
            End If
            dsTask.Tables("TBLOMTASK").Rows(intRowIndexTask)("CTLID") = CtlID
            ' An omitted Char flag defaults to Nothing, which for Char is ChrW(0), so the column
            ' is set to "". An empty FocusToCtlID compares equal to Nothing in VB and is also
            ' stored as "".
            If yRnEnable <> Nothing Then
                dsTask.Tables("TBLOMTASK").Rows(intRowIndexTask)("ENABLE") = yRnEnable
            Else
                dsTask.Tables("TBLOMTASK").Rows(intRowIndexTask)("ENABLE") = ""
            End If
            If yRnVisible <> Nothing Then
                dsTask.Tables("TBLOMTASK").Rows(intRowIndexTask)("VISIBLE") = yRnVisible
            Else
                dsTask.Tables("TBLOMTASK").Rows(intRowIndexTask)("VISIBLE") = ""
            End If
            If yRnReadOnly <> Nothing Then
                dsTask.Tables("TBLOMTASK").Rows(intRowIndexTask)("READONLY") = yRnReadOnly
            Else
                dsTask.Tables("TBLOMTASK").Rows(intRowIndexTask)("READONLY") = ""
            End If
            If yRnRowHide <> Nothing Then
                dsTask.Tables("TBLOMTASK").Rows(intRowIndexTask)("ROWHIDE") = yRnRowHide
            Else
                dsTask.Tables("TBLOMTASK").Rows(intRowIndexTask)("ROWHIDE") = ""
            End If
            If yRnClearCtl <> Nothing Then
                dsTask.Tables("TBLOMTASK").Rows(intRowIndexTask)("CLEARCTL") = yRnClearCtl
            Else
                dsTask.Tables("TBLOMTASK").Rows(intRowIndexTask)("CLEARCTL") = ""
            End If
            If FocusToCtlID <> Nothing Then
                dsTask.Tables("TBLOMTASK").Rows(intRowIndexTask)("FOCUSTOCTRL") = FocusToCtlID
            Else
                dsTask.Tables("TBLOMTASK").Rows(intRowIndexTask)("FOCUSTOCTRL") = ""
            End If
        Catch ex As Exception
            Throw
        End Try
    End Function


#End Region

#Region "FnSetAutoNum"
    ''' <summary>
    ''' Takes the next sequence value for a purpose and branch, then registers it with SetNextValue.
    ''' If that reports "Changed" other than "0", the value it returns is used instead. With no
    ''' table or no row, Exit Function returns Nothing.
    ''' </summary>
    Private Function FnSetAutoNum(ByVal strUnqID As String, ByVal strPurpose As String, ByVal strBrID As String)
        Try
            Dim strNextVal As String
            Dim dsFet, dsChg As New DataSet

            With objseq
                ''''Get Next Value '''''
                dsFet = objTDll.FnXMLToDS(.GetNextValue(strUnqID, strPurpose, strBrID))
                If dsFet.Tables.Count > 0 Then
                    If dsFet.Tables(0).Rows.Count > 0 Then
                        strNextVal = dsFet.Tables(0).Rows(0)("Value") '''Value taken from the seqno
                        ''''Set Next Value 
                        dsChg = objTDll.FnXMLToDS(.SetNextValue(strUnqID, strNextVal, strPurpose, , strBrID))
                        If dsChg.Tables(0).Rows(0)("Changed") <> "0" Then
                            ''''''''' Value to be saved
                            strNextVal = CStr(dsChg.Tables(0).Rows(0)("Value"))
                        End If
                        Return strNextVal
                    End If
                End If
                Exit Function
            End With
        Catch ex As Exception
            Throw

        Finally
        End Try
    End Function
#End Region

#Region "FnGetAutoNum"

    ''' <summary>
    ''' Reads the next sequence value for the purpose, with the StrBrId field as location. Unlike
    ''' FnSetAutoNum, it makes no SetNextValue call. It returns Nothing when the result has no rows,
    ''' and the result must contain at least one table.
    ''' </summary>
    Private Function FnGetAutoNum(ByVal strUnqID As String, ByVal strPurpose As String)
        Try
            Dim strNextVal As String
            Dim dsFet, dsChg As New DataSet

            With objseq
                ''''Get Next Value ( called during add and save)'''''
                dsFet = objTDll.FnXMLToDS(.GetNextValue(strUnqID, strPurpose, StrBrId))
                If dsFet.Tables(0).Rows.Count > 0 Then
                    strNextVal = dsFet.Tables(0).Rows(0)("Value") '''Value taken from the seqno
                    Return strNextVal
                End If
                Exit Function
            End With
        Catch ex As Exception
            Throw

        Finally
        End Try
    End Function
#End Region

#Region "FnAssignAddsToDS"
    ''''''''' Assign Additional Xml Fields to the DS ''''''
    Private Function FnAssignAddsToDS(ByVal Purp As String, ByVal KeyFldID As String, ByVal SubID As String, _
                                    ByVal strAddsXml As String, ByVal AccessdDt As String, _
                                    ByVal AccessdBy As String, ByVal Oprtn As String) As String
        ' Adds audit columns to the ITEMDET table of an additional-fields XML and returns it in
        ' attribute format. It relies on the strUnqID and StrMnuId fields set by an earlier parse.
        Try
            Dim DsAdds As New DataSet
            Dim TblAdds As New DataTable
            DsAdds = objTDll.FnXMLToDS(strAddsXml)
            Dim strRet(2), dataxml As String
            If Oprtn = "NC" Or Oprtn = "GC" Then
                ' If FnChkApprv returns "0", the record is stamped as approved automatically
                ' ("Auto", APPROVE "Y"). Otherwise it is marked pending (APPROVE "N", SENDTOEDIT
                ' "Y"). Empty values are not written by FnAssignToDS, so the blank approver fields
                ' only create their columns.
                strRet = objuna.FnChkApprv(strUnqID, StrMnuId)
                If strRet(0) = "0" Then


                    FnAssignToDS(DsAdds, "LSTAPPRVDBY", "Auto", "ITEMDET")
                    FnAssignToDS(DsAdds, "LSTAPPRVDDT", AccessdDt, "ITEMDET")
                    FnAssignToDS(DsAdds, "APPROVE", "Y", "ITEMDET")
                    FnAssignToDS(DsAdds, "REJECT", "N", "ITEMDET")
                    FnAssignToDS(DsAdds, "SENDTOEDIT", "N", "ITEMDET")
                Else
                    FnAssignToDS(DsAdds, "LSTAPPRVDBY", "", "ITEMDET")
                    FnAssignToDS(DsAdds, "LSTAPPRVDDT", "", "ITEMDET")
                    FnAssignToDS(DsAdds, "APPROVE", "N", "ITEMDET")
                    FnAssignToDS(DsAdds, "REJECT", "", "ITEMDET")
                    FnAssignToDS(DsAdds, "SENDTOEDIT", "Y", "ITEMDET")
                End If
                FnAssignToDS(DsAdds, "PURPOSE", Purp, "ITEMDET")
                FnAssignToDS(DsAdds, "ID", KeyFldID, "ITEMDET")
                FnAssignToDS(DsAdds, "SUBID", SubID, "ITEMDET")
            ElseIf Oprtn = "MC" Then
                ' A modification only records who modified it and when, plus the creation fields
                ' that every path writes below.
                FnAssignToDS(DsAdds, "LSTMODBY", AccessdBy, "ITEMDET")
                FnAssignToDS(DsAdds, "LSTMODDT", AccessdDt, "ITEMDET")

            ElseIf Oprtn = "A" Then

                strRet = objuna.FnChkApprv(strUnqID, StrMnuId)
                If strRet(0) = "0" Then
                    FnAssignToDS(DsAdds, "LSTAPPRVDBY", "Auto", "ITEMDET")
                    FnAssignToDS(DsAdds, "LSTAPPRVDDT", AccessdDt, "ITEMDET")
                    FnAssignToDS(DsAdds, "APPROVE", "Y", "ITEMDET")
                    FnAssignToDS(DsAdds, "REJECT", "N", "ITEMDET")
                    FnAssignToDS(DsAdds, "SENDTOEDIT", "N", "ITEMDET")
                Else
                    FnAssignToDS(DsAdds, "APPROVE", "Y", "ITEMDET")
                    FnAssignToDS(DsAdds, "REJECT", "N", "ITEMDET")
                    FnAssignToDS(DsAdds, "SENDTOEDIT", "N", "ITEMDET")
                End If
                FnAssignToDS(DsAdds, "PURPOSE", Purp, "ITEMDET")
                FnAssignToDS(DsAdds, "ID", KeyFldID, "ITEMDET")
                FnAssignToDS(DsAdds, "SUBID", SubID, "ITEMDET")


            End If
            ' Every tag, including unlisted ones, gets CRTDBY and CRTDDT before serialising.
            FnAssignToDS(DsAdds, "CRTDBY", AccessdBy, "ITEMDET")
            FnAssignToDS(DsAdds, "CRTDDT", AccessdDt, "ITEMDET")
            dataxml = objTDll.FnXMLInAttrFrmt(DsAdds)
            Return dataxml
        Catch ex As Exception
            Throw

        End Try
    End Function

#End Region

#Region "FnAssignToDS"
    ''' <summary>
    ''' TblNumber is a String, so it selects the table by name, such as "ITEMDET". A new column gets
    ''' the value in every row. An existing column gets it only in row inti. An empty value writes
    ''' nothing in either case.
    ''' </summary>
    Private Function FnAssignToDS(ByRef DSet As DataSet, ByVal ItmName As String, ByVal ItmVal As String, Optional ByVal TblNumber As String = "0")
        Try
            Dim intRowIndex As Integer
            ''FOR EVERY NODE ITEM AT THE ADDITIONAL INFO - ADD A CELL TO EACH OF THE ROW IN CONSIDERATION ''
            If Not DSet.Tables(TblNumber).Columns.Contains(ItmName) Then
                DSet.Tables(TblNumber).Columns.Add(ItmName, Type.GetType("System.String"))
                'NEW COLUMN - THE VALUE IS SET IN EVERY ROW
                For intRowIndex = 0 To DSet.Tables(TblNumber).Rows.Count - 1
                    ''IF THE NODE VALUE IS NOTHING - GO TO NEXT NODE FOR THAT ROW(0)
                    If ItmVal <> "" Then
                        DSet.Tables(TblNumber).Rows(intRowIndex)(ItmName) = ItmVal.ToString
                    End If
                Next
            Else
                ''EXISTING COLUMN - THE VALUE IS SET IN THE CELL OF ROW inti
                If ItmVal <> "" Then
                    DSet.Tables(TblNumber).Rows(inti)(ItmName) = ItmVal.ToString
                End If
            End If
        Catch ex As Exception
            Throw

        End Try
    End Function
    ''''''''' For Add Case Controls only'''''''''''''''''''''''


#End Region

#Region "FnAssignToDSAdd"
    Private Function FnAssignToDSAdd(ByRef DSet As DataSet, ByVal ItmName As String, ByVal ItmVal As String)
        Try
            ' Columns.Add throws a DuplicateNameException if the column already exists. The table
            ' also needs a row 0 to receive the value.
            DSet.Tables(0).Columns.Add(ItmName, Type.GetType("System.String"))
            DSet.Tables(0).Rows(0)(ItmName) = ItmVal.ToString
        Catch ex As Exception
            Throw

        End Try
    End Function

#End Region

#Region "FnAssignToDSApp"
    ''' <summary>
    ''' Unlike FnAssignToDS, this writes the value into every row whether or not the column existed.
    ''' A new column is added only when the name scan finds no match. An empty value leaves the rows
    ''' unchanged.
    ''' </summary>
    Private Function FnAssignToDSApp(ByRef DSet As DataSet, ByVal strItmName As String, ByVal strItmVal As String, Optional ByVal StrTblNum As String = "0")
        'If value to be modified is not in TxnTable, then add a column with the itm name to the TxnTable
        'then assign for each row of the TxnTable
        Dim intRowIndex, intColCount As Integer
        ''To Check the Column is there in the Table
        Dim blnFld As Boolean = False
        Try


            For intColCount = 0 To DSet.Tables(StrTblNum).Columns.Count - 1
                If DSet.Tables(StrTblNum).Columns(intColCount).ColumnName = strItmName Then
                    blnFld = True
                    Exit For
                End If

            Next
            ''' If it Does not Contain then Column will be Added''''
            If blnFld = False Then
                DSet.Tables(StrTblNum).Columns.Add(strItmName, Type.GetType("System.String"))
            End If

            For intRowIndex = 0 To DSet.Tables(StrTblNum).Rows.Count - 1
                If strItmVal <> "" Then
                    DSet.Tables(StrTblNum).Rows(intRowIndex)(strItmName) = strItmVal.ToString

                End If
            Next
        Catch ex As Exception
            Throw
        Finally

        End Try
    End Function
#End Region

End Class
End Namespace
