' Hosts an ActiveReports WinForms viewer inside a business-item window and drives it from the host
' toolbar: page navigation, zoom and view modes, find, copy, print, export and e-mail. The report
' comes from the ReportEngine assigned through the ReportEngine property. OnCreate defines the
' menu items, OnLayout binds the engine's document into the placeholder control, OnLayoutComplete
' builds the sub-report toolbar, and OnFillToolBar places the items. Toolbar clicks arrive in
' OnMenuItemClickInternal, which dispatches on the item key, including prefixed keys for
' sub-report groups, filters and export formats. Rebuilds go through RecalculateReport, which
' creates a fresh report binder carrying the current date range, selected filters and sub-report
' visibility. For dataset-oriented reports the engine maps business item IDs to positions 1..n,
' and the viewer steps through, prints, saves or mails them by reopening each item in turn and
' then restoring the original.
Imports System.Drawing.Text
Imports OblaTec.BusinessSuite.Reports.ActiveReport.Reports.ReportBase

Namespace Reports.ActiveReport
    Public Class Viewer
        Inherits BW2Browser.BusinessObjects.BusinessItem

        ''' <summary>
        ''' Width limit for sub-report option button captions, compared in GetTruncatedCaption with
        ''' the MeasureString width of an 8-point caption; wider captions are cut to fit and get an
        ''' ellipsis.
        ''' </summary>
        Private Const TB_OPTBUTTON_CAPTIONKEY_MAXLENGTH As Single = 60
        ''' <summary>
        ''' Business item this viewer opened itself through ResetBItem or ReOpenBItem; it is closed
        ''' when replaced and on dispose.
        ''' </summary>
        Private m_currentBI As BW2Browser.BusinessObjects.BusinessItem = Nothing
        ''' <summary>
        ''' Window caption used until an engine is assigned; OnLayout overwrites it with the
        ''' engine's report name.
        ''' </summary>
        Private m_ReportName As String = "ActiveReport"
        Private m_ReportEngine As ReportEngine
        ''' <summary>
        ''' Declared WithEvents so the table of contents selection handler at the end of the class
        ''' can refresh the page counter.
        ''' </summary>
        Private WithEvents m_Viewer As GrapeCity.ActiveReports.Viewer.Win.Viewer
        Private m_ReOpenedItem As Boolean = False
        ''' <summary>
        ''' Toolbar of the wrapper control that hosts the viewer; set in
        ''' ConfigureSubReportsMenuItems and disposed in OnDispose.
        ''' </summary>
        Private m_TB_SubReports As BW2Browser.Controls.ToolBar
        ''' <summary>
        ''' Option key to an ArrayList of the SubReportInfos in that option group; cleared and
        ''' rebuilt on each ConfigureSubReportsMenuItems call and read when a group button opens its
        ''' popup.
        ''' </summary>
        Private m_SubReportsOptionGroupsMItems As New Hashtable
        Private m_SubReportsVisibilitySecurity As New Hashtable
        ''' <summary>
        ''' Sub-report name to a visibility Boolean chosen through the sub-report toolbar;
        ''' LoadSubReportsVisibilityUser pushes it into a report binder, and
        ''' RecalculateAndShowReport replaces it with an empty table after each rebuild.
        ''' </summary>
        Private m_SubReportsVisibilityUser As New Hashtable
        ''' <summary>
        ''' Filter button full key to a Hashtable of SubReportFilter objects, keyed by filter item
        ''' full key, as returned by SubReportInfos.GetFilters.
        ''' </summary>
        Private m_SubReportFilters As New Hashtable
        ''' <summary>
        ''' Currently selected filters, keyed by the checked menu item's full key; this same
        ''' Hashtable object is handed to the engine on each rebuild after layout.
        ''' </summary>
        Private m_SelectedSubReportFilters As New Hashtable
        ''' <summary>
        ''' Default range is the current calendar year, 1 January to 31 December; GetRestrictions
        ''' may replace it with dates the report brings along.
        ''' </summary>
        Private m_DateFrom As Date = New Date(Date.Now.Year, 1, 1)
        Private m_DateUntil As Date = New Date(Date.Now.Year, 12, 31)
        ''' <summary>
        ''' Named format passed to Format for the date picker captions.
        ''' </summary>
        Private m_DateFormat As String = "Short Date"
        ''' <summary>
        ''' Set once the user picks a date; from then on GetRestrictions writes the picker dates
        ''' into the report instead of adopting the report's own.
        ''' </summary>
        Private m_IgnoreReportDateRestrictions As Boolean = False
        ''' <summary>
        ''' Stays False until OnLayoutComplete has run; RecalculateReport applies filters and
        ''' sub-report visibility only after that.
        ''' </summary>
        Private m_LayoutCompleted As Boolean = False
        ''' <summary>
        ''' Localized page prefix such as "Page ", set in ConfigureViewerMenuItems; UpdatePageCount
        ''' appends "current/total".
        ''' </summary>
        Private m_CurrentPageCaption As String = ""
        ''' <summary>
        ''' Localized report prefix for the dataset item counter; set only when OnFillToolBar places
        ''' that counter.
        ''' </summary>
        Private m_BOCaption As String = ""

        Private m_CurrentReportItemID As Int64
        Private m_SP As Reports.SpecialSettings

