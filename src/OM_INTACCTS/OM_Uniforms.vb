' Serves one screen that records uniform requests and changes account status, turning XML requests
' from the screen into database work and back. Each public function first lets FuncGetXMLString
' fill the shared dsOM dataset, ColnEntVar and StrErrMsg from the request. The database entry
' points then copy user, menu, operation tag, branch and language values into instance fields and
' open a connection keyed by strUnqID. They pick the work by operation tag and do it through
' DAL_Uniforms, the pending-record store in TTUnAuthorized and the draft store, committing or
' rolling back on objTxn under the same key. Answers are two-element string arrays: element 0 is a
' status code and element 1 is dsOM plus appended messages serialized back to XML. The private
' confirm and view helpers read strUnqID, strOPRTN, strMnuID and similar fields that only the
' public entry points set, so they depend on such a call coming first on the same instance.
Imports System.Xml
Imports System.Data
Imports System.Data.SqlClient
Imports System.Collections.Generic
Imports WELNONOFRW.FRW
Imports WELNONOFRW.FRW.CBSExpImp
Imports TTDataAccess.FRW
Imports WELNONO.DAL_Address
Imports WELNONOFRW.FRW.TTXMLMessage
Imports WELNONOFRW.FRW.TTSeqCreator
Imports WELNONOFRW.FRW.TTDeveloper
Imports WELNONOFRW.FRW.CBS_Config
Imports WELNONOFRW.FRW.TTUnAuthorized
Imports WELNONOFRW.FRW.TTDraft
Imports WELNONO.WELNONOGEN
Imports WELNONO.DAL_WELNONO


Namespace OM_INTACCTS
Public Class OM_Uniforms
#Region "<<VARIABLE DECLARATION>>"
    ''' <summary>
    ''' Source of the next serial number that FnGetAutoNum turns into a new Slno for tag N.
    ''' </summary>
    Dim objseq As New TTSeqCreator.DAComCon_SeqCreator
    Dim objAdds As New DAL_Address
    Dim objBSyGen As WELNONOGEN.clsWELNONOGEN = New WELNONOGEN.clsWELNONOGEN
    Dim objDALBSy As DAL_WELNONO.clsWELNONO = New DAL_WELNONO.clsWELNONO
    ''' <summary>
    ''' Business-layer object that receives the screen caption and schema before database work and
    ''' performs the key field validation used by FnConfirm and FnView.
    ''' </summary>
    Dim objBL As INTACCTS.BL.BL_ChngAcctStatus = New INTACCTS.BL.BL_ChngAcctStatus
    ''' <summary>
    ''' Data access for uniform records and account status rows. Each method answers with a string
    ''' array: element 0 is checked against codes such as "-1" and "0", and element 1 carries either
    ''' XML data or message text.
    ''' </summary>
    Dim objDAL As New INTACCTS.DAL.DAL_Uniforms
    ''' <summary>
    ''' Connection and transaction holder. FuncCreateConnection, FuncBeginTransaction, commit,
    ''' rollback and FuncCloseConnection all take strUnqID, so the same key has to reach every call
    ''' that belongs to one request.
    ''' </summary>
    Dim objTxn As New TTDataAccess.FRW.TTDataAccess.DAComCon
    Dim objXMLMsg As New TTXMLMessage.clsXMLMessage
    ''' <summary>
    ''' Supplies the connection string that each database entry point reads before opening its
    ''' connection.
    ''' </summary>
    Dim objBConfg As New CBS_Config.CBS_Config
    Dim objSeqGen As New TTSeqCreator.DAComCon_SeqCreator
    ''' <summary>
    ''' Pending-record store used by fetch, confirm, approve and reject; objuna below is a second
    ''' instance that only the NC and GC branch of FnSetToDB uses.
    ''' </summary>
    Dim objUnAuth As New WELNONOFRW.FRW.TTUnAuthorized.TTUnAuthorized
    ''' <summary>
    ''' objTTDepr and objTDll are two instances of the same helper type and are used interchangeably
    ''' to convert between XML and DataSet and to read message text from resources.
    ''' </summary>
    Dim objTTDepr As New TTDeveloper.StrManip
    Dim objTDll As New TTDeveloper.StrManip
    ''' <summary>
    ''' Draft store, read for tag G in FnFetchHDU and cleared in FnSetAcctStat after a GC save.
    ''' </summary>
    Dim objDrafts As New WELNONOFRW.FRW.TTDraft.DAL_Draft
    ''' <summary>
    ''' Dataset of the current request. FuncGetXMLString refills it on each call and several
    ''' branches replace it with fetched data, so whatever a method last left here is what gets
    ''' serialized into the answer. TBLCONTROL, TBLCONTROLDEF and INT_tAcctMst are read by name, and
    ''' a request lacking the table a branch reads ends in an exception.
    ''' </summary>
    Dim dsOM As DataSet
    ''' <summary>
    ''' Header values of the request (ids, tag, dates), filled by FuncGetXMLString, read with
    ''' FnRtnEntColValue and changed with FnChngEntColValues before being written back into the
    ''' answer XML.
    ''' </summary>
    Private ColnEntVar() As Collection
    Dim strLang As String = "en-US"
    ''' <summary>
    ''' strScrMVal mirrors strScrMnVal, the record's Slno, and is the record key handed to the
    ''' pending-record and status calls; strTxnFlg is set to "Y" by the fetch and confirm helpers
    ''' and tells their Catch blocks to roll back.
    ''' </summary>
    Dim strTxnFlg, strKeyID, strScrMVal As String
    Dim strConn As String
    Dim StrErrMsg, XMLSchema As String
    ''' <summary>
    ''' Result array kept as a field: FnSetToDB and FnDeleteFrmDB write into it under a differently
    ''' cased name, which VB treats as the same identifier, so its contents persist between calls.
    ''' </summary>
    Dim strLclRet(2) As String
    ''' <summary>
    ''' strUnqID joins user id, menu id and request timestamp, e.g. "U1" &amp; "M9" &amp; "T3" gives
    ''' "U1M9T3"; it keys the connection, the transaction, the sequence and the pending-record
    ''' calls.
    ''' </summary>
    Dim strScrID, strUsrID, strOPRTN, strMnuID, strLogDt, strLogDtTime, strUnqID, strTName, strBrId As String
    Dim strXML As String
    Dim XMLCaption As String
    Dim xmlDoc As New XmlDocument
    Dim strOprBrID As String
    Dim strDispFld, strTblName As String
    ''' <summary>
    ''' Menu id under which a parent pending record is inserted first when it is non-empty.
    ''' FnSetToDB overwrites it with the request's evScrId on every call.
    ''' </summary>
    Private _ParentMnuId As String
    Private _ParentScrId As String
    ''' <summary>
    ''' Body stored for the parent pending record by FnSetUnAuthorize; the record under the screen's
    ''' own menu id gets the screen's XML instead.
    ''' </summary>
    Private _ParentXML As String
    Dim strScrMnVal As String
    Dim Ret(2) As String
    ''' <summary>
    ''' HDU_PK_ID from TBLCONTROLDEF, the key FnGETUnAuth uses to find the pending record for tag U.
    ''' </summary>
    Dim strPKID As String
    Dim objuna As New TTUnAuthorized.TTUnAuthorized
#End Region


