' Handles a screen for panel-lawyer records. Each entry point parses the request XML into the
' shared DataSet dsRtn and the entity-variable collection ColnEntVar, then runs the step chosen by
' the operation tag against the panel-lawyer DAL and returns a string array: slot 0 is a status
' flag ("-1" for success, "0" for failure, "1" in one validation case) and slot 1 is the response
' XML with the appended messages. Most entry points open a connection keyed by the string strUnqID
' and close it in Finally; FnSetToDB also commits or rolls back there. Many results live in
' instance fields (StrRet, strLclRet, strerrmsg, dsRtn), so values can carry over between calls on
' the same instance. Fntask, FntaskMember and FnTaskGroup fill a TBLOMTASK table of per-control
' state rows inside dsRtn, and that table is serialised back with the response.
Imports System.Xml
Imports System.Security.Cryptography
Imports WELNONOFRW.FRW
Imports OM_Reports.Reports
Imports WELNONOFRW.FRW.TTTech
Imports TTDataAccess.FRW.TTDataAccess
Imports System.Web
Imports System.Drawing

Namespace OM_INTACCTS
Public Class OM_PanelLawyer
    Public Property ParentScrId() As String
        Get
            Return _ParentScrId
        End Get
        Set(ByVal value As String)
            _ParentScrId = value
        End Set
    End Property
    ''' <summary>
    ''' Builds the first response for the screen without opening a connection: it parses the
    ''' request, copies the caller's evBrId into TBLCONTROL.OprBrID and returns "-1" with the
    ''' re-serialised dsRtn. FnAssgnEvToStr fills the shared fields and the local ds, but only dsRtn
    ''' goes back to the caller.
    ''' </summary>
    Public Function FnInitPage(ByVal strXml As String, Optional ByVal AllowOverride As Boolean = False) As String()
        Try
            Dim ds As New DataSet
            ' In VB a bound of 2 gives three slots (0 to 2); only slots 0 and 1 are filled and
            ' read by callers of this class's methods.
            Dim strSendXMl(2) As String
            ds.DataSetName = "DETAIL"
            FnAssgnEvToStr(strXml, ColnEntVar, ds)
            objXMLMsg.FuncGetXMLString(strXml, ColnEntVar, dsRtn, strerrmsg, _ScrXmlSchema)
            ' Needs a TBLCONTROL table with at least one row and an OprBrID column in the parsed
            ' request; if either is missing, the exception reaches the caller through the rethrow
            ' below.
            dsRtn.Tables("TBLCONTROL").Rows(0).Item("OprBrID") = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evBrId")
            strSendXMl(0) = "-1"
            strSendXMl(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg)
            Return strSendXMl

        Catch ex As Exception
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Shared first step of most entry points: it parses strXML into DS and the ColnEntVar field,
    ''' reads the connection string, and copies the menu, user, date-time, language, operation tag,
    ''' branch and screen values into fields. It builds strUnqID, the key that names the connection
    ''' in later objtxn calls. The function has no declared return type and returns Nothing, and
    ''' callers ignore the result.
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
            ' strUnqID is user id + menu id + date-time with every space removed. For example,
            ' user "U1", menu "M9" and date-time "123 45" give "U1M912345". FnSetToDB,
            ' FnFetchFrmDB and FnDeleteFrmDB rebuild the field afterwards without removing spaces,
            ' so on those paths the connection key keeps any spaces that were in evDateTime.
            strUnqID = strCrtdBy & StrMnuId & strCrtdDtTime
            strUnqID = Replace(strUnqID, " ", "")
        Catch ex As Exception
            Throw
        End Try
    End Function
    ''' <summary>
    ''' FnSetToDB overwrites _ParentMnuId with evScrId on every call, so a value set through this
    ''' property is replaced before that method reads it.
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
    ''' Saves the record for the operation tag: NC/GC insert, MC modify, A approve, R reject. It
    ''' parses the request, rebuilds the key fields, opens the connection under strUnqID, reads the
    ''' record keys from dsRtn and runs one branch, and each branch returns the shared StrRet array.
    ''' Finally then commits or rolls back according to StrCommitFld and closes the connection. For
    ''' any other tag, no branch returns, so the function falls through and returns Nothing.
    ''' </summary>
    Public Function FnSetToDB(ByVal strXml As String, ByVal AllowOverride As String) As String()
        Try
            Dim strSendXMl(2) As String
            Dim dsResult As New DataSet
            Dim dsBy As New DataSet
            Dim dsLocal As New DataSet
            Dim DsSel As New DataSet
            Dim strChkUniq As String = "0"
            ' Reset on every call so that a rollback decided by an earlier call on this instance
            ' does not reach this call's Finally block.
            StrCommitFld = "-1"
            ' FnAssgnEvToStr fills the shared ds field; the locals declared above (dsResult, dsBy,
            ' dsLocal, DsSel) are not passed anywhere.
            FnAssgnEvToStr(strXml, ColnEntVar, ds)
            'Xml to DataSet
            objXMLMsg.FuncGetXMLString(strXml, ColnEntVar, dsRtn, strerrmsg, _ScrXmlSchema)
            'Populate The Comon Fields to Local Variable to Pass To BL

            strScrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evScrId")
            strUsrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evUsrId")
            strOPRTN = objBSyGen.FnRtnEntColValue(ColnEntVar, "evOprtnTag")
            StrMnuId = objBSyGen.FnRtnEntColValue(ColnEntVar, "evMnuId")
            StrBrId = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBrId")
            strLogDtTime = objBSyGen.FnRtnEntColValue(ColnEntVar, "evDateTime")
            strlang = objBSyGen.FnRtnEntColValue(ColnEntVar, "evUsrBrwLang")
            StrOprBrId = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBrID")
            ' Built here without removing spaces. This exact string is the key for the connection
            ' opened next and for every commit, rollback and close call later in this method,
            ' including the one in Finally.
            strUnqID = strUsrID & StrMnuId & strLogDtTime
            strconn = objBConfg.GetCnStr
            objtxn.FuncCreateConnection(strUnqID, strconn)

            ' Needs TBLCONTROLDEF with an HDU_PK_ID value. strScrMnVal comes from SLNo in whatever
            ' table the schema places first in dsRtn, while strSlNo and StrScrCd come from
            ' TBLCONTROL; the unauthorised-record calls use strScrMnVal and the DAL calls use
            ' strSlNo.
            strPKID = CType(dsRtn.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID"), String)
            strScrMnVal = CType(dsRtn.Tables(0).Rows(0).Item("SLNo"), String)
            strTblName = dsRtn.Tables(0).TableName
            StrDispFld = CType(dsRtn.Tables("TBLCONTROL").Rows(0).Item("SLNo"), String)
            strSlNo = CType(dsRtn.Tables("TBLCONTROL").Rows(0).Item("SLNo"), String)
            ' The parent key is set to the screen id, so the unauthorised-record writes below use
            ' the screen id when it is non-empty and fall back to the menu id otherwise.
            _ParentMnuId = objBSyGen.FnRtnEntColValue(ColnEntVar, "evScrId")
            Dim StrScrCd As String
            StrScrCd = CType(dsRtn.Tables("TBLCONTROL").Rows(0).Item("SlNo"), String)
            Dim StrBusDt As String
            StrBusDt = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBusnsDt")
            Dim Userid As String
            Userid = objBSyGen.FnRtnEntColValue(ColnEntVar, "evUsrId")
            objBL.ScrXmlSchema = _ScrXmlSchema
            ' For a new record, the whole dsRtn is serialised to XML. When a parent key exists and
            ' FnFetchFrmUnAuth returns "0" for that key, SL number and branch, the XML is stored
            ' as an unauthorised record before the DAL insert runs.
            If strOPRTN = "NC" Or strOPRTN = "GC" Then 'IF Category NEW
                Dim temp1 As String
                temp1 = objTDll.FnDSToXML(dsRtn)
                If _ParentMnuId <> "" Then
                    Ret = objuna.FnFetchFrmUnAuth(strUnqID, _ParentMnuId, strScrMnVal, StrOprBrId)
                    If Ret(0) = "0" Then
                        Ret = objuna.FnInsertUnAuth(strUnqID, _ParentMnuId, strScrMnVal, StrOprBrId, StrScrCd, Userid, StrBusDt, temp1)
                    End If
                End If
                ' The insert DAL takes the XML first and the transaction key last; the modify,
                ' approve, reject and delete calls below take the key first, so the argument order
                ' must match each call.
                strLclRet = objDAL.FuncINT_sPanelLawyer(temp1, strSlNo, strUnqID)
                ' A DAL result of "-1" shows the P020 message; anything else shows E001, sets
                ' slot 0 to "0" and rolls back.
                If strLclRet(0) = "-1" Then
                    ' This branch does not commit; a successful insert is committed only by the
                    ' Finally block, because StrCommitFld stays "-1".
                    StrRet(0) = "-1"
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P020", "Process", objTDll.FNReadResource("P020", strlang, "MSG"))
                Else
                    StrRet(0) = "0"
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "E001", "Error", objTDll.FNReadResource("E001", strlang, "MSG"))
                    objtxn.FuncRollbackTransaction(strUnqID)
                End If
                StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg)
                Return StrRet
            ElseIf strOPRTN = "MC" Then 'If Category Modify
                Dim temp As String
                temp = objTDll.FnDSToXML(dsRtn)
                If _ParentMnuId <> "" Then
                    strLclRet = objUnAuth.FnFetchFrmUnAuth(strUnqID, _ParentMnuId, strScrMnVal, StrOprBrId)
                    If strLclRet(0) = "0" Then

                        strLclRet = objUnAuth.FnInsertUnAuth(strUnqID, _ParentMnuId, strScrMnVal, StrOprBrId, StrScrCd, strUsrID, StrBusDt, temp)
                        If strLclRet(0) = "-1" Then
                            strLclRet = objUnAuth.FnInsertUnAuth(strUnqID, StrMnuId, strScrMnVal, StrOprBrId, StrScrCd, strUsrID, StrBusDt, temp)
                            If strLclRet(0) <> "-1" Then
                                strChkUniq = "0"
                            End If
                        Else
                            strChkUniq = "0"
                        End If
                    Else
                        strLclRet = objUnAuth.FnInsertUnAuth(strUnqID, StrMnuId, strScrMnVal, StrOprBrId, StrScrCd, strUsrID, StrBusDt, temp)
                        If strLclRet(0) <> "-1" Then
                            strChkUniq = "0"
                        End If
                    End If
                Else
                    strLclRet = objUnAuth.FnInsertUnAuth(strUnqID, StrMnuId, strScrMnVal, StrOprBrId, StrScrCd, strUsrID, StrBusDt, temp)
                    If strLclRet(0) <> "-1" Then
                        strChkUniq = "0"
                    End If
                End If

                ' After the unauthorised copy, the modify DAL receives the key, the SL number from
                ' TBLCONTROL and the same serialised XML.
                strLclRet = objDAL.FuncINT_sModPanelLawyer(strUnqID, strSlNo, temp)

                ' Success shows P001 and commits; failure shows E001 and rolls back.
                If strLclRet(0) = "-1" Then
                    StrRet(0) = "-1"
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P020", "Process", objTDll.FNReadResource("P001", strlang, "MSG"))
                    objtxn.FuncCommitTransaction(strUnqID)
                Else
                    StrRet(0) = "0"
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "E001", "Error", objTDll.FNReadResource("E001", strlang, "MSG"))
                    objtxn.FuncRollbackTransaction(strUnqID)
                End If
                StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg)
                Return StrRet
            ElseIf strOPRTN = "A" Then 'If Category Approve
                Dim temp1 As String
                ' The approval DAL below receives this XML only when FnApprove returns "1".
                temp1 = objTDll.FnDSToXML(dsRtn)
                ' These locals have the same names as the class fields objApprval and objTTDepr
                ' and hide them inside this branch, so FnApprove and the resource lookup run on
                ' fresh instances.
                Dim objApprval As New WELNONOFRW.FRW.TTUnAuthorized.TTUnAuthorized
                Dim dsApproval As New DataSet
                Dim objTTDepr As New WELNONOFRW.FRW.TTDeveloper.StrManip
                ' FnApprove result "1" applies the approval through the DAL, "2" shows P014, and
                ' "3" shows P007 and marks the transaction for rollback in Finally. Any other
                ' result leaves strMsgID and slot 0 as an earlier call on this instance set them;
                ' no message is added while strMsgID is empty.
                Dim StrValue() As String = objApprval.FnApprove(strUnqID, StrMnuId, strScrMnVal, StrOprBrId, strUsrID, StrBusDt)
                If StrValue(0) = "1" Then
                    strLclRet = objDAL.FnHO_sApprovePanelLawyer(strUnqID, strSlNo, temp1)
                    If strLclRet(0) = "-1" Then
                        strMsgID = "P003"
                        StrRet(0) = "-1"
                    Else
                        strMsgID = "E001"
                        StrRet(0) = "0"
                        ' Setting StrCommitFld to "0" here makes the Finally block roll back, so a
                        ' failed approval leaves no changes even though this branch does not roll
                        ' back itself.
                        StrCommitFld = "0"
                    End If
                ElseIf StrValue(0) = "2" Then
                    strMsgID = "P014"
                    StrRet(0) = "0"
                ElseIf StrValue(0) = "3" Then
                    strMsgID = "P007"
                    StrRet(0) = "0"
                    StrCommitFld = "0"
                End If
                If strMsgID <> "" Then
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, strMsgID, "Process", objTTDepr.FNReadResource(strMsgID, strlang, "MSG"))
                End If
                StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg)
                Return StrRet
            ElseIf strOPRTN = "R" Then

                Dim temp1 As String
                temp1 = objTDll.FnDSToXML(dsRtn)
                strLclRet = objDAL.HO_sRejectPanelLawyer(strUnqID, strSlNo, temp1)
                ' The reject DAL's result is read the other way round from the approve branch:
                ' "-1" leads to E001 and a rollback, and any other value deletes the unauthorised
                ' records, shows P004 and commits.
                If strLclRet(0) = "-1" Then

                    StrRet(0) = "0"
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "E001", "Error", objTDll.FNReadResource("E001", strlang, "MSG"))
                    objtxn.FuncRollbackTransaction(strUnqID)
                Else
                    ' The unauthorised records are deleted under StrMnuId and the screen's main SL
                    ' value, not under the parent key that the insert and modify paths may have
                    ' used.
                    strLclRet = objuna.FnDelUnAuthRecs(strUnqID, StrMnuId, _
                                        strScrMnVal, strlang)
                    StrRet(0) = "-1"
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P004", "Process", objTDll.FNReadResource("P004", strlang, "MSG"))
                    objtxn.FuncCommitTransaction(strUnqID)
                End If
                StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg)
                Return StrRet
            End If


        Catch ex As Exception
            ' Marking "0" before rethrowing makes Finally roll back and close the connection
            ' before the exception reaches the caller.
            StrCommitFld = "0"
            Throw
        Finally
            ' This runs after each branch's own commit or rollback. StrCommitFld starts as "-1"
            ' and only an approve result of "3", a failed approval or an error sets it to "0", so
            ' every other path ends with a commit call here before the connection is closed.
            If StrCommitFld = "-1" Then
                objtxn.FuncCommitTransaction(strUnqID)
            Else
                objtxn.FuncRollbackTransaction(strUnqID)
            End If
            objtxn.FuncCloseConnection(strUnqID)
        End Try
    End Function
#Region "Fn_ChkApprvlStat Specific Fns."

    ''' <summary>
    ''' Reads the business date, branch, product and account from CUS_tCusMst and CUS_tShrAcctMst
    ''' (both need at least one row) into fields and locals. It reports through the ByRef strLclRet
    ''' rather than through a return value; the function itself returns Nothing. When strLclRet(0)
    ''' arrives as "0", its slot 1 becomes the current message text.
    ''' </summary>
    Public Function FnChkChildApproval(ByVal strUnqID As String, ByVal ds As DataSet, ByRef strLclRet() As String) As String()
        Dim DsPrdMdl As DataSet
        Dim i As Integer, j As Integer
        Dim strPrdGrpId As String
        Dim StrMsgParam As String
        Dim strBusDt As String
        Try
            Dim strRetVls(2) As String

            strBusDt = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evBusnsDt")
            ' Assigning the cell to a String relies on implicit conversion; a DBNull cell throws
            ' InvalidCastException here.
            StrBrId = ds.Tables("CUS_tCusMst").Rows(0).Item("BrID")
            strPrdId = ds.Tables("CUS_tShrAcctMst").Rows(0).Item("PrdID")
            Dim strProduct As String
            strProduct = ds.Tables("CUS_tShrAcctMst").Rows(0).Item("AcctID")
            If strLclRet(0) = "0" Then
                strerrmsg = strLclRet(1)
            End If

            DsPrdMdl = New DataSet
            ' This loop runs only when slot 0 of the local strRetVls is "0". Each ERRORNO/VALUE
            ' row then becomes an ERROR message with its value inserted into the resource text,
            ' and the running text is written back to strLclRet(1) after each row.
            If strRetVls(0) = "0" Then
                DsPrdMdl = objTDll.FnXMLToDS(strRetVls(1))
                For j = 0 To DsPrdMdl.Tables(0).Rows.Count - 1
                    strLclRet(0) = strRetVls(0)
                    strerrmsg1 = objTDll.FNReadResource(DsPrdMdl.Tables(0).Rows(j).Item("ERRORNO"), strlang, "MSG")
                    StrMsgParam = WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage.FnAssgnMsgParam(DsPrdMdl.Tables(0).Rows(j).Item("VALUE"), strerrmsg1)
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, DsPrdMdl.Tables(0).Rows(j).Item("ERRORNO"), "ERROR", StrMsgParam)
                    strLclRet(1) = strerrmsg
                Next
            End If
        Catch ex As Exception
            Throw
        End Try
    End Function
#End Region
    ''' <summary>
    ''' Loads data for the screen according to the tag: M checks that the record can be modified and
    ''' fills its fields, N assigns a new SL number, U reloads a pending unauthorised record, and V
    ''' fills the view fields. The M branch returns early; the other tags go through the shared
    ''' tail, which marks the task name and serialises StrRet(1). Finally only closes the
    ''' connection, so nothing on this path commits or rolls back.
    ''' </summary>
    Public Function FnFetchFrmDB(ByVal strXml As String, Optional ByVal AllowOverride As Boolean = False) As String()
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
            strUnqID = strUsrID & StrMnuId & strLogDtTime
            strconn = objBConfg.GetCnStr
            objtxn.FuncCreateConnection(strUnqID, strconn)
            objBL.ScrXmlSchema = _ScrXmlSchema

            ' Needs the same TBLCONTROLDEF and TBLCONTROL rows as FnSetToDB; a missing table or
            ' row raises an exception before any branch runs.
            strPKID = CType(dsRtn.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID"), String)
            strScrMnVal = CType(dsRtn.Tables(0).Rows(0).Item("SLNo"), String)
            strSlNo = CType(dsRtn.Tables("TBLCONTROL").Rows(0).Item("SLNo"), String)
            strTblName = dsRtn.Tables(0).TableName
            StrDispFld = CType(dsRtn.Tables("TBLCONTROL").Rows(0).Item("SLNo"), String)

            If strOPRTN = "M" Then
                Dim strModMsg As String
                ' strModMsg is passed unassigned. A result of "-1" means the record may be
                ' modified; any other value goes to the V194 branch.
                Dim StrChk As String = objDAL.FnWhetherForModifyPanelLawyer(strUnqID, strSlNo, strModMsg)
                If StrChk = "-1" Then
                    Dim StrRetCd(2) As String
                    Dim strScrCode As String
                    Dim strBusDt As String

                    strBusDt = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evBusnsDt")
                    strLclRet(0) = "-1"
                    ' This replaces the StrRet field with the array returned by the DAL, so later
                    ' reads of StrRet on this instance see that array.
                    StrRet = objDAL.FuncINT_sSELPanelLawyer(strUnqID, strSlNo, AllowOverride)

                    dsAdd = New DataSet
                    ' The first row of the returned table must exist; DataSet table-name lookup
                    ' here finds a table named "Table" as well, because the match is not
                    ' case-sensitive when only one table fits.
                    dsAdd = objTDll.FnXMLToDS(StrRet(1))
                    ' Only branch, lawyers engaged, panel date and remarks are copied into
                    ' TBLCONTROL; other screen fields keep the values the request sent.
                    dsRtn.Tables("TBLCONTROL").Rows(0).Item("BrId") = dsAdd.Tables("table").Rows(0).Item("BrID")
                    dsRtn.Tables("TBLCONTROL").Rows(0).Item("panellawyersengaged") = dsAdd.Tables("table").Rows(0).Item("PanelLawyersEngaged")
                    dsRtn.Tables("TBLCONTROL").Rows(0).Item("DateOdAppPanel") = dsAdd.Tables("table").Rows(0).Item("DateOdAppPanel")
                    dsRtn.Tables("TBLCONTROL").Rows(0).Item("Remarks") = dsAdd.Tables("table").Rows(0).Item("Remarks")


                    StrRet(0) = "-1"
                    ' strLclRet(0) is reset to "-1" earlier on this path, so this test does not
                    ' see what an earlier call on the instance left in it.
                    If strLclRet(0) = "0" Then
                        strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "V017", "VALIDATION", objTDll.FNReadResource("V017", strlang, "MSG"))
                        strLclRet(0) = "1"
                        strLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg)
                        Return strLclRet
                    Else
                        ' The M branch returns strLclRet, not StrRet, so the caller gets "-1" and
                        ' the refreshed XML in that array.
                        strLclRet(0) = "-1"
                        strLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg)
                        Return strLclRet
                    End If
                Else
                    ' The message is tagged V194 and its text is read from resource V194 in the
                    ' user's language.
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "V194", "VALIDATION", objTTDepr.FNReadResource("V194", strlang, "MSG"))
                    StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg)
                    StrRet(0) = "0"
                    Return StrRet
                End If

            ElseIf strOPRTN = "N" Then

                ' The new SL number comes from the "SLNo" sequence with an empty location
                ' argument, as used by FnGetAutoNum, and StrRet(1) is set in the shared tail
                ' below.
                dsRtn.Tables("TBLCONTROL").Rows(0).Item("SLNo") = FnGetAutoNum(strUnqID, "SLNo")
                StrRet(0) = "-1"
            ElseIf strOPRTN = "U" Then
                ' The unauthorised store returns XML whose first cell of its first row holds a
                ' second XML document. That inner document replaces dsRtn entirely, so the primary
                ' key is written back into the new TBLCONTROLDEF afterwards.
                strLclRet = objuna.FnGETUnAuth(strUnqID, strPKID)
                dss = objTDll.FnXMLToDS(strLclRet(1))
                dsRtn = objTDll.FnXMLToDS(dss.Tables(0).Rows(0).Item(0))
                dsRtn.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID") = strPKID
                ' The record-status call here passes "N","N" as its last two arguments, while the
                ' view branch passes "Y","N".
                ObjWELNONO.FnReturnRecStatusEnt(strUnqID, strlang, StrMnuId, strScrMnVal, ColnEntVar, strOPRTN, StrOprBrId, "N", "N")
                Dim dsUnAuth As New DataSet
                StrRet(0) = "-1"
            ElseIf strOPRTN = "V" Then
                Dim objDsMem As New DataSet
                Dim strValbyCode As String
                Dim dsAccName As New DataSet
                Dim dsViewRes As New DataSet
                Dim DSAdd As New DataSet
                Dim dsRefSch As New DataSet
                Dim strViewMsg As String

                ' A result of "-1" allows the view fetch; "0" records a failure in strLclRet(0),
                ' but this method returns StrRet, so that mark does not reach the caller here.
                strValbyCode = objDAL.FnIDChk_ForViewPanelLawyer(strUnqID, strSlNo, strViewMsg)
                If strValbyCode = "0" Then
                    strLclRet(0) = "0"
                End If

                If strValbyCode = "-1" Then

                    StrRet = objadd.FuncINT_sVIEWPanelLawyer(strUnqID, strSlNo, AllowOverride)

                    If StrRet(0) = "-1" Then
                        Dim ObjDs As New DataSet
                        Dim dsResult As New DataSet
                        DSAdd = objTDll.FnXMLToDS(StrRet(1))
                        ' Without a "Table" result the view shows P019 with slot 0 set to "0".
                        ' When the table exists but has no rows, nothing is copied and StrRet(0)
                        ' keeps the "-1" returned by the view DAL.
                        If DSAdd.Tables.Contains("Table") Then
                            If DSAdd.Tables("Table").Rows.Count > 0 Then
                                dsRtn.Tables("TBLCONTROL").Rows(0).Item("BrID") = DSAdd.Tables(0).Rows(0).Item("BrID")
                                dsRtn.Tables("TBLCONTROL").Rows(0).Item("panellawyersengaged") = DSAdd.Tables(0).Rows(0).Item("panellawyersengaged")
                                dsRtn.Tables("TBLCONTROL").Rows(0).Item("DateOdAppPanel") = DSAdd.Tables(0).Rows(0).Item("DateOdAppPanel")
                                dsRtn.Tables("TBLCONTROL").Rows(0).Item("Remarks") = DSAdd.Tables(0).Rows(0).Item("Remarks")


                                ObjWELNONO.FnReturnRecStatusEnt(strUnqID, strlang, StrMnuId, strScrMnVal, ColnEntVar, strOPRTN, StrOprBrId, "Y", "N")
                                ' dsRtn is replaced by StrRetLcl(1) only when StrRetLcl(0) holds
                                ' "-1"; this method does not assign StrRetLcl itself.
                                If StrRetLcl(0) = "-1" Then
                                    dsRtn = objTDll.FnXMLToDS(StrRetLcl(1))
                                End If
                                StrRet(0) = "-1"
                            End If
                        Else
                            StrRet(0) = "0"
                            strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P019", "PROCESS", objTDll.FNReadResource("P019", strlang, "MSG"))
                        End If

                    End If
                End If

            End If
            ' evTaskName is changed before ColnEntVar goes to FuncSetXMLString, so the response
            ' carries the task name ChkLstBoxLoad. For tags other than M, N, U and V, StrRet(0)
            ' keeps whatever an earlier call left in it.
            objWELNONOGEN.FnChngEntColValues(ColnEntVar, "evTaskName", "ChkLstBoxLoad")
            StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg)
            Return StrRet

        Catch ex As Exception
            Throw
        Finally
            objtxn.FuncCloseConnection(strUnqID)
        End Try
    End Function
    ''' <summary>
    ''' Deletes the record named by the SL number in TBLCONTROL through the panel-lawyer DAL inside
    ''' one connection, commits or rolls back in place according to the DAL result, and closes the
    ''' connection in Finally.
    ''' </summary>
    Public Function FnDeleteFrmDB(ByVal strXml As String, Optional ByVal AllowOverride As Boolean = False) As String()
        Try
            Dim StrSendXMl(2) As String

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
            strUnqID = strUsrID & StrMnuId & strLogDtTime

            Dim strMsgId As String
            strconn = objBConfg.GetCnStr
            objtxn.FuncCreateConnection(strUnqID, strconn)

            objBL.ScrXmlSchema = _ScrXmlSchema

            ' These locals hide the class fields with the same names, so the delete path leaves
            ' the shared strScrMnVal and strTblName unchanged.
            Dim strScrMnVal As String
            Dim strTblName As String
            Dim StrScrCd As String
            strScrMnVal = CType(dsRtn.Tables(0).Rows(0).Item("SLNo"), String)
            strTblName = dsRtn.Tables(0).TableName
            StrDispFld = CType(dsRtn.Tables("TBLCONTROL").Rows(0).Item("SLNo"), String)
            strSlNo = CType(dsRtn.Tables("TBLCONTROL").Rows(0).Item("SLNo"), String)
            Dim temp As String
            temp = objTDll.FnDSToXML(dsRtn)
            strLclRet = objDAL.FnHO_sDeletePanelLawyer(strUnqID, strSlNo, temp)
            ' A DAL result of "-1" shows E001, sets slot 0 to "0" and rolls back; anything else
            ' shows P002 and commits.
            If strLclRet(0) = "-1" Then
                StrSendXMl(0) = "0"
                strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "E001", "Error", objTDll.FNReadResource("E001", strlang, "MSG"))
                objtxn.FuncRollbackTransaction(strUnqID)
            Else
                StrSendXMl(0) = "-1"
                strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P002", "Process", objTDll.FNReadResource("P002", strlang, "MSG"))
                objtxn.FuncCommitTransaction(strUnqID)
            End If
            StrSendXMl(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg)
            Return StrSendXMl
        Catch ex As Exception
            Throw
        Finally
            objtxn.FuncCloseConnection(strUnqID)
        End Try
    End Function
    ''' <summary>
    ''' Intended to copy the branch name and seller code from the first row of a parsed result into
    ''' DBrID and DSellerCode on row 0 of LON_tInstEnt. The columns are added to FAM_tMasterCreation
    ''' when missing. The local StrRet hides the class field of the same name.
    ''' </summary>
    Private Function FnAssignDescrFlds(ByVal ds As DataSet)
        Try
            Dim dsRes As New DataSet
            Dim StrRet() As String
            If StrRet(0) = "-1" Then
                dsRes = objTheDll.FnXMLToDS(StrRet(1))
                If ds.Tables("FAM_tMasterCreation").Columns.Contains("DBrID") = False Then

                    ds.Tables("FAM_tMasterCreation").Columns.Add("DBrID")
                    ds.Tables("FAM_tMasterCreation").Columns.Add("DSellerCode")

                End If
                ds.Tables("LON_tInstEnt").Rows(0).Item("DBrID") = dsRes.Tables(0).Rows(0).Item("BrName")
                ds.Tables("LON_tInstEnt").Rows(0).Item("DSellerCode") = dsRes.Tables(0).Rows(0).Item("SellerCode")

            End If
        Catch ex As Exception
            Throw
        End Try
    End Function
    Public Function FnRtnListItem(ByVal strPurpose As String, ByVal strxml As String) As String
        Try
            Dim clnNames As New Collection
            Dim clnValues As New Collection
            Dim dsline As New DataSet

            FnAssgnEvToStr(strxml, ColnEntVar, ds)
            objtxn.FuncCreateConnection(strUnqID, strconn)
            If strPurpose = "LCharge" Then
                ' If CUS_tShrAcctMst is absent, the table lookup yields Nothing and reading
                ' Columns throws. If only the PrdID column is missing, strPrdId keeps the value
                ' from an earlier call and that value is sent as the parameter.
                If ds.Tables("CUS_tShrAcctMst").Columns.Contains("PrdID") Then
                    If ds.Tables("CUS_tShrAcctMst").Rows.Count > 0 Then
                        ' A DBNull product or an empty table sends "Manual". For example, a row
                        ' whose PrdID is null gives @P_PrdID = "Manual".
                        If IsDBNull(ds.Tables("CUS_tShrAcctMst").Rows(0).Item("PrdID")) Then
                            strPrdId = "Manual"
                        Else
                            strPrdId = ds.Tables("CUS_tShrAcctMst").Rows(0).Item("PrdID")
                        End If
                    Else
                        strPrdId = "Manual"
                    End If
                End If
                clnNames.Add("@P_PrdID")
                clnValues.Add(strPrdId)
            End If
            ObjWELNONO.FuncInitComp()
            DsObj = ObjWELNONO.FnRtnListItem(strUnqID, strPurpose, clnValues, clnNames)
            Return (objTDll.FnDSToXML(DsObj))

        Catch ex As Exception
            Throw
        Finally
            objtxn.FuncCloseConnection(strUnqID)
        End Try
    End Function

    ''' <summary>
    ''' Handles a change on one screen control: TXTConstCode, CBOCustomerType or TXTPrdID. It
    ''' rebuilds the control-state table and returns strLclRet with the response XML in slot 1. It
    ''' needs a row in both CUS_tCusMst and CUS_tShrAcctMst, because branch, product and
    ''' constitution code are read before the control name is checked.
    ''' </summary>
    Public Function FnCallFrmUIEvent(ByVal xmlstr As String, ByVal ctrlname As String, ByVal Eventname As String,
                                     Optional ByVal AllowOverride As Boolean = False)
        Try
            Dim strSendXMl(2) As String
            Dim dsRet As New DataSet
            ' Slot 0 is set to "-1" before each event, and the TXTConstCode and TXTPrdID branches
            ' test this value to choose between loading data and appending a V002 message.
            strLclRet(0) = "-1"
            Dim dsMem As DataSet
            FnAssgnEvToStr(xmlstr, ColnEntVar, ds)
            objXMLMsg.FuncGetXMLString(xmlstr, ColnEntVar, dsRtn, strerrmsg, _ScrXmlSchema)
            StrBrId = dsRtn.Tables("CUS_tCusMst").Rows(0).Item("BrID")
            strPrdId = dsRtn.Tables("CUS_tShrAcctMst").Rows(0).Item("PrdID")
            Dim strvalByCode As Object
            strvalByCode = dsRtn.Tables("CUS_tCusMst").Rows(0).Item("ConstCode")
            ' The connection uses the key and connection string that FnAssgnEvToStr left in the
            ' fields.
            tranmode1 = objtxn.FuncCreateConnection(strUnqID, strconn)


            If strvalByCode <> "" And ctrlname = "TXTConstCode" Then
                If strLclRet(0) = "-1" Then
                    dsRet = objTDll.FnXMLToDS(strLclRet(1))
                    Dim strCusType As String
                    ' The constitution type text decides the layout: "Individual" gives "I", and
                    ' any other text, such as "Firm", gives "O".
                    If dsRet.Tables(0).Rows(0).Item("ConstType") = "Individual" Then
                        strCusType = "I"
                    Else
                        strCusType = "O"
                    End If
                    ' The type text is kept in the hidden TBLCONTROL field ConstypeHdn, and the
                    ' TXTPrdID event reads it back to derive "I" or "O" again.
                    dsRtn.Tables("TBLCONTROL").Rows(0).Item("ConstypeHdn") = dsRet.Tables(0).Rows(0).Item("ConstType")
                    ' FntaskMember must run before Fntask, because it drops and recreates
                    ' TBLOMTASK with its columns and Fntask only appends rows. A CustomerType
                    ' other than "Member" or "Non Member" skips that rebuild, so Fntask then
                    ' appends to whatever TBLOMTASK dsRtn already has.
                    If dsRtn.Tables("CUS_tCusMst").Rows(0).Item("CustomerType") = "Member" Then
                        FntaskMember(dsRtn, "Mem")
                    ElseIf dsRtn.Tables("CUS_tCusMst").Rows(0).Item("CustomerType") = "Non Member" Then
                        FntaskMember(dsRtn, "NonMem")
                    End If
                    Fntask(dsRtn, , strCusType)
                Else
                    ' The V002 text gets the screen caption of CUS_tCusMst.ConstCode, read from
                    ' the caption file, as its parameter.
                    StrtblNm = "CUS_tCusMst"
                    StrFldNm = "ConstCode"
                    StrMsgParam = WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage.FnReadCaption(_ScrXmlCaption, StrtblNm, StrFldNm)
                    strerrmsg1 = objTDll.FNReadResource("V002", strlang, "MSG")
                    Dim StrMsgParam1 As String
                    StrMsgParam1 = WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage.FnAssgnMsgParam(StrMsgParam, strerrmsg1)
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "V002", "VALIDATION", StrMsgParam1)
                    strLclRet(1) = strerrmsg
                    strLclRet(0) = "0"

                End If
            End If

            ' A customer-type change always lays out the individual-customer controls by passing
            ' "I", whatever the constitution type is.
            If ctrlname = "CBOCustomerType" Then

                If dsRtn.Tables("CUS_tCusMst").Rows(0).Item("CustomerType") = "Member" Then
                    FntaskMember(dsRtn, "Mem")
                ElseIf dsRtn.Tables("CUS_tCusMst").Rows(0).Item("CustomerType") = "Non Member" Then
                    FntaskMember(dsRtn, "NonMem")
                End If
                Fntask(dsRtn, , "I")
            End If

            If strPrdId <> "" And ctrlname = "TXTPrdID" Then

                If strLclRet(0) = "-1" Then
                    dsMem = New DataSet
                    If dsMem.Tables.Count > 0 Then

                        dsRtn.Tables("CUS_tShrAcctMst").Rows(0).Item("WhetherRepatriate") = dsMem.Tables(0).Rows(0).Item("HasRepatriate")
                        dsRtn.Tables("TBLCONTROL").Rows(0).Item("ShrType") = dsMem.Tables(0).Rows(0).Item("PrdShrtDesc")

                        Dim strCusType As String
                        If dsRtn.Tables("TBLCONTROL").Rows(0).Item("ConstypeHdn") = "Individual" Then
                            strCusType = "I"
                        Else
                            strCusType = "O"
                        End If
                        If dsRtn.Tables("CUS_tCusMst").Rows(0).Item("CustomerType") = "Member" Then
                            FntaskMember(dsRtn, "Mem")
                        ElseIf dsRtn.Tables("CUS_tCusMst").Rows(0).Item("CustomerType") = "Non Member" Then
                            FntaskMember(dsRtn, "NonMem")
                        End If

                        Fntask(dsRtn, , strCusType)
                    End If
                    ' The String slot is compared with the number -1 through implicit conversion,
                    ' so "-1" matches. Charge ids are appended to ChargeId with "|" after every
                    ' one except the last; for example rows C1, C2, C3 add "C1|C2|C3", and a
                    ' single row adds "C1" with no separator.
                    If strChargeID(0) = -1 Then
                        dsChrgTmp = objTDll.FnXMLToDS(strChargeID(1))
                        ' The loop counter is the class field inti, which FnAssignToDS also reads
                        ' as a row index when its target column already exists.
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
                    StrtblNm = "CUS_tShrAcctMst"
                    StrFldNm = "PrdID"
                    StrMsgParam = WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage.FnReadCaption(_ScrXmlCaption, StrtblNm, StrFldNm)
                    strerrmsg1 = objTDll.FNReadResource("V002", strlang, "MSG")
                    Dim StrMsgParam1 As String
                    StrMsgParam1 = WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage.FnAssgnMsgParam(StrMsgParam, strerrmsg1)
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "V002", "VALIDATION", StrMsgParam1)
                    strLclRet(1) = strerrmsg
                    strLclRet(0) = "0"

                End If
            End If

            ' Slot 1 is always overwritten with the response XML here, even after a V002 branch
            ' put only the message text in it.
            strLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg)
            Return strLclRet

        Catch ex As Exception
            Throw
        Finally
            objtxn.FuncCloseConnection(strUnqID)
        End Try
    End Function
    ''' <summary>
    ''' Appends one TBLOMTASK row for each of 17 customer-detail controls. "U" and "H" are treated
    ''' as read-only. "AM" first adds rows making TXTConstCode and TXTPrdID enabled, visible and
    ''' read-only, and then uses the editable layout. Editable with "I" gives enabled and visible;
    ''' editable with any other value gives disabled and row-hidden; read-only with "I" gives
    ''' visible and read-only; read-only with any other value gives hidden and row-hidden. The
    ''' function returns Nothing, and its effect is on ds.
    ''' </summary>
    Public Function Fntask(ByVal ds As DataSet, Optional ByVal strmode As String = "", Optional ByVal strCons As String = "I") As DataSet
        Try
            Dim DoReturn As Boolean = False
            If strmode = "U" Then
                strmode = "ReadOnly"
            End If
            If strmode = "H" Then
                strmode = "ReadOnly"
            End If
            If strmode = "AM" Then
                ' The FnTaskGroup flags are, in order, enable, visible, read-only, row-hide and
                ' clear. The focus argument is skipped, and True appends a new row instead of
                ' overwriting the last one.
                FnTaskGroup(ds, "TXTConstCode", "y", "y", "y", "n", "n", , True)
                FnTaskGroup(ds, "TXTPrdID", "y", "y", "y", "n", "n", , True)
            End If
            If strmode <> "ReadOnly" Then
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


            Return Nothing
        Catch ex As Exception
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Recreates TBLOMTASK with one blank row and seven string columns, then adds rows for the
    ''' member-account controls. "Mem" shows them, with the six repatriation controls shown only
    ''' when WhetherRepatriate is "Yes"; "NonMem" hides 11 controls; any other value leaves only the
    ''' blank row. Callers in this class pass only the customer type, so strmode is "" and the
    ''' read-only layout is not chosen from here.
    ''' </summary>
    Public Function FntaskMember(ByVal ds As DataSet, Optional ByVal strCusType As String = "", Optional ByVal strmode As String = "") As DataSet
        Try
            Dim DoReturn As Boolean = False
            ' Remove throws ArgumentException when ds has no TBLOMTASK table, so the request must
            ' already carry that table.
            ds.Tables.Remove("TBLOMTASK")
            ds.Tables.Add("TBLOMTASK")
            Dim rwTask As DataRow
            ' The blank row stays at index 0. FnTaskGroup with IsNewDataRow True adds a row after
            ' it, so control rows start at index 1 and row 0 keeps null cells in every column.
            rwTask = ds.Tables("TBLOMTASK").NewRow
            ds.Tables("TBLOMTASK").Rows.Add(rwTask)

            Dim ClnCtns As DataColumnCollection
            ClnCtns = ds.Tables("TBLOMTASK").Columns
            With ClnCtns
                .Add("CTLID", Type.GetType("System.String"))
                .Add("ENABLE", Type.GetType("System.String"))
                .Add("VISIBLE", Type.GetType("System.String"))
                .Add("READONLY", Type.GetType("System.String"))
                .Add("ROWHIDE", Type.GetType("System.String"))
                .Add("CLEARCTL", Type.GetType("System.String"))
                .Add("FOCUSTOCTRL", Type.GetType("System.String"))
            End With
            Dim strcmment As String
            strcmment = ""
            If strCusType = "Mem" Then
                strcmment = "ShowMemDet"
            ElseIf strCusType = "NonMem" Then
                strcmment = "HideMemDet"
            Else
                strcmment = ""
            End If

            If strmode = "U" Then
                strmode = "ReadOnly"
            End If
            If strmode = "H" Then
                strmode = "ReadOnly"
            End If
            If strcmment = "ShowMemDet" Then
                If strmode = "ReadOnly" Then
                    FnTaskGroup(ds, "TXTAltID", "n", "y", "n", "n", "n", , True)
                    FnTaskGroup(ds, "TXTPrdID", "n", "y", "n", "n", "n", , True)
                    FnTaskGroup(ds, "LBLAcctID", "n", "y", "y", "n", "n", , True)
                    FnTaskGroup(ds, "CBOWhetherRepatriate", "n", "y", "y", "n", "n", , True)
                    FnTaskGroup(ds, "CBOAcctCyID", "n", "y", "n", "n", "n", , True)
                    FnTaskGroup(ds, "CKLChargeId", "n", "y", "n", "n", "n", , True)
                    ' Reads row 0 of CUS_tShrAcctMst; the exact text "Yes" selects the visible
                    ' repatriation layout, and any other value, such as "No", hides those six
                    ' controls.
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
            ElseIf strcmment = "HideMemDet" Then

                ' For non-members, each listed control keeps enable "y" but is set invisible and
                ' row-hidden; LBLAcctID and CBOWhetherRepatriate are also marked read-only.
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



            Return Nothing
        Catch ex As Exception
            Throw
        End Try
    End Function

#Region "OM Events & Functions"

    ''' <summary>
    ''' The schema file name is passed to FuncGetXMLString on every parse and copied to objBL, so it
    ''' must be set before any entry point is called.
    ''' </summary>
    Public Property ScrXmlSchema() As String
        Get
            Return _ScrXmlSchema
        End Get
        Set(ByVal strSchemaFileName As String)
            _ScrXmlSchema = strSchemaFileName
        End Set
    End Property
    ''' <summary>
    ''' FnCallFrmUIEvent reads field captions for the V002 message from this caption file.
    ''' </summary>
    Public Property ScrXmlCaption() As String
        Get
            Return _ScrXmlCaption
        End Get
        Set(ByVal strCaptionFileName As String)
            _ScrXmlCaption = strCaptionFileName
        End Set
    End Property
    ''' <summary>
    ''' Returns the next value of the named sequence. When the current value is empty, the sequence
    ''' is first initialised with arguments 1 and 1 and the next value takes the prefix and suffix.
    ''' Otherwise strlocation is passed as the third argument, and the prefix and suffix are not
    ''' used. The result is the Value cell of the first row of the first table in the returned XML.
    ''' </summary>
    Public Function FnSeqNoGen(ByVal strUnqID As String, ByVal Purpose As String, ByVal strlocation As String, Optional ByVal strPrefx As String = "", Optional ByVal strSuffx As String = "") As String
        Try
            Dim strSeqValue As String
            Dim strSeqArray As String
            With objseq
                strSeqValue = .GetCurrentValue(strUnqID, Purpose)
                If strSeqValue = "" Then
                    .InitializeSeqProperties(strUnqID, Purpose, 1, 1)
                    strSeqArray = .GetNextValue(strUnqID, Purpose, strPrefx, strSuffx)
                    Return objTDll.FnXMLToDS(strSeqArray).Tables(0).Rows(0).Item("Value")
                Else
                    strSeqArray = .GetNextValue(strUnqID, Purpose, strlocation)
                    Return objTDll.FnXMLToDS(strSeqArray).Tables(0).Rows(0).Item("Value")
                End If

            End With
        Catch ex As Exception
            Throw
        End Try

    End Function


    ''' <summary>
    ''' Writes one control-state row into TBLOMTASK. With IsNewDataRow False it overwrites the last
    ''' row; with True it appends a row and writes there. For example, with 3 rows, False writes row
    ''' index 2, while True computes index 3, adds a row because the count 3 is not above 3, and
    ''' writes row 3. An empty table with False gives index -1, and the row access throws.
    ''' </summary>
    Public Function FnTaskGroup(ByRef dsTask As DataSet, ByVal CtlID As String, Optional ByVal yRnEnable As Char = Nothing, Optional ByVal yRnVisible As Char = Nothing, Optional ByVal yRnReadOnly As Char = Nothing, Optional ByVal yRnRowHide As Char = Nothing, Optional ByVal yRnClearCtl As Char = Nothing, Optional ByVal FocusToCtlID As String = Nothing, Optional ByVal IsNewDataRow As Boolean = False)
        Try
            Dim IntRowNum As Integer = dsTask.Tables("TBLOMTASK").Rows.Count - 1
            Dim rwTask As DataRow
            If IsNewDataRow = True Then
                IntRowNum = IntRowNum + 1
                If dsTask.Tables("TBLOMTASK").Rows.Count <= IntRowNum Then
                    rwTask = dsTask.Tables("TBLOMTASK").NewRow
                    dsTask.Tables("TBLOMTASK").Rows.Add(rwTask)
                End If
            End If
            dsTask.Tables("TBLOMTASK").Rows(IntRowNum).Item("CTLID") = CtlID
            ' A Char parameter left out defaults to Chr(0), which equals Nothing, so an omitted
            ' flag writes "" and never the null character.
            If yRnEnable <> Nothing Then
                dsTask.Tables("TBLOMTASK").Rows(IntRowNum).Item("ENABLE") = yRnEnable
            Else
                dsTask.Tables("TBLOMTASK").Rows(IntRowNum).Item("ENABLE") = ""
            End If
            If yRnVisible <> Nothing Then
                dsTask.Tables("TBLOMTASK").Rows(IntRowNum).Item("VISIBLE") = yRnVisible
            Else
                dsTask.Tables("TBLOMTASK").Rows(IntRowNum).Item("VISIBLE") = ""
            End If
            If yRnReadOnly <> Nothing Then
                dsTask.Tables("TBLOMTASK").Rows(IntRowNum).Item("READONLY") = yRnReadOnly
            Else
                dsTask.Tables("TBLOMTASK").Rows(IntRowNum).Item("READONLY") = ""
            End If
            If yRnRowHide <> Nothing Then
                dsTask.Tables("TBLOMTASK").Rows(IntRowNum).Item("ROWHIDE") = yRnRowHide
            Else
                dsTask.Tables("TBLOMTASK").Rows(IntRowNum).Item("ROWHIDE") = ""
            End If
            If yRnClearCtl <> Nothing Then
                dsTask.Tables("TBLOMTASK").Rows(IntRowNum).Item("CLEARCTL") = yRnClearCtl
            Else
                dsTask.Tables("TBLOMTASK").Rows(IntRowNum).Item("CLEARCTL") = ""
            End If

            ' In VB an empty string equals Nothing, so both an omitted focus id and "" write "".
            If FocusToCtlID <> Nothing Then
                dsTask.Tables("TBLOMTASK").Rows(IntRowNum).Item("FOCUSTOCTRL") = FocusToCtlID
            Else
                dsTask.Tables("TBLOMTASK").Rows(IntRowNum).Item("FOCUSTOCTRL") = ""
            End If

        Catch ex As Exception
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Takes the next value for the purpose and branch, passes it to SetNextValue, and returns the
    ''' value that call reports when its Changed cell is not "0". If the first result has no table
    ''' or no row, Exit Function returns Nothing.
    ''' </summary>
    Private Function FnSetAutoNum(ByVal strUnqID As String, ByVal strPurpose As String, ByVal strBrID As String)
        Try
            Dim dsauto As New DataSet
            Dim dsres As New DataSet
            With objseq
                dsauto = objTDll.FnXMLToDS(.GetNextValue(strUnqID, strPurpose, strBrID))

                If dsauto.Tables.Count > 0 Then
                    If dsauto.Tables(0).Rows.Count > 0 Then
                        Dim strSeqValue As String
                        strSeqValue = dsauto.Tables(0).Rows(0).Item("Value")
                        dsres = objTDll.FnXMLToDS(.SetNextValue(strUnqID, strSeqValue, strPurpose, "", strBrID))
                        If dsres.Tables(0).Rows(0).Item("Changed") <> "0" Then
                            strSeqValue = dsres.Tables(0).Rows(0).Item("Value")
                        End If
                        Return strSeqValue
                    End If
                End If
            End With
            Exit Function
        Catch ex As Exception
            Throw
        Finally
        End Try
    End Function
    ''' <summary>
    ''' Returns the next value of the sequence for the purpose with an empty location argument. It
    ''' calls only GetNextValue, unlike FnSetAutoNum. When the first table has no rows it returns
    ''' Nothing; when there is no table at all, Tables(0) throws.
    ''' </summary>
    Private Function FnGetAutoNum(ByVal strUnqID As String, ByVal strPurpose As String)
        Try
            Dim dsauto As New DataSet
            Dim dsres As New DataSet
            With objseq
                dsauto = objTDll.FnXMLToDS(.GetNextValue(strUnqID, strPurpose, ""))
                If dsauto.Tables(0).Rows.Count > 0 Then
                    Dim strSeqValue As String
                    strSeqValue = dsauto.Tables(0).Rows(0).Item("Value")
                    Return strSeqValue
                End If
            End With
            Exit Function
        Catch ex As Exception
            Throw
        Finally
        End Try
    End Function

    ''' <summary>
    ''' Stamps audit and approval columns on the ITEMDET table of the given XML and returns it in
    ''' attribute format. NC/GC and A ask FnChkApprv whether the menu in StrMnuId needs approval,
    ''' using the field strUnqID rather than a parameter. A result of "0" marks the item
    ''' auto-approved; any other result leaves it pending for NC/GC and approved for A. MC sets only
    ''' the modifier fields, and every tag gets CRTDBY and CRTDDT.
    ''' </summary>
    Private Function FnAssignAddsToDS(ByVal Purp As String, ByVal KeyFldID As String, ByVal SubID As String, ByVal strAddsXml As String, ByVal AccessdDt As String, ByVal AccessdBy As String, ByVal Oprtn As String) As String
        Try
            Dim dsAdd As New DataSet
            Dim strRValues() As String
            Dim dtaddsflds As New DataTable
            strRValues = New String() {Nothing, Nothing, Nothing}
            dsAdd = objTDll.FnXMLToDS(strAddsXml)
            If Oprtn = "NC" Or Oprtn = "GC" Then

                strRValues = objuna.FnChkApprv(strUnqID, StrMnuId)
                If strRValues(0) = "0" Then 'If Approve is not set for the menu id, then set the Approve status directly to Auto-approve
                    FnAssignToDS(dsAdd, "LSTAPPRVDBY", "Auto", "ITEMDET")
                    FnAssignToDS(dsAdd, "LSTAPPRVDDT", AccessdDt, "ITEMDET")
                    FnAssignToDS(dsAdd, "APPROVE", "Y", "ITEMDET")
                    FnAssignToDS(dsAdd, "REJECT", "N", "ITEMDET")
                    FnAssignToDS(dsAdd, "SENDTOEDIT", "N", "ITEMDET")
                Else
                    ' These empty values only add the columns when missing: FnAssignToDS writes
                    ' nothing for "", so existing cells keep their earlier content.
                    FnAssignToDS(dsAdd, "LSTAPPRVDBY", "", "ITEMDET")
                    FnAssignToDS(dsAdd, "LSTAPPRVDDT", "", "ITEMDET")
                    FnAssignToDS(dsAdd, "APPROVE", "N", "ITEMDET")
                    FnAssignToDS(dsAdd, "REJECT", "", "ITEMDET")
                    FnAssignToDS(dsAdd, "SENDTOEDIT", "Y", "ITEMDET")
                End If
                FnAssignToDS(dsAdd, "PURPOSE", Purp, "ITEMDET")
                FnAssignToDS(dsAdd, "ID", KeyFldID, "ITEMDET")
                FnAssignToDS(dsAdd, "SUBID", SubID, "ITEMDET")
            ElseIf Oprtn = "MC" Then
                FnAssignToDS(dsAdd, "LSTMODBY", AccessdBy, "ITEMDET")
                FnAssignToDS(dsAdd, "LSTMODDT", AccessdDt, "ITEMDET")
            ElseIf Oprtn = "A" Then
                strRValues = objuna.FnChkApprv(strUnqID, StrMnuId)
                If strRValues(0) = "0" Then 'If Approve is not set for the menu id, then set the Approve status directly to Auto-approve
                    FnAssignToDS(dsAdd, "LSTAPPRVDBY", "Auto", "ITEMDET")
                    FnAssignToDS(dsAdd, "LSTAPPRVDDT", AccessdDt, "ITEMDET")
                    FnAssignToDS(dsAdd, "APPROVE", "Y", "ITEMDET")
                    FnAssignToDS(dsAdd, "REJECT", "N", "ITEMDET")
                    FnAssignToDS(dsAdd, "SENDTOEDIT", "N", "ITEMDET")
                Else
                    FnAssignToDS(dsAdd, "APPROVE", "Y", "ITEMDET")
                    FnAssignToDS(dsAdd, "REJECT", "N", "ITEMDET")
                    FnAssignToDS(dsAdd, "SENDTOEDIT", "N", "ITEMDET")
                End If
                FnAssignToDS(dsAdd, "PURPOSE", Purp, "ITEMDET")
                FnAssignToDS(dsAdd, "ID", KeyFldID, "ITEMDET")
                FnAssignToDS(dsAdd, "SUBID", SubID, "ITEMDET")
            End If

            FnAssignToDS(dsAdd, "CRTDBY", AccessdBy, "ITEMDET")
            FnAssignToDS(dsAdd, "CRTDDT", AccessdDt, "ITEMDET")


            Dim strcol As String
            strcol = objTDll.FnXMLInAttrFrmt(dsAdd)
            Return (strcol)


        Catch ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Sets a string column on a table. Because TblNumber is a String, the lookup is by name, so
    ''' the default "0" means a table named "0", not the first table. A new column gets the value in
    ''' every row; an existing column gets it only in the row whose index is in the class field
    ''' inti. An empty value writes nothing.
    ''' </summary>
    Private Function FnAssignToDS(ByRef DSet As DataSet, ByVal ItmName As String, ByVal ItmVal As String, Optional ByVal TblNumber As String = "0")
        Try
            Dim intrw As Integer
            If DSet.Tables(TblNumber).Columns.Contains(ItmName) = False Then
                DSet.Tables(TblNumber).Columns.Add(ItmName, Type.GetType("System.String"))
                For intrw = 0 To DSet.Tables(TblNumber).Rows.Count - 1
                    If ItmVal <> "" Then
                        DSet.Tables(TblNumber).Rows(intrw).Item(ItmName) = ItmVal.ToString()

                    End If
                Next
            Else
                If ItmVal <> "" Then
                    DSet.Tables(TblNumber).Rows(inti).Item(ItmName) = ItmVal.ToString()
                End If
            End If
        Catch ex As Exception
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Adds the column to the first table and sets it on row 0. Adding a column name that already
    ''' exists throws DuplicateNameException, so this fits only columns that are not there yet.
    ''' </summary>
    Private Function FnAssignToDSAdd(ByRef DSet As DataSet, ByVal ItmName As String, ByVal ItmVal As String)
        Try
            DSet.Tables(0).Columns.Add(ItmName, Type.GetType("System.String"))
            DSet.Tables(0).Rows(0).Item(ItmName) = ItmVal.ToString()
        Catch ex As Exception
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Adds the column when no existing column name matches exactly, then writes the value into
    ''' every row of the named table; an empty value adds the column but writes nothing.
    ''' </summary>
    Private Function FnAssignToDSApp(ByRef DSet As DataSet, ByVal strItmName As String, ByVal strItmVal As String, Optional ByVal StrTblNum As String = "0")
        Dim blnColExist As Boolean = False
        Dim i As Integer
        Try
            For i = 0 To DSet.Tables(StrTblNum).Columns.Count - 1
                If DSet.Tables(StrTblNum).Columns(i).ColumnName = strItmName Then
                    blnColExist = True
                    Exit For
                End If
            Next
            If blnColExist = False Then
                DSet.Tables(StrTblNum).Columns.Add(strItmName, Type.GetType("System.String"))
            End If
            For i = 0 To DSet.Tables(StrTblNum).Rows.Count - 1
                If strItmVal <> "" Then
                    DSet.Tables(StrTblNum).Rows(i).Item(strItmName) = strItmVal.ToString()
                End If
            Next
        Catch ex As Exception
            Throw
        Finally
        End Try
    End Function

#End Region

#Region " Local class Object Declaration "

    ''' <summary>
    ''' Each instance creates its own framework helpers. Several fields hold separate instances of
    ''' the same type and methods use them interchangeably: FnAssgnEvToStr reads the connection
    ''' string from objBbkConfig while the other entry points use objBConfg, and objBSyGen and the
    ''' other general helpers of its type both read entity values.
    ''' </summary>
    Dim objBbkConfig As New WELNONOFRW.FRW.CBS_Config.CBS_Config
    Dim objBL As New WELNONO.INTACCTS.BL.ClsBL_PanelLawyer
    Dim objdraft As New WELNONOFRW.FRW.TTDraft.DAL_Draft
    ''' <summary>
    ''' Panel-lawyer DAL used for insert, modify, approve, reject, delete, the modify check, the
    ''' select and the view check; the view fetch itself goes through objadd, another instance of
    ''' the same type.
    ''' </summary>
    Dim objDAL As New WELNONO.DAL_INTACCTS.DAL_PanelLawyers
    Dim ObjWELNONO As New WELNONO.DAL_WELNONO.clsWELNONO
    Dim objTDll As New WELNONOFRW.FRW.TTDeveloper.StrManip
    Dim objTheDll As New WELNONOFRW.FRW.TTDeveloper.StrManip
    Dim objWELNONOGEN As New WELNONO.WELNONOGEN.clsWELNONOGEN
    Dim objXMLMsg As New WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage
    ''' <summary>
    ''' Connection and transaction helper keyed by the strUnqID string. A commit, rollback or close
    ''' with a key other than the one used to create the connection does not refer to that
    ''' connection.
    ''' </summary>
    Dim objtxn As New TTDataAccess.FRW.TTDataAccess.DAComCon
    Dim objsys As New WELNONO.DAL_WELNONO.clsWELNONO
    Dim objseq As New WELNONOFRW.FRW.TTSeqCreator.DAComCon_SeqCreator
    ''' <summary>
    ''' Unauthorised-record helper used by the NC/GC, reject and U paths, while the MC path uses
    ''' objUnAuth; the A branch creates its own local instance in place of objApprval.
    ''' </summary>
    Dim objuna As New WELNONOFRW.FRW.TTUnAuthorized.TTUnAuthorized
    Dim objBSGen As New WELNONO.WELNONOGEN.clsWELNONOGEN
    Dim objadd As New WELNONO.DAL_INTACCTS.DAL_PanelLawyers
    Dim objBSyGen As New WELNONO.WELNONOGEN.clsWELNONOGEN
    Dim objBConfg As New WELNONOFRW.FRW.CBS_Config.CBS_Config
    Dim objTTDepr As New WELNONOFRW.FRW.TTDeveloper.StrManip
    Dim objUnAuth As New WELNONOFRW.FRW.TTUnAuthorized.TTUnAuthorized
    Dim objApprval As New WELNONOFRW.FRW.TTUnAuthorized.TTUnAuthorized
#End Region

#Region " Local Variable Declaration "

    ''' <summary>
    ''' Filled from the request by FuncGetXMLString, read through FnRtnEntColValue, changed through
    ''' FnChngEntColValues, and passed back to FuncSetXMLString when each response is built.
    ''' </summary>
    Private ColnEntVar() As Collection     'Colln Of EntityCollns
    Private _ParentMnuId As String   'User Type Authority Mnuid
    Private _ScrXmlSchema As String     'Schema Filename
    Private _ParentXML As String        'User TypeAuthority Primary XML
    Private strScrChangXML As String
    Private _ScrXmlCaption As String
    Private _ParentScrId As String
    Dim strCrtdBy, StrMnuId, strerrmsg1, SelectedItems, StrChrgId, strapprove, strPKID As String 'Declaration of string variable
    ''' <summary>
    ''' StrCommitFld is read only by FnSetToDB's Finally block: "-1" commits there and any other
    ''' value rolls back.
    ''' </summary>
    Dim StrBrId, strSlNo, strchecksum, StrCommitFld, stradd, strCrtdDtTime As String, strerrmsg As String
    ''' <summary>
    ''' strUnqID is the connection key shared by every objtxn call. It is rebuilt by FnAssgnEvToStr
    ''' and again by three entry points, and strOPRTN holds the operation tag that selects each
    ''' branch.
    ''' </summary>
    Dim strlang, strTblName, strOPRTN, strUnqID, strScrMnVal, strMsgID, StrFldNm As String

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
#End Region

