Imports WELNONO.OM_INTACCTS

''' <summary>
''' Runs the shared register-screen tests of RegisterScreenTests against OM_ParisecChrgReg, giving
''' the table, column names and sample amount through the overridden properties below.
''' </summary>
Public Class OM_ParisecChrgRegTests
    Inherits RegisterScreenTests

    Protected Overrides Function NewScreen() As Object
        Return New OM_ParisecChrgReg()
    End Function

    Protected Overrides ReadOnly Property DbTable As String = "INT_tPariSecChrgReg"
    Protected Overrides ReadOnly Property KeyCol As String = "SlNo"
    Protected Overrides ReadOnly Property NameCol As String = "Name"
    Protected Overrides ReadOnly Property AmountCol As String = "AmtSanc"
    ''' <summary>
    ''' Matches the AmtSanc element that Tables writes, so checks on the stored amount line up with
    ''' what the request sent.
    ''' </summary>
    Protected Overrides ReadOnly Property Amount As String = "450000"
    Protected Overrides ReadOnly Property BranchCol As String = "Brid"

    ''' <summary>
    ''' Builds the request body: the register row with the given serial number and name, empty
    ''' OprBrID and ConstypeHdn, and an empty HDU_PK_ID.
    ''' </summary>
    Protected Overrides Function Tables(ByVal strSlNo As String, Optional ByVal strName As String = "Ravi Kumar") As String
        Return "<TBLCONTROL><SlNo>" & strSlNo & "</SlNo><Brid>001</Brid><ReffNo>PP/12</ReffNo><Name>" & strName & "</Name><LnAmtSanc>900000</LnAmtSanc>" &
            "<Describe>Factory land</Describe><NatureChrg>Pari passu first charge</NatureChrg><NameBank>City Bank</NameBank><NameBrch>Main</NameBrch>" &
            "<AmtSanc>450000</AmtSanc><OprBrID></OprBrID><ConstypeHdn></ConstypeHdn></TBLCONTROL><TBLCONTROLDEF><HDU_PK_ID></HDU_PK_ID></TBLCONTROLDEF>"
    End Function

End Class
