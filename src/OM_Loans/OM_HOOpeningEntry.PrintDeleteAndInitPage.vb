' Saves, deletes and prints installment ledger entries for a loan screen, and prepares the
' screen's starting data. Each public entry point parses the incoming screen XML into the shared
' dataset dsLon and the context collection ColnEntVar. It opens a connection keyed by strUniqueID,
' does its work, and serializes dsLon back into XML for the caller. Fnprint validates the data,
' saves the ledger for screen LS85 inside a transaction, picks a report code, builds the report
' parameters and stores the report URL in TBLCONTROLDEF. Results come back as string arrays where
' element 0 is "-1" for success or "0" for failure, and element 1 is the XML.
Imports TTDataAccess.FRW
Imports WELNONO.DAL_Loans

Imports WELNONO.BRValidation
Imports WELNONO.OM_Reports
Imports WELNONO.WELNONOGEN
Imports WELNONOFRW.FRW.TTXMLMessage
Imports WELNONO.DAL_Reports
Imports WELNONO.DAL_WELNONO
Imports WELNONOFRW.FRW.CBS_Config
Imports WELNONOFRW.FRW.TTUnAuthorized

Namespace OM_Loans
    Partial Public Class OM_HOOpeningEntry

#Region "LondataSetinfo"

#Region "Declarations"

