Imports WELNONO.OM_INTACCTS

''' <summary>Delegation of loan sanctioning powers: the tests of a record register with the messages of its screen; its fields live in TBLCONTROL.</summary>
Public Class OM_DelegatioOfLoanSanctioningTests
    Inherits RecordRegisterTests

    Public Sub New()
        ' The expectations per CreditRegisterTests are: save P020, modification P020, approval
        ' P003, refused view status "1", and FnInitPage filling OprBrID with 001. {0} to {3} are
        ' the serial, manager name, queue id and branch.
        MyBase.New(Function() New OM_DelegatioOfLoanSanctioning, "DELEG", "INT_tDelegationOfLoanSanctioning", "SlNo", "BranchManagerName", "SINODEL", "P020 P020 P003 1 OprBrID 001",
            "<TBLCONTROL><SlNo>{0}</SlNo><OprBrID></OprBrID><BrID>{3}</BrID><BranchManagerName>{1}</BranchManagerName><BranchHeadCadre>Scale III</BranchHeadCadre>" &
            "<DateOfJoing>2019-06-01</DateOfJoing><SanctionPowersDelegated>1000000</SanctionPowersDelegated><SanctionReference>HO/CR/114</SanctionReference>" &
            "<WithEffectFrom>2026-12-01</WithEffectFrom><Remarks></Remarks></TBLCONTROL><TBLCONTROLDEF><HDU_PK_ID>{2}</HDU_PK_ID></TBLCONTROLDEF>")
    End Sub

    <Fact>
    Public Sub Approve_ByTheMakerIsRefused()
        ' The maker's approval of record 1 gives P014, and Approve stays N.
        Assert.Equal("P014 N", ApproveByMaker())
    End Sub

    <Fact>
    Public Sub Modify_ReportsThatTheRecordIsModified()
        Save("NC", "MAKER")
        ' The modification's message id is P020 (as the base tests check), yet its MSGTEXT equals
        ' resource P001's text.
        Assert.Equal(New WELNONOFRW.FRW.TTDeveloper.StrManip().FNReadResource("P001"), TestDb.Field(Save("MC", "MAKER", "1", "second")(1), "MSGTEXT"))
    End Sub

    <Fact>
    Public Sub BranchEvent_ShowsTheBranchHead()
        ' With a head on record for branch 001, a TXTBrID change copies EmpLName, Desgn and DOJ
        ' into the manager name, cadre and joining date fields.
        TestDb.Execute("INSERT INTO INT_tBrHead (BrID, EmpLName, Desgn, DOJ) VALUES ('001', 'R. Varma', 'Scale IV', '2015-04-01')")
        Dim arrRet() As String = Run("FnCallFrmUIEvent", Req("N", "MAKER", "1", ""), "TXTBrID", "Change", False)
        Assert.Equal("R. Varma", TestDb.Field(arrRet(1), "BranchManagerName"))
        Assert.Equal("Scale IV", TestDb.Field(arrRet(1), "BranchHeadCadre"))
        Assert.Equal("2015-04-01", TestDb.Field(arrRet(1), "DateOfJoing"))
    End Sub

    <Fact>
    Public Sub BranchEvent_BranchWithoutAHeadEmptiesTheHeadFields()
        ' Branch 001 has no head row, so the "Old head" sent in the request is replaced by an
        ' empty name.
        Dim arrRet() As String = Run("FnCallFrmUIEvent", Req("N", "MAKER", "1", "Old head"), "TXTBrID", "Change", False)
        Assert.Equal("", TestDb.Field(arrRet(1), "BranchManagerName"))
    End Sub

    <Fact>
    Public Sub TaskAndTaskMember_LayOutTheMemberFieldsReadOnly()
        ' The dataset holds only the share account and a TBLOMTASK table. FntaskMember and Fntask
        ' then add rows, making CBOEducation read-only ("y") and TXTPrdID disabled ("n").
        Dim ds As New DataSet
        ds.ReadXml(New IO.StringReader("<D><CUS_tShrAcctMst><WhetherRepatriate>No</WhetherRepatriate></CUS_tShrAcctMst><TBLOMTASK><CTLID>x</CTLID></TBLOMTASK></D>"))
        Dim objScreen As New OM_DelegatioOfLoanSanctioning
        objScreen.FntaskMember(ds, "Mem", "U")
        objScreen.Fntask(ds, "U", "I")
        Assert.Equal("y", CStr(ds.Tables("TBLOMTASK").Select("CTLID = 'CBOEducation'")(0)("READONLY")))
        Assert.Equal("n", CStr(ds.Tables("TBLOMTASK").Select("CTLID = 'TXTPrdID'")(0)("ENABLE")))
    End Sub

End Class
