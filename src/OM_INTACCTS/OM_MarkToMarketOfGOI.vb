' Serves a screen that records mark-to-market entries. Each request arrives as XML and is parsed
' into the DataSet dsRtn and the environment collection ColnEntVar, then routed by the operation
' tag in evOprtnTag to data-layer calls. The reply is XML built from dsRtn plus the messages
' gathered in strerrmsg. FnSetToDB writes (create, modify, approve, reject), FnFetchFrmDB loads,
' FnDeleteFrmDB deletes, and FnCallFrmUIEvent reacts to control events by filling a TBLOMTASK
' table of control states through FntaskMember, Fntask and FnTaskGroup. State is shared through
' class fields: the environment values, the connection string and the key strUnqID are set from
' the request before objtxn opens a connection under that key, and the same key is passed to every
' later begin, commit, rollback and close. The write, fetch, delete and event methods reply with a
' string array whose element 0 is a status code and element 1 the reply XML, and every parse uses
' the schema set through ScrXmlSchema.
Imports System.xml
Imports WELNONOFRW.FRW.TTDraft.DAL_Draft
Imports System.Data.Common

Namespace OM_INTACCTS
Public Class OM_MarkToMarketOfGOI

    ''' <summary>
    ''' Supplies the connection string through GetCnStr inside FnAssgnEvToStr; FnSetToDB and
    ''' FnDeleteFrmDB read theirs from the second instance objBConfg instead.
    ''' </summary>
    Private objBbkConfig As New WELNONOFRW.FRW.CBS_Config.CBS_Config
    Private objBL As New WELNONO.BL_INTACCTS.ClsBL_MarkToMarketOfGOI
    Private objdraft As New WELNONOFRW.FRW.TTDraft.DAL_Draft
    ''' <summary>
    ''' Data-layer object for the mark-to-market entry: insert, modify, approve, reject, delete,
    ''' select and the where-checks all go through it, and each result is a string array whose
    ''' element 0 the callers compare with "-1".
    ''' </summary>
    Private objdal As New WELNONO.DAL_INTACCTS.clsDAL_MarkTOMarketOfGOI
    Private ObjWELNONO As New WELNONO.DAL_WELNONO.clsWELNONO
    ''' <summary>
    ''' Supplies FnDSToXML, FnXMLToDS and FNReadResource to most methods here; objTheDll and
    ''' objTTDepr are further instances used by FnAssignDescrFlds and by the U branch of
    ''' FnFetchFrmDB.
    ''' </summary>
    Private objTDll As New WELNONOFRW.FRW.TTDeveloper.StrManip
    Private objTheDll As New WELNONOFRW.FRW.TTDeveloper.StrManip
    ''' <summary>
    ''' Reads named entries from ColnEntVar with FnRtnEntColValue; objBSGen and objBSyGen are
    ''' further instances doing the same reads in FnSetToDB and FnDeleteFrmDB.
    ''' </summary>
    Private objWELNONOGEN As New WELNONO.WELNONOGEN.clsWELNONOGEN
    Private objXMLMsg As New WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage
    ''' <summary>
    ''' Holds connections and transactions under a string key; every create, begin, commit, rollback
    ''' and close call here passes strUnqID, so that field must not change between opening and
    ''' closing within one request.
    ''' </summary>
    Private objtxn As New TTDataAccess.FRW.TTDataAccess.DAComCon
    Private objsys As New WELNONO.DAL_WELNONO.clsWELNONO
    ''' <summary>
    ''' Approval queue; this instance serves the NC and GC path, objUnAuth serves MC and the U
    ''' fetch, objuna serves reject, delete and FnAssignAddsToDS, and the A branch of FnSetToDB
    ''' creates its own instance.
    ''' </summary>
    Private objUnAuthuth As New WELNONOFRW.FRW.TTUnAuthorized.TTUnAuthorized
    ''' <summary>
    ''' Sequence generator behind FnSeqNoGen, FnSetAutoNum and FnGetAutoNum; each call passes
    ''' strUnqID and a purpose string.
    ''' </summary>
    Private objseq As New WELNONOFRW.FRW.TTSeqCreator.DAComCon_SeqCreator
    Private objuna As New WELNONOFRW.FRW.TTUnAuthorized.TTUnAuthorized
    Private objBSGen As New WELNONO.WELNONOGEN.clsWELNONOGEN
    Private objadd As New DAL_Address
    Private objBSyGen As New WELNONO.WELNONOGEN.clsWELNONOGEN
    Private objBConfg As New WELNONOFRW.FRW.CBS_Config.CBS_Config

    ''' <summary>
    ''' Joined with StrMnuId, strUsrID and strLogDtTime form strUnqID in FnSetToDB and
    ''' FnDeleteFrmDB; strLogDtTime is only set in those two methods.
    ''' </summary>
    Private strUsrID As String
    Private strLogDtTime As String
    Private objUnAuth As New WELNONOFRW.FRW.TTUnAuthorized.TTUnAuthorized

    Dim objTTDepr As New WELNONOFRW.FRW.TTDeveloper.StrManip

    ''' <summary>
    ''' Environment collection filled by FuncGetXMLString from the request and read by
    ''' FnRtnEntColValue; FuncSetXMLString writes it back into each reply, so a change such as the
    ''' evTaskName set in FnFetchFrmDB reaches the client.
    ''' </summary>
    Private ColnEntVar() As Collection
    Private _ParentMnuId As String
    ''' <summary>
    ''' Schema passed to every FuncGetXMLString call and copied to objBL in FnFetchFrmDB; it holds
    ''' Nothing until the ScrXmlSchema property is set.
    ''' </summary>
    Private _ScrXmlSchema As String
    Private _ParentXML As String
    Private strScrChangXML As String
    Private _ScrXmlCaption As String
    Private _ParentScrId As String
    Private strCrtdBy As String
    Private StrMnuId As String
    Private strerrmsg1 As String
    Private SelectedItems As String
    Private StrChrgId As String
    Private strapprove As String
    Private strPKID As String
    Private StrBrId As String
    Private strchecksum As String
    Private StrCommitFld As String
    Private stradd As String
    Private strCrtdDtTime As String
    ''' <summary>
    ''' Accumulates messages through FuncAppendMessage and is written into each reply by
    ''' FuncSetXMLString; it is also handed to FuncGetXMLString at the start of a request, and
    ''' FnChkChildApproval seeds it from the caller's status text.
    ''' </summary>
    Private strerrmsg As String
    Private strlang As String
    Private strTblName As String
    Private strOPRTN As String
    ''' <summary>
    ''' Connection key built by joining user id, menu id and timestamp. FnAssgnEvToStr strips
    ''' spaces, FnSetToDB and FnDeleteFrmDB do not: user "U1", menu "M5" and timestamp "10 00" give
    ''' "U1M51000" in the first and "U1M510 00" in the others.
    ''' </summary>
    Private strUnqID As String
    Private strScrMnVal As String
    Private strMsgID As String
    Private StrFldNm As String
    Private StrtblNm As String
    Private mode As String
    Private strconn As String
    Private strPrdId As String
    Private StrDispFld As String
    Private strSellerCode As String
    Private strFundCode As String
    Private StrFundName As String
    Private strAcctID As String
    Private StrBrokerCode As String
    Private StrBrokerName As String
    Private StrMsgParam As String
    Private strscreenxml As String
    Private StrOprBrId As String
    Private strtxnflag As String
    Private strScrID As String
    Private strLedgerCode As String
    Private StrFolioNo As String
    Private StrLedgerName As String
    Private StrGroupCode As String
    Private StrCurrentNAV As String
    Private StrNoOfUnits As String
    Private StrCurrVal As String
    Private StrBookValue As String
    Private StrMarkLoss As String
    Private tranmode1 As Boolean
    Private tranmode2 As Boolean

    ''' <summary>
    ''' Request DataSet shared by the entry methods; its first table holds the entry row (Name,
    ''' CurMrktPrice, Noofunit, CurMrktVal, BookVal, MrkttoMrktLoss, TransDt, JVNo), while
    ''' TBLCONTROL and TBLCONTROLDEF carry screen values such as Name and HDU_PK_ID. Being a field,
    ''' it keeps its contents between calls on the same instance.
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
    ''' Status array returned by the MC and R branches of FnSetToDB and by FnFetchFrmDB; it is a
    ''' field, so an element not written during a call keeps the value from an earlier call.
    ''' </summary>
    Dim StrRet(2) As String
    Dim StrUnRet(2) As String
    Dim StrAddRet(2) As String
    Dim StrRetLcl(2) As String
    Dim strChargeID(2) As String
    Dim Ret(2) As String
    Dim RetDesc(2) As String
    ''' <summary>
    ''' Status array shared by FnSetToDB, FnFetchFrmDB, FnCallFrmUIEvent and FnDeleteFrmDB;
    ''' data-layer calls replace it with their own arrays, and several paths return it as the reply.
    ''' </summary>
    Dim strLclRet(2) As String
    Dim strAppRet(2) As String
    Dim StrSelChkLstItems() As String
    ''' <summary>
    ''' Loop counter shared by the charge loop in FnCallFrmUIEvent and by FnAssignToDS, which uses
    ''' it as the row index when the column already exists.
    ''' </summary>
    Dim inti As Integer
    Dim IntVald As Integer

    Private strScrMVal As String
    Private stropbrid As String
    Private strName As String
    Private strDtTime As String

    ''' <summary>
    ''' Parses the request twice: once through FnAssgnEvToStr into a local DataSet named DETAIL to
    ''' fill the environment fields, and once into dsRtn. It then sets OprBrID in TBLCONTROL to the
    ''' branch id and replies with status "-1"; no connection is opened.
    ''' </summary>
    Public Function FnInitPage(ByVal strXml As String, Optional ByVal AllowOverride As Boolean = False) As String()

        Try

            Dim DsTemp As DataSet
            Dim StrReturn(2) As String
            DsTemp = New DataSet

            DsTemp.DataSetName = "DETAIL"
            FnAssgnEvToStr(strXml, ColnEntVar, DsTemp)
            objXMLMsg.FuncGetXMLString(strXml, ColnEntVar, dsRtn, strerrmsg, _ScrXmlSchema)
            ' Needs a TBLCONTROL table with at least one row and an OprBrID column in the request;
            ' otherwise this line throws and the exception is re-thrown.
            dsRtn.Tables("TBLCONTROL").Rows(0)("OprBrID") = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evBrId")

            StrReturn(0) = "-1"
            StrReturn(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg)
            Return StrReturn

        Catch ex As Exception
            Throw
        End Try

    End Function

    Public Property ParentScrId() As String
        Get
            ParentScrId = _ParentScrId
        End Get
        Set(ByVal Value As String)
            _ParentScrId = Value
        End Set
    End Property
    ''' <summary>
    ''' FnSetToDB overwrites _ParentMnuId with evScrId, so a value set here only lasts until that
    ''' method runs; the NC, GC and MC branches queue under it when it is not empty.
    ''' </summary>
    Public Property ParentMnuId() As String
        Get
            ParentMnuId = _ParentMnuId
        End Get
        Set(ByVal Value As String)
            _ParentMnuId = Value
        End Set
    End Property
    Public Property ParentXML() As String
        Get
            ParentXML = _ParentXML
        End Get
        Set(ByVal Value As String)
            _ParentXML = Value
        End Set
    End Property

    ''' <summary>
    ''' Parses strXML into DS and into the field ColnEntVar, then copies the environment entries
    ''' into fields used by the other methods. FnFetchFrmDB, FnRtnListItem and FnCallFrmUIEvent
    ''' depend on it for strconn and strUnqID before they open a connection.
    ''' </summary>
    Private Function FnAssgnEvToStr(ByVal strXML As String, ByRef Coln() As Collection, ByRef DS As DataSet)
        Try
            objXMLMsg.FuncGetXMLString(strXML, ColnEntVar, DS, strerrmsg, _ScrXmlSchema)

            ' Read here, so any later FuncCreateConnection on this instance that passes strconn
            ' uses this string.
            strconn = objBbkConfig.GetCnStr
            StrMnuId = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evMnuId")
            strCrtdBy = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evUsrId")
            strCrtdDtTime = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evDateTime")
            strlang = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evUsrBrwLang")
            strOPRTN = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evOprtnTag")
            StrOprBrId = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evBrId")
            strScrID = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evScrId")
            ' The timestamp is part of the key, so two requests from the same user and menu at
            ' different times get different keys.
            strUnqID = strCrtdBy & StrMnuId & strCrtdDtTime
            strUnqID = Replace(strUnqID, " ", "")
            strUsrID = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evUsrId")
            strDtTime = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evDateTime")
        Catch ex As Exception
            Throw
        End Try
    End Function


    ''' <summary>
    ''' Carries out the write for the operation tag: NC or GC queue and insert a new entry, MC
    ''' queues and modifies, A approves through the queue and the data layer, and R rejects. All of
    ''' it runs on one connection keyed by strUnqID; the Finally block commits or rolls back by
    ''' StrCommitFld and then closes.
    ''' </summary>
    Public Function FnSetToDB(ByVal strXml As String, ByVal AllowOverride As String) As String()
        Try
            Dim StrReturn(2) As String
            Dim DsRecPayTr As New DataSet
            Dim DsTran As New DataSet
            Dim dspaytr As New DataSet
            Dim dsrectr As New DataSet

            Dim TmpDs As DataSet

            Dim strPLAcctHdValue As String = "0"


            Dim adddate As String
            Dim stlogid As String
            Dim stAcctIdTyp As String
            Dim BackdtdEntryFlg As String
            Dim stbusnsdate As String
            Dim stGlCode As String
            Dim stHdacctID As String
            Dim Strmsg As String
            Dim stmsgXfr As String

            Dim stTrnType As String
            Dim stTrnSubType As String
            Dim BrID As String
            Dim ScrStatus As String
            Dim JvNo As String
            Dim stJVNo As String
            Dim stLgDt As String
            Dim stPrvDt As String
            Dim jvBashDt As String
            Dim VouchCategory As String
            Dim VouchTyp As String
            Dim total As String
            Dim Customer As String
            Dim trnNo As String
            Dim sttrnNO As String
            Dim stProdId As String
            Dim ChqNo As String
            Dim stImmeadiateWith As String
            Dim HdAcctID As String
            Dim straccountID_DR As String
            Dim straccountID_CR As String
            Dim SelectedItems As String
            Dim StrChrgId As String
            Dim strBusnsDt As String
            Dim strUserID As String
            Dim strapprove As String
            Dim object_DSrtn As String
            Dim stAcctIdTyp_mod As String
            Dim STR_objDS As String
            Dim objUnAuthApprv As WELNONOFRW.FRW.TTUnAuthorized.TTUnAuthorized
            Dim objApprvDll As WELNONOFRW.FRW.TTDeveloper.StrManip
            Dim strApprvRet() As String

            Dim strName As String
            Dim strCurMrktPrice, strNoofunit, strCurMrktVal, strBookVal, strMrktLoss, stTrnDt As String
            ' Only an exception or a failed insert changes this flag afterwards. So the Finally
            ' block takes the commit path, even after a branch has already committed or rolled
            ' back, and the rollback path after a failed insert or when an exception is re-thrown.
            StrCommitFld = "-1"

            ' FnAssgnEvToStr parses into the field ds and sets the environment fields; the request
            ' is then parsed again into dsRtn, which every branch below reads.
            FnAssgnEvToStr(strXml, ColnEntVar, ds)
            objXMLMsg.FuncGetXMLString(strXml, ColnEntVar, dsRtn, strerrmsg, _ScrXmlSchema)


            ' These reads repeat the work of FnAssgnEvToStr through objBSyGen and also set StrBrId
            ' and strLogDtTime; strUnqID is rebuilt here without removing spaces.
            strScrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evScrId")

            strUsrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evUsrId")
            strOPRTN = objBSyGen.FnRtnEntColValue(ColnEntVar, "evOprtnTag")
            StrMnuId = objBSyGen.FnRtnEntColValue(ColnEntVar, "evMnuId")
            StrBrId = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBrId")
            strLogDtTime = objBSyGen.FnRtnEntColValue(ColnEntVar, "evDateTime")
            strlang = objBSyGen.FnRtnEntColValue(ColnEntVar, "evUsrBrwLang")
            StrOprBrId = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBrID")
            strUnqID = strUsrID & StrMnuId & strLogDtTime


            ' The key is built before this call, so the connection is registered under the same
            ' key that the transaction calls use.
            strconn = objBConfg.GetCnStr
            objtxn.FuncCreateConnection(strUnqID, strconn)

            ' Needs a first-table row with each of these columns plus rows in TBLCONTROLDEF and
            ' TBLCONTROL; a missing one throws here, and the Catch and Finally then roll back and
            ' close.
            strName = dsRtn.Tables(0).Rows(0)("Name")
            strCurMrktPrice = dsRtn.Tables(0).Rows(0)("CurMrktPrice")
            strNoofunit = dsRtn.Tables(0).Rows(0)("Noofunit")
            strCurMrktVal = dsRtn.Tables(0).Rows(0)("CurMrktVal")
            strBookVal = dsRtn.Tables(0).Rows(0)("BookVal")
            strMrktLoss = dsRtn.Tables(0).Rows(0)("MrkttoMrktLoss")
            stTrnDt = dsRtn.Tables(0).Rows(0)("TransDt")
            stJVNo = dsRtn.Tables(0).Rows(0)("JVNo")
            strPKID = dsRtn.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID")
            ' SelectedItems, strScrMnVal and StrChrgId all take the entry's Name, and that Name is
            ' what the queue and data-layer calls below receive as the record key.
            SelectedItems = dsRtn.Tables(0).Rows(0)("Name")
            strTblName = dsRtn.Tables(0).TableName
            StrDispFld = dsRtn.Tables("TBLCONTROL").Rows(0)("Name")
            ' From here on _ParentMnuId holds the screen id, whatever the ParentMnuId property was
            ' set to.
            _ParentMnuId = objBSGen.FnRtnEntColValue(ColnEntVar, "evScrId")
            strScrMnVal = dsRtn.Tables(0).Rows(0)("Name")
            StrChrgId = dsRtn.Tables(0).Rows(0)("Name")
            ' Business date and user id go into each queue insert below.
            strBusnsDt = objBSGen.FnRtnEntColValue(ColnEntVar, "evBusnsDt")
            strUserID = objBSGen.FnRtnEntColValue(ColnEntVar, "evUsrId")
            tranmode1 = objtxn.FuncCreateConnection(strUnqID, strconn)

            ' Create path. The whole of dsRtn serialised to XML serves both as the payload stored
            ' in the queue and as the input of the data-layer insert.
            If strOPRTN = "NC" Or strOPRTN = "GC" Then
                stAcctIdTyp = objTDll.FnDSToXML(dsRtn)
                ' Read-committed transaction begun under strUnqID, ahead of the queue and
                ' data-layer calls that follow.
                tranmode2 = objtxn.FuncBeginTransaction(strUnqID, TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.TRReadCommitted)
                If Not _ParentMnuId = "" Then
                    ' Queues the entry under the screen id only when a fetch for the same Name and
                    ' branch returns "0".
                    Ret = objUnAuthuth.FnFetchFrmUnAuth(strUnqID, _ParentMnuId, strName, StrOprBrId)
                    If Ret(0) = "0" Then
                        Ret = objUnAuthuth.FnInsertUnAuth(strUnqID, _ParentMnuId, strName, StrOprBrId, StrChrgId, strUserID, strBusnsDt, stAcctIdTyp)
                    End If
                End If
                strapprove = "Y"
                ' Data-layer insert of the serialised entry; its element 0 alone decides the
                ' message and status below.
                strLclRet = objdal.FuncINV_sMarkToMarketGOI(stAcctIdTyp, strUnqID, strName)
                ' E001 leaves status "0" and marks the work for rollback in Finally; P006 leaves
                ' status "-1". Execution then falls through to the shared return at the end.
                If strLclRet(0) = "-1" Then
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "E001", "ERROR", objTDll.FNReadResource("E001", strlang, "MSG"), "")
                    strLclRet(0) = "0"
                    StrCommitFld = "0"
                Else
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P006", "Process", objTDll.FNReadResource("P006", strlang, "MSG"), "")
                    strLclRet(0) = "-1"

                End If
            ElseIf strOPRTN = "MC" Then
                ' Modify path; both variables receive the same XML of dsRtn, and object_DSrtn is
                ' the one passed on.
                object_DSrtn = objTDll.FnDSToXML(dsRtn)
                stAcctIdTyp_mod = objTDll.FnDSToXML(dsRtn)
                ' Queue routing. With a screen id, the entry is fetched under it. On "0" it is
                ' inserted under the screen id and, if that returns "-1", inserted again under
                ' StrMnuId; on any other fetch result it is inserted under StrMnuId. Without a
                ' screen id it is inserted under StrMnuId. For example screen "S1", fetch "0" and
                ' insert "-1" make two inserts, one under "S1" and one under StrMnuId.
                If Not _ParentMnuId = "" Then
                    strLclRet = objUnAuth.FnFetchFrmUnAuth(strUnqID, _ParentMnuId, strScrMnVal, StrOprBrId)
                    If strLclRet(0) = "0" Then
                        strLclRet = objUnAuth.FnInsertUnAuth(strUnqID, _ParentMnuId, strScrMnVal, StrOprBrId, StrChrgId, strUsrID, strBusnsDt, object_DSrtn)
                        If strLclRet(0) = "-1" Then

                            strLclRet = objUnAuth.FnInsertUnAuth(strUnqID, StrMnuId, strScrMnVal, StrOprBrId, StrChrgId, strUsrID, strBusnsDt, object_DSrtn)
                            If Not strLclRet(0) = "-1" Then
                                strapprove = "0"
                            End If
                        Else
                            strapprove = "0"
                        End If
                    Else
                        strLclRet = objUnAuth.FnInsertUnAuth(strUnqID, StrMnuId, strScrMnVal, StrOprBrId, StrChrgId, strUsrID, strBusnsDt, object_DSrtn)
                        If Not strLclRet(0) = "-1" Then
                            strapprove = "0"
                        End If
                    End If
                Else
                    strLclRet = objUnAuth.FnInsertUnAuth(strUnqID, StrMnuId, strScrMnVal, StrOprBrId, StrChrgId, strUsrID, strBusnsDt, object_DSrtn)
                    If Not strLclRet(0) = "-1" Then
                        strapprove = "0"
                    End If
                End If
                ' The modify call receives the XML built above and the entry Name.
                strLclRet = objdal.FuncINV_sMarkToMarketGOIMod(object_DSrtn, strUnqID, strName)
                ' A DAL result of "-1" appends E001, sets status "0" and rolls back; any other result
                ' appends P001, sets status "-1" and commits. Either way the method returns here.
                If strLclRet(0) = "-1" Then
                    StrRet(0) = "0"
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "E001", "Error", objTDll.FNReadResource("E001", strlang, "MSG"), "")
                    objtxn.FuncRollbackTransaction(strUnqID)
                Else
                    StrRet(0) = "-1"
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P001", "Process", objTDll.FNReadResource("P001", strlang, "MSG"), "")
                    objtxn.FuncCommitTransaction(strUnqID)
                End If
                StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg)
                Return StrRet
            ElseIf strOPRTN = "A" Then
                ' Approval path; FnApprove is called under StrMnuId with the entry Name, branch,
                ' user and business date, and its element 0 picks the outcome.
                STR_objDS = objTDll.FnDSToXML(dsRtn)
                objUnAuthApprv = New WELNONOFRW.FRW.TTUnAuthorized.TTUnAuthorized
                TmpDs = New DataSet
                objApprvDll = New WELNONOFRW.FRW.TTDeveloper.StrManip
                strApprvRet = objUnAuthApprv.FnApprove(strUnqID, StrMnuId, strScrMnVal, StrOprBrId, strUsrID, strBusnsDt)
                ' Only code "1" goes on to the DAL approval. Codes "2" to "5" are refused: status
                ' "0" with message P014, P007, V040 or P008.
                If strApprvRet(0) = "1" Then
                    ' Data-layer approval of the entry Name; on success the queued records for
                    ' that Name under StrMnuId are removed before the commit.
                    strLclRet = objdal.ApproveMarkToMarketGOI(strUnqID, strScrMnVal, strName)
                    If strLclRet(0) = "-1" Then

                        strLclRet(0) = "0"
                        strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "E001", "Error", objTDll.FNReadResource("E001", strlang, "MSG"), "")
                        objtxn.FuncRollbackTransaction(strUnqID)
                    Else


                        ' The array from FnDelUnAuthRecs replaces strLclRet, so its element 0, not
                        ' StrRet(0), becomes the status returned at the end of the method.
                        strLclRet = objUnAuthApprv.FnDelUnAuthRecs(strUnqID, StrMnuId, strScrMnVal, strlang)
                        StrRet(0) = "-1"
                        strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P003", "Process", objTDll.FNReadResource("P003", strlang, "MSG"), "")
                        objtxn.FuncCommitTransaction(strUnqID)
                    End If

                ElseIf strApprvRet(0) = "2" Then
                    stmsgXfr = "P014"
                ElseIf strApprvRet(0) = "3" Then
                    stmsgXfr = "P007"
                ElseIf strApprvRet(0) = "4" Then
                    stmsgXfr = "V040"
                ElseIf strApprvRet(0) = "5" Then
                    stmsgXfr = "P008"
                End If
                ' When no refusal code was picked, stmsgXfr is still Nothing, which Visual Basic
                ' compares as equal to "", so no message is added and the method falls through to
                ' the shared return.
                If stmsgXfr <> "" Then
                    strLclRet(0) = "0"
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, stmsgXfr, "Process", objApprvDll.FNReadResource(stmsgXfr, strlang, "MSG"), "")
                End If

            End If

            ' A separate If after the chain above; only tag "R" enters it, and it returns its own
            ' reply. The data layer applies the rejection, and on success the queued records for
            ' the Name under StrMnuId are removed before the commit.
            If strOPRTN = "R" Then
                STR_objDS = objTDll.FnDSToXML(dsRtn)

                strLclRet = objdal.FnRejectMarkToMarketGOI(strUnqID, strScrMnVal, strName)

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

            End If


            strScrChangXML = objTDll.FnDSToXML(dsRtn)
            ' strLclRet is a class field. When a branch above did not assign element 0 (an
            ' approval code other than "1" to "5", or an unknown tag), the status returned is whatever an
            ' earlier call on this instance left there.
            strLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg)
            Return strLclRet


        Catch ex As Exception
            StrCommitFld = "0"
            Throw
        Finally
            If StrCommitFld = "-1" Then
                objtxn.FuncCommitTransaction(strUnqID)
            Else
                objtxn.FuncRollbackTransaction(strUnqID)
            End If
            ' Runs after every path, including the early returns of MC and R, so the connection
            ' keyed by strUnqID is closed once the reply has been built.
            objtxn.FuncCloseConnection(strUnqID)
        End Try
    End Function


    ''' <summary>
    ''' Checks child approvals for a share account. The branch from CUS_tCusMst, the product and
    ''' account from CUS_tShrAcctMst and the business date from ColnEntVar go to
    ''' FnCusChkBOChildApproval, and each row it reports adds an ERROR message. The outcome goes
    ''' back through the ByRef strLclRet, which hides the field of the same name; the function sets
    ''' no return value.
    ''' </summary>
    Public Function FnChkChildApproval(ByVal strUnqID As String, ByVal ds As DataSet, ByRef strLclRet() As String) As String()
        Try
            Dim strBusnsDt As String
            Dim strShrAcctID As String
            Dim dsChildAppr As DataSet
            Dim i As Int32
            Dim inti As Int32
            Dim StrMsgParam As String
            Dim strChldAppr() As String
            strChldAppr = New String(2) {}
            ' ColnEntVar must already hold the current request, so one of the parsing methods has
            ' to run on this instance before this call.
            strBusnsDt = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evBusnsDt")
            StrBrId = ds.Tables("CUS_tCusMst").Rows(0)("BrID")
            strPrdId = ds.Tables("CUS_tShrAcctMst").Rows(0)("PrdID")
            strShrAcctID = ds.Tables("CUS_tShrAcctMst").Rows(0)("AcctID")
            strChldAppr = objdal.FnCusChkBOChildApproval(strUnqID, StrBrId, strPrdId, strShrAcctID, strBusnsDt)
            ' A caller status of "0" means element 1 already holds message text; that text becomes
            ' strerrmsg, so the new messages are appended after it.
            If strLclRet(0) = "0" Then
                strerrmsg = strLclRet(1)
            End If
            dsChildAppr = New DataSet
            ' Only a result of "0" carries rows; each row's ERRORNO picks the message text in
            ' strlang and its VALUE fills the parameter. With two rows, strLclRet(1) ends up
            ' holding both messages and strLclRet(0) is "0".
            If strChldAppr(0) = "0" Then
                dsChildAppr = objTDll.FnXMLToDS(strChldAppr(1), "")
                For inti = 0 To dsChildAppr.Tables(0).Rows.Count - 1
                    strLclRet(0) = strChldAppr(0)
                    strerrmsg1 = objTDll.FNReadResource(dsChildAppr.Tables(0).Rows(inti)("ERRORNO"), strlang, "MSG")
                    StrMsgParam = WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage.FnAssgnMsgParam(dsChildAppr.Tables(0).Rows(inti)("VALUE"), strerrmsg1)
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, dsChildAppr.Tables(0).Rows(inti)("ERRORNO"), "ERROR", StrMsgParam, "")
                    strLclRet(1) = strerrmsg
                Next
            End If


        Catch ex As Exception
            Throw
        End Try

    End Function

    ''' <summary>
    ''' Loads the screen for the operation tag: M loads an entry for modification, N only prepares
    ''' objBL, U reads an entry from the approval queue, and V loads an entry for approval viewing.
    ''' The connection is opened under the key from FnAssgnEvToStr and closed in Finally with no
    ''' commit or rollback.
    ''' </summary>
    Public Function FnFetchFrmDB(ByVal strXml As String, Optional ByVal AllowOverride As Boolean = False) As String()
        Try

            Dim dssb As DataSet
            Dim strchecksum As String
            Dim StrDispFld As String
            Dim stSelectwhere As String
            Dim strGetRet() As String
            FnAssgnEvToStr(strXml, ColnEntVar, dssb)
            objXMLMsg.FuncGetXMLString(strXml, ColnEntVar, dsRtn, strerrmsg, _ScrXmlSchema)
            strName = dsRtn.Tables(0).Rows(0)("Name")
            ' strchecksum is local here and hides the field; the U branch reads the same value
            ' again.
            strchecksum = dsRtn.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID")
            strScrMnVal = dsRtn.Tables("TBLCONTROL").Rows(0)("Name")
            strTblName = dsRtn.Tables(0).TableName

            ' strconn and strUnqID come from FnAssgnEvToStr above, so this key has no spaces.
            tranmode1 = objtxn.FuncCreateConnection(strUnqID, strconn)

            If strOPRTN = "M" Then
                objBL.ScrXmlSchema = _ScrXmlSchema
                objBL.ScrXmlCaption = _ScrXmlCaption

                StrDispFld = dsRtn.Tables("TBLCONTROL").Rows(0)("Name")
                ' Only a where-check result of "-1" lets the load go ahead; anything else gives
                ' V194.
                stSelectwhere = objdal.FnWherForMarketInvestGOI(strUnqID, StrDispFld)
                If stSelectwhere = "-1" Then
                    strLclRet(0) = "-1"
                    ' The select result is XML whose table named "table" must have a row; its
                    ' seven columns overwrite the same columns of the entry row in dsRtn.
                    StrRet = objdal.FuncINV_sMarkToMarketGOISel(strUnqID, StrDispFld)
                    dsAdd = New DataSet
                    dsAdd = objTDll.FnXMLToDS(StrRet(1), "")
                    dsRtn.Tables(0).Rows(0)("CurMrktPrice") = dsAdd.Tables("table").Rows(0)("CurMrktPrice")
                    dsRtn.Tables(0).Rows(0)("Noofunit") = dsAdd.Tables("table").Rows(0)("Noofunit")
                    dsRtn.Tables(0).Rows(0)("CurMrktVal") = dsAdd.Tables("table").Rows(0)("CurMrktVal")
                    dsRtn.Tables(0).Rows(0)("BookVal") = dsAdd.Tables("table").Rows(0)("BookVal")
                    dsRtn.Tables(0).Rows(0)("MrkttoMrktLoss") = dsAdd.Tables("table").Rows(0)("MrkttoMrktLoss")
                    dsRtn.Tables(0).Rows(0)("TransDt") = dsAdd.Tables("table").Rows(0)("TransDt")
                    dsRtn.Tables(0).Rows(0)("JVNo") = dsAdd.Tables("table").Rows(0)("JVNo")
                    StrRet(0) = "-1"
                    ' strLclRet(0) is reset to "-1" earlier on this path, so this test does not see
                    ' the status left by an earlier call on this instance. A "0" would turn the
                    ' reply into status "1" with V017 appended.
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
                    ' The message is filed under code V194 and uses its text, read in strlang.
                    ' The reply is serialised from dssb, not from dsRtn.
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "V194", "VALIDATION", objTDll.FNReadResource("V194", strlang, "MSG"), "")
                    StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dssb, strerrmsg)
                    StrRet(0) = "0"
                    Return StrRet


                End If

            ElseIf strOPRTN = "N" Then
                ' N only passes the schema and captions on and sets status "-1"; the reply is
                ' built at the shared tail below.
                objBL.ScrXmlSchema = _ScrXmlSchema
                objBL.ScrXmlCaption = _ScrXmlCaption
                StrRet(0) = "-1"

            ElseIf strOPRTN = "U" Then
                ' The queue is read by the HDU_PK_ID value. The first cell of the record holds the
                ' screen XML itself, so the result is parsed twice and the second DataSet replaces
                ' dsRtn for the reply.
                strchecksum = dsRtn.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID")
                strGetRet = objUnAuth.FnGETUnAuth(strUnqID, strchecksum)
                If strGetRet(0) = "-1" Then
                    dsRtn = objTTDepr.FnXMLToDS(strGetRet(1), "")
                    dsRtn = objTTDepr.FnXMLToDS(dsRtn.Tables(0).Rows(0)(0), "")
                    StrRet(0) = "-1"
                Else
                    ' V017 is filed under PROCESS here, unlike its VALIDATION use in the M branch.
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "V017", "PROCESS", objTTDepr.FNReadResource("V017", strlang, "MSG"), "")
                    StrRet(0) = "0"
                    'If there is no data in unauthorise folder
                End If



            ElseIf strOPRTN = "V" Then
                ' View path, built like M: FnWherApprViewMarketInvestGOI gates the load,
                ' FuncINV_sMarkToMarketVIEW supplies the values, and the Name comes from
                ' TBLCONTROL rather than from the first table.
                Dim strChldAppr() As String
                Dim strBusnsDt As String
                strChldAppr = New String(2) {}
                strBusnsDt = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evBusnsDt")
                strName = dsRtn.Tables("TBLCONTROL").Rows(0)("Name")
                stSelectwhere = objdal.FnWherApprViewMarketInvestGOI(strUnqID, strName)
                If stSelectwhere = "-1" Then
                    strLclRet(0) = "-1"
                    StrRet = objdal.FuncINV_sMarkToMarketVIEW(strUnqID, strName)
                    dsAdd = objTDll.FnXMLToDS(StrRet(1), "")
                    dsRtn.Tables(0).Rows(0)("CurMrktPrice") = dsAdd.Tables("table").Rows(0)("CurMrktPrice")
                    dsRtn.Tables(0).Rows(0)("Noofunit") = dsAdd.Tables("table").Rows(0)("Noofunit")
                    dsRtn.Tables(0).Rows(0)("CurMrktVal") = dsAdd.Tables("table").Rows(0)("CurMrktVal")
                    dsRtn.Tables(0).Rows(0)("BookVal") = dsAdd.Tables("table").Rows(0)("BookVal")
                    dsRtn.Tables(0).Rows(0)("MrkttoMrktLoss") = dsAdd.Tables("table").Rows(0)("MrkttoMrktLoss")
                    dsRtn.Tables(0).Rows(0)("TransDt") = dsAdd.Tables("table").Rows(0)("TransDt")
                    dsRtn.Tables(0).Rows(0)("JVNo") = dsAdd.Tables("table").Rows(0)("JVNo")
                    If strLclRet(0) = "0" Then
                        strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P019", "VALIDATION", objTDll.FNReadResource("P019", strlang, "MSG"), "")
                        strLclRet(0) = "1"
                        strLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg)
                        Return strLclRet
                    Else
                        strLclRet(0) = "-1"
                        strLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg)
                        Return strLclRet
                    End If
                Else
                    ' The P019 text is read for "en-US" whatever strlang holds, and unlike the M
                    ' branch the reply is built from dsRtn.
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P019", "VALIDATION", objTDll.FNReadResource("P019", "en-US", "MSG"), "")
                    StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg)
                    StrRet(0) = "0"
                    Return StrRet

                End If

            End If

            ' N, U and any other tag reach this tail. evTaskName is set to "ChkLstBoxLoad" in
            ' ColnEntVar so the serialised reply carries it, and StrRet(0) holds the status set in
            ' the branch or, for an unlisted tag, the one left by an earlier call.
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
    ''' Deletes the entry and clears its queue under StrMnuId. The status is "-1" with P002 and
    ''' "0" with E001.
    ''' </summary>
    Public Function FnDeleteFrmDB(ByVal strXml As String, Optional ByVal AllowOverride As Boolean = False) As String()

        Try

            Dim StrDeleteRet(2) As String
            Dim strLogDt As String
            ' Parses only into dsRtn without calling FnAssgnEvToStr, so the environment fields and
            ' the connection string are read here directly.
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
            ' Key built without removing spaces, unlike in FnAssgnEvToStr.
            strUnqID = strUsrID & StrMnuId & strLogDtTime

            strconn = objBConfg.GetCnStr
            objtxn.FuncCreateConnection(strUnqID, strconn)
            Dim stTransTyp As String
            Dim voucherTyp As String
            stTransTyp = dsRtn.Tables(0).Rows(0)("Name") + "|" + _ParentMnuId
            strName = dsRtn.Tables(0).Rows(0)("Name")
            Dim strDelName As String
            strDelName = dsRtn.Tables(0).Rows(0)("Name")
            Dim astrChrgId As String

            ' The data layer deletes by the entry Name; commit and rollback happen in the branches
            ' below, and Finally only closes.
            strLclRet = objdal.FnDeleteGOI_Market(strUnqID, strDelName, astrChrgId)
            If strLclRet(0) = "-1" Then
                StrDeleteRet(0) = "0"
                strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "E001", "Error", objTDll.FNReadResource("E001", strlang, "MSG"), "")
                objtxn.FuncRollbackTransaction(strUnqID)
            Else
                strLclRet = objuna.FnDelUnAuthRecs(strUnqID, StrMnuId, strDelName, strlang)
                StrDeleteRet(0) = "-1"
                strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P002", "Process", objTDll.FNReadResource("P002", strlang, "MSG"), "")
                objtxn.FuncCommitTransaction(strUnqID)
            End If

            StrDeleteRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg)
            Return StrDeleteRet

        Catch ex As Exception

            Throw

        Finally
            objtxn.FuncCloseConnection(strUnqID)
        End Try

    End Function

    ''' <summary>
    ''' Adds the seller description to FAM_tMasterCreation: FnGetDesc is called with the
    ''' strSellerCode field, and on "-1" a DSellerCode column is added and filled from SellerCode in
    ''' the first row. On any other result dsDesc stays a DataSet with no tables, so the assignment
    ''' below throws.
    ''' </summary>
    Private Function FnAssignDescrFlds(ByVal ds As DataSet)

        Try
            Dim dsDesc As DataSet
            dsDesc = New DataSet
            Dim DescVal() As String
            DescVal = objdal.FnGetDesc(strUnqID, strSellerCode)
            If DescVal(0) = "-1" Then
                dsDesc = objTheDll.FnXMLToDS(DescVal(1), "")
                ds.Tables("FAM_tMasterCreation").Columns.Add("DSellerCode")
            End If
            ds.Tables("FAM_tMasterCreation").Rows(0)("DSellerCode") = dsDesc.Tables(0).Rows(0)("SellerCode")
        Catch ex As Exception
            Throw
        End Try
    End Function
    Public Function FnRtnListItem(ByVal strPurpose As String, ByVal strxml As String) As String
        Try
            Dim ColnValues As New Collection
            Dim ColnDataTypes As New Collection
            Dim strReturn As String
            FnAssgnEvToStr(strxml, ColnEntVar, ds)
            ' Connection opened under the key and string that FnAssgnEvToStr set just above.
            objtxn.FuncCreateConnection(strUnqID, strconn)

            If strPurpose = "LCharge" Then

                ' If the column is missing, strPrdId keeps the value left by an earlier call; no
                ' row or a null value gives "Manual".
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
                ColnDataTypes.Add("@P_PrdID")
                ColnValues.Add(strPrdId)
            End If
            ' FuncInitComp runs on ObjWELNONO before each list query.
            ObjWELNONO.FuncInitComp()
            DsObj = ObjWELNONO.FnRtnListItem(strUnqID, strPurpose, ColnValues, ColnDataTypes)
            strReturn = objTDll.FnDSToXML(DsObj)
            Return strReturn
        Catch ex As Exception
            Throw
        Finally
            objtxn.FuncCloseConnection(strUnqID)
        End Try
    End Function


    ''' <summary>
    ''' Reacts to a change in one control: TXTConstCode, CBOCustomerType or TXTPrdID. Each rebuilds
    ''' TBLOMTASK in dsRtn through FntaskMember and then appends rows through Fntask; TXTPrdID also
    ''' fills repatriation, share type and charge ids from the product. The reply is dsRtn
    ''' serialised with strerrmsg and returned in strLclRet.
    ''' </summary>
    Public Function FnCallFrmUIEvent(ByVal xmlstr As String, ByVal ctrlname As String, ByVal Eventname As String, Optional ByVal AllowOverride As Boolean = False)

        Try

            Dim StrReturn(2) As String

            Dim dsTmp As DataSet
            dsTmp = New DataSet

            Dim ds2 As DataSet
            ' Status starts at "-1"; the V002 branches below set "0".
            strLclRet(0) = "-1"
            Dim strCons As String
            Dim strFlg As String
            Dim drChrg As DataRow
            Dim StrMsg As String
            FnAssgnEvToStr(xmlstr, ColnEntVar, ds)
            objXMLMsg.FuncGetXMLString(xmlstr, ColnEntVar, dsRtn, strerrmsg, _ScrXmlSchema)
            ' Needs rows in CUS_tShrAcctMst and CUS_tCusMst in the request, whatever the control
            ' is.
            strPrdId = dsRtn.Tables("CUS_tShrAcctMst").Rows(0)("PrdID")
            Dim strConstCode As Object
            strConstCode = dsRtn.Tables("CUS_tCusMst").Rows(0)("ConstCode")
            tranmode1 = objtxn.FuncCreateConnection(strUnqID, strconn)
            If strConstCode <> "" And ctrlname = "TXTConstCode" Then
                ' Element 1 read here is whatever an earlier call on this instance left in
                ' strLclRet(1). ConstType in its first table decides "I" for Individual and "O"
                ' otherwise, and the ConstType text is kept in ConstypeHdn for the TXTPrdID
                ' branch.
                If strLclRet(0) = "-1" Then
                    dsTmp = objTDll.FnXMLToDS(strLclRet(1), "")
                    If dsTmp.Tables(0).Rows(0)("ConstType") = "Individual" Then
                        strCons = "I"
                    Else
                        strCons = "O"
                    End If
                    dsRtn.Tables("TBLCONTROL").Rows(0)("ConstypeHdn") = dsTmp.Tables(0).Rows(0)("ConstType")
                    ' FntaskMember must run before Fntask, since it removes and recreates
                    ' TBLOMTASK while Fntask appends to it. A customer type other than Member or
                    ' Non Member skips the rebuild, and Fntask appends to the table as it stands.
                    If dsRtn.Tables("CUS_tCusMst").Rows(0)("CustomerType") = "Member" Then
                        FntaskMember(dsRtn, "Mem", "")
                    ElseIf dsRtn.Tables("CUS_tCusMst").Rows(0)("CustomerType") = "Non Member" Then
                        FntaskMember(dsRtn, "NonMem", "")
                    End If

                    Fntask(dsRtn, "", strCons)
                Else
                    StrtblNm = "CUS_tCusMst"
                    StrFldNm = "ConstCode"
                    StrMsgParam = WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage.FnReadCaption(_ScrXmlCaption, StrtblNm, StrFldNm)
                    strerrmsg1 = objTDll.FNReadResource("V002", strlang, "MSG")
                    StrMsg = WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage.FnAssgnMsgParam(StrMsgParam, strerrmsg1)
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "V002", "VALIDATION", StrMsg, "")
                    strLclRet(1) = strerrmsg
                    strLclRet(0) = "0"
                End If
            End If
            If ctrlname = "CBOCustomerType" Then

                If dsRtn.Tables("CUS_tCusMst").Rows(0)("CustomerType") = "Member" Then
                    FntaskMember(dsRtn, "Mem", "")
                ElseIf dsRtn.Tables("CUS_tCusMst").Rows(0)("CustomerType") = "Non Member" Then
                    FntaskMember(dsRtn, "NonMem", "")
                End If

                ' A change of customer type always applies the "I" layout to the personal fields.
                Fntask(dsRtn, "", "I")
            End If
            If Not strPrdId = "" And ctrlname = "TXTPrdID" Then
                ' The product must pass FuncIsValidProduct before anything is filled; any other
                ' result gives V002 with the field's caption as its parameter.
                strLclRet = objdal.FuncIsValidProduct(strUnqID, strPrdId)
                If strLclRet(0) = "-1" Then
                    ds2 = New DataSet
                    ds2 = objTDll.FnXMLToDS(objdal.FuncCUS_sSelShrMemType(strUnqID, dsRtn.Tables("CUS_tShrAcctMst").Rows(0)("PrdID")), "")
                    If ds2.Tables.Count > 0 Then
                        dsRtn.Tables("CUS_tShrAcctMst").Rows(0)("WhetherRepatriate") = ds2.Tables(0).Rows(0)("HasRepatriate")
                        dsRtn.Tables("TBLCONTROL").Rows(0)("ShrType") = ds2.Tables(0).Rows(0)("PrdShrtDesc")
                        ' ConstypeHdn, set by an earlier TXTConstCode event, picks the personal
                        ' field layout here.
                        If dsRtn.Tables("TBLCONTROL").Rows(0)("ConstypeHdn") = "Individual" Then
                            strFlg = "I"
                        Else
                            strFlg = "O"
                        End If
                        If dsRtn.Tables("CUS_tCusMst").Rows(0)("CustomerType") = "Member" Then
                            FntaskMember(dsRtn, "Mem", "")
                        ElseIf dsRtn.Tables("CUS_tCusMst").Rows(0)("CustomerType") = "Non Member" Then
                            FntaskMember(dsRtn, "NonMem", "")
                        End If
                        Fntask(dsRtn, "", strFlg)
                    End If
                    ' Charge ids are appended to ChargeId in the first CUS_tAcctCharges row,
                    ' joined by "|": rows C1, C2 and C3 add "C1|C2|C3", and a single row C1 adds
                    ' "C1". Element 0 is compared with the number -1, so the string "-1" matches.
                    strChargeID = objdal.FnFetchChrgeID(strUnqID, strPrdId)
                    If strChargeID(0) = -1 Then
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
                    StrMsg = WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage.FnAssgnMsgParam(StrMsgParam, strerrmsg1)
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "V002", "VALIDATION", StrMsg, "")
                    strLclRet(1) = strerrmsg
                    strLclRet(0) = "0"
                End If
            End If


            ' Overwrites element 1 with the full reply, so the message text of a V002 branch
            ' reaches the client inside the XML rather than on its own.
            strLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg)
            Return strLclRet
        Catch ex As Exception
            Throw
        Finally
            objtxn.FuncCloseConnection(strUnqID)
        End Try
    End Function


    ''' <summary>
    ''' Appends one TBLOMTASK row for each of the 17 personal and dependant controls, with flags for
    ''' enable, visible, read-only, row hide and clear in that order. Modes U and H count as
    ''' ReadOnly. AM first adds TXTConstCode and TXTPrdID as enabled, visible and read-only, then
    ''' takes the editable layout. TBLOMTASK must already exist with its columns, which FntaskMember
    ''' sets up.
    ''' </summary>
    Public Function Fntask(ByVal ds As DataSet, Optional ByVal strmode As String = "", Optional ByVal strCons As String = "I") As DataSet
        Try

            Dim ValParam As String
            Dim EnableFlg As Boolean
            EnableFlg = False
            If strmode = "U" Then
                strmode = "ReadOnly"
            End If
            If strmode = "H" Then
                strmode = "ReadOnly"
            End If


            If strmode = "AM" Then
                FnTaskGroup(ds, "TXTConstCode", "y", "y", "y", "n", "n", Nothing, True)
                FnTaskGroup(ds, "TXTPrdID", "y", "y", "y", "n", "n", Nothing, True)
            End If
            ' Editable layout: "I" shows and enables each control; any other value hides their
            ' rows and leaves them disabled and invisible.
            If Not strmode = "ReadOnly" Then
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
                ' Read-only layout: "I" shows the controls read-only; any other value keeps them
                ' read-only with their rows hidden.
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
    ''' Rebuilds TBLOMTASK and fills the member controls: "Mem" shows them, "NonMem" hides their
    ''' rows, and any other type leaves the table with only its blank first row. The customer type
    ''' comes first and the mode second, the reverse of the order in Fntask.
    ''' </summary>
    Public Function FntaskMember(ByVal ds As DataSet, Optional ByVal strCusType As String = "", Optional ByVal strmode As String = "") As DataSet
        Try
            Dim ValParam As String
            Dim EnableFlg As Boolean
            Dim DtCol As DataColumnCollection
            Dim DtRw As DataRow
            EnableFlg = False
            ' Remove throws if the DataSet has no TBLOMTASK, so the request must already carry
            ' that table; the new table gets one blank row before its seven string columns are
            ' added.
            ds.Tables.Remove("TBLOMTASK") : ds.Tables.Add("TBLOMTASK")
            DtRw = ds.Tables("TBLOMTASK").NewRow
            ds.Tables("TBLOMTASK").Rows.Add(DtRw)
            DtCol = ds.Tables("TBLOMTASK").Columns
            With DtCol
                .Add("CTLID", System.Type.GetType("System.String"))
                .Add("ENABLE", System.Type.GetType("System.String"))
                .Add("VISIBLE", System.Type.GetType("System.String"))
                .Add("READONLY", System.Type.GetType("System.String"))
                .Add("ROWHIDE", System.Type.GetType("System.String"))
                .Add("CLEARCTL", System.Type.GetType("System.String"))
                .Add("FOCUSTOCTRL", System.Type.GetType("System.String"))
            End With

            Dim strType As String
            strType = ""
            If strCusType = "Mem" Then
                strType = "ShowMemDet"
            ElseIf strCusType = "NonMem" Then
                strType = "HideMemDet"
            Else
                strType = ""
            End If
            If strmode = "U" Then
                strmode = "ReadOnly"
            End If
            If strmode = "H" Then
                strmode = "ReadOnly"
            End If
            If strType = "ShowMemDet" Then
                ' Read-only keeps the controls visible but disabled. A WhetherRepatriate value of
                ' "Yes" in CUS_tShrAcctMst shows the repatriation fields; anything else hides
                ' their rows.
                If strmode = "ReadOnly" Then
                    FnTaskGroup(ds, "TXTAltID", "n", "y", "n", "n", "n", Nothing, True)
                    FnTaskGroup(ds, "TXTPrdID", "n", "y", "n", "n", "n", Nothing, True)
                    FnTaskGroup(ds, "LBLAcctID", "n", "y", "y", "n", "n", Nothing, True)
                    FnTaskGroup(ds, "CBOWhetherRepatriate", "n", "y", "y", "n", "n", Nothing, True)
                    FnTaskGroup(ds, "CBOAcctCyID", "n", "y", "n", "n", "n", Nothing, True)
                    FnTaskGroup(ds, "CKLChargeId", "n", "y", "n", "n", "n", Nothing, True)
                    If ds.Tables("CUS_tShrAcctMst").Rows(0)("WhetherRepatriate") = "Yes" Then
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
                    ' Editable member layout; the repatriation fields follow the same "Yes" test
                    ' on the CUS_tShrAcctMst row.
                    FnTaskGroup(ds, "TXTAltID", "y", "y", "n", "n", "n", Nothing, True)
                    FnTaskGroup(ds, "TXTPrdID", "y", "y", "n", "n", "n", Nothing, True)
                    FnTaskGroup(ds, "LBLAcctID", "y", "y", "y", "n", "n", Nothing, True)
                    FnTaskGroup(ds, "CBOWhetherRepatriate", "y", "y", "y", "n", "n", Nothing, True)
                    FnTaskGroup(ds, "CBOAcctCyID", "y", "y", "n", "n", "n", Nothing, True)
                    FnTaskGroup(ds, "CKLChargeId", "y", "y", "n", "n", "n", Nothing, True)
                    If ds.Tables("CUS_tShrAcctMst").Rows(0)("WhetherRepatriate") = "Yes" Then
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
            ElseIf strType = "HideMemDet" Then
                ' Every member control gets its row hidden here while staying enabled;
                ' TTFTXTConstituent gets no row in this layout, unlike in the Mem layouts.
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

