' Shows pop-up pickers (a calendar, a half-hour time list, a colour picker or a caller's item
' list) in a borderless top-most window placed against a rectangle given in a ControlContainer's
' box coordinates. DropDown keeps the one open DropDownForm in m_Form: each Show call replaces it,
' Hide closes and clears it, and the navigation and selection members read it, so they must only
' be used while a drop-down is open. Each DropDownForm creates its control by name inside a
' DropDownContainer that draws a one-pixel frame. A click in the control runs PopUpClick, then
' FormDropDownClick, which hides the form and raises Click. The form never takes activation, so
' the main form keeps the keyboard, and its key presses are forwarded to the control.
Option Strict On
Option Explicit On

Imports System.Windows.Forms
Imports OblaTec.BW2Browser.Config
Imports OblaTec.BW2Browser.Controls
Imports OblaTec.BW2Browser.Forms
Imports OblaTec.BW2Browser.BusinessObjects
Imports OblaTec.BW2Global.Extensions

Namespace Tools

   Public Class DropDown
      Private m_Form As DropDownForm
      Private m_Container As ControlContainer
      Friend m_barBody As BarBody

      ''' <summary>
      ''' Builds half-hour slots from 06:00 to 22:00 on FromDate's day, keyed by the Date and shown
      ''' as text formatted with TimeFormat. FromDate is expected at midnight: 16 hours at two slots
      ''' an hour, plus the closing slot, gives 33 items.
      ''' </summary>
      Private Function GetTimePopUpList(ByVal FromDate As Date, ByVal TimeFormat As String) As ListItems
         Dim ts As String
         Dim vd As ListItems
         Dim v As Object
         Dim I As Date

         vd = New ListItems(False)
         I = FromDate.AddHours(6)

         Do
            v = I
            ts = Format(v, TimeFormat)
            vd.Add(I, ts)
            I = I.AddMinutes(30)
         Loop While I.CompareTo(FromDate.AddHours(22)) <= 0

         GetTimePopUpList = vd

      End Function

      ''' <summary>
      ''' Uses the calendar when ValueFormat lacks the case-sensitive text "Time", and the time list
      ''' otherwise. "Optional Time" is treated as "Short Time", but then a value at the midnight
      ''' time counts as unset and nothing is preselected.
      ''' </summary>
      Public Sub ShowDateDropDown(ByVal Cont As ControlContainer, ByVal Rect As Rectangle, ByVal Value As Date, ByVal ValueFormat As String, Optional ByVal BarBody As Object = Nothing)
         Dim IsTime As Boolean
         Dim Val As Object
         Dim T As Date
         Dim opt As Boolean

         m_Container = Cont
         ' Nothing casts to Nothing, but an object of any other type throws here.
         m_barBody = CType(BarBody, BarBody)

         IsTime = True
         If (ValueFormat.IndexOf("Time") = (-1)) Then IsTime = False

         Val = Value
         ' Date.MinValue stands for "no value", so the picker opens on today.
         If Value = Date.MinValue Then
            Val = Today.Date
         End If

         ' calendar
         If IsTime = False Then
            m_Form = CreateDropDownForm("DatePicker")
            CType(m_Form.Ctrl, DatePicker).IsPopUp = True
            ' The calendar gets the Date itself as its value, not a list.
            GoTo ShowForm
         End If

         ' time
         m_Form = CreateDropDownForm("List")

         opt = False
         If ValueFormat = "Optional Time" Then
            opt = True
            ValueFormat = "Short Time"
         End If
         Dim cmp As Date = CType(Val, Date)
         ' From here Val holds the time list, built for the day of the current value.
         Val = GetTimePopUpList(cmp.Date, ValueFormat)

         Dim s As String = Format(cmp, ValueFormat)

         T = Today.Date
         ' T is today at midnight, so this is the midnight time of day put through the same
         ' format. It is compared with s only in optional mode.
         Dim sTOD As String = Format(T.TimeOfDay.ToString, ValueFormat)

         If opt Then
            If sTOD = s Then
               s = ""
            End If
         End If

         ' A value off the half-hour grid, such as 07:15, or outside 06:00 to 22:00 is added, and
         ' the list is re-sorted so it sits between its neighbours, such as 07:00 and 07:30. The
         ' entry with that key is then selected.
         If s <> "" Then
            Dim li As ListItems = CType(Val, ListItems)
            If Not li.KeyExists(cmp) Then
               li.Add(cmp, s)
               li.Sort()
            End If

            li.GetItem(cmp).Selected = True
         End If

