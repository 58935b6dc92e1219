' Shows the rows of a configurable SQL query either as a scrolling grid of thumbnails or as one
' full document picture with zoom. OnRefreshData turns each result row into a TableInfo entry in
' m_Tables. OnResize lays out the display rectangle, the zoom and both scroll bars, and OnRefresh
' paints whichever mode is active. Thumbnail bitmaps are fetched in the background only for rows
' near the visible part of the grid, and the answers are matched back into m_Tables by document
' ID. Choosing a thumbnail loads that row's document through CurrentIndex and switches to single
' mode, while context menu object actions run against the selected thumbnail's item. Display mode
' and zoom choice persist in user settings; the query, column names and border are kept in the
' binary layout stream.
Imports OblaTec.BW2Browser
Imports OblaTec.BW2Browser.Infos
Imports OblaTec.BW2Browser.Forms
Imports OblaTec.BW2Browser.BusinessObjects
Imports OblaTec.BW2Browser.Tools
Imports OblaTec.BW2Browser.Enums
Imports OblaTec.BW2Browser.Skin
Imports Nortavex.Utils
Imports System.ComponentModel

Namespace Global.OblaTec.BW2Browser.Controls

    <DesignerCategory("DataControls")>
    Public Partial Class ImageControl

        Inherits Control
        Implements IScrollable

