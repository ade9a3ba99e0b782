' Loads, recomputes and saves the working data of a loan opening-entry screen, with the screen's
' state held as XML in the class-level data set dsLon. FnFetchFrmDB parses the incoming XML into
' dsLon. For a new entry it validates the operation and fills in the product and branch fields;
' for view, edit and related modes it delegates to FnSelect. In both of those branches it
' serializes dsLon back into the second slot of the returned array. FnFetchAppropDetEdit builds
' overdue and pending amount rows for one account, reduces them by the entered transaction amounts
' and stores the result as XML in the TBLCONTROL row. FnSetToDB routes saves by operation code.
' Both public entry points call FnAsgnXMLToStrVar before they switch on strOperation.
Imports System.Xml
Imports System.Data.SqlClient
Imports System.Resources
Imports System.Globalization.CultureInfo
Imports TTDataAccess.FRW.TTDataAccess
Imports WELNONO.WELNONOGEN
Imports WELNONO.OM_Reports
Imports WELNONOFRW.FRW.TTDeveloper
Imports WELNONOFRW.FRW.TTSecurity
Imports WELNONOFRW.FRW.TTXMLMessage
Imports WELNONO.DAL_Loans
Imports WELNONO.DAL_Reports
Imports WELNONOFRW.FRW.CBS_Config
Imports WELNONO.DALAppropriation

Namespace OM_Loans
Partial Public Class OM_HOOpeningEntry
#Region "Variable Declaration"

    'BL
    'DAL


#End Region

