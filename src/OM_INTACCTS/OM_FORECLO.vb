' Runs a foreclosure-record screen: starting the page, loading a record to create, modify, view or
' pull from the unauthorized queue, saving it as new, approved, modified or rejected, deleting it,
' and filling TBLOMTASK with per-control flags. The request-handling methods parse the request XML
' through FuncGetXMLString into the shared ColnEntVar collection and a dataset, read session
' values such as evOprtnTag, and key a DAComCon connection by a user-menu-time string. DAL_FORECLO
' and TTUnAuthorized do the database work, and message codes collect in strerrmsg.
' FuncSetXMLString then builds the reply, a string array whose slot 0 is a status and slot 1 the
' XML.
Imports System.Data.SqlClient
Imports TTDataAccess.FRW.TTDataAccess
Imports WELNONOFRW.FRW.TTXMLMessage
Imports WELNONOFRW.FRW.CBS_Config
Imports WELNONOFRW.FRW.TTDeveloper
Imports WELNONOFRW.FRW.TTDeptManipulate
Imports WELNONOFRW.FRW.TTSeqCreator
Imports WELNONO.WELNONOGEN
Imports WELNONOFRW.FRW.TTDraft
Imports WELNONOFRW.FRW.TTUnAuthorized
Imports WELNONO.DAL_INTACCTS
Imports WELNONO.INTACCTS.BL
Imports WELNONO.INTACCTS.DAL
Imports WELNONO.DAL_WELNONO