#Region "Base Class Members"

        ''' <summary>
        ''' Builds the viewer control and the menu item definitions; the host toolbar is filled
        ''' later in OnFillToolBar from these items.
        ''' </summary>
        Protected Overrides Sub OnCreate()
            MyBase.OnCreate()

            Me.m_Viewer = New GrapeCity.ActiveReports.Viewer.Win.Viewer
            Me.m_Viewer.Name = "Viewer"
            Me.m_Viewer.BackColor = Me.Application.CurrentStyle.Colors.GetColor("Onlay")
            Me.m_Viewer.Dock = System.Windows.Forms.DockStyle.Fill
            Me.m_Viewer.TabIndex = 0

            Me.m_Viewer.TableOfContents.Text = Me.GetCaptionByKey("TableOfContents")
            Me.m_Viewer.ReportViewer.ViewType = GrapeCity.Viewer.Common.Model.ViewType.Continuous

            ' FirstPage sets 1 and LastPage sets the page count, so pages are counted from 1
            ' throughout this class.
            Me.m_Viewer.ReportViewer.CurrentPage = 0

            ' The viewer's own toolbar is hidden; the same commands are offered through the host
            ' toolbar items defined below.
            Me.m_Viewer.Toolbar.ToolStrip.Visible = False

            ' Viewer Menuitems
            Me.Menus.Add("ARViewerMenuItems", "", "", "")
            ' Container menus for the sub-report toolbar and the filter buttons;
            ' ConfigureSubReportsMenuItems and ConfigureSubReportFiltersMenuItems look them up by
            ' these keys.
            Me.Menus.Add("ARViewerSubReportsMenuItems", "", "", "")
            Me.Menus.Add("ARViewerSubReportsFiltersMenuItems", "", "", "")
            ' Must run after ARViewerMenuItems has been added, since it fetches that menu by key.
            Me.ConfigureViewerMenuItems()

        End Sub

        Protected Overrides Sub OnDispose()
            MyBase.OnDispose()
            ' On Error Resume Next lets each later cleanup step run even when disposing the viewer
            ' or the report throws; it does not cover MyBase.OnDispose, which runs first.
            On Error Resume Next


            Me.m_Viewer.Dispose()
            Me.m_Viewer = Nothing

            ' The engine's report is disposed, while the engine reference itself is only dropped.
            If Not Me.m_ReportEngine Is Nothing Then
                Me.m_ReportEngine.DisposeReport()
                Me.m_ReportEngine = Nothing
            End If
            If Not Me.m_TB_SubReports Is Nothing Then
                Me.m_TB_SubReports.Dispose()
                Me.m_TB_SubReports = Nothing
            End If
            ' Only the item tracked in m_currentBI is closed here.
            If Not Me.m_currentBI Is Nothing Then
                Me.m_currentBI.Close()
            End If
            Me.m_currentBI = Nothing
        End Sub

        Protected Overrides Sub OnLayout()
            MyBase.OnLayout()
            ' Without an engine only the caption is set; the viewer stays unbound and the
            ' placeholder control is not replaced.
            If Me.m_ReportEngine Is Nothing Then
                'DisplayTitle
                Me.Host.CurrentCaption = Me.m_ReportName
                Return
            End If
            Me.m_ReportName = Me.m_ReportEngine.ReportName
            'DisplayTitle
            Me.Host.CurrentCaption = Me.m_ReportName
            If Not Me.m_ReportEngine.ActiveReportDataBinder Is Nothing Then
                ' GetRestrictions works on the data binder's Hashtable in place when it is not
                ' Nothing, syncing the date fields and pickers with it; the returned table is
                ' discarded here.
                Me.GetRestrictions(Me.m_ReportEngine.ActiveReportDataBinder.Restrictions)
            End If

            ' Assumes the engine already holds a document; the cast to ARDocument exposes the
            ' ActiveReports SectionDocument the viewer displays.
            Me.m_Viewer.Document = CType(Me.m_ReportEngine.Document, ARDocument).InnerDocument

            'convert selector to viewerControl
            CType(Me.Host.Control("ReportViewerControl"), BW2Browser.Controls.AnyWindowsControl).SetControl(Me.m_Viewer)

        End Sub

        Protected Overrides Sub OnLayoutComplete()
            MyBase.OnLayoutComplete()

            Try
                If Me.m_ReportEngine Is Nothing Then
                    Return
                End If
                ' Dataset-oriented reports start on the item at position 1, so the first layout
                ' rebuilds the report for that item even when there is a single ID.
                If Me.m_ReportEngine.Orientation = ReportEngine.ReportOrientation.Dataset AndAlso Me.ReportEngine.DatasetOrientedIDs.Count > 0 Then
                    Me.ResetBItem(1)
                    Me.RecalculateAndShowReport()
                End If

                ' Runs after the possible rebuild so the sub-report toolbar reflects the binder
                ' the report now uses.
                Me.ConfigureSubReportsMenuItems()

            Finally
                ' Set in Finally so it also happens on the early Return without an engine or when
                ' a step throws; later rebuilds then pass filters and visibility to the new
                ' binder.
                Me.m_LayoutCompleted = True
            End Try
        End Sub

        ''' <summary>
        ''' Must be assigned before layout; OnFillToolBar and UpdateItemCount dereference it without
        ''' a Nothing check.
        ''' </summary>
        Public Property ReportEngine() As ReportEngine
            Get
                Return Me.m_ReportEngine
            End Get
            Set(ByVal value As ReportEngine)
                Me.m_ReportEngine = value
            End Set
        End Property

        ''' <summary>
        ''' Nothing until ConfigureSubReportsMenuItems finds sub-reports and takes the toolbar from
        ''' the wrapper control.
        ''' </summary>
        Public ReadOnly Property SubReportsToolbar() As BW2Browser.Controls.ToolBar
            Get
                Return Me.m_TB_SubReports
            End Get
        End Property

        ''' <summary>
        ''' Defines the viewer's command items once in ARViewerMenuItems; OnFillToolBar later
        ''' fetches them by key straight from Me.Menus and decides which appear.
        ''' </summary>
        Private Sub ConfigureViewerMenuItems()
            Dim MItem As BW2Browser.Tools.MenuItem = Me.Menus("ARViewerMenuItems")
            MItem.Add("PreviousItem", "PreviousItem", "navigate-back", "R_PreviousReport")
            MItem.Add("NextItem", "NextItem", "navigate-forward", "R_NextReport")
            MItem.Add("TableOfContents", "TableOfContents", "document_map", "TableOfContents")
            MItem.Add("FindInReport", "Find", "find", "Find")
            MItem.Add("PrintReport", "", "print", "Print")
            MItem.Add("PrintAllReports", "", "printAll", "R_PrintAll")
            MItem.Add("CopyReport", "Copy", "copy", "Copy")
            MItem.AddMenuButton("SaveAllReportsAs", "SaveAllReportsAs", "diskall")
            MItem.AddMenuButton("SaveReportAs", "SaveReportAs", "disk")
            MItem.Add("SinglePageView", "SinglePageView", "page_single", "SinglePageView")
            MItem.Add("ContinuousScrollView", "ContinuousScrollView", "ContinuousScrollView", "ContinuousScrollView")
            Me.AddDropDownButton_MultiplePageView(MItem)
            MItem.Add("ZoomOut", "ZoomOut", "zoom_minus", "ZoomOut")
            ' Editable zoom box; its text is parsed back in the ShowSelectZoom click case.
            MItem.AddInput("ShowSelectZoom", 50, "100 %", "", "")
            MItem.Add("ZoomIn", "ZoomIn", "zoom_plus", "ZoomIn")
            Me.m_CurrentPageCaption = Me.GetCaptionByKey("Page") & " "
            MItem.Add("FirstPage", "FirstPage", "first", "FirstPage")
            MItem.Add("PreviousPage", "PreviousPage", "navigate-back", "PreviousPage")
            ' Editable page box showing for example "Page 1/1"; UpdatePageCount rewrites it and
            ' the ShowSelectPage case reads a typed number back.
            MItem.AddInput("ShowSelectPage", 80, Me.m_CurrentPageCaption & "1/1", "", "")
            MItem.Add("NextPage", "NextPage", "navigate-forward", "NextPage")
            MItem.Add("LastPage", "LastPage", "last", "LastPage")
            ' Pickers start from the current-year range; OnFillToolBar and UpdateDateRestrictions
            ' resync them later.
            MItem.AddDatePicker("Date_Picker_From", Format(Me.m_DateFrom, Me.m_DateFormat), 80)
            MItem.AddDatePicker("Date_Picker_Until", Format(Me.m_DateUntil, Me.m_DateFormat), 80)
            MItem.Add("RefreshReport", "", "refresh", "RefreshReport")
            MItem.Add("SendAsEmailAttachment", "SendAsEmailAttachment", "email_forward", "SendAsEmailAttachment")
            MItem.Add("SendAllAsEmailAttachment", "SendAllAsEmailAttachment", "email_forward_all", "SendAllAsEmailAttachment")
        End Sub

        ''' <summary>
        ''' Page-count choices live in their own DDBMultiplePageView menu and become the drop-down
        ''' list, with 2Pages as the initially selected entry; the click handler maps the selected
        ''' key to rows and columns.
        ''' </summary>
        Private Sub AddDropDownButton_MultiplePageView(ByVal MItem As BW2Browser.Tools.MenuItem)
            Dim MItem_Pages As BW2Browser.Tools.MenuItem = Me.Menus.Add("DDBMultiplePageView", "", "", "")
            Dim PagesCaption As String = Me.GetCaptionByKey("Pages")
            MItem_Pages.Add("2Pages", "2 " & PagesCaption)
            MItem_Pages.Add("3Pages", "3 " & PagesCaption)
            MItem_Pages.Add("4Pages", "4 " & PagesCaption)
            MItem_Pages.Add("5Pages", "5 " & PagesCaption)
            MItem_Pages.Add("6Pages", "6 " & PagesCaption)
            Dim PageItems() As BW2Browser.Tools.MenuItem = MItem_Pages.GetChildren
            MItem.AddDropDownButton("MultiplePageView", PageItems, "MultiplePageView", PageItems(0), "page_multiple")
        End Sub

        ''' <summary>
        ''' Rebuilds the SaveAsItems popup on each click, clearing it if it already exists, and
        ''' shows it under the clicked toolbar button. Errors are logged rather than raised.
        ''' </summary>
        Private Function ShowSaveAsMenuBar(ByVal MItem As BW2Browser.Tools.MenuButtonMenuItem, ByVal ForAll As Boolean) As BW2Browser.Tools.MenuItem
            Try
                Dim MItem_SaveAs As BW2Browser.Tools.MenuItem = Nothing
                If Me.Menus.KeyExists("SaveAsItems") Then
                    MItem_SaveAs = Me.Menus("SaveAsItems")
                    MItem_SaveAs.Clear()
                Else
                    MItem_SaveAs = Me.Menus.Add("SaveAsItems", "SaveAsItems", "", "")
                End If

                Dim MItem_ToDisk As BW2Browser.Tools.MenuItem = MItem_SaveAs.Add("ToDisk", "SaveReportToDisk", "disk", "")
                ' Keys take the form SaveAsItem:ToDisk:<flag>:<index>; CInt(True) is -1 in Visual
                ' Basic, so the second format for all reports becomes SaveAsItem:ToDisk:-1:1,
                ' which HandleSaveAsClick splits and reads back with CBool.
                Me.ConfigureSaveAsMenuItems(MItem_ToDisk, "SaveAsItem:ToDisk:" & CInt(ForAll) & ":")

                Try
                    ' Places the popup at the button on the host toolbar; an empty point or an
                    ' exception falls back to the overload without a position.
                    Dim StartingPoint As System.Drawing.Point = Me.Host.ToolBar.GetContextMenuStartingPoint(0, MItem.Key)
                    If StartingPoint.IsEmpty Then
                        MItem.ShowPopUp(MItem_SaveAs)
                    Else
                        MItem.ShowPopUp(MItem_SaveAs, StartingPoint)
                    End If
                Catch exPopUp As Exception
                    MItem.ShowPopUp(MItem_SaveAs)
                End Try
            Catch ex As Exception
                Me.Portal.Trace.Log(ex, Me)
            End Try
        End Function

        ''' <summary>
        ''' The appended digit is later cast directly to ReportSaveType in HandleSaveAsClick, so
        ''' reordering these lines changes which export a label triggers.
        ''' </summary>
        Private Sub ConfigureSaveAsMenuItems(ByVal Mitem As BW2Browser.Tools.MenuItem, ByVal Prefix As String)
            Mitem.Add(Prefix & "0", "HTML Format (HTML)", ".html", "")
            Mitem.Add(Prefix & "1", "Portable Document Format (PDF)", ".pdf", "")
            Mitem.Add(Prefix & "2", "Rich Text Format (RTF)", ".rtf", "")
            Mitem.Add(Prefix & "3", "TIFF Format (TIF)", ".tif", "")
            Mitem.Add(Prefix & "4", "Text Format (TXT)", ".txt", "")
            Mitem.Add(Prefix & "5", "Microsoft Excel (XLSX)", ".xlsx", "")
            Mitem.Add(Prefix & "6", "Digitally signed PDF", ".pdf", "")
        End Sub

        ''' <summary>
        ''' Shows the children of a menu item as a popup sorted by name, at the item's toolbar
        ''' position, or at the mouse cursor when that point is empty or cannot be obtained; nothing
        ''' is shown without children.
        ''' </summary>
        Private Sub ShowMenuBar(ByVal MItem As BW2Browser.Tools.MenuItem)
            Dim MenuItems() As BW2Browser.Tools.MenuItem = MItem.GetChildren
            If Not MenuItems Is Nothing AndAlso MenuItems.GetUpperBound(0) >= 0 Then
                ' Sorting is skipped for a single entry.
                If MenuItems.GetUpperBound(0) > 0 Then
                    System.Array.Sort(MenuItems, New BW2Browser.Tools.MenuItemCompareByName)
                End If
                Try
                    Dim StartingPoint As System.Drawing.Point = Me.Host.ToolBar.GetContextMenuStartingPoint(0, MItem.Key)
                    If StartingPoint.IsEmpty Then
                        MItem.ShowPopUp(MenuItems, System.Windows.Forms.Cursor.Position)
                    Else
                        MItem.ShowPopUp(MenuItems, StartingPoint)
                    End If
                Catch
                    MItem.ShowPopUp(MenuItems, System.Windows.Forms.Cursor.Position)
                End Try
            End If
        End Sub

        ''' <summary>
        ''' Places the predefined items on the host toolbar in display order; dataset items, date
        ''' pickers and filter buttons are added only when their conditions hold.
        ''' </summary>
        Protected Overrides Sub OnFillToolBar()
            MyBase.OnFillToolBar()
            Me.Host.ToolBar.Add(Me.Menus("TableOfContents"), False)
            Me.Host.ToolBar.Add(Me.Menus("FindInReport"), False)
            Me.Host.ToolBar.AddSeparator()

            ' Item stepping, print-all and send-all appear only with more than one dataset ID;
            ' with exactly one, OnLayoutComplete still rebuilds for that item but no stepping is
            ' offered.
            Dim UseDatasetOrientedVersion As Boolean = Me.m_ReportEngine.Orientation = ReportEngine.ReportOrientation.Dataset AndAlso Me.ReportEngine.DatasetOrientedIDs.Count > 1
            If UseDatasetOrientedVersion Then
                Me.m_CurrentReportItemID = Me.ReportEngine.BusinessItem.ID

                Me.Host.ToolBar.Add(Me.Menus("PreviousItem"), False)
                Me.m_BOCaption = Me.GetCaptionByKey("R_Report") & " "
                ' Counter text such as "Report 1/1" is replaced by UpdateItemCount.
                Me.Host.ToolBar.Add("CurrentItem", 20, Me.m_BOCaption & "1/1", "", 0)
                Me.Host.ToolBar.Add(Me.Menus("NextItem"), False)
            End If
            If UseDatasetOrientedVersion Then
                Me.Host.ToolBar.AddSeparator()
                Me.Host.ToolBar.Add(Me.Menus("PrintAllReports"), False)
            End If
            Me.Host.ToolBar.Add(Me.Menus("PrintReport"), False)
            Me.Host.ToolBar.AddSeparator()
            Me.Host.ToolBar.Add(Me.Menus("CopyReport"), False)
            Me.Host.ToolBar.AddSeparator()
            Me.Host.ToolBar.Add(Me.Menus("SaveReportAs"), False)
            Me.Host.ToolBar.AddSeparator()
            If UseDatasetOrientedVersion Then
                Me.Host.ToolBar.Add(Me.Menus("SendAllAsEmailAttachment"), False)
            End If
            Me.Host.ToolBar.Add(Me.Menus("SendAsEmailAttachment"), False)
            Me.Host.ToolBar.AddSeparator()
            Me.Host.ToolBar.Add(Me.Menus("SinglePageView"), False)
            Me.Host.ToolBar.Add(Me.Menus("ContinuousScrollView"), False)
            Me.Host.ToolBar.Add(Me.Menus("MultiplePageView"), False)
            Me.Host.ToolBar.Add(Me.Menus("ZoomOut"), False)
            Me.Host.ToolBar.Add(Me.Menus("ShowSelectZoom"), False)
            Me.Host.ToolBar.Add(Me.Menus("ZoomIn"), False)

            Me.Host.ToolBar.AddSeparator()

            Me.Host.ToolBar.Add(Me.Menus("FirstPage"), False)
            Me.Host.ToolBar.Add(Me.Menus("PreviousPage"), False)
            Me.Host.ToolBar.Add(Me.Menus("ShowSelectPage"), False)
            Me.Host.ToolBar.Add(Me.Menus("NextPage"), False)
            Me.Host.ToolBar.Add(Me.Menus("LastPage"), False)

            Me.Host.ToolBar.AddSeparator()

            ' Date pickers appear only when the report's special settings mark the page header
            ' date filter visible; before placement they are synced with the current range.
            If CBool(Me.m_ReportEngine.ActiveReportReportBinder.SpecialSettings.GetAdditionalPropertyValue("PageHeader", "DateFilterVisible")) Then

                Dim DPM_From As BW2Browser.Tools.DatePickerMenuItem = CType(Me.Menus("Date_Picker_From"), BW2Browser.Tools.DatePickerMenuItem)
                Dim DPM_Until As BW2Browser.Tools.DatePickerMenuItem = CType(Me.Menus("Date_Picker_Until"), BW2Browser.Tools.DatePickerMenuItem)


                DPM_From.SelectedDate = Me.m_DateFrom
                DPM_Until.SelectedDate = Me.m_DateUntil

                Me.Host.ToolBar.Add("DateFromText", 20, "R_From", "", 0)
                Me.Host.ToolBar.Add(DPM_From, True)
                Me.Host.ToolBar.Add("DateUntilText", 20, "R_To", "", 0)
                Me.Host.ToolBar.Add(DPM_Until, True)

                Me.Host.ToolBar.AddSeparator()

            End If

            ' Adds one menu button per filter group; it depends on m_SubReportFilters, which
            ' ConfigureSubReportsMenuItems fills, so nothing is added while that table is still
            ' empty.
            Call ConfigureSubReportFiltersMenuItems()

            Me.Host.ToolBar.Add(Me.Menus("RefreshReport"), True)

            ' Refreshes captions and enabled states now that the controls exist; each update first
            ' checks that its control is on the toolbar.
            Me.UpdateZoomCaption()
            Me.UpdatePageCount()
            Me.UpdateItemCount()

        End Sub

        ''' <summary>
        ''' Only left clicks are handled. The document is read up front; it is Nothing after a
        ''' failed rebuild disposed the report.
        ''' </summary>
        Protected Overrides Sub OnMenuItemClickInternal(ByVal sender As OblaTec.BW2Browser.Tools.MenuItem, ByVal Button As System.Windows.Forms.MouseButtons)
            If Button = System.Windows.Forms.MouseButtons.Left Then

                Dim doc As GrapeCity.ActiveReports.Document.SectionDocument = Nothing
                If Not Me.m_ReportEngine Is Nothing AndAlso Not Me.m_ReportEngine.Document Is Nothing Then
                    doc = CType(Me.m_ReportEngine.Document, ARDocument).InnerDocument
                End If

                Select Case sender.Key
                    ' Picking a date only stores it and marks report dates as overridden; the next
                    ' rebuild, such as RefreshReport, applies it through GetRestrictions. An
                    ' inverted range moves the other end, e.g. From set to 1 July with Until at 30
                    ' June moves Until to 1 July, and both pickers are resynced.
                    Case "Date_Picker_From" ' From
                        Me.m_DateFrom = CType(sender, OblaTec.BW2Browser.Tools.DatePickerMenuItem).SelectedDate
                        sender.CurrentCaption = Format(Me.m_DateFrom, Me.m_DateFormat)
                        Me.m_IgnoreReportDateRestrictions = True
                        If Me.m_DateUntil < Me.m_DateFrom Then
                            Me.m_DateUntil = Me.m_DateFrom
                            Me.UpdateDateRestrictions()
                        End If
                    ' Mirror case: an Until date before From pulls From back to the same date.
                    Case "Date_Picker_Until"    ' Until
                        Me.m_DateUntil = CType(sender, OblaTec.BW2Browser.Tools.DatePickerMenuItem).SelectedDate
                        sender.CurrentCaption = Format(Me.m_DateUntil, Me.m_DateFormat)
                        Me.m_IgnoreReportDateRestrictions = True
                        If Me.m_DateUntil < Me.m_DateFrom Then
                            Me.m_DateFrom = Me.m_DateUntil
                            Me.UpdateDateRestrictions()
                        End If
                    Case "TableOfContents"
                        Me.m_Viewer.TableOfContents.Visible = Not Me.m_Viewer.TableOfContents.Visible
                    Case "CopyReport"
                        Me.m_Viewer.Document.CopyToClipboard(0, Me.m_Viewer.Document.Pages.Count)

                    ' Both save buttons open the same popup; the flag only changes the keys of the
                    ' format items so a later click knows whether to save every dataset item.
                    Case "SaveReportAs"
                        Me.ShowSaveAsMenuBar(CType(sender, BW2Browser.Tools.MenuButtonMenuItem), False)
                    Case "SaveAllReportsAs"
                        Me.ShowSaveAsMenuBar(CType(sender, BW2Browser.Tools.MenuButtonMenuItem), True)
                    Case "PrintReport"
                        Me.m_ReportEngine.PrintReport(True)

                    Case "PrintAllReports"
                        Me.PrintAllReports()
                    Case "FindInReport"
                        m_Viewer.ShowFindDialog()
                    Case "SinglePageView"
                        Me.m_Viewer.ReportViewer.ViewType = GrapeCity.Viewer.Common.Model.ViewType.Single
                        Me.m_Viewer.ReportViewer.Zoom = 1
                        Me.UpdateZoomCaption()
                        Me.m_Viewer.Focus()
                    Case "ContinuousScrollView"
                        Me.m_Viewer.ReportViewer.ViewType = GrapeCity.Viewer.Common.Model.ViewType.Continuous
                        Me.m_Viewer.ReportViewer.Zoom = 1
                        Me.UpdateZoomCaption()
                        Me.m_Viewer.Focus()
                    Case "MultiplePageView"
                        Dim NewRows As Integer
                        Dim NewCols As Integer
                        Try
                            ' The view is held at Single while rows and columns change; Finally
                            ' switches to Multiple and refreshes the zoom box, also when an
                            ' unknown key exits the Sub.
                            Me.m_Viewer.ReportViewer.ViewType = GrapeCity.Viewer.Common.Model.ViewType.Single

                            ' Selected entry to grid, e.g. 4Pages gives 2 rows by 2 columns and
                            ' 3Pages 1 row by 3 columns.
                            Select Case CType(sender, BW2Browser.Tools.DropDownButtonMenuItem).SelectedItem.Key
                                Case "2Pages"
                                    NewRows = 1
                                    NewCols = 2

                                Case "3Pages"
                                    NewRows = 1
                                    NewCols = 3
                                Case "4Pages"
                                    NewRows = 2
                                    NewCols = 2
                                Case "5Pages"
                                    NewRows = 2
                                    NewCols = 3
                                Case "6Pages"
                                    NewRows = 2
                                    NewCols = 3
                                Case Else
                                    Exit Sub
                            End Select

                            Me.m_Viewer.ReportViewer.MultiplePageCols = NewCols
                            Me.m_Viewer.ReportViewer.MultiplePageRows = NewRows
                        Finally
                            Me.m_Viewer.ReportViewer.ViewType = GrapeCity.Viewer.Common.Model.ViewType.Multiple
                            Me.UpdateZoomCaption()
                        End Try

                    Case "ZoomOut"
                        ' Steps zoom down by 0.1, rounded through Decimal to two places, e.g. 1.0
                        ' becomes 0.9; at 0.1 the result is 0, which fails the check, so zoom
                        ' never drops to zero or below.
                        Dim z As Single = Convert.ToSingle(Decimal.Round(CType(Me.m_Viewer.ReportViewer.Zoom - 0.1, [Decimal]), 2))
                        If z > 0 Then
                            Me.m_Viewer.ReportViewer.Zoom = z

                            Me.UpdateZoomCaption()
                        End If
                    Case "ZoomIn"
                        ' Same step upward, with no upper bound here, unlike the typed zoom, which
                        ' accepts at most 800 %.
                        Dim z As Single = Convert.ToSingle(Decimal.Round(CType(Me.m_Viewer.ReportViewer.Zoom + 0.1, [Decimal]), 2))
                        If z > 0 Then
                            Me.m_Viewer.ReportViewer.Zoom = z

                            Me.UpdateZoomCaption()
                        End If
                    Case "ShowSelectZoom"
                        ' The typed text loses its " %" suffix before parsing, so "150 %" or "150"
                        ' gives zoom 1.5; values outside 1 to 800 are ignored, and valid ones are
                        ' rewritten in the "# %" form by UpdateZoomCaption.
                        If IsNumeric(Replace(CType(sender, BW2Browser.Tools.InputMenuItem).Text, " %", "", 1, -1, CompareMethod.Text)) Then
                            Dim z As Integer = CInt(Replace(CType(sender, BW2Browser.Tools.InputMenuItem).Text, " %", "", 1, -1, CompareMethod.Text))
                            If z > 0 AndAlso z <= 800 Then
                                Me.m_Viewer.ReportViewer.Zoom = CSng(z / 100)

                                Me.UpdateZoomCaption()
                            End If
                        End If

                    Case "FirstPage"
                        Me.m_Viewer.ReportViewer.CurrentPage = 1
                        Me.UpdatePageCount()
                    Case "PreviousPage"
                        ' Stops at page 1; a click on page 1 computes 0 and leaves the page
                        ' unchanged.
                        Dim Page As Integer = Me.m_Viewer.ReportViewer.CurrentPage - 1
                        If Page > 0 Then
                            Me.m_Viewer.ReportViewer.CurrentPage = Page
                            Me.UpdatePageCount()
                        End If
                    Case "ShowSelectPage"
                        If IsNumeric(CType(sender, BW2Browser.Tools.InputMenuItem).Text) Then
                            Dim Page As Integer = CInt(CType(sender, BW2Browser.Tools.InputMenuItem).Text)
                            ' Typed page numbers are clamped, e.g. 0 or -3 goes to page 1 and 9 in
                            ' a 5-page document goes to page 5.
                            If Page <= 0 Then
                                Me.m_Viewer.ReportViewer.CurrentPage = 1
                            ElseIf Page > doc.Pages.Count Then
                                Me.m_Viewer.ReportViewer.CurrentPage = doc.Pages.Count
                            Else
                                Me.m_Viewer.ReportViewer.CurrentPage = Page
                            End If
                            Me.UpdatePageCount()
                        End If
                    Case "NextPage"
                        Dim Page As Integer = Me.m_Viewer.ReportViewer.CurrentPage + 1
                        ' Stops at the last page of the engine's document.
                        If Page <= doc.Pages.Count Then
                            Me.m_Viewer.ReportViewer.CurrentPage = Page
                            Me.UpdatePageCount()
                        End If
                    Case "LastPage"
                        Me.m_Viewer.ReportViewer.CurrentPage = doc.Pages.Count
                        Me.UpdatePageCount()

                    Case "PreviousItem"
                        ' DatasetOrientedIDs maps a business item ID to its 1-based position; an
                        ' ID missing from the map counts as position 1, and the result is kept at
                        ' least 1, so Previous on the first item rebuilds that same item.
                        Dim ItemID As Int64 = Me.ReportEngine.BusinessItem.ID
                        Dim ItemNr As Integer = 0

                        If Me.m_ReportEngine.DatasetOrientedIDs.ContainsKey(ItemID) Then
                            ItemNr = CInt(Me.m_ReportEngine.DatasetOrientedIDs(ItemID))
                        Else
                            ItemNr = 1
                        End If

                        ItemNr -= 1

                        If ItemNr < 1 Then
                            ItemNr = 1
                        End If

                        Me.ResetBItem(ItemNr)

                        Me.RecalculateAndShowReport()

                    Case "NextItem"
                        Dim ItemID As Int64 = Me.ReportEngine.BusinessItem.ID
                        Dim ItemNr As Integer = 0

                        ' Clamped to the number of IDs, e.g. with 3 IDs Next on position 3 stays
                        ' at 3 and rebuilds it.
                        If Me.m_ReportEngine.DatasetOrientedIDs.ContainsKey(ItemID) Then
                            ItemNr = CInt(Me.m_ReportEngine.DatasetOrientedIDs(ItemID))
                        Else
                            ItemNr = 1
                        End If

                        ItemNr += 1

                        If ItemNr > Me.m_ReportEngine.DatasetOrientedIDs.Count Then
                            ItemNr = Me.m_ReportEngine.DatasetOrientedIDs.Count
                        End If

                        Me.ResetBItem(ItemNr)

                        Me.RecalculateAndShowReport()

                    Case "RefreshReport"
                        ' Rebuilds with the current date range, filters and sub-report visibility.
                        Me.RecalculateAndShowReport()

                    Case "SendAsEmailAttachment"
                        ' The script opens a transaction that commits when executed and is handed
                        ' to SendAsEmailAttachment together with the engine.
                        Dim PortalDBScript As BW2Browser.Database.DBScript = Me.Portal.CreateDBScript
                        PortalDBScript.AddBeginTransaction()
                        PortalDBScript.AddCommitAllTransactionsOnExecute()

                        DefinitionBase.SendAsEmailAttachment(PortalDBScript, Me.ReportEngine, Me.Portal, False)

                    Case "SendAllAsEmailAttachment"
                        ' One script collects the mail for every dataset item and is executed once
                        ' after the loop; a cancel leaves the Sub before Execute, so the queued
                        ' entries are not run.
                        Dim PortalDBScript As BW2Browser.Database.DBScript = Me.Portal.CreateDBScript
                        PortalDBScript.AddBeginTransaction()
                        PortalDBScript.AddCommitAllTransactionsOnExecute()

                        Dim OrgBI As BW2Browser.BusinessObjects.BusinessItem = Nothing

                        Try
                            Me.Application.Hourglass()
                            OrgBI = Me.ReportEngine.BusinessItem

                            ' Each item is opened, rebuilt and mailed in turn; DoEvents lets a
                            ' cancel request register before Cancelled is checked.
                            Me.ResetBItem(1)
                            Me.RecalculateReport()
                            DefinitionBase.SendAsEmailAttachment(PortalDBScript, Me.ReportEngine, Me.Portal, True)
                            Me.ReportEngine.Portal.Application.DoEvents(True)
                            If Me.ReportEngine.Cancelled Then Exit Sub
                            For i As Integer = 2 To Me.ReportEngine.DatasetOrientedIDs.Count
                                Me.ResetBItem(i)
                                Me.RecalculateReport()
                                DefinitionBase.SendAsEmailAttachment(PortalDBScript, Me.ReportEngine, Me.Portal, True)
                                Me.ReportEngine.Portal.Application.DoEvents(True)
                                If Me.ReportEngine.Cancelled Then Exit Sub
                            Next

                        Finally
                            ' Finally also runs after a cancel: the last opened item is closed,
                            ' the original item is put back into the engine and then closed, so
                            ' the next rebuild reopens it through ReOpenBItem.
                            If Not Me.m_ReportEngine.BusinessItem Is Nothing Then
                                Me.m_ReportEngine.BusinessItem.Close()
                            End If

                            Me.ReportEngine.BusinessItem = OrgBI
                            OrgBI.Close()

                            Me.Application.EndHourglass()
                        End Try

                        PortalDBScript.Execute()

                    Case Else
                        ' Prefixed keys route sub-report, filter, export and custom filter items;
                        ' OG_IsEnabled_ must be tested before OG_ because it shares that prefix.
                        If sender.Key.StartsWith("OG_IsEnabled_") Then
                            ' SubReports toolbar part
                            Me.FindSubReportsVisibility(sender)

                        ElseIf sender.Key.StartsWith("OG_") Then
                            ' SubReports toolbar part
                            Me.ShowOptionMItemMenuBar(sender)

                        ElseIf sender.Key.StartsWith("OSR_") Then
                            ' SubReports toolbar part
                            Me.FindSubReportsVisibility(sender)

                        ElseIf sender.Key.StartsWith("SR_") Then
                            ' SubReports toolbar part
                            Me.FindSubReportsVisibility(sender)

                        ElseIf sender.Key.StartsWith("FI_") Then
                            ' Filters in options toolbar part
                            Me.HandleFilterSettings(sender)

                        ElseIf sender.Key.StartsWith("SaveAsItem:") Then
                            Me.HandleSaveAsClick(sender)

                        ElseIf sender.Key.StartsWith("CustomFilter:") Then
                            Me.ShowMenuBar(sender)
                        End If
                End Select
            End If
        End Sub

