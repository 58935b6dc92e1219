' Base class for extensions attached to one business item. Once MyItem is set, the pass-through
' members expose that item's portal, application, menus, properties, host, ID, GUID and
' ReplaceSQL. The protected overridable hooks mirror the item's lifecycle, layout, event and
' server-event callbacks, each with an empty default. Dispose drops the reference to the item, and
' the shared hooks also have empty bodies here.
Imports OblaTec.BW2Browser.Database
Imports OblaTec.BW2Browser.Infos
Imports OblaTec.BW2Browser.Forms

Namespace BusinessObjects
Public MustInherit Class BusinessItemExtender
  Implements IDisposable

#Region "Properties to access the businessitem from the extender implementation"
  ''' <summary>
  ''' Every pass-through member below dereferences this field, so each one needs MyItem to have been
  ''' assigned and not yet cleared by Dispose.
  ''' </summary>
  Private WithEvents m_Item As BusinessItem = Nothing

  Public Property MyItem() As BusinessItem
    <DebuggerStepThrough()> _
    Get
      Return Me.m_Item
    End Get
    <DebuggerStepThrough()> _
    Set(ByVal value As BusinessItem)
      ' Assignment works only while the field is Nothing, and a second assignment throws, even for
      ' the same item or Nothing. After Dispose clears the field, a new item can be set again.
      If Not Me.m_Item Is Nothing Then
        Throw New BW2Global.BW2Exception("Item was already set")
      End If
      Me.m_Item = value
    End Set
  End Property
  Public ReadOnly Property Portal() As Portal
    <DebuggerStepThrough()> _
    Get
      Return Me.m_Item.Portal
    End Get
  End Property
  Public ReadOnly Property Application() As Application
    <DebuggerStepThrough()> _
    Get
      Return Me.m_Item.Application
    End Get
  End Property
  Public ReadOnly Property Menus() As Tools.Menus
    <DebuggerStepThrough()> _
    Get
      Return Me.m_Item.Menus
    End Get
  End Property
  Public ReadOnly Property Properties() As BusinessProperties
    <DebuggerStepThrough()> _
    Get
      Return Me.m_Item.Properties
    End Get
  End Property
  Public ReadOnly Property Host() As FormHost
    <DebuggerStepThrough()> _
    Get
      Return Me.m_Item.Host
    End Get
  End Property


  ''' <summary>
  ''' Forwards all four arguments unchanged. DebuggerStepThrough makes the debugger step over this
  ''' method and the accessors rather than into them.
  ''' </summary>
  <DebuggerStepThrough()> _
  Public Function ReplaceSQL(ByVal s As String, Optional ByVal SQLConform As Boolean = False, Optional ByVal FirstPlaceReplacements As IDictionary = Nothing, Optional ByVal UnresolvedAsException As Boolean = False) As String
    Return Me.m_Item.ReplaceSQL(s, SQLConform, FirstPlaceReplacements, UnresolvedAsException)
  End Function
  Public ReadOnly Property ID() As Long
    <DebuggerStepThrough()> _
    Get
      Return Me.m_Item.ID
    End Get
  End Property
  Public ReadOnly Property GUID() As String
    <DebuggerStepThrough()> _
    Get
      Return Me.m_Item.GUID
    End Get
  End Property
#End Region

#Region "Virtual functions emulating the business item virtuals."

