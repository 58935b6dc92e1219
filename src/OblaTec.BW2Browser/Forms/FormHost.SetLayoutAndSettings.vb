' Reads a versioned binary layout stream into the host: form flags, sizes, button identifiers,
' container layouts and splitter options. It then runs its child controls through initialization,
' visibility processing and appearance, in that order. The host also keeps its own small
' per-control layout record, splitter and navigator user settings, first-focus selection, keyboard
' shortcuts and hotkey dispatch. Hotkeys that are not handled go up to the parent host or to the
' application. Several members walk up the chain of hosts through Container.BusinessItem.Host,
' either to find the enclosing form or to combine warning levels.
#Region "Imports"

Imports OblaTec.BW2Browser.AppClasses
Imports OblaTec.BW2Browser.BusinessObjects
Imports OblaTec.BW2Browser.Controls
Imports OblaTec.BW2Browser.Controls.Design
Imports OblaTec.BW2Browser.Enums
Imports OblaTec.BW2Browser.Skin
Imports System.IO
Imports OblaTec.BW2Browser.Communication

#End Region

Namespace Forms

    Partial Public Class FormHost
        Inherits Control
        Implements IScrollable

#Region "Layout"

        ''' <summary>
        ''' Field order in the stream is fixed and depends on m_LayoutVersion, so every read must
        ''' stay in this sequence or all later fields shift. m_SettingLayout stays True through
        ''' container loading, ResumeLayout and AfterSetLayout. m_LayoutReady becomes True only
        ''' after the first Paint, just before BusinessItem.CallOnLayout.
        ''' </summary>
        Protected Overridable Sub OnSetLayout(ByVal Reader As System.IO.BinaryReader)

            'clear toolbar, statusbar, startbar
            m_Toolbar.Clear(True)
            m_StartBar.Clear(True)
            m_StatusBar.Clear(True)

            m_SettingLayout = True
            m_LayoutReady = False

            'form properties
            m_LayoutVersion = Reader.ReadInt32()
            ' The style is read here but applied only at the end of the pattern check, and only
            ' when no pattern is loaded.
            Dim style As Integer
            style = Reader.ReadInt32()
            m_AllowMaximize = Reader.ReadBoolean()
            m_AllowMinimize = Reader.ReadBoolean()
            m_AllowHide = Reader.ReadBoolean()
            m_AllowSizeHorizontal = Reader.ReadBoolean()
            m_AllowSizeVertical = Reader.ReadBoolean()
            m_ShowToolBar = Reader.ReadBoolean()
            m_ShowMenu = Reader.ReadBoolean()
            m_ShowStatusBar = Reader.ReadBoolean()
            ' Versions 18 and later carry an extra boolean that is read and discarded, which keeps
            ' the following fields aligned.
            If m_LayoutVersion > 17 Then Reader.ReadBoolean()
            If m_LayoutVersion > 15 Then
                ' Versions 16 and later store the action history bar flag as a byte, and any
                ' nonzero value means visible. The bar itself is updated near the end of the
                ' method.
                m_ActionHistoryBarVisible = (Reader.ReadByte <> 0)
            End If
            Dim nextDim As Integer
            Dim strButtonOK As String
            Dim strButtonCancel As String
            Dim strButtonNone As String
            Dim HotKeys() As String

            ' Layouts older than version 13 hold 100 hotkey strings. They are read into a local
            ' array only to advance the reader. From version 13 on, a single caption key takes
            ' their place.
            If m_LayoutVersion < 13 Then
                ReDim HotKeys(99)
                For nextDim = 0 To 99
                    HotKeys(nextDim) = Reader.ReadString
                Next
            Else
                m_CaptionKey = Reader.ReadString
            End If
            ' Width is read before height because Visual Basic evaluates arguments left to right.
            m_FormSize = New System.Drawing.Size(Reader.ReadInt32, Reader.ReadInt32)
            ' The minimum size exists only from version 12 on. For older layouts m_FormMinSize
            ' keeps its previous value.
            If m_LayoutVersion > 11 Then
                m_FormMinSize = New System.Drawing.Size(Reader.ReadInt32, Reader.ReadInt32)
            End If
            ' The OK, Cancel and None button GUIDs exist only from version 14 on. They are matched
            ' against control GUIDs in the first initialization pass below.
            If m_LayoutVersion > 13 Then
                strButtonOK = Reader.ReadString
                strButtonCancel = Reader.ReadString
                strButtonNone = Reader.ReadString
            End If

            m_Toolbar.Visible = ShowToolBar
            m_StatusBar.Visible = ShowStatusBar

            ' Resizes with the current position and size after the toolbar and status bar
            ' visibility has changed. This happens before any container layout is read.
            OnResize(Position, Size)

            ' When the pattern flag is set, a pattern name replaces the style and container data.
            ' The style read earlier is then not assigned.
            Dim LoadPattern As Boolean = Reader.ReadBoolean
            ' Layout of the container box stays suspended while containers are loaded and
            ' arranged. It is resumed after Refresh.
            Container.Box.SuspendLayout()
            If LoadPattern Then
                Dim strPattern As String = Reader.ReadString
                Me.LoadPattern(strPattern)
            Else
                Me.Style = style

                ' Chain style reads one stream for the chain containers. Styles 1 to 8 read one
                ' stream per entry of m_Containers, in array order. Any other style reads no
                ' container data.
                If m_Style = FormHostStyle.Chain Then
                    m_ChainContainers.SetLayoutStream(Reader)
                    m_ChainContainers.Arrange()
                ElseIf m_Style > 0 AndAlso m_Style < 9 Then
                    Dim loopCount As Integer = m_Containers.GetUpperBound(0)
                    For nextDim = 0 To loopCount
                        m_Containers(nextDim).SetLayoutStream(Reader)
                    Next
                End If
            End If


            ' The navigator flag exists from version 17 on. Older layouts never show the
            ' navigator.
            If m_LayoutVersion >= 17 Then
                m_ShowNavigator = Reader.ReadBoolean
            Else
                m_ShowNavigator = False
            End If

            ' From version 19 on, both splitter directions start with Move only. Four booleans
            ' then add features in this order: vertical Minimize, horizontal Minimize, vertical
            ' Maximize, horizontal Maximize. For example, True, False, False, True gives vertical
            ' Move|Minimize and horizontal Move|Maximize.
            If m_LayoutVersion >= 19 Then
                m_Layout_AllowedVerticalSplitterFeature = SplitterFeature.Move
                m_Layout_AllowedHorizontalSplitterFeature = SplitterFeature.Move
                m_Current_AllowedVerticalSplitterFeature = SplitterFeature.Move
                m_Current_AllowedHorizontalSplitterFeature = SplitterFeature.Move
                If Reader.ReadBoolean Then m_Layout_AllowedVerticalSplitterFeature = (m_Layout_AllowedVerticalSplitterFeature Or SplitterFeature.Minimize)
                If Reader.ReadBoolean Then m_Layout_AllowedHorizontalSplitterFeature = (m_Layout_AllowedHorizontalSplitterFeature Or SplitterFeature.Minimize)
                If Reader.ReadBoolean Then m_Layout_AllowedVerticalSplitterFeature = (m_Layout_AllowedVerticalSplitterFeature Or SplitterFeature.Maximize)
                If Reader.ReadBoolean Then m_Layout_AllowedHorizontalSplitterFeature = (m_Layout_AllowedHorizontalSplitterFeature Or SplitterFeature.Maximize)

                ' The current features start equal to the layout's, and both splitters return to
                ' the Normal state.
                m_Current_AllowedVerticalSplitterFeature = m_Layout_AllowedVerticalSplitterFeature
                m_Current_AllowedHorizontalSplitterFeature = m_Layout_AllowedHorizontalSplitterFeature
                CurrentSplitterState(SplitterDirection.Horizontal) = SplitterState.Normal
                CurrentSplitterState(SplitterDirection.Vertical) = SplitterState.Normal
            End If

            ' The navigator width comes from the user settings. A stored 0 is treated as unset and
            ' becomes 200. The width becomes the left offset only when Navigator.Visible was saved
            ' as True.
            If ShowNavigator AndAlso BusinessItem IsNot Nothing Then
                m_ObjectLeftOffset = ControlDataProvider.UserSettings.GetInteger("Navigator.Width")
                If m_ObjectLeftOffset = 0 Then
                    m_ObjectLeftOffset = 200
                End If
                If ControlDataProvider.UserSettings.GetBoolean("Navigator.Visible") Then
                    m_LeftOffset = m_ObjectLeftOffset
                End If
            End If
            ' Calls the outer resize handler directly so that the offsets just computed are
            ' applied.
            m_Outer_Resize(m_Outer, Nothing)

            ' Heights are recomputed both before and after Arrange.
            If Me.m_ChainContainers IsNot Nothing Then
                m_ChainContainers.RecomputeHeights()
                m_ChainContainers.Arrange()
                m_ChainContainers.RecomputeHeights()
            End If

            Refresh()

            Container.Box.ResumeLayout()

            ' The business item is told the layout is set while m_SettingLayout is still True.
            m_BusinessItem.AfterSetLayout()

            ' The flag is cleared before the inner resize handler runs.
            m_SettingLayout = False
            m_Inner_Resize(m_Inner, New EventArgs)

            'set controls instances
            Dim HostControls As New Hashtable
            Dim nextControl As KeyValuePair(Of String, Object)

            ' First pass over all named controls. It resolves the OK, Cancel and None buttons by
            ' GUID, but only for controls that are IButton, and the first matching branch wins. It
            ' marks each control as initializing and calls HostInit. It also collects nested
            ' FormHosts for the ID-source check further down.
            For Each nextControl In m_ControlNames
                Dim ctrl As Control
                If TypeOf nextControl.Value Is Control Then
                    ctrl = CType(nextControl.Value, Control)
                    If ctrl.GUID = strButtonOK AndAlso TypeOf ctrl Is IButton Then
                        m_ButtonOK = ctrl
                    ElseIf ctrl.GUID = strButtonCancel AndAlso TypeOf ctrl Is IButton Then
                        m_ButtonCancel = ctrl
                    ElseIf ctrl.GUID = strButtonNone AndAlso TypeOf ctrl Is IButton Then
                        m_ButtonNone = ctrl
                    End If
                    ctrl.m_Initializing = True
                    ctrl.HostInit()
                    If TypeOf nextControl.Value Is FormHost Then
                        HostControls.Add(nextControl.Value, nextControl.Value)
                    End If
                End If
            Next

            ' Browse layouts get AfterLayout only after every child has run HostInit.
            If TypeOf Me.m_BusinessItem Is BrowseLayoutItem Then
                Dim browseItem As BrowseLayoutItem = CType(Me.m_BusinessItem, BrowseLayoutItem)
                browseItem.AfterLayout()
            End If

            Dim dentry As System.Collections.DictionaryEntry
            Dim nextHost As FormHost

            ' Second pass: visibility is processed only after every control has been initialized.
            ' Each control is flagged as initializing again.
            For Each nextControl In Me.m_ControlNames
                If TypeOf nextControl.Value Is Control Then
                    Dim ctrl As Control = CType(nextControl.Value, Control)
                    ctrl.m_Initializing = True
                    ctrl.CallBeforeProcessVisibility()
                    ctrl.ProcessVisibility()
                End If
            Next

            ' A nested host whose source control reports a nonzero selection gets the
            ' selection-changed handler called directly. This happens when its business item is
            ' missing or when neither the item ID nor the business object ID equals that
            ' selection. For example, with selection 42 and both IDs 7 the handler runs. With
            ' business object ID 42 it is skipped.
            For Each dentry In HostControls
                nextHost = CType(dentry.Value, FormHost)
                If nextHost.m_IDSourceControl IsNot Nothing _
                AndAlso nextHost.m_IDSourceControl.SelectedItemID <> 0 Then
                    If nextHost.BusinessItem Is Nothing OrElse _
                    (nextHost.BusinessItem.ID <> nextHost.m_IDSourceControl.SelectedItemID AndAlso _
                    nextHost.BusinessItem.BusinessObject.ID <> nextHost.m_IDSourceControl.SelectedItemID) Then
                        nextHost.m_IDSourceControl_SelectedItemIDChanged(nextHost.m_IDSourceControl, nextHost.m_IDSourceControl.SelectedItemID)
                    End If
                End If
            Next

            m_ActionHistoryBar.Visible = m_ActionHistoryBarVisible
            If m_ActionHistoryBarVisible Then
                m_ActionHistoryBar.GetItems()
            End If
            ' Chain style makes sure a Navigator menu entry exists. The entry is checked when a
            ' left offset is in effect.
            If m_Style = FormHostStyle.Chain Then
                If Not m_MyMenu.KeyExists("Navigator") Then
                    m_MyMenu.Add("Navigator", "Navigator", "ContainerExpanded", "")
                End If
                m_MyMenu.Item("Navigator").Checked = (m_LeftOffset > 0)
            End If

            m_Toolbar.Refresh()
            m_ActionHistoryBar.Refresh()

            Paint()

            ' m_LayoutReady is set after painting and before the business item's layout callback.
            m_LayoutReady = True

            BusinessItem.CallOnLayout()

            If ShowStatusBar Then FillStatusBar()

            ' Last pass: each control leaves the initializing state. Controls flagged
            ' m_InitializingVisible now receive CallAppears, after the layout is ready.
            Dim nextchildControl As Control
            For Each nextchildControl In GetControls()
                nextchildControl.m_Initializing = False
                If nextchildControl.m_InitializingVisible Then
                    nextchildControl.CallAppears()
                End If
            Next

            ' Listeners get OnLayoutComplete first, and then the page counts are collected and
            ' updated.
            RaiseEvent ControlEvent(Me, New ControlEventArg("OnLayoutComplete", Nothing))
            CollectPageCounts()
            UpdatePageCountsByControl(Nothing, Nothing)

        End Sub

        'Need to save layout in a static model: in the case of Browse layout (if not FormHost layout has to be actually saved)
        Friend Shared Sub SaveLayout()
            ' Iterates the shared m_HostsToEdit dictionary. Each value is cast to FormHost and its
            ' business item is asked to save its layout.
            Dim DictEntry As System.Collections.DictionaryEntry
            For Each DictEntry In m_HostsToEdit
                CType(DictEntry.Value, FormHost).BusinessItem.SaveLayout()
            Next
        End Sub

        ''' <summary>
        ''' Writes format version 3. The fields are: the ID source control GUID ("" when there is
        ''' none), the source type byte, the optional toolbar and optional status bar flags as
        ''' bytes, a padding byte, and the static item GUID string. OnSetLayoutStream must read them
        ''' in the same order.
        ''' </summary>
        Protected Overrides Sub OnGetLayoutStream(ByRef Writer As System.IO.BinaryWriter)
            Writer.Write(3)
            If m_IDSourceControl IsNot Nothing Then
                Writer.Write(m_IDSourceControl.GUID)
            Else
                Writer.Write("")
            End If
            Writer.Write(CByte(m_IDSourceType))

            'V1
            Writer.Write(CByte(m_ShowOptionalToolBar))
            ' CByte of a Boolean yields a nonzero byte for True. The reader treats any nonzero
            ' byte as True.
            Writer.Write(CByte(m_ShowOptionalStatusBar))
            Writer.Write(CByte(0)) 'empty byte since v2

            'V3
            If m_StaticItemGUID Is Nothing Then
                Writer.Write("")
            Else
                Writer.Write(m_StaticItemGUID)
            End If

        End Sub

        ''' <summary>
        ''' Reads the record written by OnGetLayoutStream. Each group of fields is read only when
        ''' the stored version includes it: the source type from version 1, the bar flags and
        ''' padding byte from version 2, and the static GUID from version 3. A base stream shorter
        ''' than 4 bytes leaves every field unchanged.
        ''' </summary>
        Protected Overrides Sub OnSetLayoutStream(ByRef Reader As System.IO.BinaryReader)
            If Reader.BaseStream.Length >= 4 Then
                Dim Version As Int32
                Version = Reader.ReadInt32()
                m_IDSourceGUID = Reader.ReadString()
                If Version > 0 Then m_IDSourceType = CType(Reader.ReadByte(), IDSourceType)

                'V1
                If Version > 1 Then
                    m_ShowOptionalToolBar = (Reader.ReadByte <> 0)
                    m_ShowOptionalStatusBar = (Reader.ReadByte <> 0)
                    Reader.ReadByte()
                End If
                If Version > 2 Then
                    m_StaticItemGUID = Reader.ReadString
                End If

            End If
        End Sub

        ''' <summary>
        ''' Child visibility is processed before the outer panel is hidden.
        ''' </summary>
        Protected Overrides Sub OnDisappear()
            VisibilityToProcess()
            m_Outer.Visible = False
        End Sub

        ''' <summary>
        ''' A static item is created or opened only on the first appearance, or when the host still
        ''' has no business item. InitHost(True) is the only call path that evaluates the static
        ''' branch.
        ''' </summary>
        Protected Overrides Sub OnAppear(ByVal FirstTime As Boolean)

            If FirstTime OrElse BusinessItem Is Nothing Then InitHost(True)

            VisibilityToProcess()

            ' The outer panel follows the host's Visible flag after child visibility has been
            ' processed.
            If Visible Then
                m_Outer.Visible = True
            Else
                m_Outer.Visible = False
            End If

        End Sub

        ''' <summary>
        ''' Asks every named child control to process its visibility again. It returns at once on a
        ''' disposed host.
        ''' </summary>
        Private Sub VisibilityToProcess()
            If Disposed Then Exit Sub
            Dim nextControl As KeyValuePair(Of String, Object)

            For Each nextControl In Me.m_ControlNames
                If TypeOf nextControl.Value Is Control Then
                    Dim ctrl As Control = CType(nextControl.Value, Control)
                    ctrl.ProcessVisibility()
                End If
            Next

        End Sub

        ''' <summary>
        ''' Stores a one-time control name that the next SetFirstFocus call tries first.
        ''' </summary>
        Public Sub SetDefaultFocusControl(ByVal controlName As String)
            m_setFocusControl = controlName
        End Sub

        ''' <summary>
        ''' The stored name is cleared only when a control with that name exists and receives focus.
        ''' Otherwise it stays pending and the automatic search runs. In the search, the winner is
        ''' the focus-enabled, tab-stop control with the lowest TabIndex; for example, tab indexes
        ''' 5, 2 and 9 select 2. Any exception during the search is swallowed, so focus may simply
        ''' stay unchanged.
        ''' </summary>
        Public Sub SetFirstFocus(Optional NoTabStop As Boolean = False)
            If m_setFocusControl <> "" Then
                Dim ctrl As Control = Me(m_setFocusControl)
                If ctrl IsNot Nothing Then
                    ctrl.SetFocus()
                    m_setFocusControl = ""
                    Exit Sub
                End If
            End If

            Try

                Dim Control2set As Control

                ' In chain style, collapsed containers are skipped, and the search stops at the
                ' first expanded container that yields a candidate.
                If m_Style = FormHostStyle.Chain Then
                    Dim nextContainer As Container = m_ChainContainers.GetFirstPossible
                    Dim IDX As Integer
                    Dim TabIndex As Integer = Integer.MaxValue
                    While nextContainer IsNot Nothing
                        While nextContainer IsNot Nothing AndAlso Not nextContainer.Expanded
                            nextContainer = nextContainer.GetNextPossible
                        End While

                        If Not nextContainer Is Nothing Then
                            If nextContainer.ControlCount > 0 Then
                                For IDX = 0 To nextContainer.ControlCount - 1
                                    If nextContainer.Control(IDX).FocusEnabled AndAlso _
                                        nextContainer.Control(IDX).TabStop AndAlso _
                                        nextContainer.Control(IDX).TabIndex < TabIndex Then
                                        Control2set = nextContainer.Control(IDX)
                                        TabIndex = Control2set.TabIndex
                                    End If
                                Next
                            End If
                        End If
                        If Control2set IsNot Nothing Then Exit While
                        If nextContainer IsNot Nothing Then
                            nextContainer = nextContainer.GetNextPossible
                        End If
                    End While
                    If Control2set IsNot Nothing Then
                        Control2set.SetFocus()
                    End If
                Else
                    ' For other styles, each container is searched in turn. If no ordinary control
                    ' qualifies, the nested FormHost with the lowest TabIndex is asked to set its
                    ' own first focus. As a last resort, the only control of a sole container
                    ' receives focus.
                    Dim nextContainer As ControlContainer
                    For Each nextContainer In Me.m_Containers
                        If Not nextContainer Is Nothing AndAlso nextContainer.ControlCount > 0 Then
                            Dim IDX As Integer
                            Dim TabIndex As Integer = Integer.MaxValue
                            For IDX = 0 To nextContainer.ControlCount - 1
                                If nextContainer.Control(IDX).FocusEnabled AndAlso _
                                    nextContainer.Control(IDX).TabStop AndAlso _
                                    nextContainer.Control(IDX).TabIndex < TabIndex Then
                                    Control2set = nextContainer.Control(IDX)
                                    TabIndex = Control2set.TabIndex
                                End If
                            Next
                            If Control2set Is Nothing Then
                                For IDX = 0 To nextContainer.ControlCount - 1
                                    If TypeOf nextContainer.Control(IDX) Is FormHost AndAlso _
                                        nextContainer.Control(IDX).TabIndex < TabIndex Then
                                        Control2set = nextContainer.Control(IDX)
                                        TabIndex = Control2set.TabIndex
                                    End If
                                Next
                                If Control2set IsNot Nothing Then
                                    CType(Control2set, FormHost).SetFirstFocus(False)
                                    Exit For
                                End If
                            End If
                            If Control2set Is Nothing AndAlso Me.m_Containers.Length = 1 _
                            AndAlso nextContainer.ControlCount = 1 Then
                                Control2set = nextContainer(0)
                            End If

                            If Control2set IsNot Nothing Then
                                Control2set.SetFocus()
                                Exit For
                            End If
                        End If
                    Next

                End If

            Catch ex As Exception
            End Try
        End Sub

        ''' <summary>
        ''' Focus that reaches the host is passed to the inner panel.
        ''' </summary>
        Protected Overrides Sub OnGotFocus()
            m_Inner.Focus()
        End Sub

        ''' <summary>
        ''' Losing focus is handled the same way as the mouse leaving the host.
        ''' </summary>
        Protected Overrides Sub OnLostFocus()
            OnMouseLeave()
        End Sub


        ''' <summary>
        ''' With EvalStatic False the static item branch does nothing. Host initialization therefore
        ''' only resolves the ID source control.
        ''' </summary>
        Protected Overrides Sub OnHostInit()
            InitHost(False)
        End Sub

        ''' <summary>
        ''' When a static item GUID is set and EvalStatic is True, the item is created or opened
        ''' according to m_IDSourceType. Otherwise, when an ID source GUID is set, the matching
        ''' control is looked up among the parent host's named controls, and the first match is
        ''' kept.
        ''' </summary>
        Protected Sub InitHost(ByVal EvalStatic As Boolean)
            If m_StaticItemGUID <> "" Then

                Dim bIs As BusinessItem
                Dim ex As Exception

                ' The compound condition holds exactly when EvalStatic is True.
                If EvalStatic AndAlso (m_IDSourceType <> IDSourceType.Open AndAlso m_IDSourceType <> IDSourceType.CreateElseOpen OrElse EvalStatic) Then
                    Try
                        If m_IDSourceType = IDSourceType.Create OrElse m_IDSourceType = IDSourceType.CreateElseOpen Then
                            bIs = Container.BusinessItem.CreateItem(m_StaticItemGUID, False)
                        ElseIf m_IDSourceType = IDSourceType.BrowseLayout Then
                            ' BrowseLayout sources are rejected. The exception is captured like
                            ' any other failure and reported to the user below.
                            Throw New ArgumentException("BrowseLayout not allowed here.")
                        ElseIf m_IDSourceType = IDSourceType.Open Then
                            bIs = Container.BusinessItem.OpenItem(m_StaticItemGUID)
                        End If
                    Catch xcp As Exception
                        ex = xcp
                    End Try

                    ' For CreateElseOpen, a failed or empty create falls back to opening the item.
                    ' Errors from this second attempt are ignored.
                    If bIs Is Nothing AndAlso m_IDSourceType = IDSourceType.CreateElseOpen Then
                        Try
                            bIs = Container.BusinessItem.OpenItem(m_StaticItemGUID)
                        Catch xcp As Exception

                        End Try
                    End If

                    ' The user sees the first captured error only when no item could be obtained.
                    ' The message includes the GUID and the error text.
                    If bIs Is Nothing AndAlso ex IsNot Nothing Then
                        Container.BusinessItem.ExecuteAsInteractive(Of IInteractive)(Sub(host As IInteractive) host.ConfirmOKOnly(ex, Application.GetTranslation("Unable to create or open item {0}. Cause: {1}", Me, m_StaticItemGUID, ex.Message), ""), Me)
                    End If

                    If Not bIs Is Nothing Then
                        Try
                            ' If showing the item in this host fails, the error is traced and the
                            ' item is closed. Errors from closing are ignored.
                            bIs.Show(Me)
                        Catch ex2 As Exception
                            TraceError(ex2)
                            Try
                                bIs.Close()
                            Catch : End Try
                        End Try

                    End If

                End If

            ElseIf m_IDSourceGUID <> "" Then
                Dim pair As KeyValuePair(Of String, Object)

                For Each pair In Me.Container.Host.ControlNames
                    If TypeOf pair.Value Is Control _
                    AndAlso CType(pair.Value, Control).GUID = m_IDSourceGUID Then
                        Me.m_IDSourceControl = CType(pair.Value, Control)
                        Exit Sub
                    End If
                Next

            End If

        End Sub


        ''' <summary>
        ''' Settings are saved only for a business item that is not a login item, has a valid
        ''' definition and has a nonzero business object ID. The "Int" blob holds six Int32 values:
        ''' splitter X, splitter Y, horizontal restore X, horizontal state, vertical restore Y and
        ''' vertical state. LoadSettings reads them back in this order.
        ''' </summary>
        Private Sub SaveSettings()


            If Not TypeOf m_BusinessItem Is LoginItem AndAlso Not m_BusinessItem Is Nothing AndAlso Not m_BusinessItem.m_InvalidDefinition AndAlso m_BusinessItem.BusinessObject.ID <> 0 Then

                Dim sms As New MemoryStream
                Dim sbw As New BinaryWriter(sms)

                sbw.Write(m_SplitterPosX)
                sbw.Write(m_SplitterPosY)
                sbw.Write(m_HorizontalSplitterRestorePosX)
                sbw.Write(CInt(m_HorizontalSplitterState))
                sbw.Write(m_VerticalSplitterRestorePosY)
                sbw.Write(CInt(m_VerticalSplitterState))

                UserSettings.SetValue("Int", sms.ToArray)
                sbw.Close() : sms.Close()
                Try
                    ' Navigator and preview settings are stored under separate keys, and failures
                    ' here are ignored. The subclass hook runs afterwards.
                    ControlDataProvider.UserSettings.SetValue("Navigator.Visible", m_LeftOffset > 0)
                    ControlDataProvider.UserSettings.SetValue("Navigator.Width", m_ObjectLeftOffset)
                    ControlDataProvider.UserSettings.SetValue("Preview.Visible", m_RightOffset > 0)
                Catch : End Try

                OnSaveSettings()

            End If

        End Sub


        Protected Overridable Sub OnSaveSettings()
            'Format is up to you
        End Sub

        Protected Overridable Sub OnLoadSettings()
            'Format is up to you
        End Sub

        ''' <summary>
        ''' The first two values are always read. The remaining pairs are read only when the blob is
        ''' longer than 8 bytes, which is the size of those first two Int32 values. Each pair has
        ''' its own Try, so a 16-byte blob restores the horizontal pair and keeps the old vertical
        ''' values. A stored state of 0 becomes Normal.
        ''' </summary>
        Private Sub LoadSettings()
            If m_BusinessItem IsNot Nothing AndAlso Not TypeOf m_BusinessItem Is LoginItem Then
                Dim B As Byte() = UserSettings.GetBytes("Int")

                ' The saved flag is reset on every load, even when no bytes are stored.
                m_UserSettingsSaved = False
                If Not B Is Nothing Then
                    Dim sms As New MemoryStream(B)
                    Dim sbr As New BinaryReader(sms)
                    m_SplitterPosX = sbr.ReadInt32()
                    m_SplitterPosY = sbr.ReadInt32()
                    If B.Length > 8 Then
                        Try
                            m_HorizontalSplitterRestorePosX = sbr.ReadInt32
                            m_HorizontalSplitterState = CType(sbr.ReadInt32, SplitterState)
                            If m_HorizontalSplitterState = 0 Then m_HorizontalSplitterState = SplitterState.Normal
                        Catch ex As Exception
                        End Try
                        Try
                            m_VerticalSplitterRestorePosY = sbr.ReadInt32
                            m_VerticalSplitterState = CType(sbr.ReadInt32, SplitterState)
                            If m_VerticalSplitterState = 0 Then m_VerticalSplitterState = SplitterState.Normal
                        Catch ex As Exception
                        End Try
                    End If
                    sbr.Close() : sms.Close()
                    ' The restored states are applied and the panes are arranged only when a blob
                    ' existed. OnLoadSettings runs either way.
                    CurrentSplitterState(SplitterDirection.Horizontal) = m_HorizontalSplitterState
                    CurrentSplitterState(SplitterDirection.Vertical) = m_VerticalSplitterState
                    Arrange()
                End If

                OnLoadSettings()

            End If
        End Sub

        Protected Overrides ReadOnly Property UserSettings As IUserSetting
            Get
                Return ControlDataProvider.UserSettings
            End Get
        End Property

        ''' <summary>
        ''' Base settings load first, then this host's splitter and navigator values.
        ''' </summary>
        Protected Overrides Sub OnLoadUserSettings()
            MyBase.OnLoadUserSettings()
            LoadSettings()
        End Sub

        Protected Overrides Sub OnSaveUserSettings()
            WriteUserSettings()
        End Sub

        ''' <summary>
        ''' Keys are handled only in edit mode and only without Alt. With Ctrl held, C, V and X
        ''' copy, paste and cut. Without Ctrl, Up and Down call ToGroupUpper with the small or large
        ''' control distance when the selection is a Control, and Delete removes the selection.
        ''' </summary>
        Protected Overrides Sub OnKeyDown(ByVal KeyCode As Integer, ByVal ControlPressed As Boolean, ByVal ShiftPressed As Boolean, ByVal AltPressed As Boolean)
            If EditMode AndAlso Not AltPressed Then
                If ControlPressed Then
                    Select Case KeyCode
                        Case Keys.C : Copy()
                        Case Keys.V : Paste()
                        Case Keys.X : Cut()
                    End Select

                Else

                    Select Case KeyCode
                        Case Keys.Up
                            If TypeOf SelectedControl Is Control Then
                                EditLayoutBusinessItem.ToGroupUpper(Forms.Control.m_SmallControlDistance)
                            End If

                        Case Keys.Down
                            If TypeOf SelectedControl Is Control Then
                                EditLayoutBusinessItem.ToGroupUpper(Forms.Control.m_LargeControlDistance)
                            End If
                        Case Keys.Delete
                            Delete()
                    End Select

                End If
            End If
        End Sub

        ''' <summary>
        ''' Returns True when the key was consumed. Any path without a Return gives the Boolean
        ''' default, False. Enter clicks the OK button. Escape first calls the cancel handler and
        ''' then clicks the Cancel button.
        ''' </summary>
        Protected Overrides Function OnKeyUp(ByVal KeyCode As Integer, ByVal ControlPressed As Boolean, ByVal ShiftPressed As Boolean, ByVal AltPressed As Boolean) As Boolean

            If KeyCode = Keys.Enter AndAlso Not m_ButtonOK Is Nothing Then
                CType(m_ButtonOK, BW2Browser.Controls.Button).DoClick()
                Return True

            ElseIf KeyCode = Keys.Escape AndAlso Not m_ButtonCancel Is Nothing Then
                m_ButtonCancel_Click(m_ButtonCancel)
                CType(m_ButtonCancel, Button).DoClick()
                Return True

            ElseIf KeyCode = Keys.S OrElse KeyCode = Keys.N Then
                ' Ctrl+S or Ctrl+N saves only when the business item exists, is not read-only, has
                ' a valid definition and a non-empty Tables value.
                If ControlPressed AndAlso Not BusinessItem Is Nothing _
                AndAlso Not BusinessItem.ReadOnly AndAlso BusinessItem.m_InvalidDefinition = False _
                AndAlso BusinessItem.BusinessObject.Tables <> "" Then

                    Dim app As Application = Me.Application
                    app.Hourglass()
                    Try
                        ' A plain host, or the application's start item, always uses Save. In an
                        ' ExtendedFormHost, Ctrl+N runs SaveAndNew, Ctrl+Shift+S runs SaveAndClose
                        ' and Ctrl+S runs Save. The hourglass is ended in Finally even if the save
                        ' throws.
                        If Not TypeOf Me Is ExtendedFormHost OrElse Me.Application.m_StartItem Is BusinessItem Then
                            ClickSaveButton("Save", True)
                        ElseIf KeyCode = Keys.N Then
                            ClickSaveButton("SaveAndNew", False)
                        ElseIf ShiftPressed Then
                            ClickSaveButton("SaveAndClose", False)
                        Else
                            ClickSaveButton("Save", True)
                        End If
                        Return True

                    Finally
                        app.EndHourglass()
                    End Try
                End If
            End If
        End Function

        ''' <summary>
        ''' The menu click runs inside ExecuteAsInteractive on the business item, with this host
        ''' passed along. Only Save is called with returnFocus True.
        ''' </summary>
        Private Sub ClickSaveButton(ByVal menuName As String, ByVal returnFocus As Boolean)
            Me.BusinessItem.ExecuteAsInteractive(Of IInteractive)(Sub(host As IInteractive) ClickMenu(menuName, returnFocus), Me)
        End Sub

        ''' <summary>
        ''' Listeners get the first chance through a CheckHotKey event carrying the key, the
        ''' modifiers and the shortcut string. Named controls come next, then containers and then
        ''' each container page, and the first match wins. An unmatched key goes to the parent host,
        ''' or to the application when there is no parent host. A host without a container returns
        ''' False.
        ''' </summary>
        Public Function CheckHotKey(ByVal k As Keys, ByVal CtrlPressed As Boolean, ByVal ShiftPressed As Boolean, ByVal AltPressed As Boolean) As Boolean

            Dim ea As New ControlEventArg("CheckHotKey", Nothing)
            ea("Key") = k
            ea("Control") = CtrlPressed
            ea("Alt") = AltPressed
            ea("Shift") = ShiftPressed
            Dim HotKey As New HotKey(k, CtrlPressed, ShiftPressed, AltPressed)
            ea("Shortcut") = HotKey.GetString
            ContainersControlEvent(Me, ea)
            If ea.Handled Then Return True

            Dim nextControl As KeyValuePair(Of String, Object)

            For Each nextControl In Me.m_ControlNames
                If TypeOf nextControl.Value Is Control Then
                    Dim ctrl As Control = CType(nextControl.Value, Control)
                    If ctrl.HotKey.CheckMatch(k, CtrlPressed, ShiftPressed, AltPressed) Then
                        ctrl.HotKeyPressed()
                        Return True
                    End If
                ElseIf TypeOf nextControl.Value Is Container Then
                    Dim nextContainer As Container = CType(nextControl.Value, Container)
                    If nextContainer.HotKey.CheckMatch(k, CtrlPressed, ShiftPressed, AltPressed) Then
                        nextContainer.HotKeyPressed()
                        Return True
                    Else
                        Dim Index As Integer
                        ' Page hotkeys are checked for indexes 0 to m_PageCount - 1. Empty slots
                        ' are skipped.
                        For Index = 0 To nextContainer.m_PageCount - 1
                            If Not nextContainer.m_PageHotKeys(Index) Is Nothing _
                            AndAlso nextContainer.m_PageHotKeys(Index).CheckMatch(k, CtrlPressed, ShiftPressed, AltPressed) Then
                                nextContainer.PageHotKeyPressed(Index)
                                Return True
                            End If
                        Next
                    End If
                End If
            Next

            If Me.Container IsNot Nothing AndAlso Me.Container.Host IsNot Nothing Then
                Return Me.Container.Host.CheckHotKey(k, CtrlPressed, ShiftPressed, AltPressed)
            ElseIf Me.Container IsNot Nothing AndAlso Me.Container.App IsNot Nothing Then
                Return Me.Container.App.CheckHotKey(k, CtrlPressed, ShiftPressed, AltPressed)
            End If
        End Function
        ''' <summary>
        ''' A hotkey aimed at the host itself moves focus to its first focusable control.
        ''' </summary>
        Protected Overrides Sub OnHotKeyPressed()
            SetFirstFocus()
        End Sub
        ''' <summary>
        ''' Shared across all hosts, so only one mouse-over control is tracked at a time.
        ''' </summary>
        Public Shared Sub SetMouseOverControl(ByVal c As Control)
            m_MouseOverControl = c
        End Sub

        ''' <summary>
        ''' The inner panel moves up by the scroll value; for example, a value of 120 puts its top
        ''' at -120. Both panels are then invalidated. Scroll events reuse the same handler.
        ''' </summary>
        Private Sub m_ScrollV_Change() Handles m_ScrollV.Change
            m_Inner.Top = m_ScrollV.Value * -1
            If Not m_Inner Is Nothing Then
                m_Inner.Invalidate()
            End If
            If Not m_Outer Is Nothing Then
                m_Outer.Invalidate()
            End If
        End Sub
        Private Sub m_ScrollV_Scroll() Handles m_ScrollV.Scroll
            m_ScrollV_Change()
        End Sub

        Public ReadOnly Property ScrollV As BW2Browser.Controls.ScrollBar Implements IScrollable.ScrollV
            Get
                Return m_ScrollV
            End Get
        End Property

        ''' <summary>
        ''' Always Nothing, because the host exposes only a vertical scroll bar.
        ''' </summary>
        Public ReadOnly Property ScrollH As BW2Browser.Controls.ScrollBar Implements IScrollable.ScrollH
            Get
                Return Nothing
            End Get
        End Property


        ''' <summary>
        ''' The effective level is the larger of the host's own level and its parent host's
        ''' effective level, so it is the maximum along the chain. Under On Error Resume Next, a
        ''' failure while reading the parent leaves the parent's share at 0. For example, own level
        ''' 1 and parent level 3 give 3. The setter stores only the host's own level and refreshes
        ''' the host and its children only when that level changes.
        ''' </summary>
        Public Property WarningLevel As Integer
            Get
                On Error Resume Next
                Dim hostWarningLevel As Integer
                If Container IsNot Nothing AndAlso Container.Host IsNot Nothing Then
                    hostWarningLevel = Container.Host.WarningLevel
                End If
                Return Math.Max(m_WarningLevel, hostWarningLevel)
            End Get
            Set(value As Integer)
                If value <> m_WarningLevel Then
                    m_WarningLevel = value
                    Refresh()
                    RefreshChildren()
                End If
            End Set
        End Property

        ''' <summary>
        ''' Walks up through each container's business item host until it reaches an
        ''' ExtendedFormHost and returns that host's form. The walk stops with no result when a host
        ''' is its own container's business item host. In that case the form is looked up from the
        ''' container box, and the result is Nothing when there is no box.
        ''' </summary>
        Public ReadOnly Property GetForm As Form
            Get
                Dim Host As FormHost = Me
                While Not Host Is Nothing AndAlso Not TypeOf Host Is ExtendedFormHost
                    If Host.Equals(Host.Container.BusinessItem.Host) Then
                        Host = Nothing
                    Else
                        Host = Host.Container.BusinessItem.Host
                    End If
                End While
                If Host IsNot Nothing Then
                    Return CType(Host, ExtendedFormHost).m_Form
                Else
                    Return Me.Container.Box?.FindForm()
                End If

            End Get
        End Property

        ''' <summary>
        ''' Uses the same upward walk as GetForm. It returns Nothing when no ExtendedFormHost is
        ''' found.
        ''' </summary>
        Public ReadOnly Property GetFormHost As ExtendedFormHost
            Get
                Dim Host As FormHost = Me

                While Not Host Is Nothing AndAlso Not TypeOf Host Is ExtendedFormHost
                    If Host.Equals(Host.Container.BusinessItem.Host) Then
                        Host = Nothing
                    Else
                        Host = Host.Container.BusinessItem.Host
                    End If
                End While

                If Not Host Is Nothing Then
                    Return Host
                End If

            End Get
        End Property

        ''' <summary>
        ''' The Allow and Show flags are set from the layout stream in OnSetLayout. Subclasses may
        ''' override these properties.
        ''' </summary>
        Public Overridable Property AllowMaximize As Boolean
            Get
                Return m_AllowMaximize
            End Get
            Set(value As Boolean)
                m_AllowMaximize = value
            End Set
        End Property

        Public Overridable Property AllowMinimize As Boolean
            Get
                Return m_AllowMinimize
            End Get
            Set(value As Boolean)
                m_AllowMinimize = value
            End Set
        End Property

        Public Overridable Property AllowHide As Boolean
            Get
                Return m_AllowHide
            End Get
            Set(value As Boolean)
                m_AllowHide = value
            End Set
        End Property

        Public Overridable Property AllowSizeHorizontal As Boolean
            Get
                Return m_AllowSizeHorizontal
            End Get
            Set(value As Boolean)
                m_AllowSizeHorizontal = value
            End Set
        End Property

        Public Overridable Property AllowSizeVertical As Boolean
            Get
                Return m_AllowSizeVertical
            End Get
            Set(value As Boolean)
                m_AllowSizeVertical = value
            End Set
        End Property

        Public Overridable Property ShowMenu As Boolean
            Get
                Return m_ShowMenu
            End Get
            Set(value As Boolean)
                m_ShowMenu = value
            End Set
        End Property

#End Region


    End Class

End Namespace
