' Saves, prints, deletes and initialises an installment-ledger record for several loan screens,
' and fills list lookups. Fnprint loads the screen XML into dsLon and runs business-rule
' validation. On screen LS85 it then saves the ledger entry in a repeatable-read transaction and
' fetches the data for a "CHP" report. On LS42, LS25 and LS12 it picks a report code from the ad
' hoc grid instead. It then builds the report parameters and writes the report URL into
' TBLCONTROLDEF. Class-level fields such as dsLon, ColnEntVar, strUniqueID, strTxnFlg, intInsGrp
' and StrErrMsg carry state between methods, and each method that opens a connection closes it in
' its Finally block.
Imports System.Data
Imports System
Imports System.Xml.Linq
Imports System.DateTime


Imports System.Math

Imports WELNONOFRW.FRW
Imports WELNONO.DAL_Loans

Namespace OM_Loans
    Partial Public Class OM_PartialClosure
#Region "Fields"

        ''' <summary>
        ''' Report code set by Fnprint ("CHP", "DISP" or "VCH") and passed to FnGetParamByOrder and
        ''' ViewReport; as a field it keeps its last value between calls.
        ''' </summary>
        Dim StrRptCode As Object

#End Region


#Region "Constructor & Other Functions"

        ''' <summary>
        ''' Returns the StrErr array: element 0 is "-1" or "0" and element 1 normally holds the
        ''' rebuilt screen XML. If strBsnsXML is empty the body is skipped and the array comes back
        ''' with its elements unset (Nothing).
        ''' </summary>
        Private Function Fnprint(ByVal strXML As String, ByVal AllowOverride As Boolean)
            Dim strParamNames() As String
            Dim StrParamVal(3) As String
            Dim strTblName() As String
            Dim strRptURL As String = ""
            Dim strProServ, StrErr(2) As String
            Dim dsgrtreac As New DataSet
            Try
                ' Fills ColnEntVar and dsLon from the incoming XML; every later step reads dsLon,
                ' so this must run first.
                objXMLMsg.FuncGetXMLString(strXML, ColnEntVar, dsLon, StrErrMsg, XMLSchema)
                Dim intRow, intRows As Integer
                Dim strParamName() As String
                If strBsnsXML <> "" Then
                    dsgrtreac = objTdll.FnXMLToDS(strBsnsXML, "")
                    ' strProServ keeps the grid in element form; it is sent to the report data
                    ' lookups and becomes the value of any "X" report parameter.
                    strProServ = objTdll.FnXMLInEltFrmt(dsgrtreac)
                    strConn = objBConfg.GetCnStr
                    ' The connection is keyed by strUniqueID, and every later objTxn call uses the
                    ' same key to reach it.
                    objTxn.FuncCreateConnection(strUniqueID, strConn)
                    Dim dsAdhoc As New System.Data.DataSet
                    ' When BOXML is empty, dsAdhoc stays a DataSet with no tables, and the screen
                    ' branch below checks for that with Tables.Count.
                    If dsLon.Tables("TBLCONTROL").Rows(0)("BOXML") <> "" Then

                        dsAdhoc = objTdll.FnXMLToDS(dsLon.Tables("TBLCONTROL").Rows(0)("BOXML"), "")

                    End If
                    StrParamVal(0) = "-1"
                    ScrXmlCaption = _ScrXmlCaption
                    StrtblNm = "LON_tInstLdgrHdr"
                    Dim BRXML As String
                    ' Escaped brackets, including double-escaped "&amp;lt;" forms, are turned back
                    ' into markup, and the whole text is wrapped in a single MAINTAG root before
                    ' validation.
                    BRXML = strXML.Replace("&lt;", "<")
                    BRXML = BRXML.Replace("&gt;", ">")
                    BRXML = BRXML.Replace("&amp;gt;", ">")
                    BRXML = BRXML.Replace("&amp;lt;", "<")
                    BRXML = "<MAINTAG>" & BRXML & "</MAINTAG>"
                    ' A result of "-1" in element 0 means the rules passed; otherwise element 1
                    ' carries the message used in the final Else branch.
                    StrErr = ObjBRVal.FnBrValidation(strMnuId, BRXML, strOperation, strUniqueID, strLang, AllowOverride, _ScrXmlCaption, strLogDt, strUserID, "", "")
                    If StrErr(0) = "-1" Then
                        If strScrID = "LS85" Then
                            ' Reads the operation type and product for stroprID from the first
                            ' returned row, so an empty result would fail here.
                            StrErr = objDalTxn.FnSelOprtnType(strUniqueID, stroprID)
                            dsOprtn = objTdll.FnXMLToDS(StrErr(1), "")
                            OprtnType = dsOprtn.Tables(0).Rows(0)("OprtnType")
                            strPrdID = dsOprtn.Tables(0).Rows(0)("PrdID")
                            dsgrtreac = objTdll.FnXMLToDS(strBsnsXML, "")
                            ' Rows are handled top-down, so each Auto row reads its successor
                            ' before that row changes. For example, three consecutive Auto rows
                            ' with AutoCr 1, 2 and 3 end as 2, 3 and 3.
                            For intRow = 0 To dsgrtreac.Tables(0).Rows.Count - 1
                                ' An "Auto" row takes its AutoCr from the row after it; an Auto
                                ' row that is the last grid row keeps its own AutoCr.
                                If dsgrtreac.Tables(0).Rows(intRow)("Purpose") = "Auto" And intRow + 1 < dsgrtreac.Tables(0).Rows.Count Then
                                    dsgrtreac.Tables(0).Rows(intRow)("AutoCr") = dsgrtreac.Tables(0).Rows(intRow + 1)("AutoCr")
                                End If
                            Next
                            ' Writing the adjusted grid back into BOXML lets the XML rebuilt below
                            ' carry the new AutoCr values.
                            strBsnsXML = objTdll.FnDSToXML(dsgrtreac)
                            dsLon.Tables("TBLCONTROL").Rows(0)("BOXML") = strBsnsXML
                            ' A group ID of 1 is reset to 0 so the record goes down the insert
                            ' path. If the save fails, the rollback branch turns 0 back into 1.
                            If dsLon.Tables("LON_tInstLdgrHdr").Rows(0)("InsGrpID") = 1 Then
                                dsLon.Tables("LON_tInstLdgrHdr").Rows(0)("InsGrpID") = 0
                            End If
                            strXML = objXMLMsg.FuncSetXMLString(ColnEntVar, dsLon, StrErrMsg)
                            ' strTxnFlg "Y" tells the Catch block that a transaction is open and
                            ' must be rolled back.
                            objTxn.FuncBeginTransaction(strUniqueID, TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.TTRepeatableRead)
                            strTxnFlg = "Y"
                            ObjILP.ScrXmlCaption = ScrXmlCaption
                            If dsLon.Tables("LON_tInstLdgrHdr").Rows(0)("InsGrpID") = 0 Then
                                ' strAppTag "Y" later selects the P020 and P023 messages instead
                                ' of P001.
                                StrErr = ObjILP.FnInsertInstLdgrEntry(strUniqueID, strXML, "LON", "", AllowOverride, 0)
                                strAppTag = "Y"
                            Else
                                ' For an existing group outside modify mode ("M"), every grid row
                                ' is marked "U" and has its TxnID and FASTxnID cleared. The
                                ' columns are added first, so the assignments cannot fail for a
                                ' missing column.
                                If strOperation <> "M" Then
                                    Dim dsGran As New DataSet
                                    dsGran = objTdll.FnXMLToDS(strBsnsXML, "")
                                    If dsGran.Tables(0).Columns.Contains("TxnID") = False Then
                                        dsGran.Tables(0).Columns.Add("TxnID")
                                    End If
                                    If dsGran.Tables(0).Columns.Contains("FASTxnID") = False Then
                                        dsGran.Tables(0).Columns.Add("FASTxnID")
                                    End If
                                    If dsGran.Tables.Count <> 0 Then
                                        If dsGran.Tables(0).Rows.Count <> 0 Then
                                            For intRow = 0 To dsgrtreac.Tables(0).Rows.Count - 1
                                                dsGran.Tables(0).Rows(intRow)("GrdRecStatus") = "U"
                                                dsGran.Tables(0).Rows(intRow)("TxnID") = ""
                                                dsGran.Tables(0).Rows(intRow)("FASTxnID") = ""
                                            Next
                                        End If
                                    End If
                                    strBsnsXML = objTdll.FnDSToXML(dsGran)
                                    dsLon.Tables("TBLCONTROL").Rows(0)("BOXML") = strBsnsXML
                                    strXML = objXMLMsg.FuncSetXMLString(ColnEntVar, dsLon, StrErrMsg)
                                End If
                                StrErr = ObjILP.FnUpdateInstLdgrEntry(strUniqueID, strXML, "LON", "", AllowOverride, 0)
                            End If
                            ' On success element 1 holds the group number, which is kept in
                            ' intInsGrp. On failure element 1 is taken as the message.
                            If StrErr(0) = "-1" Then
                                StrErr(0) = "-1"
                                intInsGrp = CInt(StrErr(1))
                            Else
                                StrErr(0) = "0"
                                StrErrMsg = StrErr(1)
                            End If
                            ' The commit happens before the group number is written back into the
                            ' header, and that number fills the parameter of the P023 message.
                            If StrErr(0) = "-1" Then
                                objTxn.FuncCommitTransaction(strUniqueID)
                                dsLon.Tables("LON_tInstLdgrHdr").Rows(0)("InsGrpID") = intInsGrp
                                strMsgs = TTXMLMessage.clsXMLMessage.FnAssgnMsgParam(intInsGrp.ToString, objTdll.FNReadResource("P023", strLang, "MSG"))
                                If strAppTag = "Y" Then
                                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P020", "Process", objTdll.FNReadResource("P020", strLang, "MSG"), "")
                                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P023", "Process", strMsgs, "")
                                Else
                                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P001", "PROCESS", objTdll.FNReadResource("P001", strLang, "MSG"), "")
                                End If
                            Else
                                objTxn.FuncRollbackTransaction(strUniqueID)
                                If dsLon.Tables("LON_tInstLdgrHdr").Rows(0)("InsGrpID") = 0 Then
                                    dsLon.Tables("LON_tInstLdgrHdr").Rows(0)("InsGrpID") = 1
                                End If
                            End If
                            ' After a successful save, this fetches the records for the "CHP"
                            ' report. The first returned table is renamed ITEMDET in a DataSet
                            ' named NewDataSet and stamped with the group ID, then stored in
                            ' strProServ.
                            If StrErr(0) <> "0" Then

                                StrRptCode = "CHP"


                                StrErr = objDalTxn.Fn_LON_sGrtRecForChalln(strUniqueID, stroprID, strProServ)
                                If StrErr(0) <> "0" Then
                                    dsgrtreac = objTdll.FnXMLToDS(StrErr(1), "")
                                    dsgrtreac.DataSetName = "NewDataSet"
                                    dsgrtreac.Tables(0).TableName = "ITEMDET"
                                    If dsgrtreac.Tables(0).Columns.Contains("InsGrpId") = False Then
                                        dsgrtreac.Tables(0).Columns.Add(New DataColumn("InsGrpId"))
                                    End If
                                    dsgrtreac.Tables(0).Rows(0)("InsGrpId") = dsLon.Tables("LON_tInstLdgrHdr").Rows(0)("InsGrpID")
                                    strProServ = objTdll.FnDSToXML(dsgrtreac)
                                Else
                                    ' A "0" result leaves that status in StrErr, so the report
                                    ' step below is skipped and only the screen XML is returned.
                                    StrErr(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsLon, StrErrMsg)
                                End If
                            Else
                                StrErr(0) = "0"
                                StrErr(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsLon, StrErrMsg)
                            End If
                        ElseIf strScrID = "LS42" Or strScrID = "LS25" Or strScrID = "LS12" Then
                            Dim strchltxnamt, strtxnamt, stroptn As String

                            If dsAdhoc.Tables.Count > 0 Then

                                ' A row whose option is "TCSH" selects "DISP" and fetches voucher
                                ' data, while any other option selects "VCH" and stops the loop.
                                ' For example, row 0 with AOprtnID "193" and row 1 with option
                                ' "TCSH" gives "DISP", and with two rows the loop then exits.
                                For intAdhRow As Integer = 0 To dsAdhoc.Tables(0).Rows.Count - 1

                                    ' Operation 193 carries the amount, and its option is read
                                    ' from the row after it, or from this row when it is the
                                    ' last one.
                                    If dsAdhoc.Tables(0).Rows(intAdhRow)("AOprtnID") = "193" Then
                                        ' strchltxnamt takes the row's TxnAmount, while strtxnamt
                                        ' receives the operation ID "193" itself. Both are
                                        ' assigned only on a 193 row and stay Nothing until one is
                                        ' met.
                                        strchltxnamt = dsAdhoc.Tables(0).Rows(intAdhRow)("TxnAmount")
                                        strtxnamt = dsAdhoc.Tables(0).Rows(intAdhRow)("AOprtnID")
                                        If intAdhRow + 1 < dsAdhoc.Tables(0).Rows.Count Then
                                            stroptn = dsAdhoc.Tables(0).Rows(intAdhRow + 1)("Option")
                                        Else
                                            stroptn = dsAdhoc.Tables(0).Rows(intAdhRow)("Option")
                                        End If
                                    Else
                                        stroptn = dsAdhoc.Tables(0).Rows(intAdhRow)("Option")

                                    End If

                                    If stroptn = "TCSH" Then
                                        StrRptCode = "DISP"


                                        StrErr = objDalTxn.Fn_LON_sGetDisbVouchr(strUniqueID, strProServ, intInsGrp, strchltxnamt, strtxnamt)
                                        If StrErr(0) <> "0" Then
                                            dsgrtreac = objTdll.FnXMLToDS(StrErr(1), "")
                                            dsgrtreac.DataSetName = "NewDataSet"
                                            dsgrtreac.Tables(0).TableName = "ITEMDET"
                                            strProServ = objTdll.FnDSToXML(dsgrtreac)
                                        End If
                                        ' With exactly two rows the loop stops after the first
                                        ' "TCSH" hit. With more rows it goes on, so a later row
                                        ' can fetch again or switch the code to "VCH".
                                        If dsAdhoc.Tables(0).Rows.Count = 2 Then


                                            Exit For
                                        End If
                                    Else

                                        StrRptCode = "VCH"

                                        Exit For

                                    End If

                                Next


                            End If
                        End If
                        ' Any status other than "0" leads to report generation with the parameter
                        ' list defined for StrRptCode.
                        If StrErr(0) <> "0" Then
                            StrErr = objReports.FnGetParamByOrder(strUniqueID, StrRptCode)
                            If StrErr(0) = "-1" Then
                                Dim dsRepInfo As New DataSet
                                dsRepInfo = objTdll.FnXMLToDS(StrErr(1), "")
                                ReDim strParamNames(dsRepInfo.Tables(0).Rows.Count() - 1)
                                ReDim strTblName(dsRepInfo.Tables(0).Rows.Count() - 1)
                                ReDim strParamName(dsRepInfo.Tables(0).Rows.Count() - 1)
                                For intRows = 0 To dsRepInfo.Tables(0).Rows.Count() - 1
                                    strParamNames(intRows) = dsRepInfo.Tables(0).Rows(intRows)("ParameterName")
                                    strTblName(intRows) = dsRepInfo.Tables(0).Rows(intRows)("ParamTblName")
                                    strParamName(intRows) = dsRepInfo.Tables(0).Rows(intRows)("ParameterField")
                                    Dim strParamSection As String
                                    strParamSection = dsRepInfo.Tables(0).Rows(intRows)("ParamSection")
                                    ' "D" takes a dsLon field through FnGetFldValues, "H" an
                                    ' entity variable, "X" the strProServ XML and "V" the stored
                                    ' ParamValue; any other section leaves the bare name. For
                                    ' example, name "p_Grp" with section "D" and InsGrpID 42 gives
                                    ' "p_Grp=42".
                                    If strParamSection = "D" Then
                                        strParamNames(intRows) = strParamNames(intRows) & "=" & FnGetFldValues(dsLon, strTblName(intRows), strParamName(intRows))
                                    ElseIf strParamSection = "H" Then
                                        strParamNames(intRows) = strParamNames(intRows) & "=" & objBnkSysGen.FnRtnEntColValue(ColnEntVar, strParamName(intRows))
                                    ElseIf strParamSection = "X" Then
                                        strParamNames(intRows) = strParamNames(intRows) & "=" & strProServ
                                    ElseIf strParamSection = "V" Then
                                        strParamNames(intRows) = strParamNames(intRows) & "=" & dsRepInfo.Tables(0).Rows(intRows)("ParamValue")
                                    End If
                                Next
                                ' The connection is closed before the report is produced; the
                                ' Finally block calls close again afterwards.
                                objTxn.FuncCloseConnection(strUniqueID)
                                strRptURL = objViewReport.ViewReport(strUniqueID, StrRptCode, strUserID, strParamNames, Nothing, Nothing)

                                StrErr(0) = "-1"
                                ' Putting the URL into TBLCONTROLDEF returns it to the caller
                                ' inside the screen XML.
                                dsLon.Tables("TBLCONTROLDEF").Rows(0)("URL") = strRptURL
                                StrErr(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsLon, StrErrMsg)
                            Else
                                StrErr(0) = "0"
                                ' V002 is reported when the report's parameter definition cannot
                                ' be read.
                                StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "V002", "Validation", objTdll.FNReadResource("V002", strLang, "MSG"), "")
                                StrErr(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsLon, StrErrMsg)
                            End If
                        End If

                    Else
                        ' On validation failure the rule engine's text in element 1 becomes the
                        ' message, and element 1 is replaced with the screen XML.
                        StrErr(0) = "0"
                        StrErrMsg = StrErr(1)
                        StrErr(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsLon, StrErrMsg)
                    End If


                End If
                Return StrErr
            Catch
                ' The rollback runs only when strTxnFlg shows a transaction was begun, and the
                ' bare Throw keeps the original exception.
                If strTxnFlg = "Y" Then
                    objTxn.FuncRollbackTransaction(strUniqueID)
                End If
                Throw
            Finally
                objTxn.FuncCloseConnection(strUniqueID)
            End Try
        End Function
        ''' <summary>
        ''' Returns the named field from the first row of the table whose name matches exactly. A
        ''' DBNull, empty or all-blank value becomes the literal text "Null". If no table matches it
        ''' returns Nothing, and a matching table with no rows throws.
        ''' </summary>
        Public Function FnGetFldValues(ByVal Ds As DataSet, ByVal TableName As String, ByVal FieldName As String) As String
            Try
                For i As Integer = 0 To Ds.Tables.Count - 1
                    If Ds.Tables(i).TableName = TableName Then
                        Dim FldValues
                        FldValues = Ds.Tables(i).Rows(0).Item(FieldName)
                        If IsDBNull(FldValues) OrElse Len(Trim(FldValues)) = 0 Then
                            FldValues = "Null"
                        End If
                        Return FldValues
                    End If
                Next
            Catch
                Throw
            End Try
        End Function
        ''' <summary>
        ''' Deletes the ledger entry group held in the intInsGrp field within one transaction. LS85
        ''' uses its own delete routine and other screens use the general ledger delete. Returns a
        ''' "-1"/"0" status and the screen XML.
        ''' </summary>
        Public Function FnDeleteFrmDB(ByVal strXml As String, Optional ByVal AllowOverride As Boolean = False) As String()
            Try
                Dim StrErr(2), strTemp(2) As String
                FnAsgnXMLToStrVar(strXml, ColnEntVar, dsLon)
                strConn = objBConfg.GetCnStr
                objTxn.FuncCreateConnection(strUniqueID, strConn)
                objTxn.FuncBeginTransaction(strUniqueID, TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.TTRepeatableRead)
                strTxnFlg = "Y"

                If strScrID = "LS85" Then
                    StrErr = objDalTxn.Fn_SAM_sIDHInstLdgr_ChalPrinDEL(strUniqueID, strOprBrID, intInsGrp, strBusnDt)
                Else
                    StrErr = ObjILP.FnDeleteInstLdgrEntry(strUniqueID, strOprBrID, strBusnDt, intInsGrp, "LON", "Y")

                End If
                If StrErr(0) = "-1" Then
                    objTxn.FuncCommitTransaction(strUniqueID)
                    strTemp(0) = "-1"
                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P002", "Process", objTdll.FNReadResource("P002", strLang, "MSG"), "")
                Else
                    objTxn.FuncRollbackTransaction(strUniqueID)
                    strTemp(0) = "0"
                    ' On failure the code in element 1 serves both as the message code and as the
                    ' resource key for its text.
                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, StrErr(1), "Process", objTdll.FNReadResource(StrErr(1), strLang, "MSG"), "")
                End If
                strTemp(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsLon, StrErrMsg)
                Return strTemp
            Catch
                If strTxnFlg = "Y" Then
                    objTxn.FuncRollbackTransaction(strUniqueID)
                End If
                Throw
            Finally
                objTxn.FuncCloseConnection(strUniqueID)
            End Try
        End Function

        ''' <summary>
        ''' Rebuilds dsLon and both parameter collections from scratch, then replaces dsLon with the
        ''' list result, so the screen data is gone after the call. Only "BSOPR" adds parameters;
        ''' "CY" and any other purpose send empty collections.
        ''' </summary>
        Public Function FnRtnListItem(ByVal strPurpose As String, ByVal strxml As String) As String
            Try

                dsLon = New DataSet
                colParam = New Collection
                colParamName = New Collection

                objXMLMsg.FuncGetXMLString(strxml, ColnEntVar, dsLon, StrErrMsg, XMLSchema)

                strUserID = objBnkSysGen.FnRtnEntColValue(ColnEntVar, "evUsrId")
                strMnuId = objBnkSysGen.FnRtnEntColValue(ColnEntVar, "evMnuId")
                strLogDate = objBnkSysGen.FnRtnEntColValue(ColnEntVar, "evDateTime")
                ' The key is plain concatenation; for example menu "LM42", user "U1" and time "T"
                ' give "LM42U1T".
                strUniqueID = strMnuId & strUserID & strLogDate

                Select Case strPurpose
                    Case "BSOPR"
                        colParam.Add(objBnkSysGen.FnRtnEntColValue(ColnEntVar, "EVMNUID"))
                        colParam.Add(objBnkSysGen.FnRtnEntColValue(ColnEntVar, "EVBRID"))
                        ' The operation ID parameter is always sent empty for this purpose.
                        colParam.Add("")
                        colParamName.Add("@p_MnuID")
                        colParamName.Add("@p_BrID")
                        colParamName.Add("@p_OprID")
                    Case "CY"

                End Select

                objBnkSys.FuncInitComp()
                dsLon = objBnkSys.FnRtnListItem(strUniqueID, strPurpose, colParam, colParamName)
                Return objTdll.FnDSToXML(dsLon)
            Catch
                Throw
            End Try

        End Function

