' Two business objects with custom behaviour. BankAccount stores IBAN and QR-IBAN unformatted and
' mirrors each into a Runtime_ string property that holds the formatted form. Edits to a runtime
' property are validated, reformatted in place, and written back to the stored property with the
' formatting cleared; that stored change then refreshes the runtime copy. The payment file type
' decides whether the batch-booking dimension is required, defaulted and editable. OnBeforeSave
' repeats the checks and throws BankAccountValidationException on the first failure. Currency
' exposes the calculator's base currency ID as a runtime property.
Imports OblaTec.BW2Browser.Infos
Imports Nortavex
Imports Nortavex.Business
Imports Nortavex.Business.Finance.Processing

Namespace Financials

    Public Class BankAccount
		Inherits BusinessSuiteBase

		''' <summary>
		''' Both services are resolved from ContainerFactory once per instance, when the field
		''' initializers run.
		''' </summary>
		Private ReadOnly ibanValidator As Finance.IProxyIbanValidator = ContainerFactory.GetItem(Of Finance.IProxyIbanValidator)()

		Private ReadOnly ibanFormatter As Finance.IIbanFormatter = ContainerFactory.GetItem(Of Finance.IIbanFormatter)()


		Protected Overrides Sub OnCreate()
            MyBase.OnCreate()
			Properties("BankAccount_ChargeProcessingMode").SetListItemsFromEnum(GetType(ChargeProcessingMode), "ChargeProcessingMode_")
			Properties("BankAccount_BookingDateProcessingMode").SetListItemsFromEnum(GetType(BookingDateProcessingMode), "BookingDateProcessingMode_")
			Properties.Add("Runtime_BankAccount_IBAN", BW2Browser.BusinessObjects.BusinessProperty.BusinessPropertyDataTypeEnum.tString, True, PropertyInfo.ContentType.ctNormal)
			Properties.Add("Runtime_BankAccount_QRIBAN", BW2Browser.BusinessObjects.BusinessProperty.BusinessPropertyDataTypeEnum.tString, True, PropertyInfo.ContentType.ctNormal)

			' Must follow the two Properties.Add calls, because SetFormattedIbans throws if a
			' Runtime_ counterpart is absent.
			SetFormattedIbans(New String() {"BankAccount_IBAN", "BankAccount_QRIBAN"})
        End Sub

		Private Sub SetFormattedIbans(ByVal propertyNames As IEnumerable(Of String))
			' The caller's SuppressPropertyChanged value is saved so the Finally block restores it
			' even if an exception is thrown.
			Dim previousSuppressPropertyChanged = SuppressPropertyChanged

			Try
				SuppressPropertyChanged = True

				For Each propertyName In propertyNames
					' A name is accepted only if both the stored property and its Runtime_
					' counterpart exist; otherwise an ArgumentException is raised.
					If Not Properties.Exists("Runtime_" & propertyName) OrElse Not Properties.Exists(propertyName) Then
						Throw New ArgumentException(NameOf(propertyName))
					End If

					SetFormattedIban(Properties("Runtime_" & propertyName), Properties(propertyName).ValueAsString)
				Next
			Finally
				SuppressPropertyChanged = previousSuppressPropertyChanged
			End Try
		End Sub

		Private Sub SetFormattedIban(ByVal prop As BW2Browser.BusinessObjects.BusinessProperty, ByVal iban As String)
			' Null or empty values are copied as they are, so the formatter only ever receives
			' non-empty text.
			If String.IsNullOrEmpty(iban) Then
				prop.Value = iban
			Else
				prop.Value = ibanFormatter.Format(iban)
			End If
		End Sub

        Protected Overrides Sub SetReadOnly()
            MyBase.SetReadOnly()
            If Not [ReadOnly] Then
                If Me.ID <> 0 Then 'not alloweed to change company and site other than for new bankaccount
                    Me.Properties("BankAccount_Company_ID").ReadOnly = True
                    Me.Properties("BankAccount_CompanySite_ID").ReadOnly = True
                End If
                ' A null type value converts to 0, which keeps the batch-booking field read-only
                ' unless the type is ISO 20022.
                Me.Properties("BankAccount_IsoBatchBooking_Dimension_ID").ReadOnly = _
                        If(CType(Me.Properties("BankAccount_PaymentFile_Type_Dimension_ID").Value, Long) = Constants.Finance.Dimensions.PaymentFileTypeIso20022.Id, False, True)
            End If
        End Sub

        Protected Overrides Sub OnPropertyValidate(ByVal sender As OblaTec.BW2Browser.BusinessObjects.BusinessProperty, ByRef NewValue As Object, ByRef cancel As Boolean)
            MyBase.OnPropertyValidate(sender, NewValue, cancel)

			Select Case sender.Name
				' NewValue is ByRef, so the formatted text replaces what the user typed;
				' validation runs on the raw input first, and empty input skips both steps.
				Case "Runtime_BankAccount_IBAN"
					OnIbanPropertyValidate(CStr(NewValue))
					If Not String.IsNullOrEmpty(CStr(NewValue)) Then
						NewValue = ibanFormatter.Format(CStr(NewValue))
					End If
				Case "Runtime_BankAccount_QRIBAN"
					OnQRIbanPropertyValidate(CStr(NewValue))
					If Not String.IsNullOrEmpty(CStr(NewValue)) Then
						NewValue = ibanFormatter.Format(CStr(NewValue))
					End If
				Case "BankAccount_DepSlipNumber1"
					Dim s As String = CType(NewValue, String)
					' This only shows a balloon and leaves cancel unset, so a wrong length is
					' still accepted here. For example, "12345" warns and "" does not;
					' OnBeforeSave enforces the rule.
					If s <> "" AndAlso s.Length <> 6 Then
						sender.FindControl.BalloonBox(GetCaptionByKey("ErrorFormat_BankAccount_DepSlipNumber1"), "", "msgbox4")
					End If
			End Select
		End Sub

		Private Sub OnIbanPropertyValidate(ByVal iban As String)
			If Not String.IsNullOrEmpty(iban) Then
				ExecuteAsInteractive(Of BW2Browser.IInteractive)(
					Sub(ByVal i As BW2Browser.IInteractive)
						Me.ibanValidator.ValidateIban(iban)
					End Sub
				)
			End If
		End Sub

		Private Sub OnQRIbanPropertyValidate(ByVal iban As String)
			If Not String.IsNullOrEmpty(iban) Then
				ExecuteAsInteractive(Of BW2Browser.IInteractive)(
					Sub(ByVal i As BW2Browser.IInteractive)
						Me.ibanValidator.ValidateQRIban(iban)
					End Sub
				)
			End If
		End Sub

		Protected Overrides Sub OnPropertyChanged(ByVal sender As OblaTec.BW2Browser.BusinessObjects.BusinessProperty, ByVal OldValue As Object)
			MyBase.OnPropertyChanged(sender, OldValue)

			Select Case sender.Name
				Case "BankAccount_PaymentFile_Type_Dimension_ID"
					' ISO 20022 makes batch booking required and defaults it to collective; any
					' other type clears both. SetReadOnly runs afterwards so editability matches
					' the new type.
					If CLng(sender.Value) = Constants.Finance.Dimensions.PaymentFileTypeIso20022.Id Then
						Properties("BankAccount_IsoBatchBooking_Dimension_ID").RequiresValue = True
						Properties("BankAccount_IsoBatchBooking_Dimension_ID").ManagedValue =
								   Constants.Finance.Dimensions.BatchBookingCollective.Id
					Else
						Properties("BankAccount_IsoBatchBooking_Dimension_ID").RequiresValue = False
						Properties("BankAccount_IsoBatchBooking_Dimension_ID").ManagedValue = Nothing
					End If
					SetReadOnly()
				Case "Runtime_BankAccount_IBAN"
					' Storing the cleared form raises the BankAccount_IBAN case below, which
					' rewrites this runtime property in formatted form inside SetFormattedIbans.
					Properties("BankAccount_IBAN").Value = ibanFormatter.ClearFormat(sender.ValueAsString)
				Case "Runtime_BankAccount_QRIBAN"
					Properties("BankAccount_QRIBAN").Value = ibanFormatter.ClearFormat(sender.ValueAsString)
				Case "BankAccount_IBAN", "BankAccount_QRIBAN"
					SetFormattedIbans({sender.Name})
			End Select
		End Sub

		''' <summary>
		''' Checks run in order: IBAN, IBAN required for ISO, QR-IBAN, BIC required for ISO, then
		''' deposit slip length. If the base sets Cancel, the ISO and slip checks are skipped, but
		''' IBAN and QR-IBAN validation still runs.
		''' </summary>
		Protected Overrides Sub OnBeforeSave(ByRef Cancel As Boolean)
			MyBase.OnBeforeSave(Cancel)

			Dim iban As String = CStr(Properties("BankAccount_IBAN").Value)
			If Not String.IsNullOrEmpty(iban) Then
				Try
					ibanValidator.ValidateIban(iban)
				Catch x As Exception
					' Any validator exception is rewrapped, keeping its message and adding the
					' field caption.
					Throw New BankAccountValidationException(x.Message, GetCaptionByKey("BankAccount_IBAN"))
				End Try
			End If
			If Not Cancel AndAlso CLng(Properties("BankAccount_PaymentFile_Type_Dimension_ID").Value) = Constants.Finance.Dimensions.PaymentFileTypeIso20022.Id AndAlso Properties("BankAccount_IBAN").IsEmpty Then
				'Error: IBAN is required if ISO 20022 file is used
				Throw New BankAccountValidationException("IncorrectIbanIso20022", "")
			End If

			Dim qrIBAN As String = Me.Properties("BankAccount_QRIBAN").ValueAsString
			If Not String.IsNullOrEmpty(qrIBAN) Then
				Try
					ibanValidator.ValidateQRIban(qrIBAN)
				Catch x As Exception
					Throw New BankAccountValidationException(x.Message, GetCaptionByKey("BankAccount_QRIBAN"))
				End Try
			End If
			If Not Cancel AndAlso CLng(Properties("BankAccount_PaymentFile_Type_Dimension_ID").Value) = Constants.Finance.Dimensions.PaymentFileTypeIso20022.Id AndAlso Properties("BankAccount_BankIdentifierCode").IsEmpty Then
				'Error: BankIdentifierCode is required if ISO 20022 file is used
				Throw New BankAccountValidationException("IncorrectBICIso20022", "")
			End If
			If Not Cancel Then
				Dim s As String = CStr(Properties("BankAccount_DepSlipNumber1").Value)
				If s <> "" AndAlso s.Length <> 6 Then
					Throw New BankAccountValidationException("ErrorFormat_BankAccount_DepSlipNumber1", GetCaptionByKey("BankAccount_DepSlipNumber1"))
				End If
			End If
        End Sub
        ''' <summary>
        ''' Accepts only three dash-separated parts, with a one-character last part and a middle
        ''' part of 1 to 6 characters. For example, "1-234-5" becomes "01", "000234" and "5", joined
        ''' as "010002345", and GetModulo10 of "01000234" must equal "5". A non-numeric first or
        ''' middle part makes CInt throw.
        ''' </summary>
        Private Function IsCorrectPostAccountNumber() As Boolean 'Eine schweizerisches (Post)Bankkonto-Nr. in der Schweiz hat das folgende Format XX-XXXXXX-K
            Dim retVal As Boolean = False 'XX = Filiale und XXXXXX = Konto nummer, K = Kontrollziffer
            Dim strAccountno As String = CType(Properties("BankAccount_Number").Value, String).Trim
            Dim strBBNumbers() As String = strAccountno.Split("-"c)
            If strBBNumbers.GetUpperBound(0) = 2 Then
                If strBBNumbers(2).Length = 1 AndAlso strBBNumbers(1).Length > 0 AndAlso strBBNumbers(1).Length < 7 Then
                    strBBNumbers(0) = Format(CInt(strBBNumbers(0)), "00")
                    strBBNumbers(1) = Format(CInt(strBBNumbers(1)), "000000")
                    strAccountno = strBBNumbers(0) & strBBNumbers(1) & strBBNumbers(2)
                    retVal = Nortavex.Common.Payments.CustomerCreditTransferInitiation.Helpers.CheckDigitHelper.GetModulo10(strAccountno.Substring(0, strAccountno.Length - 1)) = strAccountno.Substring(strAccountno.Length - 1, 1) 'Modulo 10 Prüfung
                End If
            End If

            Return retVal
        End Function
    End Class

	Public Class Currency
		Inherits BusinessSuiteBase

		Protected Overrides Sub OnCreate()
			MyBase.OnCreate()
			' ManagedValue is set from the base currency when the object is created, not looked up
			' again later.
			Properties.Add("Runtime_Base_Currency_ID", BW2Browser.BusinessObjects.BusinessProperty.BusinessPropertyDataTypeEnum.tID, True, PropertyInfo.ContentType.ctNormal).ManagedValue = Business.CurrencyCalculatorFactory.Instance.BaseCurrency.ID
		End Sub

	End Class

End Namespace
