' Lists sales reminders in a search-result tree grid and lets the user mark selected reminders as
' completed through a "Complete" menu entry. The grid and its menu provider are picked up once
' layout is complete, and three product-related filters are stripped from the grid's filter
' toolbar at that point. The same selection check gates the entry in both the grid's context menu
' and the IMenuProvider menus. Choosing it opens each selected reminder, completes it without
' clearing, closes it, and then refreshes the grid while a status progress bar tracks the work.
Imports System.Device.Location
Imports OblaTec.BW2Browser.BusinessObjects
Imports OblaTec.BW2Browser.Controls

Imports OblaTec.BW2Browser.Forms

Imports OblaTec.BW2Browser.Tools

Namespace Financials.Debtors
<Obsolete("Remove this class as soon as the new version is fully tested")>
Public Class OverviewSalesReminders
    Inherits BusinessSuiteBase
    Implements OblaTec.BW2Browser.Controls.IMenuProvider

#Region "Local variables"
    ''' <summary>
    ''' Filter item IDs resolved in OnLayoutComplete and matched by IsProductFilter; until they are
    ''' resolved they stay 0, so a filter whose ID is 0 would match.
    ''' </summary>
    Private m_FilterIDProducts As Int64 = 0
    Private m_FilterIDProductsNotUsed As Int64 = 0
    Private m_FilterIDProductVariants As Int64 = 0

    Private m_TGSalesReminders As OblaTec.BW2Browser.Controls.TreeGrid
    ''' <summary>
    ''' Declared WithEvents so that its MenuChanged event reaches the handler that re-raises it as
    ''' this class's own MenuChanged.
    ''' </summary>
    Private WithEvents m_TGCSalesRemindersMenuProvider As TreeGridMenuProvider

