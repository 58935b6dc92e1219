' Shows the Windows print dialog for editing page settings stored as XML. OpenSettings
' deserializes the given XML into the default page settings of the class's PrintDocument and shows
' the dialog. On OK it serializes the chosen page settings back to XML and records the printer
' name. Errors at either stage are shown in a message box and logged but not raised.
Imports System.Drawing.Printing
Imports System.IO
Imports System.Windows.Forms
Imports System.Xml.Serialization
Imports OblaTec.BW2Browser

Namespace Reports
    Public Class PrinterPageSettings

        Private WithEvents docToPrint As New PrintDocument()

        Public Function OpenSettings(xmlConfig As String) As PrinterPageSettingsResult
            OpenSettings.HasChanged = False

            Dim diagSettingsDialog As New PrintDialog()
            Dim serializer As New XmlSerializer(GetType(PageSettings))
            Dim stringReader As StringReader = Nothing

            Try
                If Not String.IsNullOrEmpty(xmlConfig) Then
                    stringReader = New StringReader(xmlConfig)
                    docToPrint.DefaultPageSettings = CType(serializer.Deserialize(stringReader), PageSettings)
                    ' The document is attached only when XML was given and parsed successfully;
                    ' otherwise the dialog opens with default printer settings.
                    diagSettingsDialog.Document = docToPrint
                End If
            Catch exc As Exception
                Portal.CurrentInstance.Application.StartItem.MsgBox(exc.Message, "Prime", Forms.MessageBoxStyle.Information, Forms.MessageBoxButtonStyle.OKOnly)
                Portal.CurrentInstance.Trace.Log(exc, Me)
                xmlConfig = String.Empty
            Finally
                If stringReader IsNot Nothing Then
                    stringReader.Close()
                    stringReader = Nothing
                End If
            End Try

            Dim stringWriter As StringWriter = Nothing

            Try
                If diagSettingsDialog.ShowDialog() = DialogResult.OK Then
                    stringWriter = New StringWriter()
                    Try
                        ' Reading PrintFileName can throw NotSupportedException. Assigning a value
                        ' first stops the serializer's later read of that property from throwing.
                        Dim printFileName As String = diagSettingsDialog.PrinterSettings.DefaultPageSettings.PrinterSettings.PrintFileName
                    Catch e As NotSupportedException
                        diagSettingsDialog.PrinterSettings.DefaultPageSettings.PrinterSettings.PrintFileName = "ManuallySetToAvoidExceptionOnAccess"
                    End Try

                    serializer.Serialize(stringWriter, diagSettingsDialog.PrinterSettings.DefaultPageSettings)
                    OpenSettings.XmlConfig = (stringWriter.ToString())
                    OpenSettings.PrinterName = diagSettingsDialog.PrinterSettings.DefaultPageSettings.PrinterSettings.PrinterName
                    ' HasChanged stays False on cancel or on any error, so callers keep their old
                    ' XML.
                    OpenSettings.HasChanged = True
                End If
            Catch exc As Exception
                Portal.CurrentInstance.Application.StartItem.MsgBox(exc.Message, "Prime", Forms.MessageBoxStyle.Information, Forms.MessageBoxButtonStyle.OKOnly)
                Portal.CurrentInstance.Trace.Log(exc, Me)
            Finally
                If stringWriter IsNot Nothing Then
                    stringWriter.Close()
                    stringWriter = Nothing
                End If
            End Try
        End Function

        ''' <summary>
        ''' XmlConfig and PrinterName are filled only when HasChanged is True.
        ''' </summary>
        Public Structure PrinterPageSettingsResult
            Public XmlConfig As String
            Public HasChanged As Boolean
            Public PrinterName As String
        End Structure

    End Class
End Namespace
