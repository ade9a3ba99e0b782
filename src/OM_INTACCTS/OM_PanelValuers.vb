Imports System.Xml
Imports System
Imports System.Collections.Generic
Imports WELNONO.DAL_INTACCTS
Imports WELNONO.INTACCTS.BL
Imports WELNONO.DAL_WELNONO
Imports TTDataAccess.FRW
Imports WELNONOFRW.FRW
Imports WELNONOFRW.FRW.TTUnAuthorized
Imports System.Data.OleDb

Namespace OM_INTACCTS
'---------------------------------------------------------------------------------------
' Class   : WELNONO.OM_INTACCTS.OM_PanelValuers
' Created : 09/27/2012
'---------------------------------------------------------------------------------------
    Public Class OM_PanelValuers
        ''' <summary>
        ''' Configuration object whose GetCnStr supplies the connection string in FnAssgnEvToStr.
        ''' objBConfg, further down, supplies it in the main database methods.
        ''' </summary>
        Private objBbkConfig As New WELNONOFRW.FRW.CBS_Config.CBS_Config
        ''' <summary>
        ''' Business-layer object. The database methods only copy the screen schema into its
        ''' ScrXmlSchema property before they branch on the operation tag.
        ''' </summary>
        Dim objBL As New ClsBL_PanelValuers   'Instance created for BL Class
        Dim objdraft As New WELNONOFRW.FRW.TTDraft.DAL_Draft
        ''' <summary>
        ''' Data-access object through which each insert, modify, approve, reject, delete, select
        ''' and view of a panel valuer record runs. Every such call receives strUnqID as its first
        ''' or key argument, so it works on the connection opened on objtxn under that key.
        ''' </summary>
        Dim objDAL As New DAL_PanelValuers    'Instance created for DAL Class
        Dim ObjWELNONO As New clsWELNONO   'Instance created for clsWELNONO Class
        Dim objTDll As New WELNONOFRW.FRW.TTDeveloper.StrManip    'Instance created for Development Common Functions Class
        Dim objTheDll As New WELNONOFRW.FRW.TTDeveloper.StrManip    'Instance created for Development Common Functions Class

        ''' <summary>
        ''' Reads entity values out of ColnEntVar by name (evMnuId, evUsrId, evBrId and the like)
        ''' inside FnAssgnEvToStr and the helper methods, and writes evTaskName back in
        ''' FnFetchFrmDB.
        ''' </summary>
        Private objWELNONOGEN As New WELNONO.WELNONOGEN.clsWELNONOGEN   'Used for Common Functions

        ''' <summary>
        ''' Converts between screen XML and DataSets. FuncGetXMLString parses a request into
        ''' ColnEntVar and a DataSet shaped by _ScrXmlSchema. FuncSetXMLString rebuilds reply XML
        ''' from ColnEntVar, a DataSet and the accumulated message string. FuncAppendMessage adds
        ''' one coded message to that string.
        ''' </summary>
        Private objXMLMsg As New WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage    'Instance created for XML Message

        ''' <summary>
        ''' Connection and transaction manager keyed by a string. Create, commit, rollback and close
        ''' are all called with strUnqID, so a method must keep that key unchanged from the open to
        ''' the close.
        ''' </summary>
        Dim objtxn As New TTDataAccess.FRW.TTDataAccess.DAComCon
        Dim objsys As New clsWELNONO       'System var declared
        ''' <summary>
        ''' Sequence generator used by FnSeqNoGen, FnSetAutoNum and FnGetAutoNum. Its results come
        ''' back as XML whose first table's first row holds the number in a column named Value.
        ''' </summary>
        Dim objseq As New WELNONOFRW.FRW.TTSeqCreator.DAComCon_SeqCreator       'Instance created for Sequence Generation
        ''' <summary>
        ''' Pending-record helper used by the new-record branch of FnSetToDB, the U branch of
        ''' FnFetchFrmDB and the approval check in FnAssignAddsToDS.
        ''' </summary>
        Dim objuna As New WELNONOFRW.FRW.TTUnAuthorized.TTUnAuthorized   'Instance created for Unauthorized functions
        Dim objBSGen As New WELNONO.WELNONOGEN.clsWELNONOGEN    'Instance created for Business Specific Generic functions
        'Class instantiation

        Dim objadd As New DAL_PanelValuers  'Instance created for DAL Add Class
        ''' <summary>
        ''' Reads entity values by name in FnSetToDB, FnFetchFrmDB and FnDeleteFrmDB, after
        ''' FnAssgnEvToStr has already filled ColnEntVar from the same request.
        ''' </summary>
        Private objBSyGen As New WELNONO.WELNONOGEN.clsWELNONOGEN
        'Class instantiation

        Private objBConfg As New WELNONOFRW.FRW.CBS_Config.CBS_Config

        Private objTTDepr As New WELNONOFRW.FRW.TTDeveloper.StrManip

        ''' <summary>
        ''' Entity values parsed from the request XML: user, menu, branch, date-time, operation tag,
        ''' language and others. Each public entry point fills it through FnAssgnEvToStr and passes
        ''' it back to FuncSetXMLString, so the reply carries the same entity values.
        ''' </summary>
        Dim ColnEntVar() As Collection 'to collect data in XML element from the screen
        ''' <summary>
        ''' Backing field of ParentMnuId. FnSetToDB overwrites it with the evScrId entity value, so
        ''' a value set through the property does not survive that call.
        ''' </summary>
        Dim _ParentMnuId As String
        ''' <summary>
        ''' Screen schema XML, set through ScrXmlSchema. Each parse of a request through
        ''' FuncGetXMLString receives it, and it is copied to the business object before saving,
        ''' fetching or deleting.
        ''' </summary>
        Dim _ScrXmlSchema As String
        Dim _ParentXML As String
        Dim strScrChangXML As String
        ''' <summary>
        ''' Caption XML set through ScrXmlCaption. FnCallFrmUIEvent reads a field's caption from it
        ''' to fill the parameter of the V002 validation text.
        ''' </summary>
        Dim _ScrXmlCaption As String
        Private _ParentScrId As String
        Dim strCrtdBy As String
        Dim StrMnuId As String
        Private strerrmsg1 As String
        Dim SelectedItems As String
        Dim StrChrgId As String
        Dim strapprove As String
        Dim strPKID As String
        Dim StrBrId As String
        Dim strSlNo As String
        Dim strchecksum As String
        ''' <summary>
        ''' Commit flag read in the Finally block of FnSetToDB. It is set to "-1" at the start of
        ''' each call and becomes "0" only in that method's Catch block.
        ''' </summary>
        Dim StrCommitFld As String
        Dim stradd As String
        Dim strCrtdDtTime As String
        Dim strerrmsg As String
        Dim strlang As String
        Dim strTblName As String 'declaration of parameters for core
        Dim strOPRTN As String
        ''' <summary>
        ''' Connection key made from user id, menu id and the date-time entity. FnAssgnEvToStr
        ''' removes its spaces, while FnSetToDB, FnFetchFrmDB and FnDeleteFrmDB rebuild it from the
        ''' same parts without removing them.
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
        ''' <summary>
        ''' Working DataSet for the screen. It is filled from the request XML, changed by the
        ''' operation, and serialized back into the reply.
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
        ''' Status pair returned by several entry points: element 0 is the status code and element 1
        ''' the reply XML. Because the field array itself is returned, a later call on the same
        ''' instance overwrites what an earlier caller holds.
        ''' </summary>
        Dim StrRet(2) As String
        Dim StrUnRet(2) As String
        Dim StrAddRet(2) As String
        Dim StrRetLcl(2) As String
        Dim strChargeID(2) As String
        ''' <summary>
        ''' Shared arrays. strLclRet carries DAL results in FnSetToDB and FnDeleteFrmDB, and is also
        ''' the status pair returned by FnCallFrmUIEvent and the M branch of FnFetchFrmDB.
        ''' </summary>
        Dim Ret(2), RetDesc(2), strLclRet(2), strAppRet(2) As String
        Dim StrSelChkLstItems() As String
        ''' <summary>
        ''' Counter of the charge-id loop in FnCallFrmUIEvent. Being a field, it keeps its last
        ''' value after the loop, and FnAssignToDS reads it.
        ''' </summary>
        Dim inti As Integer
        Dim IntVald As Integer
        Dim strScrMVal As String
        Dim stropbrid As String
        Dim strUsrID As String
        Dim strLogDt As String
        Dim strLogDtTime As String
        ''' <summary>
        ''' Pending-record helper used by the modify branch of FnSetToDB. The approve branch
        ''' declares a local variable of the same name that hides this field.
        ''' </summary>
        Dim objUnAuth As New WELNONOFRW.FRW.TTUnAuthorized.TTUnAuthorized

#Region "Initiate Page"
        '---------------------------------------------------------------------------------------
        ' Method      : FnInitPage
        ' Created On  : 09/27/2012
        '---------------------------------------------------------------------------------------
        Public Function FnInitPage(ByVal strXml As String, Optional ByVal AllowOverride As Boolean = False) As String()
            ' Builds the reply for a freshly opened screen. It parses the request, copies the
            ' evBrId entity into the OprBrID column of the control table, and returns status "-1"
            ' with the reply XML in element 1.
            Try
                Dim dsSchema As New DataSet
                Dim StrSchema(2) As String
                ' This local DataSet receives only the first parse. That parse is needed so
                ' FnAssgnEvToStr can set the entity-derived fields; the reply is built from dsRtn
                ' instead.
                dsSchema.DataSetName = "DETAIL"

                'Retrieving Schema Details
                FnAssgnEvToStr(strXml, ColnEntVar, dsSchema)

                'Create dataset as per schema
                objXMLMsg.FuncGetXMLString(strXml, ColnEntVar, dsRtn, strerrmsg, _ScrXmlSchema)

                'Assign value to control
                dsRtn.Tables("TBLCONTROL").Rows(0)("OprBrID") = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evBrId")

                ' "-1" is the status code this entry point reports on a normal return. The third
                ' slot of the array is left empty.
                StrSchema(0) = "-1"
                StrSchema(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg)

                Return StrSchema
            Catch
                Throw
            End Try
        End Function
