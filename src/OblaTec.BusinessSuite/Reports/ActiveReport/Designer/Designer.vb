' Embeds an ActiveReports section-report designer in a business-suite task and connects it to the
' host's toolbars, its own context menus and a side edit panel. Assigning ReportEngine runs
' InitReport, which creates the designer and then loads the template style permission, the picture
' attachments, the page-info names, the special settings and the data field definitions. OnLayout
' then hosts the designer and stacks two toolbars above it. Each selection change opens or reuses
' one edit form, kept in m_OpenedControl and chosen by the selected object's type, and refreshes
' toolbar states. Designer status events only raise a flag that Application.Idle consumes. Labels
' whose names carry the page-info prefix get their own handling for creation, moving, resizing and
' deletion. Saving writes the layout file first and the special settings second.
Imports OblaTec.BW2Global
Imports OblaTec.BW2Browser.Tools, OblaTec.BW2Browser.Forms
Imports OblaTec.BW2Browser.BusinessObjects
Imports OblaTec.BusinessSuite.Reports.ActiveReport.Reports
Imports GrapeCity.ActiveReports
Imports GrapeCity.ActiveReports.Drawing
Imports GrapeCity.ActiveReports.SectionReportModel
Imports GrapeCity.ActiveReports.Design
Imports System.IO
Imports System.Reflection

Namespace Reports.ActiveReport.Designer
    ''' <summary>
    ''' Report designer task: holds the designer, the two toolbars, the open edit form and the
    ''' page-info bookkeeping that all handlers below share.
    ''' </summary>
    Public Class Designer
        Inherits BusinessSuiteBase

#Region "Variables"

        ''' <summary>
        ''' Numbers the report element kinds starting at 1, covering controls, section kinds and the
        ''' page-info element.
        ''' </summary>
        Public Enum ReportType
            Common = 1
            Label = 2
            TextBox = 3
            RTFBox = 4
            CheckBox = 5
            Line = 6
            Shape = 7
            Picture = 8
            SubReport = 9
            PageBreak = 10
            Barcode = 11
            ReportHeader = 12
            ReportFooter = 13
            PageHeader = 14
            PageFooter = 15
            GroupHeader = 16
            GroupFooter = 17
            Detail = 18
            BW2PageInfo = 19
        End Enum

        ''' <summary>
        ''' Set True while this class changes a toolbar list's selection itself, in QueryFontLists,
        ''' QueryStyleList, ApplyStyle and ChangeReportFont. The SelectionChange handlers check it
        ''' so a programmatic selection is not written back onto the selected report controls.
        ''' </summary>
        Private m_IgnoreChange As Boolean = False

        ''' <summary>
        ''' Engine for the report being edited; supplies the report file, IDs, templates and data
        ''' binder. Set through the ReportEngine property, which also builds the designer.
        ''' </summary>
        Private m_ReportEngine As ReportEngine

        ''' <summary>
        ''' The single edit form currently shown in the side panel, or Nothing. OpenControl closes
        ''' the previous one before storing a new one, so at most one is open.
        ''' </summary>
        Private m_OpenedControl As EditBase = Nothing

        ''' <summary>
        ''' Hosted designer, created in CreateDesigner from the engine's report file; its Load,
        ''' SelectionChanged, StatusChanged and LayoutChanging/Changed events drive the rest of the
        ''' class.
        ''' </summary>
        Private WithEvents m_Designer As BW2ReportDesigner

        ''' <summary>
        ''' Drop-down of stylesheet style names on the report toolbar; rebuilt from the report's
        ''' stylesheet on every selection change.
        ''' </summary>
        Private WithEvents m_ListStyleClasses As OblaTec.BW2Browser.Tools.ListItems

        ''' <summary>
        ''' Drop-down of installed font families, with an empty first entry meaning "leave the font
        ''' name unchanged".
        ''' </summary>
        Private WithEvents m_ListFontNames As OblaTec.BW2Browser.Tools.ListItems

        ''' <summary>
        ''' Drop-down of point sizes keyed by Single, with key -1 meaning "leave the size
        ''' unchanged".
        ''' </summary>
        Private WithEvents m_ListFontSizes As OblaTec.BW2Browser.Tools.ListItems

        ''' <summary>
        ''' The wrapper control's own toolbar, used for the alignment, sizing, spacing and z-order
        ''' buttons.
        ''' </summary>
        Private WithEvents m_TB_Layout As OblaTec.BW2Browser.Controls.ToolBar

        ''' <summary>
        ''' Second toolbar created in OnLayout and placed directly under the layout bar; holds grid,
        ''' undo, style, font, alignment and list buttons.
        ''' </summary>
        Private WithEvents m_TB_Report As OblaTec.BW2Browser.Controls.ToolBar

        ''' <summary>
        ''' Host wrapper found by the name "ReportDesignerControl"; it owns the context-menu item
        ''' tree and raises the resize and toolbar-fill events.
        ''' </summary>
        Private WithEvents m_CtrlDesigner As OblaTec.BW2Browser.Controls.AnyWindowsControl

        ''' <summary>
        ''' Data field definitions from the engine's data binder, filled by InitData; stays an empty
        ''' table if loading fails before any assignment.
        ''' </summary>
        Private m_DataFields As New Hashtable()

        ''' <summary>
        ''' Raised by every StatusChanged event and cleared in Idle, so a burst of status events
        ''' between idle periods costs only one refresh of the report toolbar.
        ''' </summary>
        Private m_DoStatusChange As Boolean = False

        ''' <summary>
        ''' Set by the PageInfo entry of the section context menu. The next single label selection
        ''' in ShowEditLayout turns that label into a page-info control via AddPageInfo, which
        ''' clears the flag.
        ''' </summary>
        Private m_AddBW2PageInfo As Boolean = False

        ''' <summary>
        ''' Names of all page-info labels in the report, with key equal to value. AddPageInfo uses
        ''' it to find the lowest free number, LoadPageInfoControlsNames fills it and DeletePageInfo
        ''' removes entries.
        ''' </summary>
        Private m_PageInfoControlNames As New Hashtable()

        ''' <summary>
        ''' When not empty, InitReport asks the engine for the path of the base template with this
        ''' name.
        ''' </summary>
        Private m_BaseTemplateName As String = "BaseTemplate"

        Private m_BaseTemplatePath As String = ""

        ''' <summary>
        ''' Controls whether ConfigureTBReport adds the font name, size, bold/italic/underline and
        ''' text alignment items. InitReport sets it True when the report has no template and
        ''' otherwise reads it from the template.
        ''' </summary>
        Private m_CustomStylesAllowed As Boolean = False

        ''' <summary>
        ''' Attachment name to byte content, for attachments of the report item that have an image
        ''' extension. Assigning through the indexer means a later attachment with the same name
        ''' replaces an earlier one.
        ''' </summary>
        Private m_AttachedPictures As New Hashtable()

        ''' <summary>
        ''' Names from m_AttachedPictures for picker lists, with a blank entry added first.
        ''' </summary>
        Private m_AttachedPicturesListItems As New OblaTec.BW2Browser.Tools.ListItems(False)

        ''' <summary>
        ''' Additional report properties loaded after the designer exists and saved right after the
        ''' layout file; Friend so edit forms can reach it.
        ''' </summary>
        Friend m_SpecialSettings As SpecialSettings

        ''' <summary>
        ''' Selection-size category that SetLayoutModes uses to enable or disable layout buttons.
        ''' </summary>
        Protected Enum ToolbarModes
            NoControls = 0
            SingleControl = 1
            TwoControls = 2
            MultiControls = 3
        End Enum

        ''' <summary>
        ''' A page-info label is named this prefix plus a number, for example BW2PageInfo_1. The two
        ''' prefixes below mark the page-number and page-count text boxes that belong to a page
        ''' info.
        ''' </summary>
        Friend Shared NamePageInfo As String = "BW2PageInfo_"
        Friend Shared NamePageNumber As String = "BW2PageNumber_"
        Friend Shared NamePageCount As String = "BW2PageCount_"

#End Region

#Region "Control Create/Close"

        ''' <summary>
        ''' Registers the task-level menu items. Their keys are matched in OnMenuItemClickInternal
        ''' and placed on the host toolbar in OnFillToolBar. ReportActions starts empty and gets its
        ''' children there.
        ''' </summary>
        Protected Overrides Sub OnCreate()
            MyBase.OnCreate()

            'Menus

            Dim MI As BW2Browser.Tools.MenuItem = Me.Menus.Add("ARDesignerMenuItems", "", "", "")
            MI.Add("ReportSettings", "Settings", "settings", "TTTSettings")
            MI.Add("SaveLayout", "Save", "Disk", "TTTSaveLayout")
            MI.Add("SaveLayoutAndClose", "SaveAndClose", "GenSaveClose", "TTTSaveLayoutAndClose")
            MI.Add("SaveAndPreview", "SaveAndPreview", "saveandpreview", "TTTPreview")
            MI.Add("DefinePreviewItems", "BrowseForObject", "browse_form", "TTTSetPreviewIDs")
            MI.Add("ReportActions", "Actions", "", "")
        End Sub

        ''' <summary>
        ''' When the layout is dirty the user is asked to save. Yes saves, No closes without saving,
        ''' and Cancel sets Cancel so the task stays open. On Error Resume Next keeps a failing
        ''' prompt or save from skipping the handler removal below.
        ''' </summary>
        Protected Overrides Sub OnClose(ByRef Cancel As Boolean)
            On Error Resume Next

            If m_Designer.IsDirty Then

                Select Case Me.MsgBox("ItemChangedSave", "Prime", MessageBoxStyle.Exclamation, MessageBoxButtonStyle.YesNoCancel, Nothing, "")
                    Case MessageBoxButton.Yes
                        SaveReport()
                    Case MessageBoxButton.Cancel
                        Cancel = True

                End Select

            End If

            ' Detaches the context-menu click handler that OnLayout attached to the wrapper's menu
            ' tree.
            RemoveHandler m_CtrlDesigner.MenuItem.OnClick, AddressOf ControlMenuItemClicked

        End Sub

        ''' <summary>
        ''' Releases everything the task created. Under On Error Resume Next a failure in one step,
        ''' for example a toolbar that was never created, does not stop the later steps.
        ''' </summary>
        Protected Overrides Sub OnDispose()
            On Error Resume Next
            MyBase.OnDispose()

            m_Designer.Dispose()
            m_Designer = Nothing

            ' The engine disposes its loaded report before the field is cleared.
            m_ReportEngine.DisposeReport()
            m_ReportEngine = Nothing

            m_TB_Layout.Dispose()
            m_TB_Layout = Nothing

            m_TB_Report.Dispose()
            m_TB_Report = Nothing

            m_ListStyleClasses.Dispose()
            m_ListStyleClasses = Nothing

            m_ListFontNames.Dispose()
            m_ListFontNames = Nothing

            m_ListFontSizes.Dispose()
            m_ListFontSizes = Nothing

            m_AttachedPictures.Clear()
            m_AttachedPictures = Nothing
            m_AttachedPicturesListItems.Dispose()
            m_AttachedPicturesListItems = Nothing

            m_CtrlDesigner.Dispose()
            m_CtrlDesigner = Nothing


            ' Application.Idle is a static event, so the handler added in m_Designer_Load would
            ' keep this instance referenced and keep firing until it is removed.
            RemoveHandler Windows.Forms.Application.Idle, AddressOf Idle

            CloseControl()
        End Sub

#End Region

#Region "Layout Control(s)"

        ''' <summary>
        ''' Keeps in memory the opened control (only one opened control at a time)
        ''' </summary>
        ''' <param name="GUID"></param>
        ''' <remarks></remarks>
        Private Sub OpenControl(ByVal GUID As String)
            ' Opens the specified control and stores it in the private field: m_OpenedControl
            CloseControl()
            ' CreateItem builds the edit form registered under the given GUID. DirectCast throws
            ' if that item does not derive from EditBase.
            m_OpenedControl = DirectCast(Me.CreateItem(GUID, False), EditBase)
            ' keeps a track of the designer (related to the task open this control)
            m_OpenedControl.m_Designer = Me

        End Sub

        ''' <summary>
        ''' Closes (but does not save) an opened control stored in the private field: m_OpenedControl
        ''' </summary>
        ''' <remarks></remarks>
        Private Sub CloseControl()
            If m_OpenedControl IsNot Nothing Then
                m_OpenedControl.Close()
                m_OpenedControl = Nothing
            End If
        End Sub

#End Region

#Region "Menus"

        ''' <summary>
        ''' Keeps the report toolbar directly under the layout bar and as wide as the wrapper's new
        ''' size, with one bar height from the current style.
        ''' </summary>
        Private Sub m_CtrlDesigner_OnResizeControl(
            ByVal Position As System.Drawing.Point,
            ByVal Size As System.Drawing.Size) Handles m_CtrlDesigner.OnResizeControl

            m_TB_Report.Rect = New Rectangle(0, m_TB_Layout.Size.Height, Size.Width, Me.Application.CurrentStyle.Metrics.BarHeight)
        End Sub