#End Region

#Region "Common"
        ''' <summary>
        ''' Reads the ParentXML field into a new DataSet, with the schema inferred from the XML.
        ''' </summary>
        Private Function FnGetParentXmlInDS() As DataSet
            Try
                Dim dsParent As New DataSet
                Dim objTr As New System.IO.StringReader(ParentXML)
                dsParent.ReadXml(objTr, XmlReadMode.Auto)
                Return dsParent
            Catch
                Throw
            End Try
        End Function
        ''' <summary>
        ''' Removes the parent screen's unauthorised record, identified by the parent menu ID,
        ''' screen value and branch; the function itself returns Nothing.
        ''' </summary>
        Private Function FnDelParentFrmUnAuth()
            Try
                Dim dsParent As New DataSet
                Dim strRetVal(2) As String
                objApprval.FnDeleteUnAuth(strUniqueID, strParentMnuId, strPrntScrMVal, StrPrntBrID)
            Catch
                Throw
            End Try
        End Function

        ''' <summary>
        ''' Finds the current operation for the parent's product and account on this branch and
        ''' business date, then copies its ID and name into the header. A group ID of 0 switches the
        ''' screen to new mode ("N"); any other value is copied into the header. The parent lookup
        ''' runs before the Try, so failures there happen with no connection open.
        ''' </summary>
        Private Function FnGrabOprIdFrmPrnt(ByRef dsLon As DataSet)
            Dim dsParent As New DataSet
            Dim strAttr(2), strBussDate As String
            Dim strBrId As String

            dsParent = FnGetParentXmlInDS()
            strBrId = objBnkSysGen.FnRtnEntColValue(ColnEntVar, "evBrId")
            StrPrntPrdId = dsParent.Tables("LON_tInstEnt").Rows(0)("PrdID")
            StrPrntAcctID = dsParent.Tables("LON_tInstEnt").Rows(0)("AcctID")

            strBussDate = objBnkSysGen.FnRtnEntColValue(ColnEntVar, "evBusnsDt")
            Try
                strConn = objBConfg.GetCnStr
                objTxn.FuncCreateConnection(strUniqueID, strConn)

                strAttr = objDalTxn.Fn_LON_sSelOprtnIDFrmPrnt(strUniqueID, strBrId, StrPrntPrdId, StrPrntAcctID, strBussDate)
                ' Any result other than "-1" leaves dsLon unchanged.
                If strAttr(0) = "-1" Then
                    dsOprtn = objTdll.FnXMLToDS(strAttr(1), "")
                    dsLon.Tables("LON_tInstLdgrHdr").Rows(0)("OprID") = dsOprtn.Tables("Table").Rows(0)("OprtnID")
                    dsLon.Tables("LON_tInstLdgrHdr").Rows(0)("DOprID") = dsOprtn.Tables("Table").Rows(0)("OprtnName")
                    If dsOprtn.Tables("Table").Rows(0)("InsGrpID") = 0 Then
                        objBnkSysGen.FnChngEntColValues(ColnEntVar, "evOprtnTag", "N")
                        strOperation = "N"
                    Else
                        dsLon.Tables("LON_tInstLdgrHdr").Rows(0)("InsGrpID") = dsOprtn.Tables("Table").Rows(0)("InsGrpID")
                    End If
                End If
            Catch
                Throw
            Finally
                objTxn.FuncCloseConnection(strUniqueID)
            End Try
        End Function
#End Region

#Region "Prerequestites"
        ''' <summary>
        ''' Prepares a fresh page. It loads the XML, clears the record status and maps LS42 opened
        ''' under LM215 to menu LM42. It then sets the task names, pulls parent data for LS42 and
        ''' stamps the header with business date, branch and currency. Unless an exception occurs it
        ''' returns "-1" with the rebuilt XML.
        ''' </summary>
        Public Function FnInitPage(ByVal strXml As String, Optional ByVal AllowOverride As Boolean = False) As String()
            Dim StrErr(2) As String
            Try
                dsLon = New DataSet
                objXMLMsg.FuncGetXMLString(strXml, ColnEntVar, dsLon, StrErrMsg, XMLSchema)
                objBnkSysGen.FnChngEntColValues(ColnEntVar, "EVRECSTATUS", "")
                objXMLMsg.FuncSetXMLString(ColnEntVar, dsLon, StrErrMsg)
                strScrID = objBnkSysGen.FnRtnEntColValue(ColnEntVar, "evScrId")
                strMnuId = objBnkSysGen.FnRtnEntColValue(ColnEntVar, "evMnuId")
                If strScrID = "LS42" And strMnuId = "LM215" Then
                    objBnkSysGen.FnChngEntColValues(ColnEntVar, "evMnuId", "LM42")
                    strMnuId = "LM42"
                End If
                If strScrID = "LS42" Or strScrID = "LS90" Then
                    objBnkSysGen.FnChngEntColValues(ColnEntVar, "evTaskName", "TskDmdStrt|TskDmdStrtMnth")
                    ' The parent lookup runs only when a parent menu is set, because it reads
                    ' ParentXML.
                    If strScrID = "LS42" And _ParentMnuId <> "" Then
                        FnGrabOprIdFrmPrnt(dsLon)
                    End If
                End If
                If strScrID = "LS25" Or strScrID = "LS12" Then
                    ' LS25 and LS12 default the value date to the business date, and the
                    ' value-date task group runs only when an account is already present.
                    dsLon.Tables("LON_tInstLdgrHdr").Rows(0)("ValueDt") = objBnkSysGen.FnRtnEntColValue(ColnEntVar, "evBusnsDt")
                    If dsLon.Tables("LON_tInstLdgrHdr").Rows(0)("AcctID") <> "" Then
                        FnTaskGroup(dsLon, "TTDValueDt_TEXT ", "N"c, Nothing, Nothing, Nothing, Nothing, Nothing, False)
                    End If
                End If
                dsLon.Tables("LON_tInstLdgrHdr").Rows(0)("BusnDt") = objBnkSysGen.FnRtnEntColValue(ColnEntVar, "evBusnsDt")
                dsLon.Tables("LON_tInstLdgrHdr").Rows(0)("BrID") = objBnkSysGen.FnRtnEntColValue(ColnEntVar, "evBrId")
                dsLon.Tables("LON_tInstLdgrHdr").Rows(0)("CyID") = objBnkSysGen.FnRtnEntColValue(ColnEntVar, "evBrCyId")
                dsLon.Tables("TBLCONTROL").Rows(0)("OprBrID") = objBnkSysGen.FnRtnEntColValue(ColnEntVar, "evBrId")
                ' On these screens the loan amount always starts at "0".
                If strScrID = "LS42" Or strScrID = "LS92" Or strScrID = "LS90" Then
                    dsLon.Tables("LON_tInstEnt").Rows(0)("LnAmt") = "0"
                End If
                StrErr(0) = "-1"
                StrErr(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsLon, StrErrMsg)
                Return StrErr
            Catch
                Throw
            End Try
        End Function

#End Region

    End Class
End Namespace
