' Holds the TreeGrid parts that host an external control over the data area, implement the
' customization hooks of IUpdatableGridInfo, define the event-argument classes the grid raises,
' and turn an asynchronous word lookup into suggestions for a search input. Every event-argument
' property except OnExcelExport.Exporter reads and writes one string key of the Argument store
' inherited from ControlEventArg, so a raiser and a handler agree through those key strings.
' AddColumn refuses to run while m_AvailableFieldsTable is Nothing, and
' EndAutomaticCustomizationMode sets it back to Nothing, so columns are added between the start
' and end calls. InputSearchAsyncConsumer filters and caps the rows it receives, then calls
' Resolve on the originating input, on success and on failure, unless its grid is missing or
' disposed.
Imports System.Runtime.CompilerServices
Imports OblaTec.BW2Browser.BusinessObjects
Imports OblaTec.BW2Browser.BusinessObjects.BusinessQuery
Imports OblaTec.BW2Browser.Controls.Grid
Imports OblaTec.BW2Browser.Forms
Imports OblaTec.BW2Browser.Infos
Imports OblaTec.BW2Browser.Tools
Imports OblaTec.BW2Browser.Tools.VisualElementsClass
Imports OblaTec.BW2Common
Imports OblaTec.BW2Global
Imports System.Globalization

Namespace Controls

    Partial Public Class TreeGrid
        Inherits Forms.Control
        Implements IScrollable

        Implements IFilterable

        Implements Infos.IUpdatableGridInfo

#Region "Internal declarations"

        ''' <summary>
        ''' Refreshes the selected external control, then places it on m_DataRect and shows it, in
        ''' that order. It does nothing when no external control is selected. IgnoreRefresh is held
        ''' True across all three steps and put back to its earlier value in Finally, even if a step
        ''' throws.
        ''' </summary>
        Public Sub ExternalControlRefreshData()
            If Me.m_ExternalSelectedControl IsNot Nothing Then
                ' The previous value is saved rather than reset to False, so a caller that had
                ' already set IgnoreRefresh keeps its setting afterwards.
                Dim p As Boolean = Me.m_ExternalSelectedControl.IgnoreRefresh
                Try
                    Me.m_ExternalSelectedControl.IgnoreRefresh = True
                    Me.m_ExternalSelectedControl.RefreshData()
                    ' The rectangle is applied after RefreshData, so the control ends up on the
                    ' grid's current data area whatever the refresh did.
                    Me.m_ExternalSelectedControl.Rect = Me.m_DataRect
                    Me.m_ExternalSelectedControl.Visible = True
                Catch ex As Exception
                    ' Errors are traced with the grid as source and swallowed, so callers continue
                    ' as if the refresh had finished.
                    Me.m_Portal.Trace.BW2Trace(ex, Me)
                Finally
                    Me.m_ExternalSelectedControl.IgnoreRefresh = p
                End Try
            End If
        End Sub

        ''' <summary>
        ''' Clears the selected-control reference before disposing, so m_ExternalSelectedControl
        ''' never points at a disposed control. Every control in the dictionary's values is disposed
        ''' and the dictionary is dropped. A second call only clears the selection, because
        ''' m_ExternalControls is then Nothing.
        ''' </summary>
        Private Sub DisposeExternalControls()
            Me.m_ExternalSelectedControl = Nothing
            If Me.m_ExternalControls IsNot Nothing Then
                For Each c As Forms.Control In Me.m_ExternalControls.Values
                    c.Dispose()
                Next
                Me.m_ExternalControls = Nothing
            End If
        End Sub

#End Region


