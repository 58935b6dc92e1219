' QR payment detail on the IBAN base. It rejects account numbers that fail the validator's QR IBAN
' check, with the same interactive pattern as PaymentMethodIBAN but without BIC handling or
' normalization on save.
Namespace Financials.Creditors
    Public Class PaymentMethodQR
        Inherits PaymentMethodIBANBase

        Private ReadOnly ibanValidator As Nortavex.Business.Finance.IProxyIbanValidator

        Public Sub New()
            MyBase.New()
            Me.ibanValidator = Nortavex.ContainerFactory.GetItem(Of Nortavex.Business.Finance.IProxyIbanValidator)()
        End Sub

        Protected Overrides Sub OnPropertyValidate(sender As OblaTec.BW2Browser.BusinessObjects.BusinessProperty, ByRef NewValue As Object, ByRef cancel As Boolean)
            MyBase.OnPropertyValidate(sender, NewValue, cancel)
            If cancel Then Return
            Select Case sender.Name
                Case "AccountPaymentDetail_AccountNumber"
                    Try
                        If Not Me.SuppressSubRequests AndAlso NewValue IsNot Nothing Then
                            Dim isInvalid As Boolean = False
                            Dim iban As String = CStr(NewValue)
                            ' The flag is set before rethrowing, so the rejection reaches cancel
                            ' even though the outer Catch swallows the exception.
                            Me.ExecuteAsInteractive(Of OblaTec.BW2Browser.IInteractive)(
                                Sub(i)
                                    Try
                                        Me.ibanValidator.ValidateQRIban(iban)
                                    Catch ex As Exception
                                        isInvalid = True
                                        Throw ex
                                    End Try
                                End Sub, Nothing)
                            cancel = isInvalid
                        End If
                    Catch
                    End Try
            End Select
        End Sub

    End Class
End Namespace
