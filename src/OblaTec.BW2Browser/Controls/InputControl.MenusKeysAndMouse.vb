Imports System.Globalization

Imports OblaTec.BW2Browser.Controls
Imports OblaTec.BW2Browser.Infos
Imports OblaTec.BW2Browser.BusinessObjects
Imports OblaTec.BW2Browser.Forms
Imports OblaTec.BW2Browser.Tools
Imports Nortavex.ObjectModel
Imports Nortavex.Configuration.Serialization
Imports Nortavex.Configuration.UserInterface


Namespace Controls

    Partial Public Class InputControl
        Inherits OblaTec.BW2Browser.Forms.Control
        Implements OblaTec.BW2Browser.Forms.IPropertyControl

#Region " Form Elements "
#End Region

#Region " Menu Items "

        ''' <summary>
        ''' Rebuilds the context menu from scratch on each call, in two independent Try blocks, so a
        ''' failure while adding the phone entries never stops the clipboard entries from being
        ''' added. The phone part only runs for a non-empty phone-number property.
        ''' </summary>
        Private Sub AddMenuItems()
            MenuItem.Clear()

            Try
                If (m_Prop IsNot Nothing) AndAlso m_Prop.IsPhoneNumber AndAlso (m_Prop.Value <> "") Then
                    ' The separator is added only after at least one phone action ("callto" or
                    ' "smsto"), so no empty group or leading separator appears above Cut.
                    Dim AddSeparator As Boolean = False
                    If (Me.Application.TelephoneHandler IsNot Nothing) AndAlso Me.Application.TelephoneHandler.CanCall Then
                        Me.MenuItem.Add("callto", "Call", "phonedial")
                        AddSeparator = True
                    End If

                    ' SMS is offered only for cell-phone properties, and only when the portal
                    ' reports an active SMS connector, whether or not calling is possible.
                    If Container.ControlDataProvider.Portal.ActiveSmsConnectorExists() AndAlso m_Prop.IsCellPhone Then
                        Me.MenuItem.Add("smsto", "SendSms", "ClbSMS")
                        AddSeparator = True
                    End If

                    If AddSeparator Then
                        MenuItem.AddSeparator()
                    End If
                End If
            Catch
            End Try

            Try
                ' Stays False unless the property has a browse GUID and the control is linkable,
                ' so in every other case the FollowLink entry is left out.
                Dim HasPermissionToOpenLinkedBusinessObject As Boolean = False
                If (m_Prop IsNot Nothing) AndAlso m_Prop.BrowseGUID <> "" AndAlso IsLinkable Then

                    ' When the browse GUID is not a registered business object, no permission
                    ' check is made and the link is allowed, since the block further down sets the
                    ' flag to True.
                    If Container.ControlDataProvider.Portal.ConfigurationInfo.BusinessObjectInfos.Exists(m_Prop.BrowseGUID) Then
                        ' A value that is not a Long, such as Nothing or a string, leaves the ID
                        ' at 0, and the permission check then runs against item 0.
                        Dim LinkedBusinessItemID As Long = 0
                        If TypeOf (m_Prop.Value) Is Long Then
                            LinkedBusinessItemID = CType(m_Prop.Value, Long)
                        End If

                        Try
                            HasPermissionToOpenLinkedBusinessObject = Container.ControlDataProvider.Portal.User.
                                                                                            HasPermission(m_Prop.RelationBusinessObject.SecurityGroupGUID, _
                                                                                                  ItemPermission.Read, _
                                                                                                  m_Prop.RelationBusinessObject, _
                                                                                                  LinkedBusinessItemID, _
                                                                                                  Container.ControlDataProvider)
                        Catch
                            ' Any exception from the permission check hides the link rather than
                            ' breaking the menu.
                            HasPermissionToOpenLinkedBusinessObject = False
                        End Try
                    Else
                        HasPermissionToOpenLinkedBusinessObject = True
                    End If


                End If
                With Me.MenuItem
                    .Add("Cut", "Cut", "Cut")
                    .Add("Copy", "Copy", "Copy")
                    .Add("Paste", "Paste", "Paste")

                    If HasPermissionToOpenLinkedBusinessObject Then
                        .AddSeparator()
                        Me.MenuItem.Add("FollowLink", "FollowLink", "FollowLink")
                    End If

                    ' "Properties" is a parent entry. GetIntelliSenseMenuItems fills it with
                    ' children, and it is removed again if it stays empty, so the menu never shows
                    ' a submenu with nothing in it.
                    Dim MI As Tools.MenuItem = .Add("Properties", "Properties")
                    GetIntelliSenseMenuItems(MI)

                    If Not MI.HasChildren Then MI.Remove()

                End With
            Catch ex As Exception

            End Try

        End Sub

        ''' <summary>
        ''' Sends a clicked menu key to its action. Keys this control does not handle fall through
        ''' to the container's business item, so menu items added by the host still work.
        ''' </summary>
        Protected Friend Overrides Sub OnMenuItemClickInternal(ByVal sender As Tools.MenuItem, ByVal Button As System.Windows.Forms.MouseButtons)

            Select Case sender.Key
                Case "callto"
                    ' The business item of the hosting form is passed as call context when there
                    ' is one, otherwise Nothing.
                    Dim ctx As BusinessObjects.BusinessItem = Nothing
                    If (Container IsNot Nothing) AndAlso (Container.Host IsNot Nothing) Then
                        ctx = Container.Host.BusinessItem
                    End If

                    ' Uses the formatted display value, not the raw property value, as the number
                    ' to dial.
                    Me.Application.TelephoneHandler.CreateOutgoingCall(Me.DisplayValue, ctx)
                Case "smsto"
                    Container.Host.BusinessItem.Portal.CreateSms(Me.DisplayValue)
                Case "Cut"
                    Me.Cut()
                Case "Copy"
                    Me.Copy()
                Case "Paste"
                    Me.Paste()
                Case "FollowLink" 'we follow the link
                    If Me.IsLinkable Then
                        ' Falls back to the property's default value when it is empty, so a link
                        ' can be followed even before the user enters anything.
                        Dim vValue = CStr(m_Prop.Value)
                        If m_Prop.IsEmpty Then vValue = m_Prop.FallbackDefaultValue
                        If vValue IsNot Nothing Then
                            ' A separate local is captured by the lambda, so the callback receives
                            ' the value as it was when the menu was clicked.
                            Dim catchValue = vValue
                            m_Prop.BusinessItem.ExecuteAsInteractive(Of IInteractive)(
                                  Sub(unsafeProtector)
                                      unsafeProtector.RequestFollowHyperLink(catchValue)
                                  End Sub, Me)
                        End If
                    End If
                Case Else
                    'Zou de PW van het MenuItem uitvoeren
                    Container.BusinessItem.OnMenuItemClickInternal(sender, Button)
            End Select
        End Sub

        ''' <summary>
        ''' Fills the menu, sets which clipboard entries are enabled, then raises a ShowPopupMenu
        ''' control event so the container can inspect or change the menu bar before it is shown. By
        ''' default the menu opens at the mouse cursor. Otherwise it opens near the control's lower
        ''' right corner, for keyboard use.
        ''' </summary>
        Public Sub ShowPopUp(Optional ByVal bShowAtMousePosition As Boolean = True)
            If m_Prop IsNot Nothing Then
                Dim IsReadOnly As Boolean = False

                ' The control counts as read-only if any of these holds: the property is
                ' read-only, the control is disabled, the role protection is Read, or the
                ' translation contains a backslash.
                If m_Prop.ReadOnly Or Not Me.Enabled Then IsReadOnly = True
                If Me.Protection = RoleProtector.ProtectionLevel.Read Then IsReadOnly = True
                If (m_Translation IsNot Nothing) AndAlso (m_Translation <> "") AndAlso (InStr(m_Translation, "\") > 0) Then IsReadOnly = True

                Me.AddMenuItems()
                Dim mParent = Me.MenuItem
                ' When the clipboard entries are grouped under a "Clipboard" submenu, enabling is
                ' applied there. Otherwise the entries added by AddMenuItems sit at the top level.
                If mParent.KeyExists("Clipboard") Then
                    mParent = Me.MenuItem.Item("Clipboard")
                End If
                If IsReadOnly Then
                    mParent.Item("Cut").Enabled = False
                    ' Copy stays available on read-only fields as long as there is displayed text
                    ' to copy.
                    mParent.Item("Copy").Enabled = (m_DisplayValue <> "")
                    mParent.Item("Paste").Enabled = False
                Else
                    'AFAIK, Control.ContainsFocus always fails when Focus is not set by Application or user (Window always has focus?)
                    ',so if I right-click on a control-in-focus and click "Cut" or "Copy" nothing goes to the clipboard
                    'Do not chenge focus to the clicked control, because "paste" hould still change the focus to first empty control instead of the control upon which the rightclick occured

                    If m_Input Is Nothing Then
                        mParent.Item("Cut").Enabled = False
                    Else
                        ' Cut needs a real text selection in the inner input. Controls without an
                        ' inner input, such as non-text editors, never enable Cut.
                        If m_Input.SelectionLength > 0 Then
                            mParent.Item("Cut").Enabled = True
                        Else
                            mParent.Item("Cut").Enabled = False
                        End If
                    End If


                    mParent.Item("Copy").Enabled = (m_DisplayValue <> "")
                    mParent.Item("Paste").Enabled = Me.AllowPaste()

                End If

                ' The menu bar is built from the current children before the event is raised, so
                ' handlers can add to it or empty it through e.MenuBar. If it ends up with no
                ' entries, no popup is shown.
                Dim MenuBar As New Tools.MenuBar(MenuItem.GetChildren)

                Dim e As New ShowPopupMenu
                e.MenuItem = Me.MenuItem
                e.PropertyName = Me.PropertyName
                e.IsReadOnly = IsReadOnly

                If bShowAtMousePosition Then
                    e.Position = Cursor.Position
                Else
                    ' Keyboard position is relative to the container box: the control's position
                    ' plus its size, less 20 px horizontally and 40 px vertically, with the page
                    ' rows area height added because the control's coordinates start below that
                    ' area.
                    e.Position = Container.Box.PointToScreen(New Point(PositionInContainer.X + Size.Width - 20, PositionInContainer.Y + Container.PageRowsAreaHeight + Size.Height - 40))
                End If

                e.MenuBar = MenuBar

                Me.Container.RaiseControlEvent(Me, e)

                If MenuBar.Count > 0 Then
                    MenuBar.ShowPopUp(e.Position)
                End If


            End If

        End Sub

#End Region

        Protected Overrides Sub OnKeyDown(ByVal KeyCode As Integer, ByVal ControlPressed As Boolean, ByVal ShiftPressed As Boolean, ByVal AltPressed As Boolean)

        End Sub

        ''' <summary>
        ''' The return value reports whether the key was consumed. Falling off the end returns
        ''' False, so only shortcut keys and Ctrl+L/Ctrl+U on string properties return True. Grid
        ''' navigation here runs only when there is no inner input (m_Input is Nothing), because
        ''' when there is one, m_Input_KeyUp handles the same keys.
        ''' </summary>
        Protected Overrides Function OnKeyUp(ByVal KeyCode As Integer, ByVal ControlPressed As Boolean, ByVal ShiftPressed As Boolean, ByVal AltPressed As Boolean) As Boolean
            ' While a shortcut is being processed, every key release is swallowed so it does not
            ' also act as an edit key.
            If m_HandleAsShortcut Then Return True
            If AltPressed Then Return False
            Select Case CType(KeyCode, Keys)
                Case Keys.Enter
                    If Not m_IsGridEdit Then
                        ' With sticky focus, Enter leaves and re-enters the same control, which
                        ' commits the value but keeps the caret here, instead of moving to the
                        ' next tab stop.
                        If StickyFocus Then
                            LeaveFocus()
                            SetFocus()
                        Else
                            GotoNextTab()
                        End If
                    Else
                        If m_Input Is Nothing Then CType(ParentControl, TreeGrid).ToNextColumn()
                    End If
                Case Keys.Escape
                    If m_IsGridEdit Then
                        If m_Input Is Nothing Then CType(ParentControl, TreeGrid).StopEdit(True)
                    End If
                Case Keys.Space
                    If m_Prop IsNot Nothing Then
                        If m_Prop.DataType = BusinessProperty.BusinessPropertyDataTypeEnum.tBoolean Then
                            ' Tri-state Space cycles Nothing, then False, then True, then back to
                            ' Nothing. A mouse click on the checkbox cycles the other way:
                            ' Nothing, True, False.
                            If m_Prop.ContentType = PropertyInfo.ContentType.ctTriState Then
                                If m_Prop.Value Is Nothing Then
                                    m_Prop.Value = False
                                ElseIf (CType(m_Prop.Value, Boolean) = False) Then
                                    m_Prop.Value = True
                                ElseIf (CType(m_Prop.Value, Boolean) = True) Then
                                    m_Prop.Value = Nothing
                                End If
                            Else
                                ' Converting Nothing to Boolean gives False in VB, so an unset
                                ' two-state value becomes True.
                                m_Prop.Value = Not CType(m_Prop.Value, Boolean)
                            End If
                        End If
                    End If
                Case Keys.Down
                    If Not m_IsGridEdit Then
                        If IsDropDown() Then
                            ShowDropDown()
                        ElseIf IsBrowse() Then
                            ShowBrowse(True)
                        End If
                    Else
                        If m_Input Is Nothing Then CType(ParentControl, TreeGrid).EditNextRow()
                    End If
                Case Keys.Up
                    If m_IsGridEdit Then
                        If m_Input Is Nothing Then CType(ParentControl, TreeGrid).EditPreviousRow()
                    End If

                Case Keys.Tab
                    If m_IsGridEdit Then
                        If m_Input Is Nothing Then
                            'The if Textbox.Isnothing Here Is Because of the BusinessValue Control, deferred from The InputControl
                            If FormHost.ShiftPressed Then
                                CType(ParentControl, TreeGrid).ToPreviousColumn()
                            Else
                                CType(ParentControl, TreeGrid).ToNextColumn()
                            End If
                        End If
                    End If

                ' F4 opens the browse window without the arguments passed on a click (False
                ' instead of True). When there is no browse but a browsable drop-down list, it
                ' asks the business item for the list and reports any failure as an invalid value.
                Case Keys.F4
                    If IsBrowse() Then
                        ShowBrowse(False)
                    ElseIf IsAbleToBrowseDropDown() Then
                        Try
                            Container.BusinessItem.BrowseList(m_Prop, Nothing)
                        Catch ex As Exception
                            ShowInvalidValueMessage(ex.Message)
                        End Try
                    End If
            End Select
            If m_Prop IsNot Nothing Then
                If m_Prop.DataType = BusinessProperty.BusinessPropertyDataTypeEnum.tString Then
                    If ControlPressed Then
                        If CType(KeyCode, Keys) = Keys.L OrElse CType(KeyCode, Keys) = Keys.U Then
                            ' Ctrl+U turns the selected text to upper case and Ctrl+L to lower
                            ' case, using the current culture.
                            Dim UseUpper As Boolean = (CType(KeyCode, Keys) = Keys.U)
                            If InnerTextBox IsNot Nothing Then
                                Dim currentPos As Integer = InnerTextBox.SelectionStart
                                Dim currentLen As Integer = InnerTextBox.SelectionLength
                                If UseUpper Then
                                    InnerTextBox.SelectedText = InnerTextBox.SelectedText.ToUpper(CultureInfo.CurrentCulture)
                                Else
                                    InnerTextBox.SelectedText = InnerTextBox.SelectedText.ToLower(CultureInfo.CurrentCulture)
                                End If
                                ' Assigning SelectedText collapses the selection, so the old start
                                ' and length are restored to keep the same text selected after the
                                ' change.
                                InnerTextBox.Select(currentPos, currentLen)
                            End If
                            Return True
                        End If
                    End If
                End If
            End If
        End Function

        ''' <summary>
        ''' The control's hot key toggles a Boolean property directly, without the tri-state cycle.
        ''' The display is then invalidated so the checkbox redraws at once.
        ''' </summary>
        Protected Overrides Sub OnHotKeyPressed()
            MyBase.OnHotKeyPressed()

            If m_Prop IsNot Nothing Then
                If m_Prop.DataType = BusinessProperty.BusinessPropertyDataTypeEnum.tBoolean Then
                    m_Prop.Value = Not CType(m_Prop.Value, Boolean)
                    Me.InvalidateDisplay()
                End If
            End If
        End Sub

        ''' <summary>
        ''' Clears both tooltip flags, so the next move over the control shows a tooltip again
        ''' instead of treating it as already shown.
        ''' </summary>
        Protected Overrides Sub OnMouseLeave()
            If m_ShowToolTip OrElse m_ShowCaptionTT Then
                m_ToolTipActive = False
                m_ToolTipCaptionActive = False
                Container.ToolTipTextDeActivate()
            End If
        End Sub

        ''' <summary>
        ''' Splits the control into a caption area on the left and a value area starting at caption
        ''' width plus left offset and ending m_RightOffset before the right edge. Each area has its
        ''' own tooltip. The two active flags stop the container's tooltip from being activated
        ''' again on every mouse move.
        ''' </summary>
        Protected Overrides Sub OnMouseMove(ByVal x As Integer, ByVal y As Integer)
            Dim LeftOffset As Integer = m_LeftOffset
            If m_Prop IsNot Nothing Then
                If m_Prop.ContentType = Infos.PropertyInfo.ContentType.ctTriState Then
                    ' Tri-state controls measure from the base left offset rather than the current
                    ' one.
                    LeftOffset = m_BaseLeftOffset
                End If
            End If
            If x > m_CaptionWidth + LeftOffset Then
                If x < Size.Width - m_RightOffset Then
                    If Not m_ShowToolTip Then
                        If m_Prop IsNot Nothing Then
                            If m_Prop.ContentType = Infos.PropertyInfo.ContentType.ctTriState Then
                                If ContextHelpKey <> "" Then
                                    ' Tri-state controls with a help key always get a value
                                    ' tooltip, even when tooltips were not otherwise switched on.
                                    m_ShowToolTip = True
                                End If
                            End If
                        End If
                    End If
                    Dim tToolTipText As String = Me.m_DisplayValue
                    If m_Prop IsNot Nothing Then
                        If m_Prop.ContentType = PropertyInfo.ContentType.ctTriState Then
                            Dim ToolTipTextKey As String = ContextHelpKey
                            If ContextHelpKey.EndsWith("_") Then
                                ' A help key ending in "_" gets a state suffix: 0 when empty, 1
                                ' for True, 2 for False. For example, "Help_" becomes "Help_1" for
                                ' a checked box.
                                Dim iIsNothing As Integer = IIf(m_Prop.IsEmpty, 0, IIf(CType(m_Prop.Value, Boolean), 1, 2))
                                ToolTipTextKey &= iIsNothing
                            End If
                            tToolTipText = Me.GetCaptionByKey(ToolTipTextKey)
                        End If
                    End If
                    ' Gives QueryToolTip the chance to set m_ToolTipText. A non-empty result
                    ' replaces the default text computed above.
                    QueryToolTip(tToolTipText)
                    If m_ShowToolTip Then
                        If m_ToolTipText <> "" Then
                            tToolTipText = m_ToolTipText
                        End If

                        If Not m_ToolTipActive Then
                            Container.ToolTipTextActivate(tToolTipText)
                            m_ToolTipActive = True
                            m_ToolTipCaptionActive = False
                        End If

                    End If
                    ' Leaves early so the caption-area handling below applies only outside the
                    ' value area.
                    Exit Sub
                End If
            End If

            ' In the caption area, or in the right margin, the caption tooltip is shown when
            ' enabled. Otherwise any value tooltip is closed.
            If m_CaptionWidth > 0 AndAlso m_ShowCaptionTT Then
                If Not m_ToolTipCaptionActive Then
                    Container.ToolTipTextActivate(CurrentCaption)
                    m_ToolTipCaptionActive = True
                    m_ToolTipActive = False
                End If
            Else
                If m_ShowToolTip Then
                    m_ToolTipActive = False
                    m_ToolTipCaptionActive = False
                    Container.ToolTipTextDeActivate()
                End If
            End If

        End Sub

        ''' <summary>
        ''' OnMouseUp has no button argument, so the pressed button is stored here for it. A right
        ''' press arms m_MenuEnabled, and the popup opens on the matching release.
        ''' </summary>
        Protected Overrides Sub OnMouseDown(ByVal x As Integer, ByVal y As Integer, ByVal Buttons As System.Windows.Forms.MouseButtons)
            m_buttons = Buttons
            If Buttons = Windows.Forms.MouseButtons.Right Then
                m_MenuEnabled = True
            End If

            If m_Prop IsNot Nothing Then
                If Me.CanReceiveFocus Then
                    If Buttons = Windows.Forms.MouseButtons.Left Then
                        ' In grid editing, a left press on a focusable control is forwarded to the
                        ' owning TreeGrid.
                        If m_IsGridEdit Then CType(ParentControl, TreeGrid).EditControlMouseDown(Me, x, y)
                    End If
                End If
            End If

        End Sub

        Protected Overrides Sub OnLayout()
            MyBase.OnLayout()

        End Sub

        ''' <summary>
        ''' Hit-tests the release position against the control's parts. The field band is 16 px
        ''' high, starting at m_UpperOffset, and drop-down or browse buttons take the rightmost 18
        ''' px. Content-type icons sit in 18 px slots counted from the right edge, and a right click
        ''' opens the context menu.
        ''' </summary>
        Protected Overrides Sub OnMouseUp(ByVal x As Integer, ByVal y As Integer)
            If m_Prop IsNot Nothing Then

                If m_buttons = Windows.Forms.MouseButtons.Left Then
                    ' A left click on a control that cannot take focus does nothing, including the
                    ' icon and menu handling below.
                    If Not Me.CanReceiveFocus Then Exit Sub
                    If (y > m_UpperOffset) AndAlso (y < m_UpperOffset + 16) Then 'RESTRICTED TO AREA.

                        If m_Prop.DataType = BusinessProperty.BusinessPropertyDataTypeEnum.tString Then
                            ' Places the caret at the click position, measured from the start of
                            ' the value area.
                            SelectXPosition(x - m_CaptionWidth)
                        End If

                        If m_Prop.ListItems IsNot Nothing Then
                            ' Non-strict lists open only from the 18 px button. Strict lists open
                            ' from anywhere in the value area, since typing free text is not
                            ' allowed.
                            If (x > Size.Width - 18 AndAlso x < Size.Width AndAlso Not m_Prop.ListStrict) OrElse _
                               (x > m_CaptionWidth AndAlso x < Size.Width AndAlso m_Prop.ListStrict) Then

                                ShowDropDown()
                            End If
                        ElseIf m_SQLListItemsStatement <> "" Then
                            If (x > Size.Width - 18) Then
                                If x < Size.Width Then
                                    ShowDropDown()
                                End If
                            End If
                        ElseIf m_SpecialBrowseGUID <> "" Then
                            If (x > Size.Width - 18) Then
                                If x < Size.Width Then
                                    ShowBrowse(True)
                                End If
                            End If
                        Else
                            Select Case m_Prop.DataType
                                Case BusinessProperty.BusinessPropertyDataTypeEnum.tBoolean
                                    ' The checkbox hit area is 14 px wide and ends 2 px before the
                                    ' value area. For example, with caption width 100 and left
                                    ' offset 20, clicks where 104 <= x < 118 toggle the value.
                                    If x >= m_CaptionWidth + m_LeftOffset - 16 AndAlso x < m_CaptionWidth + m_LeftOffset - 2 Then
                                        'Clicked On Checkbox 
                                        If m_Prop.ContentType = PropertyInfo.ContentType.ctTriState Then
                                            If m_Prop.Value Is Nothing Then
                                                m_Prop.Value = True
                                            ElseIf (CType(m_Prop.Value, Boolean) = True) Then
                                                m_Prop.Value = False
                                            ElseIf (CType(m_Prop.Value, Boolean) = False) Then
                                                m_Prop.Value = Nothing
                                            End If
                                        Else
                                            Try
                                                ' Setting the value may throw, for example when
                                                ' validation rejects it. The message is then shown
                                                ' and no redraw happens.
                                                m_Prop.Value = Not CType(m_Prop.Value, Boolean)
                                            Catch ex As Exception
                                                ShowInvalidValueMessage(ex.Message)
                                                Exit Sub
                                            End Try
                                        End If
                                        Me.InvalidateDisplay()
                                    End If
                                Case BusinessProperty.BusinessPropertyDataTypeEnum.tColor
                                    If x >= m_CaptionWidth AndAlso x < Size.Width Then
                                        ShowDropDown()
                                    End If
                                Case BusinessProperty.BusinessPropertyDataTypeEnum.tDate
                                    If x > Size.Width - 18 AndAlso x < Size.Width AndAlso m_ListAsDropDown Then
                                        ShowDropDown()
                                    End If

                                Case BusinessProperty.BusinessPropertyDataTypeEnum.tID, BusinessProperty.BusinessPropertyDataTypeEnum.tGUID
                                    ' ID and GUID fields open their browse window from the button,
                                    ' or from any click inside the band when m_ListAsDropDown is
                                    ' set, but only if a browse GUID exists.
                                    If (x > Size.Width - 18 AndAlso x < Size.Width) OrElse m_ListAsDropDown Then
                                        If m_Prop.BrowseGUID <> "" Then
                                            'Als een timer is gestart en nog aan het aftellen is als ik op het knopje klik, geeft ik me niets van de timer aan en ShowBrowse meteen.
                                            'zo wordt er niet geprobeerd om de oude waarde daalijk te updaten naar de nieuwe. Dit gaat altijd fout als de nieuwe waarde ongeldig is.

                                            If m_Input IsNot Nothing AndAlso CType(m_Input, TextBox).Text <> m_TranslatedID AndAlso CType(m_Input, TextBox).Text.Trim = ("") Then
                                                ' If the user cleared the typed text, the empty
                                                ' value is committed before browsing, so a pending
                                                ' delayed update does not later overwrite the value
                                                ' chosen in the browse window.
                                                Dim NewValueFalse As Boolean = False
                                                SetLeaveValue(NewValueFalse)
                                            End If
                                            ShowBrowse(True)
                                        End If
                                    End If
                            End Select
                        End If
                    End If
                End If
                If m_Prop.ContentType <> PropertyInfo.ContentType.ctNormal Then
                    If m_ContentTypeIndex > -1 Then
                        ' Content-type icon slot n covers the range Size.Width-(n+1)*18 to
                        ' Size.Width-n*18. For example, with width 200 and index 1, clicks where
                        ' 164 < x < 182 hit the icon.
                        If x < Size.Width - (m_ContentTypeIndex) * 18 Then
                            If x > Size.Width - (m_ContentTypeIndex + 1) * 18 Then
                                Select Case m_Prop.ContentType
                                    Case PropertyInfo.ContentType.ctCellPhone, PropertyInfo.ContentType.ctPhoneNumber
                                        Dim ValueChanged As Boolean = False
                                        ' Pending edits are committed first. The call is made only
                                        ' if committing left the value unchanged and the menu
                                        ' currently has a "callto" entry.
                                        OnLeave(ValueChanged)
                                        If Not ValueChanged AndAlso m_DisplayValue <> "" AndAlso MenuItem.KeyExists("callto") Then
                                            MenuItem.FindMenuItem("callto").Click()
                                        End If

                                    Case PropertyInfo.ContentType.ctEmailAddress
                                        Dim mailAddress As String = m_Prop.DisplayValue
                                        ' The @ check is the only test of the address. If the
                                        ' portal cannot create a mail window, the address is
                                        ' passed to the shell as a mailto link instead.
                                        If InStr(mailAddress, "@") > 0 Then
                                            Dim MailWindow As BusinessObjects.BusinessItem = Nothing
                                            Try

                                                MailWindow = Container.ControlDataProvider.Portal.CreateEmail(mailAddress, m_Prop.BusinessItem)


                                            Catch ex As Exception

                                            End Try
                                            If MailWindow Is Nothing Then
                                                System.Diagnostics.Process.Start("mailto:" & mailAddress)
                                            Else
                                                MailWindow.Show()
                                            End If
                                        End If
                                    Case PropertyInfo.ContentType.ctWebsite
                                        Dim webSiteValue As String = m_Prop.DisplayValue
                                        If Not String.IsNullOrEmpty(webSiteValue) Then
                                            If webSiteValue.StartsWith("http://") OrElse webSiteValue.StartsWith("https://") Then
                                                System.Diagnostics.Process.Start(webSiteValue)
                                            ElseIf webSiteValue.StartsWith("www.", StringComparison.InvariantCultureIgnoreCase) Then
                                                System.Diagnostics.Process.Start("http://" & webSiteValue)
                                            ElseIf webSiteValue.StartsWith("file://", StringComparison.InvariantCultureIgnoreCase) Then
                                                System.Diagnostics.Process.Start(webSiteValue)
                                            End If
                                        End If
                                    Case PropertyInfo.ContentType.ctPagerNumber

                                        MsgBox("page")
                                End Select
                            End If
                        End If
                    End If
                End If
                ' Consumes the armed right click. The popup opens only when the release is inside
                ' the value area, not over the caption or the right margin.
                If m_MenuEnabled Then
                    m_MenuEnabled = False
                    If x > m_CaptionWidth Then
                        If x < Size.Width - m_RightOffset Then ShowPopUp()
                    End If
                End If
            End If
        End Sub

        Protected Overrides Function IsDoubleClickEnabled() As Boolean
            Return True
        End Function

        ''' <summary>
        ''' When enabled and inside a parent, a double click is passed to the TreeGrid during grid
        ''' editing, converted to parent coordinates by adding this control's position. Otherwise,
        ''' for disabled controls or ones without a parent, it follows a link or places a call.
        ''' </summary>
        Protected Overrides Sub OnDoubleClick(ByVal x As Integer, ByVal y As Integer)
            If Enabled AndAlso ParentControl IsNot Nothing Then
                If m_IsGridEdit Then
                    CType(ParentControl, TreeGrid).ChildDoubleClick(x + Me.Position.X, y + Me.Position.Y)
                End If
            Else
                Dim AllowFollowLink As Boolean = IsLinkable
                If AllowFollowLink Then
                    ' The link is followed only on disabled or read-only controls, after a
                    ' read-permission check. Unlike the menu, a browse GUID that is not registered
                    ' leaves following switched off.
                    If (Not Enabled) OrElse (m_Prop.ReadOnly) Then
                        AllowFollowLink = False
                        If Container.ControlDataProvider.Portal.ConfigurationInfo.BusinessObjectInfos.Exists(m_Prop.BrowseGUID) Then
                            Dim LinkedBusinessItemID As Long = 0
                            If TypeOf (m_Prop.Value) Is Long Then
                                LinkedBusinessItemID = CType(m_Prop.Value, Long)
                            End If


                            AllowFollowLink = Container.ControlDataProvider.Portal.User.HasPermission(m_Prop.RelationBusinessObject.SecurityGroupGUID, _
                                                       ItemPermission.Read, _
                                                       m_Prop.RelationBusinessObject, _
                                                       LinkedBusinessItemID, _
                                                       Container.ControlDataProvider)
                        End If
                        If AllowFollowLink Then
                            ' Reuses the menu handler, which expects the FollowLink menu entry to
                            ' exist.
                            Me.OnMenuItemClickInternal(MenuItem.Item("FollowLink"), MouseButtons.Left)

                        End If
                    End If
                ElseIf Me.MenuItem.KeyExists("callto") Then
                    ' The call icon takes the rightmost 20 px, and double clicks elsewhere are
                    ' ignored.
                    If x > Size.Width - 20 Then
                        Me.MenuItem.FindMenuItem("callto").Click()
                    End If

                End If

            End If

        End Sub

        Private Sub m_DropDown_Click( _
    ByVal sender As Tools.DropDown, _
    ByVal Value As Object _
    ) Handles m_DropDown.Click
            ' A Nothing selection leaves the value unchanged but still returns focus. A rejected
            ' value shows its message and skips the refocus.
            If Value IsNot Nothing Then
                Try
                    m_Prop.Value = Value
                Catch ex As Exception
                    ShowInvalidValueMessage(ex.Message)
                    Exit Sub
                End Try
            End If

            Active = True
            ' Focus goes back to the control and then to its inner input, so typing continues
            ' after a drop-down choice.
            SetFocus()

            If m_Input IsNot Nothing Then
                m_Input.Focus()
            End If
        End Sub

        ''' <summary>
        ''' Tab inside the open drop-down moves to the next tab stop, and any error while doing so
        ''' is ignored.
        ''' </summary>
        Private Sub m_DropDown_TabPressed(ByVal sender As Tools.DropDown) Handles m_DropDown.TabPressed
            Try
                GotoNextTab()
            Catch ex As Exception

            End Try

        End Sub

        ''' <summary>
        ''' Returns the step 1/10^k, where k is the number of characters after the first "." (at
        ''' most 2) in the display format or, when there is none, in the value's own string form.
        ''' For example, "0.0" gives 0.1, "0.000" gives 0.01, and no "." gives 0.01.
        ''' </summary>
        Private Function GetDecimalFactor(ByVal d As Decimal) As Decimal
            Dim format As String
            If DisplayFormat <> "" Then
                format = DisplayFormat
            Else
                format = d
            End If
            Dim decimalIndex As Integer = InStr(format, ".")
            Dim f As Decimal
            If decimalIndex <= 0 Then
                f = 0.01
            Else
                ' InStr is 1-based, so the length minus that index is the count of characters
                ' after the dot. For "12.5", 4 - 3 = 1, which gives 0.1.
                f = 1 / (10 ^ Math.Min(2, format.Length - decimalIndex))

            End If
            Return f
        End Function

#Region " Multiple Edit Keyboarding "

        Private Sub m_Input_KeyUp( _
         ByVal sender As Object, _
         ByVal e As System.Windows.Forms.KeyEventArgs _
         ) Handles m_Input.KeyUp
            ' While a shortcut is being processed, the key is marked handled and ignored here as
            ' well.
            If m_HandleAsShortcut Then
                e.Handled = True
                Exit Sub
            End If
            Try
                ' In grid editing, Up, Down, Escape, Tab and Enter steer the owning TreeGrid
                ' instead of the text box. Every key release is then marked handled.
                If m_IsGridEdit Then
                    If e.KeyCode = Keys.Up Then
                        CType(ParentControl, TreeGrid).EditPreviousRow()
                        e.Handled = True
                    ElseIf e.KeyCode = Keys.Down Then
                        CType(ParentControl, TreeGrid).EditNextRow()
                        e.Handled = True
                    ElseIf e.KeyCode = Keys.Escape Then
                        CType(ParentControl, TreeGrid).StopEdit(True)
                        e.Handled = True
                    End If
                    If e.KeyCode = Keys.Tab Then
                        If FormHost.ShiftPressed Then
                            CType(ParentControl, TreeGrid).ToPreviousColumn()
                        Else
                            CType(ParentControl, TreeGrid).ToNextColumn()
                        End If
                    ElseIf e.KeyCode = Keys.Enter Then
                        CType(ParentControl, TreeGrid).ToNextColumn()
                    End If
                    e.Handled = True
                Else
                    ' Ctrl+Backspace on its own deletes the selection or, without a selection, the
                    ' word before the caret together with the whitespace just before it.
                    If e.KeyCode = Keys.Back AndAlso e.Control AndAlso Not e.Shift AndAlso Not e.Alt Then
                        If m_Input.SelectedText <> "" Then
                            m_Input.SelectedText = ""
                        Else
                            Dim S As String = m_Input.Text
                            Dim P As Integer = m_Input.SelectionStart
                            Dim p0 As Integer = P - 1
                            ' Walks back from the character before the caret to the nearest
                            ' whitespace, stopping at index 0. For example, in "foo bar" with the
                            ' caret at 7, p0 stops at 3 and " bar" is removed. With the caret at 3
                            ' in "foo", it stops at 0 and removes "foo".
                            While p0 > 0 AndAlso Not Char.IsWhiteSpace(S.Chars(p0))
                                p0 -= 1
                            End While
                            ' With the caret at position 0, p0 is -1 and nothing is deleted.
                            If p0 >= 0 Then
                                m_Input.SelectionStart = p0
                                m_Input.SelectionLength = P - p0
                                m_Input.SelectedText = ""
                            End If
                        End If

                        e.Handled = True
                    End If
                End If
            Catch
            End Try

        End Sub

#End Region
    End Class


End Namespace