#End Region

#Region "View Menu Commands"

        ''' <summary>
        ''' Format with "# %" multiplies by 100, so zoom 1.5 shows "150 %"; skipped while hidden or
        ''' before the zoom box is on the toolbar.
        ''' </summary>
        Private Sub UpdateZoomCaption()
            If Me.Visible AndAlso Me.Host.ToolBar.Exists("ShowSelectZoom") Then
                CType(Me.Menus("ShowSelectZoom"), BW2Browser.Tools.InputMenuItem).Text = Format$(Me.m_Viewer.ReportViewer.Zoom, "# %")
            End If
        End Sub

        ''' <summary>
        ''' Refreshes "Page n/m" and the navigation buttons from the viewer's current page and the
        ''' engine document's page count, which counts as 1 when there is no document.
        ''' </summary>
        Private Sub UpdatePageCount()
            Dim doc As GrapeCity.ActiveReports.Document.SectionDocument
            Dim PageCount As Integer = 1
            If Not Me.m_ReportEngine Is Nothing AndAlso Not Me.m_ReportEngine.Document Is Nothing Then
                doc = CType(Me.m_ReportEngine.Document, ARDocument).InnerDocument
                PageCount = doc.Pages.Count

            End If

            Dim Page As Integer = Me.m_Viewer.ReportViewer.CurrentPage
            If Not Me.Host Is Nothing AndAlso Me.Host.ToolBar.Exists("ShowSelectPage") Then
                CType(Me.Menus("ShowSelectPage"), BW2Browser.Tools.InputMenuItem).Text = Me.m_CurrentPageCaption & Page & "/" & PageCount

                ' E.g. page 1 of 1 disables all four buttons, and page 3 of 5 enables all four.
                Me.Host.ToolBar.Item("FirstPage").Enabled = (Page <> 1)
                Me.Host.ToolBar.Item("PreviousPage").Enabled = (Page > 1)
                Me.Host.ToolBar.Item("NextPage").Enabled = (Page < PageCount)
                Me.Host.ToolBar.Item("LastPage").Enabled = (Page <> PageCount)
            End If
        End Sub

        ''' <summary>
        ''' Runs only with more than one dataset ID, matching the controls OnFillToolBar adds; shows
        ''' for example "Report 2/5", disables Previous at position 1 and Next at the last position,
        ''' and shows an ID missing from the map as position 1.
        ''' </summary>
        Private Sub UpdateItemCount()
            If Me.ReportEngine.DatasetOrientedIDs.Count > 1 Then
                Dim ItemCount As Integer = 1
                ' Without a document the total is shown as 1.
                If Not Me.m_ReportEngine Is Nothing AndAlso Not Me.m_ReportEngine.Document Is Nothing Then
                    ItemCount = Me.m_ReportEngine.DatasetOrientedIDs.Count
                End If

                Dim Item As Integer

                Dim ItemID As Int64 = Me.ReportEngine.BusinessItem.ID
                If Me.m_ReportEngine.DatasetOrientedIDs.ContainsKey(ItemID) Then
                    Item = CInt(Me.m_ReportEngine.DatasetOrientedIDs(ItemID))
                Else
                    Item = 1
                End If

                If Not Me.Host Is Nothing AndAlso Me.Host.ToolBar.Exists("CurrentItem") Then
                    Me.Host.ToolBar.Item("CurrentItem").CurrentCaption = Me.m_BOCaption & Item & "/" & ItemCount
                    Me.Host.ToolBar.Item("PreviousItem").Enabled = (Item > 1)
                    Me.Host.ToolBar.Item("NextItem").Enabled = (Item < ItemCount)
                End If
            End If
        End Sub

        ''' <summary>
        ''' Pushes both date fields into the pickers' selected dates and captions; relies on the
        ''' picker items created in OnCreate.
        ''' </summary>
        Private Sub UpdateDateRestrictions()
            Dim DPM As BW2Browser.Tools.DatePickerMenuItem = CType(Me.Menus("Date_Picker_From"), BW2Browser.Tools.DatePickerMenuItem)
            DPM.SelectedDate = Me.m_DateFrom
            DPM.CurrentCaption = Format(Me.m_DateFrom, Me.m_DateFormat)

            DPM = CType(Me.Menus("Date_Picker_Until"), BW2Browser.Tools.DatePickerMenuItem)
            DPM.SelectedDate = Me.m_DateUntil
            DPM.CurrentCaption = Format(Me.m_DateUntil, Me.m_DateFormat)
        End Sub

#End Region

#Region "ConfigureCustomFilterMenuItems"

        ''' <summary>
        '''  Creates the ToolBar with Filters.
        ''' </summary>
        Private Sub ConfigureSubReportFiltersMenuItems()

            ' Each filter group's button is built only once, guarded by KeyExists, but it is added
            ' again to the host toolbar, with a separator, on every fill.
            If Not Me.m_SubReportFilters Is Nothing AndAlso Me.m_SubReportFilters.Count > 0 Then

                Dim MItem_Filters As BW2Browser.Tools.MenuItem = Me.Menus("ARViewerSubReportsFiltersMenuItems")

                Dim enumerat As System.Collections.IEnumerator = Me.m_SubReportFilters.Keys.GetEnumerator
                Do While enumerat.MoveNext

                    Dim FiltersKey As String = CStr(enumerat.Current)
                    ' The second ':'-separated segment of the group key is the option key used as
                    ' the button's caption key, e.g. a key X:Layout gives Layout.
                    Dim OptionKey As String = Split(FiltersKey, ":")(1)
                    Dim Filters As Hashtable = CType(Me.m_SubReportFilters(enumerat.Current), Hashtable)

                    If Not MItem_Filters.KeyExists(FiltersKey) Then

                        Dim MItem_Option As BW2Browser.Tools.MenuItem = MItem_Filters.AddMenuButton(FiltersKey, OptionKey)

                        ' Filters the engine already has selected are pre-checked by their inner
                        ' key, linked to their menu item and registered in
                        ' m_SelectedSubReportFilters under the item's full key; the button caption
                        ' then gets the localized "(Active)" suffix.
                        Dim currentSubReportFilters As Hashtable = Me.ReportEngine.SelectedSubReportFilters
                        Dim bolSubReportFiltersSelected As Boolean = (Not currentSubReportFilters Is Nothing AndAlso currentSubReportFilters.Count > 0)

                        Dim FiltersEnableDisable As Boolean = False
                        Dim enumerator_Filters As System.Collections.IEnumerator = Filters.Keys.GetEnumerator
                        Do While enumerator_Filters.MoveNext
                            Dim SubReportFilterKey As String = CStr(enumerator_Filters.Current)
                            Dim SubReportFilter As SubReportFilter = CType(Filters.Item(enumerator_Filters.Current), SubReportFilter)
                            Dim bolSubReportFilterSelected As Boolean = bolSubReportFiltersSelected AndAlso currentSubReportFilters.ContainsKey(enumerator_Filters.Current)
                            Dim Item As BW2Browser.Tools.MenuItem = MItem_Option.Add(SubReportFilterKey, BW2Browser.Tools.CheckBoxMenuItem.CheckBoxStyle.Button, bolSubReportFilterSelected, SubReportFilter.CaptionKey)
                            If bolSubReportFilterSelected Then
                                SubReportFilter.SelectedMenuItem = Item
                                Me.m_SelectedSubReportFilters(Item.FullKey) = SubReportFilter
                                FiltersEnableDisable = True
                            End If
                        Loop
                        If FiltersEnableDisable Then
                            MItem_Option.CurrentCaption = Me.GetCaptionByKey(OptionKey) & " (" & Me.GetCaptionByKey("Active") & ")"
                        End If

                    End If
                    Me.Host.ToolBar.Add(MItem_Filters.Item(FiltersKey), True)
                    Me.Host.ToolBar.AddSeparator()
                Loop
            End If
        End Sub