#Region " PageLoad SpeciFic Declarations "
    Dim tranmode1, tranmode2 As Boolean
    ''' <summary>
    ''' Each variable declared with As New here gets its own DataSet. dsRtn is refilled from each
    ''' request, and some paths replace it entirely with parsed XML.
    ''' </summary>
    Dim dsRtn, dsBy, ds, DsSel, dss, dsdraft, dsChrgTmp, dsnew, DsObj, dsAddRef, dsAdd, dsDesc, dssnew As New DataSet
    Dim dssupd, dsreturn As New DataSet
    Dim DRW As DataRow
    Dim dradd As DataRow
    ''' <summary>
    ''' Each array here has slots 0 to 2, except StrSelChkLstItems, which starts as Nothing. StrRet
    ''' and strLclRet are shared by every call, so a path that does not set slot 0 returns what an
    ''' earlier call left there.
    ''' </summary>
    Dim StrRet(2), StrUnRet(2), StrAddRet(2), StrRetLcl(2), strChargeID(2), Ret(2), RetDesc(2), strLclRet(2), strAppRet(2), StrSelChkLstItems() As String
    ''' <summary>
    ''' inti is the loop counter in FnCallFrmUIEvent's charge loop and the row index in
    ''' FnAssignToDS, so its value after that loop decides which row FnAssignToDS writes.
    ''' </summary>
    Dim inti, IntVald As Integer
    Dim strScrMVal As String
    Dim dsApproval As DataSet
    Dim stropbrid As String
    Dim intInsGrp As Integer
#End Region

#Region "AuditTrail"

    ''' <summary>
    ''' strLogDtTime and strUsrID, together with StrMnuId, form the strUnqID key in FnSetToDB,
    ''' FnFetchFrmDB and FnDeleteFrmDB.
    ''' </summary>
    Dim strLogDtTime As String
    Dim strUsrID As String


#End Region

End Class
End Namespace