#Region "Fields List"

        ''' <summary>
        ''' Enters customization mode by running GetFieldsListItems(False). AddColumn later requires
        ''' m_AvailableFieldsTable to be set.
        ''' </summary>
        Private Sub StartAutomaticCustomizationMode() Implements IUpdatableGridInfo.StartAutomaticCustomizationMode
            Me.GetFieldsListItems(False)
        End Sub

        ''' <summary>
        ''' Leaves customization mode. After this, AddColumn throws InvalidOperationException until
        ''' the mode is started again.
        ''' </summary>
        Private Sub EndAutomaticCustomizationMode() Implements IUpdatableGridInfo.EndAutomaticCustomizationMode
            Me.m_AvailableFieldsTable = Nothing
        End Sub

        ''' <summary>
        ''' Both checks run before any field is added, so a failed call leaves the grid unchanged.
        ''' For example, columnGuid "" or Nothing raises ArgumentException, and a call outside
        ''' customization mode raises InvalidOperationException.
        ''' </summary>
        Private Sub AddColumn(ByVal columnName As String, ByVal columnGuid As String) Implements IUpdatableGridInfo.AddColumn
            If Me.m_AvailableFieldsTable Is Nothing Then
                Throw New InvalidOperationException("Grid is not in the customization mode")
            End If
            If String.IsNullOrEmpty(columnGuid) Then
                Throw New ArgumentException("columnGuid")
            End If
            ' The field returned by AddField(columnName, True) must implement
            ' IInternalUpdatableGridColumnInfo, or the CType throws InvalidCastException. Its Guid
            ' is set to the caller's value, the same key GetColumn hands to GetHeaderByGUID.
            CType(Me.AddField(columnName, True), Infos.IInternalUpdatableGridColumnInfo).Guid = columnGuid
        End Sub

        ''' <summary>
        ''' Unlike AddColumn, this does not check customization mode. It is a plain lookup by GUID
        ''' through GetHeaderByGUID.
        ''' </summary>
        Private Function GetColumn(ByVal columnGuid As String) As IUpdatableGridColumnInfo Implements IUpdatableGridInfo.GetColumn
            Return Me.GetHeaderByGUID(columnGuid)
        End Function

#End Region

        ''' <summary>
        ''' Arguments of the "RefreshingData" event. They carry the table, the selected IDs and
        ''' whether more data can be received.
        ''' </summary>
        <DebuggerStepThrough()>
        Public Class RefreshingData
            Inherits ControlEventArg

            Public Property Table() As Table
                Get
                    ' CType throws if something other than a Table is stored under "Table". A
                    ' stored Nothing comes back as Nothing.
                    Return CType(MyBase.Argument("Table"), Table)
                End Get
                Set(ByVal Value As Table)
                    MyBase.Argument("Table") = Value
                End Set
            End Property

            Public Property SelectedIDs() As Long()
                Get
                    ' The array is returned as stored, not copied. A handler that changes its
                    ' elements changes what the raiser sees.
                    Return CType(MyBase.Argument("SelectedIDs"), Long())
                End Get
                Set(ByVal Value As Long())
                    MyBase.Argument("SelectedIDs") = Value
                End Set
            End Property

            Public Property IsAbleToReceiveMoreData() As Boolean
                Get
                    ' If the store yields Nothing for this key, CType turns it into False.
                    Return CType(MyBase.Argument("IsAbleToReceiveMoreData"), Boolean)
                End Get
                Set(ByVal Value As Boolean)
                    MyBase.Argument("IsAbleToReceiveMoreData") = Value
                End Set
            End Property

            Public Sub New()
                MyBase.New("RefreshingData", Nothing)
            End Sub

        End Class

        ''' <summary>
        ''' Carries no values beyond the event name "AfterRefreshingData".
        ''' </summary>
        Public Class AfterRefreshingData
            Inherits ControlEventArg

            Public Sub New()
                MyBase.New("AfterRefreshingData", Nothing)
            End Sub

        End Class


        ''' <summary>
        ''' Asks handlers whether a menu item, named by Key, is enabled for a source row. The row's
        ''' ID, BOID and parent ID are passed together with those of its previous and next
        ''' neighbours. The handler answers through Return.
        ''' </summary>
        <DebuggerStepThrough()> Public Class QueryMenuItemEnabled
            Inherits ControlEventArg

            Public Property Key() As String
                Get
                    ' Unlike the other String getters in this file, Nothing becomes "", so callers
                    ' can compare Key without a null check.
                    Return If(CStr(MyBase.Argument("Key")), "")
                End Get
                Set(ByVal Value As String)
                    MyBase.Argument("Key") = Value
                End Set
            End Property

            Public Property Source_ID() As Long
                Get
                    ' The storage keys drop the underscore used in the property names, for example
                    ' Source_ID is stored as "SourceID". Code that reads Argument directly must
                    ' use the key. When the store yields Nothing, CLng gives 0.
                    Return CLng(MyBase.Argument("SourceID"))
                End Get
                Set(ByVal Value As Long)
                    MyBase.Argument("SourceID") = Value
                End Set
            End Property

            Public Property Source_BOID() As Long
                Get
                    Return CLng(MyBase.Argument("SourceBOID"))
                End Get
                Set(ByVal Value As Long)
                    MyBase.Argument("SourceBOID") = Value
                End Set
            End Property

            Public Property Source_ParentID() As Long
                Get
                    Return CLng(MyBase.Argument("SourceParentID"))
                End Get
                Set(ByVal Value As Long)
                    MyBase.Argument("SourceParentID") = Value
                End Set
            End Property

            Public Property SourcePrevious_ID() As Long
                Get
                    Return CLng(MyBase.Argument("SourcePreviousID"))
                End Get
                Set(ByVal Value As Long)
                    MyBase.Argument("SourcePreviousID") = Value
                End Set
            End Property

            Public Property SourcePrevious_BOID() As Long
                Get
                    Return CLng(MyBase.Argument("SourcePreviousBOID"))
                End Get
                Set(ByVal Value As Long)
                    MyBase.Argument("SourcePreviousBOID") = Value
                End Set
            End Property

            Public Property SourceNext_ID() As Long
                Get
                    Return CLng(MyBase.Argument("SourceNextID"))
                End Get
                Set(ByVal Value As Long)
                    MyBase.Argument("SourceNextID") = Value
                End Set
            End Property

            Public Property SourceNext_BOID() As Long
                Get
                    Return CLng(MyBase.Argument("SourceNextBOID"))
                End Get
                Set(ByVal Value As Long)
                    MyBase.Argument("SourceNextBOID") = Value
                End Set
            End Property

            ''' <summary>
            ''' Brackets are needed because Return is a Visual Basic keyword. When the value is
            ''' unset it reads as False.
            ''' </summary>
            Public Property [Return]() As Boolean
                Get
                    Return CType(MyBase.Argument("Return"), Boolean)
                End Get
                Set(ByVal Value As Boolean)
                    MyBase.Argument("Return") = Value
                End Set
            End Property

            Public Sub New()
                MyBase.New("QueryMenuItemEnabled", Nothing)
            End Sub

        End Class


        ''' <summary>
        ''' Raised before a drag begins. A handler decides whether the drag may start by setting
        ''' DragAllowed.
        ''' </summary>
        <DebuggerStepThrough()> Public Class QueryDragStart
            Inherits ControlEventArg

            Public Property DragSource_ID() As Long
                Get
                    Return CLng(MyBase.Argument("DragSource_ID"))
                End Get
                Set(ByVal Value As Long)
                    MyBase.Argument("DragSource_ID") = Value
                End Set
            End Property

            Public Property DragSource_BOID() As Long
                Get
                    Return CLng(MyBase.Argument("DragSource_BOID"))
                End Get
                Set(ByVal Value As Long)
                    MyBase.Argument("DragSource_BOID") = Value
                End Set
            End Property

            Public Property ControlPressed() As Boolean
                Get
                    Return CType(MyBase.Argument("ControlPressed"), Boolean)
                End Get
                Set(ByVal Value As Boolean)
                    MyBase.Argument("ControlPressed") = Value
                End Set
            End Property

            Public Property DragAllowed() As Boolean
                Get
                    ' The key is "Drag_Allowed", not "DragAllowed". When the value is unset it
                    ' reads as False.
                    Return CType(MyBase.Argument("Drag_Allowed"), Boolean)
                End Get
                Set(ByVal Value As Boolean)
                    MyBase.Argument("Drag_Allowed") = Value
                End Set
            End Property

            Public Sub New()
                MyBase.New("QueryDragStart", Nothing)
            End Sub

        End Class

        ''' <summary>
        ''' Shared payload for the DragDrop, DragOver and DragEnter events, whose constructors pass
        ''' the event name. It carries the ID, BOID and parent ID of the source and the target, the
        ''' Ctrl state, and the handler's answer in DropAllowed, DropEffect and DropIntention.
        ''' </summary>
        <DebuggerStepThrough()> Public Class DragDropBase
            Inherits ControlEventArg

            Public Property DragSource_ID() As Long
                Get
                    ' The keys match those of QueryDragStart and DragLeave, so the same key names
                    ' describe the drag source in every drag event.
                    Return CLng(MyBase.Argument("DragSource_ID"))
                End Get
                Set(ByVal Value As Long)
                    MyBase.Argument("DragSource_ID") = Value
                End Set
            End Property

            Public Property DragSource_BOID() As Long
                Get
                    Return CLng(MyBase.Argument("DragSource_BOID"))
                End Get
                Set(ByVal Value As Long)
                    MyBase.Argument("DragSource_BOID") = Value
                End Set
            End Property

            Public Property DragSource_ParentID() As Long
                Get
                    Return CLng(MyBase.Argument("DragSource_ParentID"))
                End Get
                Set(ByVal Value As Long)
                    MyBase.Argument("DragSource_ParentID") = Value
                End Set
            End Property

            Public Property DropTarget_ID() As Long
                Get
                    Return CLng(MyBase.Argument("DropTarget_ID"))
                End Get
                Set(ByVal Value As Long)
                    MyBase.Argument("DropTarget_ID") = Value
                End Set
            End Property

            Public Property DropTarget_BOID() As Long
                Get
                    Return CLng(MyBase.Argument("DropTarget_BOID"))
                End Get
                Set(ByVal Value As Long)
                    MyBase.Argument("DropTarget_BOID") = Value
                End Set
            End Property

            Public Property DropTarget_ParentID() As Long
                Get
                    Return CLng(MyBase.Argument("DropTarget_ParentID"))
                End Get
                Set(ByVal Value As Long)
                    MyBase.Argument("DropTarget_ParentID") = Value
                End Set
            End Property

            Public Property ControlPressed() As Boolean
                Get
                    Return CType(MyBase.Argument("ControlPressed"), Boolean)
                End Get
                Set(ByVal Value As Boolean)
                    MyBase.Argument("ControlPressed") = Value
                End Set
            End Property

            Public Property DropAllowed() As Boolean
                Get
                    ' The key is "Drop_Allowed". When the value is unset, CType gives False.
                    Return CType(MyBase.Argument("Drop_Allowed"), Boolean)
                End Get
                Set(ByVal Value As Boolean)
                    MyBase.Argument("Drop_Allowed") = Value
                End Set
            End Property

            Public Property DropEffect() As DragDropEffects
                Get
                    ' When the value is unset, CType of Nothing gives DragDropEffects.None. This
                    ' key is separate from "DragDropEffect" used by DragOverEvent, so setting one
                    ' does not change the other.
                    Return CType(MyBase.Argument("DropEffect"), DragDropEffects)
                End Get
                Set(ByVal value As DragDropEffects)
                    MyBase.Argument("DropEffect") = value
                End Set
            End Property

            Public Property DropIntention() As DropIntention
                Get
                    ' When the store yields Nothing, the cast gives the zero value of
                    ' DropIntention.
                    Return CType(MyBase.Argument("DropIntention"), DropIntention)
                End Get
                Set(ByVal value As DropIntention)
                    MyBase.Argument("DropIntention") = value
                End Set
            End Property

            ''' <summary>
            ''' n becomes the event name. Each subclass supplies its own, such as "DragDrop" or
            ''' "DragOver".
            ''' </summary>
            Public Sub New(n As String)
                MyBase.New(n, Nothing)
            End Sub

        End Class

        ''' <summary>
        ''' The drop itself, raised under the name "DragDrop". It adds nothing to DragDropBase.
        ''' </summary>
        <DebuggerStepThrough()> Public Class DragDropEvent
            Inherits DragDropBase

            Public Sub New()
                MyBase.New("DragDrop")
            End Sub

        End Class

        ''' <summary>
        ''' Raised while dragging over the grid. It adds DragDropEffect on top of the inherited
        ''' DropEffect.
        ''' </summary>
        <DebuggerStepThrough()> Public Class DragOverEvent
            Inherits DragDropBase

            Public Sub New()
                MyBase.New("DragOver")
                ' Stores None explicitly, so the key exists before any handler runs and a handler
                ' that does not touch it leaves None.
                Me.DragDropEffect = DragDropEffects.None
            End Sub

            Public Property DragDropEffect() As DragDropEffects
                Get
                    Return CType(MyBase.Argument("DragDropEffect"), DragDropEffects)
                End Get
                Set(ByVal value As DragDropEffects)
                    MyBase.Argument("DragDropEffect") = value
                End Set
            End Property

        End Class

        ''' <summary>
        ''' Raised under the name "DragEnter" with the full DragDropBase payload.
        ''' </summary>
        <DebuggerStepThrough()> Public Class DragEnter
            Inherits DragDropBase

            Public Sub New()
                MyBase.New("DragEnter")
            End Sub

        End Class

        ''' <summary>
        ''' Not derived from DragDropBase. It carries only the source and target ID and BOID plus
        ''' the Ctrl state, with no parent IDs and no allowed or effect answer.
        ''' </summary>
        <DebuggerStepThrough()> Public Class DragLeave
            Inherits ControlEventArg

            Public Property DragSource_ID() As Long
                Get
                    Return CLng(MyBase.Argument("DragSource_ID"))
                End Get
                Set(ByVal Value As Long)
                    MyBase.Argument("DragSource_ID") = Value
                End Set
            End Property

            Public Property DragSource_BOID() As Long
                Get
                    Return CLng(MyBase.Argument("DragSource_BOID"))
                End Get
                Set(ByVal Value As Long)
                    MyBase.Argument("DragSource_BOID") = Value
                End Set
            End Property

            Public Property DropTarget_ID() As Long
                Get
                    Return CLng(MyBase.Argument("DropTarget_ID"))
                End Get
                Set(ByVal Value As Long)
                    MyBase.Argument("DropTarget_ID") = Value
                End Set
            End Property

            Public Property DropTarget_BOID() As Long
                Get
                    Return CLng(MyBase.Argument("DropTarget_BOID"))
                End Get
                Set(ByVal Value As Long)
                    MyBase.Argument("DropTarget_BOID") = Value
                End Set
            End Property

            Public Property ControlPressed() As Boolean
                Get
                    Return CType(MyBase.Argument("ControlPressed"), Boolean)
                End Get
                Set(ByVal Value As Boolean)
                    MyBase.Argument("ControlPressed") = Value
                End Set
            End Property

            Public Sub New()
                MyBase.New("DragLeave", Nothing)
            End Sub

        End Class

        ''' <summary>
        ''' Describes the cell under a context-menu request: row and business object IDs, cell
        ''' indexes, whether the row is grouped or the cell is a picture or link, and the cell's
        ''' icon and texts.
        ''' </summary>
        <DebuggerStepThrough()> Public Class OnShowContextMenu
            Inherits ControlEventArg

            ''' <summary>
            ''' The protected constructor lets OnShowPopupMenu reuse every property under a
            ''' different event name. The public one always uses "OnShowContextMenu".
            ''' </summary>
            Protected Sub New(ByVal evtname As String)
                MyBase.New(evtname, Nothing)
            End Sub

            Public Property ID() As Long
                Get
                    Return CLng(MyBase.Argument("ID"))
                End Get
                Set(ByVal Value As Long)
                    MyBase.Argument("ID") = Value
                End Set
            End Property

            Public Property BOID() As Long
                Get
                    Return CLng(MyBase.Argument("BOID"))
                End Get
                Set(ByVal Value As Long)
                    MyBase.Argument("BOID") = Value
                End Set
            End Property

            Public Property RowIndex() As Integer
                Get
                    ' When the value is unset, CInt gives 0, which cannot be told apart from a
                    ' real first row.
                    Return CInt(MyBase.Argument("RowIndex"))
                End Get
                Set(ByVal Value As Integer)
                    MyBase.Argument("RowIndex") = Value
                End Set
            End Property

            Public Property ColumnIndex() As Integer
                Get
                    Return CInt(MyBase.Argument("ColumnIndex"))
                End Get
                Set(ByVal Value As Integer)
                    MyBase.Argument("ColumnIndex") = Value
                End Set
            End Property

            Public Property IsGroupedRow() As Boolean
                Get
                    ' CBool and CType to Boolean give the same result here. When the store yields
                    ' Nothing, the value is False.
                    Return CBool(MyBase.Argument("IsGroupedRow"))
                End Get
                Set(ByVal value As Boolean)
                    MyBase.Argument("IsGroupedRow") = value
                End Set
            End Property

            Public Property IsPicture() As Boolean
                Get
                    Return CBool(MyBase.Argument("IsPicture"))
                End Get
                Set(ByVal value As Boolean)
                    MyBase.Argument("IsPicture") = value
                End Set
            End Property

            Public Property IsLink() As Boolean
                Get
                    Return CBool(MyBase.Argument("IsLink"))
                End Get
                Set(ByVal value As Boolean)
                    MyBase.Argument("IsLink") = value
                End Set
            End Property

            Public Property PrefixIcon() As Bitmap
                Get
                    ' CType throws if something other than a Bitmap is stored. The stored object
                    ' is returned as is, so whoever disposes it affects every holder.
                    Return CType(MyBase.Argument("PrefixIcon"), Bitmap)
                End Get
                Set(ByVal Value As Bitmap)
                    MyBase.Argument("PrefixIcon") = Value
                End Set
            End Property

            Public Property PostfixText() As String
                Get
                    ' Unlike QueryMenuItemEnabled.Key, this may return Nothing.
                    Return CStr(MyBase.Argument("PostfixText"))
                End Get
                Set(ByVal Value As String)
                    MyBase.Argument("PostfixText") = Value
                End Set
            End Property

            Public Property Text() As String
                Get
                    Return CStr(MyBase.Argument("Text"))
                End Get
                Set(ByVal Value As String)
                    MyBase.Argument("Text") = Value
                End Set
            End Property

            Public Sub New()
                MyBase.New("OnShowContextMenu", Nothing)
            End Sub

        End Class

        ''' <summary>
        ''' Same payload as OnShowContextMenu under the name "OnShowPopupMenu", plus the MenuBar a
        ''' handler can inspect or fill.
        ''' </summary>
        <DebuggerStepThrough()> Public Class OnShowPopupMenu
            Inherits OnShowContextMenu

            Public Sub New()
                MyBase.New("OnShowPopupMenu")
            End Sub

            Public Property MenuBar() As MenuBar
                Get
                    Return CType(MyBase.Argument("MenuBar"), MenuBar)
                End Get
                Set(ByVal Value As MenuBar)
                    MyBase.Argument("MenuBar") = Value
                End Set
            End Property

        End Class


        ''' <summary>
        ''' Raised as "DoubleClickRow". Its only payload is the IsBrowse flag.
        ''' </summary>
        <DebuggerStepThrough()> Public Class DoubleClickRow
            Inherits ControlEventArg

            Public Sub New()
                MyBase.New("DoubleClickRow", Nothing)
            End Sub

            Public Property IsBrowse() As Boolean
                Get
                    Return CBool(MyBase.Argument("IsBrowse"))
                End Get
                Set(ByVal Value As Boolean)
                    MyBase.Argument("IsBrowse") = Value
                End Set
            End Property

        End Class


        ''' <summary>
        ''' Asks handlers for tooltip text for a cell identified by ColumnName and RowIndex.
        ''' Thumbnail and Displaying are Boolean flags stored next to it.
        ''' </summary>
        <DebuggerStepThrough()> Public Class QueryTooltipText
            Inherits ControlEventArg

            Public Property Text() As String
                Get
                    Return CStr(MyBase.Argument("Text"))
                End Get
                Set(ByVal Value As String)
                    MyBase.Argument("Text") = Value
                End Set
            End Property

            Public Property Thumbnail() As Boolean
                Get
                    Return CBool(MyBase.Argument("Thumbnail"))
                End Get
                Set(ByVal Value As Boolean)
                    MyBase.Argument("Thumbnail") = Value
                End Set
            End Property

            Public Property Displaying() As Boolean
                Get
                    ' Me.Argument and MyBase.Argument reach the same store here, since this class
                    ' does not redefine Argument.
                    Return CBool(Me.Argument("Displaying"))
                End Get
                Set(ByVal value As Boolean)
                    Me.Argument("Displaying") = value
                End Set
            End Property

            Public Property ColumnName() As String
                Get
                    Return CStr(MyBase.Argument("ColumnName"))
                End Get
                Set(ByVal value As String)
                    MyBase.Argument("ColumnName") = value
                End Set
            End Property

            Public Property RowIndex() As Integer
                Get
                    Return CInt(Me.Argument("RowIndex"))
                End Get
                Set(ByVal value As Integer)
                    Me.Argument("RowIndex") = value
                End Set
            End Property

            Public Sub New()
                MyBase.New("QueryTooltipText", Nothing)
            End Sub

        End Class


        ''' <summary>
        ''' Raised before a cell edit starts. It identifies the row by ID, BOID and RowIndex, the
        ''' cell by ColumnIndex and ColumnName, and carries the BusinessProperty being edited.
        ''' </summary>
        <DebuggerStepThrough()> Public Class BeforeEditCell
            Inherits ControlEventArg

            Public Property ID() As Long
                Get
                    Return CLng(MyBase.Argument("ID"))
                End Get
                Set(ByVal Value As Long)
                    MyBase.Argument("ID") = Value
                End Set
            End Property

            Public Property BOID() As Long
                Get
                    Return CLng(MyBase.Argument("BOID"))
                End Get
                Set(ByVal Value As Long)
                    MyBase.Argument("BOID") = Value
                End Set
            End Property

            Public Property RowIndex() As Integer
                Get
                    Return CInt(MyBase.Argument("RowIndex"))
                End Get
                Set(ByVal Value As Integer)
                    MyBase.Argument("RowIndex") = Value
                End Set
            End Property

            Public Property ColumnIndex() As Integer
                Get
                    Return CInt(MyBase.Argument("ColumnIndex"))
                End Get
                Set(ByVal Value As Integer)
                    MyBase.Argument("ColumnIndex") = Value
                End Set
            End Property

            Public Property ColumnName() As String
                Get
                    Return CStr(Me.Argument("ColumnName"))
                End Get
                Set(ByVal value As String)
                    Me.Argument("ColumnName") = value
                End Set
            End Property

            Public Property EditProperty() As BusinessProperty
                Get
                    Return CType(MyBase.Argument("EditProperty"), BusinessProperty)
                End Get
                Set(ByVal Value As BusinessProperty)
                    MyBase.Argument("EditProperty") = Value
                End Set
            End Property

            Public Sub New()
                MyBase.New("BeforeEditCell", Nothing)
            End Sub

        End Class


        ''' <summary>
        ''' The same identifying values as BeforeEditCell except ColumnName, raised as
        ''' "BeforeStopEdit".
        ''' </summary>
        <DebuggerStepThrough()> Public Class BeforeStopEdit
            Inherits ControlEventArg

            Public Property ID() As Long
                Get
                    Return CLng(MyBase.Argument("ID"))
                End Get
                Set(ByVal Value As Long)
                    MyBase.Argument("ID") = Value
                End Set
            End Property

            Public Property BOID() As Long
                Get
                    Return CLng(MyBase.Argument("BOID"))
                End Get
                Set(ByVal Value As Long)
                    MyBase.Argument("BOID") = Value
                End Set
            End Property

            Public Property RowIndex() As Integer
                Get
                    Return CInt(MyBase.Argument("RowIndex"))
                End Get
                Set(ByVal Value As Integer)
                    MyBase.Argument("RowIndex") = Value
                End Set
            End Property

            Public Property ColumnIndex() As Integer
                Get
                    Return CInt(MyBase.Argument("ColumnIndex"))
                End Get
                Set(ByVal Value As Integer)
                    MyBase.Argument("ColumnIndex") = Value
                End Set
            End Property

            Public Property EditProperty() As BusinessProperty
                Get
                    Return CType(MyBase.Argument("EditProperty"), BusinessProperty)
                End Get
                Set(ByVal Value As BusinessProperty)
                    MyBase.Argument("EditProperty") = Value
                End Set
            End Property

            Public Sub New()
                MyBase.New("BeforeStopEdit", Nothing)
            End Sub

        End Class


        ''' <summary>
        ''' Raised after an edit. It adds EditItem, the BusinessItem that was edited, to the row,
        ''' cell and property values.
        ''' </summary>
        <DebuggerStepThrough()> Public Class AfterEditCell
            Inherits ControlEventArg

            Public Property ID() As Long
                Get
                    Return CLng(MyBase.Argument("ID"))
                End Get
                Set(ByVal Value As Long)
                    MyBase.Argument("ID") = Value
                End Set
            End Property

            Public Property BOID() As Long
                Get
                    Return CLng(MyBase.Argument("BOID"))
                End Get
                Set(ByVal Value As Long)
                    MyBase.Argument("BOID") = Value
                End Set
            End Property

            Public Property RowIndex() As Integer
                Get
                    Return CInt(MyBase.Argument("RowIndex"))
                End Get
                Set(ByVal Value As Integer)
                    MyBase.Argument("RowIndex") = Value
                End Set
            End Property

            Public Property ColumnIndex() As Integer
                Get
                    Return CInt(MyBase.Argument("ColumnIndex"))
                End Get
                Set(ByVal Value As Integer)
                    MyBase.Argument("ColumnIndex") = Value
                End Set
            End Property

            Public Property EditItem() As BusinessItem
                Get
                    Return CType(MyBase.Argument("EditItem"), BusinessItem)
                End Get
                Set(ByVal Value As BusinessItem)
                    MyBase.Argument("EditItem") = Value
                End Set
            End Property

            Public Property EditProperty() As BusinessProperty
                Get
                    Return CType(MyBase.Argument("EditProperty"), BusinessProperty)
                End Get
                Set(ByVal Value As BusinessProperty)
                    MyBase.Argument("EditProperty") = Value
                End Set
            End Property

            Public Sub New()
                MyBase.New("AfterEditCell", Nothing)
            End Sub

        End Class

        ''' <summary>
        ''' Passed to handlers for one new-item menu entry, described by its object info, caption,
        ''' picture and tooltip keys, menu item and sort key. The handler decides visibility through
        ''' Show.
        ''' </summary>
        Public Class QueryHideNewItemMember
            Inherits ControlEventArg

            Property BusinessObjectInfo() As BusinessObjectInfo
                Get
                    ' DirectCast accepts only a BusinessObjectInfo or a derived type, or Nothing.
                    ' Anything else throws InvalidCastException.
                    Return DirectCast(Argument("BusinessObjectInfo"), BusinessObjectInfo)
                End Get
                Set(ByVal value As BusinessObjectInfo)
                    Argument("BusinessObjectInfo") = value
                End Set
            End Property

            Property CaptionKey() As String
                Get
                    Return CStr(Argument("CaptionKey"))
                End Get
                Set(ByVal value As String)
                    Argument("CaptionKey") = value
                End Set
            End Property

            Property PictureKey() As String
                Get
                    Return CStr(Argument("PictureKey"))
                End Get
                Set(ByVal value As String)
                    Argument("PictureKey") = value
                End Set
            End Property

            Property TooltipKey() As String
                Get
                    Return CStr(Argument("TooltipKey"))
                End Get
                Set(ByVal value As String)
                    Argument("TooltipKey") = value
                End Set
            End Property

            Property MenuItem() As Tools.MenuItem
                Get
                    Return DirectCast(Argument("MenuItem"), Tools.MenuItem)
                End Get
                Set(ByVal value As Tools.MenuItem)
                    Argument("MenuItem") = value
                End Set
            End Property

            Property Show() As Boolean
                Get
                    ' When the value is unset it reads as False, so the entry counts as hidden
                    ' unless a handler or the raiser sets it.
                    Return CBool(Argument("Show"))
                End Get
                Set(ByVal value As Boolean)
                    Argument("Show") = value
                End Set
            End Property

            Property SortKey() As String
                Get
                    Return CStr(Argument("SortKey"))
                End Get
                Set(ByVal value As String)
                    Argument("SortKey") = value
                End Set
            End Property

            Public Sub New()
                MyBase.New("QueryHideNewItemMember", Nothing)
            End Sub

        End Class

        ''' <summary>
        ''' Collects the list of new-item menu entries for a business object, given as IBrowseable,
        ''' together with its caption, picture and tooltip keys and whether the entries are already
        ''' sorted.
        ''' </summary>
        Public Class QueryNewItemMember
            Inherits ControlEventArg

            Public Property BusinessObjectInfo() As IBrowseable
                Get
                    ' Uses the same key as QueryHideNewItemMember but typed as IBrowseable, so the
                    ' two classes do not share one value type.
                    Return CType(Argument("BusinessObjectInfo"), IBrowseable)
                End Get
                Set(ByVal value As IBrowseable)
                    Argument("BusinessObjectInfo") = value
                End Set
            End Property

            Public Property CaptionKey() As String
                Get
                    Return CStr(Argument("CaptionKey"))
                End Get
                Set(ByVal value As String)
                    Argument("CaptionKey") = value
                End Set
            End Property

            Public Property PictureKey() As String
                Get
                    Return CStr(Argument("PictureKey"))
                End Get
                Set(ByVal value As String)
                    Argument("PictureKey") = value
                End Set
            End Property

            Public Property TooltipKey() As String
                Get
                    Return CStr(Argument("TooltipKey"))
                End Get
                Set(ByVal value As String)
                    Argument("TooltipKey") = value
                End Set
            End Property

            Public Property NewItemMembers() As Tools.MenuItem()
                Get
                    ' The array is stored and returned by reference. Nothing comes back as
                    ' Nothing, not as an empty array.
                    Return CType(Argument("NewItemMembers"), Tools.MenuItem())
                End Get
                Set(ByVal value As Tools.MenuItem())
                    Argument("NewItemMembers") = value
                End Set
            End Property

            Public Property ItemsSorted() As Boolean
                Get
                    ' The key is "ItemSorted", singular, unlike the property name.
                    Return CBool(Argument("ItemSorted"))
                End Get
                Set(ByVal value As Boolean)
                    Argument("ItemSorted") = value
                End Set
            End Property

            Public Sub New()
                MyBase.New("QueryNewItemMember", Nothing)
            End Sub

        End Class

        ''' <summary>
        ''' Asks handlers whether the item named by Key matches the current filter. The answer comes
        ''' back through IsMatching, which is False when unset.
        ''' </summary>
        <DebuggerStepThrough()> Public Class OnFilterMatching
            Inherits ControlEventArg

            Public Sub New()
                MyBase.New("OnFilterMatching", Nothing)
            End Sub

            Public Property Key() As String
                Get
                    Return CStr(MyBase.Argument("Key"))
                End Get
                Set(ByVal Value As String)
                    MyBase.Argument("Key") = Value
                End Set
            End Property

            Public Property IsMatching() As Boolean
                Get
                    Return CBool(MyBase.Argument("IsMatching"))
                End Get
                Set(ByVal Value As Boolean)
                    MyBase.Argument("IsMatching") = Value
                End Set
            End Property

        End Class

        ''' <summary>
        ''' Hands an IExcelExporter to handlers under the event name "OnExcelExport".
        ''' </summary>
        Public Class OnExcelExport
            Inherits ControlEventArg

            ''' <summary>
            ''' An auto-property, not stored in Argument, so code that reads the argument store by
            ''' key will not find the exporter.
            ''' </summary>
            Public Property Exporter() As IExcelExporter

            Public Sub New(exporter As IExcelExporter)
                MyBase.New("OnExcelExport", Nothing)
                Me.Exporter = exporter
            End Sub

        End Class

        ''' <summary>
        ''' Pairs a header with the HeaderSources value it belongs to. As a Structure it is copied
        ''' on assignment, so changing a copy's fields does not change the original.
        ''' </summary>
        Private Structure MoveHeaderStruct
            Public Source As HeaderSources
            Public Header As TGHeaders.TGHeader
            Public Sub New(ByVal nSource As HeaderSources, ByVal nHeader As TGHeaders.TGHeader)
                Me.Source = nSource
                Me.Header = nHeader
            End Sub
        End Structure

        Partial Private Class InputSearchAsyncConsumer
            Implements IAsyncGetTableConsumer

            ''' <summary>
            ''' The grid whose portal traces failures. Both callbacks do nothing when it is Nothing
            ''' or disposed.
            ''' </summary>
            Private m_grid As TreeGrid
            Private disposedValue As Boolean = False        ' Pour détecter les appels redondants

            Public Sub New(ByVal x As TreeGrid)
                MyBase.New()
                Me.m_grid = x
            End Sub

            ''' <summary>
            ''' Row column 0 of t holds candidate words. Each word that passes IsValidWord is kept,
            ''' and the list is cleared when it grows past a cap. The input then gets a wildcard
            ''' entry with the count, a separator, the words under keys "Word0", "Word1" and so on,
            ''' and a results count before Resolve is called.
            ''' </summary>
            Public Sub DataAvailable(ByVal AsyncGetTableProvider As AsyncGetTableProvider, ByVal customObject As Object, ByVal t As Table) Implements IAsyncGetTableConsumer.DataAvailable
                ' This early exit skips Resolve, so the input is left waiting when the grid has
                ' gone away.
                If Me.m_grid Is Nothing OrElse Me.m_grid.Disposed Then
                    Exit Sub
                End If

                ' customObject must be the TextChanged object the request was started with. Any
                ' other type makes the CType throw.
                Dim input As InputMenuItem.TextChanged = CType(customObject, InputMenuItem.TextChanged)
                Dim expr As String = input.StringArgument("SearchExpression")
                ' Numeric mode is decided once from the search expression and then applied to
                ' every row through IsValidWord.
                Dim isnum As Boolean = IsNumeric(expr)
                Dim exactly_found As Boolean = False
                Dim list As New List(Of String)

                For i As Integer = 0 To t.RowCount - 1
                    Dim w As String = CStr(t.GetValue(i, 0))
                    If IsValidWord(w, expr, isnum) Then
                        ' Both branches add the word. The exact, case-insensitive match with
                        ' SearchText only sets exactly_found, which decides what survives the cap
                        ' below.
                        If String.Equals(input.SearchText, w, StringComparison.InvariantCultureIgnoreCase) Then
                            exactly_found = True
                            list.Add(w)
                        Else
                            list.Add(w)
                        End If
                    End If
                Next

                ' trop de résultats
                Dim gtext As String = ""
                ' Expressions of up to 5 characters allow 10 words, longer ones allow 30. For
                ' example, a 3-character expression with 14 valid rows, one equal to the
                ' SearchText "Nut" ignoring case, gives gtext "(14)", and the list is cleared down
                ' to the single entry "nut".
                If expr.Length <= 5 Then
                    gtext = "(" & list.Count & ")"
                    If list.Count > 10 Then
                        list.Clear()
                        If exactly_found Then
                            ' The lower-cased search text is added rather than the row's own
                            ' spelling of the word.
                            list.Add(input.SearchText?.ToLower(CultureInfo.InvariantCulture))
                        End If
                    End If
                Else
                    gtext = "(" & list.Count & ")"
                    If list.Count > 30 Then
                        list.Clear()
                        If exactly_found Then
                            list.Add(input.SearchText?.ToLower(CultureInfo.InvariantCulture))
                        End If
                    End If
                End If
                ' A new ListItems replaces whatever the input held before, so earlier suggestions
                ' never mix with these.
                input.ListItems = New OblaTec.BW2Browser.Tools.ListItems(False)
                ' Both branches above set gtext, so this condition holds every time and the
                ' wildcard entry is added even when no words remain.
                If list.Count > 1 OrElse gtext <> "" Then
                    input.ListItems.Add("wildcard", expr)
                    ' Item(0) is the wildcard entry just added. Its comment shows the count from
                    ' before capping, for example "(14)" even when only one word is listed.
                    input.ListItems.Item(0).Comment = gtext
                    If list.Count > 0 Then
                        ' The separator is added only when at least one word follows it.
                        input.ListItems.AddSeparator()
                    End If
                End If

                For i As Integer = 0 To list.Count - 1
                    Dim w As String = list.Item(i)
                    ' Keys are numbered from 0 in list order, giving "Word0", "Word1" and so on.
                    input.ListItems.Add("Word" & i, w)
                Next

                ' The count is taken after capping, so it can be 0 or 1 while the wildcard comment
                ' shows a larger number.
                input.ResultsCount = list.Count
                list.Clear()

                ' Resolve hands the finished list back to the input that issued the search.
                input.Resolve()

                input = Nothing
            End Sub

            ''' <summary>
            ''' For a numeric expression, only numeric words are kept. Otherwise a word of length 4
            ''' or 12 that contains a digit is rejected unless the expression also contains a digit.
            ''' Every other word is kept. Examples: expression "abc" rejects "ab12" but keeps "abcd"
            ''' and "ab1". Expression "a1" keeps "ab12". w must not be Nothing, since its Length is
            ''' read.
            ''' </summary>
            Private Function IsValidWord(ByVal w As String, ByVal w0 As String, isnum As Boolean) As Boolean
                If isnum Then
                    Return IsNumeric(w)
                Else
                    If w.Length = 4 OrElse w.Length = 12 Then
                        If w0.IndexOfAny("0123456789".ToCharArray) >= 0 Then
                            Return True
                        Else
                            If w.IndexOfAny("0123456789".ToCharArray) >= 0 Then
                                Return False
                            End If
                        End If
                    End If
                    Return True
                End If
            End Function

            ''' <summary>
            ''' A failed search is never retried. DataAvailable is not reached on this path, so the
            ''' failure is traced here and the input is resolved with an empty suggestion list.
            ''' </summary>
            Public Sub DataRequestFailed(ByVal AsyncGetTableProvider As AsyncGetTableProvider, ByVal customObject As Object, ByVal ex As Exception, ByRef retry As Boolean) Implements IAsyncGetTableConsumer.DataRequestFailed
                ' retry is cleared before the grid check, so even the early exit declines a retry.
                retry = False
                If Me.m_grid Is Nothing OrElse Me.m_grid.Disposed Then
                    Exit Sub
                End If
                ' The exception is traced with the grid as source. The input is still resolved
                ' afterwards, so it does not keep waiting for results.
                Me.m_grid.m_Portal.Trace.BW2Trace(ex, Me.m_grid)
                Dim input As InputMenuItem.TextChanged = CType(customObject, InputMenuItem.TextChanged)
                input.ListItems = New OblaTec.BW2Browser.Tools.ListItems(False)
                input.ResultsCount = 0
                input.Resolve()
            End Sub

            ''' <summary>
            ''' Declared to satisfy IAsyncGetTableConsumer. Nothing in this class raises it.
            ''' </summary>
            Public Event Disposed As IAsyncGetTableConsumer.DisposedEventHandler Implements IAsyncGetTableConsumer.Disposed

        End Class

    End Class

End Namespace