#Region "   Data classes"

        ''' <summary>
        ''' One row of the query result plus its cached thumbnail. Image stays Nothing until the
        ''' background loader delivers it. Rows without thumbnail data get the shared
        ''' NoPreviewBitmap, so the same Image object can sit in several entries. Entries are
        ''' matched across reloads and mouse states by ID.
        ''' </summary>
        Private Class TableInfo
            Public ID As Long
            Public BOID As Long
            Public Name As String
            Public Type As String
            Public Image As Image
            Public Size As Integer
            Public Version As String
            Public OwnerID As Long
            Public ModificationDate As Date
            Public ModificationUserID As Long
            Public LockUserID As Long
            Public LockDate As Date
            Public Width As Integer
            Public Height As Integer
            ''' <summary>
            ''' Thumbnail hash from the row, or an empty string when the query has no such column.
            ''' OnRefreshData reuses an old Image only when this value is unchanged, so without the
            ''' column every reloaded row keeps its previous thumbnail.
            ''' </summary>
            Public Hash As String

        End Class

#End Region

#Region "   Properties and variables"

        ''' <summary>
        ''' Text last passed to the container's tooltip. OnMouseMove compares against it, so the
        ''' tooltip is only reactivated when the hovered row's text actually changes.
        ''' </summary>
        Private m_TooltipText As String
        ''' <summary>
        ''' Values 1 and 2 are what the layout stream and the DisplayMode user setting store. A
        ''' stored 0 means nothing was set and Single is used.
        ''' </summary>
        Public Enum DisplayModes
            Thumbnails = 1
            [Single] = 2
        End Enum
        Private WithEvents m_ScrollV As ScrollBar
        Private WithEvents m_ScrollH As ScrollBar
        ''' <summary>
        ''' Margin in pixels added to both ends of each scroll range in single mode. It is also used
        ''' as the picture's offset from the top and left edges while scrolling.
        ''' </summary>
        Private m_ScrollBorder As Integer = 5
        Private WithEvents m_ListZoom As Tools.ListItems
        ''' <summary>
        ''' Scale factor for the single picture, set by UpdateZoom from the selected zoom list
        ''' entry; 1 means original size.
        ''' </summary>
        Private m_Zoom As Double = 1
        ''' <summary>
        ''' Index into m_Tables of the document shown in single mode. It is changed through
        ''' CurrentIndex so that the document is loaded at the same time.
        ''' </summary>
        Private m_CurrentIndex As Integer = 0
        ''' <summary>
        ''' Full document image for single mode, owned by this control. SetActiveDocument disposes
        ''' the previous one before loading the next. It is Nothing when the row is not an image or
        ''' failed to load.
        ''' </summary>
        Private m_CurrentPicture As Image
        ''' <summary>
        ''' Height reserved below the single picture for its name caption; it is counted into the
        ''' vertical scroll range.
        ''' </summary>
        Private m_CaptionHeight As Integer = 30
        Private m_ThumbnailSize As New Size(150, 100)
        Private m_ThumbnailDistance As Integer = 5
        Private m_ThumbnailPadding As New Padding(5)
        Private m_ThumbnailCaptionHeight As Integer = 30
        ''' <summary>
        ''' Grid size computed by Arrange in thumbnail mode. A column count of 0 makes thumbnail
        ''' drawing and thumbnail loading stop early.
        ''' </summary>
        Private m_ThumbnailColumns As Integer
        Private m_ThumbnailRows As Integer
        Private m_VisibleThumbs As Dictionary(Of Long, Integer)
        ''' <summary>
        ''' IDs whose thumbnail has been requested but not yet delivered. It keeps
        ''' RefreshThumbnailsCache from asking twice and makes DrawThumbnail show the loading
        ''' picture.
        ''' </summary>
        Private m_ThumbnailsBeingLoaded As New List(Of Long)
        Private m_ThumbnailsToolbar As Integer = -1
        Private m_OwnerToolbar As Integer = -1
        ''' <summary>
        ''' These three fields track the selection, the row under the pointer and the pressed row.
        ''' They are compared by ID, and drawing gives selection precedence over press, and press
        ''' over hover.
        ''' </summary>
        Private m_SelectedThumbnail As TableInfo
        Private m_MouseOverItem As TableInfo
        Private m_MouseDownItem As TableInfo
        Private m_MouseButtonPressed As Windows.Forms.MouseButtons
        ''' <summary>
        ''' Background loader for thumbnail data; its AsyncDataAvailable and AsyncDataRequestFailed
        ''' handlers consume the results.
        ''' </summary>
        Private WithEvents m_AsyncThumbnailLoader As New AsyncGetTableConsumer
        Private m_DisplayMode As DisplayModes = DisplayModes.Single
        Private m_BorderPen As Pen
        Private m_BorderColor As Color
        Private m_Border As Padding
        ''' <summary>
        ''' m_RectDisplay is the client area inside m_Border, including the scroll bars.
        ''' m_RectThumbnails is the full unscrolled size of the thumbnail grid, used to decide
        ''' whether vertical scrolling is needed.
        ''' </summary>
        Private m_RectDisplay As Rectangle
        Private m_RectThumbnails As Rectangle
        Private m_DrawBorder As Boolean = False
        ''' <summary>
        ''' Query text and column names come from the edit properties and the layout stream.
        ''' m_DocumentName and m_DocumentType hold column names, not document values.
        ''' </summary>
        Private m_SQLSelect As String
        Private m_SQLWhere As String
        Private m_Tables() As TableInfo
        Private m_IDColumn As String
        Private m_BOIDColumn As String
        Private m_DocumentName As String
        Private m_DocumentType As String
        Private m_DocumentObjectType As String
        Private m_NoPreviewBitmap As Bitmap
        Private m_LoadingBitmap As Bitmap

        ''' <summary>
        ''' Outer size of one thumbnail cell: image area plus padding and caption. With the defaults
        ''' it is 150+10 = 160 wide and 100+10+30 = 140 high. With m_ThumbnailDistance of 5, each
        ''' cell therefore advances 165 pixels across and 145 down.
        ''' </summary>
        Private ReadOnly Property m_ThumbnailRectangle As Rectangle
            Get
                Return New Rectangle(0, 0, m_ThumbnailSize.Width + m_ThumbnailPadding.Horizontal, m_ThumbnailSize.Height + m_ThumbnailPadding.Vertical + m_ThumbnailCaptionHeight)

            End Get
        End Property

        ''' <summary>
        ''' Created once at thumbnail size and then shared by every row without thumbnail data. This
        ''' sharing is why OnRefreshData never disposes it together with the old rows.
        ''' </summary>
        Private ReadOnly Property NoPreviewBitmap As Bitmap
            Get
                If m_NoPreviewBitmap Is Nothing Then
                    m_NoPreviewBitmap = New Bitmap(m_ThumbnailSize.Width, m_ThumbnailSize.Height)
                    DrawTextPlaceholder(m_NoPreviewBitmap, "NoPreviewImage")
                End If

                Return m_NoPreviewBitmap

            End Get
        End Property

        ''' <summary>
        ''' Lazily built placeholder of the same kind, drawn while a row's ID is in
        ''' m_ThumbnailsBeingLoaded.
        ''' </summary>
        Private ReadOnly Property LoadingBitmap() As Bitmap
            Get
                If m_LoadingBitmap Is Nothing Then
                    m_LoadingBitmap = New Bitmap(m_ThumbnailSize.Width, m_ThumbnailSize.Height)
                    DrawTextPlaceholder(m_LoadingBitmap, "LoadingImage")
                End If

                Return m_LoadingBitmap

            End Get
        End Property

        ''' <summary>
        ''' Top-left corner of the display area, that is, the left and top border widths. Mouse
        ''' coordinates are shifted by it before hit testing.
        ''' </summary>
        Private ReadOnly Property m_Offset() As Point
            Get
                Return New Point(m_Border.Left, m_Border.Top)
            End Get
        End Property

        ''' <summary>
        ''' Setting loads the row's document via SetActiveDocument before storing the index, so if
        ''' loading throws, the old index remains. The vertical scroll state is calculated both
        ''' before and after the horizontal one, because each bar's visibility reduces the space the
        ''' other has.
        ''' </summary>
        Public Property CurrentIndex() As Integer
            Get
                Return m_CurrentIndex
            End Get
            Set(ByVal NewIndex As Integer)
                Try
                    ' -1 means no selection and leaves the current document unchanged.
                    If NewIndex = -1 Then Exit Property

                    ' With an empty m_Tables the setter only recalculates the scroll bars and
                    ' repaints; the index is not stored.
                    If m_Tables.Length Then
                        SetActiveDocument(m_Tables(NewIndex).ID, m_Tables(NewIndex).BOID)
                        m_CurrentIndex = NewIndex
                    End If

                    CalcScrollVertical()
                    CalcScrollHorizontal()
                    CalcScrollVertical()

                    InvalidateDisplay()
                Finally
                    Application.EndHourglass()
                End Try

            End Set
        End Property

        ''' <summary>
        ''' True only when every row holds an Image. The NoPreviewBitmap placeholder counts as an
        ''' Image, so rows without thumbnail data are not requested again. A data set that has not
        ''' been loaded counts as not cached.
        ''' </summary>
        Private ReadOnly Property AllThumbnailsCached() As Boolean
            Get
                If m_Tables Is Nothing Then
                    Return False
                End If

                For idx = 0 To m_Tables.Length - 1
                    If m_Tables(idx).Image Is Nothing Then
                        Return False
                    End If
                Next

                Return True
            End Get
        End Property

#End Region

#Region "   Constructor and destructor"

        ''' <summary>
        ''' Creates both scroll bars through the control factory, then builds the zoom list. The
        ''' list holds six fixed percentages and four fit modes, with FitWidthNoZoom selected until
        ''' OnAppear restores the user's choice.
        ''' </summary>
        Public Sub New(ByVal Container As ControlContainer)
            MyBase.New(Container)

            EditItemGUID = "fbf63c1c-387f-4c77-ba1b-c87ed9ca038a"

            m_ScrollV = Application.Controls.CreateInstance("ScrollBar", Me)
            m_ScrollV.Size = New Size(100, 100)
            m_ScrollV.IsHorizontal = False
            m_ScrollV.WheelFactor = 1.5
            ' The vertical bar moves 16 pixels per step. The horizontal bar keeps its default step
            ' but scrolls further per wheel notch.
            m_ScrollV.ValueStep = 16

            m_ScrollH = Application.Controls.CreateInstance("ScrollBar", Me)
            m_ScrollH.Size = New Size(100, 100)
            m_ScrollH.IsHorizontal = True
            m_ScrollH.WheelFactor = 4

            Dim li As New Tools.ListItems(True)
            li.Add("25", "25%")
            li.Add("50", "50%")
            li.Add("75", "75%")
            li.Add("100", "100%")
            li.Add("150", "150%")
            li.Add("200", "200%")
            ' Special zoom settings
            li.Add("FitWidth", "FitWidth")
            li.Add("FitWidthNoZoom", "FitWidthNoZoom")
            li.Add("FitSize", "FitSize")
            li.Add("FitSizeNoZoom", "FitSizeNoZoom")
            li.GetItem("FitWidthNoZoom").Selected = True
            m_ListZoom = li

        End Sub

        ''' <summary>
        ''' On Error Resume Next lets the remaining objects be released even if one Dispose call
        ''' fails. The thumbnail images in m_Tables are released here, along with the single picture
        ''' and the border pen.
        ''' </summary>
        Protected Overrides Sub OnDispose()
            'Dispose objects

            On Error Resume Next
            If Not m_CurrentPicture Is Nothing Then
                m_CurrentPicture.Dispose()
                m_CurrentPicture = Nothing
            End If

            If Not m_BorderPen Is Nothing Then
                m_BorderPen.Dispose()
                m_BorderPen = Nothing
            End If

            If Not m_Tables Is Nothing Then
                For idx = 0 To m_Tables.Length - 1
                    If Not m_Tables(idx).Image Is Nothing Then
                        m_Tables(idx).Image.Dispose()
                    End If
                Next
            End If

            m_AsyncThumbnailLoader.Dispose()

            MyBase.OnDispose()

        End Sub

#End Region

#Region "   Overrides"

        ''' <summary>
        ''' Only read-write protection lets the control take the focus, and so receive the keyboard
        ''' navigation in OnKeyUp.
        ''' </summary>
        Protected Overrides ReadOnly Property CanReceiveFocus() As Boolean
            Get
                Return Protection = RoleProtector.ProtectionLevel.ReadWrite
            End Get
        End Property

        ''' <summary>
        ''' A stored DisplayMode of 0 means no preference and keeps the mode from the layout. On the
        ''' first appearance the saved zoom key is selected, the data is loaded and then the
        ''' thumbnails near the top are requested. This order matters because RefreshThumbnailsCache
        ''' needs m_Tables and the grid size computed during the reload.
        ''' </summary>
        Protected Overrides Sub OnAppear(ByVal FirstTime As Boolean)
            Dim dispMode As Integer = UserSettings.GetInteger("DisplayMode")

            If dispMode <> 0 Then
                m_DisplayMode = dispMode
            End If

            If FirstTime Then

                Dim s As String = UserSettings.GetString("Zoom")

                If s <> "" Then
                    m_ListZoom.GetItem(s).Selected = True
                End If

                RefreshData()

                RefreshThumbnailsCache()

            End If

        End Sub

        Protected Overrides Sub OnRefresh(ByVal Draw As Drawing)
            Skin.ControlSkin.DrawImageControlBackground(Draw, New Rectangle(New Point, Size), ControlState.Inactive)

            ' With protection level 0 outside edit mode, only the background and a protected
            ' border are painted, without any picture.
            If CType(Protection, Integer) = 0 AndAlso Not Container.InEditmode Then
                Skin.ControlSkin.DrawBorder(Draw, New Rectangle(New Point, Size), CType(0&, ControlState), BorderStyle.BorderProtected)
            Else
                If m_DisplayMode = DisplayModes.Thumbnails Then
                    DrawThumbnails(Draw)
                Else
                    DrawPicture(Draw)
                End If

                m_ScrollV.Refresh()
                m_ScrollH.Refresh()
            End If

        End Sub

        ''' <summary>
        ''' Without a picture, the placeholder is centred horizontally near the top. Otherwise the
        ''' picture follows the scroll bar on each axis that has one, and is centred on each axis
        ''' without one. For example, a 400 pixel wide picture in an 800 pixel display with no bars
        ''' gets ox = 200.
        ''' </summary>
        Private Sub DrawPicture(ByVal Draw As Drawing)
            If m_CurrentPicture Is Nothing Then
                Dim bmp As Bitmap = NoPreviewBitmap
                Draw.DrawPicture(New Point(m_RectDisplay.Width / 2 - bmp.Width / 2, m_ScrollBorder), bmp)
            Else

                Dim ox As Integer = 0

                If m_ScrollH.Visible Then
                    ox = -m_ScrollH.Value + m_ScrollBorder
                ElseIf m_ScrollV.Visible Then
                    ox = (m_RectDisplay.Width - m_ScrollV.Size.Width) / 2 - PictureWidth / 2
                Else
                    ox = m_RectDisplay.Width / 2 - PictureWidth / 2
                End If

                ' Determine the y-offset 
                Dim oy As Integer = 0
                If m_ScrollV.Visible Then
                    oy = -m_ScrollV.Value + m_ScrollBorder
                ElseIf m_ScrollH.Visible Then
                    oy = (m_RectDisplay.Height - m_ScrollH.Size.Height) / 2 - PictureHeight / 2
                Else
                    oy = m_RectDisplay.Height / 2 - PictureHeight / 2
                End If

                ' This is the area left for the picture after subtracting the visible bars.
                ' Clipping to it keeps the picture and caption from painting under the scroll
                ' bars.
                Dim rcDisplay As Rectangle = m_RectDisplay
                If m_ScrollV.Visible Then rcDisplay.Width -= m_ScrollV.Size.Width
                If m_ScrollH.Visible Then rcDisplay.Height -= m_ScrollH.Size.Height

                Using rgn As New Region(rcDisplay)
                    Draw.SetClip(rgn)

                    'Draw the image
                    Draw.DrawPicture(New Point(rcDisplay.Left + ox, rcDisplay.Top + oy), _
                                            New Size(PictureWidth, PictureHeight), m_CurrentPicture)

                    If m_DrawBorder Then
                        Dim rcBorder As New Rectangle(rcDisplay.Left + ox - 1, rcDisplay.Top + oy - 1, PictureWidth + 1, PictureHeight + 1)

                        Skin.ControlSkin.DrawImageControlItemBorder(Draw, rcBorder, ControlState.Checked)
                    End If

                    'Draw caption
                    Dim ti As New TextRenderInfo(False)
                    ti.TextStyle = FontStyle.Bold
                    Dim w As Integer = m_RectDisplay.Width
                    Dim x As Integer = rcDisplay.X

                    ' When scrolled horizontally, the caption box is widened by the scroll range
                    ' and moved with the picture, so the name scrolls together with it.
                    If m_ScrollH.Visible Then
                        w += m_ScrollH.Max
                        x += ox
                    End If

                    Skin.ControlSkin.DrawText(Draw, _
                                              New Rectangle(x, rcDisplay.Y + oy + PictureHeight, w, m_CaptionHeight), _
                                              m_Tables(m_CurrentIndex).Name, _
                                              ControlState.ROnly, ti)

                    Draw.ResetClip()
                End Using
            End If
        End Sub

        ''' <summary>
        ''' Every row is passed to DrawThumbnail, which skips rows far outside the visible area.
        ''' </summary>
        Private Sub DrawThumbnails(ByVal draw As Drawing)
            If m_Tables Is Nothing Then Exit Sub

            For idx = 0 To m_Tables.Length - 1
                DrawThumbnail(draw, idx)
            Next
        End Sub

        ''' <summary>
        ''' A cell's position is its grid slot times the cell pitch, shifted up by the scroll value.
        ''' With 4 columns, index 6 lands in column 2, row 1, at (330, 145) before scrolling. Cells
        ''' more than one cell above or below the display are not drawn.
        ''' </summary>
        Private Sub DrawThumbnail(ByVal draw As Drawing, ByVal idx As Integer)
            Dim tb As TableInfo = m_Tables(idx)

            If m_ThumbnailColumns = 0 Then Exit Sub

            'Determine position
            Dim pos As New Point()
            pos.X = (idx Mod m_ThumbnailColumns) * (m_ThumbnailRectangle.Width + m_ThumbnailDistance)
            pos.Y = (idx \ m_ThumbnailColumns) * (m_ThumbnailRectangle.Height + m_ThumbnailDistance)

            If m_ScrollV.Visible Then
                pos.Y -= m_ScrollV.Value
            End If

            If pos.Y < -(m_ThumbnailRectangle.Height + m_ThumbnailDistance) OrElse _
               pos.Y > m_RectDisplay.Height + m_ThumbnailRectangle.Height + m_ThumbnailDistance Then
                Exit Sub
            End If

            ' Selection wins over press, and hover is only shown while no button is held on any
            ' thumbnail.
            Dim st As ControlState = ControlState.Inactive

            If Not m_SelectedThumbnail Is Nothing AndAlso m_SelectedThumbnail.ID = tb.ID Then
                st = ControlState.Checked
            ElseIf Not m_MouseDownItem Is Nothing AndAlso m_MouseDownItem.ID = tb.ID Then
                st = ControlState.Hover Or ControlState.Pressing
            ElseIf m_MouseDownItem Is Nothing AndAlso Not m_MouseOverItem Is Nothing AndAlso m_MouseOverItem.ID = tb.ID Then
                st = ControlState.Hover
            End If

            Skin.ControlSkin.DrawImageControlItemBackground(draw, New Rectangle(pos, m_ThumbnailRectangle.Size), st)
            Skin.ControlSkin.DrawImageControlItemBorder(draw, New Rectangle(pos, m_ThumbnailRectangle.Size), st)

            'Draw image
            Dim bmp As Image
            ' A row without a thumbnail shows the loading picture only while its ID has a pending
            ' request. Rows not yet requested show the no-preview picture.
            If Not tb.Image Is Nothing Then
                bmp = tb.Image
            ElseIf m_ThumbnailsBeingLoaded.Contains(tb.ID) Then
                bmp = LoadingBitmap
            Else
                bmp = NoPreviewBitmap
            End If


            ' The bitmap is centred in the padded image area. A 150x75 thumbnail, for example, is
            ' shifted down by (100-75)/2, about 12 pixels after rounding.
            Dim picturePos As Point = Point.Add(pos, New Size(m_ThumbnailPadding.Left, m_ThumbnailPadding.Top))
            picturePos = Point.Add(picturePos, _
                new Size((m_ThumbnailSize.Width - bmp.Width) / 2, _
                         (m_ThumbnailSize.Height - bmp.Height) / 2))
            draw.DrawPicture(picturePos, bmp)

            'Draw caption
            Dim ti As New TextRenderInfo(False)
            ' A locked row (non-zero lock user) gets a bold caption; the caption is the name
            ' followed by the type.
            If tb.LockUserID <> 0 Then
                ti.TextStyle = FontStyle.Bold
            End If
            Skin.ControlSkin.DrawText(draw, _
                                      New Rectangle(pos.X + m_ThumbnailPadding.Left, pos.Y + m_ThumbnailPadding.Top + m_ThumbnailSize.Height, m_ThumbnailSize.Width, m_ThumbnailCaptionHeight), _
                                      tb.Name & tb.Type, _
                                      ControlState.ROnly, ti)

        End Sub

        ''' <summary>
        ''' Draws the translated caption for captionKey into the given placeholder bitmap, grey,
        ''' centred and trimmed with an ellipsis. Each placeholder calls it once, when it is first
        ''' built.
        ''' </summary>
        Private Sub DrawTextPlaceholder(ByVal bitmap As Bitmap, ByVal captionKey As String)
            Using g As Graphics = Graphics.FromImage(bitmap)
                Dim sf As New StringFormat
                sf.Alignment = StringAlignment.Center
                sf.LineAlignment = StringAlignment.Center
                sf.Trimming = StringTrimming.EllipsisCharacter
                g.TextRenderingHint = System.Drawing.Text.TextRenderingHint.SingleBitPerPixelGridFit

                Using f As Font = New Font(Skin.ControlSkin.Font.FontFamily, 14, Skin.ControlSkin.Font.Style, GraphicsUnit.Pixel)
                    g.DrawString(Portal.CurrentInstance.Translation.GetFieldCurrentCaption(captionKey, "d09c0f31-f7ca-4d8a-8dbc-a4df3b137ea7"), _
                                 f, _
                                 Brushes.Gray, _
                                 New RectangleF(0, 0, bitmap.Width, bitmap.Height), _
                                 sf)
                End Using
            End Using
        End Sub

        ''' <summary>
        ''' Replaces m_CurrentPicture with the document of the given item. Only attachments with an
        ''' image file extension produce a picture; the document is copied to a local file and
        ''' loaded from there. A cast or load failure is logged and leaves the picture Nothing, so
        ''' the no-preview image is shown. The opened item is closed in every case.
        ''' </summary>
        Public Sub SetActiveDocument(ByVal id As Long, ByVal boid As Long)
            If Not m_CurrentPicture Is Nothing Then m_CurrentPicture.Dispose()
            m_CurrentPicture = Nothing

            Dim bi As BusinessItem = Application.Portal.OpenItem(id, boid, BusinessItem.OpenStyle.Normal)

            Try
                With CType(bi, AttachmentItem)
                    If ImageHelper.IsImageFileExtension(.Extension) Then
                        Dim file As String = .GetDocumentCopy

                        m_CurrentPicture = Image.FromFile(file)
                    End If
                End With
            Catch ex As Exception
                Portal.CurrentInstance.Trace.Log(ex, Me)
            Finally
                bi.Close()
            End Try

        End Sub

        ''' <summary>
        ''' Relayout sequence shared by moves, reloads, mode switches and zoom changes. Zoom is
        ''' computed before the scroll bars, because bar visibility depends on the scaled picture
        ''' size. Vertical scrolling is evaluated again after horizontal, since a horizontal bar
        ''' takes height away. The thumbnail request follows so that the visible rows of the new
        ''' layout get loaded, and then the bars are sized to leave their shared corner free.
        ''' </summary>
        Protected Overrides Sub OnResize(ByRef Position As Point, ByRef Size As Size)
            Arrange()

            UpdateZoom()
            CalcScrollVertical()
            CalcScrollHorizontal()
            CalcScrollVertical()

            RefreshThumbnailsCache()

            If m_ScrollH.Visible Then
                m_ScrollV.Size = New Size(m_ScrollV.Size.Width, m_RectDisplay.Height - m_ScrollH.Size.Height)
            Else
                m_ScrollV.Size = New Size(m_ScrollV.Size.Width, m_RectDisplay.Height)
            End If

            m_ScrollV.Position = New Point(m_RectDisplay.Right - m_ScrollV.Size.Width, m_RectDisplay.Top)

            If m_ScrollV.Visible Then
                m_ScrollH.Size = New Size(m_RectDisplay.Width - m_ScrollV.Size.Width, m_ScrollH.Size.Height)
            Else
                m_ScrollH.Size = New Size(m_RectDisplay.Width, m_ScrollH.Size.Height)
            End If

            m_ScrollH.Position = New Point(m_RectDisplay.Left, m_RectDisplay.Bottom - m_ScrollH.Size.Height)

        End Sub

        ''' <summary>
        ''' A move also goes through the full relayout, so the scroll bars stay aligned with the
        ''' control.
        ''' </summary>
        Protected Overrides Sub OnMove(ByRef Position As Point, ByRef Size As Size)
            OnResize(Position, Size)

        End Sub

        ''' <summary>
        ''' Computes m_RectDisplay from the control size minus the border and, in thumbnail mode,
        ''' the grid. The column count always leaves room for a vertical bar. A 700 pixel wide
        ''' display with a 20 pixel bar gives floor(680 / 165) = 4 columns; 10 data rows then need
        ''' ceiling(10 / 4) = 3 grid rows, 435 pixels high.
        ''' </summary>
        Private Sub Arrange()
            With m_RectDisplay
                Dim width = Size.Width - m_Border.Horizontal

                .X = m_Offset.X
                .Y = m_Offset.Y
                .Width = width
                .Height = Size.Height - m_Offset.Y - m_Border.Bottom
            End With

            If m_DisplayMode = DisplayModes.Thumbnails Then
                m_ThumbnailColumns = Math.Floor((m_RectDisplay.Width - m_ScrollV.Size.Width) / (m_ThumbnailRectangle.Width + m_ThumbnailDistance))

                If Not m_Tables Is Nothing Then
                    m_ThumbnailRows = Math.Ceiling(m_Tables.Length / m_ThumbnailColumns)
                Else
                    m_ThumbnailRows = 0
                End If

                With m_RectThumbnails
                    .X = m_Offset.X
                    .Y = m_Offset.Y
                    .Width = m_ThumbnailColumns * (m_ThumbnailRectangle.Width + m_ThumbnailDistance) + m_ThumbnailDistance
                    .Height = m_ThumbnailRows * (m_ThumbnailRectangle.Height + m_ThumbnailDistance)
                End With

            End If

        End Sub

        ''' <summary>
        ''' Runs in single mode only, because thumbnails never scroll sideways. The range is the
        ''' overflow plus a margin on both sides. A 1000 pixel picture in an 800 pixel display
        ''' without a vertical bar gives Max = 200 + 10 = 210.
        ''' </summary>
        Private Sub CalcScrollHorizontal()
            If m_DisplayMode = DisplayModes.Thumbnails Then
                m_ScrollH.Visible = False
                Exit Sub
            End If

            If m_CurrentPicture Is Nothing Then
                m_ScrollH.Visible = False
                Exit Sub
            End If

            ' CInt(True) is -1 in Visual Basic, so the absolute value turns the visibility flag
            ' into 1 or 0. extraWidth is therefore the bar width only when the bar is shown.
            Dim extraWidth As Integer = Math.Abs(CInt(m_ScrollV.Visible)) * m_ScrollV.Size.Width

            If PictureWidth > m_RectDisplay.Width - extraWidth Then
                m_ScrollH.Visible = True
                m_ScrollH.Max = PictureWidth - (m_RectDisplay.Width - extraWidth) + 2 * m_ScrollBorder
                m_ScrollH.DisplaySize = m_RectDisplay.Width

            Else
                m_ScrollH.Visible = False
            End If

        End Sub

        ''' <summary>
        ''' Shows the vertical bar when the content is taller than the display. The range is the
        ''' content height minus the visible height, and the visible height shrinks further when the
        ''' horizontal bar is shown. In single mode the caption height and a margin at both ends are
        ''' added.
        ''' </summary>
        Private Sub CalcScrollVertical()
            Select Case m_DisplayMode
                Case DisplayModes.Thumbnails

                    If m_RectThumbnails.Height > m_RectDisplay.Height Then
                        m_ScrollV.Visible = True
                        m_ScrollV.Max = m_RectThumbnails.Height - _
                                            (m_RectDisplay.Height - _
                                            (Math.Abs(CInt(m_ScrollH.Visible)) * m_ScrollH.Size.Height))
                        m_ScrollV.DisplaySize = m_RectDisplay.Height

                        m_RectThumbnails.Width -= m_ScrollV.Size.Width
                    Else
                        m_ScrollV.Visible = False
                    End If

                Case DisplayModes.Single

                    If m_CurrentPicture Is Nothing Then
                        m_ScrollV.Visible = False
                        Exit Sub
                    End If

                    If PictureHeight + m_CaptionHeight > m_RectDisplay.Height Then
                        m_ScrollV.Visible = True
                        m_ScrollV.Max = PictureHeight + m_CaptionHeight - _
                                            (m_RectDisplay.Height - _
                                            (Math.Abs(CInt(m_ScrollH.Visible)) * m_ScrollH.Size.Height)) + _
                                            2 * m_ScrollBorder
                        m_ScrollV.DisplaySize = m_RectDisplay.Height
                    Else
                        m_ScrollV.Visible = False
                    End If
            End Select

        End Sub

        ''' <summary>
        ''' Derives m_Zoom from the selected zoom key. Numeric keys are percentages, so "75" gives
        ''' 0.75. Fit modes scale to the display, and the NoZoom variants never enlarge beyond 1.
        ''' Any exception, such as there being no selected item, falls back to 1.
        ''' </summary>
        Private Sub UpdateZoom()
            If m_CurrentPicture Is Nothing Then Exit Sub

            Try
                Dim width As Integer = m_RectDisplay.Width
                Dim height As Integer = m_RectDisplay.Height

                If IsNumeric(m_ListZoom.SelectedItem.Key) Then
                    m_Zoom = CInt(m_ListZoom.SelectedItem.Key) / 100

                ElseIf CStr(m_ListZoom.SelectedItem.Key) = "FitWidth" Then
                    ' Fit-width first assumes no vertical bar, then asks CalcScrollVertical
                    ' whether the resulting height overflows; if so, the width is recomputed
                    ' without the bar's width. Take a 1600x3000 picture in an 800x600 display with
                    ' a 20 pixel bar: zoom 0.5 gives 1500+30 pixels of height, so the bar appears
                    ' and the zoom becomes 780/1600 = 0.4875.
                    m_Zoom = width / m_CurrentPicture.Width

                    CalcScrollVertical()

                    If m_ScrollV.Visible Then
                        m_Zoom = (width - m_ScrollV.Size.Width) / m_CurrentPicture.Width
                    End If

                ElseIf CStr(m_ListZoom.SelectedItem.Key) = "FitWidthNoZoom" Then
                    m_Zoom = width / m_CurrentPicture.Width
                    m_Zoom = Math.Min(1, m_Zoom)

                    CalcScrollVertical()

                    If m_ScrollV.Visible Then
                        m_Zoom = (width - m_ScrollV.Size.Width) / m_CurrentPicture.Width
                        m_Zoom = Math.Min(1, m_Zoom)
                    End If

                ElseIf CStr(m_ListZoom.SelectedItem.Key) = "FitHeight" Then
                    ' The height-fitting keys follow the same two-pass pattern on the other axis,
                    ' checking the horizontal bar instead.
                    m_Zoom = height / m_CurrentPicture.Height

                    CalcScrollHorizontal()

                    If m_ScrollH.Visible Then
                        m_Zoom = (height - m_ScrollH.Size.Height) / m_CurrentPicture.Height
                    End If
                ElseIf CStr(m_ListZoom.SelectedItem.Key) = "FitHeightNoZoom" Then

                    m_Zoom = height / m_CurrentPicture.Height
                    m_Zoom = Math.Min(1, m_Zoom)

                    CalcScrollHorizontal()

                    If m_ScrollH.Visible Then
                        m_Zoom = (height - m_ScrollH.Size.Height) / m_CurrentPicture.Height
                        m_Zoom = Math.Min(1, m_Zoom)
                    End If

                ElseIf CStr(m_ListZoom.SelectedItem.Key) = "FitSize" Then

                    ' Fit-size takes the smaller of the two ratios so the whole picture fits; a
                    ' 1600x1200 picture in 800x600 gives min(0.5, 0.5) = 0.5. No scroll bar
                    ' correction is made for these keys.
                    m_Zoom = height / m_CurrentPicture.Height
                    m_Zoom = Math.Min(width / m_CurrentPicture.Width, m_Zoom)

                ElseIf CStr(m_ListZoom.SelectedItem.Key) = "FitSizeNoZoom" Then
                    m_Zoom = height / m_CurrentPicture.Height
                    m_Zoom = Math.Min(width / m_CurrentPicture.Width, m_Zoom)
                    m_Zoom = Math.Min(1, m_Zoom)
                End If

            Catch
                m_Zoom = 1
            End Try

        End Sub

        ''' <summary>
        ''' Writes layout version 3. The format is an Int32 version, then four bytes (the second
        ''' always 1, the third the display mode), then a border flag and, only when the flag is
        ''' set, the ARGB border colour. The SQL strings follow, then the column names added in
        ''' version 3. OnSetLayoutStream must read in exactly this order, so new fields can only be
        ''' appended.
        ''' </summary>
        Protected Overrides Sub OnGetLayoutStream(ByRef Writer As System.IO.BinaryWriter)
            Writer.Write(CInt(3))

            Writer.Write(CByte(0))      'Previously used for scrollbar
            Writer.Write(CByte(1))
            Writer.Write(CByte(m_DisplayMode))
            Writer.Write(CByte(0))

            ' CByte(True) is 255 in Visual Basic; the reader treats any non-zero byte as set.
            Writer.Write(CByte(m_DrawBorder))
            If m_DrawBorder Then
                With m_BorderColor
                    Writer.Write(CByte(.A))
                    Writer.Write(CByte(.R))
                    Writer.Write(CByte(.G))
                    Writer.Write(CByte(.B))
                End With
            End If

            'Version 2
            Writer.Write(If(m_SQLSelect, ""))
            ' If() turns Nothing into an empty string, because BinaryWriter.Write(String) throws
            ' on Nothing.
            Writer.Write(If(m_SQLWhere, ""))

            'Version 3
            Writer.Write(If(m_IDColumn, ""))
            Writer.Write(If(m_BOIDColumn, ""))
            Writer.Write(If(m_DocumentName, ""))
            Writer.Write(If(m_DocumentType, ""))
            Writer.Write(If(m_DocumentObjectType, ""))


        End Sub

        ''' <summary>
        ''' Reads the format written by OnGetLayoutStream. A stream of at most one byte means no
        ''' saved layout and leaves the defaults. The version number decides which later blocks
        ''' exist, so layouts saved at lower versions still load. Every value is read even when it
        ''' is ignored, to keep the stream position in step. The relayout at the end applies the
        ''' restored display mode.
        ''' </summary>
        Protected Overrides Sub OnSetLayoutStream(ByRef Reader As System.IO.BinaryReader)
            If Reader.BaseStream.Length <= 1 Then Exit Sub

            Dim count As Integer = Reader.ReadInt32()
            Reader.ReadByte()
            Reader.ReadByte()

            m_DisplayMode = Reader.ReadByte()

            ' A stored mode of 0 is not a valid DisplayModes value and falls back to single mode.
            If CInt(m_DisplayMode) = 0 Then m_DisplayMode = DisplayModes.Single

            Reader.ReadByte()

            ' The old pen is released before the border block, so a layout without a border leaves
            ' no pen behind.
            If Not m_BorderPen Is Nothing Then
                m_BorderPen.Dispose()
                m_BorderPen = Nothing
            End If

            If count > 0 Then
                If Reader.ReadByte() Then
                    m_DrawBorder = True
                    m_BorderColor = Color.FromArgb(CInt(Reader.ReadByte()), _
                                                   CInt(Reader.ReadByte()), _
                                                   CInt(Reader.ReadByte()), _
                                                   CInt(Reader.ReadByte()))
                    m_BorderPen = New Pen(m_BorderColor)
                Else
                    m_DrawBorder = False

                End If
            End If

            'Version 2
            If count > 1 Then
                m_SQLSelect = Reader.ReadString()
                m_SQLWhere = Reader.ReadString
            End If

            'Version 3
            If count > 2 Then
                m_IDColumn = Reader.ReadString()
                m_BOIDColumn = Reader.ReadString
                m_DocumentName = Reader.ReadString()
                m_DocumentType = Reader.ReadString
                m_DocumentObjectType = Reader.ReadString()
            End If

            OnResize(Position, Size)

        End Sub

        Protected Overrides Sub OnEnterEditmode()
            'Invalidate display to display the border.
            If Not CanReceiveFocus Then
                InvalidateDisplay()
            End If
        End Sub

        Protected Overrides Sub OnLeaveEditmode()
            'Invalidate display to hide the border.
            If Not CanReceiveFocus Then
                InvalidateDisplay()
            End If
        End Sub

        ''' <summary>
        ''' Pushes the current settings into the property editor. UpdateColumnList fills the column
        ''' dropdowns from the query's columns and selects the stored names.
        ''' </summary>
        Protected Overrides Sub OnFillEditProperties(ByRef EditItem As BusinessItem)
            EditItem.Properties("SQLSelect").Value = m_SQLSelect
            EditItem.Properties("SQLWhere").Value = m_SQLWhere
            EditItem.Properties("DocumentObjectType").Value = m_DocumentObjectType

            UpdateColumnList(EditItem)

            EditItem.Properties("ThumbsVisible").Value = CBool(m_DisplayMode = DisplayModes.Thumbnails)
            EditItem.Properties("BorderColor").Value = m_BorderColor
        End Sub

        ''' <summary>
        ''' Each data-source property reloads the data only when its value really changed, which
        ''' avoids a query for every redundant notification. TBVisible is accepted but has no
        ''' effect. An empty border colour turns the border off, although a pen is still created.
        ''' </summary>
        Protected Overrides Sub OnEditPropertyChanged(ByRef EditItem As BusinessItem, ByVal Name As String, ByVal NewValue As Object)

            Select Case Name
                Case "SQLSelect"
                    If m_SQLSelect = CStr(NewValue) Then
                        Exit Sub
                    End If
                    m_SQLSelect = CStr(NewValue)
                    RefreshData()

                Case "SQLWhere"
                    If m_SQLWhere = CStr(NewValue) Then
                        Exit Sub
                    End If
                    m_SQLWhere = CStr(NewValue)
                    RefreshData()
                Case "IDColumn"
                    If m_IDColumn = CStr(NewValue) Then
                        Exit Sub
                    End If
                    m_IDColumn = CStr(NewValue)
                    RefreshData()
                Case "BOIDColumn"
                    If m_BOIDColumn = CStr(NewValue) Then
                        Exit Sub
                    End If
                    m_BOIDColumn = CStr(NewValue)
                    RefreshData()
                Case "DocumentName"
                    If m_DocumentName = CStr(NewValue) Then
                        Exit Sub
                    End If
                    m_DocumentName = CStr(NewValue)
                    RefreshData()
                Case "DocumentType"
                    If m_DocumentType = CStr(NewValue) Then
                        Exit Sub
                    End If
                    m_DocumentType = CStr(NewValue)
                    RefreshData()
                Case "DocumentObjectType"
                    If m_DocumentObjectType = CStr(NewValue) Then
                        Exit Sub
                    End If
                    m_DocumentObjectType = CStr(NewValue)
                    RefreshData()

                Case "TBVisible"

                Case "BorderColor"
                    m_BorderColor = NewValue

                    If Not m_BorderPen Is Nothing Then
                        m_BorderPen.Dispose()
                        m_BorderPen = Nothing
                    End If

                    m_BorderPen = New Pen(m_BorderColor)
                    m_DrawBorder = Not m_BorderColor.IsEmpty

                    Refresh()
            End Select
        End Sub

        ''' <summary>
        ''' Enter toggles between modes for the selected thumbnail and returns without passing the
        ''' key to the base class. In single mode, arrow and page keys step through rows and
        ''' Home/End jump to the ends. In thumbnail mode they move the selection through the grid
        ''' and scroll it into view.
        ''' </summary>
        Protected Overrides Function OnKeyUp(ByVal KeyCode As Integer, ByVal ControlPressed As Boolean, ByVal ShiftPressed As Boolean, ByVal AltPressed As Boolean) As Boolean
            If KeyCode = Keys.Enter Then
                ToggleModes(m_SelectedThumbnail)
                Exit Function

            ElseIf m_DisplayMode = DisplayModes.Single Then

                'Backwards
                If m_CurrentIndex > 0 Then
                    If KeyCode = Keys.Left _
                    OrElse KeyCode = Keys.Up _
                    OrElse KeyCode = Keys.PageUp Then
                        StepBackward()
                        Return MyBase.OnKeyUp(KeyCode, ControlPressed, ShiftPressed, AltPressed)
                    End If
                End If

                'Forwards
                If m_CurrentIndex < m_Tables.Length - 1 Then
                    If KeyCode = Keys.Right _
                    OrElse KeyCode = Keys.Down _
                    OrElse KeyCode = Keys.PageDown Then
                        StepForward()
                        Return MyBase.OnKeyUp(KeyCode, ControlPressed, ShiftPressed, AltPressed)
                    End If
                End If

                If m_CurrentIndex > 0 AndAlso KeyCode = Keys.Home Then
                    CurrentIndex = 0
                ElseIf m_CurrentIndex < m_Tables.Length - 1 AndAlso KeyCode = Keys.End Then
                    CurrentIndex = m_Tables.Length - 1
                End If

            Else
                ' The selection is located by reference here, giving -1 when nothing is selected.
                ' A page is the number of whole cells that fit vertically, for example 500 \ 145 =
                ' 3 rows.
                Dim idx As Integer = Array.IndexOf(m_Tables, m_SelectedThumbnail)
                Dim scrollPageSize As Integer = (m_RectDisplay.Height \ (m_ThumbnailRectangle.Height + m_ThumbnailDistance))

                Dim scrollDir As Integer = 0
                If idx > 0 AndAlso KeyCode = Keys.Left Then
                    m_SelectedThumbnail = m_Tables(idx - 1)
                    scrollDir = -1
                ElseIf idx < m_Tables.Length - 1 AndAlso KeyCode = Keys.Right Then
                    m_SelectedThumbnail = m_Tables(idx + 1)
                    scrollDir = 1
                ElseIf KeyCode = Keys.Up Then
                    scrollDir = -1
                    m_SelectedThumbnail = m_Tables(Math.Max(0, idx - m_ThumbnailColumns))
                ElseIf KeyCode = Keys.Down Then
                    m_SelectedThumbnail = m_Tables(Math.Min(m_Tables.Length - 1, idx + m_ThumbnailColumns))
                    scrollDir = 1
                ElseIf KeyCode = Keys.Home Then
                    m_SelectedThumbnail = m_Tables(0)
                    scrollDir = -m_ThumbnailRows
                ElseIf KeyCode = Keys.End Then
                    m_SelectedThumbnail = m_Tables(m_Tables.Length - 1)
                    scrollDir = m_ThumbnailRows
                ElseIf KeyCode = Keys.PageDown Then
                    m_SelectedThumbnail = m_Tables(Math.Min(m_Tables.Length - 1, idx + scrollPageSize * m_ThumbnailColumns))
                    scrollDir = scrollPageSize
                ElseIf KeyCode = Keys.PageUp Then
                    m_SelectedThumbnail = m_Tables(Math.Max(0, idx - scrollPageSize * m_ThumbnailColumns))
                    scrollDir = -scrollPageSize
                End If

                idx = Array.IndexOf(m_Tables, m_SelectedThumbnail)

                'Check whether the selected index is completely visible
                If Not IsThumbnailVisible(idx) Then
                    ' The view first scrolls by the row distance implied by the key, clamped to
                    ' 0..Max. If the row is still not visible, as after a jump larger than that
                    ' step, the top of the view is set to the row itself; row 4, for example,
                    ' gives 4 * 145 = 580.
                    m_ScrollV.Value = Math.Min(Math.Max(0, m_ScrollV.Value + scrollDir * (m_ThumbnailRectangle.Height + m_ThumbnailDistance)), m_ScrollV.Max)

                    If Not IsThumbnailVisible(idx) Then
                        Dim WasteOpposite As Integer = idx \ m_ThumbnailColumns

                        m_ScrollV.Value = WasteOpposite * (m_ThumbnailRectangle.Height + m_ThumbnailDistance)
                    End If

                End If

                Refresh()
            End If

            Return MyBase.OnKeyUp(KeyCode, ControlPressed, ShiftPressed, AltPressed)
        
        End Function

        ''' <summary>
        ''' A row counts as visible from the first row whose top is at or below the scroll offset,
        ''' through the rows that fit fully. With a 200 pixel offset and a 500 pixel height, first =
        ''' ceiling(200/145) = 2 and last = 3 + 2 = 5. Rows 2 to 4 then count as visible, and the
        ''' partly shown row 1 does not.
        ''' </summary>
        Private Function IsThumbnailVisible(ByVal idx As Integer) As Boolean
            Dim first, last, WasteScrollOfs As Integer

            If m_Tables Is Nothing Then Return False

            first = 0
            last = (m_RectDisplay.Height \ (m_ThumbnailRectangle.Height + m_ThumbnailDistance))

            If m_ScrollV.Visible Then WasteScrollOfs += m_ScrollV.Value

            first = Math.Ceiling(WasteScrollOfs / (m_ThumbnailRectangle.Height + m_ThumbnailDistance))
            last += first

            Dim WasteRow As Integer = idx \ m_ThumbnailColumns

			Return (WasteRow >= first AndAlso WasteRow < last)

		End Function

        ''' <summary>
        ''' Matches by ID and moves CurrentIndex there, which loads the document. A loading failure
        ''' is logged but still reports success, so ToggleModes switches to single mode anyway.
        ''' Nothing or an unknown ID returns False, and the mode stays.
        ''' </summary>
        Private Function SelectItem(ByVal Item As TableInfo) As Boolean
            If Item Is Nothing Then Return False

            For idx = 0 To m_Tables.Length - 1
                If m_Tables(idx).ID = Item.ID Then
                    Try
                        CurrentIndex = idx
                    Catch ex As Exception
                        Portal.CurrentInstance.Trace.Log(ex, Me)
                    End Try

                    Return True
                End If

            Next

            Return False

        End Function

        ''' <summary>
        ''' The public data-source setters only store the value. Unlike the edit properties they do
        ''' not reload, so callers must trigger a refresh themselves.
        ''' </summary>
        Public Property SQLSelect() As String
            Get
                Return m_SQLSelect
            End Get
            Set(ByVal NewValue As String)
                m_SQLSelect = NewValue
            End Set
        End Property

        Public Property SQLWhere() As String
            Get
                Return m_SQLWhere
            End Get
            Set(ByVal NewValue As String)
                m_SQLWhere = NewValue
            End Set
        End Property

        Public Property IDColumn() As String
            Get
                Return m_IDColumn
            End Get
            Set(ByVal NewValue As String)
                m_IDColumn = NewValue
            End Set
        End Property

        Public Property BOIDColumn() As String
            Get
                Return m_BOIDColumn
            End Get
            Set(ByVal NewValue As String)
                m_BOIDColumn = NewValue
            End Set
        End Property

        Public Property DocumentNameColumn() As String
            Get
                Return m_DocumentName
            End Get
            Set(ByVal NewValue As String)
                m_DocumentName = NewValue
            End Set
        End Property

        Public Property DocumentTypeColumn() As String
            Get
                Return m_DocumentType
            End Get
            Set(ByVal NewValue As String)
                m_DocumentType = NewValue
            End Set
        End Property

        ''' <summary>
        ''' Setting the mode only stores it. The switch methods below also relayout, save the user
        ''' setting and repaint.
        ''' </summary>
        Public Property DisplayMode() As DisplayModes
            Get
                Return m_DisplayMode
            End Get

            Set(ByVal value As DisplayModes)
                m_DisplayMode = value
            End Set
        End Property
#End Region

#Region "   Interface methods"

        ''' <summary>
        ''' At the last row the same index is assigned again, which still reloads the current
        ''' document and recalculates the scroll bars.
        ''' </summary>
        Private Sub StepForward()
            If m_CurrentIndex < m_Tables.Length - 1 Then
                CurrentIndex = m_CurrentIndex + 1
            Else
                CurrentIndex = m_CurrentIndex
            End If

        End Sub

        ''' <summary>
        ''' Mirror of StepForward; at the first row the current document is reloaded.
        ''' </summary>
        Private Sub StepBackward()
            If m_CurrentIndex > 0 Then
                CurrentIndex = m_CurrentIndex - 1
            Else
                CurrentIndex = m_CurrentIndex
            End If

        End Sub

        ''' <summary>
        ''' Selects the shown row as the thumbnail and relayouts for the grid. The relayout must
        ''' come first, since m_ThumbnailColumns is only computed in thumbnail mode. The view then
        ''' scrolls so the row sits half a cell below the top: with 4 columns, index 9 is in row 2
        ''' and the scroll value becomes 2 * 145 - 70 = 220. The user setting makes the mode survive
        ''' the next OnAppear.
        ''' </summary>
        Private Sub SwitchToThumbnails()
            m_DisplayMode = DisplayModes.Thumbnails
            UserSettings.SetValue("DisplayMode", CInt(m_DisplayMode))
            ' With no rows there is nothing to select.
            If m_Tables Is Nothing OrElse m_Tables.Length = 0 Then
                m_SelectedThumbnail = Nothing
            Else
                m_SelectedThumbnail = m_Tables(m_CurrentIndex)
            End If

            OnResize(Position, Size)

            Dim idx As Integer = m_CurrentIndex \ m_ThumbnailColumns

            If m_ScrollV.Visible AndAlso idx > 0 Then
                m_ScrollV.Value = idx * (m_ThumbnailRectangle.Height + m_ThumbnailDistance) - m_ThumbnailRectangle.Height \ 2

            Else
                m_ScrollV.Value = 0
            End If

            InvalidateDisplay()

        End Sub

        ''' <summary>
        ''' Returns to single mode. The relayout recomputes the zoom and bars for the current
        ''' picture, and vertical scrolling starts at the top.
        ''' </summary>
        Private Sub SwitchToSingle()
            m_DisplayMode = DisplayModes.Single
            UserSettings.SetValue("DisplayMode", CInt(m_DisplayMode))

            OnResize(Position, Size)

            m_ScrollV.Value = 0

            InvalidateDisplay()

        End Sub

        ''' <summary>
        ''' Only menu items whose full key contains objectactions, in any letter case, are handled
        ''' here. They run the clicked action against the selected thumbnail's item while an
        ''' hourglass is shown. Errors are traced and the hourglass is always ended.
        ''' </summary>
        Protected Friend Overrides Sub OnMenuItemClickInternal(ByVal sender As Tools.MenuItem, ByVal Button As Windows.Forms.MouseButtons)
            MyBase.OnMenuItemClickInternal(sender, Button)

            If sender.FullKey.IndexOf("objectactions", StringComparison.InvariantCultureIgnoreCase) > -1 Then

                Try
                    Application.Hourglass()

                    Dim ActionCallerInfo As New ActionCallerInfo
                    ActionCallerInfo.ActionName = sender.Key
                    ActionCallerInfo.CallingObject = Me
                    ActionCallerInfo.SetRelatedItem(m_SelectedThumbnail.ID, m_SelectedThumbnail.BOID)
                    DoAction(m_SelectedThumbnail.ID, sender.Key, ActionCallerInfo)
                    ActionCallerInfo.RaiseActionDone()

                Catch ex As Exception
                    Application.Portal.Trace.BW2Trace(ex, Me)
                Finally
                    Application.EndHourglass()
                End Try

                Exit Sub
            End If

        End Sub