#Region "XML Fetch to DB"
    ''' <summary>
    ''' Returns "-1" after storing appropriation XML in TBLCONTROL. If the result table has one
    ''' column, it instead clears both TBLCONTROL fields and returns that table's first value. Only
    ''' the first row of DView's default view supplies the account, product and branch keys for the
    ''' lookup, while every row supplies amounts. When the fetched data set has no tables or no
    ''' rows, no Return is reached and the function returns Nothing.
    ''' </summary>
    Private Function FnFetchAppropDetEdit(ByVal DView As DataView) As String
        Try
            Dim ds As New DataSet
            Dim tempds As DataSet
            Dim j As Integer
            Dim PdwXml As String = ""
            Dim Msgresult() As String = New String(2) {}

            ' A non-empty ActualApp means appropriation XML was already stored by an earlier call,
            ' which sends control to the append path below instead of the first-time path.
            strPendingApp = dsLon.Tables("TBLCONTROL").Rows(0).Item("PendingApp")
            strActualApp = dsLon.Tables("TBLCONTROL").Rows(0).Item("ActualApp")

            stroprID = dsLon.Tables("LON_tInstLdgrHdr").Rows(0).Item("OprID")

            ' The operation ID from the header selects the operation type and product. Element 1
            ' of the reply is XML, and only its first row is read.
            Msgresult = objDalTxn.FnSelOprtnType(strUniqueID, stroprID)
            dsOprtn = objTdll.FnXMLToDS(Msgresult(1), "")
            OprtnType = dsOprtn.Tables(0).Rows(0).Item("OprtnType")
            strPrdID = dsOprtn.Tables(0).Rows(0).Item("PrdID")

            Dim dblamt As Double
            Dim i As Integer

            If strActualApp <> "" Then
                tempds = objTdll.FnXMLToDS(strActualApp, "")
                Dim Dvview As DataView
                Dvview = New DataView(tempds.Tables(0))
                ' The filter is set on the default view of the underlying table, and the count
                ' below is read from that same view. A count of zero means this account, product
                ' and branch are not yet in the stored XML, so rows are fetched and appended.
                ' Otherwise the stored XML is left as it is.
                Dvview.Table.DefaultView.RowFilter = "AcctID='" & DView.Table.DefaultView(0)("AcctID") & "' and PrdID='" & DView.Table.DefaultView(0)("PrdID") & "' and BrID='" & DView.Table.DefaultView(0)("BrID") & "'"
                If Dvview.Table.DefaultView.Count = 0 Then
                    ' Modes V and H use the view query, keyed by product, business date and
                    ' installment group rather than by account.
                    If strOperation = "V" Or strOperation = "H" Then
                        ds = objTdll.FnXMLToDS(ObjApprptn.Fn_SAM_sGetODAmt_View(strUniqueID, DView.Table.DefaultView(0)("PrdID"), strBusnDt, intInsGrp), "")
                    Else
                        ' Collection operations pass RepayAmt and a trailing empty argument.
                        ' Screens LS12 and LS25 pass the header's ValueDt as the second date, and
                        ' other screens pass the business date twice.
                        If OprtnType = "Collection" Then
                            If strScrID = "LS12" Or strScrID = "LS25" Then
                                ds = objTdll.FnXMLToDS(ObjApprptn.FnGetODAmt(strUniqueID, DView.Table.DefaultView(0)("AcctID"), DView.Table.DefaultView(0)("PrdID"), DView.Table.DefaultView(0)("BrID"), DView.Table.DefaultView(0)("RepayAmt"), dsLon.Tables("LON_tInstLdgrHdr").Rows(0).Item("OprID"), strBusnDt, dsLon.Tables("LON_tInstLdgrHdr").Rows(0).Item("ValueDt"), OprtnType, ""), "")
                            Else
                                ds = objTdll.FnXMLToDS(ObjApprptn.FnGetODAmt(strUniqueID, DView.Table.DefaultView(0)("AcctID"), DView.Table.DefaultView(0)("PrdID"), DView.Table.DefaultView(0)("BrID"), DView.Table.DefaultView(0)("RepayAmt"), dsLon.Tables("LON_tInstLdgrHdr").Rows(0).Item("OprID"), strBusnDt, strBusnDt, OprtnType, ""), "")
                            End If

                        Else
                            If strScrID = "LS12" Or strScrID = "LS25" Then
                                ds = objTdll.FnXMLToDS(ObjApprptn.FnGetODAmt(strUniqueID, DView.Table.DefaultView(0)("AcctID"), DView.Table.DefaultView(0)("PrdID"), DView.Table.DefaultView(0)("BrID"), dsLon.Tables("LON_tInstLdgrHdr").Rows(0).Item("OprID"), strBusnDt, dsLon.Tables("LON_tInstLdgrHdr").Rows(0).Item("ValueDt"), OprtnType), "")
                            Else
                                ds = objTdll.FnXMLToDS(ObjApprptn.FnGetODAmt(strUniqueID, DView.Table.DefaultView(0)("AcctID"), DView.Table.DefaultView(0)("PrdID"), DView.Table.DefaultView(0)("BrID"), dsLon.Tables("LON_tInstLdgrHdr").Rows(0).Item("OprID"), strBusnDt, strBusnDt, OprtnType), "")
                            End If

                        End If

                    End If


                    ' Rows with a negative overdue amount have every due and pending amount
                    ' zeroed, so no negative balance enters the reduction below.
                    For j = 0 To ds.Tables("ApprRec").Rows.Count - 1
                        If ds.Tables(0).Rows(j).Item("OverDueAmt") < 0 Then
                            ds.Tables("ApprRec").Rows(j).Item("OverDueAmt") = 0
                            ds.Tables("ApprRec").Rows(j).Item("PendAmt") = 0
                            ds.Tables("ApprRec").Rows(j).Item("PrevDueAmt") = 0
                            ds.Tables("ApprRec").Rows(j).Item("PrevPendingAmt") = 0
                            ds.Tables("ApprRec").Rows(j).Item("CurrDueAmt") = 0
                            ds.Tables("ApprRec").Rows(j).Item("CurrPendingAmt") = 0
                        End If
                    Next
                    ' Fn_SAM_sFrameChrgs runs on the fetched rows before any amounts are applied,
                    ' so whatever it leaves in ApprRec is what gets matched.
                    Fn_SAM_sFrameChrgs(strUniqueID, DView, ds)
                    For j = 0 To ds.Tables("ApprRec").Rows.Count - 1
                        For i = 0 To DView.Table.DefaultView.Count - 1
                            ' A DView row reduces an ApprRec row only when all four keys match.
                            ' Several matching DView rows reduce the same ApprRec row one after
                            ' another.
                            If ds.Tables("ApprRec").Rows(j).Item("BrID") = DView.Table.DefaultView(i)("BrID") And ds.Tables("ApprRec").Rows(j).Item("PrdID") = DView.Table.DefaultView(i)("PrdID") And ds.Tables("ApprRec").Rows(j).Item("AcctID") = DView.Table.DefaultView(i)("AcctID") And ds.Tables("ApprRec").Rows(j).Item("OptnTypeID") = DView.Table.DefaultView(i)("OptnTypeID") Then
                                dblamt = Math.Round(DView.Table.DefaultView(i)("TxnAmt"), 2)
                                ds.Tables("ApprRec").Rows(j).Item("OptnAmt") = Math.Round(DView.Table.DefaultView(i)("TxnAmt"), 2)
                                ' Each matched amount is rounded to 2 places and taken from
                                ' PrevPendingAmt first, then from CurrPendingAmt. With
                                ' PrevPendingAmt 100, CurrPendingAmt 50 and TxnAmt 30, the result
                                ' is 70 and 50, so PendAmt is 120. An amount above PrevPendingAmt
                                ' sets it to 0 and the remainder is compared with CurrPendingAmt.
                                If dblamt <= ds.Tables("ApprRec").Rows(j).Item("PrevPendingAmt") Then
                                    ds.Tables("ApprRec").Rows(j).Item("PrevPendingAmt") = Math.Round(ds.Tables("ApprRec").Rows(j).Item("PrevPendingAmt"), 2) - dblamt
                                    dblamt = 0
                                Else
                                    dblamt = dblamt - Math.Round(ds.Tables("ApprRec").Rows(j).Item("PrevPendingAmt"), 2)
                                    ds.Tables("ApprRec").Rows(j).Item("PrevPendingAmt") = 0
                                End If
                                If dblamt <= ds.Tables("ApprRec").Rows(j).Item("CurrPendingAmt") Then
                                    ds.Tables("ApprRec").Rows(j).Item("CurrPendingAmt") = Math.Round(ds.Tables("ApprRec").Rows(j).Item("CurrPendingAmt"), 2) - dblamt
                                    dblamt = 0
                                Else
                                    ' An amount larger than both buckets empties both and the
                                    ' excess is not carried further. For example, PrevPendingAmt
                                    ' 100, CurrPendingAmt 50 and TxnAmt 200 give 0 and 0, while
                                    ' OptnAmt still holds 200.
                                    ds.Tables("ApprRec").Rows(j).Item("CurrPendingAmt") = 0
                                End If
                            End If
                        Next
                        ' PendAmt is recomputed for every ApprRec row, matched or not, as the
                        ' rounded sum of the two remaining buckets.
                        ds.Tables("ApprRec").Rows(j).Item("PendAmt") = Math.Round(ds.Tables("ApprRec").Rows(j).Item("CurrPendingAmt"), 2) + Math.Round(ds.Tables("ApprRec").Rows(j).Item("PrevPendingAmt"), 2)
                    Next
                    If strActualApp = "" Then
                        strActualApp = strActualApp + objTdll.FnXMLInAttrFrmt(ds)
                    Else
                        'Change start for appr
                        PdwXml = objTdll.FnXMLInAttrFrmt(ds)
                        ' The new XML loses its opening root tag and takes the place of the stored
                        ' XML's closing root tag. If both strings are wrapped in a single Apprptn
                        ' root, the new records end up inside the stored root and the new closing
                        ' tag ends it.
                        PdwXml = PdwXml.Replace("<Apprptn>", "")
                        strActualApp = strActualApp.Replace("</Apprptn>", PdwXml)
                        dsLon.Tables("TBLCONTROL").Rows(0).Item("PendingApp") = strPendingApp
                        dsLon.Tables("TBLCONTROL").Rows(0).Item("ActualApp") = strActualApp
                        'Change End

                    End If
                    Return "-1"
                Else
                    Return "-1"
                End If
            Else
                ' The first-time path uses the same query choices, except that Collection on LS12
                ' or LS25 calls FnGetODAmt_Colln with RepayAmt as the last argument.
                If strOperation = "V" Or strOperation = "H" Then
                    ds = objTdll.FnXMLToDS(ObjApprptn.Fn_SAM_sGetODAmt_View(strUniqueID, DView.Table.DefaultView(0)("PrdID"), strBusnDt, intInsGrp), "")
                Else
                    If OprtnType = "Collection" Then
                        If strScrID = "LS12" Or strScrID = "LS25" Then
                            ds = objTdll.FnXMLToDS(ObjApprptn.FnGetODAmt_Colln(strUniqueID, DView.Table.DefaultView(0)("AcctID"), DView.Table.DefaultView(0)("PrdID"), DView.Table.DefaultView(0)("BrID"), dsLon.Tables("LON_tInstLdgrHdr").Rows(0).Item("OprID"), strBusnDt, dsLon.Tables("LON_tInstLdgrHdr").Rows(0).Item("ValueDt"), OprtnType, DView.Table.DefaultView(0)("RepayAmt")), "")
                        Else
                            ds = objTdll.FnXMLToDS(ObjApprptn.FnGetODAmt(strUniqueID, DView.Table.DefaultView(0)("AcctID"), DView.Table.DefaultView(0)("PrdID"), DView.Table.DefaultView(0)("BrID"), DView.Table.DefaultView(0)("RepayAmt"), dsLon.Tables("LON_tInstLdgrHdr").Rows(0).Item("OprID"), strBusnDt, strBusnDt, OprtnType, ""), "")

                        End If

                    Else
                        If strScrID = "LS12" Or strScrID = "LS25" Then
                            ds = objTdll.FnXMLToDS(ObjApprptn.FnGetODAmt(strUniqueID, DView.Table.DefaultView(0)("AcctID"), DView.Table.DefaultView(0)("PrdID"), DView.Table.DefaultView(0)("BrID"), dsLon.Tables("LON_tInstLdgrHdr").Rows(0).Item("OprID"), strBusnDt, dsLon.Tables("LON_tInstLdgrHdr").Rows(0).Item("ValueDt"), OprtnType), "")
                        Else
                            ds = objTdll.FnXMLToDS(ObjApprptn.FnGetODAmt(strUniqueID, DView.Table.DefaultView(0)("AcctID"), DView.Table.DefaultView(0)("PrdID"), DView.Table.DefaultView(0)("BrID"), dsLon.Tables("LON_tInstLdgrHdr").Rows(0).Item("OprID"), strBusnDt, strBusnDt, OprtnType), "")
                        End If

                    End If

                End If
            End If
            ' The same zeroing and reduction as on the append path are applied once to the freshly
            ' fetched rows.
            For j = 0 To ds.Tables("ApprRec").Rows.Count - 1
                If ds.Tables(0).Rows(j).Item("OverDueAmt") < 0 Then
                    ds.Tables("ApprRec").Rows(j).Item("OverDueAmt") = 0
                    ds.Tables("ApprRec").Rows(j).Item("PendAmt") = 0
                    ds.Tables("ApprRec").Rows(j).Item("PrevDueAmt") = 0
                    ds.Tables("ApprRec").Rows(j).Item("PrevPendingAmt") = 0
                    ds.Tables("ApprRec").Rows(j).Item("CurrDueAmt") = 0
                    ds.Tables("ApprRec").Rows(j).Item("CurrPendingAmt") = 0
                End If
            Next
            Fn_SAM_sFrameChrgs(strUniqueID, DView, ds)
            For j = 0 To ds.Tables("ApprRec").Rows.Count - 1
                For i = 0 To DView.Table.DefaultView.Count - 1
                    If ds.Tables("ApprRec").Rows(j).Item("BrID") = DView.Table.DefaultView(i)("BrID") And ds.Tables("ApprRec").Rows(j).Item("PrdID") = DView.Table.DefaultView(i)("PrdID") And ds.Tables("ApprRec").Rows(j).Item("AcctID") = DView.Table.DefaultView(i)("AcctID") And ds.Tables("ApprRec").Rows(j).Item("OptnTypeID") = DView.Table.DefaultView(i)("OptnTypeID") Then
                        dblamt = Math.Round(DView.Table.DefaultView(i)("TxnAmt"), 2)
                        ds.Tables("ApprRec").Rows(j).Item("OptnAmt") = Math.Round(DView.Table.DefaultView(i)("TxnAmt"), 2)
                        If dblamt <= ds.Tables("ApprRec").Rows(j).Item("PrevPendingAmt") Then
                            ds.Tables("ApprRec").Rows(j).Item("PrevPendingAmt") = Math.Round(ds.Tables("ApprRec").Rows(j).Item("PrevPendingAmt"), 2) - dblamt
                            dblamt = 0
                        Else
                            dblamt = dblamt - Math.Round(ds.Tables("ApprRec").Rows(j).Item("PrevPendingAmt"), 2)
                            ds.Tables("ApprRec").Rows(j).Item("PrevPendingAmt") = 0
                        End If
                        If dblamt <= ds.Tables("ApprRec").Rows(j).Item("CurrPendingAmt") Then
                            ds.Tables("ApprRec").Rows(j).Item("CurrPendingAmt") = Math.Round(ds.Tables("ApprRec").Rows(j).Item("CurrPendingAmt"), 2) - dblamt
                            dblamt = 0
                        Else
                            ds.Tables("ApprRec").Rows(j).Item("CurrPendingAmt") = 0
                        End If
                    End If
                Next
                ds.Tables("ApprRec").Rows(j).Item("PendAmt") = Math.Round(ds.Tables("ApprRec").Rows(j).Item("CurrPendingAmt"), 2) + Math.Round(ds.Tables("ApprRec").Rows(j).Item("PrevPendingAmt"), 2)
            Next

            ' A first table with more than one column is treated as appropriation data and
            ' replaces strActualApp outright. A single-column table is passed back to the caller
            ' as its first value.
            If ds.Tables.Count <> 0 Then
                If ds.Tables(0).Rows.Count <> 0 Then
                    If ds.Tables(0).Columns.Count <> 1 Then
                        strActualApp = objTdll.FnXMLInAttrFrmt(ds)
                        dsLon.Tables("TBLCONTROL").Rows(0).Item("PendingApp") = strPendingApp
                        dsLon.Tables("TBLCONTROL").Rows(0).Item("ActualApp") = strActualApp
                        Return "-1"
                    Else
                        dsLon.Tables("TBLCONTROL").Rows(0).Item("PendingApp") = ""
                        dsLon.Tables("TBLCONTROL").Rows(0).Item("ActualApp") = ""
                        Return ds.Tables(0).Rows(0).Item(0)
                    End If
                End If
            End If
        Catch ex As Exception
            Throw
        End Try


    End Function
    ''' <summary>
    ''' Returns a three-slot array in which slot 0 is the status ("-1" on success, "0" when the
    ''' operation check fails) and slot 1 is dsLon serialized together with any messages.
    ''' </summary>
    Public Function FnFetchFrmDB(ByVal strXml As String, Optional ByVal AllowOverride As Boolean = False) As String()

        Try
            Dim strRetMsg() As String = New String(2) {}
            Dim strValMsg As String

            ' dsLon is rebuilt on every call, so nothing from an earlier request survives.
            ' FuncGetXMLString fills it from strXml and collects any errors in StrErrMsg.
            dsLon = New DataSet
            objXMLMsg.FuncGetXMLString(strXml, ColnEntVar, dsLon, StrErrMsg, XMLSchema)
            FnAsgnXMLToStrVar(strXml, ColnEntVar, dsLon)
            ' When strIDHFetch is "Y", a new-entry request is handled as modify and goes through
            ' FnSelect.
            If strIDHFetch = "Y" And strOperation = "N" Then
                strOperation = "M"
            End If
            Select Case strOperation

                Case "N"
                    ''' Function Used to Fech the data based on unique id 
                    strConn = objBConfg.GetCnStr
                    ' The connection is keyed by strUniqueID and is closed at the end of this
                    ' case, after the status has been set.
                    objTxn.FuncCreateConnection(strUniqueID, strConn)
                    If strScrID = "LS42" Or strScrID = "LS90" Then

                        ' Screens LS42 and LS90 get a pipe-separated task list that includes the
                        ' demand-start tasks. Other screens get only TskEditKeyFlds.
                        objBnkSysGen.FnChngEntColValues(ColnEntVar, "evTaskName", "TskDmdStrt|TskDmdStrtMnth|TskEditKeyFlds")
                    Else

                        objBnkSysGen.FnChngEntColValues(ColnEntVar, "evTaskName", "TskEditKeyFlds")
                    End If
                    ' A status of "-1" in strResult(0) means the operation is allowed for this
                    ' menu, branch and operation ID.
                    strResult = ObjDalBusnValdn.Fn_SAM_sCHKOperation(strUniqueID, strMnuId, strOprBrID, stroprID)
                    If strResult(0) = "-1" Then

                        ' dsDum is replaced only when this lookup succeeds. Otherwise the checks
                        ' below read whatever dsDum already held.
                        strResult = objDalTxn.Fn_SAM_sSelOprtnPrdID(strUniqueID, dsLon.Tables("LON_tInstLdgrHdr").Rows(0).Item("OprID"), strMnuId)
                        If strResult(0) = "-1" Then
                            dsDum = objTdll.FnXMLToDS(strResult(1), "")
                        End If
                        objBnkSysGen.FnChngEntColValues(ColnEntVar, "EVRECSTATUS", "")
                        If dsDum.Tables.Count <> 0 Then
                            If dsDum.Tables(0).Rows.Count <> 0 Then
                                ' The header receives the product and appropriation flag from the
                                ' lookup. The branch, CyID and installment group come from class
                                ' fields. AcctStsID is set to strOperation, which is "N" at this
                                ' point.
                                dsLon.Tables("LON_tInstLdgrHdr").Rows(0).Item("PrdID") = dsDum.Tables(0).Rows(0).Item("PrdID")
                                dsLon.Tables("TBLCONTROL").Rows(0).Item("AppropReq") = dsDum.Tables(0).Rows(0).Item("ShowApprop")
                                dsLon.Tables("LON_tInstLdgrHdr").Rows(0).Item("BrID") = strOprBrID
                                dsLon.Tables("LON_tInstLdgrHdr").Rows(0).Item("CyID") = strCyID
                                dsLon.Tables("TBLCONTROL").Rows(0).Item("AcctStsID") = strOperation
                                dsLon.Tables("LON_tInstLdgrHdr").Rows(0).Item("InsGrpID") = intInsGrp
                            End If
                        Else
                            dsLon.Tables("LON_tInstLdgrHdr").Rows(0).Item("PrdID") = ""
                            dsLon.Tables("TBLCONTROL").Rows(0).Item("AppropReq") = ""
                        End If

                        FnTaskGroup(dsLon, "TXTAcctID", ChrW(0), ChrW(0), ChrW(0), ChrW(0), ChrW(0), "TXTAcctID", False)

                        ' On screen LS85 a zero from CheckHdrAuthQueue sets the status to 15, but
                        ' the next assignment sets it to "-1" in either case. As a result, only
                        ' the DynTlBrChange flag from the non-zero branch has a lasting effect.
                        If strScrID = "LS85" Then
                            If CheckHdrAuthQueue("LON_tInstLdgrHdr", strUniqueID, dsLon.Tables("LON_tInstLdgrHdr").Rows(0)("InsHdrLdgrNo"), "Opening Entry", dsLon.Tables("LON_tInstLdgrHdr").Rows(0)("OprID")) = 0 Then
                                strRetMsg(0) = 15
                            Else
                                dsLon.Tables("TBLCONTROLDEF").Rows(0).Item("DynTlBrChange") = "P|Y"

                            End If
                        End If
                        strRetMsg(0) = "-1"
                    Else
                        strRetMsg(0) = "0"
                        ' The V031 message is built in strLang with the OprID caption and appended
                        ' to StrErrMsg, which reaches the caller through slot 1.
                        strValMsg = objXMLMsg.FnGetMsg("V031", strLang, "OprID", StrtblNm, _ScrXmlCaption)
                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "V031", "VALIDATION", strValMsg, "")

                    End If

                    objTxn.FuncCloseConnection(strUniqueID)
                    strRetMsg(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsLon, StrErrMsg)

                ' Both branches behave the same way: any status from FnSelect other than "0"
                ' becomes "-1" and sets DynTlBrChange to "P|Y". Operation codes not listed in
                ' either case leave every slot of the returned array as Nothing.
                Case "V", "U", "M", "H", "G"
                    If strIDHFetch = "Y" Then
                        strRetMsg = FnSelect(strXml)
                        If strRetMsg(0) <> "0" Then
                            dsLon.Tables("TBLCONTROLDEF").Rows(0).Item("DynTlBrChange") = "P|Y"

                            strRetMsg(0) = "-1"
                        End If

                        strRetMsg(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsLon, StrErrMsg)
                    Else

                        strRetMsg = FnSelect(strXml)
                        If strRetMsg(0) <> "0" Then
                            dsLon.Tables("TBLCONTROLDEF").Rows(0).Item("DynTlBrChange") = "P|Y"

                            strRetMsg(0) = "-1"
                        End If

                        strRetMsg(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsLon, StrErrMsg)
                    End If
            End Select
            Return strRetMsg
        Catch
            Throw
        End Try
    End Function
