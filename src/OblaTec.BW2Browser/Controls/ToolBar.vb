' Abstract base for toolbar controls bound to a MenuItem of the hosting business item's menus.
' OnInit takes the menus from a FormHost parent's business item, or else from the container's. It
' then reuses the item named by GetItemName or creates one that it owns and removes on dispose.
' AddMenuItem and the default Item property work on that bound item, so they need OnInit to have
' found menus first. Most layout members are no-op or NotImplementedException defaults for derived
' toolbars to override, and nested SuspendUpdate/ResumeUpdate calls put off Rearrange until the
' last resume.
Imports OblaTec.BW2Browser.Tools
Imports OblaTec.BW2Browser.Forms
Imports OblaTec.BW2Browser.Skin
Imports Microsoft.Win32

Namespace Controls
Public MustInherit Class ToolBar
    Inherits Control

    Public IsForceStatusBarSize As Boolean
    Public ToolBarItemsLocation As ToolBarItemsLocation

    ''' <summary>
    ''' True only when OnInit created the menu item, so dispose never removes an item it merely
    ''' reused.
    ''' </summary>
    Private m_OwnsMenuItem As Boolean
    ''' <summary>
    ''' Parent of this toolbar's entries; stays Nothing when no menus are found or GetItemName
    ''' returns an empty name.
    ''' </summary>
    Protected m_MyMenuItem As MenuItem

#Region " Constructor "
    Public Sub New(ByVal Container As ControlContainer)
        MyBase.New(Container)
    End Sub
#End Region

#Region " Destructor "
    Protected Overrides Sub OnDispose()
        ' Errors during removal are ignored so MyBase.OnDispose always runs.
        On Error Resume Next
        If m_OwnsMenuItem Then m_MyMenuItem.Remove()
        MyBase.OnDispose()
    End Sub
#End Region

    Public Event Click(ByVal sender As MenuItem, ByVal Button As MouseButtons)

    Protected Overrides Sub OnInit()
        Dim ItemName As String = GetItemName()

        ' An empty name leaves the toolbar without a bound menu item.
        If Not String.IsNullOrEmpty(ItemName) Then

            ' try getting the menu associated with the form
            Dim Menus As Menus = Nothing
            ' A form host's own business item takes precedence over the container's.
            If TypeOf Me.Parent Is FormHost AndAlso TryCast(Me.Parent, FormHost).BusinessItem IsNot Nothing Then
                Menus = TryCast(Me.Parent, FormHost).BusinessItem.Menus
            ElseIf Container IsNot Nothing AndAlso Container.BusinessItem IsNot Nothing Then
                Menus = Container.BusinessItem.Menus
            End If

            If Menus IsNot Nothing Then
                If Menus.KeyExists(ItemName) Then
                    m_MyMenuItem = Menus.Item(ItemName)
                Else
                    ' A newly created item inherits key and events and is marked owned, so
                    ' OnDispose removes it.
                    m_MyMenuItem = Menus.Add(ItemName)
                    m_MyMenuItem.InheritKey = True
                    m_MyMenuItem.InheritEvents = True
                    m_OwnsMenuItem = True
                End If
            End If

        End If
    End Sub

    Public Overridable Sub OnAfterConfiguration()
    End Sub

    ''' <summary>
    ''' Derived toolbars return their own name to bind a different menu entry.
    ''' </summary>
    Protected Overridable Function GetItemName() As String
        Return "Item"
    End Function

    ''' <summary>
    ''' Needs a bound menu item; without one m_MyMenuItem is Nothing.
    ''' </summary>
    Default Public Overridable ReadOnly Property Item(ByVal Key As String) As MenuItem
        Get
            Return m_MyMenuItem.Item(Key)
        End Get
    End Property

    Public MustOverride ReadOnly Property Exists(ByVal Key As String) As Boolean

    ''' <summary>
    ''' If the key already exists, returns that child and ignores the caption, picture and tooltip
    ''' passed in. Otherwise builds a child on the same menus, flags it as added directly and
    ''' appends it.
    ''' </summary>
    Protected Function AddMenuItem(ByVal Key As String,
                                   ByVal CaptionKey As String,
                                   ByVal PictureID As String,
                                   ByVal ToolTipTextKey As String) As MenuItem
        Dim MI As MenuItem = Nothing

        If Not m_MyMenuItem.KeyExists(Key) Then
            MI = New MenuItem(m_MyMenuItem.Menus, Key, PictureID)
            MI.SetCaptionKey(CaptionKey)
            MI.SetToolTipTextKey(ToolTipTextKey)
            MI.m_AddedDirect = True
            m_MyMenuItem.AddItem(MI)
        Else
            MI = m_MyMenuItem.Item(Key)
        End If

        Return MI
    End Function

    Public MustOverride Sub Add(ByVal Key As String,
                                ByVal CaptionKey As String,
                                ByVal PictureID As String,
                                ByVal ToolTipTextKey As String,
                                Optional ByVal ShowCaption As Boolean = False,
                                Optional ByVal Cell As Integer = 0)

    ''' <summary>
    ''' Sized entries are unsupported in the base; derived toolbars override this.
    ''' </summary>
    Public Overridable Sub Add(ByVal Key As String,
                               ByVal Size As Integer,
                               ByVal CaptionKey As String,
                               Optional ByVal ToolTipTextKey As String = "",
                               Optional ByVal Cell As Integer = 0)
        Throw New NotImplementedException
    End Sub

    Public MustOverride Sub Add(ByVal Item As MenuItem,
                                Optional ByVal ShowCaption As Boolean = False,
                                Optional ByVal Cell As Integer = 0)

    Public MustOverride Sub AddAtPosition(ByVal Item As MenuItem,
                                          ByVal Position As Integer,
                                          Optional ByVal ShowCaption As Boolean = False,
                                          Optional ByVal Cell As Integer = 0)

    Public Overridable Sub AddSeparator(ByVal Cell As Integer)

    End Sub

    ''' <summary>
    ''' Shorthand for a separator in cell 0.
    ''' </summary>
    Public Sub AddSeparator()
        AddSeparator(0)
    End Sub

    Public Overridable Sub AddSeparatorAfter(ByVal item As MenuItem, Optional ByVal cell As Integer = 0)

    End Sub

    ''' <summary>
    ''' The base has no cells and answers -1.
    ''' </summary>
    Public Overridable Function AddCell(Optional ByVal RenderAsNewToolbar As Boolean = False) As Integer
        Return -1
    End Function

    Public Overridable Function AddProgressBar(ByVal Key As String,
                                               ByVal Size As Integer,
                                               Optional ByVal cell As Integer = 0) As ProgressMenuItem
        Throw New NotImplementedException
    End Function

    Public Overridable Sub Remove(ByVal item As MenuItem)

    End Sub

    Public Overridable Sub Remove(ByVal key As String)

    End Sub

    Public Overridable Function GetPosition(ByVal item As MenuItem, Optional ByVal cell As Integer = 0) As Integer
        Throw New NotImplementedException
    End Function

    Public Overridable ReadOnly Property Cell(ByVal Index As Integer) As ToolBarCell
        Get
            Throw New NotImplementedException
        End Get
    End Property

    Public Overridable ReadOnly Property CellCount As Integer
        Get
            Throw New NotImplementedException
        End Get
    End Property

    Public Overridable Sub Clear(Optional ByVal RemoveItems As Boolean = False)

    End Sub

    Public Overridable Sub CleanUpSeparators()

    End Sub

    Public Overridable Function ContainsMenuItem(ByVal key As String) As Boolean
        Throw New NotImplementedException
    End Function

    Public Overridable Sub Rearrange()

    End Sub

    Friend Overridable Sub Arrange()
    End Sub

    ''' <summary>
    ''' Nesting depth of SuspendUpdate calls.
    ''' </summary>
    Private m_SuspendCounter As Integer
    Public ReadOnly Property IsUpdateSuspended As Boolean
        Get
            Return m_SuspendCounter > 0
        End Get
    End Property

    ''' <summary>
    ''' The base only counts; derived toolbars decide what to skip while IsUpdateSuspended is true.
    ''' </summary>
    Public Overridable Sub SuspendUpdate()
        m_SuspendCounter += 1
    End Sub

    ''' <summary>
    ''' Extra resumes are ignored. Two suspends then two resumes take the count from 2 to 1 to 0,
    ''' and only the second resume calls Rearrange.
    ''' </summary>
    Public Overridable Sub ResumeUpdate()
        If m_SuspendCounter > 0 Then
            m_SuspendCounter -= 1
            If m_SuspendCounter = 0 Then Rearrange()
        End If
    End Sub

    Public Overridable Function CalculateHeight(ByVal Width As Integer) As Integer
        Throw New NotImplementedException
    End Function

    Public Overridable Function GetContextMenuStartingPoint(ByVal FromCell As Integer, ByVal MenuItemKey As String) As Point
        Throw New NotImplementedException
    End Function

