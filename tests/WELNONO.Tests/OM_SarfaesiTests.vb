Imports WELNONO.OM_INTACCTS

''' <summary>The cases of OM_ArbitrationTests, run on the SARFAESI screen and its own fields.</summary>
Public Class OM_SarfaesiTests
    Inherits OM_ArbitrationTests

    ''' <summary>
    ''' Supplies the SARFAESI screen to the cases inherited from OM_ArbitrationTests.
    ''' </summary>
    Protected Overrides Function NewScreen() As Object
        Return New OM_Sarfaesi()
    End Function

    ''' <summary>
    ''' Table, date field, amount field and sequence purpose that the inherited cases use in place
    ''' of the arbitration ones.
    ''' </summary>
    Protected Overrides ReadOnly Property CaseTable As String = "FAM_tSarfaesi"
    Protected Overrides ReadOnly Property DateField As String = "PossessionDt"
    Protected Overrides ReadOnly Property AmountField As String = "DemandAmt"
    Protected Overrides ReadOnly Property SeqPurpose As String = "SARF"

    ''' <summary>
    ''' One space-separated string of field names; each joined piece ends with a space so names at
    ''' the joins stay apart, and the names ending in _GrdXml come last.
    ''' </summary>
    Protected Overrides ReadOnly Property Fields As String = "OPNo BrID PrdID AcctID OprBrID BroName BoMno sdwo PayOffice Designation Address LSONo Branch Date ROI PrdName PayAmt DemandNotice AckDetails RegNotice " &
        "AckDetails2 Foreclor AckDetails3 ForeclosExp DoPermission DemandDt DemandAmt AmountAsonDt ServiceDetl PossessionDt AffixturDetls PublicDt PublicDetails SaleNtcDt InspectionDt DtofSale " &
        "AffixtureDetail SLConfirmationFVR HBPurchasAmt SLCertfiDt Writtenoff DOWritten WrittenAmt Legalcases ClosureLoan Withdrawal PendingSarfaesi Status PublicDt1 PublicDetails1 NetRate " &
        "Quantity Stt TotalValue BoBusAdd BoResAdd GrdCoBorrower_GrdXml Mortgagor_GrdXml gurantor_GrdXml GrdDisburseDetl_GrdXml GrdDocument_GrdXml GrdMortDetl_GrdXml GrdPropertyDetl_GrdXml"

End Class
