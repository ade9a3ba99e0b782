' Serves a bank master entry screen. Each public entry point parses the screen XML into the dsRtn
' DataSet and the ColnEntVar event collection, copies event values such as user, menu, branch,
' language and operation tag into class fields, and builds strUnqID as the key for a DAComCon
' connection. FnSetToDB, FnFetchFrmDB and FnDeleteFrmDB then branch on the operation tag, call
' DAL_BankEntry and TTUnAuthorized methods, and append resource messages to strerrmsg. They answer
' with a string array whose element 0 is a status and element 1 the rebuilt XML, and they close
' the connection in Finally with the key they opened it with. FnTaskGroup, Fntask and FntaskMember
' fill a TBLOMTASK table with per-control flags, and FnSeqNoGen and the auto-number helpers read
' values from the sequence component. Every entry point writes the same class fields, so leftovers
' from one call, such as strLclRet or StrRet, feed the next call on the same instance.
Imports System.Reflection

Imports WELNONO.WELNONOGEN
Imports WELNONO.INTACCTS.BL
Imports WELNONO.DAL_WELNONO
Imports WELNONO.DAL_INTACCTS
Imports WELNONOFRW.FRW.CBS_Config
Imports TTDataAccess.FRW.TTDataAccess
Imports WELNONOFRW.FRW.TTSeqCreator
Imports WELNONOFRW.FRW
Imports WELNONOFRW.FRW.TTDeveloper
Imports WELNONOFRW.FRW.TTXMLMessage
Imports WELNONOFRW.FRW.TTUnAuthorized
Imports WELNONOFRW.FRW.TTDraft

Imports Stropmanip = WELNONOFRW.FRW.TTDeveloper.StrManip
Imports OM_TTDepr = WELNONOFRW.FRW.TTDeveloper.StrManip
Imports strTL = WELNONOFRW.FRW.TTDeveloper.StrManip
Imports dll_depr = WELNONOFRW.FRW.TTDeveloper.StrManip

Imports DAL_Screen = WELNONOFRW.FRW.CBS_Config.CBS_Config

Namespace OM_INTACCTS
''' <summary>
''' One instance carries a request's state in its fields, and the reply arrays StrRet and strLclRet
''' are fields too, so their contents persist from one call to the next on the same instance.
''' </summary>
Public Class OM_BankEntry

    ''' <summary>
    ''' objBbkConfig and objBConfg are both CBS_Config instances. FnAssgnEvToStr takes the
    ''' connection string from the first, and the other entry points take it from the second.
    ''' </summary>
    Private objBbkConfig As New CBS_Config
    Private objBL As New ClsBL_PanelLawyer
    Private objdraft As New DAL_Draft
    Private objDAL As New DAL_BankEntry
    Private ObjWELNONO As New clsWELNONO
    ''' <summary>
    ''' objTDll, objTheDll and objTTDepr, like the local test object in FnSetToDB, are all StrManip
    ''' instances reached through different import aliases. The code uses them alike for DataSet/XML
    ''' conversion and for reading message text by id and language.
    ''' </summary>
    Private objTDll As New dll_depr
    Private objTheDll As New Stropmanip
    ''' <summary>
    ''' objWELNONOGEN and objBSyGen are both clsWELNONOGEN. Both read event values from ColnEntVar
    ''' by name through FnRtnEntColValue, and FnChngEntColValues writes a value back into it.
    ''' </summary>
    Private objWELNONOGEN As New clsWELNONOGEN
    Private objXMLMsg As New clsXMLMessage
    ''' <summary>
    ''' Every connection and transaction call on objtxn takes strUnqID as its key, so the key passed
    ''' to FuncCreateConnection must match the one used for commit, rollback and
    ''' FuncCloseConnection.
    ''' </summary>
    Private objtxn As New DAComCon
    Private objsys As New clsWELNONO
    ''' <summary>
    ''' Sequence component used by FnSeqNoGen, FnSetAutoNum and FnGetAutoNum, each passing the
    ''' request key as the first argument.
    ''' </summary>
    Private objseq As New DAComCon_SeqCreator
    ''' <summary>
    ''' objuna and objUnAuth are both TTUnAuthorized. FnSetToDB mixes them: objuna serves the NC/GC
    ''' and R pending-record calls and objUnAuth most of the MC calls.
    ''' </summary>
    Private objuna As New TTUnAuthorized
    Private objBSGen As New clsWELNONOGEN
    Private objadd As New DAL_BrokerMaster
    Private objTTDepr As New Stropmanip
    Private objBSyGen As New clsWELNONOGEN
    Private objBConfg As New CBS_Config
    Private objUnAuth As New TTUnAuthorized


#Region "Page Initialization"

    ''' <summary>
    ''' Prepares the screen's first reply. It parses the incoming XML, copies the evBrId event value
    ''' into OprBrID in row 0 of TBLCONTROL, and returns status "-1" with the re-serialised XML,
    ''' without opening a connection.
    ''' </summary>
    Public Function FnInitPage(ByVal strXml As String, Optional ByVal AllowOverride As Boolean = False) As String()
        Try
            Dim dsInit As New DataSet
            ' An upper bound of 2 gives three elements. Only 0 (status) and 1 (reply XML) are set,
            ' as in the other reply arrays of this class.
            Dim StrInitVals(2) As String
            dsInit.DataSetName = "DETAIL"
            ' Sets the event fields and ColnEntVar. The reply is built from dsRtn, which the next
            ' call fills from the same XML, so that XML has to contain TBLCONTROL or the
            ' assignment below throws.
            FnAssgnEvToStr(strXml, ColnEntVar, dsInit)
            '---------This code should be called after FnAssgnEvToStr in all methods-
            objXMLMsg.FuncGetXMLString(strXml, ColnEntVar, dsRtn, strerrmsg, _ScrXmlSchema)

            '-----------Task managing codes is coded here

            dsRtn.Tables("TBLCONTROL").Rows(0).Item("OprBrID") = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evBrId")

            StrInitVals(0) = "-1"
            ' FuncSetXMLString writes ColnEntVar, dsRtn and the accumulated strerrmsg back into
            ' one XML string. The replies of FnInitPage, FnSetToDB, FnFetchFrmDB, FnDeleteFrmDB
            ' and FnCallFrmUIEvent are all built this way.
            StrInitVals(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg)

            Return StrInitVals

        Catch
            Throw
        End Try

    End Function


#End Region

#Region "variables"
    Private IntVald As Integer
#End Region

#Region " Properties "

    Public Property ParentScrId() As String
        Get
            Return _ParentScrId
        End Get

        Set(ByVal value As String)
            _ParentScrId = value
        End Set
    End Property

    ''' <summary>
    ''' FnSetToDB overwrites _ParentMnuId with the evScrId event value, so a value set through this
    ''' property does not outlast the next FnSetToDB call.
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

#Region " Global variables "

    Private tranmode1 As Boolean
    Private tranmode2 As Boolean

#End Region

