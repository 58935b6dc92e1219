Imports Nortavex
Imports Nortavex.Business
Imports OblaTec.BusinessSuite.Financials.Budgets
Imports OblaTec.BusinessSuite.Financials.Creditors
Imports OblaTec.BW2Browser.BusinessObjects

''' <summary>
''' A project budget line's amounts as the client computes them when the user changes its price, and
''' a supplier's foreign payment detail as its save checks it against the stored account numbers.
''' </summary>
Public Class BudgetAndPaymentMethodTests

    ''' <summary>Exposes the save check of a foreign payment detail.</summary>
    Private Class ForeignDetail
        Inherits PaymentMethodForeign
        Sub BeforeSave()
            OnBeforeSave(False)
        End Sub
    End Class

    <Fact>
    Public Sub ABudgetLineIsRoundedToTheDecimalsOfItsOwnCurrency()
        LoggedInPortal.Begin()
        LoggedInPortal.StartParts()
        ' A calculator read from the rows given here (another test may have made one from its rows).
        ContainerFactory.Register(Of ICurrencyCalculator)(Function(c) CurrencyCalculator.CreateTestInstance(c.GetItem(Of ICurrencyLoader)()))
        Try
            LoggedInPortal.Known(Constants.Finance.Objects.Currency.Guid, 1099)
            LoggedInPortal.Known(Constants.Organization.Objects.Company.Guid, 1100)
            LoggedInPortal.Known("currency-chf", 1)
            LoggedInPortal.Registry("4728a913-5fc4-4de4-809e-891e87dceb92", "currency-chf")
            ' The company keeps its books in CHF (2 decimals); the budget is in KWD (3 decimals).
            LoggedInPortal.Rows("FROM terpCurrencies", "Currency_ID, Currency_Code, Currency_ExchangeBasis, Currency_Rounding, Currency_PurchaseMod, Currency_SalesMod, Currency_PurchaseTaxMod, Currency_SalesTaxMod",
                                1L, "CHF", 1D, 2L, 0.05D, 0.05D, 0.01D, 0.01D,
                                2L, "KWD", 1D, 3L, 0.005D, 0.005D, 0.001D, 0.001D)
            LoggedInPortal.Rows("FROM terpCompanies", "Company_ID, Company_Base_Currency_ID", 10L, 1L)
            Dim values As New List(Of Object) From {"Budget_Currency_ID", 2L, "Budget_CC_Currency_ID", 1L, "Budget_Quantity", 1D, "Budget_Prize", 0D,
                "Budget_PrizeDimension", 1D, "Budget_DiscountPercent", 20D, "Budget_Input_CurrencyRate", 1D, "Budget_CurrencyRate", 1D}
            For Each amount In {"Amount", "DiscountAmount", "DiscountAmountTotal", "AmountCC", "DiscountAmountTotalCC", "AmountBC", "DiscountAmountTotalBC"}
                values.AddRange({"Budget_" & amount, 0D})
            Next
            Dim line = LoggedInPortal.OpenedItem(GetType(BudgetProject), 1201, 60, values.ToArray())
            line.Parent = LoggedInPortal.OpenedItem(1202, 70, "Project_Company_ID", 10L)

            line.Properties("Budget_Prize").Value = 7.125D
            ' 1 x 7.125 KWD, 20% discount 1.425, total 5.700: kept to the budget currency's 3 decimals.
            Assert.Equal({7.125D, 1.425D, 5.7D}, {"Amount", "DiscountAmount", "DiscountAmountTotal"}.Select(Function(n) CDec(line.Properties("Budget_" & n).Value)).ToArray())
        Finally
            ' One calculator again, made from the rows of the next test that asks for it.
            ContainerFactory.RegisterInstance(Of ICurrencyCalculator)(Function(c) CurrencyCalculator.CreateTestInstance(c.GetItem(Of ICurrencyLoader)()))
        End Try
    End Sub

    <Fact>
    Public Sub AnAccountNumberTypedWithSpacesIsFoundAmongTheStoredOnes()
        LoggedInPortal.Begin()
        ' The supplier's active detail stores the number without spaces, in capitals.
        LoggedInPortal.Rows("AccountPaymentDetail_AccountNumber LIKE 'CH930076'", "Found", 1L)
        Dim detail = CType(LoggedInPortal.OpenedItem(GetType(ForeignDetail), 1203, 0, "AccountPaymentDetail_Active", True, "AccountPaymentDetail_Account_ID", 500L,
            "AccountPaymentDetail_AccountNumber", "ch93 0076", "AccountPaymentDetail_BankIdentifierCode", ""), ForeignDetail)
        ' The licence message of a licensed portal, as the login receives it: state Valid, no module leases.
        Dim info As New IO.MemoryStream()
        Call New OblaTec.BW2Global.LicenseInfo().Serialize(New IO.BinaryWriter(info), OblaTec.BW2Global.LicenseInfo.SerializationTag.Info)
        Dim message As New IO.MemoryStream()
        Call New OblaTec.BW2Global.LicenseInfo().Serialize(New IO.BinaryWriter(message), OblaTec.BW2Global.LicenseInfo.SerializationTag.Info Or OblaTec.BW2Global.LicenseInfo.SerializationTag.ObjectMapping)
        Dim bytes = message.ToArray()
        BitConverter.GetBytes(CInt(OblaTec.BW2Global.LicenseState.Valid)).CopyTo(bytes, CInt(info.Length) - 8)
        OblaTec.BW2Browser.ClientLicenseChecker.Initialize(New IO.BinaryReader(New IO.MemoryStream(bytes)))
        Try
            Assert.Equal("AccountPaymentDetailsAlreadyExist", Assert.Throws(Of BW2CancelledException)(Sub() detail.BeforeSave()).Message)
        Finally
            OblaTec.BW2Browser.ClientLicenseChecker.DisposeInstance()
        End Try
    End Sub
End Class
