Namespace DAL_INTACCTS
    ''' <summary>
    ''' Mark-to-market valuations of GOI securities (INV_tMarkToMarketGOI), one entry per Name,
    ''' written from the first table of the screen XML. Every write answers "-1" when it could not
    ''' be done (no such entry, or a create for a name already there) and "0" when done;
    ''' OM_MarkToMarketOfGOI reports "-1" as E001. The look-ups of the screen's field events read
    ''' the share products (CUS_tShrPrdMst) and their charges (CUS_tPrdChrgs).
    ''' </summary>
    Public Class clsDAL_MarkTOMarketOfGOI
        Inherits DAL_CtlRegister

        Public Sub New()
            MyBase.New("INV_tMarkToMarketGOI", "Name")
        End Sub

        ''' <summary>"0" for a result of "-1", "-1" for any other.</summary>
        Private Shared Function FnDoneAsZero(ByVal StrRet() As String) As String()
            Return FnResult(If(StrRet(0) = "-1", "0", "-1"))
        End Function

        Public Function FuncINV_sMarkToMarketGOI(ByVal strXml As String, ByVal strUnqID As String, ByVal strName As String) As String()
            Return FnDoneAsZero(FnInsert(strUnqID, strXml))
        End Function

        Public Function FuncINV_sMarkToMarketGOIMod(ByVal strXml As String, ByVal strUnqID As String, ByVal strName As String) As String()
            Return FnDoneAsZero(FnModify(strUnqID, strName, strXml))
        End Function

        Public Function ApproveMarkToMarketGOI(ByVal strUnqID As String, ByVal strScrMnVal As String, ByVal strName As String) As String()
            Return FnResult(If(FnSetApprove(strUnqID, strName, "Y") > 0, "0", "-1"))
        End Function

        Public Function FnRejectMarkToMarketGOI(ByVal strUnqID As String, ByVal strScrMnVal As String, ByVal strName As String) As String()
            Return FnResult(If(FnSetApprove(strUnqID, strName, "R") > 0, "0", "-1"))
        End Function

        Public Function FnDeleteGOI_Market(ByVal strUnqID As String, ByVal strName As String, ByVal strChrgId As String) As String()
            Return FnResult(If(FnDelete(strUnqID, strName) > 0, "0", "-1"))
        End Function

        ''' <summary>"-1" when the valuation exists and may be opened for modify, else "0".</summary>
        Public Function FnWherForMarketInvestGOI(ByVal strUnqID As String, ByVal strName As String) As String
            Return FnExists(strUnqID, strName)
        End Function

        ''' <summary>"-1" when the valuation exists and may be viewed, else "0".</summary>
        Public Function FnWherApprViewMarketInvestGOI(ByVal strUnqID As String, ByVal strName As String) As String
            Return FnExists(strUnqID, strName)
        End Function

        ''' <summary>"-1" and the valuation (table "Table"), or "0" when there is none.</summary>
        Public Function FuncINV_sMarkToMarketGOISel(ByVal strUnqID As String, ByVal strName As String) As String()
            Return FnSelect(strUnqID, strName)
        End Function

        Public Function FuncINV_sMarkToMarketVIEW(ByVal strUnqID As String, ByVal strName As String) As String()
            Return FnSelect(strUnqID, strName)
        End Function

        ''' <summary>
        ''' "0" with one row (ERRORNO V038, VALUE the menu) for each entry of the account still
        ''' waiting for approval at the branch; "-1" when there is none.
        ''' </summary>
        Public Function FnCusChkBOChildApproval(ByVal strUnqID As String, ByVal strBrID As String, ByVal strPrdId As String, ByVal strAcctID As String, ByVal strBusnsDt As String) As String()
            Dim StrRet() As String = FnQuery(strUnqID, "SELECT 'V038' AS ERRORNO, MNUID AS VALUE FROM FRW_tUnAuth WHERE SCRMNVAL = @AcctID AND OPRBRID = @BrID AND STATUS = 'U'", "@AcctID", strAcctID, "@BrID", strBrID)
            StrRet(0) = If(StrRet(0) = "-1", "0", "-1")
            Return StrRet
        End Function

        ''' <summary>"-1" when the share product exists, else "0".</summary>
        Public Function FuncIsValidProduct(ByVal strUnqID As String, ByVal strPrdId As String) As String()
            Return FnQuery(strUnqID, "SELECT PrdID FROM CUS_tShrPrdMst WHERE PrdID = @PrdID", "@PrdID", strPrdId)
        End Function

        ''' <summary>XML of the product's PrdShrtDesc and HasRepatriate (no table when it is unknown).</summary>
        Public Function FuncCUS_sSelShrMemType(ByVal strUnqID As String, ByVal strPrdId As String) As String
            Return FnQuery(strUnqID, "SELECT PrdShrtDesc, HasRepatriate FROM CUS_tShrPrdMst WHERE PrdID = @PrdID", "@PrdID", strPrdId)(1)
        End Function

        ''' <summary>"-1" and the product's ChargeID rows, or "0" when it has none.</summary>
        Public Function FnFetchChrgeID(ByVal strUnqID As String, ByVal strPrdId As String) As String()
            Return FnQuery(strUnqID, "SELECT ChargeID FROM CUS_tPrdChrgs WHERE PrdID = @PrdID ORDER BY ChargeID", "@PrdID", strPrdId)
        End Function

        ''' <summary>"-1" and the seller (SellerCode, SellerName) of FAM_tSellerMst, or "0".</summary>
        Public Function FnGetDesc(ByVal strUnqID As String, ByVal strSellerCode As String) As String()
            Return FnQuery(strUnqID, "SELECT SellerCode, SellerName FROM FAM_tSellerMst WHERE SellerCode = @SellerCode", "@SellerCode", strSellerCode)
        End Function
    End Class
End Namespace