#Region "Application Menus"
        ''' <summary>
        ''' Requires ReportEngine to be assigned first, since the caption comes from the engine and
        ''' m_Designer is created by InitReport. The designer is attached to the wrapper before the
        ''' toolbars are sized against the wrapper.
        ''' </summary>
        Protected Overrides Sub OnLayout()
            MyBase.OnLayout()
            Me.Host.CurrentCaption = m_ReportEngine.GetItemTextMedium(m_ReportEngine.ReportID)
            Me.Host.SplitterDockRight = True
            ' The right-docked splitter panel cannot be narrowed below 310 pixels.
            Me.Host.SetSplitterMinWidth(310)

            ' Designer
            m_CtrlDesigner = DirectCast(Me.Host.Control("ReportDesignerControl"), BW2Browser.Controls.AnyWindowsControl)
            ' Context-menu items are children of the wrapper's MenuItem, so their clicks arrive in
            ' ControlMenuItemClicked; OnClose removes this handler.
            AddHandler m_CtrlDesigner.MenuItem.OnClick, AddressOf ControlMenuItemClicked

            m_CtrlDesigner.SetControl(m_Designer)

            ' Layout menu bar (Alignment / Sizing / Spacing / Order)
            m_TB_Layout = m_CtrlDesigner.ToolBar
            ' Layout bar at the top of the wrapper, full width and one bar height from the current
            ' style.
            m_TB_Layout.Rect = New Rectangle(0, 0,
                  m_CtrlDesigner.Size.Width, Me.Application.CurrentStyle.Metrics.BarHeight)

            m_TB_Layout.Visible = True

            ' Report menu bar
            m_TB_Report = DirectCast(Me.Application.Controls.CreateInstance("ToolBar", m_CtrlDesigner), BW2Browser.Controls.ToolBar)

            m_TB_Report.BorderStyle = BW2Browser.Controls.ToolBarBorderStyle.Frame
            ' Placed at y equal to the layout bar's height so the two bars stack.
            m_TB_Report.Rect = New Rectangle(0, m_TB_Layout.Size.Height,
                                             m_CtrlDesigner.Size.Width, Me.Application.CurrentStyle.Metrics.BarHeight)
            m_TB_Report.Visible = True

            'Adjust wrapper insets
            m_CtrlDesigner.SetControlInsets(New Rectangle(0, m_TB_Report.Size.Height, 0, 0))

        End Sub

        ''' <summary>
        ''' Fills the host toolbar: settings, save-and-close, save, then developer-only preview
        ''' items, then the report actions drop-down.
        ''' </summary>
        Protected Overrides Sub OnFillToolBar()
            MyBase.OnFillToolBar()

            Me.Host.ToolBar.Add(Me.Menus.Item("ReportSettings"), False, 0)
            Me.Host.ToolBar.AddSeparator()
            Me.Host.ToolBar.Add(Me.Menus.Item("SaveLayoutAndClose"), True, 0)
            Me.Host.ToolBar.Add(Me.Menus.Item("SaveLayout"), False, 0)
            Me.Host.ToolBar.AddSeparator()
            ' Preview items are shown only to solution developers.
            If Me.Portal.User.IsSolutionDeveloper() Then
                'debugging mode
                Me.Host.ToolBar.Add(Me.Menus.Item("SaveAndPreview"), True, 0)

                ' The preview-object picker is offered only when the engine exists and the report
                ' is not SQL-oriented. Replace starts at position 1 with count -1, so every
                ' case-insensitive "[{Object}]" in the caption becomes the business object's
                ' medium text.
                If (m_ReportEngine IsNot Nothing AndAlso m_ReportEngine.Orientation <> ReportEngine.ReportOrientation.SQL) Then

                    Dim MItem As BW2Browser.Tools.MenuItem = Me.Menus.Item("DefinePreviewItems")
                    MItem.CurrentCaption = Replace(MItem.CurrentCaption, "[{Object}]", m_ReportEngine.GetItemTextMedium(m_ReportEngine.ReportBusinessObjectID), 1, -1, vbTextCompare)

                    Me.Host.ToolBar.Add(MItem, True, 0)
                End If
                Me.Host.ToolBar.AddSeparator()
            End If
            ' Children are cleared and re-added so that repeated toolbar fills do not duplicate
            ' the export and import entries.
            Dim mi As BW2Browser.Tools.MenuItem = Me.Menus.Item("ReportActions")
            mi.Clear()
            mi.Add("SaveReport", "exportActiveReport", "export", "TTTSaveReport")
            mi.Add("LoadReport", "importActiveReport", "import", "TTTLoadReport")
            Me.Host.ToolBar.Add(mi, True, 0)

        End Sub

        ''' <summary>
        ''' The base class runs first, then the designer gets focus so designer actions act on its
        ''' current selection. Only left clicks are handled.
        ''' </summary>
        Protected Overrides Sub OnMenuItemClickInternal(ByVal sender As OblaTec.BW2Browser.Tools.MenuItem, ByVal Button As System.Windows.Forms.MouseButtons)

            MyBase.OnMenuItemClickInternal(sender, Button)
            m_Designer.Focus()
            If Button <> Windows.Forms.MouseButtons.Left Then Exit Sub

            Select Case sender.Key
                ' Export and import use the designer's own save and open actions; SaveLayout
                ' instead writes to the engine's report file and the special settings.
                Case "SaveReport"
                    m_Designer.ExecuteAction(DesignerAction.SaveReport)
                Case "LoadReport"
                    m_Designer.ExecuteAction(DesignerAction.OpenReport)
                Case "SaveLayout"
                    SaveReport()
                Case "SaveLayoutAndClose"
                    SaveReport()
                    Me.Close()
                Case "ReportSettings"
                    m_Designer.ExecuteAction(DesignerAction.ReportSettings)
                Case "SaveAndPreview"
                    ' Saves first so the preview engine reads the layout just written. The preview
                    ' uses a new engine for the same business item and report ID; if PreviewReport
                    ' throws, that engine is disposed and the exception rethrown.
                    SaveReport()
                    Dim repEngine As New ReportEngine(Me.ReportEngine.BusinessItem, Me.ReportEngine.ReportID, False, False)
                    Try
                        repEngine.PreviewReport()
                    Catch ex As Exception
                        repEngine.Dispose()
                        repEngine = Nothing
                        Throw
                    End Try
                Case "DefinePreviewItems"
                    ' Lets the engine store which items the preview runs against.
                    Me.ReportEngine.SavePreviewIDs()
            End Select
        End Sub

#End Region

        ''' <summary>
        ''' The wrapper asks for its toolbar contents; both bars are rebuilt, and their items are
        ''' created on first use.
        ''' </summary>
        Private Sub m_CtrlDesigner_OnFillToolbar(ByVal Toolbar As OblaTec.BW2Browser.Controls.ToolBar) Handles m_CtrlDesigner.OnFillToolbar
            ConfigureTBLayout()
            ConfigureTBReport()
        End Sub

        ''' <summary>
        ''' Routes context-menu clicks by key prefix, compared case-insensitively: "section." goes
        ''' to SetSectionContextMenu and "control." to SetControlContextMenu. Afterwards the edit
        ''' panel is reloaded so it shows the result. Only left clicks count.
        ''' </summary>
        Private Sub ControlMenuItemClicked(
            ByVal sender As OblaTec.BW2Browser.Tools.MenuItem,
            ByVal Button As System.Windows.Forms.MouseButtons)

            If Button <> Windows.Forms.MouseButtons.Left Then Exit Sub

            If (sender.Key.StartsWith("section.", StringComparison.InvariantCultureIgnoreCase)) Then
                Me.SetSectionContextMenu(sender.Key)
                ReloadEditLayout()
                Exit Sub
            End If

            If (sender.Key.StartsWith("control.", StringComparison.InvariantCultureIgnoreCase)) Then
                Me.SetControlContextMenu(sender.Key)
                ReloadEditLayout()
                Exit Sub
            End If

        End Sub

        ''' <summary>
        ''' Refreshes layout button states from the selection count, then the font and style lists.
        ''' </summary>
        Private Sub UpdateToolbars()
            UpdateLayoutMenuItems()
            UpdateReportMenuItems()
        End Sub

        'Context menus
        Private Sub m_Designer_ContextMenuOpen(ByVal sender As Object, ByVal eArgs As GrapeCity.ActiveReports.Design.ContextMenuOpenArgs) Handles m_Designer.ContextMenuOpen
            ' For section and control menus the designer's built-in menu is cancelled and replaced
            ' by this class's popup; other menu types keep the designer's default behavior.
            Select Case eArgs.MenuType
                Case ContextMenuTypes.Section
                    eArgs.Cancel = True
                    ShowSectionContextMenu()
                Case ContextMenuTypes.Control
                    eArgs.Cancel = True
                    ShowControlContextMenu()
            End Select
        End Sub

#Region "Section context menu"
        ''' <summary>
        ''' Builds the section menu item tree under the wrapper once; ShowSectionContextMenu calls
        ''' it only when the key is missing. The text after "Section." is used as the designer
        ''' toolbox item name in SetSectionContextMenu.
        ''' </summary>
        Private Sub InitSectionMenuItems()
            ' Section Context Menu Bar
            Dim MItem As OblaTec.BW2Browser.Tools.MenuItem = Me.m_CtrlDesigner.MenuItem.Add("SectionContextMenuItems", "")

            MItem.Add("Section.Pointer", "Pointer", "pointer", "")
            MItem.Add("Section.Paste", "Paste", "paste", "")
            MItem.Add("Section.Label", "Label", "label", "")
            MItem.Add("Section.TextBox", "TextBox", "textbox", "")
            MItem.Add("Section.RichText", "RichTextBox", ".rtf", "")
            MItem.Add("Section.CheckBox", "CheckBox", "true", "")
            MItem.Add("Section.Picture", "Picture", "picture", "")
            MItem.Add("Section.Shape", "Shape", "formstyle1", "")
            MItem.Add("Section.Line", "Line", "line1", "")
            MItem.Add("Section.Subreport", "Subreport", "subreports", "")
            MItem.Add("Section.PageBreak", "PageBreak", "pagebreak", "")
            MItem.Add("Section.Barcode", "Barcode", "barcode", "")


            MItem.Add("Section.BW2PageInfo", "PageInfo", "pageinfo", "")

            MItem.Add("Section.ReportInfo", "ReportInfo", "reportinfo", "")
            MItem.Add("Section.OLEObject", "OLEObject", "apply_view", "")
            MItem.Add("Section.ChartControl", "ChartControl", "chart", "")
            MItem.Add("Section.CrossSectionBox", "CrossSectionBox", "CrossSectionBox", "")
            MItem.Add("Section.CrossSectionLine", "CrossSectionLine", "CrossSectionLine", "")


            ' Submenu of section commands; its enabled states are queried each time the popup
            ' opens.
            Dim SubMItem As BW2Browser.Tools.MenuItem = MItem.Add("Section.Sections", "Sections", "section", "")

            SubMItem.Add("Section.ReportSection", "InsertReportSection", "section", "")
            SubMItem.Add("Section.PageSection", "InsertPageSection", "section", "")
            SubMItem.Add("Section.GroupSection", "InsertGroupSection", "section", "")
            SubMItem.AddSeparator()
            SubMItem.Add("Section.Delete", "Delete", "delete", "")

        End Sub

        ''' <summary>
        ''' A new MenuBar is built on each opening from the shared item tree, so item state set here
        ''' persists on those items. Paste and the section commands are enabled from the designer's
        ''' QueryActionEnabled just before the popup shows.
        ''' </summary>
        Private Sub ShowSectionContextMenu()
            Dim MB As New BW2Browser.Tools.MenuBar()
            If Not m_CtrlDesigner.MenuItem.KeyExists("SectionContextMenuItems") Then
                Me.InitSectionMenuItems()
            End If

            Dim MItem As BW2Browser.Tools.MenuItem = m_CtrlDesigner.MenuItem.Item("SectionContextMenuItems")
            MB.Add(MItem.Item("Section.Paste"))
            MB.AddSeparator()
            MB.Add(MItem.Item("Section.Pointer"))
            MB.AddSeparator()
            MB.Add(MItem.Item("Section.Label"))
            MB.Add(MItem.Item("Section.TextBox"))
            MB.Add(MItem.Item("Section.RichText"))
            MB.Add(MItem.Item("Section.CheckBox"))
            MB.Add(MItem.Item("Section.Picture"))
            MB.Add(MItem.Item("Section.Subreport"))
            MB.Add(MItem.Item("Section.Line"))
            MB.Add(MItem.Item("Section.Shape"))
            MB.Add(MItem.Item("Section.CrossSectionBox"))
            MB.Add(MItem.Item("Section.CrossSectionLine"))
            MB.Add(MItem.Item("Section.PageBreak"))
            MB.AddSeparator()
            MB.Add(MItem.Item("Section.BW2PageInfo"))
            MB.AddSeparator()
            MB.Add(MItem.Item("Section.Sections"))

            MItem.Item("Section.Paste").Enabled = m_Designer.QueryActionEnabled("Section.Paste")

            Dim subMItem As OblaTec.BW2Browser.Tools.MenuItem = MItem.Item("Section.Sections")

            subMItem.Item("Section.ReportSection").Enabled = m_Designer.QueryActionEnabled("Section.ReportSection")
            subMItem.Item("Section.PageSection").Enabled = m_Designer.QueryActionEnabled("Section.PageSection")
            subMItem.Item("Section.GroupSection").Enabled = m_Designer.QueryActionEnabled("Section.GroupSection")
            subMItem.Item("Section.Delete").Enabled = m_Designer.QueryActionEnabled("Section.Delete")
            MB.ShowPopUp()
        End Sub


        ''' <summary>
        ''' Section commands map to designer actions; every other key selects a toolbox item that
        ''' the user then draws in the section.
        ''' </summary>
        Private Sub SetSectionContextMenu(ByVal Key As String)
            Select Case Key
                Case "Section.Paste"
                    m_Designer.ExecuteAction(DesignerAction.Paste)
                Case "Section.Delete"
                    m_Designer.ExecuteAction(DesignerAction.Delete)
                Case "Section.ReportSection"
                    m_Designer.ExecuteAction(DesignerAction.InsertReportSection)
                Case "Section.PageSection"
                    m_Designer.ExecuteAction(DesignerAction.InsertPageSection)
                Case "Section.GroupSection"
                    m_Designer.ExecuteAction(DesignerAction.InsertGroupSection)
                Case "Section.Pointer"
                    ' Clearing the toolbox item returns the designer to plain selection.
                    m_Designer.ToolBoxItem = Nothing
                Case Else
                    ' Substring(8) removes the 8-character "Section." prefix, for example
                    ' "Section.TextBox" becomes "TextBox".
                    Dim Ctrl As String = Key.Substring(8)
                    ' A page info is drawn as an ordinary Label. The flag tells ShowEditLayout to
                    ' convert the next selected label via AddPageInfo.
                    If InStr(Ctrl, "BW2PageInfo", vbTextCompare) > 0 Then
                        m_AddBW2PageInfo = True
                        m_Designer.ToolBoxItem = "Label"
                    Else
                        m_Designer.ToolBoxItem = Ctrl
                    End If


            End Select
        End Sub
#End Region

#Region "Control context menu"

        ''' <summary>
        ''' Builds the control menu items once, on first use by ShowControlContextMenu.
        ''' </summary>
        Private Sub InitControlMenuItems()

            ' Control Context Menu Bar
            Dim MItem As OblaTec.BW2Browser.Tools.MenuItem = Me.m_CtrlDesigner.MenuItem.Add("ControlContextMenuItems", "")

            MItem.Add("Control.Cut", "Cut", "cut", "")
            MItem.Add("Control.Copy", "Copy", "copy", "")
            MItem.Add("Control.Paste", "Paste", "paste", "")
            MItem.Add("Control.Delete", "Delete", "delete", "")
            MItem.Add("Control.FormatBorder", "FormatBorder", "formatborder", "")

        End Sub

        ''' <summary>
        ''' Scans the selection for page-info parts and stops at the first one found. If that part
        ''' is the main page-info label and it is the only selected item, only Delete and
        ''' FormatBorder are offered. Any other selection containing a page-info part shows a
        ''' message and no menu. For example, a page-info label selected together with a text box
        ''' gives a count of 2 and the message.
        ''' </summary>
        Private Sub ShowControlContextMenu()
            Dim MB As New BW2Browser.Tools.MenuBar()
            If Not m_CtrlDesigner.MenuItem.KeyExists("ControlContextMenuItems") Then
                Me.InitControlMenuItems()
            End If

            Dim MItem As BW2Browser.Tools.MenuItem = m_CtrlDesigner.MenuItem.Item("ControlContextMenuItems")

            Dim PageInfoSelected As Boolean = False
            Dim MainPageInfoSelected As Boolean = False
            For index As Integer = 0 To m_Designer.Selection.Count - 1
                Dim Ctrl As Object = m_Designer.Selection(index)
                If TypeOf Ctrl Is ARControl Then
                    Dim arCtrl As ARControl = CType(Ctrl, ARControl)
                    If Me.IsPartOfPageInfoControl(arCtrl) Then
                        If Me.IsMainPageInfoControl(arCtrl.Name) Then
                            MainPageInfoSelected = True
                            PageInfoSelected = True
                            Exit For
                        Else
                            PageInfoSelected = True
                            Exit For
                        End If
                    End If
                End If
            Next

            If PageInfoSelected Then
                If MainPageInfoSelected AndAlso m_Designer.Selection.Count = 1 Then
                    MB.Add(MItem.Item("Control.Delete"))
                    MB.AddSeparator()
                    MB.Add(MItem.Item("Control.FormatBorder"))

                    MB.ShowPopUp()
                    Return
                Else
                    Me.MsgBox("IsPartOfPageInfo", "Prime", MessageBoxStyle.Critical, MessageBoxButtonStyle.OKOnly, Nothing, "")
                    Return
                End If
            End If

            ' Normal control menu; the enabled states below are read from the designer just before
            ' the popup shows.
            MB.Add(MItem.Item("Control.Cut"))
            MB.Add(MItem.Item("Control.Copy"))
            MB.Add(MItem.Item("Control.Paste"))
            MB.Add(MItem.Item("Control.Delete"))
            MB.AddSeparator()
            MB.Add(MItem.Item("Control.FormatBorder"))

            MItem.Item("Control.Cut").Enabled = m_Designer.QueryActionEnabled("Control.Cut")

            MItem.Item("Control.Copy").Enabled = m_Designer.QueryActionEnabled("Control.Copy")
            MItem.Item("Control.Paste").Enabled = m_Designer.QueryActionEnabled("Control.Copy")
            MItem.Item("Control.Delete").Enabled = m_Designer.QueryActionEnabled("Control.Delete")
            MItem.Item("Control.FormatBorder").Enabled = m_Designer.QueryActionEnabled("Control.FormatBorder")

            MB.ShowPopUp()

        End Sub

        ''' <summary>
        ''' Maps the control menu keys to designer clipboard, delete and border actions; unknown
        ''' keys do nothing.
        ''' </summary>
        Private Sub SetControlContextMenu(ByVal Key As String)
            Select Case Key
                Case "Control.Cut"
                    m_Designer.ExecuteAction(DesignerAction.Cut)
                Case "Control.Copy"
                    m_Designer.ExecuteAction(DesignerAction.Copy)
                Case "Control.Paste"
                    m_Designer.ExecuteAction(DesignerAction.Paste)
                Case "Control.Delete"
                    m_Designer.ExecuteAction(DesignerAction.Delete)
                Case "Control.FormatBorder"
                    m_Designer.ExecuteAction(DesignerAction.Borders)
            End Select
        End Sub

#End Region

#Region "Layout toolbar"

        ''' <summary>
        ''' Registered in the task's Menus, not the wrapper's, so SetLayoutModes can find them by
        ''' key; created lazily by ConfigureTBLayout.
        ''' </summary>
        Private Sub InitLayoutMenuItems()

            Dim MItem As OblaTec.BW2Browser.Tools.MenuItem = Me.Menus.Add("LayoutMenuItems", "", "", "")

            ' Align
            MItem.Add("AlignToGrid", "AlignToGrid", "aligntogrid", "")

            '   Align Composite
            MItem.Add("AlignLefts", "AlignLefts", "alignleft", "")
            MItem.Add("AlignCenters", "AlignCenters", "aligncenter", "")
            MItem.Add("AlignRights", "AlignRights", "alignright", "")

            MItem.Add("AlignTops", "AlignTops", "aligntop", "")
            MItem.Add("AlignMiddles", "AlignMiddles", "alignmiddle", "")
            MItem.Add("AlignBottoms", "AlignBottoms", "alignbottom", "")

            ' Size
            MItem.Add("SizeToGrid", "SizeToGrid", "sizetogrid", "")
            MItem.Add("MakeSameSize", "MakeSameSize", "controlsamesize", "")
            MItem.Add("MakeSameWidth", "MakeSameWidth", "controlsamewidth", "")
            MItem.Add("MakeSameHeight", "MakeSameHeight", "controlsameheight", "")

            ' Order
            MItem.Add("BringToFront", "BringToFront", "objects_bringtofront", "")
            MItem.Add("SendToBack", "SendToBack", "objects_sendtoback", "")

            ' Space
            MItem.Add("MakeHorizSpaceEqual", "MakeHorizSpaceEqual", "distribute_horizontally", "")
            MItem.Add("IncreaseHorizSpace", "IncreaseHorizSpace", "increase_horizontally", "")
            MItem.Add("DecreaseHorizSpace", "DecreaseHorizSpace", "decrease_horizontally", "")
            MItem.Add("RemoveHorizSpace", "RemoveHorizSpace", "delete_horizontally", "")

            MItem.Add("MakeVertSpaceEqual", "MakeVertSpaceEqual", "distribute_vertically", "")
            MItem.Add("IncreaseVertSpace", "IncreaseVertSpace", "increase_vertically", "")
            MItem.Add("DecreaseVertSpace", "DecreaseVertSpace", "decrease_vertically", "")
            MItem.Add("RemoveVertSpace", "RemoveVertSpace", "delete_vertically", "")

            ' Center in Layer
            MItem.Add("CenterHoriz", "CenterHoriz", "distribute_horizontally", "")
            MItem.Add("CenterVert", "CenterVert", "distribute_vertically", "")

        End Sub

        ''' <summary>
        ''' Clear(False) empties the bar without dropping the shared item definitions, which are
        ''' then re-added in display order and repainted by Refresh.
        ''' </summary>
        Private Sub ConfigureTBLayout()
            ' Layout tools
            m_TB_Layout.Clear(False)

            If Not Me.Menus.KeyExists("LayoutMenuItems") Then
                Me.InitLayoutMenuItems()
            End If

            Dim MItem As OblaTec.BW2Browser.Tools.MenuItem = Me.Menus.Item("LayoutMenuItems")

            ' 1st line - Alignment
            m_TB_Layout.Add(MItem.Item("AlignToGrid"), False, 0)
            m_TB_Layout.AddSeparator()
            m_TB_Layout.Add(MItem.Item("AlignLefts"), False, 0)
            m_TB_Layout.Add(MItem.Item("AlignCenters"), False, 0)
            m_TB_Layout.Add(MItem.Item("AlignRights"), False, 0)

            m_TB_Layout.AddSeparator()

            m_TB_Layout.Add(MItem.Item("AlignTops"), False, 0)
            m_TB_Layout.Add(MItem.Item("AlignMiddles"), False, 0)
            m_TB_Layout.Add(MItem.Item("AlignBottoms"), False, 0)

            m_TB_Layout.AddSeparator()

            ' 2nd line
            m_TB_Layout.Add(MItem.Item("SizeToGrid"), False, 0)
            m_TB_Layout.Add(MItem.Item("MakeSameSize"), False, 0)
            m_TB_Layout.Add(MItem.Item("MakeSameWidth"), False, 0)
            m_TB_Layout.Add(MItem.Item("MakeSameHeight"), False, 0)

            m_TB_Layout.AddSeparator()

            m_TB_Layout.Add(MItem.Item("MakeHorizSpaceEqual"), False, 0)
            m_TB_Layout.Add(MItem.Item("IncreaseHorizSpace"), False, 0)
            m_TB_Layout.Add(MItem.Item("DecreaseHorizSpace"), False, 0)
            m_TB_Layout.Add(MItem.Item("RemoveHorizSpace"), False, 0)

            m_TB_Layout.AddSeparator()

            m_TB_Layout.Add(MItem.Item("MakeVertSpaceEqual"), False, 0)
            m_TB_Layout.Add(MItem.Item("IncreaseVertSpace"), False, 0)
            m_TB_Layout.Add(MItem.Item("DecreaseVertSpace"), False, 0)
            m_TB_Layout.Add(MItem.Item("RemoveVertSpace"), False, 0)

            m_TB_Layout.AddSeparator()

            m_TB_Layout.Add(MItem.Item("CenterHoriz"), False, 0)
            m_TB_Layout.Add(MItem.Item("CenterVert"), False, 0)

            m_TB_Layout.AddSeparator()

            m_TB_Layout.Add(MItem.Item("BringToFront"), False, 0)
            m_TB_Layout.Add(MItem.Item("SendToBack"), False, 0)

            m_TB_Layout.Refresh()

        End Sub

        ''' <summary>
        ''' Runs the designer layout action matching the clicked key, after focusing the designer.
        ''' ReloadEditLayout then pushes the new positions and sizes into the open edit form.
        ''' </summary>
        Private Sub m_TB_Layout_Click(ByVal sender As OblaTec.BW2Browser.Tools.MenuItem, ByVal Button As System.Windows.Forms.MouseButtons) Handles m_TB_Layout.Click

            If Button <> Windows.Forms.MouseButtons.Left Then Exit Sub

            m_Designer.Focus()

            Select Case sender.Key

                Case "BringToFront"
                    m_Designer.ExecuteAction(DesignerAction.BringToFront)
                Case "SendToBack"
                    m_Designer.ExecuteAction(DesignerAction.SendToBack)

                Case "MakeSameHeight"
                    m_Designer.ExecuteAction(DesignerAction.MakeSameHeight)
                Case "MakeSameWidth"
                    m_Designer.ExecuteAction(DesignerAction.MakeSameWidth)
                Case "MakeSameSize"
                    m_Designer.ExecuteAction(DesignerAction.MakeSameSize)

                Case "AlignTops"
                    m_Designer.ExecuteAction(DesignerAction.AlignTops)
                Case "AlignBottoms"
                    m_Designer.ExecuteAction(DesignerAction.AlignBottoms)
                Case "AlignLefts"
                    m_Designer.ExecuteAction(DesignerAction.AlignLefts)
                Case "AlignRights"
                    m_Designer.ExecuteAction(DesignerAction.AlignRights)
                Case "AlignMiddles"
                    m_Designer.ExecuteAction(DesignerAction.AlignMiddles)
                Case "AlignCenters"
                    m_Designer.ExecuteAction(DesignerAction.AlignCenters)
                Case "SizeToGrid"
                    m_Designer.ExecuteAction(DesignerAction.SizeToGrid)

                Case "MakeHorizSpaceEqual"
                    m_Designer.ExecuteAction(DesignerAction.MakeHorizSpaceEqual)
                Case "IncreaseHorizSpace"
                    m_Designer.ExecuteAction(DesignerAction.IncreaseHorizSpace)
                Case "DecreaseHorizSpace"
                    m_Designer.ExecuteAction(DesignerAction.DecreaseHorizSpace)

                Case "MakeVertSpaceEqual"
                    m_Designer.ExecuteAction(DesignerAction.MakeVertSpaceEqual)
                Case "IncreaseVertSpace"
                    m_Designer.ExecuteAction(DesignerAction.IncreaseVertSpace)
                Case "DecreaseVertSpace"
                    m_Designer.ExecuteAction(DesignerAction.DecreaseVertSpace)

                Case "CenterHoriz"
                    m_Designer.ExecuteAction(DesignerAction.CenterHorizontally)
                Case "CenterVert"
                    m_Designer.ExecuteAction(DesignerAction.CenterVertically)
                Case "RemoveHorizSpace"
                    m_Designer.ExecuteAction(DesignerAction.RemoveHorizSpace)
                Case "RemoveVertSpace"
                    m_Designer.ExecuteAction(DesignerAction.RemoveVertSpace)


            End Select

            ReloadEditLayout()

        End Sub

        ''' <summary>
        ''' Maps the selection count to a toolbar mode: 0 gives NoControls, one non-section object
        ''' SingleControl, 2 TwoControls, more than 2 MultiControls. A single selected section
        ''' matches no branch, so the button states stay as they were.
        ''' </summary>
        Private Sub UpdateLayoutMenuItems()

            Dim Count As Integer = m_Designer.Selection.Count

            If Count = 0 Then
                SetLayoutModes(ToolbarModes.NoControls)
            ElseIf Count = 1 AndAlso Not TypeOf (m_Designer.Selection.Item(0)) Is Section Then
                SetLayoutModes(ToolbarModes.SingleControl)
            ElseIf Count = 2 Then
                SetLayoutModes(ToolbarModes.TwoControls)
            ElseIf Count > 2 Then
                SetLayoutModes(ToolbarModes.MultiControls)
            End If

        End Sub

        ''' <summary>
        ''' Changes nothing until the layout items exist. Enabled states by mode: NoControls
        ''' disables everything, SingleControl enables only the grid, center and order buttons,
        ''' TwoControls also enables alignment, same-size and remove-space, and MultiControls also
        ''' enables the equal, increase and decrease spacing buttons.
        ''' </summary>
        Private Sub SetLayoutModes(ByVal Modes As ToolbarModes)

            If Me.Menus.KeyExists("LayoutMenuItems") Then

                Try
                    ' The Finally block resumes layout even if a missing item key throws partway
                    ' through.
                    m_Designer.SuspendLayout()

                    Dim MItem As OblaTec.BW2Browser.Tools.MenuItem = Me.Menus.Item("LayoutMenuItems")

                    Dim AlignEnabled As Boolean = Not (Modes = ToolbarModes.NoControls Or Modes = ToolbarModes.SingleControl)
                    Dim AllEnabled As Boolean = Not (Modes = ToolbarModes.NoControls)
                    Dim SpaceEnabled As Boolean = (Modes = ToolbarModes.MultiControls)

                    MItem.Item("AlignToGrid").Enabled = AllEnabled
                    MItem.Item("CenterHoriz").Enabled = AllEnabled
                    MItem.Item("CenterVert").Enabled = AllEnabled
                    MItem.Item("SendToBack").Enabled = AllEnabled
                    MItem.Item("BringToFront").Enabled = AllEnabled

                    MItem.Item("AlignBottoms").Enabled = AlignEnabled
                    MItem.Item("AlignCenters").Enabled = AlignEnabled
                    MItem.Item("AlignLefts").Enabled = AlignEnabled
                    MItem.Item("AlignMiddles").Enabled = AlignEnabled
                    MItem.Item("AlignRights").Enabled = AlignEnabled
                    MItem.Item("AlignTops").Enabled = AlignEnabled
                    MItem.Item("RemoveHorizSpace").Enabled = AlignEnabled
                    MItem.Item("RemoveVertSpace").Enabled = AlignEnabled
                    MItem.Item("SizeToGrid").Enabled = AlignEnabled
                    MItem.Item("MakeSameHeight").Enabled = AlignEnabled
                    MItem.Item("MakeSameSize").Enabled = AlignEnabled
                    MItem.Item("MakeSameWidth").Enabled = AlignEnabled

                    MItem.Item("DecreaseHorizSpace").Enabled = SpaceEnabled
                    MItem.Item("IncreaseHorizSpace").Enabled = SpaceEnabled
                    MItem.Item("MakeHorizSpaceEqual").Enabled = SpaceEnabled
                    MItem.Item("DecreaseVertSpace").Enabled = SpaceEnabled
                    MItem.Item("IncreaseVertSpace").Enabled = SpaceEnabled
                    MItem.Item("MakeVertSpaceEqual").Enabled = SpaceEnabled

                Finally
                    m_Designer.ResumeLayout()
                End Try

            End If

        End Sub

