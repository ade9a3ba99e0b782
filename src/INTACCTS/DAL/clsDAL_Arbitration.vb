Namespace INTACCTS.DAL
    ''' <summary>
    ''' Arbitration cases of loan accounts (FAM_tArbitation, keyed by OPNo; the columns carry the screen's TBLCONTROL
    ''' field names, the grids are kept as the grid XML the screen sends; Approve "N" new, "Y" approved, "R" rejected)
    ''' and the loan account details a new case starts from (FAM_tLoanAppl and its party and disbursement tables,
    ''' keyed by BrID, PrdID and AcctID).
    ''' Replies are String arrays: "-1" done or found, "0" not; slot 1 the rows as XML.
    ''' </summary>
    Public Class clsDAL_Arbitration
        Inherits DALCommon.DAL_Register

        Private Const AcctKey As String = " WHERE BrID = @BrID AND PrdID = @PrdID AND AcctID = @AcctID"
        Private ReadOnly strCaseTable As String
        Private ReadOnly strSeqPurpose As String

        Public Sub New()
            Me.New("FAM_tArbitation", "ARB")
        End Sub

        ''' <summary>Cases kept in strTable, keyed by OPNo, numbered from the sequence strPurpose.</summary>
        Protected Sub New(ByVal strTable As String, ByVal strPurpose As String)
            MyBase.New(strTable, "OPNo")
            strCaseTable = strTable
            strSeqPurpose = strPurpose
        End Sub

        ''' <summary>A case as the screen reads it back: its field names turned into the names the screen's fetch reads.</summary>
        Protected Overridable ReadOnly Property CaseCols As String
            Get
                Return "OPNo, BrID, PrdID, AcctID, BoMno AS MNo, sdwo AS SDWO, BroName AS BorrowerName, PayOffice AS PayDrawOff, Designation AS Desig, Address, LSONo, Branch, Date, ROI, PrdName, PayAmt, " &
                    "DemandNotice AS DMDNotice, AckDetails AS DMDAckdetl, RegNotice, AckDetails2 AS RegAckDetl, Foreclor AS FCExpNotice, AckDetails3 AS FCEAckDetl, ForeclosExp AS ForeClosure, DoPermission AS DOPermission, " &
                    "FilingDt AS FillingDt, StateMentDt AS StAcctDt, OthAmt AS StAmount, HearingDt AS HearingDts, ABJNo, ABJDate AS ABJDt, ABJDetl, ABJOrderDt, ABJAmount, MPNo, MPDt AS MPDate, MPDetl, OrderDt, AwardDt, " &
                    "AwrdAmount AS AwardAmt, RatInterest AS MPROI, EPDate, EPAmount AS EPAmt, Asondate AS AsOnDt, EPROI, Writtenoff AS WritenOFF, DOWritten, WrittenAmt AS WOFFAmt, DoD2Notice AS DOD2Notice, DOD6Notice, " &
                    "DOD7Notice, DOD8Notice, DOD9Notice, D9details AS D9PrptyDetl, DOD10Notice, PublicationDate AS PublicDt, Publicparticular AS PBParticul, SaleDate AS SaleDt, SaleConfirm AS SaleConfir, HighBid AS HBPurchAmt, " &
                    "SaleCertificateDt AS SaleCertDt, Legalcases AS LglCasPend, ClosureLoan AS ClosOfLnAC, Withdrawal AS Withdrawl, PendingSarfaesi AS WhPndUnSARF, Status, Approve"
            End Get
        End Property

        Private Function FnAcctRows(ByVal strUnqID As String, ByVal strFrom As String, ByVal strBrID As String, ByVal strPrdID As String, ByVal strAcctID As String) As String()
            Return DALReply.FnRows(objCon.FnGetDataSet(strUnqID, "SELECT " & strFrom & AcctKey, "@BrID", strBrID, "@PrdID", strPrdID, "@AcctID", strAcctID))
        End Function

        ''' <summary>The grid the case keeps in column strCol: "-1" and its rows, "0" when the case has none.</summary>
        Private Function FnCaseGrid(ByVal strUnqID As String, ByVal strOPNo As String, ByVal strCol As String) As String()
            Dim ds As DataSet = objCon.FnGetDataSet(strUnqID, "SELECT " & strCol & " FROM " & strCaseTable & " WHERE OPNo = @OPNo", "@OPNo", strOPNo)
            If ds.Tables(0).Rows.Count = 0 OrElse IsDBNull(ds.Tables(0).Rows(0)(0)) Then Return DALReply.FnDone(False)
            Return DALReply.FnRows(objTDll.FnXMLToDS(ds.Tables(0).Rows(0)(0), ""))
        End Function

        ''' <summary>Loan details of the account (LsoNo, Branch, Date, ROI, PrdName, PayAmt) as table "Table".</summary>
        Public Function FNPayDetl(ByVal strUnqID As String, ByVal strBrID As String, ByVal strPrdID As String, ByVal strAcctID As String, ByVal AllowOverride As Boolean) As String()
            Return FnAcctRows(strUnqID, "LsoNo, Branch, Date, ROI, PrdName, PayAmt FROM FAM_tLoanAppl", strBrID, strPrdID, strAcctID)
        End Function

        ''' <summary>The borrower of the account (CusID, Snwo, MemberName, ForeclosExp) as table "Table".</summary>
        Public Function FNPersonalDetl(ByVal strUnqID As String, ByVal strBrID As String, ByVal strPrdID As String, ByVal strAcctID As String, ByVal AllowOverride As Boolean) As String()
            Return FnAcctRows(strUnqID, "CusID, Snwo, MemberName, ForeclosExp FROM FAM_tLoanAppl", strBrID, strPrdID, strAcctID)
        End Function

        ''' <summary>Co-borrowers of the account.</summary>
        Public Function FNFetchCoborrower(ByVal strUnqID As String, ByVal strBrID As String, ByVal strPrdID As String, ByVal strAcctID As String, ByVal AllowOverride As Boolean) As String()
            Return FnAcctRows(strUnqID, "CoBorrowerName, Relation FROM FAM_tLoanAppl_Coborrowers", strBrID, strPrdID, strAcctID)
        End Function

        ''' <summary>Mortgagors of the account.</summary>
        Public Function FNFetchMartgagor(ByVal strUnqID As String, ByVal strBrID As String, ByVal strPrdID As String, ByVal strAcctID As String, ByVal AllowOverride As Boolean) As String()
            Return FnAcctRows(strUnqID, "MortgagorName, PropertyDetl FROM FAM_tLoanAppl_Mortgagors", strBrID, strPrdID, strAcctID)
        End Function

        ''' <summary>Guarantors of the account.</summary>
        Public Function FNFetchGurantor(ByVal strUnqID As String, ByVal strBrID As String, ByVal strPrdID As String, ByVal strAcctID As String, ByVal AllowOverride As Boolean) As String()
            Return FnAcctRows(strUnqID, "GurantorName, Address FROM FAM_tLoanAppl_Gurantors", strBrID, strPrdID, strAcctID)
        End Function

        ''' <summary>Disbursements made on the account.</summary>
        Public Function FNFetchDisburDetl(ByVal strUnqID As String, ByVal strBrID As String, ByVal strPrdID As String, ByVal strAcctID As String, ByVal AllowOverride As Boolean) As String()
            Return FnAcctRows(strUnqID, "DisbDt, DisbAmt FROM FAM_tLoanAppl_Disbursements", strBrID, strPrdID, strAcctID)
        End Function

        ''' <summary>
        ''' Address rows of the borrower of the account (GEN_tAddress, ID "BrID|PrdID|AcctID"), strAddType "1" the business
        ''' address (purpose BoBusAdd) and "2" the residence (BoResAdd): "-1" and the rows, "0" when there are none.
        ''' </summary>
        Public Function FuncFetchAddDetl(ByVal strUnqID As String, ByVal strBrID As String, ByVal strPrdID As String, ByVal strAcctID As String, ByVal strAddType As String) As String()
            Return New DAL_Address().FuncFetchAddDetail(strUnqID, strBrID & "|" & strPrdID & "|" & strAcctID, If(strAddType = "1", "BoBusAdd", "BoResAdd"))
        End Function

        ''' <summary>Saves the TBLCONTROL row of the screen XML as case OPNo (not yet approved): "-1" done, "0" when OPNo is taken.</summary>
        Public Function FuncINV_sArbitation(ByVal strUnqID As String, ByVal strBrID As String, ByVal strPrdID As String, ByVal strAcctID As String, ByVal strOPNo As String, ByVal strXml As String) As String()
            Return FnInsert(strUnqID, strXml, strSeqPurpose)
        End Function

        ''' <summary>Writes the TBLCONTROL row of the screen XML over case OPNo: "-1" done, "0" when there is none.</summary>
        Public Function FuncINV_sUpdArtiBition(ByVal strUnqID As String, ByVal strBrID As String, ByVal strPrdID As String, ByVal strAcctID As String, ByVal strOPNo As String, ByVal strXml As String) As String()
            Return FnModify(strUnqID, strOPNo, strXml)
        End Function

        ''' <summary>Case OPNo as the screen's fetch reads it, table "Table".</summary>
        Public Function FuncINV_sArbitrationsel(ByVal strUnqID As String, ByVal strBrID As String, ByVal strPrdID As String, ByVal strAcctID As String, ByVal strOPNo As String, ByVal AllowOverride As Boolean) As String()
            Return FuncSAM_sFtchForViewArbitration(strUnqID, strOPNo, AllowOverride)
        End Function

        ''' <summary>Case OPNo as the screen's fetch reads it, table "Table".</summary>
        Public Function FuncSAM_sFtchForViewArbitration(ByVal strUnqID As String, ByVal strOPNo As String, ByVal AllowOverride As Boolean) As String()
            Return DALReply.FnRows(objCon.FnGetDataSet(strUnqID, "SELECT " & CaseCols & " FROM " & strCaseTable & " WHERE OPNo = @OPNo", "@OPNo", strOPNo))
        End Function

        ''' <summary>"-1" when case OPNo exists, else "0".</summary>
        Public Function FnIDCheckArbit(ByVal strUnqID As String, ByVal strOPNo As String) As String
            Return FnExists(strUnqID, strOPNo)
        End Function

        ''' <summary>Approves case OPNo: "-1" done, "0" when there is none.</summary>
        Public Function FuncFAM_sPurchaseAPP(ByVal strUnqID As String, ByVal strBrID As String, ByVal strPrdID As String, ByVal strAcctID As String, ByVal strOPNo As String) As String()
            Return DALReply.FnDone(FnSetApprove(strUnqID, strOPNo, "Y") > 0)
        End Function

        ''' <summary>Rejects case OPNo: "-1" done, "0" when there is none.</summary>
        Public Function FnRejectARCReg(ByVal strUnqID As String, ByVal strOPNo As String) As String()
            Return DALReply.FnDone(FnSetApprove(strUnqID, strOPNo, "R") > 0)
        End Function

        ''' <summary>Deletes case OPNo: "-1" done, "0" when there is none.</summary>
        Public Function FnDeleteARCReg(ByVal strUnqID As String, ByVal strOPNo As String, ByVal strArrear As String) As String()
            Return DALReply.FnDone(FnDelete(strUnqID, strOPNo) > 0)
        End Function

        ''' <summary>
        ''' Child approval of the account: "0" and one row (ERRORNO, VALUE) for each of its cases that still awaits
        ''' approval, "-1" when none does.
        ''' </summary>
        Public Function FnCusChkBOChildApproval(ByVal strUnqID As String, ByVal strBrID As String, ByVal strPrdID As String, ByVal strAcctID As String, ByVal strBusDt As String) As String()
            Dim arrRet() As String = DALReply.FnRows(objCon.FnGetDataSet(strUnqID, "SELECT 'V017' AS ERRORNO, OPNo AS VALUE FROM " & strCaseTable & AcctKey & " AND Approve = 'N'", "@BrID", strBrID, "@PrdID", strPrdID, "@AcctID", strAcctID))
            Return If(arrRet(0) = "-1", New String() {"0", arrRet(1)}, New String() {"-1", ""})
        End Function

        ''' <summary>TotalValue = NetRate x Quantity + STT, as table "Table".</summary>
        Public Function FnGetDescFld1(ByVal strUnqID As String, ByVal strNetRate As String, ByVal strQuantity As String, ByVal strSTT As String) As String()
            Return DALReply.FnRows(objCon.FnGetDataSet(strUnqID, "SELECT CAST(CAST(@NetRate AS REAL) * CAST(@Quantity AS REAL) + CAST(@STT AS REAL) AS TEXT) AS TotalValue", "@NetRate", strNetRate, "@Quantity", strQuantity, "@STT", strSTT))
        End Function

        ''' <summary>Co-borrowers kept with case OPNo.</summary>
        Public Function FuncINV_sFetchCoborrower(ByVal strUnqID As String, ByVal strOPNo As String, ByVal AllowOverride As Boolean) As String()
            Return FnCaseGrid(strUnqID, strOPNo, "GrdCoBorrower_GrdXml")
        End Function

        ''' <summary>Mortgagors kept with case OPNo.</summary>
        Public Function FuncINV_sFetchMortgagor(ByVal strUnqID As String, ByVal strOPNo As String, ByVal AllowOverride As Boolean) As String()
            Return FnCaseGrid(strUnqID, strOPNo, "Mortgagor_GrdXml")
        End Function

        ''' <summary>Guarantors kept with case OPNo.</summary>
        Public Function FuncINV_sFetchGurantorName(ByVal strUnqID As String, ByVal strOPNo As String, ByVal AllowOverride As Boolean) As String()
            Return FnCaseGrid(strUnqID, strOPNo, "gurantor_GrdXml")
        End Function

        ''' <summary>Disbursements kept with case OPNo.</summary>
        Public Function FuncINV_sFetchDisbursementDetails(ByVal strUnqID As String, ByVal strOPNo As String, ByVal AllowOverride As Boolean) As String()
            Return FnCaseGrid(strUnqID, strOPNo, "GrdDisburseDetl_GrdXml")
        End Function

        ''' <summary>Documents kept with case OPNo.</summary>
        Public Function FuncINV_sFetchDocumentsList(ByVal strUnqID As String, ByVal strOPNo As String, ByVal AllowOverride As Boolean) As String()
            Return FnCaseGrid(strUnqID, strOPNo, "GrdDocument_GrdXml")
        End Function

        ''' <summary>Mortgage details kept with case OPNo.</summary>
        Public Function FuncINV_sFetchMortgageDetails(ByVal strUnqID As String, ByVal strOPNo As String, ByVal AllowOverride As Boolean) As String()
            Return FnCaseGrid(strUnqID, strOPNo, "GrdMortDetl_GrdXml")
        End Function

        ''' <summary>Property details kept with case OPNo.</summary>
        Public Function FuncINV_sPropertyDetails(ByVal strUnqID As String, ByVal strOPNo As String, ByVal AllowOverride As Boolean) As String()
            Return FnCaseGrid(strUnqID, strOPNo, "GrdPropertyDetl_GrdXml")
        End Function
    End Class
End Namespace
