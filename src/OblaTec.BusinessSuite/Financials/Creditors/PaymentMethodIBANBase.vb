' Abstract base that pairs the stored account number with a runtime display property holding the
' formatted IBAN. An edit to the display property is stripped of formatting and stored as the
' account number. An edit to the account number reformats the display. SetFormattedIban writes
' with change notifications suppressed, so the two handlers do not set each other off in a loop.
Imports OblaTec.BW2Browser.BusinessObjects

Namespace Financials.Creditors
    Public MustInherit Class PaymentMethodIBANBase
        Inherits OblaTec.BusinessSuite.Financials.Creditors.PaymentMethodBase

        Private ReadOnly ibanFormatter As Nortavex.Business.Finance.IIbanFormatter

        Protected Sub New()
            MyBase.New()
            Me.ibanFormatter = Nortavex.ContainerFactory.GetItem(Of Nortavex.Business.Finance.IIbanFormatter)()
        End Sub

        Protected Overrides Sub OnCreate()
            MyBase.OnCreate()

            ' The runtime property must exist before SetFormattedIban runs, since that method
            ' throws for a missing target.
            Me.Properties.Add("Runtime_AccountPaymentDetail_IBAN", BusinessProperty.BusinessPropertyDataTypeEnum.tString, True, OblaTec.BW2Browser.Infos.PropertyInfo.ContentType.ctNormal, 0)
            SetFormattedIban("AccountPaymentDetail_AccountNumber", "Runtime_AccountPaymentDetail_IBAN")
        End Sub

        Protected Overrides Sub OnPropertyChanged(sender As BusinessProperty, ByVal OldValue As Object)
            MyBase.OnPropertyChanged(sender, OldValue)

            Select Case sender.Name
                Case "Runtime_AccountPaymentDetail_IBAN"
                    ' Returns without reformatting the display, which keeps the text as the user
                    ' typed it.
                    Properties("AccountPaymentDetail_AccountNumber").Value = Me.ibanFormatter.ClearFormat(sender.ValueAsString)
                    Return

                ' Falls through to the reformat after the Select; all other properties return.
                Case "AccountPaymentDetail_AccountNumber"

                Case Else
                    Return

            End Select

            SetFormattedIban("AccountPaymentDetail_AccountNumber", "Runtime_AccountPaymentDetail_IBAN")
        End Sub

        Private Sub SetFormattedIban(sourcePropertyName As String, targetPropertyName As String)
            ' The earlier suppression flag is restored in Finally, so an outer suppression is not
            ' lifted by this call, even on error.
            Dim isSuppressed = Me.SuppressPropertyChanged
            Try
                Me.SuppressPropertyChanged = True

                If Not Me.Properties.Exists(sourcePropertyName) Then Throw New ArgumentException("sourcePropertyName")
                If Not Me.Properties.Exists(targetPropertyName) Then Throw New ArgumentException("targetPropertyName")

                Dim iban = Me.Properties(sourcePropertyName).ValueAsString
                ' Null or empty numbers skip the formatter, and the target is set to that same
                ' value.
                If Not String.IsNullOrEmpty(iban) Then
                    iban = Me.ibanFormatter.Format(iban)
                End If
                Me.Properties(targetPropertyName).Value = iban
            Finally
                Me.SuppressPropertyChanged = isSuppressed
            End Try
        End Sub
    End Class
End Namespace