#End Region

#Region "ConfigureSubReportsMenuItems"

        ''' <summary>
        ''' Builds the sub-report toolbar: a check button for each captioned sub-report without an
        ''' option key, and a check box plus a popup button for each option group; sub-reports with
        ''' an empty caption key get no item. Returns early without host, engine, document or
        ''' sub-reports.
        ''' </summary>
        Private Sub ConfigureSubReportsMenuItems()
            If Me.Host Is Nothing OrElse Me.m_ReportEngine Is Nothing OrElse Not Me.m_ReportEngine.ActiveReportReportBinder.SubReports.Count > 0 OrElse Me.m_ReportEngine.Document Is Nothing Then Return

            ' The placeholder control must be a WindowsWrapperControl at this point; its toolbar
            ' becomes the sub-report toolbar.
            Me.m_TB_SubReports = CType(Me.Host.Control("ReportViewerControl"), BW2Browser.Controls.WindowsWrapperControl).ToolBar
            Me.m_SubReportsOptionGroupsMItems.Clear()
            Dim MItem_SubReports As BW2Browser.Tools.MenuItem = Me.Menus("ARViewerSubReportsMenuItems")

            ' Verhindert doppelte OptionGroup_IsEnabled MItems
            Dim OptionGroupMIsEnabledMItems As New Hashtable
            ' Hashtable enumeration order is unspecified, so the order inside each group's
            ' ArrayList, and with it which checked member wins below, follows that order.
            Dim SubReports As Hashtable = Me.m_ReportEngine.ActiveReportReportBinder.SubReports
            Dim enumerator_SubReports As System.Collections.IEnumerator = SubReports.Keys.GetEnumerator
            Do While enumerator_SubReports.MoveNext
                Dim SubReportInfos As SubReportInfos = CType(SubReports.Item(enumerator_SubReports.Current), SubReportInfos)
                If Not SubReportInfos Is Nothing Then
                    ' The current filter table is passed in and replaced with the returned one for
                    ' each sub-report.
                    Me.m_SubReportFilters = SubReportInfos.GetFilters(Me.ReportEngine, SubReportInfos.FiltersXML, Me.m_SubReportFilters)

                    If SubReportInfos.CaptionKey <> "" Then

                        If SubReportInfos.OptionKey = "" Then
                            MItem_SubReports.Add("SR_" & SubReportInfos.Name, BW2Browser.Tools.CheckBoxMenuItem.CheckBoxStyle.Button, SubReportInfos.Checked, SubReportInfos.CaptionKey, , SubReportInfos.CaptionKey).CustomData("SortKey") = Me.GetSortCaptionKey(SubReportInfos.CaptionKey, SubReportInfos.SectionName)
                        Else
                            ' The group check box and button are created only for the first member
                            ' of a group; the ___1 and ___2 suffixes, also in their sort keys,
                            ' give the pair keys that differ only in the last digit and are
                            ' stripped again before display.
                            If Not MItem_SubReports.KeyExists("OG_" & SubReportInfos.OptionKey) Then
                                Dim s As String = Me.GetCaptionByKey(SubReportInfos.OptionKey)
                                MItem_SubReports.Add("OG_IsEnabled_" & SubReportInfos.OptionKey, BW2Browser.Tools.CheckBoxMenuItem.CheckBoxStyle.Button, SubReportInfos.Checked, s & "___1").CustomData("SortKey") = Me.GetSortCaptionKey(SubReportInfos.CaptionKey & "___1", SubReportInfos.SectionName)
                                MItem_SubReports.AddMenuButton("OG_" & SubReportInfos.OptionKey, s & "___2").CustomData("SortKey") = Me.GetSortCaptionKey(SubReportInfos.CaptionKey & "___2", SubReportInfos.SectionName)
                            End If

                            Dim MItems As ArrayList = Nothing
                            If Me.m_SubReportsOptionGroupsMItems.ContainsKey(SubReportInfos.OptionKey) Then
                                MItems = CType(Me.m_SubReportsOptionGroupsMItems.Item(SubReportInfos.OptionKey), ArrayList)
                            Else
                                MItems = New ArrayList
                            End If
                            MItems.Add(SubReportInfos)

                            Me.m_SubReportsOptionGroupsMItems.Item(SubReportInfos.OptionKey) = MItems

                            ' OptionGroup-MenuItema saving
                            If Not OptionGroupMIsEnabledMItems.ContainsKey(SubReportInfos.OptionKey) Then
                                ' Per group, the member whose localized caption compares lowest is
                                ' kept as the default, e.g. with Beta seen before Alpha,
                                ' Beta.CompareTo(Alpha) > 0, so Alpha replaces it.
                                OptionGroupMIsEnabledMItems.Item(SubReportInfos.OptionKey) = SubReportInfos
                            Else
                                If Me.GetCaptionByKey(CType(OptionGroupMIsEnabledMItems.Item(SubReportInfos.OptionKey), SubReportInfos).CaptionKey).CompareTo(Me.GetCaptionByKey(SubReportInfos.CaptionKey)) > 0 Then
                                    OptionGroupMIsEnabledMItems.Item(SubReportInfos.OptionKey) = SubReportInfos
                                End If
                            End If
                        End If
                    End If
                End If
            Loop
            ''''''''''''''''''''''''''''
            ' Sorting the Items here -->
            ''''''''''''''''''''''''''''
            Dim MenuItems() As BW2Browser.Tools.MenuItem = MItem_SubReports.GetChildren
            ' Nothing to place when the menu has no children.
            If MenuItems Is Nothing OrElse MenuItems.GetUpperBound(0) < 0 Then Return
            If MenuItems.GetUpperBound(0) > 0 Then
                System.Array.Sort(MenuItems, New BW2Browser.Tools.MenuItemCompareBySortKey)
            End If

            Dim HasSubReportsVisibilityUser As Boolean = False
            enumerator_SubReports = Me.m_SubReportsOptionGroupsMItems.Keys.GetEnumerator
            ' For each group, the first checked member sets the check box and the button caption;
            ' with none checked the default member is used instead, the check box keeps its state,
            ' the member is written back into the binder's table, and user settings are saved
            ' afterwards.
            Do While enumerator_SubReports.MoveNext
                Dim SRIArray As ArrayList = CType(Me.m_SubReportsOptionGroupsMItems.Item(enumerator_SubReports.Current), ArrayList)
                Dim bolSetOptionGroup As Boolean = True

                For i As Integer = 0 To SRIArray.Count - 1
                    Dim SRI As SubReportInfos = CType(SRIArray.Item(i), SubReportInfos)

                    If Not SRI Is Nothing AndAlso SRI.Checked Then
                        Me.SetOptionGroupCheckBox(MItem_SubReports.Item("OG_IsEnabled_" & SRI.OptionKey), SRI, SRI.Checked)
                        MItem_SubReports.Item("OG_" & SRI.OptionKey).SetCaptionKey(SRI.CaptionKey)
                        MItem_SubReports.Item("OG_" & SRI.OptionKey).CurrentCaption = Me.GetTruncatedCaption(MItem_SubReports.Item("OG_" & SRI.OptionKey).CurrentCaption)
                        bolSetOptionGroup = False
                        Exit For
                    End If
                Next
                If bolSetOptionGroup Then
                    Dim SRI As SubReportInfos = CType(OptionGroupMIsEnabledMItems.Item(enumerator_SubReports.Current), SubReportInfos)
                    If Not SRI Is Nothing Then
                        Dim MItem_IsEnabled As BW2Browser.Tools.MenuItem = MItem_SubReports.Item("OG_IsEnabled_" & SRI.OptionKey)
                        Me.SetOptionGroupCheckBox(MItem_IsEnabled, SRI, MItem_IsEnabled.Checked)

                        MItem_SubReports.Item("OG_" & SRI.OptionKey).SetCaptionKey(SRI.CaptionKey)
                        MItem_SubReports.Item("OG_" & SRI.OptionKey).CurrentCaption = Me.GetTruncatedCaption(MItem_SubReports.Item("OG_" & SRI.OptionKey).CurrentCaption)

                        Me.m_ReportEngine.ActiveReportReportBinder.SubReports(SRI.Name) = SRI

                        HasSubReportsVisibilityUser = True
                    End If
                End If
            Loop

            Dim SpecialCharacterIndex As Integer
            For i As Integer = 0 To MenuItems.GetUpperBound(0)
                Dim MItem As BW2Browser.Tools.MenuItem = MenuItems(i)

                ' Strips the suffix and truncates, e.g. for "Totals___2" InStr gives 7 and
                ' Substring(0, 6) gives "Totals".
                SpecialCharacterIndex = InStr(MItem.CurrentCaption, "___2", CompareMethod.Text)
                If SpecialCharacterIndex > 0 Then MItem.CurrentCaption = Me.GetTruncatedCaption(MItem.CurrentCaption.Substring(0, SpecialCharacterIndex - 1))
                SpecialCharacterIndex = InStr(MItem.CurrentCaption, "___1", CompareMethod.Text)
                If SpecialCharacterIndex > 0 Then MItem.CurrentCaption = Me.GetTruncatedCaption(MItem.CurrentCaption.Substring(0, SpecialCharacterIndex - 1))
                ' Group check boxes get no separator after them, so nothing separates them from
                ' the following item; every other item is followed by a separator.
                If InStr(MItem.Key, "_IsEnabled_", CompareMethod.Text) > 0 Then
                    Me.m_TB_SubReports.Add(MItem, False)
                Else
                    Me.m_TB_SubReports.Add(MItem, True)
                    Me.m_TB_SubReports.AddSeparator()
                End If
            Next
            Me.m_TB_SubReports.Refresh()

            Me.m_Viewer.Dock = Windows.Forms.DockStyle.None

            ' Applies visibility once from the current state; passing Nothing means no clicked
            ' item, so every sub-report falls to its default rule.
            If HasSubReportsVisibilityUser Then
                Me.m_ReportEngine.ActiveReportReportBinder.SaveSubReportsUserSettings()
                Me.FindSubReportsVisibility(Nothing)
            End If
        End Sub

        ''' <summary>
        ''' Opens the member list of an option group; for OG_Layout, Substring(3) gives the group
        ''' key Layout. Errors are logged rather than raised.
        ''' </summary>
        Private Sub ShowOptionMItemMenuBar(ByVal MItem As BW2Browser.Tools.MenuItem)
            Try
                Dim OptionGroupKey As String = MItem.Key.Substring(3)
                If Me.m_SubReportsOptionGroupsMItems.ContainsKey(OptionGroupKey) Then
                    Dim MItems As ArrayList = CType(Me.m_SubReportsOptionGroupsMItems.Item(OptionGroupKey), ArrayList)
                    If MItems.Count > 0 Then
                        Dim MI As BW2Browser.Tools.MenuItem = Me.FillMenuButtonItems(OptionGroupKey, MItems)
                        Me.ShowMenuBar(MI)
                    End If
                End If
            Catch ex As Exception
                Me.ReportEngine.Portal.Trace.Log(ex, Me)
            End Try
        End Sub

        ''' <summary>
        ''' Reuses or creates DDMItems_&lt;group&gt; and refills it with one OSR_&lt;name&gt; entry
        ''' per member; the click handler routes those entries to FindSubReportsVisibility, and
        ''' ShowMenuBar sorts them by name.
        ''' </summary>
        Private Function FillMenuButtonItems(ByVal OptionGroupKey As String, ByVal SubReportInfosList As ArrayList) As BW2Browser.Tools.MenuItem

            ' MItems löschen und mit aktuellen befüllen.
            Dim key As String = "DDMItems_" & OptionGroupKey
            Dim MItem_SubReports As BW2Browser.Tools.MenuItem = Me.Menus("ARViewerSubReportsMenuItems")
            Dim MI As BW2Browser.Tools.MenuItem = Nothing
            If MItem_SubReports.Item(key) Is Nothing Then
                MI = MItem_SubReports.Add(key, "", "", "")
            Else
                MI = MItem_SubReports.Item(key)
                MI.Clear()
            End If

            For i As Integer = 0 To SubReportInfosList.Count - 1
                Dim SRI As SubReportInfos = CType(SubReportInfosList.Item((i)), SubReportInfos)
                If Not SRI Is Nothing Then
                    MI.Add("OSR_" & SRI.Name, SRI.CaptionKey, "", SRI.CaptionKey)
                End If
            Next

            Return MI
        End Function

        ''' <summary>
        ''' Reached from the click handler for FI_ keys; the outer table must be keyed by the parent
        ''' button's full key and the inner one by the item's full key, otherwise the click changes
        ''' nothing.
        ''' </summary>
        Private Sub HandleFilterSettings(ByVal MItem As BW2Browser.Tools.MenuItem)
            If m_SubReportFilters.ContainsKey(MItem.Parent.FullKey) Then
                Dim Filters As Hashtable = CType(m_SubReportFilters(MItem.Parent.FullKey), Hashtable)
                If Filters.ContainsKey(MItem.FullKey) Then

                    ' Unchecking disposes the selection and removes it from the table.
                    If Not MItem.Checked Then
                        If m_SelectedSubReportFilters.ContainsKey(MItem.FullKey) Then
                            CType(m_SelectedSubReportFilters(MItem.FullKey), SubReportFilter).Dispose()
                            m_SelectedSubReportFilters.Remove(MItem.FullKey)
                        End If
                    Else

                        Dim SRF As SubReportFilter = CType(Filters(MItem.FullKey), SubReportFilter)

                        ' For a single-select filter, the first checked selection with the same
                        ' option key is unchecked, disposed and removed; the loop exits right
                        ' after Remove because a Hashtable enumerator cannot continue once the
                        ' table changes.
                        If m_SelectedSubReportFilters.Count > 0 AndAlso Not SRF.MultiSelect Then
                            Dim OptionKey As String = SRF.OptionKey
                            Dim enumerator_Filters As System.Collections.IEnumerator = m_SelectedSubReportFilters.Keys.GetEnumerator
                            Do While enumerator_Filters.MoveNext
                                Dim CheckSRF As SubReportFilter = CType(m_SelectedSubReportFilters(enumerator_Filters.Current), SubReportFilter)
                                If CheckSRF.OptionKey = OptionKey AndAlso CheckSRF.SelectedMenuItem.Checked Then
                                    CheckSRF.SelectedMenuItem.Checked = False
                                    CheckSRF.Dispose()
                                    m_SelectedSubReportFilters.Remove(enumerator_Filters.Current)
                                    Exit Do
                                End If
                            Loop
                        End If

                        SRF.SelectedMenuItem = MItem
                        m_SelectedSubReportFilters.Add(MItem.FullKey, SRF)

                    End If
                    ' The count covers selections in every filter group, not only this parent's.
                    If Not m_SelectedSubReportFilters Is Nothing AndAlso m_SelectedSubReportFilters.Count > 0 Then
                        MItem.Parent.CurrentCaption = Me.GetCaptionByKey(MItem.Parent.CaptionKey) & " (" & Me.GetCaptionByKey("Active") & ")"
                    Else
                        MItem.Parent.CurrentCaption = Me.GetCaptionByKey(MItem.Parent.CaptionKey)
                    End If
                End If
            End If
        End Sub

        ''' <summary>
        ''' Recomputes the visibility of every sub-report from the clicked item (or Nothing) and the
        ''' toolbar state, stores it in m_SubReportsVisibilityUser and pushes it into the current
        ''' binder.
        ''' </summary>
        Private Sub FindSubReportsVisibility(ByVal MItem As BW2Browser.Tools.MenuItem)
            Dim RB As Reports.ReportBase = Me.m_ReportEngine.ActiveReportReportBinder

            Dim SubReportOptionGroupKeyOfMItem As String = ""
            ' For a popup entry such as OSR_Totals, Substring(4) gives Totals, and its option key
            ' marks the group whose other members are hidden below.
            If Not MItem Is Nothing AndAlso MItem.Key.StartsWith("OSR_") Then
                Dim SRIOfMItem As SubReportInfos = CType(RB.SubReports.Item(MItem.Key.Substring(4)), SubReportInfos)
                If Not SRIOfMItem Is Nothing Then
                    SubReportOptionGroupKeyOfMItem = SRIOfMItem.OptionKey
                End If
            End If

            Dim enumerator As System.Collections.IEnumerator = RB.SubReports.Keys.GetEnumerator
            Do While enumerator.MoveNext
                Dim SRI As SubReportInfos = CType(RB.SubReports.Item(enumerator.Current), SubReportInfos)
                If Not SRI Is Nothing Then
                    ' Rules in order: no caption key means always visible; a clicked SR_ button
                    ' sets its own state; a clicked OSR_ entry toggles; a sub-report outside any
                    ' group follows its Checked; a group member is hidden while its group box is
                    ' unchecked.
                    If SRI.CaptionKey = "" Then
                        Me.m_SubReportsVisibilityUser(SRI.Name) = True
                    ElseIf Not MItem Is Nothing AndAlso MItem.Key = "SR_" & SRI.Name Then

                        Me.m_SubReportsVisibilityUser(SRI.Name) = MItem.Checked

                    ElseIf Not MItem Is Nothing AndAlso MItem.Key = "OSR_" & SRI.Name Then

                        ' The popup entry toggles itself; once checked, its truncated caption goes
                        ' onto the group button and the group box is checked and bound to this
                        ' sub-report.
                        MItem.Checked = Not MItem.Checked

                        If MItem.Checked Then
                            MItem.CurrentCaption = Me.GetTruncatedCaption(MItem.CurrentCaption)
                            Me.Menus("OG_" & SRI.OptionKey).CurrentCaption = MItem.CurrentCaption
                            Me.SetOptionGroupCheckBox(Me.Menus("OG_IsEnabled_" & SRI.OptionKey), SRI, True)
                        End If

                        ' Visible only while both the group box and the entry are checked.
                        Me.m_SubReportsVisibilityUser(SRI.Name) = Me.Menus("OG_IsEnabled_" & SRI.OptionKey).Checked AndAlso MItem.Checked

                    ElseIf SRI.OptionKey = "" Then

                        Me.m_SubReportsVisibilityUser(SRI.Name) = SRI.Checked
                    Else
                        Dim MI As BW2Browser.Tools.MenuItem = Me.Menus("OG_IsEnabled_" & SRI.OptionKey)
                        If MI.Checked Then
                            ' When the group box itself was clicked, the sub-report stored in its
                            ' CustomData by SetOptionGroupCheckBox is shown; other members of a
                            ' group whose popup entry was clicked are hidden; in every other case
                            ' Checked decides.
                            If Not MItem Is Nothing AndAlso MItem.Key = MI.Key AndAlso Not MI.CustomData(SRI.Name) Is Nothing Then
                                Me.m_SubReportsVisibilityUser(SRI.Name) = True
                            ElseIf SubReportOptionGroupKeyOfMItem <> "" AndAlso SubReportOptionGroupKeyOfMItem = SRI.OptionKey Then
                                Me.m_SubReportsVisibilityUser(SRI.Name) = False
                            Else
                                Me.m_SubReportsVisibilityUser(SRI.Name) = SRI.Checked
                            End If
                        Else
                            Me.m_SubReportsVisibilityUser(SRI.Name) = False
                        End If
                    End If
                End If
            Loop

            Me.LoadSubReportsVisibilityUser(RB)
        End Sub


        ''' <summary>
        ''' Applies each stored name and visibility pair to the given binder; an empty table changes
        ''' nothing.
        ''' </summary>
        Private Sub LoadSubReportsVisibilityUser(ByVal RB As Reports.ReportBase)

            Dim enumerator As System.Collections.IEnumerator = Me.m_SubReportsVisibilityUser.Keys.GetEnumerator()
            Do While enumerator.MoveNext
                RB.ChangeSubReportVisibilityUser(CType(enumerator.Current, String), CBool(Me.m_SubReportsVisibilityUser(enumerator.Current)))
            Loop
        End Sub

        ''' <summary>
        ''' Prefixes caption keys with one digit per section, 1 for report header up to 7 for report
        ''' footer. Group headers append their number, so GroupHeader2 gives 32_#Caption; numeric
        ''' group footers append 1000000 minus the number, so GroupFooter2 gives 5999998 and
        ''' GroupFooter3 5999997, reversing the header order. An empty name is logged and treated as
        ''' report header; any other unknown name returns an empty key.
        ''' </summary>
        Private Function GetSortCaptionKey(ByVal CaptionKey As String, ByVal SectionName As String) As String
            Dim Key As String = ""
            Dim GFi As String
            Dim gf As Long = 1000000

            If SectionName = "" Then
                Key = "1_#" & CaptionKey
                Me.Portal.Trace.Log("Error ReportViewer: SectionName not defined in SubReport-Information. SubReport CaptionKey: " & CaptionKey, Me)
            ElseIf SectionName = "ReportHeader" Then
                Key = "1_#" & CaptionKey
            ElseIf SectionName = "PageHeader" Then
                Key = "2_#" & CaptionKey
            ElseIf SectionName.StartsWith("GroupHeader") Then
                GFi = SectionName.Substring(Len("GroupHeader"))
                Key = "3" & GFi & "_#" & CaptionKey
            ElseIf SectionName = "Details" Then
                Key = "4_#" & CaptionKey
            ElseIf SectionName.StartsWith("GroupFooter") Then
                GFi = SectionName.Substring(Len("GroupFooter"))
                If IsNumeric(GFi) Then
                    GFi = CStr(gf - CInt(GFi))
                End If
                Key = "5" & GFi & "_#" & CaptionKey
            ElseIf SectionName = "PageFooter" Then
                Key = "6_#" & CaptionKey
            ElseIf SectionName = "ReportFooter" Then
                Key = "7_#" & CaptionKey
            End If

            Return Key
        End Function

        ''' <summary>
        ''' CustomData is cleared first so the group box holds exactly one member, the one
        ''' FindSubReportsVisibility shows when the box is clicked.
        ''' </summary>
        Private Sub SetOptionGroupCheckBox(ByVal MItem As BW2Browser.Tools.MenuItem, ByVal s As SubReportInfos, ByVal Checked As Boolean)
            MItem.Checked = Checked
            MItem.ClearCustomData()
            MItem.CustomData(s.Name) = s
        End Sub

        ''' <summary>
        ''' Returns how many characters of Text MeasureString reports as fitting into Clip; 0 for
        ''' empty text or when measuring throws, which makes GetTruncatedCaption reduce the caption
        ''' to "...".
        ''' </summary>
        Private Function GetStringCharactersFitted(ByVal g As System.Drawing.Graphics, ByVal font As System.Drawing.Font, _
                                 ByVal Text As String, ByVal Clip As System.Drawing.SizeF, _
                                 ByVal StringFormat As System.Drawing.StringFormat) As Integer
            Dim w As Integer = 0

            If Text <> "" Then
                Dim h As Integer = 0
                Try
                    g.MeasureString(Text, font, Clip, StringFormat, w, h)
                Catch ex As Exception
                    w = 0
                End Try
            End If
            Return w
        End Function

        ''' <summary>
        ''' Measures the caption in the style font at 8 points on a temporary form's Graphics; when
        ''' it is wider than the limit, keeps the characters that fit in one unwrapped line of that
        ''' width and appends "...", so the result can exceed the limit by the ellipsis.
        ''' </summary>
        Private Function GetTruncatedCaption(ByVal s As String) As String
            If s <> "" Then
                Dim f As New BW2Browser.Forms.Drawing(System.Drawing.Color.Black)
                Dim wf As New BW2Browser.Forms.WindowsForm

                Dim Graphics As System.Drawing.Graphics = wf.CreateGraphics()

                Dim dpi As Single = Graphics.DpiX
                f.Font = New System.Drawing.Font(Me.Application.CurrentStyle.FontName, 8, System.Drawing.FontStyle.Regular)

                Dim SZ As System.Drawing.SizeF = Graphics.MeasureString(s, f.Font)

                If SZ.Width > TB_OPTBUTTON_CAPTIONKEY_MAXLENGTH Then
                    s = s.Substring(0, Me.GetStringCharactersFitted(Graphics, f.Font, s, New System.Drawing.SizeF(TB_OPTBUTTON_CAPTIONKEY_MAXLENGTH, f.Font.Height), New System.Drawing.StringFormat(System.Drawing.StringFormatFlags.NoWrap)))
                    s &= "..."
                End If
                f.Font.Dispose()
                Graphics.Dispose()
                wf.Dispose()
                Return s
            End If
        End Function