#End Region

#Region "G&S"

        '---------------------------------------------------------------------------------------
        ' Method      : ParentScrId
        ' Created On  : 09/27/2012
        '---------------------------------------------------------------------------------------
        Public Property ParentScrId() As String
            Get
                Return _ParentScrId
            End Get
            Set(ByVal value As String)
                _ParentScrId = value
            End Set
        End Property

        '---------------------------------------------------------------------------------------
        ' Method      : ParentMnuId
        ' Created On  : 09/27/2012
        '---------------------------------------------------------------------------------------
        Public Property ParentMnuId() As String
            Get
                ' Only the backing field changes here. No lookup is triggered, and FnSetToDB
                ' replaces the value with evScrId during a save.
                Return _ParentMnuId
            End Get
            Set(ByVal value As String)
                _ParentMnuId = value
            End Set
        End Property

        '---------------------------------------------------------------------------------------
        ' Method      : ParentXML
        ' Created On  : 09/27/2012
        '---------------------------------------------------------------------------------------
        Public Property ParentXML() As String
            Get
                Return _ParentXML
            End Get
            Set(ByVal value As String)
                _ParentXML = value
            End Set
        End Property

        '---------------------------------------------------------------------------------------
        ' Method      : FnAssgnEvToStr
        ' Created On  : 09/27/2012
        '---------------------------------------------------------------------------------------
        'Assigning the Entity value elements to instance variables
        Private Function FnAssgnEvToStr(ByVal strXML As String, ByRef Coln() As Microsoft.VisualBasic.Collection, ByRef DS As DataSet)
            ' Must run first in each entry point. It parses the request into ColnEntVar and DS,
            ' then sets strconn, StrMnuId, strCrtdBy, strCrtdDtTime, strlang, strOPRTN,
            ' StrOprBrId, strScrID and strUnqID, which later steps read. It writes to the field
            ' ColnEntVar, which is also what every caller passes as Coln.
            Try
                'To collect values from the screen to DS
                objXMLMsg.FuncGetXMLString(strXML, ColnEntVar, DS, strerrmsg, _ScrXmlSchema)
                ' Connection string kept in a field, so FnRtnListItem and FnCallFrmUIEvent can
                ' open a connection after this call without reading configuration themselves.
                strconn = objBbkConfig.GetCnStr
                ' Each value is read by entity name from ColnEntVar. The same names are read again
                ' by objBSyGen in the database methods.
                StrMnuId = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evMnuId") 'To collect menu id value
                strCrtdBy = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evUsrId") 'To collect user login value
                strCrtdDtTime = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evDateTime") 'To collect Datetime value
                strlang = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evUsrBrwLang") 'To collect language value
                strOPRTN = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evOprtnTag") 'To collect the operation information
                StrOprBrId = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evBrId") 'To collect the operation information
                strScrID = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evScrId") 'To collect script information

                ' The key joins user, menu and date-time with no separator, so two requests from
                ' the same user and menu at the same date-time produce the same key.
                strUnqID = strCrtdBy & StrMnuId & strCrtdDtTime

                ' Example: user "ab", menu "m 1" and date-time "12 30" join to "abm 112 30", which
                ' becomes "abm11230" once spaces are removed.
                strUnqID = Replace(strUnqID, " ", "") 'Generate unique value

            Catch ex As Exception
                Throw
            End Try
        End Function

#End Region

#Region "Set/Get/Delete from DB"