#Region "Open / Save / CheckReadonly"
  Protected Overridable Sub OnCreate()

  End Sub
  Protected Overridable Sub OnFillDefaultValues(ByVal props As Hashtable)
  End Sub
  ''' <summary>
  ''' The ByRef flag makes an override's change visible to the caller; the base leaves it unchanged.
  ''' </summary>
  Protected Overridable Sub OnClose(ByRef cancel As Boolean)
  End Sub
  Protected Overridable Sub OnDispose()
  End Sub

  ''' <summary>
  ''' Both flags are ByRef, so an override can report its decision back to the caller; the base
  ''' leaves both unchanged.
  ''' </summary>
  Protected Overridable Sub OnCheckForSave(ByRef DontSave As Boolean, ByRef Cancel As Boolean)
        End Sub

  Protected Overridable Sub OnBeforeSave(ByRef Cancel As Boolean)
    Return
  End Sub

  Protected Overridable Sub OnSaveInternal(dbs As DBScript, PropertyResolver As Hashtable)
  End Sub

  Protected Overridable Sub OnPostServerEvent(se As BusinessItem.PostServerEventStructure, ByRef cancel As Boolean)
  End Sub

  Protected Overridable Sub OnOpen()
    Return
  End Sub
  Protected Overridable Sub OnAfterOpen(ByVal rs As ResultSet)
    Return
  End Sub
  Protected Overridable Sub OnBeforeLayout()
    Return
  End Sub
#End Region

#Region "Layout"
  Protected Overridable Sub OnFillToolBar()
  End Sub
  Protected Overridable Sub OnLayout()
  End Sub
  Protected Overridable Sub OnLayoutComplete()
  End Sub
  Protected Overridable Sub OnHide()
  End Sub
  Protected Overridable Sub OnVisibleChanged(ByVal visible As Boolean)
  End Sub
#End Region

#Region "Working / Events "
  Protected Overridable Sub OnCheckReadOnly()
  End Sub
  Protected Overridable Sub OnMenuItemClick(ByVal Key As String, ByVal button As System.Windows.Forms.MouseButtons)
    Return
  End Sub
  Protected Overridable Sub OnControlEvent(ByVal sender As BW2Browser.Forms.Control, ByVal e As BW2Browser.Forms.ControlEventArg)
    Return
  End Sub
  Protected Overridable Sub OnActionInvoke(ByVal ActionMenuItem As SharedActions.ActionMenuItem)
  End Sub
  Protected Overridable Sub OnPropertyChanged(ByVal sender As BusinessProperty, ByVal OldValue As Object)
  End Sub
  Protected Overridable Sub OnSyncUIState(ByVal reason As BusinessProperty)
  End Sub
  ''' <summary>
  ''' NewValue is ByRef as well as cancel, so an override's change to either one is visible to the
  ''' caller.
  ''' </summary>
  Protected Overridable Sub OnPropertyValidate(ByVal sender As BusinessProperty, ByRef NewValue As Object, ByRef cancel As Boolean)

  End Sub

  Protected Overridable Sub OnRegistryEntryChanged(entryGuid As String)
  End Sub
#End Region

#Region "Event Callbacks"
  Protected Overridable Sub OnServerEventItemCreated(ItemID As Long, ByVal boi As BusinessObjectInfo)
  End Sub
  Protected Overridable Sub OnServerEventItemDeleted(ItemID As Long, ByVal boi As BusinessObjectInfo)
  End Sub
  Protected Overridable Sub OnServerEventItemUpdated(ItemID As Long, ByVal boi As BusinessObjectInfo)
  End Sub
  Protected Overridable Sub OnServerEventUpdateComplete()
  End Sub
  Protected Overridable Sub OnServerEventItemLocked(ItemID As Long, ByVal boi As BusinessObjectInfo)
  End Sub
  Protected Overridable Sub OnServerEventItemUnlocked(ItemID As Long, ByVal boi As BusinessObjectInfo)
  End Sub
  Protected Overridable Sub OnCacheUpdateComplete()
  End Sub

#End Region

#End Region

#Region "IDisposable Support"
  Private disposedValue As Boolean = False        ' To detect redundant calls

  ' IDisposable
  Protected Overridable Sub Dispose(ByVal disposing As Boolean)
    ' On Error Resume Next skips any error raised in this body.
    On Error Resume Next
    If Not Me.disposedValue Then
        m_Item = Nothing
    End If
    ' This flag is set on every call, so repeated Dispose calls skip the clearing branch.
    Me.disposedValue = True
  End Sub

  ' This code added by Visual Basic to correctly implement the disposable pattern.
  Public Sub Dispose() Implements IDisposable.Dispose
    ' Do not change this code.  Put cleanup code in Dispose(ByVal disposing As Boolean) above.
    Dispose(True)
    GC.SuppressFinalize(Me)
  End Sub

#End Region

#Region "Shared Functions"
  ''' <summary>
  ''' These take an item ID and BusinessObjectInfo rather than using MyItem, since Shared members
  ''' have no instance.
  ''' </summary>
  Public Shared Sub OnDeleteItem(ByVal ItemID As Long, ByVal BOI As BusinessObjectInfo, ByVal DeleteInfo As DeleteInfo)

  End Sub

  Public Shared Sub OnOpenItemInternal(ByVal ItemID As Long, ByVal boi As BusinessObjectInfo, dbs As DBScript)

  End Sub
  Public Shared Sub OnAddActionsMenu(ByVal SharedActions As SharedActions, ByVal ItemID As Long, ByVal boi As BusinessObjectInfo)

  End Sub
  Public Shared Sub OnSharedActionInvoke(ByVal ItemID As Long, ByVal boi As BusinessObjectInfo, ByVal ActionMenuItem As SharedActions.ActionMenuItem)

  End Sub
#End Region

End Class
End Namespace
