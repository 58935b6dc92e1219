' Captures a handwritten signature as a JPEG and stores it as an attachment of the given business
' item, replacing earlier attachments that carry the same name. CaptureSignatureWithPreview first
' renders a report to a temporary PDF and shows it in a preview form. That form's event then calls
' CaptureSignature, which can also be called directly. Both methods create temporary files under
' the portal's temp path and delete them in Finally blocks.
Imports OblaTec.BW2Browser
Imports OblaTec.BW2Browser.BusinessObjects
Imports OblaTec.BW2Browser.Database
Imports OblaTec.BusinessSuite.Reports
Imports Nortavex.Business.CRM.Documents
Imports Nortavex.Controls
Imports System.Drawing.Imaging
Imports System.IO
Imports System.Windows.Forms

Namespace Documents

    Public Class CaptureSignatureService
        ''' <summary>
        ''' Fallback attachment name used by the one-argument constructor.
        ''' </summary>
        Const DefaultSignatureAttachmentName As String = "Signature"

        ''' <summary>
        ''' Used as the base name of the temporary JPEG and compared case-insensitively with
        ''' Document_Name of existing attachments. Every match is deleted before the new attachment
        ''' is created.
        ''' </summary>
        Private ReadOnly signatureAttachmentName As String
        Private ReadOnly m_BusinessItem As BusinessItem

        Public Sub New(ByVal bi As BusinessItem)
            Me.New(bi, DefaultSignatureAttachmentName)
        End Sub

        Public Sub New(ByVal bi As BusinessItem, ByVal signatureAttachmentName As String)
            Me.signatureAttachmentName = signatureAttachmentName
            m_BusinessItem = bi
        End Sub

        Public ReadOnly Property Portal() As Portal
            Get
                Return m_BusinessItem.Portal
            End Get
        End Property

        ''' <summary>
        ''' Requires a non-empty report GUID, otherwise it throws ArgumentException. The report is
        ''' rendered to PDF and the preview dialog is shown modally. The PDF is deleted afterwards
        ''' whether rendering or the dialog succeeded or failed, and errors while deleting are
        ''' ignored.
        ''' </summary>
        Public Sub CaptureSignatureWithPreview(ByVal reportGuid As String, ByVal inkPanelWidth As Integer, ByVal inkPanelHeight As Integer)
            If String.IsNullOrEmpty(reportGuid) Then
                Throw New ArgumentException("reportGuid")
            End If

            Dim pdfFileName As String = Nothing
            Try
                ' A timestamp down to hundredths of a second keeps successive previews from
                ' reusing one file name.
                pdfFileName = Path.Combine(Portal.TempPath, String.Format("CaptureSignaturePreview_{0:yyyyMMddHHmmssff}.pdf", DateTime.Now))
                ' The engine is disposed as soon as the PDF is written, before the preview opens
                ' the file.
                Using engine = New ReportEngine(m_BusinessItem, reportGuid, False, True)
                    engine.SaveReportAs(pdfFileName, ReportEngine.ReportSaveType.PDF)
                End Using
                Dim form As CaptureSignaturePreview = m_BusinessItem.CreateItem("f44f3dcd-143f-4ac9-973e-2eef02d1abee", False)
                form.PreviewFilePath = pdfFileName
                ' Each time the preview raises the event, a full capture runs with the panel size
                ' passed in here.
                AddHandler form.CaptureSignatureEvent, Sub() CaptureSignature(inkPanelWidth, inkPanelHeight)
                form.ShowDialog()
            Finally
                Try
                    ' pdfFileName is still Nothing if building the path failed; File.Exists
                    ' returns False for Nothing, so the cleanup then does nothing.
                    If File.Exists(pdfFileName) Then
                        File.Delete(pdfFileName)
                    End If
                Catch
                End Try
            End Try
        End Sub

        ''' <summary>
        ''' Nothing is stored unless the dialog ends with OK and returns a bitmap. The bitmap is
        ''' saved to a temporary JPEG. Old same-named attachments are then deleted and the new one
        ''' created through one transactional script. The JPEG is deleted and the bitmap disposed
        ''' even if any step throws.
        ''' </summary>
        Public Sub CaptureSignature(ByVal inkPanelWidth As Integer, ByVal inkPanelHeight As Integer)
            Using form As New CaptureSignatureForm(inkPanelWidth, inkPanelHeight)
            If form.ShowDialog() = DialogResult.OK Then
                Dim signature = form.GetSignatureBitmap()
                If signature IsNot Nothing Then
                    Dim signatureFileName As String = Path.Combine(Portal.TempPath, signatureAttachmentName & ".jpg")
                    Try
                        signature.Save(signatureFileName, ImageFormat.Jpeg)
                        ' Lists every attachment document linked to this item; the filtering by
                        ' name happens in the loop below rather than in SQL.
                        Dim tb As Tools.Table = Portal.GetTable($"SELECT Document_ID, Document_BOID, Document_Name, Document_Type FROM terpDocuments JOIN terpDocumentsLinks ON DocumentLink_Document_ID = Document_ID AND DocumentLink_Item_ID = {m_BusinessItem.ID} AND Document_IsAttachment = 1")
                        ' The deletions and the new attachment are given this same script, which
                        ' is executed once at the end.
                        Using scr As DBScript = Portal.CreateTransactionalDBScript
                            For i As Integer = 0 To tb.RowCount - 1
                                ' If several attachments carry the name in any casing, all of them
                                ' are deleted.
                                If String.Equals(CStr(tb.GetValue(i, "Document_Name")), signatureAttachmentName, StringComparison.InvariantCultureIgnoreCase) Then
                                    Dim delInfo As DeleteInfo = Portal.CreateDeleteInfo(Nothing)
                                    delInfo.DeleteItem(CLng(tb.GetValue(i, "Document_ID")), CLng(tb.GetValue(i, "Document_BOID")))
                                    Portal.PerformDeleteInfo(delInfo, scr)
                                End If
                            Next
                            Dim documentService = Nortavex.ContainerFactory.GetItem(Of IDocumentService)(Nothing)
                            documentService.CreateAttachment(scr, m_BusinessItem.ID, signatureFileName, 0L, Nothing, Nothing, False, Nothing)
                            scr.Execute()
                        End Using
                    Finally
                        ' Runs after Execute or after a failure; a file that cannot be deleted is
                        ' silently left behind.
                        If File.Exists(signatureFileName) Then
                            Try
                                File.Delete(signatureFileName)
                            Catch ex As Exception
                            End Try
                        End If
                        signature.Dispose()
                    End Try
                End If
            End If
            End Using
        End Sub

    End Class
End Namespace
