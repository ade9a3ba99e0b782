Imports WELNONO.OM_INTACCTS

''' <summary>Loan applications: the tests of a queue register with the messages of its screen.</summary>
Public Class OM_LoanAppMasterTests
    Inherits QueueRegisterTests

    Public Sub New()
        ' The template places {0} at SI_No, {1} at Customer_ID, {2} at HDU_PK_ID and {3} at
        ' Branch_ID; TBLCONTROL carries an empty HddnBusdt instead of OprBrID, and most query,
        ' reply and sanction fields are blank.
        MyBase.New(Function() New OM_LoanAppMaster, "LOANAPP", "CRT_tLoanAPPMaster", "Customer_ID", "SINOLAM", "P020 P001 P003 1 HddnBusdt 2026-12-14",
            "<CRT_tLoanAPPMaster><SI_No>{0}</SI_No><Date_Of_Receipt>2026-12-01</Date_Of_Receipt><Branch_ID>{3}</Branch_ID><Product_ID>HL</Product_ID>" &
            "<Customer_ID>{1}</Customer_ID><Member_No>M-55</Member_No><Address>12 Beach Road</Address><Pupose_Of_Loan>House</Pupose_Of_Loan><Sector_Code_No>04</Sector_Code_No>" &
            "<AMOUNT_Applied>900000</AMOUNT_Applied><AMOUNT_Recommended>850000</AMOUNT_Recommended><Query_Raised></Query_Raised><Dat_Of_Query_Raised></Dat_Of_Query_Raised>" &
            "<Reply_Received></Reply_Received><Dat_Of_Reply_Received></Dat_Of_Reply_Received><Amount_Sanctioned></Amount_Sanctioned><Dat_Of_Sanction></Dat_Of_Sanction>" &
            "<Sanction_Authority></Sanction_Authority><EMP_No>E7</EMP_No><EMP_Name>T. Joseph</EMP_Name><Dat_Of_Despatch></Dat_Of_Despatch><LoanAccNo></LoanAccNo>" &
            "<BCSReceivedOn></BCSReceivedOn><EUCReceivedOn></EUCReceivedOn><Dat_Of_RemainderBCS></Dat_Of_RemainderBCS><Dat_Of_RemainderEUC></Dat_Of_RemainderEUC>" &
            "<Remarks></Remarks></CRT_tLoanAPPMaster><TBLCONTROL><HddnBusdt></HddnBusdt></TBLCONTROL><TBLCONTROLDEF><HDU_PK_ID>{2}</HDU_PK_ID></TBLCONTROLDEF>")
    End Sub

    <Fact>
    Public Sub RejectAfterView_MarksTheQueuedEntryRejected()
        Save("NC", "MAKER")
        ' A second, fresh screen object does the checker's view fetch, so only that fetch can have
        ' loaded what the reject then acts on.
        Dim objScreen As New OM_LoanAppMaster
        objScreen.FnFetchFrmDB(Req("V", "CHECKER", "1", ""), False)
        ' FnReject takes no request of its own and works on the entry loaded by the fetch; element
        ' 1 of its answer must carry P004.
        Assert.Equal("P004", TestDb.MsgIds(objScreen.FnReject()(1)))
        ' After the single save and reject, exactly one queued entry in FRW_tUnAuth may carry
        ' STATUS R.
        Assert.Equal(1, TestDb.Query("SELECT * FROM FRW_tUnAuth WHERE STATUS = 'R'").Rows.Count)
    End Sub

    <Fact>
    Public Sub Approve_ByTheMakerIsRefused()
        Assert.Equal("P014 N", ApproveByMaker())
    End Sub

    <Fact>
    Public Sub CustomerTypeEvent_LaysOutTheMemberFields()
        Assert.Contains("CBOEducation", CustomerTypeEvent())
    End Sub

End Class