#Region " Generic variables Declaration "
    '<General_Arguments> 
    Private dsRtn As New DataSet
    Private dsBy As New DataSet
    Private ds As New DataSet
    Private DsSel As New DataSet
    Private dss As New DataSet
    Private dsdraft As New DataSet
    Private dsChrgTmp As New DataSet
    Private dsnew As New DataSet
    ''' <summary>
    ''' Keeps the list DataSet from the last FnRtnListItem call after that method returns.
    ''' </summary>
    Private DsObj As New DataSet
    Private dsAddRef As New DataSet
    Private dsAdd As New DataSet
    Private dsDesc As New DataSet
    Private dssnew As New DataSet
    Private dssupd As New DataSet
    Private DRW As DataRow
    Private dradd As DataRow
    Private _ParentMnuId As String

    ''' <summary>
    ''' Gets its value only through the ScrXmlSchema property. Every FuncGetXMLString call passes
    ''' it, and FnFetchFrmDB and FnDeleteFrmDB copy it to objBL.
    ''' </summary>
    Private _ScrXmlSchema As String
    Private _ParentXML As String
    Private strScrChangXML As String
    Private dsreturn As New DataSet
    Private strScrID As String
    Private _ScrXmlCaption As String
    Private _ParentScrId As String
    Private strCrtdBy As String

    Private StrMnuId As String
    Private strerrmsg1 As String
    ''' <summary>
    ''' Event-value collection array. FuncGetXMLString fills it and FnRtnEntColValue reads it by
    ''' name; values written back with FnChngEntColValues, such as evTaskName and evOMSplValue, go
    ''' out in the next FuncSetXMLString reply.
    ''' </summary>
    Private ColnEntVar As Collection()

    ''' <summary>
    ''' Shared reply array. FnSetToDB and FnFetchFrmDB return this field itself, so a caller holds
    ''' the same array object that a later call on the instance overwrites, and a branch that sets
    ''' only element 1 returns element 0 as an earlier call left it.
    ''' </summary>
    Private StrRet(2) As String
    Private StrUnRet(2) As String
    Private StrAddRet(2) As String
    Private StrRetLcl(2) As String
    Private strChargeID(2) As String
    Private Ret(2) As String
    Private RetDesc(2) As String
    ''' <summary>
    ''' Shared result array. DAL and pending-record calls replace it, FnCallFrmUIEvent sets element
    ''' 0 to "-1", and the M and V branches of FnFetchFrmDB test element 0 for "0" and return the
    ''' array. On a new instance element 0 is Nothing, which does not equal "0", so those branches
    ''' take the "-1" path.
    ''' </summary>
    Private strLclRet(2) As String
    Private strAppRet(2) As String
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
    ''' <summary>
    ''' Accumulated message text. Each FuncAppendMessage returns the text with one more entry, which
    ''' is stored back here, and the same variable goes into every FuncGetXMLString and
    ''' FuncSetXMLString call.
    ''' </summary>
    Private strerrmsg As String
    Private strlang As String
    Private strTblName As String
    Private strOPRTN As String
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
    Private StrSelChkLstItems() As String
    ''' <summary>
    ''' inti is not assigned anywhere in this class, so it stays 0, and FnAssignToDS writes to an
    ''' existing column in row 0 only.
    ''' </summary>
    Private inti As Integer
    Private strScrMVal As String
    Private stropbrid As String
    Private strLogDtTime As String
    Private strUsrID As String
    Private strretval As String
#End Region

