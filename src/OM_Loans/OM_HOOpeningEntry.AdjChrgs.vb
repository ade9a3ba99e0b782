' Prepares loan allocation data for the head-office opening entry: it adds a computed adjustment
' charge to allocation rows, and it builds the empty result table that later rows are written
' into. FnAppendAdjChrgs gets the charge amount and option type from ObjChrgCal.FnChrgRoutine and
' adds that amount to each allocation row that is not already covered. FnInitResultDS replaces the
' shared fields dsResult and dsHdrDet. Its column layout depends on the GL head names that
' objDalTxn returns for strUniqueID and stroprID, so those fields must be set before it is called.
Imports System
Imports System.Data
Imports System.Data.SqlClient
Imports System.DateTime
Imports System.Security
Imports System.Exception
Imports System.Object
Imports WELNONO.DAL_Intaccts
Imports WELNONO.DAL_Reports
Imports WELNONO.BL_Intaccts
Imports System.Math
Imports WELNONOFRW
Imports System.String
Imports System.Convert
Imports WELNONO.DAL_Loans
Imports WELNONO.OM_Reports


Imports System.DBNull

Namespace OM_Loans
Partial Public Class OM_HOOpeningEntry


#Region "Function for Recall Loan"
    ''' <summary>
    ''' Computes the adjustment charge for row intChrg of DsChrg, then adds it to the matching
    ''' allocation rows of DsAppr. The rows are changed in place, and the same DataSet is returned.
    ''' If any error occurs, the exception is passed on to the caller.
    ''' </summary>
    Private Function FnAppendAdjChrgs(ByVal StrUnqID As String, ByVal DsChrg As DataSet, ByVal intChrg As Integer, ByVal StrPrdID As String, ByVal DsAppr As DataSet) As DataSet
        Try

            Dim dsadjChrg, objCloanacntAlloctxn, dsInsRes As DataSet
            Dim Objclst, objCloanacnt As DataView
            Dim i As Integer
            Dim strsql As String
            dsadjChrg = New DataSet : objCloanacntAlloctxn = New DataSet : dsInsRes = New DataSet
            ' The period, amount and calculation-days values of the chosen charge row are passed
            ' through as they are. Only the first row of the result is read below, for ChrgAmt and
            ' OptnTypeID.
            dsadjChrg = ObjChrgCal.FnChrgRoutine(StrUnqID, StrPrdID, DsChrg.Tables(0).Rows(intChrg).Item("PrdChrgID"), DsChrg.Tables(0).Rows(intChrg).Item("Amt"), DsChrg.Tables(0).Rows(intChrg).Item("Yrs"), DsChrg.Tables(0).Rows(intChrg).Item("Mnths"), DsChrg.Tables(0).Rows(intChrg).Item("Days"), DsChrg.Tables(0).Rows(intChrg).Item("CalcDays"))
            ' This copies the reference, not the data, so every change below is made to the
            ' caller's DsAppr.
            objCloanacntAlloctxn = DsAppr
            For i = 0 To objCloanacntAlloctxn.Tables(0).Rows.Count - 1
                Objclst = New DataView(objCloanacntAlloctxn.Tables(0))
                ' The filter looks for a row of the same account, branch and product whose
                ' OverDueAmt already equals the charge and whose option type matches. For example,
                ' with a charge of 50 and two rows for one account, both with OverDueAmt 0, the
                ' first row finds no match and is raised to 50. The second row then matches the
                ' first and is skipped.
                strsql = "AcctID='" & objCloanacntAlloctxn.Tables(0).Rows(i).Item("AcctID") & "' and BrID='" & objCloanacntAlloctxn.Tables(0).Rows(i).Item("BrID") & "' And PrdID='" & objCloanacntAlloctxn.Tables(0).Rows(i).Item("PrdID") & "' AND OverDueAmt='" & CType(dsadjChrg.Tables(0).Rows(0).Item("ChrgAmt"), Double) & "' AND OptnTypeID='" & dsadjChrg.Tables(0).Rows(0).Item("OptnTypeID") & "'"
                ' The filter is set on the table's DefaultView, not on Objclst. It is reset on
                ' each pass and stays on the table after the method returns.
                Objclst.Table.DefaultView.RowFilter = strsql
                If Objclst.Table.DefaultView.Count = 0 Then
                    ' Rows are changed only when they have the same option type as the computed
                    ' charge.
                    If dsadjChrg.Tables(0).Rows(0).Item("OptnTypeID") = objCloanacntAlloctxn.Tables(0).Rows(i).Item("OptnTypeID") Then
                        ' The option amount is cleared, and the charge is added to the overdue,
                        ' pending, current-due and current-pending balances. This raises all four
                        ' balances by the same amount.
                        objCloanacntAlloctxn.Tables(0).Rows(i).Item("OptnAmt") = 0
                        objCloanacntAlloctxn.Tables(0).Rows(i).Item("OverDueAmt") = CType(objCloanacntAlloctxn.Tables(0).Rows(i).Item("OverDueAmt"), Double) + CType(dsadjChrg.Tables(0).Rows(0).Item("ChrgAmt"), Double)
                        objCloanacntAlloctxn.Tables(0).Rows(i).Item("PendAmt") = CType(objCloanacntAlloctxn.Tables(0).Rows(i).Item("PendAmt"), Double) + CType(dsadjChrg.Tables(0).Rows(0).Item("ChrgAmt"), Double)
                        objCloanacntAlloctxn.Tables(0).Rows(i).Item("CurrDueAmt") = CType(objCloanacntAlloctxn.Tables(0).Rows(i).Item("CurrDueAmt"), Double) + CType(dsadjChrg.Tables(0).Rows(0).Item("ChrgAmt"), Double)
                        objCloanacntAlloctxn.Tables(0).Rows(i).Item("CurrPendingAmt") = CType(objCloanacntAlloctxn.Tables(0).Rows(i).Item("CurrPendingAmt"), Double) + CType(dsadjChrg.Tables(0).Rows(0).Item("ChrgAmt"), Double)
                    End If
                End If

            Next
            Return objCloanacntAlloctxn
        Catch objExp As Exception
            ' A bare Throw passes the original exception on with its stack trace.
            Throw
        End Try
    End Function
#End Region

    ''' <summary>
    ''' Rebuilds the shared dsResult with a single ITEMDET table and refreshes dsHdrDet with the GL
    ''' heads for the current operation. The function returns no value; callers read the two fields
    ''' instead.
    ''' </summary>
    Private Function FnInitResultDS()
        Try
            Dim col As DataColumnCollection
            Dim i As Integer

            Dim resdet(2) As String

            ' Any earlier result set is discarded, so the table starts with no rows.
            dsResult = New DataSet
            dsResult.Tables.Add("ITEMDET")
            col = dsResult.Tables(0).Columns

            dsHdrDet = New DataSet
            ' Element 1 of the returned array holds the XML that FnXMLToDS turns into the GL head
            ' table.
            resdet = objDalTxn.Func_sSelOprsOptions(strUniqueID, stroprID)
            dsHdrDet = objTdll.FnXMLToDS(resdet(1), "")

            With col
                .Add("HeadName", Type.GetType("System.String"))
                .Add("BrID", Type.GetType("System.String"))
                .Add("PrdID", Type.GetType("System.String"))
                .Add("AcctID", Type.GetType("System.String"))
                .Add("TxnAmount", Type.GetType("System.String"))
                ' One string column is added for each GL head name, placed after the five fixed
                ' leading columns. Because the number of heads can vary, column positions after
                ' TxnAmount can vary too. A repeated head name, or one that equals a fixed column
                ' name added later, makes Add throw a DuplicateNameException.
                For i = 0 To dsHdrDet.Tables(0).Rows.Count - 1
                    .Add(dsHdrDet.Tables(0).Rows(i).Item("GLHeadName"), Type.GetType("System.String"))
                Next
                .Add("TxnBranch", Type.GetType("System.String"))
                .Add("CVNo", Type.GetType("System.String"))
                ' TokenNo, PKID and InsGrpSlNo are the only Int32 columns; every other column is
                ' typed as String.
                .Add("TokenNo", Type.GetType("System.Int32"))
                .Add("TxnProduct", Type.GetType("System.String"))
                .Add("TxnACNo", Type.GetType("System.String"))
                .Add("TxnJVNo", Type.GetType("System.String"))
                .Add("TxnChqNo", Type.GetType("System.String"))
                .Add("TxnChqDt", Type.GetType("System.String"))
                .Add("TxnDraweeBnk", Type.GetType("System.String"))
                .Add("TxnDraweeBrn", Type.GetType("System.String"))
                .Add("TxnInFavour", Type.GetType("System.String"))
                .Add("GLType", Type.GetType("System.String"))
                .Add("GLHead", Type.GetType("System.String"))
                .Add("ValueDt", Type.GetType("System.String"))
                .Add("AvailDt", Type.GetType("System.String"))
                .Add("Narration", Type.GetType("System.String"))
                .Add("Option", Type.GetType("System.String"))
                .Add("PKID", Type.GetType("System.Int32"))
                .Add("IDHID", Type.GetType("System.String"))
                .Add("AutoCr", Type.GetType("System.String"))
                .Add("GLHeadGrp", Type.GetType("System.String"))
                .Add("VchType", Type.GetType("System.String"))
                .Add("InsGrpSlNo", Type.GetType("System.Int32"))
                .Add("HdrUnqID", Type.GetType("System.String"))
                .Add("CyID", Type.GetType("System.String"))
                .Add("AOprtnID", Type.GetType("System.String"))
                .Add("DTXTAOprtnID", Type.GetType("System.String"))
                .Add("DLTXTTrnProduct", Type.GetType("System.String"))
                .Add("DLTXTTrnACNo", Type.GetType("System.String"))
                .Add("DLTXTTrnBranchName", Type.GetType("System.String"))
                .Add("BRSID", Type.GetType("System.String"))
                .Add("IsIDH", Type.GetType("System.String"))
                .Add("GrdRecStatus", Type.GetType("System.String"))
                .Add("TmpVch", Type.GetType("System.String"))
                .Add("TxnID", Type.GetType("System.String"))
                .Add("FASTxnID", Type.GetType("System.String"))
                .Add("Approve", Type.GetType("System.String"))
                .Add("Reject", Type.GetType("System.String"))
                .Add("ExpiryDt", Type.GetType("System.String"))
                .Add("DmdStarted", Type.GetType("System.String"))
                .Add("DmdStrtMnth", Type.GetType("System.String"))
                .Add("DmdStrtYr", Type.GetType("System.String"))
                .Add("LnAmt", Type.GetType("System.String"))
                .Add("OprID", Type.GetType("System.String"))
                .Add("BusnDt", Type.GetType("System.String"))
                .Add("Purpose", Type.GetType("System.String"))
                .Add("ChargeID", Type.GetType("System.String"))
                .Add("InsGrpID", Type.GetType("System.String"))
                .Add("RepayAmt", Type.GetType("System.String"))
                .Add("IsRepayDt", Type.GetType("System.String"))
                .Add("TskGrpPurp", Type.GetType("System.String"))
                .Add("AcctName", Type.GetType("System.String"))
            End With
        Catch objExp As Exception

            Throw
        End Try
    End Function

End Class
End Namespace
