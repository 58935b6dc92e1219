' Implements the keyboard, mouse, text and resize handling of the InputControl's embedded text
' box, along with binding the control to a business property and placing the box. Key and text
' events edit the text, or step dates, integers and decimals, by writing to m_Prop and then
' redrawing through GetDisplayValue and SetInputValue. SetProperty binds a property, works out the
' date format flags and refreshes the display. FindProperty resolves the property name from
' m_PropFinder. The m_OnSetting flag stops TextChanged from handling text the control writes
' itself, and m_h passes a decision from KeyDown on to the next KeyPress.
#Region "imports"

Imports System.ComponentModel
Imports System.Drawing.Drawing2D
Imports System.Runtime.InteropServices
Imports OblaTec.BW2Global
Imports OblaTec.BW2Browser.BusinessObjects
Imports OblaTec.BW2Browser.Forms
Imports OblaTec.BW2Browser.Infos
Imports OblaTec.BW2Browser.Modules
Imports OblaTec.BW2Browser.Tools
Imports OblaTec.BW2Global.BWCryptography
Imports OblaTec.BW2Browser.Services
Imports System.Windows.Forms
Imports Microsoft.VisualBasic.FileIO

#End Region

Namespace Controls
Partial Public Class InputControl
    Inherits Forms.Control
    Implements IPropertyControl

#Region "class data members"

#End Region

