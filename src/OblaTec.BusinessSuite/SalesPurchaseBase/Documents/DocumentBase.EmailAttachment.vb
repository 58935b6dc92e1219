' Defines the document behaviour for emailing documents as attachments, plus helpers for
' address-target account lookups, rate assignment and recipient mail addresses. The two shared
' actions handle the selected documents differently. The older one opens them read-only and hands
' them all to SendAsEmailAttachment. The service-based one runs a per-document delegate through
' RunAsBackgroundProcessAsync. That helper acts on the calling item directly for a single
' selection and otherwise works through a background process with progress and cancellation. Each
' opened document is closed once its work ends.
Imports System.ComponentModel
Imports OblaTec.BW2Browser
Imports OblaTec.BW2Browser.BusinessObjects
Imports OblaTec.BW2Browser.Common
Imports OblaTec.BW2Browser.Data
Imports OblaTec.BW2Browser.Web
Imports OblaTec.BW2Browser.Forms
Imports OblaTec.BW2Browser.Translations
Imports OblaTec.BW2Browser.Diagnostics
Imports Nortavex
Imports Nortavex.Controls
Imports System.Linq
Imports OblaTec.BW2Browser.Permissions
Imports Nortavex.Common
Imports OblaTec.BusinessSuite.Analyses
Imports Nortavex.Diagnostics
Imports Nortavex.Diagnostics.Extensions
Imports System.Web
Imports OblaTec.BusinessSuite.Common
Imports OblaTec.BW2Browser.Utils
Imports OblaTec.BusinessSuite.Common.Calculation
Imports OblaTec.BW2Browser.UI
Imports Nortavex.BW2Client.Extensions
Imports System.Threading.Tasks
Imports OblaTec.BusinessSuite.Exchange
Imports System.Collections.Generic
Imports OblaTec.BusinessSuite.Reminder
Imports OblaTec.BW2Browser.BW2Extensions
Imports Nortavex.Shared
Imports Nortavex.EBill
Imports Nortavex.DocumentServer
Imports Nortavex.Business.Documents
Imports Nortavex.Business.Common.ItemEmails
Imports Nortavex.Controls.Validation

Namespace SalesPurchaseBase.Documents

    Partial Public MustInherit Class DocumentBase
        Inherits BusinessSuiteBase

