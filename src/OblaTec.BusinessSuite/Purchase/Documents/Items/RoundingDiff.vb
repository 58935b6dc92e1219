' Rounding-difference line for purchase documents. On create it is prefilled from a single product
' item looked up by GUID: that ID fills both product and variant, the code, tax code, financial
' account and cost unit come from the item's cached data, and quantity, prize dimension and unit
' factor are set to 1.
Imports OblaTec.BW2Browser.Tools
Imports OblaTec.BW2Browser.Infos
Imports OblaTec.BW2Browser.Controls
Imports OblaTec.BW2Global

Namespace Purchase.Documents.Items

Public Class RoundingDiff
    Inherits BusinessSuiteBase


#Region "Overridables"

    Protected Overrides Sub OnCreate()
        ' The base runs first, so these assignments are the values the line has when creation
        ' finishes.
        MyBase.OnCreate()
        Dim ProductVariantDefaultID As Long = Portal.GetItemIDbyGUID("82873266-8dba-4fe4-8624-aab871989ecc")
        Properties("PurchaseDocumentItem_Product_ID").Value = ProductVariantDefaultID
        Properties("PurchaseDocumentItem_ProductVariant_ID").Value = ProductVariantDefaultID
        Properties("PurchaseDocumentItem_ProductCode").Value = Portal.Cache.GetItemTextFormatted(ProductVariantDefaultID, "[{Product_Code}]")
        Properties("PurchaseDocumentItem_Taxcode_ID").Value = Portal.Cache.GetItemID(ProductVariantDefaultID, "[{ProductVariantPrize_Purchase_Taxcode_ID}]")
        Properties("PurchaseDocumentItem_FinancialAccount_ID").Value = Portal.Cache.GetItemID(ProductVariantDefaultID, "[{ProductVariantPrize_Purchase_FinancialAccount_ID}]")
        Properties("PurchaseDocumentItem_CostUnit_ID").Value = Portal.Cache.GetItemID(ProductVariantDefaultID, "[{ProductVariant_Purchase_CostUnit_ID}]")
        Properties("PurchaseDocumentItem_Quantity").Value = 1
        Properties("PurchaseDocumentItem_PrizeDimension").Value = 1
        Properties("PurchaseDocumentItem_UnitFactor").Value = 1
    End Sub

#End Region

End Class
End Namespace