#End Region

#Region "XML Saving to the Database"

    ''' <summary>
    ''' dsLon is not rebuilt here, so this works on the data set left by the earlier fetch,
    ''' refreshed only by FnAsgnXMLToStrVar. Codes NC, MC, GC, A and R go to FnConfirm, NF and GF go
    ''' to the draft handler, and P goes to printing. Any other code returns an array of Nothing.
    ''' </summary>
    Public Function FnSetToDB(ByVal strXml As String, ByVal AllowOverride As Boolean) As String()
        '' Selects the perticular mode like add,edit,delete,enquiry
        Try
            Dim strRetMsg() As String = New String(2) {}
            FnAsgnXMLToStrVar(strXml, ColnEntVar, dsLon)
            Select Case strOperation
                Case "NC", "MC", "GC", "A", "R"
                    strRetMsg = FnConfirm(strXml, AllowOverride)
                Case "NF", "GF"
                    ' Before the draft is written, the current dsLon is captured as XML in
                    ' strScrChangXML.
                    strScrChangXML = objTdll.FnDSToXML(dsLon)
                    strRetMsg = FnSetDraft(strXml)
                Case "R"
                    strRetMsg = FnReject(strXml, AllowOverride)
                Case "P"
                    strRetMsg = Fnprint(strXml, AllowOverride)
            End Select
            Return strRetMsg
        Catch
            Throw
        End Try
    End Function

#End Region

End Class
End Namespace
