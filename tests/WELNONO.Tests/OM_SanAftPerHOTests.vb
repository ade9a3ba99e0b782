Imports WELNONO.OM_INTACCTS

''' <summary>Sanctions after permission from head office: the tests of a queue register with the messages of its screen.</summary>
Public Class OM_SanAftPerHOTests
    Inherits QueueRegisterTests

    Public Sub New()
        ' Unlike the staff loan tests, no queue key string follows the template, and
        ' Name_Of_The_Party is the field varied between saves.
        MyBase.New(Function() New OM_SanAftPerHO, "SANAFT", "CRT_tSanctionafterPermissionFromHO", "Name_Of_The_Party", "SlNoSap", "P006 P001 P003 1 Name_Of_The_Party first",
            "<CRT_tSanctionafterPermissionFromHO><SI_No>{0}</SI_No><Date_Of_Receipt>2026-12-01</Date_Of_Receipt><Branch>{3}</Branch><Name_Of_The_Party>{1}</Name_Of_The_Party>" &
            "<Name_Of_Product>Vehicle loan</Name_Of_Product><Loan_Amount_Requested>800000</Loan_Amount_Requested><Amount_Sanctioned>750000</Amount_Sanctioned>" &
            "<Date_Of_Sanction>2026-12-04</Date_Of_Sanction><Remarks></Remarks></CRT_tSanctionafterPermissionFromHO>" &
            "<TBLCONTROL><OprBrID></OprBrID></TBLCONTROL><TBLCONTROLDEF><HDU_PK_ID>{2}</HDU_PK_ID></TBLCONTROLDEF>")
    End Sub

    <Fact>
    Public Sub Modify_UnknownBranchIsRefused()
        ' A first save gives the modify something to change.
        Save("NC", "MAKER")
        Assert.Equal("VO12", TestDb.MsgIds(Save("MC", "MAKER", "1", "second", "999")(1)))
        ' The stored party name stays first, so the refused modify wrote nothing.
        Assert.Equal("first", Stored("Name_Of_The_Party"))
    End Sub

    <Fact>
    Public Sub FetchForModify_UnknownSerialNumberIsRefused()
        ' Expected status 0 with V015, as on the staff loan screen.
        Assert.Equal("0 V015", ModifyRefusal())
    End Sub

    <Fact>
    Public Sub Approve_ByTheMakerIsRefused()
        ' ApproveByMaker answers the P014 id followed by N.
        Assert.Equal("P014 N", ApproveByMaker())
    End Sub

    <Fact>
    Public Sub CustomerTypeEvent_LaysOutTheMemberFields()
        ' Same customer-type layout check as the staff loan screen.
        Assert.Contains("CBOEducation", CustomerTypeEvent())
    End Sub

End Class
