Imports WELNONO.INTACCTS.OM

''' <summary>
''' Plugs the DDCJLA register screen into the inherited RegisterScreenTests through the overridden
''' members below.
''' </summary>
Public Class OM_DDCJLARegisterTests
    Inherits RegisterScreenTests

    Protected Overrides Function NewScreen() As Object
        Return New OM_DDCJLARegister()
    End Function

    ''' <summary>
    ''' These name the register's table and the key, name, amount and branch columns that the
    ''' inherited tests read. Amount matches the AmtSanctn value that Tables sends.
    ''' </summary>
    Protected Overrides ReadOnly Property DbTable As String = "INT_tDDCJLARegister"
    Protected Overrides ReadOnly Property KeyCol As String = "SlNo"
    Protected Overrides ReadOnly Property NameCol As String = "NameofDDC"
    Protected Overrides ReadOnly Property AmountCol As String = "AmtSanctn"
    Protected Overrides ReadOnly Property Amount As String = "45000"
    Protected Overrides ReadOnly Property BranchCol As String = "BrId"

    ''' <summary>
    ''' strSlNo fills SlNo and strName fills NameofDDC. Branch 001 is fixed, and HDU_PK_ID is left
    ''' blank.
    ''' </summary>
    Protected Overrides Function Tables(ByVal strSlNo As String, Optional ByVal strName As String = "Ravi Kumar") As String
        Return "<TBLCONTROL><SlNo>" & strSlNo & "</SlNo><DtofRecpt>2026-12-01</DtofRecpt><BrId>001</BrId><NameofDDC>" & strName & "</NameofDDC>" &
            "<DtofJoin>2020-04-01</DtofJoin><Prdid>SL</Prdid><LnAmtRequest>50000</LnAmtRequest><AmtRecBrch>50000</AmtRecBrch><AmtSanctn>45000</AmtSanctn>" &
            "<Dtofsanctn>2026-12-10</Dtofsanctn><Remarks>ok</Remarks><OprBrID></OprBrID><ConstypeHdn></ConstypeHdn></TBLCONTROL>" &
            "<TBLCONTROLDEF><HDU_PK_ID></HDU_PK_ID></TBLCONTROLDEF>"
    End Function

End Class
