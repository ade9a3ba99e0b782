Imports Screen = WELNONO.OM_INTACCTS.OM_TDS_VendorMaster

Public Class OM_TDS_VendorMasterTests

    ''' <summary>
    ''' Vendor puts VendorID and IsParent true into INT_tTDSVendorMst, and branch 001, VendorID and
    ''' the name into TBLCONTROL. The vendor's queue key joins branch and vendor, for example
    ''' "001|V1".
    ''' </summary>
    Private Shared Function Vendor(ByVal strVendor As String, Optional ByVal strName As String = "Acme", Optional ByVal strPK As String = "") As String
        Return "<INT_tTDSVendorMst><VendorID>" & strVendor & "</VendorID><IsParent>true</IsParent></INT_tTDSVendorMst><TBLCONTROL><BrID>001</BrID><VendorID>" & strVendor &
            "</VendorID><VendorName>" & strName & "</VendorName><OprBrID /></TBLCONTROL><TBLCONTROLDEF><HDU_PK_ID>" & strPK & "</HDU_PK_ID></TBLCONTROLDEF>"
    End Function

    Private Shared Function Save(ByVal strTag As String, ByVal strUser As String, ByVal strTables As String) As String()
        ' Each call uses a new Screen. Tests that need state shared across calls build one Screen
        ' themselves.
        Return New Screen().FnSetToDB(TestDb.Request(strTag, strUser, strTables), "")
    End Function

    Private Shared Function Fetch(ByVal strTag As String, ByVal strTables As String) As String()
        Return New Screen().FnFetchFrmDB(TestDb.Request(strTag, "U1", strTables))
    End Function

    ''' <summary>
    ''' QueueId takes Rows(0) with no filter, so with several entries it returns whichever row the
    ''' query yields first. Passing it as HDU_PK_ID is how approve, U and H find the queued data.
    ''' </summary>
    Private Shared Function QueueId() As String
        Return CStr(TestDb.Query("SELECT UNAUTHID FROM FRW_tUnAuth").Rows(0)(0))
    End Function

    <Fact>
    Public Sub InitPageFillsTheBranchFields()
        TestDb.Fresh()
        ' The request text is edited to add a DBrID slot after OprBrID and an evBrName element
        ' before evBrId. InitPage must then fill OprBrID and BrID with branch 008, and DBrID with
        ' that name.
        Dim strReq As String = TestDb.Request("", "U1", Vendor("V1").Replace("<OprBrID />", "<OprBrID /><DBrID />"), strBr:="008").Replace("<evBrId>", "<evBrName>Harbour</evBrName><evBrId>")
        Dim arrRet() As String = New Screen().FnInitPage(strReq)
        Assert.Equal("008|008|Harbour", TestDb.Field(arrRet(1), "TBLCONTROL/OprBrID") & "|" & TestDb.Field(arrRet(1), "TBLCONTROL/BrID") & "|" & TestDb.Field(arrRet(1), "TBLCONTROL/DBrID"))
    End Sub

    <Fact>
    Public Sub NewVendorIsQueuedAndSaved()
        TestDb.Fresh()
        ' NC stores the vendor with Approve "N" under branch 001. Its queue entry has SCRMNVAL
        ' "001|V1", and DISPFIELDS adds the name as a third part.
        Dim arrRet() As String = Save("NC", "U1", Vendor("V1"))
        Assert.Equal("-1", arrRet(0))
        Assert.Equal("P006", TestDb.MsgIds(arrRet(1)))
        Assert.Equal("Acme|N", String.Join("|", TestDb.Query("SELECT VendorName, Approve FROM INT_tTDSVendorMst WHERE BrID = '001' AND VendorID = 'V1'").Rows(0).ItemArray))
        Assert.Equal("001|V1|Acme", CStr(TestDb.Query("SELECT DISPFIELDS FROM FRW_tUnAuth WHERE SCRMNVAL = '001|V1'").Rows(0)(0)))
    End Sub

    <Fact>
    Public Sub NewVendorThatExistsIsRefused()
        TestDb.Fresh()
        Save("NC", "U1", Vendor("V1"))
        ' A duplicate NC answers "0" with text containing "Already Exists" rather than a message
        ' id, and the first name stays.
        Dim arrRet() As String = Save("NC", "U1", Vendor("V1", "Other"))
        Assert.Equal("0", arrRet(0))
        Assert.Contains("Already Exists", arrRet(1))
        Assert.Equal("Acme", CStr(TestDb.Query("SELECT VendorName FROM INT_tTDSVendorMst").Rows(0)(0)))
    End Sub

    <Fact>
    Public Sub ModifyChangesTheVendor()
        TestDb.Fresh()
        Save("NC", "U1", Vendor("V1"))
        ' Modify answers P001, and the stored name changes.
        Assert.Equal("P001", TestDb.MsgIds(Save("MC", "U1", Vendor("V1", "Globex"))(1)))
        Assert.Equal("Globex", CStr(TestDb.Query("SELECT VendorName FROM INT_tTDSVendorMst").Rows(0)(0)))
    End Sub

    <Fact>
    Public Sub ModifyOfAnUnknownVendorIsAnError()
        TestDb.Fresh()
        ' Modifying a vendor that was never saved answers E001.
        Assert.Equal("E001", TestDb.MsgIds(Save("MC", "U1", Vendor("V404"))(1)))
    End Sub

    <Fact>
    Public Sub NewVendorAfterARefusedModifyOnTheSameScreenIsSaved()
        TestDb.Fresh()
        ' One Screen runs a refused MC and then an NC. The NC must still answer "-1" and store V1,
        ' so the refused call must leave nothing on the instance that blocks a later save.
        Dim objScreen As New Screen()
        objScreen.FnSetToDB(TestDb.Request("MC", "U1", Vendor("V404")), "")
        Assert.Equal("-1", objScreen.FnSetToDB(TestDb.Request("NC", "U1", Vendor("V1")), "")(0))
        Assert.Equal(1, TestDb.Query("SELECT * FROM INT_tTDSVendorMst WHERE VendorID = 'V1'").Rows.Count)
    End Sub

    <Fact>
    Public Sub ModifyUnderApprovalUpdatesThePendingEntryWhichTheApprovalStores()
        TestDb.Fresh()
        ' With TestDb.RequireApproval("M1") set, the modify answers P001 but only changes the
        ' queued SCRXML. The table keeps the old name until U2 approves with the queue key, which
        ' stores the new name with Approve "Y".
        TestDb.RequireApproval("M1")
        Save("NC", "U1", Vendor("V1"))
        Assert.Equal("P001", TestDb.MsgIds(Save("MC", "U1", Vendor("V1", "Initech"))(1)))
        Assert.Contains("Initech", CStr(TestDb.Query("SELECT SCRXML FROM FRW_tUnAuth WHERE STATUS = 'U'").Rows(0)(0)))
        Assert.Equal("Acme", CStr(TestDb.Query("SELECT VendorName FROM INT_tTDSVendorMst").Rows(0)(0)))
        Assert.Equal("P003", TestDb.MsgIds(Save("A", "U2", Vendor("V1", "Acme", QueueId()))(1)))
        Assert.Equal("Initech|Y", String.Join("|", TestDb.Query("SELECT VendorName, Approve FROM INT_tTDSVendorMst").Rows(0).ItemArray))
    End Sub

    <Fact>
    Public Sub ModifyUnderApprovalOfAnApprovedVendorWaitsForTheApproval()
        TestDb.Fresh()
        ' The same holds for an already approved vendor: the modify leaves the table unchanged,
        ' and the second approval, keyed by the new queue entry, applies the name.
        TestDb.RequireApproval("M1")
        Save("NC", "U1", Vendor("V1"))
        Save("A", "U2", Vendor("V1", "Acme", QueueId()))
        Assert.Equal("P001", TestDb.MsgIds(Save("MC", "U1", Vendor("V1", "Initech"))(1)))
        Assert.Equal("Acme", CStr(TestDb.Query("SELECT VendorName FROM INT_tTDSVendorMst").Rows(0)(0)))
        Assert.Equal("P003", TestDb.MsgIds(Save("A", "U2", Vendor("V1", "Acme", QueueId()))(1)))
        Assert.Equal("Initech", CStr(TestDb.Query("SELECT VendorName FROM INT_tTDSVendorMst").Rows(0)(0)))
    End Sub

    <Fact>
    Public Sub ApproveApprovesTheVendorAndClearsItsEntry()
        TestDb.Fresh()
        Save("NC", "U1", Vendor("V1"))
        ' Approval with the queue key answers P003, sets Approve "Y" and leaves FRW_tUnAuth empty.
        Assert.Equal("P003", TestDb.MsgIds(Save("A", "U2", Vendor("V1", "Acme", QueueId()))(1)))
        Assert.Equal("Y", CStr(TestDb.Query("SELECT Approve FROM INT_tTDSVendorMst").Rows(0)(0)))
        Assert.Equal(0, TestDb.Query("SELECT * FROM FRW_tUnAuth").Rows.Count)
    End Sub

    <Fact>
    Public Sub ApproveOfAnUnknownVendorSaysNothingIsPending()
        TestDb.Fresh()
        ' This screen answers an approval of an unknown vendor with P007 rather than E001.
        Assert.Equal("P007", TestDb.MsgIds(Save("A", "U2", Vendor("V404"))(1)))
    End Sub

    <Fact>
    Public Sub RejectRejectsThePendingEntry()
        TestDb.Fresh()
        Save("NC", "U1", Vendor("V1"))
        ' Reject answers P004 and leaves no entry in status 'U'.
        Assert.Equal("P004", TestDb.MsgIds(Save("R", "U2", Vendor("V1"))(1)))
        Assert.Equal(0, TestDb.Query("SELECT * FROM FRW_tUnAuth WHERE STATUS = 'U'").Rows.Count)
    End Sub

    <Fact>
    Public Sub RejectWithNothingPendingAnswersStatus0()
        TestDb.Fresh()
        ' Reject with nothing queued answers status "0".
        Assert.Equal("0", Save("R", "U2", Vendor("V1"))(0))
    End Sub

    <Fact>
    Public Sub DraftIsSavedChangedAndLoaded()
        TestDb.Fresh()
        ' NF stores a draft and answers P005. Its DRAFTID, passed as HDU_PK_ID, lets GF change
        ' that draft and lets G load it with the second name.
        Assert.Equal("P005", TestDb.MsgIds(Save("NF", "U1", Vendor("V1", "Draft1"))(1)))
        Dim strId As String = CStr(TestDb.Query("SELECT DRAFTID FROM FRW_tDraft").Rows(0)(0))
        Assert.Equal("P005", TestDb.MsgIds(Save("GF", "U1", Vendor("V1", "Draft2", strId))(1)))
        Assert.Equal("Draft2", TestDb.Field(Fetch("G", Vendor("V1", "", strId))(1), "TBLCONTROL/VendorName"))
    End Sub

    <Fact>
    Public Sub DraftConfirmedAsNewSavesTheVendorAndDropsTheDraft()
        TestDb.Fresh()
        Save("NF", "U1", Vendor("V1", "Drafted"))
        Dim strId As String = CStr(TestDb.Query("SELECT DRAFTID FROM FRW_tDraft").Rows(0)(0))
        ' GC with the draft key saves the vendor as new (P006) and deletes the draft row.
        Assert.Equal("P006", TestDb.MsgIds(Save("GC", "U1", Vendor("V1", "Drafted", strId))(1)))
        Assert.Equal("Drafted", CStr(TestDb.Query("SELECT VendorName FROM INT_tTDSVendorMst").Rows(0)(0)))
        Assert.Equal(0, TestDb.Query("SELECT * FROM FRW_tDraft").Rows.Count)
    End Sub

    <Fact>
    Public Sub DraftConfirmedWhoseDraftIsGoneAnswersStatus0AndSavesNothing()
        TestDb.Fresh()
        ' GC with draft key "99", which no draft has, answers "0" and stores no vendor, so the
        ' save depends on finding the draft.
        Assert.Equal("0", Save("GC", "U1", Vendor("V1", "Drafted", "99"))(0))
        Assert.Equal(0, TestDb.Query("SELECT * FROM INT_tTDSVendorMst").Rows.Count)
    End Sub

    <Fact>
    Public Sub FetchForModifyLoadsThePendingEntry()
        TestDb.Fresh()
        Save("NC", "U1", Vendor("V1", "Pending"))
        ' A modify fetch of a vendor still pending returns the queued name.
        Assert.Equal("Pending", TestDb.Field(Fetch("M", Vendor("V1", ""))(1), "TBLCONTROL/VendorName"))
    End Sub

    <Fact>
    Public Sub FetchForModifyOfAnApprovedVendorIsRefused()
        TestDb.Fresh()
        Save("NC", "U1", Vendor("V1"))
        ' After approval, a modify fetch answers "0" with a refusal text instead of loading the
        ' vendor.
        Save("A", "U2", Vendor("V1", "Acme", QueueId()))
        Dim arrRet() As String = Fetch("M", Vendor("V1"))
        Assert.Equal("0", arrRet(0))
        Assert.Contains("Approved Acct Cannot Be Modified", arrRet(1))
    End Sub

    <Fact>
    Public Sub NewNumberIsTheNextVendorId()
        TestDb.Fresh()
        ' On an empty database, tag N proposes VendorID "1".
        Assert.Equal("1", TestDb.Field(Fetch("N", Vendor(""))(1), "TBLCONTROL/VendorID"))
    End Sub

    <Fact>
    Public Sub PendingEntryAndItsVendorAreLoaded()
        TestDb.Fresh()
        Save("NC", "U1", Vendor("V1", "Queued"))
        ' U with the queue key fills TBLCONTROL. H with the same key returns XML in another
        ' layout, where the name sits in the first SAM_tInstrType element.
        Assert.Equal("Queued", TestDb.Field(Fetch("U", Vendor("V1", "", QueueId()))(1), "TBLCONTROL/VendorName"))
        Dim strHist As String = Fetch("H", Vendor("V1", "", QueueId()))(1)
        Assert.Equal("Queued", XElement.Parse(strHist).Descendants("SAM_tInstrType").First().Element("VendorName").Value)
    End Sub

    <Fact>
    Public Sub HistoryLoadAfterAQueuedCopyLoadOnTheSameScreenShowsTheVendor()
        TestDb.Fresh()
        Save("NC", "U1", Vendor("V1", "Queued"))
        Dim objScreen As New Screen()
        ' U then H run on one Screen. The earlier U load must not change what the history load
        ' returns.
        objScreen.FnFetchFrmDB(TestDb.Request("U", "U1", Vendor("V1", "", QueueId())))
        Dim strHist As String = objScreen.FnFetchFrmDB(TestDb.Request("H", "U1", Vendor("V1", "", QueueId())))(1)
        Assert.Equal("Queued", XElement.Parse(strHist).Descendants("SAM_tInstrType").First().Element("VendorName").Value)
    End Sub

    <Fact>
    Public Sub ViewShowsTheVendor()
        TestDb.Fresh()
        Save("NC", "U1", Vendor("V1", "Hooli"))
        ' The name is empty in the request, so the viewed name comes from storage.
        Assert.Equal("Hooli", TestDb.Field(Fetch("V", Vendor("V1", ""))(1), "TBLCONTROL/VendorName"))
    End Sub

    <Fact>
    Public Sub UnknownFetchTagIsRefused()
        TestDb.Fresh()
        ' A tag FnFetchFrmDB does not handle, here X, answers P019.
        Assert.Equal("P019", TestDb.MsgIds(Fetch("X", Vendor("V1"))(1)))
    End Sub

    <Fact>
    Public Sub DeleteOfAPendingVendorAndOfAnUnknownOne()
        TestDb.Fresh()
        Save("NC", "U1", Vendor("V1"))
        Assert.Equal("P002", TestDb.MsgIds(New Screen().FnDeleteFrmDB(TestDb.Request("D", "U1", Vendor("V1")))(1)))
        ' Deleting a pending vendor must remove both its row and its queue entry, so the sum is
        ' zero. A repeat answers "0" with text containing "Not Exists".
        Assert.Equal(0, TestDb.Query("SELECT * FROM INT_tTDSVendorMst").Rows.Count + TestDb.Query("SELECT * FROM FRW_tUnAuth").Rows.Count)
        Dim arrRet() As String = New Screen().FnDeleteFrmDB(TestDb.Request("D", "U1", Vendor("V1")))
        Assert.Equal("0", arrRet(0))
        Assert.Contains("Not Exists", arrRet(1))
    End Sub

    <Fact>
    Public Sub ListOfVendors()
        TestDb.Fresh()
        ' The list SQL is seeded for purpose 'TDSVendor' before FnRtnListItem asks for it.
        TestDb.Execute("INSERT INTO GEN_tListItem (Purpose, ListSQL) VALUES ('TDSVendor', 'SELECT VendorID, VendorName FROM INT_tTDSVendorMst')")
        Save("NC", "U1", Vendor("V1", "Umbrella"))
        Assert.Equal("Umbrella", TestDb.Field(New Screen().FnRtnListItem("TDSVendor", TestDb.Request("", "U1", Vendor(""))), "VendorName"))
    End Sub

    <Fact>
    Public Sub UIEventSetsTheTaskForAParent()
        TestDb.Fresh()
        ' The event handler takes a control id and an event name. For the CHKIsParent click on a
        ' vendor whose IsParent is true, the returned XML's evTASKNAME must be "TopLevel D".
        Assert.Equal("TopLevel D", TestDb.Field(New Screen().FnCallFrmUIEvent(TestDb.Request("", "U1", Vendor("V1")), "CHKIsParent", "onclick")(1), "evTASKNAME"))
    End Sub

    <Fact>
    Public Sub SequenceStartsAtOneOnFirstUse()
        TestDb.Fresh()
        ' FnSeqNoGen answers "1" for a purpose it has not seen on a fresh database.
        Assert.Equal("1", New Screen().FnSeqNoGen("SEQTEST", "VendSeq", ""))
    End Sub

End Class
