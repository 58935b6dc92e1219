' Draws a caption resolved from a caption key, with an optional single border, left, centre or
' right alignment, and a configurable font and colour. The label's height is not freely sizeable.
' CalculateHeight derives it from the font and border, and OnResize forces every resize to that
' height. A single Font object is rebuilt whenever the font name, size or style changes. Settings
' reach the designer through OnFillEditProperties and return through OnEditPropertyChanged, which
' routes them to the property setters. They are persisted in a versioned binary layout stream that
' can still read older, shorter versions.
#Region "Imports"

Imports System
Imports System.Drawing
Imports System.Drawing.Drawing2D
Imports System.Windows.Forms

Imports OblaTec.BW2Browser.Forms

#End Region

Namespace Controls

    <System.ComponentModel.DesignerCategory("StandardControls")> Public Class Label
        Inherits Forms.Control

        ''' <summary>
        ''' Byte-backed so the layout stream can store it as a single byte.
        ''' </summary>
        Enum LabelBorderStyle As Byte
            none = 0
            [Single] = 1
        End Enum

        Private m_BorderStyle As LabelBorderStyle = LabelBorderStyle.Single
        Private m_Alignment As TextAlignment = TextAlignment.Left
        Private m_CaptionKey As String
        Private m_CurrentCaption As String = ""
        ''' <summary>
        ''' The fixed height computed by CalculateHeight and enforced by OnResize.
        ''' </summary>
        Private m_DefaultHeight As Integer
        Private m_FontStyle As FontStyle = FontStyle.Regular
        Private m_FontSize As Single = 8
        Private m_FontName As String = "Tahoma"
        Private m_FontColor As Color = Color.Black
        ''' <summary>
        ''' Owned by this label; it is disposed before every replacement and on dispose.
        ''' </summary>
        Private m_Font As Font

        Public Sub New(ByVal Container As ControlContainer)
            MyBase.New(Container)
            ' Vertical sizing is disabled because the height is derived from the font.
            IsSizeableVertical = False
            EditItemGUID = "d6740345-a358-4513-8a05-840f6a5e2b90"
            ' The font must exist before CalculateHeight runs, since that method measures text
            ' with m_Font.
            SetColors()
            CalculateHeight()
        End Sub

        ''' <summary>
        ''' Despite its name, this only rebuilds m_Font from the current name, size and style.
        ''' </summary>
        Private Sub SetColors()

            If Not m_Font Is Nothing Then
                m_Font.Dispose()
            End If

            m_Font = New Font(m_FontName, m_FontSize, m_FontStyle)

        End Sub

        Public Overrides Sub OnDesignStyleChanged()
            SetColors()
            MyBase.OnDesignStyleChanged()
        End Sub

        Protected Overrides Sub OnRefresh(ByVal Draw As Forms.Drawing)

            Dim TextPosX As Integer
            Skin.ControlSkin.DrawLabelBackground(Draw, New Rectangle(New Point(), Size), OblaTec.BW2Browser.Skin.ControlState.Normal)

            ' The caption is skipped when it is empty, and also when Protection equals ReadWrite
            ' outside edit mode; in that state the protected border drawn below is shown instead.
            If Not m_CurrentCaption = "" Then
                If (Not CByte(Protection) = CByte(RoleProtector.ProtectionLevel.ReadWrite)) OrElse (Container.InEditmode) Then

                    Dim rc As New Rectangle(0, 0, Size.Width, Size.Height - 1)


                    ' Calculate the text area (with borders if necessary)
                    If m_Alignment = TextAlignment.Left Then
                        ' Left-aligned text is inset 3 pixels when a border is drawn, otherwise it
                        ' starts at 0.
                        If Not m_BorderStyle = LabelBorderStyle.none Then
                            TextPosX = 3
                        End If
                    Else
                        ' Centre and right alignment need the rendered text width.
                        Dim w As Single = Draw.GetGraphics().MeasureString(m_CurrentCaption, m_Font).Width
                        Select Case m_Alignment
                            Case TextAlignment.Center
                                ' Example: width 100 and text width 40 give 50 - 1 - 20 + 4 = 33.
                                ' The result is rounded when it is stored in the Integer.
                                TextPosX = rc.Width / 2.0 - 1 - w / 2 + 4
                            Case TextAlignment.Right
                                ' Example: width 100 and text width 40 give 60, or 57 once the
                                ' 3-pixel border inset is subtracted.
                                TextPosX = (rc.Width - w)
                                If Not m_BorderStyle = LabelBorderStyle.none Then
                                    TextPosX -= 3
                                End If
                        End Select

                    End If

                    ' The text always starts 2 pixels from the top.
                    Skin.ControlSkin.DrawTextPosition(Draw, New Point(TextPosX, 2), rc.Size, m_CurrentCaption, m_Font.Name, m_Font.Size, m_Font.Style, m_FontColor)

                End If
            End If

            ' A border is drawn for a bordered label and for any ReadWrite-protected label. In
            ' edit mode even a borderless protected label gets a single border.
            If (Not CByte(m_BorderStyle) = LabelBorderStyle.none) OrElse (CByte(Protection) = CByte(RoleProtector.ProtectionLevel.ReadWrite)) Then

                If (CByte(Protection) = CByte(RoleProtector.ProtectionLevel.ReadWrite)) AndAlso (Not Container.InEditmode) Then
                    Skin.ControlSkin.DrawBorder(Draw, New Rectangle(New Point(), Size), OblaTec.BW2Browser.Skin.ControlState.Normal, OblaTec.BW2Browser.Skin.BorderStyle.BorderProtected)
                Else
                    Skin.ControlSkin.DrawBorder(Draw, New Rectangle(New Point(), Size), OblaTec.BW2Browser.Skin.ControlState.Normal, OblaTec.BW2Browser.Skin.BorderStyle.BorderSingle)
                End If
            End If

        End Sub

        Private Sub CalculateHeight()

            ' Measuring a fixed full alphabet gives a line height that does not depend on the
            ' caption text. Example: a measured 13.4 becomes 13 + 2 = 15, or 17 with a border.
            Dim g As Graphics = Container.CreateGraphics
            m_DefaultHeight = CInt(g.MeasureString("abcdefghijklmnopqrstuvwxyzABCDEFGHIJKLMNOPQRSTUVWXYZ", m_Font).Height) + 2

            If Not m_BorderStyle = LabelBorderStyle.none Then
                m_DefaultHeight += 2
            End If
            g.Dispose()

        End Sub

        Protected Overrides Sub OnDispose()

            ' Errors are ignored so that the base dispose still runs if the font is already gone.
            On Error Resume Next

            m_Font.Dispose()
            m_Font = Nothing

            MyBase.OnDispose()

        End Sub

        Protected Overrides Sub OnFillEditProperties(ByRef EditItem As BusinessObjects.BusinessItem)
            EditItem.Properties.Item("CaptionKey").Value = CaptionKey
            EditItem.Properties.Item("BorderStyle").Value = m_BorderStyle
            EditItem.Properties.Item("Alignment").Value = m_Alignment
            ' The FontStyle flags are split into four booleans, one bit mask each.
            EditItem.Properties.Item("FontBold").Value = ((m_FontStyle And FontStyle.Bold) <> 0)
            EditItem.Properties.Item("FontItalic").Value = ((m_FontStyle And FontStyle.Italic) <> 0)
            EditItem.Properties.Item("FontUnderline").Value = ((m_FontStyle And FontStyle.Underline) <> 0)
            EditItem.Properties.Item("FontStrikeout").Value = ((m_FontStyle And FontStyle.Strikeout) <> 0)
            EditItem.Properties.Item("FontSize").Value = m_FontSize
            EditItem.Properties.Item("FontName").Value = m_FontName
            EditItem.Properties.Item("FontColor").Value = m_FontColor
        End Sub

        Protected Overrides Sub OnEditPropertyChanged(ByRef EditItem As BusinessObjects.BusinessItem, ByVal Name As String, ByVal NewValue As Object)

            Select Case Name
                Case "CaptionKey"
                    Me.CaptionKey = NewValue

                Case "BorderStyle"
                    Me.BorderStyle = NewValue

                Case "Alignment"
                    Me.Alignment = NewValue

                Case "FontBold"
                    ' Each flag edit sets or clears only its own bit, e.g. Bold|Italic with
                    ' FontBold turned off becomes Italic. The FontStyle setter then rebuilds the
                    ' font.
                    If CBool(NewValue) Then
                        Me.FontStyle = m_FontStyle Or FontStyle.Bold
                    Else
                        Me.FontStyle = m_FontStyle And (Not FontStyle.Bold)
                    End If

                Case "FontItalic"
                    If CBool(NewValue) Then
                        Me.FontStyle = m_FontStyle Or FontStyle.Italic
                    Else
                        Me.FontStyle = m_FontStyle And (Not FontStyle.Italic)
                    End If

                Case "FontUnderline"
                    If CBool(NewValue) Then
                        Me.FontStyle = m_FontStyle Or FontStyle.Underline
                    Else
                        Me.FontStyle = m_FontStyle And (Not FontStyle.Underline)
                    End If

                Case "FontStrikeout"
                    If CBool(NewValue) Then
                        Me.FontStyle = m_FontStyle Or FontStyle.Strikeout
                    Else
                        Me.FontStyle = m_FontStyle And (Not FontStyle.Strikeout)
                    End If

                Case "FontSize"
                    Me.FontSize = CSng(NewValue)

                Case "FontName"
                    Me.FontName = CStr(NewValue)

                Case "FontColor"
                    Me.FontColor = NewValue

            End Select

        End Sub

        Protected Overrides Sub OnResize(ByRef Position As System.Drawing.Point, ByRef Size As System.Drawing.Size)
            ' Only the height is overridden; the width and position pass through unchanged.
            Size.Height = m_DefaultHeight
        End Sub

        Public Property CaptionKey() As String
            Get
                Return m_CaptionKey
            End Get
            Set(ByVal Value As String)
                ' A repaint happens only when the newly resolved caption text actually differs.
                If Not Value = m_CaptionKey Then
                    Dim Caption As String = m_CurrentCaption
                    m_CaptionKey = Value
                    SetCaption()

                    If Not (Caption = m_CurrentCaption) Then
                        Refresh()
                    End If
                End If
            End Set
        End Property

        ''' <summary>
        ''' An empty key leaves m_CurrentCaption untouched, so a caption assigned directly through
        ''' CurrentCaption survives.
        ''' </summary>
        Private Sub SetCaption()

            If Not Me.CaptionKey = "" Then
                m_CurrentCaption = GetCaptionByKey(m_CaptionKey)
            End If

        End Sub

        Public Overloads Property CurrentCaption() As String
            Get
                Return m_CurrentCaption
            End Get
            Set(ByVal Value As String)
                If Not Value = m_CurrentCaption Then
                    ' Appending "" stores Nothing as an empty string.
                    m_CurrentCaption = Value & ""
                    Refresh()
                End If
            End Set
        End Property

        Protected Overrides Sub OnPortalTranslationChanged(ID As Long, Key As String)
            If Not m_CaptionKey = "" Then
                ' Keys are compared case-insensitively, and the label repaints only if the
                ' re-resolved text changed.
                If String.Equals(Key, m_CaptionKey, StringComparison.InvariantCultureIgnoreCase) Then
                    Dim OldValue As String = m_CurrentCaption

                    SetCaption()

                    If Not (OldValue = m_CurrentCaption) Then
                        Refresh()
                    End If
                End If
            End If
        End Sub

        Public Property BorderStyle() As LabelBorderStyle
            Get
                Return m_BorderStyle
            End Get
            Set(ByVal Value As LabelBorderStyle)
                If Not m_BorderStyle = Value Then
                    m_BorderStyle = Value
                    ' The border adds 2 pixels of height, so the height is recomputed and
                    ' reapplied through OnResize.
                    CalculateHeight()
                    OnResize(Position, Size)
                    Refresh()
                End If
            End Set
        End Property

        Public Property Alignment() As TextAlignment
            Get
                Return m_Alignment
            End Get
            Set(ByVal Value As TextAlignment)
                If Not m_Alignment = Value Then
                    m_Alignment = Value
                    Refresh()
                End If
            End Set
        End Property

        Private Sub SetFont()
            ' m_Font must be non-null here; the constructor guarantees this by calling SetColors.
            m_Font.Dispose()
            m_Font = Nothing
            m_Font = New Font(m_FontName, m_FontSize, m_FontStyle)
        End Sub

        Public Property FontStyle() As FontStyle
            Get
                Return m_FontStyle
            End Get
            Set(ByVal Value As FontStyle)
                If Not m_FontStyle = Value Then
                    m_FontStyle = Value
                    ' Unlike FontSize and FontName, a style change repaints without recomputing
                    ' the height.
                    SetFont()
                    Refresh()
                End If
            End Set
        End Property

        Public Property FontSize() As Single
            Get
                Return m_FontSize
            End Get
            Set(ByVal Value As Single)
                If Not m_FontSize = Value Then
                    m_FontSize = Value
                    SetFont()
                    ' Size and name affect text height, so the fixed height is recomputed and
                    ' applied to the current bounds.
                    CalculateHeight()
                    OnResize(Position, Size)
                    Refresh()
                End If
            End Set
        End Property

        Public Property FontName() As String
            Get
                Return m_FontName
            End Get
            Set(ByVal Value As String)
                If Not (m_FontName = Value) Then
                    m_FontName = Value
                    SetFont()
                    CalculateHeight()
                    OnResize(Position, Size)
                    Refresh()
                End If
            End Set
        End Property

        Public Property FontColor() As Color
            Get
                Return m_FontColor
            End Get
            Set(ByVal Value As Color)
                ' Colours are compared by their Win32 RGB value, so two colours with the same RGB
                ' count as equal and alpha is ignored.
                If Not ColorTranslator.ToWin32(m_FontColor) = ColorTranslator.ToWin32(Value) Then
                    m_FontColor = Value
                    Refresh()
                End If
            End Set
        End Property

        Protected Overrides Sub OnGetLayoutStream(ByRef Writer As System.IO.BinaryWriter)

            ' Version 3 layout: version int, caption key string, border byte, alignment byte,
            ' style byte, size single, font name string, Win32 colour int.
            Writer.Write(3) 'version
            If m_CaptionKey Is Nothing Then
                Writer.Write("")
            Else
                Writer.Write(m_CaptionKey)
            End If
            Writer.Write(CByte(m_BorderStyle))
            Writer.Write(CByte(m_Alignment))
            Writer.Write(CByte(m_FontStyle))
            Writer.Write(m_FontSize)
            ' In VB comparing with "" is also true for Nothing, so a null name is written as an
            ' empty string.
            If FontName = "" Then
                Writer.Write("")
            Else
                Writer.Write(m_FontName)
            End If
            ' Only the Win32 RGB value is stored, so alpha is lost on the round trip.
            Writer.Write(CInt(ColorTranslator.ToWin32(m_FontColor)))

        End Sub

        Protected Overrides Sub OnSetLayoutStream(ByRef Reader As System.IO.BinaryReader)
            ' Version 0 streams hold only the key, border and alignment. Version 1 adds the style,
            ' version 2 the size, and version 3 the name and colour. Fields missing from older
            ' streams keep their defaults.
            Dim version As Integer = Reader.ReadInt32
            m_CaptionKey = Reader.ReadString()
            m_BorderStyle = CType(Reader.ReadByte, LabelBorderStyle)
            m_Alignment = CType(Reader.ReadByte, TextAlignment)


            If version > 0 Then
                m_FontStyle = CType(Reader.ReadByte, FontStyle)
            End If
            If version > 1 Then
                m_FontSize = Reader.ReadSingle
            End If

            If version > 2 Then
                m_FontName = Reader.ReadString()
                Dim argb As Int32 = Reader.ReadInt32
                m_FontColor = ColorTranslator.FromWin32(argb)
            End If
            ' The font, caption and height are all rebuilt after loading because the fields were
            ' set directly, bypassing the setters.
            SetFont()
            SetCaption()

            CalculateHeight()
        End Sub

        Protected Overrides Sub OnEnterEditmode()
            ' What OnRefresh paints depends on InEditmode, so a non-focusable label is redrawn
            ' whenever edit mode changes.
            If Not CanReceiveFocus Then
                InvalidateDisplay()
            End If
        End Sub

        Protected Overrides Sub OnLeaveEditmode()
            If Not CanReceiveFocus Then
                InvalidateDisplay()
            End If
        End Sub

    End Class
End Namespace