#End Region

        ''' <summary>
        ''' Returns the status array (element 0 "-1" or "0", element 1 screen XML) without a
        ''' declared type. Callers see success only when validation passes and a report URL is
        ''' produced. A partial failure after a committed save can still return "0".
        ''' </summary>
        Private Function Fnprint(ByVal strXML As String, ByVal AllowOverride As Boolean)
            Try
                Dim strArrFields() As String
                Dim TempDs As DataSet
                Dim strURL, NewXml As String
                Dim rptParamVal(), rptStatus() As String

                ' These are three-element arrays (indices 0 to 2). If strBsnsXML is empty, the
                ' method skips all work and returns rptStatus with every element Nothing.
                rptStatus = New String(2) {}
                rptParamVal = New String(3) {}
                strArrFields = New String(2) {}
                strURL = ""
                Dim rptDs As New DataSet
                TempDs = New DataSet
                Dim param() As String = Nothing
                Dim paramnme() As String = Nothing
                Dim paramTable() As String = Nothing

                ' Parses strXML into ColnEntVar and dsLon. The shared fields read below, such as
                ' strScrID, stroprID and strBsnsXML, must already hold the values for this
                ' request.
                objXMLMsg.FuncGetXMLString(strXML, ColnEntVar, dsLon, StrErrMsg, XMLSchema)
                If strBsnsXML <> "" Then
                    TempDs = objTdll.FnXMLToDS(strBsnsXML, "")
                    ' NewXml is the element-format copy of the business rows. The challan and
                    ' voucher lookups take it as input, then overwrite it with their output, and
                    ' it finally feeds any "X" report parameter.
                    NewXml = objTdll.FnXMLInEltFrmt(TempDs)
                    strConn = objBConfg.GetCnStr
                    ' The connection opened here is closed in the Finally block, so every exit
                    ' path releases it.
                    objTxn.FuncCreateConnection(strUniqueID, strConn)

                    Dim rptDs1 As New DataSet

                    ' BOXML carries the grid rows as XML. When it is blank, rptDs1 has no tables
                    ' and the LS42/LS25/LS12 branch below does nothing.
                    If dsLon.Tables("TBLCONTROL").Rows(0)("BOXML") <> "" Then
                        rptDs1 = objTdll.FnXMLToDS(dsLon.Tables("TBLCONTROL").Rows(0)("BOXML"), "")
                    End If

                    rptParamVal(0) = "-1"
                    ScrXmlCaption = _ScrXmlCaption
                    StrtblNm = "LON_tInstLdgrHdr"
                    Dim strtest As String

                    ' Escaped markup inside strXML is turned back into real tags. The result is
                    ' wrapped in a single MAINTAG root so the validator receives one well-formed
                    ' document.
                    strtest = strXML.Replace("&lt;", "<")
                    strtest = strtest.Replace("&gt;", ">")
                    ' "&amp;gt;" does not contain "&gt;", so it survives the two earlier
                    ' replacements and is collapsed to ">" here in one step.
                    strtest = strtest.Replace("&amp;gt;", ">")
                    strtest = strtest.Replace("&amp;lt;", "<")
                    strtest = "<MAINTAG>" & strtest & "</MAINTAG>"
                    ' The validator returns "-1" when the data passes. Otherwise element 1 holds
                    ' the message that becomes StrErrMsg in the final Else.
                    rptStatus = ObjBRVal.FnBrValidation(strMnuId, strtest, strOperation, strUniqueID, strLang, AllowOverride, _ScrXmlCaption, strLogDt, strUserID, "", "")
                    If rptStatus(0) = "-1" Then
                        ' Screen LS85 saves the ledger entry before printing, so the report can
                        ' show the saved group ID.
                        If strScrID = "LS85" Then
                            ' rptStatus is reused for the operation lookup, and its status is not
                            ' checked. The first row of the result supplies OprtnType and
                            ' strPrdID.
                            rptStatus = objDalTxn.FnSelOprtnType(strUniqueID, stroprID)
                            dsOprtn = objTdll.FnXMLToDS(rptStatus(1), "")
                            OprtnType = dsOprtn.Tables(0).Rows(0)("OprtnType")
                            strPrdID = dsOprtn.Tables(0).Rows(0)("PrdID")

                            TempDs = objTdll.FnXMLToDS(strBsnsXML, "")
                            Dim intcunt As Integer
                            For intcunt = 0 To TempDs.Tables(0).Rows.Count - 1
                                ' An Auto row takes its AutoCr from the row after it, when there
                                ' is one. An Auto row in last position keeps its own AutoCr.
                                If TempDs.Tables(0).Rows(intcunt)("Purpose") = "Auto" Then
                                    If intcunt + 1 < TempDs.Tables(0).Rows.Count Then
                                        TempDs.Tables(0).Rows(intcunt)("AutoCr") = TempDs.Tables(0).Rows(intcunt + 1)("AutoCr")
                                    End If
                                End If
                            Next
                            ' The adjusted rows go back into strBsnsXML and BOXML so that the
                            ' serialization below passes them to the ledger call.
                            strBsnsXML = objTdll.FnDSToXML(TempDs)
                            dsLon.Tables("TBLCONTROL").Rows(0)("BOXML") = strBsnsXML

                            ' A group ID of 1 is reset to 0 so the insert path is taken. If the
                            ' save fails, the rollback branch turns 0 back into 1.
                            If dsLon.Tables("LON_tInstLdgrHdr").Rows(0)("InsGrpID") = 1 Then
                                dsLon.Tables("LON_tInstLdgrHdr").Rows(0)("InsGrpID") = 0
                            End If

                            ' dsLon is serialized again after the changes above, so the ledger
                            ' procedures receive the updated header and grid.
                            strXML = objXMLMsg.FuncSetXMLString(ColnEntVar, dsLon, StrErrMsg)
                            objTxn.FuncBeginTransaction(strUniqueID, TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.ReadCommitted)
                            ' The flag lets the Catch block roll back a transaction that was
                            ' started but not finished.
                            strTxnFlg = "Y"


                            ObjILP.ScrXmlCaption = ScrXmlCaption
                            ' A zero group ID means a new entry and goes through the insert
                            ' procedure. strAppTag set to "Y" later selects the P020 and P023
                            ' success messages.
                            If dsLon.Tables("LON_tInstLdgrHdr").Rows(0)("InsGrpID") = 0 Then
                                strArrFields = ObjILP.FnInsertInstLdgrEntry(strUniqueID, strXML, "LON", "", AllowOverride, 0)
                                strAppTag = "Y"
                            Else
                                ' Outside operation "M", every grid row is sent as an update with
                                ' blank TxnID and FASTxnID. The two columns are added first if the
                                ' XML lacks them. The loop bound comes from TempDs, which
                                ' strBsnsXML was built from, so the row counts match.
                                If strOperation <> "M" Then
                                    Dim TempDs3 As New DataSet
                                    TempDs3 = objTdll.FnXMLToDS(strBsnsXML, "")
                                    If Not TempDs3.Tables(0).Columns.Contains("TxnID") Then
                                        TempDs3.Tables(0).Columns.Add("TxnID")
                                    End If

                                    If Not TempDs3.Tables(0).Columns.Contains("FASTxnID") Then
                                        TempDs3.Tables(0).Columns.Add("FASTxnID")
                                    End If
                                    If TempDs3.Tables.Count <> 0 Then
                                        If TempDs3.Tables(0).Rows.Count <> 0 Then
                                            For introw As Integer = 0 To TempDs.Tables(0).Rows.Count - 1
                                                TempDs3.Tables(0).Rows(introw)("GrdRecStatus") = "U"
                                                TempDs3.Tables(0).Rows(introw)("TxnID") = ""
                                                TempDs3.Tables(0).Rows(introw)("FASTxnID") = ""
                                            Next
                                        End If
                                    End If
                                    dsLon.Tables("TBLCONTROL").Rows(0)("BOXML") = objTdll.FnDSToXML(TempDs3)
                                    strXML = objXMLMsg.FuncSetXMLString(ColnEntVar, dsLon, StrErrMsg)
                                End If

                                strArrFields = ObjILP.FnUpdateInstLdgrEntry(strUniqueID, strXML, "LON", "", AllowOverride, 0)
                            End If
                            ' The status is normalized here: any result other than "-1" becomes
                            ' "0" and its element 1 is kept as the error text. On success, element
                            ' 1 is the new group ID.
                            If strArrFields(0) = "-1" Then
                                strArrFields(0) = "-1"
                                intInsGrp = strArrFields(1)
                            Else
                                strArrFields(0) = "0"
                                StrErrMsg = strArrFields(1)
                            End If
                            If strArrFields(0) = "-1" Then
                                ' After the commit, the header takes the new group ID, and the
                                ' P023 message gets that ID placed into its parameter. For
                                ' example, a group ID of 57 produces P023 carrying 57.
                                objTxn.FuncCommitTransaction(strUniqueID)
                                dsLon.Tables("LON_tInstLdgrHdr").Rows(0)("InsGrpID") = intInsGrp
                                strMsgs = WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage.FnAssgnMsgParam(intInsGrp.ToString, objTdll.FNReadResource("P023", strLang, "MSG"))


                                ' When strAppTag is "Y" (set on the insert path), P020 and P023
                                ' are appended. Otherwise the generic P001 message is used.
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


                            ' After a successful save, the challan data for report "CHP" is
                            ' fetched into rptStatus. A "0" from this lookup, or a failed save,
                            ' leaves rptStatus(0) at "0", so the report step below is skipped and
                            ' only the screen XML is returned.
                            If strArrFields(0) <> "0" Then
                                StrRptCode = "CHP"
                                rptStatus = objDalTxn.Fn_LON_sGrtRecForChalln(strUniqueID, stroprID, NewXml)
                                If rptStatus(0) <> "0" Then
                                    TempDs = objTdll.FnXMLToDS(rptStatus(1), "")
                                    ' The lookup result is renamed to NewDataSet/ITEMDET, and the
                                    ' first row is stamped with the header's group ID. This lets
                                    ' the report reach it through NewXml.
                                    TempDs.DataSetName = "NewDataSet"
                                    TempDs.Tables(0).TableName = "ITEMDET"
                                    If Not TempDs.Tables(0).Columns.Contains("InsGrpId") Then
                                        TempDs.Tables(0).Columns.Add(New DataColumn("InsGrpId"))
                                    End If
                                    TempDs.Tables(0).Rows(0)("InsGrpId") = dsLon.Tables("LON_tInstLdgrHdr").Rows(0)("InsGrpID")
                                    NewXml = objTdll.FnDSToXML(TempDs)
                                Else
                                    rptStatus(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsLon, StrErrMsg)
                                End If

                            Else
                                rptStatus(0) = "0"
                                rptStatus(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsLon, StrErrMsg)
                            End If
                        ElseIf strScrID = "LS42" Or strScrID = "LS25" Or strScrID = "LS12" Then
                            If rptDs1.Tables.Count > 0 Then
                                For intCount As Integer = 0 To rptDs1.Tables(0).Rows.Count - 1
                                    Dim TxnAmt As String
                                    Dim AOprID As String
                                    Dim strchrgbly As String
                                    ' For operation "193", the amount and operation ID come from
                                    ' this row, and the charge option is read from the next row,
                                    ' or from this row when it is the last one.
                                    If rptDs1.Tables(0).Rows(intCount)("AOprtnID") = "193" Then
                                        TxnAmt = rptDs1.Tables(0).Rows(intCount)("TxnAmount")
                                        AOprID = rptDs1.Tables(0).Rows(intCount)("AOprtnID")
                                        If intCount + 1 < rptDs1.Tables(0).Rows.Count Then
                                            strchrgbly = rptDs1.Tables(0).Rows(intCount + 1)("Option")
                                        Else
                                            strchrgbly = rptDs1.Tables(0).Rows(intCount)("Option")
                                        End If
                                    Else
                                        strchrgbly = rptDs1.Tables(0).Rows(intCount)("Option")
                                    End If

                                    If strchrgbly = "TCSH" Then
                                        StrRptCode = "DISP"
                                        ' The voucher lookup receives the current NewXml, the
                                        ' group ID in intInsGrp, and the amount and operation
                                        ' captured from an operation "193" row.
                                        rptStatus = objDalTxn.Fn_LON_sGetDisbVouchr(strUniqueID, NewXml, intInsGrp, TxnAmt, AOprID)

                                        If rptStatus(0) <> "0" Then
                                            TempDs = objTdll.FnXMLToDS(rptStatus(1), "")
                                            TempDs.DataSetName = "NewDataSet"
                                            TempDs.Tables(0).TableName = "ITEMDET"
                                            NewXml = objTdll.FnDSToXML(TempDs)
                                        End If
                                        ' With exactly two grid rows, only the first row is
                                        ' handled. For example, a "193" row for 500 followed by a
                                        ' "TCSH" row produces one "DISP" lookup for 500 and then
                                        ' stops. With more rows, the loop goes on to the next row.
                                        If rptDs1.Tables(0).Rows.Count = 2 Then
                                            Exit For
                                        End If
                                    Else
                                        StrRptCode = "VCH"
                                        Exit For
                                    End If

                                Next
                            End If
                        End If

                        ' Report parameters are read in order for StrRptCode. Each becomes a
                        ' "name=value" string taken from the section code: D reads a dsLon field,
                        ' H reads the context collection, X is NewXml, and V is the stored
                        ' ParamValue. An unknown section leaves the bare name.
                        If rptStatus(0) <> "0" Then
                            rptStatus = objReports.FnGetParamByOrder(strUniqueID, StrRptCode)
                            If rptStatus(0) = "-1" Then
                                rptDs = objTdll.FnXMLToDS(rptStatus(1), "")

                                ' The arrays are sized to the parameter count. A report with no
                                ' parameter rows gets empty arrays, with an upper bound of -1.
                                ReDim param(rptDs.Tables(0).Rows.Count - 1)
                                ReDim paramnme(rptDs.Tables(0).Rows.Count - 1)
                                ReDim paramTable(rptDs.Tables(0).Rows.Count - 1)
                                Dim intParam As Integer
                                For intParam = 0 To rptDs.Tables(0).Rows.Count - 1
                                    param(intParam) = rptDs.Tables(0).Rows(intParam)("ParameterName")
                                    paramTable(intParam) = rptDs.Tables(0).Rows(intParam)("ParamTblName")
                                    paramnme(intParam) = rptDs.Tables(0).Rows(intParam)("ParameterField")
                                    Dim strParamSection As String
                                    strParamSection = rptDs.Tables(0).Rows(intParam)("ParamSection")
                                    If strParamSection = "D" Then
                                        ' For example, a parameter p_Grp in section D pointing at
                                        ' LON_tInstLdgrHdr.InsGrpID with value 42 becomes
                                        ' "p_Grp=42". A blank value becomes "p_Grp=Null".
                                        param(intParam) = param(intParam) & "=" & FnGetFldValues(dsLon, paramTable(intParam), paramnme(intParam))
                                    ElseIf strParamSection = "H" Then
                                        param(intParam) = param(intParam) & "=" & objBnkSysGen.FnRtnEntColValue(ColnEntVar, paramnme(intParam))
                                    ElseIf strParamSection = "X" Then
                                        param(intParam) = param(intParam) & "=" & NewXml
                                    ElseIf strParamSection = "V" Then
                                        param(intParam) = param(intParam) + "=" + rptDs.Tables(0).Rows(intParam)("ParamValue")
                                    End If
                                Next
                                ' The connection is released before the report is rendered. The
                                ' Finally block calls close again on the same key.
                                objTxn.FuncCloseConnection(strUniqueID)
                                strURL = objViewReport.ViewReport(strUniqueID, StrRptCode, strUserID, param, Nothing, Nothing)
                                rptStatus(0) = "-1"
                                ' The URL goes into the TBLCONTROLDEF row, so it reaches the
                                ' caller inside the serialized XML in element 1.
                                dsLon.Tables("TBLCONTROLDEF").Rows(0)("URL") = strURL
                                rptStatus(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsLon, StrErrMsg)

                            Else
                                ' A failed parameter lookup is reported with the V002 validation
                                ' message instead of a URL.
                                rptStatus(0) = "0"
                                StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "V002", "Validation", objTdll.FNReadResource("V002", strLang, "MSG"), "")
                                rptStatus(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsLon, StrErrMsg)
                            End If
                        End If
                    Else
                        ' When validation fails, nothing is saved or printed, and the validator's
                        ' message is returned inside the screen XML.
                        rptStatus(0) = "0"
                        StrErrMsg = rptStatus(1)
                        rptStatus(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsLon, StrErrMsg)
                    End If
                End If
                Return rptStatus
            Catch ex As Exception
                ' The rollback happens only once a transaction has been started in this flow. The
                ' exception is then rethrown unchanged.
                If strTxnFlg = "Y" Then
                    objTxn.FuncRollbackTransaction(strUniqueID)
                End If
                Throw
            Finally
                objTxn.FuncCloseConnection(strUniqueID)
            End Try

        End Function
        ''' <summary>
        ''' This returns the first-row value of the field in the named table. A blank or null value becomes
        ''' the text "Null" for the report parameter. If no table matches, the result is Nothing,
        ''' and a matching table with no rows throws.
        ''' </summary>
        Function FnGetFldValues(ByVal Ds As DataSet, ByVal TableName As String, ByVal FieldName As String) As String
            Try
                Dim intCount As Integer
                Dim ItmVl As Object
                For intCount = 0 To Ds.Tables.Count - 1
                    If Ds.Tables(intCount).TableName = TableName Then
                        ItmVl = Ds.Tables(intCount).Rows(0)(FieldName)
                        If IsDBNull(ItmVl) OrElse Len(Trim(ItmVl)) = 0 Then
                            ItmVl = "Null"
                        End If
                        ' The search stops at the first table whose name matches exactly.
                        FnGetFldValues = ItmVl : Exit For
                    End If
                Next
            Catch ex As Exception
                Throw
            End Try
        End Function

        ''' <summary>
        ''' Deletes the ledger entry identified by strOprBrID, intInsGrp and strBusnDt inside one
        ''' transaction. It returns "-1" or "0" in element 0 and the screen XML with the outcome
        ''' message in element 1.
        ''' </summary>
        Public Function FnDeleteFrmDB(ByVal strXml As String, Optional ByVal AllowOverride As Boolean = False) As String()
            Try
                Dim strArrFields(2) As String
                Dim returnStrArr(2) As String

                ' The incoming XML is loaded into ColnEntVar and dsLon before the connection
                ' opens. The delete calls below read the shared fields this helper sets.
                FnAsgnXMLToStrVar(strXml, ColnEntVar, dsLon)
                strConn = objBConfg.GetCnStr
                objTxn.FuncCreateConnection(strUniqueID, strConn)
                objTxn.FuncBeginTransaction(strUniqueID, TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.ReadCommitted)
                strTxnFlg = "Y"
                ' Screen LS85 uses its own challan delete procedure. Other screens use the generic
                ' ledger delete for module "LON".
                If strScrID = "LS85" Then
                    strArrFields = objDalTxn.Fn_SAM_sIDHInstLdgr_ChalPrinDEL(strUniqueID, strOprBrID, intInsGrp, strBusnDt)
                Else
                    strArrFields = ObjILP.FnDeleteInstLdgrEntry(strUniqueID, strOprBrID, strBusnDt, intInsGrp, "LON", "Y")
                End If
                If strArrFields(0) = "-1" Then
                    objTxn.FuncCommitTransaction(strUniqueID)
                    returnStrArr(0) = "-1"
                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P002", "Process", objTdll.FNReadResource("P002", strLang, "MSG"), "")
                Else
                    objTxn.FuncRollbackTransaction(strUniqueID)
                    returnStrArr(0) = "0"
                    ' On failure, element 1 of the delete result serves both as the message code
                    ' and as the resource key for its text.
                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, strArrFields(1), "Process", objTdll.FNReadResource(strArrFields(1), strLang, "MSG"), "")
                End If
                returnStrArr(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsLon, StrErrMsg)
                Return returnStrArr
            Catch ex As Exception
                If strTxnFlg = "Y" Then
                    objTxn.FuncRollbackTransaction(strUniqueID)
                End If
                Throw
            Finally
                objTxn.FuncCloseConnection(strUniqueID)
            End Try
        End Function


        ''' <summary>
        ''' Returns list items for a dropdown as XML. The shared dsLon and parameter collections are
        ''' rebuilt on each call, so earlier list data is discarded.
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
                ' The unique ID is a plain concatenation of menu, user and log time. For example,
                ' menu "LM42", user "U1" and time "T9" give "LM42U1T9".
                strUniqueID = strMnuId & strUserID & strLogDate
                Select Case strPurpose
                    ' Purpose "BSOPR" sends three positional parameters, paired by order with the
                    ' three names: menu, branch and a blank operation ID. "CY" and any other
                    ' purpose send none.
                    Case "BSOPR"
                        colParam.Add(objBnkSysGen.FnRtnEntColValue(ColnEntVar, "EVMNUID"))
                        colParam.Add(objBnkSysGen.FnRtnEntColValue(ColnEntVar, "EVBRID"))
                        colParam.Add("")
                        colParamName.Add("@p_MnuID")
                        colParamName.Add("@p_BrID")
                        colParamName.Add("@p_OprID")
                    Case "CY"
                End Select
                objBnkSys.FuncInitComp()
                dsLon = objBnkSys.FnRtnListItem(strUniqueID, strPurpose, colParam, colParamName)
                Return objTdll.FnDSToXML(dsLon)

            Catch ex As Exception
                Throw
            End Try
        End Function

