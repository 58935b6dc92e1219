Imports System.Text

Imports OblaTec.BW2Browser
Imports OblaTec.BW2Browser.BusinessObjects
Imports OblaTec.BW2Browser.Tools

Imports Nortavex
Imports Nortavex.BW2Client.Extensions
Imports Nortavex.ObjectModel

Namespace Sales.Documents
''' <summary>
''' This form is obsolete.
''' </summary>
<Obsolete()>
Public Class OverviewSalesDocuments
    Inherits BusinessSuiteBase

    ''' <summary>
    ''' Calls the base first so its menus exist before the shop import entry is appended; users
    ''' outside the e-commerce role never get the entry, so the import case in
    ''' OnMenuItemClickInternal is not reachable from this menu for them.
    ''' </summary>
    Protected Overrides Sub OnCreate()

        MyBase.OnCreate()

        ' Only eShop operators get the import menu.
        If Portal.User.IsInRole(Nortavex.Business.Constants.Security.Roles.ECommerce.Guid) Then
            ' The first argument, ImportFromEShop, is the key that the Select Case in
            ' OnMenuItemClickInternal matches; renaming one without the other disconnects the menu
            ' entry from the import.
            Dim mi As MenuItem = Menus.Add("ImportFromEShop", "ImportFromWebShop", "LogProductsShop", "")
            ' Stores semicolon-separated key=value pairs under the properties key, placing the
            ' entry in a group named eshop with the caption eShop.
            mi.CustomData(MenuItem.PROPERTIES_KEY) = "group=eshop;groupText=eShop"
        End If
    End Sub

    ''' <summary>
    ''' The base handler runs first for every click and every button, so its own menu keys keep
    ''' working; this override only adds the shop import on top.
    ''' </summary>
    Protected Overrides Sub OnMenuItemClickInternal(ByVal sender As OblaTec.BW2Browser.Tools.MenuItem, ByVal Button As System.Windows.Forms.MouseButtons)
        MyBase.OnMenuItemClickInternal(sender, Button)

        ' Only a left click starts the import; other buttons still reach the base handler.
        If (Button = Windows.Forms.MouseButtons.Left) Then
            ' Keys other than ImportFromEShop fall through with no action here.
            Select Case sender.Key
                Case "ImportFromEShop"
                    ' All settings are filled in before ExecuteAsBackgroundProcess receives them;
                    ' the title is passed as the plain text SalesDocuments.
                    Dim settings As New BackgroundProcessSettings()
                    settings.Title = "SalesDocuments"
                    settings.IsAutoDispose = True
                    ' The import cannot be cancelled from the progress window; it stays open only
                    ' on validation errors or cancel.
                    settings.IsAllowCancel = False
                    settings.KeepOpenOptions = BackgroundProcessKeepOpenOptions.KeepOpenAfterCancel
                    ' The lambda gets the background process, used only to report progress, and an
                    ' interactive channel used to ask the user questions during the import; the
                    ' dictionary, the flag and the handlers are created inside it, so each run
                    ' starts with fresh state.
                    Me.ExecuteAsBackgroundProcess(settings, _
                                                 Sub(backgroundProcess As IBackgroundProcess, interactive As IInteractive)
                                                     ' Forwards import progress to the background process
                                                     ' display.
                                                     Dim backgroundProgressHandler As EventHandler(Of ProgressEventArgs) = _
                                                         Sub(sender_p As Object, e As ProgressEventArgs)
                                                             ' Passes the import component's progress arguments
                                                             ' straight through unchanged.
                                                             backgroundProcess.OnProgressChanged(e)
                                                         End Sub
                                                     ' Set once the user answers Yes; later differences
                                                     ' are still recorded but no longer asked about.
                                                     Dim isContinueByDefault = False
                                                     ' Keyed by sales document number with the total
                                                     ' amount difference as value; filled by the
                                                     ' validation handler and read after the import to
                                                     ' build the notification body.
                                                     Dim differentAmountsOrders As New Dictionary(Of Integer, Decimal)
                                                     ' Raised by the import for an order whose total
                                                     ' differs from the shop total; throwing from this
                                                     ' handler is how a No answer stops ImportOrders.
                                                     Dim totalAmountValidationHandler As EventHandler(Of IEShopImport.OrderValidationEventArgs) =
                                                         Sub(sender_p As Object, e As IEShopImport.OrderValidationEventArgs)
                                                             ' Recorded before asking, so each difference is in
                                                             ' the summary whatever the answer. A second
                                                             ' difference for the same document number throws
                                                             ' from Dictionary.Add.
                                                             differentAmountsOrders.Add(e.SalesDocumentNumber, e.TotalAmountDifference)
                                                             ' After a Yes, this check skips the dialog, so no
                                                             ' further prompts appear for the rest of this run.
                                                             If Not isContinueByDefault Then
                                                                 Dim msg As New LocalizableMessage("ShopOrderValidationWarning",
                                                                                                   "Total amount of the imported sales document differs from the shop order total amount for [{totalAmountDifference:f2}]. " &
                                                                                                   "Would you like to continue? Press [Yes] to continue and ignore any differences, [No] to stop the import or [Cancel] to continue the import but be notified on the next validation failure. " &
                                                                                                   "Regardless of your choice, you will receive a notification email with the summary of amount validation errors")
                                                                 ' Fills the {totalAmountDifference:f2} placeholder,
                                                                 ' shown with two decimals.
                                                                 msg.SetDecimal("totalAmountDifference", e.TotalAmountDifference)
                                                                 ' Ask returns the user's answer, and the handler
                                                                 ' acts on it before control goes back to the import.
                                                                 Dim popupInfo = New AskInformationInfo(Of YesNoCancelResult)() With {.Message = LocalizableMessageTranslator.Translate(msg)}
                                                                 Dim result = interactive.Ask(popupInfo)
                                                                 ' Cancel sets nothing and does not throw, so the
                                                                 ' import goes on and the next difference asks again.
                                                                 If result = YesNoCancelResult.Yes Then
                                                                     ' Only the flag changes; the current order is
                                                                     ' already recorded and the import carries on.
                                                                     isContinueByDefault = True
                                                                 ElseIf result = YesNoCancelResult.No Then
                                                                     ' throw with known exception type in order not to send a backend exception notification
                                                                     Throw New OblaTec.BW2Browser.BusinessObjects.BW2CancelledByUserException("Cancelled", Nothing)
                                                                 End If
                                                             End If
                                                         End Sub
                                                     ' Raised when an order fails to import; the handler
                                                     ' passes its decision back only through e.Skip.
                                                     Dim errorHandler As EventHandler(Of IEShopImport.OrderErrorEventArgs) = _
                                                         Sub(sender_p As Object, e As IEShopImport.OrderErrorEventArgs)
                                                             ' Unlike the validation prompt this one has no
                                                             ' remember option, so every failed order asks again.
                                                             Dim msg As New LocalizableMessage("ShopOrderErrorQuestion",
                                                                                           "Import of sales document with key [{key}] has failed. " &
                                                                                           "Would you like to continue? Press [Yes] to continue and skip the document, [No] to stop the import. " &
                                                                                           "After skipping a valid shop order, you should manually create a sales document in Prime in order not to lose the order. " &
                                                                                           "If you stop the import, you will be able to analyze the data in the transaction details and retry importing the order. " &
                                                                                           "Details: [{message}]")
                                                             ' Fills the {key} placeholder with the failing
                                                             ' order's key and, on the next line, {message} with
                                                             ' the error text from the event.
                                                             msg.SetString("key", e.Key)
                                                             msg.SetString("message", e.Message)
                                                             ' A two-way question, so there is no Cancel branch
                                                             ' to handle here.
                                                             Dim popupInfo As New AskInformationInfo(Of YesNoResult)() With {.Message = LocalizableMessageTranslator.Translate(msg)}
                                                             Dim result = interactive.Ask(popupInfo)
                                                             ' Only Yes skips the failed order; any other answer
                                                             ' leaves Skip false.
                                                             If (result = YesNoResult.Yes) Then
                                                                 e.Skip = True
                                                             End If
                                                         End Sub

                                                     ' Initialize runs before the handlers are attached.
                                                     Dim importCom As IEShopImport = ContainerFactory.GetItem(Of IEShopImport)(Nothing)
                                                     importCom.Initialize()
                                                     ' Handlers are attached just before ImportOrders and
                                                     ' removed in the Finally, so they are attached only
                                                     ' for this run and the component no longer
                                                     ' references the closures afterwards.
                                                     AddHandler importCom.OnProgressChanged, backgroundProgressHandler
                                                     AddHandler importCom.OnOrderValidation, totalAmountValidationHandler
                                                     AddHandler importCom.OnOrderError, errorHandler
                                                     ' A failure or the No cancellation is not caught
                                                     ' here; it leaves the lambda after the Finally has
                                                     ' run.
                                                     Try
                                                     ' Events raised during this call reach the three
                                                     ' handlers above, which is where progress, amount
                                                     ' questions and error questions are handled.
                                                     importCom.ImportOrders()
                                                     Finally
                                                     ' Runs whether ImportOrders returns or throws,
                                                     ' including the No cancellation above, so the
                                                     ' removal and the notification below always happen.
                                                     RemoveHandler importCom.OnOrderError, errorHandler
                                                     RemoveHandler importCom.OnOrderValidation, totalAmountValidationHandler
                                                     RemoveHandler importCom.OnProgressChanged, backgroundProgressHandler

                                                     ' No notification when every order total matched.
                                                     If (differentAmountsOrders.Count > 0) Then
                                                         'notify the administrators about amount validation errors
                                                         Dim messageBuilder As New StringBuilder()
                                                         ' No sorting is applied, so lines appear in the
                                                         ' dictionary's enumeration order rather than by
                                                         ' document number.
                                                         For Each entry In differentAmountsOrders
                                                             ' One line per order, e.g. number 1042 with
                                                             ' difference 3.5 gives "1042: 3.50<br>", using the
                                                             ' current culture's decimal separator.
                                                             messageBuilder.AppendFormat("{0}: {1:f2}", entry.Key, entry.Value).Append("<br>")
                                                         Next
                                                         ' Sends the summary to the current user with
                                                         ' ItemUniqueId.Empty as the item, a subject taken
                                                         ' from the caption key and the br-separated list
                                                         ' built above as the body.
                                                         ContainerFactory.GetItem(Of INotificationService)(Nothing).TryCreateCurrentUserNotification(
                                                             New NotificationParameters(ItemUniqueId.Empty,
                                                                                        GetCaptionByKey("ShopOrderValidationErrorsNotificationSubject"),
                                                                                        messageBuilder.ToString()))
                                                     End If
                                                     End Try

                                                 End Sub)
            End Select
            End If
    End Sub

End Class
End Namespace
