' Handles server-side requests for bank guarantee register records (table INT_tBnkGuarntReg). Each
' public entry point parses the request XML into the entity collection ColnEntVar and a dataset,
' then reads the user, menu, branch and operation tag from the entities. It answers with a
' three-element string array: element 0 is "-1" for success or "0" for failure, and element 1 is
' the response XML built by FuncSetXMLString. Every entry builds struniqueid from the menu id,
' user id and timestamp, and that key names the connection and transaction for all data calls of
' the request; the connection is closed in Finally. FnSetToDB writes records by operation tag and,
' unless FnChkApprv returns "0", also keeps a pending entry, which mode A later approves;
' FnFetchFrmDB reads from the main table, the pending area, drafts or history, and FnDeleteFrmDB
' removes a record with its pending entries. Request values live in instance fields, so calls on
' one instance share them.
Option Strict Off
Option Explicit On
Imports System
Imports System.Data
Imports WELNONOFRW.FRW.TTXMLMessage

Namespace INTACCTS.OM
Public Class OMINTAcctBnkGuarReg
    ''' <summary>
    ''' Collaborators are created once per instance and reused by every method; each data call
    ''' receives struniqueid so that it runs on the connection opened for the current request.
    ''' </summary>
    Dim objBbkConfig As New WELNONOFRW.FRW.CBS_Config.CBS_Config
    Dim objBL As New WELNONO.INTACCTS.BL.BLINTAcctBnkGuarReg
    Dim objdal As New WELNONO.INTACCTS.DAL.DALINTAcctBnkGuarReg
    Dim ObjWELNONO As New WELNONO.DAL_WELNONO.clsWELNONO
    Dim objTDll As New WELNONOFRW.FRW.TTDeveloper.StrManip
    Dim objthedll As New WELNONOFRW.FRW.TTDeveloper.StrManip
    Dim objdraft As New WELNONOFRW.FRW.TTDraft.DAL_Draft
    Dim objuna As New WELNONOFRW.FRW.TTUnAuthorized.TTUnAuthorized
    Dim objWELNONOGEN As New WELNONO.WELNONOGEN.clsWELNONOGEN
    Dim objXMLMsg As New WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage
    ''' <summary>
    ''' objtxn opens, commits, rolls back and closes by key. FnSetToDB and FnFetchFrmDB drive it
    ''' with struniqueid, while FnDeleteFrmDB commits and closes through objDATxn.
    ''' </summary>
    Dim objtxn As New TTDataAccess.FRW.TTDataAccess.DAComCon
    Dim objDATxn As New TTDataAccess.FRW.TTDataAccess.DAComCon
    Dim objSeqGen As New WELNONOFRW.FRW.TTSeqCreator.DAComCon_SeqCreator

    ''' <summary>
    ''' Per-request values are kept in fields rather than locals, so each entry point reassigns them
    ''' from the entities before use; a value not reassigned keeps whatever an earlier call on this
    ''' instance left.
    ''' </summary>
    Dim mode, strerrmsg, _ScrXmlSchema, _ScrXmlCaption, strconn As String
    Dim passval As String
    ''' <summary>
    ''' Declared with upper bound 2, so each array has three slots; the code uses slot 0 for the
    ''' result code and slot 1 for message text or XML.
    ''' </summary>
    Dim StrRet(2), StrLRet(2), StrLclRet(2) As String
    Dim strScreen, strCrtdBy, strCrtdDt, struniqueid, strMnuid, strScrMnVal, strTblName As String
    Dim strlang, strtxnflag, strCrtdDtTm, strapprove, strPKID, strDispFields, strscreenxml As String
    Dim StrOprBrID, strbrid, strprdid, stracctid As String
    Dim strPrdtID(2), strMsgID As String
    Dim StringXml, Ret(2) As String
    Dim _ParentMnuId, _ParentScrId, _ParentXML As String
    ''' <summary>
    ''' EFlag marks a failed step inside FnSetToDB and decides rollback versus commit; FnSetToDB
    ''' only sets it to True. TxnFlag marks an open transaction in FnDeleteFrmDB until it is
    ''' committed or rolled back.
    ''' </summary>
    Dim tranmode1, tranmode2, TxnFlag, EFlag As Boolean
    Dim strXML, strretval, StrMsgParam As String
    ''' <summary>
    ''' ds is the shared request dataset that FnSetToDB, FnFetchFrmDB, FnDeleteFrmDB and
    ''' FnCallFrmUIEvent parse into; the other datasets hold intermediate results of one branch.
    ''' </summary>
    Dim dsby, ds1, dss1, dssupd, Dsparam, dsdraft, dss, dshdr, dssnew, ds, dsstat, dsreturn, DsSel, dsDesc, dsobj As New DataSet
    Dim colparam As Collection
    ''' <summary>
    ''' Each entry point hands this array to FuncGetXMLString, and every entity value read
    ''' afterwards with FnRtnEntColValue, such as evUsrId or evOprtnTag, comes from it.
    ''' </summary>
    Dim ColnEntVar() As Collection


    ''' <summary>
    ''' Prepares the initial screen data. It stamps branch and business date from the entities,
    ''' defaults the issue date to the business date, and looks up the product id for the menu. It
    ''' always returns "-1" unless an exception is thrown.
    ''' </summary>
    Public Function FnInitPage(ByVal strXml As String, Optional ByVal AllowOverride As Boolean = False) As String()
        Try
            Dim ds As DataSet = New DataSet()
            Dim strArr As String() = New String(2) {}
            ds.DataSetName = "DETAIL"

            ' The local ds declared above hides the ds field, so initialisation leaves the field
            ' untouched; the parse must yield TBLCONTROL and INT_tBnkGuarntReg tables with a row
            ' 0, or the assignments below throw.
            objXMLMsg.FuncGetXMLString(strXml, ColnEntVar, ds, strerrmsg, _ScrXmlSchema)

            objXMLMsg.FuncGetXMLString(strXml, dshdr, ds, strerrmsg)

            ds.Tables("TBLCONTROL").Rows(0).Item("OprBrID") = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evBrId")
            ds.Tables("INT_tBnkGuarntReg").Rows(0).Item("BrID") = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evBrId")
            ds.Tables("TBLCONTROL").Rows(0).Item("BusnsDt") = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evBusnsDt")
            ' The guarantee issue date starts as the business date just copied into TBLCONTROL, so
            ' this line must follow the BusnsDt assignment.
            ds.Tables("INT_tBnkGuarntReg").Rows(0).Item("DOIofGuarnt") = ds.Tables("TBLCONTROL").Rows(0).Item("BusnsDt")

            strMnuid = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evMnuId")
            strCrtdBy = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evUsrId")
            strCrtdDtTm = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evDateTime")

            ' Spaces are stripped so the key is one token: for example, menu "M10", user "u1" and
            ' time "2 3" give "M10u123". The same recipe appears in every entry point, so the key
            ' stays identical for one request.
            struniqueid = strMnuid & strCrtdBy & strCrtdDtTm
            struniqueid = Replace(struniqueid, " ", "")

            strconn = objBbkConfig.GetCnStr
            ' The connection is opened under the key before FnGetPrdID, which receives the same
            ' key.
            objtxn.FuncCreateConnection(struniqueid, strconn)

            strPrdtID = objdal.FnGetPrdID(struniqueid, strMnuid)
            ' strPrdtID(1) holds XML; the product id is taken from row 0 of its first table, so a
            ' lookup that returns no row throws here.
            ds.Tables("INT_tBnkGuarntReg").Rows(0).Item("PrdID") = objTDll.FnXMLToDS(strPrdtID(1)).Tables(0).Rows(0).Item("PrdID")
            strArr(0) = "-1"
            strArr(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)

            Return strArr
        Catch
            Throw
        Finally
            ' Runs on success and on exception alike, so the connection opened above is always
            ' released with the same key.
            objtxn.FuncCloseConnection(struniqueid)
        End Try
    End Function

    ''' <summary>
    ''' Saves the screen by operation tag: NC/GC new record, MC modify, NF/GF draft insert/update, R
    ''' reject, A approve. Each writing branch opens a transaction, collects failures in EFlag and
    ''' commits only if no step failed. Any other tag matches no branch, so the function returns
    ''' Nothing.
    ''' </summary>
    Public Function FnSetToDB(ByVal strXml As String, ByVal allowoverride As String) As String()
        Try
            ' The parse fills the ds field and ColnEntVar; every later read in this method depends
            ' on it.
            objXMLMsg.FuncGetXMLString(strXml, ColnEntVar, ds, strerrmsg, _ScrXmlSchema)

            strScreen = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evScrId")
            strCrtdBy = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evUsrId")
            strCrtdDt = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evLogDt")
            strMnuid = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evMnuId")
            ' The draft key from TBLCONTROLDEF is kept for GC (draft deleted after saving) and GF
            ' (draft updated in place).
            strPKID = ds.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID")


            strlang = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evUsrBrwLang")
            StrOprBrID = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evBrId")
            mode = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evOprtnTag")
            ' The branch id doubles as the display-field value that is passed to the pending-entry
            ' and draft calls.
            strDispFields = ds.Tables("INT_tBnkGuarntReg").Rows(0).Item("BrID")
            strCrtdDtTm = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evDateTime")
            struniqueid = strMnuid & strCrtdBy & strCrtdDtTm
            struniqueid = Replace(struniqueid, " ", "")

            ds.Tables("TBLCONTROL").Rows(0).Item("OprBrID") = StrOprBrID
            stracctid = ds.Tables("INT_tBnkGuarntReg").Rows(0).Item("AcctID")

            passval = objTDll.FnDSToXML(ds)

            ' The screen key joins branch, product and account with "|": for example "01", "BG",
            ' "700012" give "01|BG|700012". It is the key for all pending-entry and draft calls
            ' below and is rebuilt if the account id changes.
            strScrMnVal = ds.Tables("INT_tBnkGuarntReg").Rows(0).Item("BrID") & "|" & ds.Tables("INT_tBnkGuarntReg").Rows(0).Item("PrdID") & "|" & ds.Tables("INT_tBnkGuarntReg").Rows(0).Item("AcctID")
            passval = objTDll.FnDSToXML(ds)

            strconn = objBbkConfig.GetCnStr
            ' All transaction and data calls below address this connection through struniqueid.
            tranmode1 = objtxn.FuncCreateConnection(struniqueid, strconn)

            ' NC and GC follow the same path; GC additionally deletes its draft before the commit
            ' decision.
            If mode = "NC" Or mode = "GC" Then
                objBL.ScrXmlSchema = _ScrXmlSchema
                objBL.ScrXmlCaption = _ScrXmlCaption
                objBL.FuncInitComp()


                ' Validation gets the serialized request; "0" means errors, and their text in
                ' StrLclRet(1) becomes the message of the returned XML.
                StrLclRet = objBL.FnRecordValidation(struniqueid, objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg))
                If StrLclRet(0) = "0" Then
                    strerrmsg = StrLclRet(1)
                    StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                    Return StrLclRet
                ElseIf StrLclRet(0) = "-1" Then
                    strtxnflag = "Y"

                    TxnFlag = True

                    ' Asks the sequence generator to confirm the account id. If it hands back a
                    ' different value, for example "700013" instead of "700012", the dataset, the
                    ' screen XML and the screen key take the new id, and message P010 reports it.
                    stracctid = FuncGenCodeChk(struniqueid, ds.Tables(0).Rows(0)("AcctID"), "70")
                    If ds.Tables(0).Rows(0)("AcctID") <> stracctid Then
                        ds.Tables(0).Rows(0)("AcctID") = stracctid
                        strscreenxml = objthedll.FnDSToXML(ds)
                        strScrMnVal = ds.Tables(0).Rows(0)("BrID") & "|" & ds.Tables(0).Rows(0)("PrdID") & "|" & ds.Tables(0).Rows(0)("AcctID")
                        Dim strFldName As String
                        ' The caption of the AcctID field fills both placeholders of message P010,
                        ' and the new account id is appended after " : ".
                        strFldName = clsXMLMessage.FnReadCaption(ScrXmlCaption, strTblName, "AcctID")
                        Dim strReplParam As String
                        strReplParam = clsXMLMessage.FnAssgnMsgParam(strFldName & "|" & strFldName, objthedll.FNReadResource("P010", strlang, "MSG"))
                        strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P010", "PROCESS", strReplParam & " : " & stracctid)
                    End If

                    ' The approval check runs before the transaction starts. "0" means the record
                    ' is written directly; any other value means a pending entry is also recorded.
                    StrLclRet = objuna.FnChkApprv(struniqueid, strMnuid)
                    tranmode2 = objtxn.FuncBeginTransaction(struniqueid)

                    If StrLclRet(0) = "0" Then
                        strapprove = "0"

                        ' The audit columns are added to a copy, so ds keeps its original columns
                        ' for the response XML and a later FnAssignToDS on ds is not affected.
                        dsby = ds.Copy

                        FnAssignToDS(dsby, "LSTMODDT", strCrtdDt)
                        FnAssignToDS(dsby, "LSTMODBY", strCrtdBy)

                        StrLclRet = objdal.FuncINT_sINSBnkGuarReg(struniqueid, objXMLMsg.FuncSetXMLString(ColnEntVar, dsby, strerrmsg), allowoverride)

                        If StrLclRet(0) = "0" Then
                            EFlag = True
                        End If
                        strerrmsg = StrLclRet(1)
                    Else
                        ' On the approval path the record is still inserted, and a pending entry
                        ' with the screen XML is recorded after it.
                        StrLclRet = objdal.FuncINT_sINSBnkGuarReg(struniqueid, objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg), allowoverride)
                        If StrLclRet(0) = "0" Then
                            EFlag = True
                        End If
                        strscreenxml = objTDll.FnDSToXML(ds)

                        ' When a parent menu is set, the parent's pending entry (from ParentXML)
                        ' is recorded first, and this screen's own entry is added only if that
                        ' insert returns "-1". If the parent fetch returns anything but "0", only
                        ' the own entry is recorded.
                        If _ParentMnuId <> "" Then
                            StrLclRet = objuna.FnFetchFrmUnAuth(struniqueid, _ParentMnuId, strScrMnVal, StrOprBrID)
                            If StrLclRet(0) = "0" Then
                                StrLclRet = objuna.FnInsertUnAuth(struniqueid, _ParentMnuId, strScrMnVal, StrOprBrID, strDispFields, strCrtdBy, strCrtdDt, _ParentXML)
                                If StrLclRet(0) = "0" Then
                                    EFlag = True
                                End If
                                If StrLclRet(0) = "-1" Then
                                    StrLclRet = objuna.FnInsertUnAuth(struniqueid, strMnuid, strScrMnVal, StrOprBrID, strDispFields, strCrtdBy, strCrtdDt, strscreenxml)
                                    If StrLclRet(0) = "0" Then
                                        EFlag = True
                                    End If
                                    If StrLclRet(0) <> "-1" Then
                                        strretval = "0"
                                    End If
                                Else
                                    strretval = "0"
                                End If
                            Else
                                StrLclRet = objuna.FnInsertUnAuth(struniqueid, strMnuid, strScrMnVal, StrOprBrID, strDispFields, strCrtdBy, strCrtdDt, strscreenxml)
                                If StrLclRet(0) = "0" Then
                                    EFlag = True
                                End If
                                If StrLclRet(0) <> "-1" Then
                                    strretval = "0"
                                End If
                            End If
                        Else
                            ' Without a parent menu, only this screen's pending entry is recorded.
                            StrLclRet = objuna.FnInsertUnAuth(struniqueid, strMnuid, strScrMnVal, StrOprBrID, strDispFields, strCrtdBy, strCrtdDt, strscreenxml)
                            If StrLclRet(0) = "0" Then
                                EFlag = True
                            End If
                            If StrLclRet(0) <> "-1" Then
                                strretval = "0"
                            End If
                        End If
                    End If
                    ' The draft is removed inside the same transaction, so a failed save also
                    ' rolls back its removal.
                    If mode = "GC" Then
                        StrRet = objdraft.FnDeleteDraft(struniqueid, strPKID)
                        If StrRet(0) = "0" Then
                            EFlag = True
                        End If
                    End If
                    ' A failure in any earlier step rolls back everything and returns message E001
                    ' with the code from the last step; otherwise message P006 is added, the code
                    ' is forced to "-1" and the work is committed.
                    If EFlag = True Then
                        objtxn.FuncRollbackTransaction(struniqueid)
                        strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "E001", "ERROR", objTDll.FNReadResource("E001", strlang), "")
                        StrLclRet(1) = strerrmsg
                        StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                        Return StrLclRet
                    Else
                        strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P006", "PROCESS", objTDll.FNReadResource("P006", strlang), "")
                        StrLclRet(1) = strerrmsg
                        StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                        StrLclRet(0) = "-1"
                        objtxn.FuncCommitTransaction(struniqueid)


                        Return StrLclRet
                    End If
                End If
            ElseIf mode = "MC" Then
                ' The schema and caption must be handed to the validation object before
                ' FuncInitComp and FnRecordValidation, as in the NC/GC branch.
                objBL.ScrXmlSchema = _ScrXmlSchema
                objBL.ScrXmlCaption = _ScrXmlCaption
                objBL.FuncInitComp()
                StrLclRet = objBL.FnRecordValidation(struniqueid, objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg))
                If StrLclRet(0) = "0" Then
                    strerrmsg = StrLclRet(1)
                    StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                    Return StrLclRet
                ElseIf StrLclRet(0) = "-1" Then
                    ' "0" updates the main record at once; any other value routes the change
                    ' through the pending area below.
                    StrLclRet = objuna.FnChkApprv(struniqueid, strMnuid)
                    tranmode2 = objtxn.FuncBeginTransaction(struniqueid)

                    If StrLclRet(0) = "0" Then

                        dsby = ds.Copy


                        FnAssignToDS(dsby, "LSTMODDT", strCrtdDt)
                        FnAssignToDS(dsby, "LSTMODBY", strCrtdBy)

                        ' Direct path: the main record is updated from the request XML as
                        ' received.
                        StrLclRet = objdal.FuncINT_sUpdBnkGuarReg(struniqueid, strXml, allowoverride)

                        If StrLclRet(0) = "0" Then
                            EFlag = True
                        End If
                    Else

                        strscreenxml = objTDll.FnDSToXML(ds)

                        ' Looks for a pending entry of this screen under the screen key. "0" leads
                        ' to writing the main record and recording new pending entries; any other
                        ' value updates the existing pending entry at FnUpdateUnAuth.
                        StrRet = objuna.FnFetchFrmUnAuth(struniqueid, strMnuid, strScrMnVal, StrOprBrID)

                        If StrRet(0) = "0" Then

                            dsby = ds.Copy

                            FnAssignToDS(dsby, "LSTMODDT", strCrtdDt)
                            FnAssignToDS(dsby, "LSTMODBY", strCrtdBy)
                            ' A TBLCONTROL flag of "Y" selects the renewal insert instead of an
                            ' update; any other value updates.
                            If ds.Tables("TBLCONTROL").Rows(0)("IsRenewal") = "Y" Then
                                StrLclRet = objdal.FuncINT_sINSBnkGuarRegRenewal(struniqueid, strXml, allowoverride)
                            Else
                                StrLclRet = objdal.FuncINT_sUpdBnkGuarReg(struniqueid, strXml, allowoverride)
                            End If


                            If StrLclRet(0) = "0" Then
                                EFlag = True
                            End If

                            ' Same parent-first ordering as in the NC/GC branch: the own entry
                            ' follows only a "-1" from the parent insert.
                            If _ParentMnuId <> "" Then
                                StrLclRet = objuna.FnFetchFrmUnAuth(struniqueid, _ParentMnuId, strScrMnVal, StrOprBrID)
                                If StrLclRet(0) = "0" Then
                                    StrLclRet = objuna.FnInsertUnAuth(struniqueid, _ParentMnuId, strScrMnVal, StrOprBrID, strDispFields, strCrtdBy, strCrtdDt, _ParentXML)
                                    If StrLclRet(0) = "0" Then
                                        EFlag = True
                                    End If
                                    If StrLclRet(0) = "-1" Then
                                        StrLclRet = objuna.FnInsertUnAuth(struniqueid, strMnuid, strScrMnVal, StrOprBrID, strDispFields, strCrtdBy, strCrtdDt, strscreenxml)
                                        If StrLclRet(0) = "0" Then
                                            EFlag = True
                                        End If
                                    End If
                                Else
                                    StrLclRet = objuna.FnInsertUnAuth(struniqueid, strMnuid, strScrMnVal, StrOprBrID, strDispFields, strCrtdBy, strCrtdDt, strscreenxml)
                                    If StrLclRet(0) = "0" Then
                                        EFlag = True
                                    End If
                                End If
                            Else
                                StrLclRet = objuna.FnInsertUnAuth(struniqueid, strMnuid, strScrMnVal, StrOprBrID, strDispFields, strCrtdBy, strCrtdDt, strscreenxml)
                                If StrLclRet(0) = "0" Then
                                    EFlag = True
                                End If
                            End If
                        Else

                            ' An existing pending entry is overwritten with the new screen XML,
                            ' user and date rather than duplicated.
                            StrLclRet = objuna.FnUpdateUnAuth(struniqueid, strMnuid, strScrMnVal, StrOprBrID, strDispFields, strscreenxml, strCrtdBy, strCrtdDt)
                            If StrLclRet(0) = "0" Then
                                EFlag = True
                            End If
                        End If
                    End If
                End If

                ' The message follows the last step's result and EFlag, which records a failure
                ' in any step. Rollback or commit below follows EFlag.
                If StrLclRet(0) = "-1" And EFlag = False Then
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P001", "PROCESS", objTDll.FNReadResource("P001"), "")
                    StrLclRet(1) = strerrmsg
                    StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                    StrLclRet(0) = "-1"
                Else
                    StrLclRet(0) = "0"
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "E001", "ERROR", objTDll.FNReadResource("E001"), "")
                    StrLclRet(1) = strerrmsg
                    StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                End If

                If EFlag = True Then
                    objtxn.FuncRollbackTransaction(struniqueid)
                Else
                    objtxn.FuncCommitTransaction(struniqueid)
                End If


                Return StrLclRet
            ElseIf mode = "NF" Then
                ' The draft stores the whole screen XML under the screen key, with the operating
                ' branch set after serialization.
                strscreenxml = objTDll.FnDSToXML(ds)

                ds.Tables("TBLCONTROL").Rows(0).Item("OprBrID") = StrOprBrID
                tranmode2 = objtxn.FuncBeginTransaction(struniqueid)
                ' "-1" adds message P005 and commits; any other result adds E001.
                StrLclRet = objdraft.FnInsertDraft(struniqueid, strMnuid, strScrMnVal, StrOprBrID, strDispFields, strscreenxml, strCrtdBy, strCrtdDt)
                If StrLclRet(0) = "-1" Then
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P005", "PROCESS", objTDll.FNReadResource("P005", strlang), "")
                    StrLclRet(1) = strerrmsg
                    StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                    StrLclRet(0) = "-1"
                    If StrLclRet(0) = "0" Then
                        EFlag = True
                    End If
                Else
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "E001", "ERROR", objTDll.FNReadResource("E001", strlang), "")
                    StrLclRet(1) = strerrmsg
                    StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                    If StrLclRet(0) = "0" Then
                        EFlag = True
                    End If

                End If
                If EFlag = True Then
                    objtxn.FuncRollbackTransaction(struniqueid)
                Else
                    objtxn.FuncCommitTransaction(struniqueid)
                End If

                Return StrLclRet

            ElseIf mode = "GF" Then
                ' Serializes the screen before the branch id is set, as in NF, and then updates
                ' the draft named by strPKID.
                strscreenxml = objTDll.FnDSToXML(ds)

                ds.Tables("TBLCONTROL").Rows(0).Item("OprBrID") = StrOprBrID
                tranmode2 = objtxn.FuncBeginTransaction(struniqueid)
                ' "0" marks failure and triggers the rollback below; "-1" adds P005, anything else
                ' E001.
                StrLclRet = objdraft.FnUpdateDraft(struniqueid, strPKID, strDispFields, strscreenxml, strCrtdBy, strCrtdDt)
                If StrLclRet(0) = "0" Then
                    EFlag = True
                End If
                If StrLclRet(0) = "-1" Then
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P005", "PROCESS", objTDll.FNReadResource("P005", strlang), "")
                    StrLclRet(1) = strerrmsg
                    StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                    StrLclRet(0) = "-1"
                Else
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "E001", "ERROR", objTDll.FNReadResource("E001", strlang), "")
                    StrLclRet(1) = strerrmsg
                    StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                End If
                If EFlag = True Then
                    objtxn.FuncRollbackTransaction(struniqueid)
                Else
                    objtxn.FuncCommitTransaction(struniqueid)
                End If

                Return StrLclRet

            ElseIf mode = "R" Then
                ' The transaction is opened before FnReject, so the reject and the following
                ' update commit or roll back together.
                tranmode2 = objtxn.FuncBeginTransaction(struniqueid)
                strtxnflag = "Y"

                ' Rejecting removes the pending entry and then writes the request data to the main
                ' table. A "0" from either step rolls both back, and the message then reports the
                ' failure.
                StrLclRet = objuna.FnReject(struniqueid, strMnuid, strScrMnVal, StrOprBrID)

                If StrLclRet(0) = "0" Then
                    EFlag = True
                End If
                StrLclRet = objdal.FuncINT_sUpdBnkGuarReg(struniqueid, strXml, allowoverride)

                If StrLclRet(0) = "0" Then
                    EFlag = True
                End If
                If StrLclRet(0) = "-1" And EFlag = False Then
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P004", "PROCESS", objTDll.FNReadResource("P004"), "")
                    StrLclRet(1) = strerrmsg
                    StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                Else
                    StrLclRet(0) = "0"
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "E001", "ERROR", objTDll.FNReadResource("E001"), "")
                    StrLclRet(1) = strerrmsg
                    StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                End If

                If EFlag = True Then
                    objtxn.FuncRollbackTransaction(struniqueid)
                Else
                    objtxn.FuncCommitTransaction(struniqueid)
                    StrLclRet(0) = "-1"
                End If


                Return StrLclRet

            ElseIf mode = "A" Then
                ' Approval runs in one transaction: child checks, FnApprove, main-record update
                ' and pending-entry deletion all commit together or roll back together.
                strtxnflag = "Y"
                tranmode2 = objtxn.FuncBeginTransaction(struniqueid)

                ' The check writes its result into StrLclRet by reference; "-1" means no child
                ' record blocks approval, and "0" leaves error messages in strerrmsg.
                FnChkChildApproval(struniqueid, ds, StrLclRet)

                If StrLclRet(0) = "-1" Then
                    ' FnApprove answers with a code: "1" and "2" are the codes that do not raise
                    ' EFlag, and "1" also carries the pending data to write.
                    StrLclRet = objuna.FnApprove(struniqueid, strMnuid, strScrMnVal, StrOprBrID, strCrtdBy, strCrtdDt)


                    If StrLclRet(0) <> "1" And StrLclRet(0) <> "2" Then
                        EFlag = True
                    End If

                    If StrLclRet(0) = "1" Then

                        ' StrLclRet(1) holds XML of one row: column 0 is the stored screen XML,
                        ' and the remaining columns are extra values copied onto the screen
                        ' dataset.
                        dssupd = objTDll.FnXMLToDS(StrLclRet(1))

                        ' Function to generate Dataset from Database.
                        ds1 = objTDll.FnXMLToDS(dssupd.Tables(0).Rows(0).Item(0))
                        ds = ds1.Copy

                        ' The loop starts at 1 to skip the screen-XML column: with three columns,
                        ' columns 1 and 2 are added to ds as string columns. FnAssignToDS throws
                        ' if ds already has a column of that name.
                        For intchkcnt As Integer = 1 To dssupd.Tables(0).Columns.Count - 1
                            FnAssignToDS(ds, dssupd.Tables(0).Columns(intchkcnt).ToString, dssupd.Tables(0).Rows(0).Item(intchkcnt))
                        Next

                        ' The data object needs the schema before the update, which gets the
                        ' request XML.
                        objdal.ScrXmlSchema = _ScrXmlSchema

                        StrLclRet = objdal.FuncINT_sUpdBnkGuarReg(struniqueid, strXml, allowoverride)

                        If StrLclRet(0) = "0" Then
                            EFlag = True
                        End If

                        ' The pending entry is deleted after the main record is written; only a
                        ' "-1" from this delete selects message P003.
                        StrLclRet = objuna.FnDeleteUnAuth(struniqueid, strMnuid, strScrMnVal, StrOprBrID)

                        If StrLclRet(0) = "0" Then
                            EFlag = True
                        End If

                        If StrLclRet(0) = "-1" Then
                            strMsgID = "P003"
                        End If
                    Else
                        ' Other approval codes map to message ids: "2" to P014, with the code
                        ' rewritten to "-1", "3" to P007, "4" to V040 and "5" to P008.
                        If StrLclRet(0) = "2" Then
                            strMsgID = "P014"
                            StrLclRet(0) = "-1"
                        ElseIf StrLclRet(0) = "3" Then
                            strMsgID = "P007"
                        ElseIf StrLclRet(0) = "4" Then
                            strMsgID = "V040"
                        ElseIf StrLclRet(0) = "5" Then
                            strMsgID = "P008"
                        End If
                    End If
                    ' The message chosen above is appended as a PROCESS message with its resource
                    ' text.
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, strMsgID, "PROCESS", objTDll.FNReadResource(strMsgID), "")

                Else
                    ' Child checks failed: the transaction is rolled back, and the errors
                    ' collected by FnChkChildApproval stay in strerrmsg.
                    EFlag = True
                End If

                If EFlag = True Then
                    objtxn.FuncRollbackTransaction(struniqueid)
                Else
                    objtxn.FuncCommitTransaction(struniqueid)
                End If

                ' The response is built from ds, which for code "1" holds the approved pending
                ' data rather than the request.
                StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)

                Return StrLclRet
            End If

        Catch Excep As Exception
            ' Any exception after the connection was opened rolls back the open transaction before
            ' rethrowing; Finally still closes the connection.
            objtxn.FuncRollbackTransaction(struniqueid)
            Throw
        Finally
            objtxn.FuncCloseConnection(struniqueid)
        End Try
    End Function


    ''' <summary>
    ''' Reads branch, product and account from the dataset, asks the data layer for blocking child
    ''' records, and reports through the ByRef array. "0" from the data layer means rows of ERRORNO
    ''' and VALUE, each turned into an ERROR message; any other result sets strLclRet(0) to "-1".
    ''' </summary>
    Public Function FnChkChildApproval(ByVal strUnqID As String, ByVal ds As DataSet, ByRef strLclRet() As String) As String()
        Try

            Dim strBrID, strPrdID, strAcctID As String


            Dim strArr As String() = New String(2) {}

            strBrID = ds.Tables("INT_tBnkGuarntReg").Rows(0).Item("BrID")
            strPrdID = ds.Tables("INT_tBnkGuarntReg").Rows(0).Item("PrdID")
            strAcctID = ds.Tables("INT_tBnkGuarntReg").Rows(0).Item("AcctID")


            ' Each result row names an error number and a value used to fill that message's
            ' placeholders.
            strArr = objdal.FnBGChkChildApproval(strUnqID, strBrID, strPrdID, strAcctID)
            Dim dstemp As DataSet
            dstemp = New DataSet
            ' With "0" but no rows, the loop does not run and strLclRet is left as the caller
            ' passed it.
            If strArr(0) = "0" Then
                dstemp = objTDll.FnXMLToDS(strArr(1))
                Dim cnt As Integer
                cnt = dstemp.Tables(0).Rows.Count - 1

                ' For two rows, two ERROR messages are appended in row order; strLclRet(0) becomes
                ' "0", and strLclRet(1) ends holding the whole accumulated message text.
                For intCnt As Integer = 0 To cnt
                    strLclRet(0) = strArr(0)
                    Dim strErrParam As String
                    strErrParam = objTDll.FNReadResource(dstemp.Tables(0).Rows(intCnt).Item("ERRORNO"), strlang)
                    Dim strReplParam As String
                    strReplParam = clsXMLMessage.FnAssgnMsgParam(dstemp.Tables(0).Rows(intCnt).Item("VALUE"), strErrParam)
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, dstemp.Tables(0).Rows(intCnt).Item("ERRORNO"), "ERROR", strReplParam, "")
                    strLclRet(1) = strerrmsg
                Next
            Else
                ' No blocking records: "-1" lets the approve path continue.
                strLclRet(0) = "-1"
            End If
        Catch ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Loads data for the screen by operation tag: M and V read an existing record, N proposes a
    ''' new account id, G a draft, U a pending entry, and H a history row. Each returns "-1" with
    ''' the screen XML, or the validation result when key checks fail.
    ''' </summary>
    Public Function FnFetchFrmDB(ByVal strXml As String, Optional ByVal AllowOverride As Boolean = False) As String()
        ' This local mode hides the mode field, so fetching never changes the tag that FnSetToDB
        ' later reads.
        Dim strCurAcctID, mode As String
        Try
            colparam = New Collection
            Dim dstbllntrst As New DataTable
            ' Parses into the shared ds field; the key fields read below come from this request.
            objXMLMsg.FuncGetXMLString(strXml, ColnEntVar, ds, strerrmsg, _ScrXmlSchema)
            strCurAcctID = ds.Tables("INT_tBnkGuarntReg").Rows(0).Item("AcctID")
            mode = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evOprtnTag")

            strPKID = ds.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID")

            strScreen = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evScrId")
            strCrtdBy = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evUsrId")
            strCrtdDt = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evLogDt")
            strlang = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evUsrBrwLang")
            strMnuid = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evMnuId")
            StrOprBrID = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evBrId")
            strCrtdDtTm = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evDateTime")
            strDispFields = ds.Tables("INT_tBnkGuarntReg").Rows(0).Item("BrID")

            struniqueid = strMnuid & strCrtdBy & strCrtdDtTm
            struniqueid = Replace(struniqueid, " ", "")
            ds.Tables("TBLCONTROL").Rows(0).Item("OprBrID") = StrOprBrID
            strScrMnVal = ds.Tables("INT_tBnkGuarntReg").Rows(0).Item("BrID") & "|" & ds.Tables("INT_tBnkGuarntReg").Rows(0).Item("PrdID") & "|" & ds.Tables("INT_tBnkGuarntReg").Rows(0).Item("AcctID")
            strbrid = ds.Tables("INT_tBnkGuarntReg").Rows(0).Item("BrID")
            strprdid = ds.Tables("INT_tBnkGuarntReg").Rows(0).Item("PrdID")
            stracctid = ds.Tables("INT_tBnkGuarntReg").Rows(0).Item("AcctID")


            strconn = objBbkConfig.GetCnStr
            tranmode1 = objtxn.FuncCreateConnection(struniqueid, strconn)
            ' The pending-area object is initialised before mode M looks up pending entries.
            objuna.FuncInitComp()


            If (mode = "M") Then
                objBL.ScrXmlSchema = _ScrXmlSchema
                objBL.ScrXmlCaption = _ScrXmlCaption
                ' Key validation runs on the raw request; "0" returns its errors, and the returned
                ' XML is also parsed back into ds.
                StrLclRet = objBL.FnKeyFieldValdtion(struniqueid, strXml)

                If StrLclRet(0) = "0" Then

                    objXMLMsg.FuncGetXMLString(StrLclRet(1), ColnEntVar, ds, strerrmsg)

                    Return StrLclRet
                ElseIf StrLclRet(0) = "-1" Then

                    ' Result "6" adds message P010; "0" reads the main table; any other value
                    ' loads the data of the existing pending entry.
                    StrLRet = objuna.FnFetchFrmUnAuth(struniqueid, strMnuid, strScrMnVal, StrOprBrID)


                    If StrLRet(0) = "6" Then

                        strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P010", "PROCESS", objTDll.FNReadResource("P010"), "")
                        StrLclRet(1) = strerrmsg
                        StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                    Else

                        If StrLRet(0) <> "0" Then

                            dsreturn = objTDll.FnXMLToDS(StrLRet(1))


                            ' Row 0, column 0 of the pending result holds the stored screen XML,
                            ' which is parsed into its own dataset.
                            dss1 = objTDll.FnXMLToDS(dsreturn.Tables(0).Rows(0).Item(0))

                            ' Only the listed columns are copied from the pending data; every
                            ' other column of ds keeps the request's values.
                            ds.Tables(0).Rows(0).Item("BrID") = dss1.Tables(0).Rows(0).Item("BrID")
                            ds.Tables(0).Rows(0).Item("PrdID") = dss1.Tables(0).Rows(0).Item("PrdID")
                            ds.Tables(0).Rows(0).Item("AcctID") = dss1.Tables(0).Rows(0).Item("AcctID")
                            ds.Tables(0).Rows(0).Item("CusID") = dss1.Tables(0).Rows(0).Item("CusID")
                            ds.Tables(0).Rows(0).Item("BnkGuarntName") = dss1.Tables(0).Rows(0).Item("BnkGuarntName")
                            ds.Tables(0).Rows(0).Item("BeneficiaryName") = dss1.Tables(0).Rows(0).Item("BeneficiaryName")
                            ds.Tables(0).Rows(0).Item("AmtofGuarnt") = dss1.Tables(0).Rows(0).Item("AmtofGuarnt")
                            ds.Tables(0).Rows(0).Item("DOIofGuarnt") = dss1.Tables(0).Rows(0).Item("DOIofGuarnt")
                            ds.Tables(0).Rows(0).Item("PeriodofGuarnt") = dss1.Tables(0).Rows(0).Item("PeriodofGuarnt")
                            ds.Tables(0).Rows(0).Item("DueDateOfGuarnt") = dss1.Tables(0).Rows(0).Item("DueDateOfGuarnt")
                            ds.Tables(0).Rows(0).Item("AmtofGuarntFeePaid") = dss1.Tables(0).Rows(0).Item("AmtofGuarntFeePaid")
                            ds.Tables(0).Rows(0).Item("CashMargin") = dss1.Tables(0).Rows(0).Item("CashMargin")
                            ds.Tables(0).Rows(0).Item("CollateralSecurity") = dss1.Tables(0).Rows(0).Item("CollateralSecurity")
                            ds.Tables(0).Rows(0).Item("Documents") = dss1.Tables(0).Rows(0).Item("Documents")
                            ds.Tables(0).Rows(0).Item("ReqReceivedfrmcustDate") = dss1.Tables(0).Rows(0).Item("ReqReceivedfrmcustDate")
                            ds.Tables(0).Rows(0).Item("CollectingbackGuarntdeedDate") = dss1.Tables(0).Rows(0).Item("CollectingbackGuarntdeedDate")
                            ds.Tables(0).Rows(0).Item("issueofletterofGuarntReview") = dss1.Tables(0).Rows(0).Item("issueofletterofGuarntReview")
                            ds.Tables(0).Rows(0).Item("Status") = dss1.Tables(0).Rows(0).Item("Status")
                            ds.Tables(0).Rows(0).Item("Remark") = dss1.Tables(0).Rows(0).Item("Remark")

                            ' Record-status pattern used by every reading branch: entity status
                            ' values are set, then the stored edit status, last modifier and date
                            ' are copied into the entities when the status fetch returns "-1".
                            ' CStr throws if any of those three columns is null.
                            ObjWELNONO.FnReturnRecStatusEnt(struniqueid, strlang, strScreen, strScrMnVal, ColnEntVar, mode, StrOprBrID, "N", "N")

                            StrLclRet = objdal.FnFetchRecStatus(struniqueid, ds.Tables(0).Rows(0).Item("BrID"), ds.Tables(0).Rows(0).Item("PrdID"), ds.Tables(0).Rows(0).Item("AcctID"))
                            If StrLclRet(0) = "-1" Then
                                dsstat = objthedll.FnXMLToDS(StrLclRet(1))
                                objWELNONOGEN.FnChngEntColValues(ColnEntVar, "evRecModifiedStatus", CStr(dsstat.Tables(0).Rows(0).Item("SendToEdit")))
                                objWELNONOGEN.FnChngEntColValues(ColnEntVar, "evModifiedBy", CStr(dsstat.Tables(0).Rows(0).Item("LstModBy")))
                                objWELNONOGEN.FnChngEntColValues(ColnEntVar, "evModifiedDate", CStr(dsstat.Tables(0).Rows(0).Item("LstModDt")))
                            End If
                            ' The draft/primary key from the request is written back so the client
                            ' keeps it in the response.
                            ds.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID") = strPKID

                            StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                        Else
                            ' No pending entry: the record is read from the main table by the
                            ' three key fields.
                            DsSel = objTDll.FnXMLToDS(objdal.FuncINT_sSelBnkGuarntReg(struniqueid, strbrid, strprdid, stracctid))

                            If DsSel.Tables.Count > 0 Then
                                dss = DsSel.Copy
                                ' The read result lacks TBLCONTROLDEF, so a copy from the request
                                ' is added, and the first table and the dataset are renamed to the
                                ' names the response XML uses.
                                dstbllntrst = ds.Tables("TBLCONTROLDEF").Copy
                                dss.Tables.Add(dstbllntrst)
                                dss.Tables(0).TableName = "INT_tBnkGuarntReg"
                                dss.DataSetName = "DETAIL"
                                ObjWELNONO.FnReturnRecStatusEnt(struniqueid, strlang, strScreen, strScrMnVal, ColnEntVar, mode, StrOprBrID, "N", "N")
                                StrLclRet = objdal.FnFetchRecStatus(struniqueid, dss.Tables(0).Rows(0).Item("BrID"), dss.Tables(0).Rows(0).Item("PrdID"), dss.Tables(0).Rows(0).Item("AcctID"))
                                If StrLclRet(0) = "-1" Then
                                    dsstat = objthedll.FnXMLToDS(StrLclRet(1))
                                    objWELNONOGEN.FnChngEntColValues(ColnEntVar, "evRecModifiedStatus", CStr(dsstat.Tables(0).Rows(0).Item("SendToEdit")))
                                    objWELNONOGEN.FnChngEntColValues(ColnEntVar, "evModifiedBy", CStr(dsstat.Tables(0).Rows(0).Item("LstModBy")))
                                    objWELNONOGEN.FnChngEntColValues(ColnEntVar, "evModifiedDate", CStr(dsstat.Tables(0).Rows(0).Item("LstModDt")))
                                End If
                                dss.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID") = strPKID
                                StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dss, strerrmsg)
                                StrLclRet(0) = "-1"
                            Else
                                ' No result tables: the request itself is echoed with "-1".
                                ds.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID") = strPKID
                                StrLclRet(0) = "-1"
                                StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                            End If
                        End If
                    End If
                End If
                Return StrLclRet
            ElseIf mode = "N" Then
                objBL.ScrXmlSchema = _ScrXmlSchema
                objBL.ScrXmlCaption = _ScrXmlCaption
                ' Only the next sequence value is read here; the value is confirmed by
                ' FuncGenCodeChk when NC/GC saves, and that confirmation may replace it.
                stracctid = FuncGenCode(struniqueid, "70")
                ds.Tables("INT_tBnkGuarntReg").Rows(0).Item("AcctID") = stracctid
                ' Validation sees the request XML as received, while the generated id is placed
                ' only in ds.
                StrLclRet = objBL.FnKeyFieldValdtion(struniqueid, strXml)
                If StrLclRet(0) = "0" Then
                    objXMLMsg.FuncGetXMLString(StrLclRet(1), ColnEntVar, ds, strerrmsg)
                    Return StrLclRet
                ElseIf StrLclRet(0) = "-1" Then
                    ' The response carries the generated account id in ds together with the
                    ' original key.
                    ds.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID") = strPKID
                    StrLclRet(0) = "-1"
                    StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                    Return StrLclRet
                Else
                    Return StrLclRet
                End If
            ElseIf mode = "G" Then
                ' StrLclRet(1) holds XML whose row 0, column 0 is the saved draft's screen XML.
                StrLclRet = objdraft.FnGetDraft(struniqueid, strPKID)


                dsdraft = objTDll.FnXMLToDS(StrLclRet(1))
                ' With no draft row no branch returns, so the function's value is Nothing.
                If dsdraft.Tables(0).Rows.Count > 0 Then

                    dsdraft = objTDll.FnXMLToDS(CStr(dsdraft.Tables(0).Rows(0).Item(0)))
                    dsdraft.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID") = strPKID
                    StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsdraft, strerrmsg)
                    Return StrLclRet
                End If
            ElseIf mode = "U" Then
                ' Fetches the pending entry by primary key; row 0, column 0 holds its screen XML,
                ' so an empty result throws below.
                StrLclRet = objuna.FnGETUnAuth(struniqueid, strPKID)

                dss = objTDll.FnXMLToDS(StrLclRet(1))
                dssnew = objTDll.FnXMLToDS(dss.Tables(0).Rows(0).Item(0))
                ' The screen key comes from the request, while the status lookup below uses the
                ' keys of the pending data.
                strScrMnVal = ds.Tables("INT_tBnkGuarntReg").Rows(0).Item("BrID") & "|" & ds.Tables("INT_tBnkGuarntReg").Rows(0).Item("PrdID") & "|" & ds.Tables("INT_tBnkGuarntReg").Rows(0).Item("AcctID")

                ObjWELNONO.FnReturnRecStatusEnt(struniqueid, strlang, strScreen, strScrMnVal, ColnEntVar, mode, StrOprBrID, "N", "N")

                StrLclRet = objdal.FnFetchRecStatus(struniqueid, dssnew.Tables(0).Rows(0).Item("BrID"), dssnew.Tables(0).Rows(0).Item("PrdID"), dssnew.Tables(0).Rows(0).Item("AcctID"))
                If StrLclRet(0) = "-1" Then
                    dsstat = objthedll.FnXMLToDS(StrLclRet(1))
                    objWELNONOGEN.FnChngEntColValues(ColnEntVar, "evRecModifiedStatus", CStr(dsstat.Tables(0).Rows(0).Item("SendToEdit")))
                    objWELNONOGEN.FnChngEntColValues(ColnEntVar, "evModifiedBy", CStr(dsstat.Tables(0).Rows(0).Item("LstModBy")))
                    objWELNONOGEN.FnChngEntColValues(ColnEntVar, "evModifiedDate", CStr(dsstat.Tables(0).Rows(0).Item("LstModDt")))
                End If

                StrLclRet(0) = "-1"
                dssnew.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID") = strPKID
                StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dssnew, strerrmsg)

                Return StrLclRet
            ElseIf mode = "H" Then
                objBL.ScrXmlSchema = _ScrXmlSchema
                ' History is read by the primary key alone; the key fields from the request are
                ' added afterwards.
                DsSel = objTDll.FnXMLToDS(objdal.FuncINT_sSelBnkGuarntReg_H(struniqueid, strPKID))

                If DsSel.Tables.Count > 0 Then
                    dss = DsSel.Copy
                    ' FnAssignToDS adds new columns, so it throws if the history result already
                    ' has BrID, PrdID or AcctID.
                    FnAssignToDS(dss, "BrID", strbrid)
                    FnAssignToDS(dss, "PrdID", strprdid)
                    FnAssignToDS(dss, "AcctID", stracctid)

                    dss.Tables(0).TableName = "INT_tBnkGuarntReg"
                    dss.DataSetName = "DETAIL"


                    ObjWELNONO.FnReturnRecStatusEnt(struniqueid, strlang, strScreen, strScrMnVal, ColnEntVar, mode, StrOprBrID, "N", "N")
                    StrLclRet = objdal.FnFetchRecStatus(struniqueid, dss.Tables(0).Rows(0).Item("BrID"), dss.Tables(0).Rows(0).Item("PrdID"), dss.Tables(0).Rows(0).Item("AcctID"))
                    If StrLclRet(0) = "-1" Then
                        dsstat = objthedll.FnXMLToDS(StrLclRet(1))
                        objWELNONOGEN.FnChngEntColValues(ColnEntVar, "evRecModifiedStatus", CStr(dsstat.Tables(0).Rows(0).Item("SendToEdit")))
                        objWELNONOGEN.FnChngEntColValues(ColnEntVar, "evModifiedBy", CStr(dsstat.Tables(0).Rows(0).Item("LstModBy")))
                        objWELNONOGEN.FnChngEntColValues(ColnEntVar, "evModifiedDate", CStr(dsstat.Tables(0).Rows(0).Item("LstModDt")))
                    End If

                    ' TBLCONTROLDEF is copied from the request so the response carries the control
                    ' definition and the key set below.
                    dstbllntrst = ds.Tables("TBLCONTROLDEF").Copy
                    dss.Tables.Add(dstbllntrst)
                    StrLclRet(0) = "-1"
                    dss.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID") = strPKID
                    StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dss, strerrmsg)
                End If
                Return StrLclRet
            ElseIf mode = "V" Then

                objBL.ScrXmlSchema = _ScrXmlSchema
                objBL.ScrXmlCaption = _ScrXmlCaption
                ' The validation XML is parsed into ds before the code is tested, so ds reflects
                ' it on both paths.
                StrLclRet = objBL.FnKeyFieldValdtion(struniqueid, strXml)
                objXMLMsg.FuncGetXMLString(StrLclRet(1), ColnEntVar, ds, strerrmsg)
                If StrLclRet(0) = "0" Then
                    objXMLMsg.FuncGetXMLString(StrLclRet(1), ColnEntVar, ds, strerrmsg)
                    Return StrLclRet
                ElseIf StrLclRet(0) = "-1" Then
                    ' The view read needs at least one table; row 0 of its first table supplies
                    ' the status keys.
                    DsSel = objTDll.FnXMLToDS(objdal.FuncINT_sSelBnkGuarntRegVW(struniqueid, strbrid, strprdid, stracctid))
                    If DsSel.Tables.Count > 0 Then
                        dss = DsSel.Copy
                        dss.Tables(0).TableName = "INT_tBnkGuarntReg"
                        dss.DataSetName = "DETAIL"
                        strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P001", "PROCESS", objTDll.FNReadResource("P001"), "")
                        ObjWELNONO.FnReturnRecStatusEnt(struniqueid, strlang, strScreen, strScrMnVal, ColnEntVar, mode, StrOprBrID, "N", "N")
                        StrLclRet = objdal.FnFetchRecStatus(struniqueid, dss.Tables(0).Rows(0).Item("BrID"), dss.Tables(0).Rows(0).Item("PrdID"), dss.Tables(0).Rows(0).Item("AcctID"))
                        If StrLclRet(0) = "-1" Then
                            dsstat = objthedll.FnXMLToDS(StrLclRet(1))
                            objWELNONOGEN.FnChngEntColValues(ColnEntVar, "evRecModifiedStatus", CStr(dsstat.Tables(0).Rows(0).Item("SendToEdit")))
                            objWELNONOGEN.FnChngEntColValues(ColnEntVar, "evModifiedBy", CStr(dsstat.Tables(0).Rows(0).Item("LstModBy")))
                            objWELNONOGEN.FnChngEntColValues(ColnEntVar, "evModifiedDate", CStr(dsstat.Tables(0).Rows(0).Item("LstModDt")))
                        End If
                        dstbllntrst = ds.Tables("TBLCONTROLDEF").Copy
                        dss.Tables.Add(dstbllntrst)
                        StrLclRet(0) = "-1"
                        dss.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID") = strPKID

                        StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dss, strerrmsg)
                    Else
                        ' No tables from the view: "0" with message P019, and the request is
                        ' echoed.
                        StrLclRet(0) = "0"
                        ds.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID") = strPKID
                        strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P019", "PROCESS", objTDll.FNReadResource("P019", strlang), "")
                        StrLclRet(1) = strerrmsg
                        StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                    End If
                    Return StrLclRet
                End If
            End If
        Catch Excep As Exception
            Throw
        Finally
            ' Only the connection is closed here; no reading branch opens a transaction.
            objtxn.FuncCloseConnection(struniqueid)

        End Try
    End Function

    ''' <summary>
    ''' Deletes a record in mode D. StrRet(0) is "-1" on success and "0" when the delete is refused
    ''' or fails; StrRet(1) carries the messages.
    ''' </summary>
    Public Function FnDeleteFrmDB(ByVal XMLStr As String, Optional ByVal AllowOverride As Boolean = False) As String()
        Try

            ' Parses into the ds field, which provides the keys and the screen key used by the
            ' delete calls below.
            objXMLMsg.FuncGetXMLString(XMLStr, ColnEntVar, ds, strerrmsg, _ScrXmlSchema)

            strScreen = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evScrId")
            strCrtdBy = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evUsrId")
            strCrtdDt = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evLogDt")
            strMnuid = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evMnuId")
            strPKID = ds.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID")

            strlang = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evUsrBrwLang")
            mode = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evOprtnTag")
            StrOprBrID = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evBrId")
            StringXml = objthedll.FnDSToXML(ds)
            strCrtdDtTm = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evDateTime")
            strDispFields = ds.Tables("INT_tBnkGuarntReg").Rows(0).Item("BrID")
            struniqueid = strMnuid & strCrtdBy & strCrtdDtTm
            struniqueid = Replace(struniqueid, " ", "")
            ds.Tables("TBLCONTROL").Rows(0).Item("OprBrID") = StrOprBrID
            strbrid = ds.Tables("INT_tBnkGuarntReg").Rows(0).Item("BrID")
            strprdid = ds.Tables("INT_tBnkGuarntReg").Rows(0).Item("PrdID")
            stracctid = ds.Tables("INT_tBnkGuarntReg").Rows(0).Item("AcctID")
            strScrMnVal = ds.Tables("INT_tBnkGuarntReg").Rows(0).Item("BrID") & "|" & ds.Tables("INT_tBnkGuarntReg").Rows(0).Item("PrdID") & "|" & ds.Tables("INT_tBnkGuarntReg").Rows(0).Item("AcctID")
            passval = objTDll.FnDSToXML(ds)
            strconn = objBbkConfig.GetCnStr
            ' The returned code starts as "-1" and becomes "0" only when the rollback branch below
            ' runs.
            StrRet(0) = "-1"

            tranmode1 = objtxn.FuncCreateConnection(struniqueid, strconn)
            tranmode2 = objtxn.FuncBeginTransaction(struniqueid)
            ' TxnFlag stays True until a commit or rollback clears it; for any mode other than D,
            ' or on an exception, Finally rolls the transaction back.
            TxnFlag = True

            Dim objDataSet As DataSet
            objDataSet = New DataSet()
            objDataSet = objthedll.FnXMLToDS(passval)
            strXML = objthedll.FnDSToXML(objDataSet)

            Select Case mode
                Case "D"
                    objBL.ScrXmlSchema = _ScrXmlSchema
                    objBL.ScrXmlCaption = _ScrXmlCaption
                    ' "-1" allows deletion straight away; any other answer falls back to
                    ' FnBnkGuarntRegChk, whose single result becomes StrLclRet(0).
                    StrLclRet = objBL.FnChkDelBnkGuarntReg(struniqueid, XMLStr)


                    If StrLclRet(0) = "-1" Then

                        ' Pending entries for the screen key are removed before the main record,
                        ' so both are deleted in one transaction.
                        StrLclRet = objuna.FnDelUnAuthRecs(struniqueid, strMnuid, strScrMnVal, strlang)


                        If StrLclRet(0) = "-1" Then
                            StrLclRet = objdal.FuncINT_sDelBnkGuarntReg(struniqueid, XMLStr, strbrid, strprdid, stracctid)


                            If StrLclRet(0) = "-1" Then
                                strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P002", "PROCESS", objthedll.FNReadResource("P002", strlang), "")
                                StrLclRet(1) = strerrmsg

                            Else
                                ' The data layer's text becomes the message, and the code is
                                ' forced to "0" so that the rollback below runs.
                                strerrmsg = StrLclRet(1)
                                StrLclRet(0) = "0"


                            End If
                        End If
                    Else

                        StrLclRet(0) = objdal.FnBnkGuarntRegChk(struniqueid, strbrid, strprdid, stracctid)

                        If StrLclRet(0) = "-1" Then

                            StrLclRet = objuna.FnDelUnAuthRecs(struniqueid, strMnuid, strScrMnVal, strlang)


                            If StrLclRet(0) = "-1" Then
                                StrLclRet = objdal.FuncINT_sDelBnkGuarntReg(struniqueid, XMLStr, strbrid, strprdid, stracctid)

                                If StrLclRet(0) = "-1" Then
                                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P002", "PROCESS", objthedll.FNReadResource("P002", strlang), "")
                                    StrLclRet(1) = strerrmsg

                                Else
                                    strerrmsg = StrLclRet(1)
                                    StrLclRet(0) = "0"

                                End If

                            End If

                        End If
                    End If
                    ' Deletion counts as successful only if every step returned "-1"; anything
                    ' else rolls back and makes the returned code "0".
                    If StrLclRet(0) = "-1" Then
                        objDATxn.FuncCommitTransaction(struniqueid)
                        TxnFlag = False
                    Else
                        objDATxn.FuncRollbackTransaction(struniqueid)
                        TxnFlag = False
                        StrRet(0) = "0"
                    End If
            End Select
            ' The response XML is always built from ds with the accumulated messages and is
            ' returned in StrRet(1); StrLclRet(0) itself is not returned.
            StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)

            StrRet(1) = StrLclRet(1)
            Return StrRet
        Catch Excep As Exception
            Throw
        Finally
            If TxnFlag = True Then
                objDATxn.FuncRollbackTransaction(struniqueid)
            End If
            objDATxn.FuncCloseConnection(struniqueid)
        End Try
    End Function

    ''' <summary>
    ''' Returns list-item data as XML for the given purpose. The request only supplies the entities
    ''' that make up the unique key.
    ''' </summary>
    Public Function FnRtnListItem(ByVal strPurpose As String, ByVal strxml As String, Optional ByVal AllowOverride As Boolean = False) As String
        Dim ds As DataSet
        ds = New DataSet
        objXMLMsg.FuncGetXMLString(strxml, ColnEntVar, ds, strerrmsg, _ScrXmlSchema)
        Try
            strScreen = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evScrId")
            strCrtdBy = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evUsrId")
            strCrtdDt = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evLogDt")
            strMnuid = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evMnuId")
            strlang = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evUsrBrwLang")
            mode = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evOprtnTag")
            StringXml = objthedll.FnDSToXML(ds)
            strCrtdDtTm = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evDateTime")

            struniqueid = strMnuid & strCrtdBy & strCrtdDtTm
            struniqueid = Replace(struniqueid, " ", "")
            ' Only the key and the purpose are passed; the two remaining arguments are Nothing.
            ds = ObjWELNONO.FnRtnListItem(struniqueid, strPurpose, Nothing, Nothing)
            Return objthedll.FnDSToXML(ds)
        Catch ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Sets the task-name entity by the IsParent flag of the first row and echoes the screen. With
    ''' no declared return type the result is an Object, here the StrRet field with "-1".
    ''' </summary>
    Public Function FnCallFrmUIEvent(ByVal xmlstr As String, ByVal ctrlname As String, ByVal Eventname As String, Optional ByVal AllowOverride As Boolean = False)
        objXMLMsg.FuncGetXMLString(xmlstr, ColnEntVar, ds, strerrmsg, _ScrXmlSchema)

        ' IsParent must be present in row 0 of the first table; with Option Strict Off the value
        ' is converted for the comparison with True.
        If ds.Tables(0).Rows(0).Item("IsParent") = True Then
            objWELNONOGEN.FnChngEntColValues(ColnEntVar, "evTASKNAME", "TopLevel D")
        Else
            objWELNONOGEN.FnChngEntColValues(ColnEntVar, "evTASKNAME", "TopLevelEn")
        End If

        StrRet(0) = "-1"
        StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
        Return StrRet
    End Function

    ''' <summary>
    ''' Caption XML given to the validation object and used to read field captions for messages.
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
    ''' Schema XML used whenever request XML is parsed and handed to the validation and data
    ''' objects.
    ''' </summary>
    Public Property ScrXmlSchema() As String
        Get
            Return _ScrXmlSchema
        End Get
        Set(ByVal Value As String)

            _ScrXmlSchema = Value

        End Set
    End Property

    Public Property ParentScrId() As String
        Get
            Return _ParentScrId
        End Get
        Set(ByVal Value As String)
            _ParentScrId = Value
        End Set
    End Property

    ''' <summary>
    ''' When non-empty, NC/GC and MC saves record the parent's pending entry before this screen's
    ''' own.
    ''' </summary>
    Public Property ParentMnuId() As String
        Get
            Return _ParentMnuId
        End Get
        Set(ByVal Value As String)
            _ParentMnuId = Value
        End Set
    End Property

    ''' <summary>
    ''' Screen XML stored with the parent's pending entry.
    ''' </summary>
    Public Property ParentXML() As String
        Get
            Return _ParentXML
        End Get
        Set(ByVal Value As String)
            _ParentXML = Value
        End Set
    End Property

    ''' <summary>
    ''' Gets the next sequence value for the purpose, passes that same value to SetNextValue, and
    ''' returns the Value the set call reports. With no table or row from GetNextValue, no Return
    ''' runs and the result is Nothing.
    ''' </summary>
    Public Function FuncGenAcctID(ByVal strunqid As String, ByVal strPurpose As String) As String
        Dim dsNext, dsSet As DataSet
        Dim AcctID, nextval As String

        Try
            dsNext = New DataSet
            dsSet = New DataSet

            With objSeqGen
                dsNext = objthedll.FnXMLToDS(.GetNextValue(strunqid, strPurpose))

                If dsNext.Tables.Count > 0 Then
                    If dsNext.Tables(0).Rows.Count > 0 Then
                        nextval = dsNext.Tables(0).Rows(0).Item("Value")
                        ' The returned id comes from the set result, not from the value read, so
                        ' the generator's answer wins.
                        dsSet = objthedll.FnXMLToDS(.SetNextValue(strunqid, nextval, strPurpose))
                        AcctID = dsSet.Tables(0).Rows(0).Item("Value")
                        Return AcctID
                    End If
                End If
            End With
        Catch ex As Exception
            Throw
        Finally

        End Try

    End Function

    ''' <summary>
    ''' Returns the next sequence value for the purpose and optional branch without calling
    ''' SetNextValue. An empty result yields Nothing.
    ''' </summary>
    Private Function FuncGenCode(ByVal strunqid As String, ByVal strPurpose As String, Optional ByVal strBrID As String = "") As Object
        Dim dsNext, dsSet As DataSet
        Dim AcctID, nextval As String

        Try
            dsNext = New DataSet
            dsSet = New DataSet

            With objSeqGen
                dsNext = objthedll.FnXMLToDS(.GetNextValue(strunqid, strPurpose, strBrID))

                If dsNext.Tables.Count > 0 Then
                    If dsNext.Tables(0).Rows.Count > 0 Then
                        nextval = dsNext.Tables(0).Rows(0).Item("Value")
                        AcctID = nextval
                        Return AcctID
                    End If
                End If
            End With
        Catch
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Offers the current value to SetNextValue and keeps it unless the result says it changed. For
    ''' example, current "700012" with Changed "0" returns "700012"; Changed "1" with Value "700013"
    ''' returns "700013".
    ''' </summary>
    Private Function FuncGenCodeChk(ByVal strUniqueID As String, ByVal strCurVal As String, ByVal strPurpose As String, Optional ByVal strBrID As String = "") As Object
        Try
            Dim dsNext As DataSet = New DataSet
            Dim dsSet As DataSet
            Dim AcctID As String
            dsSet = New DataSet

            With objSeqGen
                dsSet = objthedll.FnXMLToDS(.SetNextValue(strUniqueID, strCurVal, strPurpose, "", strBrID))
                ' Row 0 of the first table must exist; any Changed value other than "0" takes the
                ' generator's Value.
                If dsSet.Tables(0).Rows(0).Item("Changed") <> "0" Then
                    AcctID = dsSet.Tables(0).Rows(0).Item("Value")
                Else
                    AcctID = strCurVal
                End If
                Return AcctID
            End With
        Catch
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Adds a string column named ItmName to the first table and sets it on row 0 only; other rows
    ''' get DBNull. DataColumnCollection.Add throws DuplicateNameException when the column exists,
    ''' so each name can be assigned once per dataset, and a Nothing value throws at ToString.
    ''' </summary>
    Private Function FnAssignToDS(ByRef DSet As DataSet, ByVal ItmName As String, ByVal ItmVal As String)
        Try
            DSet.Tables(0).Columns.Add(ItmName, Type.GetType("System.String"))
            DSet.Tables(0).Rows(0).Item(ItmName) = ItmVal.ToString
        Catch Excep As Exception
            Throw
        End Try
    End Function
End Class
End Namespace