' Both paths meet here, with Val holding either a Date or a ListItems.
ShowForm:
         CType(m_Form.Ctrl, IPopUpControl).Value = Val

         ' Rect is a ByVal structure, so this Offset does not reach the caller. It turns box
         ' coordinates into screen coordinates, and PageRowsAreaHeight moves the anchor down
         ' before ShowForm places the form against it.
         Rect.Offset(Cont.Box.PointToScreen(New Point(0, 0)))
         m_Form.ShowForm(New Rectangle(Rect.X, Rect.Y + m_Container.PageRowsAreaHeight, Rect.Width, Rect.Height))

      End Sub

      ''' <summary>
      ''' No container is stored here, and the picker starts at Color.Empty. m_AsMenuItem must be
      ''' set before ShowForm, which reads it to choose the menu-style placement.
      ''' </summary>
      Public Sub ShowColorMenuItem(controlDataProvider As IControlDataProvider, ByVal Rect As Rectangle, ByVal Value As Color)
         m_Form = controlDataProvider.CreateDropDownForm("ColorPicker", Me)
         CType(m_Form.Ctrl, IPopUpControl).Value = Color.Empty
         m_Form.m_AsMenuItem = True
         m_Form.ShowForm(Rect)
      End Sub

      Public Sub ShowColorDropDown(ByVal Cont As ControlContainer, ByVal Rect As Rectangle, ByVal Value As Color, Optional ByVal BarBody As Object = Nothing)
         m_Container = Cont
         m_barBody = CType(BarBody, BarBody)

         m_Form = CreateDropDownForm("ColorPicker")
         CType(m_Form.Ctrl, IPopUpControl).Value = Value

         Rect.Offset(Cont.Box.PointToScreen(New Point(0, 0)))
         m_Form.ShowForm(New Rectangle(Rect.X, Rect.Y + m_Container.PageRowsAreaHeight, Rect.Width, Rect.Height))
      End Sub

      ''' <summary>
      ''' With CanFocus False, the form is not activated and ShowForm skips focusing the control.
      ''' Keyboard focus stays with the caller, which can drive the list through MoveToNextItem and
      ''' MoveToPreviousItem.
      ''' </summary>
      Public Sub ShowListDropDown(ByVal Cont As ControlContainer, ByVal Rect As Rectangle, ByVal Value As ListItems, Optional ByVal CanFocus As Boolean = True)
         m_Container = Cont

         m_Form = CreateDropDownForm("List")
         If CanFocus = False Then
            m_Form.Activation = False
         End If

         CType(m_Form.Ctrl, IPopUpControl).Value = Value

         Rect.Offset(Cont.Box.PointToScreen(New Point(0, 0)))
         m_Form.ShowForm(New Rectangle(Rect.X, Rect.Y + m_Container.PageRowsAreaHeight, Rect.Width, Rect.Height), CanFocus)
      End Sub

      ''' <summary>
      ''' The drawing style is applied to the List control after its items are set.
      ''' </summary>
      Friend Sub ShowListDropDown(ByVal Cont As ControlContainer, ByVal Rect As Rectangle, ByVal Value As ListItems, ByVal Style As List.DrawingStyle)
         m_Container = Cont

         m_Form = CreateDropDownForm("List")
         CType(m_Form.Ctrl, IPopUpControl).Value = Value
         CType(m_Form.Ctrl, List).Style = Style

         Rect.Offset(Cont.Box.PointToScreen(New Point(0, 0)))
         m_Form.ShowForm(New Rectangle(Rect.X, Rect.Y + m_Container.PageRowsAreaHeight, Rect.Width, Rect.Height))
      End Sub

      Friend Sub RaiseTabPressed()
         RaiseEvent TabPressed(Me)
      End Sub

      ''' <summary>
      ''' Closing also returns focus to the owning box. Clearing m_Form makes Active False. When
      ''' nothing is shown, the call does nothing.
      ''' </summary>
      Public Overloads Sub Hide()
         If m_Form Is Nothing = False Then
            m_Form.Close()
            If m_Container Is Nothing = False Then
               m_Container.Box.Focus()
            End If
            m_Form = Nothing
         End If
      End Sub

      Public Overloads Sub Hide(ByVal setFocusOnContainer As Boolean)
         If m_Form Is Nothing = False Then
            m_Form.Close()
            If setFocusOnContainer AndAlso m_Container Is Nothing = False Then
               m_Container.Box.Focus()
            End If
            m_Form = Nothing
         End If
      End Sub

      Public ReadOnly Property Active() As Boolean
         Get
            Return (m_Form Is Nothing = False)
         End Get
      End Property

      ''' <summary>
      ''' Clears the current selection and steps forward one item, wrapping from the last item to
      ''' the first. It then selects the first enabled item at or after that position without
      ''' wrapping again. For example, with five items, item 1 selected and items 2 and 3 disabled,
      ''' item 4 is selected. With no current selection, the first enabled item is chosen.
      ''' </summary>
      Public Sub MoveToNextItem()
         Dim vd As ListItems
         Dim idx As Integer
         Dim slct As Boolean
         Dim i As Integer
         Dim scrllbr As IScrollable

         If TypeOf CType(m_Form.Ctrl, IPopUpControl).Value Is ListItems Then
            vd = CType(CType(m_Form.Ctrl, IPopUpControl).Value, ListItems)

            If Not vd.SelectedItem Is Nothing Then

               idx = vd.GetItemIndex(vd.SelectedItem.m_Key)
               vd.Item(idx).Selected = False

               idx = idx + 1
               If idx = vd.Count Then
                  idx = 0
               End If

               slct = False
               For i = idx To vd.Count - 1
                  If vd.Item(i).Enabled Then
                     vd.Item(i).Selected = True
                     slct = True
                     Exit For
                  End If
               Next

               ' No enabled item was found up to the end. Because idx was only incremented, idx -
               ' 1 is the item that was selected before, so the selection stays where it was.
               If slct = False Then
                  vd.Item(idx - 1).Selected = True
               End If

               ' Scrolling follows the selection by one row at a time. Reaching the last item
               ' scrolls to the end, and wrapping to the first resets the scroll position.
               scrllbr = CType(m_Form.Ctrl, IScrollable)
               ' The scroll decision uses idx, the stepped position, not the item finally chosen.
               ' For example, with 20 items and Max 10, idx 9 through 18 raise Value by one per
               ' step, and idx 19 jumps to 10.
               If scrllbr.ScrollV.Visible Then
                  If idx = vd.Count - 1 Then
                     scrllbr.ScrollV.Value = scrllbr.ScrollV.Max
                     GoTo __Exit
                  ElseIf idx + 1 > vd.Count - scrllbr.ScrollV.Max - 1 Then
                     scrllbr.ScrollV.Value += 1
                     GoTo __Exit
                  ElseIf idx = 0 Then
                     scrllbr.ScrollV.Value = 0
                     GoTo __Exit
                  End If
               End If

            Else
               For i = 0 To vd.Count - 1
                  If vd.Item(i).Enabled Then
                     vd.Item(i).Selected = True
                     Exit For
                  End If
               Next