#Region "Common methods"

    ''' <summary>
    ''' Common first step of the entry points. It parses strXML into DS and the ColnEntVar field,
    ''' reads the connection string and event values into fields, and builds strUnqID.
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
            ' The key is user id + menu id + event date-time, concatenated. For user "u1", menu
            ' "m2" and date-time "t 3" this gives "u1m2t 3", which the next line turns into
            ' "u1m2t3".
            strUnqID = strCrtdBy + StrMnuId + strCrtdDtTime
            ' Only this method removes spaces. FnSetToDB, FnFetchFrmDB, FnDeleteFrmDB and
            ' FnCallFrmUIEvent rebuild the key without Replace and use that form for their
            ' connection calls, while FnRtnListItem uses the form built here.
            strUnqID = Replace(strUnqID, " ", "")
        Catch ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Saves the screen according to evOprtnTag. NC/GC go to FunINT_sBankMst, MC to
    ''' FuncINT_sModBankMst, A to FnApprove and then FnHO_sApproveBankMst, and R to
    ''' HO_sRejectBankMst, each combined with TTUnAuthorized pending-record calls. A branch may
    ''' commit or roll back itself before the Finally block closes the connection.
    ''' </summary>
    Public Function FnSetToDB(ByVal strXml As String, ByVal AllowOverride As String) As String()
        Try
            Dim arrStrBnkMst(2) As String
            Dim dsChkLst As New DataSet, dsAdd As New DataSet, dsDtl As New DataSet, dsUnique As New DataSet
            Dim StrId As String = "0", BnkID As String, strKeyFldValue As String, strJobDt As String, strCrtdUsrID As String
            Dim strNewXML As String


            ''-----------------COMMON CODE BLOCK--------------------------------------
            StrCommitFld = "-1" ' Used for transaction methods
            ' Fills ds and the event fields. dsRtn, parsed on the next line, is the DataSet that
            ' every branch reads and serialises.
            FnAssgnEvToStr(strXml, ColnEntVar, ds)
            '---------This code should be called after FnAssgnEvToStr in all methods-
            objXMLMsg.FuncGetXMLString(strXml, ColnEntVar, dsRtn, strerrmsg, _ScrXmlSchema)
            strScrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evScrId") 'Screen Id
            strUsrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evUsrId") 'Login id
            strOPRTN = objBSyGen.FnRtnEntColValue(ColnEntVar, "evOprtnTag") 'Operation Mode
            StrMnuId = objBSyGen.FnRtnEntColValue(ColnEntVar, "evMnuId") 'Menu Id
            StrBrId = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBrId") 'Branch Id
            strLogDtTime = objBSyGen.FnRtnEntColValue(ColnEntVar, "evDateTime") 'Login date and time
            strlang = objBSyGen.FnRtnEntColValue(ColnEntVar, "evUsrBrwLang") 'Login Language
            StrOprBrId = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBrID")
            ' Rebuilt without removing spaces, this replaces the key FnAssgnEvToStr built, and all
            ' transaction calls below use this form.
            strUnqID = strUsrID + StrMnuId + strLogDtTime
            strconn = objBConfg.GetCnStr
            ' The connection is created here and again below with the same key; only the second
            ' call's result is kept, in tranmode1.
            objtxn.FuncCreateConnection(strUnqID, strconn)

            ' Needs row 0 of TBLCONTROLDEF and a BankCode column in table 0 and in TBLCONTROL. A
            ' missing table or row throws; the Catch then sets StrCommitFld to "0" and the Finally
            ' rolls back.
            strPKID = dsRtn.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID")
            ' strScrMnVal, taken from table 0, is the record value passed to the pending-record
            ' calls. BnkID, StrDispFld and strKeyFldValue all come from TBLCONTROL, so they match
            ' strScrMnVal only when table 0 is TBLCONTROL or holds the same code.
            strScrMnVal = dsRtn.Tables(0).Rows(0).Item("BankCode")
            BnkID = dsRtn.Tables("TBLCONTROL").Rows(0).Item("BankCode")
            strTblName = dsRtn.Tables(0).TableName
            StrDispFld = dsRtn.Tables("TBLCONTROL").Rows(0).Item("BankCode")
            ' Set from evScrId, not evMnuId, so it is non-empty whenever the screen id is, and the
            ' NC/GC and MC branches then route pending records through it.
            _ParentMnuId = objBSyGen.FnRtnEntColValue(ColnEntVar, "evScrId")
            strKeyFldValue = dsRtn.Tables("TBLCONTROL").Rows(0).Item("BankCode")
            strJobDt = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBusnsDt")
            strCrtdUsrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evUsrId")
            tranmode1 = objtxn.FuncCreateConnection(strUnqID, strconn)

            ' dsRtn is serialised once, and the same XML goes both to the pending-record insert
            ' and to FunINT_sBankMst.
            If strOPRTN = "NC" Or strOPRTN = "GC" Then
                strNewXML = objTDll.FnDSToXML(dsRtn)
                If _ParentMnuId <> "" Then
                    ' A pending record is inserted under the parent id only when FnFetchFrmUnAuth
                    ' answers "0". The insert's answer replaces Ret, but neither answer affects
                    ' the reply status.
                    Ret = objuna.FnFetchFrmUnAuth(strUnqID, _ParentMnuId, strScrMnVal, StrOprBrId)
                    If Ret(0) = "0" Then Ret = objuna.FnInsertUnAuth(strUnqID, _ParentMnuId, strScrMnVal, StrOprBrId, strKeyFldValue, strCrtdUsrID, strJobDt, strNewXML)
                End If

                strLclRet = objDAL.FunINT_sBankMst(strNewXML, strUnqID)


                ' StrRet(0) is "-1" with the P020 text on success and "0" with the P006 text and a
                ' rollback on failure.
                If strLclRet(0) = "-1" Then
                    StrRet(0) = "-1"
                    ' Both outcomes append under message id P020; only the text differs, read from
                    ' the P020 resource here and from P006 below.
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P020", "Process", objTDll.FNReadResource("P020", strlang, "MSG"), "")
                Else
                    StrRet(0) = "0"
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P020", "Process", objTDll.FNReadResource("P006", strlang, "MSG"), "")
                    ' Only this failure branch ends the transaction inside the branch; on success
                    ' it is left to the Finally block.
                    objtxn.FuncRollbackTransaction(strUnqID)
                End If

                StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg)
                Return StrRet

            ElseIf strOPRTN = "MC" Then
                Dim strmdfXML As String
                strmdfXML = objTDll.FnDSToXML(dsRtn)

                ' With a parent id, pending records under StrMnuId are deleted first and the
                ' parent is then checked. A "0" answer inserts under the parent id and, if that
                ' insert returns "-1", again under StrMnuId; any other answer inserts under
                ' StrMnuId only. Without a parent id only the StrMnuId insert runs.
                If _ParentMnuId <> "" Then
                    strLclRet = objuna.FnDelUnAuthRecs(strUnqID, StrMnuId, strScrMnVal, strlang)

                    ' Example: a parent answer of "0", a parent insert of "-1" and a menu insert
                    ' of "-1" leave two pending records and strretval unchanged. A parent insert
                    ' of "0" skips the menu insert and sets strretval to "0".
                    strLclRet = objUnAuth.FnFetchFrmUnAuth(strUnqID, _ParentMnuId, strScrMnVal, StrOprBrId)
                    If strLclRet(0) = "0" Then
                        strLclRet = objUnAuth.FnInsertUnAuth(strUnqID, _ParentMnuId, strScrMnVal, StrOprBrId, strKeyFldValue, strUsrID, strJobDt, strmdfXML)
                        If strLclRet(0) = "-1" Then
                            strLclRet = objUnAuth.FnInsertUnAuth(strUnqID, StrMnuId, strScrMnVal, StrOprBrId, strKeyFldValue, strUsrID, strJobDt, strmdfXML)
                            If Not strLclRet(0) = "-1" Then
                                strretval = "0"
                            End If
                        Else
                            strretval = "0"
                        End If
                    Else

                        strLclRet = objUnAuth.FnInsertUnAuth(strUnqID, StrMnuId, strScrMnVal, StrOprBrId, strKeyFldValue, strUsrID, strJobDt, strmdfXML)

                        If Not strLclRet(0) = "-1" Then
                            strretval = "0"
                        End If


                    End If
                Else

                    strLclRet = objUnAuth.FnInsertUnAuth(strUnqID, StrMnuId, strScrMnVal, StrOprBrId, strKeyFldValue, strUsrID, strJobDt, strmdfXML)
                    If Not strLclRet(0) = "-1" Then
                        strretval = "0"
                    End If


                End If


                ' The modify result alone sets the reply status; BnkID identifies the record and
                ' strmdfXML carries the edited screen.
                strLclRet = objDAL.FuncINT_sModBankMst(strmdfXML, BnkID, strUnqID)


                ' Both outcomes read the P001 text under id P020: status "-1" with a commit, or
                ' "0" with a rollback.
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
            ElseIf strOPRTN = "A" Then


                'Added for Approve Function

                Dim objApp As TTUnAuthorized
                ' The approve branch uses its own TTUnAuthorized and StrManip instances rather
                ' than the class fields.
                Dim dsXML As DataSet, test As OM_TTDepr, unAuthRslts() As String, strMsgID3 As String


                Dim strAddsXml As String

                strAddsXml = objTDll.FnDSToXML(dsRtn)

                Dim strscreenxml As String = objTDll.FnDSToXML(dsRtn)

                objApp = New TTUnAuthorized
                dsXML = New DataSet
                test = New OM_TTDepr
                ' FnApprove answers with a code in element 0: "1" leads to the DAL approval, "2"
                ' to "5" to a message below, and any other code to neither.
                unAuthRslts = objApp.FnApprove(strUnqID, StrMnuId, strScrMnVal, StrOprBrId, strUsrID, strJobDt)


                If unAuthRslts(0) = "1" Then
                    strLclRet = objDAL.FnHO_sApproveBankMst(strUnqID, BnkID, strAddsXml)


                    ' A "-1" result is reported with E001 and rolled back here. Any other result
                    ' removes the pending records, reports P003 and commits.
                    If strLclRet(0) = "-1" Then
                        StrRet(0) = "0"
                        strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "E001", "Error", objTDll.FNReadResource("E001", strlang, "MSG"), "")
                        objtxn.FuncRollbackTransaction(strUnqID)

                    Else
                        strLclRet = objApp.FnDelUnAuthRecs(strUnqID, StrMnuId, strScrMnVal, strlang)
                        StrRet(0) = "-1"
                        strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P003", "Process", objTDll.FNReadResource("P003", strlang, "MSG"), "")
                        objtxn.FuncCommitTransaction(strUnqID)
                    End If


                ElseIf unAuthRslts(0) = "2" Then
                    ' For "2" to "5" the message id is chosen here; it is appended below with
                    ' status "0".
                    strMsgID3 = "P014"
                ElseIf unAuthRslts(0) = "3" Then
                    strMsgID3 = "P007"
                ElseIf unAuthRslts(0) = "4" Then
                    strMsgID3 = "V040"
                ElseIf unAuthRslts(0) = "5" Then
                    strMsgID3 = "P008"
                End If
                ' strMsgID3 is declared without a value, and VB string comparison treats Nothing
                ' as "", so when FnApprove answered "1" or an unlisted code no message is added
                ' here. Example: code "3" gives P007 with status "0".
                If strMsgID3 <> "" Then
                    StrRet(0) = "0"
                    ' The message id doubles as the resource key, read through the local StrManip
                    ' instance.
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, strMsgID3, "Process", test.FNReadResource(strMsgID3, strlang, "MSG"), "")
                End If

            End If

            ' This test stands apart from the chain above. NC/GC and MC have already returned, so
            ' only R and the other tags, A included, reach it.
            If strOPRTN = "R" Then
                Dim strscreenxml As String = objTDll.FnDSToXML(dsRtn)

                ' Here an answer of "-1" counts as failure, unlike in the NC/GC and MC branches:
                ' E001 is appended and the work rolled back.
                strLclRet = objDAL.HO_sRejectBankMst(strUnqID, BnkID, strscreenxml)
                If strLclRet(0) = "-1" Then
                    StrRet(0) = "0"
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "E001", "Error", objTDll.FNReadResource("E001", strlang, "MSG"), "")
                    objtxn.FuncRollbackTransaction(strUnqID)
                Else
                    ' On success the pending records under StrMnuId and strScrMnVal are removed
                    ' before the P004 message and the commit.
                    strLclRet = objuna.FnDelUnAuthRecs(strUnqID, StrMnuId, strScrMnVal, strlang)
                    StrRet(0) = "-1"
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P004", "Process", objTDll.FNReadResource("P004", strlang, "MSG"), "")
                    objtxn.FuncCommitTransaction(strUnqID)


                End If
                StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg)
                Return StrRet
            Else

                ' Approve and any unrecognised tag end here. The reply is StrRet with element 1
                ' rebuilt; element 0 holds what the approve branch set, else what an earlier call left.
                strScrChangXML = objTDll.FnDSToXML(dsRtn)
                StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg)
                Return StrRet

            End If

        Catch
            StrCommitFld = "0"
            Throw
        Finally
            ' This runs on every exit, including each branch's Return and a rethrown exception,
            ' and after any commit or rollback a branch already made. StrCommitFld is set to "-1"
            ' at the start of this method and to "0" by an exception, so the commit path is taken
            ' unless an exception was thrown.
            If StrCommitFld = "-1" Then objtxn.FuncCommitTransaction(strUnqID) Else objtxn.FuncRollbackTransaction(strUnqID) 'Explicit 'rollback when there is no commitment
            ' Closes with the same strUnqID used to open the connection, after the commit or
            ' rollback above.
            objtxn.FuncCloseConnection(strUnqID)
        End Try

    End Function

    ''' <summary>
    ''' Reads the branch from CUS_tCusMst and product and seller codes from CUS_tShrAcctMst, all
    ''' from row 0 of the given DataSet, and copies a failure text from strLclRet into strerrmsg.
    ''' The strLclRet parameter hides the field of the same name, and as it is ByRef, writes to it
    ''' reach the caller's array.
    ''' </summary>
    Public Function FnChkChildApproval(ByVal strUnqID As String, ByVal ds As DataSet, ByRef strLclRet As String()) As String()
        Try
            Dim intWhlCnt, intCnt As Integer
            Dim strSellerCd As String, strJobDt As String
            Dim strRetValues() As String
            Dim StrMsgParam As String
            strJobDt = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evBusnsDt")
            ReDim strRetValues(2)


            ' StrBrId and strPrdId are class fields, so these reads also change what FnGetAutoNum
            ' uses later and what FnRtnListItem uses when PrdID is missing.
            StrBrId = ds.Tables("CUS_tCusMst").Rows(0).Item("BrID")

            strPrdId = ds.Tables("CUS_tShrAcctMst").Rows(0).Item("PrdID")
            strSellerCd = ds.Tables("CUS_tShrAcctMst").Rows(0).Item("AcctID")

            If strLclRet(0) = "0" Then
                strerrmsg = strLclRet(1)
            End If
            Dim ErrDescDS As New DataSet
            If strRetValues(0) = "0" Then

                ' When strRetValues(0) is "0", element 1 is parsed as an error table. For each row
                ' the ERRORNO text is read in the user's language, the row's VALUE is placed into
                ' it as a parameter, and the result is appended as an ERROR message and copied to
                ' strLclRet(1).
                ErrDescDS = objTDll.FnXMLToDS(strRetValues(1))
                intWhlCnt = ErrDescDS.Tables(0).Rows.Count - 1
                For intCnt = 0 To intWhlCnt
                    strLclRet(0) = strRetValues(0)

                    strerrmsg1 = objTDll.FNReadResource(ErrDescDS.Tables(0).Rows(intCnt).Item("ERRORNO"), strlang, "MSG")
                    StrMsgParam = clsXMLMessage.FnAssgnMsgParam(ErrDescDS.Tables(0).Rows(intCnt).Item("VALUE"), strerrmsg1)
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, ErrDescDS.Tables(0).Rows(intCnt).Item("ERRORNO"), "ERROR", StrMsgParam, "")
                    strLclRet(1) = strerrmsg
                Next
            End If



        Catch ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Loads data for display according to evOprtnTag. M and V check the bank code with the DAL and
    ''' copy BankName into TBLCONTROL, U replaces dsRtn with the pending copy, and N only marks
    ''' success. This method has no commit or rollback call; the Finally block only closes the
    ''' connection.
    ''' </summary>
    Public Function FnFetchFrmDB(ByVal strXml As String, Optional ByVal AllowOverride As Boolean = False) As String()
        Try


            '-----------------COMMON CODE BLOCK--------------------------------------
            FnAssgnEvToStr(strXml, ColnEntVar, ds)
            '---------This code should be called after FnAssgnEvToStr in all methods-
            objXMLMsg.FuncGetXMLString(strXml, ColnEntVar, dsRtn, strerrmsg, _ScrXmlSchema)

            strScrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evScrId") 'Screen Id
            strUsrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evUsrId") 'Login id
            strOPRTN = objBSyGen.FnRtnEntColValue(ColnEntVar, "evOprtnTag") 'Operation Mode
            StrMnuId = objBSyGen.FnRtnEntColValue(ColnEntVar, "evMnuId") 'Menu Id
            StrBrId = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBrId") 'Branch Id
            strLogDtTime = objBSyGen.FnRtnEntColValue(ColnEntVar, "evDateTime") 'Login date and time
            strlang = objBSyGen.FnRtnEntColValue(ColnEntVar, "evUsrBrwLang") 'Login Language
            StrOprBrId = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBrID")
            strUnqID = strUsrID + StrMnuId + strLogDtTime
            strconn = objBConfg.GetCnStr
            objtxn.FuncCreateConnection(strUnqID, strconn)
            ' The schema is copied to objBL before any branch runs; the N branch repeats the copy.
            objBL.ScrXmlSchema = _ScrXmlSchema
            strPKID = dsRtn.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID")
            strScrMnVal = dsRtn.Tables(0).Rows(0).Item("BankCode")
            Dim BnkID As String = dsRtn.Tables("TBLCONTROL").Rows(0).Item("BankCode")
            strTblName = dsRtn.Tables(0).TableName
            StrDispFld = dsRtn.Tables("TBLCONTROL").Rows(0).Item("BankCode")

            tranmode1 = objtxn.FuncCreateConnection(strUnqID, strconn)

            Dim strInrsInt As String

            If strOPRTN = "M" Then 'Here the Fetchmode is M-Modify

                Dim strFetchValue As String
                Dim strValCnfrmDeletionDetl As String

                ' A check answer of "-1" allows the load; any other answer returns V194 with
                ' status "0".
                strValCnfrmDeletionDetl = objDAL.FnWhetherForModifyBankMst(strUnqID, BnkID, strFetchValue)
                If strValCnfrmDeletionDetl = "-1" Then
                    Dim strJobDt As String
                    Dim StrLcl(2) As String

                    strJobDt = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evBusnsDt")
                    ' StrRet is replaced by the array the select call returns. Its element 1 is
                    ' XML whose table named "table" supplies BankName from row 0.
                    StrRet = objDAL.FuncINT_sSelBankMst(strUnqID, BnkID, AllowOverride)
                    ''---------------START --SAVE VALUES TO DataTable
                    dsAdd = New DataSet
                    dsAdd = objTDll.FnXMLToDS(StrRet(1))

                    dsRtn.Tables("TBLCONTROL").Rows(0).Item("BankName") = dsAdd.Tables("table").Rows(0).Item("BankName")
                    StrRet(0) = "-1"
                    ' The returned status comes from strLclRet as a previous call left it, not
                    ' from the select: "0" adds V017 and returns "1", anything else returns "-1".
                    ' On a fresh instance element 0 is Nothing, so this returns "-1".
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
                objBL.ScrXmlSchema = _ScrXmlSchema
                'fetch the New Insert Values here

                BnkID = dsRtn.Tables("TBLCONTROL").Rows(0).Item("BankCode")

                StrRet(0) = "-1"
            ElseIf strOPRTN = "U" Then

                strPKID = dsRtn.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID")

                ' FnGETUnAuth looks up the pending record by the HDU_PK_ID value.
                Dim strUnAuthRet() As String = objUnAuth.FnGETUnAuth(strUnqID, strPKID)

                If strUnAuthRet(0) = "-1" Then

                    ' The answer is parsed twice. The first parse gives a table whose row 0,
                    ' column 0 holds another XML document, and that inner document becomes the new
                    ' dsRtn, replacing the screen data in the reply.
                    dsRtn = objTTDepr.FnXMLToDS(strUnAuthRet(1))
                    dsRtn = objTTDepr.FnXMLToDS(dsRtn.Tables(0).Rows(0).Item(0))


                    StrRet(0) = "-1"
                Else
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "V017", "PROCESS", objTTDepr.FNReadResource("V017", strlang, "MSG"), "")
                    StrRet(0) = "0"
                End If
            Else
                If strOPRTN = "V" Then 'View

                    Dim strViewChk As String, dssView As New DataSet, DsPaySchMemView As New DataSet, DsAddDtView As New DataSet, DsViewAuth As New DataSet, DsAddView As New DataSet
                    Dim NeRet As String

                    ' Same shape as M: a "-1" from the check loads the record and copies BankName,
                    ' and the status again comes from strLclRet, with P019 added when it is "0".
                    strViewChk = objDAL.FnIDChk_ForViewBankMst(strUnqID, BnkID, NeRet)
                    If strViewChk = "-1" Then

                        StrRet = objDAL.FuncINT_sSelBankMst(strUnqID, BnkID, AllowOverride)
                        DsAddView = objTDll.FnXMLToDS(StrRet(1))
                        dsRtn.Tables("TBLCONTROL").Rows(0).Item("BankName") = DsAddView.Tables("table").Rows(0).Item("BankName")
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

                        ' This path reads P019 in the fixed "en-US" culture rather than strlang.
                        strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P019", "VALIDATION", objTDll.FNReadResource("P019", "en-US", "MSG"), "")
                        StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg)
                        StrRet(0) = "0"
                        Return StrRet
                    End If

                End If
            End If
            ' Only N, U and tags other than M and V reach this line, since M and V return inside
            ' their branches. The task name written here goes out in the reply's event values.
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
    ''' Deletes the bank record named by BankCode in TBLCONTROL and, on success, its pending records
    ''' under StrMnuId. The local StrRet hides the field, so this reply is a fresh array and the
    ''' shared StrRet is left untouched.
    ''' </summary>
    Public Function FnDeleteFrmDB(ByVal strXml As String, Optional ByVal AllowOverride As Boolean = False) As String()

        Try
            Dim BnkID As String

            Dim StrRet(2) As String
            '-----------------COMMON CODE BLOCK--------------------------------------
            FnAssgnEvToStr(strXml, ColnEntVar, ds)
            '---------This code should be called after FnAssgnEvToStr in all methods-
            objXMLMsg.FuncGetXMLString(strXml, ColnEntVar, dsRtn, strerrmsg, _ScrXmlSchema)

            strScrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evScrId") 'Screen Id
            strUsrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evUsrId") 'Login id
            strOPRTN = objBSyGen.FnRtnEntColValue(ColnEntVar, "evOprtnTag") 'Operation Mode
            StrMnuId = objBSyGen.FnRtnEntColValue(ColnEntVar, "evMnuId") 'Menu Id
            StrBrId = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBrId") 'Branch Id
            strLogDtTime = objBSyGen.FnRtnEntColValue(ColnEntVar, "evDateTime") 'Login date and time
            strlang = objBSyGen.FnRtnEntColValue(ColnEntVar, "evUsrBrwLang") 'Login Language
            StrOprBrId = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBrID")
            strUnqID = strUsrID + StrMnuId + strLogDtTime
            strconn = objBConfg.GetCnStr
            objtxn.FuncCreateConnection(strUnqID, strconn)
            objBL.ScrXmlSchema = _ScrXmlSchema

            Dim StrScrMnFld As String = "INT_tAcctMst"
            Dim strScrMnVal As String = dsRtn.Tables(0).Rows(0).Item("BankCode")
            BnkID = dsRtn.Tables("TBLCONTROL").Rows(0).Item("BankCode")
            StrScrMnFld = dsRtn.Tables(0).TableName
            Dim strDelXML As String = objTDll.FnDSToXML(dsRtn)
            ' As with reject, "-1" from the DAL means failure (E001 and a rollback), and any other
            ' answer leads to P002 and a commit. An exception skips both, and the Finally block
            ' only closes the connection.
            strLclRet = objDAL.FnDeleteBankMst(strUnqID, BnkID, strDelXML)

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
        Catch
            Throw
        Finally
            objtxn.FuncCloseConnection(strUnqID)
        End Try
    End Function

    Private Function FnAssignDescrFlds(ByVal ds As DataSet)
        Try
            Dim DsTmp As New DataSet
            Dim StrRet() As String

            If StrRet(0) = "-1" Then
                DsTmp = objTheDll.FnXMLToDS(StrRet(1))
                ' DBrID and DSellerCode are added together, guarded only by the DBrID check.
                If Not ds.Tables("FAM_tMasterCreation").Columns.Contains("DBrID") Then
                    ds.Tables("FAM_tMasterCreation").Columns.Add("DBrID")
                    ds.Tables("FAM_tMasterCreation").Columns.Add("DSellerCode")
                End If


                ds.Tables("LON_tInstEnt").Rows(0).Item("DBrID") = DsTmp.Tables(0).Rows(0).Item("BrName")
                ds.Tables("LON_tInstEnt").Rows(0).Item("DSellerCode") = DsTmp.Tables(0).Rows(0).Item("SellerCode")
            End If
        Catch ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Returns list items as XML for strPurpose. FnAssgnEvToStr parses strxml into ds and builds
    ''' the space-free key, a connection is opened with it, and ObjWELNONO.FnRtnListItem runs with
    ''' parameter names in arr and values in ArrVal, matched by position.
    ''' </summary>
    Public Function FnRtnListItem(ByVal strPurpose As String, ByVal strxml As String) As String

        Try

            Dim arr As New Collection, ArrVal As New Collection
            Dim dsrtn As New DataSet
            FnAssgnEvToStr(strxml, ColnEntVar, ds)

            objtxn.FuncCreateConnection(strUnqID, strconn)
            ' Only LCharge passes a parameter: @P_PrdID from row 0 of CUS_tShrAcctMst, or "Manual"
            ' when that row is missing or its PrdID is DBNull. Example: a table with the column
            ' but no rows gives "Manual". Without the PrdID column, strPrdId keeps the field's
            ' earlier value.
            If strPurpose = "LCharge" Then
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
                arr.Add("@P_PrdID")
                ArrVal.Add(strPrdId)
            End If

            ObjWELNONO.FuncInitComp()
            DsObj = ObjWELNONO.FnRtnListItem(strUnqID, strPurpose, ArrVal, arr)
            FnRtnListItem = objTDll.FnDSToXML(DsObj)
            FnRtnListItem = FnRtnListItem

        Catch ex As Exception
            Throw
        Finally
            ' strUnqID is unchanged since the create call, so the same connection is closed.
            objtxn.FuncCloseConnection(strUnqID)
        End Try
    End Function
