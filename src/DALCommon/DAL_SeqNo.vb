Namespace DALCommon
    ''' <summary>
    ''' The numbers of new records: a screen proposes the next value of its sequence (GetNextValue), and
    ''' the record's DAL takes the number here once the record is stored under it.
    ''' </summary>
    Public Class DAL_SeqNo

        ''' <summary>
        ''' Takes strNo from the sequence of the purpose and location (SetNextValue) when it is the proposed
        ''' value or above, so that the next record is proposed the following number; a lower number leaves
        ''' the sequence as it is.
        ''' </summary>
        Public Shared Sub FnTakeNo(ByVal strUnqID As String, ByVal strPurpose As String, ByVal strLoc As String, ByVal strNo As String)
            Dim objSeq As New WELNONOFRW.FRW.TTSeqCreator.DAComCon_SeqCreator
            Dim strNext As String = WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage.GetTagValue(objSeq.GetNextValue(strUnqID, strPurpose, strLoc), "Value")
            If IsNumeric(strNo) AndAlso Val(strNo) >= Val(strNext) Then objSeq.SetNextValue(strUnqID, strNo, strPurpose, "", strLoc)
        End Sub

    End Class
End Namespace
