Imports System.Data.SqlClient
Imports System.Data.SqlDbType
Imports TTDataAccess.FRW.TTDataAccess
Imports WELNONOFRW.FRW.TTStrManip
Imports WELNONO.INTACCTS.BL
Imports DAL_Address
Imports WELNONOFRW.FRW.TTSeqCreator
Imports WELNONOFRW.FRW.TTDraft
Imports WELNONO.DAL_WELNONO
Imports WELNONOFRW.FRW.TTXMLMessage
Imports WELNONOFRW.FRW.TTDeveloper
Imports WELNONO.INTACCTS.DAL
Imports WELNONO.WELNONOGEN
Imports WELNONOFRW.FRW.TTUnAuthorized
Imports DAL_PC
Imports WELNONOFRW.FRW.CBS_Config


Namespace OM_INTACCTS
''' <summary>
''' Business logic for the arbitration screen. Public entry points take the screen XML and return a
''' String array: slot 0 holds the status, where "-1" means success and "0" failure, and slot 1
''' holds the response XML. Every call overwrites class-level fields such as strUnqID, dsRtn, StrRet
''' and strerrmsg, so one instance serves only one request at a time.
''' </summary>
Public Class OM_Arbitration
    Private objBbkConfig As New WELNONOFRW.FRW.CBS_Config.CBS_Config
    Private _ParentMnuId As String
    Private objBL As New BL_ChngAcctStatus
    Private objdraft As New DAL_Draft
    Private objdal As New clsDAL_Arbitration
    Private ObjWELNONO As New WELNONO.DAL_WELNONO.clsWELNONO
    Private _ScrXmlSchema As String
    Private _ParentXML As String
    Private strScrChangXML As String
    Private objTDll As New WELNONOFRW.FRW.TTDeveloper.StrManip
    Private objTheDll As New WELNONOFRW.FRW.TTDeveloper.StrManip
    Private _ScrXmlCaption As String
    Private _ParentScrId As String
    Private objWELNONOGEN As New clsWELNONOGEN
    Private objXMLMsg As New clsXMLMessage
    Private objtxn As New TTDataAccess.FRW.TTDataAccess.DAComCon
    Private objsys As New WELNONO.DAL_WELNONO.clsWELNONO
    Private objseq As New WELNONOFRW.FRW.TTSeqCreator.DAComCon_SeqCreator
    Private objuna As New WELNONOFRW.FRW.TTUnAuthorized.TTUnAuthorized
    Private objBSGen As New WELNONO.WELNONOGEN.clsWELNONOGEN
    Private objadd As New DAL_Address
    Private objBSyGen As New WELNONO.WELNONOGEN.clsWELNONOGEN
    Private objUnAuth As New WELNONOFRW.FRW.TTUnAuthorized.TTUnAuthorized
    Private strCrtdBy As String
    Private StrMnuId As String
    Private strerrmsg1 As String
    Private ColnEntVar() As Collection
    Private SelectedItems As String
    Private StrChrgId As String
    Private strapprove As String
    Private strPKID As String
    Private StrBrId As String
    Private strchecksum As String
    Private StrCommitFld As String
    Private stradd As String
    Private strCrtdDtTime As String
    Private strerrmsg As String
    Private strlang As String
    Private strTblName As String
    Private strOPRTN As String
    Private strUnqID As String
    Private Strpurpose As String
    Private strScrMnVal As String
    Private strMsgID As String
    Private StrFldNm As String
    Private StrtblNm As String
    Private mode As String
    Private strconn As String
    Private strPrdId As String
    Private StrDispFld As String
    Private strSellerCode As String
    Private StrFundCode As String
    Private strFundName As String
    Private StrName As String
    Private strFundDetail As String
    Private strAcctID As String
    Private StrFundType As String
    Private StrLockInType As String
    Private strInvestmentType As String
    Private strQuantity As String
    Private StrBuyDate As String
    Private StrNAVPrice As String
    Private StrBrokerageamt As String
    Private StrNetRate As String
    Private StrSTT As String
    Private StrTotalValue As String
    Private StrVoucherDate As String
    Private StrVoucherNo As String
    Private strOPNo As String
    Private StrChequeNo As String
    Private strBankAccount As String
    Private strBroker As String
    Private StrAccountId As String
    Private AccountID As String
    Private StrGuranteePeriod As String
    Private StrDateofinstall As String
    Private StrGLHeadId As String
    Private StrMsgParam As String
    Private strscreenxml As String
    Private StrOprBrId As String
    Private strtxnflag As String
    Private strScrID As String
    Private tranmode1 As Boolean
    Private tranmode2 As Boolean

    Private dsRtn As New DataSet
    Private dsBy As New DataSet
    Private ds As New DataSet
    Private DsSel As New DataSet
    Private dss As New DataSet
    Private dsdraft As New DataSet
    Private dsChrgTmp As New DataSet
    Private dsnew As New DataSet
    Private DsObj As New DataSet
    Private dsAddRef As New DataSet
    Private dsAdd As New DataSet
    Private dsDesc As New DataSet
    Private dssnew As New DataSet
    Private dssupd As New DataSet
    Private dsreturn As New DataSet

    Private DRW As DataRow
    Private dradd As DataRow

    Private StrRet(2) As String
    Private StrUnRet(2) As String
    Private StrAddRet(2) As String
    Private StrRetLcl(2) As String
    Private strChargeID(2) As String
    Private Ret(2) As String
    Private RetDesc(2) As String
    Private strLclRet(2) As String
    Private strAppRet(2) As String
    Private StrSelChkLstItems() As String
    Private inti As Integer
    Private IntVald As Integer
    Private strScrMVal As String
    Private stropbrid As String
    Private strUsrID As String


    ''' <summary>
    ''' Builds the initial screen XML from the request. The status slot is always "-1".
    ''' </summary>
    Public Function FnInitPage(ByVal strXml As String, Optional ByVal AllowOverride As Boolean = False) As String()
        ' Unlike the other entry points, FnInitPage opens no connection and begins no transaction,
        ' so it has nothing to close. It only parses the request and hands it straight back.
        Try
            Dim dsInit As New DataSet
            Dim strInit(2) As String
            dsInit.DataSetName = "DETAIL"
            ' dsInit only receives the parsed request. The call also sets strconn, strUnqID,
            ' strOPRTN and the other event fields on the instance, although this method opens no
            ' connection with them.
            FnAssgnEvToStr(strXml, ColnEntVar, dsInit)
            ' The request is parsed twice. FnAssgnEvToStr reads it into dsInit for the event
            ' values, and this call fills dsRtn, which becomes the response.
            objXMLMsg.FuncGetXMLString(strXml, ColnEntVar, dsRtn, strerrmsg, _ScrXmlSchema)
            ' OprBrID in the response comes from the evBrId event value and replaces whatever the
            ' request carried.
            dsRtn.Tables("TBLCONTROL").Rows(0)("OprBrID") = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evBrId") 'opbrid
            ' "-1" is this class's success status, and it is set without any check because nothing
            ' here touches the database.
            strInit(0) = "-1"
            ' The response is the request as parsed into dsRtn, with OprBrID replaced and
            ' ColnEntVar written back through FuncSetXMLString.
            strInit(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg)
            Return strInit
        Catch
            Throw
        End Try
    End Function
    Public Property ParentScrId() As String
        Get
            Return _ParentScrId
        End Get
        Set(ByVal Value As String)
            _ParentScrId = Value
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
    ''' Reads the event values shared by every entry point and derives strUnqID from them. The
    ''' parsed request lands in DS.
    ''' </summary>
    Private Function FnAssgnEvToStr(ByVal strXML As String, ByRef Coln() As Collection, ByRef DS As DataSet)
        Try
            ' ColnEntVar has to be filled first, because every FnRtnEntColValue read below looks
            ' its key up in that collection. Without this call they would read the previous
            ' request's values.
            objXMLMsg.FuncGetXMLString(strXML, ColnEntVar, DS, strerrmsg, _ScrXmlSchema)
            ' strconn is read here so that any caller can open a connection under strUnqID
            ' immediately after this call, with no further setup.
            strconn = objBbkConfig.GetCnStr
            StrMnuId = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evMnuId")
            strCrtdBy = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evUsrId")
            strCrtdDtTime = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evDateTime")
            strlang = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evUsrBrwLang")
            strOPRTN = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evOprtnTag")
            ' StrOprBrId is read from Coln, the collection passed in, while the other values come
            ' from ColnEntVar. Every caller in this class passes ColnEntVar itself, so both reads
            ' see the same event values.
            StrOprBrId = objWELNONOGEN.FnRtnEntColValue(Coln, "evBrID")
            strScrID = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evScrId")
            ' strUnqID is the key objtxn uses to track the connection and the transaction, so
            ' every call within one request must pass the same value. Example: user "AB", menu
            ' "M7" and time "12 30" give "ABM712 30", which is stored as "ABM71230" once spaces
            ' are removed.
            strUnqID = strCrtdBy & StrMnuId & strCrtdDtTime
            strUnqID = Replace(strUnqID, " ", "")
        Catch ex As Exception
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Saves, modifies, authorises or rejects an arbitration entry according to evOprtnTag. All
    ''' database work for one request runs on the connection keyed by strUnqID. The Finally block
    ''' turns StrRet(0) into commit or rollback, so every branch must leave "-1" there only when all
    ''' of its required steps succeeded. Slot 1 carries dsRtn and the accumulated messages back to
    ''' the screen.
    ''' </summary>
    Public Function FnSetToDB(ByVal strXml As String, ByVal AllowOverride As String) As String()
        Try
            Dim strTmp(2) As String
            Dim ds1 As DataSet 'Parent
            Dim ds3 As DataSet 'Child

            Dim j, flag As Integer
            Dim strAutoNum As String
            Dim strLsfID As String
            Dim strLoanID As String
            Dim strDeducAcctID As String
            Dim strParamXml As String
            Dim strParamOutXml As String
            Dim strChnglog As String
            Dim strPType As String
            Dim strLsoNo As String
            Dim strRowSL As String
            Dim strScrOPNo As String
            Dim StrChlNo As String
            Dim strFndNo As String
            Dim strFNname As String
            Dim ds2 As New DataSet
            Dim ds4 As New DataSet
            Dim strChnglogCr As String
            Dim strChnglogDr As String
            Dim strParamDescXml As String
            Dim strParamOutDescXml As String
            Dim strAccruedDraft As String
            Dim StrDrawdate As String
            Dim strAccruedBenefit As String
            Dim strAccrBenDesc As String
            Dim strAccruedExpenses As String
            Dim strAccExpDesc As String
            Dim strAcctBrId As String
            Dim strAcctPrdId As String
            Dim strAcctAccId As String
            Dim strAcctLsfId As String
            Dim strInstNo As String
            Dim strTotdrawingamount As String
            Dim strTransType As String
            Dim strDraw As String
            Dim strToAccs As String
            Dim strTransAmt As String
            Dim strParticular As String
            Dim strGLID As String
            Dim strAddDetlInd As String
            Dim strFlag As String
            Dim StrPayAmt As String
            Dim StrGST As String
            Dim strWithAmount As String
            Dim strFDAcctNumber As String
            Dim strFDis As String
            Dim strExInt As String
            Dim strACInterest As String
            Dim strDCInterest As String
            Dim strGrdCoBorrower_GrdXml As String
            Dim strGrdDisburseDetl_GrdXml As String
            Dim strGrdMortDetl_GrdXml As String
            Dim strGrdPropertyDetl_GrdXml As String
            Dim strFAM_ArbitationMP_GrdXml As String
            Dim strFAM_TTMLAcctTrans_GRDXML As String
            Dim strFAM_TLoanAppl_Coborrowers_GrdXml As String
            Dim StrCoBorrowerName As String
            ds1 = New DataSet()
            ds3 = New DataSet()
            strFlag = "0"
            StrCommitFld = "-1"
            ' This must run first. It sets strUnqID, strconn, strOPRTN and the other event fields
            ' read below. It also parses the request into the class-level ds, whose XML the NC/GC
            ' branch files as the pending record.
            Call FnAssgnEvToStr(strXml, ColnEntVar, ds)
            ' dsRtn is filled from the same request as ds. The save, the update and the response
            ' all work from dsRtn, while ds is used only as the NC/GC pending record.
            objXMLMsg.FuncGetXMLString(strXml, ColnEntVar, dsRtn, strerrmsg, _ScrXmlSchema)
            strUsrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evUsrId")
            ' These reads expect TBLCONTROLDEF and TBLCONTROL to hold a first row. A DBNull in any
            ' of these fields throws InvalidCastException on conversion to String.
            strPKID = dsRtn.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID")
            ' strScrMnVal, StrDispFld and strScrOPNo come from the opno column of whichever table
            ' is first in dsRtn, while strOPNo below comes from TBLCONTROL. DataRow looks columns
            ' up without regard to case, so "opno" and "OPNo" both resolve to the same column.
            strScrMnVal = dsRtn.Tables(0).Rows(0)("opno")
            StrDispFld = dsRtn.Tables(0).Rows(0)("opno")
            strTblName = dsRtn.Tables(0).TableName
            strScrOPNo = dsRtn.Tables(0).Rows(0)("OPNo")
            ' _ParentMnuId receives evScrId here, which replaces any value set through the
            ' ParentMnuId property. The parent menu used by the pending-record calls is therefore
            ' the screen ID of the request. An empty evScrId skips the parent filing in NC and GC,
            ' and sends MC straight to its own-menu filing.
            _ParentMnuId = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evScrId")
            ' strLsoNo holds evUsrId and strRowSL holds evLogDt. Both are passed to FnInsertUnAuth
            ' in NC, GC and MC.
            strLsoNo = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evUsrId")
            strRowSL = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evLogDt")
            ' BrID, PrdID, AcctID and OPNo from TBLCONTROL form the key for the save, update and
            ' approval calls. StrBrId stays set on the instance after this request, and
            ' FnGetAutoNum later reads it as its location.
            StrBrId = dsRtn.Tables("TBLCONTROL").Rows(0)("BrID")
            strPrdId = dsRtn.Tables("TBLCONTROL").Rows(0)("PrdID")
            strAcctID = dsRtn.Tables("TBLCONTROL").Rows(0)("AcctID")
            strOPNo = dsRtn.Tables("TBLCONTROL").Rows(0)("OPNo")
            ' The connection is opened for every operation. A transaction is begun only inside the
            ' branches below.
            tranmode1 = objtxn.FuncCreateConnection(strUnqID, strconn)
            ' strOPRTN selects the action: NC and GC save a new entry, MC modifies, A authorises
            ' and R rejects. NC, GC, MC, A and R each begin a ReadCommitted transaction on the
            ' connection opened above.
            If strOPRTN = "NC" Or strOPRTN = "GC" Then
                tranmode2 = objtxn.FuncBeginTransaction(strUnqID, TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.ReadCommitted)
                If _ParentMnuId <> "" Then
                    Ret = objuna.FnFetchFrmUnAuth(strUnqID, _ParentMnuId, strScrMnVal, StrOprBrId)
                    If Ret(0) = "0" Then
                        ' The pending entry is filed under the parent menu only when
                        ' FnFetchFrmUnAuth returns "0". The stored payload is ds, which holds the
                        ' request as parsed by FnAssgnEvToStr, not dsRtn.
                        Ret = objuna.FnInsertUnAuth(strUnqID, _ParentMnuId, strScrMnVal, StrOprBrId, StrDispFld, strLsoNo, strRowSL, ds.GetXml())
                    End If
                End If

                strParticular = "Y"
                ' FuncINV_sArbitation receives the four key fields separately and the whole of
                ' dsRtn as XML in one argument.
                strLclRet = objdal.FuncINV_sArbitation(strUnqID, StrBrId, strPrdId, strAcctID, strOPNo, dsRtn.GetXml())

                ' A "0" status from the save marks failure: E001 is reported, and StrRet(0) = "0"
                ' makes the Finally block roll back. Any other status counts as success and
                ' commits.
                If strLclRet(0) = "0" Then
                    ' The E001 text is read from the resource file in the user's browser language
                    ' (strlang). FuncAppendMessage then adds it to strerrmsg with the type ERROR.
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "E001", "ERROR", objTDll.FNReadResource("E001", strlang, "MSG"), "")

                    StrRet(0) = "0"
                Else
                    ' On success only P006 is added. The XML the save returns in strLclRet(1) is
                    ' not merged into the response.
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P006", "Process", objTDll.FNReadResource("P006", strlang, "MSG"), "")
                    StrRet(0) = "-1"
                End If


                ' The response is serialised here and again after the branch chain. dsRtn and
                ' strerrmsg do not change in between, so both calls give the same XML.
                StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg)

            ElseIf strOPRTN = "MC" Then
                tranmode2 = objtxn.FuncBeginTransaction(strUnqID, TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.ReadCommitted)
                ' strParamXml is dsRtn in FnDSToXML form. It is what this branch files as the
                ' pending record, whereas NC/GC files ds.GetXml(). strParamOutXml holds the same
                ' string.
                strParamXml = objTDll.FnDSToXML(dsRtn)
                strParamOutXml = objTDll.FnDSToXML(dsRtn)
                'Insert record to Unauthorized Table if parent menuid  
                If _ParentMnuId <> "" Then
                    ' Pending records under this screen's menu and OPNo are removed first, and
                    ' then the modified data is filed again.
                    strLclRet = objuna.FnDelUnAuthRecs(strUnqID, StrMnuId, strScrMnVal, strlang)
                    strLclRet = objUnAuth.FnFetchFrmUnAuth(strUnqID, _ParentMnuId, strScrMnVal, StrOprBrId)
                    If strLclRet(0) = "0" Then
                        ' Each FnInsertUnAuth here receives strScrOPNo, strUsrID and strRowSL
                        ' along with the menu, opno and branch. MC files the modified dsRtn rather
                        ' than the originally parsed request.
                        strLclRet = objUnAuth.FnInsertUnAuth(strUnqID, _ParentMnuId, strScrMnVal, StrOprBrId, strScrOPNo, strUsrID, strRowSL, strParamXml)
                        ' When the insert under the parent menu returns "-1", the same XML is also
                        ' filed under this screen's own menu. When the parent fetch does not
                        ' return "0", it is filed under the own menu only.
                        If strLclRet(0) = "-1" Then
                            strLclRet = objUnAuth.FnInsertUnAuth(strUnqID, StrMnuId, strScrMnVal, StrOprBrId, strScrOPNo, strUsrID, strRowSL, strParamXml)
                            If strLclRet(0) <> "-1" Then
                                strAutoNum = "0"
                            End If
                        Else
                            strAutoNum = "0"

                        End If
                    Else
                        strLclRet = objUnAuth.FnInsertUnAuth(strUnqID, StrMnuId, strScrMnVal, StrOprBrId, strScrOPNo, strUsrID, strRowSL, strParamXml)
                        If strLclRet(0) <> "-1" Then
                            strAutoNum = "0"
                        End If
                    End If
                Else
                    strLclRet = objUnAuth.FnInsertUnAuth(strUnqID, StrMnuId, strScrMnVal, StrOprBrId, strScrOPNo, strUsrID, strRowSL, strParamXml)
                    If strLclRet(0) <> "-1" Then
                        strAutoNum = "0"
                    End If
                End If

                ' Only the outcome of this update sets StrRet(0). The results of the
                ' pending-record calls above do not decide whether the transaction is committed or
                ' rolled back.
                strLclRet = objdal.FuncINV_sUpdArtiBition(strUnqID, StrBrId, strPrdId, strAcctID, strOPNo, dsRtn.GetXml())
                strXml = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg)

                ' A "-1" from the update gives P001 and a commit. Any other status gives E001 and
                ' a rollback, even if the pending-record calls above succeeded.
                If strLclRet(0) = "-1" Then
                    StrRet(0) = "-1"
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P001", "PROCESS", objTheDll.FNReadResource("P001", strlang, "MSG"), "")
                Else
                    StrRet(0) = "0"
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "E001", "ERROR", objTDll.FNReadResource("E001", strlang, "MSG"), "")
                End If
                StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg)

            ElseIf strOPRTN = "A" Then          'Authorize
                strPKID = dsRtn.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID")
                tranmode2 = objtxn.FuncBeginTransaction(strUnqID, TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.ReadCommitted)
                strtxnflag = "Y"
                ' FnApprove's status selects the message. "1" runs the approval posting, "2" gives
                ' P014, "3" P007, "4" V040 and "5" P008. In this branch only status "1" with P003
                ' leaves StrRet(0) at "-1", so nothing else leads to a commit.
                strAppRet = objuna.FnApprove(strUnqID, StrMnuId, strScrMnVal, StrOprBrId, strCrtdBy, strCrtdDtTime)
                Dim strflg As String = "N"
                Dim strtrnfound As String = "Y"
                If strAppRet(0) = "1" Then
                    ' The approval posting receives only the key fields, not the screen XML.
                    ' Whatever the screen sent in its other fields is therefore not part of the
                    ' posting.
                    strLclRet = objdal.FuncFAM_sPurchaseAPP(strUnqID, StrBrId, strPrdId, strAcctID, strOPNo)
                    If strLclRet(0) = "-1" Then
                        ' After a successful posting the pending entry is removed and StrRet(0)
                        ' becomes "-1". strLclRet then holds the FnDeleteUnAuth result, so the
                        ' check below shows P003 only when both the posting and the removal
                        ' returned "-1", and E014 otherwise.
                        strLclRet = objuna.FnDeleteUnAuth(strUnqID, StrMnuId, strScrMnVal, StrOprBrId)
                        StrRet(0) = "-1"
                    End If
                    If strLclRet(0) = "-1" Then
                        strMsgID = "P003"
                    Else
                        strMsgID = "E014"
                    End If
                ElseIf strAppRet(0) = "2" Then
                    ' Status "2" sets strLclRet(0) to "-1", but the check below still sets
                    ' StrRet(0) to "0", because strAppRet(0) is not "1". P014 is shown and the
                    ' transaction rolls back.
                    strMsgID = "P014"
                    strLclRet(0) = "-1"
                ElseIf strAppRet(0) = "3" Then
                    strMsgID = "P007"
                ElseIf strAppRet(0) = "4" Then
                    strMsgID = "V040"
                ElseIf strAppRet(0) = "5" Then
                    strMsgID = "P008"
                End If

                ' Trace: FnApprove "1", posting "-1" and removal "-1" leave StrRet(0) at "-1",
                ' P003 is shown and the transaction commits. FnApprove "1" with posting "0" skips
                ' the removal and keeps strLclRet(0) at "0", so E014 is shown and this check sets
                ' "0". FnApprove "3" gives P007 and "0".
                If strAppRet(0) <> "1" OrElse strLclRet(0) <> "-1" Then StrRet(0) = "0"
                ' strMsgID is a class field, so the resource lookup uses the code that the
                ' matching branch above assigned. Each message is appended with the type
                ' "Process", including V040 and E014.
                strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, strMsgID, "Process", objTDll.FNReadResource(strMsgID, strlang, "MSG"), "")
            ElseIf strOPRTN = "R" Then
                tranmode2 = objtxn.FuncBeginTransaction(strUnqID, TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.ReadCommitted)
                strParamXml = objTDll.FnDSToXML(dsRtn)
                ' A rejection status of "0" reports E001 and rolls back. A status of "-1" removes
                ' the pending records, and the commit then depends on that removal also returning
                ' "-1". P004 is reported however the removal ends.
                strLclRet = objdal.FnRejectARCReg(strUnqID, strOPNo)

                If strLclRet(0) = "0" Then
                    StrRet(0) = "0"
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "E001", "Error", objTDll.FNReadResource("E001", strlang, "MSG"), "")

                ElseIf strLclRet(0) = "-1" Then
                    Dim arrDelUnAuthRecs(3) As String
                    ' FnDelUnAuthRecs is keyed by this screen's own menu and the opno value, the
                    ' same call MC makes before refiling. It runs inside the transaction begun
                    ' above, so a rollback covers the rejection as well.
                    arrDelUnAuthRecs = objuna.FnDelUnAuthRecs(strUnqID, StrMnuId, strScrMnVal, strlang)
                    If arrDelUnAuthRecs(0) = "-1" Then
                        StrRet(0) = "-1"
                    Else
                        StrRet(0) = "0"
                    End If

                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P004", "Process", objTDll.FNReadResource("P004", strlang, "MSG"), "")
                End If
                StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg)
                ' Returning here still runs the Finally block, which commits or rolls back by
                ' StrRet(0) and closes the connection.
                Return StrRet
            End If


            ' The create, modify and authorise paths end here. R has already returned.
            strScrChangXML = objTDll.FnDSToXML(dsRtn)
            StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg)
            Return StrRet
        Catch ex As Exception
            ' An exception marks failure before it is rethrown, so the Finally block rolls back
            ' rather than committing work that may be only partly done.
            StrRet(0) = "0"
            Throw
        Finally
            ' The transaction opened under strUnqID is committed only when StrRet(0) is "-1" on
            ' exit, and rolled back for any other value. In this class "-1" is the success status
            ' and "0" the failure status, so each branch signals its outcome by what it leaves in
            ' StrRet(0).
            If StrRet(0) = "-1" Then
                objtxn.FuncCommitTransaction(strUnqID)
            Else
                objtxn.FuncRollbackTransaction(strUnqID)
            End If
            ' Closing comes after commit or rollback on every exit: the normal return, the R early
            ' return and a rethrown exception.
            objtxn.FuncCloseConnection(strUnqID)
        End Try
    End Function
    ''' <summary>
    ''' Collects the child-approval errors that FnCusChkBOChildApproval reports for the account and
    ''' appends each one to strerrmsg. Results travel back through the ByRef strLclRet: slot 0
    ''' becomes "0" when at least one error exists, and slot 1 holds the accumulated message XML.
    ''' </summary>
    Public Function FnChkChildApproval(ByVal strUnqID As String, ByVal ds As DataSet, ByRef strLclRet() As String) As String()
        Try
            Dim dsErr As DataSet
            Dim intDC As Integer
            Dim k As Integer
            Dim stracctid As String
            Dim strbusdate As String
            Dim StrRet(2) As String
            Dim StrMsgParam As String
            ' evBusnsDt is passed to FnCusChkBOChildApproval as the date against which child
            ' approvals are checked.
            strbusdate = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evBusnsDt")
            ' ds must hold TBLCONTROL and CUS_tShrAcctMst, each with a first row.
            StrBrId = ds.Tables("TBLCONTROL").Rows(0)("BrID")
            strPrdId = ds.Tables("CUS_tShrAcctMst").Rows(0)("PrdID")
            stracctid = ds.Tables("CUS_tShrAcctMst").Rows(0)("AcctID")


            ' The local StrRet here hides the class field, so this call cannot disturb the status
            ' that FnSetToDB's Finally block reads.
            StrRet = objdal.FnCusChkBOChildApproval(strUnqID, StrBrId, strPrdId, stracctid, strbusdate)
            ' An incoming failure status keeps the caller's message, and the child errors are
            ' appended after it.
            If strLclRet(0) = "0" Then
                strerrmsg = strLclRet(1)
            End If
            dsErr = New DataSet
            If StrRet(0) = "0" Then
                ' A "0" status means slot 1 carries the error list as XML. Its first table needs
                ' the columns ERRORNO and VALUE for the loop below.
                dsErr = objTDll.FnXMLToDS(StrRet(1), "")
                ' With no error rows intDC is -1, the loop does not run, and strLclRet stays as
                ' passed in.
                intDC = dsErr.Tables(0).Rows.Count - 1
                ' Example: with two error rows intDC is 1, and the loop runs for k = 0 and k = 1.
                ' Both messages end up appended in strerrmsg, strLclRet(0) becomes "0" and
                ' strLclRet(1) holds the combined XML.
                For k = 0 To intDC
                    strLclRet(0) = StrRet(0)
                    strerrmsg1 = objTDll.FNReadResource(dsErr.Tables(0).Rows(k).Item("ERRORNO"), strlang, "MSG")
                    ' The VALUE of each error row is substituted into the resource text for its
                    ' ERRORNO before it is appended.
                    StrMsgParam = WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage.FnAssgnMsgParam(dsErr.Tables(0).Rows(k).Item("VALUE"), strerrmsg1)
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, dsErr.Tables(0).Rows(k).Item("ERRORNO"), "ERROR", StrMsgParam, "")
                    strLclRet(1) = strerrmsg
                Next k
            End If

        Catch ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Loads the screen for an operation. N prefills a new entry from the loan account, M and V
    ''' load a saved entry by OPNo, and U reloads a pending entry from the unauthorised store. No
    ''' transaction is begun here, and the outer Finally closes the connection on every exit,
    ''' including the early returns.
    ''' </summary>
    Public Function FnFetchFrmDB(ByVal strXml As String, Optional ByVal AllowOverride As Boolean = False) As String()
        Dim ds1 As DataSet
        Dim dttmp As DataTable
        Dim dtlstage As DataTable
        Dim dtPayAmount As DataTable
        Dim strLclAcctID As String
        Dim strLclBrID As String
        Dim stremp As String
        Dim strLclPrdID As String
        Dim dsPay As DataSet
        Dim strTemp() As String
        Dim dtCoBor As DataTable
        Dim dtaddBoBus As DataTable
        Dim strAddBoBus As DataSet
        Dim dsCoBor As DataSet
        Dim drCoBor As DataRow
        Dim dtMort As DataTable
        Dim dsMort As DataSet
        Dim drMort As DataRow
        Dim dtGrur As DataTable
        Dim dsGuar As DataSet
        Dim drGrur As DataRow
        Dim dtMisc As DataTable
        Dim dsDisbur As DataSet
        Dim drMisc As DataRow
        Dim strCoborrow As String
        Dim StrRetrn() As String
        Dim strMorgagor As String
        Dim dtAddRef As DataTable
        Dim dtAddBus As DataTable
        Dim dsAddItem As DataSet
        Dim dsAddRef As DataSet
        Dim drAddRef As DataRow
        Dim dtMortgagordetl As DataTable
        Dim dsMortgagorDetails As DataSet
        Dim drMortgagedet As DataRow
        Dim dtGurantordetl As DataTable
        Dim dsGurantordetl As DataSet
        Dim drGuarntordetl As DataRow
        Dim dtDusbursementdetl As DataTable
        Dim dsDusbursementdetl As DataSet
        Dim drDisburseDetl As DataRow
        Dim dtDocumentsList As DataTable
        Dim dsDocumentList As DataSet
        Dim drDocumentList As DataRow
        Dim dtMortgageDetailslist As DataTable
        Dim dsMortgageDetailsList As DataSet
        Dim drMortgageDetailsList As DataRow
        Dim dtPropertyDetailslist As DataTable
        Dim dsPropertyDetails As DataSet
        Dim drPropertyDetailsList As DataRow
        Dim strCoBorrowerName As String
        Try
            Dim dsCoborrowerDetails As DataSet
            Dim dtCoborrower As DataTable
            Dim drCoborrower As DataRow

            Try

                ds1 = New DataSet

                ' ds1 only receives the parsed request. The call is needed for strUnqID, strconn
                ' and strOPRTN, which open the connection and choose the branch below.
                Call FnAssgnEvToStr(strXml, ColnEntVar, ds1)
                objXMLMsg.FuncGetXMLString(strXml, ColnEntVar, dsRtn, strerrmsg, _ScrXmlSchema)

                ' HDU_PK_ID is the key the U path uses to fetch the pending record, and the same
                ' value is written back into the reloaded screen.
                strPKID = dsRtn.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID")
                ' StrOprBrId takes evScrId here, replacing the evBrID value FnAssgnEvToStr stored.
                ' The U path passes it to FnReturnRecStatusEnt.
                StrOprBrId = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evScrId")
                ' strOPNo and strScrMnVal both come from opno in the first table of dsRtn. The M
                ' and V lookups key on strOPNo, and the U status call uses strScrMnVal.
                strOPNo = dsRtn.Tables(0).Rows(0)("opno")
                strScrMnVal = dsRtn.Tables(0).Rows(0)("opno")
                ' The connection must exist before the first DAL or sequence call, including
                ' FnGetAutoNum in the N path. The outer Finally closes it.
                tranmode1 = objtxn.FuncCreateConnection(strUnqID, strconn)

                ' BrID, PrdID and AcctID from TBLCONTROL identify the loan account that N prefills
                ' from, and they are the address key in both N and M.
                strLclBrID = dsRtn.Tables("TBLCONTROL").Rows(0)("BrID")
                strLclPrdID = dsRtn.Tables("TBLCONTROL").Rows(0)("PrdID")
                strLclAcctID = dsRtn.Tables("TBLCONTROL").Rows(0)("AcctID")

                If strOPRTN = "N" Then
                    dsPay = New DataSet
                    objBL.ScrXmlSchema = _ScrXmlSchema
                    objBL.ScrXmlCaption = _ScrXmlCaption

                    ' The OPNo is taken from the ARB sequence before any account data is fetched.
                    ' FnGetAutoNum only reads the next value, and it passes the class-level
                    ' StrBrId as the location.
                    dsRtn.Tables("TBLCONTROL").Rows(0)("OPNo") = FnGetAutoNum(strUnqID, "ARB")


                    StrRet(0) = "-1"
                    ' The FNPayDetl status is not tested. Its XML is parsed and copied whatever
                    ' slot 0 holds.
                    StrRet = objdal.FNPayDetl(strUnqID, strLclBrID, strLclPrdID, strLclAcctID, AllowOverride)

                    ' FNPayDetl must return a table named "table" with at least one row, or
                    ' Rows(0) throws.
                    dsPay = objTDll.FnXMLToDS(StrRet(1), "")
                    ' LSONo, Branch, Date, ROI, PrdName and PayAmt are copied from the first
                    ' pay-detail row into TBLCONTROL. The column names match on both sides apart
                    ' from case, which DataRow lookups ignore.
                    dsRtn.Tables("TBLCONTROL").Rows(0)("LSONo") = dsPay.Tables("table").Rows(0)("LsoNo")
                    dsRtn.Tables("TBLCONTROL").Rows(0)("Branch") = dsPay.Tables("table").Rows(0)("Branch")
                    dsRtn.Tables("TBLCONTROL").Rows(0)("Date") = dsPay.Tables("table").Rows(0)("Date")
                    dsRtn.Tables("TBLCONTROL").Rows(0)("ROI") = dsPay.Tables("table").Rows(0)("ROI")
                    dsRtn.Tables("TBLCONTROL").Rows(0)("PrdName") = dsPay.Tables("table").Rows(0)("PrdName")
                    dsRtn.Tables("TBLCONTROL").Rows(0)("PayAmt") = dsPay.Tables("table").Rows(0)("PayAmt")

                    ' Each grid call in the N path is keyed by branch, product and account,
                    ' whereas the M grids are keyed by OPNo alone.
                    StrRet = objdal.FNFetchCoborrower(strUnqID, strLclBrID, strLclPrdID, strLclAcctID, AllowOverride)
                    ' Each grid block runs only when its DAL call returns "-1". Otherwise that
                    ' grid column keeps the value it arrived with, and no helper table is added.
                    If StrRet(0) = "-1" Then
                        dsCoBor = New DataSet
                        dsCoBor = objTDll.FnXMLToDS(StrRet(1), "")
                        dtCoBor = New DataTable("TBLCONTROL")
                        ' The table actually added to dsRtn is unnamed. dsRtn already holds a
                        ' table named TBLCONTROL, and adding a second table with that name would
                        ' throw DuplicateNameException. Unnamed tables get default names such as
                        ' Table1 and Table2, so the helper tables added by later blocks do not
                        ' collide.
                        dtCoBor = New DataTable
                        ' The helper table has just this one string column, and its single row
                        ' carries the same grid XML that goes into TBLCONTROL.
                        dtCoBor.Columns.Add("GrdCoBorrower_GrdXml", Type.GetType("System.String"))
                        drCoBor = dtCoBor.NewRow()
                        dtCoBor.Rows.Add(drCoBor)
                        dtaddBoBus = New DataTable
                        ' A fresh DataSet is created for every grid. ITEMDET therefore always
                        ' names the one table being packaged, and no table from an earlier grid is
                        ' carried along.
                        strAddBoBus = New DataSet
                        ' Copy is required because a DataTable can belong to only one DataSet.
                        ' Adding dsCoBor's own table to strAddBoBus would throw ArgumentException.
                        dtaddBoBus = dsCoBor.Tables(0).Copy
                        strAddBoBus.Tables.Add(dtaddBoBus)
                        ' Every grid in this file is packaged the same way: one table named
                        ' ITEMDET inside a DataSet named NewDataSet, serialised by
                        ' FnXMLInAttrFrmt. The same XML is written to the TBLCONTROL column and to
                        ' the one-row helper table.
                        strAddBoBus.Tables(0).TableName = "ITEMDET"
                        strAddBoBus.DataSetName = "NewDataSet"
                        dtCoBor.Rows(0)("GrdCoBorrower_GrdXml") = objTDll.FnXMLInAttrFrmt(strAddBoBus)

                        dsRtn.Tables("TBLCONTROL").Rows(0)("GrdCoBorrower_GrdXml") = objTDll.FnXMLInAttrFrmt(strAddBoBus)
                        ' dsRtn gains one helper table per grid that was fetched, so this branch
                        ' adds four at most: co-borrower, mortgagor, guarantor and disbursement.
                        dsRtn.Tables.Add(dtCoBor)
                    End If

                    ' The mortgagor, guarantor and disbursement blocks repeat the co-borrower
                    ' pattern with their own column names. A status other than "-1" from any one
                    ' of them leaves only that grid unset.
                    StrRet = objdal.FNFetchMartgagor(strUnqID, strLclBrID, strLclPrdID, strLclAcctID, AllowOverride)
                    If StrRet(0) = "-1" Then
                        dsMort = New DataSet
                        dsMort = objTDll.FnXMLToDS(StrRet(1), "")
                        dtMort = New DataTable("TBLCONTROL")
                        dtMort = New DataTable
                        dtMort.Columns.Add("Mortgagor_GrdXml", Type.GetType("System.String"))
                        drMort = dtMort.NewRow()
                        dtMort.Rows.Add(drMort)
                        dtaddBoBus = New DataTable
                        strAddBoBus = New DataSet
                        dtaddBoBus = dsMort.Tables(0).Copy
                        strAddBoBus.Tables.Add(dtaddBoBus)
                        strAddBoBus.Tables(0).TableName = "ITEMDET"
                        strAddBoBus.DataSetName = "NewDataSet"
                        dtMort.Rows(0)("Mortgagor_GrdXml") = objTDll.FnXMLInAttrFrmt(strAddBoBus)

                        dsRtn.Tables("TBLCONTROL").Rows(0)("Mortgagor_GrdXml") = objTDll.FnXMLInAttrFrmt(strAddBoBus)
                        dsRtn.Tables.Add(dtMort)
                    End If
                    StrRet = objdal.FNFetchGurantor(strUnqID, strLclBrID, strLclPrdID, strLclAcctID, AllowOverride)
                    If StrRet(0) = "-1" Then
                        dsGuar = New DataSet
                        dsGuar = objTDll.FnXMLToDS(StrRet(1), "")
                        dtGrur = New DataTable("TBLCONTROL")
                        dtGrur = New DataTable
                        dtGrur.Columns.Add("gurantor_GrdXml", Type.GetType("System.String"))
                        drGrur = dtGrur.NewRow()
                        dtGrur.Rows.Add(drGrur)
                        dtaddBoBus = New DataTable
                        strAddBoBus = New DataSet
                        dtaddBoBus = dsGuar.Tables(0).Copy
                        strAddBoBus.Tables.Add(dtaddBoBus)
                        strAddBoBus.Tables(0).TableName = "ITEMDET"
                        strAddBoBus.DataSetName = "NewDataSet"
                        dtGrur.Rows(0)("gurantor_GrdXml") = objTDll.FnXMLInAttrFrmt(strAddBoBus)

                        dsRtn.Tables("TBLCONTROL").Rows(0)("gurantor_GrdXml") = objTDll.FnXMLInAttrFrmt(strAddBoBus)
                        dsRtn.Tables.Add(dtGrur)
                    End If


                    StrRet = objdal.FNFetchDisburDetl(strUnqID, strLclBrID, strLclPrdID, strLclAcctID, AllowOverride)
                    If StrRet(0) = "-1" Then
                        dsDisbur = New DataSet
                        dsDisbur = objTDll.FnXMLToDS(StrRet(1), "")
                        dtMisc = New DataTable("TBLCONTROL")
                        dtMisc = New DataTable
                        dtMisc.Columns.Add("GrdDisburseDetl_GrdXml", Type.GetType("System.String"))
                        drMisc = dtMisc.NewRow()
                        dtMisc.Rows.Add(drMisc)
                        dtaddBoBus = New DataTable
                        strAddBoBus = New DataSet
                        dtaddBoBus = dsDisbur.Tables(0).Copy
                        strAddBoBus.Tables.Add(dtaddBoBus)
                        strAddBoBus.Tables(0).TableName = "ITEMDET"
                        strAddBoBus.DataSetName = "NewDataSet"
                        dtMisc.Rows(0)("GrdDisburseDetl_GrdXml") = objTDll.FnXMLInAttrFrmt(strAddBoBus)

                        dsRtn.Tables("TBLCONTROL").Rows(0)("GrdDisburseDetl_GrdXml") = objTDll.FnXMLInAttrFrmt(strAddBoBus)
                        dsRtn.Tables.Add(dtMisc)
                    End If

                    ' Address type "1" fills BoBusAdd and type "2" fills BoResAdd. Both are looked
                    ' up by branch, product and account.
                    strTemp = objdal.FuncFetchAddDetl(strUnqID, strLclBrID, strLclPrdID, strLclAcctID, "1")
                    If strTemp(0) = "-1" Then
                        dsPay = New DataSet
                        dsPay = objTDll.FnXMLToDS(strTemp(1), "")
                        ' The whole address DataSet is serialised into the column, with all of its
                        ' tables, not just the first.
                        dsRtn.Tables("TBLCONTROL").Rows(0)("BoBusAdd") = objTDll.FnXMLInAttrFrmt(dsPay)
                    End If
                    strTemp = objdal.FuncFetchAddDetl(strUnqID, strLclBrID, strLclPrdID, strLclAcctID, "2")
                    If strTemp(0) = "-1" Then
                        dsPay = New DataSet
                        dsPay = objTDll.FnXMLToDS(strTemp(1), "")
                        dsRtn.Tables("TBLCONTROL").Rows(0)("BoResAdd") = objTDll.FnXMLInAttrFrmt(dsPay)
                    End If
                    ' The status from FNPersonalDetl is tested only after the copy below. A "0"
                    ' status then reports V017 and returns StrRet(0) = "0".
                    StrRet = objdal.FNPersonalDetl(strUnqID, strLclBrID, strLclPrdID, strLclAcctID, AllowOverride)
                    ' FnXMLToDS runs before the status check, so even a "0" status needs XML that
                    ' holds a "table" with at least one row.
                    dsPay = objTDll.FnXMLToDS(StrRet(1), "")
                    ' Screen fields take their values from differently named columns: BoMno from
                    ' CusID, sdwo from Snwo and BroName from MemberName.
                    dsRtn.Tables("TBLCONTROL").Rows(0)("BoMno") = dsPay.Tables("table").Rows(0)("CusID")
                    dsRtn.Tables("TBLCONTROL").Rows(0)("sdwo") = dsPay.Tables("table").Rows(0)("Snwo")
                    dsRtn.Tables("TBLCONTROL").Rows(0)("BroName") = dsPay.Tables("table").Rows(0)("MemberName")
                    dsRtn.Tables("TBLCONTROL").Rows(0)("ForeclosExp") = dsPay.Tables("table").Rows(0)("ForeclosExp")
                    ' A new entry starts every amount and rate field at zero rather than blank.
                    dsRtn.Tables("TBLCONTROL").Rows(0)("OthAmt") = 0
                    dsRtn.Tables("TBLCONTROL").Rows(0)("ABJAmount") = 0

                    dsRtn.Tables("TBLCONTROL").Rows(0)("AwrdAmount") = 0
                    dsRtn.Tables("TBLCONTROL").Rows(0)("RatInterest") = 0
                    dsRtn.Tables("TBLCONTROL").Rows(0)("EPAmount") = 0
                    dsRtn.Tables("TBLCONTROL").Rows(0)("EPROI") = 0
                    dsRtn.Tables("TBLCONTROL").Rows(0)("WrittenAmt") = 0
                    dsRtn.Tables("TBLCONTROL").Rows(0)("HighBid") = 0
                    If StrRet(0) = "0" Then
                        ' V017 is read from the resource file in strlang and appended with the
                        ' type VALIDATION. The response still carries everything filled in above.
                        strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "V017", "VALIDATION", objTDll.FNReadResource("V017", strlang, "MSG"), "")
                        StrRet(0) = "0"
                        StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg)
                        ' The evTaskName flag must be set before the final serialisation so that
                        ' it travels in the response XML.
                        objWELNONOGEN.FnChngEntColValues(ColnEntVar, "evTaskName", "ChkLstBoxLoad")

                        StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg)
                        ' This early return still passes through the outer Finally, so the
                        ' connection opened under strUnqID is closed.
                        Return StrRet
                    End If
                    ' strLclRet is filled here, but this path returns StrRet, whose slot 0 still
                    ' holds the FNPersonalDetl status.
                    strLclRet(0) = "-1"
                    strLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg)

                    ' Writing evTaskName into ColnEntVar before the serialisation below is what
                    ' makes the flag reach the screen.
                    objWELNONOGEN.FnChngEntColValues(ColnEntVar, "evTaskName", "ChkLstBoxLoad")

                    StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg)
                    Return StrRet
                ElseIf strOPRTN = "M" Or strOPRTN = "V" Then
                    objBL.ScrXmlSchema = _ScrXmlSchema
                    objBL.ScrXmlCaption = _ScrXmlCaption

                    ' Loads the saved entry by OPNo, and the first row of "table" must exist. Its
                    ' column names differ from the screen field names, so this list has to stay in
                    ' step with the DAL's result columns.
                    StrRet = objdal.FuncINV_sArbitrationsel(strUnqID, strLclBrID, strLclPrdID, strLclAcctID, strOPNo, AllowOverride)

                    Dim strperson As DataSet
                    strperson = New DataSet
                    ' The FuncINV_sArbitrationsel status is not tested. Its XML must still parse
                    ' to a DataSet holding "table" with a first row.
                    strperson = objTDll.FnXMLToDS(StrRet(1), "")

                    ' Each assignment in this block needs both columns to exist. A name missing
                    ' from TBLCONTROL or from the result throws ArgumentException, which stops the
                    ' whole load.
                    dsRtn.Tables("TBLCONTROL").Rows(0)("BoMno") = strperson.Tables("table").Rows(0)("MNo")
                    dsRtn.Tables("TBLCONTROL").Rows(0)("sdwo") = strperson.Tables("table").Rows(0)("SDWO")
                    dsRtn.Tables("TBLCONTROL").Rows(0)("BroName") = strperson.Tables("table").Rows(0)("BorrowerName")
                    dsRtn.Tables("TBLCONTROL").Rows(0)("PayOffice") = strperson.Tables("table").Rows(0)("PayDrawOff")
                    dsRtn.Tables("TBLCONTROL").Rows(0)("Designation") = strperson.Tables("table").Rows(0)("Desig")
                    dsRtn.Tables("TBLCONTROL").Rows(0)("Address") = strperson.Tables("table").Rows(0)("Address")
                    dsRtn.Tables("TBLCONTROL").Rows(0)("LSONo") = strperson.Tables("table").Rows(0)("LSONo")
                    dsRtn.Tables("TBLCONTROL").Rows(0)("Branch") = strperson.Tables("table").Rows(0)("Branch")
                    dsRtn.Tables("TBLCONTROL").Rows(0)("Date") = strperson.Tables("table").Rows(0)("Date")
                    dsRtn.Tables("TBLCONTROL").Rows(0)("ROI") = strperson.Tables("table").Rows(0)("ROI")
                    dsRtn.Tables("TBLCONTROL").Rows(0)("PrdName") = strperson.Tables("table").Rows(0)("PrdName")
                    dsRtn.Tables("TBLCONTROL").Rows(0)("PayAmt") = strperson.Tables("table").Rows(0)("PayAmt")
                    dsRtn.Tables("TBLCONTROL").Rows(0)("DemandNotice") = strperson.Tables("table").Rows(0)("DMDNotice")
                    dsRtn.Tables("TBLCONTROL").Rows(0)("AckDetails") = strperson.Tables("table").Rows(0)("DMDAckdetl")
                    dsRtn.Tables("TBLCONTROL").Rows(0)("RegNotice") = strperson.Tables("table").Rows(0)("RegNotice")
                    dsRtn.Tables("TBLCONTROL").Rows(0)("AckDetails2") = strperson.Tables("table").Rows(0)("RegAckDetl")
                    dsRtn.Tables("TBLCONTROL").Rows(0)("Foreclor") = strperson.Tables("table").Rows(0)("FCExpNotice")
                    dsRtn.Tables("TBLCONTROL").Rows(0)("AckDetails3") = strperson.Tables("table").Rows(0)("FCEAckDetl")
                    ' ForeclosExp here comes from ForeClosure, whereas the N prefill takes it from
                    ' a column named ForeclosExp.
                    dsRtn.Tables("TBLCONTROL").Rows(0)("ForeclosExp") = strperson.Tables("table").Rows(0)("ForeClosure")

                    dsRtn.Tables("TBLCONTROL").Rows(0)("DoPermission") = strperson.Tables("table").Rows(0)("DOPermission")
                    dsRtn.Tables("TBLCONTROL").Rows(0)("FilingDt") = strperson.Tables("table").Rows(0)("FillingDt")
                    dsRtn.Tables("TBLCONTROL").Rows(0)("StateMentDt") = strperson.Tables("table").Rows(0)("StAcctDt")
                    ' OthAmt, ABJAmount, AwrdAmount, RatInterest, EPAmount, EPROI, WrittenAmt and
                    ' HighBid are the fields that N starts at zero. Here they take the saved
                    ' values, for example OthAmt from StAmount, RatInterest from MPROI and HighBid
                    ' from HBPurchAmt.
                    dsRtn.Tables("TBLCONTROL").Rows(0)("OthAmt") = strperson.Tables("table").Rows(0)("StAmount")
                    dsRtn.Tables("TBLCONTROL").Rows(0)("HearingDt") = strperson.Tables("table").Rows(0)("HearingDts")
                    dsRtn.Tables("TBLCONTROL").Rows(0)("ABJNo") = strperson.Tables("table").Rows(0)("ABJNo")
                    dsRtn.Tables("TBLCONTROL").Rows(0)("ABJDate") = strperson.Tables("table").Rows(0)("ABJDt")
                    dsRtn.Tables("TBLCONTROL").Rows(0)("ABJDetl") = strperson.Tables("table").Rows(0)("ABJDetl")
                    dsRtn.Tables("TBLCONTROL").Rows(0)("ABJOrderDt") = strperson.Tables("table").Rows(0)("ABJOrderDt")
                    dsRtn.Tables("TBLCONTROL").Rows(0)("ABJAmount") = strperson.Tables("table").Rows(0)("ABJAmount")
                    dsRtn.Tables("TBLCONTROL").Rows(0)("MPNo") = strperson.Tables("table").Rows(0)("MPNo")
                    dsRtn.Tables("TBLCONTROL").Rows(0)("MPDt") = strperson.Tables("table").Rows(0)("MPDate")
                    dsRtn.Tables("TBLCONTROL").Rows(0)("MPDetl") = strperson.Tables("table").Rows(0)("MPDetl")
                    dsRtn.Tables("TBLCONTROL").Rows(0)("OrderDt") = strperson.Tables("table").Rows(0)("OrderDt")
                    dsRtn.Tables("TBLCONTROL").Rows(0)("AwardDt") = strperson.Tables("table").Rows(0)("AwardDt")
                    dsRtn.Tables("TBLCONTROL").Rows(0)("AwrdAmount") = strperson.Tables("table").Rows(0)("AwardAmt")

                    dsRtn.Tables("TBLCONTROL").Rows(0)("RatInterest") = strperson.Tables("table").Rows(0)("MPROI")
                    dsRtn.Tables("TBLCONTROL").Rows(0)("EPDate") = strperson.Tables("table").Rows(0)("EPDate")
                    dsRtn.Tables("TBLCONTROL").Rows(0)("EPAmount") = strperson.Tables("table").Rows(0)("EPAmt")
                    dsRtn.Tables("TBLCONTROL").Rows(0)("Asondate") = strperson.Tables("table").Rows(0)("AsOnDt")
                    dsRtn.Tables("TBLCONTROL").Rows(0)("EPROI") = strperson.Tables("table").Rows(0)("EPROI")
                    dsRtn.Tables("TBLCONTROL").Rows(0)("Writtenoff") = strperson.Tables("table").Rows(0)("WritenOFF")
                    dsRtn.Tables("TBLCONTROL").Rows(0)("DOWritten") = strperson.Tables("table").Rows(0)("DOWritten")
                    dsRtn.Tables("TBLCONTROL").Rows(0)("WrittenAmt") = strperson.Tables("table").Rows(0)("WOFFAmt")
                    dsRtn.Tables("TBLCONTROL").Rows(0)("DoD2Notice") = strperson.Tables("table").Rows(0)("DOD2Notice")
                    dsRtn.Tables("TBLCONTROL").Rows(0)("DOD6Notice") = strperson.Tables("table").Rows(0)("DOD6Notice")
                    dsRtn.Tables("TBLCONTROL").Rows(0)("DOD7Notice") = strperson.Tables("table").Rows(0)("DOD7Notice")
                    dsRtn.Tables("TBLCONTROL").Rows(0)("DOD8Notice") = strperson.Tables("table").Rows(0)("DOD8Notice")
                    dsRtn.Tables("TBLCONTROL").Rows(0)("DOD9Notice") = strperson.Tables("table").Rows(0)("DOD9Notice")
                    dsRtn.Tables("TBLCONTROL").Rows(0)("D9details") = strperson.Tables("table").Rows(0)("D9PrptyDetl")
                    dsRtn.Tables("TBLCONTROL").Rows(0)("DOD10Notice") = strperson.Tables("table").Rows(0)("DOD10Notice")
                    dsRtn.Tables("TBLCONTROL").Rows(0)("PublicationDate") = strperson.Tables("table").Rows(0)("PublicDt")
                    dsRtn.Tables("TBLCONTROL").Rows(0)("Publicparticular") = strperson.Tables("table").Rows(0)("PBParticul")
                    dsRtn.Tables("TBLCONTROL").Rows(0)("SaleDate") = strperson.Tables("table").Rows(0)("SaleDt")
                    dsRtn.Tables("TBLCONTROL").Rows(0)("SaleConfirm") = strperson.Tables("table").Rows(0)("SaleConfir")
                    dsRtn.Tables("TBLCONTROL").Rows(0)("HighBid") = strperson.Tables("table").Rows(0)("HBPurchAmt")
                    dsRtn.Tables("TBLCONTROL").Rows(0)("SaleCertificateDt") = strperson.Tables("table").Rows(0)("SaleCertDt")
                    dsRtn.Tables("TBLCONTROL").Rows(0)("Legalcases") = strperson.Tables("table").Rows(0)("LglCasPend")
                    dsRtn.Tables("TBLCONTROL").Rows(0)("ClosureLoan") = strperson.Tables("table").Rows(0)("ClosOfLnAC")
                    dsRtn.Tables("TBLCONTROL").Rows(0)("Withdrawal") = strperson.Tables("table").Rows(0)("Withdrawl")
                    dsRtn.Tables("TBLCONTROL").Rows(0)("PendingSarfaesi") = strperson.Tables("table").Rows(0)("WhPndUnSARF")
                    ' Status is copied straight from the saved entry's Status column, so the
                    ' screen shows the stored state rather than one worked out here.
                    dsRtn.Tables("TBLCONTROL").Rows(0)("Status") = strperson.Tables("table").Rows(0)("Status")

                    ' These grids are keyed by OPNo alone, while the address lookups further down
                    ' use branch, product and account.
                    StrRet = objdal.FuncINV_sFetchCoborrower(strUnqID, strOPNo, AllowOverride)

                    ' This branch adds up to seven helper tables, one for each grid fetched:
                    ' co-borrower, mortgagor, guarantor, disbursement, documents, mortgage details
                    ' and property.
                    If StrRet(0) = "-1" Then
                        dsAddRef = New DataSet
                        dsAddRef = objTDll.FnXMLToDS(StrRet(1), "")
                        dtAddRef = New DataTable("TBLCONTROL")
                        dtAddRef = New DataTable
                        dtAddRef.Columns.Add("GrdCoBorrower_GrdXml", Type.GetType("System.String"))
                        drAddRef = dtAddRef.NewRow()
                        dtAddRef.Rows.Add(drAddRef)
                        dtAddBus = New DataTable
                        dsAddItem = New DataSet
                        dtAddBus = dsAddRef.Tables(0).Copy
                        dsAddItem.Tables.Add(dtAddBus)
                        dsAddItem.Tables(0).TableName = "ITEMDET"
                        dsAddItem.DataSetName = "NewDataSet"
                        dtAddRef.Rows(0)("GrdCoBorrower_GrdXml") = objTDll.FnXMLInAttrFrmt(dsAddItem)

                        dsRtn.Tables("TBLCONTROL").Rows(0)("GrdCoBorrower_GrdXml") = objTDll.FnXMLInAttrFrmt(dsAddItem)
                        dsRtn.Tables.Add(dtAddRef)
                    End If

                    StrRet = objdal.FuncINV_sFetchMortgagor(strUnqID, strOPNo, AllowOverride)
                    If StrRet(0) = "-1" Then
                        dsMortgagorDetails = New DataSet
                        dsMortgagorDetails = objTDll.FnXMLToDS(StrRet(1), "")
                        dtMortgagordetl = New DataTable("TBLCONTROL")
                        dtMortgagordetl = New DataTable
                        dtMortgagordetl.Columns.Add("Mortgagor_GrdXml", Type.GetType("System.String"))
                        drMortgagedet = dtMortgagordetl.NewRow()
                        dtMortgagordetl.Rows.Add(drMortgagedet)
                        dtAddBus = New DataTable
                        dsAddItem = New DataSet
                        dtAddBus = dsMortgagorDetails.Tables(0).Copy
                        dsAddItem.Tables.Add(dtAddBus)
                        dsAddItem.Tables(0).TableName = "ITEMDET"
                        dsAddItem.DataSetName = "NewDataSet"
                        dtMortgagordetl.Rows(0)("Mortgagor_GrdXml") = objTDll.FnXMLInAttrFrmt(dsAddItem)
                        dsRtn.Tables("TBLCONTROL").Rows(0)("Mortgagor_GrdXml") = objTDll.FnXMLInAttrFrmt(dsAddItem)
                        dsRtn.Tables.Add(dtMortgagordetl)

                    End If

                    StrRet = objdal.FuncINV_sFetchGurantorName(strUnqID, strOPNo, AllowOverride)
                    If StrRet(0) = "-1" Then
                        dsGurantordetl = New DataSet
                        dsGurantordetl = objTDll.FnXMLToDS(StrRet(1), "")
                        dtGurantordetl = New DataTable("TBLCONTROL")
                        dtGurantordetl = New DataTable
                        dtGurantordetl.Columns.Add("gurantor_GrdXml", Type.GetType("System.String"))
                        drGuarntordetl = dtGurantordetl.NewRow()
                        dtGurantordetl.Rows.Add(drGuarntordetl)
                        dtAddBus = New DataTable
                        dsAddItem = New DataSet
                        dtAddBus = dsGurantordetl.Tables(0).Copy
                        dsAddItem.Tables.Add(dtAddBus)
                        dsAddItem.Tables(0).TableName = "ITEMDET"
                        dsAddItem.DataSetName = "NewDataSet"
                        dtGurantordetl.Rows(0)("gurantor_GrdXml") = objTDll.FnXMLInAttrFrmt(dsAddItem)

                        dsRtn.Tables("TBLCONTROL").Rows(0)("gurantor_GrdXml") = objTDll.FnXMLInAttrFrmt(dsAddItem)
                        dsRtn.Tables.Add(dtGurantordetl)
                    End If

                    StrRet = objdal.FuncINV_sFetchDisbursementDetails(strUnqID, strOPNo, AllowOverride)
                    If StrRet(0) = "-1" Then

                        dsDusbursementdetl = New DataSet
                        dsDusbursementdetl = objTDll.FnXMLToDS(StrRet(1), "")
                        dtDusbursementdetl = New DataTable("TBLCONTROL")
                        dtDusbursementdetl = New DataTable
                        dtDusbursementdetl.Columns.Add("GrdDisburseDetl_GrdXml", Type.GetType("System.String"))
                        drDisburseDetl = dtDusbursementdetl.NewRow()
                        dtDusbursementdetl.Rows.Add(drDisburseDetl)
                        dtAddBus = New DataTable
                        dsAddItem = New DataSet
                        dtAddBus = dsDusbursementdetl.Tables(0).Copy
                        dsAddItem.Tables.Add(dtAddBus)
                        dsAddItem.Tables(0).TableName = "ITEMDET"
                        dsAddItem.DataSetName = "NewDataSet"
                        dtDusbursementdetl.Rows(0)("GrdDisburseDetl_GrdXml") = objTDll.FnXMLInAttrFrmt(dsAddItem)

                        dsRtn.Tables("TBLCONTROL").Rows(0)("GrdDisburseDetl_GrdXml") = objTDll.FnXMLInAttrFrmt(dsAddItem)
                        dsRtn.Tables.Add(dtDusbursementdetl)
                    End If

                    ' The documents, mortgage-detail and property grids appear only in this load.
                    ' The N prefill fills just the first four grids.
                    StrRet = objdal.FuncINV_sFetchDocumentsList(strUnqID, strOPNo, AllowOverride)
                    If StrRet(0) = "-1" Then
                        dsDocumentList = New DataSet
                        dsDocumentList = objTDll.FnXMLToDS(StrRet(1), "")
                        dtDocumentsList = New DataTable("TBLCONTROL")
                        dtDocumentsList = New DataTable
                        dtDocumentsList.Columns.Add("GrdDocument_GrdXml", Type.GetType("System.String"))
                        drDocumentList = dtDocumentsList.NewRow()
                        dtDocumentsList.Rows.Add(drDocumentList)
                        dtAddBus = New DataTable
                        dsAddItem = New DataSet
                        dtAddBus = dsDocumentList.Tables(0).Copy
                        dsAddItem.Tables.Add(dtAddBus)
                        dsAddItem.Tables(0).TableName = "ITEMDET"
                        dsAddItem.DataSetName = "NewDataSet"
                        dtDocumentsList.Rows(0)("GrdDocument_GrdXml") = objTDll.FnXMLInAttrFrmt(dsAddItem)

                        dsRtn.Tables("TBLCONTROL").Rows(0)("GrdDocument_GrdXml") = objTDll.FnXMLInAttrFrmt(dsAddItem)
                        dsRtn.Tables.Add(dtDocumentsList)

                    End If

                    StrRet = objdal.FuncINV_sFetchMortgageDetails(strUnqID, strOPNo, AllowOverride)
                    If StrRet(0) = "-1" Then
                        dsMortgageDetailsList = New DataSet
                        dsMortgageDetailsList = objTDll.FnXMLToDS(StrRet(1), "")
                        dtMortgageDetailslist = New DataTable("TBLCONTROL")
                        dtMortgageDetailslist = New DataTable
                        dtMortgageDetailslist.Columns.Add("GrdMortDetl_GrdXml", Type.GetType("System.String"))
                        drMortgageDetailsList = dtMortgageDetailslist.NewRow()
                        dtMortgageDetailslist.Rows.Add(drMortgageDetailsList)
                        dtAddBus = New DataTable
                        dsAddItem = New DataSet
                        dtAddBus = dsMortgageDetailsList.Tables(0).Copy
                        dsAddItem.Tables.Add(dtAddBus)
                        dsAddItem.Tables(0).TableName = "ITEMDET"
                        dsAddItem.DataSetName = "NewDataSet"
                        dtMortgageDetailslist.Rows(0)("GrdMortDetl_GrdXml") = objTDll.FnXMLInAttrFrmt(dsAddItem)

                        dsRtn.Tables("TBLCONTROL").Rows(0)("GrdMortDetl_GrdXml") = objTDll.FnXMLInAttrFrmt(dsAddItem)
                        dsRtn.Tables.Add(dtMortgageDetailslist)
                    End If

                    StrRet = objdal.FuncINV_sPropertyDetails(strUnqID, strOPNo, AllowOverride)
                    If StrRet(0) = "-1" Then
                        dsPropertyDetails = New DataSet
                        dsPropertyDetails = objTDll.FnXMLToDS(StrRet(1), "")
                        dtPropertyDetailslist = New DataTable("TBLCONTROL")
                        dtPropertyDetailslist = New DataTable
                        dtPropertyDetailslist.Columns.Add("GrdPropertyDetl_GrdXml", Type.GetType("System.String"))
                        drPropertyDetailsList = dtPropertyDetailslist.NewRow()
                        dtPropertyDetailslist.Rows.Add(drPropertyDetailsList)
                        dtAddBus = New DataTable
                        dsAddItem = New DataSet
                        dtAddBus = dsPropertyDetails.Tables(0).Copy
                        dsAddItem.Tables.Add(dtAddBus)
                        dsAddItem.Tables(0).TableName = "ITEMDET"
                        dsAddItem.DataSetName = "NewDataSet"
                        dtPropertyDetailslist.Rows(0)("GrdPropertyDetl_GrdXml") = objTDll.FnXMLInAttrFrmt(dsAddItem)

                        dsRtn.Tables("TBLCONTROL").Rows(0)("GrdPropertyDetl_GrdXml") = objTDll.FnXMLInAttrFrmt(dsAddItem)
                        dsRtn.Tables.Add(dtPropertyDetailslist)
                    End If

                    ' Addresses are looked up by branch, product and account, the same key the N
                    ' prefill uses, not by OPNo.
                    StrRetrn = objdal.FuncFetchAddDetl(strUnqID, strLclBrID, strLclPrdID, strLclAcctID, "1")
                    If StrRetrn(0) = "-1" Then
                        strperson = New DataSet
                        strperson = objTDll.FnXMLToDS(StrRetrn(1), "")
                        dsRtn.Tables("TBLCONTROL").Rows(0)("BoBusAdd") = objTDll.FnXMLInAttrFrmt(strperson)
                    End If
                    StrRetrn = objdal.FuncFetchAddDetl(strUnqID, strLclBrID, strLclPrdID, strLclAcctID, "2")
                    If StrRetrn(0) = "-1" Then
                        strperson = New DataSet
                        strperson = objTDll.FnXMLToDS(StrRetrn(1), "")
                        dsRtn.Tables("TBLCONTROL").Rows(0)("BoResAdd") = objTDll.FnXMLInAttrFrmt(strperson)
                    End If

                    StrRet(0) = "-1"
                    If StrRet(0) = "0" Then
                        strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "V017", "VALIDATION", objTDll.FNReadResource("V017", strlang, "MSG"), "")
                        StrRet(0) = "0"
                        StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg)
                        Return strLclRet
                    End If
                    ' This path returns strLclRet rather than StrRet, with status "-1" and the
                    ' loaded screen XML in slot 1.
                    strLclRet(0) = "-1"
                    strLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg)
                    Return strLclRet

                ElseIf strOPRTN = "U" Then
                    ' The unauthorised store holds the whole screen XML in the first column of its
                    ' first row. Parsing it replaces dsRtn entirely.
                    strLclRet = objuna.FnGETUnAuth(strUnqID, strPKID)

                    dss = objTDll.FnXMLToDS(strLclRet(1), "")
                    ' Rows(0)(0) must exist, so a store with no row for strPKID throws here. The
                    ' parsed DataSet must also hold TBLCONTROLDEF for the write-back below.
                    dsRtn = objTDll.FnXMLToDS(dss.Tables(0).Rows(0)(0), "")

                    ' HDU_PK_ID is written back from the request so that the reloaded screen keeps
                    ' the key this request was made with.
                    dsRtn.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID") = strPKID
                    ' FnReturnRecStatusEnt receives ColnEntVar, which the final FuncSetXMLString
                    ' serialises after this call.
                    ObjWELNONO.FnReturnRecStatusEnt(strUnqID, strlang, StrMnuId, strScrMnVal, ColnEntVar, strOPRTN, StrOprBrId, "N", "N")
                    ' This "-1" is the status U returns, since the code after the branch chain
                    ' replaces only slot 1.
                    StrRet(0) = "-1"
                ElseIf strOPRTN = "V" Then

                    Dim dsfam_arbitation As New DataSet
                    Dim dsfam_arbitation_mp As New DataSet
                    Dim dsFam_tLoanAppl_Coborrowers As New DataSet
                    Dim dsfam_arbdtl As New DataSet
                    Dim strFAM_ArbitationID As String
                    ' FnIDCheckArbit's result is converted to text and compared with "0" and "-1".
                    ' Only "-1" loads the entry. Any other value, including "0", falls to the P019
                    ' message below.
                    strFAM_ArbitationID = CStr(objdal.FnIDCheckArbit(strUnqID, strScrMnVal))

                    If strFAM_ArbitationID = "0" Then
                        strLclRet(0) = "0"
                    End If
                    If strFAM_ArbitationID = "-1" Then
                        ' The view data is fetched by OPNo alone, and its status decides whether
                        ' any field below is filled.
                        StrRet = objdal.FuncSAM_sFtchForViewArbitration(strUnqID, strOPNo, AllowOverride)
                        If StrRet(0) = "-1" Then
                            Dim dstfam_ArbitationMP_OR_DP_GrdXml As New DataSet
                            Dim strfam_ArbitationMP_OR_DP_GrdXml As New DataSet
                            ' The same XML is parsed twice. This copy serves only the existence
                            ' checks, and dsfam_arbdtl supplies the values.
                            dsFam_tLoanAppl_Coborrowers = objTDll.FnXMLToDS(StrRet(1), "")

                            dsfam_arbdtl = New DataSet
                            dsfam_arbdtl = objTDll.FnXMLToDS(StrRet(1), "")
                            ' The check uses "Table" and the reads use "table". Lookup by name in
                            ' a DataTableCollection falls back to a case-insensitive match when
                            ' only one table fits, so both refer to the same table.
                            If dsFam_tLoanAppl_Coborrowers.Tables.Contains("Table") Then
                                If dsFam_tLoanAppl_Coborrowers.Tables("Table").Rows.Count > 0 Then

                                    ' These targets use lowercase view names such as loanno, mno1
                                    ' and roi2, not the BoMno-style names the M path fills. Each
                                    ' must exist in TBLCONTROL, or the assignment throws
                                    ' ArgumentException.
                                    dsRtn.Tables("TBLCONTROL").Rows(0)("loanno") = dsfam_arbdtl.Tables("table").Rows(0)("loanno")
                                    dsRtn.Tables("TBLCONTROL").Rows(0)("borrowername") = dsfam_arbdtl.Tables("table").Rows(0)("borrowername")
                                    dsRtn.Tables("TBLCONTROL").Rows(0)("mno1") = dsfam_arbdtl.Tables("table").Rows(0)("MNo")
                                    dsRtn.Tables("TBLCONTROL").Rows(0)("sdwo1") = dsfam_arbdtl.Tables("table").Rows(0)("SDWO")
                                    dsRtn.Tables("TBLCONTROL").Rows(0)("paydrawingoffice") = dsfam_arbdtl.Tables("table").Rows(0)("paydrawingoffice")
                                    dsRtn.Tables("TBLCONTROL").Rows(0)("designation") = dsfam_arbdtl.Tables("table").Rows(0)("designation")
                                    dsRtn.Tables("TBLCONTROL").Rows(0)("address") = dsfam_arbdtl.Tables("table").Rows(0)("address")
                                    dsRtn.Tables("TBLCONTROL").Rows(0)("lsono") = dsfam_arbdtl.Tables("table").Rows(0)("lsono")
                                    dsRtn.Tables("TBLCONTROL").Rows(0)("branch") = dsfam_arbdtl.Tables("table").Rows(0)("branch")
                                    dsRtn.Tables("TBLCONTROL").Rows(0)("date") = dsfam_arbdtl.Tables("table").Rows(0)("date")
                                    dsRtn.Tables("TBLCONTROL").Rows(0)("amount") = dsfam_arbdtl.Tables("table").Rows(0)("amount")
                                    dsRtn.Tables("TBLCONTROL").Rows(0)("roi") = dsfam_arbdtl.Tables("table").Rows(0)("roi")
                                    dsRtn.Tables("TBLCONTROL").Rows(0)("productname") = dsfam_arbdtl.Tables("table").Rows(0)("productname")
                                    dsRtn.Tables("TBLCONTROL").Rows(0)("foreclosure") = dsfam_arbdtl.Tables("table").Rows(0)("foreclosure")
                                    dsRtn.Tables("TBLCONTROL").Rows(0)("dateofpermission") = dsfam_arbdtl.Tables("table").Rows(0)("dateofpermission")
                                    dsRtn.Tables("TBLCONTROL").Rows(0)("fillingdate") = dsfam_arbdtl.Tables("table").Rows(0)("fillingdate")
                                    ' A few names differ between the screen and the result:
                                    ' statement comes from StatementOfAccounts, amount12 from
                                    ' Amount1, highestbid from HighestBidorPurchaseAmount and
                                    ' sarfaesi from WhetherPendingUnderSARFAESI.
                                    dsRtn.Tables("TBLCONTROL").Rows(0)("statement") = dsfam_arbdtl.Tables("table").Rows(0)("StatementOfAccounts")
                                    dsRtn.Tables("TBLCONTROL").Rows(0)("amount12") = dsfam_arbdtl.Tables("table").Rows(0)("Amount1")
                                    dsRtn.Tables("TBLCONTROL").Rows(0)("hearingdate") = dsfam_arbdtl.Tables("table").Rows(0)("hearingdate")
                                    dsRtn.Tables("TBLCONTROL").Rows(0)("feedbackreport") = dsfam_arbdtl.Tables("table").Rows(0)("feedbackreport")
                                    dsRtn.Tables("TBLCONTROL").Rows(0)("abjno") = dsfam_arbdtl.Tables("table").Rows(0)("abjno")
                                    dsRtn.Tables("TBLCONTROL").Rows(0)("abjdate") = dsfam_arbdtl.Tables("table").Rows(0)("abjdate")
                                    dsRtn.Tables("TBLCONTROL").Rows(0)("abjdetails") = dsfam_arbdtl.Tables("table").Rows(0)("abjdetails")
                                    dsRtn.Tables("TBLCONTROL").Rows(0)("abjorderdate") = dsfam_arbdtl.Tables("table").Rows(0)("abjorderdate")
                                    dsRtn.Tables("TBLCONTROL").Rows(0)("abjamount") = dsfam_arbdtl.Tables("table").Rows(0)("abjamount")
                                    dsRtn.Tables("TBLCONTROL").Rows(0)("mpno") = dsfam_arbdtl.Tables("table").Rows(0)("mpno")
                                    dsRtn.Tables("TBLCONTROL").Rows(0)("mpdate") = dsfam_arbdtl.Tables("table").Rows(0)("mpdate")
                                    dsRtn.Tables("TBLCONTROL").Rows(0)("mpdetails") = dsfam_arbdtl.Tables("table").Rows(0)("mpdetails")
                                    dsRtn.Tables("TBLCONTROL").Rows(0)("orderdate") = dsfam_arbdtl.Tables("table").Rows(0)("orderdate")
                                    dsRtn.Tables("TBLCONTROL").Rows(0)("awarddate") = dsfam_arbdtl.Tables("table").Rows(0)("awarddate")
                                    dsRtn.Tables("TBLCONTROL").Rows(0)("awardamount") = dsfam_arbdtl.Tables("table").Rows(0)("awardamount")
                                    dsRtn.Tables("TBLCONTROL").Rows(0)("demandnotice11") = dsfam_arbdtl.Tables("table").Rows(0)("demandnotice11")
                                    dsRtn.Tables("TBLCONTROL").Rows(0)("ackdetails11") = dsfam_arbdtl.Tables("table").Rows(0)("ackdetails11")
                                    dsRtn.Tables("TBLCONTROL").Rows(0)("registerednotice12") = dsfam_arbdtl.Tables("table").Rows(0)("registerednotice12")
                                    dsRtn.Tables("TBLCONTROL").Rows(0)("ackdetails12") = dsfam_arbdtl.Tables("table").Rows(0)("ackdetails12")
                                    dsRtn.Tables("TBLCONTROL").Rows(0)("ackdetails13") = dsfam_arbdtl.Tables("table").Rows(0)("ackdetails13")
                                    dsRtn.Tables("TBLCONTROL").Rows(0)("roi1") = dsfam_arbdtl.Tables("table").Rows(0)("roi1")
                                    dsRtn.Tables("TBLCONTROL").Rows(0)("epno") = dsfam_arbdtl.Tables("table").Rows(0)("epno")
                                    dsRtn.Tables("TBLCONTROL").Rows(0)("epdate") = dsfam_arbdtl.Tables("table").Rows(0)("epdate")
                                    dsRtn.Tables("TBLCONTROL").Rows(0)("epamount") = dsfam_arbdtl.Tables("table").Rows(0)("epamount")
                                    dsRtn.Tables("TBLCONTROL").Rows(0)("asondate") = dsfam_arbdtl.Tables("table").Rows(0)("asondate")
                                    dsRtn.Tables("TBLCONTROL").Rows(0)("roi2") = dsfam_arbdtl.Tables("table").Rows(0)("roi2")
                                    dsRtn.Tables("TBLCONTROL").Rows(0)("writtenoff") = dsfam_arbdtl.Tables("table").Rows(0)("writtenoff")
                                    dsRtn.Tables("TBLCONTROL").Rows(0)("dateofwrittenoff") = dsfam_arbdtl.Tables("table").Rows(0)("dateofwrittenoff")
                                    dsRtn.Tables("TBLCONTROL").Rows(0)("writtenoffamount") = dsfam_arbdtl.Tables("table").Rows(0)("writtenoffamount")
                                    dsRtn.Tables("TBLCONTROL").Rows(0)("dateofd2notice") = dsfam_arbdtl.Tables("table").Rows(0)("dateofd2notice")
                                    dsRtn.Tables("TBLCONTROL").Rows(0)("dateofd6notice") = dsfam_arbdtl.Tables("table").Rows(0)("dateofd6notice")
                                    dsRtn.Tables("TBLCONTROL").Rows(0)("dateofd7notice") = dsfam_arbdtl.Tables("table").Rows(0)("dateofd7notice")
                                    dsRtn.Tables("TBLCONTROL").Rows(0)("dateofd8notice") = dsfam_arbdtl.Tables("table").Rows(0)("dateofd8notice")
                                    dsRtn.Tables("TBLCONTROL").Rows(0)("dateofd9notice") = dsfam_arbdtl.Tables("table").Rows(0)("dateofd9notice")
                                    dsRtn.Tables("TBLCONTROL").Rows(0)("d9propertydetails") = dsfam_arbdtl.Tables("table").Rows(0)("d9propertydetails")
                                    dsRtn.Tables("TBLCONTROL").Rows(0)("dateofd10notice") = dsfam_arbdtl.Tables("table").Rows(0)("dateofd10notice")
                                    dsRtn.Tables("TBLCONTROL").Rows(0)("publicationdate") = dsfam_arbdtl.Tables("table").Rows(0)("publicationdate")
                                    dsRtn.Tables("TBLCONTROL").Rows(0)("publicationparticulars") = dsfam_arbdtl.Tables("table").Rows(0)("publicationparticulars")
                                    dsRtn.Tables("TBLCONTROL").Rows(0)("saledate") = dsfam_arbdtl.Tables("table").Rows(0)("saledate")
                                    dsRtn.Tables("TBLCONTROL").Rows(0)("saleconfirmation") = dsfam_arbdtl.Tables("table").Rows(0)("saleconfirmation")
                                    dsRtn.Tables("TBLCONTROL").Rows(0)("highestbid") = dsfam_arbdtl.Tables("table").Rows(0)("HighestBidorPurchaseAmount")
                                    dsRtn.Tables("TBLCONTROL").Rows(0)("salecertificatedate") = dsfam_arbdtl.Tables("table").Rows(0)("SaleCertificationDate")
                                    dsRtn.Tables("TBLCONTROL").Rows(0)("legalcasespending") = dsfam_arbdtl.Tables("table").Rows(0)("legalcasespending")
                                    dsRtn.Tables("TBLCONTROL").Rows(0)("closureofloanac") = dsfam_arbdtl.Tables("table").Rows(0)("closureofloanac")
                                    dsRtn.Tables("TBLCONTROL").Rows(0)("withdrawl") = dsfam_arbdtl.Tables("table").Rows(0)("withdrawl")
                                    dsRtn.Tables("TBLCONTROL").Rows(0)("sarfaesi") = dsfam_arbdtl.Tables("table").Rows(0)("WhetherPendingUnderSARFAESI")
                                    dsRtn.Tables("TBLCONTROL").Rows(0)("status") = dsfam_arbdtl.Tables("table").Rows(0)("status")

                                    ' The "-1" set here does not survive, because each grid call
                                    ' below replaces StrRet with its own result array.
                                    StrRet(0) = "-1"


                                    StrRet = objdal.FuncINV_sFetchCoborrower(strUnqID, strOPNo, AllowOverride)
                                    If StrRet(0) = "-1" Then
                                        dsCoborrowerDetails = New DataSet
                                        dsCoborrowerDetails = objTDll.FnXMLToDS(StrRet(1), "")
                                        dtCoborrower = New DataTable("TBLCONTROL")
                                        dtCoborrower = New DataTable
                                        ' The view grids write their own columns, such as
                                        ' coborrowername_GrdXml and mortgagorname_GrdXml, rather
                                        ' than the GrdCoBorrower_GrdXml and Mortgagor_GrdXml
                                        ' columns used by N and M.
                                        dtCoborrower.Columns.Add("coborrowername_GrdXml", Type.GetType("System.String"))
                                        drCoborrower = dtCoborrower.NewRow()
                                        dtCoborrower.Rows.Add(drCoborrower)
                                        dtAddBus = New DataTable
                                        dsAddItem = New DataSet
                                        dtAddBus = dsCoborrowerDetails.Tables(0).Copy
                                        dsAddItem.Tables.Add(dtAddBus)
                                        dsAddItem.Tables(0).TableName = "ITEMDET"
                                        dsAddItem.DataSetName = "NewDataSet"
                                        dtCoborrower.Rows(0)("coborrowername_GrdXml") = objTDll.FnXMLInAttrFrmt(dsAddItem)
                                        dsRtn.Tables("TBLCONTROL").Rows(0)("coborrowername_GrdXml") = objTDll.FnXMLInAttrFrmt(dsAddItem)
                                        dsRtn.Tables.Add(dtCoborrower)
                                    End If

                                    StrRet = objdal.FuncINV_sFetchMortgagor(strUnqID, strOPNo, AllowOverride)
                                    If StrRet(0) = "-1" Then
                                        dsMortgagorDetails = New DataSet
                                        dsMortgagorDetails = objTDll.FnXMLToDS(StrRet(1), "")
                                        dtMortgagordetl = New DataTable("TBLCONTROL")
                                        dtMortgagordetl = New DataTable
                                        dtMortgagordetl.Columns.Add("mortgagorname_GrdXml", Type.GetType("System.String"))
                                        drMortgagedet = dtMortgagordetl.NewRow()
                                        dtMortgagordetl.Rows.Add(drMortgagedet)
                                        dtAddBus = New DataTable
                                        dsAddItem = New DataSet
                                        dtAddBus = dsMortgagorDetails.Tables(0).Copy
                                        dsAddItem.Tables.Add(dtAddBus)
                                        dsAddItem.Tables(0).TableName = "ITEMDET"
                                        dsAddItem.DataSetName = "NewDataSet"
                                        dtMortgagordetl.Rows(0)("mortgagorname_GrdXml") = objTDll.FnXMLInAttrFrmt(dsAddItem)
                                        dsRtn.Tables("TBLCONTROL").Rows(0)("mortgagorname_GrdXml") = objTDll.FnXMLInAttrFrmt(dsAddItem)
                                        dsRtn.Tables.Add(dtMortgagordetl)
                                    End If

                                    StrRet = objdal.FuncINV_sFetchGurantorName(strUnqID, strOPNo, AllowOverride)
                                    If StrRet(0) = "-1" Then
                                        dsGurantordetl = New DataSet
                                        dsGurantordetl = objTDll.FnXMLToDS(StrRet(1), "")
                                        dtGurantordetl = New DataTable("TBLCONTROL")
                                        dtGurantordetl = New DataTable
                                        dtGurantordetl.Columns.Add("gurantorname_GrdXml", Type.GetType("System.String"))
                                        drGuarntordetl = dtGurantordetl.NewRow()
                                        dtGurantordetl.Rows.Add(drGuarntordetl)
                                        dtAddBus = New DataTable
                                        dsAddItem = New DataSet
                                        dtAddBus = dsGurantordetl.Tables(0).Copy
                                        dsAddItem.Tables.Add(dtAddBus)
                                        dsAddItem.Tables(0).TableName = "ITEMDET"
                                        dsAddItem.DataSetName = "NewDataSet"
                                        dtGurantordetl.Rows(0)("gurantorname_GrdXml") = objTDll.FnXMLInAttrFrmt(dsAddItem)
                                        dsRtn.Tables("TBLCONTROL").Rows(0)("gurantorname_GrdXml") = objTDll.FnXMLInAttrFrmt(dsAddItem)
                                        dsRtn.Tables.Add(dtGurantordetl)
                                    End If

                                    StrRet = objdal.FuncINV_sFetchDisbursementDetails(strUnqID, strOPNo, AllowOverride)
                                    If StrRet(0) = "-1" Then

                                        dsDusbursementdetl = New DataSet
                                        dsDusbursementdetl = objTDll.FnXMLToDS(StrRet(1), "")
                                        dtDusbursementdetl = New DataTable("TBLCONTROL")
                                        dtDusbursementdetl = New DataTable
                                        dtDusbursementdetl.Columns.Add("disbursementdetails_GrdXml", Type.GetType("System.String"))
                                        drDisburseDetl = dtDusbursementdetl.NewRow()
                                        dtDusbursementdetl.Rows.Add(drDisburseDetl)
                                        dtAddBus = New DataTable
                                        dsAddItem = New DataSet
                                        dtAddBus = dsDusbursementdetl.Tables(0).Copy
                                        dsAddItem.Tables.Add(dtAddBus)
                                        dsAddItem.Tables(0).TableName = "ITEMDET"
                                        dsAddItem.DataSetName = "NewDataSet"
                                        dtDusbursementdetl.Rows(0)("disbursementdetails_GrdXml") = objTDll.FnXMLInAttrFrmt(dsAddItem)
                                        dsRtn.Tables("TBLCONTROL").Rows(0)("disbursementdetails_GrdXml") = objTDll.FnXMLInAttrFrmt(dsAddItem)
                                        dsRtn.Tables.Add(dtDusbursementdetl)
                                    End If

                                    StrRet = objdal.FuncINV_sFetchDocumentsList(strUnqID, strOPNo, AllowOverride)
                                    If StrRet(0) = "-1" Then
                                        dsDocumentList = New DataSet
                                        dsDocumentList = objTDll.FnXMLToDS(StrRet(1), "")
                                        dtDocumentsList = New DataTable("TBLCONTROL")
                                        dtDocumentsList = New DataTable
                                        dtDocumentsList.Columns.Add("documentslist_GrdXml", Type.GetType("System.String"))
                                        drDocumentList = dtDocumentsList.NewRow()
                                        dtDocumentsList.Rows.Add(drDocumentList)
                                        dtAddBus = New DataTable
                                        dsAddItem = New DataSet
                                        dtAddBus = dsDocumentList.Tables(0).Copy
                                        dsAddItem.Tables.Add(dtAddBus)
                                        dsAddItem.Tables(0).TableName = "ITEMDET"
                                        dsAddItem.DataSetName = "NewDataSet"
                                        dtDocumentsList.Rows(0)("documentslist_GrdXml") = objTDll.FnXMLInAttrFrmt(dsAddItem)
                                        dsRtn.Tables("TBLCONTROL").Rows(0)("documentslist_GrdXml") = objTDll.FnXMLInAttrFrmt(dsAddItem)
                                        dsRtn.Tables.Add(dtDocumentsList)

                                    End If

                                    StrRet = objdal.FuncINV_sFetchMortgageDetails(strUnqID, strOPNo, AllowOverride)
                                    If StrRet(0) = "-1" Then
                                        dsMortgageDetailsList = New DataSet
                                        dsMortgageDetailsList = objTDll.FnXMLToDS(StrRet(1), "")
                                        dtMortgageDetailslist = New DataTable("TBLCONTROL")
                                        dtMortgageDetailslist = New DataTable
                                        dtMortgageDetailslist.Columns.Add("mortgagedetails_GrdXml", Type.GetType("System.String"))
                                        drMortgageDetailsList = dtMortgageDetailslist.NewRow()
                                        dtMortgageDetailslist.Rows.Add(drMortgageDetailsList)
                                        dtAddBus = New DataTable
                                        dsAddItem = New DataSet
                                        dtAddBus = dsMortgageDetailsList.Tables(0).Copy
                                        dsAddItem.Tables.Add(dtAddBus)
                                        dsAddItem.Tables(0).TableName = "ITEMDET"
                                        dsAddItem.DataSetName = "NewDataSet"
                                        dtMortgageDetailslist.Rows(0)("mortgagedetails_GrdXml") = objTDll.FnXMLInAttrFrmt(dsAddItem)
                                        dsRtn.Tables("TBLCONTROL").Rows(0)("mortgagedetails_GrdXml") = objTDll.FnXMLInAttrFrmt(dsAddItem)
                                        dsRtn.Tables.Add(dtMortgageDetailslist)
                                    End If

                                    StrRet = objdal.FuncINV_sPropertyDetails(strUnqID, strOPNo, AllowOverride)
                                    If StrRet(0) = "-1" Then
                                        dsPropertyDetails = New DataSet
                                        dsPropertyDetails = objTDll.FnXMLToDS(StrRet(1), "")
                                        dtPropertyDetailslist = New DataTable("TBLCONTROL")
                                        dtPropertyDetailslist = New DataTable
                                        dtPropertyDetailslist.Columns.Add("propertydetails_GrdXml", Type.GetType("System.String"))
                                        drPropertyDetailsList = dtPropertyDetailslist.NewRow()
                                        dtPropertyDetailslist.Rows.Add(drPropertyDetailsList)
                                        dtAddBus = New DataTable
                                        dsAddItem = New DataSet
                                        dtAddBus = dsPropertyDetails.Tables(0).Copy
                                        dsAddItem.Tables.Add(dtAddBus)
                                        dsAddItem.Tables(0).TableName = "ITEMDET"
                                        dsAddItem.DataSetName = "NewDataSet"
                                        dtPropertyDetailslist.Rows(0)("propertydetails_GrdXml") = objTDll.FnXMLInAttrFrmt(dsAddItem)
                                        dsRtn.Tables("TBLCONTROL").Rows(0)("propertydetails_GrdXml") = objTDll.FnXMLInAttrFrmt(dsAddItem)
                                        dsRtn.Tables.Add(dtPropertyDetailslist)
                                    End If

                                    If StrRetLcl(0) = "-1" Then
                                        dsRtn = objTDll.FnXMLToDS(StrRetLcl(1), "")
                                    End If
                                    ' Slot 0 is set back to "-1" because the last grid call left
                                    ' its own status in StrRet.
                                    StrRet(0) = "-1"
                                End If
                            End If
                        End If


                    Else
                        StrRet(0) = "0"
                        ' P019 is appended as a PROCESS message and StrRet(0) becomes "0". No view
                        ' field is filled in this case.
                        strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P019", "PROCESS", objTDll.FNReadResource("P019", strlang, "MSG"), "")
                    End If


                    If strOPRTN = "N" Or strOPRTN = "V" Or strOPRTN = "M" Or strOPRTN = "U" Then

                        Dim strAutoRet(3) As String
                        ' The addresses are looked up again by branch, product and account, as in
                        ' the other loads. Each lookup writes its column only when it returns
                        ' "-1".
                        strAutoRet = objdal.FuncFetchAddDetl(strUnqID, strLclBrID, strLclPrdID, strLclAcctID, "1")
                        If strAutoRet(0) = "-1" Then
                            dsfam_arbdtl = New DataSet
                            dsfam_arbdtl = objTDll.FnXMLToDS(strAutoRet(1), "")
                            dsRtn.Tables("TBLCONTROL").Rows(0)("BoBusAdd") = objTDll.FnXMLInAttrFrmt(dsfam_arbdtl)
                        End If

                        strAutoRet = objdal.FuncFetchAddDetl(strUnqID, strLclBrID, strLclPrdID, strLclAcctID, "2")

                        If strAutoRet(0) = "-1" Then
                            dsfam_arbdtl = New DataSet
                            dsfam_arbdtl = objTDll.FnXMLToDS(strAutoRet(1), "")
                            dsRtn.Tables("TBLCONTROL").Rows(0)("BoResAdd") = objTDll.FnXMLInAttrFrmt(dsfam_arbdtl)
                        End If
                    End If

                End If

                ' Only U and unrecognised operations reach this point, since N, M and V return
                ' earlier.
                objWELNONOGEN.FnChngEntColValues(ColnEntVar, "evTaskName", "ChkLstBoxLoad")

                StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg)
                Return StrRet
            Catch ex As Exception
                Throw
            End Try
        Finally
            ' This Finally block runs after every Return above, so the connection opened under
            ' strUnqID is always closed.
            objtxn.FuncCloseConnection(strUnqID)
        End Try
    End Function
    ''' <summary>
    ''' Deletes the entry for the OPNo in the request together with its pending records, with commit
    ''' and rollback handled inline. A commit happens only when both FnDeleteARCReg and
    ''' FnDelUnAuthRecs return "-1".
    ''' </summary>
    Public Function FnDeleteFrmDB(ByVal strXml As String, Optional ByVal AllowOverride As Boolean = False) As String()
        Try
            Dim strUsrID As String
            Dim strLogDt As String
            Dim strTmp(2) As String
            Dim strDateTime As String
            Dim strDelScrMnVal As String
            Dim strDelOPNo As String
            Dim strInstNo As String
            Dim strLsfType As String
            Dim strArrear As String
            Dim strPayAcc As String
            Dim strLsrType As String

            ' The request is parsed directly here rather than through FnAssgnEvToStr, so the event
            ' fields and strconn are read one by one below.
            objXMLMsg.FuncGetXMLString(strXml, ColnEntVar, dsRtn, strerrmsg, _ScrXmlSchema)
            strScrID = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evScrId")
            strUsrID = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evUsrId")
            strOPRTN = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evOprtnTag")
            StrMnuId = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evMnuId")
            strLogDt = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evLogDt")
            strDateTime = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evDateTime")
            ' StrOprBrId receives evScrId, the same as in FnFetchFrmDB. StrBrId on the next line
            ' overwrites the class field that FnGetAutoNum reads.
            StrOprBrId = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evScrId")
            strlang = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evUsrBrwLang")
            StrBrId = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evBrId")
            ' The key is built from the same three values as in FnAssgnEvToStr, but spaces are
            ' kept. Example: "AB", "M7" and "12 30" give "ABM712 30". That same string is used
            ' here for the connection, the transaction and the close.
            strUnqID = strUsrID & StrMnuId & strDateTime
            strconn = objBbkConfig.GetCnStr
            ' The connection result is not kept. A ReadCommitted transaction begins at once, as in
            ' FnSetToDB.
            objtxn.FuncCreateConnection(strUnqID, strconn)
            tranmode2 = objtxn.FuncBeginTransaction(strUnqID, TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.ReadCommitted)
            ' The same opno column supplies both the record to delete and the key of the pending
            ' records to clear.
            strDelOPNo = dsRtn.Tables(0).Rows(0)("opno")
            strDelScrMnVal = dsRtn.Tables(0).Rows(0)("opno")
            ' FnDeleteARCReg removes the entry by OPNo, and its "0" or "-1" status chooses the
            ' path below.
            strLclRet = objdal.FnDeleteARCReg(strUnqID, strDelOPNo, strArrear)


            If strLclRet(0) = "0" Then
                strTmp(0) = "0"
                strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "E001", "Error", objTDll.FNReadResource("E001", strlang, "MSG"), "")

                ' A "0" from the delete reports E001 and rolls back.
                objtxn.FuncRollbackTransaction(strUnqID)

            ElseIf strLclRet(0) = "-1" Then

                Dim arrDelUnAuthRecs(3) As String
                ' Pending records are cleared under this screen's own menu and the same opno
                ' value, inside the same transaction as the delete. Either both take effect or
                ' neither does.
                arrDelUnAuthRecs = objuna.FnDelUnAuthRecs(strUnqID, StrMnuId, strDelScrMnVal, strlang)
                If arrDelUnAuthRecs(0) = "-1" Then
                    strTmp(0) = "-1"
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P002", "Process", objTDll.FNReadResource("P002", strlang, "MSG"), "")

                    ' The commit happens only after both calls returned "-1", and P002 is reported
                    ' for it.
                    objtxn.FuncCommitTransaction(strUnqID)

                Else
                    ' A failed pending-record removal also rolls back the delete above.
                    strTmp(0) = "0"
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "E001", "Error", objTDll.FNReadResource("E001", strlang, "MSG"), "")

                    objtxn.FuncRollbackTransaction(strUnqID)
                End If

            End If

            ' The response carries dsRtn as parsed, with the delete messages appended.
            strTmp(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg)
            Return strTmp
        Catch
            Throw
        Finally
            objtxn.FuncCloseConnection(strUnqID)
        End Try
    End Function
    Private Function FnAssignDescrFlds(ByVal ds As DataSet)


        Try
            Dim dsBrCode As New DataSet
            Dim strBrRet() As String
            If strBrRet(0) = "-1" Then
                dsBrCode = objTheDll.FnXMLToDS(strBrRet(1), "")
                If Not ds.Tables("FAM_tMasterCreation").Columns.Contains("DBrID") Then
                    ds.Tables("FAM_tMasterCreation").Columns.Add("DBrID")
                    ds.Tables("FAM_tMasterCreation").Columns.Add("DSellerCode")

                End If
                ds.Tables("LON_tInstEnt").Rows(0)("DBrID") = dsBrCode.Tables(0).Rows(0)("BrName")
                ds.Tables("LON_tInstEnt").Rows(0)("DSellerCode") = dsBrCode.Tables(0).Rows(0)("SellerCode")

            End If
        Catch ex As Exception
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Returns the list items for strPurpose as XML. The request is parsed into the class-level ds
    ''' first, because the LCharge branch reads its product from there.
    ''' </summary>
    Public Function FnRtnListItem(ByVal strPurpose As String, ByVal strxml As String) As String
        Try
            Dim AddlColl As New Collection
            Dim listColl As Collection
            listColl = New Collection
            Dim dsSV As New DataSet

            ' Besides parsing the request into ds, this call sets strUnqID and strconn, which the
            ' connection below needs.
            Call FnAssgnEvToStr(strxml, ColnEntVar, ds)

            ' Only a connection is opened here. Nothing in this method begins a transaction, so
            ' the list read needs no commit.
            objtxn.FuncCreateConnection(strUnqID, strconn)
            ' For LCharge the product ID is sent as @P_PrdID. An empty CUS_tShrAcctMst or a null
            ' PrdID sends "Manual" instead.
            If strPurpose = "LCharge" Then
                If ds.Tables("CUS_tShrAcctMst").Columns.Contains("PrdID") Then
                    If ds.Tables("CUS_tShrAcctMst").Rows.Count > 0 Then
                        ' A DBNull PrdID is replaced with "Manual", because assigning DBNull to a
                        ' String would throw.
                        If IsDBNull(ds.Tables("CUS_tShrAcctMst").Rows(0)("PrdID")) Then
                            strPrdId = "Manual"
                        Else
                            strPrdId = ds.Tables("CUS_tShrAcctMst").Rows(0)("PrdID")
                        End If
                    Else
                        strPrdId = "Manual"
                    End If
                End If
                ' Parameter names go into AddlColl and their values into listColl at the same
                ' position, so the two collections must always be added to in the same order.
                AddlColl.Add("@P_PrdID", Nothing, , )
                listColl.Add(strPrdId, Nothing, , )
            End If

            ObjWELNONO.FuncInitComp()
            ' For any purpose other than LCharge, both collections are passed empty, so the list
            ' is requested without parameters.
            DsObj = ObjWELNONO.FnRtnListItem(strUnqID, strPurpose, listColl, AddlColl)
            ' The list comes back as plain XML from FnDSToXML, not wrapped in the status array the
            ' other entry points return.
            Return (objTDll.FnDSToXML(DsObj))

        Catch ex As Exception
            Throw
        Finally
            objtxn.FuncCloseConnection(strUnqID)
        End Try
    End Function

    ''' <summary>
    ''' Every UI event recalculates TotalValue from NetRate, Quantity and Stt, whatever ctrlname and
    ''' Eventname are. The returned status is the one from FnGetDescFld1.
    ''' </summary>
    Public Function FnCallFrmUIEvent(ByVal xmlstr As String, ByVal ctrlname As String, ByVal Eventname As String, Optional ByVal AllowOverride As Boolean = False)
        Try
            Dim StrRetrn(2) As String
            Dim dsDepFDdtl As New DataSet
            Dim stremp As String
            Dim strtemp As String
            Dim dssel As DataSet


            strLclRet(0) = "-1"
            ' FnAssgnEvToStr provides strUnqID and strconn for the connection opened below, and ds
            ' receives the parsed request.
            Call FnAssgnEvToStr(xmlstr, ColnEntVar, ds)
            objXMLMsg.FuncGetXMLString(xmlstr, ColnEntVar, dsRtn, strerrmsg, _ScrXmlSchema)
            ' A DBNull in NetRate, Quantity or Stt throws InvalidCastException on conversion to
            ' String.
            StrNetRate = dsRtn.Tables("TBLCONTROL").Rows(0)("NetRate")
            strQuantity = dsRtn.Tables("TBLCONTROL").Rows(0)("Quantity")
            StrSTT = dsRtn.Tables("TBLCONTROL").Rows(0)("Stt")

            tranmode1 = objtxn.FuncCreateConnection(strUnqID, strconn)
            ' NetRate, Quantity and Stt are passed as strings. The TotalValue calculation is not
            ' done in this class; it comes back in the XML of slot 1.
            strLclRet = objdal.FnGetDescFld1(strUnqID, StrNetRate, strQuantity, StrSTT)
            dssel = objTDll.FnXMLToDS(strLclRet(1), "")

            ' FnGetDescFld1 must return a first row that has a TotalValue column.
            dsRtn.Tables("TBLCONTROL").Rows(0)("TotalValue") = dssel.Tables(0).Rows(0)("TotalValue")

            ' Only slot 1 is replaced. Slot 0 keeps FnGetDescFld1's own status, so a "0" from it
            ' reaches the caller even though TotalValue was copied.
            strLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg)

            Return strLclRet

        Catch
            Throw
        Finally
            ' With no transaction to settle, the Finally block only closes the connection, on
            ' success and on exceptions alike.
            objtxn.FuncCloseConnection(strUnqID)
        End Try

    End Function
    ''' <summary>
    ''' Fills TBLOMTASK with control states for the customer detail group. The FnTaskGroup arguments
    ''' are, in order, enable, visible, read-only, row-hide and clear, each "y" or "n". ds must
    ''' already contain TBLOMTASK with its columns.
    ''' </summary>
    Public Function Fntask(ByVal ds As DataSet, Optional ByVal strmode As String = "", Optional ByVal strCons As String = "I") As DataSet
        ' ds is changed in place. DataSet is a reference type, so the caller sees the rows added
        ' here, and the function's own return value is never assigned.
        Try
            Dim blnTaskAppnd As Boolean = False
            Dim stremp As String

            ' Modes U and H are both treated as read-only.
            If strmode = "U" Then
                strmode = "ReadOnly"
            End If

            If strmode = "H" Then
                strmode = "ReadOnly"
            End If

            ' AM keeps TXTConstCode and TXTPrdID visible but read-only. The group below is still
            ' set by strCons and the read-only check.
            If strmode = "AM" Then
                ' These two calls run first, so their rows come before the group rows in
                ' TBLOMTASK.
                Call FnTaskGroup(ds, "TXTConstCode", "y", "y", "y", "n", "n", , True)
                Call FnTaskGroup(ds, "TXTPrdID", "y", "y", "y", "n", "n", , True)
            End If
            ' Any mode other than U, H or ReadOnly uses the editable layout, including the empty
            ' default and AM.
            If Not strmode = "ReadOnly" Then
                ' strCons "I" shows the group as editable, and any other value hides its rows.
                If strCons = "I" Then
                    ' Every call passes IsNewDataRow True and appends its own row. Each of the
                    ' four blocks adds 17 rows, or 19 in AM mode with the two calls above.
                    Call FnTaskGroup(ds, "CBOEducation", "y", "y", "n", "n", "n", , True)
                    Call FnTaskGroup(ds, "CBOOccupation", "y", "y", "n", "n", "n", , True)
                    Call FnTaskGroup(ds, "CBOProffession", "y", "y", "n", "n", "n", , True)
                    Call FnTaskGroup(ds, "CBOEmployedIn", "y", "y", "n", "n", "n", , True)
                    Call FnTaskGroup(ds, "CBOGrade", "y", "y", "n", "n", "n", , True)
                    Call FnTaskGroup(ds, "TXTEmployersName", "y", "y", "n", "n", "n", , True)
                    Call FnTaskGroup(ds, "CBOHeadofthefamily", "y", "y", "n", "n", "n", , True)
                    Call FnTaskGroup(ds, "CBOMaritalStatus", "y", "y", "n", "n", "n", , True)
                    Call FnTaskGroup(ds, "CBOSurType", "y", "y", "n", "n", "n", , True)
                    Call FnTaskGroup(ds, "TXTMemFatHusLName", "y", "y", "n", "n", "n", , True)
                    Call FnTaskGroup(ds, "CBOTitle", "y", "y", "n", "n", "n", , True)
                    Call FnTaskGroup(ds, "TXTInitial_CUS_tDependentDetl", "y", "y", "n", "n", "n", , True)
                    Call FnTaskGroup(ds, "TXTDepndLName", "y", "y", "n", "n", "n", , True)
                    Call FnTaskGroup(ds, "CBODepndReln", "y", "y", "n", "n", "n", , True)
                    Call FnTaskGroup(ds, "TTDDepndDOB_TEXT", "y", "y", "n", "n", "n", , True)
                    Call FnTaskGroup(ds, "DivGRDDetail", "y", "y", "n", "n", "n", , True)
                    Call FnTaskGroup(ds, "btnAddToGRDDetail", "y", "y", "n", "n", "n", , True)
                Else
                    Call FnTaskGroup(ds, "CBOEducation", "n", "n", "n", "y", "n", , True)
                    Call FnTaskGroup(ds, "CBOOccupation", "n", "n", "n", "y", "n", , True)
                    Call FnTaskGroup(ds, "CBOProffession", "n", "n", "n", "y", "n", , True)
                    Call FnTaskGroup(ds, "CBOEmployedIn", "n", "n", "n", "y", "n", , True)
                    Call FnTaskGroup(ds, "CBOGrade", "n", "n", "n", "y", "n", , True)
                    Call FnTaskGroup(ds, "TXTEmployersName", "n", "n", "n", "y", "n", , True)
                    Call FnTaskGroup(ds, "CBOHeadofthefamily", "n", "n", "n", "y", "n", , True)
                    Call FnTaskGroup(ds, "CBOMaritalStatus", "n", "n", "n", "y", "n", , True)
                    Call FnTaskGroup(ds, "CBOSurType", "n", "n", "n", "y", "n", , True)
                    Call FnTaskGroup(ds, "TXTMemFatHusLName", "n", "n", "n", "y", "n", , True)
                    Call FnTaskGroup(ds, "CBOTitle", "n", "n", "n", "y", "n", , True)
                    Call FnTaskGroup(ds, "TXTInitial_CUS_tDependentDetl", "n", "n", "n", "y", "n", , True)
                    Call FnTaskGroup(ds, "TXTDepndLName", "n", "n", "n", "y", "n", , True)
                    Call FnTaskGroup(ds, "CBODepndReln", "n", "n", "n", "y", "n", , True)
                    Call FnTaskGroup(ds, "TTDDepndDOB_TEXT", "n", "n", "n", "y", "n", , True)
                    Call FnTaskGroup(ds, "DivGRDDetail", "n", "n", "n", "y", "n", , True)
                    Call FnTaskGroup(ds, "btnAddToGRDDetail", "n", "n", "n", "y", "n", , True)
                End If
            Else
                ' In read-only mode the group stays visible but read-only when strCons is "I". For
                ' any other strCons it is read-only with its rows hidden.
                If strCons = "I" Then
                    Call FnTaskGroup(ds, "CBOEducation", "n", "y", "y", "n", "n", , True)
                    Call FnTaskGroup(ds, "CBOOccupation", "n", "y", "y", "n", "n", , True)
                    Call FnTaskGroup(ds, "CBOProffession", "n", "y", "y", "n", "n", , True)
                    Call FnTaskGroup(ds, "CBOEmployedIn", "n", "y", "y", "n", "n", , True)
                    Call FnTaskGroup(ds, "CBOGrade", "n", "y", "y", "n", "n", , True)
                    Call FnTaskGroup(ds, "TXTEmployersName", "n", "y", "y", "n", "n", , True)
                    Call FnTaskGroup(ds, "CBOHeadofthefamily", "n", "y", "y", "n", "n", , True)
                    Call FnTaskGroup(ds, "CBOMaritalStatus", "n", "y", "y", "n", "n", , True)
                    Call FnTaskGroup(ds, "CBOSurType", "n", "y", "y", "n", "n", , True)
                    Call FnTaskGroup(ds, "TXTMemFatHusLName", "n", "y", "y", "n", "n", , True)
                    Call FnTaskGroup(ds, "CBOTitle", "n", "y", "y", "n", "n", , True)
                    Call FnTaskGroup(ds, "TXTInitial_CUS_tDependentDetl", "n", "y", "y", "n", "n", , True)
                    Call FnTaskGroup(ds, "TXTDepndLName", "n", "y", "y", "n", "n", , True)
                    Call FnTaskGroup(ds, "CBODepndReln", "n", "y", "y", "n", "n", , True)
                    Call FnTaskGroup(ds, "TTDDepndDOB_TEXT", "n", "y", "y", "n", "n", , True)
                    Call FnTaskGroup(ds, "DivGRDDetail", "n", "y", "y", "n", "n", , True)
                    Call FnTaskGroup(ds, "btnAddToGRDDetail", "n", "y", "y", "n", "n", , True)
                Else
                    Call FnTaskGroup(ds, "CBOEducation", "n", "n", "y", "y", "n", , True)
                    Call FnTaskGroup(ds, "CBOOccupation", "n", "n", "y", "y", "n", , True)
                    Call FnTaskGroup(ds, "CBOProffession", "n", "n", "y", "y", "n", , True)
                    Call FnTaskGroup(ds, "CBOEmployedIn", "n", "n", "y", "y", "n", , True)
                    Call FnTaskGroup(ds, "CBOGrade", "n", "n", "y", "y", "n", , True)
                    Call FnTaskGroup(ds, "TXTEmployersName", "n", "n", "y", "y", "n", , True)
                    Call FnTaskGroup(ds, "CBOHeadofthefamily", "n", "n", "y", "y", "n", , True)
                    Call FnTaskGroup(ds, "CBOMaritalStatus", "n", "n", "y", "y", "n", , True)
                    Call FnTaskGroup(ds, "CBOSurType", "n", "n", "y", "y", "n", , True)
                    Call FnTaskGroup(ds, "TXTMemFatHusLName", "n", "n", "y", "y", "n", , True)
                    Call FnTaskGroup(ds, "CBOTitle", "n", "n", "y", "y", "n", , True)
                    Call FnTaskGroup(ds, "TXTInitial_CUS_tDependentDetl", "n", "n", "y", "y", "n", , True)
                    Call FnTaskGroup(ds, "TXTDepndLName", "n", "n", "y", "y", "n", , True)
                    Call FnTaskGroup(ds, "CBODepndReln", "n", "n", "y", "y", "n", , True)
                    Call FnTaskGroup(ds, "TTDDepndDOB_TEXT", "n", "n", "y", "y", "n", , True)
                    Call FnTaskGroup(ds, "DivGRDDetail", "n", "n", "y", "y", "n", , True)
                    Call FnTaskGroup(ds, "btnAddToGRDDetail", "n", "n", "y", "y", "n", , True)
                End If
            End If
        Catch ex As Exception
            Throw
        End Try

    End Function

    ''' <summary>
    ''' Rebuilds TBLOMTASK and sets the account fields by customer type. Mem shows them, NonMem
    ''' hides their rows, and any other value leaves only the blank row.
    ''' </summary>
    Public Function FntaskMember(ByVal ds As DataSet, Optional ByVal strCusType As String = "", Optional ByVal strmode As String = "") As DataSet
        Try
            Dim blnTaskAppnd As Boolean = False
            Dim mdsDOB As DataColumnCollection
            Dim myRow As DataRow
            Dim strWhetherMem As String


            ' Remove throws ArgumentException when ds has no TBLOMTASK, so the caller must supply
            ' one.
            ds.Tables.Remove("TBLOMTASK")
            ' The new TBLOMTASK goes at the end of ds.Tables and has no columns until the block
            ' below adds them.
            ds.Tables.Add("TBLOMTASK")
            ' The blank row stays at index 0. The first FnTaskGroup call with IsNewDataRow True
            ' computes index 1 and appends a row there, so control entries start at row 1.
            myRow = ds.Tables("TBLOMTASK").NewRow()
            ' The blank row is added before the columns exist, so its cell in each column added
            ' afterwards is DBNull.
            ds.Tables("TBLOMTASK").Rows.Add(myRow)
            mdsDOB = ds.Tables("TBLOMTASK").Columns
            With mdsDOB
                ' These seven columns are the ones FnTaskGroup writes. FOCUSTOCTRL ends up "" in
                ' every row here, because no call passes a focus control.
                .Add("CTLID", Type.GetType("System.String"))
                .Add("ENABLE", Type.GetType("System.String"))
                .Add("VISIBLE", Type.GetType("System.String"))
                .Add("READONLY", Type.GetType("System.String"))
                .Add("ROWHIDE", Type.GetType("System.String"))
                .Add("CLEARCTL", Type.GetType("System.String"))
                .Add("FOCUSTOCTRL", Type.GetType("System.String"))
            End With

            ' Example: "Mem" yields 12 control rows after the blank one, 13 in all. "NonMem"
            ' yields 11 control rows, 12 in all. Any other value leaves the single blank row.
            strWhetherMem = ""
            If strCusType = "Mem" Then
                strWhetherMem = "ShowMemDet"
            ElseIf strCusType = "NonMem" Then
                strWhetherMem = "HideMemDet"
            Else
                strWhetherMem = ""
            End If

            ' As in Fntask, U and H select the read-only layout. strmode matters here only when
            ' the customer type is Mem.
            If strmode = "U" Then
                strmode = "ReadOnly"
            End If

            If strmode = "H" Then
                strmode = "ReadOnly"
            End If

            If strWhetherMem = "ShowMemDet" Then

                ' In read-only mode the member fields are visible but disabled.
                If strmode = "ReadOnly" Then

                    ' LBLAcctID and CBOWhetherRepatriate are additionally marked READONLY in this
                    ' layout.
                    Call FnTaskGroup(ds, "TXTAltID", "n", "y", "n", "n", "n", , True)
                    Call FnTaskGroup(ds, "TXTPrdID", "n", "y", "n", "n", "n", , True)

                    Call FnTaskGroup(ds, "LBLAcctID", "n", "y", "y", "n", "n", , True)
                    Call FnTaskGroup(ds, "CBOWhetherRepatriate", "n", "y", "y", "n", "n", , True)

                    Call FnTaskGroup(ds, "CBOAcctCyID", "n", "y", "n", "n", "n", , True)
                    Call FnTaskGroup(ds, "CKLChargeId", "n", "y", "n", "n", "n", , True)

                    ' The landing and constituent fields are shown only when WhetherRepatriate is
                    ' exactly "Yes", and their rows are hidden otherwise. CUS_tShrAcctMst must
                    ' hold a first row.
                    If ds.Tables("CUS_tShrAcctMst").Rows(0)("WhetherRepatriate") = "Yes" Then
                        Call FnTaskGroup(ds, "TXTPlaceOfLanding", "n", "y", "n", "n", "n", , True)
                        Call FnTaskGroup(ds, "TTDDtOfLandingIndia_TEXT", "n", "y", "n", "n", "n", , True)
                        Call FnTaskGroup(ds, "TTDDtOfLeaving_TEXT", "n", "y", "n", "n", "n", , True)
                        Call FnTaskGroup(ds, "TXTRepatriateCountry", "n", "y", "n", "n", "n", , True)

                        Call FnTaskGroup(ds, "TXTConstituent", "n", "y", "n", "n", "n", , True)
                        Call FnTaskGroup(ds, "TTFTXTConstituent", "n", "y", "n", "n", "n", , True)
                    Else
                        ' When WhetherRepatriate is not "Yes", these fields are written with
                        ' VISIBLE "n" and ROWHIDE "y", so the screen drops their rows entirely.
                        Call FnTaskGroup(ds, "TXTRepatriateCountry", "n", "n", "n", "y", "n", , True)
                        Call FnTaskGroup(ds, "TTDDtOfLeaving_TEXT", "n", "n", "n", "y", "n", , True)
                        Call FnTaskGroup(ds, "TTDDtOfLandingIndia_TEXT", "n", "n", "n", "y", "n", , True)
                        Call FnTaskGroup(ds, "TXTPlaceOfLanding", "n", "n", "n", "y", "n", , True)

                        Call FnTaskGroup(ds, "TXTConstituent", "n", "n", "n", "y", "n", , True)
                        Call FnTaskGroup(ds, "TTFTXTConstituent", "n", "n", "n", "y", "n", , True)
                    End If

                Else

                    ' In the editable layout the same controls are enabled, but LBLAcctID and
                    ' CBOWhetherRepatriate stay READONLY "y".
                    Call FnTaskGroup(ds, "TXTAltID", "y", "y", "n", "n", "n", , True)
                    Call FnTaskGroup(ds, "TXTPrdID", "y", "y", "n", "n", "n", , True)

                    Call FnTaskGroup(ds, "LBLAcctID", "y", "y", "y", "n", "n", , True)
                    Call FnTaskGroup(ds, "CBOWhetherRepatriate", "y", "y", "y", "n", "n", , True)

                    Call FnTaskGroup(ds, "CBOAcctCyID", "y", "y", "n", "n", "n", , True)
                    Call FnTaskGroup(ds, "CKLChargeId", "y", "y", "n", "n", "n", , True)

                    If ds.Tables("CUS_tShrAcctMst").Rows(0)("WhetherRepatriate") = "Yes" Then
                        Call FnTaskGroup(ds, "TXTPlaceOfLanding", "y", "y", "n", "n", "n", , True)
                        Call FnTaskGroup(ds, "TTDDtOfLandingIndia_TEXT", "y", "y", "n", "n", "n", , True)
                        Call FnTaskGroup(ds, "TTDDtOfLeaving_TEXT", "y", "y", "n", "n", "n", , True)
                        Call FnTaskGroup(ds, "TXTRepatriateCountry", "y", "y", "n", "n", "n", , True)

                        Call FnTaskGroup(ds, "TXTConstituent", "y", "y", "n", "n", "n", , True)
                        Call FnTaskGroup(ds, "TTFTXTConstituent", "y", "y", "n", "n", "n", , True)
                    Else
                        ' These fields stay enabled but are hidden together with their rows. This
                        ' differs from the read-only layout only in the ENABLE flag.
                        Call FnTaskGroup(ds, "TXTRepatriateCountry", "y", "n", "n", "y", "n", , True)
                        Call FnTaskGroup(ds, "TTDDtOfLeaving_TEXT", "y", "n", "n", "y", "n", , True)
                        Call FnTaskGroup(ds, "TTDDtOfLandingIndia_TEXT", "y", "n", "n", "y", "n", , True)
                        Call FnTaskGroup(ds, "TXTPlaceOfLanding", "y", "n", "n", "y", "n", , True)

                        Call FnTaskGroup(ds, "TXTConstituent", "y", "n", "n", "y", "n", , True)
                        Call FnTaskGroup(ds, "TTFTXTConstituent", "y", "n", "n", "y", "n", , True)
                    End If

                End If
            ElseIf strWhetherMem = "HideMemDet" Then

                ' Non-members get every account field's row hidden, whatever the mode.
                Call FnTaskGroup(ds, "TXTAltID", "y", "n", "n", "y", "n", , True)
                ' LBLAcctID and CBOWhetherRepatriate are also marked READONLY here, on top of
                ' being hidden.
                Call FnTaskGroup(ds, "TXTPrdID", "y", "n", "n", "y", "n", , True)
                Call FnTaskGroup(ds, "LBLAcctID", "y", "n", "y", "y", "n", , True)
                Call FnTaskGroup(ds, "CBOWhetherRepatriate", "y", "n", "y", "y", "n", , True)


                Call FnTaskGroup(ds, "TXTRepatriateCountry", "y", "n", "n", "y", "n", , True)
                Call FnTaskGroup(ds, "TTDDtOfLeaving_TEXT", "y", "n", "n", "y", "n", , True)
                Call FnTaskGroup(ds, "TTDDtOfLandingIndia_TEXT", "y", "n", "n", "y", "n", , True)
                Call FnTaskGroup(ds, "TXTPlaceOfLanding", "y", "n", "n", "y", "n", , True)
                Call FnTaskGroup(ds, "CBOAcctCyID", "y", "n", "n", "y", "n", , True)
                Call FnTaskGroup(ds, "TXTConstituent", "y", "n", "n", "y", "n", , True)
                Call FnTaskGroup(ds, "CKLChargeId", "y", "n", "n", "y", "n", , True)


            End If

        Catch ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' ScrXmlSchema is passed to every FuncGetXMLString call in this class and copied into objBL in
    ''' FnFetchFrmDB's N and M/V paths.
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
    ''' ScrXmlCaption is used only to set objBL's caption in FnFetchFrmDB.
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
    ''' Returns a sequence value for Purpose. When GetCurrentValue yields an empty string, the
    ''' sequence is initialised first. strlocation reaches GetNextValue only when the sequence
    ''' already exists.
    ''' </summary>
    Public Function FnSeqNoGen(ByVal strUnqID As String, ByVal Purpose As String, ByVal strlocation As String, Optional ByVal strPrefx As String = "", Optional ByVal strSuffx As String = "") As String

        Try
            Dim CurSeqXML As String
            Dim strNext As String
            With objseq


                ' VB compares Nothing as equal to "", so a Nothing result from GetCurrentValue
                ' also takes the initialising branch.
                CurSeqXML = .GetCurrentValue(strUnqID, Purpose)

                If CurSeqXML = "" Then
                    .InitializeSeqProperties(strUnqID, Purpose, 1, 1, "", , 1, , , , "")
                    ' After initialisation the first value is fetched with the prefix and suffix.
                    ' An existing sequence is fetched with strlocation and no prefix or suffix.
                    strNext = .GetNextValue(strUnqID, Purpose, strPrefx, strSuffx)
                    ' Assigning to FnSeqNoGen sets the return value. Both branches return the
                    ' Value column of the first row of the parsed result.
                    FnSeqNoGen = objTDll.FnXMLToDS(strNext, "").Tables(0).Rows(0)("Value")
                Else
                    strNext = .GetNextValue(strUnqID, Purpose, strlocation)
                    Return objTDll.FnXMLToDS(strNext, "").Tables(0).Rows(0)("Value")
                End If

            End With

        Catch
            Throw
        End Try
    End Function


    ''' <summary>
    ''' Writes one TBLOMTASK row of control flags for CtlID. With IsNewDataRow the target is one
    ''' past the last row, and a new row is appended there; without it the last row is overwritten.
    ''' Example: with 3 rows, i is 2, and IsNewDataRow makes it 3 and adds a fourth row.
    ''' </summary>
    Public Function FnTaskGroup(ByRef dsTask As DataSet, ByVal CtlID As String, Optional ByVal yRnEnable As Char = Nothing,
    Optional ByVal yRnVisible As Char = Nothing, Optional ByVal yRnReadOnly As Char = Nothing,
    Optional ByVal yRnRowHide As Char = Nothing, Optional ByVal yRnClearCtl As Char = Nothing,
    Optional ByVal FocusToCtlID As String = Nothing, Optional ByVal IsNewDataRow As Boolean = False)
        Try
            Dim i As Integer
            Dim DRw As DataRow
            ' Without IsNewDataRow the table must already hold a row, because an empty table gives
            ' i = -1.
            i = dsTask.Tables("TBLOMTASK").Rows.Count - 1
            If IsNewDataRow = True Then
                i = i + 1
                ' i equals Rows.Count at this point, so the test always holds and each call with
                ' IsNewDataRow appends a row. Example: an empty table gives i = 0 and adds the
                ' first row.
                If dsTask.Tables("TBLOMTASK").Rows.Count <= i Then
                    DRw = dsTask.Tables("TBLOMTASK").NewRow()
                    dsTask.Tables("TBLOMTASK").Rows.Add(DRw)
                End If
            End If
            ' Only row i is written. Earlier rows keep the flags they were given.
            dsTask.Tables("TBLOMTASK").Rows(i)("CTLID") = CtlID
            ' An omitted Char argument is Chr(0), which equals Nothing, so it writes an empty
            ' string rather than a flag.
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

            ' In VB an empty string equals Nothing, so an empty FocusToCtlID also writes "".
            If Not FocusToCtlID = Nothing Then
                dsTask.Tables("TBLOMTASK").Rows(i)("FOCUSTOCTRL") = FocusToCtlID
            Else
                dsTask.Tables("TBLOMTASK").Rows(i)("FOCUSTOCTRL") = ""
            End If

        Catch
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Takes the next sequence value and stores it back with SetNextValue. When the Changed column
    ''' of the result is not "0", the value returned by SetNextValue is used instead. With no table
    ''' or no row, the function returns Nothing.
    ''' </summary>
    Private Function FnSetAutoNum(ByVal strUnqID As String, ByVal strPurpose As String, ByVal strBrID As String)
        Dim dsSeq As DataSet
        Dim dsSet As DataSet
        Dim strAutoNum As String
        Try
            dsSeq = New DataSet
            dsSet = New DataSet
            With objseq
                ' GetNextValue receives strBrID from the caller here, whereas FnGetAutoNum uses
                ' the class-level StrBrId.
                dsSeq = objTDll.FnXMLToDS(.GetNextValue(strUnqID, strPurpose, strBrID), "")

                If dsSeq.Tables.Count > 0 Then
                    If dsSeq.Tables(0).Rows.Count > 0 Then
                        strAutoNum = dsSeq.Tables(0).Rows(0)("Value")
                        ' SetNextValue receives the value just read and an empty string in its
                        ' fourth position. Its result must have a first table with a row, which is
                        ' read without checks.
                        dsSet = objTDll.FnXMLToDS(.SetNextValue(strUnqID, strAutoNum, strPurpose, "", strBrID), "")

                        ' Changed is compared as text. Example: Changed "1" makes the function
                        ' return SetNextValue's Value instead of the one GetNextValue gave.
                        If Not dsSet.Tables(0).Rows(0)("Changed") = "0" Then
                            strAutoNum = dsSet.Tables(0).Rows(0)("Value")
                        End If

                        Return strAutoNum
                    End If
                End If
            End With

        Catch
            Throw
        Finally

        End Try
    End Function

    ''' <summary>
    ''' Reads the next value for strPurpose without calling SetNextValue, unlike FnSetAutoNum. The
    ''' location is the class-level StrBrId, which must be set before the call. Tables(0) is read
    ''' without a table-count check, so XML with no tables throws.
    ''' </summary>
    Private Function FnGetAutoNum(ByVal strUnqID As String, ByVal strPurpose As String)
        Dim dsSeq As DataSet
        Dim dsSet As DataSet
        Dim strAutoNum As String
        Try

            dsSeq = New DataSet
            dsSet = New DataSet
            With objseq
                ' FnFetchFrmDB's N path calls this with purpose "ARB", on the connection it has
                ' already opened under strUnqID.
                dsSeq = objTDll.FnXMLToDS(.GetNextValue(strUnqID, strPurpose, StrBrId), "")
                ' With no rows, the function ends without a Return and gives the caller Nothing.
                If dsSeq.Tables(0).Rows.Count > 0 Then
                    strAutoNum = dsSeq.Tables(0).Rows(0)("Value")
                    Return strAutoNum
                End If
            End With


        Catch
            Throw
        Finally

        End Try
    End Function



    ''' <summary>
    ''' Stamps the ITEMDET rows of an address XML with approval and audit fields for the operation.
    ''' For NC and GC, a "0" from FnChkApprv marks the entry approved by "Auto"; otherwise it stays
    ''' unapproved with SENDTOEDIT "Y". MC stamps only the modifier and date, and A always marks the
    ''' entry approved. CRTDBY and CRTDDT are stamped for every operation.
    ''' </summary>
    Private Function FnAssignAddsToDS(ByVal Purp As String, ByVal KeyFldID As String, ByVal SubID As String,
ByVal strAddsXml As String, ByVal AccessdDt As String,
ByVal AccessdBy As String, ByVal Oprtn As String) As String
        Try


            Dim dsAddsToAssign As New DataSet
            Dim dtt As New DataTable
            Dim TmpArrRet(2) As String


            ' The address XML must parse to a DataSet holding a table named ITEMDET, since every
            ' call below targets it.
            dsAddsToAssign = objTDll.FnXMLToDS(strAddsXml, "")
            If Oprtn = "NC" Or Oprtn = "GC" Then
                ' FnChkApprv is asked about this screen's own menu through the class-level
                ' strUnqID and StrMnuId. Its "0" status selects the auto-approved stamps.
                TmpArrRet = objuna.FnChkApprv(strUnqID, StrMnuId)
                If TmpArrRet(0) = "0" Then
                    ' A new column is filled in every ITEMDET row. A column that already exists
                    ' gets the value only in row 0, as FnAssignToDS works.
                    Call FnAssignToDS(dsAddsToAssign, "LSTAPPRVDBY", "Auto", "ITEMDET")
                    Call FnAssignToDS(dsAddsToAssign, "LSTAPPRVDDT", AccessdDt, "ITEMDET")
                    Call FnAssignToDS(dsAddsToAssign, "APPROVE", "Y", "ITEMDET")
                    Call FnAssignToDS(dsAddsToAssign, "REJECT", "N", "ITEMDET")
                    Call FnAssignToDS(dsAddsToAssign, "SENDTOEDIT", "N", "ITEMDET")

                Else
                    ' The empty values for LSTAPPRVDBY, LSTAPPRVDDT and REJECT only create the
                    ' columns, because FnAssignToDS writes nothing for an empty value.
                    Call FnAssignToDS(dsAddsToAssign, "LSTAPPRVDBY", "", "ITEMDET")
                    Call FnAssignToDS(dsAddsToAssign, "LSTAPPRVDDT", "", "ITEMDET")
                    Call FnAssignToDS(dsAddsToAssign, "APPROVE", "N", "ITEMDET")
                    Call FnAssignToDS(dsAddsToAssign, "REJECT", "", "ITEMDET")
                    Call FnAssignToDS(dsAddsToAssign, "SENDTOEDIT", "Y", "ITEMDET")
                End If

                ' PURPOSE, ID and SUBID are stamped for NC, GC and A, but not for MC.
                Call FnAssignToDS(dsAddsToAssign, "PURPOSE", Purp, "ITEMDET")
                Call FnAssignToDS(dsAddsToAssign, "ID", KeyFldID, "ITEMDET")
                Call FnAssignToDS(dsAddsToAssign, "SUBID", SubID, "ITEMDET")
            ElseIf Oprtn = "MC" Then
                Call FnAssignToDS(dsAddsToAssign, "LSTMODBY", AccessdBy, "ITEMDET")
                Call FnAssignToDS(dsAddsToAssign, "LSTMODDT", AccessdDt, "ITEMDET")
            ElseIf Oprtn = "A" Then
                TmpArrRet = objuna.FnChkApprv(strUnqID, StrMnuId)
                If TmpArrRet(0) = "0" Then
                    Call FnAssignToDS(dsAddsToAssign, "LSTAPPRVDBY", "Auto", "ITEMDET")
                    Call FnAssignToDS(dsAddsToAssign, "LSTAPPRVDDT", AccessdDt, "ITEMDET")
                    Call FnAssignToDS(dsAddsToAssign, "APPROVE", "Y", "ITEMDET")
                    Call FnAssignToDS(dsAddsToAssign, "REJECT", "N", "ITEMDET")
                    Call FnAssignToDS(dsAddsToAssign, "SENDTOEDIT", "N", "ITEMDET")
                Else
                    ' When FnChkApprv does not return "0", APPROVE, REJECT and SENDTOEDIT are
                    ' still set as approved, but LSTAPPRVDBY and LSTAPPRVDDT are not written.
                    Call FnAssignToDS(dsAddsToAssign, "APPROVE", "Y", "ITEMDET")
                    Call FnAssignToDS(dsAddsToAssign, "REJECT", "N", "ITEMDET")
                    Call FnAssignToDS(dsAddsToAssign, "SENDTOEDIT", "N", "ITEMDET")
                End If

                Call FnAssignToDS(dsAddsToAssign, "PURPOSE", Purp, "ITEMDET")
                Call FnAssignToDS(dsAddsToAssign, "ID", KeyFldID, "ITEMDET")
                Call FnAssignToDS(dsAddsToAssign, "SUBID", SubID, "ITEMDET")
            End If

            Call FnAssignToDS(dsAddsToAssign, "CRTDBY", AccessdBy, "ITEMDET")
            Call FnAssignToDS(dsAddsToAssign, "CRTDDT", AccessdDt, "ITEMDET")

            ' The stamped DataSet is returned as attribute-format XML, the same form FnFetchFrmDB
            ' uses for its grids.
            Return objTDll.FnXMLInAttrFrmt(dsAddsToAssign)

        Catch
            Throw
        End Try
    End Function
    ''' <summary>
    ''' TblNumber is a String, so Tables(TblNumber) looks the table up by name. A new column gets
    ''' ItmVal in every row, while an existing column gets it only in row inti, the class-level
    ''' index. An empty ItmVal changes no cell.
    ''' </summary>
    Private Function FnAssignToDS(ByRef DSet As DataSet, ByVal ItmName As String, ByVal ItmVal As String, Optional ByVal TblNumber As String = "0")


        'This FUNCTION ASSIGNS DYNAMIC COLUMNS AND VALUES TO Dataset AT RUNTIME
        Dim I As Integer

        Try
            ' With the default "0", the lookup is for a table named "0", not the first table.
            ' Every call in this class passes "ITEMDET".
            If Not DSet.Tables(TblNumber).Columns.Contains(ItmName) Then
                DSet.Tables(TblNumber).Columns.Add(ItmName, Type.GetType("System.String"))
                For I = 0 To DSet.Tables(TblNumber).Rows.Count - 1
                    ' An empty ItmVal leaves the new column DBNull in every row.
                    If Not ItmVal = "" Then
                        DSet.Tables(TblNumber).Rows(I)(ItmName) = ItmVal.ToString
                    End If
                Next
            Else
                If Not ItmVal = "" Then
                    DSet.Tables(TblNumber).Rows(inti)(ItmName) = ItmVal.ToString
                End If
            End If
        Catch
            Throw
        End Try

    End Function

    ''' <summary>
    ''' Adds the column and sets row 0. A column that already exists throws DuplicateNameException,
    ''' and the table needs at least one row.
    ''' </summary>
    Private Function FnAssignToDSAdd(ByRef DSet As DataSet, ByVal ItmName As String, ByVal ItmVal As String)
        'This FUNCTION ASSIGNS DYNAMIC COLUMNS AND VALUES TO Dataset AT RUNTIME
        Try
            ' Tables(0) is the first table by index, because this method takes no table argument.
            DSet.Tables(0).Columns.Add(ItmName, Type.GetType("System.String"))
            DSet.Tables(0).Rows(0)(ItmName) = ItmVal.ToString
        Catch ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Adds the column if it is absent, then writes a non-empty value into every row, whether or
    ''' not the column was new.
    ''' </summary>
    Private Function FnAssignToDSApp(ByRef DSet As DataSet, ByVal strItmName As String, ByVal strItmVal As String, Optional ByVal StrTblNum As String = "0")
        'This FUNCTION ASSIGNS DYNAMIC COLUMNS AND VALUES TO Dataset AT RUNTIME
        Dim i As Integer
        Dim blnColExists As Boolean = False
        Try
            ' Column names are compared here with an exact, case-sensitive string match. The
            ' default StrTblNum "0" is a lookup by name, as in FnAssignToDS.
            For i = 0 To DSet.Tables(StrTblNum).Columns.Count - 1
                If DSet.Tables(StrTblNum).Columns(i).ColumnName = strItmName Then
                    blnColExists = True
                    Exit For
                End If
            Next
            If Not blnColExists Then
                DSet.Tables(StrTblNum).Columns.Add(strItmName, Type.GetType("System.String"))
            End If
            ' Example: a table with 3 rows and the value "Y" gets "Y" in all 3 rows, replacing
            ' anything already there. An empty value leaves every row untouched.
            For i = 0 To DSet.Tables(StrTblNum).Rows.Count - 1
                If Not strItmVal = "" Then
                    DSet.Tables(StrTblNum).Rows(i)(strItmName) = strItmVal.ToString
                End If
            Next
        Catch
            Throw
        Finally

        End Try
    End Function


End Class
End Namespace
