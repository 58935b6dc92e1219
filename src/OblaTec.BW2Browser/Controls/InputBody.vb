' Edits a menu item's text in place on a toolbar. The item is drawn by the skin until the user
' clicks it or SetFocus is called; Show then creates a real textbox over it in the container, and
' Hide commits, removes and schedules that textbox for disposal. Key handlers commit the text,
' restore it or leave with a LostFocusByKey custom event. While the item uses auto-complete,
' typing builds a request for the word before the caret, and the results fill a drop-down whose
' choice replaces the whole word. The fields m_Input, m_DropDown and m_SelectionStart are shared
' by all these paths, and m_ChangeEveryKey tells user edits apart from edits made by the code.
Imports System.ComponentModel
Imports OblaTec.BW2Browser.Forms
Imports OblaTec.BW2Browser.Tools
Imports OblaTec.BW2Browser.Skin
Imports OblaTec.BW2Browser.Events

Namespace Controls
    Friend Class InputBody
        Inherits BarBody

        ''' <summary>
        ''' When True, Hide skips Item.Click. OnDispose and Escape set it. Enter and the KeyUp leave
        ''' path clear it before they hide.
        ''' </summary>
        Private m_AbortClick As Boolean = False
        ''' <summary>
        ''' The live textbox, or Nothing while the item is only drawn. Showing depends on it.
        ''' Because it is WithEvents, each assignment moves the Handles bindings to the new control,
        ''' so events from an old textbox that was hidden or disposed no longer reach this body.
        ''' </summary>
        Private WithEvents m_Input As BW2TextBoxControl
        ''' <summary>
        ''' Reasons passed to the textbox history by Show and Hide. Show clears m_ShowContext after
        ''' use, and the key handlers clear both in their Finally blocks.
        ''' </summary>
        Private m_ShowContext As String = ""
        Private m_HideContext As String = ""
        ''' <summary>
        ''' Asks OnRefresh to focus the textbox on the next paint even if the bar has no focus. Show
        ''' sets it and Hide or a successful focus clears it.
        ''' </summary>
        Private m_regainFocus As Boolean = False
        Private WithEvents m_DropDown As DropDown
        ''' <summary>
        ''' The caret position worked out by BuildInputText. Callers must call BuildInputText first,
        ''' assign the returned text, and only then copy this value into SelectionStart.
        ''' </summary>
        Private m_SelectionStart As Integer
        ''' <summary>
        ''' True only after a user edit, that is a non-space key press or Delete. The code clears it
        ''' before it writes a drop-down caption, so the TextChanged it raises does not start
        ''' another auto-complete.
        ''' </summary>
        Private m_ChangeEveryKey As Boolean
        ''' <summary>
        ''' The word under the caret saved when Down first enters the list, so moving back above the
        ''' first entry can put the typed word back.
        ''' </summary>
        Private m_SearchingExpression As String = ""

        Friend Sub New(Item As InputMenuItem, Bar As SimpleToolBar)
            MyBase.New(Item, Bar)
        End Sub

        Protected Overrides Sub OnDispose()
            On Error Resume Next
            m_AbortClick = True
            Hide()
            m_DropDown = Nothing
            m_Input = Nothing
            MyBase.OnDispose()
        End Sub

        ''' <summary>
        ''' A horizontal bar takes the width from the item's Size and the skin's base height. A
        ''' vertical bar swaps them, so the item's Size becomes the height.
        ''' </summary>
        Protected Overrides Sub OnSetSize(Draw As Drawing, MaxSize As Size)
            If Not Vertical Then
                Size = New Size(CType(Item, InputMenuItem).Size, Skin.ControlSkin.ControlBaseHeight)
            Else
                Size = New Size(Skin.ControlSkin.MenuItemHeight, CType(Item, InputMenuItem).Size)
            End If
        End Sub

        Protected Overrides Sub OnRefresh(Draw As Drawing, Hover As Boolean, Pressing As Boolean, Pressed As Boolean)
            ' Only one state flag is set. Disabled wins over Focus (textbox showing), and Focus
            ' wins over Hover.
            Dim CurState As ControlState
            If Not Item.Enabled Then
                CurState = CurState Or ControlState.Disabled
            ElseIf Showing Then
                CurState = CurState Or ControlState.Focus
            ElseIf Hover AndAlso Not Showing Then
                CurState = CurState Or ControlState.Hover
            End If
            Skin.ControlSkin.DrawInput(Draw, New Rectangle(New Point, Size), CurState, ControlType.Default)

            Dim sText As String = CType(Item, InputMenuItem).Text
            Dim Grayed As Boolean = False
            ' An empty Text shows the item's fallback value grayed, so the hint never appears as
            ' entered text.
            If sText = "" Then
                ' if no default value specified
                sText = CType(Item, InputMenuItem).FallbackDefaultValue
                Grayed = True
            End If

            Skin.ControlSkin.DrawTextAndImage( _
                Draw, _
                New Rectangle(New Point, Size), _
                0, _
                sText, _
                Nothing, _
                New TextRenderInfo(Global.OblaTec.BW2Browser.Skin.TextAlignment.Left, Global.OblaTec.BW2Browser.Skin.TextAlignment.Center, Grayed, StringTrimming.EllipsisCharacter), _
                Nothing)

            ' The textbox is moved and resized on each repaint so it follows the bar if the layout
            ' moved. The offset is the same as in Show.
            If Showing Then
                Dim ShowPosition As Point = m_Position
                ShowPosition.Offset(Bar.PositionInContainer.X, Bar.PositionInContainer.Y + Bar.Container.PageRowsAreaHeight)
                m_Input.Size = New Size(m_Size.Width - 4 - Skin.ControlSkin.InputControlRoundedCornerRadius, m_Size.Height - 2)
                ShowPosition.Offset(3, 2)
                m_Input.Location = ShowPosition

                m_Input.Visible = True

                ' The textbox only takes focus while the host form is the active form, which stops
                ' it from pulling focus from another window.
                If Bar.HasFocus OrElse m_regainFocus Then
                    If Bar.Container.Host IsNot Nothing AndAlso Bar.Container.Host.GetForm Is Form.ActiveForm Then
                        m_regainFocus = False
                        m_Input.Focus()
                    End If
                End If
            End If

        End Sub

        Protected Overrides Sub OnItemPropertyChanged(PropertyName As String)
            ' The textbox text is synced only while it exists. When hidden, the item's Text is
            ' simply drawn on the next refresh.
            If PropertyName = "Text" AndAlso Showing Then
                m_Input.Text = CType(Item, InputMenuItem).Text
            End If
            MyBase.OnItemPropertyChanged(PropertyName)
        End Sub

        Public Sub SetFocus()
            Show()
        End Sub

        Public ReadOnly Property Showing As Boolean
            Get
                ' Showing is tied to the textbox reference, not to its visibility, so
                ' m_Input_Disposed and Hide both end the showing state.
                Return m_Input IsNot Nothing
            End Get
        End Property

        Private Sub Show()
            If Not Showing Then
                ' If clearing the host's focus control throws, Show gives up and no textbox is
                ' created.
                Try
                    FormHost.FocusControl = Nothing
                Catch
                    Return
                End Try

                FormHost.FocusControl = Bar
                m_regainFocus = True

                m_Input = New BW2TextBoxControl()

                ' The control name exists for diagnostics. Each extra part sits in its own Try, so
                ' a missing parent or business item only shortens the name.
                Dim ControlName As String = "MenuBarInput[" + Item.Key + "]"
                Try
                    ControlName = ControlName + " on control " + Bar.ParentControlName
                Catch
                End Try
                Try
                    ControlName = ControlName + " on item " + Bar.Container.BusinessItem.ToString
                Catch
                End Try
                m_Input.Name = ControlName

                ' Converts the item position into the container box's coordinates: bar position
                ' plus the page rows area height, then inset by (3,2) below. This final location
                ' replaces the (2,1) set above.
                Dim ShowPosition As Point = m_Position
                ShowPosition.Offset(Bar.PositionInContainer.X, Bar.PositionInContainer.Y + Bar.Container.PageRowsAreaHeight)

                m_Input.Multiline = False
                m_Input.AcceptsTab = True
                m_Input.Font = Skin.ControlSkin.Font
                m_Input.BackColor = Skin.ControlSkin.InputBackColor
                m_Input.BorderStyle = Windows.Forms.BorderStyle.None

                ' For example, an item 120 wide with a corner radius of 4 gives a textbox 112
                ' wide, which keeps it inside the rounded border the skin draws.
                m_Input.Size = New Size(m_Size.Width - 4 - Skin.ControlSkin.InputControlRoundedCornerRadius, m_Size.Height - 2)
                m_Input.Location = New Point(2, 1)

                ' The textbox stays invisible until OnRefresh places it and sets Visible, which
                ' Bar.InvalidateDisplay below triggers.
                m_Input.Visible = False
                m_Input.Text = CType(Item, InputMenuItem).Text
                m_Input.Enabled = Item.Enabled

                ShowPosition.Offset(3, 2)

                m_Input.Location = ShowPosition

                m_Input.AddHistory("Show() " + m_ShowContext)
                m_ShowContext = ""

                Bar.Container.Box.Controls.Add(m_Input)
                m_Input.BringToFront()

                ' These three handlers exist only while the textbox is showing, and Hide removes
                ' the same three. Removing the item, deactivating the bar or a mouse down on the
                ' container each commits the text and hides the textbox.
                AddHandler Bar.BaseItem.OnRemove, AddressOf RemoveMenuItemHandler
                AddHandler Bar.DeActivate, AddressOf HideEventHandler
                AddHandler Bar.Container.Box.MouseDown, AddressOf MouseDownEventHandler

                ' The textbox must pass every key on to this body, because m_Input_KeyDown and
                ' m_Input_KeyUp react to keys such as Tab, Enter and Escape.
                m_Input.SendAllKeyEvents = True

                m_Input.Focus()

                Bar.InvalidateDisplay()
                m_Input.AddHistory("Focus() called")
            End If
        End Sub

        Private Sub Hide()
            Dim hiddenControl As BW2TextBoxControl = Nothing
            m_regainFocus = False
            If m_Input IsNot Nothing Then
                m_Input.AddHistory("Hide() begin " & m_HideContext)

                ' m_Input is cleared before the handlers are removed and the control is detached.
                ' Any code reached from here then already sees Showing as False.
                hiddenControl = m_Input
                m_Input = Nothing

                RemoveHandler Bar.BaseItem.OnRemove, AddressOf RemoveMenuItemHandler
                RemoveHandler Bar.DeActivate, AddressOf HideEventHandler
                RemoveHandler Bar.Container.Box.MouseDown, AddressOf MouseDownEventHandler

                Bar.Container.Box.Controls.Remove(hiddenControl)
                hiddenControl.Hide()

                hiddenControl.AddHistory("DisposeControlLater() scheduled")
                ' Disposal is handed to the app to run later rather than done now. The caller may
                ' still be inside one of this textbox's own event handlers.
                Bar.Container.App.DisposeControlLater(hiddenControl)
            End If
            ' The repaint is skipped while bar updates are suspended, which OnDispose relies on
            ' during teardown.
            If Not Bar.IsUpdateSuspended Then
                Bar.InvalidateDisplay()
            End If

            ' Hiding counts as a click on the item unless m_AbortClick is set, so committing with
            ' Enter or by leaving fires the item's click and Escape does not.
            If Not m_AbortClick Then
                Item.Click()
            End If

            If hiddenControl IsNot Nothing Then
                hiddenControl.AddHistory("Hide() end")
            End If
        End Sub

        ''' <summary>
        ''' Copies the typed text into the item before hiding, so the click raised by Hide already
        ''' sees the new text. Any exception is swallowed, because the callers are event handlers.
        ''' </summary>
        Private Sub DeactivateInput()
            Try
                If m_Input IsNot Nothing Then
                    m_Input.AddHistory("DeactivateInput()")
                    If Item IsNot Nothing Then
                        CType(Item, InputMenuItem).Text = m_Input.Text
                    End If
                    Hide()
                End If
            Catch ex As Exception
            End Try
        End Sub

        Private Sub RemoveMenuItemHandler(sender As MenuItem)
            m_HideContext = "RemoveMenuItemHandler"
            DeactivateInput()
        End Sub

        Private Sub HideEventHandler(sender As Forms.Control, nextactive As Forms.Control)
            m_HideContext = "HideEventHandler"
            DeactivateInput()
            HideDropDown()
        End Sub

        Private Sub MouseDownEventHandler(sender As Object, e As MouseEventArgs)
            m_HideContext = "MouseDownEventHandler"
            DeactivateInput()
            HideDropDown()
        End Sub

        Protected Overrides Sub OnMouseDown(x As Integer, y As Integer, Button As MouseButtons)
            m_ShowContext = "OnMouseDown"
            Show()
        End Sub

        Private Sub m_Input_KeyPress(sender As Object, e As KeyPressEventArgs) Handles m_Input.KeyPress
            ' Space is excluded so that finishing a word does not count as an edit that starts
            ' auto-complete.
            If e.KeyChar <> " "c Then
                m_ChangeEveryKey = True
            End If
            ' The check runs before the key is applied, so a caret at 1 means this backspace
            ' deletes the first character and the drop-down closes.
            If e.KeyChar = ControlChars.Back AndAlso m_Input.SelectionStart - 1 = 0 Then
                HideDropDown()
            End If
        End Sub

        Private Sub m_Input_TextChanged(sender As Object, e As System.EventArgs) Handles m_Input.TextChanged
            If CType(Item, InputMenuItem).UseAutoComplete AndAlso m_ChangeEveryKey Then
                ' Auto-complete runs only when the character before the caret is not a space. For
                ' example, for "foo ba|" the word "ba" is looked up.
                If m_Input.TextLength > 0 AndAlso m_Input.SelectionStart > 0 Then
                    If Not m_Input.Text(m_Input.SelectionStart - 1).Equals(" "c) Then
                        UseAutoComplete()
                    End If
                End If
                ' An empty text, or a caret just after a space, means no word is being typed, so
                ' any open list is closed.
                If m_Input.TextLength = 0 OrElse m_Input.SelectionStart > 0 AndAlso m_Input.Text(m_Input.SelectionStart - 1).Equals(" "c) Then
                    HideDropDown()
                End If
            End If
        End Sub

        Private Sub m_Input_KeyDown(sender As Object, e As KeyEventArgs) Handles m_Input.KeyDown
            Try
                If m_Input IsNot Nothing Then
                    m_ShowContext = "m_Input_KeyDown"
                    m_HideContext = "m_Input_KeyDown"
                    Try
                        ' Enter takes the selected drop-down entry if there is one, commits, and
                        ' hides, which fires the click. It then shows a fresh textbox so editing
                        ' can go on.
                        If e.KeyCode = Keys.Enter Then
                            m_AbortClick = False
                            e.Handled = True
                            Dim retText As String = m_Input.Text

                            If m_DropDown IsNot Nothing AndAlso m_DropDown.Active Then
                                If m_DropDown.GetSelectedItem IsNot Nothing Then
                                    retText = BuildInputText(m_DropDown.GetSelectedItem.CurrentCaption)
                                End If
                            End If

                            CType(Item, InputMenuItem).Text = retText
                            Hide()
                            HideDropDown()

                            Show()
                        ElseIf e.KeyCode = Keys.Escape Then
                            m_AbortClick = False
                            e.Handled = True
                            ' The first Escape only closes an open drop-down. With no list open,
                            ' Escape puts back the committed text and hides without a click.
                            If m_DropDown IsNot Nothing AndAlso m_DropDown.Active Then
                                HideDropDown()
                            Else
                                m_Input.Text = CType(Item, InputMenuItem).Text
                                m_AbortClick = True
                                Hide()

                                Item.RaiseCustomEvent("LostFocusByKey:Escape")
                            End If

                        ElseIf e.KeyCode = Keys.Delete Then
                            m_ChangeEveryKey = True

                        ElseIf m_DropDown IsNot Nothing AndAlso m_DropDown.Active AndAlso (e.KeyCode = Keys.Up OrElse e.KeyCode = Keys.Down) Then
                            If e.KeyCode = Keys.Up Then
                                ' Up from the first entry clears the selection, so the saved typed
                                ' word comes back below. With no selection, Up does nothing.
                                If m_DropDown.GetSelectedItemIndex = 0 Then
                                    m_DropDown.DeSelectItems()
                                ElseIf m_DropDown.GetSelectedItemIndex <> -1 Then
                                    m_DropDown.MoveToPreviousItem()
                                End If
                                e.Handled = True
                            ElseIf e.KeyCode = Keys.Down Then
                                ' When nothing is selected yet, the whole current word is saved
                                ' before Down moves into the list.
                                If m_DropDown.GetSelectedItem Is Nothing Then
                                    m_SearchingExpression = CurrentString(m_Input.Text)
                                End If
                                m_DropDown.MoveToNextItem()
                                e.Handled = True
                            End If

                            ' Cleared before the text is rewritten, so the TextChanged below does
                            ' not start a new auto-complete.
                            m_ChangeEveryKey = False
                            If m_DropDown.GetSelectedItem IsNot Nothing Then
                                m_Input.Text = BuildInputText(m_DropDown.GetSelectedItem.CurrentCaption)
                                m_Input.SelectionStart = m_SelectionStart
                                m_Input.SelectionLength = 0
                            Else
                                m_Input.Text = BuildInputText(m_SearchingExpression)
                                m_Input.SelectionStart = m_SelectionStart
                                m_Input.SelectionLength = 0
                            End If

                        ElseIf m_DropDown IsNot Nothing AndAlso m_DropDown.Active AndAlso e.KeyCode = Keys.Space Then
                            If m_DropDown.GetSelectedItem IsNot Nothing Then
                                e.Handled = True
                                m_ChangeEveryKey = False
                                m_Input.Text = BuildInputText(m_DropDown.GetSelectedItem.CurrentCaption)
                                m_Input.SelectionStart = m_SelectionStart
                                m_Input.SelectionLength = 0
                                ' With the caret at the end, the space is still typed after the
                                ' accepted word. Inside the text the following space already
                                ' exists, so the key press is suppressed.
                                If Not m_Input.TextLength = m_Input.SelectionStart Then
                                    e.SuppressKeyPress = True
                                End If
                            End If
                            HideDropDown()
                        ElseIf m_DropDown IsNot Nothing AndAlso m_DropDown.Active AndAlso e.KeyCode = Keys.Tab Then
                            If m_DropDown.GetSelectedItem IsNot Nothing Then
                                e.Handled = True
                                m_ChangeEveryKey = False
                                m_Input.Text = BuildInputText(m_DropDown.GetSelectedItem.CurrentCaption)
                                m_Input.SelectionStart = m_SelectionStart
                                m_Input.SelectionLength = 0
                            End If
                            HideDropDown()
                        ElseIf m_DropDown IsNot Nothing AndAlso m_DropDown.Active AndAlso (e.KeyCode = Keys.Left OrElse e.KeyCode = Keys.Right OrElse e.KeyCode = Keys.Home OrElse e.KeyCode = Keys.End) Then
                            HideDropDown()
                        Else
                            ' Navigation keys are marked handled here so the textbox does not act
                            ' on them. The actual leave happens in m_Input_KeyUp.
                            If IsNotHandledByInput(e) Then
                                e.Handled = True
                            End If
                        End If
                    Finally
                        m_ShowContext = ""
                        m_HideContext = ""
                    End Try
                End If
            Catch ex As Exception
            End Try
        End Sub

        Private Sub m_Input_Disposed(sender As Object, e As System.EventArgs) Handles m_Input.Disposed
            Try
                ' This only fires for the current textbox, through WithEvents. An outside disposal
                ' therefore also ends the showing state.
                m_Input = Nothing
            Catch ex As Exception
            End Try
        End Sub

        Private Function IsNotHandledByInput(e As KeyEventArgs) As Boolean
            'Special keys not handled by input control, but those have to disable
            'default action
            If m_DropDown IsNot Nothing AndAlso m_DropDown.Active AndAlso (e.KeyCode = Keys.Up OrElse e.KeyCode = Keys.Down) Then
                Return False
            ElseIf e.Modifiers = Keys.Control Then
                Select Case e.KeyCode
                    Case Keys.Down, Keys.Home, Keys.PageDown, Keys.PageUp, Keys.Tab, _
                           Keys.Up, Keys.End, Keys.F3
                        Return True

                    Case Else
                        Exit Select
                End Select
            Else
                ' This branch covers no modifier and any combination other than exactly Ctrl, for
                ' example Shift+Tab.
                Select Case e.KeyCode
                    Case Keys.Down, Keys.F3, Keys.Next, Keys.Prior, Keys.Tab, Keys.Up
                        Return True
                End Select
            End If
            Return False
        End Function

        Private Sub m_Input_KeyUp(sender As Object, e As KeyEventArgs) Handles m_Input.KeyUp
            Try
                If m_Input IsNot Nothing Then
                    m_ShowContext = "m_Input_KeyUp"
                    m_HideContext = "m_Input_KeyUp"
                    Try
                        ' On the release of a leave key the text is committed and the textbox
                        ' hides, which fires the click. The LostFocusByKey event then names the
                        ' key so listeners can move on.
                        If IsNotHandledByInput(e) Then
                            m_AbortClick = False
                            e.Handled = True
                            CType(Item, InputMenuItem).Text = m_Input.Text
                            Hide()
                            HideDropDown()
                            If e.KeyCode = Keys.Up Then
                                Item.RaiseCustomEvent("LostFocusByKey:Up")

                            ElseIf e.KeyCode = Keys.Down Then
                                Item.RaiseCustomEvent("LostFocusByKey:Down")

                            ElseIf e.KeyCode = Keys.Tab Then
                                Item.RaiseCustomEvent("LostFocusByKey:Tab")

                            ElseIf e.KeyCode = Keys.F3 Then
                                Item.RaiseCustomEvent("LostFocusByKey:F3")

                            ElseIf e.KeyCode = Keys.Home Then
                                Item.RaiseCustomEvent("LostFocusByKey:Home")

                            ElseIf e.KeyCode = Keys.End Then
                                Item.RaiseCustomEvent("LostFocusByKey:End")

                            ElseIf e.KeyCode = Keys.PageUp OrElse e.KeyCode = Keys.Prior Then
                                Item.RaiseCustomEvent("LostFocusByKey:PageUp")

                            ElseIf e.KeyCode = Keys.PageDown OrElse e.KeyCode = Keys.Next Then
                                Item.RaiseCustomEvent("LostFocusByKey:PageDown")
                            Else
                                Show()
                            End If
                        ElseIf e.KeyCode = Keys.Escape OrElse e.KeyCode = Keys.Enter Then
                            e.Handled = True
                        End If
                    Finally
                        m_ShowContext = ""
                        m_HideContext = ""
                    End Try

                End If
            Catch ex As Exception
            End Try
        End Sub

        ''' <summary>
        ''' A mouse click may move the caret into another word, so an open list is closed.
        ''' </summary>
        Private Sub m_Input_SelectionChange(sender As Object, e As MouseEventArgs) Handles m_Input.MouseClick
            If m_DropDown IsNot Nothing AndAlso m_DropDown.Active Then
                HideDropDown()
            End If
        End Sub

        '##################################################################################################################
        '#####################################  AUTO-COMPLETE #############################################################
        '##################################################################################################################
        Private Sub UseAutoComplete()
            Try
                ' Only the part of the word before the caret is searched. An empty result, for
                ' example when the caret follows a space, closes the list.
                Dim searchingText As String = GetSearchingString(m_Input.Text)
                If Not String.IsNullOrEmpty(searchingText) Then
                    Dim textChanged As New InputMenuItem.TextChanged(CType(Item, InputMenuItem))
                    textChanged.SearchText = searchingText
                    ' The request carries this body, so a result that resolves asynchronously can
                    ' later be passed to ResolvedAsync. In that case nothing is shown here.
                    textChanged.m_InputBody = Me
                    AutoComplete(textChanged)
                    If Not textChanged.ResolveAsync Then
                        If textChanged.ShowDropDown Then
                            ShowDropDown(textChanged)
                        Else
                            HideDropDown()
                        End If
                    End If
                Else
                    HideDropDown()
                End If
            Catch ex As Exception
            End Try
        End Sub

        ''' <summary>
        ''' Returns the text from the start of the caret's word up to the caret. For "foo bar baz"
        ''' with the caret at 6: startPos 3, endPos 7, Substring(4, 7-3-1-1) gives "ba".
        ''' </summary>
        Private Function GetSearchingString(s As String) As String
            Dim searchingText As String = ""
            Dim pos As Integer = m_Input.SelectionStart
            Dim startPos As Integer

            If pos > 0 Then
                startPos = s.LastIndexOf(" ", pos - 1)
            Else
                startPos = -1
            End If
            Dim endPos As Integer = s.IndexOf(" ", pos)
            If startPos = -1 AndAlso endPos = -1 Then
                ' With no space on either side, the length works out to pos. For "abc" with the
                ' caret at 2 this gives "ab".
                searchingText = s.Substring(0, s.Length - startPos - 1 - (s.Length - pos))
            ElseIf startPos = -1 Then
                searchingText = s.Substring(0, endPos - startPos - 1 - (endPos - pos))
            ElseIf endPos = -1 Then
                searchingText = s.Substring(startPos + 1, s.Length - startPos - 1 - (s.Length - pos))
            Else
                searchingText = s.Substring(startPos + 1, endPos - startPos - 1 - (endPos - pos))
            End If
            Return searchingText
        End Function

        ''' <summary>
        ''' Like GetSearchingString, but it returns the whole word around the caret. For "foo bar
        ''' baz" with the caret at 6 this gives "bar".
        ''' </summary>
        Private Function CurrentString(s As String) As String
            Dim searchingText As String = ""
            Dim pos As Integer = m_Input.SelectionStart
            Dim startPos As Integer
            If pos > 0 Then
                startPos = s.LastIndexOf(" ", pos - 1)
            Else
                startPos = -1
            End If
            Dim endPos As Integer = s.IndexOf(" ", pos)
            If startPos = -1 AndAlso endPos = -1 Then
                searchingText = s
            ElseIf startPos = -1 Then
                searchingText = s.Substring(0, endPos)
            ElseIf endPos = -1 Then
                searchingText = s.Substring(startPos + 1, s.Length - startPos - 1)
            Else
                searchingText = s.Substring(startPos + 1, endPos - startPos - 1)
            End If

            Return searchingText
        End Function

        ''' <summary>
        ''' Replaces the word under the caret with addExpression, keeps the text on both sides, and
        ''' stores the caret just after the new word in m_SelectionStart. For "foo ba baz" with the
        ''' caret at 6 and "bark": startPos 3, endPos 6, result "foo bark baz", caret 3+4+1 = 8.
        ''' </summary>
        Private Function BuildInputText(addExpression As String) As String
            Dim s As String = ""
            Dim pos As Integer = m_Input.SelectionStart
            Dim startPos As Integer
            If pos > 0 Then
                startPos = m_Input.Text.LastIndexOf(" ", pos - 1)
            End If
            Dim endPos As Integer = m_Input.Text.IndexOf(" ", pos)
            If startPos = -1 AndAlso endPos = -1 Then
                s = addExpression
                m_SelectionStart = s.Length
            ElseIf startPos = -1 Then
                ' The word is at the start: "ba baz" with the caret at 2 and "bark" gives "bark
                ' baz" with the caret at 4.
                s = addExpression & m_Input.Text.Substring(endPos)
                m_SelectionStart = addExpression.Length
            ElseIf endPos = -1 Then
                s = m_Input.Text.Substring(0, startPos) & " " & addExpression
                m_SelectionStart = s.Length
            Else
                s = m_Input.Text.Substring(0, startPos) & " " & addExpression & m_Input.Text.Substring(endPos)
                m_SelectionStart = startPos + addExpression.Length + 1
            End If

            Return s
        End Function

        Private Sub ShowDropDown(textChanged As InputMenuItem.TextChanged)
            ' The list is placed against the item's rectangle in container coordinates.
            Dim rect As New Rectangle(Bar.PositionInContainer.X + Position.X, Bar.PositionInContainer.Y + Position.Y, Size.Width, Size.Height)
            Dim tb As Form = Form.ActiveForm

            ' The list is only shown while the host form is active and there is at least one
            ' entry. Otherwise any existing list stays as it is.
            If tb IsNot Nothing AndAlso Bar IsNot Nothing AndAlso Bar.Container IsNot Nothing AndAlso tb.Equals(Bar.Container.Host.GetForm) _
               AndAlso textChanged.ListItems IsNot Nothing AndAlso textChanged.ListItems.Count > 0 Then
                If m_DropDown IsNot Nothing Then
                    HideDropDown()
                End If
                m_DropDown = New DropDown
                Dim items As ListItems = textChanged.ListItems
                ' A clone of the entries is kept on the item. m_DropDown_Click maps the clicked
                ' value back to a caption through this copy.
                CType(Item, InputMenuItem).List = CType(items.Clone(), ListItems)
                If m_DropDown IsNot Nothing AndAlso Not items.Count = 0 Then
                    m_DropDown.ShowListDropDown(Bar.Container, rect, items, False)
                End If
                ' Focus goes back to the textbox if showing the list took it, so typing can go on.
                If Not m_Input.Focused Then
                    m_Input.Focus()
                End If
            End If
        End Sub

        Private Sub HideDropDown()
            ' Does nothing unless the item uses auto-complete. Each hide increments the item's
            ' m_seqno under a lock and resets m_ChangeEveryKey, so only a new user edit starts a
            ' search again.
            If Item IsNot Nothing AndAlso CType(Item, InputMenuItem).UseAutoComplete Then
                SyncLock Me
                    CType(Item, InputMenuItem).m_seqno += 1
                End SyncLock
                m_ChangeEveryKey = False
                If m_DropDown IsNot Nothing Then
                    m_DropDown.Hide(False)
                    m_DropDown = Nothing
                End If
            End If
        End Sub

        ''' <summary>
        ''' Receives a search result that finishes after UseAutoComplete has returned. An empty
        ''' list, or one that is not meant to be shown, closes the drop-down.
        ''' </summary>
        Friend Sub ResolvedAsync(textChanged As InputMenuItem.TextChanged)
            Try
                If textChanged.ListItems IsNot Nothing AndAlso textChanged.ListItems.Count > 0 AndAlso textChanged.ShowDropDown Then
                    CType(Item, InputMenuItem).List = textChanged.ListItems
                    ShowDropDown(textChanged)
                Else
                    HideDropDown()
                End If
            Catch ex As Exception
            End Try
        End Sub

        ''' <summary>
        ''' A clicked entry replaces the current word in the same way as Enter, Tab or Space. The
        ''' textbox keeps focus so the user can keep typing.
        ''' </summary>
        Private Sub m_DropDown_Click(sender As DropDown, value As Object) Handles m_DropDown.Click
            If value IsNot Nothing Then
                m_ChangeEveryKey = False
                m_Input.Text = BuildInputText(CType(Item, InputMenuItem).List.GetItem(value).CurrentCaption)
                m_Input.SelectionStart = m_SelectionStart
                m_Input.SelectionLength = 0
                If m_Input IsNot Nothing AndAlso Not m_Input.Focused Then
                    m_Input.Focus()
                End If
            End If
        End Sub

    End Class
End Namespace