#Region "Set to DB"
        '---------------------------------------------------------------------------------------
        ' Method      : FnSetToDB
        ' Created On  : 09/27/2012
        '---------------------------------------------------------------------------------------
        Public Function FnSetToDB(ByVal strXml As String, ByVal AllowOverride As String) As String()
            ' Saves the screen according to the operation tag. NC or GC inserts a new record, MC
            ' modifies one, A approves and R rejects, each through one DAL call inside a
            ' transaction keyed by strUnqID. Element 0 of the result is the status and element 1
            ' the reply XML with messages. Any other tag makes no DAL call; the function returns
            ' Nothing after the Finally block commits and closes.
            Try
                Dim ReturnType, StrHideFlds As String
                Dim RetLcl, Ret1 As String
                Dim TempRet, strType As String
                Dim StrSchema() As String
                Dim strUserID As String
                Dim intValidationRet As Integer
                Dim BankDt, stropbrid, strregion, strSupervisor As String
                Dim strmsg As String
                Dim strValidationObjXml, strValidationObjXml1, strUnAuth As String
                Dim stradd As String
                StrSchema = New String(2) {}
                Dim dsTemp As New DataSet
                Dim dsTemp1 As New DataSet
                Dim dsDetlDS As New DataSet
                Dim dsHstDt As New DataSet
                Dim strCol As String = "0"
                ' Set before anything can fail, so the Finally block commits on every normal
                ' return. Only the Catch block changes it to "0", which makes Finally roll back
                ' instead.
                StrCommitFld = "-1"

                'Retrieving Previous Values
                FnAssgnEvToStr(strXml, ColnEntVar, ds)

                'Old values are assigned to tables and columns in the dataset (ds) from the XML schema (_ScrXmlSchema)
                objXMLMsg.FuncGetXMLString(strXml, ColnEntVar, dsRtn, strerrmsg, _ScrXmlSchema)

                ' Re-reads the entity values through objBSyGen, overwriting what FnAssgnEvToStr
                ' just set. StrBrId is read under the name evBrId, and StrOprBrId under evBrID.
                strScrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evScrId")
                strUsrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evUsrId")
                strOPRTN = objBSyGen.FnRtnEntColValue(ColnEntVar, "evOprtnTag")
                StrMnuId = objBSyGen.FnRtnEntColValue(ColnEntVar, "evMnuId")
                StrBrId = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBrId")
                strLogDtTime = objBSyGen.FnRtnEntColValue(ColnEntVar, "evDateTime")
                strlang = objBSyGen.FnRtnEntColValue(ColnEntVar, "evUsrBrwLang")
                StrOprBrId = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBrID")

                ' Rebuilt here without removing spaces, so the key can differ from the one
                ' FnAssgnEvToStr made. The open, commit, rollback and close calls below all use
                ' this same string.
                strUnqID = strUsrID & StrMnuId & strLogDtTime

                'Create connection using Unique id
                strconn = objBConfg.GetCnStr

                ' Opens the keyed connection that every DAL and pending-record call below joins by
                ' passing strUnqID.
                objtxn.FuncCreateConnection(strUnqID, strconn)

                strTblName = "INT_tAcctMst"

                ' Serial number in the first screen table. It is the reference under which pending
                ' copies are fetched, inserted and approved.
                strScrMnVal = dsRtn.Tables(0).Rows(0)("SlNo")

                ' Serial number from the control table. It is handed to the DAL insert, modify,
                ' approve and reject calls.
                strSlNo = dsRtn.Tables("TBLCONTROL").Rows(0)("SlNo")

                strTblName = dsRtn.Tables(0).TableName

                ' Display field value is taken from the same control-table serial number.
                StrDispFld = dsRtn.Tables("TBLCONTROL").Rows(0)("SlNo")

                ' The parent menu comes from the screen id entity. When it is empty, the NC/GC
                ' branch skips the pending-copy steps and the MC branch writes the pending copy
                ' under StrMnuId only.
                _ParentMnuId = objBSyGen.FnRtnEntColValue(ColnEntVar, "evScrId") 'Script ID

                ' The same serial number is passed to the pending-record calls as their reference
                ' argument.
                stradd = dsRtn.Tables("TBLCONTROL").Rows(0)("SlNo") 'Sequence no from DB

                ' Business date entity, passed to the pending-record insert and approval calls
                ' next to the user id.
                stropbrid = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBusnsDt") 'Buss dt

                strUserID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evUsrId") 'User id

                ' Copies the screen schema into the business object before any branch runs.
                objBL.ScrXmlSchema = _ScrXmlSchema      'Call Schema details

                ' New-record branch. The screen DataSet is serialized once, and that XML is used
                ' both as the pending copy and as the data sent to the insert.
                If strOPRTN = "NC" Or strOPRTN = "GC" Then
                    Dim NewData As String = objTDll.FnDSToXML(dsRtn)

                    'If _ParentMnuId is blank,then it enter unauth modified value 
                    If _ParentMnuId <> "" Then

                        'to check record already inserted from another user
                        Ret = objuna.FnFetchFrmUnAuth(strUnqID, _ParentMnuId, strScrMnVal, StrOprBrId)
                        ' "0" from the fetch means no pending copy exists under the parent menu
                        ' for this serial number, so one is inserted. Any other result leaves the
                        ' existing copy as it is, and the insert below still runs.
                        If Ret(0) = "0" Then


                            'After doing above we can insert the new record into unauth table
                            Ret = objuna.FnInsertUnAuth(strUnqID, _ParentMnuId, strScrMnVal, StrOprBrId, stradd, strUserID, stropbrid, NewData)

                        End If
                    End If

                    'inserting the particular record
                    strLclRet = objDAL.FuncINT_sPanelValuers(NewData, strSlNo, strUnqID)

                    ' For the insert, a DAL result of "-1" means success: status "-1" with message
                    ' P020. Any other result gives status "0", the P006 text under code P020, and
                    ' a rollback.
                    If strLclRet(0) = "-1" Then
                        StrRet(0) = "-1"
                        strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P020", "Process", objTDll.FNReadResource("P020", strlang, "MSG"), "")
                    Else
                        StrRet(0) = "0"
                        strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P020", "Process", objTDll.FNReadResource("P006", strlang, "MSG"), "")
                        objtxn.FuncRollbackTransaction(strUnqID)
                    End If

                    ' Reply XML rebuilt from ColnEntVar, the screen DataSet as received, and the
                    ' appended messages.
                    StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg)
                    Return StrRet

                End If

                ' Modify branch. The new data is first recorded as a pending copy, then the DAL
                ' modify call runs. When a parent menu is set, the copy goes under the parent and
                ' under the own menu; otherwise it goes under the own menu only.
                If strOPRTN = "MC" Then 'modify
                    Dim NewData As String = objTDll.FnDSToXML(dsRtn)

                    'Checking whether parent mnuid is blank or not
                    If _ParentMnuId <> "" Then

                        'Whether already available
                        strLclRet = objUnAuth.FnFetchFrmUnAuth(strUnqID, _ParentMnuId, strScrMnVal, StrOprBrId)
                        ' "0" from the fetch means the parent has no pending copy yet. The copy is
                        ' inserted under the parent first and, only if that insert reports "-1",
                        ' again under StrMnuId.
                        If strLclRet(0) = "0" Then 'Need to insert

                            strLclRet = objUnAuth.FnInsertUnAuth(strUnqID, _ParentMnuId, strScrMnVal, StrOprBrId, stradd, strUsrID, stropbrid, NewData)
                            If strLclRet(0) = "-1" Then 'Successfully inserted

                                strLclRet = objUnAuth.FnInsertUnAuth(strUnqID, StrMnuId, strScrMnVal, StrOprBrId, stradd, strUsrID, stropbrid, NewData)
                                If strLclRet(0) <> "-1" Then 'if Not inserted due to some reason 
                                    TempRet = "0" 'then it should redirect to Unauth screen
                                End If
                            Else 'Record already exists inside unauth
                                TempRet = "0" 'then it should redirect to Unauth screen
                            End If

                        Else 'record already exists in parent unauth, so it should modify 
                            ' A pending copy already exists under the parent, so only the own-menu
                            ' copy is inserted.
                            strLclRet = objUnAuth.FnInsertUnAuth(strUnqID, StrMnuId, strScrMnVal, StrOprBrId, stradd, strUsrID, stropbrid, NewData)
                            If strLclRet(0) <> "-1" Then
                                TempRet = "0"
                            End If
                        End If

                    Else 'parentmnuid is blank, so it should directly insert into unauth tbl
                        ' Without a parent menu, the pending copy is written under StrMnuId alone.
                        strLclRet = objUnAuth.FnInsertUnAuth(strUnqID, StrMnuId, strScrMnVal, StrOprBrId, stradd, strUsrID, stropbrid, NewData)
                        If strLclRet(0) <> "-1" Then
                            TempRet = "0"
                        End If
                    End If

                    'Calling DAL Class modify function
                    strLclRet = objDAL.FuncINT_sModPanelValuer(strUnqID, strSlNo, NewData)

                    ' For the modify call, "-1" means success: status "-1", message P001 and an
                    ' explicit commit. Anything else gives status "0", message E001 and a
                    ' rollback.
                    If strLclRet(0) = "-1" Then 'the stored procedure returns the value
                        StrRet(0) = "-1" 'If the value is "-1" Then the data is updated 
                        strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P020", "Process", objTDll.FNReadResource("P001", strlang, "MSG"), "")
                        objtxn.FuncCommitTransaction(strUnqID)
                    Else 'If the value is not "-1" then the data is not updated 
                        StrRet(0) = "0"
                        strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "E001", "Error", objTDll.FNReadResource("E001", strlang, "MSG"), "")
                        objtxn.FuncRollbackTransaction(strUnqID)
                    End If
                    StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg)
                    Return StrRet

                End If 'modify

                ' Approval branch. The pending-record layer is asked to approve first, and the DAL
                ' approval call runs only when it reports "1".
                If strOPRTN = "A" Then 'authenticate
                    Dim AuthFlag As String

                    ' Serialized screen DataSet sent to the DAL approval call along with the
                    ' serial number.
                    Dim strApprvXml As String = objTDll.FnDSToXML(dsRtn)

                    ' Local instance that hides the class field objUnAuth for the rest of this
                    ' branch.
                    Dim objUnAuth As New WELNONOFRW.FRW.TTUnAuthorized.TTUnAuthorized
                    Dim dsTemp2 As New DataSet
                    Dim objFTheDll As New WELNONOFRW.FRW.TTDeveloper.StrManip

                    Dim strRetValue() As String

                    ' Result codes: "1" lets the approval go ahead, and "2" to "5" are each mapped
                    ' below to a message code whose text the user sees.
                    strRetValue = objUnAuth.FnApprove(strUnqID, StrMnuId, strScrMnVal, StrOprBrId, strUsrID, stropbrid)

                    If strRetValue(0) = "1" Then 'If it is "1" then the function returns for successful updation

                        'FnApprovePanelValuers stored procedure is called and the return value is assigned to strLclRet variable
                        strLclRet = objDAL.FnApprovePanelValuers(strUnqID, strSlNo, strApprvXml)

                        ' Here a DAL result of "-1" means failure, the reverse of the modify
                        ' branch: status "0", message E001 and a rollback. Any other result gives
                        ' status "-1", message P003 and a commit.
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
                        ' Example: a result of "3" gives status "0" and message code P007. A
                        ' result outside "2" to "5" leaves strmsg unassigned, so no message is
                        ' added.
                        StrRet(0) = "0"

                        If strRetValue(0) = "2" Then
                            strmsg = "P014"
                        ElseIf strRetValue(0) = "3" Then
                            strmsg = "P007"
                        ElseIf strRetValue(0) = "4" Then
                            strmsg = "V040"
                        ElseIf strRetValue(0) = "5" Then
                            strmsg = "P008"
                        End If

                    End If
                    ' strmsg is assigned only when approval is refused. An unassigned String is
                    ' Nothing, which Visual Basic compares as equal to "", so the approved path
                    ' appends nothing here.
                    If strmsg <> "" Then
                        strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, strmsg, "Process", objFTheDll.FNReadResource(strmsg, strlang, "MSG"), "")
                    End If


                    ' Reply built for both outcomes. Element 0 is "-1" only when the
                    ' pending-record approval returned "1" and the DAL call did not return "-1".
                    StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg)
                    Return StrRet
                End If

                ' Reject branch: one DAL call with the same convention as approval. "-1" means
                ' failure (E001, rollback); anything else means success (P004, commit).
                If strOPRTN = "R" Then 'reject

                    Dim FlagReject As String

                    ' Serialized screen DataSet sent to the DAL reject call with the serial
                    ' number.
                    Dim strRejXml As String = objTDll.FnDSToXML(dsRtn)

                    'FNREJPANELVALUERS Stored procedure is called and the value is assigned to strLclRet variable
                    strLclRet = objDAL.FnRejectPanelValuers(strUnqID, strSlNo, strRejXml)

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

                End If

            Catch ex As Exception
                ' Forces the Finally block to roll back instead of commit before the exception is
                ' rethrown.
                StrCommitFld = "0"
                Throw
            Finally
                'Final Transaction is done based on return value
                If StrCommitFld = "-1" Then
                    objtxn.FuncCommitTransaction(strUnqID)
                Else
                    objtxn.FuncRollbackTransaction(strUnqID)
                End If

                ' The close is unconditional, so the keyed connection opened above is released on
                ' every path, including exceptions.
                objtxn.FuncCloseConnection(strUnqID)
            End Try
        End Function
#End Region

        '---------------------------------------------------------------------------------------
        ' Method      : FnChkChildApproval
        ' Created On  : 09/27/2012
        '---------------------------------------------------------------------------------------
        Public Function FnChkChildApproval(ByVal strUnqID As String, ByVal ds As DataSet, ByRef strLclRet() As String) As String()
            ' Reads branch, product and account values from the first rows of the CUS_tCusMst and
            ' CUS_tShrAcctMst tables of ds. It also carries the message XML of a previous step
            ' forward; strLclRet is updated in place because it is passed ByRef.
            Try
                Dim strErrorNo() As String
                Dim dsExeRes As DataSet
                Dim intds As Integer
                Dim ctr As Integer
                Dim StrMsgCode, BusnsDt As String
                strErrorNo = New String(2) {}

                ' Business date entity read from ColnEntVar, so an entry point must have filled it
                ' first.
                BusnsDt = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evBusnsDt")

                'Getting value from dataset for brid
                StrBrId = ds.Tables("CUS_tCusMst").Rows(0)("BrID")
                'Getting value from dataset for prdid
                strPrdId = ds.Tables("CUS_tShrAcctMst").Rows(0)("PrdID")
                'Getting value from dataset for acctid
                StrMsgCode = ds.Tables("CUS_tShrAcctMst").Rows(0)("AcctID")


                ' When the earlier step reported "0", its second element holds message XML. That
                ' XML becomes the base to which any further messages are appended.
                If strLclRet(0) = "0" Then
                    strerrmsg = strLclRet(1)
                End If

                dsExeRes = New DataSet

                If strErrorNo(0) = "0" Then
                    Dim strError As String
                    dsExeRes = objTDll.FnXMLToDS(strErrorNo(1))
                    intds = dsExeRes.Tables(0).Rows.Count - 1

                    For ctr = 0 To intds

                        strLclRet(0) = strErrorNo(0)
                        strerrmsg1 = objTDll.FNReadResource(dsExeRes.Tables(0).Rows(ctr)("ERRORNO"), strlang, "MSG")
                        strError = WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage.FnAssgnMsgParam(dsExeRes.Tables(0).Rows(ctr)("VALUE"), strerrmsg1)
                        strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, dsExeRes.Tables(0).Rows(ctr)("ERRORNO"), "ERROR", strError, "")
                        strLclRet(1) = strerrmsg
                    Next
                End If

            Catch ex As Exception
                Throw
            End Try

        End Function