#End Region

#Region "   Interactive actions"

        ''' <summary>
        ''' Hands the action on to InvokeAction with the caller info built by the menu handler.
        ''' </summary>
        Private Sub DoAction(ByVal ID As Long, _
                             ByVal ActionName As String, _
                             ByVal aci As ActionCallerInfo, _
                             Optional ByVal InvokingMultiple As Boolean = False)

            InvokeAction(ActionName, ID, aci)

        End Sub

        ''' <summary>
        ''' Runs the action inside the business item's interactive execution. The open style comes
        ''' from the related business object's action definition when its BOID is known, and is
        ''' Normal otherwise. In the Finally block, an item that is still open but not shown in a
        ''' visible form is saved if it has changes, or else closed. Items opened only for the
        ''' action therefore do not stay open, while items the action displayed remain with the
        ''' user.
        ''' </summary>
        Private Sub InvokeAction(ByVal Key As String, ByVal ID As Long, ByVal aci As ActionCallerInfo)
            Container.BusinessItem.ExecuteAsInteractive(Of IInteractive) _
                (Sub(iia)


                     Dim BItem As BusinessItem = Nothing

                     Try
                         Dim style As BusinessItem.OpenStyle = BusinessItem.OpenStyle.Normal
                         Dim info As BusinessObjectInfo = Nothing

                         If aci.RelatedItemBOID <> 0 Then
                             info = Portal.CurrentInstance.ConfigurationInfo.BusinessObjectInfos(aci.RelatedItemBOID)

                             If info.ActionInfos.KeyExists(Key) Then
                                 style = info.ActionInfos(Key).OpenStyle
                             End If
                         End If

                         BItem = Container.BusinessItem.OpenItem(ID, style, info)
                         If BItem Is Nothing Then Exit Sub

                         Me.InvokeActionInternal(BItem, Key, ID, aci)

                     Finally

                         If Not BItem Is Nothing AndAlso Not BItem.IsClosed Then
                             If Not BItem.Visible OrElse BItem.Host.GetForm Is Nothing OrElse Not BItem.Host.GetForm.Visible Then
                                 If BItem.NeedsSave Then
                                     BItem.SaveAndClose()
                                 Else
                                     BItem.Close()
                                 End If
                             End If
                         End If
                     End Try

                 End Sub, Me)


        End Sub

        ''' <summary>
        ''' Attaches the caller info to the item before invoking, so the action can see where it
        ''' came from. Unknown keys do nothing. Send-email actions get their menu entry, looked up
        ''' first directly under ObjectActions and then under the SendEmail:AdditionalEmails
        ''' sub-menu. All other action types are invoked without arguments.
        ''' </summary>
        Private Sub InvokeActionInternal(ByVal BItem As BusinessItem, ByVal Key As String, ByVal ID As Long, ByVal aci As ActionCallerInfo)

            BItem.ActionCallerInfo = aci

            If BItem.Actions.Exists(Key) Then

                Dim action As BusinessObjects.ObjectActions.ObjectAction

                action = BItem.Actions(Key)

                If action.Type = ActionInfo.ActionType.CreateItem Then
                    action.Invoke()
                ElseIf action.Type = ActionInfo.ActionType.SendEmail Then
                    Dim mi As Tools.MenuItem = MenuItem.Item(Name & ".ObjectActions." & Key)

                    If mi Is Nothing Then
                        mi = MenuItem.Item(Name & ".ObjectActions.SendEmail:AdditionalEmails." & Key)
                    End If

                    action.Invoke(mi)
                Else
                    action.Invoke()
                End If

            End If

        End Sub

#End Region

#Region "   Scroll bars"

        Public ReadOnly Property ScrollV() As ScrollBar Implements IScrollable.ScrollV
            Get
                Return m_ScrollV
            End Get
        End Property

        Public ReadOnly Property ScrollH() As ScrollBar Implements IScrollable.ScrollH
            Get
                Return m_ScrollH
            End Get
        End Property

        ''' <summary>
        ''' Vertical scrolling brings new thumbnail rows into view, so their thumbnails are
        ''' requested before repainting. Horizontal scrolling only repaints, because it exists only
        ''' in single mode.
        ''' </summary>
        Private Sub m_ScrollV_Change() Handles m_ScrollV.Change
            RefreshThumbnailsCache()

            InvalidateDisplay()
        End Sub

        ''' <summary>
        ''' Dragging and discrete value changes share the same handling.
        ''' </summary>
        Private Sub m_ScrollV_Scroll() Handles m_ScrollV.Scroll
            m_ScrollV_Change()
        End Sub

        Private Sub m_ScrollH_Change() Handles m_ScrollH.Change
            InvalidateDisplay()
        End Sub

        Private Sub m_ScrollH_Scroll() Handles m_ScrollH.Scroll
            m_ScrollH_Change()
        End Sub

#End Region

#Region "   Mouse functionality"

        ''' <summary>
        ''' In thumbnail mode the row under the pointer becomes the pressed row and the selection is
        ''' cleared. DrawThumbnail therefore shows the press state until the button is released.
        ''' </summary>
        Protected Overrides Sub OnMouseDown(ByVal x As Integer, ByVal y As Integer, ByVal Buttons As System.Windows.Forms.MouseButtons)
            m_MouseButtonPressed = Buttons

            If m_DisplayMode = DisplayModes.Thumbnails Then
                m_MouseDownItem = m_MouseOverItem
                m_SelectedThumbnail = Nothing

                InvalidateDisplay()
            End If

        End Sub

        ''' <summary>
        ''' On release over a thumbnail, the pressed row becomes the selection. A right click also
        ''' opens that row's item, rebuilds the object actions menu from it and shows it, closing
        ''' the item afterwards. A right click outside every thumbnail, which includes any right
        ''' click in single mode, shows the zoom menu, created from m_ListZoom on first use.
        ''' </summary>
        Protected Overrides Sub OnMouseUp(ByVal x As Integer, ByVal y As Integer)
            Dim wm As TableInfo = m_MouseDownItem
            m_MouseDownItem = Nothing

            If Not m_MouseOverItem Is Nothing Then
                If m_SelectedThumbnail Is Nothing OrElse wm.ID <> m_SelectedThumbnail.ID Then
                    m_SelectedThumbnail = wm

                    InvalidateDisplay()
                End If

                If m_MouseButtonPressed = Windows.Forms.MouseButtons.Right Then
                    Dim bi As BusinessItem = Nothing

                    Try
                        bi = Portal.CurrentInstance.OpenItem(wm.ID, BusinessItem.OpenStyle.Normal)

                        AddObjectActions(bi)

                        MenuItem.Item("ObjectActions").ShowPopUp()

                    Catch ex As Exception
                        Portal.CurrentInstance.Trace.Log(ex, Me)
                    Finally
                        If Not bi Is Nothing Then bi.Close()
                    End Try
                End If

            ElseIf m_MouseButtonPressed = MouseButtons.Right Then
                If Not MenuItem.KeyExists("MenuZoom") Then MenuItem.Add("MenuZoom", m_ListZoom, 100, "MenuZoom", "")

                MenuItem.Item("MenuZoom").ShowPopUp()
            End If

            m_MouseButtonPressed = MouseButtons.None

        End Sub

        ''' <summary>
        ''' Reuses the ObjectActions menu after clearing it, or creates it once. ObjectActions then
        ''' fills it with the actions of the given item.
        ''' </summary>
        Private Sub AddObjectActions(ByVal bi As BusinessItem)
            Dim mi As Tools.MenuItem

            If MenuItem.KeyExists("ObjectActions") Then
                mi = MenuItem.Item("ObjectActions")
                mi.Clear()
            Else
                mi = MenuItem.Add("ObjectActions", "TagInputControlObjectActions")

            End If


            ObjectActions.AddObjectActions(bi, bi.BusinessObject, bi.ID, mi, New Hashtable, _
                                           New ObjectActions.ObjectActionsRequestContext(False, False, True), Me)

        End Sub

        ''' <summary>
        ''' Double click toggles modes for the row under the pointer. In thumbnail mode, a double
        ''' click on an empty spot finds no row and keeps the grid.
        ''' </summary>
        Protected Overrides Sub OnDoubleClick(ByVal x As Integer, ByVal y As Integer)
            ToggleModes(m_MouseOverItem)
        End Sub

        Private Sub ToggleModes(ByVal item As TableInfo)
            If m_DisplayMode = DisplayModes.Thumbnails Then
                If SelectItem(item) Then
                    SwitchToSingle()
                End If
            Else
                SwitchToThumbnails()
            End If
        End Sub

        ''' <summary>
        ''' Cell rectangle in unscrolled grid coordinates, without the gap; OnMouseMove uses it to
        ''' ignore the gaps between cells.
        ''' </summary>
        Private Function GetItemRectangle(ByVal col As Integer, ByVal row As Integer) As Rectangle
            Dim pt As New Point()
            pt.X = col * (m_ThumbnailRectangle.Width + m_ThumbnailDistance)
            pt.Y = row * (m_ThumbnailRectangle.Height + m_ThumbnailDistance)
            Return New Rectangle(pt, New Size(m_ThumbnailRectangle.Width, m_ThumbnailRectangle.Height))
        End Function

        ''' <summary>
        ''' Hit test for thumbnail mode. Coordinates are shifted into unscrolled grid space, then
        ''' divided by the cell pitch. For example, x = 162 gives column 0, but that cell spans 0 to
        ''' 159, so the pointer is in the gap and nothing is hovered. The grid slot index must also
        ''' be below the row count, because the last grid row can be partly empty.
        ''' </summary>
        Protected Overrides Sub OnMouseMove(ByVal x As Integer, ByVal y As Integer)
            MyBase.OnMouseMove(x, y)

            If Not m_RectDisplay.Contains(x, y) Then
                m_MouseOverItem = Nothing
                ' Remove the tooltip text
                If m_TooltipText <> "" Then
                    Container.ToolTipTextDeActivate()
                    m_TooltipText = ""
                End If

                InvalidateDisplay()
                Exit Sub
            End If


            If m_DisplayMode = DisplayModes.Single Then
                'Not possible to hover over anything

                m_MouseOverItem = Nothing
                m_TooltipText = ""
                Container.ToolTipTextDeActivate()
                InvalidateDisplay()
                Exit Sub
            End If

            x -= m_Offset.X
            y -= m_Offset.Y

            'If ScrollBar then get real x & y
            If m_ScrollV.Visible Then
                y += m_ScrollV.Value
            End If

            Dim col, row As Integer
            col = x \ (m_ThumbnailRectangle.Width + m_ThumbnailDistance)
            row = y \ (m_ThumbnailRectangle.Height + m_ThumbnailDistance)

            m_MouseOverItem = Nothing

            ' Init tooltip variables
            Dim tooltip As String = String.Empty

            If col < m_ThumbnailColumns AndAlso row < m_ThumbnailRows Then
                If GetItemRectangle(col, row).Contains(x, y) Then
                    If (row * m_ThumbnailColumns + col) < m_Tables.Length Then
                        m_MouseOverItem = m_Tables(row * m_ThumbnailColumns + col)
                        tooltip = GetTooltip(m_MouseOverItem)
                    End If
                End If
            End If

            InvalidateDisplay()

            ' Check the tooltip
            If tooltip = "" Then
                m_TooltipText = ""
                Container.ToolTipTextDeActivate()
                Exit Sub
            End If

            If tooltip <> m_TooltipText Then
                m_TooltipText = tooltip
                Container.ToolTipTextActivate(tooltip)
            End If


        End Sub

        ''' <summary>
        ''' Leaving the control clears the hover state and the tooltip.
        ''' </summary>
        Protected Overrides Sub OnMouseLeave()
            MyBase.OnMouseLeave()

            m_MouseOverItem = Nothing
            ' Remove tooltip text
            m_TooltipText = ""
            Container.ToolTipTextDeActivate()
            InvalidateDisplay()
        End Sub

