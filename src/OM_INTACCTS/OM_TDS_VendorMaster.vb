' Serves a vendor master screen on the server side. Screen state arrives as XML and is split into
' a DataSet and an entity collection. The requested database work runs, and a string array comes
' back holding a status in element 0 ("-1" for success, "0" for failure) and a reply XML in
' element 1. The save, fetch, delete and list methods build a transaction key from menu id, user
' id and the event timestamp with spaces removed, and open a connection under that key on the
' shared objtxn. Their Finally blocks close that connection. Working values are instance fields
' that every call overwrites, so calls made on one instance share that state.
Imports System.Xml
Imports TTDataAccess.FRW
Imports WELNONOFRW.FRW
Imports WELNONO.DAL_WELNONO
Imports WELNONOFRW.FRW.TTSeqCreator
Imports WELNONO.BL_INTACCTS
Imports WELNONO.DAL_INTACCTS
Imports WELNONO.WELNONOGEN
Namespace OM_INTACCTS
Public Class OM_TDS_VendorMaster
    ''' <summary>
    ''' Supplies the connection string (GetCnStr) for every connection this class opens.
    ''' </summary>
    Dim objBbkConfig As New CBS_Config.CBS_Config
    Dim objBL As New BL_TDS_VendorMaster
    Dim objdal As New DAL_TDS_VendorMaster
    Dim ObjWELNONO As New DAL_WELNONO.clsWELNONO
    Dim objTDll As New TTDeveloper.StrManip
    Dim objWELNONOGEN As New WELNONOGEN.clsWELNONOGEN
    Dim objXMLMsg As New TTXMLMessage.clsXMLMessage
    Dim objSys As New TTDeveloper.StrManip
    Dim objdraft As New TTDraft.DAL_Draft
    Dim objuna As New TTUnAuthorized.TTUnAuthorized
    ''' <summary>
    ''' Holds connections and transactions by key. Each call passes the same struniqueid, so every
    ''' create, begin, commit, rollback and close must use the key built in the current call.
    ''' </summary>
    Dim objtxn As New TTDataAccess.FRW.TTDataAccess.DAComCon
    ''' <summary>
    ''' Sequence store used by FnSeqNoGen. Sequences are addressed by key and purpose.
    ''' </summary>
    Dim objseq As New TTSeqCreator.DAComCon_SeqCreator
    Dim strretval, mode, Returnval As String
    Dim strFetch As String
    Dim strerrmsg As String
    Dim _ScrXmlSchema As String
    Dim _ScrXmlCaption As String
    Dim strconn As String
    Dim strtxnflag As String
    Dim StringXml As String
    Dim strScrChangXML As String
    ''' <summary>
    ''' Result arrays declared with upper bound 2. Element 0 carries the status and element 1 the
    ''' reply. StrLclRet is usually replaced by the array a data call returns, so its contents
    ''' depend on the last call made.
    ''' </summary>
    Dim StrRet(2), passval, strScreen, StrLclRet(2), StrLRet(2) As String
    Dim strCrtdBy As String
    Dim strCrtdDt As String
    Dim struniqueid As String
    Dim strMnuid As String
    Dim strScrID As String
    Dim strXML As String
    Dim strScrMnVal, strScrMnVal1 As String
    Dim strmode As String
    Dim strscreenxml As String
    Dim strMsgID As String
    Dim strPKID As String
    Dim strDispFields As String
    Dim strlang As String
    Dim strapprove As String
    Dim StrOprBrID As String
    Dim strCrtdDtTime As String
    Dim IT As Integer
    ''' <summary>
    ''' TxnFlag is True while FnDeleteFrmDB has a transaction open and not yet ended. Finally reads
    ''' it to decide whether to roll back.
    ''' </summary>
    Dim EFlag As Boolean, TxnFlag As Boolean = False
    Dim tranmode1, tranmode2 As Boolean
    Dim StrCommitFld As String
    Dim stradd, strCrtdDtTm As String
    'Variables declared for InitPage and FetchFromDB
    Dim dsby, ds1, DsObj, dssupd, dsdraft, dss, dssnew As New DataSet
    Dim ds As New DataSet
    Dim dsreturn As DataSet, Dsparam As New DataSet
    Dim DsSel As New DataSet
    Dim dshdr As New DataSet
    Dim Dset As New DataSet
    Dim colparam As Collection
    Dim strTblName As String
    Dim strOPRTN As String
    ''' <summary>
    ''' Entity collection filled by FuncGetXMLString. Event values such as evMnuId, evUsrId and
    ''' evOprtnTag are read from it by name and written back into every reply.
    ''' </summary>
    Dim ColnEntVar() As Collection
    ''' <summary>
    ''' A non-empty parent menu id changes how NC/GC and MC saves use the unauthorised queue. It is
    ''' set through the ParentMnuId property.
    ''' </summary>
    Dim _ParentMnuId As String
    Dim _ParentScrId As String
    Dim _ParentXML As String
    ''' <summary>
    ''' Builds the first reply for a new screen. The branch id from the request header is written
    ''' into OprBrID and BrID, and the branch name into DBrID. No connection is opened. The result
    ''' always has status "-1".
    ''' </summary>
    Public Function FnInitPage(ByVal strXml As String, Optional ByVal AllowOverride As Boolean = False) As String()
        Try

            Dim ds As New DataSet
            Dim strvals(2) As String
            ds.DataSetName = "DETAIL"
            ' The first parse fills ColnEntVar and ds using the screen schema. The second parse
            ' fills dshdr, which supplies evBrId and evBrName.
            objXMLMsg.FuncGetXMLString(strXml, ColnEntVar, ds, strerrmsg, _ScrXmlSchema)
            objXMLMsg.FuncGetXMLString(strXml, dshdr, ds, strerrmsg)
            ' Requires TBLCONTROL to have at least one row and dshdr to have a first table with a
            ' row. Otherwise Rows(0) throws and the exception is rethrown.
            ds.Tables("TBLCONTROL").Rows(0).Item("OprBrID") = dshdr.Tables(0).Rows(0).Item("evBrId")
            ds.Tables("TBLCONTROL").Rows(0).Item("BrID") = dshdr.Tables(0).Rows(0).Item("evBrId")
            ds.Tables("TBLCONTROL").Rows(0).Item("DBrID") = dshdr.Tables(0).Rows(0).Item("evBrName")

            strvals(0) = "-1"
            strvals(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
            Return strvals
        Catch ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Handles the save modes carried in evOprtnTag: NC, GC, MC, NF, GF, R and A. Each branch commits
    ''' only when no step reported "0". Any exception rolls back, and the connection is always
    ''' closed in Finally.
    ''' </summary>
    Public Function FnSetToDB(ByVal strXml As String, ByVal allowoverride As String) As String()
        Try
            ' EFlag is a field, so it is cleared here to stop an earlier call's failure from
            ' forcing a rollback.
            EFlag = False
            'Populating XML from Entity collection for transaction tables start here
            objXMLMsg.FuncGetXMLString(strXml, ColnEntVar, ds, strerrmsg, _ScrXmlSchema)

            strScreen = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evScrId")
            strMnuid = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evMnuId")
            strCrtdBy = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evUsrId")
            strCrtdDt = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evLogDt")
            ' HDU_PK_ID names the stored record (draft or queue entry) that the GC, GF and A modes
            ' act on.
            strPKID = CStr(ds.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID"))
            mode = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evOprtnTag")
            strlang = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evUsrBrwLang")
            StrOprBrID = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evBrId")
            strCrtdDtTm = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evDateTime")
            ' Display string stored with queue and draft entries. For example, BrID "01", VendorID
            ' "V100" and name "X" give "01|V100|X".
            strDispFields = ds.Tables("TBLCONTROL").Rows(0).Item("BrID") + "|" + ds.Tables("TBLCONTROL").Rows(0).Item("VendorID") + "|" + ds.Tables("TBLCONTROL").Rows(0).Item("VendorName")
            ' The key joins menu, user and timestamp, then removes spaces. For example, "M1", "U1"
            ' and "T 1" give "M1U1T1".
            struniqueid = strMnuid & strCrtdBy & strCrtdDtTm
            struniqueid = Replace(struniqueid, " ", "")
            ds.Tables("TBLCONTROL").Rows(0).Item("OprBrID") = StrOprBrID
            Dim strManOrLowPriority As String
            ' Carries the VendorID. It is passed as the vendor key to the duplicate check, the
            ' master insert and the approval call.
            strManOrLowPriority = ds.Tables("TBLCONTROL").Rows(0).Item("VendorID")
            ' Queue and draft key "BrID|VendorID", for example "01|V100". Reject, fetch and update
            ' all look entries up by this value.
            strScrMnVal = ds.Tables("TBLCONTROL").Rows(0).Item("BrID") + "|" + ds.Tables("TBLCONTROL").Rows(0).Item("VendorID")
            passval = objTDll.FnDSToXML(ds)
            strconn = objBbkConfig.GetCnStr
            tranmode1 = objtxn.FuncCreateConnection(struniqueid, strconn)
            ' Re-serialised after OprBrID was overwritten above, so the XML stored in the queue
            ' and master carries the operating branch.
            strXml = objTDll.FnDSToXML(ds)
            ' In NC mode, and in GC mode from a draft, a new vendor is checked for duplicates,
            ' queued for authorisation and written to the master table.
            If mode = "NC" Or mode = "GC" Then
                objBL.ScrXmlSchema = _ScrXmlSchema
                objBL.ScrXmlCaption = _ScrXmlCaption
                ' A "-1" status means the check ran. Its XML holds "Y" in the first cell of the
                ' first row when the vendor already exists for this branch.
                StrLclRet = objdal.FnChkAcctMst(struniqueid, StrOprBrID, strManOrLowPriority, strCrtdBy)
                If StrLclRet(0) = "-1" Then
                    Dim dsnc As DataSet
                    dsnc = New DataSet
                    dsnc = objTDll.FnXMLToDS(StrLclRet(1))
                    ' A duplicate ends the save with status "0" and the P020 text, before any
                    ' commit or rollback.
                    If dsnc.Tables(0).Rows(0).Item(0) = "Y" Then
                        strerrmsg = "<ERRMSG><Process><ID>P020</ID><CTRLID /><MSGVALUE>Already Exists </MSGVALUE></Process></ERRMSG>"
                        StrLclRet(0) = "0"
                        StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                        Return StrLclRet
                    End If
                    ' With a parent menu set, nothing is queued or inserted here. The parent's
                    ' queue entry is only read, and that result becomes StrLclRet.
                    If Not _ParentMnuId = "" Then
                        StrLclRet = objuna.FnFetchFrmUnAuth(struniqueid, _ParentMnuId, strScrMnVal, StrOprBrID)
                    Else
                        ' The queue entry is written first, and the master row only when that
                        ' insert returns "-1". A master failure sets EFlag, which selects the
                        ' rollback below.
                        StrLclRet = objuna.FnInsertUnAuth(struniqueid, strMnuid, strScrMnVal, StrOprBrID, strDispFields, strCrtdBy, strCrtdDt, strXml)
                        If StrLclRet(0) = "-1" Then
                            StrLclRet = objdal.FnInsAcctMst(struniqueid, StrOprBrID, strManOrLowPriority, strXml, strCrtdBy)
                            If StrLclRet(0) = "-1" Then
                                strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P006", "PROCESS", objTDll.FNReadResource("P006", "en-US", "MSG"), "")
                            Else
                                EFlag = True
                                strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "E001", "ERROR", objTDll.FNReadResource("E001", "en-US", "MSG"), "")
                            End If
                            StrLclRet(1) = strerrmsg
                            StrRet(0) = "-1"
                        End If
                    End If
                    ' A GC save also removes the draft it was opened from, found by HDU_PK_ID. A
                    ' "0" from the delete sets EFlag.
                    If mode = "GC" Then
                        StrRet = objdraft.FnDeleteDraft(struniqueid, strPKID)
                        If StrRet(0) = "0" Then
                            EFlag = True
                        End If
                        '*** Code for Draft deletion ends here.
                    End If

                    If EFlag = True Then
                        objtxn.FuncRollbackTransaction(struniqueid)
                    Else
                        objtxn.FuncCommitTransaction(struniqueid)
                    End If
                    StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                    ' The final status follows EFlag alone: "0" after any failed step, otherwise
                    ' "-1".
                    StrLclRet(0) = If(EFlag, "0", "-1")
                    Return StrLclRet
                End If
            ElseIf mode = "MC" Then
                objdal.ScrXmlSchema = _ScrXmlSchema
                strtxnflag = "Y"
                ' When FnChkApprv answers "0", the change goes straight through
                ' FuncBRS_sUpdInstrType. Any other answer routes it through the unauthorised
                ' queue.
                StrLclRet = objuna.FnChkApprv(struniqueid, strMnuid)
                tranmode2 = objtxn.FuncBeginTransaction(struniqueid, TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.Serializable)
                If StrLclRet(0) = "0" Then
                    ' dsby is a copy, so adding the LSTMODDT and LSTMODBY columns leaves ds and
                    ' the returned reply unchanged.
                    dsby = ds.Copy
                    FnAssignToDS(dsby, "LSTMODDT", strCrtdDt)
                    FnAssignToDS(dsby, "LSTMODBY", strCrtdBy)
                    StrLclRet = objdal.FuncBRS_sUpdInstrType(struniqueid, strXml, allowoverride)
                    If StrLclRet(0) = "0" Then
                        EFlag = True
                    End If
                Else
                    strscreenxml = objTDll.FnDSToXML(ds)
                    StrRet = objuna.FnFetchFrmUnAuth(struniqueid, strMnuid, strScrMnVal, StrOprBrID)

                    ' "0" means no pending entry exists for this branch and vendor, so a new one
                    ' is inserted. Otherwise the existing pending entry is overwritten. The vendor
                    ' itself changes only when the entry is approved.
                    If StrRet(0) = "0" Then
                        dsby = ds.Copy
                        FnAssignToDS(dsby, "LSTMODDT", strCrtdDt)
                        FnAssignToDS(dsby, "LSTMODBY", strCrtdBy)
                        ' With a parent menu, the parent's XML is queued first when the parent has
                        ' no pending entry, and this screen's entry only after that insert
                        ' succeeds. When the parent entry already exists, only this screen is
                        ' queued.
                        If Not _ParentMnuId = "" Then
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
                        StrLclRet = objuna.FnUpdateUnAuth(struniqueid, strMnuid, strScrMnVal, StrOprBrID, strDispFields, strscreenxml, strCrtdBy, strCrtdDt)
                        If StrLclRet(0) = "0" Then
                            EFlag = True
                        End If
                    End If
                End If

                ' The message depends only on the last StrLclRet: P001 for "-1", otherwise E001.
                ' Commit or rollback is decided separately from EFlag.
                If StrLclRet(0) = "-1" Then
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P001", "PROCESS", objTDll.FNReadResource("P001", "en-US", "MSG"), "")
                    StrLclRet(1) = strerrmsg
                    StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                    StrLclRet(0) = "-1"
                Else
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "E001", "ERROR", objTDll.FNReadResource("E001", "en-US", "MSG"), "")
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
                ' Saves the whole screen as a new draft under the branch|vendor key, inside a
                ' serializable transaction. The vendor tables are not touched.
                strscreenxml = objTDll.FnDSToXML(ds)
                tranmode2 = objtxn.FuncBeginTransaction(struniqueid, TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.Serializable)
                StrLclRet = objdraft.FnInsertDraft(struniqueid, strMnuid, strScrMnVal, StrOprBrID, strDispFields, strscreenxml, strCrtdBy, strCrtdDt)
                ' Success returns P005 with status "-1". Any other answer returns E001 and leaves
                ' the draft call's status in element 0.
                If StrLclRet(0) = "-1" Then
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P005", "PROCESS", objTDll.FNReadResource("P005", strlang, "MSG"), "")
                    StrLclRet(1) = strerrmsg
                    StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                    StrLclRet(0) = "-1"
                    If StrLclRet(0) = "0" Then
                        EFlag = True
                    End If
                Else
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "E001", "ERROR", objTDll.FNReadResource("E001", strlang, "MSG"), "")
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
                ' Overwrites the existing draft named by HDU_PK_ID with the current screen XML and
                ' display fields.
                strscreenxml = objTDll.FnDSToXML(ds)
                tranmode2 = objtxn.FuncBeginTransaction(struniqueid, TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.Serializable)
                StrLclRet = objdraft.FnUpdateDraft(struniqueid, strPKID, strDispFields, strscreenxml, strCrtdBy, strCrtdDt)
                ' A "0" from the draft update sets EFlag here, so the rollback below undoes it.
                If StrLclRet(0) = "0" Then
                    EFlag = True
                End If
                If StrLclRet(0) = "-1" Then
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P005", "PROCESS", objTDll.FNReadResource("P005", strlang, "MSG"), "")
                    StrLclRet(1) = strerrmsg
                    StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                    StrLclRet(0) = "-1"
                    If StrLclRet(0) = "0" Then
                        EFlag = True
                    End If
                Else
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "E001", "ERROR", objTDll.FNReadResource("E001", strlang, "MSG"), "")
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

            ElseIf mode = "R" Then
                ' Rejects the queued entry for this branch|vendor key. Success commits and reports
                ' P004, and failure rolls back with E001.
                strtxnflag = "Y"
                tranmode2 = objtxn.FuncBeginTransaction(struniqueid, TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.Serializable)
                StrLclRet = objuna.FnReject(struniqueid, strMnuid, strScrMnVal, StrOprBrID)
                If StrLclRet(0) = "-1" Then
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P004", "PROCESS", objTDll.FNReadResource("P004", "en-US", "MSG"), "")
                    StrLclRet(1) = strerrmsg
                    StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                Else
                    EFlag = True
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "E001", "ERROR", objTDll.FNReadResource("E001", "en-US", "MSG"), "")
                    StrLclRet(1) = strerrmsg
                    StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                End If

                If EFlag = True Then
                    objtxn.FuncRollbackTransaction(struniqueid)
                Else
                    objtxn.FuncCommitTransaction(struniqueid)
                    ' Status is forced to "-1" after a commit, whatever the reject call put in
                    ' element 0.
                    StrLclRet(0) = "-1"
                End If
                Return StrLclRet
            ElseIf mode = "A" Then
                Dim StringXml As String
                ' Re-read because approval removes the queue record named by this PK id.
                strPKID = CStr(ds.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID"))
                StringXml = objTDll.FnDSToXML(ds)
                StrLclRet = objdal.FnAppIntAcctMst(struniqueid, StrOprBrID, strManOrLowPriority, strCrtdBy)   ' Add newly developed method in PE Lib
                ' On success, the queue record is deleted by PK id and status "-1" is returned
                ' with P003. Otherwise, P007 is reported with the approve call's array.
                If (StrLclRet(0) = "-1") Then
                    objdal.FnDelAuthRec(struniqueid, strPKID)
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P003", "PROCESS", objTDll.FNReadResource("P003", "en-US", "MSG"), "")
                    StrRet(0) = "-1"
                    StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                    Return StrRet
                Else
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P007", "PROCESS", objTDll.FNReadResource("P007", "en-US", "MSG"), "")
                    objtxn.FuncCommitTransaction(struniqueid)
                    StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                    Return StrLclRet
                End If
            End If
        Catch Ex As Exception
            objtxn.FuncRollbackTransaction(struniqueid)
            Throw
        Finally
            objtxn.FuncCloseConnection(struniqueid)
        End Try
    End Function
    ''' <summary>
    ''' Returns the next value of the sequence stored under strUnqID and Purpose, read from the
    ''' "Value" column of the first row of the reply XML.
    ''' </summary>
    Public Function FnSeqNoGen(ByVal strUnqID As String, ByVal Purpose As String, ByVal strlocation As String, Optional ByVal strPrefx As String = "", Optional ByVal strSuffx As String = "") As String
        Try
            Dim StrValue As String
            With objseq
                Dim strRetVal As String
                Dim strreturn As String
                strRetVal = .GetCurrentValue(strUnqID, Purpose, "")
                ' An empty current value means the sequence does not exist yet. It is created with
                ' fixed properties, and its first value is taken with the given prefix and suffix.
                If strRetVal = "" Then
                    .InitializeSeqProperties(strUnqID, Purpose, 1, 1, "", "", 1, "", "", "", "", 0)
                    strreturn = .GetNextValue(strUnqID, Purpose, strPrefx, strSuffx, "")
                    StrValue = objTDll.FnXMLToDS(strreturn).Tables(0).Rows(0).Item("Value")
                    Return StrValue
                Else
                    ' An existing sequence advances using strlocation. The prefix and suffix
                    ' arguments are not passed on this path.
                    strreturn = .GetNextValue(strUnqID, Purpose, strlocation)
                    StrValue = objTDll.FnXMLToDS(strreturn).Tables(0).Rows(0).Item("Value")
                    Return StrValue
                End If
            End With
        Catch ex As Exception
            Throw
        End Try

    End Function
    ''' <summary>
    ''' Loads data for the screen according to evOprtnTag: M, N, G, U, H or V. Any other tag returns
    ''' status "0" with P019. All reads share one connection keyed by struniqueid, closed in
    ''' Finally.
    ''' </summary>
    Public Function FnFetchFrmDB(ByVal strXml As String, Optional ByVal AllowOverride As Boolean = False) As String()
        Try

            colparam = New Collection
            Dim dtsho As New DataTable
            objXMLMsg.FuncGetXMLString(strXml, ColnEntVar, ds, strerrmsg, _ScrXmlSchema)
            Dim strOperation As String
            strOperation = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evOprtnTag")
            strPKID = CStr(ds.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID"))

            strScreen = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evScrId")
            strMnuid = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evMnuId")
            strCrtdBy = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evUsrId")
            strCrtdDt = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evLogDt")
            strlang = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evUsrBrwLang")
            strOperation = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evOprtnTag")
            StrOprBrID = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evBrId")
            strCrtdDtTm = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evDateTime")
            struniqueid = strMnuid & strCrtdBy & strCrtdDtTm
            struniqueid = Replace(struniqueid, " ", "")
            ds.Tables("TBLCONTROL").Rows(0).Item("OprBrID") = StrOprBrID
            strScrMnVal = ds.Tables("TBLCONTROL").Rows(0).Item("BrID") + "|" + ds.Tables("TBLCONTROL").Rows(0).Item("VendorID")
            strconn = objBbkConfig.GetCnStr
            tranmode1 = objtxn.FuncCreateConnection(struniqueid, strconn)
            ' The unauthorised-queue component is initialised before any of its lookups below.
            objuna.FuncInitComp()
            If strOperation = "M" Then
                objBL.ScrXmlSchema = _ScrXmlSchema
                objBL.ScrXmlCaption = _ScrXmlCaption
                ' "0" means no pending entry exists for this branch|vendor key. The screen is then
                ' refused with the P020 text and status "0".
                StrLRet = objuna.FnFetchFrmUnAuth(struniqueid, strMnuid, strScrMnVal, StrOprBrID)
                If StrLRet(0) = "0" Then
                    strerrmsg = "<ERRMSG><Process><ID>P020</ID><CTRLID /><MSGVALUE>Approved Acct Cannot Be Modified</MSGVALUE></Process></ERRMSG>"
                    StrLclRet(1) = strerrmsg
                    StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                    StrLclRet(0) = "0"
                ElseIf Not StrLRet(0) = "0" Then
                    ' The queue reply holds the screen's own serialised XML in its first cell, so
                    ' it is decoded twice before being returned.
                    dsreturn = objTDll.FnXMLToDS(StrLRet(1))
                    Dset = objTDll.FnXMLToDS(dsreturn.Tables(0).Rows(0).Item(0))
                    StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, Dset, strerrmsg)
                    StrLclRet(0) = "-1"
                End If
                Return StrLclRet
            ElseIf strOperation = "N" Then
                ' Fills VendorID from the "IntAcct" sequence, using the operating branch as
                ' location, and returns the screen with status "-1".
                ds.Tables("TBLCONTROL").Rows(0).Item("VendorID") = FnSeqNoGen(struniqueid, "IntAcct", StrOprBrID)
                StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                StrLclRet(0) = "-1"
                Return StrLclRet
            ElseIf strOperation = "G" Then
                ' Reads the draft named by HDU_PK_ID. An empty result returns the draft call's
                ' array unchanged.
                StrLclRet = objdraft.FnGetDraft(struniqueid, strPKID)
                dsdraft = objTDll.FnXMLToDS(StrLclRet(1))
                If dsdraft.Tables(0).Rows.Count > 0 Then
                    dsdraft = objTDll.FnXMLToDS(dsdraft.Tables(0).Rows(0).Item(0))
                    ' The PK id is written back into the restored screen so a later GF or GC save
                    ' can find this draft.
                    dsdraft.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID") = strPKID
                    StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsdraft, strerrmsg)
                End If
                Return StrLclRet
            ElseIf strOperation = "U" Then
                ' Reads the queued entry by PK id. Its first cell is decoded as screen XML, so an
                ' empty result throws at Rows(0).
                StrLclRet = objuna.FnGETUnAuth(struniqueid, strPKID)
                dss = objTDll.FnXMLToDS(StrLclRet(1))
                dssnew = objTDll.FnXMLToDS(dss.Tables(0).Rows(0).Item(0))
                dssnew.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID") = strPKID
                StrLclRet(0) = "-1"
                StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dssnew, strerrmsg)
                Return StrLclRet
            ElseIf strOperation = "H" Then
                objBL.ScrXmlSchema = _ScrXmlSchema
                ' Selects stored data by PK id. The result gets a Code column holding
                ' branch|vendor, and its first table is renamed before it is returned in the
                ' reply.
                DsSel = objTDll.FnXMLToDS(objdal.FuncBRS_sSelInstrType_H(struniqueid, strPKID))
                If DsSel.Tables.Count > 0 Then
                    dss = DsSel.Copy
                    FnAssignToDS(dss, "Code", strScrMnVal)
                    dss.Tables(0).TableName = "SAM_tInstrType"
                    dss.DataSetName = "DETAIL"
                    ' The status call answers nothing here, so the check below must not read the
                    ' result an earlier call left in StrLclRet.
                    StrLclRet(0) = "0"
                    ObjWELNONO.FnReturnRecStatusEnt(struniqueid, strlang, strScreen, strScrMnVal, ColnEntVar, strOperation, StrOprBrID, "N", "N")
                    Dim ds2 As New DataSet
                    If StrLclRet(0) = "-1" Then
                        ds2 = objTDll.FnXMLToDS(StrLclRet(1))
                        ' Copies the edit status, last modifier and modification date into the
                        ' entity collection so the reply carries them.
                        objWELNONOGEN.FnChngEntColValues(ColnEntVar, "evRecModifiedStatus", ds2.Tables(0).Rows(0).Item("SendToEdit"))
                        objWELNONOGEN.FnChngEntColValues(ColnEntVar, "evModifiedBy", ds2.Tables(0).Rows(0).Item("LstModBy"))
                        objWELNONOGEN.FnChngEntColValues(ColnEntVar, "evModifiedDate", ds2.Tables(0).Rows(0).Item("LstModDt"))
                    End If
                    StrLclRet(0) = "-1"
                    StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dss, strerrmsg)
                End If
                Return StrLclRet
            ElseIf strOperation = "V" Then
                objBL.ScrXmlSchema = _ScrXmlSchema
                objBL.ScrXmlCaption = _ScrXmlCaption
                ' Reads the master row by BrID and VendorID. Only a "-1" answer replaces the reply
                ' with the fetched data.
                StrLclRet = objdal.FnTDSMstView(struniqueid, ds.Tables("TBLCONTROL").Rows(0).Item("BrID"), ds.Tables("TBLCONTROL").Rows(0).Item("VendorID"))
                If StrLclRet(0) = "-1" Then
                    dss = objTDll.FnXMLToDS(StrLclRet(1))
                    StrLclRet(0) = "-1"
                    StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dss, strerrmsg)
                End If
            Else
                StrLclRet(0) = "0"
                strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P019", "PROCESS", objTDll.FNReadResource("P019", strlang, "MSG"), "")
                StrLclRet(1) = strerrmsg
                StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
            End If
            Return StrLclRet
        Catch ex As Exception
            Throw
        Finally
            objtxn.FuncCloseConnection(struniqueid)
        End Try
    End Function
    ''' <summary>
    ''' Deletes a vendor when evOprtnTag is "D". For any other tag, no statement runs inside the
    ''' opened transaction, and the reply has status "-1". A serializable transaction is begun right
    ''' after the connection opens.
    ''' </summary>
    Public Function FnDeleteFrmDB(ByVal XMLStr As String, Optional ByVal AllowOverride As Boolean = False) As String()
        Try
            objXMLMsg.FuncGetXMLString(XMLStr, ColnEntVar, ds, strerrmsg, _ScrXmlSchema)
            strScreen = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evScrId")
            strCrtdBy = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evUsrId")
            strCrtdDt = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evLogDt")
            strMnuid = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evMnuId")
            strPKID = CStr(ds.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID"))
            strlang = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evUsrBrwLang")
            mode = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evOprtnTag")
            StringXml = objTDll.FnDSToXML(ds)
            strCrtdDtTm = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evDateTime")
            struniqueid = strMnuid & strCrtdBy & strCrtdDtTm
            struniqueid = Replace(struniqueid, " ", "")
            strScrMnVal = ds.Tables("TBLCONTROL").Rows(0).Item("BrID") + "|" + ds.Tables("TBLCONTROL").Rows(0).Item("VendorID")
            passval = objTDll.FnDSToXML(ds)
            strconn = objBbkConfig.GetCnStr
            ' Element 0 is set before the mode check and becomes "0" only when the delete is
            ' refused. The message in element 1 says why.
            StrRet(0) = "-1"
            tranmode1 = objtxn.FuncCreateConnection(struniqueid, strconn)
            tranmode2 = objtxn.FuncBeginTransaction(struniqueid, TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.Serializable)
            ' Set once the transaction is open. It is cleared after commit or rollback, so Finally
            ' rolls back only when an exception left the transaction open.
            TxnFlag = True
            Dim dso As DataSet
            dso = New DataSet
            dso = objTDll.FnXMLToDS(passval)
            strXML = objTDll.FnDSToXML(dso)
            Select Case mode
                Case "D"
                    objBL.ScrXmlSchema = _ScrXmlSchema
                    objBL.ScrXmlCaption = _ScrXmlCaption
                    ' An "N" in element 1 lets the delete proceed. Any other answer refuses it
                    ' with the "Not Exists" message and status "0".
                    StrLclRet = objdal.FnCHKTDSApprove(struniqueid, ds.Tables("TBLCONTROL").Rows(0).Item("BrID"), ds.Tables("TBLCONTROL").Rows(0).Item("VendorID"))
                    If StrLclRet(1) = "N" Then
                        ' Removes the master row, then every queued entry for the branch|vendor
                        ' key. Status "-1" and P002 are set after both calls.
                        StrLclRet = objdal.FnDelTDSAcct(struniqueid, ds.Tables("TBLCONTROL").Rows(0).Item("BrID"), ds.Tables("TBLCONTROL").Rows(0).Item("VendorID"))
                        StrLclRet = objuna.FnDelUnAuthRecs(struniqueid, strMnuid, strScrMnVal, strlang)
                        strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P002", "PROCESS", objTDll.FNReadResource("P002", strlang, "MSG"), "")
                        StrLclRet(1) = strerrmsg
                        StrLclRet(0) = "-1"
                    Else
                        strerrmsg = "<ERRMSG><Process><ID>P020</ID><CTRLID /><MSGVALUE>Not Exists</MSGVALUE></Process></ERRMSG>"
                        StrLclRet(1) = strerrmsg
                        StrLclRet(0) = "0"
                    End If

                    ' The commit or rollback follows StrLclRet(0). A rollback also sets the
                    ' returned status StrRet(0) to "0".
                    If StrLclRet(0) = "-1" Then
                        objtxn.FuncCommitTransaction(struniqueid)
                        TxnFlag = False
                    Else
                        objtxn.FuncRollbackTransaction(struniqueid)
                        TxnFlag = False
                        StrRet(0) = "0"
                    End If
            End Select
            ' Element 1 of the returned StrRet is the screen XML rebuilt with the final message.
            ' Element 0 keeps the status set earlier.
            StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
            StrRet(1) = StrLclRet(1)
            Return StrRet
        Catch Ex As Exception
            Throw
        Finally
            If TxnFlag = True Then
                objtxn.FuncRollbackTransaction(struniqueid)
            End If
            objtxn.FuncCloseConnection(struniqueid)

        End Try
    End Function
    ''' <summary>
    ''' Parses the request into ColnEntVar and DS, and loads the connection string and event fields.
    ''' Its key joins user, menu and timestamp in that order, unlike the menu-first key the other
    ''' methods build.
    ''' </summary>
    Private Function FnAssgnEvToStr(ByVal strXML As String, ByRef Coln() As Collection, ByRef DS As DataSet)
        Try
            objXMLMsg.FuncGetXMLString(strXML, ColnEntVar, DS, strerrmsg, _ScrXmlSchema)
            strconn = objBbkConfig.GetCnStr()
            strMnuid = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evMnuId")
            strCrtdBy = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evUsrId")
            strCrtdDtTime = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evDateTime")
            strlang = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evUsrBrwLang")
            strOPRTN = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evOprtnTag")
            StrOprBrID = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evBrId")
            strScrID = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evScrId")
            struniqueid = strCrtdBy & strMnuid & strCrtdDtTime
            struniqueid = Replace(struniqueid, " ", "")
        Catch ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Returns list data for the given purpose as XML. The lookup receives empty parameter
    ''' collections, and the connection is opened under the key FnAssgnEvToStr builds.
    ''' </summary>
    Public Function FnRtnListItem(ByVal purpose As String, ByVal xmlstr As String) As String
        Try
            Dim ParamValue As New Collection
            Dim ParamCode As Collection
            ParamCode = New Collection
            Dim dso As DataSet
            dso = New DataSet
            FnAssgnEvToStr(xmlstr, ColnEntVar, ds)
            objtxn.FuncCreateConnection(struniqueid, strconn)
            ObjWELNONO.FuncInitComp()
            DsObj = ObjWELNONO.FnRtnListItem(struniqueid, purpose, ParamCode, ParamValue)
            FnRtnListItem = objTDll.FnDSToXML(DsObj)
            Return FnRtnListItem
        Catch ex As Exception
            Throw
        Finally
            objtxn.FuncCloseConnection(struniqueid)
        End Try
    End Function
    ''' <summary>
    ''' Sets evTASKNAME from the IsParent flag in the first row of the first table: "TopLevel D"
    ''' when True, otherwise "TopLevelEn". It returns the rebuilt screen with status "-1" and
    ''' touches no database.
    ''' </summary>
    Public Function FnCallFrmUIEvent(ByVal xmlstr As String, ByVal ctrlname As String, ByVal Eventname As String, Optional ByVal AllowOverride As Boolean = False) As Object
        objXMLMsg.FuncGetXMLString(xmlstr, ColnEntVar, ds, strerrmsg, _ScrXmlSchema)
        If ds.Tables(0).Rows(0).Item("IsParent") = True Then

            objWELNONOGEN.FnChngEntColValues(ColnEntVar, "evTASKNAME", "TopLevel D")

        Else

            objWELNONOGEN.FnChngEntColValues(ColnEntVar, "evTASKNAME", "TopLevelEn")

        End If

        StrRet(0) = "-1"
        StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
        Return StrRet
    End Function

#Region "Generic Properties of DB Txn Forms"

    ''' <summary>
    ''' Caption text passed to the business object before checks in the NC/GC, M and V paths.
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
    ''' Schema used by every schema-based FuncGetXMLString call in this class. Set it before calling
    ''' the public methods.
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
    ''' When non-empty, NC/GC and MC saves use this menu id to read or create the parent's queue
    ''' entry.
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
    ''' Screen XML queued under the parent menu id when an MC save finds no pending parent entry.
    ''' </summary>
    Public Property ParentXML() As String
        Get
            Return _ParentXML
        End Get
        Set(ByVal Value As String)
            _ParentXML = Value
        End Set
    End Property
#End Region
    ''' <summary>
    ''' Adds a string column to the first table and sets it on the first row. Adding a column whose
    ''' name already exists throws DuplicateNameException, so call this at most once per name on a
    ''' given DataSet.
    ''' </summary>
    Private Function FnAssignToDS(ByRef DSet As DataSet, ByVal ItmName As String, ByVal ItmVal As String)
        Try
            DSet.Tables(0).Columns.Add(ItmName, System.Type.GetType("System.String"))
            DSet.Tables(0).Rows(0).Item(ItmName) = ItmVal.ToString

        Catch ex As Exception
            Throw
        End Try
    End Function

End Class
End Namespace