#End Region

#Region " Common Code "


    ''' <summary>
    ''' Answers a UI event by writing a script string into evOMSplValue and returning the shared
    ''' strLclRet array, with element 0 set to "-1" and element 1 the rebuilt XML.
    ''' </summary>
    Public Function FnCallFrmUIEvent(ByVal xmlstr As String, ByVal ctrlname As String, ByVal Eventname As String, Optional ByVal AllowOverride As Boolean = False)

        Try
            Dim dsDtls As New DataSet
            Dim dsRemarks As New DataSet
            Dim Remark_FldVal As String
            Dim strcriteria As String
            Dim dsAdvDet As New DataSet
            Dim dsDetl As New DataSet, dsupd As DataSet
            Dim StrTermRet(2) As String
            Dim dsRetvals As New DataSet
            Dim DsSellerMst As New DataSet
            Dim dsReturn As New DataSet
            Dim StrSchRet(2) As String
            Dim DsSchedule As New DataSet
            Dim strMetfld As String, strsmymonths As String, strdisbursamt As String, StrDispFld As String

            ''-----------------COMMON CODE BLOCK--------------------------------------
            strLclRet(0) = "-1"

            FnAssgnEvToStr(xmlstr, ColnEntVar, ds)


            Dim strRet() As String
            Dim strScreenXML, strModifyXML As String, StrConss As String
            ReDim strRet(2)

            ' Parses into the local dsReturn. The reply below serialises the field dsRtn, so it
            ' carries the DataSet left by the last entry call on this instance.
            objXMLMsg.FuncGetXMLString(xmlstr, ColnEntVar, dsReturn, strerrmsg, _ScrXmlSchema)
            Dim strUsrLogID As String = objBSyGen.FnRtnEntColValue(ColnEntVar, "evUsrId")
            StrMnuId = objBSyGen.FnRtnEntColValue(ColnEntVar, "evMnuId")
            Dim strLogDt As String = objBSyGen.FnRtnEntColValue(ColnEntVar, "evLogDt")
            Dim strDateTime As String = objBSyGen.FnRtnEntColValue(ColnEntVar, "evDateTime")
            Dim StrBussnsDt As String = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBusnsDt")
            strlang = objBSyGen.FnRtnEntColValue(ColnEntVar, "evUsrBrwLang")
            strOPRTN = objBSyGen.FnRtnEntColValue(ColnEntVar, "evOprtnTag")
            ' Rebuilt without space removal, as in FnSetToDB; the connection below and the close
            ' in Finally use this form.
            strUnqID = strUsrLogID + StrMnuId + strDateTime
            strconn = objBConfg.GetCnStr
            objtxn.FuncCreateConnection(strUnqID, strconn)

            Dim jscript As String

            Dim strscript As String

            '' popup Address screen click

            strscript = "&lt;script language='javascript'&gt;var objAdd=new Object(); var argobject=new Object();argobject.stroprtntag= ' + strmode + ' ; argobject.str=document.getElementById('HDNintparameters').value; argobject.param='A'; objAdd=window.showModalDialog('/Includes/IntParam.aspx',argobject, 'dialogHeight:515px; dialogWidth:415px; edge:Sunken;directories=no;center: Yes;help: no;scrollbars=no; resizable: No; status: no;toolbar=no;menubar=no;location=no; modal=yes;titlebar=no;');document.getElementById('HDNintparameters').value=objAdd.str;&lt;/script&gt;"

            ' The script goes back in evOMSplValue with its angle brackets stored as &lt; and
            ' &gt;. It round-trips HDNintparameters through a modal IntParam.aspx dialog with
            ' param 'A'.
            objBSyGen.FnChngEntColValues(ColnEntVar, "evOMSplValue", strscript)

            '-----------------COMMON CODE BLOCK--------------------------------------


            strRet(0) = "-1"

            strLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg)
            Return strLclRet
        Catch
            Throw
        Finally
            objtxn.FuncCloseConnection(strUnqID)
        End Try

    End Function

    ''' <summary>
    ''' Writes enable, visible, read-only, row-hide and clear flags for a fixed set of seventeen
    ''' controls as new rows in the TBLOMTASK table of ds, through FnTaskGroup. The table must
    ''' already exist with its columns, as FntaskMember builds it.
    ''' </summary>
    Public Function Fntask(ByVal ds As DataSet, Optional ByVal strmode As String = "", Optional ByVal strCons As String = "I") As DataSet
        Try
            Dim blnEdit As Boolean = False

            If strmode = "U" Then strmode = "ReadOnly"
            If strmode = "H" Then strmode = "ReadOnly"

            ' AM adds TXTConstCode and TXTPrdID rows first. AM is not ReadOnly, so the editable
            ' branch below also runs.
            If strmode = "AM" Then


                FnTaskGroup(ds, "TXTConstCode", "y", "y", "y", "n", "n", , True)
                FnTaskGroup(ds, "TXTPrdID", "y", "y", "y", "n", "n", , True)


            End If

            ' Flag patterns in FnTaskGroup order (enable, visible, read-only, row-hide, clear):
            ' editable with strCons "I" gives y,y,n,n,n; editable otherwise n,n,n,y,n; ReadOnly
            ' with "I" n,y,y,n,n; ReadOnly otherwise n,n,y,y,n. Example: strmode "H" with strCons
            ' "I" gives seventeen rows of n,y,y,n,n.
            If Not strmode = "ReadOnly" Then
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
            Else    'ReadOnly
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

    ''' <summary>
    ''' Rebuilds TBLOMTASK from scratch and fills control flags chosen by strCusType and strmode.
    ''' </summary>
    Public Function FntaskMember(ByVal ds As DataSet, Optional ByVal strCusType As String = "", Optional ByVal strmode As String = "") As DataSet
        Try
            Dim blnEdit As Boolean = False
            Dim dr As DataRow
            Dim dc As System.Data.DataColumnCollection
            ' DataTableCollection.Remove by name throws ArgumentException when ds has no
            ' TBLOMTASK, so the DataSet passed in must already hold that table.
            ds.Tables.Remove("TBLOMTASK") 'CAUTION: Don't delete this table if ds contains any tables other than TBLOMTASK
            ds.Tables.Add("TBLOMTASK")
            ' The blank row is added before the columns, so all its values are DBNull, and
            ' FnTaskGroup with IsNewDataRow appends after it, leaving row 0 without a control id.
            ' Example: Rows.Count of 1 gives i = 0 + 1 = 1, so the first control lands in row 1.
            dr = ds.Tables("TBLOMTASK").NewRow() : ds.Tables("TBLOMTASK").Rows.Add(dr)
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
            Dim strRel As String = ""
            ' Mem and NonMem are the only values that produce rows; any other strCusType leaves
            ' just the blank row.
            If strCusType = "Mem" Then
                strRel = "ShowMemDet"
            ElseIf strCusType = "NonMem" Then
                strRel = "HideMemDet"
            Else
                strRel = ""
            End If
            If strmode = "U" Then strmode = "ReadOnly"
            If strmode = "H" Then strmode = "ReadOnly"
            If strRel = "ShowMemDet" Then
                If strmode = "ReadOnly" Then
                    FnTaskGroup(ds, "TXTAltID", "n", "y", "n", "n", "n", , True)
                    FnTaskGroup(ds, "TXTPrdID", "n", "y", "n", "n", "n", , True)
                    FnTaskGroup(ds, "LBLAcctID", "n", "y", "y", "n", "n", , True)
                    FnTaskGroup(ds, "CBOWhetherRepatriate", "n", "y", "y", "n", "n", , True)
                    FnTaskGroup(ds, "CBOAcctCyID", "n", "y", "n", "n", "n", , True)
                    FnTaskGroup(ds, "CKLChargeId", "n", "y", "n", "n", "n", , True)
                    ' Needs CUS_tShrAcctMst with a row in ds. Only the exact value "Yes" shows the
                    ' six related controls; any other value hides their rows with row-hide "y".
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
                    ' The editable form of the same controls: enable is "y" instead of "n", with
                    ' the same visibility rules.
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
            ElseIf strRel = "HideMemDet" Then

                ' NonMem hides every listed control (visible "n", row-hide "y") whatever strmode
                ' is.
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

