' A strip control that lists short history entries, newest at index 0, each drawn as an icon and
' one line of text in a 20-pixel row, with at most two rows shown at once. Callers add, update or
' remove entries by key through the public methods, and m_HistoryEntries maps each key to its
' array index; that map is rewritten whenever entries shift. Scrolling and button fading are
' animated by a 40 ms timer that steps the current offset and alphas toward targets set in
' SetCurrentText. A separate 100 ms timer removes entries whose auto-hide time has passed. Clicks,
' hovers and tooltips on keyed entries are first offered to the parent FormHost through
' ContainersControlEvent, which can handle them or change their values, and GetItems fills the
' list from the item's recorded actions and then raises DataLoaded.
Imports System.Runtime.InteropServices.Marshal
Imports OblaTec.BW2Browser.Skin
Imports System.Drawing.Drawing2D
Imports System.Windows.Forms.Design
Imports OblaTec.BW2Browser.Tools
Imports OblaTec.BW2Browser.Infos
Imports OblaTec.BW2Browser.BusinessObjects

Namespace Forms
  Friend Class ActionHistoryBar
    Inherits Control
    ''' <summary>
    ''' One history row. Being a Structure, it is only changed in place through m_Items(ix); a copy
    ''' taken into a local variable would not update the list.
    ''' </summary>
    Private Structure ActionHistoryItem
      Dim CurrentText As String
      Dim CurrentIcon As Icon
      Dim TextSize As Size ' récupéré de CurrentText pour affichage d'une partie du texte
      ''' <summary>
      ''' Extra vertical shift added to the row's text position when painting and hit testing;
      ''' SetTextSizes resets it to 0.
      ''' </summary>
      Dim TextOffset As Integer ' Vertical Text Offset
      ''' <summary>
      ''' Item opened when the text is clicked; a nonzero value alone makes the text clickable.
      ''' </summary>
      Dim OpenItemID As Long
      Dim ToolTipText As String
      ''' <summary>
      ''' Key under which m_HistoryEntries indexes this row; entries added with an empty key cannot
      ''' be reached through the keyed methods.
      ''' </summary>
      Dim HistoryItemKey As String

      Private m_AutoHideAfter As Integer
      ''' <summary>
      ''' Absolute expiry time in DateTime ticks, computed when AutoHideAfter is set and compared
      ''' with Date.Now.Ticks by the auto-hide timer.
      ''' </summary>
      Friend m_AutoHideAt As Long
      Public Property AutoHideAfter As Integer
        Get
          Return m_AutoHideAfter
        End Get
        Set(value As Integer)
          m_AutoHideAfter = value
          ' AutoHideAfter is in milliseconds and one millisecond is 10,000 ticks, so 5000 becomes
          ' now plus 50,000,000 ticks; setting the property restarts the countdown from the
          ' current time.
          m_AutoHideAt = Date.Now.Ticks + (CLng(m_AutoHideAfter) * CLng(10000))
        End Set
      End Property

      ''' <summary>
      ''' When true, the entry is removed after its text is clicked.
      ''' </summary>
      Dim HideOnClick As Boolean
      Dim ItemID As Long
    End Structure
    Public Delegate Sub DataLoadedEventHandler(sender As ActionHistoryBar)

    ''' <summary>
    ''' Part of the control under the pointer, set by OnMouseMove and read by the mouse button
    ''' handlers and the move timer.
    ''' </summary>
    Private Enum MouseOverRegion As Byte
      None
      OpenText
      Icon
      ButtonUp
      ButtonDn
    End Enum
    ''' <summary>
    ''' Layout constants in pixels; m_MinHeight is the height of one row and the unit of every
    ''' scroll offset.
    ''' </summary>
    Private Shared m_BorderLeft As Integer = 2
    Private Shared m_BorderTop As Integer = 2
    Private Shared m_BorderRight As Integer = 2
    Private Shared m_BorderBottom As Integer = 2
    Private Shared m_MinHeight As Integer = 20
    Private Shared m_ButtonBorderHorizontal As Integer = 5
    Private Shared m_ButtonBorderVertical As Integer = 5
    ''' <summary>
    ''' Width and height of each scroll triangle.
    ''' </summary>
    Private Shared m_ButtonSize As Size = New Size(8, 4)
    Private Shared m_BackgroundAlpha As Integer = &HFF
    Private Shared m_BorderAlpha As Integer = &HFF

    ''' <summary>
    ''' Entries newest first: index 0 is the most recently added entry.
    ''' </summary>
    Private m_Items() As ActionHistoryItem = New ActionHistoryItem() {}
    Friend m_AnimationEnabled As Boolean = True
    ''' <summary>
    ''' Per-tick steps: the offset moves 2 pixels and each button alpha 10 units every 40 ms.
    ''' </summary>
    Private m_AnimationStep As Integer = 2
    Private m_AnimationAlphaStep As Integer = 10
    Private WithEvents m_MoveTimer As System.Windows.Forms.Timer
    Private WithEvents m_AutoHideTimer As System.Windows.Forms.Timer

    ''' <summary>
    ''' Index of the entry shown in the first visible row.
    ''' </summary>
    Private m_CurrentIndex As Integer = 0
    ''' <summary>
    ''' Current drawing offset of row 0 in pixels, 0 or negative when scrolled; m_DestVerticalOffset
    ''' is where the animation is heading.
    ''' </summary>
    Private m_VerticalOffset As Integer = 0
    Private m_DestVerticalOffset As Integer = 0

    Private m_TTTActive As Boolean
    ''' <summary>
    ''' Triangle bounds are set while painting and read by OnMouseMove, so hit testing uses the
    ''' rectangles from the last paint.
    ''' </summary>
    Private m_RectButtonUp, m_RectButtonDn As Rectangle
    Private m_ButtonUpEnabled As Boolean = False
    Private m_ButtonDnEnabled As Boolean = False
    ''' <summary>
    ''' Current and target alpha of each triangle, 0 to 255; an alpha of 0 means the triangle is not
    ''' drawn.
    ''' </summary>
    Private m_ButtonUpAlpha As Integer = 0
    Private m_ButtonDnAlpha As Integer = 0
    Private m_DestButtonUpAlpha As Integer = 0
    Private m_DestButtonDnAlpha As Integer = 0
    ''' <summary>
    ''' True between a left button press and its release; it also lets the move timer keep scrolling
    ''' while a triangle is held down.
    ''' </summary>
    Private m_ClickEnabled As Boolean

    Private m_Font As Font
    Private m_FontBrush As Brush
    Private m_BackGroundBrush As Brush
    Private m_ButtonTriangleColor As Color = Color.Black
    Private m_MouseOverRegion As MouseOverRegion = MouseOverRegion.None
    Private m_MouseOverItemIndex As Integer = -1 ' Index de l'item survolé
    ''' <summary>
    ''' Key to array index, ignoring case, so keys that differ only in case refer to the same entry.
    ''' </summary>
    Private m_HistoryEntries As IDictionary(Of String, Integer) = New Dictionary(Of String, Integer)(StringComparer.InvariantCultureIgnoreCase)
    ''' <summary>
    ''' Set while the auto-hide tick runs so that a nested tick returns at once.
    ''' </summary>
    Private m_AutoHideTimerHandling As Boolean = False

    ''' <summary>
    ''' Adds an entry or, when Key is already present, overwrites that entry's text, icon, target
    ''' and auto-hide settings in place without moving it. AutoHideAfter is in milliseconds; the
    ''' default Nothing is 0 for an Integer and means the entry never expires. Empty or unknown
    ''' picture names fall back to emptyicon.
    ''' </summary>
    Public Sub AddHistoryEntry(Key As String, Text As String, Optional PictureName As String = "msgbox1", Optional OpenItemID As Long = 0, Optional TooltipText As String = "", Optional HideOnClick As Boolean = False, Optional AutoHideAfter As Integer = Nothing, Optional OwnerItemID As Long = 0)

      If PictureName = "" Then PictureName = "emptyicon"
      If Container.BusinessItem.IconExists(PictureName) = False Then PictureName = "emptyicon"

      Dim ix As Integer = -1
      If (Key <> "") AndAlso m_HistoryEntries.TryGetValue(Key, ix) Then
        With m_Items(ix)
          .CurrentText = Text
          .ToolTipText = TooltipText
          Try
            .CurrentIcon = Container.BusinessItem.GetIcon(PictureName)
          Catch
          End Try
          .OpenItemID = OpenItemID
          .AutoHideAfter = AutoHideAfter
          .HideOnClick = HideOnClick
          .ItemID = OwnerItemID
        End With
        ' Sizes are remeasured for the new text and the view scrolls to the updated entry.
        SetTextSizes()
        SetCurrentText(ix)
        ' The timer is only created when none exists; a running one picks up the new expiry on its
        ' next tick.
        If (m_AutoHideTimer Is Nothing) AndAlso (AutoHideAfter > 0) Then
          m_AutoHideTimer = New System.Windows.Forms.Timer
          m_AutoHideTimer.Interval = 100
          m_AutoHideTimer.Start()
        End If
      Else
        ' New array one slot larger: the new entry goes into slot 0 and every old entry moves up
        ' by one, with its key's index updated to match.
        Dim aNewItems(0 To m_Items.Length) As ActionHistoryItem
        Dim aNewEntry As ActionHistoryItem = Nothing
        aNewEntry.CurrentText = Text
        aNewEntry.ToolTipText = TooltipText
        Try
          aNewEntry.CurrentIcon = Container.BusinessItem.GetIcon(PictureName)
        Catch
        End Try
        aNewEntry.OpenItemID = OpenItemID
        aNewEntry.HistoryItemKey = Key
        aNewEntry.AutoHideAfter = AutoHideAfter
        aNewEntry.HideOnClick = HideOnClick
        aNewEntry.ItemID = OwnerItemID
        ' For example, with A at 0 and B at 1, adding C gives C at 0, A at 1 and B at 2, and the
        ' map becomes C=0, A=1, B=2.
        For i As Integer = 0 To m_Items.GetUpperBound(0)
          aNewItems(i + 1) = m_Items(i)
          If m_Items(i).HistoryItemKey <> "" Then
            m_HistoryEntries(m_Items(i).HistoryItemKey) = i + 1
          End If
        Next i
        aNewItems(0) = aNewEntry
        If (Key <> "") Then
          m_HistoryEntries(Key) = 0
        End If
        m_Items = aNewItems

        SetTextSizes()

        If (m_AutoHideTimer Is Nothing) AndAlso (AutoHideAfter > 0) Then
          m_AutoHideTimer = New System.Windows.Forms.Timer
          m_AutoHideTimer.Interval = 100
          m_AutoHideTimer.Start()
        End If

        Try
          Dim oldHeight As Integer = Size.Height
          ' Height is one row for a single entry and two rows once there are two or more, e.g. 20
          ' then 40.
          Size = New Size(Size.Width, m_MinHeight * Math.Min(2, Math.Max(1, m_Items.Length)))
          ' With older entries present, the drawing offset is pulled up one row, so after
          ' SetCurrentText targets the top the list slides down and the new entry enters from
          ' above.
          If aNewItems.Length <> 1 Then
            m_VerticalOffset -= m_MinHeight
          End If
          SetCurrentText(0) ' Reinitialisation du scroll - Last First
          ' For the first entry, the offset starts one row above the target SetCurrentText just
          ' set, giving the same slide-in.
          If aNewItems.Length = 1 Then
            m_VerticalOffset = m_DestVerticalOffset - m_MinHeight
          End If
          Dim oldVisible As Boolean = Visible
          ' The parent must be a FormHost; with any other parent the cast throws and the empty
          ' Catch skips the layout update.
          CType(Parent, FormHost).ShowActionHistoryBar = True
          ' The host is laid out again only when the bar has just appeared or changed height.
          If (oldVisible = False) OrElse (oldHeight <> Size.Height) Then
            CType(Parent, FormHost).ArrangeHost()
            CType(Parent, FormHost).Refresh()
            CType(Parent, FormHost).RefreshChildren()
          End If
        Catch
        End Try
      End If

    End Sub

    ''' <summary>
    ''' Removes the entry at ix by shifting later entries down one slot and shrinking the array,
    ''' then moves the scroll position so it still points at an existing entry. The index must be
    ''' valid.
    ''' </summary>
    Private Sub RemoveHistoryEntry(ix As Integer)

      If (m_Items(ix).HistoryItemKey <> "") Then
        m_HistoryEntries.Remove(m_Items(ix).HistoryItemKey)
      End If

      ' Each shifted entry's key index drops by one, e.g. removing index 1 from A, B, C moves C to
      ' 1 and maps C to 1.
      For i As Integer = ix + 1 To m_Items.GetUpperBound(0)
        m_Items(i - 1) = m_Items(i)
        If (m_Items(i - 1).HistoryItemKey <> "") Then
          m_HistoryEntries(m_Items(i - 1).HistoryItemKey) = i - 1
        End If
      Next i
      ' Removing the only entry leaves an empty array with bounds 0 To -1.
      ReDim Preserve m_Items(0 To m_Items.GetUpperBound(0) - 1)

      Dim oldHeight As Integer = Size.Height
      If Visible Then
        Size = New Size(Size.Width, m_MinHeight * Math.Min(2, Math.Max(1, m_Items.Length)))
      End If

      Dim itemIndex As Integer = m_CurrentIndex
      ' If the removed entry was at or before the scroll position, the view steps back one entry
      ' and snaps there without animation. At index 0 with entries left, the offset starts one row
      ' lower so the new first entry slides up into place. With no entries left, the bar is
      ' hidden.
      If itemIndex >= ix Then
        If itemIndex > 0 Then
          itemIndex -= 1
          SetTextSizes()
          SetCurrentText(itemIndex) ' Reinitialisation du scroll - Last First
          m_VerticalOffset = m_DestVerticalOffset
        ElseIf m_Items.Length > 0 Then
          SetTextSizes()
          If itemIndex = 0 Then
            m_VerticalOffset += m_MinHeight
          End If
          SetCurrentText(itemIndex) ' Reinitialisation du scroll - Last First
        Else
          Visible = False
        End If
      Else
        SetTextSizes()
        SetCurrentText(itemIndex) ' Reinitialisation du scroll - Last First
      End If
      Try
        ' The host is laid out again only if the height changed or the bar is hidden, and it is
        ' refreshed only while the bar is visible.
        If (Size.Height <> oldHeight) OrElse (Visible = False) Then
          CType(Parent, FormHost).ArrangeHost()
          If Visible Then
            CType(Parent, FormHost).Refresh()
            CType(Parent, FormHost).RefreshChildren()
          End If
        End If
      Catch
      End Try

    End Sub

    ''' <summary>
    ''' Does nothing for an empty or unknown key.
    ''' </summary>
    Public Sub RemoveHistoryEntry(Key As String)
      If (Not String.IsNullOrEmpty(Key)) AndAlso (m_HistoryEntries IsNot Nothing) AndAlso (m_HistoryEntries.ContainsKey(Key)) Then
        Dim ix As Integer = m_HistoryEntries(Key)
        RemoveHistoryEntry(ix)
      End If
    End Sub

    ''' <summary>
    ''' An empty key returns False without a lookup.
    ''' </summary>
    Public Function HasHistoryEntry(key As String) As Boolean

      If key = "" Then
        Return False
      Else
        Return m_HistoryEntries.ContainsKey(key)
      End If
    End Function

    Public Sub SetHistoryEntryToolTipText(key As String, text As String)
      If (key <> "") AndAlso (m_HistoryEntries.ContainsKey(key)) Then
        Dim ix As Integer = m_HistoryEntries(key)
        m_Items(ix).ToolTipText = text
      End If
    End Sub

    ''' <summary>
    ''' Only the text changes; every entry is remeasured and the bar repaints only if this entry is
    ''' in the visible rows.
    ''' </summary>
    Public Sub SetHistoryEntryCurrentText(key As String, text As String)
      If (key <> "") AndAlso (m_HistoryEntries.ContainsKey(key)) Then
        Dim ix As Integer = m_HistoryEntries(key)
        m_Items(ix).CurrentText = text
        SetTextSizes()
        If Me.IsHistoryEntryVisible(ix) Then Refresh()
      End If
    End Sub

    ''' <summary>
    ''' If the icon lookup throws, the previous icon stays in place.
    ''' </summary>
    Public Sub SetHistoryEntryCurrentIcon(key As String, picturename As String)
      If (key <> "") AndAlso (m_HistoryEntries.ContainsKey(key)) Then
        Dim ix As Integer = m_HistoryEntries(key)
        Try
          m_Items(ix).CurrentIcon = Me.Container.BusinessItem.GetIcon(picturename)
        Catch
        End Try
        If Me.IsHistoryEntryVisible(ix) Then Refresh()
      End If
    End Sub

    Public Sub SetHistoryEntryOpenItemID(key As String, OpenItemID As Long)
      If (key <> "") AndAlso (m_HistoryEntries.ContainsKey(key)) Then
        Dim ix As Integer = m_HistoryEntries(key)
        m_Items(ix).OpenItemID = OpenItemID
        If Me.IsHistoryEntryVisible(ix) Then Refresh()
      End If
    End Sub


    ''' <summary>
    ''' Unlike AddHistoryEntry, a positive value always replaces any running auto-hide timer with a
    ''' fresh one. A value of 0 or less stops this entry from expiring, because the tick only checks
    ''' entries with a positive AutoHideAfter.
    ''' </summary>
    Public Sub SetHistoryEntryAutoHideAfter(key As String, AutoHideAfter As Integer)
      If (key <> "") AndAlso (m_HistoryEntries.ContainsKey(key)) Then
        Dim ix As Integer = m_HistoryEntries(key)
        m_Items(ix).AutoHideAfter = AutoHideAfter
        If AutoHideAfter > 0 Then
          If (m_AutoHideTimer IsNot Nothing) Then
            m_AutoHideTimer.Dispose()
            m_AutoHideTimer = Nothing
          End If
          m_AutoHideTimer = New System.Windows.Forms.Timer
          m_AutoHideTimer.Interval = 100
          m_AutoHideTimer.Start()
        End If
      End If
    End Sub

    ''' <summary>
    ''' An entry is visible when it falls in the window that starts at m_CurrentIndex and is Height
    ''' \ m_MinHeight rows long; e.g. height 40 and current index 3 show entries 3 and 4.
    ''' </summary>
    Private ReadOnly Property IsHistoryEntryVisible(ix As Integer) As Boolean
      Get
        If ix >= m_CurrentIndex Then
          Return ix < m_CurrentIndex + (Me.Size.Height \ m_MinHeight)
        Else
          Return False
        End If
      End Get
    End Property

    ''' <summary>
    ''' Empties the list and the key map; the height is reset to one row only while visible, and the
    ''' host is laid out again when the height changed or the bar is hidden. Parents other than
    ''' FormHost are skipped.
    ''' </summary>
    Public Sub Clear()
      Try
        m_Items = New ActionHistoryItem() {}
        If m_HistoryEntries IsNot Nothing Then
          m_HistoryEntries.Clear()
        End If
        Dim oldHeight As Integer = Size.Height
        If Visible Then
          Size = New Size(Size.Width, m_MinHeight * Math.Min(2, Math.Max(1, m_Items.Length)))
        End If
        If (Size.Height <> oldHeight) OrElse (Visible = False) Then
          If TypeOf (Parent) Is FormHost Then
            CType(Parent, FormHost).ArrangeHost()
            If Visible Then
              CType(Parent, FormHost).InvalidateDisplay()
            End If
          End If
        End If
      Catch
      End Try
    End Sub

    ''' <summary>
    ''' Runs every 100 ms while at least one entry still has a pending expiry.
    ''' </summary>
    Private Sub m_AutoHideTimer_Elapsed(sender As Object, e As EventArgs) Handles m_AutoHideTimer.Tick
      If m_AutoHideTimer Is Nothing Then Exit Sub
      Try
        If m_AutoHideTimerHandling Then Exit Sub
        m_AutoHideTimerHandling = True
        Try
          Try
            Dim keepTimerOn As Boolean = False
            Dim currentTime As Long = Date.Now.Ticks
            ' Walks from the end so that removing entry i shifts only entries that were already
            ' checked.
            For i As Integer = m_Items.GetUpperBound(0) To 0 Step -1
              If m_Items(i).AutoHideAfter > 0 Then
                If m_Items(i).m_AutoHideAt <= currentTime Then
                  RemoveHistoryEntry(i)
                Else
                  keepTimerOn = True
                End If
              End If
            Next i
            ' When no expiries are pending, the timer is disposed; the next add with a positive
            ' AutoHideAfter creates a new one.
            If keepTimerOn = False Then
              m_AutoHideTimer.Dispose()
              m_AutoHideTimer = Nothing
            End If
          Catch
          End Try
        Finally
          m_AutoHideTimerHandling = False
        End Try
      Catch
      End Try
    End Sub

    Public Event DataLoaded As DataLoadedEventHandler
    Private WithEvents m_App As Application

    ''' <summary>
    ''' Keeps the application reference and builds the brushes and font from the current style.
    ''' </summary>
    Public Sub New(Container As ControlContainer)
      MyBase.New(Container)
      m_App = Container.App
      SetColors()
    End Sub

    ''' <summary>
    ''' Disposes the previous brushes and font before recreating them, so it can run again on each
    ''' style change. The background is a fixed pale yellow at m_BackgroundAlpha; only the triangle
    ''' color and the font name come from the current style.
    ''' </summary>
    Private Sub SetColors()

      If (m_BackGroundBrush IsNot Nothing) Then m_BackGroundBrush.Dispose()
      If (m_FontBrush IsNot Nothing) Then m_FontBrush.Dispose()
      If (m_Font IsNot Nothing) Then m_Font.Dispose()

      Dim tintColor As Color = Color.FromArgb(241, 247, 180)
      m_BackGroundBrush = New SolidBrush(Color.FromArgb(m_BackgroundAlpha, CType(tintColor.R, Integer), CType(tintColor.G, Integer), CType(tintColor.B, Integer)))
      m_ButtonTriangleColor = Application.CurrentStyle.Colors.GetColor("ContainerBorder")

      m_Font = New Font(Application.CurrentStyle.FontName, 8)
      m_FontBrush = New SolidBrush(Color.Black)
    End Sub

    Public Overrides Sub OnDesignStyleChanged()
      SetColors()
      MyBase.OnDesignStyleChanged()
    End Sub

    ''' <summary>
    ''' Releases the brushes, font and both timers and empties the entries before the base class
    ''' disposes.
    ''' </summary>
    Protected Overrides Sub OnDispose()
      m_App = Nothing
      m_BackGroundBrush.Dispose() : m_BackGroundBrush = Nothing
      m_Font.Dispose() : m_Font = Nothing
      m_FontBrush.Dispose() : m_FontBrush = Nothing
      If (m_MoveTimer IsNot Nothing) Then
        m_MoveTimer.Dispose()
        m_MoveTimer = Nothing
      End If
      If (m_AutoHideTimer IsNot Nothing) Then
        m_AutoHideTimer.Dispose()
        m_AutoHideTimer = Nothing
      End If
      m_Items = New ActionHistoryItem() {}
      m_HistoryEntries.Clear()
      m_HistoryEntries = Nothing
      MyBase.OnDispose()
    End Sub

    ''' <summary>
    ''' Paints the background, then each entry's icon and text one row apart starting at
    ''' m_VerticalOffset, then the scroll triangles and the border.
    ''' </summary>
    Protected Overrides Sub OnRefresh(Draw As Drawing)

      Draw.Brush = m_BackGroundBrush
      Draw.FillRectangle(New Point(), Size)
      Draw.FontBrush = m_FontBrush
      Draw.Font = m_Font
      ' Drawing Current History Last First
      Dim oBound As Integer = m_Items.GetUpperBound(0)
      Dim rect As Rectangle
      Dim iy As Integer = m_VerticalOffset
      ' Icon offset within a row: (20 - 2 - 2) / 2 - 8 = 0 with the current constants, which
      ' places a 16-pixel icon in the 16-pixel inner height.
      Dim icony As Integer = CInt(((m_MinHeight - m_BorderTop - m_BorderBottom) / 2) - 8)
      For i As Integer = 0 To oBound
        If Not m_Items(i).CurrentIcon Is Nothing Then
          Try
            Draw.DrawPicture(New Point(m_BorderLeft, m_BorderTop + iy + icony), m_Items(i).CurrentIcon)
          Catch onEx As System.ObjectDisposedException
            Select Case onEx.ObjectName
              Case "Icon"
                m_Items(i).CurrentIcon = Nothing
              Case Else
            End Select
          End Try
        End If
        ' Only entries with text advance to the next row; the loop stops once the row position
        ' passes the bottom edge.
        If m_Items(i).CurrentText <> "" Then
          rect = GetTextRect()
          rect.Offset(0, 1 + iy + m_Items(i).TextOffset)
          Draw.DrawString(rect, m_Items(i).CurrentText)
          iy += m_MinHeight
          If iy > Size.Height Then Exit For
        End If
      Next i

      ' Each triangle is drawn with its fading alpha and its rectangle is stored for hit testing;
      ' e.g. width 300 puts the up arrow at x 287, y 5, size 8 by 4, and the down arrow 9 pixels
      ' above the bottom.
      If m_ButtonUpAlpha <> 0 Then
        Dim b As New SolidBrush(Color.FromArgb(m_ButtonUpAlpha, CInt(m_ButtonTriangleColor.R), CInt(m_ButtonTriangleColor.G), CInt(m_ButtonTriangleColor.B)))
        Draw.Brush = b
        m_RectButtonUp = New Rectangle(Size.Width - m_ButtonSize.Width - m_ButtonBorderVertical, m_ButtonBorderHorizontal, m_ButtonSize.Width, m_ButtonSize.Height)
        Draw.DrawFullTriangle(m_RectButtonUp, DrawDirection.Up)
        b.Dispose()
      End If
      If m_ButtonDnAlpha <> 0 Then
        Dim b As New SolidBrush(Color.FromArgb(m_ButtonDnAlpha, CInt(m_ButtonTriangleColor.R), CInt(m_ButtonTriangleColor.G), CInt(m_ButtonTriangleColor.B)))
        Draw.Brush = b
        m_RectButtonDn = New Rectangle(Size.Width - m_ButtonSize.Width - m_ButtonBorderVertical, Size.Height - m_ButtonBorderHorizontal - m_ButtonSize.Height, m_ButtonSize.Width, m_ButtonSize.Height)
        Draw.DrawFullTriangle(m_RectButtonDn, DrawDirection.Down)
        b.Dispose()
      End If

      Me.Skin.ControlSkin.DrawBorder(Draw, New Rectangle(0, 0, Size.Width - 1, Size.Height - 1), ControlState.Normal, OblaTec.BW2Browser.Skin.BorderStyle.SingleLine)

    End Sub

    'SetTextSizes => A rajouter si l'on change soit taille du Controle, TextRectWidth
    Private Sub SetTextSizes()
      ' Measures each entry's text wrapped to the width of the text column; only the width is
      ' kept, the height is fixed at one row and TextOffset is reset to 0. OnMouseMove uses these
      ' sizes as the clickable areas.
      If m_Items.Length = 0 Then Return
      Dim g As Graphics = Me.Container.CreateGraphics()
      If (g IsNot Nothing) Then
        Dim textSize As Rectangle = Me.GetTextRect()
        Dim lineTextHeight As Integer = m_MinHeight - m_BorderTop - m_BorderBottom
        Dim oBound As Integer = m_Items.GetUpperBound(0)
        For i As Integer = 0 To oBound
          Dim measuredText As SizeF = g.MeasureString(m_Items(i).CurrentText, m_Font, textSize.Width)
          m_Items(i).TextSize.Width = CInt(Math.Ceiling(measuredText.Width))
          m_Items(i).TextSize.Height = m_MinHeight
          m_Items(i).TextOffset = 0
        Next i
        g.Dispose()
      End If
    End Sub

    ''' <summary>
    ''' Text column of row 0: it starts 18 pixels right of the left border to leave room for the
    ''' icon and ends before the scroll triangles; e.g. width 300 gives x 20, y 2, width 265, height
    ''' 16.
    ''' </summary>
    Private Function GetTextRect() As Rectangle
      Return New Rectangle(18 + m_BorderLeft,
                           m_BorderTop,
                           Size.Width - 18 - m_BorderLeft - m_BorderRight - m_ButtonBorderVertical - m_ButtonSize.Width,
                           (m_MinHeight) - m_BorderTop - m_BorderBottom)
    End Function

    ''' <summary>
    ''' Whatever height is requested, the bar is held at one row for zero or one entry and two rows
    ''' otherwise; text is remeasured for the new width.
    ''' </summary>
    Protected Overrides Sub OnResize(ByRef NewPosition As System.Drawing.Point, ByRef NewSize As System.Drawing.Size)
      SetTextSizes()
      NewSize.Height = m_MinHeight * Math.Min(2, Math.Max(1, m_Items.Length))
    End Sub

    ''' <summary>
    ''' Scrolls so that entry index becomes the first row, clamped so the window never runs past the
    ''' last entry, and sets the fade targets of both buttons. Out-of-range indexes are ignored,
    ''' which is what stops repeated scrolling at either end.
    ''' </summary>
    Private Sub SetCurrentText(index As Integer)
      If index < 0 Then Exit Sub
      If index >= m_Items.Length Then Exit Sub
      m_CurrentIndex = index
      m_ButtonUpEnabled = True
      m_ButtonDnEnabled = True
      If (m_CurrentIndex = 0) Then m_ButtonUpEnabled = False
      ' Down is disabled once the remaining entries fit in the window; e.g. with 5 entries and 2
      ' rows it is disabled from index 3 on.
      If (m_CurrentIndex = m_Items.GetUpperBound(0)) OrElse (m_CurrentIndex > m_Items.GetUpperBound(0) - (Size.Height \ m_MinHeight)) Then m_ButtonDnEnabled = False

      Dim iEnd As Integer
      ' E.g. with 5 entries and 2 rows, index 4 exceeds 5 - 2 = 3, so the window stops at 3 and
      ' the target offset becomes -60.
      If (m_CurrentIndex > m_Items.Length - (Me.Size.Height \ m_MinHeight)) Then iEnd = Math.Max(0, m_Items.Length - (Me.Size.Height \ m_MinHeight)) Else iEnd = m_CurrentIndex

      ' End process
      m_DestButtonUpAlpha = Math.Abs(CInt(m_ButtonUpEnabled)) * &HFF
      ' CInt(True) is -1 in Visual Basic, so Abs gives 1 and an enabled button targets alpha 255,
      ' a disabled one 0.
      m_DestButtonDnAlpha = Math.Abs(CInt(m_ButtonDnEnabled)) * &HFF
      m_DestVerticalOffset = -iEnd * m_MinHeight

      ' With animation, the 40 ms move timer walks toward the targets; without it, the targets are
      ' applied at once.
      If m_AnimationEnabled Then
        If m_MoveTimer Is Nothing Then
          m_MoveTimer = New System.Windows.Forms.Timer
        End If
        m_MoveTimer.Interval = 40
        m_MoveTimer.Enabled = True
        Refresh()
      Else
        m_VerticalOffset = m_DestVerticalOffset
        m_ButtonUpAlpha = m_DestButtonUpAlpha
        m_ButtonDnAlpha = m_DestButtonDnAlpha
        Refresh()
      End If

    End Sub

    ''' <summary>
    ''' Works out the region under the pointer, sets the cursor and shows or hides the tooltip. The
    ''' scroll triangles take priority over text; otherwise rows are tested top to bottom from the
    ''' current drawing offset.
    ''' </summary>
    Protected Overrides Sub OnMouseMove(x As Integer, y As Integer)
      Dim oldMouseOverRegion As MouseOverRegion = m_MouseOverRegion
      Dim oldMouseOverItemIndex As Integer = m_MouseOverItemIndex
      Dim newCursor As Cursor = Cursors.Default

      If (m_ButtonUpEnabled AndAlso m_RectButtonUp.Contains(x, y)) Then
        m_MouseOverRegion = MouseOverRegion.ButtonUp
        newCursor = Cursors.Hand
      ElseIf (m_ButtonDnEnabled AndAlso m_RectButtonDn.Contains(x, y)) Then
        m_MouseOverRegion = MouseOverRegion.ButtonDn
        newCursor = Cursors.Hand
      Else
        m_MouseOverRegion = MouseOverRegion.None
        ' Reset to 0 before the row scan; a hit on a text or icon region overwrites it.
        m_MouseOverItemIndex = 0

        Dim n As Integer
        Dim iy As Integer = m_VerticalOffset
        Dim rect As Rectangle
        For n = 0 To m_Items.GetUpperBound(0)
          If m_Items(n).CurrentText <> "" Then

            rect = GetTextRect()
            rect.Offset(0, iy + m_Items(n).TextOffset)
            ' The hit area is the measured text width and one row high, not the whole column.
            rect.Size = m_Items(n).TextSize

            If rect.Contains(x, y) Then
              ' Text is clickable when it opens an item or hides on click. For other keyed entries
              ' the parent decides through a Hover event; if the parent does not handle it, the
              ' scan stops without a click region.
              If m_Items(n).OpenItemID <> 0 Then
                m_MouseOverRegion = MouseOverRegion.OpenText
                m_MouseOverItemIndex = n
                newCursor = Cursors.Hand
                Exit For
              ElseIf m_Items(n).HideOnClick Then
                m_MouseOverRegion = MouseOverRegion.OpenText
                m_MouseOverItemIndex = n
                newCursor = Cursors.Hand
                Exit For
              ElseIf (m_Items(n).HistoryItemKey <> "") Then
                Dim arg As New ControlEventArg("Hover")
                arg("Key") = m_Items(n).HistoryItemKey
                Dim fh = CType(Me.Parent, FormHost)
                fh.ContainersControlEvent(Me, arg)
                If arg.Handled Then
                  m_MouseOverRegion = MouseOverRegion.OpenText
                  m_MouseOverItemIndex = n
                  newCursor = Cursors.Hand
                  Exit For
                Else
                  Exit For
                End If
              Else
                Exit For
              End If
            End If

            ' The 16 pixels left of the text column count as the entry's icon, which only shows a
            ' tooltip.
            Dim left2 As Integer = rect.Left - 16
            If x > left2 AndAlso x < rect.Left AndAlso y > rect.Top AndAlso y < rect.Bottom Then
              m_MouseOverRegion = MouseOverRegion.Icon
              m_MouseOverItemIndex = n
            End If

            iy += (m_MinHeight)

            If (iy > Size.Height) Then Exit For

          End If
        Next n
      End If

      Me.Cursor = newCursor
      If m_MouseOverRegion = MouseOverRegion.Icon OrElse m_MouseOverRegion = MouseOverRegion.OpenText Then
        ' The tooltip is rebuilt only when none is active or the pointer has moved to another
        ' region or entry, so moving within one entry keeps the same tooltip.
        If Not m_TTTActive OrElse (oldMouseOverRegion <> m_MouseOverRegion) OrElse (oldMouseOverItemIndex <> m_MouseOverItemIndex) Then
          If m_TTTActive Then
            Me.Container.ToolTipTextDeActivate()
            m_TTTActive = False
          End If
          With m_Items(m_MouseOverItemIndex)
            Dim tipText As String = .ToolTipText
            'Update ToolTip Text
            If .HistoryItemKey <> "" Then
              ' For keyed entries the parent may replace the tooltip text and is told whether the
              ' pointer is over the icon or the text; an empty result shows no tooltip.
              Dim notifyEventArgs As New ControlEventArg("ToolTipText")
              notifyEventArgs("Key") = .HistoryItemKey
              notifyEventArgs("ToolTipText") = tipText
              notifyEventArgs("IsOverIcon") = CBool(m_MouseOverRegion = MouseOverRegion.Icon)
              CType(Me.Parent, FormHost).ContainersControlEvent(Me, notifyEventArgs)
              tipText = notifyEventArgs.StringArgument("ToolTipText")
            End If
            If tipText <> "" Then
              Me.Container.ToolTipTextActivate(tipText)
              m_TTTActive = True
            End If
          End With

        End If
      Else
        If m_TTTActive Then
          Me.Container.ToolTipTextDeActivate()
          m_TTTActive = False
        End If
      End If

    End Sub

    Protected Overrides Sub OnMouseLeave()
      MyBase.OnMouseLeave()
      If m_TTTActive Then
        Me.Container.ToolTipTextDeActivate()
        m_TTTActive = False
      End If
    End Sub

    ''' <summary>
    ''' Only the left button arms a click. The scroll triangles act on press, and holding the button
    ''' keeps scrolling through the move timer; text clicks wait for OnMouseUp.
    ''' </summary>
    Protected Overrides Sub OnMouseDown(x As Integer, y As Integer, Buttons As MouseButtons)

      If Buttons = MouseButtons.Left Then m_ClickEnabled = True Else m_ClickEnabled = False
      If m_ClickEnabled Then
        Select Case m_MouseOverRegion
          Case MouseOverRegion.ButtonUp
            SetCurrentText(m_CurrentIndex - 1)
          Case MouseOverRegion.ButtonDn
            SetCurrentText(m_CurrentIndex + 1)
          Case Else
        End Select
      End If

    End Sub

    ''' <summary>
    ''' Completes a left click on a text region. For keyed entries the parent gets a Click event
    ''' first: if it handles it, nothing is opened, otherwise it may change the OpenItemID to open.
    ''' A nonzero id is opened through the business item and shown, and open failures are traced and
    ''' ignored.
    ''' </summary>
    Protected Overrides Sub OnMouseUp(x As Integer, y As Integer)
      Dim bItem As BusinessItem
      If m_ClickEnabled Then
        m_ClickEnabled = False
        Select Case m_MouseOverRegion
          Case MouseOverRegion.OpenText
            With m_Items(m_MouseOverItemIndex)
              Dim openItemID As Long = .OpenItemID
              If .HistoryItemKey <> "" Then
                ' First ask Parent
                Dim arg As New ControlEventArg("Click")
                arg("Key") = .HistoryItemKey
                arg("OpenItemID") = openItemID
                Dim fh = CType(Me.Parent, FormHost)
                fh.ContainersControlEvent(Me, arg)
                If arg.Handled = False Then
                  openItemID = CLng(arg("OpenItemID"))
                Else
                  openItemID = 0
                End If
              End If
              If openItemID <> 0 Then
                Try
                  bItem = Me.Container.BusinessItem.OpenItem(openItemID, BusinessItem.OpenStyle.Normal, boi:=Nothing)
                Catch ex As Exception
                  TraceWarning(ex)
                End Try
                If bItem IsNot Nothing Then
                  bItem.Show()
                End If
              End If
              ' The entry is removed after the open, and the hover state is cleared because the
              ' stored index no longer points at the clicked entry.
              If .HideOnClick Then
                RemoveHistoryEntry(m_MouseOverItemIndex)
                m_MouseOverRegion = MouseOverRegion.None
                m_MouseOverItemIndex = -1
              End If
            End With
          Case MouseOverRegion.Icon

          Case MouseOverRegion.ButtonUp

          Case MouseOverRegion.ButtonDn

          Case Else

        End Select
      End If

    End Sub

    ''' <summary>
    ''' Moves Current one step toward Dest without overshooting; e.g. Dest -40, Current -20, step 2
    ''' gives -22, and an alpha going from 0 to 255 by 10 reaches 250 after 25 ticks and is clamped
    ''' to 255 on the 26th.
    ''' </summary>
    Private Function DoApproxLin(Dest As Integer, Current As Integer, ValueStep As Integer) As Integer

      If Dest < Current Then
        Current -= ValueStep
        If Current <= Dest Then Current = Dest
      Else
        Current += ValueStep
        If Current >= Dest Then Current = Dest
      End If
      Return Current

    End Function

    ''' <summary>
    ''' Each 40 ms tick first repeats a held scroll button once the previous scroll has finished,
    ''' then steps the offset and alphas. When nothing changed, the timer disposes itself, and the
    ''' next SetCurrentText creates a new one.
    ''' </summary>
    Private Sub m_MoveTimer_Elapsed(sender As Object, e As EventArgs) Handles m_MoveTimer.Tick

      If m_MoveTimer Is Nothing Then Exit Sub
      Try
        If (m_VerticalOffset = m_DestVerticalOffset) AndAlso (m_ClickEnabled = True) Then
          If (m_MouseOverRegion = MouseOverRegion.ButtonDn) Then
            SetCurrentText(m_CurrentIndex + 1)
          ElseIf (m_MouseOverRegion = MouseOverRegion.ButtonUp) Then
            SetCurrentText(m_CurrentIndex - 1)
          End If
        End If

        Dim NeedRefresh As Boolean
        If m_VerticalOffset <> m_DestVerticalOffset Then
          m_VerticalOffset = DoApproxLin(m_DestVerticalOffset, m_VerticalOffset, m_AnimationStep)
          NeedRefresh = True
        End If
        If m_ButtonUpAlpha <> m_DestButtonUpAlpha Then
          m_ButtonUpAlpha = DoApproxLin(m_DestButtonUpAlpha, m_ButtonUpAlpha, m_AnimationAlphaStep)
          NeedRefresh = True
        End If
        If m_ButtonDnAlpha <> m_DestButtonDnAlpha Then
          m_ButtonDnAlpha = DoApproxLin(m_DestButtonDnAlpha, m_ButtonDnAlpha, m_AnimationAlphaStep)
          NeedRefresh = True
        End If
        If NeedRefresh Then
          Refresh()
        Else
          If (m_MoveTimer IsNot Nothing) Then
            m_MoveTimer.Dispose()
            m_MoveTimer = Nothing
          End If
        End If
      Catch
      End Try

    End Sub

    Friend ReadOnly Property ItemCount As Integer
      Get
        If m_Items Is Nothing Then Return 0
        Return m_Items.Length
      End Get
    End Property

    ''' <summary>
    ''' For a saved item that is not a login item, reads its recorded actions newest first, joined
    ''' with their sessions to get the acting user, and adds one entry per action keyed AHI_ plus
    ''' the action id. Keys already present are skipped, so the method can run again. DataLoaded is
    ''' raised in every case, including when nothing is loaded or the query throws.
    ''' </summary>
    Friend Sub GetItems()
      ' Getting History
      If Me.Container.ControlDataProvider.IsNew = False Then
        If TypeOf (Me.Container.BusinessItem) IsNot LoginItem Then
          Try
            Dim SQL As String
            SQL = "SELECT tbw2Sessions.Session_User_ID, tbw2ItemsActions.* "
            SQL = SQL & "FROM tbw2ItemsActions INNER JOIN "
            SQL = SQL & "tbw2Sessions ON tbw2ItemsActions.ItemAction_Session_ID = tbw2Sessions.Session_ID "
            SQL = SQL & "WHERE ItemAction_Item_ID = " & Me.Container.BusinessItem.ID & " ORDER BY ItemAction_ExecutionDate DESC"
            Dim t = Me.Container.BusinessItem.MapGetTable(SQL)
            For i As Integer = 0 To t.RowCount - 1
              If Not m_HistoryEntries.ContainsKey("AHI_" & t.GetValue(i, "ItemAction_ID")) Then
                Dim actionGuid As String = t.GetValue(i, "ItemAction_ActionGuid")
                Dim actionKey As String = ""
                ' The action's text key comes from the business object's action infos and falls
                ' back to the raw guid; it is then turned into a caption whose caller, date and
                ' time placeholders are filled in.
                If Me.Container.BusinessItem.BusinessObject.ActionInfos.KeyExists(actionGuid) Then
                  actionKey = Me.Container.BusinessItem.BusinessObject.ActionInfos(actionGuid).ActionTextKey
                Else
                  actionKey = actionGuid
                End If
                actionKey = GetCaptionByKey(actionKey)

                actionKey = Me.Container.BusinessItem.ReplaceSQL(actionKey, False, Nothing, False)
                actionKey = Replace(actionKey, "[{ActionCaller}]", Me.Container.ControlDataProvider.Portal.Cache.GetItemTextMedium(t.GetValue(i, "Session_User_ID")))
                actionKey = Replace(actionKey, "[{ActionDate}]", Format(t.GetValue(i, "ItemAction_ExecutionDate"), "Short Date"))
                actionKey = Replace(actionKey, "[{ActionTime}]", Format(t.GetValue(i, "ItemAction_ExecutionDate"), "Short Time"))
                ' Rows are numbered in query order, e.g. the newest of 3 actions reads 1 / 3.
                ' Because each add goes into slot 0, the oldest row ends up first in the list.
                Dim actionText As String = (i + 1) & " / " & t.RowCount & " : " & actionKey
                Dim actionInfo As String = Format(t.GetValue(i, "ItemAction_ExecutionDate"), "Short Date") & ", " & Format(t.GetValue(i, "ItemAction_ExecutionDate"), "Short Time") & " - " & Me.Container.ControlDataProvider.Portal.Cache.GetItemTextMedium(t.GetValue(i, "Session_User_ID"))
                ' Passing Nothing for AutoHideAfter gives 0, so these entries never expire; a
                ' nonzero open item id from the action makes the text clickable.
                Me.AddHistoryEntry("AHI_" & t.GetValue(i, "ItemAction_ID"),
                                   actionText,
                                   "actioninfo",
                                   t.GetValue(i, "ItemAction_Open_Item_ID"),
                                   actionInfo,
                                   False,
                                   Nothing,
                                   0)
              End If
            Next i
          Catch
          End Try
        End If
        ' Remeasures and scrolls back to the first entry after loading.
        Me.SetTextSizes()
        Me.SetCurrentText(0)
      End If
      RaiseEvent DataLoaded(Me)
    End Sub


  End Class
End Namespace