#End Region

#Region "Report toolbar"

        ''' <summary>
        ''' Creates the report toolbar items once. Checkable items take their initial state from the
        ''' designer. The three lists are stored in the WithEvents fields so their SelectionChange
        ''' handlers fire; the numbers are drop-down widths.
        ''' </summary>
        Private Sub InitReportMenuItems()

            Dim MItem As OblaTec.BW2Browser.Tools.MenuItem = Me.Menus.Add("ReportMenuItems", "", "", "")

            ' 1st line
            MItem.Add("ViewGrid", OblaTec.BW2Browser.Tools.CheckBoxMenuItem.CheckBoxStyle.CheckBox, m_Designer.QueryActionChecked(DesignerAction.ViewGrid), "ViewGrid", "grid", "")
            MItem.Add("ReorderGroups", "ReorderGroups", "reordergroup", "")

            ' Styles List
            m_ListStyleClasses = GetStyleClasses()
            MItem.Add("StyleClasses", m_ListStyleClasses, 120, "StyleClasses", "")

            ' FontNames List
            m_ListFontNames = GetFontNameList(True)
            MItem.Add("FontNames", m_ListFontNames, 120, "FontNames", "")

            ' FontSize List
            m_ListFontSizes = GetFontSizes(True)
            MItem.Add("FontSizes", m_ListFontSizes, 50, "FontSizes", "")

            ' FontBold, Italic, Underline CheckBoxes
            MItem.Add("FontBold", OblaTec.BW2Browser.Tools.CheckBoxMenuItem.CheckBoxStyle.CheckBox, False, "Bold", "font_bold", "")
            MItem.Add("FontItalic", OblaTec.BW2Browser.Tools.CheckBoxMenuItem.CheckBoxStyle.CheckBox, False, "Italic", "font_italic", "")
            MItem.Add("FontUnderline", OblaTec.BW2Browser.Tools.CheckBoxMenuItem.CheckBoxStyle.CheckBox, False, "Underline", "font_underline", "")

            ' Undo
            MItem.Add("Undo", "Undo", "undo", "")

            ' Horiz AlignLefts
            MItem.Add("AlignLeft", OblaTec.BW2Browser.Tools.CheckBoxMenuItem.CheckBoxStyle.CheckBox, m_Designer.QueryActionChecked(DesignerAction.AlignLeft), "AlignLeft", "left", "")
            MItem.Add("Center", OblaTec.BW2Browser.Tools.CheckBoxMenuItem.CheckBoxStyle.CheckBox, m_Designer.QueryActionChecked(DesignerAction.Center), "Center", "center", "")
            MItem.Add("AlignRight", OblaTec.BW2Browser.Tools.CheckBoxMenuItem.CheckBoxStyle.CheckBox, m_Designer.QueryActionChecked(DesignerAction.AlignRight), "AlignRight", "right", "")
            MItem.Add("Justify", OblaTec.BW2Browser.Tools.CheckBoxMenuItem.CheckBoxStyle.CheckBox, m_Designer.QueryActionChecked(DesignerAction.Justify), "Justify", "align_full", "")

            ' Bullets & Indentations
            MItem.Add("Bullets", "Bullets", "paragraph_bullet", "")
            MItem.Add("DecreaseIndent", "DecreaseIndent", "paragraph_outdent", "")
            MItem.Add("IncreaseIndent", "IncreaseIndent", "paragraph_indent", "")

        End Sub

        ''' <summary>
        ''' Rebuilds the report bar. The style list, grid, reorder, undo and list buttons are always
        ''' present; font and text-alignment controls are added only when m_CustomStylesAllowed is
        ''' True.
        ''' </summary>
        Private Sub ConfigureTBReport()
            ' Report
            m_TB_Report.Clear(False)

            If Not Me.Menus.KeyExists("ReportMenuItems") Then
                Me.InitReportMenuItems()
            End If

            Dim MItem As OblaTec.BW2Browser.Tools.MenuItem = Me.Menus.Item("ReportMenuItems")

            m_TB_Report.Add(MItem.Item("ViewGrid"), False, 0)
            m_TB_Report.Add(MItem.Item("ReorderGroups"), False, 0)
            m_TB_Report.AddSeparator()
            m_TB_Report.Add(MItem.Item("Undo"), False, 0)
            m_TB_Report.AddSeparator()

            m_TB_Report.Add(MItem.Item("StyleClasses"), False, 0)
            If m_CustomStylesAllowed Then
                m_TB_Report.Add(MItem.Item("FontNames"), False, 0)
                m_TB_Report.Add(MItem.Item("FontSizes"), False, 0)
                m_TB_Report.AddSeparator()
                m_TB_Report.Add(MItem.Item("FontBold"), False, 0)
                m_TB_Report.Add(MItem.Item("FontItalic"), False, 0)
                m_TB_Report.Add(MItem.Item("FontUnderline"), False, 0)
                m_TB_Report.AddSeparator()
                m_TB_Report.Add(MItem.Item("AlignLeft"), False, 0)
                m_TB_Report.Add(MItem.Item("Center"), False, 0)
                m_TB_Report.Add(MItem.Item("AlignRight"), False, 0)
                m_TB_Report.Add(MItem.Item("Justify"), False, 0)
            End If
            m_TB_Report.AddSeparator()
            m_TB_Report.Add(MItem.Item("Bullets"), False, 0)
            m_TB_Report.Add(MItem.Item("DecreaseIndent"), False, 0)
            m_TB_Report.Add(MItem.Item("IncreaseIndent"), False, 0)

            m_TB_Report.AddSeparator()

            m_TB_Report.Refresh()
        End Sub

        ''' <summary>
        ''' For each child whose key maps to a designer action, Enabled and Checked are taken from
        ''' the designer. Children without a mapping, such as Undo and the lists, keep their state
        ''' because Perform stays False. Called from Idle.
        ''' </summary>
        Private Sub QueryReportMenuItems(ByVal MItem As OblaTec.BW2Browser.Tools.MenuItem)
            For Each ChildMItem As OblaTec.BW2Browser.Tools.MenuItem In MItem.GetChildren
                If ChildMItem IsNot Nothing Then

                    Dim Perform As Boolean = False
                    Dim Action As DesignerAction

                    Select Case ChildMItem.Key
                        Case "ReorderGroups"
                            Action = DesignerAction.ReorderGroups
                            Perform = True
                            ' Miscellaneous Menu Bar
                        Case "ViewGrid"
                            Action = DesignerAction.ViewGrid
                            Perform = True

                        Case "FontBold"
                            Action = DesignerAction.Bold
                            Perform = True
                        Case "FontItalic"
                            Action = DesignerAction.Italic
                            Perform = True
                        Case "FontUnderline"
                            Action = DesignerAction.Underline
                            Perform = True
                            ' TextAlignment Menu Bar
                        Case "AlignLeft"
                            ' Set Align Left        
                            Action = DesignerAction.AlignLeft
                            Perform = True
                        Case "Center"
                            ' Set Center
                            Action = DesignerAction.Center
                            Perform = True
                        Case "AlignRight"
                            ' Set Align Right
                            Action = DesignerAction.AlignRight
                            Perform = True
                        Case "Justify"
                            Action = DesignerAction.Justify
                            Perform = True
                            ' Lists Menu Bar
                        Case "Bullets"
                            'Set Bulleted List Property
                            Action = DesignerAction.ToggleBulletedList
                            Perform = True
                        Case "IncreaseIndent"
                            'Set Increase Indent
                            Action = DesignerAction.IncreaseIndent
                            Perform = True
                        Case "DecreaseIndent"
                            Action = DesignerAction.DecreaseIndent
                            Perform = True
                    End Select

                    If Perform Then
                        ChildMItem.Enabled = CType(m_Designer, GrapeCity.ActiveReports.Design.Designer).QueryActionEnabled(Action)
                        ChildMItem.Checked = m_Designer.QueryActionChecked(Action)
                    End If

                End If
            Next
        End Sub

        ''' <summary>
        ''' Collects the distinct font names and sizes of the selected objects, skipping those for
        ''' which GetFont returns Nothing. Exactly one distinct value selects it; zero or several
        ''' select the blank entry. For example, two labels in Arial 10 and Arial 12 select Arial
        ''' and a blank size.
        ''' </summary>
        Private Sub QueryFontLists(ByVal MItem As OblaTec.BW2Browser.Tools.MenuItem)
            Dim Count As Integer = m_Designer.Selection.Count
            If Count = 0 Then Exit Sub

            If m_ListFontNames Is Nothing OrElse m_ListFontSizes Is Nothing Then Exit Sub

            Try
                ' Blocks the SelectionChange handlers so showing the current fonts does not
                ' reapply them to the selection.
                m_IgnoreChange = True

                Dim FontNames As New Hashtable()
                Dim FontSizes As New Hashtable()

                For i As Integer = 0 To Count - 1
                    Dim Font As System.Drawing.Font = GetFont(m_Designer.Selection(i))
                    If Font IsNot Nothing Then
                        If Not FontNames.ContainsKey(Font.Name) Then FontNames.Add(Font.Name, Font.Name)
                        If Not FontSizes.ContainsKey(Font.Size) Then FontSizes.Add(Font.Size, Font.Size)
                    End If
                Next

                If FontNames.Count = 1 Then
                    Dim MyENum As IEnumerator = FontNames.Keys.GetEnumerator()
                    MyENum.MoveNext()
                    m_ListFontNames.GetItem(CStr(MyENum.Current)).Selected = True
                Else
                    m_ListFontNames.GetItem("").Selected = True
                End If
                ' Disabled when no selected object has a font.
                MItem.Item("FontNames").Enabled = (FontNames.Count > 0)

                If FontSizes.Count = 1 Then
                    Dim MyENum As IEnumerator = FontSizes.Keys.GetEnumerator()
                    MyENum.MoveNext()
                    Dim FontSize As Single = CSng(MyENum.Current)
                    ' A size outside the preset list, such as 13, is added first so GetItem can
                    ' find it.
                    ValidateFontSizes(FontSize)
                    m_ListFontSizes.GetItem(FontSize).Selected = True
                Else
                    m_ListFontSizes.GetItem(-1.0F).Selected = True
                End If
                MItem.Item("FontSizes").Enabled = (FontSizes.Count > 0)

            Finally
                m_IgnoreChange = False
            End Try
        End Sub

        ''' <summary>
        ''' Rebuilds the style list from the report's stylesheet on each call, then selects the
        ''' style shared by all selected objects, or the blank entry when they differ. Objects
        ''' without a class count as "", so a styled label selected with a picture gives two values
        ''' and a blank selection.
        ''' </summary>
        Private Sub QueryStyleList(ByVal MItem As OblaTec.BW2Browser.Tools.MenuItem)
            Dim Count As Integer = m_Designer.Selection.Count
            If Count = 0 Then Exit Sub

            If m_ListStyleClasses Is Nothing Then Exit Sub

            Try
                m_IgnoreChange = True

                m_ListStyleClasses.Clear()
                m_ListStyleClasses.Add("", "")

                Dim rep As SectionReport = m_Designer.Report

                For I As Integer = 0 To rep.StyleSheet.Count - 1
                    Dim StyleName As String = rep.StyleSheet(I).Name
                    m_ListStyleClasses.Add(StyleName, StyleName)
                Next I

                Dim SClass As New Hashtable()
                For I As Integer = 0 To Count - 1
                    Dim sc As String = Me.StyleClass(m_Designer.Selection(I))
                    If Not SClass.ContainsKey(sc) Then SClass.Add(sc, sc)
                Next

                If SClass.Count = 1 Then
                    Dim MyENum As IEnumerator = SClass.Keys.GetEnumerator()
                    MyENum.MoveNext()
                    m_ListStyleClasses.GetItem(CStr(MyENum.Current)).Selected = True
                Else
                    m_ListStyleClasses.GetItem("").Selected = True
                End If

                MItem.Item("StyleClasses").Enabled = (SClass.Count > 0)

            Finally
                m_IgnoreChange = False
            End Try
        End Sub

        ''' <summary>
        ''' Treats the four alignment buttons as one group: only the button matching the given
        ''' alignment stays checked.
        ''' </summary>
        Private Sub QueryTextAlignment(ByVal Checked As TextAlignment)

            If Me.Menus.KeyExists("ReportMenuItems") Then
                Dim MItem As OblaTec.BW2Browser.Tools.MenuItem = Me.Menus.Item("ReportMenuItems")

                MItem.Item("AlignLeft").Checked = (Checked = TextAlignment.Left)
                MItem.Item("AlignRight").Checked = (Checked = TextAlignment.Right)
                MItem.Item("Center").Checked = (Checked = TextAlignment.Center)
                MItem.Item("Justify").Checked = (Checked = TextAlignment.Justify)
            End If

        End Sub

        ''' <summary>
        ''' Only runs once the report toolbar items exist.
        ''' </summary>
        Private Sub UpdateReportMenuItems()

            If Me.Menus.KeyExists("ReportMenuItems") Then
                Dim mi As OblaTec.BW2Browser.Tools.MenuItem = Me.Menus.Item("ReportMenuItems")

                QueryFontLists(mi)
                QueryStyleList(mi)

            End If

        End Sub