#Region "private methods"

    ''' <summary>
    ''' Handles in order: shortcut capture, focus forwarding, drop-down or browse on Down, grid-edit
    ''' exit, suppressing Ctrl+Backspace, and finally Up/Down stepping for dates, integers and
    ''' decimals. Any exception is swallowed, so the key then gets its default text box behaviour.
    ''' </summary>
    Private Sub m_Input_KeyDown(ByVal sender As Object, ByVal e As KeyEventArgs) Handles m_Input.KeyDown
        Dim leavedefault As Boolean
        Dim leavedefault2 As Boolean
        Dim leavedefault3 As Boolean

        Try

            ' Reset on every key and set only for Ctrl+U or Ctrl+L; the KeyPress handler reads it
            ' and swallows the character that follows.
            m_h = False
            If e.Modifiers = Keys.Control Then
                If e.KeyCode = Keys.U Or e.KeyCode = Keys.L Then
                    m_h = True
                End If
            End If

            ' In shortcut mode the box shows the pressed key combination instead of typed text,
            ' and every key is marked handled so the text box never edits itself.
            If m_HandleAsShortcut Then

                Select Case e.KeyCode And Keys.KeyCode
                    ' A modifier pressed alone leaves the text unchanged, so holding Ctrl before
                    ' the second key does not clear what is shown.
                    Case Keys.ShiftKey, Keys.ControlKey, Keys.Menu

                    Case Else
                        Dim theHotKey = New HotKey(e.KeyCode, e.Control, e.Shift, e.Alt)
                        Dim s = theHotKey.GetString
                        ' KeyData is matched exactly, so only an unmodified Back, Clear or Delete
                        ' empties the shortcut; Ctrl+Delete is stored as a shortcut.
                        Select Case e.KeyData
                            Case Keys.Back, Keys.Clear, Keys.Delete
                                s = ""
                        End Select
                        m_Input.Text = s
                        m_Input.SelectAll()
                End Select

                e.Handled = True
                Exit Sub
            End If

            ' When focus is not yet on this control, it is registered with the host and the key is
            ' also passed to the control-level OnKeyDown.
            If Not HasFocus() Then
                FormHost.FocusControl = Me
                OnKeyDown(e.KeyCode, e.Control, e.Shift, e.Alt)
            End If

            If Not m_IsGridEdit AndAlso e.KeyCode = Keys.Down AndAlso IsDropDown() Then
                e.Handled = True
                ' Tells later code that this Down key opened the drop-down.
                m_InputKeyDownHandled = True
                ShowDropDown()

                Exit Sub
            ElseIf Not m_IsGridEdit AndAlso e.KeyCode = Keys.Down AndAlso IsBrowse() Then
                e.Handled = True

                Exit Sub
            End If

            ' In grid editing, Ctrl+Backspace and the arrow-key stepping below are left to the
            ' grid.
            If m_IsGridEdit Then
                Exit Sub
            End If

            If e.KeyCode = Keys.Back AndAlso e.Control AndAlso Not e.Shift AndAlso Not e.Alt Then
                e.Handled = True
                Exit Sub
            End If


            ' Only for pure date formats; a format containing "time" keeps the normal caret
            ' movement on Up/Down.
            If m_Prop.DataType = BusinessProperty.BusinessPropertyDataTypeEnum.tDate AndAlso ValueFormat.IndexOf("time", StringComparison.InvariantCultureIgnoreCase) = -1 Then
                If e.KeyCode = Keys.Up Then
                    Me.SetLeaveValue(leavedefault)
                    Dim currentdatetime As Date
                    Try

                        currentdatetime = CDate(m_Prop.Value)
                    Catch
                        ' If the value cannot be converted to a date, the key is not marked
                        ' handled and the text box handles it as usual.
                        Exit Sub
                    End Try
                    ' Zero ticks (Date.MinValue, an empty date) are not stepped, so Up on an empty
                    ' date does nothing.
                    If currentdatetime.Ticks <> 0 Then
                        currentdatetime = currentdatetime.AddDays(1)

                        e.Handled = True
                        m_Prop.Value = CObj(currentdatetime)
                        m_DisplayValue = Me.GetDisplayValue
                        SetInputValue()
                        ' Re-selects the day part after redrawing so that repeated Up/Down presses
                        ' keep working on the day.
                        SelectDay()

                    End If
                ElseIf e.KeyCode = Keys.Down Then
                    Me.SetLeaveValue(leavedefault)
                    Dim currentdatetime As Date
                    Try

                        currentdatetime = CDate(m_Prop.Value)
                    Catch
                        Exit Sub
                    End Try
                    If currentdatetime.Ticks <> 0 Then
                        currentdatetime = currentdatetime.AddDays(-1)

                        e.Handled = True
                        m_Prop.Value = CObj(currentdatetime)
                        m_DisplayValue = Me.GetDisplayValue
                        SetInputValue()
                        SelectDay()
                    End If
                End If

            ElseIf m_Prop.DataType = BusinessProperty.BusinessPropertyDataTypeEnum.tInteger Then
                If e.KeyCode = Keys.Up Then
                    Me.SetLeaveValue(leavedefault2)
                    Dim myCurrentValue As Long
                    Try

                        myCurrentValue = CLng(m_Prop.Value)
                    Catch
                        ' A value that cannot be converted counts as 0, so Up on an empty integer
                        ' gives 1 and Down gives -1.
                        myCurrentValue = 0
                    End Try
                    myCurrentValue += 1

                    e.Handled = True
                    m_Prop.Value = CObj(myCurrentValue)
                    m_DisplayValue = Me.GetDisplayValue
                    SetInputValue()
                ElseIf e.KeyCode = Keys.Down Then
                    Me.SetLeaveValue(leavedefault2)
                    Dim myCurrentValue As Long
                    Try

                        myCurrentValue = CLng(m_Prop.Value)
                    Catch
                        myCurrentValue = 0
                    End Try
                    myCurrentValue -= 1

                    e.Handled = True
                    m_Prop.Value = CObj(myCurrentValue)
                    m_DisplayValue = Me.GetDisplayValue
                    SetInputValue()
                End If

            ElseIf m_Prop.DataType = BusinessProperty.BusinessPropertyDataTypeEnum.tDecimal Then
                If e.KeyCode = Keys.Up Then
                    Me.SetLeaveValue(leavedefault3)
                    Dim myCurrentValue As Decimal
                    Try
                        myCurrentValue = CDec(m_Prop.Value)
                    Catch
                        myCurrentValue = 0
                    End Try
                    ' The step comes from GetDecimalFactor, applied to the current value both
                    ' upwards and downwards.
                    Dim myFactor As Decimal = GetDecimalFactor(myCurrentValue)
                    myCurrentValue += myFactor

                    e.Handled = True
                    m_Prop.Value = CObj(myCurrentValue)
                    m_DisplayValue = Me.GetDisplayValue
                    SetInputValue()
                ElseIf e.KeyCode = Keys.Down Then
                    Me.SetLeaveValue(leavedefault3)
                    Dim myCurrentValue As Decimal
                    Try
                        myCurrentValue = CDec(m_Prop.Value)
                    Catch
                        myCurrentValue = 0
                    End Try
                    Dim myFactor As Decimal = GetDecimalFactor(myCurrentValue)
                    myCurrentValue -= myFactor

                    e.Handled = True
                    m_Prop.Value = CObj(myCurrentValue)
                    m_DisplayValue = Me.GetDisplayValue
                    SetInputValue()
                End If
            End If
        Catch

        End Try
    End Sub


    ''' <summary>
    ''' Filters typed characters after KeyDown has run; e.Handled = True here stops the character
    ''' from reaching the text.
    ''' </summary>
    Private Sub m_Input_KeyPress(ByVal sender As Object, ByVal e As KeyPressEventArgs) Handles m_Input.KeyPress

        If m_HandleAsShortcut Then
            e.Handled = True
            Exit Sub
        End If

        If m_h Then
            e.Handled = True
            Exit Sub
        End If

        Try
            ' Escape reverts the input through Renew instead of inserting a character.
            If e.KeyChar.ToString = ChrW(27) Then
                e.Handled = True
                Renew()
                Exit Sub
            End If

            ' Enter and Tab are swallowed so they never reach the text.
            If e.KeyChar.ToString = vbCr OrElse e.KeyChar.ToString = vbTab Then
                e.Handled = True
                Exit Sub
            End If

            ' Create the new string that would have to 
            ' be validated if this change is allowed 
            Dim thefirstpart As String = m_Input.Text
            ' Keeps only the text before the caret, which IsAllowedCharacter uses as context; e.g.
            ' "12.5" with the caret at 2 gives "12".
            If Not thefirstpart = "" Then
                thefirstpart = thefirstpart.Substring(0, m_Input.SelectionStart)
            End If

            ' Char 127 while the host reports Ctrl held is dropped, matching KeyDown's suppression
            ' of Ctrl+Backspace.
            If e.KeyChar = Chr(127) Then
                If FormHost.ControlPressed Then
                    e.Handled = True
                    Exit Sub
                End If
            End If

            ' Other control characters, such as Backspace, are not marked handled and edit the
            ' text normally.
            If Char.IsControl(e.KeyChar) Then
                Exit Sub
            End If

            If Not IsAllowedCharacter(e.KeyChar, thefirstpart) Then
                e.Handled = True
                Exit Sub
            End If

            ' In lower or upper case mode, the converted character replaces the selection itself
            ' and the original keystroke is cancelled.
            If m_Prop.DataType = BusinessProperty.BusinessPropertyDataTypeEnum.tString AndAlso m_Mode <> Mode.Normal Then
                If m_Mode = Mode.LowerCase Then
                    m_Input.SelectedText = CStr(e.KeyChar).ToLower(System.Globalization.CultureInfo.CurrentCulture)
                ElseIf m_Mode = Mode.UpperCase Then
                    m_Input.SelectedText = CStr(e.KeyChar).ToUpper(System.Globalization.CultureInfo.CurrentCulture)
                End If
                e.Handled = True
            End If
        Catch

        End Try
    End Sub

    Private Sub m_Input_MouseDown(ByVal sender As Object, ByVal e As MouseEventArgs) Handles m_Input.MouseDown
        Try

            If m_IsGridEdit Then
                ' Converts the mouse position from text box coordinates into the grid's frame: the
                ' box's offset from the control's container position is added, and the page rows
                ' area height is also taken off Y.
                CType(ParentControl, TreeGrid).EditControlMouseDown(Me, e.X + (m_Input.Left - PositionInContainer.X), e.Y + (m_Input.Top - PositionInContainer.Y - Container.PageRowsAreaHeight))
            ElseIf m_Prop.DataType = BusinessProperty.BusinessPropertyDataTypeEnum.tDate AndAlso ValueFormat <> m_OptionalTime Then
                ' Clicking a date input rewrites valid text in the default date format, or in the
                ' short time format when the format mentions "time".
                If IsDate(m_Input.Text) Then
                    If InStr(ValueFormat, "time", CompareMethod.Text) > 0 Then
                        m_DisplayValue = Format(CDate(m_Input.Text), m_ShortTimeFormat)
                    Else
                        m_DisplayValue = Format(CDate(m_Input.Text), m_DefaultDateFormat)
                    End If

                    SetInputValue()
                End If
            End If
        Catch


        End Try
    End Sub

    Private Sub m_Input_MouseUp(ByVal sender As Object, ByVal e As MouseEventArgs) Handles m_Input.MouseUp
        Try
            If e.Button = Windows.Forms.MouseButtons.Right Then
                ' A right click opens the control's popup menu.
                ShowPopUp(True)

                Exit Sub
            End If

        Catch ex As Exception

        End Try

    End Sub

    Private Sub m_Input_DoubleClick(ByVal sender As Object, ByVal e As EventArgs) Handles m_Input.DoubleClick
        Try
            Dim pt As Point = m_Input.PointToClient(System.Windows.Forms.Cursor.Position)
            ' Moves the cursor point from text box coordinates to control coordinates by adding
            ' the caption width, left offset and 2 pixels horizontally and the upper offset
            ' vertically.
            pt.Offset(m_CaptionWidth + m_LeftOffset + 2, m_UpperOffset)
            OnDoubleClick(pt.X, pt.Y)
        Catch


        End Try
    End Sub

    Private Sub m_Input_TextChanged(ByVal sender As Object, ByVal e As EventArgs) Handles m_Input.TextChanged
        ' The guard is set while the control writes the text or the property itself, so those
        ' writes are not handled again as user input.
        If m_OnSetting Then
            Exit Sub
        End If

        Try

            ' Only in change-every-key mode does each edit go to the container and on to the
            ' property; otherwise the text box is left as is.
            If Me.ChangeEveryKey Then
                Try
                    Dim ca As New ControlEventArg("TextChanged")
                    ca.Argument("Text") = m_Input.Text
                    ca.Argument("SelectionStart") = m_Input.SelectionStart
                    ' -1 means the handler sets no new selection; the caret then goes back to the
                    ' original SelectionStart.
                    ca.Argument("NewSelectionLength") = -1
                    Container.RaiseControlEvent(Me, ca)
                    If ca.Handled Then
                        m_OnSetting = True
                        Try
                            m_Input.Text = ca.StringArgument("Text")
                            If CInt(ca.Argument("NewSelectionLength")) >= 0 Then
                                m_Input.SelectionStart = CInt(ca.Argument("NewSelectionStart"))
                                m_Input.SelectionLength = CInt(ca.Argument("NewSelectionLength"))
                            Else
                                m_Input.SelectionStart = CInt(ca.Argument("SelectionStart"))
                                m_Input.SelectionLength = 0
                            End If
                            If ca.IsSet("SuppressImmediatePropertyUpdate") Then
                                ' Exits with the text replaced but the property untouched; the
                                ' Finally still clears m_OnSetting.
                                Exit Sub
                            End If
                        Finally
                            m_OnSetting = False
                        End Try
                    End If
                Catch

                End Try

                m_OnSetting = True
                Try
                    ' ValidateText converts the text; when it throws, the message is shown and the
                    ' property keeps its previous value.
                    m_Prop.Value = ValidateText(m_Input.Text)
                Catch ex As Exception
                    ShowInvalidValueMessage(ex.Message)
                    m_OnSetting = False

                    Exit Sub
                End Try
                m_OnSetting = False
            End If
        Catch

        End Try
    End Sub

    Private Sub m_Input_Resize(ByVal sender As Object, ByVal e As EventArgs) Handles m_Input.Resize
        Try
            Dim start As Integer = m_Input.SelectionStart
            Dim length As Integer = m_Input.SelectionLength
            ' Moving the caret to 0 and scrolling resets the horizontal scroll after a resize; the
            ' saved selection is then restored and scrolled back into view.
            m_Input.Select(0, 0)
            m_Input.ScrollToCaret()
            If start >= 0 Then
                m_Input.Select(start, length)
                m_Input.ScrollToCaret()
            End If
        Catch

        End Try

    End Sub

    ''' <summary>
    ''' Places the text box relative to ControlPosition, leaving 16 pixels for a content picture
    ''' when there is one.
    ''' </summary>
    Friend Sub SetLocation(ByVal ControlPosition As System.Drawing.Point)
        Dim theoffset As Integer = 0
        If Not m_PictureContentPicture Is Nothing Then
            Dim eh = 16
            Select Case m_Alignment
                Case TextAlignment.Center
                    ' Example: width 100, centred: 50 − 8 = 42, plus the 16 added below gives an
                    ' offset of 58.
                    theoffset = CInt((Size.Width / 2)) - CInt((eh / 2))

                Case TextAlignment.Right
                    theoffset = Size.Width - eh
            End Select
            theoffset = theoffset + eh
        End If

        Dim adj = m_UpperOffset
        ' Fonts of 8.25 pt or smaller are moved down one more pixel.
        If Skin.ControlSkin.Font.SizeInPoints <= 8.25 Then
            adj = m_UpperOffset + 1
        End If

        m_Input.Location = New System.Drawing.Point(theoffset + Position.X + 2 + ControlPosition.X, Position.Y + ControlPosition.Y + adj)
    End Sub

    ''' <summary>
    ''' Resolves m_PropFinder to a PropertyName; a pattern that cannot be resolved clears both,
    ''' leaving the control unbound.
    ''' </summary>
    Private Sub FindProperty()
        Dim myControlProp As BusinessProperty = Nothing
        Dim propertyEntry As DictionaryEntry
        Dim name As String = ""

        Dim myName As String

        If m_PropFinder = "[prefix]_Code" Then
            name = "Code"

        ElseIf m_PropFinder IsNot Nothing AndAlso m_PropFinder.EndsWith("[{currentlanguage}]", StringComparison.InvariantCultureIgnoreCase) Then
            ' Strips the 19-character "[{currentlanguage}]" suffix, then adds the first User value
            ' formatted as two digits, e.g. "Name" with 3 becomes "Name03".
            Dim fieldname = m_PropFinder.Substring(0, m_PropFinder.Length - 19)
            If Container.BusinessItem.Properties.Exists(fieldname & Format(Container.ControlDataProvider.Portal.User(0), "00")) Then

                SetCaption()

                PropertyName = fieldname & Format(Container.ControlDataProvider.Portal.User(0), "00")
                Exit Sub
            Else
                m_PropFinder = ""
                PropertyName = ""
                Exit Sub
            End If

        ElseIf m_PropFinder = "Caption_Current" Then
            If Container.BusinessItem.Properties.Exists("Caption_Caption" & Format(Container.ControlDataProvider.Portal.User(0), "00")) Then

                SetCaption()

                PropertyName = "Caption_Caption" & Format(Container.ControlDataProvider.Portal.User(0), "00")
                Exit Sub
            Else
                m_PropFinder = ""
                PropertyName = ""
                Exit Sub
            End If

        ElseIf m_PropFinder = "Description_Current" Then
            If Container.BusinessItem.Properties.Exists("Description_Description" & Format(Container.ControlDataProvider.Portal.User(0), "00")) Then

                SetCaption()

                PropertyName = "Description_Description" & Format(Container.ControlDataProvider.Portal.User(0), "00")
                Exit Sub
            Else
                m_PropFinder = ""
                PropertyName = ""
                Exit Sub
            End If


        ElseIf Not Container.PatternGUID = "" Then
            ' With a pattern, the name is the text after the first underscore, e.g. "X_Street"
            ' gives "Street", matched below as a case-insensitive suffix of each property's stream
            ' full name.
            Dim num1 As Integer = InStr(m_PropFinder, "_", CompareMethod.Binary)
            If num1 > 0 Then
                name = m_PropFinder.Substring(num1)
                m_PropFinder = ""
            Else
                m_PropFinder = ""
                PropertyName = ""
                Exit Sub
            End If
        Else
            m_PropFinder = ""
            PropertyName = ""
            Exit Sub
        End If

        name = name.ToLower(System.Globalization.CultureInfo.InvariantCulture)

        For Each propertyEntry In Container.BusinessItem.Properties
            myName = CType(propertyEntry.Value, BusinessProperty).StreamPropertyFullName.ToLower(System.Globalization.CultureInfo.InvariantCulture)
            ' The first property whose lower-cased full name ends with the name wins, so the order
            ' of the property collection decides between several matches.
            If myName.EndsWith(name) Then
                PropertyName = myName
                Exit For
            End If
        Next

        If m_Prop Is Nothing Then
            If Not myControlProp Is Nothing Then
                PropertyName = myControlProp.StreamPropertyFullName
            Else
                m_PropFinder = ""
                PropertyName = ""
            End If
        End If
    End Sub

    ''' <summary>
    ''' Binds a property and refreshes the display; AddMenuItems runs whether or not a property was
    ''' passed.
    ''' </summary>
    Public Sub SetProperty([Property] As BusinessProperty)
        If Not [Property] Is Nothing Then
            m_Prop = [Property]

            ' ORing keeps the requirement if either the property or the control demands a value.
            m_Prop.RequiresValue = m_Prop.RequiresValue Or m_RequiresValue

            ' Picture-name properties get a fixed special browse GUID, but only when none has been
            ' set.
            If Not m_Prop Is Nothing AndAlso Not m_Prop.m_Info Is Nothing AndAlso m_Prop.m_Info.m_ContentType = PropertyInfo.ContentType.ctPictureName AndAlso m_SpecialBrowseGUID = "" Then
                m_SpecialBrowseGUID = "d4f33b54-32b8-4ac7-aa7d-c6ee09af33e3"
            End If

            m_TranslatedID = ""

            ValidatePropertyFormat()

            ' Calls the change handler directly so the display reflects the new property's current
            ' value.
            m_Prop_Changed(m_Prop, m_Prop.Value)
        End If

        AddMenuItems()
    End Sub

    ''' <summary>
    ''' Formats a fixed test date, 9 Oct 2000 11:59:59, with the value format and derives the date
    ''' flags from the output.
    ''' </summary>
    Private Sub ValidatePropertyFormat()
        If m_Prop IsNot Nothing Then
            If m_Prop.DataType = BusinessProperty.BusinessPropertyDataTypeEnum.tDate Then
                m_IncludeDate = False
                m_IncludeTime = False
                m_DateAsText = False

                Dim testdate As New Date(2000, 10, 9, 11, 59, 59)

                Dim theDateFormat As String = ValueFormat

                If theDateFormat = "" Then
                    theDateFormat = m_DefaultDateFormat
                ElseIf theDateFormat = m_OptionalTime Then
                    theDateFormat = m_ShortTimeFormat
                End If

                Dim s As String = Format(testdate, theDateFormat)
                ' Year, month or "00" digits in the output mean a date part; e.g. "dd.MM.yyyy"
                ' gives "09.10.2000" and sets m_IncludeDate only.
                If InStr(s, "2000", CompareMethod.Binary) > 0 OrElse InStr(s, "00", CompareMethod.Binary) > 0 OrElse InStr(s, "10", CompareMethod.Binary) > 0 Then
                    m_IncludeDate = True
                End If

                ' Minute/second "59" or hour "11" means a time part; "HH:mm" gives "11:59" and
                ' sets m_IncludeTime.
                If InStr(s, "59", CompareMethod.Binary) > 0 OrElse InStr(s, "11", CompareMethod.Binary) > 0 Then
                    m_IncludeTime = True
                End If

                Dim p() As Char = s.ToCharArray

                For n = 0 To p.GetUpperBound(0)
                    ' Any letter in the output, such as a month name, marks the date as shown in
                    ' text form.
                    If Char.IsLetter(p(n)) Then
                        m_DateAsText = True
                        Exit For
                    End If
                Next
            End If
        End If

    End Sub

    ''' <summary>
    ''' Redisplays with the current value, since a changed fallback default can change what is
    ''' shown.
    ''' </summary>
    Private Sub m_Prop_FallbackDefaultValueChanged(obj As BusinessProperty) Handles m_Prop.FallbackDefaultValueChanged
        If m_Prop IsNot Nothing Then
            m_Prop_Changed(obj, obj.Value)
        End If
    End Sub

    Private Sub m_Prop_ReadOnlyChanged() Handles m_Prop.ReadOnlyChanged
        ' When the property becomes read-only, the drop-down and the text box are closed and
        ' disposed and focus is released; the display is invalidated in either case.
        If m_Prop.ReadOnly Then
            If Not m_DropDown Is Nothing Then
                m_DropDown.Hide()
                m_DropDown = Nothing
            End If

            If Not m_Input Is Nothing Then
                Container.RemoveBox(m_Input)
                m_Input.Dispose()
                m_Input = Nothing
            End If
            LeaveFocus()
        End If

        InvalidateDisplay()
    End Sub


#End Region

End Class
End Namespace