__Exit:
            End If

            ' Assigns the list back so the control receives the changed selection.
            CType(m_Form.Ctrl, IPopUpControl).Value = vd
         End If

      End Sub

      ''' <summary>
      ''' The mirror of MoveToNextItem. It steps back with a wrap from the first item to the last
      ''' and searches down to index 0. The fallback idx + 1 restores the previous item, and with no
      ''' selection the last enabled item is chosen. Here the list is handed back to the control
      ''' before scrolling.
      ''' </summary>
      Public Sub MoveToPreviousItem()
         Dim vd As ListItems
         Dim idx As Integer
         Dim slct As Boolean
         Dim i As Integer
         Dim scrllbr As IScrollable

         If TypeOf (CType(m_Form.Ctrl, IPopUpControl).Value) Is ListItems Then
            vd = CType(CType(m_Form.Ctrl, IPopUpControl).Value, ListItems)
            If Not vd.SelectedItem Is Nothing Then

               idx = vd.GetItemIndex(vd.SelectedItem.m_Key)
               vd.Item(idx).Selected = False

               idx = idx - 1
               If idx < 0 Then
                  idx = vd.Count - 1
               End If

               slct = False
               For i = idx To 0 Step -1
                  If vd.Item(i).Enabled Then
                     vd.Item(i).Selected = True
                     slct = True
                     Exit For
                  End If
               Next

               If slct = False Then
                  vd.Item(idx + 1).Selected = True
               End If

               CType(m_Form.Ctrl, IPopUpControl).Value = vd

               scrllbr = CType(m_Form.Ctrl, IScrollable)
               If scrllbr.ScrollV.Visible Then
                  ' Wrapping to the last item scrolls to Max, reaching the first item to Min.
                  If idx = vd.Count - 1 OrElse idx = 0 Then
                     scrllbr.ScrollV.Value = If(idx = 0, scrllbr.ScrollV.Min, scrllbr.ScrollV.Max)
                     GoTo __Exit
                  ElseIf idx - 1 < scrllbr.ScrollV.Max Then
                     scrllbr.ScrollV.Value -= 1
                     GoTo __Exit
                  End If
               End If

            Else
               For i = vd.Count - 1 To 0 Step -1
                  If vd.Item(i).Enabled Then
                     vd.Item(i).Selected = True
                     Exit For
                  End If
               Next

