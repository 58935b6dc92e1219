' Sales report data binders and formatting. DataSalesDocumentsSubreport narrows a sales-document
' subreport to the parent account or contact. DataSwissQRCodeReport turns one invoice row into the
' QR payment data and formatted text columns. SwissQRCodeReport then reads those columns through
' the shared constants while the Detail section is formatted. It shows placeholder images for a
' missing amount or debtor, and it hides the additional information block and moves the fields
' below it up. The data binder must run first, because the formatter reads the columns it creates.
Imports System
Imports Nortavex
Imports Nortavex.Business
Imports Nortavex.Business.Common
Imports Nortavex.Business.Common.Text
Imports OblaTec.BW2Browser
Imports Nortavex.BW2Global
Imports OblaTec.BW2Global
Imports Nortavex.Multimedia
Imports Nortavex.Common.Payments.CustomerCreditTransferInitiation.Helpers
Imports System.Text
Imports GrapeCity.ActiveReports.Interfaces.Core.Document
Imports GrapeCity.ActiveReports.Interfaces.Core.Detail

Namespace Reports.ActiveReport.Reports.Sales


#Region "Sales Documents SubReport with tracking"

  Public Class DataSalesDocumentsSubreport
    Inherits DataBinder

    ''' <summary>
    ''' Changes SQLDetail only when the report runs as a subreport with a detail query. The field
    ''' name behind the subquery data field decides which sales document column is compared with the
    ''' [{ReportSubQuery}] token.
    ''' </summary>
    Protected Overrides Sub OnGettingSQL()
      ' Is this a subreport and is there a standard SQL master to manipulate?
      If ReportEngine.IsSubReport AndAlso SQLDetail <> "" Then
        Dim SubQueryPropName As String
        SubQueryPropName = GetDataFieldStructure(ReportEngine.SubReportProperties.SubQueryDataField).FieldName
        If SubQueryPropName <> "" Then
          ' A field named "Account_ID" or ending in "_Account_ID" filters by account. One named
          ' "AccountContact_ID" or ending in "_AccountContact_ID" filters by contact.
          ' "X_AccountContact_ID" does not end in "_Account_ID", so the two tests never overlap.
          If SubQueryPropName = "Account_ID" OrElse SubQueryPropName.EndsWith("_Account_ID") Then
            SQLDetail &= " AND SalesDocument_Account_ID = [{ReportSubQuery}]"
          ElseIf SubQueryPropName = "AccountContact_ID" OrElse SubQueryPropName.EndsWith("_AccountContact_ID") Then
            SQLDetail &= " AND SalesDocument_AccountContact_ID = [{ReportSubQuery}]"
          Else
            ' Any other field name is refused rather than returning sales documents that are not
            ' filtered.
            Throw New ArgumentException("Unsupported SubQueryPropName")
          End If
          ' ORDER BY goes last, after the added condition, so results come in BOID order. It is
          ' only added when a field name was found.
          SQLDetail &= Environment.NewLine & "ORDER BY SalesDocument_BOID"

        End If
      End If
    End Sub

  End Class

#End Region


#Region "Swiss QR-Code report"

  ''' <summary>
  ''' Replaces empty report values in swiss qr-code payment part section.
  ''' </summary>
  Public Class SwissQRCodeReport
    Inherits ReportBase

    Public Sub New(ByVal R As ReportEngine)
      MyBase.New(R)
    End Sub

    ''' <summary>
    ''' Only the Detail section is adjusted. Each control is looked up by name and skipped if the
    ''' layout does not contain it.
    ''' </summary>
    Protected Overrides Sub OnFormat(ByVal Section As ARSections.ARSection)
      MyBase.OnFormat(Section)

      If Section.Name = "Detail" Then
        ' A zero total counts as "no amount". The data binder also stores zero when a discount
        ' applies, so the empty-amount images show in that case too.
        Dim emptyAmount = TableMaster.GetValueAsDecimal(0, DataSwissQRCodeReport.AmountTotalColumnName) = 0
        Dim emptyDebtor = String.IsNullOrEmpty(TableMaster.GetValueAsString(0, DataSwissQRCodeReport.DebtorAddressColumnName))

        Dim imgEmptyAmount As ARControls.ARControl = Section.Controls.Item("imgEmptyAmount")
        If imgEmptyAmount IsNot Nothing Then
          imgEmptyAmount.Visible = emptyAmount
        End If

        Dim imgEmptyAmount2 As ARControls.ARControl = Section.Controls.Item("imgEmptyAmount2")
        If imgEmptyAmount2 IsNot Nothing Then
          imgEmptyAmount2.Visible = emptyAmount
        End If

        Dim imgEmptyDebtor As ARControls.ARControl = Section.Controls.Item("imgEmptyDebtor")
        If imgEmptyDebtor IsNot Nothing Then
          imgEmptyDebtor.Visible = emptyDebtor
        End If

        Dim imgEmptyDebtor2 As ARControls.ARControl = Section.Controls.Item("imgEmptyDebtor2")
        If imgEmptyDebtor2 IsNot Nothing Then
          imgEmptyDebtor2.Visible = emptyDebtor
        End If

        If emptyDebtor Then
          Dim sectionControls As ARControls = Section.Controls
          For i As Integer = 0 To sectionControls.Count - 1
            Dim ctr As ARControls.ARControl = sectionControls(i)
            If String.Equals(ctr?.DataField, "R_QRBillPayment_PayableBy", StringComparison.InvariantCultureIgnoreCase) Then
              ' With no debtor, controls bound to R_QRBillPayment_PayableBy get the translated
              ' caption of "R_QRBillPayment_PayableBy_Empty" instead. The language number is
              ' padded to two digits, so 1 becomes "01".
              ctr.Text = ReportEngine.Portal.Translation.GetFieldCaption("R_QRBillPayment_PayableBy_Empty", ReportEngine.LanguageNumber.ToString("00"), Nothing)
            End If
          Next
        End If

        ' With no additional information, its label and text box are hidden. The "payable by"
        ' label, its text box and the empty-debtor image take over their Top positions to close
        ' the gap.
        If String.IsNullOrEmpty(TableMaster.GetValueAsString(0, DataSwissQRCodeReport.AdditionalInformationColumnName)) Then
          Dim labelAdditionalInformation As ARControls.ARControl = Section.Controls.Item("Label_AdditionalInformation")
          If labelAdditionalInformation IsNot Nothing Then
            labelAdditionalInformation.Visible = False
          End If

          Dim textBoxAdditionalInformation As ARControls.ARControl = Section.Controls.Item("TextBox_AdditionalInformation")
          If textBoxAdditionalInformation IsNot Nothing Then
            textBoxAdditionalInformation.Visible = False
          End If

          Dim labelPayableBy As ARControls.ARControl = Section.Controls.Item("Label_PayableBy")
          Dim textBoxPayableBy As ARControls.ARControl = Section.Controls.Item("TextBox_PayableBy")
          If labelPayableBy IsNot Nothing AndAlso labelAdditionalInformation IsNot Nothing Then
            labelPayableBy.Top = labelAdditionalInformation.Top
          End If
          If textBoxPayableBy IsNot Nothing AndAlso textBoxAdditionalInformation IsNot Nothing Then
            textBoxPayableBy.Top = textBoxAdditionalInformation.Top
          End If

          If imgEmptyDebtor IsNot Nothing AndAlso textBoxAdditionalInformation IsNot Nothing Then
            imgEmptyDebtor.Top = textBoxAdditionalInformation.Top
          End If
        End If

      End If
    End Sub
  End Class

  Public Class DataSwissQRCodeReport
    Inherits DataBinder
    ''' <summary>
    ''' Public column names, shared with SwissQRCodeReport so the formatter reads the same columns
    ''' this binder fills.
    ''' </summary>
    Public Const QRCodeColumnName As String = "RuntimeQRCodeInfo"
    Public Const CreditorAddressColumnName As String = "RuntimeInformationCreditorAddress"
    Public Const FinalCreditorAddressColumnName As String = "RuntimeInformationFinalCreditorAddress"
    Public Const ReferenceNumberColumnName As String = "RuntimeInformationReferenceNumber"
    Public Const AdditionalInformationColumnName As String = "RuntimeInformationAdditionalInformation"
    Public Const DebtorAddressColumnName As String = "RuntimeInformationDebtorAddress"
    Public Const AmountTotalColumnName As String = "RuntimeAmountTotal"
    ''' <summary>
    ''' The string-typed runtime columns. The amount total is left out because it is added as a
    ''' decimal column below.
    ''' </summary>
    Private Shared ReadOnly RuntimeColumns As String() = New String() {QRCodeColumnName, CreditorAddressColumnName, FinalCreditorAddressColumnName,
                                                              ReferenceNumberColumnName, AdditionalInformationColumnName, DebtorAddressColumnName}

    Protected Overrides Sub OnAfterGetData()
      MyBase.OnAfterGetData()

      For Each runtimeColumn As String In RuntimeColumns
        If Not TableMaster.Columns.Exists(runtimeColumn) Then
          TableMaster.Columns.Add(runtimeColumn, DataTypeEnum.tString)
        End If
      Next

      If Not TableMaster.Columns.Exists(AmountTotalColumnName) Then
        TableMaster.Columns.Add(AmountTotalColumnName, DataTypeEnum.tDecimal)
      End If

      ' The columns are added before this check, so controls bound to them still find them when
      ' there is no row.
      If TableMaster.RowCount = 0 Then
        Return
      End If

      ' The QR payment part describes one invoice, so more than one row is an error.
      If TableMaster.RowCount > 1 Then
        Throw New ArgumentException("SwissQRCode requires one table row")
      End If

      Dim invoiceInfo As New Business.QRCode.Invoice.InvoiceInfo()

      'Creditor/Receiver info
      Dim creditorIban As String = CStr(TableMaster.GetValue(0, "BankAccount_QRIBAN"))
      ' Spaces are removed only for the QR data. The unmodified IBAN is later passed on to be
      ' formatted for the printed "payable to" text.
      invoiceInfo.Iban = creditorIban.Replace(" ", String.Empty)

      Dim creditorName As String = GetAccountName(TableMaster.GetValueAsString(0, "Creditor_Account_FirstName"),
                                                  TableMaster.GetValueAsString(0, "Creditor_Account_LastName"))
      Dim creditorCountry As Int64 = TableMaster.GetValueAsInt64(0, "Creditor_Account_Country_Dimension_ID")

      Dim creditorAddress As New PostalAddress
      With creditorAddress
        .Street = TableMaster.GetValueAsString(0, "Creditor_Account_Street")
        .HouseNumber = TableMaster.GetValueAsString(0, "Creditor_Account_HouseNumber")
        .PostalCode = TableMaster.GetValueAsString(0, "Creditor_Account_Postalcode")
        .City = TableMaster.GetValueAsString(0, "Creditor_Account_City")
        ' A country ID of 0 gives an empty country code, which also stops QRPostalAddressFormatter
        ' from adding a prefix to the postal codes.
        .CountryCode = If(creditorCountry = 0, String.Empty, ReportEngine.Portal.Cache.GetItemTextShort(creditorCountry))
        .POBoxPostalCode = TableMaster.GetValueAsString(0, "Creditor_Account_POBox_PostalCode")
        .POBoxCity = TableMaster.GetValueAsString(0, "Creditor_Account_POBox_City")
        .Recipient = New PostalRecipient() With {.Company = creditorName}
      End With

      invoiceInfo.Creditor = New Business.QRCode.Invoice.AccountInfo With {.Name = creditorName, .PostalAddress = creditorAddress}

      Dim discountDays As Integer = CInt(TableMaster.GetValue(0, "PaymentCondition_DiscountDays"))
      ' When this registry setting is on, discount days are treated as 0, so the full total stays
      ' in the QR data even if the payment condition has a discount.
      If Constants.Finance.Registry.UseTotalAmountForDebtorInvoiceWithDiscount.Value Then
        discountDays = 0
      End If

      'Amount info
      invoiceInfo.Amount = GetAmountInfo(currencyId:=CLng(TableMaster.GetValue(0, "SalesDocument_Currency_ID")),
                                         discountDays:=discountDays,
                                         amount:=CDec(TableMaster.GetValue(0, "SalesDocument_AmountTotal")))


      'Debtor/UltimateDebtor info
      Dim debtorName As String = GetAccountName(TableMaster.GetValueAsString(0, "Debtor_Account_FirstName"),
                                                TableMaster.GetValueAsString(0, "Debtor_Account_LastName"))
      Dim debtorCountry As Int64 = TableMaster.GetValueAsInt64(0, "Debtor_Account_Country_Dimension_ID")

      Dim debtorAddress As New PostalAddress
      With debtorAddress
        .Street = TableMaster.GetValueAsString(0, "Debtor_Account_Street")
        .HouseNumber = TableMaster.GetValueAsString(0, "Debtor_Account_HouseNumber")
        .PostalCode = TableMaster.GetValueAsString(0, "Debtor_Account_Postalcode")
        .City = TableMaster.GetValueAsString(0, "Debtor_Account_City")
        .CountryCode = If(debtorCountry = 0, String.Empty, ReportEngine.Portal.Cache.GetItemTextShort(debtorCountry))
        .POBoxPostalCode = TableMaster.GetValueAsString(0, "Debtor_Account_POBox_PostalCode")
        .POBoxCity = TableMaster.GetValueAsString(0, "Debtor_Account_POBox_City")
        .Recipient = New PostalRecipient() With {.Company = debtorName}
      End With

      invoiceInfo.UltimateDebtor = New Business.QRCode.Invoice.AccountInfo With {.Name = debtorName, .PostalAddress = debtorAddress}

      'Payment reference info (invoice's number)
      invoiceInfo.Reference = GetPaymentReferenceInfo(isrIdentification:=CStr(TableMaster.GetValue(0, "BankAccount_DepSlipNumber1")),
                                                      additionalReference:=CStr(TableMaster.GetValue(0, "SalesDocument_AdditionalReference")),
                                                      salesDocumentId:=CLng(TableMaster.GetValue(0, "SalesDocument_ID")))

      'Additional info
      invoiceInfo.Information = TableMaster.GetValueAsString(0, "SalesDocument_PaymentReason")

      'Convert invoice info to QR-Code data
      Dim invoiceConverter = ContainerFactory.GetItem(Of Business.QRCode.Invoice.IInvoiceQRCodeConverter)(Nothing)

      ' The converter returns the QR payload as separate lines, which are joined with newlines
      ' into one string for the QR-code column.
      Dim epcData As String = String.Join(Environment.NewLine, invoiceConverter.To(invoiceInfo))
      Dim postalAddressFormatter = New QRPostalAddressFormatter()

      'Fill the table with QR-Code and formatted data
      TableMaster.SetValue(0, QRCodeColumnName, epcData)
      TableMaster.SetValue(0, CreditorAddressColumnName, GetPayableToInfo(postalAddressFormatter.Format(invoiceInfo.Creditor.PostalAddress), creditorIban))
      ' There is no final creditor, so this column is always empty.
      TableMaster.SetValue(0, FinalCreditorAddressColumnName, String.Empty)
      ' Shows the reference number in groups of five, counted from the right.
      TableMaster.SetValue(0, ReferenceNumberColumnName, FormatQrReference(invoiceInfo.Reference.Number))
      TableMaster.SetValue(0, AdditionalInformationColumnName, invoiceInfo.Information)
      TableMaster.SetValue(0, DebtorAddressColumnName, postalAddressFormatter.Format(invoiceInfo.UltimateDebtor.PostalAddress))
      ' Stores the amount actually used, so the report's zero test matches the QR data, including
      ' the discount case where it is 0.
      TableMaster.SetValue(0, AmountTotalColumnName, invoiceInfo.Amount.Value)
    End Sub

    ''' <summary>
    ''' Returns the formatted IBAN on the first line and the creditor address below it, or only the
    ''' address when there is no IBAN.
    ''' </summary>
    Private Function GetPayableToInfo(creditorAddress As String, iban As String) As String
      If String.IsNullOrEmpty(iban) Then
        Return creditorAddress
      End If

      Dim ibanFormatter = ContainerFactory.GetItem(Of Business.Finance.IIbanFormatter)(Nothing)
      Dim formattedBy As String = String.Empty
      If Not String.IsNullOrEmpty(iban) Then
        formattedBy = ibanFormatter.Format(iban)
      End If
      Return formattedBy & Environment.NewLine & creditorAddress
    End Function

    ''' <summary>
    ''' Uses the last name alone when the first name is empty, and otherwise "first last" with a
    ''' single space.
    ''' </summary>
    Private Function GetAccountName(firstName As String, lastName As String) As String
      If String.IsNullOrEmpty(firstName) Then
        Return lastName
      End If

      Return firstName & " " & lastName
    End Function

    ''' <summary>
    ''' The currency code comes from the currency ID, upper-cased with the invariant culture. Any
    ''' non-zero discount period leaves the amount at 0 instead of the document total.
    ''' </summary>
    Private Function GetAmountInfo(currencyId As Int64, discountDays As Integer, amount As Decimal) As Business.QRCode.Invoice.AmountInfo
      Dim amountInfo As New Business.QRCode.Invoice.AmountInfo
      amountInfo.CurrencyCode = CurrencyCalculatorFactory.Instance.GetCurrency(currencyId).Code.ToUpper(Globalization.CultureInfo.InvariantCulture)
      amountInfo.Value = amount

      If discountDays = 0 Then
      Else
        amountInfo.Value = 0
      End If

      Return amountInfo
    End Function

    Private Function GetPaymentReferenceInfo(isrIdentification As String, additionalReference As String, salesDocumentId As Int64) As Business.QRCode.Invoice.PaymentReferenceInfo
      ' The reference is the short ISR code line built from the bank's deposit slip number, the
      ' additional reference and the document ID, with its spaces removed.
      Return New Business.QRCode.Invoice.PaymentReferenceInfo With {.IsCreditor = False, .Number = IsrFormatHelper.GetIsrCodeLineShort(isrIdentification, additionalReference, salesDocumentId).Replace(" ", "")}
    End Function

    ''' <summary>
    ''' Throws ArgumentNullException for null or empty input. Otherwise removes spaces and groups
    ''' the characters in fives from the right end. For example, "1234567" becomes "12 34567", and
    ''' 27 characters give a group of 2 followed by five groups of 5.
    ''' </summary>
    Public Function FormatQrReference(ByVal source As String) As String
      If String.IsNullOrEmpty(source) Then
        Throw New ArgumentNullException("source")
      End If

      source = source.Replace(" ", String.Empty)
      Dim sb = New StringBuilder()

      For i = 0 To source.Length - 1
        Dim c As Char = source.Chars(i)
        sb.Append(c)

        ' A space follows each character whose number of remaining characters is a multiple of
        ' five. This includes the last character, where zero remain.
        If (((source.Length - 1) - i) Mod 5) = 0 Then
          sb.Append(" "c)
        End If
      Next

      ' Removes the space added after the last character.
      Return sb.ToString().TrimEnd()
    End Function

    ''' <summary>
    ''' Wraps the standard postal address formatter. When a country code is known, it adds that code
    ''' to the postal codes, so "CH" and "8000" become "CH-8000".
    ''' </summary>
    Private Class QRPostalAddressFormatter
      Private ReadOnly postalAddressFormatter As IPostalAddressFormatter = New PostalAddressFormatter()

      Public Function Format(postalAddress As PostalAddress) As String
        Dim postalCode = postalAddress.PostalCode
        Dim pobPostalCode = postalAddress.POBoxPostalCode
        If Not String.IsNullOrEmpty(postalAddress.CountryCode) Then
          If Not String.IsNullOrEmpty(postalCode) Then
            postalCode = $"{postalAddress.CountryCode}-{postalCode}"
          End If

          If Not String.IsNullOrEmpty(pobPostalCode) Then
            pobPostalCode = $"{postalAddress.CountryCode}-{pobPostalCode}"
          End If
        End If
        ' Formats a copy of the address with the prefixed codes, passing False as the formatter's
        ' second argument.
        Return postalAddressFormatter.Format(New Business.Common.PostalAddress(postalAddress) With {.PostalCode = postalCode, .POBoxPostalCode = pobPostalCode}, False)
      End Function
    End Class
  End Class
#End Region
End Namespace
