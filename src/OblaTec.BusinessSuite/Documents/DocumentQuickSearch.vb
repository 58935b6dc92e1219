' Adds a document-wizard entry to the quick-search item's menu and merges it with the menus of the
' search-result grid. OnCreate registers the entry, OnLayoutComplete wraps the
' TreeGridSearchResult grid in a TreeGridMenuProvider, and GetMenus and GetSupportedMenuKeys list
' the wizard first and then the grid's entries. The grid's menu changes are re-raised as this
' item's MenuChanged event.
Imports OblaTec.BW2Browser.Controls
Imports OblaTec.BW2Browser.Tools
Imports OblaTec.BW2Browser.BusinessObjects
Imports OblaTec.BusinessSuite.Attributes
Imports Nortavex.Business
Imports Nortavex.Connectivity.Google
Imports Nortavex.Business.Common

Namespace Documents
Public Class DocumentQuickSearch
    Inherits DocumentQuickSearchBase
    Implements IMenuProvider
    Implements IItemFolders


    ''' <summary>
    ''' Created in OnLayoutComplete; WithEvents lets the MenuChanged handler below forward the
    ''' grid's menu changes.
    ''' </summary>
    Private WithEvents m_TGMenuProvider As TreeGridMenuProvider

    Protected Overrides Sub OnCreate()
        MyBase.OnCreate()

        ' The CustomData string places the entry in the ribbon's New group.
        Me.Menus.Add("DocumentWizard", "DocumentWizard", "documentwizard", "").CustomData("RibbonProperties") = "group=New;groupText=New"
    End Sub

    Protected Overrides Sub OnLayoutComplete()
        MyBase.OnLayoutComplete()

        ' A failure to find the grid or build its provider is only logged, so layout still
        ' completes.
        Try
            Dim tg As TreeGrid = Me.Host.Control("TreeGridSearchResult")

            Me.m_TGMenuProvider = New TreeGridMenuProvider(tg)
        Catch ex As Exception
            Portal.Trace.Log(ex, Me)
        End Try
    End Sub
    Protected Overrides Sub OnMenuItemClick(ByVal Key As String, ByVal button As System.Windows.Forms.MouseButtons)
        MyBase.OnMenuItemClick(Key, button)

        Select Case Key
            Case "DocumentWizard"
                ' Opens and shows a new item created from a fixed identifier.
                Portal.CreateItem("54e99391-d01e-4239-8480-abe8595a1a6d", False).Show()
        End Select
    End Sub


    Public Overloads Overrides Function GetMenuProvider() As IMenuProvider
        Return Me
    End Function

    Private Sub m_TGMenuProvider_MenuChanged(ByVal sender As Object, ByVal args As EventArgs) Handles m_TGMenuProvider.MenuChanged
        RaiseEvent MenuChanged(Me, args)
    End Sub

    Public Function GetMenus() As System.Collections.Generic.IEnumerable(Of BW2Browser.Tools.MenuItem) Implements IMenuProvider.GetMenus

        ' Once the item is closed, callers get a cancellation exception instead of a menu list.
        If Me.IsClosed Then Throw New BW2CancelledException("Item was closed", Nothing)

        Dim l As New List(Of BW2Browser.Tools.MenuItem) From {Me.Menus("DocumentWizard")}
        l.AddRange(m_TGMenuProvider.GetMenus)
        Return l
    End Function

    Public Event MenuChanged(sender As Object, args As EventArgs) Implements IMenuProvider.MenuChanged

    Public Function GetSupportedMenuKeys() As IEnumerable(Of String) Implements IMenuProvider.GetSupportedMenuKeys
        Dim l As New List(Of String) From {"DocumentWizard"}
        l.AddRange(m_TGMenuProvider.GetSupportedMenuKeys)
        Return l
    End Function

    Public Function GetOwnerBusinessObjectGuid() As String Implements IMenuProvider.GetOwnerBusinessObjectGuid
        Return Me.BusinessObject.GUID
    End Function

    Public Function GetMaxFolders() As UInteger? Implements IItemFolders.GetMaxFolders

        Dim maxfolders As UInteger? = Nothing
        ' A negative registry value yields Nothing; for example 5 returns 5, while -1 returns
        ' Nothing. The check also keeps Convert.ToUInt32 from receiving a negative value, which it
        ' would not accept.
        If Nortavex.Business.Constants.DocumentManagement.Registry.ExplorerDocumentIdentifiersNumber.Value >= 0 Then
            maxfolders = Convert.ToUInt32(Nortavex.Business.Constants.DocumentManagement.Registry.ExplorerDocumentIdentifiersNumber.Value)
        End If

        Return maxfolders
    End Function

    Public Function GetFolderFilterId() As Long Implements IItemFolders.GetFolderFilterId
        Return Nortavex.Business.Constants.DocumentManagement.Filters.ExplorerTagsFilter.Id
    End Function
End Class

Public Class DocumentQuickSearchBase
    Inherits BusinessSuiteBase


    Protected Overrides Sub OnLayoutComplete()
        MyBase.OnLayoutComplete()
    End Sub

    Protected Overrides Sub OnControlEvent(ByVal sender As BW2Browser.Forms.Control, ByVal e As BW2Browser.Forms.ControlEventArg)

        Select Case sender.Name
            Case "TreeGridSearchResult"
                Select Case e.Name
                    ' For the type icon column the tooltip is shown as a thumbnail and marked
                    ' handled; other columns keep the default tooltip.
                    Case "QueryTooltipText"

                        Dim arg As TreeGrid.QueryTooltipText = e

                        If arg.ColumnName = "Document_Type_Icon" Then
                            arg.Thumbnail = True
                            arg.Handled = True
                            arg.Displaying = True
                        End If

                End Select

        End Select
        ' The base handler runs for every event, including the tooltip case handled above.
        MyBase.OnControlEvent(sender, e)

    End Sub

End Class
End Namespace
