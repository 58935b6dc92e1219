' Declares the nested types, delegates and selection helper used by the TreeGrid control. A
' private consumer class takes part in asynchronous table fetches for input search and holds a
' reference to the grid until it is disposed. The selection iterator reads the grid's table on
' demand and yields qualifying row indexes. The remaining structures and enums group layout,
' editing, sorting and ID-tracking values for the rest of the control, and the delegates give the
' signatures of its events.
#Region " Imports "

Imports Nortavex.Data
Imports Nortavex.Data.DataAdapter

Imports OblaTec.BW2Browser.BusinessObjects
Imports OblaTec.BW2Browser.Database
Imports System.Collections.Generic
Imports Nortavex.ObjectModel

#End Region

Namespace Controls
Partial Public Class TreeGrid
    Inherits [Forms].Control
    Implements [Forms].IScrollable
    Implements IFilterable
    Implements Infos.IUpdatableGridInfo

#Region " IPrivateInputSearch Implementation "
    Partial Private Class InputSearchAsyncConsumer
        Implements IAsyncGetTableConsumer

#Region " Disposal "

        ''' <summary>
        ''' The first call drops the reference to the owning grid so the consumer no longer keeps it
        ''' reachable. The flag is set afterwards, so later calls change nothing, and the disposing
        ''' argument is not consulted.
        ''' </summary>
        Protected Overridable Sub Dispose(ByVal disposing As Boolean)
            If Not Me.disposedValue Then
                m_grid = Nothing
            End If
            Me.disposedValue = True
        End Sub

#Region " IDisposable Support "

        Public Sub Dispose() Implements IDisposable.Dispose
            ' Do not change this code.  Put cleanup code in Dispose(ByVal disposing As Boolean) above.
            Dispose(True)
            ' Dispose(True) has already done the cleanup, so finalization of this instance is
            ' suppressed.
            GC.SuppressFinalize(Me)
        End Sub

#End Region

#End Region

    End Class
#End Region

#Region " Selection "

    ''' <summary>
    ''' Lazy iterator that yields indexes in ascending order, so the table is read only while the
    ''' caller enumerates. A row is yielded only if the table marks it selected and IsRowSelectable
    ''' accepts it. A table with zero rows yields nothing.
    ''' </summary>
    Public Iterator Function GetSelectedRowIndexes() As IEnumerable(Of Integer)
        For i As Integer = 0 To m_Table.RowCount - 1
            If m_Table.Rows.Selected(i) AndAlso IsRowSelectable(i) Then
                Yield i
            End If
        Next
    End Function

#End Region

#Region " Types "

    Private Structure AddHierarchicalItemInfo
        Public AfterKey As String
        Public AfterOrder As Integer
        Public Level As Integer
        Public Order As Double
        Public ParentNodeIndex As Integer
    End Structure

    Public Delegate Sub AfterQueryMenuItemEnabledEventHandler(ByVal sender As TreeGrid)

    Private Structure AutosizeInfos
        Friend HeaderWidth As Integer
        Friend MaxDataWidth As Integer
        Friend DataMiddleValue As Integer
    End Structure

    Private Enum AutosizeOLAPColumns As Integer
        ToDefault = 0
        ToCustomized = 1
        ToMax = 2
    End Enum

    Friend Enum BehaviourStyleTypes As Integer
        Standard = 0
        SingleExpanded = 1
    End Enum

    Friend Enum CollapseStyleTypes As Integer
        AllCollapsed = 0
        AllExpanded = 1
        UserSetting = 2
    End Enum

    Private Structure CollectInfo
        Friend ItemID As Long
        Friend IsLocked As Boolean
    End Structure

    ''' <summary>
    ''' Groups the current, new and last-selected item IDs; the array field holds several
    ''' last-selected IDs and is Nothing in a default instance.
    ''' </summary>
    Friend Structure CurrentIDs
        Friend m_CurrentID As Long
        Friend m_NewID As Long
        Friend m_LastSelectedID As Long
        Friend m_LastSelectedIDs As Long()
    End Structure

    Public Delegate Sub DataRefreshedEventHandler(ByVal sender As TreeGrid)

    Private Structure DefaultValueBrowseInfo
        Friend Name As String
        Friend BrowseType As DefaultValueBrowseType
        Friend BrowseRestriction As String
        Friend BrowseGUID As String
        Friend Found As Boolean
    End Structure

    ''' <summary>
    ''' The values behave like flags: BrowseUnique is 1 and BrowseMultiple is 2. Their bitwise Or is
    ''' 3, which equals BrowseMultipleUnique.
    ''' </summary>
    Private Enum DefaultValueBrowseType As Byte
        Browse = 0
        BrowseUnique = 1
        BrowseMultiple = 2
        BrowseMultipleUnique = 3
    End Enum

    Friend Enum DrawingStyleTypes As Integer
        Standard = 0
        Outlook = 1
        OutlookBigIcons = 2
        OutlookAndHierarchy = 3
    End Enum

    Friend Enum EditStyleTypes As Byte
        noEdit = 0
        ClickEdit = 2
    End Enum

    Public Enum EditingMethod As Integer
        OnDemand = 0
        AlwaysOpen = 1
    End Enum

    Private Enum HeaderSources As Integer
        none = 0
        Pool = 1
        RowGC = 2
        ColGC = 3
        Measures = 4
        Columns = 5
        Rows = 6
        Hidden = 7
    End Enum

    Private Enum KeyPressed As Integer
        None = 0
        Up = 1
        Down = 2
        Space = 3
        Other = 4
    End Enum

    Public Delegate Sub OnNewItemEventHandler(ByVal sender As TreeGrid, ByVal item As BusinessItem)

    ''' <summary>
    ''' Numbering starts at 1, so the field of a default OrderByInfo, which is 0, matches neither
    ''' ASC nor DESC.
    ''' </summary>
    Private Enum OrderByDirection As Integer
        ASC = 1
        DESC = 2
    End Enum

    Private Structure OrderByInfo
        Public m_ColumnName As String
        Public m_Direction As OrderByDirection
        Public m_Pos As Integer
    End Structure

    Friend Enum PictureBehaviour As Integer
        none = 0
        TrueFalse = 1
        Translate = 2
    End Enum

    Public Delegate Sub RestoreLayoutCompleteEventHandler(ByVal sender As TreeGrid)

    Public Delegate Sub RowDoubleClickEventHandler()

    Public Delegate Sub ShowPopupMenuEventHandler(ByVal sender As TreeGrid, ByVal args As OnShowPopupMenu)

    ''' <summary>
    ''' Values start at 1, so a default or uninitialized field of this type (0) is not any named
    ''' style.
    ''' </summary>
    Public Enum StyleTypes As Integer
        Normal = 1
        Hierarchical = 2
        OLAP = 3
    End Enum

    Private Enum ViewStyleTypes As Integer
        Grid = 1
        Chart = 2
    End Enum

#End Region

End Class
End Namespace
