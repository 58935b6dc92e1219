' Sends sales documents by email as ZUGFeRD invoices. The document's report is rendered to
' PDF/A-3, and the invoice XML from the container-resolved generator is embedded into it. The file
' is then optionally signed and attached both to the email and to the document. Grouping by
' address and contact is turned off for this sender. The rendered file lives in a temporary folder
' created for each call and removed once the attachments are created, while signing uses a
' temporary folder of its own.
Imports OblaTec.BW2Browser.Database
Imports OblaTec.BW2Browser.BusinessObjects
Imports OblaTec.BusinessSuite.Documents
Imports OblaTec.BW2Browser
Imports OblaTec.BusinessSuite.Reports
Imports Nortavex
Imports Nortavex.Business.Constants
Imports Nortavex.Connectivity.eBilling.Interfaces
Imports System.IO
Imports Nortavex.DocumentServer

Namespace SalesPurchaseBase.Documents

    Public Class SendZugFerdAsEmailAttachment
        Inherits SendAsEmailAttachment

        Public Sub New(p As Portal)
            Me.New(p, 0)
        End Sub

        Public Sub New(p As Portal, emailSenderItemId As Long)
            MyBase.New(p, emailSenderItemId)
            GroupByAddressAndContact = False
        End Sub

        Protected Overrides Function AttachEmailDocumentReportToDBScript(dbs As DBScript, biDoc As DocumentBase, emailID As ResolveID) As GeneratedDocumentReportInfo
            Dim reportID As Long = GetDocumentReportId(biDoc)

            ' A report ID of 0 means the document has no report, so nothing is attached and
            ' Nothing is returned instead of report info.
            If reportID = 0 Then Return Nothing

            ' A new GUID folder for each call keeps concurrent sends from overwriting each other's
            ' PDF.
            Dim TempDirectoryPath = m_Portal.TempPath & "Reports\" & Guid.NewGuid().ToString() ' Folder to save the report
            If Not Directory.Exists(TempDirectoryPath) Then Directory.CreateDirectory(TempDirectoryPath)

            Dim rptPath As String = Path.Combine(TempDirectoryPath, GetAttachmentFileName(biDoc))
            Dim itemInfo = New GeneratedDocumentReportInfo() With {.ReportId = reportID}

            Try
                Dim _ZugFerdXmlGenerator = ContainerFactory.GetItem(Of IZugFerdXmlGenerator)(Nothing)
                ' Identifier passed to the XML generator and later used as the signed file's name;
                ' document 4711 with a hash of -8812 gives "ZF4711-8812", since the hash may be
                ' negative.
                Dim id = "ZF" & biDoc.ID.ToString() & Convert.ToString(Guid.NewGuid().GetHashCode())
                Dim result = _ZugFerdXmlGenerator.GetInvoiceXML(biDoc.ID, id)
                Dim xml = Text.Encoding.UTF8.GetString(result)

                Using rptEngine As New ReportEngine(biDoc, reportID, False, True)
                    ' PDF/A-3 is the PDF/A level that allows embedded files, which the next step
                    ' relies on.
                    rptEngine.SaveReportAs(rptPath, ReportEngine.ReportSaveType.PDFA3)
                    itemInfo.AppendedReportIds = rptEngine.ActiveReportReportBinder.AppendReportIds.ToList()
                End Using

                ' The PDF is read back, combined with the XML and written over the same path, so
                ' signing and both attachments use the combined file.
                Dim pdfWithXml = ZugFerdUtils.AttachXmlToPdfA(File.ReadAllBytes(rptPath), xml)

                File.WriteAllBytes(rptPath, pdfWithXml)
                ' Signing comes after embedding so that the signed file already carries the XML;
                ' when signing is disabled the file stays unchanged.
                DigitallySignDocument(dbs.Portal, rptPath, id)
                documentService.CreateAttachment(dbs, emailID, rptPath)
                ' The same file is attached a second time to the document itself, with a
                ' SalesDocumentSourceDocumentItem supplying its date and number.
                documentService.CreateAttachment(dbs, biDoc.ID, rptPath, 0, Nothing, Nothing, False, New SalesDocumentSourceDocumentItem(biDoc))
            Finally
                ' Cleanup runs on success and on failure. If the folder cannot be removed, the PDF
                ' alone is deleted. Failures are only logged, so an earlier exception still
                ' propagates.
                If TempDirectoryPath IsNot Nothing AndAlso Directory.Exists(TempDirectoryPath) Then
                    Try
                        Directory.Delete(TempDirectoryPath, True)
                    Catch ex As Exception
                        Portal.CurrentInstance.Trace.Log(ex, "Failed to delete temporary directory " & TempDirectoryPath)
                        If rptPath IsNot Nothing Then
                            Try
                                File.Delete(rptPath)
                            Catch ex2 As Exception
                                Portal.CurrentInstance.Trace.Log(ex2, "Failed to delete temporary pdf file " & rptPath)
                            End Try
                        End If
                    End Try
                End If
            End Try
            Return itemInfo
        End Function

        Private Shared Sub DigitallySignDocument(ByVal signingPortal As OblaTec.BW2Browser.Portal, ByVal reportFileName As String, ByVal identifier As String)
            ' Controlled by a registry switch; when it is off, the file is left as produced.
            If Not DocumentManagement.Registry.EnableDigitalSignatureForZugFerdDocuments.Value Then Return

            Dim tempDirectoryPath As String = Portal.CurrentInstance.TempPath & "Reports\" & Guid.NewGuid().ToString()
            If Not System.IO.Directory.Exists(tempDirectoryPath) Then System.IO.Directory.CreateDirectory(tempDirectoryPath)

            ' The signed output goes to a separate file named after the identifier and is then
            ' copied over the input path, so callers keep using the same path.
            Dim signedReportPath = System.IO.Path.Combine(tempDirectoryPath, identifier & ".pdf")

            Try
                ' The signing service is chosen for the user of the passed portal, while the
                ' temporary folder comes from Portal.CurrentInstance.
                Dim reportSigningService = ContainerFactory.GetItem(Of Nortavex.DigitalSignature.IDigitalSigningServiceFactory)(Nothing).GetDigitalSigningService(signingPortal.User.UniqueId)
                reportSigningService.SignPDF(reportFileName, signedReportPath)
                System.IO.File.Copy(signedReportPath, reportFileName, True)
            Finally
                ' Removes the signed copy and its folder; a failure is logged rather than thrown,
                ' so the already overwritten original is kept.
                If (Not String.IsNullOrEmpty(signedReportPath)) Then
                    Try
                        System.IO.File.Delete(signedReportPath)
                        System.IO.Directory.Delete(tempDirectoryPath, True)
                    Catch ex As Exception
                        Portal.CurrentInstance.Trace.Log(ex, "Failed to delete temporary pdf file " & signedReportPath)
                    End Try
                End If
            End Try
        End Sub

        Protected Overrides Sub OnEsrReportCreated(dbs As DBScript, biDoc As DocumentBase, emailID As ResolveID, reportFileName As String)
            ' The ESR report file is attached to the document record only, with default arguments
            ' and no source-document item.
            documentService.CreateAttachment(dbs, biDoc.ID, reportFileName)
        End Sub

    End Class
End Namespace
