Imports WELNONO.OM_INTACCTS

''' <summary>
''' SARFAESI permission register: the tests of QueueCheckedRegisterTests (OM_BDPSANCTests.vb), and the branch
''' and the product on the screen must exist.
''' </summary>
Public Class OM_SARPERREGTests
    Inherits QueueCheckedRegisterTests

    ''' <summary>
    ''' The base gets a factory so it can build a new OM_SARPERREG screen when needed, plus one
    ''' pipe-separated settings string whose closing P006 and V015 entries have the same form as the
    ''' message ids the asserts read.
    ''' </summary>
    Public Sub New()
        MyBase.New(Function() New OM_SARPERREG, "SARREG|CRT_tSARFPERREG|SI_No|Nam_Of_Borrower|S. Pillai|V. Menon|CRT_tSARFPERREG/SI_No|P006|V015")
    End Sub

    ''' <summary>
    ''' Builds the request tables with the key, borrower name and pending id spliced in; branch 001
    ''' and product Housing are the values the refusal tests swap out.
    ''' </summary>
    Protected Overrides Function Tables(ByVal strKey As String, ByVal strValue As String, ByVal strPK As String) As String
        Return "<CRT_tSARFPERREG><SI_No>" & strKey & "</SI_No><BDPSanRef>BDP4</BDPSanRef><Branch_ID>001</Branch_ID><Nam_Of_Product>Housing</Nam_Of_Product>" &
            "<AccNo>6020</AccNo><Nam_Of_Borrower>" & strValue & "</Nam_Of_Borrower><Loan_Amt_Sanctioned>700000</Loan_Amt_Sanctioned><As_On_Date>2026-11-30</As_On_Date>" &
            "<Pre_Dues>150000</Pre_Dues><Int_Pen_Total>21000</Int_Pen_Total><Dat_Of_Ho_Per>2026-12-01</Dat_Of_Ho_Per><Dat_Of_Handle_LAD>2026-12-04</Dat_Of_Handle_LAD>" &
            "<Dat_Of_ForClosure></Dat_Of_ForClosure><OriginalFile>Yes</OriginalFile><Remarks>Notice issued</Remarks></CRT_tSARFPERREG>" &
            "<TBLCONTROL><OprBrID></OprBrID></TBLCONTROL><TBLCONTROLDEF><HDU_PK_ID>" & strPK & "</HDU_PK_ID></TBLCONTROLDEF>"
    End Function

    <Fact>
    Public Sub SaveNew_UnknownBranchIsRefused()
        ' Matching the tag brackets along with the value limits the swap to the Branch_ID element.
        Dim arrRet() As String = Run("FnSetToDB", Req("NC", "MAKER").Replace("<Branch_ID>001<", "<Branch_ID>999<"), "")
        Assert.Equal("V012", TestDb.MsgIds(arrRet(1)))
        ' A refused save must leave the register table empty.
        Assert.Equal(0, TestDb.Query("SELECT * FROM CRT_tSARFPERREG").Rows.Count)
    End Sub

    <Fact>
    Public Sub SaveNew_UnknownBranchAnswersStatus0()
        Dim arrRet() As String = Run("FnSetToDB", Req("NC", "MAKER").Replace("<Branch_ID>001<", "<Branch_ID>999<"), "")
        Assert.Equal("0", arrRet(0))
    End Sub

    <Fact>
    Public Sub SaveNew_UnknownProductIsRefused()
        ' Housing occurs only in Nam_Of_Product in the template, so a plain text swap changes just
        ' the product.
        Dim arrRet() As String = Run("FnSetToDB", Req("NC", "MAKER").Replace("Housing", "Gold"), "")
        Assert.Equal("0", arrRet(0))
        Assert.Equal("V009", TestDb.MsgIds(arrRet(1)))
        Assert.Equal(0, TestDb.Query("SELECT * FROM CRT_tSARFPERREG").Rows.Count)
    End Sub

    <Fact>
    Public Sub Modify_UnknownKeyAnswersStatus0WithE001()
        ' Modifies key 9, under which this test saved nothing.
        Dim arrRet() As String = Save("MC", "MAKER", "9")
        ' Status and message ids are joined so one assert checks both, expecting 0 and E001.
        Assert.Equal("0 E001", arrRet(0) & " " & TestDb.MsgIds(arrRet(1)))
    End Sub
End Class
