' Extends the invoice data with string columns for a payment slip: code lines, a formatted member
' code, the amount split at the decimal point, company address lines and an optional free text.
' OnAfterAddDataFields registers these names as empty master fields. OnAfterGetData then adds
' matching columns to the loaded master table and fills them from its first row. The code lines
' come from IsrFormatHelper, built from the bank account deposit slip number, the additional
' reference, the total amount, the document ID and the discount days.
Imports OblaTec.BusinessSuite.Reports.ActiveReport




Namespace Reports.ActiveReport.Reports.Sales

Public Class DataESRReport
  Inherits DataInvoiceReport


  Public Sub New()

  End Sub


  ''' <summary>
  ''' Calling the base first keeps every inherited field. The ten Runtime fields are then added with
  ''' empty defaults.
  ''' </summary>
  Protected Overrides Sub OnAfterAddDataFields()
    MyBase.OnAfterAddDataFields()


    'Set container fields if not exists(for autom-SMS)
    AddDataField(DataBinder.SQLType.Master, "RuntimeCodeLineShort", "")
    AddDataField(DataBinder.SQLType.Master, "RuntimeCodeLineLong", "")
    AddDataField(DataBinder.SQLType.Master, "RuntimeCodeMember", "")
    AddDataField(DataBinder.SQLType.Master, "RuntimeAmountBeforePoint", "")
    AddDataField(DataBinder.SQLType.Master, "RuntimeAmountAfterPoint", "")
    AddDataField(DataBinder.SQLType.Master, "RuntimeCompanyLine", "")
    AddDataField(DataBinder.SQLType.Master, "RuntimeCompanySite_CountryPLZCity", "")
    AddDataField(DataBinder.SQLType.Master, "RuntimeCompanySite_Phone", "")
    AddDataField(DataBinder.SQLType.Master, "RuntimeCompanySite_Fax", "")
    AddDataField(DataBinder.SQLType.Master, "RuntimeText", "")

  End Sub

  Protected Overrides Sub OnAfterGetData()
    MyBase.OnAfterGetData()
    ' The columns are added only after the base has loaded the data, so the SetValue calls below
    ' have targets. Their names match the fields registered in OnAfterAddDataFields.
    TableMaster.Columns.Add("RuntimeCodeLineShort", DataTypeEnum.tString)
    TableMaster.Columns.Add("RuntimeCodeLineLong", DataTypeEnum.tString)
    TableMaster.Columns.Add("RuntimeCodeMember", DataTypeEnum.tString)
    TableMaster.Columns.Add("RuntimeAmountBeforePoint", DataTypeEnum.tString)
    TableMaster.Columns.Add("RuntimeAmountAfterPoint", DataTypeEnum.tString)
    TableMaster.Columns.Add("RuntimeCompanyLine", DataTypeEnum.tString)
    TableMaster.Columns.Add("RuntimeCompanySite_CountryPLZCity", DataTypeEnum.tString)
    TableMaster.Columns.Add("RuntimeCompanySite_Phone", DataTypeEnum.tString)
    TableMaster.Columns.Add("RuntimeCompanySite_Fax", DataTypeEnum.tString)
    TableMaster.Columns.Add("RuntimeText", DataTypeEnum.tString)

    Dim bankAccountNumber As String = ""
    Dim documentNumber As String = ""
    Dim memberCode As String = ""
    Dim amount As Decimal = 0
    Dim clientCode As Long = 0
    Dim discountDays = 0

    ' Only the first row is read. With no rows, every input keeps its empty or zero default.
    If Not TableMaster Is Nothing AndAlso TableMaster.RowCount > 0 Then
      bankAccountNumber = TableMaster.GetValue(0, "BankAccount_DepSlipNumber1")
      documentNumber = TableMaster.GetValue(0, "SalesDocument_AdditionalReference")
      amount = TableMaster.GetValue(0, "SalesDocument_AmountTotal")
      clientCode = TableMaster.GetValue(0, "SalesDocument_ID")
      discountDays = TableMaster.GetValue(0, "PaymentCondition_DiscountDays")
    End If


    ' The short code line is computed before the row check, so with an empty table it runs on the
    ' default values.
    Dim shortCodeLine As String = Nortavex.Common.Payments.CustomerCreditTransferInitiation.Helpers.IsrFormatHelper.GetIsrCodeLineShort(bankAccountNumber, documentNumber, clientCode)
    Dim longCodeLine As String

    Dim codeMemberFormated As String = "******" 'codeline is still without memeber
    If Not TableMaster Is Nothing AndAlso TableMaster.RowCount > 0 Then


      ' The long code line also takes the member code, the amount and the discount days.
      longCodeLine = Nortavex.Common.Payments.CustomerCreditTransferInitiation.Helpers.IsrFormatHelper.GetIsrCodeLineLong(bankAccountNumber, memberCode, documentNumber, amount, clientCode, discountDays)
      codeMemberFormated = Nortavex.Common.Payments.CustomerCreditTransferInitiation.Helpers.IsrFormatHelper.GetIsrMemberCodeFormatted(memberCode)

      'Add before and after points
      If discountDays = 0 Then
        ' The amount is split only when there are no discount days; otherwise both columns stay
        ' unset. For example, 1234.56 gives "1234" and "56", and -7.05 gives "-7" and "05": the
        ' sign is kept only on the whole part.
        TableMaster.SetValue(0, "RuntimeAmountBeforePoint", Format(Math.Floor(Math.Abs(amount)) * Math.Sign(amount), "0"))
        TableMaster.SetValue(0, "RuntimeAmountAfterPoint", Format((CInt(100 * Math.Abs(amount)) Mod 100), "00"))
      End If


      TableMaster.SetValue(0, "RuntimeCodeLineShort", shortCodeLine)
      TableMaster.SetValue(0, "RuntimeCodeLineLong", longCodeLine)
      TableMaster.SetValue(0, "RuntimeCodeMember", codeMemberFormated)


      ' Separators are added only where a part is present. Name, Street, 8000 and City give "Name,
      ' Street, 8000 City", and without a street the result is "Name, 8000 City".
      Dim companyLine As String = ""
      companyLine = CStr(TableMaster.GetValue(0, "Company_Name"))
      companyLine &= CStr(IIf(CStr(TableMaster.GetValue(0, "CompanySite_Street")) <> "", ", ", "")) & CStr(TableMaster.GetValue(0, "CompanySite_Street"))
      companyLine &= CStr(IIf(CStr(TableMaster.GetValue(0, "CompanySite_PostalCode")) <> "" Or CStr(TableMaster.GetValue(0, "CompanySite_City")) <> "", ", ", "")) & CStr(TableMaster.GetValue(0, "CompanySite_PostalCode"))
      companyLine &= CStr(IIf(CStr(TableMaster.GetValue(0, "CompanySite_City")) <> "", " ", "")) & CStr(TableMaster.GetValue(0, "CompanySite_City"))


      TableMaster.SetValue(0, "RuntimeCompanyLine", companyLine)

      ' The prefix is the short item text of the site's country dimension ID, giving for example
      ' "AB-8000 City" below.
      Dim countryPrefix As String = m_RE.GetItemTextShort(CLng(TableMaster.GetValue(0, "CompanySite_Country_Dimension_ID")))
      Dim postalCode As String = CStr(TableMaster.GetValue(0, "CompanySite_PostalCode"))
      Dim city As String = CStr(TableMaster.GetValue(0, "CompanySite_City"))
      Dim phone As String = CStr(TableMaster.GetValue(0, "CompanySite_Phone1"))
      Dim fax As String = CStr(TableMaster.GetValue(0, "CompanySite_Fax1"))

      ' The captions come from the report engine by key and are joined to the values with a bare
      ' colon, as in "<caption>:<number>".
      Dim phoneCaption As String = Me.ReportEngine.GetCaptionByKey("PhoneModern")
      Dim faxCaption As String = Me.ReportEngine.GetCaptionByKey("*_Fax1")

      TableMaster.SetValue(0, "RuntimeCompanySite_CountryPLZCity", countryPrefix & "-" & postalCode & " " & city)
      TableMaster.SetValue(0, "RuntimeCompanySite_Phone", phoneCaption & ":" & phone)
      TableMaster.SetValue(0, "RuntimeCompanySite_Fax", faxCaption & ":" & fax)

      ' The free text is copied only when the business item has a Runtime_Text property; otherwise
      ' the column stays unset.
      If ReportEngine.BusinessItem.Properties.Exists("Runtime_Text") Then
        TableMaster.SetValue(0, "RuntimeText", CStr(ReportEngine.BusinessItem.Properties("Runtime_Text").Value))
      End If
    End If
  End Sub

End Class
End Namespace
