' Provides two shared actions that set one field to the same value on every selected payment order
' item: the payment date or the currency rate. Each action opens the first selected item read-only
' to seed a prompt and closes it. Unless the prompt returns its sentinel minimum, it then opens
' each selected item for write, sets the field through ManagedValue and saves it. Prefix chooses
' which property family is edited. Exceptions are only logged.
Imports OblaTec.BW2Browser

Namespace SalesPurchaseBase
    Public MustInherit Class PaymentOrderItemBase
        Inherits BusinessSuiteBase

        Public Shared Sub ChangePaymentDate(ByVal aci As OblaTec.BW2Browser.BusinessObjects.ActionCallerInfo, ByVal Prefix As String)
            Dim iaSource As OblaTec.BW2Browser.BusinessObjects.BusinessItem = Nothing
            Try

                ' The first selected ID supplies the prompt's default. An empty range throws here
                ' and the error is only logged.
                Dim sourceID As Int64 = aci.RelatedItemIDRange(0)

                iaSource = Portal.CurrentInstance.OpenItem(sourceID, OblaTec.BW2Browser.BusinessObjects.BusinessItem.OpenStyle.OpenReadOnly, Nothing)
                Dim defaultPaymentDate As Date = iaSource.Properties(Prefix & "PaymentOrderItem_PaymentDate").Value
                Dim paymentDate As Date = OblaTec.BW2Browser.Application.InputDate(iaSource, "Date", defaultPaymentDate, Date.MinValue, Date.MaxValue, "Prime", "msgbox2", Nothing)
                iaSource.Close()
                ' A Date.MinValue result ends the action before any item is written.
                If paymentDate = Date.MinValue Then Return
                For Each paymentOrderItemID As Int64 In aci.RelatedItemIDRange
                    iaSource = Portal.CurrentInstance.OpenItem(paymentOrderItemID, OblaTec.BW2Browser.BusinessObjects.BusinessItem.OpenStyle.OpenForWrite, Nothing)
                    iaSource.Properties(Prefix & "PaymentOrderItem_PaymentDate").ManagedValue = paymentDate
                    iaSource.SaveAndClose()
                Next
            Catch ex As Exception
                Portal.CurrentInstance.Trace.Log(ex, Nothing)
            Finally
                ' If a write fails between OpenItem and SaveAndClose, this closes that item
                ' unsaved. Items saved earlier in the loop keep the new value.
                If iaSource IsNot Nothing AndAlso Not iaSource.IsClosed Then
                    iaSource.Close()
                End If
            End Try
        End Sub

        Public Shared Sub ChangeExchangeRate(ByVal aci As OblaTec.BW2Browser.BusinessObjects.ActionCallerInfo, ByVal Prefix As String)
            Dim iaSource As OblaTec.BW2Browser.BusinessObjects.BusinessItem = Nothing
            Try

                Dim sourceID As Int64 = aci.RelatedItemIDRange(0)

                iaSource = Portal.CurrentInstance.OpenItem(sourceID, OblaTec.BW2Browser.BusinessObjects.BusinessItem.OpenStyle.OpenReadOnly, Nothing)
                Dim exchangeRate As Decimal = 1
                ' Only a single selection seeds the prompt from the stored rate. With several
                ' items the default stays 1. A stored rate of 0 is also shown as 1.
                If aci.RelatedItemIDRange.Count() = 1 Then
                    exchangeRate = iaSource.Properties(Prefix & "PaymentOrderItem_CurrencyRate").Value
                    If exchangeRate = 0 Then exchangeRate = 1
                End If
                Dim finalExchangeRate As Decimal = OblaTec.BW2Browser.Application.InputDecimal(iaSource, "Exchange rate", exchangeRate, 0, Decimal.MaxValue, "Prime", "msgbox2", Nothing)

                iaSource.Close()
                ' The prompt accepts 0 upward, so Decimal.MinValue serves as the no-change result
                ' and skips every write.
                If finalExchangeRate = Decimal.MinValue Then Return
                For Each paymentOrderItemID As Int64 In aci.RelatedItemIDRange
                    iaSource = Portal.CurrentInstance.OpenItem(paymentOrderItemID, OblaTec.BW2Browser.BusinessObjects.BusinessItem.OpenStyle.OpenForWrite, Nothing)
                    iaSource.Properties(Prefix & "PaymentOrderItem_CurrencyRate").ManagedValue = finalExchangeRate
                    iaSource.SaveAndClose()
                Next
            Catch ex As Exception
                Portal.CurrentInstance.Trace.Log(ex, Nothing)
            Finally
                If iaSource IsNot Nothing AndAlso Not iaSource.IsClosed Then
                    iaSource.Close()
                End If
            End Try
        End Sub
    End Class
End Namespace
