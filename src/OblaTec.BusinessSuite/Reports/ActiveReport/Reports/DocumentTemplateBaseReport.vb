' Provides a shared base for document template reports that adds a fixed set of runtime fields to
' the master data: the address and billing address, company site lines, city and date, company
' texts and a picture document id. RuntimeFields is the single list that supplies names and types
' for every path. The binder registers these fields as data fields and, after loading, adds the
' ones that are missing as columns. FillRuntimeTemplateColumns later walks every template of a
' report engine. For each template whose table holds the company site columns, it computes the
' display strings from the first row and copies in the company texts when a CompanyReportTexts
' object was passed.
#Region " Imports "

Imports Nortavex.Common.Reports
Imports Nortavex.Business.Constants
Imports OblaTec.BW2Global.Reflection

#End Region

Namespace Reports.ActiveReport.Reports

  ''' <summary>
  ''' Document print base report
  ''' </summary>
  Public Class DocumentTemplateBaseReport
    Inherits ReportBase

    Public Sub New(ByVal R As ReportEngine)
      MyBase.New(R)
    End Sub

  End Class

  ''' <summary>
  ''' Document template data report
  ''' </summary>
  Public Class DataDocumentTemplateBaseReport
    Inherits DataBinder

    ''' <summary>
    ''' Name and column type of each runtime field. All are strings except the picture document id,
    ''' which is a long.
    ''' </summary>
    Private Shared ReadOnly RuntimeFields As (Name As String, Type As BW2Global.DataTypeEnum)() = {
      ("RuntimeAccount", BW2Global.DataTypeEnum.tString),
      ("RuntimeBillingAccount", BW2Global.DataTypeEnum.tString),
      ("RuntimeCompanySite_CountryPLZCity", BW2Global.DataTypeEnum.tString),
      ("RuntimeCompanySite_Phone", BW2Global.DataTypeEnum.tString),
      ("RuntimeCompanySite_Fax", BW2Global.DataTypeEnum.tString),
      ("RuntimeCompanyLine", BW2Global.DataTypeEnum.tString),
      ("RuntimeCityAndDate", BW2Global.DataTypeEnum.tString),
      ("RuntimeCompanyTextCaption1", BW2Global.DataTypeEnum.tString),
      ("RuntimeCompanyTextCaption2", BW2Global.DataTypeEnum.tString),
      ("RuntimeCompanyTextDescription1", BW2Global.DataTypeEnum.tString),
      ("RuntimeCompanyTextDescription2", BW2Global.DataTypeEnum.tString),
      ("RuntimeCompanyPictureDocumentId1", BW2Global.DataTypeEnum.tLong)}

    Public Sub New()
      MyBase.New()
    End Sub

#Region " Data overrides "

    ''' <summary>
    ''' Registers each runtime field as a master data field so templates can refer to it by name.
    ''' </summary>
    Protected Overrides Sub OnAfterAddDataFields()
      MyBase.OnAfterAddDataFields()

      For Each item In RuntimeFields
        AddDataField(SQLType.Master, item.Name, "", Nothing)
      Next

    End Sub


    ''' <summary>
    ''' The base load runs first. Columns are then added only where missing, so a column already
    ''' returned by the query keeps its data.
    ''' </summary>
    Protected Overrides Sub OnAfterGetData()
      MyBase.OnAfterGetData()

      AddRuntimeColumns()

    End Sub

    ''' <summary>
    ''' Overridable so derived binders can add further runtime columns.
    ''' </summary>
    Protected Overridable Sub AddRuntimeColumns()


      For Each item In RuntimeFields
        If Not TableMaster.Columns.Exists(item.Name) Then
          TableMaster.Columns.Add(item.Name, item.Type)
        End If
      Next

    End Sub

