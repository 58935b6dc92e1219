' After the inherited formatting, fills each control tagged "reportfunction:<name>" with a
' computed string. GetLetterSignature is resolved through the business item. Any other name is
' called by reflection on this report, so public parameterless members such as GetLocationAndDate
' can be bound from the layout. The report header also gets a watermark and may hide the
' billing-address label.
Imports OblaTec.BusinessSuite.Reports.ActiveReport

Namespace Reports.ActiveReport.Reports.Sales
Public Class DocumentBaseReport
  Inherits ReportBase

  Public Sub New(ByVal R As ReportEngine)
    MyBase.New(R)
  End Sub
  Protected Overrides Sub OnFormat(ByVal Section As ReportBase.ARSections.ARSection)
    MyBase.OnFormat(Section)
    For Ctrl = 0 To Section.Controls.Count - 1
      With Section.Controls(Ctrl)


        ' The prefix is matched case-insensitively, so a tag of
        ' "ReportFunction:GetLocationAndDate" calls GetLocationAndDate.
        If TypeOf .Tag Is String AndAlso CStr(.Tag).StartsWith("reportfunction:", StringComparison.InvariantCultureIgnoreCase) Then

          Dim functionName As String = CStr(.Tag).Substring("reportfunction:".Length)

          Try
            If String.Equals(functionName, "GetLetterSignature", StringComparison.InvariantCultureIgnoreCase) Then

              .Value = CType(ReportEngine.BusinessItem, BusinessSuiteBase).GetLetterSignature(CLng(TableMaster.GetValue(0, "SalesDocument_Personnel_ID")))

            Else

              Dim fktParameters() As Object
              ReDim fktParameters(-1)

              ' The lookup is case-insensitive and passes no arguments, so only public
              ' parameterless members of this type or its bases match. The result is cast to
              ' String.
              .Value = CType(Me.GetType.InvokeMember(functionName, System.Reflection.BindingFlags.IgnoreCase Or System.Reflection.BindingFlags.InvokeMethod Or System.Reflection.BindingFlags.Instance Or System.Reflection.BindingFlags.Static Or System.Reflection.BindingFlags.Public Or System.Reflection.BindingFlags.FlattenHierarchy, Nothing, Me, fktParameters), String)

            End If
          Catch ex As Exception
            ' Any failure, including an unknown name, is shown as the control's text instead of
            ' stopping the report.
            .Value = ex.Message
          End Try

        End If
      End With
    Next
    Select Case Section.Name
      Case "ReportHeader"

        TemplateSalesDocuments.ApplyWaterMark(ReportEngine, Section, TableMaster)

        Dim lblAccountBillingAddress = Section.Controls("AccountBillingAddressLabel")
        ' OrElse checks the table, the column and the row count before GetValue runs. Without a
        ' billing account, the label is hidden.
        If Not lblAccountBillingAddress Is Nothing AndAlso (TableMaster Is Nothing OrElse Not TableMaster.Columns.Exists("RuntimeBillingAccount") OrElse TableMaster.RowCount = 0 OrElse String.IsNullOrEmpty(CStr(TableMaster.GetValue(0, "RuntimeBillingAccount")))) Then
          lblAccountBillingAddress.Visible = False
        End If


    End Select
  End Sub

  Public Function GetLocationAndDate() As String
    GetLocationAndDate = ""

    If TableMaster.RowCount > 0 Then
      Dim siteCity As String = CStr(TableMaster.GetValue(0, "CompanySite_City"))
      Dim DatTmp As Date = CDate(TableMaster.GetValue(0, "SalesDocument_Date"))
      Dim formattedDate As String = DatTmp.ToString("dd. MMMM yyyy", ReportEngine.GetLanguageCulture)
      If siteCity <> "" Then
        GetLocationAndDate = siteCity
      End If
      ' A default Date means that no date is set. The result is then the city alone, and with
      ' neither city nor date it is "".
      If DatTmp <> CDate(Nothing) Then
        If GetLocationAndDate <> "" Then
          GetLocationAndDate &= ", "
        End If
        GetLocationAndDate &= formattedDate
      End If
    End If

  End Function
End Class
End Namespace