#End Region

#Region "   Interface properties"

        ''' <summary>
        ''' Builds a multi-line tooltip. The first line is the name, type and size in KB; 2048
        ''' bytes, for example, shows as 2.00 KB. Dimensions appear only when both are positive.
        ''' Comparing a Long with Nothing compares it with 0, so the owner, modification and lock
        ''' blocks appear only for non-zero IDs. A Nothing version makes the null-conditional test
        ''' Nothing, which If treats as False, so only a non-empty version is shown.
        ''' </summary>
        Private Function GetTooltip(ByVal item As TableInfo) As String
            If item Is Nothing Then Return String.Empty

            Dim tipWriter As New System.IO.StringWriter

            'Caption
            tipWriter.WriteLine(String.Format("{0}{1} - {2:0.00} KB", item.Name, item.Type, item.Size / 1024))

            'Width and height
            If item.Width > 0 AndAlso item.Height > 0 Then
                tipWriter.WriteLine(String.Format("{0} x {1}", item.Width, item.Height))
            End If

            'Version
            If Not item.Version?.Length = 0 Then
                tipWriter.WriteLine(String.Format("{0}: {1}", _
                                                     Application.Portal.Translation.GetFieldCurrentCaption("Document_Version", ""), _
                                                     item.Version))
            End If

            'Owner
            If Not item.OwnerID = Nothing Then
                tipWriter.WriteLine(Application.Portal.Cache.GetItemTextLong(item.OwnerID))
            End If

            If Not item.ModificationUserID = Nothing Then
                'Add empty line
                tipWriter.WriteLine()

                'Modification date
                tipWriter.WriteLine(String.Format("{0}: {1}", _
                                                     Application.Portal.Translation.GetFieldCurrentCaption("Document_Modification_Date", ""), _
                                                     item.ModificationDate))

                'Modification user ID
                tipWriter.WriteLine(String.Format("{0}: {1}", _
                                                     Application.Portal.Translation.GetFieldCurrentCaption("Document_Modification_User_ID", ""), _
                                                     Application.Portal.Cache.GetItemTextLong(item.ModificationUserID)))
            End If

            ' Lock user ID and date
            If Not item.LockUserID = Nothing Then

                'Add empty line
                tipWriter.WriteLine()

                'Lock date
                tipWriter.WriteLine(String.Format("{0}: {1}", _
                                                     Application.Portal.Translation.GetFieldCurrentCaption("Document_Lock_Date", ""), _
                                                     item.LockDate))

                'Lock user ID
                tipWriter.WriteLine(String.Format("{0}: {1}", _
                                                     Application.Portal.Translation.GetFieldCurrentCaption("Document_Lock_User_ID", ""), _
                                                     Application.Portal.Cache.GetItemTextLong(item.LockUserID)))
            End If

            Return tipWriter.ToString()

        End Function

        ''' <summary>
        ''' Number of rows from the last reload.
        ''' </summary>
        Public ReadOnly Property Count() As Integer
            Get
                Return m_Tables.Length
            End Get
        End Property

        ''' <summary>
        ''' Scaled picture size, rounded to whole pixels; without a picture, Nothing becomes 0. A
        ''' 1600 pixel picture at zoom 0.4875 is 780 pixels.
        ''' </summary>
        Private ReadOnly Property PictureHeight() As Integer
            Get
                If m_CurrentPicture Is Nothing Then Return Nothing

                Return m_CurrentPicture.Height * m_Zoom
            End Get
        End Property

        Private ReadOnly Property PictureWidth() As Integer
            Get
                If m_CurrentPicture Is Nothing Then Return Nothing

                Return m_CurrentPicture.Width * m_Zoom
            End Get
        End Property

