' Shows a print preview of a PrintDocument inside a hosted control and lets the user page through
' it, switch between one page and a grid of pages, print, and open print settings. Init must run
' first: CreatePreview builds the document and the PrintPreviewControl from stored user settings,
' and only then is the PrintPage handler attached. OnLayout and OnFillToolBar then host the viewer
' and place the menu items, and OnMenuItemClickInternal dispatches on those items' keys.
' RefreshViewer copies values back from a PrintSettings item and re-renders the preview. Header
' and Footer draw three-part text whose placeholders are filled from the page counter, the page
' total and the date range held in fields.
Imports System.Drawing.Printing
Imports System.Windows.Forms
Namespace Controls
Public Class PagePreview
    Inherits OblaTec.BW2Browser.BusinessObjects.BusinessItem

    ''' <summary>
    ''' Created in CreatePreview and shared with m_Viewer, so page settings changed here are what
    ''' the preview renders.
    ''' </summary>
    Friend m_Document As PrintDocument
    Friend m_Pages As Integer = 0
    Friend WithEvents m_Viewer As PrintPreviewControl
    ''' <summary>
    ''' Number of page columns in the grid view; the paging arithmetic in OnMenuItemClickInternal
    ''' treats StartPage as a row-major index with this many pages per row.
    ''' </summary>
    Friend m_PagesH As Integer
    ''' <summary>
    ''' Number of page rows in the grid view; together with m_PagesH it bounds how far PageDown may
    ''' move.
    ''' </summary>
    Friend m_PagesV As Integer
    Friend m_zoom As Single = 1
    Friend m_HeaderLeft As String
    Friend m_HeaderMiddle As String
    Friend m_HeaderRight As String
    Friend m_FooterLeft As String
    Friend m_FooterMiddle As String
    Friend m_FooterRight As String
    ''' <summary>
    ''' Substituted for the [Seite] placeholder; it is reset to 1 when the preview is built or
    ''' refreshed and raised by one after each rendered page.
    ''' </summary>
    Private m_CurrentPage As Integer = 0    '![Aktuell]-Variable

    Friend m_Page() As Page
    Private Enum ExportType As Byte
        HTML
        PDF
        RTF
        TIF
        TXT
        XLS
    End Enum

    ''' <summary>
    ''' Substituted for the [Seiten] placeholder in header and footer text.
    ''' </summary>
    Friend m_MaxPageCount As Integer    '![Gesamt]-Variable
    Friend m_Landscape As Boolean
    ''' <summary>
    ''' Tracks whether the viewer shows the full grid or a single page, so a click on the viewer
    ''' knows which way to toggle.
    ''' </summary>
    Friend m_ShowAllPages As Boolean = False
    Friend m_MarginTop As Double
    Friend m_MarginBottom As Double
    Friend m_MarginLeft As Double
    Friend m_MarginRight As Double
    Friend m_HeaderActive As Boolean
    Friend m_FooterActive As Boolean
    Friend m_HeaderHeight As Integer
    Friend m_FooterHeight As Integer

    Friend m_StartDate As Date
    Friend m_Enddate As Date


    Protected Overrides Sub OnCreate()
        MyBase.OnCreate()
    End Sub

    Protected Overrides Sub OnDispose()
        ' Lets every cleanup step run even if an earlier one fails, for example when Init never
        ' ran and m_Document or m_Viewer is still Nothing.
        On Error Resume Next

        RemoveHandler m_Document.PrintPage, AddressOf pd_PrintPage
        m_Document.Dispose()
        m_Document = Nothing

        m_Viewer.Dispose()
        m_Viewer = Nothing

        MyBase.OnDispose()

    End Sub


    ''' <summary>
    ''' CreatePreview must come before AddHandler, because m_Document does not exist until
    ''' CreatePreview assigns it.
    ''' </summary>
    Public Sub Init(ByVal ObjectControl As OblaTec.BW2Browser.Forms.Control)
        'Preview als PrintPreviewControl erstellen
        CreatePreview()
        'Datendefinierendes Eventhandle an das Document weiterleiten.
        AddHandler m_Document.PrintPage, AddressOf pd_PrintPage
    End Sub

    Private Sub CreatePreview()

        Dim Setting As IUserSetting
        ' Settings are read from one user setting store, and each key is the inner control's type
        ' name plus a suffix, so every control type keeps its own page layout.
        Setting = m_Portal.User.GetSetting("e4effd21-3f66-4e9c-aede-1f94557fe2fb")
        'Usersetting lesen
        Setting.Read()

        m_Document = New PrintDocument

        ' Stored margins are in centimetres, and Margins uses hundredths of an inch: 2.5 cm gives
        ' 2.5 / 2.54 * 100 ≈ 98.4, stored as about 98.
        With m_Document.DefaultPageSettings

            .Landscape = Setting.GetBoolean(InnerControl.GetType.Name & ".Landscape")
            'InCM umrechnen und zurück in PRintdocumetn (da default_pagesettings.Margins in Inch sind).
            .Margins.Top = Setting.GetDouble(InnerControl.GetType.Name & ".MarginTop") / 2.54 * 100
            .Margins.Bottom = Setting.GetDouble(InnerControl.GetType.Name & ".MarginBottom") / 2.54 * 100
            .Margins.Left = Setting.GetDouble(InnerControl.GetType.Name & ".MarginLeft") / 2.54 * 100
            .Margins.Right = Setting.GetDouble(InnerControl.GetType.Name & ".MarginRight") / 2.54 * 100
            Dim id As Integer = Setting.GetInteger(InnerControl.GetType.Name & ".PaperFormat_ID")
            ' The stored value is used as a position in the current printer's PaperSizes
            ' collection, not as a paper kind, so it depends on that printer's list.
            .PaperSize = .PrinterSettings.PaperSizes(id)

            m_Landscape = Setting.GetBoolean(InnerControl.GetType.Name & ".Landscape")
            m_HeaderActive = Setting.GetBoolean(InnerControl.GetType.Name & ".HeaderActivated")
            m_FooterActive = Setting.GetBoolean(InnerControl.GetType.Name & ".FooterActivated")

            ' Header and footer texts are loaded only when active; otherwise the fields keep their
            ' earlier values, Nothing on first use.
            If m_HeaderActive = True Then
                m_HeaderLeft = Setting.GetString(InnerControl.GetType.Name & ".HeaderLeft")
                m_HeaderMiddle = Setting.GetString(InnerControl.GetType.Name & ".HeaderMiddle")
                m_HeaderRight = Setting.GetString(InnerControl.GetType.Name & ".HeaderRight")
            End If

            If m_FooterActive = True Then
                m_FooterLeft = Setting.GetString(InnerControl.GetType.Name & ".FooterLeft")
                m_FooterMiddle = Setting.GetString(InnerControl.GetType.Name & ".FooterMiddle")
                m_FooterRight = Setting.GetString(InnerControl.GetType.Name & ".FooterRight")
            End If
        End With


        ' Starts with a 1 by 1 layout, which matches m_ShowAllPages being False.
        m_Viewer = New PrintPreviewControl
        m_Viewer.Name = "Page Preview"
        m_Viewer.Document = m_Document
        m_Viewer.Columns = 1
        m_Viewer.Rows = 1

        m_CurrentPage = 1

        ' These keys are the same strings that OnFillToolBar looks up and that
        ' OnMenuItemClickInternal matches, so renaming one requires renaming all three.
        Dim GroupCalenderMenu As OblaTec.BW2Browser.Tools.MenuItem = Menus.Add("GCViewerMenuItems", "", "", "")
        GroupCalenderMenu.Add("PrintPage", "Print", "print", "Print")
        GroupCalenderMenu.Add("PageLeft", "PageLeft", "movebackward", "")
        GroupCalenderMenu.Add("PageRight", "PageRight", "moveforward", "")
        GroupCalenderMenu.Add("PageUp", "PageUp", "list.moveup", "")
        GroupCalenderMenu.Add("PageDown", "PageDown", "list.movedown", "")
        GroupCalenderMenu.Add("ShowOnePage", "ShowOnePage", "page_single", "")
        GroupCalenderMenu.Add("ShowAllPages", "ShowAllPages", "page_multiple", "")
        GroupCalenderMenu.Add("PrintSettings", "PrintSettings", "Properties", "")
    End Sub

    Private Sub Settings()
        ExecuteAsInteractive(Of IInteractive)(
        Sub(i As IInteractive)
            Dim bi = CreateItem("e4effd21-3f66-4e9c-aede-1f94557fe2fb", False)
            ' Gives the settings item a reference to this preview before it is shown.
            CType(bi, PrintSettings).Preview = Me
            bi.Show()
        End Sub, Nothing)

    End Sub

    ''' <summary>
    ''' Runs once for each page rendered by the preview or by printing. It sets up a drawing session
    ''' whose origin is the top-left of the margin area, closes the session again, and advances the
    ''' page counter. HasMorePages is left at its default, so the document ends after this page.
    ''' </summary>
    Private Sub pd_PrintPage(ByVal sender As Object, ByVal e As System.Drawing.Printing.PrintPageEventArgs)
        ExecuteAsInteractive(Of IInteractive)(
        Sub(i As IInteractive)
            'Create a Graphics instance and set its rendering origin to that of the
            'MarginBounds clipping region
            Dim DrawObject As New OblaTec.BW2Browser.Forms.Drawing(Drawing.Color.White)
            DrawObject.UseMemBitmap = False
            DrawObject.StartSession(e.Graphics, New Drawing.Point(e.MarginBounds.Left, e.MarginBounds.Top), e.MarginBounds.Size)
            DrawObject.GetGraphics.RenderingOrigin = e.MarginBounds.Location
            DrawObject.EndSession()

            m_CurrentPage += 1
        End Sub, Nothing)
    End Sub

    ''' <summary>
    ''' Places m_Viewer into the host's "PagePreviewControl" and hides that control's own toolbar,
    ''' so only the toolbar built in OnFillToolBar is shown; m_Viewer must already exist from Init.
    ''' </summary>
    Protected Overrides Sub OnLayout()
        MyBase.OnLayout()


        With CType(Host.Control("PagePreviewControl"), AnyWindowsControl)
            .ToolBar.Visible = False
            .SetControl(m_Viewer)
        End With

    End Sub

    Protected Overrides Sub OnFillToolBar()
        MyBase.OnFillToolBar()


        ' Items appear in insertion order, with separators grouping settings, view mode, printing
        ' and navigation.
        Host.ToolBar.Add(Menus.Item("PrintSettings"), False, 0)
        Host.ToolBar.AddSeparator()

        Host.ToolBar.Add(Menus.Item("ShowOnePage"), False, 0)
        Host.ToolBar.Add(Menus.Item("ShowAllPages"), False, 0)
        Host.ToolBar.AddSeparator()

        Host.ToolBar.Add(Menus.Item("PrintPage"), False, 0)
        Host.ToolBar.AddSeparator()
        Host.ToolBar.Add(Menus.Item("PageLeft"), False, 0)
        Host.ToolBar.Add(Menus.Item("PageRight"), False, 0)
        Host.ToolBar.Add(Menus.Item("PageUp"), False, 0)
        Host.ToolBar.Add(Menus.Item("PageDown"), False, 0)
    End Sub

    Protected Friend Overrides Sub OnMenuItemClickInternal(sender As OblaTec.BW2Browser.Tools.MenuItem, Button As MouseButtons)
        ' Only left clicks act; any other button is ignored.
        If Button = MouseButtons.Left Then
            Select Case sender.Key
                Case "PageUp"
                    ' Moves up one row only when StartPage is not in the first row: with 3
                    ' columns, StartPage 4 becomes 1, while StartPage 2 stays.
                    If m_Viewer.StartPage + 1 > m_PagesH Then
                        m_Viewer.StartPage -= m_PagesH
                    End If
                Case "PageDown"
                    ' Moves down one row only when StartPage lies before the last row: with 3
                    ' columns and 2 rows the limit is 3, so StartPage 2 becomes 5, while StartPage
                    ' 3 stays.
                    If m_Viewer.StartPage < m_PagesH * m_PagesV - m_PagesH Then
                        m_Viewer.StartPage += m_PagesH
                    End If
                Case "PageLeft"
                    Dim PagePlusRows As Integer = m_PagesH * m_PagesV
                    Dim change As Boolean = False
                    ' Checks whether StartPage is the first column of some row, meaning 0, H, 2H
                    ' and so on up to H*V. With 3 columns, StartPage 4 matches none of them and
                    ' becomes 3, while StartPage 3 matches and stays.
                    For rows As Integer = 0 To PagePlusRows Step m_PagesH
                        If m_Viewer.StartPage <> rows Then
                            change = True
                        Else
                            change = False
                            Exit For
                        End If
                    Next

                    If change Then
                        m_Viewer.StartPage -= 1
                    End If
                Case "PageRight"
                    Dim PagePlusRows As Integer = m_PagesH * m_PagesV
                    Dim change As Boolean = False
                    ' Checks whether StartPage is the last column of a row by testing StartPage +
                    ' 1 against H, 2H and so on. With 3 columns, StartPage 1 becomes 2, while
                    ' StartPage 2 stays because 3 matches.
                    For rows As Integer = m_PagesH To PagePlusRows Step m_PagesH
                        If m_Viewer.StartPage + 1 <> rows Then
                            change = True
                        Else
                            change = False
                            Exit For
                        End If
                    Next

                    If change Then
                        m_Viewer.StartPage += 1
                    End If
                Case "ShowOnePage"

                    ' AutoZoom lets the single page fill the viewer; the grid view leaves the zoom
                    ' setting unchanged.
                    m_Viewer.AutoZoom = True
                    m_Viewer.Columns = 1
                    m_Viewer.Rows = 1
                    m_ShowAllPages = False
                Case "ShowAllPages"
                    m_Viewer.Columns = m_PagesH
                    m_Viewer.Rows = m_PagesV
                    m_ShowAllPages = True
                Case "PrintSettings"
                    Settings()
                Case "PrintPage"
                    ' Printing goes through the same document, so pd_PrintPage runs for the
                    ' printed pages as well.
                    m_Viewer.Document.Print()
            End Select
        End If
    End Sub

    Public Property StartDate() As DateTime
        Get
            Return m_StartDate
        End Get
        Set(ByVal value As DateTime)
            m_StartDate = value
        End Set
    End Property

    Public Property EndDate() As DateTime
        Get
            Return m_Enddate
        End Get
        Set(ByVal value As DateTime)
            m_Enddate = value
        End Set
    End Property
    ''' <summary>
    ''' The boolean argument switches the whole header on or off. m_HeaderHeight becomes the tallest
    ''' rounded-up text height among the non-empty parts, measured on the template text before its
    ''' placeholders are replaced. Each part has [Seite], [Seiten], [Startdatum], [Enddatum] and
    ''' [Zeit] replaced and is drawn at y = -40, above the drawing origin.
    ''' </summary>
    Public Sub Header(ByVal draw As OblaTec.BW2Browser.Forms.Drawing, ByVal e As System.Drawing.Printing.PrintPageEventArgs, ByVal PrintPageSize As System.Drawing.Size, ByVal HeaderActive As Boolean, Optional ByVal TextLeft As String = "", Optional ByVal TextMiddle As String = "", Optional ByVal TextRight As String = "")

        If HeaderActive = True Then
            draw.Font = New Drawing.Font(Application.CurrentStyle.FontName, Application.CurrentStyle.FontSize, Drawing.FontStyle.Regular)
            draw.FontBrush = Drawing.Brushes.Black
            ' Reset so the height reflects only the parts drawn in this call.
            m_HeaderHeight = 0

            If TextLeft <> "" Then

                m_HeaderHeight = CInt(Math.Ceiling(draw.GetTextHeight(TextLeft)))
                ' Numbers and dates are converted to text implicitly when passed to Replace.
                TextLeft = TextLeft.Replace("[Seite]", m_CurrentPage)
                TextLeft = TextLeft.Replace("[Seiten]", m_MaxPageCount)
                TextLeft = TextLeft.Replace("[Startdatum]", m_StartDate)
                TextLeft = TextLeft.Replace("[Enddatum]", m_Enddate)
                TextLeft = TextLeft.Replace("[Zeit]", Format(Date.Now, "HH:mm"))
                draw.DrawString(10, -40, TextLeft)

            End If
            If TextMiddle <> "" Then

                If m_HeaderHeight < CInt(Math.Ceiling(draw.GetTextHeight(TextMiddle))) Then
                    m_HeaderHeight = CInt(Math.Ceiling(draw.GetTextHeight(TextMiddle)))
                End If

                TextMiddle = TextMiddle.Replace("[Seite]", m_CurrentPage)
                TextMiddle = TextMiddle.Replace("[Seiten]", m_MaxPageCount)
                TextMiddle = TextMiddle.Replace("[Startdatum]", m_StartDate)
                TextMiddle = TextMiddle.Replace("[Enddatum]", m_Enddate)
                TextMiddle = TextMiddle.Replace("[Zeit]", Format(Date.Now, "HH:mm"))
                ' Centred on the page width: with a width of 700 and text 100 wide, x = 350 - 50 =
                ' 300.
                draw.DrawString(CInt(PrintPageSize.Width / 2) - CInt((draw.GetTextWidth(TextMiddle) / 2)), -40, TextMiddle)

            End If
            If TextRight <> "" Then

                If m_HeaderHeight < CInt(Math.Ceiling(draw.GetTextHeight(TextRight))) Then
                    m_HeaderHeight = CInt(Math.Ceiling(draw.GetTextHeight(TextRight)))
                End If

                TextRight = TextRight.Replace("[Seite]", m_CurrentPage)
                TextRight = TextRight.Replace("[Seiten]", m_MaxPageCount)
                TextRight = TextRight.Replace("[Startdatum]", m_StartDate)
                TextRight = TextRight.Replace("[Enddatum]", m_Enddate)
                TextRight = TextRight.Replace("[Zeit]", Format(Date.Now, "HH:mm"))
                ' Right-aligned with a 10-unit inset: with a width of 700 and text 100 wide, x =
                ' 700 - 10 - 100 = 590.
                draw.DrawString(PrintPageSize.Width - 10 - CInt(draw.GetTextWidth(TextRight)), -40, TextRight)
            End If
        End If
    End Sub
    ''' <summary>
    ''' Mirrors Header, but the boolean parameter named FooterHeight serves as the on/off switch,
    ''' the height goes to m_FooterHeight, and text is drawn 20 units below PrintPageSize.Height.
    ''' </summary>
    Public Sub Footer(ByVal draw As OblaTec.BW2Browser.Forms.Drawing, ByVal e As System.Drawing.Printing.PrintPageEventArgs, ByVal PrintPageSize As System.Drawing.Size, ByVal FooterHeight As Boolean, Optional ByVal TextLeft As String = "", Optional ByVal TextMiddle As String = "", Optional ByVal TextRight As String = "")

        If FooterHeight = True Then
            draw.Font = New Drawing.Font(Application.CurrentStyle.FontName, Application.CurrentStyle.FontSize, Drawing.FontStyle.Regular)
            draw.FontBrush = Drawing.Brushes.Black
            m_FooterHeight = 0

            If TextLeft <> "" Then

                m_FooterHeight = CInt(Math.Ceiling(draw.GetTextHeight(TextLeft)))
                TextLeft = TextLeft.Replace("[Seite]", m_CurrentPage)
                TextLeft = TextLeft.Replace("[Seiten]", m_MaxPageCount)
                TextLeft = TextLeft.Replace("[Startdatum]", m_StartDate)
                TextLeft = TextLeft.Replace("[Enddatum]", m_Enddate)
                TextLeft = TextLeft.Replace("[Zeit]", Format(Date.Now, "HH:mm"))
                ' The left part sits 10 units in from the left edge, like the header's left part.
                draw.DrawString(10, PrintPageSize.Height + 20, TextLeft)

            End If
            If TextMiddle <> "" Then

                If m_FooterHeight < CInt(Math.Ceiling(draw.GetTextHeight(TextMiddle))) Then
                    m_FooterHeight = CInt(Math.Ceiling(draw.GetTextHeight(TextMiddle)))
                End If

                TextMiddle = TextMiddle.Replace("[Seite]", m_CurrentPage)
                TextMiddle = TextMiddle.Replace("[Seiten]", m_MaxPageCount)
                TextMiddle = TextMiddle.Replace("[Startdatum]", m_StartDate)
                TextMiddle = TextMiddle.Replace("[Enddatum]", m_Enddate)
                TextMiddle = TextMiddle.Replace("[Zeit]", Format(Date.Now, "HH:mm"))
                ' Centred the same way as the header's middle part, but on the footer's y
                ' position.
                draw.DrawString(CInt(PrintPageSize.Width / 2) - CInt((draw.GetTextWidth(TextMiddle) / 2)), PrintPageSize.Height + 20, TextMiddle)

            End If
            If TextRight <> "" Then

                If m_FooterHeight < CInt(Math.Ceiling(draw.GetTextHeight(TextRight))) Then
                    m_FooterHeight = CInt(Math.Ceiling(draw.GetTextHeight(TextRight)))
                End If

                TextRight = TextRight.Replace("[Seite]", m_CurrentPage)
                TextRight = TextRight.Replace("[Seiten]", m_MaxPageCount)
                TextRight = TextRight.Replace("[Startdatum]", m_StartDate)
                TextRight = TextRight.Replace("[Enddatum]", m_Enddate)
                TextRight = TextRight.Replace("[Zeit]", Format(Date.Now, "HH:mm"))
                ' Right-aligned with the same 10-unit inset as the header's right part.
                draw.DrawString(PrintPageSize.Width - 10 - CInt(draw.GetTextWidth(TextRight)), PrintPageSize.Height + 20, TextRight)

            End If
        End If
    End Sub



    Public Property InnerControl() As Forms.Control
        Get
            Throw New NotImplementedException("Legacy Gantt control is no longer supported")
        End Get
        Set(ByVal value As Forms.Control)

        End Set
    End Property

    ''' <summary>
    ''' Expects bi to be a PrintSettings item, since every read goes through CType to that type.
    ''' Margins are converted from centimetres as in CreatePreview, and the paper size is again
    ''' taken by position in the printer's PaperSizes collection.
    ''' </summary>
    Public Sub RefreshViewer(ByVal bi As OblaTec.BW2Browser.BusinessObjects.BusinessItem)
        ExecuteAsInteractive(Of IInteractive)(
        Sub(interactive As IInteractive)
            m_Document.DefaultPageSettings.Landscape = CType(bi, PrintSettings).m_Landscape
            m_Landscape = CType(bi, PrintSettings).m_Landscape
            m_Document.DefaultPageSettings.Margins.Top = CType(bi, PrintSettings).m_MarginTop / 2.54 * 100
            m_Document.DefaultPageSettings.Margins.Bottom = CType(bi, PrintSettings).m_MarginBottom / 2.54 * 100
            m_Document.DefaultPageSettings.Margins.Left = CType(bi, PrintSettings).m_MarginLeft / 2.54 * 100
            m_Document.DefaultPageSettings.Margins.Right = CType(bi, PrintSettings).m_MarginRight / 2.54 * 100
            Dim id As Integer = CType(bi, PrintSettings).m_PageFormat
            m_Document.DefaultPageSettings.PaperSize = m_Document.DefaultPageSettings.PrinterSettings.PaperSizes.Item(id)
            ' The printer name is set after the paper size, so the size comes from the printer
            ' settings that were current before this line.
            m_Document.DefaultPageSettings.PrinterSettings.PrinterName = CType(bi, PrintSettings).m_DefaultPrinter


            m_HeaderActive = CType(bi, PrintSettings).m_HeaderActive
            m_FooterActive = CType(bi, PrintSettings).m_FooterActive
            m_HeaderLeft = CType(bi, PrintSettings).m_HeaderLeft
            m_HeaderMiddle = CType(bi, PrintSettings).m_HeaderMiddle
            m_HeaderRight = CType(bi, PrintSettings).m_HeaderRight
            m_FooterLeft = CType(bi, PrintSettings).m_FooterLeft
            m_FooterMiddle = CType(bi, PrintSettings).m_FooterMiddle
            m_FooterRight = CType(bi, PrintSettings).m_FooterRight


            ' Reassigning the document and calling Refresh makes the preview render its pages
            ' again, and m_CurrentPage restarts at 1 so page placeholders count from the first
            ' page.
            m_Viewer.Document = m_Document
            m_CurrentPage = 1
            m_Viewer.Refresh()
        End Sub, Nothing)
    End Sub



    ''' <summary>
    ''' A click anywhere on the viewer toggles between the single-page view and the grid view.
    ''' </summary>
    Private Sub m_Viewer_Click(sender As Object, e As EventArgs) Handles m_Viewer.Click
        Test(sender)
    End Sub


    ''' <summary>
    ''' Works out a page size in preview units from the paper size, a fixed divisor and the viewer's
    ''' Zoom, swapping width and height when m_Landscape is set. It then toggles the layout: from
    ''' the grid back to 1 by 1, or from a single page to m_PagesH by m_PagesV.
    ''' </summary>
    Private Sub Test(sender As Object)
        Dim A4_Width As Double = 1.1011764705882352

        Dim ViewerClicked As PrintPreviewControl = CType(sender, PrintPreviewControl)
        Dim mousepos As Point = System.Windows.Forms.Control.MousePosition
        Dim ViewerObjectSize As Size = ViewerClicked.Size
        Dim ViewerObject As Printing.PaperSize = ViewerClicked.Document.DefaultPageSettings.PaperSize
        Dim dpi As Double = ViewerClicked.Zoom

        Dim PageWidth As Integer
        Dim PageHeight As Integer

        If (m_Landscape) Then
            PageWidth = (ViewerObject.Height) / A4_Width * dpi
            PageHeight = (ViewerObject.Width) / A4_Width * dpi
        Else
            PageWidth = (ViewerObject.Width) / A4_Width * dpi
            PageHeight = (ViewerObject.Height) / A4_Width * dpi
        End If

        Dim PreviewMaxHeight As Integer = ((ViewerObjectSize.Height) - ((PageHeight) * m_PagesV)) / 2
        Dim PreviewMaxHeightM As Integer = ((ViewerObjectSize.Height) - ((PageHeight) * m_PagesV)) / 2

        Dim PreviewMaxWidth As Integer = ((ViewerObjectSize.Width) - ((PageWidth) * m_PagesH)) / 2
        Dim PreviewMaxWidthM As Integer = ((ViewerObjectSize.Width) - ((PageWidth) * m_PagesH)) / 2

        ' Flips m_ShowAllPages together with the layout, so the ShowOnePage and ShowAllPages menu
        ' items and later clicks stay in step.
        If (m_ShowAllPages) Then
            m_Viewer.Columns = 1
            m_Viewer.Rows = 1
            m_ShowAllPages = False
        Else
            m_Viewer.Columns = m_PagesH
            m_Viewer.Rows = m_PagesV
            m_ShowAllPages = True


        End If

    End Sub
    ''' <summary>
    ''' Holds layout data for one page: the element indexes placed on it, its grid column and row,
    ''' and its start and end points; it has no behaviour of its own.
    ''' </summary>
    Public Class Page
        Public ElementIndex As New ArrayList
        Public Column As Integer
        Public Row As Integer
        Public StartPos As Point
        Public EndPos As Point
    End Class
End Class
End Namespace
