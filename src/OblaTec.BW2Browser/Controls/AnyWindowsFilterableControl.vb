' Defines a tag value object, a small remarks dialog, and two host controls that wrap a Windows
' Forms control, the second with a filter toolbar. A TagInput can be turned into a
' TagInputClipboardStructure and rebuilt from one; each rebuild gets a fresh GUID and no TagID. In
' AnyWindowsFilterableControl, the FilterToolbar's change events store its SQL in m_FilterSQL and
' then raise SelectedFilterChanged, so listeners read the new value through FilterSQL. Questions
' about filter columns, keys and matching go to the container's business item when it implements
' IFilterableBusinessItem.
Imports OblaTec.BW2Browser.Tools
Imports OblaTec.BW2Browser.Controls
Imports Nortavex.ObjectModel
Imports OblaTec.BW2Browser.Infos
Imports OblaTec.BW2Browser.Forms
Imports Nortavex.Shared

Namespace Controls

<DebuggerStepThrough>
Public Class TagInput

    Private m_TagGUID As String = ""
    Private m_Text As String = ""
    Private m_tagID As Long
    Private m_ItemID As Long
    Private m_ItemBOID As Long
    Private m_IconKey As String = ""
    Private m_SecondIconKey As String = ""
    Private m_Remarks As String = ""
    Private m_custData As IDictionary(Of String, Object) = Nothing
    Private m_modified As Boolean = False
    Private m_canopen As Boolean = True

    ''' <summary>
    ''' Shared instance whose Text stays "", so IsSeparator is True for it as long as nobody sets
    ''' its Text.
    ''' </summary>
    Public Shared Separator As New TagInput

    Public Sub New()
        MyBase.New
        m_TagGUID = Guid.NewGuid.ToString()
    End Sub

    ''' <summary>
    ''' Copies every clipboard field except TagID, which stays 0, and makes a new TagGUID, so a
    ''' pasted tag never shares identity with its source.
    ''' </summary>
    Friend Sub New(tagInputStruct As TagInputClipboardStructure)
        MyBase.New
        m_ItemID = tagInputStruct.ItemID
        m_ItemBOID = tagInputStruct.ItemBOID
        m_IconKey = tagInputStruct.ItemKey
        m_SecondIconKey = tagInputStruct.SecondItemKey
        m_Text = tagInputStruct.Text
        m_Remarks = tagInputStruct.Remarks
        m_custData = tagInputStruct.CustomData
        m_modified = tagInputStruct.Modified
        m_canopen = tagInputStruct.CanOpen

        m_TagGUID = Guid.NewGuid.ToString()
    End Sub

    Public ReadOnly Property TagGUID() As String
        Get
            Return m_TagGUID
        End Get
    End Property

    Public Property TagID() As Long
        Get
            Return m_tagID
        End Get
        Set(ByVal value As Long)
            m_tagID = value
        End Set
    End Property

    Public Property ItemID() As Long
        Get
            Return m_ItemID
        End Get
        Set(ByVal value As Long)
            m_ItemID = value
        End Set
    End Property

    Public Property ItemBOID() As Long
        Get
            Return m_ItemBOID
        End Get
        Set(ByVal value As Long)
            m_ItemBOID = value
        End Set
    End Property

    Public ReadOnly Property ItemUniqueId As ItemUniqueId
        Get
            ' Built fresh on each read from the current ItemID and ItemBOID, so it reflects later
            ' changes to either.
            Return New ItemUniqueId(m_ItemID, m_ItemBOID)
        End Get
    End Property

    Public Property IconKey() As String
        Get
            Return m_IconKey
        End Get
        Set(ByVal value As String)
            m_IconKey = value
        End Set
    End Property

    Public Property SecondIconKey() As String
        Get
            Return m_SecondIconKey
        End Get
        Set
            m_SecondIconKey = Value
        End Set
    End Property

    Public Property Text() As String
        Get
            Return m_Text
        End Get
        Set(ByVal value As String)
            m_Text = value
        End Set
    End Property

    Public Property Remarks() As String
        Get
            Return m_Remarks
        End Get
        Set
            m_Remarks = Value
        End Set
    End Property

    Public Property CustomData(ByVal key As String) As Object
        Get
            'm_custData may be null
            If m_custData Is Nothing OrElse Not m_custData.ContainsKey(key) Then
                Return Nothing
            Else
                Return m_custData(key)
            End If
        End Get
        Set(ByVal value As Object)
            If m_custData Is Nothing Then
                ' Created lazily with a case-insensitive invariant comparer, so "Color" and
                ' "color" name the same entry; a dictionary taken from a clipboard structure keeps
                ' whatever comparer it already had.
                m_custData = New Dictionary(Of String, Object)(StringComparer.InvariantCultureIgnoreCase)
            End If
            If value Is Nothing Then
                'special case: erasing a key if the value is nothing
                m_custData.Remove(key)
                Return
            End If
            m_custData(key) = value
        End Set
    End Property

    Public Property CustomString(ByVal key As String) As String
        Get
            ' A missing key gives Nothing, CStr(Nothing) is Nothing, and Nothing & "" is "", so
            ' absent keys read as an empty string rather than Nothing.
            Return CStr(Me.CustomData(key)) & ""
        End Get
        Set(ByVal value As String)
            ' Passing Nothing removes the key through the CustomData setter, while "" is stored as
            ' an empty string.
            Me.CustomData(key) = value
        End Set
    End Property

    Public Property Modified() As Boolean
        Get
            Return m_modified
        End Get
        Set
            m_modified = Value
        End Set
    End Property

    Public Property CanOpen() As Boolean
        Get
            ' The stored flag can only deny: when it is True and a business object is set, the
            ' user's ItemView permission on that item decides instead.
            If Not m_canopen Then
                Return False
            ElseIf m_ItemBOID <> 0 Then
                ' Looks up the business object by ItemBOID and checks view permission for that
                ' object's security group and the specific ItemID; for example ItemBOID 7 and
                ' ItemID 42 ask whether item 42 of object 7 may be viewed.
                Dim bo As BusinessObjectInfo = Portal.CurrentInstance.ConfigurationInfo.BusinessObjectInfos(m_ItemBOID)
                Return Portal.CurrentInstance.User.HasPermission(bo.SecurityGroupGUID, ItemPermission.ItemView, bo, m_ItemID, Nothing)
            Else
                ' Reached only when the flag is True and ItemBOID is 0, so this returns True.
                Return m_canopen
            End If
        End Get
        Set
            ' Only the flag is stored; the permission check still runs on each read.
            m_canopen = Value
        End Set
    End Property

    Public ReadOnly Property IsSeparator As Boolean
        Get
            ' VB string equality treats Nothing and "" as equal, so a tag whose Text is Nothing
            ' also counts as a separator.
            Return [Text] = ""
        End Get
    End Property


    Friend Function GetClipboardStructure() As TagInputClipboardStructure
        ' TagID and TagGUID are left out, which matches the constructor that makes a new GUID when
        ' the structure is read back.
        Return New TagInputClipboardStructure() With {.ItemID = m_ItemID,
                                                      .ItemBOID = m_ItemBOID,
                                                      .ItemKey = m_IconKey,
                                                      .SecondItemKey = m_SecondIconKey,
                                                      .Text = m_Text,
                                                      .Remarks = m_Remarks,
                                                      .CustomData = m_custData,
                                                      .Modified = m_modified,
                                                      .CanOpen = m_canopen}
    End Function

