' Limits IBAN payment methods to SEPA: after the base IBAN check passes, an IBAN for which
' IbanUtils returns no country codes is rejected with the SepaWrongIban message.
Imports Nortavex
Imports Nortavex.Business.Finance.Messages.Utils

Namespace Financials.Creditors

    Public Class PaymentMethodSepa
        Inherits PaymentMethodIBAN

        Protected Overrides Sub AssertIbanValid(iban As String)
            MyBase.AssertIbanValid(iban)

            Dim countryCodes As String() = IbanUtils.GetIbanCountryCodes(iban)
            If (countryCodes Is Nothing OrElse countryCodes.Length = 0) Then
                Throw New LocalizableException("SepaWrongIban")
            End If
        End Sub

    End Class
End Namespace
