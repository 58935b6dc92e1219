' Shows and edits a translation reference on a business item: one input row holds the translation
' key, the rows above and below show the chosen business solution and up to five read-only caption
' texts, and side buttons open or create the translation, browse for one, or create a hidden one.
' The key input is a private BusinessProperty kept in sync both ways with the bound property
' chosen through PropertyName; each change runs m_InputKeyProp_Changed, which looks the key up in
' the portal translation cache, fills the caption rows and sets the button state. The constructor
' must create the buttons before any row, because AddControl lays out rows and buttons together,
' and layout settings round-trip through a versioned binary stream.
Option Strict On
Option Explicit On

Imports System.IO
Imports OblaTec.BW2Browser.BusinessObjects
Imports BW2Global.Infos
Imports BW2Global.Containers

Namespace Controls
    <System.ComponentModel.DesignerCategory("StandardControls")>
    Public Class CaptionControl
        Inherits Forms.Control
        Implements Forms.IPropertyControl

        ''' <summary>
        ''' Item type GUID used by CreateItem and Browse when the text format is plain text.
        ''' </summary>
        Private Const GUIDText As String = "36c4a51a-a5ca-42df-beea-e36eb787b30e" 'Expanded Text Translation
        ''' <summary>
        ''' Item type GUID used instead of GUIDText for any format other than plain text.
        ''' </summary>
        Private Const GUIDRTF As String = "8c3adf7f-389e-4833-8da8-2821735f367e" 'Expanded Rich Text Translation

#Region " Controls & Variables"
        Private WithEvents m_ButtonOpenCreate As Button
        Private WithEvents m_ButtonCreateHidden As Button
        Private WithEvents m_ButtonBrowse As Button
        ''' <summary>
        ''' Number of caption rows actually created; AddCaptions sets it to at most 5.
        ''' </summary>
        Private m_CaptionCount As Integer = 5
        ''' <summary>
        ''' Caption numbers from the portal, cut to m_CaptionCount entries; entry i maps to row i +
        ''' 2 and to the column Translation_CaptionNN.
        ''' </summary>
        Private capnos(4) As Integer
        ''' <summary>
        ''' Rows in display order: index 0 is the business solution, index 1 is the key input, and
        ''' index 2 onward are the caption rows.
        ''' </summary>
        Private m_Controls(-1) As ControlProp
        Private Structure ControlProp
            Dim Control As InputControl
            Dim Prop As BusinessProperty
        End Structure
        Private m_CaptionWidth As Integer = 90
        Private m_DistanceVertical As Integer = 2
        Private m_DistanceHorizontal As Integer = 2
        Private m_ButtonWidth As Integer = 80
        ''' <summary>
        ''' ID of the translation currently shown; 0 means none, which makes the open/create button
        ''' create a new item.
        ''' </summary>
        Private m_TranslationID As Long
        ''' <summary>
        ''' Set while the input value is written to m_KeyProp, so m_KeyProp_Changed does not copy it
        ''' straight back.
        ''' </summary>
        Private m_SettingProp As Boolean
        Private m_TextFormat As TextFormatType = TextFormatType.Text
        ''' <summary>
        ''' Hidden mode: browse and create-hidden buttons are hidden, the key input is disabled and
        ''' the open/create button creates hidden translations.
        ''' </summary>
        Private m_Hidden As Boolean = False
        Private m_ShowCreateHidden As Boolean = True
        Private m_DefaultType As String = ""
        Private WithEvents m_InputKeyProp As BusinessProperty
        Private m_InnerSolutionProp As BusinessProperty
        ''' <summary>
        ''' Bound property chosen through PropertyName; Nothing while the control is not bound.
        ''' </summary>
        Private WithEvents m_KeyProp As BusinessProperty
        ''' <summary>
        ''' Solution picked from a found or browsed translation; empty means BusinessSolutionGUID
        ''' falls back to DefaultBusinessSolutionGUID.
        ''' </summary>
        Private m_BusinessSolutionGUID As String = ""
        Private m_DefaultBusinessSolutionGUID As String = ""
        ''' <summary>
        ''' Makes the next ResetSolution call keep the solution just taken from a browsed
        ''' translation; ResetSolution clears it again.
        ''' </summary>
        Private m_IgnoreResetSolution As Boolean = False
#End Region