#Region "Fetch FrmDB"

        '---------------------------------------------------------------------------------------
        ' Method      : FnFetchFrmDB
        ' Created On  : 09/27/2012
        '---------------------------------------------------------------------------------------
        Public Function FnFetchFrmDB(ByVal strXml As String, Optional ByVal AllowOverride As Boolean = False) As String()
            ' Loads the screen for the operation tag. M fetches a saved record for editing, N
            ' assigns a new serial number, U loads a pending copy, and V fetches a record for
            ' viewing. The connection opened here is closed in Finally; this method never commits
            ' or rolls back.
            Dim strTxnID, Dttime, BusnsDt, UsrID As String
            Dim dsnew As DataSet
            Dim strUserID As String
            Dim strXmlRead As String
            Dim StrRecStatus As String
            Try
                FnAssgnEvToStr(strXml, ColnEntVar, ds)
                objXMLMsg.FuncGetXMLString(strXml, ColnEntVar, dsRtn, strerrmsg, _ScrXmlSchema)
                'Retrieving Previous Values
                strScrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evScrId")
                ' Entity values re-read after FnAssgnEvToStr. strLogDt is read here but is not
                ' used to build the key.
                strUsrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evUsrId")
                strOPRTN = objBSyGen.FnRtnEntColValue(ColnEntVar, "evOprtnTag")
                StrMnuId = objBSyGen.FnRtnEntColValue(ColnEntVar, "evMnuId")
                strLogDt = objBSyGen.FnRtnEntColValue(ColnEntVar, "evLogDt")
                strLogDtTime = objBSyGen.FnRtnEntColValue(ColnEntVar, "evDateTime")
                ' StrOprBrId and StrBrId read the same entity under the spellings evBrID and
                ' evBrId.
                StrOprBrId = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBrID")
                strlang = objBSyGen.FnRtnEntColValue(ColnEntVar, "evUsrBrwLang")
                StrBrId = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBrId")
                ' Same key construction as FnSetToDB, without removing spaces.
                strUnqID = strUsrID & StrMnuId & strLogDtTime
                'Create connection using Unique id
                strconn = objBConfg.GetCnStr
                ' Connection used by the DAL, sequence and pending-record calls below.
                objtxn.FuncCreateConnection(strUnqID, strconn)
                objBL.ScrXmlSchema = _ScrXmlSchema     'Call Schema details

                'Code for Creation of Summary table
                strPKID = dsRtn.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID")
                strTblName = "INT_tAcctMst"
                ' Serial number of the first screen table, passed to FnReturnRecStatusEnt as the
                ' record reference.
                strScrMnVal = dsRtn.Tables(0).Rows(0)("SlNo")
                ' Serial number from the control table, by which the DAL calls below find the
                ' record.
                strSlNo = dsRtn.Tables("TBLCONTROL").Rows(0)("SlNo")
                strTblName = dsRtn.Tables(0).TableName
                StrDispFld = dsRtn.Tables("TBLCONTROL").Rows(0)("SlNo")

                ' Modify-fetch branch. FnWhetherForModifyPanelValuers decides whether the record
                ' may be edited and returns "-1" when it may.
                If strOPRTN = "M" Then
                    Dim Ret, RetDesc As String
                    ' Ret and RetDesc are locals that hide the class fields of the same names
                    ' within this branch.
                    Ret = objDAL.FnWhetherForModifyPanelValuers(strUnqID, strSlNo, RetDesc)

                    If Ret = "-1" Then

                        Dim strSelRet(2) As String
                        BusnsDt = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evBusnsDt")
                        strLclRet(0) = "-1"

                        ' Selects the saved record. Its XML holds a table named "table", whose
                        ' first row supplies the four screen fields copied below; an empty result
                        ' throws on that row lookup.
                        StrRet = objDAL.FuncINT_sSELPanelValuers(strUnqID, strSlNo, AllowOverride)

                        dsAdd = New DataSet
                        dsAdd = objTDll.FnXMLToDS(StrRet(1))

                        'Assigning DS
                        dsRtn.Tables("TBLCONTROL").Rows(0)("BrID") = dsAdd.Tables("table").Rows(0)("BrID")
                        dsRtn.Tables("TBLCONTROL").Rows(0)("panelValuer") = dsAdd.Tables("table").Rows(0)("panelValuer")
                        dsRtn.Tables("TBLCONTROL").Rows(0)("DateOfApp") = dsAdd.Tables("table").Rows(0)("DateOfApp")
                        dsRtn.Tables("TBLCONTROL").Rows(0)("Remarks") = dsAdd.Tables("table").Rows(0)("Remarks")

                        StrRet(0) = "-1"
                        If strLclRet(0) = "0" Then
                            strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "V017", "VALIDATION", objTDll.FNReadResource("V017", strlang, "MSG"), "")
                            strLclRet(0) = "1"
                            strLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg)
                            Return strLclRet
                        Else
                            ' This branch returns strLclRet rather than StrRet. It also returns
                            ' before evTaskName is changed at the end of the method.
                            strLclRet(0) = "-1"
                            strLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg) 'XML Function called
                            Return strLclRet
                        End If
                    Else
                        ' The record may not be edited: message V194 with status "0", and the
                        ' screen DataSet is returned unchanged.
                        strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "V194", "VALIDATION", objTTDepr.FNReadResource("V194", strlang, "MSG"), "")
                        StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg)
                        StrRet(0) = "0"
                        Return StrRet
                    End If
                ElseIf strOPRTN = "N" Then
                    ' New record: the next value of the SlNumber sequence becomes the serial
                    ' number shown on the screen. FnGetAutoNum does not write a value back to the
                    ' sequence.
                    dsRtn.Tables("TBLCONTROL").Rows(0)("SlNo") = FnGetAutoNum(strUnqID, "SlNumber") 'Sequence no from DB
                    StrRet(0) = "-1"
                ElseIf strOPRTN = "U" Then
                    ' Pending-copy branch. strPKID, read from HDU_PK_ID of TBLCONTROLDEF,
                    ' identifies the stored copy. The returned XML holds a table whose first cell
                    ' is itself the saved screen XML.
                    strLclRet = objuna.FnGETUnAuth(strUnqID, strPKID)
                    dss = objTDll.FnXMLToDS(strLclRet(1))
                    ' The whole screen DataSet is replaced by the stored copy, so HDU_PK_ID is
                    ' written back afterwards to keep the pending key in the reply.
                    dsRtn = objTDll.FnXMLToDS(dss.Tables(0).Rows(0)(0))
                    dsRtn.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID") = strPKID
                    ' Called with "N", "N" here. The view branch calls it with "Y" in place of the
                    ' first "N".
                    ObjWELNONO.FnReturnRecStatusEnt(strUnqID, strlang, StrMnuId, strScrMnVal, ColnEntVar, strOPRTN, StrOprBrId, "N", "N")
                    dsnew = New DataSet
                    StrRet(0) = "-1"

                ElseIf strOPRTN = "V" Then

                    Dim dsRcStatus, dsUnAuth, dsHst, DsApp, dsSend As New DataSet
                    Dim strChkRet As String
                    ' "-1" means the record exists and the view goes ahead. "0" sets strLclRet(0)
                    ' to "0" and leaves the screen DataSet unchanged.
                    strChkRet = objDAL.FnIDChk_ForViewPanelValuers(strUnqID, strSlNo, StrRecStatus)

                    'to check if the whether id available at all
                    If strChkRet = "0" Then
                        strLclRet(0) = "0"
                    End If

                    If strChkRet = "-1" Then

                        ' View select for the same serial number. Only a "-1" result leads to the
                        ' screen fields being filled.
                        StrRet = objadd.FuncINT_sVIEWPanelValuers(strUnqID, strSlNo, AllowOverride)
                        If StrRet(0) = "-1" Then
                            Dim DsPend, DsNw As New DataSet
                            dsUnAuth = objTDll.FnXMLToDS(StrRet(1))
                            ' When the result has a table named Table with rows, four fields are
                            ' copied from its first row. When that table has no rows, the status
                            ' keeps the "-1" from the view call. When the table is missing, the
                            ' method adds message P019 and sets status "0".
                            If dsUnAuth.Tables.Contains("Table") Then
                                If dsUnAuth.Tables("Table").Rows.Count > 0 Then
                                    dsRtn.Tables("TBLCONTROL").Rows(0)("BrID") = dsUnAuth.Tables(0).Rows(0)("BrID")
                                    dsRtn.Tables("TBLCONTROL").Rows(0)("panelValuer") = dsUnAuth.Tables(0).Rows(0)("panelValuer")
                                    dsRtn.Tables("TBLCONTROL").Rows(0)("DateOfApp") = dsUnAuth.Tables(0).Rows(0)("DateOfApp")
                                    dsRtn.Tables("TBLCONTROL").Rows(0)("Remarks") = dsUnAuth.Tables(0).Rows(0)("Remarks")

                                    ObjWELNONO.FnReturnRecStatusEnt(strUnqID, strlang, StrMnuId, strScrMnVal, ColnEntVar, strOPRTN, StrOprBrId, "Y", "N")
                                    If StrRetLcl(0) = "-1" Then
                                        dsRtn = objTDll.FnXMLToDS(StrRetLcl(1)) 'XML Function called
                                    End If

                                    StrRet(0) = "-1"
                                End If
                            Else
                                StrRet(0) = "0"
                                strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P019", "PROCESS", objTDll.FNReadResource("P019", strlang, "MSG"), "")

                            End If

                        End If
                    End If
                End If
                ' Set on each path that reaches this line, so the reply carries the task name
                ' ChkLstBoxLoad. The M branch returns before this line.
                objWELNONOGEN.FnChngEntColValues(ColnEntVar, "evTaskName", "ChkLstBoxLoad")
                StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg)
                Return StrRet
            Catch
                Throw
            Finally
                ' Only closes the connection; no commit or rollback is issued by this method on
                ' any path.
                objtxn.FuncCloseConnection(strUnqID)
            End Try
        End Function

#End Region

