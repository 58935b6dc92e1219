' Adds an admin-only menu entry that imports customers from a web shop as a background process,
' then tells the current user which stored accounts the imported customers matched. The click
' handler creates the import service, attaches progress and duplicate handlers, runs
' ImportCustomers, detaches them, and only then builds the notification from the ids collected
' during the import.
Imports System.Text
Imports System.Windows.Forms
Imports Nortavex
Imports Nortavex.BW2Client.Extensions

Namespace Accounts

    <Obsolete()>
    Public Class OverviewAccounts
        Inherits BusinessSuiteBase

        Protected Overrides Sub OnCreate()
            MyBase.OnCreate()

            ' Only administrators get the menu item, so only they can reach the ImportFromEShop
            ' case in the click handler.
            If Portal.User.IsAdmin Then
                ' The properties string places the item in an "eShop" menu group.
                Me.Menus.Add("ImportFromEShop", "ImportFromWebShop", "LogProductsShop", "").CustomData(OblaTec.BW2Browser.Tools.MenuItem.PROPERTIES_KEY) = "group=eshop;groupText=eShop"
            End If
        End Sub

        Protected Overrides Sub OnMenuItemClickInternal(sender As OblaTec.BW2Browser.Tools.MenuItem, Button As MouseButtons)
            MyBase.OnMenuItemClickInternal(sender, Button)

            ' Only left clicks are handled here, and only after the base handling has run.
            If Button = Windows.Forms.MouseButtons.Left Then
                Select Case sender.Key
                    Case "ImportFromEShop"
                        Me.ExecuteAsBackgroundProcess(Of BW2Browser.IInteractive)(
                            New Nortavex.BW2Client.Extensions.BackgroundProcessSettings With {
                                .Title = "Accounts",
                                .IsAutoDispose = True,
                                .IsAllowCancel = False,
                                .KeepOpenOptions = BW2Browser.BackgroundProcessKeepOpenOptions.KeepOpenAfterCancel
                                },
                            Sub(backgroundProcess, interactive)
                                Dim newCustomerIds As New List(Of Long)
                                ' Forwards the import's progress events to the background process.
                                Dim progressChanged As EventHandler(Of Nortavex.ProgressEventArgs) = Sub(sender_p, e) backgroundProcess.OnProgressChanged(e)
                                ' An imported customer that matches stored accounts is kept as imported
                                ' (Cancel), and the accounts it matches are listed in the notification below.
                                Dim duplicatedAccount As EventHandler(Of Nortavex.Business.CRM.Accounts.AccountExistsEventArgs) =
                                    Sub(sender_d, e)
                                        ' One imported customer can match several accounts, so
                                        ' every matched id is added; repeated matches are not
                                        ' filtered out.
                                        newCustomerIds.AddRange(e.ExistingIds.Select(Function(existingId) existingId.Id))
                                        e.Cancel = True
                                    End Sub
                                ' The service is initialized before handlers are attached and the
                                ' import starts.
                                Dim eShop = ContainerFactory.GetItem(Of IEShopImport)(Nothing)
                                eShop.Initialize()
                                AddHandler eShop.OnProgressChanged, progressChanged
                                AddHandler eShop.OnDuplicatedAccount, duplicatedAccount
                                eShop.ImportCustomers()
                                ' Detaching after the import stops the service from holding
                                ' references to these closures and the id list.
                                RemoveHandler eShop.OnDuplicatedAccount, duplicatedAccount
                                RemoveHandler eShop.OnProgressChanged, progressChanged

                                ' If nothing matched, no notification is sent.
                                If newCustomerIds.Count > 0 Then
                                    Dim existingCustomers As New StringBuilder
                                    For Each cusId In newCustomerIds
                                        ' Each id becomes one line of cached text, so two matches
                                        ' give "A<br>B<br>".
                                        existingCustomers.Append(Portal.Cache.GetItemTextLong(cusId)).Append("<br>")
                                    Next

                                    ' The notification goes to the current user with an empty item
                                    ' id and a subject from the caption key.
                                    ContainerFactory.GetItem(Of BW2Browser.Tools.INotificationService)(Nothing).TryCreateNotification(Portal.User.UniqueId,
                                                                                                        New BW2Browser.Tools.NotificationParameters(Nortavex.ObjectModel.ItemUniqueId.Empty, MyBase.GetCaptionByKey("ShopCustomerExistsNotificationSubject"), existingCustomers.ToString))
                                End If
                            End Sub
                        )
                End Select
            End If
        End Sub

    End Class

End Namespace