#Region " Page specific functions "

#Region " Page Definitions "

    ''' <summary>
    ''' This property is used to pass SCREEN XML SCHEMA
    ''' </summary>
    ''' <value>Full Path of screen XML</value>
    ''' <remarks></remarks>
    Public Property ScrXmlSchema() As String
        Get
            Return _ScrXmlSchema
        End Get
        Set(ByVal value As String)
            _ScrXmlSchema = value
        End Set
    End Property

    ''' <summary>
    ''' This property is used to accept SCREEN Caption to be shown
    ''' </summary>
    ''' <value>Function Screen Code</value>
    ''' <remarks>used for showing correct screen in FN_SCREEN code</remarks>
    Public Property ScrXmlCaption() As String
        Get
            Return _ScrXmlCaption
        End Get
        Set(ByVal value As String)
            _ScrXmlCaption = value
        End Set
    End Property

#End Region


#End Region

#Region " Seq No generator "
    ''' <summary>
    ''' Returns the next value of the sequence named by Purpose as a string. An empty answer from
    ''' GetCurrentValue leads to InitializeSeqProperties and a GetNextValue call with strPrefx and
    ''' strSuffx; any other answer leads to GetNextValue with strlocation. Either answer is XML
    ''' whose table 0, row 0, column Value is returned.
    ''' </summary>
    Public Function FnSeqNoGen(ByVal strUnqID As String, ByVal Purpose As String, ByVal strlocation As String, Optional ByVal strPrefx As String = "", Optional ByVal strSuffx As String = "") As String
        Try
            With objseq
                'first call call the get_current value

                Dim strcurrentvalue As String = .GetCurrentValue(strUnqID, Purpose, "")
                If Not strcurrentvalue = "" Then
                    'there is an old value present

                    Dim NewValue As String = .GetNextValue(strUnqID, Purpose, strlocation)

                    Return objTDll.FnXMLToDS(NewValue).Tables(0).Rows(0).Item("Value")

                Else
                    'first call to this purpose
                    .InitializeSeqProperties(strUnqID, Purpose, 1, 1, "", "", 1, , , , "", 0)
                    Dim strr As String = .GetNextValue(strUnqID, Purpose, strPrefx, strSuffx)
                    Return objTDll.FnXMLToDS(strr).Tables(0).Rows(0).Item("Value")

                End If
            End With

        Catch
            Throw

        End Try
    End Function