#Region "Methods"

        ''' <summary>
        ''' Builds the property name from Prefix, the postfix and "_Account_ID", so a postfix of
        ''' "Delivery" reads Prefix &amp; "Delivery_Account_ID". It returns 0 when no such property
        ''' exists, so callers get 0 rather than an error for unsupported address targets.
        ''' </summary>
        Protected Overridable Function GetAccountIdForSetAddressDocumentTo(ByVal PropAddressToPostfix As String) As Int64

            Dim Result As Int64
            If Properties.Exists(Prefix + PropAddressToPostfix + "_Account_ID") Then
                Result = Properties(Prefix + PropAddressToPostfix + "_Account_ID").ValueAsInt64
            Else
                Result = 0
            End If

            Return Result

        End Function

        ''' <summary>
        ''' Mirrors GetAccountIdForSetAddressDocumentTo with the "_AccountContact_ID" suffix, and
        ''' also falls back to 0 when the property is absent.
        ''' </summary>
        Protected Overridable Function GetAccountContactIdForSetAddressDocumentTo(ByVal PropAddressToPostfix As String) As Int64

            Dim Result As Int64
            If Properties.Exists(Prefix + PropAddressToPostfix + "_AccountContact_ID") Then
                Result = Properties(Prefix + PropAddressToPostfix + "_AccountContact_ID").ValueAsInt64
            Else
                Result = 0
            End If

            Return Result

        End Function

#Region "REMINDER"


        ''' <summary>
        ''' Sends the document as email attachment.
        ''' </summary>
        ''' <param name="aci">The action caller info.</param>
        ''' <remarks></remarks>
        <Obsolete("Replaced by BusinessItemEmailService and should be removed in future versions")>
        <CallableAction(CallableActionMode.SharedAction)>
        Public Shared Async Sub SendAsEmailAttachment(ByVal aci As ActionCallerInfo)
            ' Declared outside the Try so the Finally block can close whatever was opened, even if
            ' opening or emailing fails partway.
            Dim sender As BusinessItem() = Nothing
            Try
                ' Progress
                With Portal.CurrentInstance.Application.ProgressBarProvider
                    .ProgressBarVisible = True
                    .ProgressBarText = Portal.CurrentInstance.Translation.GetFieldCurrentCaption("SendAsEmailAttachment", Nothing)
                End With

                ' Open Document
                sender = Portal.CurrentInstance.OpenItems(aci.RelatedItemIDRange, aci.RelatedItemBOIDRange, BusinessItem.OpenStyle.OpenReadOnly, Nothing, Nothing)

                ' The document windows follow the count of saved email ids. A single email opens
                ' for editing right away, several give one summary message, and zero or Nothing
                ' shows nothing.
                Dim emailIds As IList(Of String) = Await New SendAsEmailAttachment(Portal.CurrentInstance).SaveEmails(sender)
                ' Opening windows or message boxes only happens in interactive sessions.
                ' Non-interactive runs just save the emails.
                If Portal.CurrentInstance.Application.Interactive AndAlso emailIds IsNot Nothing Then
                    If emailIds.Count = 1 Then
                        Portal.CurrentInstance.OpenItem(emailIds(0), BusinessItem.OpenStyle.OpenForWrite).Show()
                    ElseIf emailIds.Count > 1 Then
                        Portal.CurrentInstance.Application.StartItem.MsgBox("SalesPurchaseDocumentEmailAttachmentsGenerated", "SendAsEmailAttachment", MessageBoxStyle.Information, MessageBoxButtonStyle.OkOnly, Nothing, "")
                    End If
                End If
            Catch ex As Exception
                ' Any failure is logged and swallowed, so the action never rethrows to its caller.
                Portal.CurrentInstance.Trace.Log(ex, Nothing)
            Finally
                ' The progress bar is hidden and every opened item that is still open is closed,
                ' whether the emails were saved or not.
                Portal.CurrentInstance.Application.ProgressBarProvider.ProgressBarVisible = False
                If Not sender Is Nothing Then
                    For Each item In sender
                        If Not item Is Nothing AndAlso Not item.IsClosed Then
                            item.Close()
                        End If
                    Next
                End If
            End Try

        End Sub

        ''' <summary>
        ''' Sends the documents as email attachment by the email service.
        ''' </summary>
        ''' <param name="aci">The action caller info.</param>
        ''' <remarks></remarks>
        <CallableAction(CallableActionMode.SharedAction)>
        Public Shared Async Sub SendAsEmailAttachmentByEmailService(ByVal aci As ActionCallerInfo)
            ' The delegate runs once per document. Because the delivered flag and Save come after
            ' the awaited email creation, a document is only marked delivered when the email call
            ' completes. If it throws, RunAsBackgroundProcessAsync catches the exception and the
            ' document stays unchanged.
            RunAsBackgroundProcessAsync(aci, Async Function(document As DocumentBase)
                                                 Await BusinessItemEmailServiceSelector.TryGetService(document.UniqueId).CreateEmailAccordingToMode(New BusinessItemEmailCommand() With {.EmailType = BusinessItemEmailType.Attachment, .UniqueId = document.UniqueId})
                                                 document.SetDocumentDelivered(True)
                                                 document.Save()
                                             End Function)
        End Sub

        ''' <summary>
        ''' Takes two paths. A single selected item whose calling item is a DocumentBase runs the
        ''' action inline on that already-open item, which is not closed here. Otherwise it runs a
        ''' background process that opens, processes and closes each selected document in turn.
        ''' </summary>
        Private Shared Async Sub RunAsBackgroundProcessAsync(ByVal aci As ActionCallerInfo, ByVal action As Func(Of DocumentBase, Task))
            ' Exits on a null or empty range.
            If aci.RelatedItemIDRange Is Nothing OrElse aci.RelatedItemIDRange.Length = 0 Then
                Exit Sub
            End If

            Dim callingItem As BusinessItem = aci.GetCallingBusinessItem(False)
            If aci.RelatedItemIDRange.Length = 1 AndAlso TypeOf callingItem Is DocumentBase Then
                Try
                    Await action(DirectCast(callingItem, DocumentBase))
                Catch ex As Exception
                    ' A failure on the single inline document is recorded with its number instead
                    ' of propagating.
                    ts.Error1(ex, String.Format("BackGround action for document {0} failed", DirectCast(callingItem, DocumentBase).Number))
                End Try
            Else
                ' The process disposes itself automatically. It stays open after completion or
                ' failure so the user can see the outcome.
                Dim settings As New BackgroundProcessSettings() With {.IsAutoDispose = True, .KeepOpenOptions = BackgroundProcessKeepOpenOptions.KeepOpenCompletedFailed}
                Await callingItem.ExecuteAsBackgroundProcessAsync(settings,
                    Async Function(backgroundProcess As IBackgroundProcess) As Task
                        ' Progress is reported as done/total. With three documents it goes 0/3,
                        ' 1/3, 2/3, 3/3, and then a final 3/3 carrying the "Finished" caption.
                        Dim progress As ProgressEventArgs = New ProgressEventArgs(0, aci.RelatedItemIDRange.Length, String.Empty)
                        backgroundProcess.OnProgressChanged(progress)
                        Dim index As Integer = 0
                        For Each itemUniqueId In aci.RelatedItemUniqueIdRange
                            ' Cancellation is checked before each document, so the document in
                            ' progress finishes and the remaining ones are skipped by the thrown
                            ' exception.
                            If backgroundProcess.CancellationToken.IsCancellationRequested Then
                                Throw New BW2CancelledByUserException("Cancelled", Nothing)
                            End If
                            ' Each document is opened with the normal open style, and the Finally
                            ' block closes it whether the action succeeds or fails.
                            Dim document As DocumentBase = callingItem.Portal.OpenTypedItem(Of DocumentBase)(itemUniqueId, BusinessItem.OpenStyle.Normal)
                            Try
                                backgroundProcess.SetInfoLine1(document.Number)
                                Await action(document)
                            Catch ex As Exception
                                ' Catching per document keeps one failing document from stopping
                                ' the rest of the loop.
                                ts.Error1(ex, String.Format("BackGround action for document {0} failed", document.Number))
                            Finally
                                BusinessItem.CloseItemIfOpen(document)
                            End Try
                            index += 1
                            progress = New ProgressEventArgs(index, aci.RelatedItemIDRange.Length, String.Empty)
                            backgroundProcess.OnProgressChanged(progress)
                        Next
                        progress = New ProgressEventArgs(aci.RelatedItemIDRange.Length, aci.RelatedItemIDRange.Length, callingItem.Portal.Application.StartItem.GetCaptionByKey("Finished"))
                        backgroundProcess.OnProgressChanged(progress)
                    End Function, False)
            End If
        End Sub

