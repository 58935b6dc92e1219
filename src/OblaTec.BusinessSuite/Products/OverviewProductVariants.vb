' Adds an eShop export menu entry for users in one role and, when it is left-clicked, runs the
' export as a background process. The export goes through three stages in a fixed order:
' categories, then products, then product images. Each stage reports progress, and a completion
' event carries its counts. The counts are gathered into one translated summary that is shown at
' the end. The class also stops the tree grid's "_Active" column from ever matching a filter. The
' class is marked obsolete.
Imports OblaTec.BW2Browser.BusinessObjects
Imports OblaTec.BW2Browser.Tools
Imports OblaTec.BW2Browser
Imports OblaTec.BW2Browser.Database
Imports Nortavex.BW2Client.Extensions
Imports Nortavex.Business
Imports Nortavex.BW2Client
Imports Nortavex.Shared

Namespace Products
    <System.Obsolete>
    Public Class OverviewProductVariants
        Inherits BusinessSuiteBase

        ''' <summary>
        ''' The base OnCreate runs first, so this menu entry is added after any menus the base sets
        ''' up. The RibbonProperties custom data puts the entry into the eShop ribbon group.
        ''' </summary>
        Protected Overrides Sub OnCreate()
            MyBase.OnCreate()

            'menu actions
            If Portal.User.IsInRole("afba9a4c-afd7-4c8d-9a15-642867e3859b") Then
                'eShop (ABSO - 89482) 
                Menus.Add("ExportToEShop", "ExportForWebShop", "LogProductsShop", "").CustomData("RibbonProperties") = "group=eshop;groupText=eShop"
            End If
        End Sub

        Protected Overrides Sub OnControlEvent(sender As BW2Browser.Forms.Control, e As BW2Browser.Forms.ControlEventArg)
            MyBase.OnControlEvent(sender, e)

            ' The column key is compared case-insensitively with the grid's ID column name after
            ' "_ID" is turned into "_Active". For example, IDColumn "ProductVariant_ID" gives
            ' "ProductVariant_Active". A matching column is marked handled and not matching, so
            ' filter text is never matched against it.
            If TypeOf e Is BW2Browser.Controls.TreeGrid.OnFilterMatching Then
                Dim ofm As BW2Browser.Controls.TreeGrid.OnFilterMatching = CType(e, BW2Browser.Controls.TreeGrid.OnFilterMatching)
                If String.Compare(ofm.Key, CType(sender, BW2Browser.Controls.TreeGrid).IDColumn.Replace("_ID", "_Active"), True) = 0 Then
                    ofm.Handled = True
                    ofm.IsMatching = False
                End If
            End If
        End Sub

        Protected Overrides Sub OnMenuItemClickInternal(sender As OblaTec.BW2Browser.Tools.MenuItem, Button As System.Windows.Forms.MouseButtons)
            MyBase.OnMenuItemClickInternal(sender, Button)

            ' Only left clicks trigger actions, so right clicks on menu items do nothing here.
            If Button = Windows.Forms.MouseButtons.Left Then
                Select Case sender.Key
                    'eShop (ABSO - 89482) 
                    Case "ExportToEShop"
                        ' The process cannot be cancelled and disposes itself. It stays open after
                        ' it completes, so the user can see the summary.
                        Me.ExecuteAsBackgroundProcess(
                            New BackgroundProcessSettings() With {
                                .IsAutoDispose = True,
                                .IsAllowCancel = False,
                                .KeepOpenOptions = BackgroundProcessKeepOpenOptions.KeepOpenCompleted
                            },
                            Sub(backgroundBrocess As OblaTec.BW2Browser.IBackgroundProcess, interactive As OblaTec.BW2Browser.IInteractive)

                                ' The exporter is resolved from the container. Initialize must run
                                ' before any of the Export calls.
                                Dim eShopExport As IEShopExport = Nortavex.ContainerFactory.GetItem(Of IEShopExport)(Nothing)
                                eShopExport.Initialize()

                                ' Progress from the exporter is forwarded to the background
                                ' process, which updates the progress display.
                                Dim progressChangedHandler As EventHandler(Of Nortavex.ProgressEventArgs) = Sub(s As Object, e As Nortavex.ProgressEventArgs) backgroundBrocess.OnProgressChanged(e)
                                AddHandler eShopExport.OnProgressChanged, progressChangedHandler

                                ' These objects are created up front so the summary always reads
                                ' from an object. This holds even for a stage that raises no
                                ' completion event.
                                Dim categories As New CompletedEventArgs
                                Dim products As New CompletedEventArgs
                                Dim images As New CompletedEventArgs

                                ' The event name picks which stage result is replaced. Names other
                                ' than these three are ignored, and a second event with the same
                                ' name overwrites the first.
                                Dim exportCompletedHandler As EventHandler(Of CompletedEventArgs) = Sub(s As Object, e As CompletedEventArgs)
                                                                                                        Select Case e.Name
                                                                                                            Case "Category"
                                                                                                                categories = e
                                                                                                            Case "Product"
                                                                                                                products = e
                                                                                                            Case "ProductImage"
                                                                                                                images = e
                                                                                                        End Select
                                                                                                    End Sub
                                AddHandler eShopExport.OnExportCompleted, exportCompletedHandler

                                ' Each title is set just before its stage, so progress appears
                                ' under the right heading. The handlers are detached right after
                                ' the third call, so only events raised before these calls return
                                ' are captured.
                                backgroundBrocess.SetTitle("Categories")
                                eShopExport.ExportCategories()

                                backgroundBrocess.SetTitle("Products")
                                eShopExport.ExportProducts()

                                backgroundBrocess.SetTitle("Images")
                                eShopExport.ExportProductImages()

                                ' Both handlers are detached so the exporter no longer holds
                                ' references into this closure.
                                RemoveHandler eShopExport.OnExportCompleted, exportCompletedHandler
                                RemoveHandler eShopExport.OnProgressChanged, progressChangedHandler

                                ' For images, the success count is reported as "uploaded" and the
                                ' total count as "executed". For categories and products, success
                                ' and failed counts are reported.
                                Dim completedMessage As Nortavex.LocalizableMessage = New Nortavex.LocalizableMessage("UploadCompletedMessage", "Upload completed. \n Categories - success [{cSuccess}], failed [{cFailed}].\n Products - success [{pSuccess}], failed [{pFailed}].\n Product images - uploaded [{iUploaded}], executed [{iExecuted}].")
                                completedMessage.SetInt32("cSuccess", categories.SuccessCount)
                                completedMessage.SetInt32("cFailed", categories.FailedCount)
                                completedMessage.SetInt32("pSuccess", products.SuccessCount)
                                completedMessage.SetInt32("pFailed", products.FailedCount)
                                completedMessage.SetInt32("iUploaded", images.SuccessCount)
                                completedMessage.SetInt32("iExecuted", images.TotalCount)

                                ' The translated summary is shown through the interactive channel
                                ' that the background process supplies.
                                Dim info As New OblaTec.BW2Browser.ShowInformationInfo()
                                info.Message = LocalizableMessageTranslator.Translate(completedMessage)
                                interactive.ShowInformation(info)
                            End Sub)
                End Select
            End If
        End Sub

    End Class

End Namespace
