' A payment method item that is read-only from the moment it is created and refuses every save by
' cancelling it and throwing a cancellation exception.
Namespace Financials.Creditors

    Public Class PaymentMethodDisabled
        Inherits BusinessSuiteBase

        Protected Overrides Sub OnCreate()
            MyBase.OnCreate()
            [ReadOnly] = True
        End Sub

        Protected Overrides Sub OnBeforeSave(ByRef Cancel As Boolean)
            MyBase.OnBeforeSave(Cancel)
            Cancel = True
            Throw New BW2Browser.BusinessObjects.BW2CancelledException("Disabled", Nothing)
        End Sub

    End Class

End Namespace
