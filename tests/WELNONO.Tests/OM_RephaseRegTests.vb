Imports WELNONO.OM_INTACCTS

''' <summary>Rephasement register: the tests of a record register with the messages of its screen.</summary>
Public Class OM_RephaseRegTests
    Inherits RecordRegisterTests

    ''' <summary>
    ''' The base takes the screen factory, the REPHASE key, the CRT_tRephaseReg table with its SI_No
    ''' key and borrower-name columns, the SINORREG sequence, a space-separated settings string and
    ''' a request template whose placeholders are the serial number {0}, the name {1}, the HDU_PK_ID
    ''' {2} and the branch {3}.
    ''' </summary>
    Public Sub New()
        MyBase.New(Function() New OM_RephaseReg, "REPHASE", "CRT_tRephaseReg", "SI_No", "Name_Of_The_Borrower", "SINORREG", "P020 P001 P003 1 OprBrID 001",
            "<CRT_tRephaseReg><SI_No>{0}</SI_No><LANo>LA9</LANo><Branch_Id>{3}</Branch_Id><Product_Name>Agri term loan</Product_Name><Loan_Acc_No>AT-12</Loan_Acc_No>" &
            "<Name_Of_The_Borrower>{1}</Name_Of_The_Borrower><As_On_Date>2026-12-01</As_On_Date><Org_Sanction_Amt>300000</Org_Sanction_Amt>" &
            "<Prin_Bal_OutStanding>210000</Prin_Bal_OutStanding><Org_Repay_Period>60</Org_Repay_Period><Amt_Rephased>90000</Amt_Rephased>" &
            "<Dat_Of_Rephasement>2026-12-05</Dat_Of_Rephasement><Rephase_Period>24</Rephase_Period><Rat_Of_Int_Rephase>11.5</Rat_Of_Int_Rephase>" &
            "<Int_Penalty_Chages_Paid>Yes</Int_Penalty_Chages_Paid><Reason_Rephase>Crop failure</Reason_Rephase><Manager_Provide_Loan>P. Nair</Manager_Provide_Loan></CRT_tRephaseReg>" &
            "<TBLCONTROL><OprBrID></OprBrID></TBLCONTROL><TBLCONTROLDEF><HDU_PK_ID>{2}</HDU_PK_ID></TBLCONTROLDEF>")
    End Sub

    <Fact>
    Public Sub FetchForModify_UnknownSerialNumberIsRefused()
        ' An unknown serial number on a modify fetch answers status 0 with V194.
        Assert.Equal("0 V194", ModifyRefusal())
    End Sub

    ''' <summary>The screen names only the P008 refusal; the maker's own approval gives no message and changes nothing.</summary>
    <Fact>
    Public Sub Approve_ByTheMakerLeavesTheRecordUnapproved()
        Assert.Equal(" N", ApproveByMaker())
    End Sub

    <Fact>
    Public Sub Modify_UnknownSerialNumberIsNotReportedAsModified()
        ' Modifying serial 9, never saved, answers no message ID at all.
        Assert.Equal("", TestDb.MsgIds(Save("MC", "MAKER", "9")(1)))
    End Sub

    <Fact>
    Public Sub View_ShowsTheRephasementPeriod()
        ' The period 24 comes from the template's Rephase_Period element.
        Assert.Equal("24", Viewed("Rephase_Period", "24"))
    End Sub

    <Fact>
    Public Sub CustomerTypeEvent_LaysOutTheMemberFields()
        ' The customer-type event's layout must include CBOEducation.
        Assert.Contains("CBOEducation", CustomerTypeEvent())
    End Sub

End Class