#End Region

        ''' <summary>
        ''' Shared list of installed font family names, skipping empty names. With AddEmpty the
        ''' blank key "" comes first and is selected; otherwise the first installed family is
        ''' selected.
        ''' </summary>
        Friend Shared Function GetFontNameList(ByVal AddEmpty As Boolean) As OblaTec.BW2Browser.Tools.ListItems

            Dim ListItems As New OblaTec.BW2Browser.Tools.ListItems(False)

            If AddEmpty Then
                ListItems.Add("", "")
            End If

            Dim IFC As New System.Drawing.Text.InstalledFontCollection()
            For i As Integer = 0 To (IFC.Families.Length - 1)
                Dim Name As String = IFC.Families(i).Name
                If Not String.IsNullOrEmpty(Name) Then
                    ListItems.Add(Name, Name)
                End If
            Next

            ListItems.Item(0).Selected = True

            Return ListItems

        End Function

        ''' <summary>
        ''' Preset point sizes keyed by Single. The optional key -1 with empty text is the "no size
        ''' chosen" value that QueryFontLists, SetReportFont and ChangeReportFont test for.
        ''' </summary>
        Friend Shared Function GetFontSizes(ByVal AddEmpty As Boolean) As OblaTec.BW2Browser.Tools.ListItems

            Dim ListItems As New OblaTec.BW2Browser.Tools.ListItems(False)

            If AddEmpty Then
                ListItems.Add(-1.0F, "")
            End If

            ListItems.Add(8.0F, "8")
            ListItems.Add(9.0F, "9")
            ListItems.Add(10.0F, "10")
            ListItems.Add(11.0F, "11")
            ListItems.Add(12.0F, "12")
            ListItems.Add(14.0F, "14")
            ListItems.Add(16.0F, "16")
            ListItems.Add(18.0F, "18")
            ListItems.Add(20.0F, "20")
            ListItems.Add(22.0F, "22")
            ListItems.Add(24.0F, "24")
            ListItems.Add(26.0F, "26")
            ListItems.Add(28.0F, "28")
            ListItems.Add(36.0F, "36")
            ListItems.Add(48.0F, "48")
            ListItems.Add(72.0F, "72")

            ListItems.Item(0).Selected = True

            Return ListItems
        End Function

        ''' <summary>
        ''' Blank entry plus every stylesheet style name of the designer's report; needs m_Designer
        ''' to exist.
        ''' </summary>
        Friend Function GetStyleClasses() As OblaTec.BW2Browser.Tools.ListItems

            Dim ListItems As New OblaTec.BW2Browser.Tools.ListItems(False)

            ListItems.Add("", "")

            Dim rep As SectionReport = m_Designer.Report
            For I As Integer = 0 To rep.StyleSheet.Count - 1
                Dim Name As String = rep.StyleSheet(I).Name
                ListItems.Add(Name, Name)
            Next I

            ListItems.Item(0).Selected = True

            Return ListItems

        End Function

        ''' <summary>
        ''' Runs the designer action matching the clicked report toolbar item, then reloads the edit
        ''' panel. A Nothing sender is ignored.
        ''' </summary>
        Private Sub m_TB_Report_Click(ByVal sender As OblaTec.BW2Browser.Tools.MenuItem, ByVal Button As System.Windows.Forms.MouseButtons) Handles m_TB_Report.Click
            If Button <> Windows.Forms.MouseButtons.Left Then Exit Sub

            If sender Is Nothing Then Return

            m_Designer.Focus()

            Select Case sender.Key
                Case "ViewGrid"
                    m_Designer.ExecuteAction(DesignerAction.ViewGrid)
                Case "ReorderGroups"
                    m_Designer.ExecuteAction(DesignerAction.ReorderGroups)

                Case "FontBold"
                    m_Designer.ExecuteAction(DesignerAction.Bold)
                Case "FontItalic"
                    m_Designer.ExecuteAction(DesignerAction.Italic)
                Case "FontUnderline"
                    m_Designer.ExecuteAction(DesignerAction.Underline)

                Case "Undo"
                    ' Undo goes through the designer's UndoManager; Idle enables this button only
                    ' while UndoCount is above 0.
                    m_Designer.UndoManager.Undo()

                Case "AlignRight"
                    ' When the button reads as checked, the alignment is applied and the other
                    ' three are unchecked. Otherwise it is set back to checked, so clicking the
                    ' active alignment leaves it active.
                    If sender.Checked Then
                        m_Designer.ExecuteAction(DesignerAction.AlignRight)
                        QueryTextAlignment(TextAlignment.Right)
                    Else
                        sender.Checked = True
                    End If

                Case "Center"
                    If sender.Checked Then
                        m_Designer.ExecuteAction(DesignerAction.Center)
                        QueryTextAlignment(TextAlignment.Center)
                    Else
                        sender.Checked = True
                    End If

                Case "AlignLeft"
                    If sender.Checked Then
                        m_Designer.ExecuteAction(DesignerAction.AlignLeft)
                        QueryTextAlignment(TextAlignment.Left)
                    Else
                        sender.Checked = True
                    End If

                Case "Justify"
                    If sender.Checked Then
                        m_Designer.ExecuteAction(DesignerAction.Justify)
                        QueryTextAlignment(TextAlignment.Justify)
                    Else
                        sender.Checked = True
                    End If

                Case "Bullets"
                    m_Designer.ExecuteAction(DesignerAction.ToggleBulletedList)
                Case "DecreaseIndent"
                    m_Designer.ExecuteAction(DesignerAction.DecreaseIndent)
                Case "IncreaseIndent"
                    m_Designer.ExecuteAction(DesignerAction.IncreaseIndent)
            End Select

            ReloadEditLayout()

        End Sub

        ''' <summary>
        ''' User picks are applied; programmatic selections made under m_IgnoreChange are not.
        ''' </summary>
        Private Sub m_ListStyleClasses_SelectionChange() Handles m_ListStyleClasses.SelectionChange
            If m_IgnoreChange Then Exit Sub

            SetReportStyleClass()

        End Sub

        Private Sub m_ListFontNames_SelectionChange() Handles m_ListFontNames.SelectionChange
            If m_IgnoreChange Then Exit Sub

            SetReportFont()

        End Sub

        Private Sub m_ListFontSizes_SelectionChange() Handles m_ListFontSizes.SelectionChange
            If m_IgnoreChange Then Exit Sub

            SetReportFont()

        End Sub

        ''' <summary>
        ''' Adds a size missing from the list, with its text from CStr, and then sorts by key. For
        ''' example, 13 ends up between 12 and 14. Sorted records whether a sort is needed.
        ''' </summary>
        Private Sub ValidateFontSizes(ByVal FontSize As Single)
            Dim Sorted As Boolean = False

            If Not m_ListFontSizes.KeyExists(FontSize) Then
                m_ListFontSizes.Add(FontSize, CStr(FontSize))
                Sorted = True
            End If

            If Sorted Then m_ListFontSizes.SortByKeys()

        End Sub
