' Serves a grievance register screen. FnInitPage, FnSetToDB, FnFetchFrmDB, FnDeleteFrmDB and
' FnCallFrmUIEvent take the screen's XML and unpack it through the XML message helper into the
' ColnEntVar event collection and the dsRtn DataSet. They work on the database through DAL_GriReg
' and the unauthorized-record helpers, then return a string array: slot 0 holds a status code and
' slot 1 holds the screen XML rebuilt from ColnEntVar, dsRtn and the accumulated messages.
' Database calls run on a connection that objtxn keys by strUnqID, which is built from user, menu
' and event date-time. Most data passes between methods through class fields. Control state goes
' back to the screen as rows of a TBLOMTASK table written by FnTaskGroup.
Imports WELNONOFRW.FRW.TTDeveloper
Imports WELNONO.INTACCTS.BL
Imports WELNONO.DAL_INTACCTS
Imports WELNONO.DAL_WELNONO
Imports WELNONO.WELNONOGEN
Imports TTDataAccess.FRW.TTDataAccess
Imports WELNONOFRW.FRW.TTSeqCreator
Imports WELNONOFRW.FRW.TTUnAuthorized
Imports WELNONOFRW.FRW.TTDraft
Imports WELNONOFRW.FRW.CBS_Config


Namespace OM_INTACCTS

    ''' <summary>
    ''' All working state lives in fields: the parsed XML (ColnEntVar, dsRtn), the message
    ''' accumulator strerrmsg, the connection key strUnqID and the latest DAL result arrays. Calls
    ''' on one instance therefore share these values, and each field keeps what the last call left
    ''' until the next call overwrites it.
    ''' </summary>
    Public Class OM_GriReg
        ''' <summary>
        ''' Supplies the connection string read in FnAssgnEvToStr. FnSetToDB and FnDeleteFrmDB read
        ''' it from objBConfg instead, a second instance of the same type.
        ''' </summary>
        Dim objBbkConfig As New WELNONOFRW.FRW.CBS_Config.CBS_Config
        ''' <summary>
        ''' Only its ScrXmlSchema property is used here; FnSetToDB, FnFetchFrmDB and FnDeleteFrmDB
        ''' set it before their database work.
        ''' </summary>
        Dim objBL As New BL_GriReg
        Dim objdraft As New WELNONOFRW.FRW.TTDraft.DAL_Draft
        ''' <summary>
        ''' Grievance data access: the insert, modify, approve, reject and delete calls, the
        ''' modifiability and existence checks, and the record fetch used for modify and view.
        ''' </summary>
        Dim objDAL As New DAL_GriReg
        Dim ObjWELNONO As New clsWELNONO
        ''' <summary>
        ''' Helper used for DataSet-to-XML and XML-to-DataSet conversion and for reading localized
        ''' message text by code. objTheDll and objTTDepr below are further instances of the same
        ''' type, used in a few methods.
        ''' </summary>
        Dim objTDll As New WELNONOFRW.FRW.TTDeveloper.StrManip
        Dim objTheDll As New WELNONOFRW.FRW.TTDeveloper.StrManip
        Dim objWELNONOGEN As New clsWELNONOGEN
        ''' <summary>
        ''' Parses screen XML into ColnEntVar and a DataSet, rebuilds XML from them, and appends
        ''' coded messages to a message string.
        ''' </summary>
        Dim objXMLMsg As New WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage
        ''' <summary>
        ''' Event variables parsed from the screen XML. FnRtnEntColValue reads single values from
        ''' it, FnChngEntColValues changes one, and FuncSetXMLString serializes it back into the
        ''' returned XML.
        ''' </summary>
        Dim ColnEntVar() As Collection
        Dim _ParentMnuId As String
        ''' <summary>
        ''' Schema handed to every FuncGetXMLString call in this class, so it shapes each parse. It
        ''' is set only through the ScrXmlSchema property.
        ''' </summary>
        Dim _ScrXmlSchema As String
        Dim _ParentXML As String
        Dim strScrChangXML As String
        ''' <summary>
        ''' Connection and transaction manager. Create, commit, rollback and close all take
        ''' strUnqID, so one key has to stay fixed from open to close within a method.
        ''' </summary>
        Private objtxn As New DAComCon
        Private objsys As New DAL_WELNONO.clsWELNONO
        Dim _ScrXmlCaption As String
        Dim _ParentScrId As String
        ''' <summary>
        ''' Sequence creator behind FnSeqNoGen, FnSetAutoNum and FnGetAutoNum.
        ''' </summary>
        Private objseq As New DAComCon_SeqCreator
        ''' <summary>
        ''' Unauthorized-record helper used for the NC/GC parent check and insert, the approver
        ''' check in FnAssignAddsToDS and the cleanup after a delete. objUnAuth below is a second
        ''' instance, used in the MC branch and the U fetch.
        ''' </summary>
        Private objuna As New TTUnAuthorized
        Dim XMLSchema As String
        Dim strUID As String
        Dim strLogDt As String
        Dim strLogDtTime As String
        Private objBSGen As New clsWELNONOGEN
        Dim objadd As New DAL_INTACCTS.DAL_GriReg
        Dim objTTDepr As New WELNONOFRW.FRW.TTDeveloper.StrManip
        Dim objUnAuth As New WELNONOFRW.FRW.TTUnAuthorized.TTUnAuthorized
        ''' <summary>
        ''' Reads event values in FnSetToDB and FnDeleteFrmDB; objWELNONOGEN does the same job in
        ''' the other methods.
        ''' </summary>
        Private objBSyGen As New clsWELNONOGEN
        Dim objBConfg As New WELNONOFRW.FRW.CBS_Config.CBS_Config

        ''' <summary>
        ''' dsRtn is the screen DataSet that the entry points parse into and rebuild XML from. The U
        ''' branch of FnFetchFrmDB replaces it with a DataSet built from stored XML.
        ''' </summary>
        Dim dsRtn As New DataSet, dsBy As New DataSet, ds As New DataSet, DsSel As New DataSet, dss As New DataSet
        Private dsdraft, dsChrgTmp, dsnew, DsObj, dsAddRef, dsAdd, dsDesc As New DataSet, dssnew, dssupd As New DataSet
        Private DRW, dradd As DataRow, dsreturn As New DataSet
        ''' <summary>
        ''' StrRet is FnSetToDB's result array. Because it is a field, the caller receives this
        ''' array itself, and a later FnSetToDB call on the same instance writes into that same
        ''' array.
        ''' </summary>
        Dim strCrtdBy, StrMnuId, strerrmsg1, SelectedItems, StrChrgId, strapprove, strPKID, StrBrId As String, StrRet(2), StrUnRet(2), StrAddRet(2) As String
        Dim StrRetLcl(2) As String, strSlNo As String, strchecksum As String, StrCommitFld As String, stradd As String, strCrtdDtTime As String
        ''' <summary>
        ''' strerrmsg accumulates coded messages through FuncAppendMessage until FuncSetXMLString
        ''' places them in the returned XML. strUnqID is the connection key that FnAssgnEvToStr,
        ''' FnSetToDB and FnDeleteFrmDB build.
        ''' </summary>
        Dim strerrmsg As String, strlang As String, strChargeID(2) As String, strTblName As String, strOPRTN As String, strUnqID As String
        Dim strScrMnVal As String, strMsgID As String, StrFldNm As String, StrtblNm As String, mode As String, Ret(2), RetDesc(2), strconn As String
        ''' <summary>
        ''' strLclRet holds the latest DAL or unauth status pair (slot 0 a status, slot 1 XML or a
        ''' message). Several methods return it directly, so its contents carry over between calls.
        ''' </summary>
        Dim strLclRet(2), strAppRet(2) As String, strPrdId As String, StrDispFld As String, strSellerCode As String, StrMsgParam As String
        Dim StrSelChkLstItems() As String, strscreenxml As String, StrOprBrId As String, strtxnflag As String, strScrID As String
        Dim tranmode1 As Boolean, tranmode2 As Boolean
        Dim inti As Integer, IntVald As Integer, strScrMVal As String, stropbrid As String, strScripCode As String, strScripName As String
        Dim strUsrID As String


        ''' <summary>
        ''' Prepares the screen's opening state without touching the database. It parses the XML
        ''' once into a throwaway DataSet named DETAIL through FnAssgnEvToStr, which loads the event
        ''' fields, and again into dsRtn. It then stamps the event branch into the control table and
        ''' returns "-1" with the rebuilt XML.
        ''' </summary>
        Public Function FnInitPage(ByVal strXml As String, Optional ByVal AllowOverride As Boolean = False) As String()
            Try
                Dim dsReturnValue As New DataSet, StrReturnValStatus(2) As String
                dsReturnValue.DataSetName = "DETAIL"
                FnAssgnEvToStr(strXml, ColnEntVar, dsReturnValue)
                objXMLMsg.FuncGetXMLString(strXml, ColnEntVar, dsRtn, strerrmsg, _ScrXmlSchema)
                ' TBLCONTROL must exist with at least one row; otherwise the exception is rethrown
                ' to the caller.
                dsRtn.Tables("TBLCONTROL").Rows(0).Item("OprBrID") = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evBrId")

                StrReturnValStatus(0) = "-1"
                StrReturnValStatus(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg)
                Return StrReturnValStatus
            Catch
                Throw
            End Try
        End Function


        Public Property ParentScrId() As String
            Get
                Return _ParentScrId
            End Get
            Set(ByVal Value As String)
                _ParentScrId = Value
            End Set
        End Property

        ''' <summary>
        ''' FnSetToDB overwrites _ParentMnuId with the event screen ID before using it, so a value
        ''' set here does not reach that method's unauth checks.
        ''' </summary>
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

        ''' <summary>
        ''' Used for its side effects on fields: it parses the XML into the ColnEntVar field and
        ''' dsEvt, loads the connection string and the event values, and builds strUnqID. It has no
        ''' declared return type and returns no value.
        ''' </summary>
        Private Function FnAssgnEvToStr(ByVal strXML As String, ByRef Coln() As Collection, ByRef dsEvt As DataSet)
            Try
                objXMLMsg.FuncGetXMLString(strXML, ColnEntVar, dsEvt, strerrmsg, _ScrXmlSchema)
                strconn = objBbkConfig.GetCnStr
                StrMnuId = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evMnuId")
                strCrtdBy = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evUsrId")
                strCrtdDtTime = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evDateTime")
                strlang = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evUsrBrwLang")
                strOPRTN = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evOprtnTag")
                StrOprBrId = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evBrId")
                strScrID = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evScrId")
                ' The key joins user, menu and date-time and then drops every space. For example,
                ' evUsrId "U7", evMnuId "M12" and evDateTime "A B" give "U7M12AB".
                strUnqID = strCrtdBy & StrMnuId & strCrtdDtTime
                strUnqID = Replace(strUnqID, " ", "")
            Catch ex As Exception
                Throw
            End Try
        End Function

        ''' <summary>
        ''' Saves the grievance according to evOprtnTag: NC or GC creates, A approves, MC modifies
        ''' and R rejects. Each handled branch returns the screen XML with the outcome message in
        ''' slot 1, and slot 0 is "-1" when the database step succeeded and "0" when it did not.
        ''' </summary>
        Public Function FnSetToDB(ByVal strXml As String, ByVal AllowOverride As String) As String()
            Dim dsCommon As New DataSet, dsScrHlpFile As New DataSet, strSINo As String
            Dim StrRetStatus(2) As String, strDtlsXML As String, strLastCalDate As String, strSINoUnAuth As String, strXMLPKValues As String
            Dim tempflagref As String, strcashrow As String
            Dim dsRet, dsOnUpdation As New DataSet
            Try
                tempflagref = "0"
                ' StrCommitFld is set here and changed only by an exception, so the Finally block
                ' takes the commit path on every other exit, after the commits and rollbacks issued
                ' inside the branches.
                StrCommitFld = "-1"
                ' FnAssgnEvToStr runs here for its field side effects; the ds it fills is not read
                ' in this method. The branches work on dsRtn, parsed on the next line.
                FnAssgnEvToStr(strXml, ColnEntVar, ds)
                objXMLMsg.FuncGetXMLString(strXml, ColnEntVar, dsRtn, strerrmsg, _ScrXmlSchema)
                ' These re-reads overwrite the event fields FnAssgnEvToStr just set. StrBrId and
                ' strUsrID are filled here rather than by that method.
                strScrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evScrId")
                strUsrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evUsrId")
                strOPRTN = objBSyGen.FnRtnEntColValue(ColnEntVar, "evOprtnTag")
                StrMnuId = objBSyGen.FnRtnEntColValue(ColnEntVar, "evMnuId")
                StrBrId = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBrId")
                strLogDtTime = objBSyGen.FnRtnEntColValue(ColnEntVar, "evDateTime")
                strlang = objBSyGen.FnRtnEntColValue(ColnEntVar, "evUsrBrwLang")
                StrOprBrId = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBrID")

                ' Rebuilt without the space removal FnAssgnEvToStr applies. With the values "U7",
                ' "M12" and "A B" this gives "U7M12A B", and this key is the one every connection
                ' call below uses.
                strUnqID = strUsrID & StrMnuId & strLogDtTime
                strconn = objBConfg.GetCnStr
                ' The connection is opened before any DAL or unauth call, and the Finally block
                ' closes it under the same key.
                objtxn.FuncCreateConnection(strUnqID, strconn)

                ' The first table of dsRtn must have an SI_No column and a row. strScrMnVal is the
                ' record key passed to the unauth calls and to the modify, approve and reject DAL
                ' calls.
                strScrMnVal = dsRtn.Tables(0).Rows(0).Item("SI_No")

                ' The same SI_No is also copied into StrDispFld and, below, into strSINoUnAuth.
                ' These fill one argument position of the NC/GC and MC unauth inserts
                ' respectively.
                strSINo = dsRtn.Tables("CRT_tGrireg").Rows(0).Item("SI_No")
                strTblName = dsRtn.Tables(0).TableName.ToString
                StrDispFld = dsRtn.Tables("CRT_tGrireg").Rows(0).Item("SI_No")

                ' Because the parent menu is taken from evScrId, the parent unauth check in the
                ' NC/GC and MC branches runs whenever the screen ID is non-empty.
                _ParentMnuId = objBSyGen.FnRtnEntColValue(ColnEntVar, "evScrId")
                strSINoUnAuth = dsRtn.Tables("CRT_tGrireg").Rows(0).Item("SI_NO")
                ' strDtlsXML carries evBusnsDt and strLastCalDate carries evUsrId; the unauth and
                ' approve calls below receive them in those argument positions.
                strDtlsXML = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBusnsDt")
                strLastCalDate = objBSyGen.FnRtnEntColValue(ColnEntVar, "evUsrId")
                objBL.ScrXmlSchema = _ScrXmlSchema
                tranmode1 = objtxn.FuncCreateConnection(strUnqID, strconn)


                'unauth
                If strOPRTN = "NC" Or strOPRTN = "GC" Then
                    ' The whole dsRtn, serialized, is the payload for both the unauth insert and
                    ' the grievance insert.
                    strXMLPKValues = objTDll.FnDSToXML(dsRtn)
                    If _ParentMnuId <> "" Then
                        'checking for PRNT RECORD EXISTING in UNAUTH
                        Ret = objuna.FnFetchFrmUnAuth(strUnqID, _ParentMnuId, strScrMnVal, StrOprBrId)
                        'Insert into unauth table
                        If Ret(0) = "0" Then Ret = objuna.FnInsertUnAuth(strUnqID, _ParentMnuId, strScrMnVal, StrOprBrId, StrDispFld, strLastCalDate, strDtlsXML, strXMLPKValues)
                    End If
                    strLclRet = objDAL.FunCRT_sInsGrireg(strXMLPKValues, strUnqID)

                    ' For this DAL call "-1" is handled as success. StrRet(0) is "-1" on success
                    ' and "0" on failure. On success no commit is issued here; the Finally block
                    ' commits.
                    If strLclRet(0) = "-1" Then
                        'Append message 
                        StrRet(0) = "-1"
                        strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P020", "Process", objTDll.FNReadResource("P020", strlang, "MSG"), "")
                    Else
                        StrRet(0) = "0"
                        ' The failure text is read under resource code P006 but appended under
                        ' code P020.
                        strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P020", "Process", objTDll.FNReadResource("P006", strlang, "MSG"), "")
                        'Rollback transaction 
                        objtxn.FuncRollbackTransaction(strUnqID)
                    End If
                    StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg)
                    Return StrRet

                    '-----------------------------------------------------------------------------------'
                ElseIf strOPRTN = "A" Then

                    strXMLPKValues = objTDll.FnDSToXML(dsRtn)
                    Dim objTTUntAuth As New TTUnAuthorized
                    Dim dsUnAuth As New DataSet, objDall As New StrManip, strErr1 As String, strApprvRet() As String
                    ' Slot 0 of FnApprove decides the path: "1" continues to the grievance
                    ' approval, and 2 to 5 are mapped to message codes below.
                    strApprvRet = objTTUntAuth.FnApprove(strUnqID, StrMnuId, strScrMnVal, StrOprBrId, strUsrID, strDtlsXML)
                    If strApprvRet(0) = "1" Then
                        ' For this DAL call "-1" means failure: it rolls back and reports E001,
                        ' while any other value commits and reports P003.
                        strLclRet = objDAL.ApproveGrievanceReg(strUnqID, strScrMnVal, strXMLPKValues)
                        If strLclRet(0) = "-1" Then
                            StrRet(0) = "0"
                            strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "E001", "Error", objTDll.FNReadResource("E001", strlang, "MSG"), "")
                            objtxn.FuncRollbackTransaction(strUnqID)
                        Else
                            StrRet(0) = "-1"
                            strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P003", "Process", objTDll.FNReadResource("P003", strlang, "MSG"), "")
                            objtxn.FuncCommitTransaction(strUnqID)
                        End If
                    Else
                        ' Worked case: FnApprove returns "4", strErr1 becomes "V040", and the
                        ' block below sets status "0" and appends V040. A value such as "6" leaves
                        ' strErr1 as Nothing, which VB compares equal to "". Nothing is then
                        ' appended, and StrRet(0) keeps whatever it held before.
                        If strApprvRet(0) = "2" Then strErr1 = "P014"
                        If strApprvRet(0) = "3" Then strErr1 = "P007"
                        If strApprvRet(0) = "4" Then strErr1 = "V040"
                        If strApprvRet(0) = "5" Then strErr1 = "P008"
                    End If
                    ' Codes 2 to 5 append the mapped message code with status "0"; code 1 appends
                    ' nothing more here.
                    If strErr1 <> "" Then
                        StrRet(0) = "0"
                        strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, strErr1, "Process", objDall.FNReadResource(strErr1, strlang, "MSG"), "")
                    End If
                    StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg)
                    Return StrRet
                    '------------------------------------------------------------------------------------------------
                ElseIf strOPRTN = "MC" Then

                    ' The MC branch records the change in the unauth store before the modify. With
                    ' a parent menu and no parent record found, it inserts under the parent menu
                    ' and, if that insert returns "-1", again under this menu. With a parent
                    ' record present, or with no parent menu, it inserts only under this menu.
                    strXMLPKValues = objTDll.FnDSToXML(dsRtn)
                    If _ParentMnuId <> "" Then
                        'checking for PRNT RECORD EXISTING in UNAUTH
                        strLclRet = objUnAuth.FnFetchFrmUnAuth(strUnqID, _ParentMnuId, strScrMnVal, StrOprBrId)
                        'Insert into unauth table
                        If strLclRet(0) = "0" Then
                            ' Only a "-1" from the parent insert leads to the second insert under
                            ' StrMnuId; any other result stops at the parent level.
                            strLclRet = objUnAuth.FnInsertUnAuth(strUnqID, _ParentMnuId, strScrMnVal, StrOprBrId, strSINoUnAuth, strUsrID, strDtlsXML, strXMLPKValues)
                            If strLclRet(0) = "-1" Then
                                strLclRet = objUnAuth.FnInsertUnAuth(strUnqID, StrMnuId, strScrMnVal, StrOprBrId, strSINoUnAuth, strUsrID, strDtlsXML, strXMLPKValues)
                                If strLclRet(0) <> "-1" Then
                                    strcashrow = "0"
                                End If
                            Else
                                strcashrow = "0"
                            End If
                        Else
                            'Insert into unauth table
                            strLclRet = objUnAuth.FnInsertUnAuth(strUnqID, StrMnuId, strScrMnVal, StrOprBrId, strSINoUnAuth, strUsrID, strDtlsXML, strXMLPKValues)
                            If strLclRet(0) <> "-1" Then
                                strcashrow = "0"
                            End If
                        End If
                    Else
                        'Insert into unauth table
                        strLclRet = objUnAuth.FnInsertUnAuth(strUnqID, StrMnuId, strScrMnVal, StrOprBrId, strSINoUnAuth, strUsrID, strDtlsXML, strXMLPKValues)
                        If strLclRet(0) <> "-1" Then
                            strcashrow = "0"
                        End If

                    End If
                    ' Runs whatever the unauth inserts returned; only this call's status decides
                    ' the commit or rollback and slot 0.
                    strLclRet = objDAL.FuncCRT_smodGrireg(strUnqID, strScrMnVal, strXMLPKValues)

                    If strLclRet(0) = "-1" Then
                        StrRet(0) = "-1"
                        'Append message 
                        strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P001", "Process", objTDll.FNReadResource("P001", strlang, "MSG"), "")
                        objtxn.FuncCommitTransaction(strUnqID)
                    Else
                        StrRet(0) = "0"
                        'Append message 
                        strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "E001", "Error", objTDll.FNReadResource("E001", strlang, "MSG"), "")
                        'Rollback transaction 
                        objtxn.FuncRollbackTransaction(strUnqID)
                    End If
                    StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg)
                    Return StrRet
                    '-----------------------------------------------------------------------------------------------
                ElseIf strOPRTN = "R" Then

                    strXMLPKValues = objTDll.FnDSToXML(dsRtn)
                    ' As with approval, "-1" from the reject call counts as failure: it rolls back
                    ' and reports E001, while other values commit and report P004.
                    strLclRet = objDAL.FnRejectGrievenceReg(strUnqID, strScrMnVal, strXMLPKValues)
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
                Else
                    ' An op tag outside NC, GC, A, MC and R returns the strLclRet field. Slot 1 is
                    ' the rebuilt screen here, and slot 0 keeps whatever an earlier call stored.
                    strLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg)
                    Return strLclRet
                End If


            Catch ex As Exception
                ' Setting "0" before rethrowing sends the Finally block down the rollback path.
                StrCommitFld = "0"
                Throw
            Finally
                If StrCommitFld = "-1" Then
                    objtxn.FuncCommitTransaction(strUnqID)
                Else
                    objtxn.FuncRollbackTransaction(strUnqID)
                End If
                ' Runs on each exit after the commit or rollback above, releasing the connection
                ' under the same key.
                objtxn.FuncCloseConnection(strUnqID)
            End Try
        End Function


        ''' <summary>
        ''' Works through the caller's array: strLclRet here is the ByRef parameter, which hides the
        ''' field of the same name. The function itself returns no value. ds must hold rows in
        ''' CUS_tCusMst and CUS_tShrAcctMst; the branch and product are copied into the StrBrId and
        ''' strPrdId fields.
        ''' </summary>
        Public Function FnChkChildApproval(ByVal strUnqID As String, ByVal ds As DataSet, ByRef strLclRet() As String) As String()
            Dim dsChldAPV As DataSet, j, IntRow As Integer, strErr As String, strRetChldAprv(2) As String, strAcctID As String, strDtlsXML As String
            Try
                strDtlsXML = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evBusnsDt")
                StrBrId = ds.Tables("CUS_tCusMst").Rows(0).Item("BrID")
                strPrdId = ds.Tables("CUS_tShrAcctMst").Rows(0).Item("PrdID")
                strAcctID = ds.Tables("CUS_tShrAcctMst").Rows(0).Item("AcctID")

                ' A caller status of "0" makes the caller's slot 1 the starting message text, so
                ' the appends below extend it.
                If strLclRet(0) = "0" Then strerrmsg = strLclRet(1)

                dsChldAPV = New DataSet
                If strRetChldAprv(0) = "0" Then
                    dsChldAPV = objTDll.FnXMLToDS(strRetChldAprv(1), "")
                    IntRow = dsChldAPV.Tables(0).Rows.Count - 1
                    ' Each row of the child approval table adds one message: ERRORNO selects the
                    ' resource text, VALUE fills its parameter, and the growing text is copied
                    ' into strLclRet(1) on every pass.
                    For j = 0 To IntRow
                        strLclRet(0) = strRetChldAprv(0)
                        strerrmsg1 = objTDll.FNReadResource(dsChldAPV.Tables(0).Rows(j)("ERRORNO"), strlang, "MSG")
                        strErr = objXMLMsg.FnAssgnMsgParam(dsChldAPV.Tables(0).Rows(j)("VALUE"), strerrmsg1)
                        strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, dsChldAPV.Tables(0).Rows(j)("ERRORNO"), "ERROR", strErr, "")
                        strLclRet(1) = strerrmsg
                    Next
                End If
            Catch ex As Exception
                Throw
            End Try
        End Function

        ''' <summary>
        ''' Loads the screen according to the op tag. M checks that the record may be modified and
        ''' copies it into CRT_tGrireg. N assigns the next SI number. U replaces the screen with the
        ''' pending unauthorized version. V checks that the record exists and copies it in. Nothing
        ''' is committed or rolled back here.
        ''' </summary>
        Public Function FnFetchFrmDB(ByVal strXml As String, ByVal AllowOverride As Boolean) As String()
            Dim StrReturnValStatus(2) As String, strSINo As String, strValid As String, strPKID As String, strUnAuthRet() As String, strCheck As String
            Try

                ' FnAssgnEvToStr supplies strOPRTN, strUnqID and strconn, which the branch choice
                ' and the connection depend on. The branches then read dsRtn, parsed on the next
                ' line.
                FnAssgnEvToStr(strXml, ColnEntVar, ds)
                objXMLMsg.FuncGetXMLString(strXml, ColnEntVar, dsRtn, strerrmsg, _ScrXmlSchema)
                ' The first table and CRT_tGrireg must both carry SI_No with a row, or the
                ' exception reaches the caller.
                strScrMnVal = dsRtn.Tables(0).Rows(0).Item("SI_No")
                strSINo = dsRtn.Tables("CRT_tGrireg").Rows(0).Item("SI_No")
                strTblName = dsRtn.Tables(0).TableName.ToString
                StrDispFld = dsRtn.Tables("CRT_tGrireg").Rows(0).Item("SI_No")

                tranmode1 = objtxn.FuncCreateConnection(strUnqID, strconn)
                If strOPRTN = "M" Then
                    objBL.ScrXmlSchema = _ScrXmlSchema

                    ' A result of "-1" means the record may be modified; any other value returns
                    ' status "0" with message V194.
                    strValid = objDAL.FnWhterFrModifyGrevianceReg(strUnqID, strSINo)
                    If strValid = "-1" Then
                        ' On "-1", slot 1 holds XML whose "table" table carries the stored
                        ' grievance row.
                        strLclRet = objDAL.FuncCRT_sModViewGrireg(strUnqID, strSINo, strXml)
                        If strLclRet(0) = "-1" Then

                            Dim dsAcct As New DataSet
                            dsAdd = New DataSet
                            dsAdd = objTDll.FnXMLToDS(strLclRet(1), "")
                            Dim dr As DataRow
                            dr = dsRtn.Tables("TBLCONTROL").Rows(0)

                            ' Ten named columns are copied one by one from the fetched row into
                            ' the screen row. A column added to the grievance table reaches the
                            ' screen only if it is added here and in the matching V-branch copy.
                            dsRtn.Tables("CRT_tGrireg").Rows(0).Item("SI_No") = dsAdd.Tables("table").Rows(0).Item("SI_No")
                            dsRtn.Tables("CRT_tGrireg").Rows(0).Item("Name_of_sen_of_comp") = dsAdd.Tables("table").Rows(0).Item("Name_of_sen_of_comp")
                            dsRtn.Tables("CRT_tGrireg").Rows(0).Item("Dat_of_Receipt") = dsAdd.Tables("table").Rows(0).Item("Dat_of_Receipt")
                            dsRtn.Tables("CRT_tGrireg").Rows(0).Item("Branch_Id") = dsAdd.Tables("table").Rows(0).Item("Branch_Id")
                            dsRtn.Tables("CRT_tGrireg").Rows(0).Item("Nam_of_the_rela_par") = dsAdd.Tables("table").Rows(0).Item("Nam_of_the_rela_par")
                            dsRtn.Tables("CRT_tGrireg").Rows(0).Item("Bri_cont_of_comp") = dsAdd.Tables("table").Rows(0).Item("Bri_cont_of_comp")
                            dsRtn.Tables("CRT_tGrireg").Rows(0).Item("Dat_of_disp") = dsAdd.Tables("table").Rows(0).Item("Dat_of_disp")
                            dsRtn.Tables("CRT_tGrireg").Rows(0).Item("Act_taken") = dsAdd.Tables("table").Rows(0).Item("Act_taken")
                            dsRtn.Tables("CRT_tGrireg").Rows(0).Item("Dat_of_clo_rep") = dsAdd.Tables("table").Rows(0).Item("Dat_of_clo_rep")
                            dsRtn.Tables("CRT_tGrireg").Rows(0).Item("Remarks") = dsAdd.Tables("table").Rows(0).Item("Remarks")



                            StrReturnValStatus(0) = "-1"


                            dr = Nothing

                        End If
                        ' A fetch status of "0" becomes status "1" with validation message V017, a
                        ' value distinct from the "0" used for the V194 case.
                        If strLclRet(0) = "0" Then


                            strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "V017", "VALIDATION", objTDll.FNReadResource("V017", strlang, "MSG"), "")
                            strLclRet(0) = "1"
                            strLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg)

                            Return strLclRet
                        End If

                        ' Any status other than "0", including "-1" after the copy above, returns
                        ' "-1" with the rebuilt screen.
                        strLclRet(0) = "-1"
                        strLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg)

                        Return strLclRet
                    Else
                        strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "V194", "VALIDATION", objTTDepr.FNReadResource("V194", strlang, "MSG"), "")
                        StrReturnValStatus(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg)
                        StrReturnValStatus(0) = "0"

                        Return StrReturnValStatus
                    End If
                    '========================================================================================
                ElseIf strOPRTN = "N" Then
                    objBL.ScrXmlSchema = _ScrXmlSchema
                    ' Uses FnGetAutoNum, which calls only GetNextValue with purpose "SINOGR" and
                    ' the StrBrId field as branch. Unlike FnSetAutoNum, it does not call
                    ' SetNextValue.
                    dsRtn.Tables("CRT_tGrireg").Rows(0).Item("SI_No") = FnGetAutoNum(strUnqID, "SINOGR")

                    StrReturnValStatus(0) = "-1"
                ElseIf strOPRTN = "U" Then
                    ' The pending record is found by the HDU_PK_ID in TBLCONTROLDEF. A result of
                    ' "-1" replaces dsRtn completely; any other value keeps the parsed screen,
                    ' sets status "0" and appends V017.
                    strPKID = dsRtn.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID")
                    strUnAuthRet = objUnAuth.FnGETUnAuth(strUnqID, strPKID)
                    If strUnAuthRet(0) = "-1" Then
                        dsRtn = objTTDepr.FnXMLToDS(strUnAuthRet(1), "")
                        'Changes for unauthorise modify and delete tag issue - modification
                        dsRtn = objTTDepr.FnXMLToDS(dsRtn.Tables(0).Rows(0).Item(0), "")
                        StrReturnValStatus(0) = "-1"
                    Else
                        strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "V017", "PROCESS", objTTDepr.FNReadResource("V017", strlang, "MSG"), "")
                        StrReturnValStatus(0) = "0"
                    End If
                    '=======================================================================================================================
                ElseIf strOPRTN = "V" Then
                    Dim dsDatl As New DataSet, dsDocDetl As New DataSet
                    Dim dsMemJHDtl As New DataSet, dsAddDesc As New DataSet, dsDescOnUpdation As New DataSet
                    ' Only "-1" from the existence check loads the record. Every other value, "0"
                    ' included, falls to the Else below with status "0" and message P019.
                    strCheck = objDAL.FnIDCheckGrivence(strUnqID, strSINo)



                    If strCheck = "0" Then
                        strLclRet(0) = "0"

                    End If
                    If strCheck = "-1" Then

                        ' The DAL array replaces StrReturnValStatus, so slot 0 is the DAL status.
                        ' If that status is "-1" but no "Table" row comes back, the copy is
                        ' skipped and "-1" is still returned.
                        StrReturnValStatus = objDAL.FuncCRT_sModViewGrireg(strUnqID, strSINo, strXml)
                        If StrReturnValStatus(0) = "-1" Then
                            Dim dsAcct As New DataSet, dsAcct1 As New DataSet
                            dsDescOnUpdation = objTDll.FnXMLToDS(StrReturnValStatus(1), "")
                            dsAddDesc = New DataSet
                            dsAddDesc = objTDll.FnXMLToDS(StrReturnValStatus(1), "")
                            ' The fetched XML is parsed into two DataSets: the presence and row
                            ' checks use dsDescOnUpdation, and the copied values come from
                            ' dsAddDesc.
                            If dsDescOnUpdation.Tables.Contains("Table") Then
                                If dsDescOnUpdation.Tables("Table").Rows.Count > 0 Then

                                    dsRtn.Tables("CRT_tGrireg").Rows(0).Item("SI_No") = dsAddDesc.Tables("table").Rows(0).Item("SI_No")
                                    dsRtn.Tables("CRT_tGrireg").Rows(0).Item("Name_of_sen_of_comp") = dsAddDesc.Tables("table").Rows(0).Item("Name_of_sen_of_comp")
                                    dsRtn.Tables("CRT_tGrireg").Rows(0).Item("Dat_of_Receipt") = dsAddDesc.Tables("table").Rows(0).Item("Dat_of_Receipt")
                                    dsRtn.Tables("CRT_tGrireg").Rows(0).Item("Branch_Id") = dsAddDesc.Tables("table").Rows(0).Item("Branch_Id")
                                    dsRtn.Tables("CRT_tGrireg").Rows(0).Item("Nam_of_the_rela_par") = dsAddDesc.Tables("table").Rows(0).Item("Nam_of_the_rela_par")
                                    dsRtn.Tables("CRT_tGrireg").Rows(0).Item("Bri_cont_of_comp") = dsAddDesc.Tables("table").Rows(0).Item("Bri_cont_of_comp")
                                    dsRtn.Tables("CRT_tGrireg").Rows(0).Item("Dat_of_disp") = dsAddDesc.Tables("table").Rows(0).Item("Dat_of_disp")
                                    dsRtn.Tables("CRT_tGrireg").Rows(0).Item("Act_taken") = dsAddDesc.Tables("table").Rows(0).Item("Act_taken")
                                    dsRtn.Tables("CRT_tGrireg").Rows(0).Item("Dat_of_clo_rep") = dsAddDesc.Tables("table").Rows(0).Item("Dat_of_clo_rep")
                                    dsRtn.Tables("CRT_tGrireg").Rows(0).Item("Remarks") = dsAddDesc.Tables("table").Rows(0).Item("Remarks")


                                    ObjWELNONO.FnReturnRecStatusEnt(strUnqID, strlang, StrMnuId, strScrMnVal, ColnEntVar, strOPRTN, StrOprBrId, "Y", "N")
                                    If StrRetLcl(0) = "-1" Then
                                        dsRtn = objTDll.FnXMLToDS(StrRetLcl(1), "")

                                    End If
                                    StrReturnValStatus(0) = "-1"

                                End If
                            End If
                        End If
                    Else
                        StrReturnValStatus(0) = "0"

                        strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P019", "PROCESS", objTDll.FNReadResource("P019", strlang, "MSG"), "")
                    End If

                End If
                'add on 15 may 2012 for visible disable check box list item
                objWELNONOGEN.FnChngEntColValues(ColnEntVar, "evTaskName", "ChkLstBoxLoad")
                StrReturnValStatus(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg)


                ' The M branch has already returned. For an op tag outside M, N, U and V, slot 0
                ' is never assigned.
                Return StrReturnValStatus
            Catch
                Throw
            Finally
                ' Only closes the connection, because this method reads and commits nothing.
                objtxn.FuncCloseConnection(strUnqID)
            End Try
        End Function

        ''' <summary>
        ''' Deletes the grievance named by SI_No, then clears its unauth records for this menu. It
        ''' reads the event values itself instead of calling FnAssgnEvToStr and commits or rolls
        ''' back inside its branches.
        ''' </summary>
        Public Function FnDeleteFrmDB(ByVal strXml As String, Optional ByVal AllowOverride As Boolean = False) As String()
            Dim StrReturnValStatus(2) As String, strTableName As String, strLogDt As String, strScrMnVal As String
            Dim strFilter As String
            Try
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
                ' Built without space removal, matching FnSetToDB's key rather than
                ' FnAssgnEvToStr's.
                strUnqID = strUsrID & StrMnuId & strLogDtTime

                strconn = objBConfg.GetCnStr
                objBL.ScrXmlSchema = XMLSchema
                objtxn.FuncCreateConnection(strUnqID, strconn)




                'Transaction table name
                strTableName = "INT_tAcctMst"

                'Scrn mnu value
                strScrMnVal = dsRtn.Tables(0).Rows(0).Item("SI_No")

                ' ADO.NET column lookup by name falls back to a case-insensitive match, so "SI_no"
                ' resolves to the SI_No column.
                strSlNo = dsRtn.Tables("CRT_tGrireg").Rows(0).Item("SI_no")

                'DB action/calling the Delete function
                strLclRet = objDAL.FnDeleteGrivence(strUnqID, strSlNo, strFilter)


                ' For the delete call "-1" is the failure case: it rolls back and reports E001
                ' with status "0".
                If strLclRet(0) = "-1" Then
                    'Append message 
                    StrReturnValStatus(0) = "0"
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "E001", "Error", objTDll.FNReadResource("E001", strlang, "MSG"), "")
                    objtxn.FuncRollbackTransaction(strUnqID)

                Else
                    ' The unauth cleanup overwrites strLclRet, and its status is not checked
                    ' before the commit below.
                    strLclRet = objuna.FnDelUnAuthRecs(strUnqID, StrMnuId, strScrMnVal, strlang)
                    StrReturnValStatus(0) = "-1"
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P002", "Process", objTDll.FNReadResource("P002", strlang, "MSG"), "")
                    objtxn.FuncCommitTransaction(strUnqID)
                End If

                StrReturnValStatus(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg)

                Return StrReturnValStatus

            Catch
                Throw
            Finally
                ' An exception between open and close leaves no commit or rollback issued by this
                ' method; only the close runs.
                objtxn.FuncCloseConnection(strUnqID)
            End Try

        End Function
        Private Function FnAssignDescrFlds(ByVal ds As DataSet)
            Dim dsDescr As New DataSet
            Dim RetDesc() As String
            Try
                If RetDesc(0) = "-1" Then
                    dsDescr = objTheDll.FnXMLToDS(RetDesc(1), "")
                    If Not ds.Tables("FAM_tMasterCreation").Columns.Contains("DBrID") Then
                        ds.Tables("FAM_tMasterCreation").Columns.Add("DBrID")
                        ds.Tables("FAM_tMasterCreation").Columns.Add("DSellerCode")
                    End If
                    ds.Tables("LON_tInstEnt").Rows(0).Item("DBrID") = dsDescr.Tables(0).Rows(0).Item("BrName")
                    ds.Tables("LON_tInstEnt").Rows(0).Item("DSellerCode") = dsDescr.Tables(0).Rows(0).Item("SellerCode")
                End If
            Catch ex As Exception
                Throw
            End Try
        End Function

        Public Function FnRtnListItem(ByVal strPurpose As String, ByVal strxml As String) As String
            Try
                Dim ColParam As New Collection, ColVal As New Collection, dsListItem As New DataSet, strListItemXml As String
                FnAssgnEvToStr(strxml, ColnEntVar, ds)
                objtxn.FuncCreateConnection(strUnqID, strconn)
                If strPurpose = "LCharge" Then
                    ' The product comes from CUS_tShrAcctMst. A DBNull value or an empty table
                    ' becomes "Manual". A missing PrdID column leaves the field strPrdId at
                    ' whatever an earlier call set, and that value is still sent.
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

                    ColParam.Add("@P_PrdID")
                    ColVal.Add(strPrdId)
                End If
                ' The component is initialised before each list fetch, and the fetch runs under
                ' the connection key opened above.
                ObjWELNONO.FuncInitComp()
                DsObj = ObjWELNONO.FnRtnListItem(strUnqID, strPurpose, ColVal, ColParam)
                strListItemXml = objTDll.FnDSToXML(DsObj)
                Return strListItemXml
            Catch ex As Exception
                Throw
            Finally
                objtxn.FuncCloseConnection(strUnqID)
            End Try
        End Function

        ''' <summary>
        ''' Reacts to a change in one screen control, named by ctrlname. Depending on the control,
        ''' it refreshes the constitution type, member-detail visibility and related field states in
        ''' TBLOMTASK, and returns the strLclRet field with the rebuilt XML in slot 1.
        ''' </summary>
        Public Function FnCallFrmUIEvent(ByVal xmlstr As String, ByVal ctrlname As String, ByVal Eventname As String, Optional ByVal AllowOverride As Boolean = False)
            Try
                Dim Ret(2) As String, dsEAcct As New DataSet, strConstType, strOprTyp As String

                ' Slot 0 is seeded with "-1", so the TXTConstCode and TXTPrdID paths below take
                ' their "-1" branch.
                strLclRet(0) = "-1"
                FnAssgnEvToStr(xmlstr, ColnEntVar, ds)
                objXMLMsg.FuncGetXMLString(xmlstr, ColnEntVar, dsRtn, strerrmsg, _ScrXmlSchema)
                ' CUS_tCusMst and CUS_tShrAcctMst must both have a row in the screen XML for any
                ' control event to proceed.
                StrBrId = dsRtn.Tables("CUS_tCusMst").Rows(0).Item("BrID")
                strPrdId = dsRtn.Tables("CUS_tShrAcctMst").Rows(0).Item("PrdID")

                Dim strCnsCode As Object = dsRtn.Tables("CUS_tCusMst").Rows(0).Item("ConstCode")

                tranmode1 = objtxn.FuncCreateConnection(strUnqID, strconn)
                ' Runs only for TXTConstCode with a non-empty constitution code. A ConstType of
                ' "Individual" maps to "I" and anything else to "O"; that letter picks the
                ' editable or hidden layout in Fntask.
                If strCnsCode <> "" And ctrlname = "TXTConstCode" Then
                    If strLclRet(0) = "-1" Then
                        dsEAcct = objTDll.FnXMLToDS(strLclRet(1), "")
                        If dsEAcct.Tables(0).Rows(0).Item("ConstType") = "Individual" Then
                            strOprTyp = "I"
                        Else
                            strOprTyp = "O"
                        End If
                        dsRtn.Tables("TBLCONTROL").Rows(0).Item("ConstypeHdn") = dsEAcct.Tables(0).Rows(0).Item("ConstType")
                        If dsRtn.Tables("CUS_tCusMst").Rows(0).Item("CustomerType") = "Member" Then
                            FntaskMember(dsRtn, "Mem")
                        ElseIf dsRtn.Tables("CUS_tCusMst").Rows(0).Item("CustomerType") = "Non Member" Then
                            FntaskMember(dsRtn, "NonMem")
                        End If
                        Fntask(dsRtn, "", strOprTyp)
                    Else
                        StrtblNm = "CUS_tCusMst"
                        StrFldNm = "ConstCode"
                        StrMsgParam = objXMLMsg.FnReadCaption(_ScrXmlCaption, StrtblNm, StrFldNm)
                        strerrmsg1 = objTDll.FNReadResource("V002", strlang, "MSG")
                        Dim strErr As String
                        strErr = objXMLMsg.FnAssgnMsgParam(StrMsgParam, strerrmsg1)
                        strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "V002", "VALIDATION", strErr, "")
                        strLclRet(1) = strerrmsg
                        strLclRet(0) = "0"
                    End If
                End If
                ' FntaskMember rebuilds TBLOMTASK from scratch, so it has to run before Fntask,
                ' which appends to that table. When CustomerType is neither "Member" nor "Non
                ' Member", Fntask writes into whatever TBLOMTASK the screen XML already held.
                If ctrlname = "CBOCustomerType" Then
                    If dsRtn.Tables("CUS_tCusMst").Rows(0).Item("CustomerType") = "Member" Then
                        FntaskMember(dsRtn, "Mem")
                    ElseIf dsRtn.Tables("CUS_tCusMst").Rows(0).Item("CustomerType") = "Non Member" Then
                        FntaskMember(dsRtn, "NonMem")
                    End If
                    Fntask(dsRtn, "", "I")
                End If
                ' Runs only for TXTPrdID with a non-empty product. The not-"-1" path reports V002
                ' using the PrdID caption from the caption XML.
                If Not strPrdId = "" And ctrlname = "TXTPrdID" Then
                    If strLclRet(0) = "-1" Then
                        Dim dsProd As New DataSet

                        If dsProd.Tables.Count > 0 Then
                            dsRtn.Tables("CUS_tShrAcctMst").Rows(0).Item("WhetherRepatriate") = dsProd.Tables(0).Rows(0).Item("HasRepatriate")
                            dsRtn.Tables("TBLCONTROL").Rows(0).Item("ShrType") = dsProd.Tables(0).Rows(0).Item("PrdShrtDesc")
                            If dsRtn.Tables("TBLCONTROL").Rows(0).Item("ConstypeHdn") = "Individual" Then
                                strOprTyp = "I"
                            Else
                                strOprTyp = "O"
                            End If
                            If dsRtn.Tables("CUS_tCusMst").Rows(0).Item("CustomerType") = "Member" Then
                                FntaskMember(dsRtn, "Mem")
                            ElseIf dsRtn.Tables("CUS_tCusMst").Rows(0).Item("CustomerType") = "Non Member" Then
                                FntaskMember(dsRtn, "NonMem")
                            End If
                            Fntask(dsRtn, "", strOprTyp)
                        End If


                        If strChargeID(0) = -1 Then
                            dsChrgTmp = objTDll.FnXMLToDS(strChargeID(1), "")
                            ' The charge IDs are appended to the existing ChargeId cell with "|"
                            ' between them. Rows "C1", "C2", "C3" add "C1|", then "C2|", then
                            ' "C3", giving "C1|C2|C3" after an empty cell.
                            For inti = 0 To dsChrgTmp.Tables(0).Rows.Count - 1
                                If dsChrgTmp.Tables(0).Rows.Count - 1 = inti Or dsChrgTmp.Tables(0).Rows.Count = 1 Then
                                    dsRtn.Tables("CUS_tAcctCharges").Rows(0)("ChargeId") += dsChrgTmp.Tables(0).Rows(inti).Item("ChargeID")
                                Else
                                    dsRtn.Tables("CUS_tAcctCharges").Rows(0)("ChargeId") += dsChrgTmp.Tables(0).Rows(inti).Item("ChargeID") + "|"
                                End If
                            Next
                        End If
                        strLclRet(0) = "-1"
                    Else
                        StrtblNm = "CUS_tShrAcctMst"
                        StrFldNm = "PrdID"
                        StrMsgParam = objXMLMsg.FnReadCaption(_ScrXmlCaption, StrtblNm, StrFldNm)
                        strerrmsg1 = objTDll.FNReadResource("V002", strlang, "MSG")
                        Dim strErr As String
                        strErr = objXMLMsg.FnAssgnMsgParam(StrMsgParam, strerrmsg1)
                        strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "V002", "VALIDATION", strErr, "")
                        strLclRet(1) = strerrmsg
                        strLclRet(0) = "0"
                    End If
                End If

                ' Slot 1 always becomes the rebuilt screen XML, replacing any message text placed
                ' there above.
                strLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg)
                Return strLclRet
            Catch
                Throw
            Finally
                objtxn.FuncCloseConnection(strUnqID)
            End Try
        End Function