#End Region

#Region "ReportEngineStuff"

        ''' <summary>
        ''' Reverse lookup in DatasetOrientedIDs: scans for the entry whose position equals Index
        ''' and returns its ID, or -1 when no position matches, as for Index 0.
        ''' </summary>
        Private Function GetBItemIDbyIndex(ByVal Index As Integer) As Int64
            Dim enumerator As System.Collections.IEnumerator = Me.ReportEngine.DatasetOrientedIDs.Keys.GetEnumerator
            While enumerator.MoveNext
                If CInt(Me.ReportEngine.DatasetOrientedIDs.Item(enumerator.Current)) = Index Then
                    Return CType(enumerator.Current, Int64)
                End If
            End While
            Return -1
        End Function

        ''' <summary>
        ''' Opens the item at the given position for writing, closes the item this viewer opened
        ''' before, and makes the new one the engine's business item; the report is not rebuilt
        ''' here.
        ''' </summary>
        Private Sub ResetBItem(ByVal ItemNr As Integer)
            Dim ItemID As Int64 = Me.GetBItemIDbyIndex(ItemNr)
            Dim BI As BW2Browser.BusinessObjects.BusinessItem = Me.Portal.OpenItem(ItemID, BW2Browser.BusinessObjects.BusinessItem.OpenStyle.OpenForWrite)

            If Not Me.m_currentBI Is Nothing Then
                Me.m_currentBI.Close()
            End If
            Me.m_currentBI = BI

            Me.ReportEngine.BusinessItem = BI


        End Sub

        ''' <summary>
        ''' Lets the engine reopen its item when it is missing or closed, as after the batch loops
        ''' closed it, and tracks the reopened item in m_currentBI so OnDispose or ResetBItem closes
        ''' it later.
        ''' </summary>
        Private Sub ReOpenBItem()

            If Me.m_ReportEngine.BusinessItem Is Nothing OrElse Me.m_ReportEngine.BusinessItem.IsClosed Then
                Me.m_ReportEngine.ReOpenBItem()
                Me.m_ReOpenedItem = True
                Me.m_currentBI = m_ReportEngine.BusinessItem

            End If
        End Sub

        ''' <summary>
        ''' Interactive rebuild: the hourglass is ended in Finally, the viewer is rebound only when
        ''' a document exists, the sub-report visibility choices are cleared, and the counters are
        ''' refreshed only while visible.
        ''' </summary>
        Private Sub RecalculateAndShowReport()
            Try
                Me.Application.Hourglass()
                Me.RecalculateReport()

                If Me.m_ReportEngine.Document IsNot Nothing Then
                    Me.m_Viewer.Document = CType(Me.m_ReportEngine.Document, ARDocument).InnerDocument
                End If

                Me.m_SubReportsVisibilityUser = New Hashtable
                If Me.Visible Then
                    Me.UpdatePageCount()
                    Me.UpdateItemCount()
                End If
            Finally
                Me.Application.EndHourglass()
            End Try
        End Sub

        ''' <summary>
        ''' Builds a fresh report binder: the old one is disposed first, the engine creates a new
        ''' one, restrictions and the data binder are set up, filters and visibility are applied
        ''' after layout, and the engine receives the binder and document only after Run succeeds.
        ''' On an exception the engine's report is disposed and a localized failure message is
        ''' logged and shown.
        ''' </summary>
        Private Sub RecalculateReport()
            Try
                Me.ReOpenBItem()

                Dim rb As Reports.ReportBase = Me.m_ReportEngine.ActiveReportReportBinder
                If Not rb Is Nothing Then
                    rb.Dispose()
                    rb = Nothing
                End If

                Dim NewRB As Reports.ReportBase = CType(Me.m_ReportEngine.CreateReport, Reports.ReportBase)

                ' Merges the date range into the new binder's restrictions before the data binder
                ' is initialized with them.
                NewRB.Restrictions = Me.GetRestrictions(NewRB.Restrictions)
                NewRB.ReportEngine.ActiveReportDataBinder.Init(NewRB.ReportEngine, NewRB.Restrictions)

                If Me.m_LayoutCompleted Then
                    ' The same Hashtable object is shared, so later filter clicks change the
                    ' engine's selection directly.
                    NewRB.ReportEngine.SelectedSubReportFilters = Me.m_SelectedSubReportFilters
                    LoadSubReportsVisibilityUser(NewRB)
                End If


                NewRB.Run()
                Me.m_ReportEngine.SetActiveReportReportBinder(NewRB)
                Me.m_ReportEngine.SetDocument(NewRB.Document)

            Catch ex As Exception
                Me.m_ReportEngine.DisposeReport()
                Dim s As String = Me.GetCaptionByKey("BW2RunReportFailed")
                Me.Portal.Trace.Log(s & vbNewLine & ex.Message, Me)
                Me.MsgBox(s & vbNewLine & ex.Message, "Prime", BW2Browser.Forms.MessageBoxStyle.Information)
            End Try
        End Sub

        ''' <summary>
        ''' Shows a save file dialog for the given export type and returns the chosen path.
        ''' </summary>
        Private Function FileBrowse(ByVal Type As ReportEngine.ReportSaveType) As String

            ' Starts in the engine's base folder when that folder exists and proposes the engine's
            ' default file name with the type's extension; returns "" when the dialog is not
            ' confirmed.
            Try
                ' Show save file dialog box
                Dim OFD As New System.Windows.Forms.SaveFileDialog()

                OFD.Title = Me.GetCaptionByKey("ExportReport")

                Dim DirectoryPath As String = ReportEngine.GetBaseFolder(Me.Portal)

                If System.IO.Directory.Exists(DirectoryPath) Then
                    OFD.InitialDirectory = DirectoryPath
                End If
                ' Process input if the user clicked OK.
                Dim FN As String = Me.ReportEngine.GetDefaultSaveAsFileName()

                Select Case Type
                    Case ReportEngine.ReportSaveType.HTML
                        OFD.FileName = FN & ".htm"
                        OFD.DefaultExt = "htm"
                        OFD.Filter = "HTML Files (*.htm;*.html)|*.htm;*.html"
                    Case ReportEngine.ReportSaveType.PDF
                        OFD.FileName = FN & ".pdf"
                        OFD.DefaultExt = "pdf"
                        OFD.Filter = "PDF Files (*.pdf)|*.pdf"
                    Case ReportEngine.ReportSaveType.RTF
                        OFD.FileName = FN & ".rtf"
                        OFD.DefaultExt = "rtf"
                        OFD.Filter = "Rich Text Files (*.rtf)|*.rtf"
                    Case ReportEngine.ReportSaveType.TIF
                        OFD.FileName = FN & ".tif"
                        OFD.DefaultExt = "tif"
                        OFD.Filter = "Tiff Image Files (*.tif)|*.tif"
                    Case ReportEngine.ReportSaveType.TXT
                        OFD.FileName = FN & ".txt"
                        OFD.DefaultExt = "txt"
                        OFD.Filter = "Text Files (*.txt)|*.txt"
                    Case ReportEngine.ReportSaveType.XLSX
                        OFD.FileName = FN & ".xlsx"
                        OFD.DefaultExt = "xlsx"
                        ' The XLSX filter also lists .xls and .xlsm; DefaultExt is only added when
                        ' the user types no extension.
                        OFD.Filter = "Microsoft Excel Files (*.xls, *.xlsx, *.xlsm)|*.xls;*.xlsx;*.xlsm"
                    Case ReportEngine.ReportSaveType.SignedPDF
                        OFD.FileName = FN & ".pdf"
                        OFD.DefaultExt = "pdf"
                        OFD.Filter = "PDF Files (*.pdf)|*.pdf"
                End Select

                If OFD.ShowDialog() = System.Windows.Forms.DialogResult.OK Then
                    ' Return selected file path
                    FileBrowse = OFD.FileName
                Else
                    FileBrowse = ""
                End If

            Catch ex As Exception
                Me.Portal.Trace.Log(ex, Me)
                Me.MsgBox(ex.Message, "Prime", BW2Browser.Forms.MessageBoxStyle.Information)
            End Try

        End Function

        ''' <summary>
        ''' Decodes SaveAsItem:ToDisk:&lt;flag&gt;:&lt;index&gt;: segment 1 picks the target, CBool
        ''' of segment 2 (-1 or 0) chooses all items or only the current one, and segment 3 becomes
        ''' the ReportSaveType. Only ToDisk is handled, and a cancelled dialog ends here.
        ''' </summary>
        Private Sub HandleSaveAsClick(ByVal MItem As BW2Browser.Tools.MenuItem)
            Dim KeyArray() As String = Split(MItem.Key, ":")
            Dim ToDisk As String = KeyArray(1)
            Dim AllBIs As Boolean = CBool(KeyArray(2))
            Dim Type As ReportEngine.ReportSaveType = CType(CByte(KeyArray(3)), ReportEngine.ReportSaveType)

            Select Case ToDisk
                Case "ToDisk"
                    Dim ReportFileName As String = Me.FileBrowse(Type)
                    If ReportFileName = "" Then Exit Sub

                    If AllBIs Then
                        Me.SaveAllReportsAs(ReportFileName, Type)
                    Else
                        Me.m_ReportEngine.ActiveReportReportBinder.SaveAs(ReportFileName, Type)
                    End If
            End Select

        End Sub

        ''' <summary>
        ''' Rebuilds and saves each dataset item to its own file named after the chosen one, e.g.
        ''' report.pdf becomes report_1.pdf, report_2.pdf and so on in the same folder. A cancel
        ''' stops after the current file; Finally restores the original item into the engine and
        ''' closes it, so the next rebuild reopens it.
        ''' </summary>
        Private Sub SaveAllReportsAs(ByVal FileName As String, ByVal Type As ReportEngine.ReportSaveType)

            Dim OrgBI As BW2Browser.BusinessObjects.BusinessItem = Nothing

            Try
                Me.Application.Hourglass()
                OrgBI = Me.ReportEngine.BusinessItem

                For i As Integer = 1 To Me.ReportEngine.DatasetOrientedIDs.Count
                    Me.ResetBItem(i)
                    Me.RecalculateReport()
                    Me.m_ReportEngine.ActiveReportReportBinder.SaveAs(System.IO.Path.Combine(System.IO.Path.GetDirectoryName(FileName), System.IO.Path.GetFileNameWithoutExtension(FileName) & "_" & i & System.IO.Path.GetExtension(FileName)), Type)
                    Me.ReportEngine.Portal.Application.DoEvents(True)
                    If Me.ReportEngine.Cancelled Then Exit For
                Next
            Finally
                If Not Me.m_ReportEngine.BusinessItem Is Nothing Then
                    Me.m_ReportEngine.BusinessItem.Close()
                End If

                Me.ReportEngine.BusinessItem = OrgBI
                OrgBI.Close()
                Me.Application.EndHourglass()
            End Try

        End Sub

        ''' <summary>
        ''' Position 1 prints with PrintReport(True); later positions print with False and the
        ''' printer name read before their rebuild, which is blank only while that rebuild runs.
        ''' Cancel handling and item restore match SaveAllReportsAs, and Exit Sub inside Try still
        ''' runs Finally.
        ''' </summary>
        Private Sub PrintAllReports()

            Dim OrgBI As BW2Browser.BusinessObjects.BusinessItem = Nothing

            Try
                Me.Application.Hourglass()
                OrgBI = Me.ReportEngine.BusinessItem

                Me.ResetBItem(1)
                Me.RecalculateReport()
                Me.ReportEngine.PrintReport(True)
                Me.ReportEngine.Portal.Application.DoEvents(True)
                If Me.ReportEngine.Cancelled Then Exit Sub
                For i As Integer = 2 To Me.ReportEngine.DatasetOrientedIDs.Count
                    Me.ResetBItem(i)
                    Dim PrinterName As String = Me.ReportEngine.PrinterName
                    Me.ReportEngine.PrinterName = String.Empty
                    Me.RecalculateReport()
                    Me.ReportEngine.PrinterName = PrinterName
                    Me.ReportEngine.PrintReport(False, Me.ReportEngine.PrinterName)
                    Me.ReportEngine.Portal.Application.DoEvents(True)
                    If Me.ReportEngine.Cancelled Then Exit Sub
                Next
            Finally
                If Not Me.m_ReportEngine.BusinessItem Is Nothing Then
                    Me.m_ReportEngine.BusinessItem.Close()
                End If

                Me.ReportEngine.BusinessItem = OrgBI
                OrgBI.Close()
                Me.Application.EndHourglass()
            End Try

        End Sub

        ''' <summary>
        ''' Gets the date restrictions.
        ''' </summary>
        Private Function GetRestrictions(ByVal Restrictions As Hashtable) As Hashtable

            ' Gets the current restrictions
            If Restrictions Is Nothing Then Restrictions = New Hashtable

            ' Report-supplied dates win until the user picks a date; after that, or when a key is
            ' absent, the fields are written into the table instead, e.g. with no DateFrom key the
            ' current-year start is added.
            If Restrictions.ContainsKey("DateFrom") AndAlso Not Me.m_IgnoreReportDateRestrictions Then
                Me.m_DateFrom = CDate(Restrictions("DateFrom"))
            ElseIf Me.m_DateFrom <> Date.MinValue Then
                Restrictions("DateFrom") = Me.m_DateFrom
            End If

            If Restrictions.ContainsKey("DateUntil") AndAlso Not Me.m_IgnoreReportDateRestrictions Then
                Me.m_DateUntil = CDate(Restrictions("DateUntil"))
            ElseIf Me.m_DateUntil <> Date.MinValue Then
                Restrictions("DateUntil") = Me.m_DateUntil
            End If

            ' The pickers are resynced in either case.
            Me.UpdateDateRestrictions()

            Return Restrictions
        End Function

#End Region


        ''' <summary>
        ''' Choosing a table of contents entry can move to another page, so the page counter is
        ''' refreshed.
        ''' </summary>
        Private Sub m_Viewer_TableOfContentsAfterSelect(ByVal sender As Object, ByVal e As System.Windows.Forms.TreeViewEventArgs) Handles m_Viewer.TableOfContentsAfterSelect
            Me.UpdatePageCount()
        End Sub
    End Class

End Namespace
