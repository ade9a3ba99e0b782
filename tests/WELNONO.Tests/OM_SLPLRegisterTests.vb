Imports WELNONO.INTACCTS.OM

''' <summary>
''' Runs the shared RegisterScreenTests cases against the SLPL register by naming its screen, table
''' and columns.
''' </summary>
Public Class OM_SLPLRegisterTests
    Inherits RegisterScreenTests

    ''' <summary>
    ''' Returns a new screen on each call.
    ''' </summary>
    Protected Overrides Function NewScreen() As Object
        Return New OM_SLPLRegister()
    End Function

    Protected Overrides ReadOnly Property DbTable As String = "INT_tSLPLRegister"
    Protected Overrides ReadOnly Property KeyCol As String = "SlNo"
    Protected Overrides ReadOnly Property NameCol As String = "Name"
    Protected Overrides ReadOnly Property AmountCol As String = "AmtSanc"
    ''' <summary>
    ''' Must match the AmtSanc value written by Tables, 75000.
    ''' </summary>
    Protected Overrides ReadOnly Property Amount As String = "75000"
    Protected Overrides ReadOnly Property BranchCol As String = "Brid"

    ''' <summary>
    ''' Request tables for one entry; Brid 001 fills the column named by BranchCol and HDU_PK_ID is
    ''' left empty, so only the serial number and name vary between calls.
    ''' </summary>
    Protected Overrides Function Tables(ByVal strSlNo As String, Optional ByVal strName As String = "Ravi Kumar") As String
        Return "<TBLCONTROL><SlNo>" & strSlNo & "</SlNo><LaReffNo>LA/7</LaReffNo><DteofRecpt>2026-12-01</DteofRecpt><DBrid>Main</DBrid><Brid>001</Brid>" &
            "<Name>" & strName & "</Name><NoofBorrower>2</NoofBorrower><DPrdid>Staff loan</DPrdid><Prdid>SL</Prdid><LnAmtReq>80000</LnAmtReq>" &
            "<AmtSanc>75000</AmtSanc><DteofSanc>2026-12-10</DteofSanc><Remarks>ok</Remarks><OprBrID>001</OprBrID><ConstypeHdn></ConstypeHdn></TBLCONTROL>" &
            "<TBLCONTROLDEF><HDU_PK_ID></HDU_PK_ID></TBLCONTROLDEF>"
    End Function

End Class