#Region "Task"

        ''' <summary>
        ''' Appends one TBLOMTASK row per dependent-detail control through FnTaskGroup. Flags are
        ''' ordered enable, visible, read-only, row hide, clear. ds is changed in place, and the
        ''' declared DataSet return is never set.
        ''' </summary>
        Public Function Fntask(ByVal ds As DataSet, Optional ByVal strmode As String = "", Optional ByVal strCons As String = "I") As DataSet
            Try
                Dim strGDL As Boolean = False

                ' U and H both become ReadOnly. AM is not converted, so after its two extra rows
                ' it takes the editable layout below.
                If strmode = "U" Then strmode = "ReadOnly"
                If strmode = "H" Then strmode = "ReadOnly"
                If strmode = "AM" Then
                    FnTaskGroup(ds, "TXTConstCode", "y", "y", "y", "n", "n", Nothing, True)
                    FnTaskGroup(ds, "TXTPrdID", "y", "y", "y", "n", "n", Nothing, True)
                End If
                ' Four layouts result. Editable with "I": enabled and visible. Editable otherwise:
                ' disabled with the row hidden. ReadOnly with "I": visible and read-only. ReadOnly
                ' otherwise: read-only with the row hidden.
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
        ''' Resets TBLOMTASK to seven string columns and writes member-account control rows. "Mem"
        ''' shows them (read-only in U or H mode), "NonMem" hides them, and any other value leaves
        ''' the reset table with no control rows.
        ''' </summary>
        Public Function FntaskMember(ByVal ds As DataSet, Optional ByVal strCusType As String = "", Optional ByVal strmode As String = "") As DataSet
            Try
                Dim strMemOpr As Boolean = False
                Dim drowd As DataRow
                Dim dcolsd As DataColumnCollection
                ' DataTableCollection.Remove by name throws when the table is absent, so the
                ' incoming DataSet must already contain TBLOMTASK.
                ds.Tables.Remove("TBLOMTASK")
                ds.Tables.Add("TBLOMTASK")
                ' This blank row stays blank. FnTaskGroup is called with IsNewDataRow True, so
                ' with one row it computes index 1 and adds a new row there; the control rows
                ' start at index 1.
                drowd = ds.Tables("TBLOMTASK").NewRow()
                ds.Tables("TBLOMTASK").Rows.Add(drowd)
                dcolsd = ds.Tables("TBLOMTASK").Columns
                With dcolsd
                    .Add("CTLID", System.Type.GetType("System.String"))
                    .Add("ENABLE", System.Type.GetType("System.String"))
                    .Add("VISIBLE", System.Type.GetType("System.String"))
                    .Add("READONLY", System.Type.GetType("System.String"))
                    .Add("ROWHIDE", System.Type.GetType("System.String"))
                    .Add("CLEARCTL", System.Type.GetType("System.String"))
                    .Add("FOCUSTOCTRL", System.Type.GetType("System.String"))
                End With
                Dim strKey As String = ""
                If strCusType = "Mem" Then
                    strKey = "ShowMemDet"
                ElseIf strCusType = "NonMem" Then
                    strKey = "HideMemDet"
                Else
                    strKey = ""
                End If

                If strmode = "U" Then strmode = "ReadOnly"
                If strmode = "H" Then strmode = "ReadOnly"
                If strKey = "ShowMemDet" Then
                    If strmode = "ReadOnly" Then
                        FnTaskGroup(ds, "TXTAltID", "n", "y", "n", "n", "n", Nothing, True)
                        FnTaskGroup(ds, "TXTPrdID", "n", "y", "n", "n", "n", Nothing, True)
                        FnTaskGroup(ds, "LBLAcctID", "n", "y", "y", "n", "n", Nothing, True)
                        FnTaskGroup(ds, "CBOWhetherRepatriate", "n", "y", "y", "n", "n", Nothing, True)
                        FnTaskGroup(ds, "CBOAcctCyID", "n", "y", "n", "n", "n", Nothing, True)
                        FnTaskGroup(ds, "CKLChargeId", "n", "y", "n", "n", "n", Nothing, True)
                        ' Repatriation fields are shown only when WhetherRepatriate is "Yes";
                        ' otherwise their rows are hidden, in both the ReadOnly and editable
                        ' layouts.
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
                ElseIf strKey = "HideMemDet" Then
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

        Public Property ScrXmlSchema() As String
            Get
                Return _ScrXmlSchema
            End Get
            Set(ByVal Value As String)
                _ScrXmlSchema = Value
            End Set
        End Property
        ''' <summary>
        ''' Caption XML that FnCallFrmUIEvent passes to FnReadCaption to get a field caption for the
        ''' V002 message.
        ''' </summary>
        Public Property ScrXmlCaption() As String
            Get
                Return _ScrXmlCaption
            End Get
            Set(ByVal Value As String)
                _ScrXmlCaption = Value
            End Set
        End Property

        ''' <summary>
        ''' Returns the next value of a named sequence. A sequence with no current value is first
        ''' initialised and then advanced using the prefix and suffix. An existing one is advanced
        ''' with strlocation instead. Either way the "Value" cell of the returned XML is the result.
        ''' </summary>
        Public Function FnSeqNoGen(ByVal strUnqID As String, ByVal Purpose As String, ByVal strlocation As String, Optional ByVal strPrefx As String = "", Optional ByVal strSuffx As String = "") As String
            Dim Ret As String, strValue As String
            Try
                With objseq
                    Ret = .GetCurrentValue(strUnqID, Purpose, "")
                    ' An empty current value is the only signal that the sequence does not exist
                    ' yet; only that path uses strPrefx and strSuffx.
                    If Ret = "" Then
                        .InitializeSeqProperties(strUnqID, Purpose, 1, 1, "", "", 1, "", "", "", "", 0)
                        strValue = .GetNextValue(strUnqID, Purpose, strPrefx, strSuffx, "")
                        Return objTDll.FnXMLToDS(strValue, "").Tables(0).Rows(0).Item("Value")

                    Else
                        strValue = .GetNextValue(strUnqID, Purpose, strlocation)
                        Return objTDll.FnXMLToDS(strValue, "").Tables(0).Rows(0).Item("Value")
                    End If
                End With
            Catch
                Throw
            End Try
        End Function

        '----------------------task integarted routines-------------------------
        Public Function FnTaskGroup(ByRef dsTask As DataSet, ByVal CtlID As String, Optional ByVal yRnEnable As Char = Nothing, Optional ByVal yRnVisible As Char = Nothing, Optional ByVal yRnReadOnly As Char = Nothing, Optional ByVal yRnRowHide As Char = Nothing, Optional ByVal yRnClearCtl As Char = Nothing, Optional ByVal FocusToCtlID As String = Nothing, Optional ByVal IsNewDataRow As Boolean = False)
            ' Writes one control's flags into a TBLOMTASK row. IsNewDataRow True appends a row
            ' after the last one; False overwrites the last existing row. Any flag left as Nothing
            ' is stored as "".
            Try
                '''-----------REM-----------COMM-----------------
                '''When In Use Have to Create the Data Row with Newrow 
                '''in the Selected Indexed Position Prior to This method Calling.
                '''else this will blindly add rows with the values and beyond
                '''dataset rows length if wrong index is passed.
                '''Hence Check before calling the method if Rows at the
                '''given index is already there or not
                '''------------------------------------------------------
                Dim dr As DataRow
                Dim intR As Integer = dsTask.Tables("TBLOMTASK").Rows.Count - 1

                ' Worked case: with 3 rows, intR starts at 2 and becomes 3. Since 3 <= 3 a row is
                ' added, and the values land in row index 3.
                If IsNewDataRow = True Then
                    intR = intR + 1
                    If dsTask.Tables("TBLOMTASK").Rows.Count <= intR Then ''-----To ensure Rows with the Same index is already created.
                        dr = dsTask.Tables("TBLOMTASK").NewRow()
                        dsTask.Tables("TBLOMTASK").Rows.Add(dr)
                    End If
                End If

                dsTask.Tables("TBLOMTASK").Rows(intR).Item("CTLID") = CtlID
                ' A Char parameter left at Nothing holds Chr(0), so the comparison separates "not
                ' given" from an explicit "y" or "n".
                If yRnEnable <> Nothing Then
                    dsTask.Tables("TBLOMTASK").Rows(intR).Item("ENABLE") = yRnEnable
                Else
                    dsTask.Tables("TBLOMTASK").Rows(intR).Item("ENABLE") = ""
                End If
                If yRnVisible <> Nothing Then
                    dsTask.Tables("TBLOMTASK").Rows(intR).Item("VISIBLE") = yRnVisible
                Else
                    dsTask.Tables("TBLOMTASK").Rows(intR).Item("VISIBLE") = ""
                End If
                If yRnReadOnly <> Nothing Then
                    dsTask.Tables("TBLOMTASK").Rows(intR).Item("READONLY") = yRnReadOnly
                Else
                    dsTask.Tables("TBLOMTASK").Rows(intR).Item("READONLY") = ""
                End If
                If yRnRowHide <> Nothing Then
                    dsTask.Tables("TBLOMTASK").Rows(intR).Item("ROWHIDE") = yRnRowHide
                Else
                    dsTask.Tables("TBLOMTASK").Rows(intR).Item("ROWHIDE") = ""
                End If
                If yRnClearCtl <> Nothing Then
                    dsTask.Tables("TBLOMTASK").Rows(intR).Item("CLEARCTL") = yRnClearCtl
                Else
                    dsTask.Tables("TBLOMTASK").Rows(intR).Item("CLEARCTL") = ""
                End If
                If FocusToCtlID <> Nothing Then
                    dsTask.Tables("TBLOMTASK").Rows(intR).Item("FOCUSTOCTRL") = FocusToCtlID
                Else
                    dsTask.Tables("TBLOMTASK").Rows(intR).Item("FOCUSTOCTRL") = ""
                End If
            Catch
                Throw
            End Try
        End Function

        ''' <summary>
        ''' Takes the next number for a purpose and branch, then saves it with SetNextValue. When no
        ''' table or row comes back, the function returns no value.
        ''' </summary>
        Private Function FnSetAutoNum(ByVal strUnqID As String, ByVal strPurpose As String, ByVal strBranchID As String)
            Dim strSeq As String
            Dim dsSeq As New DataSet, dsRetVal As New DataSet
            Try
                With objseq
                    dsSeq = objTDll.FnXMLToDS(.GetNextValue(strUnqID, strPurpose, strBranchID), "") 'added on 31 may 2012 for next number generator
                    If dsSeq.Tables.Count > 0 Then
                        If dsSeq.Tables(0).Rows.Count > 0 Then
                            strSeq = dsSeq.Tables(0).Rows(0).Item("Value")
                            'save the current number and add number+1 updated number in the next number table
                            dsRetVal = objTDll.FnXMLToDS(.SetNextValue(strUnqID, strSeq, strPurpose, "", strBranchID), "")
                            ' If the save reports Changed other than "0", the saved value wins.
                            ' For example, a fetched "15" with Changed "1" and Value "16" returns
                            ' "16", while Changed "0" returns "15".
                            If dsRetVal.Tables(0).Rows(0).Item("Changed") <> "0" Then
                                strSeq = dsRetVal.Tables(0).Rows(0).Item("Value")
                            End If
                            Return strSeq
                        End If
                    End If
                End With
            Catch
                Throw
            Finally
            End Try
        End Function

