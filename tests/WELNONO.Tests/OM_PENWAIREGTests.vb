Imports WELNONO.OM_INTACCTS

''' <summary>Penalty waiver register: the tests of RecordRegisterScreenTests (OM_ARCPERREGTests.vb), and a refused save.</summary>
Public Class OM_PENWAIREGTests
    Inherits RecordRegisterScreenTests

    Public Sub New()
        ' The base gets a screen factory and one pipe-separated settings string; its table and
        ' column names must match the elements that Tables writes.
        MyBase.New(Function() New OM_PENWAIREG, "PENWAI|CRT_tPenWaiReg|SI_No|Name_Of_The_Party|M. Nair|T. Joseph|CRT_tPenWaiReg/SI_No|P020|V194")
    End Sub

    ''' <summary>
    ''' strKey becomes SI_No, strValue the party name and strPK the HDU_PK_ID; every other field is
    ''' fixed.
    ''' </summary>
    Protected Overrides Function Tables(ByVal strKey As String, ByVal strValue As String, ByVal strPK As String) As String
        Return "<CRT_tPenWaiReg><SI_No>" & strKey & "</SI_No><Date_Of_Receipt>2026-12-02</Date_Of_Receipt><LANo>LA3</LANo><Branch_Id>001</Branch_Id>" &
            "<Product_Name>Vehicle loan</Product_Name><AccNo>7301</AccNo><Name_Of_The_Party>" & strValue & "</Name_Of_The_Party><Name_Of_Gurantor>P. Rao</Name_Of_Gurantor>" &
            "<Loan_Amount>300000</Loan_Amount><Total_Dues>52000</Total_Dues><Int_Penalty_Charge>6000</Int_Penalty_Charge><Penalty_Waived>4500</Penalty_Waived>" &
            "<Dat_Of_Sanction>2026-12-09</Dat_Of_Sanction><Tot_Amt_Collected>47500</Tot_Amt_Collected><Dat_Of_Collection>2026-12-11</Dat_Of_Collection>" &
            "<Remarks>One-time settlement</Remarks></CRT_tPenWaiReg><TBLCONTROL><OprBrID></OprBrID></TBLCONTROL><TBLCONTROLDEF><HDU_PK_ID>" & strPK & "</HDU_PK_ID></TBLCONTROLDEF>"
    End Function

    <Fact>
    Public Sub SaveNew_TakenSerialNumberIsRefusedAndNothingChanges()
        Save("NC", "MAKER")
        ' OTHER tries serial 1, which is already taken, with a different party and gets E001.
        Assert.Equal("E001", TestDb.MsgIds(Save("NC", "OTHER", "1", "T. Joseph")(1)))
        Assert.Equal("M. Nair", StoredValue())
        ' The queue entry still shows MAKER as its creator, so the refused save did not replace
        ' it.
        Assert.Equal("MAKER", CStr(TestDb.Query("SELECT CRTDBY FROM FRW_tUnAuth WHERE STATUS = 'U'").Rows(0)(0)))
    End Sub
End Class