#End Region

    ''' <summary>
    ''' A template is processed only when its table has all six company site columns; other
    ''' templates are skipped entirely. Only row 0 receives values, and the runtime columns are
    ''' added on every processed template.
    ''' </summary>
    Public Shared Sub FillRuntimeTemplateColumns(ByVal reportEngine As ReportEngine,
                                            ByVal companyTexts As CompanyReportTexts,
                                            ByVal documentDate As DateTime,
                                            Optional ByVal DocumentAddress As String = "",
                                            Optional ByVal DocumentInvoiceAddress As String = "")
      Dim I As Integer
      For I = 0 To reportEngine.Templates.Count - 1

        With CType(reportEngine.Templates.Item(I), ReportEngine.ReportTemplateInfo)

          If .Table.Columns.Exists("CompanySite_Country_Dimension_ID") _
          AndAlso .Table.Columns.Exists("CompanySite_PostalCode") _
           AndAlso .Table.Columns.Exists("CompanySite_City") _
           AndAlso .Table.Columns.Exists("CompanySite_Phone1") _
           AndAlso .Table.Columns.Exists("CompanySite_Fax1") _
           AndAlso .Table.Columns.Exists("CompanySite_Street") Then

            For Each item In RuntimeFields
              .Table.Columns.Add(item.Name, item.Type)
            Next

            If .Table.RowCount > 0 Then

              Dim CompanySite_Street As String = CStr(.Table.GetValue(0, "CompanySite_Street"))
              ' The country is shown by its dimension's short text. With country "CH", postal code
              ' "8000" and city "Bern", the next line yields "CH-8000 Bern".
              Dim CompanySite_Country_Dimension_ID As String = reportEngine.GetItemTextShort(CLng(.Table.GetValue(0, "CompanySite_Country_Dimension_ID")))
              Dim CompanySite_PostalCode As String = CStr(.Table.GetValue(0, "CompanySite_PostalCode"))
              Dim CompanySite_City As String = CStr(.Table.GetValue(0, "CompanySite_City"))
              Dim CompanySite_Phone1 As String = CStr(.Table.GetValue(0, "CompanySite_Phone1"))
              Dim CompanySite_Fax1 As String = CStr(.Table.GetValue(0, "CompanySite_Fax1"))

              Dim CaptionPhone As String = reportEngine.GetCaptionByKey("PhoneModern")
              Dim CaptionFax As String = reportEngine.GetCaptionByKey("*_Fax1")

              'Runtime calculated fields
              .Table.SetValue(0, "RuntimeCompanySite_CountryPLZCity", CompanySite_Country_Dimension_ID & "-" & CompanySite_PostalCode & " " & CompanySite_City)
              .Table.SetValue(0, "RuntimeCompanySite_Phone", CaptionPhone & ":" & CompanySite_Phone1)
              .Table.SetValue(0, "RuntimeCompanySite_Fax", CaptionFax & ":" & CompanySite_Fax1)
              .Table.SetValue(0, "RuntimeAccount", DocumentAddress)
              .Table.SetValue(0, "RuntimeBillingAccount", DocumentInvoiceAddress)
              ' The day is written as two digits, followed by the full month name and a four-digit
              ' year, in the report language's culture.
              .Table.SetValue(0, "RuntimeCityAndDate", CompanySite_City & ", " & documentDate.ToString("dd. MMMM yyyy", reportEngine.GetLanguageCulture()))

              Dim CompanySite_Company As String = reportEngine.GetItemTextMedium(CLng(.Table.GetValue(0, "CompanySite_Company_ID")))
              ' Builds "Company, Street, PostalCode City", adding each separator only when the
              ' following part is non-empty (> String.Empty is true for any non-empty string).
              ' With an empty street, postal code "8000" and city "Bern", the result goes "Name",
              ' then "Name, 8000", then "Name, 8000 Bern".
              CompanySite_Company = CompanySite_Company & CStr(IIf(CompanySite_Street > String.Empty, ", ", "")) & CompanySite_Street
              CompanySite_Company = CompanySite_Company & CStr(IIf(CompanySite_PostalCode > String.Empty OrElse CompanySite_City > String.Empty, ", ", "")) & CompanySite_PostalCode
              CompanySite_Company = CompanySite_Company & CStr(IIf(CompanySite_City > String.Empty, " ", "")) & CompanySite_City
              .Table.SetValue(0, "RuntimeCompanyLine", CompanySite_Company)

              ' When the loader returned Nothing, the five company text columns are left unset.
              If companyTexts IsNot Nothing Then
                .Table.SetValue(0, "RuntimeCompanyTextCaption1", companyTexts.RuntimeCompanyTextCaption1)
                .Table.SetValue(0, "RuntimeCompanyTextCaption2", companyTexts.RuntimeCompanyTextCaption2)
                .Table.SetValue(0, "RuntimeCompanyTextDescription1", companyTexts.RuntimeCompanyTextDescription1)
                .Table.SetValue(0, "RuntimeCompanyTextDescription2", companyTexts.RuntimeCompanyTextDescription2)
                .Table.SetValue(0, "RuntimeCompanyPictureDocumentId1", companyTexts.RuntimeCompanyPictureDocumentId1)
              End If

            End If

          End If

        End With
      Next

    End Sub

  End Class

End Namespace