#Region "NextNumberGenerator"
        ''' <summary>
        ''' Peeks the next number without saving it. The branch is the StrBrId field, so it depends
        ''' on what an earlier call stored there. No rows returns no value, and a result with no
        ''' table throws.
        ''' </summary>
        Private Function FnGetAutoNum(ByVal strUnqID As String, ByVal strPurpose As String)
            Dim strSeq As String
            Dim dsSeq As New DataSet, dsRetVal As New DataSet
            Try
                With objseq
                    dsSeq = objTDll.FnXMLToDS(.GetNextValue(strUnqID, strPurpose, StrBrId), "")

                    If dsSeq.Tables(0).Rows.Count > 0 Then
                        strSeq = dsSeq.Tables(0).Rows(0).Item("Value")
                        Return strSeq
                    End If
                End With
            Catch
                Throw
            Finally
            End Try
        End Function
#End Region
        ''' <summary>
        ''' Adds approval and audit columns to the ITEMDET table of a subsidiary XML according to
        ''' the op tag, and returns it in attribute format. NC and GC set approval flags and IDs; MC
        ''' sets modifier fields; A sets approval flags and IDs. Every op tag gets CRTDBY and
        ''' CRTDDT.
        ''' </summary>
        Private Function FnAssignAddsToDS(ByVal Purp As String, ByVal KeyFldID As String, ByVal SubID As String, ByVal strAddsXml As String, ByVal AccessdDt As String, ByVal AccessdBy As String, ByVal Oprtn As String) As String
            Dim dsSub As New DataSet, i As Integer
            Dim strnwSubXml As String
            Try
                Dim dtSavends As New DataTable
                Dim strApprovers() As String = New String(2) {}
                dsSub = objTDll.FnXMLToDS(strAddsXml, "")
                ' A FnChkApprv result of "0" marks the item auto-approved ("Auto", APPROVE "Y").
                ' Any other result leaves it pending with SENDTOEDIT "Y".
                If Oprtn = "NC" Or Oprtn = "GC" Then
                    strApprovers = objuna.FnChkApprv(strUnqID, StrMnuId)
                    If strApprovers(0) = "0" Then
                        FnAssignToDS(dsSub, "LSTAPPRVDBY", "Auto", "ITEMDET")
                        FnAssignToDS(dsSub, "LSTAPPRVDDT", AccessdDt, "ITEMDET")

                        FnAssignToDS(dsSub, "APPROVE", "Y", "ITEMDET")
                        FnAssignToDS(dsSub, "REJECT", "N", "ITEMDET")
                        FnAssignToDS(dsSub, "SENDTOEDIT", "N", "ITEMDET")
                    Else
                        ' FnAssignToDS skips empty values, so these "" arguments only add the
                        ' column when it is missing and leave its cells empty.
                        FnAssignToDS(dsSub, "LSTAPPRVDBY", "", "ITEMDET")
                        FnAssignToDS(dsSub, "LSTAPPRVDDT", "", "ITEMDET")
                        FnAssignToDS(dsSub, "APPROVE", "N", "ITEMDET")
                        FnAssignToDS(dsSub, "REJECT", "", "ITEMDET")
                        FnAssignToDS(dsSub, "SENDTOEDIT", "Y", "ITEMDET")
                    End If
                    FnAssignToDS(dsSub, "PURPOSE", Purp, "ITEMDET")
                    FnAssignToDS(dsSub, "ID", KeyFldID, "ITEMDET")
                    FnAssignToDS(dsSub, "SUBID", SubID, "ITEMDET")
                ElseIf Oprtn = "MC" Then
                    FnAssignToDS(dsSub, "LSTMODBY", AccessdBy, "ITEMDET")
                    FnAssignToDS(dsSub, "LSTMODDT", AccessdDt, "ITEMDET")

                ElseIf Oprtn = "A" Then
                    ' For approval the flags are Y/N/N either way; the approver result only
                    ' decides whether LSTAPPRVDBY and LSTAPPRVDDT are stamped.
                    strApprovers = objuna.FnChkApprv(strUnqID, StrMnuId)
                    If strApprovers(0) = "0" Then
                        FnAssignToDS(dsSub, "LSTAPPRVDBY", "Auto", "ITEMDET")
                        FnAssignToDS(dsSub, "LSTAPPRVDDT", AccessdDt, "ITEMDET")

                        FnAssignToDS(dsSub, "APPROVE", "Y", "ITEMDET")
                        FnAssignToDS(dsSub, "REJECT", "N", "ITEMDET")
                        FnAssignToDS(dsSub, "SENDTOEDIT", "N", "ITEMDET")
                    Else
                        FnAssignToDS(dsSub, "APPROVE", "Y", "ITEMDET")
                        FnAssignToDS(dsSub, "REJECT", "N", "ITEMDET")
                        FnAssignToDS(dsSub, "SENDTOEDIT", "N", "ITEMDET")
                    End If
                    FnAssignToDS(dsSub, "PURPOSE", Purp, "ITEMDET")
                    FnAssignToDS(dsSub, "ID", KeyFldID, "ITEMDET")
                    FnAssignToDS(dsSub, "SUBID", SubID, "ITEMDET")
                End If
                ' CRTDBY and CRTDDT are written for every op tag, including an unmatched one.
                FnAssignToDS(dsSub, "CRTDBY", AccessdBy, "ITEMDET")
                FnAssignToDS(dsSub, "CRTDDT", AccessdDt, "ITEMDET")
                strnwSubXml = objTDll.FnXMLInAttrFrmt(dsSub)
                Return strnwSubXml
            Catch
                Throw
            End Try
        End Function

        ''' <summary>
        ''' TblNumber is a String, so Tables(TblNumber) selects the table by name; the callers here
        ''' pass "ITEMDET".
        ''' </summary>
        Private Function FnAssignToDS(ByRef DSet As DataSet, ByVal ItmName As String, ByVal ItmVal As String, Optional ByVal TblNumber As String = "0")
            Dim intr As Integer
            Try
                ' A new column is added as String and, when the value is non-empty, filled on
                ' every existing row. An empty value leaves the new cells null.
                If DSet.Tables(TblNumber).Columns.Contains(ItmName) = False Then
                    DSet.Tables(TblNumber).Columns.Add(ItmName, System.Type.GetType("System.String"))
                    For intr = 0 To DSet.Tables(TblNumber).Rows.Count - 1
                        If ItmVal <> "" Then DSet.Tables(TblNumber).Rows(intr).Item(ItmName) = ItmVal.ToString
                    Next
                Else

                    If ItmVal <> "" Then DSet.Tables(TblNumber).Rows(inti).Item(ItmName) = ItmVal.ToString
                End If
            Catch ex As Exception
                Throw
            End Try
        End Function
        ''' <summary>
        ''' Columns.Add throws if the column already exists, and only row 0 is written, so the first
        ''' table needs at least one row and no column of that name.
        ''' </summary>
        Private Function FnAssignToDSAdd(ByRef DSet As DataSet, ByVal ItmName As String, ByVal ItmVal As String)
            Try
                DSet.Tables(0).Columns.Add(ItmName, System.Type.GetType("System.String"))
                DSet.Tables(0).Rows(0).Item(ItmName) = ItmVal.ToString

            Catch ex As Exception
                Throw
            End Try
        End Function
        ''' <summary>
        ''' Like FnAssignToDS, it picks the table by name, but it finds the column by exact name
        ''' comparison. It also writes the value into every row whether or not the column was just
        ''' added.
        ''' </summary>
        Private Function FnAssignToDSApp(ByRef DSet As DataSet, ByVal strItmName As String, ByVal strItmVal As String, Optional ByVal StrTblNum As String = "0")
            Dim strFoundCol As Boolean = False, i As Integer, j As Integer
            Try
                For j = 0 To DSet.Tables(StrTblNum).Columns.Count - 1
                    If DSet.Tables(StrTblNum).Columns(j).ColumnName = strItmName Then
                        strFoundCol = True
                        Exit For
                    End If
                Next
                If Not strFoundCol Then DSet.Tables(StrTblNum).Columns.Add(strItmName, System.Type.GetType("System.String"))
                ' An empty value leaves every cell untouched, so existing data survives a blank
                ' assignment.
                For i = 0 To DSet.Tables(StrTblNum).Rows.Count - 1

                    If strItmVal <> "" Then DSet.Tables(StrTblNum).Rows(i).Item(strItmName) = strItmVal.ToString
                Next
            Catch
                Throw
            Finally
            End Try
        End Function


    End Class
End Namespace