#End Region

#Region "Report Engine and Designer"

        ''' <summary>
        ''' Exposes the hosted designer as the library's base Designer type.
        ''' </summary>
        Public ReadOnly Property InnerDesigner() As GrapeCity.ActiveReports.Design.Designer
            Get
                Return m_Designer
            End Get
        End Property

        ''' <summary>
        ''' Assigning runs InitReport, which creates a new designer and reloads all report-dependent
        ''' state, so this must happen before OnLayout.
        ''' </summary>
        Public Property ReportEngine() As ReportEngine
            Get
                Return m_ReportEngine
            End Get
            Set(ByVal value As ReportEngine)
                m_ReportEngine = value

                ' Init controls
                InitReport()
            End Set
        End Property

        Public ReadOnly Property BaseTemplateName() As String
            Get
                Return m_BaseTemplateName
            End Get
        End Property

        Friend ReadOnly Property CustomStylesAllowed() As Boolean
            Get
                Return m_CustomStylesAllowed
            End Get
        End Property

        Friend ReadOnly Property AttachedPictures() As Hashtable
            Get
                Return m_AttachedPictures
            End Get
        End Property

        Friend ReadOnly Property AttachedPicturesList() As OblaTec.BW2Browser.Tools.ListItems
            Get
                Return m_AttachedPicturesListItems
            End Get
        End Property

#Region "Menu Actions"

        ''' <summary>
        ''' Copies the non-Nothing selection entries into an ArrayList for the multi-selection edit
        ''' form.
        ''' </summary>
        Private Function GetSelectedControls() As ArrayList

            Dim selectedControls As New ArrayList()

            For index As Integer = 0 To m_Designer.Selection.Count - 1
                Dim sectionReportControl As Object = m_Designer.Selection(index)

                If sectionReportControl IsNot Nothing Then
                    selectedControls.Add(sectionReportControl)
                End If
            Next

            Return selectedControls

        End Function


        ''' <summary>
        ''' Asks the data binder for data with no arguments so its field definitions can then be
        ''' read. Failures are logged against the business item and leave m_DataFields as it was.
        ''' </summary>
        Private Sub InitData()
            Try
                m_ReportEngine.ActiveReportDataBinder.GetData(Nothing, Nothing)
                m_DataFields = m_ReportEngine.ActiveReportDataBinder.GetDataDefinitionFields
            Catch ex As Exception
                Portal.Trace.Log(ex, Me.ReportEngine.BusinessItem)
            End Try
        End Sub

        Friend ReadOnly Property DataFields() As Hashtable
            Get
                Return m_DataFields
            End Get
        End Property

        ''' <summary>
        ''' Splits a data field name into prefix, additional prefix and field name. With no
        ''' additional prefix, the prefix picks the master, detail or report table. Otherwise the
        ''' first template whose Prefix matches supplies the table. If no table has the column, the
        ''' function ends without Return and yields DataTypeEnum's default value.
        ''' </summary>
        Friend Function GetDataType(ByVal DataField As String) As BW2Global.DataTypeEnum

            Dim DataFieldDefinition As DataBinder.Field = DataBinder.GetDataFieldStructure(DataField)

            With m_ReportEngine.ActiveReportDataBinder
                If DataFieldDefinition.AdditionalPrefix = "" Then
                    Select Case DataFieldDefinition.Prefix
                        Case DataBinder.SQLType.Master
                            If .TableMaster IsNot Nothing AndAlso
                               .TableMaster.Columns.Exists(DataFieldDefinition.FieldName) Then

                                Return .TableMaster.Columns.Column(DataFieldDefinition.FieldName).DataType
                            End If

                        Case DataBinder.SQLType.Detail
                            If .TableDetail IsNot Nothing AndAlso
                               .TableDetail.Columns.Exists(DataFieldDefinition.FieldName) Then

                                Return .TableDetail.Columns.Column(DataFieldDefinition.FieldName).DataType
                            End If

                        Case DataBinder.SQLType.Report
                            Dim TableReport As BW2Browser.Tools.Table = m_ReportEngine.ActiveReportDataBinder.TableReport

                            If TableReport IsNot Nothing AndAlso
                               TableReport.Columns.Exists(DataFieldDefinition.FieldName) Then

                                Return TableReport.Columns.Column(DataFieldDefinition.FieldName).DataType
                            End If
                    End Select

                Else
                    For TemplateNumber As Integer = 0 To m_ReportEngine.Templates.Count - 1

                        Dim AR_Template As ReportEngine.ReportTemplateInfo = CType(m_ReportEngine.Templates(TemplateNumber), ReportEngine.ReportTemplateInfo)

                        If AR_Template.Prefix = DataFieldDefinition.AdditionalPrefix Then
                            If AR_Template.Table IsNot Nothing Then
                                If AR_Template.Table.Columns.Exists(DataFieldDefinition.FieldName) Then
                                    Return AR_Template.Table.Columns.Column(DataFieldDefinition.FieldName).DataType
                                End If
                            End If
                        End If

                    Next

                End If
            End With

        End Function

        ''' <summary>
        ''' Builds the designer on the engine's report file with scripting disabled and report tabs
        ''' hidden; the background uses the style color "Onlay".
        ''' </summary>
        Private Sub CreateDesigner()

            m_Designer = New BW2ReportDesigner(m_ReportEngine.ReportFile, m_BaseTemplatePath)

            m_Designer.BackColor = Me.Application.CurrentStyle.Colors.GetColor("Onlay")
            m_Designer.ReportTabsVisible = False

            m_Designer.EnableScripting = False

        End Sub

        ''' <summary>
        ''' Only when the task is visible are the layout buttons reset, focus set and the Idle
        ''' handler attached; OnDispose detaches that handler.
        ''' </summary>
        Private Sub m_Designer_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles m_Designer.Load
            If Me.Visible Then
                SetLayoutModes(ToolbarModes.NoControls)
                m_Designer.Focus()

                AddHandler Windows.Forms.Application.Idle, AddressOf Idle
            End If
        End Sub

        ''' <summary>
        ''' Reopens or reuses the edit form for the new selection, then refreshes both toolbars.
        ''' Exceptions are logged so they do not reach the designer's event.
        ''' </summary>
        Private Sub m_Designer_SelectionChanged() Handles m_Designer.SelectionChanged

            If Me.Visible Then

                Try
                    ShowEditLayout()
                    UpdateToolbars()
                Catch ex As Exception
                    Portal.Trace.Log(ex, Me)
                End Try

            End If
        End Sub

        ''' <summary>
        ''' Only records that the status changed; Idle does the refresh.
        ''' </summary>
        Private Sub m_Designer_StatusChanged(ByVal sender As Object, ByVal e As EventArgs) Handles m_Designer.StatusChanged
            m_DoStatusChange = True
        End Sub

        ''' <summary>
        ''' Runs once after a status change: re-queries each mapped report toolbar item and enables
        ''' Undo only when UndoCount is above 0.
        ''' </summary>
        Private Sub Idle(ByVal sender As Object, ByVal e As EventArgs)
            If m_DoStatusChange Then
                If Me.Menus.KeyExists("ReportMenuItems") Then
                    Dim mi As OblaTec.BW2Browser.Tools.MenuItem = Me.Menus.Item("ReportMenuItems")
                    QueryReportMenuItems(mi)

                    If mi.KeyExists("Undo") Then
                        mi.Item("Undo").Enabled = m_Designer.UndoManager.UndoCount > 0
                    End If
                End If
                m_DoStatusChange = False
            End If
        End Sub

        ''' <summary>
        ''' Opens the report's business item, fills its attachments and keeps those with an image
        ''' extension, compared lower-cased and trimmed, so ".PNG" is accepted and ".pdf" skipped.
        ''' The item is closed in Finally even when reading fails. The picker list gets a blank
        ''' entry first and is sorted only when it holds at least one name.
        ''' </summary>
        Private Sub LoadAttachmentPictures()
            Try
                Dim BusinessItem As BusinessItem = Nothing

                Try
                    BusinessItem = Me.OpenItem(Me.ReportEngine.ReportGUID)

                    BusinessItem.Attachments.Fill()

                    If BusinessItem.Attachments IsNot Nothing Then
                        For I As Integer = 0 To BusinessItem.Attachments.Count - 1
                            Dim attachment As OblaTec.BW2Browser.BusinessObjects.Attachment = BusinessItem.Attachments.Item(I)

                            'validate extension
                            Dim ext As String = attachment.Extension.ToLower(Globalization.CultureInfo.InvariantCulture).Trim()
                            Select Case ext
                                Case ".jpg",
                                    ".jpeg",
                                    ".gif",
                                    ".wmf",
                                    ".bmp",
                                    ".png",
                                    ".ico",
                                    ".emf"

                                    m_AttachedPictures(attachment.Name) = attachment.GetBytes()

                            End Select

                        Next I
                    End If

                Catch ex As Exception
                    Portal.Trace.Log(ex, Me)
                Finally
                    If BusinessItem IsNot Nothing Then
                        BusinessItem.Close()
                    End If
                End Try

                m_AttachedPicturesListItems.Add("", "")

                If m_AttachedPictures.Count > 0 Then
                    Dim MyEnum As IEnumerator = m_AttachedPictures.Keys.GetEnumerator()
                    While MyEnum.MoveNext()
                        Dim name As String = CStr(MyEnum.Current)
                        m_AttachedPicturesListItems.Add(name, name)
                    End While

                    If m_AttachedPicturesListItems.Count > 1 Then
                        m_AttachedPicturesListItems.Sort()
                    End If

                End If

                m_AttachedPicturesListItems.Item(0).Selected = True

            Catch ex As Exception
                Portal.Trace.Log(ex, Me)
            End Try
        End Sub

        ''' <summary>
        ''' Runs before a layout change. Deleting a control may remove a page-info registration, and
        ''' moving or resizing a main page-info label is passed on to EditPageInfo.UpdateBounds. The
        ''' type of NewValue picks the overload: PointF is a new location, SizeF a new size,
        ''' RectangleF full bounds.
        ''' </summary>
        Private Sub m_Designer_LayoutChanging(ByVal sender As Object, ByVal e As LayoutChangingArgs) Handles m_Designer.LayoutChanging

            If Me.Visible Then

                Try

                    Select Case e.Type
                        Case LayoutChangeType.Delete
                            DeletePageInfo(e.Name)
                        Case LayoutChangeType.Modify, LayoutChangeType.ParentChange
                            If TypeOf e.NewValue Is PointF Then
                                UpdatePageInfoBounds(e.Name, CType(e.NewValue, PointF))
                            ElseIf TypeOf e.NewValue Is SizeF Then
                                UpdatePageInfoBounds(e.Name, CType(e.NewValue, SizeF))
                            ElseIf TypeOf e.NewValue Is RectangleF Then
                                UpdatePageInfoBounds(e.Name, CType(e.NewValue, RectangleF))
                            End If
                    End Select

                Catch ex As Exception
                    Portal.Trace.Log(ex, Me)
                End Try

            End If

        End Sub

        ''' <summary>
        ''' After a modify, reparent, redo or undo, the edit panel is reloaded so its values match
        ''' the changed control.
        ''' </summary>
        Private Sub m_Designer_LayoutChanged(ByVal sender As Object, ByVal e As LayoutChangedArgs) Handles m_Designer.LayoutChanged

            If Me.Visible Then

                Try

                    Select Case e.Type
                        Case LayoutChangeType.Modify, LayoutChangeType.ParentChange, LayoutChangeType.ToDo, LayoutChangeType.Undo
                            ReloadEditLayout()
                    End Select

                Catch ex As Exception
                    Portal.Trace.Log(ex, Me)
                End Try

            End If

        End Sub

        ''' <summary>
        ''' The designer is created first because every loader after it reads m_Designer.Report.
        ''' InitData comes last and only touches the engine's data binder.
        ''' </summary>
        Private Sub InitReport()

            CreateDesigner()

            If m_BaseTemplateName <> "" Then
                m_BaseTemplatePath = m_ReportEngine.GetBaseTemplatePath(ReportEngine.ReportType.ActiveReport, m_BaseTemplateName)
            End If

            'CustomStylesAllowed
            Try
                Dim templateId As Int64 = m_ReportEngine.GetItemID(m_ReportEngine.ReportID, "[{Report_Template_Report_ID}]")
                If templateId = 0 Then
                    'template not specified, so allow custom styles by default
                    m_CustomStylesAllowed = True
                Else
                    ' CBool of the template's text value; if it cannot be converted, the exception
                    ' is logged and the flag keeps its previous value.
                    m_CustomStylesAllowed = CBool(Me.ReportEngine.GetItemText(templateId, "[{Report_CustomStylesAllowed}]"))
                End If
            Catch ex As Exception
                Portal.Trace.Log(ex, Me)
            End Try

            ' Each loader below logs or handles its own failures separately from the style check
            ' above.
            LoadAttachmentPictures()
            LoadPageInfoControlsNames()
            LoadSpecialSettings()
            InitData()

        End Sub

        ''' <summary>
        ''' Writes the chosen style name onto every selected text box, label or check box, since the
        ''' StyleClass setter ignores other types. ApplyStyle then syncs the toolbar to that style.
        ''' </summary>
        Private Sub SetReportStyleClass()
            Dim sc As String = CStr(m_ListStyleClasses.SelectedItem.Key)

            For I As Integer = 0 To m_Designer.Selection.Count - 1
                Me.StyleClass(m_Designer.Selection(I)) = sc
            Next

            ApplyStyle(sc)
        End Sub

        ''' <summary>
        ''' Empty name and size -1 mean "keep the control's current value". With neither set,
        ''' nothing changes. For example, Arial with size -1 gives each selected TextBox, Label or
        ''' CheckBox Arial at its own size, always keeping its font style.
        ''' </summary>
        Private Sub SetReportFont()

            Dim fn As String = CStr(m_ListFontNames.SelectedItem.Key)
            Dim fs As Single = CSng(m_ListFontSizes.SelectedItem.Key)

            If fn <> "" OrElse fs <> -1 Then
                For I As Integer = 0 To m_Designer.Selection.Count - 1
                    Dim Ctrl As Object = m_Designer.Selection(I)
                    If TypeOf Ctrl Is TextBox Then
                        With CType(Ctrl, TextBox)
                            If fn <> "" AndAlso fs <> -1 Then
                                .Font = New System.Drawing.Font(fn, fs, .Font.Style)
                            ElseIf fn <> "" Then
                                .Font = New System.Drawing.Font(fn, .Font.Size, .Font.Style)
                            ElseIf fs <> -1 Then
                                .Font = New System.Drawing.Font(.Font.Name, fs, .Font.Style)
                            End If
                        End With
                    ElseIf TypeOf Ctrl Is Label Then
                        With CType(Ctrl, Label)
                            If fn <> "" AndAlso fs <> -1 Then
                                .Font = New System.Drawing.Font(fn, fs, .Font.Style)
                            ElseIf fn <> "" Then
                                .Font = New System.Drawing.Font(fn, .Font.Size, .Font.Style)
                            ElseIf fs <> -1 Then
                                .Font = New System.Drawing.Font(.Font.Name, fs, .Font.Style)
                            End If
                        End With
                    ElseIf TypeOf Ctrl Is CheckBox Then
                        With CType(Ctrl, CheckBox)
                            If fn <> "" AndAlso fs <> -1 Then
                                .Font = New System.Drawing.Font(fn, fs, .Font.Style)
                            ElseIf fn <> "" Then
                                .Font = New System.Drawing.Font(fn, .Font.Size, .Font.Style)
                            ElseIf fs <> -1 Then
                                .Font = New System.Drawing.Font(.Font.Name, fs, .Font.Style)
                            End If
                        End With
                    End If
                Next

                ReloadEditLayout()

            End If
        End Sub

        ''' <summary>
        ''' Friend entry point for edit forms to reflect bold, italic or underline on the report
        ''' toolbar; other styles are ignored.
        ''' </summary>
        Friend Sub QueryReportFontStyle(ByVal Style As System.Drawing.FontStyle, ByVal Apply As Boolean)
            If Me.Menus.KeyExists("ReportMenuItems") Then
                Dim mi As OblaTec.BW2Browser.Tools.MenuItem = Me.Menus.Item("ReportMenuItems")

                Select Case Style
                    Case System.Drawing.FontStyle.Bold
                        QueryStyleMItem(mi, "FontBold", Apply)
                    Case System.Drawing.FontStyle.Italic
                        QueryStyleMItem(mi, "FontItalic", Apply)
                    Case System.Drawing.FontStyle.Underline
                        QueryStyleMItem(mi, "FontUnderline", Apply)
                End Select
            End If
        End Sub


        ''' <summary>
        ''' Called when an edit form changes the font. If the name or size differs from the lists'
        ''' selection, the lists are updated without firing their handlers. A new size is added via
        ''' ValidateFontSizes. SetReportFont then applies the lists' values to all selected
        ''' controls.
        ''' </summary>
        Friend Sub ChangeReportFont(ByVal FontName As String, ByVal FontSize As Single)

            Dim FN As String = CStr(m_ListFontNames.SelectedItem.Key)
            Dim FS As Single = CSng(m_ListFontSizes.SelectedItem.Key)

            If FontName <> FN OrElse FontSize <> FS Then
                Try
                    m_IgnoreChange = True

                    If FontName <> FN Then
                        m_ListFontNames.GetItem(FontName).Selected = True
                    End If

                    If FontSize <> FS Then
                        ValidateFontSizes(FontSize)
                        m_ListFontSizes.GetItem(FontSize).Selected = True
                    End If

                    SetReportFont()

                Finally
                    m_IgnoreChange = False
                End Try
            End If
        End Sub

        ''' <summary>
        ''' Closes the open edit form and the business item shown in the form host; the form host
        ''' named "FormHostEditLayout" is used when none is passed. Errors from closing the item are
        ''' swallowed.
        ''' </summary>
        Private Sub CloseEditLayout(Optional ByVal fh As FormHost = Nothing)
            CloseControl()
            If fh Is Nothing Then
                fh = DirectCast(Me.Host.Control("FormHostEditLayout"), FormHost)

            End If
            If fh.BusinessItem IsNot Nothing Then
                Try
                    fh.BusinessItem.Close()
                Catch
                End Try
            End If
        End Sub

        ''' <summary>
        ''' Picks the edit form by selection. Nothing selected closes the panel, several objects use
        ''' the common form, and one object uses the form for its type. bCreate is True when no form
        ''' is open or the open form has the wrong type; otherwise the open form is reused and only
        ''' reloaded.
        ''' </summary>
        Private Sub ShowEditLayout()
            Try
                Dim fh As FormHost = DirectCast(Me.Host.Control("FormHostEditLayout"), FormHost)

                If m_Designer.Selection.Count <= 0 Then

                    CloseEditLayout(fh)

                Else
                    Dim bCreate As Boolean = (m_OpenedControl Is Nothing)
                    Dim GUID As String = ""
                    Dim bSpecial As Boolean = False

                    If m_Designer.Selection.Count > 1 Then
                        GUID = "85ca3c2e-6050-4c50-832d-4d4136d4578d"
                        bCreate = bCreate OrElse Not (TypeOf m_OpenedControl Is EditCommon)

                    Else
                        Dim Ctrl As Object = m_Designer.Selection(0)

                        If TypeOf Ctrl Is Label Then
                            ' Label Ctrl
                            Dim LabelControl As Label = CType(Ctrl, Label)

                            bCreate = bCreate OrElse Not (TypeOf m_OpenedControl Is EditLabel)

                            ' A pending page-info request turns this newly selected label into a
                            ' page info. A label that already has the page-info prefix opens the
                            ' page-info form, reopening it only when bCreate is True.
                            If m_AddBW2PageInfo Then
                                bSpecial = True
                                Me.AddPageInfo(LabelControl)

                                m_OpenedControl.Show(fh)
                            ElseIf LabelControl.Name.StartsWith(NamePageInfo) Then
                                bSpecial = True
                                Me.SelectPageInfo(LabelControl, bCreate)

                                m_OpenedControl.Show(fh)
                            Else
                                GUID = "1eaa4e75-c50e-433d-985a-915e8e432bac"
                            End If

                        ElseIf TypeOf Ctrl Is TextBox Then
                            Dim TextBoxControl As TextBox = CType(Ctrl, TextBox)
                            ' Page-number and page-count text boxes belong to a page info and get
                            ' no edit form of their own; the panel is closed.
                            If TextBoxControl.Name.StartsWith(NamePageNumber) OrElse
                                TextBoxControl.Name.StartsWith(NamePageCount) Then

                                bSpecial = True

                                CloseEditLayout()
                            Else
                                ' Single TextBox
                                GUID = "7757f776-a1e8-4a18-9b72-82a3bf3c3318" ' TextBox
                                bCreate = bCreate OrElse Not (TypeOf m_OpenedControl Is EditTextBox)
                            End If

                        ElseIf TypeOf Ctrl Is RichTextBox Then
                            GUID = "e23a17af-8ff8-44f8-aacf-2c5cb2e17c89" ' RTF
                            bCreate = bCreate OrElse Not (TypeOf m_OpenedControl Is EditRTFBox)

                        ElseIf TypeOf Ctrl Is CheckBox Then
                            GUID = "f7c880e3-e224-40da-a05a-082b9c95a2f3" ' Checkbox
                            bCreate = bCreate OrElse Not (TypeOf m_OpenedControl Is EditCheckBox)

                        ElseIf TypeOf Ctrl Is Line Then
                            GUID = "05ee34a4-76cd-43a0-8ba3-3261ee9b018d"
                            bCreate = bCreate OrElse Not (TypeOf m_OpenedControl Is EditLine)

                        ElseIf TypeOf Ctrl Is Shape Then
                            GUID = "854c9afa-6398-4bf0-a05f-c5df4a79aedf"
                            bCreate = bCreate OrElse Not (TypeOf m_OpenedControl Is EditShape)

                        ElseIf TypeOf Ctrl Is Picture Then
                            GUID = "10da7c33-728d-48f4-8e42-bf610052f0ce" ' Picture
                            bCreate = bCreate OrElse Not (TypeOf m_OpenedControl Is EditPicture)

                        ElseIf TypeOf Ctrl Is PageBreak Then
                            GUID = "aa128ba3-2cc2-45bc-b490-2126e08990d4"
                            bCreate = bCreate OrElse Not (TypeOf m_OpenedControl Is EditPageBreak)

                        ElseIf TypeOf Ctrl Is SubReport Then
                            GUID = "b9f6312d-6ccb-4fa2-932b-7b99f8d78c3e" ' SubReport
                            bCreate = bCreate OrElse Not (TypeOf m_OpenedControl Is EditSubReport)
                        ElseIf TypeOf Ctrl Is Barcode Then
                            GUID = "b0d99043-9004-4711-a35f-44effa842c67" ' Barcode
                            bCreate = bCreate OrElse Not (TypeOf m_OpenedControl Is EditBarCode)

                        ElseIf TypeOf Ctrl Is ReportInfo Then
                            GUID = "a586522f-038f-40f3-b1e6-c03f3acaf3d6" ' ReportInfo
                            bCreate = bCreate OrElse Not (TypeOf m_OpenedControl Is EditReportInfo)

                        ElseIf TypeOf Ctrl Is OleObject Then
                            GUID = "6c4fd19a-540a-4e72-ae92-cfa1b3d4287e"
                            bCreate = bCreate OrElse Not (TypeOf m_OpenedControl Is EditOleObject)

                        ElseIf TypeOf Ctrl Is ChartControl Then
                            GUID = "5decd81d-f463-46f8-b3e7-9725c072f886"
                            bCreate = bCreate OrElse Not (TypeOf m_OpenedControl Is EditChartControl)



                        ElseIf TypeOf Ctrl Is CrossSectionLine Then
                            GUID = "192fe1f6-aeab-4edb-9b8e-ae41f852d056"
                            bCreate = bCreate OrElse Not (TypeOf m_OpenedControl Is EditCrossSectionLine)

                        ElseIf TypeOf Ctrl Is CrossSectionBox Then
                            GUID = "8f756fce-d63d-4293-9571-fb2d3af57af0"
                            bCreate = bCreate OrElse Not (TypeOf m_OpenedControl Is EditCrossSectionBox)

                        ElseIf TypeOf Ctrl Is ReportHeader Then
                            GUID = "2cbc33db-0ac9-492d-aeed-fd81edd56641" ' ReportHeader & Footer
                            bCreate = bCreate OrElse Not (TypeOf m_OpenedControl Is EditReportHeader)
                        ElseIf TypeOf Ctrl Is ReportFooter Then
                            GUID = "3847afcc-19d4-4386-9a27-77455393cefa" ' ReportHeader & Footer
                            bCreate = bCreate OrElse Not (TypeOf m_OpenedControl Is EditReportFooter)

                        ElseIf TypeOf Ctrl Is GroupHeader Then
                            GUID = "9e381499-bdfa-468e-9192-7299e7b222b1" ' Group Header & Footer
                            bCreate = bCreate OrElse Not (TypeOf m_OpenedControl Is EditGroupHeader)
                        ElseIf TypeOf Ctrl Is GroupFooter Then
                            GUID = "e373df0d-17e2-4714-9aab-bbff1d3eb889" ' Group Header & Footer
                            bCreate = bCreate OrElse Not (TypeOf m_OpenedControl Is EditGroupFooter)

                        ElseIf TypeOf Ctrl Is PageHeader Then
                            GUID = "27b798f8-d16a-4741-b4b4-ce759f6fda66" ' Page Header & Footer
                            bCreate = bCreate OrElse Not (TypeOf m_OpenedControl Is EditPageHeader)
                        ElseIf TypeOf Ctrl Is PageFooter Then
                            GUID = "51480810-b958-4a2d-aec9-902d1bcf3393" ' Page Header Footer
                            bCreate = bCreate OrElse Not (TypeOf m_OpenedControl Is EditPageFooter)

                        ElseIf TypeOf Ctrl Is Detail Then
                            GUID = "dfef9b8a-a93b-4d34-a0c0-f4d3d7973a5a" ' Detail
                            bCreate = bCreate OrElse Not (TypeOf m_OpenedControl Is EditDetail)

                        End If
                    End If

                    ' Special cases above open and show their own form. For the rest, the form is
                    ' opened if needed, loaded with the selection, and shown only when newly
                    ' created, because a reused form is already displayed.
                    If Not bSpecial Then

                        If bCreate Then
                            OpenControl(GUID)
                        End If

                        ReloadEditLayout()

                        If bCreate Then
                            m_OpenedControl.Show(fh)
                        End If

                    End If
                End If
            Catch ex As Exception
                Portal.Trace.Log(ex, Me)
            End Try

        End Sub

        ''' <summary>
        ''' Applies the "opened in memory" control to the form
        ''' </summary>
        ''' <remarks></remarks>
        Private Sub ReloadEditLayout()
            ' With several objects selected, the open form is expected to be EditCommon and gets
            ' the list of selected objects; with one, it gets that object. A failed cast or load
            ' is logged.
            Try
                If m_Designer.Selection.Count > 0 AndAlso m_OpenedControl IsNot Nothing Then

                    If m_Designer.Selection.Count > 1 Then
                        CType(m_OpenedControl, EditCommon).SetControl(GetSelectedControls())
                    Else
                        m_OpenedControl.SetControl(m_Designer.Selection(0))
                    End If

                End If
            Catch ex As Exception
                Portal.Trace.Log(ex, Me)
            End Try
        End Sub

        ''' <summary>
        ''' Writes the designer layout to the engine's report file, then saves the special settings
        ''' belonging to that report.
        ''' </summary>
        Private Sub SaveReport()
            Dim fi As New FileInfo(Me.m_ReportEngine.ReportFile)
            m_Designer.SaveReport(fi)

            'Special settings
            m_SpecialSettings.SaveAdditionalProperties()
        End Sub

        ''' <summary>
        ''' Needs the designer's report object, so it must run after CreateDesigner.
        ''' </summary>
        Private Sub LoadSpecialSettings()
            Dim report As SectionReport = m_Designer.Report
            m_SpecialSettings = New SpecialSettings(Me.ReportEngine, report)
            m_SpecialSettings.LoadAdditionalProperties()
        End Sub

        ''' <summary>
        ''' Returns the font of a text box, label, check box or barcode, and Nothing for any other
        ''' object.
        ''' </summary>
        Private Function GetFont(ByVal Ctrl As Object) As System.Drawing.Font
            If TypeOf Ctrl Is TextBox Then
                Return CType(Ctrl, TextBox).Font
            ElseIf TypeOf Ctrl Is Label Then
                Return CType(Ctrl, Label).Font
            ElseIf TypeOf Ctrl Is CheckBox Then
                Return CType(Ctrl, CheckBox).Font
            ElseIf TypeOf Ctrl Is Barcode Then
                Return CType(Ctrl, Barcode).Font
            End If
        End Function

        ''' <summary>
        ''' Style class name of a text box, label or check box; other objects read as "" and are
        ''' ignored on write. A Nothing class is returned as "" so callers can use it as a Hashtable
        ''' key, which cannot be Nothing.
        ''' </summary>
        Private Property StyleClass(ByVal Ctrl As Object) As String
            Get
                Dim sc As String = ""

                If TypeOf Ctrl Is TextBox Then
                    sc = CType(Ctrl, TextBox).ClassName
                ElseIf TypeOf Ctrl Is Label Then
                    sc = CType(Ctrl, Label).ClassName
                ElseIf TypeOf Ctrl Is CheckBox Then
                    sc = CType(Ctrl, CheckBox).ClassName
                End If

                If sc Is Nothing Then sc = ""

                Return sc
            End Get
            Set(ByVal Value As String)
                If TypeOf Ctrl Is TextBox Then
                    CType(Ctrl, TextBox).ClassName = Value
                ElseIf TypeOf Ctrl Is Label Then
                    CType(Ctrl, Label).ClassName = Value
                ElseIf TypeOf Ctrl Is CheckBox Then
                    CType(Ctrl, CheckBox).ClassName = Value
                End If
            End Set
        End Property

        ''' <summary>
        ''' Enables the item and sets its check. With no Value, the check follows the open form's
        ''' property of the same name, or False. With a Value, it is that value ORed with the form's
        ''' property. For example, a style without bold shown next to a form whose FontBold is True
        ''' stays checked.
        ''' </summary>
        Private Sub QueryStyleMItem(ByVal MItem As OblaTec.BW2Browser.Tools.MenuItem, ByVal MItemName As String, ByVal Value As Object)
            MItem.Item(MItemName).Enabled = True

            Dim ect As EditBase = Nothing
            If m_OpenedControl IsNot Nothing Then ect = m_OpenedControl

            If Value Is Nothing Then
                If ect Is Nothing Then
                    MItem.Item(MItemName).Checked = False
                Else
                    If ect.Properties.Exists(MItemName) Then
                        MItem.Item(MItemName).Checked = CBool(ect.Properties.Item(MItemName).Value)
                    Else
                        MItem.Item(MItemName).Checked = False
                    End If
                End If
            Else
                If ect Is Nothing Then
                    MItem.Item(MItemName).Checked = CBool(Value)
                Else
                    If ect.Properties.Exists(MItemName) Then
                        MItem.Item(MItemName).Checked = (CBool(Value) OrElse CBool(ect.Properties.Item(MItemName).Value))
                    Else
                        MItem.Item(MItemName).Checked = CBool(Value)
                    End If
                End If

            End If
        End Sub

        ''' <summary>
        ''' Selects the style in the list without firing its handler, refreshes the font lists, then
        ''' reads the style from the stylesheet. An unset alignment counts as left. Only the button
        ''' for the style's alignment is updated; the others are left as they are. The edit panel is
        ''' reloaded whether or not the menu exists.
        ''' </summary>
        Friend Sub ApplyStyle(ByVal StyleName As String)

            If Me.Menus.KeyExists("ReportMenuItems") Then
                Dim mi As OblaTec.BW2Browser.Tools.MenuItem = Me.Menus.Item("ReportMenuItems")

                If m_ListStyleClasses IsNot Nothing Then
                    If m_ListStyleClasses.SelectedItem Is Nothing OrElse
                       CStr(m_ListStyleClasses.SelectedItem.Key) <> StyleName Then

                        Try
                            m_IgnoreChange = True
                            m_ListStyleClasses.GetItem(StyleName).Selected = True
                        Finally
                            m_IgnoreChange = False
                        End Try

                    End If
                End If

                QueryFontLists(mi)

                Dim s As GrapeCity.ActiveReports.SectionReportModel.Style = Me.InnerDesigner.Report.StyleSheet(StyleName)

                If s.Alignment Is Nothing Then
                    QueryStyleMItem(mi, "AlignLeft", True)
                Else
                    ' CByte turns the style's alignment value into a number that can be compared
                    ' with the TextAlignment members.
                    Select Case CByte(s.Alignment)
                        Case TextAlignment.Left
                            QueryStyleMItem(mi, "AlignLeft", True)
                        Case TextAlignment.Right
                            QueryStyleMItem(mi, "AlignRight", True)
                        Case TextAlignment.Center
                            QueryStyleMItem(mi, "Center", True)
                        Case TextAlignment.Justify
                            QueryStyleMItem(mi, "Justify", True)
                    End Select
                End If
                QueryStyleMItem(mi, "FontItalic", s.FontItalic)
                QueryStyleMItem(mi, "FontBold", s.FontBold)
                QueryStyleMItem(mi, "FontUnderline", s.FontUnderline)
            End If
            ReloadEditLayout()
        End Sub

