Namespace INTACCTS.DAL
    ''' <summary>
    ''' Storage of a staff welfare register: one row per record, keyed by Slno, in the register's
    ''' own table, with Approve "N" (waiting for approval), "Y" (approved) or "R" (rejected).
    ''' Each register's DAL answers its screen with the codes that screen reads (FnRet).
    ''' </summary>
    Public MustInherit Class DAL_WelfareRecord
        Inherits DAL_AcctStatusRegister
        Private ReadOnly strSeqPurpose As String

        Protected Sub New(ByVal strTableName As String, ByVal strPurpose As String)
            MyBase.New(strTableName, "Slno")
            strSeqPurpose = strPurpose
        End Sub

        ''' <summary>Result array: strOkCode when done, the other of "-1"/"0" when not.</summary>
        Protected Shared Function FnRet(ByVal blnDone As Boolean, ByVal strOkCode As String) As String()
            Return New String() {If(blnDone, strOkCode, If(strOkCode = "-1", "0", "-1")), ""}
        End Function

        ''' <summary>Approve of the record, "" when there is none.</summary>
        Protected Function FnRecStatus(ByVal strUnqID As String, ByVal strSlNo As String) As String
            Return "" & objCon.FnExecScalar(strUnqID, "SELECT Approve FROM " & strTable & " WHERE Slno=@Slno", "@Slno", strSlNo)
        End Function

        ''' <summary>"-1" when the record may be viewed (it is approved), else "0".</summary>
        Protected Function FnCanView(ByVal strUnqID As String, ByVal strSlNo As String) As String
            Return If(FnRecStatus(strUnqID, strSlNo) = "Y", "-1", "0")
        End Function

        ''' <summary>"-1" when the record may be modified (it exists and waits for no approval), else "0".</summary>
        Protected Function FnCanModify(ByVal strUnqID As String, ByVal strSlNo As String) As String
            Dim strStatus As String = FnRecStatus(strUnqID, strSlNo)
            Return If(strStatus <> "" AndAlso strStatus <> "N", "-1", "0")
        End Function

        ''' <summary>
        ''' Saves a new record (the screen's first table, TBLCONTROL) waiting for approval and takes its
        ''' number from the register's sequence once it is stored. False when the number is already used.
        ''' </summary>
        Protected Function FnInsertRec(ByVal strUnqID As String, ByVal strSlNo As String, ByVal strXML As String) As Boolean
            If FnExists(strUnqID, strSlNo) = "-1" Then Return False
            Return FnInsert(strUnqID, strXML, strSeqPurpose)(0) = "-1"
        End Function

        ''' <summary>Writes the modified record, which then waits for approval again. False when there is none.</summary>
        Protected Function FnUpdateRec(ByVal strUnqID As String, ByVal strSlNo As String, ByVal strXML As String) As Boolean
            Return FnModify(strUnqID, strSlNo, strXML)(0) = "-1" AndAlso FnSetApprove(strUnqID, strSlNo, "N") > 0
        End Function

        ''' <summary>
        ''' Approves ("Y") or rejects ("R") a record waiting for approval; False when none waits.
        ''' With strQueueMnu the record's entries under that menu leave the approval queue.
        ''' </summary>
        Protected Function FnSetStatus(ByVal strUnqID As String, ByVal strSlNo As String, ByVal strStatus As String, Optional ByVal strQueueMnu As String = "") As Boolean
            If FnRecStatus(strUnqID, strSlNo) <> "N" OrElse FnSetApprove(strUnqID, strSlNo, strStatus) = 0 Then Return False
            If strQueueMnu <> "" Then Call New WELNONOFRW.FRW.TTUnAuthorized.TTUnAuthorized().FnDelUnAuthRecs(strUnqID, strQueueMnu, strSlNo, "")
            Return True
        End Function

        ''' <summary>Deletes the record; False when there is none.</summary>
        Protected Function FnDeleteRec(ByVal strUnqID As String, ByVal strSlNo As String) As Boolean
            Return FnDelete(strUnqID, strSlNo) > 0
        End Function

        ''' <summary>The record as a DataSet, Nothing when there is none.</summary>
        Protected Function FnRecDS(ByVal strUnqID As String, ByVal strSlNo As String) As DataSet
            Dim ds As DataSet = objCon.FnGetDataSet(strUnqID, "SELECT * FROM " & strTable & " WHERE Slno=@Slno", "@Slno", strSlNo)
            Return If(DALReply.FnRows(ds)(0) = "-1", ds, Nothing)
        End Function

        ''' <summary>"-1" and the record's XML, or "0" when there is none.</summary>
        Protected Function FnFetchRec(ByVal strUnqID As String, ByVal strSlNo As String) As String()
            Return DALReply.FnRows(objCon.FnGetDataSet(strUnqID, "SELECT * FROM " & strTable & " WHERE Slno=@Slno", "@Slno", strSlNo))
        End Function
    End Class
End Namespace
