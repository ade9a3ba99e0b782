Imports WELNONO.INTACCTS.OM

Public Class OM_FileRevRegTests
    Inherits RegisterScreenTests

    Protected Overrides Function NewScreen() As Object
        Return New OM_FileRevReg()
    End Function

    ''' <summary>
    ''' The register table and the column names below are passed to the shared tests inherited from
    ''' RegisterScreenTests, which use them to find and check the rows this screen writes.
    ''' </summary>
    Protected Overrides ReadOnly Property DbTable As String = "INT_tFileRevReg"
    Protected Overrides ReadOnly Property KeyCol As String = "SlNo"
    Protected Overrides ReadOnly Property NameCol As String = "Name"
    Protected Overrides ReadOnly Property AmountCol As String = "LnAmt"
    ''' <summary>
    ''' Kept equal to the LnAmt value that Tables writes into every request, so an amount the shared
    ''' tests read back matches what was sent.
    ''' </summary>
    Protected Overrides ReadOnly Property Amount As String = "1500000"
    Protected Overrides ReadOnly Property BranchCol As String = "BrId"

    ''' <summary>
    ''' Builds the request body for one record. Only the serial number and the name change between
    ''' calls. The branch, product, account, amount and the three dates are fixed, and the hidden
    ''' pending-entry id is left empty.
    ''' </summary>
    Protected Overrides Function Tables(ByVal strSlNo As String, Optional ByVal strName As String = "Ravi Kumar") As String
        Return "<TBLCONTROL><SlNo>" & strSlNo & "</SlNo><LAReffNo>LA/9</LAReffNo><BrId>001</BrId><PrdId>HL</PrdId><AcctId>1201</AcctId><Name>" & strName & "</Name>" &
            "<LnAmt>1500000</LnAmt><DteSanct>2025-06-01</DteSanct><DteFileReve>2026-12-01</DteFileReve><DteNxtRev>2027-06-01</DteNxtRev><Remarks>ok</Remarks>" &
            "<OprBrID></OprBrID><ConstypeHdn></ConstypeHdn></TBLCONTROL><TBLCONTROLDEF><HDU_PK_ID></HDU_PK_ID></TBLCONTROLDEF>"
    End Function

End Class