#End Region

        ''' <summary>
        ''' Gibt die Standard-Mailing-Addresse des Dokumentempfängers zurück
        ''' </summary>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Overridable Function GetDefaultRecipientMailingAddress() As String
            ' Delegates to DocumentRecipientLoader with this document's account, contact, company
            ' site and the Boid of its UniqueId.
            Return DocumentRecipientLoader.GetDefaultRecipientMailingAddress(Portal, AccountId, AccountContactId, CompanySiteId, UniqueId.Boid)
        End Function

        ''' <summary>
        ''' Assigns the rates.
        ''' </summary>
        ''' <param name="ratesToAssign">List of rates to assign.</param>
        ''' <remarks></remarks>
        Protected Sub AssignRates(ByVal ratesToAssign As List(Of (String, Decimal)))
            ' The first pass writes only values that differ from the current ones, so unchanged
            ' properties are left untouched.
            For Each rtr In ratesToAssign
                If Not Properties(rtr.Item1).ValueAsDecimal = rtr.Item2 Then
                    Properties(rtr.Item1).ManagedValue = rtr.Item2
                End If
            Next
            ' The second pass reads every value back and throws if any did not stick. If the same
            ' property appears twice with different rates, the later write wins and the check on
            ' the earlier entry throws. For example, ("X", 1) then ("X", 2) leaves 2, so the first
            ' comparison fails.
            For Each rtr In ratesToAssign
                If Not Properties(rtr.Item1).ValueAsDecimal = rtr.Item2 Then
                    Throw New LocalizableException("Failed to assign")
                End If
            Next
            ' Amounts are recalculated once, and only when at least one listed property reports a
            ' change. An empty list assigns nothing and triggers no recalculation.
            If ratesToAssign.Select(Function(x) x.Item1).Any(Function(x)
                                                                 Return Properties(x).HasChanged
                                                             End Function) Then
                UpdateAmounts()
            End If
        End Sub

        ''' <summary>
        ''' Überprüft ob das Business-Item in einem Financial-Statement verwendet werden kann.
        ''' 
        ''' !!!Ausschlaggebend(e) Status-Eigenschaft(en)
        ''' muss in der Ableitung implementiert werden!!!
        ''' </summary>
        Protected Overridable Function CanBeLinkedToFinancialStatement() As Boolean
            ' The base class always answers False, so only derived documents that override this
            ' with their own status checks can be linked to a financial statement.
            Return False
        End Function

#End Region

    End Class

End Namespace
