' Contracts that let other code treat different form controls alike: clickable, captioned,
' filterable, property-bound, scrollable, table-backed and IntelliSense-supplying controls. The
' interfaces hold no state; they only fix the members a control must expose. IPropertyControl
' builds on ICaptionControl, so a property-bound control must also implement every caption member.
Namespace Forms

    ''' <summary>Control, welches angeklickt werden kann.</summary>
    Public Interface IButton
        ''' <summary>
        ''' Handlers receive only the sending control and no EventArgs, so this event does not match
        ''' the standard EventHandler delegate.
        ''' </summary>
        Event Click(sender As Control)
    End Interface

    ''' <summary>Control mit einer Beschriftung.</summary>
    Public Interface ICaptionControl
        Property CaptionWidth As Integer
        Property CurrentCaption As String
        Property CaptionKey As String
        ''' <summary>
        ''' Read-only here, so callers can query automatic caption drawing but cannot switch it
        ''' through this interface.
        ''' </summary>
        ReadOnly Property AutoDrawCaption As Boolean
    End Interface

    ''' <summary>Control, dessen Inhalt gefiltert werden kann.</summary>
    Public Interface IFilterableControl
        Sub RefreshControl(WithRefreshData As Boolean)
        Function GetPropertyNames() As String
        ReadOnly Property Filters As Filters
        ReadOnly Property FilterToolbar As OblaTec.BW2Browser.Controls.ToolBar
    End Interface

    ''' <summary>Control, welches an eine Property gebunden ist.</summary>
    Public Interface IPropertyControl
        Inherits ICaptionControl
        Property PropertyName As String
        ReadOnly Property ConfiguredPropertyName As String
    End Interface

    ''' <summary>Control mit Bildlaufleisten.</summary>
    Public Interface IScrollable
        ReadOnly Property ScrollV As OblaTec.BW2Browser.Controls.ScrollBar
        ReadOnly Property ScrollH As OblaTec.BW2Browser.Controls.ScrollBar
    End Interface

    ''' <summary>Control, welches Daten einer Tabelle anzeigt.</summary>
    Public Interface ITableControl
        Sub RefreshData()
        ReadOnly Property RowCount As Integer
        Property InnerTable As OblaTec.BW2Browser.Tools.Table
        ReadOnly Property IDColumn As String
        ReadOnly Property BOIDColumn As String
        Property SelectedItemIDs As Long()
        Sub GetSelectedItemIDs(Optional boids As Long() = Nothing)
        ''' <summary>
        ''' The sender is typed as ITableControl, so handlers can reach the table members without
        ''' casting.
        ''' </summary>
        Event RefreshingData(sender As ITableControl, cea As System.Windows.Forms.ControlEventArgs)
    End Interface

    ''' <summary>Liefert Einträge für die IntelliSense.</summary>
    Public Interface IntelliSensePropertyProvider
        Sub OnCollectIntelliSenseItems(ispp As IntelliSensePropertyCollector)
    End Interface

End Namespace