#End Region

#Region "   Event handlers"

        ''' <summary>
        ''' Recomputes the zoom, stores the key so OnAppear can restore it, then relayouts and
        ''' repaints. A change that leaves nothing selected is ignored.
        ''' </summary>
        Private Sub m_ListZoom_SelectionChange() Handles m_ListZoom.SelectionChange
            If m_ListZoom.SelectedItem Is Nothing Then Exit Sub

            UpdateZoom()

            UserSettings.SetValue("Zoom", CStr(m_ListZoom.SelectedItem.Key))

            OnResize(Position, Size)
            Refresh()
        End Sub


#End Region

#Region "   Data components"

        ''' <summary>
        ''' Placeholders are replaced in two stages, first by the container and then by the business
        ''' item. If the second stage throws, the error is logged and the first stage's result is
        ''' used. An empty statement passes through unchanged.
        ''' </summary>
        Private Function ReplaceSQL(ByVal SQL As String) As String
            If SQL <> "" Then
                SQL = Container.ReplaceSQL(SQL)

                Try
                    SQL = Container.BusinessItem.ReplaceSQL(SQL, True, Nothing, False)
                Catch ex As Exception
                    Portal.CurrentInstance.Trace.Log(ex, Me)
                End Try
            End If

            Return SQL
        End Function

        ''' <summary>
        ''' Combines the select text with the configured filter and an optional extra condition,
        ''' each in parentheses and joined by AND, then replaces placeholders. With the filter A=1
        ''' and the extra condition 0=1, the result is the select followed by WHERE (A=1) AND (0=1),
        ''' apart from spacing. Without a select and a filter the result is empty, which
        ''' OnRefreshData treats as nothing to load.
        ''' </summary>
        Public Function GetStatement(Optional ByVal AdditionalWhere As String = "") As String
            Dim RetVal As String = m_SQLSelect
            Dim W As String = ""

            If m_SQLWhere <> "" Then
                W &= " (" & m_SQLWhere & ") "
            End If

            If AdditionalWhere <> "" Then
                If W <> "" Then W &= " AND "
                W &= "(" & AdditionalWhere & ") "

            End If

            If W <> "" Then
                RetVal &= " WHERE " & W
            End If


            RetVal = ReplaceSQL(RetVal)

            Return RetVal

        End Function

        ''' <summary>
        ''' Event argument raised before the query. A handler can set Handled and either supply the
        ''' table itself or replace SQLStatement. Both values are kept in the argument dictionary
        ''' under the property names.
        ''' </summary>
        Public Class RefreshingData
            Inherits ControlEventArg

            Public Sub New()
                MyBase.New("RefreshingData", Nothing)
            End Sub

            Public Property Table As Tools.Table
                Get
                    Return Me.Argument("Table")
                End Get
                Set(ByVal value As Tools.Table)
                    Me.Argument("Table") = value
                End Set
            End Property

            Public Property SQLStatement() As String
                Get
                    Return Me.Argument("SQLStatement")
                End Get
                Set(ByVal value As String)
                    Me.Argument("SQLStatement") = value
                End Set
            End Property

        End Class

        ''' <summary>
        ''' Raises RefreshingData so the container can replace the table or the SQL. A handled event
        ''' that supplies a table returns that table unchanged, without the sorting applied below.
        ''' Otherwise the statement, possibly rewritten, is run and the table is sorted by the
        ''' column named in m_DocumentName.
        ''' </summary>
        Protected Overridable Function OnRefreshingData() As Tools.Table
            Dim stm As String = GetStatement()

            Dim args As New RefreshingData()
            args.SQLStatement = stm
            Container.RaiseControlEvent(Me, args)
            If args.Handled Then
                If Not args.Table Is Nothing Then Return args.Table
                stm = args.SQLStatement
            End If

            Dim tb As Tools.Table = Application.Portal.GetTable(stm)
            tb.SortIndexes.Add(Me.m_DocumentName, False, SortAsDataTypes.asNormal)
            tb.SortIndexes.Sort()
            Return tb

        End Function

        ''' <summary>
        ''' Copies one row into a new TableInfo. Each field is read only when its column exists, so
        ''' missing columns leave 0, Nothing or the default date. The first four columns are the
        ''' configured names; the rest are fixed document column names.
        ''' </summary>
        Private Function GetTableInfo(ByVal tb As Table, ByVal i As Integer) As TableInfo
            Dim ti As New TableInfo

            'id
            If tb.Columns.Exists(m_IDColumn) Then
                ti.ID = CLng(tb.GetValue(i, m_IDColumn))
            End If

            'boid
            If tb.Columns.Exists(m_BOIDColumn) Then
                ti.BOID = CLng(tb.GetValue(i, m_BOIDColumn))
            End If

            'Name
            If tb.Columns.Exists(m_DocumentName) Then
                ti.Name = CStr(tb.GetValue(i, m_DocumentName))
            End If

            'Type
            If tb.Columns.Exists(m_DocumentType) Then
                ti.Type = CStr(tb.GetValue(i, m_DocumentType))
            End If

            'Size
            If tb.Columns.Exists("Document_Size") Then
                ti.Size = CInt(tb.GetValue(i, "Document_Size"))
            End If

            'Width
            If tb.Columns.Exists("Document_Width") Then
                ti.Width = CInt(tb.GetValue(i, "Document_Width"))
            End If

            'Height
            If tb.Columns.Exists("Document_Height") Then
                ti.Height = CInt(tb.GetValue(i, "Document_Height"))
            End If

            'Thumbnail hash
            If tb.Columns.Exists("Document_ThumbnailHash") Then
                ti.Hash = CStr(tb.GetValue(i, "Document_ThumbnailHash"))
            Else
                ti.Hash = ""
            End If

            'Version
            If tb.Columns.Exists("Document_Version") Then
                ti.Version = CStr(tb.GetValue(i, "Document_Version"))
            End If

            'Owner ID
            If tb.Columns.Exists("Document_Personnel_ID") Then
                ti.OwnerID = CLng(tb.GetValue(i, "Document_Personnel_ID"))
            End If

            'Modification date
            If tb.Columns.Exists("Document_Modification_Date") Then
                ti.ModificationDate = CDate(tb.GetValue(i, "Document_Modification_Date"))
            End If

            'Modification user ID
            If tb.Columns.Exists("Document_Modification_User_ID") Then
                ti.ModificationUserID = CLng(tb.GetValue(i, "Document_Modification_User_ID"))
            End If

            'Lock user ID
            If tb.Columns.Exists("Document_Lock_User_ID") Then
                ti.LockUserID = CLng(tb.GetValue(i, "Document_Lock_User_ID"))
            End If

            'Lock date
            If tb.Columns.Exists("Document_Lock_Date") Then
                ti.LockDate = CDate(tb.GetValue(i, "Document_Lock_Date"))
            End If

            Return ti

        End Function

        ''' <summary>
        ''' Reloads the rows while keeping thumbnails that are still valid. Old entries with an
        ''' image are indexed by ID, and each new row takes over the old image when the ID matches
        ''' and the hash is equal; unused old images are released. The current index is clamped to
        ''' the new row count, AfterRefreshingData is raised with the table, and the relayout
        ''' requests the thumbnails now visible. Errors are traced and, in edit mode, shown in a
        ''' balloon.
        ''' </summary>
        Public Overrides Sub OnRefreshData()
            MyBase.OnRefreshData()

            If GetStatement() <> "" Then

                Try
                    Dim tb As Tools.Table = OnRefreshingData()

                    'Cache table values
                    Dim OldData As New Hashtable

                    If Not m_Tables Is Nothing Then
                        For Each ti As TableInfo In m_Tables
                            If Not ti.Image Is Nothing Then
                                OldData(ti.ID) = ti
                            End If
                        Next
                    End If

                    'Initialize new array
                    ReDim Preserve m_Tables(tb.RowCount - 1)

                    Dim oldTi As TableInfo
                    Dim reusedImages As New List(Of Image)

                    For i As Integer = 0 To tb.RowCount - 1
                        'Get old ti object
                        oldTi = OldData(CLng(tb.GetValue(i, IDColumn)))

                        m_Tables(i) = GetTableInfo(tb, i)

                        ' An old image is reused only for the same ID with an unchanged hash. A
                        ' row whose thumbnail was regenerated, for example, gets a new hash and is
                        ' loaded again; a row new to this reload finds no old entry and starts
                        ' without an image.
                        If Not oldTi Is Nothing AndAlso Not oldTi.Image Is Nothing AndAlso m_Tables(i).Hash = oldTi.Hash Then
                            m_Tables(i).Image = oldTi.Image
                            reusedImages.Add(oldTi.Image)
                        End If
                    Next

                    ' Old thumbnails that no new row kept are released. The shared placeholder stays.
                    For Each oldEntry As TableInfo In OldData.Values
                        If Not oldEntry.Image Is m_NoPreviewBitmap AndAlso Not reusedImages.Contains(oldEntry.Image) Then
                            oldEntry.Image.Dispose()
                        End If
                    Next

                    ' A zero length means there are no rows, and the index is left alone.
                    ' Otherwise setting the index reloads the current document; index 7 after a
                    ' reload to 5 rows, for example, becomes 4.
                    If m_Tables.Length Then
                        CurrentIndex = Math.Min(m_CurrentIndex, m_Tables.Length - 1)
                    End If

                    Dim args As New ControlEventArg("AfterRefreshingData", Nothing)
                    args("Table") = tb
                    Container.RaiseControlEvent(Me, args)

                    OnResize(Position, Size)

                Catch ex As Exception
                    TraceError(ex)
                    If Container.Editmode Then
                        BalloonBox(ex.Message, "RefreshingData", "msgbox2", Nothing, Nothing)
                    End If
                End Try

            Else
                OnResize(Position, Size)
            End If

        End Sub

        ''' <summary>
        ''' Receives the thumbnail rows for one request; customObject is the ID-to-index dictionary
        ''' from GetThumbsToCache. Each delivered ID leaves the pending list. Rows without thumbnail
        ''' data get the shared no-preview placeholder, so they count as cached and are not
        ''' requested again. Entries that already hold an image keep it.
        ''' </summary>
        Private Sub m_AsyncThumbnailLoader_AsyncDataAvailable(ByVal AsyncGetTableProvider As AsyncGetTableProvider, ByVal AsyncGetTableConsumer As AsyncGetTableConsumer, ByVal customObject As Object, ByVal table As Tools.Table) Handles m_AsyncThumbnailLoader.AsyncDataAvailable
            Dim IDToIndex As Dictionary(Of Long, Integer) = customObject

            ' For each available row, add the thumbnail
            For row As Integer = 0 To table.RowCount - 1
                Dim ID As Long = CLng(table.GetValue(row, "Document_ID"))
                ' Make sure the ID isn't added again
                m_ThumbnailsBeingLoaded.Remove(ID)

                ' The rows may have been reloaded since the request, so the index is checked
                ' against the current rows and looked up again when it no longer matches.
                Dim idx As Integer
                If Not IDToIndex.TryGetValue(ID, idx) OrElse idx >= m_Tables.Length OrElse m_Tables(idx).ID <> ID Then
                    idx = Array.FindIndex(m_Tables, Function(t) t.ID = ID)
                End If

                ' Load the thumbnail if not yet done
                If idx >= 0 AndAlso m_Tables(idx).Image Is Nothing Then
                    Dim data As Byte() = CType(table.GetValue(row, "Document_ThumbnailData"), Byte())

                    If Not data Is Nothing Then
                        m_Tables(idx).Image = Image.FromStream(New IO.MemoryStream(data))
                    Else
                        m_Tables(idx).Image = NoPreviewBitmap
                    End If
                End If

            Next

            InvalidateDisplay()

        End Sub

        ''' <summary>
        ''' Retrying keeps the IDs in m_ThumbnailsBeingLoaded, so the loading picture stays until
        ''' data arrives.
        ''' </summary>
        Private Sub m_AsyncThumbnailLoader_AsyncDataRequestFailed(ByVal AsyncGetTableProvider As AsyncGetTableProvider, ByVal AsyncGetTableConsumer As AsyncGetTableConsumer, ByVal customObject As Object, ByVal ex As System.Exception, ByRef retry As Boolean) Handles m_AsyncThumbnailLoader.AsyncDataRequestFailed
            ' Try to call the web service again if it failed
            retry = True
        End Sub