#Region "Delete from DB"
        '---------------------------------------------------------------------------------------
        ' Method      : FnDeleteFrmDB
        ' Created On  : 09/27/2012
        '---------------------------------------------------------------------------------------
        Public Function FnDeleteFrmDB(ByVal strXml As String, Optional ByVal AllowOverride As Boolean = False) As String()
            ' Deletes the record named by the control table's serial number inside a transaction
            ' keyed by strUnqID, and returns status and reply XML.
            Dim strUserID As String
            Dim strXmlRead As String
            Try
                ' The local Ret, strScrMnVal and strTblName hide the class fields of the same
                ' names, so those fields keep their earlier values after a delete.
                Dim Ret(2) As String
                Dim strScrMnVal, strTblName As String
                Dim strDelObject As String
                FnAssgnEvToStr(strXml, ColnEntVar, ds)

                'To collect values from the screen to dsRtn

                objXMLMsg.FuncGetXMLString(strXml, ColnEntVar, dsRtn, strerrmsg, _ScrXmlSchema)

                'collecting values from screen XML
                strScrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evScrId")
                strUsrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evUsrId")
                strOPRTN = objBSyGen.FnRtnEntColValue(ColnEntVar, "evOprtnTag")
                StrMnuId = objBSyGen.FnRtnEntColValue(ColnEntVar, "evMnuId")
                StrBrId = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBrId")
                strLogDtTime = objBSyGen.FnRtnEntColValue(ColnEntVar, "evDateTime")
                strlang = objBSyGen.FnRtnEntColValue(ColnEntVar, "evUsrBrwLang")
                StrOprBrId = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBrID")

                ' Same key construction as the other database methods, without removing spaces.
                strUnqID = strUsrID & StrMnuId & strLogDtTime

                'Create connection using Unique id
                strconn = objBConfg.GetCnStr
                ' Connection used by the delete call and by the commit or rollback below.
                objtxn.FuncCreateConnection(strUnqID, strconn)
                objBL.ScrXmlSchema = _ScrXmlSchema     'Call Schema details

                strTblName = "INT_tAcctMst" 'for core
                strScrMnVal = dsRtn.Tables(0).Rows(0)("SLNo") 'for core

                ' The column is spelled SLNo here. A DataColumnCollection lookup falls back to a
                ' case-insensitive match, so this reads the same column that other methods name
                ' SlNo.
                strSlNo = dsRtn.Tables("TBLCONTROL").Rows(0)("SLNo")
                strTblName = dsRtn.Tables(0).TableName

                ' The whole screen DataSet is serialized and passed to the delete call with the
                ' serial number.
                strDelObject = objTDll.FnDSToXML(dsRtn)
                strLclRet = objDAL.FnDeletePanelValuers(strUnqID, strSlNo, strDelObject)

                ' "-1" from the delete means failure: status "0", message E001 and a rollback. Any
                ' other result gives status "-1", message P002 and a commit.
                If strLclRet(0) = "-1" Then
                    Ret(0) = "0"
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "E001", "Error", objTDll.FNReadResource("E001", strlang, "MSG"), "")
                    objtxn.FuncRollbackTransaction(strUnqID)
                Else
                    Ret(0) = "-1"
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P002", "Process", objTDll.FNReadResource("P002", strlang, "MSG"), "")
                    objtxn.FuncCommitTransaction(strUnqID)
                End If

                ' Reply XML rebuilt from the screen DataSet and the appended message.
                Ret(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg)
                Return Ret

            Catch
                Throw

            Finally
                ' Finally only closes the connection. Commit or rollback happens above on a normal
                ' return; on an exception neither is issued here.
                objtxn.FuncCloseConnection(strUnqID)
            End Try
        End Function
#End Region

#End Region

        Private Function FnAssignDescrFlds(ByVal ds As DataSet)
            Dim dsDescr As DataSet
            Dim StrDescrXML() As String
            Try
                dsDescr = New DataSet

                If StrDescrXML(0) = "-1" Then

                    dsDescr = objTheDll.FnXMLToDS(StrDescrXML(1))

                    If Not ds.Tables("FAM_tMasterCreation").Columns.Contains("DBrID") Then
                        ds.Tables("FAM_tMasterCreation").Columns.Add("DBrID")
                        ds.Tables("FAM_tMasterCreation").Columns.Add("DSellerCode")
                    End If
                    ds.Tables("LON_tInstEnt").Rows(0)("DBrID") = dsDescr.Tables(0).Rows(0)("BrName")
                    ds.Tables("LON_tInstEnt").Rows(0)("DSellerCode") = dsDescr.Tables(0).Rows(0)("SellerCode")

                End If
            Catch ex As Exception
                Throw
            End Try
        End Function

#Region "Chk Click"

        '---------------------------------------------------------------------------------------
        ' Method      : FnRtnListItem
        ' Created On  : 09/27/2012
        '---------------------------------------------------------------------------------------
        Public Function FnRtnListItem(ByVal strPurpose As String, ByVal strxml As String) As String
            ' Returns list items as XML for the given purpose. For the purpose LCharge, the list
            ' is filtered by the product id of the share account row on the screen.
            Try
                Dim UserId As String
                Dim TxnBrId As String
                Dim BusnsDt As String
                Dim SelList As New Collection
                Dim SellSelect As New Collection
                Dim strScrValue As String
                Dim dsRefIbd As New DataSet
                ' Sets strUnqID and strconn, which the connection open on the next line depends
                ' on.
                FnAssgnEvToStr(strxml, ColnEntVar, ds)
                ' Uses the key as FnAssgnEvToStr built it, with spaces removed.
                objtxn.FuncCreateConnection(strUnqID, strconn)
                If strPurpose = "LCharge" Then

                    ' If the column is absent, strPrdId keeps whatever value the field held from
                    ' an earlier call.
                    If ds.Tables("CUS_tShrAcctMst").Columns.Contains("PrdID") Then

                        If ds.Tables("CUS_tShrAcctMst").Rows.Count > 0 Then

                            ' Example: one row with PrdID null, or no rows at all, both give
                            ' "Manual"; a row with PrdID "P1" gives "P1".
                            If IsDBNull(ds.Tables("CUS_tShrAcctMst").Rows(0)("PrdID")) Then

                                strPrdId = "Manual"

                            Else

                                strPrdId = ds.Tables("CUS_tShrAcctMst").Rows(0)("PrdID")

                            End If

                        Else

                            strPrdId = "Manual"

                        End If

                    End If

                    ' Parameter names and values go into two collections in the same order, so the
                    ' first name pairs with the first value. Only LCharge adds a pair; other
                    ' purposes send both collections empty.
                    SellSelect.Add("@P_PrdID", Nothing)
                    SelList.Add(strPrdId, Nothing)

                End If

                ' Initialised before the lookup, which runs on the connection keyed by strUnqID.
                ObjWELNONO.FuncInitComp()
                DsObj = ObjWELNONO.FnRtnListItem(strUnqID, strPurpose, SelList, SellSelect)
                ' The DataSet returned by the lookup is serialized as the function result. Nothing
                ' is written, so no commit is issued before Finally closes.
                Return objTDll.FnDSToXML(DsObj)

            Catch ex As Exception
                Throw
            Finally
                objtxn.FuncCloseConnection(strUnqID)
            End Try

        End Function
#End Region

