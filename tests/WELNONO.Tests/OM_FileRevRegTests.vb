Imports WELNONO.INTACCTS.OM

Public Class OM_FileRevRegTests
    Inherits RegisterScreenTests

    Protected Overrides Function NewScreen() As Object
        Return New OM_FileRevReg()
    End Function

    Protected Overrides ReadOnly Property DbTable As String = "INT_tFileRevReg"
    Protected Overrides ReadOnly Property KeyCol As String = "SlNo"
    Protected Overrides ReadOnly Property NameCol As String = "Name"
    Protected Overrides ReadOnly Property AmountCol As String = "LnAmt"
    Protected Overrides ReadOnly Property Amount As String = "1500000"
    Protected Overrides ReadOnly Property BranchCol As String = "BrId"

    Protected Overrides Function Tables(ByVal strSlNo As String, Optional ByVal strName As String = "Ravi Kumar") As String
        Return "<TBLCONTROL><SlNo>" & strSlNo & "</SlNo><LAReffNo>LA/9</LAReffNo><BrId>001</BrId><PrdId>HL</PrdId><AcctId>1201</AcctId><Name>" & strName & "</Name>" &
            "<LnAmt>1500000</LnAmt><DteSanct>2025-06-01</DteSanct><DteFileReve>2026-12-01</DteFileReve><DteNxtRev>2027-06-01</DteNxtRev><Remarks>ok</Remarks>" &
            "<OprBrID></OprBrID><ConstypeHdn></ConstypeHdn></TBLCONTROL><TBLCONTROLDEF><HDU_PK_ID></HDU_PK_ID></TBLCONTROLDEF>"
    End Function

    <Fact>
    Public Sub SaveUnderATakenSerialAnswersStatus0WithE001AndQueuesNothing()
        TestDb.Fresh()
        Save("NC", "MAKER", Tables("5"))
        Save("A", "CHECKER", Tables("5"))
        Dim arrRet() As String = Save("NC", "MAKER", Tables("5", "Other"))
        Assert.Equal("0", arrRet(0))
        Assert.Equal("E001", TestDb.MsgIds(arrRet(1)))
        Assert.Equal("Ravi Kumar", CStr(Stored("5").Rows(0)(NameCol)))
        Assert.Equal(0, TestDb.Query("SELECT * FROM FRW_tUnAuth WHERE STATUS = 'U'").Rows.Count)
    End Sub

    <Fact>
    Public Sub ApproveAnswersOnlyItsOwnMessageAndARefusalAnswersStatus0()
        TestDb.Fresh()
        Save("NC", "MAKER", Tables("5"))
        Assert.Equal("0", Save("A", "MAKER", Tables("5"))(0))
        Dim arrRet() As String = Save("A", "CHECKER", Tables("5"))
        Assert.Equal("-1", arrRet(0))
        Assert.Equal("P003", TestDb.MsgIds(arrRet(1)))
    End Sub

    <Fact>
    Public Sub FailedApprovalOrRejectionAnswersStatus0WithE001()
        TestDb.Fresh()
        Dim arrRet() As String = Save("R", "CHECKER", Tables("9"))
        Assert.Equal("0", arrRet(0))
        Assert.Equal("E001", TestDb.MsgIds(arrRet(1)))
        Save("NC", "MAKER", Tables("5"))
        Save("R", "CHECKER", Tables("5"))
        Save("MC", "MAKER", Tables("5", "Ravi K. Nair"))
        arrRet = Save("A", "CHECKER", Tables("5"))
        Assert.Equal("0", arrRet(0))
        Assert.Equal("E001", TestDb.MsgIds(arrRet(1)))
        Assert.Equal("R", CStr(Stored("5").Rows(0)("Approve")))
    End Sub

End Class
