' Serves one data-entry screen for records of table CRT_tBDPSanction keyed by SI_No, plus helpers
' that read customer and share-account tables. It loads the page, fetches a record by operation
' tag, saves, approves, rejects and deletes, and answers pick-list and control events. Each public
' entry point first runs FnAssgnEvToStr, which parses the screen XML and fills shared fields such
' as strOPRTN, StrMnuId and strUnqID. strUnqID then names the connection and transaction held by
' objtxn, so that parse must come before any database call. Results come back as a string array:
' element 0 is a status, "-1" on success in most branches, and element 1 is the screen XML rebuilt
' from dsRtn with the messages gathered in strerrmsg. Fntask and FntaskMember describe control
' state as TBLOMTASK rows written through FnTaskGroup.
Imports WELNONOFRW.FRW.TTXMLMessage
Imports WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage
Imports System.Xml
Imports System.Xml.XPath
Imports WELNONOFRW.FRW.TTDeveloper
Imports System.IO
Imports TTDataAccess.FRW.TTDataAccess
Imports WELNONOFRW.FRW.TTDraft
Imports WELNONOFRW.FRW.TTConfig
Imports WELNONOFRW.FRW
Imports System.Data.DataRow
Imports System.Data.DataSet
Imports WELNONOFRW.FRW.TTAuditlog
Imports WELNONOFRW.FRW.TTSeqCreator
Imports WELNONOFRW.FRW.TTUnAuthorized
Namespace OM_INTACCTS
Partial Public Class OM_BDPSANC

    ''' <summary>
    ''' Supplies the connection string through GetCnStr. FnAssgnEvToStr stores it in strconn, and
    ''' every FuncCreateConnection call uses it.
    ''' </summary>
    Dim objBbkConfig As New CBS_Config.CBS_Config
    ''' <summary>
    ''' Business-layer object used only by FnFetchFrmDB for key validation and the existence check.
    ''' Each branch copies _ScrXmlSchema into it before use.
    ''' </summary>
    Dim objBL As New INTACCTS.BL.BL_BDPSANC
    Dim objdraft As New DAL_Draft
    ''' <summary>
    ''' objDAL and objadd are separate instances of the same data-access class. objDAL serves
    ''' insert, modify, approve, branch validation and the modify fetch. objadd serves only the view
    ''' fetch.
    ''' </summary>
    Dim objDAL As New DAL_INTACCTS.DAL_BDPSANC
    Dim ObjWELNONO As New WELNONO.DAL_WELNONO.clsWELNONO
    ''' <summary>
    ''' objTDll, objTheDll and objTTDepr are three StrManip instances used interchangeably for
    ''' DataSet/XML conversion and for reading message text by code and language.
    ''' </summary>
    Dim objTDll As New StrManip
    Dim objTheDll As New StrManip

    Dim objWELNONOGEN As New WELNONOGEN.clsWELNONOGEN
    ''' <summary>
    ''' Parses incoming screen XML into the event collection and a DataSet with FuncGetXMLString. It
    ''' rebuilds the outgoing XML with FuncSetXMLString and appends coded messages with
    ''' FuncAppendMessage.
    ''' </summary>
    Dim objXMLMsg As New TTXMLMessage.clsXMLMessage
    ''' <summary>
    ''' Holds connections and transactions by name. Every call passes strUnqID, so create, commit,
    ''' rollback and close in one request all act on the same entry.
    ''' </summary>
    Dim objtxn As New DAComCon
    Dim objsys As New DAL_WELNONO.clsWELNONO
    ''' <summary>
    ''' Sequence source for FnSeqNoGen, FnSetAutoNum and FnGetAutoNum. Each call passes strUnqID and
    ''' a purpose key.
    ''' </summary>
    Dim objseq As New DAComCon_SeqCreator
    ''' <summary>
    ''' objuna and objUnAuth are two instances of the same unauthorized-record class. objuna handles
    ''' insert, reject, approval check and delete. objUnAuth handles fetch and update of the stored
    ''' snapshot.
    ''' </summary>
    Dim objuna As New TTUnAuthorized
    Private objBSGen As New WELNONOGEN.clsWELNONOGEN
    Private objadd As New DAL_INTACCTS.DAL_BDPSANC


    Dim objTTDepr As New StrManip
    Dim objUnAuth As New TTUnAuthorized



    'Collection to hold event variables
    Private ColnEntVar() As Collection

    'Properties
    Private _ParentMnuId As String
    ''' <summary>
    ''' Schema text passed to every FuncGetXMLString call and copied into objBL. Callers set it
    ''' through ScrXmlSchema before using any entry point.
    ''' </summary>
    Private _ScrXmlSchema As String
    Private _ParentXML As String
    Private strScrChangXML As String

    ''' <summary>
    ''' Caption XML read through FnReadCaption to name the field inside a V002 message when a code
    ''' field is empty.
    ''' </summary>
    Private _ScrXmlCaption As String
    '-------------------------------------------------------------

    ' Parent Screen id Property - Added On 09.02.06

    Private _ParentScrId As String
    Private strCrtdBy As String
    Private StrMnuId As String
    Private strerrmsg1 As String
    ''' <summary>
    ''' Working dataset sent back to the screen. FuncGetXMLString refills it on each call, and the U
    ''' branch of the fetch replaces it entirely with the stored snapshot.
    ''' </summary>
    Private dsRtn As New Data.DataSet
    Private SelectedItems As String
    Private dsBy As New Data.DataSet
    ''' <summary>
    ''' Class-level dataset that most entry points fill through FnAssgnEvToStr. Some blocks declare
    ''' a local named ds that hides it inside that block.
    ''' </summary>
    Private ds As New Data.DataSet
    Private DsSel As New Data.DataSet
    Private StrChrgId As String
    Private dss As New Data.DataSet
    Private dsdraft As New Data.DataSet
    Private dsChrgTmp As New Data.DataSet
    Private strapprove As String
    Private dsnew As New Data.DataSet
    Private DsObj As New Data.DataSet
    Private dsAddRef As New Data.DataSet
    Private strPKID As String
    Private DRW As Data.DataRow
    ''' <summary>
    ''' Returned by the NC/GC and A branches of FnSetToDB. As a field it keeps element 0 from an
    ''' earlier call whenever a branch leaves that element unset.
    ''' </summary>
    Private StrRet(2) As String
    Private StrUnRet(2) As String
    Private StrAddRet(2) As String
    Private StrRetLcl(2) As String
    Private strChargeID(2) As String
    Private StrBrId As String
    Private strSlNo As String
    Private strScrID As String
    Private Ret(2) As String
    Private dsAdd As New Data.DataSet
    Private strchecksum As String
    Private dradd As Data.DataRow
    ''' <summary>
    ''' Commit flag shared by FnSetToDB and FnDeleteFrmDB: "-1" selects commit and any other value
    ''' selects rollback.
    ''' </summary>
    Private StrCommitFld As String
    Private RetDesc(2) As String
    Private stradd As String
    Private dsDesc As New Data.DataSet
    Private strCrtdDtTime As String
    Private strerrmsg As String
    Private strlang As String
    Private strTblName As String
    ''' <summary>
    ''' Operation tag read from evOprtnTag that selects the branch in FnSetToDB (NC, GC, A, R, MC)
    ''' and in FnFetchFrmDB (M, N, U, V).
    ''' </summary>
    Private strOPRTN As String
    ''' <summary>
    ''' Request key built as user id + menu id + date-time with every space removed. For example
    ''' "U1", "M7" and "1 2" give "U1M712". It names the objtxn connection and is passed to every
    ''' data-access call.
    ''' </summary>
    Private strUnqID As String
    ''' <summary>
    ''' Shared result array for FnSetToDB and FnCallFrmUIEvent. FnCallFrmUIEvent resets element 0 to
    ''' "-1" at entry, while FnSetToDB overwrites it in each handled branch.
    ''' </summary>
    Private strLclRet(2) As String
    Private strScrMnVal As String
    Private strMsgID As String
    Private strAppRet(2) As String
    Private StrFldNm, StrtblNm As String
    Private mode As String
    Private strconn As String
    Private strPrdId As String
    Private StrDispFld As String
    Private strSellerCode As String
    Private StrMsgParam As String
    Private strscreenxml As String
    Private StrOprBrId As String
    Private strtxnflag As String
    Private tranmode1 As Boolean
    Private tranmode2 As Boolean
    Private strScrMVal As String
    Private dssnew As New Data.DataSet
    Private dssupd As New Data.DataSet
    Private XMLSchema As String
    Private dsreturn As New Data.DataSet
    Private StrSelChkLstItems() As String
    ''' <summary>
    ''' inti is the loop index of the charge concatenation in FnCallFrmUIEvent. FnAssignToDS also
    ''' reads it as the row to update, so its last value carries between those methods.
    ''' </summary>
    Private inti, IntVald As Integer
    Private strScripCode As String
    Private strScripName As String
    Private stropbrid As String


    '-------------------------------------------------------------

    'Description:Method used read the data from XML   

    'Input:Screen XML
    'Output:DataSet
    'Created on:21/08/2009

    Public Function FnInitPage(ByVal strXml As String, Optional ByVal AllowOverride As Boolean = False) As String()

        ' The first parse, inside FnAssgnEvToStr, goes into the local dsInit and only fills the
        ' shared event fields. The second parse fills dsRtn, which becomes the returned page. No
        ' connection is opened here.
        Try
            Dim dsInit As New DataSet
            Dim strOut(2) As String
            dsInit.DataSetName = "DETAIL"
            'Filling dataset from XML  
            Call FnAssgnEvToStr(strXml, ColnEntVar, dsInit)
            'Updating to XmlMsg Class

            objXMLMsg.FuncGetXMLString(strXml, ColnEntVar, dsRtn, strerrmsg, _ScrXmlSchema)

            ' Success status is fixed because nothing here touches the database. Only a parse or
            ' serialization exception can end the call otherwise, and that is rethrown.
            strOut(0) = "-1"
            strOut(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg)
            Return strOut
        Catch
            Throw
        End Try

    End Function

    ''' <summary>
    ''' ParentScrId, ParentMnuId and ParentXML are plain stored values. No method in this class
    ''' reads them.
    ''' </summary>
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
    'Filling dataset from XML  
    Private Function FnAssgnEvToStr(ByVal strXML As String, ByRef Coln() As Collection, ByRef DS As DataSet)
        ' Writes the parsed data into DS (ByRef) and into the ColnEntVar field directly; callers
        ' pass that same field as Coln. Every entry point runs it first because strconn, strOPRTN
        ' and strUnqID must exist before objtxn or any branch test is used.
        Try
            'Updating to XmlMsg Class
            objXMLMsg.FuncGetXMLString(strXML, ColnEntVar, DS, strerrmsg, _ScrXmlSchema)
            'Make Connection string
            strconn = objBbkConfig.GetCnStr
            'Get Values from Event Collection 
            StrMnuId = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evMnuId")
            ' Creator, timestamp and language come from the event collection. strlang selects the
            ' message language for every FNReadResource call in the class.
            strCrtdBy = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evUsrId")
            strCrtdDtTime = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evDateTime")
            strlang = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evUsrBrwLang")
            strOPRTN = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evOprtnTag")
            StrOprBrId = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evBrId")
            strScrID = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evScrId")
            'Get Unique ID  
            strUnqID = strCrtdBy & StrMnuId & strCrtdDtTime
            ' Replace strips every space, for example "U1M71 2" becomes "U1M712", so the key
            ' carries no blanks into the connection name.
            strUnqID = Replace(strUnqID, " ", "")
        Catch ex As Exception
            Throw
            'Throw an exception
        End Try
    End Function


    '-------------------------------------------------------------

    'Description:Method used to save the record for the operations 
    '           NC(New Clear) / GC(Grid Clear) / A(Approve) / R(Reject) / MC(Modify Clear) 

    'Input:Screen XML 
    'Output:Return Array

    'Created on:23/09/2009

    Public Function FnSetToDB(ByVal strXml As String, ByVal AllowOverride As String) As String()
        ' Dispatches on strOPRTN. NC/GC insert, A approves, R rejects, and each of these returns
        ' from inside its branch. MC and any unmatched tag fall through to the shared return at
        ' the end. The Finally block always closes the connection.
        Try

            Dim strOut(2) As String
            Dim dsTemp As New DataSet
            Dim dsLcl As New DataSet
            Dim DsApp As New DataSet
            Dim strGrdTemp As String = "0"
            Dim StrTmp As String
            Dim dsupd As New DataSet
            ' The flag is set before any work so that only the Catch block can switch the Finally
            ' block to rollback.
            StrCommitFld = "-1"
            ' The same XML is parsed twice. ds is serialized below as the snapshot stored with the
            ' unauthorized record, while dsRtn supplies the record values and the rebuilt reply.
            Call FnAssgnEvToStr(strXml, ColnEntVar, ds)

            objXMLMsg.FuncGetXMLString(strXml, ColnEntVar, dsRtn, strerrmsg, _ScrXmlSchema)

            ' This local hides the field of the same name. It is read with the key "evBrID" and
            ' feeds only the unauthorized insert and update calls.
            Dim stropbrid As String = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evBrID")
            ' The first table of dsRtn must have at least one row; an empty table makes Rows(0)
            ' throw, and the Catch forces rollback.
            Me.strScrMnVal = Me.dsRtn.Tables(0).Rows(0).Item("SI_No")
            Dim strscreenid As String = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evScrId")
            Dim strlogdate As String = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evLogDt")
            Dim xml As String = objTDll.FnDSToXML(ds)
            Dim strUsrID As String = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evUsrId")
            ' Builds the screen key from SI_No repeated with a pipe. For example SI_No "15" gives
            ' "15|15".
            strScrMnVal = dsRtn.Tables(0).Rows(0).Item("SI_No") + "|" + dsRtn.Tables(0).Rows(0).Item("SI_No")
            ' strPrimVal and StrDispFld both take the SI_No of the CRT_tBDPSanction row. They key
            ' the unauthorized queue and the approval call.
            Dim strPrimVal As String = dsRtn.Tables("CRT_tBDPSanction").Rows(0).Item("SI_No")
            strTblName = dsRtn.Tables(0).TableName
            StrDispFld = dsRtn.Tables("CRT_tBDPSanction").Rows(0).Item("SI_No")

            ' Opens the connection under strUnqID. Every later commit, rollback and close in this
            ' method names the same key.
            tranmode1 = objtxn.FuncCreateConnection(strUnqID, strconn)
            ' Insert path: the branch name on the screen must pass bdp_FnIsValidBrId against the
            ' operating branch and menu before anything is written.
            If strOPRTN = "NC" Or strOPRTN = "GC" Then
                Dim strxml1 As String = objTDll.FnDSToXML(dsRtn)
                Dim strbrname As String = dsRtn.Tables(0).Rows(0).Item("branch_name")
                Dim blnValid As Boolean = objDAL.bdp_FnIsValidBrId(strUnqID, strbrname, StrOprBrId, StrMnuId)


                If blnValid = True Then
                    ' The insert result is replaced by the unauthorized-queue result on the next
                    ' line, so only FnInsertUnAuth decides between commit and rollback.
                    strLclRet = objDAL.FunCRT_sInsBDPSanction(strxml1, strUnqID)
                    strLclRet = objuna.FnInsertUnAuth(strUnqID, strscreenid, strPrimVal, stropbrid, "", strCrtdBy, strlogdate, xml)
                    If strLclRet(0) = "-1" Then
                        strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P006", "Process", objTDll.FNReadResource("P006", strlang, "MSG"), "")
                        objtxn.FuncCommitTransaction(strUnqID)
                    Else
                        StrRet(0) = "0"
                        strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P020", "Process", objTDll.FNReadResource("P006", strlang, "MSG"), "")
                        objtxn.FuncRollbackTransaction(strUnqID)
                    End If
                Else
                    ' A failed branch check writes nothing and returns the V012 validation message
                    ' in element 1.
                    strLclRet(0) = "0"
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "V012", "Validation", objTDll.FNReadResource("V012", strlang, "MSG"), "")

                End If
                ' Element 1 of the returned StrRet carries dsRtn and the appended message back to
                ' the screen.
                StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, Me.dsRtn, strerrmsg)
                Return StrRet
            ElseIf strOPRTN = "A" Then

                ' The record is serialized before approval because FnApprovepdcsanc receives the
                ' full screen data alongside the SI_No key.
                Dim strreqxml As String = objTDll.FnDSToXML(dsRtn)
                Dim unauthobj As New WELNONOFRW.FRW.TTUnAuthorized.TTUnAuthorized
                Dim ds As New DataSet
                Dim OBJstr As New StrManip
                Dim StrErr As String
                Dim lclRet() As String
                ' FnApprove returns a code in element 0. "1" continues to the data-access
                ' approval, "2" to "5" map to message codes below, and any other value adds no
                ' message.
                lclRet = unauthobj.FnApprove(strUnqID, StrMnuId, strPrimVal, StrOprBrId, strUsrID, strlogdate)

                If lclRet(0) = "1" Then
                    strLclRet = objDAL.FnApprovepdcsanc(strUnqID, StrDispFld, strreqxml)

                    ' For this data-access call a "-1" result leads to E001 and rollback, and any
                    ' other result to P003 and commit. This is the reverse of how other results in
                    ' this method are read.
                    If strLclRet(0) = "-1" Then
                        StrRet(0) = "0"
                        strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "E001", "Error", objTDll.FNReadResource("E001", strlang, "MSG"), "")
                        objtxn.FuncRollbackTransaction(strUnqID)
                    Else
                        StrRet(0) = "-1"
                        strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P003", "Process", objTDll.FNReadResource("P003", strlang, "MSG"), "")
                        objtxn.FuncCommitTransaction(strUnqID)
                    End If

                ElseIf lclRet(0) = "2" Then
                    ' The codes map "2"→P014, "3"→P007, "4"→V040 and "5"→P008. For example a
                    ' result of "3" appends the P007 text as a Process message and returns status
                    ' "0".
                    StrErr = "P014"
                ElseIf lclRet(0) = "3" Then
                    StrErr = "P007"
                ElseIf lclRet(0) = "4" Then
                    StrErr = "V040"
                ElseIf lclRet(0) = "5" Then
                    StrErr = "P008"
                End If
                ' StrErr stays Nothing when the code is "1" or unrecognised. VB treats Nothing as
                ' equal to "", so no extra message is added in that case.
                If StrErr <> "" Then
                    StrRet(0) = "0"
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, StrErr, "Process", OBJstr.FNReadResource(StrErr, strlang, "MSG"), "")
                End If
                StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg)


                Return StrRet

            ElseIf strOPRTN = "R" Then
                'for remark to be accepted on reject
                Dim Appact As String = "y"
                ' Both flags are passed as "y" to the second FnReject overload together with the
                ' rebuilt screen XML.
                Dim AppChildAct As String = "y"
                Dim ChkHistory As String
                Dim UnAuthRec() As String
                ChkHistory = FnIsHistory(strUnqID, StrMnuId, StrMnuId)
                ' Two rejects run in sequence, one keyed by menu, SI_No and branch and one
                ' carrying the screen XML. Only the second result decides commit or rollback.
                UnAuthRec = objuna.FnReject(strUnqID, StrMnuId, strPrimVal, StrOprBrId)
                'for remark to be accepted on reject
                UnAuthRec = objuna.FnReject(strUnqID, objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg), Appact, AppChildAct)
                ' "-1" from the reject appends P004 and commits. Anything else appends E002 and
                ' rolls back.
                If UnAuthRec(0) = "-1" Then
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P004", "Process", objTDll.FNReadResource("P004", strlang, "MSG"), "")
                    objtxn.FuncCommitTransaction(strUnqID)
                Else
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "E002", "Process", objTDll.FNReadResource("E002", strlang, "MSG"), "")
                    objtxn.FuncRollbackTransaction(strUnqID)
                End If
                ' The reject result array is returned with element 1 replaced by the screen XML.
                UnAuthRec(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg)
                Return UnAuthRec
            ElseIf strOPRTN = "MC" Then
                ' Modify path: the same branch check as the insert path, followed by a modify of
                ' the record.
                Dim strxml1 As String = objTDll.FnDSToXML(dsRtn)
                Dim strbrname As String = dsRtn.Tables(0).Rows(0).Item("branch_name")

                Dim blnValid As Boolean = objDAL.bdp_FnIsValidBrId(strUnqID, strbrname, StrOprBrId, StrMnuId)


                If blnValid = True Then
                    strLclRet = objDAL.FuncCRT_smodBDPSanction(strxml1, strUnqID)
                    ' The stored unauthorized snapshot is updated with the new screen data only
                    ' when fetching it by screen id and SI_No returns "-1".
                    strLclRet = objUnAuth.FnFetchFrmUnAuth(strUnqID, strscreenid, StrDispFld, StrOprBrId)
                    If strLclRet(0) = "-1" Then
                        strLclRet = objUnAuth.FnUpdateUnAuth(strUnqID, strscreenid, strPrimVal, stropbrid, strPrimVal, strxml1, strCrtdBy, strlogdate)
                    End If
                    ' Both outcomes append P001. Only the success path commits here, while the
                    ' other sets status "-1".
                    If strLclRet(0) = "-1" Then
                        strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P001", "Process", objTDll.FNReadResource("P001", strlang, "MSG"), "")
                        objtxn.FuncCommitTransaction(strUnqID)
                    Else
                        strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P001", "PROCESS", objTheDll.FNReadResource("P001", strlang, "MSG"), "")
                        strLclRet(0) = "-1"
                    End If
                Else
                    strLclRet(0) = "0"
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "V012", "Validation", objTDll.FNReadResource("V012", strlang, "MSG"), "")

                End If
            End If

            ' Reached by MC and by any tag not handled above. strLclRet is a field, so for an
            ' unhandled tag element 0 is whatever an earlier call left.
            strLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg)
            Return strLclRet

        Catch ex As Exception
            StrCommitFld = "0"
            Throw

        Finally
            ' Within this method StrCommitFld is set to "-1" at the start and changed only by an
            ' exception. Finally therefore takes the commit path on every exit, including after a
            ' branch has already rolled back, and the rollback path after an exception.
            If StrCommitFld = "-1" Then
                objtxn.FuncCommitTransaction(strUnqID)
            Else
                objtxn.FuncRollbackTransaction(strUnqID)
            End If
            objtxn.FuncCloseConnection(strUnqID)
        End Try
    End Function

    '-------------------------------------------------------------------------------------


    'Description:Method used to check child available for a record
    'Input:string unquid,string ds,ref string[] strLclRet
    'Output:string[]
    'Created on:23/09/2009

    Public Function FnChkChildApproval(ByVal strUnqID As String, ByVal ds As DataSet, ByRef strLclRet() As String) As String()
        ' Reads the business date, branch, product and account from CUS_tCusMst and
        ' CUS_tShrAcctMst. Either table missing or empty makes these reads throw.
        Try
            Dim strReturn(2) As String
            Dim typeerror As Integer
            Dim intcnt As Integer
            Dim dtrow As DataRow
            Dim strBusnsDt As String
            Dim strErrorNo As String
            Dim struntauthinner As String
            Dim strCusID As String
            strBusnsDt = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evBusnsDt")
            StrBrId = ds.Tables("CUS_tCusMst").Rows(0).Item("BrID")
            strPrdId = ds.Tables("CUS_tShrAcctMst").Rows(0).Item("PrdID")
            strCusID = ds.Tables("CUS_tShrAcctMst").Rows(0).Item("AcctID")

            ' An incoming status of "0" means element 1 holds message text, which becomes the
            ' starting strerrmsg.
            If strLclRet(0) = "0" Then
                strerrmsg = strLclRet(1)
            End If

            Dim strChkDepndChild As String

            Dim strChkFinancialChild As String
            Dim dsChkProductChild As New DataSet

            ' Each result row carries ERRORNO and VALUE. The text for ERRORNO is merged with VALUE
            ' by FnAssgnMsgParam and appended as an ERROR message. strLclRet(1) is refreshed on
            ' every pass, so it ends holding all of them.
            If strReturn(0) = "0" Then
                dsChkProductChild = objTDll.FnXMLToDS(strReturn(1))
                typeerror = dsChkProductChild.Tables(0).Rows.Count - 1
                For intcnt = 0 To typeerror
                    strLclRet(0) = strReturn(0)
                    strerrmsg1 = objTDll.FNReadResource(dsChkProductChild.Tables(0).Rows(intcnt).Item("ERRORNO"), strlang, "MSG")
                    Dim struserparam As String = FnAssgnMsgParam(dsChkProductChild.Tables(0).Rows(intcnt).Item("VALUE"), strerrmsg1)
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, dsChkProductChild.Tables(0).Rows(intcnt).Item("ERRORNO"), "ERROR", struserparam, "")
                    strLclRet(1) = strerrmsg

                Next

            End If

        Catch
            Throw
        End Try
    End Function
    '-------------------------------------------------------------------------------------

    'Description:Method used to fetch the record for the operations 
    '           M(Modify) / N(New) / U(UnAuthorized) / V(View) 

    'Input:Screen XML 
    'Output:Return Array

    'Created on:23/09/2009

    Public Function FnFetchFrmDB(ByVal strXml As String, ByVal AllowOverride As Boolean) As String()

        ' Read-only fetch by operation tag: M loads a record for editing, N proposes a new SI_No,
        ' U loads an unauthorized snapshot, and V loads a record for viewing. No transaction is
        ' begun, and the Finally block only closes the connection.
        Try

            Dim strOut(2) As String
            Dim strRowVersion As String
            Dim strChkSum As String


            Call FnAssgnEvToStr(strXml, ColnEntVar, ds)

            objXMLMsg.FuncGetXMLString(strXml, ColnEntVar, dsRtn, strerrmsg, _ScrXmlSchema)


            ' Fetch keys come from the SI_No of the first row of CRT_tBDPSanction. An empty table
            ' throws before the connection opens.
            Me.strScrMnVal = Me.dsRtn.Tables(0).Rows(0).Item("SI_No")
            Dim stradd As String = Me.dsRtn.Tables("CRT_tBDPSanction").Rows(0).Item("SI_No")
            strTblName = dsRtn.Tables(0).TableName
            StrDispFld = dsRtn.Tables("CRT_tBDPSanction").Rows(0).Item("SI_No")

            tranmode1 = objtxn.FuncCreateConnection(strUnqID, strconn)


            ' Modify first runs FuncSAM_bdpsanc_Chk on the SI_No. "0" returns the V015 message
            ' with status "0"; otherwise the full record is loaded.
            If strOPRTN = "M" Then
                objBL.ScrXmlSchema = Me._ScrXmlSchema
                strOut = objDAL.FuncSAM_bdpsanc_Chk(strUnqID, stradd)
                If strOut(0) = "0" Then
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "V015", "PROCESS", objTTDepr.FNReadResource("V015", strlang, "MSG"), "")
                    strOut(0) = "0"
                Else
                    strOut = objDAL.FuncCRT_sViewModBDPSanction(strUnqID, stradd, AllowOverride)
                    dsAdd = New DataSet
                    ' The returned XML holds its row in a table named "table". DataSet name lookup
                    ' ignores case when the name is unambiguous, so "table" and "Table" reach the
                    ' same table.
                    dsAdd = objTDll.FnXMLToDS(strOut(1))
                    ' Copies nine stored columns into the screen row. A column absent from either
                    ' side throws.
                    dsRtn.Tables("CRT_tBDPSanction").Rows(0).Item("SI_No") = dsAdd.Tables("table").Rows(0).Item("SI_No")
                    dsRtn.Tables("CRT_tBDPSanction").Rows(0).Item("Branch_Name") = dsAdd.Tables("table").Rows(0).Item("Branch_Name")
                    dsRtn.Tables("CRT_tBDPSanction").Rows(0).Item("Date_Of_Receipt") = dsAdd.Tables("table").Rows(0).Item("Date_Of_Receipt")
                    dsRtn.Tables("CRT_tBDPSanction").Rows(0).Item("No_Of_Ac_Sanctioned") = dsAdd.Tables("table").Rows(0).Item("No_Of_Ac_Sanctioned")
                    dsRtn.Tables("CRT_tBDPSanction").Rows(0).Item("Amount") = dsAdd.Tables("table").Rows(0).Item("Amount")
                    dsRtn.Tables("CRT_tBDPSanction").Rows(0).Item("Monthname") = dsAdd.Tables("table").Rows(0).Item("Monthname")
                    dsRtn.Tables("CRT_tBDPSanction").Rows(0).Item("Yearname") = dsAdd.Tables("table").Rows(0).Item("Yearname")
                    dsRtn.Tables("CRT_tBDPSanction").Rows(0).Item("Verified_On") = dsAdd.Tables("table").Rows(0).Item("Verified_On")
                    dsRtn.Tables("CRT_tBDPSanction").Rows(0).Item("Remarks") = dsAdd.Tables("table").Rows(0).Item("Remarks")
                    strOut(0) = "-1"
                End If
            ElseIf strOPRTN = "N" Then
                objBL.ScrXmlSchema = Me._ScrXmlSchema
                ' The new number is drawn under purpose "BDPS001" using the StrBrId field, which
                ' this method does not set. The branch used is the value an earlier call left, or
                ' Nothing.
                dsRtn.Tables("CRT_tBDPSanction").Rows(0).Item("SI_No") = FnGetAutoNum(strUnqID, "BDPS001")
                strOut(0) = "-1"

            ElseIf strOPRTN = "U" Then
                ' The unauthorized record key comes from HDU_PK_ID in TBLCONTROLDEF.
                Dim ChildCont As String = dsRtn.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID")
                Dim Autoout() As String
                Autoout = objUnAuth.FnGETUnAuth(strUnqID, ChildCont)
                If Autoout(0) = "-1" Then
                    ' Decoding takes two steps: the first cell of the returned table holds a
                    ' second XML document, and that inner document becomes dsRtn.
                    dsRtn = objTDll.FnXMLToDS(Autoout(1))
                    dsRtn = objTDll.FnXMLToDS(dsRtn.Tables(0).Rows(0).Item(0))
                    strOut(0) = "-1"
                Else
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "V017", "PROCESS", objTTDepr.FNReadResource("V017", strlang, "MSG"), "")
                    strOut(0) = "0"

                End If

            ElseIf strOPRTN = "V" Then
                objBL.ScrXmlSchema = Me._ScrXmlSchema
                ' Key validation gets ds serialized, and a "0" result returns at once with its own
                ' message XML, skipping the rebuild at the end.
                strLclRet = objBL.FnKeyvaldtn(strUnqID, objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg))
                If strLclRet(0) = "0" Then
                    strOut(0) = strLclRet(0)
                    strOut(1) = strLclRet(1)
                    Return strOut
                End If

                '>>>>>>>>>>>>>>>Check Record Already Exist Or Not
                If strLclRet(0) = "-1" Then
                    ' The existence check gets dsRtn. A "0" result returns status "1", a value
                    ' distinct from "0" and "-1", so the caller can tell this case apart.
                    strLclRet = objBL.FnChkExists(strUnqID, objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg))
                    If strLclRet(0) = "0" Then
                        strOut(1) = strLclRet(1) 'Assign the error output to out parameter 
                        strOut(0) = "1" 'Record already exists
                        Return strOut
                    End If


                    '>>>>>>>>>>>>For Check Record Locked By Other User
                    strOut = objadd.FuncCRT_sViewSBDPSanction(strUnqID, stradd, AllowOverride)



                    DsSel = objTDll.FnXMLToDS(strOut(1))
                    If DsSel.Tables.Contains("Table") Then
                        If DsSel.Tables("Table").Rows.Count > 0 Then

                            ' Copies the same nine columns as the modify path, taken from the
                            ' first table of the result.
                            dsRtn.Tables("CRT_tBDPSanction").Rows(0).Item("SI_No") = DsSel.Tables(0).Rows(0).Item("SI_No")
                            dsRtn.Tables("CRT_tBDPSanction").Rows(0).Item("Branch_Name") = DsSel.Tables(0).Rows(0).Item("Branch_Name")
                            dsRtn.Tables("CRT_tBDPSanction").Rows(0).Item("Date_Of_Receipt") = DsSel.Tables(0).Rows(0).Item("Date_Of_Receipt")
                            dsRtn.Tables("CRT_tBDPSanction").Rows(0).Item("No_Of_Ac_Sanctioned") = DsSel.Tables(0).Rows(0).Item("No_Of_Ac_Sanctioned")
                            dsRtn.Tables("CRT_tBDPSanction").Rows(0).Item("Amount") = DsSel.Tables(0).Rows(0).Item("Amount")
                            dsRtn.Tables("CRT_tBDPSanction").Rows(0).Item("Monthname") = DsSel.Tables(0).Rows(0).Item("Monthname")
                            dsRtn.Tables("CRT_tBDPSanction").Rows(0).Item("Yearname") = DsSel.Tables(0).Rows(0).Item("Yearname")
                            dsRtn.Tables("CRT_tBDPSanction").Rows(0).Item("Verified_On") = DsSel.Tables(0).Rows(0).Item("Verified_On")
                            dsRtn.Tables("CRT_tBDPSanction").Rows(0).Item("Remarks") = DsSel.Tables(0).Rows(0).Item("Remarks")


                            objWELNONO.FnReturnRecStatusEnt(strUnqID, strlang, StrMnuId, Me.strScrMnVal, Me.ColnEntVar, Me.strOPRTN, Me.StrOprBrId, "Y", "N")
                            If StrRetLcl(0) = "-1" Then
                                dsRtn = objTDll.FnXMLToDS(StrRetLcl(1))
                            End If

                            strOut(0) = "-1"
                        End If
                    Else
                        ' A result with no "Table" appends P019 and returns status "0".
                        strOut(0) = "0"
                        strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P019", "PROCESS", objTDll.FNReadResource("P019", strlang, "MSG"), "")
                    End If

                End If

            End If

            'Send Control back to the page with error message or success message
            strOut(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg)

            ' Every branch that reaches here rebuilds element 1 from dsRtn, so in the U path the
            ' reply is the stored snapshot, not the posted screen.
            Return strOut

        Catch
            Throw
            'Throw an exception

        Finally

            'Close transaction
            objtxn.FuncCloseConnection(strUnqID)

        End Try

    End Function

    '-------------------------------------------------------------------------------------

    'Description:Method used to delete data in the transaction tables  
    '                GROUP DELETION  and SINGLE DELETION
    'Input: Screen XML,unique ID,bYesno as boolean
    'Output:Return Array
    'Created on:23/09/2009

    Public Function FnDeleteFrmDB(ByVal strXml As String, Optional ByVal AllowOverride As Boolean = False) As String()
        ' Set True right after BeginTransaction and cleared as soon as an explicit commit or
        ' rollback runs. The Finally block therefore rolls back only when an exception falls
        ' between those two points.
        Dim bRollback As Boolean
        Try

            Dim strOut(2) As String
            Dim strOutLocal(2) As String

            ' With strOut(0) at "-1" and strYesNo fixed at "-1", control goes through the outer
            ' branch to the FnDelUnAuthRecs call in its second part.
            strOut(0) = "-1"
            strOutLocal(0) = "-1"

            Dim Alldel As New DataSet
            Dim strValidmsg As String
            Dim strValidType As String
            Dim strYesNo As String = "-1"
            'Now Delete Parent and Child
            StrCommitFld = "-1"
            Call FnAssgnEvToStr(strXml, ColnEntVar, ds)
            ' Builds the delete key as "BrId|CusID", for example "01" and "77" give "01|77". It is
            ' written into TBLCONTROL with the menu id, and MemLName is taken as the display
            ' field. The first table, TBLCONTROLDEF, TBLCONTROL and CUS_tCusMst must each have a
            ' row.
            StrBrId = ds.Tables(0).Rows(0).Item("BrId")
            strPKID = ds.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID")
            strScrMnVal = ds.Tables(0).Rows(0).Item("BrId") + "|" + ds.Tables(0).Rows(0).Item("CusID")
            strTblName = ds.Tables(0).TableName
            ds.Tables("TBLCONTROL").Rows(0).Item("ScrMVal") = strScrMnVal
            ds.Tables("TBLCONTROL").Rows(0).Item("MnuID") = StrMnuId
            StrDispFld = ds.Tables("CUS_tCusMst").Rows(0).Item("MemLName")
            objXMLMsg.FuncGetXMLString(strXml, ColnEntVar, ds, strerrmsg, _ScrXmlSchema)
            strXml = objTDll.FnDSToXML(ds)
            objtxn.FuncCreateConnection(strUnqID, strconn)

            ' The transaction uses the ReadUnCommitted level from DAComCon.UdtTransactionLevel.
            objtxn.FuncBeginTransaction(strUnqID, DAComCon.UdtTransactionLevel.ReadUnCommitted)
            bRollback = True

            If strYesNo = "-1" Then

                If Not strOut(0) = "-1" Then
                    StrCommitFld = "0"
                End If
                If Not strOut(0) = "-1" Then
                    Alldel = objTDll.FnXMLToDS(strOut(1))

                    'This Code is for Validation Connection which already exists
                    For IntVald = 0 To Alldel.Tables(0).Rows.Count - 1
                        strValidmsg = objTDll.FNReadResource(Alldel.Tables(0).Rows(IntVald).Item("ERRORNO"), strlang, "MSG")
                        Dim strValidparam1 As String = FnAssgnMsgParam(Alldel.Tables(0).Rows(IntVald).Item("VALUE"), strValidmsg)
                        strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, Alldel.Tables(0).Rows(IntVald).Item("ERRORNO"), "VALIDATION", strValidparam1, "")
                        strOut(0) = "0"
                        strOut(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                    Next
                Else


                    ' Removes the unauthorized records for this menu and key. "-1" gives P002 and
                    ' status "-1"; any other result sets the rollback flag, appends E001 and
                    ' returns status "1".
                    strOut = objuna.FnDelUnAuthRecs(strUnqID, StrMnuId, strScrMnVal, strlang)
                    If Not strOut(0) = "-1" Then
                        StrCommitFld = "0"
                    End If
                    If strOut(0) = "-1" Then
                        If Not strOut(0) = "-1" Then
                            StrCommitFld = "0"
                        End If
                        If strOut(0) = "-1" Then
                            strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P002", "PROCESS", objTDll.FNReadResource("P002", strlang, "MSG"), "")
                            strOut(0) = "-1"
                            strOut(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)

                        Else
                            strerrmsg = strOut(1)
                            strOut(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)

                        End If
                    Else
                        strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "E001", "validation", objTDll.FNReadResource("E001", strlang, "MSG"), "")
                        strOut(0) = "1"
                        strOut(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                    End If


                End If

            Else
                ' Same deletion and message handling as the other branch, taken when strYesNo is
                ' not "-1".
                strOut = objuna.FnDelUnAuthRecs(strUnqID, StrMnuId, strScrMnVal, strlang)
                If Not strOut(0) = "-1" Then
                    StrCommitFld = "0"
                End If
                If strOut(0) = "-1" Then
                    If Not strOut(0) = "-1" Then
                        StrCommitFld = "0"
                    End If
                    If strOut(0) = "-1" Then
                        strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P002", "PROCESS", objTDll.FNReadResource("P002", strlang, "MSG"), "")
                        strOut(0) = "-1"
                        strOut(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)

                    Else
                        strerrmsg = strOut(1)
                        strOut(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)

                    End If

                Else
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "E001", "validation", objTDll.FNReadResource("E001", strlang, "MSG"), "")
                    strOut(0) = "1"
                    strOut(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                End If



            End If

            ' Commit or rollback follows StrCommitFld. The returned element 0 reports only that
            ' choice ("-1" or "0"), while element 1 passes on the message XML.
            If StrCommitFld = "-1" Then
                objtxn.FuncCommitTransaction(strUnqID)
                bRollback = False
                strOutLocal(0) = "-1"
            Else
                objtxn.FuncRollbackTransaction(strUnqID)
                bRollback = False
                strOutLocal(0) = "0"
            End If
            strOutLocal(1) = strOut(1)

            Return strOutLocal
        Catch
            Throw
        Finally
            ' The Finally block rolls back only when an exception bypassed the explicit commit or
            ' rollback, then closes the connection in every case.
            If bRollback Then objtxn.FuncRollbackTransaction(strUnqID) 'rollback the transaction
            'Close the connection if it is existing
            objtxn.FuncCloseConnection(strUnqID)
        End Try

    End Function
    Private Function FnAssignDescrFlds(ByVal ds As DataSet)
        Try
            Dim dsTemp As New DataSet
            Dim strLclRet() As String
            If strLclRet(0) = "-1" Then
                dsTemp = objTheDll.FnXMLToDS(strLclRet(1))
                ' The two description columns are added to FAM_tMasterCreation only when DBrID is
                ' absent there. The values are written to the first LON_tInstEnt row from BrName
                ' and SellerCode.
                If Not ds.Tables("FAM_tMasterCreation").Columns.Contains("DBrID") Then
                    ds.Tables("FAM_tMasterCreation").Columns.Add("DBrID")
                    ds.Tables("FAM_tMasterCreation").Columns.Add("DSellerCode")
                End If
                ds.Tables("LON_tInstEnt").Rows(0).Item("DBrID") = dsTemp.Tables(0).Rows(0).Item("BrName")
                ds.Tables("LON_tInstEnt").Rows(0).Item("DSellerCode") = dsTemp.Tables(0).Rows(0).Item("SellerCode")
            End If
        Catch ex As Exception
            Throw
        End Try
    End Function


    '-------------------------------------------------------------------------------------

    'Description:Method used to list Items in Pick list 
    '                
    'Input: string
    'Output:string
    'Created on:23/09/2009
    'Modified on:3/10/2009 

    Public Function FnRtnListItem(ByVal strPurpose As String, ByVal strxml As String) As String

        ' Builds the filter for a pick-list query and returns the result as XML. Only the
        ' "LCharge" purpose adds a filter; other purposes pass empty parameter and value
        ' collections.
        Try
            Dim objWhereParams As Collection
            Dim strOut As String ' select with filter condition
            Dim Param As Collection
            Dim strQuery As String
            Param = New Collection
            objWhereParams = New Collection
            Dim dsTemp As New Data.DataSet


            Call FnAssgnEvToStr(strxml, ColnEntVar, ds)

            ' The connection is opened under strUnqID before the list query, and the Finally block
            ' closes it on every exit.
            objtxn.FuncCreateConnection(strUnqID, strconn)

            If strPurpose = "LCharge" Then
                ' Product id for the filter: a missing row or a DBNull value gives "Manual". If
                ' the column itself is absent, strPrdId keeps whatever value the field last held.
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

                ' The parameter name and its value go into two collections in the same position,
                ' so they must be added in matching order.
                Param.Add("@P_PrdID")

                objWhereParams.Add(strPrdId)
            End If

            'To Initialise Components
            ObjWELNONO.FuncInitComp()
            'Collection holds values from code
            DsObj = ObjWELNONO.FnRtnListItem(strUnqID, strPurpose, objWhereParams, Param)
            strOut = objTDll.FnDSToXML(DsObj)
            Return strOut
        Catch ex As Exception
            Throw
            'Throw new error to upper layer
        Finally
            'Closing connection if it is existing
            objtxn.FuncCloseConnection(strUnqID)
        End Try

    End Function
    '-------------------------------------------------------------------------------------'

    'Description:CallthefunctionFrom UI Event 
    'Input:String. 
    'Output:String
    'Created on:23/09/2009

    Public Function FnCallFrmUIEvent(ByVal xmlstr As String, ByVal ctrlname As String, ByVal Eventname As String, Optional ByVal AllowOverride As Boolean = False)
        ' Handles three control events: TXTConstCode, CBOCustomerType and TXTPrdID. Each may add
        ' TBLOMTASK rows to dsRtn, and every path returns dsRtn rebuilt with its messages.
        Try
            Dim strOut(2) As String
            Dim dsMem As New Data.DataSet

            Dim strRowVersion As String
            Dim strAcctIntType As String

            ' strLclRet is a field, so element 0 is reset to "-1" to start each event as valid.
            strLclRet(0) = "-1"
            Call FnAssgnEvToStr(xmlstr, ColnEntVar, ds)

            objXMLMsg.FuncGetXMLString(xmlstr, ColnEntVar, dsRtn, strerrmsg, _ScrXmlSchema)
            ' Branch, product and constitution code must exist in CUS_tCusMst and CUS_tShrAcctMst.
            ' A missing table throws before the connection opens.
            StrBrId = dsRtn.Tables("CUS_tCusMst").Rows(0).Item("BrID")
            strPrdId = dsRtn.Tables("CUS_tShrAcctMst").Rows(0).Item("PrdID")
            Dim strConstCode As Object = dsRtn.Tables("CUS_tCusMst").Rows(0).Item("ConstCode")


            tranmode1 = objtxn.FuncCreateConnection(strUnqID, strconn)

            If strConstCode <> "" And ctrlname = "TXTConstCode" Then
                If strLclRet(0) = "-1" Then
                    dsMem = objTDll.FnXMLToDS(strLclRet(1))
                    Dim strTaskmode As String
                    ' Constitution type "Individual" selects task mode "I"; any other value
                    ' selects "O". The type is also stored in TBLCONTROL ConstypeHdn for later
                    ' events.
                    If dsMem.Tables(0).Rows(0).Item("ConstType") = "Individual" Then
                        strTaskmode = "I"
                    Else
                        strTaskmode = "O"
                    End If

                    dsRtn.Tables("TBLCONTROL").Rows(0).Item("ConstypeHdn") = dsMem.Tables(0).Rows(0).Item("ConstType")

                    ' "Member" and "Non Member" rebuild TBLOMTASK through FntaskMember. Other
                    ' customer types skip it, so Fntask then adds to whatever TBLOMTASK already
                    ' holds.
                    If dsRtn.Tables("CUS_tCusMst").Rows(0).Item("CustomerType") = "Member" Then
                        FntaskMember(dsRtn, "Mem")
                    ElseIf dsRtn.Tables("CUS_tCusMst").Rows(0).Item("CustomerType") = "Non Member" Then
                        FntaskMember(dsRtn, "NonMem")
                    End If


                    ' An empty mode keeps the controls editable, and the task mode decides between
                    ' the editable and the hidden layout.
                    Fntask(dsRtn, "", strTaskmode)

                Else
                    ' With no valid code, the V002 message is built around the caption of
                    ' CUS_tCusMst.ConstCode and status "0" is set.
                    StrtblNm = "CUS_tCusMst"
                    StrFldNm = "ConstCode"
                    StrMsgParam = FnReadCaption(_ScrXmlCaption, StrtblNm, StrFldNm)
                    strerrmsg1 = objTDll.FNReadResource("V002", strlang, "MSG")
                    Dim strValidparam As String = FnAssgnMsgParam(StrMsgParam, strerrmsg1)
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "V002", "VALIDATION", strValidparam, "")
                    ''''''Send Control back to the page with error message or success message
                    strLclRet(1) = strerrmsg
                    strLclRet(0) = "0"
                End If
            End If
            If ctrlname = "CBOCustomerType" Then
                If dsRtn.Tables("CUS_tCusMst").Rows(0).Item("CustomerType") = "Member" Then
                    FntaskMember(dsRtn, "Mem")
                ElseIf dsRtn.Tables("CUS_tCusMst").Rows(0).Item("CustomerType") = "Non Member" Then
                    FntaskMember(dsRtn, "NonMem")
                End If


                ' A customer-type change always applies the individual layout, whatever
                ' constitution type was stored.
                Fntask(dsRtn, "", "I")

            End If

            If strPrdId <> "" And ctrlname = "TXTPrdID" Then
                If strLclRet(0) = "-1" Then
                    Dim ds As New DataSet
                    If ds.Tables.Count > 0 Then
                        dsRtn.Tables("CUS_tShrAcctMst").Rows(0).Item("WhetherRepatriate") = ds.Tables(0).Rows(0).Item("HasRepatriate")
                        dsRtn.Tables("TBLCONTROL").Rows(0).Item("ShrType") = ds.Tables(0).Rows(0).Item("PrdShrtDesc")


                        Dim strTaskmode As String
                        ' Reuses the constitution type saved in ConstypeHdn by an earlier
                        ' TXTConstCode event.
                        If dsRtn.Tables("TBLCONTROL").Rows(0).Item("ConstypeHdn") = "Individual" Then
                            strTaskmode = "I"
                        Else
                            strTaskmode = "O"
                        End If

                        If dsRtn.Tables("CUS_tCusMst").Rows(0).Item("CustomerType") = "Member" Then
                            FntaskMember(dsRtn, "Mem")
                        ElseIf dsRtn.Tables("CUS_tCusMst").Rows(0).Item("CustomerType") = "Non Member" Then
                            FntaskMember(dsRtn, "NonMem")
                        End If

                        Fntask(dsRtn, "", strTaskmode)

                    End If
                    If strChargeID(0) = -1 Then
                        dsChrgTmp = objTDll.FnXMLToDS(strChargeID(1))
                        ' Appends charge ids to the existing ChargeId with a pipe after each
                        ' except the last. For example, rows A, B and C added to an empty value
                        ' give "A|B|C". A single row gives just "A".
                        For inti = 0 To dsChrgTmp.Tables(0).Rows.Count - 1
                            If dsChrgTmp.Tables(0).Rows.Count - 1 = inti Or dsChrgTmp.Tables(0).Rows.Count = 1 Then
                                dsRtn.Tables("CUS_tAcctCharges").Rows(0).Item("ChargeId") += dsChrgTmp.Tables(0).Rows(inti).Item("ChargeID")
                            Else
                                dsRtn.Tables("CUS_tAcctCharges").Rows(0).Item("ChargeId") += dsChrgTmp.Tables(0).Rows(inti).Item("ChargeID") + "|"
                            End If
                        Next
                    End If
                    strLclRet(0) = "-1"
                Else

                    ' The V002 message here names the PrdID caption of CUS_tShrAcctMst.
                    StrtblNm = "CUS_tShrAcctMst"
                    StrFldNm = "PrdID"
                    StrMsgParam = FnReadCaption(_ScrXmlCaption, StrtblNm, StrFldNm)
                    strerrmsg1 = objTDll.FNReadResource("V002", strlang, "MSG")
                    Dim strValidparam As String = FnAssgnMsgParam(StrMsgParam, strerrmsg1)
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "V002", "VALIDATION", strValidparam, "")
                    ''''''Send Control back to the page with error message or success message
                    strLclRet(1) = strerrmsg
                    strLclRet(0) = "0"


                End If
            End If
            ' Every path ends here, so element 1 always carries dsRtn and any appended messages.
            strLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg)
            Return strLclRet

        Catch
            Throw

        Finally
            'Close transaction
            objtxn.FuncCloseConnection(strUnqID)

        End Try
    End Function


    '-------------------------------------------------------------------------------------


    'Description:CallthefunctionThis
    '           function enable and disable the members details.


    'Input:String. 
    'Output:String
    'Created on:23/09/2009

    Public Function Fntask(ByVal ds As DataSet, Optional ByVal strmode As String = "", Optional ByVal strCons As String = "I") As DataSet
        ' Adds one TBLOMTASK row per control for a fixed list of seventeen controls. Flags are
        ' passed in the order enable, visible, read-only, row-hide, clear. The DataSet is a
        ' reference type, so the rows land in the caller's dataset even though the parameter is
        ' ByVal.
        Try

            Dim blnRowexists As Boolean = False

            'CLEARCTL
            If strmode = "U" Then
                ' Modes "U" and "H" both become "ReadOnly"; every other value, including "", takes
                ' the editable branch.
                strmode = "ReadOnly"
            End If
            If strmode = "H" Then
                strmode = "ReadOnly"
            End If
            If strmode = "AM" Then
                ' "AM" first makes the two code fields enabled, visible and read-only, then
                ' continues into the editable layout because "AM" is not "ReadOnly".
                Call FnTaskGroup(ds, "TXTConstCode", "y", "y", "y", "n", "n", Nothing, True)
                Call FnTaskGroup(ds, "TXTPrdID", "y", "y", "y", "n", "n", Nothing, True)

            End If
            If Not strmode = "ReadOnly" Then

                ' Editable mode: "I" gives enabled and visible controls, and any other value hides
                ' their rows. Read-only mode: "I" gives visible read-only controls, and any other
                ' value gives read-only hidden rows.
                If strCons = "I" Then

                    Call FnTaskGroup(ds, "CBOEducation", "y", "y", "n", "n", "n", Nothing, True)
                    Call FnTaskGroup(ds, "CBOOccupation", "y", "y", "n", "n", "n", Nothing, True)
                    Call FnTaskGroup(ds, "CBOProffession", "y", "y", "n", "n", "n", Nothing, True)
                    Call FnTaskGroup(ds, "CBOEmployedIn", "y", "y", "n", "n", "n", Nothing, True)
                    Call FnTaskGroup(ds, "CBOGrade", "y", "y", "n", "n", "n", Nothing, True)
                    Call FnTaskGroup(ds, "TXTEmployersName", "y", "y", "n", "n", "n", Nothing, True)
                    Call FnTaskGroup(ds, "CBOHeadofthefamily", "y", "y", "n", "n", "n", Nothing, True)
                    Call FnTaskGroup(ds, "CBOMaritalStatus", "y", "y", "n", "n", "n", Nothing, True)
                    Call FnTaskGroup(ds, "CBOSurType", "y", "y", "n", "n", "n", Nothing, True)
                    Call FnTaskGroup(ds, "TXTMemFatHusLName", "y", "y", "n", "n", "n", Nothing, True)
                    Call FnTaskGroup(ds, "CBOTitle", "y", "y", "n", "n", "n", Nothing, True)
                    Call FnTaskGroup(ds, "TXTInitial_CUS_tDependentDetl", "y", "y", "n", "n", "n", Nothing, True)
                    Call FnTaskGroup(ds, "TXTDepndLName", "y", "y", "n", "n", "n", Nothing, True)
                    Call FnTaskGroup(ds, "CBODepndReln", "y", "y", "n", "n", "n", Nothing, True)
                    Call FnTaskGroup(ds, "TTDDepndDOB_TEXT", "y", "y", "n", "n", "n", Nothing, True)
                    Call FnTaskGroup(ds, "DivGRDDetail", "y", "y", "n", "n", "n", Nothing, True)
                    Call FnTaskGroup(ds, "btnAddToGRDDetail", "y", "y", "n", "n", "n", Nothing, True)
                Else

                    Call FnTaskGroup(ds, "CBOEducation", "n", "n", "n", "y", "n", Nothing, True)
                    Call FnTaskGroup(ds, "CBOOccupation", "n", "n", "n", "y", "n", Nothing, True)
                    Call FnTaskGroup(ds, "CBOProffession", "n", "n", "n", "y", "n", Nothing, True)
                    Call FnTaskGroup(ds, "CBOEmployedIn", "n", "n", "n", "y", "n", Nothing, True)
                    Call FnTaskGroup(ds, "CBOGrade", "n", "n", "n", "y", "n", Nothing, True)
                    Call FnTaskGroup(ds, "TXTEmployersName", "n", "n", "n", "y", "n", Nothing, True)
                    Call FnTaskGroup(ds, "CBOHeadofthefamily", "n", "n", "n", "y", "n", Nothing, True)
                    Call FnTaskGroup(ds, "CBOMaritalStatus", "n", "n", "n", "y", "n", Nothing, True)
                    Call FnTaskGroup(ds, "CBOSurType", "n", "n", "n", "y", "n", Nothing, True)
                    Call FnTaskGroup(ds, "TXTMemFatHusLName", "n", "n", "n", "y", "n", Nothing, True)
                    Call FnTaskGroup(ds, "CBOTitle", "n", "n", "n", "y", "n", Nothing, True)

                    Call FnTaskGroup(ds, "TXTInitial_CUS_tDependentDetl", "n", "n", "n", "y", "n", Nothing, True)
                    Call FnTaskGroup(ds, "TXTDepndLName", "n", "n", "n", "y", "n", Nothing, True)
                    Call FnTaskGroup(ds, "CBODepndReln", "n", "n", "n", "y", "n", Nothing, True)
                    Call FnTaskGroup(ds, "TTDDepndDOB_TEXT", "n", "n", "n", "y", "n", Nothing, True)
                    Call FnTaskGroup(ds, "DivGRDDetail", "n", "n", "n", "y", "n", Nothing, True)
                    Call FnTaskGroup(ds, "btnAddToGRDDetail", "n", "n", "n", "y", "n", Nothing, True)

                End If
            Else

                If strCons = "I" Then

                    Call FnTaskGroup(ds, "CBOEducation", "n", "y", "y", "n", "n", Nothing, True)
                    Call FnTaskGroup(ds, "CBOOccupation", "n", "y", "y", "n", "n", Nothing, True)
                    Call FnTaskGroup(ds, "CBOProffession", "n", "y", "y", "n", "n", Nothing, True)
                    Call FnTaskGroup(ds, "CBOEmployedIn", "n", "y", "y", "n", "n", Nothing, True)
                    Call FnTaskGroup(ds, "CBOGrade", "n", "y", "y", "n", "n", Nothing, True)
                    Call FnTaskGroup(ds, "TXTEmployersName", "n", "y", "y", "n", "n", Nothing, True)
                    Call FnTaskGroup(ds, "CBOHeadofthefamily", "n", "y", "y", "n", "n", Nothing, True)
                    Call FnTaskGroup(ds, "CBOMaritalStatus", "n", "y", "y", "n", "n", Nothing, True)
                    Call FnTaskGroup(ds, "CBOSurType", "n", "y", "y", "n", "n", Nothing, True)
                    Call FnTaskGroup(ds, "TXTMemFatHusLName", "n", "y", "y", "n", "n", Nothing, True)
                    Call FnTaskGroup(ds, "CBOTitle", "n", "y", "y", "n", "n", Nothing, True)
                    Call FnTaskGroup(ds, "TXTInitial_CUS_tDependentDetl", "n", "y", "y", "n", "n", Nothing, True)
                    Call FnTaskGroup(ds, "TXTDepndLName", "n", "y", "y", "n", "n", Nothing, True)
                    Call FnTaskGroup(ds, "CBODepndReln", "n", "y", "y", "n", "n", Nothing, True)
                    Call FnTaskGroup(ds, "TTDDepndDOB_TEXT", "n", "y", "y", "n", "n", Nothing, True)
                    Call FnTaskGroup(ds, "DivGRDDetail", "n", "y", "y", "n", "n", Nothing, True)
                    Call FnTaskGroup(ds, "btnAddToGRDDetail", "n", "y", "y", "n", "n", Nothing, True)
                Else


                    Call FnTaskGroup(ds, "CBOEducation", "n", "n", "y", "y", "n", Nothing, True)
                    Call FnTaskGroup(ds, "CBOOccupation", "n", "n", "y", "y", "n", Nothing, True)
                    Call FnTaskGroup(ds, "CBOProffession", "n", "n", "y", "y", "n", Nothing, True)
                    Call FnTaskGroup(ds, "CBOEmployedIn", "n", "n", "y", "y", "n", Nothing, True)
                    Call FnTaskGroup(ds, "CBOGrade", "n", "n", "y", "y", "n", Nothing, True)
                    Call FnTaskGroup(ds, "TXTEmployersName", "n", "n", "y", "y", "n", Nothing, True)
                    Call FnTaskGroup(ds, "CBOHeadofthefamily", "n", "n", "y", "y", "n", Nothing, True)
                    Call FnTaskGroup(ds, "CBOMaritalStatus", "n", "n", "y", "y", "n", Nothing, True)
                    Call FnTaskGroup(ds, "CBOSurType", "n", "n", "y", "y", "n", Nothing, True)
                    Call FnTaskGroup(ds, "TXTMemFatHusLName", "n", "n", "y", "y", "n", Nothing, True)
                    Call FnTaskGroup(ds, "CBOTitle", "n", "n", "y", "y", "n", Nothing, True)
                    Call FnTaskGroup(ds, "TXTInitial_CUS_tDependentDetl", "n", "n", "y", "y", "n", Nothing, True)
                    Call FnTaskGroup(ds, "TXTDepndLName", "n", "n", "y", "y", "n", Nothing, True)
                    Call FnTaskGroup(ds, "CBODepndReln", "n", "n", "y", "y", "n", Nothing, True)
                    Call FnTaskGroup(ds, "TTDDepndDOB_TEXT", "n", "n", "y", "y", "n", Nothing, True)
                    Call FnTaskGroup(ds, "DivGRDDetail", "n", "n", "y", "y", "n", Nothing, True)
                    Call FnTaskGroup(ds, "btnAddToGRDDetail", "n", "n", "y", "y", "n", Nothing, True)
                End If
            End If


        Catch ex As Exception
            Throw
        End Try
    End Function


    '-------------------------------------------------------------------------------------
    'Description:CallthefunctionThis
    '           function enable and disable the members non mem details.


    'Input:String. 
    'Output:String
    'Created on:23/09/2009


    Public Function FntaskMember(ByVal ds As DataSet, Optional ByVal strCusType As String = "", Optional ByVal strmode As String = "") As DataSet
        ' Recreates TBLOMTASK and adds rows that show or hide the share-account controls. Remove
        ' throws when the table is absent, so the incoming dataset must already contain TBLOMTASK.
        ' Because the table is rebuilt, rows written before this call are dropped.
        Try

            Dim blnRowexists As Boolean = False

            ds.Tables.Remove("TBLOMTASK")
            ds.Tables.Add("TBLOMTASK")
            Dim dr As DataRow
            ' One blank row is added before the columns exist. FnTaskGroup, with IsNewDataRow
            ' True, sees one row, targets index 1 and appends, so that blank row stays first.
            dr = ds.Tables("TBLOMTASK").NewRow
            ds.Tables("TBLOMTASK").Rows.Add(dr)
            Dim col As DataColumnCollection = ds.Tables("TBLOMTASK").Columns
            With col
                .Add("CTLID", Type.GetType("System.String"))
                .Add("ENABLE", Type.GetType("System.String"))
                .Add("VISIBLE", Type.GetType("System.String"))
                .Add("READONLY", Type.GetType("System.String"))
                .Add("ROWHIDE", Type.GetType("System.String"))
                .Add("CLEARCTL", Type.GetType("System.String"))
                .Add("FOCUSTOCTRL", Type.GetType("System.String"))
            End With
            Dim strProcess As String = ""
            ' "Mem" selects the member layout and "NonMem" the hidden layout. Any other type
            ' leaves only the blank row.
            If strCusType = "Mem" Then
                strProcess = "ShowMemDet"
            ElseIf strCusType = "NonMem" Then
                strProcess = "HideMemDet"
            Else
                strProcess = ""
            End If


            If strmode = "U" Then
                strmode = "ReadOnly"
            End If
            If strmode = "H" Then
                strmode = "ReadOnly"
            End If

            If strProcess = "ShowMemDet" Then
                If strmode = "ReadOnly" Then

                    Call FnTaskGroup(ds, "TXTAltID", "n", "y", "n", "n", "n", Nothing, True)
                    Call FnTaskGroup(ds, "TXTPrdID", "n", "y", "n", "n", "n", Nothing, True)
                    Call FnTaskGroup(ds, "LBLAcctID", "n", "y", "y", "n", "n", Nothing, True)
                    Call FnTaskGroup(ds, "CBOWhetherRepatriate", "n", "y", "y", "n", "n", Nothing, True)

                    Call FnTaskGroup(ds, "CBOAcctCyID", "n", "y", "n", "n", "n", Nothing, True)
                    Call FnTaskGroup(ds, "CKLChargeId", "n", "y", "n", "n", "n", Nothing, True)
                    ' In the member layout, WhetherRepatriate "Yes" shows six repatriation
                    ' controls; any other value hides their rows. The read-only variant also
                    ' disables every control.
                    If ds.Tables("CUS_tShrAcctMst").Rows(0).Item("WhetherRepatriate") = "Yes" Then
                        Call FnTaskGroup(ds, "TXTPlaceOfLanding", "n", "y", "n", "n", "n", Nothing, True)
                        Call FnTaskGroup(ds, "TTDDtOfLandingIndia_TEXT", "n", "y", "n", "n", "n", Nothing, True)
                        Call FnTaskGroup(ds, "TTDDtOfLeaving_TEXT", "n", "y", "n", "n", "n", Nothing, True)
                        Call FnTaskGroup(ds, "TXTRepatriateCountry", "n", "y", "n", "n", "n", Nothing, True)
                        Call FnTaskGroup(ds, "TXTConstituent", "n", "y", "n", "n", "n", Nothing, True)
                        Call FnTaskGroup(ds, "TTFTXTConstituent", "n", "y", "n", "n", "n", Nothing, True)
                    Else
                        Call FnTaskGroup(ds, "TXTRepatriateCountry", "n", "n", "n", "y", "n", Nothing, True)
                        Call FnTaskGroup(ds, "TTDDtOfLeaving_TEXT", "n", "n", "n", "y", "n", Nothing, True)
                        Call FnTaskGroup(ds, "TTDDtOfLandingIndia_TEXT", "n", "n", "n", "y", "n", Nothing, True)
                        Call FnTaskGroup(ds, "TXTPlaceOfLanding", "n", "n", "n", "y", "n", Nothing, True)
                        Call FnTaskGroup(ds, "TXTConstituent", "n", "n", "n", "y", "n", Nothing, True)
                        Call FnTaskGroup(ds, "TTFTXTConstituent", "n", "n", "n", "y", "n", Nothing, True)
                    End If
                Else

                    Call FnTaskGroup(ds, "TXTAltID", "y", "y", "n", "n", "n", Nothing, True)
                    Call FnTaskGroup(ds, "TXTPrdID", "y", "y", "n", "n", "n", Nothing, True)
                    Call FnTaskGroup(ds, "LBLAcctID", "y", "y", "y", "n", "n", Nothing, True)
                    Call FnTaskGroup(ds, "CBOWhetherRepatriate", "y", "y", "y", "n", "n", Nothing, True)

                    Call FnTaskGroup(ds, "CBOAcctCyID", "y", "y", "n", "n", "n", Nothing, True)

                    Call FnTaskGroup(ds, "CKLChargeId", "y", "y", "n", "n", "n", Nothing, True)
                    If ds.Tables("CUS_tShrAcctMst").Rows(0).Item("WhetherRepatriate") = "Yes" Then
                        Call FnTaskGroup(ds, "TXTPlaceOfLanding", "y", "y", "n", "n", "n", Nothing, True)
                        Call FnTaskGroup(ds, "TTDDtOfLandingIndia_TEXT", "y", "y", "n", "n", "n", Nothing, True)
                        Call FnTaskGroup(ds, "TTDDtOfLeaving_TEXT", "y", "y", "n", "n", "n", Nothing, True)
                        Call FnTaskGroup(ds, "TXTRepatriateCountry", "y", "y", "n", "n", "n", Nothing, True)
                        Call FnTaskGroup(ds, "TXTConstituent", "y", "y", "n", "n", "n", Nothing, True)
                        Call FnTaskGroup(ds, "TTFTXTConstituent", "y", "y", "n", "n", "n", Nothing, True)
                    Else
                        Call FnTaskGroup(ds, "TXTRepatriateCountry", "y", "n", "n", "y", "n", Nothing, True)
                        Call FnTaskGroup(ds, "TTDDtOfLeaving_TEXT", "y", "n", "n", "y", "n", Nothing, True)
                        Call FnTaskGroup(ds, "TTDDtOfLandingIndia_TEXT", "y", "n", "n", "y", "n", Nothing, True)
                        Call FnTaskGroup(ds, "TXTPlaceOfLanding", "y", "n", "n", "y", "n", Nothing, True)
                        Call FnTaskGroup(ds, "TXTConstituent", "y", "n", "n", "y", "n", Nothing, True)
                        Call FnTaskGroup(ds, "TTFTXTConstituent", "y", "n", "n", "y", "n", Nothing, True)

                    End If
                End If
            ElseIf strProcess = "HideMemDet" Then
                ' The non-member layout hides the account controls whatever the mode, because
                ' strmode is never read on this path.
                Call FnTaskGroup(ds, "TXTAltID", "y", "n", "n", "y", "n", Nothing, True)
                Call FnTaskGroup(ds, "TXTPrdID", "y", "n", "n", "y", "n", Nothing, True)
                Call FnTaskGroup(ds, "LBLAcctID", "y", "n", "y", "y", "n", Nothing, True)
                Call FnTaskGroup(ds, "CBOWhetherRepatriate", "y", "n", "y", "y", "n", Nothing, True)
                Call FnTaskGroup(ds, "TXTRepatriateCountry", "y", "n", "n", "y", "n", Nothing, True)
                Call FnTaskGroup(ds, "TTDDtOfLeaving_TEXT", "y", "n", "n", "y", "n", Nothing, True)
                Call FnTaskGroup(ds, "TTDDtOfLandingIndia_TEXT", "y", "n", "n", "y", "n", Nothing, True)
                Call FnTaskGroup(ds, "TXTPlaceOfLanding", "y", "n", "n", "y", "n", Nothing, True)

                Call FnTaskGroup(ds, "CBOAcctCyID", "y", "n", "n", "y", "n", Nothing, True)

                Call FnTaskGroup(ds, "TXTConstituent", "y", "n", "n", "y", "n", Nothing, True)
                Call FnTaskGroup(ds, "CKLChargeId", "y", "n", "n", "y", "n", Nothing, True)

            End If

        Catch ex As Exception
            Throw
        End Try
    End Function


    'to access Screen xml Schema      

    'Input:XML Schema
    'Output:XML Schema
    'Created on:20/08/2009

    Public Property ScrXmlSchema() As String
        Get
            ' Must be set before any entry point runs, since every parse and objBL receive this
            ' schema.
            Return _ScrXmlSchema
        End Get
        Set(ByVal Value As String)
            _ScrXmlSchema = Value
        End Set
    End Property
    '-------------------------------------------------------------

    'Sets and Gets the ScreenCaption

    'Input:XmlCaption
    'Output:XmlCaption
    'Created on:08/10/2009

    Public Property ScrXmlCaption() As String
        Get
            ' Read when a V002 message needs the caption of the field that failed.
            Return _ScrXmlCaption
        End Get
        Set(ByVal Value As String)
            _ScrXmlCaption = Value
        End Set
    End Property


    '-------------------------------------------------------------       
    '@strlocation can have the values 
    'in file "Prev","Next","Last" 
    '@strPrefx designates an optional prefix to be 
    'appended before the seq. number 
    '@strSuffx designates an optinoal suffix to be 
    'appended after the seq. number 
    ' Can be either a date or a string 
    '-------------------------------------------------------------


    Public Function FnSeqNoGen(ByVal strUnqID As String, ByVal Purpose As String, ByVal strlocation As String, Optional ByVal strPrefx As String = "", Optional ByVal strSuffx As String = "") As String
        ' When the current value is empty, the sequence for this purpose is first initialized and
        ' the next value is drawn with prefix and suffix. Later calls pass strlocation instead, so
        ' prefix and suffix apply only to the first draw.
        Try
            Dim strCurVal As String
            Dim strOutVal As String

            With objseq

                strCurVal = .GetCurrentValue(strUnqID, Purpose)
                If strCurVal = "" Then
                    .InitializeSeqProperties(strUnqID, Purpose, 1, 1, "", "", 1, "", "", "", "", 0)
                    strOutVal = .GetNextValue(strUnqID, Purpose, strPrefx, strSuffx)
                    ' The result is read from the Value column of the first row of the returned
                    ' XML. An empty result throws.
                    Return objTDll.FnXMLToDS(strOutVal).Tables(0).Rows(0).Item("Value")
                Else
                    strOutVal = .GetNextValue(strUnqID, Purpose, strlocation)
                    Return objTDll.FnXMLToDS(strOutVal).Tables(0).Rows(0).Item("Value")
                End If

            End With
        Catch
            Throw
        End Try

    End Function


    '-------------------------------------------------------------

    'To enable and disable the Task in grpWork

    'Input:String. 
    'Output:String
    'Created on:23/09/2009

    Public Function FnTaskGroup(ByRef dsTask As DataSet, ByVal CtlID As String, Optional ByVal yRnEnable As Char = Nothing, Optional ByVal yRnVisible As Char = Nothing, Optional ByVal yRnReadOnly As Char = Nothing, Optional ByVal yRnRowHide As Char = Nothing, Optional ByVal yRnClearCtl As Char = Nothing, Optional ByVal FocusToCtlID As String = Nothing, Optional ByVal IsNewDataRow As Boolean = False)
        ' Picks the target row: with IsNewDataRow False it overwrites the last existing row, and
        ' with True it appends a row. For a table with three rows and True, the row at index 3 is
        ' added and written. With False and an empty table the index is -1 and the write throws.
        Try

            Dim intLoop As Integer
            intLoop = dsTask.Tables("TBLOMTASK").Rows.Count - 1
            Dim drOMTask As DataRow

            If IsNewDataRow = True Then
                intLoop = intLoop + 1
                If dsTask.Tables("TBLOMTASK").Rows.Count <= intLoop Then
                    drOMTask = dsTask.Tables("TBLOMTASK").NewRow
                    dsTask.Tables("TBLOMTASK").Rows.Add(drOMTask)
                End If
            End If


            dsTask.Tables("TBLOMTASK").Rows(intLoop).Item("CTLID") = CtlID
            ' A Char parameter left out equals Nothing, that is Chr(0), so unset flags are written
            ' as "". All six columns are written on every call, so no value from an overwritten
            ' row survives.
            If yRnEnable <> Nothing Then
                dsTask.Tables("TBLOMTASK").Rows(intLoop).Item("ENABLE") = yRnEnable
            Else
                dsTask.Tables("TBLOMTASK").Rows(intLoop).Item("ENABLE") = ""
            End If

            If yRnVisible <> Nothing Then
                dsTask.Tables("TBLOMTASK").Rows(intLoop).Item("VISIBLE") = yRnVisible
            Else
                dsTask.Tables("TBLOMTASK").Rows(intLoop).Item("VISIBLE") = ""
            End If

            If yRnReadOnly <> Nothing Then
                dsTask.Tables("TBLOMTASK").Rows(intLoop).Item("READONLY") = yRnReadOnly
            Else
                dsTask.Tables("TBLOMTASK").Rows(intLoop).Item("READONLY") = ""
            End If

            If yRnRowHide <> Nothing Then
                dsTask.Tables("TBLOMTASK").Rows(intLoop).Item("ROWHIDE") = yRnRowHide
            Else
                dsTask.Tables("TBLOMTASK").Rows(intLoop).Item("ROWHIDE") = ""
            End If

            If yRnClearCtl <> Nothing Then
                dsTask.Tables("TBLOMTASK").Rows(intLoop).Item("CLEARCTL") = yRnClearCtl
            Else
                dsTask.Tables("TBLOMTASK").Rows(intLoop).Item("CLEARCTL") = ""
            End If

            ' An empty string also compares equal to Nothing, so both "" and an omitted focus
            ' control store "".
            If FocusToCtlID <> Nothing Then
                dsTask.Tables("TBLOMTASK").Rows(intLoop).Item("FOCUSTOCTRL") = FocusToCtlID
            Else
                dsTask.Tables("TBLOMTASK").Rows(intLoop).Item("FOCUSTOCTRL") = ""
            End If

        Catch
            Throw
        End Try
    End Function

    Private Function FnSetAutoNum(ByVal strUnqID As String, ByVal strPurpose As String, ByVal strBrID As String)

        Dim Xmlstr As String
        Dim dsTemp As New DataSet
        Dim dsTemp1 As New DataSet
        Dim strErr As String
        Dim strAutoGenCntrlId As String
        Dim vouchno As String

        ' Draws the next value for purpose and branch, then passes it to SetNextValue. When that
        ' reports Changed other than "0", its Value replaces the drawn one. With no table or no
        ' row the function ends without Return and yields Nothing.
        Try
            With objseq
                dsTemp = objTDll.FnXMLToDS(.GetNextValue(strUnqID, strPurpose, strBrID))
                If dsTemp.Tables.Count > 0 Then
                    If dsTemp.Tables(0).Rows.Count > 0 Then
                        strAutoGenCntrlId = dsTemp.Tables(0).Rows(0).Item("Value")
                        dsTemp1 = objTDll.FnXMLToDS(.SetNextValue(strUnqID, strAutoGenCntrlId, strPurpose, "", strBrID))
                        If dsTemp1.Tables(0).Rows(0).Item("Changed") <> "0" Then
                            strAutoGenCntrlId = dsTemp1.Tables(0).Rows(0).Item("Value")
                        End If
                        Return strAutoGenCntrlId
                    End If
                End If
            End With
        Catch
            Throw
        Finally

        End Try

    End Function

    Private Function FnGetAutoNum(ByVal strUnqID As String, ByVal strPurpose As String)

        Dim Xmlstr As String
        Dim dsTemp As New DataSet
        Dim dsTemp1 As New DataSet
        Dim strErr As String
        Dim strAutoGenCntrlId As String
        Dim vouchno As String

        ' Uses the StrBrId field as branch, and only reads the next value without calling
        ' SetNextValue. An empty first table yields Nothing, and a result with no tables throws.
        Try
            With objseq
                dsTemp = objTDll.FnXMLToDS(.GetNextValue(strUnqID, strPurpose, StrBrId))

                If dsTemp.Tables(0).Rows.Count > 0 Then
                    strAutoGenCntrlId = dsTemp.Tables(0).Rows(0).Item("Value")
                    Return strAutoGenCntrlId

                End If
            End With
        Catch
            Throw
        Finally

        End Try

    End Function
    Private Function FnAssignAddsToDS(ByVal Purp As String, ByVal KeyFldID As String, ByVal SubID As String, ByVal strAddsXml As String, ByVal AccessdDt As String, ByVal AccessdBy As String, ByVal Oprtn As String) As String


        ' Adds audit columns to table ITEMDET and returns it as attribute-format XML. NC/GC set
        ' approval fields by FnChkApprv: "0" marks an automatic approval and any other result
        ' marks the row as pending with SENDTOEDIT "Y". MC sets modifier fields, A marks approved,
        ' and every path sets creator fields.
        Try
            Dim dsTemp As New DataSet
            Dim strHstEntDtls As String
            Dim m, n, o, p, q, r As Integer
            Dim trows() As DataRow
            Dim dtNew As DataTable = New DataTable
            Dim strNewCurVal As String
            Dim strPrevCurVal As String
            Dim strCrntCurVal As String
            Dim strTmpAdds As String
            Dim strChkAuth() As String
            Dim strAddsXmlhis As String

            strChkAuth = New String(2) {}


            'To attach Audit Columns
            dsTemp = objTDll.FnXMLToDS(strAddsXml)
            ' NC - New Clear
            If Oprtn = "NC" Or Oprtn = "GC" Then
                strChkAuth = objuna.FnChkApprv(strUnqID, StrMnuId)
                If strChkAuth(0) = "0" Then
                    'This block for insert in UnAuth Table and call in facade class
                    Call FnAssignToDS(dsTemp, "LSTAPPRVDBY", "Auto", "ITEMDET")
                    Call FnAssignToDS(dsTemp, "LSTAPPRVDDT", AccessdDt, "ITEMDET")
                    Call FnAssignToDS(dsTemp, "APPROVE", "Y", "ITEMDET")
                    Call FnAssignToDS(dsTemp, "REJECT", "N", "ITEMDET")
                    Call FnAssignToDS(dsTemp, "SENDTOEDIT", "N", "ITEMDET")
                Else
                    'This block for insert in UnAuth Table and call in UnAuth template
                    Call FnAssignToDS(dsTemp, "LSTAPPRVDBY", "", "ITEMDET")
                    Call FnAssignToDS(dsTemp, "LSTAPPRVDDT", "", "ITEMDET")
                    Call FnAssignToDS(dsTemp, "APPROVE", "N", "ITEMDET")
                    Call FnAssignToDS(dsTemp, "REJECT", "", "ITEMDET")
                    Call FnAssignToDS(dsTemp, "SENDTOEDIT", "Y", "ITEMDET")
                End If
                Call FnAssignToDS(dsTemp, "PURPOSE", Purp, "ITEMDET")
                Call FnAssignToDS(dsTemp, "ID", KeyFldID, "ITEMDET")
                Call FnAssignToDS(dsTemp, "SUBID", SubID, "ITEMDET") '<<***30072007
                'MC- Modify Clear
            ElseIf Oprtn = "MC" Then
                Call FnAssignToDS(dsTemp, "LSTMODBY", AccessdBy, "ITEMDET")
                Call FnAssignToDS(dsTemp, "LSTMODDT", AccessdDt, "ITEMDET")
                ' A- Approve
            ElseIf Oprtn = "A" Then
                strChkAuth = objuna.FnChkApprv(strUnqID, StrMnuId)
                If strChkAuth(0) = "0" Then
                    'This block for insert in UnAuth Table and call in facade class
                    Call FnAssignToDS(dsTemp, "LSTAPPRVDBY", "Auto", "ITEMDET")
                    Call FnAssignToDS(dsTemp, "LSTAPPRVDDT", AccessdDt, "ITEMDET")
                    Call FnAssignToDS(dsTemp, "APPROVE", "Y", "ITEMDET")
                    Call FnAssignToDS(dsTemp, "REJECT", "N", "ITEMDET")
                    Call FnAssignToDS(dsTemp, "SENDTOEDIT", "N", "ITEMDET")
                Else

                    ' Without automatic approval, the approve flags are set but LSTAPPRVDBY and
                    ' LSTAPPRVDDT are left as they were.
                    Call FnAssignToDS(dsTemp, "APPROVE", "Y", "ITEMDET")
                    Call FnAssignToDS(dsTemp, "REJECT", "N", "ITEMDET")
                    Call FnAssignToDS(dsTemp, "SENDTOEDIT", "N", "ITEMDET")

                End If
                Call FnAssignToDS(dsTemp, "PURPOSE", Purp, "ITEMDET")
                Call FnAssignToDS(dsTemp, "ID", KeyFldID, "ITEMDET")
                Call FnAssignToDS(dsTemp, "SUBID", SubID, "ITEMDET")

            End If
            Call FnAssignToDS(dsTemp, "CRTDBY", AccessdBy, "ITEMDET")
            Call FnAssignToDS(dsTemp, "CRTDDT", AccessdDt, "ITEMDET")
            strTmpAdds = objTDll.FnXMLInAttrFrmt(dsTemp)
            Return strTmpAdds
        Catch
            Throw
        End Try


    End Function


    Private Function FnAssignToDS(ByRef DSet As DataSet, ByVal ItmName As String, ByVal ItmVal As String, Optional ByVal TblNumber As String = "0")
        Dim iCnt, iCnt1 As Integer
        ' The table argument is a string and selects a table by name; every call in this file
        ' passes "ITEMDET". A new column is filled in every row, while an existing column is
        ' updated only in the row at index inti. For example, APPROVE added as "Y" to three rows
        ' fills all three, and a later "N" changes one row.
        Try
            If Not DSet.Tables(TblNumber).Columns.Contains(ItmName) Then
                DSet.Tables(TblNumber).Columns.Add(ItmName, Type.GetType("System.String"))
                For iCnt = 0 To DSet.Tables(TblNumber).Rows.Count - 1
                    If Not ItmVal = "" Then
                        DSet.Tables(TblNumber).Rows(iCnt).Item(ItmName) = ItmVal.ToString
                    End If
                Next
            Else
                If Not ItmVal = "" Then
                    DSet.Tables(TblNumber).Rows(inti).Item(ItmName) = ItmVal.ToString
                End If
            End If
        Catch
            Throw
        End Try
    End Function


    Private Function FnAssignToDSAdd(ByRef DSet As DataSet, ByVal ItmName As String, ByVal ItmVal As String)
        ' Always adds the column, so a name already present throws DuplicateNameException. Only
        ' the first row is written, and an empty table throws.
        Try
            DSet.Tables(0).Columns.Add(ItmName, Type.GetType("System.String"))
            DSet.Tables(0).Rows(0).Item(ItmName) = ItmVal.ToString
        Catch ex As Exception
            Throw
        End Try
    End Function
    Private Function FnAssignToDSApp(ByRef DSet As DataSet, ByVal strItmName As String, ByVal strItmVal As String, Optional ByVal StrTblNum As String = "0")
        Dim iCnt, iCnt1 As Integer
        Dim blnexists As Boolean = False
        ' Looks for the column by exact name and adds it only when absent. It then writes every
        ' row, unlike FnAssignToDS, which writes one row once the column exists. Empty values
        ' write nothing.
        Try
            For iCnt = 0 To DSet.Tables(StrTblNum).Columns.Count - 1
                If DSet.Tables(StrTblNum).Columns(iCnt).ColumnName = strItmName Then
                    blnexists = True
                    Exit For
                End If
            Next
            If Not blnexists Then
                DSet.Tables(StrTblNum).Columns.Add(strItmName, Type.GetType("System.String"))
            End If
            For iCnt = 0 To DSet.Tables(StrTblNum).Rows.Count - 1
                If Not strItmVal = "" Then
                    DSet.Tables(StrTblNum).Rows(iCnt).Item(strItmName) = strItmVal.ToString
                End If
            Next
        Catch
            Throw
        Finally

        End Try
    End Function

End Class
End Namespace
