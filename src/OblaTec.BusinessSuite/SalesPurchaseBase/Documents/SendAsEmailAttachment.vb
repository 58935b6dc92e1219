' Turns sales or purchase documents into draft email activities, each with the document's report
' attached as a PDF. SaveEmailsToDBScript runs in two passes. The first pass checks that every
' document has a report and groups the documents into MailInfo records, one per account and
' contact pair or one per document. The second pass calls CreateEmail once for each group, then
' attaches each document's report and, where needed, its Esr report. All writes go into one
' caller-supplied DBScript, which SaveEmails wraps in a transaction. Temporary PDFs are written to
' a GUID-named folder that is deleted as soon as each attachment has been queued.
Imports OblaTec.BW2Browser
Imports OblaTec.BW2Browser.Database
Imports OblaTec.BW2Browser.BusinessObjects
Imports Microsoft.VisualBasic
Imports System.IO
Imports System.Collections.Generic
Imports System.Linq
Imports System.Threading
Imports Nortavex
Imports Nortavex.ContainerFactory
Imports Nortavex.Business
Imports Nortavex.BW2Client
Imports Nortavex.BW2Client.Extensions
Imports Nortavex.Controls
Imports Nortavex.Business.Activities
Imports Nortavex.Shared
Imports Nortavex.Business.EmailAccountInfos
Imports Nortavex.ObjectModel

Namespace SalesPurchaseBase.Documents
    Public Class SendAsEmailAttachment
        Inherits Object
        ''' <summary>
        ''' Portal that supplies the user, registry values, cache, translations and database access
        ''' for every method here.
        ''' </summary>
        Protected m_Portal As BW2Browser.Portal
        ''' <summary>
        ''' Resolved once per instance by the field initializer, before the constructor body runs,
        ''' and used to queue both report attachments.
        ''' </summary>
        Protected documentService As Business.CRM.Documents.IDocumentService = GetItem(Of Business.CRM.Documents.IDocumentService)()
#Region " New()"
        ''' <summary>
        ''' Passing Nothing for a Long parameter yields 0, so this overload leaves
        ''' SenderEmailAccountId at 0 and CreateEmail keeps the default sender.
        ''' </summary>
        Public Sub New(p As BW2Browser.Portal)
            Me.New(p, Nothing)
        End Sub
        ''' <summary>
        ''' Sets the defaults: documents for the same account and contact share one email, the
        ''' report's text block becomes the body, and the format is HTML.
        ''' </summary>
        Public Sub New(p As BW2Browser.Portal, emailSenderItemId As Long)
            Me.m_Portal = p
            Me.GroupByAddressAndContact = True
            Me.UseReportTextBlock = True
            EmailFormat = EmailAccountInfos.EmailFormat.Html
            SenderEmailAccountId = emailSenderItemId
        End Sub
#End Region
        ''' <summary>
        ''' Item ID of the email account to send from; 0 means none is configured, so the From step
        ''' in CreateEmail is skipped.
        ''' </summary>
        Public Property SenderEmailAccountId As Long

        ''' <summary>
        ''' When False, SaveEmailsToDBScript gives every document its own email instead of merging
        ''' documents by account and contact.
        ''' </summary>
        Public Property GroupByAddressAndContact As Boolean

        ''' <summary>
        ''' When False, GetMailInfoByDocument leaves Body as Nothing, so no text block reaches the
        ''' email remarks.
        ''' </summary>
        Public Property UseReportTextBlock As Boolean
        ''' <summary>
        ''' Passed to the new email through its construction context; any format other than Html
        ''' also stops the text block from being added.
        ''' </summary>
        Public Property EmailFormat As EmailFormat