#End Region

    Protected Overrides Sub OnCreate()
        MyBase.OnCreate()
        ' The caption key "SavePaymentClose" is also reused as the progress text while completing,
        ' and the custom data places the entry in the ribbon's processing group.
        Me.Menus.Add("Complete", "SavePaymentClose", "flag-complete", "").CustomData("RibbonProperties") = "group=processing;groupText=Processing"
    End Sub

    Protected Overrides Sub OnLayoutComplete()
        MyBase.OnLayoutComplete()
        Try
            ' Any failure in this block is only logged, so the grid, the menu provider and the
            ' filter IDs may be left unset.
            Me.m_TGSalesReminders = DirectCast(Me.Host.Control("TreeGridSearchResult"), OblaTec.BW2Browser.Controls.TreeGrid)
            Me.m_TGCSalesRemindersMenuProvider = New TreeGridMenuProvider(Me.m_TGSalesReminders)

            'Filter products based on sales period
            m_FilterIDProducts = Me.Portal.GetItemIDbyGUID("ebb1d2e0-daec-4b11-9aef-950ef8ab65dd") ' Products
            m_FilterIDProductsNotUsed = Me.Portal.GetItemIDbyGUID("4d7a729d-ff68-4033-8eea-fa9823707d45") ' Products not used within last 1 years
            m_FilterIDProductVariants = Me.Portal.GetItemIDbyGUID("ad65d7a7-122b-4d41-be15-f8893705e788") ' Product variants based on sales period
            ' Drops every toolbar filter whose ID equals one of the three IDs just resolved;
            ' ResumeUpdate is called only after the removal.
            Me.m_TGSalesReminders.FilterToolbar.GetFilters(FilterToolbar.CollectionType.Filters).RemoveAll(AddressOf IsProductFilter)
            Me.m_TGSalesReminders.FilterToolbar.ResumeUpdate()

        Catch ex As Exception
            Me.Portal.Trace.Log(ex, Me)
        End Try
    End Sub

    Protected Overrides Sub OnControlEvent(ByVal sender As OblaTec.BW2Browser.Forms.Control, ByVal e As OblaTec.BW2Browser.Forms.ControlEventArg)

        ' The Complete entry is appended, after a separator, to the grid's popup menu only when
        ' the current selection passes SelectedDocumentsCanBeCompleted.
        If sender.Name = "TreeGridSearchResult" AndAlso TypeOf (e) Is OblaTec.BW2Browser.Controls.TreeGrid.OnShowPopupMenu Then
            With CType(e, OblaTec.BW2Browser.Controls.TreeGrid.OnShowPopupMenu)
                If SelectedDocumentsCanBeCompleted() Then
                    .MenuBar.AddSeparator()
                    .MenuBar.Add(Me.Menus("Complete"))
                End If
            End With
        End If

        MyBase.OnControlEvent(sender, e)
    End Sub

    ''' <summary>
    ''' Returns True only if at least one row is selected and every selected row has no open
    ''' documents, a total amount of exactly 0 and the Released edit status. It stops at the first
    ''' selected row that fails, e.g. a selected row with total 12.50 makes the result False.
    ''' </summary>
    Private Function SelectedDocumentsCanBeCompleted() As Boolean
        Dim nonEditableDocumentsSelected As Boolean = False
        Dim atLeastOneRowSelected As Boolean = False
        With Me.m_TGSalesReminders.InnerTable
            For i As Int32 = 0 To .RowCount - 1
                If .Rows(i).Selected Then
                    atLeastOneRowSelected = True
                    If CBool(.GetValue(i, "SalesDocument_HasOpenDocuments")) _
                        OrElse CDec(.GetValue(i, "SalesDocument_AmountTotal")) <> 0 _
                        OrElse CLng(.GetValue(i, "SalesDocument_Edit_Status_Dimension_ID")) <> SalesPurchaseBase.DocumentEditStatus.ID.Released Then
                        nonEditableDocumentsSelected = True
                        Exit For
                    End If
                End If
            Next
        End With
        Return atLeastOneRowSelected AndAlso Not nonEditableDocumentsSelected
    End Function

    Protected Overrides Sub OnMenuItemClickInternal(ByVal sender As OblaTec.BW2Browser.Tools.MenuItem, ByVal Button As System.Windows.Forms.MouseButtons)
        ' The base handler runs first; the Complete action is handled only for a left mouse click.
        MyBase.OnMenuItemClickInternal(sender, Button)

        If Button = System.Windows.Forms.MouseButtons.Left Then
            Select Case sender.Key
                Case "Complete"
                    Try
                        Dim treeGrid As OblaTec.BW2Browser.Controls.TreeGrid = DirectCast(Me.Host.Control("TreeGridSearchResult"), OblaTec.BW2Browser.Controls.TreeGrid)
                        Me.Application.StatusProgressPercent = 10
                        Me.Application.StatusProgressVisible = True
                        Me.Application.StatusProgressText = GetCaptionByKey("SavePaymentClose")
                        Me.Application.DoEvents(True)
                        Dim countTotal As Int32 = 0
                        Dim countCurrent As Int32 = 0

                        ' The first pass counts the selected rows so that the second pass can
                        ' scale progress against that total.
                        With treeGrid.InnerTable
                            For i As Int32 = 0 To .RowCount - 1
                                If .Rows(i).Selected Then
                                    countTotal += 1
                                End If
                            Next
                            For i As Int32 = 0 To .RowCount - 1
                                If .Rows(i).Selected Then
                                    countCurrent += 1
                                    ' An exception here ends the loop; reminders already completed
                                    ' stay completed, and the rest are skipped before the message
                                    ' box appears.
                                    CloseReminder(.GetValueAsInt64(i, "SalesDocument_ID"))
                                    ' Per-row progress covers up to 80 percent, e.g. the 2nd of 4
                                    ' selected rows gives (2 * 100 / 4) * 0.8 = 40.
                                    Me.Application.StatusProgressPercent = (countCurrent * 100 / countTotal) * 0.8
                                    Me.Application.DoEvents(True)
                                End If
                            Next
                            If countCurrent > 0 Then
                                ' The grid is reloaded only if at least one reminder was
                                ' processed.
                                treeGrid.Refresh()
                            End If
                            Me.Application.StatusProgressPercent = 100
                        End With
                    Catch ex As Exception
                        Me.Portal.Trace.Log(ex, Me)
                        Me.MsgBox("CouldNotCompleteDocuments", "Prime", OblaTec.BW2Browser.Forms.MessageBoxStyle.Exclamation, OblaTec.BW2Browser.Forms.MessageBoxButtonStyle.OKOnly, Nothing, "")
                    Finally
                        ' Hides the progress bar on success and on failure alike.
                        Me.Application.StatusProgressVisible = False
                    End Try
            End Select
        End If
    End Sub

    ''' <summary>
    ''' Opens the reminder by ID, completes it without clearing, and closes it in the Finally block
    ''' so the item is released even if completion throws.
    ''' </summary>
    Private Sub CloseReminder(itemId As Long)
        Dim salesReminder As SalesReminder = Me.OpenTypedItem(Of SalesReminder)(itemId, Nortavex.Business.Constants.Sales.Objects.Reminder.Id, BusinessItem.OpenStyle.Normal)
        Try
            salesReminder.CompleteWithoutClearing()
        Finally
            BusinessItem.CloseItemIfOpen(salesReminder)
        End Try
    End Sub

    Private Function IsProductFilter(sf As OblaTec.BW2Browser.BusinessObjects.SimpleSQLFilter) As Boolean
        Select Case sf.FilterID
            Case Me.m_FilterIDProducts, Me.m_FilterIDProductsNotUsed, Me.m_FilterIDProductVariants
                Return True
            Case Else
                Return False
        End Select
    End Function

#Region "IMenuProvider implementation"

    ''' <summary>
    ''' Returns this instance so that the host asks this class for its menus and supported keys.
    ''' </summary>
    Public Overrides Function GetMenuProvider() As IMenuProvider
        Return Me
    End Function

    Private Sub m_TGMenuProvider_MenuChanged(sender As Object, args As EventArgs) Handles m_TGCSalesRemindersMenuProvider.MenuChanged
        RaiseEvent MenuChanged(Me, args)
    End Sub

    Public Event MenuChanged(sender As Object, args As EventArgs) Implements IMenuProvider.MenuChanged

    Public Function GetMenus() As IEnumerable(Of OblaTec.BW2Browser.Tools.MenuItem) Implements IMenuProvider.GetMenus
        ' Menus are refused with a cancellation exception once the item is closed.
        If Me.IsClosed Then
            Throw New BW2CancelledException("Item was closed", Nothing)
        End If
        Dim menuItems As New List(Of OblaTec.BW2Browser.Tools.MenuItem)
        If SelectedDocumentsCanBeCompleted() Then
            menuItems.Add(Me.Menus("Complete"))
        End If

        ' Complete, when it is allowed, comes first, followed by whatever the grid's menu provider
        ' supplies.
        menuItems.AddRange(Me.m_TGCSalesRemindersMenuProvider.GetMenus())
        Return menuItems
    End Function

    Public Function GetSupportedMenuKeys() As IEnumerable(Of String) Implements IMenuProvider.GetSupportedMenuKeys
        ' "Complete" is always reported as supported, whatever the selection, even though GetMenus
        ' offers it only for completable selections.
        Dim baseKeys As New List(Of String)({
                                            "Complete"
                                            })
        baseKeys.AddRange(Me.m_TGCSalesRemindersMenuProvider.GetSupportedMenuKeys())
        Return baseKeys
    End Function

    Public Function GetOwnerBusinessObjectGuid() As String Implements IMenuProvider.GetOwnerBusinessObjectGuid
        Return MyBase.BusinessObject.GUID
    End Function

#End Region


End Class
End Namespace
