Imports WELNONO.OM_INTACCTS

''' <summary>Cash credit limit expiry register: the tests of RecordRegisterScreenTests (OM_ARCPERREGTests.vb).</summary>
Public Class OM_CCLEXPREGTests
    Inherits RecordRegisterScreenTests

    Public Sub New()
        ' The table CRT_tCClimitExpReg and the key SI_No in these settings match the XML that
        ' Tables builds below.
        MyBase.New(Function() New OM_CCLEXPREG, "CCLEXP|CRT_tCClimitExpReg|SI_No|Name_Of_The_Borrower|Anand Traders|Anand Exports|CRT_tCClimitExpReg/SI_No|P006|V194")
    End Sub

    ''' <summary>
    ''' Puts strKey into SI_No, strValue into Name_Of_The_Borrower and strPK into HDU_PK_ID. Every
    ''' other column keeps a fixed value.
    ''' </summary>
    Protected Overrides Function Tables(ByVal strKey As String, ByVal strValue As String, ByVal strPK As String) As String
        Return "<CRT_tCClimitExpReg><SI_No>" & strKey & "</SI_No><MonthName>December</MonthName><LANo>LA9</LANo><Name_Of_Branch>Main Road</Name_Of_Branch>" &
            "<Product_Name>Cash credit</Product_Name><AccNo>5120</AccNo><Name_Of_The_Borrower>" & strValue & "</Name_Of_The_Borrower><Limit_Sanctioned>800000</Limit_Sanctioned>" &
            "<Valid_Limit>2026-12-31</Valid_Limit><Due_Dat_Limit>2027-01-15</Due_Dat_Limit><Remarks>Renewal awaited</Remarks></CRT_tCClimitExpReg>" &
            "<TBLCONTROL><OprBrID></OprBrID></TBLCONTROL><TBLCONTROLDEF><HDU_PK_ID>" & strPK & "</HDU_PK_ID></TBLCONTROLDEF>"
    End Function

    <Fact>
    Public Sub Modify_UnknownKeyAnswersStatus0()
        ' Key "9" was never saved, so modifying it answers status "0".
        Assert.Equal("0", Save("MC", "MAKER", "9")(0))
    End Sub

    <Fact>
    Public Sub Approve_AnswersOnlyItsOwnMessageAndARefusalAnswersStatus0()
        Save("NC", "MAKER")
        ' MAKER, the user who saved the record, cannot approve it, so this answers "0".
        Assert.Equal("0", Save("A", "MAKER")(0))
        Dim arrRet() As String = Save("A", "CHECKER")
        Assert.Equal("-1", arrRet(0))
        ' Equal rather than Contains requires P003 to be the only message id in the checker's
        ' answer.
        Assert.Equal("P003", TestDb.MsgIds(arrRet(1)))
    End Sub
End Class
