' Computes a calculated sales price from the average purchase price by adding logistics, overhead
' and profit. The results are written into runtime properties of the item.
Imports OblaTec.BW2Browser.BusinessObjects
Imports Nortavex.Business

Namespace Products

    Public Class ProductsSalesPriceCalculator

        Public Shared Sub RecalculatePrice(bi As BusinessItem)
            ' Items without a calculation scheme field are skipped entirely.
            If bi.Properties.Exists("ProductVariantCalculatedPrice_InventoryPriceCalculation_ID") Then

                Dim price As Decimal = 0

                'Check if calculation scheme is assigned
                Dim InventoryPriceCalculationID As Int64 = CType(bi.Properties("ProductVariantCalculatedPrice_InventoryPriceCalculation_ID").Value, Int64)
                ' A zero scheme ID or zero currency ID leaves all runtime values unchanged. The
                ' currency read from the cache fixes the rounding decimals.
                If InventoryPriceCalculationID Then
                    Dim currencyID As Int64 = bi.Portal.Cache.GetItemText(InventoryPriceCalculationID, "[{InventoryPriceCalculation_Currency_ID}]")
                    If currencyID Then
                        Dim averagePurchasePrice As Decimal = CType(bi.Properties("ProductVariantCalculatedPrice_AveragePurchasePrice").Value, Decimal)
                        Dim logisticCosts As Decimal = CType(bi.Properties("ProductVariantCalculatedPrice_LogisticsCosts").Value, Decimal)
                        Dim logisticCostsAsPercent As Decimal = CType(bi.Properties("ProductVariantCalculatedPrice_LogisticsCostsAsPercent").Value, Decimal)
                        ' The percentage applies only when no absolute logistics cost is set.
                        ' Example with 2 decimals: price 100 and 5% logistics gives 5.00, subtotal
                        ' 105. Then 10% overhead adds 10.50 for a total of 115.50, and 20% profit
                        ' adds 23.10 for a price of 138.60.
                        If logisticCosts = 0 AndAlso logisticCostsAsPercent > 0 Then
                            logisticCosts = Math.Round(averagePurchasePrice * logisticCostsAsPercent / 100, CurrencyCalculatorFactory.Instance.GetCurrency(currencyID).DecimalPlaces)
                        End If

                        'Runtime_ProductVariantCalculatedPrice_Subtotal
                        Dim subTotal As Decimal = averagePurchasePrice + logisticCosts
                        bi.Properties("Runtime_ProductVariantCalculatedPrice_Subtotal").ManagedValue = subTotal

                        'Runtime_ProductVariantCalculatedPrice_TotalCosts
                        Dim overheadFactor As Decimal = CType(bi.Properties("ProductVariantCalculatedPrice_OverheadFactor").Value, Decimal)
                        Dim total As Decimal = subTotal + Math.Round(subTotal * overheadFactor / 100, CurrencyCalculatorFactory.Instance.GetCurrency(currencyID).DecimalPlaces)
                        bi.Properties("Runtime_ProductVariantCalculatedPrice_TotalCosts").ManagedValue = total

                        'Runtime_ProductVariantCalculatedPrice_Price
                        Dim profitFactor As Decimal = CType(bi.Properties("ProductVariantCalculatedPrice_ProfitFactor").Value, Decimal)
                        price = total + Math.Round(total * profitFactor / 100, CurrencyCalculatorFactory.Instance.GetCurrency(currencyID).DecimalPlaces)
                        bi.Properties("Runtime_ProductVariantCalculatedPrice_Price").ManagedValue = price
                    End If
                End If

                ' This lock reads the stored logistics cost, not the value computed from the
                ' percentage. It applies even when no price was calculated.
                If CType(bi.Properties("ProductVariantCalculatedPrice_LogisticsCosts").Value, Decimal) > 0 Then
                    bi.Properties("ProductVariantCalculatedPrice_LogisticsCostsAsPercent").ReadOnly = True

                End If
            End If
        End Sub

    End Class


End Namespace