#End Region

#Region "   Thumbnails cache"

        ''' <summary>
        ''' In thumbnail mode only, requests thumbnails for the rows around the visible part of the
        ''' grid. IDs already pending are skipped, and the rest are marked pending before one query
        ''' for all of them is sent. The ID-to-index dictionary travels with the request and comes
        ''' back in AsyncDataAvailable.
        ''' </summary>
        Private Sub RefreshThumbnailsCache()
            'Don't do anything with thumbnails when in single display mode
            If m_DisplayMode = DisplayModes.Single Then Exit Sub
            If m_ThumbnailColumns = 0 Then Exit Sub

            ' If all the thumbnails are already cached then exit this procedure
            If AllThumbnailsCached Then Exit Sub

            'Determine what items should be cached in memory and which should be loaded but for which a thumbnail is not yet known
            Dim ThumbsToCache As Dictionary(Of Long, Integer) = GetThumbsToCache()

            ' Get the ID's to load
            Dim IDs As New List(Of String)
            For Each kvp As KeyValuePair(Of Long, Integer) In ThumbsToCache
                ' In case no thumbnail is present yet, check whether the thumbnail is already loading in memory or not
                If Not m_ThumbnailsBeingLoaded.Contains(kvp.Key) Then
                    IDs.Add(kvp.Key.ToString)
                    ' Put the ID in the list to let know other procedures there's already a call pending for a thumbnail for this ID
                    m_ThumbnailsBeingLoaded.Add(kvp.Key)
                End If
            Next

            ' Load the missing thumbnails
            If IDs.Count <> 0 Then
                ' Note that only one query at a time can be executed for each m_AsyncThumbnailLoader instance
                Dim SQL As String = String.Format("SELECT Document_ID, Document_ThumbnailData FROM terpDocuments WHERE Document_ID IN ({0})", String.Join(", ", IDs.ToArray()))
                ' The IDs are Long values formatted as numbers, so only digits go into the IN
                ' list.
                Application.Portal.AsyncGetTableProvider.GetTable(m_AsyncThumbnailLoader, SQL, ThumbsToCache)
            End If

        End Sub

        ''' <summary>
        ''' Chooses uncached rows from one grid row above the view to one row below it. Take a
        ''' scroll offset of 300, a 500 pixel display, 4 columns and 10 grid rows: first = 300 \ 145
        ''' = 2, minus one gives 1, and last = 799 \ 145 = 5, plus one gives 6. Indexes 4 to 27 are
        ''' then checked, and those past the row count are skipped.
        ''' </summary>
        Private Function GetThumbsToCache() As Dictionary(Of Long, Integer)

            Dim RetVal As New Dictionary(Of Long, Integer)

            If m_Tables Is Nothing Then Return RetVal

            Dim first As Integer
            Dim last As Integer
            Dim WasteScrollOfs As Integer

            If m_ScrollV.Visible Then WasteScrollOfs += m_ScrollV.Value

            first = WasteScrollOfs \ (m_ThumbnailRectangle.Height + m_ThumbnailDistance)

            If first > 0 Then first -= 1

            last = (WasteScrollOfs + m_RectDisplay.Height - 1) \ (m_ThumbnailRectangle.Height + m_ThumbnailDistance)

            If last < m_ThumbnailRows Then last += 1

            For idx As Integer = (first * m_ThumbnailColumns) To ((last + 1) * m_ThumbnailColumns) - 1

                If idx < m_Tables.Length AndAlso m_Tables(idx).Image Is Nothing Then RetVal.Add(m_Tables(idx).ID, idx)

            Next

            Return RetVal

        End Function