Namespace OM_INTACCTS
''' <summary>
''' All methods read and overwrite the class-level fields below, such as dsRtn, strUnqID, strlang,
''' strerrmsg and strLclRet, so a value set by one call is still present when the next call on the
''' same instance starts.
''' </summary>
Public Class OM_FORECLO

   ''' <summary>
   ''' Supplies the connection string that FnAssgnEvToStr stores in strconn.
   ''' </summary>
   Dim objBbkConfig As New CBS_Config
   Dim objBL As New BL_FORECLO
   Dim objdraft As New DAL_Draft
   Dim objDAL As New DAL_FORECLO
   Dim ObjWELNONO As New clsWELNONO
   Dim objTDll As New StrManip
   Dim objTheDll As New StrManip
   Dim objWELNONOGEN As New clsWELNONOGEN
   Dim objXMLMsg As New clsXMLMessage
   ''' <summary>
   ''' Connection and transaction manager; every create, commit, rollback and close call passes
   ''' strUnqID as the key, so all calls in one request must use the same key string.
   ''' </summary>
   Dim objtxn As New DAComCon

   Dim objsys As New clsWELNONO
   ''' <summary>
   ''' Sequence creator used by FnSeqNoGen, FnSetAutoNum and FnGetAutoNum.
   ''' </summary>
   Dim objseq As New DAComCon_SeqCreator
   Dim objuna As New TTUnAuthorized

   Dim objBSGen As New clsWELNONOGEN

   Dim strUID As String
   Dim strLogDt As String
   Dim strLogDtTime As String

   Dim objadd As New DAL_FORECLO

   Dim objTTDepr As New StrManip
   Dim objBSyGen As New clsWELNONOGEN
   Dim objBConfg As New CBS_Config
   Dim objUnAuth As New TTUnAuthorized
   ''' <summary>
   ''' Session-variable collections filled by FuncGetXMLString and read back by key (for example
   ''' "evUsrId" or "evOprtnTag") through FnRtnEntColValue.
   ''' </summary>
   Dim ColnEntVar() As Collection
   Private _ParentMnuId As String
   ''' <summary>
   ''' Schema passed to every FuncGetXMLString call in this class; set through the ScrXmlSchema
   ''' property.
   ''' </summary>
   Private _ScrXmlSchema As String
   Private _ParentXML As String

   Dim strScrChangXML As String

   ''' <summary>
   ''' The screen dataset parsed from the request; branches change its rows, and FuncSetXMLString
   ''' serializes it back as the reply.
   ''' </summary>
   Dim dsRtn As New DataSet
   Dim dsBy As New DataSet
   Dim ds As New DataSet
   Dim strerrmsg1 As String
   Dim DsSel, dss As New DataSet
   Dim dsdraft As New DataSet
   Dim SelectedItems As String
   Dim StrChrgId As String
   Dim dsChrgTmp As New DataSet
   Dim dsnew As New DataSet
   Dim DsObj As New DataSet
   Dim dsAddRef As New DataSet
   Dim dsAdd As New DataSet
   Dim dsDesc As New DataSet
   Dim dssnew As New DataSet
   Dim dssupd As New DataSet
   Dim DRW As DataRow
   Dim dradd As DataRow

   Dim strapprove As String
   Dim strPKID As String
   Dim StrBrId As String
   Dim strSlNo As String
   Dim strchecksum As String
   ''' <summary>
   ''' Read by the Finally block of FnSetToDB: "-1" leads to FuncCommitTransaction and anything else
   ''' to FuncRollbackTransaction.
   ''' </summary>
   Dim StrCommitFld As String
   Dim stradd As String

   Dim strCrtdBy, strCrtdDtTime, strerrmsg As String
   Dim strlang As String
   Dim strTblName As String
   Dim strOPRTN As String
   ''' <summary>
   ''' Concatenation of user id, menu id and date-time; it keys the DAComCon connection and is
   ''' passed to each DAL and TTUnAuthorized call.
   ''' </summary>
   Dim strUnqID As String
   Dim strScrMnVal, StrMnuId As String
   Dim strMsgID As String
   Dim StrFldNm, StrtblNm As String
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
   Dim dsreturn As New DataSet

   Dim XMLSchema As String
   ''' <summary>
   ''' Each array is declared with upper bound 2, so it has three slots; the code uses slot 0 for a
   ''' status string and slot 1 for XML or message text.
   ''' </summary>
   Dim StrRet(2), StrUnRet(2), StrAddRet(2), StrRetLcl(2), strChargeID(2), Ret(2), RetDesc(2), strLclRet(2), strAppRet(2) As String
   Dim StrSelChkLstItems() As String
   Dim inti As Integer
   Dim IntVald As Integer
   Dim strScripCode, strScripName As String
   Dim strUsrID, strScrMVal, stropbrid As String

   ''' <summary>
   ''' Parses the request twice: first through FnAssgnEvToStr into the local dsDetail, which also
   ''' sets the session fields, then into dsRtn. It then writes the branch id into the control row
   ''' and returns status "-1" with the rebuilt XML.
   ''' </summary>
   Public Function FnInitPage(ByVal strXml As String, Optional ByVal AllowOverride As Boolean = False) As String()
      Try
         Dim dsDetail As New DataSet
         Dim strRet(2) As String

         ' dsDetail only receives the first parse; the reply is built from dsRtn.
         dsDetail.DataSetName = "DETAIL"
         FnAssgnEvToStr(strXml, ColnEntVar, dsDetail)

         objXMLMsg.FuncGetXMLString(strXml, ColnEntVar, dsRtn, strerrmsg, _ScrXmlSchema)
         ' TBLCONTROL must exist in the parsed dataset with at least one row, or this line throws
         ' before any reply is built.
         dsRtn.Tables("TBLCONTROL").Rows(0).Item("OprBrID") = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evBrId")

         ' "-1" is the success status, as in the other entry points.
         strRet(0) = "-1"
         strRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg)

         Return strRet

      Catch
         Throw
      End Try
   End Function

   ''' <summary>
   ''' Backed by _ParentScrId, declared further down the class.
   ''' </summary>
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
   ''' Parses strXML into DS (passed ByRef) and into the field ColnEntVar, then copies the
   ''' connection string and the session values into fields. FnFetchFrmDB, FnRtnListItem and
   ''' FnCallFrmUIEvent call it first and rely on the strconn and strUnqID it leaves behind. No
   ''' return value is assigned.
   ''' </summary>
   Private Function FnAssgnEvToStr(ByVal strXML As String, ByRef Coln() As Collection, ByRef DS As DataSet)
      Try

         ' The field ColnEntVar is filled directly; callers pass that same field as Coln, so both
         ' names refer to the same array.
         objXMLMsg.FuncGetXMLString(strXML, ColnEntVar, DS, strerrmsg, _ScrXmlSchema)

         strconn = objBbkConfig.GetCnStr

         StrMnuId = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evMnuId")
         strCrtdBy = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evUsrId")
         strCrtdDtTime = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evDateTime")
         strlang = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evUsrBrwLang")
         strOPRTN = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evOprtnTag")

         StrOprBrId = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evBrId")
         strScrID = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evScrId")

         ' For user "U7", menu "M2" and date-time "T 1" the key becomes "U7M2T 1".
         strUnqID = strCrtdBy & StrMnuId & strCrtdDtTime

         ' Removes spaces, so the example key becomes "U7M2T1". FnSetToDB and FnDeleteFrmDB build
         ' their own key without this step, so any space in the date-time stays in their key.
         strUnqID = Replace(strUnqID, " ", "")

      Catch ex As Exception
         Throw
      End Try

   End Function

   ''' <summary>
   ''' Saves the screen according to evOprtnTag: "NC" or "GC" insert, "A" approve, "MC" modify and
   ''' "R" reject. Each branch commits or rolls back on its own, and the Finally block then commits
   ''' or rolls back again according to StrCommitFld and closes the connection. The reply is the
   ''' class-level StrRet, with slot 0 "-1" for success and "0" for failure.
   ''' </summary>
   Public Function FnSetToDB(ByVal strXml As String, ByVal AllowOverride As String) As String()

      Try
         Dim strSetRet(2) As String
         Dim dsRtnSetParents As New DataSet

         Dim dsret1, dsAppret As New DataSet
         Dim dsret As New DataSet
         Dim strRetMsg As String
         Dim dstranval As DataSet
         Dim dsold, dsnew As DataSet
         Dim dsdraft As DataSet

         Dim DraftDS As DataSet
         Dim dstran As DataSet
         Dim strParentId As String = "0"
         Dim strLcPKID, strLcChkSum, strLcBusnsDt, strLcCrtdBy As String

         ' StrCommitFld decides whether the Finally block commits or rolls back. It is set here
         ' and changed only by an exception.
         StrCommitFld = "-1"
         ' Sets the session fields and parses into the field ds; the branches below work on dsRtn,
         ' parsed on the next line.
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

         ' Rebuilt here without removing spaces, so this key can differ from the one
         ' FnAssgnEvToStr just stored.
         strUnqID = strUsrID & StrMnuId & strLogDtTime
         strconn = objBConfg.GetCnStr
         ' Opens the connection under strUnqID; every DAL and unauthorized-queue call below passes
         ' the same key, so they share this connection.
         objtxn.FuncCreateConnection(strUnqID, strconn)

         ' SI_No from the first table is the record key used for the unauthorized queue. A DBNull
         ' here throws when assigned to a String, so the first row must carry a value.
         strScrMnVal = dsRtn.Tables(0).Rows(0)("SI_No")
         strLcPKID = dsRtn.Tables("CRT_tForeclosure").Rows(0)("SI_No")
         strTblName = dsRtn.Tables(0).TableName
         StrDispFld = dsRtn.Tables("CRT_tForeclosure").Rows(0)("SI_No")
         ' _ParentMnuId takes the screen id, so the parent-queue steps below are skipped only when
         ' evScrId is empty.
         _ParentMnuId = objBSyGen.FnRtnEntColValue(ColnEntVar, "evScrId")
         ' The checksum argument passed to FnInsertUnAuth in the modify branch is this SI_No
         ' value.
         strLcChkSum = dsRtn.Tables("CRT_tForeclosure").Rows(0)("SI_No")
         strLcBusnsDt = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBusnsDt")
         strLcCrtdBy = objBSyGen.FnRtnEntColValue(ColnEntVar, "evUsrId")

         tranmode1 = objtxn.FuncCreateConnection(strUnqID, strconn)

         ' Insert path: serialize dsRtn, queue it under the parent menu when one is set, then
         ' insert the foreclosure row from that same XML.
         If strOPRTN = "NC" Or strOPRTN = "GC" Then

            strRetMsg = objTDll.FnDSToXML(dsRtn)

            If _ParentMnuId <> "" Then
               Ret = objuna.FnFetchFrmUnAuth(strUnqID, _ParentMnuId, strScrMnVal, StrOprBrId)

               ' A new unauthorized entry is written only when the fetch reports "0".
               If Ret(0) = "0" Then
                  Ret = objuna.FnInsertUnAuth(strUnqID, _ParentMnuId, strScrMnVal, StrOprBrId, StrDispFld, strLcCrtdBy, strLcBusnsDt, strRetMsg)
               End If
            End If

            ' For this DAL call "-1" means the insert succeeded.
            strLclRet = objDAL.FunCRT_sInsForeclosure(strRetMsg, strUnqID, strCrtdBy)
            If strLclRet(0) = "-1" Then
               ' StrRet(0) is "-1" when the record is saved and "0" when it is not.
               StrRet(0) = "-1"
               ' Both outcomes are appended under code P020; the failure text comes from resource
               ' P006.
               strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P020", "Process", objTDll.FNReadResource("P020", strlang, "MSG"), "")
               objtxn.FuncCommitTransaction(strUnqID)
            Else
               StrRet(0) = "0"
               strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P020", "Process", objTDll.FNReadResource("P006", strlang, "MSG"), "")
               objtxn.FuncRollbackTransaction(strUnqID)
            End If

            ' The reply carries dsRtn as received, plus the accumulated messages.
            StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg)
            Return StrRet

         ElseIf strOPRTN = "A" Then

            Dim strMsgPrefix As String
            Dim strLclRetMsg As String = objTDll.FnDSToXML(dsRtn)
            Dim strNewRecMsg As String
            Dim objUnAuth As New TTUnAuthorized
            Dim dsList As New DataSet
            Dim objTTDeveloper As New StrManip

            'Find whether this has to be approved first by any other user                                                    
            Dim strLcChilUnqID As String

            ' FnApprove returns "1" when this user can approve now; "2" to "5" map below to
            ' message codes P014, P007, V040 and P008.
            Dim StrRetUnAuth() As String = objUnAuth.FnApprove(strUnqID, StrMnuId, strScrMnVal, StrOprBrId, strUsrID, strLcBusnsDt)

            If StrRetUnAuth(0) = "1" Then

               strLclRet = objDAL.ApproveForeClosure(strUnqID, strScrMnVal, strLclRetMsg)

               ' Unlike the insert branch, "-1" from ApproveForeClosure is handled as failure,
               ' giving message E001 and a rollback.
               If strLclRet(0) = "-1" Then
                  StrRet(0) = "0"
                  strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "E001", "Error", objTDll.FNReadResource("E001", strlang, "MSG"), "")
                  objtxn.FuncRollbackTransaction(strUnqID)
               Else
                  ' After approval the queued entries for this menu and SI_No are removed before
                  ' the commit; the status this returns is not checked.
                  strLclRet = objUnAuth.FnDelUnAuthRecs(strUnqID, StrMnuId, strScrMnVal, strlang)

                  StrRet(0) = "-1"
                  strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P003", "Process", objTDll.FNReadResource("P003", strlang, "MSG"), "")
                  objtxn.FuncCommitTransaction(strUnqID)
               End If
            Else
               If StrRetUnAuth(0) = "2" Then
                  strMsgPrefix = "P014"
               ElseIf StrRetUnAuth(0) = "3" Then
                  strMsgPrefix = "P007"
               ElseIf StrRetUnAuth(0) = "4" Then
                  strMsgPrefix = "V040"
               ElseIf StrRetUnAuth(0) = "5" Then
                  strMsgPrefix = "P008"
               End If
            End If

            ' When FnApprove returned "1", strMsgPrefix was never assigned and holds Nothing,
            ' which VB's string comparison treats as equal to "", so no extra message is added.
            If strMsgPrefix <> "" Then
               StrRet(0) = "0"
               ' The resource text is read through the local StrManip instance rather than
               ' objTDll.
               strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, strMsgPrefix, "Process", objTTDeveloper.FNReadResource(strMsgPrefix, strlang, "MSG"), "")
            End If

            StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg)

            Return StrRet

         ElseIf strOPRTN = "MC" Then

            Dim strLclRetMsg As String = objTDll.FnDSToXML(dsRtn)
            Dim strLclRetMsg1 As String = objTDll.FnDSToXML(dsRtn)
            Dim strNewRecMsg As String
            Dim strLcCommitFld As String


            ' With a parent menu, this menu's queued entries are deleted first. If the parent has
            ' no entry ("0"), one is written under the parent and then one under this menu;
            ' otherwise only this menu's entry is written.
            If _ParentMnuId <> "" Then

               strLclRet = objuna.FnDelUnAuthRecs(strUnqID, StrMnuId, strScrMnVal, strlang)
               strLclRet = objUnAuth.FnFetchFrmUnAuth(strUnqID, _ParentMnuId, strScrMnVal, StrOprBrId)

               If strLclRet(0) = "0" Then

                  strLclRet = objUnAuth.FnInsertUnAuth(strUnqID, _ParentMnuId, strScrMnVal, StrOprBrId, strLcChkSum, strUsrID, strLcBusnsDt, strLclRetMsg)

                  If strLclRet(0) = "-1" Then
                     strLclRet = objUnAuth.FnInsertUnAuth(strUnqID, StrMnuId, strScrMnVal, StrOprBrId, strLcChkSum, strUsrID, strLcBusnsDt, strLclRetMsg)

                     If Not strLclRet(0) = "-1" Then
                        strLcCommitFld = "0"
                     End If
                  Else
                     strLcCommitFld = "0"
                  End If
               Else
                  strLclRet = objUnAuth.FnInsertUnAuth(strUnqID, StrMnuId, strScrMnVal, StrOprBrId, strLcChkSum, strUsrID, strLcBusnsDt, strLclRetMsg)

                  If Not strLclRet(0) = "-1" Then
                     strLcCommitFld = "0"
                  End If

               End If
            Else

               strLclRet = objUnAuth.FnInsertUnAuth(strUnqID, StrMnuId, strScrMnVal, StrOprBrId, strLcChkSum, strUsrID, strLcBusnsDt, strLclRetMsg)

               If Not strLclRet(0) = "-1" Then
                  strLcCommitFld = "0"
               End If
            End If


            ' strLclRetMsg1 is a second serialization of the same dsRtn; "-1" from the update
            ' means success, giving P001 and a commit.
            strLclRet = objDAL.FuncCRT_smodForeclosure(strLclRetMsg1, strUnqID, strCrtdBy)


            If strLclRet(0) = "-1" Then
               StrRet(0) = "-1"
               strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P001", "Process", objTDll.FNReadResource("P001", strlang, "MSG"), "")
               objtxn.FuncCommitTransaction(strUnqID)
            Else
               StrRet(0) = "0"
               strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "E001", "Error", objTDll.FNReadResource("E001", strlang, "MSG"), "")
               objtxn.FuncRollbackTransaction(strUnqID)
            End If

            StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg)
            Return StrRet

         ElseIf strOPRTN = "R" Then
            Dim strLclRetMsg As String = objTDll.FnDSToXML(dsRtn)
            ' As with approval, "-1" from the reject call is handled as failure, giving E001 and a
            ' rollback.
            strLclRet = objDAL.FnRejectforeClosure(strUnqID, strScrMnVal, strLclRetMsg)

            If strLclRet(0) = "-1" Then
               StrRet(0) = "0"
               strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "E001", "Error", objTDll.FNReadResource("E001", strlang, "MSG"), "")
               objtxn.FuncRollbackTransaction(strUnqID)
            Else
               ' A successful reject clears the queued entries for this menu and SI_No, then
               ' commits with P004.
               strLclRet = objuna.FnDelUnAuthRecs(strUnqID, StrMnuId, strScrMnVal, strlang)

               StrRet(0) = "-1"
               strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P004", "Process", objTDll.FNReadResource("P004", strlang, "MSG"), "")
               objtxn.FuncCommitTransaction(strUnqID)
            End If

            StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg)
            Return StrRet
         End If

         ' Reached when strOPRTN matches none of the tags above; the reply XML is still built from
         ' dsRtn.
         strLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg)
         Return strLclRet
      Catch ex As Exception
         ' Marks the transaction for rollback in the Finally block before the exception
         ' propagates.
         StrCommitFld = "0"
         Throw

      Finally

         ' The Finally block also runs after every Return above; StrCommitFld is still "-1" there,
         ' so FuncCommitTransaction is called after the branch's own commit or rollback.
         If StrCommitFld = "-1" Then
            objtxn.FuncCommitTransaction(strUnqID)
         Else
            objtxn.FuncRollbackTransaction(strUnqID)
         End If

         ' Closing by key ends this request's use of the connection; later calls open their own.
         objtxn.FuncCloseConnection(strUnqID)

      End Try

   End Function


   ''' <summary>
   ''' Reads the business date, then branch, product and account ids from the passed dataset;
   ''' CUS_tCusMst and CUS_tShrAcctMst must each have a first row. An incoming status of "0" makes
   ''' the incoming message the current strerrmsg.
   ''' </summary>
   Public Function FnChkChildApproval(ByVal strUnqID As String, ByVal ds As DataSet, ByRef strLclRet() As String) As String()
      Try
         Dim strAppRet(2) As String

         Dim dsrest As DataSet
         Dim j, intcodevalue As Integer
         Dim strAcctID, strBusnsDt As String
         Dim strappParam As String
         Dim strLcErrMsg As String
         Dim i As String

         ' Uses ColnEntVar as left by the most recent parse on this instance.
         strBusnsDt = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evBusnsDt")
         StrBrId = ds.Tables("CUS_tCusMst").Rows(0)("BrID")
         strPrdId = ds.Tables("CUS_tShrAcctMst").Rows(0)("PrdID")
         strAcctID = ds.Tables("CUS_tShrAcctMst").Rows(0)("AcctID")

         If strLclRet(0) = "0" Then
            strerrmsg = strLclRet(1)
         End If

         dsrest = New DataSet

         If strAppRet(0) = "0" Then
            dsrest = objTDll.FnXMLToDS(strAppRet(1))

            intcodevalue = dsrest.Tables(0).Rows.Count - 1
            ' For each row, the ERRORNO resource text is filled with the row's VALUE through
            ' FnAssgnMsgParam and appended as an ERROR message, and the running text is copied
            ' into strLclRet slot 1.
            For m As Integer = 0 To intcodevalue
               strLclRet(0) = strAppRet(0)
               strerrmsg1 = objTDll.FNReadResource(dsrest.Tables(0).Rows(m)("ERRORNO"), strlang, "MSG")
               strLcErrMsg = WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage.FnAssgnMsgParam(dsrest.Tables(0).Rows(m)("VALUE"), strerrmsg1)
               strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, dsrest.Tables(0).Rows(m)("ERRORNO"), "ERROR", strLcErrMsg, "")
               strLclRet(1) = strerrmsg
            Next
         End If


      Catch ex As Exception
         Throw
      End Try
   End Function

   ''' <summary>
   ''' Loads screen data according to evOprtnTag: "M" reads a record for editing, "N" assigns a new
   ''' serial number, "U" restores a screen from the unauthorized queue and "V" reads a record for
   ''' viewing. The "M" branch returns strLclRet; the others build and return the local strRet. The
   ''' connection is closed in Finally without a commit or rollback.
   ''' </summary>
   Public Function FnFetchFrmDB(ByVal strXml As String, ByVal AllowOverride As Boolean) As String()
      Try

         Dim strRet(2) As String
         Dim dscbsparm As DataSet
         Dim DStrn As DataSet
         Dim strsino As String
         Dim dsrest As DataSet
         Dim strLclRetMsg As String
         Dim tranmode As Boolean
         Dim strStatus As String

         ' Must run first: it sets strOPRTN, strconn, strlang and the space-free strUnqID used
         ' below.
         FnAssgnEvToStr(strXml, ColnEntVar, ds)

         objXMLMsg.FuncGetXMLString(strXml, ColnEntVar, dsRtn, strerrmsg, _ScrXmlSchema)

         ' dsRtn's first table and CRT_tForeclosure both need a first row with a non-null SI_No.
         strScrMnVal = dsRtn.Tables(0).Rows(0)("SI_No")
         strsino = dsRtn.Tables("CRT_tForeclosure").Rows(0)("SI_No")
         strTblName = dsRtn.Tables(0).TableName
         StrDispFld = dsRtn.Tables("CRT_tForeclosure").Rows(0)("SI_No")

         tranmode1 = objtxn.FuncCreateConnection(strUnqID, strconn)

         If strOPRTN = "M" Then
            objBL.ScrXmlSchema = _ScrXmlSchema
            ' "-1" means the record may be modified; any other status skips to the V194 message
            ' and returns "0".
            strStatus = objDAL.FnWhterFrModifyForeclosure(strUnqID, strsino)
            If strStatus = "-1" Then
               ' On "-1", slot 1 holds XML whose "table" row is copied field by field into the 13
               ' screen columns below; the column names must match on both sides.
               strLclRet = objDAL.FuncCRT_sModViewForeclosure(strUnqID, strsino, AllowOverride)
               If strLclRet(0) = "-1" Then
                  Dim xmlDsnew As DataSet = New DataSet
                  dsAdd = New DataSet
                  dsAdd = objTDll.FnXMLToDS(strLclRet(1))
                  Dim xmlDr As DataRow = dsRtn.Tables("TBLCONTROL").Rows(0)

                  dsRtn.Tables("CRT_tForeclosure").Rows(0)("SI_No") = dsAdd.Tables("table").Rows(0)("SI_No")
                  dsRtn.Tables("CRT_tForeclosure").Rows(0)("LANo") = dsAdd.Tables("table").Rows(0)("LANo")
                  dsRtn.Tables("CRT_tForeclosure").Rows(0)("Branch_ID") = dsAdd.Tables("table").Rows(0)("Branch_ID")
                  dsRtn.Tables("CRT_tForeclosure").Rows(0)("Nam_Of_Product") = dsAdd.Tables("table").Rows(0)("Nam_Of_Product")
                  dsRtn.Tables("CRT_tForeclosure").Rows(0)("AccNo") = dsAdd.Tables("table").Rows(0)("AccNo")
                  dsRtn.Tables("CRT_tForeclosure").Rows(0)("Nam_Of_Borrower") = dsAdd.Tables("table").Rows(0)("Nam_Of_Borrower")
                  dsRtn.Tables("CRT_tForeclosure").Rows(0)("Amt_Sanctioned") = dsAdd.Tables("table").Rows(0)("Amt_Sanctioned")
                  dsRtn.Tables("CRT_tForeclosure").Rows(0)("Amt_OutStanding") = dsAdd.Tables("table").Rows(0)("Amt_OutStanding")
                  dsRtn.Tables("CRT_tForeclosure").Rows(0)("As_On_Date") = dsAdd.Tables("table").Rows(0)("As_On_Date")
                  dsRtn.Tables("CRT_tForeclosure").Rows(0)("Tot_OverDues") = dsAdd.Tables("table").Rows(0)("Tot_OverDues")
                  dsRtn.Tables("CRT_tForeclosure").Rows(0)("Pri_Int_Penalty") = dsAdd.Tables("table").Rows(0)("Pri_Int_Penalty")
                  dsRtn.Tables("CRT_tForeclosure").Rows(0)("Others") = dsAdd.Tables("table").Rows(0)("Others")
                  dsRtn.Tables("CRT_tForeclosure").Rows(0)("Per_Given_On") = dsAdd.Tables("table").Rows(0)("Per_Given_On")

                  strRet(0) = "-1"
                  xmlDr = Nothing
               End If
               ' "0" from the view call returns status "1" with V017, a third status value besides
               ' "-1" and "0".
               If strLclRet(0) = "0" Then
                  strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "V017", "VALIDATION", objTDll.FNReadResource("V017", strlang, "MSG"), "")
                  strLclRet(0) = "1"
                  strLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg)
                  Return strLclRet
               End If

               ' Any other view status, including "-1", is returned as "-1" with the current
               ' dsRtn.
               strLclRet(0) = "-1"
               strLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg)
               Return strLclRet
            End If

            strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "V194", "VALIDATION", objTTDepr.FNReadResource("V194", strlang, "MSG"), "")
            strRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg)
            strRet(0) = "0"

            Return strRet

         ElseIf strOPRTN = "N" Then  ' FOR  create MODE

            objBL.ScrXmlSchema = _ScrXmlSchema
            ' FnGetAutoNum reads the next "SINOFC" value for StrBrId without the SetNextValue step
            ' that FnSetAutoNum performs.
            dsRtn.Tables("CRT_tForeclosure").Rows(0)("SI_No") = FnGetAutoNum(strUnqID, "SINOFC")
            strRet(0) = "-1"

         ElseIf strOPRTN = "U" Then

            ' HDU_PK_ID from TBLCONTROLDEF identifies the queued entry to restore.
            Dim strbilid As String = dsRtn.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID")
            Dim Ret() As String

            Ret = objUnAuth.FnGETUnAuth(strUnqID, strbilid)

            ' On "-1", slot 1 is a dataset whose first cell holds the saved screen XML, so it is
            ' parsed twice and replaces dsRtn entirely.
            If Ret(0) = "-1" Then
               dsRtn = objTTDepr.FnXMLToDS(Ret(1))
               dsRtn = objTTDepr.FnXMLToDS(dsRtn.Tables(0).Rows(0).Item(0))
               strRet(0) = "-1"
            Else
               strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "V017", "PROCESS", objTTDepr.FNReadResource("V017", strlang, "MSG"), "")
               strRet(0) = "0"
            End If

         ElseIf strOPRTN = "V" Then    ' for validate mode

            Dim dsTbl, dsview As DataSet
            Dim DsTbl1 As DataSet = New DataSet
            Dim DsTbl2 As DataSet = New DataSet
            Dim DsTbl3 As DataSet = New DataSet
            Dim strStatExpAm As String
            Dim strbilid As String

            ' "-1" means the SI_No can be viewed; any other status, including "0", ends in the
            ' P019 message with status "0".
            strStatExpAm = objDAL.FnIDCheckForeClosure(strUnqID, strsino)

            If strStatExpAm = "0" Then

               strLclRet(0) = "0"

            End If

            If strStatExpAm = "-1" Then

               ' strRet is replaced by the DAL result. When that result is "-1" but carries no
               ' "Table" rows, slot 0 stays "-1" and dsRtn is returned unchanged.
               strRet = objadd.FuncCRT_sViewSForeclosure(strUnqID, strsino, AllowOverride)
               If strRet(0) = "-1" Then
                  Dim dsxlstr As New DataSet
                  Dim dsxlstr0 As DataSet
                  Dim dsXml As New DataSet
                  Dim DStemp As New DataSet

                  dsXml = objTDll.FnXMLToDS(strRet(1))

                  DStemp = New DataSet
                  DStemp = objTDll.FnXMLToDS(strRet(1))

                  If dsXml.Tables.Contains("Table") Then
                     If dsXml.Tables("Table").Rows.Count > 0 Then

                        ' Copies the same 13 fields as the modify branch, this time from the first
                        ' table of the view result.
                        dsRtn.Tables("CRT_tForeclosure").Rows(0)("SI_No") = dsXml.Tables(0).Rows(0).Item("SI_No")
                        dsRtn.Tables("CRT_tForeclosure").Rows(0)("LANo") = dsXml.Tables(0).Rows(0).Item("LANo")
                        dsRtn.Tables("CRT_tForeclosure").Rows(0)("Branch_ID") = dsXml.Tables(0).Rows(0).Item("Branch_ID")
                        dsRtn.Tables("CRT_tForeclosure").Rows(0)("Nam_Of_Product") = dsXml.Tables(0).Rows(0).Item("Nam_Of_Product")
                        dsRtn.Tables("CRT_tForeclosure").Rows(0)("AccNo") = dsXml.Tables(0).Rows(0).Item("AccNo")
                        dsRtn.Tables("CRT_tForeclosure").Rows(0)("Nam_Of_Borrower") = dsXml.Tables(0).Rows(0).Item("Nam_Of_Borrower")
                        dsRtn.Tables("CRT_tForeclosure").Rows(0)("Amt_Sanctioned") = dsXml.Tables(0).Rows(0).Item("Amt_Sanctioned")
                        dsRtn.Tables("CRT_tForeclosure").Rows(0)("Amt_OutStanding") = dsXml.Tables(0).Rows(0).Item("Amt_OutStanding")
                        dsRtn.Tables("CRT_tForeclosure").Rows(0)("As_On_Date") = dsXml.Tables(0).Rows(0).Item("As_On_Date")
                        dsRtn.Tables("CRT_tForeclosure").Rows(0)("Tot_OverDues") = dsXml.Tables(0).Rows(0).Item("Tot_OverDues")
                        dsRtn.Tables("CRT_tForeclosure").Rows(0)("Pri_Int_Penalty") = dsXml.Tables(0).Rows(0).Item("Pri_Int_Penalty")
                        dsRtn.Tables("CRT_tForeclosure").Rows(0)("Others") = dsXml.Tables(0).Rows(0).Item("Others")
                        dsRtn.Tables("CRT_tForeclosure").Rows(0)("Per_Given_On") = dsXml.Tables(0).Rows(0).Item("Per_Given_On")

                        Call ObjWELNONO.FnReturnRecStatusEnt(strUnqID, strlang, StrMnuId, strScrMnVal, ColnEntVar, strOPRTN, StrOprBrId, "Y", "N")
                        If StrRetLcl(0) = "-1" Then
                           dsRtn = objTDll.FnXMLToDS(StrRetLcl(1))
                        End If
                        strRet(0) = "-1"
                     End If

                  Else
                  End If
               End If
            Else

               strRet(0) = "0"
               strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P019", "PROCESS", objTDll.FNReadResource("P019", strlang, "MSG"), "")
            End If
         End If

         ' Every branch except "M" ends here, so slot 1 is always rebuilt from the final dsRtn and
         ' messages.
         strRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg)
         Return strRet


      Catch
         Throw
      Finally
         objtxn.FuncCloseConnection(strUnqID)
      End Try
   End Function

   ''' <summary>
   ''' Reads the session values itself instead of calling FnAssgnEvToStr, builds its own key, and
   ''' deletes the record named by CRT_tForeclosure's SI_No. "-1" from FnDeleteForeClosure is
   ''' handled as failure, giving E001 and a rollback. Otherwise the queued entries are cleared and
   ''' the work is committed with P002.
   ''' </summary>
   Public Function FnDeleteFrmDB(ByVal strXml As String, Optional ByVal AllowOverride As Boolean = False) As String()
      Try
         Dim strLogDt As String
         Dim strDispFld As String
         Dim strTblNameSA As String
         Dim strDelMsg As String
         Dim strRet(2) As String

         Dim tranmode As Boolean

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

         ' Built without the space removal that FnAssgnEvToStr applies.
         strUnqID = strUsrID & StrMnuId & strLogDtTime

         strconn = objBConfg.GetCnStr
         objBL.ScrXmlSchema = XMLSchema
         tranmode = objtxn.FuncCreateConnection(strUnqID, strconn)

         strTblNameSA = "INT_tAcctMst"
         strDispFld = dsRtn.Tables(0).Rows(0)("SI_No")
         strSlNo = dsRtn.Tables("CRT_tForeclosure").Rows(0)("SI_no")

         strLclRet = objDAL.FnDeleteForeClosure(strUnqID, strSlNo, strDelMsg)
         If strLclRet(0) = "-1" Then
            strRet(0) = "0"
            strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "E001", "Error", objTDll.FNReadResource("E001", strlang, "MSG"), "")
            objtxn.FuncRollbackTransaction(strUnqID)
         Else

            ' Queued entries are cleared by the SI_No from the first table, which may differ from
            ' the one passed to the delete when CRT_tForeclosure is not table 0.
            strLclRet = objuna.FnDelUnAuthRecs(strUnqID, StrMnuId, strDispFld, strlang)
            strRet(0) = "-1"
            strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P002", "Process", objTDll.FNReadResource("P002", strlang, "MSG"), "")
            objtxn.FuncCommitTransaction(strUnqID)
         End If

         strRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg)
         Return strRet


      Catch
         Throw
      Finally
         objtxn.FuncCloseConnection(strUnqID)
      End Try
   End Function

   Private Function FnAssignDescrFlds(ByVal ds As DataSet)
      Try
         Dim DSRet As DataSet = New DataSet
         Dim RetMArs() As String

         If RetMArs(0) = "-1" Then

            DSRet = objTheDll.FnXMLToDS(RetMArs(1))

            If ds.Tables("FAM_tMasterCreation").Columns.Contains("DBrID") = False Then
               ds.Tables("FAM_tMasterCreation").Columns.Add("DBrID")
               ds.Tables("FAM_tMasterCreation").Columns.Add("DSellerCode")
            End If

            ds.Tables("LON_tInstEnt").Rows(0).Item("DBrID") = DSRet.Tables(0).Rows(0).Item("BrName")
            ds.Tables("LON_tInstEnt").Rows(0).Item("DSellerCode") = DSRet.Tables(0).Rows(0).Item("SellerCode")

         End If
      Catch ex As Exception
         Throw
      End Try
   End Function

   Public Function FnRtnListItem(ByVal strPurpose As String, ByVal strxml As String) As String

      Try
         Dim DStemp As DataSet
         Dim colSet As Collection
         Dim strAcctID As String
         Dim strscreenxml As String

         colSet = New Collection
         Dim ColType As Collection = New Collection
         DStemp = New DataSet
         FnAssgnEvToStr(strxml, ColnEntVar, ds)
         objtxn.FuncCreateConnection(strUnqID, strconn)
         If strPurpose = "LCharge" Then

            ' "Manual" is used when the table has no rows or PrdID is DBNull, so PrdID "P10"
            ' passes "P10" and a null passes "Manual". If the column is missing, strPrdId keeps
            ' its earlier value but is still added. The table itself must exist in ds.
            If ds.Tables("CUS_tShrAcctMst").Columns.Contains("PrdID") Then

               If ds.Tables("CUS_tShrAcctMst").Rows.Count > 0 Then
                  If IsDBNull(ds.Tables("CUS_tShrAcctMst").Rows(0)("PrdID")) = True Then
                     strPrdId = "Manual"
                  Else
                     strPrdId = ds.Tables("CUS_tShrAcctMst").Rows(0)("PrdID")
                  End If
               Else
                  strPrdId = "Manual"
               End If
            End If
            ColType.Add("@P_PrdID")
            colSet.Add(strPrdId)
         End If
         ObjWELNONO.FuncInitComp()
         ' DsObj is a shared field, so it still holds this list after the method returns.
         DsObj = ObjWELNONO.FnRtnListItem(strUnqID, strPurpose, colSet, ColType)
         strscreenxml = objTDll.FnDSToXML(DsObj)
         Return strscreenxml
      Catch ex As Exception
         Throw
      Finally
         objtxn.FuncCloseConnection(strUnqID)
      End Try
   End Function

   ''' <summary>
   ''' Reacts to a screen event by control name: TXTConstCode, CBOCustomerType or TXTPrdID. It
   ''' rebuilds TBLOMTASK through FntaskMember and then Fntask, and returns strLclRet with the reply
   ''' XML in slot 1. Both CUS_tCusMst and CUS_tShrAcctMst must have a first row.
   ''' </summary>
   Public Function FnCallFrmUIEvent(ByVal xmlstr As String, ByVal ctrlname As String, ByVal Eventname As String, Optional ByVal AllowOverride As Boolean = False)
      Try
         Dim StrFinAppRetstr() As String = New String(2) {}
         Dim Dspartial As New DataSet
         strLclRet(0) = "-1"
         FnAssgnEvToStr(xmlstr, ColnEntVar, ds)
         objXMLMsg.FuncGetXMLString(xmlstr, ColnEntVar, dsRtn, strerrmsg, _ScrXmlSchema)
         StrBrId = dsRtn.Tables("CUS_tCusMst").Rows(0)("BrID")
         strPrdId = dsRtn.Tables("CUS_tShrAcctMst").Rows(0)("PrdID")
         Dim strConstCode As Object = dsRtn.Tables("CUS_tCusMst").Rows(0).Item("ConstCode")
         tranmode1 = objtxn.FuncCreateConnection(strUnqID, strconn)
         If strConstCode <> "" And ctrlname = "TXTConstCode" Then
            If strLclRet(0) = "-1" Then
               Dspartial = objTDll.FnXMLToDS(strLclRet(1))
               Dim ConsForTfr As String
               ' A ConstType of "Individual" maps to "I" and any other value to "O"; Fntask uses
               ' this to choose the individual or non-individual field layout.
               If (Dspartial.Tables(0).Rows(0)("ConstType") = "Individual") Then
                  ConsForTfr = "I"
               Else
                  ConsForTfr = "O"
               End If
               dsRtn.Tables("TBLCONTROL").Rows(0)("ConstypeHdn") = Dspartial.Tables(0).Rows(0)("ConstType")
               ' FntaskMember must run before Fntask because it drops and recreates TBLOMTASK;
               ' calling it afterwards would discard Fntask's rows. A CustomerType other than
               ' "Member" or "Non Member" leaves the table as received, and it must already hold
               ' the task columns.
               If dsRtn.Tables("CUS_tCusMst").Rows(0)("CustomerType") = "Member" Then
                  FntaskMember(dsRtn, "Mem")
               ElseIf dsRtn.Tables("CUS_tCusMst").Rows(0)("CustomerType") = "Non Member" Then
                  FntaskMember(dsRtn, "NonMem")
               End If
               Fntask(dsRtn, , ConsForTfr)
            Else
               Dim strLcErrMsg As String
               StrtblNm = "CUS_tCusMst"
               StrFldNm = "ConstCode"
               StrMsgParam = WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage.FnReadCaption(_ScrXmlCaption, StrtblNm, StrFldNm)
               strerrmsg1 = objTDll.FNReadResource("V002", strlang, "MSG")
               strLcErrMsg = WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage.FnAssgnMsgParam(StrMsgParam, strerrmsg1)
               strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "V002", "VALIDATION", strLcErrMsg, "")
               strLclRet(1) = strerrmsg
               strLclRet(0) = "0"
            End If
         ElseIf ctrlname = "CBOCustomerType" Then
            If dsRtn.Tables("CUS_tCusMst").Rows(0)("CustomerType") = "Member" Then
               FntaskMember(dsRtn, "Mem")
            ElseIf dsRtn.Tables("CUS_tCusMst").Rows(0)("CustomerType") = "Non Member" Then
               FntaskMember(dsRtn, "NonMem")
            End If
            ' A customer-type change always lays out the individual fields.
            Fntask(dsRtn, , "I")
         ElseIf strPrdId <> "" And ctrlname = "TXTPrdID" Then
            If strLclRet(0) = "-1" Then
               Dim dsShr As New DataSet
               If dsShr.Tables.Count > 0 Then
                  dsRtn.Tables("CUS_tShrAcctMst").Rows(0)("WhetherRepatriate") = dsShr.Tables(0).Rows(0)("HasRepatriate")
                  dsRtn.Tables("TBLCONTROL").Rows(0)("ShrType") = dsShr.Tables(0).Rows(0)("PrdShrtDesc")
                  Dim ConsForTfr As String
                  If (dsRtn.Tables("TBLCONTROL").Rows(0)("ConstypeHdn") = "Individual") Then
                     ConsForTfr = "I"
                  Else
                     ConsForTfr = "O"
                  End If
                  If dsRtn.Tables("CUS_tCusMst").Rows(0)("CustomerType") = "Member" Then
                     FntaskMember(dsRtn, "Mem")
                  ElseIf dsRtn.Tables("CUS_tCusMst").Rows(0)("CustomerType") = "Non Member" Then
                     FntaskMember(dsRtn, "NonMem")
                  End If
                  Fntask(dsRtn, , ConsForTfr)
               End If

               If strChargeID(0) = -1 Then
                  dsChrgTmp = objTDll.FnXMLToDS(strChargeID(1))
                  ' Joins the ChargeID values with "|" and adds no separator after the last row:
                  ' rows C1, C2 and C3 append "C1|C2|C3" to whatever ChargeId already holds.
                  For inti = 0 To dsChrgTmp.Tables(0).Rows.Count - 1
                     If (dsChrgTmp.Tables(0).Rows.Count - 1 = inti) Or (dsChrgTmp.Tables(0).Rows.Count = 1) Then
                        dsRtn.Tables("CUS_tAcctCharges").Rows(0)("ChargeId") += dsChrgTmp.Tables(0).Rows(inti)("ChargeID")
                     Else
                        dsRtn.Tables("CUS_tAcctCharges").Rows(0)("ChargeId") += dsChrgTmp.Tables(0).Rows(inti)("ChargeID") + "|"

                     End If
                  Next
               End If

               strLclRet(0) = "-1"
            Else
               Dim strLcErrMsg As String
               StrtblNm = "CUS_tShrAcctMst"
               StrFldNm = "PrdID"
               StrMsgParam = WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage.FnReadCaption(_ScrXmlCaption, StrtblNm, StrFldNm)
               strerrmsg1 = objTDll.FNReadResource("V002", strlang, "MSG")
               strLcErrMsg = WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage.FnAssgnMsgParam(StrMsgParam, strerrmsg1)
               strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "V002", "VALIDATION", strLcErrMsg, "")
               strLclRet(1) = strerrmsg
               strLclRet(0) = "0"
            End If
         End If
         ' Slot 1 is overwritten with the full reply XML, which carries strerrmsg, even when an
         ' error branch put plain message text there.
         strLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg)
         Return strLclRet
      Catch ex As Exception
         Throw
      Finally
         objtxn.FuncCloseConnection(strUnqID)
      End Try
   End Function

   ''' <summary>
   ''' Appends one TBLOMTASK row for each of 17 personal and dependant controls. The flags go in the
   ''' order enable, visible, read-only, row-hide, clear. Editable individual sets enable and
   ''' visible. Editable non-individual hides the row and disables the control. Read-only individual
   ''' shows it locked. Read-only non-individual locks it and hides the row. ds is passed ByVal, but
   ''' a DataSet is a reference type, so the rows land in the caller's dataset.
   ''' </summary>
   Public Function Fntask(ByVal ds As DataSet, Optional ByVal strmode As String = "", Optional ByVal strCons As String = "I") As DataSet
      Try
         Dim connstatus As Boolean = False

         ' Modes "U" and "H" are both treated as read-only.
         If strmode = "U" Then
            strmode = "ReadOnly"
         End If

         If strmode = "H" Then
            strmode = "ReadOnly"
         End If
         ' "AM" first enables TXTConstCode and TXTPrdID as visible read-only, then takes the
         ' editable path, because "AM" is not "ReadOnly".
         If strmode = "AM" Then

            FnTaskGroup(ds, "TXTConstCode", "y", "y", "y", "n", "n", , True)
            FnTaskGroup(ds, "TXTPrdID", "y", "y", "y", "n", "n", , True)
         End If
         If strmode <> "ReadOnly" Then
            ' Any strCons other than "I" gets the non-individual layout.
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

#Region "Functions"

   ''' <summary>
   ''' Drops and recreates TBLOMTASK with seven string columns and one blank row, then appends flag
   ''' rows for the membership and repatriation controls. "Mem" shows them, "NonMem" hides them, and
   ''' any other type leaves only the blank row. Remove throws ArgumentException when the dataset
   ''' has no TBLOMTASK table.
   ''' </summary>
   Public Function FntaskMember(ByVal ds As DataSet, Optional ByVal strCusType As String = "", Optional ByVal strmode As String = "") As DataSet
      Try
         Dim connstatus As Boolean = False
         Dim Cols As DataColumnCollection
         Dim dr As DataRow
         Dim CusCat As String

         ds.Tables.Remove("TBLOMTASK")
         ds.Tables.Add("TBLOMTASK")
         dr = ds.Tables("TBLOMTASK").NewRow()
         ' This blank first row stays in the table, because every FnTaskGroup call below passes
         ' IsNewDataRow True and writes into a fresh row after it.
         ds.Tables("TBLOMTASK").Rows.Add(dr)

         Cols = ds.Tables("TBLOMTASK").Columns
         With Cols
            .Add("CTLID", System.Type.GetType("System.String"))
            .Add("ENABLE", System.Type.GetType("System.String"))
            .Add("VISIBLE", System.Type.GetType("System.String"))
            .Add("READONLY", System.Type.GetType("System.String"))
            .Add("ROWHIDE", System.Type.GetType("System.String"))
            .Add("CLEARCTL", System.Type.GetType("System.String"))
            .Add("FOCUSTOCTRL", System.Type.GetType("System.String"))
         End With


         CusCat = ""
         If strCusType = "Mem" Then
            CusCat = "ShowMemDet"
         ElseIf strCusType = "NonMem" Then
            CusCat = "HideMemDet"
         Else
            CusCat = ""
         End If


         If strmode = "U" Then
            strmode = "ReadOnly"
         End If

         If strmode = "H" Then
            strmode = "ReadOnly"
         End If


         ' No caller in this class passes strmode, so the read-only layout is reached only when
         ' another caller supplies "U", "H" or "ReadOnly".
         If CusCat = "ShowMemDet" Then
            If strmode = "ReadOnly" Then
               FnTaskGroup(ds, "TXTAltID", "n", "y", "n", "n", "n", , True)
               FnTaskGroup(ds, "TXTPrdID", "n", "y", "n", "n", "n", , True)
               FnTaskGroup(ds, "LBLAcctID", "n", "y", "y", "n", "n", , True)
               FnTaskGroup(ds, "CBOWhetherRepatriate", "n", "y", "y", "n", "n", , True)
               FnTaskGroup(ds, "CBOAcctCyID", "n", "y", "n", "n", "n", , True)
               FnTaskGroup(ds, "CKLChargeId", "n", "y", "n", "n", "n", , True)

               ' WhetherRepatriate "Yes" shows the six landing and repatriation controls; any
               ' other value hides their rows. CUS_tShrAcctMst must have a first row here.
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


                  FnTaskGroup(ds, "TXTRepatriateCountry", "y", "n", "n", "y", "n", , True)
                  FnTaskGroup(ds, "TTDDtOfLeaving_TEXT", "y", "n", "n", "y", "n", , True)
                  FnTaskGroup(ds, "TTDDtOfLandingIndia_TEXT", "y", "n", "n", "y", "n", , True)
                  FnTaskGroup(ds, "TXTPlaceOfLanding", "y", "n", "n", "y", "n", , True)
                  FnTaskGroup(ds, "TXTConstituent", "y", "n", "n", "y", "n", , True)
                  FnTaskGroup(ds, "TTFTXTConstituent", "y", "n", "n", "y", "n", , True)

               End If

            End If
         ElseIf CusCat = "HideMemDet" Then
            ' For non-members, 11 controls get enable "y" but visible "n" with row-hide "y"; the
            ' mode and the repatriation flag are not consulted.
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

      Catch ex As Exception
         Throw
      End Try
   End Function

   ''' <summary>
   ''' Must be set before the parse calls, since every FuncGetXMLString call here passes it; the "M"
   ''' and "N" fetch branches also copy it to objBL.
   ''' </summary>
   Public Property ScrXmlSchema() As String
      Get
         Return _ScrXmlSchema
      End Get
      Set(ByVal value As String)
         _ScrXmlSchema = value
      End Set
   End Property

   Private _ScrXmlCaption As String

   ''' <summary>
   ''' Caption source that FnReadCaption uses to name the field in the V002 messages of
   ''' FnCallFrmUIEvent.
   ''' </summary>
   Public Property ScrXmlCaption() As String
      Get
         Return _ScrXmlCaption
      End Get
      Set(ByVal value As String)
         _ScrXmlCaption = value
      End Set

   End Property

   Private _ParentScrId As String

   ''' <summary>
   ''' Returns the "Value" cell of the sequence creator's next-value reply for Purpose. When
   ''' GetCurrentValue returns "", the sequence is first initialized with the fixed arguments shown
   ''' and the next value is taken with the prefix and suffix; otherwise strlocation is passed
   ''' instead.
   ''' </summary>
   Public Function FnSeqNoGen(ByVal strUnqID As String, ByVal Purpose As String, ByVal strlocation As String, _
                                                        Optional ByVal strPrefx As String = "", Optional ByVal strSuffx As String = "") As String

      Try
         Dim DSseqno As DataSet

         Dim DSInitSeqNo As DataSet, DSseqno1 As DataSet

         Dim strCurrInitSeqNo As String, strNextSeqNo As String, strSql As String, strChangeStatus As String
         Dim strDBSeqNo As String
         Dim strInitSeqNo As String

         Dim colInitSeq As Collection
         Dim objseqcreator As DAComCon_SeqCreator = objseq

         strCurrInitSeqNo = objseqcreator.GetCurrentValue(strUnqID, Purpose)
         If strCurrInitSeqNo = "" Then
            Call objseqcreator.InitializeSeqProperties(strUnqID, Purpose, 1, 1, "", "", 1, "", "", "", "", 0)
            strNextSeqNo = objseqcreator.GetNextValue(strUnqID, Purpose, strPrefx, strSuffx)
            DSseqno = objTDll.FnXMLToDS(strNextSeqNo)
            Return (DSseqno.Tables(0).Rows(0).Item("Value"))
         Else
            strNextSeqNo = objseqcreator.GetNextValue(strUnqID, Purpose, strlocation)
            DSseqno1 = objTDll.FnXMLToDS(strNextSeqNo)
            Return (DSseqno1.Tables(0).Rows(0).Item("Value"))
         End If

      Catch
         Throw
      End Try

   End Function
#End Region

#Region "Seq Gen"

   ''' <summary>
   ''' Writes one control's flags into TBLOMTASK, which must already have the seven task columns. A
   ''' ChrW(0) flag, or a Nothing or empty FocusToCtlID, is written as "".
   ''' </summary>
   Public Function FnTaskGroup(ByRef dsTask As DataSet, _
                      ByVal CtlID As String, _
                      Optional ByVal yRnEnable As Char = ChrW(0), _
                      Optional ByVal yRnVisible As Char = ChrW(0), _
                      Optional ByVal yRnReadOnly As Char = ChrW(0), _
                      Optional ByVal yRnRowHide As Char = ChrW(0), _
                      Optional ByVal yRnClearCtl As Char = ChrW(0) _
                      , Optional ByVal FocusToCtlID As String = Nothing, _
                      Optional ByVal IsNewDataRow As Boolean = False)
      Try
         Dim intRow As Integer
         Dim drTaskRow As DataRow

         ' Starts from the last row. With IsNewDataRow True the index becomes Rows.Count, which
         ' always meets the condition below, so a row is always appended: 3 rows give index 2,
         ' then 3, and a fourth row is added. With False the last row is overwritten, and an empty
         ' table gives index -1 and throws.
         intRow = dsTask.Tables("TBLOMTASK").Rows.Count - 1

         If IsNewDataRow = True Then
            intRow = intRow + 1

            If dsTask.Tables("TBLOMTASK").Rows.Count <= intRow Then
               drTaskRow = dsTask.Tables("TBLOMTASK").NewRow
               dsTask.Tables("TBLOMTASK").Rows.Add(drTaskRow)
            End If
         End If

         dsTask.Tables("TBLOMTASK").Rows(intRow).Item("CTLID") = CtlID

         If yRnEnable <> ChrW(0) Then
            dsTask.Tables("TBLOMTASK").Rows(intRow).Item("ENABLE") = yRnEnable
         Else
            dsTask.Tables("TBLOMTASK").Rows(intRow).Item("ENABLE") = ""
         End If

         If yRnVisible <> ChrW(0) Then
            dsTask.Tables("TBLOMTASK").Rows(intRow).Item("VISIBLE") = yRnVisible
         Else
            dsTask.Tables("TBLOMTASK").Rows(intRow).Item("VISIBLE") = ""
         End If

         If yRnReadOnly <> ChrW(0) Then
            dsTask.Tables("TBLOMTASK").Rows(intRow).Item("READONLY") = yRnReadOnly
         Else
            dsTask.Tables("TBLOMTASK").Rows(intRow).Item("READONLY") = ""
         End If

         If yRnRowHide <> ChrW(0) Then
            dsTask.Tables("TBLOMTASK").Rows(intRow).Item("ROWHIDE") = yRnRowHide
         Else
            dsTask.Tables("TBLOMTASK").Rows(intRow).Item("ROWHIDE") = ""
         End If

         If yRnClearCtl <> ChrW(0) Then
            dsTask.Tables("TBLOMTASK").Rows(intRow).Item("CLEARCTL") = yRnClearCtl
         Else
            dsTask.Tables("TBLOMTASK").Rows(intRow).Item("CLEARCTL") = ""
         End If

         If FocusToCtlID <> Nothing Then
            dsTask.Tables("TBLOMTASK").Rows(intRow).Item("FOCUSTOCTRL") = FocusToCtlID
         Else
            dsTask.Tables("TBLOMTASK").Rows(intRow).Item("FOCUSTOCTRL") = ""
         End If
      Catch
         Throw
      End Try
   End Function

   ''' <summary>
   ''' Reads the next value for the purpose and branch, then passes it to SetNextValue. If that
   ''' reply's Changed is not "0", its Value is used instead: next "105" with Changed "1" and Value
   ''' "106" returns "106", and Changed "0" returns "105". With no tables or rows nothing is
   ''' returned.
   ''' </summary>
   Private Function FnSetAutoNum(ByVal strUnqID As String, ByVal strPurpose As String, ByVal strBrID As String)
      Try

         Dim DSseqno As New DataSet
         Dim strSeqNo As String
         Dim DSseqno1 As New DataSet

         DSseqno = objTDll.FnXMLToDS(objseq.GetNextValue(strUnqID, strPurpose, strBrID))
         If DSseqno.Tables.Count > 0 Then
            If DSseqno.Tables(0).Rows.Count > 0 Then
               strSeqNo = DSseqno.Tables(0).Rows(0).Item("Value")
               DSseqno1 = objTDll.FnXMLToDS(objseq.SetNextValue(strUnqID, strSeqNo, strPurpose, "", strBrID))
               If DSseqno1.Tables(0).Rows(0).Item("Changed") <> "0" Then
                  strSeqNo = DSseqno1.Tables(0).Rows(0).Item("Value")
               End If
               Return strSeqNo
            End If
         End If

      Catch
         Throw
      Finally
      End Try
   End Function


   ' To Get the Auto Seq Numbers for the Screen Incase of SA Creation

   Private Function FnGetAutoNum(ByVal strUnqID As String, ByVal strPurpose As String)
      Try

         Dim DSseqno As New DataSet
         Dim strSeqNo As String
         Dim DSseqno1 As New DataSet

         ' The reply must contain at least one table; the first row's Value is returned without
         ' reserving it, and an empty table returns nothing.
         DSseqno = objTDll.FnXMLToDS(objseq.GetNextValue(strUnqID, strPurpose, StrBrId))
         If DSseqno.Tables(0).Rows.Count > 0 Then
            strSeqNo = DSseqno.Tables(0).Rows(0).Item("Value")
            Return strSeqNo
         End If

      Catch
         Throw
      Finally
      End Try
   End Function
#End Region

   ''' <summary>
   ''' Parses strAddsXml and stamps audit columns into its "ITEMDET" table according to Oprtn, then
   ''' returns the dataset in attribute-format XML. CRTDBY and CRTDDT are added for every operation;
   ''' an empty value only creates the column.
   ''' </summary>
   Private Function FnAssignAddsToDS(ByVal Purp As String, ByVal KeyFldID As String, ByVal SubID As String, _
                                     ByVal strAddsXml As String, ByVal AccessdDt As String, ByVal AccessdBy As String,
                                     ByVal Oprtn As String) As String
      Try
         Dim DSAdds As New DataSet
         Dim strAddsDet As String
         Dim RetTable As DataTable
         Dim strApprRet(2) As String

         RetTable = New DataTable

         DSAdds = objTDll.FnXMLToDS(strAddsXml)
         'Assigning Audit fields

         If Oprtn = "NC" Or Oprtn = "GC" Then
            ' FnChkApprv "0" marks the row as approved by "Auto". Any other status leaves approval
            ' pending, with APPROVE "N" and SENDTOEDIT "Y".
            strApprRet = objuna.FnChkApprv(strUnqID, StrMnuId)
            If strApprRet(0) = "0" Then
               Call FnAssignToDS(DSAdds, "LSTAPPRVDBY", "Auto", "ITEMDET")
               Call FnAssignToDS(DSAdds, "LSTAPPRVDDT", AccessdDt, "ITEMDET")
               Call FnAssignToDS(DSAdds, "APPROVE", "Y", "ITEMDET")
               Call FnAssignToDS(DSAdds, "REJECT", "N", "ITEMDET")
               Call FnAssignToDS(DSAdds, "SENDTOEDIT", "N", "ITEMDET")
            Else
               Call FnAssignToDS(DSAdds, "LSTAPPRVDBY", "", "ITEMDET")
               Call FnAssignToDS(DSAdds, "LSTAPPRVDDT", "", "ITEMDET")
               Call FnAssignToDS(DSAdds, "APPROVE", "N", "ITEMDET")
               Call FnAssignToDS(DSAdds, "REJECT", "", "ITEMDET")
               Call FnAssignToDS(DSAdds, "SENDTOEDIT", "Y", "ITEMDET")
            End If
            Call FnAssignToDS(DSAdds, "PURPOSE", Purp, "ITEMDET")
            Call FnAssignToDS(DSAdds, "ID", KeyFldID, "ITEMDET")
            Call FnAssignToDS(DSAdds, "SUBID", SubID, "ITEMDET")
         ElseIf Oprtn = "MC" Then
            Call FnAssignToDS(DSAdds, "LSTMODBY", AccessdBy, "ITEMDET")
            Call FnAssignToDS(DSAdds, "LSTMODDT", AccessdDt, "ITEMDET")
         ElseIf Oprtn = "A" Then
            ' For "A" every outcome sets APPROVE "Y"; only the "0" case also records "Auto" and
            ' the date as last approver.
            strApprRet = objuna.FnChkApprv(strUnqID, StrMnuId)
            If strApprRet(0) = "0" Then
               Call FnAssignToDS(DSAdds, "LSTAPPRVDBY", "Auto", "ITEMDET")
               Call FnAssignToDS(DSAdds, "LSTAPPRVDDT", AccessdDt, "ITEMDET")
               Call FnAssignToDS(DSAdds, "APPROVE", "Y", "ITEMDET")
               Call FnAssignToDS(DSAdds, "REJECT", "N", "ITEMDET")
               Call FnAssignToDS(DSAdds, "SENDTOEDIT", "N", "ITEMDET")
            Else
               Call FnAssignToDS(DSAdds, "APPROVE", "Y", "ITEMDET")
               Call FnAssignToDS(DSAdds, "REJECT", "N", "ITEMDET")
               Call FnAssignToDS(DSAdds, "SENDTOEDIT", "N", "ITEMDET")
            End If

            Call FnAssignToDS(DSAdds, "PURPOSE", Purp, "ITEMDET")
            Call FnAssignToDS(DSAdds, "ID", KeyFldID, "ITEMDET")
            Call FnAssignToDS(DSAdds, "SUBID", SubID, "ITEMDET")
         End If

         Call FnAssignToDS(DSAdds, "CRTDBY", AccessdBy, "ITEMDET")
         Call FnAssignToDS(DSAdds, "CRTDDT", AccessdDt, "ITEMDET")

         strAddsDet = objTDll.FnXMLInAttrFrmt(DSAdds)

         Return strAddsDet

      Catch
         Throw
      End Try
   End Function

   ''' <summary>
   ''' Adds ItmName as a string column to the table named TblNumber; as a String, the default "0" is
   ''' looked up as a table name, not an index. On a new column every row gets ItmVal, and an empty
   ''' ItmVal leaves the cells DBNull.
   ''' </summary>
   Private Function FnAssignToDS(ByRef DSet As DataSet, ByVal ItmName As String, _
                                 ByVal ItmVal As String, Optional ByVal TblNumber As String = "0")
      Try
         Dim intCnt As Integer
         Dim intTotRows As Integer

         If Not DSet.Tables(TblNumber).Columns.Contains(ItmName) Then
            DSet.Tables(TblNumber).Columns.Add(ItmName, System.Type.GetType("System.String"))

            For intCnt = 0 To DSet.Tables(TblNumber).Rows.Count - 1
               If ItmVal <> "" Then
                  DSet.Tables(TblNumber).Rows(intCnt).Item(ItmName) = ItmVal.ToString
               End If
            Next
         Else
            If ItmVal <> "" Then
               DSet.Tables(TblNumber).Rows(inti).Item(ItmName) = ItmVal.ToString
            End If
         End If

      Catch
         Throw
      End Try
   End Function


   ''' <summary>
   ''' Adds the column to the first table and sets only row 0; an existing column name throws
   ''' DuplicateNameException, and an empty table throws on the row access.
   ''' </summary>
   Private Function FnAssignToDSAdd(ByRef DSet As DataSet, ByVal ItmName As String, ByVal ItmVal As String)
      Try
         DSet.Tables(0).Columns.Add(ItmName, System.Type.GetType("System.String"))
         DSet.Tables(0).Rows(0).Item(ItmName) = ItmVal.ToString

      Catch ex As Exception
         Throw
      End Try
   End Function

   ''' <summary>
   ''' Finds the column by an exact-name loop and adds it if absent. Unlike FnAssignToDS, it then
   ''' writes strItmVal to every row even when the column already existed; an empty value writes
   ''' nothing.
   ''' </summary>
   Private Function FnAssignToDSApp(ByRef DSet As DataSet, ByVal strItmName As String, ByVal strItmVal As String, Optional ByVal StrTblNum As String = "0")
      Try
         Dim intCnt As Integer
         Dim intTotRows As Integer
         Dim blnChk As Boolean = False

         For intCnt = 0 To DSet.Tables(StrTblNum).Columns.Count - 1
            If DSet.Tables(StrTblNum).Columns(intCnt).ColumnName = strItmName Then
               blnChk = True
               Exit For
            End If
         Next

         If blnChk = False Then
            DSet.Tables(StrTblNum).Columns.Add(strItmName, System.Type.GetType("System.String"))
         End If

         For intCnt = 0 To DSet.Tables(StrTblNum).Rows.Count - 1
            If strItmVal <> "" Then
               DSet.Tables(StrTblNum).Rows(intCnt).Item(strItmName) = strItmVal.ToString
            End If
         Next

      Catch
         Throw
      End Try
   End Function


End Class

End Namespace