#Region "Email info gathering and attachment generation"
        ''' <summary>
        ''' Holds what one outgoing email needs. The IDs and Body come from the first document of a
        ''' group. The Subject gets the subject of each further document appended.
        ''' </summary>
        Public Class MailInfo
            Public Account_ID As Long
            Public AccountContact_ID As Long
            Public Project_ID As Long
            Public TextBlock_ID As Long
            Public Subject As String
            Public Body As String
            ''' <summary>
            ''' Positions in the Items array given to SaveEmailsToDBScript, in the order the
            ''' documents were grouped.
            ''' </summary>
            Public ItemIndexes As New List(Of Integer)
        End Class

        ''' <summary>
        ''' Override point for choosing the main report; returning 0 makes SaveEmailsToDBScript
        ''' throw and AttachEmailDocumentReportToDBScript return Nothing.
        ''' </summary>
        Protected Overridable Function GetDocumentReportId(biDoc As DocumentBase) As Long
            Return biDoc.GetDefaultReportID()
        End Function

        ''' <summary>
        ''' Override point for the Esr report; returning 0 means no second attachment is produced.
        ''' </summary>
        Protected Overridable Function GetEsrReportId(biDoc As DocumentBase) As Long
            Return biDoc.GetPaymentPartReportId()
        End Function

        Protected Overridable Function GetMailSubject(biDoc As DocumentBase) As String
            ' A per-user registry template; any prefix other than "Sales" reads the purchase key.
            Dim template = If(biDoc.Prefix = "Sales", m_Portal.GetUserRegistryEntryValue(Nortavex.Business.Constants.Sales.Registry.SalesDocumentEmailSubjectTemplateString.Value, m_Portal.User.ID), m_Portal.GetUserRegistryEntryValue(Nortavex.Business.Constants.Purchase.Registry.PurchaseDocumentEmailSubjectTemplateString.Value, m_Portal.User.ID))
            ' With no template, the subject is the caption and number, e.g. caption "Invoice" and
            ' number 1001 give "Invoice 1001".
            If String.IsNullOrEmpty(template) Then
                Return GetBusinessObjectCaption(biDoc) & " " & CStr(biDoc.Properties($"{biDoc.Prefix}Document_Number").Value)
            End If
            ' Only templates containing the "[{" marker are resolved against the document; any
            ' other text is used as a fixed subject.
            If Not String.IsNullOrEmpty(template) AndAlso template.IndexOf("[{") > -1 Then
                Return biDoc.ReplaceSQL(template)
            Else
                Return template
            End If
        End Function

        ''' <summary>
        ''' Builds the PDF name used both for the temp file and for the attachment, always ending in
        ''' a ".pdf" extension.
        ''' </summary>
        Public Overridable Function GetAttachmentFileName(biDoc As DocumentBase) As String
            ' Same registry lookup pattern as GetMailSubject, but keyed to the attachment-name
            ' template.
            Dim template = If(
                biDoc.Prefix = "Sales",
                m_Portal.GetUserRegistryEntryValue(Nortavex.Business.Constants.Sales.Registry.SalesDocumentAttachmentNameTemplateString.Value, m_Portal.User.ID),
                m_Portal.GetUserRegistryEntryValue(Nortavex.Business.Constants.Purchase.Registry.PurchaseDocumentAttachmentNameTemplateString.Value, m_Portal.User.ID)
            )
            Dim file As String
            ' Default name is the caption, number and account text, e.g. "Invoice 1001 Acme.pdf";
            ' when there is no account or its text is blank, ".pdf" is only added by the extension
            ' check further down.
            If String.IsNullOrEmpty(template) Then
                file = GetBusinessObjectCaption(biDoc)
                file = file & " " & CStr(biDoc.Properties($"{biDoc.Prefix}Document_Number").Value)
                Dim iAccount_ID As Long = biDoc.Properties($"{biDoc.Prefix}Document_Account_ID").Value
                ' Account ID 0 means the document has no account, so the cache lookup is skipped.
                If iAccount_ID <> 0 Then
                    Dim AccountText As String = m_Portal.Cache.GetItemTextMedium(iAccount_ID)
                    AccountText = AccountText.Trim
                    If Not String.IsNullOrEmpty(AccountText) Then
                        file = $"{file} {AccountText}.pdf"
                    End If
                End If
            Else
                ' Trimming first means a template of only spaces falls through to the literal
                ' branch as an empty string, which later becomes ".pdf".
                template = template.Trim
                If Not String.IsNullOrEmpty(template) AndAlso template.IndexOf("[{") > -1 Then
                    file = biDoc.ReplaceSQL(template)
                Else
                    file = template
                End If
                ' The cap applies before ".pdf" is added, so a 100-character resolved name becomes
                ' 80 characters plus ".pdf" (84 in total).
                If file.Length > 80 Then
                    file = Left(file, 80)
                End If
                ' The case-insensitive check avoids doubling the suffix when the template already
                ' ends in ".PDF" or ".pdf".
                If Not file.EndsWith(".pdf", System.StringComparison.InvariantCultureIgnoreCase) Then
                    file = $"{file}.pdf"
                End If
            End If
            ' Replacing every invalid file-name character, path separators included, with a space
            ' keeps the name a single segment, so Path.Combine in the attach methods cannot leave
            ' the temp folder.
            For Each c As Char In System.IO.Path.GetInvalidFileNameChars
                file = file.Replace(c, " ")
            Next
            ' Catches default names that never received ".pdf", e.g. "Invoice 1001" has no
            ' extension and becomes "Invoice 1001.pdf".
            If Not ".pdf".Equals(Path.GetExtension(file), StringComparison.InvariantCultureIgnoreCase) Then
                ' if the complete file name contains an extension then the attachment would be invalid without relaying on the appended "pdf"
                ' i.e. Opos_Ticket_141_1_20240909.client_334.pdf
                file = $"{Path.GetFileNameWithoutExtension(file)}.pdf"
            End If
            Return file
        End Function

        ''' <summary>
        ''' String.Replace changes every ".pdf" occurrence, matching case, e.g. "Invoice 1001.pdf"
        ''' becomes "Invoice 1001 QR.pdf".
        ''' </summary>
        Public Overridable Function GetAttachmentErsFileName(biDoc As DocumentBase) As String
            Return GetAttachmentFileName(biDoc).Replace(".pdf", " QR.pdf")
        End Function
        ''' <summary>
        ''' Returns the business object caption in the document's language, not the user's, so names
        ''' and subjects match the recipient's language.
        ''' </summary>
        Protected Function GetBusinessObjectCaption(biDoc As DocumentBase) As String
            Dim sFile As String = ""
            ' When both languages match, the document's own caption lookup is enough and no
            ' translation call is needed.
            If biDoc.LanguageNumber = m_Portal.User.CurrentLanguageNumber Then
                sFile = biDoc.GetCaptionByKey(biDoc.BusinessObject.CaptionKey)
            Else
                ' The language number is passed as two digits, e.g. 3 becomes "03", the same
                ' pattern used for the description columns.
                sFile = m_Portal.Translation.GetFieldCaption(biDoc.BusinessObject.CaptionKey, Format(biDoc.LanguageNumber, "00"), biDoc.BusinessSolution.GUID)
            End If
            Return sFile
        End Function

        ''' <summary>
        ''' Collects the IDs, the optional HTML body and the subject for the email that this
        ''' document starts.
        ''' </summary>
        Public Function GetMailInfoByDocument(biDoc As DocumentBase) As MailInfo
            Dim reportId = GetDocumentReportId(biDoc)
            Dim Account_ID = CType((biDoc.Properties($"{biDoc.Prefix}Document_Account_ID").Value), Long)
            Dim AccountContact_ID = CType((biDoc.Properties($"{biDoc.Prefix}Document_AccountContact_ID").Value), Long)
            Dim Project_ID = CType((biDoc.Properties($"{biDoc.Prefix}Document_Project_ID").Value), Long)
            ' The text block is looked up through the cache entry of the document's default
            ' report, so changing the report changes the body.
            Dim TextBlock_ID As Long = m_Portal.Cache.GetItemID(reportId, "[{Report_TextBlock_ID}]")
            Dim info = New MailInfo With {.Account_ID = Account_ID,
                                               .AccountContact_ID = AccountContact_ID,
                                               .Project_ID = Project_ID,
                                               .TextBlock_ID = TextBlock_ID}

            If UseReportTextBlock AndAlso TextBlock_ID <> 0 Then
                ' Reads the text block's description in the document's language and in the user's
                ' current language in one row.
                Dim ds As BW2Browser.Tools.Table = m_Portal.GetTable($"SELECT Description_Description{Format(biDoc.LanguageNumber, "00")} AS Remarks,
                    Description_Description{m_Portal.User.CurrentLanguage} AS RemarksCL
                    FROM terpCaptions 
                    JOIN terpDescriptions ON Description_ID = Caption_ID
                    WHERE Caption_BOID = {Nortavex.Business.Constants.Common.Objects.TextBlock.Id}
                    AND Caption_ID = " & TextBlock_ID)
                If ds.RowCount > 0 Then
                    Dim Remarks As String = ds.GetValueAsString(0, "Remarks")
                    ' Falls back to the user's language text when the document language has no
                    ' description.
                    If String.IsNullOrEmpty(Remarks) Then
                        Remarks = ds.GetValueAsString(0, "RemarksCL")
                    End If
                    ' The body becomes HTML here, which is why TryAddTextBlockToRemarks ignores it
                    ' for non-HTML emails.
                    info.Body = FormattedTextConverter.ConvertToHtml(Remarks)
                    ReplaceTextBlockPlaceholders(biDoc, info)
                End If
            End If

            ' The subject is set on every path, including when no text block is used.
            info.Subject = GetMailSubject(biDoc)
            Return info
        End Function

        ''' <summary>
        ''' Fills the placeholders in info.Body with property values from the document and its
        ''' account, contact and project.
        ''' </summary>
        Protected Sub ReplaceTextBlockPlaceholders(biDoc As DocumentBase, info As MailInfo)
            Dim placeholderService As IPlaceholderService = New PlaceholderService()
            ' Without placeholders, no items are opened and the body is left as it is.
            If placeholderService.ContainsPlaceholders(info.Body) Then
                Dim replacements As New Dictionary(Of String, Object)
                ' The document's properties are added first; since AddPropertiesToReplacements
                ' never overwrites a key, a document property hides a same-named property of the
                ' linked items.
                AddPropertiesToReplacements(biDoc, replacements)
                ' The account is always included, even when its ID is 0; the contact and project
                ' are added only when their IDs are nonzero.
                Dim uniqueIds = New List(Of ItemUniqueId) From {
                    New ItemUniqueId(info.Account_ID, m_Portal.GetItemBOID(info.Account_ID))
                }
                If info.AccountContact_ID <> 0 Then
                    uniqueIds.Add(New ItemUniqueId(info.AccountContact_ID, m_Portal.GetItemBOID(info.AccountContact_ID)))
                End If
                If info.Project_ID <> 0 Then
                    uniqueIds.Add(New ItemUniqueId(info.Project_ID, m_Portal.GetItemBOID(info.Project_ID)))
                End If
                Dim bis = m_Portal.OpenItems(uniqueIds.Select(Function(x) x.Id).ToArray(),
                                             uniqueIds.Select(Function(x) x.Boid).ToArray(),
                                             BusinessItem.OpenStyle.OpenReadOnly)
                ' The linked items are opened read-only and closed in Finally, so they are
                ' released even if reading properties throws.
                Try
                    For Each bi In bis
                        AddPropertiesToReplacements(bi, replacements)
                    Next
                Finally
                    m_Portal.CloseItems(bis)
                End Try

                ' Uses the current UI culture for formatting and the Error option for keys that
                ' are not found.
                placeholderService.Init(replacements, Thread.CurrentThread.CurrentUICulture, PlaceholderReplacementKeyNotFoundOption.Error)

                info.Body = placeholderService.ReplaceAsString(info.Body)
            End If
        End Sub
        ''' <summary>
        ''' First value wins: property names already present are skipped, so the order of calls
        ''' decides precedence.
        ''' </summary>
        Protected Sub AddPropertiesToReplacements(bi As BusinessItem, replacements As Dictionary(Of String, Object))
            For Each p In bi.Properties.GetProperties()
                If Not replacements.ContainsKey(p.Name) Then
                    replacements.Add(p.Name, p.Value)
                End If
            Next
        End Sub

        ''' <summary>
        ''' Describes the generated main report. AppendedReportIds lists the reports bound into the
        ''' same PDF, which SaveEmailsToDBScript checks before adding an Esr attachment.
        ''' </summary>
        Public Class GeneratedDocumentReportInfo
            Public ReportId As Long
            Public AppendedReportIds As List(Of Long)
        End Class

        ''' <summary>
        ''' Renders the main report to a temporary PDF and queues it as an attachment of emailID in
        ''' dbs. Returns Nothing when no report is assigned.
        ''' </summary>
        Protected Overridable Function AttachEmailDocumentReportToDBScript(dbs As DBScript, biDoc As DocumentBase, emailID As ResolveID) As GeneratedDocumentReportInfo
            Dim reportId = GetDocumentReportId(biDoc)
            If reportId = 0 Then
                Return Nothing
            End If

            ' A new GUID folder per call lets several documents with the same attachment name be
            ' rendered without clashing.
            Dim directoryPath As String = m_Portal.TempPath & "Reports\" & Guid.NewGuid.ToString
            If Not Directory.Exists(directoryPath) Then
                Directory.CreateDirectory(directoryPath)
            End If
            Dim report = Path.Combine(directoryPath, GetAttachmentFileName(biDoc))
            Dim info = New GeneratedDocumentReportInfo()
            info.ReportId = reportId
            Try
                ' A registry switch decides between a plain and a digitally signed PDF.
                Dim saveType As Reports.ReportEngine.ReportSaveType = Reports.ReportEngine.ReportSaveType.PDF
                If (Business.Constants.DocumentManagement.Registry.EnableDigitalSignatureForDocuments.Value = True) Then
                    saveType = Reports.ReportEngine.ReportSaveType.SignedPDF
                End If
                ' The engine is disposed before CreateAttachment, so the file is written and
                ' closed when it is handed over.
                Using re = New Reports.ReportEngine(biDoc, reportId, False, True)
                    re.SaveReportAs(report, saveType)
                    info.AppendedReportIds = re.ActiveReportReportBinder.AppendReportIds.ToList()
                End Using
                ' The folder is deleted as soon as this method returns, so the attachment has to
                ' take the file's contents during this call.
                Me.documentService.CreateAttachment(dbs, emailID, report, 0, Nothing, Nothing,
                                                    False, Nothing)
            Finally
                ' Cleanup runs whether rendering succeeded or threw; an exception from the Try
                ' block still propagates after it.
                If (directoryPath IsNot Nothing) AndAlso
                   Directory.Exists(directoryPath) Then
                    Try
                        Directory.Delete(directoryPath, True)
                    Catch ex As Exception
                        ' Cleanup failures are only logged, so they neither mask an earlier
                        ' exception nor fail the send.
                        BW2Browser.Portal.CurrentInstance.Trace.Log(ex, "Failed to delete temporary directory " + directoryPath)
                        ' If the folder cannot be removed, the method at least tries to remove the
                        ' PDF inside it.
                        If (report IsNot Nothing) Then
                            Try
                                IO.File.Delete(report)
                            Catch ex2 As Exception
                                BW2Browser.Portal.CurrentInstance.Trace.Log(ex2, "Failed to delete temporary pdf file " + report)
                            End Try
                        End If
                    End Try
                End If
            End Try
            Return info
        End Function

        ''' <summary>
        ''' Empty hook, called after the Esr attachment is queued and while the temporary file still
        ''' exists.
        ''' </summary>
        Protected Overridable Sub OnEsrReportCreated(dbs As DBScript, biDoc As DocumentBase, emailID As ResolveID, reportFileName As String)

        End Sub

        ''' <summary>
        ''' Same render, attach and clean-up sequence as the main report, but it uses the Esr report
        ''' and the " QR" file name and returns nothing.
        ''' </summary>
        Protected Overridable Sub AttachEmailEsrReportToDBScript(dbs As DBScript, biDoc As DocumentBase, emailID As ResolveID)
            Dim reportId = GetEsrReportId(biDoc)
            If reportId = 0 Then
                Return
            End If

            Dim directoryPath As String = m_Portal.TempPath & "Reports\" & Guid.NewGuid.ToString
            If Not Directory.Exists(directoryPath) Then
                Directory.CreateDirectory(directoryPath)
            End If
            Dim report = Path.Combine(directoryPath, GetAttachmentErsFileName(biDoc))
            Try
                Dim saveType As Reports.ReportEngine.ReportSaveType = Reports.ReportEngine.ReportSaveType.PDF
                If (Business.Constants.DocumentManagement.Registry.EnableDigitalSignatureForDocuments.Value = True) Then
                    saveType = Reports.ReportEngine.ReportSaveType.SignedPDF
                End If
                Using re = New Reports.ReportEngine(biDoc, reportId, False, True)
                    re.SaveReportAs(report, saveType)
                End Using
                Me.documentService.CreateAttachment(dbs, emailID, report, 0, Nothing, Nothing,
                                                    False, Nothing)
                ' Runs before the Finally block, so overrides can still read reportFileName.
                OnEsrReportCreated(dbs, biDoc, emailID, report)
            Finally
                If (directoryPath IsNot Nothing) AndAlso
                   Directory.Exists(directoryPath) Then
                    Try
                        Directory.Delete(directoryPath, True)
                    Catch ex As Exception
                        BW2Browser.Portal.CurrentInstance.Trace.Log(ex, "Failed to delete temporary directory " + directoryPath)
                        If (report IsNot Nothing) Then
                            Try
                                IO.File.Delete(report)
                            Catch ex2 As Exception
                                BW2Browser.Portal.CurrentInstance.Trace.Log(ex2, "Failed to delete temporary pdf file " + report)
                            End Try
                        End If
                    End Try
                End If
            End Try
        End Sub

        ''' <summary>
        ''' Builds an unsaved draft email for the document. The caller must save it before
        ''' attachments refer to its unique ID.
        ''' </summary>
        Public Overridable Async Function CreateEmail(biDoc As DocumentBase, info As MailInfo) As Task(Of BusinessItem)
            ' The default recipient decides the account, contact and To address; when there is
            ' none, the IDs from info are used and To stays empty.
            Dim recipientInfo = Await biDoc.GetDefaultEmailRecipient()
            Dim recipient As DocumentRecipientData = recipientInfo
            Dim constructionContext As IBusinessItemConstructionContext = New ConstructionContext()

            ' The format must be in the construction context because it is used when the item is
            ' created.
            constructionContext.SetValue(Of EmailFormat)("EmailFormat", Me.EmailFormat)

            Dim emailItem = CType(biDoc.CreateItem(Nortavex.Business.Constants.Activities.Objects.Email.Guid,
                                                      constructionContext), Activities.EmailBase)
            ' Every email is assigned to the current user and starts with the draft status.
            emailItem.Properties("Activity_AssignedTo_Personnel_ID").Value = m_Portal.User.ID
            emailItem.Properties("Activity_Project_ID").ManagedValue = info.Project_ID
            emailItem.Properties("Activity_Status_Dimension_ID").Value = Business.Constants.Activities.Dimensions.EmailStatusDraft.Id
            emailItem.Properties("Activity_Subject").ManagedValue = info.Subject
            If recipient Is Nothing Then
                emailItem.Properties("Activity_Account_ID").ManagedValue = info.Account_ID
                emailItem.Properties("Activity_AccountContact_ID").ManagedValue = info.AccountContact_ID
            Else
                emailItem.Properties("Activity_Account_ID").ManagedValue = recipient.AccountId
                emailItem.Properties("Activity_AccountContact_ID").ManagedValue = recipient.AccountContactId
                emailItem.Properties("Activity_To").ManagedValue = recipient.EmailAddress
                ' The signature is reset after the recipient fields are set, so it is built for
                ' the chosen recipient.
                emailItem.ResetSignature()
            End If

            ' The configured sender is applied only when its cached email address is not empty.
            If SenderEmailAccountId <> 0 Then
                Dim emailAccountEmail = m_Portal.Cache.GetItemText(SenderEmailAccountId, "[{EmailAccount_Email}]")

                If Not String.IsNullOrEmpty(emailAccountEmail) Then
                    emailItem.Properties("Activity_From").Value = emailAccountEmail

                    ' An empty value right after assignment is treated as the user not being
                    ' allowed to use that account, and the whole send is stopped.
                    If String.IsNullOrEmpty(emailItem.Properties("Activity_From").ValueAsString) Then
                        Throw New LocalizableException("DeliveryEmailAccountSecurity", "You are not authorized to use the email account which has been configured for the delivery of sales documents")
                    End If

                    ' When the email item is not visible, the signature is replaced here to match
                    ' the new sender.
                    If Not emailItem.Visible Then
                        emailItem.ReplaceSignature()
                    End If
                End If
            End If

            ' In non-interactive runs, except for API users, an email still without a sender falls
            ' back to the current user's own address.
            If emailItem.Properties("Activity_From").IsEmpty _
                AndAlso Not m_Portal.Application.Interactive AndAlso Not m_Portal.User.IsAPIUser Then

                Dim emailAddress As String = GetItem(Of Nortavex.Business.Common.IEmailAddressService)().GetItemEmailAddress(m_Portal.User.ID)
                If Not String.IsNullOrEmpty(emailAddress) Then

                    emailItem.Properties("Activity_From").Value = emailAddress
                    emailItem.ReplaceSignature()
                End If
            End If

            ' Added after the account and contact fields are set, because adding the text block
            ' can change them (see below).
            TryAddTextBlockToRemarks(info, emailItem)

            If recipient IsNot Nothing Then ' the TextBlock placeholder replacement has overwritten the Account_ID information with the current person instead of the recipient therefore we are restoring it here.
                emailItem.Properties("Activity_Account_ID").ManagedValue = info.Account_ID
                emailItem.Properties("Activity_AccountContact_ID").ManagedValue = info.AccountContact_ID
                emailItem.Properties("Activity_To").ManagedValue = recipient.EmailAddress
            End If
            Return emailItem
        End Function

        ''' <summary>
        ''' Adds the HTML body to the remarks; a Body of Nothing reaches the call when no text block
        ''' was used.
        ''' </summary>
        Protected Sub TryAddTextBlockToRemarks(info As MailInfo, emailItem As Activities.EmailBase)
            ' The body was converted to HTML in GetMailInfoByDocument, so it is skipped for any
            ' other email format.
            If (EmailFormat <> EmailAccountInfos.EmailFormat.Html) Then
                Return
            End If

            emailItem.TryAddHtmlToRemarks(info.Body)
        End Sub

        ''' <summary>
        ''' Wraps SaveEmailsToDBScript in one transaction, so the emails and all their attachments
        ''' are written together by the single Execute.
        ''' </summary>
        Public Overridable Async Function SaveEmails(Items() As BusinessItem) As Task(Of IList(Of String))
            Dim guids As IList(Of String) = Nothing
            Using dbs = m_Portal.CreateDBScript()
                dbs.AddBeginTransaction()
                dbs.AddCommitAllTransactionsOnExecute()
                ' The script is only built here; nothing reaches the database until Execute, and
                ' an exception before that skips it.
                guids = Await SaveEmailsToDBScript(dbs, Items)
                dbs.Execute()
            End Using
            Return guids
        End Function
        ''' <summary>
        ''' Adds emails and attachments for Items to dbs and returns the GUIDs of the new emails,
        ''' one per group.
        ''' </summary>
        Public Overridable Async Function SaveEmailsToDBScript(dbs As DBScript, Items() As BusinessItem) As Task(Of IList(Of String))
            Dim infos As New List(Of MailInfo)
            ' Walks the array from last to first, so the last document of a group creates its
            ' MailInfo. With three items where 0 and 2 share account and contact, group A gets
            ' indexes [2, 0] and subject "S2; S0", and group B gets [1].
            For i = Items.GetUpperBound(0) To 0 Step -1
                Dim biDoc = CType(Items(i), DocumentBase)
                Dim reportId = GetDocumentReportId(biDoc)
                ' Every document is checked in this first pass, so a missing report throws before
                ' any email or attachment is added to the script.
                If reportId = 0 Then
                    ' to replace "No item selected" message with something more meaningful
                    Throw New ArgumentException($"{GetBusinessObjectCaption(biDoc)} {CStr(biDoc.Properties($"{biDoc.Prefix}Document_Number").Value)} has no report assigned")
                End If
                Dim info As MailInfo = Nothing
                ' Matching uses both IDs; the same account with a different contact, including
                ' contact 0, starts a new group.
                If GroupByAddressAndContact Then
                    Dim Account_ID = CType(biDoc.Properties($"{biDoc.Prefix}Document_Account_ID").Value, Long)
                    Dim AccountContact_ID = CType(biDoc.Properties($"{biDoc.Prefix}Document_AccountContact_ID").Value, Long)
                    ' A linear search of the groups found so far; this is fine because each
                    ' account and contact pair appears in only one entry.
                    For j = 0 To infos.Count - 1
                        If infos(j).Account_ID = Account_ID AndAlso infos(j).AccountContact_ID = AccountContact_ID Then
                            info = infos(j)
                            Exit For
                        End If
                    Next
                End If
                If info Is Nothing Then
                    info = GetMailInfoByDocument(biDoc)
                    infos.Add(info)
                Else
                    ' A merged document adds only its subject; the body, project and text block
                    ' stay those of the group's first document.
                    info.Subject &= "; " & GetMailSubject(biDoc)
                End If
                info.ItemIndexes.Add(i)
            Next
            ' Counts documents across all groups for the progress bar, e.g. with three items it
            ' shows 0, 33.3 and 66.7 before each document.
            Dim index As Integer = 0
            Dim guids As New List(Of String)
            For Each info In infos
                Dim Item As BusinessItem = Nothing
                For Each iIndex In info.ItemIndexes
                    m_Portal.Application.ProgressBarProvider.ProgressBarPercent = (index * 100 / Items.Length)
                    Dim biDoc = CType(Items(iIndex), DocumentBase)
                    ' The email is created from the group's first document, so that document's
                    ' recipient is used for the whole group.
                    If Item Is Nothing Then
                        Item = Await CreateEmail(biDoc, info)
                        ' Saving first gives the email a unique ID that the attachments below can
                        ' refer to within the same script.
                        Item.SaveAndCloseToDBScript(dbs)
                        guids.Add(Item.GUID)
                    End If
                    Dim emailItemID As ResolveID = New ResolveID(Item.UniqueId, True)
                    Dim generatedFilesInfo = AttachEmailDocumentReportToDBScript(dbs, biDoc, emailItemID)
                    If generatedFilesInfo Is Nothing OrElse (generatedFilesInfo.AppendedReportIds.Count() = 0) OrElse (Not generatedFilesInfo.AppendedReportIds.Contains(GetEsrReportId(biDoc))) Then ' if esr report is appended with sales report it has already been created/attached via ReportBinder when generating sales report
                        AttachEmailEsrReportToDBScript(dbs, biDoc, emailItemID)
                    End If
                    ' Advances once per document, not once per email, so the progress bar reflects
                    ' attachment work.
                    index += 1
                Next
            Next
            Return guids
        End Function
#End Region
    End Class
End Namespace
