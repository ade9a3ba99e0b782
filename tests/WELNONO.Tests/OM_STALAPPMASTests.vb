Imports WELNONO.OM_INTACCTS

''' <summary>
''' Staff loan applications: the tests of a queue register with the messages of its screen. The queue
''' key joins serial number, application number and employee name; approval goes straight to the record.
''' </summary>
Public Class OM_STALAPPMASTests
    Inherits QueueRegisterTests

    Public Sub New()
        ' Placeholders {0} SI_No, {1} Purpose, {2} HDU_PK_ID and {3} Branch are filled per save;
        ' the closing queue key joins serial 1, the template's Loan_Application_No LA21 and its
        ' Employee_Name value.
        MyBase.New(Function() New OM_STALAPPMAS, "STALAPP", "CRT_tStaff_Loan_App_Master", "Purpose", "SINOSLAM", "P006 P001 P014 1 HiddBrid 001",
            "<CRT_tStaff_Loan_App_Master><SI_No>{0}</SI_No><Loan_Application_No>LA21</Loan_Application_No><Date_Of_Receipt>2026-12-01</Date_Of_Receipt>" &
            "<Employee_No>E9</Employee_No><Employee_Name>N. Bose</Employee_Name><Designation>Officer</Designation><BranchWhereWorking>001</BranchWhereWorking>" &
            "<Branch>{3}</Branch><Type_Of_Loan>Housing</Type_Of_Loan><Purpose>{1}</Purpose><Loan_Amount_Requested>1500000</Loan_Amount_Requested>" &
            "<Amount_Recommended>1400000</Amount_Recommended><Amount_Sanctioned></Amount_Sanctioned><Date_Of_Sanction></Date_Of_Sanction><Remarks></Remarks>" &
            "</CRT_tStaff_Loan_App_Master><TBLCONTROL><HiddBrid></HiddBrid></TBLCONTROL><TBLCONTROLDEF><HDU_PK_ID>{2}</HDU_PK_ID></TBLCONTROLDEF>", "1|LA21|N. Bose")
    End Sub

    <Fact>
    Public Sub SaveNew_UnknownBranchIsRefused()
        ' Saves serial 1 with purpose first under branch 999, which is expected to be refused with
        ' V012.
        Assert.Equal("V012", TestDb.MsgIds(Save("NC", "MAKER", "1", "first", "999")(1)))
        ' The refusal must leave the table empty.
        Assert.Equal(0, TestDb.Query("SELECT * FROM CRT_tStaff_Loan_App_Master").Rows.Count)
    End Sub

    <Fact>
    Public Sub SaveNew_UnknownBranchAnswersStatus0()
        Assert.Equal("0", Save("NC", "MAKER", "1", "first", "999")(0))
    End Sub

    <Fact>
    Public Sub FetchForModify_UnknownSerialNumberIsRefused()
        ' ModifyRefusal answers status and message id in one string.
        Assert.Equal("0 V015", ModifyRefusal())
    End Sub

    <Fact>
    Public Sub Approve_ShowsTheApprovalText()
        Save("NC", "MAKER")
        ' Compares the message text, not just its id, with the P003 resource read through
        ' StrManip.
        Assert.Equal(New WELNONOFRW.FRW.TTDeveloper.StrManip().FNReadResource("P003"), TestDb.Field(Save("A", "CHECKER")(1), "MSGTEXT"))
    End Sub

    <Fact>
    Public Sub Approve_UnknownSerialNumberAnswersWithError()
        ' StartsWith allows further message ids after E001.
        Assert.StartsWith("E001", TestDb.MsgIds(Save("A", "CHECKER", "9")(1)))
    End Sub

    <Fact>
    Public Sub CustomerTypeEvent_LaysOutTheMemberFields()
        ' The customer-type event output must lay out the CBOEducation control.
        Assert.Contains("CBOEducation", CustomerTypeEvent())
    End Sub

End Class
