' Drag, hover, click and paint handling for the horizontal and vertical splitters of a FormHost,
' plus the public properties that read and set their positions, states and allowed features. The
' skin's GetSplitterArea hit test turns each mouse point into a splitter area, and its
' DrawSplitter paints the result. A press records m_ActiveSplitter and m_SplitterAreaPressed.
' Mouse moves then either drag through MoveSplitter or update the hover area and cursor. A release
' either toggles minimize or maximize through CurrentSplitterState or ends the drag with a full
' Arrange. Both splitters share m_SplitterAreaPressed, m_ActiveSplitter and the position and size
' fields.
Imports OblaTec.BW2Browser.Interop
Imports OblaTec.BW2Browser.Skin
Imports OblaTec.BW2Browser.Controls
Imports System.Runtime.InteropServices
Namespace Forms


    Partial Public Class FormHost
        Inherits Control
        Implements IScrollable


#Region "Events"

#Region "Forms Stuff"


#Region "LAYOUT"


#Region "FIELDS"


        'Horizontal


        'Vertical

#End Region 'Fields


#Region "Mouse Events"


        ''' <summary>
        ''' The mouse is moving over the horizontal splitter
        ''' </summary>
        ''' <param name="sender">The underlying PictureBox</param>
        ''' <param name="e">Mouse event arguments</param>
        Private Sub m_HorizontalSplitter_MouseMove(sender As Object, e As MouseEventArgs) Handles m_HorizontalSplitter.MouseMove

            ' The hit-test path runs only when the splitter has a minimize or maximize button; a
            ' splitter with neither only needs move handling, which the Else branch gives.
            If (m_Current_AllowedHorizontalSplitterFeature And SplitterFeature.Minimize) = SplitterFeature.Minimize OrElse _
                    (m_Current_AllowedHorizontalSplitterFeature And SplitterFeature.Maximize) = SplitterFeature.Maximize Then

                ' The skin decides which part of the splitter is under the mouse from the client
                ' rectangle, the current state and which buttons are shown, so drawing and hit
                ' testing agree on the same layout.
                Dim Area As SplitterArea = Skin.ControlSkin.GetSplitterArea(Me.m_HorizontalSplitter.ClientRectangle, _
                        e.X, e.Y, Me.m_HorizontalSplitterState, _
                        (m_Current_AllowedHorizontalSplitterFeature And SplitterFeature.Minimize) = SplitterFeature.Minimize, _
                        (m_Current_AllowedHorizontalSplitterFeature And SplitterFeature.Maximize) = SplitterFeature.Maximize, _
                        SplitterDirection.Horizontal)
                ' The comparison uses the area stored on the previous move, before the
                ' pressed-area adjustment below, so a repaint happens only when the hovered part
                ' really changes.
                Dim Changed As Boolean = Area <> Me.m_HorizontalSplitterArea

                ' A splitter that may not be moved never shows a resize cursor; the cursor logic
                ' below can still set Default again but never turns this back into SizeWE unless a
                ' drag is active.
                If (m_Current_AllowedHorizontalSplitterFeature And SplitterFeature.Move) <> SplitterFeature.Move Then
                    Me.m_HorizontalSplitter.Cursor = Cursors.Default
                End If

                ' Dragging is only allowed in the Normal state, so a minimized or maximized
                ' splitter ignores mouse moves even while the button is held. MoveSplitter does
                ' nothing unless m_ActiveSplitter was set on press.
                If Me.m_HorizontalSplitterPressed AndAlso (Me.m_HorizontalSplitterState And SplitterState.Normal) = SplitterState.Normal Then
                    MoveSplitter(e.X, e.Y)
                End If

                ' While this splitter is being dragged the resize cursor stays, even when the
                ' pointer passes over a button area or leaves the splitter.
                If m_ActiveSplitter = SplitterType.Horizontal Then
                    Me.m_HorizontalSplitter.Cursor = Cursors.SizeWE
                Else
                    ' When no drag is active, the cursor depends on the hovered area: buttons get
                    ' the arrow, and the handle gets the resize cursor only if a move is possible.
                    Select Case Area
                        Case SplitterArea.Minimize, SplitterArea.Maximize
                            Me.m_HorizontalSplitter.Cursor = Cursors.Default
                        Case Else
                            ' A minimized or maximized splitter cannot be dragged, so it shows the
                            ' arrow anywhere on it.
                            If (Me.m_HorizontalSplitterState And SplitterState.Minimized) = SplitterState.Minimized OrElse (Me.m_HorizontalSplitterState And SplitterState.Maximized) = SplitterState.Maximized Then
                                Me.m_HorizontalSplitter.Cursor = Cursors.Default
                            Else
                                ' If the press started on a button, moving onto the handle must
                                ' not suggest a drag, because the press never activated one.
                                If Me.m_HorizontalSplitterPressed Then
                                    If Me.m_SplitterAreaPressed = SplitterArea.Minimize OrElse Me.m_SplitterAreaPressed = SplitterArea.Maximize Then
                                        Me.m_HorizontalSplitter.Cursor = Cursors.Default
                                        Exit Select
                                    End If
                                End If

                                ' A held button with the pointer off the splitter, or a splitter
                                ' without the Move feature, shows the arrow; otherwise the handle
                                ' shows SizeWE.
                                If (Me.m_HorizontalSplitterPressed AndAlso Area = SplitterArea.OutSplitter) OrElse (m_Current_AllowedHorizontalSplitterFeature And SplitterFeature.Move) <> SplitterFeature.Move Then
                                    Me.m_HorizontalSplitter.Cursor = Cursors.Default
                                Else
                                    Me.m_HorizontalSplitter.Cursor = Cursors.SizeWE
                                End If
                            End If
                    End Select

                End If


                ' The new area is stored for the next Changed test and for MouseUp, which reads it
                ' to decide whether a button was released.
                Me.m_HorizontalSplitterArea = Area
                ' Example: press on Minimize sets m_SplitterAreaPressed to Minimize; moving onto
                ' Maximize stores OutSplitter instead, so no other button lights up and MouseUp
                ' will not toggle Maximize.
                If Me.m_SplitterAreaPressed <> SplitterArea.OutSplitter AndAlso Not Me.m_SplitterAreaPressed = Area Then
                    'Some area has been pressed. Another area has been pressed. Don't change this state
                    Me.m_HorizontalSplitterArea = SplitterArea.OutSplitter
                End If

                ' Refresh repaints at once, so the skin draws the new hover area before the next
                ' mouse event.
                If Changed Then Me.m_HorizontalSplitter.Refresh()

            Else
                ' Without buttons, a splitter lacking the Move feature just keeps the arrow and
                ' ignores the move.
                If (m_Current_AllowedHorizontalSplitterFeature And SplitterFeature.Move) <> SplitterFeature.Move Then
                    Me.m_HorizontalSplitter.Cursor = Cursors.Default
                    Exit Sub
                End If

                ' With only moving possible, the whole splitter is a handle, so the resize cursor
                ' is shown over all of it and MoveSplitter follows the pointer whenever a drag is
                ' active.
                Me.m_HorizontalSplitter.Cursor = Cursors.SizeWE
                MoveSplitter(e.X, e.Y)
            End If

        End Sub

        ''' <summary>
        ''' The mouse is leaving the horizontal splitter
        ''' </summary>
        ''' <param name="sender">The underlying PictureBox</param>
        ''' <param name="e">Mouse event arguments</param>
        Private Sub m_HorizontalSplitter_MouseLeave(sender As Object, e As EventArgs) Handles m_HorizontalSplitter.MouseLeave
            ' Leaving only matters when buttons exist, because only then does the hover area drive
            ' which button is highlighted.
            If (m_Current_AllowedHorizontalSplitterFeature And SplitterFeature.Minimize) = SplitterFeature.Minimize OrElse _
                    (m_Current_AllowedHorizontalSplitterFeature And SplitterFeature.Maximize) = SplitterFeature.Maximize Then
                ' The stored area is reset to the handle so no button stays highlighted once the
                ' pointer is gone; the resize cursor is restored for the next entry.
                Me.m_HorizontalSplitter.Cursor = Cursors.SizeWE
                Me.m_HorizontalSplitterArea = SplitterArea.SplitterHandle
                Me.m_HorizontalSplitter.Refresh()
            End If
        End Sub


        ''' <summary>
        ''' The horizontal splitter is no longer pressed
        ''' </summary>
        ''' <param name="sender">The underlying PictureBox</param>
        ''' <param name="e">Mouse event arguments</param>
        Private Sub m_HorizontalSplitter_MouseUp(sender As Object, e As MouseEventArgs) Handles m_HorizontalSplitter.MouseUp
            ' Any exception ends the handler without further action, so the pressed flags below
            ' are then not reset.
            Try
                ' AndAlso binds tighter than OrElse, so this reads as: released over Minimize with
                ' Minimize allowed, or released over Maximize with Maximize allowed. The area is
                ' the one stored by the last MouseMove.
                If m_HorizontalSplitterArea = SplitterArea.Minimize AndAlso (m_Current_AllowedHorizontalSplitterFeature And SplitterFeature.Minimize) = SplitterFeature.Minimize OrElse _
                    m_HorizontalSplitterArea = SplitterArea.Maximize AndAlso (m_Current_AllowedHorizontalSplitterFeature And SplitterFeature.Maximize) = SplitterFeature.Maximize Then
                    'Minimize or Maximize
                    m_ActiveSplitter = SplitterType.None
                    ' The release point is hit-tested again and must equal the area where the
                    ' press started. A press on Minimize released on Maximize therefore toggles
                    ' nothing.
                    If m_SplitterAreaPressed = Skin.ControlSkin.GetSplitterArea(Me.m_HorizontalSplitter.ClientRectangle, _
                        e.X, e.Y, Me.m_HorizontalSplitterState, _
                        (m_Current_AllowedHorizontalSplitterFeature And SplitterFeature.Minimize) = SplitterFeature.Minimize, _
                        (m_Current_AllowedHorizontalSplitterFeature And SplitterFeature.Maximize) = SplitterFeature.Maximize, _
                        SplitterDirection.Horizontal) Then
                        'A splitter area is pressed. Find out if the mouse is over the same splitter area as where the left mouse button was pressed.
                        If (m_HorizontalSplitterArea And SplitterArea.Minimize) = SplitterArea.Minimize AndAlso (m_HorizontalSplitterState And SplitterState.Minimized) = SplitterState.Minimized Then
                            'A minimize splitter area is pressed and the splitter is in minimized state. Change to NORMAL state.
                            Me.CurrentSplitterState(SplitterDirection.Horizontal) = SplitterState.Normal
                        ElseIf (m_HorizontalSplitterArea And SplitterArea.Minimize) = SplitterArea.Minimize AndAlso (m_HorizontalSplitterState And SplitterState.Normal) = SplitterState.Normal Then
                            'A minimize splitter area is pressed and the splitter is in normal state. Change to MINIMIZED state.
                            Me.CurrentSplitterState(SplitterDirection.Horizontal) = SplitterState.Minimized

                        ElseIf (m_HorizontalSplitterArea And SplitterArea.Maximize) = SplitterArea.Maximize AndAlso (m_HorizontalSplitterState And SplitterState.Maximized) = SplitterState.Maximized Then
                            'A maximize splitter area is pressed and the splitter is in maximized state. Change to NORMAL state.
                            Me.CurrentSplitterState(SplitterDirection.Horizontal) = SplitterState.Normal
                        ElseIf (m_HorizontalSplitterArea And SplitterArea.Maximize) = SplitterArea.Maximize AndAlso (m_HorizontalSplitterState And SplitterState.Normal) = SplitterState.Normal Then
                            'A maximize splitter area is pressed and the splitter is in normal state. Change to MAXIMIZED state.
                            Me.CurrentSplitterState(SplitterDirection.Horizontal) = SplitterState.Maximized
                        End If

                    End If
                ElseIf m_ActiveSplitter = SplitterType.Horizontal Then
                    ' A plain drag ends here. During the drag only the splitters were placed
                    ' unless m_ArrangeOnSize is set, so the full layout runs once now.
                    m_ActiveSplitter = SplitterType.None
                    'No longer moving the splitter
                    If Not Me.m_ArrangeOnSize Then Arrange()
                End If

                ' Clearing the pressed flag and pressed area ends the gesture, so later moves
                ' neither drag nor keep the pressed-area guard.
                Me.m_HorizontalSplitterPressed = False
                Me.m_SplitterAreaPressed = SplitterArea.OutSplitter
                Me.m_HorizontalSplitter.Refresh()
                ' Both splitters are repainted so neither keeps a pressed or hovered look after
                ' the release.
                Me.m_VerticalSplitter.Refresh()
            Catch ex As Exception

            End Try
        End Sub

        ''' <summary>
        ''' The horizontal splitter needs to be drawn
        ''' </summary>
        ''' <param name="sender">The underlying PictureBox</param>
        ''' <param name="e">PaintEventArgs</param>
        Private Sub m_HorizontalSplitter_Paint(sender As Object, e As PaintEventArgs) Handles m_HorizontalSplitter.Paint
            ' Without a drawing helper there is nothing to paint with, so the splitter keeps
            ' whatever was drawn before.
            If m_Draw Is Nothing Then Exit Sub

            Dim G As Graphics = e.Graphics

            ' The helper is shared, so its back colour and session are set for this splitter on
            ' every paint before drawing.
            m_Draw.BackColor = Me.Container.Backcolor
            ' The session covers the whole splitter from its own origin; it must be closed by
            ' EndSession below.
            m_Draw.StartSession(G, New Point, Me.m_HorizontalSplitter.Size)

            ' A button is shown only when its feature is allowed and the splitter is in that
            ' button's state or in Normal. Example: Minimize and Maximize allowed, state
            ' Maximized: CanMaximize is true for the restore toggle, CanMinimize is false.
            Dim CanMinimize As Boolean = False
            Dim CanMaximize As Boolean = False
            If (Me.m_Current_AllowedHorizontalSplitterFeature And SplitterFeature.Minimize) = SplitterFeature.Minimize AndAlso (Me.m_HorizontalSplitterState And SplitterState.Minimized) = SplitterState.Minimized Then
                CanMinimize = True
            ElseIf ((Me.m_Current_AllowedHorizontalSplitterFeature And SplitterFeature.Minimize) = SplitterFeature.Minimize) And ((Me.m_HorizontalSplitterState And SplitterState.Normal) = SplitterState.Normal) Then
                CanMinimize = True
            End If

            If (Me.m_Current_AllowedHorizontalSplitterFeature And SplitterFeature.Maximize) = SplitterFeature.Maximize AndAlso (Me.m_HorizontalSplitterState And SplitterState.Maximized) = SplitterState.Maximized Then
                CanMaximize = True
            ElseIf ((Me.m_Current_AllowedHorizontalSplitterFeature And SplitterFeature.Maximize) = SplitterFeature.Maximize) And ((Me.m_HorizontalSplitterState And SplitterState.Normal) = SplitterState.Normal) Then
                CanMaximize = True
            End If

            ' The Pressed flag is added to the state only for drawing, so the stored state keeps
            ' its Minimized, Normal or Maximized value.
            Skin.ControlSkin.DrawSplitter(m_Draw, New Rectangle(New Point, Me.m_HorizontalSplitter.Size), IIf(Me.m_HorizontalSplitterPressed, Me.m_HorizontalSplitterState Or SplitterState.Pressed, Me.m_HorizontalSplitterState), _
                    Me.m_HorizontalSplitterArea, CanMinimize, CanMaximize, SplitterDirection.Horizontal)

            ' Closing the session pairs with StartSession above on every path that reaches it.
            m_Draw.EndSession()
        End Sub

        ''' <summary>
        ''' The left mouse button is pressed down in the vertical splitter
        ''' </summary>
        ''' <param name="sender">The underlying PictureBox</param>
        ''' <param name="e">Mouse event arguments</param>
        Private Sub m_VerticalSplitter_MouseDown(sender As Object, e As MouseEventArgs) Handles m_VerticalSplitter.MouseDown
            Try

                ' A right click opens the menu and starts no press, so none of the pressed state
                ' below is set.
                If e.Button = Windows.Forms.MouseButtons.Right Then
                    ShowMyMenu()
                    Exit Sub
                End If

                ' In edit mode a press on the splitter also selects the host control itself.
                If m_Editmode Then
                    SelectedControl = Me
                End If


                ' With buttons present, the press is only a drag if it lands on the handle or off
                ' the splitter; a press on a button records the button but leaves m_ActiveSplitter
                ' unchanged.
                If (Me.m_Current_AllowedVerticalSplitterFeature And SplitterFeature.Minimize) = SplitterFeature.Minimize OrElse _
                        (Me.m_Current_AllowedVerticalSplitterFeature And SplitterFeature.Maximize) = SplitterFeature.Maximize Then

                    If Me.m_VerticalSplitterArea = SplitterArea.SplitterHandle OrElse Me.m_VerticalSplitterArea = SplitterArea.OutSplitter Then
                        ' Returning here skips recording the pressed area, so a splitter that
                        ' cannot move ignores presses on its handle.
                        If (Me.m_Current_AllowedVerticalSplitterFeature And SplitterFeature.Move) <> SplitterFeature.Move Then Exit Sub

                        m_ActiveSplitter = SplitterType.Vertical
                    Else
                        ' The arrow replaces the resize cursor so the press on a button does not
                        ' look like the start of a drag.
                        Me.m_VerticalSplitter.Cursor = Cursors.Default
                        'Don't show the seperator dots
                    End If
                Else
                    ' Without buttons, any press starts a drag; MouseMove still checks the Move
                    ' feature before showing the resize cursor.
                    m_ActiveSplitter = SplitterType.Vertical
                End If

                ' The pressed area is what MouseUp compares the release point against before it
                ' toggles a state.
                Me.m_SplitterAreaPressed = Me.m_VerticalSplitterArea

                ' Any nonzero feature value counts as true here, so the pressed look and the
                ' pressed colour of the center splitter appear whenever some feature is allowed.
                If Me.m_Current_AllowedVerticalSplitterFeature Then
                    Me.m_VerticalSplitterPressed = True
                    Me.m_VerticalSplitter.Refresh()
                    Me.m_CenterSplitter.BackColor = Me.Skin.ControlSkin.SplitterPressedColor
                End If
            Catch ex As Exception

            End Try
        End Sub

        ''' <summary>
        ''' The mouse is moving over the vertical splitter
        ''' </summary>
        ''' <param name="sender">The underlying PictureBox</param>
        ''' <param name="e">Mouse Event arguments</param>
        Private Sub m_VerticalSplitter_MouseMove(sender As Object, e As MouseEventArgs) Handles m_VerticalSplitter.MouseMove
            ' Same scheme as the horizontal move handler, mirrored for the vertical splitter with
            ' SizeNS and Y positions.
            If (Me.m_Current_AllowedVerticalSplitterFeature And SplitterFeature.Minimize) = SplitterFeature.Minimize OrElse _
                        (Me.m_Current_AllowedVerticalSplitterFeature And SplitterFeature.Maximize) = SplitterFeature.Maximize Then

                If (Me.m_Current_AllowedVerticalSplitterFeature And SplitterFeature.Move) <> SplitterFeature.Move Then
                    Me.m_VerticalSplitter.Cursor = Cursors.Default
                End If

                ' The hit test uses the vertical direction, so the skin places the buttons along
                ' this splitter's own axis.
                Dim Area As SplitterArea = Skin.ControlSkin.GetSplitterArea(Me.m_VerticalSplitter.ClientRectangle, _
                        e.X, e.Y, Me.m_VerticalSplitterState, _
                        (m_Current_AllowedVerticalSplitterFeature And SplitterFeature.Minimize) = SplitterFeature.Minimize, _
                        (m_Current_AllowedVerticalSplitterFeature And SplitterFeature.Maximize) = SplitterFeature.Maximize, _
                        SplitterDirection.Vertical)
                Dim Changed As Boolean = Area <> Me.m_VerticalSplitterArea

                ' Dragging only in the Normal state keeps minimized or maximized positions fixed
                ' until restored.
                If Me.m_VerticalSplitterPressed AndAlso (Me.m_VerticalSplitterState And SplitterState.Normal) = SplitterState.Normal Then
                    MoveSplitter(e.X, e.Y)
                End If

                ' An active vertical drag keeps the resize cursor wherever the pointer is.
                If m_ActiveSplitter = SplitterType.Vertical Then
                    Me.m_VerticalSplitter.Cursor = Cursors.SizeNS
                Else


                    Select Case Area
                        Case SplitterArea.Minimize, SplitterArea.Maximize
                            Me.m_VerticalSplitter.Cursor = Cursors.Default
                        Case Else
                            ' No resize cursor in the Minimized or Maximized state, since no drag
                            ' can start there.
                            If (Me.m_VerticalSplitterState And SplitterState.Minimized) = SplitterState.Minimized OrElse (Me.m_VerticalSplitterState And SplitterState.Maximized) = SplitterState.Maximized Then
                                Me.m_VerticalSplitter.Cursor = Cursors.Default
                            Else
                                If Me.m_VerticalSplitterPressed Then
                                    ' A press that began on a button never became a drag, so the
                                    ' arrow is kept over the handle.
                                    If Me.m_SplitterAreaPressed = SplitterArea.Minimize OrElse Me.m_SplitterAreaPressed = SplitterArea.Maximize Then
                                        Me.m_VerticalSplitter.Cursor = Cursors.Default
                                        Exit Select
                                    End If
                                End If

                                ' Pointer off the splitter while held, or no Move feature, shows
                                ' the arrow.
                                If (Me.m_VerticalSplitterPressed AndAlso Area = SplitterArea.OutSplitter) OrElse (m_Current_AllowedVerticalSplitterFeature And SplitterFeature.Move) <> SplitterFeature.Move Then
                                    Me.m_VerticalSplitter.Cursor = Cursors.Default
                                Else
                                    Me.m_VerticalSplitter.Cursor = Cursors.SizeNS
                                End If

                            End If
                    End Select
                End If


                ' The area stored here is read by the vertical MouseUp to decide on a toggle.
                Me.m_VerticalSplitterArea = Area
                ' While a press is held, hovering any area other than the pressed one is recorded
                ' as OutSplitter, so only the pressed button can be highlighted or toggled.
                If Not Me.m_SplitterAreaPressed = SplitterArea.OutSplitter AndAlso Not Me.m_SplitterAreaPressed = Area Then
                    'Some area has been pressed. Another area has been pressed. Don't change this state
                    Me.m_VerticalSplitterArea = SplitterArea.OutSplitter
                End If
                If Changed Then Me.m_VerticalSplitter.Refresh()
            Else
                ' With no buttons and no Move feature, mouse moves change nothing.
                If (m_Current_AllowedVerticalSplitterFeature And SplitterFeature.Move) <> SplitterFeature.Move Then
                    Me.m_VerticalSplitter.Cursor = Cursors.Default
                    Exit Sub
                End If

                ' With only moving possible, the whole splitter acts as the handle.
                Me.m_VerticalSplitter.Cursor = Cursors.SizeNS
                MoveSplitter(e.X, e.Y)
            End If
        End Sub

        ''' <summary>
        ''' The mouse is leaving the vertical splitter
        ''' </summary>
        ''' <param name="sender">The underlying PictureBox</param>
        ''' <param name="e">Mouse event arguments</param>
        Private Sub m_VerticalSplitter_MouseLeave(sender As Object, e As EventArgs) Handles m_VerticalSplitter.MouseLeave
            ' The reset matters only for splitters with buttons, whose highlight follows the hover
            ' area.
            If (Me.m_Current_AllowedVerticalSplitterFeature And SplitterFeature.Minimize) = SplitterFeature.Minimize OrElse _
                        (Me.m_Current_AllowedVerticalSplitterFeature And SplitterFeature.Maximize) = SplitterFeature.Maximize Then

                ' Resetting to the handle clears any button highlight after the pointer leaves.
                Me.m_VerticalSplitter.Cursor = Cursors.SizeNS
                Me.m_VerticalSplitterArea = SplitterArea.SplitterHandle
                Me.m_VerticalSplitter.Refresh()
            End If
        End Sub

        ''' <summary>
        ''' The mouse button is no longer pressed on the vertical splitter
        ''' </summary>
        ''' <param name="sender">The underlying PictureBox</param>
        ''' <param name="e">Mouse event arguments</param>
        Private Sub m_VerticalSplitter_MouseUp(sender As Object, e As MouseEventArgs) Handles m_VerticalSplitter.MouseUp
            ' Any exception ends the handler silently, and the reset steps below are then skipped.
            Try


                ' Read as (Minimize area and Minimize allowed) or (Maximize area and Maximize
                ' allowed), because AndAlso binds tighter than OrElse.
                If m_VerticalSplitterArea = SplitterArea.Minimize AndAlso (m_Current_AllowedVerticalSplitterFeature And SplitterFeature.Minimize) = SplitterFeature.Minimize OrElse _
                        m_VerticalSplitterArea = SplitterArea.Maximize AndAlso (m_Current_AllowedVerticalSplitterFeature And SplitterFeature.Maximize) = SplitterFeature.Maximize Then
                    ' A button release never ends as a drag, so the active splitter is cleared
                    ' first.
                    m_ActiveSplitter = SplitterType.None

                    ' The toggle runs only if the release lands on the same area that was pressed,
                    ' which lets the user cancel by moving off the button.
                    If m_SplitterAreaPressed = Skin.ControlSkin.GetSplitterArea(Me.m_VerticalSplitter.ClientRectangle, _
                        e.X, e.Y, Me.m_VerticalSplitterState, _
                        (m_Current_AllowedVerticalSplitterFeature And SplitterFeature.Minimize) = SplitterFeature.Minimize, _
                        (m_Current_AllowedVerticalSplitterFeature And SplitterFeature.Maximize) = SplitterFeature.Maximize, _
                        SplitterDirection.Vertical) Then
                        'A splitter area is pressed. Find out if the mouse is over the same splitter area as where the left mouse button was pressed.
                        If (m_VerticalSplitterArea And SplitterArea.Minimize) = SplitterArea.Minimize AndAlso (m_VerticalSplitterState And SplitterState.Minimized) = SplitterState.Minimized Then
                            'A minimize splitter area is pressed and the splitter is in minimized state. Change to NORMAL state.
                            Me.CurrentSplitterState(SplitterDirection.Vertical) = SplitterState.Normal
                        ElseIf (m_VerticalSplitterArea And SplitterArea.Minimize) = SplitterArea.Minimize AndAlso (m_VerticalSplitterState And SplitterState.Normal) = SplitterState.Normal Then
                            'A minimize splitter area is pressed and the splitter is in normal state. Change to MINIMIZED state.
                            Me.CurrentSplitterState(SplitterDirection.Vertical) = SplitterState.Minimized
                        ElseIf (m_VerticalSplitterArea And SplitterArea.Maximize) = SplitterArea.Maximize AndAlso (m_VerticalSplitterState And SplitterState.Maximized) = SplitterState.Maximized Then
                            'A maximize splitter area is pressed and the splitter is in maximized state. Change to NORMAL state.
                            Me.CurrentSplitterState(SplitterDirection.Vertical) = SplitterState.Normal
                        ElseIf (m_VerticalSplitterArea And SplitterArea.Maximize) = SplitterArea.Maximize AndAlso (m_VerticalSplitterState And SplitterState.Normal) = SplitterState.Normal Then
                            'A maximize splitter area is pressed and the splitter is in normal state. Change to MAXIMIZED state.
                            Me.CurrentSplitterState(SplitterDirection.Vertical) = SplitterState.Maximized
                        End If
                    End If


                ElseIf m_ActiveSplitter = SplitterType.Vertical Then
                    ' Ending a drag runs the full layout once if the drag itself only moved the
                    ' splitters.
                    m_ActiveSplitter = SplitterType.None
                    'No longer moving the splitter
                    If Not Me.m_ArrangeOnSize Then Arrange()

                End If
                ' The vertical gesture is over, so the pressed flag and the shared pressed area
                ' are cleared.
                Me.m_VerticalSplitterPressed = False
                Me.m_SplitterAreaPressed = SplitterArea.OutSplitter
                Me.m_VerticalSplitter.Refresh()
                ' The horizontal splitter is repainted too, since the shared pressed area can
                ' affect its drawn hover state.
                Me.m_HorizontalSplitter.Refresh()
            Catch ex As Exception

            End Try
        End Sub

        ''' <summary>
        ''' The vertical splitter needs to be drawn
        ''' </summary>
        ''' <param name="sender">The underlying PictureBox</param>
        ''' <param name="e">PaintEventArgs</param>
        Private Sub m_VerticalSplitter_Paint(sender As Object, e As PaintEventArgs) Handles m_VerticalSplitter.Paint
            ' No drawing helper means no paint.
            If m_Draw Is Nothing Then Exit Sub

            ' A button is drawn only when its feature is allowed and the state is either that
            ' button's state or Normal. Example: Minimize allowed, state Minimized gives
            ' CanMinimize true so the restore toggle is shown.
            Dim CanMinimize As Boolean = False
            Dim CanMaximize As Boolean = False
            'IF MINIMIZING IS SUPPORTED (THERE IS A TOGGLE MINIMIZE / NORMAL) GET IT CURRENT MINIMIZED STATE IF IT IS MINIMIZED OR NORMAL
            If (Me.m_Current_AllowedVerticalSplitterFeature And SplitterFeature.Minimize) = SplitterFeature.Minimize AndAlso (Me.m_VerticalSplitterState And SplitterState.Minimized) = SplitterState.Minimized Then
                CanMinimize = True
            ElseIf ((Me.m_Current_AllowedVerticalSplitterFeature And SplitterFeature.Minimize) = SplitterFeature.Minimize) And ((Me.m_VerticalSplitterState And SplitterState.Normal) = SplitterState.Normal) Then
                CanMinimize = True
            End If
            'IF MAXIMIZE IS SUPPORTED (THERE IS A TOGGLE (MAXIMIZE / NORMAL) GET IT IS CURRENT MAXIMIZE STATE IF IT IS MAXIMIZED OR NORMAL
            If (Me.m_Current_AllowedVerticalSplitterFeature And SplitterFeature.Maximize) = SplitterFeature.Maximize AndAlso (Me.m_VerticalSplitterState And SplitterState.Maximized) = SplitterState.Maximized Then
                CanMaximize = True
            ElseIf ((Me.m_Current_AllowedVerticalSplitterFeature And SplitterFeature.Maximize) = SplitterFeature.Maximize) And ((Me.m_VerticalSplitterState And SplitterState.Normal) = SplitterState.Normal) Then
                CanMaximize = True
            End If

            '<-----DRAWING FUNCTION FOR CLICKED SPLITTER---->
            Dim G As Graphics = e.Graphics
            ' The shared helper takes the container's back colour for every paint.
            m_Draw.BackColor = Me.Container.Backcolor
            ' The session spans the vertical splitter's full size from its own origin.
            m_Draw.StartSession(G, New Point, Me.m_VerticalSplitter.Size)

            ' Pressed is added to the state only for drawing; the stored state is not changed.
            Skin.ControlSkin.DrawSplitter(m_Draw, New Rectangle(New Point, Me.m_VerticalSplitter.Size), _
                    IIf(Me.m_VerticalSplitterPressed, Me.m_VerticalSplitterState Or SplitterState.Pressed, Me.m_VerticalSplitterState), _
                    Me.m_VerticalSplitterArea, CanMinimize, CanMaximize, SplitterDirection.Vertical)

            ' EndSession closes the session opened above.
            m_Draw.EndSession()
        End Sub


        ''' <summary>
        ''' Move the splitter to a new position
        ''' </summary>
        ''' <param name="Left">The left position</param>
        ''' <param name="Top">The top position</param>
        Private Sub MoveSplitter(ByVal Left As Integer, ByVal Top As Integer)
            ' Any exception skips the position update, but UpdateDisplayChildren still runs after
            ' the Try block.
            Try

                ' Nothing moves unless a press set an active splitter, so plain hovering never
                ' changes positions.
                If m_ActiveSplitter <> SplitterType.None Then
                    Select Case m_ActiveSplitter
                        Case SplitterType.Center
                            ' The mouse point is relative to the dragged control, so adding its
                            ' Left and Top turns it into a position in the outer area. The center
                            ' splitter moves both axes.
                            m_SplitterPosX = Left + m_CenterSplitter.Left
                            m_SplitterPosY = Top + m_CenterSplitter.Top

                            ' The remaining size is the outer size minus the new position.
                            ' Example: outer height 600 and posY 250 give a height of 350.
                            m_SplitterHeight = Me.m_Outer.Size.Height - m_SplitterPosY
                            m_SplitterWidth = Me.m_Outer.Size.Width - m_SplitterPosX

                        Case SplitterType.Horizontal
                            ' Only X changes for the horizontal splitter. Example: mouse X 3 on a
                            ' splitter at Left 250 gives posX 253; with an outer width of 800 the
                            ' width becomes 547.
                            m_SplitterPosX = Left + m_HorizontalSplitter.Left
                            m_SplitterWidth = Me.m_Outer.Size.Width - m_SplitterPosX

                        Case SplitterType.Vertical
                            ' Only Y changes for the vertical splitter, measured the same way from
                            ' its Top.
                            m_SplitterPosY = Top + m_VerticalSplitter.Top
                            m_SplitterHeight = Me.m_Outer.Size.Height - m_SplitterPosY
                    End Select
                    ' With m_ArrangeOnSize the whole layout follows the drag; otherwise only the
                    ' splitters move now and the full Arrange waits for MouseUp.
                    If Me.m_ArrangeOnSize Then
                        Arrange()
                    Else
                        ArrangeSplitters()
                    End If
                End If

            Catch ex As Exception

            End Try
            ' Children are updated after every call, even when nothing moved or an exception
            ' occurred.
            Me.UpdateDisplayChildren()
        End Sub