#Region "UI Events"

        '---------------------------------------------------------------------------------------
        ' Method      : FnCallFrmUIEvent
        ' Created On  : 09/27/2012
        '---------------------------------------------------------------------------------------
        Public Function FnCallFrmUIEvent(ByVal xmlstr As String, ByVal ctrlname As String, ByVal Eventname As String, Optional ByVal AllowOverride As Boolean = False)
            ' Handles a change event from one named screen control. The TXTConstCode,
            ' CBOCustomerType and TXTPrdID branches update the screen DataSet and rebuild its task
            ' table of visibility rules. The function returns strLclRet, with status in element 0
            ' and reply XML in element 1.
            Try
                Dim strMsgXml(2) As String
                Dim StrChrgStr, StrCusType As String
                Dim dsNew As New DataSet
                ' The status starts as "-1". Only a validation branch below sets it to "0".
                strLclRet(0) = "-1"

                'For collecting the value from XML to dataset
                FnAssgnEvToStr(xmlstr, ColnEntVar, ds)

                objXMLMsg.FuncGetXMLString(xmlstr, ColnEntVar, dsRtn, strerrmsg, _ScrXmlSchema)

                ' These reads need the request to carry CUS_tCusMst and CUS_tShrAcctMst tables
                ' with at least one row each; otherwise they throw before any branch runs.
                StrBrId = dsRtn.Tables("CUS_tCusMst").Rows(0)("BrID")
                strPrdId = dsRtn.Tables("CUS_tShrAcctMst").Rows(0)("PrdID")
                Dim strConstCode = dsRtn.Tables("CUS_tCusMst").Rows(0)("ConstCode")

                ' Opens the connection with the key and connection string set by FnAssgnEvToStr
                ' above.
                tranmode1 = objtxn.FuncCreateConnection(strUnqID, strconn)

                ' Runs only when the event came from TXTConstCode and a constitution code is
                ' present.
                If strConstCode <> "" And ctrlname = "TXTConstCode" Then

                    If strLclRet(0) = "-1" Then
                        dsNew = objTDll.FnXMLToDS(strLclRet(1))

                        Dim strConstType As String

                        ' Constitution mapping: "Individual" gives "I" and any other value gives
                        ' "O". Fntask treats only "I" as individual.
                        If dsNew.Tables(0).Rows(0)("ConstType") = "Individual" Then
                            strConstType = "I"
                        Else
                            strConstType = "O"
                        End If

                        ' Hidden copy of the constitution type, read again by the TXTPrdID branch
                        ' to make the same mapping.
                        dsRtn.Tables("TBLCONTROL").Rows(0)("ConstypeHdn") = dsNew.Tables(0).Rows(0)("ConstType")

                        ' FntaskMember rebuilds the task table, so it must run before Fntask,
                        ' which writes rows into that table. When CustomerType is neither value,
                        ' Fntask writes into the task table already in dsRtn.
                        If dsRtn.Tables("CUS_tCusMst").Rows(0)("CustomerType") = "Member" Then
                            FntaskMember(dsRtn, "Mem")
                        ElseIf dsRtn.Tables("CUS_tCusMst").Rows(0)("CustomerType") = "Non Member" Then
                            FntaskMember(dsRtn, "NonMem")
                        End If

                        Fntask(dsRtn, , strConstType)


                    Else
                        ' Validation path: the caption of CUS_tCusMst.ConstCode is read from the
                        ' caption XML and substituted into the V002 text.
                        StrtblNm = "CUS_tCusMst"
                        StrFldNm = "ConstCode"
                        StrMsgParam = WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage.FnReadCaption(_ScrXmlCaption, StrtblNm, StrFldNm)
                        strerrmsg1 = objTDll.FNReadResource("V002", strlang, "MSG")
                        strMsgID = WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage.FnAssgnMsgParam(StrMsgParam, strerrmsg1)
                        strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "V002", "VALIDATION", strMsgID, "")
                        strLclRet(1) = strerrmsg
                        strLclRet(0) = "0"
                    End If

                End If

                ' Customer type change: member rules follow the new type, and the individual rules
                ' are then applied whatever the constitution type.
                If ctrlname = "CBOCustomerType" Then

                    If dsRtn.Tables("CUS_tCusMst").Rows(0)("CustomerType") = "Member" Then
                        FntaskMember(dsRtn, "Mem")
                    ElseIf dsRtn.Tables("CUS_tCusMst").Rows(0)("CustomerType") = "Non Member" Then
                        FntaskMember(dsRtn, "NonMem")
                    End If

                    Fntask(dsRtn, , "I")

                End If


                If strPrdId <> "" And ctrlname = "TXTPrdID" Then

                    If strLclRet(0) = "-1" Then

                        Dim dsAcctPrdID As New DataSet

                        If dsAcctPrdID.Tables.Count > 0 Then

                            dsRtn.Tables("CUS_tShrAcctMst").Rows(0)("WhetherRepatriate") = dsAcctPrdID.Tables(0).Rows(0)("HasRepatriate")
                            dsRtn.Tables("TBLCONTROL").Rows(0)("ShrType") = dsAcctPrdID.Tables(0).Rows(0)("PrdShrtDesc")

                            Dim strConstType As String

                            If dsRtn.Tables("TBLCONTROL").Rows(0)("ConstypeHdn") = "Individual" Then
                                strConstType = "I"
                            Else
                                strConstType = "O"
                            End If

                            If dsRtn.Tables("CUS_tCusMst").Rows(0)("CustomerType") = "Member" Then
                                FntaskMember(dsRtn, "Mem")
                            ElseIf dsRtn.Tables("CUS_tCusMst").Rows(0)("CustomerType") = "Non Member" Then
                                FntaskMember(dsRtn, "NonMem")
                            End If
                            Fntask(dsRtn, , strConstType)

                        End If

                        If strChargeID(0) = -1 Then
                            Dim dradd As DataRow
                            dsChrgTmp = objTDll.FnXMLToDS(strChargeID(1))

                            ' Joins the charge ids of all rows with "|" and appends the result to
                            ' ChargeId of the first CUS_tAcctCharges row. Example: ids C1, C2 and
                            ' C3 append "C1|C2|C3"; a single id C1 appends "C1" with no separator.
                            For inti = 0 To dsChrgTmp.Tables(0).Rows.Count - 1
                                If dsChrgTmp.Tables(0).Rows.Count - 1 = inti Or dsChrgTmp.Tables(0).Rows.Count = 1 Then

                                    dradd = dsRtn.Tables("CUS_tAcctCharges").Rows(0)
                                    dradd("ChargeId") += dsChrgTmp.Tables(0).Rows(inti)("ChargeID")
                                Else

                                    dradd = dsRtn.Tables("CUS_tAcctCharges").Rows(0)
                                    dradd("ChargeId") += dsChrgTmp.Tables(0).Rows(inti)("ChargeID") + "|"
                                End If
                            Next
                        End If


                        strLclRet(0) = "-1"
                    Else
                        ' Same validation message as the constitution branch, built from the
                        ' caption of CUS_tShrAcctMst.PrdID.
                        StrtblNm = "CUS_tShrAcctMst"
                        StrFldNm = "PrdID"
                        StrMsgParam = WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage.FnReadCaption(_ScrXmlCaption, StrtblNm, StrFldNm)
                        strerrmsg1 = objTDll.FNReadResource("V002", strlang, "MSG")
                        strMsgID = WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage.FnAssgnMsgParam(StrMsgParam, strerrmsg1)
                        strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "V002", "VALIDATION", strMsgID, "")
                        strLclRet(1) = strerrmsg
                        strLclRet(0) = "0"
                    End If
                End If

                ' Element 1 is rebuilt here from the final screen DataSet, replacing any message
                ' text the branches put in it. Those messages still reach the reply through
                ' strerrmsg.
                strLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg)
                Return strLclRet
            Catch
                Throw
            Finally
                'Final Transaction is done based on return value
                objtxn.FuncCloseConnection(strUnqID)
            End Try

        End Function

