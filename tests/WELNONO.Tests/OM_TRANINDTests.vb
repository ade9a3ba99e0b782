Imports WELNONO.OM_INTACCTS

''' <summary>
''' Indents: the tests of RecordRegisterScreenTests (OM_ARCPERREGTests.vb), following the quantity of item F12 of
''' the item grid the screen keeps in TBLCONTROL.
''' </summary>
Public Class OM_TRANINDTests
    Inherits RecordRegisterScreenTests

    ''' <summary>
    ''' The item grid as the screen receives it: String.Format puts the F12 quantity into {0}, while
    ''' F30 always carries 40, so each saved indent has two items.
    ''' </summary>
    Private Const Grid As String = "<NewDataSet><ITEMDET Item_Code=""F12"" Item_Name=""Pay-in slips"" Quantity=""{0}"" /><ITEMDET Item_Code=""F30"" Item_Name=""Cheque books"" Quantity=""40"" /></NewDataSet>"

    Public Sub New()
        MyBase.New(Function() New OM_TRANIND, "TRAIND|CUS_tTranIndentMas|Indent_No|Quantity|500|750|Indent_No|P006|V194")
    End Sub

    ''' <summary>An empty quantity sends the indent without items.</summary>
    Protected Overrides Function Tables(ByVal strKey As String, ByVal strValue As String, ByVal strPK As String) As String
        ' The grid goes in as the string value of an XElement, so it is escaped as text inside
        ' IndentDet_GrdXml rather than nested as elements. An empty strValue leaves that element
        ' empty, which gives an indent without items.
        Return "<CUS_tTranIndentMas><Indent_No>" & strKey & "</Indent_No><Indent_Date>2026-12-12</Indent_Date></CUS_tTranIndentMas>" &
            New XElement("TBLCONTROL", New XElement("Branch_Id", "001"), New XElement("IndentDet_GrdXml", If(strValue = "", "", String.Format(Grid, strValue)))).ToString() &
            "<TBLCONTROLDEF><HDU_PK_ID>" & strPK & "</HDU_PK_ID></TBLCONTROLDEF>"
    End Function

    Protected Overrides Function StoredValue() As String
        ' Reads F12 of indent 1 only; Rows(0) throws when the indent was saved without items.
        Return CStr(TestDb.Query("SELECT Quantity FROM CUS_tTranIndentDet WHERE Indent_No = '1' AND Item_Code = 'F12'").Rows(0)(0))
    End Function

    <Fact>
    Public Overrides Sub InitPage_TakesTheSessionBranch()
        Dim arrRet() As String = Run("FnInitPage", Req("N", "MAKER"), False)
        Assert.Equal("-1", arrRet(0))
        Assert.Equal("001", TestDb.Field(arrRet(1), "TBLCONTROL/Branch_Id"))
    End Sub

    ''' <summary>This screen reports no message for an unknown indent; it only loads nothing.</summary>
    <Fact>
    Public Overrides Sub View_UnknownKeyIsRefused()
        Dim arrRet() As String = Fetch("V", "9")
        ' Only the status and the absence of item names are checked; no message id is expected.
        Assert.NotEqual("-1", arrRet(0))
        Assert.DoesNotContain("Cheque books", arrRet(1))
    End Sub

    <Fact>
    Public Sub SaveNew_StoresTheBranchAndBothItems()
        Save("NC", "MAKER")
        Assert.Equal("001", Stored("Branch_Id"))
        ' Both grid items, F12 and F30, become detail rows of indent 1.
        Assert.Equal(2, TestDb.Query("SELECT * FROM CUS_tTranIndentDet WHERE Indent_No = '1'").Rows.Count)
    End Sub

    <Fact>
    Public Sub SaveNew_TakenIndentNumberIsRefused()
        Save("NC", "MAKER")
        ' The second save of indent 1, with quantity 900, is refused with E001, and the 500 from
        ' the first save stays stored.
        Assert.Equal("E001", TestDb.MsgIds(Save("NC", "MAKER", "1", "900")(1)))
        Assert.Equal("500", StoredValue())
    End Sub

    <Fact>
    Public Sub FetchForModify_LoadsAnIndentWithoutItems()
        ' An empty quantity empties the grid, so this checks that the modify fetch succeeds on the
        ' header alone.
        Save("NC", "MAKER", "1", "")
        Dim arrRet() As String = Fetch("M")
        Assert.Equal("-1", arrRet(0))
        Assert.Equal("2026-12-12", TestDb.Field(arrRet(1), "Indent_Date"))
    End Sub

    <Fact>
    Public Sub Delete_RemovesTheItems()
        Save("NC", "MAKER")
        Run("FnDeleteFrmDB", Req("D", "MAKER"), False)
        ' There is no WHERE, so the delete must leave no detail rows at all.
        Assert.Equal(0, TestDb.Query("SELECT * FROM CUS_tTranIndentDet").Rows.Count)
    End Sub
End Class