#End Region 'Mouse Events

#End Region 'LAYOUT

#Region "SPLITTER"

        'Links en rechts


#Region "PROPERTIES"


        ''' <summary>
        ''' The state of the splitter
        ''' </summary>
        Public Property CurrentSplitterState(ByVal direction As SplitterDirection) As SplitterState
            'Gibberish, Splitter may not be toggled both in horizontal and vertical at the time time!

            Get
                ' Horizontal is tested first, so a direction holding both flags returns the
                ' horizontal state. A direction with neither flag returns the default
                ' SplitterState value.
                If (direction And SplitterDirection.Horizontal) = SplitterDirection.Horizontal Then
                    Return m_HorizontalSplitterState
                ElseIf (direction And SplitterDirection.Vertical) = SplitterDirection.Vertical Then
                    Return m_VerticalSplitterState
                End If
            End Get
            Set(value As SplitterState)
                ' Unlike the getter, horizontal and vertical are handled by separate If blocks, so
                ' a direction holding both flags changes both splitters.
                If (direction And SplitterDirection.Horizontal) = SplitterDirection.Horizontal Then
                    ' Entering Minimized saves the current X position so a later change to Normal
                    ' can restore it.
                    If Not Me.m_HorizontalSplitterState = SplitterState.Minimized AndAlso value = SplitterState.Minimized Then
                        Me.m_HorizontalSplitterRestorePosX = Me.m_SplitterPosX
                        Me.m_HorizontalSplitterState = value
                    ElseIf Not Me.m_HorizontalSplitterState = SplitterState.Normal AndAlso value = SplitterState.Normal Then
                        Me.m_SplitterPosX = Me.m_HorizontalSplitterRestorePosX
                        m_SplitterWidth = Me.m_Outer.Size.Width - m_SplitterPosX
                        Me.m_HorizontalSplitterState = value
                    ElseIf Not Me.m_HorizontalSplitterState = SplitterState.Maximized AndAlso value = SplitterState.Maximized Then
                        Me.m_HorizontalSplitterRestorePosX = Me.m_SplitterPosX
                        Me.m_HorizontalSplitterState = value
                    End If
                    ' The splitter is repainted and the event is raised even when the value equals
                    ' the current state and no branch above ran.
                    Me.m_HorizontalSplitter.Refresh()

                    'Raise some events if necessary 
                    Dim e As New SplitterStateChanging(False, Me.m_SplitterPosX, Me.m_HorizontalSplitterState)
                    ' The event carries False for horizontal, the current X and the resulting
                    ' state, and is raised through the container.
                    Me.Container.RaiseControlEvent(Me, e)
                End If


                If (direction And SplitterDirection.Vertical) = SplitterDirection.Vertical Then
                    ' Entering Minimized saves the current Y position for a later restore.
                    If Not Me.m_VerticalSplitterState = SplitterState.Minimized AndAlso value = SplitterState.Minimized Then
                        Me.m_VerticalSplitterRestorePosY = Me.m_SplitterPosY
                        Me.m_VerticalSplitterState = value
                    ElseIf Not Me.m_VerticalSplitterState = SplitterState.Normal AndAlso value = SplitterState.Normal Then
                        Me.m_SplitterPosY = Me.m_VerticalSplitterRestorePosY
                        Me.m_SplitterHeight = Me.m_Outer.Size.Height - m_SplitterPosY
                        Me.m_VerticalSplitterState = value
                    ElseIf Not Me.m_VerticalSplitterState = SplitterState.Maximized AndAlso value = SplitterState.Maximized Then
                        ' Entering Maximized saves Y for the later restore.
                        Me.m_VerticalSplitterRestorePosY = Me.m_SplitterPosY
                        Me.m_VerticalSplitterState = value
                    End If
                    Me.m_VerticalSplitter.Refresh()

                    'Raise some events if necessary 
                    Dim e As New SplitterStateChanging(True, Me.m_SplitterPosY, Me.m_VerticalSplitterState)
                    ' The vertical event carries True, the current Y and the resulting state.
                    Me.Container.RaiseControlEvent(Me, e)
                End If

                ' The layout is redone once after both directions are handled: the full Arrange
                ' when m_ArrangeOnSize is set, otherwise only the splitters.
                If Me.m_ArrangeOnSize Then
                    Arrange()
                Else
                    ArrangeSplitters()
                End If
            End Set
        End Property

        ''' <summary>
        ''' Position of the splitter from the left
        ''' </summary>
        Public Property SplitterPosHorizontal() As Integer
            Get
                Return Me.m_SplitterPosX
            End Get
            Set(ByVal value As Integer)
                ' The value is also kept in m_SplitterPosSetX as the position set through the
                ' property, apart from positions reached by dragging.
                Me.m_SplitterPosX = value
                Me.m_SplitterPosSetX = value
                ' The width follows from the outer width. Example: posX 300 with an outer width of
                ' 1000 gives a width of 700. No range check is made here.
                Me.m_SplitterWidth = Me.m_Outer.Size.Width - Me.m_SplitterPosX
                ' Setting the position always runs the full Arrange, whatever m_ArrangeOnSize
                ' says.
                Arrange()
            End Set
        End Property

        ''' <summary>
        ''' Position of the splitter from the top
        ''' </summary>
        Public Property SplitterPosVertical() As Integer
            Get
                Return m_SplitterPosY
            End Get
            Set(ByVal value As Integer)
                ' The position is stored twice, as current and as set value, just like the
                ' horizontal property.
                Me.m_SplitterPosY = value
                Me.m_SplitterPosSetY = value
                ' Height follows from the outer height minus the new Y, with no range check here.
                Me.m_SplitterHeight = Me.m_Outer.Size.Height - Me.m_SplitterPosY
                Arrange()
            End Set
        End Property

        ''' <summary>
        ''' Set the minimalizable width of a horizontal splitter
        ''' </summary>
        ''' <param name="Width">The minimal width</param>
        Public Sub SetSplitterMinWidth(ByVal Width As Integer)
            ' The value is stored unchecked and the full layout is rerun at once.
            m_SplitterMinWidth = Width
            Arrange()
        End Sub

        ''' <summary>
        ''' Set the minimalizable height of a vertical splitter
        ''' </summary>
        ''' <param name="Height">The minimalizable height</param>
        Public Sub SetSplitterMinHeight(ByVal Height As Integer)
            ' The value is stored unchecked and the full layout is rerun at once.
            m_SplitterMinHeight = Height
            Arrange()
        End Sub
#End Region 'Property

#End Region 'SPLITTER

#Region "UPDATE"

#Region "Splitter"

#End Region

        ''' <summary>
        ''' Which splitter features are allowed. Note: changing this value in runtime will result to an unspecified state.
        ''' </summary>
        Public Property AllowedSplitterFeature(ByVal direction As SplitterDirection) As SplitterFeature
            Get
                ' Horizontal is tested first, so a direction holding both flags returns the
                ' horizontal features; with neither flag the default value is returned.
                If (direction And SplitterDirection.Horizontal) = SplitterDirection.Horizontal Then
                    Return m_Current_AllowedHorizontalSplitterFeature
                ElseIf (direction And SplitterDirection.Vertical) = SplitterDirection.Vertical Then
                    Return m_Current_AllowedVerticalSplitterFeature
                End If
            End Get
            Set(ByVal value As SplitterFeature)
                ' The ElseIf means only one direction is set per call; with both flags only the
                ' horizontal features change.
                If (direction And SplitterDirection.Horizontal) = SplitterDirection.Horizontal Then
                    Me.m_Current_AllowedHorizontalSplitterFeature = value
                    ' Repainting right away shows or hides the minimize and maximize buttons for
                    ' the new features.
                    Me.m_HorizontalSplitter.Refresh()

                ElseIf (direction And SplitterDirection.Vertical) = SplitterDirection.Vertical Then
                    Me.m_Current_AllowedVerticalSplitterFeature = value
                    Me.m_VerticalSplitter.Refresh()

                End If

                ' The layout is redone in the same way as after a state change: fully when
                ' m_ArrangeOnSize is set, otherwise only the splitters.
                If Me.m_ArrangeOnSize Then
                    Arrange()
                Else
                    ArrangeSplitters()
                End If

            End Set
        End Property

#Region "Variables"

#End Region 'Variables


#Region "Variables"



#End Region 'Variables

#Region "Center Splitter"

#End Region 'Center Splitter


#Region "Horizontal Splitter"

#End Region 'Horizontal Splitter

#Region "Vertical Splitter"

#End Region 'Vertical Splitter

#End Region 'Variables

#End Region

#End Region

    End Class


End Namespace
