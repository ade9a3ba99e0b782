Imports WELNONO.OM_INTACCTS

''' <summary>
''' Runs the shared RegisterScreenTests against the loan-of-security screen by supplying its
''' factory, table, column names and request body; the interest-parameter event test is the only
''' test defined in this class.
''' </summary>
Public Class OM_LoanOfSecurityTests
    Inherits RegisterScreenTests

    ''' <summary>
    ''' Returns a new screen for each call, typed Object, so the base tests and the event test below
    ''' call its members late-bound.
    ''' </summary>
    Protected Overrides Function NewScreen() As Object
        Return New OM_LoanOfSecurity()
    End Function

    Protected Overrides ReadOnly Property DbTable As String = "HO_tLoanOfSecurity"
    Protected Overrides ReadOnly Property KeyCol As String = "AcctID"
    Protected Overrides ReadOnly Property NameCol As String = "BankName"
    Protected Overrides ReadOnly Property AmountCol As String = "LoanAmount"
    ''' <summary>
    ''' Matches the LoanAmount value that Tables writes into the request.
    ''' </summary>
    Protected Overrides ReadOnly Property Amount As String = "200000"
    Protected Overrides ReadOnly Property BranchCol As String = "LienBrID"
    Protected Overrides ReadOnly Property HasCustomerEvent As Boolean = False

    ''' <summary>
    ''' Builds the request tables with strSlNo as AcctID and strName as BankName; OprBrID, ADDRESS,
    ''' ConstypeHdn and HDU_PK_ID are left empty.
    ''' </summary>
    Protected Overrides Function Tables(ByVal strSlNo As String, Optional ByVal strName As String = "Ravi Kumar") As String
        Return "<TBLCONTROL><AcctID>" & strSlNo & "</AcctID><BankName>" & strName & "</BankName><BranchName>Main</BranchName><LODNo>LOD/3</LODNo>" &
            "<LoanAmount>200000</LoanAmount><DateOfSanction>2026-01-05</DateOfSanction><DateOfExpiry>2027-01-05</DateOfExpiry><ROI>9.5</ROI>" &
            "<TransactionDate>2026-01-06</TransactionDate><JVNO>JV1</JVNO><DODUnderLein>2026-01-05</DODUnderLein><LienBrID>001</LienBrID>" &
            "<LienPrdID>FD</LienPrdID><LienAcctID>88</LienAcctID><LienLoanAmount>250000</LienLoanAmount><OpeningDate>2025-01-05</OpeningDate>" &
            "<ExpiryDate>2028-01-05</ExpiryDate><LienROI>7.5</LienROI><OprBrID></OprBrID><ADDRESS></ADDRESS><ConstypeHdn></ConstypeHdn></TBLCONTROL>" &
            "<TBLCONTROLDEF><HDU_PK_ID></HDU_PK_ID></TBLCONTROLDEF>"
    End Function

    <Fact>
    Public Sub EventOpensTheInterestParameterDialog()
        TestDb.Fresh()
        ' Fires ServerClick on BTNIntParam; element 0 of the result is the status, with -1 meaning
        ' success, and element 1 is the XML reply.
        Dim arrRet() As String = NewScreen().FnCallFrmUIEvent(TestDb.Request("N", "MAKER", Tables("5")), "BTNIntParam", "ServerClick")
        Assert.Equal("-1", arrRet(0))
        ' The reply names the page to open in its evOMSplValue field.
        Assert.Contains("IntParam.aspx", TestDb.Field(arrRet(1), "evOMSplValue"))
    End Sub

End Class
