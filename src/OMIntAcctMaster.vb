' Serves screen requests for one internal account master record, held as row 0 of table
' "INT_tAcctMst" in the working dataset dsOM together with the control tables "TBLCONTROL" and
' "TBLCONTROLDEF". FnFetchFrmDB, FnSetToDB, FnDeleteFrmDB and FnCallFrmUIEvent each parse the
' request XML into dsOM and ColnEntVar, build the connection key strUnqID from user, menu and
' date-time values, open a connection under that key and close it in Finally. Fetches route by the
' operation tag to key validation, FnFetchDetls, FnFetchHDU and FnChkRtnDS. Saves route to
' FnConfirm (insert or update, approve, reject) or FnSetDraft, each inside its own transaction.
' Most methods return a string array whose element 0 is "-1" for success or "0" for failure and
' whose element 1 is the response XML. The private helpers read fields that the entry points set
' (strUnqID, strOPRTN, strMnuID, strScrMVal, strOprBrID), so they only work when called after
' those assignments.
Imports System.Xml
Imports System.Data
Imports WELNONO.WELNONOGEN
Imports WELNONO.DAL_WELNONO
Imports WELNONOFRW.FRW
Imports TTDataAccess.FRW
''' <summary>
''' Per-request values live in instance fields rather than locals, so one instance handles one
''' request at a time; a second call on the same instance overwrites dsOM, strUnqID and the other
''' fields the first call still depends on.
''' </summary>
Public Class OMIntAcctMaster
    Dim XMLCaption As String
    ''' <summary>
    ''' Working dataset for the current request; row 0 of "INT_tAcctMst" is the account, row 0 of
    ''' "TBLCONTROL" carries screen values such as Address, and row 0 of "TBLCONTROLDEF" carries
    ''' HDU_PK_ID. Several methods replace it entirely with a freshly built dataset.
    ''' </summary>
    Dim dsOM As DataSet
    ''' <summary>
    ''' Entity-column values that travel with the XML; read with FnRtnEntColValue, changed with
    ''' FnChngEntColValues, and filled or written back by FuncGetXMLString and FuncSetXMLString.
    ''' </summary>
    Dim ColnEntVar() As Collection
    Dim strLang As String                       'For holding the XMLCaption and the Language chosen in the Home Page
    ''' <summary>
    ''' Set to "Y" once a transaction has been started so the Catch blocks of the save paths issue a
    ''' rollback only when there is something to roll back.
    ''' </summary>
    Dim strTxnFlg As String = "N"               'Flag to control the rollback of the transaction
    Dim strKeyID As String                      'Holds the HDU Primary Key.
    ''' <summary>
    ''' Record key in the form BrID|PrdID|AcctID, for example branch "01", product "SB" and account
    ''' "100" give "01|SB|100"; it keys the unauthorized-record, draft, address and record-status
    ''' calls.
    ''' </summary>
    Dim strScrMVal As String                    'Holds the Record Related Info.
    Dim strConn As String                       'Holds the Connection String.
    Private StrErrMsg As String
    Private XMLSchema As String
    Private strScrID As String
    Private strUsrID As String
    Private strOPRTN As String
    Private strMnuID As String
    Private strLogDt As String
    ''' <summary>
    ''' Concatenation of user ID, menu ID and request date-time; objTxn addresses the connection and
    ''' transaction by this string, so every data call within one request must pass the same value.
    ''' </summary>
    Private strUnqID As String
    Private strOprBrID As String
    Private strDispFld As String
    Private strTName As String
    Dim dsAddress As DataSet
    Dim dt As New DataTable
    Dim dsparam As New DataSet
    Dim strparam As String
    Dim strprid As String
    Dim strAccparam() As String = New String(2) {}
    Dim strAcctid As String
    Dim dtintR As New DataTable
    Dim DsIntR As New DataSet
    Dim StrIntRt As String
    Dim StrIntRtd(2) As String
    Dim strDatetime As String
    Dim dsCusAdds As New DataSet
#Region "Declarations"
    ''' <summary>
    ''' Parent screen context; when _ParentMnuId is not empty, FnSetUnAuthorize first makes sure an
    ''' unauthorized record exists for the parent menu, stored with _ParentXML.
    ''' </summary>
    Private _ParentMnuId As String
    Private _ParentScrId As String
    Private _ParentXML As String

#End Region

#Region "Properties"
    ''' <summary>
    ''' Caption text copied into objBL before each validation call.
    ''' </summary>
    Public Property ScrXmlCaption() As String
        Set(Value As String)
            XMLCaption = Value
        End Set
        Get
            ScrXmlCaption = XMLCaption
        End Get
    End Property
    ''' <summary>
    ''' Schema text handed to every FuncGetXMLString call to parse request XML, so it has to be set
    ''' before any entry point runs.
    ''' </summary>
    Public Property ScrXmlSchema() As String
        Set(Value As String)
            XMLSchema = Value
        End Set
        Get
            ScrXmlSchema = XMLSchema
        End Get
    End Property
    Public Property ParentScrId() As String
        Set(ByVal value As String)
            _ParentScrId = value
        End Set
        Get
            Return _ParentScrId
        End Get
    End Property
    Public Property ParentMnuId() As String
        Set(ByVal value As String)
            _ParentMnuId = value
        End Set
        Get
            Return _ParentMnuId
        End Get
    End Property
    ''' <summary>
    ''' XML stored as the parent menu's unauthorized record when FnSetUnAuthorize has to create one.
    ''' </summary>
    Public Property ParentXML() As String
        Set(ByVal value As String)
            _ParentXML = value
        End Set
        Get
            Return _ParentXML
        End Get
    End Property
#End Region

    ''' <summary>
    ''' Address store; the calls below pass strScrMVal as the key and "IAC" or the menu ID as the
    ''' purpose.
    ''' </summary>
    Private objAdds As New DAL_Address
    '* Instantiating the classes
    Dim objBSyGen As New WELNONOGEN.clsWELNONOGEN
    Dim objDALBSy As New DAL_WELNONO.clsWELNONO

    Dim objBL As New BLINTAcctMaster
    Dim objDAL As New DALINTAcctMaster

    ''' <summary>
    ''' Connection and transaction helper keyed by the strUnqID string rather than by a connection
    ''' object.
    ''' </summary>
    Dim objTxn As New Global.TTDataAccess.FRW.TTDataAccess.DAComCon
    Dim objXMLMsg As New Global.WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage
    Dim objBConfg As New Global.WELNONOFRW.FRW.CBS_Config.CBS_Config
    Dim objSeqGen As New Global.WELNONOFRW.FRW.TTSeqCreator.DAComCon_SeqCreator
    Dim objUnAuth As New Global.WELNONOFRW.FRW.TTUnAuthorized.TTUnAuthorized
    Dim objTTDepr As New Global.WELNONOFRW.FRW.TTDeveloper.StrManip
    Dim objDrafts As New Global.WELNONOFRW.FRW.TTDraft.DAL_Draft

    ''' <summary>
    ''' Loads a record for display. The account name is looked up and written into the request
    ''' first, then "N" goes to key validation in objBL and the view tags go to FnView; on success
    ''' the returned XML is re-parsed, description fields are filled and, for tags other than "N",
    ''' the record's edit status and last-modified values are copied into ColnEntVar before the
    ''' final XML is built.
    ''' </summary>
    Public Function FnFetchFrmDB(XMLStr As String, Optional AllowOverride As Boolean = False) As String()
        Try
            '*Variable Declarations.
            Dim dsCtrl As DataSet
            Dim strDispVal() As String = New String(2) {}
            Dim strUndefined() As String = New String(2) {}
            Dim arrAcct() As String = New String(2) {}

            '* Initializing the variables.
            dsCtrl = New DataSet

            '* Setting the Input XML into the dataset object
            objXMLMsg.FuncGetXMLString(XMLStr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)

            '* Assigning the values from the Entiry Column Value Variable block.
            strScrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evScrId")
            strUsrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evUsrId")
            strOPRTN = objBSyGen.FnRtnEntColValue(ColnEntVar, "evOprtnTag")
            strMnuID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evMnuId")
            strLogDt = objBSyGen.FnRtnEntColValue(ColnEntVar, "evLogDt")
            strDatetime = objBSyGen.FnRtnEntColValue(ColnEntVar, "evDateTime")
            strOprBrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBrID")
            strLang = objBSyGen.FnRtnEntColValue(ColnEntVar, "evUsrBrwLang")
            strTName = "INT_tAcctMst"
            ' Assumes the request carries a row 0 in "INT_tAcctMst"; a missing table or row throws
            ' before any connection is opened.
            Dim str_stBrId As String = dsOM.Tables("INT_tAcctMst").Rows(0).Item("BrID")
            strUnqID = strUsrID & strMnuID & strDatetime
            strConn = objBConfg.GetCnStr
            objTxn.FuncCreateConnection(strUnqID, strConn)

            strScrMVal = str_stBrId & "|"
            strScrMVal = strScrMVal + dsOM.Tables("INT_tAcctMst").Rows(0).Item("PrdID") + "|"
            strScrMVal = strScrMVal + dsOM.Tables("INT_tAcctMst").Rows(0).Item("AcctID")
            ' Looks up the account name by account, branch, product and customer branch; element 1
            ' holds the result rows as XML.
            arrAcct = objDAL.FnGetAcctName(strUnqID, dsOM.Tables("INT_tAcctMst").Rows(0).Item("AcctID"), str_stBrId, dsOM.Tables("INT_tAcctMst").Rows(0).Item("PrdID"), dsOM.Tables("INT_tAcctMst").Rows(0).Item("CusBrId"))
            ' An empty lookup result comes back as "<NewDataSet />"; in that case AcctName and
            ' strDispFld keep whatever the request held.
            If arrAcct(1) IsNot Nothing And arrAcct(1) <> "<NewDataSet />" Then
                dsCtrl = objTTDepr.FnXMLToDS(arrAcct(1))
                dsOM.Tables("INT_tAcctMst").Rows(0).Item("AcctName") = dsCtrl.Tables("Table").Rows(0).Item("MemLName")
                strDispFld = dsOM.Tables("INT_tAcctMst").Rows(0).Item("AcctName")
            End If
            ' Re-serializes dsOM so the looked-up AcctName is part of the XML handed to the
            ' tag-specific calls below.
            strUndefined(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)

            ' objBL needs the caption and schema before FnKeyvaldtn parses the XML it is given.
            objBL.ScrXmlCaption = XMLCaption
            objBL.ScrXmlSchema = XMLSchema

            'Controlling Focus from Component Level.
            Select Case strOPRTN
                Case "N"
                    '* Fetching the Primary Key Value and Business Date.
                    strDispVal = objBL.FnKeyvaldtn(strUndefined(1))
                Case "V", "U", "M", "H", "G"
                    strDispVal = FnView(strUndefined(1))
            End Select
            ' On success element 1 holds the record XML, which is parsed back into dsOM so
            ' FnAssignDescrFlds and the status lookup work on the fetched record rather than the
            ' request.
            If strDispVal(0) = "-1" Then
                '***************************************************************************************
                '* Setting the XML Schema into the respective dataset.
                objXMLMsg.FuncGetXMLString(strDispVal(1), ColnEntVar, dsOM, StrErrMsg, XMLSchema)
                FnAssignDescrFlds()

                ' For tags other than "N" the record exists, so its SendToEdit, LstModBy and
                ' LstModDt values are copied into the entity variables evRecModifiedStatus,
                ' evModifiedBy and evModifiedDate; a failed status fetch just leaves them
                ' unchanged.
                If strOPRTN <> "N" Then
                    Dim dsStat As New DataSet
                    Dim strFetchrtn(2) As String
                    strFetchrtn = objDAL.FnFetchRecStat(strUnqID, dsOM.Tables("INT_tAcctMst").Rows(0).Item("BrID"), dsOM.Tables("INT_tAcctMst").Rows(0).Item("PrdID"), dsOM.Tables("INT_tAcctMst").Rows(0).Item("AcctID"))
                    If strFetchrtn(0) = "-1" Then
                        dsStat = objTTDepr.FnXMLToDS(strFetchrtn(1))
                        objBSyGen.FnChngEntColValues(ColnEntVar, "evRecModifiedStatus", dsStat.Tables(0).Rows(0).Item("SendToEdit"))
                        objBSyGen.FnChngEntColValues(ColnEntVar, "evModifiedBy", dsStat.Tables(0).Rows(0).Item("LstModBy"))
                        objBSyGen.FnChngEntColValues(ColnEntVar, "evModifiedDate", dsStat.Tables(0).Rows(0).Item("LstModDt"))

                    End If
                End If

                'Assigning the success flag and setting the XML object.
                strDispVal(0) = "-1" : strDispVal(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
            End If
            '* Returning the Value.
            Return strDispVal
        Catch
            Throw
        Finally
            ' Runs on success and on exception, so the connection named by strUnqID is closed on
            ' every exit.
            objTxn.FuncCloseConnection(strUnqID)
        End Try
    End Function

    ''' <summary>
    ''' Routes save requests by operation tag: "NC", "MC", "GC", "A" and "R" go to FnConfirm, "NF"
    ''' and "GF" to FnSetDraft. The called methods start and finish their own transactions on the
    ''' connection opened here. Any other tag returns an array of Nothing elements. The original
    ''' request XML, not a re-serialized dsOM, is passed on.
    ''' </summary>
    Public Function FnSetToDB(XMLStr As String, AllowOverride As Boolean) As String()
        Try
            '* Variable Declarations.
            Dim arrDB(2) As String

            '* Setting the Input XML into the dataset object
            objXMLMsg.FuncGetXMLString(XMLStr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)

            '* Assgning the values from the Entiry Column Value Variable block.
            strScrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evScrId")
            strUsrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evUsrId")
            strOPRTN = objBSyGen.FnRtnEntColValue(ColnEntVar, "evOprtnTag")
            strMnuID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evMnuId")
            strLogDt = objBSyGen.FnRtnEntColValue(ColnEntVar, "evLogDt")
            strDatetime = objBSyGen.FnRtnEntColValue(ColnEntVar, "evDateTime")
            strLang = objBSyGen.FnRtnEntColValue(ColnEntVar, "evUsrBrwLang")
            strOprBrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBrID")
            strTName = "INT_tAcctMst"

            strUnqID = strUsrID & strMnuID & strDatetime

            strConn = objBConfg.GetCnStr
            objTxn.FuncCreateConnection(strUnqID, strConn)
            Dim str_stBrId As String = dsOM.Tables("INT_tAcctMst").Rows(0).Item("BrID")

            ' strScrMVal must be set here because FnConfirm, FnInsUpdINTMst and FnSetDraft use the
            ' field for the unauthorized, address and draft calls.
            strScrMVal = str_stBrId & "|"
            strScrMVal = strScrMVal + dsOM.Tables("INT_tAcctMst").Rows(0).Item("PrdID") + "|"
            strScrMVal = strScrMVal + dsOM.Tables("INT_tAcctMst").Rows(0).Item("AcctID")

            objBL.ScrXmlCaption = XMLCaption
            objBL.ScrXmlSchema = XMLSchema

            Select Case strOPRTN
                Case "NC", "MC", "A", "GC", "R"
                    arrDB = FnConfirm(XMLStr, AllowOverride)
                Case "NF", "GF"
                    arrDB = FnSetDraft(XMLStr)
            End Select

            '* Returning the Value.
            Return arrDB
        Catch
            Throw
        Finally
            'closing the trans object
            objTxn.FuncCloseConnection(strUnqID)
        End Try
    End Function

    '******************************************************************************
    '* Deleting user record Input parameter xml string
    '* Output parameter xml string
    '******************************************************************************

    Public Function FnDeleteFrmDB(Xmlstr As String, Optional AllowOverride As Boolean = False) As String()
        ' Deletes the record in one transaction. If FnAcctEntApprvdChk returns "-1", the
        ' unauthorized copy and then the master entry are deleted; otherwise
        ' FnAcctEntSendToEditChk must return "-1" for the same two deletions to run, and if it
        ' does not, message V099 is appended and nothing is deleted. The transaction commits only
        ' if element 0 is still "-1" at the end.
        Dim arrFnDelete(2) As String
        'Checking the status of RecAppr in order to send an Authentication message.
        Try
            '* Setting the Input XML into the dataset object
            objXMLMsg.FuncGetXMLString(Xmlstr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)

            '* Assgning the values from the Entiry Column Value Variable block.
            strScrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evScrId")
            strUsrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evUsrId")
            strOPRTN = objBSyGen.FnRtnEntColValue(ColnEntVar, "evOprtnTag")
            strMnuID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evMnuId")
            strLogDt = objBSyGen.FnRtnEntColValue(ColnEntVar, "evLogDt")
            strDatetime = objBSyGen.FnRtnEntColValue(ColnEntVar, "evDateTime")
            strLang = objBSyGen.FnRtnEntColValue(ColnEntVar, "evUsrBrwLang")
            strOprBrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBrID")
            strTName = "INT_tAcctMst"

            strUnqID = strUsrID & strMnuID & strDatetime

            strConn = objBConfg.GetCnStr
            objTxn.FuncCreateConnection(strUnqID, strConn)

            ' The transaction starts before any delete so that removing the unauthorized copy and
            ' the master entry either both take effect or neither does.
            objTxn.FuncBeginTransaction(strUnqID)

            objBL.ScrXmlCaption = XMLCaption

            objBL.ScrXmlSchema = XMLSchema
            strScrMVal = dsOM.Tables(strTName).Rows(0).Item("BrID") + "|"
            strScrMVal = strScrMVal + dsOM.Tables(strTName).Rows(0).Item("PrdID") + "|"
            strScrMVal = strScrMVal + dsOM.Tables(strTName).Rows(0).Item("AcctID")

            Select Case strOPRTN
                Case "D"
                    arrFnDelete(0) = objDAL.FnAcctEntApprvdChk(strUnqID, dsOM.Tables(strTName).Rows(0).Item("BrID"), dsOM.Tables(strTName).Rows(0).Item("PrdID"), dsOM.Tables(strTName).Rows(0).Item("AcctID"))
                    If arrFnDelete(0) = "-1" Then

                        ' The unauthorized copy is removed before the master entry; if this step
                        ' fails the master delete is skipped and the non-"-1" status leads to a
                        ' rollback.
                        arrFnDelete = objUnAuth.FnDelUnAuthRecs(strUnqID, strMnuID, strScrMVal, strLang)

                        If arrFnDelete(0) = "-1" Then
                            arrFnDelete = objDAL.FnDelAcctEntMst(strUnqID, dsOM.Tables(strTName).Rows(0).Item("BrID"), dsOM.Tables(strTName).Rows(0).Item("PrdID"), dsOM.Tables(strTName).Rows(0).Item("AcctID"), strLang)

                            If arrFnDelete(0) = "-1" Then
                                ' Success message P002 is appended and placed in element 1;
                                ' element 1 is rebuilt as full response XML after the Select.
                                StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P002", "PROCESS", objTTDepr.FNReadResource("P002", strLang, "MSG"), "")
                                arrFnDelete(1) = StrErrMsg
                            Else
                                ' The DAL's message becomes the response message, and element 0 is
                                ' forced to "0" so the rollback branch below runs whatever failure
                                ' code the DAL returned.
                                StrErrMsg = arrFnDelete(1)
                                arrFnDelete(0) = "0"
                            End If
                        End If
                    Else
                        arrFnDelete(0) = objDAL.FnAcctEntSendToEditChk(strUnqID, dsOM.Tables(strTName).Rows(0).Item("BrID"), dsOM.Tables(strTName).Rows(0).Item("PrdID"), dsOM.Tables(strTName).Rows(0).Item("AcctID"))
                        'Call the functionality to delete the unauthorized part before deleting the authorized part.
                        If arrFnDelete(0) = "-1" Then

                            arrFnDelete = objUnAuth.FnDelUnAuthRecs(strUnqID, strMnuID, strScrMVal, strLang)

                            If arrFnDelete(0) = "-1" Then
                                arrFnDelete = objDAL.FnDelAcctEntMst(strUnqID, dsOM.Tables(strTName).Rows(0).Item("BrID"), dsOM.Tables(strTName).Rows(0).Item("PrdID"), dsOM.Tables(strTName).Rows(0).Item("AcctID"), strLang)
                                If arrFnDelete(0) = "-1" Then
                                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P002", "PROCESS", objTTDepr.FNReadResource("P002", strLang, "MSG"), "")
                                Else
                                    StrErrMsg = arrFnDelete(1)
                                    arrFnDelete(0) = "0"
                                End If
                            End If
                        Else
                            StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "V099", "PROCESS", objTTDepr.FNReadResource("V099", strLang, "MSG"), "")
                        End If
                    End If
                    ' Commit happens only when every step in the chain left element 0 at "-1"; any
                    ' "0" or other code rolls back.
                    If arrFnDelete(0) = "-1" Then
                        objTxn.FuncCommitTransaction(strUnqID)
                    Else
                        objTxn.FuncRollbackTransaction(strUnqID)
                    End If
            End Select

            ' For tags other than "D" no commit or rollback is issued in this method, and element
            ' 0 stays Nothing.
            arrFnDelete(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
            Return arrFnDelete

        Catch ex As Exception
            ' Rolls back before rethrowing; the Finally block then closes the connection.
            objTxn.FuncRollbackTransaction(strUnqID)
            Throw
        Finally
            'closing the trans object
            objTxn.FuncCloseConnection(strUnqID)
        End Try

    End Function
    '******************************************************************************
    '* Function to manipulate the event raised by activeX-runtime in the form.
    '* input parameter xml string
    '* Output parameter xml string
    '******************************************************************************
    Public Function FnCallFrmUIEvent(XMLStr As String, Ctrl As String, EventName As String, Optional AllowOverride As Boolean = False) As String()
        ' Refreshes derived fields after a screen event: AcctCloseDt follows AcctStatus, and the
        ' stored address for the record is loaded into TBLCONTROL Address. Element 0 is "-1"
        ' whenever the method completes without an exception, even if no address is found.
        Try
            Dim dsItemdets As DataSet
            Dim dsCtrl As New DataSet
            Dim arrFnCall(2) As String
            objXMLMsg.FuncGetXMLString(XMLStr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)

            ' Example: with AcctStatus "Closed" the close date becomes the business date
            ' evBusnsDt; any other status, including "Open", blanks it.
            If dsOM.Tables("INT_tAcctMst").Rows(0).Item("AcctStatus") = "Closed" Then
                dsOM.Tables("INT_tAcctMst").Rows(0).Item("AcctCloseDt") = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBusnsDt")
            Else
                dsOM.Tables("INT_tAcctMst").Rows(0).Item("AcctCloseDt") = ""
            End If
            Dim arrAdds(2) As String
            ' Sets strUnqID and strScrMVal from this request and opens the connection they name.
            strUsrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evUsrId")
            strMnuID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evMnuId")
            strDatetime = objBSyGen.FnRtnEntColValue(ColnEntVar, "evDateTime")
            strUnqID = strUsrID & strMnuID & strDatetime
            strConn = objBConfg.GetCnStr
            objTxn.FuncCreateConnection(strUnqID, strConn)
            strScrMVal = dsOM.Tables("INT_tAcctMst").Rows(0).Item("BrID") & "|" & dsOM.Tables("INT_tAcctMst").Rows(0).Item("PrdID") & "|" & dsOM.Tables("INT_tAcctMst").Rows(0).Item("AcctID")
            ' Fetches the stored address rows for this record under purpose "IAC"; if the result
            ' is not "-1", the Address field keeps the value from the request.
            arrAdds = objAdds.FuncFetchAddDetail(strUnqID, strScrMVal, "IAC")
            If arrAdds(0) = "-1" Then
                dsItemdets = New DataSet
                dsItemdets = objTTDepr.FnXMLToDS(arrAdds(1))
                ' The address table is renamed "ITEMDET" and the dataset "NewDataSet" before
                ' FnXMLInAttrFrmt builds the Address string, the same table name FnFetchDetls and
                ' FnAssignAddsToDS use.
                dsItemdets.Tables(0).TableName = "ITEMDET"
                dsItemdets.DataSetName = "NewDataSet"
                dsOM.Tables("TBLCONTROL").Rows(0).Item("Address") = objTTDepr.FnXMLInAttrFrmt(dsItemdets)
            End If

            arrFnCall(0) = "-1"
            arrFnCall(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)

            Return arrFnCall

        Catch
            Throw
        Finally
            objTxn.FuncCloseConnection(strUnqID)
        End Try
    End Function

    '******************************************************************************
    '* Function to manipulate the Form Load event raised by activeX-runtime in the form.
    '* input parameter xml string
    '* Output parameter xml string
    '******************************************************************************
    Public Function FnInitPage(XMLStr As String, Optional AllowOverride As Boolean = False) As String()
        ' Builds defaults for a new record without opening a connection: branch and currency from
        ' the user's branch values, Freezed "N", AcctStatus "Open", AcctOpenDt set to the business
        ' date, and OprBrID in the control table.
        Dim arrinitPage(2) As String
        Try
            ' A fresh dataset is needed because FuncGetXMLString fills dsOM, and a dataset left
            ' from an earlier request on this instance would otherwise be reused.
            dsOM = New DataSet

            objXMLMsg.FuncGetXMLString(XMLStr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)
            dsOM.Tables("INT_tAcctMst").Rows(0).Item("BrID") = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBrId")
            dsOM.Tables("INT_tAcctMst").Rows(0).Item("AcctCy") = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBrCyId")
            dsOM.Tables("INT_tAcctMst").Rows(0).Item("Freezed") = "N"
            dsOM.Tables("INT_tAcctMst").Rows(0).Item("AcctStatus") = "Open"
            dsOM.Tables("INT_tAcctMst").Rows(0).Item("AcctOpenDt") = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBusnsDt")
            dsOM.Tables("TBLCONTROL").Rows(0).Item("OprBrID") = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBrID")
            arrinitPage(0) = "-1"
            arrinitPage(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
            Return arrinitPage
        Catch
            Throw
        End Try
    End Function

    '******************************************************************************
    '* Function to get List Items for List based Controls in the form.
    '* input parameter xml string
    '* Output parameter xml string
    '******************************************************************************
    Public Function FnRtnListItem(purpose As String, XMLStr As String) As String
        ' Returns the list rows for the given purpose as an XML string, not the usual status
        ' array; dsOM is replaced by the list dataset, so the instance no longer holds the screen
        ' record afterwards. No connection is opened in this method; only the key strUnqID is
        ' passed on.
        Try
            Dim arrColType As New Collection
            Dim arrColAlias As New Collection
            dsOM = New DataSet
            objXMLMsg.FuncGetXMLString(XMLStr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)
            strScrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evScrId")
            strUsrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evUsrId")
            strOPRTN = objBSyGen.FnRtnEntColValue(ColnEntVar, "evOprtnTag")
            strMnuID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evMnuId")
            strLogDt = objBSyGen.FnRtnEntColValue(ColnEntVar, "evLogDt")
            strDatetime = objBSyGen.FnRtnEntColValue(ColnEntVar, "evDateTime")

            strUnqID = strUsrID & strMnuID & strDatetime

            Select Case purpose
                Case "BSDON"
                Case "TSKTY"
                Case "DATTYP"
            End Select
            dsOM = objDALBSy.FnRtnListItem(strUnqID, purpose, arrColType, arrColAlias)
            Return objTTDepr.FnDSToXML(dsOM)
        Catch
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Writes one row of control directives (CTLID, ENABLE, VISIBLE, READONLY, ROWHIDE, CLEARCTL,
    ''' FOCUSTOCTRL) into table "TBLOMTASK" of the caller's dataset. By default the last existing
    ''' row is overwritten; with IsNewDataRow a row is appended and written. Example: with 2 rows,
    ''' the target index is 1, or 2 with IsNewDataRow, where 2 rows &lt;= index 2 causes a new row
    ''' to be added first. An empty table without IsNewDataRow gives index -1 and throws.
    ''' </summary>
    Public Function FnTaskGroup(ByRef dsTask As DataSet, ByVal CtlID As String, Optional ByVal yRnEnable As Char = "", Optional ByVal yRnVisible As Char = "", Optional ByVal yRnReadOnly As Char = "", Optional ByVal yRnRowHide As Char = "", Optional ByVal yRnClearCtl As Char = "", Optional ByVal FocusToCtlID As String = Nothing, Optional ByVal IsNewDataRow As Boolean = False)
        Try
            Dim intSetRowNo As Integer = dsTask.Tables("TBLOMTASK").Rows.Count - 1
            If IsNewDataRow = True Then
                intSetRowNo = intSetRowNo + 1
                If dsTask.Tables("TBLOMTASK").Rows.Count <= intSetRowNo Then
                    Dim drCntrl As DataRow
                    drCntrl = dsTask.Tables("TBLOMTASK").NewRow()
                    dsTask.Tables("TBLOMTASK").Rows.Add(drCntrl)
                End If
            End If
            dsTask.Tables("TBLOMTASK").Rows(intSetRowNo).Item("CTLID") = CtlID
            ' An argument left at its default compares equal to Nothing, so the column is written
            ' as "" instead of keeping an earlier value.
            If yRnEnable <> Nothing Then
                dsTask.Tables("TBLOMTASK").Rows(intSetRowNo).Item("ENABLE") = yRnEnable
            Else
                dsTask.Tables("TBLOMTASK").Rows(intSetRowNo).Item("ENABLE") = ""
            End If
            If yRnVisible <> Nothing Then
                dsTask.Tables("TBLOMTASK").Rows(intSetRowNo).Item("VISIBLE") = yRnVisible
            Else
                dsTask.Tables("TBLOMTASK").Rows(intSetRowNo).Item("VISIBLE") = ""
            End If
            If yRnReadOnly <> Nothing Then
                dsTask.Tables("TBLOMTASK").Rows(intSetRowNo).Item("READONLY") = yRnReadOnly
            Else
                dsTask.Tables("TBLOMTASK").Rows(intSetRowNo).Item("READONLY") = ""
            End If
            If yRnRowHide <> Nothing Then
                dsTask.Tables("TBLOMTASK").Rows(intSetRowNo).Item("ROWHIDE") = yRnRowHide
            Else
                dsTask.Tables("TBLOMTASK").Rows(intSetRowNo).Item("ROWHIDE") = ""
            End If
            If yRnClearCtl <> Nothing Then
                dsTask.Tables("TBLOMTASK").Rows(intSetRowNo).Item("CLEARCTL") = yRnClearCtl
            Else
                dsTask.Tables("TBLOMTASK").Rows(intSetRowNo).Item("CLEARCTL") = ""
            End If
            If FocusToCtlID <> Nothing Then
                dsTask.Tables("TBLOMTASK").Rows(intSetRowNo).Item("FOCUSTOCTRL") = FocusToCtlID
            Else
                dsTask.Tables("TBLOMTASK").Rows(intSetRowNo).Item("FOCUSTOCTRL") = ""
            End If
        Catch
            Throw
        End Try
    End Function

    '******************************************************************************
    'Private Functions for implementing requirements
    '******************************************************************************


    Private Function FnView(XMLStr As String) As String()
        ' Re-parses the given XML, then for "V" and "M" validates the key with objBL and, only if
        ' that returns "-1", loads the record through FnFetchDetls; "G", "U" and "H" go to
        ' FnFetchHDU. Other tags return an array of Nothing elements.
        Try
            Dim strViewDispVal(2) As String
            objXMLMsg.FuncGetXMLString(XMLStr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)
            Select Case strOPRTN
                Case "V", "M"
                    strViewDispVal = objBL.FnKeyvaldtn(XMLStr)
                    If strViewDispVal(0) = "-1" Then
                        strViewDispVal = FnFetchDetls(XMLStr)
                    End If
                Case "G", "U", "H"
                    strViewDispVal = FnFetchHDU(XMLStr)
            End Select
            Return strViewDispVal
        Catch
            Throw
        End Try
    End Function

    ''' <summary>
    ''' For "NC", "MC" and "GC" the record is validated first; a "0" result returns at once with the
    ''' validation messages serialized into element 1 and no transaction started. Only after
    ''' validation passes does FnInsUpdINTMst write anything. "A" goes to FnApprove and "R" to
    ''' FnReject; other tags return an array of Nothing elements.
    ''' </summary>
    Private Function FnConfirm(XMLStr As String, AllowOverride As Boolean) As String()
        Try
            '* Variable Declaration.
            Dim strRecVal() As String = New String(2) {}
            If strOPRTN = "NC" Or strOPRTN = "MC" Or strOPRTN = "GC" Then
                strRecVal = objBL.FnRecordValidation(XMLStr)
                If strRecVal(0) = "0" Then
                    '* If Failed in Validation then Returning from this block.
                    StrErrMsg = strRecVal(1) : strRecVal(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                    Return strRecVal
                Else
                    strRecVal = FnInsUpdINTMst(XMLStr, AllowOverride)
                End If
            ElseIf strOPRTN = "A" Then
                'Approve Module.
                strRecVal = FnApprove(XMLStr, AllowOverride)
            ElseIf strOPRTN = "R" Then
                'Reject.
                strRecVal = FnReject(XMLStr, AllowOverride)
            End If

            '* Returning the Value.
            Return strRecVal
        Catch
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Writes a new or modified record inside one transaction. FnChkApprv decides the audit stamps:
    ''' "0" stamps the row as approved by "Auto", otherwise it is stamped with APPROVE "N" and
    ''' SENDTOEDIT "Y" and FnSetUnAuthorize later records it in the unauthorized store. The master
    ''' write, the address save, the draft delete for "GC" and the unauthorized write must each
    ''' report "-1" for the final commit; any "0" rolls everything back.
    ''' </summary>
    Private Function FnInsUpdINTMst(Xmlstr As String, AllowOverride As Boolean) As String()
        Try

            Dim dsINTMst As New DataSet
            Dim dsOMFull As New DataSet
            Dim dsMain As New DataSet
            Dim dsOMTemp As New DataSet
            Dim strhduprid As String
            Dim strReturn(2) As String
            Dim strBrID As String
            Dim strAcctid As String
            Dim strDrftKeyvalue(2) As String
            Dim arrDraft(2) As String
            Dim dsDraftInfo As New DataSet
            objXMLMsg.FuncGetXMLString(Xmlstr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)
            strprid = dsOM.Tables("INT_tAcctMst").Rows(0).Item("PrdID")
            strAcctid = dsOM.Tables("INT_tAcctMst").Rows(0).Item("Acctid")
            strBrID = dsOM.Tables("INT_tAcctMst").Rows(0).Item("BrID")
            strKeyID = dsOM.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID")
            strScrMVal = strBrID & "|"
            strScrMVal = strScrMVal + dsOM.Tables("INT_tAcctMst").Rows(0).Item("PrdID") + "|"
            strScrMVal = strScrMVal + dsOM.Tables("INT_tAcctMst").Rows(0).Item("AcctID")
            strDispFld = dsOM.Tables("INT_tAcctMst").Rows(0).Item("AcctName")
            ' The audit columns are added to this copy only, so dsOM keeps its original shape for
            ' the response XML and for FnSetUnAuthorize.
            dsDraftInfo = dsOM.Copy
            If strOPRTN = "NC" Or strOPRTN = "GC" Then
                strReturn = objUnAuth.FnChkApprv(strUnqID, strMnuID)
                If strReturn(0) = "0" Then
                    FnAssignToDS(dsDraftInfo, "LSTAPPRVDBY", "Auto")
                    FnAssignToDS(dsDraftInfo, "LSTAPPRVDDT", strLogDt)
                    FnAssignToDS(dsDraftInfo, "APPROVE", "Y")
                    FnAssignToDS(dsDraftInfo, "REJECT", "N")
                    FnAssignToDS(dsDraftInfo, "SENDTOEDIT", "N")
                    FnAssignToDS(dsDraftInfo, "CRTDBY", strUsrID)
                    FnAssignToDS(dsDraftInfo, "CRTDDT", strLogDt)
                Else
                    FnAssignToDS(dsDraftInfo, "LSTAPPRVDBY", "")
                    FnAssignToDS(dsDraftInfo, "LSTAPPRVDDT", "")
                    FnAssignToDS(dsDraftInfo, "APPROVE", "N")
                    FnAssignToDS(dsDraftInfo, "REJECT", "")
                    FnAssignToDS(dsDraftInfo, "SENDTOEDIT", "Y")
                    FnAssignToDS(dsDraftInfo, "CRTDBY", strUsrID)
                    FnAssignToDS(dsDraftInfo, "CRTDDT", strLogDt)
                End If

                ' The transaction begins only after the approval check and stamping; from here on
                ' strTxnFlg makes the Catch block roll back.
                objTxn.FuncBeginTransaction(strUnqID)
                strTxnFlg = "Y"

                ' Element 1 is the message text and element 2 the key of the written row, which
                ' the address save below receives.
                strDrftKeyvalue = objDAL.FuncInsIntAcctsMst(objXMLMsg.FuncSetXMLString(ColnEntVar, dsDraftInfo, StrErrMsg), AllowOverride)
                StrErrMsg = strDrftKeyvalue(1)
                strhduprid = strDrftKeyvalue(2)
                ' The address is saved only when the insert succeeded and the screen sent a
                ' non-empty Address; the save result replaces strDrftKeyvalue, so a failed save
                ' turns the outcome into "0" and adds E002.
                If strDrftKeyvalue(0) = "-1" AndAlso dsOM.Tables("TBLCONTROL").Rows(0).Item("Address") <> "" Then
                    Dim dsadd As DataSet = New DataSet
                    FnAssignAddsToDS(dsadd, "IAC", strScrMVal, 1, dsOM.Tables("TBLCONTROL").Rows(0).Item("Address"), strLogDt, strUsrID, strOPRTN)
                    strDrftKeyvalue = objAdds.FuncSetToDB(strUnqID, objTTDepr.FnXMLInAttrFrmt(dsadd), strhduprid)
                    If strDrftKeyvalue(0) = "0" Then
                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "E002", "Error", objTTDepr.FNReadResource("E002", strLang, "MSG"), "")
                    End If
                End If
                ' For "GC" the draft named by HDU_PK_ID is deleted once the record is saved; if
                ' the delete returns "0", P027 is appended and the "0" forces a rollback of the
                ' whole save.
                If strOPRTN = "GC" And strDrftKeyvalue(0) = "-1" Then

                    strDrftKeyvalue = objDrafts.FnDeleteDraft(strUnqID, strKeyID)
                    If strDrftKeyvalue(0) = "0" Then
                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P027", "Error", objTTDepr.FNReadResource("P027", strLang, "MSG"), "")
                    Else
                        strDrftKeyvalue(1) = StrErrMsg
                    End If
                End If
            ElseIf strOPRTN = "MC" Then
                ' For "MC" with a "0" approval result the row is stamped with APPROVE "Y" and
                ' SENDTOEDIT "Y" plus the modifier and date, the address is saved under the menu
                ' ID as purpose, and the master is updated.
                strReturn = objUnAuth.FnChkApprv(strUnqID, strMnuID)
                If strReturn(0) = "0" Then
                    FnAssignToDS(dsDraftInfo, "APPROVE", "Y")
                    FnAssignToDS(dsDraftInfo, "SENDTOEDIT", "Y")
                    FnAssignToDS(dsDraftInfo, "LSTMODDT", strLogDt)
                    FnAssignToDS(dsDraftInfo, "LSTMODBY", strUsrID)
                    objTxn.FuncBeginTransaction(strUnqID)
                    strTxnFlg = "Y"
                    If dsOM.Tables("TBLCONTROL").Rows(0).Item("Address") <> "" Then
                        Dim dsaddmod As DataSet = New DataSet
                        FnAssignAddsToDS(dsaddmod, strMnuID, strScrMVal, 1, dsOM.Tables("TBLCONTROL").Rows(0).Item("Address"), strLogDt, strUsrID, strOPRTN)
                        strDrftKeyvalue = objAdds.FuncSetToDB(strUnqID, objTTDepr.FnXMLInAttrFrmt(dsaddmod), strhduprid)
                        If strDrftKeyvalue(0) = "0" Then
                            StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "E002", "Error", objTTDepr.FNReadResource("E002", strLang, "MSG"), "")
                        End If
                    End If
                    ' strDrftKeyvalue(0) is still Nothing when no address was sent, and Nothing
                    ' differs from "0", so the master update runs in that case too; it is skipped
                    ' only when the address save returned "0".
                    If strDrftKeyvalue(0) <> "0" Then
                        strDrftKeyvalue = objDAL.FuncUpdIntAcctsMst(objXMLMsg.FuncSetXMLString(ColnEntVar, dsDraftInfo, StrErrMsg), AllowOverride)
                        StrErrMsg = strDrftKeyvalue(1)
                        strhduprid = strDrftKeyvalue(2)
                    End If
                Else

                    ' With approval required, only the modifier and date are stamped and the
                    ' master is updated without saving the address here.
                    FnAssignToDS(dsDraftInfo, "LSTMODDT", strLogDt)
                    FnAssignToDS(dsDraftInfo, "LSTMODBY", strUsrID)
                    objTxn.FuncBeginTransaction(strUnqID)
                    strTxnFlg = "Y"
                    strDrftKeyvalue = objDAL.FuncUpdIntAcctsMst(objXMLMsg.FuncSetXMLString(ColnEntVar, dsDraftInfo, StrErrMsg), AllowOverride)
                    StrErrMsg = strDrftKeyvalue(1)

                End If
            End If

            ' For "MC" with an approval result of "-1", element 0 is forced to "-1" whatever the
            ' update returned, so the flow always reaches the unauthorized-record step below.
            If strOPRTN = "MC" And strReturn(0) = "-1" Then
                strDrftKeyvalue(0) = "-1"
            End If
            If strDrftKeyvalue(0) = "-1" Then
                ' A second approval check decides whether an unauthorized record is written; when
                ' approval is not required, element 0 is set to "-1" and the save goes straight to
                ' commit.
                strDrftKeyvalue = objUnAuth.FnChkApprv(strUnqID, strMnuID)
                If strDrftKeyvalue(0) = "-1" Then
                    ' The unauthorized record stores dsOM as received, without the audit columns
                    ' added to dsDraftInfo.
                    strDrftKeyvalue = FnSetUnAuthorize(objTTDepr.FnDSToXML(dsOM), strUnqID, strOPRTN, strOprBrID, strLogDt, strUsrID)
                    If strOPRTN = "NC" And strReturn(0) = "-1" Then
                        strDrftKeyvalue(1) = StrErrMsg
                    End If
                    If strOPRTN = "MC" And strDrftKeyvalue(0) = "-1" Then
                        strDrftKeyvalue(1) = StrErrMsg
                    End If
                    If strDrftKeyvalue(0) = "0" Then
                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "E002", "Error", objTTDepr.FNReadResource("E002", strLang, "MSG"), "")
                    End If
                Else
                    strDrftKeyvalue(0) = "-1"
                End If
            End If
            ' Commit or rollback is decided by the last step's element 0; either way element 1 is
            ' the request record plus the accumulated messages.
            If strDrftKeyvalue(0) = "-1" Then
                objTxn.FuncCommitTransaction(strUnqID)
                arrDraft(0) = "-1"
                arrDraft(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
            Else
                objTxn.FuncRollbackTransaction(strUnqID)
                arrDraft(0) = "0"
                arrDraft(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
            End If
            Return arrDraft
        Catch
            ' Rolls back only if this request has started a transaction, then rethrows.
            If strTxnFlg = "Y" Then
                objTxn.FuncRollbackTransaction(strUnqID)
            End If
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Produces the next sequence value for strPurpose and branch. If the current-value query
    ''' returns no table or no rows, the sequence is first initialized with the fixed arguments
    ''' shown and used only if InitializeSeqProperties returns a positive count. When strOprn ends
    ''' in "C" (for example "NC" or "MC") the value is stored with SetNextValue; otherwise it is
    ''' only read. If any step returns an empty dataset, the result stays Nothing.
    ''' </summary>
    Public Function FuncAcctID(UniqueId As String, strPurpose As String, Optional strBranchID As String = "",
                            Optional strOprn As String = "", Optional strPrefix As String = "", Optional strSufix As String = "") As String
        Dim strRtrnVal As String
        Dim strGetCurrVal As String
        Dim strSetNextVal As String
        Dim dsNxtSeq As New DataSet
        Dim dsSetSeq As New DataSet
        Dim objSeq As Global.WELNONOFRW.FRW.TTSeqCreator.DAComCon_SeqCreator
        Dim intRtnVal As Integer
        Dim arrColVal As New Collection
        Dim arrColType As New Collection
        Dim arrColAlias As New Collection
        Try

            ' objSeq refers to the shared instance-level object; setting it to Nothing at the end
            ' only drops this local reference.
            objSeq = objSeqGen

            strGetCurrVal = objSeq.GetCurrentValue(UniqueId, strPurpose, strBranchID) ' if seq is present get the current value
            dsNxtSeq = objTTDepr.FnXMLToDS(strGetCurrVal)

            If dsNxtSeq.Tables.Count > 0 Then
                If dsNxtSeq.Tables(0).Rows.Count > 0 Then
                    strSetNextVal = objSeq.GetNextValue(UniqueId, strPurpose, strPrefix, strSufix, strBranchID) 'get the new value
                    dsSetSeq = objTTDepr.FnXMLToDS(strSetNextVal)

                    If dsSetSeq.Tables.Count > 0 Then
                        If dsSetSeq.Tables(0).Rows.Count > 0 Then

                            ' Right(strOprn, 1) takes the last character, so "GC" stores the value
                            ' while "N" or "" only reads it.
                            If Right(strOprn, 1) = "C" Then
                                strRtrnVal = objSeq.SetNextValue(UniqueId, dsSetSeq.Tables(0).Rows(0).Item("Value"), strPurpose, dsSetSeq.Tables(0).Rows(0).Item("ErrMsg"), strBranchID) 'If value is used then set it into the table

                                ' When SetNextValue reports Changed = "1", the fetched value was
                                ' not the one stored, so a further value is fetched and stored,
                                ' and the result comes from that second SetNextValue rather than
                                ' the first fetch.
                                If objTTDepr.FnXMLToDS(strRtrnVal).Tables(0).Rows(0).Item("Changed") = "1" Then 'check if the value is changed
                                    strSetNextVal = objSeq.GetNextValue(UniqueId, strPurpose, strPrefix, strSufix, strBranchID) ' if yes then set the next value
                                    dsSetSeq = objTTDepr.FnXMLToDS(strSetNextVal)
                                    If dsSetSeq.Tables.Count > 0 Then
                                        If dsSetSeq.Tables(0).Rows.Count > 0 Then
                                            strRtrnVal = objSeq.SetNextValue(UniqueId, dsSetSeq.Tables(0).Rows(0).Item("Value"), strPurpose, dsSetSeq.Tables(0).Rows(0).Item("ErrMsg"), strBranchID)
                                        End If
                                    End If
                                    FuncAcctID = objTTDepr.FnXMLToDS(strRtrnVal).Tables(0).Rows(0).Item("Value")
                                Else
                                    FuncAcctID = objTTDepr.FnXMLToDS(strSetNextVal).Tables(0).Rows(0).Item("Value")
                                End If
                            Else
                                FuncAcctID = objTTDepr.FnXMLToDS(strSetNextVal).Tables(0).Rows(0).Item("Value")
                            End If
                        End If
                    End If
                Else
                    ' This branch runs when the query returned a table with no rows; the one at
                    ' the outer Else runs when it returned no table, and both take the same
                    ' initialize, fetch and store steps.
                    intRtnVal = objSeq.InitializeSeqProperties(UniqueId, strPurpose, 1, 1, 10000, strPrefix, strSufix, "", "", strBranchID)
                    If intRtnVal > 0 Then
                        strSetNextVal = objSeq.GetNextValue(UniqueId, strPurpose, strPrefix, strSufix, strBranchID) 'get the new value
                        dsSetSeq = objTTDepr.FnXMLToDS(strSetNextVal)
                        If dsSetSeq.Tables.Count > 0 Then
                            If dsSetSeq.Tables(0).Rows.Count > 0 Then
                                If Right(strOprn, 1) = "C" Then
                                    strRtrnVal = objSeq.SetNextValue(UniqueId, dsSetSeq.Tables(0).Rows(0).Item("Value"), strPurpose, dsSetSeq.Tables(0).Rows(0).Item("ErrMsg"), strBranchID) 'If value is used then set it into the table
                                    If objTTDepr.FnXMLToDS(strRtrnVal).Tables(0).Rows(0).Item("Changed") = "1" Then 'check if the value is changed
                                        strSetNextVal = objSeq.GetNextValue(UniqueId, strPurpose, strPrefix, strSufix, strBranchID) ' if yes then set the next value
                                        dsSetSeq = objTTDepr.FnXMLToDS(strSetNextVal)
                                        If dsSetSeq.Tables.Count > 0 Then
                                            If dsSetSeq.Tables(0).Rows.Count > 0 Then
                                                strRtrnVal = objSeq.SetNextValue(UniqueId, dsSetSeq.Tables(0).Rows(0).Item("Value"), strPurpose, dsSetSeq.Tables(0).Rows(0).Item("ErrMsg"), strBranchID)
                                            End If
                                        End If
                                        FuncAcctID = objTTDepr.FnXMLToDS(strRtrnVal).Tables(0).Rows(0).Item("Value")
                                    Else
                                        FuncAcctID = objTTDepr.FnXMLToDS(strSetNextVal).Tables(0).Rows(0).Item("Value") ' else
                                    End If
                                Else
                                    FuncAcctID = objTTDepr.FnXMLToDS(strSetNextVal).Tables(0).Rows(0).Item("Value")
                                End If
                            End If
                        End If
                    End If
                End If
            Else
                intRtnVal = objSeq.InitializeSeqProperties(UniqueId, strPurpose, 1, 1, 10000, strPrefix, strSufix, "", "", strBranchID)
                If intRtnVal > 0 Then
                    strSetNextVal = objSeq.GetNextValue(UniqueId, strPurpose, strPrefix, strSufix, strBranchID) 'get the new value
                    dsSetSeq = objTTDepr.FnXMLToDS(strSetNextVal)
                    If dsSetSeq.Tables.Count > 0 Then
                        If dsSetSeq.Tables(0).Rows.Count > 0 Then
                            If Right(strOprn, 1) = "C" Then
                                strRtrnVal = objSeq.SetNextValue(UniqueId, dsSetSeq.Tables(0).Rows(0).Item("Value"), strPurpose, dsSetSeq.Tables(0).Rows(0).Item("ErrMsg"), strBranchID) 'If value is used then set it into the table
                                If objTTDepr.FnXMLToDS(strRtrnVal).Tables(0).Rows(0).Item("Changed") = "1" Then 'check if the value is changed
                                    strSetNextVal = objSeq.GetNextValue(UniqueId, strPurpose, strPrefix, strSufix, strBranchID) ' if yes then set the next value
                                    dsSetSeq = objTTDepr.FnXMLToDS(strSetNextVal)
                                    If dsSetSeq.Tables.Count > 0 Then
                                        If dsSetSeq.Tables(0).Rows.Count > 0 Then
                                            strRtrnVal = objSeq.SetNextValue(UniqueId, dsSetSeq.Tables(0).Rows(0).Item("Value"), strPurpose, dsSetSeq.Tables(0).Rows(0).Item("ErrMsg"), strBranchID)
                                        End If
                                    End If
                                    FuncAcctID = objTTDepr.FnXMLToDS(strRtrnVal).Tables(0).Rows(0).Item("Value")
                                Else
                                    FuncAcctID = objTTDepr.FnXMLToDS(strSetNextVal).Tables(0).Rows(0).Item("Value") ' else
                                End If
                            Else
                                FuncAcctID = objTTDepr.FnXMLToDS(strSetNextVal).Tables(0).Rows(0).Item("Value")
                            End If
                        End If
                    End If
                End If
            End If

            objSeq = Nothing

        Catch ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Loads a record for "V" or "M". A pending unauthorized copy for strScrMVal is returned
    ''' through FnChkRtnDS unless the tag is "V"; otherwise the master row is read, blank DBrID and
    ''' DPrdID columns are added for FnAssignDescrFlds to fill, the "IAC" address is loaded into
    ''' TBLCONTROL, and dsOM is rebuilt as "DETAIL" with three tables. Result "0" adds P019 for "V"
    ''' or V017 otherwise; "6" adds P009 and becomes "0".
    ''' </summary>
    Private Function FnFetchDetls(XMLstr As String) As String()
        Try

            Dim dsAdds As DataSet
            Dim dsCtrl As DataSet
            Dim dtmain As DataTable
            Dim dtcntrl As DataTable
            Dim dtcntrldef As DataTable
            Dim dsdefault, dsOMfull As DataSet
            Dim hduprid As String
            Dim strReturn(2) As String
            Dim arrFnGetAddress(2) As String
            Dim dtAddress As DataTable
            Dim str_strBrID As String
            Dim str_stPrdID As String
            Dim str_strAcctID As String


            dsdefault = New DataSet
            dsOMfull = New DataSet
            dsCtrl = New DataSet
            dsAdds = New DataSet
            dtmain = New DataTable("INT_tAcctMst")
            dtcntrl = New DataTable("TBLCONTROL")
            dtcntrldef = New DataTable("TBLCONTROLDEF")
            Dim strArr(2) As String
            Dim objDALACCTMGMT As DALINTAcctMaster

            objDALACCTMGMT = objDAL

            objXMLMsg.FuncGetXMLString(XMLstr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)
            str_strBrID = dsOM.Tables("INT_tAcctMst").Rows(0).Item("BrID")
            str_stPrdID = dsOM.Tables("INT_tAcctMst").Rows(0).Item("PrdID")
            str_strAcctID = dsOM.Tables("INT_tAcctMst").Rows(0).Item("AcctID")
            strScrMVal = str_strBrID & "|" & str_stPrdID & "|" & str_strAcctID
            hduprid = dsOM.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID")
            '*Retreiving the control table from the Dataset
            dtcntrl = dsOM.Tables("TBLCONTROL").Copy
            dtcntrldef = dsOM.Tables("TBLCONTROLDEF").Copy

            'check for unauthorised record
            strReturn = objUnAuth.FnFetchFrmUnAuth(strUnqID, strMnuID, strScrMVal, strOprBrID)
            ' "V" always reads the master record, even when an unauthorized copy exists.
            If strReturn(0) = "-1" And strOPRTN <> "V" Then
                '*Returning the dataset to the main table
                strReturn = FnChkRtnDS(objTTDepr.FnXMLToDS(strReturn(1)), XMLstr, strOPRTN)
            Else

                strReturn = objDAL.FuncFetchIntAcctsMst(strUnqID, strOPRTN, strMnuID, str_strBrID, str_stPrdID, str_strAcctID, hduprid)
                If strReturn(0) = "-1" Then
                    dsAdds = objTTDepr.FnXMLToDS(strReturn(1))
                    dtmain = dsAdds.Tables(0).Copy
                    ' The new columns are typed String and set to "" so the XML contains them
                    ' before FnAssignDescrFlds writes the names.
                    dtmain.Columns.Add("DBrID", System.Type.GetType("System.String"))
                    dtmain.Columns.Add("DPrdID", System.Type.GetType("System.String"))
                    dtmain.Rows(0).Item("DPrdID") = ""
                    dtmain.Rows(0).Item("DBrID") = ""
                    dtmain.TableName = "INT_tAcctMst"
                    dtAddress = New DataTable
                    arrFnGetAddress = objAdds.FuncFetchAddDetail(strUnqID, strScrMVal, "IAC")
                    If arrFnGetAddress(0) = "-1" Then
                        dsAdds = New DataSet
                        dsAdds = objTTDepr.FnXMLToDS(arrFnGetAddress(1))
                        dsAdds.Tables(0).TableName = "ITEMDET"
                        ' The same address string fills Address and Add_Hidden.
                        dtcntrl.Rows(0).Item("Address") = objTTDepr.FnXMLInAttrFrmt(dsAdds)
                        dtcntrl.Rows(0).Item("Add_Hidden") = objTTDepr.FnXMLInAttrFrmt(dsAdds)
                    End If

                    dsOM = New DataSet
                    dsOM.Tables.Add(dtmain)
                    dsOM.Tables.Add(dtcntrl)
                    dsOM.Tables.Add(dtcntrldef)
                    dsOM.DataSetName = "DETAIL"
                    strReturn(0) = "-1"

                    '* To Display the Record Status. 
                    objDALBSy.FnReturnRecStatusEnt(strUnqID, strLang, strMnuID, strScrMVal, ColnEntVar, strOPRTN, strOprBrID, "Y", "N")
                    strReturn(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                End If
            End If
            ' A result code other than "-1", "0" or "6" leaves both elements of strArr as Nothing.
            If strReturn(0) = "-1" Then
                strArr(0) = "-1"
                strArr(1) = strReturn(1)
            ElseIf strReturn(0) = "0" Then
                strArr(0) = "0"
                If strOPRTN = "V" Then
                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P019", "Process", objTTDepr.FNReadResource("P019", strLang, "MSG"), "")
                Else
                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "V017", "Validations", objTTDepr.FNReadResource("V017", strLang, "MSG"), "")
                End If
                strArr(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
            ElseIf strReturn(0) = "6" Then
                StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P009", "Error", objTTDepr.FNReadResource("P009", strLang, "MSG"), "")
                strArr(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                strArr(0) = "0"
            End If
            Return strArr

        Catch
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Approves the pending unauthorized record for strScrMVal in one transaction. A "1" result
    ''' carries a row whose column 0 is the stored record XML and whose other columns are values to
    ''' carry over; the record is written to the master with APPROVE "Y", REJECT "N" and SENDTOEDIT
    ''' "N", its address is saved, and the unauthorized row is deleted, giving P003 on success or
    ''' E002 on any failure. Other results map to their own messages.
    ''' </summary>
    Public Function FnApprove(Xmlstr As String, AllowOverride As Boolean) As String()
        Try
            Dim strAuthReturn(2) As String
            Dim strAdvErr As String
            Dim dsDrftHF As DataSet
            Dim dsOMFull As New DataSet
            Dim dsMain As New DataSet
            Dim dsOMTemp As New DataSet
            Dim strhduprid As String
            Dim arrDraft(2) As String
            Dim intCount As Integer
            Dim dsInsDrft As DataSet

            dsInsDrft = New DataSet

            dsDrftHF = New DataSet

            dsOMTemp = New DataSet
            dsMain = New DataSet
            dsOMFull = New DataSet
            objXMLMsg.FuncGetXMLString(Xmlstr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)
            ' Rebuilt with the same formula FnSetToDB used, so it names the connection already
            ' opened for this request.
            strUnqID = strUsrID & strMnuID & strDatetime
            strScrMVal = dsOM.Tables("INT_tAcctMst").Rows(0).Item("BrID") + "|"
            strScrMVal = strScrMVal + dsOM.Tables("INT_tAcctMst").Rows(0).Item("PrdID") + "|"
            strScrMVal = strScrMVal + dsOM.Tables("INT_tAcctMst").Rows(0).Item("AcctID")
            strprid = dsOM.Tables("INT_tAcctMst").Rows(0).Item("PrdID")
            strAcctid = dsOM.Tables("INT_tAcctMst").Rows(0).Item("Acctid")
            objTxn.FuncBeginTransaction(strUnqID)
            strTxnFlg = "Y"
            With objUnAuth
                strAuthReturn = .FnApprove(strUnqID, strMnuID, strScrMVal, strOprBrID, strUsrID, strLogDt)
                If strAuthReturn(0) = "1" Then

                    dsDrftHF = objTTDepr.FnXMLToDS(strAuthReturn(1))
                    ' Column 0 of the returned row is itself XML and is parsed into the record
                    ' dataset that replaces dsOM.
                    dsInsDrft = objTTDepr.FnXMLToDS(dsDrftHF.Tables(0).Rows(0).Item(0))
                    dsOM = dsInsDrft.Copy
                    dsOMFull = dsInsDrft.Copy
                    ' The loop starts at 1 to skip the XML column; each remaining column becomes a
                    ' new column of the same name in the record, filled with that value.
                    For intCount = 1 To dsDrftHF.Tables(0).Columns.Count - 1
                        FnAssignToDS(dsOMFull, dsDrftHF.Tables(0).Columns(intCount).ToString(), dsDrftHF.Tables(0).Rows(0).Item(intCount))
                    Next
                    FnAssignToDS(dsOMFull, "APPROVE", "Y")
                    FnAssignToDS(dsOMFull, "REJECT", "N")
                    FnAssignToDS(dsOMFull, "SENDTOEDIT", "N")

                    strAuthReturn = objDAL.FuncUpdIntAcctsMst(objXMLMsg.FuncSetXMLString(ColnEntVar, dsOMFull, StrErrMsg), AllowOverride)
                    StrErrMsg = strAuthReturn(1)
                    strhduprid = strAuthReturn(2)
                    ' dsOM and dsOMFull are both copies of the same parsed record, so the Address
                    ' tested here is the one passed to FnAssignAddsToDS.
                    If strAuthReturn(0) = "-1" AndAlso dsOM.Tables("TBLCONTROL").Rows(0).Item("Address") <> "" Then
                        FnAssignAddsToDS(dsMain, "IAC", strScrMVal, 1, dsOMFull.Tables("TBLCONTROL").Rows(0).Item("Address"), strLogDt, strUsrID, strOPRTN)
                        strAuthReturn = objAdds.FuncSetToDB(strUnqID, objTTDepr.FnXMLInAttrFrmt(dsMain), strhduprid, strOPRTN)
                        If strAuthReturn(0) = "0" Then
                            StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "E002", "Error", objTTDepr.FNReadResource("E002", strLang, "MSG"), "")
                        End If
                    End If
                    If strAuthReturn(0) = "-1" Then
                        ' The unauthorized row is deleted only after the master and address writes
                        ' succeed, inside the same transaction.
                        strAuthReturn = objUnAuth.FnDeleteUnAuth(strUnqID, strMnuID, strScrMVal, strOprBrID)
                        If strAuthReturn(0) = "-1" Then
                            strAdvErr = "P003"
                        Else
                            strAdvErr = "E002"
                        End If
                    Else
                        strAdvErr = "E002"
                    End If
                Else
                    ' Result "2 " maps to P014 and is treated as success, so the transaction
                    ' commits; "3", "4" and "5" map to P007, V040 and P008 and roll back.
                    If strAuthReturn(0) = "2 " Then
                        strAdvErr = "P014"
                        strAuthReturn(0) = "-1"
                    ElseIf strAuthReturn(0) = "3" Then
                        strAdvErr = "P007"
                    ElseIf strAuthReturn(0) = "4" Then
                        strAdvErr = "V040"
                    ElseIf strAuthReturn(0) = "5" Then
                        strAdvErr = "P008"

                    End If
                End If
            End With
            ' Exactly one message, chosen above, is appended for every outcome.
            StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, strAdvErr, "PROCESS", objTTDepr.FNReadResource(strAdvErr, strLang, "MSG"), "")

            If strAuthReturn(0) = "-1" Then

                arrDraft(0) = "-1"
                objTxn.FuncCommitTransaction(strUnqID)

            Else
                arrDraft(0) = "0"
                objTxn.FuncRollbackTransaction(strUnqID)
            End If
            ' After a "1" result dsOM is the approved record, so the response shows what was
            ' written.
            arrDraft(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
            Return arrDraft
        Catch
            If strTxnFlg = "Y" Then
                objTxn.FuncRollbackTransaction(strUnqID)
            End If
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Rejects the pending unauthorized record in one transaction. When objUnAuth.FnReject does not
    ''' return "0", the address is saved if one was sent and, unless that save returns "0", the
    ''' master is updated from a copy of the request record. The final element 0 decides between
    ''' P004 with commit and E002 with rollback.
    ''' </summary>
    Public Function FnReject(Xmlstr As String, AllowOverride As Boolean) As String()
        Try
            Dim dsMain As New DataSet
            Dim dsOMFull As New DataSet
            Dim strReturn(2) As String
            objXMLMsg.FuncGetXMLString(Xmlstr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)


            strScrMVal = dsOM.Tables("INT_tAcctMst").Rows(0).Item("BrID") + "|"
            strScrMVal = strScrMVal + dsOM.Tables("INT_tAcctMst").Rows(0).Item("PrdID") + "|"
            strScrMVal = strScrMVal + dsOM.Tables("INT_tAcctMst").Rows(0).Item("AcctID")

            ' strUnqID comes from FnSetToDB, which opened the connection under that key.
            objTxn.FuncBeginTransaction(strUnqID)
            strTxnFlg = "Y"
            strReturn = objUnAuth.FnReject(strUnqID, strMnuID, strScrMVal, strOprBrID)

            If strReturn(0) <> "0" Then
                Dim dsFnCntrlGl As New DataSet
                dsFnCntrlGl = dsOM.Copy
                If dsOM.Tables("TBLCONTROL").Rows(0).Item("Address") <> "" Then
                    FnAssignAddsToDS(dsMain, strMnuID, strScrMVal, 1, dsOM.Tables("TBLCONTROL").Rows(0).Item("Address"), strLogDt, strUsrID, strOPRTN)

                    strReturn = objAdds.FuncSetToDB(strUnqID, objTTDepr.FnXMLInAttrFrmt(dsMain), "Y", strOPRTN)

                End If
                ' When no address was sent, strReturn still holds the FnReject result here, which
                ' is not "0", so the master update runs.
                If strReturn(0) <> "0" Then
                    strReturn = objDAL.FuncUpdIntAcctsMst(objXMLMsg.FuncSetXMLString(ColnEntVar, dsFnCntrlGl, StrErrMsg), AllowOverride)
                    StrErrMsg = strReturn(1)
                End If

            End If
            If strReturn(0) = "-1" Then
                StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P004", "PROCESS", objTTDepr.FNReadResource("P004", strLang, "MSG"), "")
                objTxn.FuncCommitTransaction(strUnqID)
            Else
                StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "E002", "Error", objTTDepr.FNReadResource("E002", strLang, "MSG"), "")
                objTxn.FuncRollbackTransaction(strUnqID)
            End If
            strReturn(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
            Return strReturn

        Catch
            If strTxnFlg = "Y" Then
                objTxn.FuncRollbackTransaction(strUnqID)
            End If
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Saves the whole request dataset as a draft in one transaction. An empty HDU_PK_ID creates a
    ''' new draft keyed by menu, strScrMVal and branch, with AcctName as display text; a non-empty
    ''' key updates that draft. "-1" commits with P005, anything else rolls back with P026.
    ''' </summary>
    Public Function FnSetDraft(Xmlstr As String) As String()
        Try
            Dim strKeyvalue As String
            Dim strTranSts() As String = New String(2) {}
            Dim strXmlValue As String
            objXMLMsg.FuncGetXMLString(Xmlstr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)
            ' The draft stores the full request dataset as XML, control tables included.
            strXmlValue = objTTDepr.FnDSToXML(dsOM)
            strScrMVal = dsOM.Tables("INT_tAcctMst").Rows(0).Item("BrID") + "|"
            strScrMVal = strScrMVal + dsOM.Tables("INT_tAcctMst").Rows(0).Item("PrdID") + "|"
            strScrMVal = strScrMVal + dsOM.Tables("INT_tAcctMst").Rows(0).Item("AcctID")
            strDispFld = dsOM.Tables("INT_tAcctMst").Rows(0).Item("AcctName")
            objTxn.FuncBeginTransaction(strUnqID)
            strTxnFlg = "Y"
            strKeyvalue = dsOM.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID")

            With objDrafts
                If strKeyvalue = "" Then
                    strTranSts = .FnInsertDraft(strUnqID, strMnuID, strScrMVal, strOprBrID, strDispFld, strXmlValue, strUsrID, strLogDt)

                Else
                    strTranSts = .FnUpdateDraft(strUnqID, strKeyvalue, strDispFld, strXmlValue, strUsrID, strLogDt)

                End If
            End With

            If strTranSts(0) = "-1" Then
                objTxn.FuncCommitTransaction(strUnqID)
                StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P005", "PROCESS", objTTDepr.FNReadResource("P005", strLang, "MSG"), "")
                strTranSts(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
            Else
                objTxn.FuncRollbackTransaction(strUnqID)
                StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P026", "Error", objTTDepr.FNReadResource("P026", strLang, "MSG"), "")
                strTranSts(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
            End If
            Return strTranSts
        Catch
            If strTxnFlg = "Y" Then
                objTxn.FuncRollbackTransaction(strUnqID)
            End If
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Writes the unauthorized copy for the current record and returns "-1" or "0". For "MC" an
    ''' existing copy is updated with the new XML, modifier and date; when none exists, or for any
    ''' other tag, a new copy is inserted. With _ParentMnuId set and no parent copy found, the
    ''' parent copy is inserted first from _ParentXML, and a failed parent insert returns "0"
    ''' without inserting the record's own copy. Every failed insert is reported as "0".
    ''' </summary>
    Private Function FnSetUnAuthorize(Xmlstr As String, UnqID As String, Oprtn As String, OprBrID As String, Optional ModDt As String = "", Optional ModBy As String = "") As String()
        Try
            Dim arrRetRes() As String = New String(2) {}
            Dim arrReturn() As String = New String(2) {}
            With objUnAuth
                .FuncInitComp()
                If Oprtn = "MC" Then
                    arrReturn = .FnFetchFrmUnAuth(UnqID, strMnuID, strScrMVal, OprBrID)
                    ' "0" from FnFetchFrmUnAuth means no copy exists yet; any other result leads
                    ' to the update.
                    If arrReturn(0) = "0" Then
                        If _ParentMnuId <> "" Then
                            arrReturn = objUnAuth.FnFetchFrmUnAuth(UnqID, _ParentMnuId, strScrMVal, OprBrID)
                            If arrReturn(0) = "0" Then
                                arrReturn = objUnAuth.FnInsertUnAuth(UnqID, _ParentMnuId, strScrMVal, OprBrID, strDispFld, strUsrID, strLogDt, _ParentXML)
                                If arrReturn(0) = "-1" Then
                                    arrReturn = objUnAuth.FnInsertUnAuth(UnqID, strMnuID, strScrMVal, OprBrID, strDispFld, strUsrID, strLogDt, Xmlstr)
                                    If arrReturn(0) <> "-1" Then
                                        arrReturn(0) = "0"
                                    End If
                                Else
                                    arrReturn(0) = "0"
                                    Return arrReturn
                                End If
                            Else
                                arrReturn = objUnAuth.FnInsertUnAuth(UnqID, strMnuID, strScrMVal, OprBrID, strDispFld, strUsrID, strLogDt, Xmlstr)
                                If arrReturn(0) <> "-1" Then
                                    arrReturn(0) = "0"
                                    Return arrReturn
                                End If
                            End If
                        Else
                            arrReturn = objUnAuth.FnInsertUnAuth(UnqID, strMnuID, strScrMVal, OprBrID, strDispFld, strUsrID, strLogDt, Xmlstr)
                            If arrReturn(0) <> "-1" Then
                                arrReturn(0) = "0"
                                Return arrReturn
                            End If
                        End If
                    Else
                        arrReturn = objUnAuth.FnUpdateUnAuth(UnqID, strMnuID, strScrMVal, OprBrID, strDispFld, Xmlstr, ModBy, ModDt)
                    End If
                Else
                    If _ParentMnuId <> "" Then
                        arrReturn = objUnAuth.FnFetchFrmUnAuth(UnqID, _ParentMnuId, strScrMVal, OprBrID)
                        If arrReturn(0) = "0" Then
                            arrReturn = objUnAuth.FnInsertUnAuth(UnqID, _ParentMnuId, strScrMVal, OprBrID, strDispFld, strUsrID, strLogDt, _ParentXML)
                            If arrReturn(0) = "-1" Then
                                arrReturn = objUnAuth.FnInsertUnAuth(UnqID, strMnuID, strScrMVal, OprBrID, strDispFld, strUsrID, strLogDt, Xmlstr)
                                If arrReturn(0) <> "-1" Then
                                    arrReturn(0) = "0"
                                End If
                            Else
                                arrReturn(0) = "0"
                                Return arrReturn
                            End If
                        Else
                            arrReturn = objUnAuth.FnInsertUnAuth(UnqID, strMnuID, strScrMVal, OprBrID, strDispFld, strUsrID, strLogDt, Xmlstr)
                            If arrReturn(0) <> "-1" Then
                                arrReturn(0) = "0"
                                Return arrReturn
                            End If
                        End If
                    Else
                        arrReturn = objUnAuth.FnInsertUnAuth(UnqID, strMnuID, strScrMVal, OprBrID, strDispFld, strUsrID, strLogDt, Xmlstr)
                        If arrReturn(0) <> "-1" Then
                            arrReturn(0) = "0"
                            Return arrReturn
                        End If
                    End If
                End If
            End With
            Return arrReturn
        Catch
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Loads a record by the HDU_PK_ID key: "G" from the draft store, "U" from the unauthorized
    ''' store, both unpacked by FnChkRtnDS, and "H" from the address and master stores. An empty key
    ''' returns "0" with the request XML as element 1. Failure appends Err012, Err013 or Err011 for
    ''' "G", "H" or "U".
    ''' </summary>
    Public Function FnFetchHDU(XMLstr As String) As String()
        Try


            Dim strerrmst() As String = New String(2) {}
            Dim dtmain As DataTable
            Dim dtcntrl As DataTable
            Dim dtcntrldef As DataTable
            Dim dsdefault As DataSet
            Dim dsdrftdtl As DataSet
            Dim dsFetchHDR As DataSet
            Dim dsOMfull As DataSet
            Dim strBrID As String
            Dim strPrdID As String
            Dim strAcctid As String

            dsdefault = New DataSet
            dsOMfull = New DataSet
            dsdrftdtl = New DataSet
            dsFetchHDR = New DataSet
            dtmain = New DataTable("INT_tAcctMst")
            dtcntrl = New DataTable("TBLCONTROL")
            dtcntrldef = New DataTable("TBLCONTROLDEF")

            objXMLMsg.FuncGetXMLString(XMLstr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)
            strBrID = dsOM.Tables("INT_tAcctMst").Rows(0).Item("BrID")
            strPrdID = dsOM.Tables("INT_tAcctMst").Rows(0).Item("PrdID")
            strAcctid = dsOM.Tables("INT_tAcctMst").Rows(0).Item("AcctID")
            strKeyID = dsOM.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID")
            strTxnFlg = "Y"

            If Not strKeyID = "" Then
                If strOPRTN = "G" Then

                    strerrmst = objDrafts.FnGetDraft(strUnqID, strKeyID)

                    If strerrmst(0) = "-1" Then
                        strerrmst = FnChkRtnDS(objTTDepr.FnXMLToDS(strerrmst(1)), XMLstr, strOPRTN)
                    End If

                ElseIf strOPRTN = "U" Then

                    strerrmst = objUnAuth.FnGETUnAuth(strUnqID, strKeyID)

                    If strerrmst(0) = "-1" Then
                        strerrmst = FnChkRtnDS(objTTDepr.FnXMLToDS(strerrmst(1)), XMLstr, strOPRTN)
                    End If
                ElseIf strOPRTN = "H" Then
                    ' Control tables are copied before dsOM is replaced so their values carry into
                    ' the rebuilt dataset.
                    dtcntrl = dsOM.Tables("TBLCONTROL").Copy
                    dtcntrldef = dsOM.Tables("TBLCONTROLDEF").Copy
                    '*Defining the new data table to get the messages
                    Dim DtCMessage As New DataTable
                    ' strScrMVal here is the key set by FnFetchFrmDB for this request.
                    strerrmst = objAdds.FuncFetchAddDetail_H(strUnqID, strScrMVal, "IAC")

                    If strerrmst(0) = "-1" Then
                        dsFetchHDR = New DataSet
                        dsFetchHDR = objTTDepr.FnXMLToDS(strerrmst(1))
                        DtCMessage = New DataTable
                        DtCMessage.Columns.Add("Address", System.Type.GetType("System.String"))
                        Dim drFNew As DataRow
                        drFNew = DtCMessage.NewRow()
                        DtCMessage.Rows.Add(drFNew)
                        DtCMessage.Rows(0).Item("Address") = objTTDepr.FnXMLInAttrFrmt(dsFetchHDR)
                        ' The address goes into the copied control table; the one-table dsOM built
                        ' here is what the error XML uses if the master fetch below fails.
                        dtcntrl.Rows(0).Item("Address") = DtCMessage.Rows(0).Item("Address")
                        DtCMessage.TableName = "TBLCONTROL"
                        dsOM = New DataSet
                        dsOM.Tables.Add(DtCMessage)

                    End If

                    ' Only the key is passed; branch, product and account are blank.
                    strerrmst = objDAL.FuncFetchIntAcctsMst(strUnqID, strOPRTN, strMnuID, "", "", "", strKeyID)

                    If strerrmst(0) = "-1" Then
                        dsFetchHDR = objTTDepr.FnXMLToDS(strerrmst(1))
                        dtmain = dsFetchHDR.Tables(0).Copy()
                        dtmain.Columns.Add("DBrID", Type.GetType("System.String"))
                        dtmain.Columns.Add("DPrdID", Type.GetType("System.String"))
                        dtmain.Rows(0).Item("DBrID") = ""
                        dtmain.Rows(0).Item("DPrdID") = ""
                        dtmain.TableName = "INT_tAcctMst"
                        dsOM = New DataSet
                        dsOM.Tables.Add(dtmain)

                        dsOM.Tables.Add(dtcntrl)
                        dsOM.Tables.Add(dtcntrldef)
                        dsOM.DataSetName = "DETAIL"

                        objDALBSy.FnReturnRecStatusEnt(strUnqID, strLang, strMnuID, strScrMVal, ColnEntVar, strOPRTN, strOprBrID, "N", "N")

                        '*Setting the Default string to the Obtional parameter. (Which is also an Output parameter)
                        strerrmst(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                    End If
                End If
            Else
                strerrmst(0) = "0"
                strerrmst(1) = XMLstr
            End If

            ' Any tag other than "G", "H" or "U" adds no message, but element 1 is still rebuilt
            ' from dsOM.
            If strerrmst(0) <> "-1" Then
                If strOPRTN = "G" Then
                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "Err012", "Error", objTTDepr.FNReadResource("Err012", strLang, "MSG"), "")
                ElseIf strOPRTN = "H" Then
                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "Err013", "Error", objTTDepr.FNReadResource("Err013", strLang, "MSG"), "")
                ElseIf strOPRTN = "U" Then
                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "Err011", "Error", objTTDepr.FNReadResource("Err011", strLang, "MSG"), "")
                End If
                strerrmst(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
            End If

            Return strerrmst

        Catch
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Unpacks a stored record: column 0 of the first row of DS holds the record XML, which is
    ''' parsed and copied into dsOM with HDU_PK_ID restored from the request so the key survives the
    ''' swap. Record status is written for "M", "U" and "H", checked against the strOPRTN field. An
    ''' empty DS returns an array of Nothing elements; stored XML with no rows returns "0".
    ''' </summary>
    Public Function FnChkRtnDS(DS As DataSet, XMLstr As String, Optional Oprtn As String = "") As String()
        Try
            '* Variable Declaration.
            Dim dsTemp As New DataSet
            Dim strConst As String = ""
            Dim strSupvsnAr() As String = New String(2) {}
            Dim KeyFld As String = ""
            objXMLMsg.FuncGetXMLString(XMLstr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)
            KeyFld = dsOM.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID")
            If DS.Tables.Count > 0 Then
                If DS.Tables(0).Rows.Count > 0 Then
                    strConst = CStr(DS.Tables(0).Rows(0).Item(0))
                    DS = New DataSet
                    DS = objTTDepr.FnXMLToDS(strConst)
                    If DS.Tables.Count > 0 Then
                        If DS.Tables(0).Rows.Count > 0 Then
                            dsOM = New DataSet
                            dsOM = DS.Copy()
                            ' The stored XML carries its own HDU_PK_ID, which is replaced with the
                            ' key from the request.
                            dsOM.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID") = KeyFld
                            strSupvsnAr(0) = "-1"
                            If strOPRTN = "M" Or strOPRTN = "U" Or strOPRTN = "H" Then
                                objDALBSy.FnReturnRecStatusEnt(strUnqID, strLang, strMnuID, strScrMVal, ColnEntVar, strOPRTN, strOprBrID, "N", "N")
                            End If
                            strSupvsnAr(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                        Else
                            strSupvsnAr(0) = "0"
                            strSupvsnAr(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                        End If
                    Else
                        strSupvsnAr(0) = "0"
                        strSupvsnAr(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                    End If
                End If
            End If
            '* Returning the Value.
            Return strSupvsnAr
        Catch
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Splits a combined fetch result into the record table and its address rows. For "M", row 0,
    ''' column 0 of "Table" is a marker: "from original table" means "Table1" is the record and
    ''' "Table2" the address, while "from unauthorize table" hands the data to FnChkRtnDS. Other
    ''' operations take "Table" as the record and "Table1" as the address. A non-numeric StrRtn(0)
    ''' makes CDbl throw.
    ''' </summary>
    Public Function FnChkRtnDSfrmStr(StrRtn() As String, XMLstr As String, Optional Oprtn As String = "") As String()
        Try
            '* Variable Declaration.
            Dim dsMain As DataSet
            Dim dsMain1 As DataSet
            Dim dtMain As New DataTable
            Dim dsTempMain As New DataSet
            Dim strRetunAdds As String
            Dim iCount As Integer
            Dim drmain As DataRow
            Dim strSupvsnAr() As String = New String(2) {}
            dsMain = New DataSet
            dsMain1 = New DataSet
            If CDbl(StrRtn(0)) = -1 Then
                If Oprtn = "M" Then
                    dsTempMain = objTTDepr.FnXMLToDS(StrRtn(1))
                    strRetunAdds = dsTempMain.Tables(0).Rows(0).Item(0)
                    dsTempMain.Tables.Remove("Table")
                    If strRetunAdds = "from original table" Then
                        dsMain1 = dsTempMain.Copy
                        dsMain1.Tables.Remove("Table2")
                        dsMain = dsTempMain.Copy
                        dsMain.Tables.Remove("Table1")
                    ElseIf strRetunAdds = "from unauthorize table" Then
                        strSupvsnAr = FnChkRtnDS(dsTempMain, XMLstr, "")
                        Return strSupvsnAr
                    End If
                Else
                    dsTempMain = objTTDepr.FnXMLToDS(StrRtn(1))
                    dsMain1 = dsTempMain.Copy
                    dsMain1.Tables.Remove("Table1")
                    dsMain = dsTempMain.Copy
                    dsMain.Tables.Remove("Table")
                End If

                dsMain.DataSetName = "NewDataSet"
                dsMain.Tables(0).TableName = "ITEMDET"
                If Not dsMain.Tables(0).Columns.Contains("STATUS") Then
                    dsMain.Tables(0).Columns.Add("STATUS", System.Type.GetType("System.String"))
                End If
                ' Each address row is marked STATUS "U"; the column is added first when the source
                ' lacks it.
                For iCount = 0 To dsMain.Tables(0).Rows.Count - 1
                    dsMain.Tables(0).Rows(iCount).Item("STATUS") = "U"
                Next
                ' The address rows become one attribute-format string in a one-row "TBLCONTROL"
                ' table.
                dtMain.Columns.Add("Address", System.Type.GetType("System.String"))
                drmain = dtMain.NewRow()
                dtMain.Rows.Add(drmain)
                dtMain.Rows(0).Item("Address") = objTTDepr.FnXMLInAttrFrmt(dsMain)
                dtMain.TableName = "TBLCONTROL"
                dsMain = New DataSet
                dsMain.Tables.Add(dtMain)

                dsTempMain = New DataSet
                dtMain = New DataTable
                dtMain = dsMain1.Tables(0).Copy
                dsTempMain.Tables.Add(dtMain)
                dsTempMain.Tables(0).TableName = "INT_tAcctMst"
                dtMain = New DataTable
                dtMain = dsMain.Tables(0).Copy
                dsTempMain.Tables.Add(dtMain)
                dsTempMain.DataSetName = "DETAIL"
                objXMLMsg.FuncGetXMLString(XMLstr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)
                dtMain = New DataTable
                dtMain = dsOM.Tables("TBLCONTROL").Copy
                If dsTempMain.Tables.Count > 0 Then
                    dsOM = New DataSet
                    dsOM = dsTempMain.Copy()
                    dsOM.Tables.Add(dtMain)
                    strSupvsnAr(0) = "-1"
                    ' The description columns are added blank so the response XML contains them.
                    dsOM.Tables("INT_tAcctMst").Columns.Add("DBrID", Type.GetType("System.String"))
                    dsOM.Tables("INT_tAcctMst").Columns.Add("DCusID", Type.GetType("System.String"))
                    dsOM.Tables("INT_tAcctMst").Columns.Add("DIntrodNo", Type.GetType("System.String"))
                    dsOM.Tables("INT_tAcctMst").Columns.Add("DAcctCyID", Type.GetType("System.String"))
                    dsOM.Tables("INT_tAcctMst").Rows(0).Item("DAcctCyID") = ""
                    dsOM.Tables("INT_tAcctMst").Rows(0).Item("DIntrodNo") = ""
                    dsOM.Tables("INT_tAcctMst").Rows(0).Item("DCusID") = ""
                    dsOM.Tables("INT_tAcctMst").Rows(0).Item("DBrID") = ""

                    strSupvsnAr(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                End If
            End If
            '* Returning the Value.
            Return strSupvsnAr
        Catch
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Adds a String column to the first table of DSet and writes ItmVal into every row; an empty
    ''' ItmVal leaves the new column null in each row. DataColumnCollection.Add throws when the name
    ''' already exists, so each name can be added only once per dataset.
    ''' </summary>
    Public Function FnAssignToDS(ByRef DSet As DataSet, ItmName As String, ItmVal As String)
        Try
            DSet.Tables(0).Columns.Add(ItmName, System.Type.GetType("System.String"))
            Dim j As Integer = 0
            Dim i As Integer
            For i = j To DSet.Tables(0).Rows.Count - 1
                If ItmVal <> "" Then
                    DSet.Tables(0).Rows(i).Item(ItmName) = ItmVal.ToString()
                End If
            Next

        Catch
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Sets one cell by row index; the column is created only when RowID is "0", so row 0 has to be
    ''' written before any later row. Unlike FnAssignToDS, an empty value is still written.
    ''' </summary>
    Public Function FnAssignToDS1(ByRef DSet As DataSet, ItmName As String, ItmVal As String, RowID As String)
        Try
            If CDbl(RowID) = 0 Then
                DSet.Tables(0).Columns.Add(ItmName, System.Type.GetType("System.String"))

            End If
            DSet.Tables(0).Rows(RowID).Item(ItmName) = ItmVal.ToString()
        Catch
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Turns an attribute-format address string into a dataset ready for the address store,
    ''' returned through the ByRef dsAdds. "NC" and "GC" get approval and creation stamps that
    ''' depend on FnChkApprv, plus PURPOSE, ID and SUBID; "MC" gets modifier stamps and STATUS "U"
    ''' on every row; "A" gets only SUBID. Any other tag returns a dataset with no tables.
    ''' </summary>
    Private Function FnAssignAddsToDS(ByRef dsAdds As DataSet, Purp As String, KeyFldID As String, SubID As String, strAddsXml As String, AccessdDt As String, AccessdBy As String, Oprtn As String, Optional strExists As String = "")
        Try
            Dim dsMain As New DataSet
            Dim dtnew As New DataTable
            Dim arrReturn() As String = New String(2) {}
            Dim AddsCount As Integer
            ' The caller's dataset is replaced, not filled, so whatever it held before is
            ' discarded.
            dsAdds = New DataSet
            dsMain = objTTDepr.FnXMLToDS(strAddsXml)
            dsMain.Tables(0).TableName = "ITEMDET"
            If Oprtn = "NC" Or Oprtn = "GC" Then
                arrReturn = objUnAuth.FnChkApprv(strUnqID, strMnuID)
                If arrReturn(0) = "0" Then

                    FnAssignToDS(dsMain, "LSTAPPRVDBY", "Auto")
                    FnAssignToDS(dsMain, "LSTAPPRVDDT", AccessdDt)
                    FnAssignToDS(dsMain, "APPROVE", "Y")
                    FnAssignToDS(dsMain, "REJECT", "N")
                    FnAssignToDS(dsMain, "SENDTOEDIT", "N")

                    FnAssignToDS(dsMain, "CRTDBY", AccessdBy)
                    FnAssignToDS(dsMain, "CRTDDT", AccessdDt)

                    FnAssignToDS(dsMain, "PURPOSE", Purp)
                    FnAssignToDS(dsMain, "ID", KeyFldID)
                    FnAssignToDS(dsMain, "SUBID", SubID)

                    ' With the default strExists of "", as in every call shown here, this STATUS
                    ' loop is skipped; it also checks the strOPRTN field rather than the Oprtn
                    ' argument.
                    If strExists = "N" Then

                        If strOPRTN = "NC" Then

                            For AddsCount = 0 To dsMain.Tables(0).Rows.Count - 1
                                dsMain.Tables(0).Rows(AddsCount).Item("STATUS") = "I"
                            Next
                        End If
                    End If


                    dtnew = dsMain.Tables(0).Copy
                    dsAdds.Tables.Add(dtnew)
                Else
                    FnAssignToDS(dsMain, "LSTAPPRVDBY", "")
                    FnAssignToDS(dsMain, "LSTAPPRVDDT", "")
                    FnAssignToDS(dsMain, "APPROVE", "N")
                    FnAssignToDS(dsMain, "REJECT", "")
                    FnAssignToDS(dsMain, "SENDTOEDIT", "Y")

                    FnAssignToDS(dsMain, "CRTDBY", AccessdBy)
                    FnAssignToDS(dsMain, "CRTDDT", AccessdDt)

                    FnAssignToDS(dsMain, "PURPOSE", Purp)
                    FnAssignToDS(dsMain, "ID", KeyFldID)
                    FnAssignToDS(dsMain, "SUBID", SubID)

                    If strExists = "N" Then
                        If strOPRTN = "NC" Then

                            For AddsCount = 0 To dsMain.Tables(0).Rows.Count - 1
                                dsMain.Tables(0).Rows(AddsCount).Item("STATUS") = "I"
                            Next
                        End If
                    End If

                    dtnew = dsMain.Tables(0).Copy
                    dsAdds.Tables.Add(dtnew)
                End If
            ElseIf Oprtn = "MC" Then
                FnAssignToDS(dsMain, "LSTMODBY", AccessdBy)
                FnAssignToDS(dsMain, "LSTMODDT", AccessdDt)
                For AddsCount = 0 To dsMain.Tables(0).Rows.Count - 1
                    ' Assumes the address rows already carry a STATUS column; this loop does not
                    ' create one.
                    dsMain.Tables(0).Rows(AddsCount).Item("STATUS") = "U"
                Next
                dtnew = dsMain.Tables(0).Copy
                dsAdds.Tables.Add(dtnew)

            ElseIf Oprtn = "A" Then
                FnAssignToDS(dsMain, "SUBID", SubID)
                dtnew = dsMain.Tables(0).Copy
                dsAdds.Tables.Add(dtnew)
            End If
        Catch
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Fills the description columns of the record in table strTName: DBrID from BrName, DPrdID
    ''' from PrdDesc, and DGLHeadId from HeadName only when a third table is returned. It needs
    ''' strTName, strUnqID and those columns already present in dsOM, which FnFetchFrmDB and the
    ''' fetch helpers provide. A non-"-1" lookup result leaves the columns unchanged.
    ''' </summary>
    Private Function FnAssignDescrFlds()
        Try
            Dim dsMain As New DataSet
            Dim strAssgnDescr() As String
            strAssgnDescr = objDAL.FnGetDescFld(strUnqID, _
                                        dsOM.Tables(strTName).Rows(0).Item("BrID"), dsOM.Tables(strTName).Rows(0).Item("PrdID"), dsOM.Tables(strTName).Rows(0).Item("GLHeadId"))
            If strAssgnDescr(0) = "-1" Then
                dsMain = objTTDepr.FnXMLToDS(strAssgnDescr(1))

                dsOM.Tables(strTName).Rows(0).Item("DBrID") = dsMain.Tables(0).Rows(0).Item("BrName")
                dsOM.Tables(strTName).Rows(0).Item("DPrdID") = dsMain.Tables(1).Rows(0).Item("PrdDesc")
                If dsMain.Tables.Count = 3 Then
                    dsOM.Tables(strTName).Rows(0).Item("DGLHeadId") = dsMain.Tables(2).Rows(0).Item("HeadName")
                End If
            End If
        Catch ex As Exception
            Throw
        End Try
    End Function
End Class