End Class

Public Class TagInputRemarksDialog
    Inherits OblaTec.BW2Browser.BusinessObjects.BusinessItem

    Public Sub New()
        MyBase.New()
    End Sub
    Protected Overrides Sub OnCreate()

        MyBase.OnCreate()

        ' Adds the single string property the dialog edits, named "Remarks".
        Me.Properties.Add("Remarks", BusinessObjects.BusinessProperty.BusinessPropertyDataTypeEnum.tString, True)

    End Sub

    Protected Overrides Sub OnControlEvent(ByVal sender As Forms.Control, ByVal e As Forms.ControlEventArg)

        MyBase.OnControlEvent(sender, e)

        If e.Name = "Click" Then
            Select Case (sender.Name)
                Case "ButtonOK"
                    Dim names() As String
                    Dim name As String

                    names = Me.Properties.GetNames()
                    Try
                        ' Stops at the first property that requires a value and is empty, passing
                        ' that property and its control into the exception.
                        For Each name In names
                            If (Me.Properties(name).RequiresValue AndAlso Me.Properties(name).IsEmpty) Then
                                Throw New BusinessObjects.BW2DataMissingException(Me.Properties(name), Me.Properties(name).FindControl)
                            End If
                        Next
                    Catch ex As OblaTec.BW2Browser.BusinessObjects.BW2DataException
                        ' The exception is handed to the item's data-exception handling and the
                        ' method returns before DialogResult is set, so it keeps its earlier
                        ' value.
                        Me.OnDataException(ex)
                        Return
                    End Try

                    Me.DialogResult = OblaTec.BW2Browser.BusinessObjects.BusinessItem.BW2DialogResult.OK
                Case "ButtonCancel"
                    Me.DialogResult = OblaTec.BW2Browser.BusinessObjects.BusinessItem.BW2DialogResult.Cancel
                Case Else
                    ' Clicks on any other named control reset the result to None.
                    Me.DialogResult = OblaTec.BW2Browser.BusinessObjects.BusinessItem.BW2DialogResult.None
            End Select
        End If
    End Sub

