' Serves one data-entry screen by parsing an incoming XML message into a DataSet (dsOM) and a
' collection of event values (ColnEntVar), then running a fetch, save, delete, approve or reject
' against the data layer. Each public entry point returns a three-element string array: slot 0
' carries a status and slot 1 carries reply XML rebuilt from dsOM, ColnEntVar and the accumulated
' message text. Each public method re-parses its message into the shared fields and rebuilds
' strUnqID from the user, menu and date-time values. That id keys every connection and transaction
' call on objTxn. The private helpers read these same fields, so they depend on an earlier call
' having filled them. Saves also write entries through objUnAuth, alongside the table change, and
' the result of each step picks a message code whose text is read from resources in strLang.
Imports System.Xml
Imports TTDataAccess.FRW.TTDataAccess
Namespace OM_INTACCTS
Public Class OM_Topscores
    Dim objseq As New WELNONOFRW.FRW.TTSeqCreator.DAComCon_SeqCreator
    Dim objAdds As New DAL_Address
    Dim objBSyGen As New WELNONO.WELNONOGEN.clsWELNONOGEN
    Dim objDALBSy As New WELNONO.DAL_WELNONO.clsWELNONO
    Dim objBL As New INTACCTS.BL.BL_ChngAcctStatus
    Dim objDAL As New INTACCTS.DAL.DAL_Topscores
    Dim objTxn As New TTDataAccess.FRW.TTDataAccess.DAComCon
    Dim objXMLMsg As New WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage
    Dim objBConfg As New WELNONOFRW.FRW.CBS_Config.CBS_Config
    Dim objSeqGen As New WELNONOFRW.FRW.TTSeqCreator.DAComCon_SeqCreator
    Dim objUnAuth As New WELNONOFRW.FRW.TTUnAuthorized.TTUnAuthorized
    Dim objTTDepr As New WELNONOFRW.FRW.TTDeveloper.StrManip
    Dim objTDll As New WELNONOFRW.FRW.TTDeveloper.StrManip
    Dim objDrafts As New WELNONOFRW.FRW.TTDraft.DAL_Draft
    Dim objuna As New WELNONOFRW.FRW.TTUnAuthorized.TTUnAuthorized
    Dim ObjWELNONO As New WELNONO.DAL_WELNONO.clsWELNONO
    Dim objWELNONOGEN As New WELNONO.WELNONOGEN.clsWELNONOGEN
    ''' <summary>
    ''' Holds the DataSet parsed from the latest message, and every reply is serialized from it.
    ''' Helpers that replace it, such as FnFetchDetls, FnChkRtnDS and FnApprove, therefore change
    ''' what the caller receives.
    ''' </summary>
    Dim dsOM As DataSet
    ''' <summary>
    ''' Filled by FuncGetXMLString and read through FnRtnEntColValue. FnSetTaskGrp and FnFetchFrmDB
    ''' write task names back into it, and those values then travel in the reply because
    ''' FuncSetXMLString serializes this collection.
    ''' </summary>
    Dim ColnEntVar() As Collection
    ''' <summary>
    ''' Defaults to "en-US" only until a message supplies evUsrBrwLang. After that it selects the
    ''' language of every resource text looked up with FNReadResource.
    ''' </summary>
    Dim strLang As String = "en-US"
    ''' <summary>
    ''' Set to "Y" right after a transaction is begun. The catch blocks of FnSetAcctStat, FnApprove
    ''' and FnReject roll back only when it holds "Y".
    ''' </summary>
    Dim strTxnFlg As String
    Dim strKeyID As String
    Dim strScrMVal As String
    Dim strConn As String
    Dim StrErrMsg As String
    Dim XMLSchema As String
    ''' <summary>
    ''' Receives the status arrays returned by the DAL and objUnAuth calls in FnSetToDB and
    ''' FnDeleteFrmDB. It follows the same convention as the return values: slot 0 is the status and
    ''' slot 1 is the payload.
    ''' </summary>
    Dim strLclRet(2) As String
    Dim strScrID As String
    Dim strUsrID As String
    Dim strOPRTN As String
    Dim strMnuID As String
    Dim strLogDt As String
    Dim strLogDtTime As String
    ''' <summary>
    ''' Key passed to every objTxn, objDAL, objUnAuth and objDrafts call in a request. It is built
    ''' by concatenating the user id, menu id and date-time, so two requests with equal values share
    ''' one key.
    ''' </summary>
    Dim strUnqID As String
    Dim strTName As String
    Dim strBrId, strXML As String
    Dim XMLCaption As String
    Dim xmlDoc As New System.Xml.XmlDocument
    Dim strOprBrID As String
    Dim strDispFld As String
    ''' <summary>
    ''' FnSetToDB overwrites this with evScrId. When the value is non-empty, the insert chains in
    ''' FnSetToDB and FnSetUnAuthorize first write an entry under this parent menu id.
    ''' </summary>
    Private _ParentMnuId As String
    Private _ParentScrId As String
    ''' <summary>
    ''' Payload written for the parent entry in FnSetUnAuthorize. The child entry there gets the
    ''' Xmlstr argument instead.
    ''' </summary>
    Dim _ParentXML As String
    Dim Ret(2) As String
    Dim strScrMnVal As String
    Dim strTblName As String
    Dim strPKID As String
    Dim strCrtdBy, strCrtdDtTime, _ScrXmlSchema As String

    ''' <summary>
    ''' The schema set here is passed to every FuncGetXMLString call and forwarded to objBL before
    ''' validation, so set it before calling any public method.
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
    ''' The caption is only forwarded to objBL through its ScrXmlCaption property.
    ''' </summary>
    Public Property ScrXmlCaption() As String
        Get
            Return XMLCaption
        End Get
        Set(ByVal value As String)
            XMLCaption = value
        End Set
    End Property
    Public Property ParentScrId() As String
        Get
            Return _ParentScrId
        End Get
        Set(ByVal value As String)
            _ParentScrId = value
        End Set
    End Property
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
        Set(ByVal Value As String)
            _ParentXML = Value
        End Set
    End Property

    ''' <summary>
    ''' Asks objseq for the next value for the given key and purpose with an empty branch id. It
    ''' parses the XML reply and returns the "Value" cell of the first row.
    ''' </summary>
    Private Function FnGetAutoNum(ByVal strUnqID As String, ByVal strPurpose As String)
        Try
            Dim strSno As String
            Dim objData As New DataSet
            Dim objDSNo As New DataSet
            ' strBrId is a class field, so clearing it here also blanks the branch id that
            ' FnFetchFrmDB read earlier in the same request.
            strBrId = ""
            objData = objTTDepr.FnXMLToDS(objseq.GetNextValue(strUnqID, strPurpose, strBrId), "")
            If objData.Tables(0).Rows.Count > 0 Then
                strSno = objData.Tables(0).Rows(0).Item("Value")
            Else
                Exit Try
            End If
            Return strSno
        Catch ex As Exception
            Throw
        End Try
    End Function

#Region "DB Calls"
    ''' <summary>
    ''' Parses the message into dsOM and ColnEntVar and sets the connection string, menu, creator,
    ''' creation time, language, operation tag and branch fields. It then builds strUnqID from
    ''' evUsrId, evMnuId and evDateTime with every space removed. For example, "U1", "M5" and "T 9"
    ''' give "U1M5T9".
    ''' </summary>
    Private Function FnAssgnEvToStr(ByVal XMLStr As String, ByRef Coln() As Collection, ByRef DS As DataSet)
        Dim ex As Exception
        Try
            objXMLMsg.FuncGetXMLString(XMLStr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)
            strConn = objBConfg.GetCnStr
            strMnuID = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evMnuId")
            strCrtdBy = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evUsrId")
            strCrtdDtTime = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evDateTime")
            strLang = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evUsrBrwLang")
            strOPRTN = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evOprtnTag")
            strOprBrID = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evBrId")
            strUnqID = strCrtdBy & strMnuID & strCrtdDtTime
            strUnqID = Replace(strUnqID, " ", "")
        Catch ex
        End Try
    End Function

    ''' <summary>
    ''' Loads the screen record for the tag in evOprtnTag and returns a status plus reply XML. Tag
    ''' "N" stamps a new Slno, and "U" replaces dsOM with the payload stored under HDU_PK_ID. Tags
    ''' "V", "M", "H" and "G" check access through objDAL, fetch by Slno and copy the columns onto
    ''' TBLCONTROL. Other tags skip straight to the shared tail. The connection opened under
    ''' strUnqID is closed in Finally, which also runs on the early returns inside the Select.
    ''' </summary>
    Public Function FnFetchFrmDB(ByVal XMLStr As String, Optional ByVal AllowOverride As Boolean = False) As String()
        Dim SlNo As String
        Dim ReturnArr(2), SubScrArr(2) As String
        Try
            ReturnArr = New String(2) {}
            SubScrArr = New String(2) {}
            FnAssgnEvToStr(XMLStr, ColnEntVar, dsOM)
            objXMLMsg.FuncGetXMLString(XMLStr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)
            ' These reads overwrite what FnAssgnEvToStr just set. strOprBrID reads "evBrID" while
            ' strBrId reads "evBrId", and each key is looked up on its own.
            strScrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evScrId")
            strUsrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evUsrId")
            strOPRTN = objBSyGen.FnRtnEntColValue(ColnEntVar, "evOprtnTag")
            strMnuID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evMnuId")
            strLogDt = objBSyGen.FnRtnEntColValue(ColnEntVar, "evLogDt")
            strLogDtTime = objBSyGen.FnRtnEntColValue(ColnEntVar, "evDateTime")
            strOprBrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBrID")
            strLang = objBSyGen.FnRtnEntColValue(ColnEntVar, "evUsrBrwLang")
            strBrId = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBrId")
            ' Unlike FnAssgnEvToStr, this keeps spaces. A date-time of "T 9" therefore gives
            ' "U1M5T 9" here, and every later call in this method uses this spaced key.
            strUnqID = strUsrID & strMnuID & strLogDtTime
            strConn = objBConfg.GetCnStr
            objBL.ScrXmlCaption = XMLCaption
            objBL.ScrXmlSchema = XMLSchema
            ' The connection is registered under strUnqID, so the DAL and objUnAuth calls below
            ' that pass the same id reach it.
            objTxn.FuncCreateConnection(strUnqID, strConn)

            strTName = "INT_tAcctMst"
            ' These reads require TBLCONTROL and TBLCONTROLDEF to each hold at least one row. If a
            ' row is missing, the method throws before any branch runs, and Finally still closes
            ' the connection.
            SlNo = dsOM.Tables("TBLCONTROL").Rows(0).Item("Slno")
            strPKID = dsOM.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID")
            ' strScrMnVal reads Slno from whichever table comes first in dsOM, and strTblName
            ' records that table's name.
            strScrMnVal = dsOM.Tables(0).Rows(0).Item("Slno")
            strTblName = dsOM.Tables(0).TableName

            Select Case strOPRTN
                Case "N"
                    ' For "N", the sequence value under purpose "TopSno" replaces Slno in the
                    ' reply, the status is "-1", and the shared tail then sets evTaskName to
                    ' "ChkLstBoxLoad".
                    dsOM.Tables("TBLCONTROL").Rows(0).Item("Slno") = FnGetAutoNum(strUnqID, "TopSno")
                    ReturnArr(0) = "-1"
                Case "U"
                    Dim DSet As New DataSet
                    strPKID = dsOM.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID")
                    ' For "U", on "-1" slot 1 is XML whose first cell is itself the XML of a
                    ' stored DataSet. It is therefore parsed twice, and the result replaces dsOM
                    ' wholesale. Any other status appends V017 and returns "0".
                    SubScrArr = objUnAuth.FnGETUnAuth(strUnqID, strPKID)
                    If SubScrArr(0) = "-1" Then
                        DSet = objTTDepr.FnXMLToDS(SubScrArr(1), "")

                        dsOM = objTTDepr.FnXMLToDS(DSet.Tables(0).Rows(0).Item(0), "")
                        ReturnArr(0) = "-1"
                    Else
                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "V017", "PROCESS", objTTDepr.FNReadResource("V017", strLang, "MSG"), "")
                        ReturnArr(0) = "0"
                    End If
                Case "V"
                    Dim objDSet, objData, dsCust, dsAcct, dsPrimAcct As New DataSet
                    Dim strChkVal, strAcsCheck As String
                    ' An access result of "0" marks SubScrArr(0) as "0", which the check further
                    ' down turns into a P019 reply with status "1". A result of "-1" goes on to
                    ' fetch the record by Slno.
                    strAcsCheck = objDAL.FnIDChk_ForViewTopScr(strUnqID, SlNo, strChkVal)
                    If strAcsCheck = "0" Then
                        SubScrArr(0) = "0"
                    End If

                    If strAcsCheck = "-1" Then
                        SubScrArr = objDAL.FnFtchTopScr(strUnqID, SlNo)
                        If SubScrArr(0) = "-1" Then
                            Dim ds, dsSub, dsDetl As DataSet
                            ds = New DataSet
                            dsSub = New DataSet
                            dsDetl = New DataSet
                            dsDetl = objTDll.FnXMLToDS(SubScrArr(1), "")

                            ' Copies sixteen named columns from the first fetched row onto
                            ' TBLCONTROL row 0, so both tables must carry all of them or Item
                            ' throws. The "M"/"H"/"G" branch copies the same list, so keep the two
                            ' in step.
                            With dsOM.Tables("TBLCONTROL").Rows(0)
                                .Item("StudName") = dsDetl.Tables(0).Rows(0).Item("StudName")
                                .Item("RepBy") = dsDetl.Tables(0).Rows(0).Item("RepBy")
                                .Item("MarksObtain") = dsDetl.Tables(0).Rows(0).Item("MarksObtain")
                                .Item("Percentge") = dsDetl.Tables(0).Rows(0).Item("Percentge")
                                .Item("Rank") = dsDetl.Tables(0).Rows(0).Item("Rank")
                                .Item("YrPass") = dsDetl.Tables(0).Rows(0).Item("YrPass")
                                .Item("InstitName") = dsDetl.Tables(0).Rows(0).Item("InstitName")
                                .Item("Board") = dsDetl.Tables(0).Rows(0).Item("Board")
                                .Item("AwardGiven") = dsDetl.Tables(0).Rows(0).Item("AwardGiven")
                                .Item("AmountSaction") = dsDetl.Tables(0).Rows(0).Item("AmountSaction")
                                .Item("Branch") = dsDetl.Tables(0).Rows(0).Item("Branch")
                                .Item("PaymentDt") = dsDetl.Tables(0).Rows(0).Item("PaymentDt")
                                .Item("VouchrNo") = dsDetl.Tables(0).Rows(0).Item("VouchrNo")
                                .Item("WheReject") = dsDetl.Tables(0).Rows(0).Item("WheReject")
                                .Item("Remarks") = dsDetl.Tables(0).Rows(0).Item("Remarks")
                                .Item("State") = dsDetl.Tables(0).Rows(0).Item("State")
                            End With
                        Else
                            ' A failed fetch returns status "1" with V017 at once. The shared tail
                            ' and its "ChkLstBoxLoad" task name are skipped, as they are for every
                            ' "V" outcome, since this branch returns on each path.
                            StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "V017", "VALIDATION", objTDll.FNReadResource("V017", strLang, "MSG"), "")
                            SubScrArr(0) = "1"
                            SubScrArr(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                            Return SubScrArr
                        End If

                    End If
                    If SubScrArr(0) = "0" Then
                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P019", "VALIDATION", objTDll.FNReadResource("P019", strLang, "MSG"), "")
                        SubScrArr(0) = "1"
                        SubScrArr(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                        Return SubScrArr
                    End If

                    SubScrArr(0) = "-1"
                    SubScrArr(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                    Return SubScrArr

                Case "M", "H", "G"
                    Dim dsSub, ds, dsDetl As DataSet
                    Dim strChkVal, strAcsModifyChk As String
                    ' For "M", "H" and "G", FnWhetherForModifyTopScr must return "-1". Any other
                    ' value appends V194 and returns status "0" with the unchanged dsOM.
                    strAcsModifyChk = objDAL.FnWhetherForModifyTopScr(strUnqID, SlNo, strChkVal)
                    If strAcsModifyChk = "-1" Then
                        SubScrArr = objDAL.FnFtchTopScr(strUnqID, SlNo)
                        If SubScrArr(0) = "-1" Then
                            ds = New DataSet
                            dsSub = New DataSet
                            dsDetl = New DataSet
                            dsDetl = objTDll.FnXMLToDS(SubScrArr(1), "")

                            With dsOM.Tables("TBLCONTROL").Rows(0)
                                .Item("StudName") = dsDetl.Tables(0).Rows(0).Item("StudName")
                                .Item("RepBy") = dsDetl.Tables(0).Rows(0).Item("RepBy")
                                .Item("MarksObtain") = dsDetl.Tables(0).Rows(0).Item("MarksObtain")
                                .Item("Percentge") = dsDetl.Tables(0).Rows(0).Item("Percentge")
                                .Item("Rank") = dsDetl.Tables(0).Rows(0).Item("Rank")
                                .Item("YrPass") = dsDetl.Tables(0).Rows(0).Item("YrPass")
                                .Item("InstitName") = dsDetl.Tables(0).Rows(0).Item("InstitName")
                                .Item("Board") = dsDetl.Tables(0).Rows(0).Item("Board")
                                .Item("AwardGiven") = dsDetl.Tables(0).Rows(0).Item("AwardGiven")
                                .Item("AmountSaction") = dsDetl.Tables(0).Rows(0).Item("AmountSaction")
                                .Item("Branch") = dsDetl.Tables(0).Rows(0).Item("Branch")
                                .Item("PaymentDt") = dsDetl.Tables(0).Rows(0).Item("PaymentDt")
                                .Item("VouchrNo") = dsDetl.Tables(0).Rows(0).Item("VouchrNo")
                                .Item("WheReject") = dsDetl.Tables(0).Rows(0).Item("WheReject")
                                .Item("Remarks") = dsDetl.Tables(0).Rows(0).Item("Remarks")
                                .Item("State") = dsDetl.Tables(0).Rows(0).Item("State")
                            End With
                        End If

                        ' Only a fetch status of "0" becomes an error reply here (V017, status
                        ' "1"). After a "-1" fetch, the copied columns are returned with status
                        ' "-1".
                        If SubScrArr(0) = "0" Then
                            StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "V017", "VALIDATION", objTDll.FNReadResource("V017", strLang, "MSG"), "")
                            SubScrArr(0) = "1"
                            SubScrArr(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                            Return SubScrArr
                        End If

                        SubScrArr(0) = "-1"
                        SubScrArr(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                        Return SubScrArr
                    Else
                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "V194", "VALIDATION", objTTDepr.FNReadResource("V194", strLang, "MSG"), "")
                        ReturnArr(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                        ReturnArr(0) = "0"
                        Return ReturnArr
                    End If
            End Select

            ' Only "N", "U" and tags outside the Select reach this point, because the "V" and
            ' "M"/"H"/"G" branches return on each path. The task name is written before
            ' serializing so that it appears in the reply.
            objBSyGen.FnChngEntColValues(ColnEntVar, "evTaskName", "ChkLstBoxLoad")
            ReturnArr(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
            Return ReturnArr
        Catch ex As Exception
            Throw
        Finally
            objTxn.FuncCloseConnection(strUnqID)
        End Try
    End Function

    ''' <summary>
    ''' Saves the screen record and returns a status plus reply XML. Tags "NC"/"GC" insert, "MC"
    ''' updates, "A" approves and "R" rejects, and each commits or rolls back the transaction keyed
    ''' by strUnqID and appends a matching message. For "NF"/"GF" and unknown tags, the method
    ''' returns the array with both slots unset. Finally closes the connection on every path.
    ''' </summary>
    Public Function FnSetToDB(ByVal XMLStr As String, ByVal AllowOverride As Boolean) As String()

        Dim SlNo As String
        Dim ReturnArr(2) As String
        Try
            ReturnArr = New String(2) {}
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
            ' "Slno" and "SlNo" resolve to the same column, because DataTable column lookup
            ' ignores case when only one column matches the name.
            SlNo = dsOM.Tables("TBLCONTROL").Rows(0).Item("Slno")
            strScrMnVal = dsOM.Tables("TBLCONTROL").Rows(0).Item("SlNo")
            strTblName = dsOM.Tables(0).TableName

            ' Taking evScrId here means the parent-entry branches below run whenever the message
            ' carries a screen id.
            _ParentMnuId = objBSyGen.FnRtnEntColValue(ColnEntVar, "evScrId")
            ' This local strCrtdBy shadows the class field of the same name, so the field keeps
            ' the value set by FnAssgnEvToStr.
            Dim strSno, strBussDt, strCrtdBy, DataXML, DataXML1, strAuthDtTym, MainTblDs As String
            strSno = dsOM.Tables("TBLCONTROL").Rows(0).Item("SlNo")
            strBussDt = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBusnsDt")
            strCrtdBy = objBSyGen.FnRtnEntColValue(ColnEntVar, "evUsrId")
            objBL.ScrXmlCaption = XMLCaption
            objBL.ScrXmlSchema = XMLSchema
            Select Case strOPRTN
                Case "NC", "GC"
                    ' DataXML serializes the whole dsOM, control tables included, once. The same
                    ' text goes to both the parent entry and the table insert.
                    DataXML = objTDll.FnDSToXML(dsOM)
                    If _ParentMnuId <> "" Then
                        ' The parent entry is inserted only when FnFetchFrmUnAuth reports "0" for
                        ' that parent key. An existing parent entry is left as it is.
                        Ret = objuna.FnFetchFrmUnAuth(strUnqID, _ParentMnuId, strScrMnVal, strOprBrID)
                        If Ret(0) = "0" Then
                            Ret = objuna.FnInsertUnAuth(strUnqID, _ParentMnuId, strScrMnVal, strOprBrID, strSno, strCrtdBy, strBussDt, DataXML)
                        End If
                    End If

                    strLclRet = objDAL.FnInsertTopScr(strUnqID, SlNo, DataXML)
                    ' Slot 0 is "-1" when the insert worked and "0" when it was rolled back.
                    If strLclRet(0) = "-1" Then
                        ReturnArr(0) = "-1"
                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P020", "Process", objTDll.FNReadResource("P020", strLang, "MSG"), "")
                        objTxn.FuncCommitTransaction(strUnqID)
                    Else
                        ReturnArr(0) = "0"
                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "E001", "Error", objTDll.FNReadResource("E001", strLang, "MSG"), "")
                        objTxn.FuncRollbackTransaction(strUnqID)
                    End If
                    ReturnArr(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                    Return ReturnArr

                Case "MC"
                    ' When no parent entry exists, the parent is written first and then the child
                    ' under strMnuID. Otherwise only the child is written. For example, parent
                    ' fetch "0", parent insert "-1" and child insert "0" set strAuthDtTym to "0",
                    ' so the update below rolls back.
                    DataXML1 = objTDll.FnDSToXML(dsOM)
                    If _ParentMnuId <> "" Then
                        strLclRet = objUnAuth.FnFetchFrmUnAuth(strUnqID, _ParentMnuId, strScrMnVal, strOprBrID)
                        If strLclRet(0) = "0" Then
                            strLclRet = objUnAuth.FnInsertUnAuth(strUnqID, _ParentMnuId, strScrMnVal, strOprBrID, strSno, strUsrID, strBussDt, DataXML1)
                            If strLclRet(0) = "-1" Then
                                strLclRet = objUnAuth.FnInsertUnAuth(strUnqID, strMnuID, strScrMnVal, strOprBrID, strSno, strUsrID, strBussDt, DataXML1)
                                If strLclRet(0) <> "-1" Then
                                    strAuthDtTym = "0"
                                End If
                            Else
                                strAuthDtTym = "0"
                            End If
                        Else
                            strLclRet = objUnAuth.FnInsertUnAuth(strUnqID, strMnuID, strScrMnVal, strOprBrID, strSno, strUsrID, strBussDt, DataXML1)
                            If strLclRet(0) <> "-1" Then
                                strAuthDtTym = "0"
                            End If
                        End If

                    Else
                        strLclRet = objUnAuth.FnInsertUnAuth(strUnqID, strMnuID, strScrMnVal, strOprBrID, strSno, strUsrID, strBussDt, DataXML1)
                        If strLclRet(0) <> "-1" Then
                            strAuthDtTym = "0"
                        End If
                    End If

                    ' The update commits only when both the queue entry and the update worked;
                    ' otherwise it rolls back with E001 and status "0".
                    strLclRet = objDAL.FnUpTopScr(strUnqID, SlNo, DataXML1)
                    If strLclRet(0) = "-1" And strAuthDtTym <> "0" Then
                        ReturnArr(0) = "-1"
                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P020", "Process", objTDll.FNReadResource("P001", strLang, "MSG"), "")
                        objTxn.FuncCommitTransaction(strUnqID)
                    Else
                        ReturnArr(0) = "0"
                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "E001", "Error", objTDll.FNReadResource("E001", strLang, "MSG"), "")
                        objTxn.FuncRollbackTransaction(strUnqID)
                    End If
                    ReturnArr(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                    Return ReturnArr
                Case "A"
                    DataXML = objTDll.FnDSToXML(dsOM)
                    ' This local objuna shadows the class field, so the approval runs on a fresh
                    ' instance. objDev is the instance used to read the message text on failure.
                    Dim objuna As New WELNONOFRW.FRW.TTUnAuthorized.TTUnAuthorized
                    Dim objData As New DataSet
                    Dim objDev As New WELNONOFRW.FRW.TTDeveloper.StrManip
                    Dim AprvRet(), strMsgID As String
                    ' A result of "1" lets the approval proceed. Results "2", "3", "4" and "5" map
                    ' to message codes P014, P007, V040 and P008, and all of these roll back with
                    ' status "0".
                    AprvRet = objuna.FnApprove(strUnqID, strMnuID, strScrMnVal, strOprBrID, strUsrID, strBussDt)

                    If AprvRet(0) = "1" Then
                        ' The status test is the reverse of the insert case above: "-1" from
                        ' FnApproveTopScr rolls back with E001, and any other value commits with
                        ' P003 and status "-1".
                        strLclRet = objDAL.FnApproveTopScr(strUnqID, SlNo, DataXML)
                        If strLclRet(0) = "-1" Then
                            ReturnArr(0) = "0"
                            StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "E001", "Error", objTDll.FNReadResource("E001", strLang, "MSG"), "")
                            objTxn.FuncRollbackTransaction(strUnqID)
                        Else
                            ReturnArr(0) = "-1"
                            StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P003", "Process", objTDll.FNReadResource("P003", strLang, "MSG"), "")
                            objTxn.FuncCommitTransaction(strUnqID)
                        End If
                    Else
                        If AprvRet(0) = "2" Then
                            strMsgID = "P014"
                        ElseIf AprvRet(0) = "3" Then
                            strMsgID = "P007"
                        ElseIf AprvRet(0) = "4" Then
                            strMsgID = "V040"
                        ElseIf AprvRet(0) = "5" Then
                            strMsgID = "P008"
                        End If
                        ReturnArr(0) = "0"
                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, strMsgID, "Process", objDev.FNReadResource(strMsgID, strLang, "MSG"), "")
                        objTxn.FuncRollbackTransaction(strUnqID)
                    End If
                    ReturnArr(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                    Return ReturnArr

                Case "R"
                    MainTblDs = objTDll.FnDSToXML(dsOM)
                    ' Uses the same convention as approve and delete: "-1" rolls back with E001
                    ' and returns "0", and any other value commits with P004 and returns "-1".
                    strLclRet = objDAL.FnRejectTopScr(strUnqID, SlNo, MainTblDs)
                    If strLclRet(0) = "-1" Then
                        ReturnArr(0) = "0"
                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "E001", "Error", objTDll.FNReadResource("E001", strLang, "MSG"), "")
                        objTxn.FuncRollbackTransaction(strUnqID)
                    Else
                        ReturnArr(0) = "-1"
                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P004", "Process", objTDll.FNReadResource("P004", strLang, "MSG"), "")
                        objTxn.FuncCommitTransaction(strUnqID)
                    End If
                    ReturnArr(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                    Return ReturnArr

                ' These tags do nothing, so control reaches the return below with both slots
                ' unset, and Finally still closes the connection.
                Case "NF", "GF"

            End Select
            Return ReturnArr
        Catch ex As Exception
            Throw
        Finally
            objTxn.FuncCloseConnection(strUnqID)
        End Try
    End Function

    ''' <summary>
    ''' Deletes the record named by TBLCONTROL.Slno. A "-1" from the DAL rolls back with E001 and
    ''' status "0", and any other value commits with P002 and status "-1".
    ''' </summary>
    Public Function FnDeleteFrmDB(ByVal XMLStr As String, Optional ByVal AllowOverride As Boolean = False) As String()
        ' This local strLogDt shadows the class field, so the "evLogDt" read below does not reach
        ' the field that the private helpers use.
        Dim strCustomerId, SlNo, strLogDt As String
        Dim DelArr(2) As String
        Try
            DelArr = New String(2) {}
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
            objTxn.FuncCreateConnection(strUnqID, strConn)

            strTName = "INT_tAcctMst"
            SlNo = dsOM.Tables("TBLCONTROL").Rows(0).Item("Slno")

            ' The record is chosen only by Slno from TBLCONTROL row 0, and FnDeleteTopScr runs on
            ' the connection registered under strUnqID.
            strLclRet = objDAL.FnDeleteTopScr(strUnqID, SlNo, strCustomerId)
            If strLclRet(0) = "-1" Then
                DelArr(0) = "0"
                StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "E001", "Error", objTDll.FNReadResource("E001", strLang, "MSG"), "")
                objTxn.FuncRollbackTransaction(strUnqID)
            Else
                DelArr(0) = "-1"
                StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P002", "Process", objTDll.FNReadResource("P002", strLang, "MSG"), "")
                objTxn.FuncCommitTransaction(strUnqID)
            End If
            DelArr(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
            Return DelArr
        Catch ex As Exception
            Throw
        Finally
            objTxn.FuncCloseConnection(strUnqID)
        End Try
    End Function

    ''' <summary>
    ''' Re-parses the message, lets FnSetTaskGrp pick a task name and stamp a date from AcctStatus,
    ''' and returns status "-1" with the reply XML. No connection is opened here.
    ''' </summary>
    Public Function FnCallFrmUIEvent(ByVal XMLStr As String, ByVal Ctrl As String, ByVal EventName As String, Optional ByVal AllowOverride As Boolean = False) As String()
        Try
            Dim AryRetArr(2) As String
            objXMLMsg.FuncGetXMLString(XMLStr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)
            dsOM = FnSetTaskGrp(dsOM)
            AryRetArr(0) = "-1"
            AryRetArr(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
            Return AryRetArr

        Catch ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Resets dsOM, parses the message and copies evBrID into TBLCONTROL.OprBrID. This needs a
    ''' TBLCONTROL row with that column, or it throws.
    ''' </summary>
    Public Function FnInitPage(ByVal XMLStr As String, Optional ByVal AllowOverride As Boolean = False) As String()
        Try
            Dim ReturnArr(2) As String
            dsOM = New DataSet
            objXMLMsg.FuncGetXMLString(XMLStr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)
            dsOM.Tables("TBLCONTROL").Rows(0).Item("OprBrID") = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBrID")
            ReturnArr(0) = "-1"
            ReturnArr(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
            Return ReturnArr
        Catch ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Builds strUnqID from the message, calls objDALBSy.FnRtnListItem with the purpose and two
    ''' empty collections, and returns the resulting DataSet as XML. No connection is opened here.
    ''' </summary>
    Public Function FnRtnListItem(ByVal purpose As String, ByVal xmlstr As String) As String
        Try
            Dim lParamName, lParamVal As New Collection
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
            ' dsOM is replaced by the list DataSet, so anything on this instance that reads dsOM
            ' before the next parse sees the list, not the screen data.
            dsOM = objDALBSy.FnRtnListItem(strUnqID, purpose, lParamName, lParamVal)
            Return objTTDepr.FnDSToXML(dsOM)
        Catch ex As Exception
            Throw
        End Try
    End Function

#End Region

    ''' <summary>
    ''' Validates key fields through objBL. Any result other than "0" dispatches on the shared
    ''' strOPRTN: "NC"/"MC"/"GC" go to FnSetAcctStat, "A" to FnApprove and "R" to FnReject. Other
    ''' tags return the validation array unchanged. strOPRTN and strUnqID must already be set.
    ''' </summary>
    Private Function FnConfirm(ByVal XMLStr As String, ByVal AllowOverride As Boolean) As String()
        Try
            Dim Ret(2) As String
            Ret = objBL.FnKeyFiledValdtion(XMLStr, strUnqID)
            If Ret(0) <> "0" Then
                If strOPRTN = "NC" Or strOPRTN = "MC" Or strOPRTN = "GC" Then
                    Ret = FnSetAcctStat(XMLStr, AllowOverride)
                ElseIf strOPRTN = "A" Then
                    Ret = FnApprove(XMLStr, AllowOverride)
                ElseIf strOPRTN = "R" Then
                    Ret = FnReject(XMLStr, AllowOverride)
                End If
            End If
            Return Ret
        Catch ex As Exception
            Throw
        End Try

    End Function

    ''' <summary>
    ''' For "V" and "M", details are fetched only after validation returns "-1". "G", "U" and "H" go
    ''' to FnFetchHDU. For any other tag, the array is returned with both slots unset.
    ''' </summary>
    Private Function FnView(ByVal XMLStr As String) As String()
        Try
            Dim Ret(2) As String
            objXMLMsg.FuncGetXMLString(XMLStr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)
            Select Case strOPRTN
                Case "V", "M"
                    Ret = objBL.FnKeyFiledValdtion(XMLStr, strUnqID)
                    If Ret(0) = "-1" Then Ret = FnFetchDetls(XMLStr)
                Case "G", "U", "H"
                    Ret = FnFetchHDU(XMLStr)
            End Select
            Return Ret
        Catch ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Fetches the record by BrID, PrdID and AcctID from row 0 of table strTName, which the public
    ''' methods set to "INT_tAcctMst". Status "-1" is a success and "6" gives P009. Any other status
    ''' gives P019 for "V" and V017 otherwise.
    ''' </summary>
    Private Function FnFetchDetls(ByVal XMLstr As String) As String()
        Try

            Dim Ret(2) As String
            Dim ReturnArr(2) As String
            Dim DS As New DataSet
            Dim dtTableData As New DataTable(strTName)
            Dim dtControl As New DataTable("TBLCONTROL")
            Dim dtControlDef As New DataTable("TBLCONTROLDEF")
            ' objGenCls is the same objDAL instance, referenced through its fully qualified type.
            Dim objGenCls As WELNONO.INTACCTS.DAL.DAL_Topscores = objDAL
            objXMLMsg.FuncGetXMLString(XMLstr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)
            strTxnFlg = "Y"
            dtTableData = dsOM.Tables(strTName).Copy
            ' The control-definition copy is taken before dsOM is replaced, so TBLCONTROLDEF
            ' survives the rebuild, while TBLCONTROL is dropped from the reply.
            dtControlDef = dsOM.Tables("TBLCONTROLDEF").Copy
            ReturnArr = objGenCls.FnAcctStatus_Sel(strUnqID, strOPRTN, strMnuID, dsOM.Tables(strTName).Rows(0).Item("BrID"), dsOM.Tables(strTName).Rows(0).Item("PrdID"), dsOM.Tables(strTName).Rows(0).Item("AcctID"), "")
            If ReturnArr(0) = "-1" Then
                DS = objTTDepr.FnXMLToDS(ReturnArr(1), "")
                dtTableData = New DataTable
                dtTableData = DS.Tables(0).Copy
                ' The fetched table is renamed to strTName so that FnSetTaskGrp, which reads
                ' "INT_tAcctMst", finds it.
                dtTableData.TableName = strTName
                dsOM = New DataSet
                dsOM.Tables.Add(dtTableData)
                dsOM.Tables.Add(dtControlDef)
                ' DataSetName sets the root element name used when dsOM is serialized back.
                dsOM.DataSetName = "DETAIL"
                dsOM = FnSetTaskGrp(dsOM)
                ' Passes the flags "Y","N"; FnChkRtnDS passes "N","N" for the same call.
                objDALBSy.FnReturnRecStatusEnt(strUnqID, strLang, strMnuID, strScrMVal, ColnEntVar, strOPRTN, strOprBrID, "Y", "N")
                ReturnArr(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
            ElseIf strOPRTN = "M" And ReturnArr(0) = "0" Then
                ' For "M" with no stored record, this falls back to the objUnAuth copy. FnChkRtnDS
                ' then rebuilds dsOM from it, and its branches test strOPRTN, not the empty Oprtn
                ' argument.
                ReturnArr = objUnAuth.FnFetchFrmUnAuth(strUnqID, strMnuID, strScrMVal, strOprBrID)
                If ReturnArr(0) = "-1" Then
                    ReturnArr = FnChkRtnDS(objTTDepr.FnXMLToDS(ReturnArr(1), ""), XMLstr, "")
                End If
            End If
            If ReturnArr(0) = "-1" Then
                Ret(0) = "-1"
                Ret(1) = ReturnArr(1)
            ElseIf ReturnArr(0) = "6" Then
                Ret(0) = "0"
                StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P009", "Validations", objTTDepr.FNReadResource("P009", strLang, "MSG"), "")
                Ret(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
            Else
                Ret(0) = "0"
                If strOPRTN = "V" Then
                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P019", "Process", objTTDepr.FNReadResource("P019", strLang, "MSG"), "")
                Else
                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "V017", "Validations", objTTDepr.FNReadResource("V017", strLang, "MSG"), "")
                End If
                Ret(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
            End If
            Return Ret

        Catch ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Uses HDU_PK_ID as the key. For "G" it reads a draft, for "U" an objUnAuth entry, and for "H"
    ''' the account-status record through FnAcctStatus_Sel. An empty key returns status "0". Any
    ''' non-"-1" outcome for these three tags appends E002, and slot 1 is then rebuilt from dsOM.
    ''' </summary>
    Private Function FnFetchHDU(ByVal XMLstr As String) As String()
        Try

            Dim ReturnArr(2), UnAuthArr(2) As String
            Dim DS As New DataSet
            Dim dtTableData As New DataTable(strTName)
            Dim dtControlDef As New DataTable("TBLCONTROLDEF")

            objXMLMsg.FuncGetXMLString(XMLstr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)
            strKeyID = dsOM.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID")
            strTxnFlg = "Y"
            If strKeyID <> "" Then
                If strOPRTN = "G" Then
                    ReturnArr = objDrafts.FnGetDraft(strUnqID, strKeyID)
                    If ReturnArr(0) = "-1" Then ReturnArr = FnChkRtnDS(objTTDepr.FnXMLToDS(ReturnArr(1), ""), XMLstr, strOPRTN)
                ElseIf strOPRTN = "U" Then
                    ReturnArr = objUnAuth.FnGETUnAuth(strUnqID, strKeyID)
                    If ReturnArr(0) = "-1" Then ReturnArr = FnChkRtnDS(objTTDepr.FnXMLToDS(ReturnArr(1), ""), XMLstr, strOPRTN)
                ElseIf strOPRTN = "H" Then
                    dtTableData = dsOM.Tables(strTName).Copy
                    dtControlDef = dsOM.Tables("TBLCONTROLDEF").Copy
                    ' For "H", only the key is passed. Branch, product and account are sent empty,
                    ' unlike the call in FnFetchDetls.
                    ReturnArr = objDAL.FnAcctStatus_Sel(strUnqID, strOPRTN, strMnuID, "", "", "", strKeyID)
                    If ReturnArr(0) = "-1" Then
                        DS = objTTDepr.FnXMLToDS(ReturnArr(1), "")
                        dtTableData = New DataTable

                        dtTableData = DS.Tables(0).Copy
                        dtTableData.TableName = strTName
                        dsOM = New DataSet
                        dsOM.Tables.Add(dtTableData)
                        dsOM.Tables.Add(dtControlDef)
                        dsOM.DataSetName = "DETAIL"
                        objDALBSy.FnReturnRecStatusEnt(strUnqID, strLang, strMnuID, strScrMVal, ColnEntVar, strOPRTN, strOprBrID, "Y", "N")
                        ReturnArr(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                    End If

                End If
            Else
                ReturnArr(0) = "0"
                ReturnArr(1) = XMLstr
            End If
            ' All three tags append the same E002. A tag outside "G"/"H"/"U" gets no message, but
            ' slot 1 is still replaced by the serialized dsOM.
            If ReturnArr(0) <> "-1" Then
                If strOPRTN = "G" Then
                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "E002", "Error", objTTDepr.FNReadResource("E002", strLang, "MSG"), "")
                ElseIf strOPRTN = "H" Then
                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "E002", "Error", objTTDepr.FNReadResource("E002", strLang, "MSG"), "")
                ElseIf strOPRTN = "U" Then
                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "E002", "Error", objTTDepr.FNReadResource("E002", strLang, "MSG"), "")
                End If
                ReturnArr(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
            End If
            Return ReturnArr

        Catch ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Works on a copy of dsOM without TBLCONTROLDEF. For "NC"/"GC", FnChkApprv decides between
    ''' auto-approved and pending column values. For "MC", the method begins a transaction and
    ''' updates through FnChngAcctStatus_UPD. A "-1" result may then add an objUnAuth entry, and the
    ''' final status decides commit or rollback.
    ''' </summary>
    Private Function FnSetAcctStat(ByVal Xmlstr As String, ByVal AllowOverride As Boolean) As String()
        Try
            Dim DS, dsSub As DataSet
            Dim ChkFlds(2), ReturnArr(2), AuthReturns(2) As String
            Dim blnIsApprove As Boolean
            DS = New DataSet
            dsSub = New DataSet
            objXMLMsg.FuncGetXMLString(Xmlstr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)
            strKeyID = dsOM.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID")

            ' Copying keeps the columns that FnAssignToDS adds out of dsOM, which still carries
            ' TBLCONTROLDEF for the reply.
            DS = dsOM.Copy()
            DS.Tables.Remove("TBLCONTROLDEF")

            blnIsApprove = strOPRTN = "NC" Or strOPRTN = "GC"
            If blnIsApprove = True Then
                ChkFlds = objUnAuth.FnChkApprv(strUnqID, strMnuID)
                If ChkFlds(0) = "0" Then
                    ' A check result of "0" stamps approver "Auto" and APPROVE "Y". In the other
                    ' branch, the empty strings leave LSTAPPRVDBY, LSTAPPRVDDT and REJECT as
                    ' DBNull, because FnAssignToDS skips empty values.
                    FnAssignToDS(DS, "LSTAPPRVDBY", "Auto")
                    FnAssignToDS(DS, "LSTAPPRVDDT", strLogDt)
                    FnAssignToDS(DS, "APPROVE", "Y")
                    FnAssignToDS(DS, "REJECT", "N")
                    FnAssignToDS(DS, "SENDTOEDIT", "N")
                Else
                    FnAssignToDS(DS, "LSTAPPRVDBY", "")
                    FnAssignToDS(DS, "LSTAPPRVDDT", "")
                    FnAssignToDS(DS, "APPROVE", "N")
                    FnAssignToDS(DS, "REJECT", "")
                    FnAssignToDS(DS, "SENDTOEDIT", "Y")
                End If
                FnAssignToDS(DS, "CRTDBY", strUsrID)
                FnAssignToDS(DS, "CRTDDT", strLogDt)
                StrErrMsg = AuthReturns(1)
                If strOPRTN = "GC" And AuthReturns(0) = "-1" Then
                    AuthReturns = objDrafts.FnDeleteDraft(strUnqID, strKeyID)
                    If AuthReturns(0) = "0" Then
                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P027", "Error", objTTDepr.FNReadResource("P027", strLang, "MSG"), "")
                    Else
                        AuthReturns(1) = StrErrMsg
                    End If
                End If
            ElseIf strOPRTN = "MC" Then
                FnAssignToDS(DS, "LSTMODDT", strLogDt)
                FnAssignToDS(DS, "LSTMODBY", strUsrID)
                ' Only the "MC" path begins a transaction here, with read-committed isolation
                ' keyed by strUnqID.
                objTxn.FuncBeginTransaction(strUnqID, DAComCon.UdtTransactionLevel.ReadCommited)
                strTxnFlg = "Y"
                AuthReturns = objDAL.FnChngAcctStatus_UPD(objXMLMsg.FuncSetXMLString(ColnEntVar, DS, StrErrMsg), AllowOverride)
                StrErrMsg = AuthReturns(1)
            End If

            If AuthReturns(0) = "-1" Then
                StrErrMsg = AuthReturns(1)
            End If

            If AuthReturns(0) = "-1" Then
                ' A second FnChkApprv result of "-1" writes an entry built from the full dsOM XML.
                ' Any other result is forced to "-1", so the method commits. For example, "0"
                ' leads to a commit with no entry written.
                AuthReturns = objUnAuth.FnChkApprv(strUnqID, strMnuID)
                If AuthReturns(0) = "-1" Then
                    AuthReturns = FnSetUnAuthorize(objTTDepr.FnDSToXML(dsOM), strUnqID, strOPRTN, strOprBrID, strLogDt, strUsrID)
                    If AuthReturns(0) = "0" Then
                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "E002", "Error", objTTDepr.FNReadResource("E002", strLang, "MSG"), "")
                    End If
                Else
                    AuthReturns(0) = "-1"
                End If
            End If

            If AuthReturns(0) = "-1" Then
                objTxn.FuncCommitTransaction(strUnqID)
                ReturnArr(0) = "-1"
                ReturnArr(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
            Else
                objTxn.FuncRollbackTransaction(strUnqID)
                ReturnArr(0) = "0"
                ReturnArr(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
            End If
            Return ReturnArr
        Catch ex As Exception
            ' Rolls back only if strTxnFlg shows a transaction was begun, then rethrows the
            ' original exception.
            If strTxnFlg = "Y" Then
                objTxn.FuncRollbackTransaction(strUnqID)
            End If
            Throw
        End Try
    End Function

    ''' <summary>
    ''' The first cell of DS's first table holds the XML of a stored DataSet. It is parsed, copied
    ''' into dsOM, and given back the HDU_PK_ID from the incoming message so that the reply stays
    ''' keyed to the same entry. An inner set with no rows gives "0". If DS itself has no tables or
    ''' rows, both slots stay unset.
    ''' </summary>
    Private Function FnChkRtnDS(ByVal DS As DataSet, ByVal XMLstr As String, Optional ByVal Oprtn As String = "") As String()
        Try
            Dim DSTemp As New DataSet
            Dim strHDUPK, XMLData As String
            Dim Ret(2) As String
            objXMLMsg.FuncGetXMLString(XMLstr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)
            strHDUPK = dsOM.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID")
            If DS.Tables.Count > 0 Then
                If DS.Tables(0).Rows.Count > 0 Then
                    XMLData = CStr(DS.Tables(0).Rows(0).Item(0))
                    DS = New DataSet
                    DS = objTTDepr.FnXMLToDS(XMLData, "")
                    If DS.Tables.Count > 0 Then
                        If DS.Tables(0).Rows.Count > 0 Then
                            dsOM = New DataSet
                            dsOM = DS.Copy
                            dsOM.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID") = strHDUPK
                            Ret(0) = "-1"

                            ' These checks use the shared strOPRTN. For "M", "U" and "H" the
                            ' record status entries are set, and for "M" and "U" only,
                            ' FnSetTaskGrp also picks the task name.
                            If strOPRTN = "M" Or strOPRTN = "U" Or strOPRTN = "H" Then
                                objDALBSy.FnReturnRecStatusEnt(strUnqID, strLang, strMnuID, strScrMVal, ColnEntVar, strOPRTN, strOprBrID, "N", "N")
                            End If
                            If strOPRTN = "M" Or strOPRTN = "U" Then
                                dsOM = FnSetTaskGrp(dsOM)
                            End If
                            Ret(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                        Else
                            Ret(0) = "0"
                            Ret(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                        End If
                    Else
                        Ret(0) = "0"
                        Ret(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                    End If
                End If
            End If
            Return Ret
        Catch ex As Exception
            Throw
        End Try

    End Function

    ''' <summary>
    ''' Adds a string column to the first table and fills it in every row when the value is
    ''' non-empty. An empty value leaves DBNull. DataColumnCollection.Add throws
    ''' DuplicateNameException for an existing name, and that is rethrown, so each name may be added
    ''' only once per DataSet.
    ''' </summary>
    Private Function FnAssignToDS(ByRef DSet As DataSet, ByVal ItmName As String, ByVal ItmVal As String)
        Try
            DSet.Tables(0).Columns.Add(ItmName, System.Type.GetType("System.String"))
            For I As Integer = 0 To DSet.Tables(0).Rows.Count - 1
                If ItmVal <> "" Then
                    DSet.Tables(0).Rows(I).Item(ItmName) = CStr(ItmVal.ToString)
                End If
            Next
        Catch
            Throw
        End Try
    End Function

    ''' <summary>
    ''' For "MC", an existing entry under strMnuID is updated with ModBy and ModDt. Otherwise, and
    ''' for every other tag, the parent entry (when _ParentMnuId is set and absent) is inserted
    ''' first with _ParentXML, then the child with Xmlstr. Any child insert status other than "-1"
    ''' is normalized to "0".
    ''' </summary>
    Private Function FnSetUnAuthorize(ByVal Xmlstr As String, ByVal UnqID As String, ByVal Oprtn As String, ByVal OprBrID As String, Optional ByVal ModDt As String = "", Optional ByVal ModBy As String = "") As String()
        Try
            Dim RtArr(2) As String
            Dim ReturnArr(2) As String
            Dim objAuth As WELNONOFRW.FRW.TTUnAuthorized.TTUnAuthorized = objUnAuth
            ' objAuth is the same instance as objUnAuth, so FuncInitComp prepares the object that
            ' the calls below use. Setting objAuth to Nothing later clears only this local
            ' reference.
            objAuth.FuncInitComp()
            If Oprtn = "MC" Then
                ReturnArr = objAuth.FnFetchFrmUnAuth(UnqID, strMnuID, strScrMVal, OprBrID)
                If ReturnArr(0) = "0" Then
                    If _ParentMnuId <> "" Then
                        ReturnArr = objUnAuth.FnFetchFrmUnAuth(UnqID, _ParentMnuId, strScrMVal, OprBrID)
                        If ReturnArr(0) = "0" Then
                            ' A parent insert that does not return "-1" sets "0" and skips the
                            ' child. For example, a parent result of "2" returns "0" with no child
                            ' entry written.
                            ReturnArr = objUnAuth.FnInsertUnAuth(UnqID, _ParentMnuId, strScrMVal, OprBrID, strDispFld, strUsrID, strLogDt, _ParentXML)
                            If ReturnArr(0) = "-1" Then
                                ReturnArr = objUnAuth.FnInsertUnAuth(UnqID, strMnuID, strScrMVal, OprBrID, strDispFld, strUsrID, strLogDt, Xmlstr)
                                If ReturnArr(0) <> "-1" Then
                                    ReturnArr(0) = "0"
                                End If
                            Else
                                ReturnArr(0) = "0"
                            End If
                        Else
                            ReturnArr = objUnAuth.FnInsertUnAuth(UnqID, strMnuID, strScrMVal, OprBrID, strDispFld, strUsrID, strLogDt, Xmlstr)
                            If ReturnArr(0) <> "-1" Then ReturnArr(0) = "0"
                        End If
                    Else
                        ReturnArr = objUnAuth.FnInsertUnAuth(UnqID, strMnuID, strScrMVal, OprBrID, strDispFld, strUsrID, strLogDt, Xmlstr)
                        If ReturnArr(0) <> "-1" Then ReturnArr(0) = "0"
                    End If
                Else
                    ReturnArr = objUnAuth.FnUpdateUnAuth(UnqID, strMnuID, strScrMVal, OprBrID, strDispFld, Xmlstr, ModBy, ModDt)
                End If
            Else
                If _ParentMnuId <> "" Then
                    ReturnArr = objUnAuth.FnFetchFrmUnAuth(UnqID, _ParentMnuId, strScrMVal, OprBrID)
                    If ReturnArr(0) = "0" Then
                        ReturnArr = objUnAuth.FnInsertUnAuth(UnqID, _ParentMnuId, strScrMVal, OprBrID, strDispFld, strUsrID, strLogDt, _ParentXML)
                        If ReturnArr(0) = "-1" Then
                            ReturnArr = objUnAuth.FnInsertUnAuth(UnqID, strMnuID, strScrMVal, OprBrID, strDispFld, strUsrID, strLogDt, Xmlstr)
                            If ReturnArr(0) <> "-1" Then
                                ReturnArr(0) = "0"
                            End If
                        Else
                            ReturnArr(0) = "0"
                        End If
                    Else
                        ReturnArr = objUnAuth.FnInsertUnAuth(UnqID, strMnuID, strScrMVal, OprBrID, strDispFld, strUsrID, strLogDt, Xmlstr)
                        If ReturnArr(0) <> "-1" Then
                            ReturnArr(0) = "0"
                        End If
                    End If
                Else
                    ReturnArr = objUnAuth.FnInsertUnAuth(UnqID, strMnuID, strScrMVal, OprBrID, strDispFld, strUsrID, strLogDt, Xmlstr)
                    If ReturnArr(0) <> "-1" Then
                        ReturnArr(0) = "0"
                    End If
                End If
            End If
            objAuth = Nothing
            Return ReturnArr
        Catch ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Begins a read-committed transaction and asks objuna to approve. On "1", the stored DataSet
    ''' is rebuilt, the other columns of the approval row are added to a copy, the status is updated
    ''' and the entry is deleted, giving P003 or E002. Status "2" gives P014 and is forced to "-1",
    ''' so it commits. "3" to "5" give P007, V040 and P008 and roll back.
    ''' </summary>
    Private Function FnApprove(ByVal Xmlstr As String, ByVal AllowOverride As Boolean) As String()
        Try
            Dim ReturnArr(2), AuthArr(2) As String
            Dim dsSub, DSAuthorized, dsModified, dsMain As DataSet
            Dim strMsgID As String
            Dim Ret(2) As String
            Dim i As Integer
            Dim objuna As WELNONOFRW.FRW.TTUnAuthorized.TTUnAuthorized
            DSAuthorized = New DataSet
            dsModified = New DataSet
            dsSub = New DataSet
            dsMain = New DataSet


            objXMLMsg.FuncGetXMLString(Xmlstr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)
            objTxn.FuncBeginTransaction(strUnqID, DAComCon.UdtTransactionLevel.ReadCommited)
            strTxnFlg = "Y"

            objuna = objUnAuth
            ReturnArr = objuna.FnApprove(strUnqID, strMnuID, strScrMVal, strOprBrID, strUsrID, strLogDt)
            If ReturnArr(0) = "1" Then
                dsSub = objTTDepr.FnXMLToDS(ReturnArr(1), "")
                dsMain = objTTDepr.FnXMLToDS(dsSub.Tables(0).Rows(0).Item(0), "")
                ' dsOM takes the stored DataSet, so the reply shows the approved data, including
                ' its TBLCONTROLDEF.
                dsOM = dsMain.Copy
                dsModified = dsMain.Copy
                dsModified.Tables.Remove("TBLCONTROLDEF")
                ' Column 0 holds the stored XML, so copying starts at 1. If the row has columns D,
                ' A and B, the columns A and B are added to dsModified with that row's values.
                ' CStr throws on a DBNull cell, and a name already present in dsModified makes
                ' FnAssignToDS throw.
                For i = 1 To dsSub.Tables(0).Columns.Count - 1
                    FnAssignToDS(dsModified, dsSub.Tables(0).Columns(i).ToString(), CStr(dsSub.Tables(0).Rows(0).Item(i)))
                Next

                ReturnArr = objDAL.FnChngAcctStatus_UPD(objXMLMsg.FuncSetXMLString(ColnEntVar, dsModified, StrErrMsg), AllowOverride)
                StrErrMsg = ReturnArr(1)
                If ReturnArr(0) = "-1" Then
                    ReturnArr = objUnAuth.FnDeleteUnAuth(strUnqID, strMnuID, strScrMVal, strOprBrID)
                    If ReturnArr(0) = "-1" Then
                        strMsgID = "P003"
                    Else
                        strMsgID = "E002"
                    End If
                Else
                    strMsgID = "E002"
                End If
            Else
                If ReturnArr(0) = "2" Then
                    strMsgID = "P014"
                    ReturnArr(0) = "-1"
                ElseIf ReturnArr(0) = "3" Then
                    strMsgID = "P007"
                ElseIf ReturnArr(0) = "4" Then
                    strMsgID = "V040"
                ElseIf ReturnArr(0) = "5" Then
                    strMsgID = "P008"
                End If
            End If
            objuna = Nothing
            StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, strMsgID, "PROCESS", objTTDepr.FNReadResource(strMsgID, strLang, "MSG"), "")

            If ReturnArr(0) = "-1" Then
                AuthArr(0) = "-1"
                objTxn.FuncCommitTransaction(strUnqID)
            Else
                AuthArr(0) = "0"
                objTxn.FuncRollbackTransaction(strUnqID)
            End If
            AuthArr(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
            Return AuthArr
        Catch ex As Exception
            If strTxnFlg = "Y" Then
                objTxn.FuncRollbackTransaction(strUnqID)
            End If
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Begins a read-committed transaction and rejects the objUnAuth entry. Any result other than
    ''' "0" then updates the status with dsOM minus TBLCONTROLDEF. A final "-1" commits with P004,
    ''' and anything else rolls back with E002. For example, a reject result of "0" skips the update
    ''' and rolls back.
    ''' </summary>
    Private Function FnReject(ByVal Xmlstr As String, ByVal AllowOverride As Boolean) As String()
        Dim RetArr(2) As String
        Dim DS As DataSet
        Try
            DS = New DataSet
            objXMLMsg.FuncGetXMLString(Xmlstr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)
            DS = dsOM.Copy
            DS.Tables.Remove("TBLCONTROLDEF")
            objTxn.FuncBeginTransaction(strUnqID, DAComCon.UdtTransactionLevel.ReadCommited)
            strTxnFlg = "Y"
            RetArr = objUnAuth.FnReject(strUnqID, strMnuID, strScrMVal, strOprBrID)
            If RetArr(0) <> "0" Then
                RetArr = objDAL.FnChngAcctStatus_UPD(objXMLMsg.FuncSetXMLString(ColnEntVar, DS, StrErrMsg), AllowOverride)
                StrErrMsg = RetArr(1)
            End If
            If RetArr(0) = "-1" Then
                StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P004", "PROCESS", objTTDepr.FNReadResource("P004", strLang, "MSG"), "")
                objTxn.FuncCommitTransaction(strUnqID)
            Else
                StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "E002", "Error", objTTDepr.FNReadResource("E002", strLang, "MSG"), "")
                objTxn.FuncRollbackTransaction(strUnqID)
            End If
            RetArr(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
            Return RetArr

        Catch ex As Exception
            If strTxnFlg = "Y" Then
                objTxn.FuncRollbackTransaction(strUnqID)
            End If
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Reads row 0 of INT_tAcctMst. "Open" sets task SelAccOpen and stamps AcctOpenDt, and "Closed"
    ''' sets SelAccClosed and stamps AcctCloseDt. An empty status with Freezed "Y" sets ChkFreeze
    ''' and stamps FreezedDt. Anything else sets SelAccDefault without a date. For example, status
    ''' "" with Freezed "N" gives SelAccDefault. Each stamp uses evBusnsDt from ColnEntVar.
    ''' </summary>
    Private Function FnSetTaskGrp(ByVal dsOM As DataSet) As DataSet
        Try
            ' The parameter shadows the dsOM field. The rows changed here belong to the DataSet
            ' passed in, which is returned, and the task name goes into the shared ColnEntVar.
            If dsOM.Tables("INT_tAcctMst").Rows(0).Item("AcctStatus") = "Open" Then
                objBSyGen.FnChngEntColValues(ColnEntVar, "evTASKNAME", "SelAccOpen")
                dsOM.Tables("INT_tAcctMst").Rows(0).Item("AcctOpenDt") = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBusnsDt")
            ElseIf dsOM.Tables("INT_tAcctMst").Rows(0).Item("AcctStatus") = "Closed" Then
                objBSyGen.FnChngEntColValues(ColnEntVar, "evTASKNAME", "SelAccClosed")
                dsOM.Tables("INT_tAcctMst").Rows(0).Item("AcctCloseDt") = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBusnsDt")
            ElseIf dsOM.Tables("INT_tAcctMst").Rows(0).Item("AcctStatus") = "" And dsOM.Tables("INT_tAcctMst").Rows(0).Item("Freezed") = "Y" Then
                objBSyGen.FnChngEntColValues(ColnEntVar, "evTASKNAME", "ChkFreeze")
                dsOM.Tables("INT_tAcctMst").Rows(0).Item("FreezedDt") = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBusnsDt")
            Else
                objBSyGen.FnChngEntColValues(ColnEntVar, "evTASKNAME", "SelAccDefault")
            End If
            Return dsOM
        Catch ex As Exception
            Throw
        End Try
    End Function

    ''sub procedure to assign some descrptions for the new entred or modifyed codes.
    Private Function FnAssignDescrFlds()
        Try
            Dim DSet As New DataSet
            Dim strVal() As String
            ' Looks up descriptions by BrID and PrdID from row 0 of strTName. On "-1", the
            ' result's first table supplies BrName for DBrID and its second table supplies PrdDesc
            ' for DPrdID. Any other status leaves both columns as they were.
            strVal = objDAL.FnGetDescFld(strUnqID, dsOM.Tables(strTName).Rows(0).Item("BrID"), dsOM.Tables(strTName).Rows(0).Item("PrdID"), "")
            If strVal(0) = "-1" Then
                DSet = objTTDepr.FnXMLToDS(strVal(1), "")
                dsOM.Tables(strTName).Rows(0).Item("DBrID") = DSet.Tables(0).Rows(0).Item("BrName")
                dsOM.Tables(strTName).Rows(0).Item("DPrdID") = DSet.Tables(1).Rows(0).Item("PrdDesc")
            End If
        Catch ex As Exception
            Throw
        End Try
    End Function


End Class
End Namespace
