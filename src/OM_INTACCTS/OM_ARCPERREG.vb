' Handles the server side of a screen that keeps a register of ARC records keyed by SI_No. It
' turns the screen's XML into the dataset dsRtn and the entry collection ColnEntVar, runs the
' requested operation through objDAL, and returns a two-element string array whose element 1 is
' the reply XML carrying any messages. The database entry points (FnSetToDB, FnFetchFrmDB,
' FnDeleteFrmDB, FnRtnListItem, FnCallFrmUIEvent) parse the request and build the key strUnqID
' from user, menu and time. They then open a connection under that key through objtxn and close it
' in Finally. FnSetToDB also keeps a copy of the record in the TTUnAuthorized store, and the task
' helpers fill TBLOMTASK with per-control display flags. Working data sits in fields, so calls on
' one instance share it.
Imports System.Xml
Imports System.Data
Imports WELNONO.DAL_WELNONO
Imports WELNONO.DAL_INTACCTS

Namespace OM_INTACCTS
	''' <summary>
	''' The public methods read their inputs from screen XML and write results into class fields, so
	''' an instance carries dsRtn, strLclRet, StrRet, strerrmsg and the key strUnqID from one call
	''' into the next.
	''' </summary>
	Public Class OM_ARCPERREG
		''' <summary>
		''' Source of the connection string: FnAssgnEvToStr reads GetCnStr into strconn. objBConfg
		''' below does the same job in FnSetToDB and FnDeleteFrmDB.
		''' </summary>
		Private objBbkConfig As New WELNONOFRW.FRW.CBS_Config.CBS_Config
		''' <summary>
		''' Only its ScrXmlSchema property is set in this class; the register's database work goes
		''' through objDAL.
		''' </summary>
		Private objBL As New WELNONO.INTACCTS.BL.BL_ARCPERREG
		Private objdraft As New WELNONOFRW.FRW.TTDraft.DAL_Draft
		''' <summary>
		''' Data access for the register itself. Insert, modify, view, approve, reject and delete
		''' all pass strUnqID, so they run on the connection objtxn opened under that key.
		''' </summary>
		Private objDAL As New WELNONO.DAL_INTACCTS.DAL_ARCPERREG
		'To get list items from DAL_WELNONO
		Private ObjWELNONO As New WELNONO.DAL_WELNONO.clsWELNONO

        ''' <summary>
        ''' objTDll, objTheDll and objTTDepr are separate instances of one helper class. They
        ''' convert between DataSet and XML and read message resources by key and language.
        ''' </summary>
        Private objTDll As New WELNONOFRW.FRW.TTDeveloper.StrManip
        Private objTheDll As New WELNONOFRW.FRW.TTDeveloper.StrManip
        ''' <summary>
        ''' Reads values out of ColnEntVar by entry name, such as evUsrId or evBrId. objBSGen and
        ''' objBSyGen are further instances of the same class.
        ''' </summary>
        Private objWELNONOGEN As New WELNONO.WELNONOGEN.clsWELNONOGEN
		''' <summary>
		''' Parses incoming screen XML into ColnEntVar and a DataSet. It appends coded messages to
		''' strerrmsg and builds the reply XML from ColnEntVar, dsRtn and strerrmsg.
		''' </summary>
		Private objXMLMsg As New WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage
        ''' <summary>
        ''' Holds connections and transactions by string key. Each open, begin, commit, rollback and
        ''' close in this class passes strUnqID, so the key must stay identical across those calls
        ''' within one method.
        ''' </summary>
        Private objtxn As New TTDataAccess.FRW.TTDataAccess.DAComCon
		Private objsys As New WELNONO.DAL_WELNONO.clsWELNONO
        ''' <summary>
        ''' Sequence generator used by FnSeqNoGen, FnSetAutoNum and FnGetAutoNum. Its results come
        ''' back as XML with a Value column.
        ''' </summary>
        Private objseq As New WELNONOFRW.FRW.TTSeqCreator.DAComCon_SeqCreator
        Private strUsrID As String
        Private strLogDtTime As String
        ''' <summary>
        ''' Access to the TTUnAuthorized store: fetch, insert, approve, get and delete calls, keyed
        ''' by a menu ID and the record's SI_No. objUnAuth below is a second instance used the same
        ''' way.
        ''' </summary>
        Private objuna As New WELNONOFRW.FRW.TTUnAuthorized.TTUnAuthorized
        Private objBSGen As New WELNONO.WELNONOGEN.clsWELNONOGEN
        Private objadd As New WELNONO.DAL_INTACCTS.DAL_ARCPERREG
        Private objTTDepr As New WELNONOFRW.FRW.TTDeveloper.StrManip

        Private objUnAuth As New WELNONOFRW.FRW.TTUnAuthorized.TTUnAuthorized
        Private objBSyGen As New WELNONO.WELNONOGEN.clsWELNONOGEN
        Private objBConfg As New WELNONOFRW.FRW.CBS_Config.CBS_Config

        ''' <summary>
        ''' Entry collection filled by FuncGetXMLString. FnRtnEntColValue reads named entries from
        ''' it, and FuncSetXMLString writes it back into every reply.
        ''' </summary>
        Private ColnEntVar() As Collection
        Dim _ParentMnuId As String
        Private _ScrXmlSchema As String
        Private _ParentXML As String
        Private strScrChangXML As String
        Private _ScrXmlCaption As String
        Dim _ParentScrId As String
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
        ''' <summary>
        ''' Chooses what the Finally block of FnSetToDB does: "-1" commits, and "0", set only in its
        ''' Catch, rolls back.
        ''' </summary>
        Dim StrCommitFld As String
        Dim stradd As String
        Dim strCrtdDtTime As String
        Dim strerrmsg As String
        Dim strlang As String
        Dim strTblName As String
        Dim strOPRTN As String
        ''' <summary>
        ''' Key for objtxn and the DAL calls, built from user ID, menu ID and the entry time of the
        ''' request.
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
        Dim strscreenxml As String
        Dim StrOprBrId As String
        Dim strtxnflag As String
        Dim strScrID As String
        Dim tranmode1 As Boolean
        Dim tranmode2 As Boolean
        Private XMLSchema As String

        ''' <summary>
        ''' dsRtn is the working copy of the screen. FuncGetXMLString fills it from the request XML,
        ''' the operations edit it, and FuncSetXMLString turns it back into XML for the reply.
        ''' </summary>
        Dim dsRtn As New DataSet
        Dim dsBy As New DataSet
        Dim ds As New DataSet
        Dim DsSel As New DataSet
        Dim dss As New DataSet
        Dim dsdraft As New DataSet
        Dim dsChrgTmp As New DataSet
        Dim dsnew As New DataSet
        Dim DsObj As New DataSet
        Dim dsAddRef As New DataSet
        Dim dsAdd As New DataSet
        Dim dsDesc As New DataSet
        Dim dssnew As New DataSet
        Dim dssupd As New DataSet
        Dim dsreturn As New DataSet


        Dim DRW As DataRow
        Dim dradd As DataRow

        ''' <summary>
        ''' StrRet, strLclRet and the other arrays here are fields, so any element a call does not
        ''' set keeps the value from the previous call on this instance.
        ''' </summary>
        Dim StrRet(2) As String
        Dim StrUnRet(2) As String
        Dim StrAddRet(2) As String
        Dim StrRetLcl(2) As String
        Dim strChargeID(2) As String
        Dim Ret(2) As String
        Dim RetDesc(2) As String
        Dim strLclRet(2) As String
        Dim strAppRet(2) As String

        Dim StrSelChkLstItems() As String

        Dim inti As Integer
        Dim IntVald As Integer

        Dim strScrMVal As String
        Dim stropbrid As String

        Dim strScripCode As String
        Dim strScripName As String
        ''' <summary>
        ''' Parses the request twice. First FnAssgnEvToStr loads it into a local DETAIL dataset and
        ''' sets the user, menu, language and key fields; then it is loaded into dsRtn. The branch
        ''' ID from evBrId is copied into TBLCONTROL.OprBrID, so the screen opens with the
        ''' operator's branch. Element 0 of the result is always "-1" and element 1 is the reply
        ''' XML.
        ''' </summary>
        Public Function FnInitPage(ByVal strXml As String, Optional ByVal AllowOverride As Boolean = False) As String()
            ' These locals hide the fields of the same names inside this method only.
            Dim DsSel As New DataSet
            Dim Ret(2) As String
            Try
                DsSel.DataSetName = "DETAIL"
                FnAssgnEvToStr(strXml, ColnEntVar, DsSel)
                objXMLMsg.FuncGetXMLString(strXml, ColnEntVar, dsRtn, strerrmsg, _ScrXmlSchema)
                ' Throws if dsRtn has no TBLCONTROL table or that table has no row, since row 0 is
                ' indexed directly.
                dsRtn.Tables("TBLCONTROL").Rows(0)("OprBrID") = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evBrId")
                '--- Generation of XMl String for return 
                Ret(0) = "-1"
                Ret(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg)
                Return Ret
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
        ''' Parses strXML into DS and ColnEntVar, then copies the request's entries into fields used
        ''' by later steps: connection string, menu, user, entry time, language, operation tag,
        ''' branch and screen.
        ''' </summary>
        Private Function FnAssgnEvToStr(ByVal strXML As String, ByRef Coln() As Collection, ByRef DS As DataSet)
            Try
                objXMLMsg.FuncGetXMLString(strXML, ColnEntVar, DS, strerrmsg, _ScrXmlSchema)
                ' strconn set here is the connection string used by the FuncCreateConnection calls
                ' in FnFetchFrmDB, FnRtnListItem and FnCallFrmUIEvent.
                strconn = objBbkConfig.GetCnStr
                StrMnuId = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evMnuId")
                strCrtdBy = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evUsrId")
                strCrtdDtTime = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evDateTime")
                strlang = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evUsrBrwLang")
                ' strOPRTN later selects the branch taken in FnFetchFrmDB.
                strOPRTN = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evOprtnTag")
                StrOprBrId = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evBrId")
                strScrID = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evScrId")
                ' Example: user U7, menu M12 and time text "10 30" give "U7M1210 30", and the
                ' Replace below drops the space to give "U7M121030". FnSetToDB and FnDeleteFrmDB
                ' build their own key without this Replace.
                strUnqID = strCrtdBy & StrMnuId & strCrtdDtTime
                strUnqID = Replace(strUnqID, " ", "")
            Catch ex As Exception
                Throw
            End Try
        End Function
        ''' <summary>
        ''' Saves one request according to evOprtnTag: NC or GC inserts, MC modifies, A approves, R
        ''' rejects. Each path also maintains the TTUnAuthorized copy of the record under the menu
        ''' IDs. It appends a coded message to strerrmsg and ends with a commit or rollback by
        ''' strUnqID, after which the Finally block commits or rolls back again and closes the
        ''' connection.
        ''' </summary>
        Public Function FnSetToDB(ByVal strXml As String, ByVal AllowOverride As String) As String()
            Dim dsDelt As New DataSet
            Dim dsCRTEd As New DataSet
            Dim dsDefCRTEd As New DataSet
            Dim dsCrt As New DataSet
            Dim StrUnAdd As String
            Dim RetApp(2) As String
            Dim strTmpAppXml As String
            Dim StrTmpUnApp As String
            Dim strInstAdd As String
            Dim StrPurpose As String
            Dim StrLclUsrId As String
            Dim strLogDt As String
            Dim strchecksum As String

            Try
                Dim strMode As String
                strchecksum = "0"
                StrCommitFld = "-1"
                ' Parses the request into ds and sets the shared fields. The next lines parse it
                ' again into dsRtn and re-read several of the same entries.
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
                ' Overwrites the key FnAssgnEvToStr just built. Here spaces in evDateTime are
                ' kept, and this value is the one every transaction call below uses.
                strUnqID = strUsrID & StrMnuId & strLogDtTime
                strconn = objBConfg.GetCnStr
                objtxn.FuncCreateConnection(strUnqID, strconn)
                ' The first table of dsRtn must have a row with SI_No. That value is the record
                ' key for the DAL and TTUnAuthorized calls, and it is also used as the display
                ' field and purpose text.
                strScrMnVal = dsRtn.Tables(0).Rows(0)("SI_No")
                strMode = dsRtn.Tables(0).Rows(0)("SI_No")
                strTblName = dsRtn.Tables(0).TableName
                StrDispFld = dsRtn.Tables(0).Rows(0)("SI_No")
                ' The parent menu ID is taken from evScrId, which also changes what the
                ' ParentMnuId property returns. The queue steps below that test _ParentMnuId <> ""
                ' therefore depend on evScrId being present.
                _ParentMnuId = objBSyGen.FnRtnEntColValue(ColnEntVar, "evScrId")

                StrPurpose = dsRtn.Tables(0).Rows(0)("SI_No")

                ' evBusnsDt is the date passed to the queue insert and approve calls; evUsrId is
                ' the user recorded with them.
                strLogDt = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBusnsDt")
                StrLclUsrId = objBSyGen.FnRtnEntColValue(ColnEntVar, "evUsrId")
                objBL.ScrXmlSchema = _ScrXmlSchema

                tranmode1 = objtxn.FuncCreateConnection(strUnqID, strconn)

                ' Insert path: begins a read-committed transaction under strUnqID, then serialises
                ' dsRtn to XML for both the queue and the DAL.
                If strOPRTN = "NC" Or strOPRTN = "GC" Then
                    tranmode2 = objtxn.FuncBeginTransaction(strUnqID, TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.ReadCommitted)
                    strTmpAppXml = objTDll.FnDSToXML(dsRtn)
                    ' A copy is inserted under the parent menu only when the fetch for this SI_No
                    ' returns "0", meaning nothing is queued there yet.
                    If _ParentMnuId <> "" Then
                        Ret = objuna.FnFetchFrmUnAuth(strUnqID, _ParentMnuId, strScrMnVal, StrOprBrId)
                        If Ret(0) = "0" Then
                            Ret = objuna.FnInsertUnAuth(strUnqID, _ParentMnuId, strScrMnVal, StrOprBrId, StrDispFld, StrLclUsrId, strLogDt, strTmpAppXml)
                        End If
                    End If

                    strInstAdd = "Y"

                    ' An insert result of "-1" appends P006; any other result appends E001 and
                    ' rolls back. This path has no Return of its own: control falls to the final
                    ' Else, which returns strLclRet. After a "-1" result the work is committed
                    ' only by the Finally block.
                    strLclRet = objDAL.FunCRT_sInsARCPerReg(strTmpAppXml, strUnqID)
                    If strLclRet(0) = "-1" Then
                        strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P006", "Process", objTDll.FNReadResource("P006", strlang, "MSG"), "")
                        strLclRet(0) = "-1"


                    Else
                        strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "E001", "Error", objTDll.FNReadResource("E001", strlang, "MSG"), "")
                        strLclRet(0) = "0"
                        objtxn.FuncRollbackTransaction(strUnqID)


                    End If

                End If

                ' Modify path: queues the new XML under the parent menu when nothing is queued
                ' there for this SI_No. It queues it under StrMnuId instead when that insert
                ' returns "-1", when something is already queued, or when there is no parent menu.
                If strOPRTN = "MC" Then


                    strTmpAppXml = objTDll.FnDSToXML(dsRtn)
                    strTmpUnApp = objTDll.FnDSToXML(dsRtn)

                    If _ParentMnuId <> "" Then
                        ' Entries for this SI_No under the current menu are cleared first, so the
                        ' copies inserted below replace them.
                        strLclRet = objuna.FnDelUnAuthRecs(strUnqID, StrMnuId, strScrMnVal, strlang)

                        strLclRet = objUnAuth.FnFetchFrmUnAuth(strUnqID, _ParentMnuId, strScrMnVal, StrOprBrId)
                        If strLclRet(0) = "0" Then
                            strLclRet = objUnAuth.FnInsertUnAuth(strUnqID, _ParentMnuId, strScrMnVal, StrOprBrId, StrPurpose, strUsrID, strLogDt, strTmpAppXml)
                            If strLclRet(0) = "-1" Then

                                strLclRet = objUnAuth.FnInsertUnAuth(strUnqID, StrMnuId, strScrMnVal, StrOprBrId, StrPurpose, strUsrID, strLogDt, strTmpAppXml)
                                If strLclRet(0) <> "-1" Then
                                    StrUnAdd = "0"
                                End If
                            Else
                                StrUnAdd = "0"
                            End If
                        Else
                            strLclRet = objUnAuth.FnInsertUnAuth(strUnqID, StrMnuId, strScrMnVal, StrOprBrId, StrPurpose, strUsrID, strLogDt, strTmpAppXml)

                            If strLclRet(0) <> "-1" Then
                                StrUnAdd = "0"
                            End If

                        End If
                    Else
                        strLclRet = objUnAuth.FnInsertUnAuth(strUnqID, StrMnuId, strScrMnVal, StrOprBrId, StrPurpose, strUsrID, strLogDt, strTmpAppXml)

                        If strLclRet(0) <> "-1" Then
                            StrUnAdd = "0"
                        End If

                    End If

                    ' A DAL modify result of "-1" leads to E001, StrRet(0) = "0" and rollback; any
                    ' other result leads to P001, StrRet(0) = "-1" and commit.
                    strLclRet = objDAL.FuncCRT_smodARCPerReg(strTmpUnApp, strUnqID)


                    If strLclRet(0) = "-1" Then
                        StrRet(0) = "0"
                        strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "E001", "Error", objTDll.FNReadResource("E001", strlang, "MSG"), "")
                        objtxn.FuncRollbackTransaction(strUnqID)


                    Else


                        StrRet(0) = "-1"
                        strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P001", "Process", objTDll.FNReadResource("P001", strlang, "MSG"), "")
                        objtxn.FuncCommitTransaction(strUnqID)

                    End If

                    ' Element 0 is "-1" when the change is saved and "0" when not.
                    StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg)


                    Return StrRet

                ElseIf strOPRTN = "A" Then

                    Dim strAppr As String
                    strTmpAppXml = objTDll.FnDSToXML(dsRtn)
                    ' This local objUnAuth hides the field of the same name within this branch.
                    ' objStr reads the mapped message text.
                    Dim objUnAuth As New WELNONOFRW.FRW.TTUnAuthorized.TTUnAuthorized
                    Dim objDS1 As New DataSet
                    Dim objStr As New WELNONOFRW.FRW.TTDeveloper.StrManip
                    Dim StrAppr1() As String


                    StrAppr1 = objUnAuth.FnApprove(strUnqID, StrMnuId, strScrMnVal, StrOprBrId, strUsrID, strLogDt)

                    If StrAppr1(0) = "1" Then
                        ' A DAL result of "-1" means E001 and rollback. Otherwise the queued
                        ' entries for this SI_No are deleted, P003 is appended and the work is
                        ' committed.
                        strLclRet = objDAL.ApproveARCReg(strUnqID, strScrMnVal, strTmpAppXml)

                        If strLclRet(0) = "-1" Then
                            StrRet(0) = "0"
                            strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "E001", "Error", objTDll.FNReadResource("E001", strlang, "MSG"), "")
                            objtxn.FuncRollbackTransaction(strUnqID)

                        Else
                            strLclRet = objUnAuth.FnDelUnAuthRecs(strUnqID, StrMnuId, strScrMnVal, strlang)

                            StrRet(0) = "-1"
                            strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P003", "Process", objTDll.FNReadResource("P003", strlang, "MSG"), "")
                            objtxn.FuncCommitTransaction(strUnqID)
                        End If

                    Else

                        ' Maps the approval status to a resource key: 2 gives P014, 3 gives P007,
                        ' 4 gives V040, 5 gives P008. Example: status "4" sets strAppr to V040, so
                        ' StrRet(0) becomes "0" and that message is appended.
                        If StrAppr1(0) = "2" Then
                            strAppr = "P014"

                        ElseIf StrAppr1(0) = "3" Then
                            strAppr = "P007"
                        ElseIf StrAppr1(0) = "4" Then
                            strAppr = "V040"
                        ElseIf StrAppr1(0) = "5" Then
                            strAppr = "P008"

                        End If
                    End If

                    ' For status "1" or any unmapped status, strAppr stays Nothing, which VB
                    ' compares equal to "". No message is then added here and StrRet(0) keeps its
                    ' earlier value.
                    If strAppr <> "" Then
                        StrRet(0) = "0"
                        strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, strAppr, "Process", objStr.FNReadResource(strAppr, strlang, "MSG"), "")
                    End If

                    StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg)

                    Return StrRet

                ElseIf strOPRTN = "R" Then
                    Dim strTmpRejXml As String
                    strTmpRejXml = objTDll.FnDSToXML(dsRtn)

                    strLclRet = objDAL.FnRejectARCReg(strUnqID, strScrMnVal, strTmpRejXml)
                    If strLclRet(0) = "-1" Then

                        StrRet(0) = "0"
                        strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "E001", "Error", objTDll.FNReadResource("E001", strlang, "MSG"), "")
                        objtxn.FuncRollbackTransaction(strUnqID)

                    Else
                        strLclRet = objuna.FnDelUnAuthRecs(strUnqID, StrMnuId, strScrMnVal, strlang)

                        StrRet(0) = "-1"
                        strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P004", "Process", objTDll.FNReadResource("P004", strlang, "MSG"), "")
                        objtxn.FuncCommitTransaction(strUnqID)

                    End If
                    StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg)

                    Return StrRet

                Else

                    ' Reached by any unlisted tag and by the NC/GC path after its insert. Element
                    ' 1 of strLclRet is replaced by the reply XML and strLclRet is returned, so
                    ' element 0 is whatever the last DAL or queue call put there.
                    strLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg)
                    Return strLclRet
                End If
            Catch ex As Exception
                ' Marks failure so that the Finally block rolls back before the exception reaches
                ' the caller.
                StrCommitFld = "0"
                Throw
            Finally
                ' StrCommitFld is set to "-1" at the start and changed only by an exception, so
                ' this branch is taken unless an exception was thrown. It runs after any commit or
                ' rollback done in the branches above.
                If StrCommitFld = "-1" Then
                    objtxn.FuncCommitTransaction(strUnqID)
                Else
                    objtxn.FuncRollbackTransaction(strUnqID)
                End If

                ' Closing by key runs on every path, including after an exception.
                objtxn.FuncCloseConnection(strUnqID)
            End Try
        End Function
        ''' <summary>
        ''' Reads the business date, branch, product and account from the CUS_tCusMst and
        ''' CUS_tShrAcctMst tables of ds. When the incoming result has element 0 "0", its text is
        ''' copied into strerrmsg.
        ''' </summary>
        Public Function FnChkChildApproval(ByVal strUnqID As String, ByVal ds As DataSet, ByRef strLclRet() As String) As String()
            Dim dsChld As New DataSet
            Dim CntRow As Integer
            Dim StrActID As String
            Dim StrApp(2) As String
            Dim strCurrDt As String
            Dim strLclMsgParam As String
            Try
                strCurrDt = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evBusnsDt")
                ' Throws unless ds has both tables with at least one row each, since row 0 is
                ' indexed directly.
                StrBrId = ds.Tables("CUS_tCusMst").Rows(0)("BrID")
                strPrdId = ds.Tables("CUS_tShrAcctMst").Rows(0)("PrdID")
                StrActID = ds.Tables("CUS_tShrAcctMst").Rows(0)("AcctID")

                If strLclRet(0) = "0" Then
                    strerrmsg = strLclRet(1)
                End If

                dsChld = New DataSet
                If StrApp(0) = "0" Then
                    dsChld = objTDll.FnXMLToDS(StrApp(1), "")
                    '-----Assigning errror code in string and making raise error ----
                    For CntRow = 0 To dsChld.Tables(0).Rows.Count - 1
                        strLclRet(0) = StrApp(0)
                        strerrmsg1 = objTDll.FNReadResource(dsChld.Tables(0).Rows(CntRow).Item("ERRORNO"), strlang, "MSG")
                        strLclMsgParam = WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage.FnAssgnMsgParam(dsChld.Tables(0).Rows(CntRow).Item("VALUE"), strerrmsg1)
                        strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, dsChld.Tables(0).Rows(CntRow).Item("ERRORNO"), "ERROR", strLclMsgParam, "")
                        strLclRet(1) = strerrmsg
                    Next
                End If

            Catch ex As Exception
                Throw
            End Try
        End Function
        ''' <summary>
        ''' Loads data for the screen according to the operation tag. M fetches a record for editing
        ''' after a modify check, N assigns a new SI_No, U restores a queued copy by its key, and V
        ''' fetches a record for viewing. Element 1 of the result is the reply XML from dsRtn and
        ''' strerrmsg, and the connection opened under strUnqID is closed in Finally.
        ''' </summary>
        Public Function FnFetchFrmDB(ByVal strXml As String, ByVal AllowOverride As Boolean) As String()
            Dim Ret() As String
            Dim strPK As String
            Dim strPK1 As String


            Try
                ReDim Ret(2)

                ' Sets strUnqID (spaces removed), strconn and strOPRTN used below.
                FnAssgnEvToStr(strXml, ColnEntVar, ds)
                objXMLMsg.FuncGetXMLString(strXml, ColnEntVar, dsRtn, strerrmsg, _ScrXmlSchema)
                strScrMnVal = dsRtn.Tables(0).Rows(0)("SI_No")
                ' The request must carry a CRT_tARCPerReg table with a row; its SI_No is the key
                ' for the modify and view lookups.
                strPK = dsRtn.Tables("CRT_tARCPerReg").Rows(0)("SI_No")
                strTblName = dsRtn.Tables(0).TableName
                StrDispFld = dsRtn.Tables("CRT_tARCPerReg").Rows(0)("SI_No")
                ' Opens the connection under the key set by FnAssgnEvToStr. It is closed in
                ' Finally whichever tag runs.
                tranmode1 = objtxn.FuncCreateConnection(strUnqID, strconn)

                If strOPRTN = "M" Then

                    objBL.ScrXmlSchema = _ScrXmlSchema
                    ' The modify check must return "-1" for the record to be loaded. Any other
                    ' value ends with message V194 and element 0 "0".
                    strPK1 = objDAL.FnWhterFrModifyARCReg(strUnqID, strPK)

                    If strPK1 = "-1" Then
                        ' On "-1" the DAL returns XML whose table named table holds the stored
                        ' row. Its thirteen fields are copied into row 0 of CRT_tARCPerReg, so the
                        ' screen shows the stored values.
                        strLclRet = objDAL.FuncCRT_sModViewARCPerReg(strUnqID, strPK, strXml)

                        If strLclRet(0) = "-1" Then

                            Dim dsrnodchkadd As New DataSet


                            dsAdd = New DataSet
                            dsAdd = objTDll.FnXMLToDS(strLclRet(1), "")
                            Dim dt As DataRow
                            dt = dsRtn.Tables("TBLCONTROL").Rows(0)
                            dsRtn.Tables("CRT_tARCPerReg").Rows(0)("SI_No") = dsAdd.Tables("table").Rows(0)("SI_No")
                            dsRtn.Tables("CRT_tARCPerReg").Rows(0)("LANo") = dsAdd.Tables("table").Rows(0)("LANo")
                            dsRtn.Tables("CRT_tARCPerReg").Rows(0)("Branch_Id") = dsAdd.Tables("table").Rows(0)("Branch_Id")
                            dsRtn.Tables("CRT_tARCPerReg").Rows(0)("Nam_Of_Product") = dsAdd.Tables("table").Rows(0)("Nam_Of_Product")
                            dsRtn.Tables("CRT_tARCPerReg").Rows(0)("AccNo") = dsAdd.Tables("table").Rows(0)("AccNo")
                            dsRtn.Tables("CRT_tARCPerReg").Rows(0)("Nam_Of_Borrower") = dsAdd.Tables("table").Rows(0)("Nam_Of_Borrower")
                            dsRtn.Tables("CRT_tARCPerReg").Rows(0)("Amt_Sanctioned") = dsAdd.Tables("table").Rows(0)("Amt_Sanctioned")
                            dsRtn.Tables("CRT_tARCPerReg").Rows(0)("Amt_Outstanding") = dsAdd.Tables("table").Rows(0)("Amt_Outstanding")
                            dsRtn.Tables("CRT_tARCPerReg").Rows(0)("As_On_Date") = dsAdd.Tables("table").Rows(0)("As_On_Date")
                            dsRtn.Tables("CRT_tARCPerReg").Rows(0)("Tot_OverDues") = dsAdd.Tables("table").Rows(0)("Tot_OverDues")
                            dsRtn.Tables("CRT_tARCPerReg").Rows(0)("Pri_Int_Penalty") = dsAdd.Tables("table").Rows(0)("Pri_Int_Penalty")
                            dsRtn.Tables("CRT_tARCPerReg").Rows(0)("Others") = dsAdd.Tables("table").Rows(0)("Others")
                            dsRtn.Tables("CRT_tARCPerReg").Rows(0)("Per_Given_On") = dsAdd.Tables("table").Rows(0)("Per_Given_On")


                            Ret(0) = "-1"
                            dt = Nothing
                        End If


                        ' This branch returns strLclRet, not Ret. A DAL result of "0" becomes
                        ' element 0 "1" with message V017, and any other result becomes "-1".
                        If strLclRet(0) = "0" Then


                            strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "V017", "VALIDATION", objTDll.FNReadResource("V017", strlang, "MSG"), "")
                            strLclRet(0) = "1"
                            strLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg)

                            Return strLclRet

                        Else

                            strLclRet(0) = "-1"
                            strLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg)

                            Return strLclRet
                        End If
                    Else


                        strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "V194", "VALIDATION", objTTDepr.FNReadResource("V194", strlang, "MSG"), "")
                        Ret(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg)
                        Ret(0) = "0"
                        Return Ret

                    End If
                ElseIf strOPRTN = "N" Then
                    objBL.ScrXmlSchema = _ScrXmlSchema

                    ' New record: SI_No is filled with the next value of the SINOARC sequence,
                    ' read for the branch held in StrBrId, and element 0 is "-1".
                    dsRtn.Tables("CRT_tARCPerReg").Rows(0)("SI_No") = FnGetAutoNum(strUnqID, "SINOARC")

                    Ret(0) = "-1"

                ElseIf strOPRTN = "U" Then
                    Dim strKeyFldValue_CUS_tShrAcctMst As String
                    Dim RetUnAuth() As String
                    ' Queued edit: HDU_PK_ID in TBLCONTROLDEF is the key of the queued entry to
                    ' restore.
                    strKeyFldValue_CUS_tShrAcctMst = dsRtn.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID")
                    RetUnAuth = objUnAuth.FnGETUnAuth(strUnqID, strKeyFldValue_CUS_tShrAcctMst)

                    If RetUnAuth(0) = "-1" Then

                        ' The queue returns XML whose first table's first cell holds the saved
                        ' screen XML, so it is parsed twice and the inner result replaces dsRtn
                        ' entirely. When the fetch does not return "-1", V017 is appended and
                        ' element 0 is "0".
                        dsRtn = objTTDepr.FnXMLToDS(RetUnAuth(1), "")
                        dsRtn = objTTDepr.FnXMLToDS(dsRtn.Tables(0).Rows(0)(0), "")
                        Ret(0) = "-1"
                    Else
                        strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "V017", "PROCESS", objTTDepr.FNReadResource("V017", strlang, "MSG"), "")
                        Ret(0) = "0"
                    End If

                ElseIf strOPRTN = "V" Then

                    Dim dsDelarndchk As New DataSet
                    Dim dsLON_tAppl As New DataSet
                    Dim dtFnOviewLnApp As New DataSet
                    Dim dsret As New DataSet
                    Dim dsLoanAppXml As New DataSet
                    Dim strGBRType As String

                    ' View: the ID check must return "-1" for the record to be read; otherwise
                    ' message P019 is appended and element 0 is "0".
                    strGBRType = objDAL.FnIDCheckARCReg(strUnqID, strPK)

                    ' A result of "0" also sets strLclRet(0) to "0"; the reply still takes the
                    ' P019 branch below.
                    If strGBRType = "0" Then
                        strLclRet(0) = "0"
                    End If

                    If strGBRType = "-1" Then
                        ' When the view returns "-1" and its XML has a Table with rows, the same
                        ' thirteen fields are copied from the first table into CRT_tARCPerReg and
                        ' element 0 is set to "-1".
                        Ret = objDAL.FuncCRT_sViewSARCPerReg(strUnqID, strPK, strXml)


                        If Ret(0) = "-1" Then
                            Dim ObjDSDefCrtd As New DataSet
                            Dim ObjDSVief As New DataSet

                            dsret = objTDll.FnXMLToDS(Ret(1), "")
                            Dim dstest As New DataSet
                            dstest = objTDll.FnXMLToDS(Ret(1), "")
                            ' Without a Table, or with an empty one, nothing is copied and Ret(0)
                            ' keeps the DAL's "-1".
                            If dstest.Tables.Contains("Table") Then
                                If dstest.Tables("Table").Rows.Count > 0 Then
                                    dsRtn.Tables("CRT_tARCPerReg").Rows(0)("SI_No") = dstest.Tables(0).Rows(0)("SI_No")
                                    dsRtn.Tables("CRT_tARCPerReg").Rows(0)("LANo") = dstest.Tables(0).Rows(0)("LANo")
                                    dsRtn.Tables("CRT_tARCPerReg").Rows(0)("Branch_Id") = dstest.Tables(0).Rows(0)("Branch_Id")
                                    dsRtn.Tables("CRT_tARCPerReg").Rows(0)("Nam_Of_Product") = dstest.Tables(0).Rows(0)("Nam_Of_Product")
                                    dsRtn.Tables("CRT_tARCPerReg").Rows(0)("AccNo") = dstest.Tables(0).Rows(0)("AccNo")
                                    dsRtn.Tables("CRT_tARCPerReg").Rows(0)("Nam_Of_Borrower") = dstest.Tables(0).Rows(0)("Nam_Of_Borrower")
                                    dsRtn.Tables("CRT_tARCPerReg").Rows(0)("Amt_Sanctioned") = dstest.Tables(0).Rows(0)("Amt_Sanctioned")
                                    dsRtn.Tables("CRT_tARCPerReg").Rows(0)("Amt_Outstanding") = dstest.Tables(0).Rows(0)("Amt_Outstanding")
                                    dsRtn.Tables("CRT_tARCPerReg").Rows(0)("As_On_Date") = dstest.Tables(0).Rows(0)("As_On_Date")
                                    dsRtn.Tables("CRT_tARCPerReg").Rows(0)("Tot_OverDues") = dstest.Tables(0).Rows(0)("Tot_OverDues")
                                    dsRtn.Tables("CRT_tARCPerReg").Rows(0)("Pri_Int_Penalty") = dstest.Tables(0).Rows(0)("Pri_Int_Penalty")
                                    dsRtn.Tables("CRT_tARCPerReg").Rows(0)("Others") = dstest.Tables(0).Rows(0)("Others")
                                    dsRtn.Tables("CRT_tARCPerReg").Rows(0)("Per_Given_On") = dstest.Tables(0).Rows(0)("Per_Given_On")


                                    If StrRetLcl(0) = "-1" Then

                                        dsRtn = objTDll.FnXMLToDS(StrRetLcl(1), "")
                                    End If
                                    Ret(0) = "-1"
                                End If
                            End If
                        End If
                    Else
                        Ret(0) = "0"

                        strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P019", "PROCESS", objTDll.FNReadResource("P019", strlang, "MSG"), "")

                    End If


                End If

                ' Every tag, including unlisted ones, gets the reply XML in element 1. For an
                ' unlisted tag, element 0 is left as Nothing from the ReDim.
                Ret(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg)
                Return Ret
            Catch ex As Exception
                Throw
            Finally
                objtxn.FuncCloseConnection(strUnqID)
            End Try
        End Function
        ''' <summary>
        ''' Deletes the register entry for SI_No and, when the DAL does not return "-1", its queue
        ''' entries under this menu. Element 0 is "-1" when it is deleted and "0" when not.
        ''' </summary>
        Public Function FnDeleteFrmDB(ByVal strXml As String, Optional ByVal AllowOverride As Boolean = False) As String()
            Dim Ret() As String
            Dim strLogDt As String
            Dim strPK As String
            Dim strtblsCrt As String
            Dim strCrtdTbl As String
            Try
                ReDim Ret(2)
                ' Parses the request into dsRtn and ColnEntVar directly, without FnAssgnEvToStr,
                ' so every field this method needs is read below.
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
                ' Key built without removing spaces, as in FnSetToDB. It names the connection
                ' opened next and the commit or rollback below.
                strUnqID = strUsrID & StrMnuId & strLogDtTime
                strconn = objBConfg.GetCnStr
                objtxn.FuncCreateConnection(strUnqID, strconn)

                strtblsCrt = "INT_tAcctMst"
                ' SI_No in the first row of the first table identifies the record both for the DAL
                ' delete and for clearing the queue.
                strPK = dsRtn.Tables(0).Rows(0)("SI_No")
                strSlNo = dsRtn.Tables(0).Rows(0)("SI_No")
                strLclRet = objDAL.FnDeleteARCReg(strUnqID, strSlNo, strCrtdTbl)

                If strLclRet(0) = "-1" Then
                    Ret(0) = "0"

                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "E001", "Error", objTDll.FNReadResource("E001", strlang, "MSG"), "")

                    objtxn.FuncRollbackTransaction(strUnqID)

                Else

                    ' Queue entries for this SI_No under StrMnuId are removed before the commit on
                    ' the same key.
                    strLclRet = objuna.FnDelUnAuthRecs(strUnqID, StrMnuId, strPK, strlang)

                    Ret(0) = "-1"
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P002", "Process", objTDll.FNReadResource("P002", strlang, "MSG"), "")

                    objtxn.FuncCommitTransaction(strUnqID)

                End If

                '--- Generation of XMl String for return 
                Ret(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg)
                Return Ret
            Catch ex As Exception
                Throw
            Finally
                objtxn.FuncCloseConnection(strUnqID)
            End Try
        End Function
        Private Function FnAssignDescrFlds(ByVal ds As DataSet)
            Dim DsCity As New DataSet
            Dim Ret() As String
            Try
                If Ret(0) = "-1" Then
                    DsCity = objTheDll.FnXMLToDS(Ret(1), "")
                    If Not ds.Tables("FAM_tMasterCreation").Columns.Contains("DBrID") Then
                        ds.Tables("FAM_tMasterCreation").Columns.Add("DBrID")
                        ds.Tables("FAM_tMasterCreation").Columns.Add("DSellerCode")
                    End If

                    ds.Tables("LON_tInstEnt").Rows(0).Item("DBrID") = DsCity.Tables(0).Rows(0).Item("BrName")
                    ds.Tables("LON_tInstEnt").Rows(0).Item("DSellerCode") = DsCity.Tables(0).Rows(0).Item("SellerCode")
                End If

            Catch ex As Exception
                Throw
            End Try
        End Function
        Public Function FnRtnListItem(ByVal strPurpose As String, _
                                                 ByVal strxml As String) As String
            Dim Retds As String
            Dim ColnListItem As New Collection
            Dim ValueParam As New Collection

            Try
                FnAssgnEvToStr(strxml, ColnEntVar, ds)
                ' Key and connection string come from FnAssgnEvToStr just above.
                objtxn.FuncCreateConnection(strUnqID, strconn)

                If strPurpose = "LCharge" Then
                    ' The product ID falls back to "Manual" when the table has no row or PrdID is
                    ' null. If ds has no PrdID column, strPrdId keeps whatever an earlier call
                    ' left in the field.
                    If ds.Tables("CUS_tShrAcctMst").Columns.Contains("PrdID") Then
                        If ds.Tables("CUS_tShrAcctMst").Rows.Count > 0 Then
                            If IsDBNull(ds.Tables("CUS_tShrAcctMst").Rows(0)("PrdID")) Then
                                strPrdId = "Manual"
                            Else
                                strPrdId = ds.Tables("CUS_tShrAcctMst").Rows(0)("PrdID")
                            End If
                        Else
                            strPrdId = "Manual"
                        End If
                    End If

                    ColnListItem.Add("@P_PrdID")

                    ValueParam.Add(strPrdId)
                End If

                ' FuncInitComp runs before every lookup.
                ObjWELNONO.FuncInitComp()

                DsObj = ObjWELNONO.FnRtnListItem(strUnqID, strPurpose, ValueParam, ColnListItem)

                Retds = objTDll.FnDSToXML(DsObj)

                Return Retds

            Catch ex As Exception
                Throw
            Finally
                objtxn.FuncCloseConnection(strUnqID)
            End Try

        End Function
        ''' <summary>
        ''' Handles a field event from the screen: ctrlname selects which control changed, and the
        ''' handler rewrites TBLCONTROL fields and rebuilds TBLOMTASK in dsRtn. The reply is
        ''' strLclRet, with element 1 the reply XML and element 0 "-1" unless a V002 validation
        ''' message was added.
        ''' </summary>
        Public Function FnCallFrmUIEvent(ByVal xmlstr As String, ByVal ctrlname As String, ByVal Eventname As String, Optional ByVal AllowOverride As Boolean = False)

            Dim ds1 As DataSet
            Dim dRet As DataSet
            Dim RetStrArr(2) As String
            Dim strLclMsgParam As String
            Dim drChrg As DataRow
            Try
                ds1 = New DataSet
                ' strLclRet(0) starts as "-1" for this event; only the V002 branches below set it
                ' to "0".
                strLclRet(0) = "-1"
                FnAssgnEvToStr(xmlstr, ColnEntVar, ds)
                objXMLMsg.FuncGetXMLString(xmlstr, ColnEntVar, dsRtn, strerrmsg, _ScrXmlSchema)
                ' Needs rows in CUS_tCusMst and CUS_tShrAcctMst, read before any branch is chosen.
                StrBrId = dsRtn.Tables("CUS_tCusMst").Rows(0)("BrID")
                strPrdId = dsRtn.Tables("CUS_tShrAcctMst").Rows(0)("PrdID")

                Dim strConstCode As Object

                strConstCode = dsRtn.Tables("CUS_tCusMst").Rows(0)("ConstCode")

                tranmode1 = objtxn.FuncCreateConnection(strUnqID, strconn)

                'EVENT OF CONSTCODE    
                Dim strConst As String
                ' ConstCode event: ConstType equal to "Individual" maps to "I", and anything else
                ' maps to "O". The type is also stored in TBLCONTROL.ConstypeHdn, where the
                ' TXTPrdID event reads it back.
                If strConstCode <> "" And ctrlname = "TXTConstCode" Then

                    If strLclRet(0) = "-1" Then
                        ds1 = objTDll.FnXMLToDS(strLclRet(1), "")
                        If ds1.Tables(0).Rows(0)("ConstType") = "Individual" Then
                            strConst = "I"

                        Else
                            strConst = "O"
                        End If

                        dsRtn.Tables("TBLCONTROL").Rows(0)("ConstypeHdn") = ds1.Tables(0).Rows(0)("ConstType")


                        ' FntaskMember must run before Fntask because it removes and recreates
                        ' TBLOMTASK, which would drop rows Fntask had added. Fntask then appends
                        ' its rows after the member rows.
                        If dsRtn.Tables("CUS_tCusMst").Rows(0)("CustomerType") = "Member" Then
                            FntaskMember(dsRtn, "Mem", "")
                        ElseIf dsRtn.Tables("CUS_tCusMst").Rows(0)("CustomerType") = "Non Member" Then
                            FntaskMember(dsRtn, "NonMem", "")
                        End If

                        Fntask(dsRtn, "", strConst)

                    Else
                        ' Missing value: the caption of CUS_tCusMst.ConstCode is read from
                        ' _ScrXmlCaption and put into resource V002, and element 0 becomes "0".
                        StrtblNm = "CUS_tCusMst"
                        StrFldNm = "ConstCode"
                        StrMsgParam = WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage.FnReadCaption(_ScrXmlCaption, StrtblNm, StrFldNm)
                        strerrmsg1 = objTDll.FNReadResource("V002", strlang, "MSG")
                        strLclMsgParam = WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage.FnAssgnMsgParam(StrMsgParam, strerrmsg1)
                        strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "V002", "VALIDATION", strLclMsgParam, "")
                        strLclRet(1) = strerrmsg
                        strLclRet(0) = "0"
                    End If
                End If

                ' CustomerType event: member visibility is set first, then the individual layout
                ' "I" regardless of ConstType. If CustomerType is neither value, TBLOMTASK is not
                ' rebuilt and Fntask appends to the task rows dsRtn already holds.
                If ctrlname = "CBOCustomerType" Then
                    If dsRtn.Tables("CUS_tCusMst").Rows(0)("CustomerType") = "Member" Then
                        FntaskMember(dsRtn, "Mem", "")

                    ElseIf dsRtn.Tables("CUS_tCusMst").Rows(0)("CustomerType") = "Non Member" Then
                        FntaskMember(dsRtn, "NonMem", "")
                    End If

                    Fntask(dsRtn, "", "I")
                End If


                ' TXTPrdID event: copies any charge IDs into CUS_tAcctCharges and keeps element 0
                ' "-1". The else branch builds the same V002 message for CUS_tShrAcctMst.PrdID.
                If strPrdId <> "" And ctrlname = "TXTPrdID" Then


                    If strLclRet(0) = "-1" Then
                        dRet = New DataSet
                        If dRet.Tables.Count > 0 Then
                            dsRtn.Tables("CUS_tShrAcctMst").Rows(0)("WhetherRepatriate") = dRet.Tables(0).Rows(0)("HasRepatriate")
                            dsRtn.Tables("TBLCONTROL").Rows(0)("ShrType") = dRet.Tables(0).Rows(0)("PrdShrtDesc")

                            If dsRtn.Tables("TBLCONTROL").Rows(0)("ConstypeHdn") = "Individual" Then
                                strConst = "I"

                            Else
                                strConst = "O"
                            End If
                            If dsRtn.Tables("CUS_tCusMst").Rows(0)("CustomerType") = "Member" Then
                                FntaskMember(dsRtn, "Mem", "")

                            ElseIf dsRtn.Tables("CUS_tCusMst").Rows(0)("CustomerType") = "Non Member" Then
                                FntaskMember(dsRtn, "NonMem", "")
                            End If

                            Fntask(dsRtn, "", strConst)

                        End If

                        ' Joins the ChargeID of every row with "|" and appends the result to
                        ' ChargeId of the first CUS_tAcctCharges row. Example: rows C1, C2, C3 add
                        ' "C1|", then "C2|", then "C3" for the last row, giving "C1|C2|C3" after
                        ' any existing text.
                        If CDbl(strChargeID(0)) = -1 Then
                            dsChrgTmp = objTDll.FnXMLToDS(strChargeID(1), "")
                            For inti = 0 To dsChrgTmp.Tables(0).Rows.Count - 1
                                If dsChrgTmp.Tables(0).Rows.Count - 1 = inti Or dsChrgTmp.Tables(0).Rows.Count = 1 Then
                                    drChrg = dsRtn.Tables("CUS_tAcctCharges").Rows(0)
                                    drChrg("ChargeId") += dsChrgTmp.Tables(0).Rows(inti)("ChargeID")
                                Else
                                    drChrg = dsRtn.Tables("CUS_tAcctCharges").Rows(0)
                                    drChrg("ChargeId") += dsChrgTmp.Tables(0).Rows(inti)("ChargeID") + "|"
                                End If

                            Next
                        End If
                        strLclRet(0) = "-1"
                    Else

                        StrtblNm = "CUS_tShrAcctMst"
                        StrFldNm = "PrdID"
                        StrMsgParam = WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage.FnReadCaption(_ScrXmlCaption, StrtblNm, StrFldNm)
                        strerrmsg1 = objTDll.FNReadResource("V002", strlang, "MSG")
                        strLclMsgParam = WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage.FnAssgnMsgParam(StrMsgParam, strerrmsg1)
                        strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "V002", "VALIDATION", strLclMsgParam, "")
                        strLclRet(1) = strerrmsg
                        strLclRet(0) = "0"

                    End If
                End If

                strLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg)

                Return strLclRet
            Catch ex As Exception
                Throw
            Finally
                objtxn.FuncCloseConnection(strUnqID)
            End Try
        End Function
        ''' <summary>
        ''' Appends one TBLOMTASK row for each of seventeen controls to set how they appear: for
        ''' constitution "I" they are shown, otherwise hidden with their rows hidden. strmode U or H
        ''' means read-only, and AM adds rows making TXTConstCode and TXTPrdID read-only. Each row
        ''' goes through FnTaskGroup with flags in the order enable, visible, read-only, row-hide,
        ''' clear. Callers use the DataSet they passed in, not the return value.
        ''' </summary>
        Public Function Fntask(ByVal ds As DataSet, Optional ByVal strmode As String = "", Optional ByVal strCons As String = "I") As DataSet
            'Purpose  :Function for handleling the Tasks
            Dim BoolVal As Boolean

            Try

                BoolVal = False

                ' U and H are folded into ReadOnly so the test below has two cases. Any other
                ' value, including "" and "AM", counts as editable.
                If strmode = "U" Then
                    strmode = "ReadOnly"
                End If


                If strmode = "H" Then
                    strmode = "ReadOnly"
                End If

                If strmode = "AM" Then

                    ' AM rows: enabled, visible and read-only.
                    Call FnTaskGroup(ds, "TXTConstCode", "y"c, "y"c, "y"c, "n"c, "n"c, Nothing, True)
                    Call FnTaskGroup(ds, "TXTPrdID", "y"c, "y"c, "y"c, "n"c, "n"c, Nothing, True)

                End If

                ''' --- Task generation consolidated together
                If strmode <> "ReadOnly" Then
                    ' Editable with constitution I: each control is enabled and visible, not
                    ' read-only. Any other constitution disables and hides each control and hides
                    ' its row.
                    If strCons = "I" Then
                        Call FnTaskGroup(ds, "CBOEducation", "y"c, "y"c, "n"c, "n"c, "n"c, Nothing, True)
                        Call FnTaskGroup(ds, "CBOOccupation", "y"c, "y"c, "n"c, "n"c, "n"c, Nothing, True)
                        Call FnTaskGroup(ds, "CBOProffession", "y"c, "y"c, "n"c, "n"c, "n"c, Nothing, True)
                        Call FnTaskGroup(ds, "CBOEmployedIn", "y"c, "y"c, "n"c, "n"c, "n"c, Nothing, True)
                        Call FnTaskGroup(ds, "CBOGrade", "y"c, "y"c, "n"c, "n"c, "n"c, Nothing, True)
                        Call FnTaskGroup(ds, "TXTEmployersName", "y"c, "y"c, "n"c, "n"c, "n"c, Nothing, True)
                        Call FnTaskGroup(ds, "CBOHeadofthefamily", "y"c, "y"c, "n"c, "n"c, "n"c, Nothing, True)
                        Call FnTaskGroup(ds, "CBOMaritalStatus", "y"c, "y"c, "n"c, "n"c, "n"c, Nothing, True)
                        Call FnTaskGroup(ds, "CBOSurType", "y"c, "y"c, "n"c, "n"c, "n"c, Nothing, True)
                        Call FnTaskGroup(ds, "TXTMemFatHusLName", "y"c, "y"c, "n"c, "n"c, "n"c, Nothing, True)
                        Call FnTaskGroup(ds, "CBOTitle", "y"c, "y"c, "n"c, "n"c, "n"c, Nothing, True)
                        Call FnTaskGroup(ds, "TXTInitial_CUS_tDependentDetl", "y"c, "y"c, "n"c, "n"c, "n"c, Nothing, True)
                        Call FnTaskGroup(ds, "TXTDepndLName", "y"c, "y"c, "n"c, "n"c, "n"c, Nothing, True)
                        Call FnTaskGroup(ds, "CBODepndReln", "y"c, "y"c, "n"c, "n"c, "n"c, Nothing, True)
                        Call FnTaskGroup(ds, "TTDDepndDOB_TEXT", "y"c, "y"c, "n"c, "n"c, "n"c, Nothing, True)
                        Call FnTaskGroup(ds, "DivGRDDetail", "y"c, "y"c, "n"c, "n"c, "n"c, Nothing, True)
                        Call FnTaskGroup(ds, "btnAddToGRDDetail", "y"c, "y"c, "n"c, "n"c, "n"c, Nothing, True)
                    Else
                        Call FnTaskGroup(ds, "CBOEducation", "n"c, "n"c, "n"c, "y"c, "n"c, Nothing, True)
                        Call FnTaskGroup(ds, "CBOOccupation", "n"c, "n"c, "n"c, "y"c, "n"c, Nothing, True)
                        Call FnTaskGroup(ds, "CBOProffession", "n"c, "n"c, "n"c, "y"c, "n"c, Nothing, True)
                        Call FnTaskGroup(ds, "CBOEmployedIn", "n"c, "n"c, "n"c, "y"c, "n"c, Nothing, True)
                        Call FnTaskGroup(ds, "CBOGrade", "n"c, "n"c, "n"c, "y"c, "n"c, Nothing, True)
                        Call FnTaskGroup(ds, "TXTEmployersName", "n"c, "n"c, "n"c, "y"c, "n"c, Nothing, True)
                        Call FnTaskGroup(ds, "CBOHeadofthefamily", "n"c, "n"c, "n"c, "y"c, "n"c, Nothing, True)
                        Call FnTaskGroup(ds, "CBOMaritalStatus", "n"c, "n"c, "n"c, "y"c, "n"c, Nothing, True)
                        Call FnTaskGroup(ds, "CBOSurType", "n"c, "n"c, "n"c, "y"c, "n"c, Nothing, True)
                        Call FnTaskGroup(ds, "TXTMemFatHusLName", "n"c, "n"c, "n"c, "y"c, "n"c, Nothing, True)
                        Call FnTaskGroup(ds, "CBOTitle", "n"c, "n"c, "n"c, "y"c, "n"c, Nothing, True)
                        Call FnTaskGroup(ds, "TXTInitial_CUS_tDependentDetl", "n"c, "n"c, "n"c, "y"c, "n"c, Nothing, True)
                        Call FnTaskGroup(ds, "TXTDepndLName", "n"c, "n"c, "n"c, "y"c, "n"c, Nothing, True)
                        Call FnTaskGroup(ds, "CBODepndReln", "n"c, "n"c, "n"c, "y"c, "n"c, Nothing, True)
                        Call FnTaskGroup(ds, "TTDDepndDOB_TEXT", "n"c, "n"c, "n"c, "y"c, "n"c, Nothing, True)
                        Call FnTaskGroup(ds, "DivGRDDetail", "n"c, "n"c, "n"c, "y"c, "n"c, Nothing, True)
                        Call FnTaskGroup(ds, "btnAddToGRDDetail", "n"c, "n"c, "n"c, "y"c, "n"c, Nothing, True)

                    End If

                Else

                    ' Read-only with constitution I: visible and read-only but disabled. Otherwise
                    ' the controls are also hidden with their rows hidden.
                    If strCons = "I" Then
                        Call FnTaskGroup(ds, "CBOEducation", "n"c, "y"c, "y"c, "n"c, "n"c, Nothing, True)
                        Call FnTaskGroup(ds, "CBOOccupation", "n"c, "y"c, "y"c, "n"c, "n"c, Nothing, True)
                        Call FnTaskGroup(ds, "CBOProffession", "n"c, "y"c, "y"c, "n"c, "n"c, Nothing, True)
                        Call FnTaskGroup(ds, "CBOEmployedIn", "n"c, "y"c, "y"c, "n"c, "n"c, Nothing, True)
                        Call FnTaskGroup(ds, "CBOGrade", "n"c, "y"c, "y"c, "n"c, "n"c, Nothing, True)
                        Call FnTaskGroup(ds, "TXTEmployersName", "n"c, "y"c, "y"c, "n"c, "n"c, Nothing, True)
                        Call FnTaskGroup(ds, "CBOHeadofthefamily", "n"c, "y"c, "y"c, "n"c, "n"c, Nothing, True)
                        Call FnTaskGroup(ds, "CBOMaritalStatus", "n"c, "y"c, "y"c, "n"c, "n"c, Nothing, True)
                        Call FnTaskGroup(ds, "CBOSurType", "n"c, "y"c, "y"c, "n"c, "n"c, Nothing, True)
                        Call FnTaskGroup(ds, "TXTMemFatHusLName", "n"c, "y"c, "y"c, "n"c, "n"c, Nothing, True)
                        Call FnTaskGroup(ds, "CBOTitle", "n"c, "y"c, "y"c, "n"c, "n"c, Nothing, True)
                        Call FnTaskGroup(ds, "TXTInitial_CUS_tDependentDetl", "n"c, "y"c, "y"c, "n"c, "n"c, Nothing, True)
                        Call FnTaskGroup(ds, "TXTDepndLName", "n"c, "y"c, "y"c, "n"c, "n"c, Nothing, True)
                        Call FnTaskGroup(ds, "CBODepndReln", "n"c, "y"c, "y"c, "n"c, "n"c, Nothing, True)
                        Call FnTaskGroup(ds, "TTDDepndDOB_TEXT", "n"c, "y"c, "y"c, "n"c, "n"c, Nothing, True)
                        Call FnTaskGroup(ds, "DivGRDDetail", "n"c, "y"c, "y"c, "n"c, "n"c, Nothing, True)
                        Call FnTaskGroup(ds, "btnAddToGRDDetail", "n"c, "y"c, "y"c, "n"c, "n"c, Nothing, True)
                    Else
                        Call FnTaskGroup(ds, "CBOEducation", "n"c, "n"c, "y"c, "y"c, "n"c, Nothing, True)
                        Call FnTaskGroup(ds, "CBOOccupation", "n"c, "n"c, "y"c, "y"c, "n"c, Nothing, True)
                        Call FnTaskGroup(ds, "CBOProffession", "n"c, "n"c, "y"c, "y"c, "n"c, Nothing, True)
                        Call FnTaskGroup(ds, "CBOEmployedIn", "n"c, "n"c, "y"c, "y"c, "n"c, Nothing, True)
                        Call FnTaskGroup(ds, "CBOGrade", "n"c, "n"c, "y"c, "y"c, "n"c, Nothing, True)
                        Call FnTaskGroup(ds, "TXTEmployersName", "n"c, "n"c, "y"c, "y"c, "n"c, Nothing, True)
                        Call FnTaskGroup(ds, "CBOHeadofthefamily", "n"c, "n"c, "y"c, "y"c, "n"c, Nothing, True)
                        Call FnTaskGroup(ds, "CBOMaritalStatus", "n"c, "n"c, "y"c, "y"c, "n"c, Nothing, True)
                        Call FnTaskGroup(ds, "CBOSurType", "n"c, "n"c, "y"c, "y"c, "n"c, Nothing, True)
                        Call FnTaskGroup(ds, "TXTMemFatHusLName", "n"c, "n"c, "y"c, "y"c, "n"c, Nothing, True)
                        Call FnTaskGroup(ds, "CBOTitle", "n"c, "n"c, "y"c, "y"c, "n"c, Nothing, True)
                        Call FnTaskGroup(ds, "TXTInitial_CUS_tDependentDetl", "n"c, "n"c, "y"c, "y"c, "n"c, Nothing, True)
                        Call FnTaskGroup(ds, "TXTDepndLName", "n"c, "n"c, "y"c, "y"c, "n"c, Nothing, True)
                        Call FnTaskGroup(ds, "CBODepndReln", "n"c, "n"c, "y"c, "y"c, "n"c, Nothing, True)
                        Call FnTaskGroup(ds, "TTDDepndDOB_TEXT", "n"c, "n"c, "y"c, "y"c, "n"c, Nothing, True)
                        Call FnTaskGroup(ds, "DivGRDDetail", "n"c, "n"c, "y"c, "y"c, "n"c, Nothing, True)
                        Call FnTaskGroup(ds, "btnAddToGRDDetail", "n"c, "n"c, "y"c, "y"c, "n"c, Nothing, True)
                    End If
                End If
            Catch ex As Exception
                Throw
            End Try
        End Function
        ''' <summary>
        ''' Rebuilds TBLOMTASK in ds and adds rows for the account and repatriation controls by
        ''' customer type: Mem shows them, NonMem hides them, and any other value adds no rows.
        ''' Fntask appends to the table built here.
        ''' </summary>
        Public Function FntaskMember(ByVal ds As DataSet, Optional ByVal strCusType As String = "", Optional ByVal strmode As String = "") As DataSet
            'Purpose  :Function for handleling the Tasks
            Dim dc As DataColumnCollection
            Dim dr As DataRow
            Dim BoolVal As Boolean
            Dim strWhetherProp As String

            Try

                BoolVal = False
                ' Remove by name throws ArgumentException when ds has no TBLOMTASK, so the
                ' caller's dataset must already contain that table.
                ds.Tables.Remove("TBLOMTASK")
                ds.Tables.Add("TBLOMTASK")
                ' This first row is added before any column exists. Every FnTaskGroup call here
                ' passes True for a new row, so this row keeps empty values and control rows start
                ' at index 1.
                dr = ds.Tables("TBLOMTASK").NewRow
                ds.Tables("TBLOMTASK").Rows.Add(dr)
                dc = ds.Tables("TBLOMTASK").Columns()
                With dc
                    ' The seven task columns are strings; FnTaskGroup writes single characters or
                    ' empty strings into them.
                    .Add("CTLID", Type.GetType("System.String"))
                    .Add("ENABLE", Type.GetType("System.String"))
                    .Add("VISIBLE", Type.GetType("System.String"))
                    .Add("READONLY", Type.GetType("System.String"))
                    .Add("ROWHIDE", Type.GetType("System.String"))
                    .Add("CLEARCTL", Type.GetType("System.String"))
                    .Add("FOCUSTOCTRL", Type.GetType("System.String"))
                End With
                strWhetherProp = ""
                If strCusType = "Mem" Then
                    strWhetherProp = "ShowMemDet"
                ElseIf strCusType = "NonMem" Then
                    strWhetherProp = "HideMemDet"
                Else
                    strWhetherProp = ""
                End If

                ' U and H mean read-only, as in Fntask.
                If strmode = "U" Then
                    strmode = "ReadOnly"
                End If


                If strmode = "H" Then
                    strmode = "ReadOnly"
                End If

                If strWhetherProp = "ShowMemDet" Then
                    If strmode = "ReadOnly" Then
                        Call FnTaskGroup(ds, "TXTAltID", "n"c, "y"c, "n"c, "n"c, "n"c, Nothing, True)
                        Call FnTaskGroup(ds, "TXTPrdID", "n"c, "y"c, "n"c, "n"c, "n"c, Nothing, True)
                        Call FnTaskGroup(ds, "LBLAcctID", "n"c, "y"c, "y"c, "n"c, "n"c, Nothing, True)
                        Call FnTaskGroup(ds, "CBOWhetherRepatriate", "n"c, "y"c, "y"c, "n"c, "n"c, Nothing, True)
                        Call FnTaskGroup(ds, "CBOAcctCyID", "n"c, "y"c, "n"c, "n"c, "n"c, Nothing, True)
                        Call FnTaskGroup(ds, "CKLChargeId", "n"c, "y"c, "n"c, "n"c, "n"c, Nothing, True)

                        ' Repatriation fields follow CUS_tShrAcctMst.WhetherRepatriate: the text
                        ' "Yes" shows them, and any other value hides the fields and their rows.
                        ' Throws if that table has no row.
                        If ds.Tables("CUS_tShrAcctMst").Rows(0)("WhetherRepatriate") = "Yes" Then
                            Call FnTaskGroup(ds, "TXTPlaceOfLanding", "n"c, "y"c, "n"c, "n"c, "n"c, Nothing, True)
                            Call FnTaskGroup(ds, "TTDDtOfLandingIndia_TEXT", "n"c, "y"c, "n"c, "n"c, "n"c, Nothing, True)
                            Call FnTaskGroup(ds, "TTDDtOfLeaving_TEXT", "n"c, "y"c, "n"c, "n"c, "n"c, Nothing, True)
                            Call FnTaskGroup(ds, "TXTRepatriateCountry", "n"c, "y"c, "n"c, "n"c, "n"c, Nothing, True)
                            Call FnTaskGroup(ds, "TXTConstituent", "n"c, "y"c, "n"c, "n"c, "n"c, Nothing, True)
                            Call FnTaskGroup(ds, "TTFTXTConstituent", "n"c, "y"c, "n"c, "n"c, "n"c, Nothing, True)
                        Else
                            Call FnTaskGroup(ds, "TXTRepatriateCountry", "n"c, "n"c, "n"c, "y"c, "n"c, Nothing, True)
                            Call FnTaskGroup(ds, "TTDDtOfLeaving_TEXT", "n"c, "n"c, "n"c, "y"c, "n"c, Nothing, True)
                            Call FnTaskGroup(ds, "TTDDtOfLandingIndia_TEXT", "n"c, "n"c, "n"c, "y"c, "n"c, Nothing, True)
                            Call FnTaskGroup(ds, "TXTPlaceOfLanding", "n"c, "n"c, "n"c, "y"c, "n"c, Nothing, True)
                            Call FnTaskGroup(ds, "TXTConstituent", "n"c, "n"c, "n"c, "y"c, "n"c, Nothing, True)
                            Call FnTaskGroup(ds, "TTFTXTConstituent", "n"c, "n"c, "n"c, "y"c, "n"c, Nothing, True)
                        End If
                    Else
                        Call FnTaskGroup(ds, "TXTAltID", "y"c, "y"c, "n"c, "n"c, "n"c, Nothing, True)
                        Call FnTaskGroup(ds, "TXTPrdID", "y"c, "y"c, "n"c, "n"c, "n"c, Nothing, True)
                        Call FnTaskGroup(ds, "LBLAcctID", "y"c, "y"c, "y"c, "n"c, "n"c, Nothing, True)
                        Call FnTaskGroup(ds, "CBOWhetherRepatriate", "y"c, "y"c, "y"c, "n"c, "n"c, Nothing, True)
                        Call FnTaskGroup(ds, "CBOAcctCyID", "y"c, "y"c, "n"c, "n"c, "n"c, Nothing, True)
                        Call FnTaskGroup(ds, "CKLChargeId", "y"c, "y"c, "n"c, "n"c, "n"c, Nothing, True)
                        If ds.Tables("CUS_tShrAcctMst").Rows(0)("WhetherRepatriate") = "Yes" Then
                            Call FnTaskGroup(ds, "TXTPlaceOfLanding", "y"c, "y"c, "n"c, "n"c, "n"c, Nothing, True)
                            Call FnTaskGroup(ds, "TTDDtOfLandingIndia_TEXT", "y"c, "y"c, "n"c, "n"c, "n"c, Nothing, True)
                            Call FnTaskGroup(ds, "TTDDtOfLeaving_TEXT", "y"c, "y"c, "n"c, "n"c, "n"c, Nothing, True)
                            Call FnTaskGroup(ds, "TXTRepatriateCountry", "y"c, "y"c, "n"c, "n"c, "n"c, Nothing, True)
                            Call FnTaskGroup(ds, "TXTConstituent", "y"c, "y"c, "n"c, "n"c, "n"c, Nothing, True)
                            Call FnTaskGroup(ds, "TTFTXTConstituent", "y"c, "y"c, "n"c, "n"c, "n"c, Nothing, True)
                        Else
                            ' In editable mode the hidden repatriation fields stay enabled, but
                            ' they are not visible and their rows are hidden.
                            Call FnTaskGroup(ds, "TXTRepatriateCountry", "y"c, "n"c, "n"c, "y"c, "n"c, Nothing, True)
                            Call FnTaskGroup(ds, "TTDDtOfLeaving_TEXT", "y"c, "n"c, "n"c, "y"c, "n"c, Nothing, True)
                            Call FnTaskGroup(ds, "TTDDtOfLandingIndia_TEXT", "y"c, "n"c, "n"c, "y"c, "n"c, Nothing, True)
                            Call FnTaskGroup(ds, "TXTPlaceOfLanding", "y"c, "n"c, "n"c, "y"c, "n"c, Nothing, True)
                            Call FnTaskGroup(ds, "TXTConstituent", "y"c, "n"c, "n"c, "y"c, "n"c, Nothing, True)
                            Call FnTaskGroup(ds, "TTFTXTConstituent", "y"c, "n"c, "n"c, "y"c, "n"c, Nothing, True)
                        End If
                    End If
                ElseIf strWhetherProp = "HideMemDet" Then
                    ' NonMem: each listed control is enabled but not visible, with its row hidden.
                    ' LBLAcctID and CBOWhetherRepatriate are also read-only. This branch does not
                    ' look at strmode or WhetherRepatriate.
                    Call FnTaskGroup(ds, "TXTAltID", "y"c, "n"c, "n"c, "y"c, "n"c, Nothing, True)
                    Call FnTaskGroup(ds, "TXTPrdID", "y"c, "n"c, "n"c, "y"c, "n"c, Nothing, True)
                    Call FnTaskGroup(ds, "LBLAcctID", "y"c, "n"c, "y"c, "y"c, "n"c, Nothing, True)
                    Call FnTaskGroup(ds, "CBOWhetherRepatriate", "y"c, "n"c, "y"c, "y"c, "n"c, Nothing, True)
                    Call FnTaskGroup(ds, "TXTRepatriateCountry", "y"c, "n"c, "n"c, "y"c, "n"c, Nothing, True)
                    Call FnTaskGroup(ds, "TTDDtOfLeaving_TEXT", "y"c, "n"c, "n"c, "y"c, "n"c, Nothing, True)
                    Call FnTaskGroup(ds, "TTDDtOfLandingIndia_TEXT", "y"c, "n"c, "n"c, "y"c, "n"c, Nothing, True)
                    Call FnTaskGroup(ds, "TXTPlaceOfLanding", "y"c, "n"c, "n"c, "y"c, "n"c, Nothing, True)
                    Call FnTaskGroup(ds, "CBOAcctCyID", "y"c, "n"c, "n"c, "y"c, "n"c, Nothing, True)
                    Call FnTaskGroup(ds, "TXTConstituent", "y"c, "n"c, "n"c, "y"c, "n"c, Nothing, True)
                    Call FnTaskGroup(ds, "CKLChargeId", "y"c, "n"c, "n"c, "y"c, "n"c, Nothing, True)
                End If


            Catch ex As Exception
                Throw
            End Try
        End Function
        ''' <summary>
        ''' Schema string passed to each FuncGetXMLString call in this class and copied into
        ''' objBL.ScrXmlSchema.
        ''' </summary>
        Public Property ScrXmlSchema() As String
            Get
                Return _ScrXmlSchema
            End Get
            Set(ByVal Value As String)
                _ScrXmlSchema = Value
            End Set
        End Property
        ''' <summary>
        ''' Caption XML that FnReadCaption searches by table and field name when a V002 message
        ''' needs the field's caption.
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
        ''' Returns the next value of the sequence named by Purpose. An empty current value is
        ''' treated as a sequence not yet set up: it is initialised with fixed properties and then
        ''' read with the given prefix and suffix. An existing sequence is read with strlocation
        ''' instead, so prefix and suffix apply only on that first call.
        ''' </summary>
        Public Function FnSeqNoGen(ByVal strUnqID As String, _
                                   ByVal Purpose As String, _
                                   ByVal strlocation As String, _
                                   Optional ByVal strPrefx As String = "", Optional ByVal strSuffx As String = "") As String

            Dim Cseq As String
            Dim NewSeq As String

            Try

                With objseq
                    Cseq = .GetCurrentValue(strUnqID, Purpose, "")
                    If Cseq = "" Then
                        .InitializeSeqProperties(strUnqID, Purpose, 1, 1, "", "", 1, "", "", "", "", 0)
                        NewSeq = .GetNextValue(strUnqID, Purpose, strPrefx, strSuffx, "")
                        ' The result is the Value column of the first row of the returned XML; a
                        ' result with no row throws.
                        Return objTDll.FnXMLToDS(NewSeq, "").Tables(0).Rows(0)("Value")
                    Else
                        NewSeq = .GetNextValue(strUnqID, Purpose, strlocation)
                        Return objTDll.FnXMLToDS(NewSeq, "").Tables(0).Rows(0)("Value")

                    End If
                End With
            Catch ex As Exception
                Throw
            End Try
        End Function
        ''' <summary>
        ''' Writes one control's flags into TBLOMTASK, which must already exist with the seven task
        ''' columns.
        ''' </summary>
        Public Function FnTaskGroup(ByRef dsTask As DataSet, _
                                    ByVal CtlID As String, _
                                    Optional ByVal yRnEnable As Char = vbNullChar, _
                                    Optional ByVal yRnVisible As Char = vbNullChar, _
                                    Optional ByVal yRnReadOnly As Char = vbNullChar, _
                                    Optional ByVal yRnRowHide As Char = vbNullChar, _
                                    Optional ByVal yRnClearCtl As Char = vbNullChar, _
                                    Optional ByVal FocusToCtlID As String = Nothing, _
                                    Optional ByVal IsNewDataRow As Boolean = Nothing)


            Dim Indx As Integer
            Try

                '*** Where VBNull is given in any attribute passed, existing value wont be changed. If a value is passed in argument, old value if any will be overwritten.
                Indx = dsTask.Tables("TBLOMTASK").Rows.Count - 1
                ' Indx starts at the last row. With IsNewDataRow True it moves one past the end,
                ' and since Rows.Count is then <= Indx a new row is added. Example: 3 rows give
                ' Indx 2, then 3; a fourth row is added and written. With False the last row is
                ' overwritten, and an empty table gives Indx -1, which throws.
                If IsNewDataRow = True Then
                    Indx = Indx + 1
                    If dsTask.Tables("TBLOMTASK").Rows.Count <= Indx Then
                        Dim DRW As DataRow
                        DRW = dsTask.Tables("TBLOMTASK").NewRow
                        dsTask.Tables("TBLOMTASK").Rows.Add(DRW)
                    End If
                End If
                dsTask.Tables("TBLOMTASK").Rows(Indx).Item("CTLID") = CtlID
                ' A flag passed as vbNullChar, the default, writes an empty string into its
                ' column, so any earlier value in that row is replaced.
                If yRnEnable <> vbNullChar Then dsTask.Tables("TBLOMTASK").Rows(Indx).Item("ENABLE") = yRnEnable Else dsTask.Tables("TBLOMTASK").Rows(Indx).Item("ENABLE") = ""
                If yRnVisible <> vbNullChar Then dsTask.Tables("TBLOMTASK").Rows(Indx).Item("VISIBLE") = yRnVisible Else dsTask.Tables("TBLOMTASK").Rows(Indx).Item("VISIBLE") = ""
                If yRnReadOnly <> vbNullChar Then dsTask.Tables("TBLOMTASK").Rows(Indx).Item("READONLY") = yRnReadOnly Else dsTask.Tables("TBLOMTASK").Rows(Indx).Item("READONLY") = ""
                If yRnRowHide <> vbNullChar Then dsTask.Tables("TBLOMTASK").Rows(Indx).Item("ROWHIDE") = yRnRowHide Else dsTask.Tables("TBLOMTASK").Rows(Indx).Item("ROWHIDE") = ""
                If yRnClearCtl <> vbNullChar Then dsTask.Tables("TBLOMTASK").Rows(Indx).Item("CLEARCTL") = yRnClearCtl Else dsTask.Tables("TBLOMTASK").Rows(Indx).Item("CLEARCTL") = ""
                ' VB treats Nothing and "" as equal in this comparison, so an empty focus ID also
                ' writes "".
                If FocusToCtlID <> Nothing Then dsTask.Tables("TBLOMTASK").Rows(Indx).Item("FOCUSTOCTRL") = FocusToCtlID Else dsTask.Tables("TBLOMTASK").Rows(Indx).Item("FOCUSTOCTRL") = ""


            Catch ex As Exception
                Throw
            End Try
        End Function
        ''' <summary>
        ''' Reads the next value for strPurpose and branch strBrID, passes it to SetNextValue, and
        ''' returns the value SetNextValue reports when its Changed column is not "0"; otherwise it
        ''' returns the value first read. When the first result has no table or no row, the function
        ''' ends without returning a value.
        ''' </summary>
        Private Function FnSetAutoNum(ByVal strUnqID As String, ByVal strPurpose As String, ByVal strBrID As String)
            Dim dsTmp As New DataSet
            Dim RetDs As New DataSet
            Dim strNewSeq As String
            Try

                With objseq

                    dsTmp = objTDll.FnXMLToDS(.GetNextValue(strUnqID, strPurpose, strBrID), "")

                    If dsTmp.Tables.Count > 0 Then
                        If dsTmp.Tables(0).Rows.Count > 0 Then
                            strNewSeq = dsTmp.Tables(0).Rows(0)("Value")
                            RetDs = objTDll.FnXMLToDS(.SetNextValue(strUnqID, strNewSeq, strPurpose, "", strBrID), "")
                            If RetDs.Tables(0).Rows(0)("Changed") <> "0" Then
                                strNewSeq = RetDs.Tables(0).Rows(0)("Value")
                            End If
                            Return strNewSeq
                        End If
                    End If

                End With
            Catch ex As Exception
                Throw
            Finally
            End Try
        End Function
        ''' <summary>
        ''' Reads the next value of strPurpose for the branch in the StrBrId field, which FnSetToDB,
        ''' FnDeleteFrmDB, FnChkChildApproval and FnCallFrmUIEvent set. Unlike FnSetAutoNum it does
        ''' not call SetNextValue. A result table with no row ends without a value, and a result
        ''' with no table throws on Tables(0).
        ''' </summary>
        Private Function FnGetAutoNum(ByVal strUnqID As String, ByVal strPurpose As String)
            Dim dsTmp As New DataSet
            Dim RetDs As New DataSet
            Dim strNewSeq As String
            Try

                With objseq

                    dsTmp = objTDll.FnXMLToDS(.GetNextValue(strUnqID, strPurpose, StrBrId), "")

                    If dsTmp.Tables(0).Rows.Count > 0 Then
                        strNewSeq = dsTmp.Tables(0).Rows(0)("Value")
                        Return strNewSeq
                    End If
                End With
            Catch ex As Exception
                Throw
            Finally
            End Try
        End Function
        ''' <summary>
        ''' Stamps audit and approval columns onto the ITEMDET table of strAddsXml and returns it as
        ''' attribute-format XML. For NC, GC and A, a FnChkApprv result of "0" marks the record
        ''' approved by "Auto" at AccessdDt. Otherwise a new record is left pending with SENDTOEDIT
        ''' Y, and MC only records the modifier and time. CRTDBY and CRTDDT are written for every
        ''' tag.
        ''' </summary>
        Private Function FnAssignAddsToDS(ByVal Purp As String, ByVal KeyFldID As String, ByVal SubID As String, _
                                            ByVal strAddsXml As String, ByVal AccessdDt As String, ByVal AccessdBy As String, ByVal Oprtn As String) As String
            Dim DsData As New DataSet
            Try
                Dim dtClone As New DataTable
                Dim strTmpXml1 As String
                Dim Ret(2) As String

                ' strAddsXml must contain a table named ITEMDET, since every assignment below
                ' targets that table by name.
                DsData = objTDll.FnXMLToDS(strAddsXml, "")
                If Oprtn = "NC" Or Oprtn = "GC" Then    ' New
                    ' Uses the strUnqID and StrMnuId fields, not parameters, so an earlier call
                    ' must have set them.
                    Ret = objuna.FnChkApprv(strUnqID, StrMnuId)
                    If Ret(0) = "0" Then
                        Call FnAssignToDS(DsData, "LSTAPPRVDBY", "Auto", "ITEMDET")
                        Call FnAssignToDS(DsData, "LSTAPPRVDDT", AccessdDt, "ITEMDET")
                        Call FnAssignToDS(DsData, "APPROVE", "Y", "ITEMDET")
                        Call FnAssignToDS(DsData, "REJECT", "N", "ITEMDET")
                        Call FnAssignToDS(DsData, "SENDTOEDIT", "N", "ITEMDET")
                    Else
                        ' An empty value only creates the column if it is missing and leaves row
                        ' values unchanged, because FnAssignToDS skips writing "".
                        Call FnAssignToDS(DsData, "LSTAPPRVDBY", "", "ITEMDET")
                        Call FnAssignToDS(DsData, "LSTAPPRVDDT", "", "ITEMDET")
                        Call FnAssignToDS(DsData, "APPROVE", "N", "ITEMDET")
                        Call FnAssignToDS(DsData, "REJECT", "", "ITEMDET")
                        Call FnAssignToDS(DsData, "SENDTOEDIT", "Y", "ITEMDET")
                    End If
                    Call FnAssignToDS(DsData, "PURPOSE", Purp, "ITEMDET")
                    Call FnAssignToDS(DsData, "ID", KeyFldID, "ITEMDET")
                    Call FnAssignToDS(DsData, "SUBID", SubID, "ITEMDET")
                ElseIf Oprtn = "MC" Then                        ' Modify
                    Call FnAssignToDS(DsData, "LSTMODBY", AccessdBy, "ITEMDET")
                    Call FnAssignToDS(DsData, "LSTMODDT", AccessdDt, "ITEMDET")
                ElseIf Oprtn = "A" Then                         ' Approve
                    Ret = objuna.FnChkApprv(strUnqID, StrMnuId)
                    If Ret(0) = "0" Then
                        Call FnAssignToDS(DsData, "LSTAPPRVDBY", "Auto", "ITEMDET")
                        Call FnAssignToDS(DsData, "LSTAPPRVDDT", AccessdDt, "ITEMDET")
                        Call FnAssignToDS(DsData, "APPROVE", "Y", "ITEMDET")
                        Call FnAssignToDS(DsData, "REJECT", "N", "ITEMDET")
                        Call FnAssignToDS(DsData, "SENDTOEDIT", "N", "ITEMDET")
                    Else
                        ' Approve when FnChkApprv is not "0": the approval flags are set, but
                        ' LSTAPPRVDBY and LSTAPPRVDDT are not written.
                        Call FnAssignToDS(DsData, "APPROVE", "Y", "ITEMDET")
                        Call FnAssignToDS(DsData, "REJECT", "N", "ITEMDET")
                        Call FnAssignToDS(DsData, "SENDTOEDIT", "N", "ITEMDET")
                    End If
                    Call FnAssignToDS(DsData, "PURPOSE", Purp, "ITEMDET")
                    Call FnAssignToDS(DsData, "ID", KeyFldID, "ITEMDET")
                    Call FnAssignToDS(DsData, "SUBID", SubID, "ITEMDET")
                End If

                Call FnAssignToDS(DsData, "CRTDBY", AccessdBy, "ITEMDET")
                Call FnAssignToDS(DsData, "CRTDDT", AccessdDt, "ITEMDET")

                strTmpXml1 = objTDll.FnXMLInAttrFrmt(DsData)
                Return strTmpXml1
            Catch ex As Exception
                Throw
            End Try

        End Function
        ''' <summary>
        ''' Sets column ItmName of table TblNumber to ItmVal, creating the column as String if it is
        ''' missing.
        ''' </summary>
        Private Function FnAssignToDS(ByRef DSet As DataSet, ByVal ItmName As String, ByVal ItmVal As String, Optional ByVal TblNumber As String = "0")
            Dim Indx As Integer
            Try

                ' --- If Column does not exist - create new column with values in rows.
                If Not DSet.Tables(TblNumber).Columns.Contains(ItmName) Then
                    ' New column: every existing row gets ItmVal, unless ItmVal is empty, in which
                    ' case the new column stays empty.
                    DSet.Tables(TblNumber).Columns.Add(ItmName, Type.GetType("System.String"))
                    For Indx = 0 To DSet.Tables(TblNumber).Rows.Count - 1
                        If ItmVal <> "" Then DSet.Tables(TblNumber).Rows(Indx).Item(ItmName) = ItmVal.ToString
                    Next
                Else
                    ' --- If Column exists - values are modified/replaced based on Mode
                    If ItmVal <> "" Then
                        DSet.Tables(TblNumber).Rows(inti).Item(ItmName) = ItmVal.ToString
                    End If
                End If
            Catch ex As Exception
                Throw
            End Try
        End Function
        ''' <summary>
        ''' Adds a String column to the first table and sets it in row 0 only. Columns.Add throws
        ''' DuplicateNameException when the column already exists, and Rows(0) throws when the table
        ''' is empty, so this needs a table with a row and without that column.
        ''' </summary>
        Private Function FnAssignToDSAdd(ByRef DSet As DataSet, ByVal ItmName As String, ByVal ItmVal As String)
            '--- For adding columns to 1 row dataset 
            Try
                DSet.Tables(0).Columns.Add(ItmName, Type.GetType("System.String"))
                DSet.Tables(0).Rows(0).Item(ItmName) = ItmVal.ToString
            Catch ex As Exception
                Throw
            End Try
        End Function
        ''' <summary>
        ''' Like FnAssignToDS, but finds the column by scanning names and, when it exists, writes
        ''' every row rather than a single one. An empty value adds the column if missing but
        ''' changes no row.
        ''' </summary>
        Private Function FnAssignToDSApp(ByRef DSet As DataSet, ByVal strItmName As String, ByVal strItmVal As String, Optional ByVal StrTblNum As String = "0")
            '--- For assigning approval details to data set 
            Dim strIndx As Integer
            Dim blnExist As Boolean = False
            Try
                For strIndx = 0 To DSet.Tables(StrTblNum).Columns.Count - 1
                    If DSet.Tables(StrTblNum).Columns(strIndx).ColumnName = strItmName Then
                        blnExist = True
                        Exit For
                    End If
                Next
                If Not blnExist Then DSet.Tables(StrTblNum).Columns.Add(strItmName, Type.GetType("System.String"))
                For strIndx = 0 To DSet.Tables(StrTblNum).Rows.Count - 1
                    If strItmVal <> "" Then DSet.Tables(StrTblNum).Rows(strIndx).Item(strItmName) = strItmVal.ToString
                Next
            Catch ex As Exception
                Throw
            Finally
            End Try
        End Function
    End Class
End Namespace
