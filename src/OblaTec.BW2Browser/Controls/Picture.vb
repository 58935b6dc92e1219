' Shows an image fetched from the portal's image store by picture key, requested at a configured
' width and height, and placed inside 3-pixel insets according to horizontal and vertical
' alignment. When Protection equals ReadWrite outside edit mode, a protected border is drawn
' instead of the image. The key, alignments and size round-trip through the designer's edit
' properties and a binary layout stream. SetPicture reloads the image after each key change or
' layout read. Mouse movement shows the tooltip text, and leaving the control hides it.
Imports System
Imports System.ComponentModel
Imports System.Drawing
Imports System.Drawing.Drawing2D
Imports System.Windows.Forms

Imports OblaTec.BW2Browser.BusinessObjects
Imports OblaTec.BW2Browser.Forms

Namespace Controls

    <System.ComponentModel.DesignerCategory("StandardControls")> Public Class Picture
        Inherits Forms.Control

        Private m_TooltipText As String
        Private m_PictureKey As String = ""
        ''' <summary>
        ''' The bitmap this control owns; it is disposed when replaced and on dispose.
        ''' </summary>
        Private m_Picture As Bitmap
        Private m_PicAlignmentHorizontal As TextAlignment = TextAlignment.Left
        Private m_PicAlignmentVertical As TextAlignment = TextAlignment.Center
        ''' <summary>
        ''' These values are both the size requested from the image store and the size passed to
        ''' DrawPicture.
        ''' </summary>
        Private m_PicWidth As Integer = 32
        Private m_PicHeight As Integer = 32

        Public Sub New(ByVal Container As ControlContainer)
            MyBase.New(Container)
            EditItemGUID = "d2b595a0-a048-437c-9215-2547db784f4c"
        End Sub

        Protected Overrides Sub OnDispose()

            ' Errors are ignored so that the bitmap is still released if the base dispose throws.
            On Error Resume Next
            MyBase.OnDispose()
            If Not m_Picture Is Nothing Then
                m_Picture.Dispose()
                m_Picture = Nothing
            End If
        End Sub

        Protected Overrides ReadOnly Property CanReceiveFocus() As Boolean
            Get
                ' Focus requires protection ReadWrite, a data provider that is not read-only, and
                ' an enabled control. Without a container the getter falls through and returns
                ' False.
                If Not Container Is Nothing Then
                    Dim Result As Boolean = True

                    If Not Protection = RoleProtector.ProtectionLevel.ReadWrite Then
                        Result = False
                    End If

                    If Not Container.ControlDataProvider Is Nothing Then
                        If Container.ControlDataProvider.ReadOnly = True Then
                            Result = False
                        End If
                    End If

                    If Not Enabled Then
                        Result = False
                    End If

                    Return Result

                End If

            End Get
        End Property

        Protected Overrides Sub OnGotFocus()
            Refresh()
            MyBase.OnGotFocus()
        End Sub

        Protected Overrides Sub OnLostFocus()
            Refresh()
            MyBase.OnLostFocus()
        End Sub

        Protected Overrides Sub OnGetLayoutStream(ByRef Writer As System.IO.BinaryWriter)

            ' Single layout version 0: key, horizontal byte, vertical byte, width int, height int.
            Writer.Write(0) 'version
            Writer.Write(m_PictureKey)
            Writer.Write(CByte(m_PicAlignmentHorizontal))
            Writer.Write(CByte(m_PicAlignmentVertical))
            Writer.Write(m_PicWidth)
            Writer.Write(m_PicHeight)

        End Sub

        Protected Overrides Sub OnSetLayoutStream(ByRef Reader As System.IO.BinaryReader)

            Dim v As Integer = Reader.ReadInt32()
            ' Any version from 0 up reads all fields; a negative version keeps the current values.
            If v >= 0 Then
                m_PictureKey = Reader.ReadString()
                m_PicAlignmentHorizontal = CType(Reader.ReadByte(), TextAlignment)
                m_PicAlignmentVertical = CType(Reader.ReadByte(), TextAlignment)
                m_PicWidth = Reader.ReadInt32()
                m_PicHeight = Reader.ReadInt32()
            End If
            ' The image is loaded only after the width and height are read, so it is requested at
            ' the stored size.
            SetPicture()

        End Sub

        Protected Overrides Sub OnEnterEditmode()
            If Not CanReceiveFocus Then
                InvalidateDisplay()
            End If
        End Sub

        Protected Overrides Sub OnLeaveEditmode()
            If Not CanReceiveFocus Then
                InvalidateDisplay()
            End If
        End Sub

        Protected Overrides Sub OnFillEditProperties(ByRef EditItem As BusinessItem)
            EditItem.Properties.Item("PictureID").Value = PictureKey
            ' Alignments are exposed to the designer as integers.
            EditItem.Properties.Item("PicAlignmentHorizontal").Value = CInt(m_PicAlignmentHorizontal)
            EditItem.Properties.Item("PicAlignmentVertical").Value = CInt(m_PicAlignmentVertical)
            EditItem.Properties.Item("PicWidth").Value = m_PicWidth
            EditItem.Properties.Item("PicHeight").Value = m_PicHeight
        End Sub

        Protected Overrides Sub OnEditPropertyChanged(ByRef EditItem As BusinessItem, ByVal Name As String, ByVal NewValue As Object)
            Select Case Name
                Case "PictureID"
                    Me.PictureKey = NewValue
                Case "PicAlignmentHorizontal"
                    Me.PicAlignmentHorizontal = CType(NewValue, TextAlignment)
                Case "PicAlignmentVertical"
                    Me.PicAlignmentVertical = CType(NewValue, TextAlignment)
                ' Width and height edits change only the drawing size; the bitmap is not reloaded
                ' until the key changes or the layout is read again.
                Case "PicWidth"
                    Me.PicWidth = CInt(NewValue)
                Case "PicHeight"
                    Me.PicHeight = CInt(NewValue)
            End Select
        End Sub

        Protected Overrides Sub OnRefresh(ByVal Draw As Forms.Drawing)

            ' This is the same protected state that hides the Label caption; here it replaces the
            ' picture.
            If (CByte(Protection) = CByte(RoleProtector.ProtectionLevel.ReadWrite)) AndAlso (Not Container.InEditmode) Then

                Skin.ControlSkin.DrawBorder(Draw, New Rectangle(New Point(), Size), OblaTec.BW2Browser.Skin.ControlState.Normal, OblaTec.BW2Browser.Skin.BorderStyle.BorderProtected)

            Else

                Skin.ControlSkin.DrawPictureBackground(Draw, New Rectangle(New Point(), Size), OblaTec.BW2Browser.Skin.ControlState.Normal)

                If Not m_Picture Is Nothing Then
                    Dim PicSize As Size = New Size(m_PicWidth, m_PicHeight)
                    Dim Position As Point = GetPosition(m_PicAlignmentHorizontal, m_PicAlignmentVertical, PicSize)

                    Draw.DrawPicture(Position, PicSize, m_Picture)
                End If
            End If

        End Sub

        Public Overloads Property Picture As Bitmap
            Get
                Return m_Picture
            End Get
            Set(ByVal Value As Bitmap)
                ' The old bitmap is disposed unless the same instance is assigned again, so the
                ' control takes ownership of the new one.
                If Not m_Picture Is Nothing AndAlso Not m_Picture Is Value Then
                    m_Picture.Dispose()
                End If
                m_Picture = Value
                ' The drawing size follows the assigned bitmap's own dimensions.
                If Not m_Picture Is Nothing Then
                    PicWidth = m_Picture.Width
                    PicHeight = m_Picture.Height
                End If
                InvalidateDisplay()
            End Set
        End Property

        Private Function GetPosition(ByVal Horizontal As TextAlignment, ByVal Vertical As TextAlignment, ByVal PicSize As Size) As Point

            Dim LeftBorder As Integer = 3
            Dim TopBorder As Integer = 3
            Dim RightBorder As Integer = 3
            Dim BottomBorder As Integer = 3


            ' Example of centring: width 100 with a 32-pixel image gives CInt(94 / 2 - 16) + 3 =
            ' 34.
            If (Horizontal = TextAlignment.Center) Then
                GetPosition.X = CInt((Size.Width - LeftBorder - RightBorder) / 2.0 - PicSize.Width / 2.0) + LeftBorder

            ElseIf (Horizontal = TextAlignment.Right) Then
                GetPosition.X = Size.Width - RightBorder - PicSize.Width
            Else
                GetPosition.X = LeftBorder
            End If


            If (Vertical = TextAlignment.Center) Then
                GetPosition.Y = CInt((Size.Height - TopBorder - BottomBorder) / 2.0 - PicSize.Height / 2.0) + TopBorder

            ElseIf (Vertical = TextAlignment.Right) Then
                GetPosition.Y = Size.Height - BottomBorder - PicSize.Height
            Else
                GetPosition.Y = TopBorder
            End If

            ' The function name serves as the Point being built, so its X and Y are returned here.
            Return GetPosition

        End Function

        Public Property PictureKey() As String
            Get
                Return m_PictureKey
            End Get
            Set(ByVal Value As String)
                ' The image is reloaded only when the key actually changes.
                If Not (m_PictureKey = Value) Then
                    m_PictureKey = Value
                    SetPicture()
                    InvalidateDisplay()
                End If
            End Set
        End Property

        Public Property TooltipText() As String
            Get
                Return m_TooltipText
            End Get
            Set(ByVal Value As String)
                m_TooltipText = Value
            End Set
        End Property

        Private Property PicAlignmentHorizontal() As TextAlignment
            Get
                Return m_PicAlignmentHorizontal
            End Get
            Set(ByVal Value As TextAlignment)
                If Not (m_PicAlignmentHorizontal = Value) Then
                    m_PicAlignmentHorizontal = Value
                    Refresh()
                End If
            End Set
        End Property

        Private Property PicAlignmentVertical() As TextAlignment
            Get
                Return m_PicAlignmentVertical
            End Get
            Set(ByVal Value As TextAlignment)
                If Not (m_PicAlignmentVertical = Value) Then
                    m_PicAlignmentVertical = Value
                    Refresh()
                End If
            End Set
        End Property

        Private Property PicWidth() As Integer
            Get
                Return m_PicWidth
            End Get
            Set(ByVal Value As Integer)
                If Not (CLng(m_PicWidth) = CLng(Value)) Then
                    m_PicWidth = Value
                    InvalidateDisplay()
                End If
            End Set
        End Property

        Private Property PicHeight() As Integer
            Get
                Return m_PicHeight
            End Get
            Set(ByVal Value As Integer)
                If Not (CLng(m_PicHeight) = CLng(Value)) Then
                    m_PicHeight = Value
                    InvalidateDisplay()
                End If
            End Set
        End Property

        Private Sub SetPicture()

            ' An empty key leaves the current bitmap as it is.
            If Not m_PictureKey = "" Then
                If Not m_Picture Is Nothing Then
                    m_Picture.Dispose()
                    m_Picture = Nothing
                End If
                ' The old bitmap is always released first, so if the store has no such icon the
                ' control draws nothing.
                If (Not (Me.m_PictureKey = "")) AndAlso (Me.Container.BusinessItem.IconExists(m_PictureKey)) Then

                    Try


                        ' A non-positive width or height falls back to a 32x32 request. The
                        ' returned image is cloned so the bitmap this control later disposes is
                        ' its own copy.
                        If ((m_PicHeight > 0) AndAlso (m_PicWidth > 0)) Then
                            m_Picture = CType(Portal.CurrentInstance.Images.GetImage(m_PictureKey, New Size(m_PicWidth, m_PicHeight)).Clone(), Bitmap)
                        Else
                            m_Picture = CType(Portal.CurrentInstance.Images.GetImage(m_PictureKey, New Size(32, 32)).Clone(), Bitmap)
                        End If


                    Catch
                    End Try

                End If

            End If

        End Sub

        Protected Overrides Sub OnMouseMove(ByVal x As Integer, ByVal y As Integer)
            MyBase.OnMouseMove(x, y)
            InvalidateDisplay()
            ' Every mouse move re-evaluates the tooltip: an empty text hides it, any other text
            ' shows it.
            If (m_TooltipText = "") Then
                Container.ToolTipTextDeActivate()
                Exit Sub
            End If

            Container.ToolTipTextActivate(m_TooltipText)
        End Sub
        Protected Overrides Sub OnMouseLeave()
            MyBase.OnMouseLeave()
            Container.ToolTipTextDeActivate()
            InvalidateDisplay()
        End Sub
    End Class
End Namespace