#End Region


#Region "   Edit properties"

        ''' <summary>
        ''' Gives the four column properties a list with only an empty choice and clears their
        ''' values; this is used while no select statement exists.
        ''' </summary>
        Private Sub InitColumnsList(ByVal EditItem As BusinessItem)
            Dim lst As New Tools.ListItems(False)
            lst.Type = ListItems.ListItemsType.SingleSelect
            lst.Add("", "")

            EditItem.Properties("IDColumn").ListItems = lst
            EditItem.Properties("IDColumn").Value = ""

            EditItem.Properties("BOIDColumn").ListItems = lst.Clone()
            EditItem.Properties("BOIDColumn").Value = ""

            EditItem.Properties("DocumentName").ListItems = lst.Clone()
            EditItem.Properties("DocumentName").Value = ""

            EditItem.Properties("DocumentType").ListItems = lst.Clone()
            EditItem.Properties("DocumentType").Value = ""

        End Sub

        ''' <summary>
        ''' Fills the column dropdowns from the query's columns; appending 0=1 to the filter returns
        ''' the column layout without any rows. The name and type lists offer every column, while
        ''' the ID and BOID lists offer only names ending in ID or in the value of GUID. Each list
        ''' starts with an empty entry, duplicates are skipped, and the lists are sorted before the
        ''' stored names are reselected. A failed query or list build returns False.
        ''' </summary>
        Private Function UpdateColumnList(ByVal EItem As BusinessItem) As Boolean
            Try
                If m_SQLSelect = "" Then
                    InitColumnsList(EItem)
                    Return True
                End If

                Dim tb As Tools.Table

                Try
                    Dim SQL As String = GetStatement("0=1")
                    tb = GetTable(SQL)
                Catch ex As Exception
                    Return False
                End Try

                Dim sCaption As String = ""
                Dim lstName As New Tools.ListItems(False)
                Dim lstID As New Tools.ListItems(False)
                lstName.Type = ListItems.ListItemsType.SingleSelect
                lstID.Type = ListItems.ListItemsType.SingleSelect

                Try
                    lstName.Add("", "")
                    For i As Integer = 0 To tb.Columns.Count - 1
                        sCaption = tb.Columns.Column(i).Name
                        If sCaption Is Nothing Then sCaption = ""

                        If Not lstName.KeyExists(sCaption) Then lstName.Add(sCaption, sCaption)

                    Next

                    lstID.Add("", "")
                    For i As Integer = 0 To tb.Columns.Count - 1
                        If tb.Columns.Column(i).Name.EndsWith("ID") OrElse tb.Columns.Column(i).Name.EndsWith(GUID) Then
                            sCaption = tb.Columns.Column(i).Name
                            If sCaption Is Nothing Then sCaption = ""

                            If Not lstID.KeyExists(sCaption) Then lstID.Add(sCaption, sCaption)
                        End If
                    Next

                    lstName.Sort()
                    lstID.Sort()

                    EItem.Properties("IDColumn").ListItems = lstID.Clone
                    EItem.Properties("IDColumn").Value = m_IDColumn

                    EItem.Properties("BOIDColumn").ListItems = lstID.Clone
                    EItem.Properties("BOIDColumn").Value = m_BOIDColumn

                    EItem.Properties("DocumentName").ListItems = lstName.Clone
                    EItem.Properties("DocumentName").Value = m_DocumentName

                    EItem.Properties("DocumentType").ListItems = lstName.Clone
                    EItem.Properties("DocumentType").Value = m_DocumentType

                Catch ex As Exception
                    Return False
                Finally
                    lstName = Nothing
                    tb = Nothing
                End Try

            Catch ex As Exception
                Return False
            End Try

        End Function
#End Region

    End Class

End Namespace
