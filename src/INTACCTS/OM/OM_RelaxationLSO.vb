Imports System.Xml
Imports WELNONOFRW.FRW
Imports TTDataAccess.FRW
Imports TTDataAccess.FRW.TTDataAccess
Imports WELNONO.INTACCTS
Imports WELNONO.DAL_WELNONO
Imports WELNONOFRW.FRW.TTSeqCreator
Imports WELNONOFRW.FRW.TTXMLMessage
Imports WELNONO.WELNONOGEN
Imports WELNONOFRW.FRW.TTDeveloper
Namespace INTACCTS.OM
''' <summary>
''' Serves one relaxation screen. Each public entry point parses the screen XML into the shared
''' entity collection ColnEntVar and the DataSet dsRtn, then acts according to the operation tag. It
''' can open a connection keyed by strUnqID, call DAL_RelaxationLSO or the pending-approval queue
''' (TTUnAuthorized), and rebuild the screen XML with any appended messages. Results come back as a
''' String(2) array, which in VB has three slots (0 to 2): slot 0 holds the status flag and slot 1
''' holds the rebuilt XML.
''' </summary>
Public Class OM_RelaxationLSO
''' <summary>
''' Helper objects are created once per instance and shared by every call, so they carry no per-call
''' isolation beyond what their own methods provide.
''' </summary>
Dim objBbkConfig As New CBS_Config.CBS_Config
    Dim objBL As New BL.BL_ChngAcctStatus
    Dim objdraft As New TTDraft.DAL_Draft
    Dim objDAL As New DAL_RelaxationLSO
    Dim ObjWELNONO As New clsWELNONO
    Dim objTDll As New StrManip
    Dim objTheDll As New StrManip
    Dim objWELNONOGEN As New clsWELNONOGEN
    Dim objXMLMsg As New clsXMLMessage
    Dim objtxn As New DAComCon
    Dim objsys As New clsWELNONO
    Dim objseq As New DAComCon_SeqCreator
    Dim objuna As New TTUnAuthorized.TTUnAuthorized
    Dim objBSGen As New clsWELNONOGEN
    Dim objadd As New DAL_Address
    Private objBSyGen As New clsWELNONOGEN
    Private objBConfg As New CBS_Config.CBS_Config
    Dim objUnAuth As New TTUnAuthorized.TTUnAuthorized
    ''' <summary>
    ''' Entity array filled by FuncGetXMLString and read by FnRtnEntColValue in every method;
    ''' whichever parse ran last decides what the other methods see.
    ''' </summary>
    Dim ColnEntVar() As Collection
    Private _ParentMnuId As String
    Private _ScrXmlSchema As String
    Private _ParentXML As String
    Private strScrChangXML As String
    Private _ScrXmlCaption As String
    Private _ParentScrId As String
    ''' <summary>
    ''' The screen DataSet. Every public method re-parses into it, and FnFetchFrmDB ("U") replaces
    ''' it outright with the stored queue XML.
    ''' </summary>
    Dim dsRtn As New DataSet
    Dim dsBy As New DataSet
    Dim ds As New DataSet
    Dim DsSel As New DataSet
    Dim strCrtdBy As String
    Dim StrMnuId As String
    Dim strerrmsg1 As String
    Dim SelectedItems As String
    Dim StrChrgId As String
    Dim strapprove As String
    Dim strPKID As String
    Dim StrBrId As String
    Dim strSlNo As String
    Dim strchecksum As String
    Dim StrCommitFld As String
    Dim stradd As String
    Dim dss As New DataSet

    Dim dsdraft As New DataSet
    Dim dsChrgTmp As New DataSet
    Dim dsnew As New DataSet
    Dim DsObj As New DataSet
    Dim dsAddRef As New DataSet
    Dim strCrtdDtTime As String
    Dim dsAdd As New DataSet
    Dim DRW As DataRow
    Dim dradd As DataRow
    Dim dsDesc As New DataSet

    ''' <summary>
    ''' Status/XML pair returned by FnSetToDB and FnFetchFrmDB. Because it is a field, a slot a
    ''' method does not set keeps its value from an earlier call.
    ''' </summary>
    Dim StrRet(2) As String
    Dim StrUnRet(2) As String
    Dim StrAddRet(2) As String
    Dim StrRetLcl(2) As String
    Dim strChargeID(2) As String
    Dim Ret(2) As String
    Dim RetDesc(2) As String
    ''' <summary>
    ''' Shared DAL/queue return buffer. FnCallFrmUIEvent and the fall-through branch of FnSetToDB
    ''' return this very array to the caller.
    ''' </summary>
    Dim strLclRet(2) As String
    Dim strerrmsg As String
    Dim strlang As String
    Dim strTblName As String
    Dim strOPRTN As String
    ''' <summary>
    ''' Key under which objtxn holds the connection and transaction. Every DAL, queue and sequence
    ''' call is passed it so the work runs on that connection.
    ''' </summary>
    Dim strUnqID As String
    Dim strScrMnVal As String
    Dim strMsgID As String
    Dim StrFldNm As String
    Dim StrtblNm As String
    Dim mode As String
    Dim strconn As String
    Dim strPrdId As String
    Dim StrDispFld As String
    Dim strSellerCode As String
    Dim StrMsgParam As String
    Dim strAppRet(2) As String
    Dim strscreenxml As String
    Dim StrSelChkLstItems() As String
    Dim StrOprBrId As String
    Dim strtxnflag As String
    Dim strScrID As String
    Dim tranmode1 As Boolean
    Dim tranmode2 As Boolean
    Dim dssnew As New DataSet
    Dim dssupd As New DataSet
    Dim dsreturn As New DataSet
    Dim strLogDtTime As String
    Dim strUsrID As String
    ''' <summary>
    ''' Loop counter of the charge loop in FnCallFrmUIEvent, also read by FnAssignToDS as the row
    ''' index when the column already exists.
    ''' </summary>
    Dim inti As Integer
    Dim IntVald As Integer
    Dim strScrMVal As String
    Dim stropbrid As String
    ''' <summary>
    ''' Function to map values from UI controls(Entity collections in XML) to data entity
    ''' </summary>
    Public Function FnInitPage(ByVal strXml As String, Optional ByVal AllowOverride As Boolean = False) As String()
        Try
            Dim Ds As DataSet
            Dim strRow(2) As String
            Ds = New DataSet
            Ds.DataSetName = "DETAIL"
            ' The first parse goes into a throwaway DataSet only to load the event fields (user,
            ' menu, language, branch, unique id).
            FnAssgnEvToStr(strXml, ColnEntVar, Ds)
            ' The second parse fills the shared dsRtn, which is what gets serialised back.
            objXMLMsg.FuncGetXMLString(strXml, ColnEntVar, dsRtn, strerrmsg, _ScrXmlSchema)
            ' Copies the branch entity (evBrId) into TBLCONTROL.OprBrID. This throws if the parsed
            ' screen has no TBLCONTROL table or no first row in it.
            dsRtn.Tables("TBLCONTROL").Rows(0).Item("OprBrID") = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evBrId")
            ' "-1" is the status this class returns on its normal path, for example for "M", "N"
            ' and "U" in FnFetchFrmDB.
            strRow(0) = "-1"
            strRow(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg)
            FnInitPage = strRow
        Catch ex As Exception
            Throw

        End Try

    End Function
    Public Property ParentScrId() As String
        Get
            Return _ParentScrId
        End Get
        Set(ByVal value As String)
            _ParentScrId = value
        End Set
    End Property
    ''' <summary>
    ''' FnSetToDB overwrites the backing field with evScrId before using it, so a value set through
    ''' this property does not reach the queue calls there.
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
    ''' Function to Assign the value from xml variable values 
    ''' </summary>
    Private Function FnAssgnEvToStr(ByVal strXML As String, ByRef Coln() As Collection, ByRef DS As DataSet) As Object
        ' Parses into the DS argument but writes to the ColnEntVar field directly. Every caller in
        ' this class passes that same field as Coln, so both names refer to the same array.
        Try
            objXMLMsg.FuncGetXMLString(strXML, ColnEntVar, DS, strerrmsg, _ScrXmlSchema)
            ' The connection string is loaded here. FnRtnListItem and FnCallFrmUIEvent open their
            ' connection with it without reading config themselves, so they need this call first.
            strconn = objBbkConfig.GetCnStr
            StrMnuId = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evMnuId")
            strCrtdBy = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evUsrId")
            strCrtdDtTime = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evDateTime")
            strlang = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evUsrBrwLang")
            strOPRTN = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evOprtnTag")
            StrOprBrId = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evBrId")
            strScrID = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evScrId")
            ' Builds the transaction key from user, menu and time; for example "U1" & "M9" & "2
            ' PM" gives "U1M92 PM", and the Replace makes it "U1M92PM". FnSetToDB, FnFetchFrmDB
            ' and FnDeleteFrmDB rebuild it later without removing spaces.
            strUnqID = strCrtdBy & StrMnuId & strCrtdDtTime
            strUnqID = Replace(strUnqID, " ", "")

        Catch ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Passes the screen data to the data access layer for the requested operation (new, modify, approve or reject)
    ''' </summary>
    ''' <returns>String Array</returns>
    Public Function FnSetToDB(ByVal strXml As String, ByVal AllowOverride As String) As String()
        ' Dispatches on evOprtnTag: "NC"/"GC" inserts, "MC" modifies, "A" approves, "R" rejects.
        ' Each runs in one transaction opened under strUnqID and is finished in Finally.
        Try
            Dim StrRtnArr(2) As String
            Dim dsSetDtls As New DataSet
            Dim dsnew As New DataSet
            Dim DsHst As New DataSet
            Dim DsObj As New DataSet
            Dim strFlag As String = "0"
            Dim strSlNo As String
            Dim strOpBrVal As String
            Dim strBusnDt As String
            Dim StrLoginUsrId As String

            ' Defaults to commit. Only the Catch block switches it to "0", so the Finally block
            ' commits after every path that returns normally, including those that already rolled
            ' back.
            StrCommitFld = "-1"
            ' Loads the event fields and shared entities. The next call then re-parses the same
            ' XML into dsRtn.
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
            ' Every DAL and queue call below passes strUnqID, so they all run on this connection.
            objtxn.FuncCreateConnection(strUnqID, strconn)
            ' SlNo is read from the first table of dsRtn and again from TBLCONTROL. The first is
            ' the record key for the approval queue; the second is the serial passed to the DAL.
            ' Either read throws if the column or row is missing.
            strScrMnVal = dsRtn.Tables(0).Rows(0).Item("SlNo")
            strSlNo = dsRtn.Tables("TBLCONTROL").Rows(0).Item("SlNo")
            strTblName = dsRtn.Tables(0).TableName
            StrDispFld = dsRtn.Tables("TBLCONTROL").Rows(0).Item("SlNo")
            _ParentMnuId = objBSyGen.FnRtnEntColValue(ColnEntVar, "evScrId")
            strOpBrVal = dsRtn.Tables("TBLCONTROL").Rows(0).Item("SlNo")
            strBusnDt = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBusnsDt")
            StrLoginUsrId = objBSyGen.FnRtnEntColValue(ColnEntVar, "evUsrId")
            ' For a new record, the whole screen is serialised once; the same XML is stored in the
            ' queue and sent to the insert.
            If strOPRTN = "NC" Or strOPRTN = "GC" Then
                Dim StrDetail As String
                StrDetail = objTDll.FnDSToXML(dsRtn)
                If _ParentMnuId <> "" Then
                    ' A queue entry is inserted under the parent id only when the fetch returns
                    ' "0", meaning no pending entry is found for this key and branch.
                    Ret = objuna.FnFetchFrmUnAuth(strUnqID, _ParentMnuId, strScrMnVal, StrOprBrId)

                    If Ret(0) = "0" Then
                        Ret = objuna.FnInsertUnAuth(strUnqID, _ParentMnuId, strScrMnVal, StrOprBrId, strOpBrVal, StrLoginUsrId, strBusnDt, StrDetail)


                    End If

                End If
                strLclRet = objDAL.FuncCrd_sInstRelaxationLSO(StrDetail, strUnqID, strSlNo)
                ' The DAL signals success with "-1". That is passed through as the status; any
                ' other result sets "0" and rolls back. The same P006 message is appended either
                ' way.
                If strLclRet(0) = "-1" Then
                    StrRet(0) = "-1"
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P020", "Process", objTDll.FNReadResource("P006", strlang, "MSG"), "")
                Else
                    StrRet(0) = "0"
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P020", "Process", objTDll.FNReadResource("P006", strlang, "MSG"), "")
                    objtxn.FuncRollbackTransaction(strUnqID)

                End If
                StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg)
                Return StrRet
            ElseIf strOPRTN = "MC" Then
                Dim UStrRtnId As String
                Strxml = objTDll.FnDSToXML(dsRtn)
                ' Queue insert order: under the parent screen id when no entry exists there,
                ' retried under this menu id if that insert returns "-1". It goes straight to this
                ' menu id when an entry already exists or no parent id is set.
                If _ParentMnuId <> "" Then
                    strLclRet = objUnAuth.FnFetchFrmUnAuth(strUnqID, _ParentMnuId, strScrMnVal, StrOprBrId)


                    If strLclRet(0) = "0" Then
                        strLclRet = objUnAuth.FnInsertUnAuth(strUnqID, _ParentMnuId, strScrMnVal, StrOprBrId, strOpBrVal, strUsrID, strBusnDt, Strxml)
                        If strLclRet(0) = "-1" Then
                            strLclRet = objUnAuth.FnInsertUnAuth(strUnqID, StrMnuId, strScrMnVal, StrOprBrId, strOpBrVal, strUsrID, strBusnDt, Strxml)
                            If strLclRet(0) <> "-1" Then
                                UStrRtnId = "0"
                            End If

                        Else
                            UStrRtnId = "0"
                        End If
                    Else
                        strLclRet = objUnAuth.FnInsertUnAuth(strUnqID, StrMnuId, strScrMnVal, StrOprBrId, strOpBrVal, strUsrID, strBusnDt, Strxml)
                        If strLclRet(0) <> "-1" Then
                            UStrRtnId = "0"
                        End If

                    End If
                Else
                    strLclRet = objUnAuth.FnInsertUnAuth(strUnqID, StrMnuId, strScrMnVal, StrOprBrId, strOpBrVal, strUsrID, strBusnDt, Strxml)
                    If strLclRet(0) <> "-1" Then
                        UStrRtnId = "0"
                    End If

                End If


                ' A "-1" result from the DAL commits and returns "-1". Anything else rolls back
                ' and returns "0", with message P001 in both cases.
                strLclRet = objDAL.FuncCrd_sModRelaxationinLSO(Strxml, strUnqID, strSlNo)
                If strLclRet(0) = "-1" Then
                    StrRet(0) = "-1"
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P020", "Process", objTDll.FNReadResource("P001", strlang, "MSG"), "")
                    objtxn.FuncCommitTransaction(strUnqID)
                Else
                    StrRet(0) = "0"
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P020", "Process", objTDll.FNReadResource("P001", strlang, "MSG"), "")
                    objtxn.FuncRollbackTransaction(strUnqID)
                End If
                StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg)
                Return StrRet
            ElseIf strOPRTN = "A" Then
                Strxml = objTDll.FnDSToXML(dsRtn)
                ' This local declaration hides the objUnAuth field for the rest of the branch.
                Dim objUnAuth As New TTUnAuthorized.TTUnAuthorized
                Dim StrRtndt As New DataSet
                Dim objstr As New StrManip
                Dim strSplStr() As String
                Dim strMsg As String

                strSplStr = objUnAuth.FnApprove(strUnqID, StrMnuId, strScrMnVal, StrOprBrId, strUsrID, strBusnDt)
                If strSplStr(0) = "1" Then
                    strLclRet = objDAL.FnHO_sApproveRelaxationinLSO(strUnqID, strSlNo, Strxml)
                    ' Here "-1" from the DAL gives status "0", message E001 and a rollback. Any
                    ' other value gives status "-1", P003 and a commit, the reverse of the insert
                    ' and modify mapping.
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
                    ' Queue codes "2" to "5" map to message ids P014, P007, V040 and P008. Any
                    ' other code leaves strMsg unassigned.
                    If strSplStr(0) = "2" Then
                        strMsg = "P014"
                    ElseIf strSplStr(0) = "3" Then
                        strMsg = "P007"
                    ElseIf strSplStr(0) = "4" Then
                        strMsg = "V040"
                    ElseIf strSplStr(0) = "5" Then
                        strMsg = "P008"

                    End If
                End If
                ' An unassigned String is Nothing, and VB compares Nothing as equal to "". So
                ' after code "1", or an unmapped code, this block is skipped and the status set
                ' above stands.
                If strMsg <> "" Then
                    StrRet(0) = "0"
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, strMsg, "Process", objstr.FNReadResource(strMsg, strlang, "MSG"), "")
                End If
                StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg)
                Return StrRet
            ElseIf strOPRTN = "R" Then
                Strxml = objTDll.FnDSToXML(dsRtn)
                strLclRet = objDAL.HO_sRejectRelaxationinLSO(strUnqID, strSlNo, Strxml)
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
                strLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg)
                Return strLclRet
            End If

        Catch ex As Exception
            ' Forces the Finally block to roll back before the exception is rethrown.
            StrCommitFld = "0"
            Throw
        Finally
            ' Runs after every exit. It commits or rolls back by StrCommitFld, then always closes
            ' the connection keyed by strUnqID.
            If StrCommitFld = "-1" Then
                objtxn.FuncCommitTransaction(strUnqID)
            Else
                objtxn.FuncRollbackTransaction(strUnqID)
            End If
            objtxn.FuncCloseConnection(strUnqID)
        End Try
    End Function
    ''' <summary>
    ''' Reads branch, product and account from CUS_tCusMst and CUS_tShrAcctMst row 0 and merges
    ''' messages into strerrmsg. Results reach the caller only through the ByRef strLclRet.
    ''' </summary>
    Public Function FnChkChildApproval(ByVal strUnqID As String, ByVal ds As DataSet, ByRef strLclRet() As String) As String()
        Try
            Dim dstemp As DataSet
            Dim i As Integer
            Dim StrReaSurCode As String
            Dim strBusnDt As String
            Dim StrRtn(2) As String
            Dim StrMsg As String

            strBusnDt = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evBusnsDt")
            StrBrId = ds.Tables("CUS_tCusMst").Rows(0).Item("BrID")
            strPrdId = ds.Tables("CUS_tShrAcctMst").Rows(0).Item("PrdID")
            StrReaSurCode = ds.Tables("CUS_tShrAcctMst").Rows(0).Item("AcctID")

            ' A "0" status in the passed array means its slot 1 holds messages, which are carried
            ' into strerrmsg.
            If strLclRet(0) = "0" Then
                strerrmsg = strLclRet(1)
            End If

            dstemp = New DataSet
            If StrRtn(0) = "0" Then
                dstemp = objTDll.FnXMLToDS(StrRtn(1), "")
                ' For each error row, the resource text for ERRORNO gets its VALUE parameter
                ' filled in. Slot 1 is reset each time, so it ends holding the full accumulated
                ' message list.
                For i = 0 To dstemp.Tables(0).Rows.Count - 1
                    strLclRet(0) = StrRtn(0)
                    strerrmsg1 = objTDll.FNReadResource(dstemp.Tables(0).Rows(i).Item("ERRORNO"), strlang, "MSG")
                    StrMsg = clsXMLMessage.FnAssgnMsgParam(dstemp.Tables(0).Rows(i).Item("VALUE"), strerrmsg1)
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, dstemp.Tables(0).Rows(i).Item("ERRORNO"), "ERROR", StrMsg, "")
                    strLclRet(1) = strerrmsg
                Next


            End If

        Catch ex As Exception
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Fetches the record of the given serial number for display, gives a new serial number or reads a pending record
    ''' from the approval queue, depending on the operation
    ''' </summary>
    Public Function FnFetchFrmDB(ByVal strXml As String, Optional ByVal AllowOverride As Boolean = False) As String()
        ' Loads data for the screen by operation: "M" views a record, "N" issues a new serial, "U"
        ' reopens a pending queue entry, "V" only sets the status. It opens a connection but never
        ' commits, only closes it in Finally.
        Try
            Dim dsLclRet As DataSet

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


            ' The business-layer object gets the same schema and caption as this instance.
            objBL.ScrXmlSchema = _ScrXmlSchema
            objBL.ScrXmlCaption = _ScrXmlCaption

            strScrMnVal = dsRtn.Tables(0).Rows(0).Item("SlNo")
            strSlNo = dsRtn.Tables("TBLCONTROL").Rows(0).Item("SlNo")
            strTblName = dsRtn.Tables(0).TableName
            StrDispFld = dsRtn.Tables("TBLCONTROL").Rows(0).Item("SlNo")

            ' Copies nine columns from the first row of the view result into TBLCONTROL. An empty
            ' result makes Rows(0) throw, which reaches the caller after the connection is closed.
            If strOPRTN = "M" Then
                StrRet = objDAL.FuncCrd_sViewRelaxationLSO(strUnqID, strSlNo, AllowOverride)

                dsAdd = New DataSet
                dsAdd = objTDll.FnXMLToDS(StrRet(1), "")
                dsRtn.Tables("TBLCONTROL").Rows(0).Item("BrID") = dsAdd.Tables("Table").Rows(0).Item("BrID")
                dsRtn.Tables("TBLCONTROL").Rows(0).Item("SanctionReference") = dsAdd.Tables("Table").Rows(0).Item("SanctionReference")
                dsRtn.Tables("TBLCONTROL").Rows(0).Item("Name") = dsAdd.Tables("Table").Rows(0).Item("Name")
                dsRtn.Tables("TBLCONTROL").Rows(0).Item("AmountSanction") = dsAdd.Tables("Table").Rows(0).Item("AmountSanction")
                dsRtn.Tables("TBLCONTROL").Rows(0).Item("PrdType") = dsAdd.Tables("Table").Rows(0).Item("PrdType")
                dsRtn.Tables("TBLCONTROL").Rows(0).Item("Natureofrelaxation") = dsAdd.Tables("Table").Rows(0).Item("Natureofrelaxation")
                dsRtn.Tables("TBLCONTROL").Rows(0).Item("DetailofRelaxation") = dsAdd.Tables("Table").Rows(0).Item("DetailofRelaxation")
                dsRtn.Tables("TBLCONTROL").Rows(0).Item("Dateofrelaxation") = dsAdd.Tables("Table").Rows(0).Item("Dateofrelaxation")
                dsRtn.Tables("TBLCONTROL").Rows(0).Item("Remarks") = dsAdd.Tables("Table").Rows(0).Item("Remarks")
                StrRet(0) = "-1"

            ElseIf strOPRTN = "N" Then
                ' Takes the next value of the RLSOSLNO sequence through FnGetAutoNum, which does
                ' not call SetNextValue.
                dsRtn.Tables("TBLCONTROL").Rows(0).Item("SlNo") = FnGetAutoNum(strUnqID, "RLSOSLNO")
                StrRet(0) = "-1"
            ElseIf strOPRTN = "U" Then
                ' HDU_PK_ID is the key of the pending queue row chosen on screen.
                strPKID = dsRtn.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID")
                strLclRet = objuna.FnGETUnAuth(strUnqID, strPKID)
                dss = objTDll.FnXMLToDS(strLclRet(1), "")

                ' The first cell of the queue result is itself the stored screen XML, so dsRtn is
                ' rebuilt from it. The key is then written back because the stored copy is what
                ' later approve or reject calls serialise.
                dsRtn = objTDll.FnXMLToDS(dss.Tables(0).Rows(0).Item(0), "")
                dsRtn.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID") = strPKID
                ObjWELNONO.FnReturnRecStatusEnt(strUnqID, strlang, StrMnuId, strScrMnVal, ColnEntVar, strOPRTN, StrOprBrId, "N", "N")


                dsLclRet = New DataSet
                StrRet(0) = "-1"

            ElseIf strOPRTN = "V" Then
                objBL.ScrXmlSchema = _ScrXmlSchema
                objBL.ScrXmlCaption = _ScrXmlCaption
                ' "V" returns status "0"; the other handled tags return "-1". Any unhandled tag
                ' keeps the field's previous slot 0.
                StrRet(0) = "0"
            End If

            ' Sets evTaskName to "ChkLstBoxLoad" before the entities are serialised back with the
            ' data.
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
    ''' Deletes the record of the given serial number
    ''' </summary>
    Public Function FnDeleteFrmDB(ByVal strXml As String, Optional ByVal AllowOverride As Boolean = False) As String()
        ' Deletes by the SlNo in TBLCONTROL inside its own transaction, committing or rolling back
        ' on the DAL result. The connection is always closed in Finally.
        Try
            ' This local Ret hides the Ret field.
            Dim Ret(2) As String
            Dim StrDetail As String
            Dim StrScrVal As String
            Dim strLclTblNm As String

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



            strLclTblNm = "INT_tAcctMst"
            ' "SLNo" still finds a column named SlNo, because DataColumnCollection falls back to a
            ' case-insensitive name lookup.
            StrScrVal = dsRtn.Tables(0).Rows(0).Item("SLNo")

            strSlNo = dsRtn.Tables("TBLCONTROL").Rows(0).Item("SLNo")
            strLclTblNm = dsRtn.Tables(0).TableName


            StrDetail = objTDll.FnDSToXML(dsRtn)

            strLclRet = objDAL.FnHO_sDeleteRelaxationinLSO(strUnqID, strSlNo, StrDetail)
            ' "-1" from the DAL gives status "0", E001 and a rollback; any other result gives
            ' "-1", P002 and a commit, as in approve and reject.
            If strLclRet(0) = "-1" Then
                Ret(0) = "0"
                strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "E001", "Error", objTDll.FNReadResource("E001", strlang, "MSG"), "")
                objtxn.FuncRollbackTransaction(strUnqID)
            Else
                Ret(0) = "-1"
                strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P002", "Process", objTDll.FNReadResource("P002", strlang, "MSG"), "")
                objtxn.FuncCommitTransaction(strUnqID)

            End If
            Ret(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg)

            Return Ret
        Catch ex As Exception
            Throw
        Finally
            objtxn.FuncCloseConnection(strUnqID)
        End Try

    End Function

    Private Function FnAssignDescrFlds(ByVal ds As DataSet) As Object
        Try
            Dim dsDescr As DataSet
            Dim StrDescRtn() As String
            dsDescr = New DataSet
            If StrDescRtn(0) = "-1" Then
                dsDescr = objTheDll.FnXMLToDS(StrDescRtn(1), "")
                ' Both description columns are added together, so checking for DBrID alone stands
                ' for both.
                If Not ds.Tables("FAM_tMasterCreation").Columns.Contains("DBrID") Then
                    ds.Tables("FAM_tMasterCreation").Columns.Add("DBrID")
                    ds.Tables("FAM_tMasterCreation").Columns.Add("DSellerCode")
                End If
                ' Takes branch name and seller code from the first row of the description result.
                ds.Tables("LON_tInstEnt").Rows(0).Item("DBrID") = dsDescr.Tables(0).Rows(0).Item("BrName")
                ds.Tables("LON_tInstEnt").Rows(0).Item("DSellerCode") = dsDescr.Tables(0).Rows(0).Item("SellerCode")
            End If
        Catch ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' returns the list item relevent to the arguments passed to this function
    ''' </summary>
    ''' <param name="strPurpose">strPurpose =Purpose of the List item required</param>
    ''' <param name="strxml">strxml=values in xml format given to the search their respective entity</param>
    ''' <returns>Dataset in the form of xml</returns>
    Public Function FnRtnListItem(ByVal strPurpose As String, ByVal strxml As String) As String


        ' Returns a list-item DataSet as XML for strPurpose. Only "LCharge" adds a parameter,
        ' @P_PrdID; other purposes pass empty collections.
        Try
            Dim ArrParamName As New Collection
            Dim ArrParamVal As New Collection
            Dim LstDs As New DataSet

            ' Sets strUnqID and strconn, which the connection opened next depends on.
            FnAssgnEvToStr(strxml, ColnEntVar, ds)
            objtxn.FuncCreateConnection(strUnqID, strconn)
            If strPurpose = "LCharge" Then

                ' Product id falls back to "Manual" when the table has no rows or PrdID is DBNull.
                ' If the column is absent, strPrdId keeps its value from an earlier call.
                If (ds.Tables("CUS_tShrAcctMst").Columns.Contains("PrdID")) Then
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

                ' Names and values sit at matching positions in the two collections, so they must
                ' be added in the same order.
                ArrParamName.Add("@P_PrdID", Nothing, , )
                ArrParamVal.Add(strPrdId, Nothing, , )
            End If
            ObjWELNONO.FuncInitComp()
            DsObj = ObjWELNONO.FnRtnListItem(strUnqID, strPurpose, ArrParamVal, ArrParamName)
            FnRtnListItem = objTDll.FnDSToXML(DsObj)
            Return FnRtnListItem
        Catch ex As Exception
            Throw
        Finally
            objtxn.FuncCloseConnection(strUnqID)
        End Try


    End Function
    ''' <summary>
    ''' function created to make control value dynamic 
    ''' </summary>
    Public Function FnCallFrmUIEvent(ByVal xmlstr As String, ByVal ctrlname As String, ByVal Eventname As String, Optional ByVal AllowOverride As Boolean = False)
        ' Handles a change on one screen control: ConstCode, CustomerType or PrdID. It rebuilds
        ' the control instruction table TBLOMTASK and returns the shared strLclRet with the new
        ' screen XML.
        Try
            Dim dsAddUI As New DataSet
            Dim BrMstDt As DataSet
            Dim strConstType As String


            ' Status starts at "-1". The ConstCode and PrdID branches check it before acting and
            ' fall back to a V002 validation message when it differs.
            strLclRet(0) = "-1"
            FnAssgnEvToStr(xmlstr, ColnEntVar, ds)
            objXMLMsg.FuncGetXMLString(xmlstr, ColnEntVar, dsRtn, strerrmsg, _ScrXmlSchema)
            ' Reads BrID, PrdID and ConstCode up front, so the parsed screen must contain both
            ' tables with a first row whatever control fired.
            StrBrId = dsRtn.Tables("CUS_tCusMst").Rows(0).Item("BrID")
            strPrdId = dsRtn.Tables("CUS_tShrAcctMst").Rows(0).Item("PrdID")
            Dim strConstCode = dsRtn.Tables("CUS_tCusMst").Rows(0).Item("ConstCode")

            tranmode1 = objtxn.FuncCreateConnection(strUnqID, strconn)


            If strConstCode <> "" And ctrlname = "TXTConstCode" Then
                If strLclRet(0) = "-1" Then
                    dsAddUI = objTDll.FnXMLToDS(strLclRet(1), "")
                    ' Constitution "Individual" maps to "I" and any other value to "O"; this
                    ' chooses which rows Fntask writes.
                    If dsAddUI.Tables(0).Rows(0).Item("ConstType") = "Individual" Then
                        strConstType = "I"
                    Else
                        strConstType = "O"
                    End If
                    ' The constitution type is stored in the hidden ConstypeHdn field, so a later
                    ' PrdID change can reuse it without another lookup.
                    dsRtn.Tables("TBLCONTROL").Rows(0).Item("ConstypeHdn") = dsAddUI.Tables(0).Rows(0).Item("ConstType")
                    ' FntaskMember must run before Fntask: it recreates TBLOMTASK, which would
                    ' discard rows Fntask had already added.
                    If dsRtn.Tables("CUS_tCusMst").Rows(0).Item("CustomerType") = "Member" Then
                        FntaskMember(dsRtn, "Mem")
                    ElseIf dsRtn.Tables("CUS_tCusMst").Rows(0).Item("CustomerType") = "Non Member" Then
                        FntaskMember(dsRtn, "NonMem")
                    End If
                    Fntask(dsRtn, , strConstType)
                Else
                    StrtblNm = "CUS_tCusMst"
                    StrFldNm = "ConstCode"
                    StrMsgParam = clsXMLMessage.FnReadCaption(_ScrXmlCaption, StrtblNm, StrFldNm)
                    strerrmsg1 = objTDll.FNReadResource("V002", strlang, "MSG")
                    Dim strparam As String
                    strparam = clsXMLMessage.FnAssgnMsgParam(StrMsgParam, strerrmsg1)
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "V002", "VALIDATION", strparam, "")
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
                ' A customer-type change always treats the constitution as individual.
                Fntask(dsRtn, , "I")
            End If
            If strPrdId <> "" And ctrlname = "TXTPrdID" Then
                If strLclRet(0) = "-1" Then

                    BrMstDt = New DataSet


                    If BrMstDt.Tables.Count > 0 Then
                        ' Product details are copied only when the product dataset has a table.
                        dsRtn.Tables("CUS_tShrAcctMst").Rows(0).Item("WhetherRepatriate") = BrMstDt.Tables(0).Rows(0).Item("HasRepatriate")
                        dsRtn.Tables("TBLCONTROL").Rows(0).Item("ShrType") = BrMstDt.Tables(0).Rows(0).Item("PrdShrtDesc")
                        If dsRtn.Tables("TBLCONTROL").Rows(0).Item("ConstypeHdn") = "Individual" Then
                            strConstType = "I"
                        Else
                            strConstType = "O"
                        End If
                        If dsRtn.Tables("CUS_tCusMst").Rows(0).Item("CustomerType") = "Member" Then
                            FntaskMember(dsRtn, "Mem")
                        ElseIf dsRtn.Tables("CUS_tCusMst").Rows(0).Item("CustomerType") = "Non Member" Then
                            FntaskMember(dsRtn, "NonMem")
                        End If
                        Fntask(dsRtn, , strConstType)
                    End If


                    ' Compares a String slot with the number -1; with Option Strict off, VB
                    ' converts the string to a number for this.
                    If strChargeID(0) = -1 Then
                        dsChrgTmp = objTDll.FnXMLToDS(strChargeID(1), "")
                        For inti = 0 To dsChrgTmp.Tables(0).Rows.Count - 1
                            Dim dr As DataRow
                            ' Appends each charge id to ChargeId, adding "|" after every one but
                            ' the last. For rows C1, C2, C3 the suffix added is "C1|C2|C3". The
                            ' Count = 1 test repeats the last-row case, since with one row inti 0
                            ' is also the last index.
                            If (dsChrgTmp.Tables(0).Rows.Count - 1) = inti Or dsChrgTmp.Tables(0).Rows.Count = 1 Then
                                dr = dsRtn.Tables("CUS_tAcctCharges").Rows(0)
                                dr("ChargeId") += dsChrgTmp.Tables(0).Rows(inti).Item("ChargeID")

                            Else
                                dr = dsRtn.Tables("CUS_tAcctCharges").Rows(0)
                                dr("ChargeId") += dsChrgTmp.Tables(0).Rows(inti).Item("ChargeID") + "|"

                            End If

                        Next
                    End If
                    strLclRet(0) = "-1"

                Else
                    ' Builds the V002 message from the field caption found in the caption XML.
                    StrtblNm = "CUS_tShrAcctMst"
                    StrFldNm = "PrdID"
                    StrMsgParam = clsXMLMessage.FnReadCaption(_ScrXmlCaption, StrtblNm, StrFldNm)
                    strerrmsg1 = objTDll.FNReadResource("V002", strlang, "MSG")
                    Dim strparam As String
                    strparam = clsXMLMessage.FnAssgnMsgParam(StrMsgParam, strerrmsg1)
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "V002", "VALIDATION", strparam, "")
                    strLclRet(1) = strerrmsg
                    strLclRet(0) = "0"

                End If

            End If

            ' Slot 1 is overwritten with the screen XML, which carries strerrmsg, so a message
            ' stored there earlier is not lost.
            strLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg)
            Return strLclRet
        Catch ex As Exception
            Throw
        Finally
            objtxn.FuncCloseConnection(strUnqID)
        End Try
    End Function

    ''' <summary>
    ''' Appends one TBLOMTASK row per control for 17 personal and dependent controls. Flags run in
    ''' order enable, visible, readonly, rowhide, clear. TBLOMTASK must already exist with its
    ''' columns; FntaskMember creates it. Changes reach the caller through the DataSet object
    ''' itself.
    ''' </summary>
    Public Function Fntask(ByVal ds As DataSet, Optional ByVal strmode As String = "", Optional ByVal strCons As String = "I") As DataSet
        Try


            Dim blnRtn As Boolean
            blnRtn = False
            ' "U" and "H" both mean read-only.
            If strmode = "U" Then
                strmode = "ReadOnly"
            End If
            If strmode = "H" Then
                strmode = "ReadOnly"
            End If
            ' "AM" adds constitution and product rows marked enabled, visible and read-only, ahead
            ' of the others.
            If strmode = "AM" Then

                FnTaskGroup(ds, "TXTConstCode", "y", "y", "y", "n", "n", , True)
                FnTaskGroup(ds, "TXTPrdID", "y", "y", "y", "n", "n", , True)



            End If
            If strmode <> "ReadOnly" Then
                ' Editable individual: controls enabled and visible. Editable non-individual: the
                ' rows are hidden.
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
                ' Read-only individual: visible and read-only. Read-only non-individual: read-only
                ' with rows hidden.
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

        Catch ex As Exception
            Throw
        End Try

    End Function
    ''' <summary>
    ''' Recreates TBLOMTASK, then writes member-detail instructions: shown for "Mem" and hidden for
    ''' "NonMem". For a "Mem" customer, the landing and repatriation controls depend on
    ''' WhetherRepatriate being "Yes".
    ''' </summary>
    Public Function FntaskMember(ByVal ds As DataSet, Optional ByVal strCusType As String = "", Optional ByVal strmode As String = "") As DataSet
        Try

            Dim blnRtn As Boolean
            blnRtn = False
            Dim dc As DataColumnCollection
            Dim dr As DataRow
            Dim strOpt As String

            ' DataTableCollection.Remove throws when no table has this name, so the screen DataSet
            ' must already contain TBLOMTASK.
            ds.Tables.Remove("TBLOMTASK")
            ds.Tables.Add("TBLOMTASK")
            ' A blank row is added before the columns exist. Because FnTaskGroup appends at index
            ' Count, this first row stays blank: with Count 1, index 1 is added and written.
            dr = ds.Tables("TBLOMTASK").NewRow()
            ds.Tables("TBLOMTASK").Rows.Add(dr)

            dc = ds.Tables("TBLOMTASK").Columns

            With dc
                .Add("CTLID", System.Type.GetType("System.String"))
                .Add("ENABLE", System.Type.GetType("System.String"))
                .Add("VISIBLE", System.Type.GetType("System.String"))
                .Add("READONLY", System.Type.GetType("System.String"))
                .Add("ROWHIDE", System.Type.GetType("System.String"))
                .Add("CLEARCTL", System.Type.GetType("System.String"))
                .Add("FOCUSTOCTRL", System.Type.GetType("System.String"))
            End With
            strOpt = ""
            ' Any customer type other than "Mem" or "NonMem" leaves only the blank row.
            If strCusType = "Mem" Then
                strOpt = "ShowMemDet"
            ElseIf strCusType = "NonMem" Then
                strOpt = "HideMemDet"
            Else
                strOpt = ""
            End If
            If strmode = "U" Then
                strmode = "ReadOnly"
            End If
            If strmode = "H" Then
                strmode = "ReadOnly"
            End If

            If strOpt = "ShowMemDet" Then
                If strmode = "ReadOnly" Then
                    FnTaskGroup(ds, "TXTAltID", "n", "y", "n", "n", "n", , True)
                    FnTaskGroup(ds, "TXTPrdID", "n", "y", "n", "n", "n", , True)
                    FnTaskGroup(ds, "LBLAcctID", "n", "y", "y", "n", "n", , True)
                    FnTaskGroup(ds, "CBOWhetherRepatriate", "n", "y", "y", "n", "n", , True)
                    FnTaskGroup(ds, "CBOAcctCyID", "n", "y", "n", "n", "n", , True)
                    FnTaskGroup(ds, "CKLChargeId", "n", "y", "n", "n", "n", , True)
                    ' Repatriation controls are shown only when WhetherRepatriate is exactly
                    ' "Yes"; otherwise their rows are hidden.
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

                    ' Editable member view: the same controls as the read-only case, but enabled.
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
            Else
                ' The non-member case hides 11 member-account controls and ignores strmode.
                If strOpt = "HideMemDet" Then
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
            End If


        Catch ex As Exception
            Throw
        End Try

    End Function

    ''' <summary>
    ''' Schema passed to every FuncGetXMLString call and handed to objBL in FnFetchFrmDB and
    ''' FnDeleteFrmDB. It must be set before the public methods run.
    ''' </summary>
    Public Property ScrXmlSchema() As String
        Get
            Return _ScrXmlSchema
        End Get
        Set(ByVal value As String)
            _ScrXmlSchema = value
        End Set
    End Property
    ''' <summary>
    ''' Caption XML that FnReadCaption uses to name a field in validation messages.
    ''' </summary>
    Public Property ScrXmlCaption() As String
        Get
            Return _ScrXmlCaption
        End Get
        Set(ByVal value As String)
            _ScrXmlCaption = value
        End Set
    End Property
    ''' <summary>
    ''' Function to generate the master number
    ''' </summary>
    Public Function FnSeqNoGen(ByVal strUnqID As String, ByVal Purpose As String, ByVal strlocation As String, Optional ByVal strPrefx As String = "", Optional ByVal strSuffx As String = "") As String
        ' An empty current value means the sequence for Purpose has not been set up yet. It is
        ' initialised, then the next value is taken with prefix and suffix. Later calls take the
        ' next value for strlocation without prefix or suffix.
        Try
            Dim strSeqNo As String
            Dim strNewSeqNo As String
            With objseq
                strSeqNo = .GetCurrentValue(strUnqID, Purpose, "")
                If strSeqNo = "" Then
                    .InitializeSeqProperties(strUnqID, Purpose, 1, 1, "", "", 1, "", "", "", "", 0)
                    strNewSeqNo = .GetNextValue(strUnqID, Purpose, strPrefx, strSuffx, "")
                    ' The sequence object answers in XML; the number is the Value column of the
                    ' first row.
                    FnSeqNoGen = objTDll.FnXMLToDS(strNewSeqNo, "").Tables(0).Rows(0)("Value")

                Else
                    strNewSeqNo = .GetNextValue(strUnqID, Purpose, strlocation)
                    FnSeqNoGen = objTDll.FnXMLToDS(strNewSeqNo, "").Tables(0).Rows(0)("Value")

                End If
            End With

        Catch ex As Exception
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Writes the flags for one control into TBLOMTASK. An omitted Char is Chr(0), which equals
    ''' Nothing, and is written as "". With IsNewDataRow False the last existing row is overwritten;
    ''' every caller in this class passes True, so each call adds a row.
    ''' </summary>
    Public Function FnTaskGroup(ByRef dsTask As DataSet, ByVal CtlID As String, Optional ByVal yRnEnable As Char = Nothing, Optional ByVal yRnVisible As Char = Nothing, Optional ByVal yRnReadOnly As Char = Nothing, Optional ByVal yRnRowHide As Char = Nothing, Optional ByVal yRnClearCtl As Char = Nothing, Optional ByVal FocusToCtlID As String = Nothing, Optional ByVal IsNewDataRow As Boolean = False)
        Try
            Dim NoOfRow As Integer
            Dim NewRow As DataRow
            NoOfRow = dsTask.Tables("TBLOMTASK").Rows.Count - 1
            If IsNewDataRow = True Then
                ' Target index is Count. It is always at least Count, so a new row is added and
                ' then written.
                NoOfRow = NoOfRow + 1
                If dsTask.Tables("TBLOMTASK").Rows.Count <= NoOfRow Then
                    NewRow = dsTask.Tables("TBLOMTASK").NewRow()
                    dsTask.Tables("TBLOMTASK").Rows.Add(NewRow)
                End If
            End If
            dsTask.Tables("TBLOMTASK").Rows(NoOfRow).Item("CTLID") = CtlID
            If Not yRnEnable = Nothing Then
                dsTask.Tables("TBLOMTASK").Rows(NoOfRow).Item("ENABLE") = yRnEnable
            Else
                dsTask.Tables("TBLOMTASK").Rows(NoOfRow).Item("ENABLE") = ""
            End If
            If Not yRnVisible = Nothing Then
                dsTask.Tables("TBLOMTASK").Rows(NoOfRow).Item("VISIBLE") = yRnVisible
            Else
                dsTask.Tables("TBLOMTASK").Rows(NoOfRow).Item("VISIBLE") = ""
            End If
            If Not yRnReadOnly = Nothing Then
                dsTask.Tables("TBLOMTASK").Rows(NoOfRow).Item("READONLY") = yRnReadOnly
            Else
                dsTask.Tables("TBLOMTASK").Rows(NoOfRow).Item("READONLY") = ""
            End If
            If Not yRnRowHide = Nothing Then
                dsTask.Tables("TBLOMTASK").Rows(NoOfRow).Item("ROWHIDE") = yRnRowHide
            Else
                dsTask.Tables("TBLOMTASK").Rows(NoOfRow).Item("ROWHIDE") = ""
            End If
            If Not yRnClearCtl = Nothing Then
                dsTask.Tables("TBLOMTASK").Rows(NoOfRow).Item("CLEARCTL") = yRnClearCtl
            Else
                dsTask.Tables("TBLOMTASK").Rows(NoOfRow).Item("CLEARCTL") = ""
            End If
            ' VB treats Nothing and "" as equal here, so an empty focus id is also stored as "".
            If Not FocusToCtlID = Nothing Then
                dsTask.Tables("TBLOMTASK").Rows(NoOfRow).Item("FOCUSTOCTRL") = FocusToCtlID
            Else
                dsTask.Tables("TBLOMTASK").Rows(NoOfRow).Item("FOCUSTOCTRL") = ""
            End If

        Catch ex As Exception
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Takes the next value for the branch, then passes it to SetNextValue. When the reply's
    ''' Changed is not "0", the value it returns replaces the one first taken. With no table or no
    ''' row the function returns Nothing.
    ''' </summary>
    Private Function FnSetAutoNum(ByVal strUnqID As String, ByVal strPurpose As String, ByVal strBrID As String) As Object
        Try
            Dim strNewSeqNo As String
            Dim dsLclRet1 As New DataSet
            Dim dsLclRet2 As New DataSet
            With objseq
                dsLclRet1 = objTDll.FnXMLToDS(.GetNextValue(strUnqID, strPurpose, strBrID), "")

                If dsLclRet1.Tables.Count > 0 Then
                    If dsLclRet1.Tables(0).Rows.Count > 0 Then


                        strNewSeqNo = dsLclRet1.Tables(0).Rows(0).Item("Value")
                        dsLclRet2 = objTDll.FnXMLToDS(.SetNextValue(strUnqID, strNewSeqNo, strPurpose, "", strBrID), "")
                        If dsLclRet2.Tables(0).Rows(0).Item("Changed") <> "0" Then
                            strNewSeqNo = dsLclRet2.Tables(0).Rows(0).Item("Value")
                        End If
                        Return strNewSeqNo
                    End If
                End If
            End With
        Catch ex As Exception
            Throw
        Finally
        End Try
    End Function
    ''' <summary>
    ''' Reads the next value with an empty location and returns the first row's Value. It does not
    ''' call SetNextValue, and Tables(0) throws if the reply has no table.
    ''' </summary>
    Private Function FnGetAutoNum(ByVal strUnqID As String, ByVal strPurpose As String) As Object
        Try
            Dim strNewSeqNo As String
            Dim dsLclRet1 As New DataSet
            Dim dsLclRet2 As New DataSet
            With objseq
                dsLclRet1 = objTDll.FnXMLToDS(.GetNextValue(strUnqID, strPurpose, ""), "")

                If dsLclRet1.Tables(0).Rows.Count > 0 Then

                    strNewSeqNo = dsLclRet1.Tables(0).Rows(0).Item("Value")
                    Return strNewSeqNo

                End If
            End With

        Catch ex As Exception
            Throw
        Finally
        End Try
    End Function
    ''' <summary>
    ''' Adds audit and approval columns to the ITEMDET table of the given XML for the operation,
    ''' then returns it in attribute format. CRTDBY and CRTDDT are set for every operation.
    ''' </summary>
    Private Function FnAssignAddsToDS(ByVal Purp As String, ByVal KeyFldID As String, ByVal SubID As String, ByVal strAddsXml As String, ByVal AccessdDt As String, ByVal AccessdBy As String, ByVal Oprtn As String) As String
        Try
            Dim DSet As New DataSet
            Dim Ds As DataTable = New DataTable
            Dim fldOpt(2) As String
            Dim Strxml As String
            DSet = objTDll.FnXMLToDS(strAddsXml, "")
            If Oprtn = "NC" Or Oprtn = "GC" Then

                ' A FnChkApprv result of "0" marks the record as auto-approved, with LSTAPPRVDBY
                ' "Auto". Otherwise the record is left pending with SENDTOEDIT "Y".
                fldOpt = objuna.FnChkApprv(strUnqID, StrMnuId)
                If fldOpt(0) = "0" Then
                    FnAssignToDS(DSet, "LSTAPPRVDBY", "Auto", "ITEMDET")
                    FnAssignToDS(DSet, "LSTAPPRVDDT", AccessdDt, "ITEMDET")
                    FnAssignToDS(DSet, "APPROVE", "Y", "ITEMDET")
                    FnAssignToDS(DSet, "REJECT", "N", "ITEMDET")
                    FnAssignToDS(DSet, "SENDTOEDIT", "N", "ITEMDET")
                Else
                    ' FnAssignToDS skips empty values. A new column written with "" is added but
                    ' its cells stay DBNull.
                    FnAssignToDS(DSet, "LSTAPPRVDBY", "", "ITEMDET")
                    FnAssignToDS(DSet, "LSTAPPRVDDT", "", "ITEMDET")
                    FnAssignToDS(DSet, "APPROVE", "N", "ITEMDET")
                    FnAssignToDS(DSet, "REJECT", "", "ITEMDET")
                    FnAssignToDS(DSet, "SENDTOEDIT", "Y", "ITEMDET")
                End If
                FnAssignToDS(DSet, "PURPOSE", Purp, "ITEMDET")
                FnAssignToDS(DSet, "ID", KeyFldID, "ITEMDET")
                FnAssignToDS(DSet, "SUBID", SubID, "ITEMDET")
            Else
                If Oprtn = "MC" Then
                    FnAssignToDS(DSet, "LSTMODBY", AccessdBy, "ITEMDET")
                    FnAssignToDS(DSet, "LSTMODDT", AccessdDt, "ITEMDET")
                Else
                    If Oprtn = "A" Then

                        fldOpt = objuna.FnChkApprv(strUnqID, StrMnuId)
                        If fldOpt(0) = "0" Then
                            FnAssignToDS(DSet, "LSTAPPRVDBY", "Auto", "ITEMDET")
                            FnAssignToDS(DSet, "LSTAPPRVDDT", AccessdDt, "ITEMDET")
                            FnAssignToDS(DSet, "APPROVE", "Y", "ITEMDET")
                            FnAssignToDS(DSet, "REJECT", "N", "ITEMDET")
                            FnAssignToDS(DSet, "SENDTOEDIT", "N", "ITEMDET")
                        Else
                            ' On approve, APPROVE is "Y" either way. Approver and date are filled
                            ' only in the auto-approved case.
                            FnAssignToDS(DSet, "APPROVE", "Y", "ITEMDET")
                            FnAssignToDS(DSet, "REJECT", "N", "ITEMDET")
                            FnAssignToDS(DSet, "SENDTOEDIT", "N", "ITEMDET")
                        End If

                        FnAssignToDS(DSet, "PURPOSE", Purp, "ITEMDET")
                        FnAssignToDS(DSet, "ID", KeyFldID, "ITEMDET")
                        FnAssignToDS(DSet, "SUBID", SubID, "ITEMDET")
                    End If
                End If
            End If
            FnAssignToDS(DSet, "CRTDBY", AccessdBy, "ITEMDET")
            FnAssignToDS(DSet, "CRTDDT", AccessdDt, "ITEMDET")
            Strxml = objTDll.FnXMLInAttrFrmt(DSet)
            Return Strxml

        Catch ex As Exception
            Throw
        End Try

    End Function
    ''' <summary>
    ''' TblNumber is a String, so Tables() looks it up by name. The default "0" means a table named
    ''' "0", not the first table. A new column is filled on every row; an existing column is set
    ''' only on row inti.
    ''' </summary>
    Private Function FnAssignToDS(ByRef DSet As DataSet, ByVal ItmName As String, ByVal ItmVal As String, Optional ByVal TblNumber As String = "0") As Object
        Try
            Dim i As Integer
            If Not DSet.Tables(TblNumber).Columns.Contains(ItmName) Then
                DSet.Tables(TblNumber).Columns.Add(ItmName, System.Type.GetType("System.String"))
                For i = 0 To DSet.Tables(TblNumber).Rows.Count - 1
                    If Not ItmVal = "" Then
                        DSet.Tables(TblNumber).Rows(i).Item(ItmName) = ItmVal.ToString

                    End If
                Next
            Else
                If Not ItmVal = "" Then
                    DSet.Tables(TblNumber).Rows(inti).Item(ItmName) = ItmVal.ToString
                End If
            End If
        Catch ex As Exception
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Columns.Add throws DuplicateNameException if the column already exists. Only row 0 is
    ''' written, so the first table needs a row.
    ''' </summary>
    Private Function FnAssignToDSAdd(ByRef DSet As DataSet, ByVal ItmName As String, ByVal ItmVal As String) As Object
        Try
            DSet.Tables(0).Columns.Add(ItmName, System.Type.GetType("System.String"))
            DSet.Tables(0).Rows(0).Item(ItmName) = ItmVal.ToString

        Catch ex As Exception
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Unlike FnAssignToDS, an existing column is updated on every row. An empty value leaves all
    ''' rows unchanged, and StrTblNum is again a table name.
    ''' </summary>
    Private Function FnAssignToDSApp(ByRef DSet As DataSet, ByVal strItmName As String, ByVal strItmVal As String, Optional ByVal StrTblNum As String = "0") As Object
        Dim blnColExists As Boolean = False
        Try
            Dim i As Integer
            For i = 0 To DSet.Tables(StrTblNum).Columns.Count - 1
                ' Exact, case-sensitive name match under the default binary compare, so a case
                ' variant of an existing name still reaches Columns.Add.
                If DSet.Tables(StrTblNum).Columns(i).ColumnName = strItmName Then
                    blnColExists = True
                    Exit For
                End If
            Next
            If Not blnColExists Then
                DSet.Tables(StrTblNum).Columns.Add(strItmName, System.Type.GetType("System.String"))
            End If
            For i = 0 To DSet.Tables(StrTblNum).Rows.Count - 1
                If Not strItmVal = "" Then
                    DSet.Tables(StrTblNum).Rows(i).Item(strItmName) = strItmVal.ToString
                End If
            Next

        Catch ex As Exception
            Throw
        Finally
        End Try
    End Function
End Class
End Namespace