#End Region

#End Region

#Region "Page Info"

        ''' <summary>
        ''' The flag is cleared first so later labels stay ordinary. A label that is not inside any
        ''' section gets no page info and the user is told. Otherwise the page-info form opens and
        ''' the lowest free number is chosen: with _1 and _2 registered, the loop stops at 3.
        ''' </summary>
        Public Sub AddPageInfo(ByVal Ctrl As Label)
            m_AddBW2PageInfo = False

            If OblaTec.BusinessSuite.Reports.ActiveReport.Reports.ReportBase.FindSection(Me.m_Designer.Report, Ctrl) Is Nothing Then
                CloseEditLayout()
                Me.MsgBox("CreatePageInfoInSection", "Prime", MessageBoxStyle.Information, MessageBoxButtonStyle.OKOnly, Nothing, "")
            Else

                OpenControl("51b0224b-e343-4ce3-bcd4-9972ab009a45")

                Dim ePageInfo As EditPageInfo = DirectCast(m_OpenedControl, EditPageInfo)

                Dim NumberPageInfo As Integer = 1

                Do While m_PageInfoControlNames.ContainsKey(NamePageInfo & NumberPageInfo)
                    NumberPageInfo += 1
                Loop


                Dim ControlName As String = NamePageInfo & NumberPageInfo

                m_PageInfoControlNames.Add(ControlName, ControlName)

                ' The generated name is locked in the form so the user cannot break the prefix the
                ' rest of the class relies on.
                m_OpenedControl.Properties("Name").ReadOnly = True
                m_OpenedControl.Properties("Name").ManagedValue = ControlName

                Ctrl.Name = ControlName

                ePageInfo.SetControl(Ctrl) ' without restore

            End If
        End Sub

        ''' <summary>
        ''' Open False reuses the form already open, which ShowEditLayout passes when the open form
        ''' already has the right type.
        ''' </summary>
        Public Sub SelectPageInfo(ByVal Ctrl As Label, Optional ByVal Open As Boolean = True)

            If Open Then
                OpenControl("51b0224b-e343-4ce3-bcd4-9972ab009a45")
            End If
            CType(m_OpenedControl, EditPageInfo).SetControl(Ctrl)
        End Sub

        ''' <summary>
        ''' Registers the name of every control in every section that starts with the page-info
        ''' prefix. Hashtable.Add throws if two controls share one name.
        ''' </summary>
        Private Sub LoadPageInfoControlsNames()
            Dim rep As SectionReport = m_Designer.Report

            For Sec As Integer = 0 To rep.Sections.Count - 1
                Dim Sect As Section = rep.Sections(Sec)
                For Ctrl As Integer = 0 To Sect.Controls.Count - 1
                    Dim ARCtrl As ARControl = Sect.Controls(Ctrl)
                    If (ARCtrl.Name.StartsWith(NamePageInfo)) Then
                        m_PageInfoControlNames.Add(ARCtrl.Name, ARCtrl.Name)
                    End If
                Next
            Next

        End Sub

        ''' <summary>
        ''' A prefix match marks a main page-info label; otherwise the function returns False, the
        ''' Boolean default.
        ''' </summary>
        Private Function IsMainPageInfoControl(ByVal CtrlName As String) As Boolean
            If CtrlName.StartsWith(Designer.NamePageInfo) Then
                Return True
            End If
        End Function

        ''' <summary>
        ''' True for the main label and for the page-number and page-count text boxes; otherwise
        ''' returns False.
        ''' </summary>
        Private Function IsPartOfPageInfoControl(ByVal Ctrl As ARControl) As Boolean
            If Ctrl.Name.StartsWith(NamePageInfo) OrElse
                Ctrl.Name.StartsWith(NamePageNumber) OrElse
                Ctrl.Name.StartsWith(NamePageCount) Then

                Return True
            End If
        End Function

        ''' <summary>
        ''' Forwards new bounds to EditPageInfo only for a main page-info label.
        ''' </summary>
        Private Sub UpdatePageInfoBounds(ByVal c As ARControl, ByVal NewBounds As RectangleF)

            If Me.IsMainPageInfoControl(c.Name) Then
                EditPageInfo.UpdateBounds(m_Designer, CType(c, Label), NewBounds)
            End If
        End Sub

        ''' <summary>
        ''' Looks the label up by name in the designer's report before forwarding the full bounds.
        ''' </summary>
        Private Sub UpdatePageInfoBounds(ByVal CtrlName As String, ByVal NewBounds As RectangleF)

            If Me.IsMainPageInfoControl(CtrlName) Then
                Dim Ctrl As Label = CType(BusinessSuite.Reports.ActiveReport.Reports.ReportBase.FindControl(Me.m_Designer.Report, CtrlName), Label)

                EditPageInfo.UpdateBounds(m_Designer, Ctrl, NewBounds)
            End If
        End Sub

        ''' <summary>
        ''' Keeps the label's current size, so moving a 3 x 0.25 label to (1, 2) gives bounds (1, 2,
        ''' 3, 0.25).
        ''' </summary>
        Private Sub UpdatePageInfoBounds(ByVal CtrlName As String, ByVal NewPoint As PointF)

            If Me.IsMainPageInfoControl(CtrlName) Then
                Dim Ctrl As Label = CType(BusinessSuite.Reports.ActiveReport.Reports.ReportBase.FindControl(Me.m_Designer.Report, CtrlName), Label)
                Dim NewBounds As New RectangleF(NewPoint, Ctrl.Size)

                EditPageInfo.UpdateBounds(m_Designer, Ctrl, NewBounds)
            End If
        End Sub


        ''' <summary>
        ''' Keeps the label's current location and applies only the new size.
        ''' </summary>
        Private Sub UpdatePageInfoBounds(ByVal CtrlName As String, ByVal NewSize As SizeF)

            If Me.IsMainPageInfoControl(CtrlName) Then
                Dim Ctrl As Label = CType(BusinessSuite.Reports.ActiveReport.Reports.ReportBase.FindControl(Me.m_Designer.Report, CtrlName), Label)
                Dim NewBounds As New RectangleF(Ctrl.Location, NewSize)

                EditPageInfo.UpdateBounds(m_Designer, Ctrl, NewBounds)
            End If
        End Sub

        ''' <summary>
        ''' Only a main page-info label is handled. Its name is unregistered so AddPageInfo can
        ''' reuse the number, for example deleting _2 of _1, _2 and _3 makes the next one _2.
        ''' EditPageInfo.Remove then runs with the designer.
        ''' </summary>
        Private Sub DeletePageInfo(ByVal CtrlName As String)
            Dim objControl As ARControl = BusinessSuite.Reports.ActiveReport.Reports.ReportBase.FindControl(Me.InnerDesigner.Report, CtrlName)

            If objControl IsNot Nothing Then

                If TypeOf objControl Is Label Then

                    Dim lObject As Label = CType(objControl, Label)

                    If Me.IsMainPageInfoControl(lObject.Name) Then
                        m_PageInfoControlNames.Remove(lObject.Name)
                        EditPageInfo.Remove(m_Designer, lObject)
                    End If

                End If
            End If
        End Sub

#End Region

    End Class


End Namespace