#Region " Init"
        ''' <summary>
        ''' Creates the three buttons first, because every AddControl call runs ArrangeControls,
        ''' which places them. Then it adds the solution row, the key row and the caption rows,
        ''' applies the current read-only state and hooks the business item events that OnDispose
        ''' removes.
        ''' </summary>
        Public Sub New(Container As Forms.ControlContainer)
            MyBase.New(Container)

            IsSizeableVertical = False
            EditItemGUID = "5620e66b-64c1-44f4-a073-63a0a1133dd0"

            'Create control
            m_ButtonOpenCreate = CType(Me.Application.Controls.CreateInstance("Button", Me), Button)
            m_ButtonOpenCreate.Enabled = False
            m_ButtonOpenCreate.CaptionKey = "create"
            m_ButtonCreateHidden = CType(Me.Application.Controls.CreateInstance("Button", Me), Button)
            m_ButtonCreateHidden.CaptionKey = "createhiddentranslation"
            m_ButtonBrowse = CType(Me.Application.Controls.CreateInstance("Button", Me), Button)
            m_ButtonBrowse.Enabled = False
            m_ButtonBrowse.CaptionKey = "browse"

            Dim cp As ControlProp
            ' The solution row is a managed display value, updated only when the key is committed
            ' rather than on every key stroke.
            cp = AddControl("BusinessSolutionGUID", False)
            m_InnerSolutionProp = cp.Prop
            cp.Prop.ManagedValue = Me.Application.Portal.Cache.GetItemTextMedium(
                Me.Application.Portal.GetItemIDbyGUID(Me.BusinessSolutionGUID))
            cp.Control.ChangeEveryKey = False
            cp = Nothing

            'Add input key property
            m_InputKeyProp = AddControl("CaptionKey", False).Prop

            AddCaptions()

            'Set access state
            BItem_ReadOnlyChanged(Me.Container.BusinessItem)

            'Add events to sync property
            AddHandler Me.Container.BusinessItem.PropertyChanged, AddressOf BItem_PropertyChanged
            AddHandler Me.Container.BusinessItem.ReadOnlyChanged, AddressOf BItem_ReadOnlyChanged
        End Sub

        ''' <summary>
        ''' On Error Resume Next lets each release step run even if an earlier one fails. Assigning
        ''' Nothing to the WithEvents fields detaches their Handles handlers before the handlers
        ''' added in the constructor are removed.
        ''' </summary>
        Protected Overrides Sub OnDispose()
            MyBase.OnDispose()

            'Remove event handlers
            On Error Resume Next
            m_KeyProp = Nothing
            m_InputKeyProp = Nothing
            m_InnerSolutionProp = Nothing
            RemoveHandler Container.BusinessItem.PropertyChanged, AddressOf BItem_PropertyChanged
            RemoveHandler Container.BusinessItem.ReadOnlyChanged, AddressOf BItem_ReadOnlyChanged
        End Sub
#End Region

#Region " Event Overrides"
        ''' <summary>
        ''' Refreshes the caption rows only when the changed translation is the one on display,
        ''' matched by both ID and key ignoring case, and only while its format still matches this
        ''' control.
        ''' </summary>
        Protected Overrides Sub OnPortalTranslationChanged(ID As Long, Key As String)
            'Triggered if translation gets modified

            'Update controls if the modified translation is the one being displayed ATM
            If m_KeyProp IsNot Nothing AndAlso m_KeyProp.Value IsNot Nothing _
            AndAlso ID = m_TranslationID _
            AndAlso String.Equals(Key, CStr(m_KeyProp.Value), StringComparison.InvariantCultureIgnoreCase) Then
                Dim CacheItem As TranslationCache.TranslationCacheItem = GetCacheItem(Key)
                If CacheItem.ID <> 0 AndAlso m_TextFormat = CacheItem.TextFormat Then
                    UpdateControls(CacheItem)
                End If
            End If
        End Sub

        ''' <summary>
        ''' Focus always goes to the key input row, index 1 of m_Controls.
        ''' </summary>
        Protected Overrides Sub OnEnter(ByRef cancel As Boolean)
            InnerKeyControl.SetFocus()
        End Sub

        Protected Overrides Sub OnLeave(ByRef cancel As Boolean)
            MyBase.OnLeave(cancel)
        End Sub

        ''' <summary>
        ''' The height is always forced to the stacked height of all rows, so vertical resizing has
        ''' no effect.
        ''' </summary>
        Protected Overrides Sub OnResize(ByRef Position As Point, ByRef mSize As Size)
            mSize.Height = ArrangeControls()
        End Sub

        Protected Overrides Sub OnMove(ByRef Position As Point, ByRef Size As Size)
            ArrangeControls()
        End Sub

        Public Overrides Function GetPreferredSize() As Size
            Return New Size(250, ArrangeControls())
        End Function

        ''' <summary>
        ''' Writes format version 5 first; the fields after it must stay in this order because
        ''' OnSetLayoutStream reads them by version.
        ''' </summary>
        Protected Overrides Sub OnGetLayoutStream(ByRef Writer As BinaryWriter)
            Writer.Write(5)
            If m_KeyProp IsNot Nothing Then
                Writer.Write(m_KeyProp.Name)
            Else
                Writer.Write("")
            End If
            Writer.Write(CByte(m_TextFormat))
            Writer.Write(CByte(m_Hidden))
            If m_DefaultType Is Nothing Then
                Writer.Write("")
            Else
                Writer.Write(m_DefaultType)
            End If
            Writer.Write(m_CaptionWidth)
        End Sub

        ''' <summary>
        ''' Reads only the fields the stored version contains. For example, a stream of version 2
        ''' sets the property name and text format, resets Hidden to False and keeps the current
        ''' default type and caption width. SetHidden then reapplies visibility and rebuilds the
        ''' button state.
        ''' </summary>
        Protected Overrides Sub OnSetLayoutStream(ByRef Reader As BinaryReader)
            Dim l As Integer = Reader.ReadInt32
            If l > 0 Then
                Dim PropertyName As String = Reader.ReadString
                Me.PropertyName = PropertyName
            End If
            If l > 1 Then
                m_TextFormat = CType(Reader.ReadByte, TextFormatType)
            End If
            If l > 2 Then
                m_Hidden = (Reader.ReadByte <> 0)
            Else
                m_Hidden = False
            End If
            If l > 3 Then
                m_DefaultType = Reader.ReadString
            End If
            If l > 4 Then
                m_CaptionWidth = Reader.ReadInt32
            End If
            SetHidden()
        End Sub
#End Region

#Region " Props"
        ''' <summary>
        ''' The getter returns Nothing when no property is bound. The setter binds only to a
        ''' non-empty name that exists on the business item; any other value unbinds and disables
        ''' the open/create and browse buttons.
        ''' </summary>
        Public Property PropertyName As String Implements Forms.IPropertyControl.PropertyName
            Get
                If Not m_KeyProp Is Nothing Then
                    PropertyName = m_KeyProp.Name
                End If
            End Get
            Set(value As String)
                If Container.BusinessItem.Properties.Exists(value) AndAlso value <> "" Then
                    SetProperty(Container.BusinessItem.Properties(value))
                Else
                    m_KeyProp = Nothing
                    m_ButtonOpenCreate.Enabled = False
                    m_ButtonBrowse.Enabled = False
                    Refresh()
                End If
            End Set
        End Property

        ''' <summary>
        ''' An explicitly set value takes precedence. Otherwise the item's assigned solution is
        ''' used, replaced by a value read by reflection from a parent of one fixed object type, or
        ''' by a solution property that depends on the item's own object type. The setter also
        ''' resets the current solution and refreshes the solution row.
        ''' </summary>
        Public Property DefaultBusinessSolutionGUID As String
            Get
                Dim GUID As String = m_DefaultBusinessSolutionGUID
                If GUID = "" Then
                    GUID = Container.BusinessItem.AssignedBusinessSolutionGUID
                    If Container.BusinessItem.Parent IsNot Nothing AndAlso Container.BusinessItem.Parent.BusinessObject IsNot Nothing AndAlso Container.BusinessItem.Parent.BusinessObject.GUID = "ab59c7dc-26d1-44d8-98ec-1ab615ac4aa9" Then
                        Dim Parent As BusinessItem = Container.BusinessItem.Parent
                        GUID = CType(
                            Parent.GetType.GetProperty("ControlBusinessSolutionGUID").GetValue(Parent, New Object() {}),
                            String)
                    ElseIf Container.BusinessItem.BusinessObject.GUID = "6757bd16-bb73-4418-96b9-0371e087edee" Then
                        GUID = CStr(Container.BusinessItem.Properties("BusinessSolutionGUID").Value)
                    ElseIf Container.BusinessItem.BusinessObject.GUID = "957f6f11-c47e-4237-aab4-8cf31318fd22" Then 'User
                        GUID = CStr(Container.BusinessItem.Properties("BusinessSolutionGUID").Value)
                    ElseIf Container.BusinessItem.BusinessObject.GUID = "404428f3-a172-4106-bcbe-6e986d9ae8b2" Then 'Translation
                        GUID = CStr(Container.BusinessItem.Parent.Properties("BusinessSolutionGUID").Value)
                    ElseIf Container.BusinessItem.BusinessObject.GUID = "1c642167-1e80-4a0f-8524-7ddbf81bb0df" Then 'Role
                        GUID = CStr(Container.BusinessItem.Properties("Role_BusinessSolution_Guid").Value)
                    ElseIf Container.BusinessItem.BusinessObject.GUID = "02882bf2-23fd-4e01-9fc0-9371c9f81b7e" Then 'RegistryEntry
                        GUID = CStr(Container.BusinessItem.Properties("RegistryEntry_BusinessSolution_GUID").Value)
                    ElseIf Container.BusinessItem.BusinessObject.GUID = "eae1b198-ee1e-47e2-9388-a3d30df25d60" Then 'Folder
                        GUID = CStr(Container.BusinessItem.Properties("Folder_BusinessSolution_GUID").Value)
                    End If
                End If
                Return GUID
            End Get
            Set(value As String)
                m_DefaultBusinessSolutionGUID = value
                m_BusinessSolutionGUID = m_DefaultBusinessSolutionGUID
                m_InnerSolutionProp.ManagedValue = Me.Application.Portal.Cache.GetItemTextMedium(
                        Me.Application.Portal.GetItemIDbyGUID(Me.BusinessSolutionGUID))
            End Set
        End Property

        ''' <summary>
        ''' The effective solution: the one taken from the current translation, or the default when
        ''' that is empty.
        ''' </summary>
        Public ReadOnly Property BusinessSolutionGUID As String
            Get
                Dim GUID As String = m_BusinessSolutionGUID
                If GUID = "" Then
                    GUID = DefaultBusinessSolutionGUID
                End If
                Return GUID
            End Get
        End Property

        ''' <summary>
        ''' Object GUID stamped on new translations: the item's own object type by default, replaced
        ''' by a parent-supplied value or by the item or parent GUID for some object types.
        ''' </summary>
        Private ReadOnly Property BusinessObjectGUID As String
            Get
                Dim GUID As String = Container.BusinessItem.BusinessObject.GUID
                If Container.BusinessItem.Parent IsNot Nothing AndAlso Container.BusinessItem.Parent.BusinessObject IsNot Nothing AndAlso Container.BusinessItem.Parent.BusinessObject.GUID = "ab59c7dc-26d1-44d8-98ec-1ab615ac4aa9" Then
                    Dim Parent As BusinessItem = Container.BusinessItem.Parent
                    GUID = CType(
                        Parent.GetType.GetProperty("ControlBusinessObjectGUID").GetValue(Parent, New Object() {}), String)
                ElseIf Container.BusinessItem.BusinessObject.GUID = "6757bd16-bb73-4418-96b9-0371e087edee" Then
                    GUID = Container.BusinessItem.GUID 'Object
                ElseIf Container.BusinessItem.BusinessObject.GUID = "404428f3-a172-4106-bcbe-6e986d9ae8b2" Then 'Translation
                    GUID = Container.BusinessItem.Parent.GUID
                ElseIf Container.BusinessItem.BusinessObject.GUID = "1c642167-1e80-4a0f-8524-7ddbf81bb0df" Then 'Role
                    GUID = Container.BusinessItem.GUID
                End If
                Return GUID
            End Get
        End Property

        Public Property TextFormat As TextFormatType
            Get
                Return m_TextFormat
            End Get
            Set(Value As TextFormatType)
                If m_TextFormat <> Value Then
                    m_TextFormat = Value
                End If
            End Set
        End Property

        ''' <summary>
        ''' Changing the value reapplies visibility and the button state and relayouts, because the
        ''' button count per row changes.
        ''' </summary>
        Friend Property HiddenItems As Boolean
            Get
                Return m_Hidden
            End Get
            Set(Value As Boolean)
                If m_Hidden <> Value Then
                    m_Hidden = Value
                    SetHidden()
                    ArrangeControls()
                End If
            End Set
        End Property

        Friend Property ShowCreateHidden As Boolean
            Get
                Return m_ShowCreateHidden
            End Get
            Set(Value As Boolean)
                If m_ShowCreateHidden <> Value Then
                    m_ShowCreateHidden = Value
                    SetHidden()
                    ArrangeControls()
                End If
            End Set
        End Property

        Public Property DefaultType As String
            Get
                Return m_DefaultType
            End Get
            Set(Value As String)
                If m_DefaultType <> Value Then
                    m_DefaultType = Value
                End If
            End Set
        End Property

        Public Property CaptionWidth As Integer Implements Forms.IPropertyControl.CaptionWidth
            Get
                Return m_CaptionWidth
            End Get
            Set(Value As Integer)
                m_CaptionWidth = Value
            End Set
        End Property

        Public Property CurrentCaption As String Implements Forms.IPropertyControl.CurrentCaption
            Get
                Return ""
            End Get
            Set(value As String)

            End Set
        End Property

        Public ReadOnly Property AutoDrawCaption As Boolean Implements Forms.IPropertyControl.AutoDrawCaption
            Get
                Return False
            End Get
        End Property

        ''' <summary>
        ''' The key input is always row 1, created second in the constructor.
        ''' </summary>
        Public ReadOnly Property InnerKeyControl As InputControl
            Get
                Return m_Controls(1).Control
            End Get
        End Property

        Public ReadOnly Property ConfiguredPropertyName As String Implements Forms.IPropertyControl.ConfiguredPropertyName
            Get
                Return Me.PropertyName
            End Get
        End Property

        Public Property CaptionKey As String Implements Forms.IPropertyControl.CaptionKey
            Get
                Return ""
            End Get
            Set

            End Set
        End Property
#End Region

#Region " EditItem"
        ''' <summary>
        ''' Offers every property name of the business item plus a blank entry, captioned from
        ''' BW2BrowseSelectNone, for unbinding. The list is sorted after the blank entry is added.
        ''' </summary>
        Protected Overrides Sub OnFillEditProperties(ByRef EditItem As BusinessItem)
            'Get property array of connected business object
            Dim s() As String = Container.BusinessItem.Properties.GetNames()
            Dim l As New Tools.ListItems(s, False)

            'Add a blank entry to the list
            Dim SelectNone As String = EditItem.GetCaptionByKey("BW2BrowseSelectNone")
            l.Add("", SelectNone)

            'Refill existing list
            l.Sort()
            EditItem.Properties("PropertyName").ListItems = l
            EditItem.Properties("PropertyName").Value = Me.PropertyName

            EditItem.Properties("TextFormat").Value = m_TextFormat
            EditItem.Properties("Hidden").Value = m_Hidden
            EditItem.Properties("DefaultType").Value = m_DefaultType
            EditItem.Properties("CaptionWidth").Value = m_CaptionWidth
        End Sub

        ''' <summary>
        ''' CaptionWidth is stored without a relayout; it reaches the rows at the next
        ''' ArrangeControls.
        ''' </summary>
        Protected Overrides Sub OnEditPropertyChanged(ByRef EditItem As BusinessItem, Name As String, NewValue As Object)
            Select Case Name
                Case "PropertyName"
                    Me.PropertyName = CStr(NewValue)
                Case "TextFormat"
                    Me.TextFormat = CType(CByte(NewValue), TextFormatType)
                Case "Hidden"
                    Me.HiddenItems = CBool(NewValue)
                Case "DefaultType"
                    Me.DefaultType = CStr(NewValue)
                Case "CaptionWidth"
                    ' The value takes effect at the next ArrangeControls.
                    m_CaptionWidth = CInt(NewValue)
            End Select
        End Sub
#End Region

#Region " Private Methods"
        ''' <summary>
        ''' Central refresh for any key change. A non-empty key is looked up and shown, with the
        ''' open/create caption and enabled state set from whether a translation exists and matches
        ''' the format. An empty key clears the rows and falls back to the default caption. The
        ''' value is then copied to the bound property.
        ''' </summary>
        Private Sub m_InputKeyProp_Changed(sender As BusinessProperty, OldValue As Object) Handles m_InputKeyProp.Changed
            'Value has been entered
            If m_KeyProp IsNot Nothing Then
                Dim s As String = CStr(sender.Value)
                If s <> "" Then
                    Dim CacheItem As TranslationCache.TranslationCacheItem = GetCacheItem(s)
                    ResetSolution(CacheItem)
                    m_ButtonOpenCreate.Enabled = True
                    ' A found translation of another format is not shown, and the open button is
                    ' disabled so it cannot be opened as the wrong type.
                    If CacheItem.ID <> 0 AndAlso m_TextFormat = CacheItem.TextFormat Then
                        UpdateControls(CacheItem)
                        m_ButtonOpenCreate.CaptionKey = "open"
                    Else
                        ClearControls()
                        m_TranslationID = 0
                        If m_TextFormat <> CacheItem.TextFormat AndAlso CacheItem.ID <> 0 Then
                            'Translation item exists, but is of different type
                            m_ButtonOpenCreate.CaptionKey = "open"
                            m_ButtonOpenCreate.Enabled = False
                        Else
                            m_ButtonOpenCreate.CaptionKey = "create"
                            m_ButtonOpenCreate.Enabled = True
                        End If
                    End If
                Else
                    InnerKeyControl.Enabled = Not m_Hidden
                    ClearControls()
                    m_ButtonOpenCreate.CaptionKey = "create"
                    ' With an empty key, creating is allowed only in hidden mode, where the new
                    ' translation gets its key without user input.
                    m_ButtonOpenCreate.Enabled = m_Hidden
                    SetDefaultCaption()
                End If

                ' The shown fallback value is not written to the bound property. OverrideReadOnly
                ' lets the write go through even when that property is read-only.
                If Not m_KeyProp.IsFallbackDefaultValue(m_InputKeyProp.Value) Then
                    Try
                        m_SettingProp = True
                        m_KeyProp.OverrideReadOnly(m_InputKeyProp.Value)
                    Finally
                        m_SettingProp = False
                    End Try
                End If
            End If
        End Sub

        ''' <summary>
        ''' Copies a bound-property change into the input, which in turn runs
        ''' m_InputKeyProp_Changed; the flag skips the echo of the write made there.
        ''' </summary>
        Private Sub m_KeyProp_Changed(sender As BusinessProperty, OldValue As Object) Handles m_KeyProp.Changed
            If Not m_SettingProp Then
                m_InputKeyProp.Value = m_KeyProp.Value
            End If
        End Sub

        ''' <summary>
        ''' Creates a new translation of the current format when none is shown, stamping the
        ''' solution, object and type, or opens the shown one by ID. After the dialog, it takes the
        ''' saved code back and reruns the change handler so the rows and buttons reflect what was
        ''' saved.
        ''' </summary>
        Private Sub m_ButtonOpenCreate_Click(sender As Forms.Control) Handles m_ButtonOpenCreate.Click
            If sender.Enabled Then
                Dim b As BusinessItem = Nothing
                Try
                    If m_TranslationID = 0 Then
                        If m_TextFormat = TextFormatType.Text Then
                            b = Container.BusinessItem.CreateItem(GUIDText, False)
                        Else
                            b = Container.BusinessItem.CreateItem(GUIDRTF, False)
                        End If
                        ' In hidden mode the typed key becomes the hidden key and code, and the
                        ' Hidden flag is locked to True.
                        If m_Hidden Then
                            If CStr(m_InputKeyProp.Value) <> "" Then
                                CType(b, BusinessObjects.Translation).SetHiddenKey(CStr(m_InputKeyProp.Value))
                                b.Properties("Translation_Code").Value = m_InputKeyProp.Value
                            End If
                            b.Properties("Translation_Hidden").Value = True
                            b.Properties("Translation_Hidden").ReadOnly = True
                        Else
                            b.Properties("Translation_Code").Value = m_InputKeyProp.Value
                        End If
                        b.Properties("Translation_BusinessSolution_Guid").Value = Me.BusinessSolutionGUID
                        b.Properties("Translation_BusinessObject_Guid").Value = BusinessObjectGUID
                        b.Properties("Translation_Type").Value = m_DefaultType
                    Else
                        b = Container.BusinessItem.OpenItem(m_TranslationID, BusinessItem.OpenStyle.Normal, boi:=Nothing)
                    End If
                    Try
                        ' Kept set while the dialog runs and its values are read, and cleared
                        ' before the outer Finally closes and disposes the item.
                        b.m_NoDispose = True
                        b.ShowDialog()
                        ' A new item counts only when the dialog really created it; an opened
                        ' existing item is always re-read.
                        If (m_TranslationID = 0 AndAlso b.IsJustCreated) OrElse m_TranslationID <> 0 Then
                            ' A code equal to the fallback value is not copied, so the bound
                            ' property stays empty rather than receiving the default caption key.
                            If CStr(b.Properties("Translation_Code").Value) <> CStr(m_InputKeyProp.FallbackDefaultValue) Then
                                m_InputKeyProp.Value = b.Properties("Translation_Code").Value
                            End If
                            m_InputKeyProp_Changed(m_InputKeyProp, Nothing)
                        End If
                    Finally
                        b.m_NoDispose = False
                    End Try
                Finally
                    If b IsNot Nothing Then
                        b.Close()
                        b.Dispose()
                        b = Nothing
                    End If
                End Try
            End If
        End Sub

        ''' <summary>
        ''' Browse starts at the current translation. A result of 0 clears the key. Otherwise the
        ''' translation's own solution is adopted and protected from the reset that the following
        ''' key change would run.
        ''' </summary>
        Private Sub m_ButtonBrowse_Click(sender As Forms.Control) Handles m_ButtonBrowse.Click
            Dim TranslationID As Long = 0
            Dim SearchText As String = ""
            If m_TextFormat = TextFormatType.Text Then
                TranslationID = Container.BusinessItem.Browse(GUIDText, m_TranslationID, SearchText, "", Forms.MessageBoxButton.OK)
            Else
                TranslationID = Container.BusinessItem.Browse(GUIDRTF, m_TranslationID, SearchText, "", Forms.MessageBoxButton.OK)
            End If

            If TranslationID = 0 Then
                m_KeyProp.Value = ""
            Else
                Dim CacheItem As TranslationCache.TranslationCacheItem = Container.ControlDataProvider.Portal.Translation(TranslationID)
                m_BusinessSolutionGUID = CacheItem.m_SolutionGuid
                m_IgnoreResetSolution = True
                m_KeyProp.Value = CacheItem.Field
            End If
        End Sub

        ''' <summary>
        ''' Creates a hidden translation of the current format with no key given. If the dialog
        ''' created it, the generated code becomes the key.
        ''' </summary>
        Private Sub m_ButtonCreateHidden_Click(sender As Forms.Control) Handles m_ButtonCreateHidden.Click
            If sender.Enabled Then
                Dim b As BusinessItem = Nothing
                Try
                    If m_TextFormat = TextFormatType.Text Then
                        b = Container.BusinessItem.CreateItem(GUIDText, False)
                    Else
                        b = Container.BusinessItem.CreateItem(GUIDRTF, False)
                    End If
                    b.Properties("Translation_Hidden").Value = True
                    b.Properties("Translation_Hidden").ReadOnly = True
                    b.Properties("Translation_BusinessSolution_Guid").Value = Me.BusinessSolutionGUID
                    b.Properties("Translation_BusinessObject_Guid").Value = BusinessObjectGUID
                    b.Properties("Translation_Type").Value = m_DefaultType
                    Try
                        b.m_NoDispose = True
                        b.ShowDialog()
                        If b.IsJustCreated Then
                            m_InputKeyProp.Value = b.Properties("Translation_Code").Value
                            m_InputKeyProp_Changed(m_InputKeyProp, Nothing)
                        End If
                    Finally
                        b.m_NoDispose = False
                    End Try
                Finally
                    If b IsNot Nothing Then
                        b.Close()
                        b.Dispose()
                    End If
                End Try
            End If
        End Sub

        ''' <summary>
        ''' When the business item's own PropertyName value changes, the default caption lookup
        ''' depends on it, so it is recomputed.
        ''' </summary>
        Private Sub BItem_PropertyChanged(Sender As BusinessProperty, OldValue As Object)
            If Sender.Name = "PropertyName" Then
                SetDefaultCaption()
            End If
        End Sub

        Private Sub BItem_ReadOnlyChanged(Sender As BusinessItem)
            ' Disables the buttons and the input while read-only, and restores them when the
            ' item becomes writable again.
            If Sender.ReadOnly Then
                m_ButtonOpenCreate.Enabled = False
                m_ButtonCreateHidden.Enabled = False
                m_ButtonBrowse.Enabled = False
                m_InputKeyProp.ReadOnly = True
            Else
                m_ButtonCreateHidden.Enabled = True
                m_ButtonBrowse.Enabled = m_KeyProp IsNot Nothing
                m_InputKeyProp.ReadOnly = False
                InnerKeyControl.Enabled = m_KeyProp IsNot Nothing AndAlso Not m_Hidden
                ' Rerun so the open/create button gets its state back from the current key after
                ' the read-only branch disabled it.
                m_InputKeyProp_Changed(m_InputKeyProp, m_InputKeyProp.Value)
            End If
        End Sub

        ''' <summary>
        ''' Binds to P and, if P is writable, copies its value into the input. The key input and
        ''' browse button follow the item's read-only state.
        ''' </summary>
        Private Sub SetProperty(P As BusinessProperty)
            If Not P Is Nothing Then
                m_KeyProp = P
                If Not m_KeyProp.ReadOnly Then
                    m_KeyProp_Changed(m_KeyProp, m_KeyProp.Value)
                End If
                InnerKeyControl.Enabled = Not Container.BusinessItem.ReadOnly
                m_ButtonBrowse.Enabled = Not Container.BusinessItem.ReadOnly
            Else
                InnerKeyControl.Enabled = False
                m_ButtonBrowse.Enabled = False
            End If
        End Sub

        ''' <summary>
        ''' Hidden mode hides browse and create-hidden, and disables typing a key; the rerun updates
        ''' the open/create button for the new mode.
        ''' </summary>
        Private Sub SetHidden()
            m_ButtonBrowse.Visible = Not m_Hidden
            m_ButtonCreateHidden.Visible = Not m_Hidden AndAlso m_ShowCreateHidden
            InnerKeyControl.Enabled = Not m_Hidden
            m_InputKeyProp_Changed(m_InputKeyProp, m_InputKeyProp.Value)
        End Sub

        ''' <summary>
        ''' Looks the key up in three steps and stops at the first hit with a non-zero ID: under the
        ''' effective solution, then under one fixed solution GUID, then by key alone.
        ''' </summary>
        Private Function GetCacheItem(Key As String) As TranslationCache.TranslationCacheItem
            Dim CacheItem As TranslationCache.TranslationCacheItem = Container.ControlDataProvider.Portal.Translation(Key, BusinessSolutionGUID)
            If CacheItem.ID = 0 Then 'Try Common
                CacheItem = Container.ControlDataProvider.Portal.Translation(Key, "d09c0f31-f7ca-4d8a-8dbc-a4df3b137ea7")
            End If
            If CacheItem.ID = 0 Then
                CacheItem = Container.ControlDataProvider.Portal.Translation(Key)
            End If
            Return CacheItem
        End Function

        ''' <summary>
        ''' Runs only while no key is entered. The translation named by the item's PropertyName
        ''' value, if it exists with the current format, is shown as the fallback and can be opened;
        ''' otherwise the rows are cleared and open/create follows hidden mode.
        ''' </summary>
        Private Sub SetDefaultCaption()
            If CStr(m_InputKeyProp.Value) = "" Then
                ResetSolution(Nothing)
                Dim B As Boolean = True
                If Container.BusinessItem.Properties.Exists("PropertyName") Then
                    Dim s As String = CStr(Container.BusinessItem.Properties("PropertyName").Value)
                    If s <> "" Then
                        Dim CacheItem As TranslationCache.TranslationCacheItem = GetCacheItem(s)
                        If CacheItem.ID <> 0 AndAlso m_TextFormat = CacheItem.TextFormat Then
                            B = False
                            m_InputKeyProp.FallbackDefaultValue = Container.ControlDataProvider.Portal.Cache.GetItemTextMedium(CacheItem.ID)
                            UpdateControls(CacheItem)
                            m_ButtonOpenCreate.CaptionKey = "open"
                            m_ButtonOpenCreate.Enabled = True
                        End If
                    End If
                End If
                If B Then
                    m_InputKeyProp.FallbackDefaultValue = Nothing
                    ClearControls()
                    m_TranslationID = 0
                    m_ButtonOpenCreate.CaptionKey = "create"
                    m_ButtonOpenCreate.Enabled = m_Hidden
                End If
            End If
        End Sub

        ''' <summary>
        ''' A cache item with ID 0 restores the default solution; otherwise the translation's own
        ''' solution is adopted. The solution row is refreshed either way. The Finally clears
        ''' m_IgnoreResetSolution, so the flag skips at most one call.
        ''' </summary>
        Private Sub ResetSolution(CacheItem As TranslationCache.TranslationCacheItem)
            Try
                If Not m_IgnoreResetSolution Then
                    If CacheItem.ID = 0 Then
                        m_BusinessSolutionGUID = DefaultBusinessSolutionGUID
                    Else
                        If BusinessSolutionGUID <> CacheItem.m_SolutionGuid Then
                            m_BusinessSolutionGUID = CacheItem.m_SolutionGuid
                        End If
                    End If
                    m_InnerSolutionProp.ManagedValue = Me.Application.Portal.Cache.GetItemTextMedium(
                        Me.Application.Portal.GetItemIDbyGUID(Me.BusinessSolutionGUID))
                End If
            Finally
                m_IgnoreResetSolution = False
            End Try
        End Sub

        ''' <summary>
        ''' Stacks all rows at the full width. The first n rows each give up a button width plus a
        ''' gap to a button on the right: open/create always, then browse and create-hidden when
        ''' visible. The return value is the total height without the trailing gap, for example 7
        ''' rows of base height 20 with gap 2 give 7 × 22 − 2 = 152.
        ''' </summary>
        Private Function ArrangeControls() As Integer
            Dim W As Integer = Me.Size.Width
            Dim Buttons(3) As Button
            Dim n As Integer
            n = 1
            Buttons(0) = m_ButtonOpenCreate
            If m_ButtonBrowse.Visible Then
                Buttons(n) = m_ButtonBrowse
                n += 1
            End If
            If m_ButtonCreateHidden.Visible Then
                Buttons(n) = m_ButtonCreateHidden
                n += 1
            End If

            Dim H As Integer = Skin.ControlSkin.ControlBaseHeight
            Dim Y As Integer = 0
            For i As Integer = 0 To m_Controls.GetUpperBound(0)
                Dim w2 As Integer = W
                If i < n Then
                    w2 -= (m_ButtonWidth + m_DistanceHorizontal)
                    With Buttons(i)
                        .Position = New Point(W - m_ButtonWidth, Y)
                        .Size = New Size(m_ButtonWidth, H)
                    End With
                End If
                With m_Controls(i).Control
                    .Size = New Size(w2, H)
                    .Position = New Point(0, Y)
                    .CaptionWidth = m_CaptionWidth
                    .ContextHelpKey = Me.ContextHelpKey
                End With
                Y += H + m_DistanceVertical
            Next
            Return Y - m_DistanceVertical
        End Function

        ''' <summary>
        ''' Takes the portal caption numbers, keeping at most the first five; for example 7 numbers
        ''' keep the first 5 and 3 keep all 3. Each number n adds a row captioned "Caption" plus n
        ''' in two digits, such as Caption03, and the control height is set to the sum of all row
        ''' heights and gaps.
        ''' </summary>
        Private Sub AddCaptions()
            'Add input control
            capnos = Me.Application.Portal.Translation.CaptionNumbers
            m_CaptionCount = System.Math.Min(capnos.Length, 5)
            ReDim Preserve capnos(m_CaptionCount - 1)
            For i As Integer = 0 To capnos.GetUpperBound(0)
                AddControl("Caption" & Format(capnos(i), "00"), False)
            Next

            Dim H As Integer = 0
            For i As Integer = 0 To m_Controls.GetUpperBound(0)
                H += m_Controls(i).Control.Size.Height + m_DistanceVertical
            Next
            Size = New Size(Size.Width, H - m_DistanceVertical)
        End Sub

        ''' <summary>
        ''' Grows m_Controls by one entry and creates a string property, named from the control GUID
        ''' and the caption, plus an input control bound to it. Each control gets a fresh GUID name
        ''' so names stay unique. ChangeEveryKey is on by default, and the caller may turn it off.
        ''' </summary>
        Private Function AddControl(Caption As String, Enabled As Boolean) As ControlProp
            'Create control
            ReDim Preserve m_Controls(m_Controls.Length)
            With m_Controls(m_Controls.GetUpperBound(0))
                .Prop = New BusinessProperty("CaptionControl_" & GUID & "_" & Caption, BusinessProperty.BusinessPropertyDataTypeEnum.tString, Container.BusinessItem, Nothing, Infos.PropertyInfo.ContentType.ctNormal)
                .Control = CType(Me.Application.Controls.CreateInstance("InputControl", Me), InputControl)
                .Control.Name = "_" & System.Guid.NewGuid.ToString
                .Control.Enabled = Enabled
                .Control.CaptionKey = Caption
                .Control.SetProperty(.Prop)
                .Control.ContextHelpKey = Me.ContextHelpKey
                .Control.ChangeEveryKey = True
            End With

            'Arrange controls
            ArrangeControls()
            Return m_Controls(m_Controls.GetUpperBound(0))
        End Function

        ''' <summary>
        ''' Caption rows start at index 2, after the solution and key rows.
        ''' </summary>
        Private Sub ClearControls()
            For i As Integer = 0 To m_CaptionCount - 1
                m_Controls(i + 2).Prop.Value = ""
            Next
        End Sub

        ''' <summary>
        ''' Reads the caption columns for the translation's row, for example caption numbers 1 and 2
        ''' give the column list Translation_Caption01,Translation_Caption02. The values are written
        ''' into the caption rows, with RTF values turned into plain text through a RichTextBox and
        ''' any conversion failure shown as empty. A hidden translation locks the key input, and the
        ''' ID is recorded for the open button.
        ''' </summary>
        Private Sub UpdateControls(CacheItem As TranslationCache.TranslationCacheItem)
            Dim t As Tools.Table = Nothing
            Dim l As String = ""
            Dim i As Integer
            For i = 0 To m_CaptionCount - 1
                Dim s As String = "Translation_Caption" & Format(capnos(i), "00")
                If l <> "" Then
                    l &= ","
                End If
                l &= s
            Next
            If l <> "" Then
                ' A missing row leaves t as Nothing, so every caption row is set to an empty
                ' string.
                t = Me.Application.Portal.GetTableNoCacheUpdate("SELECT " & l & " FROM tbw2Translations WHERE Translation_ID=" & CStr(CacheItem.ID))
                If t.RowCount = 0 Then
                    t = Nothing
                End If
            End If
            m_InnerSolutionProp.ManagedValue = Me.Application.Portal.Cache.GetItemTextMedium(
                        Me.Application.Portal.GetItemIDbyGUID(Me.BusinessSolutionGUID))
            If CacheItem.TextFormat = TextFormatType.Rtf Then
                Dim t2 As New System.Windows.Forms.RichTextBox
                Try
                    For i = 0 To m_CaptionCount - 1
                        Dim s As String = ""
                        Try
                            If t IsNot Nothing AndAlso t.Columns("Translation_Caption" & Format(capnos(i), "00")) Then
                                ' The column is read by position i, which matches caption number i
                                ' because the SELECT lists the columns in capnos order.
                                s = CStr(t.GetValue(0, i))
                            End If
                            If s <> "" Then
                                t2.Rtf = s
                                s = t2.Text
                            End If
                        Catch
                            s = ""
                        End Try
                        m_Controls(i + 2).Prop.Value = s
                    Next
                Finally
                    t2.Dispose()
                End Try
            Else
                For i = 0 To m_CaptionCount - 1
                    Dim s As String = ""
                    If t IsNot Nothing AndAlso t.Columns("Translation_Caption" & Format(capnos(i), "00")) Then
                        s = CStr(t.GetValue(0, i))
                    End If
                    m_Controls(i + 2).Prop.Value = s
                Next
            End If
            If CacheItem.Hidden Then
                InnerKeyControl.Enabled = False
            Else
                InnerKeyControl.Enabled = Not m_Hidden
            End If
            m_TranslationID = CacheItem.ID
        End Sub
#End Region

    End Class
End Namespace