End Class

<System.ComponentModel.DesignerCategory("HostControls")>
Public Class AnyWindowsControl
    Inherits WindowsWrapperControl

    Public Sub New(c As OblaTec.BW2Browser.Forms.ControlContainer)
        MyBase.New(c)

        ' Fixed edit-item identifier for this control type, assigned after the base constructor
        ' runs.
        EditItemGUID = "3f2de2e7-e04c-4682-a87b-de42d4f22caa"
        AutoAdjustBackColor = False

    End Sub


    Public Sub SetControlInsets(ByVal Value As Rectangle)
        Insets = Value
    End Sub
    Public Sub SetControl(ByVal control As System.Windows.Forms.Control)
        SetInnerControl(control)
    End Sub
    Protected Overrides Sub OnLayout()
        MyBase.OnLayout()

        If Not InnerControl Is Nothing Then
            SetInnerControl(InnerControl) ' new Infragistics control has to be reset when copied (or we lose the linked data source)
            ' Keeps the wrapped control's visibility the same as the wrapper's on every layout
            ' pass.
            InnerControl.Visible = [Visible]
        End If
    End Sub
End Class

<System.ComponentModel.DesignerCategory("HostControls")>
Public Class AnyWindowsFilterableControl
    Inherits AnyWindowsControl
    Implements IFilterable
    Public Event SelectedFilterChanged()
    Public Event MenuItemClickInternal(sender As OblaTec.BW2Browser.Tools.MenuItem, Button As System.Windows.Forms.MouseButtons)


    Protected WithEvents m_FilterToolbar As FilterToolbar
    Protected m_FilterSQL As String = ""

    Public Sub New(c As OblaTec.BW2Browser.Forms.ControlContainer)
        MyBase.New(c)

        ' The toolbar comes from the application's control factory by the name "FilterToolbar"
        ' with this control as owner, and starts hidden so it takes no space until shown.
        Me.m_FilterToolbar = Me.Application.Controls.CreateInstance("FilterToolbar", Me)
        Me.m_FilterToolbar.Visible = False

    End Sub

    Protected Overrides Sub OnLayout()
        MyBase.OnLayout()
    End Sub

    Protected Overrides Function GetControlTopPosition() As Integer

        Dim nTopPosition As Integer = MyBase.GetControlTopPosition()


        ' When the toolbar is visible it sits right of the caption at the base top and the wrapped
        ' control moves down by its height; for example, base top 0, caption width 120 and width
        ' 500 place it at (120, 0) sized 380 by 26, and 26 is returned.
        If Me.m_FilterToolbar.Visible Then
            Dim x = Me.GetCaptionWidth()
            Me.m_FilterToolbar.Position = New Point(x, nTopPosition)
            Me.m_FilterToolbar.Size = New Size(Me.Size.Width - x, 26)
            nTopPosition += Me.m_FilterToolbar.Size.Height
        End If

        Return nTopPosition
    End Function

    Protected Overrides Sub OnConfigureToolBar(ByVal tb As ToolBar)
        MyBase.OnConfigureToolBar(tb)
        ' Adds the filter toolbar's compact-mode items to this control's own toolbar after the
        ' base setup.
        Me.m_FilterToolbar.AddCompactModeMenuItems(Me.ToolBar)
    End Sub
    Protected Friend Overrides Sub OnMenuItemClickInternal(sender As OblaTec.BW2Browser.Tools.MenuItem, Button As System.Windows.Forms.MouseButtons)
        MyBase.OnMenuItemClickInternal(sender, Button)

        ' Raised after the base handling so outside listeners see clicks already processed.
        RaiseEvent MenuItemClickInternal(sender, Button)
    End Sub
    Private Sub m_FilterToolbar_SelectedFilterChanged(tb As FilterToolbar) Handles m_FilterToolbar.SelectedFilterChanged

        ' The SQL is cached before the event is raised, so handlers reading FilterSQL get the new
        ' filter and not the old one.
        Me.m_FilterSQL = tb.SelectedFiltersSQL()
        RaiseEvent SelectedFilterChanged()

    End Sub

    Private Sub m_FilterToolbar_VisibilityChanged(tb As FilterToolbar, Visible As Boolean) Handles m_FilterToolbar.VisibilityChanged

        ' Visibility is set before ResizeControl so the layout pass runs with the toolbar's new
        ' state.
        Me.m_FilterToolbar.Visible = Visible
        Me.ResizeControl()
        ' Calls the change handler directly so FilterSQL and listeners are refreshed whenever the
        ' toolbar is shown or hidden.
        Me.m_FilterToolbar_SelectedFilterChanged(tb)

    End Sub

    Public Property FilterSQL As String
        Get

            Return Me.m_FilterSQL

        End Get
        Set(value As String)

            ' A value set here lasts only until the toolbar next reports a filter change, which
            ' overwrites it.
            Me.m_FilterSQL = value

        End Set
    End Property

    Public ReadOnly Property FilterToolbar As FilterToolbar Implements IFilterable.FilterToolbar
        Get
            Return Me.m_FilterToolbar
        End Get
    End Property

    Public Function IDColumn() As String Implements IFilterable.IDColumn
        ' When the container's business item does not implement IFilterableBusinessItem, the
        ' function ends without a Return and VB returns Nothing; FilterKeys and
        ' FilterWizardConfigurationKey below behave the same way.
        Dim item = TryCast(Me.Container.BusinessItem, IFilterableBusinessItem)
        If item IsNot Nothing Then
            Return item.GetIDColumn(Me)
        End If
    End Function

    Public Function FilterKeys() As String Implements IFilterable.FilterKeys
        Dim item = TryCast(Me.Container.BusinessItem, IFilterableBusinessItem)
        If item IsNot Nothing Then
            Return item.GetFilterKeys(Me)
        End If
    End Function

    Public Function FilterWizardConfigurationKey() As String Implements IFilterable.FilterWizardConfigurationKey
        Dim item = TryCast(Me.Container.BusinessItem, IFilterableBusinessItem)
        If item IsNot Nothing Then
            Return item.GetFilterWizardConfigurationKey(Me)
        End If
    End Function

    Public Function IsMatching(Key As String) As Boolean Implements IFilterable.IsMatching
        Dim item = TryCast(Me.Container.BusinessItem, IFilterableBusinessItem)
        If item IsNot Nothing Then
            Return item.IsMatching(Me, Key)
        Else
            ' Without a filterable business item, only a null or empty key counts as a match.
            Return String.IsNullOrEmpty(Key)
        End If
    End Function

End Class

End Namespace
