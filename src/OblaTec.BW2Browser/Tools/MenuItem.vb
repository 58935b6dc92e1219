' Wraps one node of a menu tree owned by a shared Menus object. Each item keeps only its full key,
' and finds its parent, children and siblings by looking that key up in m_Menus.m_Nodes and
' following node indexes, where 0 means none. The Add helpers build typed child items, translate
' caption and tooltip through the Menus text service, and register them under this item's key;
' Remove, Rename and RemoveIntermediateNode reshape the same tree. Clicks, additional-button
' clicks and auto-complete requests are raised on the item and then bubbled up to ancestors whose
' InheritEvents flag is set. Popups use a MenuBar registered for the item's key in
' m_Menus.m_Layouts or one built from its children, and ExportLayout writes the item as XML for
' the web export.
Imports System.Xml
Imports OblaTec.BW2Browser.BusinessObjects
Imports OblaTec.BW2Browser.Tools
Imports OblaTec.BW2Browser.Controls
Imports OblaTec.BW2Browser.Forms
Imports System.Text
Imports Nortavex.Diagnostics.Extensions
Namespace Tools
Public Class MenuItem

#Region "Inner class" '============================================================================================================================

    ''' <summary>
    ''' Owning collection that holds the node tree and the layout table. OnDispose sets it to
    ''' Nothing, which the event walks and IsMenuDisposed check for.
    ''' </summary>
    Friend m_Menus As Menus

#End Region