#Region "<<PROPERTY DECLARATION>>"
    ''' <summary>
    ''' Schema text handed to each FuncGetXMLString call and copied to objBL.ScrXmlSchema before
    ''' database work.
    ''' </summary>
    Public Property ScrXmlSchema() As String
        Get
            Return XMLSchema
        End Get
        Set(ByVal value As String)
            XMLSchema = value
        End Set
    End Property


    ''' <summary>
    ''' Caption copied to objBL.ScrXmlCaption by the fetch, save and delete entry points.
    ''' </summary>
    Public Property ScrXmlCaption() As String
        Get
            Return XMLCaption
        End Get
        Set(ByVal value As String)
            XMLCaption = value
        End Set
    End Property

    Property ParentScrId() As String
        Get
            Return _ParentScrId
        End Get
        Set(ByVal value As String)
            _ParentScrId = value
        End Set
    End Property
    Property ParentMnuId() As String
        Get
            Return _ParentMnuId
        End Get
        Set(ByVal value As String)
            _ParentMnuId = value
        End Set
    End Property
    ''' <summary>
    ''' XML body that FnSetUnAuthorize stores under _ParentMnuId when it creates the parent pending
    ''' record.
    ''' </summary>
    Property ParentXML() As String
        Get
            Return Me._ParentXML
        End Get
        Set(ByVal value As String)
            Me._ParentXML = value
        End Set
    End Property
#End Region

#Region "<<FUNCTIONS AND PROCEDURE>>"
    ''' <summary>
    ''' Returns the next serial number for strPurpose. GetNextValue answers with XML, which is
    ''' turned into a DataSet, and the Value column of its first row is returned. With no rows the
    ''' function ends without a Return and yields Nothing.
    ''' </summary>
    Private Function FnGetAutoNum(ByVal strUnqID As String, ByVal strPurpose As String)
        Try
            Dim strVal As System.String = Nothing
            Dim ds, ds1 As New DataSet
            ' The sequence is requested with an empty branch id; because strBrId is an instance
            ' field, the value read from evBrId is blanked as well for the rest of the request.
            strBrId = ""
            ds = objTTDepr.FnXMLToDS(objseq.GetNextValue(strUnqID, strPurpose, strBrId), "")
            If ds.Tables(0).Rows.Count > 0 Then
                strVal = ds.Tables(0).Rows(0).Item("Value")
                Return strVal
            End If


        Catch ex As Exception
            Throw
        Finally
        End Try
    End Function
    ''' <summary>
    ''' Loads a record for display or edit according to the operation tag. Tag N assigns a new Slno,
    ''' tag U swaps dsOM for a stored pending copy, and tag V and tags M, H and G copy the saved
    ''' uniform fields into TBLCONTROL. Element 0 is "-1" on success, "0" when a pending or
    ''' modifiable record is missing, and "1" when the V or M/H/G branch returns a validation
    ''' message.
    ''' </summary>
    Public Function FnFetchFrmDB(ByVal XMLStr As String, Optional ByVal AllowOverride As Boolean = False) As String()
        Try
            Dim RetXML(2), RetDet(2), Ret(2), strlclret(2) As String
            Dim dset As DataSet
            Dim strVal As String

            ' Fills ColnEntVar, dsOM and StrErrMsg from the request; everything below reads these
            ' fields.
            objXMLMsg.FuncGetXMLString(XMLStr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)
            strScrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evScrId")
            strUsrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evUsrId")
            strOPRTN = objBSyGen.FnRtnEntColValue(ColnEntVar, "evOprtnTag")
            strMnuID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evMnuId")
            strLogDt = objBSyGen.FnRtnEntColValue(ColnEntVar, "evLogDt")
            strLogDtTime = objBSyGen.FnRtnEntColValue(ColnEntVar, "evDateTime")
            strOprBrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBrID")
            strLang = objBSyGen.FnRtnEntColValue(ColnEntVar, "evUsrBrwLang")
            strBrId = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBrId")
            strUnqID = strUsrID & strMnuID & strLogDtTime

            strConn = objBConfg.GetCnStr
            objBL.ScrXmlCaption = XMLCaption
            objBL.ScrXmlSchema = XMLSchema
            ' Opens the connection under strUnqID; Finally closes it with the same key, so
            ' strUnqID must keep its value until then.
            objTxn.FuncCreateConnection(strUnqID, strConn)
            strTName = "INT_tAcctMst"

            ' strVal is the record's Slno from TBLCONTROL and is the key for every objDAL call
            ' below, while strScrMnVal reads Slno from whichever table comes first in dsOM.
            strVal = dsOM.Tables("TBLCONTROL").Rows(0)("Slno")
            strPKID = dsOM.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID")
            strScrMnVal = dsOM.Tables(0).Rows(0)("Slno")
            strScrMVal = strScrMnVal
            strTblName = dsOM.Tables(0).TableName

            Select Case strOPRTN
                Case "N"
                    ' Tag N writes a fresh number from the UniSno sequence into TBLCONTROL.Slno,
                    ' and the answer carries it back with status "-1".
                    dsOM.Tables("TBLCONTROL").Rows(0)("Slno") = FnGetAutoNum(strUnqID, "UniSno")
                    RetDet(0) = "-1"
                Case "U"
                    Dim dsUnAuth As DataSet = New DataSet
                    strPKID = dsOM.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID")
                    ' Tag U looks up the pending record by HDU_PK_ID. Its XML sits in the first
                    ' cell of the returned data, so it is parsed twice: once into a table, then
                    ' that cell's text into the new dsOM.
                    strlclret = objUnAuth.FnGETUnAuth(strUnqID, strPKID)
                    If strlclret(0) = "-1" Then
                        dsUnAuth = objTTDepr.FnXMLToDS(strlclret(1), "")
                        dsOM = objTTDepr.FnXMLToDS((dsUnAuth.Tables(0).Rows(0)(0)), "")
                        RetDet(0) = "-1"
                    Else
                        ' No pending record gives message V017 and status "0", but processing
                        ' still falls through to the common answer built after the Select.
                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "V017", "PROCESS", objTTDepr.FNReadResource("V017", strLang, "MSG"), "")
                        RetDet(0) = "0"
                    End If
                Case "V"
                    Dim strRetValue As String
                    Dim strGetExcFra, strValidSchFra As String
                    Dim dsGetExcFra, dsGetExcFraMain, dsSchFraMain, dsValidSchFra, dsValidSchFraMain As DataSet
                    dsGetExcFra = New DataSet
                    dsGetExcFraMain = New DataSet
                    dsSchFraMain = New DataSet
                    dsValidSchFra = New DataSet
                    dsValidSchFraMain = New DataSet
                    ' Tag V first checks the Slno: "0" means not found and is reported below as
                    ' P019 with status "1"; "-1" leads to the fetch.
                    strRetValue = objDAL.FnIDChk_ForViewUniform(strUnqID, strVal, Nothing)
                    If strRetValue = "0" Then
                        RetXML(0) = "0"
                    End If
                    If strRetValue = "-1" Then
                        RetXML = objDAL.FnFtchUniform(strUnqID, strVal)
                        If RetXML(0) = "-1" Then
                            Dim ds, ds1, ds2 As DataSet
                            ds = New DataSet
                            ds1 = New DataSet
                            ds2 = New DataSet
                            ds2 = objTDll.FnXMLToDS(RetXML(1), "")
                            ' Copies the nine saved fields of the first fetched row over
                            ' TBLCONTROL; the other TBLCONTROL columns, Slno included, keep the
                            ' request's values.
                            With dsOM.Tables("TBLCONTROL").Rows(0)
                                .Item("SchoolName") = ds2.Tables(0).Rows(0)("SchoolName")
                                .Item("RepBy") = ds2.Tables(0).Rows(0)("RepBy")
                                .Item("TotNoStud") = ds2.Tables(0).Rows(0)("TotNoStud")
                                .Item("Branch") = ds2.Tables(0).Rows(0)("Branch")
                                .Item("UnifmAmount") = ds2.Tables(0).Rows(0)("UnifmAmount")
                                .Item("NoteAmount") = ds2.Tables(0).Rows(0)("NoteAmount")
                                .Item("OthCharg") = ds2.Tables(0).Rows(0)("OthCharg")
                                .Item("WheReject") = ds2.Tables(0).Rows(0)("WheReject")
                                .Item("Remarks") = ds2.Tables(0).Rows(0)("Remarks")
                            End With
                        Else
                            ' The record passed the check but could not be fetched, so V017 is
                            ' returned at once with status "1".
                            StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "V017", "VALIDATION", objTDll.FNReadResource("V017", strLang, "MSG"), "")
                            RetXML(0) = "1"
                            RetXML(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                            Return RetXML
                        End If
                    End If
                    If RetXML(0) = "0" Then
                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P019", "VALIDATION", objTDll.FNReadResource("P019", strLang, "MSG"), "")
                        RetXML(0) = "1"
                        RetXML(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                        Return RetXML
                    End If
                    RetXML(0) = "-1"
                    RetXML(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                    Return RetXML
                Case "M", "H", "G"
                    Dim strRetValue As String
                    ' Tags M, H and G need the record to be modifiable; "-1" leads to the same
                    ' fetch and copy as tag V, and any other answer ends with V194 and status "0".
                    strRetValue = objDAL.FnWhetherForModifyUniform(strUnqID, strVal, Nothing)
                    If strRetValue = "-1" Then
                        RetXML = objDAL.FnFtchUniform(strUnqID, strVal)
                        If RetXML(0) = "-1" Then

                            Dim ds, ds1, ds2 As DataSet
                            ds = New DataSet
                            ds1 = New DataSet
                            ds2 = New DataSet
                            ds2 = objTDll.FnXMLToDS(RetXML(1), "")
                            With dsOM.Tables("TBLCONTROL").Rows(0)
                                .Item("SchoolName") = ds2.Tables(0).Rows(0)("SchoolName")
                                .Item("RepBy") = ds2.Tables(0).Rows(0)("RepBy")
                                .Item("TotNoStud") = ds2.Tables(0).Rows(0)("TotNoStud")
                                .Item("Branch") = ds2.Tables(0).Rows(0)("Branch")
                                .Item("UnifmAmount") = ds2.Tables(0).Rows(0)("UnifmAmount")
                                .Item("NoteAmount") = ds2.Tables(0).Rows(0)("NoteAmount")
                                .Item("OthCharg") = ds2.Tables(0).Rows(0)("OthCharg")
                                .Item("WheReject") = ds2.Tables(0).Rows(0)("WheReject")
                                .Item("Remarks") = ds2.Tables(0).Rows(0)("Remarks")
                            End With
                        End If
                        ' A fetch answer of "0" becomes V017 with status "1"; every other fetch
                        ' answer is returned with status "-1".
                        If RetXML(0) = "0" Then
                            StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "V017", "VALIDATION", objTDll.FNReadResource("V017", strLang, "MSG"), "")
                            RetXML(0) = "1"
                            RetXML(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                            Return RetXML
                        End If
                        RetXML(0) = "-1"
                        RetXML(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                        Return RetXML
                    Else
                        ' This message is logged under code V194 and its text is read from
                        ' resource V194 in the user's language.
                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "V194", "VALIDATION", objTTDepr.FNReadResource("V194", strLang, "MSG"), "")
                        RetDet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                        RetDet(0) = "0"
                        Return RetDet
                    End If
            End Select
            ' Only tags N and U, or a tag this Select does not list, reach this point; the task
            ' name becomes ChkLstBoxLoad before dsOM is serialized.
            objBSyGen.FnChngEntColValues(ColnEntVar, "evTaskName", "ChkLstBoxLoad")
            RetDet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
            Return RetDet

        Catch ex As Exception
            Throw
        Finally
            ' Runs on return and on exception alike, so each call closes the connection it opened.
            objTxn.FuncCloseConnection(strUnqID)
        End Try
    End Function
    ''' <summary>
    ''' Saves the screen for the confirm tags: NC and GC insert, MC update, A approve, R reject.
    ''' Each branch serializes dsOM as the record body, calls one objDAL method and commits or rolls
    ''' back on objTxn according to its answer. Element 0 follows that outcome, and element 1
    ''' carries dsOM with the appended message.
    ''' </summary>
    Public Function FnSetToDB(ByVal XMLStr As String, ByVal AllowOverride As Boolean) As String()
        Try
            Dim RetXML(2) As String
            Dim strVal As String
            Dim Act, updt As String
            Dim strCrtdBy As String
            Dim strCrtdDt As String
            Dim sMsgID As String
            Dim str As String
            Dim MA, UNA As String
            Dim UnAuth As TTUnAuthorized.TTUnAuthorized
            Dim strOprTag As String
            Dim iFratype As String
            Dim strList As String


            objXMLMsg.FuncGetXMLString(XMLStr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)
            strScrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evScrId")
            strUsrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evUsrId")
            strOPRTN = objBSyGen.FnRtnEntColValue(ColnEntVar, "evOprtnTag")
            strMnuID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evMnuId")
            strBrId = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBrId")
            strLogDtTime = objBSyGen.FnRtnEntColValue(ColnEntVar, "evDateTime")
            strLang = objBSyGen.FnRtnEntColValue(ColnEntVar, "evUsrBrwLang")
            strOprBrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBrID")
            strUnqID = strUsrID & strMnuID & strLogDtTime

            strConn = objBConfg.GetCnStr
            objTxn.FuncCreateConnection(strUnqID, strConn)
            strTName = "INT_tAcctMst"

            ' strVal, strScrMnVal and strCrtdBy all take TBLCONTROL's Slno, since column lookup
            ' ignores case. The pending-record calls therefore receive the Slno as their
            ' created-by argument.
            strVal = dsOM.Tables("TBLCONTROL").Rows(0).Item("Slno")
            strScrMnVal = dsOM.Tables("TBLCONTROL").Rows(0).Item("SlNo")
            strScrMVal = strScrMnVal
            strTblName = dsOM.Tables(0).TableName
            ' The parent menu id is taken from evScrId, so the parent-record logic below runs
            ' whenever the request carries a screen id.
            _ParentMnuId = objBSyGen.FnRtnEntColValue(ColnEntVar, "evScrId")
            strCrtdBy = dsOM.Tables("TBLCONTROL").Rows(0).Item("SlNo")
            strCrtdDt = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBusnsDt")
            str = objBSyGen.FnRtnEntColValue(ColnEntVar, "evUsrId")
            objBL.ScrXmlCaption = XMLCaption
            objBL.ScrXmlSchema = XMLSchema
            Select Case strOPRTN
                Case "NC", "GC"
                    ' NC and GC: when a parent id is set and no pending record exists under it yet
                    ' ("0"), one is inserted with the whole dataset as its body; then the record
                    ' itself is inserted through FnInsertEduAid.
                    strList = objTDll.FnDSToXML(dsOM)
                    If _ParentMnuId <> "" Then
                        Ret = objuna.FnFetchFrmUnAuth(strUnqID, _ParentMnuId, strScrMnVal, strOprBrID)
                        If Ret(0) = "0" Then
                            Ret = objuna.FnInsertUnAuth(strUnqID, _ParentMnuId, strScrMnVal, strOprBrID, strCrtdBy, str, strCrtdDt, strList)
                        End If
                    End If

                    strlclret = objDAL.FnInsertEduAid(strUnqID, strVal, strList)
                    If strlclret(0) = "-1" Then
                        RetXML(0) = "-1"
                        ' Both outcomes are logged under code P020; on failure the text comes from
                        ' resource P006 instead.
                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P020", "Process", objTDll.FNReadResource("P020", strLang, "MSG"), "")
                        objTxn.FuncCommitTransaction(strUnqID)
                    Else
                        RetXML(0) = "0"
                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P020", "Process", objTDll.FNReadResource("P006", strLang, "MSG"), "")
                        objTxn.FuncRollbackTransaction(strUnqID)
                    End If
                    RetXML(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)

                    Return RetXML

                Case "MC"
                    ' MC stores the dataset as a pending record first. With a parent id and no
                    ' parent record yet, the parent is inserted and, if that returns "-1", a
                    ' second record under the screen's own menu id. An existing parent record or
                    ' an empty parent id goes straight to the own-menu insert. MA becomes "0" when
                    ' the parent insert or the final insert does not return "-1".
                    updt = objTDll.FnDSToXML(dsOM)
                    If _ParentMnuId <> "" Then
                        strLclRet = objUnAuth.FnFetchFrmUnAuth(strUnqID, _ParentMnuId, strScrMnVal, strOprBrID)
                        If strLclRet(0) = "0" Then
                            strLclRet = objUnAuth.FnInsertUnAuth(strUnqID, _ParentMnuId, strScrMnVal, strOprBrID, strCrtdBy, strUsrID, strCrtdDt, updt)
                            If strLclRet(0) = "-1" Then
                                strLclRet = objUnAuth.FnInsertUnAuth(strUnqID, strMnuID, strScrMnVal, strOprBrID, strCrtdBy, strUsrID, strCrtdDt, updt)
                                If strLclRet(0) <> "-1" Then
                                    MA = "0"
                                End If
                            Else
                                MA = "0"
                            End If
                        Else
                            strLclRet = objUnAuth.FnInsertUnAuth(strUnqID, strMnuID, strScrMnVal, strOprBrID, strCrtdBy, strUsrID, strCrtdDt, updt)
                            If strLclRet(0) <> "-1" Then
                                MA = "0"
                            End If
                        End If
                    Else
                        strLclRet = objUnAuth.FnInsertUnAuth(strUnqID, strMnuID, strScrMnVal, strOprBrID, strCrtdBy, strUsrID, strCrtdDt, updt)
                        If strLclRet(0) <> "-1" Then
                            MA = "0"
                        End If
                    End If
                    ' The update is then written through FnUpEduAid. Success is logged under P020
                    ' with text from resource P001; failure is logged as E001 with a rollback.
                    strLclRet = objDAL.FnUpEduAid(strUnqID, strVal, updt)
                    If strLclRet(0) = "-1" Then
                        RetXML(0) = "-1"
                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P020", "Process", objTDll.FNReadResource("P001", strLang, "MSG"), "")
                        objTxn.FuncCommitTransaction(strUnqID)
                    Else
                        RetXML(0) = "0"
                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "E001", "Error", objTDll.FNReadResource("E001", strLang, "MSG"), "")
                        objTxn.FuncRollbackTransaction(strUnqID)
                    End If
                    RetXML(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                    Return RetXML

                ' A: the pending record is approved first, and only when FnApprove answers "1" is
                ' the uniform approved in the database.
                Case "A"
                    Dim Ret() As String
                    Dim strMsgID As String
                    Act = objTDll.FnDSToXML(dsOM)
                    UnAuth = New TTUnAuthorized.TTUnAuthorized
                    Dim dsRecRet As New DataSet
                    Dim objstr As New TTDeveloper.StrManip
                    Ret = UnAuth.FnApprove(strUnqID, strMnuID, strScrMnVal, strOprBrID, strUsrID, strCrtdDt)
                    If Ret(0) = "1" Then
                        strLclRet = objDAL.FnApproveUniform(strUnqID, strVal, Act)


                        ' In this branch a "-1" from FnApproveUniform takes the rollback path with
                        ' E001; any other answer removes the pending records, commits and reports
                        ' P003.
                        If strLclRet(0) = "-1" Then
                            RetXML(0) = "0"
                            StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "E001", "Error", objTDll.FNReadResource("E001", strLang, "MSG"), "")
                            objTxn.FuncRollbackTransaction(strUnqID)
                        Else
                            strLclRet = UnAuth.FnDelUnAuthRecs(strUnqID, strMnuID, strScrMnVal, strLang)
                            RetXML(0) = "-1"
                            StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P003", "Process", objTDll.FNReadResource("P003", strLang, "MSG"), "")
                            objTxn.FuncCommitTransaction(strUnqID)
                        End If
                    Else

                        ' Other approval answers map to messages: 2 to P014, 3 to P007, 4 to V040
                        ' and 5 to P008. The status is "0" in each case, and this branch neither
                        ' commits nor rolls back.
                        If Ret(0) = "2" Then
                            strMsgID = "P014"
                        ElseIf Ret(0) = "3" Then
                            strMsgID = "P007"
                        ElseIf Ret(0) = "4" Then
                            strMsgID = "V040"
                        ElseIf Ret(0) = "5" Then
                            strMsgID = "P008"
                        End If
                        RetXML(0) = "0"
                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, strMsgID, "Process", objstr.FNReadResource(strMsgID, strLang, "MSG"), "")
                    End If
                    RetXML(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                    Return RetXML

                ' R: as with approval, a "-1" from FnRejectUniform takes the rollback path with
                ' E001, and any other answer commits with P004.
                Case "R"
                    Dim Rej As String
                    Rej = objTDll.FnDSToXML(dsOM)
                    strLclRet = objDAL.FnRejectUniform(strUnqID, strVal, Rej)

                    If strLclRet(0) = "-1" Then
                        RetXML(0) = "0"
                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "E001", "Error", objTDll.FNReadResource("E001", strLang, "MSG"), "")
                        objTxn.FuncRollbackTransaction(strUnqID)
                    Else
                        RetXML(0) = "-1"
                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P004", "Process", objTDll.FNReadResource("P004", strLang, "MSG"), "")
                        objTxn.FuncCommitTransaction(strUnqID)
                    End If
                    RetXML(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                    Return RetXML

                ' NC and GC are already handled above. NF and GF, like any tag not listed, do no
                ' work and return an array whose elements are both Nothing.
                Case "NF", "GF"

            End Select

            Return RetXML

        Catch ex As Exception
            Throw
        Finally
            objTxn.FuncCloseConnection(strUnqID)
        End Try

    End Function
    ''' <summary>
    ''' Deletes the uniform whose Slno is in TBLCONTROL. A "-1" from FnDeleteUniform is handled as
    ''' failure (E001, rollback, status "0"); any other answer commits and reports P002 with status
    ''' "-1".
    ''' </summary>
    Public Function FnDeleteFrmDB(ByVal XMLStr As String, Optional ByVal AllowOverride As Boolean = False) As String()
        Try
            Dim RetXML(2) As String
            Dim strVal As String
            Dim strTranDt As String
            Dim dttnbal As String
            Dim ViewXML As String

            objXMLMsg.FuncGetXMLString(XMLStr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)
            strScrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evScrId")
            strUsrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evUsrId")
            strOPRTN = objBSyGen.FnRtnEntColValue(ColnEntVar, "evOprtnTag")
            strMnuID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evMnuId")
            strTranDt = objBSyGen.FnRtnEntColValue(ColnEntVar, "evLogDt")
            strLogDtTime = objBSyGen.FnRtnEntColValue(ColnEntVar, "evDateTime")
            strOprBrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBrID")
            strLang = objBSyGen.FnRtnEntColValue(ColnEntVar, "evUsrBrwLang")
            strBrId = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBrId")
            strUnqID = strUsrID & strMnuID & strLogDtTime

            strConn = objBConfg.GetCnStr
            objBL.ScrXmlCaption = XMLCaption
            objBL.ScrXmlSchema = XMLSchema
            objTxn.FuncCreateConnection(strUnqID, strConn)
            strTName = "INT_tAcctMst"

            strVal = dsOM.Tables("TBLCONTROL").Rows(0)("Slno")

            strlclret = objDAL.FnDeleteUniform(strUnqID, strVal, ViewXML)

            If strlclret(0) = "-1" Then
                RetXML(0) = "0"
                StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "E001", "Error", objTDll.FNReadResource("E001", strLang, "MSG"), "")
                objTxn.FuncRollbackTransaction(strUnqID)
            Else
                RetXML(0) = "-1"
                StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P002", "Process", objTDll.FNReadResource("P002", strLang, "MSG"), "")
                objTxn.FuncCommitTransaction(strUnqID)
            End If
            RetXML(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
            Return RetXML
        Catch ex As Exception
            Throw
        Finally
            objTxn.FuncCloseConnection(strUnqID)
        End Try
    End Function
    ''' <summary>
    ''' Answers a UI event by recomputing the task name and date fields through FnSetTaskGrp without
    ''' touching the database; the status is "-1" unless an exception is thrown. The request must
    ''' carry an INT_tAcctMst table with a row, since FnSetTaskGrp reads row 0.
    ''' </summary>
    Public Function FnCallFrmUIEvent(ByVal XMLStr As String, ByVal Ctrl As String, ByVal EventName As String, Optional ByVal AllowOverride As Boolean = False) As String()
        Try
            Dim RetXML(2) As String
            objXMLMsg.FuncGetXMLString(XMLStr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)
            dsOM = FnSetTaskGrp(dsOM)
            RetXML(0) = "-1"
            RetXML(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
            Return RetXML

        Catch ex As Exception
            Throw
        End Try

    End Function
    ''' <summary>
    ''' Resets dsOM before parsing so nothing from an earlier call remains, then fills
    ''' TBLCONTROL.OprBrID from the request's evBrID.
    ''' </summary>
    Public Function FnInitPage(ByVal XMLStr As String, Optional ByVal AllowOverride As Boolean = False) As String()
        Try
            Dim RetXML(2) As String
            dsOM = New DataSet
            objXMLMsg.FuncGetXMLString(XMLStr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)
            dsOM.Tables("TBLCONTROL").Rows(0).Item("OprBrID") = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBrID")

            RetXML(0) = "-1"
            RetXML(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
            Return RetXML
        Catch ex As Exception
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Returns list items for purpose as XML and replaces dsOM with them. The two collections are
    ''' created empty and nothing fills them, ACS included, so FnRtnListItem receives no header ids
    ''' or values.
    ''' </summary>
    Public Function FnRtnListItem(ByVal purpose As String, ByVal xmlstr As String) As String
        Try
            Dim xmlstrs As String = Nothing
            Dim ColHDIDS As New Collection
            Dim ValueHDIDS As New Collection
            dsOM = New DataSet
            objXMLMsg.FuncGetXMLString(xmlstr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)
            strScrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evScrId")
            strUsrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evUsrId")
            strOPRTN = objBSyGen.FnRtnEntColValue(ColnEntVar, "evOprtnTag")
            strMnuID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evMnuId")
            strLogDt = objBSyGen.FnRtnEntColValue(ColnEntVar, "evLogDt")
            strLogDtTime = objBSyGen.FnRtnEntColValue(ColnEntVar, "evDateTime")
            strUnqID = strUsrID & strMnuID & strLogDtTime

            Select Case purpose
                Case "ACS"

            End Select

            dsOM = objDALBSy.FnRtnListItem(strUnqID, purpose, ValueHDIDS, ColHDIDS)
            Return objTTDepr.FnDSToXML(dsOM)

        Catch ex As Exception
            Throw
        End Try
    End Function

#Region "<<FUNCTIONS AND PROCEDURE FOR CONFIRM>>"

    ''' <summary>
    ''' Validates the key fields through objBL and, unless that answers "0", dispatches on the tag
    ''' stored by an earlier call: NC, MC and GC to FnSetAcctStat, A to FnApprove, R to FnReject.
    ''' Other tags return the validation answer unchanged.
    ''' </summary>
    Private Function FnConfirm(ByVal XMLStr As String, ByVal AllowOverride As Boolean) As String()
        Try
            Dim RetXML(2) As String
            RetXML = objBL.FnKeyFiledValdtion(XMLStr, strUnqID)
            If RetXML(0) <> "0" Then
                If strOPRTN = "NC" Or strOPRTN = "MC" Or strOPRTN = "GC" Then
                    RetXML = FnSetAcctStat(XMLStr, AllowOverride)
                ElseIf strOPRTN = "A" Then
                    RetXML = FnApprove(XMLStr, AllowOverride)
                ElseIf strOPRTN = "R" Then
                    RetXML = FnReject(XMLStr, AllowOverride)
                End If
            End If
            Return RetXML
        Catch ex As Exception
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Routes a view. V and M need the key validation to answer "-1" before FnFetchDetls loads the
    ''' account; G, U and H load by HDU_PK_ID in FnFetchHDU. Other tags return an array of Nothing.
    ''' </summary>
    Private Function FnView(ByVal XMLStr As String) As String()
        Try
            Dim RetXML(2) As String
            objXMLMsg.FuncGetXMLString(XMLStr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)
            Select Case strOPRTN
                Case "V", "M"
                    RetXML = objBL.FnKeyFiledValdtion(XMLStr, strUnqID)

                    If RetXML(0) = "-1" Then
                        RetXML = FnFetchDetls(XMLStr)
                    End If

                Case "G", "U", "H"
                    RetXML = FnFetchHDU(XMLStr)
            End Select
            Return RetXML
        Catch ex As Exception
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Loads the account status row for the branch, product and account ids found in the request's
    ''' INT_tAcctMst table.
    ''' </summary>
    Private Function FnFetchDetls(ByVal XMLstr As String) As String()

        Try
            Dim dset As DataSet
            Dim RetXML(2), strlclret(2) As String
            Dim strCommitStatus As Boolean = False
            Dim dtinupd As DataTable
            Dim dtAcctCntrl As DataTable
            Dim dtAcctDefCntrl As DataTable
            dset = New DataSet

            dtinupd = New DataTable(strTName)
            dtAcctCntrl = New DataTable("TBLCONTROL")
            dtAcctDefCntrl = New DataTable("TBLCONTROLDEF")
            With objDAL
                objXMLMsg.FuncGetXMLString(XMLstr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)
                strTxnFlg = "Y"

                ' Copies are taken first because dsOM is rebuilt below and keeps only
                ' TBLCONTROLDEF from the request.
                dtinupd = dsOM.Tables(strTName).Copy()
                dtAcctDefCntrl = dsOM.Tables("TBLCONTROLDEF").Copy()
                ' The row is looked up by BrID, PrdID and AcctID of row 0; strTName must already
                ' hold the table name set by an entry point.
                strlclret = .FnAcctStatus_Sel(strUnqID, strOPRTN, strMnuID, dsOM.Tables(strTName).Rows(0).Item("BrID"), dsOM.Tables(strTName).Rows(0).Item("PrdID"), dsOM.Tables(strTName).Rows(0).Item("AcctID"), "")
                If strlclret(0) = "-1" Then

                    ' On "-1" the returned table is renamed to strTName and joined with the
                    ' request's TBLCONTROLDEF into a new dataset named DETAIL, so TBLCONTROL is
                    ' not part of the answer.
                    dset = objTTDepr.FnXMLToDS(strlclret(1), "")
                    dtinupd = New DataTable
                    dtinupd = dset.Tables(0).Copy
                    dtinupd.TableName = strTName

                    dsOM = New DataSet
                    dsOM.Tables.Add(dtinupd)
                    dsOM.Tables.Add(dtAcctDefCntrl)
                    dsOM.DataSetName = "DETAIL"
                    dsOM = FnSetTaskGrp(dsOM)
                    ' Called with ColnEntVar before serialization, so any header values it changes
                    ' reach the answer.
                    objDALBSy.FnReturnRecStatusEnt(strUnqID, strLang, strMnuID, strScrMVal, ColnEntVar, strOPRTN, strOprBrID, "Y", "N")
                    strlclret(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                ElseIf strOPRTN = "M" And strlclret(0) = "0" Then
                    strlclret = objUnAuth.FnFetchFrmUnAuth(strUnqID, strMnuID, strScrMVal, strOprBrID)
                    If strlclret(0) = "-1" Then
                        strlclret = FnChkRtnDS(objTTDepr.FnXMLToDS(strlclret(1), ""), XMLstr)

                    End If
                End If

            End With
            ' "-1" passes the built XML through; "6" becomes P009; anything else becomes P019 for
            ' tag V or V017 otherwise, all with status "0".
            If strlclret(0) = "-1" Then
                RetXML(0) = "-1"
                RetXML(1) = strlclret(1)
            ElseIf strlclret(0) = "6" Then
                RetXML(0) = "0"
                StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P009", "Validations", objTTDepr.FNReadResource("P009", strLang, "MSG"), "")
                RetXML(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
            Else
                RetXML(0) = "0"
                If strOPRTN = "V" Then
                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P019", "Process", objTTDepr.FNReadResource("P019", strLang, "MSG"), "")
                Else
                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "V017", "Validations", objTTDepr.FNReadResource("V017", strLang, "MSG"), "")
                End If
                RetXML(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
            End If

            Return RetXML

        Catch ex As Exception
            Throw
        End Try

    End Function
    ''' <summary>
    ''' Loads a record by TBLCONTROLDEF.HDU_PK_ID: tag G from drafts, U from pending records, H
    ''' through FnAcctStatus_Sel with only the key. A blank key or any answer other than "-1"
    ''' appends E002 for these tags and answers with a status other than "-1".
    ''' </summary>
    Private Function FnFetchHDU(ByVal XMLstr As String) As String()

        Try
            Dim dset As DataSet
            Dim RetXML(2), strlclret(2) As String
            Dim strCommitStatus As Boolean = False
            Dim dtinupd As DataTable
            Dim dtAcctDefCntrl As DataTable
            dset = New DataSet

            dtinupd = New DataTable(strTName)
            dtAcctDefCntrl = New DataTable("TBLCONTROLDEF")
            With objDAL
                objXMLMsg.FuncGetXMLString(XMLstr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)
                strKeyID = dsOM.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID")
                strTxnFlg = "Y"

                If strKeyID <> "" Then
                    If strOPRTN = "G" Then

                        strlclret = objDrafts.FnGetDraft(strUnqID, strKeyID)

                        If strlclret(0) = "-1" Then
                            strlclret = FnChkRtnDS(objTTDepr.FnXMLToDS(strlclret(1), ""), XMLstr, strOPRTN)
                        End If
                    ElseIf strOPRTN = "U" Then
                        strlclret = objUnAuth.FnGETUnAuth(strUnqID, strKeyID)
                        If strlclret(0) = "-1" Then

                            strlclret = FnChkRtnDS(objTTDepr.FnXMLToDS(strlclret(1), ""), XMLstr, strOPRTN)
                        End If
                    ElseIf strOPRTN = "H" Then
                        dtinupd = dsOM.Tables(strTName).Copy()
                        dtAcctDefCntrl = dsOM.Tables("TBLCONTROLDEF").Copy()
                        strlclret = objDAL.FnAcctStatus_Sel(strUnqID, strOPRTN, strMnuID, "", "", "", strKeyID)
                        If strlclret(0) = "-1" Then

                            dset = objTTDepr.FnXMLToDS(strlclret(1), "")
                            dtinupd = New DataTable
                            dtinupd = dset.Tables(0).Copy
                            dtinupd.TableName = strTName

                            dsOM = New DataSet
                            dsOM.Tables.Add(dtinupd)
                            dsOM.Tables.Add(dtAcctDefCntrl)
                            dsOM.DataSetName = "DETAIL"
                            objDALBSy.FnReturnRecStatusEnt(strUnqID, strLang, strMnuID, strScrMVal, ColnEntVar, strOPRTN, strOprBrID, "Y", "N")
                            strlclret(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                        End If

                    End If
                Else
                    ' For a blank key the status is "0"; the XMLstr placed in element 1 is
                    ' replaced below by the serialized dsOM.
                    strlclret(0) = "0"
                    strlclret(1) = XMLstr
                End If
                If strlclret(0) <> "-1" Then
                    If strOPRTN = "G" Then
                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "E002", "Error", objTTDepr.FNReadResource("E002", strLang, "MSG"), "")
                    ElseIf strOPRTN = "H" Then
                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "E002", "Error", objTTDepr.FNReadResource("E002", strLang, "MSG"), "")
                    ElseIf strOPRTN = "U" Then
                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "E002", "Error", objTTDepr.FNReadResource("E002", strLang, "MSG"), "")
                    End If
                    strlclret(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                End If
                Return strlclret

            End With
        Catch ex As Exception
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Prepares the account status row for NC, GC or MC and then either files it as pending or
    ''' applies it. The copy dset drops TBLCONTROLDEF and receives approval, creation or
    ''' modification columns on its first table.
    ''' </summary>
    Private Function FnSetAcctStat(ByVal Xmlstr As String, ByVal AllowOverride As Boolean) As String()
        Try
            Dim RetXML(2) As String

            Dim RetProc(2) As String
            Dim strlcret(2) As String
            Dim dset As New DataSet
            Dim ds As New DataSet
            Dim strid As String
            Dim strMsgID As String

            objXMLMsg.FuncGetXMLString(Xmlstr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)
            strKeyID = dsOM.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID")
            dset = dsOM.Copy()
            dset.Tables.Remove("TBLCONTROLDEF")

            If strOPRTN = "NC" Or strOPRTN = "GC" Then
                ' For NC and GC, FnChkApprv decides the approval columns: "0" marks the row
                ' approved automatically (LSTAPPRVDBY "Auto", APPROVE "Y"), and any other answer
                ' leaves it unapproved with SENDTOEDIT "Y".
                RetProc = objUnAuth.FnChkApprv(strUnqID, strMnuID)
                If RetProc(0) = "0" Then
                    FnAssignToDS(dset, "LSTAPPRVDBY", "Auto")
                    FnAssignToDS(dset, "LSTAPPRVDDT", strLogDt)
                    FnAssignToDS(dset, "APPROVE", "Y")
                    FnAssignToDS(dset, "REJECT", "N")
                    FnAssignToDS(dset, "SENDTOEDIT", "N")
                Else
                    ' The empty values still add their columns but leave the cells null, since
                    ' FnAssignToDS skips blank values.
                    FnAssignToDS(dset, "LSTAPPRVDBY", "")
                    FnAssignToDS(dset, "LSTAPPRVDDT", "")
                    FnAssignToDS(dset, "APPROVE", "N")
                    FnAssignToDS(dset, "REJECT", "")
                    FnAssignToDS(dset, "SENDTOEDIT", "Y")

                End If
                FnAssignToDS(dset, "CRTDBY", strUsrID)
                FnAssignToDS(dset, "CRTDDT", strLogDt)

                StrErrMsg = strlcret(1)
                If strOPRTN = "GC" And strlcret(0) = "-1" Then
                    strlcret = objDrafts.FnDeleteDraft(strUnqID, strKeyID)
                    If strlcret(0) = "0" Then
                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P027", "Error", objTTDepr.FNReadResource("P027", strLang, "MSG"), "")
                    Else
                        strlcret(1) = StrErrMsg
                    End If
                End If
            ElseIf strOPRTN = "MC" Then
                ' MC adds the modification date and user, begins a read-committed transaction and
                ' writes the row with FnChngAcctStatus_UPD; its element 1 becomes the message
                ' text.
                FnAssignToDS(dset, "LSTMODDT", strLogDt)
                FnAssignToDS(dset, "LSTMODBY", strUsrID)

                objTxn.FuncBeginTransaction(strUnqID, TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.ReadCommitted)
                strTxnFlg = "Y"

                strlcret = objDAL.FnChngAcctStatus_UPD(objXMLMsg.FuncSetXMLString(ColnEntVar, dset, StrErrMsg), AllowOverride)
                StrErrMsg = strlcret(1)
            End If

            If strlcret(0) = "-1" Then
                StrErrMsg = strlcret(1)

            End If
            ' After a successful write, FnChkApprv decides whether the change waits for approval.
            ' "-1" files the whole dsOM as a pending record through FnSetUnAuthorize, with E002
            ' appended when that fails; any other answer is treated as done.
            If strlcret(0) = "-1" Then
                strlcret = objUnAuth.FnChkApprv(strUnqID, strMnuID)
                If strlcret(0) = "-1" Then
                    strlcret = FnSetUnAuthorize(objTTDepr.FnDSToXML(dsOM), strUnqID, strOPRTN, strOprBrID, strLogDt, strUsrID)
                    If strlcret(0) = "0" Then
                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "E002", "Error", objTTDepr.FNReadResource("E002", strLang, "MSG"), "")
                    End If
                Else
                    strlcret(0) = "-1"
                End If
            End If

            ' The final status decides commit or rollback under strUnqID; both paths answer with
            ' dsOM and the collected messages.
            If strlcret(0) = "-1" Then
                objTxn.FuncCommitTransaction(strUnqID)
                RetXML(0) = "-1"
                RetXML(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
            Else
                objTxn.FuncRollbackTransaction(strUnqID)
                RetXML(0) = "0"
                RetXML(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
            End If

            Return RetXML
        Catch ex As Exception
            ' Rolls back under strUnqID when the transaction flag is set, then rethrows to the
            ' caller.
            If strTxnFlg = "Y" Then objTxn.FuncRollbackTransaction(strUnqID)
            Throw
        End Try

    End Function

    ''' <summary>
    ''' Turns a stored record, whose XML is in the first cell of DS, into the new dsOM. The
    ''' request's HDU_PK_ID is read first and written back into TBLCONTROLDEF, so the answer keeps
    ''' the current key whatever the stored copy holds. Success is "-1" and an empty stored dataset
    ''' gives "0"; if DS itself has no table or row, both elements stay Nothing.
    ''' </summary>
    Private Function FnChkRtnDS(ByVal DS As DataSet, ByVal XMLstr As String, Optional ByVal Oprtn As String = "") As String()
        Dim dset As DataSet
        Try
            dset = New DataSet
            Dim strLclxml As String
            Dim RetXML(2) As String
            objXMLMsg.FuncGetXMLString(XMLstr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)
            Dim strtmpval As String
            strtmpval = dsOM.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID")
            If DS.Tables.Count > 0 Then
                If DS.Tables(0).Rows.Count > 0 Then
                    strLclxml = DS.Tables(0).Rows(0).Item(0)
                    DS = New DataSet
                    DS = objTTDepr.FnXMLToDS(strLclxml, "")
                    If DS.Tables.Count > 0 Then
                        If DS.Tables(0).Rows.Count > 0 Then
                            dsOM = New DataSet
                            dsOM = DS.Copy
                            dsOM.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID") = strtmpval
                            RetXML(0) = "-1"
                            ' Tags M, U and H call FnReturnRecStatusEnt with flags "N","N"; only M
                            ' and U also recompute the task name and dates through FnSetTaskGrp.
                            If strOPRTN = "M" Or strOPRTN = "U" Or strOPRTN = "H" Then
                                objDALBSy.FnReturnRecStatusEnt(strUnqID, strLang, strMnuID, strScrMVal, ColnEntVar, strOPRTN, strOprBrID, "N", "N")
                            End If
                            If strOPRTN = "M" Or strOPRTN = "U" Then
                                dsOM = FnSetTaskGrp(dsOM)
                            End If

                            RetXML(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                        Else
                            RetXML(0) = "0"
                            RetXML(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)

                        End If
                    Else
                        RetXML(0) = "0"
                        RetXML(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                    End If
                End If

            End If

            Return RetXML

        Catch ex As Exception
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Adds string column ItmName to the first table and writes ItmVal into every row, unless
    ''' ItmVal is empty, in which case the cells stay DBNull. For example, two rows with ("APPROVE",
    ''' "Y") both get "Y". Adding a name the table already has throws DuplicateNameException, so
    ''' each name can be assigned once per dataset. The function returns Nothing.
    ''' </summary>
    Private Function FnAssignToDS(ByRef DSet As DataSet, ByVal ItmName As String, ByVal ItmVal As String)
        Try
            Dim Count As Integer
            DSet.Tables(0).Columns.Add(ItmName, System.Type.GetType("System.String"))
            For Count = 0 To DSet.Tables(0).Rows.Count - 1
                If ItmVal <> "" Then
                    DSet.Tables(0).Rows(Count).Item(ItmName) = ItmVal.ToString
                End If
            Next
        Catch ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Files Xmlstr as a pending record for the current menu and Slno. For MC an existing record is
    ''' updated with ModBy and ModDt, and that answer is returned as is. When no record exists
    ''' ("0"), and for every other tag, a new record is inserted, and the insert answers are
    ''' normalized to "-1" or "0".
    ''' </summary>
    Private Function FnSetUnAuthorize(ByVal Xmlstr As String, ByVal UnqID As String, ByVal Oprtn As String, ByVal OprBrID As String, Optional ByVal ModDt As String = "", Optional ByVal ModBy As String = "") As String()
        Try
            Dim RetXML(2) As String
            Dim strlclret(2) As String

            With objUnAuth
                .FuncInitComp()
                If Oprtn = "MC" Then

                    strlclret = .FnFetchFrmUnAuth(UnqID, strMnuID, strScrMVal, OprBrID)
                    If strlclret(0) = "0" Then
                        ' Parent-first order: with a parent id and no parent record, the child is
                        ' inserted only after the parent insert returned "-1", and a failed parent
                        ' insert ends with "0" and no child. If a parent record already exists,
                        ' only the child is inserted.
                        If _ParentMnuId <> "" Then
                            strlclret = objUnAuth.FnFetchFrmUnAuth(UnqID, _ParentMnuId, strScrMVal, OprBrID)
                            If strlclret(0) = "0" Then
                                strlclret = objUnAuth.FnInsertUnAuth(UnqID, _ParentMnuId, strScrMVal, OprBrID, strDispFld, strUsrID, strLogDt, ParentXML)
                                If strlclret(0) = "-1" Then
                                    strlclret = objUnAuth.FnInsertUnAuth(UnqID, strMnuID, strScrMVal, OprBrID, strDispFld, strUsrID, strLogDt, Xmlstr)
                                    If strlclret(0) <> "-1" Then
                                        strlclret(0) = "0"
                                    End If
                                Else
                                    strlclret(0) = "0"
                                End If
                            Else
                                strlclret = objUnAuth.FnInsertUnAuth(UnqID, strMnuID, strScrMVal, OprBrID, strDispFld, strUsrID, strLogDt, Xmlstr)
                                If strlclret(0) <> "-1" Then
                                    strlclret(0) = "0"
                                End If
                            End If
                        Else
                            strlclret = objUnAuth.FnInsertUnAuth(UnqID, strMnuID, strScrMVal, OprBrID, strDispFld, strUsrID, strLogDt, Xmlstr)
                            If strlclret(0) <> "-1" Then
                                strlclret(0) = "0"
                            End If
                        End If
                    Else
                        strlclret = objUnAuth.FnUpdateUnAuth(UnqID, strMnuID, strScrMVal, OprBrID, strDispFld, Xmlstr, ModBy, ModDt)
                    End If
                Else
                    If _ParentMnuId <> "" Then
                        strlclret = objUnAuth.FnFetchFrmUnAuth(UnqID, _ParentMnuId, strScrMVal, OprBrID)
                        If strlclret(0) = "0" Then
                            strlclret = objUnAuth.FnInsertUnAuth(UnqID, _ParentMnuId, strScrMVal, OprBrID, strDispFld, strUsrID, strLogDt, ParentXML)
                            If strlclret(0) = "-1" Then
                                strlclret = objUnAuth.FnInsertUnAuth(UnqID, strMnuID, strScrMVal, OprBrID, strDispFld, strUsrID, strLogDt, Xmlstr)
                                If strlclret(0) <> "-1" Then
                                    strlclret(0) = "0"
                                End If
                            Else
                                strlclret(0) = "0"
                            End If
                        Else
                            strlclret = objUnAuth.FnInsertUnAuth(UnqID, strMnuID, strScrMVal, OprBrID, strDispFld, strUsrID, strLogDt, Xmlstr)
                            If strlclret(0) <> "-1" Then
                                strlclret(0) = "0"
                            End If
                        End If
                    Else
                        strlclret = objUnAuth.FnInsertUnAuth(UnqID, strMnuID, strScrMVal, OprBrID, strDispFld, strUsrID, strLogDt, Xmlstr)
                        If strlclret(0) <> "-1" Then
                            strlclret(0) = "0"
                        End If
                    End If
                End If
            End With

            Return strlclret
        Catch ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Approves the pending record inside a read-committed transaction and applies it to the
    ''' account status row.
    ''' </summary>
    Private Function FnApprove(ByVal Xmlstr As String, ByVal AllowOverride As Boolean) As String()
        Try
            Dim RetXML(2), strlcret(2), RetProc(2) As String
            Dim dset As New DataSet
            Dim dset2 As New DataSet
            Dim ds As New DataSet
            Dim idx, iCol As Integer
            Dim strMsgId As String
            objXMLMsg.FuncGetXMLString(Xmlstr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)

            objTxn.FuncBeginTransaction(strUnqID, TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.ReadCommitted)
            strTxnFlg = "Y"
            With objUnAuth
                ' Answer "1" carries the pending row as XML: column 0 holds the stored dataset
                ' XML, and the other columns are added to dset as extra fields.
                RetProc = .FnApprove(strUnqID, strMnuID, strScrMVal, strOprBrID, strUsrID, strLogDt)
                If RetProc(0) = "1" Then
                    Dim LclDs As DataSet = New DataSet
                    LclDs = objTTDepr.FnXMLToDS(RetProc(1), "")
                    Dim strxml = objTTDepr.FnXMLToDS(LclDs.Tables(0).Rows(0)(0), "")

                    dsOM = strxml.Copy
                    dset = strxml.Copy
                    dset.Tables.Remove("TBLCONTROLDEF")
                    ' Starts at column 1 so the XML cell is not copied; each remaining column
                    ' becomes a new column on dset's first table with the row's value. For
                    ' example, a three-column row adds two columns, and a name already in dset
                    ' throws.
                    For iCol = 1 To LclDs.Tables(0).Columns.Count - 1
                        FnAssignToDS(dset, LclDs.Tables(0).Columns(iCol).ToString(), LclDs.Tables(0).Rows(0)(iCol))
                    Next
                    ' The update's message text replaces StrErrMsg; on "-1" the pending record is
                    ' deleted, giving P003 when that succeeds and E002 otherwise.
                    RetProc = objDAL.FnChngAcctStatus_UPD(objXMLMsg.FuncSetXMLString(ColnEntVar, dset, StrErrMsg), AllowOverride)
                    StrErrMsg = RetProc(1)
                    If RetProc(0) = "-1" Then

                        RetProc = objUnAuth.FnDeleteUnAuth(strUnqID, strMnuID, strScrMVal, strOprBrID)
                        If RetProc(0) = "-1" Then
                            strMsgId = "P003"
                        Else
                            strMsgId = "E002"
                        End If
                    Else
                        strMsgId = "E002"
                    End If
                Else
                    If RetProc(0) = "2" Then
                        strMsgId = "P014"
                        ' Answer "2" is reported as P014 but is treated as success, so the
                        ' transaction is committed.
                        RetProc(0) = "-1"
                    ElseIf RetProc(0) = "3" Then
                        strMsgId = "P007"
                    ElseIf RetProc(0) = "4" Then
                        strMsgId = "V040"
                    ElseIf RetProc(0) = "5" Then
                        strMsgId = "P008"
                    End If
                End If
            End With
            ' The chosen message is appended on every path; element 0 of "-1" commits and anything
            ' else rolls back.
            StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, strMsgId, "PROCESS", objTTDepr.FNReadResource(strMsgId, strLang, "MSG"), "")
            If RetProc(0) = "-1" Then
                RetXML(0) = "-1"
                objTxn.FuncCommitTransaction(strUnqID)
            Else
                RetXML(0) = "0"
                objTxn.FuncRollbackTransaction(strUnqID)
            End If
            RetXML(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)

            Return RetXML
        Catch ex As Exception
            If strTxnFlg = "Y" Then objTxn.FuncRollbackTransaction(strUnqID)
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Rejects the pending record and, unless FnReject answers "0", writes the request's status row
    ''' (without TBLCONTROLDEF) through FnChngAcctStatus_UPD in the same transaction. Only a final
    ''' "-1" commits with P004; otherwise E002 is appended and the transaction rolls back.
    ''' </summary>
    Private Function FnReject(ByVal Xmlstr As String, ByVal AllowOverride As Boolean) As String()
        Try
            Dim strlclret(2) As String

            Dim ds As New DataSet

            objXMLMsg.FuncGetXMLString(Xmlstr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)
            ds = dsOM.Copy
            ds.Tables.Remove("TBLCONTROLDEF")

            objTxn.FuncBeginTransaction(strUnqID, TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.ReadCommitted)
            strTxnFlg = "Y"

            strlclret = objUnAuth.FnReject(strUnqID, strMnuID, strScrMVal, strOprBrID)
            If strlclret(0) <> "0" Then
                strlclret = objDAL.FnChngAcctStatus_UPD(objXMLMsg.FuncSetXMLString(ColnEntVar, ds, StrErrMsg), AllowOverride)
                StrErrMsg = strlclret(1)
            End If

            If strlclret(0) = "-1" Then
                StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P004", "PROCESS", objTTDepr.FNReadResource("P004", strLang, "MSG"), "")
                objTxn.FuncCommitTransaction(strUnqID)
            Else
                StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "E002", "Error", objTTDepr.FNReadResource("E002", strLang, "MSG"), "")
                objTxn.FuncRollbackTransaction(strUnqID)
            End If
            strlclret(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
            Return strlclret
        Catch ex As Exception
            If strTxnFlg = "Y" Then objTxn.FuncRollbackTransaction(strUnqID)
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Picks the task name from row 0 of INT_tAcctMst and stamps the business date. "Open" sets
    ''' SelAccOpen and AcctOpenDt, "Closed" sets SelAccClosed and AcctCloseDt, a blank status with
    ''' Freezed "Y" sets ChkFreeze and FreezedDt, and anything else sets SelAccDefault with no date.
    ''' For example, "Closed" with business date D writes D to AcctCloseDt. The parameter shadows
    ''' the dsOM field, and the passed dataset is changed and returned.
    ''' </summary>
    Private Function FnSetTaskGrp(ByVal dsOM As DataSet) As DataSet
        Try
            If dsOM.Tables("INT_tAcctMst").Rows(0).Item("AcctStatus") = "Open" Then
                objBSyGen.FnChngEntColValues(ColnEntVar, "evTASKNAME", "SelAccOpen")
                dsOM.Tables("INT_tAcctMst").Rows(0).Item("AcctOpenDt") = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBusnsDt")
            ElseIf dsOM.Tables("INT_tAcctMst").Rows(0).Item("AcctStatus") = "Closed" Then
                objBSyGen.FnChngEntColValues(ColnEntVar, "evTASKNAME", "SelAccClosed")
                dsOM.Tables("INT_tAcctMst").Rows(0).Item("AcctCloseDt") = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBusnsDt")
            ElseIf dsOM.Tables("INT_tAcctMst").Rows(0).Item("AcctStatus") = "" And dsOM.Tables("INT_tAcctMst").Rows(0).Item("Freezed") = "Y" Then
                objBSyGen.FnChngEntColValues(ColnEntVar, "evTASKNAME", "ChkFreeze")
                dsOM.Tables("INT_tAcctMst").Rows(0).Item("FreezedDt") = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBusnsDt")
            Else : objBSyGen.FnChngEntColValues(ColnEntVar, "evTASKNAME", "SelAccDefault")
            End If
            Return dsOM
        Catch ex As Exception
            Throw
        End Try

    End Function

    ''' <summary>
    ''' Fills DBrID and DPrdID of row 0 from FnGetDescFld, reading BrName from its first table and
    ''' PrdDesc from its second. Any answer other than "-1" leaves the row unchanged, and the
    ''' function returns Nothing.
    ''' </summary>
    Private Function FnAssignDescrFlds()
        Try
            Dim ds As New DataSet
            Dim strdbval() As String = objDAL.FnGetDescFld(strUnqID, dsOM.Tables(strTName).Rows(0).Item("BrID"), dsOM.Tables(strTName).Rows(0).Item("PrdID"), "")
            If strdbval(0) = "-1" Then
                ds = objTTDepr.FnXMLToDS(strdbval(1), "")
                dsOM.Tables(strTName).Rows(0).Item("DBrID") = ds.Tables(0).Rows(0).Item("BrName")
                dsOM.Tables(strTName).Rows(0).Item("DPrdID") = ds.Tables(1).Rows(0).Item("PrdDesc")
            End If

        Catch ex As Exception
            Throw
        End Try

    End Function
#End Region
#End Region


End Class
End Namespace