#Region "Fntask"
        '---------------------------------------------------------------------------------------
        ' Method      : Fntask
        ' Created On  : 09/27/2012
        '---------------------------------------------------------------------------------------
        Public Function Fntask(ByVal ds As DataSet, Optional ByVal strmode As String = "", Optional ByVal strCons As String = "I") As DataSet
            ' Writes visibility rules for the individual-customer controls into the task table of
            ' ds, one row per control, with enable, visible, read-only, row-hide and clear flags
            ' as "y" or "n". The DataSet is changed in place. It must already hold TBLOMTASK with
            ' its columns, as FntaskMember builds it.
            Try
                Dim flg As Boolean = False
                ' Modes U and H are both treated as read-only. Any other mode, including the empty
                ' default, counts as editable.
                If strmode = "U" Then
                    strmode = "ReadOnly"
                End If
                If strmode = "H" Then
                    strmode = "ReadOnly"
                End If

                ' Mode AM also makes the constitution code and product id controls enabled,
                ' visible and read-only, before the per-constitution rules are added.
                If strmode = "AM" Then
                    FnTaskGroup(ds, "TXTConstCode", "y", "y", "y", "n", "n", , True)
                    FnTaskGroup(ds, "TXTPrdID", "y", "y", "y", "n", "n", , True)
                End If


                If strmode <> "ReadOnly" Then
                    ' Individual in edit mode: controls enabled and visible, not read-only, rows
                    ' shown.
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
                        ' Non-individual in edit mode: controls disabled and hidden, with their
                        ' rows hidden.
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
                        ' Individual in read-only mode: controls visible but disabled and
                        ' read-only.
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

                        ' Non-individual in read-only mode: controls hidden and read-only, with
                        ' rows hidden.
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
        '---------------------------------------------------------------------------------------
        ' Method      : FntaskMember
        ' Created On  : 09/27/2012
        '---------------------------------------------------------------------------------------
        Public Function FntaskMember(ByVal ds As DataSet, Optional ByVal strCusType As String = "", Optional ByVal strmode As String = "") As DataSet
            ' Rebuilds the task table from scratch, then writes rules for the member and
            ' repatriation controls according to customer type and mode. Fntask relies on the
            ' table this method creates.
            Try
                Dim flg As Boolean = False

                ' Tables.Remove by name throws when the DataSet has no table of that name, so ds
                ' must already carry TBLOMTASK from the screen schema.
                ds.Tables.Remove("TBLOMTASK")
                ds.Tables.Add("TBLOMTASK")
                Dim dr As DataRow
                ' This first row stays blank. Each FnTaskGroup call below with IsNewDataRow set
                ' adds its own row after it, so the table ends with one empty row followed by one
                ' row per control.
                dr = ds.Tables("TBLOMTASK").NewRow()
                ds.Tables("TBLOMTASK").Rows.Add(dr)

                Dim dcTaskCollection As DataColumnCollection
                dcTaskCollection = ds.Tables("TBLOMTASK").Columns
                ' Column names must match those FnTaskGroup writes. Columns added after the row
                ' leave null values in it.
                With dcTaskCollection
                    .Add("CTLID", Type.GetType("System.String"))
                    .Add("ENABLE", Type.GetType("System.String"))
                    .Add("VISIBLE", Type.GetType("System.String"))
                    .Add("READONLY", Type.GetType("System.String"))
                    .Add("ROWHIDE", Type.GetType("System.String"))
                    .Add("CLEARCTL", Type.GetType("System.String"))
                    .Add("FOCUSTOCTRL", Type.GetType("System.String"))
                End With
                Dim strchk As String = ""
                ' Mem shows member details and NonMem hides them. Any other type writes no control
                ' rows, leaving only the blank row.
                If strCusType = "Mem" Then
                    strchk = "ShowMemDet"
                ElseIf strCusType = "NonMem" Then
                    strchk = "HideMemDet"
                Else
                    strchk = ""
                End If

                ' U and H both mean read-only here, as in Fntask.
                If strmode = "U" Then
                    strmode = "ReadOnly"
                End If
                If strmode = "H" Then
                    strmode = "ReadOnly"
                End If


                If strchk = "ShowMemDet" Then
                    If strmode = "ReadOnly" Then
                        ' Read-only member: controls visible but disabled. LBLAcctID and
                        ' CBOWhetherRepatriate are also marked read-only.
                        FnTaskGroup(ds, "TXTAltID", "n", "y", "n", "n", "n", , True)
                        FnTaskGroup(ds, "TXTPrdID", "n", "y", "n", "n", "n", , True)

                        FnTaskGroup(ds, "LBLAcctID", "n", "y", "y", "n", "n", , True)
                        FnTaskGroup(ds, "CBOWhetherRepatriate", "n", "y", "y", "n", "n", , True)
                        FnTaskGroup(ds, "CBOAcctCyID", "n", "y", "n", "n", "n", , True)
                        FnTaskGroup(ds, "CKLChargeId", "n", "y", "n", "n", "n", , True)
                        ' Repatriation fields are shown only when WhetherRepatriate is exactly
                        ' "Yes"; any other value hides them and their rows.
                        If ds.Tables("CUS_tShrAcctMst").Rows(0)("WhetherRepatriate") = "Yes" Then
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
                        ' Editable member: the same controls as the read-only case, but enabled.
                        FnTaskGroup(ds, "TXTAltID", "y", "y", "n", "n", "n", , True)
                        FnTaskGroup(ds, "TXTPrdID", "y", "y", "n", "n", "n", , True)

                        FnTaskGroup(ds, "LBLAcctID", "y", "y", "y", "n", "n", , True)
                        FnTaskGroup(ds, "CBOWhetherRepatriate", "y", "y", "y", "n", "n", , True)
                        FnTaskGroup(ds, "CBOAcctCyID", "y", "y", "n", "n", "n", , True)
                        FnTaskGroup(ds, "CKLChargeId", "y", "y", "n", "n", "n", , True)
                        If ds.Tables("CUS_tShrAcctMst").Rows(0)("WhetherRepatriate") = "Yes" Then
                            FnTaskGroup(ds, "TXTPlaceOfLanding", "y", "y", "n", "n", "n", , True)
                            FnTaskGroup(ds, "TTDDtOfLandingIndia_TEXT", "y", "y", "n", "n", "n", , True)
                            FnTaskGroup(ds, "TTDDtOfLeaving_TEXT", "y", "y", "n", "n", "n", , True)
                            FnTaskGroup(ds, "TXTRepatriateCountry", "y", "y", "n", "n", "n", , True)
                            FnTaskGroup(ds, "TXTConstituent", "y", "y", "n", "n", "n", , True)
                            FnTaskGroup(ds, "TTFTXTConstituent", "y", "y", "n", "n", "n", , True)
                        Else

                            ' Not repatriated: the repatriation controls stay enabled but are
                            ' hidden together with their rows.
                            FnTaskGroup(ds, "TXTRepatriateCountry", "y", "n", "n", "y", "n", , True)
                            FnTaskGroup(ds, "TTDDtOfLeaving_TEXT", "y", "n", "n", "y", "n", , True)
                            FnTaskGroup(ds, "TTDDtOfLandingIndia_TEXT", "y", "n", "n", "y", "n", , True)
                            FnTaskGroup(ds, "TXTPlaceOfLanding", "y", "n", "n", "y", "n", , True)
                            FnTaskGroup(ds, "TXTConstituent", "y", "n", "n", "y", "n", , True)
                            FnTaskGroup(ds, "TTFTXTConstituent", "y", "n", "n", "y", "n", , True)

                        End If
                    End If

                ElseIf strchk = "HideMemDet" Then
                    ' hide
                    FnTaskGroup(ds, "TXTAltID", "y", "n", "n", "y", "n", , True)
                    FnTaskGroup(ds, "TXTPrdID", "y", "n", "n", "y", "n", , True)

                    ' Non-member: member controls are hidden with their rows, and LBLAcctID and
                    ' CBOWhetherRepatriate are also marked read-only.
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

            Catch ex As Exception
                Throw
            End Try
        End Function

        ''' <summary>
        ''' Set this before calling an entry point. Each parse of a request uses it, and the methods
        ''' then look up the parsed tables by name, such as TBLCONTROL.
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
        ''' Needed by FnCallFrmUIEvent to read field captions for V002 messages.
        ''' </summary>
        Public Property ScrXmlCaption() As String
            Get
                Return _ScrXmlCaption
            End Get
            Set(ByVal value As String)
                _ScrXmlCaption = value
            End Set
        End Property
#End Region
#End Region

#Region "Sequence No Generation"
        '---------------------------------------------------------------------------------------
        ' Method      : FnSeqNoGen
        ' Created On  : 09/27/2012
        '---------------------------------------------------------------------------------------
        Public Function FnSeqNoGen(ByVal strUnqID As String, ByVal Purpose As String, ByVal strlocation As String, Optional ByVal strPrefx As String = "", Optional ByVal strSuffx As String = "") As String
            ' Returns the next number of the sequence named by Purpose, first creating the
            ' sequence when it does not exist yet.
            Try
                Dim Ret As String
                Dim RetNext As String

                ' An empty current value means the sequence is not defined. It is then initialised
                ' with the fixed arguments shown, and its first value is taken with the given
                ' prefix and suffix. Otherwise the next value is taken for strlocation, without
                ' prefix or suffix. Either way the number is read from the Value column of the
                ' first row of the returned XML.
                With objseq
                    'Getting Current Value of Sequence
                    Ret = .GetCurrentValue(strUnqID, Purpose)

                    'If the Sequence Number is not defined
                    If Ret = "" Then
                        'Define Seq No Sequence Creator Parameters
                        .InitializeSeqProperties(strUnqID, Purpose, 1, 1, "", "", 1, "", "", "", "", 0)

                        'Creating Sequence Number
                        RetNext = .GetNextValue(strUnqID, Purpose, strPrefx, strSuffx)


                        'Convert XML to Dataset and returning the new Sequence Number
                        Return objTDll.FnXMLToDS(RetNext).Tables(0).Rows(0)("Value")
                    Else


                        'Creating Sequence Number
                        RetNext = .GetNextValue(strUnqID, Purpose, strlocation)


                        'Convert XML to Dataset and returning the new Sequence Number
                        Return objTDll.FnXMLToDS(RetNext).Tables(0).Rows(0)("Value")
                    End If
                End With
            Catch
                Throw
            End Try
        End Function
#End Region

        ''' <summary>
        ''' Writes one control's flags into TBLOMTASK. With IsNewDataRow it writes a new row
        ''' appended at the end; without it, it overwrites the last existing row. Flags left at
        ''' vbNullChar, and a focus target of Nothing, are stored as empty strings.
        ''' </summary>
        Public Function FnTaskGroup(ByRef dsTask As DataSet, _
                                           ByVal CtlID As String, _
                                           Optional ByVal yRnEnable As Char = vbNullChar, _
                                           Optional ByVal yRnVisible As Char = vbNullChar, _
                                           Optional ByVal yRnReadOnly As Char = vbNullChar, _
                                           Optional ByVal yRnRowHide As Char = vbNullChar, _
                                           Optional ByVal yRnClearCtl As Char = vbNullChar, _
                                           Optional ByVal FocusToCtlID As String = Nothing, _
                                           Optional ByVal IsNewDataRow As Boolean = False)
            Dim drTask As DataRow
            Dim TaskRecordCount As Integer
            Try
                ' Index of the last row. With no rows and IsNewDataRow false, it is -1 and the row
                ' lookup below throws.
                TaskRecordCount = dsTask.Tables("TBLOMTASK").Rows.Count - 1

                If IsNewDataRow = True Then

                    ' Example: with 3 rows the index becomes 3, which equals the row count, so a
                    ' fourth row is added and written at index 3.
                    TaskRecordCount = TaskRecordCount + 1
                    If dsTask.Tables("TBLOMTASK").Rows.Count <= TaskRecordCount Then

                        drTask = dsTask.Tables("TBLOMTASK").NewRow()
                        dsTask.Tables("TBLOMTASK").Rows.Add(drTask)

                    End If
                End If

                ' CTLID is always written, so a row names its control even when all flags are
                ' blank.
                dsTask.Tables("TBLOMTASK").Rows(TaskRecordCount)("CTLID") = CtlID

                ' Each flag column is written on every call, so a reused last row never keeps a
                ' flag from the control written there before.
                If Not yRnEnable = vbNullChar Then
                    dsTask.Tables("TBLOMTASK").Rows(TaskRecordCount)("ENABLE") = yRnEnable
                Else
                    dsTask.Tables("TBLOMTASK").Rows(TaskRecordCount)("ENABLE") = ""
                End If

                If Not yRnVisible = vbNullChar Then
                    dsTask.Tables("TBLOMTASK").Rows(TaskRecordCount)("VISIBLE") = yRnVisible
                Else
                    dsTask.Tables("TBLOMTASK").Rows(TaskRecordCount)("VISIBLE") = ""
                End If

                If Not yRnReadOnly = vbNullChar Then
                    dsTask.Tables("TBLOMTASK").Rows(TaskRecordCount)("READONLY") = yRnReadOnly
                Else
                    dsTask.Tables("TBLOMTASK").Rows(TaskRecordCount)("READONLY") = ""
                End If

                If Not yRnRowHide = vbNullChar Then
                    dsTask.Tables("TBLOMTASK").Rows(TaskRecordCount)("ROWHIDE") = yRnRowHide
                Else
                    dsTask.Tables("TBLOMTASK").Rows(TaskRecordCount)("ROWHIDE") = ""
                End If

                If Not yRnClearCtl = vbNullChar Then
                    dsTask.Tables("TBLOMTASK").Rows(TaskRecordCount)("CLEARCTL") = yRnClearCtl
                Else
                    dsTask.Tables("TBLOMTASK").Rows(TaskRecordCount)("CLEARCTL") = ""
                End If

                ' Comparing a String with Nothing using = treats Nothing as "", so both Nothing
                ' and "" store an empty FOCUSTOCTRL.
                If Not FocusToCtlID = Nothing Then
                    dsTask.Tables("TBLOMTASK").Rows(TaskRecordCount)("FOCUSTOCTRL") = FocusToCtlID
                Else
                    dsTask.Tables("TBLOMTASK").Rows(TaskRecordCount)("FOCUSTOCTRL") = ""
                End If

            Catch
                Throw
            End Try
        End Function

