Imports WELNONO.OM_INTACCTS

''' <summary>Interest concession register: the tests of a queue register with the messages of its screen.</summary>
Public Class OM_INTCONTests
    Inherits QueueRegisterTests

    ''' <summary>
    ''' Hands the shared queue-register tests a factory that builds a new OM_INTCON on each use,
    ''' together with this screen's table, field names and expected answers.
    ''' </summary>
    Public Sub New()
        ' In the request template {0} sits at SI_No, {1} at Name_Of_The_Party, {2} at HDU_PK_ID
        ' and {3} at Branch, while OprBrID in TBLCONTROL is left empty.
        MyBase.New(Function() New OM_INTCON, "INTCON", "CRT_tInterest_Concession", "Name_Of_The_Party", "SINOINTC", "P006 P001 P003 1 Name_Of_The_Party first",
            "<CRT_tInterest_Concession><SI_No>{0}</SI_No><Date_Of_Receipt>2026-12-01</Date_Of_Receipt><LA_NO>LA3</LA_NO><Branch>{3}</Branch><Account_No>ML-8</Account_No>" &
            "<Name_Of_The_Party>{1}</Name_Of_The_Party><Name_Of_The_Gurantor>V. Shah</Name_Of_The_Gurantor><Loan_Amount>400000</Loan_Amount><Amount_Waived>15000</Amount_Waived>" &
            "<Interest_Consession_Yield>0.5</Interest_Consession_Yield><Date_Of_Sanction>2026-12-03</Date_Of_Sanction><Total_Amount_Collected>385000</Total_Amount_Collected>" &
            "<Remarks></Remarks></CRT_tInterest_Concession><TBLCONTROL><OprBrID></OprBrID></TBLCONTROL><TBLCONTROLDEF><HDU_PK_ID>{2}</HDU_PK_ID></TBLCONTROLDEF>")
    End Sub

    <Fact>
    Public Sub SaveNew_UnknownBranchIsRefused()
        ' Element 1 of the save answer holds the message XML; a refusal with V012 must also leave
        ' the table empty, so a rejected branch stores nothing.
        Assert.Equal("V012", TestDb.MsgIds(Save("NC", "MAKER", "1", "first", "999")(1)))
        Assert.Equal(0, TestDb.Query("SELECT * FROM CRT_tInterest_Concession").Rows.Count)
    End Sub

    <Fact>
    Public Sub FetchForModify_UnknownSerialNumberIsRefused()
        Assert.Equal("0 V015", ModifyRefusal())
    End Sub

    <Fact>
    Public Sub Approve_ByTheMakerIsRefused()
        Assert.Equal("P014 N", ApproveByMaker())
    End Sub

    <Fact>
    Public Sub CustomerTypeEvent_LaysOutTheMemberFields()
        Assert.Contains("CBOEducation", CustomerTypeEvent())
    End Sub

End Class