__Exit:
            End If
         End If
      End Sub

      ''' <summary>
      ''' Returns -1 when the control's value is not a list or nothing is selected.
      ''' </summary>
      Public ReadOnly Property GetSelectedItemIndex() As Integer
         Get
            Dim vd As ListItems

            If TypeOf CType(m_Form.Ctrl, IPopUpControl).Value Is ListItems Then
               vd = CType(CType(m_Form.Ctrl, IPopUpControl).Value, ListItems)

               If Not vd.SelectedItem Is Nothing Then
                  Return vd.GetItemIndex(vd.SelectedItem.m_Key)
               End If
            End If

            Return -1
         End Get
      End Property

      ''' <summary>
      ''' Returns Nothing when the control's value is not a list, because the getter then ends
      ''' without a Return.
      ''' </summary>
      Public ReadOnly Property GetSelectedItem() As ListItem
         Get
            Dim vd As ListItems

            If TypeOf CType(m_Form.Ctrl, IPopUpControl).Value Is ListItems Then
               vd = CType(CType(m_Form.Ctrl, IPopUpControl).Value, ListItems)

               Return vd.SelectedItem
            End If
         End Get
      End Property

      Public Sub DeSelectItems()
         Dim vd As ListItems
         If TypeOf CType(m_Form.Ctrl, IPopUpControl).Value Is ListItems Then
            vd = CType(CType(m_Form.Ctrl, IPopUpControl).Value, ListItems)
            vd.ClearSelection()
            CType(m_Form.Ctrl, IPopUpControl).Value = vd
         End If
      End Sub

      ''' <summary>
      ''' Hides before raising Click. A handler that opens a new drop-down sets a fresh m_Form,
      ''' which a later Hide would otherwise close.
      ''' </summary>
      Friend Sub FormDropDownClick(ByVal Value As Object)
         Hide()
         RaiseEvent Click(Me, Value)
      End Sub

      ''' <summary>
      ''' Needs m_Container to be set first, as every Show method that calls it does. The owner form
      ''' comes from the container's host, otherwise from its business item's host, and is Nothing
      ''' when neither has one.
      ''' </summary>
      Private Function CreateDropDownForm(name As String) As DropDownForm
         Return New DropDownForm(name, Me, m_Container.BusinessItem, If(m_Container.Host?.GetForm, m_Container.BusinessItem.Host?.GetForm), m_Container.ControlDataProvider)
      End Function

      Public Event Click(ByVal sender As DropDown, ByVal Value As Object)
      Public Event TabPressed(ByVal sender As DropDown)

   End Class

   ''' <summary>
   ''' Hosts the pop-up control with a one-pixel border on every side. The resize and move overrides
   ''' are empty because DropDownForm sizes the control itself in its Resize handler.
   ''' </summary>
   Friend Class DropDownContainer
      Inherits ControlContainer

      Private ReadOnly m_controlDataProvider As IControlDataProvider
      Private ReadOnly m_businessItem As BusinessItem

      Friend m_DropDown As DropDown
      Private m_Draw As Drawing

      Public Sub New(ByVal Box As Forms.BW2PictureBox, ByVal Host As FormHost, ByVal App As Application, ByVal businessItem As BusinessItem, ByVal DropDown As DropDown, ByVal controlDataProvider As IControlDataProvider)

         MyBase.New(Box, Host, App)

         m_businessItem = businessItem
         m_controlDataProvider = controlDataProvider

         m_DropDown = DropDown

         Draw3DBorder = False
         m_Draw = New Forms.Drawing(Me.App.CurrentStyle.Colors.GetColor("Surface"))
         m_Draw.UseMemBitmap = False
      End Sub

      Protected Overrides Sub OnDispose()
         If m_Draw Is Nothing = False Then m_Draw.Dispose()
         m_Draw = Nothing
         MyBase.OnDispose()
      End Sub

      Protected Overrides Sub OnControlResize(ByVal sender As Forms.Control, ByRef Position As Point, ByRef Size As Size)
      End Sub

      Protected Overrides Sub OnControlMove(ByVal sender As Forms.Control, ByRef Position As Point, ByRef Size As Size)
      End Sub

      Public Overrides ReadOnly Property LeftBorder() As Integer
         Get
            Return 1
         End Get
      End Property

      Public Overrides ReadOnly Property UpperBorder() As Integer
         Get
            Return 1
         End Get
      End Property

      Public Overrides ReadOnly Property RightBorder() As Integer
           Get
               Return 1
           End Get
      End Property

      Public Overrides ReadOnly Property LowerBorder() As Integer
           Get
               Return 1
           End Get
      End Property

      Protected Overrides Sub BoxOnPaint(ByVal g As Graphics, ByVal ClipRectangle As Rectangle)

         Dim r As Rectangle

         ' After disposal m_Draw is Nothing, so nothing is painted, not even the base content.
         If m_Draw Is Nothing = False Then
            m_Draw.StartSession(g, New Point(0, 0), ClipRectangle.Size)
            r = New Rectangle(New Point(0, 0), Box.Size)
            ' The frame covers the whole box. The one-pixel borders keep the child control off it.
            Skin.ControlSkin.DrawBorder(m_Draw, r, OblaTec.BW2Browser.Skin.ControlState.Normal, OblaTec.BW2Browser.Skin.BorderStyle.BorderSingle)
            m_Draw.EndSession()
            MyBase.BoxOnPaint(g, ClipRectangle)
         End If

      End Sub

      Public Overrides ReadOnly Property BusinessItem() As BusinessItem
         Get
            Return m_businessItem
         End Get
      End Property

      Public Overrides ReadOnly Property ControlDataProvider() As IControlDataProvider
         Get
            Return m_controlDataProvider
         End Get
      End Property

   End Class

   ''' <summary>
   ''' Uses a top-most, borderless form with no taskbar entry. ShowWithoutActivation and the
   ''' WM_MOUSEACTIVATE handling keep it from ever taking activation.
   ''' </summary>
   Public Class DropDownForm
      Inherits WindowsForm

      Private m_DropDown As DropDown
      Private m_Control As Forms.Control
      Private m_Container As ControlContainer
      Private m_Box As BW2PictureBox

      Private m_Bordersize As Integer = 0
      Private m_Value As Object

      Private m_DefaultHeight As Integer = 300
      Private m_controlDataProvider As IControlDataProvider
      Friend m_AsMenuItem As Boolean = False

      Private WithEvents m_MainForm As Form

      Protected Overrides ReadOnly Property ShowWithoutActivation() As Boolean
         Get
            Return True
         End Get
      End Property

      ''' <summary>
      ''' When no provider is passed, the business item serves as the data provider. The control is
      ''' created by name and must implement IPopUpControl. Otherwise construction fails after the
      ''' box and container already exist.
      ''' </summary>
      Public Sub New(ByVal ControlName As String, ByVal DropDown As DropDown, ByVal BItem As BusinessItem, ByVal form As Form, Optional controlDataProvider As IControlDataProvider = Nothing)
         MyBase.New()

         m_DropDown = DropDown
         m_controlDataProvider = controlDataProvider
         If m_controlDataProvider Is Nothing Then
            m_controlDataProvider = BItem
         End If

         m_MainForm = form

         m_Box = New BW2PictureBox
         m_Box.BackColor = m_controlDataProvider.CurrentStyle.Colors.GetColor("Surface")
         Controls.Add(m_Box)

         ' The container gets no FormHost, and its business item and provider come from this
         ' form's arguments.
         m_Container = New DropDownContainer(m_Box, Nothing, m_controlDataProvider.Portal.Application, BItem, m_DropDown, m_controlDataProvider)

         m_Control = m_controlDataProvider.Portal.Application.Controls.CreateInstance(ControlName, m_Container)
         If TypeOf m_Control Is IPopUpControl = False Then
            Throw New Exception("Control doesn't implement IPopUpControl")
         End If
         AddHandler CType(m_Control, IPopUpControl).OnPopUpClick, AddressOf PopUpClick
         m_Control.Position = New Point(m_Container.LeftBorder, m_Container.UpperBorder)
         m_Container.Add(m_Control)

         FormBorderStyle = FormBorderStyle.None
         StartPosition = FormStartPosition.Manual
         ShowInTaskbar = False
         TopMost = True

      End Sub

      ''' <summary>
      ''' On Error Resume Next lets a failure disposing one part continue on to the others and to
      ''' the base Dispose.
      ''' </summary>
      Protected Overrides Sub Dispose(ByVal disposing As Boolean)

         On Error Resume Next
         m_disp = True
         If m_Container Is Nothing = False Then
            m_Container.Dispose()
            m_Container = Nothing
         End If

         If m_Control Is Nothing = False Then
            m_Control.Dispose()
            m_Control = Nothing
         End If

         If m_Box Is Nothing = False Then
            m_Box.Dispose()
            m_Box = Nothing
         End If

         MyBase.Dispose(disposing)
      End Sub

      Private Sub PopUpClick(ByVal Value As Object)
         m_DropDown.FormDropDownClick(Value)
      End Sub

      Public ReadOnly Property Ctrl() As Forms.Control
         Get
            Return m_Control
         End Get
      End Property

      ''' <summary>
      ''' Sizes the control to Rect's width minus the borders and a default height of 300. A
      ''' 200-pixel rectangle gives a 198-pixel control and a 200 by 302 form. The form is normally
      ''' right-aligned below Rect, or above it when it would pass the working area's bottom. Menu
      ''' items open 4 pixels above Rect.Top, or are shifted so the bottom sits 4 pixels below
      ''' Rect.Bottom. The function returns Nothing.
      ''' </summary>
      Public Function ShowForm(ByVal Rect As Rectangle, Optional ByVal CanFocus As Boolean = True) As Object
         m_Control.CallAppears()
         m_Control.Size = New Size(Rect.Width - m_Container.LeftBorder - m_Container.RightBorder, m_DefaultHeight)
         Size = New Size(m_Control.Size.Width + m_Container.LeftBorder + m_Container.RightBorder, m_Control.Size.Height + m_Container.UpperBorder + m_Container.LowerBorder)

         If m_AsMenuItem Then
            If Rect.Top - 4 + Size.Height > Screen.GetWorkingArea(Rect).Bottom Then
               Location = New Point(Rect.X, Rect.Bottom - Size.Height + 4)
            Else
               Location = New Point(Rect.X, Rect.Top - 4)
            End If
         Else
            If Rect.Bottom + Size.Height > Screen.GetWorkingArea(Rect).Bottom Then
               Location = New Point(Rect.Right - Size.Width, Rect.Top - Size.Height)
            Else
               Location = New Point(Rect.Right - Size.Width, Rect.Bottom)
            End If
         End If

         Show()
         ' Recomputed after Show so the form follows the control's height if it changed while
         ' appearing. The Resize handler then refits the box and the control.
         Height = m_Control.Size.Height + m_Container.UpperBorder + m_Container.LowerBorder
         If CanFocus Then
            m_Control.ProcessVisibility()
            m_Control.SetFocus()
         End If

      End Function

      ''' <summary>
      ''' With m_Bordersize at 0, the box fills the client area and the control fills the box inside
      ''' the container borders. Errors here are ignored.
      ''' </summary>
      Private Sub m_Form_Resize(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Resize
         Try
            m_Box.Location = New Point(m_Bordersize, m_Bordersize)
            m_Box.Size = New Size(ClientSize.Width - 2 * m_Bordersize, ClientSize.Height - 2 * m_Bordersize)

            m_Control.Position = New Point(m_Container.LeftBorder, m_Container.UpperBorder)
            m_Control.Size = New Size(m_Box.Size.Width - m_Container.LeftBorder - m_Container.RightBorder, m_Box.Size.Height - m_Container.UpperBorder - m_Container.LowerBorder)
         Catch
         End Try
      End Sub

      Public Sub m_Form_MouseWheel(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles MyBase.MouseWheel
         Try
            If m_Control Is Nothing = False Then m_Control.MouseWheel(e.Delta, Me)
         Catch
         End Try
      End Sub

      ''' <summary>
      ''' Keys pressed on the main form go to the pop-up control, which never has focus itself. The
      ''' exception is when the host's active control is a TagInputControl.
      ''' </summary>
      Private Sub m_MainForm_KeyDown(ByVal sender As Object, ByVal e As KeyEventArgs) Handles m_MainForm.KeyDown
         Try
            If m_Control Is Nothing = False AndAlso TypeOf m_controlDataProvider.Host.ActiveControl IsNot TagInputControl Then
               m_Control.KeyDown(CInt(e.KeyCode), e.Control, e.Shift, e.Alt)
            End If
         Catch
         End Try
      End Sub

      ''' <summary>
      ''' Clicks on the pop-up report MA_NOACTIVATE and skip the base handling, so the main form
      ''' stays active while the user picks.
      ''' </summary>
      Protected Overrides Sub WndProc(ByRef m As Message)
         If m.Msg = NativeMethods.WM_MOUSEACTIVATE Then
            m.Result = CType(NativeMethods.MA_NOACTIVATE, IntPtr)
            Exit Sub
         End If
         MyBase.WndProc(m)
      End Sub

   End Class

End Namespace
