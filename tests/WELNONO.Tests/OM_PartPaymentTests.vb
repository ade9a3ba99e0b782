Imports WELNONO.OM_INTACCT

''' <summary>Part payments: the tests of RecordRegisterScreenTests (OM_ARCPERREGTests.vb), keyed on the ledger number.</summary>
Public Class OM_PartPaymentTests
    Inherits RecordRegisterScreenTests

    Public Sub New()
        ' The base class takes the screen factory and one pipe-separated settings string naming,
        ' among others, the INT_tPartPayment table, its LedgerNo and LODNo columns and the values
        ' LOD5 and LOD6; SaveNew_TakenLedgerNumberIsRefused expects LOD5 to be the stored value
        ' after a plain new save.
        MyBase.New(Function() New OM_PartPayment, "PARTPAY|INT_tPartPayment|LedgerNo|LODNo|LOD5|LOD6|TBLCONTROL/LedgerNo|P006|V194")
    End Sub

    ''' <summary>
    ''' strKey fills both LedgerNo elements, strValue the LODNo and strPK the HDU_PK_ID;
    ''' TransactionDate in TBLCONTROL is left empty so the init test can see the screen fill it.
    ''' </summary>
    Protected Overrides Function Tables(ByVal strKey As String, ByVal strValue As String, ByVal strPK As String) As String
        Return "<INT_tPartPayment><LedgerNo>" & strKey & "</LedgerNo><LODNo>" & strValue & "</LODNo><InterestAmount>1200</InterestAmount>" &
            "<PrincipalAmount>25000</PrincipalAmount><TransactionDate>2026-12-14</TransactionDate><JVNO>JV88</JVNO><ValueDate>2026-12-14</ValueDate></INT_tPartPayment>" &
            "<TBLCONTROL><LedgerNo>" & strKey & "</LedgerNo><OprBrID></OprBrID><TransactionDate></TransactionDate></TBLCONTROL><TBLCONTROLDEF><HDU_PK_ID>" & strPK & "</HDU_PK_ID></TBLCONTROLDEF>"
    End Function

    <Fact>
    Public Overrides Sub InitPage_TakesTheSessionBranch()
        MyBase.InitPage_TakesTheSessionBranch()
        ' Beyond the base checks, init must put today's date, formatted dd-MM-yyyy, into
        ' TBLCONTROL/TransactionDate.
        Assert.Equal(Format(Now, "dd-MM-yyyy"), TestDb.Field(Run("FnInitPage", Req("N", "MAKER"), False)(1), "TBLCONTROL/TransactionDate"))
    End Sub

    <Fact>
    Public Overrides Sub UIEvent_CustomerTypeLaysOutTheMemberFields()
        ' For this screen the ledger-number change event takes the place of the base's
        ' customer-type check; its answer must carry JVNO JV88, the value set in the request's
        ' INT_tPartPayment row.
        Dim arrRet() As String = Run("FnCallFrmUIEvent", Req("N", "MAKER"), "TXTLedgerNo", "Change", False)
        Assert.Equal("-1", arrRet(0))
        Assert.Equal("JV88", TestDb.Field(arrRet(1), "JVNO"))
    End Sub

    <Fact>
    Public Sub SaveNew_TakenLedgerNumberIsRefused()
        Save("NC", "MAKER")
        ' A second new entry on ledger number 1 with a different value is refused with E001 and
        ' leaves the first entry's value in place.
        Assert.Equal("E001", TestDb.MsgIds(Save("NC", "MAKER", "1", "LOD9")(1)))
        Assert.Equal("LOD5", StoredValue())
    End Sub

    <Fact>
    Public Sub SaveNew_LedgerNumberOfAnApprovedEntryIsRefusedAndNotQueued()
        Save("NC", "MAKER")
        Save("A", "CHECKER")
        Dim arrRet() As String = Save("NC", "MAKER", "1", "LOD9")
        Assert.Equal("0", arrRet(0))
        Assert.Equal("E001", TestDb.MsgIds(arrRet(1)))
        ' After approval nothing is left pending, and the refused save must not add a queue row
        ' with status U.
        Assert.Equal(0, TestDb.Query("SELECT * FROM FRW_tUnAuth WHERE STATUS = 'U'").Rows.Count)
    End Sub

    <Fact>
    Public Sub Approve_AnswersOnlyP003_AndByTheMakerStatus0()
        Save("NC", "MAKER")
        Assert.Equal("0", Save("A", "MAKER")(0))
        ' The checker's answer must hold P003 and no other message ID.
        Assert.Equal("P003", TestDb.MsgIds(Save("A", "CHECKER")(1)))
    End Sub

    <Fact>
    Public Sub Approve_OfARejectedEntryModifiedSinceAnswersStatus0WithE001()
        Save("NC", "MAKER")
        Save("R", "CHECKER")
        Save("MC", "MAKER", "1", "LOD6")
        Dim arrRet() As String = Save("A", "CHECKER")
        Assert.Equal("0", arrRet(0))
        Assert.Equal("E001", TestDb.MsgIds(arrRet(1)))
        ' The refused approval leaves the Approve column at R from the earlier rejection.
        Assert.Equal("R", Stored("Approve"))
    End Sub

    <Fact>
    Public Sub Reject_UnknownLedgerNumberAnswersStatus0()
        Dim arrRet() As String = Save("R", "CHECKER", "9")
        Assert.Equal("0", arrRet(0))
        Assert.Equal("E001", TestDb.MsgIds(arrRet(1)))
    End Sub
End Class
