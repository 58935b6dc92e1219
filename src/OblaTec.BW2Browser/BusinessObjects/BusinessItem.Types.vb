' Defines the nested enums, delegates and structures that BusinessItem uses, two helpers that run
' an action on one of the item's interactives, and three helper classes: ActiveChildren,
' ActiveChild and Triggers. ActiveChildren keeps child BusinessItems in an array that grows five
' slots at a time, plus a Hashtable from each child to its array index. It subscribes to each
' child's Closed event, so a closing child removes itself from the list. ActiveChild wraps one
' child and, when its Modal flag changes, adds or removes the child in the modal list of the
' owning item's host. Triggers builds one Trigger per property that has a non-empty trigger
' statement and forwards CheckConditions and Dispose to each one; both the scan and the checks are
' skipped while the item's m_CreatingWithoutSubrequests flag is set.
Imports Microsoft.Win32
Imports OblaTec.BW2Global
Imports Newtonsoft.Json
Imports OblaTec.BW2Browser.Forms
Imports OblaTec.BW2Browser.Database
Imports OblaTec.BW2Browser.Infos
Imports OblaTec.BW2Browser.Tools
Imports OblaTec.BW2Browser.Controls

Namespace BusinessObjects
    Partial Public Class BusinessItem
        Implements IDisposable, Forms.IntelliSensePropertyProvider, IProgressBarProvider, IControlDataProvider

        ''' <summary>
        ''' Byte-backed, so ReadOnly is 0 and ReadWrite is 1 in declaration order.
        ''' </summary>
        Public Enum SecurityRestriction As Byte

            [ReadOnly]

            ReadWrite
        End Enum

        ''' <summary>
        ''' Byte-backed: Normal is 0, OpenReadOnly is 1 and OpenForWrite is 2.
        ''' </summary>
        Public Enum OpenStyle As Byte

            Normal

            OpenReadOnly

            OpenForWrite
        End Enum

        Public Delegate Sub PropertyChangedEventHandler(ByVal sender As BusinessProperty, ByVal OldValue As Object)

        Public Delegate Sub ClosedEventHandler(ByVal sender As BusinessItem)

        Friend Delegate Sub VisibleChangedEventHandler(ByVal Visible As Boolean)

        Public Delegate Sub ReadOnlyChangedEventHandler(ByVal sender As BusinessItem)

        ''' <summary>
        ''' cancel is ByRef, so a value a handler assigns is visible to the code that raised the
        ''' event after the handler returns.
        ''' </summary>
        Public Delegate Sub ClosingEventHandler(ByVal sender As BusinessItem, ByRef cancel As Boolean)

        Public Delegate Sub AfterSaveEventHandler(ByVal sender As BusinessItem)

        Public Delegate Sub EnterEditmodeEventHandler(ByVal sender As BusinessItem)

        Public Delegate Sub LeaveEditmodeEventHandler(ByVal sender As BusinessItem)

        Public Delegate Sub FillToolBarEventHandler(ByVal sender As BusinessItem)

        Protected Delegate Sub CreatingEventHandler()

        Private Delegate Sub MenuItemAutoCompleteHandlerInvoker(ByVal sender As Tools.MenuItem, ByVal ev As ControlEventArg)

        Private Delegate Sub MenusClickHandlerInvoker(ByVal sender As Tools.MenuItem, ByVal Button As System.Windows.Forms.MouseButtons)

        Private Delegate Sub MenusAdditionalButtonClickedHandlerInvoker(ByVal sender As Tools.MenuItem, ByVal ButtonKey As String)

        ''' <summary>
        ''' Cancel is ByRef, so the code raising the event can read back what a handler set.
        ''' </summary>
        Public Delegate Sub BeforeCheckSaveEventHandler(ByVal sender As BusinessItem, ByRef Cancel As Boolean)

        Public Delegate Sub ControlEventEventHandler(ByVal sender As Forms.Control, ByVal e As ControlEventArg)

        ''' <summary>
        ''' Some members combine bits: ContextMenuIfEnabled is 129 = HideIfDisabled (128) +
        ''' ContextMenu (1), and ContextMenuInlinedIfEnabled is 193 = 128 + ContextMenuInlined (64)
        ''' + 1. A test for the ContextMenu bit is therefore true for all three context-menu
        ''' members.
        ''' </summary>
        <Flags()> _
        Public Enum MenuItemControllerType
            None = 0
            ''' <summary>
            ''' if this is displayed in a ContextMenu, <see cref="P:OblaTec.BW2Browser.BusinessObjects.BusinessItem.ActiveMenuItem" /> is the current ContextMenuItem
            ''' </summary>
            ContextMenu = 1
            ''' <summary>
            ''' the ToolStripMenuItem created by the MenuItem for the MenuItem will be inlined if the parentMenu is standalone (eg. an independent ContextMenu (not shared with anaother Control) or a ToolStripDropDown)
            ''' </summary>
            ContextMenuInlined = 64
            ''' <summary>
            ''' if this is displayed in a ContextMenu it will be enabled/disabled automatically and <see cref="P:OblaTec.BW2Browser.BusinessObjects.BusinessItem.ActiveMenuItem" />
            ''' </summary>
            ContextMenuIfEnabled = 129
            ''' <summary>
            ''' the ToolStripMenuItem created by the MenuItem for the MenuItem will be inlined if the parentMenu is standalone (eg. an independent ContextMenu (not shared with anaother Control) or a ToolStripDropDown) and will be enabled/disabled automatically
            ''' </summary>
            ContextMenuInlinedIfEnabled = 193
            ''' <summary>
            ''' the ToolStripMenuItem created by the MenuItem will be hidden/shown if the MenuItem is enabled/disabled
            ''' </summary>
            HideIfDisabled = 128
        End Enum

        ''' <summary>
        ''' Pairs a field name with a byte array; it is Private, so only code inside BusinessItem
        ''' can use it.
        ''' </summary>
        Private Structure UpdateStreamStatement

            Public Field As String

            Public Bytes() As Byte
        End Structure

        ''' <summary>
        ''' A value type, so assigning it copies all six fields instead of sharing one instance.
        ''' </summary>
        Public Structure AttachmentStruct
            Public ID As Long
            Public BOID As Long
            Public Name As String
            Public Extension As String
            Public IsLinkedDocument As Boolean
            Public IsArchived As Boolean
        End Structure

        ''' <summary>
        ''' Cancel is 0, so an unassigned field of this type reads as Cancel, not None.
        ''' </summary>
        Public Enum BW2DialogResult As Byte

            Cancel

            OK

            None
        End Enum

        ''' <summary>
        ''' Gets the interactive through GetInteractive(Of TInteractive) and hands it and the action
        ''' to the shared helper; when component is Nothing, the item itself is passed as the
        ''' component.
        ''' </summary>
        Public Async Function ExecuteAsInteractiveAsync(Of TInteractive As IInteractive)(ByVal action As Func(Of TInteractive, Task), Optional ByVal component As Object = Nothing) As Task
            Await IInteractiveHelper.ExecuteAsInteractiveAsync(Of TInteractive)(Me.GetInteractive(Of TInteractive)(), action, If(component, Me))
        End Function

        ''' <summary>The same on the interactive registered for IInteractive (callers that name no type).</summary>
        Public Function ExecuteAsInteractiveAsync(ByVal action As Func(Of IInteractive, Task), Optional ByVal component As Object = Nothing) As Task
            ' Fixes the type argument to IInteractive; a Nothing component still becomes Me inside
            ' the generic overload.
            Return ExecuteAsInteractiveAsync(Of IInteractive)(action, component)
        End Function

    End Class


    ''' <summary>
    ''' Holds all active children by providing Counting, Enumerating and generating unique keys
    ''' </summary>
    <System.Diagnostics.DebuggerStepThrough()> Public Class ActiveChildren
        Implements IEnumerable

        ''' <summary>
        ''' The owning item; ActiveChild.Modal uses it to find the host whose modal list it updates.
        ''' </summary>
        Friend m_Item As BusinessItem
        ''' <summary>
        ''' Number of slots added each time m_Items is full.
        ''' </summary>
        Private m_OverHead As Integer = 5
        ''' <summary>
        ''' Starts empty, with upper bound -1; slots at or beyond m_ItemCount hold Nothing.
        ''' </summary>
        Private m_Items() As ActiveChild = New ActiveChild() {}
        ''' <summary>
        ''' Count of used slots; only indexes below this value are valid entries.
        ''' </summary>
        Private m_ItemCount As Integer
        ''' <summary>
        ''' Maps each child BusinessItem to its index in m_Items, and must be kept in step with that
        ''' array.
        ''' </summary>
        Private m_ObjectKeys As New Hashtable()

        Friend Sub New(ByVal Item As BusinessItem)
            Me.m_Item = Item
        End Sub

        ''' <summary>
        ''' Rejects Nothing and duplicates. Growth example: on the first add the bound is -1 and the
        ''' count is 0, so the array is resized to bound 4 (five slots); the sixth add finds bound 4
        ''' with count 5 and resizes to bound 9.
        ''' </summary>
        Friend Sub Add(ByVal Item As BusinessItem)
            If Item Is Nothing Then
                Throw New ArgumentException()
            Else
                If Me.m_ObjectKeys.ContainsKey(Item) Then
                    Throw New Exception("Item is already in ActiveChilds !")
                Else
                    ' Subscribing here lets a child that closes take itself out of the list
                    ' through ChildClosed.
                    AddHandler Item.Closed, AddressOf ChildClosed
                    Dim ac As ActiveChild = New ActiveChild(Item, Me)
                    If Me.m_Items.GetUpperBound(0) < Me.m_ItemCount Then
                        ReDim Preserve Me.m_Items(Me.m_Items.GetUpperBound(0) + Me.m_OverHead)
                    End If
                    Me.m_Items(Me.m_ItemCount) = ac
                    Me.m_ObjectKeys.Add(ac.m_Item, Me.m_ItemCount)
                    Me.m_ItemCount = Me.m_ItemCount + 1
                End If
            End If
        End Sub

        Private Sub ChildClosed(ByVal sender As BusinessItem)
            Me.Remove(sender)
        End Sub

        ''' <summary>
        ''' Unsubscribes every child so that a later close does not call Remove; unlike Remove, it
        ''' leaves each child's Modal and NeedsParent untouched.
        ''' </summary>
        Friend Sub Clear()
            Dim i As Integer
            For i = 0 To Me.m_ItemCount - 1
                RemoveHandler Me.m_Items(i).m_Item.Closed, AddressOf Me.ChildClosed
            Next
            Me.m_Items = New ActiveChild() {}
            Me.m_ItemCount = 0
            Me.m_ObjectKeys.Clear()
        End Sub

        ''' <summary>
        ''' Rebuilds the list instead of deleting in place: survivors are copied in order into a
        ''' fresh array of the same length. For example, removing B from A, B, C leaves A at 0, C at
        ''' 1 and a count of 2. The removed child gets Modal set to False, which also takes it out
        ''' of the host's modal list. An item that is not present leaves the contents unchanged.
        ''' </summary>
        Friend Sub Remove(ByVal Item As BusinessItem)
            Dim Items(Me.m_Items.GetUpperBound(0)) As ActiveChild
            Dim i As Integer
            Dim acc As Integer
            ' Cleared first because indexes shift, so every surviving entry is re-added with its
            ' new position.
            Me.m_ObjectKeys.Clear()
            While i < Me.m_ItemCount
                If Me.m_Items(i).BusinessItem Is Item Then
                    Me.m_Items(i).Modal = False
                    Me.m_Items(i).NeedsParent = False
                    RemoveHandler Me.m_Items(i).m_Item.Closed, AddressOf Me.ChildClosed
                Else
                    Items(acc) = Me.m_Items(i)
                    Me.m_ObjectKeys.Add(Items(acc).m_Item, acc)
                    acc = acc + 1
                End If
                i = i + 1
            End While
            Me.m_Items = Items
            Me.m_ItemCount = acc
        End Sub

        ''' <summary>
        ''' Enumerates the backing array itself, whose length can exceed Count, so entries past
        ''' Count come back as Nothing.
        ''' </summary>
        Public Function GetEnumerator() As System.Collections.IEnumerator Implements System.Collections.IEnumerable.GetEnumerator
            Return Me.m_Items.GetEnumerator
        End Function

        Public ReadOnly Property Count() As Integer
            Get
                Return m_ItemCount
            End Get
        End Property

        ''' <summary>
        ''' Lookup by reference through the hashtable; returns Nothing when the item is not a child.
        ''' </summary>
        Public Default ReadOnly Property Item(ByVal ItemKey As BusinessItem) As ActiveChild
            Get
                If Me.m_ObjectKeys.ContainsKey(ItemKey) Then
                    Return Me.m_Items(CInt(Me.m_ObjectKeys(ItemKey)))
                End If
                Return Nothing
            End Get
        End Property

        ''' <summary>
        ''' Linear scan; returns Nothing when no child matches and throws when more than one child
        ''' has the ID.
        ''' </summary>
        Public Default ReadOnly Property Item(ByVal ID As Long) As ActiveChild
            Get
                Dim Child As ActiveChild = Nothing
                Dim acc As Integer
                Dim i As Integer
                While i < Me.m_ItemCount
                    If Me.m_Items(i).BusinessItem.ID = ID Then
                        Child = Me.m_Items(i)
                        acc = acc + 1
                    End If
                    i = i + 1
                End While
                If acc > 1 Then
                    Throw New Exception("multiple Items with same ID contained !")
                End If
                Return Child
            End Get
        End Property

        ''' <summary>
        ''' Same scan as the ID overload, comparing GUID strings; throws on more than one match.
        ''' </summary>
        Public Default ReadOnly Property Item(ByVal GUID As String) As ActiveChild
            Get
                Dim Child As ActiveChild = Nothing
                Dim acc As Integer
                Dim i As Integer
                While i < Me.m_ItemCount
                    If Me.m_Items(i).BusinessItem.GUID = GUID Then
                        Child = Me.m_Items(i)
                        acc = acc + 1
                    End If
                    i = i + 1
                End While
                If acc > 1 Then
                    Throw New Exception("multiple Items with same GUID contained !")
                End If
                Return Child
            End Get
        End Property

        ''' <summary>
        ''' True as soon as any child has NeedsParent set; an empty list gives False.
        ''' </summary>
        Friend ReadOnly Property NeedingParent() As Boolean
            Get
                Dim i As Integer
                While i < Me.m_ItemCount
                    If Me.m_Items(i).NeedsParent Then
                        Return True
                    End If
                    i = i + 1
                End While
                Return False
            End Get
        End Property
    End Class

    <System.Diagnostics.DebuggerStepThrough()> Public Class ActiveChild
        Friend m_Item As BusinessItem
        Private m_Children As ActiveChildren
        Friend m_Modal As Boolean
        Friend m_NeedsParent As Boolean

        Friend Sub New(ByVal Item As BusinessItem, ByVal Children As ActiveChildren)
            Me.m_Item = Item
            Me.m_Children = Children
        End Sub

        Public ReadOnly Property BusinessItem() As BusinessItem
            Get
                Return Me.m_Item
            End Get
        End Property

        ''' <summary>
        ''' Acts only on an actual change. True adds the child to the host's m_ModalItems, keyed by
        ''' the child itself; False removes it. The host is resolved from the owning item, not from
        ''' the child. With no host, only the flag changes.
        ''' </summary>
        Public Property Modal() As Boolean
            Get
                Return Me.m_Modal
            End Get
            Set(ByVal Value As Boolean)
                If Me.m_Modal <> Value Then
                    Me.m_Modal = Value
                    If Not Me.m_Modal Then
                        Dim Host As Forms.ExtendedFormHost = BusinessObjects.BusinessItem.GetItemHost(Me.m_Children.m_Item)
                        If Not Host Is Nothing Then
                            Host.m_ModalItems.Remove(Me.m_Item)
                        End If
                    Else
                        Dim Host As Forms.ExtendedFormHost = BusinessObjects.BusinessItem.GetItemHost(Me.m_Children.m_Item)
                        If Not Host Is Nothing Then
                            Host.m_ModalItems.Add(Me.m_Item, Me.m_Item)
                        End If
                    End If
                End If
            End Set
        End Property

        ''' <summary>
        ''' A plain flag with no side effects; it is read by ActiveChildren.NeedingParent and
        ''' cleared by Remove.
        ''' </summary>
        Public Property NeedsParent() As Boolean
            Get
                Return Me.m_NeedsParent
            End Get
            Set(ByVal Value As Boolean)
                Me.m_NeedsParent = Value
            End Set

        End Property
    End Class

    ''' <summary>
    ''' Collection of Triggers
    ''' </summary>
    <System.Diagnostics.DebuggerStepThrough()> Public Class Triggers

        Friend m_BItem As BusinessItem
        Private m_OverHead As Integer = 5
        Private m_Triggers() As Trigger = New Trigger() {}
        Private m_Count As Integer

        ''' <summary>
        ''' While the item is being created without subrequests, no analysis runs, so the collection
        ''' stays empty.
        ''' </summary>
        Friend Sub New(ByVal BItem As BusinessItem)
            Me.m_BItem = BItem
            If Not Me.m_BItem.m_CreatingWithoutSubrequests Then
                Me.AnalyzeItem()
            End If
        End Sub

        ''' <summary>
        ''' Each dictionary value is cast to BusinessProperty. In VB a Nothing string compares equal
        ''' to "", so a property whose statement is Nothing gets no trigger either.
        ''' </summary>
        Private Sub AnalyzeItem()
            For Each a As DictionaryEntry In Me.m_BItem.Properties
                Dim p As BusinessProperty = CType(a.Value, BusinessProperty)
                If Not p.m_Info.m_TriggerStatement = "" Then
                    Dim t As New Trigger(Me, p)
                    Me.Add(t)
                End If
            Next
        End Sub

        ''' <summary>
        ''' Grows the array in the same five-slot steps as ActiveChildren.Add.
        ''' </summary>
        Private Sub Add(ByVal t As Trigger)
            If Me.m_Triggers.GetUpperBound(0) < Me.m_Count Then
                ReDim Preserve Me.m_Triggers(Me.m_Triggers.GetUpperBound(0) + Me.m_OverHead)
            End If
            Me.m_Triggers(Me.m_Count) = t
            Me.m_Count = Me.m_Count + 1
        End Sub

        ''' <summary>
        ''' Disposes each trigger in order; the array and count are left as they are.
        ''' </summary>
        Friend Sub Dispose()
            Dim i As Integer
            While i < Me.m_Count
                Me.m_Triggers(i).Dispose()
                i = i + 1
            End While
        End Sub

        ''' <summary>
        ''' Evaluates triggers in the order they were added, and does nothing while the item is
        ''' being created without subrequests.
        ''' </summary>
        Friend Sub CheckConditions()
            If Not Me.m_BItem.m_CreatingWithoutSubrequests Then
                Dim i As Integer
                While i < Me.m_Count
                    Me.m_Triggers(i).CheckCondition()
                    i = i + 1
                End While
            End If
        End Sub
    End Class


End Namespace