#Region "Property"

    ''' <summary>
    ''' Every FuncGetXMLString call in this class receives this value, so it has to be set before
    ''' any entry method parses a request.
    ''' </summary>
    Public Property ScrXmlSchema() As String
        Get
            ScrXmlSchema = _ScrXmlSchema
        End Get
        Set(ByVal Value As String)
            _ScrXmlSchema = Value
        End Set
    End Property
    ''' <summary>
    ''' Caption XML read by FnReadCaption to name the field in V002 messages, and passed to objBL by
    ''' FnFetchFrmDB.
    ''' </summary>
    Public Property ScrXmlCaption() As String
        Get
            ScrXmlCaption = _ScrXmlCaption
        End Get
        Set(ByVal Value As String)
            _ScrXmlCaption = Value
        End Set
    End Property
#End Region

    ''' <summary>
    ''' Returns the next number for Purpose. When GetCurrentValue returns "", the sequence is
    ''' initialised first and the next value is taken with strPrefx and strSuffx; otherwise it is
    ''' taken with strlocation and without the prefix and suffix. The result is the Value column of
    ''' the first row of the returned XML.
    ''' </summary>
    Public Function FnSeqNoGen(ByVal strUnqID As String, ByVal Purpose As String, ByVal strlocation As String, Optional ByVal strPrefx As String = "", Optional ByVal strSuffx As String = "") As String

        Try
            Dim initNo As String
            Dim StrReturn As String
            With objseq
                initNo = .GetCurrentValue(strUnqID, Purpose, "")
                If initNo = "" Then
                    .InitializeSeqProperties(strUnqID, Purpose, 1, 1, "", "", 1, "", "", "", "", 0)
                    StrReturn = .GetNextValue(strUnqID, Purpose, strPrefx, strSuffx, "")
                    FnSeqNoGen = objTDll.FnXMLToDS(StrReturn, "").Tables(0).Rows(0)("Value")
                    Exit Function
                Else
                    StrReturn = .GetNextValue(strUnqID, Purpose, strlocation)
                    FnSeqNoGen = objTDll.FnXMLToDS(StrReturn, "").Tables(0).Rows(0)("Value")
                    Exit Function
                End If
            End With
        Catch ex As Exception
            Throw
        End Try

    End Function


    ''' <summary>
    ''' Writes one control-state row into TBLOMTASK. With IsNewDataRow True the index becomes the
    ''' row count and a row is added, so each call appends: a table holding only the blank row from
    ''' FntaskMember gets the new values at index 1, and row 0 stays blank. With False the last row
    ''' is overwritten. A flag left as Nothing, and a focus id that is Nothing or "", is written as
    ''' "".
    ''' </summary>
    Public Function FnTaskGroup(ByRef dsTask As DataSet, ByVal CtlID As String, Optional ByVal yRnEnable As Char = Nothing, Optional ByVal yRnVisible As Char = Nothing, Optional ByVal yRnReadOnly As Char = Nothing, Optional ByVal yRnRowHide As Char = Nothing, Optional ByVal yRnClearCtl As Char = Nothing, Optional ByVal FocusToCtlID As String = Nothing, Optional ByVal IsNewDataRow As Boolean = False)

        Try
            Dim i As Integer
            i = dsTask.Tables("TBLOMTASK").Rows.Count - 1
            If IsNewDataRow = True Then
                i = i + 1
                If dsTask.Tables("TBLOMTASK").Rows.Count <= i Then
                    Dim drTask As DataRow
                    drTask = dsTask.Tables("TBLOMTASK").NewRow
                    dsTask.Tables("TBLOMTASK").Rows.Add(drTask)
                End If
            End If
            dsTask.Tables("TBLOMTASK").Rows(i)("CTLID") = CtlID
            If Not yRnEnable = Nothing Then
                dsTask.Tables("TBLOMTASK").Rows(i)("ENABLE") = yRnEnable
            Else
                dsTask.Tables("TBLOMTASK").Rows(i)("ENABLE") = ""
            End If
            If Not yRnVisible = Nothing Then
                dsTask.Tables("TBLOMTASK").Rows(i)("VISIBLE") = yRnVisible
            Else
                dsTask.Tables("TBLOMTASK").Rows(i)("VISIBLE") = ""
            End If
            If Not yRnReadOnly = Nothing Then
                dsTask.Tables("TBLOMTASK").Rows(i)("READONLY") = yRnReadOnly
            Else
                dsTask.Tables("TBLOMTASK").Rows(i)("READONLY") = ""
            End If
            If Not yRnRowHide = Nothing Then
                dsTask.Tables("TBLOMTASK").Rows(i)("ROWHIDE") = yRnRowHide
            Else
                dsTask.Tables("TBLOMTASK").Rows(i)("ROWHIDE") = ""
            End If
            If Not yRnClearCtl = Nothing Then
                dsTask.Tables("TBLOMTASK").Rows(i)("CLEARCTL") = yRnClearCtl
            Else
                dsTask.Tables("TBLOMTASK").Rows(i)("CLEARCTL") = ""
            End If
            If Not FocusToCtlID = Nothing Then
                dsTask.Tables("TBLOMTASK").Rows(i)("FOCUSTOCTRL") = FocusToCtlID
            Else
                dsTask.Tables("TBLOMTASK").Rows(i)("FOCUSTOCTRL") = ""
            End If


        Catch ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Takes the next value for the purpose and branch and hands it back through SetNextValue; when
    ''' that reports a Changed value other than "0", its Value is used instead. With no table or no
    ''' row in the first result nothing is assigned, so the function returns Nothing.
    ''' </summary>
    Private Function FnSetAutoNum(ByVal strUnqID As String, ByVal strPurpose As String, ByVal strBrID As String)
        Try
            Dim dS As New DataSet
            Dim dsSeq As New DataSet
            Dim StrId As String
            With objseq
                dS = objTDll.FnXMLToDS(.GetNextValue(strUnqID, strPurpose, strBrID), "")
                If dS.Tables.Count > 0 Then
                    If dS.Tables(0).Rows.Count > 0 Then
                        StrId = dS.Tables(0).Rows(0)("Value")
                        dsSeq = objTDll.FnXMLToDS(.SetNextValue(strUnqID, StrId, strPurpose, "", strBrID), "")
                        If dsSeq.Tables(0).Rows(0)("Changed") <> "0" Then
                            StrId = dsSeq.Tables(0).Rows(0)("Value")
                        End If
                        Return StrId
                    End If
                End If
            End With
        Catch ex As Exception
            Throw
        Finally
        End Try
    End Function


    ''' <summary>
    ''' Reads the next value for the purpose using the field StrBrId as branch, so a method that
    ''' sets StrBrId has to run first; it does not call SetNextValue. With no rows it returns
    ''' Nothing, and with no tables Tables(0) throws.
    ''' </summary>
    Private Function FnGetAutoNum(ByVal strUnqID As String, ByVal strPurpose As String)
        Try
            Dim dS As New DataSet
            Dim dsSeq As New DataSet
            Dim StrId As String
            With objseq
                dS = objTDll.FnXMLToDS(.GetNextValue(strUnqID, strPurpose, StrBrId), "")
                If dS.Tables(0).Rows.Count > 0 Then
                    StrId = dS.Tables(0).Rows(0)("Value")
                    Return StrId
                End If
            End With
        Catch ex As Exception
            Throw
        Finally
        End Try
    End Function

    ''' <summary>
    ''' Builds attribute-format XML for an item record: the ITEMDET table of strAddsXml gets
    ''' approval columns for the tag, then creator and date for every tag. NC, GC and A ask
    ''' FnChkApprv, and "0" marks the record approved by "Auto". On any other result NC and GC stay
    ''' pending with SENDTOEDIT "Y", while A still sets APPROVE "Y". MC only records who modified
    ''' the record and when.
    ''' </summary>
    Private Function FnAssignAddsToDS(ByVal Purp As String, ByVal KeyFldID As String, ByVal SubID As String, ByVal strAddsXml As String, ByVal AccessdDt As String, ByVal AccessdBy As String, ByVal Oprtn As String) As String
        Try
            Dim ds As New DataSet
            Dim Addrs As New DataTable
            Dim inti As Integer
            Dim RetStr(2) As String
            Dim StrXMLAdd As String
            ds = objTDll.FnXMLToDS(strAddsXml, "")
            If Oprtn = "NC" Or Oprtn = "GC" Then
                RetStr = objuna.FnChkApprv(strUnqID, StrMnuId)
                If RetStr(0) = "0" Then
                    FnAssignToDS(ds, "LSTAPPRVDBY", "Auto", "ITEMDET")
                    FnAssignToDS(ds, "LSTAPPRVDDT", AccessdDt, "ITEMDET")
                    FnAssignToDS(ds, "APPROVE", "Y", "ITEMDET")
                    FnAssignToDS(ds, "REJECT", "N", "ITEMDET")
                    FnAssignToDS(ds, "SENDTOEDIT", "N", "ITEMDET")
                Else
                    ' Empty values still add the columns through FnAssignToDS but write nothing
                    ' into them.
                    FnAssignToDS(ds, "LSTAPPRVDBY", "", "ITEMDET")
                    FnAssignToDS(ds, "LSTAPPRVDDT", "", "ITEMDET")
                    FnAssignToDS(ds, "APPROVE", "N", "ITEMDET")
                    FnAssignToDS(ds, "REJECT", "", "ITEMDET")
                    FnAssignToDS(ds, "SENDTOEDIT", "Y", "ITEMDET")
                End If
                FnAssignToDS(ds, "PURPOSE", Purp, "ITEMDET")
                FnAssignToDS(ds, "ID", KeyFldID, "ITEMDET")
                FnAssignToDS(ds, "SUBID", SubID, "ITEMDET")
            ElseIf Oprtn = "MC" Then
                FnAssignToDS(ds, "LSTMODBY", AccessdBy, "ITEMDET")
                FnAssignToDS(ds, "LSTMODDT", AccessdDt, "ITEMDET")
            ElseIf Oprtn = "A" Then
                RetStr = objuna.FnChkApprv(strUnqID, StrMnuId)
                If RetStr(0) = "0" Then
                    FnAssignToDS(ds, "LSTAPPRVDBY", "Auto", "ITEMDET")
                    FnAssignToDS(ds, "LSTAPPRVDDT", AccessdDt, "ITEMDET")
                    FnAssignToDS(ds, "APPROVE", "Y", "ITEMDET")
                    FnAssignToDS(ds, "REJECT", "N", "ITEMDET")
                    FnAssignToDS(ds, "SENDTOEDIT", "N", "ITEMDET")
                Else
                    FnAssignToDS(ds, "APPROVE", "Y", "ITEMDET")
                    FnAssignToDS(ds, "REJECT", "N", "ITEMDET")
                    FnAssignToDS(ds, "SENDTOEDIT", "N", "ITEMDET")
                End If
                FnAssignToDS(ds, "PURPOSE", Purp, "ITEMDET")
                FnAssignToDS(ds, "ID", KeyFldID, "ITEMDET")
                FnAssignToDS(ds, "SUBID", SubID, "ITEMDET")
            End If
            FnAssignToDS(ds, "CRTDBY", AccessdBy, "ITEMDET")
            FnAssignToDS(ds, "CRTDDT", AccessdDt, "ITEMDET")
            StrXMLAdd = objTDll.FnXMLInAttrFrmt(ds)
            Return StrXMLAdd
        Catch ex As Exception
            Throw
        End Try
    End Function


    ''' <summary>
    ''' TblNumber is a String, so Tables(TblNumber) looks a table up by name: the default "0" means
    ''' a table named "0", not the first table. A new column gets ItmVal in every row; an existing
    ''' one only in the row at the field inti. An empty ItmVal writes nothing.
    ''' </summary>
    Private Function FnAssignToDS(ByRef DSet As DataSet, ByVal ItmName As String, ByVal ItmVal As String, Optional ByVal TblNumber As String = "0")
        Try
            Dim i As Integer
            If Not DSet.Tables(TblNumber).Columns.Contains(ItmName) Then
                DSet.Tables(TblNumber).Columns.Add(ItmName, System.Type.GetType("System.String"))
                For i = 0 To DSet.Tables(TblNumber).Rows.Count - 1
                    If Not ItmVal = "" Then
                        DSet.Tables(TblNumber).Rows(i)(ItmName) = ItmVal.ToString
                    End If
                Next i
            Else
                If Not ItmVal = "" Then
                    DSet.Tables(TblNumber).Rows(inti)(ItmName) = ItmVal.ToString
                End If
            End If
        Catch ex As Exception
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Adds the column without checking, so a column of that name already in the first table makes
    ''' Add throw; only row 0 is written, and that row must exist.
    ''' </summary>
    Private Function FnAssignToDSAdd(ByRef DSet As DataSet, ByVal ItmName As String, ByVal ItmVal As String)
        Try
            DSet.Tables(0).Columns.Add(ItmName, System.Type.GetType("System.String"))
            DSet.Tables(0).Rows(0)(ItmName) = ItmVal.ToString
        Catch ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Works like FnAssignToDS, but finds the column by comparing names in a loop and writes the
    ''' value into every row whether the column is new or not. An empty value writes nothing, and
    ''' the table is again looked up by name.
    ''' </summary>
    Private Function FnAssignToDSApp(ByRef DSet As DataSet, ByVal strItmName As String, ByVal strItmVal As String, Optional ByVal StrTblNum As String = "0")
        Try
            Dim i As Integer
            Dim chkcol As Boolean = False
            For i = 0 To DSet.Tables(StrTblNum).Columns.Count - 1
                If DSet.Tables(StrTblNum).Columns(i).ColumnName = strItmName Then
                    chkcol = True
                    Exit For
                End If
            Next
            If chkcol = False Then
                DSet.Tables(StrTblNum).Columns.Add(strItmName, System.Type.GetType("System.String"))
            End If
            For i = 0 To DSet.Tables(StrTblNum).Rows.Count - 1
                If Not strItmVal = "" Then
                    DSet.Tables(StrTblNum).Rows(i)(strItmName) = strItmVal.ToString
                End If
            Next
        Catch ex As Exception
            Throw
        Finally
        End Try
    End Function
End Class
End Namespace
