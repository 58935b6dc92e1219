' Payment detail for IBAN account numbers. It validates a changed number through the injected
' validator, keeps the BIC field required only while no account number is set, and normalizes BIC
' and number before the base duplicate check runs on save.
Namespace Financials.Creditors
    Public Class PaymentMethodIBAN
        Inherits PaymentMethodIBANBase

        ''' <summary>
        ''' Resolved once in the constructor; AssertIbanValid is the only reader here and is
        ''' overridable, so subclasses can replace the check.
        ''' </summary>
        Protected ReadOnly ibanValidator As Nortavex.Business.Finance.IProxyIbanValidator

        Public Sub New()
            MyBase.New()
            Me.ibanValidator = Nortavex.ContainerFactory.GetItem(Of Nortavex.Business.Finance.IProxyIbanValidator)()
        End Sub

        Protected Overrides Sub OnLayout()
            MyBase.OnLayout()
            ' Run on layout and again whenever the account number changes, so the BIC requirement
            ' follows the number.
            SetSwiftBIC()
        End Sub


        Protected Overrides Sub OnPropertyChanged(sender As OblaTec.BW2Browser.BusinessObjects.BusinessProperty, OldValue As Object)
            MyBase.OnPropertyChanged(sender, OldValue)

            Select Case sender.Name
                Case "AccountPaymentDetail_AccountNumber"
                    SetSwiftBIC()

            End Select
        End Sub

        ''' <summary>
        ''' Both branches leave the BIC editable; only whether it is required changes. An empty
        ''' account number makes it required, any number makes it optional.
        ''' </summary>
        Private Sub SetSwiftBIC()
            If Me.Properties("AccountPaymentDetail_AccountNumber").IsEmpty Then
                Me.Properties("AccountPaymentDetail_BankIdentifierCode").RequiresValue = True
                Me.Properties("AccountPaymentDetail_BankIdentifierCode").ReadOnly = False
            Else
                Me.Properties("AccountPaymentDetail_BankIdentifierCode").RequiresValue = False
                Me.Properties("AccountPaymentDetail_BankIdentifierCode").ReadOnly = False
            End If
        End Sub

        Protected Overrides Sub OnPropertyValidate(sender As OblaTec.BW2Browser.BusinessObjects.BusinessProperty, ByRef NewValue As Object, ByRef cancel As Boolean)
            MyBase.OnPropertyValidate(sender, NewValue, cancel)
            If cancel Then Return
            Select Case sender.Name
                Case "AccountPaymentDetail_AccountNumber"
                    Try
                        ' Validation is skipped while sub-requests are suppressed or when the new
                        ' value is Nothing.
                        If Not Me.SuppressSubRequests AndAlso NewValue IsNot Nothing Then
                            Dim isInvalid As Boolean = False
                            Dim iban As String = CStr(NewValue)
                            ' The lambda sets isInvalid before rethrowing, so the result survives
                            ' even though the outer empty Catch swallows whatever comes out of
                            ' ExecuteAsInteractive.
                            Me.ExecuteAsInteractive(Of OblaTec.BW2Browser.IInteractive)(
                                Sub(i)
                                    Try
                                        AssertIbanValid(iban)
                                    Catch ex As Exception
                                        isInvalid = True
                                        Throw ex
                                    End Try
                                End Sub, Nothing)
                            ' A failed check reaches the caller only through cancel, which rejects
                            ' the new value.
                            cancel = isInvalid
                        End If
                    Catch
                    End Try
            End Select
        End Sub

        Protected Overridable Sub AssertIbanValid(iban As String)
            Me.ibanValidator.ValidateIban(iban)
        End Sub

        Protected Overrides Sub OnBeforeSave(ByRef Cancel As Boolean)
            ' The BIC is normalized before saving, before the base checks, so the duplicate check
            ' compares the account number as it is stored. The account number has spaces removed
            ' and is upper-cased with invariant culture, e.g. "ab12 34" becomes "AB1234".
            Dim bicProperty = Me.Properties("AccountPaymentDetail_BankIdentifierCode")
            bicProperty.Value = Nortavex.Business.FinancialMessages.CheckDigitFunctions.FormatBIC(CStr(bicProperty.Value))

            Dim accountNumber = Me.Properties("AccountPaymentDetail_AccountNumber")
            ' An empty account number is left as it is.
            If Not accountNumber.IsEmpty Then
                accountNumber.Value = CStr(accountNumber.Value).Replace(" ", "").ToUpper(Globalization.CultureInfo.InvariantCulture)
            End If

            MyBase.OnBeforeSave(Cancel)
        End Sub

    End Class
End Namespace
