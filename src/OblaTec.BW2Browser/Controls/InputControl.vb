' Provides a captioned input field bound to a BusinessProperty that draws its value and opens a
' real text box only while it has focus. OnEnter checks whether the property can be edited, then
' builds a BW2TextBoxControl over the value area to the right of the caption. It fills that box
' through GetDisplayValue and SetInputValue, then adds it to the container and focuses it. OnLeave
' trims and checks the text, writes it back through SetLeaveValue, then removes the box and hands
' it off for disposal. m_Input is the shared state that marks editing: it is set in OnEnter and
' cleared in OnLeave and OnDispose.
Imports OblaTec.BW2Browser.Infos.Containers
Imports OblaTec.BW2Browser.BusinessObjects
Imports OblaTec.BW2Browser.Forms
Imports OblaTec.BW2Browser.Infos
Imports System.Runtime.InteropServices
Imports System.Net.Mail
Imports System.Web
Imports OblaTec.BW2Browser.Infos.Languages
Imports OblaTec.BW2Browser.Tools
Imports System.Drawing.Drawing2D

Namespace Controls
    <System.ComponentModel.DesignerCategory("TextControls")>
Partial Public Class InputControl
    Inherits Forms.Control
    Implements Forms.IPropertyControl

    Private Shared m_DateSeparator As String = "."
    Private Shared m_TimeSeparator As String = ":"

    ''' <summary>
    ''' Set to True only around the GetDisplayValue call in OnEnter, so the editor gets the short
    ''' value format while the drawn value does not.
    ''' </summary>
    Private m_UseShortValueFormat As Boolean = False
    Private m_StandardFormatInteger As String = "#,##0"
    Private m_StandardFormatDecimal As String = "#,##0.00"
    Private m_StandardFormatCurrency As String = "#,##0.00"
    Private m_StandardFormatDate As String = "Short Date"

    Private m_RepaintLeftOver As Boolean = True

    Private m_AutoSelectAll As Boolean = False

    ''' <summary>
    ''' OnEnter moves the editor right by this width plus m_LeftOffset plus 2 pixels, so the caption
    ''' stays visible to its left.
    ''' </summary>
    Private m_CaptionWidth As Integer = 90
    Private m_LayoutCaptionWidth As Integer = 90

    Private m_CurrentCaption As String = ""

    Private m_CaptionKey As String = ""
    Private m_RightAlign As Boolean = False

    Public AutoTrackDefaults As Boolean = False

    ''' <summary>
    ''' Exists only while the control is being edited; it is Nothing otherwise, so every user checks
    ''' it first.
    ''' </summary>
    Private WithEvents m_Input As BW2TextBoxControl
    Private WithEvents m_App As Application
    Private m_ColorBrush As Brush

    Private m_FontColor As Color = Color.Black
    Private m_BackgroundColor As Color

    Friend m_BaseLeftOffset As Integer = 2
    Friend m_BaseUpperOffset As Integer = 1

    Private m_LeftOffset As Integer = 2
    Private m_RightOffset As Integer = 2
    Private m_UpperOffset As Integer = 1

    Private m_ContentTypePic As String
    Private m_ContentTypeIndex As Integer = -1

    Private m_PictureContentPicture As String
    Private m_DrawPicture As Boolean
    Private m_DisplayValue As String = ""

    Private m_ShowToolTip As Boolean = False
    Private m_ShowCaptionTT As Boolean = False
    Private m_ToolTipActive As Boolean = False
    Private m_ToolTipCaptionActive As Boolean = False
    Private m_ToolTipText As String = ""
    Private m_SettingTranslation As Boolean = False
    Private m_SettingValueFormat As Boolean = False
    Private m_PropFinder As String = ""

    Friend WithEvents m_Prop As BusinessProperty
    Private m_OnSetting As Boolean

    Private m_DropDownFormat As String = ""
    Private m_TranslateFormat As String = ""
    Private m_ValueFormat As String = ""
    Private m_Translation As String = ""
    Private m_TranslatedID As String = ""

    Private m_OptionalTime As String = "Optional Time"
    Private m_ShortTimeFormat As String = "Short Time"

    Private m_PasswordChar As String = ""
    Private m_SpecialBrowseGUID As String = ""
    Private m_ChangeEveryKey As Boolean = False

    Private m_ListAsDropDown As Boolean

    Friend m_IsGridEdit As Boolean
    Friend m_WasInvalidValue As Boolean

    Private m_NumSeparator As String = "."
    Private m_DefaultDateFormat As String = "Short Date"
    Friend m_IncludeDate As Boolean = True
    Friend m_IncludeTime As Boolean = True

    Private m_DateAsText As Boolean = False

    Private m_SQLListItemsStatement As String = ""

    Private m_InputKeyDownHandled As Boolean

    Private m_AllowLink As Boolean = True

    Private m_Mode As Mode

    Private m_LastValue As String = ""

    Private m_StickyFocus As Boolean
    Private m_LastError As String = ""

    Private WithEvents m_DropDown As DropDown
    Private m_MenuEnabled As Boolean

    Private m_Alignment As TextAlignment = TextAlignment.Left

    Friend m_HandleAsShortcut As Boolean = False

    Private m_RequiresValue As Boolean = False

    Private m_EditOnce As Boolean = False
    Private m_LayoutEditOnce As Boolean = False

    Private m_IsFallbackDisplayed As Boolean = False
    Private m_FallbackDisplayText As String = ""

    ''' <summary>
    ''' Backing field for KeepBalloon; OnEnter resets it and OnLeave decides it.
    ''' </summary>
    Private m_keepBalloon As Boolean = False
    Private m_buttons As MouseButtons
    Private m_h As Boolean = False

    ''' <summary>
    ''' Called from the constructor and on every design style change, so the background tracks the
    ''' container's current back color.
    ''' </summary>
    Private Sub SetColors()
        m_BackgroundColor = Container.Backcolor
    End Sub

    Public Overrides Sub OnDesignStyleChanged()
        SetColors()
        MyBase.OnDesignStyleChanged()
    End Sub

    Public Sub New(Container As ControlContainer)
        MyBase.New(Container)
        ' The height is fixed; only horizontal sizing is allowed.
        IsSizeableVertical = False


        EditItemGUID = "7862dbf3-eded-4ac3-a3a8-c003bbca9abb"
        CustomLayoutVersion = 9

        SetColors()

        AddMenuItems()
    End Sub

    ''' <summary>
    ''' On Error Resume Next lets the later cleanup steps still run if an earlier one throws.
    ''' </summary>
    Protected Overrides Sub OnDispose()
        On Error Resume Next
        m_App = Nothing

        ' The container tooltip is switched off only when this control had turned one on, and all
        ' four flags are cleared together.
        If m_ShowToolTip OrElse m_ShowCaptionTT Then
            m_ToolTipActive = False
            m_ToolTipCaptionActive = False
            m_ShowToolTip = False
            m_ShowCaptionTT = False
            Container.ToolTipTextDeActivate()
        End If

        m_Prop = Nothing

        If Not m_Input Is Nothing Then
            m_Input.Dispose()
            m_Input = Nothing
        End If

        If Not m_ColorBrush Is Nothing Then
            m_ColorBrush.Dispose()
            m_ColorBrush = Nothing
        End If

        MyBase.OnDispose()
    End Sub

    ''' <summary>
    ''' Keeping m_App as a WithEvents field hooks its events once the control appears.
    ''' </summary>
    Protected Overrides Sub OnAppear(FirstTime As Boolean)
        m_App = Application
        ' On first appearance an editable property's value is passed through m_Prop_Validate and
        ' assigned back, so the stored value matches what validation would make of it. Decimal
        ' properties are right-aligned from then on.
        If FirstTime AndAlso Not m_Prop Is Nothing Then
            If Not m_Prop.ReadOnly AndAlso Enabled Then
                Dim v As Object = m_Prop.Value
                m_Prop_Validate(m_Prop, v, False)
                m_Prop.Value = v
            End If

            If m_Prop.DataType = BusinessProperty.BusinessPropertyDataTypeEnum.tDecimal Then
                m_Alignment = TextAlignment.Right
            End If
        End If
    End Sub

    Protected Overrides ReadOnly Property CanReceiveFocus As Boolean
        Get
            ' The checks run in order, and the first one that fails refuses focus. A translation
            ' containing a backslash blocks editing entirely.
            If Not Enabled Then
                Return False
            ElseIf m_Prop Is Nothing Then
                Return False
            ElseIf m_Prop.ReadOnly Then
                Return False
            ElseIf Protection <> RoleProtector.ProtectionLevel.ReadWrite Then
                Return False
            ElseIf Not m_Translation Is Nothing AndAlso InStr(m_Translation, "\") > 0 Then
                Return False
            ElseIf m_EditOnce AndAlso Not m_Prop.IsEmpty Then
                Return False
            ElseIf m_EditOnce AndAlso Not (m_Prop.IsEmpty(m_Prop.OriginalValue) OrElse Object.Equals(m_Prop.OriginalValue, m_Prop.FallbackDefaultValue)) Then
                Return False
            Else
                Return True
            End If
        End Get
    End Property

    Protected Overrides Sub OnEnter(ByRef cancel As Boolean)
        ' Byte-array properties and backslash translations cancel entry, so no editor is ever
        ' built for them.
        If m_Prop Is Nothing OrElse m_Prop.ReadOnly OrElse m_Prop.DataType = BusinessProperty.BusinessPropertyDataTypeEnum.tBytes Then
            cancel = True
            Exit Sub
        ElseIf Not m_Translation Is Nothing AndAlso InStr(m_Translation, "\") > 0 Then
            cancel = True
            Exit Sub
        Else

            Refresh()
            UpdateDisplay()

            If EnterEnabled() Then
                ' A leftover editor is disposed before the new one replaces it.
                If Not m_Input Is Nothing Then
                    m_Input.Dispose()
                End If

                m_Input = New BW2TextBoxControl

                m_Input.Name = Name


                ' An empty ContextMenu replaces the text box's default menu.
                Dim Cm As New ContextMenu

                m_Input.ContextMenu = Cm

                m_Input.Margin = New Padding(0, 1, 0, 0)
                m_Input.ForeColor = m_FontColor
                m_Input.BackColor = Skin.ControlSkin.InputBackColor
                m_Input.Font = Skin.ControlSkin.Font
                m_Input.BorderStyle = BorderStyle.None
                m_Input.TabStop = False

                ' A negative MaxLength leaves the text box's own limit in place.
                If m_Prop.MaxLength >= 0 Then m_Input.MaxLength = m_Prop.MaxLength
                m_Input.HideSelection = False
                Dim up As Integer = m_UpperOffset

                ' Fonts of 8.25 points or less push the editor down one more pixel.
                If Skin.ControlSkin.Font.SizeInPoints <= 8.25 Then
                    up += 1
                End If

                ' Example: Rect at X 0 with width 300, caption 90 and both offsets 2 gives X 94
                ' and width 300 − 96 = 204. The result is then clipped to the container rectangle.
                Dim r As Rectangle = Rect
                r.X = r.X + (m_CaptionWidth + m_LeftOffset + 2)
                r.Width = r.Width - (m_CaptionWidth + m_LeftOffset + 2 + m_RightOffset)

                r.Intersect(Container.GetRectangle)
                ' With rounded corners the box moves one pixel right and shrinks by the radius,
                ' keeping it inside the curve.
                If Skin.ControlSkin.InputControlRoundedCornerRadius > 0 Then
                    m_Input.Location = New Point(r.X + 1, PositionInContainer.Y + Container.PageRowsAreaHeight + up)
                Else
                    m_Input.Location = New Point(r.X, PositionInContainer.Y + Container.PageRowsAreaHeight + up)
                End If
                m_Input.Size = New Size(r.Width - Skin.ControlSkin.InputControlRoundedCornerRadius, r.Height - up)

                ' The Finally resets the flag even if GetDisplayValue throws, so later painting is
                ' not left in short format.
                Try
                    m_UseShortValueFormat = True
                    m_DisplayValue = GetDisplayValue()
                Finally
                    m_UseShortValueFormat = False
                End Try

                SetInputValue()

                KeepBalloon = False

                ' Strings place the caret at the end unless AutoSelectAll is set. All other types
                ' select the whole text so typing replaces it.
                Select Case m_Prop.DataType
                    Case BusinessProperty.BusinessPropertyDataTypeEnum.tString
                        If AutoSelectAll Then
                            m_Input.SelectAll()
                        Else
                            m_Input.Select(Len(m_Input.Text), 0)
                        End If
                    Case Else

                        m_Input.SelectAll()

                End Select

                ' The box is registered with the container before Focus is called.
                Container.AddBox(m_Input)

                m_Input.Focus()
            End If
        End If
    End Sub

    Protected Overrides Sub OnLeave(ByRef cancel As Boolean)
        Dim BalloonStatus = HasBalloon(Nothing)
        HideBalloons(Me)
        If Not m_DropDown Is Nothing Then
            m_DropDown.Hide()
            m_DropDown = Nothing
            Active = False
        End If

        If Not m_Input Is Nothing Then

            If Not m_Prop Is Nothing Then
                ' Addresses and websites are trimmed before validation and before the value is
                ' stored.
                If m_Prop.ContentType = PropertyInfo.ContentType.ctEmailAddress OrElse m_Prop.ContentType = PropertyInfo.ContentType.ctWebsite Then
                    m_Input.Text = m_Input.Text.Trim

                End If


                'use local regex validation on e-mail addresses
                If m_Prop.ContentType = PropertyInfo.ContentType.ctEmailAddress AndAlso Not String.IsNullOrEmpty(Me.m_Input.Text) AndAlso Not TextConverter.ValidateEmailAddress(m_Input.Text) Then
                    BalloonBox(GetCaptionByKey("NoValidEMail"), "", "msgbox2", Nothing, Nothing)
                End If


                ' If SetLeaveValue cancels, the method returns with the editor still in place, so
                ' the user stays in the field.
                SetLeaveValue(cancel)
                If cancel Then Exit Sub

            End If

            If Not m_Input Is Nothing Then
                If Not Container Is Nothing Then
                    Container.RemoveBox(m_Input)
                End If
                m_Input.Hide()
                ' Disposal is handed to the application instance rather than done immediately.
                Application.CurrentInstance.DisposeControlLater(m_Input)
                m_Input = Nothing
            End If
        End If

        InvalidateDisplay()
        ' A balloon that appeared or vanished during leave sets KeepBalloon, so, for example, the
        ' e-mail warning survives the hide below. Without an invalid value, any unkept balloon is
        ' then hidden.
        If BalloonStatus <> HasBalloon(Nothing) Then KeepBalloon = HasBalloon(Nothing)
        If Not m_WasInvalidValue Then
            If HasBalloon(Nothing) AndAlso Not KeepBalloon Then
                HideBalloons(Me)
            End If
        End If
    End Sub

    Property KeepBalloon As Boolean
        Get
            Return m_keepBalloon
        End Get
        Set(value As Boolean)
            m_keepBalloon = value
        End Set
    End Property

    ''' <summary>
    ''' Copies m_DisplayValue into the editor and applies the password character, fallback state,
    ''' alignment and font color.
    ''' </summary>
    Public Sub SetInputValue()
        Dim s As String

        If Not m_Input Is Nothing Then
            s = m_DisplayValue

            If m_PasswordChar <> "" Then

                Dim tempArray() As Char = m_PasswordChar.ToCharArray
                ' Only the first character is used, so "**" masks with '*'. In that case the text
                ' comes from the property's DisplayValue instead.
                m_Input.PasswordChar = tempArray(0)
                s = m_Prop.DisplayValue

            End If

            ' When the fallback text is displayed, the editor starts empty rather than showing it.
            If m_IsFallbackDisplayed Then
                m_Input.Text = ""
            Else
                m_Input.Text = s

            End If

            Select Case m_Alignment
                Case TextAlignment.Left
                    m_Input.TextAlign = HorizontalAlignment.Left
                Case TextAlignment.Center
                    m_Input.TextAlign = HorizontalAlignment.Center
                Case TextAlignment.Right
                    m_Input.TextAlign = HorizontalAlignment.Right
            End Select

            ' A gray foreground is left unchanged; any other color is replaced by the style's
            ' SkinFontColor.
            If Not m_Input.ForeColor.Equals(Color.Gray) Then
                m_Input.ForeColor = Me.Application.CurrentStyle.Colors.GetColor("SkinFontColor")
            End If


        End If


    End Sub


End Class

End Namespace
