' Stand-in for the outside framework (WELNONOFRW): numbered sequences per purpose and location,
' kept in FRW_tSeq on the caller's connection.
Imports TTDataAccess.FRW.TTDataAccess

Namespace WELNONOFRW.FRW.TTSeqCreator
    Public Class DAComCon_SeqCreator

        Private ReadOnly objCon As New DAComCon

        ''' <summary>Creates the sequence when it does not exist yet; the first value given is intStart.</summary>
        Public Function InitializeSeqProperties(ByVal strUnqID As String, ByVal strPurpose As String, Optional ByVal intStart As Object = 1, Optional ByVal intIncr As Object = 1,
                                                Optional ByVal objMax As Object = Nothing, Optional ByVal strPrefix As Object = "", Optional ByVal strSuffix As Object = "",
                                                Optional ByVal obj8 As Object = Nothing, Optional ByVal obj9 As Object = Nothing, Optional ByVal strLoc As Object = "",
                                                Optional ByVal obj11 As Object = Nothing, Optional ByVal obj12 As Object = Nothing) As Integer
            Dim lngIncr As Long = FnNumber(intIncr, 1)
            Return objCon.FnExecNonQuery(strUnqID, "INSERT OR IGNORE INTO FRW_tSeq (Purpose, Location, CurVal, Incr, MaxVal, Prefix, Suffix) VALUES (@Purpose, @Location, @CurVal, @Incr, @MaxVal, @Prefix, @Suffix)",
                "@Purpose", strPurpose, "@Location", FnText(strLoc), "@CurVal", FnNumber(intStart, 1) - lngIncr, "@Incr", lngIncr,
                "@MaxVal", If(IsNumeric(objMax), CObj(CLng(objMax)), DBNull.Value), "@Prefix", FnText(strPrefix), "@Suffix", If(IsNumeric(strSuffix), "", FnText(strSuffix)))
        End Function

        ''' <summary>The next value, not yet taken: a table with Value.</summary>
        Public Function GetNextValue(ByVal strUnqID As String, ByVal strPurpose As String, Optional ByVal strLoc As String = "", Optional ByVal obj4 As Object = Nothing, Optional ByVal obj5 As Object = Nothing) As String
            Dim drSeq As DataRow = FnSequence(strUnqID, strPurpose, strLoc)
            Return FnReply(drSeq, CLng(drSeq("CurVal")) + CLng(drSeq("Incr")), "0")
        End Function

        ''' <summary>Takes the value; when it is taken already, the next free one is taken and Changed is "1".</summary>
        Public Function SetNextValue(ByVal strUnqID As String, ByVal strValue As Object, ByVal strPurpose As String, Optional ByVal obj4 As Object = Nothing, Optional ByVal strLoc As String = "") As String
            Dim drSeq As DataRow = FnSequence(strUnqID, strPurpose, strLoc)
            Dim lngCur As Long = CLng(drSeq("CurVal"))
            Dim lngValue As Long = FnNumber(Replace(Replace(Convert.ToString(strValue), CStr(drSeq("Prefix")), ""), CStr(drSeq("Suffix")), ""), 0)
            Dim strChanged As String = "0"
            If lngValue <= lngCur Then
                lngValue = lngCur + CLng(drSeq("Incr"))
                strChanged = "1"
            End If
            objCon.FnExecNonQuery(strUnqID, "UPDATE FRW_tSeq SET CurVal = @CurVal WHERE Purpose = @Purpose AND Location = @Location",
                "@CurVal", lngValue, "@Purpose", strPurpose, "@Location", FnText(strLoc))
            Return FnReply(drSeq, lngValue, strChanged)
        End Function

        ''' <summary>The last value taken, as a table with Value; "" when the sequence is not set up.</summary>
        Public Function GetCurrentValue(ByVal strUnqID As String, ByVal strPurpose As String, Optional ByVal strLoc As String = "") As String
            Dim dtSeq As DataTable = objCon.FnGetDataSet(strUnqID, "SELECT * FROM FRW_tSeq WHERE Purpose = @Purpose AND Location = @Location", "@Purpose", strPurpose, "@Location", FnText(strLoc)).Tables(0)
            If dtSeq.Rows.Count = 0 Then Return ""
            Return FnReply(dtSeq.Rows(0), CLng(dtSeq.Rows(0)("CurVal")), "0")
        End Function

        Private Function FnSequence(ByVal strUnqID As String, ByVal strPurpose As String, ByVal strLoc As String) As DataRow
            InitializeSeqProperties(strUnqID, strPurpose, strLoc:=strLoc)
            Return objCon.FnGetDataSet(strUnqID, "SELECT * FROM FRW_tSeq WHERE Purpose = @Purpose AND Location = @Location",
                "@Purpose", strPurpose, "@Location", FnText(strLoc)).Tables(0).Rows(0)
        End Function

        Private Shared Function FnReply(ByVal drSeq As DataRow, ByVal lngValue As Long, ByVal strChanged As String) As String
            If Not IsDBNull(drSeq("MaxVal")) AndAlso drSeq("MaxVal") <> "" AndAlso lngValue > CLng(drSeq("MaxVal")) Then
                Throw New InvalidOperationException("The sequence " & drSeq("Purpose") & " has reached its maximum value.")
            End If
            Dim xReply As New XElement("NewDataSet", New XElement("Table",
                New XElement("Value", drSeq("Prefix") & lngValue & drSeq("Suffix")), New XElement("Changed", strChanged), New XElement("ErrMsg", "")))
            Return xReply.ToString(SaveOptions.DisableFormatting)
        End Function

        Private Shared Function FnNumber(ByVal objValue As Object, ByVal lngDefault As Long) As Long
            Return If(IsNumeric(objValue), CLng(objValue), lngDefault)
        End Function

        Private Shared Function FnText(ByVal objValue As Object) As String
            Return If(objValue Is Nothing OrElse IsDBNull(objValue), "", CStr(objValue))
        End Function

    End Class
End Namespace