#Region " Chaining Toolbars "
    ''' <summary>
    ''' Like DrawCaptions, DefaultItemSubStyle and BorderStyle below, the base returns a fixed
    ''' default and discards assignments; derived toolbars override these to keep values.
    ''' </summary>
    Public Overridable Property BarPosition As ToolBarPosition
        Get
            Return ToolBarPosition.Top
        End Get
        Set(ByVal value As ToolBarPosition)

        End Set
    End Property
#End Region

#Region " DrawCaptions "
    Public Enum DrawCaptionStyle
        No
        Particular
        All
    End Enum

    Public Overridable Property DrawCaptions As DrawCaptionStyle
        Get
            Return DrawCaptionStyle.No
        End Get
        Set(ByVal value As DrawCaptionStyle)

        End Set
    End Property
#End Region

#Region " DefaultItemSubStyle "
    Public Overridable Property DefaultItemSubStyle As String
        Get
            Return Nothing
        End Get
        Set(ByVal value As String)

        End Set
    End Property
#End Region

    Public Overridable Property BorderStyle As ToolBarBorderStyle
        Get
            Return ToolBarBorderStyle.None
        End Get
        Set(ByVal value As ToolBarBorderStyle)

        End Set
    End Property

    ''' <summary>
    ''' Lets menu items in the same assembly raise Click on this toolbar.
    ''' </summary>
    Friend Sub RaiseClick(ByVal sender As MenuItem, ByVal Button As MouseButtons)
        RaiseEvent Click(sender, Button)
    End Sub

    Friend Overridable Sub NewItem()
    End Sub

    ''' <summary>
    ''' Base toolbars report no context-dependent items and keep no menu provider.
    ''' </summary>
    Public Overridable Function SupportsContextDependentItems() As Boolean
        Return False
    End Function

    Public Overridable Sub SetMenuProvider(menuProvider As IMenuProvider)

    End Sub

    Public Overridable Function GetMenuProvider() As IMenuProvider
        Return Nothing
    End Function
End Class
End Namespace
