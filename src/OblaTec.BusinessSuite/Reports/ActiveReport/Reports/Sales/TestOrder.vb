' Shows a tax code on each order line and builds a tax summary in GroupFooter1. The constructor
' adds gross and discount columns to the detail SQL. OnReportStart walks all detail rows, sums tax
' per short tax code text in taxCodes, and clones the TaxCodeText1, TaxCode1 and TaxAmount1
' templates once per new code, stacked downward. It then writes the sums into the cloned amount
' controls.
Imports OblaTec.BusinessSuite.Reports.ActiveReport




Namespace Reports.ActiveReport.Reports.Sales
Public Class TestOrder
  Inherits DocumentAndDocumentItemBaseReport

  ''' <summary>
  ''' Maps a tax code's short text to its summed tax as a Double. A missing key reads as Nothing,
  ''' which CDbl turns into 0.
  ''' </summary>
  Private taxCodes As New System.Collections.Hashtable()

  Public Sub New(ByVal R As ReportEngine)
    MyBase.New(R)
    ' Only the first " * " is replaced. For example, quantity 3, price 10 and amount 27 give a
    ' gross amount of 30 and a discount of 3. SQL without " * " stays unchanged.
    R.ActiveReportDataBinder.SQLDetail = Replace(R.ActiveReportDataBinder.SQLDetail, " * ", " *, SalesDocumentItem_BruttoAmount = (SalesDocumentItem_Quantity*SalesDocumentItem_Prize), SalesDocumentItem_DiscountAmount=(SalesDocumentItem_Quantity*SalesDocumentItem_Prize-SalesDocumentItem_Amount) ", 1)

  End Sub

  Protected Overrides Sub OnFormat(ByVal Section As ReportBase.ARSections.ARSection)
    MyBase.OnFormat(Section)
    Try
      Select Case Section.Name

        Case "Detail"
          ' Rows with tax code ID 0 hide the TaxCode control. Other rows show the code's short
          ' text and add their tax to taxCodes.
          Dim taxCodeId = CLng(GetFieldValue("Detail.SalesDocumentItem_Taxcode_ID"))
          If taxCodeId <> 0 Then
            Dim taxCode = ReportEngine.GetItemTextShort(taxCodeId)
            taxCodes(taxCode) = CDbl(taxCodes(taxCode)) + CDbl(GetFieldValue("Detail.SalesDocumentItem_AmountTax"))
            Dim txtDetailTaxCode = Section.Controls("TaxCode")
            txtDetailTaxCode.Text = taxCode
            txtDetailTaxCode.Visible = True

          Else
            Section.Controls("TaxCode").Visible = False
          End If
        Case "GroupFooter1"
      End Select
    Catch e As Exception
      ' Errors are only written to the console, and the report keeps running.
      Console.WriteLine(e.Message & vbNewLine & e.StackTrace)
    End Try
  End Sub

  Protected Overrides Sub OnReportStart()
    MyBase.OnReportStart()
    '______________________________
    'Collect possible TaxCodes
    '______________________________
    Dim I As Integer

    For I = 0 To TableDetail.RowCount - 1

      Dim taxCodeId = CLng(TableDetail.GetValue(I, "SalesDocumentItem_Taxcode_ID"))
      Dim taxAmount = CDbl(TableDetail.GetValue(I, "SalesDocumentItem_AmountTax"))
      ' Lines with a zero tax code ID or a zero tax amount are skipped, so they add no summary
      ' row.
      If taxCodeId <> 0 AndAlso taxAmount <> 0 Then
        Dim taxCode = ReportEngine.GetItemTextShort(taxCodeId)
        ' Controls are created only the first time a code appears. The key is added later by the
        ' summing step, so taxCodes.Count here equals the number of earlier codes.
        If Not taxCodes.ContainsKey(taxCode) Then

          Dim taxText = ReportEngine.GetItemTextMedium(taxCodeId)

          'create TextBox for tax text
          Dim textBox As ReportBase.ARControls.ARControl
          Dim newControl As ReportBase.ARControls.ARControl
          textBox = Sections("GroupFooter1").Controls("TaxCodeText1")
          newControl = New ReportBase.ARControls.ARControl(Designer.Designer.ReportType.TextBox)
          newControl.Left = textBox.Left
          newControl.Width = textBox.Width
          ' Each copy sits one template height lower per earlier code. The third distinct code
          ' sees Count 2, so its Top is the template Top plus twice the Height.
          newControl.Top = textBox.Top + textBox.Height * taxCodes.Count
          newControl.Height = textBox.Height
          newControl.Name = taxCode & "_Text"
          newControl.Text = taxText
          newControl.OutputFormat = textBox.OutputFormat
          newControl.Alignment = textBox.Alignment
          newControl.Font = textBox.Font
          newControl.ForeColor = textBox.ForeColor
          newControl.BackColor = textBox.BackColor
          newControl.CanGrow = textBox.CanGrow
          newControl.CanShrink = textBox.CanShrink
          newControl.ClassName = textBox.ClassName
          newControl.Visible = True
          Sections("GroupFooter1").Controls.Add(newControl)

          'Create new Textbox for tax code
          textBox = Sections("GroupFooter1").Controls("TaxCode1")
          newControl = New ReportBase.ARControls.ARControl(Designer.Designer.ReportType.TextBox)
          newControl.Left = textBox.Left
          newControl.Width = textBox.Width
          newControl.Top = textBox.Top + textBox.Height * taxCodes.Count
          newControl.Height = textBox.Height
          newControl.Name = taxCode & "_Code"
          newControl.OutputFormat = textBox.OutputFormat
          newControl.Alignment = textBox.Alignment
          newControl.Font = textBox.Font
          newControl.ForeColor = textBox.ForeColor
          newControl.BackColor = textBox.BackColor
          newControl.CanGrow = textBox.CanGrow
          newControl.CanShrink = textBox.CanShrink
          newControl.ClassName = textBox.ClassName
          newControl.Text = taxCode
          newControl.Visible = True
          Sections("GroupFooter1").Controls.Add(newControl)

          'Create new textbox for amount
          textBox = Sections("GroupFooter1").Controls("TaxAmount1")
          newControl = New ReportBase.ARControls.ARControl(Designer.Designer.ReportType.TextBox)
          newControl.Left = textBox.Left
          newControl.Width = textBox.Width
          newControl.Top = textBox.Top + textBox.Height * taxCodes.Count
          newControl.Height = textBox.Height
          ' The final loop finds this control by the "_Amount" suffix on the tax code.
          newControl.Name = taxCode & "_Amount"
          newControl.Text = ""
          newControl.OutputFormat = textBox.OutputFormat
          newControl.Alignment = textBox.Alignment
          newControl.Font = textBox.Font
          newControl.ForeColor = textBox.ForeColor
          newControl.BackColor = textBox.BackColor
          newControl.CanGrow = textBox.CanGrow
          newControl.CanShrink = textBox.CanShrink
          newControl.ClassName = textBox.ClassName
          newControl.Visible = True
          Sections("GroupFooter1").Controls.Add(newControl)

        End If
        ' Every qualifying row adds to the total, whether or not controls were just created.
        taxCodes(taxCode) = CDbl(taxCodes(taxCode)) + taxAmount

      End If
    Next

    ' Totals are written by control name, so the Hashtable's enumeration order does not affect
    ' where they appear.
    Dim section1 = Sections("GroupFooter1")
    For Each tax As DictionaryEntry In taxCodes
      section1.Controls(CStr(tax.Key) & "_Amount").Value = tax.Value
    Next


  End Sub

End Class
End Namespace
