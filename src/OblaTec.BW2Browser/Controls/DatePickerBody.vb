' A toolbar item body that shows a date as text with a drop-down arrow in its right ButtonSize
' pixels, and lets the user either type the date or pick it from a calendar drop-down. A press on
' the arrow raises BeforeShowDropdown and may open the date drop-down, whose choice comes back
' through OnDropDownClicked wrapped in BeforeClick and AfterClick control events. A press
' elsewhere calls Show, which lays a borderless text box over the body and hooks bar deactivation,
' item removal and container mouse-down. Each of those hooks, and Enter, Escape or Tab, runs
' DeactivateInput, which parses the text into SelectedDate and calls Hide to unhook, remove and
' schedule disposal of the box.
Option Strict On

Imports System
Imports System.Drawing
Imports System.Windows.Forms
Imports OblaTec.BW2Browser.Forms
Imports OblaTec.BW2Browser.Skin
Imports OblaTec.BW2Browser.Tools

Namespace Controls
    Friend Class DatePickerBody
        Inherits BarBody


        ''' <summary>
        ''' Width in pixels of the arrow zone at the right edge; sizing, drawing and hit testing all
        ''' use it. Being Shared, a change affects every date picker body.
        ''' </summary>
        Friend Shared ButtonSize As Integer = 10
        Friend Shared SpaceBetween As Integer = 4


        ''' <summary>
        ''' Read by Hide: while False, hiding the text box also clicks the item. The shown code only
        ''' ever sets it to False.
        ''' </summary>
        Private m_AbortClick As Boolean = False

        ''' <summary>
        ''' Set at the start of Show so a second Show exits while the box is up; cleared when focus
        ''' reset fails or in DeactivateInput.
        ''' </summary>
        Private m_Showing As Boolean = False

        ''' <summary>
        ''' Every deactivation path checks this before committing; the shown code never changes it
        ''' from True.
        ''' </summary>
        Private m_Correct As Boolean = True


        Private WithEvents m_Bar As ToolBar
        Private m_HoverRectangle As Rectangle
        Private WithEvents m_Input As BW2TextBoxControl

        ''' <summary>
        ''' Labels appended to the text box history in Show and Hide to record which path triggered
        ''' them; the key handler resets both in its Finally.
        ''' </summary>
        Private m_ShowContext As String = ""
        Private m_HideContext As String = ""

        Private m_regainFocus As Boolean = False

        Friend Sub New(ByVal Item As DatePickerMenuItem, ByVal Bar As SimpleToolBar)
            MyBase.New(Item, Bar)
            m_Bar = Bar
            m_HoverRectangle = New Rectangle(Position, Size)
        End Sub

        Protected Overrides Sub OnDispose()
            MyBase.OnDispose()
        End Sub

        ''' <summary>
        ''' The width is Item.Size, or with AutoSize the larger of that and caption width plus arrow
        ''' and gap: a 60 px caption gives 60+10+4 = 74, beating an Item.Size of 50. A vertical bar
        ''' swaps the axes so the length runs along the height.
        ''' </summary>
        Protected Overrides Sub OnSetSize(ByVal Draw As Forms.Drawing, ByVal MaxSize As Size)
            Dim borderWidth As Integer = Item.Size
            If Item.AutoSize Then
                Dim textWidth As Integer = CInt(Me.Skin.ControlSkin.MeasureString(Draw.GetGraphics(), Item.m_CurrentCaption).Width)
                textWidth += ButtonSize + SpaceBetween
                borderWidth = Math.Max(borderWidth, textWidth)
            End If
            If (Not Vertical) Then
                Size = New Size(borderWidth, Skin.ControlSkin.MenuItemHeight)
            Else
                Size = New Size(Skin.ControlSkin.MenuItemHeight, borderWidth)
            End If
        End Sub


        Protected Overrides Sub OnRefresh(ByVal Draw As Forms.Drawing, ByVal Hover As Boolean, ByVal Pressing As Boolean, ByVal Pressed As Boolean)
            ' A disabled item or bar drops all hover and press states so no highlight is drawn;
            ' the disabled overlay at the end greys the body instead.
            If Not Item.Enabled OrElse Not m_Bar.Enabled Then
                Pressing = False
                Hover = False
                Pressed = False
            End If

            'draw base
            Skin.ControlSkin.DrawInput(Draw, New Rectangle(Nothing, Size), ControlState.Enabled, ControlType.[Default])

            'draw hover
            Dim buttonState As ControlState
            If Hover Then
                buttonState = ControlState.Hover
                If (Pressing Or Pressed) Then
                    buttonState = (buttonState Or ControlState.Pressing) Or ControlState.Pressed
                End If

                ' The arrow highlight is drawn only when Me(Cursor.Position) is inside the arrow
                ' zone: with width 74 the value must exceed 64.
                If Me(Cursor.Position) > Size.Width - ButtonSize Then
                    m_HoverRectangle = New Rectangle(New Point(Size.Width - ButtonSize, 0), New Size(ButtonSize, Size.Height))
                    Skin.ControlSkin.DrawMenuItemBackground(Draw, m_HoverRectangle, Item.SubStyle, m_Bar.DefaultItemSubStyle, buttonState)
                    Skin.ControlSkin.DrawMenuItemBorder(Draw, m_HoverRectangle, Item.SubStyle, m_Bar.DefaultItemSubStyle, buttonState)
                End If
            End If

            ' The caption is always drawn in the enabled state, left aligned and trimmed with an
            ' ellipsis when too long.
            Skin.ControlSkin.DrawTextAndImage(Draw, New Rectangle(Nothing, Me.Size), ControlState.Enabled, Item.CurrentCaption, Nothing, New TextRenderInfo(Global.OblaTec.BW2Browser.Skin.TextAlignment.Left, Global.OblaTec.BW2Browser.Skin.TextAlignment.Center, StringTrimming.EllipsisCharacter), Nothing)
            Try
                ' The arrow icon sits in a 16x16 box one pixel into the arrow zone; when not
                ' hovering buttonState keeps its default value. Any drawing exception is swallowed
                ' so the refresh still finishes.
                Skin.ControlSkin.DrawImage(Draw, New Rectangle(Size.Width - ButtonSize + 1, 2, 16, 16), "DropDownToolBarButton", buttonState, New IconInfo(IconAlignment.Center, IconAlignment.Center))
            Catch
            End Try

            ' Drawn last so the disabled background covers both caption and arrow.
            If Not Item.Enabled OrElse Not m_Bar.Enabled Then
                Skin.ControlSkin.DrawMenuItemBackground(Draw, New Rectangle(Nothing, Size), Item.SubStyle, m_Bar.DefaultItemSubStyle, ControlState.Disabled)
            End If
        End Sub

        Private Sub Show()
            If m_Showing Then Exit Sub
            m_Showing = True
            ' If clearing the focus control throws, the flag is rolled back and no box is created,
            ' so a later press can try again.
            Try
                FormHost.FocusControl = Nothing
            Catch
                m_Showing = False
                Exit Sub
            End Try

            FormHost.FocusControl = Bar
            m_regainFocus = True

            m_Input = New BW2TextBoxControl

            ' The diagnostic name gets the control and business item only when each lookup
            ' succeeds; a failing one is left out by its own Try.
            Dim strName As String = "MenuBarInput[" & Item.Key & "]"
            Try
                strName &= " on control " & Bar.ParentControlName
            Catch
            End Try
            Try
                strName &= " on item " & Bar.Container.BusinessItem.ToString()
            Catch
            End Try
            m_Input.Name = strName

            ' Screen placement is the body position shifted by the bar's position in the container
            ' plus PageRowsAreaHeight, then by (3,2); the Location of (2,1) set below is replaced
            ' by this value.
            Dim _Location As System.Drawing.Point = m_Position
            _Location.Offset(Bar.PositionInContainer.X, Bar.PositionInContainer.Y + Bar.Container.PageRowsAreaHeight)

            m_Input.Multiline = False
            m_Input.AcceptsTab = True
            m_Input.Font = Skin.ControlSkin.Font
            m_Input.BackColor = Skin.ControlSkin.InputBackColor

            m_Input.BorderStyle = System.Windows.Forms.BorderStyle.None
            ' Four pixels narrower and two shorter than the body so the box fits inside its drawn
            ' border.
            m_Input.Size = New System.Drawing.Size(m_Size.Width - 4, m_Size.Height - 2)
            m_Input.Location = New System.Drawing.Point(2, 1)
            ' Prefilled with the short date form; DeactivateInput parses the text back with
            ' DateTime.TryParse.
            m_Input.Text = CType(Item, DatePickerMenuItem).SelectedDate.ToShortDateString
            m_Input.Enabled = Item.Enabled
            _Location.Offset(3, 2)
            m_Input.Location = _Location

            m_Input.AddHistory("Show() " & m_ShowContext)
            m_ShowContext = ""

            ' Added to the container box and brought to front so it paints over the bar.
            Bar.Container.Box.Controls.Add(m_Input)
            m_Input.BringToFront()


            ' These three handlers must match the three RemoveHandler calls in Hide, or a later
            ' event would still fire this body's deactivation.
            AddHandler Bar.BaseItem.OnRemove, AddressOf RemoveMenuItemHandler
            AddHandler Bar.DeActivate, AddressOf HideEventHandler
            AddHandler Bar.Container.Box.MouseDown, AddressOf MouseDownEventHandler

            m_Input.SendAllKeyEvents = True
            m_Input.Focus()
            Bar.InvalidateDisplay()
            m_Input.AddHistory("Focus() called")
        End Sub

        ''' <summary>
        ''' Enter, Escape and Tab all commit the typed text the same way; Escape does not discard
        ''' it. Other keys are left to the text box.
        ''' </summary>
        Private Sub m_Input_KeyDown(sender As Object, e As System.Windows.Forms.KeyEventArgs) Handles m_Input.KeyDown
            Try
                If m_Input Is Nothing Then Exit Sub
                m_ShowContext = "m_Input_KeyDown"
                m_HideContext = "m_Input_KeyDown"
                Try
                    If m_Showing Then
                        If e.KeyCode = Keys.Enter Or e.KeyCode = Keys.Escape Or e.KeyCode = Keys.Tab Then
                            m_AbortClick = False
                            e.Handled = True

                            ' The Finally below clears the context only after DeactivateInput
                            ' returns, so Hide still records it.
                            If m_Correct Then
                                m_HideContext = "HideEventHandler"
                                DeactivateInput()
                            End If
                        End If

                    End If
                Finally
                    m_ShowContext = ""
                    m_HideContext = ""
                End Try


            Catch ex As Exception
            End Try

        End Sub

        ''' <summary>
        ''' A mouse-down anywhere on the container box commits and closes the editor.
        ''' </summary>
        Private Sub MouseDownEventHandler(sender As Object, e As System.Windows.Forms.MouseEventArgs)


            If m_Correct Then
                m_HideContext = "MouseDownEventHandler"
                DeactivateInput()
            End If

        End Sub


        Private Sub HideEventHandler(sender As Forms.Control, nextactive As Forms.Control)
            If m_Correct Then
                m_HideContext = "HideEventHandler"
                DeactivateInput()
            End If
        End Sub

        Private Sub RemoveMenuItemHandler(ByVal sender As Tools.MenuItem)
            If m_Correct Then
                m_HideContext = "RemoveMenuItemHandler"
                DeactivateInput()
            End If
        End Sub

        ''' <summary>
        ''' Text that does not parse, such as an empty box, leaves SelectedDate unchanged but still
        ''' closes the editor. Any exception here is swallowed.
        ''' </summary>
        Private Sub DeactivateInput()
            Try


                ' Once Hide has cleared m_Input, later calls from another hook become no-ops.
                If m_Input Is Nothing Then Exit Sub

                m_Input.AddHistory("DeactivateInput()")
                If Not Item Is Nothing Then
                    Dim dteValue As DateTime
                    If DateTime.TryParse(m_Input.Text, dteValue) Then
                        CType(Item, DatePickerMenuItem).SelectedDate = dteValue
                    End If
                    m_Showing = False
                End If

                Hide()

            Catch ex As Exception

            End Try
        End Sub

        ''' <summary>
        ''' m_Input is cleared before the handlers are removed, so a reentrant deactivation sees
        ''' Nothing. Disposal is deferred through DisposeControlLater rather than done here. The
        ''' redraw is skipped while bar updates are suspended, and the item is clicked whenever
        ''' m_AbortClick is False, even if no box was open.
        ''' </summary>
        Private Sub Hide()
            Dim inp As BW2TextBoxControl = Nothing
            m_regainFocus = False
            If Not m_Input Is Nothing Then
                m_Input.AddHistory("Hide() begin " & m_HideContext)


                inp = m_Input
                m_Input = Nothing

                RemoveHandler Bar.BaseItem.OnRemove, AddressOf RemoveMenuItemHandler
                RemoveHandler Bar.DeActivate, AddressOf HideEventHandler
                RemoveHandler Bar.Container.Box.MouseDown, AddressOf MouseDownEventHandler

                Bar.Container.Box.Controls.Remove(inp)

                inp.Hide()
                inp.AddHistory("DisposeControlLater() scheduled")
                Bar.Container.App.DisposeControlLater(inp)
            End If
            If (Not Bar.IsUpdateSuspended) Then
                Bar.InvalidateDisplay()
            End If

            If m_AbortClick = False Then
                Item.Click()
            End If
            If Not inp Is Nothing Then
                inp.AddHistory("Hide() end")
            End If
        End Sub


        ''' <summary>
        ''' A press while a drop-down is active only closes it; the next press is needed to act on
        ''' the body.
        ''' </summary>
        Protected Overrides Sub OnMouseDown(x As Integer, y As Integer, Button As MouseButtons)
            If Not Bar.m_DropDown Is Nothing Then
                If Bar.m_DropDown.Active Then
                    Bar.m_DropDown.Hide()
                    Bar.m_DropDown = Nothing
                    Exit Sub
                End If
            End If

            Dim HoverButtonRectangle As New Rectangle(Me.Size.Width - ButtonSize, 0, ButtonSize, Size.Height)
            If HoverButtonRectangle.Contains(x, y) Then

                Dim SelectDate As Boolean = True
                Dim theDate As Date = CType(Item, DatePickerMenuItem).SelectedDate
                Dim args As New DatePickerMenuItem.BeforeShowDropdown
                args.MenuItemName = Item.Key
                args.SelectedDate = theDate
                ' A handler can replace the date shown in the calendar and, through AllowClick,
                ' stop the drop-down from opening; unhandled, it opens on the current date.
                Bar.Container.RaiseControlEvent(Bar, args)
                If args.Handled Then
                    theDate = args.SelectedDate
                    SelectDate = args.AllowClick
                End If
                If SelectDate Then
                    Bar.m_DropDown = New DropDown
                    ' The drop-down is anchored to the body's rectangle in container coordinates,
                    ' built from the bar rectangle plus the body position.
                    Dim _Rectangle As New Rectangle(CInt(Bar.Rect.X + Position.X), CInt(Bar.Rect.Y + Position.Y), Size.Width, Size.Height)
                    Bar.m_DropDown.ShowDateDropDown(Bar.Container, _Rectangle, theDate, "Short Date", Me)
                End If
                Exit Sub
            End If

            ' A press outside the arrow zone opens the text editor.
            Me.Show()
        End Sub


        ''' <summary>
        ''' The value is ignored unless it is a date, not the default Date value, and different from
        ''' the current selection.
        ''' </summary>
        Protected Overrides Sub OnDropDownClicked(ByVal sender As DropDown, ByVal value As Object)
            If value IsNot Nothing Then


                If IsDate(value) Then

                    Dim dte As Date = CType(value, Date)
                    If dte <> Nothing Then
                        Dim itm As DatePickerMenuItem = CType(Item, DatePickerMenuItem)
                        If itm.SelectedDate.CompareTo(dte) <> 0 Then

                            Dim accept As Boolean = False
                            ' args.SelectedDate starts as the old date, so a handler that allows
                            ' the click without setting it keeps the selection unchanged. Handled
                            ' without AllowClick discards the pick.
                            Dim args As New DatePickerMenuItem.BeforeClick
                            args.MenuItemName = itm.Key
                            args.SelectedDate = itm.SelectedDate
                            Bar.Container.RaiseControlEvent(Bar, args)
                            If args.Handled Then
                                If args.AllowClick Then
                                    accept = True
                                    itm.SelectedDate = args.SelectedDate
                                End If
                            Else
                                accept = True
                                itm.SelectedDate = CType(value, Date)
                            End If

                            ' On acceptance AfterClick reports the new date, the tooltip becomes
                            ' its short form, and the item is clicked with the left button before
                            ' the bar redraws.
                            If accept Then
                                Dim args2 As New DatePickerMenuItem.AfterClick
                                args2.MenuItemName = itm.Key
                                args2.SelectedDate = itm.SelectedDate
                                Bar.Container.RaiseControlEvent(Bar, args2)
                                Me.Item.SetToolTipTextKey(itm.SelectedDate.ToShortDateString)
                                Me.Item.Click(MouseButtons.Left)
                                Bar.Refresh()
                            End If
                        End If

                    End If

                End If

            End If
        End Sub

    End Class
End Namespace