#End Region

#Region " Task Managing Functions "

    ''' <summary>
    ''' Writes one control's flags into TBLOMTASK. With IsNewDataRow a new row is appended;
    ''' otherwise the last existing row is overwritten. Each omitted flag, and an omitted
    ''' FocusToCtlID, is written as "".
    ''' </summary>
    Public Function FnTaskGroup(ByRef dsTask As DataSet, ByVal CtlID As String, Optional ByVal yRnEnable As Char = Nothing, _
         Optional ByVal yRnVisible As Char = Nothing, _
         Optional ByVal yRnReadOnly As Char = Nothing, _
         Optional ByVal yRnRowHide As Char = Nothing, _
         Optional ByVal yRnClearCtl As Char = Nothing, _
         Optional ByVal FocusToCtlID As String = Nothing, _
         Optional ByVal IsNewDataRow As Boolean = False)

        Try
            Dim i As Integer
            ' i starts at the last row index. On an empty table that is -1, so a call without
            ' IsNewDataRow throws.
            i = dsTask.Tables("TBLOMTASK").Rows.Count - 1

            If IsNewDataRow = True Then
                i += 1
                ' i now equals Rows.Count, so this test holds on every IsNewDataRow call and a row
                ' is always added. Example: with 3 rows, i = 3, a fourth row is added, and it is
                ' written at index 3.
                If dsTask.Tables("TBLOMTASK").Rows.Count <= i Then
                    Dim dr As DataRow
                    dr = dsTask.Tables("TBLOMTASK").NewRow() : dsTask.Tables("TBLOMTASK").Rows.Add(dr)
                End If
            End If

            dsTask.Tables("TBLOMTASK").Rows(i).Item("CTLID") = CtlID
            ' A Char parameter left out is Nothing, the null character, which compares equal to
            ' Nothing; a passed "y" or "n" string arrives as its first character.
            If yRnEnable <> Nothing Then dsTask.Tables("TBLOMTASK").Rows(i).Item("ENABLE") = yRnEnable Else dsTask.Tables("TBLOMTASK").Rows(i).Item("ENABLE") = ""
            If yRnVisible <> Nothing Then dsTask.Tables("TBLOMTASK").Rows(i).Item("VISIBLE") = yRnVisible Else dsTask.Tables("TBLOMTASK").Rows(i).Item("VISIBLE") = ""
            If yRnReadOnly <> Nothing Then dsTask.Tables("TBLOMTASK").Rows(i).Item("READONLY") = yRnReadOnly Else dsTask.Tables("TBLOMTASK").Rows(i).Item("READONLY") = ""
            If yRnRowHide <> Nothing Then dsTask.Tables("TBLOMTASK").Rows(i).Item("ROWHIDE") = yRnRowHide Else dsTask.Tables("TBLOMTASK").Rows(i).Item("ROWHIDE") = ""
            If yRnClearCtl <> Nothing Then dsTask.Tables("TBLOMTASK").Rows(i).Item("CLEARCTL") = yRnClearCtl Else dsTask.Tables("TBLOMTASK").Rows(i).Item("CLEARCTL") = ""
            If FocusToCtlID <> Nothing Then dsTask.Tables("TBLOMTASK").Rows(i).Item("FOCUSTOCTRL") = FocusToCtlID Else dsTask.Tables("TBLOMTASK").Rows(i).Item("FOCUSTOCTRL") = ""

        Catch
            Throw
        End Try

    End Function

#End Region

#Region " Page Specific Group,Add,Approve,Modify,Reject Codes "

#End Region

#Region " GROUP CREATION and ASSIGNMENT "


    ''' <summary>
    ''' Takes the next value for strPurpose at branch strBrID and passes it to SetNextValue,
    ''' returning SetNextValue's Value instead when its Changed column is not "0". If the first
    ''' answer has no table or no row, the function ends without a Return and yields Nothing.
    ''' </summary>
    Private Function FnSetAutoNum(ByVal strUnqID As String, ByVal strPurpose As String, ByVal strBrID As String)

        Try
            Dim dsCls As New DataSet, dsSetSeq As New DataSet
            Dim Strinv As String
            With objseq

                dsCls = objTDll.FnXMLToDS(.GetNextValue(strUnqID, strPurpose, strBrID))

                If dsCls.Tables.Count > 0 Then
                    If dsCls.Tables(0).Rows.Count > 0 Then
                        Strinv = dsCls.Tables(0).Rows(0).Item("Value")
                        dsSetSeq = objTDll.FnXMLToDS(.SetNextValue(strUnqID, Strinv, strPurpose, "", strBrID))
                        ' Example: a next value of "17" with Changed "0" returns "17"; Changed "1"
                        ' with Value "18" returns "18".
                        If dsSetSeq.Tables(0).Rows(0).Item("Changed") <> "0" Then
                            Strinv = dsSetSeq.Tables(0).Rows(0).Item("Value")
                        End If
                        Return Strinv
                    End If
                End If
            End With
        Catch
            Throw
        Finally
        End Try
    End Function

    ''' <summary>
    ''' Reads the next value only, without SetNextValue, at the branch held in the StrBrId field,
    ''' which the entry points and FnChkChildApproval set. An answer with no row yields Nothing, and
    ''' one with no table throws.
    ''' </summary>
    Private Function FnGetAutoNum(ByVal strUnqID As String, ByVal strPurpose As String)

        Try
            Dim dsCls As New DataSet, dsSetSeq As New DataSet
            Dim Strinv As String
            With objseq


                dsCls = objTDll.FnXMLToDS(.GetNextValue(strUnqID, strPurpose, StrBrId))

                If dsCls.Tables(0).Rows.Count > 0 Then
                    Strinv = dsCls.Tables(0).Rows(0).Item("Value")
                    Return Strinv
                End If
            End With
        Catch
            Throw
        Finally
        End Try
    End Function

    ''' <summary>
    ''' Builds attribute-format XML from strAddsXml after adding audit and approval columns, chosen
    ''' by Oprtn, to its ITEMDET table. The approval check uses the strUnqID and StrMnuId fields
    ''' rather than a parameter.
    ''' </summary>
    Private Function FnAssignAddsToDS(ByVal Purp As String, ByVal KeyFldID As String, ByVal SubID As String, ByVal strAddsXml As String, ByVal AccessdDt As String, ByVal AccessdBy As String, ByVal Oprtn As String) As String
        Try
            Dim dsTmp As New DataSet
            Dim sqltrans As New DataTable, StrXmlOp As String
            Dim strretval() As String
            ReDim strretval(2)
            dsTmp = objTDll.FnXMLToDS(strAddsXml)
            If Oprtn = "NC" Or Oprtn = "GC" Then
                ' A FnChkApprv answer of "0" marks the record approved by "Auto" on AccessdDt; any
                ' other answer marks it unapproved with SENDTOEDIT "Y".
                strretval = objuna.FnChkApprv(strUnqID, StrMnuId)
                If strretval(0) = "0" Then
                    FnAssignToDS(dsTmp, "LSTAPPRVDBY", "Auto", "ITEMDET")
                    FnAssignToDS(dsTmp, "LSTAPPRVDDT", AccessdDt, "ITEMDET")
                    FnAssignToDS(dsTmp, "APPROVE", "Y", "ITEMDET")
                    FnAssignToDS(dsTmp, "REJECT", "N", "ITEMDET")
                    FnAssignToDS(dsTmp, "SENDTOEDIT", "N", "ITEMDET")
                Else
                    ' These empty strings add a column left as DBNull, or leave an existing value
                    ' as it was, since FnAssignToDS skips empty values.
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
                strretval = objuna.FnChkApprv(strUnqID, StrMnuId)
                If strretval(0) = "0" Then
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

            ' Every Oprtn, including values not listed above, gets CRTDBY and CRTDDT.
            FnAssignToDS(dsTmp, "CRTDBY", AccessdBy, "ITEMDET")
            FnAssignToDS(dsTmp, "CRTDDT", AccessdDt, "ITEMDET")

            StrXmlOp = objTDll.FnXMLInAttrFrmt(dsTmp)
            Return StrXmlOp
        Catch
            Throw
        End Try
    End Function

    ''' --------------------------------------------------------------------
    ''' Purpose <b>AddItem procedure for filling DataTable(s)</b>
    '''To add values to a DataSet table(s) columns
    ''' </summary>
    ''' <param name="DSet">Requires a DataSet variable which holds sets of tables</param>
    ''' <param name="ItmName">Name of the column to which the value to be assigned</param>
    ''' <param name="ItmVal">	Column value to be assigned</param>
    ''' <param name="TblNumber">	Number of the table in the dataset (optional default value is 0)</param>
    ''' <remarks>
    ''' This function provides the way of assigning values to table in the dataset
    ''' Depends on the existence of the columns, it creates new column with values
    ''' If already exist assigns the value to it
    ''' If the column is already for a table but for the current value it doesnt have,
    ''' ItmVal value column will be filled with the value and missing columns value 
    ''' will be left as BLANK or EMPTY
    '''</remarks>
    ''' --------------------------------------------------------------------
    Private Function FnAssignToDS(ByRef DSet As DataSet, ByVal ItmName As String, ByVal ItmVal As String, Optional ByVal TblNumber As String = "0")

        Try
            Dim j As Integer
            ' TblNumber is a string, so "ITEMDET" selects the table by name, and the default "0"
            ' selects a table named "0", not the first table.
            If Not DSet.Tables(TblNumber).Columns.Contains(ItmName) Then
                DSet.Tables(TblNumber).Columns.Add(ItmName, System.Type.GetType("System.String"))
                ' A new column gets the value in every row; an existing column gets it only in row
                ' inti, which stays 0. Example: with three rows, a new column has rows 0 to 2 set
                ' and an existing one only row 0. An empty value writes nothing.
                For j = 0 To DSet.Tables(TblNumber).Rows.Count - 1
                    If Not ItmVal = "" Then DSet.Tables(TblNumber).Rows(j).Item(ItmName) = ItmVal.ToString
                Next
            Else
                If Not ItmVal = "" Then DSet.Tables(TblNumber).Rows(inti).Item(ItmName) = ItmVal.ToString
            End If
        Catch
            Throw
        End Try

    End Function

    ''' --------------------------------------------------------------------
    ''' Purpose <b>AddItem procedure for filling DataTable(s)</b>
    ''' To add values to a single table in a DataSet
    ''' </summary>
    ''' <param name="DSet">DataSet which holds frequently required data</param>
    ''' <param name="ItmName">Name of the Column name to which the value to be assigned</param>
    ''' <param name="ItmVal">Column values to be assigned</param>
    ''' <remarks>This function takes care about the existence of columns.
    ''' If the column already exist it replaces the value, else creates new column
    ''' and assign the value
    '''</remarks>
    ''' --------------------------------------------------------------------
    Private Function FnAssignToDSAdd(ByRef DSet As DataSet, ByVal ItmName As String, ByVal ItmVal As String)
        Try
            ' Columns.Add throws DuplicateNameException when the column already exists, so this
            ' works for a new column only; the value goes to row 0 of table 0.
            DSet.Tables(0).Columns.Add(ItmName, System.Type.GetType("System.String"))
            DSet.Tables(0).Rows(0).Item(ItmName) = ItmVal.ToString
        Catch
            Throw
        End Try
    End Function

    Private Function FnAssignToDSApp(ByRef DSet As DataSet, ByVal strItmName As String, ByVal strItmVal As String, Optional ByVal StrTblNum As String = "0")
        Dim cnt As Boolean = False
        Try

            Dim i As Integer


            ' A linear scan looks for an exact ColumnName match, and a missing column is then
            ' added. The value is written to every row, unlike FnAssignToDS, which writes an
            ' existing column only in row inti, and an empty value writes nothing.
            For i = 0 To DSet.Tables(StrTblNum).Columns.Count - 1
                If DSet.Tables(StrTblNum).Columns(i).ColumnName = strItmName Then
                    cnt = True
                    Exit For
                End If
            Next

            If Not cnt Then DSet.Tables(StrTblNum).Columns.Add(strItmName, System.Type.GetType("System.String"))

            For i = 0 To DSet.Tables(StrTblNum).Rows.Count - 1
                If Not strItmVal = "" Then DSet.Tables(StrTblNum).Rows(i).Item(strItmName) = strItmVal.ToString
            Next


        Catch
            Throw
        Finally
        End Try

    End Function

#End Region

#Region "Dms Creations"


#End Region

End Class
End Namespace