#End Region

#Region "Newly Added and changed codes"

        ''' <summary>
        ''' Reads ParentXML into a new DataSet, with XmlReadMode.Auto inferring a schema when the
        ''' XML has none.
        ''' </summary>
        Private Function FnGetParentXmlInDS() As DataSet
            Try
                Dim objParentDs As New DataSet
                Dim sr As New System.IO.StringReader(ParentXML)
                objParentDs.ReadXml(sr, System.Data.XmlReadMode.Auto)
                Return objParentDs

            Catch ex As Exception
                Throw
            End Try

        End Function

        ''' <summary>
        ''' Asks objApprval to delete the parent screen's record, keyed by strParentMnuId,
        ''' strPrntScrMVal and StrPrntBrID. The function returns no value.
        ''' </summary>
        Private Function FnDelParentFrmUnAuth()
            Try
                Dim ds As New DataSet
                Dim sDelStatus() As String = New String(2) {}
                objApprval.FnDeleteUnAuth(strUniqueID, strParentMnuId, strPrntScrMVal, StrPrntBrID)

            Catch ex As Exception
                Throw
            End Try

        End Function

        ''' <summary>
        ''' The dsLon parameter hides the shared field of the same name. FnInitPage passes the field
        ''' itself, so the changes land in the shared dataset.
        ''' </summary>
        Private Function FnGrabOprIdFrmPrnt(ByRef dsLon As DataSet)
            Dim str(2) As String
            Dim Ds As New DataSet
            Dim strPrntBrnchID, strPrntSysDate As String

            Ds = FnGetParentXmlInDS()
            strPrntBrnchID = objBnkSysGen.FnRtnEntColValue(ColnEntVar, "evBrId")
            ' The parent's product and account come from the first LON_tInstEnt row. This read
            ' happens before the connection opens, so it needs no cleanup if it throws.
            StrPrntPrdId = Ds.Tables("LON_tInstEnt").Rows(0)("PrdID")
            StrPrntAcctID = Ds.Tables("LON_tInstEnt").Rows(0)("AcctID")
            strPrntSysDate = objBnkSysGen.FnRtnEntColValue(ColnEntVar, "evBusnsDt")
            Try
                strConn = objBConfg.GetCnStr
                objTxn.FuncCreateConnection(strUniqueID, strConn)
                str = objDalTxn.Fn_LON_sSelOprtnIDFrmPrnt(strUniqueID, strPrntBrnchID, StrPrntPrdId, StrPrntAcctID, strPrntSysDate)
                ' On a successful lookup, the operation ID and name are copied into the header. A
                ' parent group ID of 0 switches the screen to a new entry ("N"). Otherwise the
                ' parent's group ID is carried over, so a later save updates that group.
                If str(0) = "-1" Then
                    dsOprtn = objTdll.FnXMLToDS(str(1), "")
                    dsLon.Tables("LON_tInstLdgrHdr").Rows(0)("OprID") = dsOprtn.Tables("Table").Rows(0)("OprtnID")
                    dsLon.Tables("LON_tInstLdgrHdr").Rows(0)("DOprID") = dsOprtn.Tables("Table").Rows(0)("OprtnName")
                    If dsOprtn.Tables("Table").Rows(0)("InsGrpID") = 0 Then
                        objBnkSysGen.FnChngEntColValues(ColnEntVar, "evOprtnTag", "N")
                        strOperation = "N"
                    Else
                        dsLon.Tables("LON_tInstLdgrHdr").Rows(0)("InsGrpID") = dsOprtn.Tables("Table").Rows(0)("InsGrpID")
                    End If
                End If
                ' Exit Function still runs the Finally block, so the connection is closed.
                Exit Function
            Catch ex As Exception
                Throw
            Finally
                objTxn.FuncCloseConnection(strUniqueID)
            End Try

        End Function

        ''' <summary>
        ''' Loads the screen XML, clears the record status, and fills the header defaults from the
        ''' context before returning "-1" and the serialized dataset.
        ''' </summary>
        Public Function FnInitPage(ByVal strXml As String, Optional ByVal AllowOverride As Boolean = False) As String()
            Dim sarr(2) As String
            Try
                dsLon = New DataSet
                objXMLMsg.FuncGetXMLString(strXml, ColnEntVar, dsLon, StrErrMsg, XMLSchema)
                objBnkSysGen.FnChngEntColValues(ColnEntVar, "EVRECSTATUS", "")
                objXMLMsg.FuncSetXMLString(ColnEntVar, dsLon, StrErrMsg)
                strScrID = objBnkSysGen.FnRtnEntColValue(ColnEntVar, "evScrId")
                strMnuId = objBnkSysGen.FnRtnEntColValue(ColnEntVar, "evMnuId")

                ' Menu LM215 on screen LS42 is remapped to LM42 in both the context and strMnuId,
                ' so later calls see one menu ID.
                If strScrID = "LS42" And strMnuId = "LM215" Then
                    objBnkSysGen.FnChngEntColValues(ColnEntVar, "evMnuId", "LM42")
                    strMnuId = "LM42"
                End If
                If strScrID = "LS42" Or strScrID = "LS90" Then
                    objBnkSysGen.FnChngEntColValues(ColnEntVar, "evTaskName", "TskDmdStrt|TskDmdStrtMnth")
                    ' Only LS42 screens opened from a parent menu take their operation, and
                    ' possibly group ID, from the parent's record.
                    If strScrID = "LS42" And _ParentMnuId <> "" Then
                        FnGrabOprIdFrmPrnt(dsLon)
                    End If
                End If

                If strScrID = "LS25" Or strScrID = "LS12" Then
                    ' Screens LS25 and LS12 default the value date to the business date. When an
                    ' account is already chosen, the value-date task group runs so dependent
                    ' fields are refreshed.
                    dsLon.Tables("LON_tInstLdgrHdr").Rows(0)("ValueDt") = objBnkSysGen.FnRtnEntColValue(ColnEntVar, "evBusnsDt")
                    If dsLon.Tables("LON_tInstLdgrHdr").Rows(0)("AcctID") <> "" Then
                        FnTaskGroup(dsLon, "TTDValueDt_TEXT ", "N"c, Nothing, Nothing, Nothing, Nothing, Nothing, False)
                    End If
                End If

                ' Business date, branch and currency are copied from the context into the header
                ' on every screen. The control row gets the same branch as the operating branch.
                dsLon.Tables("LON_tInstLdgrHdr").Rows(0)("BusnDt") = objBnkSysGen.FnRtnEntColValue(ColnEntVar, "evBusnsDt")
                dsLon.Tables("LON_tInstLdgrHdr").Rows(0)("BrID") = objBnkSysGen.FnRtnEntColValue(ColnEntVar, "evBrId")
                dsLon.Tables("LON_tInstLdgrHdr").Rows(0)("CyID") = objBnkSysGen.FnRtnEntColValue(ColnEntVar, "evBrCyId")
                dsLon.Tables("TBLCONTROL").Rows(0)("OprBrID") = objBnkSysGen.FnRtnEntColValue(ColnEntVar, "evBrId")
                If strScrID = "LS42" Or strScrID = "LS92" Or strScrID = "LS90" Then
                    dsLon.Tables("LON_tInstEnt").Rows(0)("LnAmt") = "0"
                End If
                sarr(0) = "-1"
                sarr(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsLon, StrErrMsg)
                Return sarr
            Catch ex As Exception
                Throw
            End Try
        End Function
#End Region

    End Class
End Namespace
