Imports WELNONO.INTACCTS.OM

Public Class OM_AcctTransaction1Tests
    Inherits AcctTransactionScreenTests

    Protected Overrides Function Screen() As Object
        Return New OM_AcctTransaction1()
    End Function

    Protected Overrides ReadOnly Property ControlExtra As String
        Get
            Return "<Buyid>7</Buyid><BuyDate>2026-12-14</BuyDate><Quantity>40</Quantity><DividendAmount /><NAVPrice>12.5</NAVPrice><Brokerageamt>10</Brokerageamt>" &
                "<NetRate>12.75</NetRate><STT>1</STT><TotalValue>510</TotalValue><BrokerCode>BK1</BrokerCode><IncomeCode /><FundType>EQ</FundType><LockInType /><InvestmentType>Shares</InvestmentType>" &
                "<VoucherDate /><VoucherNo /><BankAccount>SB1</BankAccount>"
        End Get
    End Property

    <Fact>
    Public Sub Delete_WithoutConfirmationOnlyAsks()
        SaveNew()
        Dim arrRet() As String = Screen().FnDeleteFrmDB(Req("D", "MAKER", 1), False)
        Assert.Contains("P002", TestDb.MsgIds(arrRet(1)))
        Assert.Equal(1, TestDb.Query("SELECT * FROM INT_tInstLdgr").Rows.Count)
    End Sub

    <Fact>
    Public Sub SharePurchase_IsKeptWithTheGroupAndApprovedWithIt()
        TestDb.RequireApproval("PSH")
        TestDb.Execute("INSERT INTO SAM_tMnuOprtn (MnuID, BrID, OprID) VALUES ('PSH', '001', 'OP1')")
        Dim arrRet() As String = Screen().FnSetToDB(Req("NC").Replace(">" & Menu & "<", ">PSH<"), False)
        Assert.Equal("-1", arrRet(0))
        Dim drEntry As DataRow = TestDb.Query("SELECT * FROM INV_tShareEntry").Rows(0)
        Assert.Equal("B", CStr(drEntry("EntryType")))
        Assert.Equal(40.0, CDbl(drEntry("Units")))
        Assert.Equal("U", CStr(drEntry("Status")))
        Call Screen().FnSetToDB(Req("A", "CHECKER", 1).Replace(">" & Menu & "<", ">PSH<"), False)
        Assert.Equal("A", CStr(TestDb.Query("SELECT Status FROM INV_tShareEntry").Rows(0)(0)))
    End Sub

End Class