#Region "Fields" '=================================================================================================================================

    ''' <summary>
    ''' Used here to report a failed key cut in the Key getter.
    ''' </summary>
    Private Shared ReadOnly trace As New TraceSource("Client.Controls")
    ''' <summary>
    ''' Full key of this item's node in m_Menus.m_Nodes. When key inheritance applies it carries the
    ''' parent path joined with ".", and Key strips that prefix again.
    ''' </summary>
    Friend m_Key As String
    Private m_InheritKey As Boolean         'Pass this menu key to children even if bellow menu items define their own keys
    Private m_InheritEvents As Boolean      'Children menu items fire on click event of this item
    Private m_Enabled As Boolean = True
    Private m_Checked As Boolean = False
    Private m_CaptionKey As String = ""
    Friend m_CurrentCaption As String
    Friend m_PictureID As String
    Friend m_PictureKeyOverlay As String
    ''' <summary>
    ''' The CustomData key of the ribbon placement hints ("group=...;groupText=...").
    ''' </summary>
    Public Const PROPERTIES_KEY As String = "RibbonProperties"

    ''' <summary>
    ''' OnClick fires for this item's own clicks and, when InheritEvents is set, for clicks on
    ''' descendants, with sender naming the item actually clicked.
    ''' </summary>
    Public Event OnClick(sender As MenuItem, Button As MouseButtons)
    Public Event PropertyChanged(sender As MenuItem, PropertyName As String)
    Public Event OnRemove(sender As MenuItem)
    Friend Event PictureIDChanged(sender As MenuItem)
    Public Event OnAdditionalButtonClicked(sender As MenuItem, buttonKey As String)
    Public Event OnMenuItemAutoComplete(sender As MenuItem, ev As ControlEventArg)


    Friend m_Size As Integer
    Friend m_CurrentToolTipText As String
    ''' <summary>
    ''' When True, Remove throws instead of removing the item.
    ''' </summary>
    Friend m_Persistent As Boolean
    Friend m_AddedDirect As Boolean
    Private m_disableMouseButtons As MouseButtons = MouseButtons.Right Or MouseButtons.Middle
    Private m_AllowDropDown As Boolean = True

    Private m_ShowAdditionalButton As Boolean = False
    ''' <summary>
    ''' Created lazily by the CustomData setter on the first non-Nothing value, so every reader must
    ''' allow for Nothing.
    ''' </summary>
    Private m_custom As Hashtable
    Private m_SubStyle As String = "TOOLBARDEFAULT"
    Private m_additionalButtonKey As String = "close"
    ''' <summary>
    ''' In VB a Nothing string equals "", so an item whose caption and picture were never set still
    ''' counts, provided Size is -1. AddSeparatorItem builds exactly this shape.
    ''' </summary>
    Public ReadOnly Property IsSeparator As Boolean
        Get
            Return m_CurrentCaption = "" AndAlso m_PictureID = "" AndAlso Size = -1
        End Get
    End Property

    Public Overrides Function toString() As String
        Dim sb As New StringBuilder
        ToStringBuilder(sb, 0)
        Return sb.ToString
    End Function
    ''' <summary>
    ''' Writes one line per item indented by n spaces, then recurses into the children with n + 2.
    ''' Example: root "File" at 0 with child "Open" gives a "File ..." line followed by "  Open
    ''' ...". Nothing entries in the child array print as "---".
    ''' </summary>
    Protected Overridable Sub ToStringBuilder(sb As StringBuilder, n As Integer)
        Dim s As String
        s = "".PadLeft(n)
        sb.Append(s)
        sb.Append(Key).Append(" """).Append(CurrentCaption).Append(""" (").Append(Me.GetType().Name).Append(")")
        If Not Enabled Then
            sb.Append(" Disabled")
        End If
        sb.append(Chr(13) & Chr(10))
        Dim c As MenuItem()
        c = Me.GetChildren
        If c.Length > 0 Then
            For Each i As MenuItem In c
                If i Is Nothing Then
                    sb.Append("---").Append(Chr(13) & Chr(10))
                Else
                    i.ToStringBuilder(sb, n + 2)
                End If
            Next
        End If
    End Sub
#End Region

    ''' <summary>
    ''' Optional Size = Nothing yields 0 for an Integer, so a plain item has size 0, not the
    ''' separator marker -1.
    ''' </summary>
    Friend Sub New(Menus As Menus, Key As String, Optional Size As Integer = Nothing)
        m_Menus = Menus
        m_Key = Key
        m_Size = Size
    End Sub

    ''' <summary>
    ''' Size stays 0 here; the picture goes straight into the field, so no PictureIDChanged is
    ''' raised.
    ''' </summary>
    Friend Sub New(Menus As Menus, Key As String, PictureID As String)
        m_Menus = Menus
        m_Key = Key
        m_PictureID = PictureID
    End Sub

    ''' <summary>
    ''' Writes nothing unless the context is the Web export type. For that type, one ToolItem
    ''' element gets the key, Enabled as CInt of a Boolean ("-1" when enabled, "0" when disabled),
    ''' the display option, the caption key and, if set, the image.
    ''' </summary>
    Protected Overridable Sub OnExportLayout(tw As XmlTextWriter, Context As ExportContext, Optional DrawCaption As Boolean = True)

        If Context Is Nothing Then
            Exit Sub
        End If
        Select Case Context.Type
            Case ExportContext.ExportType.Web
                Dim mi As MenuItem = Me
                ' Items whose key contains ShowAdvancedSearch, in any letter case, are left out of
                ' the web layout.
                If InStr(mi.Key, "ShowAdvancedSearch", CompareMethod.Text) > 0 Then Exit Sub
                tw.WriteStartElement("ToolItem")
                tw.WriteAttributeString("Key", mi.Key)
                tw.WriteAttributeString("Enabled", CStr(CInt(mi.Enabled)))
                If DrawCaption Then
                    'show caption and image
                    tw.WriteAttributeString("Option", "3")  'Caption and Image; Text below; normal
                Else
                    'show image only
                    tw.WriteAttributeString("Option", "2")  'Caption below the image; Vertical
                End If
                tw.WriteAttributeString("CaptionKey", mi.CaptionKey)
                If mi.PictureID <> "" Then tw.WriteAttributeString("Image", mi.PictureID)

                ' The TypeOf chain takes the first matching branch, so a type that passes more
                ' than one test is decided by the earlier branch. A plain MenuItem gets no Type
                ' attribute.
                If TypeOf mi Is InfoMenuItem Then
                    'InfoMenuItem
                    tw.WriteAttributeString("Type", "4") 'label
                ElseIf TypeOf mi Is CheckBoxMenuItem Then
                    'CheckBoxMenuItem
                    tw.WriteAttributeString("Type", "0") 'Normal Button
                ElseIf TypeOf mi Is InputMenuItem Then
                    'InputMenuItem
                    tw.WriteAttributeString("Type", "0") 'Normal Button
                ElseIf TypeOf mi Is ProgressMenuItem Then
                    'ProgressMenuItem
                    tw.WriteAttributeString("Type", "0") 'Normal Button
                ElseIf TypeOf mi Is DropDownButtonMenuItem Then
                    'DropDownButtonMenuItem  ' Look at top before menubuttonmenuitem
                    tw.WriteAttributeString("Type", "2") 'DropDown
                    ' Drop-down entries are nested in a ToolStrip element. Nothing entries become
                    ' separator ToolItems; the others export themselves through ExportLayout with
                    ' the default DrawCaption.
                    tw.WriteStartElement("ToolStrip")
                    For i As Integer = 0 To CType(mi, DropDownButtonMenuItem).DropDownItems.GetUpperBound(0)
                        Dim mi1 As MenuItem = CType(mi, DropDownButtonMenuItem).DropDownItems(i)
                        If mi1 Is Nothing Then
                            tw.WriteStartElement("ToolItem")
                            tw.WriteAttributeString("Type", "1") 'Separator
                            tw.WriteEndElement()
                        Else
                            mi1.ExportLayout(tw, Context)
                        End If
                    Next
                    tw.WriteEndElement()
                ElseIf TypeOf mi Is MenuButtonMenuItem Then
                    'MenuButtonMenuItem
                    tw.WriteAttributeString("Type", "2")
                ElseIf TypeOf mi Is DatePickerMenuItem Then
                    'DatePickerMenuItem
                    tw.WriteAttributeString("Type", "2")
                ElseIf TypeOf mi Is ColorPickerMenuItem Then
                    'ColorPickerMenuItem
                    tw.WriteAttributeString("Type", "2")
                ElseIf TypeOf mi Is ListMenuItem Then
                    'ListMenuItem
                    tw.WriteAttributeString("Type", "3")
                    ' List entries are nested in ListItems, and each one exports itself with the
                    ' same context.
                    tw.WriteStartElement("ListItems")
                    With CType(mi, ListMenuItem).List
                        For i As Integer = 0 To .Count - 1
                            .item(i).ExportLayout(tw, Context)
                        Next
                    End With
                    tw.WriteEndElement()
                End If
                ' Closes the ToolItem opened above, after any nested ToolStrip or ListItems.
                tw.WriteEndElement()
        End Select
    End Sub

    ''' <summary>
    ''' Public entry point. A Nothing context writes nothing; the element itself is written by the
    ''' overridable OnExportLayout.
    ''' </summary>
    Public Overridable Sub ExportLayout(tw As XmlTextWriter, Context As ExportContext, Optional DrawCaption As Boolean = True)

        If Context Is Nothing Then
            Exit Sub
        End If
        OnExportLayout(tw, Context, DrawCaption)
    End Sub
    Public Sub ClearCustomData()
        If Not m_custom Is Nothing Then m_custom.Clear()
    End Sub
    ''' <summary>
    ''' Raises PropertyChanged on every set, even when the value is unchanged. The key is passed on
    ''' to OnAdditionalButtonClicked handlers.
    ''' </summary>
    Public Overloads Property AdditionalButtonKey As String
        Get
            Return m_additionalButtonKey
        End Get
        Set(value As String)
            m_additionalButtonKey = value
            RaisePropertyChangedEvent("AdditionalButtonKey")
        End Set
    End Property
    ''' <summary>
    ''' False while no custom data has ever been stored.
    ''' </summary>
    Public Function CustomDataContainsKey(key As Object) As Boolean
        If m_custom Is Nothing Then
            Return False
        End If
        Return m_custom.ContainsKey(key)
    End Function
    ''' <summary>
    ''' Setting Nothing removes the key, and the table is created only on the first non-Nothing
    ''' value. Reading a String key that holds no data returns the child item of that key (callers
    ''' read children through this default property: toolbar.MenuItem(key)), Nothing if there is
    ''' none. A Nothing key is rejected by Hashtable.
    ''' </summary>
    Default Public Overloads Property CustomData(ByVal key As Object) As Object
        Get
            ' Example: item("Open") with no custom entry "Open" returns the child found by
            ' Item("Open"), not Nothing. A stored custom entry with the same name hides that
            ' child.
            If TypeOf key Is String AndAlso m_Menus IsNot Nothing AndAlso Not CustomDataContainsKey(key) Then Return Item(CStr(key))
            If m_custom Is Nothing Then
                Return Nothing
            Else
                Return m_custom.Item(key)
            End If
        End Get
        Set(ByVal Value As Object)
            If Value Is Nothing Then
                If Not m_custom Is Nothing Then
                    m_custom.Remove(key)
                End If
            Else
                If m_custom Is Nothing Then
                    m_custom = New Hashtable
                End If
                m_custom.Item(key) = Value
            End If
        End Set
    End Property

    ''' <summary>
    ''' Looks up this item or a descendant by key. The key is first tried as a full node key, then,
    ''' if key inheritance is on, as this item's full key plus "." plus the key. Example: on "File"
    ''' with inheritance, Item("Open") finds node "File.Open". A match outside this subtree counts
    ''' as not found.
    ''' </summary>
    Public Overridable ReadOnly Property Item(Key As String) As MenuItem
        <System.Diagnostics.DebuggerStepThrough()> _
        Get
            ' x.IsAncestor(Me) is true when Me is x or one of x's ancestors, which limits the
            ' result to this subtree.
            If m_Menus.m_Nodes.KeyExists(Key) AndAlso CType(m_Menus.m_Nodes.GetNodeK(Key).Data, MenuItem).IsAncestor(Me) Then Return CType(m_Menus.m_Nodes.GetNodeK(Key).Data, MenuItem)
            'Returns only subtree items
            If TreeInheritKey AndAlso m_Menus.m_Nodes.KeyExists(m_Key & "." & Key) AndAlso CType(m_Menus.m_Nodes.GetNodeK(m_Key & "." & Key).Data, MenuItem).IsAncestor(Me) Then Return CType(m_Menus.m_Nodes.GetNodeK(m_Key & "." & Key).Data, MenuItem)
            Return Nothing
        End Get
    End Property
    Public ReadOnly Property Parent As MenuItem
        <System.Diagnostics.DebuggerStepThrough()> _
        Get
            ' A parent index of 0 means the node has no parent, so Nothing is returned.
            Dim a As Integer = m_Menus.m_Nodes.GetNodeK(m_Key).ParentNode

            If a <> 0 Then
                Return CType(m_Menus.m_Nodes.GetNodeN(a).Data, MenuItem)
            Else
                Return Nothing
            End If
        End Get
    End Property


    ''' <summary>
    ''' Walks strict ancestors, starting at Parent, and compares each short Key with name ignoring
    ''' case. This item's own key is not tested.
    ''' </summary>
    Public ReadOnly Property HasParent(ByVal name As String) As Boolean
        <System.Diagnostics.DebuggerStepThrough()> _
        Get
            Dim m As MenuItem = Me.Parent()
            Do Until m Is Nothing
                If String.Equals(m.Key, name, StringComparison.InvariantCultureIgnoreCase) Then
                    Return True
                End If
                m = m.Parent()
            Loop
            Return False
        End Get
    End Property

    Friend ReadOnly Property Menus As Menus
        <System.Diagnostics.DebuggerStepThrough()> _
        Get
            Return m_Menus
        End Get
    End Property

    ''' <summary>
    ''' Bars are stored in m_Menus.m_Layouts under this item's full key.
    ''' </summary>
    Public Property AssignedBar As MenuBar
        <System.Diagnostics.DebuggerStepThrough()> _
        Get
            If m_Menus.m_Layouts.ContainsKey(m_Key) Then
                Return CType(m_Menus.m_Layouts(m_Key), MenuBar)
            Else
                Return Nothing
            End If
        End Get
        Set(ByVal Value As MenuBar)
            ' Assigning the bar that is already stored does nothing and raises no event. Otherwise
            ' the old entry is replaced, the bar takes this item's full key, and PropertyChanged
            ' reports "AssignedLayout".
            If m_Menus.m_Layouts.ContainsKey(m_Key) Then
                If m_Menus.m_Layouts(m_Key) Is Value Then Exit Property
                m_Menus.m_Layouts.Remove(m_Key)
            End If
            Value.m_Key = m_Key
            m_Menus.m_Layouts.Add(m_Key, Value)
            RaiseEvent PropertyChanged(Me, "AssignedLayout")
        End Set
    End Property

    ''' <summary>
    ''' Depth-first, pre-order search of this subtree that compares short keys ignoring case. It
    ''' returns this item on a match, else the first match in child order, descending into each
    ''' child before moving on to the next sibling; Nothing if absent.
    ''' </summary>
    Public Function FindMenuItem(Key As String) As MenuItem

        If String.Compare(Me.Key, Key, True) = 0 Then Return Me
        Dim a As Integer = m_Menus.m_Nodes.GetNodeK(FullKey).FirstChild
        While a > 0
            Dim mi As MenuItem
            mi = CType(CType(m_Menus.m_Nodes.GetNodeN(a), Node).Data, MenuItem)
            If String.Compare(mi.Key, Key, True) = 0 Then Return mi
            ' Recursing tests mi's own key a second time, then searches its subtree.
            mi = mi.FindMenuItem(Key)
            If Not mi Is Nothing Then Return mi
            a = CType(m_Menus.m_Nodes.GetNodeN(a), Node).NextNode
        End While

        Return Nothing

    End Function
    ''' <summary>
    ''' Searches each non-Nothing root in turn and returns the first hit. An empty array has upper
    ''' bound -1, so the loop is skipped and Nothing is returned.
    ''' </summary>
    Public Shared Function FindMenuItem(items As MenuItem(), key As String) As MenuItem
        For i As Integer = 0 To items.GetUpperBound(0)
            If Not items(i) Is Nothing Then
                Dim result As MenuItem = items(i).FindMenuItem(key)
                If Not result Is Nothing Then
                    Return result
                End If
            End If
        Next
        Return Nothing
    End Function
    ''' <summary>
    ''' Builds the key the way inherited children are named (full key + "." + Key), or uses it
    ''' unchanged, and counts it only if the item found lies in this subtree.
    ''' </summary>
    Public ReadOnly Property KeyExists(Key As String) As Boolean
        Get
            Dim a As String
            If TreeInheritKey Then
                a = m_Key & "." & Key
            Else
                a = Key
            End If
            If m_Menus.KeyExists(a) Then
                If m_Menus(a).IsAncestor(Me) Then Return True
            End If
            Return False
        End Get
    End Property

    ''' <summary>
    ''' With inheritance active, the stored full key begins with the parent's full key and a dot, so
    ''' that many characters are cut off. Example: parent "Edit" and m_Key "Edit.Copy" give "Copy".
    ''' If m_Key is too short for that cut, the error is traced and Nothing is returned.
    ''' </summary>
    Public ReadOnly Property Key As String
        <System.Diagnostics.DebuggerStepThrough()> _
        Get
            If TreeInheritKey AndAlso Not IsNothing(Parent) Then
                Try
                    Return m_Key.Substring(Parent.FullKey.Length + 1)
                Catch ex As Exception
                    trace.Error1(ex, "Invalid menu item key")
                    Return Nothing
                End Try
            End If
            Return m_Key
        End Get
    End Property

    ''' <summary>
    ''' Node key as stored, including any inherited prefix. Node and layout lookups use this key.
    ''' </summary>
    Public ReadOnly Property FullKey As String
        <System.Diagnostics.DebuggerStepThrough()> _
        Get
            Return m_Key
        End Get
    End Property


    ''' <summary>
    ''' Setting this raises no PropertyChanged.
    ''' </summary>
    Public Property InheritKey As Boolean
        <System.Diagnostics.DebuggerStepThrough()> _
        Get
            Return m_InheritKey
        End Get
        <System.Diagnostics.DebuggerStepThrough()> _
        Set(ByVal Value As Boolean)
            If m_InheritKey = Value Then Exit Property
            m_InheritKey = Value
        End Set
    End Property

    ''' <summary>
    ''' When set, clicks, additional-button clicks and auto-complete requests of any descendant are
    ''' re-raised on this item with the descendant as sender.
    ''' </summary>
    Friend Property InheritEvents As Boolean
        <System.Diagnostics.DebuggerStepThrough()> _
        Get
            Return m_InheritEvents
        End Get
        <System.Diagnostics.DebuggerStepThrough()> _
        Set(ByVal Value As Boolean)
            If m_InheritEvents = Value Then Exit Property
            m_InheritEvents = Value
        End Set
    End Property

    ''' <summary>
    ''' True when this item or any ancestor has InheritKey set; the walk climbs until index 0.
    ''' Because this item is included, its own flag also changes how its own Key is computed.
    ''' </summary>
    Friend ReadOnly Property TreeInheritKey As Boolean
        Get
            Dim a As Integer = m_Menus.m_Nodes.GetIndex(m_Key)
            While a > 0
                If CType(m_Menus.m_Nodes.GetNodeN(a).Data, MenuItem).InheritKey Then Return True
                a = m_Menus.m_Nodes.GetNodeN(a).ParentNode
            End While
            Return False
        End Get
    End Property

    Public Property CurrentToolTipText As String
        <System.Diagnostics.DebuggerStepThrough()> _
        Get
            Return m_CurrentToolTipText
        End Get
        Set(ByVal Value As String)
            If m_CurrentToolTipText = Value Then Exit Property
            m_CurrentToolTipText = Value
            RaiseEvent PropertyChanged(Me, "CurrentToolTipText")
        End Set
    End Property

    ''' <summary>
    ''' Both picture properties raise PictureIDChanged and then PropertyChanged named
    ''' "PictureChanged", so a listener cannot tell from the name which of the two changed.
    ''' </summary>
    Public Property PictureID As String
        <System.Diagnostics.DebuggerStepThrough()> _
        Get
            Return m_PictureID
        End Get
        Set(ByVal Value As String)
            If m_PictureID = Value Then Exit Property
            m_PictureID = Value
            RaiseEvent PictureIDChanged(Me)
            RaiseEvent PropertyChanged(Me, "PictureChanged")
        End Set
    End Property
    Public Property PictureKeyOverlay As String
        <System.Diagnostics.DebuggerStepThrough()> _
        Get
            Return m_PictureKeyOverlay
        End Get
        Set(ByVal Value As String)
            If m_PictureKeyOverlay = Value Then Exit Property
            m_PictureKeyOverlay = Value
            RaiseEvent PictureIDChanged(Me)
            RaiseEvent PropertyChanged(Me, "PictureChanged")
        End Set
    End Property
    Public Overridable Property CurrentCaption As String
        <System.Diagnostics.DebuggerStepThrough()> _
        Get
            Return m_CurrentCaption
        End Get
        Set(ByVal Value As String)
            ' PropertyChanged fires only on a real change.
            If m_CurrentCaption = Value Then Exit Property
            m_CurrentCaption = Value
            RaiseEvent PropertyChanged(Me, "CurrentCaption")
        End Set
    End Property

    ''' <summary>
    ''' Read-only here; only SetCaptionKey changes it.
    ''' </summary>
    Public ReadOnly Property CaptionKey As String
        Get
            Return m_CaptionKey
        End Get
    End Property
    ''' <summary>
    ''' -1 marks a separator (see IsSeparator). Unlike Enabled or Checked, this setter raises
    ''' PropertyChanged even when the value is unchanged.
    ''' </summary>
    Public Property Size As Integer
        <System.Diagnostics.DebuggerStepThrough()> _
        Get
            Return m_Size
        End Get
        <System.Diagnostics.DebuggerStepThrough()> _
        Set(ByVal Value As Integer)
            m_Size = Value
            RaiseEvent PropertyChanged(Me, "Size")
        End Set
    End Property
    Private m_autosize As Boolean = False
    ''' <summary>
    ''' Only a change to True refreshes the assigned bar. Setting False stores the flag and raises
    ''' nothing.
    ''' </summary>
    Public Property AutoSize As Boolean
        Get
            Return m_autosize
        End Get
        Set(value As Boolean)
            m_autosize = value
            If value AndAlso AssignedBar IsNot Nothing Then
                AssignedBar.Update()
            End If
        End Set
    End Property

    ''' <summary>
    ''' Defaults to the right and middle buttons. It is exposed without change events.
    ''' </summary>
    Public Property DisableButtonMask As MouseButtons
        <DebuggerStepThrough()>
        Get
            Return Me.m_disableMouseButtons
        End Get
        Set(ByVal value As MouseButtons)
            Me.m_disableMouseButtons = value
        End Set
    End Property

    ''' <summary>
    ''' Raises "DropDownChanged" on every set, changed or not.
    ''' </summary>
    Public Property AllowDropDown As Boolean
        Get
            Return m_AllowDropDown
        End Get
        Set(ByVal Value As Boolean)
            m_AllowDropDown = Value
            RaiseEvent PropertyChanged(Me, "DropDownChanged")
        End Set
    End Property
    ''' <summary>
    ''' Neither this property nor SubStyle raises PropertyChanged, so a change is seen only when the
    ''' value is read again.
    ''' </summary>
    Public Property ShowAdditionalButton As Boolean
        Get
            Return m_ShowAdditionalButton
        End Get
        Set(value As Boolean)
            m_ShowAdditionalButton = value
        End Set
    End Property
    Public Property SubStyle As String
        Get
            Return m_SubStyle
        End Get
        Set(value As String)
            m_SubStyle = value
        End Set
    End Property
    Public Overridable Property Enabled As Boolean
        <System.Diagnostics.DebuggerStepThrough()> _
        Get
            Return m_Enabled
        End Get
        <System.Diagnostics.DebuggerStepThrough()> _
        Set(ByVal Value As Boolean)
            If m_Enabled = Value Then Exit Property
            m_Enabled = Value
            RaiseEvent PropertyChanged(Me, "Enabled")
        End Set
    End Property

    Public Overridable Property Checked As Boolean
        <System.Diagnostics.DebuggerStepThrough()> _
        Get
            Return m_Checked
        End Get
        <System.Diagnostics.DebuggerStepThrough()> _
        Set(ByVal Value As Boolean)
            If m_Checked = Value Then Exit Property
            m_Checked = Value
            RaiseEvent PropertyChanged(Me, "Checked")
        End Set
    End Property

    ''' <summary>
    ''' Transparent by default; the setter raises "OverlayColor" only on a change.
    ''' </summary>
    Private m_overlayColor As Color = Color.Transparent
    Public Property OverlayColor As Color

        Get
            Return m_overlayColor
        End Get
        Set(ByVal value As Color)
            If value <> m_overlayColor Then
                m_overlayColor = value
                RaiseEvent PropertyChanged(Me, "OverlayColor")
            End If
        End Set
    End Property

    ''' <summary>
    ''' The Add helpers all funnel through here, registering the new item in m_Menus under this
    ''' item's full key as its parent.
    ''' </summary>
    Protected Overridable Sub Add(ByVal Item As MenuItem)
        m_Menus.Add(m_Key, Item)
    End Sub

    Public Sub AddItem(Item As MenuItem)
        Add(Item)
    End Sub

    Public Function Add(Key As String, CaptionKey As String) As MenuItem
        Return Add(Key, CaptionKey, "", "")
    End Function
    Public Function AddDatePicker(Key As String, CaptionKey As String, Size As Integer) As MenuItem
        'Skip this test so we can access menu items from 2 different hierarchical
        'branches but under same name
        Dim a As MenuItem
        ' The caption is set before Add, so the text is already translated when the item enters
        ' the tree.
        a = New DatePickerMenuItem(m_Menus, Key, Size)
        a.SetCaptionKey(CaptionKey)
        Add(a)
        Return a
    End Function
    Public Function AddColorPicker(Key As String, CaptionKey As String, Size As Integer) As MenuItem
        'Skip this test so we can access menu items from 2 different hierarchical
        'branches but under same name
        Dim a As MenuItem
        a = New ColorPickerMenuItem(m_Menus, Key, Size)
        a.SetCaptionKey(CaptionKey)
        Add(a)
        Return a
    End Function

    Public Function AddInfoMenuItem(Key As String, CaptionKey As String, Optional PictureID As String = "", Optional ToolTipTextKey As String = "") As InfoMenuItem
        'Skip this test so we can access menu items from 2 different hierarchical
        'branches but under same name
        Dim a As New InfoMenuItem(m_Menus, Key, 100)
        a.AutoSize = True
        a.SetCaptionKey(CaptionKey)
        ' Writing the field directly avoids PictureIDChanged and PropertyChanged, which the
        ' PictureID setter would raise on an item not yet in the tree.
        a.m_PictureID = PictureID
        a.SetToolTipTextKey(ToolTipTextKey)
        Add(a)
        Return a
    End Function
    ''' <summary>
    ''' Basic child item: a new MenuItem with size 0, translated caption and tooltip, and a picture
    ''' stored without events.
    ''' </summary>
    Public Function Add(Key As String, CaptionKey As String, PictureID As String, Optional ToolTipTextKey As String = "") As MenuItem
        'Skip this test so we can access menu items from 2 different hierarchical
        'branches but under same name
        Dim a As MenuItem
        a = New MenuItem(m_Menus, Key)
        a.SetCaptionKey(CaptionKey)
        a.m_PictureID = PictureID
        a.SetToolTipTextKey(ToolTipTextKey)
        Add(a)
        Return a
    End Function
    Public Function Add(Key As String, CaptionKey As String, PictureID As String, InheritKeys As Boolean, Optional ToolTipTextKey As String = "") As MenuItem
        Dim a As MenuItem
        a = Add(Key, CaptionKey, PictureID, ToolTipTextKey)
        ' InheritKey is set only after the item has been added, so the flag is not in effect while
        ' Menus.Add runs for this item.
        a.InheritKey = InheritKeys
        Return a
    End Function
    Public Function Add(Key As String, Li As ListItems, Size As Integer, CaptionKey As String, Optional ToolTipTextKey As String = "") As MenuItem
        Dim a As MenuItem
        a = New ListMenuItem(m_Menus, Key, Li, Size)
        a.SetToolTipTextKey(ToolTipTextKey)
        a.SetCaptionKey(CaptionKey)
        ' Repeats the size already given to the constructor; it still raises a "Size"
        ' PropertyChanged.
        a.SetSize(Size)
        Add(a)
        Return a
    End Function
    ''' <summary>
    ''' Same as the list overload, but drawn in ImageList style and without a caption.
    ''' </summary>
    Public Function AddImageList(Key As String, Li As ListItems, Size As Integer, Optional ToolTipTextKey As String = "") As MenuItem
        Dim a As MenuItem
        a = New ListMenuItem(m_Menus, Key, Li, Size)
        CType(a, ListMenuItem).m_Style = List.DrawingStyle.ImageList
        a.SetToolTipTextKey(ToolTipTextKey)
        a.SetSize(Size)
        Add(a)
        Return a
    End Function

    Public Function Add(Key As String, style As CheckBoxMenuItem.CheckBoxStyle, checked As Boolean, Optional CaptionKey As String = "", Optional PictureID As String = "", Optional ToolTipTextKey As String = "") As CheckBoxMenuItem
        ' Caption and tooltip are applied only when non-empty; otherwise they stay as the
        ' constructor set them.
        Dim checkItem As CheckBoxMenuItem = New CheckBoxMenuItem(m_Menus, Key, checked, style)
        If ToolTipTextKey <> "" Then
            checkItem.SetToolTipTextKey(ToolTipTextKey)
        End If

        If CaptionKey <> "" Then
            checkItem.SetCaptionKey(CaptionKey)
        End If
        'check picture only if style is button.
        If (style = CheckBoxMenuItem.CheckBoxStyle.Button) AndAlso (PictureID <> "") Then
            checkItem.PictureID = PictureID
        End If
        Add(checkItem)
        Return checkItem
    End Function
    Public Function AddInput(Key As String, size As Integer, Optional CaptionKey As String = "", Optional PictureID As String = "", Optional ToolTipTextKey As String = "") As InputMenuItem
        ' An empty string skips each optional setting. PictureID goes through the property here,
        ' so its change events fire before Add.
        Dim input As InputMenuItem = New InputMenuItem(m_Menus, Key, size)
        If ToolTipTextKey <> "" Then
            input.SetToolTipTextKey(ToolTipTextKey)
        End If
        If CaptionKey <> "" Then
            input.SetCaptionKey(CaptionKey)
        End If
        If PictureID <> "" Then
            input.PictureID = PictureID
        End If
        Add(input)
        Return input
    End Function
    Public Function AddDropDownButton(Key As String, DropDownItems() As MenuItem, Optional ToolTipTextKey As String = "",
                                      Optional Selected As MenuItem = Nothing, Optional EmptyIconKey As String = "") As DropDownButtonMenuItem
        ' Drop-down buttons get a fixed width of 30. Selected becomes both the selected item and
        ' the item shown on the button, and EmptyIconKey is passed through unchanged.
        Dim sz As Integer = 30
        Dim DropDownButton As New DropDownButtonMenuItem(m_Menus, Key, sz, DropDownItems)
        DropDownButton.SelectedItem = Selected
        DropDownButton.ButtonItem = Selected
        DropDownButton.EmptyIconKey = EmptyIconKey
        DropDownButton.SetToolTipTextKey(ToolTipTextKey)
        Add(DropDownButton)
        Return DropDownButton
    End Function
    Public Function AddMenuButton(Key As String, CaptionKey As String,
                                  Optional PictureID As String = "") As MenuButtonMenuItem
        'Skip this test so we can access menu items from 2 different hierarchical
        'branches but under same name
        Dim a As MenuButtonMenuItem
        a = New MenuButtonMenuItem(m_Menus, Key)
        a.SetCaptionKey(CaptionKey)
        a.m_PictureID = PictureID
        Add(a)
        Return a
    End Function
    Public Sub AddSeparator()
        AddSeparatorItem()
    End Sub
    ''' <summary>
    ''' Adds a separator only when this item already has children and the last one is not itself a
    ''' separator (Size -1), so this method never adds one as the first child or right after
    ''' another. The separator gets a new GUID key, and the function returns it, or Nothing when
    ''' none was added.
    ''' </summary>
    Public Function AddSeparatorItem() As MenuItem
        ' Any failure in this method ends it silently, and Nothing is returned.
        On Error Resume Next
        Dim a As MenuItem
        Dim n As Node = m_Menus.m_Nodes.GetNodeK(m_Key)

        If n.ChildCount > 0 Then
            If CType(m_Menus.m_Nodes.GetNodeN(n.LastChild).Data, MenuItem).Size <> -1 Then
                a = New MenuItem(m_Menus, System.Guid.NewGuid.ToString)
                a.SetCaptionKey("")
                a.m_PictureID = ""
                a.SetToolTipTextKey("")
                a.CurrentCaption = ""
                a.Size = -1
                Add(a)
                AddSeparatorItem = a
            End If
        End If
    End Function

    Friend Sub AddAfter(a As MenuItem, pk As String, afterItem As MenuItem)

        m_Menus.AddAfter(a, pk, afterItem)
    End Sub

    ''' <summary>
    ''' A persistent item throws before anything changes. OnRemove is raised while the item is still
    ''' in the tree, so handlers can still read its parent and children.
    ''' </summary>
    Public Sub Remove()
        If m_Persistent Then

            Throw New Exception("item can't be removed")

        End If


        RaiseEvent OnRemove(Me)

        m_Menus.Remove(Me)

    End Sub
    ''' <summary>
    ''' For root and each descendant that has children, records an ArrayList of alternating short
    ''' key and item, stored in the Hashtable under the parent item. Short keys are read now because
    ''' Key needs the parent node, which is gone once the subtree is detached.
    ''' </summary>
    Private Sub CollectChildNodes(root As MenuItem, parents As Hashtable)
        Dim r() As MenuItem = root.GetChildren
        If r.Length > 0 Then
            Dim l As New ArrayList
            parents.Item(root) = l
            For i As Integer = 0 To r.GetUpperBound(0)
                l.Add(r(i).Key)
                l.Add(r(i))
                CollectChildNodes(r(i), parents)
            Next
        End If
    End Sub
    ''' <summary>
    ''' Replays the pairs from CollectChildNodes. Each item's m_Key is reset to its short key before
    ''' root.Add, so its new full key comes from its new position; then its own children are
    ''' restored the same way.
    ''' </summary>
    Private Sub RestoreCollectedMenuItems(root As MenuItem, parents As Hashtable)
        Dim l As ArrayList = parents(root)
        If Not l Is Nothing Then
            For i As Integer = 0 To l.Count - 1 Step 2
                Dim key As String = l(i)
                Dim mi As MenuItem = CType(l(i + 1), MenuItem)
                mi.m_Key = key
                root.Add(mi)
                RestoreCollectedMenuItems(mi, parents)
            Next
        End If
    End Sub
    'Removes this node and place its children at the same level the node is
    Public Sub RemoveIntermediateNode()
        ' Example: node M under P with children A, B and C. The children and their subtrees are
        ' recorded and M's subtree is detached. C, then B, then A are each added after M, giving P
        ' the children M, A, B, C. M is then removed, leaving A, B, C in its place.
        Dim children As New ArrayList
        Dim parents As New ArrayList
        Dim collectedSubstree As New Hashtable
        Dim parentfk As String = ""
        'Find and collect this node subtrees
        If Not Parent Is Nothing Then parentfk = Parent.FullKey
        ' With no children the upper bound is -1, so both loops are skipped and only Remove runs.
        Dim deadChildren() As MenuItem = GetChildren()
        Dim keyArr(deadChildren.GetUpperBound(0)) As String
        For i As Integer = deadChildren.GetUpperBound(0) To 0 Step -1
            keyArr(i) = deadChildren(i).Key
            'Collect child node subtree
            CollectChildNodes(deadChildren(i), collectedSubstree)
        Next
        'Detach (remove) the subtree below this node withou updating indexes
        m_Menus.m_Nodes.RemoveChildren(FullKey)
        'Add all items which were children below this node to parent tree level
        For i As Integer = deadChildren.GetUpperBound(0) To 0 Step -1
            ' Children are handled last to first, so inserting each one directly after this node
            ' keeps their original order.
            Dim mi As MenuItem = deadChildren(i)
            ' m_Key reverts to the short key captured before the detach, so the key handed to
            ' AddAfter is the short one.
            mi.m_Key = keyArr(i)
            If Not Parent Is Nothing Then
                Parent.AddAfter(mi, parentfk, Me)
            Else
                m_Menus.AddAfter(mi, parentfk, Me)
            End If
            RestoreCollectedMenuItems(deadChildren(i), collectedSubstree)
        Next
        'Finally remove this node
        Remove()
    End Sub

    Public Sub Clear()
        m_Menus.Clear(Me)
    End Sub

    ''' <summary>
    ''' Afterwards m_Menus is Nothing: IsMenuDisposed turns True and the event walks stop, while
    ''' members that dereference m_Menus directly can no longer be used.
    ''' </summary>
    Protected Overridable Sub OnDispose()
        m_Menus = Nothing
        If Not m_custom Is Nothing Then
            m_custom.Clear()
            m_custom = Nothing
        End If

    End Sub

    ''' <summary>
    ''' Refuses any key already present anywhere in the tree, not only among siblings. The node is
    ''' renamed before m_Key, so the two stay equal.
    ''' </summary>
    Friend Sub Rename(NewKey As String)
        If m_Menus.m_Nodes.KeyExists(NewKey) Then

            Throw New Exception("Key already exists ! " & NewKey)

        End If
        m_Menus.m_Nodes.Rename(m_Key, NewKey)
        m_Key = NewKey
    End Sub


    Public Sub ShowPopUp()
        ShowPopUp(Me)
    End Sub

    Public Sub ShowPopUp(Item As MenuItem)
        ShowPopUp(Item, System.Windows.Forms.Cursor.Position)
    End Sub
    ''' <summary>
    ''' Opens the popup at the first toolbar cell that holds this item's key. The lookup uses this
    ''' item's m_Key even when a different Item is shown. If no cell matches, the toolbar returns
    ''' the empty point (0,0), or anything throws, the popup opens at the mouse cursor instead.
    ''' </summary>
    Public Sub ShowPopUp(Item As MenuItem, ToolBar As OblaTec.BW2Browser.Controls.ToolBar)
        Try
            Dim p As Point = Nothing
            For i As Integer = 0 To ToolBar.CellCount - 1
                If ToolBar.Cell(i).GetItemByKey(m_Key) IsNot Nothing Then
                    p = ToolBar.GetContextMenuStartingPoint(i, m_Key)

                    Exit For
                End If
            Next
            If p.IsEmpty Then ShowPopUp(Item) Else ShowPopUp(Item, p)
        Catch
            ShowPopUp(Item)
        End Try

    End Sub

    ''' <summary>
    ''' Hides the shared application menu first, so only one popup is open at a time. The bar comes
    ''' from the layout registered for the item's full key, else from a MenuBody for a ListMenuItem,
    ''' else from the item's children. Separators are cleaned up, and an empty bar opens nothing.
    ''' </summary>
    Public Sub ShowPopUp(Item As MenuItem, Position As Point)
        Application.m_Menu.Hide()
        If Item.Menus.m_Layouts.ContainsKey(Item.FullKey) Then
            Dim b As MenuBar = CType(Item.Menus.m_Layouts(Item.FullKey), MenuBar)
            b.CleanUpSeparators()
            If b.Count > 0 Then
                Application.m_Menu.Show(b, Position)
            End If
        Else
            If TypeOf Item Is ListMenuItem Then
                Dim l As New MenuBody(Item, Application.m_Menu, Nothing)
                Dim b As MenuBar = l.GetChildBar
                b.CleanUpSeparators()

                If b.Count > 0 Then
                    Application.m_Menu.Show(b, Position)
                End If
            Else
                Dim b As New MenuBar(Item.GetChildren)
                b.CleanUpSeparators()
                If b.Count > 0 Then
                    Application.m_Menu.Show(b, Position)
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Same as above for any array of items, which need not share a parent.
    ''' </summary>
    Public Sub ShowPopUp(Items() As MenuItem, Position As Point)
        Application.m_Menu.Hide()
        Dim b As New MenuBar(Items)
        b.CleanUpSeparators()

        If b.Count > 0 Then
            Application.m_Menu.Show(b, Position)
        End If
    End Sub

    ''' <summary>
    ''' A click from code counts as the left button.
    ''' </summary>
    Public Sub Click()
        Click(MouseButtons.Left)
    End Sub

    Private Sub RaiseAdditionalButtonClickedEvent(item As MenuItem)
        RaiseEvent OnAdditionalButtonClicked(item, item.AdditionalButtonKey)
    End Sub
    ''' <summary>
    ''' Unlike Click, this ignores Enabled. The event is raised on this item and then on each
    ''' ancestor with InheritEvents, always with this item as sender and with its
    ''' AdditionalButtonKey.
    ''' </summary>
    Public Sub ClickAdditionalButton()
        RaiseAdditionalButtonClickedEvent(Me)
        If Not m_Menus Is Nothing AndAlso Not m_Menus.m_Nodes Is Nothing Then
            Dim a As Integer = m_Menus.m_Nodes.GetNodeK(m_Key).ParentNode
            While a > 0
                If CType(m_Menus.m_Nodes.GetNodeN(a).Data, MenuItem).InheritEvents Then
                    CType(m_Menus.m_Nodes.GetNodeN(a).Data, MenuItem).RaiseAdditionalButtonClickedEvent(Me)
                End If
                ' A handler may have disposed the menus, so m_Menus is checked again before each
                ' step up.
                If m_Menus Is Nothing OrElse m_Menus.m_Nodes Is Nothing Then
                    Exit While
                Else
                    a = m_Menus.m_Nodes.GetNodeN(a).ParentNode
                End If

            End While
        End If
    End Sub

    Private Sub RaiseAutoCompleteEvent(item As MenuItem, ev As ControlEventArg)
        RaiseEvent OnMenuItemAutoComplete(item, ev)
    End Sub

    ''' <summary>
    ''' Bubbles the same way as ClickAdditionalButton, handing the same ev to every handler on the
    ''' path; Enabled is not checked.
    ''' </summary>
    Public Sub AutoComplete(ev As ControlEventArg)


        RaiseAutoCompleteEvent(Me, ev)
        If Not m_Menus Is Nothing AndAlso Not m_Menus.m_Nodes Is Nothing Then
            Dim a As Integer = m_Menus.m_Nodes.GetNodeK(m_Key).ParentNode
            While a > 0
                If CType(m_Menus.m_Nodes.GetNodeN(a).Data, MenuItem).InheritEvents Then
                    CType(m_Menus.m_Nodes.GetNodeN(a).Data, MenuItem).RaiseAutoCompleteEvent(Me, ev)
                End If
                If m_Menus Is Nothing OrElse m_Menus.m_Nodes Is Nothing Then
                    Exit While
                Else
                    a = m_Menus.m_Nodes.GetNodeN(a).ParentNode
                End If

            End While
        End If


    End Sub
    ''' <summary>
    ''' A disabled item raises nothing, neither here nor on its ancestors. Example: with Edit
    ''' (InheritEvents) above Copy, clicking Copy raises OnClick on Copy and then on Edit with Copy
    ''' as sender. Ancestors without the flag are skipped, but the walk continues above them.
    ''' </summary>
    Friend Sub Click(Button As MouseButtons)
        If Not m_Enabled Then Exit Sub

        RaiseEvent OnClick(Me, Button)

        If Not m_Menus Is Nothing AndAlso Not m_Menus.m_Nodes Is Nothing Then
            Dim a As Integer = m_Menus.m_Nodes.GetNodeK(m_Key).ParentNode
            While a > 0
                If CType(m_Menus.m_Nodes.GetNodeN(a).Data, MenuItem).InheritEvents Then
                    CType(m_Menus.m_Nodes.GetNodeN(a).Data, MenuItem).ChildClick(Me, Button)
                End If
                If m_Menus Is Nothing OrElse m_Menus.m_Nodes Is Nothing Then
                    Exit While
                Else
                    a = m_Menus.m_Nodes.GetNodeN(a).ParentNode
                End If

            End While
        End If
    End Sub

    ''' <summary>
    ''' Only re-raises the event; it does not climb further, because Click already visits every
    ''' ancestor.
    ''' </summary>
    Friend Sub ChildClick(sender As MenuItem, Button As MouseButtons)

        RaiseEvent OnClick(sender, Button)

    End Sub

    ''' <summary>
    ''' Returns an empty array once the node tree is gone. Otherwise the array is sized by
    ''' ChildCount and filled by following FirstChild and NextNode until index 0.
    ''' </summary>
    Public Function GetChildren() As MenuItem()
        If m_Menus.m_Nodes Is Nothing Then Return {}
        Dim r() As MenuItem
        ReDim r(m_Menus.m_Nodes.GetNodeK(m_Key).ChildCount - 1)
        Dim a As Integer = m_Menus.m_Nodes.GetNodeK(m_Key).FirstChild
        Dim b As Integer
        While a > 0
            r(b) = CType(m_Menus.m_Nodes.GetNodeN(a).Data, MenuItem)
            b += 1
            a = m_Menus.m_Nodes.GetNodeN(a).NextNode
        End While
        Return r
    End Function

    <Diagnostics.DebuggerStepThrough()>
    Friend Function HasChildren() As Boolean
        If m_Menus.m_Nodes Is Nothing Then Return False
        Return m_Menus.m_Nodes.GetNodeK(m_Key).FirstChild > 0
    End Function

    ''' <summary>
    ''' True when Item is this item or one of its ancestors, comparing node keys with Item.FullKey
    ''' exactly, including case.
    ''' </summary>
    <Diagnostics.DebuggerStepThrough()>
    Public Function IsAncestor(Item As MenuItem) As Boolean

        Dim a As Integer = m_Menus.m_Nodes.GetIndex(m_Key)
        While a > 0
            If m_Menus.m_Nodes.GetNodeN(a).Key = Item.FullKey Then Return True
            a = m_Menus.m_Nodes.GetNodeN(a).ParentNode
        End While
        Return False

    End Function

    ''' <summary>
    ''' Stores the translation, not the key. An unchanged translation raises no event.
    ''' </summary>
    Public Sub SetToolTipTextKey(ToolTipTextKey As String)
        CurrentToolTipText = m_Menus.textService.GetTranslationByKey(ToolTipTextKey)

    End Sub

    ''' <summary>
    ''' Keeps the key for export and translates it into CurrentCaption. The key is stored even when
    ''' the caption text stays the same.
    ''' </summary>
    Public Sub SetCaptionKey(CaptionKey As String)
        Me.m_CaptionKey = CaptionKey
        Me.CurrentCaption = m_Menus.textService.GetTranslationByKey(Me.m_CaptionKey)

    End Sub

    Public Sub SetSize(tSize As Integer)

        Size = tSize

    End Sub

    Protected Sub RaisePropertyChangedEvent(prop As String)
        RaiseEvent PropertyChanged(Me, prop)

    End Sub

    ''' <summary>
    ''' Lets outside code raise PropertyChanged under any name, whereas RaisePropertyChangedEvent is
    ''' only reachable from this class and derived classes.
    ''' </summary>
    Public Sub RaiseCustomEvent(prop As String)
        RaiseEvent PropertyChanged(Me, prop)
    End Sub
    ''' <summary>
    ''' True after OnDispose, or once the node tree is gone. Members that dereference m_Menus cannot
    ''' be used then.
    ''' </summary>
    Public ReadOnly Property IsMenuDisposed As Boolean
        Get
            Return m_Menus Is Nothing OrElse m_Menus.m_Nodes Is Nothing
        End Get
    End Property
End Class
End Namespace
