Namespace INTACCTS.DAL
    ''' <summary>
    ''' Education aid register (INT_tEducationAid, numbers from sequence EDuSno). The record keeps
    ''' its amount grid (GrdAmount_GrdXml); a fetch gives it back as a second table, ITEMDET.
    ''' </summary>
    Public Class DAL_EducationAid
        Inherits DAL_WelfareRecord

        Public Sub New()
            MyBase.New("INT_tEducationAid", "EDuSno")
        End Sub

        ''' <summary>"-1" saved (P006), "0" number already used.</summary>
        Public Function FnInsertEduAid(ByVal strUnqID As String, ByVal strSlNo As String, ByVal strXML As String) As String()
            Return FnRet(FnInsertRec(strUnqID, strSlNo, strXML), "-1")
        End Function

        ''' <summary>The screen reads "-1" as failure (E001): "0" modified, "-1" no such record.</summary>
        Public Function FnUpEduAid(ByVal strUnqID As String, ByVal strSlNo As String, ByVal strXML As String) As String()
            Return FnRet(FnUpdateRec(strUnqID, strSlNo, strXML), "0")
        End Function

        ''' <summary>"0" approved, "-1" nothing waits for approval (E001).</summary>
        Public Function FnApproveEduAid(ByVal strUnqID As String, ByVal strSlNo As String, ByVal strXML As String) As String()
            Return FnRet(FnSetStatus(strUnqID, strSlNo, "Y"), "0")
        End Function

        ''' <summary>"0" rejected, "-1" nothing waits for approval (E001).</summary>
        Public Function FnRejectEduAid(ByVal strUnqID As String, ByVal strSlNo As String, ByVal strXML As String) As String()
            Return FnRet(FnSetStatus(strUnqID, strSlNo, "R"), "0")
        End Function

        ''' <summary>"0" deleted, "-1" no such record (E001).</summary>
        Public Function FnDeleteEduAid(ByVal strUnqID As String, ByVal strSlNo As String, Optional ByVal strAck As String = "") As String()
            Return FnRet(FnDeleteRec(strUnqID, strSlNo), "0")
        End Function

        ''' <summary>"-1" and the record (table 0) with its grid rows (table 1, ITEMDET, kept when empty by the schema written with it); "0" when there is none.</summary>
        Public Function FnFtchEduAid(ByVal strUnqID As String, ByVal strSlNo As String) As String()
            Dim ds As DataSet = FnRecDS(strUnqID, strSlNo)
            If ds Is Nothing Then Return New String() {"0", ""}
            Dim dsGrd As DataSet = objTDll.FnXMLToDS(CStr(ds.Tables(0).Rows(0)("GrdAmount_GrdXml")))
            Dim dtDet As DataTable = If(dsGrd.Tables.Count > 0, dsGrd.Tables(0).Copy(), New DataTable)
            dtDet.TableName = "ITEMDET"
            ds.Tables.Add(dtDet)
            Dim sw As New IO.StringWriter
            ds.WriteXml(sw, XmlWriteMode.WriteSchema)
            Return New String() {"-1", sw.ToString()}
        End Function

        ''' <summary>"-1" the record may be viewed, "0" not (P019).</summary>
        Public Function FnIDChk_ForView(ByVal strUnqID As String, ByVal strSlNo As String, Optional ByVal strAck As String = "") As String
            Return FnCanView(strUnqID, strSlNo)
        End Function

        ''' <summary>"-1" the record may be modified, "0" not (V194).</summary>
        Public Function FnWhetherForModify(ByVal strUnqID As String, ByVal strSlNo As String, Optional ByVal strAck As String = "") As String
            Return FnCanModify(strUnqID, strSlNo)
        End Function
    End Class
End Namespace