#Region "GetPrdRate"
        '---------------------------------------------------------------------------------------
        ' Method      : FnSetAutoNum
        ' Created On  : 09/27/2012
        '---------------------------------------------------------------------------------------
        Private Function FnSetAutoNum(ByVal strUnqID As String, ByVal strPurpose As String, ByVal strBrID As String)
            ' Takes the next value of the branch's sequence, stores it back through SetNextValue,
            ' and returns the stored number. When that call reports Changed other than "0", its
            ' own Value is returned instead.
            Dim dsRef, dsRes As DataSet
            Dim intInc As Integer
            Try
                dsRef = New DataSet
                dsRes = New DataSet
                Dim strSeqNo As String
                With objseq
                    ' The next value comes back as XML, parsed here into a DataSet whose first
                    ' row's Value column holds the number.
                    dsRef = objTDll.FnXMLToDS(.GetNextValue(strUnqID, strPurpose, strBrID))
                    If dsRef.Tables.Count > 0 Then
                        If dsRef.Tables(0).Rows.Count > 0 Then

                            strSeqNo = dsRef.Tables(0).Rows(0)("Value")
                            dsRes = objTDll.FnXMLToDS(.SetNextValue(strUnqID, strSeqNo, strPurpose, , strBrID))
                            ' Example: next value "15" with Changed "0" returns "15"; Changed "1"
                            ' with Value "16" returns "16".
                            If dsRes.Tables(0).Rows(0)("Changed") <> "0" Then
                                strSeqNo = dsRes.Tables(0).Rows(0)("Value")
                            End If
                            Return strSeqNo
                        End If
                    End If

                End With
                ' Reached only when the result has no table or no row, in which case the function
                ' returns Nothing.
                Exit Function

            Catch
                Throw
            Finally

            End Try
        End Function

        '---------------------------------------------------------------------------------------
        ' Method      : FnGetAutoNum
        ' Created On  : 09/27/2012
        '---------------------------------------------------------------------------------------
        Private Function FnGetAutoNum(ByVal strUnqID As String, ByVal strPurpose As String)
            ' Reads the next value of the sequence, with an empty location, and returns it. Unlike
            ' FnSetAutoNum it never calls SetNextValue. It returns Nothing when the first table
            ' has no rows.
            Dim dsRef, dsRes As DataSet
            Dim intInc As Integer
            Try
                dsRef = New DataSet
                dsRes = New DataSet
                Dim strSeqNo As String
                With objseq
                    dsRef = objTDll.FnXMLToDS(.GetNextValue(strUnqID, strPurpose, ""))
                    If dsRef.Tables(0).Rows.Count > 0 Then
                        strSeqNo = dsRef.Tables(0).Rows(0)("Value")
                        Return strSeqNo
                    End If

                End With
                Exit Function

            Catch
                Throw
            Finally

            End Try
        End Function
#End Region

#Region "UnAuth"
        '---------------------------------------------------------------------------------------
        ' Method      : FnAssignAddsToDS
        ' Created On  : 09/27/2012
        '---------------------------------------------------------------------------------------
        Private Function FnAssignAddsToDS(ByVal Purp As String, ByVal KeyFldID As String, ByVal SubID As String, ByVal strAddsXml As String, ByVal AccessdDt As String, ByVal AccessdBy As String, ByVal Oprtn As String) As String
            ' Adds audit columns to the ITEMDET table of the given XML and returns it in attribute
            ' format. NC, GC and A stamp approval state, MC stamps the last modifier and time, and
            ' every tag stamps CRTDBY and CRTDDT.
            Dim intK As Integer
            Dim DbValue As String
            Try
                Dim dsAdd As New DataSet
                Dim tempString() As String
                Dim strRetXML As String
                Dim dtAdd As New DataTable
                tempString = New String(2) {}
                ' strAddsXml must parse to a DataSet containing an ITEMDET table, because every
                ' column below targets that table by name.
                dsAdd = objTDll.FnXMLToDS(strAddsXml)

                If Oprtn = "NC" Or Oprtn = "GC" Then
                    ' FnChkApprv is called with the class fields strUnqID and StrMnuId, so an
                    ' entry point must have set them. "0" means the record is stamped as approved
                    ' automatically, with approver Auto and the access time.
                    tempString = objuna.FnChkApprv(strUnqID, StrMnuId)
                    If tempString(0) = "0" Then ' just needs to say if its "approved" by whom and when if approved
                        FnAssignToDS(dsAdd, "LSTAPPRVDBY", "Auto", "ITEMDET")
                        FnAssignToDS(dsAdd, "LSTAPPRVDDT", AccessdDt, "ITEMDET")
                        FnAssignToDS(dsAdd, "APPROVE", "Y", "ITEMDET")
                        FnAssignToDS(dsAdd, "REJECT", "N", "ITEMDET")
                        FnAssignToDS(dsAdd, "SENDTOEDIT", "N", "ITEMDET")
                    Else
                        ' Otherwise the new record waits for approval: APPROVE N and SENDTOEDIT Y.
                        ' An empty value adds its column but leaves its cells unset, because
                        ' FnAssignToDS skips empty values.
                        FnAssignToDS(dsAdd, "LSTAPPRVDBY", "", "ITEMDET")
                        FnAssignToDS(dsAdd, "LSTAPPRVDDT", "", "ITEMDET")
                        FnAssignToDS(dsAdd, "APPROVE", "N", "ITEMDET")
                        FnAssignToDS(dsAdd, "REJECT", "", "ITEMDET")
                        FnAssignToDS(dsAdd, "SENDTOEDIT", "Y", "ITEMDET")
                    End If
                    FnAssignToDS(dsAdd, "PURPOSE", Purp, "ITEMDET")
                    FnAssignToDS(dsAdd, "ID", KeyFldID, "ITEMDET")
                    FnAssignToDS(dsAdd, "SUBID", SubID, "ITEMDET")
                ElseIf Oprtn = "MC" Then ' When its being modified we want to show the trace of last modification by whom and when but not when approved since this modification will always need approval.
                    FnAssignToDS(dsAdd, "LSTMODBY", AccessdBy, "ITEMDET")
                    FnAssignToDS(dsAdd, "LSTMODDT", AccessdDt, "ITEMDET")
                ElseIf Oprtn = "A" Then
                    tempString = objuna.FnChkApprv(strUnqID, StrMnuId)
                    If tempString(0) = "0" Then ' just needs to say if its "approved" by whom and when if approved
                        FnAssignToDS(dsAdd, "LSTAPPRVDBY", "Auto", "ITEMDET")
                        FnAssignToDS(dsAdd, "LSTAPPRVDDT", AccessdDt, "ITEMDET")
                        FnAssignToDS(dsAdd, "APPROVE", "Y", "ITEMDET")
                        FnAssignToDS(dsAdd, "REJECT", "N", "ITEMDET")
                        FnAssignToDS(dsAdd, "SENDTOEDIT", "N", "ITEMDET")
                    Else
                        ' For an approval that is not automatic, the flags are set to approved but
                        ' no approver name or time is stamped.
                        FnAssignToDS(dsAdd, "APPROVE", "Y", "ITEMDET")
                        FnAssignToDS(dsAdd, "REJECT", "N", "ITEMDET")
                        FnAssignToDS(dsAdd, "SENDTOEDIT", "N", "ITEMDET")
                    End If
                    FnAssignToDS(dsAdd, "PURPOSE", Purp, "ITEMDET")
                    FnAssignToDS(dsAdd, "ID", KeyFldID, "ITEMDET")
                    FnAssignToDS(dsAdd, "SUBID", SubID, "ITEMDET")

                End If
                ' Applied for every operation tag, including tags that match none of the branches
                ' above.
                FnAssignToDS(dsAdd, "CRTDBY", AccessdBy, "ITEMDET")
                FnAssignToDS(dsAdd, "CRTDDT", AccessdDt, "ITEMDET")
                ' Attribute-format XML of the whole DataSet, including the columns added above.
                strRetXML = objTDll.FnXMLInAttrFrmt(dsAdd)
                Return strRetXML
            Catch
                Throw
            End Try
        End Function

        '---------------------------------------------------------------------------------------
        ' Method      : FnAssignToDS
        ' Created On  : 09/27/2012
        '---------------------------------------------------------------------------------------
        Private Function FnAssignToDS(ByRef DSet As DataSet, ByVal ItmName As String, ByVal ItmVal As String, Optional ByVal TblNumber As String = "0")
            ' Makes sure ItmName exists as a string column in the table named TblNumber, then
            ' writes ItmVal. An empty ItmVal never writes a cell.
            Try
                Dim intk As Integer
                If Not DSet.Tables(TblNumber).Columns.Contains(ItmName) Then
                    ' A newly added column is filled with the value in every row of the table.
                    DSet.Tables(TblNumber).Columns.Add(ItmName, Type.GetType("System.String"))
                    For intk = 0 To DSet.Tables(TblNumber).Rows.Count - 1
                        If Not ItmVal = "" Then
                            DSet.Tables(TblNumber).Rows(intk)(ItmName) = ItmVal.ToString
                        End If
                    Next
                Else
                    If Not ItmVal = "" Then
                        DSet.Tables(TblNumber).Rows(inti)(ItmName) = ItmVal.ToString
                    End If
                End If

            Catch ex As Exception
                Throw
            End Try
        End Function

        '---------------------------------------------------------------------------------------
        ' Method      : FnAssignToDSAdd
        ' Created On  : 09/27/2012
        '---------------------------------------------------------------------------------------
        Private Function FnAssignToDSAdd(ByRef DSet As DataSet, ByVal ItmName As String, ByVal ItmVal As String)
            ' Adds ItmName to the first table and sets it in that table's first row. Columns.Add
            ' throws a DuplicateNameException if the column already exists, and the table needs at
            ' least one row.
            Try
                DSet.Tables(0).Columns.Add(ItmName, Type.GetType("System.String"))
                DSet.Tables(0).Rows(0)(ItmName) = ItmVal.ToString
            Catch ex As Exception
                Throw
            End Try
        End Function


        ''' <summary>
        ''' Like the new-column branch of FnAssignToDS, but writes to every row whether or not the
        ''' column already existed.
        ''' </summary>
        Private Function FnAssignToDSApp(ByRef DSet As DataSet, ByVal strItmName As String, ByVal strItmVal As String, Optional ByVal StrTblNum As String = "0")
            Dim ind As Integer
            Dim intk As Integer
            Dim flg As Boolean = False
            Try
                ' The column is found by an exact, case-sensitive name comparison, then added only
                ' if it was not found.
                For ind = 0 To DSet.Tables(StrTblNum).Columns.Count - 1
                    If DSet.Tables(StrTblNum).Columns(ind).ColumnName = strItmName Then
                        flg = True
                        Exit For
                    End If
                Next
                If Not flg Then
                    DSet.Tables(StrTblNum).Columns.Add(strItmName, Type.GetType("System.String"))
                End If
                For intk = 0 To DSet.Tables(StrTblNum).Rows.Count - 1
                    ' An empty value leaves the existing cells as they are.
                    If Not strItmVal = "" Then
                        DSet.Tables(StrTblNum).Rows(intk)(strItmName) = strItmVal.ToString
                    End If
                Next

            Catch
                Throw
            Finally

            End Try

        End Function
#End Region

    End Class
End Namespace
