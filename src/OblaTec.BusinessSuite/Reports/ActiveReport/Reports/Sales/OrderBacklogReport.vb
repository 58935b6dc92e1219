' Re-formats detail quantity controls whose output format contains "(.#)", using GetOutputFormat
' for the control's data field. The base formatting is not called, and any exception is silently
' ignored.
Imports OblaTec.BusinessSuite.Reports.ActiveReport

Namespace Reports.ActiveReport.Reports.Sales
Public Class OrderBacklogReport
  Inherits DocumentAndDocumentItemBaseReport
  '___ Format Quantity to (.#) if null is added __'

  Public Sub New(ByVal R As ReportEngine)
    MyBase.New(R)
  End Sub

  Protected Overrides Sub OnFormat(ByVal Section As ReportBase.ARSections.ARSection)
    Try
      Select Case Section.Name

        Case "Detail"
          For Counter = 0 To Section.Controls.Count - 1
            '______ Format Quantity to (.#) if something after . is at least one ________'
            If Section.Controls(Counter).Name.StartsWith("PROD_Quantity") Then
              ' Controls without "(.#)" keep their designed format.
              If Section.Controls(Counter).OutputFormat.IndexOf("(.#)") > -1 Then
                Section.Controls(Counter).OutputFormat = GetOutputFormat(Section.Controls(Counter).DataField, Section.Controls(Counter).OutputFormat)

                ' Reassigning the value makes the control render again with the new format.
                Section.Controls(Counter).Value = Section.Controls(Counter).Value
              End If
            End If
          Next

        Case Else

      End Select
    Catch

    End Try
  End Sub
End Class
End Namespace
