' Folds an adjusted charge into a loan partial closure's approval rows, and builds the empty
' ITEMDET result table. FnAppendAdjChrgs runs one charge row through the charge calculator and
' adds the resulting amount to the due and pending columns of matching approval rows. It changes
' the DataSet it is given and returns that same object. FnInitResultDS leaves its work in the
' class fields dsResult and dsHdrDet. It loads the GL heads before adding any columns, because the
' column set depends on them.
Imports System.Data.SqlClient
Imports DAL_Reports
Imports OM_Reports
Imports WELNONOFRW.FRW
Imports WELNONO.DAL_Loans

Namespace OM_Loans
    Partial Public Class OM_PartialClosure

        ''' <summary>
        ''' Row intChrg of DsChrg's first table is the charge to apply. Its PrdChrgID, Amt, Yrs,
        ''' Mnths, Days and CalcDays go to the calculator. Only the first row of the calculator's
        ''' first table (ChrgAmt, OptnTypeID) is used. Any exception is rethrown unchanged.
        ''' </summary>
        Private Function FnAppendAdjChrgs(ByVal StrUnqID As String, ByVal DsChrg As DataSet, ByVal intChrg As Integer, ByVal StrPrdID As String, ByVal DsAppr As DataSet) As DataSet
            Try
                Dim DsTmpResult, DsTmpAppr, DsTmpChrg As DataSet
                Dim TmpAppRowView As DataView

                Dim i As Integer
                Dim strFilter As String

                DsTmpResult = New DataSet
                DsTmpAppr = New DataSet
                DsTmpChrg = New DataSet

                DsTmpChrg = ObjChrgCal.FnChrgRoutine(StrUnqID, StrPrdID, DsChrg.Tables(0).Rows(intChrg)("PrdChrgID"), DsChrg.Tables(0).Rows(intChrg)("Amt"), DsChrg.Tables(0).Rows(intChrg)("Yrs"), DsChrg.Tables(0).Rows(intChrg)("Mnths"), DsChrg.Tables(0).Rows(intChrg)("Days"), DsChrg.Tables(0).Rows(intChrg)("CalcDays"))

                ' This assigns the reference, not a copy, so every change below lands in the
                ' caller's DsAppr and is what the function returns.
                DsTmpAppr = DsAppr

                'Append Charges to Existing Files
                For i = 0 To DsTmpAppr.Tables(0).Rows.Count - 1
                    ' The new DataView only serves to reach the table. The filter is set on the
                    ' table's own DefaultView, so it sees amounts already raised in earlier
                    ' passes, and the last filter is still on DefaultView after the function
                    ' returns.
                    TmpAppRowView = New DataView(DsTmpAppr.Tables(0))
                    ' The filter matches any row of the same account, branch and product whose
                    ' OverDueAmt already equals the charge amount and whose OptnTypeID is the
                    ' charge's.
                    strFilter = "AcctID='" & DsTmpAppr.Tables(0).Rows(i)("AcctID") & "' and BrID='" & _
                    DsTmpAppr.Tables(0).Rows(i)("BrID") & "' And PrdID='" & DsTmpAppr.Tables(0).Rows(i)("PrdID") & _
                    "' AND OverDueAmt='" & CDbl(DsTmpChrg.Tables(0).Rows(0)("ChrgAmt")) & "' AND OptnTypeID='" & DsTmpChrg.Tables(0).Rows(0)("OptnTypeID") & "'"

                    TmpAppRowView.Table.DefaultView.RowFilter = strFilter
                    ' A row is left alone when such a match exists. Example: two rows for one
                    ' account, both with the charge's option type and OverDueAmt 0 and 10, and a
                    ' charge of 50. The first row becomes 50; on the next pass the filter finds
                    ' it, so the second row keeps 10.
                    If TmpAppRowView.Table.DefaultView.Count = 0 Then
                        ' Only rows whose option type equals the charge's are changed. OptnAmt is
                        ' zeroed and ChrgAmt is added to all four amounts, so OverDueAmt 10 with a
                        ' charge of 50 becomes 60.
                        If DsTmpChrg.Tables(0).Rows(0)("OptnTypeID") = DsTmpAppr.Tables(0).Rows(i)("OptnTypeID") Then
                            DsTmpAppr.Tables(0).Rows(i)("OptnAmt") = 0
                            DsTmpAppr.Tables(0).Rows(i)("OverDueAmt") = CDbl(DsTmpAppr.Tables(0).Rows(i)("OverDueAmt")) + CDbl(DsTmpChrg.Tables(0).Rows(0)("ChrgAmt"))
                            DsTmpAppr.Tables(0).Rows(i)("PendAmt") = CDbl(DsTmpAppr.Tables(0).Rows(i)("PendAmt")) + CDbl(DsTmpChrg.Tables(0).Rows(0)("ChrgAmt"))
                            DsTmpAppr.Tables(0).Rows(i)("CurrDueAmt") = CDbl(DsTmpAppr.Tables(0).Rows(i)("CurrDueAmt")) + CDbl(DsTmpChrg.Tables(0).Rows(0)("ChrgAmt"))
                            DsTmpAppr.Tables(0).Rows(i)("CurrPendingAmt") = CDbl(DsTmpAppr.Tables(0).Rows(i)("CurrPendingAmt")) + CDbl(DsTmpChrg.Tables(0).Rows(0)("ChrgAmt"))

                        End If
                    End If
                Next
                FnAppendAdjChrgs = DsTmpAppr

            Catch ex As Exception
                Throw
            End Try
        End Function

        ''' <summary>
        ''' It is declared without a return type and never assigns a result, so callers get Nothing
        ''' back. The outputs are the fields dsResult and dsHdrDet.
        ''' </summary>
        Private Function FnInitResultDS()
            Try
                Dim clmCol As DataColumnCollection
                Dim strOprType(2) As String
                Dim i As Integer
                dsResult = New DataSet
                'Building Header;
                dsResult.Tables.Add("ITEMDET")
                clmCol = dsResult.Tables(0).Columns

                dsHdrDet = New DataSet
                ' Element 1 of the returned array is XML, which FnXMLToDS turns into dsHdrDet.
                ' Each of its rows supplies one GLHeadName column.
                strOprType = objDalTxn.Func_sSelOprsOptions(strUniqueID, stroprID)
                dsHdrDet = objTdll.FnXMLToDS(strOprType(1), "")

                With clmCol
                    .Add("HeadName", Type.GetType("System.String"))
                    .Add("BrID", Type.GetType("System.String"))
                    .Add("PrdID", Type.GetType("System.String"))
                    .Add("AcctID", Type.GetType("System.String"))
                    .Add("TxnAmount", Type.GetType("System.String"))

                    ' The GL head columns sit between TxnAmount and TxnBranch, so every later
                    ' column's position shifts by the number of heads. With no head rows, nothing
                    ' is added here. A head name that repeats, or that equals a fixed column name,
                    ' makes Add throw a DuplicateNameException.
                    For i = 0 To dsHdrDet.Tables(0).Rows.Count - 1
                        .Add(dsHdrDet.Tables(0).Rows(i).Item("GLHeadName"), Type.GetType("System.String"))
                    Next

                    .Add("TxnBranch", Type.GetType("System.String"))
                    .Add("CVNo", Type.GetType("System.String"))
                    ' TokenNo, PKID and InsGrpSlNo are the only Int32 columns; every other column
                    ' holds strings.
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

                    'CollAcc Dp ChqIss
                    .Add("RepayAmt", Type.GetType("System.String"))
                    .Add("IsRepayDt", Type.GetType("System.String"))
                    'Check List
                    .Add("TskGrpPurp", Type.GetType("System.String"))
                    'ChqBook IsLogSchm DpDmdChg
                    .Add("AcctName", Type.GetType("System.String"))

                End With
            Catch
                ' A failure in the options lookup, the XML conversion or any column Add reaches
                ' the caller. By then dsResult has already been replaced and may be only partly
                ' built.
                Throw
            End Try
        End Function
    End Class
End Namespace
