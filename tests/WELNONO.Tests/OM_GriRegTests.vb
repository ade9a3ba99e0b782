Imports WELNONO.OM_INTACCTS

''' <summary>Grievance register: the tests of a record register with the messages of its screen.</summary>
Public Class OM_GriRegTests
    Inherits RecordRegisterTests

    ''' <summary>
    ''' Hands the base class the screen factory, menu GRIREG, table CRT_tGrireg with key SI_No and
    ''' its name field, and sequence SINOGR. It also passes the expected message string and a
    ''' template whose {0} to {3} take the serial, name, queue key and branch.
    ''' </summary>
    Public Sub New()
        MyBase.New(Function() New OM_GriReg, "GRIREG", "CRT_tGrireg", "SI_No", "Name_of_sen_of_comp", "SINOGR", "P020 P001 P003 0 OprBrID 001",
            "<CRT_tGrireg><SI_No>{0}</SI_No><Name_of_sen_of_comp>{1}</Name_of_sen_of_comp><Dat_of_Receipt>2026-12-01</Dat_of_Receipt><Branch_Id>{3}</Branch_Id>" &
            "<Nam_of_the_rela_par>K. Rao</Nam_of_the_rela_par><Bri_cont_of_comp>Delay in sanction</Bri_cont_of_comp><Dat_of_disp></Dat_of_disp><Act_taken></Act_taken>" &
            "<Dat_of_clo_rep></Dat_of_clo_rep><Remarks></Remarks></CRT_tGrireg>" &
            "<TBLCONTROL><OprBrID></OprBrID></TBLCONTROL><TBLCONTROLDEF><HDU_PK_ID>{2}</HDU_PK_ID></TBLCONTROLDEF>")
    End Sub

    Protected Overrides ReadOnly Property ChecksKey As Boolean = False

    <Fact>
    Public Sub FetchForModify_UnknownSerialNumberIsRefused()
        ' A modify fetch of an unknown serial is expected to answer status 0 with V194, joined
        ' into one string by ModifyRefusal.
        Assert.Equal("0 V194", ModifyRefusal())
    End Sub

    <Fact>
    Public Sub Modify_UnknownSerialNumberAnswersWithError()
        ' Confirming a modify of serial 9, which was never saved, answers E001.
        Assert.Equal("E001", TestDb.MsgIds(Save("MC", "MAKER", "9")(1)))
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
