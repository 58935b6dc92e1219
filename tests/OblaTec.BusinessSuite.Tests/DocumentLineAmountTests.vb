Imports System.Reflection
Imports Nortavex.Business
Imports OblaTec.BW2Browser.BusinessObjects

''' <summary>
''' A sales line's amounts as the client computes them when the user changes the line: quantity times
''' price in the document's currency decimals, less the discount, and the VAT of the line's tax code
''' from the tax calculator that part 006 registers (on top, or taken out of an inclusive price).
''' </summary>
Public Class DocumentLineAmountTests

    <Fact>
    Public Sub LineAmountIsQuantityTimesPriceLessDiscountWithTheVatOfItsTaxCode()
        LoggedInPortal.Begin()
        LoggedInPortal.StartParts()
        LoggedInPortal.Known(Constants.Finance.Objects.Currency.Guid, 1099)
        LoggedInPortal.Known(Constants.Organization.Objects.Company.Guid, 1100)
        LoggedInPortal.Known("currency-chf", 1)
        LoggedInPortal.Registry("4728a913-5fc4-4de4-809e-891e87dceb92", "currency-chf")
        LoggedInPortal.Rows("FROM terpCurrencies", "Currency_ID, Currency_Code, Currency_ExchangeBasis, Currency_Rounding, Currency_PurchaseMod, Currency_SalesMod, Currency_PurchaseTaxMod, Currency_SalesTaxMod",
                            1L, "CHF", 1D, 2L, 0.05D, 0.05D, 0.01D, 0.01D)
        LoggedInPortal.Rows("FROM terpSalesDocuments INNER JOIN terpSalesDocuments2", "SalesDocument_Currency_ID, SalesDocument_CC_Currency_ID, SalesDocument_Company_ID, SalesDocument_CurrencyRate, SalesDocument_Input_CurrencyRate, SalesDocument_CC_CurrencyRate",
                            1L, 1L, 10L, 1D, 1D, 1D)
        LoggedInPortal.Cached("test-taxcodes", 1097, 900, "vat-8.1", "Taxcode_Percent", "8.1", "Taxcode_TaxOnly", "0", "Taxcode_IsInclusive", "0")
        LoggedInPortal.Cached("test-taxcodes", 1097, 901, "vat-8.1-incl", "Taxcode_Percent", "8.1", "Taxcode_TaxOnly", "0", "Taxcode_IsInclusive", "1")
        Dim values As New List(Of Object) From {"SalesDocumentItem_SalesDocument_ID", 5L, "SalesDocumentItem_Quantity", 3D, "SalesDocumentItem_Prize", 19.99D,
            "SalesDocumentItem_DiscountPercent", 0D, "SalesDocumentItem_PrizeDimension", 0D, "SalesDocumentItem_Taxcode_ID", 900L, "SalesDocumentItem_ProductVariant_ID", 0L,
            "SalesDocumentItem_FAC_Currency_ID", 0L, "SalesDocumentItem_FAC_CurrencyRate", 0D, "SalesDocumentItem_ExplicitPrizing", False}
        For Each amount In {"AmountBeforeDiscount", "Amount", "AmountDisplay", "AmountTax", "AmountDiscount", "Weight", "AmountCC", "AmountBC", "AmountTaxCC", "AmountTaxBC"}
            values.AddRange({"SalesDocumentItem_" & amount, 0D})
        Next
        Dim line = LoggedInPortal.OpenedItem(GetType(OblaTec.BusinessSuite.Sales.Documents.Items.Product), 1101, 50, values.ToArray())
        ' As OnCreate sets it for a line with sales properties.
        GetType(OblaTec.BusinessSuite.SalesPurchaseBase.Documents.Items.DocumentItemBase).GetField("m_Prefix", BindingFlags.NonPublic Or BindingFlags.Instance).SetValue(line, "Sales")
        Dim amounts = Function() {"AmountBeforeDiscount", "AmountDiscount", "Amount", "AmountTax", "AmountDisplay", "AmountBC"}.Select(Function(n) CDec(line.Properties("SalesDocumentItem_" & n).Value)).ToArray()

        ' 3 x 19.99 = 59.97, 10% discount 6.00 (5.997 rounded), 8.1% VAT on 53.97 = 4.37.
        line.Properties("SalesDocumentItem_DiscountPercent").Value = 10D
        Assert.Equal({59.97D, -6D, 53.97D, 4.37D, 53.97D, 53.97D}, amounts())
        ' An inclusive code takes the VAT out of the discounted amount: 53.97 / 108.1 x 8.1 = 4.04.
        line.Properties("SalesDocumentItem_Taxcode_ID").Value = 901L
        Assert.Equal({59.97D, -6D, 49.93D, 4.04D, 53.97D, 49.93D}, amounts())
    End Sub
End Class
