Imports TTDataAccess.FRW.TTDataAccess

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>A fresh database for each test, requests as the front end sends them, and reads of the database.</summary>
Public Module TestDb

    Private Const TestID As String = "TESTDB"

    ''' <summary>Points the program at a new temporary database file.</summary>
    Public Sub Fresh()
        Dim strFile As String = IO.Path.Combine(IO.Path.GetTempPath(), "welnono-" & Guid.NewGuid().ToString("N") & ".db")
        Environment.SetEnvironmentVariable("WELNONO_CNSTR", "Data Source=" & strFile)
    End Sub

    ''' <summary>A request: the session values, then the screen's tables.</summary>
    Public Function Request(ByVal strTag As String, ByVal strUser As String, ByVal strTables As String,
                            Optional ByVal strMenu As String = "M1", Optional ByVal strScr As String = "M1", Optional ByVal strBr As String = "001") As String
        Return "<DETAIL><ENTVAR><evScrId>" & strScr & "</evScrId><evUsrId>" & strUser & "</evUsrId><evMnuId>" & strMenu &
            "</evMnuId><evBrId>" & strBr & "</evBrId><evOprtnTag>" & strTag & "</evOprtnTag><evDateTime>2026-12-14 10:00:00</evDateTime>" &
            "<evBusnsDt>2026-12-14</evBusnsDt><evUsrBrwLang>en-US</evUsrBrwLang></ENTVAR>" & strTables & "</DETAIL>"
    End Function

    ''' <summary>Rows of the test database.</summary>
    Public Function Query(ByVal strSQL As String, ByVal ParamArray arrParam() As Object) As DataTable
        Dim objCon As New DAComCon
        objCon.FuncCreateConnection(TestID, New WELNONOFRW.FRW.CBS_Config.CBS_Config().GetCnStr())
        Try
            Return objCon.FnGetDataSet(TestID, strSQL, arrParam).Tables(0)
        Finally
            objCon.FuncCloseConnection(TestID)
        End Try
    End Function

    ''' <summary>Runs a statement on the test database.</summary>
    Public Sub Execute(ByVal strSQL As String, ByVal ParamArray arrParam() As Object)
        Dim objCon As New DAComCon
        objCon.FuncCreateConnection(TestID, New WELNONOFRW.FRW.CBS_Config.CBS_Config().GetCnStr())
        Try
            objCon.FnExecNonQuery(TestID, strSQL, arrParam)
        Finally
            objCon.FuncCloseConnection(TestID)
        End Try
    End Sub

    ''' <summary>The message ids of a reply, joined with ",".</summary>
    Public Function MsgIds(ByVal strReply As String) As String
        Return String.Join(",", XElement.Parse(strReply).Descendants("MSGID").Select(Function(x) x.Value))
    End Function

    ''' <summary>The text of the first element at that path (such as "TBLCONTROL/SLNo") in a reply.</summary>
    Public Function Field(ByVal strReply As String, ByVal strPath As String) As String
        Return System.Xml.XPath.Extensions.XPathSelectElement(XElement.Parse(strReply), "//" & strPath).Value
    End Function

    ''' <summary>Marks the menu as one whose entries need approval.</summary>
    Public Sub RequireApproval(ByVal strMenu As String)
        Execute("INSERT OR REPLACE INTO FRW_tMnuApprv (MnuID, ApprvReq) VALUES (@MnuID, 'Y')", "@MnuID", strMenu)
    End Sub

End Module
