Imports System.Resources
Imports WELNONO.WELNONOGEN
Imports WELNONOFRW.FRW
Imports WELNONOFRW.FRW.TTXMLMessage
Imports WELNONOFRW.FRW.TTDeveloper
Imports WELNONOFRW.FRW.TTDraft
Imports WELNONOFRW.FRW.TTUnAuthorized
Imports WELNONO.WELNONOGEN.CustomValidator
Imports WELNONO.WELNONOGEN.TTGenTables
Imports TTDataAccess.FRW.TTDataAccess.DAComCon
Imports WELNONOFRW.FRW.TTSeqCreator
Imports WELNONO.DAL_WELNONO
Imports WELNONO.INTACCTS_DAL
Imports WELNONO.INTACCTS.OM
Imports WELNONO.DAL_WELNONO.clsWELNONO

Namespace INTACCTS.OM
Partial Public Class OM_StockOfPrinting

    ''' <summary>
    ''' Configuration object whose GetCnStr supplies the connection string that each entry method
    ''' passes to FuncCreateConnection before it touches the database.
    ''' </summary>
    Dim objBbkConfig As New WELNONOFRW.FRW.CBS_Config.CBS_Config
    Dim objBL As New BL_StockOfPrinting
    Dim objdal As New WELNONO.INTACCTS_DAL.DAL_StockOfPrinting
    Dim ObjWELNONO As New WELNONO.DAL_WELNONO.clsWELNONO
    Dim objTDll As New WELNONOFRW.FRW.TTDeveloper.StrManip
    Dim objthedll As New WELNONOFRW.FRW.TTDeveloper.StrManip
    Dim objdraft As New WELNONOFRW.FRW.TTDraft.DAL_Draft
    Dim objuna As New WELNONOFRW.FRW.TTUnAuthorized.TTUnAuthorized
    Dim objWELNONOGEN As New WELNONO.WELNONOGEN.clsWELNONOGEN
    Dim objXMLMsg As New WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage
    ''' <summary>
    ''' objtxn holds the connection and transaction keyed by struniqueid for FnSetToDB and
    ''' FnFetchFrmDB. FnDeleteFrmDB opens through objtxn but commits, rolls back and closes through
    ''' objDATxn using the same key.
    ''' </summary>
    Private objtxn As New TTDataAccess.FRW.TTDataAccess.DAComCon
    Private objDATxn As New TTDataAccess.FRW.TTDataAccess.DAComCon
    Private objSeqGen As New WELNONOFRW.FRW.TTSeqCreator.DAComCon_SeqCreator
    ''' <summary>
    ''' Holds evOprtnTag from the latest FnSetToDB or FnDeleteFrmDB call and picks which branch of
    ''' that method runs.
    ''' </summary>
    Dim mode As String
    Dim strerrmsg As String
    Private _ScrXmlSchema, _ScrXmlCaption As String
    Dim strconn, passval As String
    ''' <summary>
    ''' Result arrays shared by the whole instance: element 0 is "-1" for success or "0" for
    ''' failure, and element 1 carries the reply XML. Dim X(2) gives three slots, 0 to 2. FnReject
    ''' and FnApprove report through StrLclRet(0), and FnSetToDB reads that slot afterwards to
    ''' choose commit or rollback.
    ''' </summary>
    Dim StrRet(2) As String
    Dim StrLRet(2) As String
    Dim StrLclRet(2) As String
    ''' <summary>
    ''' Filled from the entity-variable collection by each public entry method. FnReject, FnApprove
    ''' and FnAssignAddsToDS read them without setting them, so they only give meaningful results
    ''' after an entry method has run on the same instance.
    ''' </summary>
    Dim strScreen, strCrtdBy, strCrtdDt, struniqueid, strMnuid, strScrMnVal, strTblName, strlang, strtxnflag As String
    Dim strCrtdDtTm, strapprove As String
    Dim strPKID As String
    Dim strDispFields As String
    Dim strscreenxml As String
    Dim StrOprBrID As String
    Dim strbrid, strprdid, stracctid, OprBrID As String
    Dim strPrdtID(2) As String
    Dim strMsgID As String
    Dim StringXml As String
    Dim Ret(2) As String
    ''' <summary>
    ''' Backing fields for the Parent properties; nothing in this class reads them.
    ''' </summary>
    Dim _ParentMnuId, _ParentScrId, _ParentXML As String
    Dim tranmode1, tranmode2 As Boolean
    ''' <summary>
    ''' True while FnDeleteFrmDB has begun a transaction that it has not yet committed or rolled
    ''' back. Its Finally block rolls back while this is still set, so an exception never leaves the
    ''' transaction open.
    ''' </summary>
    Dim TxnFlag As Boolean = False
    Dim EFlag As Boolean
    Dim strXML As String
    Dim strretval As String
    Dim StrMsgParam As String
    Dim straddxml As String
    Dim dsAddRef As New DataSet
    Dim dsadd As New DataSet
    Dim dradd As DataRow
    Dim stradd As String
    Dim count, i, j As Integer
    Dim StrAddRet(2) As String
    Dim StrCommitFld As String
    Dim dsAddUpd As New DataSet
    Dim objadd As New DAL_Address
    Dim dsby As New DataSet
    Dim ds1 As New DataSet
    Dim dss1 As New DataSet
    Dim dssupd As New DataSet
    Dim Dsparam As New DataSet
    Dim dsdraft As New DataSet
    Dim dss As New DataSet
    Dim dshdr As New DataSet
    Dim dssnew As New DataSet
    ''' <summary>
    ''' Screen dataset parsed by the latest FuncGetXMLString call. It is shared, so FnReject and
    ''' FnApprove read its TBLCONTROL Code from the request that FnSetToDB has just parsed.
    ''' </summary>
    Dim ds As New DataSet
    Dim dsstat As New DataSet
    Dim dsreturn As New DataSet
    ''' <summary>
    ''' The H and V branches of FnFetchFrmDB copy this dataset only when it has at least one table.
    ''' </summary>
    Dim DsSel As New DataSet
    Dim dsDesc As New DataSet
    Dim dsobj As New DataSet
    Dim colparam As Collection
    ''' <summary>
    ''' Entity-variable collection that FuncGetXMLString fills from the request and FuncSetXMLString
    ''' writes back into every reply. Values are read with FnRtnEntColValue and changed with
    ''' FnChngEntColValues.
    ''' </summary>
    Dim ColnEntVar() As Collection


    ''' <summary>
    ''' Parses the request, copies the evBrID entity value into row 0 of TBLCONTROL and returns
    ''' {"-1", reply XML}. It throws if TBLCONTROL has no row. Only the operating branch field is
    ''' updated; no connection is opened.
    ''' </summary>
    Public Function FnInitPage(ByVal strXml As String, Optional ByVal AllowOverride As Boolean = False) As String()
        Try
            Dim objDs As New DataSet
            Dim StrAccRetVal(2) As String
            objDs.DataSetName = "DETAIL"
            Call objXMLMsg.FuncGetXMLString(strXml, ColnEntVar, objDs, strerrmsg, _ScrXmlSchema)
            objDs.Tables("TBLCONTROL").Rows(0).Item("BrID") = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evBrID")
            StrOprBrID = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evBrId")
            ' Element 0 "-1" marks success for the caller, and element 2 stays Nothing.
            StrAccRetVal(0) = "-1"
            StrAccRetVal(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, objDs, strerrmsg)
            Return StrAccRetVal

        Catch
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Saves a screen according to evOprtnTag: NC/GC creates stock details, MC updates them, and R
    ''' or A rejects or approves through FnReject or FnApprove. A connection keyed by struniqueid is
    ''' opened up front, and the Finally block closes it on every exit. allowoverride is passed to
    ''' the DAL unchanged as a string.
    ''' </summary>
    Public Function FnSetToDB(ByVal strXml As String, ByVal allowoverride As String) As String()
        Try
            Dim strUnAuth As String
            Dim ConprnvlDet As String
            Dim BRSprnvlDet As String
            Dim OTSprnvlDet As String
            Dim valbrid As String
            Dim valcode As String
            Dim CheckPassOrFail As String

            Call objXMLMsg.FuncGetXMLString(strXml, ColnEntVar, ds, strerrmsg, _ScrXmlSchema)
            strScreen = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evScrId")
            strCrtdBy = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evUsrId")
            strCrtdDt = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evLogDt")
            strMnuid = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evMnuId")
            strPKID = ds.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID")
            strlang = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evUsrBrwLang")
            StrOprBrID = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evBrId")
            mode = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evOprtnTag")
            strDispFields = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evBrId")
            strCrtdDtTm = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evDateTime")
            ' Connection key built from menu id, user id and request date-time with every space
            ' removed. For example, "A B", "C" and "D E" give "ABCDE". The same key must reach
            ' every objtxn call for one request.
            struniqueid = strMnuid & strCrtdBy & strCrtdDtTm
            struniqueid = Replace(struniqueid, " ", "")
            passval = objTDll.FnDSToXML(ds)
            strbrid = ds.Tables("TBLCONTROL").Rows(0).Item("BrID")
            strPrdtID(0) = ds.Tables("TBLCONTROL").Rows(0).Item("Code")
            OprBrID = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evBrID")
            strScrMnVal = ds.Tables("TBLCONTROL").Rows(0).Item("Code")

            ' passval is a snapshot of the parsed dataset. The NC branch takes it again before
            ' FnInsertUnAuth so the stored copy matches ds at that moment.
            passval = objTDll.FnDSToXML(ds)
            strconn = objBbkConfig.GetCnStr
            ' Opened before the branch test because FnReject and FnApprove also run their calls on
            ' this key.
            tranmode1 = objtxn.FuncCreateConnection(struniqueid, strconn)
            If mode = "NC" Or mode = "GC" Then
                objBL.ScrXmlSchema = _ScrXmlSchema
                objBL.ScrXmlCaption = _ScrXmlCaption
                strbrid = ds.Tables("TBLCONTROL").Rows(0).Item("BrID")
                strPrdtID(0) = ds.Tables("TBLCONTROL").Rows(0).Item("Code")
                ' The serialized transaction begins before FnStockMasterDetails so that the stock
                ' write and the FnInsertUnAuth row commit or roll back together.
                tranmode2 = objtxn.FuncBeginTransaction(struniqueid, USAGE_SERIALIZED)
                StrLclRet = objdal.FnStockMasterDetails(struniqueid, strXml, allowoverride)
                ' When FnStockMasterDetails does not return "-1", control falls out of this If.
                ' The common tail at the end then rolls back because StrLclRet(0) is not "-1", and
                ' it returns the DAL's array with element 1 replaced by the reply XML.
                If StrLclRet(0) = "-1" Then

                    passval = objTDll.FnDSToXML(ds)
                    ' Stores the serialized ds under screen id, Code and operating branch, with an
                    ' empty fifth argument; the result replaces StrLclRet.
                    StrLclRet = objuna.FnInsertUnAuth(struniqueid, strScreen, strScrMnVal, OprBrID, "", strCrtdBy, strCrtdDt, passval)
                    If StrLclRet(0) = "-1" Then
                        Call objtxn.FuncCommitTransaction(struniqueid)
                        ' P006 is appended to strerrmsg, with its text read from the resource file
                        ' in the user's browser language, before the reply is rebuilt.
                        strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P006", "PROCESS", objTDll.FNReadResource("P006", strlang, "MSG"))
                        StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                        StrLclRet(0) = "-1"
                        FnSetToDB = StrLclRet
                        Exit Function
                    Else
                        ' A failed FnInsertUnAuth undoes the stock write as well and reports
                        ' Err001 with status "0".
                        Call objtxn.FuncRollbackTransaction(struniqueid)
                        strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "Err001", "Error", objTDll.FNReadResource("Err001", strlang, "MSG"))
                        StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                        StrLclRet(0) = "0"
                        FnSetToDB = StrLclRet
                        Exit Function
                    End If
                End If
            ElseIf mode = "MC" Or mode = "GC" Then
                objBL.ScrXmlSchema = _ScrXmlSchema
                objBL.ScrXmlCaption = _ScrXmlCaption
                StrLclRet(0) = "-1"
                If StrLclRet(0) = "0" Then
                    strerrmsg = StrLclRet(1)
                    StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                    StrLclRet(0) = "-1"
                    FnSetToDB = StrLclRet
                    Exit Function
                End If
                strconn = objBbkConfig.GetCnStr
                ' The transaction starts only after the approval check setup, and strtxnflag
                ' records that it is open.
                tranmode2 = objtxn.FuncBeginTransaction(struniqueid, USAGE_SERIALIZED)
                strtxnflag = "Y"
                ' FnChkApprv returning "0" sends the change straight to FuncupdInsStockDetails.
                ' Any other value goes through FnFetchFrmUnAuth, which decides between a new
                ' stored record and an update of the existing one.
                StrLclRet = objuna.FnChkApprv(struniqueid, strScreen)
                If StrLclRet(0) = "0" Then

                    ConprnvlDet = "y"
                    BRSprnvlDet = "y"

                    ' ds is reserialized together with the current entity values, so the DAL
                    ' receives the same XML the client would get back, plus two flag arguments.
                    StrLclRet = objdal.FuncupdInsStockDetails(struniqueid, objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg), allowoverride, ConprnvlDet, BRSprnvlDet)
                Else
                    strscreenxml = objTDll.FnDSToXML(ds)
                    ' A "0" from FnFetchFrmUnAuth leads to the stock update followed by
                    ' FnInsertUnAuth with the strscreenxml snapshot. Any other result only calls
                    ' FnUpdateUnAuth with the new snapshot and leaves the stock rows alone.
                    StrRet = objuna.FnFetchFrmUnAuth(struniqueid, strScreen, strScrMnVal, OprBrID)
                    If StrRet(0) = "0" Then

                        OTSprnvlDet = "Y"
                        BRSprnvlDet = "Y"

                        StrLclRet = objdal.FuncupdInsStockDetails(struniqueid, objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg), allowoverride, OTSprnvlDet, BRSprnvlDet)

                        If StrLclRet(0) = "-1" Then
                            ' The insert runs only after the stock update succeeded. Its result
                            ' replaces StrLclRet, so a failure in either step leads to rollback.
                            StrLclRet = objuna.FnInsertUnAuth(struniqueid, strScreen, strScrMnVal, OprBrID, "", strCrtdBy, strCrtdDt, strscreenxml)
                        End If
                    Else
                        StrLclRet = objuna.FnUpdateUnAuth(struniqueid, strScreen, strScrMnVal, OprBrID, "", strscreenxml, strCrtdBy, strCrtdDt)
                    End If
                End If
                ' P001 is reported on success and Err001 otherwise. Element 1 first holds the bare
                ' message and is then overwritten with the full reply XML.
                If StrLclRet(0) = "-1" Then
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P001", "Process", objTDll.FNReadResource("P001", strlang, "MSG"))
                    StrLclRet(1) = strerrmsg
                    StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                    StrLclRet(0) = "-1"
                Else
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "Err001", "ERROR", objTDll.FNReadResource("Err001", strlang, "MSG"))
                    StrLclRet(1) = strerrmsg
                    StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                End If
                ' The MC path commits or rolls back on its own status and closes the connection
                ' here. The Finally block closes it again on return.
                If StrLclRet(0) = "-1" Then
                    Call objtxn.FuncCommitTransaction(struniqueid)
                Else
                    Call objtxn.FuncRollbackTransaction(struniqueid)
                End If
                Call objtxn.FuncCloseConnection(struniqueid)
                ' Returning here means the common tail below only runs for NC/GC failures, R, A
                ' and tags that match no branch.
                Return StrLclRet
            ElseIf mode = "R" Then
                ' FnReject and FnApprove read ds, struniqueid, strMnuid, OprBrID and
                ' strCrtdBy/strCrtdDt. Because OprBrID and strbrid were assigned above, they must
                ' be called after this parsing.
                FnReject()
            ElseIf mode = "A" Then
                FnApprove()
            End If
            ' Common tail. For a tag that matches no branch, StrLclRet(0) still holds the value
            ' from an earlier call on this instance, and that value decides commit or rollback.
            If StrLclRet(0) = "-1" Then
                Call objtxn.FuncCommitTransaction(struniqueid)
            Else
                Call objtxn.FuncRollbackTransaction(struniqueid)
            End If
            StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
            Return StrLclRet
        Catch e As Exception
            Throw
        Finally
            ' Runs after every Return, Exit Function and rethrown exception, so the keyed
            ' connection is always released.
            Call objtxn.FuncCloseConnection(struniqueid)
        End Try


    End Function

    ''' <summary>
    ''' Rejects the record whose key is TBLCONTROL Code in the shared ds, for the menu and operating
    ''' branch set by FnSetToDB. It writes the outcome into StrLclRet(0) and strerrmsg instead of a
    ''' return value.
    ''' </summary>
    Public Function FnReject() As String
        Dim strHiststatus As String
        Dim Ctrlval As String
        Dim StrRetValrj(3) As String
        Dim strnoinst As String
        Ctrlval = ds.Tables("TBLCONTROL").Rows(0).Item("Code")
        strHiststatus = FnIsHistory(struniqueid, strScreen, strMnuid)
        StrRetValrj = objuna.FnReject(struniqueid, strMnuid, Ctrlval, OprBrID)
        ' The delete runs whatever FnReject returned, and its own result is discarded.
        Call objuna.FnDeleteUnAuth(struniqueid, strMnuid, Ctrlval, OprBrID)
        ' "-1" from objuna.FnReject gives P004 and status "-1". Anything else gives E001 and "0",
        ' which makes FnSetToDB roll back.
        If StrRetValrj(0) = "-1" Then
            strMsgID = "P004"
            StrLclRet(0) = "-1"
        Else
            strMsgID = "E001"
            StrLclRet(0) = "0"
        End If
        ' The message text is read for "en-US", not for strlang.
        strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, strMsgID, "PROCESS", objthedll.FNReadResource(strMsgID, "en-US", "MSG"))
    End Function

    ''' <summary>
    ''' Approves the record keyed by TBLCONTROL Code. The status code from objuna.FnApprove picks
    ''' the follow-up action and the message, and the result goes into StrLclRet(0) and strerrmsg
    ''' for FnSetToDB.
    ''' </summary>
    Public Function FnApprove() As String
        Dim Ctrlval As String
        Dim StrRetValap(3) As String
        Dim strHiststatus As String
        Dim strnoinst As String
        Dim DeleteUnAuthtbl As String

        Try
            Ctrlval = ds.Tables("TBLCONTROL").Rows(0).Item("Code")
            strHiststatus = FnIsHistory(struniqueid, strScreen, strMnuid)
            DeleteUnAuthtbl = ds.Tables("TBLCONTROL").Rows(0).Item("Code")
            StrRetValap = objuna.FnApprove(struniqueid, strMnuid, Ctrlval, OprBrID, strCrtdBy, strCrtdDt)
            ' Defaults to "0" so that only code "1" followed by a successful FnUpdate leads
            ' FnSetToDB to commit.
            StrLclRet(0) = "0"
            ' Code "1": FnUpdate applies the approval for branch strbrid and Code, then
            ' FnDeleteUnAuth runs whatever that update returned. An update result of "-1" gives
            ' P003 and "-1"; otherwise E014 is used and the status stays "0".
            If StrRetValap(0) = "1" Then
                StrRetValap = objdal.FnUpdate(struniqueid, strbrid, Ctrlval)
                Call objuna.FnDeleteUnAuth(struniqueid, strMnuid, Ctrlval, OprBrID)
                If StrRetValap(0) = "-1" Then
                    strMsgID = "P003"
                    StrLclRet(0) = "-1"
                Else
                    strMsgID = "E014"
                End If
            ElseIf StrRetValap(0) = "2" Then
                strMsgID = "P014"
                ' Only the local array changes here. StrLclRet(0) stays "0", so code "2" still
                ' ends in rollback, with message P014.
                StrRetValap(0) = "-1"
            ElseIf StrRetValap(0) = "3" Then
                strMsgID = "P007"
            ElseIf StrRetValap(0) = "4" Then
                strMsgID = "P008"
            ElseIf StrRetValap(0) = "5" Then
                strMsgID = "P007"
            End If
            strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, strMsgID, "PROCESS", objthedll.FNReadResource(strMsgID, "en-US", "MSG"))
        Catch e As Exception
            Throw
        End Try
    End Function


    ''' <summary>
    ''' Loads screen data according to evOprtnTag: M reads stock details, N echoes the request, G
    ''' loads a draft, U loads a stored record, and H or V build a record view. Each branch returns
    ''' its own array. A tag that matches no branch, or a G draft with no rows, ends the function
    ''' without a Return, so the result is Nothing.
    ''' </summary>
    Public Function FnFetchFrmDB(ByVal strXml As String, Optional ByVal AllowOverride As Boolean = False) As String()
        Try
            Dim dsd As New Collection
            Dim dstbl As New DataTable
            Dim stroprtntag, optionval, chkval, versionval As String
            Dim ddoptionchkOrver As DataSet
            Dim ddoptionchkOrverval As String()
            Call objXMLMsg.FuncGetXMLString(strXml, ColnEntVar, ds, strerrmsg, _ScrXmlSchema)
            stroprtntag = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evOprtnTag")
            strPKID = ds.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID")
            strScreen = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evScrId")
            strCrtdBy = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evUsrId")
            strCrtdDt = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evLogDt")
            strlang = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evUsrBrwLang")
            strMnuid = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evMnuId")
            StrOprBrID = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evBrId")
            strCrtdDtTm = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evDateTime")
            struniqueid = strMnuid + strCrtdBy + strCrtdDtTm
            struniqueid = Replace(struniqueid, " ", "")
            strconn = objBbkConfig.GetCnStr
            tranmode1 = objtxn.FuncCreateConnection(struniqueid, strconn)
            ' objuna is initialised before any branch that calls it.
            objuna.FuncInitComp()

            If stroprtntag = "M" Then
                objBL.ScrXmlSchema = _ScrXmlSchema
                objBL.ScrXmlCaption = _ScrXmlCaption
                ' Stock details are fetched by operating branch. On failure the DAL's array is
                ' returned unchanged, without a rebuilt reply.
                StrLclRet = objdal.FnGetStockDetails(struniqueid, StrOprBrID)

                If StrLclRet(0) = "-1" Then


                    Dim dsstockdet As DataSet
                    dsstockdet = objthedll.FnXMLToDS(StrLclRet(1))
                    ' Four columns are copied from the first row of the DAL result into TBLCONTROL
                    ' row 0. Both rows must exist, or an IndexOutOfRangeException is thrown.
                    ds.Tables("TBLCONTROL").Rows(0)("PurchaseRate") = dsstockdet.Tables(0).Rows(0).Item("PurchaseRate")
                    ds.Tables("TBLCONTROL").Rows(0)("NoOfItem") = dsstockdet.Tables(0).Rows(0).Item("NoOfItem")
                    ds.Tables("TBLCONTROL").Rows(0)("StockDate") = dsstockdet.Tables(0).Rows(0).Item("StockDate")
                    ds.Tables("TBLCONTROL").Rows(0)("OptionType") = dsstockdet.Tables(0).Rows(0).Item("OptionType")

                    StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                    StrLclRet(0) = "-1"
                    Return StrLclRet
                Else
                    Return StrLclRet
                End If
            ElseIf stroprtntag = "N" Then
                objBL.ScrXmlSchema = _ScrXmlSchema
                objBL.ScrXmlCaption = _ScrXmlCaption
                ' A new-entry screen needs no data, so the parsed request is sent back with
                ' success status.
                StrLclRet(0) = "-1"
                StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                Return StrLclRet

            ElseIf stroprtntag = "G" Then
                ds.Tables("TBLCONTROL").Rows(0).Item("OprBrID") = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evBrId")
                ' The draft result holds a table whose first row and first column contain another
                ' screen XML. That XML is parsed a second time, and HDU_PK_ID is set back to the
                ' requested key before the reply is built.
                StrLclRet = objdraft.FnGetDraft(struniqueid, strPKID)
                Dim dsdraft As DataSet
                dsdraft = objTDll.FnXMLToDS(StrLclRet(1))
                If dsdraft.Tables(0).Rows.Count > 0 Then
                    dsdraft = objTDll.FnXMLToDS(dsdraft.Tables(0).Rows(0).Item(0))
                    dsdraft.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID") = strPKID

                    ' Element 0 keeps whatever FnGetDraft returned.
                    StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsdraft, strerrmsg)
                    Return StrLclRet
                End If
            ElseIf stroprtntag = "U" Then
                strbrid = ds.Tables("TBLCONTROL").Rows(0).Item("BrID")
                strPrdtID(0) = ds.Tables("TBLCONTROL").Rows(0).Item("Code")
                OprBrID = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evBrID")
                strScrMnVal = ds.Tables("TBLCONTROL").Rows(0).Item("Code")
                ' Same nested layout as drafts: the first cell of the result contains the stored
                ' screen XML, and that becomes the reply dataset. An empty result makes Rows(0)
                ' throw.
                StrLclRet = objuna.FnGETUnAuth(struniqueid, strPKID)
                dss = objTDll.FnXMLToDS(StrLclRet(1))
                dssnew = objTDll.FnXMLToDS(dss.Tables(0).Rows(0).Item(0))
                strScrMnVal = ds.Tables("TBLCONTROL").Rows(0).Item("Code")
                ' Record status is looked up for the key in strScrMnVal with the "U" tag, and
                ' ColnEntVar is passed in. Its return value is not used.
                ObjWELNONO.FnReturnRecStatusEnt(struniqueid, strlang, strScreen, strScrMnVal, ColnEntVar, stroprtntag, OprBrID, "N", "N")

                StrLclRet(0) = "-1"
                StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dssnew, strerrmsg)
                Return StrLclRet
            ElseIf stroprtntag = "H" Then
                objBL.ScrXmlSchema = _ScrXmlSchema
                ' The H view only acts when DsSel has tables. The copy receives BrID, PrdID and
                ' AcctID columns, and strprdid and stracctid are assigned only by FnDeleteFrmDB in
                ' this class.
                If DsSel.Tables.Count > 0 Then
                    dss = DsSel.Copy
                    Call FnAssignToDS(dss, "BrID", strbrid)
                    Call FnAssignToDS(dss, "PrdID", strprdid)
                    Call FnAssignToDS(dss, "AcctID", stracctid)
                    dss.Tables(0).TableName = "BRS_tInstEnt"
                    dss.DataSetName = "DETAIL"
                    Dim dsaddr As New DataSet
                    Dim strAddRetVal() As String
                    ' Address details for key strScrMnVal and "BRS" are fetched. On "-1" they are
                    ' stored in attribute form in the HAddTr column of TBLCONTROL in ds.
                    strAddRetVal = objadd.FuncFetchAddDetail(struniqueid, strScrMnVal, "BRS", "")
                    If strAddRetVal(0) = "-1" Then
                        dsaddr = New DataSet
                        dsaddr = objTDll.FnXMLToDS(strAddRetVal(1))
                        ds.Tables("TBLCONTROL").Rows(0).Item("HAddTr") = objTDll.FnXMLInAttrFrmt(dsaddr)
                    End If

                    ObjWELNONO.FnReturnRecStatusEnt(struniqueid, strlang, strScreen, strScrMnVal, ColnEntVar, stroprtntag, StrOprBrID, "N", "N")
                    ' StrLclRet is not refreshed by the call above. Status fields are copied into
                    ' ColnEntVar only when it already holds "-1" and its XML has SendToEdit,
                    ' LstModBy and LstModDt columns.
                    If StrLclRet(0) = "-1" Then
                        dsstat = objthedll.FnXMLToDS(StrLclRet(1))
                        Call objWELNONOGEN.FnChngEntColValues(ColnEntVar, "evRecModifiedStatus", dsstat.Tables(0).Rows(0).Item("SendToEdit"))
                        Call objWELNONOGEN.FnChngEntColValues(ColnEntVar, "evModifiedBy", dsstat.Tables(0).Rows(0).Item("LstModBy"))
                        Call objWELNONOGEN.FnChngEntColValues(ColnEntVar, "evModifiedDate", dsstat.Tables(0).Rows(0).Item("LstModDt"))
                    End If

                    StrLclRet(0) = "-1"
                    StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dss, strerrmsg)
                End If
                ' When DsSel has no tables, StrLclRet is returned as an earlier call left it.
                Return StrLclRet
            ElseIf stroprtntag = "V" Then
                objBL.ScrXmlSchema = _ScrXmlSchema
                objBL.ScrXmlCaption = _ScrXmlCaption
                ' The V branch reparses StrLclRet(1) from an earlier call into ColnEntVar and ds.
                ' Its status then decides whether that content is returned as is ("0") or a view
                ' is built ("-1").
                Call objXMLMsg.FuncGetXMLString(StrLclRet(1), ColnEntVar, ds, strerrmsg)

                If StrLclRet(0) = "0" Then
                    Call objXMLMsg.FuncGetXMLString(StrLclRet(1), ColnEntVar, ds, strerrmsg)
                    Return StrLclRet
                ElseIf StrLclRet(0) = "-1" Then
                    If DsSel.Tables.Count > 0 Then
                        dss = DsSel.Copy
                        dss.Tables(0).TableName = "BRS_tInstEnt"
                        dss.DataSetName = "DETAIL"
                        ' P001 is added before the reply is built. The view-address lookup
                        ' replaces the fetch-address lookup of H, and it writes HAddTr into the
                        ' copied dataset, which therefore needs a TBLCONTROL table.
                        strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P001", "PROCESS", objTDll.FNReadResource("P001", "en-US", "MSG"))
                        Dim dsaddr As New DataSet
                        Dim strAddRetVal() As String
                        strAddRetVal = objadd.FuncViewAddDetail(struniqueid, strScrMnVal, "BRS", "")
                        If strAddRetVal(0) = "-1" Then
                            dsaddr = New DataSet
                            dsaddr = objTDll.FnXMLToDS(strAddRetVal(1))
                            dss.Tables("TBLCONTROL").Rows(0).Item("HAddTr") = objTDll.FnXMLInAttrFrmt(dsaddr)
                        End If

                        ObjWELNONO.FnReturnRecStatusEnt(struniqueid, strlang, strScreen, strScrMnVal, ColnEntVar, stroprtntag, StrOprBrID, "N", "N")
                        If StrLclRet(0) = "-1" Then
                            dsstat = objthedll.FnXMLToDS(StrLclRet(1))
                            Call objWELNONOGEN.FnChngEntColValues(ColnEntVar, "evRecModifiedStatus", dsstat.Tables(0).Rows(0).Item("SendToEdit"))
                            Call objWELNONOGEN.FnChngEntColValues(ColnEntVar, "evModifiedBy", dsstat.Tables(0).Rows(0).Item("LstModBy"))
                            Call objWELNONOGEN.FnChngEntColValues(ColnEntVar, "evModifiedDate", dsstat.Tables(0).Rows(0).Item("LstModDt"))
                        End If

                        StrLclRet(0) = "-1"
                        StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dss, strerrmsg)
                    Else
                        ' Without DsSel tables the V view reports P019 with status "0".
                        StrLclRet(0) = "0"
                        strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P019", "PROCESS", objTDll.FNReadResource("P019", strlang, "MSG"))
                        StrLclRet(1) = strerrmsg
                        StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                    End If
                    Return StrLclRet
                End If
            End If
        Catch
            Throw
        Finally
            Call objtxn.FuncCloseConnection(struniqueid)
        End Try
    End Function
    ''' <summary>
    ''' Reads the next sequence value for a purpose and branch and returns the Value column of its
    ''' first row. It does not call SetNextValue, and it returns Nothing when no row comes back.
    ''' </summary>
    Private Function FnGetAutoNum(ByVal strUnqID As String, ByVal strPurpose As String, ByVal strBrId As String) As Object
        Try
            Dim dsGenCod As New DataSet
            Dim dsGenCodVal As New DataSet
            Dim StrCodeVal As String
            dsGenCod = objTDll.FnXMLToDS(objSeqGen.GetNextValue(strUnqID, strPurpose, strBrId))
            If dsGenCod.Tables(0).Rows.Count > 0 Then
                StrCodeVal = dsGenCod.Tables(0).Rows(0).Item("Value")
                Return StrCodeVal
            End If
        Catch
            Throw
        Finally
        End Try
    End Function
    ''' <summary>
    ''' Deletes stored records for the key BrID|PrdID|AcctID taken from row 0 of BRS_tInstEnt inside
    ''' a serialized transaction. Only operation tag "D" changes anything. The request must carry
    ''' BRS_tInstEnt and TBLCONTROL tables, each with a row.
    ''' </summary>
    Public Function FnDeleteFrmDB(ByVal XMLStr As String, Optional ByVal AllowOverride As Boolean = False) As String()
        Try
            Dim dsCach As DataSet
            Dim str As String
            Dim chkvar As Boolean
            Call objXMLMsg.FuncGetXMLString(XMLStr, ColnEntVar, ds, strerrmsg, _ScrXmlSchema)

            strScreen = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evScrId")
            strCrtdBy = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evUsrId")
            strCrtdDt = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evLogDt")
            strMnuid = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evMnuId")

            strPKID = ds.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID")
            strlang = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evUsrBrwLang")
            mode = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evOprtnTag")
            StrOprBrID = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evBrId")
            StringXml = objthedll.FnDSToXML(ds)
            strCrtdDtTm = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evDateTime")
            strDispFields = ds.Tables("BRS_tInstEnt").Rows(0).Item("BrID")
            struniqueid = strMnuid & strCrtdBy & strCrtdDtTm
            struniqueid = Replace(struniqueid, " ", "")
            ds.Tables("TBLCONTROL").Rows(0).Item("OprBrID") = StrOprBrID

            strbrid = ds.Tables("BRS_tInstEnt").Rows(0).Item("BrID")
            strprdid = ds.Tables("BRS_tInstEnt").Rows(0).Item("PrdID")
            stracctid = ds.Tables("BRS_tInstEnt").Rows(0).Item("AcctID")
            ' Key format example: BrID "01", PrdID "SAV" and AcctID "1002" give "01|SAV|1002".
            strScrMnVal = ds.Tables("BRS_tInstEnt").Rows(0).Item("BrID") & "|" & ds.Tables("BRS_tInstEnt").Rows(0).Item("PrdID") & "|" & ds.Tables("BRS_tInstEnt").Rows(0).Item("AcctID")
            passval = objTDll.FnDSToXML(ds)
            strconn = objBbkConfig.GetCnStr
            StrRet(0) = "-1"
            tranmode1 = objtxn.FuncCreateConnection(struniqueid, strconn)
            tranmode2 = objtxn.FuncBeginTransaction(struniqueid, USAGE_SERIALIZED)
            ' Set straight after BeginTransaction so the Finally block rolls back if anything
            ' below throws.
            TxnFlag = True
            dsCach = New DataSet
            dsCach = objthedll.FnXMLToDS(passval)
            strXML = objthedll.FnDSToXML(dsCach)
            '*****To perform the databse operation based on the operation tag send as; ******
            str = mode

            If str = "D" Then
                objBL.ScrXmlSchema = _ScrXmlSchema
                objBL.ScrXmlCaption = _ScrXmlCaption
                ' FnDelUnAuthRecs runs only when StrLclRet(0), left by an earlier call on this
                ' instance, is "-1". A "-1" result appends P002 and puts the message in element 1.
                If StrLclRet(0) = "-1" Then
                    StrLclRet = objuna.FnDelUnAuthRecs(struniqueid, strMnuid, strScrMnVal, strlang)
                    If StrLclRet(0) = "-1" Then
                        chkvar = (StrLclRet(0) = "-1")
                        If chkvar Then
                            strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P002", "PROCESS", objthedll.FNReadResource("P002", strlang, "MSG"))
                            StrLclRet(1) = strerrmsg
                        Else
                            strerrmsg = StrLclRet(1)
                            StrLclRet(0) = "0"
                        End If
                    End If
                Else
                    chkvar = StrLclRet(0) = "-1"
                    If chkvar Then
                        StrLclRet = objuna.FnDelUnAuthRecs(struniqueid, strMnuid, strScrMnVal, strlang)
                        chkvar = StrLclRet(0) = "-1"
                        If StrLclRet(0) = "-1" Then
                            If chkvar Then
                                strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P002", "PROCESS", objthedll.FNReadResource("P002", strlang, "MSG"))
                                StrLclRet(1) = strerrmsg
                            Else
                                strerrmsg = StrLclRet(1)
                                StrLclRet(0) = "0"
                            End If
                        End If
                    End If
                End If
                ' Commit or rollback follows StrLclRet(0), and TxnFlag is cleared so the Finally
                ' block does not roll back a second time.
                chkvar = StrLclRet(0) = "-1"
                If chkvar Then
                    Call objDATxn.FuncCommitTransaction(struniqueid)
                    TxnFlag = False
                Else
                    Call objDATxn.FuncRollbackTransaction(struniqueid)
                    TxnFlag = False
                End If
            End If
            ' StrRet(0) keeps the "-1" set earlier whatever the delete outcome. Only element 1
            ' carries the reply built from ds and the collected messages.
            StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
            StrRet(1) = StrLclRet(1)

        Catch
            Throw
        Finally
            ' Rolls back when a transaction is still open, which happens on an exception or a tag
            ' other than "D". Then it closes the connection.
            If TxnFlag Then
                Call objDATxn.FuncRollbackTransaction(struniqueid)
            End If
            Call objDATxn.FuncCloseConnection(struniqueid)
        End Try
        Return StrRet
    End Function


    ''' <summary>
    ''' Returns list items for strPurpose as XML from ObjWELNONO.FnRtnListItem. The request is
    ''' parsed only to build struniqueid. The local ds hides the shared field, but the shared string
    ''' fields and ColnEntVar are still overwritten. No connection is opened here, and a parse
    ''' failure occurs outside the Try.
    ''' </summary>
    Public Function FnRtnListItem(ByVal strPurpose As String, ByVal strxml As String, Optional ByVal AllowOverride As Boolean = False) As String
        Dim ds As New DataSet
        Dim DsVal As New DataSet
        Call objXMLMsg.FuncGetXMLString(strxml, ColnEntVar, ds, strerrmsg, _ScrXmlSchema)
        Try
            strScreen = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evScrId")
            strCrtdBy = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evUsrId")
            strCrtdDt = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evLogDt")
            strMnuid = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evMnuId")
            strlang = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evUsrBrwLang")
            mode = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evOprtnTag")
            StringXml = objthedll.FnDSToXML(ds)
            strCrtdDtTm = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evDateTime")
            struniqueid = strMnuid & strCrtdBy & strCrtdDtTm
            struniqueid = Replace(struniqueid, " ", "")
            ds = ObjWELNONO.FnRtnListItem(struniqueid, strPurpose)
            Return objthedll.FnDSToXML(ds)
        Catch ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Sets the evTASKNAME entity value from the IsParent column of the first row of the first
    ''' table: True gives "TopLevel D", anything else gives "TopLevelEn". It returns the shared
    ''' StrRet array with "-1" and the rebuilt XML. With no declared return type, the result is
    ''' typed Object.
    ''' </summary>
    Public Function FnCallFrmUIEvent(ByVal xmlstr As String, ByVal ctrlname As String, ByVal Eventname As String, Optional ByVal AllowOverride As Boolean = False)
        Call objXMLMsg.FuncGetXMLString(xmlstr, ColnEntVar, ds, strerrmsg, _ScrXmlSchema)
        If ds.Tables(0).Rows(0).Item("IsParent") = True Then
            Call objWELNONOGEN.FnChngEntColValues(ColnEntVar, "evTASKNAME", "TopLevel D")
        Else
            Call objWELNONOGEN.FnChngEntColValues(ColnEntVar, "evTASKNAME", "TopLevelEn")
        End If
        StrRet(0) = "-1"
        StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
        Return StrRet
    End Function
    ''' <summary>
    ''' Copied to objBL before DAL calls; nothing else in this class reads it.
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
    ''' Schema passed to every FuncGetXMLString call and copied to objBL, so callers set it before
    ''' invoking any entry method.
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
        Set(ByVal value As String)
            _ParentXML = value
        End Set
    End Property

    ''' <summary>
    ''' Reads the next value for a purpose with an empty branch, then passes that value to
    ''' SetNextValue and returns the Value column it gives back. With no table or no row, Exit Try
    ''' is never reached and the result is Nothing.
    ''' </summary>
    Public Function FuncGenAcctID(ByVal strunqid As String, ByVal strPurpose As String) As String
        Try
            Dim dsGenCod As New DataSet
            Dim dsGenCodVal As New DataSet
            Dim StrCodeVal As String
            dsGenCod = objthedll.FnXMLToDS(objSeqGen.GetNextValue(strunqid, strPurpose, ""))
            If dsGenCod.Tables.Count > 0 Then
                If dsGenCod.Tables(0).Rows.Count > 0 Then
                    StrCodeVal = dsGenCod.Tables(0).Rows(0).Item("Value")
                    dsGenCodVal = objthedll.FnXMLToDS(objSeqGen.SetNextValue(strunqid, StrCodeVal, strPurpose, "", ""))
                    FuncGenAcctID = dsGenCodVal.Tables(0).Rows(0).Item("Value")
                    Exit Try
                End If
            End If
        Catch ex As Exception
            Throw
        Finally
        End Try
    End Function
    ''' <summary>
    ''' Parses address XML and adds audit and approval columns to its first table according to
    ''' Oprtn, then returns the result in attribute format. It relies on struniqueid and strMnuid
    ''' from an earlier entry method. Each column name can be added only once, so input that already
    ''' has one of these columns makes FnAssignToDS throw.
    ''' </summary>
    Private Function FnAssignAddsToDS(ByVal Purp As String, ByVal KeyFldID As String, ByVal SubID As String, ByVal strAddsXml As String, ByVal AccessdDt As String, ByVal AccessdBy As String, ByVal Oprtn As String) As String
        Try
            Dim ds As New DataSet
            Dim strApprove() As String
            Dim strAdds As String
            Dim strval As Integer
            Dim strcode As String
            Dim dt As New DataTable
            ReDim strApprove(2)
            ds = objTDll.FnXMLToDS(strAddsXml)
            If Oprtn = "NC" Or Oprtn = "GC" Then
                ' FnChkApprv "0" marks the address as auto-approved by "Auto" at AccessdDt. Any
                ' other value leaves it unapproved with SENDTOEDIT "Y" and empty approver fields.
                strApprove = objuna.FnChkApprv(struniqueid, strMnuid)
                If strApprove(0) = "0" Then
                    Call FnAssignToDS(ds, "LSTAPPRVDBY", "Auto")
                    Call FnAssignToDS(ds, "LSTAPPRVDDT", AccessdDt)
                    Call FnAssignToDS(ds, "APPROVE", "Y")
                    Call FnAssignToDS(ds, "REJECT", "N")
                    Call FnAssignToDS(ds, "SENDTOEDIT", "N")
                Else
                    Call FnAssignToDS(ds, "LSTAPPRVDBY", "")
                    Call FnAssignToDS(ds, "LSTAPPRVDDT", "")
                    Call FnAssignToDS(ds, "APPROVE", "N")
                    Call FnAssignToDS(ds, "REJECT", "")
                    Call FnAssignToDS(ds, "SENDTOEDIT", "Y")
                End If
                Call FnAssignToDS(ds, "PURPOSE", Purp)
                Call FnAssignToDS(ds, "ID", KeyFldID)
                Call FnAssignToDS(ds, "SUBID", SubID)
            ElseIf Oprtn = "MC" Then
                Call FnAssignToDS(ds, "LSTMODBY", AccessdBy)
                Call FnAssignToDS(ds, "LSTMODDT", AccessdDt)
            ElseIf Oprtn = "A" Then
                ' In approval mode APPROVE is "Y" in both arms. Only the auto case also fills
                ' LSTAPPRVDBY and LSTAPPRVDDT.
                strApprove = objuna.FnChkApprv(struniqueid, strMnuid)
                If strApprove(0) = "0" Then
                    Call FnAssignToDS(ds, "LSTAPPRVDBY", "Auto")
                    Call FnAssignToDS(ds, "LSTAPPRVDDT", AccessdDt)
                    Call FnAssignToDS(ds, "APPROVE", "Y")
                    Call FnAssignToDS(ds, "REJECT", "N")
                    Call FnAssignToDS(ds, "SENDTOEDIT", "N")
                Else
                    Call FnAssignToDS(ds, "APPROVE", "Y")
                    Call FnAssignToDS(ds, "REJECT", "N")
                    Call FnAssignToDS(ds, "SENDTOEDIT", "N")
                End If
                Call FnAssignToDS(ds, "PURPOSE", Purp)
                Call FnAssignToDS(ds, "ID", KeyFldID)
                Call FnAssignToDS(ds, "SUBID", SubID)
            End If
            ' Creator columns are added for every Oprtn, including values that match no branch.
            Call FnAssignToDS(ds, "CRTDBY", AccessdBy)
            Call FnAssignToDS(ds, "CRTDDT", AccessdDt)
            strAdds = objTDll.FnXMLInAttrFrmt(ds)
            Return strAdds
        Catch
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Like FnGetAutoNum, but it first checks that a table exists and makes the branch optional,
    ''' defaulting to an empty string. No table or no row returns Nothing.
    ''' </summary>
    Private Function FuncGenCode(ByVal strunqid As String, ByVal strPurpose As String, Optional ByVal strBrID As String = "") As Object
        Try
            Dim dsGenCod As New DataSet
            Dim dsGenCodVal As New DataSet
            Dim StrCodeVal As String
            dsGenCod = objthedll.FnXMLToDS(objSeqGen.GetNextValue(strunqid, strPurpose, strBrID))
            If dsGenCod.Tables.Count > 0 Then
                If dsGenCod.Tables(0).Rows.Count > 0 Then
                    StrCodeVal = dsGenCod.Tables(0).Rows(0).Item("Value")
                    Return StrCodeVal
                End If
            End If
        Catch
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Offers strCurVal to SetNextValue. When the "Changed" column is anything but "0", the
    ''' returned Value is used; otherwise strCurVal comes back unchanged. For example, Changed "1"
    ''' with Value "A2" returns "A2".
    ''' </summary>
    Private Function FuncGenCodeChk(ByVal strUniqueID As String, ByVal strCurVal As String, ByVal strPurpose As String, Optional ByVal strBrID As String = "") As Object
        Try
            Dim dsGenCod As New DataSet
            Dim dsGenCodVal As New DataSet
            Dim StrCodeVal As String
            dsGenCodVal = objthedll.FnXMLToDS(objSeqGen.SetNextValue(strUniqueID, strCurVal, strPurpose, "", strBrID))
            If Not dsGenCodVal.Tables(0).Rows(0).Item("Changed") = "0" Then
                StrCodeVal = dsGenCodVal.Tables(0).Rows(0).Item("Value")
            Else
                StrCodeVal = strCurVal
            End If
            Return StrCodeVal
        Catch
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Adds a string column to the first table and fills it in row 0 only, so that table needs at
    ''' least one row. Columns.Add throws if the column already exists, and a Nothing ItmVal fails
    ''' on ToString.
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
